' Defines a geoprocessing tool with eight input and output parameters. ParameterInfo declares them
' in a fixed order, and Validate and Execute read them only by position 0 to 7, so any reordering
' must be made in all three places. Validate runs the library's standard checks. For the output
' parameter it also builds a point schema: the input polygon fields plus ET_ID, ET_X, ET_Y and
' ET_Dist. Execute unpacks each value, handles overwriting, requires either a point count or a
' count field, then builds one space-separated command string and reports failure if the runner
' returns False. The pArray field is shared: Validate fills it from ParameterInfo only while it is
' Nothing, and Execute replaces it with the values it receives.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry


''' <summary>
''' Geoprocessing tool that validates eight parameters addressed by position and then passes them as
''' one command string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, which does the point placement.
''' </summary>
Public Class LORBEVANUniformPointsInPolygons
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch value reused by Validate and Execute for whichever parameter is currently being
    ''' read; it holds no state between calls that matters.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions for Validate, filled lazily, or the latest parameter values once
    ''' Execute has run on this instance.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Shared helper used for unpacking variables, packing values back, existence checks, decoding
    ''' layers and deleting outputs.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    ''' <summary>
    ''' The setter ignores the assigned value; the getter always defers to
    ''' ETCommon.ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)
        End Set
    End Property

