' Defines an ArcGIS geoprocessing tool, shown as "Clean Pseudo Nodes", that takes a polyline
' feature layer, an output feature class, optional dissolve fields and optional per-field
' attribute update rules, and hands the work to an external command. ParameterInfo builds the four
' parameters in a fixed order (input, output, dissolve fields, update rules), and both Validate
' and Execute address them by that index, so the order must not change. Validate runs the standard
' checks, then gives the output parameter a schema derived from the input fields and trims or
' normalises the rows of the two value tables. Execute unpacks the same four values, handles
' overwriting, turns the tables into a field list and a field-to-rule map, and passes them as one
' quoted command string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The fields pArray and
' pGPValue are reused by both methods as working storage.
Imports System.IO

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem


Public Class LORBEVANCleanPseudo
    Implements IGPFunction
    Implements IGPToolBackground


#Region "class variables"

    ''' <summary>
    ''' Scratch value reused by Validate and Execute; each step overwrites it, so it only means
    ''' something right after it is assigned.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Parameter array: Validate builds it lazily from ParameterInfo on first use, and Execute
    ''' replaces it with the runtime parameter values.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' A single GPUtilities instance serves all unpacking, packing, existence checks, deletes and
    ''' decoding in this class.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilities

#End Region


#Region "Background processing"
    ''' <summary>
    ''' Whether the tool may run in the background is decided by ETCommon.ET_AllowBackground; the
    ''' setter discards its value, so callers cannot change it.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
#End Region

