' Defines a geoprocessing tool that turns polygon features into point features. ParameterInfo
' declares seven parameters: the polygon input, the output feature class, a conversion option and
' four boolean flags. Validate runs the standard parameter checks. Once an output path is set, it
' also builds the output schema: the input fields, converted for the target workspace, plus ET_
' coordinate and id fields, with point geometry and Z/M kept only on request. Execute reads the
' same parameters by position, applies the overwrite setting and packs them into one command
' string for LORBEVAN_RunFunction, which does the conversion. The fields pArray, pGPValue and
' sOption are shared between Validate and Execute.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing


''' <summary>
''' Validate and Execute read parameters by index, so they rely on the order set in ParameterInfo: 0
''' input, 1 output, 2 option, 3 remove duplicates, 4 point position, 5 keep Z, 6 keep M. Reordering
''' the parameters there means changing every index below.
''' </summary>
Public Class LORBEVANPolygonToPoints
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Scratch slot for the most recently unpacked parameter value. Validate and Execute both
    ''' overwrite it as they walk the parameters, so it holds no lasting meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo the first time it runs. Execute replaces it with that
    ''' run's parameter values, and a later Validate then uses whatever was left here.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As New GPUtilities
    ''' <summary>
    ''' Conversion option text. Validate refreshes it from parameter 2 before building the output
    ''' schema, so the Vertex-only fields follow the current choice.
    ''' </summary>
    Private sOption As String = String.Empty

    ''' <summary>
    ''' The setter discards any value, so each read re-evaluates ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polygon To Points"
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(16)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1026
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved next to the running application's directory, not at a
            ' fixed location.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolygonToPoints.xml"
        End Get
    End Property
    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolygonToPoints"
        End Get
    End Property
    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Builds a new parameter array on every read. If any construction step throws, it returns
    ''' Nothing, and a Validate that caches that result would then fail on pArray.Count.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim gpParamArray As IArray
            Dim outFCFilter As IGPFeatureClassDomain
            Dim pGPParam As IGPParameterEdit
            Dim pClsid As UID = New UIDClass
            Try
                gpParamArray = New ArrayClass

                pGPParam = New GPParameterClass
                outFCFilter = New GPFeatureClassDomain
                ' The domain limits the input to polygon layers, so the standard validation
                ' rejects point or line layers.
                outFCFilter.AddType(esriGeometryType.esriGeometryPolygon)
                pGPParam.DataType = New GPFeatureLayerType
                pGPParam.Domain = outFCFilter
                pGPParam.Value = New GPFeatureLayer
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Input Dataset"
                pGPParam.Name = "input_dataset"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                gpParamArray.Add(pGPParam)

                ' The output is a data-element feature class. Validate later rewrites its schema
                ' (fields, point type, Z/M) before the framework uses it.
                pGPParam = New GPParameterClass
                pGPParam.DataType = New DEFeatureClassType
                pGPParam.Value = New DEFeatureClass
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParam.DisplayName = "Output Feature Class"
                pGPParam.Enabled = True
                pGPParam.Name = "out_feature_class"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                gpParamArray.Add(pGPParam)

                pGPParam = New GPParameterClass
                pGPParam.DataType = New GPStringType
                pGPParam.Value = New GPString
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Convert option"
                pGPParam.Enabled = True
                pGPParam.Name = "convert_option"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                ' Each code equals its display text, so GetAsText returns exactly these strings.
                ' This is what lets the comparison with "Vertex" in Validate work and what Execute
                ' passes on in the command string.
                Dim FCDomain2 As IGPCodedValueDomain = New GPCodedValueDomain
                FCDomain2.AddStringCode("Vertex", "Vertex")
                FCDomain2.AddStringCode("Center", "Center")
                FCDomain2.AddStringCode("Label", "Label")
                FCDomain2.AddStringCode("CenterIn", "CenterIn")
                FCDomain2.AddStringCode("DeepestPoint", "DeepestPoint")
                pGPParam.Domain = CType(FCDomain2, IGPDomain)

                gpParamArray.Add(pGPParam)

                pGPParam = New GPParameterClass
                pGPParam.DataType = New GPBooleanType
                pGPParam.Value = New GPBoolean
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Remove duplicates"
                pGPParam.Enabled = True
                pGPParam.Name = "remove_duplicates"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                gpParamArray.Add(pGPParam)

                pGPParam = New GPParameterClass
                pGPParam.DataType = New GPBooleanType
                pGPParam.Value = New GPBoolean
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Calculate Point Position along the boundary"
                pGPParam.Enabled = True
                pGPParam.Name = "Calc_Point_Pos"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                gpParamArray.Add(pGPParam)


                pGPParam = New GPParameterClass
                pGPParam.DataType = New GPBooleanType
                pGPParam.Value = New GPBoolean
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Keep Z"
                pGPParam.Enabled = True
                pGPParam.Name = "keep_Z"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                gpParamArray.Add(pGPParam)

                pGPParam = New GPParameterClass
                pGPParam.DataType = New GPBooleanType
                pGPParam.Value = New GPBoolean
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Keep M"
                pGPParam.Enabled = True
                pGPParam.Name = "keep_M"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                gpParamArray.Add(pGPParam)



                Return gpParamArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns one message per parameter. The output's schema is rebuilt on each call from the
    ''' current input and options, so the output always reflects the latest choices.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Created before the Try so the Catch block always has a message list to report into.
        Dim oMessages As IGPMessages = New GPMessages
        Try
            Dim FC As IFeatureClass = Nothing
            If pArray Is Nothing Then
                pArray = Me.ParameterInfo
            End If
            ' InternalValidate fills a message slot for each parameter. The loop later addresses
            ' these by parameter index through GetMessage and ReplaceError.
            oMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pTempParam As IGPParameter

            ' The Z, M and option values are read before the loop because the output schema is
            ' built at index 1, before the loop reaches indices 2, 5 and 6. If fewer than seven
            ' values are passed, these reads throw and end in the Catch error.
            pTempParam = paramvalues.Element(5)
            Dim gpBoolean As IGPBoolean
            Dim GPV As IGPValue = pGPUtilities.UnpackGPValue(pTempParam)
            gpBoolean = CType(GPV, IGPBoolean)
            Dim blnkeep_Z As Boolean = gpBoolean.Value
            Dim blnkeep_M As Boolean = CType(pGPUtilities.UnpackGPValue(paramvalues.Element(6)), IGPBoolean).Value
            sOption = pGPUtilities.UnpackGPValue(paramvalues.Element(2)).GetAsText


            For i As Integer = 0 To pArray.Count - 1
                Dim param As IGPParameter = pArray.Element(i)
                Dim pTmpParam As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pTmpParam)
                Dim iMsg As IGPMessage = oMessages.GetMessage(i)
                ' Empty parameters are skipped, so no output schema is built until both an output
                ' path is entered and the input can be decoded.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then 'check ds
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sInputDsPath As String = pGPValue.GetAsText
                            If sInputDsPath.Contains("%") Then
                                sInputDsPath = ET_DecodeVars(sInputDsPath)
                            End If
                        End If

                    ElseIf i = 1 Then 'check output ds
                        Dim sOutDSPath As String = pGPValue.GetAsText
                        If sOutDSPath.Contains("%") Then
                            sOutDSPath = ET_DecodeVars(sOutDSPath)
                        End If
                        ' An empty classification of the output path leaves the output value
                        ' untouched, so only recognised workspace types get a schema.
                        Dim strOutDSDetail As String = CStr(ET_DatasourceTypeDetail(sOutDSPath))
                        If (strOutDSDetail <> String.Empty) Then
                            Dim pTmpParam0 As IGPParameter = paramvalues.Element(0)
                            Dim pDETableIN As IDETable
                            Dim pDEFeatureClassIN As IDEFeatureClass
                            Dim gpVS0Val As IGPValue = pGPUtilities.UnpackGPValue(pTmpParam0)

                            ' When the input cannot be read as a data-element table, for example
                            ' before a layer is chosen, the messages are returned as they are and
                            ' the output is left alone.
                            pDETableIN = pGPUtilities.DecodeDETable(gpVS0Val)
                            If pDETableIN Is Nothing Then
                                Return oMessages
                            End If
                            pDEFeatureClassIN = pDETableIN
                            ' The input's fields are copied with IClone, and only the copy is
                            ' edited. This keeps the added ET_ fields from landing in the input's
                            ' own field set.
                            Dim pDETableFields As IFieldsEdit = pDETableIN.Fields
                            Dim pClone As IClone = pDETableFields
                            Dim pComFields As IFieldsEdit = pClone.Clone
                            Dim pDBFFields As IFields = Nothing

                            ' Shapefile output gets dBase-style field conversion. PGDB and FGDB
                            ' share the geodatabase conversion, and any other workspace type is
                            ' reported as an error on the output parameter.
                            If strOutDSDetail = "Shapefile" Then
                                pDBFFields = UsedInGP.ET_ConvertToDbfFields2(CType(pComFields, IFields), Nothing)
                            ElseIf strOutDSDetail = "PGDB" Or strOutDSDetail = "FGDB" Then 'Check existence
                                Dim bExist As Boolean = True
                                ' An error is reported only when the call returns True and sets
                                ' bExist to False. If the call returns False, the check is skipped
                                ' and conversion continues.
                                If ET_DoesPGDBFeatureClassExist(sOutDSPath, bExist) Then
                                    If Not bExist Then
                                        oMessages.ReplaceError(i, 2, param.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Return oMessages
                                    End If
                                End If
                                pDBFFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pComFields, IFields))
                            Else
                                oMessages.ReplaceError(i, 2, param.DisplayName & " Unsupported output workspace")
                                Return oMessages
                            End If
                            ' If a conversion returns Nothing, the unconverted cloned fields are
                            ' used instead.
                            If Not pDBFFields Is Nothing Then
                                pComFields = pDBFFields
                            End If
                            ' FindField gives -1 for a missing name, so each ET_ field is added
                            ' only when absent. Repeated Validate calls therefore add no duplicate
                            ' fields, and an input field already named ET_X keeps its own type.
                            Dim count0 As Long = pComFields.FindField("ET_X")
                            If count0 = -1 Then
                                Dim fieldADD As IFieldEdit = New Field
                                fieldADD.Name = "ET_X"
                                fieldADD.Type = esriFieldType.esriFieldTypeDouble
                                pComFields.AddField(fieldADD)
                            End If
                            count0 = pComFields.FindField("ET_Y")
                            If count0 = -1 Then
                                Dim fieldADD As IFieldEdit = New Field
                                fieldADD.Name = "ET_Y"
                                fieldADD.Type = esriFieldType.esriFieldTypeDouble
                                pComFields.AddField(fieldADD)
                            End If
                            count0 = pComFields.FindField("ET_ID")
                            If count0 = -1 Then
                                Dim fieldADD As IFieldEdit = New Field
                                fieldADD.Name = "ET_ID"
                                fieldADD.Type = esriFieldType.esriFieldTypeInteger
                                pComFields.AddField(fieldADD)
                            End If
                            ' sOption is read from index 2 before the loop, so this uses the
                            ' option of the current Validate call.
                            If sOption = "Vertex" Then
                                ' Only the Vertex option adds these three extra fields, so
                                ' switching the option changes the output schema on the next
                                ' Validate.
                                count0 = pComFields.FindField("ET_ORDER")
                                If count0 = -1 Then
                                    Dim fieldADD As IFieldEdit = New Field
                                    fieldADD.Name = "ET_ORDER"
                                    fieldADD.Type = esriFieldType.esriFieldTypeDouble
                                    pComFields.AddField(fieldADD)
                                End If
                                count0 = pComFields.FindField("ET_IDP")
                                If count0 = -1 Then
                                    Dim fieldADD As IFieldEdit = New Field
                                    fieldADD.Name = "ET_IDP"
                                    fieldADD.Type = esriFieldType.esriFieldTypeInteger
                                    pComFields.AddField(fieldADD)
                                End If
                                count0 = pComFields.FindField("ET_IDR")
                                If count0 = -1 Then
                                    Dim fieldADD As IFieldEdit = New Field
                                    fieldADD.Name = "ET_IDR"
                                    fieldADD.Type = esriFieldType.esriFieldTypeInteger
                                    pComFields.AddField(fieldADD)
                                End If
                            End If

                            Dim pFeatureClassOut As IDEFeatureClass
                            ' The output value is copied and the copy is edited; the result
                            ' reaches the parameter only through PackGPValue at the end of this
                            ' branch.
                            Dim XCLone = CType(pGPValue, IClone).Clone
                            Dim pPolygonValue = CType(XCLone, IGPValue)
                            pFeatureClassOut = CType(pPolygonValue, IDEFeatureClass)

                            ' Z and M are cleared only when the input has them and the matching
                            ' keep flag is False. For example, an input with HasZ True and keep_Z
                            ' False gives an output with HasZ False. If the input has no Z, the
                            ' output's flag is left as it was.
                            If pDEFeatureClassIN.HasZ Then
                                If Not blnkeep_Z Then pFeatureClassOut.HasZ = False
                            End If
                            If pDEFeatureClassIN.HasM Then
                                If Not blnkeep_M Then pFeatureClassOut.HasM = False
                            End If
                            ' The output is always point geometry, whichever conversion option is
                            ' chosen.
                            pFeatureClassOut.ShapeType = esriGeometryType.esriGeometryPoint
                            pDETableIN = pFeatureClassOut


                            ' The fields are set through the IDETable view of the same output
                            ' object, so the point type and the fields end up together in the
                            ' value that gets packed.
                            pDETableIN.Fields = pComFields

                            pPolygonValue = pDETableIN

                            ' Writes the rebuilt output description back into parameter 1 of
                            ' paramvalues, which is how the dialog and later steps see the new
                            ' schema.
                            pGPUtilities.PackGPValue(pPolygonValue, pTmpParam)
                        End If
                    ElseIf i = 2 Then 'check option
                        sOption = pGPValue.GetAsText
                    ElseIf i = 3 Then

                    ElseIf i = 4 Then

                    ElseIf i = 5 Then

                    End If
                End If


            Next

            Return oMessages
        Catch ex As Exception
            ' Any exception in validation becomes a single error message rather than propagating
            ' to the geoprocessing framework.
            oMessages.AddError(2, "EH " + Err.Description + " Validate")
            Return oMessages
        End Try
    End Function

    ''' <summary>
    ''' Execute only gathers arguments and handles overwriting; the conversion itself happens in the
    ''' external call at the end.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pPolyFC As IFeatureClass = Nothing
        Dim sConvertOption As String = String.Empty
        Try
            ' The run's values replace the cached array, so every element read below comes from
            ' this execution's parameters.
            pArray = paramvalues

            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            ' Values can arrive wrapped as variables, for example in models, so each one is
            ' unpacked before use. The same pattern repeats for every parameter.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' DecodeFeatureLayer returns the input feature class through pPolyFC. Its path is then
            ' taken from that object rather than from the parameter text.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pPolyFC, Nothing)
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim TextValue As String = pGPValue.GetAsText


            Dim pputilities As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when the environment's OverwriteOutput setting is
            ' on. Otherwise the run stops with an error before anything is written.
            If pGPUtilities.Exists(pGPValue) Then
                If pputilities.OverwriteOutput Then
                    message.AddWarning(TextValue & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, TextValue & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            sConvertOption = pGPValue.GetAsText

            pParam = pArray.Element(3)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The assignment expects an IGPBoolean. A value of another type throws here, and the
            ' error is reported by the Catch block.
            Dim gpRD As IGPBoolean = pGPValue
            Dim blnRD As Boolean = gpRD.Value


            pParam = pArray.Element(4)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim gpCP As IGPBoolean = pGPValue
            Dim blnCP As Boolean = gpCP.Value

            pParam = pArray.Element(5)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim gpZv As IGPBoolean = pGPValue
            Dim blnkeep_Z As Boolean = gpZv.Value

            pParam = pArray.Element(6)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim gpMV As IGPBoolean = pGPValue
            Dim blnkeep_M As Boolean = gpMV.Value
            Dim sErrorMsg As String = "Check log file for details."
            Dim sFunctionName As String = "PolygonsToPoints"
            ' Both paths are wrapped in double quotes so paths containing spaces stay single
            ' arguments. The option and flags are left unquoted because their values contain no
            ' spaces.
            Dim sIn_FC As String = """" + ET_GetDatasetPath(pPolyFC) + """"
            Dim sOut_FC As String = """" + TextValue + """"
            ' The command string is the function name, quoted input path, quoted output path,
            ' option and four flags, separated by spaces. For example: PolygonsToPoints "<input>"
            ' "<output>" Vertex True False False False, since Boolean.ToString yields True or
            ' False.
            Dim strTBX As String = sFunctionName + " " + sIn_FC + " " + sOut_FC + " " + sConvertOption + " " + blnRD.ToString + " " + blnCP.ToString + " " + blnkeep_Z.ToString + " " + blnkeep_M.ToString
            ' The conversion itself is done by LORBEVAN_RunFunction; this method only gathers
            ' arguments and reports a False result as an error.
            Dim bFuncExecute As Boolean = LORBEVAN_RunFunction(strTBX)
            ' Only a False result is reported here. Details go to the log mentioned in sErrorMsg,
            ' which is appended without a separating space.
            If Not bFuncExecute Then
                message.AddError(2, "Error occured in " + sFunctionName + sErrorMsg)
            End If

        Catch ex As Exception
            ' Any exception during argument gathering, deletion or the run is reported as one
            ' error, and the method does not rethrow.
            message.AddError(2, "Polygon To Points error: " + Err.Description)
        End Try
    End Sub


End Class
