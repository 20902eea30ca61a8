' Keeps a plain-text activity log named VelriVan.log in the folder returned by ET_GetTempPath.
' Every call looks that folder up again, so changing the TempPath setting moves later log output
' to the new folder. ETO_ClearLog and ETO_WriteLogEntry start a missing file with the same two
' header lines. ETO_ReadLog hands the whole file back as one string. Write and clear failures show
' a message box and return False, while read failures only return False.
Imports System.IO

Module ETLogs
#Region "Log Processing"
    ''' <summary>
    ''' Writes to the log file
    ''' </summary>
    Friend Function ETO_WriteLogEntry(ByRef sMessage As String, ByRef sFunction As String, Optional ByVal bDate As Boolean = False) As Boolean

        Try

            Dim sLogFile As String

            ' The folder is looked up on every call rather than cached. If ET_GetTempPath fails
            ' and returns an empty string, the path becomes "\VelriVan.log", which is relative to
            ' the current drive's root.
            Dim sTempPath As String = ET_GetTempPath()
            sLogFile = sTempPath & "\VelriVan.log"

            Dim DirInfo As New DirectoryInfo(sTempPath)

            ' The folder is tested through its ReadOnly attribute flag only; an access-denied
            ' folder gets past this test and fails later in the Catch.
            If (DirInfo.Attributes And FileAttributes.ReadOnly) > 0 Then
                MsgBox("The temp path folder is read-only!!!")
                Return False
            End If

            Dim FileInfo As New FileInfo(sLogFile)
            ' does the file exist?
            If Not FileInfo.Exists Then
                ' No... so we create the file
                Using Writer As StreamWriter = File.CreateText(sLogFile)
                    Writer.WriteLine("Begin log  Date: " & Today & "  Time: " & TimeOfDay)
                    Writer.WriteLine("======================================================")
                    Writer.Close()
                End Using
                ' The FileInfo is rebuilt so that the IsReadOnly test below looks at the newly
                ' created file, not at the earlier object that recorded it as missing.
                FileInfo = New FileInfo(sLogFile)
            End If

            If FileInfo.IsReadOnly Then
                MsgBox("Log file is read only!!!")
                Return False
            End If

            Using Writer As StreamWriter = File.AppendText(sLogFile)

                ' With bDate set, a line reads, for example, "Started  Run  Date: 1/2/2024  Time:
                ' ..." (message, two spaces, function name). Without it, only the message and
                ' function name are written.
                If bDate = True Then
                    Writer.WriteLine(sMessage & "  " & sFunction & "  " & "Date: " & Today & "  " & "Time: " & TimeOfDay)
                Else
                    Writer.WriteLine(sMessage & "  " & sFunction)
                End If

                Writer.Close()

            End Using

            Return True

        Catch
            MsgBox("Error trying to write to log file!!!")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Truncates the log back to just the header. The folder read-only test applies only when the
    ''' file is missing, because an existing file only needs its own read-only flag checked.
    ''' </summary>
    Friend Function ETO_ClearLog() As Boolean

        Try

            Dim sSLogFile As String
            Dim sTempPath As String = ET_GetTempPath()
            sSLogFile = ET_GetTempPath() & "\VelriVan.log"

            Dim FileInfo As New FileInfo(sSLogFile)
            Dim DirInfo As New DirectoryInfo(sTempPath)

            If FileInfo.Exists Then
                If FileInfo.IsReadOnly Then
                    MsgBox("Log file is read only!!!")
                    Return False
                End If

                ' CreateText overwrites the existing file, which discards all earlier entries.
                Using Writer As StreamWriter = File.CreateText(sSLogFile)
                    Writer.WriteLine("Begin log  Date: " & Today & "  Time: " & TimeOfDay)
                    Writer.WriteLine("======================================================")
                    Writer.Close()
                End Using

            Else
                If (DirInfo.Attributes And FileAttributes.ReadOnly) > 0 Then
                    MsgBox("The temp path folder is read-only!!!")
                    Return False
                End If

                Using Writer As StreamWriter = File.CreateText(sSLogFile)
                    Writer.WriteLine("Begin log  Date: " & Today & "  Time: " & TimeOfDay)
                    Writer.WriteLine("======================================================")
                    Writer.Close()
                End Using
            End If

            Return True

        Catch
            MsgBox("Error trying to clear the log file!!!")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads the log file
    ''' </summary>
    Friend Function ETO_ReadLog(ByRef strLog As String) As Boolean

        ' Each line read is appended after a vbCrLf, so a non-empty result always starts with a
        ' line break. A file of "a" and "b" gives vbCrLf & "a" & vbCrLf & "b", and an empty file
        ' gives "".
        Dim strLine As String = String.Empty

        Try

            Dim strTempPath As String = ET_GetTempPath()
            Dim logFile As String = ET_GetTempPath() & "\VelriVan.log"

            Dim FileInfo As New FileInfo(logFile)
            If FileInfo.Exists Then
                Dim Read As StreamReader = FileInfo.OpenText
                While Read.Peek >= 0
                    strLine = strLine & vbCrLf & Read.ReadLine()
                End While
                Read.Close()
                strLog = strLine
                Return True
            Else
                ' When the log is missing, strLog is left as the caller passed it and False is
                ' returned.
                Return False
            End If

        Catch ex As Exception

            ' Read errors are swallowed without a message box, unlike the write and clear paths.
            Return False
        End Try
    End Function
#End Region

End Module
