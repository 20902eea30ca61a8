' Wraps a geoprocessing tool that takes point features and, from per-point direction, distance and
' central-angle fields, produces a polygon output feature class. ParameterInfo fixes seven
' parameters in positional order, and both Validate and Execute read them by index 0 to 6, so the
' order of that array must stay in step with both methods. Validate runs the framework's standard
' checks, then builds the output schema: it copies the input's fields, adapts them to the output
' workspace type, ensures an ET_ID field and sets a polygon shape type. Execute builds no geometry
' itself. It resolves the parameters, handles an existing output, joins the values into one
' space-separated command string and hands it to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The
' pArray, pGPValue and pGPUtilities fields are shared by both methods.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' The geoprocessing framework reaches this class through IGPFunction, and through
''' IGPToolBackground to ask whether it may run in the background.
''' </summary>
Public Class LORBEVANPointsToPieSegments
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder that is overwritten with each unpacked parameter value in Validate and
    ''' Execute; it keeps only the last value read and carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this lazily from ParameterInfo when it is Nothing, while Execute assigns the
    ''' runtime paramvalues to it; Validate does not reset it, so whatever was stored last is what
    ''' InternalValidate receives.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' A single GPUtilities instance, created with the object and used for validation, unpacking,
    ''' decoding, existence checks and deletion.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    ''' <summary>
    ''' The getter returns the shared ETCommon.ET_AllowBackground flag; the setter discards its
    ''' value, so the setting cannot be changed through this property.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property


    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Points To Pie Segments"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' The function name comes from LORBEVANUtils.CreateFunctionNames with the argument
            ' 101, cast to IName.
            Return CType(LORBEVANUtils.CreateFunctionNames(101), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1098
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file path is built from the application's directory, so the help file is
            ' looked for beside the running assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANPointsToPieSegments.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            ' The same text as the class name.
            Return "LORBEVANPointsToPieSegments"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Nothing here means the tool supplies no custom dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No parameter has a custom renderer.
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Reports the tool as licensed without performing any check.
        Return True
    End Function

    ''' <summary>
    ''' A new array is built on every read, and the Add order defines the indices Validate and
    ''' Execute rely on: 0 input, 1 output, 2 direction field, 3 distance field, 4 angle field, 5
    ''' direction type, 6 direction unit. Any exception returns Nothing; in Validate, pArray.Count
    ''' then throws, and the Catch reports it.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pUID As UID = New UID
            Try
                ' This one UID object is assigned as ControlCLSID to all three field parameters.
                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"  ' field

                ' Array to hold the function parameters
                Dim pParamArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' The variable is reused, but every later parameter is assigned a fresh
                ' GPParameter before it is configured, so each array element is a distinct object.
                Dim pParameter As IGPParameterEdit = New GPParameter   ' each parameter

                ' first parameter
                ' input_dataset
                ' datatype = Feature Layer
                ' Domain = Point features
                Dim pFeatureClassDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                ' Only point geometry is accepted for the input layer.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                pParameter.DataType = New GPFeatureLayerType
                pParameter.Domain = pFeatureClassDomain
                ' Starting from an empty GPFeatureLayer keeps IsEmpty true in Validate until a
                ' layer is chosen.
                pParameter.Value = New GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Input Dataset"
                pParameter.Name = "input_dataset"
                pParameter.Enabled = True
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParameter)

                ' second parameter
                ' out_feature_class
                pParameter = New GPParameter
                ' The output is declared as a DEFeatureClass; its fields and polygon shape type
                ' are filled in later by Validate.
                pParameter.DataType = New DEFeatureClassType
                pParameter.Value = New DEFeatureClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParameter.DisplayName = "Output Feature Class"
                pParameter.Enabled = True
                pParameter.Name = "out_feature_class"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParameter)

                ' third parameter
                ' direction field
                ' datatype = Field
                ' numeric and text fields
                pParameter = New GPParameter
                pParameter.DataType = New FieldType
                Dim pFieldDomain As IGPFieldDomain = New GPFieldDomain
                pFieldDomain = New GPFieldDomain
                pFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)     ' cannot add more than 5 types
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)     ' shp only float other as double
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                ' Of the three field parameters, only the direction field also accepts string
                ' fields; distance and angle accept just the four numeric types.
                pFieldDomain.AddType(esriFieldType.esriFieldTypeString)     ' save as pgdb to catch in validate
                pParameter.Domain = pFieldDomain
                pParameter.Value = New [Field]
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Direction field"
                pParameter.Enabled = True
                ' The dependency on input_dataset lists the fields of the chosen input, and this
                ' name must match the first parameter's Name exactly.
                pParameter.AddDependency("input_dataset")
                pParameter.Name = "direction_field"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameter.ControlCLSID = pUID
                pParamArr.Add(pParameter)

                ' fourth parameter
                ' distance field
                ' datatype = Field
                ' numeric fields
                pParameter = New GPParameter
                pParameter.DataType = New FieldType
                pFieldDomain = New GPFieldDomain
                pFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)     ' cannot add more than 5 types
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)     ' shp only float other as double
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pParameter.Domain = pFieldDomain
                pParameter.Value = New [Field]
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Distance field"
                pParameter.Enabled = True
                pParameter.AddDependency("input_dataset")
                pParameter.Name = "distance_field"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameter.ControlCLSID = pUID
                pParamArr.Add(pParameter)

                ' fifth parameter
                ' angle field
                ' datatype = Field
                ' numeric fields
                pParameter = New GPParameter
                pParameter.DataType = New FieldType
                pFieldDomain = New GPFieldDomain
                pFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)     ' cannot add more than 5 types
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)     ' shp only float other as double
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pParameter.Domain = pFieldDomain
                pParameter.Value = New [Field]
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Central angle field"
                pParameter.Enabled = True
                pParameter.AddDependency("input_dataset")
                pParameter.Name = "angle_field"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameter.ControlCLSID = pUID
                pParamArr.Add(pParameter)

                ' sixth parameter
                ' direction type
                ' datatype = string
                ' coded value domain
                pParameter = New GPParameter
                pParameter.DataType = New GPStringType
                pParameter.Value = New GPString
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Direction type"
                pParameter.Enabled = True
                pParameter.Name = "direction_type"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim pDTCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
                ' Each code equals its display text, so GetAsText in Execute returns these exact
                ' strings, spaces included.
                pDTCodedValueDomain.AddStringCode("North Azimuth", "North Azimuth")
                pDTCodedValueDomain.AddStringCode("South Azimuth", "South Azimuth")
                pDTCodedValueDomain.AddStringCode("Polar", "Polar")
                pDTCodedValueDomain.AddStringCode("Quadrant Bearing", "Quadrant Bearing")
                pParameter.Domain = pDTCodedValueDomain
                pParamArr.Add(pParameter)

                ' seventh parameter
                ' direction unit
                ' datatype = string
                ' coded value domain
                pParameter = New GPParameter
                pParameter.DataType = New GPStringType
                pParameter.Value = New GPString
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Direction unit"
                pParameter.Enabled = True
                pParameter.Name = "direction_unit"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim pDUCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
                ' The unit is passed on as text; no conversion is done in this class.
                pDUCodedValueDomain.AddStringCode("Decimal Degrees", "Decimal Degrees")
                pDUCodedValueDomain.AddStringCode("Degrees Minutes Seconds", "Degrees Minutes Seconds")
                pDUCodedValueDomain.AddStringCode("Radians", "Radians")
                pDUCodedValueDomain.AddStringCode("Gradians", "Gradians")
                pDUCodedValueDomain.AddStringCode("Gons", "Gons")
                pParameter.Domain = pDUCodedValueDomain
                pParamArr.Add(pParameter)

                Return pParamArr
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Standard validation runs first. The only extra work is on the output parameter at index 1,
    ''' which gets a schema derived from the input so the framework knows the output's fields before
    ''' the tool runs. Messages are addressed by parameter index, which is why ReplaceError uses i.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pInFeatureClass As IFeatureClass = Nothing
        Dim pOutFeatureClass As IDEFeatureClass
        Dim pOutFields As IFields
        Dim pOutWorkspaceT As IDETable
        Dim pMessage As IGPMessage

        Dim pMessages As IGPMessages = New GPMessages

        Try
            ' ParameterInfo is only consulted here when no array is held yet.
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If

            ' First call standard validation
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' In addition to the standard validation, do extra work here.
            ' For each parameter, get its name and value.
            Dim pGPParam As IGPParameter                        ' Parameter from ParameterInfo
            Dim pEnumGPParam As IGPParameter2                   ' Parameter from paramvalues

            Dim pMsg As String = String.Empty
            ' The same index i addresses the definition in pArray and the user value in
            ' paramvalues, so both arrays must have the same count and order.
            For i As Integer = 0 To pArray.Count - 1
                pGPParam = CType(pArray.Element(i), IGPParameter)
                pEnumGPParam = CType(paramvalues.Element(i), IGPParameter2)
                ' Unpacking resolves variables to their underlying values before IsEmpty and
                ' GetAsText are used.
                pGPValue = pGPUtilities.UnpackGPValue(pEnumGPParam)
                ' get the warning and error messages created by the tool validation process
                pMessage = pMessages.GetMessage(i)

                'Validation
                If Not pGPValue.IsEmpty Then
                    ' Store parameter values
                    If i = 0 Then ' input dataset
                        If pGPUtilities.Exists(pGPValue) = True Then
                            Dim InputDataset As String = pGPValue.GetAsText
                            If InputDataset.Contains("%") = True Then InputDataset = ET_Utils.ET_DecodeVars(InputDataset)
                        End If
                    ElseIf i = 1 Then ' output feature class
                        Dim OutputFeatureClass As String = pGPValue.GetAsText
                        ' A "%" in the path is decoded through ET_DecodeVars before the workspace
                        ' type is worked out from it.
                        If OutputFeatureClass.Contains("%") = True Then OutputFeatureClass = ET_Utils.ET_DecodeVars(OutputFeatureClass)
                        ' An empty result skips schema building altogether. The branches below
                        ' accept "Shapefile", "PGDB" and "FGDB", and any other non-empty type is
                        ' reported as unsupported.
                        Dim OutDatasourceTypeP As String = UsedInGP.ET_DatasourceTypeDetail(OutputFeatureClass)
                        If Not OutDatasourceTypeP = String.Empty Then
                            Dim inDETableVariable As IGPValue
                            ' The input parameter at element 0 is read here, not the output,
                            ' because the output's fields are derived from the input dataset.
                            Dim inParameter As IGPParameter3 = CType(paramvalues.Element(0), IGPParameter3)
                            inDETableVariable = pGPUtilities.UnpackGPValue(inParameter)
                            ' decode the input DETable
                            pOutWorkspaceT = pGPUtilities.DecodeDETable(inDETableVariable)
                            ' Exit For stops the loop, but indices 2 to 6 carry no checks, so only
                            ' the rest of the output handling is skipped.
                            If pOutWorkspaceT Is Nothing Then
                                ' this should be handle by the tool validator and the field param should be in error
                                Exit For
                            End If

                            pOutFeatureClass = CType(pOutWorkspaceT, IDEFeatureClass)
                            Dim outputFields As IFields

                            Dim pFields As IFieldsEdit = pOutWorkspaceT.Fields
                            ' Working on a clone leaves the input's own field collection unedited.
                            Dim pClone As IClone = pFields
                            ' Create the combined output fields
                            Dim pNewFields As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)
                            ' Need to check null or empty that in case there is error
                            pOutFields = Nothing

                            If OutDatasourceTypeP = "Shapefile" Then
                                outputFields = pNewFields
                                Dim pFieldMap As Dictionary(Of String, String) = Nothing
                                ' For shapefiles, the fields are converted by
                                ' ET_ConvertToDbfFields2.
                                pOutFields = UsedInGP.ET_ConvertToDbfFields2(outputFields, pFieldMap)
                            ElseIf OutDatasourceTypeP = "PGDB" Or OutDatasourceTypeP = "FGDB" Then
                                ' Check to see if name exists in Workspace
                                Dim newClass As Boolean = True
                                ' For geodatabases, when the existence check returns True and
                                ' leaves newClass False, the name is rejected with a severity-2
                                ' error on this parameter and validation stops.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(OutputFeatureClass, newClass) = True Then
                                    If newClass = False Then
                                        pMessages.ReplaceError(i, 2, (pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output."))
                                        Exit For
                                    End If
                                End If
                                outputFields = pNewFields
                                ' For geodatabases, the fields are converted by
                                ' ET_ConvertToPGDBFields2.
                                pOutFields = UsedInGP.ET_ConvertToPGDBFields2(outputFields)
                            Else
                                pMessages.ReplaceError(i, 2, (pGPParam.DisplayName & " Unsupported output workspace"))
                                Exit For
                            End If

                            'Set the output fields
                            If Not pOutFields Is Nothing Then pNewFields = CType(pOutFields, IFieldsEdit)

                            'check etid field
                            Dim IDfield As Long
                            ' FindField gives -1 when the name is absent, so ET_ID is added only
                            ' once; repeated validation of a schema that already has it does not
                            ' duplicate it.
                            IDfield = pNewFields.FindField("ET_ID")
                            If IDfield = -1 Then
                                Dim pFieldDummy As IFieldEdit = New Field
                                pFieldDummy.Name = "ET_ID"
                                pFieldDummy.Type = esriFieldType.esriFieldTypeInteger
                                pNewFields.AddField(pFieldDummy)
                            End If
                            ' The output value itself is cloned and cast to IDEFeatureClass, which
                            ' holds because ParameterInfo declared it as a DEFeatureClass; a
                            ' failing cast goes to the Catch.
                            Dim pClone2 As IClone = pGPValue
                            Dim pDEFeatureDataset As IGPValue = CType(pClone2.Clone, IGPValue)
                            Dim pDeFC2 As IDEFeatureClass = CType(pDEFeatureDataset, IDEFeatureClass)
                            ' The output is polygonal even though the input is points.
                            pDeFC2.ShapeType = esriGeometryType.esriGeometryPolygon
                            Dim pOutWorkspaceT2 As IDETable = CType(pDeFC2, IDETable)
                            pOutWorkspaceT2.Fields = CType(pNewFields, IFields)
                            pDEFeatureDataset = CType(pOutWorkspaceT2, IGPValue)
                            ' Packing the edited clone back into the paramvalues entry makes the
                            ' derived schema visible to the framework and to later tools.
                            pGPUtilities.PackGPValue(pDEFeatureDataset, pEnumGPParam)
                        End If
                    ElseIf i = 2 Then ' direction field
                        ' nothing to do here
                    ElseIf i = 3 Then ' distance field
                        ' nothing to do here
                    ElseIf i = 4 Then ' angle field
                        ' nothing to do here
                    ElseIf i = 5 Then ' direction type
                        ' nothing to do here
                    ElseIf i = 6 Then ' direction unit
                        ' nothing to do here
                    End If
                End If
            Next i

            Return pMessages
        Catch ex As Exception
            ' Any exception becomes a single severity-2 error built from Err.Description, and the
            ' messages gathered so far are still returned.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    ''' <summary>
    ''' Execute reads the seven parameters by position, deletes or refuses an existing output, then
    ''' delegates the actual work to LORBEVAN_RunFunction as one command string. Every failure path
    ''' adds a severity-2 error and returns without raising.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim InputFeatureClass As IFeatureClass = Nothing
        Try


            ' Store parameter array
            pArray = paramvalues
            Dim Param As IGPParameter

            ' Get input feature class
            Param = CType(pArray.Element(0), IGPParameter)
            pGPValue = Param.Value
            ' Values may arrive as variables and are unpacked before use; the same step repeats
            ' for every parameter below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pQueryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer fills InputFeatureClass, whose dataset path becomes the first
            ' argument.
            pGPUtilities.DecodeFeatureLayer(pGPValue, InputFeatureClass, pQueryFilter)

            Dim DirectionField As String
            Dim DistanceField As String
            Dim AngleField As String
            Dim DirectionType As String
            Dim DirectionUnit As String

            ' Get output feature class
            Param = CType(pArray.Element(1), IGPParameter)
            pGPValue = Param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pOutDS As String = pGPValue.GetAsText
            Dim pEnv As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' If the output exists and OverwriteOutput is on, a warning is added and the output is
            ' deleted before the run. Otherwise an error is added and the method returns before
            ' anything runs.
            If pGPUtilities.Exists(pGPValue) = True Then
                If pEnv.OverwriteOutput = True Then
                    message.AddWarning(pOutDS & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutDS & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            ' Get fields, direction type and unit
            Param = CType(pArray.Element(2), IGPParameter)
            pGPValue = Param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Field names are passed on as plain text.
            DirectionField = pGPValue.GetAsText

            Param = CType(pArray.Element(3), IGPParameter)
            pGPValue = Param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            DistanceField = pGPValue.GetAsText

            Param = CType(pArray.Element(4), IGPParameter)
            pGPValue = Param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            AngleField = pGPValue.GetAsText

            Param = CType(pArray.Element(5), IGPParameter)
            pGPValue = Param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            DirectionType = pGPValue.GetAsText

            Param = CType(pArray.Element(6), IGPParameter)
            pGPValue = Param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            DirectionUnit = pGPValue.GetAsText

            Dim RunString As String
            Dim pError As String = "Check log file for details."

            ' ToolName
            Dim ToolName As String = "PointsToPieSegments"

            ' tool
            Dim Arg1 As String = """" & UsedInGP.ET_GetDatasetPath(InputFeatureClass) & """"
            ' Only the input and output paths are wrapped in double quotes. The five remaining
            ' values are appended unquoted, so a multiword choice such as North Azimuth occupies
            ' two space-separated tokens in the string.
            Dim Arg2 As String = """" & pOutDS & """"
            Dim Arg3 As String = DirectionField
            Dim Arg4 As String = DistanceField
            Dim Arg5 As String = AngleField
            Dim Arg6 As String = DirectionType
            Dim Arg7 As String = DirectionUnit

            ' Args
            RunString = ToolName & " " & Arg1 & " " & Arg2 & " " & Arg3 & " " & Arg4 & " " & Arg5 & " " & Arg6 & " " & Arg7

            ' Run the ETGeoWizards dll function
            Dim RunSuccess As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(RunString)
            ' Only the Boolean returned by the run call is checked; a False result becomes a
            ' severity-2 error that points to the log file.
            If Not RunSuccess = True Then
                message.AddError(2, "Error occured in " & ToolName & pError)
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception, including a failed cast or decode above, becomes one severity-2 error
            ' carrying Err.Description.
            message.AddError(2, "Points To Pie Segments error: " & Err.Description)
            Exit Sub
        End Try
    End Sub
End Class
