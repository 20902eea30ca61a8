' Builds a geoprocessing tool that spatially joins a join dataset onto an input dataset and hands
' the work to an external runner as one quoted command string. ParameterInfo defines eight
' parameters in a fixed order, and both Validate and Execute read them back by that position, so
' the order is part of the contract. Validate checks paths and coordinate systems, predicts the
' output schema, and repairs the update-rule table while the user edits. Execute unpacks every
' value, handles an existing output, and builds the argument line. The class fields pGPValue and
' pArray are shared scratch state across these methods.
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.VisualBasic.ControlChars

Public Class LORBEVANSpatialJoin
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch value reused by Validate and Execute for whichever parameter is being read; it holds
    ''' no meaning between calls and is overwritten at each step.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions. Validate fills this from ParameterInfo on first use. Execute replaces
    ''' it with the runtime values, so after Execute it no longer holds the definitions.
    ''' </summary>
    Dim pArray As IArray
    Dim pGPUtilities As IGPUtilities = New GPUtilities

    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The getter always asks ET_AllowBackground and the setter discards its value, so the
            ' answer is recomputed on every read.
            CanRunInBackground = ET_AllowBackground() 'Boolean values are reset each time a tool is run
        End Get
        Set(value As Boolean)
            'do nothing
        End Set
    End Property
    Private ReadOnly Property DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Spatial Join"
        End Get
    End Property

    Private ReadOnly Property FullName As IName Implements IGPFunction.FullName
        Get
            Dim i As Integer = 20
            ' The function name object comes from the shared CreateFunctionNames helper, which is
            ' called with index 20.
            Dim pName As IName = CreateFunctionNames(i)
            Return pName
        End Get
    End Property

    Private ReadOnly Property HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            Return 2002
        End Get
    End Property

    Private ReadOnly Property HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up next to the running assembly, so the chm must be deployed
            ' in the same folder.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANSpatialJoin.xml"
        End Get
    End Property

    Private ReadOnly Property Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANSpatialJoin"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pArr As IArray
            Dim pGPParamEdit As IGPParameterEdit
            Dim pUID As UID = New UID
            Try

                ' Class id of the custom control used for the update-rules parameter (index 5),
                ' assigned further down through ControlCLSID.
                pUID.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"

                'Array
                pArr = New Array

                'Parameter 0 input feature class with GPFeatureLayerType DataType
                pGPParamEdit = New GPParameter()
                ' Index 0 is read by Validate case 0 and Execute as the input (target) feature
                ' layer. Keep this position fixed.
                pGPParamEdit.DataType = New GPFeatureLayerType()
                pGPParamEdit.Value = New GPFeatureLayer()
                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamEdit.DisplayName = "Input Dataset"
                pGPParamEdit.Name = "input_dataset"
                pGPParamEdit.Enabled = True
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArr.Add(pGPParamEdit)

                'Parameter 1 reference feature class with GPFeatureLayerType DataType
                pGPParamEdit = New GPParameter()
                pGPParamEdit.DataType = New GPFeatureLayerType()
                pGPParamEdit.Value = New GPFeatureLayer()
                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamEdit.DisplayName = "Join dataset"
                pGPParamEdit.Enabled = True
                pGPParamEdit.Name = "join_dataset"
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArr.Add(pGPParamEdit)

                'Parameter 2 output feature class with DEFeatureClassType DataType
                pGPParamEdit = New GPParameter()
                pGPParamEdit.DataType = New DEFeatureClassType()
                pGPParamEdit.Value = New DEFeatureClass()
                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParamEdit.DisplayName = "Output Feature Class"
                pGPParamEdit.Name = "out_feature_class"
                pGPParamEdit.Enabled = True
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArr.Add(pGPParamEdit)

                'Parameter 3 join type GPString datatype
                pGPParamEdit = New GPParameter()
                pGPParamEdit.DataType = New GPStringType
                pGPParamEdit.Value = New GPString()
                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamEdit.DisplayName = "Join type"
                pGPParamEdit.Enabled = True
                pGPParamEdit.Name = "join_type"
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                'with domain
                Dim pDomain As IGPCodedValueDomain = New GPCodedValueDomain()

                ' Join type is limited to these two codes, which Execute passes through unchanged
                ' as text in the argument line.
                pDomain.AddStringCode("OneToMany", "OneToMany")
                pDomain.AddStringCode("ManyToMany", "ManyToMany")
                pGPParamEdit.Domain = pDomain
                pArr.Add(pGPParamEdit)

                'Parameter 4 search tolerance GPDouble datatype
                pGPParamEdit = New GPParameter()
                ' Optional tolerance. Validate rejects negative values, and Execute treats empty
                ' or non-numeric text as 0.
                pGPParamEdit.DataType = New GPDoubleType()
                pGPParamEdit.Value = New GPDouble()
                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamEdit.DisplayName = "Search tolerance"
                pGPParamEdit.Enabled = True
                pGPParamEdit.Name = "search_tolerance"
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArr.Add(pGPParamEdit)
                'parameter 5 statistics on join field(s) GPValueTable datatype
                pGPParamEdit = New GPParameter()
                ' Class id passed with each column of the value table below; it is the same for
                ' both columns.
                Dim pGVTUID As New UID
                With pGVTUID
                    .Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                End With
                ' Allowed update rules. Validate case 5 later restricts numeric fields to SUM, MIN
                ' or MAX and other types to FIRST.
                Dim pUpdaterule As IGPCodedValueDomain = New GPCodedValueDomain()

                pUpdaterule.AddStringCode("FIRST", "FIRST")
                pUpdaterule.AddStringCode("SUM", "SUM")
                pUpdaterule.AddStringCode("MIN", "MIN")
                pUpdaterule.AddStringCode("MAX", "MAX")

                ' Two field-type domains are combined with the rule codes into one composite
                ' domain for the value-table parameter.
                Dim pFDomainStr As IGPFieldDomain = New GPFieldDomain()
                pFDomainStr.AddType(esriFieldType.esriFieldTypeDouble)
                pFDomainStr.AddType(esriFieldType.esriFieldTypeInteger)
                pFDomainStr.AddType(esriFieldType.esriFieldTypeSingle)
                pFDomainStr.AddType(esriFieldType.esriFieldTypeString)
                pFDomainStr.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFDomainStr.AddType(esriFieldType.esriFieldTypeString)

                Dim pFDomainNum As IGPFieldDomain = New GPFieldDomain()
                pFDomainNum.AddType(esriFieldType.esriFieldTypeDouble)
                pFDomainNum.AddType(esriFieldType.esriFieldTypeInteger)
                pFDomainNum.AddType(esriFieldType.esriFieldTypeSingle)
                pFDomainNum.AddType(esriFieldType.esriFieldTypeString)
                pFDomainNum.AddType(esriFieldType.esriFieldTypeSmallInteger)

                ' The composite domain joins the field-type filters and the rule codes so the
                ' single value-table parameter can carry both kinds of restriction.
                Dim pCpdDomain As IGPCompositeDomain = New GPCompositeDomain()
                pCpdDomain.AddDomain(pFDomainStr)
                pCpdDomain.AddDomain(pUpdaterule)
                pCpdDomain.AddDomain(pFDomainNum)

                Dim pGVTType As IGPValueTableType = New GPValueTableType
                Dim pFieldtype As IGPDataType = New FieldType
                ' The value table has two columns: column 0 is a field, column 1 is the rule text.
                ' Validate and Execute read them with GetValue(row, 0) and GetValue(row, 1).
                pGVTType.AddDataType(pFieldtype, "Field", 10, pGVTUID)

                Dim pStrtype As IGPDataType = New GPStringType
                pGVTType.AddDataType(pStrtype, "Update Rule", 10, pGVTUID)
                pGPParamEdit.DataType = pGVTType
                'value

                Dim pGVT As IGPValueTable = New GPValueTable
                pGVT.AddDataType(pFieldtype)
                pGVT.AddDataType(pStrtype)
                pGPParamEdit.Value = pGVT

                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamEdit.DisplayName = "Attribute Update Rules"
                pGPParamEdit.Enabled = True
                ' Depending on join_dataset lets the field column offer the join dataset's fields,
                ' which is also the table Validate case 5 checks names against.
                pGPParamEdit.AddDependency("join_dataset")
                pGPParamEdit.Name = "Update_Rules"
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' Hooks up the custom control whose class id was set at the top of this property.
                pGPParamEdit.ControlCLSID = pUID
                pGPParamEdit.Domain = pCpdDomain
                pArr.Add(pGPParamEdit)
                'parameter 6 Keep all
                pGPParamEdit = New GPParameter()
                ' Index 6 and index 7 are booleans that Execute casts straight to IGPBoolean and
                ' appends as True/False text.
                pGPParamEdit.DataType = New GPBooleanType
                pGPParamEdit.Value = New GPBoolean
                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamEdit.DisplayName = "Keep All"
                pGPParamEdit.Enabled = True
                pGPParamEdit.Name = "Keep_All"
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArr.Add(pGPParamEdit)

                'parameter 7 calc area/length stat
                pGPParamEdit = New GPParameter()
                pGPParamEdit.DataType = New GPBooleanType
                pGPParamEdit.Value = New GPBoolean
                pGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamEdit.DisplayName = "Calc Area/Length Statistics"
                pGPParamEdit.Enabled = True
                pGPParamEdit.Name = "calc_area_length_stats"
                pGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArr.Add(pGPParamEdit)

                'Store the parameter array with the object
                ParameterInfo = pArr
            Catch ex As Exception
                ' Any failure while building the definitions returns Nothing instead of a partial
                ' array.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Runs standard validation first, then checks each parameter whose value is not empty, by
    ''' index. It can rewrite values in place: it packs a predicted output schema into parameter 2
    ''' and corrects or removes rows in the update-rule table. Exit For inside a case ends the whole
    ''' parameter loop, so the parameters after it get no custom check on that call. Errors go into
    ''' the message slot of the same index.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim messages As IGPMessages
        Dim pGPMessage As IGPMessage
        Dim pOutFC As IFeatureClass = Nothing
        Dim pJoinFC As IFeatureClass = Nothing
        messages = New GPMessages()
        Try

            ' Definitions are built once and then reused, because ParameterInfo creates new
            ' objects on every read.
            If (pArray Is Nothing) Then pArray = ParameterInfo
            ' The framework's own checks (required values, types, domains) produce one message per
            ' parameter, and the cases below replace those messages.
            messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim i As Integer
            For i = 0 To pArray.Count - 1
                Dim pGPParam As IGPParameter = pArray.Element(i)
                Dim pParameter As IGPParameter = paramvalues.Element(i)
                ' Values may arrive wrapped as variables. Unpacking gives the underlying value
                ' that the checks below test.
                pGPValue = pGPUtilities.UnpackGPValue(pParameter)
                pGPMessage = messages.GetMessage(i)

                ' Empty parameters are skipped entirely, so an empty optional tolerance or rule
                ' table is never checked.
                If (Not pGPValue.IsEmpty) Then
                    Select Case i
                        Case 0 'Input dataset
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim InputFC As String = pGPValue.GetAsText
                                ' Paths containing % are passed through ET_DecodeVars before
                                ' further use.
                                If InputFC.Contains("%") Then InputFC = ET_DecodeVars(InputFC)

                                ' pOutFC receives the input feature class here. Case 1 relies on
                                ' this having run first in the same loop to compare coordinate
                                ' systems.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pOutFC, Nothing)
                            End If

                        Case 1 'Join dataset
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim InputFC As String = pGPValue.GetAsText
                                If InputFC.Contains("%") Then InputFC = ET_DecodeVars(InputFC)

                                'get the path
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pJoinFC, Nothing)

                                ' Only compares when the input was decoded. If parameter 0 is
                                ' empty or missing, no coordinate-system check happens.
                                If Not pOutFC Is Nothing Then
                                    'Are the Geographic Coordinate Systems the same for input and join dataset? 
                                    Dim inputGCS As ISpatialReference = (CType(pOutFC, IGeoDataset)).SpatialReference
                                    Dim joinGCS As ISpatialReference = (CType(pJoinFC, IGeoDataset)).SpatialReference
                                    If Not ET_CompareGCS(inputGCS, joinGCS) Then
                                        ' The result of ET_CompareGCS decides this error, which is
                                        ' placed on the join parameter with severity 2.
                                        messages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                    End If
                                End If
                            End If

                        Case 2 'out feature class
                            'is the output valid ? 
                            Dim strOutputFC As String = pGPValue.GetAsText
                            If strOutputFC.Contains("%") Then strOutputFC = ET_DecodeVars(strOutputFC)
                            ' ET_DatasourceTypeDetail is expected to give "Shapefile", "PGDB",
                            ' "FGDB" or another text. An empty result skips schema prediction
                            ' entirely.
                            Dim datasourceType As String = ET_DatasourceTypeDetail(strOutputFC)
                            If datasourceType <> String.Empty Then
                                'try to obtain the fields of target deTable and the join deTable
                                Dim pTargetParam As IGPParameter = paramvalues.Element(0)
                                Dim pGPValue0 As IGPValue = pGPUtilities.UnpackGPValue(pTargetParam)
                                Dim pJoinParam As IGPParameter = paramvalues.Element(1)
                                Dim pGPValue1 As IGPValue = pGPUtilities.UnpackGPValue(pJoinParam)

                                ' The output schema starts from the input dataset's fields
                                ' (parameter 0), not from the output parameter itself. If it
                                ' cannot be decoded, the parameter loop ends.
                                Dim outputDeTable As IDETable = pGPUtilities.DecodeDETable(pGPValue0)

                                ' Exits the parameter loop, so parameters 3 to 7 get no custom
                                ' check on this call.
                                If outputDeTable Is Nothing Then Exit For
                                Dim outDeFC As IDEFeatureClass = CType(outputDeTable, IDEFeatureClass)

                                Dim deJoinTable As IDETable = pGPUtilities.DecodeDETable(pGPValue1)
                                ' Without a decodable join dataset, only schema prediction for
                                ' this parameter is skipped and the loop moves on.
                                If deJoinTable Is Nothing Then Continue For
                                Dim joinFields As IFields = deJoinTable.Fields

                                ' Build the field map.
                                Dim outputFieldsEdit As IFieldsEdit = CType(outputDeTable.Fields, IFieldsEdit)
                                Dim fieldClone As IClone = CType(outputFieldsEdit, IClone)
                                ' Works on a clone so that renaming and adding fields does not
                                ' touch the input dataset's field set.
                                Dim outputFields As IFieldsEdit = CType(fieldClone.Clone(), IFieldsEdit)
                                Dim outFields As IFields = Nothing
                                ' Field names and types are converted for the target format: dbf
                                ' rules for shapefiles, geodatabase rules for PGDB or FGDB.
                                If datasourceType = "Shapefile" Then
                                    outFields = ET_ConvertToDbfFields2(CType(outputFields, IFields), Nothing)
                                ElseIf datasourceType = "PGDB" Or datasourceType = "FGDB" Then
                                    'Do not limit the field name length in personal geodatabase
                                    Dim isPGDB As Boolean = True
                                    ' If the existence check returns True and reports False
                                    ' through isPGDB, the name is rejected on the output parameter
                                    ' and validation of the remaining parameters stops.
                                    If ET_DoesPGDBFeatureClassExist(strOutputFC, isPGDB) = True Then
                                        If isPGDB = False Then
                                            messages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    outFields = ET_ConvertToPGDBFields2(CType(outputFields, IFields))
                                Else
                                    ' Here i is 2, so the literal index targets the output
                                    ' parameter. For this format, outFields stays Nothing and the
                                    ' unconverted clone is kept.
                                    messages.ReplaceError(2, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                End If
                                If Not outFields Is Nothing Then
                                    outputFields = CType(outFields, IFieldsEdit)
                                End If

                                'Now if the output format is shapefile, a different field set should be obtained for join deTable fields
                                If datasourceType = "Shapefile" Then
                                    outFields = ET_ConvertToDbfFields2(joinFields, Nothing)
                                ElseIf datasourceType = "PGDB" Or datasourceType = "FGDB" Then
                                    outFields = ET_ConvertToPGDBFields2(joinFields)
                                End If
                                ' The join fields go through the same conversion as the input
                                ' fields so that the FindField comparison below matches converted
                                ' names against converted names.
                                If Not outFields Is Nothing Then
                                    joinFields = outFields
                                End If

                                'add the fields from join dataset they are not in output deTable
                                Dim joinField As IField
                                ' Adds each join field whose name is not already in the output,
                                ' skipping geometry and OID fields. For example, if input has NAME
                                ' and join has NAME and POP, only POP is added.
                                For j As Integer = 0 To joinFields.FieldCount - 1
                                    joinField = joinFields.Field(j)
                                    'Don't copy the shape field. An Oid or OBJECTID field does not exist for tables in a 
                                    'filegeodatabase
                                    If joinField.Type <> esriFieldType.esriFieldTypeGeometry Then
                                        If joinField.Type <> esriFieldType.esriFieldTypeOID Then
                                            ' A name clash keeps the input's field, and the join
                                            ' field with that name is silently dropped from the
                                            ' predicted schema.
                                            If outputFields.FindField(joinField.Name) = -1 Then
                                                fieldClone = CType(joinField, IClone)
                                                outputFields.AddField(CType(fieldClone.Clone(), IField))
                                            End If
                                        End If
                                    End If
                                Next

                                'create a deTable with the same fields for output deTable
                                fieldClone = CType(pGPValue, IClone)
                                ' Clones the output value so the schema is built on a copy, which
                                ' is then packed back into the parameter.
                                Dim pGPValueClone As IGPValue = CType(fieldClone.Clone(), IGPValue)
                                Dim pDEFC As IDEFeatureClass = CType(pGPValueClone, IDEFeatureClass)
                                ' Output geometry type is taken from the input dataset.
                                pDEFC.ShapeType = outDeFC.ShapeType
                                outputDeTable = CType(pDEFC, IDETable)
                                outputDeTable.Fields = outputFields
                                pGPValueClone = CType(outputDeTable, IGPValue)
                                ' Writing the predicted schema into the output parameter lets
                                ' later steps see the output's fields before Execute runs.
                                pGPUtilities.PackGPValue(pGPValueClone, pParameter)

                            End If

                        Case 5 'Update rules for join dataset
                            'The value input for update rule should match the data type of the field
                            'Designate a string update rule for string field, and numeric rule for numeric field
                            Dim pJoinFCVariant As IGPParameter = paramvalues.Element(1)
                            ' Reads join and output values from their fixed positions 1 and 2,
                            ' regardless of whether those parameters were valid.
                            Dim pOutPutVariant As IGPParameter = paramvalues.Element(2)

                            ' The join dataset supplies the fields that rule rows are checked
                            ' against. If it cannot be decoded, the parameter loop ends.
                            Dim pJpinGPValue As IGPValue = pGPUtilities.UnpackGPValue(pJoinFCVariant)
                            Dim pOutputGPValue As IGPValue = pGPUtilities.UnpackGPValue(pOutPutVariant)
                            Dim strOutput = pOutputGPValue.GetAsText
                            If strOutput.Contains("%") Then strOutput = ET_DecodeVars(strOutput)
                            Dim datasourceType As String = ET_DatasourceTypeDetail(strOutput)
                            Dim inputDeTable As IDETable = pGPUtilities.DecodeDETable(pJpinGPValue)
                            ' Exits the parameter loop, skipping the remaining parameters on this
                            ' call.
                            If inputDeTable Is Nothing Then Exit For

                            Dim inputDeFC As IDEFeatureClass = CType(inputDeTable, IDEFeatureClass)
                            Dim inputFieldsEdit As IFieldsEdit = CType(inputDeTable.Fields, IFieldsEdit)

                            'Make a copy of the field set
                            Dim fieldClone As IClone = CType(inputFieldsEdit, IClone)
                            ' Uses a cloned field set so lookups do not depend on the live join
                            ' dataset object.
                            Dim pUpdateRuleFields As IFieldsEdit = CType(fieldClone.Clone(), IFieldsEdit)

                            'Parse the value table
                            Dim pGVT As IGPValueTable = CType(pGPValue, IGPValueTable)
                            Dim pFieldGPVal As IGPValue
                            Dim UpdatedRules As String = String.Empty
                            Dim FieldName As String = String.Empty
                            'go through all records of the value table and validate against data type
                            For j As Integer = 0 To pGVT.RecordCount - 1
                                ' Column 0 holds the field name. Rows with an empty field are left
                                ' untouched.
                                pFieldGPVal = pGVT.GetValue(j, 0)
                                If Not pFieldGPVal.IsEmpty Then
                                    FieldName = pFieldGPVal.GetAsText

                                    ' A name not found among the join fields returns -1 and the
                                    ' row is removed below.
                                    Dim nFldInput As Integer = pUpdateRuleFields.FindField(FieldName)

                                    If (Not nFldInput = -1) Then

                                        Dim inputField As IField = pUpdateRuleFields.Field(nFldInput)
                                        If (Not inputField.Type = esriFieldType.esriFieldTypeGeometry) Then
                                            ' Rows for non-editable fields are removed.
                                            If Not inputField.Editable Then 'not editable <=> is a constant field 
                                                'remove the row
                                                pGVT.RemoveRecord(j)
                                                ' Removing a row shifts later rows, and the jump
                                                ' leaves the table loop entirely, so the remaining
                                                ' rows are not checked on this call.
                                                GoTo endloop
                                            End If
                                            Dim pRuleGPval As IGPValue = pGVT.GetValue(j, 1)
                                            Dim pRuleGPString As IGPString = New GPString
                                            'update rule is Null or empty by default
                                            If pRuleGPval.IsEmpty Then
                                                'just assign a first or sum depending on the input field data
                                                If inputField.Type <= esriFieldType.esriFieldTypeDouble Then
                                                    ' Empty rule defaults depend on field type:
                                                    ' SmallInteger, Integer, Single and Double come at
                                                    ' or before Double in esriFieldType, so they get
                                                    ' SUM. String, Date and later types get FIRST.
                                                    pRuleGPString.Value = "SUM"
                                                Else
                                                    pRuleGPString.Value = "FIRST"
                                                End If
                                                pGVT.SetValue(j, 1, pRuleGPString)
                                                ' Clears the message for this parameter after a
                                                ' value was supplied or corrected.
                                                messages.ReplaceMessage(i, "")
                                                Continue For
                                            Else
                                                UpdatedRules = pRuleGPval.GetAsText

                                                ' Numeric fields accept SUM, MIN or MAX. Anything
                                                ' else, e.g. FIRST on a Double field, is replaced
                                                ' with SUM.
                                                If inputField.Type <= esriFieldType.esriFieldTypeDouble Then 'numeric type
                                                    If UpdatedRules <> "SUM" And _
                                                        UpdatedRules <> "MIN" And _
                                                        UpdatedRules <> "MAX" Then
                                                        pRuleGPString.Value = "SUM"
                                                        pGVT.SetValue(j, 1, pRuleGPString)
                                                        messages.ReplaceMessage(i, "")
                                                        Continue For
                                                    End If
                                                Else 'string and date
                                                    ' Non-numeric fields accept only FIRST. For example,
                                                    ' SUM on a String field becomes FIRST.
                                                    If UpdatedRules <> "FIRST" Then
                                                        pRuleGPString.Value = "FIRST"
                                                        pGVT.SetValue(j, 1, pRuleGPString)
                                                        messages.ReplaceMessage(i, "")
                                                        Continue For
                                                    End If

                                                End If
                                            End If
                                        Else
                                            'remove the row
                                            pGVT.RemoveRecord(j)
                                            ' Geometry fields cannot carry a rule, so the row is
                                            ' dropped and the table scan ends.
                                            GoTo endloop
                                        End If
                                    Else 'the field in the field gptable is not in input dataset
                                        'remove the row
                                        pGVT.RemoveRecord(j)
                                        ' Same removal for a field name that is absent from the
                                        ' join dataset.
                                        GoTo endloop
                                    End If
                                End If 'pFieldGPVal is not empty

                            Next

' Target of every row removal above. Execution continues with the next parameter of the outer
' loop.
endloop:

                        Case 4 'search tolerance
                            ' CDbl on non-numeric text throws, which lands in the Catch below and
                            ' stops validation of the remaining parameters.
                            If CDbl(pGPValue.GetAsText) < 0.0 Then
                                messages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                            End If
                        ' Join type needs no check beyond the domain enforced by InternalValidate.
                        Case 3 'Join type only two option
                            'Do nothing
                            Continue For
                        Case 6 'keep all

                        Case 7 'calculate area/length statistics

                    End Select
                End If 'Not pGPValue.IsEmpty
            Next

            ' Returned messages carry the per-index results, including any replaced errors.
            Validate = messages
        Catch
            ' Any exception is reported as one general error, with the messages gathered so far
            ' kept.
            messages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = messages
        End Try
    End Function
    ''' <summary>
    ''' Reads all eight parameters by position, stops early if the output exists and overwriting is
    ''' off, then builds one space-separated command line with quoted paths and passes it to
    ''' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. A False result or any exception becomes an error
    ''' message. The tool does no spatial work itself.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pInFC As IFeatureClass = Nothing
        Dim pJoinFC As IFeatureClass = Nothing

        Try
            ' Replaces the shared definitions array with the runtime values, which are indexed 0
            ' to 7 the same way.
            pArray = paramvalues

            'Get input dataset
            Dim pOutput As IGPParameter = pArray.Element(0)
            pGPValue = pOutput.Value
            ' Each value is unpacked only if it is a variable. The same pattern repeats for every
            ' parameter below.
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFC, Nothing)

            'Get reference dataset
            pOutput = pArray.Element(1)
            pGPValue = pOutput.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPUtilities.DecodeFeatureLayer(pGPValue, pJoinFC, Nothing)

            'Get the output
            pOutput = pArray.Element(2)
            pGPValue = pOutput.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim strOutput As String = pGPValue.GetAsText
            'Check other conditions related to the geoprocessor settings
            Dim env As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted with a warning when overwriting is allowed. Otherwise
            ' an error is reported and nothing is run.
            If pGPUtilities.Exists(pGPValue) Then
                If env.OverwriteOutput Then
                    message.AddWarning(strOutput & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strOutput & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    ' Returns before reading the remaining parameters, so the external runner is
                    ' never called.
                    Return
                End If
            End If

            Dim JoinType As String

            'Get the join type
            pOutput = pArray.Element(3)
            pGPValue = pOutput.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            JoinType = pGPValue.GetAsText

            'Get the search tolerance
            pOutput = pArray.Element(4)
            pGPValue = pOutput.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim Sd_Tol As Double
            ' Empty or non-numeric tolerance text gives 0. For example, "2.5" gives 2.5, while an
            ' empty optional value gives 0.
            If (IsNumeric(pGPValue.GetAsText)) Then
                Sd_Tol = CDbl(pGPValue.GetAsText)
            Else
                Sd_Tol = 0
            End If

            'Get the update rules
            Dim JoinFieldsRules As New Dictionary(Of String, String)
            pOutput = pArray.Element(5)
            pGPValue = pOutput.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            'get the field (value table) and the update rule(valuetable)

            Dim ruleField As String
            Dim rule As String = String.Empty
            Dim pFieldGPVal As IGPValue
            Dim pRuleGPval As IGPValue
            Dim pGVT As IGPValueTable = CType(pGPValue, IGPValueTable)
            ' Collects field-to-rule pairs. Rows with an empty field or an empty rule are skipped,
            ' and for a repeated field the first rule seen is kept.
            For i As Integer = 0 To pGVT.RecordCount - 1
                pFieldGPVal = pGVT.GetValue(i, 0)
                If Not pFieldGPVal.IsEmpty Then
                    ruleField = pFieldGPVal.GetAsText
                    pRuleGPval = pGVT.GetValue(i, 1)
                    If Not pRuleGPval.IsEmpty Then
                        rule = pRuleGPval.GetAsText
                        If Not JoinFieldsRules.ContainsKey(ruleField) Then
                            JoinFieldsRules.Add(ruleField, rule)
                        End If
                    End If
                Else
                    Continue For
                End If

            Next

            'Get the Keep_All checkbox
            Dim KeepAll As Boolean
            pOutput = pArray.Element(6)
            pGPValue = pOutput.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The cast assumes the value is a boolean. Anything else throws and is reported by the
            ' Catch.
            Dim pGPBoolean As IGPBoolean = CType(pGPValue, IGPBoolean)
            KeepAll = pGPBoolean.Value

            'Get the Calculate area/length statistics checkbox
            Dim PropertyStat As Boolean
            pOutput = pArray.Element(7)
            pGPValue = pOutput.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPBoolean = CType(pGPValue, IGPBoolean)
            PropertyStat = pGPBoolean.Value

            Dim msg As String = "Check log file for details."
            Dim ToolName As String = "SpatialJoin"
            ' Paths are wrapped in double quotes so spaces inside them survive splitting. Join
            ' type, tolerance and the two booleans are not quoted.
            Dim TargetFC As String = """" & ET_GetDatasetPath(pInFC) & """"
            Dim JoinTable As String = """" & ET_GetDatasetPath(pJoinFC) & """"
            Dim OutputFC As String = """" & strOutput & """"
            Dim JoinFieldsRuleString As String = """" & stringListFromDic(JoinFieldsRules) & """"
            ' Fixed argument order: tool name, target, join, output, join type, tolerance, rules,
            ' KeepAll, PropertyStat. With tolerance 5 and flags set, the tail reads 5 "rules" True
            ' False, because VB concatenation writes booleans as True/False.
            Dim ToolArgument As String = ToolName & " " & TargetFC & " " & JoinTable & " " & OutputFC & " " & JoinType & " " & Sd_Tol & " " & JoinFieldsRuleString & " " & KeepAll & " " & PropertyStat
            Dim bResult As Boolean
            ' Success depends only on the Boolean returned here. Details are expected in a log
            ' file, which the message points to.
            bResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(ToolArgument)
            If Not bResult Then message.AddError(2, "Error occured in " & ToolName & msg)

        Catch
            ' Exceptions from any step above, including failed casts, are turned into a single
            ' error message.
            message.AddError(2, "Spatial Join error: " & Err.Description)
        End Try
    End Sub
End Class
