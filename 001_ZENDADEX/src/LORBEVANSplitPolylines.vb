' Defines a geoprocessing tool that splits polyline features. Its parameter list, its validation
' and its execution all address the same five parameters by index: input polyline layer, output
' feature class, split option, split tolerance and an attribute update rules table. While the user
' edits, Validate checks the values and builds the output schema from the input fields. Execute
' reads the values, turns the rules table into a field-to-rule dictionary, and passes one quoted
' command line to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The two class fields hold state shared
' between calls, so adding or reordering a parameter means updating ParameterInfo, Validate's
' Select Case and Execute's Element indexes together.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile

Imports ZENDADEX.CYVOVO
Imports System.Runtime.InteropServices.Marshal
Imports System.Text.RegularExpressions


''' <summary>
''' Implementing IGPToolBackground lets the host ask whether the tool may run in the background, as
''' well as use the IGPFunction members.
''' </summary>
Public Class LORBEVANSplitPolylines
    Implements IGPFunction, IGPToolBackground
#Region "Global Variables"
    ''' <summary>
    ''' Scratch value shared by Validate and Execute. Each parameter read overwrites it, so it only
    ''' ever holds the most recently unpacked value.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Stays Nothing until the first Validate call fills it from ParameterInfo. Execute then
    ''' replaces it with the runtime parameter values, so later Validate calls compare against
    ''' those.
    ''' </summary>
    Dim pArray As IArray = Nothing


    ''' <summary>
    ''' One GPUtilities instance serves the whole tool for validating, unpacking, packing, existence
    ''' checks and deletes.
    ''' </summary>
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
#End Region


#Region "Constructors"
    Public Sub New()
        ' Created in the constructor so that Validate and Execute can use it without checking for
        ' Nothing.
        pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
    End Sub

