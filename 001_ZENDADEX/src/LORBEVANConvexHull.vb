' Defines a geoprocessing tool with one input feature layer and one output feature class, and
' hands the real work to LORBEVAN_RunFunction as a "ConvexHull" command string. ParameterInfo
' fixes the two parameters by position (index 0 is the input, index 1 is the output), and both
' Validate and Execute read them by those indexes. Validate uses the input's fields to build a
' polygon schema for the output. It converts those fields for the target workspace and packs the
' result back into the output parameter. Execute finds the input feature class and handles an
' existing output according to the overwrite setting. It then builds the quoted command and
' reports failure as an error. The class fields pArray and pGPValue are shared between Validate
' and Execute.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Public Class LORBEVANConvexHull
Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the most recently unpacked parameter value. Validate overwrites it on
    ''' each loop pass, and Execute overwrites it once per parameter, so no value survives from one
    ''' call to the next.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this lazily with the parameter definitions from ParameterInfo. Execute
    ''' assigns the runtime parameter values to it, so after an Execute it holds those values
    ''' instead.
    ''' </summary>
    Dim pArray As IArray
    Dim pGPUtilities As GPUtilities = New GPUtilities

#Region "Background processing"

    ''' <summary>
    ''' The setter discards whatever is assigned, so reading the property always returns the current
    ''' result of ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
#End Region

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Convex Hull"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(69), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1037     ' The help topic ID.
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The path is built from the application's directory on every read, so the help file
            ' is expected to sit beside the running assembly.
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm" ' The name of the help file from which to display the topic.

        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANConvexHull.xml" 'The name of the metadata file.

        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANConvexHull"   'The name of the function. This name should be unique within a toolbox.
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Get the symbology associated with the parameter. This 
        ' method allows specialized chartSymbols to be used to display 
        ' feature classes in the ArcMap TOC. There is a set of interfaces 
        ' that define the chartSymbols for each geometry type. These 
        ' chartSymbols can be displayed dynamically in ArcMap in 
        ' different ways (class/unique value) based on the parameter 
        ' values for the output feature class. To require symbology, 
        ' return an array of IDisplayChartSymbol, ordered from highest 
        ' (0) to lowest. IDisplayChartSymbol is specialized from the 
        ' common interface ISymbol and is used to display the layer 
        ' in a way appropriate for its geometry type. If symbology 
        ' specific to geometry is available return it here, otherwise 
        ' return Nothing.
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Check the availability of the extension licenses. 
        ' Called on the client from the background process, and 
        ' the result is set on the client in the background process
        ' object. The check in the UI (validate) uses the 
        ' results stored in this property.
        ' Return false if a license required for this function is 
        ' unavailable.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' The order in which parameters are added is their index. Validate's Select Case
                ' and Execute's Element(0) and Element(1) depend on the input coming first and the
                ' output second. Any exception while building them makes the property return
                ' Nothing.
                Dim parameterInfo As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pFeildLayer As IGPParameterEdit

                pFeildLayer = New GPParameterClass
                With pFeildLayer
                    .DataType = New GPFeatureLayerType
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameterInfo.Add(pFeildLayer)


                pFeildLayer = New GPParameterClass
                With pFeildLayer
                    .DataType = New DEFeatureClassType
                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameterInfo.Add(pFeildLayer)
                Return parameterInfo

            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim i As Integer
        Dim pMessage As IGPMessage
        Dim pOutput_GPMessages As IGPMessages = New GPMessages
        'testing variables
        Dim pGPFtrCls As IFeatureClass = Nothing
        Try
            ' The definitions are built only once per instance; the InternalValidate call below
            ' then applies the standard rules to paramvalues using them.
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            'update the parameters 
            pOutput_GPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Initial rule handling is done.  Now check the parameter values 

            For i = 0 To pArray.Count - 1
                Dim pParam As IGPParameter = pArray.Element(i)
                Dim pInputValue As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pInputValue)
                pMessage = pOutput_GPMessages.GetMessage(i)

                ' Empty parameters are skipped entirely, so the output schema is built only after
                ' the user has supplied an output path.
                If pGPValue.IsEmpty = False Then
                    Select Case i
                        Case 0
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim _InputLayer As String = pGPValue.GetAsText
                                If _InputLayer.Contains("%") Then _InputLayer = ET_Utils.ET_DecodeVars(_InputLayer)
                            End If

                        Case 1
                            ' Text containing "%" holds variables, and these are expanded before
                            ' the path's workspace type is worked out.
                            Dim pInput_DataSet As String = pGPValue.GetAsText
                            If pInput_DataSet.Contains("%") Then pInput_DataSet = ET_Utils.ET_DecodeVars(pInput_DataSet)

                            Dim InputWorkspaceType As String = ET_DatasourceTypeDetail(pInput_DataSet)
                            ' An empty type string means the workspace kind could not be
                            ' determined. In that case no schema is built and no error is raised
                            ' for the output.
                            If InputWorkspaceType <> String.Empty Then
                                Dim pInputParameter As IGPParameter = CType(paramvalues.Element(0), IGPParameter)

                                Dim pInput As IGPValue = pGPUtilities.UnpackGPValue(pInputParameter)
                                Dim pInputTable As IDETable = pGPUtilities.DecodeDETable(pInput)
                                ' If the input cannot be decoded as a table, the jump skips every
                                ' remaining parameter and returns the messages gathered so far.
                                If pInputTable Is Nothing Then GoTo JumpEnd

                                Dim pInputFtrCls As IDEFeatureClass = pInputTable
                                Dim pOriFieldsE As IFieldsEdit = pInputTable.Fields
                                Dim pCloneFieldsEdit As IClone = pOriFieldsE
                                ' The fields are cloned so that converting them for the output
                                ' never edits the input's own field set.
                                Dim pOutputFieldsE As IFieldsEdit = pCloneFieldsEdit.Clone()
                                Dim pOutFields As IFields = Nothing
                                ' Shapefile output needs dBASE-compatible fields, and personal or
                                ' file geodatabase output uses geodatabase field rules. Any other
                                ' workspace type is reported as an error on this parameter, and
                                ' validation stops there.
                                If InputWorkspaceType = "Shapefile" Then
                                    pOutFields = UsedInGP.ET_ConvertToDbfFields2(CType(pOutputFieldsE, IFields), Nothing)
                                ElseIf InputWorkspaceType = "PGDB" Or InputWorkspaceType = "FGDB" Then
                                    Dim pValue As Boolean = True
                                    ' The name is rejected only when the check returns True and
                                    ' also clears the ByRef flag. In every other case the
                                    ' conversion goes ahead.
                                    If ET_DoesPGDBFeatureClassExist(pInput_DataSet, pValue) = True Then
                                        If pValue = False Then
                                            pOutput_GPMessages.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            GoTo JumpEnd
                                        End If
                                    End If
                                    pOutFields = ET_ConvertToPGDBFields2(CType(pOutputFieldsE, IFields))
                                Else
                                    pOutput_GPMessages.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                    GoTo JumpEnd
                                End If
                                ' If the converter returns Nothing, the output keeps the
                                ' unconverted clone of the input fields.
                                If pOutFields Is Nothing = False Then
                                    pOutputFieldsE = CType(pOutFields, IFieldsEdit)
                                End If

                                ' The output description is a clone of the current output value
                                ' with its shape type forced to polygon and the converted fields
                                ' attached. For example, a point input with fields OBJECTID, Shape
                                ' and NAME is described as a polygon class carrying those
                                ' converted fields. Packing it back into the output parameter
                                ' exposes that schema before the tool runs.
                                Dim pClone As IClone = pGPValue
                                Dim pCpDataset As IGPValue = pClone.Clone()
                                Dim pCloneF As IDEFeatureClass = CType(pCpDataset, IDEFeatureClass)
                                pCloneF.ShapeType = esriGeometryType.esriGeometryPolygon
                                Dim pOut As IDETable = pCloneF
                                pOut.Fields = pOutputFieldsE
                                Dim pOutputGPValue As IGPValue = pOut
                                pGPUtilities.PackGPValue(pOutputGPValue, pInputValue)
                            End If
                    End Select

                End If

            Next
