' Defines a geoprocessing tool that turns a point feature layer into a polygon feature class by
' handing the work to an external command runner. ParameterInfo declares eight parameters in a
' fixed order, and both Validate and Execute read them by position 0 to 7, so that order must stay
' the same in all three places. Validate runs the framework's own checks and then, for the output
' parameter, builds a polygon output schema from a copy of the input fields plus an ET_ID integer
' field. Execute unpacks each value, applies the overwrite setting, settles whether size and angle
' come from constants or fields, and joins everything into one command line for
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The fields pArray and pGPValue are shared by Validate
' and Execute; pGPValue is rewritten for every parameter read.
#Region "Imports"
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

#End Region

''' <summary>
''' Implements IGPFunction so the geoprocessing framework can list, validate and run the tool, and
''' IGPToolBackground so it can ask whether the tool may run in the background.
''' </summary>
Public Class LORBEVANPointsToRegularPolygons
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the most recently unpacked parameter value; each step overwrites it, so
    ''' it carries no meaning from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions in Validate, filled on first use, and the runtime parameter
    ''' values once Execute has assigned it; its elements follow the positions set in ParameterInfo.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' A single GPUtilities instance serves every unpack, pack, exists, delete and decode call in
    ''' this class.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

#Region "CanRunInBackground"
    ''' <summary>
    ''' The setter ignores its value, so only ETCommon.ET_AllowBackground decides whether background
    ''' execution is offered.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(Value As Boolean)
        End Set
    End Property
#End Region

#Region "Properties of the tool"
    ''' <summary>
    ''' Caption shown to users; Name below is the identifier the framework uses for the tool.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Points To Regular Polygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(117)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1100
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file path is built from the application directory, so the .chm file must
            ' sit next to the running assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPointsToRegularPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPointsToRegularPolygons"
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the framework to show its default dialog built from ParameterInfo.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' No license check is made; the tool always reports itself as licensed.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
#End Region

