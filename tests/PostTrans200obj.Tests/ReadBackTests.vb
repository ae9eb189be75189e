Imports Xunit

''' <summary>What the jobs write comes back: sales document lines in the next session, a built item's bill and lines, an imported stock item in the products extract.</summary>
Public Class ReadBackTests
    ''' <summary>A sales quote or order posted, then the company read again from its file as the next session opens it: Extract with the edit tags writes its lines, and the order's edited quantity is saved to it.</summary>
    <Fact>
    Public Sub SalesDocumentLinesAreKeptForTheNextSession()
        Dim docNo As String = "", wb As Excel.Workbook = Nothing
        For Each type In {"SQ", "SO"}
            docNo = OrderCopyAndEditTests.NewOrder(type, "ABC001")
            Sage.ObjectStore.Store.Current = New Sage.ObjectStore.Store(Sage.ObjectStore.Store.Current.File) ' the company read from its file, as the next session opens it
            wb = EngineHost.Open(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=" & type, "THAccCode=", "THEdTransNo="}, OrderCopyAndEditTests.EditTags))
            OrderCopyAndEditTests.ExtractThroughPicker(If(type = "SQ", "Quote", "Sales Order"), docNo, "OK")
            Assert.Matches("^\|_01\d+_02\d+\|\d+\|Edit(, Live)?\|WIDGET01\|Widget\|2\|4.5\|", OrderCopyAndEditTests.Row(wb.Worksheets(1), 30))
            Assert.Matches("^\|_01\d+_02\d+\|\d+\|Edit(, Live)?\|\|Carriage\|1\|15\|", OrderCopyAndEditTests.Row(wb.Worksheets(1), 31))
        Next
        CType(wb.Worksheets(1), Excel.Worksheet).Cells(30, 7).Value = 5
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "i21_" & Guid.NewGuid().ToString("N") & ".xls")
        wb.SaveAs(file)
        TransactionTests.Import(file, "OK")
        Assert.Equal("Widget/5;Carriage/1", OrderCopyAndEditTests.Lines(OrderCopyAndEditTests.Doc("SO", docNo)))
    End Sub

    ''' <summary>A built item's component line imported (its bill made with it): the BOM extract writes the bill and the BOM item extract its line, the "Include Built" box ticked in both.</summary>
    <Fact>
    Public Sub BuiltItemGivesBothItsBillAndItsLines()
        Dim sh = BomItemTests.ImportComponentLine("ASSY22", "COMP22", 3)
        sh.Range("A5:G5").ClearContents()
        JobRun.Extract("Overwrite All", "OK", "Yes")
        Assert.Contains("ASSY22,Item ASSY22|CO,Component|COMP22|3", Enumerable.Range(5, 8).Select(Function(r) String.Join("|", Enumerable.Range(4, 4).Select(Function(c) JobRun.Cell(sh, r, c)))))

        Dim bills = JobRun.Sheet("Sage200 Manufacturing.xls", "BOM")
        bills.Range("A5:F8").ClearContents()
        JobRun.Extract("Overwrite All", "OK", "Yes")
        Assert.Contains("ASSY22", Enumerable.Range(5, 8).Select(Function(r) JobRun.Cell(bills, r, 4)))
    End Sub

    ''' <summary>A stock item imported with a warehouse (StLoc1 HOME) is held there, so the products extract to a transaction sheet writes it with its price.</summary>
    <Fact>
    Public Sub StockItemImportedWithAWarehouseIsAmongTheProductsExtracted()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Stock")
        MasterDataTests.SetRow(ws, 1, 8, "StLoc1")
        MasterDataTests.SetRow(ws, 5, 3, "GADGET02", "Gadget two", "GEN", "12.50", "SUP001", "HOME")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("POSTED", MasterDataTests.Cell(ws, 5, 1))
        Dim wb = EngineHost.Open(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=SI", "THAccCode=ABC001"}, {"TLStock", "TLDesc", "TLQty", "TLUnitPrice"}))
        MasterDataTests.Extract("Yes", "Overwrite All", "OK")
        Dim sh = CType(wb.Worksheets(1), Excel.Worksheet)
        Assert.Contains("|GADGET02|Gadget two||12.5", Enumerable.Range(30, 4).Select(Function(r) String.Join("|", Enumerable.Range(1, 5).Select(Function(c) TransactionTests.Cell(sh, r, c)))))
    End Sub
End Class
