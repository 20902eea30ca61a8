' Defines a geoprocessing tool that takes a polygon feature layer and writes an output feature
' class, but hands the actual processing to an external runner through a command string.
' ParameterInfo builds the two parameter definitions, with the input at position 0 and the output
' at position 1. Validate keeps those definitions in pArray and checks the output workspace type.
' It also publishes the expected output schema: the input's fields, converted for the target
' format, plus an ET_Radius double field. Execute reads the same two positions back, handles an
' existing output according to the overwrite setting, and calls
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction with the tool name and quoted paths. pArray and
' pGPValue are instance fields written by both Validate and Execute.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.arcgis.Geometry
Public Class LORBEVANPolygonsToEqualAreaCircles
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Holds whichever parameter value was unpacked last; each loop pass in Validate and each
    ''' parameter read in Execute overwrites it, so it carries nothing meaningful between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with parameter definitions the first time it runs; Execute replaces it
    ''' with the run's parameter values, and a later Validate then uses those as its definitions
    ''' because it only rebuilds when the field is Nothing.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Whether the tool may run in the background is decided by ETCommon; the setter
            ' ignores assigned values, so callers cannot change it.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)
            ' do nothing
        End Set
    End Property
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polygons To Equal Area Circles"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(123)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1104
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is located next to the running application, so moving the .chm away
            ' from the install folder breaks help lookup.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolygonsToEqualAreaCircles.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolygonsToEqualAreaCircles"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the tool with the standard geoprocessing dialog.
            IGPFunction_DialogCLSID = Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        IGPFunction_GetRenderer = Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool always reports itself licensed, so licensing never disables it.
        IGPFunction_IsLicensed = True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Data element
            Try
                ' Parameter order is significant: Validate and Execute read the input at index 0
                ' and the output at index 1 by position, so reordering these Adds breaks both.
                Dim paramvar As IArray = New ArrayClass()
                ' First parameter: Input feature dataset
                Dim inpfeaturedata As IGPParameterEdit = New GPParameterClass
                With inpfeaturedata
                    ' The domain limits the accepted input layers to polygon geometry.
                    Dim featTypes As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                    featTypes.AddType(esriGeometryType.esriGeometryPolygon)
                    .DataType = New GPFeatureLayerType
                    .Domain = featTypes
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramvar.Add(inpfeaturedata)

                ' Second parameter: Output feature class
                Dim outfeaturedata As IGPParameterEdit = New GPParameterClass
                With outfeaturedata
                    .DataType = New DEFeatureClassType
                    ' Starts as an empty feature class description; Validate later packs the
                    ' derived schema into this output value.
                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramvar.Add(outfeaturedata)

                Return paramvar
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim messages As IGPMessages = New GPMessagesClass
        Try
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            'Run the internal validate first
            messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim outParam As IGPParameter
            Dim gpOutput As IGPParameter
            Dim outputPath As String
            Dim sFormat As String
            Dim message As IGPMessage
            Dim success As Boolean
            Dim length As Long
            Dim clone As IClone
            Dim field As IFieldEdit
            Dim fieldsEdit As IFieldsEdit
            Dim fieldsEditClone As IFieldsEdit
            For i As Integer = 0 To pArray.Count - 1
                outParam = pArray.Element(i)
                gpOutput = paramvalues.Element(i)
                'Unpack value based on type
                pGPValue = pGPUtilities.UnpackGPValue(gpOutput)
                message = messages.GetMessage(i)

                ' Empty values are skipped, so no schema is derived until the user has entered
                ' something.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        '0 input feature dataset
                        If pGPUtilities.Exists(pGPValue) Then
                            outputPath = pGPValue.GetAsText
                            If outputPath.Contains("%") Then outputPath = ET_Utils.ET_DecodeVars(outputPath)
                        End If
                    ElseIf i = 1 Then
                        '1 output feature class
                        'Decode any ET GP environment variables (like %scratchWorkspace%\MyOutput) if found in the string
                        outputPath = pGPValue.GetAsText
                        ' Percent-delimited variables are expanded before the path is classified,
                        ' so an unexpanded variable does not make the format lookup fail.
                        If outputPath.Contains("%") Then outputPath = ET_Utils.ET_DecodeVars(outputPath)
                        'Toolbox geoprocessor passes empty strings instead of nothing
                        sFormat = UsedInGP.ET_DatasourceTypeDetail(outputPath)
                        ' An empty format string means the output path was not classified, and the
                        ' schema step is skipped for this pass.
                        If Not sFormat = String.Empty Then
                            Dim inputFC As IDETable
                            Dim inParameter As IGPParameter
                            Dim inputFeatures As IGPValue
                            ' The input is read straight from paramvalues at index 0. If it cannot
                            ' be decoded as a table, for example because it has not been set yet,
                            ' the loop ends and the internal validation messages stand.
                            inParameter = paramvalues.Element(0)
                            inputFeatures = pGPUtilities.UnpackGPValue(inParameter)
                            inputFC = pGPUtilities.DecodeDETable(inputFeatures)
                            If inputFC Is Nothing Then Exit For

                            Dim deFeatureClass As IDEFeatureClass = inputFC
                            Dim fields As IFields = inputFC.Fields
                            fieldsEdit = fields
                            clone = fieldsEdit
                            ' Working on a clone keeps the later field additions out of the
                            ' input's own description.
                            fieldsEditClone = clone.Clone()
                            Dim convFields As IFields = Nothing
                            ' Shapefile outputs get dBASE-compatible fields; personal and file
                            ' geodatabase outputs are first checked for a usable name; any other
                            ' format is rejected as an error on the output parameter.
                            If sFormat = "Shapefile" Then
                                convFields = UsedInGP.ET_ConvertToDbfFields2(CType(fieldsEditClone, IFields), Nothing)
                            ElseIf sFormat = "PGDB" Or sFormat = "FGDB" Then
                                success = True
                                ' The existence check reports its verdict through success by
                                ' reference; a name counts as unusable only when the call returns
                                ' True and sets success to False.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(outputPath, success) Then
                                    If Not success Then
                                        messages.ReplaceError(i, 2, outParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                convFields = UsedInGP.ET_ConvertToPGDBFields2(CType(fieldsEditClone, IFields))
                            Else
                                messages.ReplaceError(i, 2, outParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' The converted field set replaces the clone only when conversion
                            ' produced one; otherwise the unconverted clone is used.
                            If Not convFields Is Nothing Then fieldsEditClone = convFields
                            ' FindField returns -1 when the field is absent, so ET_Radius is added
                            ' once and repeated validation passes do not duplicate it. For
                            ' example, input fields OBJECTID, Shape and Name yield an output
                            ' schema of OBJECTID, Shape, Name and ET_Radius.
                            length = fieldsEditClone.FindField("ET_Radius")
                            If length = -1 Then
                                field = New Field
                                field.Name = "ET_Radius"
                                field.Type = esriFieldType.esriFieldTypeDouble
                                fieldsEditClone.AddField(field)
                            End If
                            ' The output value is cloned so that the version with the polygon
                            ' shape type and new fields is a separate object before it is packed
                            ' back.
                            clone = pGPValue
                            Dim gpvalue As IGPValue = clone.Clone()
                            Dim defeature As IDEFeatureClass = gpvalue
                            defeature.ShapeType = esriGeometryType.esriGeometryPolygon
                            Dim detable As IDETable = defeature
                            detable.Fields = fieldsEditClone
                            gpvalue = detable

                            ' Packing the edited description into the output parameter lets later
                            ' tools in a model see the output schema before this tool has run.
                            pGPUtilities.PackGPValue(gpvalue, gpOutput)
                        End If
                    End If
                End If
            Next
            IGPFunction_Validate = messages
        Catch
            ' Any exception is turned into an error message instead of propagating, and the
            ' messages gathered so far are still returned.
            messages.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction_Validate = messages
        End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim inputFC As IFeatureClass = Nothing
        Try
            ' From here on pArray holds the runtime values, not the definitions built by
            ' ParameterInfo.
            pArray = paramvalues

            Dim gpParameter As IGPParameter
            gpParameter = pArray.Element(0)
            pGPValue = gpParameter.Value
            ' Model variables wrap the real value, so they are unpacked first to reach the layer
            ' or path itself.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' DecodeFeatureLayer fills inputFC by reference; the decoded class is used only to
            ' obtain its dataset path for the command line.
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFC, Nothing)
            gpParameter = pArray.Element(1)
            pGPValue = gpParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim outputFC As String = pGPValue.GetAsText()

            Dim GPenvMgr As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when the geoprocessing overwrite option is on;
            ' otherwise the run stops with an error before the external call.
            If pGPUtilities.Exists(pGPValue) Then
                If GPenvMgr.OverwriteOutput Then
                    message.AddWarning(outputFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            Dim success As Boolean
            Dim commandarg As String
            Dim msg4 As String = "Check log file for details."
            Dim toolname As String = "PolygonsToEqualAreaCircles"
            ' Both paths are wrapped in double quotes so paths containing spaces stay single
            ' arguments, for example: PolygonsToEqualAreaCircles "C:\in data\a.shp"
            ' "C:\out\b.shp".
            Dim inFCPath As String = """" & UsedInGP.ET_GetDatasetPath(inputFC) & """"
            Dim outFCpath As String = """" & outputFC & """"
            commandarg = toolname & " " & inFCPath & " " & outFCpath
            ' The external runner does the processing and reports only success or failure, so the
            ' details of any failure must be looked for in its log.
            success = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(commandarg)

            If Not success Then message.AddError(2, "Error occured in " & toolname & msg4)
        Catch
            ' Errors from parameter decoding, deletion or the runner call are reported as messages
            ' instead of being rethrown to the geoprocessor.
            message.AddError(2, "Features To Bounding Circles error: " & Err.Description)
        End Try
    End Sub
End Class
