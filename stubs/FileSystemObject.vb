' Stand-in for the Windows Script runtime's Scripting.FileSystemObject, a COM object that is not to
' be had here. CreateObject("Scripting.FileSystemObject") makes this class by its ProgId. It has
' only the member that CRLF calls.
Namespace Scripting

    <Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject

        ''' <summary>The extension of the path's last name without its dot, "" when it has none.</summary>
        Public Function GetExtensionName(Path As String) As String
            Return Mid(IO.Path.GetExtension(Path), 2)
        End Function

    End Class

End Namespace
