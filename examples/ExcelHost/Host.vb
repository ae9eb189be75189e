' Example host that plays Excel's part for the add-in: opens a workbook in the Excel stand-in, loads the registered add-in module, performs the user's actions and saves the workbook.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports Microsoft.Win32

''' <summary>
''' ExcelHost &lt;workbook&gt; [/addin:&lt;dll&gt;] [action ...]
''' Actions run in order: /click:&lt;caption&gt; (ribbon button), /type:&lt;cell&gt;=&lt;value&gt;, /select:&lt;cell&gt;,
''' /dblclick:&lt;cell&gt;, /sheet:&lt;name&gt;, /save:&lt;file&gt; (XML Spreadsheet 2003, or CSV for *.csv).
''' /answer:&lt;button&gt;[,&lt;button&gt;...] plays the user at the add-in's message boxes and dialogs: in each modal
''' window the first of these buttons it shows, visible and enabled, is pressed (the window's title and text are printed), after
''' picking the first row of a list in it where none is chosen (which may enable the button).
''' The add-in is the one registered for Excel (HKCU\Software\Microsoft\Office\Excel\Addins, LoadBehavior 3,
''' as adxregistrator /install records it); /addin names the dll when none is registered.
''' Exit code 0, or 1 for a bad command line / no add-in, 2 when a button was not shown, 3 when an action raised an error.
''' </summary>
Module Host
    <STAThread>
    Function Main(ByVal args As String()) As Integer
        Dim switches As String() = {"/addin:", "/answer:", "/click:", "/type:", "/select:", "/dblclick:", "/sheet:", "/save:"}
        Dim workbook As String = args.FirstOrDefault(Function(a) Not switches.Any(Function(s) a.StartsWith(s, StringComparison.OrdinalIgnoreCase)))
        Dim addinDll As String = Arg(args, "/addin:")
        If workbook Is Nothing Then
            Console.Error.WriteLine("usage: ExcelHost <workbook> [/addin:<dll>] [/answer:<button>,...] [/click:<caption>] [/type:<cell>=<value>] [/select:<cell>] [/dblclick:<cell>] [/sheet:<name>] [/save:<file>]")
            Return 1
        End If

        Dim answers As String = Arg(args, "/answer:")
        If answers IsNot Nothing Then StartAnswering(answers.Split(","c))
        Dim app As New Excel.Application
        Dim addin As ADXAddinModule = LoadAddin(addinDll)
        If addin Is Nothing Then
            Console.Error.WriteLine("No add-in registered for Excel and no /addin given.")
            Return 1
        End If
        addin.ConnectToHost(app)
        Pump()
        app.Workbooks.Open(IO.Path.GetFullPath(workbook))
        Pump()

        Dim result As Integer = 0
        For Each a As String In args
            Dim value As String = a.Substring(a.IndexOf(":"c) + 1)
            Try
            Select Case a.Substring(0, Math.Max(a.IndexOf(":"c), 0)).ToLowerInvariant()
                Case "/click"
                    If Not addin.ClickControl(value) Then Console.Error.WriteLine("No button shown with caption " & value) : result = 2
                Case "/type"
                    app.TypeIntoCell(value.Substring(0, value.IndexOf("="c)), value.Substring(value.IndexOf("="c) + 1))
                Case "/select"
                    app.SelectCell(value)
                Case "/dblclick"
                    app.DoubleClickCell(value)
                Case "/sheet"
                    app.ActivateSheet(value)
                Case "/save"
                    app.ActiveWorkbook.SaveAs(IO.Path.GetFullPath(value))
                    Console.WriteLine("Saved " & IO.Path.GetFullPath(value))
            End Select
            Catch ex As Exception
                ' As Office does for an add-in's handler: the error is reported and Excel goes on.
                Console.Error.WriteLine(a & ": " & ex.ToString())
                result = 3
            End Try
            Pump()
        Next
        addin.DisconnectFromHost()
        Return result
    End Function

    Private answering As System.Threading.Timer

    ''' <summary>Every half second, in each open modal window that shows one of the answers, picks a list row and presses the first answer among its visible, enabled buttons (on the window's own thread).</summary>
    Private Sub StartAnswering(ByVal answers As String())
        answering = New System.Threading.Timer(
            Sub(state)
                For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToArray()
                    If Not f.Modal OrElse Not f.IsHandleCreated OrElse Not answers.Any(Function(a) FindButton(f, a.Trim(), False) IsNot Nothing) Then Continue For
                    Dim window As System.Windows.Forms.Form = f
                    f.BeginInvoke(New Action(Sub()
                                                 PickFirstRow(window)
                                                 For Each a As String In answers
                                                     Dim b As System.Windows.Forms.Button = FindButton(window, a.Trim(), True)
                                                     If b Is Nothing Then Continue For
                                                     Console.WriteLine("Answered " & a.Trim() & " to: " & window.Text & ": " & AllText(window).Trim())
                                                     b.PerformClick()
                                                     Exit For
                                                 Next
                                             End Sub))
                Next
            End Sub, Nothing, 500, 500)
    End Sub

    ''' <summary>In a list with rows and none chosen (such as the company list), the user picks the first row before answering.</summary>
    Private Sub PickFirstRow(ByVal c As System.Windows.Forms.Control)
        For Each child As System.Windows.Forms.Control In c.Controls
            Dim list = TryCast(child, System.Windows.Forms.ListView)
            If list IsNot Nothing AndAlso list.Items.Count > 0 AndAlso list.SelectedItems.Count = 0 Then list.Items(0).Selected = True
            PickFirstRow(child)
        Next
    End Sub

    ''' <summary>The visible button with this caption (an enabled one only, when enabledOnly).</summary>
    Private Function FindButton(ByVal c As System.Windows.Forms.Control, ByVal text As String, ByVal enabledOnly As Boolean) As System.Windows.Forms.Button
        For Each child As System.Windows.Forms.Control In c.Controls
            If TypeOf child Is System.Windows.Forms.Button AndAlso child.Visible AndAlso (child.Enabled OrElse Not enabledOnly) AndAlso String.Equals(child.Text.Replace("&", ""), text, StringComparison.OrdinalIgnoreCase) Then Return CType(child, System.Windows.Forms.Button)
            Dim inner As System.Windows.Forms.Button = FindButton(child, text, enabledOnly)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Private Function AllText(ByVal c As System.Windows.Forms.Control) As String
        ' Mono's message box draws its text itself: read it from the box.
        Dim boxText As FieldInfo = c.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim s As String = If(boxText Is Nothing, "", CStr(boxText.GetValue(c)).Replace(vbCr, "").Replace(vbLf, " ") & " ")
        For Each child As System.Windows.Forms.Control In c.Controls
            If Not TypeOf child Is System.Windows.Forms.Button AndAlso child.Text <> "" Then s &= child.Text & " "
            s &= AllText(child)
        Next
        Return s
    End Function

    Private Function Arg(ByVal args As String(), ByVal name As String) As String
        Dim a As String = args.FirstOrDefault(Function(x) x.StartsWith(name, StringComparison.OrdinalIgnoreCase))
        Return If(a Is Nothing, Nothing, a.Substring(name.Length))
    End Function

    ''' <summary>Lets the add-in's windows and timers run between the user's actions (its message timer posts work for later, as Excel's idle loop would run it).</summary>
    Private Sub Pump()
        Dim until As DateTime = DateTime.Now.AddSeconds(1.5)
        Do
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While DateTime.Now < until
    End Sub

    ''' <summary>The first add-in registered to load at start-up (its class and dll from its CLSID), else the add-in module in addinDll.</summary>
    Private Function LoadAddin(ByVal addinDll As String) As ADXAddinModule
        Using addins As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Excel\Addins")
            If addins IsNot Nothing Then
                For Each progId As String In addins.GetSubKeyNames()
                    Using key As RegistryKey = addins.OpenSubKey(progId)
                        If CInt(key.GetValue("LoadBehavior", 0)) <> 3 Then Continue For
                    End Using
                    Dim clsid As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\" & progId & "\CLSID", "", Nothing))
                    If clsid Is Nothing Then Continue For
                    Dim server As String = "HKEY_CURRENT_USER\Software\Classes\CLSID\" & clsid & "\InprocServer32"
                    Dim codeBase As String = CStr(Registry.GetValue(server, "CodeBase", Nothing))
                    Dim className As String = CStr(Registry.GetValue(server, "Class", Nothing))
                    If codeBase Is Nothing OrElse Not IO.File.Exists(codeBase) Then Continue For
                    Console.WriteLine("Loading add-in " & progId & " from " & codeBase)
                    Return CType(Assembly.LoadFrom(codeBase).CreateInstance(className), ADXAddinModule)
                Next
            End If
        End Using
        If addinDll Is Nothing Then Return Nothing
        Dim asm As Assembly = Assembly.LoadFrom(IO.Path.GetFullPath(addinDll))
        For Each t As Type In asm.GetTypes()
            If GetType(ADXAddinModule).IsAssignableFrom(t) AndAlso t.GetCustomAttributes(GetType(ProgIdAttribute), False).Length > 0 Then
                Console.WriteLine("Loading add-in " & t.FullName & " from " & asm.Location)
                Return CType(Activator.CreateInstance(t), ADXAddinModule)
            End If
        Next
        Return Nothing
    End Function
End Module
