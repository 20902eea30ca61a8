' Merges several feature layers into one new feature class: a base layer, a table of merge layers,
' and an output. ParameterInfo fixes these three parameters in that order, and Validate and
' Execute both read them by index 0, 1 and 2. Validate checks each merge layer's shape type
' against the base and gives the output a schema: the base fields converted for the target
' workspace, plus ET_ID and ET_Source. Execute resolves the dataset paths and applies the
' overwrite setting, then builds one command line for LORBEVAN_RunVELVONO.LORBEVAN_RunFunction to
' run. The two methods share pArray and pGPValue as class fields.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Public Class LORBEVANMergeMulti
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch holder for the unpacked value of the parameter being handled. It is overwritten on
    ''' every loop step in Validate and for every parameter in Execute, so it carries nothing
    ''' between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions. Validate fills it from ParameterInfo the first time it
    ''' finds it empty. Execute then replaces it with the runtime values it receives.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As IGPUtilities = New GPUtilities

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter discards its value, so only ETCommon.ET_AllowBackground decides whether
            ' the tool may run in the background.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal CanRun As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Merge Multi"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get

            Dim iOrder As Integer = 53
            ' The order value is handed to LORBEVANUtils.CreateFunctionNames, which builds the
            ' name object returned for this tool.
            Return LORBEVANUtils.CreateFunctionNames(iOrder)

        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 2012
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked for in the directory of the running application, not in a
            ' fixed location.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANMergeMulti.xml"
        End Get
    End Property


    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANMergeMulti"

        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog is supplied for the tool.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No licence check is made; the tool always reports itself as licensed.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pParamArray As IArray
            Try
                Dim pUid As IUID = New UIDClass
                ' This UID becomes the ControlCLSID of the merge-table parameter below, which
                ' selects the control used to edit that table.
                pUid.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                pParamArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pInputParam As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pInputParam
                    .DataType = New GPFeatureLayerType
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Base Dataset"
                    .Enabled = True
                    .Name = "base_dataset"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamArray.Add(pInputParam)

                ' The value table type has a single feature-layer column, named "Input" and 100
                ' wide. That is why Validate and Execute read only column 0 of each row.
                Dim pMulValueTableType As IGPValueTableType = New GPValueTableType
                Dim ipType As IGPDataType = New GPFeatureLayerType
                pMulValueTableType.AddDataType(ipType, "Input", 100, Nothing)
                pInputParam = New GPParameter
                With pInputParam
                    .DataType = pMulValueTableType
                    Dim pMulGPValueTable As IGPValueTable = New ESRI.ArcGIS.Geoprocessing.GPValueTable
                    ' The empty table value also needs the column type, or it could not hold rows
                    ' of the type declared above.
                    pMulGPValueTable.AddDataType(ipType)
                    .Value = pMulGPValueTable
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Merge dataset"
                    .Enabled = True
                    .Name = "merge_dataset"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .ControlCLSID = pUid
                End With

                pParamArray.Add(pInputParam)


                pInputParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pInputParam
                    ' The output is declared as a DE feature class and not just a path, so
                    ' Validate can attach a shape type and fields to it before the tool runs.
                    .DataType = New DEFeatureClassType
                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Enabled = True
                    .Name = "out_feature_class"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With

                pParamArray.Add(pInputParam)


                Return pParamArray
            Catch
                ' If any step fails, no parameter array is returned. Validate then fails on pArray
                ' and reports through its own catch.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages _
                Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim i As Integer
        Dim pMsgs As IGPMessages = New GPMessages
        Dim sShapeType As String = String.Empty
        Dim mShapeType As String = String.Empty
        Dim pBaseFC As IFeatureClass = Nothing
        Dim pMergeFC As IFeatureClass = Nothing
        Try
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If

            ' InternalValidate returns one message per parameter, in parameter order. The loop
            ' below overwrites these by index i through ReplaceError.
            pMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim pMsg As IGPMessage
            Dim pParam As IGPParameter
            Dim pInputParam As IGPParameter
            Dim pQueryFilter As IQueryFilter

            ' The loop assumes paramvalues lines up with pArray index by index. The base (i = 0)
            ' is handled before the merge table (i = 1), so sShapeType is already set when the
            ' comparison runs.
            For i = 0 To pArray.Count - 1
                pParam = CType(pArray.Element(i), IGPParameter)
                pInputParam = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pInputParam)
                pMsg = pMsgs.GetMessage(i)
                If Not pGPValue.IsEmpty() Then
                    If i = 0 Then 'Input base dataset
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sDatasetName As String
                            sDatasetName = pGPValue.GetAsText()
                            If sDatasetName.Contains("%") Then
                                sDatasetName = ET_Utils.ET_DecodeVars(sDatasetName)
                            End If
                            pQueryFilter = Nothing
                            ' DecodeFeatureLayer fills pBaseFC through its reference argument. The
                            ' returned query filter is not used.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pBaseFC, pQueryFilter)
                            sShapeType = ETCommon.ET_GetShapeType(pBaseFC)
                        End If

                    ElseIf i = 1 Then ''Input merge dataset
                        Dim ipValueTable As IGPValueTable
                        ipValueTable = pGPValue
                        Dim pValue As IGPValue
                        Dim sDatasetName As String
                        Dim pOutputMulFeature(ipValueTable.RecordCount) As IFeatureClass
                        For j As Integer = 0 To ipValueTable.RecordCount - 1
                            ' Column 0 is the table's only column, holding the layer of row j.
                            pValue = ipValueTable.GetValue(j, 0)
                            sDatasetName = pValue.GetAsText()
                            If sDatasetName.Contains("%") Then
                                sDatasetName = ET_Utils.ET_DecodeVars(sDatasetName)
                            End If
                            If Not pValue.IsEmpty() Then
                                If pGPUtilities.Exists(pValue) Then
                                    pQueryFilter = Nothing
                                    pGPUtilities.DecodeFeatureLayer(pValue, pMergeFC, pQueryFilter)
                                    mShapeType = ETCommon.ET_GetShapeType(pMergeFC)
                                    If mShapeType <> sShapeType Then 'Check same shape type
                                        ' Every mismatch overwrites the same message, at index 1.
                                        ' With a polygon base and a polyline row followed by a
                                        ' point row, only the point layer is named in the final
                                        ' error.
                                        pMsgs.ReplaceError(i, 2, pValue.GetAsText & "  different Shape Type from the base dataset")
                                    End If
                                End If
                            End If
                        Next

                    ElseIf i = 2 Then 'CheckField name in Out_feature_class
                        Dim fcOutName As String, fcOutPath As String, fType As String
                        Dim DeInputFeature As IDETable
                        Dim pFieldEdit As IFieldEdit
                        Dim pFldsEd2 As IFieldsEdit
                        Dim pFldsEd As IFieldsEdit
                        Dim pFields As IFields
                        Dim bContains As Long
                        fcOutName = pGPValue.GetAsText()
                        If fcOutName.Contains("%") Then
                            fcOutName = ET_Utils.ET_DecodeVars(fcOutName)
                        End If
                        ' The detail type decides which field conversion applies below. An empty
                        ' result skips the schema step, leaving the output without fields.
                        fType = UsedInGP.ET_DatasourceTypeDetail(fcOutName)
                        If fType <> String.Empty Then
                            ' The output schema is built from the base dataset at index 0, not
                            ' from the merge layers.
                            Dim pMergeParam As IGPParameter = paramvalues.Element(0)
                            Dim pMergePValue As IGPValue = pGPUtilities.UnpackGPValue(pMergeParam)
                            DeInputFeature = pGPUtilities.DecodeDETable(pMergePValue)
                            ' Exit For ends the whole parameter loop. Because this is the last
                            ' parameter, nothing else is skipped, and the output keeps its
                            ' unmodified value.
                            If DeInputFeature Is Nothing Then Exit For
                            Dim pDeFeature As IDEFeatureClass
                            pDeFeature = DeInputFeature

                            pFldsEd = CType(DeInputFeature.Fields, IFieldsEdit)

                            'create a copy from the current fields
                            Dim pClone As IClone = CType(pFldsEd, IClone)
                            ' The fields are cloned so that the conversions and additions below do
                            ' not change the base dataset's own field collection.
                            pFldsEd2 = CType(pClone.Clone, IFieldsEdit)

                            'Check Output field length
                            Dim ipOutField As IFields = Nothing
                            If fType = "Shapefile" Then
                                ' Shapefile output takes the fields as converted by
                                ' ET_ConvertToDbfFields2, with no extra argument.
                                ipOutField = UsedInGP.ET_ConvertToDbfFields2(CType(pFldsEd2, IFields), Nothing)
                            ElseIf fType = "PGDB" Or fType = "FGDB" Then
                                Dim bExist As Boolean
                                bExist = True
                                ' The name is rejected only when the check itself returns True and
                                ' sets bExist to False. Any other result goes on to field
                                ' conversion.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(fcOutName, bExist) Then
                                    If bExist = False Then
                                        pMsgs.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                ipOutField = UsedInGP.ET_ConvertToPGDBFields2(CType(pFldsEd2, IFields))
                            Else
                                ' Any workspace type other than Shapefile, PGDB or FGDB gets an
                                ' error on the output parameter, and no schema is built.
                                pMsgs.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' If a conversion returns Nothing, the unconverted clone is kept as
                            ' the output schema.
                            If Not ipOutField Is Nothing Then
                                pFldsEd2 = CType(ipOutField, IFieldsEdit)
                            End If
                            'insert fieldname ET_ID and ET_Source
                            bContains = pFldsEd2.FindField("ET_ID")
                            If bContains = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name_2 = "ET_ID"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeInteger
                                pFldsEd2.AddField(pFieldEdit)
                            End If
                            bContains = pFldsEd2.FindField("ET_Source")
                            If bContains = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name_2 = "ET_Source"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeString
                                pFldsEd2.AddField(pFieldEdit)
                            End If
                            Dim toClone As IClone
                            toClone = pGPValue
                            ' The output value is cloned, and the clone receives the shape type
                            ' and fields, so the value handed back is a new object.
                            Dim pMValue As IGPValue = toClone.Clone

                            Dim pMergeDEFeature As IDEFeatureClass = pMValue
                            ' The output takes the base dataset's shape type, in line with the
                            ' rule that every merge layer must match the base.
                            pMergeDEFeature.ShapeType = pDeFeature.ShapeType
                            DeInputFeature = pMergeDEFeature
                            DeInputFeature.Fields = pFldsEd2
                            pMValue = CType(DeInputFeature, IGPValue)
                            ' Packing the value back into the output parameter lets later steps
                            ' see the output's shape type and fields before anything has run.
                            pGPUtilities.PackGPValue(pMValue, pInputParam)
                        End If

                    End If
                End If
            Next


        Catch
            ' Any exception becomes one general error, not tied to a parameter index, and the
            ' messages gathered so far are still returned.
            pMsgs.AddError(2, "EH " & Err.Description & " Validate")
        End Try

        Return pMsgs
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
            ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
            ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pBase_Features As IFeatureClass = Nothing
        Dim pMerge_Features As IFeatureClass = Nothing
        Try
            ' From here on the shared pArray holds the runtime values, not the definitions that
            ' Validate cached.
            pArray = paramvalues
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            Dim pQueryFilter As IQueryFilter
            ' A parameter can hold a variable instead of a direct value; unpacking it gives the
            ' underlying layer.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pBase_Features, pQueryFilter)

            pParam = pArray.Element(1)
            'Get parameter value
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pValueTable As IGPValueTable
            pValueTable = pGPValue
            Dim sDatasetPath As String
            Dim ipMValue As IGPValue
            Dim sInput As String = ""
            ' The merge paths are joined with a semicolon after each one. For layers m1 and m2
            ' this gives "m1;m2;", trailing semicolon included. Empty rows and rows whose dataset
            ' does not exist are dropped without a message.
            For i As Integer = 0 To pValueTable.RecordCount - 1
                ipMValue = pValueTable.GetValue(i, 0)
                If Not ipMValue.IsEmpty() Then
                    If pGPUtilities.Exists(ipMValue) Then
                        pQueryFilter = Nothing
                        pGPUtilities.DecodeFeatureLayer(ipMValue, pMerge_Features, pQueryFilter)
                        sDatasetPath = UsedInGP.ET_GetDatasetPath(pMerge_Features)
                        sInput = sInput & sDatasetPath & ";"
                    End If
                End If
            Next
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sOutname As String = pGPValue.GetAsText
            'Delete output if it is already exists and environment setting is true.
            Dim pGPprocessor As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when the environment allows overwriting.
            ' Otherwise the tool stops with an error before building any command.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPprocessor.OverwriteOutput = True Then
                    message.AddWarning(sOutname & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutname & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    ' Returning here means the external command is never run.
                    Return
                End If
            End If

            Dim sInfo As String = "Check log file for details."
            Dim ToolPath As String = "MergeMulti"
            Dim sBase As String = """" & UsedInGP.ET_GetDatasetPath(pBase_Features) & """"
            Dim sMerge As String = """" & sInput & """"
            Dim sOut As String = """" & sOutname & """"
            ' The three arguments are each wrapped in double quotes so paths with spaces stay
            ' single arguments. Base "base", merge list "m1;m2;" and output "out" give: MergeMulti
            ' "base" "m1;m2;" "out".
            Dim sCMD As String = (ToolPath & " " & sBase & " " & sMerge & " " & sOut)
            ' The actual merge is done by the command runner. Only a False result is reported;
            ' nothing else from the run is passed back into the messages.
            If LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCMD) = False Then
                message.AddError(2, "Error occured in " & ToolPath & sInfo)
            End If
        Catch
            ' Any exception in parameter decoding, path building or the run is reported as a
            ' single error carrying the exception text.
            message.AddError(2, "Merge Multi error: " & Err.Description)
        End Try
    End Sub

End Class
