' Builds a buffer tool in four steps: declaring eight parameters, checking and adjusting their
' values as the user edits them, reading them at run time, and passing them to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction as one space-separated command string. ParameterInfo
' sets the parameter order, and both Validate and Execute depend on it by index: 0 input layer, 1
' output feature class, 2 distance, 3 distance field, 4 dissolve flag, 5 dissolve fields, 6 update
' rules, 7 multipart flag. Validate reads the definitions from the shared pArray field and writes
' the output schema and cleaned value tables back into the values it was given. Execute replaces
' pArray with the run's values. Both methods reuse the pGPValue field as scratch space for the
' current parameter.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesFile


''' <summary>
''' A geoprocessing tool that buffers the input features. It declares its parameters, validates and
''' adjusts them in the dialog, and passes the run to LORBEVAN_RunFunction as a single command string.
''' </summary>
Public Class LORBEVANBuffer
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for whichever parameter value Validate or Execute is handling at that moment;
    ''' its contents carry no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is Nothing, and Execute assigns the
    ''' run's paramvalues to it, so its contents depend on which of the two ran last on this
    ''' instance.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' A single helper, created in the constructor, that both Validate and Execute use to unpack
    ''' variables, decode layers and tables, check existence, delete outputs and pack values back.
    ''' </summary>
    Private pGPUtilities As GPUtilities
    Public Sub New()
        pGPUtilities = New GPUtilities
    End Sub
    ''' <summary>
    ''' The getter asks ETCommon.ET_AllowBackground each time it is read; the setter discards the
    ''' value, so the host cannot switch this flag.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
