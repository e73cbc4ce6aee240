' Stand-in for the Windows Scripting Runtime object "Scripting.FileSystemObject", which
' CreateObject can't reach without COM. It holds only the member that TxtDate calls.
<System.Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject

    Public Function FileExists(ByVal path As String) As Boolean
        Return System.IO.File.Exists(path)
    End Function

End Class