#Region "IGPFunction Members"

    Private ReadOnly Property DisplayName As String Implements IGPFunction.DisplayName
        Get
            DisplayName = "Uniform Points In Polygons"
        End Get
    End Property
    Private ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            FullName = LORBEVANUtils.CreateFunctionNames(119)
        End Get
    End Property
    Private ReadOnly Property HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            HelpContext = 1150
        End Get
    End Property

    Private ReadOnly Property HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory of the running assembly, not the current
            ' working directory.
            HelpFile = My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            MetadataFile = "LORBEVANUniformPointsInPolygons.xml"
        End Get
    End Property
    Private ReadOnly Property Name As String Implements IGPFunction.Name
        Get
            Name = "LORBEVANUniformPointsInPolygons"
        End Get
    End Property
    Private ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property
    Private Function GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function
    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function
    Private ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim pUID As UID = New UID
            Try
                ' The same UID object is later set as ControlCLSID on both field parameters, so
                ' they share one control class.
                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pParam As IGPParameterEdit
                Dim pGPFeatureLayerDomain As IGPFeatureClassDomain

                ' input dataset
                pParam = New GPParameter
                pGPFeatureLayerDomain = New GPFeatureClassDomain
                ' Only polygon feature classes are accepted as input, because the points are
                ' placed inside polygon features.
                pGPFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pGPFeatureLayerDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramArr.Add(pParam)

                ' output feature class
                pParam = New GPParameter
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramArr.Add(pParam)

                'Angle method parameter
                pParam = New GPParameter
                pParam.DataType = New GPStringType
                pParam.Value = New GPString
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Angle From"
                pParam.Enabled = True
                pParam.Name = "Angle From"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Coded-value domain limits the angle method to four strings; Execute inserts the
                ' chosen string unquoted into the command, which works only because none contains
                ' a space.
                Dim pGPCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
                pGPCodedValueDomain.AddStringCode("Constant", "Constant")
                pGPCodedValueDomain.AddStringCode("FromField", "FromField")
                pGPCodedValueDomain.AddStringCode("LongestAxis", "LongestAxis")
                pGPCodedValueDomain.AddStringCode("LongestSide", "LongestSide")
                pParam.Domain = pGPCodedValueDomain
                paramArr.Add(pParam)

                'Number of points parameter
                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Number points / Max number points"
                pParam.Enabled = True
                pParam.Name = "number_points"
                ' Optional, so it may be empty; Execute then leaves NumPoints at 0 and relies on
                ' the count field instead.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramArr.Add(pParam)

                'Number of points field parameter
                pParam = New GPParameter
                pParam.DataType = New FieldType
                Dim pGPFieldDomain As IGPFieldDomain = New GPFieldDomain
                ' Only numeric field types are offered, since the field supplies a per-feature
                ' point count.
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pParam.Domain = pGPFieldDomain
                pParam.Value = New [Field]
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Number Points Field"
                pParam.Enabled = True
                ' Dependency on input_dataset makes the field list come from the chosen input
                ' layer's fields.
                pParam.AddDependency("input_dataset")
                pParam.Name = "Number_Points_Field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                paramArr.Add(pParam)

                'Rotation angle
                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Rotation angle"
                pParam.Name = "rotation_angle"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramArr.Add(pParam)

                'Angle field
                pParam = New GPParameter
                pParam.DataType = New FieldType
                Dim pGPFieldDomain2 As IGPFieldDomain = New GPFieldDomain
                pGPFieldDomain2.AddType(esriFieldType.esriFieldTypeDouble)
                pGPFieldDomain2.AddType(esriFieldType.esriFieldTypeInteger)
                pGPFieldDomain2.AddType(esriFieldType.esriFieldTypeSingle)
                pGPFieldDomain2.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pParam.Domain = pGPFieldDomain2
                pParam.Value = New [Field]
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Angle field"
                pParam.Enabled = True
                ' As with the count field, the choices come from input_dataset; Execute later
                ' drops a name not found in the input.
                pParam.AddDependency("input_dataset")
                pParam.Name = "angle_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                paramArr.Add(pParam)

                'Minimum distance from boundary parameter
                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Minimum Distance from Boundary"
                pParam.Enabled = True
                pParam.Name = "min_distance"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramArr.Add(pParam)

                ' The array order here is the contract used by index in Validate and Execute: 0
                ' input, 1 output, 2 angle method, 3 count, 4 count field, 5 rotation, 6 angle
                ' field, 7 minimum distance.
                ParameterInfo = paramArr
            Catch
                ' On any exception the tool reports no parameters; Validate would then fail on
                ' pArray.Count and return that failure through its own Catch as an error message.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Runs the library's internal validation first, then adds tool-specific checks per parameter;
    ''' messages are indexed by parameter position, which is why ReplaceError uses the loop counter.
    ''' </summary>
    Private Function Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim gpMessages As IGPMessages = New GPMessages
        Try
            ' Built once and then reused; after Execute this holds the last parameter values,
            ' which still carry the same count and order.
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pGPParam As IGPParameter
            Dim pGPParamVar As IGPParameter
            Dim count As Integer
            Dim pMessage As IGPMessage
            Dim pVal As IGPValue

            ' Walks definitions and values in step, so paramvalues must have at least as many
            ' elements as pArray.
            For count = 0 To pArray.Count - 1 Step 1
                pGPParam = pArray.Element(count)
                pGPParamVar = paramvalues.Element(count)
                ' Unpacking resolves model variables to their actual values before any emptiness
                ' test.
                pGPValue = pGPUtilities.UnpackGPValue(pGPParamVar)
                pMessage = gpMessages.GetMessage(count)
                ' Empty parameters get no extra checks; required-parameter errors come from
                ' InternalValidate.
                If Not pGPValue.IsEmpty Then
                    If count = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim layerName As String = pGPValue.GetAsText
                            If layerName.Contains("%") Then layerName = ET_Utils.ET_DecodeVars(layerName)
                        End If
                    ElseIf count = 1 Then
                        Dim outLayerPath As String = pGPValue.GetAsText
                        If outLayerPath.Contains("%") Then outLayerPath = ET_Utils.ET_DecodeVars(outLayerPath)

                        ' An empty result skips all schema work, leaving the output parameter as
                        ' the user set it.
                        Dim outputFormat As String = ET_DatasourceTypeDetail(outLayerPath) 'Depending on the output path we return:
                        'Shapefile, PGDB, FGDB

                        'Field pre-checks depending on output type
                        If outputFormat <> String.Empty Then

                            Dim inputBoundary As IGPParameter = paramvalues.Element(0)
                            Dim pipeVal As IGPValue = pGPUtilities.UnpackGPValue(inputBoundary)
                            Dim pfields As ESRI.ArcGIS.Geodatabase.IFields


                            ' The output schema is derived from the input's fields, so without a
                            ' decodable input table validation stops here.
                            Dim inputTable As IDETable = pGPUtilities.DecodeDETable(pipeVal)
                            ' Jumps to the end and returns the messages gathered so far, skipping
                            ' checks on all later parameters.
                            If inputTable Is Nothing Then GoTo invalid
                            Dim pInDeFeatClass As IDEFeatureClass = inputTable

                            Dim fields As IFieldsEdit
                            fields = inputTable.Fields
                            ' Cloning lets the ET_ fields be added without editing the input
                            ' parameter's own field collection.
                            Dim pClone As IClone = fields
                            Dim inFields As IFieldsEdit
                            inFields = pClone.Clone

                            Dim pNewFieldsDE As ESRI.ArcGIS.Geodatabase.IFields = Nothing
                            'Checks for Shapefile (dBase) output
                            If outputFormat = "Shapefile" Then

                                ' dBase output needs converted field definitions; when the helper
                                ' returns Nothing, the cloned fields are used unchanged.
                                pNewFieldsDE = ET_ConvertToDbfFields2(inFields, Nothing)

                            ElseIf outputFormat = "PGDB" Or outputFormat = "FGDB" Then

                                'Check do we have an attempt to overwite exising feature class
                                Dim OverWriteExisting As Boolean = True
                                ' The flag starts True; only when the helper reports an existing
                                ' feature class and leaves the flag False is the name rejected.
                                If ET_DoesPGDBFeatureClassExist(outLayerPath, OverWriteExisting) Then
                                    ' Sets the error on the output parameter and abandons the
                                    ' remaining parameter checks.
                                    If OverWriteExisting = False Then gpMessages.ReplaceError(count, 2, pGPParam.DisplayName + " Cannot use the name specified. Please set a different name for the output.") : GoTo invalid
                                End If

                                ' Geodatabase outputs use a separate field conversion; the result
                                ' replaces the clone below when not Nothing.
                                pNewFieldsDE = ET_ConvertToPGDBFields2(inFields)

                            Else
                                ' Any other non-empty format is rejected on the output parameter
                                ' before a schema is built.
                                gpMessages.ReplaceError(count, 2, pGPParam.DisplayName + " Unsupported output workspace")
                                GoTo invalid
                            End If

                            If pNewFieldsDE IsNot Nothing Then inFields = pNewFieldsDE 'Replace inFields if newFields is generated

                            Dim intFldIdx As Long
                            Dim newFld As IFieldEdit


                            'ID
                            intFldIdx = inFields.FindField("ET_ID")
                            ' Each ET_ field is added only when absent. For example, if the input
                            ' already has ET_X, it is kept and not duplicated, so the output
                            ' schema shows a single ET_X.
                            If intFldIdx = -1 Then
                                newFld = New ESRI.ArcGIS.Geodatabase.Field
                                newFld.Name = "ET_ID"
                                newFld.Type = esriFieldType.esriFieldTypeInteger
                                inFields.AddField(newFld)
                            End If


                            'X-coordinate
                            intFldIdx = inFields.FindField("ET_X")
                            If intFldIdx = -1 Then
                                newFld = New ESRI.ArcGIS.Geodatabase.Field
                                newFld.Name = "ET_X"
                                newFld.Type = esriFieldType.esriFieldTypeDouble
                                inFields.AddField(newFld)
                            End If

                            'Y-coordinate
                            intFldIdx = inFields.FindField("ET_Y")
                            If intFldIdx = -1 Then
                                newFld = New ESRI.ArcGIS.Geodatabase.Field
                                newFld.Name = "ET_Y"
                                newFld.Type = esriFieldType.esriFieldTypeDouble
                                inFields.AddField(newFld)
                            End If

                            'Distance
                            intFldIdx = inFields.FindField("ET_Dist")
                            If intFldIdx = -1 Then
                                newFld = New ESRI.ArcGIS.Geodatabase.Field
                                newFld.Name = "ET_Dist"
                                newFld.Type = esriFieldType.esriFieldTypeDouble
                                inFields.AddField(newFld)
                            End If


                            ' Works on a copy of the output value so the unpacked original is not
                            ' altered before the result is packed back.
                            Dim pIClone As IClone = pGPValue
                            Dim pGPValNew As IGPValue
                            pGPValNew = pIClone.Clone

                            Dim pFeatClass As IDEFeatureClass
                            pFeatClass = pGPValNew
                            ' The output is described as a point class even though the input is
                            ' polygons; the schema shown downstream must match the points Execute
                            ' produces.
                            pFeatClass.ShapeType = esriGeometryType.esriGeometryPoint

                            ' Cast up to the table
                            Dim pTable As IDETable
                            pTable = pFeatClass

                            ' Attaches the converted input fields plus the ET_ fields as the
                            ' expected output schema.
                            pTable.Fields = inFields

                            pGPValNew = pTable

                            ' Writes the described point class back into the output parameter, so
                            ' tools chained after this one see its fields during validation.
                            pGPUtilities.PackGPValue(pGPValNew, pGPParamVar)

                        End If
                    ElseIf count = 2 Then

                        'Check number of points is not negative
                    ElseIf count = 3 Then
                        ' The text is converted to a number for the comparison; for example, -3
                        ' gets the error while 0 and 5 pass.
                        If pGPValue.GetAsText < 0 Then
                            gpMessages.ReplaceError(count, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf count = 4 Then

                    ElseIf count = 5 Then

                    ElseIf count = 6 Then

                    ElseIf count = 7 Then

                    End If
                    'End if count
                End If

            Next
' Target of every GoTo above, so early exits still return the messages collected so far.
invalid:
            Validate = gpMessages
        Catch
            ' Any exception is turned into an error message, and the message object is still
            ' returned rather than the exception being raised.
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = gpMessages
        End Try
    End Function
    ''' <summary>
    ''' Reads the eight values by position, resolving each variable first, then hands one command
    ''' string to the runner; validation errors here end the tool with Exit Sub and no output.
    ''' </summary>
    Private Sub Execute(paramvalues As IArray,
                trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel,
                envMgr As IGPEnvironmentManager,
                message As IGPMessages) Implements IGPFunction.Execute
        Try
            Dim NumPoints As Integer
            Dim pFeatClassBuff As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
            Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
            Dim newFld As ESRI.ArcGIS.Geodatabase.IField
            Dim outFC As String
            Dim pFeatureBuffer As ESRI.ArcGIS.Geodatabase.IFeatureBuffer
            Dim MaxNumPoints As String = ""
            Dim pOutGPValue As IGPValue
            Dim MinDist As Double
            Dim iflag1 As Boolean
            Dim pGPParameter As IGPParameter

            ' From here pArray holds values rather than definitions, and a later Validate on this
            ' instance reuses it.
            pArray = paramvalues

            pGPParameter = pArray.Element(0)
            pGPValue = pGPParameter.Value

            ' In a model a parameter can hold a variable instead of a value; unpacking gives the
            ' real value before it is decoded.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' Fills pFeatClassBuff from the input layer; later field lookups and the input path
            ' all come from it.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatClassBuff, Nothing)

            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            outFC = pGPValue.GetAsText
            'Check for overwrite
            Dim pGPEnvironmentManager As IGeoProcessorSettings = envMgr
            If pGPUtilities.Exists(pGPValue) Then
                ' The overwrite choice follows the geoprocessing environment: on, the existing
                ' output is deleted before the run; off, the tool stops with an error.
                If pGPEnvironmentManager.OverwriteOutput = True Then
                    message.AddWarning(outFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            'third parameter - angle parameter
            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim angleMethodFromShp As String = pGPValue.GetAsText

            'Number of points
            pGPParameter = pArray.Element(3)
            pGPValue = pGPParameter.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            If Not pGPValue.IsEmpty Then
                ' Text is converted to Integer with rounding, so a count of 2.7 becomes 3 and 12.5
                ' becomes 12 under round-half-to-even.
                NumPoints = pGPValue.GetAsText
            End If

            'Number of points field
            pGPParameter = pArray.Element(4)
            pGPValue = pGPParameter.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            If Not pGPValue.IsEmpty Then
                MaxNumPoints = Trim(pGPValue.GetAsText)
                ' A field name not found in the input is treated as no field, so it cannot reach
                ' the command.
                If pFeatClassBuff.FindField(MaxNumPoints) = -1 Then MaxNumPoints = ""
            Else
                MaxNumPoints = ""
            End If


            ' At least one count source must exist. For example, count 0 with field name "CNT"
            ' missing from the input gives this error; count 0 with a valid field passes.
            If MaxNumPoints = "" And NumPoints = 0 Then
                message.AddError(2, "At least one of the parameters (Number Points Field or Number Points) is required")
                Exit Sub
            End If

            'Rotation angle
            Dim posit As Double
            pGPParameter = pArray.Element(5)
            pGPValue = pGPParameter.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' Non-numeric or empty text falls back to a rotation of 0.
            If IsNumeric(pGPValue.GetAsText) Then
                posit = pGPValue.GetAsText
            Else
                posit = 0
            End If

            'Angle field
            pGPParameter = pArray.Element(6)
            pGPValue = pGPParameter.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim angle1 As String = pGPValue.GetAsText
            ' A valid angle field takes precedence and zeroes the constant rotation; an unknown
            ' name is blanked so the command carries an empty quoted field.
            If pFeatClassBuff.FindField(angle1) <> -1 Then
                posit = 0
            Else
                angle1 = ""
            End If

            'Minimum distance from boundary
            pGPParameter = pArray.Element(7)
            pGPValue = pGPParameter.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            If Not pGPValue.IsEmpty Then
                ' Left at 0 when empty, and 0 is passed to the runner in that case.
                MinDist = pGPValue.GetAsText
            End If

            Dim strLogPath As String = "Check log file for details."
            Dim toolName As String = "UniformPointsInPolygons"
            Dim command As String
            ' Paths and field names are wrapped in double quotes so spaces survive splitting;
            ' numbers and the angle method are not. For example: UniformPointsInPolygons "in.shp"
            ' "out.shp" Constant 10 "" 0 "" 0.
            command = toolName + " " + """" + ET_GetDatasetPath(pFeatClassBuff) + """" + " " + """" + outFC + """" _
                                                + " " + angleMethodFromShp + " " + CStr(NumPoints) + " " + """" + MaxNumPoints + """" _
                                                + " " + CStr(posit) + " " + """" + angle1 + """" + " " + CStr(MinDist)

            Dim status As Boolean

            ' The runner does the work from the command text alone, so argument order here must
            ' match what it expects; it returns True on success.
            status = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(command)  'for ArcInfo
            ' On failure only a general error is added, pointing the user to the log for details.
            If Not status Then message.AddError(2, "Error occured in " & toolName & ". " & strLogPath) : Exit Sub

        Catch
            ' Any exception during parameter reading or the run ends Execute with one error
            ' carrying Err.Description.
            message.AddError(2, "Random Points On Polygons error: " & Err.Description)
        End Try
    End Sub
#End Region
End Class
