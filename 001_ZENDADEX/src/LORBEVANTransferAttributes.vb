' Implements a geoprocessing tool that copies chosen attribute fields from a reference polygon
' layer onto a source polygon layer, writing the result to a new feature class. ParameterInfo
' declares four parameters by position (source, reference, output, and a two-column field/method
' table). Validate and Execute both read them by those positions. Validate checks the inputs,
' cleans the field table and pushes a predicted output schema back into the output parameter.
' Execute turns the parameters into one quoted command string and hands it to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The pArray and pGPValue fields are shared: Validate
' fills pArray from ParameterInfo only when it is still empty, and Execute overwrites it.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Transfer attributes from a reference dataset
''' </summary>
''' <remarks></remarks>
Public Class LORBEVANTransferAttributes
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements IGPToolBackground

    ' used as variables to the CheckIO Function
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions that Validate checks against. Set lazily by Validate from
    ''' ParameterInfo and replaced with the runtime values by Execute, so whichever ran last decides
    ''' its contents.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities instance is created with the tool and reused for every unpack, decode, exists
    ''' and delete call in Validate and Execute.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass


    ''' <summary>
    ''' The getter defers entirely to ETCommon.ET_AllowBackground; the setter discards any assigned
    ''' value, so the property cannot be changed from outside.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get

            Return ETCommon.ET_AllowBackground()
        End Get

        Set(ByVal value As Boolean)
        End Set
    End Property

