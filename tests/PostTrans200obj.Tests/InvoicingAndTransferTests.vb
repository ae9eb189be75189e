Imports Xunit
Imports EngineTests.TransactionTests

''' <summary>Further SAGE200TRANS document types and line types, and SAGE200TRANSADJ movements, imported behind the licence check.</summary>
Public Class InvoicingAndTransferTests

    ''' <summary>Opens the company as an import does (a run cancelled on its summary), so that records can be made before the runs.</summary>
    Private Shared Sub Connect()
        Import(Book("SAGE200TRANS", {"THTransactionType=SI"}, {"THAccCode", "TLDesc"}, {"ABC001", "connect"}), "Cancel", "OK")
    End Sub

    ''' <summary>The stock held in a warehouse's bin (all items).</summary>
    Private Shared Function Bin(ByVal warehouse As String, ByVal name As String) As Decimal
        Return Rows(Of Sage.Accounting.Stock.BinItem)().Cast(Of Sage.Accounting.Stock.BinItem)().Where(Function(b) b.Warehouse IsNot Nothing AndAlso b.Warehouse.Name = warehouse AndAlso CStr(b.BinName) = name).Sum(Function(b) b.ConfirmedQtyInStock)
    End Function

    Private Shared Function Sales() As List(Of Sage.Accounting.SalesLedger.Views.TransactionEnquiryView)
        Return Rows(Of Sage.Accounting.SalesLedger.Views.TransactionEnquiryView)().Cast(Of Sage.Accounting.SalesLedger.Views.TransactionEnquiryView)().ToList()
    End Function

    ''' <summary>Sets one of the sheet's A1 settings in a workbook file.</summary>
    Private Shared Sub Setting(ByVal file As String, ByVal id As Integer, ByVal value As String)
        Dim x = IO.File.ReadAllText(file)
        Dim a = x.IndexOf("&lt;settings&gt;") + 16, b = x.IndexOf("&lt;/settings&gt;")
        Dim parts = x.Substring(a, b - a).Split(","c)
        parts(id) = value
        IO.File.WriteAllText(file, x.Substring(0, a) & String.Join(",", parts) & x.Substring(b))
    End Sub

    ''' <summary>
    ''' Invoices that adjust stock (SIA, PIA) and invoicing-module invoices and credits (SIM, SCM) post to the ledger with
    ''' their tax and move the stock lines' quantity (SI too when the sheet routes it through the invoicing module); a second
    ''' transaction for an unknown account is refused with the code's message while the first posts.
    ''' </summary>
    <Theory>
    <InlineData("SIA", "ABC001", -2, False)>
    <InlineData("PIA", "SUP001", 2, False)>
    <InlineData("SIM", "ABC001", -2, False)>
    <InlineData("SCM", "ABC001", 2, False)>
    <InlineData("SI", "ABC001", -2, True)>
    Public Sub InvoicesThatMoveStockPost(ByVal type As String, ByVal account As String, ByVal moved As Integer, ByVal invoicingModule As Boolean)
        Connect()
        Dim before = Bin("HOME", "Unspecified")
        Dim file = Book("SAGE200TRANS", {"THTransactionType=" & type, "THTransDate=" & Today()}, {"THCustRef", "THAccCode", "TLStock", "TLDesc", "TLLoc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                            {"T1-" & type, account, "WIDGET01", "Widget", "HOME", "2", "9", "1", "4000"}, {"T1-" & type, account, "", "Carriage", "", "1", "15", "1", "4000"},
                            {"T2-" & type, "NOBODY", "WIDGET01", "Widget", "HOME", "1", "9", "1", "4000"})
        If invoicingModule Then Setting(file, 59, "T") ' SI through the invoicing module
        Dim r = Import(file, "Post Transaction", "Cancel", "OK")
        Assert.StartsWith("POSTED", Cell(r.Sheet, 30, 1))
        Assert.StartsWith("POSTED", Cell(r.Sheet, 31, 1))
        Assert.Equal("ERROR:INVALID Account", Cell(r.Sheet, 32, 1))
        Assert.Contains(r.Seen, Function(m) m.Contains("Cannot find account 'NOBODY'"))
        Assert.Equal(before + moved, Bin("HOME", "Unspecified"))
        Dim gross = If(type = "PIA", CDec(Rows(Of Sage.ObjectStore.PurchaseLedgerEntry)().Cast(Of Sage.ObjectStore.PurchaseLedgerEntry)().Last().DocumentGrossValue), CDec(Sales().Last().DocumentGrossValue))
        Assert.Equal(If(type = "SCM", -39.6D, 39.6D), gross)
    End Sub

    ''' <summary>
    ''' Sales receipts (SR) naming an invoice by reference in THSpareText1 post to the bank and allocate to it, one naming no outstanding
    ''' invoice is refused with the code's message; a payment on account (SPOA) posts unallocated.
    ''' </summary>
    <Fact>
    Public Sub ReceiptsAllocateAndPaymentsOnAccountPost()
        Import(Book("SAGE200TRANS", {"THTransactionType=SI", "THTransDate=" & Today(), "THCustRef=INV-A"}, {"THAccCode", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                    {"ABC001", "Fitting", "1", "100", "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Dim invoice = Sales().Last()
        Dim bank = Entries("1200").Count
        Dim status As New List(Of String)
        For Each t In {"SR|50|REF~INV-A", "SR|40|REF~INV-NONE", "SPOA|30|"}
            Dim p = t.Split("|"c)
            Dim file = Book("SAGE200TRANS", {"THTransactionType=" & p(0), "THTransDate=" & Today(), "THBankAcc=1200", "THPayAmt=" & p(1), "THPayRef=BACS-" & p(1), "THSpareText1=" & p(2)}, {"THAccCode", "TLDesc"}, {"ABC001", "Receipt"})
            IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("REF~", "REF="))
            Dim r = Import(file, "Post Transaction", "Cancel", "OK")
            status.Add(Cell(r.Sheet, 30, 1))
            If p(1) = "40" Then Assert.Contains(r.Seen, Function(m) m.Contains("Cannot match '40' is it outstanding?"))
        Next
        Assert.StartsWith("POSTED:SR", status(0))
        Assert.DoesNotContain("POSTED", status(1))
        Assert.StartsWith("POSTED:RC:", status(2))
        Assert.Equal(70D, CDec(invoice.DocumentOutstandingValue))
        Assert.Equal(New Decimal() {50D, 30D}, Entries("1200").Skip(bank).Select(Function(e) CDec(e.GoodsValueInBaseCurrency)).ToArray())
    End Sub

    ''' <summary>A payment on account to a bank account the company does not have is refused with the code's message and its row is not marked posted.</summary>
    <Fact>
    Public Sub PaymentOnAccountToAnUnknownBankIsRefused()
        Dim r = Import(Book("SAGE200TRANS", {"THTransactionType=SPOA", "THTransDate=" & Today(), "THBankAcc=1299", "THPayAmt=30", "THPayRef=BACS-X"}, {"THAccCode", "TLDesc"}, {"ABC001", "Receipt"}), "Post Transaction", "Cancel", "OK")
        Assert.Contains(r.Seen, Function(m) m.Contains("Bank Account code is invalid '1299'"))
        Assert.DoesNotContain("POSTED", Cell(r.Sheet, 30, 1))
    End Sub

    ''' <summary>An additional charge "CARR" on each side (the purchase list is keyed by name, its look-up by code).</summary>
    Private Shared Sub Charges()
        If Rows(Of Sage.Accounting.SOP.SOPAdditionalCharge)().Count > 0 Then Return
        Dim tax = New Sage.Accounting.TaxModule.TaxCodes().Cast(Of Sage.Accounting.TaxModule.TaxCode)().First(Function(t) t.Code = "1")
        Dim nom = New Sage.Accounting.NominalLedger.NominalCodes().Cast(Of Sage.Accounting.NominalLedger.NominalCode)().First(Function(n) n.Reference = "4010").NLNominalAccount
        Call New Sage.Accounting.SOP.SOPAdditionalCharge With {.Code = "CARR", .Name = "Carriage", .TaxCode = tax, .NominalCodeDbKey = nom}.Update()
        Dim p As New Sage.Accounting.POP.POPAdditionalCharge With {.Name = "CARR", .TaxCode = tax, .NominalCodeDbKey = nom}
        p.SetField("Code", "CARR")
        p.Update()
    End Sub

    ''' <summary>
    ''' Sales and purchase orders keep stock, priced free-text, comment and additional-charge lines (from a line and from the header)
    ''' as lines of their kind; an unknown charge type is refused with the code's message.
    ''' </summary>
    <Theory>
    <InlineData("SO", "ABC001", "SOPStandardItemLine SOPFreeTextLine SOPCommentLine SOPAdditionalChargeLine SOPAdditionalChargeLine")>
    <InlineData("PO", "SUP001", "POPStandardItemLine POPFreeTextLine POPCommentLine POPAdditionalChargeLine POPAdditionalChargeLine")>
    Public Sub DocumentLinesKeepTheirKind(ByVal type As String, ByVal account As String, ByVal kinds As String)
        Connect()
        Charges()
        Dim sheet = Function(charge As String) Book("SAGE200TRANS", {"THTransactionType=" & type, "THTransDate=" & Today(), "THAddChType1=CARR", "THAddChNet1=7"},
                                                    {"THAccCode", "TLStock", "TLDesc", "TLLoc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode", "TLLineType", "TLAddChType"},
                                                    {account, "WIDGET01", "Widget", "HOME", "2", "9", "1", "4000", "", ""}, {account, "", "Fitting", "", "1", "20", "1", "4010", "FS", ""},
                                                    {account, "", "Deliver to rear door", "", "", "", "", "", "", ""}, {account, "", "Carriage", "", "1", "12", "", "", "", charge})
        Dim r = Import(sheet("CARR"), "Post Transaction", "Cancel", "OK")
        Dim doc As Object = If(type = "SO", Rows(Of Sage.Accounting.SOP.SOPOrder)(), Rows(Of Sage.Accounting.POP.POPOrder)()).Last()
        Assert.Equal("POSTED:" & type & CStr(doc.DocumentNo) & "_3", Cell(r.Sheet, 32, 1))
        Assert.Equal(kinds, String.Join(" ", CType(doc.Lines, IEnumerable).Cast(Of Object)().Select(Function(l) l.GetType().Name)))
        Assert.Equal(57D, CDec(doc.TotalNetValue))
        r = Import(sheet("NOPE"), "Post Transaction", "Cancel", "OK")
        Assert.Contains(r.Seen, Function(m) m.Contains("Additional Charge is invalid (Records must have a CODE+NAME).  Valid codes are:CARR in cell K33"))
        Assert.DoesNotContain("POSTED", Cell(r.Sheet, 30, 1))
    End Sub
    ''' <summary>
    ''' Movements with a contra location transfer stock between warehouses and bins; with the sheet's switches on, the holding in a
    ''' new warehouse and a new bin are created as the stock arrives; a transfer from a bin the item does not have, or into the bin it leaves, is refused.
    ''' </summary>
    <Fact>
    Public Sub TransfersBetweenWarehousesAndBins()
        Connect()
        Dim yard As New Sage.Accounting.Stock.Warehouses
        If yard("YARD") Is Nothing Then Call New Sage.Accounting.Stock.Warehouse With {.Name = "YARD", .Description = "Yard"}.Update()
        Dim home = Bin("HOME", "Unspecified"), yardBefore = Bin("YARD", "Unspecified"), b2 = Bin("HOME", "B2")
        Dim status As New List(Of String)
        For Each t In {"AI|YARD|Unspecified|HOME|Unspecified|4", "AI|HOME|B2|HOME|Unspecified|3", "AO|HOME|B2|YARD|Unspecified|1", "AO|HOME|B7|YARD|Unspecified|1", "AO|HOME|B2|HOME|B2|1"}
            Dim p = t.Split("|"c)
            Dim file = Book("SAGE200TRANSADJ", {"THAdjType=" & p(0), "THTranRef=MOVE"}, {"TLStock", "TLDesc", "TLLoc", "TLBin", "TLContraLoc", "TLContraBin", "TLQty"}, {"WIDGET01", "Widget", p(1), p(2), p(3), p(4), p(5)})
            Setting(file, 61, "T") ' create bins if need be
            Setting(file, 71, "T") ' create the item's warehouse holding if need be
            Dim r = Import(file, "Post Transaction", "Cancel", "OK", "Proceed")
            status.Add(Cell(r.Sheet, 30, 1))
            If p(2) = "B7" Then Assert.Contains(r.Seen, Function(m) m.Contains("Invalid item Location 'HOME' and Bin 'B7'"))
        Next
        Assert.StartsWith("POSTED", status(0))
        Assert.StartsWith("POSTED", status(1))
        Assert.StartsWith("POSTED", status(2))
        Assert.DoesNotContain("POSTED", status(3))
        Assert.Equal("ERROR:Sage200:The bins are the same.", status(4))
        Assert.Equal(home - 7, Bin("HOME", "Unspecified"))
        Assert.Equal(b2 + 2, Bin("HOME", "B2"))
        Assert.Equal(yardBefore + 5, Bin("YARD", "Unspecified"))
    End Sub
    ''' <summary>A traceable stock item (batch 3, serial 4) held in HOME, made once.</summary>
    Private Shared Function Traceable(ByVal code As String, ByVal kind As Integer) As Sage.Accounting.Stock.StockItem
        Dim items As New Sage.Accounting.Stock.StockItems
        Dim s = items.Cast(Of Sage.Accounting.Stock.StockItem)().FirstOrDefault(Function(i) i.Code = code)
        If s IsNot Nothing Then Return s
        Dim widget = items.Cast(Of Sage.Accounting.Stock.StockItem)().First(Function(i) i.Code = "WIDGET01")
        s = New Sage.Accounting.Stock.StockItem With {.Code = code, .Name = code}
        For Each f In {"ProductGroup", "TaxCode"}
            s.SetField(f, widget.GetField(f))
        Next
        s.SetField("TraceableType", kind)
        s.Update()
        Dim warehouses As New Sage.Accounting.Stock.Warehouses
        Dim holding = s.Warehouses.AddNew()
        holding.Item = s
        holding.Warehouse = warehouses("HOME")
        holding.Update()
        Return s
    End Function

    ''' <summary>
    ''' Batch and serial items come in with their numbers and go out by them, the bin and the numbers' free stock following;
    ''' a movement out naming a number the item does not have is refused with the code's message.
    ''' </summary>
    <Theory>
    <InlineData("BATCH01", 3, "B100", 10, "B100", 4, "B999", "ERROR:Cannot find Batch No B999")>
    <InlineData("SERIAL01", 4, "S1,S2,S3", 3, "S2", 1, "S9", "ERROR:Cannot find Serial no:S9")>
    Public Sub TraceableItemsMoveByTheirNumbers(ByVal code As String, ByVal kind As Integer, ByVal numbersIn As String, ByVal qtyIn As Integer, ByVal numberOut As String, ByVal qtyOut As Integer, ByVal unknown As String, ByVal refused As String)
        Connect()
        Dim item = Traceable(code, kind)
        Dim status As New List(Of String)
        For Each t In {"AI|" & numbersIn & "|" & qtyIn, "AO|" & numberOut & "|" & qtyOut, "AO|" & unknown & "|1"}
            Dim p = t.Split("|"c)
            Dim r = Import(Book("SAGE200TRANSADJ", {"THAdjType=" & p(0), "THTranRef=TRACE"}, {"TLStock", "TLDesc", "TLLoc", "TLQty", "TLCost", "TLBatSerial"}, {code, code, "HOME", p(2), "2", p(1)}), "Post Transaction", "Cancel", "OK")
            status.Add(Cell(r.Sheet, 30, 1))
        Next
        Assert.Equal({"POSTED:TRACE", "POSTED:TRACE", refused}, status.ToArray())
        Dim numbers = Rows(Of Sage.Accounting.Stock.TraceableItem)().Cast(Of Sage.Accounting.Stock.TraceableItem)().Where(Function(n) Sage.ObjectStore.Store.KeyOf(n.StockItem) = Sage.ObjectStore.Store.KeyOf(item)).ToList()
        Assert.Equal(numbersIn.Split(","c), numbers.Select(Function(n) CStr(n.IdentificationNo)).ToArray())
        Assert.Equal(CDec(qtyIn - qtyOut), numbers.Sum(Function(n) CDec(n.FreeStockAvailable)))
        Assert.Equal(CDec(qtyIn - qtyOut), item.Warehouses.Cast(Of Sage.Accounting.Stock.PersistentWarehouseItem)().Sum(Function(w) w.ConfirmedQtyInStock))
    End Sub
    ''' <summary>
    ''' An invoice to a customer trading in euros keeps its euro values on the account and posts the nominal ledger in base
    ''' currency at the company's rate (1.15 euros to the pound).
    ''' </summary>
    <Fact>
    Public Sub ForeignCurrencyInvoicePostsAtTheRate()
        Connect()
        Dim customers As New Sage.Accounting.SalesLedger.Customers
        If customers.Cast(Of Sage.Accounting.SalesLedger.Customer)().All(Function(c) c.Reference <> "EUR001") Then
            Dim abc = customers.Cast(Of Sage.Accounting.SalesLedger.Customer)().First(Function(c) c.Reference = "ABC001")
            Dim euro As New Sage.Accounting.SalesLedger.Customer With {.Reference = "EUR001", .Name = "Quai Menuiserie SARL"}
            For Each f In {"CountryCode", "DefaultTaxCode", "CreditLimit"}
                euro.SetField(f, abc.GetField(f))
            Next
            euro.SetField("SYSCurrencyID", 3L) ' the euro
            euro.Update()
        End If
        Dim before = Entries("4010").Count
        Dim r = Import(Book("SAGE200TRANS", {"THTransactionType=SI", "THTransDate=" & Today(), "THCustRef=EU-1"}, {"THAccCode", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                            {"EUR001", "Fitting", "1", "115", "1", "4010"}), "Post Transaction", "Cancel", "OK")
        Assert.Equal("POSTED:SIEU-1_1", Cell(r.Sheet, 30, 1))
        Dim invoice = Sales().Last()
        Assert.Equal(138D, CDec(invoice.DocumentGrossValue))
        Assert.Equal(1.15D, CDec(invoice.DocumentToBaseCurrencyRate))
        Assert.Equal(-100D, CDec(Entries("4010").Skip(before).Single().GoodsValueInBaseCurrency))
    End Sub
    ''' <summary>Set not to post over the credit limit (A1 setting 1), an invoice beyond the customer's own limit of 100 is refused.</summary>
    <Fact>
    Public Sub InvoiceOverTheCustomersCreditLimitIsRefused()
        Connect()
        Dim abc = (New Sage.Accounting.SalesLedger.Customers).Cast(Of Sage.Accounting.SalesLedger.Customer)().First(Function(c) c.Reference = "ABC001")
        Dim small As New Sage.Accounting.SalesLedger.Customer With {.Reference = "LOW001", .Name = "Small Works Ltd"}
        For Each f In {"CountryCode", "DefaultTaxCode", "SYSCurrencyID"}
            small.SetField(f, abc.GetField(f))
        Next
        small.SetField("CreditLimit", 100D)
        small.Update()
        Dim file = Book("SAGE200TRANS", {"THTransactionType=SI", "THTransDate=" & Today(), "THCustRef=CL-1"}, {"THAccCode", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                        {"LOW001", "Fitting", "1", "150", "1", "4010"})
        Setting(file, 1, "T")
        Dim r = Import(file, "Post Transaction", "Cancel", "OK")
        Assert.Contains(r.Seen, Function(s) s.Contains("Over Credit Limt.  Available:100.00"))
        Assert.DoesNotContain("POSTED", Cell(r.Sheet, 30, 1))
    End Sub
    ''' <summary>
    ''' A project issue (PI) takes stock out of its bin against a project's cost item and records the movement on it; an issue to a
    ''' cost item the project does not have is refused on its row.
    ''' </summary>
    <Fact>
    Public Sub IssueToProject()
        Connect()
        If Rows(Of Sage.Accounting.ProjectCosting.PCProject)().Count = 0 Then
            Dim config = Sage.Accounting.TimesheetAndExpenses.TimesheetsConfigFactory.Factory.Fetch()
            config.AllowTimesheetUserEntry = True
            config.Update()
            Dim project As New Sage.Accounting.ProjectCosting.PCProject With {.Code = "P100", .Title = "Harbour shopfit"}
            project.Update()
            Dim materials As New Sage.Accounting.ProjectCosting.PCProjectCostItem With {.Code = "MAT", .Title = "Materials", .PCProjectItemParentID = project.PrimaryKey.GetDbKey()}
            materials.SetField("Description", "Materials")
            materials.Update()
            Dim widget = New Sage.Accounting.Stock.StockItems().Cast(Of Sage.Accounting.Stock.StockItem)().First(Function(i) i.Code = "WIDGET01")
            For Each usage In {"0|1100", "3|5000"}
                Dim u = usage.Split("|"c)
                Dim n As New Sage.Accounting.Stock.StockItemNominalCode With {.NominalUsageType = CInt(u(0))}
                n.SetField("StockItem", widget)
                n.NominalCode = New Sage.Accounting.NominalLedger.NominalCodes().Cast(Of Sage.Accounting.NominalLedger.NominalCode)().First(Function(x) x.Reference = u(1))
                n.Update()
            Next
        End If
        Dim before = Bin("HOME", "Unspecified")
        Dim status As New List(Of String)
        For Each item In {"MAT", "LAB"}
            Dim r = Import(Book("SAGE200TRANSADJ", {"THAdjType=PI", "THTranRef=JOB-" & item}, {"TLStock", "TLDesc", "TLLoc", "TLQty", "TLProject", "TLProjectItem"}, {"WIDGET01", "Widget", "HOME", "6", "P100", item}), "Post Transaction", "Cancel", "OK")
            status.Add(Cell(r.Sheet, 30, 1))
        Next
        Assert.StartsWith("POSTED", status(0))
        Assert.StartsWith("ERROR:ProjectItem is invalid.  Valid codes are:P100/MAT", status(1))
        Assert.Equal(before - 6, Bin("HOME", "Unspecified"))
        Dim movement = Rows(Of Sage.Accounting.ProjectCosting.PCProjectStockMovement)().Last()
        Assert.Equal("MAT", CStr(Sage.ObjectStore.Posting.Member(movement.GetField("CostItem"), "Code")))
        Assert.Equal(6D, CDec(movement.GetField("Quantity")))
    End Sub
End Class
