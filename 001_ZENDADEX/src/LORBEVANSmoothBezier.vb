' Wraps a polyline smoothing step as an ArcGIS geoprocessing tool with five parameters: an input
' polyline layer, an output feature class, a smoothness from 2 to 20, and optional densify and
' generalize tolerances. During validation it builds the output schema from the input: it clones
' the input fields, converts them for the output workspace type, adds an integer ET_ID field,
' forces the shape type to polyline, and writes the result back into the output parameter. At
' execution it reads the five values by index and joins them into one space-separated command.
' That command goes to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, and only its Boolean result is
' reported. Validate and Execute share the pArray and pGPValue fields and both depend on the fixed
' parameter order 0 to 4.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.geometry
Imports ESRI.ArcGIS.Geoprocessing


''' <summary>
''' Geoprocessing tool that checks its five parameters, builds the output schema during validation
''' and hands the smoothing to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction as a single command line.
''' </summary>
Public Class LORBEVANSmoothBezier
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch holder reused for each parameter value that Validate and Execute unpack; it holds
    ''' only the last value read, so it carries nothing meaningful from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions in Validate, filled lazily from ParameterInfo, but Execute
    ''' replaces it with the runtime values, so a later Validate on the same instance loops over
    ''' whatever Execute stored.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance shared for validating, unpacking, packing, existence checks and
    ''' deletion.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities

    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Background support is decided by ET_AllowBackground on every read; the setter below
            ' ignores the assigned value, so callers cannot change it.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Smooth Bezier"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(4)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1115
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked for in the application's directory; the path is built by
            ' plain concatenation with a backslash separator.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSmoothBezier.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSmoothBezier"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the framework to show its default parameter dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always True, so no license check gates this tool.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any exception while building the definitions yields Nothing instead of propagating;
            ' Validate would then fail on pArray.Count and report the failure through its own
            ' catch block.
            Try
                'initialize the array to hold the parameters
                Dim pParamArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                'Parameter object template
                Dim pParam As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass


                'First parameter: Input Feature Class
                Dim pFeatureClassDomain As IGPFeatureClassDomain = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomainClass
                ' Only polyline layers pass this domain, which matches the polyline shape type
                ' Validate forces on the output.
                pFeatureClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)

                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass
                pParam.Domain = pFeatureClassDomain
                ' The position in the array defines the index: Validate and Execute read the input
                ' dataset as element 0.
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                'Second parameter: output feature class
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' The output is declared as a DEFeatureClass so that Validate can cast a clone of
                ' its value to IDEFeatureClass and set its fields and shape type.
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassTypeClass
                pParam.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClassClass
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                'Third parameter: smoothness
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPLongTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPLongClass
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Smoothness ( 2..20 )"
                pParam.Enabled = True
                pParam.Name = "smoothness"
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                'Add range domain
                Dim pNumRanDom As IGPNumericDomain
                pNumRanDom = New ESRI.ArcGIS.Geoprocessing.GPNumericDomainClass
                pNumRanDom.AllowEmpty = False
                ' Together with the inclusive high limit below, accepted values run from 2 to 20
                ' inclusive: 1 and 21 are rejected, while 2 and 20 pass. AllowEmpty False makes an
                ' empty value fail as well.
                pNumRanDom.LowLimit = 2
                pNumRanDom.LowLimitInclusive = True
                pNumRanDom.SetHighLimit(True, 20)
                pParam.Domain = pNumRanDom
                pParamArray.Add(pParam)

                'Fourth parameter: densify_tolerance
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPDoubleClass
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Densify before smoothing. No densification will be performed if 0 or missing."
                pParam.Enabled = True
                pParam.Name = "densify_tolerance"
                ' Optional and without a domain, so negative values are caught only by Validate's
                ' index 3 check. An empty value becomes 0 in Execute.
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pParam)

                'Fifth parameter: generalize_tolerance
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPDoubleClass
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Generalize after smoothing. No generalization will be performed if 0 or missing."
                pParam.Enabled = True
                pParam.Name = "generalize_tolerance"
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional

                ' The add order fixes indexes 0 to 4, which Validate's branches and Execute's
                ' Element calls rely on.
                pParamArray.Add(pParam)

                Return pParamArray

            Catch
                Return Nothing
            End Try

        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessagesClass
        Try
            ' The definitions are built once and reused on later calls, unless Execute has since
            ' replaced pArray.
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If

            'Check the parameter with internal validate
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'Loop through parameters
            Dim i As Integer
            For i = 0 To pArray.Count - 1
                Dim pParam As IGPParameter = pArray.Element(i)
                Dim pOriginalParam As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pOriginalParam)
                Dim pMessage As IGPMessage = pMessages.GetMessage(i)

                ' Empty values skip every custom check, so blank optional tolerances pass, and no
                ' output schema is built until an output name is given.
                If pGPValue.IsEmpty() = False Then
                    If i = 0 Then
                        'Check existence
                        If pGPUtilities.Exists(pGPValue) Then
                            'read as text
                            Dim sDataset As String = pGPValue.GetAsText()
                            'check for env
                            If sDataset.Contains("%") Then
                                sDataset = ET_DecodeVars(sDataset)
                            End If
                        End If

                    ElseIf i = 1 Then
                        Dim sFC As String = pGPValue.GetAsText()
                        If sFC.Contains("%") Then
                            ' A name containing "%" is passed through ET_DecodeVars before its
                            ' workspace type is determined.
                            sFC = ET_DecodeVars(sFC)
                        End If
                        Dim sWorkspaceType As String = UsedInGP.ET_DatasourceTypeDetail(sFC)
                        ' If the type is not recognised and an empty string comes back, no schema
                        ' is built and no error is added here.
                        If sWorkspaceType <> String.Empty Then
                            ' The schema comes from parameter 0 even though the loop is at index
                            ' 1. If the input cannot be decoded, Exit For ends the loop, so the
                            ' tolerance checks at indexes 3 and 4 do not run on this pass.
                            Dim pIn_GPValueEnv As IGPValue = pGPUtilities.UnpackGPValue(paramvalues.Element(0))
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pIn_GPValueEnv)
                                If pDETable Is Nothing Then Exit For

                                Dim pDEFeatureClass As IDEFeatureClass = DirectCast(pDETable, IDEFeatureClass)
                                Dim pFieldsEdit_Orig As IFieldsEdit = pDETable.Fields
                                Dim pClone As IClone = DirectCast(pFieldsEdit_Orig, IClone)
                                ' The fields are cloned so that the conversions and the added
                                ' ET_ID field do not alter the input dataset's description.
                                Dim pFieldsEdit As IFieldsEdit = DirectCast(pClone.Clone, IFieldsEdit)

                                'Check for output workspace type and field names
                                Dim pConvertedFields As IFields = Nothing
                                If sWorkspaceType = "Shapefile" Then
                                    pConvertedFields = UsedInGP.ET_ConvertToDbfFields2(pFieldsEdit, Nothing)
                                ElseIf sWorkspaceType = "PGDB" Or sWorkspaceType = "FGDB" Then
                                    Dim pExist As Boolean = True
                                    ' An error is raised only when this call returns True and
                                    ' leaves pExist set to False. Exit For then stops all later
                                    ' checks.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(sFC, pExist) Then
                                        If pExist = False Then
                                            pMessages.ReplaceError(i, 2, String.Concat(pParam.DisplayName, " Cannot use the name specified. Please set a different name for the output."))
                                            Exit For
                                        End If
                                    End If
                                    pConvertedFields = UsedInGP.ET_ConvertToPGDBFields2(pFieldsEdit)
                                Else
                                    ' Any type other than Shapefile, PGDB or FGDB is rejected, and
                                    ' the loop stops.
                                    pMessages.ReplaceError(i, 2, String.Concat(pParam.DisplayName, " Unsupported output workspace"))
                                    Exit For
                                End If

                                ' If the conversion returns Nothing, the unconverted cloned fields
                                ' are kept.
                                If pConvertedFields Is Nothing = False Then pFieldsEdit = DirectCast(pConvertedFields, IFieldsEdit)

                                'Add ET_ID
                                Dim iFldIdx As Long = pFieldsEdit.FindField("ET_ID")
                                ' ET_ID is added only when it is absent, so an input that already
                                ' has the field keeps its field set unchanged and gets no
                                ' duplicate.
                                If iFldIdx = -1 Then
                                    Dim pFld As IFieldEdit = New Field
                                    pFld.Name = "ET_ID"
                                    pFld.Type = esriFieldType.esriFieldTypeInteger
                                    pFieldsEdit.AddField(pFld)
                                End If

                                'Set the output shape type to polyline
                                Dim pCloneO As IClone = DirectCast(pGPValue, IClone)
                                ' The output value is cloned, so the edited schema is packed as a
                                ' new value rather than by changing the one just unpacked.
                                Dim pGPValueCopy As IGPValue = DirectCast(pCloneO.Clone(), IGPValue)
                                Dim pPLIn_DEFeatClass As IDEFeatureClass = DirectCast(pGPValueCopy, IDEFeatureClass)

                                pPLIn_DEFeatClass.ShapeType = esriGeometryType.esriGeometryPolyline

                                pDETable = DirectCast(pPLIn_DEFeatClass, IDETable)
                                pDETable.Fields = pFieldsEdit
                                pGPValueCopy = pDETable
                                'Pack the value into the output parameter
                                pGPUtilities.PackGPValue(pGPValueCopy, pOriginalParam)
                            End If

                    ElseIf i = 2 Then
                        'Smooth Tolerance

                    ElseIf i = 3 Then
                        ' The text is converted implicitly to a number for the comparison: "-1.5"
                        ' produces the error, while "0" passes and means no densification. Text
                        ' that does not convert throws, and the error lands in the catch block.
                        If pGPValue.GetAsText() < 0 Then pMessages.ReplaceError(i, 2, String.Concat(pParam.DisplayName, ":  Negative values are not allowed!"))
                    ElseIf i = 4 Then
                        ' Same rule for the generalize tolerance: 0 passes and means no
                        ' generalization, and negatives are reported against index 4.
                        If pGPValue.GetAsText() < 0 Then pMessages.ReplaceError(i, 2, String.Concat(pParam.DisplayName, ":  Negative values are not allowed!"))
                    End If
                End If
            Next i
            Return pMessages

        Catch
            ' Any exception in the loop adds a single error prefixed "EH" with the VB Err
            ' description and returns whatever messages were collected.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pIn_FeatClass As IFeatureClass = Nothing
        Try
            ' From here on, pArray holds the runtime values, not the definitions.
            pArray = paramvalues

            'Get the input feature class
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            ' A parameter can arrive as a variable wrapper; it is unpacked to its underlying
            ' value. The same pattern repeats for each parameter below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' DecodeFeatureLayer fills pIn_FeatClass by reference; it is used later only to get
            ' the dataset path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pIn_FeatClass, Nothing)

            'Get the name of the output
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sOut_FC As String = pGPValue.GetAsText
            Dim pEnvMgr As IGeoProcessorSettings = DirectCast(envMgr, ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings)

            ' When the output exists, the overwrite setting decides: either the output is deleted
            ' before running, or an error is added and the method returns without running
            ' anything.
            If pGPUtilities.Exists(pGPValue) = True Then
                If pEnvMgr.OverwriteOutput = True Then
                    message.AddWarning(sOut_FC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOut_FC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If

            End If

            'get the smoothness
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' CShort fits because the domain limits smoothness to 2 through 20.
            Dim nSmoothness As Short = CShort(pGPValue.GetAsText)

            'get the densify tolerance
            pParam = pArray.Element(3)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim dDensify_tolerance As Double
            ' An empty value maps to 0, which the parameter's display name defines as no
            ' densification.
            If pGPValue.IsEmpty Then
                dDensify_tolerance = 0
            Else
                dDensify_tolerance = pGPValue.GetAsText
            End If

            'get the generalize tolerance
            pParam = pArray.Element(4)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim dGeneralize_tolerance As Double
            If pGPValue.IsEmpty Then
                dGeneralize_tolerance = 0
            Else
                dGeneralize_tolerance = pGPValue.GetAsText
            End If


            Dim sProcess As String = "Check log file for details."
            Dim sTool As String = "SmoothBezier"
            ' The paths are wrapped in double quotes so spaces inside them do not split the
            ' command; the numbers are left unquoted. Example: smoothness 5, densify empty and
            ' generalize 2.5 give: SmoothBezier "input path" "output path" 5 0 2.5.
            Dim sIn_FC As String = """" & UsedInGP.ET_GetDatasetPath(pIn_FeatClass) & """"
            Dim sOutput As String = """" & sOut_FC & """"
            ' CType converts the Double values with the current culture, so the decimal separator
            ' in the command follows the system settings.
            Dim sCommand As String = String.Concat(sTool, " ", sIn_FC, " ", sOutput, " ", CType(nSmoothness, String), " ", CType(dDensify_tolerance, String), " ", CType(dGeneralize_tolerance, String))


            ' All the processing is delegated here. Only a Boolean comes back, so failure details
            ' are not available to this method, and the message points to a log file instead.
            Dim bRunOK As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCommand)

            If bRunOK = False Then
                ' When the run reports failure, a single error is added. No exception is raised,
                ' so the tool returns normally.
                message.AddError(2, String.Concat("Error occured in ", sTool, sProcess))
            End If
        Catch

            ' Any exception during parameter reading, deletion or the run is reported as one error
            ' carrying the VB Err description.
            message.AddError(2, "Smooth Bezier error: " & Err.Description)
        End Try
    End Sub

End Class
