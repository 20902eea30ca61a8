' Defines a geoprocessing tool that groups point features into multipoint features, with optional
' order, Z, M and link fields. ParameterInfo defines seven parameters in fixed positions: 0 input
' points, 1 output, 2 multipoint ID field, 3 order field, 4 Z, 5 M and 6 link. Validate and
' Execute read them by those indexes, so the three must stay in step. Validate runs the standard
' checks, then builds a schema for the output parameter: a multipoint class carrying the converted
' input fields, an ET_ID field and Z/M flags. Execute reads the values, handles an existing output
' according to the overwrite setting, and passes everything as one command string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The fields pArray and pGPValue are shared by Validate
' and Execute.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The geoprocessing framework calls ParameterInfo, Validate and Execute on this object, and the
''' private Implements members supply its name, help and metadata.
''' </summary>
Public Class LORBEVANPointToMultipoint
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Holds the value currently being examined. Validate and Execute both overwrite it, so it
    ''' carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with parameter definitions from ParameterInfo the first time it runs,
    ''' but Execute replaces it with the runtime values it receives.
    ''' </summary>
    Private pArray As IArray 'parameters
    ''' <summary>
    ''' One utilities instance is reused to unpack, pack, test existence, delete and decode
    ''' parameter values.
    ''' </summary>
    Private pGPUtilities As IGPUtilities = New GPUtilitiesClass

    ''' <summary>
    ''' Returns the shared background flag. Assignments are ignored, so the value cannot be changed
    ''' for this tool alone.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)
            'Do nothing.
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Points To Multipoints"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(87)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1030
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory of the running application, so it must
            ' be installed there.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANPointToMultipoint.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANPointToMultipoint"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the framework to use its default dialog for the parameters.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' The tool reports itself as licensed in every case.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Builds a new array of seven parameter definitions on every read. Validate and Execute use
    ''' hard-coded indexes, so inserting or reordering a parameter here means changing those indexes
    ''' too. Any exception makes the property return Nothing.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pEditUID As ESRI.ArcGIS.esriSystem.UID = New UIDClass
            Try

                ' The same UID object is set below as the control for every field parameter.
                pEditUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                Dim pParameters As IArray = New ArrayClass
                Dim pParam As IGPParameterEdit = New GPParameterClass

                ' Input Dataset
                Dim pFCDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' Only point feature layers are accepted as input.
                pFCDomain.AddType(esriGeometryType.esriGeometryPoint)
                pParam.DataType = New GPFeatureLayerTypeClass
                pParam.Domain = pFCDomain
                pParam.Value = New GPFeatureLayerClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameters.Add(pParam)

                ' Output feature class 
                pParam = New GPParameter
                ' The output is described as a feature class element, and Validate later replaces
                ' its schema with one derived from the input.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameters.Add(pParam)

                ' Multpoint ID field
                pParam = New GPParameterClass
                pParam.DataType = New FieldType
                Dim fldDomain As IGPFieldDomain = New GPFieldDomainClass
                ' The ID field may be numeric or text.
                fldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                fldDomain.AddType(esriFieldType.esriFieldTypeString)

                pParam.Domain = fldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Multipoint ID field"
                pParam.Enabled = True

                ' The dependency on input_dataset fills the field list from the chosen input
                ' layer. The string must match the Name given to parameter 0.
                pParam.AddDependency("input_dataset")
                pParam.Name = "MultipointID_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParam.ControlCLSID = pEditUID
                pParameters.Add(pParam)

                ' Order field to use for creating multipoints lines
                pParam = New GPParameterClass
                pParam.DataType = New FieldType
                fldDomain = New GPFieldDomainClass
                fldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fldDomain.AddType(esriFieldType.esriFieldTypeDouble)

                pParam.Domain = fldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Order field"
                pParam.Enabled = True

                pParam.AddDependency("input_dataset")
                pParam.Name = "order_field"
                ' The order field accepts only numeric types, unlike the ID and link fields, which
                ' also accept text.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pEditUID
                pParameters.Add(pParam)

                ' Z Value Field
                pParam = New GPParameterClass
                pParam.DataType = New FieldType
                fldDomain = New GPFieldDomainClass
                fldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                ' The geometry type is allowed so that the Shape field can be chosen, which
                ' Execute turns into the token Features.
                fldDomain.AddType(esriFieldType.esriFieldTypeGeometry)

                pParam.Domain = fldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Z value field  (to use features Z values, select the Shape field)"
                pParam.Enabled = True

                pParam.AddDependency("input_dataset")
                pParam.Name = "Z_value_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pEditUID
                pParameters.Add(pParam)

                ' M Value Field
                pParam = New GPParameterClass
                pParam.DataType = New FieldType
                fldDomain = New GPFieldDomainClass
                fldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                fldDomain.AddType(esriFieldType.esriFieldTypeGeometry)

                pParam.Domain = fldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ' The M parameter follows the same Shape-field convention as the Z parameter, and
                ' Execute maps a geometry field chosen here to Features.
                pParam.DisplayName = "M value field  (to use features M values, select the Shape field)"
                pParam.Enabled = True

                pParam.AddDependency("input_dataset")
                pParam.Name = "M_value_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pEditUID
                pParameters.Add(pParam)

                ' Link field
                pParam = New GPParameterClass
                pParam.DataType = New FieldType
                fldDomain = New GPFieldDomainClass
                fldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                fldDomain.AddType(esriFieldType.esriFieldTypeString)

                pParam.Domain = fldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Link field"
                pParam.Enabled = True

                pParam.AddDependency("input_dataset")
                pParam.Name = "link_field"
                ' Every parameter after the multipoint ID field is optional.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pEditUID
                pParameters.Add(pParam)

                Return pParameters
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the standard checks first. Then, for the output parameter only, it packs a derived
    ''' schema back into paramvalues so the framework sees the output's fields and geometry type.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessagesClass
        Dim pXYFeatureClass As IFeatureClass = Nothing
        Dim pDEtable As IDETable
        Dim pDEFeatureClass As IDEFeatureClass
        Dim pGPParameter As IGPParameter
        Dim pInputGPValue As IGPValue
        Dim pOutputGPValue As IGPValue
        Dim pZGPParameter As IGPParameter
        Dim pMGPParameter As IGPParameter
        Dim strMulipointID_Field As String = String.Empty
        Dim strZ_Value_Field As String = ""
        Dim strM_Value_Field As String = ""

        Dim nOutputFeatures As Integer

        Try

            ' Definitions are reloaded only when pArray is Nothing; if Execute has already run,
            ' pArray still holds the runtime values it was given.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If

            ' First call the standard library to run standard validation
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' The Z and M field names are read before the loop because the schema step needs them.
            ' Indexes 4 and 5 match ParameterInfo.
            pZGPParameter = paramvalues.Element(4)
            pOutputGPValue = pGPUtilities.UnpackGPValue(pZGPParameter)
            strZ_Value_Field = pOutputGPValue.GetAsText()

            pMGPParameter = paramvalues.Element(5)
            pInputGPValue = pGPUtilities.UnpackGPValue(pMGPParameter)
            strM_Value_Field = pInputGPValue.GetAsText()

            ' Visits every parameter, but only index 1, the output, builds anything. Any Exit For
            ' below ends the loop and returns the messages collected so far.
            For nOutputFeatures = 0 To pArray.Count - 1
                ' test only the output and the input if validated
                pGPParameter = pArray.Element(nOutputFeatures)
                ' if validated and not empty continue
                pGPValue = pGPUtilities.UnpackGPValue(paramvalues.Element(nOutputFeatures))

                Dim pMessage As IGPMessage = pMessages.GetMessage(nOutputFeatures)
                ' Empty values are skipped, so no schema is produced until an output path is set.
                If (Not pGPValue.IsEmpty) Then
                    If nOutputFeatures = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim strInputFeaturesPath As String = pGPValue.GetAsText
                            If strInputFeaturesPath.Contains("%") Then strInputFeaturesPath = ET_Utils.ET_DecodeVars(strInputFeaturesPath)
                        End If
                    ElseIf nOutputFeatures = 1 Then
                        Dim strOutputFeaturesPath As String = pGPValue.GetAsText
                        ' Paths containing % pass through ET_DecodeVars before the workspace type
                        ' is detected.
                        If strOutputFeaturesPath.Contains("%") Then strOutputFeaturesPath = ET_Utils.ET_DecodeVars(strOutputFeaturesPath)
                        ' The detail string chooses the field conversion. Shapefile, PGDB and FGDB
                        ' are handled, any other non-empty result raises an error, and an empty
                        ' result skips schema building.
                        Dim sfType As String = UsedInGP.ET_DatasourceTypeDetail(strOutputFeaturesPath)
                        If sfType <> String.Empty Then

                            pInputGPValue = pGPUtilities.UnpackGPValue(paramvalues.Element(0))
                            ' The output schema comes from the input table. If the input cannot be
                            ' decoded as a table, the loop stops and the output is left untouched.
                            pDEtable = pGPUtilities.DecodeDETable(pInputGPValue)
                            If pDEtable Is Nothing Then
                                Exit For
                            Else
                                pDEFeatureClass = pDEtable
                            End If

                            Dim pInFields As IFieldsEdit = pDEtable.Fields
                            ' The fields are cloned so that the conversion and the ET_ID addition
                            ' below do not alter the input's own field set.
                            Dim pOutDEFields As IFieldsEdit = DirectCast(pInFields, IClone).Clone

                            Dim pOutDBFFields As IFields = Nothing
                            Dim pConvertFields As IFields

                            If sfType = "Shapefile" Then
                                pConvertFields = pOutDEFields
                                Dim pFieldNames As Dictionary(Of String, String) = Nothing
                                ' For shapefile output, the fields are converted into ones a DBF
                                ' table can hold.
                                pOutDBFFields = UsedInGP.ET_ConvertToDbfFields2(pConvertFields, pFieldNames)
                            ElseIf sfType = "PGDB" Or sfType = "FGDB" Then
                                Dim exist As Boolean = True

                                ' The exist flag is acted on only when the call itself returns
                                ' True. In that case, a False flag puts an error on the output
                                ' parameter and stops validation.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(strOutputFeaturesPath, exist) Then
                                    If Not exist Then
                                        pMessages.ReplaceError(nOutputFeatures, 2, pGPParameter.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pConvertFields = pOutDEFields
                                pOutDBFFields = UsedInGP.ET_ConvertToPGDBFields2(pConvertFields)
                            Else
                                ' Any other workspace type is reported on the output parameter as
                                ' unsupported.
                                pMessages.ReplaceError(nOutputFeatures, 2, pGPParameter.DisplayName + " Unsupported output workspace")
                                Exit For
                            End If

                            ' If the conversion returned Nothing, the cloned input fields are used
                            ' without conversion.
                            If pOutDBFFields IsNot Nothing Then
                                pOutDEFields = pOutDBFFields
                            End If

                            ' Checking if ET_ID field exist
                            Dim ET_ID_FieldIndex As Long = pOutDEFields.FindField("ET_ID")
                            ' ET_ID is added as a long integer only when the fields lack it, so
                            ' validating again does not add a second one.
                            If ET_ID_FieldIndex = -1 Then
                                Dim pField As IFieldEdit = New FieldClass
                                pField.Name = "ET_ID"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                pOutDEFields.AddField(pField)
                            End If

                            ' Find the Z and M value fields
                            Dim Z_ValueField_FieldIndex As Integer = pOutDEFields.FindField(strZ_Value_Field)
                            ' The Z and M flags depend on whether the chosen names are found in
                            ' the converted output fields. Choosing Shape for Z matches the
                            ' geometry field, so HasZ becomes True.
                            Dim M_ValueField_FieldIndex As Integer = pOutDEFields.FindField(strM_Value_Field)
                            ' The output value is cloned and the clone is edited. The parameter
                            ' changes only when the clone is packed back.
                            Dim pOutFields As Object = DirectCast(pGPValue, IClone).Clone()
                            pOutputGPValue = CType(pOutFields, IGPValue)

                            Dim pFeatureclass As IDEFeatureClass
                            pFeatureclass = pOutputGPValue

                            ' The output geometry is always multipoint.
                            pFeatureclass.ShapeType = esriGeometryType.esriGeometryMultipoint

                            If Not Z_ValueField_FieldIndex = -1 Then
                                pFeatureclass.HasZ = True
                            Else

                                pFeatureclass.HasZ = False
                            End If

                            If Not M_ValueField_FieldIndex = -1 Then
                                pFeatureclass.HasM = True
                            Else
                                pFeatureclass.HasM = False
                            End If

                            pDEtable = pFeatureclass
                            pDEtable.Fields = pOutDEFields
                            pOutputGPValue = pDEtable
                            ' Packing writes the new schema into the output slot of paramvalues,
                            ' which is where the framework reads the derived output.
                            pGPUtilities.PackGPValue(pOutputGPValue, paramvalues.Element(nOutputFeatures))
                        End If
                    End If
                End If
            Next

            Return pMessages
        Catch ex As Exception
            ' Failures are returned as error messages instead of being thrown out of Validate.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try

    End Function

    ''' <summary>
    ''' Reads all seven values by position, resolves Shape-field choices for Z and M, and handles an
    ''' existing output. It then hands the conversion to an external runner and reports every
    ''' failure through message.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pTargetFeatureClass As IFeatureClass = Nothing
        Dim pGPParameter As IGPParameter
        Dim orderField As String = String.Empty

        Try

            ' assign from parameters
            pArray = paramvalues

            ' GET INPUT POINTS
            pGPParameter = pArray.Element(0)
            pGPValue = pGPParameter.Value
            ' A value can arrive as a variable and must be unpacked before use. Every parameter
            ' read below repeats this step.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Decodes the input layer into its feature class, which is then used for field lookups
            ' and for the input path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pTargetFeatureClass, Nothing)

            ' GET OUTPUT FEATURES
            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim environmentsPath As String = pGPValue.GetAsText
            Dim pProcessorSettings = DirectCast(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted only when the settings allow overwriting. Otherwise
            ' the tool stops with an error before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pProcessorSettings.OverwriteOutput Then
                    message.AddWarning(environmentsPath + " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, environmentsPath + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            ' GET MULTIPOINT FIELD ID
            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' orderField receives the multipoint ID field from parameter 2. The order field itself
            ' comes from parameter 3 just below.
            orderField = pGPValue.GetAsText

            ' GET ORDER FIELD
            pGPParameter = pArray.Element(3)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim orderFieldPoints As String = pGPValue.GetAsText

            ' GET Z FIELD
            pGPParameter = pArray.Element(4)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim zFieldPoints As String = pGPValue.GetAsText

            Dim zFieldIndex As Integer = pTargetFeatureClass.FindField(zFieldPoints)
            If Not zFieldIndex = -1 Then
                Dim zField As IField = pTargetFeatureClass.Fields.Field(zFieldIndex)
                ' If the chosen field is a geometry field, such as Shape, the literal Features is
                ' sent instead of its name. Any other name, including one that is not found, is
                ' passed as chosen.
                If zField.Type = esriFieldType.esriFieldTypeGeometry Then zFieldPoints = "Features"
            End If

            ' GET M FIELD
            pGPParameter = pArray.Element(5)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim mFieldPoints As String = pGPValue.GetAsText

            Dim mFieldIndex As Integer = pTargetFeatureClass.FindField(mFieldPoints)
            If Not mFieldIndex = -1 Then
                Dim mField As IField = pTargetFeatureClass.Fields.Field(mFieldIndex)
                ' M follows the same rule: choosing Shape sends Features.
                If mField.Type = esriFieldType.esriFieldTypeGeometry Then mFieldPoints = "Features"
            End If

            ' GET LINK FIELD
            pGPParameter = pArray.Element(6)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim linkField As String = pGPValue.GetAsText

            Dim errMessage As String = "Check log file for details."
            Dim Func As String = "PointsToMultipoints"
            ' Paths and optional field names are wrapped in double quotes, so a value containing
            ' spaces stays a single argument.
            Dim InputTable As String = """" + UsedInGP.ET_GetDatasetPath(pTargetFeatureClass) + """"
            Dim OutputTable As String = """" + environmentsPath + """"
            Dim Order_Field As String = """" + orderFieldPoints + """"
            Dim Z_Value_Field As String = """" + zFieldPoints + """"
            Dim M_Value_Field As String = """" + mFieldPoints + """"
            Dim Link_Field As String = """" + linkField + """"


            ' The argument order is fixed: function name, input path, output path, ID field, order
            ' field, Z, M, link. With ID Route, order Seq, Z Shape, M Dist and link Site, it reads
            ' PointsToMultipoints "<input>" "<output>" Route "Seq" "Features" "Dist" "Site", with
            ' the ID field as the only unquoted value.
            Dim Process As String = Func + " " + InputTable + " " + OutputTable + " " + orderField + " " + Order_Field + " " + Z_Value_Field + " " + M_Value_Field + " " + Link_Field

            ' The runner's Boolean result is the only success signal, and errMessage points the
            ' user to its log for details.
            Dim ReturnValue As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(Process)

            If ReturnValue = False Then
                message.AddError(2, "Error occured in " & Func & errMessage)
                Exit Sub
            End If

        Catch ex As Exception
            ' Err.Description here describes the exception caught by this handler.
            message.AddError(2, "Point To Multipoint  error: " + Err.Description)
        End Try

    End Sub

End Class
