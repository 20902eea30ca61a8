''' <summary>
''' Geoprocessing tool that checks its seven parameters and then hands them, as one space-separated
''' command string, to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, which builds the grid.
''' </summary>
Public Class LORBEVANPointGridExtents
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Scratch slot for the value currently being read; Validate and Execute both overwrite it for
    ''' each parameter, so it carries nothing from one call to the next.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Parameter definitions that Validate passes to InternalValidate. Validate builds them from
    ''' ParameterInfo the first time it finds the field empty, and Execute overwrites the field with
    ''' the runtime parameter values it receives.
    ''' </summary>
    Private pArray As ESRI.ArcGIS.esriSystem.IArray
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
    ''' <summary>
    ''' Reports whether the tool may run in a background process. The setter discards the value it
    ''' is given, so the answer always comes from ETCommon.ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Read on every access, so a change to ETCommon.ET_AllowBackground takes effect
            ' without re-creating the tool.
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Point Grid Extents"
        End Get
    End Property

    ''' <summary>
    ''' Builds the tool's name object through LORBEVANUtils.CreateFunctionNames, which receives the
    ''' index 63 for this tool.
    ''' </summary>
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim n As Integer = 63
            Return LORBEVANUtils.CreateFunctionNames(n)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Topic number inside the help file returned by HelpFile.
            Return 1095
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The compiled help file is looked up in the folder the running assembly was loaded
            ' from, not in the current working directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPointGridExtents.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPointGridExtents"
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the tool with the standard geoprocessing dialog built from
    ''' ParameterInfo.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter, so the framework's default symbology
    ''' applies.
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Always reports the tool as licensed, so it is never disabled for licensing reasons.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Defines the seven parameters. Their positions are load-bearing: Validate and Execute read
    ''' them only by index (0 output, 1 grid type, 2 column width, 3 row height, 4 reference-extent
    ''' flag, 5 reference layer, 6 extent), so inserting or reordering one would shift every lookup
    ''' in both methods.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim pParameterArray As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array()

                'Create param 0
                Dim pParamFC As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' Output is a feature class data element. Validate later fixes its shape type and
                ' fields so the tool reports a point schema before it runs.
                pParamFC.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                pParamFC.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                pParamFC.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                pParamFC.DisplayName = "Output Feature Class"
                pParamFC.Enabled = True
                pParamFC.Name = "out_feature_class"
                pParamFC.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParamFC)

                'Create param 1
                pParamFC = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pParamFC.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringType()
                pParamFC.Value = New ESRI.ArcGIS.Geoprocessing.GPString()
                pParamFC.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Grid type"
                pParamFC.Enabled = True
                pParamFC.Name = "grid_type"
                pParamFC.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                ' The coded value domain limits the dialog to these three strings. Execute still
                ' checks the text against the same three names and falls back to Square for
                ' anything else.
                Dim pDomainSquare As ESRI.ArcGIS.Geodatabase.IGPCodedValueDomain = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass()
                pDomainSquare.AddStringCode("Rectangle", "Rectangle")
                pDomainSquare.AddStringCode("Square", "Square")
                pDomainSquare.AddStringCode("Triangle", "Triangle")

                pParamFC.Domain = CType(pDomainSquare, ESRI.ArcGIS.Geodatabase.IGPDomain)
                pParameterArray.Add(pParamFC)

                'Create param 2
                pParamFC = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                ' Column width must be supplied. Validate rejects negative values, but zero
                ' passes.
                pParamFC.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType()
                pParamFC.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble()
                pParamFC.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Column Width"
                pParamFC.Enabled = True
                pParamFC.Name = "column_width"
                pParamFC.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParamFC)

                'Create param 3
                pParamFC = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pParamFC.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType()
                pParamFC.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble()
                pParamFC.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Row Height"
                pParamFC.Enabled = True
                pParamFC.Name = "row_height"
                ' Optional: when it is left empty, Execute uses the column width as the row
                ' height, giving square cells.
                pParamFC.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParamFC)

                'Create param 4
                pParamFC = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pParamFC.DataType = New ESRI.ArcGIS.Geoprocessing.GPBooleanType()
                pParamFC.Value = New ESRI.ArcGIS.Geoprocessing.GPBoolean()
                pParamFC.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Extents from Reference Layer"
                pParamFC.Enabled = True
                pParamFC.Name = "extents_from_ref"
                ' When checked and a reference layer exists, Validate copies that layer's extent
                ' into the Extent parameter.
                pParamFC.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParamFC)

                'Create param 5
                pParamFC = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pParamFC.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType()
                pParamFC.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer()
                pParamFC.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Reference Dataset"
                pParamFC.Enabled = True
                pParamFC.Name = "Reference_Dataset"
                ' Optional. Execute only decodes it into a feature class when a value is present,
                ' and it is only used to fill in the extent and the dataset path.
                pParamFC.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParamFC)

                'Create param 6
                pParamFC = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pParamFC.DataType = New ESRI.ArcGIS.Geoprocessing.GPEnvelopeType()
                pParamFC.Value = New ESRI.ArcGIS.Geoprocessing.GPEnvelope()
                pParamFC.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Extent"
                pParamFC.Enabled = True
                pParamFC.Name = "Extent"
                ' Required, even though it can be filled automatically from the reference layer.
                pParamFC.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParamFC)

                Return pParameterArray
            Catch
                ' Any failure while building the definitions yields Nothing instead of a partial
                ' array.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Replaced by the result of InternalValidate. The fresh instance only matters if an
        ' exception is thrown before that call, when it collects the error message.
        Dim pMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
        Try
            If (pArray Is Nothing) Then
                ' Definitions are built once and then reused on later validation passes.
                pArray = IGPFunction_ParameterInfo
            End If
            ' Runs the framework's standard checks first. The returned messages line up by index
            ' with the parameters, which is what lets the loop below replace the message for
            ' parameter i directly.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i As Integer = 0 To pArray.Count - 1
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = pArray.Element(i)
                Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameter)
                Dim msg As ESRI.ArcGIS.Geodatabase.IGPMessage = pMessages.GetMessage(i)
                ' Empty parameters get no custom checks and keep whatever message InternalValidate
                ' produced.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        Dim strPath As String = pGPValue.GetAsText
                        ' Paths holding % are run through ET_Utils.ET_DecodeVars before the data
                        ' source is inspected.
                        If strPath.Contains("%") Then
                            strPath = ET_Utils.ET_DecodeVars(strPath)
                        End If
                        Dim strResult As String = UsedInGP.ET_DatasourceTypeDetail(strPath)
                        ' The output schema is only described when
                        ' UsedInGP.ET_DatasourceTypeDetail returns a non-empty result for the
                        ' path.
                        If strResult <> String.Empty Then
                            'Test if there is a Shape field, Else create it.
                            Dim pFields As ESRI.ArcGIS.Geodatabase.IFields = New ESRI.ArcGIS.Geodatabase.FieldsClass()
                            Dim fieldPos As Long
                            fieldPos = pFields.FindField("Shape")
                            If fieldPos = -1 Then
                                Dim pField As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass()
                                pField.Name = "Shape"
                                pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry
                                CType(pFields, ESRI.ArcGIS.Geodatabase.IFieldsEdit).AddField(pField)
                            End If
                            'Test if there is an ET_ID field, Else create it.
                            fieldPos = pFields.FindField("ET_ID")
                            If fieldPos = -1 Then
                                Dim pField As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass()
                                pField.Name = "ET_ID"
                                pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                                CType(pFields, ESRI.ArcGIS.Geodatabase.IFieldsEdit).AddField(pField)
                            End If
                            'Test if there is an ET_Index field, Else create it.
                            fieldPos = pFields.FindField("ET_Index")
                            If fieldPos = -1 Then
                                Dim pField As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass()
                                pField.Name = "ET_Index"
                                pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                CType(pFields, ESRI.ArcGIS.Geodatabase.IFieldsEdit).AddField(pField)
                            End If
                            ' Works on a clone of the output value, then packs the edited copy
                            ' back into the parameter, so the dialog shows a point feature class
                            ' with these fields.
                            Dim dupValue As ESRI.ArcGIS.Geodatabase.IGPValue = CType(pGPValue, ESRI.ArcGIS.esriSystem.IClone).Clone()
                            Dim pDEFC As ESRI.ArcGIS.Geodatabase.IDEFeatureClass = CType(dupValue, ESRI.ArcGIS.Geodatabase.IDEFeatureClass)
                            pDEFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                            Dim pDETbl As ESRI.ArcGIS.Geodatabase.IDETable = CType(pDEFC, ESRI.ArcGIS.Geodatabase.IDETable)
                            pDETbl.Fields = pFields
                            dupValue = pDETbl
                            pGPUtilities.PackGPValue(dupValue, pGPParameter)
                        End If
                    ElseIf i = 1 Then
                    ElseIf i = 2 Then
                        ' Only negative widths are rejected: for example -5 gets error code 2 with
                        ' the parameter's display name, while 0 and 12.5 pass. The text is parsed
                        ' with CDbl, so it follows the current culture's number format.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pMessages.ReplaceError(i, 2, pParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 3 Then
                        ' Same rule as the column width. An empty row height never reaches this
                        ' check because empty values are skipped above.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pMessages.ReplaceError(i, 2, pParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 4 Then
                    ElseIf i = 5 Then
                        ' The extent is only copied from the reference layer when the layer
                        ' actually exists. The checkbox at index 4 and the Extent at index 6 are
                        ' fetched by fixed position.
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pExtentParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(6)
                            Dim pExtParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(4)
                            Dim pGPVal As ESRI.ArcGIS.Geodatabase.IGPValue = pGPUtilities.UnpackGPValue(pExtParam)
                            Dim pBoolean As ESRI.ArcGIS.Geoprocessing.IGPBoolean = CType(pGPVal, ESRI.ArcGIS.Geoprocessing.IGPBoolean)
                            Dim pChecked As Boolean = pBoolean.Value
                            Dim bFromRef As Boolean = False
                            If pChecked = True Then
                                bFromRef = True
                            End If
                            If bFromRef Then
                                Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
                                Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing
                                ' DecodeFeatureLayer returns the layer's feature class through
                                ' pFC. The query filter is received but not used.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pFC, pQueryFilter)
                                Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset = CType(pFC, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                                Dim pEnvelope As ESRI.ArcGIS.Geoprocessing.IGPEnvelope = New ESRI.ArcGIS.Geoprocessing.GPEnvelopeClass()
                                ' The whole dataset extent is used, regardless of any selection or
                                ' definition query on the layer.
                                pEnvelope.Extent = pGeoDataset.Extent
                                Dim pOutVal As ESRI.ArcGIS.Geodatabase.IGPValue = CType(pEnvelope, ESRI.ArcGIS.Geodatabase.IGPValue)
                                ' Writes the extent into the Extent parameter, overwriting
                                ' anything the user typed there, on every validation pass while
                                ' the box stays checked.
                                pGPUtilities.PackGPValue(pOutVal, pExtentParam)
                                ' Validation runs again after parameter 6 changes, so its message
                                ' reflects the new extent. Only the message for parameter 6 is replaced.
                                Dim pNewMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                                pMessages.Replace(6, pNewMessages.GetMessage(6))
                            End If
                        End If
                    ElseIf i = 6 Then
                    End If
                End If
            Next
            Return pMessages
        Catch ex As Exception
            ' Any exception becomes an error message with code 2, carrying the VB Err description,
            ' instead of propagating to the framework.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' From here on the field holds the runtime values, and each step below reads them by
            ' the same fixed indices as ParameterInfo.
            pArray = paramvalues
            Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = pArray.Element(0)
            pGPValue = pGPParam.Value
            ' Values bound through variables, as in ModelBuilder, are wrapped; unpacking gives the
            ' underlying value before it is read as text. The same step repeats for each parameter
            ' below.
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sOut As String = pGPValue.GetAsText
            Dim pGPSettings As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when the geoprocessing OverwriteOutput setting is
            ' on. Otherwise the tool reports error code 2 and returns before building or running
            ' the command.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput = True Then
                    message.AddWarning(sOut & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOut & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            'Grid type
            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sGridType As String = pGPValue.GetAsText
            ' Any text other than the three exact, case-sensitive names becomes Square; for
            ' example "square" in lower case falls back to Square.
            If (sGridType = "Square" Or sGridType = "Rectangle" Or sGridType = "Triangle") Then
                'OK
            Else
                sGridType = "Square"
            End If

            'Column Width
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim dXDim As Double = CDbl(pGPValue.GetAsText)


            'Row Height
            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Row height defaults to the column width: a width of 100 with an empty row height
            ' sends 100 100 in the command.
            Dim dYDim As Double = dXDim
            If Not pGPValue.IsEmpty Then
                dYDim = CDbl(pGPValue.GetAsText)
            End If

            'Extents from Reference Layer
            pGPParam = pArray.Element(4)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The value is assigned straight to IGPBoolean, so parameter 4 must hold a Boolean
            ' value at this point.
            Dim pExtFromRef As ESRI.ArcGIS.Geoprocessing.IGPBoolean = pGPValue
            Dim bExtFromRef As Boolean = pExtFromRef.Value

            'Reference Dataset
            pGPParam = pArray.Element(5)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
            ' pFC stays Nothing when no reference layer is given, and the dataset path slot in the
            ' command is then left empty.
            If Not pGPValue.IsEmpty Then
                Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing
                pGPUtilities.DecodeFeatureLayer(pGPValue, pFC, pQueryFilter)
            End If

            'Extent 
            pGPParam = pArray.Element(6)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If


            Dim pEnvStor As ESRI.ArcGIS.Geometry.IEnvelope = Nothing
            Dim dXMin As Double = 0
            Dim dYMin As Double = 0
            Dim dXMax As Double = 0
            Dim dYMax As Double = 0
            ' With no extent set, all four bounds stay 0 and are sent as 0 0 0 0.
            If Not pGPValue.IsEmpty Then
                Dim pEnvVal As ESRI.ArcGIS.Geoprocessing.IGPEnvelope = pGPValue
                pEnvStor = pEnvVal.Extent
                dXMin = pEnvStor.LowerLeft.X
                dYMin = pEnvStor.LowerLeft.Y
                dXMax = pEnvStor.UpperRight.X
                dYMax = pEnvStor.UpperRight.Y
            End If
            Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing

            Dim sM As String = "Check log file for details."
            Dim sMod As String = "PointGridExtent"
            Dim sFC As String = ""
            ' The reference dataset path is wrapped in double quotes so it stays one token even if
            ' it contains spaces.
            If Not pFC Is Nothing Then
                sFC = Chr(34) & UsedInGP.ET_GetDatasetPath(pFC) & Chr(34)
            End If
            ' The output path is quoted for the same reason.
            Dim sTemplate As String = Chr(34) & sOut & Chr(34)

            ' Tokens are joined by single spaces in a fixed order: mode, output, grid type, width,
            ' height, flag, reference path, xmin, ymin, xmax, ymax. For example: PointGridExtent
            ' "out.shp" Square 100 100 True "ref.shp" 0 0 1000 500. CStr writes the Boolean as
            ' True or False and formats numbers with the current culture.
            Dim sCMD As String = sMod & " " & sTemplate & " " & sGridType & " " & CStr(dXDim) & " " & CStr(dYDim) _
                     & " " & CStr(bExtFromRef) & " " & sFC & " " & CStr(dXMin) & " " & CStr(dYMin) & " " & CStr(dXMax) & " " & CStr(dYMax)
            ' The grid itself is produced by LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. A False
            ' result is turned into an error message instead of an exception.
            Dim bReturn As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCMD)
            If Not bReturn Then
                message.AddError(2, "Error occured in " & sMod & sM)
            End If
        Catch ex As Exception
            ' Exceptions are reported as a geoprocessing error with code 2, not rethrown, so the
            ' framework sees a failed run with this message.
            message.AddError(2, "Point Grid Extents error: " & Err.Description)
        End Try
    End Sub

End Class
