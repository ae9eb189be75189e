Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>The add-in's Setup window pieces, Support/Unlock/Find and the sheet events, as AddinModule reaches them.</summary>
Public Class SetupWindowAndSheetEventTests
    Private Shared Sub Pump(Optional ByVal ticks As Integer = 10)
        For i = 1 To ticks
            Application.DoEvents()
            Threading.Thread.Sleep(30)
        Next
    End Sub

    ''' <summary>A control of the window by name, also one on a tab the window took away (the Misc tab without Ctrl held).</summary>
    Friend Shared Function Ctl(Of T As Class)(ByVal f As Form, ByVal name As String) As T
        Return CType(f.GetType().GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).GetValue(f), T)
    End Function

    ''' <summary>As the user's click, tab change or leaving a box (On&lt;event&gt; of the control).</summary>
    Friend Shared Sub Raise(ByVal c As Object, ByVal ev As String)
        c.GetType().GetMethod("On" & ev, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {GetType(EventArgs)}, Nothing).Invoke(c, {EventArgs.Empty})
    End Sub

    Private Shared Sub Menu(ByVal w As Form, ByVal item As String)
        Raise(Ctl(Of ToolStripMenuItem)(w, item), "Click")
        Pump()
    End Sub

    ''' <summary>Setup: Change lists the Sage companies and writes the chosen one into the window and the settings sheet; the Options menu clears cached data and hides/shows all tips.</summary>
    <Fact>
    Public Sub SetupChangesCompanyClearsCacheAndSwitchesTips()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Using d As New DialogAnswers("OK"), p As New PickRow("HARB01")
            Dim w = OpenSetup()
            Raise(Ctl(Of Button)(w, "Button3"), "Click")
            Assert.Contains("HARB01", p.Rows)
            Assert.Equal("Harbour Joinery Ltd", Ctl(Of Label)(w, "txtA1").Text)
            Assert.Equal("HARB01", SheetJobsTests.Cell(wb, "PostTransSettings", "A14"))
            Assert.Equal("Harbour Joinery Ltd", SheetJobsTests.Cell(wb, "PostTransSettings", "A1"))
            Menu(w, "ClearCachedDataToolStripMenuItem")
            Assert.Contains(d.Seen, Function(s) s.Contains("Cached Data cleared."))
            Const tips As String = "HKEY_CURRENT_USER\Software\PostTran200\Settings\tip"
            Menu(w, "SuppressTipsToolStripMenuItem")
            Assert.Equal("N", Registry.GetValue(tips, "5", Nothing))
            Menu(w, "ResetTipsToolStripMenuItem")
            Assert.Equal("", Registry.GetValue(tips, "5", Nothing))
            w.Hide()
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>Lock design hides Setup and Tags and shows Unlock and File; Unlock (as written) only writes FALSE into the sheet's lock cell, the buttons stay as they are; the menu's Unlock Design clears the lock, which the next workbook activation shows.</summary>
    <Fact>
    Public Sub LockDesignHidesSetupAndUnlockOnlyMarksTheSheet()
        Dim a = EngineHost.Addin
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Try
            Using d As New DialogAnswers("Yes", "OK")
                Dim w = OpenSetup()
                Menu(w, "LockDesignToolStripMenuItem")
                Assert.False(a.AdxRibbonButtonSetup.Visible Or a.AdxRibbonButtonDesign.Visible)
                Assert.True(a.AdxRibbonButton3.Visible And a.AdxRibbonGetFile.Visible)
                Assert.Equal("&Unlock Design", Ctl(Of ToolStripMenuItem)(w, "LockDesignToolStripMenuItem").Text)
                Assert.True(a.ClickControl("Unlock"))
                Assert.Equal("FALSE", SheetJobsTests.Cell(wb, "PostTransSettings", "A3"))
                Assert.False(a.AdxRibbonButtonSetup.Visible)
                Menu(w, "LockDesignToolStripMenuItem")
                Assert.Contains(d.Seen, Function(s) s.Contains("Unlock setup button"))
                Assert.False(PostTrans200obj.Globals.settings.globalSettings.isLockOutSettingsON)
                w.Hide()
            End Using
        Finally
            wb.Close(False)
            With PostTrans200obj.Globals.settings.globalSettings
                .setLockOutSettings(False)
                .save()
            End With
            wb = EngineHost.Open("Sage200 Stock.xls")
        End Try
        Assert.True(a.AdxRibbonButtonSetup.Visible And a.AdxRibbonButtonDesign.Visible)
        Assert.False(a.AdxRibbonButton3.Visible)
        wb.Close(False)
    End Sub

    ''' <summary>Setup menus: List tags used writes the sheet's tags to tempOutput.txt and hands it to the shell (no program opens it here); Update tag comments writes each tag's comment; Analysis codes stops at the licence check (its server can't be reached); Reset licence deletes the licence files and the account id.</summary>
    <Fact>
    Public Sub SetupMenusListAndUpdateTagsAndResetTheLicence()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Dim ws = CType(wb.Sheets("Stock"), Excel.Worksheet)
        Dim output = Path.Combine(EngineHost.WorkingDirectory, "tempOutput.txt")
        File.Delete(output)
        Using d As New DialogAnswers("Yes", "OK"), p As New PickRow("HARB01")
            Dim w = OpenSetup()
            Dim opened As Exception = Assert.ThrowsAny(Of Exception)(Sub() Menu(w, "ListTagsUsedToolStripMenuItem"))
            Assert.IsType(Of ComponentModel.Win32Exception)(opened.InnerException)
            Assert.Contains("Tag in Cell A1:SAGE200STK", File.ReadAllText(output))
            Assert.Contains("StCode", File.ReadAllText(output))

            w = OpenSetup()
            Menu(w, "UpdateAllTagCommentsToolStripMenuItem")
            Assert.StartsWith("StName", ws.Range("D1").Comment.Text())

            Menu(w, "AnalysisCodesToolStripMenuItem")
            Assert.Contains(d.Seen, Function(s) s.StartsWith("Failed to talk to Registration Server"))

            Dim licence = Path.Combine(EngineHost.WorkingDirectory, "Network", "POSTTRAN200.DAT")
            File.WriteAllText(licence, "x")
            Registry.SetValue("HKEY_CURRENT_USER\Software\Gardetia\Settings\UserPass", "AccID", "1234")
            w = OpenSetup()
            Menu(w, "ResetLicenseToolStripMenuItem")
            Assert.False(File.Exists(licence))
            Assert.Equal("", Registry.GetValue("HKEY_CURRENT_USER\Software\Gardetia\Settings\UserPass", "AccID", Nothing))
            Assert.Contains(d.Seen, Function(s) s.Contains("Please restart excel"))
            w.Hide()
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>Setup look-ups when leaving a box: the warehouse and the write-off category from Sage, the BOM line type from the code's own list.</summary>
    <Fact>
    Public Sub SetupLooksUpWarehouseCategoryAndBomTypeOnLeave()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Using d As New DialogAnswers("OK"), p As New PickRow()
            Dim w = OpenSetup()
            Dim box = Ctl(Of TextBox)(w, "InpStockLocation")
            box.Text = "HO"
            Raise(box, "Leave")
            Assert.Equal("HOME, Home warehouse", box.Text)
            box = Ctl(Of TextBox)(w, "A43")
            box.Text = "CO"
            Raise(box, "Leave")
            Assert.Equal("CO, Component", box.Text)
            w.Hide()
        End Using
        EngineHost.App.ActivateSheet("Bins")
        Using d As New DialogAnswers("OK"), p As New PickRow("Damaged")
            Dim w = OpenSetup()
            Dim box = Ctl(Of TextBox)(w, "InpWOcategory")
            box.Text = "Dam"
            Raise(box, "Leave")
            Assert.Equal("Damaged", box.Text)
            w.Hide()
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>Setup's Misc tab (shown with Ctrl held): show the settings sheet, debug logging on and off, open the debug log (made when missing); MS SQL login asks for the user, tests the connection and gives the code's own message as no SQL Server answers here, and keeps MS SQL off.</summary>
    <Fact>
    Public Sub SetupMiscTabAndMsSqlLogin()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Const settingsKey As String = "HKEY_CURRENT_USER\Software\PostTran200\Settings"
        Using d As New DialogAnswers("Yes", "OK"), p As New PickRow("HARB01")
            Dim w = OpenSetup()
            Raise(Ctl(Of Button)(w, "Button20"), "Click")
            Assert.Equal("1", CStr(Registry.GetValue(settingsKey, "debug", Nothing)))
            Raise(Ctl(Of Button)(w, "Button21"), "Click")
            Assert.Equal("0", CStr(Registry.GetValue(settingsKey, "debug", Nothing)))
            Raise(Ctl(Of Button)(w, "Button22"), "Click")
            Assert.NotEmpty(Directory.GetFiles(EngineHost.WorkingDirectory, "debuglog.log", SearchOption.AllDirectories))
            Raise(Ctl(Of Button)(w, "Button64"), "Click")
            Assert.Equal("PostTransSettings", CType(wb.ActiveSheet, Excel.Worksheet).Name)
            Assert.False(w.Visible)
            CType(wb.Sheets("Stock"), Excel.Worksheet).Activate()
            w = OpenSetup()
        End Using
        Dim answers As DialogAnswers = Nothing
        Dim acc = PostTrans200obj.Globals.acc
        Using d As New DialogAnswers("Yes"), p As New PickRow("HARB01")
            Dim w = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Name = "frmSageSetupWindow" AndAlso f.Visible)
            Using t = SheetJobsTests.WhenShown("frmSage50CompanyLogIn", Sub(f)
                                                             Ctl(Of TextBox)(f, "txtUser").Text = "sa"
                                                             Ctl(Of TextBox)(f, "txtPassword").Text = "secret"
                                                             answers = New DialogAnswers("OK")
                                                             Ctl(Of Button)(f, "Button1").PerformClick()
                                                         End Sub)
                Raise(Ctl(Of Button)(w, "Button90"), "Click")
                Pump()
            End Using
            answers.Dispose()
            Assert.Contains(answers.Seen, Function(s) s.Contains("Cannot connect to MS SQL database, Error:"))
            Assert.Equal("MS SQL not used. The connection is closed after 15 mins of inactivity", Ctl(Of Label)(w, "Label21").Text)
            w.Hide()
        End Using
        ' the login replaced the add-in's Sage connection and kept the user: the other tests find them as before
        PostTrans200obj.Globals.acc = acc
        With PostTrans200obj.Globals.settings.globalSettings
            .setMSSQLuserName("")
            .setMSSQLpassword("")
            .save()
        End With
        wb.Close(False)
    End Sub

    ''' <summary>Setup's cursor path: Record, then the cells the user clicks, Stop and OK keep the path in the A1 comment.</summary>
    <Fact>
    Public Sub SetupRecordsTheHeaderCursorPath()
        Dim wb = EngineHost.Open("Sage200 Transactions.xls")
        Dim ws = CType(wb.Sheets("Invoice"), Excel.Worksheet)
        Using d As New DialogAnswers("OK")
            EngineHost.App.SelectCell("C2")
            Dim w = OpenSetup()
            Dim record = Ctl(Of Button)(w, "Button39")
            Raise(record, "Click")
            EngineHost.App.SelectCell("C5")
            EngineHost.App.SelectCell("C3")
            Raise(record, "Click")
            Assert.Equal("C2,C5,C3", Ctl(Of TextBox)(w, "txtA66").Text)
            Raise(Ctl(Of Button)(w, "Button1"), "Click")
            Assert.Contains("<headerpath>C2,C5,C3</headerpath>", ws.Range("A1").Comment.Text())
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>A copy of the transaction example whose A1 comment holds these cursor paths.</summary>
    Private Shared Function WithPaths(ByVal header As String, ByVal line As String) As String
        Dim text As String = File.ReadAllText(Path.Combine(EngineHost.WorkingDirectory, "Examples", "Sage200 Transactions.xls"))
        Dim target As String = Path.Combine(Path.GetTempPath(), "j11b." & Guid.NewGuid().ToString("N") & ".xls")
        Dim i As Integer = text.IndexOf("&lt;headerpath&gt;&lt;/headerpath&gt;&lt;linepath&gt;&lt;/linepath&gt;")
        File.WriteAllText(target, text.Substring(0, i) & "&lt;headerpath&gt;" & header & "&lt;/headerpath&gt;&lt;linepath&gt;" & line & "&lt;/linepath&gt;" & text.Substring(i + "&lt;headerpath&gt;&lt;/headerpath&gt;&lt;linepath&gt;&lt;/linepath&gt;".Length))
        Return target
    End Function

    ''' <summary>Guided data entry: a step of one cell from a cell of the header path goes on to the next cell of the path (the line path asks Windows' user32 for the Enter key, which Mono lacks).</summary>
    <Fact>
    Public Sub SelectionFollowsTheCursorPaths()
        Dim wb = EngineHost.Open(WithPaths("C2,C5,C3", ""))
        Dim app = EngineHost.App
        Using d As New DialogAnswers("OK")
            app.SelectCell("C2")
            app.SelectCell("C3")
            Assert.Equal("C5", app.ActiveCell.Address(False, False))
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>Sort: double-clicking a static template's heading row sorts the data rows by that column, a second double-click sorts them descending.</summary>
    <Fact>
    Public Sub DoubleClickOnAHeadingSortsTheStaticData()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Dim ws = CType(wb.Sheets("Stock"), Excel.Worksheet)
        ws.Range("C6").Value = "AXLE01" : ws.Range("D6").Value = "Axle"
        ws.Range("C7").Value = "MAST01" : ws.Range("D7").Value = "Mast"
        Threading.Thread.Sleep(150)
        EngineHost.App.DoubleClickCell("C4")
        Assert.Equal({"AXLE01", "MAST01", "WIDGET01"}, {SheetJobsTests.Cell(wb, "Stock", "C5"), SheetJobsTests.Cell(wb, "Stock", "C6"), SheetJobsTests.Cell(wb, "Stock", "C7")})
        Assert.Equal("Axle", SheetJobsTests.Cell(wb, "Stock", "D5"))
        Threading.Thread.Sleep(150)
        EngineHost.App.DoubleClickCell("C4")
        Assert.Equal({"WIDGET01", "MAST01", "AXLE01"}, {SheetJobsTests.Cell(wb, "Stock", "C5"), SheetJobsTests.Cell(wb, "Stock", "C6"), SheetJobsTests.Cell(wb, "Stock", "C7")})
        wb.Close(False)
    End Sub

    ''' <summary>Drag a tag: a header tag dragged onto the tag row becomes a column tag with its short name below; a line-only tag dragged into the header is refused with the code's message.</summary>
    <Fact>
    Public Sub DraggingATagBetweenHeaderAndTagRow()
        Dim wb = EngineHost.Open("Sage200 Transactions.xls")
        Using d As New DialogAnswers("OK")
            EngineHost.App.SelectCell("C5")
            Threading.Thread.Sleep(150)
            EngineHost.App.DragCell("C5", "J28")
            Pump(20)
            Assert.Equal("THCustRef", SheetJobsTests.Cell(wb, "Invoice", "J28"))
            Assert.Equal("THCustRef", SheetJobsTests.Cell(wb, "Invoice", "J29"))
            Threading.Thread.Sleep(150)
            EngineHost.App.DragCell("B28", "F10")
            Pump(20)
            Assert.Contains(d.Seen, Function(s) s.Contains("Tag TLStock can only be used in row 28"))
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>Inserting columns left of the transaction heading column (A1 setting 37) into a transaction template warns that the heading references need correcting; right of it, nothing is said.</summary>
    <Fact>
    Public Sub InsertingColumnsIntoATransactionTemplateWarns()
        Dim wb = EngineHost.Open(SheetJobsTests.WithSettings("Sage200 Transactions.xls", 37, "3"))
        Using d As New DialogAnswers("OK")
            EngineHost.App.SelectCell("E30")
            Threading.Thread.Sleep(150)
            EngineHost.App.InsertColumns("E:F")
            Pump()
            Assert.Empty(d.Seen.Where(Function(s) s.Contains("You have inserted a column")))
            Threading.Thread.Sleep(150)
            EngineHost.App.InsertColumns("B:B")
            Pump()
            Assert.Contains(d.Seen, Function(s) s.Contains("You have inserted a column/columns which will affect the mappings to transaction headings"))
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>Support builds the support page's address and hands it to the browser: under Mono no program opens a web address, and the code keeps the failure quietly (no message).</summary>
    <Fact>
    Public Sub SupportHandsThePageToTheBrowser()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Dim internet = PostTrans200obj.Globals.Tools.Internet
        internet.LastGetURLerror = ""
        Using d As New DialogAnswers("OK")
            Assert.True(EngineHost.Addin.ClickControl("Support"))
            Pump()
            Assert.Empty(d.Seen.Where(Function(s) Not s.StartsWith("Failed to talk to Registration Server")))
        End Using
        Assert.NotEqual("", internet.LastGetURLerror)
        wb.Close(False)
    End Sub

    ''' <summary>Find (as written) is hidden at start and never shown; behind it, PostTrans.ButtonFind lists the window's five sample rows and a double-click looks for the quote workbook in the register folder, which isn't there.</summary>
    <Fact>
    Public Sub FindIsHiddenAndListsItsSampleRows()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Assert.False(EngineHost.Addin.ClickControl("Find"))
        Dim rows As Integer = 0
        Using d As New DialogAnswers("OK"), t = SheetJobsTests.WhenShown("frmFindWindow", Sub(f)
                                                                            Ctl(Of Button)(f, "Button1").PerformClick()
                                                                            Dim list = Ctl(Of ListView)(f, "ListViewBox")
                                                                            rows = list.Items.Count
                                                                            Raise(list, "DoubleClick")
                                                                        End Sub)
            Dim pt = CType(GetType(PostTrans200.AddinModule).GetField("postTransObj", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(EngineHost.Addin), PostTrans200obj.PostTrans)
            pt.ButtonFind(EngineHost.App.ActiveWindow, EngineHost.App)
            Pump()
            Assert.Equal(5, rows)
            Assert.Contains(d.Seen, Function(s) s.Contains("QUOTE00042003.xls to open"))
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>New template: the first recommended tag goes into A1, and A1's comment still names the template type with its settings, so the new sheet reads as that template.</summary>
    <Fact>
    Public Sub ANewStaticTemplateKeepsItsTypeInTheA1Comment()
        Dim ws = SheetJobsTests.NewTemplate("SAGE200SUPP")
        Dim wb = CType(ws.Parent, Excel.Workbook)
        Assert.Equal("SuPosted", CStr(ws.Range("A1").Text))
        Assert.StartsWith("SAGE200SUPP" & vbCrLf, ws.Range("A1").Comment.Text())
        Assert.Contains("<settings>", ws.Range("A1").Comment.Text())
        Assert.Equal("SAGE200SUPP", PostTrans200obj.Globals.a1SheetSettings.GetTemplateTypeInCellA1())
        wb.Close(False)
    End Sub

    ''' <summary>Presses Setup and returns the window it shows.</summary>
    Friend Shared Function OpenSetup() As Form
        Assert.True(EngineHost.Addin.ClickControl("Setup"))
        Pump()
        Return Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Name = "frmSageSetupWindow" AndAlso f.Visible)
    End Function
End Class
