Imports System.Collections.Generic
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ZENDADEX.ETCommon

Public Class LORBEVANSortShapes
    Implements IGPFunction
    Implements IGPToolBackground
    ''' <summary>
    ''' Scratch slot shared by Validate and Execute. Each of them overwrites it with the value it
    ''' has just unpacked or read, so it carries no state from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions that Validate builds from ParameterInfo the first time it
    ''' runs. Execute replaces it with the run-time parameter values, so a Validate call after an
    ''' Execute iterates over those values instead.
    ''' </summary>
    Private pArray As IArray

    ''' <summary>
    ''' One helper instance serves both methods. They use it to validate, unpack and pack values,
    ''' check whether data exists, delete it and decode datasets.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilitiesClass()

    ''' <summary>
    ''' The getter defers to ET_AllowBackground each time it is read. The setter ignores the
    ''' assigned value, so callers cannot change this setting.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Sort Shapes"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName As IName Implements IGPFunction.FullName
        Get
            ' The function name object comes from LORBEVANUtils.CreateFunctionNames, selected by
            ' the index passed here.
            Return CType(LORBEVANUtils.CreateFunctionNames(49), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            Return 1120
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is found in the directory of the running application, not in the
            ' current working directory.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANSortShapes.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANSortShapes"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself as licensed in every case, without checking anything.
        Return True
    End Function

    ''' <summary>
    ''' Builds the three parameters in a fixed order: input layer at 0, output feature class at 1
    ''' and sort table at 2. Validate and Execute read them only by these positions, so reordering
    ''' the array breaks both methods. Any exception while building makes the property return
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pUID As UID = New UIDClass
            Try
                ' This UID is not used by the first two parameters. It is assigned later as
                ' ControlCLSID of the sort-fields parameter.
                pUID.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                Dim pParamArray As IArray = New ArrayClass
                ' A single variable is reused for all three parameters. A fresh GPParameterClass
                ' is created before each one is filled, because the array keeps a reference to
                ' every object added to it.
                Dim pParam As IGPParameterEdit = New GPParameterClass

                'Input Dataset
                pParam.DataType = New GPFeatureLayerType
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                ' The sort-fields parameter names this string in AddDependency, so the two must be
                ' changed together.
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                'out_feature_class
                pParam = New GPParameterClass
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                'Sort Field
                pParam = New GPParameterClass

                ' The same UID is passed for both value-table columns when their data types are
                ' added.
                Dim pSortUid As UID = New UIDClass()
                pSortUid.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                Dim pOrderCVD As IGPCodedValueDomain = New GPCodedValueDomain
                pOrderCVD.AddStringCode("Ascending", "Ascending")
                pOrderCVD.AddStringCode("Descending", "Descending")

                ' Only fields of these six types are offered in the Field column. Fields of other
                ' types, such as geometry or blob, never appear as choices.
                Dim pGPFldDomain As IGPFieldDomain = New GPFieldDomain
                pGPFldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pGPFldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pGPFldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pGPFldDomain.AddType(esriFieldType.esriFieldTypeString)
                pGPFldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pGPFldDomain.AddType(esriFieldType.esriFieldTypeDate)

                ' The composite domain joins the field-type filter with the Ascending/Descending
                ' code list, and the pair becomes the sort parameter's domain.
                Dim pCompDomain As IGPCompositeDomain = New GPCompositeDomain
                pCompDomain.AddDomain(pGPFldDomain)
                pCompDomain.AddDomain(pOrderCVD)

                Dim pFieldValueTableType As IGPValueTableType = New GPValueTableType
                Dim pFieldType As IGPDataType = New FieldType
                ' The value table has two columns in a fixed order: Field, then Sort Method.
                ' Validate and Execute read them as column 0 and column 1 of each record.
                pFieldValueTableType.AddDataType(pFieldType, "Field", 10, pSortUid)
                Dim pStringType As IGPDataType = New GPStringType
                pFieldValueTableType.AddDataType(pStringType, "Sort Method", 10, pSortUid)

                pParam.DataType = pFieldValueTableType

                ' The default value is an empty table whose column types match the declared
                ' value-table type.
                Dim pVTable As IGPValueTable = New GPValueTable
                pVTable.AddDataType(pFieldType)
                pVTable.AddDataType(pStringType)
                pParam.Value = pVTable

                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Sort Fields"
                pParam.Enabled = True
                ' Because of this dependency, the field choices come from whatever dataset is
                ' currently set as input_dataset.
                pParam.AddDependency("input_dataset")
                pParam.Name = "sort_fields"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParam.ControlCLSID = pUID
                pParam.Domain = pCompDomain
                pParamArray.Add(pParam)

                Return pParamArray

            Catch
                ' A failure anywhere while building the parameters yields Nothing instead of a
                ' partial array.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pGPMsgs As ESRI.ArcGIS.Geodatabase.IGPMessages = New GPMessagesClass
        Try
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            ' InternalValidate returns one message per parameter, in the same order as the
            ' parameters. The loop relies on this when it calls GetMessage(i) and ReplaceError(i,
            ' …).
            pGPMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim i As Integer
            Dim pParam, pEnvParam As IGPParameter
            Dim pMsg As IGPMessage
            ' Parameter i is paired with paramvalues.Element(i), so the values must arrive in the
            ' same order as the definitions.
            For i = 0 To pArray.Count - 1
                pParam = pArray.Element(i)
                pEnvParam = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pEnvParam)
                pMsg = pGPMsgs.GetMessage(i)

                ' Empty parameters are skipped, so the sort table is cleaned only once it holds a
                ' value.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sGen As String = pGPValue.GetAsText

                            If sGen.Contains("%") Then sGen = ET_DecodeVars(sGen)
                        End If
                    ElseIf i = 1 Then
                        Dim sOut As String = pGPValue.GetAsText
                        If sOut.Contains("%") Then sOut = ET_DecodeVars(sOut)
                        Dim sOutType As String = ET_DatasourceTypeDetail(sOut)
                    ElseIf i = 2 Then
                        Dim pParamTemp, pOutputParam As IGPParameter
                        pParamTemp = paramvalues.Element(0)
                        pOutputParam = paramvalues.Element(1)

                        Dim pGPValue1 As IGPValue = pGPUtilities.UnpackGPValue(pParamTemp)
                        Dim pGPValue2 As IGPValue = pGPUtilities.UnpackGPValue(pOutputParam)

                        Dim sOut As String = pGPValue2.GetAsText
                        If sOut.Contains("%") Then sOut = ET_DecodeVars(sOut)
                        Dim sOutType As String = ET_DatasourceTypeDetail(sOut)

                        Dim pFclass As IDETable
                        pFclass = pGPUtilities.DecodeDETable(pGPValue1)
                        ' When the input cannot be decoded as a table, the loop ends and the
                        ' messages gathered so far are returned.
                        If pFclass Is Nothing Then Exit For

                        Dim pDET As IDEFeatureClass = pFclass
                        Dim pFieldsEdit As IFieldsEdit = pFclass.Fields

                        ' The input's field set is cloned so that converting it and assigning it
                        ' to the output never alters the input's own fields.
                        Dim tmp1 As ESRI.ArcGIS.esriSystem.IClone = CType(pFieldsEdit, ESRI.ArcGIS.esriSystem.IClone)
                        Dim pTFields As IFieldsEdit = tmp1.Clone

                        Dim pValueTableParam As IGPValueTable
                        ' Both variables refer to the object unpacked into pGPValue. SetValue and
                        ' RemoveRecord below therefore edit that sort-table value directly.
                        Dim pValueTable As IGPValueTable = pGPValue

                        pValueTableParam = pValueTable

                        Dim pGPValueSortOrder As IGPValue
                        Dim sSortOrder As String = String.Empty

                        Dim sFieldName As String
                        Dim pDict As New Dictionary(Of String, String)

                        ' The index advances only when no row was removed, because RemoveRecord
                        ' shifts the later rows up. Trace with rows A, Q (not in input), A, B: A
                        ' is kept and the index moves to 1. Q is removed, so the index stays at 1,
                        ' and the duplicate A that moves up is removed too. B is then kept, the
                        ' index reaches 2, and RecordCount is 2, so the loop ends.
                        Dim index As Integer = 0
                        Do While index < pValueTableParam.RecordCount
                            Dim bRemoved As Boolean = False
                            Dim pValue = pValueTableParam.GetValue(index, 0)
                            ' Rows with an empty field cell are left in place and are not checked.
                            If Not pValue.IsEmpty Then
                                sFieldName = pValue.GetAsText
                                Dim pFieldIndex As Integer = pTFields.FindField(sFieldName)

                                If Not pFieldIndex = -1 Then
                                    pGPValueSortOrder = pValueTableParam.GetValue(index, 1)
                                    ' A blank sort method defaults to Ascending, and the
                                    ' parameter's message is cleared.
                                    If pGPValueSortOrder.IsEmpty Then
                                        Dim pGPString As IGPString = New GPStringClass
                                        pGPString.Value = "Ascending"
                                        pValueTableParam.SetValue(index, 1, pGPString)
                                        pGPMsgs.ReplaceMessage(i, "")
                                    End If
                                    ' The first row for a field wins. Any later row naming the
                                    ' same field is removed, whatever sort method it carries.
                                    If pDict.ContainsKey(sFieldName) Then
                                        pValueTableParam.RemoveRecord(index)
                                        bRemoved = True
                                    Else
                                        pDict.Add(sFieldName, sSortOrder)
                                    End If
                                Else
                                    ' A row naming a field that the input does not have is
                                    ' dropped.
                                    pValueTableParam.RemoveRecord(index)
                                    bRemoved = True
                                End If
                            End If
                            If Not bRemoved Then index += 1
                        Loop

                        Dim pNewFields As IFields = Nothing

                        ' The output type picks the field conversion. A Shapefile output gets
                        ' DBF-style fields, and PGDB or FGDB outputs get geodatabase fields. An
                        ' empty output path keeps the cloned fields unchanged, and any other type
                        ' raises an error.
                        If sOutType = "Shapefile" Then
                            Dim pTFields1 As IFields = CType(pTFields, IFields)
                            pNewFields = ET_ConvertToDbfFields2(pTFields1, Nothing)
                        ElseIf sOutType = "PGDB" Or sOutType = "FGDB" Then
                            Dim bWarn As Boolean = True
                            ' An error stops validation only when the feature class is reported to
                            ' exist and bWarn is False after the call.
                            If ET_DoesPGDBFeatureClassExist(sOut, bWarn) = True Then
                                If bWarn = False Then
                                    pGPMsgs.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                    Exit For
                                End If
                            End If
                            Dim pTFields1 As IFields = CType(pTFields, IFields)
                            pNewFields = ET_ConvertToPGDBFields2(pTFields1)
                        ElseIf Not String.IsNullOrEmpty(sOut) Then
                            pGPMsgs.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                            Exit For
                        End If

                        ' The cloned fields are replaced only when a conversion actually returned
                        ' a field set.
                        If Not pNewFields Is Nothing Then
                            pTFields = CType(pNewFields, IFieldsEdit)
                        End If

                        ' The output value is cloned, given the input's shape type and the derived
                        ' fields, then packed back into the output parameter. This lets the
                        ' output's schema be seen before the tool runs.
                        tmp1 = CType(pGPValue2, ESRI.ArcGIS.esriSystem.IClone)
                        Dim pGPValueClone As IGPValue = tmp1.Clone
                        Dim pGPFeatureClass As IDEFeatureClass = pGPValueClone

                        pGPFeatureClass.ShapeType = pDET.ShapeType

                        pFclass = pGPFeatureClass
                        pFclass.Fields = pTFields
                        pGPValue2 = pFclass

                        'Need to update pvalue
                        pGPUtilities.PackGPValue(pGPValue2, pOutputParam)
                    End If
                End If
            Next
            Return pGPMsgs
        Catch ex As Exception
            ' Any exception is reported as an error message carrying Err.Description, and the
            ' messages collected so far are still returned.
            pGPMsgs.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMsgs
        End Try
    End Function

    ''' <summary>
    ''' Execute reads the three parameters by position and applies the overwrite setting to an
    ''' existing output. It then collects the field-to-order pairs and passes them as one quoted
    ''' command line to LORBEVAN_RunFunction.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pInputFC As IFeatureClass = Nothing
        Try
            pArray = paramvalues
            Dim pParam As IGPParameter

            pParam = pArray.Element(0)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pQueryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer fills pInputFC. Its dataset path is later quoted into the command
            ' line.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, pQueryFilter)

            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim sOutput As String = pGPValue.GetAsText
            Dim pGPSettings As IGeoProcessorSettings = envMgr

            ' An existing output is deleted, with a warning, only when overwriting is enabled.
            ' Otherwise the tool stops with an error before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput Then
                    message.AddWarning(sOutput & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutput & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            'Create a list
            Dim pDict As New Dictionary(Of String, String)

            Dim pValueTable As IGPValueTable = pGPValue

            ' Rows with an empty field or an empty sort method are skipped, and only the first
            ' order given for each field is kept.
            For i As Integer = 0 To pValueTable.RecordCount - 1
                Dim pValue = pValueTable.GetValue(i, 0)
                If Not pValue.IsEmpty Then
                    Dim sFieldName As String = pValue.GetAsText

                    Dim pValue1 = pValueTable.GetValue(i, 1)
                    If Not pValue1.IsEmpty Then
                        Dim sSortOrder As String = pValue1.GetAsText
                        If Not pDict.ContainsKey(sFieldName) Then
                            pDict.Add(sFieldName, sSortOrder)
                        End If
                    End If
                End If

            Next

            Dim comment As String = "Check log file for details."
            Dim modul As String = "SortShapes"
            ' Each argument is wrapped in double quotes so that a path containing spaces stays a
            ' single token. For example, the line becomes SortShapes "in path" "out path" "field
            ' list", using whatever text stringListFromDic builds.
            Dim sInputFC As String = """" & ET_GetDatasetPath(pInputFC) & """"
            Dim sOutputFC As String = """" & sOutput & """"
            Dim string3 As String = """" & stringListFromDic(pDict) & """"

            Dim desc As String = modul & " " & sInputFC & " " & sOutputFC & " " & string3
            Dim bResult As Boolean = LORBEVAN_RunFunction(desc)

            ' A false result from LORBEVAN_RunFunction is reported as a tool error, and the log file
            ' holds the details.
            If Not bResult Then
                message.AddError(2, "Error occured in " & modul & comment)
                Exit Sub
            End If

        Catch
            ' Any exception during the run becomes a tool error that carries Err.Description.
            message.AddError(2, "Sort Shapes error: " & Err.Description)
        End Try
    End Sub

End Class
