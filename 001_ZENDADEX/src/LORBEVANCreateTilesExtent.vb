' Defines a geoprocessing tool for ArcGIS that takes tile shape, size, orientation and an extent,
' and hands the actual tiling to an external routine as a single text command. ParameterInfo lists
' eight parameters in a fixed order, and both Validate and Execute read them only by that index
' position. Validate fills in the output schema as a polygon feature class with Shape, ET_ID and
' ET_Index fields. When the flag at index 5 is set, it also copies a reference layer's extent into
' the Extent parameter. Execute unpacks each value, replaces unrecognised choices with defaults,
' and passes the assembled string to LORBEVAN_RunFunction. Validate and Execute share the pArray,
' pGPValue and pGPUtilities fields.
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Public Class LORBEVANCreateTilesExtent
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for whichever parameter value is being read; Validate and Execute both
    ''' overwrite it on each step, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions after the first Validate, but Execute replaces it with the
    ''' runtime parameter values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance is reused for unpacking, packing, existence checks, deletion and
    ''' internal validation.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    Public Overloads Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Background execution is decided by the shared ET_AllowBackground helper; the setter
            ' ignores whatever value it is given.
            Return ET_AllowBackground()
        End Get
        Set
            'do nothing
        End Set
    End Property
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Tiles Extent"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The name object comes from the shared utility helper, keyed by the index passed
            ' here.
            Return LORBEVANUtils.CreateFunctionNames(121)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1040
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the folder the application runs from, so it must ship
            ' alongside the assembly.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANCreateTilesExtent.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' The tool name is identical to the class name and to the metadata file's base name.
            Return "LORBEVANCreateTilesExtent"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing makes the framework use its standard tool dialog.
            Return Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Licensing is not checked, so the tool is always reported as available.
        Return True
    End Function
    ''' <summary>
    ''' The order of Add calls defines the parameter indices 0 to 7 that Validate and Execute use.
    ''' Inserting or reordering a parameter shifts every later index in both methods. Any exception
    ''' while building the list makes the property return Nothing.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try

                Dim ipArray As IArray = New ArrayClass

                '0
                Dim param As IGPParameterEdit = New GPParameterClass
                ' The output starts as an empty feature-class value; Validate later attaches the
                ' polygon type and field schema to it.
                param.DataType = New DEFeatureClassType
                param.Value = New DEFeatureClass
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                param.DisplayName = "Output Feature Class"
                param.Enabled = True
                param.Name = "out_feature_class"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ipArray.Add(param)

                '1
                param = New GPParameterClass
                param.DataType = New GPStringType
                param.Value = New GPString
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Shape type"
                param.Enabled = True
                param.Name = "shape_type"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The coded domains restrict the dialog to these strings, but Execute still falls
                ' back to defaults if another value arrives, for example from a script.
                Dim domain As IGPCodedValueDomain = New GPCodedValueDomainClass
                domain.AddStringCode("Hexagon", "Hexagon")
                domain.AddStringCode("Square", "Square")
                domain.AddStringCode("Triangle", "Triangle")
                param.Domain = domain
                ipArray.Add(param)

                '2
                param = New GPParameterClass
                param.DataType = New GPStringType
                param.Value = New GPString
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Size represents"
                param.Enabled = True
                param.Name = "Size_represents"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim domain2 As IGPCodedValueDomain = New GPCodedValueDomainClass
                domain2.AddStringCode("RadiusIn", "RadiusIn")
                domain2.AddStringCode("RadiusOut", "RadiusOut")
                domain2.AddStringCode("Side", "Side")
                param.Domain = domain2
                ipArray.Add(param)

                '3
                param = New GPParameterClass
                ' Size is a double whose meaning depends on the Size represents choice at index 2.
                param.DataType = New GPDoubleType
                param.Value = New GPDouble
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Size"
                param.Enabled = True
                param.Name = "Size"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ipArray.Add(param)

                '4
                param = New GPParameterClass
                param.DataType = New GPStringType
                param.Value = New GPString
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Orientation"
                param.Enabled = True
                param.Name = "Orientation"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim domain3 As IGPCodedValueDomain = New GPCodedValueDomainClass
                domain3.AddStringCode("Flat", "Flat")
                domain3.AddStringCode("Pointy", "Pointy")
                param.Domain = domain3
                ipArray.Add(param)

                '5
                param = New GPParameterClass
                ' When this flag is true, Validate overwrites the Extent parameter with the extent
                ' of the reference dataset at index 6.
                param.DataType = New GPBooleanType
                param.Value = New GPBoolean
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Extents from Reference Layer"
                param.Enabled = True
                param.Name = "extents_from_ref"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ipArray.Add(param)

                '6
                param = New GPParameterClass
                param.DataType = New GPFeatureLayerType
                param.Value = New GPFeatureLayer
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Reference Dataset"
                param.Enabled = True
                param.Name = "Reference_Dataset"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ipArray.Add(param)

                '7
                param = New GPParameterClass
                ' Extent is required, but it may be filled automatically from the reference layer
                ' rather than typed in.
                param.DataType = New GPEnvelopeType
                param.Value = New GPEnvelope
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Extent"
                param.Enabled = True
                param.Name = "Extent"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ipArray.Add(param)

                Return ipArray

            Catch
                Return Nothing
            End Try
        End Get
    End Property
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim messages As IGPMessages = New GPMessagesClass
        Try


            ' Parameter definitions are built once and then reused on later Validate calls.
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            ' InternalValidate runs the standard checks of the values against the definitions; its
            ' messages are indexed by parameter position.
            messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1

                Dim param As IGPParameter = pArray.Element(i)
                Dim paramvar As IGPParameter = paramvalues.Element(i)
                ' Unpacking resolves a variable or model value to the concrete value underneath
                ' it.
                pGPValue = pGPUtilities.UnpackGPValue(paramvar)
                Dim message = messages.GetMessage(i)


                ' Empty parameters are skipped, so schema and extent updates only happen once the
                ' user has supplied a value.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then
                        Dim gpString As String = pGPValue.GetAsText()
                        ' A percent sign marks inline variables, which are expanded before the
                        ' path is classified.
                        If gpString.Contains("%") Then gpString = ET_Utils.ET_DecodeVars(gpString)
                        ' Only when this helper returns a non-empty workspace description is the
                        ' output schema written.
                        Dim workspaceType = ET_DatasourceTypeDetail(gpString)

                        If Not workspaceType = String.Empty Then
                            ' The fields collection starts empty here; each block adds one field:
                            ' a geometry Shape, an integer ET_ID and a double ET_Index.
                            Dim fields As IFieldsEdit = New Fields
                            Dim indFld As Long

                            indFld = fields.FindField("Shape")
                            If indFld = -1 Then
                                Dim fld As IFieldEdit = New Field
                                fld.Name_2 = "Shape"
                                fld.Type_2 = esriFieldType.esriFieldTypeGeometry
                                fields.AddField(fld)
                            End If

                            indFld = fields.FindField("ET_ID")
                            If indFld = -1 Then
                                Dim fld As IFieldEdit = New Field
                                fld.Name_2 = "ET_ID"
                                fld.Type_2 = esriFieldType.esriFieldTypeInteger
                                fields.AddField(fld)
                            End If

                            indFld = fields.FindField("ET_Index")
                            If indFld = -1 Then
                                Dim fld As IFieldEdit = New Field
                                fld.Name_2 = "ET_Index"
                                fld.Type_2 = esriFieldType.esriFieldTypeDouble
                                fields.AddField(fld)
                            End If

                            ' The schema is set on a clone of the output value, and that clone is
                            ' what gets packed back into the parameter.
                            Dim ipClone As IClone
                            ipClone = pGPValue
                            Dim ipNewValue As IGPValue = ipClone.Clone
                            Dim deFc As IDEFeatureClass = ipNewValue
                            ' The output is declared as a polygon feature class whatever shape
                            ' type was chosen.
                            deFc.ShapeType = esriGeometryType.esriGeometryPolygon
                            Dim dETable As IDETable
                            dETable = deFc
                            dETable.Fields = fields

                            ipNewValue = dETable
                            ' Packing writes the edited value back into the runtime parameter, so
                            ' the dialog and downstream tools see the declared schema.
                            pGPUtilities.PackGPValue(ipNewValue, paramvar)
                        End If
                    ElseIf i = 1 Then
                    ElseIf i = 2 Then
                    ElseIf i = 3 Then
                    ElseIf i = 4 Then
                    ElseIf i = 5 Then
                    ElseIf i = 6 Then
                        ' The reference layer must resolve to an existing dataset before its
                        ' extent is read.
                        If pGPUtilities.Exists(pGPValue) Then

                            ' The Extent parameter is fetched by its fixed index 7 so it can be
                            ' overwritten below.
                            Dim ipExtent As IGPParameter = paramvalues.Element(7)
                            ' check 5
                            Dim paramvar5 As IGPParameter = paramvalues.Element(5)
                            Dim gpValue As IGPValue = pGPUtilities.UnpackGPValue(paramvar5)
                            Dim value As IGPBoolean = gpValue
                            ' The flag is read directly from parameter 5 because this branch runs
                            ' while the loop is at index 6.
                            Dim boole As Boolean = value.Value

                            Dim refLayer As Boolean = False
                            If boole = True Then
                                refLayer = True
                            End If

                            If refLayer = True Then
                                Dim di_FeatureClass As IFeatureClass = Nothing
                                ' DecodeFeatureLayer extracts the feature class behind the layer
                                ' value into di_FeatureClass.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, di_FeatureClass, Nothing)

                                Dim ipGDS As IGeoDataset = di_FeatureClass

                                Dim ipEnv As IGPEnvelope = New GPEnvelopeClass
                                ' The feature class is read as an IGeoDataset so its full extent
                                ' can be wrapped as an envelope value.
                                ipEnv.Extent = ipGDS.Extent

                                Dim ipNewValue As IGPValue = ipEnv

                                pGPUtilities.PackGPValue(ipNewValue, ipExtent)

                                ' Validation is rerun so the messages reflect the newly filled
                                ' extent; otherwise a required-but-empty Extent reported in the
                                ' first pass would remain in the result.
                                messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

                            End If
                        End If
                    ElseIf i = 7 Then
                    End If
                End If
            Next
            Return messages
        Catch
            ' Any exception inside Validate becomes a single error message carrying the runtime
            ' error description.
            messages.AddError(2, "EH " & Err.Description & " Validate")
            Return messages
        End Try
    End Function
    ''' <summary>
    ''' Reads the parameters by index in the same order ParameterInfo defines, checks the output,
    ''' normalises the choices and runs the external command.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            pArray = paramvalues

            Dim param As IGPParameter = pArray.Element(0)
            pGPValue = param.Value
            ' Values arriving as variables, for instance from a model, are unpacked before their
            ' text is read.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim out_feature_class As String = pGPValue.GetAsText()

            ' The environment manager is cast to its settings interface to read the overwrite
            ' option.
            Dim gpSettings As IGeoProcessorSettings = envMgr
            ' If the output already exists, it is deleted with a warning when overwriting is
            ' allowed. Otherwise an error is added and the method returns before anything else
            ' runs.
            If pGPUtilities.Exists(pGPValue) Then
                If gpSettings.OverwriteOutput Then
                    message.AddWarning(out_feature_class & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, out_feature_class & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If


            param = pArray.Element(1)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim shape_type As String = pGPValue.GetAsText()
            ' The comparison ignores case, but the text keeps the case it was typed in, so
            ' "hexagon" is passed as written and anything unrecognised becomes "Square".
            If LCase(shape_type) = "triangle" Or LCase(shape_type) = "square" Or LCase(shape_type) = "hexagon" Then
            Else
                shape_type = "Square"
            End If


            param = pArray.Element(2)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim size_represents As String = pGPValue.GetAsText()
            ' Same normalisation as the shape type: an unrecognised value becomes "Side".
            If LCase(size_represents) = "radiusin" Or LCase(size_represents) = "radiusout" Or LCase(size_represents) = "side" Then
            Else
                size_represents = "Side"
            End If


            param = pArray.Element(3)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim dSize As Double
            ' The text is checked with IsNumeric first, so the implicit conversion on the next
            ' line is only attempted on numeric text.
            If IsNumeric(pGPValue.GetAsText()) Then
                dSize = pGPValue.GetAsText()
            Else
                message.AddError(2, "Numeric input required for Size")
            End If


            param = pArray.Element(4)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim orientation As String = pGPValue.GetAsText()
            ' An unrecognised orientation becomes "Flat".
            If LCase(orientation) = "flat" Or LCase(orientation) = "pointy" Then
            Else
                orientation = "Flat"
            End If

            param = pArray.Element(5)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim value3 As IGPBoolean = pGPValue
            ' The flag is read as a Boolean and later appears in the command as its text form.
            Dim bExtentsFromRef As Boolean = value3.Value


            '6
            Dim pRefDS As IFeatureClass = Nothing
            param = pArray.Element(6)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' With no reference dataset, pRefDS stays Nothing and the reference path contributes
            ' an empty string to the command.
            If Not pGPValue.IsEmpty Then
                pGPUtilities.DecodeFeatureLayer(pGPValue, pRefDS, Nothing)
            End If


            '7
            Dim pEnv As IEnvelope = Nothing
            param = pArray.Element(7)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            ' The coordinates default to zero, so an empty Extent yields "0 0 0 0" at the end of
            ' the command.
            Dim dMinx As Double = 0.0
            Dim dMiny As Double = 0.0
            Dim dMaxx As Double = 0.0
            Dim dMaxy As Double = 0.0
            If Not pGPValue.IsEmpty Then
                Dim ipEnvelope As IGPEnvelope
                ipEnvelope = pGPValue
                pEnv = ipEnvelope.Extent
                dMinx = pEnv.LowerLeft.X
                dMiny = pEnv.LowerLeft.Y
                dMaxx = pEnv.UpperRight.X
                dMaxy = pEnv.UpperRight.Y
            End If


            'do logic
            Dim sErrorMessage As String = "Check log file for details."
            ' The tool name is the first token of the command.
            Dim csToolName As String = "CreateTilesExtent"


            Dim strInput As String = ""
            If Not pRefDS Is Nothing Then
                ' The reference path is wrapped in double quotes, written as doubled quote
                ' characters inside the string literal.
                strInput = """" & ET_GetDatasetPath(pRefDS) & """"
            End If


            Dim strOutput As String
            strOutput = """" & out_feature_class & """"
            Dim strCMD As String

            ' Space-separated command for LORBEVAN_RunFunction. The order must match: output, shape,
            ' size meaning, size, orientation, flag, reference path, then minX minY maxX maxY.
            ' Paths are wrapped in quotes so a space inside a path stays one token. Numbers and
            ' the flag are concatenated with the current culture, so 2.5 can become "2,5" and the
            ' flag becomes "True" or "False". Example: CreateTilesExtent "out" Hexagon Side 100
            ' Flat True "ref" 0 0 1000 1000.
            strCMD = csToolName & " " & strOutput & " " & shape_type & " " & size_represents & " " & _
            dSize & " " & orientation & " " & bExtentsFromRef & " " & strInput & " " & _
            dMinx & " " & dMiny & " " & dMaxx & " " & dMaxy

            ' The external routine reports success as a Boolean; on False the details are expected
            ' in its log, and only a generic error is added here.
            Dim res As Boolean = LORBEVAN_RunFunction(strCMD)
            If Not res Then
                message.AddError(2, "Error occured in " & csToolName & sErrorMessage)
            End If

        Catch
            ' Any exception in Execute is reported as one error with the runtime error
            ' description.
            message.AddError(2, "Vector Grid error: " & Err.Description)
        End Try

    End Sub

End Class