#Region "IGPFunction Interface implementation"

    ''' <summary>
    ''' Caption shown to users; it is distinct from the internal name returned by IGPFunction_Name.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DisplayName() _
        As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            'get the displayname
            Return "Clean Pseudo Nodes"

        End Get
    End Property


    Private ReadOnly Property IGPFunction_FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function name object comes from the shared LORBEVANUtils helper, selected by
            ' this integer; the result is cast to IName to satisfy the interface.
            Dim intEleNo As Integer = 10
            Return CType(LORBEVANUtils.CreateFunctionNames(intEleNo), IName)

        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            'get the helpcontext
            Return 1016

        End Get
    End Property

    ''' <summary>
    ''' The help file is resolved against the directory the assembly runs from, so it must be
    ''' deployed alongside it.
    ''' </summary>
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            'get the helpfile
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"

        End Get
    End Property

    ''' <summary>
    ''' Bare file name with no directory part.
    ''' </summary>
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            'get the metadata file name

            Return "LORBEVANCleanPseudo.xml"

        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Internal tool name, which differs from the display name above.
            Return "LORBEVANCleanPseudo"

        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing lets the geoprocessing framework use its default tool dialog.
            Return Nothing

        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing

    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Reports the tool as licensed unconditionally; no license check is made here.
        Return True

    End Function

    ''' <summary>
    ''' Builds the four parameter definitions. Their positions (0 input, 1 output, 2 dissolve
    ''' fields, 3 update rules) are the indexes Validate and Execute read, and the names
    ''' "input_dataset" and the dependencies tie the later ones to the input.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            'create the parameters

            Dim pParamArr As IArray
            ' Declared once and reused; each parameter gets its own new GPParameter before
            ' configuration.
            Dim pFeatureClassDomain As IGPFeatureClassDomain
            Dim pFieldDomain As IGPFieldDomain
            Dim pGPParam As IGPParameterEdit
            Dim uid As UID = New UIDClass
            Try
                ' This UID is assigned as the ControlCLSID of both value-table parameters below.
                uid.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                pParamArr = New ESRI.ArcGIS.esriSystem.Array

                pGPParam = New GPParameter

                ' Domain restricting parameter 0 to feature layers with polyline geometry.
                pFeatureClassDomain = New GPFeatureClassDomain
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolyline)

                pGPParam.DataType = New GPFeatureLayerType
                pGPParam.Domain = pFeatureClassDomain
                pGPParam.Value = New GPFeatureLayer
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Input Dataset"
                pGPParam.Name = "input_dataset"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                pParamArr.Add(pGPParam)

                pGPParam = New GPParameter

                ' Output is a DE feature class whose schema is filled in later by Validate when
                ' the output path is known.
                pGPParam.DataType = New DEFeatureClassType
                pGPParam.Value = New DEFeatureClass
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParam.DisplayName = "Output Feature Class"
                pGPParam.Name = "out_feature_class"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                pParamArr.Add(pGPParam)

                ' Parameter 2, a value table with a single "Field" column; the field domain limits
                ' choices to small integer, integer, single, double, string and date fields.
                pGPParam = New GPParameter
                'create the dissolve fields parameter
                ' Dissolve Fields parameter [field list]
                Dim uid0 As UID = New UIDClass
                uid0.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim pValueTableType As IGPValueTableType
                Dim pDataType As IGPDataType
                pValueTableType = New GPValueTableType

                pDataType = New FieldType

                pFieldDomain = New GPFieldDomain
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeString)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeDate)

                pGPParam.Domain = pFieldDomain

                ' One column titled "Field" is added to the table type with width 10 and the uid0
                ' control.
                pValueTableType.AddDataType(pDataType, "Field", _
                  10, uid0)
                pGPParam.DataType = pValueTableType
                Dim pValueTable As IGPValueTable
                pValueTable = New GPValueTable
                ' The value table gets the same column data type so its rows match the declared
                ' table type.
                pValueTable.AddDataType(pDataType)

                pGPParam.Value = pValueTable
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Dissolve Fields"
                pGPParam.Enabled = True
                ' Depending on input_dataset makes the field choices come from the input layer's
                ' fields.
                pGPParam.AddDependency("input_dataset")
                pGPParam.Name = "Dissolve_Fields"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPParam.ControlCLSID = uid

                pParamArr.Add(pGPParam)

                ' Attribute Update Rules parameter

                pGPParam = New GPParameter
                ' Parameter 3 is a three-column value table: field, update rule, paired field.
                Dim uid1 As UID = New UIDClass
                uid1.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                Dim pGPCodedValDomain As IGPCodedValueDomain
                ' The eight rule names here are the strings that Validate checks and Execute
                ' forwards.
                pGPCodedValDomain = New GPCodedValueDomain
                'create coded valued domain
                pGPCodedValDomain.AddStringCode("First", "First")
                pGPCodedValDomain.AddStringCode("Last", "Last")
                pGPCodedValDomain.AddStringCode("MaxLength", "MaxLength")
                pGPCodedValDomain.AddStringCode("Sum", "Sum")
                pGPCodedValDomain.AddStringCode("Minimum", "Minimum")
                pGPCodedValDomain.AddStringCode("Maximum", "Maximum")
                pGPCodedValDomain.AddStringCode("RangeContinuous", "RangeContinuous")
                pGPCodedValDomain.AddStringCode("RangeAddress", "RangeAddress")

                ' Field domain covering the numeric types and string.
                Dim pFldDomain1 As IGPFieldDomain
                pFldDomain1 = New GPFieldDomain
                pFldDomain1.AddType(esriFieldType.esriFieldTypeDouble)
                pFldDomain1.AddType(esriFieldType.esriFieldTypeInteger)
                pFldDomain1.AddType(esriFieldType.esriFieldTypeSingle)
                pFldDomain1.AddType(esriFieldType.esriFieldTypeString)
                pFldDomain1.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFldDomain1.AddType(esriFieldType.esriFieldTypeString)

                Dim pFldDomain2 As IGPFieldDomain
                pFldDomain2 = New GPFieldDomain
                pFldDomain2.AddType(esriFieldType.esriFieldTypeDouble)
                pFldDomain2.AddType(esriFieldType.esriFieldTypeInteger)
                pFldDomain2.AddType(esriFieldType.esriFieldTypeSingle)
                pFldDomain2.AddType(esriFieldType.esriFieldTypeString)
                pFldDomain2.AddType(esriFieldType.esriFieldTypeSmallInteger)

                ' The composite domain combines the two field domains and the rule list and is
                ' attached to parameter 3.
                Dim pCpDomain As IGPCompositeDomain
                pCpDomain = New GPCompositeDomain
                pCpDomain.AddDomain(pFldDomain1)
                pCpDomain.AddDomain(pGPCodedValDomain)
                pCpDomain.AddDomain(pFldDomain2)

                ' Columns are added in order Field, Update Rule, Paired Field; Validate and
                ' Execute read them as columns 0, 1 and 2.
                Dim pGpValTableTyp As ESRI.ArcGIS.Geoprocessing.IGPValueTableType
                pGpValTableTyp = New GPValueTableType

                pDataType = New FieldType
                pGpValTableTyp.AddDataType(pDataType, "Field", 10, uid1)
                Dim pGpString As IGPDataType
                pGpString = New GPStringType
                pGpValTableTyp.AddDataType(pGpString, "Update Rule", 10, uid1)

                Dim pGpFldTyp As ESRI.ArcGIS.Geodatabase.IGPDataType
                pGpFldTyp = New ESRI.ArcGIS.Geodatabase.FieldType

                pGpValTableTyp.AddDataType(pGpFldTyp, "Paired Field", 10, uid1)

                pGPParam.DataType = pGpValTableTyp

                ' The value table repeats the three column types in the same order as the table
                ' type.
                Dim pValueTable2 As IGPValueTable
                pValueTable2 = New GPValueTable
                pValueTable2.AddDataType(pDataType)
                pValueTable2.AddDataType(pGpString)
                pValueTable2.AddDataType(pGpFldTyp)

                pGPParam.Value = pValueTable2
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Attribute Update Rules"
                pGPParam.Enabled = True
                pGPParam.AddDependency("input_dataset")
                pGPParam.Name = "Update_Rules"
                pGPParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pGPParam.ControlCLSID = uid
                pGPParam.Domain = pCpDomain
                pParamArr.Add(pGPParam)


                Return pParamArr

            Catch ex As Exception
                ' Any failure while building the definitions returns Nothing instead of a partial
                ' array.
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Runs standard validation, then walks the parameters by index: it checks the output folder,
    ''' builds the output schema from the input fields plus ET_ID, removes unusable rows from the
    ''' dissolve-field table, and fills in or corrects rules in the update-rule table. Errors are
    ''' written into the message slot of the parameter at fault, and the first error ends the loop.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Dim i As Integer

        Dim pGPValue1 As IGPValue
        Dim pGPValue4 As IGPValue
        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages
        Dim pGPFocPara As IGPParameter
        Dim pGPInputFocPara As IGPParameter
        Dim sDsVar As String

        Dim dataType As String
        Dim pDeDataSet As IDETable
        Dim pGPfc As IDEFeatureClass
        Dim pGPOutFc As IDEFeatureClass
        Dim pFieldsEdit As IFieldsEdit
        Dim pFieldsEditToClone As IFieldsEdit
        Dim pClone As IClone
        Dim pFId As IField
        Dim pFieldsLoop As IFields
        Dim idx As Integer
        Dim bCanAddFields As Boolean
        Dim sInputFc As String

        pGPMessages = New GPMessages
        Dim pField As IField
        Dim sCleanDs As String


        Try
            ' Definitions are built once and then cached in pArray for later calls.
            If pArray Is Nothing Then pArray = CType(Me.IGPFunction_ParameterInfo, IArray)
            ' InternalValidate yields one message per parameter; the checks below overwrite those
            ' messages by the same index.
            pGPMessages = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            '
            ' do validation checks
            '
            ' Here all the standard parameter validation gets executed

            For i = 0 To pArray.Count - 1
                ' pGPFocPara is the definition and pGPInputFocPara the user's value at the same
                ' index.
                pGPFocPara = CType(pArray.Element(i), IGPParameter)
                pGPInputFocPara = CType(paramvalues.Element(i), IGPParameter)
                'unpack the value
                pGPValue = pGPUtilities.UnpackGPValue(pGPInputFocPara)
                pGPMessage = pGPMessages.GetMessage(i)
                'only process the features
                If Not pGPValue.IsEmpty Then
                    ' Empty parameter values skip all custom checks, so an unset output gets no
                    ' schema and an empty table is left as it is.
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then

                            sCleanDs = pGPValue.GetAsText

                            ' Paths containing "%" are passed through ET_DecodeVars to expand them
                            ' before use.
                            If sCleanDs.Contains("%") Then
                                sCleanDs = ET_Utils.ET_DecodeVars(sCleanDs)
                            End If
                        End If

                    ElseIf i = 1 Then
                        ' Output path; it drives the folder checks and the choice of field
                        ' conversion.
                        sDsVar = pGPValue.GetAsText

                        If sDsVar.Contains("%") Then
                            sDsVar = ET_Utils.ET_DecodeVars(sDsVar)
                        End If
                        ' The detected data source type is compared below against "Shapefile",
                        ' "PGDB" and "FGDB"; an empty result skips schema building.
                        dataType = UsedInGP.ET_DatasourceTypeDetail(sDsVar)

                        ' The output's parent folder is checked. For an output such as
                        ' folder\out.shp, it is "folder" that must exist and must not carry the
                        ' read-only attribute.
                        Dim pDirInfo As DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(sDsVar)
                        pDirInfo = pDirInfo.Parent

                        If pDirInfo.Exists Then
                            ' The ReadOnly bit is tested by masking the folder's attribute flags.
                            If CBool((pDirInfo.Attributes) And (FileAttributes.ReadOnly)) Then
                                pGPMessages.ReplaceError(i, 2, String.Concat(pGPFocPara.DisplayName, _
                                        ": ", pDirInfo.FullName, " is read only"))
                                ' Leaving the loop here stops validation of the remaining
                                ' parameters once an error is recorded.
                                Exit For
                            End If
                        Else
                            pGPMessages.ReplaceError(i, 2, String.Concat(pGPFocPara.DisplayName, _
                                    ": ", pDirInfo.FullName, " does not exist"))
                            Exit For
                        End If

                        If Not dataType = String.Empty Then

                            ' The input parameter is read again because its fields are the
                            ' template for the output schema.
                            Dim pGPParameter0 As IGPParameter = CType(paramvalues.Element(0), IGPParameter)

                            pGPValue4 = pGPUtilities.UnpackGPValue(pGPParameter0)
                            ' If the input cannot be decoded as a DE table, no schema is built and
                            ' validation stops.
                            pDeDataSet = pGPUtilities.DecodeDETable(pGPValue4)
                            If pDeDataSet Is Nothing Then
                                Exit For
                            End If

                            pGPfc = CType(pDeDataSet, IDEFeatureClass)
                            pFieldsEdit = CType(pDeDataSet.Fields, IFieldsEdit)
                            pClone = CType(pFieldsEdit, IClone)

                            ' Fields are cloned so the conversions and the added ET_ID do not
                            ' alter the input's own field collection.
                            pFieldsEditToClone = CType(pClone.Clone, IFieldsEdit)
                            pFieldsLoop = Nothing


                            If dataType = "Shapefile" Then
                                Dim vIgnoreListLoop As IFields = pFieldsEditToClone
                                Dim vIgnoreListNew As Dictionary(Of String, String) = Nothing
                                ' Shapefile output converts the fields to DBF-compatible
                                ' definitions; the ignore list is passed as Nothing.
                                pFieldsLoop = UsedInGP.ET_ConvertToDbfFields2(vIgnoreListLoop, vIgnoreListNew)

                            ElseIf dataType = "PGDB" Or dataType = "FGDB" Then
                                bCanAddFields = True
                                ' bCanAddFields starts True and is read back after the existence
                                ' check; when the feature class exists and the flag comes back
                                ' False, the output name is rejected.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sDsVar, bCanAddFields) Then
                                    ' feature class exists in geodatabase
                                    If Not bCanAddFields Then
                                        ' feature class cannot be written to output dataset from this workspace
                                        pGPMessages.ReplaceError(i, 2, String.Concat(pGPFocPara.DisplayName, " Cannot use the name specified. Please set a different name for the output."))
                                        Exit For
                                    End If
                                End If

                                Dim pFObjLoop As IFields = pFieldsEditToClone
                                ' Geodatabase output converts the fields to geodatabase-compatible
                                ' definitions.
                                pFieldsLoop = UsedInGP.ET_ConvertToPGDBFields2(pFObjLoop)
                            Else
                                ' Any other detected type is rejected as an unsupported output
                                ' workspace.
                                pGPMessages.ReplaceError(i, 2, String.Concat(pGPFocPara.DisplayName, _
                                         " Unsupported output workspace"))

                                Exit For

                            End If

                            ' If the conversion returned Nothing, the unconverted clone is kept.
                            If Not pFieldsLoop Is Nothing Then
                                pFieldsEditToClone = CType(pFieldsLoop, IFieldsEdit)
                            End If

                            ' add in the ET_ID field
                            idx = pFieldsEditToClone.FindField("ET_ID")
                            ' An integer ET_ID field is added only when the converted fields lack
                            ' one, so no duplicate is created.
                            If idx = -1 Then

                                pFId = New Field
                                With CType(pFId, IFieldEdit)
                                    .Name = "ET_ID"
                                    .Type = esriFieldType.esriFieldTypeInteger
                                    pFieldsEditToClone.AddField(pFId)
                                End With
                            End If

                            ' The output value is cloned, given the input's shape type and the new
                            ' fields, then packed back into the parameter so the output schema is
                            ' available to later tools.
                            pClone = CType(pGPValue, IClone)
                            pGPValue1 = CType(pClone.Clone, IGPValue)

                            pGPOutFc = CType(pGPValue1, IDEFeatureClass)
                            pGPOutFc.ShapeType = pGPfc.ShapeType
                            pDeDataSet = CType(pGPOutFc, IDETable)
                            pDeDataSet.Fields = pFieldsEditToClone
                            pGPValue1 = CType(pDeDataSet, IGPValue)
                            pGPUtilities.PackGPValue(pGPValue1, pGPInputFocPara)
                        End If

                    ElseIf i = 2 Then

                        ' Element 0 (input) supplies the field list to check against; element 1
                        ' (output) supplies the path used to detect the data type.
                        Dim pGPDissolveFieldsParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                        Dim pGPParameter0 As IGPParameter = CType(paramvalues.Element(1), IGPParameter)
                        pGPValue4 = pGPUtilities.UnpackGPValue(pGPDissolveFieldsParam)
                        pGPValue1 = pGPUtilities.UnpackGPValue(pGPParameter0)
                        sDsVar = pGPValue1.GetAsText

                        If sDsVar.Contains("%") Then
                            sDsVar = ET_Utils.ET_DecodeVars(sDsVar)
                        End If

                        dataType = UsedInGP.ET_DatasourceTypeDetail(sDsVar)

                        pDeDataSet = pGPUtilities.DecodeDETable(pGPValue4)
                        If pDeDataSet Is Nothing Then
                            Exit For
                        End If

                        pGPfc = CType(pDeDataSet, IDEFeatureClass)
                        pFieldsEdit = CType(pDeDataSet.Fields, IFieldsEdit)
                        pClone = CType(pFieldsEdit, IClone)

                        pFieldsEditToClone = CType(pClone.Clone, IFieldsEdit)
                        Dim loopGpFl As IGPValueTable
                        ' Here pGPValue holds parameter 2's value table of dissolve fields.
                        loopGpFl = CType(pGPValue, IGPValueTable)

                        ' Each row's field must exist in the input, must not be geometry and must
                        ' be editable (which excludes the object ID). An offending row is removed
                        ' and the loop ends, because the row count in the loop bound was fixed at
                        ' the start and indexes shift after a removal.
                        For rdx As Integer = 0 To loopGpFl.RecordCount - 1
                            Dim pValgpFl1 As IGPValue = loopGpFl.GetValue(rdx, 0)
                            If Not pValgpFl1.IsEmpty Then

                                sInputFc = pValgpFl1.GetAsText

                                idx = pFieldsEditToClone.FindField(sInputFc)
                                If idx <> -1 Then
                                    pField = pFieldsEditToClone.Field(idx)
                                    If Not pField.Type = esriFieldType.esriFieldTypeGeometry Then

                                        ' stop dissolving on OID fields
                                        If Not pField.Editable Then

                                            loopGpFl.RemoveRecord(rdx)
                                            Exit For
                                        End If
                                    Else
                                        loopGpFl.RemoveRecord(rdx)
                                        Exit For
                                    End If

                                Else
                                    loopGpFl.RemoveRecord(rdx)
                                    Exit For
                                End If
                            End If
                        Next


                    ElseIf i = 3 Then
                        ' Attribute update rules


                        Dim pGPDissolveFieldsParam As IGPParameter
                        ' As for parameter 2, element 0 gives the input fields and element 1 the
                        ' output path.
                        pGPDissolveFieldsParam = CType(paramvalues.Element(0), IGPParameter)
                        pGPInputFocPara = CType(paramvalues.Element(1), IGPParameter)
                        pGPValue4 = pGPUtilities.UnpackGPValue(pGPDissolveFieldsParam)
                        pGPValue1 = pGPUtilities.UnpackGPValue(pGPInputFocPara)
                        sDsVar = pGPValue1.GetAsText

                        If sDsVar.Contains("%") Then
                            sDsVar = ET_Utils.ET_DecodeVars(sDsVar)
                        End If

                        dataType = UsedInGP.ET_DatasourceTypeDetail(sDsVar)

                        pDeDataSet = pGPUtilities.DecodeDETable(pGPValue4)
                        If pDeDataSet Is Nothing Then
                            Exit For
                        End If

                        pGPfc = CType(pDeDataSet, IDEFeatureClass)
                        pFieldsEdit = CType(pDeDataSet.Fields, IFieldsEdit)

                        pClone = CType(pFieldsEdit, IClone)
                        pFieldsEditToClone = CType(pClone.Clone, IFieldsEdit)
                        Dim loopGpFl As IGPValueTable
                        ' Here pGPValue holds parameter 3's value table: field, rule, paired
                        ' field.
                        loopGpFl = CType(pGPValue, IGPValueTable)

                        Dim resVal As String = String.Empty
                        Dim resValVal As String = String.Empty

                        ' Rows whose field is missing, geometry or not editable are removed with
                        ' the same single-removal exit as above; the rule column of the remaining
                        ' rows is checked against the field type.
                        For rdx As Integer = 0 To loopGpFl.RecordCount - 1
                            Dim pValgpFl1 As IGPValue = loopGpFl.GetValue(rdx, 0)
                            If Not pValgpFl1.IsEmpty Then
                                sInputFc = pValgpFl1.GetAsText

                                idx = pFieldsEditToClone.FindField(sInputFc)
                                If idx <> -1 Then
                                    pField = pFieldsEditToClone.Field(idx)
                                    If Not pField.Type = esriFieldType.esriFieldTypeGeometry Then

                                        ' stop dissolving on OID fields

                                        If Not pField.Editable Then

                                            loopGpFl.RemoveRecord(rdx)
                                            Exit For

                                        End If

                                        ' Column 1 holds the update rule for this row.
                                        Dim pGpVal2 As IGPValue = loopGpFl.GetValue(rdx, 1)

                                        Dim dissolveStr As New ESRI.ArcGIS.Geoprocessing.GPString

                                        ' An empty rule gets a default. Field types up to Double
                                        ' in esriFieldType (small integer, integer, single,
                                        ' double) get "Sum", and all others, such as string or
                                        ' date, get "First".
                                        If pGpVal2.IsEmpty = True Then
                                            If pField.Type <= esriFieldType.esriFieldTypeDouble Then
                                                dissolveStr.Value = "Sum"
                                            Else
                                                dissolveStr.Value = "First"
                                            End If
                                            loopGpFl.SetValue(rdx, 1, dissolveStr)

                                            ' Clearing the message removes any earlier warning on
                                            ' this parameter after the table has been corrected.
                                            pGPMessages.ReplaceMessage(i, "")
                                        Else
                                            resVal = pGpVal2.GetAsText

                                            ' Numeric fields accept Sum, Minimum, Maximum,
                                            ' MaxLength, RangeContinuous and RangeAddress.
                                            ' Anything else, for example "First" on a double
                                            ' field, is replaced with "Sum".
                                            If pField.Type <= esriFieldType.esriFieldTypeDouble Then
                                                If Not (resVal = "Sum" Or resVal = "Minimum" Or resVal = "Maximum" Or resVal = "MaxLength" Or resVal = "RangeContinuous" Or resVal = "RangeAddress") Then
                                                    dissolveStr.Value = "Sum"
                                                    loopGpFl.SetValue(rdx, 1, dissolveStr)
                                                    pGPMessages.ReplaceMessage(i, "")

                                                Else
                                                    ' Range rules need column 2 to name an input field
                                                    ' that exists and is numeric; otherwise an error is
                                                    ' set on the parameter and the loop ends.
                                                    If resVal = "RangeContinuous" Or resVal = "RangeAddress" Then
                                                        Dim pGpVal4 As IGPValue = loopGpFl.GetValue(rdx, 2)
                                                        resValVal = pGpVal4.GetAsText
                                                        Dim fldIdx As Integer = pFieldsEditToClone.FindField(resValVal)
                                                        If fldIdx = -1 Then
                                                            pGPMessages.ReplaceError(i, 2, "Paired field not found")
                                                            Exit For

                                                        Else

                                                            Dim fld As IField = pFieldsEditToClone.Field(fldIdx)
                                                            If fld.Type > esriFieldType.esriFieldTypeDouble Then
                                                                pGPMessages.ReplaceError(i, 2, "Numeric paired field required")
                                                                Exit For

                                                            Else
                                                                pGPMessages.ReplaceMessage(i, "")

                                                            End If

                                                        End If

                                                    Else
                                                        dissolveStr.Value = ""
                                                    End If

                                                End If
                                            Else
                                                ' Non-numeric fields accept First, Last or
                                                ' MaxLength. Any other rule, for example "Sum" on a
                                                ' string field, is replaced with "First".
                                                If Not (resVal = "First" Or resVal = "Last" Or resVal = "MaxLength") Then
                                                    dissolveStr.Value = "First"
                                                    loopGpFl.SetValue(rdx, 1, dissolveStr)
                                                    pGPMessages.ReplaceMessage(i, "")
                                                End If
                                                dissolveStr.Value = ""
                                            End If

                                        End If


                                    Else
                                        loopGpFl.RemoveRecord(rdx)
                                        Exit For
                                    End If
                                Else
                                    loopGpFl.RemoveRecord(rdx)
                                    Exit For
                                End If
                            End If
                        Next

                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception is turned into an error message carrying Err.Description instead of
            ' propagating to the framework.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
        End Try
        Return pGPMessages

    End Function

    ''' <summary>
    ''' Reads the four parameters by index, deletes or refuses an existing output according to the
    ''' overwrite setting, builds the dissolve list and a field-to-rule map, and runs the external
    ''' command. Failures are reported through the supplied messages rather than thrown.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim pGPParam As IGPParameter
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim sOutData As String = String.Empty
        Dim sUsageWarning As String

        Dim uidList As List(Of String)
        Dim uidFullList As Dictionary(Of String, String)

        Dim idx As Integer
        Dim pField As IField
        Dim pFields As IFields
        Dim pDissolve As IGPValueTable
        Dim sGpVal1 As String
        Dim pGpVal1 As IGPValue
        Dim pGpVal2 As IGPValue
        Dim pGpVal3 As IGPValue

        Dim pGPSettings As IGeoProcessorSettings

        Dim sInputFc As String
        Dim sDissolveValue As String
        Dim sPairField As String
        Dim rulesDic As Dictionary(Of String, String)

        Dim outf As IField

        Dim sCmd As String

        Dim bResult As Boolean
        Dim pQuery As IQueryFilter


        Try

            ' From here pArray holds the runtime values, not the definitions.
            pArray = paramvalues
            pGPParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParam.Value

            ' Model-builder variables are unpacked so the actual layer value is decoded.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pQuery = Nothing
            ' DecodeFeatureLayer fills pFeatureClass from the layer value.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQuery)

            pGPParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            sOutData = pGPValue.GetAsText
            pGPSettings = CType(envMgr, IGeoProcessorSettings)

            ' An existing output is deleted only when the environment allows overwriting;
            ' otherwise an error is added and nothing runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput Then
                    message.AddWarning(String.Concat(sOutData, " exists. It will be overwritten"))
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, String.Concat(sOutData, " exists. If you want to overwrite output, please change the setting in Geoprocessing Options"))
                    Exit Sub
                End If
            End If
            pGPParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            sUsageWarning = pGPValue.GetAsText
            uidList = New List(Of String)

            ' Column 0 of parameter 2 is collected into uidList in row order, skipping empty
            ' cells.
            pDissolve = CType(pGPValue, IGPValueTable)

            If pDissolve.RecordCount > 0 Then

                For idx = 0 To pDissolve.RecordCount - 1
                    pGpVal1 = pDissolve.GetValue(idx, 0)
                    If Not pGpVal1.IsEmpty Then
                        sGpVal1 = pGpVal1.GetAsText
                        uidList.Add(sGpVal1)

                    End If
                Next
            End If

            ' Every editable field that is neither geometry nor object ID starts with the rule
            ' "First"; parameter 3 then overrides entries.
            uidFullList = New Dictionary(Of String, String)
            pFields = pFeatureClass.Fields

            For idx = 0 To pFields.FieldCount - 1
                pField = pFields.Field(idx)

                If pField.Editable Then
                    If Not (pField.Type = esriFieldType.esriFieldTypeGeometry Or pField.Type = esriFieldType.esriFieldTypeOID) Then

                        uidFullList.Add(pField.Name, "First")

                    End If
                End If
            Next

            pGPParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            rulesDic = New Dictionary(Of String, String)

            Dim pValueTable As IGPValueTable
            sPairField = String.Empty
            ' Each row of parameter 3 is read as field (column 0), rule (column 1) and optional
            ' paired field (column 2).
            pValueTable = CType(pGPValue, IGPValueTable)
            For position As Integer = 0 To pValueTable.RecordCount - 1

                pGpVal1 = pValueTable.GetValue(position, 0)

                If Not pGpVal1.IsEmpty Then
                    sInputFc = pGpVal1.GetAsText

                    pGpVal3 = pValueTable.GetValue(position, 1)
                    If Not pGpVal3.IsEmpty Then
                        sDissolveValue = pGpVal3.GetAsText

                        ' A range rule is stored together with its pair. For example, field A with
                        ' "RangeAddress" and pair B becomes uidFullList("A") = "RangeAddress B", B
                        ' is marked "Pair" in rulesDic and B is dropped from uidFullList so it
                        ' gets no rule of its own.
                        If sDissolveValue = "RangeContinuous" Or sDissolveValue = "RangeAddress" Then

                            pGpVal2 = pValueTable.GetValue(position, 2)
                            ' If the paired-field cell is empty, the field keeps its current rule.
                            If Not pGpVal2.IsEmpty Then
                                sPairField = pGpVal2.GetAsText

                                idx = pFeatureClass.FindField(sPairField)
                                If Not idx = -1 Then
                                    outf = pFeatureClass.Fields.Field(idx)

                                    ' The pair name is replaced by the field's stored name, so the
                                    ' spelling matches the feature class.
                                    sPairField = outf.Name

                                    ' rulesDic only holds fields already used as a pair, so a
                                    ' field taken as another field's pair does not get a range
                                    ' rule of its own.
                                    If Not rulesDic.ContainsKey(sInputFc) Then
                                        sDissolveValue = String.Concat(sDissolveValue, " ", sPairField)
                                        If uidFullList.ContainsKey(sInputFc) Then
                                            uidFullList.Item(sInputFc) = sDissolveValue

                                            rulesDic.Item(sPairField) = "Pair"
                                            If uidFullList.ContainsKey(sPairField) Then uidFullList.Remove(sPairField)

                                        End If

                                    End If

                                Else
                                    ' When the paired field is not found, the field falls back to
                                    ' "First"; assigning through Item adds the key if it is
                                    ' absent.
                                    uidFullList.Item(sInputFc) = "First"
                                End If


                            End If

                        Else
                            ' Other rules are applied only to fields already in the map, so rows
                            ' naming non-editable or unknown fields are ignored.
                            If uidFullList.ContainsKey(sInputFc) Then uidFullList.Item(sInputFc) = sDissolveValue
                        End If
                    End If

                End If
            Next

            ' Both lists are serialised by UsedInGP helpers and wrapped in double quotes, so each
            ' travels as one argument even if it contains spaces.
            Dim sInputListStr As String = String.Concat("""", UsedInGP.stringListFromList(uidList), """")

            Dim sUpdateListStr As String = String.Concat("""", UsedInGP.stringListFromDic(uidFullList), """")

            Dim sAdvice As String = "Check log file for details."

            Dim sDstProg As String = "CleanPseudoNodes"
            ' The input path is taken from the feature class itself, not from the layer text.
            Dim sDsIn As String = String.Concat("""", UsedInGP.ET_GetDatasetPath(pFeatureClass), """")

            Dim sDsOut As String = String.Concat("""", sOutData, """")

            ' The command is the program name, input path, output path, dissolve list and update
            ' list, separated by spaces, with every argument after the name quoted.
            sCmd = String.Concat(sDstProg, " ", sDsIn, " ", sDsOut, " ", sInputListStr, " ", sUpdateListStr)
            bResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCmd)
            ' A False result from the runner is reported as an error that points to the log file.
            If Not bResult Then
                message.AddError(2, String.Concat("Error occured in ", sDstProg, sAdvice))
            End If

        Catch ex As Exception
            ' Any exception, including one from decoding or from a missing parameter, is reported
            ' as an error rather than rethrown.
            message.AddError(2, String.Concat("Clean Pseudo Nodes error: ", Err.Description))
        End Try

    End Sub

#End Region

End Class
