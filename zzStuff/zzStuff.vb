Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The author's helper class that every part holds as Globals.Tools (New zzStuff): small text,
''' registry, file and log helpers grouped in nested objects.
''' </summary>
Public Class zzStuff
    Public Text As New zzzText
    Public Registry As New zzzRegistrySettings
    Public logs As New zzzLogs

    ''' <summary>Pauses for the given seconds while the window keeps answering.</summary>
    Public Sub WaitFor(ByVal seconds As Double)
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < until
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(20)
        End While
    End Sub

    Public Class zzzText
        ''' <summary>Drops the part after the last delimiter: "1.2.3.4", "." gives "1.2.3".</summary>
        Public Function RemoveLastWord(ByVal text As String, ByVal delimiter As String) As String
            If text Is Nothing Then Return ""
            Dim pos As Integer = text.LastIndexOf(delimiter, StringComparison.Ordinal)
            If pos < 0 Then Return text
            Return text.Substring(0, pos)
        End Function
    End Class

    Public Class zzzRegistrySettings
        Public Enum fieldType
            checkBox
            textBox
        End Enum

        ''' <summary>Reads a value under HKEY_CURRENT_USER; the default when the key or value is missing.</summary>
        Public Function getLocalUser(ByVal subKey As String, ByVal valueName As String, ByVal defaultValue As String) As String
            Using key As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey)
                If key Is Nothing Then Return defaultValue
                Dim value As Object = key.GetValue(valueName, Nothing)
                If value Is Nothing Then Return defaultValue
                Return value.ToString()
            End Using
        End Function

        ''' <summary>Writes a value under HKEY_CURRENT_USER, creating the key.</summary>
        Public Sub SaveLocalUser(ByVal subKey As String, ByVal valueName As String, ByVal value As Object)
            Using key As RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(subKey)
                key.SetValue(valueName, value)
            End Using
        End Sub
    End Class

    Public Class zzzLogs
        ''' <summary>
        ''' Appends a time-stamped line (the message and the non-empty extra values, tab separated) to
        ''' the file, creating its folder; a file past maxFileSize is started afresh.
        ''' </summary>
        Public Sub LogToActualFile(ByVal fileName As String, ByVal message As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String, ByVal a5 As String, ByVal a6 As String, ByVal a7 As String, ByVal a8 As String, ByVal a9 As String, ByVal a10 As String, ByVal maxFileSize As Long)
            Dim line As New System.Text.StringBuilder(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & message)
            For Each extra As String In New String() {a1, a2, a3, a4, a5, a6, a7, a8, a9, a10}
                If Not String.IsNullOrEmpty(extra) Then line.Append(vbTab & extra)
            Next
            Dim folder As String = Path.GetDirectoryName(fileName)
            If folder <> "" Then Directory.CreateDirectory(folder)
            If maxFileSize > 0 AndAlso File.Exists(fileName) AndAlso New FileInfo(fileName).Length > maxFileSize Then
                File.Delete(fileName)
            End If
            File.AppendAllText(fileName, line.ToString() & vbCrLf)
        End Sub
    End Class
End Class
