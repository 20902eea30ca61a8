' Builds the thinning tool's four parameters in a fixed order: input point layer, output feature
' class, tolerance and an optional link dataset. Execute and Validate read them by that index.
' Execute unpacks each value and clears or refuses existing outputs according to the overwrite
' setting. It then hands one quoted command string to LORBEVAN_RunVELVONO. Validate runs the
' standard checks first, then builds schemas the dialog can show: the output copies the input's
' shape type and gains an ET_Count field, and the link dataset is polyline with ET_ID and ET_Link
' fields. pArray and pGPValue are shared fields that each step overwrites, so neither holds a
' stable value between calls.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports ZENDADEX.ETCommon
''' <summary>
''' This is a geoprocessing tool that gathers and checks paths and a tolerance. It passes the
''' thinning itself as a command line to LORBEVAN_RunVELVONO, and Validate derives the output and link
''' schemas for the tool dialog.
''' </summary>
Public Class LORBEVANThinPoints
	Implements IGPFunction, IGPToolBackground


#Region "Class Level Declarations"

    ''' <summary>
    ''' Scratch holder reused for each parameter in turn, in both Execute and Validate, so its value
    ''' reflects only the most recent unpack.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
	''' <summary>
	''' Execute sets this to the incoming values, and Validate builds it from ParameterInfo only
	''' when it is still Nothing, so Validate may compare against the array Execute last saw.
	''' </summary>
	Private pArray As IArray

	''' <summary>
	''' One helper instance does every unpack, decode, existence test, delete and internal
	''' validation in this class.
	''' </summary>
	Private pGPUtilities As GPUtilities = New GPUtilitiesClass

#End Region

