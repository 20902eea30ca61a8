Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry


''' <summary>
''' Geoprocessing tool that exports the nodes of a polyline layer to a point feature class. The
''' actual work is passed as a command line to LORBEVAN_RunVELVONO.
''' </summary>
Public Class LORBEVANExportNodes
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Holds the most recently unpacked parameter value. Validate and Execute both overwrite it as
    ''' they walk the parameters, and Validate clones it to build the output schema, so its content
    ''' only has meaning within a single call.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds parameter definitions for Validate, filled from ParameterInfo on the first validation.
    ''' Execute replaces it with the runtime parameter values, so any later Validate on this
    ''' instance walks those values instead.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One helper instance is shared by both methods; it unpacks and packs values, checks whether
    ''' datasets exist and deletes them.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass
    ''' <summary>
    ''' The setter discards assignments, so the getter re-reads ET_AllowBackground on every query.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Export Nodes"
        End Get
    End Property
    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            ' The index selects this tool's entry in the shared function-name list in LORBEVANUtils.
            Return CType(LORBEVANUtils.CreateFunctionNames(7), IName)
        End Get
    End Property
   
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1090
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' Resolves the help file next to the running application's directory rather than
            ' through a fixed path.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANExportNodes.xml"
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANExportNodes"
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function


    ''' <summary>
    ''' Builds six parameters in a fixed order: input layer, output feature class, three node-type
    ''' flags and the link field. Validate and Execute read them by position 0 to 5, so inserting or
    ''' reordering one here means updating both of those methods.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pParameterArray As IArray
            Dim pParameter As IGPParameterEdit

            Dim pUID As UID = New UIDClass()

            Try
                ' This class id is assigned to the link field parameter as its control further
                ' down.
                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                pParameterArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                'Input Dataset
                pParameter = New GPParameterClass
                Dim pPLDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' Restricting the domain to polylines limits the input to line feature layers.
                pPLDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pParameter.DataType = New GPFeatureLayerTypeClass
                pParameter.Domain = CType(pPLDomain, IGPDomain)

                pParameter.Value = New GPFeatureLayerClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Input Dataset"
                pParameter.Name = "input_dataset"
                pParameter.Enabled = True
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                pParameterArray.Add(pParameter)
                'oooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo

                'Output Feature Class
                pParameter = New GPParameterClass
                pParameter.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassTypeClass
                pParameter.Value = New DEFeatureClassClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParameter.DisplayName = "Output Feature Class"
                pParameter.Name = "out_feature_class"
                pParameter.Enabled = True
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParameter)
                'oooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo

                'export dangling nodes
                pParameter = New GPParameterClass
                pParameter.DataType = New GPBooleanTypeClass
                pParameter.Value = New GPBooleanClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Export dangling nodes"
                pParameter.Enabled = True
                pParameter.Name = "export_dangling"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameter)
                'oooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo

                'export pseudo nodes
                pParameter = New GPParameterClass
                pParameter.DataType = New GPBooleanTypeClass
                pParameter.Value = New GPBooleanClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Export pseudo nodes"
                pParameter.Enabled = True
                pParameter.Name = "export_pseudo"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameter)
                'oooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo

                'export regular nodes
                pParameter = New GPParameterClass
                pParameter.DataType = New GPBooleanTypeClass
                pParameter.Value = New GPBooleanClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Export regular nodes"
                pParameter.Enabled = True
                pParameter.Name = "export_regular"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameter)
                'oooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo

                'polyline link field
                pParameter = New GPParameterClass()
                ' The field type combined with AddDependency on "input_dataset" makes the field
                ' list come from the chosen input layer. The domain limits choices to short
                ' integer, long integer and string fields.
                pParameter.DataType = New ESRI.ArcGIS.Geodatabase.FieldTypeClass()
                Dim pFieldDomain As IGPFieldDomain = New GPFieldDomainClass
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeString)
                pParameter.Domain = CType(pFieldDomain, IGPDomain)

                pParameter.Value = New ESRI.ArcGIS.Geodatabase.FieldClass()
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Polyline ID field"
                pParameter.Enabled = True
                pParameter.AddDependency("input_dataset")
                pParameter.Name = "link_field"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameter.ControlCLSID = pUID
                pParameterArray.Add(pParameter)

                Return pParameterArray
            Catch
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Runs the standard internal validation first and returns its messages. For the output
    ''' parameter only, it also writes a point schema back into the parameter values so tools
    ''' chained after this one can see the output fields before anything runs.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pGPMessages As IGPMessages = New GPMessagesClass()
        Try
            If pArray Is Nothing Then pArray = Me.ParameterInfo
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim iCount As Integer
            Dim pParam As IGPParameter
            Dim pParam1 As IGPParameter
            For iCount = 0 To pArray.Count - 1
                pParam = pArray.Element(iCount)
                pParam1 = paramvalues.Element(iCount)
                pGPValue = pGPUtilities.UnpackGPValue(pParam1)
                Dim pMessage As IGPMessage = pGPMessages.GetMessage(iCount)
                ' Empty parameters are skipped, so no output schema is built until an output path
                ' has been given.
                If Not pGPValue.IsEmpty Then
                    If iCount = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim strFCName As String = pGPValue.GetAsText
                            ' Names containing "%" are passed through ET_DecodeVars before use.
                            If strFCName.Contains("%") Then
                                strFCName = ET_Utils.ET_DecodeVars(strFCName)
                            End If
                        End If
                    ElseIf iCount = 1 Then
                        ' Variable references such as "%name%" in the output path are decoded
                        ' before the data source type is looked up.
                        Dim strFCName2 As String = pGPValue.GetAsText
                        If strFCName2.Contains("%") Then
                            strFCName2 = ET_Utils.ET_DecodeVars(strFCName2)
                        End If
                        Dim strDSTD As String = UsedInGP.ET_DatasourceTypeDetail(strFCName2)
                        ' The schema is only built when ET_DatasourceTypeDetail returns a
                        ' non-empty string for the output path.
                        If Not strDSTD = String.Empty Then
                            ' A new fields collection starts empty, so each FindField below
                            ' returns -1. All three fields are then added in order: Shape as
                            ' geometry, ET_Valency as integer and ET_Type as string.
                            Dim pFields As IFieldsEdit = New ESRI.ArcGIS.Geodatabase.FieldsClass
                            Dim idx As Long = pFields.FindField("Shape")
                            If idx = -1 Then
                                Dim pField As IFieldEdit = New FieldClass
                                pField.Name = "Shape"
                                pField.Type = esriFieldType.esriFieldTypeGeometry
                                pFields.AddField(CType(pField, IField))
                            End If
                            idx = pFields.FindField("ET_Valency")
                            If idx = -1 Then
                                Dim pField As IFieldEdit = New FieldClass
                                pField.Name = "ET_Valency"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                pFields.AddField(CType(pField, IField))
                            End If
                            idx = pFields.FindField("ET_Type")
                            If idx = -1 Then
                                Dim pField As IFieldEdit = New FieldClass
                                pField.Name = "ET_Type"
                                pField.Type = esriFieldType.esriFieldTypeString
                                pFields.AddField(CType(pField, IField))
                            End If
                            ' Works on a clone so the shape type and field list are set on a
                            ' separate copy, which is then packed into the parameter.
                            Dim pClone As IClone = CType(Me.pGPValue, IClone)
                            Dim pOutValue As IGPValue = CType(pClone.Clone, IGPValue)
                            Dim pOutputSchema As IDEFeatureClass = CType(pOutValue, IDEFeatureClass)
                            pOutputSchema.ShapeType = esriGeometryType.esriGeometryPoint
                            Dim pTable As IDETable = CType(pOutputSchema, IDETable)

                            pTable.Fields = CType(pFields, IFields)
                            pOutValue = CType(pTable, IGPValue)
                            ' Packing into pParam1 writes the schema into paramvalues itself,
                            ' which is how the caller receives it.
                            pGPUtilities.PackGPValue(pOutValue, pParam1)
                        End If
                    ElseIf iCount = 2 Then
                    ElseIf iCount = 3 Then
                    ElseIf iCount = 4 Then
                    ElseIf iCount = 5 Then
                    End If
                End If
            Next iCount
            Return pGPMessages
        Catch
            ' Any exception in the loop is reported as error code 2 with the "EH" prefix, and the
            ' messages gathered so far are still returned.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads the six parameters by position and deletes or refuses an existing output. It then
    ''' builds a single space-separated command line and passes it to LORBEVAN_RunFunction, which
    ''' does the actual node export. Only the success flag comes back from that call.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim strPLFC As IFeatureClass = Nothing
        Dim pGPParam As IGPParameter
        Dim bExportDangling As Boolean
        Dim bExportPseudo As Boolean
        Dim bExportRegular As Boolean
        Dim strField As String = String.Empty
        Try
            pArray = paramvalues
            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value
            ' In models a value can arrive wrapped as a variable, so each parameter is unpacked
            ' before it is read.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pQueryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer fills strPLFC with the feature class behind the input layer; its
            ' dataset path is what goes on the command line.
            pGPUtilities.DecodeFeatureLayer(pGPValue, strPLFC, pQueryFilter)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim strOut As String = pGPValue.GetAsText
            Dim gpEnv As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted only when the OverwriteOutput setting is on. Otherwise
            ' an error is added and the method returns before any external call.
            If pGPUtilities.Exists(pGPValue) Then
                If gpEnv.OverwriteOutput Then
                    message.AddWarning(strOut & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strOut & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            Dim pGPBoolean As IGPBoolean
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The cast assumes the flag parameters hold GPBoolean values, as ParameterInfo defines
            ' them.
            pGPBoolean = CType(pGPValue, IGPBoolean)
            bExportDangling = pGPBoolean.Value

            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPBoolean = CType(pGPValue, IGPBoolean)
            bExportPseudo = pGPBoolean.Value

            pGPParam = pArray.Element(4)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPBoolean = CType(pGPValue, IGPBoolean)
            bExportRegular = pGPBoolean.Value

            ' If no node type is selected, all three are switched on. For example,
            ' False/False/False becomes True/True/True, so leaving every box unchecked exports
            ' every node. This must happen before the command line is built.
            If bExportDangling = False And bExportPseudo = False And bExportRegular = False Then
                bExportDangling = True
                bExportPseudo = True
                bExportRegular = True
            End If

            pGPParam = pArray.Element(5)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' An empty link field leaves strField as String.Empty, so the command line then ends
            ' with a trailing space.
            If pGPValue.IsEmpty = False Then
                strField = Trim(pGPValue.GetAsText)
            End If


            Dim strWarn As String = "Check log file for details."
            Dim strMod As String = "ExportNodes"

            ' Both paths are wrapped in double quotes so spaces inside them do not split the
            ' argument. The field name is appended unquoted.
            Dim strPLFCName As String = """" & UsedInGP.ET_GetDatasetPath(strPLFC) & """"
            Dim strOutput As String = """" & strOut & """"

            ' The Booleans concatenate as "True" or "False", giving for example: ExportNodes
            ' "<input path>" "<output path>" True False True LINK_ID.
            Dim strExecute As String = strMod & " " & strPLFCName & " " & strOutput & " " & bExportDangling & " " & bExportPseudo & " " & bExportRegular & " " & strField
            Dim result As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strExecute)
            ' Only a False return is reported. The details of the failure are left to the log that
            ' strWarn refers to.
            If result = False Then
                message.AddError(2, "Error occured in " & strMod & strWarn)
            End If

        Catch
            ' Exceptions raised anywhere in Execute, including failed casts of parameter values,
            ' end up here as a single error carrying Err.Description.
            message.AddError(2, "Export Nodes error: " & Err.Description)
        End Try
    End Sub

End Class
