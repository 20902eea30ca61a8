' Smooths polygon features with a B-spline by packaging the tool's parameters into one command
' string and passing it to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, which does the actual work.
' ParameterInfo defines six parameters in a fixed order: input polygon layer, output feature
' class, smoothness, freedom, densify tolerance and generalize tolerance. Validate first runs the
' standard GPUtilities validation, then applies extra checks by position and builds the output
' schema from the input's fields. Execute reads the same positions, deals with an existing output,
' and builds the command. Validate and Execute both address parameters by index, so reordering
' ParameterInfo breaks both.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Implements IGPFunction so the tool can be hosted as a geoprocessing function, and
''' IGPToolBackground so the host can ask whether it may run in the background.
''' </summary>
Public Class LORBEVANSmoothPolygonsBS
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Shared scratch value, reused for each parameter in turn by both Validate and Execute, so
    ''' after either call it holds whichever parameter was unpacked last.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' In Validate this holds the parameter definitions, built only when it is Nothing. Execute
    ''' replaces it with the values array it receives.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Created once in the constructor and used for validating, unpacking, packing, existence
    ''' checks and deletion.
    ''' </summary>
    Private pGPUtilities As GPUtilities
    Public Sub New()
        ' Initializing the utility object for this class
        pGPUtilities = New GPUtilities
    End Sub

    ' Add Background processing so i can access geodatabase
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The answer always comes from ET_AllowBackground(), because the setter below ignores
            ' any assigned value.
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)
            ' Do nothing
        End Set
    End Property


    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Smooth Polygons B-Spline"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The number 78 is only passed to LORBEVANUtils.CreateFunctionNames, which builds the
            ' IName returned to the host.
            Dim TBNumber As Integer = 78
            Return LORBEVANUtils.CreateFunctionNames(TBNumber)
        End Get
    End Property


    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Topic id within the help file that HelpFile returns.
            Return 1116
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked for in the running application's directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSmoothPolygonsBS.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSmoothPolygonsBS"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing supplies no custom dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No licence check is made, so the tool always reports itself licensed.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' If any step throws, Nothing is returned. Validate would then fail on pArray and
            ' report the failure through its own Catch.
            Try
                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim outParam As IGPParameterEdit
                Dim GPFeatureLayerDomain As IGPFeatureClassDomain
                outParam = New GPParameter
                GPFeatureLayerDomain = New GPFeatureClassDomain
                ' The domain accepts only polygon feature layers as input.
                GPFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPolygon)
                outParam.DataType = New GPFeatureLayerType
                outParam.Domain = GPFeatureLayerDomain
                outParam.Value = New GPFeatureLayer
                outParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                outParam.DisplayName = "Input Dataset"
                outParam.Name = "input_dataset"
                outParam.Enabled = True
                outParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Index 0 is the input. Validate and Execute both read it as element 0.
                parameterArray.Add(outParam)

                ' Index 1 is the output feature class. Validate fills in its schema and shape
                ' type.
                outParam = New GPParameter
                outParam.DataType = New DEFeatureClassType
                outParam.Value = New DEFeatureClass
                outParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                outParam.DisplayName = "Output Feature Class"
                outParam.Name = "out_feature_class"
                outParam.Enabled = True
                outParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(outParam)

                ' Index 2 is smoothness. Its range is enforced only by this domain during
                ' InternalValidate, and Validate adds nothing for this index.
                outParam = New GPParameter
                outParam.DataType = New GPLongType
                outParam.Value = New GPLong
                outParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                outParam.DisplayName = "Smoothness ( 2..20 )"
                outParam.Enabled = True
                outParam.Name = "smoothness"
                outParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim smoothDomain As IGPNumericDomain
                smoothDomain = New GPNumericDomain
                smoothDomain.AllowEmpty = False
                smoothDomain.LowLimit = 2
                smoothDomain.LowLimitInclusive = True
                ' The upper limit is inclusive, so 20 passes and 21 is rejected.
                smoothDomain.SetHighLimit(True, 20)
                outParam.Domain = smoothDomain
                parameterArray.Add(outParam)

                ' Index 3 is freedom, limited to 3 through 10 inclusive by the domain below.
                outParam = New GPParameter
                outParam.DataType = New GPLongType
                outParam.Value = New GPLong
                outParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                outParam.DisplayName = "Freedom ( 3..10 )"
                outParam.Enabled = True
                outParam.Name = "freedom"
                outParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim freedomDomain As IGPNumericDomain
                freedomDomain = New GPNumericDomain
                freedomDomain.AllowEmpty = False
                freedomDomain.LowLimit = 3
                freedomDomain.LowLimitInclusive = True
                freedomDomain.SetHighLimit(True, 10)
                outParam.Domain = freedomDomain
                parameterArray.Add(outParam)

                ' Index 4 is optional and has no domain. Validate rejects negative values for it.
                outParam = New GPParameter
                outParam.DataType = New GPDoubleType
                outParam.Value = New GPDouble
                outParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                outParam.DisplayName = "Densify before smoothing. No densification will be performed if 0 or missing."
                outParam.Enabled = True
                outParam.Name = "densify_tolerance"
                outParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(outParam)

                ' Index 5 follows the same rules as index 4.
                outParam = New GPParameter
                outParam.DataType = New GPDoubleType
                outParam.Value = New GPDouble
                outParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                outParam.DisplayName = "Generalize after smoothing. No generalization will be performed if 0 or missing."
                outParam.Enabled = True
                outParam.Name = "generalize_tolerance"
                outParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(outParam)

                Return parameterArray

            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validate returns one message per parameter, as produced by InternalValidate. The custom
    ''' checks below change only the message at the matching index, through ReplaceError.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim messages As IGPMessages = New GPMessages
        Dim GPParam As IGPParameter
        Dim pGPParamvalue As IGPParameter
        Dim msg As IGPMessage
        Try
            ' The definitions are built once and then reused on every later validation.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' The definitions and the current values are matched by index. The messages returned
            ' here are the ones that GetMessage and ReplaceError address by i.
            messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim paramErrorCounter As Integer = 0
            For i As Integer = 0 To (pArray.Count - 1)
                GPParam = pArray.Element(i)
                pGPParamvalue = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParamvalue)
                msg = messages.GetMessage(i)
                ' Empty values are skipped, so a blank optional tolerance is never range-checked
                ' and an unset output gets no schema.
                If pGPValue.IsEmpty = False Then
                    If i = 0 Then
                        ' The input text is rewritten only when the dataset exists and its text
                        ' contains "%". The rewritten text comes from ET_Utils.ET_DecodeVars.
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim paramvalue As IGPValue = pGPValue
                            If paramvalue.GetAsText.Contains("%") Then
                                pGPValue.SetAsText(ET_Utils.ET_DecodeVars(pGPValue.GetAsText))
                            End If
                        End If

                    ElseIf i = 1 Then
                        Dim paramvalue As IGPValue = pGPValue
                        If paramvalue.GetAsText.Contains("%") Then
                            paramvalue.SetAsText(ET_Utils.ET_DecodeVars(paramvalue.GetAsText))
                        End If
                        Dim tempstring As String = paramvalue.GetAsText()
                        ' An empty result skips the schema work entirely, and the output keeps
                        ' whatever InternalValidate produced.
                        Dim DSType As String = UsedInGP.ET_DatasourceTypeDetail(tempstring)
                        If DSType <> String.Empty Then   'DS type is PGDB/FGDB/GDB or Shapefile
                            'Check Input Datasource Fields
                            Dim infc As IGPParameter = paramvalues.Element(0)
                            Dim inGPvalue As IGPValue = pGPUtilities.UnpackGPValue(infc)
                            Dim inDeTable As IDETable = pGPUtilities.DecodeDETable(inGPvalue)
                            If inDeTable Is Nothing Then  'If its a join layer - do not accept
                                ' Exit For ends the whole loop, so the tolerance checks at indexes
                                ' 4 and 5 do not run on this pass.
                                Exit For
                            Else
                                Dim inDEFC As IDEFeatureClass = CType(inDeTable, IDEFeatureClass)
                                Dim inFieldsEdit As IFieldsEdit
                                inFieldsEdit = CType(inDeTable.Fields, IFieldsEdit)
                                ' The fields are cloned so that converting them or adding ET_ID
                                ' changes the copy and not the input table's own field collection.
                                Dim fieldsEdit As IFieldsEdit = CType(CType(inFieldsEdit, IClone).Clone, IFieldsEdit)
                                Dim conField As IFields = Nothing
                                If DSType = "Shapefile" Then 'Convert Fields to a acceptable field DBF
                                    conField = UsedInGP.ET_ConvertToDbfFields2(fieldsEdit, Nothing)
                                ElseIf DSType = "PGDB" Or DSType = "FGDB" Then 'Convert Fields to a acceptable field PGDB
                                    Dim fc As Boolean = True
                                    ' fc is filled in by the call. When a dataset with that name
                                    ' exists and fc comes back False, the output name is rejected.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(tempstring, fc) Then
                                        If fc = False Then
                                            messages.ReplaceError(i, 2, GPParam.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    ' PGDB and FGDB share the same field conversion.
                                    conField = UsedInGP.ET_ConvertToPGDBFields2(fieldsEdit)
                                Else
                                    ' Any other non-empty type string reaches this branch and is
                                    ' rejected as an unsupported output workspace.
                                    messages.ReplaceError(i, 2, GPParam.DisplayName + " Unsupported output workspace")
                                    Exit For
                                End If


                                ' If the conversion returns Nothing, the unconverted clone is used
                                ' as the output schema.
                                If conField IsNot Nothing Then fieldsEdit = conField
                                ' ET_ID is added as an integer field only when it is absent, so an
                                ' input that already has it is not given a duplicate.
                                Dim idx As Long = fieldsEdit.FindField("ET_ID")
                                If idx = -1 Then
                                    Dim fldET_ID As IFieldEdit = New Field
                                    fldET_ID.Name_2 = "ET_ID"
                                    fldET_ID.Type_2 = esriFieldType.esriFieldTypeInteger
                                    fieldsEdit.AddField(fldET_ID)
                                End If
                                ' The output value is cloned, its shape type is forced to polygon
                                ' and the prepared fields are attached. The host can then show the
                                ' output schema before the tool runs.
                                Dim outGPvalue As IGPValue = CType(CType(pGPValue, IClone).Clone, IGPValue)
                                Dim outFC As IDEFeatureClass = CType(outGPvalue, IDEFeatureClass)
                                outFC.ShapeType = esriGeometryType.esriGeometryPolygon
                                inDeTable = CType(outFC, IDETable)
                                inDeTable.Fields = fieldsEdit
                                outGPvalue = CType(inDeTable, IGPValue)
                                ' The result is written back into element 1 of paramvalues.
                                pGPUtilities.PackGPValue(outGPvalue, pGPParamvalue)
                            End If
                        End If
                    ElseIf i = 2 Then

                    ElseIf i = 3 Then
                    ElseIf i = 4 Then
                        ' The text is converted to a number for the comparison, so "-0.5" is
                        ' rejected. Non-numeric text would throw, and the Catch below would report
                        ' it.
                        If pGPValue.GetAsText() < 0 Then messages.ReplaceError(i, 2, GPParam.DisplayName + ":  Negative values are not allowed!")
                    ElseIf i = 5 Then
                        If pGPValue.GetAsText() < 0 Then messages.ReplaceError(i, 2, GPParam.DisplayName + ":  Negative values are not allowed!")
                    End If
                End If
            Next

            Return messages
        Catch
            ' Any failure in the checks is reported as a single error prefixed "EH", and the
            ' messages are still returned.
            messages.AddError(2, "EH " & Err.Description + " Validate")
            Return messages
        End Try
    End Function

    ''' <summary>
    ''' Reads each parameter by the same index used in ParameterInfo, prepares the output location,
    ''' and hands the work to the external runner.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' These are the runtime values, and from here on pArray holds them rather than the
            ' definitions.
            pArray = paramvalues
            Dim GPParam As IGPParameter
            GPParam = pArray.Element(0)
            pGPValue = GPParam.Value
            ' Values that arrive as variables are unpacked before use, and every parameter below
            ' follows the same pattern.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim inputFC As IFeatureClass = Nothing
            Dim queryFilter As IQueryFilter = Nothing
            ' The feature class is returned through inputFC. Only its dataset path is used further
            ' on.
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFC, queryFilter)

            GPParam = pArray.Element(1)
            pGPValue = GPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim outputFC As String = pGPValue.GetAsText

            Dim pGPEnv As IGeoProcessorSettings
            pGPEnv = CType(envMgr, IGeoProcessorSettings)

            ' If the output exists, the overwrite setting decides: either the output is deleted
            ' after a warning, or an error is added and nothing is run.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnv.OverwriteOutput = True Then
                    message.AddWarning(outputFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)

                Else
                    message.AddError(2, outputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If
            Dim smoothness As Short
            GPParam = pArray.Element(2)
            pGPValue = GPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The text is converted implicitly to Short. The domain range 2..20 fits easily.
            smoothness = pGPValue.GetAsText

            Dim freedom As Short
            GPParam = pArray.Element(3)
            pGPValue = GPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Same conversion for freedom, which the domain limits to 3..10.
            freedom = pGPValue.GetAsText

            Dim densify_tolerance As Double
            GPParam = pArray.Element(4)
            pGPValue = GPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' A missing optional tolerance becomes 0, which the parameter's display name describes
            ' as no densification.
            If pGPValue.IsEmpty Then
                densify_tolerance = 0
            Else
                densify_tolerance = pGPValue.GetAsText
            End If

            Dim generalize_tolerance As Double
            GPParam = pArray.Element(5)
            pGPValue = GPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Same rule for generalization: empty becomes 0.
            If pGPValue.IsEmpty Then
                generalize_tolerance = 0
            Else
                generalize_tolerance = pGPValue.GetAsText
            End If

            Dim ErrMessage As String = "Check log file for details."

            Dim ToolName As String = "SmoothPolygonsBSpline"

            ' The path is wrapped in double quotes so that spaces in it do not split the argument.
            Dim paraminFC As String = """" + UsedInGP.ET_GetDatasetPath(inputFC) + """"

            Dim paramExpression As String = """" + outputFC + """"

            ' For example, smoothness 5, freedom 4, densify empty and generalize 1.5 give:
            ' SmoothPolygonsBSpline "in.shp" "out.shp" 5 4 0 1.5. The argument order must match
            ' what the runner expects.
            Dim toolArguments As String = ToolName + " " + paraminFC + " " + paramExpression + " " + CStr(smoothness) + " " + CStr(freedom) + " " + CStr(densify_tolerance) + " " + CStr(generalize_tolerance)
            ' A False result does not throw. It is turned into an error message on the tool's
            ' messages.
            Dim okToRun As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(toolArguments)
            If okToRun = False Then
                message.AddError(2, "Error occured in " + ToolName + ErrMessage)
            End If

        Catch
            ' Any exception, including failed numeric conversions of the parameter text, is
            ' reported as one error using Err.Description.
            message.AddError(2, "Smooth B-Spline error: " & Err.Description)
        End Try
    End Sub

End Class
