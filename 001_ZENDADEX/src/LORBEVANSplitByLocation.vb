''' <summary>
''' Defines a geoprocessing tool that splits an input feature layer by polygons from a clip layer,
''' writing results to an output workspace. ParameterInfo declares six parameters, and their
''' positions (0 to 5) are the indexes that Validate and Execute read. Validate runs the standard
''' checks, fills in a default fuzzy tolerance and compares coordinate systems. Execute does no
''' geometry work itself: it turns the parameters into one space-separated command string and passes
''' it to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The fields pArray and pGPValue are shared
''' scratch state between these methods, and pGPUtilities is created once in the constructor.
''' </summary>
Public Class LORBEVANSplitByLocation
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the value currently being unpacked; Validate and Execute both overwrite
    ''' it, so it carries nothing between calls.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Holds the parameter definitions for Validate, but Execute replaces it with the runtime
    ''' values array, so whatever was stored last is what Validate reads next.
    ''' </summary>
    Private pArray As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' Helper used for unpacking, packing, decoding and validating values; created in the
    ''' constructor so every method can assume it is set.
    ''' </summary>
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities

    Public Sub New()
        pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
    End Sub


#Region "GPToolBackground"
    ''' <summary>
    ''' The setter discards its value, so the answer always comes from ETCommon.ET_AllowBackground()
    ''' at the time it is read.
    ''' </summary>
    Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            'determine if ET tool can run in background
            Return (ETCommon.ET_AllowBackground())
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

#End Region

