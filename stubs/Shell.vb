' Stand-in for the Windows Script Host's WScript.Shell, a COM object that is not to be had here.
' CreateObject("WScript.Shell") makes this class by its ProgId. It has only the members that CRLF
' calls. Special folders are folders of their own under the user's home folder, and a shortcut is
' a file that holds its target path as plain text.
Namespace WScript

    <Runtime.InteropServices.ProgId("WScript.Shell")>
    Public Class Shell

        ''' <summary>The path of the folder for Name, created when it is absent.</summary>
        Public Function SpecialFolders(Name As String) As String
            Return IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), Name)).FullName
        End Function

        Public Function CreateShortcut(Path As String) As Shortcut
            Return New Shortcut With {.Path = Path}
        End Function

    End Class

    Public Class Shortcut

        Friend Path As String

        Public Property TargetPath As String

        ''' <summary>Writes the shortcut file, holding the target path.</summary>
        Public Sub Save()
            IO.File.WriteAllText(Path, TargetPath)
        End Sub

    End Class

End Namespace
