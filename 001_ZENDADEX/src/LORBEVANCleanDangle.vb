' Builds a geoprocessing tool that cleans dangles in polyline data by sending a "CleanDangles"
' command to an external runner. ParameterInfo fixes five parameters, and their positions are the
' indices that Validate and Execute read: 0 input layer, 1 output feature class, 2 dangling
' tolerance, 3 nearest-feature snap flag, 4 fuzzy tolerance. Validate first runs the framework's
' internal checks. It then fills in a computed fuzzy tolerance when the user has not edited it,
' gives the output the input's converted field schema, and range-checks both tolerances. Execute
' reads the same five values, handles an existing output, and sends one space-separated command
' string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' The geoprocessing framework asks this class for ParameterInfo, calls Validate while the user
''' edits values, and calls Execute to run the tool.
''' </summary>
Public Class LORBEVANCleanDangle
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch slot that holds each parameter's value in turn; Validate and Execute both overwrite
    ''' it, so it carries nothing meaningful between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo on first use, and Execute replaces it with the
    ''' runtime values array.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One helper instance, made in the constructor, used for every unpack, pack, decode, existence
    ''' check and delete.
    ''' </summary>
    Private pGPUtilities As GPUtilities
    Public Sub New()
        pGPUtilities = New GPUtilities
    End Sub
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter below discards assigned values, so this getter's result is the only
            ' answer the framework gets.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Private ReadOnly Property IGPFunction_DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Clean Dangles"
        End Get
    End Property
    'All renames should be set in this procedure
    Private ReadOnly Property IGPFunction_FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(9)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1011
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            'Set this to match your tool metadata file name
            Return "LORBEVANCleanDangle.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANCleanDangle"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
    Private ReadOnly Property IGPFunction_ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' The order of the Add calls defines parameter indices 0 to 4; Validate and
                ' Execute use these positions directly, so reordering breaks both.
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit = New GPParameter
                Dim pPolyDomain As IGPFeatureClassDomain
                'Input featurclass
                pPolyDomain = New GPFeatureClassDomain
                ' Only polyline layers pass this domain, which matches the polyline shape type
                ' Validate gives the output.
                pPolyDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pPolyDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(pParam)

                'out_feature_class
                pParam = New GPParameter
                ' Validate later replaces this value with a clone that carries a polyline shape
                ' type and converted fields.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(pParam)


                'dangling_tolerance
                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Dangling tolerance"
                pParam.Enabled = True
                pParam.Name = "dangling_tolerance"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(pParam)

                'nearest_feature_snap
                pParam = New GPParameter
                pParam.DataType = New GPBooleanType
                pParam.Value = New GPBoolean
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Use nearest feature snap"
                pParam.Enabled = True
                pParam.Name = "nearest_feature_snap"
                ' Parameters 3 and 4 are optional; Execute computes a fuzzy tolerance when
                ' parameter 4 is empty or not numeric.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(pParam)

                'fuzzy_tolerance
                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Fuzzy tolerance"
                pParam.Enabled = True
                pParam.Name = "fuzzy_tolerance"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(pParam)


                Return [paramArray]
            Catch
                ' Any failure while building returns Nothing rather than a partial array.
                Return Nothing
            End Try

        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim msgs As IGPMessages = New GPMessages
        Dim dtinput As IFeatureClass = Nothing
        Dim defaultValue As Double
        Dim i As Integer
        Dim param As IGPParameter
        Dim inputParam As IGPParameter
        Dim pType As IGPDataType
        Dim pDomain As IGPDomain
        Dim m_pInputFC As IFeatureClass = Nothing
        Try
            'Internal validation first
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If

            ' Framework messages come first; the checks below overwrite the message at the same
            ' index i through ReplaceError and ReplaceWarning.
            msgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i = 0 To pArray.Count - 1
                param = pArray.Element(i)
                pType = param.DataType ' Not necessary??
                pDomain = param.Domain 'Not necessary???


                inputParam = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(inputParam)
                Dim lastMSG As IGPMessage = msgs.GetMessage(i)


                ' Empty values get no custom checks, so an unset optional parameter only keeps the
                ' internal validation message.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim strDatasetName As String
                            strDatasetName = pGPValue.GetAsText
                            If strDatasetName.Contains("%") Then
                                strDatasetName = ET_Utils.ET_DecodeVars(strDatasetName)
                            End If
                            Dim pQueryFilter As IQueryFilter = Nothing
                            pGPUtilities.DecodeFeatureLayer(pGPValue, dtinput, pQueryFilter)
                            ' The loop runs in index order, so this value is set before the i = 4
                            ' branch compares against it; if the input is empty or missing it
                            ' stays 0, and that branch skips the range warnings.
                            defaultValue = ETCommon.ET_CalcFuzzyToleranceFC2(dtinput)
                            Dim pGPValueFuzzy As IGPParameter
                            Dim pGPValue2 As IGPValue
                            pGPValueFuzzy = paramvalues.Element(4)
                            ' Altered is False until the user edits the value, so each validation
                            ' keeps an unedited fuzzy tolerance in step with the current input.
                            If pGPValueFuzzy.Altered = False Then
                                pGPValue2 = pGPUtilities.UnpackGPValue(pGPValueFuzzy)
                                ' "F10" writes ten decimals; for example, 0.0005 becomes
                                ' "0.0005000000".
                                pGPValue2.SetAsText(defaultValue.ToString("F10"))
                                pGPUtilities.PackGPValue(pGPValue2, pGPValueFuzzy)
                                ' Runs validation again so the returned messages reflect the value
                                ' that was just filled in.
                                msgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                            End If
                        End If

                    ElseIf i = 1 Then

                        Dim strDTOutput As String
                        Dim strDTOutputType As String

                        strDTOutput = pGPValue.GetAsText()
                        '
                        ' Test if datasetname was given in variable form and change it to value
                        '
                        If strDTOutput.Contains("%") Then
                            strDTOutput = ET_Utils.ET_DecodeVars(strDTOutput)
                        End If


                        ' Only "Shapefile", "PGDB" and "FGDB" are handled below; an empty result
                        ' skips schema building, and any other result is an error.
                        strDTOutputType = UsedInGP.ET_DatasourceTypeDetail(strDTOutput)

                        If strDTOutputType <> String.Empty Then
                            Dim pGPInput As IGPParameter
                            Dim paramInput As IGPValue
                            pGPInput = paramvalues.Element(0)
                            paramInput = pGPUtilities.UnpackGPValue(pGPInput)

                            '--------------

                            Dim tableOut As IDETable
                            ' The output schema is built from the input parameter's fields; if
                            ' that value cannot be decoded, Exit Try jumps to the final Return, so
                            ' parameters 2 to 4 are not checked in this pass.
                            tableOut = pGPUtilities.DecodeDETable(paramInput)
                            If tableOut Is Nothing Then
                                Exit Try
                            End If

                            Dim oFieldsEdit2 As IFieldsEdit
                            Dim pFieldsClone As IClone
                            Dim pFy2 As IFieldsEdit
                            Dim deInput As IDEFeatureClass

                            deInput = tableOut
                            oFieldsEdit2 = tableOut.Fields
                            pFieldsClone = oFieldsEdit2
                            ' Works on a clone so that the conversions below do not change the
                            ' input's own field set.
                            pFy2 = pFieldsClone.Clone

                            'out_feature_class
                            Dim oFields3 As IFields = Nothing
                            Dim bCache As Dictionary(Of String, String)
                            bCache = Nothing

                            If strDTOutputType = "Shapefile" Then
                                oFields3 = pFy2
                                oFields3 = UsedInGP.ET_ConvertToDbfFields2(oFields3, bCache)
                            ElseIf strDTOutputType = "PGDB" Or strDTOutputType = "FGDB" Then
                                Dim bInExistingDB As Boolean = True
                                ' The name is rejected only when this call returns True and also
                                ' sets bInExistingDB to False.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(strDTOutput, bInExistingDB) = True Then
                                    If bInExistingDB = False Then
                                        msgs.ReplaceError(i, 2, String.Concat(param.DisplayName, " Cannot use the name specified. Please set a different name for the output."))
                                        Exit Try
                                    End If
                                End If

                                oFields3 = pFy2
                                oFields3 = UsedInGP.ET_ConvertToPGDBFields2(oFields3)

                            Else
                                msgs.ReplaceError(i, 2, String.Concat(param.DisplayName, " Unsupported output workspace"))
                                Exit Try
                            End If

                            ' Keeps the unconverted clone if the conversion returned Nothing.
                            If Not oFields3 Is Nothing Then
                                pFy2 = oFields3
                            End If

                            Dim pOutputFC As IDEFeatureClass
                            Dim pCheckOut As IClone
                            Dim paramOutputPoly As IGPValue

                            ' Clones the output value, gives it a polyline shape type and the
                            ' converted fields, and packs it into parameter 1, so the output
                            ' declares its schema before the tool runs.
                            pCheckOut = pGPValue
                            paramOutputPoly = pCheckOut.Clone
                            pOutputFC = paramOutputPoly
                            pOutputFC.ShapeType = esriGeometryType.esriGeometryPolyline
                            tableOut = pOutputFC
                            tableOut.Fields = pFy2
                            paramOutputPoly = tableOut

                            pGPUtilities.PackGPValue(paramOutputPoly, inputParam)
                            '--------------
                        End If
                    ElseIf i = 2 Then
                        ' VB converts the text to a number for this comparison; non-numeric text
                        ' raises an exception, which the Catch reports as an error.
                        If pGPValue.GetAsText < 0 Then
                            msgs.ReplaceError(i, 2, String.Concat(param.DisplayName, ":  Negative values are not allowed!"))
                        End If
                    ElseIf i = 3 Then

                    ElseIf i = 4 Then
                        ' The order of these tests matters because only the first match is
                        ' reported: "far too big" is tested before "too big". For example, with a
                        ' default of 0.001, values above 100 get the "far too big" warning, values
                        ' above 1 up to 100 get "too big", and values below 0.00001 get "too
                        ' small".
                        If pGPValue.GetAsText < 0 Then
                            msgs.ReplaceError(i, 2, String.Concat(param.DisplayName, ":  Negative values are not allowed!"))
                        ElseIf pGPValue.GetAsText = 0 Then
                            msgs.ReplaceWarning(i, "Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!")
                        ElseIf pGPValue.GetAsText > defaultValue * 100000 And defaultValue <> 0 Then
                            msgs.ReplaceWarning(i, "The assigned tolerance is far too big. The default Fuzzy tolerance will be used!")
                        ElseIf pGPValue.GetAsText < defaultValue / 100 And defaultValue <> 0 Then
                            msgs.ReplaceWarning(i, "The assigned tolerance is too small. Some of the problems might not be solved!")
                        ElseIf pGPValue.GetAsText > defaultValue * 1000 And defaultValue <> 0 Then
                            msgs.ReplaceWarning(i, "The assigned tolerance is too big. This might result in some unwanted aproximations of the input shapes!")
                        End If

                    End If
                End If
            Next
            Return msgs
        Catch ex As Exception
            ' Errors are turned into a message instead of being thrown back to the framework.
            msgs.AddError(2, "EH " & Err.Description & " Validate")
            Return msgs

        End Try
        Return msgs
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim strOutputPoint As String
        Dim DatasetInput As IFeatureClass = Nothing
        Dim ClusterValue As Double
        Dim MarkValue As Boolean
        Dim pGPbool As IGPBoolean
        Dim FuzzyTolerance As Double
        Try
            Dim param As IGPParameter

            ' These are runtime values, read by the same indices that ParameterInfo defined.
            pArray = paramvalues
            param = pArray.Element(0)
            pGPValue = param.Value
            ' A model variable wraps its value, so it is unpacked before it is decoded; the same
            ' step repeats for every parameter below.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' DatasetInput supplies the source path for the command and the fallback fuzzy
            ' tolerance.
            pGPUtilities.DecodeFeatureLayer(pGPValue, DatasetInput, pQueryFilter)

            param = pArray.Element(1)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            strOutputPoint = pGPValue.GetAsText

            Dim geoProcessor As IGeoProcessorSettings
            geoProcessor = envMgr
            ' An existing output is deleted only when the geoprocessing overwrite setting allows
            ' it; otherwise the tool stops before running anything.
            If pGPUtilities.Exists(pGPValue) Then
                If geoProcessor.OverwriteOutput = True Then
                    message.AddWarning(String.Concat(strOutputPoint, " exists. It will be overwritten"))
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, String.Concat(strOutputPoint, " exists. If you want to overwrite output, please change the setting in Geoprocessing Options"))
                    Exit Sub
                End If
            End If
            'dangling_tolerance
            param = pArray.Element(2)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Implicit conversion of the text to Double; non-numeric text lands in the Catch
            ' below.
            ClusterValue = pGPValue.GetAsText

            param = pArray.Element(3)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The optional flag is read through IGPBoolean, and its True or False value goes into
            ' the command as text.
            pGPbool = pGPValue
            MarkValue = pGPbool.Value


            param = pArray.Element(4)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Empty or non-numeric text falls back to the tolerance computed from the input
            ' feature class, the same calculation Validate uses for its default.
            If Not pGPValue.IsEmpty Then
                If IsNumeric(pGPValue.GetAsText) Then
                    FuzzyTolerance = pGPValue.GetAsText
                Else
                    FuzzyTolerance = ETCommon.ET_CalcFuzzyToleranceFC2(DatasetInput)
                End If
            Else
                FuzzyTolerance = ETCommon.ET_CalcFuzzyToleranceFC2(DatasetInput)
            End If

            Dim cmdCleanDangle As String
            Dim funcPolyBoundary As String
            Dim src_feature_class As String
            Dim dest_feature_class As String
            Dim errorlogmsg As String
            Dim bSuccess As Boolean


            errorlogmsg = "Check log file for details."
            funcPolyBoundary = "CleanDangles"
            ' The paths are wrapped in double quotes so that a path with spaces stays a single
            ' token in the command.
            src_feature_class = """" & UsedInGP.ET_GetDatasetPath(DatasetInput) & """"
            dest_feature_class = """" & strOutputPoint & """"

            ' For example, with a tolerance of 5, the snap flag set and a fuzzy tolerance of
            ' 0.001, this gives: CleanDangles "in" "out" 5 True 0.001.
            cmdCleanDangle = funcPolyBoundary & " " & src_feature_class & " " & dest_feature_class & " " & ClusterValue & " " & MarkValue & " " & FuzzyTolerance


            ' Success is judged only by this Boolean; a False result adds an error that points the
            ' user to the log.
            bSuccess = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(cmdCleanDangle)

            If bSuccess = False Then
                message.AddError(2, String.Concat("Error occured in ", funcPolyBoundary, errorlogmsg))
            End If

        Catch ex As Exception
            ' Any exception while reading parameters or running the command becomes a single error
            ' message.
            message.AddError(2, "Clean Polyline error: " & Err.Description)

        End Try
    End Sub
End Class
