' Resolves and stores the program's working folder, and reads and writes key=value settings in
' CYVOVO_data.cfg. It also handles a three-line install file, classifies dataset paths and splits
' file lists. ET_GetTempPath is the entry point: it reads TempPath through ET_ReadSetting, and if
' the value is empty or points to a missing folder it calls ET_SetWinTempPath. ET_SetWinTempPath
' uses ET_GetTrueWinTemp to find the Windows Temp folder, creates ET_Temp under it and saves the
' result with ET_WriteSetting. Reads merge a common and a per-user settings file, while writes
' touch only the per-user one. Most functions report failure by returning False, an empty string
' or "xxx" rather than raising an exception.
Imports Microsoft.VisualBasic.FileIO
Imports System.IO

Module ETO_Files
   ''' <summary>
   ''' Returns the valid temp path
   ''' </summary>
   ''' <returns>String</returns>
   Friend Function ET_GetTempPath() As String

      Try

         ' A stored TempPath always ends in "\ET_Temp" when it was produced by ET_SetWinTempPath.
         ' A value set by other means is returned as stored.
         Dim sSetting As String = String.Empty
         sSetting = ET_ReadSetting("TempPath")
         Dim bTemp As Boolean
         ' No setting yet: ET_SetWinTempPath writes one, and it is read back. If that write
         ' failed, the read still yields an empty string, which is returned.
         If sSetting = String.Empty Then
            bTemp = ET_SetWinTempPath()
            sSetting = ET_ReadSetting("TempPath")
         Else
            ''''''''''''''''''''''''''''''''''''''''
            ' check to make sure the path is valid
            ''''''''''''''''''''''''''''''''''''''''
            Dim DirInfo As DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(sSetting)

            If DirInfo.Exists = False Then
               bTemp = ET_SetWinTempPath()
               If bTemp Then
                  ' This rebuilds the same value that ET_SetWinTempPath just saved, so no second
                  ' file read is needed.
                  sSetting = ET_GetTrueWinTemp(My.Computer.FileSystem.SpecialDirectories.Temp) & "\ET_Temp"
               Else
                  sSetting = ET_ReadSetting("TempPath")
               End If
            End If

         End If

         Return sSetting

      Catch
         ' Any exception, for example an invalid path string in the setting, yields an empty
         ' string; callers then build paths from it.
         Return String.Empty
      End Try
   End Function
   ''' <summary>
   ''' Returns a setting value based on its key
   ''' </summary>
   Friend Function ET_ReadSetting(ByVal sName As String) As String

      Dim sFieldValue As String = String.Empty
      Dim sCfgFile, sCfgFile2 As String

      Try

         ' The common (all users) file is read first and the per-user file second. Both are
         ' scanned to the end, so the last matching line wins, both within a file and across the
         ' two files.
         Dim sAppDataPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
         sCfgFile = sAppDataPath & "\MiviLin\VelriVan\CYVOVO_data.cfg"
         sCfgFile2 = sCfgFile

         Dim sLocalAppDataPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
         Dim sCfgFile3 As String = sLocalAppDataPath & "\MiviLin\VelriVan\CYVOVO_data.cfg"

         Dim fileinfo As New FileInfo(sCfgFile)

         Dim fields As String()
         If fileinfo.Exists Then

            Using parser As New TextFieldParser(sCfgFile2)
               parser.TextFieldType = FieldType.Delimited
               parser.SetDelimiters("=")
               While Not parser.EndOfData
                  'Process row
                  fields = parser.ReadFields()
                  ' Key comparison is exact and case-sensitive. A line holding more than one "="
                  ' splits into extra fields and only the text up to the second "=" is returned:
                  ' "TempPath=C:\a=b" gives "C:\a". A line without "=" has no fields(1), and the
                  ' resulting exception makes the whole read return an empty string.
                  If fields(0) = sName Then
                     sFieldValue = fields(1)
                  End If
               End While
            End Using

         End If

         ' Entries in the local app data file take precedence over the common file.
         fileinfo = New FileInfo(sCfgFile3)

         sCfgFile2 = sCfgFile3
         If fileinfo.Exists Then
            Using parser As New TextFieldParser(sCfgFile2)
               parser.TextFieldType = FieldType.Delimited
               parser.SetDelimiters("=")
               While Not parser.EndOfData
                  'Process row
                  fields = parser.ReadFields()
                  If fields(0) = sName Then
                     sFieldValue = fields(1)
                  End If
               End While
            End Using
         End If
         Return sFieldValue

      Catch
         ' A missing key, a missing file or any parse error all return an empty string, so callers
         ' cannot tell these cases apart.
         Return String.Empty
      End Try

   End Function
   ''' <summary>
   ''' Sets the temp path to the Windows temp folder
   ''' </summary>
    Friend Function ET_SetWinTempPath() As Boolean

        Try

            Dim df As String = My.Computer.FileSystem.SpecialDirectories.Temp
            Dim sPath As String = ET_GetTrueWinTemp(df)

            ' An empty result means no segment named Temp was found in the system path.
            If Len(Trim(sPath)) = 0 Then
                MsgBox("Could not set temp folder!!! Please use the Settings menu item to set it to a writable location")
                Return False
            End If

            ''''''''''''''''''''''''''''''''''''''''
            ' check to make sure the path is valid
            ''''''''''''''''''''''''''''''''''''''''
            Dim DirInfo As DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(sPath)

            If DirInfo.Exists = False Then
                MsgBox("Could not set temp folder!!! Please use the Settings menu item to set it to a writable location")
                Return False
            End If

            ''''''''''''''''''''''''''''''''''''''''
            ' check to make sure the path is read/write
            ''''''''''''''''''''''''''''''''''''''''
            If (DirInfo.Attributes And FileAttributes.ReadOnly) > 0 Then
                MsgBox("Could not set temp folder!!! Please use the Settings menu item to set it to a writable location")
                Return False
            End If

            ' CreateSubdirectory does nothing if ET_Temp already exists, so repeated calls are
            ' harmless.
            DirInfo.CreateSubdirectory("ET_Temp")

            ' Only the per-user settings file is written. Because ET_ReadSetting reads that file
            ' last, this value overrides any TempPath in the common file.
            ET_WriteSetting("TempPath", sPath & "\" & "ET_Temp")

            Return True

        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Writes setting to cfg file
    ''' </summary>
    Friend Function ET_WriteSetting(ByVal sName As String, ByVal sValue As String) As Boolean

        Try

            Dim sLocalAppDataPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Dim sCfgFile3 As String = sLocalAppDataPath & "\MiviLin\VelriVan\CYVOVO_data.cfg"
            Dim bSuccess As Boolean
            Dim fileinfo As New FileInfo(sCfgFile3)
            ' The whole per-user file is loaded into this dictionary, the one key is updated or
            ' added, and the file is then written back from the dictionary.
            Dim Settings As New Dictionary(Of String, String)
            bSuccess = False
            If fileinfo.Exists Then
                Using parser As New FileIO.TextFieldParser(sCfgFile3)
                    parser.TextFieldType = FileIO.FieldType.Delimited
                    parser.SetDelimiters("=")
                    Dim fields As String()
                    While Not parser.EndOfData
                        'Process row
                        fields = parser.ReadFields()
                        ' Add throws on a key that appears twice in the file, or on a line with no
                        ' "=". The Catch then returns False and the file is left unchanged.
                        Settings.Add(fields(0), fields(1))
                    End While
                End Using
                ' Keys are matched exactly and case-sensitively, the same way ET_ReadSetting
                ' matches them.
                For Each sSetName As String In Settings.Keys
                    If sSetName = sName Then
                        Settings(sSetName) = sValue
                        bSuccess = True
                        Exit For
                    End If
                Next
                If bSuccess = False Then
                    Settings.Add(sName, sValue)
                End If
                ' The old file is deleted before rewriting. If the write below fails after this
                ' point, the settings are lost and False is returned.
                My.Computer.FileSystem.DeleteFile(sCfgFile3)
                Using Writer As StreamWriter = File.CreateText(sCfgFile3)
                    For Each setting As String In Settings.Keys
                        Writer.WriteLine(setting & "=" & Settings(setting))
                    Next
                End Using
            Else
                Dim DirInfo As New DirectoryInfo(sLocalAppDataPath)
                ' The MiviLin\VelriVan folder must exist before CreateText can create the file.
                DirInfo.CreateSubdirectory("MiviLin\VelriVan")
                Using Writer As StreamWriter = File.CreateText(sCfgFile3)
                    Writer.WriteLine(sName & "=" & sValue)
                End Using
            End If

            Return True

        Catch
            Return False
        End Try

    End Function

#Region "Config File"
    ''' <summary>
    ''' Saves the VelriVan config file
    ''' </summary>
    ''' <param name="sNom">String.  Version of the extension</param>
    ''' <param name="sName">String.  Path of the installation</param>
    ''' <param name="sComp">String.  Company that holds the copyright for the extension</param>
    ''' <returns>Boolean.  True is success</returns>
    ''' <remarks>Do not call this function</remarks>
    Friend Function CYVOVO_WriteCfg(ByVal sNom As String, _
                                ByVal sName As String, _
                                ByVal sComp As String) As Boolean

        Try

            ' The file is written as exactly three lines in the order sNom, sName, sComp.
            ' CYVOVO_ReadCfg depends on that order and on that line count.
            Dim sAppDataPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
            Dim cfgFile As String = sAppDataPath & "\MiviLin\VelriVan\Install\VelriVan.cfg"

            Dim fileinfo As New FileInfo(cfgFile)

            If fileinfo.Exists Then
                fileinfo.Delete()
            End If

            Dim di As DirectoryInfo

            di = New DirectoryInfo(sAppDataPath)
            ' CreateSubdirectory builds every missing level of MiviLin\VelriVan\Install, so
            ' CreateText has a folder to write into.
            di.CreateSubdirectory("MiviLin\VelriVan\Install")

            Using Writer As StreamWriter = File.CreateText(cfgFile)

                Writer.WriteLine(sNom)
                Writer.WriteLine(sName)
                Writer.WriteLine(sComp)

            End Using

            Return True

        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads the VelriVan config file
    ''' </summary>
    ''' <param name="sName">By Ref String.  The installation path</param>
    ''' <param name="sComp">By Ref String.  Company that holds the copyright for the extension</param>
    ''' <returns>String.  The version of the extension</returns>
    ''' <remarks>Do not call this function</remarks>
    Friend Function CYVOVO_ReadCfg(ByRef sName As String, _
                                  ByRef sComp As String) As String

        ' "xxx" is returned whenever the file is missing, unreadable, not exactly three lines long
        ' or has a blank first line.
        Dim sNom As String = "xxx"
        Dim lLine As Long

        Try

            Dim sAppDataPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
            Dim cfgFile As String = sAppDataPath & "\MiviLin\VelriVan\Install\VelriVan.cfg"

            Dim fileinfo As New FileInfo(cfgFile)

            If fileinfo.Exists Then

                Dim Read As StreamReader = fileinfo.OpenText
                lLine = 0
                ' sName and sComp are assigned while lines are read, before the line count is
                ' checked. A four-line file therefore fills both ByRef arguments but still returns
                ' "xxx". A two-line file sets only sName and leaves sComp as the caller passed it.
                While Read.Peek >= 0
                    If lLine = 0 Then
                        sNom = Read.ReadLine()
                    ElseIf lLine = 1 Then
                        sName = Read.ReadLine()
                    ElseIf lLine = 2 Then
                        sComp = Read.ReadLine()
                    Else
                        Read.ReadLine()
                    End If
                    lLine = lLine + 1
                End While
                Read.Close()

                ' lLine counts the lines read, so 3 means exactly three lines. A first line of "
                ' " is blank after Trim and gives "xxx".
                If lLine = 3 Then
                    If Len(Trim(sNom)) = 0 Then
                        Return "xxx"
                    Else
                        Return sNom
                    End If
                Else
                    Return "xxx"
                End If

            Else
                Return "xxx"
            End If

        Catch
            Return "xxx"
        End Try

    End Function
#End Region
    Public Function ET_GetTrueWinTemp(ByVal sPath As String) As String

        Try

            Dim sArray() As String = Split(sPath, "\", , CompareMethod.Binary)
            Dim iUbound As Integer
            iUbound = UBound(sArray)
            Dim bFound As Boolean = False
            Dim sInc0 As String
            sInc0 = sArray(iUbound)

            Dim sNewPath As String = sArray(0)
            Dim i As Integer
            If UCase(sInc0) <> "TEMP" Then
                sNewPath = sArray(0)
                For i = 1 To UBound(sArray)
                    sNewPath = sNewPath & "\" & sArray(i)
                    If UCase(sArray(i)) = "TEMP" Then
                        bFound = True
                        Exit For
                    End If
                Next i
            Else
                bFound = True
                sNewPath = sPath
            End If

            If bFound = True Then
                Return sNewPath
            Else
                Return ""
            End If

        Catch
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Returns output type from datasource name
    ''' </summary>
    ''' <param name="sInOutDatasetName">Path to datasource</param>
    ''' <returns>String</returns>
    Friend Function ETO_GetOutputType(ByVal sInOutDatasetName As String) As String

        Try
            ' Two checks are made: the dataset's own extension, and the extension of its parent
            ' folder. "C:\d\roads.gdb\streets" has the parent "C:\d\roads.gdb" and so gives
            ' FileGDB, while "C:\d\roads.shp" gives Shapefile.
            Dim sExt As String = Path.GetExtension(sInOutDatasetName)
            Dim sPath As String = Path.GetDirectoryName(sInOutDatasetName)
            Dim sFName As String = Path.GetFileNameWithoutExtension(sInOutDatasetName)
            Dim sExt2 As String = Path.GetExtension(sPath)

            Dim sRet As String
            ' The .gdb parent test runs first, so "C:\d\x.gdb\a.shp" gives FileGDB rather than
            ' Shapefile.
            If sExt2.ToUpper = ".GDB" Then
                sRet = "FileGDB"
            ElseIf sExt.ToUpper = ".SHP" Then
                sRet = "Shapefile"
            Else
                sRet = "Unsupported"
            End If

            Return sRet

        Catch ex As Exception
            ' Inputs such as a bare root like "C:\" have no parent folder. The resulting exception
            ' in the extension comparison makes the function return "Unsupported".
            Return "Unsupported"
        End Try

    End Function
    ''' <summary>
    ''' Returns a list of files from a separated string
    ''' </summary>
    ''' <param name="sFileList">semicolon separated string of files</param>
    ''' <returns>List(Of String)</returns>
    Friend Function ETO_GetFileListFromString(ByVal sFileList As String, Optional ByVal sSeparator As String = ";") As List(Of String)
        Dim sFiles As New List(Of String)
        Try

            ' CChar keeps only the first character of sSeparator, so a separator of ";," splits on
            ' ";" alone.
            Dim files() As String = sFileList.Split(CChar(sSeparator))
            Dim i As Integer
            Dim sName As String
            For i = 0 To UBound(files)
                ' Items are trimmed and blank items dropped: "a.shp; ;b.shp ;" gives "a.shp" and
                ' "b.shp".
                If Len(Trim(files(i))) > 0 Then
                    sName = Trim(files(i))
                    sFiles.Add(sName)
                End If
            Next

            Return sFiles
        Catch ex As Exception

            ' On any exception, such as a Nothing input string, the entries collected so far are
            ' returned, which is an empty list if the split itself failed.
            Return sFiles
        End Try
    End Function

End Module
