Imports Xunit
Imports PostTrans200obj

''' <summary>Discount, order value, fixed asset and stock bin templates: imported behind the Import button's licence check and extracted back through the Extract button.</summary>
Public Class DiscountsBinsAndAssetsTests
    Private Const DiscTags = "DiPosted,DiCRC,DiID,DiName,DiDescription"

    Private Shared Function ExtractedRows(seen As List(Of String)) As Integer
        Return CInt(Text.RegularExpressions.Regex.Match(String.Join(" ", seen), "Read (\d+), written \1 records").Groups(1).Value)
    End Function

    ''' <summary>Customer discount groups made through their own template's import (which refreshes the add-in's list of groups).</summary>
    Private Shared Sub Groups(ParamArray names As String())
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200DISC", DiscTags)
        For i = 0 To names.Length - 1
            MasterDataTests.SetRow(ws, 5 + i, 4, names(i), names(i) & " customers")
        Next
        MasterDataTests.ImportSheet("OK", "Yes")
    End Sub

    Private Shared Function GroupDescription(name As String) As String
        Return New Sage.Accounting.PriceBook.CustomerDiscountGroups().Where(Function(g) g.Name = name).Select(Function(g) g.Description).SingleOrDefault()
    End Function

    ''' <summary>Customer discount group import: new groups created and their ids written back, an over-long name reported; on the next import the changed row (found by its id) updated, the unchanged one skipped, the put-right row created.</summary>
    <Fact>
    Public Sub DiscountGroupImportAddsUpdatesReportsAWrongRowAndSkipsUnchangedRows()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200DISC", DiscTags)
        MasterDataTests.SetRow(ws, 5, 4, "RETAIL", "Retail")
        MasterDataTests.SetRow(ws, 6, 4, "CASH", "Cash")
        MasterDataTests.SetRow(ws, 7, 4, New String("L"c, 61), "Too long")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal({"POSTED", "POSTED", "ERROR:Discount code cannot not be longer than 60"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1), MasterDataTests.Cell(ws, 7, 1)})
        Assert.NotEqual("0", MasterDataTests.Cell(ws, 5, 3))

        MasterDataTests.SetRow(ws, 5, 5, "Retail renamed")
        MasterDataTests.SetRow(ws, 7, 4, "STAFF")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(s) s.Contains("Imported 1 new, 1 updated"))
        Assert.Equal({"UPDATED", "", "POSTED"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1), MasterDataTests.Cell(ws, 7, 1)})
        Assert.Equal({"Retail renamed", "Cash", "Too long"}, {GroupDescription("RETAIL"), GroupDescription("CASH"), GroupDescription("STAFF")})
    End Sub

    ''' <summary>Customer discount group extract (Extract button, "Overwrite All" in its criteria dialog): the groups written with their ids and checksums, so importing the unchanged sheet changes nothing.</summary>
    <Fact>
    Public Sub DiscountGroupExtractWritesTheGroupsWithChecksumsThatReimportUnchanged()
        Groups("WHOLESALE")
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200DISC", DiscTags)
        Dim seen = MasterDataTests.Extract("Overite All", "OK")
        Dim count = ExtractedRows(seen)
        Assert.Contains("WHOLESALE|WHOLESALE customers", Enumerable.Range(5, count).Select(Function(r) MasterDataTests.Cell(ws, r, 4) & "|" & MasterDataTests.Cell(ws, r, 5)))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", MasterDataTests.Cell(ws, r, 2)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub

    ''' <summary>The quantity breaks ("qty=value") of the stock item or product group discount of that name.</summary>
    Private Shared Function Breaks(typeCode As String, name As String) As List(Of String)
        Dim discounts As IEnumerable = If(typeCode = "SAGE200DISCSTK", CType(New Sage.Accounting.PriceBook.StockItemDiscounts, IEnumerable), New Sage.Accounting.PriceBook.ProductGroupDiscounts)
        For Each d As Object In discounts
            If d.Name = name Then Return CType(d.QuantityBreaks, IEnumerable).Cast(Of Object)().Select(Function(b) CDec(b.QuantityMoreThan) & "=" & CDec(b.DiscountPercentValue)).ToList()
        Next
        Return Nothing
    End Function

    ''' <summary>Stock item and product group discount import: a discount created with its quantity break and customer group, an unknown stock item or product group reported; on the next import a changed break updated and the put-right row created.</summary>
    <Theory>
    <InlineData("SAGE200DISCSTK", "DsPosted,DsCRC,DsID,DsGrpCode,DsType,DsStkCode,DsUnit,DsDiscGrp,DiBreak1From,DiBreak1Disc", "WIDGET01 TRADE,0,WIDGET01,Each,TRADE,10,5", "WIDGET02,0,NOSUCH,Each,,10,5", 6)>
    <InlineData("SAGE200DISCGRP", "DgPosted,DgCRC,DgID,DgName,DgProductGroup,DgCustGroup,DiBreak1From,DiBreak1Disc", "GEN TRADE,GEN,TRADE,10,5", "GEN2,NOGROUP,TRADE,10,5", 5)>
    Public Sub QuantityDiscountImportAddsUpdatesAndReportsAWrongRow(typeCode As String, tags As String, good As String, bad As String, codeCol As Integer)
        Groups("TRADE")
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet(typeCode, tags)
        MasterDataTests.SetRow(ws, 5, 4, good.Split(","c))
        MasterDataTests.SetRow(ws, 6, 4, bad.Split(","c))
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("POSTED", MasterDataTests.Cell(ws, 5, 1))
        Assert.StartsWith("ERROR:", MasterDataTests.Cell(ws, 6, 1))
        Dim name = good.Split(","c)(0)
        Assert.Equal({"10=5"}, Breaks(typeCode, name))

        Dim breakCol = tags.Split(","c).Length
        MasterDataTests.SetRow(ws, 5, breakCol, "7.5")
        MasterDataTests.SetRow(ws, 6, codeCol, MasterDataTests.Cell(ws, 5, codeCol))
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes", "Proceed")
        Assert.Contains(seen, Function(s) s.Contains("Imported 1 new, 1 updated"))
        Assert.Equal({"UPDATED", "POSTED"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1)})
        Assert.Equal({"10=7.5"}, Breaks(typeCode, name))
        Assert.Equal({"10=5"}, Breaks(typeCode, bad.Split(","c)(0)))
    End Sub

    ''' <summary>Stock item and product group discount extract (Extract button, discount criteria "Overwrite All"): each discount written with its item or group, customer group and breaks, so importing the unchanged sheet changes nothing.</summary>
    <Theory>
    <InlineData("SAGE200DISCSTK", "DsPosted,DsCRC,DsID,DsGrpCode,DsType,DsStkCode,DsUnit,DsDiscGrp,DiBreak1From,DiBreak1Disc", "WIDGET01 BULK,0,WIDGET01,Each,BULK,50,12", "WIDGET01 BULK|0|WIDGET01, Widget|Each|BULK|50|12")>
    <InlineData("SAGE200DISCGRP", "DgPosted,DgCRC,DgID,DgName,DgProductGroup,DgCustGroup,DiBreak1From,DiBreak1Disc", "GEN BULK,GEN,BULK,50,12", "GEN BULK|GEN, General|BULK|50|12")>
    Public Sub QuantityDiscountExtractWritesTheDiscountsWithChecksumsThatReimportUnchanged(typeCode As String, tags As String, values As String, written As String)
        Groups("BULK")
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet(typeCode, tags)
        MasterDataTests.SetRow(ws, 5, 4, values.Split(","c))
        MasterDataTests.ImportSheet("OK", "Yes")
        CType(ws.Range("A5:L8"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("Overwrite All", "OK")
        Dim count = ExtractedRows(seen)
        Dim cols = tags.Split(","c).Length
        Assert.Contains(written, Enumerable.Range(5, count).Select(Function(r) String.Join("|", Enumerable.Range(4, cols - 3).Select(Function(k) MasterDataTests.Cell(ws, r, k)))))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", MasterDataTests.Cell(ws, r, 2)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub

    ''' <summary>Discount link import: a customer group linked to a stock item discount and to a product group discount (the links' ids written back), an unknown customer group reported; the extract lists the links with their break summaries and re-importing them changes nothing.</summary>
    <Fact>
    Public Sub DiscountLinkImportLinksGroupsToDiscountsAndTheExtractListsThem()
        Groups("CONTRACT", "SITE")
        Dim wd = StockAndDeliveryAddressTests.TemplateSheet("SAGE200DISCSTK", "DsPosted,DsCRC,DsID,DsGrpCode,DsType,DsStkCode,DsUnit,DsDiscGrp,DiBreak1From,DiBreak1Disc")
        MasterDataTests.SetRow(wd, 5, 4, "WIDGET01 CONTRACT", "0", "WIDGET01", "Each", "CONTRACT", "20", "4")
        MasterDataTests.ImportSheet("OK", "Yes")
        Dim wg = StockAndDeliveryAddressTests.TemplateSheet("SAGE200DISCGRP", "DgPosted,DgCRC,DgID,DgName,DgProductGroup,DgCustGroup,DiBreak1From,DiBreak1Disc")
        MasterDataTests.SetRow(wg, 5, 4, "GEN CONTRACT", "GEN", "CONTRACT", "30", "3")
        MasterDataTests.ImportSheet("OK", "Yes")

        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200DISCLINK", "DlPosted,DlCRC,DlID,DlGroup,DlStockDiscount,DlGroupDiscount,DlSummary")
        MasterDataTests.SetRow(ws, 5, 4, "SITE", "WIDGET01 CONTRACT", "")
        MasterDataTests.SetRow(ws, 6, 4, "SITE", "", "GEN CONTRACT")
        MasterDataTests.SetRow(ws, 7, 4, "NOSUCHGRP", "WIDGET01 CONTRACT", "")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal({"POSTED", "POSTED", "ERROR:Cannot find Customer Discount Group 'NOSUCHGRP'"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1), MasterDataTests.Cell(ws, 7, 1)})
        Assert.NotEqual("0", MasterDataTests.Cell(ws, 5, 3))

        CType(ws.Range("A5:H8"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("Overwrite All", "OK")
        Dim rows = Enumerable.Range(5, ExtractedRows(seen)).Select(Function(r) String.Join("|", Enumerable.Range(4, 4).Select(Function(k) MasterDataTests.Cell(ws, r, k)))).ToList()
        Assert.Contains("SITE|WIDGET01 CONTRACT||20=4%", rows)
        Assert.Contains("SITE||GEN CONTRACT|30=3%", rows)
        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("nothing has changed"))
    End Sub

    ''' <summary>Order value discounts: the import is refused as written (unless Ctrl is held), creating nothing; the extract writes the company's discounts with their value breaks.</summary>
    <Fact>
    Public Sub OrderValueImportIsRefusedAndTheExtractWritesTheDiscounts()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200ORDVAL", "OvPosted,OvCRC,OvID,OvName,OvDescription,DiBreak1From,DiBreak1Disc")
        MasterDataTests.SetRow(ws, 5, 4, "SMALL ORDERS", "Orders over 50", "50", "1")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(s) s.Contains("Sorry PostTrans does not allow the import of Order Value records"))
        Assert.DoesNotContain("SMALL ORDERS", New Sage.Accounting.PriceBook.OrderValueDiscounts().Select(Function(o) o.Name))

        Dim d As New Sage.Accounting.PriceBook.OrderValueDiscount With {.Name = "BIG ORDERS", .Description = "Orders over 500"}
        d.Update()
        Dim b As New Sage.Accounting.PriceBook.ValueDiscountBreak With {.ValueMoreThan = 500D, .DiscountPercentValue = 2.5D, .OrderValueDiscountDbKey = d.OrderValueDiscount}
        b.Update()

        CType(ws.Range("A5:H8"), Excel.Range).ClearContents()
        seen = MasterDataTests.Extract("Overite All", "OK")
        Dim count = ExtractedRows(seen)
        Assert.Contains("BIG ORDERS|Orders over 500|500|2.5", Enumerable.Range(5, count).Select(Function(r) String.Join("|", Enumerable.Range(4, 4).Select(Function(k) MasterDataTests.Cell(ws, r, k)))))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", MasterDataTests.Cell(ws, r, 2)))
    End Sub

    ''' <summary>Ticks every location listed in the open bins criteria dialog (the locations the bins are extracted for), as the user would before pressing its button.</summary>
    Private Shared Sub TickLocations(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms
            Dim list = TryCast(f.Controls.Find("InpLocationList", True).FirstOrDefault(), CheckedListBox)
            If list IsNot Nothing Then
                For i = 0 To list.Items.Count - 1
                    list.SetItemChecked(i, True)
                Next
            End If
        Next
    End Sub

    ''' <summary>Stock bin extract (Extract button, the locations ticked in its criteria dialog): each bin of the items in those locations written with its stock and checksum, so importing the unchanged sheet changes nothing.</summary>
    <Fact>
    Public Sub StockBinExtractWritesTheBinsOfTheTickedLocationsWithChecksumsThatReimportUnchanged()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Bins")
        CType(ws.Range("A5:L8"), Excel.Range).ClearContents()
        Dim seen As List(Of String)
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, AddressOf TickLocations
            t.Start()
            seen = MasterDataTests.Extract("Overwrite All", "OK")
        End Using
        Dim count = Enumerable.Range(5, 20).Count(Function(r) MasterDataTests.Cell(ws, r, 3) <> "")
        Assert.Contains("WIDGET01, Widget|HOME|Unspecified|" & BinQty("Unspecified"), Enumerable.Range(5, count).Select(Function(r) String.Join("|", Enumerable.Range(3, 4).Select(Function(k) MasterDataTests.Cell(ws, r, k)))))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", MasterDataTests.Cell(ws, r, 2)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records"))
    End Sub
    Private Const AssetTags = "AsPosted,AsCRC,AsNumber,AsDescription,AsInitialValue,AsAcquiredDate,AsDepreciationType,AsExpectedLife,AsBalNominal,AsPLNominal"

    Private Shared Function AssetSheet() As Excel.Worksheet
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200ASSET", AssetTags)
        CType(ws.Range("I5:J8"), Excel.Range).NumberFormat = "@"
        Return ws
    End Function

    Private Shared Function AssetValue(number As String) As Object
        Return New Sage.Accounting.FixedAssets.FixedAssetItems().Where(Function(a) CStr(a.AssetNumber) = number).Select(Function(a) CDec(a.InitialValue)).Cast(Of Object).SingleOrDefault()
    End Function

    ''' <summary>Fixed asset import: an asset created with its depreciation accounts, an unknown balance sheet account reported; on the next import a changed value updated, the put-right row created.</summary>
    <Fact>
    Public Sub AssetImportAddsUpdatesAndReportsAWrongRow()
        Dim ws = AssetSheet()
        MasterDataTests.SetRow(ws, 5, 3, "VAN01", "Delivery van", "12000", "2024-03-01", "1", "5", "0030", "7500")
        MasterDataTests.SetRow(ws, 6, 3, "PC01", "Computer", "900", "2024-03-01", "1", "3", "9999", "7500")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal({"POSTED", "ERROR:'9999' GL Code is invalid."}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1).Trim()})
        Assert.Equal(New Object() {12000D, Nothing}, {AssetValue("VAN01"), AssetValue("PC01")})

        MasterDataTests.SetRow(ws, 5, 5, "11500")
        MasterDataTests.SetRow(ws, 6, 9, "0030")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(s) s.Contains("Imported 1 new, 1 updated"))
        Assert.Equal(New Object() {11500D, 900D}, {AssetValue("VAN01"), AssetValue("PC01")})
    End Sub

    ''' <summary>Fixed asset extract (Extract button, "Overwrite All" in its criteria dialog): each asset written with its value, date, depreciation and accounts and its checksum, so importing the unchanged sheet changes nothing.</summary>
    <Fact>
    Public Sub AssetExtractWritesTheAssetsWithChecksumsThatReimportUnchanged()
        Dim ws = AssetSheet()
        MasterDataTests.SetRow(ws, 5, 3, "LATHE01", "Lathe", "8000", "2023-06-30", "1", "10", "0030", "7500")
        MasterDataTests.ImportSheet("OK", "Yes")
        CType(ws.Range("A5:J8"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("Overite All", "OK")
        Dim count = ExtractedRows(seen)
        Assert.Contains("LATHE01|Lathe|8000|30 Jun 2023|1|10|0030|7500", Enumerable.Range(5, count).Select(Function(r) String.Join("|", Enumerable.Range(3, 8).Select(Function(k) MasterDataTests.Cell(ws, r, k)))))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", MasterDataTests.Cell(ws, r, 2)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub
    ''' <summary>Presses "Post Transaction" in the confirmation the bins import shows for each item's stock take or movement (one window shown again for each item, so it is answered here on every showing).</summary>
    Private Shared Sub PostStockChange(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms
            If f.Modal AndAlso f.Name = "frmSummary" AndAlso f.Text.StartsWith("Post Stock Take") Then
                Dim b = CType(f.Controls.Find("Button1", True).First(), Button)
                If b.Enabled Then b.PerformClick()
                Return
            End If
        Next
    End Sub

    Private Shared Function ImportStockChange() As List(Of String)
        Using t As New Timer With {.Interval = 300}
            AddHandler t.Tick, AddressOf PostStockChange
            t.Start()
            Return MasterDataTests.ImportSheet("OK", "Yes")
        End Using
    End Function

    ''' <summary>Stock held in a bin of the seeded item WIDGET01.</summary>
    Private Shared Function BinQty(bin As String) As Decimal
        Return New Sage.Accounting.Stock.BinItems().Cast(Of Sage.Accounting.Stock.BinItem)().Where(Function(b) CStr(b.BinName) = bin AndAlso Sage.ObjectStore.Store.KeyOf(b.Fields("ItemDbKey").Value) = 53).Sum(Function(b) CDec(If(b.Fields("ConfirmedQtyInStock").Value, 0D)))
    End Function

    ''' <summary>Stock movement on the bins sheet (SbMovIn/SbMovOut): stock moved out of one bin into a new bin of the same location, once confirmed.</summary>
    <Fact>
    Public Sub StockBinMovementMovesStockIntoANewBin()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Bins")
        MasterDataTests.SetRow(ws, 1, 8, "SbMovIn", "SbMovOut")
        Dim before = BinQty("Unspecified")
        MasterDataTests.SetRow(ws, 5, 8, "", "5")
        MasterDataTests.SetRow(ws, 6, 3, "WIDGET01", "HOME", "SHELF1", "", "", "5", "")
        Dim seen = ImportStockChange()
        Assert.Equal({"UPDATED:Bin,OUT 5", "POSTED:Bin,IN 5"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 6, 1)})
        Assert.Equal({before - 5D, 5D}, {BinQty("Unspecified"), BinQty("SHELF1")})
    End Sub

    ''' <summary>Stock movement with an X in SbMovOut: the IN quantity is taken out of the X bin into the new bin.</summary>
    <Fact>
    Public Sub StockBinMovementTakesTheInQuantityOutOfTheXBin()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Bins")
        MasterDataTests.SetRow(ws, 1, 8, "SbMovIn", "SbMovOut")
        Dim before = BinQty("Unspecified")
        MasterDataTests.SetRow(ws, 5, 8, "", "X")
        MasterDataTests.SetRow(ws, 6, 3, "WIDGET01", "HOME", "SHELF2", "", "", "4", "")
        ImportStockChange()
        Assert.Equal({before - 4D, 4D}, {BinQty("Unspecified"), BinQty("SHELF2")})
    End Sub

    ''' <summary>Stock take on the bins sheet (SbNewInStk): the extracted bins given their counted stock, the difference written off (the company's one write-off category) once confirmed.</summary>
    <Fact>
    Public Sub StockTakeWritesOffTheCountedDifference()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Bins")
        MasterDataTests.SetRow(ws, 1, 8, "SbNewInStk")
        CType(ws.Range("A5:L8"), Excel.Range).ClearContents()
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, AddressOf TickLocations
            t.Start()
            MasterDataTests.Extract("Overwrite All", "OK")
        End Using
        Dim r = Enumerable.Range(5, 20).First(Function(x) MasterDataTests.Cell(ws, x, 3).StartsWith("WIDGET01") AndAlso MasterDataTests.Cell(ws, x, 5) = "Unspecified")
        Dim before = BinQty("Unspecified")
        MasterDataTests.SetRow(ws, r, 8, CStr(before - 10D))
        Dim seen = ImportStockChange()
        Assert.StartsWith("UPDATED", MasterDataTests.Cell(ws, r, 1))
        Assert.Equal(before - 10D, BinQty("Unspecified"))
    End Sub

    ''' <summary>Bin delete marker (an "X" in the SbDelete column, the template's delete column): a bin added by an earlier import deleted after the deletion warning.</summary>
    <Fact>
    Public Sub StockBinDeleteMarkerDeletesTheBin()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Bins")
        MasterDataTests.SetRow(ws, 1, 8, "SbDelete")
        CType(ws.Range("A5:L8"), Excel.Range).ClearContents()
        MasterDataTests.SetRow(ws, 5, 3, "WIDGET01", "HOME", "TEMP1")
        MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("POSTED:Bin", MasterDataTests.Cell(ws, 5, 1))
        Assert.Contains("TEMP1", New Sage.Accounting.Stock.BinItems().Cast(Of Sage.Accounting.Stock.BinItem)().Select(Function(b) CStr(b.BinName)))

        MasterDataTests.SetRow(ws, 5, 8, "X")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(m) m.Contains("1 deleted"))
        Assert.DoesNotContain("TEMP1", New Sage.Accounting.Stock.BinItems().Cast(Of Sage.Accounting.Stock.BinItem)().Select(Function(b) CStr(b.BinName)))
    End Sub

    ''' <summary>Customer contact roles (a role column named by its heading, the company's "Accounts" role): the new contact given the role marked on its row; a row of an unknown account is reported and makes no contact.</summary>
    <Fact>
    Public Sub ContactImportGivesTheMarkedRoleAndReportsAnUnknownAccount()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200CUSTCONT", "CcPosted,CcCRC,CcAccount,CcSalutation,CcFirstName,CcLastName,CcRole1")
        MasterDataTests.SetRow(ws, 3, 7, "Accounts")
        MasterDataTests.SetRow(ws, 5, 3, "ABC001", "Ms", "Eve", "Stone", "Y")
        MasterDataTests.SetRow(ws, 6, 3, "NOSUCH", "Mr", "Noel", "Body", "Y")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("UPDATED", MasterDataTests.Cell(ws, 5, 1))
        Assert.Contains(seen, Function(m) m.Contains("Cannot find contact parent account 'NOSUCH'"))
        Dim contacts = New Sage.Accounting.SalesLedger.CustomerContacts().Cast(Of Sage.Accounting.SalesLedger.CustomerContact)().ToList()
        Dim eve = contacts.Single(Function(c) c.FirstName = "Eve")
        Assert.Equal({1202L}, CType(eve.ContactRoles, IEnumerable).Cast(Of Object)().Select(Function(r) Sage.ObjectStore.Store.KeyOf(r.Fields("ContactRoleDbKey").Value)))
        Assert.DoesNotContain(contacts, Function(c) c.FirstName = "Noel")
    End Sub
End Class
