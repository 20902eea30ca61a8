' Defines a geoprocessing tool that takes a Z-enabled polyline or polygon layer and produces a
' polyline feature class carrying per-feature Z statistics. ParameterInfo defines five parameters
' in a fixed order: input layer, output class, linear precision, angular precision and NODATA
' value. Validate and Execute both read these parameters only by position, so reordering the array
' breaks both. Validate runs the framework checks, rejects inputs without Z, and describes the
' output as the input's fields plus twelve Double fields, converted to suit a shapefile or
' geodatabase target. Execute reads the values, applies the overwrite setting and defaults, and
' passes one space-separated command line to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
''' <summary>
''' Geoprocessing function that checks 3D line or polygon input and builds the output schema during
''' validation. Execution hands the work to the external PolylineZCharacteristics command through
''' LORBEVAN_RunVELVONO.
''' </summary>
Public Class LORBEVANGetZChars
    Implements IGPFunction
    Implements IGPToolBackground
    ''' <summary>
    ''' The getter always returns whatever ETCommon.ET_AllowBackground reports. The setter discards
    ''' the assigned value, so callers cannot switch background execution from here.
    ''' </summary>
    Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Scratch holder that Validate and Execute share. Each parameter visit overwrites it with the
    ''' latest unpacked value, so it only means something right after the assignment that fills it.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is Nothing and then keeps reusing it.
    ''' Execute replaces it with the runtime parameter values, and a later Validate uses whatever
    ''' the field then holds.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities instance serves every unpack, pack, exists, delete and decode call in the
    ''' class. It is cast to IGPUtilities at each use.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities()

    Public ReadOnly Property DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Get Z Characteristics"
        End Get
    End Property

    Public ReadOnly Property FullName As IName Implements IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(61), IName)
        End Get
    End Property

    Public ReadOnly Property HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            Return 1068
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is resolved against the running assembly's directory, so the .chm must
            ' sit in the same folder as the binary.
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property

    Public ReadOnly Property MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANGetZChars.xml"
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANGetZChars"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' A fresh array is built on every read. The positions 0 through 4 form the contract that the
    ''' index checks in Validate and the Element(n) reads in Execute rely on. Any exception during
    ''' construction makes the property return Nothing rather than a partial array.
    ''' </summary>
    Public ReadOnly Property ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pParamArray As IArray = New Esri.ArcGIS.esriSystem.Array()
                Dim paramvar As IGPParameterEdit
                ' First parameter, pick up the z aware features
                Dim pShapeDom As IGPFeatureClassDomain
                paramvar = New GPParameter
                ' The domain lets only polyline and polygon feature classes be picked, so point
                ' and multipatch inputs are refused by the framework before Validate's own checks
                ' run.
                pShapeDom = New GPFeatureClassDomain
                pShapeDom.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                pShapeDom.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)

                '  input feature class parameter
                paramvar.DataType = New Esri.ArcGIS.Geoprocessing.GPFeatureLayerType
                paramvar.Domain = pShapeDom
                paramvar.Value = New Esri.ArcGIS.Geoprocessing.GPFeatureLayer
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramvar.DisplayName = "Input Dataset"
                paramvar.Name = "input_dataset"
                paramvar.Enabled = True
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(paramvar)
                'output dataset - only FCs allowed
                paramvar = New GPParameter
                ' The output value is a DEFeatureClass description rather than an existing
                ' dataset. This lets Validate later set its shape type and field list, so the
                ' schema appears before anything is written.
                paramvar.DataType = New Esri.ArcGIS.Geodatabase.DEFeatureClassType()
                paramvar.Value = New Esri.ArcGIS.Geodatabase.DEFeatureClass()
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                paramvar.DisplayName = "Output Feature Class"
                paramvar.Name = "out_feature_class"
                paramvar.Enabled = True
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(paramvar)
                ' linear_precision - number only
                paramvar = New GPParameter
                paramvar.DataType = New Esri.ArcGIS.Geoprocessing.GPLongType()
                paramvar.Value = New Esri.ArcGIS.Geoprocessing.GPLong()
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramvar.DisplayName = "Linear precision (0..8) - places after the decimal point"
                paramvar.Enabled = True
                paramvar.Name = "linear_precision"
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' Both limits are inclusive, so 0 and 8 pass the framework's domain check and 9 is
                ' rejected. If the optional value is left blank, Execute substitutes 2.
                Dim pLinearPrecisionRange As IGPNumericDomain = New GPNumericDomain
                pLinearPrecisionRange.AllowEmpty = False
                pLinearPrecisionRange.LowLimit = 0
                pLinearPrecisionRange.LowLimitInclusive = True
                pLinearPrecisionRange.SetHighLimit(True, 8)
                paramvar.Domain = pLinearPrecisionRange
                pParamArray.Add(paramvar)
                ' angular_precision - number only
                paramvar = New GPParameter
                paramvar.DataType = New Esri.ArcGIS.Geoprocessing.GPLongType()
                paramvar.Value = New Esri.ArcGIS.Geoprocessing.GPLong()
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramvar.DisplayName = "Angular precision (0..8) - places after the decimal point"
                paramvar.Enabled = True
                paramvar.Name = "angular_precision"
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' Same 0..8 inclusive range as the linear precision. A blank value also becomes 2
                ' in Execute.
                Dim pAngularPrecisionRange As IGPNumericDomain = New GPNumericDomain
                pAngularPrecisionRange.AllowEmpty = False
                pAngularPrecisionRange.LowLimit = 0
                pAngularPrecisionRange.LowLimitInclusive = True
                pAngularPrecisionRange.SetHighLimit(True, 8)
                paramvar.Domain = pAngularPrecisionRange
                pParamArray.Add(paramvar)
                ' nodata
                paramvar = New GPParameter
                ' This parameter has no domain. The non-negative rule lives in Validate, and
                ' Execute falls back to -1000000000 when the text is not numeric.
                paramvar.DataType = New Esri.ArcGIS.Geoprocessing.GPDoubleType()
                paramvar.Value = New Esri.ArcGIS.Geoprocessing.GPDouble()
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramvar.DisplayName = "NODATA Value"
                paramvar.Enabled = True
                paramvar.Name = "nodata"
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(paramvar)
                Return pParamArray
            Catch menewException As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the message list, then walks every parameter by index. Each non-empty value gets the
    ''' checks for its position. Any error ends the pass through the bye label, and an unexpected
    ''' exception becomes a single "EH" error. On the output parameter, it packs a schema-bearing
    ''' feature class description back into paramvalues.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pBanInt As Integer
        Dim pInputFC As IFeatureClass = Nothing
        Dim pParam As IGPParameter
        Dim pOutPar As IGPParameter
        Dim pMessage As IGPMessage
        Dim pMessages As IGPMessages = New GPMessages
        Dim pOutFC As IFeatureClass = Nothing
        Try
            'general validation
            If pArray Is Nothing Then
                ' Lazily fills the parameter definitions on the first call so InternalValidate has
                ' something to compare paramvalues against.
                pArray = Me.ParameterInfo
            End If
            ' InternalValidate performs type and domain checks and yields one message per
            ' parameter in the same order. This is why the custom checks below can replace a
            ' parameter's message by its index.
            pMessages = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            'Se vogliamo possiamo trattare ogni singolo parametro qui
            For pBanInt = 0 To pArray.Count - 1
                pParam = CType(pArray.Element(pBanInt), IGPParameter)
                pOutPar = CType(paramvalues.Element(pBanInt), IGPParameter)
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pOutPar)
                pMessage = pMessages.GetMessage(pBanInt)
                ' Empty values skip the custom checks, so an unfilled optional parameter or a
                ' not-yet-chosen dataset raises nothing here.
                If Not pGPValue.IsEmpty Then
                    ' check pBanint (param index) to execute checks
                    If pBanInt = 0 Then ' input_dataset
                        ' If the input exists on disk, it is decoded to a real feature class and
                        ' tested for Z. Otherwise, for example when it is the output of an earlier
                        ' model step, the value is treated as a feature class description and its
                        ' HasZ flag is checked.
                        If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                            Dim pInput_Dataset As String = pGPValue.GetAsText()
                            If pInput_Dataset.Contains("%") Then
                                pInput_Dataset = ET_Utils.ET_DecodeVars(pInput_Dataset)
                            End If

                            Dim pQueryFilter As IQueryFilter = Nothing
                            CType(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, pInputFC, pQueryFilter)
                            If Not ETCommon.ET_FCHasZ(pInputFC) Then
                                ' Severity 2 replaces this parameter's own message, so the dialog
                                ' marks the input field. Jumping to bye returns at once, leaving
                                ' later parameters unchecked in this pass.
                                pMessages.ReplaceError(pBanInt, 2, pParam.DisplayName & " does not have Z values")
                                GoTo bye
                            End If
                        Else
                            ' If the value is not a feature class description, this cast throws
                            ' and the outer Catch reports it as an "EH" error.
                            Dim pIDEFC As IDEFeatureClass = CType(pGPValue, IDEFeatureClass)
                            If Not pIDEFC.HasZ Then
                                pMessages.ReplaceError(pBanInt, 2, pParam.DisplayName & " does not have Z values")
                                GoTo bye
                            End If
                        End If
                    ElseIf pBanInt = 1 Then 'out_feature_class
                        Dim pOutput_Dataset As String = pGPValue.GetAsText()
                        If pOutput_Dataset.Contains("%") Then
                            pOutput_Dataset = ET_Utils.ET_DecodeVars(pOutput_Dataset)
                        End If
                        ' The classification drives the branch below: "Shapefile", "PGDB" or
                        ' "FGDB" pick a conversion, and any other non-empty text is rejected. An
                        ' empty result leaves the output parameter untouched with no error.
                        Dim sDSType As String = UsedInGP.ET_DatasourceTypeDetail(pOutput_Dataset)
                        If sDSType <> String.Empty Then
                            ' The output schema is seeded from the input parameter at position 0,
                            ' not from the output value, so the output inherits the input's
                            ' attribute fields.
                            Dim pOutDEFCParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                            Dim pOutDEFCGPValue As IGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pOutDEFCParam)
                            Dim pOutDETable As IDETable = CType(pGPUtilities, IGPUtilities).DecodeDETable(pOutDEFCGPValue)
                            ' If the input cannot be decoded as a table description yet,
                            ' validation ends here without describing the output.
                            If pOutDETable Is Nothing Then GoTo bye
                            Dim pOutIDEFC As IDEFeatureClass = CType(pOutDETable, IDEFeatureClass)
                            Dim pFields As IFieldsEdit = CType(pOutDETable.Fields, IFieldsEdit)
                            'clone pFields
                            Dim pClone As IClone = CType(pFields, IClone)
                            ' The field collection is cloned so that the additions below do not
                            ' alter the input's own description.
                            Dim pNewFields As IFieldsEdit = CType(pClone.Clone(), IFieldsEdit)
                            Dim pFieldsTemp As IFields = Nothing
                            If sDSType = "Shapefile" Then   'force to DBF
                                ' Shapefile output gets its fields converted to DBF-compatible
                                ' definitions. The second argument is passed as Nothing.
                                pFieldsTemp = UsedInGP.ET_ConvertToDbfFields2(CType(pNewFields, IFields), Nothing)
                            ElseIf sDSType = "PGDB" Or sDSType = "FGDB" Then
                                Dim bCanOverwrite As Boolean = True
                                ' bCanOverwrite starts True and is handed to the existence check.
                                ' The name is rejected only when the class already exists and the
                                ' flag is False after the call.
                                Dim bFCExists As Boolean = UsedInGP.ET_DoesPGDBFeatureClassExist(pOutput_Dataset, bCanOverwrite)
                                If bFCExists Then
                                    If Not bCanOverwrite Then
                                        pMessages.ReplaceError(pBanInt, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        GoTo bye
                                    End If
                                End If
                                pFieldsTemp = UsedInGP.ET_ConvertToPGDBFields2(CType(pNewFields, IFields))
                            Else
                                pMessages.ReplaceError(pBanInt, 2, pParam.DisplayName & " Unsupported output workspace")
                                GoTo bye
                            End If
                            ' If a conversion returns Nothing, the unconverted clone is kept.
                            If Not pFieldsTemp Is Nothing Then
                                pNewFields = CType(pFieldsTemp, IFieldsEdit)
                            End If
                            'add fields
                            ' real 3D lenght
                            Dim pidx As Long
                            ' FindField returns -1 when a name is absent, so each statistic field
                            ' is added only if missing. An input that already has, say, Max_Z
                            ' keeps its own definition, and repeated validation passes do not
                            ' duplicate fields. These twelve checks all follow the same pattern.
                            pidx = pNewFields.FindField("Length_3D")
                            If pidx = -1 Then
                                Dim pFieldLength As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldLength.Name_2 = "Length_3D"
                                pFieldLength.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldLength)
                            End If
                            ' planar(2D) lenght
                            pidx = pNewFields.FindField("Length_2D")
                            If pidx = -1 Then
                                Dim pFieldLength2D As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldLength2D.Name_2 = "Length_2D"
                                pFieldLength2D.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldLength2D)
                            End If
                            ' max z
                            pidx = pNewFields.FindField("Max_Z")
                            If pidx = -1 Then
                                Dim pFieldMaxZ As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldMaxZ.Name_2 = "Max_Z"
                                pFieldMaxZ.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldMaxZ)
                            End If
                            ' min z
                            pidx = pNewFields.FindField("Min_Z")
                            If pidx = -1 Then
                                Dim pFieldMinZ As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldMinZ.Name_2 = "Min_Z"
                                pFieldMinZ.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldMinZ)
                            End If
                            ' len_up
                            pidx = pNewFields.FindField("Len_Up")
                            If pidx = -1 Then
                                Dim pFieldLenUp As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldLenUp.Name_2 = "Len_Up"
                                pFieldLenUp.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldLenUp)
                            End If
                            ' len_down
                            pidx = pNewFields.FindField("Len_Down")
                            If pidx = -1 Then
                                Dim pFieldLenDown As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldLenDown.Name_2 = "Len_Down"
                                pFieldLenDown.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldLenDown)
                            End If
                            ' h_up
                            pidx = pNewFields.FindField("H_Up")
                            If pidx = -1 Then
                                Dim pFieldHUp As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldHUp.Name_2 = "H_Up"
                                pFieldHUp.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldHUp)
                            End If
                            ' h_down
                            pidx = pNewFields.FindField("H_Down")
                            If pidx = -1 Then
                                Dim pFieldHDown As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldHDown.Name_2 = "H_Down"
                                pFieldHDown.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldHDown)
                            End If
                            ' Max_S_Up
                            pidx = pNewFields.FindField("Max_S_Up")
                            If pidx = -1 Then
                                Dim pFieldMSUp As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldMSUp.Name_2 = "Max_S_Up"
                                pFieldMSUp.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldMSUp)
                            End If
                            ' Max_S_Down
                            pidx = pNewFields.FindField("Max_S_Down")
                            If pidx = -1 Then
                                Dim pFieldMSDown As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldMSDown.Name_2 = "Max_S_Down"
                                pFieldMSDown.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldMSDown)
                            End If
                            ' Av_S_Up
                            pidx = pNewFields.FindField("Av_S_Up")
                            If pidx = -1 Then
                                Dim pFieldASUp As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldASUp.Name_2 = "Av_S_Up"
                                pFieldASUp.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldASUp)
                            End If
                            ' Av_S_Down
                            pidx = pNewFields.FindField("Av_S_Down")
                            If pidx = -1 Then
                                Dim pFieldASDown As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldASDown.Name_2 = "Av_S_Down"
                                pFieldASDown.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                                pNewFields.AddField(pFieldASDown)
                            End If
                            ' The output value is cloned before editing. Its shape type is forced
                            ' to polyline even when the input is polygon, and it is given the new
                            ' fields. It is then packed back into the output parameter so later
                            ' model steps see the final schema.
                            Dim pClone2 As IClone = CType(pGPValue, IClone)
                            Dim pNewGPValue As IGPValue = CType(pClone2.Clone(), IGPValue)
                            Dim pOutFeatureClass As IDEFeatureClass = CType(pNewGPValue, IDEFeatureClass)
                            pOutFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
                            pOutDETable = CType(pOutFeatureClass, IDETable)
                            pOutDETable.Fields = pNewFields
                            pNewGPValue = CType(pOutDETable, IGPValue)
                            CType(pGPUtilities, IGPUtilities).PackGPValue(pNewGPValue, pOutPar)
                        End If
                    ElseIf pBanInt = 2 Then ' linear_precision Long

                    ElseIf pBanInt = 3 Then ' angular_precision Long

                    ElseIf pBanInt = 4 Then ' Nodata Value Double
                        ' The text is converted with CDbl. For example, "-9999" is rejected and
                        ' "0" is accepted. Text that cannot convert throws and ends up as the "EH"
                        ' error from the Catch.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pMessages.ReplaceError(pBanInt, 2, pParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next
' Single exit point that every early GoTo lands on. The accumulated messages, including any
' replaced error, are returned from here.
bye:
            Return pMessages
        Catch ex As Exception
            ' The legacy Err object carries the description of the exception just caught.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function
    ''' <summary>
    ''' Reads the five parameters by position, unpacking model variables where needed. It stops with
    ''' an error if the output exists and overwrite is off. It then builds the command line
    ''' "PolylineZCharacteristics &lt;input&gt; &lt;output&gt; &lt;linear&gt; &lt;angular&gt;
    ''' &lt;nodata&gt;" and runs it, reporting a failed run or any exception as an error message.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pInputFC As IFeatureClass = Nothing
        Dim pOutputFC As String 'output FC full path
        Dim pLinePrecision As Integer
        Dim pAngPrecision As Integer
        Dim pParam As IGPParameter
        Dim pNoDataValue As Double
        Try
            ' first parameter, pick up the z aware features
            pArray = paramvalues
            pParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = pParam.Value

            ' In a model, a parameter can hold a variable instead of a value. Unpacking yields the
            ' actual value before it is decoded or read as text. Every parameter read below
            ' repeats this step.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pInputFC so its dataset path can be put on the command line later.
            CType(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, pInputFC, pQueryFilter)
            ' second parameter, output feature class and its path
            pParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            ' The output path text is forwarded as given, so it must be a location the external
            ' command can write.
            pOutputFC = pGPValue.GetAsText
            'input overwrite enabled
            Dim gpSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' With overwrite enabled, the existing output is deleted before the external command
            ' runs. Otherwise an error is added and execution stops.
            If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                If gpSettings.OverwriteOutput Then
                    message.AddWarning(pOutputFC & " exists. It will be overwritten")
                    CType(pGPUtilities, IGPUtilities).Delete(pGPValue)
                Else
                    message.AddError(2, pOutputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            pParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            ' Blank text falls back to 2, and otherwise the text is converted with CInt. For
            ' example, "5" gives 5 decimal places. The angular precision below follows the same
            ' rule.
            If Len(pGPValue.GetAsText) = 0 Then
                pLinePrecision = 2 ' default value
            Else
                pLinePrecision = CInt(pGPValue.GetAsText)
            End If
            pParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            If Len(pGPValue.GetAsText) = 0 Then
                pAngPrecision = 2 ' default value
            Else
                pAngPrecision = CInt(pGPValue.GetAsText)
            End If
            pParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            ' For example, a blank value gives -1000000000, while "12.5" is used as 12.5. Negative
            ' numbers pass this test, since the non-negative rule is enforced in Validate.
            If IsNumeric(pGPValue.GetAsText) = True Then
                pNoDataValue = CDbl(pGPValue.GetAsText)
            Else
                pNoDataValue = CDbl(-1000000000)
            End If

            Dim sErr As String = "Check log file for details."
            Dim strSyntax As String
            Dim pInpFC As String
            ' Both paths are wrapped in double quotes so that a path containing spaces stays a
            ' single argument. For example, the resulting line is PolylineZCharacteristics "<input
            ' path>" "<output path>" 3 2 -1000000000.
            pInpFC = """" & UsedInGP.ET_GetDatasetPath(pInputFC) & """"
            Dim pOutFC As String
            pOutFC = """" & pOutputFC & """"
            Dim ToolName As String = "PolylineZCharacteristics"
            strSyntax = ToolName & " " & pInpFC & " " & pOutFC & " " & CStr(pLinePrecision) & " " & CStr(pAngPrecision) & " " & CStr(pNoDataValue)
            ' The runner reports success as a Boolean. On False, only a generic error pointing to
            ' the log is added, and no exception is raised.
            Dim bExecuted As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strSyntax)
            If Not bExecuted Then message.AddError(2, "Error occured in " & ToolName & sErr)
        Catch ex As Exception
            ' Any exception is caught here and reported as an error message, not rethrown, so the
            ' framework sees a failed tool rather than a crash.
            message.AddError(2, "Get Z Characteristics error: " & Err.Description)
        End Try
    End Sub

End Class
