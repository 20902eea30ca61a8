' Wraps an external polyline-cleaning routine as an ArcGIS geoprocessing tool. It declares four
' parameters: an input polyline layer, an output feature class, a fuzzy tolerance and an optional
' duplicates feature class. Validate runs while the user fills in the dialog. It proposes a
' tolerance computed from the input, and it builds the schema of both outputs from the input's
' fields so that later tools in a model can see them. Execute re-reads the same four parameters by
' index and handles existing outputs according to the overwrite setting. It then passes a quoted
' command string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction and reports an error if that call
' returns False.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms

Public Class LORBEVANCleanPolyline
    Implements IGPFunction
    Implements IGPToolBackground

#Region "Class Variables"

    ''' <summary>
    ''' Scratch value shared by Validate and Execute; each step reassigns it to the parameter it is
    ''' currently reading, so it carries nothing between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter list used by Validate; built lazily from ParameterInfo on first validation and
    ''' replaced by the runtime values when Execute starts.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance reused for unpacking, packing, existence checks and decoding of
    ''' parameter values.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities
#End Region

#Region "ESRI Generated Properties"

    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The setter discards its value, so the reported flag always comes from
            ' ETCommon.ET_AllowBackground.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Clean Polylines"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(1)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1015
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANCleanPolylines.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANCleanPolyline"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            ' The parameters are added in a fixed order (input 0, output 1, tolerance 2,
            ' duplicates 3); Validate and Execute address them only by these indices, so
            ' reordering here breaks both.
            Try
                Dim pParamArray As IArray
                pParamArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pGpParameterE As IGPParameterEdit = New GPParameter

                Dim pGpFeatureLayerType As IGPDataType = New GPFeatureLayerType

                Dim pGPFCDomain As IGPFeatureClassDomain
                pGPFCDomain = New GPFeatureClassDomain
                ' The domain accepts only polyline feature classes, so the dialog rejects point or
                ' polygon layers for the input.
                pGPFCDomain.AddType(esriGeometryType.esriGeometryPolyline)
                Dim pGPFCValue As IGPValue
                pGPFCValue = New GPFeatureLayer

                ' Param 0
                pGpParameterE.DataType = pGpFeatureLayerType
                pGpParameterE.Domain = pGPFCDomain
                pGpParameterE.Value = pGPFCValue
                pGpParameterE.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGpParameterE.DisplayName = "Input Dataset"
                pGpParameterE.Name = "input_dataset"
                pGpParameterE.Enabled = True
                pGpParameterE.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pGpParameterE)

                ' Param 1
                pGpParameterE = New GPParameter
                pGpParameterE.DataType = New DEFeatureClassType
                pGpParameterE.Value = New DEFeatureClass
                pGpParameterE.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGpParameterE.DisplayName = "Output Feature Class"
                pGpParameterE.Name = "out_feature_class"
                pGpParameterE.Enabled = True
                pGpParameterE.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pGpParameterE)

                ' Param 2
                pGpParameterE = New GPParameter
                pGpParameterE.DataType = New GPDoubleType
                pGpParameterE.Value = New GPDouble
                pGpParameterE.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGpParameterE.DisplayName = "Fuzzy Tolerance"
                pGpParameterE.Enabled = True
                pGpParameterE.Name = "fuzzy_tolerance"
                pGpParameterE.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pGpParameterE)

                ' Param 3
                pGpParameterE = New GPParameter
                pGpParameterE.DataType = New DEFeatureClassType
                pGpParameterE.Value = New DEFeatureClass
                pGpParameterE.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGpParameterE.DisplayName = "Duplicates Feature Class"
                pGpParameterE.Enabled = True
                pGpParameterE.Name = "duplicates_feature_class"
                ' Only the duplicates output is optional; the other three must be filled before
                ' the tool can run.
                pGpParameterE.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pGpParameterE)

                Return pParamArray
            Catch ex As Exception
                ' Any failure while building the list yields Nothing instead of a partial array.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Dim messages As IGPMessages = New GPMessages
        Try

            Dim pGPParam As IGPParameter
            Dim pEditParam As IGPParameter
            Dim pMessage As IGPMessage
            Dim sInputDatasource As String
            Dim pInputFeatureClass As IFeatureClass = Nothing
            Dim dResultTol As Double

            ' ParameterInfo builds fresh objects on each call, so the list is cached here and
            ' reused on later validations.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo

            ' InternalValidate produces one message per parameter in the same order as pArray,
            ' which is why GetMessage and ReplaceError/ReplaceWarning below are indexed by i.
            messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Branches run in index order, and that order matters: dResultTol is set only in the i
            ' = 0 branch and read in the i = 2 branch. If the input is empty, dResultTol stays 0
            ' and the range checks for the tolerance are skipped.
            For i As Integer = 0 To pArray.Count - 1 Step 1
                pGPParam = pArray.Element(i)
                pEditParam = paramvalues.Element(i)

                pGPValue = pGPUtilities.UnpackGPValue(pEditParam)
                pMessage = messages.GetMessage(i)
                If Not pGPValue.IsEmpty Then
                    ' =======================================================================================================
                    If i = 0 Then ' check the feature layer
                        If pGPUtilities.Exists(pGPValue) Then

                            sInputDatasource = pGPValue.GetAsText
                            ' Text containing "%" holds variables, which ET_Utils.ET_DecodeVars
                            ' expands before the path is used.
                            If sInputDatasource.Contains("%") Then
                                sInputDatasource = ET_Utils.ET_DecodeVars(sInputDatasource)
                            End If

                            ' DecodeFeatureLayer fills pInputFeatureClass through its by-reference
                            ' argument; the proposed tolerance is computed from that class.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, Nothing)
                            dResultTol = ETCommon.ET_CalcFuzzyToleranceFC2(pInputFeatureClass)

                            Dim gpParam As IGPParameter = paramvalues.Element(2)

                            ' The computed tolerance is written only while the user has not edited
                            ' the tolerance field, so a typed value is never overwritten.
                            If Not gpParam.Altered Then
                                ' Declared locally, so the class-level pGPValue still holds the
                                ' input value for the rest of this iteration.
                                Dim pGPValue As IGPValue
                                pGPValue = pGPUtilities.UnpackGPValue(gpParam)
                                ' Formatted with ten decimals, e.g. 0.0005 becomes "0.0005000000",
                                ' so that small tolerances are not shown in exponent form.
                                pGPValue.SetAsText(dResultTol.ToString("F10"))
                                pGPUtilities.PackGPValue(pGPValue, gpParam)
                                ' Validation is run again so the returned messages reflect the
                                ' newly filled tolerance.
                                messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

                            End If
                        End If
                        ' =======================================================================================================
                    ElseIf i = 1 Then ' check the output feature class existence
                        Dim sOutputDatasource As String
                        Dim sWorkspaceDesc As String
                        sOutputDatasource = pGPValue.GetAsText
                        If sOutputDatasource.Contains("%") Then
                            sOutputDatasource = ET_Utils.ET_DecodeVars(sOutputDatasource)
                        End If
                        ' ET_DatasourceTypeDetail classifies the output location; an empty result
                        ' means it could not be classified, and the schema step is skipped.
                        sWorkspaceDesc = UsedInGP.ET_DatasourceTypeDetail(sOutputDatasource)
                        If sWorkspaceDesc <> String.Empty Then
                            'We need the input feature class
                            Dim dePolyline As IDETable
                            Dim pGPPolyline As IGPParameter
                            Dim pGPPolylineValue As IGPValue
                            pGPPolyline = paramvalues.Element(0)
                            pGPPolylineValue = pGPUtilities.UnpackGPValue(pGPPolyline)
                            dePolyline = pGPUtilities.DecodeDETable(pGPPolylineValue)

                            ' If the input cannot be decoded as a table, the loop stops, and the
                            ' remaining parameters keep only the messages from InternalValidate.
                            If dePolyline Is Nothing Then
                                Exit For
                            End If

                            Dim dePolyFC As IDEFeatureClass
                            ' The input is also viewed as a feature class so that its shape type
                            ' can be copied to the output below.
                            dePolyFC = dePolyline

                            ' get the Input feature class fields
                            Dim iPolylineFields As IFieldsEdit
                            iPolylineFields = dePolyline.Fields

                            Dim pClone As IClone
                            ' The input's fields are cloned so that converting them for the output
                            ' workspace does not modify the input's own field collection.
                            pClone = iPolylineFields
                            Dim iFieldsClone As IFieldsEdit
                            iFieldsClone = pClone.Clone

                            Dim pConvertedFields As IFields = Nothing
                            ' Field definitions are converted to what the target format supports:
                            ' DBF rules for shapefiles and geodatabase rules for personal or file
                            ' geodatabases.
                            If sWorkspaceDesc = "Shapefile" Then
                                ' Shp
                                pConvertedFields = UsedInGP.ET_ConvertToDbfFields2(iFieldsClone, Nothing)
                            ElseIf sWorkspaceDesc = "PGDB" Or sWorkspaceDesc = "FGDB" Then

                                ' PGDB
                                Dim bIsOK As Boolean = True
                                ' ET_DoesPGDBFeatureClassExist reports through bIsOK by reference;
                                ' an error is raised only when it returns True and bIsOK comes
                                ' back False.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sOutputDatasource, bIsOK) Then
                                    If Not bIsOK Then
                                        messages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pConvertedFields = UsedInGP.ET_ConvertToPGDBFields2(iFieldsClone)
                            Else
                                ' Unsuported workspace type
                                messages.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                ' Any other workspace type is rejected, and validation stops at
                                ' this parameter.
                                Exit For
                            End If

                            ' If the conversion returns Nothing, the unconverted clone of the
                            ' input fields is kept.
                            If Not (pConvertedFields Is Nothing) Then
                                iFieldsClone = pConvertedFields
                            End If

                            ' The output value is cloned, so the shape type and fields are set on
                            ' a copy before it is packed back into the parameter.
                            pClone = pGPValue
                            Dim pOutPolylineValue As IGPValue
                            pOutPolylineValue = pClone.Clone

                            Dim deOutPolyFC As IDEFeatureClass
                            deOutPolyFC = pOutPolylineValue
                            deOutPolyFC.ShapeType = dePolyFC.ShapeType

                            Dim deOutPolyline As IDETable
                            deOutPolyline = deOutPolyFC
                            deOutPolyline.Fields = iFieldsClone

                            pOutPolylineValue = deOutPolyline

                            ' Packing the edited copy into the parameter lets the dialog and model
                            ' builder see the output schema before the tool runs.
                            pGPUtilities.PackGPValue(pOutPolylineValue, pEditParam)
                        End If
                        ' =======================================================================================================
                    ElseIf i = 2 Then ' check the Fuzzy tolerance
                        ' Checks run in order and only the first match is reported. With a
                        ' computed tolerance of 0.001: 150 exceeds 100 (×100000) and gives "far
                        ' too big"; 5 exceeds 1 (×1000) and gives "too big"; 0.000005 is below
                        ' 0.00001 (÷100) and gives "too small". Text that is not numeric makes
                        ' CDbl throw, which ends in the Catch below.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            messages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        ElseIf CDbl(pGPValue.GetAsText) = 0 Then
                            messages.ReplaceWarning(i, "Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!")
                        ElseIf CDbl(pGPValue.GetAsText) > dResultTol * 100000 And Not dResultTol = 0 Then
                            messages.ReplaceWarning(i, "The assigned tolerance is far too big. The default Fuzzy tolerance will be used!")
                        ElseIf CDbl(pGPValue.GetAsText) < dResultTol / 100 And Not dResultTol = 0 Then
                            messages.ReplaceWarning(i, "The assigned tolerance is too small. Some of the problems might not be solved!")
                        ElseIf CDbl(pGPValue.GetAsText) > dResultTol * 1000 And Not dResultTol = 0 Then
                            messages.ReplaceWarning(i, "The assigned tolerance is too big. This might result in some unwanted aproximations of the input shapes!")
                        End If
                        ' =======================================================================================================
                    ElseIf i = 3 Then ' check the duplicates output feature class
                        Dim sOutputDatasource As String
                        Dim sWorkspaceDesc As String
                        sOutputDatasource = pGPValue.GetAsText
                        If sOutputDatasource.Contains("%") Then
                            sOutputDatasource = ET_Utils.ET_DecodeVars(sOutputDatasource)
                        End If
                        ' The duplicates output follows the same schema steps as the main output,
                        ' with two differences: an ET_ID field is added and the shape type is
                        ' fixed to polyline.
                        sWorkspaceDesc = UsedInGP.ET_DatasourceTypeDetail(sOutputDatasource)

                        If sWorkspaceDesc <> String.Empty Then
                            'We need the input feature class
                            Dim dePolyline As IDETable
                            Dim pGPPolyline As IGPParameter
                            Dim pGPPolylineValue As IGPValue
                            pGPPolyline = paramvalues.Element(0)
                            pGPPolylineValue = pGPUtilities.UnpackGPValue(pGPPolyline)
                            dePolyline = pGPUtilities.DecodeDETable(pGPPolylineValue)

                            If dePolyline Is Nothing Then
                                Exit For
                            End If

                            ' get the Input feature class fields
                            Dim iPolylineFields As IFieldsEdit
                            iPolylineFields = dePolyline.Fields

                            Dim pClone As IClone
                            pClone = iPolylineFields
                            Dim iFieldsClone As IFieldsEdit
                            iFieldsClone = pClone.Clone

                            Dim pConvertedFields As IFields = Nothing
                            If sWorkspaceDesc = "Shapefile" Then
                                ' Shp
                                pConvertedFields = UsedInGP.ET_ConvertToDbfFields2(iFieldsClone, Nothing)

                            ElseIf sWorkspaceDesc = "PGDB" Or sWorkspaceDesc = "FGDB" Then
                                ' PGDB
                                Dim bIsOK As Boolean = True
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sOutputDatasource, bIsOK) Then
                                    If Not bIsOK Then
                                        messages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pConvertedFields = UsedInGP.ET_ConvertToPGDBFields2(iFieldsClone)
                            Else
                                ' Unsuported workspace type
                                messages.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            If Not (pConvertedFields Is Nothing) Then
                                iFieldsClone = pConvertedFields
                            End If

                            'Create fields
                            Dim iEBGapFields As IFieldsEdit
                            iEBGapFields = iFieldsClone

                            Dim lngID As Long
                            ' FindField returns -1 when the field is absent, so ET_ID is added
                            ' only once even though validation runs repeatedly on the same fields.
                            lngID = iEBGapFields.FindField("ET_ID")
                            If lngID = -1 Then
                                Dim pFieldEdit As IFieldEdit
                                pFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldEdit.Name = "ET_ID"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                iEBGapFields.AddField(pFieldEdit)
                            End If

                            pClone = pGPValue
                            Dim pGPEBGap As IGPValue
                            pGPEBGap = pClone.Clone

                            Dim deOutFC As IDEFeatureClass
                            deOutFC = pGPEBGap

                            ' The shape type is set to polyline directly rather than copied from
                            ' the input, unlike the main output.
                            deOutFC.ShapeType = esriGeometryType.esriGeometryPolyline

                            Dim deOut As IDETable
                            deOut = deOutFC

                            deOut.Fields = iEBGapFields

                            pGPEBGap = deOutFC

                            ' Packs the duplicates schema into the parameter so that it is visible
                            ' before execution.
                            pGPUtilities.PackGPValue(pGPEBGap, pEditParam)
                        End If
                    End If
                End If
            Next
Quit:
            Return messages
        Catch ex As Exception
            ' Err.Description holds the text of the caught exception; it is added as a single
            ' error instead of the per-parameter messages.
            messages.AddError(2, "EH " & Err.Description & " Validate")
            Return messages
        End Try


    End Function
#End Region

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                            ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                            ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                            ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Try
            ' The runtime values replace the cached parameter definitions, so the indices below
            ' refer to what the user entered.
            pArray = paramvalues
            Dim pGPParam As IGPParameter
            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value
            Dim pInputFeatureClass As IFeatureClass = Nothing
            ' Values bound to model variables are unpacked to their underlying value before they
            ' are decoded or read as text.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The input path is taken later from the decoded feature class rather than from the
            ' parameter text.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, Nothing)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sOutputDatasource As String
            sOutputDatasource = pGPValue.GetAsText

            Dim pGPEnv As IGeoProcessorSettings
            ' The environment manager is read as IGeoProcessorSettings to get the overwrite-output
            ' option.
            pGPEnv = envMgr
            Dim bResult As Boolean
            ' If the output already exists, it is deleted when overwriting is enabled. Otherwise
            ' the tool reports an error and returns before anything is run.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnv.OverwriteOutput = True Then
                    message.AddWarning(sOutputDatasource & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutputDatasource & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The tolerance is parsed from the parameter text; non-numeric text throws and is
            ' reported by the Catch at the end.
            Dim sTolerance As Double = CDbl(pGPValue.GetAsText)

            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sDuplicationOutput As String
            sDuplicationOutput = pGPValue.GetAsText
            ' The duplicates output gets the same overwrite handling as the main output, so either
            ' one can stop the run.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnv.OverwriteOutput = True Then
                    message.AddWarning(sDuplicationOutput & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sDuplicationOutput & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            Dim sInfo As String
            sInfo = "Check log file for details."
            Dim sToolName As String
            sToolName = "CleanPolylines"

            Dim sInputFeatureClass As String
            ' Each path is wrapped in double quotes so that paths containing spaces stay single
            ' arguments in the command string.
            sInputFeatureClass = """" & UsedInGP.ET_GetDatasetPath(pInputFeatureClass) & """"

            Dim sOutputFeatureClass As String
            sOutputFeatureClass = """" & sOutputDatasource & """"

            Dim sOutputDupFeatureClass As String
            sOutputDupFeatureClass = """" & sDuplicationOutput & """"

            Dim sArg As String
            ' Token order is tool name, input, output, tolerance, duplicates output, e.g.
            ' CleanPolylines "in" "out" 0.5 "dups"; the runner receives this as one string.
            sArg = sToolName + " " + sInputFeatureClass + " " + sOutputFeatureClass + " " + CStr(sTolerance) + " " + sOutputDupFeatureClass

            ' Success is judged only by the Boolean returned from the runner; the output classes
            ' are not inspected here.
            bResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sArg)

            If Not bResult Then
                message.AddError(2, "Error occured in " & sToolName & sInfo)
            End If
        Catch ex As Exception
            ' Any exception in Execute, including a failed parse or delete, is reported as one
            ' error rather than rethrown.
            message.AddError(2, "Clean Polyline error: " & Err.Description)
        End Try
    End Sub

End Class