#Region "IGPFunction Members"

    Private ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Buffer"
        End Get
    End Property

    Private ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            ' Gets the function name object from LORBEVANUtils.CreateFunctionNames using the code
            ' 154 and casts it to IName.
            Return CType(LORBEVANUtils.CreateFunctionNames(154), IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 2000
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up next to the running application's directory, not next to
            ' this assembly's registration.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANBuffer.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANBuffer"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied for this tool.
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No licence check is made here; the tool reports itself as licensed in every case.
        Return True
    End Function

    ''' <summary>
    ''' Builds a new array of eight parameter definitions on each read; any exception while building
    ''' them makes the property return Nothing instead of a partial list.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pParamArray As IArray
            ' An empty UID that is set as ControlCLSID on the distance-field, dissolve-fields and
            ' update-rules parameters.
            Dim uid As UID = New UIDClass

            Try

                pParamArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pGPParamPoly As IGPParameterEdit
                pGPParamPoly = New GPParameter
                ' Only layers whose geometry is polyline, point, polygon or multipoint are
                ' accepted as input.
                Dim pFeatClassDomain As IGPFeatureClassDomain
                pFeatClassDomain = New GPFeatureClassDomain
                pFeatClassDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pFeatClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                pFeatClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pFeatClassDomain.AddType(esriGeometryType.esriGeometryMultipoint)
                pGPParamPoly.DataType = New GPFeatureLayerType
                pGPParamPoly.Domain = pFeatClassDomain
                pGPParamPoly.Value = New GPFeatureLayer
                pGPParamPoly.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamPoly.DisplayName = "Input Dataset"
                pGPParamPoly.Name = "input_dataset"
                pGPParamPoly.Enabled = True
                pGPParamPoly.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pGPParamPoly)

                ' The output starts as an empty DEFeatureClass; Validate later replaces it with a
                ' polygon schema built from the input's fields.
                pGPParamPoly = New GPParameter
                pGPParamPoly.DataType = New DEFeatureClassType
                pGPParamPoly.Value = New DEFeatureClass
                pGPParamPoly.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParamPoly.DisplayName = "Output Feature Class"
                pGPParamPoly.Enabled = True
                pGPParamPoly.Name = "out_feature_class"
                pGPParamPoly.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pGPParamPoly)

                ' Optional on its own, but Execute rejects the run when both this distance and the
                ' distance field are left empty or zero.
                pGPParamPoly = New GPParameter
                pGPParamPoly.DataType = New GPDoubleType
                pGPParamPoly.Value = New GPDouble
                pGPParamPoly.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamPoly.DisplayName = "Buffer Distance"
                pGPParamPoly.Enabled = True
                pGPParamPoly.Name = "buffer_distance"
                pGPParamPoly.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pGPParamPoly)

                Dim pFieldDom As IGPFieldDomain

                ' Distance field choices are limited to the four numeric field types, and the list
                ' is filled from the input dataset through the dependency added below.
                pGPParamPoly = New GPParameter
                pGPParamPoly.DataType = New FieldType
                pFieldDom = New GPFieldDomain
                pFieldDom.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDom.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDom.AddType(esriFieldType.esriFieldTypeSingle)
                pFieldDom.AddType(esriFieldType.esriFieldTypeDouble)

                pGPParamPoly.Domain = pFieldDom
                pGPParamPoly.Value = New Field
                pGPParamPoly.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamPoly.DisplayName = "Buffer Distance field"
                pGPParamPoly.Enabled = True
                pGPParamPoly.AddDependency("input_dataset")
                pGPParamPoly.Name = "buffer_distance_field"
                pGPParamPoly.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPParamPoly.ControlCLSID = uid
                pParamArray.Add(pGPParamPoly)

                ' Execute reads parameters 5 and 6 only when this flag is true; when it is false
                ' the dissolve lists go out as empty quoted strings.
                pGPParamPoly = New GPParameter
                pGPParamPoly.DataType = New GPBooleanType
                pGPParamPoly.Value = New GPBoolean
                pGPParamPoly.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamPoly.DisplayName = "Dissolve buffers"
                pGPParamPoly.Enabled = True
                pGPParamPoly.Name = "dissolve_buffers"
                pGPParamPoly.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pGPParamPoly)

                ' The dissolve fields form a one-column value table whose column holds field names
                ' from the input dataset; the domain below also allows text and date fields,
                ' unlike the distance field.
                pGPParamPoly = New GPParameter
                Dim pUid As UID
                pUid = New UID
                pUid.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim pValueTableType As IGPValueTableType = New GPValueTableType
                Dim pElementDataType As IGPDataType = New FieldType

                Dim fieldDomain As IGPFieldDomain = New GPFieldDomain
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomain.AddType(esriFieldType.esriFieldTypeString)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDate)

                pGPParamPoly.Domain = fieldDomain

                ' The column is titled "Field" and given width 10 and the pUid control; the
                ' GPValueTable below gets the same element type, so the type and the value agree
                ' column for column.
                pValueTableType.AddDataType(pElementDataType, "Field", 10, pUid)
                pGPParamPoly.DataType = pValueTableType
                Dim pValueTable As IGPValueTable = New GPValueTable
                pValueTable.AddDataType(pElementDataType)
                pGPParamPoly.Value = pValueTable
                pGPParamPoly.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamPoly.DisplayName = "Dissolve Fields"
                pGPParamPoly.Enabled = True
                pGPParamPoly.AddDependency("input_dataset")

                pGPParamPoly.Name = "Dissolve_Fields"
                pGPParamPoly.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPParamPoly.ControlCLSID = uid
                pParamArray.Add(pGPParamPoly)

                ' The update rules form a two-column table, a field name and a rule text, with a
                ' composite domain joining field-type filters and the coded rule values FIRST,
                ' SUM, MIN and MAX.
                pGPParamPoly = New GPParameter
                Dim pUid1 As UID
                pUid1 = New UID
                pUid1.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim pCodedDomain1 As IGPCodedValueDomain

                pCodedDomain1 = New GPCodedValueDomain
                pCodedDomain1.AddStringCode("FIRST", "FIRST")
                pCodedDomain1.AddStringCode("SUM", "SUM")
                pCodedDomain1.AddStringCode("MIN", "MIN")
                pCodedDomain1.AddStringCode("MAX", "MAX")


                Dim fieldDomain1 As IGPFieldDomain = New GPFieldDomain
                fieldDomain1.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeString)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain1.AddType(esriFieldType.esriFieldTypeString)


                Dim CompDomain As IGPCompositeDomain
                Dim fieldDomain2 As IGPFieldDomain = New GPFieldDomain
                fieldDomain2.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomain2.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain2.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain2.AddType(esriFieldType.esriFieldTypeString)
                fieldDomain2.AddType(esriFieldType.esriFieldTypeSmallInteger)

                ' The composite domain holds both field-type domains and the coded rule list, so
                ' each column can be checked against its own kind of constraint.
                CompDomain = New GPCompositeDomain
                CompDomain.AddDomain(fieldDomain1)
                CompDomain.AddDomain(pCodedDomain1)
                CompDomain.AddDomain(fieldDomain2)


                Dim pValueTableType1 As IGPValueTableType = New GPValueTableType
                Dim pElementDataType1 As IGPDataType = New FieldType
                Dim pOutputStrings As IGPDataType
                pOutputStrings = New GPStringType
                ' Column 0 holds the field and column 1 holds the rule text; Validate and Execute
                ' read the rows by these same column indexes.
                pValueTableType1.AddDataType(pElementDataType1, "Field", 10, pUid1)
                pValueTableType1.AddDataType(pOutputStrings, "Update Rule", 10, pUid1)
                pGPParamPoly.DataType = pValueTableType1
                Dim pValueTable1 As IGPValueTable = New GPValueTable
                pValueTable1.AddDataType(pElementDataType1)
                pValueTable1.AddDataType(pOutputStrings)
                pGPParamPoly.Value = pValueTable1
                pGPParamPoly.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamPoly.DisplayName = "Attribute Update Rules"
                pGPParamPoly.Enabled = True
                pGPParamPoly.AddDependency("input_dataset")

                pGPParamPoly.Name = "Update_Rules"
                pGPParamPoly.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPParamPoly.ControlCLSID = uid
                pGPParamPoly.Domain = CompDomain
                pParamArray.Add(pGPParamPoly)

                ' The multipart flag is read by Execute in every case and sent as the last token
                ' of the command string.
                pGPParamPoly = New GPParameter
                pGPParamPoly.DataType = New GPBooleanType
                pGPParamPoly.Value = New GPBoolean
                pGPParamPoly.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParamPoly.DisplayName = "Create Multipart"
                pGPParamPoly.Enabled = True
                pGPParamPoly.Name = "Create_Multipart"
                pGPParamPoly.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pGPParamPoly)

                Return pParamArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the standard InternalValidate first, then adds checks by parameter index for each
    ''' non-empty value. The returned messages line up with the parameters by index, and jumping to
    ''' the here label stops the loop early while keeping the messages collected so far.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate

        Dim i = 0
        Dim pBufferfeatureclass As IFeatureClass = Nothing ' IGPValue
        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages = New GPMessages
        Dim pGPParam, pGPValue1 As IGPParameter
        Dim msg As String = String.Empty

        Try
            ' Definitions are built only once per instance and reused on later validations.
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            ' The base validation produces one message per parameter, and the index-specific
            ' checks below replace or clear those messages by the same index.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                pGPParam = pArray.Element(i)
                pGPValue1 = paramvalues.Element(i)
                ' Unpacking turns a variable into the value it holds, so the checks below see the
                ' real data and not the variable wrapper.
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue1)
                pGPMessage = pGPMessages.GetMessage(i)
                ' Empty parameters skip every check below, so an unset output or an empty table is
                ' left as it is.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then

                        ' When the input layer exists, its text has any %-variables expanded and
                        ' the layer is decoded into a feature class.
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim strLayer As String

                            strLayer = pGPValue.GetAsText()

                            If strLayer.Contains("%") Then
                                strLayer = ET_Utils.ET_DecodeVars(strLayer)
                            End If

                            pGPUtilities.DecodeFeatureLayer(pGPValue, pBufferfeatureclass, Nothing)
                        End If



                    ElseIf i = 1 Then
                        ' test for output name
                        Dim sName As String

                        ' The output path has its %-variables expanded before the workspace type
                        ' is found, so a path written with variables is judged by where it really
                        ' points.
                        sName = pGPValue.GetAsText()

                        If sName.Contains("%") Then
                            sName = ET_Utils.ET_DecodeVars(sName)
                        End If

                        Dim FCType As String
                        FCType = UsedInGP.ET_DatasourceTypeDetail(sName)
                        ' An empty type string means the output location was not recognised, and
                        ' then the output value is left unchanged.
                        If FCType <> String.Empty Then

                            Dim pValue As IGPValue
                            Dim pInParam As IGPParameter
                            pInParam = paramvalues.Element(0)
                            pValue = pGPUtilities.UnpackGPValue(pInParam)
                            ' If the input cannot be decoded as a table, validation stops here and
                            ' none of the later parameters are checked.
                            Dim tbl As IDETable = pGPUtilities.DecodeDETable(pValue)
                            If tbl Is Nothing Then
                                GoTo here
                            End If

                            Dim pDEFc As IDEFeatureClass = tbl
                            Dim pInputFields As IFieldsEdit = tbl.Fields
                            Dim pClone As IClone = pInputFields
                            ' The input's fields are cloned so that converting them for the output
                            ' never changes the input dataset's own schema.
                            Dim pOutputFields As IFieldsEdit = pClone.Clone
                            Dim newFields As IFields = Nothing

                            ' The field conversion depends on the output kind: shapefiles get
                            ' dBASE-compatible fields, personal and file geodatabases get
                            ' geodatabase fields, and any other kind raises an error on the output
                            ' parameter and ends validation.
                            If FCType = "Shapefile" Then ' has to be dbf table
                                newFields = UsedInGP.ET_ConvertToDbfFields2(pOutputFields, Nothing)
                            ElseIf FCType = "PGDB" Or FCType = "FGDB" Then
                                Dim bContinue As Boolean = True
                                ' When the helper finds the name already taken and sets bContinue
                                ' to False, the output parameter gets an error and validation
                                ' ends.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sName, bContinue) Then  ' test for output name
                                    If Not bContinue Then
                                        pGPMessages.ReplaceError(i, 2, pGPValue1.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        GoTo here
                                    End If
                                End If
                                newFields = UsedInGP.ET_ConvertToPGDBFields2(pOutputFields)
                            Else
                                pGPMessages.ReplaceError(i, 2, pGPValue1.DisplayName & " Unsupported output workspace")
                                GoTo here
                            End If

                            ' If the conversion returns Nothing, the plain cloned fields are used
                            ' as the output schema.
                            If Not newFields Is Nothing Then
                                pOutputFields = newFields
                            End If

                            Dim bufferValue As IGPValue
                            Dim fc2 As IDEFeatureClass

                            ' The output value is cloned, set to polygon shape type, given the
                            ' converted fields and packed back into parameter 1, so the host sees
                            ' the buffer result's schema before the tool runs.
                            pClone = pGPValue
                            bufferValue = pClone.Clone
                            fc2 = bufferValue
                            fc2.ShapeType = esriGeometryType.esriGeometryPolygon
                            tbl = fc2
                            tbl.Fields = pOutputFields
                            bufferValue = tbl
                            pGPUtilities.PackGPValue(bufferValue, pGPValue1)
                        End If
                    ElseIf i = 2 Then
                        ' Only negative distances are rejected here; zero passes, and Execute
                        ' decides later whether a distance field makes up for it.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pGPMessages.ReplaceError(i, 2, pGPValue1.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 3 Then

                    ElseIf i = 4 Then
                        Dim bDissolve As Boolean
                        Dim gpBool As IGPBoolean = pGPValue
                        bDissolve = gpBool.Value


                    ElseIf i = 5 Then

                        ' Dissolve fields are checked against a cloned copy of the input's fields,
                        ' and rows naming fields that cannot be used are removed from the table in
                        ' place.
                        Dim pInParam, pOutParam As IGPParameter
                        Dim inv, fcv As IGPValue
                        Dim pInputFields As IFieldsEdit
                        Dim pOutputFields As IFieldsEdit
                        pInParam = paramvalues.Element(0)
                        pOutParam = paramvalues.Element(1)

                        inv = pGPUtilities.UnpackGPValue(pInParam)
                        fcv = pGPUtilities.UnpackGPValue(pOutParam)
                        Dim FC As String
                        FC = fcv.GetAsText()
                        If FC.Contains("%") Then
                            FC = ET_Utils.ET_DecodeVars(FC)
                        End If
                        Dim FCType As String
                        FCType = UsedInGP.ET_DatasourceTypeDetail(FC)

                        Dim pDEFc As IDEFeatureClass
                        Dim tbl As IDETable = pGPUtilities.DecodeDETable(inv)
                        If tbl Is Nothing Then
                            GoTo here
                        End If
                        pDEFc = tbl
                        pInputFields = tbl.Fields
                        Dim pClone As IClone = pInputFields
                        pOutputFields = pClone.Clone

                        Dim pGPValueTable As IGPValueTable
                        Dim vfield As IField
                        Dim pCellValue As IGPValue
                        Dim pos As Integer
                        Dim fName As String

                        pGPValueTable = pGPValue

                        ' Rows are visited from last to first so that RemoveRecord shifts only
                        ' rows already checked; with rows 0–3, removing row 2 moves row 3 down
                        ' into a place the loop has passed.
                        For i8 = pGPValueTable.RecordCount - 1 To 0 Step -1 ' Loop   
                            pCellValue = pGPValueTable.GetValue(i8, 0)
                            If Not pCellValue.IsEmpty Then
                                fName = pCellValue.GetAsText
                                pos = pOutputFields.FindField(fName)
                                ' A row is kept only if its field exists in the input, is not the
                                ' geometry field and is editable; rows with an empty field cell
                                ' are left alone.
                                If pos <> -1 Then
                                    vfield = pOutputFields.Field(pos)
                                    If vfield.Type <> esriFieldType.esriFieldTypeGeometry Then
                                        If vfield.Editable = False Then 'only editable fields should be allowed
                                            pGPValueTable.RemoveRecord(i8)
                                            Continue For 'remove field
                                        End If
                                    Else 'remove fields that are not allowed
                                        pGPValueTable.RemoveRecord(i8)
                                        Continue For 'remove field
                                    End If
                                Else  'remove fields that are not allowed
                                    pGPValueTable.RemoveRecord(i8)
                                    Continue For 'remove field
                                End If

                            End If
                        Next

                    ElseIf i = 6 Then


                        ' Update rules get the same field pruning as the dissolve fields, and each
                        ' kept row also has its rule made to fit the field's type.
                        Dim pInParam, pOutParam As IGPParameter
                        Dim inv, fcv As IGPValue
                        Dim pInputFields As IFieldsEdit
                        Dim pOutputFields As IFieldsEdit
                        pInParam = paramvalues.Element(0)
                        pOutParam = paramvalues.Element(1)

                        inv = pGPUtilities.UnpackGPValue(pInParam)
                        fcv = pGPUtilities.UnpackGPValue(pOutParam)
                        Dim FC As String
                        FC = fcv.GetAsText()
                        If FC.Contains("%") Then
                            FC = ET_Utils.ET_DecodeVars(FC)
                        End If
                        Dim FCType As String
                        FCType = UsedInGP.ET_DatasourceTypeDetail(FC)

                        Dim pDEFc As IDEFeatureClass
                        Dim tbl As IDETable = pGPUtilities.DecodeDETable(inv)
                        If tbl Is Nothing Then
                            GoTo here
                        End If
                        pDEFc = tbl
                        pInputFields = tbl.Fields
                        Dim pClone As IClone = pInputFields
                        pOutputFields = pClone.Clone


                        Dim pGPValueTable As IGPValueTable
                        Dim vfield As IField
                        Dim pCellValue As IGPValue
                        Dim pos As Integer
                        Dim fName As String

                        Dim sRule As String = String.Empty
                        Dim FClassName As String = String.Empty
                        pGPValueTable = pGPValue
                        ' The loop runs backwards for the same reason as the dissolve-field loop:
                        ' removals must not shift rows that have not been visited yet.
                        For i8 = pGPValueTable.RecordCount - 1 To 0 Step -1 ' Loop   
                            pCellValue = pGPValueTable.GetValue(i8, 0)
                            If Not pCellValue.IsEmpty Then
                                fName = pCellValue.GetAsText
                                pos = pOutputFields.FindField(fName)
                                If pos <> -1 Then
                                    vfield = pOutputFields.Field(pos)
                                    If vfield.Type <> esriFieldType.esriFieldTypeGeometry Then
                                        If vfield.Editable = False Then 'only editable fields should be allowed
                                            pGPValueTable.RemoveRecord(i8)
                                            Continue For 'remove field
                                        End If

                                        Dim pGpValue2 As IGPValue
                                        Dim pGPstring As IGPString
                                        pGpValue2 = pGPValueTable.GetValue(i8, 1)
                                        pGPstring = New GPString
                                        ' A blank rule gets a default from the field type: types
                                        ' up to Double in the esriFieldType order (small integer,
                                        ' integer, single, double) get SUM, and all others get
                                        ' FIRST. For example, an Integer row left blank becomes
                                        ' SUM and a String row becomes FIRST.
                                        If pGpValue2.IsEmpty Then
                                            If vfield.Type <= esriFieldType.esriFieldTypeDouble Then
                                                pGPstring.Value = "SUM"
                                            Else
                                                pGPstring.Value = "FIRST"
                                            End If
                                            pGPValueTable.SetValue(i8, 1, pGPstring)

                                            ' After a row is filled in or corrected, this
                                            ' parameter's message is replaced with empty text.
                                            pGPMessages.ReplaceMessage(i, "")
                                        Else

                                            sRule = pGpValue2.GetAsText

                                            ' An existing rule that does not fit is overwritten: a
                                            ' numeric field allows only SUM, MIN or MAX, so Double
                                            ' with FIRST becomes SUM, and any other field allows
                                            ' only FIRST, so String with MAX becomes FIRST.
                                            If vfield.Type <= esriFieldType.esriFieldTypeDouble Then
                                                If sRule <> "SUM" And sRule <> "MIN" And sRule <> "MAX" Then
                                                    pGPstring.Value = "SUM"
                                                    pGPValueTable.SetValue(i8, 1, pGPstring)
                                                    pGPMessages.ReplaceMessage(i, "")
                                                End If
                                            ElseIf sRule <> "FIRST" Then
                                                pGPstring.Value = "FIRST"
                                                pGPValueTable.SetValue(i8, 1, pGPstring)
                                                pGPMessages.ReplaceMessage(i, "")
                                            End If
                                        End If
                                    Else 'remove fields that are not allowed
                                        pGPValueTable.RemoveRecord(i8)
                                        Continue For 'remove field
                                    End If
                                Else  'remove fields that are not allowed
                                    pGPValueTable.RemoveRecord(i8)
                                    Continue For 'remove field
                                End If

                            End If
                        Next


                    ElseIf i = 7 Then
                    End If

                End If

            Next

' The jump target for early exits; the messages gathered up to that point are returned.
here:
            Return pGPMessages
        Catch ex As Exception
            ' Any exception during the checks is added as an error that carries the error
            ' description, instead of being thrown to the host.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads each parameter by its index and unpacks variables. It stops with an error when the
    ''' output cannot be written or when no distance source was given. It then calls
    ''' LORBEVAN_RunFunction with a quoted, space-separated command string and reports failure only
    ''' through the messages.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pBufferfeatureclass As IFeatureClass = Nothing ' IGPValue
        Dim pGPParam As IGPParameter

        Dim outputFC As IFeatureClass = Nothing

        Try

            ' From here on, pArray holds this run's values, not the definitions built by
            ' ParameterInfo.
            pArray = paramvalues
            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The input layer is decoded into a feature class so that its dataset path can be put
            ' into the command string later.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pBufferfeatureclass, Nothing)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim fileName As String
            fileName = pGPValue.GetAsText

            Dim envMgrCopy As IGeoProcessorSettings

            ' The environment manager is cast to IGeoProcessorSettings to read the
            ' overwrite-output setting.
            envMgrCopy = envMgr
            ' An existing output is deleted, with a warning, when overwrite is on; otherwise the
            ' run ends with an error before anything is sent to the runner.
            If pGPUtilities.Exists(pGPValue) Then
                If envMgrCopy.OverwriteOutput = True Then
                    message.AddWarning(fileName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, fileName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pGPParam = pArray.Element(2)
            Dim dis As Double = 0
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' An empty distance stays at 0 and does not raise an error.
            If Not pGPValue.IsEmpty Then
                dis = CDbl(pGPValue.GetAsText())
            End If

            pGPParam = pArray.Element(3)
            Dim tmpField As String = ""
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            If Not pGPValue.IsEmpty Then
                tmpField = Trim(pGPValue.GetAsText)
            End If
            ' At least one distance source is required: distance 0 with no field fails, while
            ' distance 0 with a field named DIST, or distance 25 with no field, goes on.
            If tmpField = "" And dis = 0 Then
                message.AddError(2, "At least one of the parameters (Buffer Distance field or Buffer Distance) is required")
                Exit Sub
            End If

            pGPParam = pArray.Element(4)

            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim gpBool As IGPBoolean
            gpBool = pGPValue
            Dim bDissolve As Boolean = gpBool.Value

            Dim Fields As String = ""


            Dim dFields As String = ""
            ' With dissolve on, field names from parameter 5 are collected in table order, and
            ' rules from parameter 6 are collected into a dictionary keyed by field name.
            If bDissolve = True Then

                pGPParam = pArray.Element(5)
                pGPValue = pGPParam.Value
                If TypeOf pGPValue Is IGPVariable Then
                    pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                End If

                Dim fieldsvalue As IGPValue
                fieldsvalue = pGPValue

                Dim pGPValueTable As IGPValueTable
                Dim pCellValue, pGPValue2 As IGPValue
                Dim sRule As String
                Dim sNames As List(Of String) = New List(Of String)

                Dim fName As String

                pGPValueTable = pGPValue
                If pGPValueTable.RecordCount > 0 Then


                    ' Rows whose field cell is empty are skipped, so they add nothing to the list.
                    For i8 = 0 To pGPValueTable.RecordCount - 1 ' Loop   
                        pCellValue = pGPValueTable.GetValue(i8, 0)
                        If Not pCellValue.IsEmpty Then
                            fName = pCellValue.GetAsText
                            sNames.Add(fName)
                        End If
                    Next
                End If
                Dim pDics As Dictionary(Of String, String) = New Dictionary(Of String, String)
                pGPParam = pArray.Element(6)

                pGPValue = pGPParam.Value

                If TypeOf pGPValue Is IGPVariable Then
                    pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                End If

                Dim pDic As Dictionary(Of String, String) = New Dictionary(Of String, String)
                Dim FieldName As String = String.Empty

                pGPValueTable = pGPValue
                For i8 = 0 To pGPValueTable.RecordCount - 1 ' Loop   

                    pCellValue = pGPValueTable.GetValue(i8, 0)
                    If Not pCellValue.IsEmpty Then
                        FieldName = pCellValue.GetAsText()
                        pGPValue2 = pGPValueTable.GetValue(i8, 1)
                        If Not pGPValue2.IsEmpty Then
                            sRule = pGPValue2.GetAsText()
                            ' Rows with an empty rule are dropped, and if a field appears twice,
                            ' only its first rule is kept.
                            If Not pDics.ContainsKey(FieldName) Then
                                pDics.Add(FieldName, sRule)
                            End If
                        End If
                    Else

                    End If
                Next

                ' Both collections are turned into single strings by the UsedInGP helpers; the
                ' field list keeps its order and the rules are written from the dictionary.
                Fields = UsedInGP.stringListFromList(sNames)
                dFields = UsedInGP.stringListFromDic(pDics)
            End If




            Dim msp As Boolean
            ' The multipart flag is read whether or not dissolve is on.
            pGPParam = pArray.Element(7)

            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            gpBool = pGPValue
            msp = gpBool.Value

            Dim strDesc, strMessage, strAtts As String
            strDesc = "Check log file for details."
            strMessage = "Buffer"
            Dim Input, Output As String
            ' Paths, the distance field and the two lists are each wrapped in double quotes so
            ' that spaces inside them stay in one token; the distance and both booleans are added
            ' bare, with the booleans written as True or False.
            Input = """" & UsedInGP.ET_GetDatasetPath(pBufferfeatureclass) & """"
            Output = """" & fileName & """"
            Fields = """" & Fields & """"
            dFields = """" & dFields & """"
            tmpField = """" & tmpField & """"
            ' Tokens go in a fixed order that the runner must parse the same way: the word Buffer,
            ' input, output, distance, distance field, dissolve flag, dissolve fields, rules,
            ' multipart flag.
            strAtts = strMessage & " " & Input & " " & Output & " " & dis & " " & tmpField & " " & bDissolve.ToString & " " & Fields & " " & dFields & " " & msp.ToString
            Dim ok As Boolean
            ' The runner's Boolean result is the only failure signal; False adds one generic error
            ' that points the user to the log file.
            ok = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strAtts)
            If ok = False Then message.AddError(2, "Error occured in " & strMessage & strDesc)


        Catch
            ' Any exception while reading the parameters or building the command is reported as a
            ' Buffer error carrying the error description.
            message.AddError(2, "Buffer error: " & Err.Description)
        End Try


    End Sub

#End Region


End Class
