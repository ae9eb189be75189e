Imports Xunit
Imports PostTrans200obj

''' <summary>Further master-data templates (stock items, …): imported behind the Import button's licence check and extracted back through the Extract button.</summary>
Public Class MasterData2Tests
    ''' <summary>The warm-up's message box closed first, as the master-data tests do.</summary>
    Shared Sub New()
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(MasterDataTests).TypeHandle)
    End Sub

    Private Shared Function StandardPrice(code As String) As Object
        Dim item = New Sage.Accounting.Stock.StockItems().Item(code)
        If item Is Nothing Then Return Nothing
        For Each p As Sage.Accounting.PriceBook.StockItemPrice In item.StockItemPrices
            Return CDec(p.Price)
        Next
        Return Nothing
    End Function

    ''' <summary>Stock import: a new item created with its standard price, a changed price updated, an unknown product group reported; the next import skips the done rows through their checksums.</summary>
    <Fact>
    Public Sub StockImportAddsUpdatesReportsAWrongRowAndSkipsUnchangedRows()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Stock")
        MasterDataTests.SetRow(ws, 5, 6, "4.75")
        MasterDataTests.SetRow(ws, 6, 3, "GADGET01", "Gadget", "GEN", "7.25", "SUP001")
        MasterDataTests.SetRow(ws, 7, 3, "BADGRP01", "Bad group", "NOGROUP", "1", "SUP001")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal({"UPDATED", "POSTED"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1)})
        Assert.StartsWith("ERROR:", MasterDataTests.Cell(ws, 7, 1))
        Assert.Equal(New Object() {4.75D, 7.25D, Nothing}, {StandardPrice("WIDGET01"), StandardPrice("GADGET01"), StandardPrice("BADGRP01")})

        MasterDataTests.SetRow(ws, 7, 5, "GEN")
        seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(s) s.Contains("Imported 1 new, 0 updated"))
        Assert.Equal({"", "", "POSTED"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1), MasterDataTests.Cell(ws, 7, 1)})
    End Sub

    ''' <summary>Stock extract (Extract button and its criteria dialog): the items written with their standard prices and checksums, so importing the unchanged sheet changes nothing.</summary>
    <Fact>
    Public Sub StockExtractWritesTheItemsWithChecksumsThatReimportUnchanged()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Stock")
        CType(ws.Range("C5:G5"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("Overwrite All", "OK")
        Dim count = CInt(Text.RegularExpressions.Regex.Match(String.Join(" ", seen), "Read (\d+), written \1 records").Groups(1).Value)
        Assert.Contains("WIDGET01|Widget|4.5", Enumerable.Range(5, count).Select(Function(r) MasterDataTests.Cell(ws, r, 3) & "|" & MasterDataTests.Cell(ws, r, 4) & "|" & MasterDataTests.Cell(ws, r, 6)))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", MasterDataTests.Cell(ws, r, 2)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub
End Class
