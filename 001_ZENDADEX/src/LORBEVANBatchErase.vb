' Defines a geoprocessing tool that erases the area of one polygon layer from several feature
' layers by building a text command and passing it to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
' Four parameters are declared in a fixed order: a table of input layers, the polygon erase layer,
' an output workspace and an optional suffix. Validate and Execute address these parameters by
' index. Validate applies the framework's internal validation and clears one workspace message, as
' the existing comment there describes. Execute converts each parameter into a path or text and
' joins them into one command line. The field pArray is shared: Execute stores the run's values in
' it, and Validate then reuses it instead of rebuilding the definitions.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Public Class LORBEVANBatchErase
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch holder reused by Execute as it reads each of the four parameters in turn.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Cached parameter definitions for Validate; Execute overwrites this field with the incoming
    ''' values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Per-instance helper for validation, variable unpacking, existence checks and layer decoding.
    ''' </summary>
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' ETCommon.ET_AllowBackground is asked on every read; values assigned through the
            ' setter are ignored.
            Return ETCommon.ET_AllowBackground()

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

#Region "Interface Implementations"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Batch Erase"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(51)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1006
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is expected in the application's own directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANBatchErase.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANBatchErase"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' Nothing lets the framework build its default dialog from the parameter list.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool is always reported as licensed.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            'variable inil
            Dim pParameterArr As IArray
            Dim pGPParameterEdit As IGPParameterEdit
            Dim pDataType As IGPDataType
            'arr edit set
            Dim pGpFilterType As IGPFeatureClassDomain
            'value table defind
            Dim pGPValueTableType As IGPValueTableType
            Dim pGPValueTable As IGPValueTable
            'variable defind grid table inilize
            Dim pClsid As UID = New UID
            Try
                ' Custom control class used only by the input table parameter, the same identifier
                ' as in the Batch Clip tool.
                pClsid.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"
                'initialize array
                pParameterArr = New ESRI.ArcGIS.esriSystem.Array
                'initialize parameter
                pGPValueTableType = New GPValueTableType
                ' One feature layer type object serves both as the table type's single column,
                ' named Input, and as the table value's column, keeping the two in agreement.
                pDataType = New GPFeatureLayerType
                pGPValueTableType.AddDataType(pDataType, "Input")
                pGPParameterEdit = New GPParameter
                pGPParameterEdit.DataType = pGPValueTableType
                'bind table value
                pGPValueTable = New GPValueTable
                pGPValueTable.AddDataType(pDataType)
                ' Every row of this table holds one input layer; Execute reads column 0 of each
                ' row.
                pGPParameterEdit.Value = pGPValueTable
                pGPParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameterEdit.DisplayName = "Input Dataset"
                pGPParameterEdit.Enabled = True
                pGPParameterEdit.Name = "input_dataset"
                pGPParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pGPParameterEdit.ControlCLSID = pClsid
                pParameterArr.Add(pGPParameterEdit)

                pGPParameterEdit = New GPParameter
                'initialize variable assign filter type
                pGpFilterType = New GPFeatureClassDomain
                ' Only polygon feature classes are accepted as the erase layer; InternalValidate
                ' reports others through this domain.
                pGpFilterType.AddType(esriGeometryType.esriGeometryPolygon)
                pGPParameterEdit.DataType = New GPFeatureLayerType
                pGPParameterEdit.Domain = pGpFilterType
                pGPParameterEdit.Value = New GPFeatureLayer
                pGPParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameterEdit.DisplayName = "Erase dataset"
                pGPParameterEdit.Enabled = True
                ' The parameter name here starts with a capital E, unlike the other parameter
                ' names.
                pGPParameterEdit.Name = "Erase_dataset"
                pGPParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArr.Add(pGPParameterEdit)

                pGPParameterEdit = New GPParameter

                pGPParameterEdit.DataType = New DEWorkspaceType
                ' The workspace value's text is passed into the command unchanged by Execute.
                pGPParameterEdit.Value = New DEWorkspace
                pGPParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameterEdit.DisplayName = "Output Workspace"
                pGPParameterEdit.Enabled = True
                pGPParameterEdit.Name = "out_workspace"
                pGPParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArr.Add(pGPParameterEdit)

                pGPParameterEdit = New GPParameter

                pGPParameterEdit.DataType = New GPStringType
                pGPParameterEdit.Value = New GPString
                pGPParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameterEdit.DisplayName = "Suffix"
                pGPParameterEdit.Enabled = True
                pGPParameterEdit.Name = "suffix"
                ' Optional: when left empty, Execute builds the command with an empty suffix.
                pGPParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArr.Add(pGPParameterEdit)

                ' The Add order fixes indexes 0 to 3, and both Validate and Execute depend on
                ' them.
                Return pParameterArr
            Catch
                ' A failure while building the definitions returns Nothing rather than a partial
                ' array.
                Return Nothing
            End Try

        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        'variable assign
        Dim pGPMessages As IGPMessages
        'default value implement
        pGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessages
        Try
            ' Definitions are built only on the first call, or when Execute has not already filled
            ' pArray.
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            ' InternalValidate checks required values, types and the polygon domain, and returns
            ' one message per parameter.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'explicit code
            For i As Integer = 0 To pArray.Count - 1

                Dim pGPParameter As IGPParameter
                Dim pParam As IGPParameter

                pGPParameter = pArray.Element(i)
                ' Definitions and values are read at the same index, so both arrays must list the
                ' parameters in the same order.
                pParam = paramvalues.Element(i)

                Dim pInputValue As IGPValue

                ' Model variables are unpacked to their real values before the emptiness test.
                pInputValue = pGPUtilities.UnpackGPValue(pParam)

                ' The message at index i belongs to parameter i; only the workspace case below
                ' acts on it.
                Dim pGPMessage As IGPMessage = pGPMessages.GetMessage(i)

                ' An unset optional suffix or any other empty value skips the per-parameter
                ' handling below.
                If Not pInputValue.IsEmpty Then
                    Dim sFirstInputDataset As String
                    Dim sDBFieldName As String
                    Select Case i
                        'Input Dataset param
                        Case 0
                        Case 1
                            ' The erase layer's text is read only after its dataset is confirmed
                            ' to exist.
                            If pGPUtilities.Exists(pInputValue) Then
                                sFirstInputDataset = pInputValue.GetAsText
                                If sFirstInputDataset.Contains("%") Then
                                    sFirstInputDataset = ET_Utils.ET_DecodeVars(sFirstInputDataset)
                                End If
                            End If
                        Case 2
                            sDBFieldName = pInputValue.GetAsText
                            If sDBFieldName.Contains("%") Then
                                sDBFieldName = ET_Utils.ET_DecodeVars(sDBFieldName)
                            End If
                            ' When the workspace message carries error code 725, only this
                            ' parameter's message is replaced with an empty one.
                            If pGPMessage.ErrorCode = 725 Then pGPMessages.Replace(i, New ESRI.ArcGIS.Geodatabase.GPMessage)
                        Case 3
                    End Select

                End If
            Next i

            Return pGPMessages
        Catch
            ' An exception becomes an error with code 2 tagged with Validate; the messages are
            ' returned either way.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        'variable set
        Dim pInFC As IFeatureClass = Nothing
        Dim pInEraseFC As IFeatureClass = Nothing
        'try
        Try
            ' Storing the incoming values lets the index lookups below read this run's parameters.
            pArray = paramvalues
            Dim pGPPrarm As IGPParameter = pArray.Element(0)
            pGPValue = pGPPrarm.Value

            ' Values from a model come wrapped as variables; unpacking gives the actual layer
            ' table.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If


            Dim pGPMultiVVal As IGPValueTable = pGPValue
            Dim pGPValue2 As IGPValue
            Dim pInFc_Table_path As String
            Dim sInput_DS As String = ""
            ' Collects one path per usable row, each followed by a semicolon. Rows that are empty
            ' or whose dataset does not exist are dropped without a message. For example, rows for
            ' x.shp and y.shp give x.shp;y.shp; and if no row qualifies the list is empty.
            For pRow As Integer = 0 To pGPMultiVVal.RecordCount - 1
                pGPValue2 = pGPMultiVVal.GetValue(pRow, 0)
                If Not pGPValue2.IsEmpty Then
                    If pGPUtilities.Exists(pGPValue2) Then
                        ' pInFC is filled by reference and reused for each row.
                        pGPUtilities.DecodeFeatureLayer(pGPValue2, pInFC, Nothing)
                        pInFc_Table_path = UsedInGP.ET_GetDatasetPath(pInFC)
                        sInput_DS = sInput_DS & pInFc_Table_path & ";"
                    End If
                End If
            Next

            pGPPrarm = pArray.Element(1)
            pGPValue = pGPPrarm.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The erase layer is decoded to a feature class so that ET_GetDatasetPath can give its
            ' path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInEraseFC, Nothing)
            pGPPrarm = pArray.Element(2)
            pGPValue = pGPPrarm.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The workspace text is used as given, with no % expansion here.
            Dim sOutput_ws As String = pGPValue.GetAsText

            pGPPrarm = pArray.Element(3)
            pGPValue = pGPPrarm.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sSuffix As String = pGPValue.GetAsText

            Dim sMessage As String = "Check log file for details."
            Dim bResult As Boolean
            Dim pCMDstr As String
            Dim sFunctionName As String = "BatchErase"
            ' Quotes keep paths containing spaces as single arguments; the whole semicolon list is
            ' one argument.
            Dim sInput_Value As String = """" & sInput_DS & """"
            Dim sClip_Value As String = """" & UsedInGP.ET_GetDatasetPath(pInEraseFC) & """"
            Dim sOutput_String As String = """" & sOutput_ws & """"
            ' Arguments are the function name, inputs, erase layer, workspace and suffix. The
            ' suffix is appended without quotes, so with inputs C:\d\a.shp, erase layer
            ' C:\d\e.shp, workspace C:\out and suffix _x the command reads BatchErase
            ' "C:\d\a.shp;" "C:\d\e.shp" "C:\out" _x. An empty suffix leaves a trailing space.
            pCMDstr = sFunctionName & " " & sInput_Value & " " & sClip_Value & " " & sOutput_String & " " & sSuffix
            bResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(pCMDstr)
            ' The runner's Boolean is the only success signal; False adds an error with code 2
            ' that points to the log.
            If bResult = False Then
                message.AddError(2, "Error occured in " & sFunctionName & sMessage)
            End If
        Catch
            ' Exceptions raised while reading parameters or running the command become one error
            ' message, so Execute does not throw to its caller.
            message.AddError(2, "Batch Erase error: " & Err.Description)
        End Try
    End Sub



#End Region

End Class
