Imports Xunit
Imports PostTrans200obj

''' <summary>Further master-data templates (stock items, …): imported behind the Import button's licence check and extracted back through the Extract button.</summary>
Public Class StockAndDeliveryAddressTests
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

    Private Shared Function SupplierCodes(code As String) As String()
        Return New Sage.Accounting.Stock.StockItems().Item(code).Suppliers.Cast(Of Sage.Accounting.Stock.StockItemSupplier)().Select(Function(s) s.Supplier.Reference).ToArray()
    End Function

    ''' <summary>Stock import of an item with two suppliers, then again with only its first supplier column mapped: the import warns and keeps the supplier the sheet no longer lists.</summary>
    <Fact>
    Public Sub StockImportWithFewerSupplierColumnsKeepsTheUnlistedSupplier()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Stock")
        Dim sup = Sage.Accounting.PurchaseLedger.SupplierFactory.Factory.CreateNew()
        sup.Reference = "SUP902" : sup.Name = "Second supplier"
        sup.Update()
        MasterDataTests.SetRow(ws, 1, 8, "StSupp2Code")
        MasterDataTests.SetRow(ws, 5, 3, "GADGET05", "Gadget five", "GEN", "2.50", "SUP001", "SUP902")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal({"SUP001", "SUP902"}, SupplierCodes("GADGET05"))

        MasterDataTests.SetRow(ws, 1, 8, "")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(s) s.Contains("has more records than this number of columns"))
        Assert.Equal({"SUP001", "SUP902"}, SupplierCodes("GADGET05"))
    End Sub

    Private Shared Function AlternativeCodes(code As String) As String()
        Return New Sage.Accounting.Stock.StockItems().Item(code).AlternativeItems.Cast(Of Sage.Accounting.Stock.AlternativeItem)().Select(Function(a) CStr(a.StockItemAlternative.Code)).ToArray()
    End Function

    ''' <summary>Stock import of two rows of the same item, each naming the same alternative: the item holds it once.</summary>
    <Fact>
    Public Sub StockImportOfTheSameItemOnTwoRowsAddsItsAlternativeOnce()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Stock")
        MasterDataTests.SetRow(ws, 1, 8, "StAlt1Code")
        MasterDataTests.SetRow(ws, 5, 3, "ALT811", "Alternative", "GEN", "1.00", "SUP001")
        MasterDataTests.SetRow(ws, 6, 3, "GADGET11", "Gadget eleven", "GEN", "2.00", "SUP001", "ALT811")
        MasterDataTests.SetRow(ws, 7, 3, "GADGET11", "Gadget eleven", "GEN", "2.50", "SUP001", "ALT811")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal({"ALT811"}, AlternativeCodes("GADGET11"))
    End Sub

    ''' <summary>Stock import of an item with two alternatives, then again with only its first alternative column mapped: the import stops at the warning and the item keeps both.</summary>
    <Fact>
    Public Sub StockImportWithFewerAlternativeColumnsStopsAndKeepsTheAlternatives()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Stock")
        MasterDataTests.SetRow(ws, 1, 8, "StAlt1Code", "StAlt2Code")
        MasterDataTests.SetRow(ws, 5, 3, "ALT821", "First alternative", "GEN", "1.00", "SUP001")
        MasterDataTests.SetRow(ws, 6, 3, "ALT822", "Second alternative", "GEN", "1.00", "SUP001")
        MasterDataTests.SetRow(ws, 7, 3, "GADGET12", "Gadget twelve", "GEN", "2.00", "SUP001", "ALT821", "ALT822")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal({"ALT821", "ALT822"}, AlternativeCodes("GADGET12"))

        MasterDataTests.SetRow(ws, 1, 9, "")
        MasterDataTests.SetRow(ws, 7, 8, "ALT822")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(s) s.Contains("has more records than this number of columns"))
        Assert.Equal({"ALT821", "ALT822"}, AlternativeCodes("GADGET12"))
    End Sub

    ''' <summary>Stock import with a price column whose band heading is left blank before one headed TRADE (a band made through its own template's import, which refreshes the add-in's list of bands): the TRADE column's price goes to the TRADE band.</summary>
    <Fact>
    Public Sub StockImportPutsABandColumnsPriceInTheBandItsHeadingNames()
        MasterDataTests.SetRow(TemplateSheet("SAGE200PRICEBAND", "PbPosted,PbCRC,PbName,PbDescription"), 5, 3, "TRADE", "Trade prices")
        MasterDataTests.ImportSheet("OK", "Yes")
        Dim band = New Sage.Accounting.PriceBook.PriceBands().Cast(Of Sage.Accounting.PriceBook.PriceBand)().First(Function(b) b.Name = "TRADE")
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Stock")
        MasterDataTests.SetRow(ws, 1, 8, "StPriceBand1", "StPriceBand2")
        MasterDataTests.SetRow(ws, 3, 9, "TRADE")
        MasterDataTests.SetRow(ws, 5, 3, "GADGET06", "Gadget six", "GEN", "4.00", "SUP001", "", "3.25")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("POSTED", MasterDataTests.Cell(ws, 5, 1))
        Dim byBand As New Dictionary(Of Long, Decimal)
        For Each p As Sage.Accounting.PriceBook.StockItemPrice In New Sage.Accounting.Stock.StockItems().Item("GADGET06").StockItemPrices
            byBand.Add(CLng(p.PriceBandDbKey), CDec(p.Price))
        Next
        Assert.Equal(3.25D, byBand(CLng(band.PriceBand)))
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

    ''' <summary>The Cost Centres sheet of the nominal example made a template of the type: its A1 type and the given tags.</summary>
    Friend Shared Function TemplateSheet(typeCode As String, tags As String) As Excel.Worksheet
        Dim ws = MasterDataTests.OpenSheet("Sage200 Nominal.xls", "Cost Centres")
        Dim c = CType(ws.Range("A1"), Excel.Range).Comment
        c.Text(c.Text().Replace("SAGE200COSTCENTRE", typeCode))
        CType(ws.Range("A1:H8"), Excel.Range).ClearContents()
        MasterDataTests.SetRow(ws, 1, 1, tags.Split(","c))
        Return ws
    End Function

    Private Shared Function DeliveryAddresses() As List(Of String)
        Return New Sage.Accounting.SOP.CustDeliveryAddresses().Cast(Of Sage.Accounting.SOP.CustDeliveryAddress)().Select(Function(a) a.AddressLine1 & "|" & a.City).ToList()
    End Function

    ''' <summary>Customer delivery address import: each row a new address of its customer, the next import skipping them through their checksums; an unknown customer is reported and stops the import.</summary>
    <Fact>
    Public Sub DeliveryAddressImportAddsAddressesSkipsUnchangedRowsAndReportsAnUnknownCustomer()
        Dim ws = TemplateSheet("SAGE200CUSTDEL", "CdPosted,CdCRC,CdAccount,CdName,CdAdd1,CdCity")
        Dim before = DeliveryAddresses().Count
        MasterDataTests.SetRow(ws, 5, 3, "ABC001", "Dock", "2 Dock Road", "Hull")
        MasterDataTests.SetRow(ws, 6, 3, "ABC001", "Yard", "3 Yard Lane", "Leeds")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal({"POSTED", "POSTED"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1)})
        Assert.Equal({"2 Dock Road|Hull", "3 Yard Lane|Leeds"}, DeliveryAddresses().Skip(before))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("nothing has changed"))
        Assert.Equal(before + 2, DeliveryAddresses().Count)

        MasterDataTests.SetRow(ws, 7, 3, "NOSUCH", "Nowhere", "1 Lane", "York")
        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Cannot find Address parent account 'NOSUCH'"))
        Assert.Equal(before + 2, DeliveryAddresses().Count)
    End Sub

    ''' <summary>Delivery address extract (Extract button, customer criteria answered Extract): each address of the customers written with its checksum, so importing the unchanged sheet changes nothing.</summary>
    <Fact>
    Public Sub DeliveryAddressExtractWritesTheAddressesWithChecksumsThatReimportUnchanged()
        Dim ws = TemplateSheet("SAGE200CUSTDEL", "CdPosted,CdCRC,CdAccount,CdName,CdAdd1,CdCity")
        MasterDataTests.SetRow(ws, 5, 3, "ABC001", "Dock", "2 Dock Road", "Hull")
        MasterDataTests.ImportSheet("OK", "Yes")
        Dim count = DeliveryAddresses().Count
        CType(ws.Range("A5:H8"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("Extract", "OK")
        Assert.Contains("ABC001, ABC Trading Ltd|Dock|2 Dock Road|Hull", Enumerable.Range(5, count).Select(Function(r) String.Join("|", Enumerable.Range(3, 4).Select(Function(k) MasterDataTests.Cell(ws, r, k)))))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", MasterDataTests.Cell(ws, r, 2)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
        Assert.Equal(count, DeliveryAddresses().Count)
    End Sub
    ''' <summary>Stock bin import: a new bin of an item's location created, the next import skipping the done rows through their checksums.</summary>
    <Fact>
    Public Sub StockBinImportAddsABinAndSkipsUnchangedRows()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Bins")
        MasterDataTests.SetRow(ws, 6, 3, "WIDGET01", "HOME", "B2", "5")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal({"UPDATED:Bin", "POSTED:Bin"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1)})
        Assert.Contains("B2", New Sage.Accounting.Stock.BinItems().Cast(Of Sage.Accounting.Stock.BinItem)().Select(Function(b) CStr(b.BinName)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records"))
    End Sub
End Class
