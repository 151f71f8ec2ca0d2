' Stand-in for Scripting.FileSystemObject: the two members that DayEndMail calls.
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function FileExists(lPath As String) As Boolean
            Return IO.File.Exists(lPath)
        End Function

        Public Sub DeleteFile(lPath As String)
            IO.File.Delete(lPath)
        End Sub
    End Class

End Namespace
