' Defines a geoprocessing tool that reads a point feature layer, an output feature class path and
' an optional non-negative search distance, then passes them as one command string to an external
' runner. ParameterInfo defines the three parameters, and both Validate and Execute rely on that
' order: index 0 is the input, 1 the output and 2 the distance. Validate previews the output
' schema for the dialog. It gives the output polyline shapes and the input fields, converted for
' the output workspace type, plus four result fields. Execute handles an existing output according
' to the overwrite setting, builds a quoted command line and reports only whether the runner
' succeeded. The pArray and pGPValue members are shared between these methods, and Execute
' replaces pArray with the runtime values.
#Region "Imports"
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Collections.Generic
#End Region

Public Class LORBEVANClosestFeatureDistance
    Implements IGPFunction, IGPToolBackground

#Region "Class Constructor"
    Public Sub New()

    End Sub
#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Scratch holder for the parameter value being examined; Validate and Execute overwrite it for
    ''' each parameter in turn.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate call, then replaced by the runtime parameter
    ''' values at the start of Execute, so later Validate calls reuse whatever array it holds.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utility object shared by both methods to unpack, pack, decode, test for existence of and
    ''' delete geoprocessing values.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
#End Region

#Region "IGPFunction Members"
    ''' <summary>
    ''' Background execution is decided by ETCommon.ET_AllowBackground on every read; the setter is
    ''' empty, so assigned values have no effect.
    ''' </summary>
    Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Closest Feature Distance"
        End Get
    End Property
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(126), IName)
        End Get
    End Property
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1018
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The compiled help file is looked up in the directory of the running application, not
            ' in a path configured elsewhere.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANClosestFeatureDistance.xml"
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANClosestFeatureDistance"
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the tool with the standard dialog built from ParameterInfo.
            Return Nothing
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed unconditionally, so no license check guards Execute.
        Return True
    End Function
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any exception while building the definitions returns Nothing rather than a partly
            ' filled array.
            Try
                'Array to store parameters in
                Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                'Feature Layer Parameter
                Dim pFeatureClassType As IGPFeatureClassDomain
                'Parameter
                Dim parameter As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' The domain limits the first parameter to point feature layers.
                pFeatureClassType = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomainClass
                'I.Input dataset of point type 
                pFeatureClassType.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                parameter.Domain = pFeatureClassType
                parameter.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(parameter)
                'Output feature class
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' A DEFeatureClass value lets Validate pack a schema description into this
                ' parameter before the output exists.
                parameter.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                parameter.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(parameter)
                'Search distance
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                parameter.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Search distance"
                parameter.Enabled = True
                parameter.Name = "search_distance"
                ' Optional, so it may be empty; Execute then sends a distance of 0.
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(parameter)
                Return pArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        'Set up a variable for a generic geoprocessing message
        Dim pMessages As IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessages
        Dim pMessage As IGPMessage
        'Add code to check the input parameter and modify a value or a message.
        'The messages collection initially contains information from inputs that have 
        'already been determined invalid by the tool. 
        Try
            'Internal validation on all fields
            'Reset the array of parameters and then run Internal Validate
            Dim InputFileName As String
            Dim OutputFileName As String
            Dim outPutType As String
            Dim Index As Long
            Dim pclone As IClone
            Dim pTable As IDETable
            Dim pFieldEdit As IFieldEdit
            Dim pSourceFieldsEdit As IFieldsEdit
            Dim pFieldsEdit As IFieldsEdit
            Dim pDeletedFields As IFields
            Dim pOutDEFeatureClass As IDEFeatureClass
            Dim pDEFeatureClass As IDEFeatureClass
            Dim pGPFeatureClass As IGPValue
            Dim pOutGPFeatureClass As IGPValue
            Dim pInValue As IGPParameter
            Dim pExist As Boolean
            Dim pOutFields As IFields
            Dim pGPFields As Dictionary(Of String, String)
            ' Definitions are built only once and then reused from the member field.
            If pArray Is Nothing Then pArray = ParameterInfo

            'Call the standard internal validate that underpins the tool dialog behavior
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Assumes the definition array and paramvalues have the same length and order.
            For i As Integer = 0 To pArray.Count - 1
                Dim pDeparam As IGPParameter = CType(pArray.Element(i), IGPParameter)
                Dim pParam As IGPParameter = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pParam)
                pMessage = pMessages.GetMessage(i)
                ' An empty value skips the custom checks and keeps the message from internal
                ' validation.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            InputFileName = pGPValue.GetAsText
                            If InputFileName.Contains("%") Then
                                ' Paths containing a percent sign are passed through ET_DecodeVars
                                ' before use.
                                InputFileName = ET_Utils.ET_DecodeVars(InputFileName)
                            End If
                        End If
                    ElseIf i = 1 Then
                        OutputFileName = pGPValue.GetAsText
                        If OutputFileName.Contains("%") Then OutputFileName = ET_Utils.ET_DecodeVars(OutputFileName)
                        'check outputtype
                        outPutType = UsedInGP.ET_DatasourceTypeDetail(OutputFileName)
                        If outPutType <> String.Empty Then
                            pInValue = paramvalues.Element(0)
                            pGPFeatureClass = pGPUtilities.UnpackGPValue(pInValue)
                            pTable = pGPUtilities.DecodeDETable(pGPFeatureClass)
                            ' If the input cannot be decoded yet, Exit For also skips the distance
                            ' check at index 2.
                            If pTable Is Nothing Then Exit For
                            pDEFeatureClass = CType(pTable, IDEFeatureClass)
                            pSourceFieldsEdit = CType(pTable.Fields, IFieldsEdit)
                            pclone = pSourceFieldsEdit
                            ' The field set is cloned so that converting and adding fields never
                            ' alters the input layer's own schema.
                            pFieldsEdit = CType(pclone.Clone, IFieldsEdit)
                            pDeletedFields = Nothing
                            If outPutType = "Shapefile" Then
                                pOutFields = pFieldsEdit
                                pGPFields = Nothing
                                ' For shapefiles the fields are converted to dBASE rules; whatever
                                ' the helper returns, if not Nothing, becomes the working field
                                ' set below.
                                pDeletedFields = UsedInGP.ET_ConvertToDbfFields2(pOutFields, pGPFields)
                            ElseIf outPutType = "PGDB" Or outPutType = "FGDB" Then
                                ' Preset to True, so the name is rejected only when the helper
                                ' both returns True and leaves this flag False.
                                pExist = True
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(OutputFileName, pExist) Then
                                    If Not pExist Then
                                        pMessages.ReplaceError(i, CType(2, esriGPMessageType), pDeparam.DisplayName & " Cannot use the name " _
                                                               & "specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pOutFields = pFieldsEdit
                                pDeletedFields = UsedInGP.ET_ConvertToPGDBFields2(pOutFields)
                            Else
                                ' Any workspace type other than Shapefile, PGDB or FGDB is
                                ' rejected, and validation stops here.
                                pMessages.ReplaceError(i, CType(2, esriGPMessageType), pDeparam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            If Not pDeletedFields Is Nothing Then
                                pFieldsEdit = CType(pDeletedFields, IFieldsEdit)
                            End If

                            ' Each of the four result fields is added only if FindField cannot
                            ' find that name, so a same-named input field keeps its own type.
                            ' ET_From and ET_To are integers; ET_Length and ET_Angle are doubles.
                            Index = pFieldsEdit.FindField("ET_From")
                            If Index = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name_2 = "ET_From"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeInteger
                                pFieldsEdit.AddField(pFieldEdit)
                            End If
                            Index = pFieldsEdit.FindField("ET_To")
                            If Index = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name_2 = "ET_To"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeInteger
                                pFieldsEdit.AddField(pFieldEdit)
                            End If

                            Index = pFieldsEdit.FindField("ET_Length")
                            If Index = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name_2 = "ET_Length"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble
                                pFieldsEdit.AddField(pFieldEdit)
                            End If

                            Index = pFieldsEdit.FindField("ET_Angle")
                            If Index = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name_2 = "ET_Angle"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble
                                pFieldsEdit.AddField(pFieldEdit)
                            End If

                            ' The output schema starts from a clone of the output's own value,
                            ' which pGPValue holds at index 1. Its shape is then forced to
                            ' polyline and its fields are replaced with the prepared set.
                            pclone = pGPValue
                            pOutGPFeatureClass = CType(pclone.Clone, IGPValue)
                            pOutDEFeatureClass = CType(pOutGPFeatureClass, IDEFeatureClass)
                            pOutDEFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                            pTable = CType(pOutDEFeatureClass, IDETable)
                            pTable.Fields = CType(pFieldsEdit, IFields)
                            pOutGPFeatureClass = CType(pTable, IGPValue)
                            ' Packing the schema back into parameter 1 makes the previewed fields
                            ' and geometry visible to the dialog and to chained tools.
                            pGPUtilities.PackGPValue(pOutGPFeatureClass, pParam)
                        End If
                    ElseIf i = 2 Then
                        ' Zero is accepted. Text that CDbl cannot convert throws and lands in the
                        ' Catch below as an "EH" error.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pMessages.ReplaceError(i, CType(2, esriGPMessageType), pDeparam.DisplayName & ":  Negative values are not allowed!")
                        End If

                    End If
                End If
            Next i
            Return pMessages
        Catch
            ' Any exception adds one error carrying the runtime description, and the messages
            ' gathered so far are still returned.
            pMessages.AddError(2, "EH " + Err.Description + " Validate")
            Return pMessages
        End Try
    End Function
    ''' <summary>
    ''' Reads the three parameters by position, unpacks any that are geoprocessing variables,
    ''' prepares the output location, and runs the external command.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim searchDistance As Double
        Dim pInputInFeatureClass As IFeatureClass = Nothing
        Dim outputFeatureClass As String
        Try
            pArray = paramvalues
            'get the input feature and variables
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The decoded feature class is needed later only to obtain the dataset path placed in
            ' the command.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputInFeatureClass, Nothing)
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            outputFeatureClass = pGPValue.GetAsText()
            Dim sDp As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted after a warning when overwrite is enabled; otherwise
            ' an error is added and the command never runs.
            If pGPUtilities.Exists(pGPValue) Then
                If sDp.OverwriteOutput Then
                    message.AddWarning(outputFeatureClass + " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputFeatureClass + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If


            'Parameter 3: search distance
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Empty or non-numeric text becomes 0.0. For example, "" gives 0 and "250" gives 250.
            If IsNumeric(pGPValue.GetAsText()) Then
                searchDistance = CDbl(pGPValue.GetAsText())
            Else
                searchDistance = 0.0
            End If

            'Execute ClosestFeatureDistance
            Dim checkLogFile As String = "Check log file for details."
            Dim sCOM As String = "ClosestFeatureDistance"
            ' The paths are wrapped in double quotes so spaces survive in the command line, while
            ' the distance is left unquoted. For example, the result is: ClosestFeatureDistance
            ' "in.shp" "out.shp" 250.
            Dim input As String = """" + UsedInGP.ET_GetDatasetPath(pInputInFeatureClass) + """"
            Dim outFile As String = """" + outputFeatureClass + """"
            ' CStr formats the distance using the current culture, so the decimal separator
            ' follows the machine's locale.
            Dim cmdText As String = sCOM + " " + input + " " + outFile + " " + CStr(searchDistance)
            ' Only a success flag comes back; details go to the runner's log, which is why the
            ' failure message points there.
            Dim success As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(cmdText)
            If Not success Then
                message.AddError(2, "Error occured in " + sCOM + checkLogFile)
            End If
        Catch
            ' Any exception during parameter handling or the run is reported as a single error
            ' with its description.
            message.AddError(2, "Connect Points error: " + Err.Description)
        End Try
    End Sub
#End Region

End Class
