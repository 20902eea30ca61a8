' The host's part, in one short example: lists the toolbox through its factory, or runs one tool
' the way the geoprocessing host does (parameters from text, Validate, then Execute).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Public Module Program
    Function Main(ByVal args As String()) As Integer
        ' Every tool the host lists or runs comes from this one factory.
        Dim pFactory As IGPFunctionFactory = New LORBEVANFactory12
        ' With no arguments the host only lists each tool's name, display name and category,
        ' tab-separated, and exits with 0.
        If args.Length = 0 Then
            Dim pNames As IEnumGPName = pFactory.GetFunctionNames()
            Dim pName As IGPName = pNames.Next()
            Do While pName IsNot Nothing
                Console.WriteLine(pName.Name & vbTab & pName.DisplayName & vbTab & pName.Category)
                pName = pNames.Next()
            Loop
            Return 0
        End If

        Dim iArg As Integer = 0
        Dim pEnvMgr As IGPEnvironmentManager = New GPEnvironmentManager
        ' Only the first argument is checked for the flag; when it is there, the tool name moves
        ' to args(1) and the parameter texts start one later.
        If args(0) = "--overwrite" Then
            CType(pEnvMgr, IGeoProcessorSettings).OverwriteOutput = True
            iArg = 1
        End If
        Dim pFunction As IGPFunction = pFactory.GetFunction(args(iArg))
        If pFunction Is Nothing Then
            Console.WriteLine("ERROR: no tool named " & args(iArg))
            Return 1
        End If
        Dim pParams As IArray = pFunction.ParameterInfo
        ' Texts fill parameters in order and any extra texts are ignored; for example
        ' {"--overwrite", "Tool", "a", "b"} gives iArg 1, so Min(Count, 2) parameters are set.
        For i As Integer = 0 To Math.Min(pParams.Count, args.Length - iArg - 1) - 1
            Dim sText As String = args(iArg + 1 + i)
            ' "#" leaves that parameter at the value it already has.
            If sText <> "#" Then CType(pParams.Element(i), IGPParameter).Value.SetAsText(sText)
        Next

        ' An error from Validate stops the run with 1 before Execute is called.
        If PrintMessages(pFunction.Validate(pParams, True, pEnvMgr)) Then Return 1
        Dim pMessages As IGPMessages = New GPMessages
        pFunction.Execute(pParams, New CancelTracker, pEnvMgr, pMessages)
        Return If(PrintMessages(pMessages), 1, 0)
    End Function

    ''' <summary>Prints every message; True when one of them is an error.</summary>
    Private Function PrintMessages(ByVal pMessages As IGPMessages) As Boolean
        Dim bError As Boolean = False
        ' No message list counts as no error.
        If pMessages Is Nothing Then Return False
        For i As Integer = 0 To pMessages.Count - 1
            Dim pMessage As IGPMessage = pMessages.GetMessage(i)
            If pMessage.IsError Then bError = True
            ' Empty-type messages are not printed but are still checked for errors; the printed
            ' type drops its enum prefix, so esriGPMessageTypeWarning prints as "Warning".
            If pMessage.Type <> esriGPMessageType.esriGPMessageTypeEmpty Then Console.WriteLine(pMessage.Type.ToString.Replace("esriGPMessageType", "") & ": " & pMessage.Description)
        Next
        Return bError
    End Function
End Module
