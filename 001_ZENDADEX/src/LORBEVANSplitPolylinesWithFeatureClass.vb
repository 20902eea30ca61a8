' Defines a geoprocessing tool with five parameters. They are a polyline input layer, a split
' layer, an output feature class, an optional search tolerance and an optional table of per-field
' update rules. ParameterInfo builds the parameter definitions in a fixed order. Validate caches
' those definitions in the shared pArray field, runs GPUtilities.InternalValidate and then applies
' its own checks per index, shaping the output schema and normalising rule rows. Execute reads the
' same five values by position, settles overwrite and tolerance handling and folds the rule table
' into a field-to-rule dictionary. It then passes everything as one quoted command string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. Both methods address values and messages by index 0 to
' 4, so the parameter order in ParameterInfo must not change independently of them.
Option Explicit On

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Math

''' <summary>
''' Geoprocessing tool that checks its five parameters in Validate, then in Execute builds one
''' command string that is run through LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANSplitPolylinesWithFeatureClass
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Shared scratch value reused by the Validate loop and by Execute; it holds whichever
    ''' parameter value was unpacked last, so no code should rely on it between calls.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Parameter array shared by Validate and Execute. Validate fills it from ParameterInfo only
    ''' while it is Nothing. Execute replaces it with the run-time values it receives, and later
    ''' Validate calls then iterate that array instead.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance serves both methods for unpacking variables, existence checks,
    ''' decoding layers and tables, and deleting existing output.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilities

    Public Property CanRunInBackground As Boolean _
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The value is read from ETCommon.ET_AllowBackground on every get, so whatever is
            ' assigned through the setter never affects the result.
            CanRunInBackground = ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)
            ' Keine Änderung der Voreinstellung
        End Set
    End Property

    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Split Polylines with Feature Class"
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        ' Rückgabe der IName-Schnittstelle für diesen Funktions-Job
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(45), IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1126
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file path is built from the application's directory, so the .chm file has
            ' to be located there for HelpContext 1126 to resolve.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSplitPolylinesWithFeatureClass.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Same text as the class name and as the base name of the metadata file returned
            ' above.
            Return "LORBEVANSplitPolylinesWithFeatureClass"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog is supplied, so the tool uses the standard dialog built from the
            ' parameters in ParameterInfo.
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made; the tool reports itself as licensed in every case.
        Return True
    End Function

    ''' <summary>
    ''' Builds a fresh array on every read. The position of each parameter (0 input, 1 split, 2
    ''' output, 3 tolerance, 4 rules) is the index Validate and Execute use for values and messages.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim pUID As ESRI.ArcGIS.esriSystem.UID
            Dim pArray As ESRI.ArcGIS.esriSystem.IArray
            Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
            Dim pFeatureLayerDomain As IGPFeatureClassDomain

            pUID = New ESRI.ArcGIS.esriSystem.UID
            Try
                ' This UID is used only as the ControlCLSID of the rule table parameter further
                ' down.
                pUID.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                pArray = New ESRI.ArcGIS.esriSystem.Array
                'Parameter 0
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameter

                ' Use a feature layer datatype, which has work space defined.
                pFeatureLayerDomain = New GPFeatureClassDomain
                ' Only polyline feature classes are accepted as input, so the output shape type
                ' copied from the input in Validate is always polyline.
                pFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pGPParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                pGPParam.Domain = pFeatureLayerDomain
                pGPParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer

                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Input Dataset"
                pGPParam.Name = "input_dataset"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)

                'Parameter 1
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' No geometry domain is set here, so the split layer may be of any shape type. A
                ' point split layer makes the tolerance mandatory in both Validate and Execute.
                pGPParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                pGPParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Split dataset"
                pGPParam.Enabled = True
                pGPParam.Name = "split_dataset"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)

                'Parameter 2
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Declared as a DEFeatureClass so Validate can give it a shape type and field list
                ' before the tool runs.
                pGPParam.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                pGPParam.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParam.DisplayName = "Output Feature Class"
                pGPParam.Name = "out_feature_class"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)

                'Parameter 3
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Optional double. Validate rejects negative values, and Execute substitutes 0
                ' when it is left empty and the split layer is not a point layer.
                pGPParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                pGPParam.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Search Tolerance"
                pGPParam.Enabled = True
                pGPParam.Name = "search_tolerance"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pGPParam)

                'Parameter 4
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim pUIDFieldTable As ESRI.ArcGIS.esriSystem.UID
                Dim pGPValTable As IGPValueTable
                Dim pGPFieldValTable As IGPValueTableType
                Dim pGPStdType As IGPDataType
                Dim pGPFltType As IGPDataType
                Dim pGPFldType As IGPDataType

                Dim pGPDel_Rule As IGPCodedValueDomain
                Dim pGPFieldDomain As IGPFieldDomain
                Dim pGPFieldDomainNo As IGPFieldDomain
                Dim pGPCompDomain As IGPCompositeDomain

                pUIDFieldTable = New ESRI.ArcGIS.esriSystem.UIDClass
                ' Control identifier shared by all three columns of the rule table defined below.
                pUIDFieldTable.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                ' Set the string field values to be evaluated
                pGPDel_Rule = New GPCodedValueDomain
                ' All five rule names are offered in the drop-down. Validate then narrows them by
                ' field type: numeric fields keep Copy, Proportion, RangeContinuous and
                ' RangeAddress, and other fields keep Copy, Empty, RangeContinuous and
                ' RangeAddress.
                pGPDel_Rule.AddStringCode("Copy", "Copy")
                pGPDel_Rule.AddStringCode("Empty", "Empty")
                pGPDel_Rule.AddStringCode("Proportion", "Proportion")
                pGPDel_Rule.AddStringCode("RangeContinuous", "RangeContinuous")
                pGPDel_Rule.AddStringCode("RangeAddress", "RangeAddress")

                ' Set the first field domain
                pGPFieldDomain = New GPFieldDomain
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeString)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeString)
                ' Set the second field domain
                pGPFieldDomainNo = New GPFieldDomain
                pGPFieldDomainNo.AddType(esriFieldType.esriFieldTypeDouble)
                pGPFieldDomainNo.AddType(esriFieldType.esriFieldTypeInteger)
                pGPFieldDomainNo.AddType(esriFieldType.esriFieldTypeSingle)
                pGPFieldDomainNo.AddType(esriFieldType.esriFieldTypeString)
                pGPFieldDomainNo.AddType(esriFieldType.esriFieldTypeSmallInteger)
                ' Set the composite domain as the table field control domain
                pGPCompDomain = New GPCompositeDomain
                ' The three domains are added in the same order as the three table columns below:
                ' field, rule, paired field.
                pGPCompDomain.AddDomain(pGPFieldDomain)
                pGPCompDomain.AddDomain(pGPDel_Rule)
                pGPCompDomain.AddDomain(pGPFieldDomainNo)
                ' Create the contents of the pop up tables
                'Create a field value table
                pGPFieldValTable = New GPValueTableType
                pGPStdType = New FieldType
                ' Column 0 is the field, column 1 the rule text and column 2 the paired field;
                ' Validate and Execute read the rows with GetValue using exactly these column
                ' indices.
                pGPFieldValTable.AddDataType(pGPStdType, "Field", 10, pUIDFieldTable)
                pGPFldType = New GPStringType
                pGPFieldValTable.AddDataType(pGPFldType, "Update Rule", 10, pUIDFieldTable)
                pGPFltType = New FieldType
                pGPFieldValTable.AddDataType(pGPFltType, "Paired Field", 10, pUIDFieldTable)
                pGPParam.DataType = pGPFieldValTable
                'Create a field value table
                pGPValTable = New GPValueTable
                ' The initial value table gets the same three data types in the same order, so
                ' even an empty table has columns that line up with the declared type.
                pGPValTable.AddDataType(pGPStdType)
                pGPValTable.AddDataType(pGPFldType)
                pGPValTable.AddDataType(pGPFltType)
                pGPParam.Value = pGPValTable
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Attribute Update Rules"
                pGPParam.Enabled = True
                ' Making the table depend on input_dataset lets its field columns be filled from
                ' the input layer's fields.
                pGPParam.AddDependency("input_dataset")
                pGPParam.Name = "Update_Rules"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPParam.ControlCLSID = pUID
                pGPParam.Domain = pGPCompDomain
                pArray.Add(pGPParam)
                ' Returned only after all five parameters are added; the array order here is the
                ' contract with Validate and Execute.
                ParameterInfo = pArray
            Catch
                ' Any exception while building the parameters yields Nothing. In Validate the call
                ' to pArray.Count then throws, and its catch block reports the exception as an
                ' error.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Starts from the framework's internal validation, then walks the parameters by index in order
    ''' 0 to 4. Non-empty values get per-index checks; for empty values only the tolerance is
    ''' checked. Every custom result overwrites the message at that parameter's index, and an Exit
    ''' For ends all remaining checks for the pass.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPMessages As IGPMessages
        Dim i As Integer
        Dim m As Integer
        Dim n As Integer
        Dim pGPParameter As IGPParameter
        Dim v As IGPParameter
        Dim pClone As IClone
        Dim in_Parameter As IGPParameter
        'Initialize the geoprocessor return messages
        pGPMessages = New GPMessages
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pFeatureClassOut As IFeatureClass = Nothing

        Dim pDETable As IDETable
        Dim pDEFeatureCl As IDEFeatureClass
        Dim pDEFeatureIn As IDEFeatureClass
        Dim pFields As IFields
        Dim pFieldsE As IFieldsEdit
        Dim pFieldsL As IFieldsEdit
        Dim pVarValue As IGPValue
        Dim pFieldGP As IField
        Dim pFieldGPL As IField
        Dim outputFile As String
        Dim out_table As IGPValue
        Dim pMessage As IGPMessage
        Dim OutType As String

        ' Set only in case 1 and read only when the tolerance (index 3) is empty. It works because
        ' index 1 is visited before index 3 in the same loop, and it stays False when the input or
        ' split layer could not be decoded.
        Dim pPointSplit As Boolean
        Try

            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            ' The framework's messages come back one per parameter; the later ReplaceError and
            ' ReplaceMessage calls overwrite entries in this same collection by index.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                pGPParameter = CType(pArray.Element(i), IGPParameter)
                v = CType(paramvalues.Element(i), IGPParameter)
                ' Resolves the parameter value, including any variable, to the underlying GP value
                ' that is tested and read below.
                pGPValue = pGPUtilities.UnpackGPValue(v)
                pMessage = pGPMessages.GetMessage(i)
                If Not pGPValue.IsEmpty() Then
                    Select Case i
                        Case 0
                            ' The input class is decoded only when it exists. Otherwise
                            ' pFeatureClass stays Nothing and case 1 skips its spatial reference
                            ' and point-layer checks.
                            If pGPUtilities.Exists(pGPValue) Then
                                outputFile = pGPValue.GetAsText
                                If outputFile.Contains("%") Then outputFile = ET_Utils.ET_DecodeVars(outputFile)
                                ' DecodeFeatureLayer fills pFeatureClass through its by-reference
                                ' argument; case 1 relies on that for the comparison that follows.
                                Call pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)
                            End If
                        Case 1
                            If pGPUtilities.Exists(pGPValue) Then
                                outputFile = pGPValue.GetAsText
                                If outputFile.Contains("%") Then outputFile = ET_Utils.ET_DecodeVars(outputFile)
                                Call pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClassOut, Nothing)
                                ' Both classes are needed here. The check runs only because the
                                ' input was decoded in the earlier pass for index 0.
                                If Not pFeatureClass Is Nothing Then
                                    Dim pGeoDataset As IGeoDataset = CType(pFeatureClass, IGeoDataset)
                                    Dim pSpatialRef As ISpatialReference = pGeoDataset.SpatialReference
                                    pGeoDataset = CType(pFeatureClassOut, IGeoDataset)
                                    Dim pSpatialRefOut As ISpatialReference = pGeoDataset.SpatialReference
                                    ' A mismatch in geographic coordinate system, as judged by
                                    ' ETCommon.ET_CompareGCS, turns the split layer's message into
                                    ' an error. Validation still continues.
                                    If Not ETCommon.ET_CompareGCS(pSpatialRef, pSpatialRefOut) Then
                                        pGPMessages.ReplaceError(1, esriMessageSeverity.esriMessageSeverityError, "The input and reference datasets should have the same Geographic Coordinate System.")
                                    End If
                                    ' Remembered so that an empty tolerance can be flagged when
                                    ' index 3 is reached in this same pass.
                                    If pFeatureClassOut.ShapeType = esriGeometryType.esriGeometryPoint Then
                                        pPointSplit = True
                                    Else
                                        pPointSplit = False
                                    End If
                                End If
                            End If
                        ' Derives the output schema from the input, but only when
                        ' ET_DatasourceTypeDetail recognises the output path, i.e. returns a
                        ' non-empty type name.
                        Case 2  'Explicit
                            outputFile = pGPValue.GetAsText
                            If outputFile.Contains("%") Then outputFile = ET_Utils.ET_DecodeVars(outputFile)
                            OutType = UsedInGP.ET_DatasourceTypeDetail(outputFile)
                            If OutType <> String.Empty Then
                                in_Parameter = CType(paramvalues.Element(0), IGPParameter)
                                out_table = pGPUtilities.UnpackGPValue(in_Parameter)
                                pDETable = pGPUtilities.DecodeDETable(out_table)
                                ' When the input cannot be decoded as a table, the loop ends here,
                                ' so the tolerance and rule checks are skipped for this pass.
                                If pDETable Is Nothing Then Exit For
                                pDEFeatureIn = CType(pDETable, IDEFeatureClass)
                                pFieldsE = pDETable.Fields
                                ' The input's field collection is cloned so that the conversions
                                ' and the added ET_ID field below do not alter the input's own
                                ' field definitions.
                                pClone = CType(pFieldsE, IClone)
                                pFieldsL = CType(pClone.Clone, IFieldsEdit)
                                pFields = Nothing
                                Select Case OutType
                                    Case "Shapefile"
                                        ' For shapefile output the cloned fields are converted
                                        ' through ET_ConvertToDbfFields2 to fit the dBASE table.
                                        pFields = UsedInGP.ET_ConvertToDbfFields2(CType(pFieldsL, IFields), Nothing)
                                    Case "PGDB", "FGDB"
                                        Dim pExist As Boolean = True
                                        ' If the helper returns True but leaves pExist False, the
                                        ' chosen name is rejected on parameter 2 and the remaining
                                        ' parameters are not checked.
                                        If UsedInGP.ET_DoesPGDBFeatureClassExist(outputFile, pExist) Then
                                            If Not pExist Then
                                                pGPMessages.ReplaceError(2, esriMessageSeverity.esriMessageSeverityError, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                                Exit For
                                            End If
                                        End If
                                        'Return fields for selected target type
                                        pFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pFieldsL, IFields))
                                    Case Else
                                        ' Any workspace type other than Shapefile, PGDB or FGDB is
                                        ' an error on the output parameter and ends the checks.
                                        pGPMessages.ReplaceError(2, esriMessageSeverity.esriMessageSeverityError, pGPParameter.DisplayName & " Unsupported output workspace")
                                        Exit For

                                End Select
                                ' The converted field set replaces the plain clone only when a
                                ' conversion returned one.
                                If Not pFields Is Nothing Then pFieldsL = CType(pFields, IFieldsEdit)

                                ' FindField returns -1 when the name is absent. In that case an
                                ' integer ET_ID field is appended, so the output schema always
                                ' carries it.
                                m = pFieldsL.FindField("ET_ID")
                                If m = -1 Then
                                    Dim pNewField As IFieldEdit = New Field
                                    pNewField.Name_2 = "ET_ID"
                                    pNewField.Type_2 = esriFieldType.esriFieldTypeInteger
                                    pFieldsL.AddField(pNewField)
                                End If

                                ' The output value is cloned and given the input's shape type and
                                ' the prepared fields. It is then packed back into the parameter
                                ' so the dialog sees the expected output schema.
                                pClone = CType(pGPValue, IClone)
                                pVarValue = CType(pClone.Clone, IGPValue)
                                pDEFeatureCl = CType(pVarValue, IDEFeatureClass)
                                pDEFeatureCl.ShapeType = pDEFeatureIn.ShapeType
                                pDETable = CType(pDEFeatureCl, IDETable)
                                pDETable.Fields = pFieldsL
                                pVarValue = CType(pDETable, IGPValue)
                                pGPUtilities.PackGPValue(pVarValue, v)

                            End If
                        Case 3 'table
                            ' The text is converted with CDbl. For example, "-0.5" gives -0.5 and
                            ' sets an error on index 3, while "2" passes. Text that does not
                            ' convert throws and ends in the catch block.
                            If CDbl(pGPValue.GetAsText) < 0 Then
                                pGPMessages.ReplaceError(3, esriMessageSeverity.esriMessageSeverityError, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                            End If
                        ' Normalises each rule row against the input's field list, cloned again
                        ' here so lookups see the same fields as the input layer.
                        Case 4
                            Dim in_Parameter2 As IGPParameter
                            Dim k As Integer
                            in_Parameter = CType(paramvalues.Element(0), IGPParameter)
                            in_Parameter2 = CType(paramvalues.Element(1), IGPParameter)
                            out_table = pGPUtilities.UnpackGPValue(in_Parameter)
                            pVarValue = pGPUtilities.UnpackGPValue(in_Parameter2)
                            outputFile = pVarValue.GetAsText
                            If outputFile.Contains("%") Then outputFile = ET_Utils.ET_DecodeVars(outputFile)
                            OutType = UsedInGP.ET_DatasourceTypeDetail(outputFile)
                            pDETable = pGPUtilities.DecodeDETable(out_table)
                            If pDETable Is Nothing Then Exit For
                            pDEFeatureIn = CType(pDETable, IDEFeatureClass)
                            pFieldsE = pDETable.Fields
                            pClone = CType(pFieldsE, IClone)
                            pFieldsL = CType(pClone.Clone, IFieldsEdit)

                            ' The rule parameter's value is treated as a value table with the
                            ' three columns defined in ParameterInfo.
                            Dim totTable As IGPValueTable = CType(pGPValue, IGPValueTable)
                            Dim CURows As Long = totTable.RecordCount

                            Dim Symbol_Out As String = String.Empty
                            Dim ttsField_Out As String = String.Empty
                            ' Rows with an empty field cell are skipped. Each RemoveRecord below
                            ' is followed by Exit For, so one pass removes at most one row and
                            ' does not check the rows after it.
                            For n = 0 To CURows - 1
                                pVarValue = totTable.GetValue(n, 0)
                                If Not pVarValue.IsEmpty() Then
                                    Symbol_Out = pVarValue.GetAsText()
                                    m = pFieldsL.FindField(Symbol_Out)
                                    If m <> -1 Then
                                        pFieldGP = pFieldsL.Field(m)
                                        ' Geometry fields cannot carry update rules, so the row
                                        ' naming one is removed.
                                        If pFieldGP.Type = esriFieldType.esriFieldTypeGeometry Then
                                            totTable.RemoveRecord(n)
                                            Exit For
                                        Else
                                            ' Rows naming a field that cannot be edited are
                                            ' removed as well.
                                            If Not pFieldGP.Editable Then
                                                totTable.RemoveRecord(n)
                                                Exit For
                                            Else
                                                pVarValue = totTable.GetValue(n, 1)
                                                Dim pOutString As IGPString = New GPString
                                                ' An empty rule cell is filled with Copy and the
                                                ' message for the rule table is cleared.
                                                If pVarValue.IsEmpty Then
                                                    pOutString.Value = "Copy"
                                                    totTable.SetValue(n, 1, pOutString)
                                                    pGPMessages.ReplaceMessage(4, "")
                                                Else
                                                    Symbol_Out = pVarValue.GetAsText
                                                    ' Relies on the esriFieldType order SmallInteger 0,
                                                    ' Integer 1, Single 2, Double 3. A Double field (3)
                                                    ' takes this numeric branch, while a String field
                                                    ' (4) goes to the text branch below.
                                                    If (pFieldGP.Type <= esriFieldType.esriFieldTypeDouble) Then
                                                        'these are Numeric
                                                        If Symbol_Out <> "Copy" And Symbol_Out <> "Proportion" And Symbol_Out <> "RangeContinuous" And Symbol_Out <> "RangeAddress" Then
                                                            pOutString.Value = "Copy"
                                                            totTable.SetValue(n, 1, pOutString)
                                                            pGPMessages.ReplaceMessage(4, "")
                                                        Else
                                                            ' Range rules need a paired field in column 2. It
                                                            ' must exist in the input's fields, or the paired
                                                            ' field error is raised and the checks stop.
                                                            If Symbol_Out = "RangeContinuous" Or Symbol_Out = "RangeAddress" Then
                                                                pVarValue = totTable.GetValue(n, 2)
                                                                ttsField_Out = pVarValue.GetAsText
                                                                k = pFieldsL.FindField(ttsField_Out)
                                                                If k = -1 Then
                                                                    pGPMessages.ReplaceError(4, esriMessageSeverity.esriMessageSeverityError, "Paired field not found")
                                                                    Exit For
                                                                Else
                                                                    pFieldGPL = pFieldsL.Field(k)
                                                                    ' The paired field must also be numeric by the same
                                                                    ' enum order. For example, a String paired field (4)
                                                                    ' is an error.
                                                                    If pFieldGPL.Type > esriFieldType.esriFieldTypeDouble Then
                                                                        pGPMessages.ReplaceError(4, esriMessageSeverity.esriMessageSeverityError, "Numeric paired field required")
                                                                        Exit For
                                                                    Else
                                                                        'showing that it has to be there as warning
                                                                        pGPMessages.ReplaceMessage(4, "")
                                                                    End If
                                                                End If
                                                            Else
                                                                'no Paired Field there for other than "RangeAddress|RangeContinuous" Symbology
                                                                pOutString.Value = ""
                                                                ' For Copy and Proportion the paired column has no
                                                                ' meaning, so it is cleared.
                                                                totTable.SetValue(n, 2, pOutString)
                                                            End If
                                                        End If
                                                    Else
                                                        'basically Text Fields probably not in the list 
                                                        If Symbol_Out <> "Copy" And Symbol_Out <> "Empty" And Symbol_Out <> "RangeContinuous" And Symbol_Out <> "RangeAddress" Then
                                                            pOutString.Value = "Copy"
                                                            totTable.SetValue(n, 1, pOutString)
                                                            pGPMessages.ReplaceMessage(4, "")
                                                        Else
                                                            ' The same paired-field requirement as in the
                                                            ' numeric branch applies when a text field uses a
                                                            ' range rule.
                                                            If Symbol_Out = "RangeContinuous" Or Symbol_Out = "RangeAddress" Then
                                                                pVarValue = totTable.GetValue(n, 2)
                                                                ttsField_Out = pVarValue.GetAsText
                                                                k = pFieldsL.FindField(ttsField_Out)
                                                                If k = -1 Then
                                                                    pGPMessages.ReplaceError(4, esriMessageSeverity.esriMessageSeverityError, "Paired field not found")
                                                                    Exit For
                                                                Else
                                                                    pFieldGPL = pFieldsL.Field(k)
                                                                    If pFieldGPL.Type > esriFieldType.esriFieldTypeDouble Then
                                                                        pGPMessages.ReplaceError(4, esriMessageSeverity.esriMessageSeverityError, "Numeric paired field required")
                                                                        Exit For
                                                                    Else
                                                                        'showing that it has to be there as warning
                                                                        pGPMessages.ReplaceMessage(4, "")
                                                                    End If
                                                                End If
                                                            Else
                                                                'no Paired Field there for other than "RangeAddress|RangeContinuous" Symbology
                                                                pOutString.Value = ""
                                                                totTable.SetValue(n, 2, pOutString)
                                                            End If
                                                        End If
                                                        ' Clears the paired column for every non-range rule
                                                        ' of a text field. This also covers rows that were
                                                        ' just reset to Copy above, which the inner branch
                                                        ' does not clear.
                                                        If Symbol_Out <> "RangeContinuous" And Symbol_Out <> "RangeAddress" Then
                                                            pOutString.Value = ""
                                                            totTable.SetValue(n, 2, pOutString)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' A field name that is not found in the input's fields is
                                        ' removed from the table.
                                        totTable.RemoveRecord(n)
                                        Exit For
                                    End If
                                End If
                            Next
                    End Select
                Else
                    ' For empty values only the tolerance is checked. It becomes an error when
                    ' case 1 found a point split layer in this same pass.
                    Select Case i
                        Case 3
                            If pPointSplit Then
                                pGPMessages.ReplaceError(3, esriMessageSeverity.esriMessageSeverityError, pGPParameter.DisplayName & ":  Search tolerance is required, when the Split layer is a point layer")
                            End If
                    End Select
                End If
            Next

            ' Returns the framework messages with this method's replacements applied.
            Validate = pGPMessages
        Catch
            ' Any exception during the checks is added as an error on index 2 together with its
            ' description.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = pGPMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads the five parameters by position, unpacking any variable first. It resolves the output,
    ''' tolerance and update rules in that order, and stops early with an error when the output
    ''' exists without overwrite permission or a point split layer has no tolerance.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' The shared array now holds the run-time values, so the indices below refer to actual
            ' parameter values, not definitions.
            pArray = paramvalues
            Dim pFeatureClass As IFeatureClass = Nothing
            Dim pFeatureClassOut As IFeatureClass = Nothing
            Dim pGPParameter As IGPParameter
            'Get Input
            pGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParameter.Value
            ' Values passed as geoprocessing variables are unpacked so DecodeFeatureLayer receives
            ' the underlying layer value.
            If TypeOf (pGPValue) Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Call pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)

            pGPParameter = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf (pGPValue) Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Call pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClassOut, Nothing)

            pGPParameter = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf (pGPValue) Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim outputFile As String = pGPValue.GetAsText
            Dim envs As IGeoProcessorSettings
            envs = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted when the overwrite setting is on, with a warning.
            ' Otherwise an error is added and nothing is run.
            If pGPUtilities.Exists(pGPValue) Then
                'Make sure that the output is deleted if overwriting is allowed
                If envs.OverwriteOutput Then
                    message.AddWarning(outputFile & " exists. It will be overwritten")
                    Call pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputFile & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            pGPParameter = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf (pGPValue) Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            'Length, if empty, will be set to 0
            Dim search_tol As Double
            ' An empty tolerance is allowed only when the split layer is not a point layer, and
            ' then becomes 0. Otherwise the text is converted implicitly, so "2.5" gives 2.5 under
            ' a culture using a dot decimal separator.
            If Len(pGPValue.GetAsText) = 0 Then
                If pFeatureClassOut.ShapeType = esriGeometryType.esriGeometryPoint Then
                    message.AddError(2, "Search tolerance is required, when the Split layer is a point layer")
                    Exit Sub
                Else
                    search_tol = 0
                End If
            Else
                search_tol = pGPValue.GetAsText
            End If

            'dictionary for update rules --> all will be copied for the beginning
            Dim pFields As IFields
            Dim pFieldGP As IField
            ' Keyed by the input's field names. Every editable field starts with the rule Copy, so
            ' fields without a row in the rule table are still passed with Copy.
            Dim dictFieldsRules As New Dictionary(Of String, String)
            Dim m As Integer
            pFields = pFeatureClass.Fields
            For m = 0 To pFields.FieldCount - 1
                pFieldGP = pFields.Field(m)
                If pFieldGP.Editable Then
                    dictFieldsRules.Add(pFieldGP.Name, "Copy")
                End If
            Next
            'user_settings: update rules
            pGPParameter = CType(pArray.Element(4), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf (pGPValue) Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim pField As IField
            Dim totTable As IGPValueTable
            Dim pRow As IGPValue
            Dim pFieldCAggrStat As IGPValue
            Dim pFieldCAggrField As IGPValue

            ' Records each field already consumed as a paired field, marked "Pair". A row whose
            ' own field is in this dictionary does not get a range rule.
            Dim dictFieldsRulesO As New Dictionary(Of String, String)

            Dim aggrStat As String
            Dim fieldOut As String
            Dim Setting As String
            Dim ttsField_Out As String = String.Empty
            Dim n As Integer
            Dim e As Integer
            totTable = CType(pGPValue, IGPValueTable)

            ' Rows with an empty field or empty rule cell are ignored, leaving that field at its
            ' default Copy.
            For n = 0 To totTable.RecordCount - 1
                pRow = totTable.GetValue(n, 0)
                If Not pRow.IsEmpty() Then
                    fieldOut = pRow.GetAsText()
                    pFieldCAggrStat = totTable.GetValue(n, 1)
                    If Not pFieldCAggrStat.IsEmpty() Then
                        aggrStat = pFieldCAggrStat.GetAsText()
                        ' For a range rule with a found pair, the rule becomes "Rule|PairName".
                        ' For example, field A with RangeAddress paired with B becomes
                        ' "RangeAddress|B", B is dropped from dictFieldsRules and B is marked
                        ' "Pair". If the pair cell is empty, field A keeps Copy.
                        If (aggrStat = "RangeContinuous" Or aggrStat = "RangeAddress") Then
                            pFieldCAggrField = totTable.GetValue(n, 2)
                            If Not pFieldCAggrField.IsEmpty() Then
                                ttsField_Out = pFieldCAggrField.GetAsText()
                                'Finds input field and aggregation field in Infield
                                e = pFeatureClass.FindField(ttsField_Out)
                                If Not e = -1 Then
                                    pField = pFeatureClass.Fields.Field(e)
                                    ' The name is taken from the field itself, so the command
                                    ' carries the input's own capitalization of the paired field.
                                    ttsField_Out = pField.Name 'in case of different capitalization
                                    'dictionary of aggregate fields for paired aggr field
                                    If Not dictFieldsRulesO.ContainsKey(fieldOut) Then
                                        aggrStat = aggrStat & "|" & ttsField_Out
                                        ' The lookup uses the dictionary's default comparer, which
                                        ' is case-sensitive. The field text from the row must
                                        ' therefore match the input's field name exactly for the
                                        ' rule to be applied.
                                        If dictFieldsRules.ContainsKey(fieldOut) Then
                                            dictFieldsRules(fieldOut) = aggrStat
                                            dictFieldsRulesO(ttsField_Out) = "Pair"
                                            If dictFieldsRules.ContainsKey(ttsField_Out) Then
                                                dictFieldsRules.Remove(ttsField_Out)
                                            End If
                                        End If
                                    End If
                                Else
                                    'If RangeAddress or RangeContinuous selected no Pared Field selected --> return First will be used
                                    dictFieldsRules(fieldOut) = "First"
                                End If
                            End If
                        Else
                            ' Any other rule replaces the default Copy, but only for fields that
                            ' are already keys, that is, editable input fields.
                            If dictFieldsRules.ContainsKey(fieldOut) Then
                                dictFieldsRules(fieldOut) = aggrStat
                            End If
                        End If
                    End If
                Else

                End If
            Next


            ' ET_StringListFromDic serialises the remaining field-rule pairs, and the surrounding
            ' quotes keep the whole list as a single command argument.
            Dim updateRules As String = """" & UsedInGP.stringListFromDic(dictFieldsRules) & """"

            Setting = "Check log file for details."

            Dim funktion As String = "SplitPolylines"
            ' Dataset paths are quoted so that spaces inside them do not split the command into
            ' extra arguments.
            Dim fcName As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            Dim rName As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClassOut) & """"
            Dim ausName As String = """" & outputFile & """"

            ' Produces, for example, SplitPolylines "in" "split" "out" 0 "rules". The tolerance is
            ' written with CStr, so its decimal separator follows the current culture.
            Dim strCmd As String = funktion & " " & fcName & " " & rName & " " & ausName & " " & CStr(search_tol) & " " & updateRules

            ' The command is executed by LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. A False return
            ' adds an error pointing to the log file.
            Dim Ok As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strCmd)
            If Not Ok Then
                message.AddError(2, "Error occured in " & funktion & Setting)
            End If
        Catch
            ' Any exception during parameter reading or the run is reported as a single error with
            ' its description.
            message.AddError(2, "Point Distance error: " & Err.Description)
        End Try
    End Sub
End Class