#Region "GPFunction Implementation"

    ''' <summary>
    ''' Name shown to users in the tool dialog and toolbox; the internal tool name is given by Name
    ''' below.
    ''' </summary>
    Private ReadOnly Property displayname() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Split By Location"
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(21)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            'Specify the help context
            Return 1124
        End Get
    End Property

    ''' <summary>
    ''' The path is built from the running application's directory, so the .chm file has to sit in
    ''' the same folder as the assembly.
    ''' </summary>
    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            'Specify the help file for the function
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property Metadata() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            'Specify the XML metadata file
            Return "LORBEVANSplitByLocation.xml"
        End Get
    End Property

    ''' <summary>
    ''' Internal tool name, distinct from the display name above.
    ''' </summary>
    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSplitByLocation"
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the framework to show its default parameter dialog.
    ''' </summary>
    Private ReadOnly Property Dialog() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        'no renderer

        Return Nothing
    End Function

    ''' <summary>
    ''' No licence is checked here, so the tool is always reported as licensed.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        'check license for the tool
        Return True
    End Function

    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            'Specify the input parameters, the order reflects the function signature order
            Dim pUID As New ESRI.ArcGIS.esriSystem.UID
            ' If building any parameter throws, the whole array is dropped and Nothing is returned
            ' instead of a partial list.
            Try

                ' This class identifier becomes the ControlCLSID of the name field parameter
                ' further down.
                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                ' This local array shadows the pArray field, so building the definitions never
                ' changes the field directly; Validate stores the result itself.
                Dim pArray As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter

                With pParam
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                    .Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                End With
                pArray.Add(pParam)

                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim pCFCDomain As ESRI.ArcGIS.Geoprocessing.IGPFeatureClassDomain = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomain
                ' Restricting the domain to polygons means the dialog only offers area layers for
                ' the clip dataset.
                pCFCDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)

                With pParam
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                    .Domain = pCFCDomain
                    .Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Clip dataset"
                    .Enabled = True
                    .Name = "clip_dataset"
                    .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                End With
                pArray.Add(pParam)

                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pParam
                    .DataType = New ESRI.ArcGIS.Geodatabase.DEWorkspaceType
                    .Value = New ESRI.ArcGIS.Geodatabase.DEWorkspace
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Output Workspace"
                    .Enabled = True
                    .Name = "out_workspace"
                    .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                End With
                pArray.Add(pParam)

                ' The default value is an empty double; Validate replaces it with a computed
                ' tolerance once an input dataset is chosen.
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pParam
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                    .Value = New ESRI.ArcGIS.Geoprocessing.GPDouble
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Fuzzy Tolerance"
                    .Enabled = True
                    .Name = "fuzzy_tolerance"
                    .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired

                End With
                pArray.Add(pParam)

                'Specify the Name Field field
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pParam
                    .DataType = New ESRI.ArcGIS.Geodatabase.FieldType

                    ' Only small integer, integer, single, double and string fields pass the
                    ' domain, so other field types in the clip dataset are rejected.
                    Dim pFieldDomain As ESRI.ArcGIS.Geoprocessing.IGPFieldDomain = New ESRI.ArcGIS.Geoprocessing.GPFieldDomain
                    With pFieldDomain
                        .AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
                        .AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                        .AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle)
                        .AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                        .AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                    End With
                    .Domain = pFieldDomain
                    .Value = New ESRI.ArcGIS.Geodatabase.Field
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Name field"
                    .Enabled = True
                    ' The dependency on clip_dataset takes the list of selectable fields from the
                    ' clip layer, not the input layer.
                    .AddDependency("clip_dataset")
                    .Name = "name_field"
                    .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                    .ControlCLSID = pUID

                End With
                pArray.Add(pParam)

                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pParam
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPStringType
                    .Value = New ESRI.ArcGIS.Geoprocessing.GPString
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Prefix"
                    .Enabled = True
                    .Name = "prefix"

                    ' Optional, so Execute can receive empty text here and still builds the
                    ' command.
                    .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                End With
                pArray.Add(pParam)

                Return pArray

            Catch
                Return Nothing
            End Try

        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        'PRE:
        'input dataset has to be feature set
        'clip dataset has to be area set
        'Prefix - text
        'Name field should be filled if with text or integer data type

        Dim pFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pMessage As ESRI.ArcGIS.Geodatabase.IGPMessage
        Dim paramIndex As Integer
        Dim dFuzzyTolerance As Double

        Dim pGPMsgs As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessages

        Try
            Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter

            ' Only fills in the definitions when the field is empty; if Execute has already run,
            ' the field holds the values array from that run.
            If pArray Is Nothing Then pArray = Me.ParameterInfo

            'Use the Utilities object to bring in error messages
            pGPMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)


            Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pParamEdit As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pOFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing

            'loop through the parameters and do parameter specific validation
            For paramIndex = 0 To pArray.Count - 1
                pParam = pArray.Element(paramIndex)
                pParamEdit = paramvalues.Element(paramIndex)
                ' Unpacking resolves model variables to their underlying value, so the checks
                ' below see the real data.
                pGPValue = pGPUtilities.UnpackGPValue(pParamEdit)
                pMessage = pGPMsgs.GetMessage(paramIndex)
                'check if the value is not empty
                If Not pGPValue.IsEmpty Then
                    'validate parameters
                    Select Case paramIndex

                        Case 0 ' Input Dataset
                            ' Decoding only happens when the dataset exists, so pFClass stays
                            ' Nothing for a missing input and the later cases skip the checks that
                            ' depend on it.
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim sText As String
                                sText = pGPValue.GetAsText
                                If sText.Contains("%") Then sText = ET_Utils.ET_DecodeVars(sText)

                                pQueryFilter = Nothing
                                ' DecodeFeatureLayer fills pFClass by reference; the query filter
                                ' it returns is not used.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, pQueryFilter)

                                'Value for fuzzy tolerance
                                dFuzzyTolerance = ETCommon.ET_CalcFuzzyToleranceFC2(pFClass)

                                '' Population of the fuzzy tolerance
                                Dim pGPParameter2 As ESRI.ArcGIS.Geoprocessing.IGPParameter
                                pGPParameter2 = paramvalues.Element(3)
                                ' Only overwrites the tolerance while the user has not edited it,
                                ' so a typed value is never replaced. For example, a computed
                                ' 0.0001 is written as "0.0001000000" because of the F10 format.
                                If pGPParameter2.Altered = False Then
                                    Dim pGPValue2 As ESRI.ArcGIS.Geodatabase.IGPValue
                                    pGPValue2 = pGPUtilities.UnpackGPValue(pGPParameter2)
                                    pGPValue2.SetAsText(dFuzzyTolerance.ToString("F10"))
                                    pGPUtilities.PackGPValue(pGPValue2, pGPParameter2)
                                    ' Validation is run again after the packed value changes, so
                                    ' the returned messages describe the filled-in tolerance and
                                    ' not the earlier empty one.
                                    pGPMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                                End If
                            End If
                        Case 1 ' Clip Dataset
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim sText As String
                                sText = pGPValue.GetAsText
                                If sText.Contains("%") Then sText = ET_Utils.ET_DecodeVars(sText)

                                pQueryFilter = Nothing
                                ' The clip layer is decoded into its own variable so the input
                                ' feature class from case 0 stays available for the comparison
                                ' below.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pOFClass, pQueryFilter)
                                ' The loop handles index 0 before index 1, so pFClass is already
                                ' set here when the input dataset exists.
                                If Not pFClass Is Nothing Then
                                    Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
                                    pGeoDataset = pFClass
                                    Dim psp1 As ESRI.ArcGIS.Geometry.ISpatialReference
                                    psp1 = pGeoDataset.SpatialReference

                                    pGeoDataset = pOFClass
                                    Dim psp2 As ESRI.ArcGIS.Geometry.ISpatialReference
                                    psp2 = pGeoDataset.SpatialReference

                                    ' A mismatch becomes an error on the clip parameter, which
                                    ' blocks execution until the layers agree.
                                    If ETCommon.ET_CompareGCS(psp1, psp2) = False Then
                                        pGPMsgs.ReplaceError(paramIndex, 2, "The input and clip datasets should have the same Geographic Coordinate System.")
                                    End If
                                End If
                            End If
                        Case 2 ' Output Workspace
                            Dim sText As String
                            sText = pGPValue.GetAsText
                            If sText.Contains("%") Then sText = ET_Utils.ET_DecodeVars(sText)
                        ' The relative checks use dFuzzyTolerance from case 0 of this same call.
                        ' When no input was decoded it stays 0, and the "<> 0" guards then skip
                        ' every check except the negative and zero tests.
                        Case 3 ' Fuzzy Tolerance
                            '*** Add Warning for too small or too high values
                            If CDbl(pGPValue.GetAsText) < 0 Then
                                pGPMsgs.ReplaceError(paramIndex, 2, pParam.DisplayName & ":  Negative values are not allowed!")
                            ElseIf CDbl(pGPValue.GetAsText) = 0 Then
                                pGPMsgs.ReplaceWarning(paramIndex, "Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!")
                            ElseIf CDbl(pGPValue.GetAsText) > dFuzzyTolerance * 100000 And dFuzzyTolerance <> 0 Then
                                pGPMsgs.ReplaceWarning(paramIndex, "The assigned tolerance is far too big. The default Fuzzy tolerance will be used!")
                            ElseIf CDbl(pGPValue.GetAsText) < dFuzzyTolerance / 100 And dFuzzyTolerance <> 0 Then
                                pGPMsgs.ReplaceWarning(paramIndex, "The assigned tolerance is too small. Some of the problems might not be solved!")
                            ElseIf CDbl(pGPValue.GetAsText) > dFuzzyTolerance * 1000 And dFuzzyTolerance <> 0 Then
                                pGPMsgs.ReplaceWarning(paramIndex, "The assigned tolerance is too big. This might result in some unwanted aproximations of the input shapes!")
                            End If
                        ' The name field and prefix rely only on the domain and type checks done
                        ' by InternalValidate.
                        Case 4 ' Name Field
                        Case 5 ' Prefix

                    End Select
                End If
            Next paramIndex

            'Update the parameters, add errors or warnings
            Return pGPMsgs

        Catch
            ' Any exception during validation is reported as an error message tagged "EH" and
            ' returned, not thrown, so the dialog shows it in place of crashing.
            pGPMsgs.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMsgs

        End Try

    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pLayerIn As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pLayerOut As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pMsgHere As String ' Message pointing to the log file
        Dim sWorkspace As String
        Dim sInputName As String
        Dim dFuzzyTolerance As Double
        Dim pParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim sOutPrefix As String
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter

        Try
            ''''''''''''''''''''''
            'Get the parameters
            ''''''''''''''''''''''

            'Input Dataset
            pArray = paramvalues
            ' Parameters are read by position, so this order must match the order in
            ' ParameterInfo.
            pParameter = pArray.Element(0)
            pGPValue = pParameter.Value

            ' Values coming from model variables are unwrapped before decoding; plain values are
            ' used as they are.
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pLayerIn, pQueryFilter)

            pParameter = pArray.Element(1)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pLayerOut, pQueryFilter)

            pParameter = pArray.Element(2)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            sWorkspace = pGPValue.GetAsText

            'Fuzzy tolerance
            pParameter = pArray.Element(3)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' CDbl uses the current culture, and the text comes from the tolerance parameter
            ' Validate may have filled with F10 formatting.
            dFuzzyTolerance = CDbl(pGPValue.GetAsText)

            'Name Field
            pParameter = pArray.Element(4)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The field name goes into the command without quotes, so it arrives as a single token
            ' only when it has no spaces.
            sInputName = pGPValue.GetAsText

            'Output Prefix
            pParameter = pArray.Element(5)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            sOutPrefix = pGPValue.GetAsText
            ' Quoting keeps a prefix with spaces as one argument; for example, my pre becomes "my
            ' pre", while mypre is left unquoted.
            If sOutPrefix.Contains(" ") Then sOutPrefix = """" & sOutPrefix & """"

            'Message that points to the log file
            pMsgHere = "Check log file for details."
            'Processing of the tool
            Dim sTool As String
            Dim sInput As String
            Dim sCLip As String
            Dim sOutput As String
            Dim sCombine As String

            sTool = "SplitByLocation"
            ' Dataset paths and the workspace are always quoted so paths with spaces are still
            ' read as single arguments.
            sInput = """" & UsedInGP.ET_GetDatasetPath(pLayerIn) & """"
            sCLip = """" & UsedInGP.ET_GetDatasetPath(pLayerOut) & """"
            sOutput = """" & sWorkspace & """"

            ' Argument order is tool, input, clip, workspace, name field, prefix. The name field
            ' is added without quotes; the prefix is quoted only when it contains a space. An
            ' empty prefix still leaves the separating space at the end.
            sCombine = sTool & " " & sInput & " " & sCLip & " " & sOutput & " " & sInputName & " " & sOutPrefix

            'Call LORBEVAN_RunFunction from LORBEVAN_RunVELVONO
            Dim bResFunct As Boolean
            ' The external runner reports success only as a Boolean, so no further detail is
            ' available here beyond the log.
            bResFunct = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCombine)

            ' A False result is turned into a geoprocessing error so the tool run is marked as
            ' failed; the details are left to the log.
            If bResFunct = False Then message.AddError(2, "Error occured in " & sTool & pMsgHere)

        Catch
            ' Exceptions are caught and written to the message list, not rethrown, so all failures
            ' reach the caller through the messages.
            message.AddError(2, "Split By Location error: " & Err.Description)
        End Try
    End Sub

#End Region

End Class
