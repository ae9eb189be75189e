' Stand-in for the Windows Script Host COM library (IWshRuntimeLibrary, ProgId WScript.Shell):
' there is no COM here. A shortcut is saved as a small text file that names its target,
' arguments, description and window style.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace IWshRuntimeLibrary

    <ProgId("WScript.Shell")>
    Public Class WshShell
        Public Function CreateShortcut(ByVal pathLink As String) As Object
            Return New IWshShortcut With {.FullName = pathLink}
        End Function
    End Class

    Public Class IWshShortcut
        Public FullName As String = ""
        Public TargetPath As String = ""
        Public Arguments As String = ""
        Public Description As String = ""
        Public WindowStyle As Integer = 1

        Public Sub Save()
            File.WriteAllText(FullName, "[Shortcut]" & vbCrLf & "TargetPath=" & TargetPath & vbCrLf & "Arguments=" & Arguments & vbCrLf &
                              "Description=" & Description & vbCrLf & "WindowStyle=" & WindowStyle & vbCrLf)
        End Sub
    End Class

End Namespace
