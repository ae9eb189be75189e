Imports System.IO
Imports Xunit

''' <summary>The add-in's sheet jobs (start-up buttons, Clear, File, Tags, Examples/Help, new template, Setup, sheet events) as AddinModule reaches them.</summary>
Public Class SheetJobsTests
    Private Shared Function Cell(ByVal wb As Excel.Workbook, ByVal sheet As String, ByVal address As String) As String
        Return CStr(CType(wb.Sheets(sheet), Excel.Worksheet).Range(address).Text)
    End Function

    ''' <summary>Start-up: Setup, Tags, Examples and Support are shown; Find, File and Unlock are hidden.</summary>
    <Fact>
    Public Sub StartupShowsTheDesignButtonsAndHidesFindFileAndUnlock()
        Dim a = EngineHost.Addin
        Assert.True(a.InitSageObjects(True))
        Assert.True(a.AdxRibbonButtonSetup.Visible And a.AdxRibbonButtonDesign.Visible And a.AdxRibbonButtonHelp.Visible And a.AdxRibbonButtonSupport.Visible)
        Assert.False(a.AdxRibbonButtonFind.Visible Or a.AdxRibbonGetFile.Visible Or a.AdxRibbonButton3.Visible)
    End Sub

    ''' <summary>Clear on a transaction template: header values go, lines are cleared by the X markers of the delete row.</summary>
    <Fact>
    Public Sub ClearEmptiesHeaderAndLinesOfATransactionTemplate()
        Dim wb = EngineHost.Open("Sage200 Transactions.xls")
        Using d As New DialogAnswers("Yes", "OK")
            Assert.True(EngineHost.Addin.ClickControl("Clear"))
        End Using
        Assert.Equal("", Cell(wb, "Invoice", "C4"))
        Assert.Equal("", Cell(wb, "Invoice", "B30"))
        Assert.Equal("", Cell(wb, "Invoice", "C31"))
        Assert.Equal("TLStock", Cell(wb, "Invoice", "B28"))
        wb.Close(False)
    End Sub

    ''' <summary>Clear on a static template with a single data row clears that row and keeps the tags.</summary>
    <Fact>
    Public Sub ClearEmptiesTheOnlyDataRowOfAStaticTemplate()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Using d As New DialogAnswers("Yes", "OK")
            Assert.True(EngineHost.Addin.ClickControl("Clear"))
        End Using
        Assert.Equal("", Cell(wb, "Stock", "C5"))
        Assert.Equal("StCode", Cell(wb, "Stock", "C1"))
        wb.Close(False)
    End Sub

    ''' <summary>Answering No to the confirmation leaves the sheet as it was.</summary>
    <Fact>
    Public Sub ClearAnsweredNoChangesNothing()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Using d As New DialogAnswers("No", "OK")
            EngineHost.Addin.ClickControl("Clear")
        End Using
        Assert.Equal("WIDGET01", Cell(wb, "Stock", "C5"))
        wb.Close(False)
    End Sub

    Private Shared Function OpenForm(ByVal name As String) As Form
        Application.DoEvents()
        Return Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Name = name AndAlso f.Visible)
    End Function

    Private Shared Function Ctl(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Tags: the window lists the template's tags, searches them, inserts the chosen one into the active column, sets its options and deletes it.</summary>
    <Fact>
    Public Sub TagsWindowSearchesInsertsSetsOptionsAndDeletesATag()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Using d As New DialogAnswers("OK", "Close")
            Assert.True(EngineHost.Addin.ClickControl("Tags"))
            Dim w = CType(OpenForm("frmTagsWindow"), PostTrans200obj.frmTagsWindow)
            Assert.NotNull(w)
            Dim list = Ctl(Of ListBox)(w, "ListBox1")
            Dim all As Integer = list.Items.Count
            Ctl(Of TextBox)(w, "inpSearch").Text = "Barcode"
            w.DoSearch()
            Assert.InRange(list.Items.Count, 1, all - 1)
            Dim chosen As String = CStr(list.Items(0))
            EngineHost.App.SelectCell("H1")
            list.SelectedIndex = 0
            w.insertTags(1)
            Assert.NotEqual("", Cell(wb, "Stock", "H1"))
            Assert.Contains(Cell(wb, "Stock", "H1"), chosen)
            ' the options of the tag under the cursor: ^ in-cell search, ' no trim, # no extract
            EngineHost.App.SelectCell("H1")
            Ctl(Of CheckBox)(w, "CheckBoxInCell").Checked = True
            Ctl(Of CheckBox)(w, "CheckBoxDontTrim").Checked = True
            Ctl(Of CheckBox)(w, "CheckNoExtract").Checked = True
            Assert.Equal("StBarcode^'#", Cell(wb, "Stock", "H1"))
            Ctl(Of CheckBox)(w, "CheckBoxDontTrim").Checked = False
            Assert.Equal("StBarcode^#", Cell(wb, "Stock", "H1"))
            Ctl(Of TabControl)(w, "TabControl2").SelectedIndex = 1
            Ctl(Of Button)(w, "ButtonDeleteTag").PerformClick()
            Assert.Equal("", Cell(wb, "Stock", "H1"))
            w.Hide()
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>Tags: on a transaction header cell, unticking Blank marks it "!" (kept by Clear) in its comment only.</summary>
    <Fact>
    Public Sub HeaderTagKeptOnClearIsMarkedInItsComment()
        Dim wb = EngineHost.Open("Sage200 Transactions.xls")
        Using d As New DialogAnswers("OK", "Close")
            EngineHost.Addin.ClickControl("Tags")
            Dim w = CType(OpenForm("frmTagsWindow"), PostTrans200obj.frmTagsWindow)
            EngineHost.App.SelectCell("C4")
            w.UpdateCellProperties(4, 3)
            Dim blank = Ctl(Of CheckBox)(w, "CheckBlank")
            blank.Checked = True
            blank.Checked = False
            Dim ws = CType(wb.Sheets("Invoice"), Excel.Worksheet)
            Assert.Contains("!", ws.Range("C4").Comment.Text().Split(ChrW(10))(0))
            Assert.Equal("ABC001", Cell(wb, "Invoice", "C4"))
            w.Hide()
        End Using
        wb.Close(False)
    End Sub
    Private Shared Sub PumpUntil(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 15)
        Dim until = DateTime.Now.AddSeconds(seconds)
        While Not done() AndAlso DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub
    ''' <summary>Setup: the window loads the sheet's settings, OK saves them into the A1 comment, and opening it again reads them back.</summary>
    <Fact>
    Public Sub SetupSavesTheSheetSettingsAndLoadsThemAgain()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Dim ws = CType(wb.Sheets("Stock"), Excel.Worksheet)
        Using d As New DialogAnswers("OK", "No")
            Assert.True(EngineHost.Addin.ClickControl("Setup"))
            Dim w = OpenForm("frmSageSetupWindow")
            Assert.NotNull(w)
            Ctl(Of TextBox)(w, "A45").Text = "C"
            Ctl(Of Button)(w, "Button1").PerformClick()
            Assert.False(w.Visible)
            Assert.Contains(",C,", ws.Range("A1").Comment.Text())
            EngineHost.Addin.ClickControl("Setup")
            w = OpenForm("frmSageSetupWindow")
            Assert.Equal("C", Ctl(Of TextBox)(w, "A45").Text)
            w.Hide()
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>Runs act once on the named window when the code shows it (a modal window blocks the caller meanwhile).</summary>
    Private Shared Function WhenShown(ByVal name As String, ByVal act As Action(Of Form)) As Timer
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Name = name AndAlso x.Visible)
                               If f Is Nothing Then Return
                               t.Stop()
                               act(f)
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>As the user's double-click on a list.</summary>
    Private Shared Sub DoubleClick(ByVal c As Control)
        GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>Examples: the window lists help pages and examples; double-clicking an example opens its workbook on its sheet.</summary>
    <Fact>
    Public Sub ExamplesWindowOpensTheChosenExample()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Dim helpItems As Integer = 0
        Using d As New DialogAnswers("OK", "No")
            Using t = WhenShown("frmHelp", Sub(f)
                                               helpItems = Ctl(Of ListBox)(f, "ListBox2").Items.Count
                                               Dim list = Ctl(Of ListBox)(f, "ListBox1")
                                               list.SelectedIndex = list.Items.Cast(Of Object).ToList().FindIndex(Function(i) CStr(i).Contains("Sales invoice"))
                                               DoubleClick(list)
                                           End Sub)
                Assert.True(EngineHost.Addin.ClickControl("Examples"))
            End Using
            PumpUntil(Function() EngineHost.App.ActiveWorkbook.Name = "Sage200 Transactions.xls", 5)
        End Using
        Assert.InRange(helpItems, 1, 1000)
        Assert.Equal("Sage200 Transactions.xls", EngineHost.App.ActiveWorkbook.Name)
        Assert.Equal("Invoice", CType(EngineHost.App.ActiveSheet, Excel.Worksheet).Name)
        EngineHost.App.ActiveWorkbook.Close(False)
        wb.Close(False)
    End Sub
End Class
