' Defines a geoprocessing tool that turns polyline features into point features by handing a
' command line to a shared runner. ParameterInfo declares nine parameters in a fixed order, and
' both Validate and Execute read them by that position, so that order ties the three together.
' Validate predicts the output schema. It copies the input's fields, adapts them to the output
' workspace type, adds the point attribute fields and writes the result back into the output
' parameter. Execute reads every parameter, deletes or refuses an existing output according to the
' overwrite setting, and joins the values into one space-separated command passed to
' LORBEVAN_RunFunction.
Imports System
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ZENDADEX.LORBEVAN_RunVELVONO
Imports ZENDADEX.UsedInGP

''' <summary>
''' Implements IGPFunction for the tool contract, and IGPToolBackground so the host can ask whether
''' the tool may run in the background.
''' </summary>
Public Class LORBEVANPolylineToPoints
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the value currently being unpacked. Validate and Execute both overwrite
    ''' it at each step and use it within that step, so neither depends on what it held before a
    ''' call.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Parameter list that Validate uses as the schema; it is built from ParameterInfo only while
    ''' it is Nothing. Execute replaces it with the run's parameter values, and later Validate calls
    ''' on the same instance then use that array.
    ''' </summary>
    Private pArray As IArray

    Private pGPUtilities As IGPUtilities = New GPUtilities
    ''' <summary>
    ''' Convert option text. Validate sets it from parameter 2 and compares it against Vertex and
    ''' Node when building the output schema; Execute keeps its own local copy instead.
    ''' </summary>
    Private sOption As String = String.Empty

    ''' <summary>
    ''' The getter defers to ET_AllowBackground, and the setter ignores whatever the host assigns,
    ''' so the answer can't be changed from outside.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return (ETCommon.ET_AllowBackground())
        End Get
        Set(ByVal value As Boolean)
            'nothing
        End Set
    End Property


