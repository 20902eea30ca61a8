' Defines a geoprocessing tool that adds chosen fields from a source dataset to a target dataset's
' schema and writes the result to a new feature class. ParameterInfo declares four parameters in a
' fixed order: target layer, source layer, output feature class, and a value table of field names.
' Validate and Execute both read the parameters by that position, so reordering the additions
' breaks both. Validate builds the output's field list from the target, appends each listed source
' field the target lacks, and packs that schema into the output parameter. It also trims listed
' fields the target already has or that are geometry or object ID fields. Execute checks overwrite
' settings and the field list, then joins the target path, source path, output name and fields
' into one quoted CopyFields command and hands it to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Public Class LORBEVANCopyFields
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch holder for the current parameter value. Validate and Execute both overwrite it on
    ''' every step, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter array used by Validate. Validate fills it from ParameterInfo only while it is
    ''' Nothing. Execute replaces it with the run's parameter values, and a later Validate then
    ''' reuses those.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities

    Public Sub New()
        pGPUtilities = New GPUtilities
    End Sub

    ''' <summary>
    ''' The getter defers to the shared ETCommon.ET_AllowBackground setting. The setter ignores any
    ''' value assigned to it.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Copy Fields"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName As IName Implements IGPFunction.FullName
        Get
            Dim ETGuid As Integer = 125
            Return LORBEVANUtils.CreateFunctionNames(ETGuid)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            Return 1038
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The compiled help file is expected in the same directory as the running application.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANCopyFields.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANCopyFields"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function
    ''' <summary>
    ''' No license check is made, so the tool always reports itself as licensed.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Builds the tool's four parameters. The order of the ip.Add calls fixes the indices 0 to 3
    ''' that Validate and Execute read by position.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim ip As IArray
            Dim CLSID_TableViewer As UID = New UID()
            Try
                ' This identifier is later assigned as the ControlCLSID of the fields-to-copy
                ' parameter, so that parameter uses that control in the dialog.
                CLSID_TableViewer.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"

                ip = New Array
                Dim pGPParam As IGPParameterEdit
                'target_fc (0)
                pGPParam = New GPParameter
                pGPParam.DataType = New GPFeatureLayerType
                pGPParam.Value = New GPFeatureLayer
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Target Dataset"
                pGPParam.Name = "target_dataset"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ip.Add(pGPParam)

                'source_fc (1)
                pGPParam = New GPParameter
                pGPParam.DataType = New GPFeatureLayerType
                pGPParam.Value = New GPFeatureLayer
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Source Dataset"
                pGPParam.Name = "source_dataset"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ip.Add(pGPParam)

                'out_fc (2)
                pGPParam = New GPParameter
                ' The output is declared as a DEFeatureClass value. Validate later clones this
                ' value, sets its shape type and fields, and packs it back, so tools downstream
                ' see the derived schema before the tool runs.
                pGPParam.DataType = New DEFeatureClassType
                pGPParam.Value = New DEFeatureClass
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParam.DisplayName = "Output Feature Class"
                pGPParam.Enabled = True
                pGPParam.Name = "out_feature_class"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ip.Add(pGPParam)

                'fields to copy (3)
                pGPParam = New GPParameter
                Dim CLSID_valueString As UID = New UID

                CLSID_valueString.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                ' The fields-to-copy parameter is a value table with a single "Field" column,
                ' given width 10 and the second identifier. Each row holds one field name.
                Dim pGPValueTableType As IGPValueTableType = New GPValueTableTypeClass
                Dim pGPFieldType As IGPDataType = New FieldTypeClass
                ' The domain admits only numeric, string and date fields. Geometry and object ID
                ' fields are therefore not offered, and Validate also removes them if they are
                ' typed in.
                Dim pGPFieldDomain3 As IGPFieldDomain = New GPFieldDomain
                pGPFieldDomain3.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pGPFieldDomain3.AddType(esriFieldType.esriFieldTypeInteger)
                pGPFieldDomain3.AddType(esriFieldType.esriFieldTypeSingle)
                pGPFieldDomain3.AddType(esriFieldType.esriFieldTypeDouble)
                pGPFieldDomain3.AddType(esriFieldType.esriFieldTypeString)
                pGPFieldDomain3.AddType(esriFieldType.esriFieldTypeDate)
                pGPParam.Domain = pGPFieldDomain3
                pGPValueTableType.AddDataType(pGPFieldType, "Field", 10, CLSID_valueString)
                pGPParam.DataType = pGPValueTableType
                Dim pValueTable As IGPValueTable = New GPValueTable
                pValueTable.AddDataType(pGPFieldType)
                pGPParam.Value = pValueTable
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Fields To Copy"
                pGPParam.Enabled = True
                ' The dependency on source_dataset makes the field choices come from the source
                ' layer's fields.
                pGPParam.AddDependency("source_dataset")
                pGPParam.Name = "Fields_To_Copy"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pGPParam.ControlCLSID = CLSID_TableViewer
                ip.Add(pGPParam)

                Return ip
            Catch ex As Exception
                ' Any exception while building returns Nothing instead of a partial array.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the standard validation, then walks the parameters in index order. The output schema
    ''' (index 2) is derived before the field list (index 3) is trimmed, so both use the same pass's
    ''' values. Each Exit For inside the parameter loop stops all remaining checks and returns the
    ''' messages gathered so far.
    ''' </summary>
    Private Function IGPFunction_Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate

        Dim longi As Integer
        Dim sSource, sTarget As String
        Dim pFCTarget As IFeatureClass = Nothing
        Dim pFCSource As IFeatureClass = Nothing
        Dim message As IGPMessage

        Dim pGPMessages As IGPMessages = New GPMessages
        Try
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' InternalValidate returns one message per parameter. That is why GetMessage and
            ' ReplaceError below are addressed by the same index longi as the parameter.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)


            For longi = 0 To pArray.Count - 1
                Dim pGPParam As IGPParameter = pArray.Element(longi)
                Dim pValue As IGPParameter = paramvalues.Element(longi)
                pGPValue = pGPUtilities.UnpackGPValue(pValue)
                message = pGPMessages.GetMessage(longi)
                ' Empty parameters are skipped, so no schema is derived until the output path has
                ' a value.
                If Not pGPValue.IsEmpty Then
                    If longi = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            sTarget = pGPValue.GetAsText
                            ' Any text containing % is passed through ET_Utils.ET_DecodeVars
                            ' before use, so embedded variables are resolved.
                            If sTarget.Contains("%") = True Then
                                sTarget = ET_Utils.ET_DecodeVars(sTarget)
                            End If
                            ' The decoded feature class is written into pFCTarget, which is passed
                            ' by reference.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFCTarget, Nothing)
                        End If
                    ElseIf longi = 1 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            sSource = pGPValue.GetAsText
                            If sSource.Contains("%") = True Then
                                sSource = ET_Utils.ET_DecodeVars(sSource)
                            End If
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFCSource, Nothing)
                        End If
                    ElseIf longi = 2 Then
                        ' The output path is decoded the same way. Its datasource type then
                        ' decides which field conversion applies.
                        Dim sPath = pGPValue.GetAsText
                        If sPath.Contains("%") = True Then
                            sPath = ET_Utils.ET_DecodeVars(sPath)
                        End If

                        Dim ds As String
                        ds = UsedInGP.ET_DatasourceTypeDetail(sPath)
                        ' An empty datasource type skips building the output schema entirely, and
                        ' no error is added for it.
                        If ds <> String.Empty Then
                            ' Fields as value table:
                            Dim pGPVarTarget As IGPValue
                            Dim pGPTarget As IGPParameter
                            ' The output schema starts from the fields of parameter 0, the target
                            ' dataset. The output's shape type is also taken from this dataset
                            ' below.
                            pGPTarget = paramvalues.Element(0)

                            Dim pDETarget As IDETable
                            Dim pDEFclass As IDEFeatureClass
                            Dim pDEClone As IClone
                            Dim pFlds As IFieldsEdit
                            Dim pOutFlds As IFieldsEdit
                            pGPVarTarget = pGPUtilities.UnpackGPValue(pGPTarget)
                            pDETarget = pGPUtilities.DecodeDETable(pGPVarTarget)
                            If pDETarget Is Nothing Then Exit For
                            pDEFclass = pDETarget
                            pFlds = pDETarget.Fields
                            pDEClone = pFlds
                            ' Cloning the field collection means that the conversion and added
                            ' fields below never alter the target's own DE fields.
                            pOutFlds = CType(pDEClone.Clone, IFieldsEdit)

                            Dim pNewFlds As IFields = Nothing
                            ' The cloned fields are converted with the UsedInGP helper that
                            ' matches the workspace. Shapefile output uses the dbf conversion, and
                            ' personal or file geodatabase output uses the geodatabase one. Any
                            ' other type is rejected with an error on the output parameter.
                            If ds = "Shapefile" Then
                                pNewFlds = UsedInGP.ET_ConvertToDbfFields2(pOutFlds, Nothing)
                            ElseIf ds = "PGDB" Or ds = "FGDB" Then
                                Dim pOutputExists As Boolean = False
                                pOutputExists = True
                                ' The name is rejected only when the helper returns True and
                                ' pOutputExists is False afterwards. After the error, the loop
                                ' ends.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sPath, pOutputExists) Then
                                    If Not pOutputExists Then
                                        pGPMessages.ReplaceError(longi, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pNewFlds = UsedInGP.ET_ConvertToPGDBFields2(pOutFlds)
                            Else
                                pGPMessages.ReplaceError(longi, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' If a conversion returns Nothing, the unconverted clone is kept
                            ' rather than dropping all fields.
                            If Not pNewFlds Is Nothing Then
                                pOutFlds = pNewFlds
                            End If

                            Dim pGPValTarget As IGPValue
                            ' Fields to append are looked up in parameter 1, the source dataset.
                            Dim pGPTargetFC As IGPParameter = paramvalues.Element(1)
                            pGPValTarget = pGPUtilities.UnpackGPValue(pGPTargetFC)
                            Dim pDETargFC As IDETable = pGPUtilities.DecodeDETable(pGPValTarget)
                            If pDETargFC Is Nothing Then Exit For
                            Dim pDEFCTarg As IDEFeatureClass = pDETargFC
                            Dim pFldsTarg As IFields = pDETargFC.Fields

                            'fields to copy: (3)
                            Dim iField As Integer
                            Dim pGPVal As IGPValue
                            Dim pGPFldList As IGPParameter
                            pGPFldList = paramvalues.Element(3)
                            pGPVal = pGPUtilities.UnpackGPValue(pGPFldList)
                            If Not pGPVal.IsEmpty Then
                                Dim pValTab As IGPValueTable
                                pValTab = pGPVal 'as in toolvalidator.
                                ' Each listed name is added only when the output fields lack it
                                ' and the source has it. Only the name and type are copied, so the
                                ' other properties come from a new Field object. For example,
                                ' suppose the target has NAME, the list is NAME and POP, and the
                                ' source has POP as an integer. Then NAME is skipped and an
                                ' integer field POP is appended.
                                For i = 0 To pValTab.RecordCount - 1
                                    pGPVal = pValTab.GetValue(i, 0)
                                    If Not pGPVal.IsEmpty Then
                                        Dim sFieldName As String = pGPVal.GetAsText
                                        iField = pOutFlds.FindField(sFieldName)

                                        If iField = -1 AndAlso pDETargFC.Fields.FindField(sFieldName) <> -1 Then
                                            Dim sFld As Integer
                                            sFld = pDETargFC.Fields.FindField(sFieldName)

                                            Dim pFld As IField
                                            pFld = pDETargFC.Fields.Field(sFld)
                                            Dim pfieldEd As IFieldEdit2 = New Field()
                                            pfieldEd.Name = pFld.Name
                                            pfieldEd.Type = pFld.Type
                                            pOutFlds.AddField(pfieldEd)
                                        End If
                                    End If
                                Next i
                            End If
                            ' The output value itself is cloned, keeping its path. The cloned
                            ' feature class then receives the target's shape type and the derived
                            ' fields.
                            pDEClone = pGPValue
                            Dim pGPOutFC As IGPValue
                            pGPOutFC = CType(pDEClone.Clone, IGPValue)

                            Dim pDEFCOut As IDEFeatureClass
                            pDEFCOut = pGPOutFC
                            pDEFCOut.ShapeType = pDEFclass.ShapeType

                            pDETarget = pDEFCOut
                            pDETarget.Fields = pOutFlds
                            pGPOutFC = pDETarget
                            ' Writing the rebuilt value back into the output parameter is what
                            ' publishes the derived schema to the dialog or model.
                            pGPUtilities.PackGPValue(pGPOutFC, pValue)
                        End If
                    ElseIf longi = 3 Then

                        Dim pGPValTarget As IGPValue
                        Dim pGPTargetFC As IGPParameter = paramvalues.Element(0)
                        pGPValTarget = pGPUtilities.UnpackGPValue(pGPTargetFC)
                        Dim pDETargFC As IDETable = pGPUtilities.DecodeDETable(pGPValTarget)
                        If pDETargFC Is Nothing Then Exit For
                        Dim pDEFCTarg As IDEFeatureClass = pDETargFC
                        Dim pFldsTarg As IFields = pDETargFC.Fields

                        Dim pGPSourceFC As IGPParameter = paramvalues.Element(1)
                        Dim pGPValSource As IGPValue
                        pGPValSource = pGPUtilities.UnpackGPValue(pGPSourceFC)
                        Dim pDETableSource As IDETable = pGPUtilities.DecodeDETable(pGPValSource)
                        If pDETableSource Is Nothing Then Exit For
                        Dim pDEFCSource As IDEFeatureClass = pDETableSource
                        Dim pSourceFlds As IFields = pDETableSource.Fields


                        Dim pValTab As IGPValueTable
                        ' The unpacked parameter value is used directly as the value table.
                        ' Removing a row from it therefore changes the parameter the user sees.
                        pValTab = pGPValue 'as in toolvalidator.
                        For i = 0 To pValTab.RecordCount - 1
                            Dim pGPVal As IGPValue = pValTab.GetValue(i, 0)
                            If Not pGPVal.IsEmpty Then
                                Dim sFieldName As String = pGPVal.GetAsText
                                Dim iField As Integer
                                iField = pFldsTarg.FindField(sFieldName)
                                ' A name missing from the target is kept unless the source defines
                                ' it as a geometry or object ID field.
                                If iField = -1 Then

                                    Dim sFieldIndex As Integer
                                    sFieldIndex = pSourceFlds.FindField(sFieldName)
                                    If sFieldIndex <> -1 Then
                                        Dim pFieldSelect As IField
                                        pFieldSelect = pSourceFlds.Field(sFieldIndex)
                                        If pFieldSelect.Type = esriFieldType.esriFieldTypeGeometry Or pFieldSelect.Type = esriFieldType.esriFieldTypeOID Then
                                            ' After any removal, the row loop exits, so indices
                                            ' are never reused after the table shifts. At most one
                                            ' row is removed per Validate call. For example, with
                                            ' rows NAME and POP and a target that already has
                                            ' NAME, row 0 is removed. POP would only be checked on
                                            ' a later pass.
                                            pValTab.RemoveRecord(i)
                                            Exit For
                                        End If
                                    End If
                                Else
                                    pValTab.RemoveRecord(i)
                                    Exit For
                                End If
                            End If
                        Next i

                    End If

                End If
            Next longi
            Return pGPMessages
        Catch ex As Exception
            ' Any exception is reported as one error built from Err.Description, and the messages
            ' are still returned.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate ")
            Return pGPMessages
        End Try
    End Function
    ''' <summary>
    ''' Decodes the inputs and applies the overwrite rule to the output. It then collects the
    ''' non-empty field names and runs one external command. Failures are reported through message
    ''' rather than thrown.
    ''' </summary>
    Private Sub IGPFunction_Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements IGPFunction.Execute
        Dim pFCTarget As IFeatureClass = Nothing
        Dim pFCSource As IFeatureClass = Nothing
        Dim pGPParam As IGPParameter

        Try
            pArray = paramvalues

            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value 'target
            ' The parameter value may be a variable, for example in a model, so it is unpacked
            ' before decoding. The same pattern repeats for each parameter below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFCTarget, Nothing)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value 'source
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFCSource, Nothing)

            'OUTPUT DATASOURCE
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value 'out source
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim outName As String = pGPValue.GetAsText

            Dim pGPProcessor As IGeoProcessorSettings
            ' The environment manager is read as IGeoProcessorSettings to get the user's overwrite
            ' preference.
            pGPProcessor = envMgr

            ' An existing output is deleted only when overwriting is allowed. Otherwise the run
            ' stops before any command is built.
            If (pGPUtilities.Exists(pGPValue) = True) Then
                If pGPProcessor.OverwriteOutput Then
                    message.AddWarning(outName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            ' Fields as value table;
            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim OutFields As List(Of String)
            Dim pValTab As IGPValueTable

            OutFields = New List(Of String)
            pValTab = pGPValue
            ' An empty table is an error. Rows whose value is empty are skipped silently below, so
            ' every row can still be empty.
            If pValTab.RecordCount = 0 Then
                message.AddError(2, "No fields selected.")
                Exit Sub
            End If

            Dim pGPVal As IGPValue
            Dim longi As Integer

            For longi = 0 To pValTab.RecordCount - 1
                pGPVal = pValTab.GetValue(longi, 0)
                If Not pGPVal.IsEmpty Then
                    Dim sFieldName As String = pGPVal.GetAsText
                    OutFields.Add(sFieldName)
                End If
            Next

            Dim sErrorMessage As String = "Check log file for details."
            Dim sModuleName As String = "CopyFields"
            Dim sCmd As String
            ' Each argument is wrapped in double quotes, so paths and names that contain spaces
            ' each stay a single token in the command.
            Dim sInputTarget As String = """" & UsedInGP.ET_GetDatasetPath(pFCTarget) & """"
            Dim sInputSource As String = """" & UsedInGP.ET_GetDatasetPath(pFCSource) & """"
            Dim sParam As String = """" & outName & """"
            Dim SFieldsOut As String = """" & UsedInGP.stringListFromList(OutFields) & """"
            ' The command is the module name followed by target path, source path, output name and
            ' field list, in that order, separated by spaces.
            sCmd = sModuleName & " " & sInputTarget & " " & sInputSource & " " & sParam & " " & SFieldsOut

            ' Only a False result is reported. A True result adds no message.
            Dim bRes As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCmd)
            If Not bRes Then
                message.AddError(2, "Error occured in " & sModuleName & sErrorMessage)
            End If

        Catch ex As Exception
            message.AddError(2, "Clean Pseudo Nodes error: " & Err.Description)
        End Try
    End Sub

End Class
