''' <summary>
''' Geoprocessing tool that takes a polyline feature layer and an output feature class, works out
''' the output's schema while the user fills in the dialog, and hands the conversion itself to an
''' external command. ParameterInfo defines two parameters in a fixed order: the input at index 0
''' and the output at index 1. Validate and Execute both read the parameters by that position.
''' Validate caches the parameter definitions in pArray and builds the output value from a clone of
''' the input's fields, with a multipoint shape type and an ET_ID integer field. Execute replaces
''' pArray with the runtime values, handles an existing output according to the overwrite setting,
''' and passes a command string with quoted paths to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANPolylineToMultipoint
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the parameter value most recently unpacked; it is reassigned on each loop
    ''' pass in Validate and twice in Execute, so it carries nothing meaningful between calls.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Filled from ParameterInfo the first time Validate runs and reused after that; Execute
    ''' overwrites it with the runtime parameter values.
    ''' </summary>
    Private pArray As ESRI.ArcGIS.esriSystem.IArray
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Whether the tool may run in the background is decided by the shared helper, not by
            ' this class; the setter ignores the assigned value.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal varNewValue As Boolean)

        End Set
    End Property

    Private ReadOnly Property Ie_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polyline To Multipoint"
        End Get
    End Property
    Private ReadOnly Property Ie_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(115)
        End Get
    End Property
    Private ReadOnly Property Ie_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1027
        End Get
    End Property
    Private ReadOnly Property Ie_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory of the running application.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property Ie_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolylineToMultipoint.xml"
        End Get
    End Property
    Private ReadOnly Property Ie_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolylineToMultipoint"
        End Get
    End Property
    Private ReadOnly Property Ie_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Private Function Ie_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    Private Function Ie_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
    Private ReadOnly Property Ie_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' The order of the Add calls fixes the indices that Validate and Execute read by
                ' position, so inserting a parameter ahead of these would shift both.
                Dim Ou_Params As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                'Input Features
                Dim Ou_Param As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim pFDomain As ESRI.ArcGIS.Geoprocessing.IGPFeatureClassDomain = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomainClass
                ' The domain limits the input to polyline feature classes, so layers of any other
                ' geometry type fail the framework's validation.
                pFDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)

                Ou_Param.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass
                Ou_Param.Domain = pFDomain
                ' An empty layer value serves as the starting value until a dataset is chosen.
                Ou_Param.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass
                Ou_Param.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                Ou_Param.DisplayName = "Input Dataset"
                Ou_Param.Name = "input_dataset"
                Ou_Param.Enabled = True
                Ou_Param.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                Ou_Params.Add(Ou_Param)

                'Output Feature Class Name and Location
                Ou_Param = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Ou_Param.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassTypeClass
                ' This empty data element is later replaced in Validate by a clone that has the
                ' multipoint shape type and the derived field set.
                Ou_Param.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClassClass
                Ou_Param.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                Ou_Param.DisplayName = "Output Feature Class"
                Ou_Param.Enabled = True
                Ou_Param.Name = "out_feature_class"
                Ou_Param.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                Ou_Params.Add(Ou_Param)


                Return Ou_Params
            Catch
                ' Any failure while building the definitions returns Nothing instead of raising an
                ' exception.
                Return Nothing
            End Try
        End Get
    End Property
    Private Function Ie_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim GPMsgs As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
        Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter, pGPParam2 As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim pMsg As ESRI.ArcGIS.Geodatabase.IGPMessage
        Dim dsPath As String, dsPath2 As String, dsType As String
        Dim index As Integer

        Try
            If pArray Is Nothing Then
                pArray = Ie_ParameterInfo
            End If

            ' The framework checks run first. The returned messages hold one entry per parameter,
            ' which is why GetMessage(index) and ReplaceError(index, ...) line up with the loop
            ' index.
            GPMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For index = 0 To pArray.Count - 1
                pGPParam = pArray.Element(index)
                pGPParam2 = paramvalues.Element(index)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParam2)
                pMsg = GPMsgs.GetMessage(index)

                ' Empty parameters are skipped, so nothing is derived for the output until a value
                ' has been entered.
                If pGPValue.IsEmpty = False Then

                    If index = 0 Then
                        'input argument
                        If pGPUtilities.Exists(pGPValue) Then
                            'determine this datasource type
                            dsPath = pGPValue.GetAsText
                            If dsPath.Contains("%") Then dsPath = ET_Utils.ET_DecodeVars(dsPath)

                        End If

                    ElseIf index = 1 Then
                        'output Feature Class argument
                        dsPath = pGPValue.GetAsText
                        'Decode the value it might include environmental variable(s)
                        If dsPath.Contains("%") Then dsPath = ET_Utils.ET_DecodeVars(dsPath)

                        ' An empty type means the output path was not recognised; no schema is
                        ' derived then and only the framework messages are returned.
                        dsType = UsedInGP.ET_DatasourceTypeDetail(dsPath)

                        If dsType <> String.Empty Then
                            'get Input Argument
                            Dim pInParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(0)
                            Dim inputGPVal As ESRI.ArcGIS.Geodatabase.IGPValue = pGPUtilities.UnpackGPValue(pInParam)

                            'validate Output Feature Name
                            Dim pDT As ESRI.ArcGIS.Geodatabase.IDETable
                            ' The input layer is decoded into its table data element so its field
                            ' definitions can be borrowed; if it cannot be decoded, the loop ends
                            ' and the output value is left as it was.
                            pDT = pGPUtilities.DecodeDETable(inputGPVal)

                            If pDT Is Nothing Then
                                Exit For
                            End If
                            Dim pDF As ESRI.ArcGIS.Geodatabase.IDEFeatureClass = pDT
                            Dim pDFields As ESRI.ArcGIS.Geodatabase.IFieldsEdit = pDT.Fields
                            Dim pClone As ESRI.ArcGIS.esriSystem.IClone = pDFields
                            ' The fields are cloned so that the changes made for the output never
                            ' touch the input's data element.
                            Dim pOFields As ESRI.ArcGIS.Geodatabase.IFieldsEdit = pClone.Clone
                            Dim pFields As ESRI.ArcGIS.Geodatabase.IFields = Nothing
                            ' A shapefile gets dbf-compatible fields and a personal or file
                            ' geodatabase gets geodatabase fields; any other workspace type is
                            ' reported as unsupported on the output parameter.
                            If dsType = "Shapefile" Then
                                pFields = UsedInGP.ET_ConvertToDbfFields2(pOFields, Nothing)
                            ElseIf dsType = "PGDB" Or dsType = "FGDB" Then
                                Dim bVal As Boolean = True
                                ' When the check returns True and clears bVal, the name is
                                ' rejected with an error on the output parameter and no schema is
                                ' set.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(dsPath, bVal) Then
                                    If (bVal = False) Then
                                        GPMsgs.ReplaceError(index, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pFields = UsedInGP.ET_ConvertToPGDBFields2(pOFields)
                            Else
                                GPMsgs.ReplaceError(index, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' If the conversion returns Nothing, the cloned input fields are used
                            ' unchanged.
                            If Not pFields Is Nothing Then
                                pOFields = pFields
                            End If

                            'Add ET_ID field into the output feature class
                            Dim length As Long = pOFields.FindField("ET_ID")
                            If length = -1 Then
                                Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldEdit.Name = "ET_ID"
                                pFieldEdit.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                                pOFields.AddField(pFieldEdit)
                            End If


                            'Clone the input dataset to output dataset and change the geometry type to Multipoint
                            'because the lines will convert to multiple points in GP function. The input 
                            'Multipoint dataset will create a multipoint feature ( or part when dataset is
                            'multipart) for each line in the polyline dataset.
                            Dim pCloneV As ESRI.ArcGIS.esriSystem.IClone = pGPValue
                            ' The output value is cloned and then edited, and the edited copy is
                            ' packed back into the parameter value.
                            Dim pGPV As ESRI.ArcGIS.Geodatabase.IGPValue = pCloneV.Clone
                            Dim pOutFeatClass As ESRI.ArcGIS.Geodatabase.IDEFeatureClass = pGPV
                            pOutFeatClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint
                            Dim pOutputDT As ESRI.ArcGIS.Geodatabase.IDETable = pOutFeatClass
                            pOutputDT.Fields = pOFields
                            pGPV = pOutputDT

                            'put the output value back to the output parameter
                            pGPUtilities.PackGPValue(pGPV, pGPParam2)

                        End If

                    End If

                End If
            Next

            Ie_Validate = GPMsgs
            Exit Function
        Catch
            ' Any exception becomes an error prefixed "EH", and the messages gathered so far are
            ' still returned.
            GPMsgs.AddError(2, "EH " & Err.Description & " Validate")
            Ie_Validate = GPMsgs
            Exit Function
        End Try
    End Function

    Private Sub Ie_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim inFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing

        Try
            ' From here on, the runtime values take the place of the cached definitions.
            pArray = paramvalues
            Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = pArray.Element(0)
            pGPValue = pGPParam.Value

            ' A value bound to a model variable is unpacked so the actual dataset value is
            ' reached.
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            'retrieve input parameters
            pGPUtilities.DecodeFeatureLayer(pGPValue, inFC, Nothing)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value

            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            'get output feature class in scripting format
            Dim outDSName As String = pGPValue.GetAsText
            ' The environment manager is cast to the geoprocessor settings so the overwrite option
            ' can be read.
            Dim GPSettings As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings = envMgr
            ' If the output already exists, it is deleted with a warning when overwriting is
            ' allowed; otherwise an error is added and the sub exits before the command runs.
            If pGPUtilities.Exists(pGPValue) Then
                If GPSettings.OverwriteOutput = True Then
                    message.AddWarning(outDSName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outDSName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If


            Dim strRunFunct As String = "PolylinesToMultipoints"
            Dim strMessage As String = "Check log file for details."

            ' Both paths are wrapped in double quotes so that paths containing spaces stay single
            ' arguments. For example, input roads.shp and output pts.shp give
            ' PolylinesToMultipoints "roads.shp" "pts.shp".
            Dim strSourceDS As String = """" & UsedInGP.ET_GetDatasetPath(inFC) & """"
            Dim strOutputDS As String = """" & outDSName & """"
            Dim strCMD As String = strRunFunct & " " & strSourceDS & " " & strOutputDS

            ' The conversion runs in the called function and only a Boolean comes back, so on
            ' failure the tool can only point the user to the log.
            Dim bExecute As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strCMD)
            If bExecute = False Then
                message.AddError(2, "Error occured in " & strRunFunct & strMessage)
            End If

        Catch
            ' Any exception raised during execution is reported as a single error carrying its
            ' description.
            message.AddError(2, "Polylines To Multipoints error: " & Err.Description)
        End Try

    End Sub

End Class
