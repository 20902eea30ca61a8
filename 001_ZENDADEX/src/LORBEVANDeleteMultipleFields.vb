' Defines a geoprocessing tool that copies an input feature layer to an output feature class
' without the fields the user picks. ParameterInfo declares three parameters in a fixed order:
' input layer, output feature class, and a one-column table of field names. Validate and Execute
' reach these parameters only by that index. Validate builds the output schema from the input's
' fields and drops invalid entries from the field list. Execute reads the three values, applies
' the overwrite setting, and joins the field names into one command string for
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, which does the copy. The pArray and pGPValue fields
' are shared by both methods.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
''' <summary>
''' Exposed to COM under a fixed GUID so the geoprocessing framework can create the tool;
''' ClassInterfaceType.None exposes only the implemented interfaces.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<Guid("C1AF3F5C-FF1A-4E44-BF11-939821B5CE2E")> _
Public Class LORBEVANDeleteMultipleFields
    Implements IGPFunction, IGPToolBackground
#Region "Custom Members"
    ''' <summary>
    ''' Scratch slot that Validate and Execute overwrite with each parameter value they unpack, so
    ''' it carries nothing useful between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this once from ParameterInfo and then reads it as the parameter definitions.
    ''' Execute replaces it with the runtime values, and Validate does not rebuild it later because
    ''' it is no longer Nothing.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Shared helper used for unpacking, packing, existence checks, deletion and the standard
    ''' validation pass.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities
#End Region

#Region "IGPFunction Implementations"
#Region "Properties"
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Read from ET_AllowBackground on every access; the setter ignores the value it is
            ' given.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Private ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Delete Multiple Fields"
        End Get
    End Property
    Private ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            ' The function name object comes from the shared helper, keyed by this tool's number.
            Return LORBEVANUtils.CreateFunctionNames(124)
        End Get
    End Property
    Private ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1041
        End Get
    End Property
    Private ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is resolved against the application's install directory at run time.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANDeleteMultipleFields.xml"
        End Get
    End Property
    Private ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANDeleteMultipleFields"
        End Get
    End Property
#End Region
    Private ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the framework to use its default parameter dialog.
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is done; the tool always reports itself as licensed.
        Return True
    End Function

    Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' Builds a new array on every read. Index 0 is the input layer, 1 the output class and
            ' 2 the field list, and the rest of the class depends on that order. Any exception
            ' makes the property return Nothing.
            Dim outArray As IArray, [paramArray] As IArray
            Dim pDatasetTypeDomain As IGPFieldDomain
            Dim pOutputFC As IGPParameterEdit
            Dim pUID As UID = New UIDClass
            Try
                ' Custom control class id, assigned to the field-list parameter further down.
                pUID.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"

                [paramArray] = New Array
                pOutputFC = New GPParameter
                'First parameter is a FeatureLayer.
                'Set direction to "input", parameterType to "required",
                pOutputFC.DataType = New GPFeatureLayerType
                pOutputFC.value = New GPFeatureLayer
                pOutputFC.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pOutputFC.DisplayName = "Input Dataset"
                pOutputFC.Name = "input_dataset"
                pOutputFC.Enabled = True
                pOutputFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(pOutputFC)

                'Second parameter is a Feature Class.
                'Set direction to "output", parameterType to "required"
                pOutputFC = New GPParameter
                ' The output is typed as a DEFeatureClass so Validate can write the derived shape
                ' type and fields into it.
                pOutputFC.DataType = New DEFeatureClassType
                pOutputFC.value = New DEFeatureClass
                pOutputFC.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pOutputFC.DisplayName = "Output Feature Class"
                pOutputFC.Name = "out_feature_class"
                pOutputFC.Enabled = True
                pOutputFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(pOutputFC)

                ' Third parameter: a value table whose single column holds field names.
                pOutputFC = New GPParameter
                Dim pUID2 As New UID With {.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"}
                Dim pValueTableType As New GPValueTableType
                Dim pFieldTypeEdit As IGPDataType = New FieldType
                ' The domain limits which input fields can be picked to the six types added below.
                pDatasetTypeDomain = New GPFieldDomain
                With pDatasetTypeDomain
                    .AddType(esriFieldType.esriFieldTypeSmallInteger)
                    .AddType(esriFieldType.esriFieldTypeInteger)
                    .AddType(esriFieldType.esriFieldTypeSingle)
                    .AddType(esriFieldType.esriFieldTypeDouble)
                    .AddType(esriFieldType.esriFieldTypeString)
                    .AddType(esriFieldType.esriFieldTypeDate)
                End With
                pOutputFC.Domain = CType(pDatasetTypeDomain, IGPDomain)

                ' Registers the Field type as the table's only column; Validate and Execute read
                ' it as column 0.
                pValueTableType.AddDataType(pFieldTypeEdit, "Field", 10, pUID2)
                pOutputFC.DataType = pValueTableType
                Dim pValueTable As New GPValueTable
                ' The value itself also needs the column type so that it matches the declared
                ' table type.
                pValueTable.AddDataType(pFieldTypeEdit)
                pOutputFC.value = pValueTable
                pOutputFC.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pOutputFC.DisplayName = "Fields To Delete"
                pOutputFC.Enabled = True
                ' Ties the field list to input_dataset so the choices come from the input layer's
                ' fields.
                pOutputFC.AddDependency("input_dataset")
                pOutputFC.Name = "Fields_To_Delete"
                pOutputFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pOutputFC.ControlCLSID = pUID
                [paramArray].Add(pOutputFC)


                outArray = [paramArray]

            Catch
                Return Nothing
            End Try
            Return outArray
        End Get
    End Property


    ''' <summary>
    ''' Runs the framework's standard checks first, then does custom checks per parameter index. The
    ''' output checks return at the first error, leaving any later parameters unchecked on that
    ''' pass.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim iMsgs As IGPMessages = New GPMessages
        Dim i As Integer
        Dim pGPParameter As IGPParameter
        Dim pGPValue2 As IGPParameter
        Dim pGPMessage As IGPMessage



        Try

            If pArray Is Nothing Then pArray = Me.ParameterInfo
            iMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                pGPParameter = pArray.Element(i)
                ' Definitions and values are matched by position, so both arrays must have the
                ' same length and order.
                pGPValue2 = paramvalues.Element(i)
                'Unpack the value
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue2)
                pGPMessage = iMsgs.GetMessage(i)
                ' Empty values are skipped; they are checked once the user fills them in.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sInputFC As String
                            sInputFC = pGPValue.GetAsText
                            If sInputFC.Contains("%") Then sInputFC = ET_DecodeVars(sInputFC)
                        End If
                    ElseIf i = 1 Then
                        Dim sOutputFC As String, sOutputFCType As String
                        sOutputFC = pGPValue.GetAsText
                        If sOutputFC.Contains("%") Then sOutputFC = ET_DecodeVars(sOutputFC)
                        ' Classifies the output path. Shapefile, PGDB and FGDB are handled; an
                        ' empty result skips building the schema.
                        sOutputFCType = ET_DatasourceTypeDetail(sOutputFC)
                        Dim nDirInfo As System.IO.DirectoryInfo
                        ' Only the parent folder is checked, e.g. C:\data\out.shp checks C:\data,
                        ' while C:\data\db.gdb\fc checks C:\data\db.gdb.
                        nDirInfo = My.Computer.FileSystem.GetDirectoryInfo(sOutputFC)
                        nDirInfo = nDirInfo.Parent

                        If nDirInfo.Exists Then
                            ' Tests the ReadOnly attribute bit. The error replaces the framework's
                            ' message for this parameter.
                            If (nDirInfo.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                                iMsgs.ReplaceError(i, 2, pGPParameter.DisplayName & ": " & nDirInfo.FullName & " is read only")
                                Return iMsgs
                            End If
                        Else
                            iMsgs.ReplaceError(i, 2, pGPParameter.DisplayName & ": " & nDirInfo.FullName & " does not exist")
                            Return iMsgs
                        End If

                        If sOutputFCType <> String.Empty Then

                            Dim pDeTable As IDETable
                            Dim pGPParamInputTable As IGPParameter
                            Dim pGPValueInputTable As IGPValue
                            Dim pInputDEFC As IDEFeatureClass

                            pGPParamInputTable = paramvalues.Element(0)
                            pGPValueInputTable = pGPUtilities.UnpackGPValue(pGPParamInputTable)
                            ' Returns here with the messages so far when the input cannot be
                            ' described as a table.
                            pDeTable = pGPUtilities.DecodeDETable(pGPValueInputTable)
                            If pDeTable Is Nothing Then
                                Return iMsgs
                            End If
                            pInputDEFC = CType(pDeTable, IDEFeatureClass)
                            Dim pInFieldsEdit As IFieldsEdit = pDeTable.Fields
                            ' The field list is cloned so later edits do not change the input's
                            ' own description.
                            Dim pIClone As IClone = pInFieldsEdit
                            Dim pFieldsEdit As IFieldsEdit = pIClone.Clone
                            Dim pOutPutFields As IFields = Nothing


                            ' Fields are converted to dbf rules for shapefiles and to geodatabase
                            ' rules for PGDB/FGDB; any other workspace type is an error.
                            If sOutputFCType = "Shapefile" Then
                                pOutPutFields = UsedInGP.ET_ConvertToDbfFields2(pFieldsEdit)
                            ElseIf sOutputFCType = "PGDB" Or sOutputFCType = "FGDB" Then
                                Dim bPGDBFeatureClassExists As Boolean = True
                                ' The name is rejected only when the helper reports success and
                                ' sets its ByRef flag to False.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sOutputFC, bPGDBFeatureClassExists) Then
                                    If bPGDBFeatureClassExists = False Then
                                        iMsgs.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Return iMsgs
                                    End If
                                End If
                                pOutPutFields = UsedInGP.ET_ConvertToPGDBFields2(pFieldsEdit)
                            Else
                                iMsgs.ReplaceError(i, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                Return iMsgs
                            End If

                            ' The converted list replaces the clone only when a conversion
                            ' returned one.
                            If Not pOutPutFields Is Nothing Then
                                pFieldsEdit = pOutPutFields
                            End If


                            ' Add a field
                            Dim newFieldId As Long = pFieldsEdit.FindField("ET_ID")
                            If newFieldId = -1 Then
                                Dim pRowIDFieldEdit As IFieldEdit = New Field
                                pRowIDFieldEdit.Name = "ET_ID"
                                pRowIDFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsEdit.AddField(pRowIDFieldEdit)
                            End If

                            ' Clones the user's output value, copies the input's shape type and
                            ' sets the derived fields. It then packs the result back into the
                            ' parameter so the output shows the new schema.
                            Dim pIClone1 As IClone = pGPValue
                            Dim pOutGPValue As IGPValue = pIClone1.Clone

                            Dim pDEFeatureClass As IDEFeatureClass = CType(pOutGPValue, IDEFeatureClass)
                            pDEFeatureClass.ShapeType = pInputDEFC.ShapeType
                            pDeTable = CType(pDEFeatureClass, IDETable)
                            pDeTable.Fields = pFieldsEdit
                            pOutGPValue = pDeTable
                            pGPUtilities.PackGPValue(pOutGPValue, pGPValue2)


                        End If
                    ElseIf i = 2 Then
                        ' Checks each listed name against a clone of the input's fields. Names
                        ' that are missing, geometry, OID or not editable are removed.
                        Dim pGPParamInputFC As IGPParameter
                        Dim pGPParamOutFieldName As IGPParameter
                        Dim pGPValueInputFC As IGPValue
                        Dim pGPOutFieldName As IGPValue
                        pGPParamInputFC = paramvalues.Element(0)
                        pGPParamOutFieldName = paramvalues.Element(1)
                        pGPValueInputFC = pGPUtilities.UnpackGPValue(pGPParamInputFC)
                        pGPOutFieldName = pGPUtilities.UnpackGPValue(pGPParamOutFieldName)

                        Dim sInFieldName As String = pGPOutFieldName.GetAsText
                        If sInFieldName.Contains("%") Then sInFieldName = ET_DecodeVars(sInFieldName)
                        Dim sInputFCType As String = ET_DatasourceTypeDetail(sInFieldName)

                        Dim pInputDeTable As IDETable
                        Dim pInputDEFC As IDEFeatureClass
                        pInputDeTable = pGPUtilities.DecodeDETable(pGPValueInputFC)
                        If pInputDeTable Is Nothing Then
                            Return iMsgs
                        End If
                        pInputDEFC = CType(pInputDeTable, IDEFeatureClass)
                        Dim pInFieldsEdit As IFieldsEdit = pInputDeTable.Fields
                        Dim pClone As IClone = pInFieldsEdit
                        Dim pFieldsEdit As IFieldsEdit = pClone.Clone


                        Dim pValueTable As IGPValueTable
                        Dim pField As IField
                        Dim pTempGPValue As IGPValue
                        Dim sfieldname As String

                        pValueTable = pGPValue
                        ' Each removal is followed by Exit For, so at most one entry is dropped
                        ' per pass. This also stops the loop before it indexes past the shortened
                        ' table, since the loop bound is evaluated only once. For example, [Shape,
                        ' FOO] with FOO missing loses Shape on this pass and FOO on the next.
                        For j As Integer = 0 To pValueTable.RecordCount - 1
                            pTempGPValue = pValueTable.GetValue(j, 0)
                            If Not pTempGPValue.IsEmpty Then
                                sfieldname = pTempGPValue.GetAsText
                                Dim nNameIndex As Integer = pFieldsEdit.FindField(sfieldname)
                                If nNameIndex <> -1 Then
                                    pField = pFieldsEdit.Field(nNameIndex)
                                    ' A field that is neither geometry nor OID stays only if it is
                                    ' editable.
                                    If pField.Type <> esriFieldType.esriFieldTypeGeometry And pField.Type <> esriFieldType.esriFieldTypeOID Then
                                        If pField.Editable = False Then
                                            pValueTable.RemoveRecord(j)
                                            Exit For
                                        End If
                                    Else
                                        pValueTable.RemoveRecord(j)
                                        Exit For
                                    End If
                                Else
                                    pValueTable.RemoveRecord(j)
                                    Exit For
                                End If
                            End If
                        Next

                    End If
                End If
            Next

            ' Any exception in the checks is turned into an error message instead of being thrown
            ' to the framework.
            Validate = iMsgs
        Catch
            iMsgs.AddError(2, "EH " & Err.Description & " Validate")
            Validate = iMsgs
        End Try

    End Function

    ''' <summary>
    ''' Reads the three parameters in order, handles an existing output, collects the field names
    ''' and hands one command string to the runner. Problems are reported through message.
    ''' </summary>
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Dim pInputFC As IFeatureClass = Nothing, pGPParameter As IGPParameter
        Dim sFieldNames As String = String.Empty

        Try
            ' From here on pArray holds runtime values, not definitions.
            pArray = paramvalues
            pGPParameter = pArray.Element(0)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pInputFC through ByRef; its dataset path becomes the first quoted argument.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, pQueryFilter)
            Dim sInputFC As String = pGPValue.GetAsText

            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value
            Dim sOutputFC As String, bHasOutputFC As Boolean
            ' When the output text is empty, bHasOutputFC is False and an empty quoted string is
            ' passed as the output.
            If pGPValue.GetAsText <> "" Then
                If TypeOf pGPValue Is IGPVariable Then
                    pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                End If

                sOutputFC = pGPValue.GetAsText
                'Environment Setting
                Dim oGeoProcessor As IGeoProcessorSettings
                ' The environment manager is cast to read the user's overwrite option.
                oGeoProcessor = CType(envMgr, IGeoProcessorSettings)
                ' An existing output is deleted with a warning when overwrite is on. Otherwise an
                ' error is added and nothing runs.
                If pGPUtilities.Exists(pGPValue) Then
                    If oGeoProcessor.OverwriteOutput = True Then
                        message.AddWarning(sOutputFC & " exists. It will be overwritten")
                        pGPUtilities.Delete(pGPValue)
                    Else
                        message.AddError(2, sOutputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                        Exit Sub
                    End If
                End If
                bHasOutputFC = True
            Else
                sOutputFC = ""
                bHasOutputFC = False
            End If


            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            sFieldNames = pGPValue.GetAsText

            Dim DeleteDictionary = CreateObject("Scripting.Dictionary")
            Dim fields As New List(Of String)

            Dim pValueTable As IGPValueTable
            Dim pTempGPValue As IGPValue
            Dim sfieldname As String

            pValueTable = pGPValue

            ' An empty field table is an error, and the runner is never called.
            If pValueTable.RecordCount = 0 Then
                message.AddError(2, "No fields selected.")
                Exit Sub
            End If


            ' Empty rows are skipped; the names keep their table order.
            For j As Integer = 0 To pValueTable.RecordCount - 1
                pTempGPValue = pValueTable.GetValue(j, 0)
                If Not pTempGPValue.IsEmpty Then
                    sfieldname = pTempGPValue.GetAsText
                    fields.Add(sfieldname)
                End If
            Next
            Dim strError As String = "Check log file for details."

            Dim sForm, sPoly As String, sLine As String, Param5 As String, sScript As String
            sForm = "DeleteMultipleFields"
            sPoly = """" & UsedInGP.ET_GetDatasetPath(pInputFC) & """"
            Param5 = """" & sOutputFC & """"
            sLine = """" & UsedInGP.stringListFromList(fields) & """"
            ' Produces a space-separated string: DeleteMultipleFields "input path" "output path"
            ' "joined field list", with the list joined by UsedInGP.stringListFromList.
            sScript = sForm & " " & sPoly & " " & Param5 & " " & sLine
            Dim success As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sScript)
            ' A False result from the runner is the only failure signal apart from exceptions, and
            ' it becomes an error message.
            If success = False Then message.AddError(2, "Error occured in " & sForm & strError)

        Catch
            ' Any exception in Execute is added to message with its description and is not
            ' rethrown.
            message.AddError(2, "Clean Pseudo Nodes error: " & Err.Description)

        End Try

    End Sub



#End Region

End Class
