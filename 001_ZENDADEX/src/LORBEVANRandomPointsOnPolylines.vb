' Collects parameters for a tool that makes points on polyline features, checks them, and passes
' them on as one command string. ParameterInfo defines six parameters in a fixed order, and
' Validate and Execute both read them by position 0 to 5, so any reordering must be made in all
' three places. When an output path is set, Validate builds the output schema: it clones the input
' fields, converts them for shapefile or geodatabase output, adds ET_ID, ET_X, ET_Y and
' ET_Station, and forces point geometry. Execute replaces the shared pArray with the run-time
' values and reads each parameter through the shared pGPValue. It quotes the paths and field names
' before it calls the runner.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.DataSourcesFile

''' <summary>
''' Geoprocessing tool that only collects and checks parameters; the points themselves are made
''' by LORBEVAN_RunVELVONO.LORBEVAN_RunFunction from one command string built in Execute.
''' </summary>
Public Class LORBEVANRandomPointsOnPolylines
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch slot that both Validate and Execute overwrite for every parameter they read, so it
    ''' holds only the most recently unpacked value.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with the parameter definitions when it is Nothing, and Execute reassigns
    ''' it to the incoming values, so its content depends on which method ran last.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities

    ''' <summary>
    ''' The value comes from a shared setting, and the setter discards anything assigned, so the
    ''' framework cannot change it.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(value As Boolean)
            'Do nothing necessary
        End Set
    End Property

    Private ReadOnly Property DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Random Points On Polylines"
        End Get
    End Property

    Private ReadOnly Property FullName As IName Implements IGPFunction.FullName
        Get
            ' The name object comes from a shared factory keyed by an index and is exposed through
            ' IName.
            Return DirectCast(LORBEVANUtils.CreateFunctionNames(92), IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            ' A topic number inside the help file returned by HelpFile.
            Return 1108
        End Get
    End Property

    Private ReadOnly Property HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' Resolved against the application's own directory, so the help file must sit next to
            ' the assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANRandomPointsOnPolylines.xml"
        End Get
    End Property

    Private ReadOnly Property Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANRandomPointsOnPolylines"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself licensed.
        Return True
    End Function

    ''' <summary>
    ''' Builds a new array on every read with input layer, output class, point count, count field,
    ''' end distance and distance field at indexes 0 to 5. Any exception returns Nothing, and
    ''' Validate then fails inside its own Catch when it reads Count.
    ''' </summary>
    Private ReadOnly Property ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim uid As UID = New UIDClass()
            Try
                ' One UID object is shared as the ControlCLSID of both field parameters.
                uid.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim pOutParameters As IArray = New ESRI.ArcGIS.esriSystem.Array()
                Dim pParameter As IGPParameterEdit3
                Dim pDataType As IGPDataType

                'Input Dataset
                pParameter = New GPParameter

                Dim pFeatClassDom As IGPFeatureClassDomain = New GPFeatureClassDomain
                ' Only polyline feature classes are accepted as input.
                pFeatClassDom.AddType(esriGeometryType.esriGeometryPolyline)

                pDataType = New GPFeatureLayerType
                pParameter.DataType = CType(pDataType, IGPDataType)
                pParameter.Domain = DirectCast(pFeatClassDom, IGPDomain)
                pParameter.Value = New GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Input Dataset"
                pParameter.Name = "input_dataset"
                pParameter.Enabled = True
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pOutParameters.Add(DirectCast(pParameter, IGPParameter))

                'Output feature class
                pParameter = New GPParameter
                ' The output is declared as a DE feature class; Validate later casts this value to
                ' IDEFeatureClass and replaces its fields and shape type.
                pDataType = New DEFeatureClassType
                pParameter.DataType = pDataType
                pParameter.Value = New DEFeatureClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParameter.DisplayName = "Output Feature Class"
                pParameter.Enabled = True
                pParameter.Name = "out_feature_class"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pOutParameters.Add(DirectCast(pParameter, IGPParameter))

                'Number points
                pParameter = New GPParameterClass()
                ' Declared as a double, but Execute converts it with CInt, so fractions are
                ' rounded there.
                pDataType = New GPDoubleType()
                pParameter.DataType = pDataType
                pParameter.Value = New GPDouble()
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Number points / Max number points"
                pParameter.Enabled = True
                pParameter.Name = "number_points"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pOutParameters.Add(DirectCast(pParameter, IGPParameter))

                'Number points field
                pParameter = New GPParameterClass()
                pDataType = New FieldType()

                Dim pFieldDom As IGPFieldDomain = New GPFieldDomain
                ' Only small-integer and integer fields can be picked for the per-feature point
                ' count.
                pFieldDom.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDom.AddType(esriFieldType.esriFieldTypeInteger)

                pParameter.DataType = pDataType
                pParameter.Domain = DirectCast(pFieldDom, IGPDomain)
                pParameter.Value = New Field
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Number points field"
                pParameter.Enabled = True
                ' Ties the field list to input_dataset, so the picker offers that layer's fields.
                pParameter.AddDependency("input_dataset")
                pParameter.Name = "number_points_field"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameter.ControlCLSID = uid
                pOutParameters.Add(DirectCast(pParameter, IGPParameter))

                'Min distance from ends
                pParameter = New GPParameterClass()
                pDataType = New GPDoubleType()
                pParameter.DataType = pDataType
                pParameter.Value = New GPDouble()
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Minimum Distance from the polyline ends."
                pParameter.Enabled = True
                pParameter.Name = "min_distance"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pOutParameters.Add(DirectCast(pParameter, IGPParameter))

                'Points Distance
                pParameter = New GPParameterClass()
                pDataType = New FieldType()
                ' A new domain object with the same integer-only types, so the two field
                ' parameters do not share one domain instance.
                pFieldDom = New GPFieldDomain
                pFieldDom.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDom.AddType(esriFieldType.esriFieldTypeInteger)

                pParameter.DataType = pDataType
                pParameter.Domain = DirectCast(pFieldDom, IGPDomain)
                pParameter.Value = New Field
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Min distance from ends points field"
                pParameter.Enabled = True
                ' This field list also comes from input_dataset.
                pParameter.AddDependency("input_dataset")
                pParameter.Name = "min_distance_field"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameter.ControlCLSID = uid
                pOutParameters.Add(DirectCast(pParameter, IGPParameter))

                Return pOutParameters
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' InternalValidate does the standard checks first, with one message per parameter, and the
    ''' loop then overrides those messages by index with ReplaceError. For index 1 it also writes an
    ''' updated output schema back into paramvalues.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        'Validate messages will be shown in red, Warnings appear as Yellow text but you need to expand the GP Dialog results text which is minimized by default

        Dim pGPMessages As IGPMessages = New GPMessages
        Dim j As Integer
        Dim pMessage As IGPMessage
        Try
            ' The definitions are built once and then reused on later validations.
            If pArray Is Nothing Then pArray = ParameterInfo
            ' The later GetMessage(i) and ReplaceError(i, …) calls rely on this returning messages
            ' in the same order as the parameters.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1
                Dim pGPParam As IGPParameter = DirectCast(pArray.Element(i), IGPParameter)
                Dim paramvar As IGPParameter = DirectCast(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(paramvar)
                pMessage = pGPMessages.GetMessage(i)

                ' Blank values are skipped, so an optional parameter left empty never gets a
                ' custom error here.
                If Not pGPValue.IsEmpty Then
                    If (i = 0) Then
                        If (pGPUtilities.Exists(pGPValue)) Then
                            Dim stPath As String = pGPValue.GetAsText()
                            If stPath.Contains("%") Then
                                stPath = ET_Utils.ET_DecodeVars(stPath)
                            End If
                        End If

                    ElseIf (i = 1) Then
                        ' Placeholders marked with "%" are expanded before the datasource type is
                        ' worked out, because that type is taken from the path text.
                        Dim stPath As String = pGPValue.GetAsText()
                        If stPath.Contains("%") Then
                            stPath = ET_Utils.ET_DecodeVars(stPath)
                        End If

                        Dim strDSType As String = UsedInGP.ET_DatasourceTypeDetail(stPath)
                        ' When the type helper returns an empty string, no schema is built and no
                        ' error is added.
                        If strDSType <> String.Empty Then
                            Dim pInParam As IGPParameter = DirectCast(paramvalues.Element(0), IGPParameter)
                            Dim pGPVal As IGPValue = pGPUtilities.UnpackGPValue(pInParam)

                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pGPVal)
                            ' If the input cannot be read as a table, this parameter is left
                            ' unchanged and the loop moves on.
                            If pDETable Is Nothing Then GoTo Nxt
                            Dim deFC As IDEFeatureClass = CType(pDETable, IDEFeatureClass)

                            Dim efields As IFieldsEdit = CType(pDETable.Fields, IFieldsEdit)
                            Dim pClone As IClone = CType(efields, IClone)
                            ' The field set is cloned so the changes below never touch the input
                            ' table's own fields.
                            Dim pNewFieldsEdit As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)
                            Dim pFieldsReturned As IFields = Nothing

                            ' Shapefile output gets DBF-compatible fields, PGDB and FGDB output
                            ' first passes a name check, and any other type is rejected.
                            If strDSType = "Shapefile" Then
                                pFieldsReturned = UsedInGP.ET_ConvertToDbfFields2(CType(pNewFieldsEdit, IFields), Nothing)
                            ElseIf strDSType = "PGDB" Or strDSType = "FGDB" Then
                                Dim bChk As Boolean = True
                                ' bChk starts True and is tested after the call; the name is
                                ' refused only when the class is reported to exist and bChk has
                                ' come back False.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(stPath, bChk) Then
                                    If Not bChk Then
                                        pGPMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        GoTo Nxt
                                    End If
                                End If
                                pFieldsReturned = UsedInGP.ET_ConvertToPGDBFields2(CType(pNewFieldsEdit, IFields))
                            Else
                                pGPMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                GoTo Nxt
                            End If

                            ' If the conversion returns Nothing, the cloned fields are kept
                            ' unconverted.
                            If Not pFieldsReturned Is Nothing Then
                                pNewFieldsEdit = CType(pFieldsReturned, IFieldsEdit)
                            End If

                            ' Each of the four ET fields is added only when absent, so an input
                            ' that already has ET_X, for example as text, keeps that definition in
                            ' the output schema.
                            Dim idx As Long = pNewFieldsEdit.FindField("ET_ID")
                            If idx = -1 Then
                                Dim pFieldEdit As IFieldEdit = New Field
                                pFieldEdit.Name = "ET_ID"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pNewFieldsEdit.AddField(pFieldEdit)
                            End If

                            idx = pNewFieldsEdit.FindField("ET_X")
                            If idx = -1 Then
                                Dim pFieldEdit As IFieldEdit = New Field
                                pFieldEdit.Name = "ET_X"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
                                pNewFieldsEdit.AddField(pFieldEdit)
                            End If

                            idx = pNewFieldsEdit.FindField("ET_Y")
                            If idx = -1 Then
                                Dim pFieldEdit As IFieldEdit = New Field
                                pFieldEdit.Name = "ET_Y"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
                                pNewFieldsEdit.AddField(pFieldEdit)
                            End If

                            idx = pNewFieldsEdit.FindField("ET_Station")
                            If idx = -1 Then
                                Dim pFieldEdit As IFieldEdit = New Field
                                pFieldEdit.Name = "ET_Station"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
                                pNewFieldsEdit.AddField(pFieldEdit)
                            End If

                            ' Works on a clone of the output value and sets its shape type to
                            ' point even though the input is polylines, so the schema shown before
                            ' the run matches the point output.
                            Dim pFLayer As IGPValue = CType(DirectCast(pGPValue, IClone).Clone(), IGPValue)
                            Dim pFC As IDEFeatureClass = CType(pFLayer, IDEFeatureClass)
                            pFC.ShapeType = esriGeometryType.esriGeometryPoint 'Force point output

                            pDETable = CType(pFC, IDETable)
                            pDETable.Fields = CType(pNewFieldsEdit, IFields)
                            pFLayer = CType(pDETable, IGPValue)
                            ' Packs the edited schema back into the caller's parameter, so later
                            ' tools see the new fields before Execute runs.
                            pGPUtilities.PackGPValue(pFLayer, paramvar)
                        End If
                    ElseIf (i = 3) Then
                        ' The count field must exist in the input table and be numeric. In
                        ' esriFieldType, SmallInteger, Integer, Single and Double are 0 to 3, so a
                        ' String field (4) is rejected. Index 5 has no branch here, so only
                        ' InternalValidate's checks apply to it.
                        Dim mmbrPath As String = pGPValue.GetAsText()

                        Dim pInParam As IGPParameter = DirectCast(paramvalues.Element(0), IGPParameter)
                        Dim pGPVal As IGPValue = pGPUtilities.UnpackGPValue(pInParam)
                        If pGPUtilities.Exists(pGPVal) Then
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pGPVal)
                            ' Without a readable input table, the field cannot be looked up, so
                            ' this parameter is skipped.
                            If pDETable Is Nothing Then GoTo Nxt

                            Dim ifld As Integer = pDETable.Fields.FindField(mmbrPath)
                            If ifld <> -1 Then
                                Dim sField As IField = pDETable.Fields.Field(ifld)
                                If CInt(sField.Type) > 3 Then pGPMessages.ReplaceError(i, 2, pGPParam.Name & " Numeric field required")
                            Else
                                pGPMessages.ReplaceError(i, 2, pGPParam.Name & "Field not found")
                            End If

                        End If
                    ElseIf (i = 2) Then
                        ' Only negative values are rejected here. Zero passes, and Execute then
                        ' requires a count field instead.
                        If CDbl(pGPValue.GetAsText()) < 0 Then pGPMessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                    End If
                End If
