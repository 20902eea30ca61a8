' Defines a geoprocessing tool that dissolves polygon features: it describes five positional
' parameters to the geoprocessing framework, checks and completes them while the user edits, and
' hands the actual dissolve to an external runner as one command string. ParameterInfo builds the
' parameter list. Validate runs the framework's internal validation against that list, then adds
' its own checks: the output folder and schema, pruning of bad field rows, and defaulting of
' update rules. Execute reads the same positions, deletes or refuses an existing output according
' to the overwrite setting, and formats the command. The pArray and pGPValue fields are shared by
' Validate and Execute, so parameter order must stay identical across all three members.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.IO


''' <summary>
''' Geoprocessing tool object. Parameter positions 0 to 4 are input layer, output feature class,
''' dissolve fields, update rules and multipart flag, and every member indexes them by position.
''' </summary>
Public Class LORBEVANDissolvePolygons
    Implements IGPFunction
    Implements IGPToolBackground

    'Local members
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter list used by Validate. It is built lazily from ParameterInfo, but Execute
    ''' overwrites it with the run-time values, so a later Validate on the same instance indexes
    ''' those values instead.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' A single utilities instance, cast to IGPUtilities or IGPUtilities3 as needed for unpacking,
    ''' existence checks, deletion and decoding.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    ''' <summary>
    ''' The getter delegates to ET_AllowBackground. The setter discards assignments, so the reported
    ''' value never changes through this property.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ReadOnly Property IGPFunction_DisplayName() As String Implements Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Dissolve Polygons"
            'tool name
        End Get
    End Property

    ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements Geoprocessing.IGPFunction.FullName
        Get
            ' The tool's name object comes from the shared factory in LORBEVANUtils, keyed by this
            ' tool's identifier.
            Return CType(LORBEVANUtils.CreateFunctionNames(136), IName)
            'function (tool) id
        End Get
    End Property

    ReadOnly Property IGPFunction_HelpContext() As Integer Implements Geoprocessing.IGPFunction.HelpContext
        Get
            ' Topic number inside the help file returned by IGPFunction_HelpFile.
            Return 1044
        End Get
    End Property

    ReadOnly Property IGPFunction_HelpFile() As String Implements Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is expected beside the running application's executable.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    ReadOnly Property IGPFunction_MetadataFile() As String Implements Geoprocessing.IGPFunction.MetadataFile
        Get
            'metadata file name(i.e. "metadatafile.xml")
            Return "LORBEVANDissolvePolygons.xml"
        End Get
    End Property

    ReadOnly Property IGPFunction_Name() As String Implements Geoprocessing.IGPFunction.Name
        Get
            ' Must match the name the function factory uses for this tool.
            Return "LORBEVANDissolvePolygons"
            'tool or toolset name
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements Geoprocessing.IGPFunction.IsLicensed
        ' Always reports the tool as licensed, so no licence check gates execution.
        Return True
    End Function

    ''' <summary>
    ''' Builds a new parameter array on every read, in the fixed order that Validate and Execute
    ''' rely on. Any exception while building returns Nothing instead of a partial list.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim pid As UID = New UIDClass
                ' Control UID assigned to both value-table parameters (dissolve fields and update
                ' rules), so the two share the same editing control.
                pid.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                Dim pParameters As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pParam As IGPParameterEdit = New GPParameterClass
                Dim pFCDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' Restricts the input layer to polygon geometry, so point or line layers fail
                ' framework validation.
                pFCDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParam.DataType = New GPFeatureLayerTypeClass
                pParam.Domain = CType(pFCDomain, IGPDomain)
                pParam.Value = New GPFeatureLayerClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Position 0: the required input polygon layer. The two field parameters declare a
                ' dependency on its name.
                pParameters.Add(pParam)

                'Output feature class
                pParam = New GPParameterClass
                pParam.DataType = New DEFeatureClassTypeClass
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Position 1: the required output feature class. Validate later replaces this
                ' value with a copy carrying the derived schema.
                pParameters.Add(pParam)

                pParam = New GPParameterClass

                'Dissolve Fields
                Dim pFieldUid As UID = New UIDClass
                ' Column UID passed when each value-table column is defined. The update-rules
                ' columns use the same value.
                pFieldUid.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim pVTType As IGPValueTableType = New GPValueTableType
                Dim pFieldType As IGPDataType = New FieldType
                Dim pDomain As IGPFieldDomain = New GPFieldDomain
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle)
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                ' Dissolve fields may be small integer, integer, single, double, string or date.
                ' Geometry and other types are excluded at this level.
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate)
                pParam.Domain = pDomain
                ' One column labelled "Field" with width 10. Each row of the table names one
                ' dissolve field.
                pVTType.AddDataType(pFieldType, "Field", 10, pFieldUid)
                pParam.DataType = pVTType
                Dim pVT As IGPValueTable = New GPValueTable
                pVT.AddDataType(pFieldType)
                pParam.Value = pVT
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Dissolve Fields"
                pParam.Enabled = True
                ' The dependency on input_dataset lets the field picker list the input layer's
                ' fields.
                pParam.AddDependency("input_dataset")
                pParam.Name = "Dissolve_Fields"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pid
                ' Position 2: the optional dissolve-fields table.
                pParameters.Add(pParam)

                'Update Rules
                pParam = New GPParameterClass
                Dim pCDType As IGPDataType
                Dim pStringType As IGPDataType
                Dim pCDVTType As IGPValueTableType
                Dim pCDVT As IGPValueTable
                Dim pFieldUid2 As UID = New UIDClass
                pFieldUid2.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim pCDDomain As IGPCodedValueDomain = New GPCodedValueDomain
                ' The four rule keywords offered for the second column. Validate enforces which of
                ' them suit each field type.
                pCDDomain.AddStringCode("FIRST", "FIRST")
                pCDDomain.AddStringCode("SUM", "SUM")
                pCDDomain.AddStringCode("MIN", "MIN")
                pCDDomain.AddStringCode("MAX", "MAX")
                ' Field types accepted in the Field column of the update-rules table. String is
                ' added twice, and date fields are not included here.
                Dim pFieldDomain1 As IGPFieldDomain = New GPFieldDomain
                pFieldDomain1.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                pFieldDomain1.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                pFieldDomain1.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle)
                pFieldDomain1.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                pFieldDomain1.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
                pFieldDomain1.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                Dim pFieldDomain2 As IGPFieldDomain = New GPFieldDomain
                pFieldDomain2.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                pFieldDomain2.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                pFieldDomain2.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle)
                pFieldDomain2.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                pFieldDomain2.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
                ' Composite domain combining the field-type domain, the rule keyword list and a
                ' second field-type domain, applied to the whole update-rules parameter.
                Dim pCDomain As IGPCompositeDomain = New GPCompositeDomain
                pCDomain.AddDomain(pFieldDomain1)
                pCDomain.AddDomain(pCDDomain)
                pCDomain.AddDomain(pFieldDomain2)
                pCDVTType = New GPValueTableType
                pFieldType = New FieldType
                pCDVTType.AddDataType(pFieldType, "Field", 10, pFieldUid2)
                pStringType = New GPStringType
                ' Second column "Update Rule" holds a string. Column 0 is the field name and
                ' column 1 is the rule, matching GetValue(row, 0) and GetValue(row, 1) in Validate
                ' and Execute.
                pCDVTType.AddDataType(pStringType, "Update Rule", 10, pFieldUid2)
                pParam.DataType = pCDVTType
                pCDVT = New GPValueTable
                pCDVT.AddDataType(pFieldType)
                pCDVT.AddDataType(pStringType)
                pParam.Value = pCDVT
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Attribute Update Rules"
                pParam.Enabled = True
                pParam.AddDependency("input_dataset")
                pParam.Name = "Update_Rules"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pid
                pParam.Domain = pCDomain
                ' Position 3: the optional update-rules table.
                pParameters.Add(pParam)

                'create multipart
                pParam = New GPParameterClass
                pParam.DataType = New GPBooleanType
                pParam.Value = New GPBoolean
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Create Multipart"
                pParam.Enabled = True
                pParam.Name = "Create_Multipart"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' Position 4: the optional multipart flag. Execute reads it as IGPBoolean and
                ' writes it into the command as True or False.
                pParameters.Add(pParam)


                'Done
                Return pParameters
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns one message per parameter, produced by InternalValidate and then amended per
    ''' position. Any Exit Try below stops checking the remaining parameters and returns the
    ''' messages gathered so far, and any exception adds a single error.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As Geodatabase.IGPMessages Implements Geoprocessing.IGPFunction.Validate
        Dim vMessages As IGPMessages = New GPMessagesClass
        Try
            ' Built only once per instance, so repeated validations reuse the same list unless
            ' Execute has replaced it.
            If pArray Is Nothing Then pArray = CType(IGPFunction_ParameterInfo, IArray)
            ' Framework validation comes first and creates the per-parameter messages that later
            ' ReplaceError and ReplaceMessage calls overwrite by index.
            vMessages = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim p As IGPParameter
            Dim pGPParam As IGPParameter
            Dim inputDS As String
            For i As Integer = 0 To pArray.Count - 1
                p = CType(pArray.Element(i), IGPParameter)
                pGPParam = CType(paramvalues.Element(i), IGPParameter)

                ' The unpacked value is stored in the shared pGPValue field. The branches below
                ' read it as the value of parameter i.
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPParam)
                Dim iMessage As IGPMessage = vMessages.GetMessage(i)
                ' Parameters with no value are left with whatever message InternalValidate gave
                ' them.
                If Not pGPValue.IsEmpty Then
                    ' The input path is only resolved, with environment-style %variables% expanded
                    ' when present. No message is changed for position 0.
                    If i = 0 Then 'bypass Input DS
                        If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                            inputDS = pGPValue.GetAsText
                            If inputDS.Contains("%") Then
                                inputDS = ET_DecodeVars(inputDS)
                            End If
                        End If
                    ElseIf i = 1 Then

                        ' For the output, the text is the target path. A "%" in it triggers
                        ' ET_DecodeVars before the path is inspected.
                        inputDS = pGPValue.GetAsText
                        If inputDS.Contains("%") Then
                            inputDS = ET_DecodeVars(inputDS)
                        End If
                        ' Classifies the output location. Later branches compare the result with
                        ' "Shapefile", "PGDB" and "FGDB", and an empty result skips the schema
                        ' step.
                        Dim inputDT As String = UsedInGP.ET_DatasourceTypeDetail(inputDS)
                        Dim dInfo As DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(inputDS)
                        ' The output's parent is the folder or database that must already exist. A
                        ' read-only parent makes the output parameter an error, and so does a
                        ' missing one.
                        dInfo = dInfo.Parent
                        If dInfo.Exists Then
                            If (dInfo.Attributes And FileAttributes.ReadOnly) > 0 Then
                                vMessages.ReplaceError(i, 2, (p.DisplayName & ": " & dInfo.FullName & " is read only"))
                                Exit Try
                            End If
                        Else
                            vMessages.ReplaceError(i, 2, (p.DisplayName & ": " & dInfo.FullName & " does not exist"))
                            Exit Try
                        End If
                        If Not inputDT = String.Empty Then

                            Dim pGPParamIn As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                            Dim InputVal As IGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pGPParamIn)
                            Dim pDEInTable As IDETable
                            ' Turns the input layer value into a table description so its fields
                            ' can be copied. If this yields Nothing, validation stops without
                            ' touching the output schema.
                            pDEInTable = CType(pGPUtilities, IGPUtilities3).DecodeDETable(InputVal) 'conmvert the input (IGPvalue to feature class
                            If pDEInTable Is Nothing Then
                                Exit Try
                            End If
                            Dim pInFC As IDEFeatureClass = pDEInTable
                            Dim pInFields As IFieldsEdit = CType(pDEInTable.Fields, IFieldsEdit)
                            Dim pClone As IClone = CType(pInFields, IClone)
                            ' The field set is cloned, so the conversions and the added ET_ID
                            ' field below never modify the input's own field collection.
                            Dim pNewInFields As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)

                            Dim pNewFields As IFields = Nothing
                            Dim ip As Integer

                            If inputDT = "Shapefile" Then
                                ' Shapefile output gets its field definitions converted by
                                ' ET_ConvertToDbfFields2 to suit a dBASE table.
                                pNewFields = UsedInGP.ET_ConvertToDbfFields2(CType(pNewInFields, IFields), Nothing)
                            ElseIf inputDT = "PGDB" Or inputDT = "FGDB" Then
                                'check that pgdb feature class should not have the same name as the input feature class name
                                Dim ETgdbexists As Boolean = True
                                ' For geodatabase output, the error is raised only when the helper
                                ' returns True and sets the ByRef flag to False. Any other
                                ' combination continues to field conversion.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(inputDS, ETgdbexists) Then
                                    If Not ETgdbexists Then
                                        vMessages.ReplaceError(i, 2, (p.DisplayName & " Cannot use the name specified. Please set a different name for the output."))
                                        Exit Try
                                    End If
                                End If
                                pNewFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pNewInFields, IFields))
                            Else
                                ' Any location type other than Shapefile, PGDB or FGDB is an error
                                ' on the output parameter.
                                vMessages.ReplaceError(i, 2, p.DisplayName & " Unsupported output workspace")
                                Exit Try
                            End If
                            ' If the conversion returns Nothing, the unconverted clone is kept as
                            ' the output schema.
                            If Not pNewFields Is Nothing Then
                                pNewInFields = CType(pNewFields, IFieldsEdit)
                            End If

                            ip = pNewInFields.FindField("ET_ID")
                            ' FindField returns -1 when no field has that name. In that case an
                            ' integer ET_ID field is appended, so the output schema always
                            ' contains ET_ID.
                            If ip = -1 Then 'ip is the index of the ET_ID field otherwise ip = -1
                                Dim pNewField As IFieldEdit2
                                pNewField = New [Field]
                                pNewField.Name = "ET_ID"
                                pNewField.Type = esriFieldType.esriFieldTypeInteger
                                pNewInFields.AddField(CType(pNewField, IField))
                            End If
                            'Copy the input object to an output object
                            pClone = CType(pGPValue, IClone)
                            ' The output value is cloned and given the input's shape type and the
                            ' derived fields. Packing it back into the parameter lets downstream
                            ' model tools see the output schema before the tool runs.
                            Dim myOutGPVal As IGPValue = CType(pClone.Clone, IGPValue)
                            Dim myOutFC2 As IDEFeatureClass = CType(myOutGPVal, IDEFeatureClass)
                            myOutFC2.ShapeType = pInFC.ShapeType
                            Dim myDETable As IDETable = CType(myOutFC2, IDETable)
                            myDETable.Fields = CType(pNewInFields, IFields)
                            'Pack value back into parameter
                            myOutGPVal = CType(myDETable, IGPValue)
                            CType(pGPUtilities, IGPUtilities).PackGPValue(myOutGPVal, pGPParam)

                        End If
                    ElseIf i = 2 Then
                        'Update Rules
                        Dim pParamIn As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                        ' At position 2 the shared pGPValue holds the dissolve-fields table.
                        ' Element 1 supplies the text passed to ET_DatasourceTypeDetail.
                        Dim pParamDissFlds As IGPParameter = CType(paramvalues.Element(1), IGPParameter)


                        Dim InputVal As IGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pParamIn)
                        Dim InputFlds As IGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pParamDissFlds)
                        inputDS = InputFlds.GetAsText
                        If inputDS.Contains("%") Then
                            inputDS = ET_DecodeVars(inputDS)
                        End If
                        Dim inputDT As String = UsedInGP.ET_DatasourceTypeDetail(inputDS)
                        Dim pDEInTable As IDETable
                        ' Open the input dataset and convert record numbers to Object ID
                        pDEInTable = CType(pGPUtilities, IGPUtilities3).DecodeDETable(InputVal)

                        If pDEInTable Is Nothing Then
                            Exit Try
                        End If
                        Dim pInFC As IDEFeatureClass = pDEInTable
                        Dim pInFields As IFieldsEdit = CType(pDEInTable.Fields, IFieldsEdit)
                        Dim pClone As IClone = CType(pInFields, IClone)
                        Dim pNewInFields As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)

                        ' Scans the dissolve-field rows. The first row whose field is absent from
                        ' the input, is the geometry field or is not editable is removed, and
                        ' scanning then stops. Removing a row shifts the later rows, so at most
                        ' one row is dropped per validation.
                        Dim myGPValueTable As IGPValueTable = CType(pGPValue, IGPValueTable)
                        Dim ip As Integer
                        For flds As Integer = 0 To myGPValueTable.RecordCount - 1
                            Dim fldVal As IGPValue = myGPValueTable.GetValue(flds, 0)
                            If Not fldVal.IsEmpty Then
                                Dim fldVal2 As String = fldVal.GetAsText
                                ip = pNewInFields.FindField(fldVal2)
                                If Not ip = -1 Then
                                    Dim pfld As IField = pNewInFields.Field(ip)
                                    If Not pfld.Type = esriFieldType.esriFieldTypeGeometry Then
                                        If pfld.Editable Then
                                        Else
                                            myGPValueTable.RemoveRecord(flds)
                                            Exit For
                                        End If
                                    Else
                                        myGPValueTable.RemoveRecord(flds)
                                        Exit For
                                    End If
                                Else
                                    myGPValueTable.RemoveRecord(flds)
                                    Exit For
                                End If
                            End If
                        Next
                    ElseIf i = 3 Then
                        'check data type, or making sure there is a default value
                        Dim pParamIn As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                        ' At position 3 the shared pGPValue holds the update-rules table. Elements
                        ' 0 and 1 are read the same way as in the position 2 branch.
                        Dim pParamDissFlds As IGPParameter = CType(paramvalues.Element(1), IGPParameter)


                        Dim InputVal As IGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pParamIn)
                        Dim InputFlds As IGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pParamDissFlds)
                        inputDS = InputFlds.GetAsText
                        If inputDS.Contains("%") Then
                            inputDS = ET_DecodeVars(inputDS)
                        End If
                        Dim inputDT As String = UsedInGP.ET_DatasourceTypeDetail(inputDS)
                        Dim pDEInTable As IDETable
                        ' Open the input dataset and convert record numbers to Object ID
                        pDEInTable = CType(pGPUtilities, IGPUtilities3).DecodeDETable(InputVal)

                        If pDEInTable Is Nothing Then
                            Exit Try
                        End If
                        Dim pInFC As IDEFeatureClass = pDEInTable
                        Dim pInFields As IFieldsEdit = CType(pDEInTable.Fields, IFieldsEdit)
                        Dim pClone As IClone = CType(pInFields, IClone)
                        Dim pNewInFields As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)

                        ' For each valid row, fills in or corrects the rule in column 1. Rows
                        ' naming missing, geometry or non-editable fields are removed one per
                        ' validation, as at position 2.
                        Dim myGPValueTable As IGPValueTable = CType(pGPValue, IGPValueTable)
                        Dim existingValue As String = String.Empty
                        Dim defaultValue As String = String.Empty
                        Dim ip As Integer

                        For flds As Integer = 0 To myGPValueTable.RecordCount - 1
                            Dim fldVal As IGPValue = myGPValueTable.GetValue(flds, 0)
                            If Not fldVal.IsEmpty Then
                                Dim fldVal2 As String = fldVal.GetAsText
                                ip = pNewInFields.FindField(fldVal2)
                                If Not ip = -1 Then
                                    Dim pfld As IField = pNewInFields.Field(ip)
                                    If Not pfld.Type = esriFieldType.esriFieldTypeGeometry Then
                                        If pfld.Editable Then
                                            Dim upfldVal As IGPValue = myGPValueTable.GetValue(flds, 1)
                                            Dim pUpdateField As New GPString
                                            If upfldVal.IsEmpty Then
                                                ' In esriFieldType, small integer, integer, single
                                                ' and double come before string, so this test means
                                                ' "numeric field". For example, an empty rule on a
                                                ' Double field becomes SUM, and an empty rule on a
                                                ' String field becomes FIRST.
                                                If pfld.Type <= esriFieldType.esriFieldTypeDouble Then
                                                    pUpdateField.Value = "SUM"
                                                Else
                                                    pUpdateField.Value = "FIRST"
                                                End If
                                                myGPValueTable.SetValue(flds, 1, CType(pUpdateField, IGPValue))
                                                ' An empty text clears the update-rules parameter's
                                                ' message after a rule was filled in.
                                                vMessages.ReplaceMessage(i, "")
                                            Else
                                                defaultValue = upfldVal.GetAsText
                                                ' Numeric fields keep SUM, MIN or MAX and anything
                                                ' else becomes SUM, so FIRST on an Integer field
                                                ' turns into SUM. Non-numeric fields accept only
                                                ' FIRST, so SUM on a String field turns into FIRST.
                                                If pfld.Type <= esriFieldType.esriFieldTypeDouble Then
                                                    If Not defaultValue = "SUM" And Not defaultValue = "MIN" And Not defaultValue = "MAX" Then
                                                        pUpdateField.Value = "SUM"
                                                        myGPValueTable.SetValue(flds, 1, CType(pUpdateField, IGPValue))
                                                        vMessages.ReplaceMessage(i, "")
                                                    End If
                                                Else
                                                    If Not defaultValue = "FIRST" Then
                                                        pUpdateField.Value = "FIRST"
                                                        myGPValueTable.SetValue(flds, 1, CType(pUpdateField, IGPValue))
                                                        vMessages.ReplaceMessage(i, "")
                                                    End If
                                                End If

                                            End If

                                        Else
                                            myGPValueTable.RemoveRecord(flds)
                                            Exit For
                                        End If
                                    Else
                                        myGPValueTable.RemoveRecord(flds)
                                        Exit For
                                    End If
                                Else
                                    myGPValueTable.RemoveRecord(flds)
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            Next i
        Catch ex As Exception
            ' Any failure during validation is reported as one error carrying Err.Description,
            ' added after the messages already built.
            vMessages.AddError(2, "EH " & Err.Description & " Validate")
        End Try
        Return vMessages
    End Function

    ''' <summary>
    ''' Execute reads the parameters by position, turns them into one command string and hands it to
    ''' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. Failures are reported through message rather than thrown.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction.Execute


        ' Filled by DecodeFeatureLayer. Its dataset path becomes the first argument of the
        ' command.
        Dim pInFc As IFeatureClass = Nothing
        Dim pGPParam As IGPParameter
        Dim outputDS As String = String.Empty


        Try

            ' Run-time values replace the shared parameter list, so every Element(n) below reads
            ' the user's values in ParameterInfo order.
            pArray = paramvalues

            'get the input dataset
            pGPParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParam.Value

            ' Values coming from model variables are unpacked to their underlying value before
            ' decoding. Each parameter read below repeats this step.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim pQueryFilter As IQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFc, pQueryFilter)

            Dim inputDS As String

            'get the output dataset
            pGPParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            outputDS = pGPValue.GetAsText

            'check to see if output featureclass exists
            Dim ogpSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)

            ' An existing output is deleted only when the geoprocessing overwrite setting is on.
            ' Otherwise the tool adds an error and returns before running anything.
            If pGPUtilities.Exists(pGPValue) Then
                If ogpSettings.OverwriteOutput Then
                    message.AddWarning(outputDS + " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    'error
                    message.AddError(2, outputDS + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            'get the dissolve fields
            pGPParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            inputDS = pGPValue.GetAsText

            Dim dissolveFlds As New List(Of String)
            Dim pGPValueTable As IGPValueTable
            Dim myGPValue As IGPValue
            Dim dissolveFld As String

            ' Collects the dissolve field names from column 0 in row order, skipping empty cells.
            ' An empty table gives an empty list.
            pGPValueTable = CType(pGPValue, IGPValueTable)
            If pGPValueTable.RecordCount > 0 Then
                For fld = 0 To pGPValueTable.RecordCount - 1
                    myGPValue = pGPValueTable.GetValue(fld, 0)
                    If Not myGPValue.IsEmpty Then
                        dissolveFld = myGPValue.GetAsText
                        dissolveFlds.Add(dissolveFld)
                    End If

                Next

            End If

            Dim updateRulesDic As New Dictionary(Of String, String)
            Dim pAOIUpdateRules As IGPValueTable
            Dim updateFld As String
            Dim myUpdateRule As IGPValue

            pGPParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim updateFldsDic As New Dictionary(Of String, String)
            Dim dissolveFlds3 As String = String.Empty
            pAOIUpdateRules = CType(pGPValue, IGPValueTable)
            ' Builds the field-to-rule map from the two columns. Rows with an empty field or an
            ' empty rule are skipped, and if a field appears twice, its first rule is kept.
            For fld = 0 To pAOIUpdateRules.RecordCount - 1
                myGPValue = pAOIUpdateRules.GetValue(fld, 0)
                If Not myGPValue.IsEmpty Then
                    updateFld = myGPValue.GetAsText
                    myUpdateRule = pAOIUpdateRules.GetValue(fld, 1)
                    If Not myUpdateRule.IsEmpty Then
                        Dim updateRule2 As String = myUpdateRule.GetAsText
                        If Not updateRulesDic.ContainsKey(updateFld) Then
                            updateRulesDic.Add(updateFld, updateRule2)
                        End If
                    End If
                End If

            Next

            pGPParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = pGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim multipart As IGPBoolean
            multipart = CType(pGPValue, IGPBoolean)
            ' The multipart parameter is read directly as IGPBoolean, and its value is written
            ' into the command as True or False.
            Dim bMultipart As Boolean = multipart.Value


            ' Each list is flattened to one string by the UsedInGP helpers and wrapped in double
            ' quotes, so it travels as a single argument.
            Dim dissflds As String = """" + UsedInGP.stringListFromList(dissolveFlds) + """"
            Dim upRules As String = """" + UsedInGP.stringListFromDic(updateRulesDic) + """"

            Dim funcMessage As String = "Check log file for details."
            Dim toolname As String = "DissolvePolygons"
            Dim psInputDS As String = """" + UsedInGP.ET_GetDatasetPath(pInFc) + """"
            Dim psOutputDS As String = """" + outputDS + """"
            ' Argument order is tool name, quoted input path, quoted output path, quoted dissolve
            ' fields, quoted update rules, multipart flag. The result has the form
            ' DissolvePolygons "<input>" "<output>" "<fields>" "<rules>" False.
            Dim funcString As String = toolname + " " + psInputDS + " " + psOutputDS + " " + dissflds + " " + upRules + " " + bMultipart.ToString
            ' The runner reports success as a Boolean. A False result becomes an error that points
            ' the user to the log file.
            If Not LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(funcString) Then
                message.AddError(2, "Error occured in " + toolname + funcMessage)
            End If
        Catch
            ' Any exception while reading parameters or running the command is turned into an
            ' error message built from Err.Description, so Execute never throws to the framework.
            message.AddError(2, "Clean Pseudo Nodes error: " & Err.Description)
        End Try
    End Sub
End Class
