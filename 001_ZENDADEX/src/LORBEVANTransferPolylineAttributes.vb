' Implements a geoprocessing tool that takes a target feature layer, a source feature layer, an
' output feature class, an optional search distance and a list of source fields, and hands the
' work to an external runner. ParameterInfo defines the five parameters in a fixed order, and both
' Validate and Execute address them by that position (0 to 4). Validate builds a preview schema
' for the output: the target's fields converted for the output workspace, plus each selected
' source field not already present. It also trims the field list. Execute reads the same five
' values, checks the output against the overwrite setting, and joins them into one quoted command
' string for LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The fields pArray and pGPValue are shared
' by both methods, so whichever method ran last decides what they hold.
Imports Microsoft.VisualBasic
Imports System
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Public Class LORBEVANTransferPolylineAttributes
    Implements IGPFunction
    Implements IGPToolBackground

#Region "Private Variables"
    ' Class Variables
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is Nothing, and Execute replaces it with
    ''' the runtime value array, so Validate reads whichever array was stored last.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance, reused for internal validation, unpacking and packing values,
    ''' decoding layers and tables, existence checks and deleting outputs.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities
#End Region

#Region "Private Methods"

#End Region

#Region "GeoProcessor Function Members"

    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The value comes from the shared ETCommon setting; the setter below discards what is
            ' assigned, so callers cannot change it through this property.
            Return ETCommon.ET_AllowBackground
        End Get
        Set(Value As Boolean)

        End Set
    End Property

    Private ReadOnly Property _IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            _IGPFunction_DisplayName = "Transfer Polyline Attributes"
        End Get
    End Property

    Private ReadOnly Property _IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' The function name object comes from the shared LORBEVANUtils factory, looked up by
            ' this tool's number.
            _IGPFunction_FullName = LORBEVANUtils.CreateFunctionNames(156)
        End Get
    End Property

    Private ReadOnly Property _IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            _IGPFunction_HelpContext = 2006 'an integer that is consistent with other ET help file index
        End Get
    End Property

    Private ReadOnly Property _IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file path is built from the application's install directory, so the .chm
            ' has to sit beside the running assembly.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"

        End Get
    End Property

    Private ReadOnly Property _IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANTransferPolylineAttributes.xml"
        End Get
    End Property

    Private ReadOnly Property _IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            _IGPFunction_Name = "LORBEVANTransferPolylineAttributes"
        End Get
    End Property

    Private ReadOnly Property _IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied for this tool.
            _IGPFunction_DialogCLSID = Nothing

        End Get
    End Property
    ''' <summary>
    '''  a1)	Get renderer information if specified in model elements. 
    ''' </summary>
    ''' <param name="pParam"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _IGPFunction_GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No renderer is supplied for any parameter.
        Return Nothing
    End Function

    Private Function _IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function
    ''' <summary>
    '''     a)	Identify the parameters. This should define what parameters are passed into the 
    '''     function and if they are output, input, or both
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property _IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim [paramArray] As IArray
            Dim parameterArray As IArray
            Dim gpFieldsDomain As IGPFieldDomain
            Dim gpParamer As IGPParameterEdit
            Dim pClsId As New UID
            Try
                ' This class id is assigned below as the ControlCLSID of the Fields To Transfer
                ' parameter, which selects the control used to edit that list.
                pClsId.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                ' The order in which parameters are added fixes their indexes (0 target, 1 source,
                ' 2 output, 3 distance, 4 fields); Validate's Select Case and Execute's Element(n)
                ' calls depend on these positions, so reordering means changing both methods.
                parameterArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                '//a.	Target dataset DE feature layer required esriGPParameterDirectionInput
                gpParamer = New GPParameter
                gpParamer.DataType = New GPFeatureLayerType
                ' An empty GPFeatureLayer gives the parameter a typed but unset starting value,
                ' which Validate sees as IsEmpty and skips.
                gpParamer.Value = New GPFeatureLayer
                gpParamer.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                gpParamer.DisplayName = "Target Dataset"
                gpParamer.Name = "target_dataset"
                gpParamer.Enabled = True
                gpParamer.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(gpParamer)

                '//b.	Source dataset DE feature layer required
                gpParamer = New GPParameter
                gpParamer.DataType = New GPFeatureLayerType
                gpParamer.Value = New GPFeatureLayer
                gpParamer.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                gpParamer.DisplayName = "Source Dataset"
                gpParamer.Name = "source_dataset"
                gpParamer.Enabled = True
                gpParamer.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(gpParamer)

                '/c.	output feature class required 
                gpParamer = New GPParameter
                gpParamer.DataType = New DEFeatureClassType
                ' The output is a DEFeatureClass data element, so Validate can set its shape type
                ' and fields as a schema before any dataset exists.
                gpParamer.Value = New DEFeatureClass
                gpParamer.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                gpParamer.DisplayName = "Output Feature Class"
                gpParamer.Enabled = True
                gpParamer.Name = "out_feature_class"
                gpParamer.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(gpParamer)

                '/d.	Distance. (Distance between two points that is used when processing feature layers.) optional
                gpParamer = New GPParameter
                ' The distance is a plain double with no unit; Execute treats an empty or
                ' non-numeric value as 0.
                gpParamer.DataType = New GPDoubleType
                gpParamer.Value = New GPDouble
                gpParamer.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                gpParamer.DisplayName = "Search distance"
                gpParamer.Enabled = True
                gpParamer.Name = "search_distance"
                gpParamer.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(gpParamer)

                '//e.	Fields to Transfer required  dependent on Source dataset
                gpParamer = New GPParameter
                Dim pValueTableUID As UID = New UID
                pValueTableUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim gpValueTableType As IGPValueTableType = New GPValueTableType
                Dim pFldType As IGPDataType = New FieldType
                gpFieldsDomain = New GPFieldDomain
                ' The domain limits the offered fields to small integer, integer, single, double,
                ' string and date types.
                gpFieldsDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                gpFieldsDomain.AddType(esriFieldType.esriFieldTypeInteger)
                gpFieldsDomain.AddType(esriFieldType.esriFieldTypeSingle)
                gpFieldsDomain.AddType(esriFieldType.esriFieldTypeDouble)
                gpFieldsDomain.AddType(esriFieldType.esriFieldTypeString)
                gpFieldsDomain.AddType(esriFieldType.esriFieldTypeDate)
                gpParamer.Domain = gpFieldsDomain
                ' The value table has a single column named Field, so every row holds one field
                ' name, read later with GetValue(row, 0).
                gpValueTableType.AddDataType(pFldType, "Field", 10, pValueTableUID)
                gpParamer.DataType = gpValueTableType
                Dim gpValueTable As IGPValueTable = New GPValueTable
                ' The starting value table gets the same field column type, so rows the user adds
                ' match the declared column.
                gpValueTable.AddDataType(pFldType)
                gpParamer.Value = gpValueTable
                gpParamer.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                gpParamer.DisplayName = "Fields To Transfer"
                gpParamer.Enabled = True
                ' The dependency ties the offered field names to the source_dataset parameter;
                ' Validate and Execute likewise look the names up in the source table.
                gpParamer.AddDependency("source_dataset")
                gpParamer.Name = "Fields_To_Transfer"
                gpParamer.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                gpParamer.ControlCLSID = pClsId
                parameterArray.Add(gpParamer)

                [paramArray] = parameterArray
                Return [paramArray]
            Catch
                ' Any exception while building the parameters returns Nothing; Validate then
                ' stores Nothing in pArray, its later call to pArray.Count throws, and it reports
                ' its generic EH error.
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    '''     b)	The validation should be as thorough as possible to prevent any issues in the model. <br/>
    '''     That is check for corrupt datasets, invalid names, etc. <br/>c)	Parameter validations should also check to make sure data requirements are up held. 
    ''' </summary>
    ''' <param name="paramvalues"></param>
    ''' <param name="updateValues"></param>
    ''' <param name="envMgr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _IGPFunction_Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pTargetFeatureClass As IFeatureClass = Nothing
        Dim pSourceFeatureClass As IFeatureClass = Nothing
        Dim pGpMessage As IGPMessage
        Dim pGpMessages As IGPMessages
        pGpMessages = New GPMessages
        Dim i As Integer
        Try
            ' Parameter definitions are built once and kept in pArray for later validation passes.
            If (pArray Is Nothing) Then pArray = _IGPFunction_ParameterInfo
            ' InternalValidate does the standard checks and returns the message list; the loop
            ' reads message i for parameter i and replaces it when a custom error applies.
            pGpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                Dim gpParam As IGPParameter
                gpParam = pArray.Element(i)
                Dim v As IGPParameter
                v = paramvalues.Element(i)
                ' Unpacking resolves model variables to their underlying values, so the IsEmpty
                ' and type checks below see real data.
                pGPValue = pGPUtilities.UnpackGPValue(v)
                pGpMessage = pGpMessages.GetMessage(i)
                ' Empty parameters are skipped entirely, so no output schema is built and no
                ' fields are trimmed until those values are filled in.
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        Case 0
                            If (pGPUtilities.Exists(pGPValue)) Then
                                Dim targetPath As String
                                targetPath = pGPValue.GetAsText
                                If targetPath.Contains("%") Then targetPath = ET_Utils.ET_DecodeVars(targetPath)
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pTargetFeatureClass, Nothing)
                            End If
                        Case 1
                            If (pGPUtilities.Exists(pGPValue)) Then
                                Dim sourcePath As String
                                sourcePath = pGPValue.GetAsText
                                If sourcePath.Contains("%") Then sourcePath = ET_Utils.ET_DecodeVars(sourcePath)
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pSourceFeatureClass, Nothing)
                            End If
                        Case 2
                            Dim outputPath As String
                            Dim outputDatasetType As String
                            outputPath = pGPValue.GetAsText
                            ' A path containing % is expanded through ET_Utils.ET_DecodeVars
                            ' before the workspace type is detected, so detection sees the
                            ' expanded path.
                            If outputPath.Contains("%") Then outputPath = ET_Utils.ET_DecodeVars(outputPath)
                            outputDatasetType = UsedInGP.ET_DatasourceTypeDetail(outputPath)
                            ' When ET_DatasourceTypeDetail returns an empty string, the output
                            ' value is left as entered and no schema is attached.
                            If (outputDatasetType <> String.Empty) Then
                                Dim paramvar As IGPParameter
                                Dim targetvalue As IGPValue
                                Dim targetDETable As IDETable
                                paramvar = paramvalues.Element(0)
                                targetvalue = pGPUtilities.UnpackGPValue(paramvar)
                                targetDETable = pGPUtilities.DecodeDETable(targetvalue)
                                If targetDETable Is Nothing Then
                                    ' Exit For here leaves the whole parameter loop, so no later
                                    ' parameter is handled in this pass; the messages gathered so
                                    ' far are still returned.
                                    Exit For
                                End If

                                Dim pTargetDEFeatureClass As IDEFeatureClass = CType(targetDETable, IDEFeatureClass)
                                Dim targetFieldsEdit As IFieldsEdit = CType(targetDETable.Fields, IFieldsEdit)
                                Dim clonedFields As ESRI.ArcGIS.esriSystem.IClone = CType(targetFieldsEdit, ESRI.ArcGIS.esriSystem.IClone)
                                ' The target's field collection is cloned, so adding fields below
                                ' changes only the output schema and never the target layer's
                                ' definition.
                                Dim newFields As IFieldsEdit = CType(clonedFields.Clone, IFieldsEdit)
                                Dim pFieldsDBF As IFields = Nothing
                                '//Output feature class is a shapefile
                                If outputDatasetType = "Shapefile" Then
                                    pFieldsDBF = UsedInGP.ET_ConvertToDbfFields2(CType(newFields, IFields), Nothing)
                                ElseIf outputDatasetType = "PGDB" Or outputDatasetType = "FGDB" Then
                                    Dim existed As Boolean = True
                                    ' The name is rejected only when ET_DoesPGDBFeatureClassExist
                                    ' returns True and sets existed to False; in every other case
                                    ' the conversion goes ahead.
                                    If (UsedInGP.ET_DoesPGDBFeatureClassExist(outputPath, existed)) Then
                                        If Not existed Then
                                            pGpMessages.ReplaceError(i, 2, gpParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    pFieldsDBF = UsedInGP.ET_ConvertToPGDBFields2(CType(newFields, IFields))
                                Else
                                    pGpMessages.ReplaceError(i, 2, gpParam.DisplayName & " Unsupported output workspace")
                                    Exit For
                                End If
                                If Not pFieldsDBF Is Nothing Then
                                    ' If a conversion returns Nothing, the cloned target fields
                                    ' are used unchanged.
                                    newFields = pFieldsDBF
                                End If

                                Dim paramvarSource As IGPParameter
                                Dim SourcePolylinevalue As IGPValue
                                Dim SourceDETable As IDETable
                                paramvarSource = paramvalues.Element(1)
                                SourcePolylinevalue = pGPUtilities.UnpackGPValue(paramvarSource)
                                SourceDETable = pGPUtilities.DecodeDETable(SourcePolylinevalue)
                                If SourceDETable Is Nothing Then
                                    Exit For
                                End If
                                Dim pSourceDEFeatureClass As IDEFeatureClass = CType(SourceDETable, IDEFeatureClass)
                                Dim sourceFields As IFields = SourceDETable.Fields
                                Dim paramvarTransfer As IGPParameter
                                Dim GpValueTransfer As IGPValue
                                ' The field list at index 4 is read here directly; because case 2
                                ' runs before case 4 in the same loop, it sees the list before
                                ' case 4 trims it in this pass.
                                paramvarTransfer = paramvalues.Element(4)
                                GpValueTransfer = pGPUtilities.UnpackGPValue(paramvarTransfer)
                                Dim pField As IField
                                If Not GpValueTransfer.IsEmpty Then
                                    Dim targetFieldsCollection As IGPValueTable = CType(GpValueTransfer, IGPValueTable)
                                    Dim j As Integer
                                    For j = 0 To targetFieldsCollection.RecordCount - 1
                                        Dim targetFieldsName As IGPValue = targetFieldsCollection.GetValue(j, 0)
                                        If Not targetFieldsName.IsEmpty Then
                                            Dim tmpfldName As String = targetFieldsName.GetAsText
                                            Dim target_idx As Integer = newFields.FindField(tmpfldName)
                                            ' A selected field is added only when the output
                                            ' schema has no field of that name and the source has
                                            ' one. The new field copies just the name and type
                                            ' from the source, so its other properties keep the
                                            ' new Field object's defaults. Example: target fields
                                            ' OBJECTID, Shape, NAME with NAME and SPEED selected
                                            ' and SPEED in the source gives one added field,
                                            ' SPEED.
                                            If target_idx = -1 AndAlso SourceDETable.Fields.FindField(tmpfldName) <> -1 Then
                                                Dim tmpidx As Integer = SourceDETable.Fields.FindField(tmpfldName)
                                                pField = SourceDETable.Fields.Field(tmpidx)
                                                Dim newField As IFieldEdit2 = New Field
                                                newField.Name = pField.Name
                                                newField.Type = pField.Type
                                                newFields.AddField(newField)
                                            End If
                                        End If
                                    Next

                                End If

                                'Set the output parameter
                                Dim targetPointValue As IGPValue
                                Dim targetObject As IDEFeatureClass
                                ' pGPValue still holds the output parameter's value, so cloning it
                                ' gives a new DEFeatureClass copy; that copy takes the target's
                                ' shape type and the computed fields.
                                clonedFields = CType(pGPValue, ESRI.ArcGIS.esriSystem.IClone)
                                targetPointValue = CType(clonedFields.Clone, IGPValue)
                                targetObject = CType(targetPointValue, IDEFeatureClass)
                                targetObject.ShapeType = pTargetDEFeatureClass.ShapeType
                                targetDETable = targetObject
                                targetDETable.Fields = newFields
                                targetPointValue = targetDETable
                                ' The copy is packed back into v, the output parameter in
                                ' paramvalues, so the dialog and downstream model steps see the
                                ' planned output schema.
                                pGPUtilities.PackGPValue(targetPointValue, v)
                            End If
                        ' Case 4 trims the field list in place: it removes a name already present
                        ' in the target, or a source field of geometry or OID type.
                        Case 4
                            Dim paramvarTarget As IGPParameter
                            Dim TargetPolylinevalue As IGPValue
                            Dim targetDETable As IDETable
                            paramvarTarget = paramvalues.Element(0)
                            TargetPolylinevalue = pGPUtilities.UnpackGPValue(paramvarTarget)
                            targetDETable = pGPUtilities.DecodeDETable(TargetPolylinevalue)
                            If targetDETable Is Nothing Then
                                Exit For
                            End If
                            Dim pTargetDEFeatureClass As IDEFeatureClass = CType(targetDETable, IDEFeatureClass)
                            Dim targetFields As IFields = targetDETable.Fields
                            Dim paramvarSource As IGPParameter
                            Dim SourcePolylinevalue As IGPValue
                            Dim SourceDETable As IDETable
                            paramvarSource = paramvalues.Element(1)
                            SourcePolylinevalue = pGPUtilities.UnpackGPValue(paramvarSource)
                            SourceDETable = pGPUtilities.DecodeDETable(SourcePolylinevalue)
                            If SourceDETable Is Nothing Then
                                Exit For
                            End If
                            Dim pSourceDEFeatureClass As IDEFeatureClass = CType(SourceDETable, IDEFeatureClass)
                            Dim sourceFields As IFields = SourceDETable.Fields
                            Dim pField As IField
                            ' pGPValue is the fields parameter's own value table here, so
                            ' RemoveRecord edits the user's list directly.
                            Dim targetFieldsCollection As IGPValueTable = CType(pGPValue, IGPValueTable)
                            Dim j As Integer
                            For j = 0 To targetFieldsCollection.RecordCount - 1
                                Dim targetFieldsName As IGPValue = targetFieldsCollection.GetValue(j, 0)
                                If Not targetFieldsName.IsEmpty Then
                                    Dim tmpfldName As String = targetFieldsName.GetAsText
                                    Dim target_idx As Integer = targetFields.FindField(tmpfldName)
                                    ' Names that are neither in the target nor in the source are
                                    ' left alone.
                                    If target_idx = -1 Then
                                        '//find in source fields
                                        Dim source_idx As Integer = sourceFields.FindField(tmpfldName)
                                        If source_idx <> -1 Then
                                            pField = sourceFields.Field(source_idx)
                                            If pField.Type = esriFieldType.esriFieldTypeGeometry Or pField.Type = esriFieldType.esriFieldTypeOID Then
                                                ' This Exit For leaves only the row loop, so at most
                                                ' one row is removed per validation pass; the next
                                                ' pass removes the next offending row.
                                                targetFieldsCollection.RemoveRecord(j)
                                                Exit For
                                            End If
                                        End If
                                    Else
                                        ' Example: rows NAME and SPEED, with NAME already in the
                                        ' target: NAME is removed and the scan stops, leaving
                                        ' SPEED.
                                        targetFieldsCollection.RemoveRecord(j)
                                        Exit For
                                    End If
                                End If
                            Next

                    End Select
                End If
            Next
            Return pGpMessages
        Catch ex As Exception
            ' Any exception adds one generic error built from Err.Description, and the messages
            ' gathered so far are still returned.
            pGpMessages.AddError(2, "EH " & Err.Description + " Validate ")
            Return pGpMessages
        End Try
    End Function
    ''' <summary>
    '''     d)	This is the actual execution of the model component. The parameters passed in are the GP parameters. and you have to get their values.
    ''' </summary>
    ''' <param name="paramvalues"></param>
    ''' <param name="trackcancel"></param>
    ''' <param name="envMgr"></param>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Private Sub _IGPFunction_Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements IGPFunction.Execute
        Dim gpParam As IGPParameter
        Dim pTargetFeatureClass As IFeatureClass = Nothing
        Dim pSourceFeatureClass As IFeatureClass = Nothing
        Dim pTargetFeatureName As String
        Try
            ' From here on pArray holds the runtime values instead of the parameter definitions.
            pArray = paramvalues
            gpParam = pArray.Element(0)
            pGPValue = gpParam.Value
            ' Model variables are unpacked to their underlying values before decoding, and the
            ' same is done for every parameter below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The decoded feature classes are used only to get their dataset paths for the command
            ' string.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pTargetFeatureClass, Nothing)
            gpParam = pArray.Element(1)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pSourceFeatureClass, Nothing)
            gpParam = pArray.Element(2)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pTargetFeatureName = pGPValue.GetAsText
            Dim gpSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted with a warning when the geoprocessing overwrite
            ' setting is on; otherwise an error is added and nothing runs.
            If pGPUtilities.Exists(pGPValue) Then
                If gpSettings.OverwriteOutput = True Then
                    message.AddWarning(pTargetFeatureName & " exists. It will be overwritten")
                    'call internal geoprocessing method to delete the existing output dataset
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pTargetFeatureName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            gpParam = pArray.Element(3)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim distance As Double
            ' An empty or non-numeric distance becomes 0; otherwise the text is converted
            ' implicitly to Double, so "25.5" gives 25.5.
            If Not IsNumeric(pGPValue.GetAsText) Then
                distance = 0
            Else
                distance = pGPValue.GetAsText
            End If
            gpParam = pArray.Element(4)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim targetFieldsList As List(Of String) = New List(Of String)
            Dim targetFieldsCollection As IGPValueTable = CType(pGPValue, IGPValueTable)
            ' Only a table with no rows is rejected here; rows with empty values are skipped
            ' below, so a table holding only empty rows still runs with an empty field list.
            If targetFieldsCollection.RecordCount = 0 Then
                message.AddError(2, "No fields selected.")
                Exit Sub
            End If
            Dim j As Integer
            For j = 0 To targetFieldsCollection.RecordCount - 1
                Dim targetFieldsName As IGPValue = targetFieldsCollection.GetValue(j, 0)
                Dim fieldName As String
                If Not (targetFieldsName.IsEmpty) Then
                    fieldName = targetFieldsName.GetAsText
                    targetFieldsList.Add(fieldName)
                End If
            Next

            Dim strMsgHeader As String
            strMsgHeader = "Check log file for details."
            Dim toolName = "TransferPolylineAttributes"
            ' Each path and the field list is wrapped in double quotes, so values containing
            ' spaces stay one argument; the distance is inserted unquoted through CStr.
            Dim strTarget As String = """" & UsedInGP.ET_GetDatasetPath(pTargetFeatureClass) & """"
            Dim strSource As String = """" & UsedInGP.ET_GetDatasetPath(pSourceFeatureClass) & """"
            Dim strOut_feature_class As String = """" & pTargetFeatureName & """"
            Dim strFields_To_Transfer As String = """" & UsedInGP.stringListFromList(targetFieldsList) & """"
            ' The result has the form TransferPolylineAttributes "<target>" "<source>" "<output>"
            ' <distance> "<fields>", separated by single spaces.
            Dim strbuf As String = toolName + " " + strTarget + " " + strSource + " " + strOut_feature_class + " " + CStr(distance) + " " + strFields_To_Transfer
            ' The whole command goes to the runner as one string; a False result is reported as an
            ' error naming the tool.
            Dim res As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strbuf)
            If Not res Then
                message.AddError(2, "Error occured in " & toolName & strMsgHeader)
                Exit Sub
            End If
        Catch ex As Exception
            ' Any exception becomes an error message on the tool instead of propagating to the
            ' caller.
            message.AddError(2, " error: " & Err.Description)
        End Try

    End Sub
#End Region

End Class
