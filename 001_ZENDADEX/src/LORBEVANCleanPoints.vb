' Runs a point-cleaning geoprocessing tool that takes a point feature layer, a required output
' feature class and an optional duplicates feature class. ParameterInfo defines the three
' parameters by position, and both Validate and Execute index them as 0, 1 and 2, so that order
' must stay fixed. Validate gives each output a schema: the main output gets the input's fields,
' converted for its workspace type, and the input's shape type, while the duplicates output is set
' to points. Execute resolves the paths, applies the OverwriteOutput setting, then passes a quoted
' command line to LORBEVAN_RunFunction. The fields pArray and pGPValue are shared by these steps.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem

Public Class LORBEVANCleanPoints : Implements IGPFunction, IGPToolBackground

#Region "Class level variables"
    ''' <summary>
    ''' Scratch holder for the value currently being checked or decoded; Validate and Execute both
    ''' overwrite it on every step, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate uses this as the parameter template and builds it only when it is Nothing. Execute
    ''' replaces it with the runtime values, so a later Validate on the same instance reads those
    ''' values as its template.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities
#End Region

#Region "Class defaults"
    Public Sub New()
        MyBase.New()
        ' One GPUtilities instance is created per tool object and reused for unpacking, decoding,
        ' packing, existence checks and deletes.
        pGPUtilities = New GPUtilities
    End Sub
#End Region

#Region "Class implementation of IGPFunction"
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter ignores its value, so background support depends only on
            ' ET_AllowBackground.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Clean Points"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Return CType(CreateFunctionNames(135), _
                         IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1013
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up beside the running assembly, not in the current working
            ' directory.
            Return My.Application.Info.DirectoryPath + "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANCleanPoints.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANCleanPoints"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the geoprocessing framework to use its standard tool
            ' dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself as licensed in every case, with no license check.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            ' A new array is built on each read, so callers get fresh parameter objects rather
            ' than a shared instance.
            Try
                Dim pParamArray As IArray
                pParamArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit
                Dim pFeatClassDomain As IGPFeatureClassDomain

                pParam = New GPParameter
                pFeatClassDomain = New GPFeatureClassDomain
                ' The domain accepts only point geometry, so the dialog rejects line or polygon
                ' layers for the input.
                pFeatClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFeatClassDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                pParamArray.Add(pParam)


                pParam = New GPParameter


                pParam.DataType = New DEFeatureClassType
                ' An empty DEFeatureClass is the placeholder whose shape type and fields Validate
                ' fills in later.
                pParam.Value = New DEFeatureClass

                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                pParam = New GPParameter


                pParam.DataType = New DEFeatureClassType

                pParam.Value = New DEFeatureClass

                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Duplicates Feature Class"
                pParam.Enabled = True
                pParam.Name = "duplicates_feature_class"
                ' Only this output is optional, so its value can be empty at run time.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                pParamArray.Add(pParam)



                Return pParamArray

            Catch
                ' Any failure while building the parameters returns Nothing instead of a partial
                ' array.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages = New GPMessages
        Dim pInFeatureClass As IFeatureClass = Nothing
        Try
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo

            ' InternalValidate yields one message per parameter, in parameter order. The loop
            ' below reads and may replace those messages by the same index.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pGPTempParameter As IGPParameter
            Dim pParameter As IGPParameter

            ' The loop count comes from the template, but paramvalues is indexed with the same i,
            ' so both arrays must hold the parameters in the same order.
            For i As Integer = 0 To pArray.Count - 1
                pGPTempParameter = pArray.Element(i)
                pParameter = paramvalues.Element(i)
                'Try to get the input dataset as unpacked
                pGPValue = pGPUtilities.UnpackGPValue(pParameter)
                pGPMessage = pGPMessages.GetMessage(i)
                ' Empty values are skipped, so an unset duplicates output gets no schema and no
                ' error here.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sIn As String = pGPValue.GetAsText
                            If sIn.Contains("%") Then
                                sIn = ET_DecodeVars(sIn)
                            End If
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFeatureClass, Nothing)
                        End If
                    ElseIf i = 1 Then 'out_feature_class
                        Dim OutFC As String = pGPValue.GetAsText
                        If OutFC.Contains("%") Then
                            OutFC = ET_DecodeVars(OutFC)
                        End If
                        ' Only "Shapefile", "PGDB" and "FGDB" lead to a schema. Any other
                        ' non-empty result is reported as unsupported, and an empty result skips
                        ' schema work for this output.
                        Dim ws As String = ET_DatasourceTypeDetail(OutFC)
                        If ws <> String.Empty Then
                            Dim pInputTable As IDETable
                            Dim pParam As IGPParameter = paramvalues.Element(0)

                            Dim pGPValInTable As IGPValue = pGPUtilities.UnpackGPValue(pParam)
                            pInputTable = pGPUtilities.DecodeDETable(pGPValInTable)
                            ' Exit Try leaves the whole loop, so any parameters after this one are
                            ' not processed, and the messages gathered so far are returned at the
                            ' end.
                            If pInputTable Is Nothing Then Exit Try
                            ' The input table is treated as a feature class here so its shape type
                            ' can be copied, which requires the input to be a feature class.
                            Dim idef As IDEFeatureClass = pInputTable
                            Dim pFlds As IFieldsEdit
                            pFlds = pInputTable.Fields
                            Dim pFldsClone As IClone
                            pFldsClone = pFlds
                            Dim pFldsCloneEd As IFieldsEdit
                            ' The fields are cloned so that converting them for the output does
                            ' not change the input's own field collection.
                            pFldsCloneEd = pFldsClone.Clone
                            Dim flds As IFields = Nothing
                            If ws = "Shapefile" Then
                                flds = ET_ConvertToDbfFields2(pFldsCloneEd, Nothing)
                            ElseIf ws = "PGDB" Or ws = "FGDB" Then
                                Dim overwrite As Boolean = True
                                ' overwrite starts as True. An existing target is rejected only
                                ' when overwrite is False after this call.
                                If ET_DoesPGDBFeatureClassExist(OutFC, overwrite) Then
                                    If overwrite = False Then
                                        ' ReplaceError swaps the message that InternalValidate
                                        ' gave this parameter, so the error appears beside the
                                        ' output name in the dialog.
                                        pGPMessages.ReplaceError(i, 2, pGPTempParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit Try
                                    End If
                                End If

                                flds = ET_ConvertToPGDBFields2(pFldsCloneEd)

                            Else
                                'Unsupported output workspace
                                pGPMessages.ReplaceError(i, 2, pGPTempParameter.DisplayName & " Unsupported output workspace")
                                Exit Try
                            End If
                            ' If a conversion returns Nothing, the unconverted clone of the input
                            ' fields is used instead.
                            If Not flds Is Nothing Then pFldsCloneEd = flds
                            Dim outDataset As IGPValue = pGPValue
                            Dim outDatasetClone As IClone = outDataset
                            ' The user's output value is cloned, and the copy is edited and packed
                            ' back into the parameter, so the original value object is not changed
                            ' in place.
                            Dim outDatasetCopy As IGPValue = outDatasetClone.Clone

                            Dim outDEFeatureClass As IDEFeatureClass = outDatasetCopy
                            ' The output takes the input's shape type; for the point-only input
                            ' domain, this is esriGeometryPoint.
                            outDEFeatureClass.ShapeType = idef.ShapeType
                            pInputTable = outDEFeatureClass

                            pInputTable.Fields = pFldsCloneEd

                            outDatasetCopy = pInputTable
                            pGPUtilities.PackGPValue(outDatasetCopy, pParameter)
                        End If

                    ElseIf i = 2 Then
                        Dim OutFC As String = pGPValue.GetAsText
                        If OutFC.Contains("%") Then
                            OutFC = ET_DecodeVars(OutFC)
                        End If
                        Dim WS As String = ET_DatasourceTypeDetail(OutFC)

                        Dim outDataset As IGPValue = pGPValue
                        Dim outDatasetClone As IClone = outDataset
                        Dim outDatasetCopy As IGPValue = outDatasetClone.Clone

                        Dim outDEFeatureClass As IDEFeatureClass = outDatasetCopy
                        ' The duplicates output is always typed as point, and, unlike the main
                        ' output, no fields are copied to it.
                        outDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint
                        outDatasetCopy = outDEFeatureClass
                        pGPUtilities.PackGPValue(outDatasetCopy, pParameter)
                    End If
                End If

            Next

            Return pGPMessages

        Catch
            ' Any exception becomes a single error that includes Err.Description, and the messages
            ' gathered before the failure are returned with it.
            pGPMessages.AddError(2, "EH " + Err.Description + " Validate")
            Return pGPMessages
        End Try

        Return pGPMessages
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Dim pInFeatureClass As IFeatureClass = Nothing
        Dim Passed As Boolean
        Try
            ' At run time pArray holds the actual values, so the indexes below refer to the same
            ' positions that ParameterInfo defined.
            pArray = paramvalues
            Dim pGPParameter As IGPParameter = pArray.Element(0)

            pGPValue = pGPParameter.Value
            ' Values bound to model variables are unwrapped so the text and existence checks see
            ' the real dataset.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If


            ' The decoded feature class is only used to get the input path for the command line.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFeatureClass, Nothing)

            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If


            Dim _out_fc As String = pGPValue.GetAsText

            'see if we can overwrite the output
            Dim pGeoProc As IGeoProcessorSettings
            ' The environment manager is cast to IGeoProcessorSettings so the user's
            ' OverwriteOutput option can be read.
            pGeoProc = envMgr
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoProc.OverwriteOutput = True Then
                    message.AddWarning(_out_fc & " exists. It will be overwritten")
                    ' An existing output is deleted before the external run. If overwriting is
                    ' off, the tool stops with an error and runs nothing.
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, _out_fc & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Try
                End If
            End If

            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim _out_dp_fc As String = pGPValue.GetAsText


            ' The duplicates output follows the same overwrite rule as the main output.
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoProc.OverwriteOutput = True Then
                    message.AddWarning(_out_dp_fc & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, _out_dp_fc & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Try
                End If
            End If

            If Len(Trim(_out_dp_fc)) = 0 Then
                Passed = False
            Else
                Passed = True
            End If

            Dim errtxt As String = "Check log file for details."

            Dim toolname As String = "CleanPoints"
            ' Each path is wrapped in double quotes so that paths containing spaces stay one
            ' argument. For example, input C:\a b\in.shp gives CleanPoints "C:\a b\in.shp" "out"
            ' "dups". An empty duplicates path becomes two adjacent quotes.
            Dim inFC As String = """" & ET_GetDatasetPath(pInFeatureClass) & """"
            Dim outFC As String = """" & _out_fc & """"
            Dim outDupsFC As String = """" & _out_dp_fc & """"

            'Call the tools
            Dim sCommand As String = toolname & " " & inFC
            sCommand = sCommand & " " & outFC & " " & outDupsFC


            ' Success depends only on the Boolean returned by LORBEVAN_RunFunction, which replaces
            ' the value set from the duplicates path above.
            Passed = LORBEVAN_RunFunction(sCommand)
            If Not Passed Then
                message.AddError(2, "Error occured in " & toolname & errtxt)
                Exit Try
            End If


            Exit Try


        Catch
            ' Any exception is reported as an error message with Err.Description, and Execute then
            ' returns normally instead of rethrowing.
            message.AddError(2, "Clean Polygon error: " & Err.Description)
        End Try

        Exit Sub
    End Sub

#End Region

End Class
