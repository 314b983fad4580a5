' Stand-in for the COM class WScript.Shell, built where the build is not on Windows: CreateObject
' finds it by its ProgId. A shortcut is written as a small text file with its target, working
' folder, icon and window style; a folder that does not exist makes Save fail.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Global.WScript

    <ProgId("WScript.Shell")>
    Public Class WshShell
        Public Function CreateShortcut(ByVal pathLink As String) As WshShortcut
            Return New WshShortcut With {.FullName = pathLink}
        End Function
    End Class

    Public Class WshShortcut
        Public Property FullName As String
        Public Property TargetPath As String
        Public Property WorkingDirectory As String
        Public Property IconLocation As String
        Public Property WindowStyle As Integer

        Public Sub Save()
            File.WriteAllLines(FullName, {"[Shortcut]", "Target=" & TargetPath, "WorkingDirectory=" & WorkingDirectory,
                                          "IconLocation=" & IconLocation, "WindowStyle=" & WindowStyle})
        End Sub
    End Class

End Namespace
