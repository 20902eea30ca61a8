' Defines a geoprocessing tool that takes a feature layer, an output workspace, a numeric or text
' field and an optional prefix, and hands the split to an outside routine as one command string.
' ParameterInfo builds the four parameter definitions in a fixed order. Validate and Execute both
' read parameters by that same position (0 input, 1 workspace, 2 field, 3 prefix), so reordering
' the definitions affects both. Validate stores the definitions in pArray on first use, Execute
' replaces pArray with the runtime values, and both use pGPValue as scratch. Execute reports only
' success or failure through the geoprocessing messages.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Public Class LORBEVANSplitByAttributes
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch holder for the value currently being unpacked; Validate and Execute overwrite it for
    ''' each parameter, so it carries nothing useful between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions after Validate's first call and the parameter values after
    ''' Execute; Validate only rebuilds it when it is Nothing.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities instance is reused for internal validation, unpacking variables and decoding
    ''' the feature layer.
    ''' </summary>
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Read fresh from ETCommon.ET_AllowBackground on every access; the setter below stores
            ' nothing, so assigning this property does not change what it reports.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property
#Region " IGPFunction Members "
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Split By Attributes"
        End Get
    End Property
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim intTool As Integer = 22
            ' The registered name object comes from LORBEVANUtils.CreateFunctionNames, keyed by
            ' this integer; a different number selects a different entry.
            Return LORBEVANUtils.CreateFunctionNames(intTool)
        End Get
    End Property

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1123
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked for in the application's own directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSplitByAttributes.xml"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSplitByAttributes"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the geoprocessing framework to supply its default dialog.
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports licensed, so no license check gates this tool.
        Return True
    End Function

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim uid As UID = New UIDClass
            ' Any failure while building the definitions makes the property return Nothing instead
            ' of throwing.
            Try
                ' Class id of a custom control, assigned below to the name field parameter through
                ' ControlCLSID.
                uid.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim pParams As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()
                'Input Dataset
                Dim pParam As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass()
                ' An empty feature layer object gives the parameter a typed starting value for the
                ' dialog to fill.
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass()
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParams.Add(pParam)
                'out_workspace
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.DEWorkspaceTypeClass()
                pParam.Value = New ESRI.ArcGIS.Geodatabase.DEWorkspaceClass()
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Output Workspace"
                pParam.Enabled = True
                pParam.Name = "out_workspace"
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParams.Add(pParam)
                'name field
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.FieldTypeClass
                ' The domain admits only small integer, integer, single, double and string fields,
                ' so date, geometry or blob fields cannot be picked as the name field.
                Dim pDomain As IGPFieldDomain = New GPFieldDomainClass()
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle)
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                pDomain.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                pParam.Domain = pDomain
                pParam.Value = New ESRI.ArcGIS.Geodatabase.FieldClass()
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Name field"
                pParam.Enabled = True
                ' The dependency makes the field list come from the layer chosen in the parameter
                ' named input_dataset, so that string must match the Name set on the first
                ' parameter.
                pParam.AddDependency("input_dataset") 'Set dependency for Output field
                pParam.Name = "name_field"
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParam.ControlCLSID = uid
                pParams.Add(pParam)
                'prefix
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringTypeClass()
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPStringClass()
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Prefix"
                pParam.Enabled = True
                pParam.Name = "prefix"
                ' Optional, so the prefix may be left blank and Execute then receives empty text.
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pParams.Add(pParam)
                Return pParams
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim gpMessage As ESRI.ArcGIS.Geodatabase.IGPMessage
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pMsgs As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass()
        Try
            ' ParameterInfo creates new objects on every call, so the definitions are built once
            ' and reused.
            If pArray Is Nothing Then pArray = Me.ParameterInfo
            ' InternalValidate checks each value against its definition and, when updateValues is
            ' True, may update values; its messages line up with parameters by index, which
            ' GetMessage(intParam) below relies on.
            pMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For intParam As Integer = 0 To pArray.Count - 1
                Dim pGPParam As IGPParameter = pArray.Element(intParam)
                Dim pParamValue As IGPParameter = paramvalues.Element(intParam)
                pGPValue = pGPUtilities.UnpackGPValue(pParamValue)
                gpMessage = pMsgs.GetMessage(intParam)
                ' Empty values are skipped, so a blank optional prefix adds no work in this loop.
                If pGPValue.IsEmpty = False Then
                    Dim strFGDB As String
                    Dim strPrefix As String
                    If intParam = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            strFGDB = pGPValue.GetAsText
                            ' Text containing % is passed through ET_Utils.ET_DecodeVars before
                            ' use.
                            If strFGDB.Contains("%") Then strFGDB = ET_Utils.ET_DecodeVars(strFGDB)
                        End If
                    ElseIf intParam = 1 Then
                        strPrefix = pGPValue.GetAsText
                        If strPrefix.Contains("%") Then strPrefix = ET_Utils.ET_DecodeVars(strPrefix)
                    ElseIf intParam = 2 Then 'Name field
                    ElseIf intParam = 3 Then 'Prefix
                    End If
                End If
            Next
            Return pMsgs
        Catch
            ' The caught error's description is added as an error, and the messages gathered so
            ' far are still returned.
            pMsgs.AddError(2, "EH " & Err.Description & " Validate")
            Return pMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFeatureClass As IFeatureClass = Nothing
        Try
            ' From here on pArray holds runtime values; Element indexes follow the ParameterInfo
            ' order.
            pArray = paramvalues

            'Input Dataset
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            Dim pFeatureClassFilter As IQueryFilter = Nothing
            ' Values coming from model variables arrive wrapped, and UnpackGPValue yields the
            ' underlying value before it is read.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' DecodeFeatureLayer fills pFeatureClass and pFeatureClassFilter through ByRef
            ' arguments; only the feature class is used below.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pFeatureClassFilter)

            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' GetAsText gives the workspace as a path string, which is later quoted into the
            ' command.
            Dim strWorkspace As String = pGPValue.GetAsText

            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Field name as plain text; it goes into the command without quotes.
            Dim strNameField As String = pGPValue.GetAsText

            pParam = pArray.Element(3)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim strPrefix As String = pGPValue.GetAsText
            '--------------------------------------------------------------------------
            Dim strCheckLogTxt As String = "Check log file for details."
            Dim strFunctionName As String = "SplitByAttributes"
            ' The dataset path from UsedInGP.ET_GetDatasetPath is quoted so a path containing
            ' spaces stays one token in the command.
            Dim strInFC As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            Dim strOutWS As String = """" & strWorkspace & """"
            ' The input path, the workspace and a non-empty prefix are wrapped in quotes. The field
            ' name is passed bare, and an empty prefix leaves a trailing space. Example:
            ' SplitByAttributes "C:\data\roads.shp" "C:\out" TYPE "rd_"
            Dim strCmd As String = strFunctionName & " " & strInFC & " " & strOutWS & " " & strNameField & " " & If(strPrefix = "", strPrefix, """" & strPrefix & """")
            ' The split itself runs inside LORBEVAN_RunFunction. This tool only learns pass or fail,
            ' and the details go to its log.
            Dim bolRUN As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strCmd)
            ' A False result becomes one error message that points to the log; a True result adds
            ' no message.
            If bolRUN = False Then
                message.AddError(2, "Error occured in " & strFunctionName & strCheckLogTxt)
            End If
        Catch
            ' Any exception is reported as a geoprocessing error rather than thrown to the caller.
            message.AddError(2, "Split By Attributes error: " & Err.Description)
        End Try
    End Sub

#End Region

End Class
