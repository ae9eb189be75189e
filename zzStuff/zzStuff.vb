Imports System.IO
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Linq
Imports System.Security.Cryptography

''' <summary>
''' The author's helper class that every part holds as Globals.Tools (New zzStuff): text, tag,
''' registry, file, log, SQL, web, mail and cipher helpers grouped in nested objects.
''' </summary>
Public Class zzStuff
    Public Text As New zzzText
    Public Registry As New zzzRegistrySettings
    Public logs As New zzzLogs
    Public file As New zzzFile
    Public Tags As New zzzTags
    Public SQL As New zzzSQL
    Public timer As New zzzTimer
    Public Visual As New zzzVisual
    Public Internet As New zzzInternet
    Public Mail As New zzzMail
    Public DateManip As New zzzDateManip
    Public Encript As New zzzEncript
    Public encrypt As New zzzEncrypt
    Public Encrypt2 As New zzzEncrypt2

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

        ''' <summary>The text from startPos up to the first delimiter (all of it when there is none): "/install Install" gives "/install".</summary>
        Public Function ExtractFirstWord(ByVal text As String, ByVal delimiter As String, ByVal startPos As Integer) As String
            If text Is Nothing Then Return ""
            If startPos > 0 Then text = If(startPos < text.Length, text.Substring(startPos), "")
            Dim pos As Integer = If(String.IsNullOrEmpty(delimiter), -1, text.IndexOf(delimiter, StringComparison.Ordinal))
            If pos < 0 Then Return text
            Return text.Substring(0, pos)
        End Function

        ''' <summary>
        ''' The first item before the delimiter ("CODE,Description" gives "CODE"; all of the text when
        ''' there is no delimiter). With removeFromSource the item and its delimiter are cut from
        ''' text, so repeated calls walk along a list.
        ''' </summary>
        Public Function ExtractCode(ByRef text As String, Optional ByVal removeFromSource As Boolean = True, Optional ByVal delimiter As String = ",") As String
            If text Is Nothing Then text = ""
            Dim pos As Integer = If(String.IsNullOrEmpty(delimiter), -1, text.IndexOf(delimiter, StringComparison.Ordinal))
            Dim code As String
            If pos < 0 Then
                code = text
                If removeFromSource Then text = ""
            Else
                code = text.Substring(0, pos)
                If removeFromSource Then text = text.Substring(pos + delimiter.Length)
            End If
            Return code
        End Function

        ''' <summary>Reduces "CODE,Description" to "CODE" in place; text without the delimiter stays as it is.</summary>
        Public Sub ExtractCodeIfNeedBe(ByRef text As String, Optional ByVal delimiter As String = ",")
            If text Is Nothing Then Return
            If text.IndexOf(delimiter, StringComparison.Ordinal) >= 0 Then text = Trim(ExtractCode(text, False, delimiter))
        End Sub

        ''' <summary>The item that follows code in a comma list ("A,Alpha,B,Beta", "B" gives "Beta"); "" when code is not there.</summary>
        Public Function ExtractCodeAfterThisCode(ByVal list As String, ByVal code As String) As String
            If list Is Nothing Then Return ""
            Dim items() As String = list.Split(","c)
            For i As Integer = 0 To items.Length - 2
                If String.Equals(Trim(items(i)), Trim(code), StringComparison.OrdinalIgnoreCase) Then Return items(i + 1)
            Next
            Return ""
        End Function

        ''' <summary>The text after the last delimiter (all of it when there is none); startPos skips the first characters.</summary>
        Public Function ExtractLastWord(ByVal text As String, ByVal delimiter As String, ByVal startPos As Integer) As String
            If text Is Nothing Then Return ""
            If startPos > 0 Then text = If(startPos < text.Length, text.Substring(startPos), "")
            Dim pos As Integer = If(String.IsNullOrEmpty(delimiter), -1, text.LastIndexOf(delimiter, StringComparison.Ordinal))
            If pos < 0 Then Return text
            Return text.Substring(pos + delimiter.Length)
        End Function

        ''' <summary>The first word: the text up to the first space or control character.</summary>
        Public Function ExtractFirstWordCharLess32(ByVal text As String) As String
            If text Is Nothing Then Return ""
            For i As Integer = 0 To text.Length - 1
                If AscW(text(i)) <= 32 Then Return text.Substring(0, i)
            Next
            Return text
        End Function

        ''' <summary>Keeps letters, digits, spaces and the characters of allowed1/allowed2 ("@." for an e-mail address).</summary>
        Public Function ExtractChrsSpaceAndNumbers(ByVal text As String, ByVal allowed1 As String, ByVal allowed2 As String) As String
            If text Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In text
                If Char.IsLetterOrDigit(c) OrElse c = " "c OrElse (allowed1 & allowed2).IndexOf(c) >= 0 Then sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The letters of a text: "AB12" gives "AB" (the other arguments are 0 at every call).</summary>
        Public Function ExtractLetters(ByVal text As String, Optional ByVal p2 As Integer = 0, Optional ByVal p3 As Integer = 0, Optional ByVal p4 As Integer = 0) As String
            If text Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In text
                If Char.IsLetter(c) Then sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The digits of a text: "AB12" gives "12" (the other arguments are 0 at every call).</summary>
        Public Function ExtractNumbers(ByVal text As String, Optional ByVal p2 As Integer = 0, Optional ByVal p3 As Integer = 0, Optional ByVal p4 As Integer = 0) As String
            If text Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In text
                If Char.IsDigit(c) Then sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Line lineNo (1 is the first) of a text split by separator; "" past the end.</summary>
        Public Function ExtractLine(ByVal text As String, ByVal lineNo As Integer, ByVal separator As String) As String
            If text Is Nothing OrElse lineNo < 1 Then Return ""
            Dim lines() As String = text.Split(New String() {separator}, StringSplitOptions.None)
            If lineNo > lines.Length Then Return ""
            Return lines(lineNo - 1)
        End Function

        ''' <summary>Splits a text on the delimiter.</summary>
        Public Function ExtractTextToArray(ByVal text As String, ByVal delimiter As String) As String()
            If text Is Nothing Then text = ""
            Return text.Split(New String() {delimiter}, StringSplitOptions.None)
        End Function

        ''' <summary>The text followed by separator when it is not blank, else "" (for joining words).</summary>
        Public Function AddPrefixIfNotBlank(ByVal text As String, ByVal separator As String) As String
            If String.IsNullOrEmpty(text) Then Return ""
            Return text & separator
        End Function

        ''' <summary>How often letter occurs in text.</summary>
        Public Function CountCertainLetters(ByVal text As String, ByVal letter As String) As Integer
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(letter) Then Return 0
            Dim count As Integer = 0
            Dim pos As Integer = text.IndexOf(letter, StringComparison.Ordinal)
            While pos >= 0
                count += 1
                pos = text.IndexOf(letter, pos + letter.Length, StringComparison.Ordinal)
            End While
            Return count
        End Function

        ''' <summary>True when the text is a number.</summary>
        Public Function isANumber(ByVal text As String) As Boolean
            If text Is Nothing OrElse Trim(text) = "" Then Return False
            Return IsNumeric(text)
        End Function

        ''' <summary>The text left-aligned in a field of width characters, filled with pad.</summary>
        Public Function padstringL(ByVal text As String, ByVal width As Integer, ByVal pad As String) As String
            If text Is Nothing Then text = ""
            If String.IsNullOrEmpty(pad) Then pad = " "
            Return text.PadRight(width, pad(0))
        End Function

        ''' <summary>Drops one trailing comma.</summary>
        Public Sub RemoveLastComma(ByRef text As String)
            If text IsNot Nothing AndAlso text.EndsWith(",") Then text = text.Substring(0, text.Length - 1)
        End Sub

        ''' <summary>The text count times over.</summary>
        Public Function RepeatString(ByVal text As String, ByVal count As Integer) As String
            Dim sb As New System.Text.StringBuilder
            For i As Integer = 1 To count
                sb.Append(text)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Removes the control characters (below 32) such as CR, LF and tab.</summary>
        Public Function StripHidden(ByVal text As String, Optional ByVal mode As Integer = 0) As String
            If text Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In text
                If AscW(c) >= 32 Then sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>StripHidden, then Trim.</summary>
        Public Function StripHiddenAndTrim(ByVal text As String, ByVal mode As Integer) As String
            Return Trim(StripHidden(text, mode))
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

        ''' <summary>Deletes a key and everything below it under HKEY_CURRENT_USER.</summary>
        Public Sub DeleteLocalUserSubKey(ByVal subKey As String)
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(subKey)
        End Sub

        ''' <summary>Reads a value under HKEY_LOCAL_MACHINE ("" is the key's default value); the default when missing.</summary>
        Public Function getLocalMachine(ByVal subKey As String, ByVal valueName As String, ByVal defaultValue As String) As String
            Try
                Using key As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subKey)
                    If key Is Nothing Then Return defaultValue
                    Dim value As Object = key.GetValue(valueName, Nothing)
                    If value Is Nothing Then Return defaultValue
                    Return value.ToString()
                End Using
            Catch ex As System.Security.SecurityException
                Return defaultValue
            End Try
        End Function

        ''' <summary>
        ''' Saves (save True) or restores a CheckBox's Checked or a TextBox's Text under
        ''' HKCU\Software\regPath, named after the control; defaultValue applies when nothing is saved
        ''' (Nothing leaves the control as it is).
        ''' </summary>
        Public Sub MakeTxtPersistant(ByVal save As Boolean, ByVal ctrl As Control, ByVal regPath As String, ByVal kind As fieldType, ByVal defaultValue As Object)
            Dim subKey As String = "Software\" & regPath
            If save Then
                If kind = fieldType.checkBox Then
                    SaveLocalUser(subKey, ctrl.Name, If(CType(ctrl, CheckBox).Checked, 1, 0))
                Else
                    SaveLocalUser(subKey, ctrl.Name, ctrl.Text)
                End If
            Else
                Dim saved As String = getLocalUser(subKey, ctrl.Name, Nothing)
                If kind = fieldType.checkBox Then
                    If saved IsNot Nothing Then
                        CType(ctrl, CheckBox).Checked = (Val(saved) <> 0)
                    ElseIf defaultValue IsNot Nothing Then
                        CType(ctrl, CheckBox).Checked = CBool(defaultValue)
                    End If
                Else
                    If saved IsNot Nothing Then
                        ctrl.Text = saved
                    ElseIf defaultValue IsNot Nothing Then
                        ctrl.Text = CStr(defaultValue)
                    End If
                End If
            End If
        End Sub
    End Class

    Public Class zzzFile
        ''' <summary>Creates the folder (and its parents) when it is missing.</summary>
        Public Sub CheckDirectoryExistsOrCreate(ByVal path As String)
            If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
        End Sub

        ''' <summary>
        ''' Runs a program whose path may hold spaces with the given arguments; waitForExit waits until
        ''' it ends, hideWindow starts it without a window.
        ''' </summary>
        Public Sub ExecuteProcessWithLongName(ByVal exe As String, ByVal arguments As String, ByVal waitForExit As Boolean, ByVal hideWindow As Boolean)
            exe = LocalPath(exe)
            Dim info As New ProcessStartInfo(exe, arguments)
            info.UseShellExecute = False
            info.CreateNoWindow = hideWindow
            info.WorkingDirectory = Path.GetDirectoryName(exe)
            Using p As Process = Process.Start(info)
                If waitForExit AndAlso p IsNot Nothing Then p.WaitForExit()
            End Using
        End Sub

        ''' <summary>Opens a document (PDF, workbook, ...) with the program the shell associates with it.</summary>
        Public Sub OpenDocument(ByVal path As String)
            startProcess(path)
        End Sub

        ''' <summary>Shell-starts a file (.msi, .bat, a document) without waiting.</summary>
        Public Sub startProcess(ByVal path As String)
            Dim info As New ProcessStartInfo(LocalPath(path))
            info.UseShellExecute = True
            Process.Start(info)
        End Sub

        ''' <summary>Starts a program with arguments without waiting.</summary>
        Public Sub ExecuteProcessWithArg(ByVal exe As String, ByVal arguments As String)
            exe = LocalPath(exe)
            Process.Start(New ProcessStartInfo(exe, arguments) With {.UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(exe)})
        End Sub

        ''' <summary>The path with this system's folder separator: a program started from a path written with "\" finds the files beside it.</summary>
        Private Shared Function LocalPath(ByVal p As String) As String
            Return p.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        ''' <summary>True when a process of that name (without .exe, any case) runs on this machine.</summary>
        Public Function CheckIfProcessRunning(ByVal processName As String) As Boolean
            For Each p As Process In Process.GetProcesses()
                Try
                    Dim name As String = p.ProcessName
                    ' A program run through Mono is named after the runtime: its own name is the first .exe of its command line.
                    If name.StartsWith("mono", StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists("/proc/" & p.Id & "/cmdline") Then
                        Dim exe As String = IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0)).FirstOrDefault(Function(a) a.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
                        If exe IsNot Nothing Then name = Path.GetFileName(exe)
                    End If
                    If String.Equals(Path.GetFileNameWithoutExtension(name), processName, StringComparison.OrdinalIgnoreCase) Then Return True
                Catch ex As InvalidOperationException
                Catch ex As IOException
                End Try
            Next
            Return False
        End Function

        ''' <summary>Deletes the files of a folder that match the pattern ("*.*", "SalesOrder*.pdf"); files in use stay.</summary>
        Public Sub DeleteAllFilesInDirWith(ByVal folder As String, ByVal pattern As String)
            If Not Directory.Exists(folder) Then Return
            For Each f As String In Directory.GetFiles(folder, pattern)
                Try
                    IO.File.Delete(f)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
        End Sub

        ''' <summary>The program the shell opens files of that extension (".pdf") with; "" when none is registered.</summary>
        Public Function getFileAssociationPath(ByVal extension As String) As String
            Try
                Dim progId As String = Nothing
                Using key As RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(extension)
                    If key IsNot Nothing Then progId = CStr(key.GetValue("", Nothing))
                End Using
                If String.IsNullOrEmpty(progId) Then Return ""
                Using key As RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(progId & "\shell\open\command")
                    If key Is Nothing Then Return ""
                    Return CStr(key.GetValue("", ""))
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>Reads a whole file into text; False (text unchanged) when it cannot be read.</summary>
        Public Function ReadFileToText(ByVal fileName As String, ByRef text As String) As Boolean
            Try
                text = IO.File.ReadAllText(fileName)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes text to a file, replacing it (overwrite) or appending to it, creating the folder when
        ''' createFolder; False when it cannot be written.
        ''' </summary>
        Public Function WriteTextToFile(ByVal fileName As String, ByVal text As String, Optional ByVal overwrite As Boolean = True, Optional ByVal createFolder As Boolean = True) As Boolean
            Try
                Dim folder As String = Path.GetDirectoryName(fileName)
                If createFolder AndAlso folder <> "" Then Directory.CreateDirectory(folder)
                If overwrite Then
                    IO.File.WriteAllText(fileName, text)
                Else
                    IO.File.AppendAllText(fileName, text)
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Stamps the file with the current date and time.</summary>
        Public Sub setFileDate(ByVal path As String)
            If Not IO.File.Exists(path) Then Return
            Dim now As DateTime = DateTime.Now
            IO.File.SetCreationTime(path, now)
            IO.File.SetLastWriteTime(path, now)
        End Sub
    End Class

    Public Class zzzLogs
        ''' <summary>HKCU key whose "debug" value (1 on, 0 off) switches debugPrintLine on.</summary>
        Public registeryLogSwitch As String = ""
        ''' <summary>Folder of the named logs (debugLog, error, ...); the program's folder when not set.</summary>
        Public LogDirectory As String = ""
        ''' <summary>Also show each error message in a message box (Ctrl held at start-up).</summary>
        Public showMessageBox As Boolean = False

        ''' <summary>The file of a named log: LogDirectory\name.log (name in lower case, so "Error" and "error" meet).</summary>
        Private Function LogFileName(ByVal logName As String) As String
            Dim folder As String = LogDirectory
            If String.IsNullOrEmpty(folder) Then folder = AppDomain.CurrentDomain.BaseDirectory
            Return Path.Combine(folder, logName.ToLowerInvariant() & ".log")
        End Function

        ''' <summary>True when the "debug" value under registeryLogSwitch is set to a non-zero number.</summary>
        Private Function DebugIsOn() As Boolean
            If String.IsNullOrEmpty(registeryLogSwitch) Then Return False
            Dim value As String = New zzzRegistrySettings().getLocalUser(registeryLogSwitch, "debug", "0")
            Return Val(value) <> 0
        End Function

        ''' <summary>Writes a line to the debugLog log, tagged with where it came from, when the debug switch is on.</summary>
        Public Sub debugPrintLine(ByVal tag As String, ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal s4 As String, ByVal s5 As String, ByVal s6 As String, ByVal s7 As String, ByVal s8 As String, ByVal s9 As String, ByVal s10 As String, ByVal maxFileSize As Long)
            If Not DebugIsOn() Then Return
            Try
                LogToActualFile(LogFileName("debugLog"), tag, s1, s2, s3, s4, s5, s6, s7, s8, s9, s10, maxFileSize)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Sub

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
            If maxFileSize > 0 AndAlso IO.File.Exists(fileName) AndAlso New FileInfo(fileName).Length > maxFileSize Then
                IO.File.Delete(fileName)
            End If
            IO.File.AppendAllText(fileName, line.ToString() & vbCrLf)
        End Sub

        ''' <summary>Appends a line to the named log (LogDirectory\logName.log); options is 0 at every call.</summary>
        Public Sub LogToFile(ByVal logName As String, ByVal message As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String, ByVal a5 As String, ByVal a6 As String, ByVal a7 As String, ByVal a8 As String, ByVal a9 As String, ByVal a10 As String, ByVal maxFileSize As Long, ByVal options As Integer)
            LogToActualFile(LogFileName(logName), message, a1, a2, a3, a4, a5, a6, a7, a8, a9, a10, maxFileSize)
        End Sub

        ''' <summary>Appends the message to the error log; with showMessageBox it is also shown.</summary>
        Public Sub LogErrorMessage(ByVal message As String, Optional ByVal detail As String = "")
            Try
                LogToActualFile(LogFileName("error"), message, detail, "", "", "", "", "", "", "", "", "", 1024000)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
            If showMessageBox Then MsgBox(message & If(String.IsNullOrEmpty(detail), "", vbCrLf & detail), MsgBoxStyle.Exclamation)
        End Sub

        ''' <summary>Opens the error log in the shell.</summary>
        Public Sub OpenErrorLog()
            OpenLogByName("error", False)
        End Sub

        ''' <summary>Opens the named log in the shell; createIfMissing starts an empty one when there is none yet.</summary>
        Public Sub OpenLogByName(ByVal logName As String, ByVal createIfMissing As Boolean)
            Dim fileName As String = LogFileName(logName)
            If Not IO.File.Exists(fileName) Then
                If Not createIfMissing Then Return
                Directory.CreateDirectory(Path.GetDirectoryName(fileName))
                IO.File.WriteAllText(fileName, "")
            End If
            Process.Start(New ProcessStartInfo(fileName) With {.UseShellExecute = True})
        End Sub
    End Class

    Public Class zzzTags
        ''' <summary>
        ''' The text between startMarker and the next endMarker, searching from startPos (0 is the
        ''' start; markers in any case); defaultValue when either marker is missing.
        ''' </summary>
        Public Function HTMLGetSection(ByVal startMarker As String, ByVal text As String, ByVal endMarker As String, ByVal defaultValue As String, ByVal startPos As Integer) As String
            If text Is Nothing OrElse startPos >= text.Length Then Return defaultValue
            Dim s As Integer = text.IndexOf(startMarker, Math.Max(startPos, 0), StringComparison.OrdinalIgnoreCase)
            If s < 0 Then Return defaultValue
            s += startMarker.Length
            Dim e As Integer = text.IndexOf(endMarker, s, StringComparison.OrdinalIgnoreCase)
            If e < 0 Then Return defaultValue
            Return text.Substring(s, e - s)
        End Function

        ''' <summary>The value of a &lt;tag&gt;value&lt;/tag&gt; section; defaultValue when the tag is missing.</summary>
        Public Function HTMLGetSectionFromTag(ByVal tag As String, ByVal text As String, Optional ByVal defaultValue As String = "", Optional ByVal startPos As Integer = 0) As String
            Return HTMLGetSection("<" & tag & ">", text, "</" & tag & ">", defaultValue, startPos)
        End Function
    End Class

    Public Class zzzSQL
        ''' <summary>
        ''' A date as an SQL literal: 'yyyy-MM-dd' or, withTime, 'yyyy-MM-dd HH:mm:ss'; accessFormat
        ''' gives the #MM/dd/yyyy# form of Access.
        ''' </summary>
        Public Function QueryDate(ByVal value As Object, Optional ByVal withTime As Boolean = False, Optional ByVal accessFormat As Boolean = False) As String
            Dim d As Date = CDate(value)
            If accessFormat Then
                Return "#" & d.ToString(If(withTime, "MM\/dd\/yyyy HH:mm:ss", "MM\/dd\/yyyy"), Globalization.CultureInfo.InvariantCulture) & "#"
            End If
            Return "'" & d.ToString(If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' A text as a quoted SQL literal, cut to size characters (size 0: no limit), quotes doubled;
        ''' clean also drops control characters.
        ''' </summary>
        Public Function CleanTextForSQL(ByVal value As Object, ByVal size As Integer, ByVal clean As Boolean) As String
            Dim s As String = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
            If clean Then s = New zzzText().StripHidden(s, 0)
            If size > 0 AndAlso s.Length > size Then s = s.Substring(0, size)
            Return "'" & s.Replace("'", "''") & "'"
        End Function
    End Class

    Public Class zzzTimer
        Private watch As New Stopwatch

        ''' <summary>Starts timing afresh.</summary>
        Public Sub start()
            watch.Restart()
        End Sub

        ''' <summary>Seconds since start, e.g. "1.234 sec".</summary>
        Public Function getTimeElapsed() As String
            Return watch.Elapsed.TotalSeconds.ToString("0.000", Globalization.CultureInfo.InvariantCulture) & " sec"
        End Function
    End Class

    Public Class zzzVisual
        ''' <summary>Shows the wait cursor (True) or the normal one (False).</summary>
        Public Sub HourGlass(ByVal isOn As Boolean)
            Cursor.Current = If(isOn, Cursors.WaitCursor, Cursors.Default)
        End Sub
    End Class

    Public Class zzzInternet
        ''' <summary>Why the last GetURL or OpenURLInBrowser failed.</summary>
        Public LastGetURLerror As String = ""

        ''' <summary>The body of an HTTP GET; "" (and LastGetURLerror set) when it fails.</summary>
        Public Function GetURL(ByVal url As String) As String
            LastGetURLerror = ""
            Try
                Using client As New System.Net.WebClient()
                    client.Encoding = System.Text.Encoding.UTF8
                    Return client.DownloadString(url)
                End Using
            Catch ex As Exception
                LastGetURLerror = ex.Message
                Return ""
            End Try
        End Function

        ''' <summary>Opens the address in the default browser; LastGetURLerror tells when there is none.</summary>
        Public Sub OpenURLInBrowser(ByVal url As String)
            Try
                Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
            Catch ex As Exception
                LastGetURLerror = ex.Message
            End Try
        End Sub

        ''' <summary>True for a web address such as www.example.com or https://example.com/x; a blank one passes when allowBlank.</summary>
        Public Function IsValidWebAddress(ByVal url As String, ByVal allowBlank As Boolean) As Boolean
            If url Is Nothing OrElse Trim(url) = "" Then Return allowBlank
            Dim address As String = Trim(url)
            If address.IndexOf("://", StringComparison.Ordinal) < 0 Then address = "http://" & address
            Dim u As Uri = Nothing
            If Not Uri.TryCreate(address, UriKind.Absolute, u) Then Return False
            Return (u.Scheme = Uri.UriSchemeHttp OrElse u.Scheme = Uri.UriSchemeHttps) AndAlso u.Host.Contains(".") AndAlso Not address.Contains(" ")
        End Function

        ''' <summary>The text URL-encoded, cut to maxLength characters.</summary>
        Public Function URLEncode(ByVal text As String, ByVal maxLength As Long) As String
            Dim s As String = System.Net.WebUtility.UrlEncode(If(text, ""))
            If s.Length > maxLength Then s = s.Substring(0, CInt(maxLength))
            Return s
        End Function
    End Class

    Public Class zzzMail
        ''' <summary>True for an address of the form name@domain.tld; a blank one passes when allowBlank.</summary>
        Public Function IsValidEmail(ByVal address As String, ByVal allowBlank As Boolean) As Boolean
            If address Is Nothing OrElse Trim(address) = "" Then Return allowBlank
            Return System.Text.RegularExpressions.Regex.IsMatch(Trim(address), "^[^@\s,;]+@[^@\s,;]+\.[^@\s,;.]+$")
        End Function

        ''' <summary>
        ''' Sends a mail through Outlook (Outlook.Application), with the attachment when given;
        ''' False when Outlook is not there or refuses.
        ''' </summary>
        Public Function OutlookSendMail(ByVal sendTo As String, ByVal subject As String, ByVal body As String, ByVal attachment As String, ByVal cc As String, ByVal bcc As String) As Boolean
            Try
                Dim outlook As Object = CreateObject("Outlook.Application")
                Dim item As Object = outlook.CreateItem(0)
                item.To = sendTo
                If cc <> "" Then item.CC = cc
                If bcc <> "" Then item.BCC = bcc
                item.Subject = subject
                item.Body = body
                If attachment <> "" Then item.Attachments.Add(attachment)
                item.Send()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sends a mail through the SMTP server (port 0: 25) to address, from that address, with the
        ''' attachments that are given.
        ''' </summary>
        Public Sub Send_e_mail(ByVal server As Object, ByVal address As String, ByVal subject As String, ByVal body As String, ByVal displayName As String, ByVal port As Integer, ByVal attach1 As String, ByVal attach2 As String, ByVal attach3 As String, ByVal attach4 As String, ByVal attach5 As String, ByVal attach6 As String, ByVal attach7 As String, ByVal attach8 As String, ByVal attach9 As String, ByVal attach10 As String)
            Using message As New System.Net.Mail.MailMessage(New System.Net.Mail.MailAddress(address, displayName), New System.Net.Mail.MailAddress(address, displayName))
                message.Subject = subject
                message.Body = body
                For Each a As String In New String() {attach1, attach2, attach3, attach4, attach5, attach6, attach7, attach8, attach9, attach10}
                    If Not String.IsNullOrEmpty(a) Then message.Attachments.Add(New System.Net.Mail.Attachment(a))
                Next
                Using client As New System.Net.Mail.SmtpClient(CStr(server), If(port = 0, 25, port))
                    client.Send(message)
                End Using
            End Using
        End Sub
    End Class

    Public Class zzzDateManip
        ''' <summary>"20241231" gives 31 Dec 2024.</summary>
        Public Function ConvertYYYMMDDtoDate(ByVal text As String) As Date
            Return DateSerial(CInt(Val(Left(text, 4))), CInt(Val(Mid(text, 5, 2))), CInt(Val(Mid(text, 7, 2))))
        End Function
    End Class

    ''' <summary>Symmetric text ciphers shared by the three encryption helpers: Base64 text out and in.</summary>
    Private Shared Function CipherText(ByVal algorithm As SymmetricAlgorithm, ByVal text As String, ByVal encrypting As Boolean) As String
        Using algorithm
            If encrypting Then
                Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(If(text, ""))
                Using t As ICryptoTransform = algorithm.CreateEncryptor()
                    Return Convert.ToBase64String(t.TransformFinalBlock(data, 0, data.Length))
                End Using
            Else
                Dim data() As Byte = Convert.FromBase64String(Trim(If(text, "")))
                Using t As ICryptoTransform = algorithm.CreateDecryptor()
                    Return System.Text.Encoding.UTF8.GetString(t.TransformFinalBlock(data, 0, data.Length))
                End Using
            End If
        End Using
    End Function

    Public Class zzzEncript
        Private Const KeyText As String = "zzStuff.Encript"

        Private Function Algorithm() As SymmetricAlgorithm
            Dim des As TripleDES = TripleDES.Create()
            Using md5 As MD5 = MD5.Create()
                des.Key = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(KeyText))
            End Using
            des.IV = New Byte(7) {}
            Return des
        End Function

        ''' <summary>Encrypts a text (a stored password) with TripleDES.</summary>
        Public Function Encript(ByVal text As String) As String
            Return CipherText(Algorithm(), text, True)
        End Function

        ''' <summary>Decrypts what Encript gave; "" when the text is not such a cipher.</summary>
        Public Function Dycript(ByVal text As String) As String
            Try
                Return CipherText(Algorithm(), text, False)
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class

    Public Class zzzEncrypt
        Private Const KeyText As String = "zzStuff.encrypt"

        Private Function Algorithm() As SymmetricAlgorithm
            Dim aes As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                aes.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(KeyText))
            End Using
            aes.IV = New Byte(15) {}
            Return aes
        End Function

        ''' <summary>Encrypts a text with AES.</summary>
        Public Function Encrypt(ByVal text As String) As String
            Return CipherText(Algorithm(), text, True)
        End Function

        ''' <summary>Decrypts what Encrypt gave; "" when the text is not such a cipher.</summary>
        Public Function Decrypt(ByVal text As String) As String
            Try
                Return CipherText(Algorithm(), text, False)
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class

    Public Class zzzEncrypt2
        ''' <summary>The key the callers encrypt with; an empty key stands for it.</summary>
        Private Const DefaultKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

        Private Function Algorithm(ByVal key As String) As SymmetricAlgorithm
            If String.IsNullOrEmpty(key) Then key = DefaultKey
            Dim hash() As Byte
            Using sha As SHA384 = SHA384.Create()
                hash = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
            End Using
            Dim aes As Aes = Aes.Create()
            aes.Key = hash.Take(32).ToArray()
            aes.IV = hash.Skip(32).Take(16).ToArray()
            Return aes
        End Function

        ''' <summary>Encrypts a text with AES, key and IV taken from the SHA384 hash of key.</summary>
        Public Function EncryptSHA384(ByVal text As String, ByVal key As String) As String
            Return CipherText(Algorithm(key), text, True)
        End Function

        ''' <summary>Decrypts what EncryptSHA384 gave with the same key; "" when the text is not such a cipher.</summary>
        Public Function DecryptSHA384(ByVal text As String, ByVal key As String) As String
            Try
                Return CipherText(Algorithm(key), text, False)
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class
End Class
