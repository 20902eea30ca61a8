''' <summary>
''' Finds a helper executable through an install path stored in the registry, runs it hidden with
''' one argument string, and turns its exit code into a Boolean. Both launcher functions get the
''' path from the lookup function, start the process, and block until it ends. An exit code of 0
''' counts as success, and any exception is logged and gives False.
''' </summary>
Module LORBEVAN_RunVELVONO
    ''' <summary>
    ''' Returns the full path of CYVOVORun.exe, or "" only when the registry read throws; with neither
    ''' key present the result is "\CYVOVORun.exe".
    ''' </summary>
    Friend Function LORBEVAN_GetCYVOVO12RunEXE() As String
        Try
            Dim InstallPath As String = ""
            Dim ET_Key As String = "SOFTWARE\MiviLin\ETGeoWizards"
            Dim ET_InstallPath As String = "InstallPath"
            ' Both hives are opened in the 64-bit view, so a 32-bit process still reads the 64-bit
            ' registry rather than the redirected one.
            Dim KeyLM As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
            Dim KeyCU As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryView.Registry64)
            ' The machine-wide key wins, and the current-user key is read only when it is absent.
            ' If the key exists but lacks the value, GetValue returns Nothing and ToString throws,
            ' so the Catch returns "".
            KeyLM = KeyLM.OpenSubKey(ET_Key)
            If KeyLM IsNot Nothing Then
                InstallPath = KeyLM.GetValue(ET_InstallPath).ToString
            Else
                KeyCU = KeyCU.OpenSubKey(ET_Key)
                If KeyCU IsNot Nothing Then
                    InstallPath = KeyCU.GetValue(ET_InstallPath).ToString
                End If
            End If
            Dim LORBEVAN_RunEXE As String = InstallPath & "\CYVOVORun.exe"
            Return LORBEVAN_RunEXE
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Friend Function LORBEVAN_IsLicensed() As Boolean
        Try
            Dim ExitCode As Integer
            Dim LORBEVAN_RunEXE As String = LORBEVAN_GetCYVOVO12RunEXE()
            ' When the lookup returned "", no process starts and the function reaches End Function
            ' without a Return, so VB yields the Boolean default False.
            If LORBEVAN_RunEXE <> "" Then
                Dim RunProc As New Process()
                Dim LORBEVAN_Param As String = "IsLicensed"
                RunProc.StartInfo.FileName = LORBEVAN_RunEXE
                RunProc.StartInfo.Arguments = LORBEVAN_Param
                ' UseShellExecute False starts FileName directly and lets CreateNoWindow suppress
                ' the console window.
                RunProc.StartInfo.UseShellExecute = False
                RunProc.StartInfo.CreateNoWindow = True
                RunProc.Start()
                Dim NewProcessID As Integer = RunProc.Id
                ' WaitForExit without a timeout blocks until the helper ends, so HasExited is True
                ' afterward and ExitCode can be read.
                RunProc.WaitForExit()
                If RunProc.HasExited Then
                    ExitCode = RunProc.ExitCode
                    ' Only exit code 0 counts as licensed; any other code, for example 1, returns
                    ' False.
                    If ExitCode = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        Catch ex As Exception
            Dim ErrStr As String = ex.Message & ETCommon.ETO_GetVerString()
            ETLogs.ETO_WriteLogEntry(ErrStr, "IsLicensed", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same launch sequence as LORBEVAN_IsLicensed, but procParam is passed unchanged as
    ''' the whole argument string, so any values containing spaces must already be quoted.
    ''' </summary>
    Friend Function LORBEVAN_RunFunction(ByVal procParam As String) As Boolean
        Try
            Dim ExitCode As Integer
            Dim LORBEVAN_RunEXE As String = LORBEVAN_GetCYVOVO12RunEXE()
            If LORBEVAN_RunEXE <> "" Then
                Dim RunProc As New Process()
                RunProc.StartInfo.FileName = LORBEVAN_RunEXE
                RunProc.StartInfo.Arguments = procParam
                RunProc.StartInfo.UseShellExecute = False
                RunProc.StartInfo.CreateNoWindow = True
                RunProc.Start()
                Dim NewProcessID As Integer = RunProc.Id
                RunProc.WaitForExit()
                If RunProc.HasExited Then
                    ExitCode = RunProc.ExitCode
                    If ExitCode = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
            End If
        Catch ex As Exception
            Dim ErrStr As String = ex.Message & ETCommon.ETO_GetVerString()
            ' Failures here are also logged under "IsLicensed", so both functions share one tag in
            ' the log.
            ETLogs.ETO_WriteLogEntry(ErrStr, "IsLicensed", False)
            Return False
        End Try
    End Function

End Module
