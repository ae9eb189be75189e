Imports Xunit

''' <summary>Records the jobs make read back by the next job: a nominal account with its cost centre and department, a product group's and a stock item's nominal accounts, a purchase order's stock line tax.</summary>
Public Class NominalAccountAndTaxTests
    Private Shared Function Rows(ws As Excel.Worksheet, seen As List(Of String), firstCol As Integer, cols As Integer) As List(Of String)
        Dim count = CInt(Text.RegularExpressions.Regex.Match(String.Join(" ", seen), "Read (\d+), written \1 records").Groups(1).Value)
        Return Enumerable.Range(5, count).Select(Function(r) String.Join("|", Enumerable.Range(firstCol, cols).Select(Function(c) MasterDataTests.Cell(ws, r, c)))).ToList()
    End Function

    ''' <summary>Nominal import of an account with a cost centre and department, then the nominal extract: the account written back with them.</summary>
    <Fact>
    Public Sub NominalExtractWritesAnImportedAccountWithItsCostCentreAndDepartment()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Nominal.xls", "Nominal")
        MasterDataTests.SetRow(ws, 5, 3, "4000", "ADM", "SAL", "Sales - Admin desk", "P")
        MasterDataTests.ImportSheet("OK")
        Assert.Equal("POSTED", MasterDataTests.Cell(ws, 5, 1))

        CType(ws.Range("A5:H8"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("OK")
        Assert.Contains("4000|ADM|SAL|Sales - Admin desk", Rows(ws, seen, 3, 4))
    End Sub

    ''' <summary>Product group import with its revenue and issue nominal accounts, then the product group extract: the group written back with them.</summary>
    <Fact>
    Public Sub ProductGroupImportKeepsItsNominalAccountsForTheExtract()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200STKPRDGRP", "SgPosted,SgCRC,SgCode,SgDescription,SgRevNom,SgIssueNom")
        CType(ws.Range("E5:F8"), Excel.Range).NumberFormat = "@"
        MasterDataTests.SetRow(ws, 5, 3, "TOOLS", "Tools", "4010", "5000")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("POSTED", MasterDataTests.Cell(ws, 5, 1))

        CType(ws.Range("A5:H8"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("Overite All", "OK")
        Assert.Contains("TOOLS|Tools|4010|5000", Rows(ws, seen, 3, 4))
    End Sub

    ''' <summary>Stock import of a new item with its stock, revenue, accrued receipts and issues nominal accounts, then the stock extract: the item written back with them, and an item given none with its product group's.</summary>
    <Fact>
    Public Sub StockItemImportKeepsItsNominalAccountsForTheExtract()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Stock")
        MasterDataTests.SetRow(ws, 1, 8, "StStock", "StRev", "StAccRecpt", "StIssue")
        CType(ws.Range("H5:K8"), Excel.Range).NumberFormat = "@"
        MasterDataTests.SetRow(ws, 5, 3, "SPANNER1", "Spanner", "GEN", "3", "SUP001", "0030", "4000", "0030", "5000")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("POSTED", MasterDataTests.Cell(ws, 5, 1))

        CType(ws.Range("A5:K8"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("Overwrite All", "OK")
        Dim extracted = Rows(ws, seen, 3, 9)
        Assert.Contains(extracted, Function(r) r.StartsWith("SPANNER1|") AndAlso r.EndsWith("|0030|4000|0030|5000"))
        Assert.Contains(extracted, Function(r) r.StartsWith("WIDGET01|") AndAlso r.EndsWith("|1300|4000|2109|5000")) ' its product group's
    End Sub

    ''' <summary>A purchase order with a stock line and a free-text line at standard rate: the stock line taxed as well, and the order's edit extract gives its tax code.</summary>
    <Fact>
    Public Sub PurchaseOrderStockLineIsTaxedAndExtractsItsTaxCode()
        TransactionTests.Import(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=PO", "THTransDate=" & TransactionTests.Today()}, {"THAccCode", "TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                                {"SUP001", "WIDGET01", "Widget", "3", "4.5", "1", "5000"}, {"SUP001", "", "Carriage", "1", "40", "1", "5000"}), "Post Transaction", "Cancel", "OK")
        Dim order As Object = TransactionTests.Rows(Of Sage.Accounting.POP.POPOrder)().Last()
        Assert.Equal({53.5D, 10.7D}, {CDec(order.TotalNetValue), CDec(order.TotalTaxValue)})

        Dim wb = EngineHost.Open(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=PO", "THAccCode=", "THEdTransNo="}, {"TLEdCRC", "TLEdLineID", "TLEdStatus", "TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode"}))
        OrderCopyAndEditTests.ExtractThroughPicker("Purchase Order", CStr(order.DocumentNo), "OK")
        Dim ws = CType(wb.Worksheets(1), Excel.Worksheet)
        Assert.Equal({"WIDGET01|1,Standard rate", "|1,Standard rate"}, Enumerable.Range(30, 2).Select(Function(r) TransactionTests.Cell(ws, r, 5) & "|" & TransactionTests.Cell(ws, r, 9)).ToArray())
    End Sub
End Class
