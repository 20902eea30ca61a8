' Geoprocessing tool that collects field redefinitions (new name, type, width and precision) for
' an input feature layer and sends them, with an output feature class path, to an external run
' call. ParameterInfo declares three parameters in a fixed order: the input layer, the output
' feature class, and a five-column value table of source name, new name, type, width and
' precision. Validate and Execute read all three by those positions. Validate first lets
' GPUtilities run the standard checks. It then builds a preview schema for the output and checks
' each table row, filling in default widths and precisions and flagging bad or duplicate names.
' Execute rebuilds the field list from the input feature class, applies the rows, and hands one
' quoted command line to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, reporting an error if that call
' returns False.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' The fields below are shared by Validate and Execute on the same instance, so whatever one call
''' leaves in them carries over into the next call.
''' </summary>
Public Class LORBEVANRedefineFields : Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch value that every pass of Validate and Execute overwrites before reading, so its
    ''' content between calls carries no meaning.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is Nothing. Execute replaces it with the
    ''' runtime parameter values, so any Validate run after an Execute uses those values as its
    ''' definitions.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' One utilities object per tool instance, used to unpack, pack, decode, test and delete
    ''' geoprocessing values.
    ''' </summary>
    Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

    ''' <summary>
    ''' The setter ignores its value, so whether the tool may run in the background is whatever
    ''' ETCommon.ET_AllowBackground returns each time the property is read.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)
            ' Ignore value passed in
        End Set
    End Property
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            IGPFunction_DisplayName = "Redefine Fields"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            IGPFunction_FullName = LORBEVANUtils.CreateFunctionNames(131)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            IGPFunction_HelpContext = 1109
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file path is built from the directory the application runs from, so the
            ' file must be shipped alongside it.
            IGPFunction_HelpFile = My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            IGPFunction_MetadataFile = "LORBEVANRedefineFields.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            IGPFunction_Name = "LORBEVANRedefineFields"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            IGPFunction_DialogCLSID = Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function
    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Always reports licensed, so no licence check stands between the user and Execute.
        Return True
    End Function
    ''' <summary>
    ''' Builds a new array of the three parameter definitions on every read. Validate and Execute
    ''' address them as elements 0, 1 and 2, so the order of the Add calls must not change. Any
    ''' exception returns Nothing instead of a partial array.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim parameters As IArray
            Dim parameter As IGPParameterEdit
            Dim classExtension As UID = New UIDClass
            Try
                ' Control used to edit the value-table parameter; it is assigned as that
                ' parameter's ControlCLSID further down.
                classExtension.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                parameters = New ESRI.ArcGIS.esriSystem.Array
                '
                parameter = New GPParameter
                ' Parameter 0, the input layer; its Name is what the value table's dependency
                ' refers to, so the two strings must match.
                With parameter
                    .DataType = New GPFeatureLayerType
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameters.Add(parameter)
                '
                parameter = New GPParameter
                ' Parameter 1, the output feature class; Validate replaces its value with a copy
                ' carrying the preview field list and shape type.
                With parameter
                    .DataType = New DEFeatureClassType
                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameters.Add(parameter)
                '
                parameter = New GPParameter
                Dim valueTable As IGPValueTable
                Dim nameFieldDataType, newNameFieldDataType, fieldTypeDataType, FieldWidthDataType, FieldPrecisionDataType As IGPDataType
                Dim paramDomain As IGPCompositeDomain
                Dim valueTableDef As IGPValueTableType
                Dim classExtensionNames As UID = New UIDClass
                ' Passed along with every column definition of the value table below.
                classExtensionNames.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                ' Allowed texts for the Type column. Validate compares the chosen text against the
                ' literal REAL, so these codes must keep this spelling.
                Dim CodedValDom As IGPCodedValueDomain = New GPCodedValueDomain
                'fieldTypeDomain
                CodedValDom.AddStringCode("STRING", "STRING")
                CodedValDom.AddStringCode("INTEGER", "INTEGER")
                CodedValDom.AddStringCode("REAL", "REAL")
                CodedValDom.AddStringCode("DATE", "DATE")
                '
                Dim integerLongDom As IGPFieldDomain = New GPFieldDomain
                ' Limits the Name column to numeric, text and date fields. Validate and Execute
                ' still skip geometry, blob, raster, OID, GlobalID and GUID fields if one gets
                ' through.
                integerLongDom.AddType(esriFieldType.esriFieldTypeDouble)
                integerLongDom.AddType(esriFieldType.esriFieldTypeInteger)
                integerLongDom.AddType(esriFieldType.esriFieldTypeSingle)
                integerLongDom.AddType(esriFieldType.esriFieldTypeString)
                integerLongDom.AddType(esriFieldType.esriFieldTypeSmallInteger)
                integerLongDom.AddType(esriFieldType.esriFieldTypeString)
                integerLongDom.AddType(esriFieldType.esriFieldTypeDate)
                Dim longDom As IGPNumericDomain
                longDom = New GPNumericDomain
                ' Width and Precision must be given and must lie between 0 and 255 inclusive, so that
                ' the width of a 254- or 255-character text field fits.
                longDom.AllowEmpty = False
                longDom.LowLimit = 0
                longDom.LowLimitInclusive = True
                longDom.SetHighLimit(True, 255)
                ' The domains line up with the five columns added below, in the same order: field
                ' types for Name, none for New Name, the coded types for Type, and the same 0 to
                ' 255 range for Width and Precision.
                paramDomain = New GPCompositeDomain
                paramDomain.AddDomain(integerLongDom)
                paramDomain.AddDomain(Nothing)
                paramDomain.AddDomain(CodedValDom)
                paramDomain.AddDomain(longDom)
                paramDomain.AddDomain(longDom)
                '
                valueTableDef = New GPValueTableType
                nameFieldDataType = New FieldType
                ' Name is a field-type column, so its choices come from the dataset this parameter
                ' depends on.
                valueTableDef.AddDataType(nameFieldDataType, "Name", 10, classExtensionNames)
                newNameFieldDataType = New GPStringType
                valueTableDef.AddDataType(newNameFieldDataType, "New Name", 10, classExtensionNames)
                fieldTypeDataType = New GPStringType
                valueTableDef.AddDataType(fieldTypeDataType, "Type", 10, classExtensionNames)
                FieldWidthDataType = New GPLongType
                valueTableDef.AddDataType(FieldWidthDataType, "Width", 10, classExtensionNames)
                FieldPrecisionDataType = New GPLongType
                valueTableDef.AddDataType(FieldPrecisionDataType, "Precision", 10, classExtensionNames)
                parameter.DataType = valueTableDef
                ' The initial empty table lists the same data types in the same order as the
                ' definition, so its columns match the definition's.
                valueTable = New GPValueTable
                valueTable.AddDataType(nameFieldDataType)
                valueTable.AddDataType(newNameFieldDataType)
                valueTable.AddDataType(fieldTypeDataType)
                valueTable.AddDataType(FieldWidthDataType)
                valueTable.AddDataType(FieldPrecisionDataType)
                parameter.Value = valueTable
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Fields to Redefine"
                parameter.Enabled = True
                ' Ties the field list to parameter 0, so the Name choices follow whichever input
                ' layer is chosen.
                parameter.AddDependency("input_dataset")
                parameter.Name = "Fields_to_Redefine"
                ' Optional: with no rows, Execute still sends every editable field unchanged in
                ' the command's field list.
                parameter.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                parameter.ControlCLSID = classExtension
                parameter.Domain = paramDomain
                parameters.Add(parameter)
                '
                IGPFunction_ParameterInfo = parameters
            Catch
                IGPFunction_ParameterInfo = Nothing
            End Try
        End Get
    End Property
    ' Validate the parameters
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        ' Walks the parameters in index order, so parameter 1's preview schema is packed before
        ' parameter 2's rows are checked. Errors are written with ReplaceError into the message
        ' slot of the parameter at fault, and every GoTo QUIT_PROCEDURE returns the messages
        ' gathered so far.
        Dim param, returnValue As String
        Dim pDataset As IFeatureClass = Nothing
        '
        Dim paramvar As IGPVariable
        '
        'Set up the return message
        '
        IGPFunction_Validate = New GPMessages
        Dim i, fieldIndex, recordIndex As Integer
        Dim outFilePath As String
        Dim pDETable As IDETable
        Dim pFields, pFields2 As IFieldsEdit
        Dim pField As IField
        Dim pClone As IClone
        Dim outDETable As IGPValue
        Dim srcDEFeatureClass As IDEFeatureClass

        ' Names no redefined field may take. The new name is upper-cased before the lookup, so
        ' case does not matter.
        Dim reservedFieldNames As New List(Of String)
        reservedFieldNames.Add("OBJECTID")
        reservedFieldNames.Add("OID")
        reservedFieldNames.Add("SHAPE")
        reservedFieldNames.Add("FID")
        reservedFieldNames.Add("ET_ID")
        '
        Try
            '
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' InternalValidate supplies one message per parameter. The loop below fetches these by
            ' index and replaces them.
            IGPFunction_Validate = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            '
            'Check parameters
            '
            Dim outWorkspace, inputDataset, inputDatasetWorkspace, fieldsInfo As String
            Dim outputType, inputType As String
            Dim pFieldT As IGPParameter
            Dim pInputParam As IGPParameter
            Dim pInputOutputParam As IGPParameter
            Dim messageProblem As IGPMessage
            Dim inDatasetGPValue, fieldsGPValue As IGPValue
            Dim geometryTypeA, shpTypeT As String
            Dim valueTable, outValueTable As IGPValueTable
            Dim outFieldFullName, fieldTypeText As String
            '
            Dim pFieldAdj As IFieldEdit
            Dim fieldLength, fieldPrecision As IGPLong
            Dim fieldName As IGPString
            Dim pNewFields As IFields
            Dim pNewFieldsCheck As IFields
            Dim pDEFeatureClass As IDEFeatureClass
            Dim fieldAvailable, outNameParams As String
            Dim outNameParamsList As List(Of String)
            Dim differentFields As Boolean
            '
            For i = 0 To (pArray.Count - 1)
                pFieldT = pArray.Element(i)
                pInputOutputParam = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pInputOutputParam)
                messageProblem = IGPFunction_Validate.GetMessage(i)
                ' Empty parameters get no custom checks and keep only what InternalValidate
                ' reported.
                If Not pGPValue.IsEmpty() Then
                    If i = 0 Then 'Do the checking only if user specify a value
                        If pGPUtilities.Exists(pGPValue) Then
                            'If the value exists, see if it has embedded variables
                            param = pGPValue.GetAsText()
                            If param.Contains("%") Then
                                param = ET_Utils.ET_DecodeVars(param)
                            End If
                        End If
                    ElseIf i = 1 Then
                        ' Output path, with any embedded variables decoded before the workspace
                        ' type is detected from it.
                        returnValue = pGPValue.GetAsText()
                        If returnValue.Contains("%") Then
                            returnValue = ET_Utils.ET_DecodeVars(returnValue)
                        End If
                        ' An empty type means the path was not recognised, so no preview schema is
                        ' built.
                        outputType = UsedInGP.ET_DatasourceTypeDetail(returnValue)
                        If outputType <> String.Empty Then
                            '
                            'Check input layer
                            '
                            pInputParam = paramvalues.Element(0)
                            inDatasetGPValue = pGPUtilities.UnpackGPValue(pInputParam)
                            pDETable = pGPUtilities.DecodeDETable(inDatasetGPValue)
                            ' Without a readable input there is nothing to base the output schema
                            ' on, so validation stops with the messages gathered so far.
                            If pDETable Is Nothing Then GoTo QUIT_PROCEDURE
                            srcDEFeatureClass = pDETable
                            pFields = pDETable.Fields
                            pClone = CType(pFields, ESRI.ArcGIS.esriSystem.IClone)
                            ' Works on a clone, so the input's own field list is not altered by
                            ' the conversions below.
                            pFields2 = CType(pClone.Clone, ESRI.ArcGIS.Geodatabase.IFieldsEdit)
                            '
                            'Default PFields2 adjust
                            '
                            pNewFields = Nothing
                            ' The field definitions are converted to what the target can hold: one
                            ' converter for shapefiles, another for personal and file
                            ' geodatabases. Any other workspace type is rejected.
                            If outputType = "Shapefile" Then
                                pNewFields = UsedInGP.ET_ConvertToDbfFields2(CType(pFields2, IFields), Nothing)
                            ElseIf outputType = "PGDB" Or outputType = "FGDB" Then
                                ' Starts True, so the name is refused only when the check reports
                                ' an existing class and existOverwrite ends up False.
                                Dim existOverwrite As Boolean = True
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(returnValue, existOverwrite) Then
                                    If existOverwrite = False Then
                                        IGPFunction_Validate.ReplaceError(i, 2, pFieldT.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        GoTo QUIT_PROCEDURE
                                    End If
                                End If
                                pNewFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pFields2, IFields))
                            Else
                                'Replace the message and return
                                IGPFunction_Validate.ReplaceError(i, 2, pFieldT.DisplayName & " Unsupported output workspace")
                                GoTo QUIT_PROCEDURE
                            End If
                            '
                            'set up new fields
                            '
                            If Not pNewFields Is Nothing Then
                                pFields2 = pNewFields
                            End If
                            'Verify if we need to add the ET_ID field
                            fieldIndex = pFields2.FindField("ET_ID")
                            If fieldIndex = -1 Then
                                pFieldAdj = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldAdj.Name = "ET_ID"
                                pFieldAdj.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                                pFields2.AddField(pFieldAdj)
                            End If
                            ' The output value is cloned, given the input's shape type and the new
                            ' field list, and packed back into parameter 1. The user's path is
                            ' thus kept while the schema is replaced.
                            pClone = pGPValue
                            outDETable = pClone.Clone
                            pDEFeatureClass = outDETable
                            pDEFeatureClass.ShapeType = srcDEFeatureClass.ShapeType
                            pDETable = pDEFeatureClass
                            pDETable.Fields = pFields2
                            outDETable = pDETable
                            pGPUtilities.PackGPValue(outDETable, pInputOutputParam)
                        End If
                    ElseIf i = 2 Then
                        ' Parameter 1 is read again here to get the output path and workspace
                        ' type, which decide whether the shapefile name rule below applies.
                        pInputParam = paramvalues.Element(0)
                        pInputOutputParam = paramvalues.Element(1)
                        inDatasetGPValue = pGPUtilities.UnpackGPValue(pInputParam)
                        outDETable = pGPUtilities.UnpackGPValue(pInputOutputParam)
                        '
                        returnValue = outDETable.GetAsText()
                        If returnValue.Contains("%") Then
                            returnValue = ET_Utils.ET_DecodeVars(returnValue)
                        End If
                        outputType = UsedInGP.ET_DatasourceTypeDetail(returnValue)
                        '
                        'Check input layer
                        '
                        pDETable = pGPUtilities.DecodeDETable(inDatasetGPValue)
                        If pDETable Is Nothing Then GoTo QUIT_PROCEDURE
                        pDEFeatureClass = pDETable
                        ' Shape type text passed to ET_CheckFieldDefs; any geometry other than
                        ' these four gives Unsupported.
                        If pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                            shpTypeT = "Polygon"
                        ElseIf pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                            shpTypeT = "Polyline"
                        ElseIf pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryMultipoint Then
                            shpTypeT = "Multipoint"
                        ElseIf pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint Then
                            shpTypeT = "Point"
                        Else
                            shpTypeT = "Unsupported"
                        End If
                        pFields = pDETable.Fields
                        pClone = CType(pFields, ESRI.ArcGIS.esriSystem.IClone)
                        ' Row checks use the input's own field definitions, not the converted
                        ' ones, so FindField, Length, Precision and Scale all come from the source
                        ' dataset.
                        pFields2 = CType(pClone.Clone, ESRI.ArcGIS.Geodatabase.IFieldsEdit)
                        ' pGPValue still holds this parameter's unpacked value, the five-column
                        ' table, which the loop edits in place.
                        valueTable = pGPValue
                        outFieldFullName = String.Empty
                        ' Source names already seen, used to catch a field listed in two rows.
                        outNameParamsList = New List(Of String)
                        Dim outNameParamsDICT As New Dictionary(Of String, String)
                        ' Keyed by new name, with values of the form type,width,precision. Its
                        ' keys drive the duplicate-name check, and the whole dictionary is handed
                        ' to ET_CheckFieldDefs after the loop.
                        Dim outDictionaryType As New Dictionary(Of String, String)
                        ' Every RemoveRecord below is followed by Exit For, because removing
                        ' shifts later rows down while the loop bound was fixed at the start. At
                        ' most one row is dropped per pass, and rows after it are not checked in
                        ' that pass.
                        For recordIndex = 0 To valueTable.RecordCount - 1 Step 1
                            pGPValue = valueTable.GetValue(recordIndex, 0)
                            If Not pGPValue.IsEmpty Then
                                fieldAvailable = pGPValue.GetAsText
                                ' A source name already seen in an earlier row sends this row to
                                ' the removal branch at the bottom.
                                If Not outNameParamsList.Contains(fieldAvailable) Then
                                    outNameParamsList.Add(fieldAvailable)
                                    fieldIndex = pFields2.FindField(fieldAvailable)
                                    If Not (fieldIndex = -1) Then
                                        pField = pFields2.Field(fieldIndex)
                                        fieldTypeText = ZZFrom114.ET_FieldTypeString(pField)
                                        'Type Validation for standard columns
                                        If pField.Type = esriFieldType.esriFieldTypeGeometry Or _
                                            pField.Type = esriFieldType.esriFieldTypeBlob Or _
                                            pField.Type = esriFieldType.esriFieldTypeRaster Or _
                                            pField.Type = esriFieldType.esriFieldTypeOID Or _
                                            pField.Type = esriFieldType.esriFieldTypeGlobalID Or _
                                            pField.Type = esriFieldType.esriFieldTypeGUID Then
                                            ' Fields of these types cannot be redefined, so the
                                            ' row is dropped.
                                            valueTable.RemoveRecord(recordIndex)
                                            Exit For
                                        ElseIf Not pField.Editable Then
                                            ' Non-editable fields cannot be redefined either, so
                                            ' the row is dropped.
                                            valueTable.RemoveRecord(recordIndex)
                                            Exit For
                                        End If
                                        Dim outFieldName As IGPValue = valueTable.GetValue(recordIndex, 1)
                                        Dim outFieldType As IGPValue = valueTable.GetValue(recordIndex, 2)
                                        Dim outFieldWidth As IGPValue = valueTable.GetValue(recordIndex, 3)
                                        Dim outFieldPrecision As IGPValue = valueTable.GetValue(recordIndex, 4)
                                        'A newName #fieldType, Length, Int(Precision)
                                        If outFieldWidth.IsEmpty Then
                                            fieldLength = New GPLong
                                            If pField.Type = esriFieldType.esriFieldTypeString Then
                                                fieldLength.Value = pField.Length
                                            Else
                                                fieldLength.Value = pField.Precision
                                            End If
                                            IGPFunction_Validate.ReplaceMessage(i, "")
                                            valueTable.SetValue(recordIndex, 3, fieldLength)
                                        End If
                                        ' Default precision is 0 for text and the field's scale
                                        ' otherwise; a Double with scale 6 gives 6.
                                        If outFieldPrecision.IsEmpty Then
                                            fieldPrecision = New GPLong
                                            If pField.Type = esriFieldType.esriFieldTypeString Then
                                                fieldPrecision.Value = 0
                                            Else
                                                fieldPrecision.Value = pField.Scale
                                            End If
                                            IGPFunction_Validate.ReplaceMessage(i, "")
                                            valueTable.SetValue(recordIndex, 4, fieldPrecision)
                                        End If
                                        fieldName = New GPString
                                        'Check name validity
                                        If outFieldName.IsEmpty Then
                                            ' Each error here ends the row loop, so only the first
                                            ' problem found is reported.
                                            IGPFunction_Validate.ReplaceError(i, 2, "Empty field name")
                                            Exit For
                                        Else
                                            outFieldFullName = outFieldName.GetAsText()
                                            ' Because of upper-casing, names such as objectid or
                                            ' Shape are rejected as well.
                                            If reservedFieldNames.Contains(UCase(outFieldFullName)) Then
                                                IGPFunction_Validate.ReplaceError(i, 2, "Reserved field name ==> " & outFieldFullName)
                                                Exit For
                                            End If
                                            If outputType = "Shapefile" Then
                                                ' Leading and trailing spaces are not counted, so an
                                                ' 11-character name such as ABCDEFGHIJK fails while
                                                ' ten characters pass.
                                                If Len(Trim(outFieldFullName)) > 10 Then
                                                    IGPFunction_Validate.ReplaceError(i, 2, "Max 10 characters field names supported in shapefiles ==> " & outFieldFullName)
                                                    Exit For
                                                End If
                                            End If
                                            ' Only Double and Single fields, and fields redefined as
                                            ' REAL, keep a precision value. For every other type,
                                            ' column 4 is overwritten with 0 and the width is left
                                            ' as it is.
                                            If pField.Type = esriFieldType.esriFieldTypeDouble Or pField.Type = esriFieldType.esriFieldTypeSingle Or outFieldType.GetAsText = "REAL" Then
                                            Else
                                                fieldLength = New GPLong
                                                fieldLength.Value = 0
                                                valueTable.SetValue(recordIndex, 4, fieldLength)
                                            End If
                                            '
                                            'Test the value table of out fields for duplicates
                                            '
                                            outNameParamsDICT.Add(fieldAvailable, outFieldFullName & "|" & outFieldWidth.GetAsText & "|" & outFieldPrecision.GetAsText)
                                            ' Keys are compared with exact case here, so rows
                                            ' naming Area and AREA both pass this check.
                                            If outDictionaryType.ContainsKey(outFieldFullName) Then
                                                IGPFunction_Validate.ReplaceError(i, 2, "Duplicate field name ==> " & outFieldFullName)
                                                Exit For
                                            End If
                                            ' The values are read back from the table, so the
                                            ' filled-in defaults and any zeroed precision are
                                            ' included. For example, a row renaming a 50-long text
                                            ' field to LABEL with type STRING and empty width
                                            ' stores STRING,50,0.
                                            outDictionaryType.Add(outFieldFullName, valueTable.GetValue(recordIndex, 2).GetAsText & "," & valueTable.GetValue(recordIndex, 3).GetAsText & "," & valueTable.GetValue(recordIndex, 4).GetAsText) 'Adding scale and precision into 1 part
                                        End If
                                    Else
                                        ' The source name is not a field of the input, so the row
                                        ' is dropped.
                                        valueTable.RemoveRecord(recordIndex)
                                        Exit For
                                    End If
                                Else
                                    ' The source field was already listed in an earlier row, so
                                    ' this row is dropped.
                                    valueTable.RemoveRecord(recordIndex)
                                    Exit For
                                End If
                            End If
                        Next
                        ' Cleared before the call; when ET_CheckFieldDefs reports a difference,
                        ' the text in fieldAvailable becomes the error. This runs even if the loop
                        ' ended on an error, and its error then takes that parameter's message
                        ' slot.
                        fieldAvailable = ""
                        differentFields = ZZFrom114.ET_CheckFieldDefs(returnValue, "Shape", shpTypeT, outDictionaryType, fieldAvailable)
                        '
                        If differentFields Then
                            IGPFunction_Validate.ReplaceError(i, 2, fieldAvailable)
                        End If
                    End If
                Else
                    '
                    'empty values
                    '
                End If
            Next i

