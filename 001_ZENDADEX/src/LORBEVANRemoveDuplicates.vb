' Publishes a "Remove Duplicates" geoprocessing tool with three parameters: an input feature
' layer, an output feature class and an optional reference layer. Validate checks the reference
' layer's coordinate system against the input's. It also builds the output schema ahead of time by
' copying the input fields, converting them for the output workspace and adding an ET_ID integer
' field. Execute unpacks the three values and handles an existing output according to the
' overwrite setting. It then builds a quoted command line and passes it to LORBEVAN_RunFunction,
' which does the actual processing. The pArray and pGPValue fields are shared scratch state
' between Validate and Execute.
#Region "Imports"
Imports System.IO

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
#End Region

Public Class LORBEVANRemoveDuplicates
    Implements IGPFunction
    Implements IGPToolBackground



#Region "Member Variables"
    ''' <summary>
    ''' Holds the most recently unpacked parameter value and is overwritten at each step, so it is
    ''' only meaningful right after it is assigned.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo on first use and reuses it afterwards; Execute
    ''' reassigns it to the runtime parameter values.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' A single GPUtilities instance is shared by Validate and Execute for unpacking, decoding,
    ''' existence checks and deletion.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass
#End Region
    ''' <summary>
    ''' The setter ignores its value, so the result always comes from ETCommon.ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal Value As Boolean)
            ' do nothing
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Remove Duplicates"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(66)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1110
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved relative to the running application's directory rather
            ' than the current working directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANRemoveDuplicates.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANRemoveDuplicates"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' The order of the Add calls fixes the parameter indices, with 0 as input, 1 as output
            ' and 2 as reference, which Validate and Execute both read by position.
            Try
                Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()
                Dim pParameter As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()

                ''Input necessary values
                pParameter.DataType = New GPFeatureLayerType
                pParameter.Value = New GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Input Dataset"
                pParameter.Name = "input_dataset"
                pParameter.Enabled = True
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParameter)

                pParameter = New GPParameterClass
                pParameter.DataType = New DEFeatureClassType
                pParameter.Value = New DEFeatureClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParameter.DisplayName = "Output Feature Class"
                pParameter.Enabled = True
                pParameter.Name = "out_feature_class"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParameter)

                pParameter = New GPParameterClass
                pParameter.DataType = New GPFeatureLayerType
                pParameter.Value = New GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Reference dataset"
                pParameter.Name = "reference_dataset"
                pParameter.Enabled = True
                ' The reference dataset is optional, so Execute decodes it only when its value is
                ' non-empty.
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pParameter)

                Return pArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs on each parameter change, reporting per-parameter errors and writing a prepared output
    ''' schema back into the output parameter.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pInFClass As IFeatureClass = Nothing
        Dim pOutFClass As IFeatureClass = Nothing

        Dim pMessage As IGPMessage
        Dim pMessages As IGPMessages = New GPMessagesClass
        Dim pInputParameter As IGPParameter
        Dim pOutputParameter As IGPParameter

        Try
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo

            End If

            ' InternalValidate returns one message per parameter, which is why GetMessage(i) and
            ' ReplaceError(i, ...) share the loop index with pArray.
            pMessages = Me.pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Walks definitions and values in parallel by index, so paramvalues must have at least
            ' as many elements as pArray.
            For i As Integer = 0 To pArray.Count - 1
                pInputParameter = pArray.Element(i)
                pOutputParameter = paramvalues.Element(i)
                Me.pGPValue = pGPUtilities.UnpackGPValue(pOutputParameter)
                pMessage = pMessages.GetMessage(i)

                If Not Me.pGPValue.IsEmpty Then
                    ' Index 0 is visited before index 2, so pInFClass is already decoded when the
                    ' reference check runs.
                    If i = 0 Then

                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sVal As String = pGPValue.GetAsText
                            If sVal.Contains("%") Then
                                sVal = ET_Utils.ET_DecodeVars(sVal)
                            End If


                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFClass, Nothing)
                        End If
                    ElseIf i = 2 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sVal As String = pGPValue.GetAsText
                            If sVal.Contains("%") Then
                                sVal = ET_Utils.ET_DecodeVars(sVal)
                            End If
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pOutFClass, Nothing)
                            If Not pInFClass Is Nothing Then
                                Dim pGeoDataset As IGeoDataset

                                ' Both classes are viewed as IGeoDataset to read their spatial
                                ' references; pOutFClass here holds the reference dataset decoded
                                ' just above.
                                pGeoDataset = pInFClass
                                Dim pSpRef1 As ISpatialReference = pGeoDataset.SpatialReference
                                pGeoDataset = pOutFClass
                                Dim pSpRef2 As ISpatialReference = pGeoDataset.SpatialReference
                                ' A mismatch replaces the reference parameter's message with error
                                ' code 2; if the input was not decoded, the comparison is skipped.
                                If Not ETCommon.ET_CompareGCS(pSpRef1, pSpRef2) Then
                                    pMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                End If
                            End If
                        End If
                    ElseIf i = 1 Then
                        ' For the output, the text path decides which field conversion applies
                        ' before the schema is built.
                        Dim sOutput As String
                        sOutput = pGPValue.GetAsText
                        If sOutput.Contains("%") Then
                            sOutput = ET_Utils.ET_DecodeVars(sOutput)
                        End If
                        Dim sDataType As String = UsedInGP.ET_DatasourceTypeDetail(sOutput)
                        ' An empty type result from ET_DatasourceTypeDetail means no schema is
                        ' prepared for the output.
                        If Not sDataType = String.Empty Then

                            Dim pInputParam As IGPParameter = paramvalues.Element(0)
                            Dim pInputValue As IGPValue = pGPUtilities.UnpackGPValue(pInputParam)
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pInputValue)
                            ' Exit For ends validation of all remaining parameters, and the
                            ' messages gathered so far are still returned.
                            If pDETable Is Nothing Then Exit For

                            Dim pFeatureClass As IDEFeatureClass
                            Dim pFields As IFieldsEdit
                            Dim pClone As IClone


                            pFeatureClass = pDETable

                            pFields = pDETable.Fields
                            pClone = pFields
                            ' The input fields are cloned so that conversion and the added ET_ID
                            ' field change a copy rather than the input's Fields object.
                            Dim pNewFields As IFieldsEdit = pClone.Clone

                            Dim NewFields As IFields = Nothing

                            ' Shapefile output goes through the DBF conversion, PGDB and FGDB go
                            ' through the geodatabase conversion, and any other type is rejected.
                            If sDataType = "Shapefile" Then
                                NewFields = UsedInGP.ET_ConvertToDbfFields2(CType(pNewFields, IFields), Nothing)
                            ElseIf sDataType = "PGDB" Or sDataType = "FGDB" Then
                                Dim bType As Boolean = True
                                ' If the existence check reports a match but leaves bType False,
                                ' the chosen name is rejected and validation stops.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sOutput, bType) Then
                                    If Not bType Then
                                        pMessages.ReplaceError(i, 2, pInputParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                NewFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pNewFields, IFields))
                            Else
                                pMessages.ReplaceError(i, 2, pInputParameter.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' When the converter returns Nothing, the unconverted clone is kept as
                            ' the output schema.
                            If Not NewFields Is Nothing Then
                                pNewFields = NewFields
                            End If

                            ' ET_ID is added only if absent, so repeated validations or inputs
                            ' that already carry it do not get a second field.
                            Dim Idx As Long = pNewFields.FindField("ET_ID")
                            If Idx = -1 Then
                                Dim pFieldEdit As IFieldEdit = New Field
                                pFieldEdit.Name = "ET_ID"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pNewFields.AddField(pFieldEdit)
                            End If

                            ' The output value is cloned, given the input's shape type and the new
                            ' fields, then packed back into the output parameter so the tool
                            ' dialog sees the prepared schema.
                            pClone = pGPValue
                            Dim pOutputVal As IGPValue = pClone.Clone
                            Dim pOutputfc As IDEFeatureClass = pOutputVal
                            pOutputfc.ShapeType = pFeatureClass.ShapeType

                            pDETable = pOutputfc
                            pDETable.Fields = pNewFields
                            pOutputVal = pDETable

                            pGPUtilities.PackGPValue(pOutputVal, pOutputParameter)

                        End If

                    End If
                End If
            Next

            Return pMessages

        Catch
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    ''' <summary>
    ''' Resolves the three parameter values in index order, settles any existing output, then
    ''' delegates the work to LORBEVAN_RunFunction with a command line.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputFClass As IFeatureClass = Nothing
        Dim pOutputFClass As IFeatureClass = Nothing
        Dim pInputParam As IGPParameter

        Try
            Me.pArray = paramvalues
            pInputParam = pArray.Element(0)
            Me.pGPValue = pInputParam.Value
            ' Values can arrive as variables, so they are unpacked before being decoded or read as
            ' text.
            If TypeOf Me.pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFClass, Nothing)


            pInputParam = pArray.Element(1)
            Me.pGPValue = pInputParam.Value
            If TypeOf Me.pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim sOutput As String = pGPValue.GetAsText
            Dim pOutputValue As IGPValue = pGPValue

            pInputParam = pArray.Element(2)
            Me.pGPValue = pInputParam.Value
            If TypeOf Me.pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The reference class stays Nothing when the optional parameter was left empty.
            If Not pGPValue.IsEmpty Then
                pGPUtilities.DecodeFeatureLayer(pGPValue, pOutputFClass, Nothing)
            End If

            Dim pGPEnvMgr As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only if the environment allows overwriting; otherwise
            ' the tool ends with an error before anything runs.
            If pGPUtilities.Exists(pOutputValue) Then
                If pGPEnvMgr.OverwriteOutput Then
                    message.AddWarning(sOutput & " exists. It will be overwritten")
                    pGPUtilities.Delete(pOutputValue)
                Else
                    message.AddError(2, sOutput & " exists. If you want to " & _
                                    "overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            ' The line has the form tool, input, output, reference, each path quoted; for input X,
            ' output Y and reference Z it becomes RemoveDuplicates "X" "Y" "Z", so the output
            ' comes before the reference.
            Dim sTail As String = "Check log file for details."
            Dim sTool As String = "RemoveDuplicates"
            Dim sInput As String = """" & UsedInGP.ET_GetDatasetPath(pInputFClass) & """"
            Dim sRefDS As String = """" & UsedInGP.ET_GetDatasetPath(pOutputFClass) & """"
            Dim sOutputDS As String = """" & sOutput & """"

            Dim sCommandLine As String = sTool & " " & sInput & " " & sOutputDS & " " & sRefDS
            ' Only a Boolean result is returned, so failure details are reported as pointing to
            ' the log file rather than shown directly.
            Dim bSuccess As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCommandLine)
            If Not bSuccess Then
                message.AddError(2, "Error occured in " & sTool & sTail)
                Exit Sub
            End If


        Catch
            ' Any exception during execution becomes a single error message carrying
            ' Err.Description.
            message.AddError(2, "Batch Erase error: " & Err.Description)

        End Try
    End Sub

End Class
