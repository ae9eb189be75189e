Imports System.IO
Imports System.Security
Imports PostTrans200obj
Imports Sage.ObjectStore
Imports Xunit

''' <summary>
''' Transaction templates imported behind the licence check (as ButtonImport does once registered: structure, company,
''' Sage200Top.DoImportData), each sheet made for its case, the result read back from the sheet and the stand-in company.
''' </summary>
Public Class TransactionTests
    Const Settings As String = ",F,F,F,F,F,F,F,F,F,T,T,F,T,T,T,T,T,T,T,T,T,F,F,F,F,F,F,F,T,F,T,T,T,T,F,T,0,T,F,T,,,*.csv,,,Comma,Lf,T,None,,T,,,T,F,F,F,F,F,F,F,F,,,,,,,,,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,F,"

    ''' <summary>A transaction workbook: A1 names the type, header cells (tag=value) from row 3, tag row 28, lines from row 30.</summary>
    Friend Shared Function Book(ByVal typeCode As String, ByVal header As String(), ByVal tags As String(), ParamArray rows As String()()) As String
        Dim sb As New Text.StringBuilder("<?xml version=""1.0""?><Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""Trans""><Table>")
        sb.Append("<Row ss:Index=""1""><Cell><Data ss:Type=""String"">" & typeCode & "</Data><Comment><ss:Data>" & typeCode & "&#10;Settings:&#10;&lt;headerpath&gt;&lt;/headerpath&gt;&lt;linepath&gt;&lt;/linepath&gt;&lt;settings&gt;" & Settings & "&lt;/settings&gt;</ss:Data></Comment></Cell></Row>")
        For i As Integer = 0 To header.Length - 1
            Dim p = header(i).Split("="c)
            sb.Append("<Row ss:Index=""" & (i + 3) & """><Cell ss:Index=""2""><Data ss:Type=""String"">" & p(0) & "</Data></Cell>" & DataCell(3, p(1), p(0)) & "</Row>")
        Next
        sb.Append("<Row ss:Index=""28"">" & DataCell(1, "TLPosted", Nothing))
        For c As Integer = 0 To tags.Length - 1
            sb.Append(DataCell(c + 2, tags(c), Nothing))
        Next
        sb.Append("</Row>")
        For r As Integer = 0 To rows.Length - 1
            sb.Append("<Row ss:Index=""" & (r + 30) & """>")
            For c As Integer = 0 To rows(r).Length - 1
                If rows(r)(c) <> "" Then sb.Append(DataCell(c + 2, rows(r)(c), Nothing))
            Next
            sb.Append("</Row>")
        Next
        sb.Append("</Table></Worksheet><Worksheet ss:Name=""PostTransSettings""><Table>")
        For Each r In {13, 14}
            sb.Append("<Row ss:Index=""" & r & """><Cell><Data ss:Type=""String"">HARB01</Data></Cell><Cell><Data ss:Type=""Number"">1</Data></Cell></Row>")
        Next
        sb.Append("<Row ss:Index=""12""><Cell><Data ss:Type=""Number"">500</Data></Cell><Cell><Data ss:Type=""Number"">2</Data></Cell></Row><Row ss:Index=""26""><Cell><Data ss:Type=""Number"">30</Data></Cell><Cell><Data ss:Type=""Number"">2</Data></Cell></Row><Row ss:Index=""200""><Cell ss:Index=""3""><Data ss:Type=""String"">-</Data></Cell></Row></Table></Worksheet></Workbook>")
        Dim file As String = Path.Combine(Path.GetTempPath(), "j15_" & typeCode & "_" & Guid.NewGuid().ToString("N") & ".xls")
        IO.File.WriteAllText(file, sb.ToString())
        Return file
    End Function

    Private Shared Function DataCell(ByVal col As Integer, ByVal value As String, ByVal comment As String) As String
        Dim d As Double
        Dim isNum As Boolean = Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) AndAlso Not (value.StartsWith("0") AndAlso value.Length > 1 AndAlso Not value.StartsWith("0."))
        Return "<Cell ss:Index=""" & col & """><Data ss:Type=""" & If(isNum, "Number", "String") & """>" & SecurityElement.Escape(value) & "</Data>" &
               If(comment Is Nothing, "", "<Comment><ss:Data>" & comment & "</ss:Data></Comment>") & "</Cell>"
    End Function

    ''' <summary>Opens the workbook and runs the import as the Import button does behind its licence check, answering the dialogs shown.</summary>
    Friend Shared Function Import(ByVal file As String, ParamArray answers As String()) As (Sheet As Excel.Worksheet, Seen As List(Of String))
        Dim wb = EngineHost.Open(file)
        Using d As New DialogAnswers(answers)
            excelHelper.ExcelInitialise200(EngineHost.App.ActiveWindow, EngineHost.App)
            SetInhibitEvent(True)
            Try
                Assert.True(templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton), "structure: " & String.Join(" | ", d.Seen))
                templateStructure.RowCurrentSetDefaultForImport()
                templateStructure.warnAboutDeletionReset()
                Assert.True(templateStructControl.connectToAccountsIfNeedBe(templateStructControl.GetMultiCompanyCode(0), False), "company")
                SW_PostAllSilently = a1SheetSettings.GetSettingA1(62, zA1SheetSettings.a1DataTypes.a1boolean, False)
                Call New Sage200Top().DoImportData()
            Finally
                templateStructControl.doneJob(zStructureControl.doneJobTypes.actionOnImportButton)
                SetInhibitEvent(False)
            End Try
            Return (CType(wb.Worksheets(1), Excel.Worksheet), d.Seen)
        End Using
    End Function

    Friend Shared Function Today() As String
        Return Date.Today.ToString("yyyy-MM-dd")
    End Function

    Friend Shared Function Cell(ByVal ws As Excel.Worksheet, ByVal r As Integer, ByVal c As Integer) As String
        Return CStr(If(ws.Cells(r, c).Value, ""))
    End Function

    Friend Shared Function Rows(Of T)() As List(Of PersistentObject)
        Return Store.Current.Rows(GetType(T))
    End Function

    ''' <summary>Nominal ledger entries of one account posted since a given entry count.</summary>
    Friend Shared Function Entries(ByVal account As String) As List(Of Sage.Accounting.NominalLedger.NominalAccountEntryView)
        Return Rows(Of Sage.Accounting.NominalLedger.NominalAccountEntryView)().Cast(Of Sage.Accounting.NominalLedger.NominalAccountEntryView).Where(Function(e) e.AccountNumber = account).ToList()
    End Function

    ''' <summary>Normal journals grouped by reference post; the unbalanced one is refused on its summary and stops the run; reversing, recurring and batch journals post their copies.</summary>
    <Fact>
    Public Sub NominalJournalsPostByTypeAndTheUnbalancedIsRefused()
        Dim before = Entries("7510").Count
        Dim r = Import(Book("SAGE200TRANSNOM", {"THJournalType=NOM", "THDate=" & Today()}, {"THRef", "TLNomCode", "TLDetails", "TLDebit", "TLCredit"},
                     {"J1", "7510", "Accrued fees", "250", ""}, {"J1", "2109", "Accrued fees", "", "250"},
                     {"J2", "7500", "Stationery", "40", ""}, {"J2", "2109", "Stationery", "", "40"},
                     {"J3", "7510", "Bad journal", "100", ""}, {"J3", "2109", "Bad journal", "", "90"}), "Post Transaction", "Cancel", "OK")
        Assert.StartsWith("POSTED", Cell(r.Sheet, 30, 1))
        Assert.StartsWith("POSTED", Cell(r.Sheet, 33, 1))
        Assert.DoesNotContain("POSTED", Cell(r.Sheet, 34, 1))
        Assert.Contains(r.Seen, Function(s) s.Contains("Nominal Journal does not balance by 10"))
        Assert.Equal(before + 1, Entries("7510").Count)
        Assert.Equal(-40D, Entries("2109").Last().GoodsValueInBaseCurrency)

        For Each journal In {"REV|THReversalDate=" & Date.Today.AddDays(1).ToString("yyyy-MM-dd"), "REC|THRecDates1=" & Date.Today.AddMonths(1).ToString("yyyy-MM-dd"), "BAT|THRef=B1"}
            Dim p = journal.Split("|"c)
            before = Entries("0030").Count
            r = Import(Book("SAGE200TRANSNOM", {"THJournalType=" & p(0), "THDate=" & Today(), p(1)}, {"TLNomCode", "TLDetails", "TLDebit", "TLCredit"},
                            {"0030", "Desk", "300", ""}, {"2109", "Desk", "", "300"}), "Post Transaction", "OK")
            Assert.StartsWith("POSTED", Cell(r.Sheet, 30, 1))
            Assert.Equal(before + If(p(0) = "BAT", 1, 2), Entries("0030").Count)
        Next

        r = Import(Book("SAGE200TRANSNOM", {"THJournalType=NOM", "THDate=" & Today()}, {"TLNomCode", "TLDetails", "TLDebit", "TLCredit"},
                        {"7777", "Unknown", "5", ""}, {"2109", "Unknown", "", "5"}), "Post Transaction", "OK")
        Assert.Contains(r.Seen, Function(s) s.Contains("Invalid Nominal code, or Cost Centre/Depatment combination in row 30"))
        Assert.Equal("", Cell(r.Sheet, 30, 1))
    End Sub

    ''' <summary>With combinations made as needed (setting 60), a journal line to an unknown nominal code with a known cost centre and department is refused on its row.</summary>
    <Fact>
    Public Sub NominalJournalToAnUnknownCodeIsRefusedWhenCombinationsAreMade()
        Dim file = Book("SAGE200TRANSNOM", {"THJournalType=NOM", "THDate=" & Today()}, {"TLNomCode", "TLDetails", "TLDebit", "TLCredit"},
                        {"7777/ADM/SAL", "Unknown", "5", ""}, {"2109", "Unknown", "", "5"})
        Dim s = Settings.Split(","c) : s(60) = "T"
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace(Settings, String.Join(",", s)))
        Dim r = Import(file, "Post Transaction", "OK")
        Assert.Contains(r.Seen, Function(x) x.Contains("Invalid Nominal code, or Cost Centre/Depatment combination in row 30"))
        Assert.Equal("", Cell(r.Sheet, 30, 1))
    End Sub

    ''' <summary>Bank payments and receipts, grouped by cheque number on the lines, post with and without tax against the bank; an unknown tax code is refused.</summary>
    <Fact>
    Public Sub CashbookPaymentsAndReceiptsPostWithAndWithoutTax()
        Dim bank = Entries("1200").Count
        Dim r = Import(Book("SAGE200TRANSCASH", {"THDate=" & Today(), "THBankAcc=1200"}, {"THJournalType", "THChequeNo", "TLNomCode", "TLDetails", "TLAmountCol", "TLTaxCode"},
                            {"BP", "CHQ1", "7500", "Paper", "48", "1"}, {"BP", "CHQ1", "7500", "Toner", "24", "1"},
                            {"BR", "REC1", "4010", "Cash sale", "100", ""}), "Post Transaction", "OK")
        Assert.StartsWith("POSTED", Cell(r.Sheet, 30, 1))
        Assert.StartsWith("POSTED", Cell(r.Sheet, 32, 1))
        Dim posted = Entries("1200").Skip(bank).Select(Function(e) CDec(e.GoodsValueInBaseCurrency)).ToList()
        Assert.Equal(New Decimal() {-72D, 100D}, posted.ToArray())
        Assert.Equal(-100D, CDec(Entries("4010").Last().GoodsValueInBaseCurrency))
        Assert.Equal(12D, Entries("2201").Skip(Entries("2201").Count - 2).Sum(Function(e) CDec(e.GoodsValueInBaseCurrency)))

        r = Import(Book("SAGE200TRANSCASH", {"THDate=" & Today(), "THBankAcc=1200", "THJournalType=BP"}, {"TLNomCode", "TLDetails", "TLAmountCol", "TLTaxCode"},
                        {"7500", "Paper", "48", "9"}), "Post Transaction", "OK")
        Assert.Contains(r.Seen, Function(s) s.Contains("TAX Code is invalid."))
        Assert.Equal("", Cell(r.Sheet, 30, 1))
    End Sub

    ''' <summary>Sales and purchase invoices and credits (SI, SC, PI, PC) with a stock line and a free-text charge post into the ledgers, the reference written back to the rows behind the document type; the print window the sheet asks for is shown after posting.</summary>
    <Fact>
    Public Sub SalesAndPurchaseInvoicesAndCreditsPost()
        For Each t In {"SI|ABC001|-", "SC|ABC001|+", "PI|SUP001|+", "PC|SUP001|-"}
            Dim p = t.Split("|"c)
            Dim before = Entries("4000").Count
            Dim r = Import(Book("SAGE200TRANS", {"THTransactionType=" & p(0), "THTransDate=" & Today(), "THCustRef=R-" & p(0)}, {"THAccCode", "TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                            {p(1), "WIDGET01", "Widget", "1", "9", "1", "4000"}, {p(1), "", "Carriage", "1", "15", "1", "4000"}), "Post Transaction", "Cancel", "OK")
            Assert.Equal("POSTED:" & p(0) & "R-" & p(0) & "_1", Cell(r.Sheet, 30, 1))
            Assert.Equal("POSTED:" & p(0) & "R-" & p(0) & "_2", Cell(r.Sheet, 31, 1))
            Assert.Contains(r.Seen, Function(s) s.Contains("Posted 1 transaction"))
            Dim posted = Entries("4000").Skip(before).Sum(Function(e) CDec(e.GoodsValueInBaseCurrency))
            Assert.Equal(If(p(2) = "-", -24D, 24D), posted)
        Next
    End Sub


    ''' <summary>Sales orders and quotes and purchase orders (postIt_SO, postIt_SQ, postIt_PO) are saved as documents with their lines, the document number written back to the rows behind the document type.</summary>
    <Fact>
    Public Sub OrdersAndQuotesSaveAsDocuments()
        For Each t In {"SO|ABC001", "SQ|ABC001", "SP|ABC001", "PO|SUP001"}
            Dim p = t.Split("|"c)
            Dim r = Import(Book("SAGE200TRANS", {"THTransactionType=" & p(0), "THTransDate=" & Today()}, {"THAccCode", "TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                            {p(1), "WIDGET01", "Widget", "2", "4.5", "1", "4000"}, {p(1), "", "Carriage", "1", "15", "1", "4000"}), "Post Transaction", "Cancel", "OK")
            Dim docs = If(p(0) = "PO", Rows(Of Sage.Accounting.POP.POPOrder)(), If(p(0) = "SO", Rows(Of Sage.Accounting.SOP.SOPOrder)(), If(p(0) = "SQ", Rows(Of Sage.Accounting.SOP.SOPQuote)(), Rows(Of Sage.Accounting.SOP.SOPProforma)())))
            Dim doc As Object = docs.Last()
            Assert.Equal("POSTED:" & p(0) & CStr(doc.DocumentNo) & "_1", Cell(r.Sheet, 30, 1))
            Assert.Equal(24D, CDec(doc.TotalNetValue))
            Assert.Equal(2, CInt(doc.Lines.Count))
        Next
    End Sub
    ''' <summary>A sales order line of no quantity beside a line priced with tax included is refused with the code's message; no order is saved.</summary>
    <Fact>
    Public Sub InclusiveOrderWithAZeroQuantityLineIsRefused()
        Dim count = Rows(Of Sage.Accounting.SOP.SOPOrder)().Count
        Dim r = Import(Book("SAGE200TRANS", {"THTransactionType=SO", "THTransDate=" & Today()}, {"THAccCode", "TLStock", "TLDesc", "TLQty", "TLTotIncluOfTax", "TLTaxCode", "TLNomCode"},
                        {"ABC001", "WIDGET01", "Widget", "2", "12", "1", "4000"}, {"ABC001", "WIDGET01", "Widget", "0", "", "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Assert.Contains(r.Seen, Function(m) m.Contains("Quantity must not be zero for an inclusive tax line"))
        Assert.Equal(count, Rows(Of Sage.Accounting.SOP.SOPOrder)().Count)
    End Sub
    ''' <summary>Stock movements in and out change the bin's stock by the line quantities; a write-off without its category is refused on its row.</summary>
    <Fact>
    Public Sub StockAdjustmentsMoveStock()
        Dim before As Decimal = 100 ' the seed company's stock of the item
        For Each t In {"AI|5", "AO|-3"}
            Dim p = t.Split("|"c)
            Dim r = Import(Book("SAGE200TRANSADJ", {"THAdjType=" & p(0), "THTranRef=ADJ-" & p(0)}, {"TLStock", "TLDesc", "TLLoc", "TLQty", "TLCost"},
                            {"WIDGET01", "Widget", "HOME", CStr(Math.Abs(CInt(p(1)))), "2.1"}), "Post Transaction", "Cancel", "OK")
            Assert.StartsWith("POSTED", Cell(r.Sheet, 30, 1))
            Assert.Equal(before + CDec(p(1)), BinQty())
            before = BinQty()
        Next
        Dim w = Import(Book("SAGE200TRANSADJ", {"THAdjType=WO", "THTranRef=ADJ-WO"}, {"TLStock", "TLDesc", "TLLoc", "TLQty", "TLCost"},
                            {"WIDGET01", "Widget", "HOME", "1", "2.1"}), "Post Transaction", "Cancel", "OK")
        Assert.StartsWith("ERROR:Stock WO Category is invalid.", Cell(w.Sheet, 30, 1))
        Assert.Equal(before, BinQty())
    End Sub

    Private Shared Function BinQty() As Decimal
        Return Rows(Of Sage.Accounting.Stock.BinItem)().Where(Function(b) CStr(b.GetField("BinName")) = "Unspecified").Sum(Function(b) CDec(b.GetField("ConfirmedQtyInStock")))
    End Function
    ''' <summary>A receipt matched by value to the customer's outstanding invoice posts and allocates it; a second receipt finds nothing outstanding, is refused on its row, and the debtors list is written to DebtorsList.csv.</summary>
    <Fact>
    Public Sub ReceiptsMatchOutstandingInvoicesAndAllocate()
        Import(Book("SAGE200TRANS", {"THTransactionType=SI", "THTransDate=" & Today(), "THCustRef=INV-R"}, {"THAccCode", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                    {"ABC001", "Fitting", "1", "77", "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Dim receipt = Function() Book("SAGE200TRANSRECEIPT", {"THMatchMode=VALUE", "THBankAccList=GBP,1200", "THTolerance=1"}, {"TLAccount", "TLPayDate", "TLRef", "TLNet", "TLDetails", "TLMatchURN"},
                           {"ABC001", Today(), "BACS1", "92.4", "Receipt", "92.4"}) ' the invoice's gross: 77 and 20% tax
        Dim r = Import(receipt(), "Post Transaction", "OK")
        Assert.StartsWith("POSTED RcURN:", Cell(r.Sheet, 30, 1))
        Dim debtors = Path.Combine(EngineHost.WorkingDirectory, "DebtorsList.csv")
        If IO.File.Exists(debtors) Then IO.File.Delete(debtors)
        r = Import(receipt(), "Post Transaction", "OK", "Yes")
        Assert.Equal("ERROR:Cannot match: '92' is it outstanding?", Cell(r.Sheet, 30, 1))
        Assert.Contains(r.Seen, Function(s) s.Contains("Matching errors occured."))
        Assert.StartsWith("""EntryType""", IO.File.ReadAllText(debtors))
        Assert.DoesNotContain("INV-R", IO.File.ReadAllText(debtors)) ' allocated, so no longer outstanding
        ' Extract on a receipts sheet in MANUAL mode fills the rows with the outstanding invoices
        Import(Book("SAGE200TRANS", {"THTransactionType=SI", "THTransDate=" & Today(), "THCustRef=INV-X"}, {"THAccCode", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                    {"ABC001", "Survey", "1", "33", "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Dim wb = EngineHost.Open(Book("SAGE200TRANSRECEIPT", {"THMatchMode=MANUAL", "THBankAccList=GBP,1200", "THTolerance=1"}, {"TLAccount", "TLDocRef", "TLOutstanding", "TLNet", "TLMatchURN"}))
        Using d As New DialogAnswers("Yes", "OK")
            Assert.True(EngineHost.Addin.ClickControl("Extract"))
            Dim ws = CType(wb.Worksheets(1), Excel.Worksheet)
            Dim refs = Enumerable.Range(30, 10).Select(Function(x) Cell(ws, x, 3)).ToList()
            Dim row = 30 + refs.IndexOf("INV-X")
            Assert.True(row >= 30, "invoice extracted")
            Assert.StartsWith("ABC001", Cell(ws, row, 2))
            Assert.Equal("39.6", Cell(ws, row, 4))
        End Using
    End Sub
    ''' <summary>Without the cash book, extract in MANUAL mode fills the rows with the outstanding invoices in the currencies of the nominal list.</summary>
    <Fact>
    Public Sub ReceiptsExtractWithoutCashBookReadsTheNominalList()
        Import(Book("SAGE200TRANS", {"THTransactionType=SI", "THTransDate=" & Today(), "THCustRef=INV-N"}, {"THAccCode", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                    {"ABC001", "Survey", "1", "44", "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Dim cashBook = Sage.Accounting.CashBook.CashBookModuleFactory.Factory.Fetch()
        cashBook.Enabled = False
        cashBook.Update()
        Globals.Sage200receiptsMatcher = Nothing
        Try
            Dim wb = EngineHost.Open(Book("SAGE200TRANSRECEIPT", {"THMatchMode=MANUAL", "THBankAccList=", "THNomIfNoCashBook=GBP,1200", "THTolerance=1"}, {"TLAccount", "TLDocRef", "TLOutstanding", "TLNet", "TLMatchURN"}))
            Using d As New DialogAnswers("Yes", "OK")
                Assert.True(EngineHost.Addin.ClickControl("Extract"))
                Assert.Contains("INV-N", Enumerable.Range(30, 10).Select(Function(x) Cell(CType(wb.Worksheets(1), Excel.Worksheet), x, 3)))
            End Using
        Finally
            cashBook.Enabled = True
            cashBook.Update()
            Globals.Sage200receiptsMatcher = Nothing
        End Try
    End Sub
    ''' <summary>In USER mode a receipt matches the outstanding invoice whose field named in THMatchUserDef holds the receipt's match value, and posts.</summary>
    <Fact>
    Public Sub ReceiptsMatchOnTheUserField()
        Import(Book("SAGE200TRANS", {"THTransactionType=SI", "THTransDate=" & Today(), "THCustRef=880042"}, {"THAccCode", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                    {"ABC001", "Fitting", "1", "55", "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Globals.Sage200receiptsMatcher = Nothing
        Try
            Dim r = Import(Book("SAGE200TRANSRECEIPT", {"THMatchMode=USER", "THMatchUserDef=InstrumentNo", "THBankAccList=GBP,1200", "THTolerance=1"}, {"TLAccount", "TLPayDate", "TLRef", "TLNet", "TLDetails", "TLMatchURN"},
                           {"ABC001", Today(), "BACS-U", "66", "Receipt", "880042"}), "Post Transaction", "OK", "Yes")
            Assert.StartsWith("POSTED RcURN:", Cell(r.Sheet, 30, 1))
        Finally
            Globals.Sage200receiptsMatcher = Nothing
        End Try
    End Sub
    ''' <summary>Two receipts on a sheet, each matching an invoice, both post: the sheet's last row is read like the first.</summary>
    <Fact>
    Public Sub ReceiptsPostUpToTheLastRow()
        For Each v In {"11", "22"}
            Import(Book("SAGE200TRANS", {"THTransactionType=SI", "THTransDate=" & Today(), "THCustRef=INV-L" & v}, {"THAccCode", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                        {"ABC001", "Fitting", "1", v, "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Next
        Try
            ' Yes rereads the debtors list where an earlier receipts import of the process has read it
            Dim r = Import(Book("SAGE200TRANSRECEIPT", {"THMatchMode=VALUE", "THBankAccList=GBP,1200", "THTolerance=1"}, {"TLAccount", "TLPayDate", "TLRef", "TLNet", "TLDetails", "TLMatchURN"},
                                {"ABC001", Today(), "BACS-L1", "13.2", "Receipt", "13.2"}, {"ABC001", Today(), "BACS-L2", "26.4", "Receipt", "26.4"}), "Post Transaction", "Yes", "OK")
            Assert.StartsWith("POSTED RcURN:", Cell(r.Sheet, 30, 1))
            Assert.StartsWith("POSTED RcURN:", Cell(r.Sheet, 31, 1))
        Finally
            Globals.Sage200receiptsMatcher = Nothing ' the next receipts import reads the list afresh, as the first of a process does
        End Try
    End Sub
    ''' <summary>The Extract button: a nominal journal sheet says extract is not possible.</summary>
    <Fact>
    Public Sub ExtractOnTransactionSheets()
        EngineHost.Open(Book("SAGE200TRANSNOM", {"THJournalType=NOM", "THDate=" & Today()}, {"TLNomCode", "TLDetails", "TLDebit", "TLCredit"}))
        Using d As New DialogAnswers("OK")
            Assert.True(EngineHost.Addin.ClickControl("Extract"))
            Assert.Contains(d.Seen, Function(s) s.Contains("Extract not possible on this type of transaction..."))
        End Using
    End Sub
End Class
