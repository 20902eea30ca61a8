' Plain stand-in for the Windows Script Runtime's Dictionary, which a tool creates by its ProgId
' through CreateObject (no COM here: Mono's CreateObject makes the managed class of that ProgId).
' The tool never calls a member of it.
Namespace Scripting
    <System.Runtime.InteropServices.ProgId("Scripting.Dictionary")>
    Public Class Dictionary
    End Class
End Namespace
