' Plain stand-in for the product's runner CYVOVORun.exe, which the toolbox starts with one command
' string. It refuses every licence request (IsLicensed, ReleaseLicense: exit code 1), records any
' other command in CYVOVORun.log beside itself (one line, the arguments tab-separated exactly as the
' command line split them) and exits 0. "--register" stores its own folder as InstallPath under
' HKEY_CURRENT_USER\SOFTWARE\MiviLin\ETGeoWizards, where the toolbox looks for the runner.
Imports System.IO
Imports Microsoft.Win32

Module Program
    Function Main(ByVal args As String()) As Integer
        Dim sFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        If args.Length = 1 AndAlso args(0) = "--register" Then
            Using oKey As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\MiviLin\ETGeoWizards")
                oKey.SetValue("InstallPath", sFolder)
            End Using
            Console.WriteLine("InstallPath = " & sFolder)
            Return 0
        End If
        If args.Length > 0 AndAlso (args(0) = "IsLicensed" OrElse args(0) = "ReleaseLicense") Then
            Return 1
        End If
        File.AppendAllText(Path.Combine(sFolder, "CYVOVORun.log"), String.Join(vbTab, args) & vbLf)
        Return 0
    End Function
End Module