#Region "Helper functions"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Polyline To Points"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(15), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1029
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked for in the directory reported by
            ' My.Application.Info.DirectoryPath, next to the running application.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolylineToPoints.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANPolylineToPoints"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the host to build its default dialog from ParameterInfo.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Always reports licensed, so the host never disables the tool on license grounds.
        Return True
    End Function

    ''' <summary>
    ''' Builds a fresh array of nine parameter definitions on each read. Positions 0 to 8 are input,
    ''' output, option, remove duplicates, point position, angle, angle at start, keep Z and keep M.
    ''' Validate and Execute index into the list by these numbers, so inserting or reordering a
    ''' parameter shifts every lookup.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim [paramArray] As IArray
            Dim paramList As IArray
            Dim fcDomain As IGPFeatureClassDomain
            Dim param As IGPParameterEdit
            Dim uid As UID = New UIDClass
            Try
                paramList = New ESRI.ArcGIS.esriSystem.Array

                'Input parameters
                param = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' The domain limits the input to polyline layers.
                fcDomain = New GPFeatureClassDomain
                fcDomain.AddType(esriGeometryType.esriGeometryPolyline)

                param.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                param.Domain = fcDomain
                param.Value = New GPFeatureLayer
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Input Dataset"
                param.Name = "input_dataset"
                param.Enabled = True
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramList.Add(param)

                'Output
                param = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' The output value is a data element, not an existing feature class, so Validate
                ' can fill in its schema before anything exists on disk.
                param.DataType = New DEFeatureClassType
                param.Value = New DEFeatureClass
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                param.DisplayName = "Output Feature Class"
                param.Enabled = True
                param.Name = "out_feature_class"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramList.Add(param)

                'Conversion option
                param = New ESRI.ArcGIS.Geoprocessing.GPParameter
                param.DataType = New GPStringType
                param.Value = New GPString
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Convert option"
                param.Enabled = True
                param.Name = "convert_option"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The coded domain keeps the option to exactly these three strings. Validate tests
                ' for Vertex and Node by exact comparison, and Execute passes the text unchanged
                ' into the command line.
                Dim cvList As IGPCodedValueDomain = New GPCodedValueDomain
                cvList.AddStringCode("Vertex", "Vertex")
                cvList.AddStringCode("Middle", "Middle")
                cvList.AddStringCode("Node", "Node")
                param.Domain = cvList
                paramList.Add(param)

                'Remove duplicate points
                param = New ESRI.ArcGIS.Geoprocessing.GPParameter
                param.DataType = New GPBooleanType
                param.Value = New GPBoolean
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Remove duplicates"
                param.Enabled = True
                param.Name = "remove_duplicates"
                ' This and the following flags are optional. Execute casts each value to
                ' IGPBoolean and reads Value, so each must still hold a GPBoolean when left unset,
                ' which the new GPBoolean assigned here supplies.
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramList.Add(param)

                'Calc_Point_Pos
                param = New ESRI.ArcGIS.Geoprocessing.GPParameter
                param.DataType = New GPBooleanType
                param.Value = New GPBoolean
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Calculate Point Position along the polyline"
                param.Enabled = True
                param.Name = "Calc_Point_Pos"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramList.Add(param)

                'point_angle
                param = New ESRI.ArcGIS.Geoprocessing.GPParameter
                param.DataType = New GPBooleanType
                param.Value = New GPBoolean
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Assign angle attribute"
                param.Enabled = True
                param.Name = "point_angle"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramList.Add(param)

                'angle_at_start
                param = New ESRI.ArcGIS.Geoprocessing.GPParameter
                param.DataType = New GPBooleanType
                param.Value = New GPBoolean
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Angle at start of segment"
                param.Enabled = True
                param.Name = "angle_at_start"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramList.Add(param)

                'keep_Z
                param = New ESRI.ArcGIS.Geoprocessing.GPParameter
                param.DataType = New GPBooleanType
                param.Value = New GPBoolean
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Keep Z"
                param.Enabled = True
                param.Name = "keep_Z"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramList.Add(param)

                'keep_M
                param = New ESRI.ArcGIS.Geoprocessing.GPParameter
                param.DataType = New GPBooleanType
                param.Value = New GPBoolean
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Keep M"
                param.Enabled = True
                param.Name = "keep_M"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramList.Add(param)

                [paramArray] = paramList
            Catch
                ' Any failure while building the list yields Nothing rather than a partial list.
                [paramArray] = Nothing
            End Try
            Return [paramArray]
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Runs the standard checks through InternalValidate, then walks the parameters by position.
    ''' For the output, it builds the point schema the tool will write and packs it back into the
    ''' output parameter, so later tools in a model see its fields. Messages are indexed by
    ''' parameter, so ReplaceError on index i attaches its text to that parameter.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, _
        ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim igpMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessages
        Dim pFeatureClass As IFeatureClass = Nothing
        Try
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            igpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Keep Z and keep M are read before the loop because the output branch at index 1
            ' needs them before the loop reaches indices 7 and 8. The direct casts assume those
            ' values unpack to Booleans.
            Dim keepZParam As IGPParameter = paramvalues.Element(7)
            Dim keepZValue As IGPValue = pGPUtilities.UnpackGPValue(keepZParam)
            Dim keepZBool As IGPBoolean = CType(keepZValue, IGPBoolean)
            Dim keepZ As Boolean = keepZBool.Value

            Dim keepMParam As IGPParameter = paramvalues.Element(8)
            Dim keepMValue As IGPValue = pGPUtilities.UnpackGPValue(keepMParam)
            Dim keepMBool As IGPBoolean = CType(keepMValue, IGPBoolean)
            Dim keepM As Boolean = keepMBool.Value

            Dim i As Integer
            ' pArray has nine entries from ParameterInfo, and paramvalues is expected to line up
            ' with it position for position.
            For i = 0 To pArray.Count - 1
                Dim FCParam As IGPParameter = pArray.Element(i)
                Dim FCVar As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(FCVar)
                Dim igpMessage As IGPMessage = igpMessages.GetMessage(i)

                ' Empty values are skipped, so an unset output gets no schema and no extra
                ' messages.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then 'check input fc
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sIN As String = pGPValue.GetAsText
                            If sIN.Contains("%") Then
                                sIN = ET_Utils.ET_DecodeVars(sIN)
                            End If
                        End If
                    ElseIf i = 1 Then
                        Dim sOut As String = pGPValue.GetAsText
                        ' Text holding a percent sign is expanded by ET_DecodeVars before the
                        ' workspace type is read from it.
                        If sOut.Contains("%") Then
                            sOut = ET_Utils.ET_DecodeVars(sOut)
                        End If

                        Dim outdsName As String = UsedInGP.ET_DatasourceTypeDetail(sOut)
                        ' An empty type string means no schema is built for the output.
                        If outdsName <> String.Empty Then
                            Dim DEParam As IGPParameter = paramvalues.Element(0)
                            Dim InGPValue As IGPValue = pGPUtilities.UnpackGPValue(DEParam)
                            Dim InpDetable As IDETable = pGPUtilities.DecodeDETable(InGPValue)
                            ' Exit Try leaves the whole Try block, not just this branch, so the
                            ' loop stops and the messages gathered so far are returned.
                            If InpDetable Is Nothing Then Exit Try
                            Dim InDEFC As IDEFeatureClass = CType(InpDetable, IDEFeatureClass)

                            ' The input's field set is cloned, so the point fields added below
                            ' never alter the input's own description.
                            Dim oFieldsEdit As IFieldsEdit = CType(InpDetable.Fields, IFieldsEdit)
                            Dim oClone As IClone = CType(oFieldsEdit, IClone)
                            Dim oFieldsEditClone As IFieldsEdit = CType(oClone.Clone, IFieldsEdit)
                            Dim outFields As IFields = Nothing

                            ' Shapefile outputs get fields converted for dBASE tables, and PGDB or
                            ' FGDB outputs get geodatabase fields. Any other type puts an error on
                            ' the output parameter and stops validation.
                            If outdsName = "Shapefile" Then
                                outFields = ET_ConvertToDbfFields2(oFieldsEditClone, Nothing)
                            ElseIf outdsName = "PGDB" Or outdsName = "FGDB" Then
                                'check the output feature class name.
                                Dim isValidOutputName As Boolean = True
                                ' The name error is raised only when this call returns True and
                                ' isValidOutputName ends up False.
                                If ET_DoesPGDBFeatureClassExist(sOut, isValidOutputName) Then
                                    If Not isValidOutputName Then
                                        igpMessages.ReplaceError(i, 2, FCParam.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                                        Exit Try
                                    End If
                                End If

                                outFields = ET_ConvertToPGDBFields2(oFieldsEditClone)
                            Else
                                igpMessages.ReplaceError(i, 2, FCParam.DisplayName + " Unsupported output workspace")
                                Exit Try
                            End If

                            ' When the conversion returns Nothing, the cloned input fields are
                            ' used unchanged.
                            If outFields IsNot Nothing Then oFieldsEditClone = CType(outFields, IFieldsEdit)

                            'Check for ET-specific fields
                            Dim fieldIndex As Long = oFieldsEditClone.FindField("ET_X")
                            If fieldIndex = -1 Then
                                Dim oField As IFieldEdit = New Field
                                oField.Name = "ET_X"
                                oField.Type = esriFieldType.esriFieldTypeDouble
                                oFieldsEditClone.AddField(oField)
                            End If
                            fieldIndex = oFieldsEditClone.FindField("ET_Y")
                            If fieldIndex = -1 Then
                                Dim oField As IFieldEdit = New Field
                                oField.Name = "ET_Y"
                                oField.Type = esriFieldType.esriFieldTypeDouble
                                oFieldsEditClone.AddField(oField)
                            End If

                            fieldIndex = oFieldsEditClone.FindField("ET_ID")
                            If fieldIndex = -1 Then
                                Dim oField As IFieldEdit = New Field
                                oField.Name = "ET_ID"
                                oField.Type = esriFieldType.esriFieldTypeInteger
                                oFieldsEditClone.AddField(oField)
                            End If

                            ' Index 2 is only reached later in this same loop, so the current
                            ' option is read from paramvalues here.
                            sOption = pGPUtilities.UnpackGPValue(paramvalues.Element(2)).GetAsText
                            ' ET_ORDER is added only for Vertex and Node. For example, Vertex adds
                            ' ET_X, ET_Y, ET_ID, ET_ORDER and ET_IDP after the input fields, while
                            ' Middle adds the same fields without ET_ORDER.
                            If sOption = "Vertex" Or sOption = "Node" Then
                                fieldIndex = oFieldsEditClone.FindField("ET_ORDER")
                                If fieldIndex = -1 Then
                                    Dim oField As IFieldEdit = New Field
                                    oField.Name = "ET_ORDER"
                                    oField.Type = esriFieldType.esriFieldTypeDouble
                                    oFieldsEditClone.AddField(oField)
                                End If
                            End If

                            fieldIndex = oFieldsEditClone.FindField("ET_IDP")
                            If fieldIndex = -1 Then
                                Dim oField As IFieldEdit = New Field
                                oField.Name = "ET_IDP"
                                oField.Type = esriFieldType.esriFieldTypeInteger
                                oFieldsEditClone.AddField(oField)
                            End If

                            ' The output value is cloned before its Z, M, shape type and fields
                            ' are set, and the clone is what gets packed back into the parameter.
                            oClone = CType(pGPValue, IClone)
                            Dim pNewGPValue As IGPValue = CType(oClone.Clone, ESRI.ArcGIS.Geodatabase.IGPValue)
                            Dim outDEFCGPValue As IDEFeatureClass = CType(pNewGPValue, IDEFeatureClass)

                            ' Z and M are turned off only when the input has them and the matching
                            ' keep flag is off. Otherwise the flags stay as they were in the
                            ' output value.
                            If InDEFC.HasZ Then
                                If Not keepZ Then
                                    outDEFCGPValue.HasZ = False
                                End If
                            End If
                            If InDEFC.HasM Then
                                If Not keepM Then
                                    outDEFCGPValue.HasM = False
                                End If
                            End If
                            ' Shape type is set to point regardless of the input's geometry type.
                            outDEFCGPValue.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint

                            Dim outputTable As IDETable = CType(outDEFCGPValue, ESRI.ArcGIS.Geodatabase.IDETable)
                            outputTable.Fields = CType(oFieldsEditClone, IFields)

                            pNewGPValue = CType(outputTable, ESRI.ArcGIS.Geodatabase.IGPValue)
                            ' Packing writes the predicted schema back into the output parameter
                            ' held in paramvalues.
                            pGPUtilities.PackGPValue(pNewGPValue, FCVar)
                        End If
                    ElseIf i = 2 Then
                        ' Index 2 still updates sOption here, although the output branch has
                        ' already read it directly.
                        sOption = pGPValue.GetAsText
                    ElseIf i = 3 Then 'Calc_Point_Pos
                        Continue For
                    ElseIf i = 4 Then 'point_angle

                    End If
                End If
            Next
        Catch
            ' Any error during validation, including a failed cast of the keep flags, becomes one
            ' error message carrying Err.Description.
            igpMessages.AddError(2, "EH " & Err.Description & " Validate")
        End Try
        Return igpMessages
    End Function

    ''' <summary>
    ''' Reads the nine parameters in order, unpacking each one that arrives as a variable, then
    ''' builds and runs a single command. Failures are reported through message; the Catch below
    ''' stops any exception from reaching the host.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                                    ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) _
                                    Implements IGPFunction.Execute
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim gpParamater As IGPParameter
        Dim ConvertOption As String = String.Empty
        Dim boolPara As IGPBoolean
        Try
            'get input FC
            pArray = paramvalues
            gpParamater = pArray.Element(0)
            pGPValue = gpParamater.Value
            ' Values inside a model can arrive as variables, and unpacking yields the underlying
            ' value; the same check repeats for every parameter below.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pQueryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer fills pFeatureClass from the layer value, and its dataset path
            ' later goes into the command line.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)

            'FC output name
            gpParamater = pArray.Element(1)
            pGPValue = gpParamater.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim FCName As String = pGPValue.GetAsText

            'Delete the output if EXISTS
            Dim envMrg As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when overwriting is allowed. Otherwise an error
            ' is logged and Exit Try ends the run before any further parameters are read.
            If pGPUtilities.Exists(pGPValue) Then
                If envMrg.OverwriteOutput Then
                    message.AddWarning(FCName + " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, FCName + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Try
                End If
            End If

            'Converter option
            gpParamater = pArray.Element(2)
            pGPValue = gpParamater.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ConvertOption = pGPValue.GetAsText

            'remove duplicate
            gpParamater = pArray.Element(3)
            pGPValue = gpParamater.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            boolPara = CType(pGPValue, IGPBoolean)
            Dim bRemoveDuplicatePts As Boolean = boolPara.Value

            'Calc_Point_Pos
            gpParamater = pArray.Element(4)
            pGPValue = gpParamater.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            boolPara = CType(pGPValue, IGPBoolean)
            Dim bCalc_Point_Pos As Boolean = boolPara.Value

            'point_angle
            gpParamater = pArray.Element(5)
            pGPValue = gpParamater.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            boolPara = CType(pGPValue, IGPBoolean)
            Dim bPoint_angle As Boolean = boolPara.Value

            'angle_at_start
            gpParamater = pArray.Element(6)
            pGPValue = gpParamater.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            boolPara = CType(pGPValue, IGPBoolean)
            Dim bAngle_at_start As Boolean = boolPara.Value

            ' Maps the two angle flags to one token. With angle off the result is No, whatever
            ' angle_at_start says. With angle on, angle_at_start True gives From and False gives
            ' To; for example, point_angle True with angle_at_start False gives To.
            Dim sAngleOption As String
            If bPoint_angle Then
                If bAngle_at_start Then
                    sAngleOption = "From"
                Else
                    sAngleOption = "To"
                End If
            Else
                bPoint_angle = False
                sAngleOption = "No"
            End If

            'keepZ
            gpParamater = pArray.Element(7)
            pGPValue = gpParamater.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            boolPara = CType(pGPValue, IGPBoolean)
            Dim bKeepZ As Boolean = boolPara.Value

            'keepM
            gpParamater = pArray.Element(8)
            pGPValue = gpParamater.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            boolPara = CType(pGPValue, IGPBoolean)
            Dim bKeepM As Boolean = boolPara.Value

            'run function
            Dim sERR As String = "Check log file for details."

            Dim sFunctionName As String = "PolylinesToPoints"

            ' ET_GetDatasetPath turns the decoded feature class into a dataset path, while the
            ' output uses FCName exactly as the parameter gave it.
            Dim sInFCName As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            Dim sOutFCName As String = """" & FCName & """"
            ' The tokens go in a fixed order: function name, input path, output path, option,
            ' angle option (From, To or No), remove duplicates, point position, keep Z, keep M. Paths
            ' are wrapped in double quotes so spaces inside them stay one token, and Boolean.ToString
            ' gives True or False. For example: PolylinesToPoints "roads" "pts" Vertex From False False
            ' True False.
            Dim sCmdLine As String = sFunctionName & " " & sInFCName & " " & sOutFCName & " " & ConvertOption & " " & sAngleOption & " " & bRemoveDuplicatePts.ToString & " " & bCalc_Point_Pos.ToString & " " & bKeepZ.ToString & " " & bKeepM.ToString

            ' The Boolean result of LORBEVAN_RunFunction is the only success signal here, and
            ' False adds an error that points to the log file.
            Dim bRes As Boolean = LORBEVAN_RunFunction(sCmdLine)
            If Not bRes Then
                message.AddError(2, "Error occured in " & sFunctionName & sERR)
            End If
        Catch
            ' Exceptions from reading or casting parameters end up here as a single error carrying
            ' Err.Description.
            message.AddError(2, "Polyline To Points error: " & Err.Description)
        End Try
    End Sub
End Class
