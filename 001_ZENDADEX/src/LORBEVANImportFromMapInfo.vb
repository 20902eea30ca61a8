' Exposes a geoprocessing tool that takes an existing MID or TAB file and an output workspace path
' and passes both, as a quoted argument string, to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
' ParameterInfo defines the input at index 0 and the output at index 1, and Validate and Execute
' address parameters only by those indexes. Validate runs GPUtilities.InternalValidate and then
' replaces the input's message when the file is missing or has neither ending. Execute reports an
' error when the runner returns False. The pArray field is shared: Validate builds it once from
' ParameterInfo, and Execute overwrites it with runtime values.
Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ZENDADEX.ET_Utils
Imports ZENDADEX.LORBEVANUtils
Imports ZENDADEX.ETCommon

''' <summary>
''' The fixed Guid and ProgId give the class a stable COM registration, and ClassInterfaceType.None
''' exposes only the implemented interfaces.
''' </summary>
<Guid("7B775B26-30A3-4ff0-AAA4-B92E73B7A656")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ZENDADEX.LORBEVANImportFromMapInfo")> _
Public Class LORBEVANImportFromMapInfo
    Implements IGPFunction
    Implements IGPToolBackground
    ''' <summary>
    ''' Overwritten for each parameter in Validate and Execute; it keeps no state that matters
    ''' between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Definitions for Validate, built lazily; Execute replaces them with the values it is run
    ''' with.
    ''' </summary>
    Private pArray As IArray
    Dim pGPUtilities As GPUtilities = New GPUtilities

    ''' <summary>
    ''' The getter delegates to ET_AllowBackground on each read, and the setter ignores its value.
    ''' </summary>
    Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            CanRunInBackground = ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            IGPFunction_DisplayName = CStr("Import From MapInfo")
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            IGPFunction_FullName = LORBEVANUtils.CreateFunctionNames(150)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            IGPFunction_HelpContext = CInt(2010)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            IGPFunction_HelpFile = My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            IGPFunction_MetadataFile = CStr("LORBEVANImportFromMapInfo.xml")
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            IGPFunction_Name = CStr("LORBEVANImportFromMapInfo")
        End Get
    End Property
    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            IGPFunction_DialogCLSID = Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        IGPFunction_GetRenderer = Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        IGPFunction_IsLicensed = True
    End Function

    ''' <summary>
    ''' Creates a new array on every read; the input-at-0, output-at-1 order is what the Select Case
    ''' in Validate and the Element calls in Execute assume.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pParamArr As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pParamEdit As IGPParameterEdit = New GPParameter

                ' Any file passes at this level; Validate narrows the input to MID or TAB.
                pParamEdit.DataType = New DEFileType
                pParamEdit.Value = New DEFile
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamEdit.DisplayName = "Input MID or TAB file"
                pParamEdit.Enabled = True
                pParamEdit.Name = "in_file"
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParamEdit)

                pParamEdit = New GPParameter
                pParamEdit.DataType = New DEWorkspaceType
                pParamEdit.Value = New DEWorkspace
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParamEdit.DisplayName = "Output Dataset"
                pParamEdit.Enabled = True
                pParamEdit.Name = "out_dataset"
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParamEdit)


                IGPFunction_ParameterInfo = pParamArr
            Catch ex As Exception
                ' If building fails, this returns Nothing, and Validate then fails on pArray.Count
                ' and reports the failure through its catch block.
                IGPFunction_ParameterInfo = Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pGPMsgs As IGPMessages = New GPMessages
        Dim pParam As IGPParameter
        Dim pGPParam As IGPParameter
        Dim strErrMessage As String = String.Empty
        Dim i As Integer

        Try
            ' The definitions are created on the first validation only and are then reused.
            If Me.pArray Is Nothing Then Me.pArray = Me.IGPFunction_ParameterInfo
            ' InternalValidate yields one message per parameter, which lets the input check below
            ' replace message i in place.
            pGPMsgs = (pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr))

            For i = 0 To pArray.Count - 1
                pParam = CType(Me.pArray.Element(i), IGPParameter)
                pGPParam = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParam)
                Dim pMsg As IGPMessage = pGPMsgs.GetMessage(i)
                ' Empty values keep InternalValidate's result for a required parameter left blank.
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        Case 0
                            If Not pGPUtilities.Exists(pGPValue) Then
                                pGPMsgs.ReplaceError(i, 2, pParam.DisplayName & " does not exist.")
                            Else
                                ' An error is raised only when the upper-cased last three
                                ' characters are neither MID nor TAB: roads.tab gives TAB and
                                ' passes, while roads.shp gives SHP and fails.
                                If Not UCase(Microsoft.VisualBasic.Right(pGPValue.GetAsText, 3)) = "MID" _
                                   And Not UCase(Microsoft.VisualBasic.Right(pGPValue.GetAsText, 3)) = "TAB" Then
                                    pGPMsgs.ReplaceError(i, 2, "MID or TAB file expected.")
                                End If
                            End If
                        Case 1
                            Dim sWrksp As String = pGPValue.GetAsText
                            'If the string contains a percent I treat it as a variable name
                            If sWrksp.Contains("%") Then
                                sWrksp = ET_DecodeVars(sWrksp)
                            End If
                    End Select
                End If
            Next i
            Return pGPMsgs
        Catch ex As Exception
            ' In a Catch block, Err describes the caught exception, and this error is added to any
            ' messages already produced.
            pGPMsgs.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMsgs
        End Try
    End Function


    ''' <summary>
    ''' Positional reads of both parameters, conversion to text, then a single call to the runner.
    ''' Every failure ends as an error message rather than an exception.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            ' This replaces the shared pArray, so a later Validate on this instance works from
            ' these runtime values.
            pArray = paramvalues
            Dim pParam As IGPParameter = pArray.Element(0)

            pGPValue = pParam.Value
            ' A value bound to a model variable is unpacked first, so that the text is the real
            ' path.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sInFile As String = pGPValue.GetAsText

            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sOutDataset As String = pGPValue.GetAsText

            Dim sMsg As String = "Check log file for details."
            Dim sToolName As String = "ImportFromMapInfo"
            ' Quoting each path keeps embedded spaces from splitting it when the string is read as
            ' space-separated arguments.
            Dim sQsInFile As String = """" & sInFile & """"
            Dim sQsOutDataset As String = """" & sOutDataset & """"
            ' For C:\gis\road net.tab and C:\out.gdb this gives ImportFromMapInfo "C:\gis\road
            ' net.tab" "C:\out.gdb".
            Dim Args As String = sToolName & " " & sQsInFile & " " & sQsOutDataset
            ' The Boolean is the only success signal; details are left to the log named in the
            ' error text.
            Dim bValue As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(Args)
            If Not bValue Then
                message.AddError(2, "Error occured in " & sToolName & sMsg)
            End If
        Catch ex As Exception
            message.AddError(2, " error: " & Err.Description)
        End Try
    End Sub
End Class