#End Region

    ''' <summary>
    ''' The getter answers from ETCommon.ET_AllowBackground. The setter discards whatever value is
    ''' assigned, so the host cannot change the answer.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property


#Region "IGPFunction Interface Implementations"

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Split Polylines"
        End Get
    End Property

    Public ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(94)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1125
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Builds the help path from the directory of the running application, so the compiled
            ' help file must sit next to the assembly.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            ' Only a file name is returned, with no directory.
            Return "LORBEVANSplitPolylines.xml"
        End Get
    End Property

    Public ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSplitPolylines" 'name has to match the Class name
        End Get
    End Property

    Public ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the host to build its standard dialog from ParameterInfo.
            Return Nothing
        End Get
    End Property

    Public Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            'Create the GP parameters
            Dim parameterArray As IArray
            ' This UID becomes the ControlCLSID of the update rules table below; no other
            ' parameter uses it.
            Dim pUID As ESRI.ArcGIS.esriSystem.IUID = New ESRI.ArcGIS.esriSystem.UID
            Try
                pUID.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                ' The order of the Add calls sets the indices 0 to 4 that Validate and Execute
                ' rely on.
                parameterArray = New Array

                'in_features
                Dim inFeatures As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter

                'Create Geometry Domain for the Input parameter
                Dim inFeatureGeometryDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                ' Limits the input to polyline geometry. No other geometry type is added, so point
                ' and polygon layers fail internal validation.
                inFeatureGeometryDomain.AddType(esriGeometryType.esriGeometryPolyline)

                ' The input is typed as a feature layer, and its value starts as an empty
                ' GPFeatureLayer.
                inFeatures.DataType = New GPFeatureLayerType
                inFeatures.Domain = inFeatureGeometryDomain
                inFeatures.Value = New GPFeatureLayer
                inFeatures.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                inFeatures.DisplayName = "Input Dataset"
                inFeatures.Name = "input_dataset"
                inFeatures.Enabled = True
                inFeatures.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                parameterArray.Add(inFeatures)

                'out_feature_class
                Dim outFC As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' The output starts as an empty DEFeatureClass. Validate case 1 later sets its
                ' shape type and fields from the input.
                outFC.DataType = New DEFeatureClassType
                outFC.Value = New DEFeatureClass

                outFC.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                outFC.DisplayName = "Output Feature Class"
                outFC.Name = "out_feature_class"
                outFC.Enabled = True
                outFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(outFC)

                'split option
                Dim param_split_option As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter

                ' The chosen code is read back as plain text. Execute places it unquoted in the
                ' command line, and Validate and Execute treat "Vertex" as the only option that
                ' works without a tolerance.
                param_split_option.DataType = New GPStringType
                param_split_option.Value = New GPString

                param_split_option.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param_split_option.DisplayName = "Split option"
                param_split_option.Enabled = True

                param_split_option.Name = "split_option"
                param_split_option.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                'Create a GPCodedValueDomain and add the list of options (coded values) to the domain
                Dim pGPCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
                With pGPCodedValueDomain
                    .AddStringCode("Vertex", "Vertex")
                    .AddStringCode("NumberVertices", "NumberVertices")
                    .AddStringCode("NumberIntervals", "NumberIntervals")

                    .AddStringCode("EqualLength", "EqualLength")
                    .AddStringCode("Length", "Length")
                End With

                'Set the parameter's domain to the domain
                param_split_option.Domain = pGPCodedValueDomain
                parameterArray.Add(param_split_option)


                'Split Tolerance
                Dim param_split_tolerance As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter

                ' The tolerance is declared optional, yet Validate and Execute both demand a value
                ' for every split option other than Vertex.
                param_split_tolerance.DataType = New GPDoubleType
                param_split_tolerance.Value = New GPDouble

                param_split_tolerance.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param_split_tolerance.DisplayName = "Split Tolerance"
                param_split_tolerance.Enabled = True

                param_split_tolerance.Name = "split_tolerance"
                param_split_tolerance.ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                parameterArray.Add(param_split_tolerance)

                'Update Rules
                Dim Update_Rules As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' The same UID is passed when each of the three table columns is added.
                Dim uidUpdateList As IUID = New ESRI.ArcGIS.esriSystem.UIDClass

                uidUpdateList.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                ' These rule names are the only ones the Update Rule column offers. Validate
                ' narrows them further by field type.
                Dim UpdateValue_Domain1 As IGPCodedValueDomain = New GPCodedValueDomain
                With UpdateValue_Domain1
                    .AddStringCode("Copy", "Copy")
                    .AddStringCode("Empty", "Empty")
                    .AddStringCode("Proportion", "Proportion")
                    .AddStringCode("RangeContinuous", "RangeContinuous")
                    .AddStringCode("RangeAddress", "RangeAddress")
                End With

                ' Field-type filter for the first column (the field to update). It takes the
                ' numeric types and String.
                Dim fieldDomain1 As IGPFieldDomain = New GPFieldDomain
                fieldDomain1.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeString)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeString)

                ' Field-type filter for the third column (the paired field), with the same numeric
                ' types and String.
                Dim fieldDomain2 As IGPFieldDomain = New GPFieldDomain
                fieldDomain2.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomain2.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain2.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain2.AddType(esriFieldType.esriFieldTypeString)
                fieldDomain2.AddType(esriFieldType.esriFieldTypeSmallInteger)

                ' The domains are added in column order (field, rule, paired field), so each
                ' filter matches its column.
                Dim cd As IGPCompositeDomain = New GPCompositeDomain
                cd.AddDomain(fieldDomain1)
                cd.AddDomain(UpdateValue_Domain1)
                cd.AddDomain(fieldDomain2)

                'Define the structure for the geoprocessing value table.
                Dim valueTableType As IGPValueTableType
                valueTableType = New GPValueTableType

                ' The columns are Field, Update Rule and Paired Field. Validate and Execute read
                ' them by position 0, 1 and 2.
                Dim stringtype As IGPDataType = New FieldType
                valueTableType.AddDataType(stringtype, "Field", 10, uidUpdateList) 'displayorder 10
                Dim doubletype As IGPDataType = New GPStringType
                valueTableType.AddDataType(doubletype, "Update Rule", 10, uidUpdateList) 'displayorder 10
                Dim stringtype2 As IGPDataType = New FieldType
                valueTableType.AddDataType(stringtype2, "Paired Field", 10, uidUpdateList) 'displayorder 10

                Update_Rules.DataType = valueTableType

                ' The initial table value is given the same three column types, so rows added in
                ' the dialog have the expected structure.
                Dim valueTable As IGPValueTable = New GPValueTable
                valueTable.AddDataType(stringtype)
                valueTable.AddDataType(doubletype)
                valueTable.AddDataType(stringtype2)

                Update_Rules.Value = valueTable
                Update_Rules.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                Update_Rules.DisplayName = "Attribute Update Rules"
                Update_Rules.Enabled = True

                ' The dependency on input_dataset lets the Field and Paired Field columns list the
                ' input layer's fields.
                Update_Rules.AddDependency("input_dataset")
                Update_Rules.Name = "Update_Rules"
                Update_Rules.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' The update rules table is the only parameter given the custom control UID
                ' created at the top of this property.
                Update_Rules.ControlCLSID = pUID
                Update_Rules.Domain = cd

                parameterArray.Add(Update_Rules)

                Return parameterArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's internal validation, then walks declared parameters and supplied values
    ''' side by side by index. It adds tool-specific checks, builds the output schema and corrects
    ''' rows in the rules table. The messages returned are indexed per parameter, which is why
    ''' ReplaceError and ReplaceMessage take iParam.
    ''' </summary>
    Public Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pFClass As IFeatureClass = Nothing
        Dim pGPMessages As IGPMessages = New GPMessages
        Try
            'Internally validate paramvalues
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' InternalValidate supplies the baseline messages. The checks below overwrite entries
            ' in this collection instead of adding new ones.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pParam As IGPParameter
            Dim pParam2 As IGPParameter
            Dim pMessage As IGPMessage

            ' This assumes paramvalues has at least as many elements as pArray, in the same order.
            For iParam As Integer = 0 To pArray.Count - 1
                pParam = pArray.Element(iParam)
                pParam2 = paramvalues.Element(iParam)

                ' UnpackGPValue resolves model variables to their actual values before they are
                ' inspected.
                pGPValue = pGPUtilities.UnpackGPValue(pParam2)
                pMessage = pGPMessages.GetMessage(iParam)

                ' Empty values skip the Select Case. Only an empty tolerance (index 3) gets a
                ' further check, in the Else branch.
                If pGPValue.IsEmpty = False Then
                    Select Case iParam

                        Case 0
                            Dim myValue As String
                            If pGPUtilities.Exists(pGPValue) Then
                                myValue = pGPValue.GetAsText()
                                If myValue.Contains("%") = True Then
                                    myValue = ET_Utils.ET_DecodeVars(myValue)
                                End If
                            End If


                        ' When the output path resolves to a known workspace type, the output's
                        ' field list is derived from the input's fields so the dialog and later
                        ' tools see the schema.
                        Case 1
                            Dim myString As String
                            myString = pGPValue.GetAsText()
                            If myString.Contains("%") = True Then
                                myString = ET_Utils.ET_DecodeVars(myString)
                            End If
                            ' An empty result means the output text was not recognised as a
                            ' datasource, and no schema is built.
                            Dim strDatasourceType As String = UsedInGP.ET_DatasourceTypeDetail(myString)
                            If strDatasourceType <> String.Empty Then
                                Dim inFeature As IGPParameter = paramvalues.Element(0)
                                Dim gpInputDataset As IGPValue = pGPUtilities.UnpackGPValue(inFeature)
                                Dim pDEFeatClass As IDETable = pGPUtilities.DecodeDETable(gpInputDataset)
                                ' With no decodable input, validation stops for every remaining
                                ' parameter, including the rules table.
                                If pDEFeatClass Is Nothing Then Exit For
                                Dim pFCDef As IDEFeatureClass = pDEFeatClass
                                Dim pOutFields As IFieldsEdit = pDEFeatClass.Fields
                                Dim pClone As IClone = pOutFields
                                ' The input field collection is cloned so the conversions and the
                                ' ET_ID addition below never change the input definition.
                                Dim pFieldsEdit As IFieldsEdit = pClone.Clone

                                Dim pFields As IFields = Nothing

                                ' Shapefile outputs get their fields converted to dBASE-compatible
                                ' definitions. PGDB and FGDB outputs are converted separately.
                                If strDatasourceType = "Shapefile" Then
                                    pFields = UsedInGP.ET_ConvertToDbfFields2(pFieldsEdit, Nothing)
                                ElseIf strDatasourceType = "PGDB" Or strDatasourceType = "FGDB" Then
                                    Dim boolCheckFC As Boolean = True

                                    ' boolCheckFC goes in as True and is read after the call. The
                                    ' name is rejected only when the call reports that the class
                                    ' exists and the flag comes back False.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(myString, boolCheckFC) = True Then
                                        If boolCheckFC = False Then
                                            pGPMessages.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    pFields = UsedInGP.ET_ConvertToPGDBFields2(pFieldsEdit)
                                Else
                                    ' Any workspace type other than Shapefile, PGDB or FGDB is
                                    ' rejected, and validation of later parameters stops.
                                    pGPMessages.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, pParam.DisplayName & " Unsupported output workspace")
                                    Exit For
                                End If

                                ' If a conversion returns Nothing, the unconverted clone is kept
                                ' as the output schema.
                                If (Not (pFields Is Nothing)) Then
                                    pFieldsEdit = pFields
                                End If

                                ' Adds an integer ET_ID field only when none exists, so an input
                                ' that already has ET_ID does not get a duplicate.
                                Dim idx As Integer = pFieldsEdit.FindField("ET_ID")
                                If idx = -1 Then
                                    Dim pField As IFieldEdit = New Field
                                    pField.Name = "ET_ID"
                                    pField.Type = esriFieldType.esriFieldTypeInteger
                                    pFieldsEdit.AddField(pField)
                                End If

                                ' The output value is cloned before it is changed. The clone gets
                                ' the input's shape type and the derived fields, and is then
                                ' packed back into the output parameter.
                                pClone = pGPValue
                                Dim pOutput As IGPValue = pClone.Clone
                                Dim pDEF As IDEFeatureClass = pOutput
                                pDEF.ShapeType = pFCDef.ShapeType
                                pDEFeatClass = pDEF
                                pDEFeatClass.Fields = pFieldsEdit
                                pOutput = pDEFeatClass
                                pGPUtilities.PackGPValue(pOutput, pParam2)
                            End If
                        ' The split option needs no check beyond its coded value domain.
                        Case 2
                        Case 3
                            ' CDbl throws on text that is not numeric, and the outer Catch reports
                            ' it. For example, -5 is rejected here, while 0 passes.
                            If CDbl(pGPValue.GetAsText()) < 0 Then
                                pGPMessages.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, pParam.DisplayName & ":  Negative values are not allowed!")
                            End If

                        ' Checks each row of the update rules table against the input schema. Rows
                        ' are corrected in place: missing rules default to Copy, rules the field
                        ' type cannot use become Copy, and paired fields are checked or cleared.
                        Case 4
                            Dim gpInputDataset As IGPValue
                            Dim resultValue As IGPValue

                            Dim pFieldSub As IField
                            Dim pFieldMatch As IField

                            Dim fieldName, newText, pairField As String
                            Dim nField, nFieldMatch As Integer
                            Dim pDEFeatClass As IDETable
                            Dim pFCDef As IDEFeatureClass

                            ' The input and output values are read straight from paramvalues
                            ' instead of from the loop's current parameter.
                            Dim pGPInputDataset As IGPParameter = paramvalues.Element(0)
                            Dim pGPParameter As IGPParameter = paramvalues.Element(1)

                            gpInputDataset = pGPUtilities.UnpackGPValue(pGPInputDataset)
                            resultValue = pGPUtilities.UnpackGPValue(pGPParameter)
                            newText = resultValue.GetAsText()

                            If newText.Contains("%") = True Then
                                newText = ET_Utils.ET_DecodeVars(newText)
                            End If
                            Dim strDatasourceType As String = UsedInGP.ET_DatasourceTypeDetail(newText)

                            pDEFeatClass = pGPUtilities.DecodeDETable(gpInputDataset)

                            If pDEFeatClass Is Nothing Then Exit For

                            pFCDef = pDEFeatClass
                            Dim pOutFields As IFieldsEdit = pDEFeatClass.Fields
                            Dim pClone As IClone = pOutFields
                            ' Field lookups use a clone of the input fields, so nothing done here
                            ' changes the input.
                            Dim pFieldsEdit As IFieldsEdit = pClone.Clone

                            'Unpack fields input
                            Dim pValueTable As IGPValueTable
                            ' Here pGPValue is the rules table itself, because this branch runs
                            ' only for index 4.
                            pValueTable = pGPValue 'Value Table containing the Name of the field to update and Update Rule

                            'GP string
                            Dim pGPString As IGPString
                            Dim update_type As String = String.Empty
                            pairField = String.Empty

                            'Step through the GPValueTable
                            For rowIterator As Integer = 0 To pValueTable.RecordCount - 1
                                Dim cellValue As IGPValue
                                cellValue = pValueTable.GetValue(rowIterator, 0)

                                If cellValue.IsEmpty = False Then
                                    fieldName = cellValue.GetAsText()
                                    nField = pFieldsEdit.FindField(fieldName)
                                    If nField <> -1 Then
                                        pFieldSub = pFieldsEdit.Field(nField)
                                        If pFieldSub.Type <> esriFieldType.esriFieldTypeGeometry Then
                                            ' A rule on a non-editable field is dropped, because
                                            ' the output could not receive the value.
                                            If pFieldSub.Editable = False Then
                                                pValueTable.RemoveRecord(rowIterator)
                                                Exit For
                                            End If
                                            Dim pRateCell As IGPValue
                                            pRateCell = pValueTable.GetValue(rowIterator, 1)
                                            pGPString = New GPString
                                            ' An empty rule cell is filled with Copy, which is
                                            ' also the default Execute gives every editable field.
                                            If pRateCell.IsEmpty = True Then
                                                pGPString.Value = "Copy"
                                                pValueTable.SetValue(rowIterator, 1, pGPString)
                                                pGPMessages.ReplaceMessage(iParam, "")
                                            Else
                                                update_type = pRateCell.GetAsText
                                                ' In the esriFieldType enumeration, values 0 to 3
                                                ' are SmallInteger, Integer, Single and Double, so
                                                ' this branch covers numeric fields.
                                                If pFieldSub.Type <= 3 Then
                                                    ' Numeric fields accept Copy, Proportion and the two
                                                    ' range rules. Empty is not in this list, so a
                                                    ' numeric field set to Empty is changed to Copy.
                                                    If update_type <> "Copy" And
                                                        update_type <> "Proportion" And
                                                        update_type <> "RangeContinuous" And
                                                        update_type <> "RangeAddress" Then
                                                        pGPString.Value = "Copy"
                                                        pValueTable.SetValue(rowIterator, 1, pGPString)
                                                        pGPMessages.ReplaceMessage(iParam, "")
                                                    Else
                                                        ' Range rules need a paired field that exists and is
                                                        ' numeric, read from the third column.
                                                        If update_type = "RangeContinuous" Or update_type = "RangeAddress" Then
                                                            Dim pFunctionCell As IGPValue
                                                            pFunctionCell = pValueTable.GetValue(rowIterator, 2)
                                                            pairField = pFunctionCell.GetAsText
                                                            nFieldMatch = pFieldsEdit.FindField(pairField)
                                                            If nFieldMatch = -1 Then
                                                                pGPMessages.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, "Paired field not found")
                                                                Exit For
                                                            Else
                                                                pFieldMatch = pFieldsEdit.Field(nFieldMatch)
                                                                ' A paired field whose type value is above 3 is not
                                                                ' numeric, so it is rejected.
                                                                If pFieldMatch.Type > 3 Then
                                                                    pGPMessages.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, "Numeric paired field required")
                                                                    Exit For
                                                                Else
                                                                    pGPMessages.ReplaceMessage(iParam, "")
                                                                End If
                                                            End If
                                                        Else
                                                            ' Any other rule has no paired field, so the third
                                                            ' column is blanked.
                                                            pGPString.Value = ""
                                                            pValueTable.SetValue(rowIterator, 2, pGPString)
                                                        End If
                                                    End If
                                                Else
                                                    ' Non-numeric fields accept Copy, Empty and the two
                                                    ' range rules. For example, a String field set to
                                                    ' Proportion is changed to Copy.
                                                    If update_type <> "Copy" And
                                                    update_type <> "Empty" And
                                                    update_type <> "RangeContinuous" And
                                                    update_type <> "RangeAddress" Then
                                                        pGPString.Value = "Copy"
                                                        pValueTable.SetValue(rowIterator, 1, pGPString)
                                                        pGPMessages.ReplaceMessage(iParam, "")
                                                    Else
                                                        If update_type = "RangeContinuous" Or update_type = "RangeAddress" Then
                                                            Dim pFunctionCell As IGPValue
                                                            pFunctionCell = pValueTable.GetValue(rowIterator, 2)
                                                            pairField = pFunctionCell.GetAsText
                                                            nFieldMatch = pFieldsEdit.FindField(pairField)
                                                            If nFieldMatch = -1 Then
                                                                pGPMessages.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, "Paired field not found")
                                                                Exit For
                                                            Else
                                                                pFieldMatch = pFieldsEdit.Field(nFieldMatch)
                                                                If pFieldMatch.Type > 3 Then
                                                                    pGPMessages.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, "Numeric paired field required")
                                                                    Exit For
                                                                Else
                                                                    pGPMessages.ReplaceMessage(iParam, "")
                                                                End If
                                                            End If
                                                        Else
                                                            pGPString.Value = ""
                                                            pValueTable.SetValue(rowIterator, 2, pGPString)
                                                        End If
                                                    End If
                                                    ' This blanks the paired field again for every
                                                    ' non-range rule. That includes a row just forced to
                                                    ' Copy, because update_type still holds the rule
                                                    ' that was rejected.
                                                    If update_type <> "RangeContinuous" And update_type <> "RangeAddress" Then
                                                        pGPString.Value = ""
                                                        pValueTable.SetValue(rowIterator, 2, pGPString)
                                                    End If

                                                End If 'Update type
                                            End If
                                        Else
                                            ' Geometry fields cannot take an update rule, so the
                                            ' row is removed.
                                            pValueTable.RemoveRecord(rowIterator)
                                            Exit For
                                        End If
                                    Else
                                        ' A row naming a field the input does not have is removed.
                                        pValueTable.RemoveRecord(rowIterator)
                                        Exit For
                                    End If
                                End If
                            Next
                    End Select
                Else
                    ' An empty tolerance is an error only when a split option other than Vertex is
                    ' chosen. For example, Length with no tolerance is flagged, while Vertex, or
                    ' no option yet, passes.
                    If iParam = 3 Then
                        Dim pOptionParam As IGPParameter = paramvalues.Element(2)
                        Dim pOptionValue As IGPValue = pGPUtilities.UnpackGPValue(pOptionParam)
                        Dim strOption As String = pOptionValue.GetAsText()
                        If strOption <> String.Empty And strOption <> "Vertex" Then
                            pGPMessages.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, pParam.DisplayName & ":  Value is required for the selected option")
                        End If
                    End If
                End If
            Next
            ' The function's return variable is assigned instead of using Return. This is the only
            ' way out of the Try block when nothing throws.
            IGPFunction_Validate = pGPMessages
        Catch
            ' Any exception in the checks above is reported as an error, and the messages gathered
            ' so far are still returned.
            pGPMessages.AddError(2, ("EH " & Err.Description & " Validate"))
            IGPFunction_Validate = pGPMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads the five parameter values in order, handles overwriting of an existing output, and
    ''' checks the tolerance against the split option. It then builds the attribute rule list and
    ''' runs the split through LORBEVAN_RunVELVONO. Failures are reported through message, not
    ''' thrown.
    ''' </summary>
    Public Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFClass As IFeatureClass = Nothing
        Dim OutWards As String
        Dim step_success As Boolean
        Try
            ' Stores the runtime values in the shared pArray, so later Validate calls on this
            ' instance will use them.
            pArray = paramvalues

            'Input Dataset
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            ' Values that arrive as model variables are unpacked first. Every parameter read below
            ' repeats this step.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            'Return the feature class and Query Filter
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, Nothing)

            'Output parameter
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim outFC As String = pGPValue.GetAsText

            'OverWrite Parameter
            Dim pGPSettings As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings
            pGPSettings = envMgr
            ' If the output exists, it is deleted when overwriting is allowed. Otherwise the tool
            ' stops with an error before any splitting is done.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput = True Then
                    message.AddWarning(outFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            'Split Option
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim in_split_option_value As String
            in_split_option_value = pGPValue.GetAsText

            'Split Tolerance
            pParam = pArray.Element(3)

            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim in_split_tolerance_value As Double
            ' Vertex needs no tolerance, so an empty or non-numeric value becomes 0. Any other
            ' option stops with an error. For example, Vertex with an empty value gives 0, and
            ' Length with the text abc stops.
            If pGPValue.IsEmpty() Then
                If in_split_option_value <> "Vertex" Then
                    message.AddError(2, "Numeric value expected for the split tolerance")
                    Exit Sub
                End If
                in_split_tolerance_value = 0
            ElseIf IsNumeric(pGPValue.GetAsText) Then
                ' The numeric text is converted to Double through Visual Basic's implicit
                ' conversion.
                in_split_tolerance_value = pGPValue.GetAsText
            Else
                If in_split_option_value <> "Vertex" Then
                    message.AddError(2, "Numeric value expected for the split tolerance")
                    Exit Sub
                End If
                in_split_tolerance_value = 0
            End If

            Dim OutFC_Attribute_Rule1 As String
            Dim Function1 As String
            Dim clsname As String

            'Loop through all fields and prefill them with "Copy"
            Dim OutFC_Attribute_Rule As String
            ' Every editable input field starts with the rule Copy. A non-editable field never
            ' gets an entry from this loop.
            Dim pRules As New Dictionary(Of String, String)
            Dim pFieldsEdit As IFields
            pFieldsEdit = pFClass.Fields
            For iField As Integer = 0 To pFieldsEdit.FieldCount - 1
                Dim pfield As IField = pFieldsEdit.Field(iField)
                If pfield.Editable Then
                    pRules.Add(pfield.Name, "Copy")
                End If
            Next

            'Update_Rules
            pParam = pArray.Element(4)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim field1 As String

            Dim nFieldMatch As Integer
            Dim pFieldMatch As IField

            'Unpack fields input
            Dim pRulesDict As New Dictionary(Of String, String)
            Dim Pair = String.Empty
            Dim pValueTable As IGPValueTable
            pValueTable = pGPValue 'Value Table containing the Name of the field to update and Update Rule

            Dim pRateCell As IGPValue
            Dim pPairCell1 As IGPValue

            Dim cellValue As IGPValue
            Dim update_type As String

            'Step through the GPValueTable
            For rowIterator As Integer = 0 To pValueTable.RecordCount - 1
                cellValue = pValueTable.GetValue(rowIterator, 0)
                If cellValue.IsEmpty = False Then
                    field1 = cellValue.GetAsText()

                    pPairCell1 = pValueTable.GetValue(rowIterator, 1)
                    If pPairCell1.IsEmpty = False Then
                        update_type = pPairCell1.GetAsText

                        ' A range rule also needs a non-empty paired field in the third column. If
                        ' it is empty, the row changes nothing.
                        If update_type = "RangeContinuous" Or update_type = "RangeAddress" Then
                            pRateCell = pValueTable.GetValue(rowIterator, 2)
                            If pRateCell.IsEmpty = False Then
                                Pair = pRateCell.GetAsText
                                nFieldMatch = pFClass.FindField(Pair)
                                If nFieldMatch <> -1 Then
                                    pFieldMatch = pFClass.Fields.Field(nFieldMatch)
                                    ' Pair is replaced by the name as the feature class stores it,
                                    ' so later lookups use that spelling.
                                    Pair = pFieldMatch.Name

                                    If pRulesDict.ContainsKey(field1) = False Then

                                        ' The rule carries its pair after a pipe. For example, a
                                        ' row with FROM_L, RangeAddress and TO_L gives FROM_L the
                                        ' rule RangeAddress|TO_L.
                                        update_type = update_type & "|" & Pair

                                        If pRules.ContainsKey(field1) Then
                                            pRules(field1) = update_type
                                            pRulesDict(Pair) = "Pair"
                                            ' The paired field's own Copy entry is removed, so
                                            ' TO_L in the example above gets no separate rule.
                                            If pRules.ContainsKey(Pair) Then
                                                pRules.Remove(Pair)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' When the paired field is not found, the field's rule becomes
                                    ' First. This assignment also adds the field if it had no
                                    ' default entry.
                                    pRules(field1) = "First"
                                End If
                            End If
                        Else
                            ' A non-range rule applies only to fields that still have an entry, so
                            ' non-editable fields and fields removed as pairs are left out.
                            If pRules.ContainsKey(field1) Then
                                pRules(field1) = update_type
                            End If
                        End If
                    End If
                Else
                End If

            Next

            ' The dictionary is turned into a single string and wrapped in double quotes, so it
            ' reaches the runner as one argument.
            OutFC_Attribute_Rule = UsedInGP.stringListFromDic(pRules)
            OutFC_Attribute_Rule1 = """" & OutFC_Attribute_Rule & """"
            'Run the Splitting Polylines Method
            OutWards = "Check log file for details."
            clsname = "SplitPolylines"
            ' The input path and output name are quoted, so paths containing spaces stay single
            ' arguments.
            Dim inFC2 = """" & UsedInGP.ET_GetDatasetPath(pFClass) & """"
            Dim outFC2 = """" & outFC & """"
            ' Arguments are separated by spaces in a fixed order: class name, input, output,
            ' option, tolerance, rules. For example, the Length option with tolerance 50 puts
            ' Length 50 between the output and the rules.
            Function1 = clsname & " " & inFC2 & " " & outFC2 & " " & in_split_option_value & " " & in_split_tolerance_value & " " & OutFC_Attribute_Rule1
            step_success = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(Function1)
            ' A False result from the runner becomes a tool error that points the user to the log
            ' file.
            If Not step_success Then
                message.AddError(2, "Error occured in " & clsname & ". " & OutWards)
            End If


        Catch
            ' Any exception in the steps above is reported as a tool error with its description,
            ' and nothing is rethrown.
            message.AddError(2, "Split Polylines error: " & Err.Description)
        End Try
    End Sub

#End Region

End Class