#Region "Parameters"
    ''' <summary>
    ''' Builds a new array on every read. Positions: 0 input points, 1 output, 2 sides, 3 size
    ''' meaning, 4 size, 5 size field, 6 rotation angle, 7 angle field. Inserting or reordering
    ''' parameters shifts the indexes that Validate and Execute read. Any exception during
    ''' construction returns Nothing.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim uidArcCreture As UID = New UIDClass
            Try
                ' This one UID is set later as ControlCLSID on both field parameters, so the same
                ' control type is used to pick each field.
                uidArcCreture.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                Dim pParameters As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pParam As IGPParameterEdit

                'input dataset
                pParam = New GPParameter
                Dim pFeatureClassDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                ' Only point geometry is allowed, so the framework rejects line or polygon layers
                ' before Validate or Execute see them.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFeatureClassDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameters.Add(pParam)

                'output dataset
                pParam = New GPParameter
                ' The output starts as an empty DEFeatureClass; Validate later gives it a polygon
                ' shape type and a field list.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameters.Add(pParam)


                'number of sides
                pParam = New GPParameter
                pParam.DataType = New GPLongType
                pParam.Value = New GPLong
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Number sides ( 3..100 )"
                pParam.Enabled = True
                pParam.Name = "number_sides"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Both limits are inclusive, so 3 and 100 pass while 2 or 101 are rejected during
                ' validation, before Execute converts the value with CInt.
                Dim numerSides As IGPNumericDomain = New GPNumericDomain
                numerSides.AllowEmpty = False
                numerSides.LowLimit = 3
                numerSides.LowLimitInclusive = True
                numerSides.SetHighLimit(True, 100)
                pParam.Domain = numerSides
                pParameters.Add(pParam)


                'size represents
                pParam = New GPParameter
                pParam.DataType = New GPStringType
                pParam.Value = New GPString
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Size represents"
                pParam.Enabled = True
                pParam.Name = "Size_represents"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Execute passes the code strings RadiusIn, RadiusOut and Side to the command line
                ' unchanged. The descriptions are only for display, so renaming a code changes
                ' what the external runner receives.
                Dim sizerepresents As IGPCodedValueDomain = New GPCodedValueDomain
                sizerepresents.AddStringCode("RadiusIn", "Radius of Inscribed circle")
                sizerepresents.AddStringCode("RadiusOut", "Radius of Circumscribed circle")
                sizerepresents.AddStringCode("Side", "Side Length")
                pParam.Domain = sizerepresents
                pParameters.Add(pParam)

                'size
                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Size"
                pParam.Name = "size"
                pParam.Enabled = True
                ' Optional because a size field can supply sizes instead; Execute fails unless at
                ' least one of the two is given.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameters.Add(pParam)


                'Size field
                pParam = New GPParameter
                ' Only numeric field types are offered. Through the dependency on input_dataset,
                ' the list of choices comes from the fields of the chosen input layer.
                pParam.DataType = New FieldType
                Dim sizeFieldDomain As IGPFieldDomain = New GPFieldDomain
                sizeFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                sizeFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                sizeFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                sizeFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pParam.Domain = sizeFieldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Size field"
                pParam.Enabled = True
                pParam.AddDependency("input_dataset")
                pParam.Name = "size_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = uidArcCreture
                pParameters.Add(pParam)

                'rotation angle
                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Rotation angle"
                pParam.Name = "rotation_angle"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameters.Add(pParam)

                'rotation field
                pParam = New GPParameter
                ' No field type domain is set here, so any field of the input layer can be picked
                ' as the angle field.
                pParam.DataType = New FieldType
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Angle field"
                pParam.Enabled = True
                pParam.AddDependency("input_dataset")
                pParam.Name = "angle_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = uidArcCreture
                pParameters.Add(pParam)

                Return pParameters
            Catch
                Return Nothing
            End Try
        End Get
    End Property
#End Region

#Region "Validate"
    ''' <summary>
    ''' Runs on every dialog change. It never edits user inputs other than the output parameter,
    ''' whose value is replaced by a schema describing the polygons to be created.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim mFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim gpMessage As IGPMessage
        Dim gpMessages As IGPMessages = New GPMessages
        Dim gpParam As IGPParameter
        Dim gpParamvalue As IGPParameter
        Dim FCText As String = String.Empty

        Try
            Dim pFlagCurrent As Boolean
            Dim pInputFC As String
            Dim pTableLength As Long

            ' Parameter definitions are built once and then reused for later validation passes.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' InternalValidate returns one message per parameter in parameter order. That is why
            ' GetMessage(Count) and ReplaceError(Count, ...) below refer to the parameter being
            ' examined.
            gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For Count As Integer = 0 To pArray.Count - 1
                gpParam = pArray.Element(Count)
                gpParamvalue = paramvalues.Element(Count)

                'Get GPValue
                pGPValue = pGPUtilities.UnpackGPValue(gpParamvalue)
                gpMessage = gpMessages.GetMessage(Count)

                ' Empty values are skipped, so no output schema is built until the user has
                ' entered an output path.
                If Not pGPValue.IsEmpty Then

                    '#Input Dataset
                    If Count = 0 Then
                        ' The input text is read only when the dataset exists; text containing "%"
                        ' is passed to ET_Utils.ET_DecodeVars.
                        If pGPUtilities.Exists(pGPValue) Then
                            pInputFC = pGPValue.GetAsText
                            'resolve variables
                            If pInputFC.Contains("%") Then
                                pInputFC = ET_Utils.ET_DecodeVars(pInputFC)
                            End If
                        End If

                        '#Output Dataset
                    ElseIf Count = 1 Then
                        pInputFC = pGPValue.GetAsText

                        'resolve variables
                        If pInputFC.Contains("%") Then
                            pInputFC = ET_Utils.ET_DecodeVars(pInputFC)
                        End If

                        ' A non-empty workspace type triggers the schema build; an empty result
                        ' leaves the output value exactly as the user entered it.
                        Dim outWorkspaceDatasourceType As String = UsedInGP.ET_DatasourceTypeDetail(pInputFC) 'possible values are PGDB, FGDB, Shapefile, ""

                        If outWorkspaceDatasourceType <> String.Empty Then
                            'make valid output schema based on input layer, with polygon shape type
                            Dim gpParam0 As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(0)
                            Dim gpFC As IGPValue = pGPUtilities.UnpackGPValue(gpParam0)
                            Dim deInRectanglesFC As IDETable = pGPUtilities.DecodeDETable(gpFC)
                            ' Exit For stops checking the remaining parameters, and the messages
                            ' from InternalValidate are returned unchanged.
                            If deInRectanglesFC Is Nothing Then Exit For

                            Dim de3FeatureClass As IDEFeatureClass = deInRectanglesFC
                            Dim fieldEditCollInRectanglesFC As IFieldsEdit = deInRectanglesFC.Fields
                            Dim cloneObjInRectanglesFC As IClone = fieldEditCollInRectanglesFC
                            ' The input field collection is cloned so that the conversions and the
                            ' added ET_ID field below never alter the input layer's own schema.
                            Dim fieldEditCollOutRectanglesFC As IFieldsEdit = cloneObjInRectanglesFC.Clone

                            Dim cFields As IFields = Nothing
                            ' Shapefile outputs get their fields converted to dbf form, and
                            ' geodatabase outputs to geodatabase form. Any other non-empty type
                            ' puts an error on the output parameter and ends the loop.
                            If outWorkspaceDatasourceType = "Shapefile" Then
                                cFields = UsedInGP.ET_ConvertToDbfFields2(fieldEditCollOutRectanglesFC, Nothing)
                            ElseIf outWorkspaceDatasourceType = "PGDB" Or outWorkspaceDatasourceType = "FGDB" Then
                                'check if currently existing feature class
                                pFlagCurrent = True
                                ' pFlagCurrent is set to True before the call and read after it.
                                ' If the feature class exists and the flag is then False, the name
                                ' is refused with an error on the output parameter.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pInputFC, pFlagCurrent) Then
                                    If Not pFlagCurrent Then
                                        gpMessages.ReplaceError(Count, 2, gpParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                cFields = UsedInGP.ET_ConvertToPGDBFields2(fieldEditCollOutRectanglesFC)
                            Else
                                gpMessages.ReplaceError(Count, 2, gpParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            ' When a conversion returns Nothing, the unconverted clone of the
                            ' input fields is kept.
                            If Not cFields Is Nothing Then fieldEditCollOutRectanglesFC = cFields

                            ' FindField returns -1 when the field is absent, so ET_ID is added
                            ' only once, even when the input already has a field with that name.
                            pTableLength = fieldEditCollOutRectanglesFC.FindField("ET_ID")
                            If pTableLength = -1 Then
                                Dim pFieldEdit As IFieldEdit = New Field
                                pFieldEdit.Name = "ET_ID"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                fieldEditCollOutRectanglesFC.AddField(pFieldEdit)
                            End If

                            ' The output value is cloned, forced to polygon geometry whatever the
                            ' input type, and given the prepared fields. PackGPValue then writes
                            ' it back into the parameter, so the dialog and chained tools see the
                            ' polygon schema.
                            Dim cloneObjOutRectanglesFC As IClone = pGPValue
                            Dim gpOutRectanglesFC As IGPValue = cloneObjOutRectanglesFC.Clone
                            Dim de2FeatureClass As IDEFeatureClass = gpOutRectanglesFC
                            de2FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon
                            Dim deOutRectanglesFC As IDETable = de2FeatureClass
                            deOutRectanglesFC.Fields = fieldEditCollOutRectanglesFC
                            gpOutRectanglesFC = deOutRectanglesFC
                            pGPUtilities.PackGPValue(gpOutRectanglesFC, gpParamvalue)
                        End If

                        '#sides
                    ElseIf Count = 2 Then
                    ElseIf Count = 3 Then
                    ElseIf Count = 4 Then
                    ElseIf Count = 5 Then
                    ElseIf Count = 6 Then
                    ElseIf Count = 7 Then
                    End If

                End If

            Next

            IGPFunction_Validate = gpMessages


        Catch
            ' Any exception is added as an error alongside the messages already produced, and
            ' those messages are still returned.
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction_Validate = gpMessages
        End Try
    End Function
 
#End Region

#Region "Execute"
    ''' <summary>
    ''' Reads the eight values in the order set by ParameterInfo, checks them, and delegates the
    ''' polygon construction to the external runner through a single command string.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim mFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing

        Try
            Dim pOutputFC As String
            Dim pInputFC As String
            Dim pOutFC As String

            Dim pResult As Boolean

            ' From here on pArray holds the runtime values, not the definitions.
            pArray = paramvalues
            Dim gpParam As IGPParameter

            gpParam = pArray.Element(0)
            pGPValue = gpParam.Value
            ' Values that come from variables, such as those in models, must be unpacked before
            ' their content can be read; the same step repeats for every parameter.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Resolves the layer to its feature class. mFeatureClass is then used both to look up
            ' the size and angle fields and to get the input dataset path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, mFeatureClass, pQueryFilter)


            gpParam = pArray.Element(1)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pBufferFC_FC As String = pGPValue.GetAsText
            ' The environment manager is cast to read OverwriteOutput. An existing output is
            ' either deleted after a warning, or the run stops with an error and nothing is
            ' written.
            Dim pGeoSettings As IGeoProcessorSettings = envMgr
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoSettings.OverwriteOutput Then
                    message.AddWarning(pBufferFC_FC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pBufferFC_FC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            gpParam = pArray.Element(2)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' CInt is applied to text the numeric domain has already limited to 3 through 100.
            Dim pSides As Integer = CInt(pGPValue.GetAsText)

            'size represents / size
            gpParam = pArray.Element(3)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pSizeRepresents As String = pGPValue.GetAsText
            gpParam = pArray.Element(4)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pSize As Double
            ' Text that is not numeric, including empty text, gives 0, and negative sizes are
            ' raised to 0. For example, "12.5" stays 12.5 while "-5" becomes 0.
            If IsNumeric(pGPValue.GetAsText) Then
                pSize = CDbl(pGPValue.GetAsText)
                If pSize <= 0 Then pSize = 0
            Else
                pSize = 0
            End If


            gpParam = pArray.Element(5)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pSizeField As String = pGPValue.GetAsText
            ' A size field that exists in the input takes precedence and resets the constant to 0;
            ' a name not found is blanked. So size 10 with an existing field RADIUS sends 0 and
            ' RADIUS, while size 10 with a missing field sends 10 and an empty field.
            If mFeatureClass.FindField(pSizeField) <> -1 Then
                pSize = 0
            Else
                pSizeField = "" 'erase if it come from FilterFromBrowse()
            End If
            ' At least one source of size must remain; otherwise the run stops before any command
            ' is built.
            If pSizeField = "" And pSize = 0 Then
                message.AddError(2, "Size > 0 or Size field should be specified")
                Exit Sub
            End If


            'angle
            gpParam = pArray.Element(6)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pAngle As Double
            ' Angles are not clamped, so negative or large values pass through as entered; text
            ' that is not numeric gives 0.
            If IsNumeric(pGPValue.GetAsText) Then
                pAngle = CDbl(pGPValue.GetAsText)
            Else
                pAngle = 0
            End If
            gpParam = pArray.Element(7)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pAngleField As String = pGPValue.GetAsText

            ' Same precedence as for size: an angle field that exists in the input zeroes the
            ' constant angle, and an unknown name is blanked.
            If mFeatureClass.FindField(pAngleField) <> -1 Then
                pAngle = 0
            Else
                pAngleField = "" 'erase if it come from FilterFromBrowse()
            End If
            If pSizeField = "" And pSize = 0 Then
                message.AddError(2, "Size > 0 or Size field should be specified")
                Exit Sub
            End If

            Dim pErrorFlag As String = "Check log file for details."

            ' The first token of the command names the function the runner should perform.
            pOutputFC = "PointsToRegularPolygons"
            ' Paths and field names are wrapped in double quotes so that spaces survive, and a
            ' blank field becomes an empty quoted pair. With 6 sides, RadiusOut, size field RADIUS
            ' and angle 15, the command reads PointsToRegularPolygons "<input>" "<output>" 6
            ' RadiusOut 0 "RADIUS" 15 "".
            pInputFC = """" & UsedInGP.ET_GetDatasetPath(mFeatureClass) & """"
            pOutFC = """" & pBufferFC_FC & """"
            pSizeField = """" & pSizeField & """"
            pAngleField = """" & pAngleField & """"
            Dim pFullCMD = "" & pOutputFC & " " & pInputFC & " " & pOutFC & " " & pSides & " " & pSizeRepresents & " " & pSize & " " & pSizeField & " " & pAngle & " " & pAngleField & ""

            ' The runner only reports success or failure; on failure just a generic error pointing
            ' to the log file is added.
            pResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(pFullCMD)

            If Not pResult Then
                message.AddError(2, "Error occured in " & pOutputFC & pErrorFlag)
            End If

        Catch
            ' Any exception while reading parameters or running the command is turned into a
            ' single error message for the tool.
            message.AddError(2, "Points To Rectangles error: " & Err.Description)
        End Try
    End Sub
#End Region


End Class