#Region "IGPFunction Members"
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Transfer Attributes"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function name object comes from a shared factory indexed by 40; that index must
            ' stay in step with whatever list LORBEVANUtils.CreateFunctionNames builds.
            Return CType(LORBEVANUtils.CreateFunctionNames(40), ESRI.ArcGIS.esriSystem.IName)

        End Get
    End Property

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1148
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved next to the running assembly, so it must be deployed in
            ' the same directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANTransferAttributes.xml"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANTransferAttributes"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim clsFact As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass

            Try

                ' This class id is not used by the first three parameters; it is assigned at the
                ' end as ControlCLSID of the fields table.
                clsFact.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                ' Parameters are appended in a fixed order (0 source, 1 reference, 2 output, 3
                ' field table). Validate and Execute address them only by index, so reordering
                ' here breaks both.
                Dim pParamarr As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()

                ' input dataset to transfer
                Dim pFCDomain As IGPFeatureClassDomain
                Dim pParamFC As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pFCDomain = New GPFeatureClassDomainClass()
                ' Restricting the domain to polygons means only polygon feature layers are
                ' accepted as the source.
                pFCDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParamFC.DataType = New Geoprocessing.GPFeatureLayerType
                pParamFC.Domain = pFCDomain
                pParamFC.Value = New Geoprocessing.GPFeatureLayer
                pParamFC.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Source dataset"
                pParamFC.Enabled = True
                pParamFC.Name = "source_dataset"
                pParamFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamarr.Add(pParamFC)


                ' reference dataset to transfer from
                pParamFC = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pFCDomain = New GPFeatureClassDomainClass()
                ' The reference layer gets its own new domain object with the same polygon-only
                ' restriction as the source.
                pFCDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParamFC.DataType = New Geoprocessing.GPFeatureLayerType
                pParamFC.Domain = pFCDomain
                pParamFC.Value = New Geoprocessing.GPFeatureLayer
                pParamFC.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Target Dataset"
                pParamFC.Enabled = True
                pParamFC.Name = "target_dataset"
                pParamFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamarr.Add(pParamFC)


                ' OUTPUT FEATURECLASS
                pParamFC = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' The output starts as an empty DEFeatureClass; Validate later replaces its value
                ' with a clone carrying the predicted polygon shape type and field list.
                pParamFC.DataType = New DEFeatureClassType
                pParamFC.Value = New DEFeatureClass
                pParamFC.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParamFC.DisplayName = "Output Feature Class"
                pParamFC.Enabled = True
                pParamFC.Name = "out_feature_class"

                pParamFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamarr.Add(pParamFC)



                ' list of fields to transfer
                pParamFC = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                Dim clsFactFields As UID = New ESRI.ArcGIS.esriSystem.UIDClass
                ' The same class id is passed for both value-table columns below.
                clsFactFields.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                ' create the composite domain to select from
                Dim pCodedValueDomain As IGPCodedValueDomain
                ' These three codes are the allowed transfer methods. Validate falls back to
                ' "Type" when a row has none, or when the chosen field is not numeric.
                pCodedValueDomain = New GPCodedValueDomainClass
                pCodedValueDomain.AddStringCode("Count", "Count")
                pCodedValueDomain.AddStringCode("Value", "Value")
                pCodedValueDomain.AddStringCode("Type", "Type")

                Dim pFieldDomain As IGPFieldDomain
                pFieldDomain = New GPFieldDomainClass
                ' The field domain limits the selectable fields to numeric and string types;
                ' combined below with the coded values in a composite domain on the whole
                ' parameter.
                pFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeString)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeString)

                Dim pCompositeDomain As IGPCompositeDomain
                pCompositeDomain = New GPCompositeDomainClass
                pCompositeDomain.AddDomain(pFieldDomain)
                pCompositeDomain.AddDomain(pCodedValueDomain)

                Dim pVTType As IGPValueTableType
                pVTType = New GPValueTableTypeClass
                Dim pFieldType As IGPDataType
                pFieldType = New FieldTypeClass
                ' Column 0 holds the field and column 1 the transfer method. Validate and Execute
                ' read GetValue(row, 0) and GetValue(row, 1), so the column order is fixed.
                pVTType.AddDataType(pFieldType, "Field", 10, clsFactFields)
                Dim pStringtype As IGPDataType
                pStringtype = New GPStringTypeClass
                pVTType.AddDataType(pStringtype, "Transfer Method", 10, clsFactFields)
                pParamFC.DataType = pVTType

                Dim vt As IGPValueTable
                ' The initial value is an empty table whose two column types match the value-table
                ' type declared above.
                vt = New GPValueTable
                vt.AddDataType(pFieldType)
                vt.AddDataType(pStringtype)
                pParamFC.Value = vt

                pParamFC.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Fields to transfer"
                pParamFC.Enabled = True
                ' The dependency on the source parameter gives the field column a dataset to draw
                ' its field list from.
                pParamFC.AddDependency("source_dataset")
                pParamFC.Name = "fields to transfer"
                pParamFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamFC.ControlCLSID = clsFact
                pParamFC.Domain = pCompositeDomain
                pParamarr.Add(pParamFC)

                Return pParamarr
            Catch
                ' Any failure while building the definitions yields Nothing instead of a partial
                ' array.
                Return Nothing

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the standard internal validation first, then walks every parameter with a value, adding
    ''' checks per index. Source and reference are decoded to feature classes so their geographic
    ''' coordinate systems can be compared. The field table is cleaned in place. The output
    ''' parameter receives a schema built from the source fields plus the selected reference fields.
    ''' Any exception becomes one error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        ' initialize messaging
        Dim i As Integer
        Dim GPMessage As IGPMessage
        Dim pUnkReturnMess As IGPMessages = New GPMessagesClass
        Dim pThisParam As IGPParameter
        Dim pThisParam_y As IGPParameter

        'Grab the other objects passed in (delimited tables and variables too!) so that we can access them directly
        Dim pInputFeatureClass As IFeatureClass = Nothing
        Dim pSecondInputFeatureClass As IFeatureClass = Nothing

        Try


            ' only compare if the file exist in display
            Dim strMkDupName As String
            Dim pQueryFilter As IQueryFilter
            ' Definitions are built once and kept in the shared field for later calls.
            If pArray Is Nothing Then
                pArray = Me.ParameterInfo
            End If

            ' The messages returned here hold one entry per parameter, indexed like pArray, which
            ' is why GetMessage(i) and ReplaceError(i, ...) below use the loop index.
            pUnkReturnMess = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                pThisParam = pArray.Element(i)
                pThisParam_y = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pThisParam_y)
                GPMessage = pUnkReturnMess.GetMessage(i)
                ' Parameters without a value are skipped, so no custom check or schema update
                ' happens until the user supplies one.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then 'Source dataset

                        'Check that existing dataset has a valid data source
                        If pGPUtilities.Exists(pGPValue) Then
                            strMkDupName = pGPValue.GetAsText()
                            If strMkDupName.Contains("%") Then
                                strMkDupName = ET_Utils.ET_DecodeVars(strMkDupName)
                            End If
                            pQueryFilter = Nothing
                            ' The decoded source class is kept in a local so that, on the next
                            ' iteration (i = 1), it can be compared with the reference class.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, pQueryFilter)

                        End If

                    ElseIf i = 1 Then 'Reference dataset
                        'Check that existing FeatureClass has a valid data source
                        If pGPUtilities.Exists(pGPValue) Then
                            strMkDupName = pGPValue.GetAsText()
                            If strMkDupName.Contains("%") Then
                                strMkDupName = ET_Utils.ET_DecodeVars(strMkDupName)
                            End If
                            pQueryFilter = Nothing
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pSecondInputFeatureClass, pQueryFilter)
                            'Check that internal FeatureClasses are in the same spatial reference
                            If Not pInputFeatureClass Is Nothing Then
                                Dim pGeoDataset As IGeoDataset
                                pGeoDataset = pInputFeatureClass
                                Dim pInputSpatRef As ISpatialReference
                                pInputSpatRef = pGeoDataset.SpatialReference
                                pGeoDataset = pSecondInputFeatureClass
                                Dim pSecInputSpatRef As ISpatialReference
                                pSecInputSpatRef = pGeoDataset.SpatialReference
                                If Not ETCommon.ET_CompareGCS(pInputSpatRef, pSecInputSpatRef) Then
                                    ' Severity 2 with the parameter index marks the reference
                                    ' parameter itself as invalid.
                                    pUnkReturnMess.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                End If
                            End If
                        End If


                    ElseIf i = 2 Then
                        'Output feature class
                        Dim Out_workspace As String = pGPValue.GetAsText
                        If (Out_workspace.Contains("%")) Then
                            ' Output paths containing "%" are passed through
                            ' ET_Utils.ET_DecodeVars before use, as for the two inputs.
                            Out_workspace = ET_Utils.ET_DecodeVars(Out_workspace)
                        End If
                        Dim editType As String = UsedInGP.ET_DatasourceTypeDetail(Out_workspace)

                    ElseIf i = 3 Then ' list of fields to transfer

                        ' what field is selected based on the input / ref dataset provided
                        Dim pThisParam_s As IGPParameter
                        Dim pThisParam_t As IGPParameter
                        pThisParam_s = paramvalues.Element(0)
                        pThisParam_t = paramvalues.Element(1)

                        Dim pThisParam_x As IGPParameter
                        pThisParam_x = paramvalues.Element(2)

                        ' get the input / ref dataset
                        Dim pInputGPValue As IGPValue
                        Dim pInputGPValue_s As IGPValue
                        pInputGPValue = pGPUtilities.UnpackGPValue(pThisParam_s)
                        pInputGPValue_s = pGPUtilities.UnpackGPValue(pThisParam_t)

                        Dim pInputGPValue_x As IGPValue
                        pInputGPValue_x = pGPUtilities.UnpackGPValue(pThisParam_x)

                        ' The output path is read again here from parameter 2, independent of the
                        ' i = 2 branch, because its workspace type decides how field definitions
                        ' are converted below.
                        Dim strOutTable As String = pInputGPValue_x.GetAsText
                        If (strOutTable.Contains("%")) Then
                            strOutTable = ET_Utils.ET_DecodeVars(strOutTable)

                        End If
                        Dim outputType As String = UsedInGP.ET_DatasourceTypeDetail(strOutTable)

                        ' get the first table
                        Dim inputTable As IDETable = pGPUtilities.DecodeDETable(pInputGPValue)
                        ' Without both decoded tables there is nothing to build a schema from, so
                        ' validation returns the messages gathered so far.
                        If inputTable Is Nothing Then GoTo CleanUpValidate

                        ' get the reference table
                        Dim referenceTable As IDETable = pGPUtilities.DecodeDETable(pInputGPValue_s)
                        If referenceTable Is Nothing Then GoTo CleanUpValidate

                        ' get the fields collections
                        Dim OutFields As IFieldsEdit = inputTable.Fields
                        Dim InFields As IFields = referenceTable.Fields

                        ' get clone of the InFields (to reset the order)
                        Dim clone As esriSystem.IClone
                        clone = OutFields
                        ' Edits go into a clone so the source table's own field collection is left
                        ' untouched while the output schema is assembled.
                        Dim OutFieldsNew As IFieldsEdit = clone.Clone

                        ' array of items to transfer
                        Dim outTransferFields As IGPValueTable
                        ' pGPValue still holds the unpacked value of parameter 3, so the field
                        ' table is edited directly. Removals and defaults made below are visible
                        ' to the user.
                        outTransferFields = pGPValue

                        Dim fieldPos As Integer
                        Dim pField As IField
                        Dim pGPString As IGPString
                        Dim pGPValueField As IGPValue
                        Dim pGPValueComposite As IGPValue
                        Dim fieldName As String
                        Dim fieldTransferMeth As String = String.Empty
                        Dim fields As New Dictionary(Of String, String)
                        ' The For bound is fixed when the loop starts, while RemoveRecord shrinks
                        ' the table. This guard stops the loop once the index passes the new
                        ' count. Example: 3 rows, row 1 removed → i2 goes back to 0, Next makes it
                        ' 1 (the shifted row), then 2 >= 2 exits.
                        For i2 As Integer = 0 To outTransferFields.RecordCount - 1
                            If i2 >= outTransferFields.RecordCount Then Exit For
                            pGPValueField = outTransferFields.GetValue(i2, 0)

                            If Not (pGPValueField.IsEmpty) Then

                                ' get data from the Fields column
                                fieldName = pGPValueField.GetAsText()
                                ' Field names are looked up in the reference table's fields, not
                                ' the source's; names not found there are dropped.
                                fieldPos = InFields.FindField(fieldName)

                                ' ensure that the field exist
                                If Not fieldPos = -1 Then

                                    ' now the transfer method
                                    pGPValueComposite = outTransferFields.GetValue(i2, 1)

                                    pField = InFields.Field(fieldPos)


                                    ' ensure that it is empty
                                    pGPString = New GPStringClass
                                    ' A row with a field but no method gets "Type" written back
                                    ' into the table, and the parameter's message is cleared.
                                    If pGPValueComposite.IsEmpty Then
                                        pGPString.Value = "Type"
                                        outTransferFields.SetValue(i2, 1, pGPString)
                                        pUnkReturnMess.ReplaceMessage(i, "")
                                    Else

                                        ' get the transfer method type
                                        fieldTransferMeth = pGPValueComposite.GetAsText

                                        ' remove type if a simple datatype
                                        If pField.Type > 3 Then
                                            If Not fieldTransferMeth = "Type" Then
                                                ' set it to type
                                                fieldTransferMeth = "Type"
                                                pGPString.Value = "Type"
                                                outTransferFields.SetValue(i2, 1, pGPString)
                                                pUnkReturnMess.ReplaceMessage(i, "")
                                            End If
                                        End If
                                    End If

                                    ' remove duplicates
                                    If fields.ContainsKey(fieldName) Then
                                        outTransferFields.RemoveRecord(i2)
                                        i2 -= 1
                                    Else
                                        ' When a row's method cell is not empty, fieldTransferMeth
                                        ' keeps its value from an earlier row unless the current
                                        ' row sets it.
                                        fields.Add(fieldName, fieldTransferMeth)
                                    End If

                                Else
                                    ' non-existent fields
                                    outTransferFields.RemoveRecord(i2)
                                    i2 -= 1
                                End If
                            End If
                        Next i2

                        Dim CorrectedFields As IFields
                        CorrectedFields = Nothing

                        ' Only three output kinds are accepted. Shapefile output converts the
                        ' cloned fields to dBASE-compatible definitions, geodatabase output to
                        ' geodatabase ones, and anything else is reported as unsupported.
                        If outputType = "Shapefile" Then
                            CorrectedFields = UsedInGP.ET_ConvertToDbfFields2(OutFieldsNew, Nothing)
                        ElseIf outputType = "PGDB" Or outputType = "FGDB" Then
                            Dim exita As Boolean = True
                            ' If the helper returns True and sets exita to False, the chosen
                            ' output name is rejected and validation stops there.
                            If UsedInGP.ET_DoesPGDBFeatureClassExist(strOutTable, exita) Then
                                If Not exita Then
                                    pUnkReturnMess.ReplaceError(i, 2, pThisParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                    GoTo CleanUpValidate
                                End If
                            End If

                            CorrectedFields = UsedInGP.ET_ConvertToPGDBFields2(OutFieldsNew)
                        Else
                            pUnkReturnMess.ReplaceError(i, 2, pThisParam.DisplayName & " Unsupported output workspace")
                            GoTo CleanUpValidate
                        End If

                        ' A Nothing result from the conversion leaves the unconverted clone in
                        ' place.
                        If Not CorrectedFields Is Nothing Then OutFieldsNew = CorrectedFields

                        ' set the field length
                        Dim FieldAssoc As New Dictionary(Of String, String)
                        ' Reference fields are also converted to dBASE-style definitions.
                        ' FieldAssoc is filled alongside and is keyed by the converted field name
                        ' here; its value is what gets compared with the names selected in the
                        ' table.
                        CorrectedFields = UsedInGP.ET_ConvertToDbfFields2(InFields, FieldAssoc)
                        If Not CorrectedFields Is Nothing Then InFields = CorrectedFields


                        ' add missing fields, imposing field length
                        For i2 As Integer = 0 To InFields.FieldCount - 1

                            pField = InFields.Field(i2)
                            ' Reference fields are added only if selected, not geometry or object
                            ' id, and not already present by name in the output fields. Each is
                            ' added as a clone so the reference definition is not shared.
                            If fields.ContainsKey(FieldAssoc.Item(pField.Name)) Then
                                If Not (pField.Type = esriFieldType.esriFieldTypeGeometry) Then
                                    If Not (pField.Type = esriFieldType.esriFieldTypeOID) Then
                                        If OutFieldsNew.FindField(pField.Name) = -1 Then
                                            clone = pField
                                            OutFieldsNew.AddField(clone.Clone)
                                        End If
                                    End If
                                End If
                            End If
                        Next i2

                        ' set the new field dropdown
                        clone = pInputGPValue_x
                        ' The output value is cloned before editing, then given polygon shape type
                        ' and the assembled fields. It is packed back into parameter 2 so the
                        ' output's field list reflects the transfer before the tool runs.
                        pInputGPValue_x = clone.Clone
                        Dim gpDE As IDEFeatureClass = pInputGPValue_x
                        gpDE.ShapeType = esriGeometryType.esriGeometryPolygon
                        inputTable = gpDE
                        inputTable.Fields = OutFieldsNew
                        pInputGPValue_x = inputTable
                        pGPUtilities.PackGPValue(pInputGPValue_x, pThisParam_x)

                    End If
                End If

            Next i


CleanUpValidate:

            Return pUnkReturnMess


        Catch ex As Exception
            ' Any exception is reported as a general error rather than against a specific
            ' parameter.
            pUnkReturnMess.AddError(2, "EH " & Err.Description & " Validate")
            Return pUnkReturnMess

        End Try
    End Function

    ''' <summary>
    ''' Decodes the source and reference layers, handles an existing output according to the
    ''' overwrite setting, and collects the field/method pairs. It then runs the transfer as one
    ''' quoted command string; failures from the runner or exceptions become error messages.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction.Execute

        Dim pThisParam As IGPParameter
        Dim pOutputFeatureClass As IFeatureClass = Nothing
        Dim pSecondInputFeatureClass As IFeatureClass = Nothing


        Try

            ' Make reference to the input datasets
            pArray = paramvalues

            Dim pQueryFilter As IQueryFilter

            ' get the input dataset
            pThisParam = pArray.Element(0)
            pGPValue = pThisParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pQueryFilter = Nothing
            ' The source layer decodes into pOutputFeatureClass; its dataset path becomes the
            ' first argument of the command.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pOutputFeatureClass, pQueryFilter)

            ' get the reference dataset
            pThisParam = pArray.Element(1)
            pGPValue = pThisParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pSecondInputFeatureClass, pQueryFilter)

            ' get the output dataset
            pThisParam = pArray.Element(2)
            pGPValue = pThisParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim outFeatureClassName As String = pGPValue.GetAsText()
            Dim pGeoProcessorSettings As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when overwriting is enabled in the environment.
            ' Otherwise the tool stops with an error before anything runs.
            If pGPUtilities.Exists(pGPValue) Then

                If pGeoProcessorSettings.OverwriteOutput = True Then
                    message.AddWarning(outFeatureClassName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFeatureClassName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If

            End If


            ' now process the field
            pThisParam = pArray.Element(3)
            pGPValue = pThisParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim fields As New Dictionary(Of String, String)
            Dim outTransferFields As IGPValueTable
            outTransferFields = pGPValue
            Dim fieldName As String
            Dim fieldTransferMeth As String

            ' Unlike Validate, rows with an empty method are skipped rather than defaulted, and
            ' only the first method seen for a field name is kept.
            For i As Integer = 0 To outTransferFields.RecordCount - 1
                Dim fieldNameGP As IGPValue = outTransferFields.GetValue(i, 0)

                If Not (fieldNameGP.IsEmpty) Then

                    ' get data from the Fields column
                    fieldName = fieldNameGP.GetAsText()
                    Dim fieldTypeGP As IGPValue = outTransferFields.GetValue(i, 1)
                    If Not (fieldTypeGP.IsEmpty) Then
                        fieldTransferMeth = fieldTypeGP.GetAsText

                        ' add to field list
                        If Not fields.ContainsKey(fieldName) Then
                            fields.Add(fieldName, fieldTransferMeth)
                        End If

                    End If

                End If
            Next


            Dim command As String
            Dim errMess As String = "Check log file for details."
            Dim CommandName As String = "TransferAttributes"
            Dim retValue As Boolean
            Dim inFile As String
            Dim refFile As String
            Dim outFiles As String
            Dim FieldList As String

            ' Each argument is wrapped in double quotes so paths or field lists with spaces stay
            ' single arguments.
            inFile = """" & UsedInGP.ET_GetDatasetPath(pOutputFeatureClass) & """"
            refFile = """" & UsedInGP.ET_GetDatasetPath(pSecondInputFeatureClass) & """"
            outFiles = """" & outFeatureClassName & """"
            ' Final command shape: TransferAttributes "source path" "reference path" "output name"
            ' "field list", with the field list formatted from the dictionary by
            ' UsedInGP.stringListFromDic.
            FieldList = """" & UsedInGP.stringListFromDic(fields) & """"

            'list of fields to transfer
            command = CommandName + " " + inFile + " " + refFile + " " + outFiles + " " + FieldList

            'Run Command Line Function
            retValue = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(command)

            ' A False return from the runner is the only failure signal; the message points the
            ' user to the log, with CommandName joined directly to errMess.
            If Not retValue Then
                message.AddError(2, "Error occured in " & CommandName + errMess)
            End If

            Exit Sub


        Catch ex As Exception
            ' Exceptions from decoding, deleting or running are reported as a single error.
            message.AddError(2, "Transfer Attributes error: " & Err.Description)
        End Try
    End Sub
#End Region

End Class