' The target of every early exit above; the messages collected up to that point are still
' returned.
JumpEnd:

            Return pOutput_GPMessages
        Catch
            ' Any exception becomes a single error tagged "EH" and "Validate", added to the
            ' messages already collected and returned instead of rethrown.
            pOutput_GPMessages.AddError(2, ("EH " & Err.Description & " Validate"))
            Return pOutput_GPMessages
        End Try
    End Function
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFtrCls As IFeatureClass = Nothing
        Try
            ' From here on, pArray holds the runtime values rather than the parameter definitions.
            pArray = paramvalues

            'Get Input FeatureLayer1
            Dim pValue As IGPParameter = pArray.Element(0)
            pGPValue = pValue.Value
            ' Values that come in as variables are unpacked so the code below works with the
            ' actual dataset value.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            'decode the value
            Dim pQueryFilter As IQueryFilter = Nothing
            ' The feature class is returned through the ByRef argument pFtrCls; the command below
            ' builds its input path from it.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFtrCls, pQueryFilter)

            'Get Parameters 
            pValue = pArray.Element(1)
            pGPValue = pValue.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim OutputDatasetName As String = pGPValue.GetAsText()
            Dim mGPSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)

            ' An existing output is deleted only when the Geoprocessing option to overwrite output
            ' is on. Otherwise the tool stops with an error before running anything.
            If pGPUtilities.Exists(pGPValue) Then
                If mGPSettings.OverwriteOutput = True Then
                    message.AddWarning(OutputDatasetName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, OutputDatasetName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            Dim strErrorCheckLog As String = "Check log file for details."
            Dim GPToolName As String = "ConvexHull"
            ' Both paths are wrapped in double quotes (Chr(34)) so that paths containing spaces
            ' stay single tokens. For example, input parcels.shp and output hull.shp give the
            ' command: ConvexHull "parcels.shp" "hull.shp".
            Dim InputDataset As String = String.Concat(Chr(34), UsedInGP.ET_GetDatasetPath(pFtrCls), Chr(34))
            Dim OutputDataset As String = String.Concat(Chr(34), OutputDatasetName, Chr(34))
            Dim command As String = String.Concat(GPToolName, " ", InputDataset, " ", OutputDataset)
            ' LORBEVAN_RunFunction returns False on failure. Details then go to a log file rather than
            ' to these messages.
            Dim bOut As Boolean = LORBEVAN_RunFunction(command)
            ' A False result adds only a generic error that points to the log file; the function
            ' itself gives no further details here.
            If bOut = False Then
                message.AddError(2, "Error occured in " & GPToolName & strErrorCheckLog)
            End If

        Catch
            ' Any exception during execution, including a failed decode or delete, is reported as
            ' one error carrying the exception description.
            message.AddError(2, "ConvexHull error: " & Err.Description)
        End Try

    End Sub

End Class
