' Defines an ArcGIS geoprocessing tool that writes an input feature layer to a new feature class
' with chosen fields renamed. ParameterInfo declares three parameters in a fixed order: the input
' layer, the output feature class, and a two-column table of source field and new name. Validate
' and Execute both find parameters by that position. Validate runs the standard checks, writes a
' field schema into the output value, and checks each rename row. Execute builds a map from each
' editable field to its output name, applies the renames, and passes one quoted command string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, which does the copy. pArray is shared: Validate fills
' it from ParameterInfo only while it is Nothing, and Execute replaces it with the runtime
' parameter array.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Runtime.InteropServices.Marshal
Imports System.Diagnostics
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports System.Collections.Generic

Public Class LORBEVANRenameFields
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Holds the most recently unpacked parameter value. Validate and Execute both overwrite it as
    ''' they walk the parameters, so it means nothing between calls.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Parameter array that Validate pairs with the incoming values by index. It is built lazily by
    ''' Validate and replaced by Execute.
    ''' </summary>
    Private pArray As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' A single GPUtilities instance serves this tool object for unpacking, packing, decoding,
    ''' existence checks and deletion.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass()

    Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Background support is decided by ETCommon.ET_AllowBackground. The setter below
            ' discards any value, so callers cannot change it.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)
            'ignore this
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Rename Fields"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function name object comes from LORBEVANUtils.CreateFunctionNames with index 30
            ' and is cast to the IName the interface expects.
            Return CType(LORBEVANUtils.CreateFunctionNames(30), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1144
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file path is built from the folder the application runs from, so the help
            ' file must sit beside the assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

            Return "LORBEVANRenameFields.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' The internal name is the same text as the class name and as the base of the metadata
            ' file name.
            Return "LORBEVANRenameFields"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied for this tool.
            Return Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No parameter gets a custom renderer.
        Return Nothing
    End Function
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed without any check.
        Return True
    End Function
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' pUID identifies the control used to edit the rename table. It is assigned to that
            ' parameter's ControlCLSID near the end.
            Dim pUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass()
            Try
                pUID.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                ' The order of Add calls fixes the parameter indices: 0 input layer, 1 output
                ' feature class, 2 rename table.
                Dim paramvarArray As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()
                Dim gpparamEdit As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()

                'define the parameter data type
                gpparamEdit.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass()

                ' set the parameter value to be the gp data type
                gpparamEdit.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass()
                gpparamEdit.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput

                gpparamEdit.DisplayName = "Input Dataset"
                gpparamEdit.Name = "input_dataset"
                gpparamEdit.Enabled = True
                gpparamEdit.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired


                paramvarArray.Add(gpparamEdit)

                ' A fresh parameter object is needed for each entry. Editing the previous object
                ' would change the parameter already added to the array.
                gpparamEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()

                'define the parameter data type
                gpparamEdit.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassTypeClass()

                ' set the parameter value to be the gp data type
                gpparamEdit.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClassClass()
                ' Output direction lets Validate write a field schema into this value, so later
                ' tools can see the output's fields before it exists.
                gpparamEdit.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput

                gpparamEdit.DisplayName = "Output Feature Class"
                gpparamEdit.Name = "out_feature_class"
                gpparamEdit.Enabled = True
                gpparamEdit.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired

                paramvarArray.Add(gpparamEdit)

                ' Third parameter: the optional rename table, tied to the input's fields.
                gpparamEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                Dim pGPCompositeDomain As ESRI.ArcGIS.Geoprocessing.IGPCompositeDomain
                Dim pGPFieldDomain As ESRI.ArcGIS.Geoprocessing.IGPFieldDomain

                Dim pGPValueTableType As ESRI.ArcGIS.Geoprocessing.IGPValueTableType
                Dim pGPValueTable As ESRI.ArcGIS.Geoprocessing.IGPValueTable
                Dim pINTypeUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
                pINTypeUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                ' The field domain limits the first column to double, integer, single, small
                ' integer, string and date fields. Geometry, blob, OID and similar types cannot be
                ' picked.
                pGPFieldDomain = New ESRI.ArcGIS.Geoprocessing.GPFieldDomainClass
                pGPFieldDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                pGPFieldDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                pGPFieldDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle)
                pGPFieldDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                pGPFieldDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
                pGPFieldDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                pGPFieldDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate)

                ' The composite domain holds one domain per table column in order: the field
                ' domain for the source column, and none for the new-name column, so new names are
                ' free text.
                pGPCompositeDomain = New ESRI.ArcGIS.Geoprocessing.GPCompositeDomainClass
                pGPCompositeDomain.AddDomain(pGPFieldDomain)
                pGPCompositeDomain.AddDomain(Nothing)
                pGPValueTableType = New ESRI.ArcGIS.Geoprocessing.GPValueTableTypeClass
                Dim pGPFieldTypeClass As ESRI.ArcGIS.Geodatabase.IGPDataType = New ESRI.ArcGIS.Geodatabase.FieldTypeClass()
                ' The column types are a field column titled "Name" and a string column titled
                ' "New Name", each with display width 10. Both columns use pINTypeUID as their
                ' control.
                pGPValueTableType.AddDataType(pGPFieldTypeClass, "Name", 10, pINTypeUID)
                Dim pGPStringTypeClass As ESRI.ArcGIS.Geodatabase.IGPDataType = New ESRI.ArcGIS.Geoprocessing.GPStringTypeClass()
                pGPValueTableType.AddDataType(pGPStringTypeClass, "New Name", 10, pINTypeUID)

                gpparamEdit.DataType = pGPValueTableType

                ' The initial value table is given the same column types, in the same order, as
                ' the table type above.
                pGPValueTable = New ESRI.ArcGIS.Geoprocessing.GPValueTableClass
                pGPValueTable.AddDataType(pGPFieldTypeClass)
                pGPValueTable.AddDataType(pGPStringTypeClass)

                gpparamEdit.Value = pGPValueTable

                gpparamEdit.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                gpparamEdit.DisplayName = "Fields to Rename"

                gpparamEdit.Enabled = True
                ' The dependency on "input_dataset" lets the field column offer the input's
                ' fields. The text must equal the first parameter's Name.
                gpparamEdit.AddDependency("input_dataset")
                gpparamEdit.Name = "Fields_to_Rename"
                ' The table is optional. When it is empty, Execute passes every editable field
                ' under its own name.
                gpparamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                gpparamEdit.ControlCLSID = pUID 'new GUID
                gpparamEdit.Domain = pGPCompositeDomain
                paramvarArray.Add(gpparamEdit)

                Return paramvarArray
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns one message per parameter; index x matches parameter x. Custom checks use
    ''' ReplaceError(x, 2, ...) to put an error on that parameter. Each Exit For ends all remaining
    ''' checks, including checks on later parameters.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim fieldPos As Integer


        Dim pGPMessages As IGPMessages = New GPMessagesClass()
        Dim pInputFeatureClass As IDEFeatureClass
        Dim fName As String
        Dim pFCName, ft As String
        Dim pNewName As String
        Dim pOutputValue As IGPValue
        ' New names are upper-cased before lookup, so "Shape", "shape" and "SHAPE" are all
        ' rejected.
        Dim reservedNames As New List(Of String)

        reservedNames.Add("OBJECTID")
        reservedNames.Add("OID")
        reservedNames.Add("SHAPE")
        reservedNames.Add("FID")
        reservedNames.Add("ET_ID")


        Dim pGPValueTable As IGPValueTable
        Dim i As Integer
        Try
            Dim ptextstring As String
            Dim pFieldToAdd As ESRI.ArcGIS.Geodatabase.IFieldEdit
            Dim pInputFields2 As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            Dim pOutputPGDBFeatureClass As ESRI.ArcGIS.Geodatabase.IFields

            Dim pNewOutputFC As IDEFeatureClass

            ' The parameter definitions are built on the first call only and reused afterwards.
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If

            ' InternalValidate performs the framework's type and required-value checks. The custom
            ' checks below then overwrite messages per parameter.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Definition x and value x are paired by index, which relies on both arrays following
            ' the ParameterInfo order.
            For x As Integer = 0 To pArray.Count - 1
                Dim parameter As IGPParameter = CType(pArray.Element(x), IGPParameter)
                Dim gpvarParam As IGPParameter = CType(paramvalues.Element(x), IGPParameter)

                ' Each value is unpacked from its parameter. Empty values skip every custom check
                ' for that parameter.
                pGPValue = pGPUtilities.UnpackGPValue(gpvarParam)
                Dim pMessage As IGPMessage = pGPMessages.GetMessage(x)

                If pGPValue.IsEmpty = False Then

                    Select Case x
                        Case 0  ' input DEdataset/featurelayer

                            ' Only an input that exists is read. Its text is passed through
                            ' ET_Utils.ET_DecodeVars when it contains "%".
                            If pGPUtilities.Exists(pGPValue) Then
                                ptextstring = pGPValue.GetAsText

                                If ptextstring.Contains("%") Then
                                    ptextstring = ET_Utils.ET_DecodeVars(ptextstring)
                                End If
                            End If


                        Case 1  ' output dataset
                            ' Make sure output dataset/path and name is valid

                            fName = pGPValue.GetAsText
                            ' Output text containing "%" is decoded before its type is detected,
                            ' so the detection sees the resolved path.
                            If fName.Contains("%") Then

                                fName = ET_Utils.ET_DecodeVars(fName)
                            End If


                            ' The branches below handle only the results "Shapefile", "PGDB" and
                            ' "FGDB".
                            ft = UsedInGP.ET_DatasourceTypeDetail(fName)

                            If ft <> String.Empty Then 'dataset not exist so no need to test
                                ' The output schema is derived from the input, so the input is
                                ' decoded here again rather than relying on state from the earlier
                                ' pass.
                                Dim pInputParameter As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                                Dim pInputValue As IGPValue = pGPUtilities.UnpackGPValue(pInputParameter)
                                Dim pInputDEdstable As IDETable = pGPUtilities.DecodeDETable(pInputValue)

                                ' Without a decodable input there is no schema to build. Exit For
                                ' returns the messages as they stand and skips the rename-table
                                ' checks.
                                If pInputDEdstable Is Nothing Then
                                    Exit For
                                End If

                                pInputFeatureClass = CType(pInputDEdstable, IDEFeatureClass)

                                ' The input fields are cloned, so the conversion and the ET_ID
                                ' addition below do not modify the input's own field set.
                                Dim pInputFields As IFieldsEdit = CType(pInputDEdstable.Fields, IFieldsEdit)
                                Dim pClone As IClone = CType(pInputFields, IClone)
                                pInputFields2 = CType(pClone.Clone, IFieldsEdit)

                                pOutputPGDBFeatureClass = Nothing
                                ' Each supported output type gets its own field conversion. Any
                                ' other non-empty type puts an error on the output parameter and
                                ' stops validation.
                                If ft = "Shapefile" Then
                                    pOutputPGDBFeatureClass = UsedInGP.ET_ConvertToDbfFields2(CType(pInputFields2, IFields), Nothing)


                                ElseIf ft = "PGDB" Or ft = "FGDB" Then
                                    Dim ExistBool As Boolean = True
                                    ' The name is rejected only when the helper returns True and
                                    ' sets ExistBool to False. Any other outcome continues to the
                                    ' conversion.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(fName, ExistBool) Then
                                        If Not ExistBool Then
                                            pGPMessages.ReplaceError(x, 2, parameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If

                                    pOutputPGDBFeatureClass = UsedInGP.ET_ConvertToPGDBFields2(CType(pInputFields2, IFields))

                                Else
                                    pGPMessages.ReplaceError(x, 2, parameter.DisplayName & " Unsupported output workspace")
                                    Exit For
                                End If
                                ' When a conversion returns Nothing, the unconverted clone is kept
                                ' as the schema.
                                If Not pOutputPGDBFeatureClass Is Nothing Then
                                    pInputFields2 = CType(pOutputPGDBFeatureClass, IFieldsEdit)
                                End If

                                ' ET_ID is added as an integer field if absent, so the output
                                ' schema always shows it. It is also a reserved name, so no field
                                ' can be renamed to it.
                                fieldPos = pInputFields2.FindField("ET_ID")
                                If fieldPos = -1 Then
                                    pFieldToAdd = New ESRI.ArcGIS.Geodatabase.FieldClass
                                    pFieldToAdd.Name = "ET_ID"
                                    pFieldToAdd.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                                    pInputFields2.AddField(CType(pFieldToAdd, ESRI.ArcGIS.Geodatabase.IField))
                                End If


                                'create output dataset ,NOTE: TEST here is necessary.
                                pClone = CType(pGPValue, IClone)
                                ' The output value is cloned before its shape type and fields are
                                ' set. The edited clone, not the original object, is packed back
                                ' into the parameter.
                                pOutputValue = CType(pClone.Clone, IGPValue)
                                pNewOutputFC = CType(pOutputValue, IDEFeatureClass)

                                ' The output takes the input's geometry type, so a polygon input
                                ' yields a polygon output schema.
                                pNewOutputFC.ShapeType = pInputFeatureClass.ShapeType

                                Dim pNewFC As IDETable = CType(pNewOutputFC, IDETable)
                                pNewFC.Fields = CType(pInputFields2, IFields)

                                pOutputValue = CType(pNewFC, IGPValue)

                                'Set the parameter value to the updated gp value
                                pGPUtilities.PackGPValue(pOutputValue, gpvarParam)

                            End If 'ft <> string.Empty

                        ' The input and output are unpacked again here because this case relies on
                        ' no values from earlier iterations.
                        Case 2  ' Fields to Rename
                            Dim pInputParameter As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                            Dim pOutputFCParameter As IGPParameter = CType(paramvalues.Element(1), IGPParameter)
                            Dim pInputValue As IGPValue = pGPUtilities.UnpackGPValue(pInputParameter)
                            pOutputValue = pGPUtilities.UnpackGPValue(pOutputFCParameter)
                            ' The output's type is detected so the shapefile name-length rule can
                            ' be applied to new names.
                            fName = pOutputValue.GetAsText

                            If fName.Contains("%") Then

                                fName = ET_Utils.ET_DecodeVars(fName)
                            End If

                            ft = UsedInGP.ET_DatasourceTypeDetail(fName)

                            Dim pInputDEdstable As IDETable = pGPUtilities.DecodeDETable(pInputValue)

                            ' When the input cannot be decoded, validation returns at once with
                            ' the messages gathered so far.
                            If pInputDEdstable Is Nothing Then
                                Return pGPMessages
                            End If
                            pInputFeatureClass = CType(pInputDEdstable, IDEFeatureClass)

                            Dim shapeType As String
                            If pInputFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                                shapeType = "Polygon"
                            ElseIf pInputFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                                shapeType = "Polyline"
                            ElseIf pInputFeatureClass.ShapeType = esriGeometryType.esriGeometryMultipoint Then
                                shapeType = "Multipoint"
                            ElseIf pInputFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint Then
                                shapeType = "Point"
                            Else
                                shapeType = "Unsupported"
                            End If

                            Dim pInputFields As IFieldsEdit = CType(pInputDEdstable.Fields, IFieldsEdit)
                            Dim pClone As IClone = CType(pInputFields, IClone)
                            ' Source names are looked up in a clone of the input fields, so the
                            ' removals and checks here never touch the input.
                            pInputFields2 = CType(pClone.Clone, IFieldsEdit)
                            ' process input names
                            pGPValueTable = CType(pGPValue, IGPValueTable)
                            pNewName = String.Empty
                            ' pINames tracks source names already seen. pOutFields maps source to
                            ' new name. pINFields tracks new names already used; its keys compare
                            ' with case, so "Area" and "AREA" count as different here.
                            Dim pINames As New List(Of String)
                            Dim pOutFields As New Dictionary(Of String, String)
                            Dim pINFields As New Dictionary(Of String, String)
                            ' Column 0 of each row holds the source field and column 1 the new
                            ' name. Rows with an empty source are skipped.
                            For i = 0 To pGPValueTable.RecordCount - 1
                                ' skip empty rows
                                Dim pRowValue As IGPValue = pGPValueTable.GetValue(i, 0)
                                If Not pRowValue.IsEmpty Then
                                    pFCName = pRowValue.GetAsText

                                    ' A source field that appears twice has its later row removed,
                                    ' and checking of further rows stops.
                                    If pINames.Contains(pFCName) Then
                                        pGPValueTable.RemoveRecord(i)
                                        Exit For
                                    End If
                                    pINames.Add(pFCName)

                                    ' remove non-matching field names
                                    fieldPos = pInputFields2.FindField(pFCName)
                                    If fieldPos = -1 Then
                                        pGPValueTable.RemoveRecord(i)
                                        Exit For
                                    End If

                                    ' Rows whose field is geometry, blob, raster, OID, GlobalID or
                                    ' GUID, or is not editable, are removed. These are the same
                                    ' types Execute refuses to rename.
                                    Dim pField As IField = pInputFields2.Field(fieldPos)
                                    Dim fType As String = ZZFrom114.ET_FieldTypeString(pField)

                                    ' remove any fields that do not match the selection filter
                                    If pField.Type = esriFieldType.esriFieldTypeGeometry Or
                                           pField.Type = esriFieldType.esriFieldTypeBlob Or
                                           pField.Type = esriFieldType.esriFieldTypeRaster Or
                                           pField.Type = esriFieldType.esriFieldTypeOID Or
                                           pField.Type = esriFieldType.esriFieldTypeGlobalID Or
                                           pField.Type = esriFieldType.esriFieldTypeGUID Then
                                        pGPValueTable.RemoveRecord(i)
                                        Exit For
                                    End If

                                    If pField.Editable = False Then
                                        pGPValueTable.RemoveRecord(i)
                                        Exit For
                                    End If

                                    ' A listed field with no new name is an error on the rename
                                    ' parameter.
                                    Dim pNewNameValue As IGPValue = pGPValueTable.GetValue(i, 1)
                                    Dim pNameValue As ESRI.ArcGIS.Geoprocessing.IGPString = New ESRI.ArcGIS.Geoprocessing.GPStringClass()
                                    If pNewNameValue.IsEmpty Then
                                        pGPMessages.ReplaceError(x, 2, "Empty field name")
                                        Exit For
                                    End If

                                    pNewName = pNewNameValue.GetAsText
                                    If reservedNames.Contains(UCase(pNewName)) Then
                                        pGPMessages.ReplaceError(x, 2, "Reserved field name ==> " & pNewName)
                                        Exit For
                                    End If

                                    ' Trim runs before the length test. "ABCDEFGHIJK" (11
                                    ' characters) is rejected for a shapefile output, while a
                                    ' 10-character name padded with spaces passes.
                                    If ft = "Shapefile" Then
                                        If Len(Trim(pNewName)) > 10 Then
                                            pGPMessages.ReplaceError(x, 2, "Max 10 characters field names supported in shapefiles ==> " & pNewName)
                                            Exit For
                                        End If
                                    End If

                                    ' This Add cannot meet a repeated source key, because rows
                                    ' with repeated sources were removed above.
                                    pOutFields.Add(pFCName, pNewName)
                                    ' Only new names within the table are compared. If two rows
                                    ' both rename to "AREA", the second reports a duplicate.
                                    ' Clashes with fields that keep their names are caught in
                                    ' Execute.
                                    If pINFields.ContainsKey(pNewName) Then
                                        pGPMessages.ReplaceError(x, 2, "Duplicate field name ==> " & pNewName)
                                        Exit For
                                    End If
                                    pINFields.Add(pNewName, "")
                                End If ' Value is not empty
                            Next

                        Case Else


                    End Select

                End If
            Next

            ' Returning the same message array lets the framework show each parameter's status.
            Return (pGPMessages)


        Catch ex As Exception
            ' Any exception becomes one error prefixed "EH", carrying the exception text and the
            ' context "Validate".
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function
    ''' <summary>
    ''' Execute resolves the three parameters by position and handles an existing output per the
    ''' overwrite setting. It then builds the name map, applies the table's renames, and hands one
    ''' command string to LORBEVAN_RunFunction. Every error path adds a message and returns without
    ''' running the command.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim v As String
        Dim inputDataset As IFeatureClass = Nothing
        Dim reservedWords As New List(Of String)
        reservedWords.Add("OBJECTID")
        reservedWords.Add("OID")
        reservedWords.Add("SHAPE")
        reservedWords.Add("FID")
        reservedWords.Add("ET_ID")
        Try
            ' The runtime parameter array replaces the stored one, so later Validate calls pair
            ' values against this array.
            pArray = paramvalues
            Dim pGPParameter As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParameter.Value
            ' A value held in a geoprocessing variable is unpacked to its underlying value before
            ' it is decoded.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            ' DecodeFeatureLayer fills inputDataset with the feature class behind the layer. The
            ' query filter output is not requested.
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputDataset, Nothing)
            pGPParameter = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParameter.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            ' Despite its name, in_fc_name holds the output path text from the second parameter.
            Dim in_fc_name As String = pGPValue.GetAsText
            Dim pGeoSettings As IGeoProcessorSettings = CType(envMgr, ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings)
            ' An existing output is deleted with a warning when overwriting is enabled. Otherwise
            ' an error is added and Execute returns before any work is done.
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoSettings.OverwriteOutput Then
                    message.AddWarning(in_fc_name & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, in_fc_name & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If

            End If
            Dim shapeType As String = ETCommon.ET_GetShapeType(inputDataset)
            Dim inputFields As IFields = inputDataset.Fields
            ' rFields maps each kept field name to its output name, starting as itself. rFDic
            ' holds the upper-cased names currently in use in the output, for case-insensitive
            ' clash checks.
            Dim rFields As New Dictionary(Of String, String)
            Dim rFDic As New Dictionary(Of String, String)
            Dim ifield As IField
            Dim i As Integer
            ' collect the editable fields
            For i = 0 To inputFields.FieldCount - 1
                ifield = inputFields.Field(i)
                If ifield.Type <> esriFieldType.esriFieldTypeGeometry _
                   And ifield.Type <> esriFieldType.esriFieldTypeOID Then

                    v = ifield.Name

                    If ifield.Editable Then
                        rFields.Add(v, v)
                        rFDic.Add(UCase(v), "")
                    End If
                End If
            Next

            pGPParameter = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pNValue As IGPValueTable = CType(pGPValue, IGPValueTable)
            Dim addpos As Integer
            Dim paraFName As String
            Dim nName As String
            Dim pRowValue As IGPValue
            Dim pNewNameValue As IGPValue

            ' Rows with an empty source, a source not found in the input, or an excluded type are
            ' skipped without a message.
            For i = 0 To pNValue.RecordCount - 1
                pRowValue = pNValue.GetValue(i, 0)

                If Not pRowValue.IsEmpty Then
                    v = pRowValue.GetAsText
                    ' The index from the feature class's FindField is used into the same Fields
                    ' collection read above.
                    addpos = inputDataset.FindField(v)

                    If addpos <> -1 Then
                        Dim ifield2 As IField
                        ifield2 = inputFields.Field(addpos)
                        Dim fType2 As String = ZZFrom114.ET_FieldTypeString(ifield2)
                        If ifield2.Type = esriFieldType.esriFieldTypeGeometry Or ifield2.Type = esriFieldType.esriFieldTypeBlob _
                                   Or ifield2.Type = esriFieldType.esriFieldTypeRaster Or ifield2.Type = esriFieldType.esriFieldTypeOID _
                                   Or ifield2.Type = esriFieldType.esriFieldTypeGlobalID Or ifield2.Type = esriFieldType.esriFieldTypeGUID Then
                            ' these field types are not renamed
                        Else
                            pNewNameValue = pNValue.GetValue(i, 1)
                            paraFName = pNewNameValue.GetAsText

                            ' The new name is checked against names in use, upper-cased. With
                            ' fields A and B, renaming A to "b" fails. Rows A→C then B→A pass:
                            ' after the first row the set is {B, C}, and the second row frees B
                            ' and takes A. In the reverse order, B→A fails immediately, and
                            ' Execute stops with no output.
                            If rFDic.ContainsKey(UCase(paraFName)) Then
                                message.AddError(2, paraFName & " Duplicate field name!!")
                                Exit Sub
                            Else
                                ' Only fields already in rFields get a new target name. The name
                                ' set below is updated either way.
                                If rFields.ContainsKey(v) Then
                                    paraFName = pNewNameValue.GetAsText
                                    nName = paraFName
                                    rFields.Item(v) = nName
                                End If
                                ' The old upper-cased name is released before the new one is
                                ' recorded, so a later row may reuse the freed name.
                                rFDic.Remove(UCase(v))
                                rFDic.Add(UCase(paraFName), "")
                            End If

                        End If
                    End If
                End If
            Next


            ' The field map is flattened by UsedInGP.stringListFromDic and wrapped in double
            ' quotes, so the list travels as one argument.
            Dim pString As String = """" & UsedInGP.stringListFromDic(rFields) & """"

            Dim statusv As Boolean
            Dim tErrMsg As String = "Check log file for details."

            Dim function_name As String = "RenameFields"

            ' The command is the function name followed by the quoted input path, quoted output
            ' path and quoted field list, separated by spaces: RenameFields "input" "output"
            ' "list".
            Dim fcname As String = """" & UsedInGP.ET_GetDatasetPath(inputDataset) & """"
            Dim datasetString As String = """" & in_fc_name & """"
            Dim p As String = function_name & " " & fcname & " " & datasetString & " " & pString

            ' LORBEVAN_RunFunction performs the work and reports success as a Boolean. A False
            ' result adds an error that refers to the log file.
            statusv = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(p)

            If Not statusv Then
                message.AddError(2, "Error occured in " & function_name & tErrMsg)
            End If


        Catch ex As Exception
            ' Any exception ends Execute with one error carrying the text from Err.Description.
            message.AddError(2, "Split Polylines error: " & Err.Description)
        End Try
    End Sub

End Class
