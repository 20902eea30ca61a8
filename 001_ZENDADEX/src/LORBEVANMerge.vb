' Merges two feature layers into a new output feature class by building a quoted command string
' and passing it to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. ParameterInfo defines three
' parameters in a fixed order: base layer, merge layer, output feature class. Validate and Execute
' both address them by index 0, 1 and 2. Validate compares shape type and geographic coordinate
' system of the two inputs, and derives the output's schema from the base dataset. Execute decodes
' the same parameters and applies the overwrite setting before running the command. The fields
' pArray and pGPValue are shared by both methods, so their contents depend on which method ran
' last.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Public Class LORBEVANMerge
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Scratch slot reused for whichever parameter is being handled, so after any call it holds the
    ''' last parameter touched.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate uses this as the parameter definitions passed to InternalValidate, but Execute
    ''' overwrites it with the runtime values, so a later Validate works against those instead.
    ''' </summary>
    Private pArray As IArray
    Dim pGPUtilities As GPUtilities = New GPUtilitiesClass
    ''' <summary>
    ''' The getter always defers to ETCommon.ET_AllowBackground, and any assigned value is
    ''' discarded.
    ''' </summary>
    Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get 'Return True for it to run in the background
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
            '<> Do not remove the set part. Does not work if you remove the Set portion
        End Set
    End Property

    ''' <summary>
    ''' Reads parameters 0 and 1 as feature classes and parameter 2 as output path text, unpacking
    ''' each one first when it arrives as a geoprocessing variable. A failed command is reported as
    ''' an error message rather than thrown.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pFeatClass1 As IFeatureClass = Nothing
        Dim pFeatClass2 As IFeatureClass = Nothing
        Try
            pArray = paramvalues
            Dim pGPParam As IGPParameter = pArray.Element(0)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' DecodeFeatureLayer fills pFeatClass1 by reference, which supplies the dataset path
            ' for the command below.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatClass1, Nothing)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatClass2, Nothing)

            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Output text is captured before the existence check because it is used both in
            ' messages and in the command string.
            Dim pOutput As String = pGPValue.GetAsText

            ' The environment manager is cast to IGeoProcessorSettings only to read the
            ' OverwriteOutput option.
            Dim pGPProcSet As IGeoProcessorSettings = envMgr

            ' With overwrite on, the existing output is deleted before the command runs. Otherwise
            ' an error is added and the method returns without running anything.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPProcSet.OverwriteOutput = True Then
                    message.AddWarning(pOutput & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutput & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If


            Dim tool_name As String = "MergeLayers"
            Dim mergeStr As String = ""
            Dim outStr As String = ""
            Dim str_to_return As String = ""
            ' Each path is wrapped in double quotes so that a path containing spaces stays one
            ' token in the space-separated command.
            mergeStr = """" & UsedInGP.ET_GetDatasetPath(pFeatClass1) & """"
            ' Despite its name, outStr holds the merge dataset path. The output path is the third
            ' quoted token.
            outStr = """" & UsedInGP.ET_GetDatasetPath(pFeatClass2) & """"


            str_to_return = """" & pOutput & """"


            ' For example, tool "MergeLayers" with base.shp, m.shp and out.shp gives: MergeLayers
            ' "base.shp" "m.shp" "out.shp".
            Dim comandStr As String = tool_name & " " & mergeStr & " " & outStr & " " & str_to_return
            Dim blnResult As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(comandStr)
            If blnResult = False Then
                message.AddError(2, "Error occured in " & tool_name & "Check log file for details.")
            End If
        Catch ex As Exception
            ' Any exception becomes an error of code 2 built from Err.Description, and the tool
            ' returns without raising.
            message.AddError(2, "Erase error: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fresh array on every call, and returns Nothing if any step throws. The order of the
    ''' Add calls fixes the indices that Execute and Validate rely on.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pArray As IArray = New Array
                Dim pParam As IGPParameterEdit

                'base_dataset
                pParam = New GPParameter
                ' Both inputs are feature-layer parameters whose starting value is an empty
                ' GPFeatureLayer.
                pParam.DataType = New GPFeatureLayerType
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Base Dataset"
                pParam.Name = "base_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)

                'merge_dataset
                pParam = New GPParameter
                pParam.DataType = New GPFeatureLayerType
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Merge dataset"
                pParam.Enabled = True
                pParam.Name = "merge_dataset"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)

                'out_feature_class
                pParam = New GPParameter
                ' Declaring the output as a DEFeatureClass lets Validate set its shape type and
                ' fields on a clone of this value.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)

                Return pArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' InternalValidate produces one message per parameter. The loop then customizes the message at
    ''' each index with ReplaceError, and parameters with empty values are skipped.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pFeatClass1 As IFeatureClass = Nothing
        Dim pFeatClass2 As IFeatureClass = Nothing
        Dim pMessages As IGPMessages = New GPMessages
        Try
            If pArray Is Nothing Then
                pArray = Me.ParameterInfo
            End If
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1
                Dim pGPParam As IGPParameter = pArray.Element(i)
                Dim pTmpParam As IGPParameter = paramvalues.Element(i)
                ' Every parameter is unpacked here, whether or not it is a variable.
                pGPValue = pGPUtilities.UnpackGPValue(pTmpParam)
                Dim pMsg As IGPMessage = pMessages.GetMessage(i)
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pathStr As String = pGPValue.GetAsText
                            If pathStr.Contains("%") Then pathStr = ET_Utils.ET_DecodeVars(pathStr)
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatClass1, Nothing)
                        End If
                    ElseIf i = 1 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pathStr As String = pGPValue.GetAsText
                            If pathStr.Contains("%") Then pathStr = ET_Utils.ET_DecodeVars(pathStr)
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatClass2, Nothing)
                            ' pFeatClass1 is declared outside the loop, so it carries over from
                            ' iteration 0. Both comparisons run only when the base layer was
                            ' decoded there.
                            If Not pFeatClass1 Is Nothing Then
                                Dim baseShape As String = ETCommon.ET_GetShapeType(pFeatClass1)
                                Dim mergeShape As String = ETCommon.ET_GetShapeType(pFeatClass2)
                                ' Shape types are compared as the strings returned by
                                ' ET_GetShapeType.
                                If mergeShape <> baseShape Then
                                    pMessages.ReplaceError(i, 2, "Base and Merge datasets must have the same Shape Type.")
                                End If
                                Dim pDset As IGeoDataset
                                ' Both feature classes are cast to IGeoDataset to reach their
                                ' spatial references.
                                pDset = pFeatClass1
                                Dim pSpb As ISpatialReference = pDset.SpatialReference
                                pDset = pFeatClass2
                                Dim pSpm As ISpatialReference = pDset.SpatialReference
                                ' Both checks write to message index i, so when shape and
                                ' coordinate system both differ, this later message replaces the
                                ' shape message.
                                If Not ETCommon.ET_CompareGCS(pSpb, pSpm) Then
                                    pMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                End If
                            End If
                        End If
                    ElseIf i = 2 Then
                        Dim pathStr As String = pGPValue.GetAsText
                        If pathStr.Contains("%") Then pathStr = ET_Utils.ET_DecodeVars(pathStr)
                        ' The output path is classified by ET_DatasourceTypeDetail. When no type
                        ' comes back, the output schema is left as it is.
                        Dim wrType As String = UsedInGP.ET_DatasourceTypeDetail(pathStr)
                        If wrType <> String.Empty Then
                            Dim pGPFirstParam As IGPParameter = paramvalues.Element(0)
                            Dim pGPFirstValue As IGPValue = pGPUtilities.UnpackGPValue(pGPFirstParam)
                            ' The output schema is taken from the base dataset. If that cannot be
                            ' decoded as a table, the loop ends and the output keeps its current
                            ' schema.
                            Dim pDeTab As IDETable = pGPUtilities.DecodeDETable(pGPFirstValue)
                            If pDeTab Is Nothing Then
                                Exit For
                            End If
                            Dim pDeFlClass1 As IDEFeatureClass = pDeTab
                            Dim pFields1 As IFieldsEdit = pDeTab.Fields
                            Dim pClone1 As IClone = pFields1
                            ' The fields are cloned so that the edits below do not alter the base
                            ' parameter's own schema.
                            Dim pCloneFields As IFieldsEdit = pClone1.Clone
                            Dim dbfFields As IFields = Nothing
                            ' Shapefile output gets dBASE-style fields, PGDB and FGDB output get
                            ' geodatabase fields, and any other workspace type is rejected with an
                            ' error.
                            If wrType = "Shapefile" Then
                                dbfFields = UsedInGP.ET_ConvertToDbfFields2(pCloneFields, Nothing)
                            ElseIf wrType = "PGDB" Or wrType = "FGDB" Then
                                Dim blnExists As Boolean = True
                                ' The name is rejected only when the lookup succeeds and reports
                                ' blnExists as False.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pathStr, blnExists) Then
                                    If blnExists = False Then
                                        pMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                dbfFields = UsedInGP.ET_ConvertToPGDBFields2(pCloneFields)
                            Else
                                pMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            ' The converted fields replace the clone only when a conversion
                            ' returned something.
                            If Not dbfFields Is Nothing Then
                                'for pgdb the FID may create problem 
                                pCloneFields = dbfFields
                            End If
                            ' FindField returns -1 when the field is absent. In that case an
                            ' integer field named Id is added, so every output schema carries one.
                            Dim intPos As Long = pCloneFields.FindField("Id")
                            If intPos = -1 Then
                                Dim pId As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pId.Name = "Id"
                                pId.Type = esriFieldType.esriFieldTypeInteger
                                pCloneFields.AddField(pId)
                            End If
                            ' The output value is cloned, given the base shape type and the
                            ' prepared fields, then packed back into the parameter so the output
                            ' schema is visible to the dialog.
                            pClone1 = pGPValue
                            Dim pGPValueClone As IGPValue = pClone1.Clone
                            Dim pTableCls As IDEFeatureClass = pGPValueClone
                            pTableCls.ShapeType = pDeFlClass1.ShapeType
                            Dim pDeTableClone As IDETable = pTableCls
                            pDeTableClone.Fields = pCloneFields
                            pGPValueClone = pDeTableClone
                            pGPUtilities.PackGPValue(pGPValueClone, pTmpParam)
                        End If
                    End If
                End If
            Next
            Return pMessages
        Catch
            ' An exception appends this error to whatever messages were gathered so far, and those
            ' messages are still returned.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    Private ReadOnly Property DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Merge"
        End Get
    End Property

    Private ReadOnly Property FullName As IName Implements IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(39), IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            Return 1086 'this can be also ArcGIS help system
        End Get
    End Property

    Private ReadOnly Property HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is expected in the application's own directory.
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANMerge.xml"
        End Get
    End Property

    Private ReadOnly Property Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANMerge"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog is supplied, so the default geoprocessing dialog is used.
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is provided for any parameter.
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed unconditionally.
        Return True
    End Function
End Class
