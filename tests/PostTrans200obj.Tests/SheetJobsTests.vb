Imports System.IO
Imports Xunit

''' <summary>The add-in's sheet jobs (start-up buttons, Clear, File, Tags, Examples/Help, new template, Setup, sheet events) as AddinModule reaches them.</summary>
Public Class SheetJobsTests
    Friend Shared Function Cell(ByVal wb As Excel.Workbook, ByVal sheet As String, ByVal address As String) As String
        Return CStr(CType(wb.Sheets(sheet), Excel.Worksheet).Range(address).Text)
    End Function

    ''' <summary>Start-up: Setup, Tags, Examples and Support are shown; Find and Unlock are hidden.</summary>
    <Fact>
    Public Sub StartupShowsTheDesignButtonsAndHidesFindAndUnlock()
        Dim a = EngineHost.Addin
        Assert.True(a.InitSageObjects(True))
        Assert.True(a.AdxRibbonButtonSetup.Visible And a.AdxRibbonButtonDesign.Visible And a.AdxRibbonButtonHelp.Visible And a.AdxRibbonButtonSupport.Visible)
        Assert.False(a.AdxRibbonButtonFind.Visible Or a.AdxRibbonButton3.Visible)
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

    Friend Shared Function Ctl(Of T As Control)(ByVal f As Form, ByVal name As String) As T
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
    Friend Shared Sub PumpUntil(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 15)
        Dim until = DateTime.Now.AddSeconds(seconds)
        While Not done() AndAlso DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub
    ''' <summary>Setup: the window loads the sheet's settings, OK saves them on the settings sheet, and opening it again reads them back.</summary>
    <Fact>
    Public Sub SetupSavesTheSheetSettingsAndLoadsThemAgain()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Using d As New DialogAnswers("OK", "No")
            Assert.True(EngineHost.Addin.ClickControl("Setup"))
            Dim w = OpenForm("frmSageSetupWindow")
            Assert.NotNull(w)
            Ctl(Of TextBox)(w, "A45").Text = "C"
            Ctl(Of Button)(w, "Button1").PerformClick()
            Assert.False(w.Visible)
            Assert.Equal("C", Cell(wb, "PostTransSettings", "A45"))
            EngineHost.Addin.ClickControl("Setup")
            w = OpenForm("frmSageSetupWindow")
            Assert.Equal("C", Ctl(Of TextBox)(w, "A45").Text)
            w.Hide()
        End Using
        wb.Close(False)
    End Sub

    ''' <summary>Runs act once on the named window when the code shows it (a modal window blocks the caller meanwhile).</summary>
    Friend Shared Function WhenShown(ByVal name As String, ByVal act As Action(Of Form)) As Timer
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
    Friend Shared Sub DoubleClick(ByVal c As Control)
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

    ''' <summary>A copy of an example workbook whose first sheet's A1 settings (comma list in its comment) take these values.</summary>
    Friend Shared Function WithSettings(ByVal example As String, ByVal ParamArray idValue As Object()) As String
        Dim text As String = File.ReadAllText(Path.Combine(EngineHost.WorkingDirectory, "Examples", example))
        Dim a As Integer = text.IndexOf("&lt;settings&gt;") + "&lt;settings&gt;".Length
        Dim b As Integer = text.IndexOf("&lt;/settings&gt;", a)
        Dim values = text.Substring(a, b - a).Split(","c)
        For i As Integer = 0 To idValue.Length - 1 Step 2
            values(CInt(idValue(i))) = CStr(idValue(i + 1))
        Next
        Dim target As String = Path.Combine(Path.GetTempPath(), "j11." & Guid.NewGuid().ToString("N") & ".xls")
        File.WriteAllText(target, text.Substring(0, a) & String.Join(",", values) & text.Substring(b))
        Return target
    End Function

    Friend Shared Function ImportFolder(ByVal name As String, ByVal content As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "j11.import." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, name), content)
        Return dir
    End Function

    ''' <summary>File: the sheet setting shows the File button; it imports every delimited file of the folder (header line skipped) into the data rows from the set column, after clearing them.</summary>
    <Fact>
    Public Sub FileButtonFollowsTheSheetSettingAndImportsDelimitedFiles()
        Dim dir = ImportFolder("a.csv", "Code,Name,Group,Price" & vbLf & "GADGET02,Gadget,GEN,7.5" & vbLf & "WIDGET03,Widget 3,GEN,4.5" & vbLf)
        Dim wb = EngineHost.Open(WithSettings("Sage200 Stock.xls", 42, dir, 43, "*.csv", 45, "C", 46, "Comma", 48, "T", 53, "1"))
        PumpUntil(Function() EngineHost.Addin.AdxRibbonGetFile.Visible, 3)
        Assert.True(EngineHost.Addin.AdxRibbonGetFile.Visible)
        Using d As New DialogAnswers("Yes", "OK")
            Assert.True(EngineHost.Addin.ClickControl("File"))
        End Using
        Assert.Equal("GADGET02", Cell(wb, "Stock", "C5"))
        Assert.Equal("7.5", Cell(wb, "Stock", "F5"))
        Assert.Equal("Widget 3", Cell(wb, "Stock", "D6"))
        Assert.Equal("a.csv", Cell(wb, "Stock", "G5"))
        wb.Close(False)
        ' a sheet without the setting hides it again
        Dim other = EngineHost.Open("Sage200 Nominal.xls")
        PumpUntil(Function() Not EngineHost.Addin.AdxRibbonGetFile.Visible, 3)
        Assert.False(EngineHost.Addin.AdxRibbonGetFile.Visible)
        other.Close(False)
    End Sub

    ''' <summary>File: a fixed-width specification cuts each line into the widths given.</summary>
    <Fact>
    Public Sub FileImportsFixedWidthFiles()
        Dim dir = ImportFolder("b.txt", "GADGET02Gadget  GEN" & vbLf & "WIDGET03Widget 3GEN" & vbLf)
        Dim wb = EngineHost.Open(WithSettings("Sage200 Stock.xls", 42, dir, 43, "*.txt", 45, "C", 48, "F", 50, "8@8@3", 53, "1"))
        PumpUntil(Function() EngineHost.Addin.AdxRibbonGetFile.Visible, 3)
        Using d As New DialogAnswers("Yes", "OK")
            Assert.True(EngineHost.Addin.ClickControl("File"))
        End Using
        Assert.Equal("GADGET02", Cell(wb, "Stock", "C5"))
        Assert.Equal("Gadget", Cell(wb, "Stock", "D5"))
        Assert.Equal("GEN", Cell(wb, "Stock", "E6"))
        wb.Close(False)
    End Sub

    ''' <summary>File: a line longer than the fixed-width specification gives its remaining characters to one more column.</summary>
    <Fact>
    Public Sub FileImportsTheRestOfALongerFixedWidthLineIntoOneMoreColumn()
        Dim dir = ImportFolder("c.txt", "GADGET02Gadget  GEN" & vbLf)
        Dim wb = EngineHost.Open(WithSettings("Sage200 Stock.xls", 42, dir, 43, "*.txt", 45, "C", 48, "F", 50, "8", 53, "1"))
        PumpUntil(Function() EngineHost.Addin.AdxRibbonGetFile.Visible, 3)
        Using d As New DialogAnswers("Yes", "OK")
            Assert.True(EngineHost.Addin.ClickControl("File"))
        End Using
        Assert.Equal("GADGET02", Cell(wb, "Stock", "C5"))
        Assert.Equal("Gadget  GEN", Cell(wb, "Stock", "D5"))
        wb.Close(False)
    End Sub

    ''' <summary>File: an import folder that is not there is reported, and Excel gets its screen updating and automatic calculation back.</summary>
    <Fact>
    Public Sub FileImportFromAMissingFolderGivesExcelItsScreenBack()
        Dim dir = Path.Combine(Path.GetTempPath(), "j11.import." & Guid.NewGuid().ToString("N"))
        Dim wb = EngineHost.Open(WithSettings("Sage200 Stock.xls", 42, dir, 43, "*.csv", 45, "C", 46, "Comma", 48, "T", 53, "1"))
        PumpUntil(Function() EngineHost.Addin.AdxRibbonGetFile.Visible, 3)
        Using d As New DialogAnswers("Yes", "OK")
            EngineHost.Addin.ClickControl("File")
            Assert.Contains(d.Seen, Function(s) s.Contains(dir))
        End Using
        Assert.True(EngineHost.App.ScreenUpdating)
        Assert.Equal(Excel.XlCalculation.xlCalculationAutomatic, EngineHost.App.Calculation)
        wb.Close(False)
    End Sub

    ''' <summary>Clear on a blank sheet of a new workbook, answered as the user makes a new template of the type (template list tab, type chosen, closing window passed); returns the sheet.</summary>
    Friend Shared Function NewTemplate(ByVal typeCode As String) As Excel.Worksheet
        Dim wb = EngineHost.App.Workbooks.Add()
        Application.DoEvents()
        Dim ws = CType(wb.ActiveSheet, Excel.Worksheet)
        Using d As New DialogAnswers("Yes", "OK"),
              t = WhenShown("frmNoTagsInCellA1", Sub(f)
                                                     Dim list = Ctl(Of ListView)(f, "ListViewBox")
                                                     Ctl(Of TabControl)(f, "TabControl1").SelectedTab = CType(list.Parent.Parent, TabPage)
                                                     Application.DoEvents()
                                                     list.SelectedIndices.Clear()
                                                     list.SelectedIndices.Add(list.Items.Cast(Of ListViewItem)().First(Function(i) i.Text = typeCode).Index)
                                                     CType(f, PostTrans200obj.frmNoTagsInCellA1).Selected()
                                                 End Sub),
              t2 = WhenShown("frmNoTagsInCellA1end", Sub(f) Ctl(Of Button)(f, "Button2").PerformClick())
            EngineHost.Addin.ClickControl("Clear")
            PumpUntil(Function() CStr(ws.Range("B1").Text) <> "")
        End Using
        Return ws
    End Function

    ''' <summary>New template window: Cancel, after a type was chosen on an earlier showing, makes no template of that type on the new sheet.</summary>
    <Fact>
    Public Sub NewTemplateCancelledAfterAnEarlierChoiceMakesNone()
        CType(NewTemplate("SAGE200CUST").Parent, Excel.Workbook).Close(False)
        Dim wb = EngineHost.App.Workbooks.Add()
        Application.DoEvents()
        Dim shown = False
        Using d As New DialogAnswers("Yes", "OK"),
              t = WhenShown("frmNoTagsInCellA1", Sub(f)
                                                     shown = True
                                                     Ctl(Of Button)(f, "Button1").PerformClick()
                                                 End Sub),
              t2 = WhenShown("frmNoTagsInCellA1end", Sub(f) Ctl(Of Button)(f, "Button2").PerformClick())
            EngineHost.Addin.ClickControl("Clear")
            PumpUntil(Function() shown)
        End Using
        Assert.Equal("", CStr(CType(wb.ActiveSheet, Excel.Worksheet).Range("B1").Text))
        wb.Close(False)
    End Sub

    ''' <summary>New template window: a group heading chosen after an example leaves no example to open, so a double-click there opens nothing.</summary>
    <Fact>
    Public Sub ExampleHeadingChosenAfterAnExampleOpensNothing()
        Dim wb = EngineHost.App.Workbooks.Add()
        Application.DoEvents()
        Dim stayed As Boolean? = Nothing
        Using d As New DialogAnswers("Yes", "OK"),
              t = WhenShown("frmNoTagsInCellA1", Sub(f)
                                                     Dim list = Ctl(Of ListBox)(f, "ListBox2")
                                                     list.SelectedIndex = list.Items.Cast(Of Object).ToList().FindIndex(Function(i) CStr(i).Contains("Sales invoice"))
                                                     list.SelectedIndex = list.Items.IndexOf("Stock")
                                                     DoubleClick(list)
                                                     stayed = f.Visible
                                                     Ctl(Of Button)(f, "Button1").PerformClick()
                                                 End Sub)
            EngineHost.Addin.ClickControl("Clear")
            PumpUntil(Function() stayed.HasValue)
        End Using
        Assert.True(stayed)
        wb.Close(False)
    End Sub

    ''' <summary>New template window: an example without a sheet, chosen after one with a sheet, opens its workbook without looking for the earlier example's sheet.</summary>
    <Fact>
    Public Sub ExampleWithoutASheetChosenAfterOneWithASheetOpensWithoutThatSheet()
        Dim xml As String = Path.Combine(EngineHost.WorkingDirectory, "Tags", "AExamples.xml")
        Dim shipped As String = File.ReadAllText(xml)
        Dim wb = EngineHost.App.Workbooks.Add()
        Application.DoEvents()
        Try
            File.WriteAllText(xml, shipped.Replace("</dataroot>", "<zzzExportExamples><ID>21</ID><Title>Nominal, any sheet</Title><Filename>Sage200 Nominal.xls</Filename><Sheet/><Notes/><DisplayOrder>21</DisplayOrder><GroupHeading>0</GroupHeading><searchWord/></zzzExportExamples>" & vbCrLf & "</dataroot>"))
            Using d As New DialogAnswers("Yes", "OK"),
                  t = WhenShown("frmNoTagsInCellA1", Sub(f)
                                                         Dim list = Ctl(Of ListBox)(f, "ListBox2")
                                                         list.SelectedIndex = list.Items.Cast(Of Object).ToList().FindIndex(Function(i) CStr(i).Contains("Sales invoice"))
                                                         list.SelectedIndex = list.Items.Cast(Of Object).ToList().FindIndex(Function(i) CStr(i).Contains("Nominal, any sheet"))
                                                         DoubleClick(list)
                                                     End Sub)
                EngineHost.Addin.ClickControl("Clear")
                PumpUntil(Function() EngineHost.App.ActiveWorkbook.Name = "Sage200 Nominal.xls")
                Assert.Equal("Sage200 Nominal.xls", EngineHost.App.ActiveWorkbook.Name)
                Assert.DoesNotContain(d.Seen, Function(s) s.Contains("Cannot select sheet"))
            End Using
            EngineHost.App.ActiveWorkbook.Close(False)
        Finally
            File.WriteAllText(xml, shipped)
        End Try
        wb.Close(False)
    End Sub

    ''' <summary>New template: Clear on a sheet without a template type offers a new one; choosing Customers builds the sheet (recommended tags, labels, settings sheet).</summary>
    <Fact>
    Public Sub ClearOnAPlainSheetMakesANewTemplateOfTheChosenType()
        Dim ws = NewTemplate("SAGE200CUST")
        Dim wb = CType(ws.Parent, Excel.Workbook)
        ' the recommended tags of Tags\SAGE200CUST.xml with their labels, and the hidden settings sheet
        Assert.Equal("CuCRC", CStr(ws.Range("B1").Text))
        Assert.Equal("CuName", CStr(ws.Range("D4").Text))
        Assert.Equal("PostTransSettings", CType(wb.Sheets(1), Excel.Worksheet).Name)
        wb.Close(False)
    End Sub
End Class