' Every GoTo lands here, which skips the rest of the current parameter only and continues with the
' next index.
Nxt:
            Next i
            Return pGPMessages
        Catch
            ' An exception ends the whole loop. Replacements already made stay in place and one
            ' extra error is appended.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function


    ''' <summary>
    ''' Reads the six parameters by index, handles an existing output, and passes everything to
    ''' LORBEVAN_RunFunction. Errors are reported through message and never thrown.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        ' Stays 0 when the count is left blank, and Execute treats 0 the same as "not given".
        Dim iNumberPoints As Integer
        Dim pEntireFC As IFeatureClass = Nothing
        Dim pParam As IGPParameter
        Dim inputFeaturesLayerStr As String
        Dim stNumberPointsPerPolylineField As String = String.Empty
        Dim dMinDistanceFromEnds As Double = 0

        Try
            'assign the arguments into the array
            pArray = paramvalues

            'get the first argument
            pParam = DirectCast(pArray.Element(0), IGPParameter)
            pGPValue = pParam.Value

            ' Retrieve the GPValue that is stored in the IGPParameter interface.
            If TypeOf pGPValue Is IGPVariable Then
                ' Model variables wrap the real value, so each parameter is unpacked before it is
                ' read.
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pEntireFC by reference; only its dataset path, not the layer itself, goes into
            ' the command.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pEntireFC, pQueryFilter)

            pParam = DirectCast(pArray.Element(1), IGPParameter)
            pGPValue = pParam.Value

            ' Retrieve the GPValue that is stored in the IGPParameter interface.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The output path text is used both in the overwrite messages and as the command's
            ' output argument.
            inputFeaturesLayerStr = pGPValue.GetAsText
            Dim pEnvMgr As IGeoProcessorSettings = DirectCast(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted only when the Overwrite Output setting is on;
            ' otherwise the run stops with an error before any points are made.
            If (pGPUtilities.Exists(pGPValue)) Then
                If pEnvMgr.OverwriteOutput Then
                    message.AddWarning(inputFeaturesLayerStr & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, inputFeaturesLayerStr & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pParam = DirectCast(pArray.Element(2), IGPParameter)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' CInt rounds the text half to even: "3.7" gives 4 and "2.5" gives 2.
            If Not pGPValue.IsEmpty Then iNumberPoints = CInt(pGPValue.GetAsText())

            'number of points per feature
            pParam = DirectCast(pArray.Element(3), IGPParameter)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            If Not pGPValue.IsEmpty Then
                ' Trimmed so a value of only spaces counts as empty in the check below.
                stNumberPointsPerPolylineField = Trim(pGPValue.GetAsText())
            End If

            ' Fails only when both are missing: count 0 with no field fails, while count 5 with a
            ' field passes and both values are sent.
            If stNumberPointsPerPolylineField = "" And iNumberPoints = 0 Then
                message.AddError(2, "At least one of the parameters (Number Points Field or Number Points) is required")
                Exit Sub
            End If

            'min distance from ends
            pParam = DirectCast(pArray.Element(4), IGPParameter)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            If Not pGPValue.IsEmpty Then
                ' Stays 0 when left blank, so the runner receives 0 as the end distance.
                dMinDistanceFromEnds = CDbl(pGPValue.GetAsText())
            End If
            Dim stMinDistanceFromEndsFld As String = ""
            'Field for distance from ends
            pParam = DirectCast(pArray.Element(5), IGPParameter)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            If Not pGPValue.IsEmpty Then
                stMinDistanceFromEndsFld = Trim(pGPValue.GetAsText())
            End If

            Dim stFunName As String = "RandomPointsOnPolylines"
            Dim constrParam As String = "Check log file for details."

            ' Every path and field name is wrapped in double quotes, so paths with spaces stay one
            ' token and an empty field becomes "" and keeps its position.
            Dim inputFIDParam = String.Concat("""", UsedInGP.ET_GetDatasetPath(pEntireFC), """")
            Dim outputFCParam = String.Concat("""", inputFeaturesLayerStr, """")
            stNumberPointsPerPolylineField = String.Concat("""", stNumberPointsPerPolylineField, """")
            stMinDistanceFromEndsFld = String.Concat("""", stMinDistanceFromEndsFld, """")

            ' Space-separated positional arguments: name, input, output, count, count field, end
            ' distance and distance field. For example, count 5, no field and distance 0 give
            ' RandomPointsOnPolylines "<in>" "<out>" 5 "" 0 "". The numbers are formatted with the
            ' current culture.
            Dim stFunParam As String = stFunName & " " & inputFIDParam & " " & outputFCParam & " " & iNumberPoints & " " & stNumberPointsPerPolylineField & " " & dMinDistanceFromEnds & " " & stMinDistanceFromEndsFld
            ' The runner reports only success or failure, so no detail is available here beyond
            ' the pointer to the log.
            Dim bRes As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(stFunParam)

            If Not bRes Then
                message.AddError(2, "Error occured in " & stFunName & constrParam)
                Exit Sub
            End If

        Catch
            ' Any exception ends the run with one error message and nothing is rethrown.
            message.AddError(2, "Random Points On Polylines error: " & Err.Description)
        End Try
    End Sub
End Class
