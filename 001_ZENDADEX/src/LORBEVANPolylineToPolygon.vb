' Turns polyline features into polygons as an ArcGIS geoprocessing tool, but hands the conversion
' itself to an external routine through a command string. ParameterInfo fixes five parameters at
' positions 0 to 4, and both Validate and Execute read the parameters by those positions. Validate
' shapes the output parameter's schema: polygon geometry, fields converted for the target
' workspace, and an ET_ID field. Execute reads the input dataset, output path, two flags and
' tolerance, handles an existing output, and passes quoted arguments to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The two fields pArray and pGPValue are shared by both
' methods and overwritten on each call.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.IO

#Region "Polylines to Polygons"
Public Class LORBEVANPolylineToPolygon
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch value reused for each parameter in turn by Validate and Execute; it holds only the
    ''' most recently unpacked value, so nothing may rely on it between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is Nothing, but Execute replaces it
    ''' with the runtime parameter values, so afterwards Validate loops over whatever array Execute
    ''' last stored.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance shared by all members for unpacking, packing, existence checks and
    ''' decoding.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities()

    ''' <summary>
    ''' The tool reports itself licensed unconditionally; no license check is done here.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public Function GetRenderer(pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a fresh array on every read; the Add order defines indexes 0 to 4 that Validate and
    ''' Execute hard-code, so inserting or reordering a parameter must be matched in both.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any exception while building the definitions makes the property return Nothing
            ' instead of throwing.
            Try
                '-------------------------------------------------------------------------------------
                ' Get each parameter, set the property values, and add to the parameter array
                '-------------------------------------------------------------------------------------
                Dim pParamArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                'Input Dataset (0)
                Dim pFeatureClassDomain As IGPFeatureClassDomain
                Dim pInputDataset As IGPParameterEdit = New GPParameter
                pFeatureClassDomain = New GPFeatureClassDomain
                ' Limits the input to polyline feature layers; other geometry types fail the
                ' framework's domain check.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pInputDataset.DataType = New GPFeatureLayerType
                pInputDataset.Domain = pFeatureClassDomain
                pInputDataset.Value = New GPFeatureLayer
                pInputDataset.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pInputDataset.DisplayName = "Input Dataset"
                pInputDataset.Name = "input_dataset"
                pInputDataset.Enabled = True
                pInputDataset.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pInputDataset)

                'Output Feature Class (1) Output Feature Class
                Dim pOutFeatureClass As IGPParameterEdit = New GPParameter
                ' Output is a DEFeatureClass whose schema Validate later replaces with a polygon
                ' schema.
                pOutFeatureClass.DataType = New DEFeatureClassType
                pOutFeatureClass.Value = New DEFeatureClass
                pOutFeatureClass.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pOutFeatureClass.DisplayName = "Output Feature Class"
                pOutFeatureClass.Enabled = True
                pOutFeatureClass.Name = "out_feature_class"
                pOutFeatureClass.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pOutFeatureClass)

                'Use Polyline Chains  (2)
                Dim pChains As IGPParameterEdit = New GPParameter
                ' Optional flag; its value is forwarded as True or False text in the command
                ' string.
                pChains.DataType = New GPBooleanType 'esriGPDataType
                pChains.Value = New GPBoolean 'esriGPValue
                pChains.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pChains.DisplayName = "Use Polyline Chains"
                pChains.Enabled = True
                pChains.Name = "use_chains"
                pChains.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pChains)


                'Force Closure  (3)
                Dim pClose As IGPParameterEdit = New GPParameter
                ' Optional flag; when True, Execute also reads the tolerance.
                pClose.DataType = New GPBooleanType
                pClose.Value = New GPBoolean
                pClose.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pClose.DisplayName = "Force closure"
                pClose.Enabled = True
                pClose.Name = "force_closure"
                pClose.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pClose)

                'Tolerance (4)
                Dim pTolerance As IGPParameterEdit = New GPParameter
                ' Optional double; Validate rejects negatives and Execute reads it only when Force
                ' closure is True.
                pTolerance.DataType = New GPDoubleType
                pTolerance.Value = New GPDouble
                pTolerance.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pTolerance.DisplayName = "Tolerance"
                pTolerance.Enabled = True
                pTolerance.Name = "tolerance"
                pTolerance.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pTolerance)

                Return pParamArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's standard checks first, then adds tool-specific rules per parameter
    ''' index, and rewrites the output parameter's value so it carries the polygon schema.
    ''' </summary>
    Public Function Validate(paramvalues As ESRI.ArcGIS.esriSystem.IArray, updateValues As Boolean, _
                             envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim i As Integer
        Dim pMsg As IGPMessage
        Dim pMsgs As IGPMessages = New GPMessages
        Try
            If pArray Is Nothing Then pArray = ParameterInfo
            ' InternalValidate returns one message per parameter, which is why GetMessage(i) and
            ' ReplaceError(i, ...) line up with the loop index.
            pMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim pDEFeatureClass As IDEFeatureClass
            'Feature Class name check
            For i = 0 To pArray.Count - 1
                Dim pParam As IGPParameter = pArray.Element(i)
                Dim pValueParam As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pValueParam)
                pMsg = pMsgs.GetMessage(i)
                ' Empty values are skipped entirely, so an unset output or tolerance gets no
                ' tool-specific checks.
                If Not pGPValue.IsEmpty Then
                    'Input dataset check
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim inFeaturesPath As String = pGPValue.GetAsText
                            If inFeaturesPath.Contains("%") Then
                                inFeaturesPath = ET_Utils.ET_DecodeVars(inFeaturesPath)
                            End If
                        End If
                        'Output feature class check
                    ElseIf i = 1 Then
                        ' Paths containing % go through ET_DecodeVars before the workspace type is
                        ' detected.
                        Dim outFeaturesPath As String = pGPValue.GetAsText
                        If outFeaturesPath.Contains("%") Then
                            outFeaturesPath = ET_Utils.ET_DecodeVars(outFeaturesPath)
                        End If
                        Dim workspaceType As String = UsedInGP.ET_DatasourceTypeDetail(outFeaturesPath)
                        ' When no workspace type is reported, the output value is left unchanged
                        ' and no error is raised.
                        If workspaceType <> String.Empty Then
                            Dim pInputParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                            Dim SourceGPValue As IGPValue = pGPUtilities.UnpackGPValue(pInputParam)
                            Dim sourceTable As IDETable = pGPUtilities.DecodeDETable(SourceGPValue)
                            ' Without a decodable input table there is no schema to copy, so the
                            ' messages gathered so far are returned as they are.
                            If sourceTable Is Nothing Then Return pMsgs
                            Dim sourceFC As IDEFeatureClass = sourceTable
                            Dim pSourceFrmFields As IFieldsEdit = CType(sourceTable.Fields, IFieldsEdit)
                            ' Fields are cloned so the conversions below never modify the input
                            ' dataset's own field set.
                            Dim pClone As IClone = pSourceFrmFields
                            Dim pinputFields As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)
                            Dim pFields As IFields = Nothing
                            Dim existingFC As Boolean
                            'Fix fields issues in case the output workspace is at file level: this will test for unsupported filenames and convert to dbf fields (for shapefiles)
                            If workspaceType = "Shapefile" Then
                                ' Shapefile output converts the cloned fields to dbf-compatible
                                ' fields.
                                pFields = UsedInGP.ET_ConvertToDbfFields2(pinputFields, Nothing)
                            ElseIf workspaceType = "PGDB" Or workspaceType = "FGDB" Then
                                ' The flag starts as True; if the existence call returns True and
                                ' leaves the flag False, the name is rejected with an error on
                                ' this parameter.
                                existingFC = True
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(outFeaturesPath, existingFC) Then
                                    If Not existingFC Then
                                        pMsgs.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Return pMsgs
                                    End If
                                End If
                                'Fix fields issues in case the output workspace is a pgdb:
                                pFields = UsedInGP.ET_ConvertToPGDBFields2(pinputFields)
                            Else
                                ' Any workspace type other than Shapefile, PGDB or FGDB stops
                                ' validation with an error on the output parameter.
                                pMsgs.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                Return pMsgs
                            End If
                            ' Falls back to the unconverted clone when the conversion returns
                            ' Nothing.
                            If pFields IsNot Nothing Then pinputFields = CType(pFields, IFieldsEdit)
                            ' ET_ID is added as an integer field only when absent, so repeated
                            ' validations do not add it twice.
                            Dim FieldPosition As Long = pinputFields.FindField("ET_ID")
                            If FieldPosition = -1 Then
                                Dim oField As IFieldEdit = New Field
                                oField.Name_2 = "ET_ID"
                                oField.Type_2 = esriFieldType.esriFieldTypeInteger
                                pinputFields.AddField(oField)
                            End If
                            'update the geometry type and set the output fields
                            pClone = CType(pGPValue, IClone)
                            ' The output value is cloned, switched to polygon geometry and given
                            ' the converted fields, then packed back into the parameter so the
                            ' framework sees the resulting schema.
                            Dim clonedGPValue As IGPValue = CType(pClone.Clone, IGPValue)
                            pDEFeatureClass = CType(clonedGPValue, IDEFeatureClass)
                            pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon
                            sourceTable = CType(pDEFeatureClass, IDETable)
                            sourceTable.Fields = pinputFields
                            clonedGPValue = CType(sourceTable, IGPValue)
                            pGPUtilities.PackGPValue(clonedGPValue, pValueParam)
                        End If
                        'only testing for negative values are checked in the validate event
                    ElseIf i = 2 Then
                    ElseIf i = 3 Then
                    ElseIf i = 4 Then
                        ' CDbl of the text: 0 passes and -0.5 gets an error; text that cannot
                        ' convert throws and lands in the Catch below.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pMsgs.ReplaceError(i, 2, pParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next i
        Catch
            ' Any exception adds a single error prefixed "EH" rather than failing the dialog.
            pMsgs.AddError(2, "EH " & Err.Description & " Validate")
        End Try
        Return pMsgs
    End Function


    ''' <summary>
    ''' Reads parameters by the same fixed indexes as ParameterInfo, unpacking geoprocessing
    ''' variables to their values, then runs the external conversion and reports failure through
    ''' message.
    ''' </summary>
    Public Sub Execute(paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' Replaces the stored parameter definitions with this run's values (see pArray).
            pArray = paramvalues
            '------------------------------------------------------------------------------------------
            'Get the Input Dataset
            '------------------------------------------------------------------------------------------
            Dim pParam As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pInputGDB As IFeatureClass = Nothing
            Dim pQueryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer fills pInputGDB, whose dataset path becomes the first argument of
            ' the command.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputGDB, pQueryFilter)
            '------------------------------------------------------------------------------------------
            'Get the Output Feature Class
            '------------------------------------------------------------------------------------------
            pParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim outFClass As String = pGPValue.GetAsText()
            Dim env As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted with a warning only when the overwrite setting is on;
            ' otherwise the run stops with an error before anything is launched.
            If pGPUtilities.Exists(pGPValue) Then
                If env.OverwriteOutput Then
                    message.AddWarning(outFClass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            '------------------------------------------------------------------------------------------
            'Get the Use Polyline Chains paramter value
            '------------------------------------------------------------------------------------------
            pParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Both flag parameters are read through this one IGPBoolean variable, which is
            ' reassigned for Force closure below.
            Dim pISATransport As IGPBoolean = pGPValue
            Dim chains As Boolean = pISATransport.Value
            '------------------------------------------------------------------------------------------
            'Get the Force Closure parameter value
            '------------------------------------------------------------------------------------------
            pParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pISATransport = pGPValue
            Dim Closure As Boolean = pISATransport.Value
            '------------------------------------------------------------------------------------------
            'Get the tolerance parameter value
            '------------------------------------------------------------------------------------------
            pParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim tolerance As Double
            ' Tolerance stays 0 when Force closure is False; when True, non-numeric text such as
            ' an empty value gives a warning and 0.
            If Closure Then
                If Not IsNumeric(pGPValue.GetAsText) Then
                    message.AddWarning("No tolerance specified. Polylines that are not closed will be ignored")
                    tolerance = 0
                Else
                    ' Implicit string-to-Double conversion of the parameter text.
                    tolerance = pGPValue.GetAsText
                End If
            End If
            '------------------------------------------------------------------------------------------
            'Create the cmd string
            '------------------------------------------------------------------------------------------
            Dim OtherInfo As String = "Check log file for details."
            Dim ETAppName As String = "PolylinesToPolygons"
            ' Paths are wrapped in double quotes so paths with spaces stay single arguments; for
            ' example a.shp to b.shp with chains True, closure False gives PolylinesToPolygons
            ' "…a.shp" "…b.shp" True False 0.
            Dim InputDB As String = """" & UsedInGP.ET_GetDatasetPath(pInputGDB) & """"
            Dim OutFC As String = """" & outFClass & """"
            Dim cmdstring As String = ETAppName & " " & InputDB & " " & OutFC & " " & chains.ToString & " " & Closure.ToString & " " & CStr(tolerance)
            ' A False return from the runner is reported as an error; details are expected in the
            ' log file.
            Dim globalReturn As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(cmdstring)
            If globalReturn = False Then
                message.AddError(2, "Error occured in " & ETAppName & OtherInfo)
            End If
        Catch
            ' Any exception during execution becomes a single error carrying Err.Description.
            message.AddError(2, "Polylines To Polygons error: " & Err.Description)
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The ID is passed to CreateFunctionNames to build this tool's function name object.
            Dim ModuleDisplayID As Integer = 70
            Return CType(CreateFunctionNames(ModuleDisplayID), IName)
        End Get
    End Property

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1028
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the application's directory.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolylineToPolygon.xml"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog is supplied for this tool.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polylines To Polygons"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolylineToPolygon"
        End Get
    End Property

    ''' <summary>
    ''' Assignments are ignored; the getter always defers to ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)
        End Set
    End Property
End Class
#End Region