' Target of the GoTo early exits, which return the messages as they stand.
QUIT_PROCEDURE:
            Return IGPFunction_Validate
        Catch
            ' Any exception becomes one error, prefixed EH, carrying the exception's description.
            IGPFunction_Validate.AddError(2, "EH " & Err.Description & " Validate")
            Return IGPFunction_Validate
        End Try
    End Function
    ' Execute the function. Parameters are passed in in the order specified in the ParameterInfo property
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        ' Reads the three parameter values by position and clears or refuses an existing output.
        ' It then builds a field list from the input feature class with the rows applied and
        ' passes it to LORBEVAN_RunFunction as one command line. Rows are checked here again for
        ' field type and duplicate names, independently of Validate.
        Dim inputDataset, outFilePath As String
        Dim inFieldsToDeleteVT As IGPValueTable
        Dim inValueTable As IGPValueTable
        '
        Dim pDataset As IFeatureClass = Nothing
        Dim notOverwrite As Boolean
        '
        Dim outputName, outputPath, outputExtension As String

        Dim paramvar As IGPVariable
        Dim inputFullPath, inputName, inputExt, fieldsInfoString, addParam, returnValue As String
        Dim pBoolean As Boolean
        '
        Dim reservedFieldNames As New List(Of String)
        reservedFieldNames.Add("OBJECTID")
        reservedFieldNames.Add("OID")
        reservedFieldNames.Add("SHAPE")
        reservedFieldNames.Add("FID")
        reservedFieldNames.Add("ET_ID")
        '
        Try
            ' The runtime values replace the definitions held in pArray.
            pArray = paramvalues
            Dim pInputParam As IGPParameter
            pInputParam = pArray.Element(0)
            pGPValue = pInputParam.Value
            '
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim strWorkspace As String
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Sets pDataset to the feature class behind the input layer; later field lookups use
            ' it.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pDataset, pQueryFilter)
            '
            'decode the output name
            pInputParam = pArray.Element(1)
            pGPValue = pInputParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            outFilePath = pGPValue.GetAsText
            Dim pGPEnvironmentMgr As IGeoProcessorSettings
            pGPEnvironmentMgr = envMgr
            ' An existing output is deleted only when the geoprocessing overwrite setting is on.
            ' Otherwise the tool stops with an error before any other work.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnvironmentMgr.OverwriteOutput = True Then
                    message.AddWarning(outFilePath & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFilePath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If
            '
            Dim pShapeType, dbfShpName As String
            pShapeType = ETCommon.ET_GetShapeType(pDataset)
            Dim pFields As IFields
            Dim pField, newField As IField
            pFields = pDataset.Fields
            Dim dictNames As New Dictionary(Of String, String)
            Dim dictType As New Dictionary(Of String, String)
            Dim i As Integer
            Dim j As Integer = 0
            Dim fieldCount As Integer
            Dim pNewPolygon As IPolygon
            '
            Dim fieldName, fieldValue As String
            Dim fieldLength, fieldScale As String
            '
            For i = 0 To pFields.FieldCount - 1 Step 1
                pField = pFields.Field(i)
                If pField.Type <> esriFieldType.esriFieldTypeGeometry And pField.Type <> esriFieldType.esriFieldTypeOID Then
                    fieldName = pField.Name
                    ' Non-editable fields get no entry in either dictionary, so they are absent
                    ' from the command's field list.
                    If pField.Editable Then
                        If pField.Type = esriFieldType.esriFieldTypeString Then
                            fieldLength = pField.Length.ToString
                        Else
                            fieldLength = pField.Precision.ToString
                        End If
                        '
                        fieldValue = ZZFrom114.ET_FieldTypeString(pField)
                        fieldScale = pField.Scale.ToString
                        dictNames.Add(fieldName, fieldName & "|" & fieldLength & "|" & fieldScale)
                        dictType.Add(UCase(fieldName), fieldValue & "," & fieldLength & "," & fieldScale)
                    End If
                End If
            Next i
            '
            pInputParam = pArray.Element(2)
            pGPValue = pInputParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pValueTable As IGPValueTable
            pValueTable = CType(pGPValue, IGPValueTable)
            Dim nameParam, outFieldName, _
                outFieldType, fieldWidth, fieldPrecision As IGPValue

            ' Each row whose source name is found in the input rewrites that field's entry. Rows
            ' with an empty or unknown name, or an unsupported type, are skipped without a
            ' message.
            For j = 0 To pValueTable.RecordCount - 1
                nameParam = pValueTable.GetValue(j, 0)
                If Not nameParam.IsEmpty Then
                    inputName = nameParam.GetAsText
                    i = pDataset.FindField(inputName)
                    If Not (i = -1) Then
                        newField = pFields.Field(i)
                        returnValue = ZZFrom114.ET_FieldTypeString(newField)
                        'Type Validation for standard columns
                        If newField.Type = esriFieldType.esriFieldTypeGeometry Or _
                            newField.Type = esriFieldType.esriFieldTypeBlob Or _
                            newField.Type = esriFieldType.esriFieldTypeRaster Or _
                            newField.Type = esriFieldType.esriFieldTypeOID Or _
                            newField.Type = esriFieldType.esriFieldTypeGlobalID Or _
                            newField.Type = esriFieldType.esriFieldTypeGUID Then
                            Continue For
                        End If
                        outFieldName = pValueTable.GetValue(j, 1)
                        outFieldType = pValueTable.GetValue(j, 2)
                        fieldWidth = pValueTable.GetValue(j, 3)
                        fieldPrecision = pValueTable.GetValue(j, 4)
                        fieldName = outFieldName.GetAsText()
                        ' The key for the row's own source name is still present here, because it
                        ' is only removed further down. The new name is compared
                        ' case-insensitively against every other current field name and against names
                        ' already assigned by earlier rows.
                        If UCase(fieldName) <> UCase(inputName) AndAlso dictType.ContainsKey(UCase(fieldName)) Then
                            message.AddError(2, fieldName & " Duplicate field name!!")
                            Return
                        End If

                        ' Only fields collected above are rewritten. The new entry is
                        ' space-separated, for example LABEL STRING 80 0, while fields no row
                        ' touches keep the name|length|scale form.
                        If dictNames.ContainsKey(inputName) Then
                            fieldName = outFieldName.GetAsText()
                            fieldValue = outFieldType.GetAsText()
                            fieldLength = fieldWidth.GetAsText()
                            fieldScale = fieldPrecision.GetAsText()
                            inputFullPath = fieldName & " " & fieldValue & " " & fieldLength & " " & fieldScale
                            dictNames.Item(inputName) = inputFullPath
                        End If
                        ' Removing the old key first lets a field keep its own name, and the new
                        ' key marks the name as taken for later rows.
                        dictType.Remove(UCase(inputName))
                        dictType.Add(UCase(fieldName), returnValue & "," & fieldWidth.GetAsText() & "," & fieldPrecision.GetAsText()) 'Adding scale and precision into 1 part
                    End If
                End If
            Next j
            '
            addParam = Chr(34) & UsedInGP.stringListFromDic(dictNames) & Chr(34)
            Dim strCommand, outParams As String
            'Key of the message to share
            outParams = "Check log file for details."
            '
            inputName = "RedefineFields"
            inputDataset = Chr(34) & UsedInGP.ET_GetDatasetPath(pDataset) & Chr(34)
            outputPath = Chr(34) & outFilePath & Chr(34)
            ' The command is RedefineFields followed by the quoted input path, the quoted output
            ' path and the quoted field list, separated by spaces.
            strCommand = inputName & " " & inputDataset & " " & outputPath & " " & addParam
            'Run Command
            pBoolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strCommand)
            ' Only the returned Boolean is checked; False is reported as an error with the tool's
            ' name.
            If Not pBoolean Then
                message.AddError(2, "Error occured in " & inputName & outParams)
            End If
        Catch
            ' Any exception is reported as one error carrying its description.
            message.AddError(2, "Split Polylines error: " & Err.Description)
        End Try
    End Sub
End Class
