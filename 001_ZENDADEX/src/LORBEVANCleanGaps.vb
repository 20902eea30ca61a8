' Exposes polygon gap cleaning as an ArcGIS geoprocessing tool by implementing IGPFunction:
' ParameterInfo defines four parameters, Validate runs on every dialog change, and Execute runs
' the command. Validate fills in a default fuzzy tolerance computed from the input feature class
' and derives the output schema from the input fields. Execute reads the same four values by
' index, settles overwrite and tolerance, and passes one quoted command string to
' LORBEVAN_RunFunction. Both methods share the GPUtilities instance and the pGPValue and pArray
' fields, so the parameter order fixed in ParameterInfo is what Validate and Execute rely on.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Geoprocessing tool that checks its four positional parameters and hands the actual gap cleaning
''' to the "CleanGaps" command through LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANCleanGaps
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch slot for the value currently being read, overwritten parameter by parameter in both
    ''' Validate and Execute; it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions for Validate, built on first use; Execute overwrites it with
    ''' the run's parameter values, so later Validate calls on the same instance compare against
    ''' those.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Created once per tool instance and used for every unpack, pack, decode, exists and delete
    ''' call in this class.
    ''' </summary>
    Private pGPUtilities As GPUtilities

    ''' <summary>
    ''' The setter ignores its value, so background execution is decided only by ET_AllowBackground
    ''' each time the property is read.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
            '**Do Nothing
        End Set
    End Property


#Region "Private Methods"


#End Region

#Region "Construction"
    ' Constructor
    Public Sub New()
        pGPUtilities = New GPUtilities
    End Sub
#End Region

#Region "IGPFunction Implementation"
    '/// <summary>
    '/// Tool DisplayName
    '/// </summary>
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Clean Gaps"
        End Get
    End Property

    ''' <summary>
    ''' The tool's name object comes from the shared LORBEVANUtils.CreateFunctionNames helper,
    ''' selected by the fixed position passed in.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim Pos As Integer = 46
            Return CType(LORBEVANUtils.CreateFunctionNames(Pos), IName)
        End Get
    End Property

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1012
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up next to the running assembly, not in the current
            ' directory.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANCleanGaps.xml"
        End Get
    End Property

    '/// <summary>
    '/// Tool name
    '/// </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANCleanGaps"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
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
    ''' The order added here fixes the indices 0 to 3 that Validate and Execute read, so inserting
    ''' or reordering parameters requires changing every Element(n) lookup below.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim parameters As IArray = New Array

                Dim InFeaturesParam As IGPParameterEdit3 = New GPParameter
                ' The domain accepts only polygon feature layers, so the framework rejects points
                ' and lines before Validate's own checks run.
                Dim featureClassDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                featureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                InFeaturesParam.DataType = New GPFeatureLayerType
                InFeaturesParam.Domain = featureClassDomain
                InFeaturesParam.Value = New GPFeatureLayer
                InFeaturesParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                InFeaturesParam.DisplayName = "Input Dataset"
                InFeaturesParam.Name = "input_dataset"
                InFeaturesParam.Enabled = True
                InFeaturesParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(InFeaturesParam)

                Dim OutFeatureClassParam As IGPParameterEdit3 = New GPParameter
                OutFeatureClassParam.DataType = New DEFeatureClassType
                OutFeatureClassParam.Value = New DEFeatureClass
                OutFeatureClassParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                OutFeatureClassParam.DisplayName = "Output Feature Class"
                OutFeatureClassParam.Name = "out_feature_class"
                OutFeatureClassParam.Enabled = True
                OutFeatureClassParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(OutFeatureClassParam)

                Dim CleanSourcePolygonsParam As IGPParameterEdit3 = New GPParameter
                CleanSourcePolygonsParam.DataType = New GPBooleanType
                CleanSourcePolygonsParam.Value = New GPBoolean
                CleanSourcePolygonsParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                CleanSourcePolygonsParam.DisplayName = "Clean source polygons"
                CleanSourcePolygonsParam.Enabled = True
                CleanSourcePolygonsParam.Name = "clean_polygons"
                CleanSourcePolygonsParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameters.Add(CleanSourcePolygonsParam)

                ' Left empty here; Validate writes a computed default into it once a valid input
                ' is chosen, unless the user has already edited it.
                Dim FuzzyToleranceParam As IGPParameterEdit3 = New GPParameter
                FuzzyToleranceParam.DataType = New GPDoubleType
                FuzzyToleranceParam.Value = New GPDouble
                FuzzyToleranceParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                FuzzyToleranceParam.DisplayName = "Fuzzy Tolerance"
                FuzzyToleranceParam.Enabled = True
                FuzzyToleranceParam.Name = "fuzzy_tolerance"
                FuzzyToleranceParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameters.Add(FuzzyToleranceParam)

                Return parameters
            Catch
                ' Any failure while building the definitions yields Nothing instead of a partial
                ' list.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's standard checks first, then walks the parameters by index to add
    ''' tool-specific defaults, schema and warnings; any exception is turned into an error message
    ''' instead of escaping to the dialog.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim ReturnMessages As IGPMessages = New GPMessages
        Dim FFeatureClass As IFeatureClass = Nothing
        Dim j As Integer
        Dim iMessage As IGPMessage
        Dim FuzzyTolerance As Double
        Dim pGPParam, pGPValueParam, pGPMessageParam As IGPParameter
        Try
            Dim bOwnArray As Boolean = pArray Is Nothing
            ' Definitions are built only once and reused, because InternalValidate needs them on
            ' every call.
            If pArray Is Nothing Then pArray = Me.ParameterInfo()
            ' The returned messages are indexed by parameter position, which is why each branch
            ' below replaces message j.
            ReturnMessages = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            ' Run initialize here
            For j = 0 To pArray.Count - 1
                pGPParam = CType(pArray.Element(j), IGPParameter)
                pGPMessageParam = CType(paramvalues.Element(j), IGPParameter)
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPMessageParam)

                iMessage = ReturnMessages.GetMessage(j)
                If Not pGPValue.IsEmpty Then
                    If j = 0 Then
                        If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                            Dim pFieldText As String = pGPValue.GetAsText
                            If pFieldText.Contains("%") Then pFieldText = ET_Utils.ET_DecodeVars(pFieldText)

                            Dim pQueryFilter As IQueryFilter = Nothing
                            CType(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, FFeatureClass, pQueryFilter)
                            ' The computed default also drives the range checks in the j = 3
                            ' branch of this same pass; if the input is empty or missing it stays
                            ' 0 and those range checks are skipped.
                            FuzzyTolerance = ET_CalcFuzzyToleranceFC2(FFeatureClass)

                            pGPValueParam = CType(paramvalues.Element(3), IGPParameter)
                            ' Altered is true once the user has typed a tolerance, so only an
                            ' untouched parameter is overwritten; for example a default of 0.001
                            ' is written as "0.0010000000" by the F10 format.
                            If Not pGPValueParam.Altered Then
                                Dim pGPval As IGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValueParam)
                                pGPval.SetAsText(FuzzyTolerance.ToString("F10"))
                                CType(pGPUtilities, IGPUtilities).PackGPValue(pGPval, pGPValueParam)
                                ' Validation is run again because the messages gathered above
                                ' predate the packed tolerance and would otherwise describe the
                                ' old value.
                                ReturnMessages = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                            End If
                        End If
                    ElseIf j = 1 Then
                        Dim pOutputText As String = pGPValue.GetAsText
                        If pOutputText.Contains("%") Then pOutputText = ET_Utils.ET_DecodeVars(pOutputText)

                        ' An empty type string means the output path was not recognised, so no
                        ' schema is derived yet.
                        Dim sOutputType As String = UsedInGP.ET_DatasourceTypeDetail(pOutputText)
                        If sOutputType <> String.Empty Then
                            pGPValueParam = CType(paramvalues.Element(0), IGPParameter)
                            Dim pInputGPVal As IGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValueParam)
                            Dim pInputTable As IDETable = CType(pGPUtilities, IGPUtilities).DecodeDETable(pInputGPVal)
                            ' Exit Try leaves the whole loop, so parameters 2 and 3 get no
                            ' tool-specific check on this pass and the messages gathered so far
                            ' are returned.
                            If pInputTable Is Nothing Then Exit Try
                            Dim pInputFC As IDEFeatureClass = CType(pInputTable, IDEFeatureClass)

                            Dim pInputFields As IFieldsEdit = CType(pInputTable.Fields, IFieldsEdit)
                            Dim pCloneObj As IClone = CType(pInputFields, IClone)
                            ' Working on a clone keeps the input layer's own field collection
                            ' unchanged while the output schema is edited.
                            Dim pFields As IFieldsEdit = CType(pCloneObj.Clone, IFieldsEdit)
                            Dim pEnvFields As IFields = Nothing
                            Dim pConvFields As IFields

                            If sOutputType = "Shapefile" Then
                                pConvFields = pFields
                                pEnvFields = UsedInGP.ET_ConvertToDbfFields2(pConvFields, Nothing)
                            ElseIf sOutputType = "PGDB" Or sOutputType = "FGDB" Then
                                Dim vExists As Boolean = True
                                ' The error is raised only when the helper call succeeds and sets
                                ' vExists to False; a False return from the helper skips the
                                ' check.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pOutputText, vExists) Then
                                    If vExists = False Then
                                        ReturnMessages.ReplaceError(j, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit Try
                                    End If
                                End If

                                pConvFields = pFields
                                pEnvFields = UsedInGP.ET_ConvertToPGDBFields2(pConvFields)
                            Else
                                ' Any output type other than Shapefile, PGDB or FGDB is rejected
                                ' here and the loop stops.
                                ReturnMessages.ReplaceError(j, 2, pGPParam.DisplayName & " " & "Unsupported output workspace")
                                Exit Try
                            End If

                            ' If conversion returns Nothing, the unconverted clone of the input
                            ' fields is kept as the output schema.
                            If Not pEnvFields Is Nothing Then
                                pFields = CType(pEnvFields, IFieldsEdit)
                            End If

                            ' ET_ID and ET_Gaps are appended only when absent, so an input that
                            ' already carries them does not get duplicate fields.
                            Dim pFldId As Long = pFields.FindField("ET_ID")
                            If pFldId = -1 Then
                                Dim pField As IFieldEdit = New Field
                                pField.Name_2 = "ET_ID"
                                pField.Type_2 = esriFieldType.esriFieldTypeInteger
                                pFields.AddField(CType(pField, IField))
                            End If
                            pFldId = pFields.FindField("ET_Gaps")
                            If pFldId = -1 Then
                                Dim pField As IFieldEdit = New Field
                                pField.Name_2 = "ET_Gaps"
                                pField.Type_2 = esriFieldType.esriFieldTypeString
                                pFields.AddField(CType(pField, IField))
                            End If

                            ' The output value is cloned, marked as polygon and given the derived
                            ' fields, then packed back into parameter 1 so the dialog and model
                            ' builder can see the output schema before the tool runs.
                            pCloneObj = CType(pGPValue, IClone)
                            Dim pOutGPVal As IGPValue = CType(pCloneObj.Clone, IGPValue)
                            Dim pOutFeatureClass As IDEFeatureClass = CType(pOutGPVal, IDEFeatureClass)
                            pOutFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon
                            pInputTable = CType(pOutFeatureClass, IDETable)
                            pInputTable.Fields = CType(pFields, IFields)
                            pOutGPVal = CType(pInputTable, IGPValue)
                            CType(pGPUtilities, IGPUtilities).PackGPValue(pOutGPVal, pGPMessageParam)
                        End If

                    ElseIf j = 2 Then

                    ElseIf j = 3 Then
                        ' CDbl throws on non-numeric text, which the Catch below reports as an
                        ' error instead of a warning.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            ReturnMessages.ReplaceError(j, 2, pGPParam.DisplayName & ":  " & "Negative values are not allowed!")
                        ElseIf CDbl(pGPValue.GetAsText) = 0 Then
                            ReturnMessages.ReplaceWarning(j, "Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!")
                        ElseIf CDbl(pGPValue.GetAsText) > FuzzyTolerance * 100000 And Not FuzzyTolerance = 0 Then
                            ReturnMessages.ReplaceWarning(j, "The assigned tolerance is far too big. The default Fuzzy tolerance will be used!")
                        ElseIf CDbl(pGPValue.GetAsText) < FuzzyTolerance / 100 And Not FuzzyTolerance = 0 Then
                            ReturnMessages.ReplaceWarning(j, "The assigned tolerance is too small. Some of the problems might not be solved!")
                        ElseIf CDbl(pGPValue.GetAsText) > FuzzyTolerance * 1000 And Not FuzzyTolerance = 0 Then
                            ReturnMessages.ReplaceWarning(j, "The assigned tolerance is too big. This might result in some unwanted aproximations of the input shapes!")
                        End If
                    End If
                End If
            Next j

            Return ReturnMessages
        Catch
            ' Err.Description reports the exception that ended the loop; messages already gathered
            ' are kept and the error is appended.
            ReturnMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return ReturnMessages
        End Try
        Return ReturnMessages
    End Function

    ''' <summary>
    ''' Reads the four parameters by position, deals with an existing output, resolves the tolerance
    ''' and hands everything to LORBEVAN_RunFunction as one command string.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pOutFeatureClass As IFeatureClass = Nothing
        Dim pGPParam As IGPParameter
        Dim sOutParam As String
        Dim sClipParam As Boolean
        Dim pgpBoolean As IGPBoolean
        Dim FuzzyTolerance As Double
        Try

            ' Replaces the definitions held in the field with this run's values, which changes
            ' what a later Validate call on this instance compares against.
            pArray = paramvalues
            '  Get Input FeatureClass
            pGPParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParam.Value
            ' Model variables wrap the real value, so they are unpacked before decoding; the same
            ' step repeats for each parameter.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            Dim pQueryFilter As IQueryFilter = Nothing
            CType(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)

            '  Get Output FeatureClass
            pGPParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            sOutParam = pGPValue.GetAsText

            Dim settings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' Set overwrite = True if you want rewrite output, if not dont write any thing
            If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                If settings.OverwriteOutput Then
                    message.AddWarning(sOutParam & " exists. It will be overwritten")
                    CType(pGPUtilities, IGPUtilities).Delete(pGPValue)
                Else
                    message.AddError(2, sOutParam & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            '  Get Clean source polygons option
            pGPParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            ' A parameter left unset is read as whatever the GPBoolean default holds, since its
            ' value is used without checking IsEmpty.
            pgpBoolean = CType(pGPValue, IGPBoolean)
            sClipParam = pgpBoolean.Value

            pGPParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            ' Empty or non-numeric text falls back to the same computed default Validate offers,
            ' while 0 is numeric and is passed on as 0.
            If IsNumeric(pGPValue.GetAsText) Then
                FuzzyTolerance = CType(pGPValue.GetAsText, Double)
            Else
                FuzzyTolerance = ET_CalcFuzzyToleranceFC2(pFeatureClass)
            End If

            ' Each path is wrapped in double quotes so spaces survive, giving a string such as
            ' CleanGaps "<input path>" "<output path>" True 0.001; the Boolean and tolerance use
            ' VB's default string conversion, and a False result is reported as an error instead
            ' of an exception.
            If LORBEVAN_RunFunction("CleanGaps " & """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """" & " " & """" & _
                   sOutParam & """" & " " & CStr(sClipParam) & " " & FuzzyTolerance) = False Then message.AddError(2, "Error occured in " & "CleanGaps" & "Check log file for details.")

        Catch ex As Exception
            ' Exceptions from decoding, deleting or the command call itself end up here as a
            ' single error message on the run.
            message.AddError(2, "Clean Gaps error: " & ex.Message)
        End Try
    End Sub
#End Region

End Class