#Region "IGPFunction Implementations"

	''' <summary>
	''' No license check is made, so the tool is always reported as runnable.
	''' </summary>
	Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
		Return True ' Return true if the tool can execute, false if it cannot
	End Function


	Private ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
		Get
			Return "Thin (Generalize) Points"
		End Get
	End Property

	Private ReadOnly Property Name() As String Implements IGPFunction.Name
		Get
			Return "LORBEVANThinPoints"
		End Get
	End Property

    ''' <summary>
    ''' The help file is looked up in the running application's own directory, not beside the tool's
    ''' metadata.
    ''' </summary>
    Private ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

	Private ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
		Get
			Return 1133
		End Get
	End Property

	''' <summary>
	''' Each read builds a fresh array of new parameter objects. The position of each parameter (0
	''' to 3) is the contract Execute and Validate rely on, so reordering here breaks both.
	''' </summary>
	Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
		Get
			Dim parameterArray As IArray
			Dim outType As IGPFeatureClassDomain
			Dim pParameterUID As UID = New UIDClass
			Try
				pParameterUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
				'Next initialize the parameter array
				parameterArray = New ESRI.ArcGIS.esriSystem.Array

				Dim parameter As IGPParameterEdit
				'Input Dataset parameter
				parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
				' The domain limits the input to point geometry, so line or polygon layers are
				' rejected by the dialog before Execute runs.
				outType = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomainClass
				outType.AddType(esriGeometryType.esriGeometryPoint)
				parameter.DataType = New GPFeatureLayerType
				parameter.Domain = outType
				parameter.Value = New GPFeatureLayer
				parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
				parameter.DisplayName = "Input Dataset"
				parameter.Name = "input_dataset"
				parameter.Enabled = True
				parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
				parameterArray.Add(parameter)

				' Output feature class
				parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' The output's value starts as an empty feature class element; Validate later
                ' replaces it with a clone carrying the derived shape type and fields.
                parameter.DataType = New DEFeatureClassTypeClass

                parameter.Value = New DEFeatureClass

                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter)

                'Tolerance parameter
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' A double with no domain, so negatives pass the type check and are caught only by
                ' the explicit test in Validate.
                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleTypeClass
                parameter.Value = New ESRI.ArcGIS.Geoprocessing.GPDoubleClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Tolerance"
                parameter.Enabled = True
                parameter.Name = "tolerance"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter)

                ' Link dataset
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                parameter.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassTypeClass
                parameter.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClassClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Link Dataset"
                parameter.Enabled = True
                parameter.Name = "Link_Dataset"
                ' Optional, so it may be empty; Validate skips empty values, and no link schema is
                ' derived then.
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(parameter)

                ' Return parameter array 
                Return parameterArray
            Catch
                ' Any failure while building parameters yields Nothing instead of a partial array.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads parameters by fixed position, resolving variables to concrete values before each use.
    ''' Nothing is written to disk by this method apart from deleting existing outputs; the work
    ''' itself is delegated to an external runner through a single command string.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Dim Tolerance As Double
        Dim inputFeatureLayer As IFeatureClass = Nothing
        Dim gPParameter As IGPParameter
        Dim outputPath As String
        Dim pTopFolder As String = String.Empty

        Try
            ' Get the input FeatureLayer/feaureclass
            pArray = paramvalues
            gPParameter = pArray.Element(0)
            pGPValue = gPParameter.Value
            Dim success As Boolean
            Dim GPSets As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings
            Dim CleanPolylinecommand As String
            Dim InputPath As String
            Dim lineOrPoly As String
            Dim LinkPath As String
            Dim ToolPath As String
            Dim outPoint As String
            Dim commandline As String
            Dim pQueryFilter As IQueryFilter
            ' Model variables wrap the real value, so each read unpacks first; a plain value
            ' passes through unchanged.
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pQueryFilter = Nothing
            ' Only the decoded feature class is used later, via its dataset path. The query filter
            ' returned here is not carried into the command, so the runner reads the whole
            ' dataset.
            Call pGPUtilities.DecodeFeatureLayer(pGPValue, inputFeatureLayer, pQueryFilter)

            ' Get the output Featureclass path
            gPParameter = pArray.Element(1)
            pGPValue = gPParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            outputPath = pGPValue.GetAsText
            'If overwrite output is enabled, then delete if the output dataset already exists
            GPSets = envMgr

            ' Overwriting depends on the environment's OverwriteOutput setting. When it is off,
            ' an error message is added and the tool stops.
            If pGPUtilities.Exists(pGPValue) Then
                ' With overwrite on, the existing dataset is deleted now, before the runner
                ' starts. With it off, the tool ends with an error and no command runs; because
                ' the output check comes first, the link check is not reached either.
                If GPSets.OverwriteOutput Then
                    message.AddWarning(outputPath & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputPath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If
            'Get the Tolerance value
            gPParameter = pArray.Element(2)
            pGPValue = gPParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The text is converted to Double on assignment; text that is not a number raises an
            ' exception, which lands in the Catch below.
            Tolerance = pGPValue.GetAsText

            ' Get the Link Dataset path
            gPParameter = pArray.Element(3)
            pGPValue = gPParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            LinkPath = pGPValue.GetAsText

            ' Same overwrite rule as the output, applied to the link dataset.
            If pGPUtilities.Exists(pGPValue) Then
                If GPSets.OverwriteOutput Then
                    message.AddWarning(LinkPath & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, LinkPath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            ToolPath = "Check log file for details."
            CleanPolylinecommand = "CleanPolylines"

            ' Every path is wrapped in double quotes so paths with spaces stay one argument on the
            ' command line.
            InputPath = """" & UsedInGP.ET_GetDatasetPath(inputFeatureLayer) & """"
            outPoint = """" & outputPath & """"
            lineOrPoly = """" & LinkPath & """"
            ' Arguments are space separated in the order command, input, output, tolerance, link.
            ' For example, with tolerance 5 this gives: CleanPolylines "C:\in.shp" "C:\out.shp" 5
            ' "C:\link.shp". The tolerance is turned back into text with the current culture's
            ' number format.
            commandline = CleanPolylinecommand & " " & InputPath & " " & outPoint & " " & Tolerance & " " & lineOrPoly

            ' The runner reports only success or failure, so on failure the message just points
            ' the user to the log.
            success = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(commandline)
            If Not success Then
                message.AddError(2, "Error occured in " & CleanPolylinecommand & ToolPath)
            End If
        Catch ex As Exception
            ' Errors from any step above, including unpacking or the number conversion, end up
            ' here as one generic error message.
            message.AddError(2, "Thin Points error: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Returns messages indexed by parameter position. Along the way it repacks the output and link
    ''' values with derived schemas, so the dialog and any model that chains this tool can see their
    ''' fields before Execute runs.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Dim pGPMessage As IGPMessage
        Dim validateMessages As IGPMessages = New GPMessagesClass
        Dim pParam As IGPParameter
        Dim pParamValue As IGPParameter

        Try
            '// update the parameters in parameter info
            If pArray Is Nothing Then pArray = Me.ParameterInfo
            ' The standard checks fill one message per parameter. The custom checks below only
            ' replace a message at index i, so message order must match parameter order.
            validateMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim pGPOutput As IGPValue
            Dim pGPOutput1 As IGPValue
            For i As Integer = 0 To pArray.Count - 1
                pParam = pArray.Element(i)
                pParamValue = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParamValue)
                pGPMessage = validateMessages.GetMessage(i)
                ' Blank parameters get no custom checks, so an unset output or link keeps whatever
                ' InternalValidate reported.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim gpFullPathInput As String = pGPValue.GetAsText
                            If gpFullPathInput.Contains("%") Then
                                gpFullPathInput = ET_Utils.ET_DecodeVars(gpFullPathInput)
                            End If
                        End If
                    ElseIf i = 1 Then
                        Dim gpFullPathOutput As String = pGPValue.GetAsText
                        If gpFullPathOutput.Contains("%") Then
                            gpFullPathOutput = ET_Utils.ET_DecodeVars(gpFullPathOutput)
                        End If
                        ' An empty format means the path is not yet recognised, so only this
                        ' parameter is skipped and the loop goes on.
                        Dim outFormat As String = UsedInGP.ET_DatasourceTypeDetail(gpFullPathOutput)
                        If outFormat = String.Empty Then
                            GoTo nextParam
                        End If

                        ' Then , if output ws is ShapefileWorkspace , need to determine whether fields of input table conform ArcView's standards
                        Dim pFCDEField As IGPParameter = paramvalues.Element(0)
                        Dim pGPFCDEvalue As IGPValue = pGPUtilities.UnpackGPValue(pFCDEField)
                        Dim inputdetable As IDETable
                        Dim inputdefeatureclass As IDEFeatureClass
                        Dim inputpfieldsedit As IFieldsEdit
                        ' If the input cannot be decoded as a table, control jumps past the loop.
                        ' Later parameters, including the tolerance check, are then not examined
                        ' in this pass.
                        inputdetable = pGPUtilities.DecodeDETable(pGPFCDEvalue)
                        If inputdetable Is Nothing Then
                            GoTo line1
                        End If
                        inputdefeatureclass = inputdetable
                        inputpfieldsedit = inputdetable.Fields
                        Dim pClone As IClone = inputpfieldsedit
                        ' The input's fields are cloned so the conversions and the added ET_Count
                        ' change a copy, never the input's own schema.
                        Dim outFieldArray2 As IFieldsEdit = pClone.Clone
                        Dim outFields As IFields = Nothing
                        ' Shapefile output gets fields converted to DBF limits, while personal and
                        ' file geodatabases get geodatabase conversion; any other format is
                        ' rejected with an error.
                        If outFormat = "Shapefile" Then
                            Dim outFieldArray As IFields = outFieldArray2
                            Dim fieldNameMap As Dictionary(Of String, String) = Nothing
                            outFields = UsedInGP.ET_ConvertToDbfFields2(outFieldArray, fieldNameMap)
                        Else
                            If outFormat = "PGDB" Or outFormat = "FGDB" Then
                                Dim pExists As Boolean = True
                                ' An error is set only when the call succeeds and leaves its flag
                                ' False. If the call itself returns False, no error is raised and
                                ' conversion proceeds.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(gpFullPathOutput, pExists) Then
                                    If Not pExists Then
                                        'set error
                                        validateMessages.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        GoTo line1
                                    End If
                                End If
                                Dim outFieldArray As IFields = outFieldArray2
                                outFields = UsedInGP.ET_ConvertToPGDBFields2(outFieldArray)
                            Else
                                'set error
                                validateMessages.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                GoTo line1
                            End If

                        End If
                        ' If a conversion returns Nothing, the unconverted clone is used as is.
                        If Not outFields Is Nothing Then
                            outFieldArray2 = outFields
                        End If

                        Dim addField As IFieldEdit
                        Dim inFieldIndex As Long

                        Const LinkNumberField As String = "ET_Count"
                        ' The count field is added only when missing. For example, input fields
                        ' OBJECTID, Shape and NAME gain ET_Count, while an input that already has
                        ' ET_Count keeps a single copy.
                        inFieldIndex = outFieldArray2.FindField(LinkNumberField)
                        If (inFieldIndex = -1) Then
                            addField = New Field
                            addField.Name = LinkNumberField
                            addField.Type = esriFieldType.esriFieldTypeInteger
                            outFieldArray2.AddField(addField)
                        End If

                        Dim pOutPointsGPEnumVar As IDEFeatureClass
                        ' The current output value is cloned, typed as a feature class and given
                        ' the input's shape type and the new fields. PackGPValue then writes it
                        ' back into the parameter the dialog holds.
                        pClone = pGPValue
                        pGPOutput = pClone.Clone
                        pOutPointsGPEnumVar = pGPOutput
                        pOutPointsGPEnumVar.ShapeType = inputdefeatureclass.ShapeType
                        inputdetable = pOutPointsGPEnumVar
                        inputdetable.Fields = outFieldArray2
                        pGPOutput = inputdetable
                        pGPUtilities.PackGPValue(pGPOutput, pParamValue)
                    ElseIf i = 2 Then
                        ' Zero is accepted and only values below zero are flagged. Non-numeric
                        ' text makes CDbl throw, which is reported by the Catch at the end.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            validateMessages.ReplaceError(i, 2, pParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 3 Then
                        Dim LinkPath As String = pGPValue.GetAsText
                        If LinkPath.Contains("%") Then
                            LinkPath = ET_Utils.ET_DecodeVars(LinkPath)
                        End If
                        ' Repeats the output's format handling for the link path, against the same
                        ' input fields.
                        Dim LinkFormat As String = UsedInGP.ET_DatasourceTypeDetail(LinkPath)
                        If LinkFormat = String.Empty Then
                            GoTo nextParam
                        End If
                        ' Then , if output ws is ShapefileWorkspace , need to determine whether fields of input table conform ArcView's standards
                        Dim pFCDEField As IGPParameter = paramvalues.Element(0)
                        Dim pGPFCDEvalue As IGPValue = pGPUtilities.UnpackGPValue(pFCDEField)
                        Dim inputdetable As IDETable
                        inputdetable = pGPUtilities.DecodeDETable(pGPFCDEvalue)
                        If inputdetable Is Nothing Then
                            GoTo line1
                        End If
                        Dim inputpfieldsedit As IFieldsEdit = inputdetable.Fields
                        Dim pClone As IClone = inputpfieldsedit
                        Dim outFieldArray2 As IFieldsEdit = pClone.Clone
                        Dim outFields As IFields = Nothing
                        If LinkFormat = "Shapefile" Then
                            Dim outFieldArray As IFields = outFieldArray2
                            Dim fieldNameMap As Dictionary(Of String, String) = Nothing
                            outFields = UsedInGP.ET_ConvertToDbfFields2(outFieldArray, fieldNameMap)
                        Else
                            If LinkFormat = "PGDB" Or LinkFormat = "FGDB" Then
                                Dim pExists As Boolean = True
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(LinkPath, pExists) Then
                                    If Not pExists Then
                                        'set error
                                        validateMessages.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        GoTo line1
                                    End If
                                End If
                                Dim outFieldArray As IFields = outFieldArray2
                                outFields = UsedInGP.ET_ConvertToPGDBFields2(outFieldArray)
                            Else
                                'set error
                                validateMessages.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                GoTo line1
                            End If
                        End If

                        If Not outFields Is Nothing Then
                            outFieldArray2 = outFields
                        End If

                        Dim addField As IFieldEdit
                        Dim inFieldIndex As Long

                        ' Each of the two link fields is added only when the converted field set
                        ' lacks it, so re-validating never duplicates them.
                        Const LinkIDField As String = "ET_ID"
                        inFieldIndex = outFieldArray2.FindField(LinkIDField)
                        If (inFieldIndex = -1) Then
                            addField = New Field
                            addField.Name = LinkIDField
                            addField.Type = esriFieldType.esriFieldTypeInteger
                            outFieldArray2.AddField(addField)
                        End If
                        Const LinkPointField As String = "ET_Link"
                        inFieldIndex = outFieldArray2.FindField(LinkPointField)
                        If (inFieldIndex = -1) Then
                            addField = New Field
                            addField.Name = LinkPointField
                            addField.Type = esriFieldType.esriFieldTypeInteger
                            outFieldArray2.AddField(addField)
                        End If
                        Dim pOutLinkGPEnumVar As IDEFeatureClass

                        pClone = pGPValue
                        pGPOutput1 = pClone.Clone
                        pOutLinkGPEnumVar = pGPOutput1
                        ' The link schema is always polyline, unlike the output, which follows the
                        ' input's shape type.
                        pOutLinkGPEnumVar.ShapeType = esriGeometryType.esriGeometryPolyline
                        inputdetable = pOutLinkGPEnumVar
                        inputdetable.Fields = outFieldArray2
                        pGPOutput1 = pOutLinkGPEnumVar
                        pGPUtilities.PackGPValue(pGPOutput1, pParamValue)
                    End If
                End If
' Skipping here continues with the next parameter, whereas line1 below leaves the loop altogether.
nextParam:
            Next
line1:

        Catch
            ' Exceptions from any step, including the tolerance conversion, are appended as a
            ' general error, not tied to the parameter that failed.
            validateMessages.AddError(2, "EH " & Err.Description & " Validate")
        End Try
        ' Return the messages in validateMessages
        Return validateMessages
    End Function

#End Region

    '-------------------- enable Background execute -------------------------------------
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            'determine whether tool supports background execution
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Private ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The fixed number selects this tool's entry in LORBEVANUtils.CreateFunctionNames.
            Dim fnNo As Integer = 72
            Return LORBEVANUtils.CreateFunctionNames(fnNo)
        End Get
    End Property
    Private ReadOnly Property HorizontalBar As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' A bare file name, not a full path like the help file.
    ''' </summary>
    Private ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANThinPoints.xml"
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing here means no custom dialog class is supplied.
    ''' </summary>
    Private ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
End Class
