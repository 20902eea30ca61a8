' Exposes a geoprocessing tool with three parameters: a polyline input that must carry Z values,
' an output feature class, and an optional down-slope Boolean. Validate checks the input's Z
' support and the output workspace. It then builds a field schema for the output from the input's
' fields and packs it into the output parameter. Execute handles any existing output, quotes the
' paths and sends one command string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. Both methods
' rely on the parameter order set in ParameterInfo (0 input, 1 output, 2 Boolean) and share the
' pArray and pGPValue fields.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Geoprocessing tool that checks its three parameters and hands the flip to LORBEVAN_RunVELVONO as
''' a single command string; it can run as a background geoprocessing job.
''' </summary>
Public Class LORBEVANFlipPolylineZ
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground

#Region "Class Member Variables"
    ''' <summary>
    ''' Scratch value reused for each parameter in Validate and Execute, so it only holds whatever
    ''' was unpacked most recently.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo on its first call and reuses it afterwards, while
    ''' Execute replaces it with the runtime values. Its contents therefore depend on which of the
    ''' two ran last on this instance.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities
#End Region

#Region "Class constructor"
    'Constructor
    Public Sub New()
        ' One GPUtilities per tool instance serves all unpacking, validation, existence checks and
        ' deletes.
        pGPUtilities = New GPUtilities
    End Sub
#End Region

#Region "IGeoProcessorFunction Implementations"
    'Property to allow users to run in background
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The answer comes from ET_AllowBackground, and the setter below ignores assigned
            ' values, so callers cannot switch this off.
            Return ET_AllowBackground()
        End Get

        Set(ByVal value As Boolean)

        End Set
    End Property

    'Name rudiment functions
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            'Set DisplayTExt property
            Return "Flip PolylineZ"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            'Set FunctionName property
            Return LORBEVANUtils.CreateFunctionNames(144)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            'Set HelpContext property
            Return 1520
        End Get
    End Property
    ''' <summary>
    ''' The help file path is resolved against the folder the running assembly was loaded from, not
    ''' the current directory.
    ''' </summary>
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            'Set HelpFile property
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            'Set MetadataFile property
            Return "LORBEVANFlipPolylineZ.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            'Set Name property
            Return "LORBEVANFlipPolylineZ"
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing means no custom dialog class is supplied for this tool.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            'Set DialogCLSID property
            Return Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer


        ' No custom renderer is supplied for any parameter.
        Return Nothing

    End Function
    ''' <summary>
    ''' No license check is made; the tool always reports itself as available.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        'Set the function availability
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A new array is built on every read, so Validate's cached copy and any other caller
            ' never share parameter objects. Any exception yields Nothing, which later makes
            ' Validate fail on pArray.Count and report an error.
            Try
                'Create array for parameters
                Dim paramAr As IArray = New ArrayClass

                'Input Dataset
                'Polyline layer or featureclass (must be polyline)
                Dim InputDatasetLayerPolyline As IGPParameterEdit = New GPParameter
                Dim pFeatureClassDomainLine As IGPFeatureClassDomain
                pFeatureClassDomainLine = New GPFeatureClassDomain
                ' Only polyline geometry is accepted by the domain; whether the data has Z values
                ' is checked separately in Validate.
                pFeatureClassDomainLine.AddType(esriGeometryType.esriGeometryPolyline)
                InputDatasetLayerPolyline.DataType = New GPFeatureLayerType
                InputDatasetLayerPolyline.Domain = pFeatureClassDomainLine
                InputDatasetLayerPolyline.Value = New GPFeatureLayer
                InputDatasetLayerPolyline.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                InputDatasetLayerPolyline.DisplayName = "Input Dataset"
                InputDatasetLayerPolyline.Name = "input_dataset"
                InputDatasetLayerPolyline.Enabled = True
                InputDatasetLayerPolyline.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramAr.Add(InputDatasetLayerPolyline)

                'Output feature class PolylineZ from input dataset
                Dim OutoutFeatureClassPolylineZ As IGPParameterEdit = New GPParameter
                ' The output starts as an empty feature class description; Validate later replaces
                ' it with a clone that carries the derived fields and Z/M settings.
                OutoutFeatureClassPolylineZ.DataType = New DEFeatureClassType
                OutoutFeatureClassPolylineZ.Value = New DEFeatureClass
                OutoutFeatureClassPolylineZ.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                OutoutFeatureClassPolylineZ.DisplayName = "Output Feature Class"
                OutoutFeatureClassPolylineZ.Enabled = True
                OutoutFeatureClassPolylineZ.Name = "out_feature_class"
                OutoutFeatureClassPolylineZ.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramAr.Add(OutoutFeatureClassPolylineZ)

                'Flip down scrren
                'Optional
                Dim pDownSlope As IGPParameterEdit = New GPParameter
                pDownSlope.DataType = New GPBooleanType
                pDownSlope.Value = New GPBoolean
                pDownSlope.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pDownSlope.DisplayName = "Direction Down Slope"
                pDownSlope.Enabled = True
                pDownSlope.Name = "down_slope"
                ' Being optional, this value may be left unset by the user, but Execute still
                ' reads its Value when building the command.
                pDownSlope.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramAr.Add(pDownSlope)

                Return paramAr

            Catch
                Return Nothing
            End Try
        End Get
    End Property

    'Function for validating the parameters
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                    As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Dim InputFeatureClass As IFeatureClass = Nothing
        Dim OutputFeatureClass As IFeatureClass = Nothing

        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages
        pGPMessages = New GPMessages
        Dim pOutPutFClassParam As IGPParameter
        Dim pParam As IGPParameter
        Dim pInputFClass As IDEFeatureClass
        Dim strOutput As String = String.Empty
        Dim numparams As Integer

        Try

            ' Caches the parameter definitions once so their display names and names can label
            ' messages in the loop below.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If
            'Check the internal properties
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'Check each parameters
            For numparams = 0 To pArray.Count - 1 Step 1
                ' pParam is the definition (used for names in messages), while pOutPutFClassParam
                ' holds the user's value for the same index. Message indices match parameter
                ' indices, so ReplaceError(numparams, ...) targets the right parameter.
                pParam = pArray.Element(numparams)
                pOutPutFClassParam = paramvalues.Element(numparams)
                pGPValue = pGPUtilities.UnpackGPValue(pOutPutFClassParam)
                pGPMessage = pGPMessages.GetMessage(numparams)
                ' Empty values are skipped here; whether a required value is missing is left to
                ' InternalValidate.
                If Not pGPValue.IsEmpty Then
                    If numparams = 0 Then
                        Dim strDBInputPath As String = pGPValue.GetAsText
                        If strDBInputPath.Contains("%") Then
                            strDBInputPath = ET_Utils.ET_DecodeVars(strDBInputPath)
                        End If
                        ' Existing data is opened as a feature class and tested with ET_FCHasZ. A
                        ' value that is only a dataset description is tested through its HasZ flag
                        ' instead. Returning on the first failure leaves the later parameters
                        ' unchecked in this pass.
                        If pGPUtilities.Exists(pGPValue) Then
                            pGPUtilities.DecodeFeatureLayer(pGPValue, InputFeatureClass, Nothing)
                            If Not ET_FCHasZ(InputFeatureClass) Then
                                pGPMessages.ReplaceError(numparams, 2, _
                                    pParam.DisplayName & " does not have Z  values")
                                Return pGPMessages
                            End If
                        ElseIf pGPUtilities.IsDatasetType(pGPValue) Then
                            pInputFClass = pGPValue
                            If pInputFClass.HasZ = False Then
                                pGPMessages.ReplaceError(numparams, 2, _
                                    pParam.DisplayName & " does not have Z values")
                                Return pGPMessages
                            End If
                        Else
                            ' Unlike the Z checks, this adds a general error instead of replacing
                            ' the parameter's message, and the loop continues.
                            pGPMessages.AddError(2, pParam.Name & " Incorrect data type")
                        End If

                    ElseIf numparams = 1 Then 'no need to check if the ouput exists because this will be checked in the Execute function where overwrite output should be checked
                        ' Path variables marked with % are decoded before the workspace type is
                        ' detected from the path.
                        Dim strDBOutputPath As String = pGPValue.GetAsText
                        If strDBOutputPath.Contains("%") Then
                            strDBOutputPath = ET_Utils.ET_DecodeVars(strDBOutputPath)
                        End If
                        ' An empty result skips schema derivation entirely. "Shapefile", "PGDB"
                        ' and "FGDB" are handled below, and any other non-empty type is rejected
                        ' as unsupported.
                        Dim DBWorkSpaceType As String = ET_DatasourceTypeDetail(strDBOutputPath)
                        If Not DBWorkSpaceType = String.Empty Then
                            Dim inputDataset As IGPParameter = paramvalues.Element(0)
                            Dim pGPValueInputFC As IGPValue = pGPUtilities.UnpackGPValue(inputDataset)
                            Dim pDETable As IDETable
                            ' The output schema is derived from the input's description. If the
                            ' input cannot be decoded as a table, validation stops without
                            ' describing the output.
                            pDETable = pGPUtilities.DecodeDETable(pGPValueInputFC)
                            If pDETable Is Nothing Then
                                Return pGPMessages
                            End If
                            ' Treated as a feature class because the input domain only admits
                            ' polyline feature layers.
                            Dim pInDEFClass As IDEFeatureClass = pDETable

                            Dim pFields As IFieldsEdit
                            pFields = pDETable.Fields

                            Dim pClone As IClone
                            pClone = pFields

                            Dim pFieldsCloned As IFieldsEdit
                            ' The fields are cloned so the conversions and the ET_ID addition
                            ' below do not alter the input's own description.
                            pFieldsCloned = pClone.Clone
                            Dim pFieldsOut As IFields
                            pFieldsOut = Nothing

                            If DBWorkSpaceType = "Shapefile" Then
                                ' Shapefile output gets its fields adapted by
                                ' ET_ConvertToDbfFields2 to suit the dBASE table behind a
                                ' shapefile.
                                pFieldsOut = ET_ConvertToDbfFields2(pFieldsCloned, Nothing)

                            ElseIf DBWorkSpaceType = "PGDB" Or DBWorkSpaceType = "FGDB" Then
                                'Check if the output doesn't exist already
                                Dim bIsVersioned As Boolean = True
                                ' An existing class passes only while bIsVersioned stays True
                                ' after this check; when it comes back False the name is rejected.
                                ' Overwriting an accepted existing output is handled in Execute.
                                If ET_DoesPGDBFeatureClassExist(strDBOutputPath, bIsVersioned) Then
                                    If bIsVersioned = False Then
                                        pGPMessages.ReplaceError(numparams, 2, _
                                             pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Return pGPMessages
                                    End If
                                End If
                                pFieldsOut = ET_ConvertToPGDBFields2(pFieldsCloned)
                            Else
                                pGPMessages.ReplaceError(numparams, 2, _
                                    pParam.DisplayName & " Unsupported output workspace")
                                Return pGPMessages
                            End If
                            ' If a conversion returned Nothing, the unconverted clone is kept as
                            ' the output schema.
                            If Not pFieldsOut Is Nothing Then
                                pFieldsCloned = pFieldsOut
                            End If
                            ' FindField returns -1 when the name is absent, and in that case an
                            ' integer ET_ID field is appended. For example, input fields OBJECTID,
                            ' Shape and NAME produce an output schema with ET_ID added after them.
                            Dim MemberIndex As Long = pFieldsCloned.FindField("ET_ID")

                            If MemberIndex = -1 Then
                                Dim pNewFieldIDF As IFieldEdit
                                pNewFieldIDF = New Field
                                pNewFieldIDF.Name = "ET_ID"
                                pNewFieldIDF.Type = Global.ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                                pFieldsCloned.AddField(pNewFieldIDF)
                            End If

                            Dim pClone1 As IClone
                            ' The user's output value is cloned, so the packed result is a new
                            ' description rather than an edit of the object the framework passed
                            ' in.
                            pClone1 = pGPValue
                            Dim pGPValueCloned As IGPValue
                            pGPValueCloned = pClone1.Clone
                            Dim pDEFCloned As IDEFeatureClass
                            pDEFCloned = pGPValueCloned

                            pDEFCloned.ShapeType = pInDEFClass.ShapeType
                            ' The described output schema keeps the input's Z and declares no M.
                            pDEFCloned.HasZ = pInDEFClass.HasZ
                            pDEFCloned.HasM = False

                            pDETable = pDEFCloned
                            pDETable.Fields = pFieldsCloned
                            pGPValueCloned = pDETable
                            ' Packing the edited description back into the output parameter makes
                            ' the derived schema available to anything that reads this parameter
                            ' after validation.
                            pGPUtilities.PackGPValue(pGPValueCloned, pOutPutFClassParam)

                        End If
                    End If
                End If
            Next
            Return pGPMessages

        Catch ex As Exception
            ' Any failure during validation becomes a single error carrying the current
            ' Err.Description, and the messages gathered so far are still returned.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages

        End Try
    End Function


    ' Most work is done here
    'Execute function that does the work
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim InputFeatureClass As IFeatureClass = Nothing
        Try
            ' Overwrites the cached definitions with the runtime values; each Element below is
            ' read by the fixed index set in ParameterInfo.
            pArray = paramvalues

            'Get parameters
            'Get input Dataset (Origin)
            Dim pParam As IGPParameter
            pParam = pArray.Element(0)
            pGPValue = pParam.Value
            ' Values supplied as variables, for example from a model, are unpacked to their
            ' underlying value before use.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The feature class is decoded only so its dataset path can be written into the
            ' command string.
            pGPUtilities.DecodeFeatureLayer(pGPValue, InputFeatureClass, Nothing)

            'Get the output featureClass name
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim strOutputFC As String = pGPValue.GetAsText

            Dim ipGeoProcSettings As IGeoProcessorSettings
            ipGeoProcSettings = envMgr
            'Check if the output exists and can be overwritten
            If pGPUtilities.Exists(pGPValue) Then
                If ipGeoProcSettings.OverwriteOutput = True Then
                    message.AddWarning(strOutputFC & " exists. It will be overwritten")
                    ' The old output is removed before the command runs, so a failure afterwards
                    ' leaves no output in place.
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strOutputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return

                End If

            End If

            'Get down slope flag
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pGPBoolean As IGPBoolean
            ' The unpacked value is treated as an IGPBoolean, and its Value becomes the last
            ' argument of the command.
            pGPBoolean = pGPValue
            Dim bDownSlope As Boolean = pGPBoolean.Value

            'Execute the function
            Dim strGPCall As String
            Dim strTxt As String = "Check log file for details."
            Dim GPToolName As String = "FlipPolylinesZ"
            ' Each path is wrapped in double quotes so paths containing spaces stay single
            ' arguments in the command string.
            Dim strinputFC = """" & UsedInGP.ET_GetDatasetPath(InputFeatureClass) & """"

            Dim strOutputFCqv = """" & strOutputFC & """"

            ' The Boolean is written as text, for example FlipPolylinesZ "in" "out" True, so the
            ' argument order must match what LORBEVAN_RunFunction expects.
            strGPCall = GPToolName & " " & strinputFC & " " & strOutputFCqv & " " & bDownSlope

            ' Success is reported only through the returned Boolean; a False result adds an error,
            ' but nothing is rolled back.
            Dim bOK As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strGPCall)
            If Not bOK Then
                message.AddError(2, "Error occured in " & GPToolName & strTxt)
            End If
        Catch
            ' Any exception in Execute, including failed casts or decoding, is reported as one
            ' error message instead of propagating.
            message.AddError(2, "DropZM error: " & Err.Description)
        End Try


    End Sub
#End Region

End Class
