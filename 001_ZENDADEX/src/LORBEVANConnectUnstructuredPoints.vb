' Defines a geoprocessing tool that reads a point feature layer, an output feature class path, a
' maximum distance and an "avoid loops" flag, and passes them as one parameter string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. ParameterInfo fixes the order of the four parameters.
' Validate and Execute both read values by those same indexes (0 to 3), so reordering parameters
' means changing all three. Validate sets the output's declared schema to polylines with Shape and
' ET_ID fields. Execute handles an existing output by the overwrite setting, then runs the
' external function and reports failure as an error.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Public Class LORBEVANConnectUnstructuredPoints
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch value shared by Validate and Execute; each parameter step overwrites it, so it holds
    ''' nothing meaningful between calls.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with the parameter definitions, but Execute replaces it with the runtime
    ''' values, so whatever Validate later reads here depends on which method ran last.
    ''' </summary>
    Dim pArray As IArray
    Dim pGPUtilities As IGPUtilities = New GPUtilitiesClass()

    Private Function LORBEVANConnectUnstructuredPoints_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, updateValues As Boolean, envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim gpMessages As IGPMessages = New GPMessagesClass()
        Try
            ' ParameterInfo builds a new array on each call, so it is built once here and reused
            ' for later validations on this instance.
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If

            ' The standard checks return one message per parameter, and the loop below replaces
            ' messages by the same index i. It therefore relies on pArray and paramvalues having
            ' matching counts and order.
            gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim gpMessage As IGPMessage

            For i As Integer = 0 To pArray.Count - 1 Step 1
                Dim gpParameter As IGPParameter = pArray.Element(i)
                Dim gpParameter2 As IGPParameter = paramvalues.Element(i)
                ' Unpacking resolves model variables to the underlying value before it is tested
                ' or read as text.
                pGPValue = pGPUtilities.UnpackGPValue(gpParameter2)
                gpMessage = gpMessages.GetMessage(i)
                ' Empty parameters are skipped, so an unset distance gets no custom error here.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) = True Then
                            Dim pInFileOrFolder As String = pGPValue.GetAsText
                            If pInFileOrFolder.Contains("%") Then
                                pInFileOrFolder = ET_Utils.ET_DecodeVars(pInFileOrFolder)
                            End If

                        End If

                    ElseIf i = 1 Then '#Output feature 
                        Dim pOutputFeature As String = pGPValue.GetAsText
                        If pOutputFeature.Contains("%") Then
                            pOutputFeature = ET_Utils.ET_DecodeVars(pOutputFeature)
                        End If
                        ' The declared schema is updated only when the output text resolves to a
                        ' non-empty datasource type; otherwise the parameter is left as entered.
                        Dim outDsType As String = UsedInGP.ET_DatasourceTypeDetail(pOutputFeature)
                        If outDsType <> String.Empty Then
                            ' pFields starts empty, so both FindField checks return -1 and the
                            ' schema always ends up with exactly Shape followed by ET_ID.
                            Dim pFields As IFieldsEdit = New Fields


                            Dim findex As Long = pFields.FindField("Shape")
                            If findex = -1 Then
                                Dim f As IField = New Field
                                Dim fed As IFieldEdit = f
                                fed.Name_2 = "Shape"
                                fed.Type_2 = esriFieldType.esriFieldTypeGeometry
                                pFields.AddField(f)
                            End If

                            findex = pFields.FindField("ET_ID")
                            If findex = -1 Then
                                Dim f As IField = New Field
                                Dim fed As IFieldEdit = f
                                fed.Name_2 = "ET_ID"
                                fed.Type_2 = esriFieldType.esriFieldTypeInteger
                                pFields.AddField(f)
                            End If

                            ' The value is cloned and modified, then packed back into paramvalues
                            ' element 1, which is how the altered schema reaches the caller.
                            Dim pClone3 As IClone = pGPValue
                            Dim outputVariable As IGPValue = pClone3.Clone()
                            Dim pDEFeatureClass As IDEFeatureClass = outputVariable
                            ' The input is restricted to points, but the output is declared as
                            ' polylines because the tool produces connecting lines.
                            pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
                            Dim pDETable As IDETable = pDEFeatureClass
                            pDETable.Fields = pFields
                            outputVariable = pDETable
                            pGPUtilities.PackGPValue(outputVariable, gpParameter2)

                        End If

                    ElseIf i = 2 Then '#Maximum distance
                        ' A value such as -5 gets an error at index 2, while 0 passes. Text that
                        ' CDbl cannot parse throws, and the Catch below reports it instead.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            gpMessages.ReplaceError(i, 2, gpParameter.DisplayName & ":  Negative values are not allowed!")

                        End If
                    ElseIf i = 3 Then '#avoid loops

                    End If

                End If
            Next

            LORBEVANConnectUnstructuredPoints_Validate = gpMessages
        Catch ex As Exception
            ' This error is appended rather than tied to a parameter index; messages gathered
            ' before the exception are still returned.
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")
            LORBEVANConnectUnstructuredPoints_Validate = gpMessages
        End Try
    End Function

    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The shared setting decides whether background execution is allowed; the setter
            ' ignores assigned values.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Private ReadOnly Property DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the default tool dialog in use.
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Connect Unstructured Points"
        End Get
    End Property

    Private Sub LORBEVANConnectUnstructuredPoints_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFeatureClass As IFeatureClass = Nothing
        Try
            Dim pOutFeature As String
            Dim pMaximumDistance As Double
            Dim pAvoidLOops As Boolean
            ' From here on pArray holds runtime values, not definitions.
            pArray = paramvalues

            'Input dataset 
            Dim gpParameter As IGPParameter = pArray.Element(0)
            pGPValue = gpParameter.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            ' Fills pFeatureClass by reference from the layer or feature class value; the path
            ' sent to the runner is taken from it.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)


            'Output feature class
            gpParameter = pArray.Element(1)
            pGPValue = gpParameter.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pOutFeature = pGPValue.GetAsText
            ' The environment manager is cast so that the Geoprocessing Options overwrite flag can
            ' be read.
            Dim pGPSettings As IGeoProcessorSettings = envMgr
            ' An existing output is deleted before the run only when overwriting is enabled.
            ' Otherwise the tool stops before calling the runner.
            If pGPUtilities.Exists(pGPValue) = True Then
                If pGPSettings.OverwriteOutput = True Then
                    message.AddWarning(pOutFeature & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutFeature & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub

                End If
            End If

            'Maximum distance
            gpParameter = pArray.Element(2)
            pGPValue = gpParameter.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            ' The same CDbl conversion as in Validate, so a non-numeric value ends in the Catch
            ' block.
            pMaximumDistance = CDbl(pGPValue.GetAsText)
            '#avoid loops
            gpParameter = pArray.Element(3)
            pGPValue = gpParameter.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            ' Parameter 3 is optional, but ParameterInfo packs a default of True into it.
            Dim gpBoolean As IGPBoolean = pGPValue
            pAvoidLOops = gpBoolean.Value

            Dim choicekm As String = "Check log file for details."
            Dim strToolname As String = "ConnectUnstructuredPoints"
            ' Paths are wrapped in double quotes so that spaces inside them do not split the
            ' space-separated argument list.
            Dim strInputDs As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            Dim strOutfeature As String = """" & pOutFeature & """"


            ' For distance 10 and loops on, this gives: ConnectUnstructuredPoints "<input path>"
            ' "<output path>" 10 True. The number and Boolean are converted by string
            ' concatenation, unquoted.
            Dim strParas As String = strToolname & " " & strInputDs & " " & strOutfeature & " " &
                pMaximumDistance & " " & pAvoidLOops

            ' Only the Boolean result is checked; details are expected in the runner's log, as the
            ' error text says.
            Dim blnComplete As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strParas)

            If Not blnComplete Then
                message.AddError(2, "Error occured in " & strToolname & choicekm)
            End If
        Catch ex As Exception
            ' Any exception, including failed casts or conversions above, becomes a single error
            ' message and is not rethrown.
            message.AddError(2, "Create Centerlines error: " & Err.Description)
        End Try
    End Sub

    Private Function GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself as licensed unconditionally.
        IsLicensed = True
    End Function

    Private ReadOnly Property FullName As IName Implements IGPFunction.FullName
        Get
            ' The name object comes from a shared factory keyed by this index.
            Return CType(LORBEVANUtils.CreateFunctionNames(139), IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            ' This context number is looked up in the help file returned below.
            HelpContext = 1550
        End Get
    End Property

    Private ReadOnly Property HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is expected next to the application's executable directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANConnectUnstructuredPoints.xml"
        End Get
    End Property

    Private ReadOnly Property Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANConnectUnstructuredPoints"
        End Get
    End Property


    ''' <summary>
    ''' Array order defines the indexes that Validate and Execute use, with 0 for input, 1 for
    ''' output, 2 for distance and 3 for loops.
    ''' </summary>
    Private ReadOnly Property ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                'define your in/output parameters in the function
                Dim pParameterArray As IArray = New ArrayClass()
                Dim pGpParameter As IGPParameterEdit
                Dim pDomain As IGPFeatureClassDomain

                'input dataset 
                '0
                pGpParameter = New GPParameter()


                pDomain = New GPFeatureClassDomain()
                ' Only point feature classes are accepted as input.
                pDomain.AddType(esriGeometryType.esriGeometryPoint)
                pGpParameter.DataType = New GPFeatureLayerType()
                pGpParameter.Domain = pDomain
                pGpParameter.Value = New GPFeatureLayer()
                pGpParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGpParameter.DisplayName = "Input Dataset"
                pGpParameter.Name = "input_dataset"
                pGpParameter.Enabled = True
                pGpParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pGpParameter)

                '1 Output featureclass
                pGpParameter = New GPParameter
                pGpParameter.DataType = New DEFeatureClassType
                ' A DEFeatureClass value lets Validate cast the output to IDEFeatureClass and
                ' IDETable.
                pGpParameter.Value = New DEFeatureClass
                pGpParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGpParameter.DisplayName = "Output Feature Class"
                pGpParameter.Name = "out_feature_class"
                pGpParameter.Enabled = True
                pGpParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pGpParameter)

                '2 maximum distance
                pGpParameter = New GPParameter
                pGpParameter.DataType = New GPDoubleType
                pGpParameter.Value = New GPDouble
                pGpParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ' The distance has no unit conversion; it is passed as entered and interpreted in
                ' the input's spatial reference units.
                pGpParameter.DisplayName = "Maximum Distance (in the units of the spatial reference of the input dataset)"
                pGpParameter.Enabled = True
                pGpParameter.Name = "maximum_distance"
                pGpParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pGpParameter)

                '3 avoid loops 
                pGpParameter = New GPParameter
                pGpParameter.DataType = New GPBooleanType
                pGpParameter.Value = New GPBoolean
                pGpParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGpParameter.DisplayName = "Avoid loops"
                pGpParameter.Enabled = True
                pGpParameter.Name = "avoid_loops"
                Dim gpBooleanB As IGPBoolean = New GPBoolean
                gpBooleanB.Value = True
                ' Packing a True GPBoolean makes loop avoidance the default when the user leaves
                ' it unchanged.
                pGPUtilities.PackGPValue(gpBooleanB, pGpParameter)
                pGpParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pGpParameter)

                Return pParameterArray
            Catch
                ' On failure no definitions are returned, so Validate's use of pArray.Count would
                ' throw and end in its Catch.
                Return Nothing
            End Try

        End Get
    End Property


End Class
