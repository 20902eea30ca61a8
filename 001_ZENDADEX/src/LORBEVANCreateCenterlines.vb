' Registers a geoprocessing tool that turns polygon features into centerline polylines by passing
' its settings to an external command runner. The host calls ParameterInfo to get the five
' parameters: input polygon layer, output feature class, side, maximum width and minimum width. It
' calls Validate as the user edits them and Execute at run time; both read the parameters by their
' position in that array. Validate also gives the output a polyline schema built from the input's
' fields. Execute unpacks the values, handles an existing output, and builds one command string
' whose success flag decides whether an error is reported.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System
Imports System.IO

''' <summary>
''' Implements the tool contract plus background support. The parameter order set in ParameterInfo
''' (0 input, 1 output, 2 side, 3 maximum, 4 minimum) is relied on by index in both Validate and
''' Execute, so reordering parameters means changing all three.
''' </summary>
Public Class LORBEVANCreateCenterlines
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Scratch holder for the value being unpacked. Validate and Execute overwrite it for each
    ''' parameter in turn, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter array. Validate fills it lazily from ParameterInfo, and Execute replaces it with
    ''' the run-time values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Shared utilities object. It is cast to IGPUtilities for every unpack, pack, exists, delete
    ''' and decode call.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities

    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Background support is decided by the shared helper each time the host asks.
            ' Assigning the property is ignored.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal Background As Boolean)
            'no-op
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Centerlines"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The tool's name object comes from the shared factory by this index, so the index has
            ' to stay in step with that factory's table.
            Return CType(LORBEVANUtils.CreateFunctionNames(81), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1039
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is expected beside the running assembly, not in the working directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANCreateCenterlines.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANCreateCenterlines"
        End Get
    End Property


    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing lets the host use its standard dialog instead of a custom one.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function


    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any failure while building the parameters makes the property return Nothing instead
            ' of a partial array.
            Try
                Dim parameterArray As IArray = New ArrayClass()

                'Input Feature Class (0)
                Dim parameter0 As IGPParameterEdit = New GPParameter()
                ' The domain restricts the input to polygon layers. Other geometry types are
                ' rejected by the host before Validate's own checks run.
                Dim fcFilter As IGPFeatureClassDomain = New GPFeatureClassDomain()
                fcFilter.AddType(esriGeometryType.esriGeometryPolygon)
                parameter0.DataType = New GPFeatureLayerType()
                parameter0.Domain = fcFilter
                parameter0.Value = New GPFeatureLayer()
                parameter0.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter0.DisplayName = "Input Dataset"
                parameter0.Name = "input_dataset"
                parameter0.Enabled = True
                parameter0.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter0)

                'Output Feature Class (1)
                Dim parameter1 As IGPParameterEdit = New GPParameter
                ' The output is declared as a feature class data element, so Validate can later
                ' rewrite its shape type and fields.
                parameter1.DataType = New DEFeatureClassType
                parameter1.Value = New DEFeatureClass
                parameter1.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter1.DisplayName = "Output Feature Class"
                parameter1.Name = "out_feature_class"
                parameter1.Enabled = True
                parameter1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter1)


                ' The side parameter is limited to the two coded strings. Execute maps them to the
                ' keywords the command expects.
                Dim parameter2 As IGPParameterEdit = New GPParameter
                parameter2.DataType = New GPStringType
                parameter2.Value = New GPString
                parameter2.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter2.DisplayName = "Centerlines type"
                parameter2.Enabled = True
                parameter2.Name = "centerlines_type"
                parameter2.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                ' The code and its display name are identical, so GetAsText returns exactly
                ' "Inside" or "Outside".
                Dim pMVCodedDomain2 As IGPCodedValueDomain = New GPCodedValueDomain()
                pMVCodedDomain2.AddStringCode("Inside", "Inside")
                pMVCodedDomain2.AddStringCode("Outside", "Outside")

                parameter2.Domain = pMVCodedDomain2
                parameterArray.Add(parameter2)

                Dim parameter3 As IGPParameterEdit = New GPParameter
                parameter3.DataType = New GPDoubleType
                parameter3.Value = New GPDouble
                parameter3.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ' Both widths are plain doubles with no built-in range. The only limit is the
                ' negative-value check in Validate.
                parameter3.DisplayName = "Maximum Width (in the units of the spatial reference of the input dataset)"
                parameter3.Enabled = True
                parameter3.Name = "maximum_width"
                parameter3.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter3)

                Dim parameter4 As IGPParameterEdit = New GPParameter
                parameter4.DataType = New GPDoubleType
                parameter4.Value = New GPDouble
                parameter4.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter4.DisplayName = "Minimum Width (in the units of the spatial reference of the input dataset)"
                parameter4.Enabled = True
                parameter4.Name = "minimum_width"
                parameter4.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter4)

                ' The array is rebuilt on every call, so Validate keeps its own copy in pArray
                ' instead of asking again.
                Return parameterArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Runs the standard validation first, then adds checks for each parameter by index. Messages
    ''' are replaced in place at the parameter's index, so the error appears against that parameter.
    ''' Empty values are skipped entirely.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPMessages As IGPMessages = New GPMessages
        Dim i As Integer

        Try
            Dim pInDatasetStr, pOutDatasetStr, datasetExt As String

            ' The parameter definitions are needed as the schema that the incoming values are
            ' validated against.
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If

            ' The standard pass produces one message per parameter. GetMessage(i) below depends on
            ' that one-to-one match.
            pGPMessages = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                Dim pGPParameter As IGPParameter = CType(pArray.Element(i), IGPParameter)
                Dim pGPParameter2 As IGPParameter = CType(paramvalues.Element(i), IGPParameter)

                ' The unpacked value lands in the shared field. In the output branch it is this
                ' output value that gets cloned and packed back.
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPParameter2)
                Dim pGPMessage As ESRI.ArcGIS.Geodatabase.IGPMessage = pGPMessages.GetMessage(i)

                If Not pGPValue.IsEmpty Then
                    ' For the input, the text is only read and variable-expanded. No message
                    ' results from this branch.
                    If i = 0 Then
                        If CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).Exists(pGPValue) Then
                            pInDatasetStr = pGPValue.GetAsText()
                            If pInDatasetStr.Contains("%") Then
                                pInDatasetStr = ET_Utils.ET_DecodeVars(pInDatasetStr)
                            End If
                        End If

                    ElseIf i = 1 Then
                        ' Output paths can contain %-style variables, which must be expanded
                        ' before the workspace type can be read from the path.
                        pOutDatasetStr = pGPValue.GetAsText()

                        If pOutDatasetStr.Contains("%") Then
                            pOutDatasetStr = ET_Utils.ET_DecodeVars(pOutDatasetStr)
                        End If

                        ' The detected type picks the field conversion. "Shapefile" leads to
                        ' DBF-style fields, "PGDB" or "FGDB" to geodatabase fields, and any other
                        ' detected type stops with an unsupported-workspace error.
                        datasetExt = UsedInGP.ET_DatasourceTypeDetail(pOutDatasetStr)

                        If datasetExt <> String.Empty Then
                            Dim pGPParam As IGPParameter = paramvalues.Element(0)
                            Dim pVal As IGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPParam)
                            ' The input schema is read from parameter 0 so the output can reuse
                            ' its fields. If it cannot be decoded, the loop ends without building
                            ' an output schema.
                            Dim pInTable As IDETable = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).DecodeDETable(pVal)

                            If pInTable Is Nothing Then
                                Exit For
                            End If

                            Dim pDEFC As IDEFeatureClass = CType(pInTable, IDEFeatureClass)
                            Dim pFldsEdit As IFieldsEdit = CType(pInTable.Fields, IFieldsEdit)
                            ' The input's fields are cloned so the conversions below never alter
                            ' the input's own field collection.
                            Dim pClone As IClone = CType(pFldsEdit, ESRI.ArcGIS.esriSystem.IClone)
                            Dim pFlds As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)

                            Dim flds As IFields = Nothing

                            If datasetExt = "Shapefile" Then
                                flds = UsedInGP.ET_ConvertToDbfFields2(CType(pFlds, IFields), Nothing)
                            ElseIf (datasetExt = "PGDB" Or datasetExt = "FGDB") Then
                                ' The existence helper only acts when it returns True. A False in
                                ' bExist then stops validation with a naming error on the output.
                                Dim bExist As Boolean = True

                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pOutDatasetStr, bExist) Then
                                    If bExist = False Then
                                        pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                ' The converted fields replace the clone only when a conversion
                                ' returns something. Otherwise the raw clone is kept.
                                flds = UsedInGP.ET_ConvertToPGDBFields2(CType(pFlds, IFields))

                            Else
                                ' Leaving the loop here means the width checks for parameters 3
                                ' and 4 are not run on this pass.
                                pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            If Not flds Is Nothing Then
                                pFlds = CType(flds, IFieldsEdit)
                            End If

                            Dim pGPVal As IGPValue
                            ' The output's own value is cloned, not modified in place. Its shape
                            ' is then forced to polyline, since centerlines are lines even though
                            ' the input is polygons.
                            Dim pClone2 As IClone = CType(pGPValue, ESRI.ArcGIS.esriSystem.IClone)
                            pGPVal = CType(pClone2.Clone, IGPValue)
                            pDEFC = CType(pGPVal, IDEFeatureClass)
                            pDEFC.ShapeType = esriGeometryType.esriGeometryPolyline
                            pInTable = CType(pDEFC, IDETable)
                            pInTable.Fields = pFlds
                            pGPVal = CType(pInTable, IGPValue)
                            ' Packing the edited clone back into the parameter lets the host and
                            ' model chaining see a polyline output with the converted fields
                            ' before Execute runs.
                            CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).PackGPValue(pGPVal, pGPParameter2)
                        End If

                    ElseIf i = 3 Then
                        'Maximum Width
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            ' Zero passes this check, and only strictly negative widths are
                            ' flagged. The text is converted with CDbl, so text that is not
                            ' numeric throws and falls to the Catch below.
                            pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 4 Then
                        'Minimum Width
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If

                End If

            Next i

            ' Parameter 2 has no custom check because its coded domain already limits it to the
            ' two strings.
            Return pGPMessages

        Catch
            ' Any exception becomes a single error with the runtime description, and the messages
            ' gathered so far are still returned.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try

    End Function

    ''' <summary>
    ''' Reads the five parameters by index, unpacking model variables where present. It then deals
    ''' with an existing output and runs the external command, reporting failure through message
    ''' rather than by throwing.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputDS As IFeatureClass = Nothing
        Dim outputDS As String
        Dim centerlines_Side As String
        Dim maxWidth As Double
        Dim minWidth As Double
        Dim bSuccess As Boolean

        Try

            ' Replacing the cached definitions with the run-time values means later index reads
            ' return what the user actually set.
            pArray = paramvalues

            'Get input dataset
            Dim pGPParameter As IGPParameter = pArray.Element(0)
            pGPValue = pGPParameter.Value
            ' In a model a parameter can hold a variable, and it must be unpacked to get the
            ' concrete value.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If
            ' Produces the input feature class. Its path is needed later for the command line.
            CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).DecodeFeatureLayer(pGPValue, pInputDS, Nothing)

            'Get output dataset
            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If
            outputDS = pGPValue.GetAsText()
            ' The environment manager is cast to read the host's overwrite setting.
            Dim geoprocessorSettings As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when overwriting is enabled. Otherwise the run
            ' stops before any command is built.
            If CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).Exists(pGPValue) Then
                If geoprocessorSettings.OverwriteOutput Then
                    message.AddWarning(outputDS & " exists. It will be overwritten")
                    CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).Delete(pGPValue)
                Else
                    message.AddError(2, outputDS & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            'centerlines side 
            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If
            centerlines_Side = pGPValue.GetAsText
            Dim centerlines_SideKeyword As String
            ' The comparison ignores case, and any text other than "INSIDE" becomes "out". For
            ' example, "Outside" maps to "out".
            If centerlines_Side.ToUpper() = "INSIDE" Then
                centerlines_SideKeyword = "in"
            Else
                centerlines_SideKeyword = "out"
            End If

            'Maximum Width
            pGPParameter = pArray.Element(3)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If
            ' The text is converted implicitly to Double under the current culture, and the same
            ' conversion applies to the minimum width below.
            maxWidth = pGPValue.GetAsText()

            'Minimum Width
            pGPParameter = pArray.Element(4)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If
            minWidth = pGPValue.GetAsText()

            Dim strMsg As String = "Check log file for details."
            Dim toolname As String = "CreateCenterlines"
            ' Both paths are wrapped in double quotes so paths containing spaces stay single
            ' tokens on the command line.
            Dim sInputDS As String = """" & UsedInGP.ET_GetDatasetPath(pInputDS) & """"
            Dim sOutputDS As String = """" & outputDS & """"

            ' Example: with side Inside, maximum 50 and minimum 2, the text is CreateCenterlines
            ' "<input path>" "<output path>" in 50 2. The width order here is maximum first, then
            ' minimum.
            Dim cmdText As String = toolname & " " & sInputDS & " " & sOutputDS & _
                                    " " & centerlines_SideKeyword & " " & maxWidth & " " & minWidth

            ' The runner reports only success or failure. The details are left to its log, which
            ' is why the error below points there.
            bSuccess = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(cmdText)

            ' The tool name and strMsg are joined with no space between them, so the text reads
            ' "...CreateCenterlinesCheck log file for details."
            If bSuccess = False Then
                message.AddError(2, "Error occured in " & toolname & strMsg)
            End If

        Catch
            ' Any exception, including a failed width conversion or a failed delete, becomes one
            ' error. Execute never rethrows it.
            message.AddError(2, "Create Centerlines error: " & Err.Description)
        End Try
    End Sub

End Class
