Imports Xunit

''' <summary>Setup's OK saves each setting where the jobs read it: the Import File tab in the A1 settings of the File import, the discount options on the settings sheet of the discount import.</summary>
Public Class SetupSettingsTests
    ''' <summary>Setup's Import File tab set to a column, a delimiter, a folder and the batch mode, then OK: the File button shows on the sheet and File imports the folder's file (its heading line skipped, as the tab's "Skip first line" stands) into that column.</summary>
    <Fact>
    Public Sub ImportFileTabSetInSetupDrivesTheFileButton()
        Dim dir = SheetJobsTests.ImportFolder("a.txt", "Code;Name;Group;Price" & vbLf & "GADGET02;Gadget;GEN;7.5" & vbLf)
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Using d As New DialogAnswers("Yes", "OK")
            Dim w = SetupWindowAndSheetEventTests.OpenSetup()
            SetupWindowAndSheetEventTests.Ctl(Of TextBox)(w, "txtA31").Text = "C"
            SetupWindowAndSheetEventTests.Ctl(Of ComboBox)(w, "txtA32").Text = "Semicolon"
            SetupWindowAndSheetEventTests.Ctl(Of TextBox)(w, "txtA28").Text = dir
            SetupWindowAndSheetEventTests.Ctl(Of TextBox)(w, "txtA29").Text = "*.txt"
            SetupWindowAndSheetEventTests.Ctl(Of ComboBox)(w, "txtModeNoCombo").SelectedIndex = 1
            SetupWindowAndSheetEventTests.Raise(SetupWindowAndSheetEventTests.Ctl(Of Button)(w, "Button1"), "Click")
            ' the button follows the sheet's settings when a sheet is activated
            EngineHost.App.ActivateSheet("Bins")
            EngineHost.App.ActivateSheet("Stock")
            SheetJobsTests.PumpUntil(Function() EngineHost.Addin.AdxRibbonGetFile.Visible, 3)
            Assert.True(EngineHost.Addin.AdxRibbonGetFile.Visible)
            Assert.True(EngineHost.Addin.ClickControl("File"))
        End Using
        Assert.Equal({"GADGET02", "Gadget", "7.5", "a.txt"}, {SheetJobsTests.Cell(wb, "Stock", "C5"), SheetJobsTests.Cell(wb, "Stock", "D5"), SheetJobsTests.Cell(wb, "Stock", "F5"), SheetJobsTests.Cell(wb, "Stock", "G5")})
        wb.Close(False)
    End Sub

    ''' <summary>Setup's discount options "Auto Create Discount Name" and "Include Discount Summary" ticked and OK'd: the stock discount import names the new discount from its item and its break summary.</summary>
    <Fact>
    Public Sub DiscountOptionsTickedInSetupNameTheImportedDiscount()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200DISCSTK", "DsPosted,DsCRC,DsID,DsGrpCode,DsType,DsStkCode,DsUnit,DsDiscGrp,DiBreak1From,DiBreak1Disc")
        Using d As New DialogAnswers("OK")
            Dim w = SetupWindowAndSheetEventTests.OpenSetup()
            SetupWindowAndSheetEventTests.Ctl(Of CheckBox)(w, "A32").Checked = True
            SetupWindowAndSheetEventTests.Ctl(Of CheckBox)(w, "A42").Checked = True
            SetupWindowAndSheetEventTests.Raise(SetupWindowAndSheetEventTests.Ctl(Of Button)(w, "Button1"), "Click")
        End Using
        MasterDataTests.SetRow(ws, 5, 4, "MY DISCOUNT", "0", "WIDGET01", "Each", "", "10", "5")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("POSTED", MasterDataTests.Cell(ws, 5, 1))
        Dim name = MasterDataTests.Cell(ws, 5, 4)
        Assert.StartsWith("WIDGET01 10=5%", name)
        Assert.Contains(name, New Sage.Accounting.PriceBook.StockItemDiscounts().Cast(Of Object)().Select(Function(x) CStr(x.Name)))
    End Sub
End Class
