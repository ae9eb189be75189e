Imports System.IO
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Sets the add-in going as Excel and a fresh install would (as examples/ExcelHost does): the working
''' folder is a copy of product/ in the tests' own HOME, WorkingDirectory and ClientInstallLocation
''' point at it and at the Sage stand-in, and one Excel stand-in hosts AddinModule for the whole run
''' (the add-in initialises Sage once per process, as in Excel).
''' </summary>
Public NotInheritable Class EngineHost
    Public Shared ReadOnly App As New Excel.Application
    Public Shared ReadOnly Addin As PostTrans200.AddinModule
    Public Shared ReadOnly WorkingDirectory As String

    Shared Sub New()
        Dim home As String = Environment.GetEnvironmentVariable("HOME")
        If home Is Nothing OrElse Not home.StartsWith("/tmp/PostTrans200obj.Tests.home") Then Throw New InvalidOperationException("Run the engine tests with their runsettings (HOME is the tests' own).")
        If Directory.Exists(home) Then Directory.Delete(home, True)
        Dim product As String = Path.Combine(RepoRoot(), "product", "PostTrans for Sage Line 200")
        WorkingDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PostTrans for Sage Line 200")
        CopyFolder(product, WorkingDirectory)
        Registry.SetValue("HKEY_CURRENT_USER\Software\PostTran200\Settings", "WorkingDirectory", WorkingDirectory)
        Registry.SetValue("HKEY_CURRENT_USER\Software\Sage\MMS", "ClientInstallLocation", Path.GetDirectoryName(GetType(Sage.Accounting.Application).Assembly.Location))
        Addin = New PostTrans200.AddinModule()
        Addin.ConnectToHost(App)
        Application.DoEvents()
        CloseWarmUpBox()
    End Sub

    ''' <summary>
    ''' A start's warm-up (another thread) tells with a message box that the registration server cannot be
    ''' reached; two threads drawing windows at once can bring Mono's toolkit down, so the box is closed on
    ''' its own thread before the jobs start.
    ''' </summary>
    Friend Shared Sub CloseWarmUpBox()
        Dim until = Date.Now.AddSeconds(10)
        While Date.Now < until
            Application.DoEvents()
            Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.InvokeRequired)
            If box IsNot Nothing Then
                box.BeginInvoke(New MethodInvoker(Sub() box.Close()))
                Threading.Thread.Sleep(500)
                Exit Sub
            End If
            Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>Opens a workbook of the working folder's Examples (or a path) as the active workbook.</summary>
    Public Shared Function Open(ByVal workbook As String) As Excel.Workbook
        Dim file As String = If(Path.IsPathRooted(workbook), workbook, Path.Combine(WorkingDirectory, "Examples", workbook))
        Dim wb = App.Workbooks.Open(file)
        Application.DoEvents()
        Return wb
    End Function

    Private Shared Function RepoRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While dir IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(dir, "product"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        End While
        Return dir
    End Function

    Private Shared Sub CopyFolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each f In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)), True)
        Next
        For Each d In Directory.GetDirectories(source)
            CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub
End Class

''' <summary>
''' Plays the user at the windows the code shows while it is alive: a timer calls Answer on each tick
''' (on the test's thread, as the windows' message loop runs).
''' </summary>
Public MustInherit Class WindowAnswerer
    Implements IDisposable
    Private ReadOnly timer As New Timer

    Protected Sub New(ByVal interval As Integer)
        timer.Interval = interval
        AddHandler timer.Tick, Sub(sender, e) Answer()
        timer.Start()
    End Sub

    Protected MustOverride Sub Answer()

    ''' <summary>Every control in a window, each before those inside it.</summary>
    Protected Shared Iterator Function All(ByVal c As Control) As IEnumerable(Of Control)
        For Each child As Control In c.Controls
            Yield child
            For Each inner In All(child)
                Yield inner
            Next
        Next
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Stop()
        timer.Dispose()
    End Sub
End Class

''' <summary>
''' Answers the modal windows (message boxes, dialogs) the code shows while it is alive: on each tick
''' it presses, in the newest open window other than the add-in's status windows, the first button
''' whose text is one of the answers, and records the window's title and text.
''' </summary>
Public NotInheritable Class DialogAnswers
    Inherits WindowAnswerer
    Private ReadOnly answers As String()
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly pressed As New HashSet(Of Form)

    Public Sub New(ByVal ParamArray answers As String())
        MyBase.New(200)
        Me.answers = answers
    End Sub

    Protected Overrides Sub Answer()
        For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            Dim f As Form = Application.OpenForms(i)
            If Not f.Modal OrElse pressed.Contains(f) Then Continue For
            For Each a In answers
                Dim b As Button = FindButton(f, a)
                If b IsNot Nothing Then
                    Seen.Add(f.Text & ": " & AllText(f))
                    pressed.Add(f) ' a box of another thread (the warm-up's) may stay open: it must not hold up the rest
                    b.PerformClick()
                    Return
                End If
            Next
        Next
    End Sub

    Private Shared Function FindButton(ByVal c As Control, ByVal text As String) As Button
        Return All(c).OfType(Of Button)().FirstOrDefault(Function(b) b.Visible AndAlso b.Enabled AndAlso String.Equals(b.Text.Replace("&", ""), text, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function AllText(ByVal c As Control) As String
        ' Mono's message box draws its text itself: it is read from the box.
        Dim boxText = c.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim s As String = If(boxText Is Nothing, "", CStr(boxText.GetValue(c)) & " ")
        For Each child As Control In c.Controls
            If Not TypeOf child Is Button AndAlso child.Text <> "" Then s &= child.Text & " "
            s &= AllText(child)
        Next
        Return s
    End Function
End Class
