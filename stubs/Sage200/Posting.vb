' Stand-in for the Sage 200 SDK: postings (ledger, nominal and stock entries) kept in the company so later reads find them.
Option Strict Off
Imports System.Globalization
Imports Sage.ObjectStore

Namespace Sage.ObjectStore

    ''' <summary>What every posting shares: URNs, the nominal and sales ledger entries it leaves, stock holdings it moves.</summary>
    Public Module Posting

        Public Function NextUrn() As Long
            Return CLng(Store.Current.NextNumber("URN"))
        End Function

        ''' <summary>A member of any object by name (field bag, declared member or late-bound), Nothing when it has none.</summary>
        Public Function Member(o As Object, name As String) As Object
            If o Is Nothing Then Return Nothing
            If TypeOf o Is PersistentObject Then Return CType(o, PersistentObject).GetField(name)
            If TypeOf o Is DetailObject Then
                Dim v As Object = Nothing
                CType(o, DetailObject).Bag.TryGetValue(name, v)
                Return v
            End If
            Try
                Return Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(o, Nothing, name, New Object() {}, Nothing, Nothing, Nothing)
            Catch ex As MissingMemberException
                Return Nothing
            End Try
        End Function

        ''' <summary>The code a user knows a value by: the text itself, or the code/reference/name of a record.</summary>
        Public Function CodeText(v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is String Then Return CStr(v)
            If TypeOf v Is PersistentObject Then
                Dim f = Store.CodeFieldOf(v.GetType())
                Return CStr(If(CType(v, PersistentObject).GetField(If(f, "Name")), ""))
            End If
            For Each n In {"Code", "Reference", "Name"}
                Dim x = Member(v, n)
                If x IsNot Nothing Then Return CStr(x)
            Next
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Public Function Num(v As Object) As Decimal
            If v Is Nothing OrElse TypeOf v Is DetailObject Then Return 0D
            Dim d As Decimal
            If TypeOf v Is String Then Return If(Decimal.TryParse(CStr(v), NumberStyles.Any, CultureInfo.InvariantCulture, d), d, 0D)
            Return Convert.ToDecimal(v, CultureInfo.InvariantCulture)
        End Function

        Public Function DateOf(v As Object) As Date
            If TypeOf v Is Date Then Return CDate(v)
            Dim d As Date
            If v IsNot Nothing AndAlso Date.TryParse(CStr(v), d) Then Return d
            Return Date.Today
        End Function

        ''' <summary>The nominal account a specification (or nominal code, or "code/cc/dept" text) names; an unknown one is refused.</summary>
        Public Function Nominal(spec As Object) As Sage.Accounting.NominalLedger.NominalCode
            If TypeOf spec Is Sage.Accounting.NominalLedger.NominalCode Then Return CType(spec, Sage.Accounting.NominalLedger.NominalCode)
            Dim ref As String, cc As String = "", dep As String = ""
            If TypeOf spec Is String Then
                Dim p = CStr(spec).Split("/"c)
                ref = p(0)
                If p.Length > 1 Then cc = p(1)
                If p.Length > 2 Then dep = p(2)
            Else
                ref = CStr(If(Member(spec, "Reference"), ""))
                cc = CodeText(Member(spec, "CostCentre"))
                dep = CodeText(Member(spec, "Department"))
            End If
            For Each n As Sage.Accounting.NominalLedger.NominalCode In Store.Current.Rows(GetType(Sage.Accounting.NominalLedger.NominalCode))
                If String.Equals(n.Reference, ref, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(CodeText(n.CostCentre), cc, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(CodeText(n.Department), dep, StringComparison.OrdinalIgnoreCase) Then Return n
            Next
            Throw New Sage.Accounting.Exceptions.SageAccountingException("The nominal account '" & ref & If(cc & dep <> "", "/" & cc & "/" & dep, "") & "' does not exist.")
        End Function

        ''' <summary>One line of the nominal ledger (debit positive, credit negative).</summary>
        Public Function NominalEntry(spec As Object, value As Decimal, narrative As String, urn As Long, entryDate As Object, source As String) As Sage.Accounting.NominalLedger.NominalAccountEntryView
            Dim n = Nominal(spec)
            Dim e As New Sage.Accounting.NominalLedger.NominalAccountEntryView With {
                .AccountNumber = n.Reference, .AccountCostCentre = CodeText(n.CostCentre), .AccountDepartment = CodeText(n.Department),
                .AccountName = n.Name, .GoodsValueInBaseCurrency = value, .Narrative = If(narrative, "")}
            e.Bag("URN") = urn
            e.Bag("TransactionDate") = DateOf(entryDate)
            e.Bag("Source") = source
            e.Bag("NominalCodeID") = n.Id
            Store.Current.Save(e)
            Return e
        End Function

        ''' <summary>Posts journal lines (spec, signed value, narrative) that must balance to zero; the whole journal is refused otherwise.</summary>
        Public Sub NominalJournal(lines As IEnumerable(Of Object()), urn As Long, entryDate As Object, source As String)
            Dim total As Decimal = 0
            For Each l In lines
                Nominal(l(0))
                total += CDec(l(1))
            Next
            If total <> 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The journal does not balance: debits and credits differ by " & total.ToString("0.00", CultureInfo.InvariantCulture) & ".")
            For Each l In lines
                NominalEntry(l(0), CDec(l(1)), CStr(l(2)), urn, entryDate, source)
            Next
        End Sub

        ''' <summary>The control account of a kind (ControlNominalCodeTypeEnum value) as the company holds it.</summary>
        Public Function ControlNominal(kind As Integer) As Object
            Dim c = Store.Current.Rows(GetType(Sage.Accounting.NominalLedger.ControlNominalCode)).FirstOrDefault(Function(x) CInt(If(x.GetField("Type"), -1)) = kind)
            Return If(c Is Nothing, Nothing, Member(c, "NominalSpecification"))
        End Function

        ''' <summary>
        ''' A sales ledger transaction: the enquiry row (outstanding value, settlement), the posted entry with its nominal drill-down,
        ''' and the nominal lines (control account against the given analysis). Values are signed: invoices positive, receipts and credits negative.
        ''' </summary>
        Public Function SalesEntry(customer As Object, entryType As Integer, instrumentNo As String, secondRef As String, entryDate As Object, dueDate As Object,
                                   net As Decimal, tax As Decimal, rate As Decimal, urn As Long, analysis As IEnumerable(Of Object())) As Sage.Accounting.SalesLedger.Views.TransactionEnquiryView
            Dim cust = TryCast(customer, PersistentObject)
            If cust Is Nothing OrElse cust.IsNew Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A customer account is required.")
            Dim lines As New List(Of Object())
            If analysis IsNot Nothing Then lines.AddRange(analysis)
            If lines.Count > 0 Then
                Dim ctl = ControlNominal(Sage.Accounting.ControlNominalCodeTypeEnum.DebtorsControl)
                ' the debtors control takes the gross; the analysis lines carry the opposite sign
                If ctl IsNot Nothing Then lines.Add(New Object() {ctl, -lines.Sum(Function(l) CDec(l(1))), "Sales ledger"})
                NominalJournal(lines, urn, entryDate, "SL")
            End If
            Dim v As New Sage.Accounting.SalesLedger.Views.TransactionEnquiryView With {
                .EntryType = entryType, .CustomerID = New Sage.Common.Data.DbKey(cust.Id), .InstrumentNo = If(instrumentNo, ""), .SecondReferenceNo = If(secondRef, ""),
                .InstrumentDate = DateOf(entryDate), .DueDate = If(dueDate Is Nothing, DateOf(entryDate), DateOf(dueDate)), .DocumentGrossValue = net + tax,
                .DocumentOutstandingValue = net + tax, .DocumentToBaseCurrencyRate = If(rate = 0, 1D, rate), .URN = urn, .DocumentStatus = 0}
            v.Bag("Reference") = cust.GetField("Reference")
            v.Bag("DocumentNetValue") = net
            v.Bag("DocumentTaxValue") = tax
            v.Bag("PostedDate") = Date.Now
            If net + tax = 0 Then v.Bag("FullSettlementDate") = DateOf(entryDate)
            Store.Current.Save(v)
            v.SLPostedCustomerTranDbKey = New Sage.Common.Data.DbKey(v.Id)
            Store.Current.Save(v)
            Dim p As New Sage.Accounting.SalesLedger.PostedSalesAccountEntry
            p.Bag("URN") = urn
            p.Bag("CustomerID") = cust.Id
            p.Bag("SLPostedCustomerTranID") = v.Id
            Store.Current.Save(p)
            Return v
        End Function

        ''' <summary>Moves stock into (positive) or out of (negative) a bin and its warehouse holding; below zero is refused unless the caller allowed it.</summary>
        Public Sub MoveStock(bin As Sage.Accounting.Stock.BinItem, qty As Decimal, cost As Decimal, warningsOwner As Object)
            If bin Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A warehouse and bin are required.")
            Dim newQty = bin.ConfirmedQtyInStock + qty
            If qty < 0 AndAlso newQty < 0 AndAlso Not Sage.Accounting.Application.AllowableWarnings.IsAllowed(warningsOwner, GetType(Sage.Accounting.Exceptions.StockLevelBelowZeroException)) Then
                Throw New Sage.Accounting.Exceptions.StockLevelBelowZeroException("The stock level in bin '" & CStr(bin.BinName) & "' would fall below zero.")
            End If
            bin.ConfirmedQtyInStock = newQty
            If qty > 0 AndAlso cost <> 0 Then bin.LastCostPrice = cost
            Store.Current.Save(bin)
            Dim wi = bin.WarehouseItem
            If wi IsNot Nothing Then
                wi.ConfirmedQtyInStock = wi.Bins.Cast(Of Sage.Accounting.Stock.BinItem)().Sum(Function(b) b.ConfirmedQtyInStock)
                Store.Current.Save(wi)
            End If
        End Sub

        ''' <summary>The bin a movement names: its location when given, else the first bin of its warehouse item.</summary>
        Public Function BinOf(location As Object, warehouseItem As Object) As Sage.Accounting.Stock.BinItem
            If TypeOf location Is Sage.Accounting.Stock.BinItem Then Return CType(location, Sage.Accounting.Stock.BinItem)
            Dim wi = TryCast(warehouseItem, Sage.Accounting.Stock.PersistentWarehouseItem)
            If wi Is Nothing Then Return Nothing
            Return wi.Bins.Cast(Of Sage.Accounting.Stock.BinItem)().FirstOrDefault()
        End Function

        ''' <summary>Copies the values a list item (order item, quote item …) shows from the document it stands for.</summary>
        Public Function ItemFor(itemType As Type, doc As PersistentObject) As PersistentObject
            Dim it = CType(Activator.CreateInstance(itemType), PersistentObject)
            it.Id = doc.Id
            For Each p In Store.Props(itemType)
                If Not p.CanWrite Then Continue For
                If p.PropertyType.IsInstanceOfType(doc) AndAlso (p.PropertyType IsNot GetType(Object) OrElse p.Name = "Order" OrElse p.Name = "Quote" OrElse p.Name = "Proforma" OrElse p.Name = "InvoiceCredit") Then
                    p.SetValue(it, doc, Nothing)
                    Continue For
                End If
                Dim v = doc.GetField(p.Name)
                If v IsNot Nothing Then it.SetField(p.Name, v)
            Next
            Dim cust = Member(doc, "Customer")
            If TypeOf cust Is PersistentObject Then
                it.Bag("CustomerID") = CType(cust, PersistentObject).Id
                If String.IsNullOrEmpty(CStr(If(it.GetField("AccountReference"), ""))) Then it.SetField("AccountReference", Member(cust, "Reference"))
                If String.IsNullOrEmpty(CStr(If(it.GetField("AccountName"), ""))) Then it.SetField("AccountName", Member(cust, "Name"))
            End If
            If it.GetField("DocumentValue") Is Nothing Then it.SetField("DocumentValue", Member(doc, "TotalGrossValue"))
            Return it
        End Function

        ''' <summary>Fills a manage-documents coordinator's item list from the stored documents that match its criteria.</summary>
        Public Function Populate(coord As PersistentObject, docType As Type, itemType As Type) As List(Of Object)
            Dim l As New List(Of Object)
            Dim cust = TryCast(If(coord.GetField("SingleCustomer"), coord.GetField("SingleSupplier")), PersistentObject)
            Dim fromNo = CStr(If(FirstField(coord, "DocumentNoFrom", "OrderReturnNoFrom", "QuotationNoFrom", "ProformaNoFrom"), "")), toNo = CStr(If(FirstField(coord, "DocumentNoTo", "QuotationNoTo", "ProformaNoTo"), ""))
            Dim singleNo = CStr(If(coord.GetField("SingleDocumentNo"), If(coord.GetField("SingleOrderNumber"), "")))
            For Each d In Store.Current.Rows(docType)
                If cust IsNot Nothing AndAlso Store.KeyOf(If(Member(d, "Customer"), Member(d, "Supplier"))) <> cust.Id Then Continue For
                Dim no = CStr(If(d.GetField("DocumentNo"), ""))
                If singleNo <> "" AndAlso Store.CompareValues(no, singleNo) <> 0 Then Continue For
                If fromNo <> "" AndAlso Store.CompareValues(no, fromNo) < 0 Then Continue For
                If toNo <> "" AndAlso Store.CompareValues(no, toNo) > 0 Then Continue For
                Dim dt = d.GetField("DocumentDate")
                If dt IsNot Nothing AndAlso coord.GetField("DocumentDateFrom") IsNot Nothing AndAlso Store.CompareValues(dt, coord.GetField("DocumentDateFrom")) < 0 Then Continue For
                If dt IsNot Nothing AndAlso coord.GetField("DocumentDateTo") IsNot Nothing AndAlso Store.CompareValues(dt, coord.GetField("DocumentDateTo")) > 0 Then Continue For
                l.Add(If(itemType Is docType, d, ItemFor(itemType, d)))
            Next
            Return l
        End Function
    End Module

    ''' <summary>A view of an account record (CustomerAccount, TradingAccount, SupplierAccount): its members are the record's own columns, plus what is derived from postings.</summary>
    Public Class AccountFacet
        Inherits System.Dynamic.DynamicObject
        Private ReadOnly owner As PersistentObject
        Public Sub New(owner As PersistentObject)
            Me.owner = owner
        End Sub
        Public Overrides Function TryGetMember(binder As System.Dynamic.GetMemberBinder, ByRef result As Object) As Boolean
            Select Case binder.Name.ToLowerInvariant()
                Case "currency"
                    Dim id = Store.KeyOf(owner.GetField("SYSCurrencyID"))
                    result = If(CType(Store.Current.Rows(GetType(Sage.Accounting.SystemManager.FinancialCurrency)).FirstOrDefault(Function(c) c.Id = id), Object), Sage.Accounting.SystemManager.FinancialCurrencyFactory.Factory.GetBaseCurrency())
                Case "postedentries"
                    Dim p As New Sage.Accounting.SalesLedger.PostedSalesAccountEntries
                    p.Query.Filters.Add(New Filter("CustomerID", owner.Id))
                    result = p
                Case "balance", "accountbalance"
                    result = Posting.OpenEntries(owner).Sum(Function(e) e.Value)
                Case "agedbalances"
                    result = Posting.AgedBalances(owner)
                Case Else
                    result = owner.GetField(binder.Name)
            End Select
            Return True
        End Function
        Public Overrides Function TrySetMember(binder As System.Dynamic.SetMemberBinder, value As Object) As Boolean
            If String.Equals(binder.Name, "Currency", StringComparison.OrdinalIgnoreCase) Then
                owner.SetField("SYSCurrencyID", Store.KeyOf(value))
            Else
                owner.SetField(binder.Name, value)
            End If
            Return True
        End Function
    End Class

End Namespace

Namespace Sage.Accounting.NominalLedger

    Public Class NominalJournalInstrumentItems
        Inherits PersistentObjectCollection(Of NominalJournalInstrumentItem)
        Public Sub New()
            IsChildList = True
        End Sub
    End Class

    Public Class PendingNominalBatchEntryItems
        Inherits PersistentObjectCollection(Of PendingNominalBatchEntryItem)
        Public Sub New()
            IsChildList = True
        End Sub
    End Class

    Public Class NominalSettlementJournalInstrumentItems
        Inherits PersistentObjectCollection(Of NominalSettlementJournalInstrumentItem)
        Public Sub New()
            IsChildList = True
        End Sub
    End Class

    Public Class NominalAccountEntryViews
        Inherits PersistentObjectCollection(Of NominalAccountEntryView)
    End Class

    ''' <summary>A manual journal: its items must name known nominal accounts and balance; Update posts them under one URN.</summary>
    Partial Public Class NominalManualJournalInstrument
        Public ReadOnly Property Items As New NominalJournalInstrumentItems
        Public Function CreateNewInstrumentItem() As NominalJournalInstrumentItem
            Return Items.AddNew()
        End Function
        Private Function Lines() As List(Of Object())
            Return Items.Select(Function(i) New Object() {i.NominalSpecification, Posting.Num(i.DebitAmount) - Posting.Num(i.CreditAmount), If(i.Narrative = "", InstrumentItemNarrative, i.Narrative)}).ToList()
        End Function
        Public Overrides Sub Validate()
            If Items.Count = 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The journal has no lines.")
            Dim total = Lines().Sum(Function(l) CDec(l(1)))
            For Each l In Lines()
                Posting.Nominal(l(0))
            Next
            If total <> 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The journal does not balance: debits and credits differ by " & total.ToString("0.00", CultureInfo.InvariantCulture) & ".")
        End Sub
        Public Overrides Sub Update(ParamArray args() As Object)
            Validate()
            Dim urn = Posting.NextUrn()
            Posting.NominalJournal(Lines(), urn, InstrumentDate, "NL")
            PostingReference.URN = urn
            Store.Current.Save(Me)
        End Sub
    End Class

    ''' <summary>A batch of nominal entries: Post checks and posts them under one batch reference.</summary>
    Partial Public Class PendingNominalBatchEntry
        Public ReadOnly Property PendingNominalBatchItems As New PendingNominalBatchEntryItems
        Public Overrides Sub Post(ParamArray args() As Object)
            If PendingNominalBatchItems.Count = 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The batch has no lines.")
            Dim lines = PendingNominalBatchItems.Select(Function(i) New Object() {i.NominalSpecification, Posting.Num(i.DebitAmount) - Posting.Num(i.CreditAmount), i.Narrative}).ToList()
            Dim urn = Posting.NextUrn()
            Posting.NominalJournal(lines, urn, BatchDate, "NL")
            BatchReferenceNo = Store.Current.NextNumber("PendingNominalBatchEntry")
            Store.Current.Save(Me)
        End Sub
    End Class

    Partial Public Class NominalCode
        ''' <summary>The account's nominal specification (its reference, cost centre and department).</summary>
        Public ReadOnly Property NominalSpecification As Sage.Accounting.Common.NominalSpecification
            Get
                Return New Sage.Accounting.Common.NominalSpecification With {.Reference = Reference, .CostCentre = Posting.CodeText(CostCentre), .Department = Posting.CodeText(Department)}
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.Common
    Partial Public Class NominalSpecificationFactory
        ''' <summary>A specification for (reference, cost centre, department).</summary>
        Public Overrides Function CreateNew(ParamArray args() As Object) As NominalSpecification
            Dim s As New NominalSpecification
            If args.Length > 0 Then s.Reference = CStr(args(0))
            If args.Length > 1 Then s.CostCentre = CStr(args(1))
            If args.Length > 2 Then s.Department = CStr(args(2))
            Return s
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.CashBook

    ''' <summary>What the four cash book journals share: the bank side against the settlement items, posted under one URN.</summary>
    Public Module CashBookPosting
        Public Sub PostBankJournal(instr As PersistentObject, receipt As Boolean, withTax As Boolean)
            Dim bank = TryCast(Posting.Member(instr, "Bank"), PersistentObject)
            If bank Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A bank account is required.")
            Dim items = CType(Posting.Member(instr, "NominalSettlementJournalInstrumentItems"), Sage.Accounting.NominalLedger.NominalSettlementJournalInstrumentItems)
            Dim sign = If(receipt, -1D, 1D)
            Dim lines As New List(Of Object())
            For Each i In items
                Dim gross = Posting.Num(i.GrossAmount)
                Dim tax As Decimal = 0
                If withTax AndAlso i.TaxCode IsNot Nothing Then
                    Dim rate = Posting.Num(Posting.Member(i.TaxCode, "TaxRate"))
                    tax = Math.Round(gross - gross / (1 + rate / 100D), 2)
                    lines.Add(New Object() {Posting.ControlNominal(If(receipt, 4, 3)), sign * tax, i.Narrative})
                End If
                lines.Add(New Object() {i.NominalSpecification, sign * (gross - tax), i.Narrative})
            Next
            If lines.Count = 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The journal has no lines.")
            Dim bankSpec = CStr(If(bank.GetField("BankAccountNominalNumber"), "")) & "/" & Posting.CodeText(bank.GetField("BankAccountNominalCostCentre")) & "/" & Posting.CodeText(bank.GetField("BankAccountNominalDepartment"))
            lines.Add(New Object() {bankSpec, -lines.Sum(Function(l) CDec(l(1))), Posting.Member(instr, "InstrumentItemNarrative")})
            Dim urn = Posting.NextUrn()
            Posting.NominalJournal(lines, urn, Posting.Member(instr, "InstrumentDate"), "CB")
            Posting.Member(instr, "PostingReference").URN = urn
            Store.Current.Save(instr)
        End Sub
    End Module

    Partial Public Class BankPaymentJournalInstrument
        Public ReadOnly Property NominalSettlementJournalInstrumentItems As New Sage.Accounting.NominalLedger.NominalSettlementJournalInstrumentItems
        Public Overrides Sub Update(ParamArray args() As Object)
            CashBookPosting.PostBankJournal(Me, False, False)
        End Sub
    End Class
    Partial Public Class BankReceiptJournalInstrument
        Public ReadOnly Property NominalSettlementJournalInstrumentItems As New Sage.Accounting.NominalLedger.NominalSettlementJournalInstrumentItems
        Public Overrides Sub Update(ParamArray args() As Object)
            CashBookPosting.PostBankJournal(Me, True, False)
        End Sub
    End Class
    Partial Public Class BankTaxPaymentJournalInstrument
        Public ReadOnly Property NominalSettlementJournalInstrumentItems As New Sage.Accounting.NominalLedger.NominalSettlementJournalInstrumentItems
        Public Overrides Sub Update(ParamArray args() As Object)
            CashBookPosting.PostBankJournal(Me, False, True)
        End Sub
    End Class
    Partial Public Class BankTaxReceiptJournalInstrument
        Public ReadOnly Property NominalSettlementJournalInstrumentItems As New Sage.Accounting.NominalLedger.NominalSettlementJournalInstrumentItems
        Public Overrides Sub Update(ParamArray args() As Object)
            CashBookPosting.PostBankJournal(Me, True, True)
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.SalesLedger

    ''' <summary>Money received from a customer (through a cash book bank or straight to a nominal bank account): a negative entry on its ledger.</summary>
    Public Module ReceiptPosting
        Public Sub PostReceipt(instr As PersistentObject, bankSpec As Object)
            Dim net = Posting.Num(Posting.Member(instr, "NetValue"))
            Dim urn = Posting.NextUrn()
            Dim v = Posting.SalesEntry(Posting.Member(instr, "Customer"), 1, CStr(Posting.Member(instr, "InstrumentNo")), CStr(Posting.Member(instr, "SecondReferenceNo")),
                                       Posting.Member(instr, "InstrumentDate"), Nothing, -net, 0, Posting.DocumentRate(instr), urn, Posting.ToBase(New List(Of Object()) From {New Object() {bankSpec, net, "Receipt"}}, Posting.DocumentRate(instr)))
            Posting.Member(instr, "PostingReference").URN = urn
            instr.SetField("ActualPostedAccountEntryID", v.Id.ToString(CultureInfo.InvariantCulture))
            Store.Current.Save(instr)
        End Sub
        Public Function BankSpec(bank As Object) As String
            If bank Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A bank account is required.")
            Return CStr(Posting.Member(bank, "BankAccountNominalNumber")) & "/" & Posting.CodeText(Posting.Member(bank, "BankAccountNominalCostCentre")) & "/" & Posting.CodeText(Posting.Member(bank, "BankAccountNominalDepartment"))
        End Function
    End Module

    Partial Public Class SalesBankReceiptInstrument
        Public Overrides Sub Update(ParamArray args() As Object)
            ReceiptPosting.PostReceipt(Me, ReceiptPosting.BankSpec(Bank))
        End Sub
    End Class
    Partial Public Class SalesBankPaymentInstrument
        Public Overrides Sub Update(ParamArray args() As Object)
            ReceiptPosting.PostReceipt(Me, ReceiptPosting.BankSpec(Bank))
        End Sub
    End Class
    Partial Public Class SalesNominalBankPaymentInstrument
        Public Overrides Sub Update(ParamArray args() As Object)
            ReceiptPosting.PostReceipt(Me, BankNominalSpecification)
        End Sub
    End Class

    ''' <summary>An open ledger entry as the allocation screen lists it (one per enquiry row).</summary>
    Public Class SalesAllocationEntryViews
        Inherits PersistentObjectCollection(Of SalesAllocationEntryView)
    End Class

    ''' <summary>Allocation of receipts and credits (CreditEntries) against invoices (DebitEntries): settles what each AllocateThisTime names.</summary>
    Partial Public Class SalesAllocationAdjustment
        Public ReadOnly Property DebitEntries As New SalesAllocationEntryViews
        Public ReadOnly Property CreditEntries As New SalesAllocationEntryViews
        Public Overrides Sub Validate()
            If Customer Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A customer account is required.")
        End Sub
        Public Sub Allocate()
            Validate()
            Dim debit = DebitEntries.Sum(Function(d) Math.Abs(Posting.Num(d.AllocateThisTime)))
            Dim credit = Math.Min(debit, CreditEntries.Sum(Function(c) Math.Abs(Posting.Num(c.AllocateThisTime))))
            debit = credit
            For Each d In DebitEntries
                Settle(d, Math.Min(debit, Math.Abs(Posting.Num(d.AllocateThisTime))), debit)
            Next
            For Each c In CreditEntries
                Settle(c, Math.Min(credit, Math.Abs(Posting.Num(c.AllocateThisTime))), credit)
            Next
        End Sub
        Private Sub Settle(e As SalesAllocationEntryView, amount As Decimal, ByRef remaining As Decimal)
            Dim t = CType(Store.Current.Rows(GetType(Views.TransactionEnquiryView)).FirstOrDefault(Function(x) x.Id = e.Id), Views.TransactionEnquiryView)
            If t Is Nothing OrElse amount = 0 Then Return
            Dim os = Posting.Num(t.DocumentOutstandingValue)
            amount = Math.Min(amount, Math.Abs(os))
            t.DocumentOutstandingValue = os - Math.Sign(os) * amount
            If Posting.Num(t.DocumentOutstandingValue) = 0 Then t.Bag("FullSettlementDate") = Posting.DateOf(If(AllocationDate, Date.Today))
            remaining -= amount
            Store.Current.Save(t)
        End Sub
    End Class

    Partial Public Class PostedSalesAccountEntry
        ''' <summary>The nominal lines posted under this entry's URN.</summary>
        Public ReadOnly Property TradingTransactionDrillDown As Sage.Accounting.TradeLedger.TradingAccountEntryDrillDown
            Get
                Dim d As New Sage.Accounting.TradeLedger.TradingAccountEntryDrillDown
                Dim n As New Sage.Accounting.NominalLedger.NominalAccountEntryViews
                n.Query.Filters.Add(New Filter("URN", GetField("URN")))
                d.NominalEntries = n
                Return d
            End Get
        End Property
    End Class

    Partial Public Class Customer
        Public ReadOnly Property CustomerAccount As Object
            Get
                Return New AccountFacet(Me)
            End Get
        End Property
        Public ReadOnly Property TradingAccount As Object
            Get
                Return New AccountFacet(Me)
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.ObjectStore
    Partial Public Module Posting
        ''' <summary>The views computed from stored records.</summary>
        Friend Sub RegisterViews()
            Store.Derived(GetType(Sage.Accounting.SalesLedger.SalesAllocationEntryView)) = Function() ViewOf(GetType(Sage.Accounting.SalesLedger.Views.TransactionEnquiryView), GetType(Sage.Accounting.SalesLedger.SalesAllocationEntryView),
                Sub(src, v) v.Bag("SLPostedCustomerTranID") = src.Id)
            Store.Derived(GetType(Sage.Accounting.Stock.Views.BinItemWarehouseView)) = Function() ViewOf(GetType(Sage.Accounting.Stock.BinItem), GetType(Sage.Accounting.Stock.Views.BinItemWarehouseView),
                Sub(src, v)
                    Dim b = CType(src, Sage.Accounting.Stock.BinItem)
                    v.Bag("BinItem") = b
                    v.Bag("Name") = If(b.Warehouse Is Nothing, "", b.Warehouse.Name)
                End Sub)
            Store.Derived(GetType(Sage.Accounting.Stock.Views.StockItemWarehouseView)) = Function() ViewOf(GetType(Sage.Accounting.Stock.WarehouseItem), GetType(Sage.Accounting.Stock.Views.StockItemWarehouseView),
                Sub(src, v)
                    Dim w = CType(src, Sage.Accounting.Stock.PersistentWarehouseItem)
                    v.Bag("WarehouseItem") = w
                    v.Bag("Name") = If(w.Warehouse Is Nothing, "", w.Warehouse.Name)
                    v.Bag("WarehouseTypeDbKey") = If(w.Warehouse Is Nothing, 0L, Store.KeyOf(w.Warehouse.WarehouseType))
                    v.Bag("WarehouseKey") = If(w.Warehouse Is Nothing, 0L, CLng(w.Warehouse.Id))
                    v.Bag("UseForSalesTrading") = True
                End Sub)
            RegisterPeriods()
            Sage.Accounting.ProjectCosting.ProjectViews.Register()
        End Sub

        ''' <summary>One view row per stored record of a kind, carrying the record's columns and what the view adds.</summary>
        Private Function ViewOf(source As Type, view As Type, extra As Action(Of PersistentObject, PersistentObject)) As List(Of PersistentObject)
            Dim l As New List(Of PersistentObject)
            For Each src In Store.Current.Rows(source)
                Dim v = CType(Activator.CreateInstance(view), PersistentObject)
                v.Id = src.Id
                For Each n In src.FieldNames()
                    Dim x = src.GetField(n)
                    If x IsNot Nothing AndAlso Not TypeOf x Is IEnumerable OrElse TypeOf x Is String Then v.Bag(n) = x
                Next
                extra(src, v)
                For Each kv In v.Bag.ToList()
                    Dim p = Store.Prop(view, kv.Key)
                    If p IsNot Nothing AndAlso p.CanWrite AndAlso (kv.Value Is Nothing OrElse p.PropertyType.IsInstanceOfType(kv.Value)) Then p.SetValue(v, kv.Value, Nothing)
                Next
                l.Add(v)
            Next
            Return l
        End Function
    End Module
End Namespace

Namespace Sage.Accounting

    Partial Public Class PersistentStockItem
        Private ReadOnly pendingWarehouses As New List(Of Sage.Accounting.Stock.WarehouseItem)
        Private ReadOnly pendingBins As New List(Of Object())

        ''' <summary>The item's holdings, one per warehouse (read from the company, plus those added and not yet saved).</summary>
        Public ReadOnly Property Warehouses As Sage.Accounting.Stock.WarehouseItems
            Get
                Dim w As New Sage.Accounting.Stock.WarehouseItems
                w.Query.Filters.Add(New Filter("Item", Id))
                If IsNew Then w.IsChildList = True
                w.Find()
                For Each p In pendingWarehouses
                    If p.IsNew Then w.Add(p)
                Next
                w.IsChildList = True
                Return w
            End Get
        End Property
        Public Function AddWarehouse(warehouse As Object) As Sage.Accounting.Stock.WarehouseItem
            Dim w As New Sage.Accounting.Stock.WarehouseItem With {.Warehouse = CType(warehouse, Sage.Accounting.Stock.Warehouse), .Item = Me}
            pendingWarehouses.Add(w)
            If Not IsNew Then w.Update()
            Return w
        End Function
        ''' <summary>Adds a bin to the item's holding in a warehouse (binName, warehouse[, default]).</summary>
        Public Function AddLocation(ParamArray a() As Object) As Object
            pendingBins.Add(a)
            If Not IsNew Then Return SavePending()
            Return Nothing
        End Function
        ''' <summary>Saves the item with the nominal accounts NominalCodes gave for it not yet stored; a new one left with no holding is held in the company's first (home) warehouse, as where multiple locations are not used.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            Dim created = IsNew
            MyBase.Update(args)
            SavePending()
            Posting.StoreUsageCodes(unstoredCodes)
            Dim home = Store.Current.Rows(GetType(Sage.Accounting.Stock.Warehouse)).FirstOrDefault()
            If created AndAlso home IsNot Nothing AndAlso Warehouses.Count = 0 Then AddWarehouse(home)
        End Sub
        ''' <summary>Saves the holdings and bins added while new; returns the last bin added.</summary>
        Private Function SavePending() As Object
            For Each w In pendingWarehouses
                If w.IsNew Then w.Update()
            Next
            pendingWarehouses.Clear()
            Dim added As Object = Nothing
            For Each b In pendingBins
                Dim wh = Store.KeyOf(b(1))
                Dim wi = Warehouses.FirstOrDefault(Function(x) Store.KeyOf(x.Warehouse) = wh)
                If wi IsNot Nothing Then added = wi.AddBin(b(0))
            Next
            pendingBins.Clear()
            Return added
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.Stock

    Partial Public Class PersistentWarehouseItem
        Public Property ConfirmedQtyInStock As Decimal
        Public Property UnconfirmedQtyInStock As Decimal
        Public Property QuantityAllocatedStock As Decimal
        Public Property QuantityAllocatedBOM As Decimal
        Public Property QuantityAllocatedSOP As Decimal
        Public Property QuantityReserved As Decimal
        Public Property QuantityOnPOPOrder As Decimal
        Public ReadOnly Property WarehouseItem As Sage.Common.Data.DbKey
            Get
                Return New Sage.Common.Data.DbKey(Id)
            End Get
        End Property
        ''' <summary>The bins of this holding.</summary>
        Public ReadOnly Property Bins As BinItems
            Get
                Dim b As New BinItems
                b.Query.Filters.Add(New Filter("WarehouseItem", Id))
                If IsNew Then b.IsChildList = True
                Return b
            End Get
        End Property
        ''' <summary>Adds (and saves) a bin by name; an existing bin of that name is returned as it is.</summary>
        Public Function AddBin(name As Object, Optional priority As Object = Nothing) As BinItem
            If IsNew Then Update()
            Dim found = Bins.FirstOrDefault(Function(x) String.Equals(CStr(x.BinName), CStr(name), StringComparison.OrdinalIgnoreCase))
            If found IsNot Nothing Then Return found
            Dim b As New BinItem With {.BinName = CStr(name), .WarehouseItem = CType(CObj(Me), WarehouseItem), .Warehouse = Warehouse, .ItemDbKey = Store.KeyOf(Item)}
            If priority IsNot Nothing Then b.AllocationPriority = priority
            b.Update()
            Return b
        End Function
        ''' <summary>Saves the holding; a new one gets the unspecified bin.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            Dim wasNew = IsNew
            If Warehouse Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A warehouse is required.")
            MyBase.Update(args)
            If wasNew Then AddBin("Unspecified")
        End Sub
    End Class

    Partial Public Class BinItem
        Public Property ConfirmedQtyInStock As Decimal
        Public Property UnconfirmedQtyInStock As Decimal
        Public Property QuantityAllocatedStock As Decimal
        Public Property QuantityAllocatedBOM As Decimal
        Public Property QuantityAllocatedSOP As Decimal
        Public Property QuantityReserved As Decimal
        Public Property LastCostPrice As Decimal
    End Class

    ''' <summary>What every stock movement activity shares: it moves its quantity in or out of its bin when updated or posted.</summary>
    Public Class StockMovementActivity
        Inherits PersistentObject
        Public Property ActivityDate As Object
        Public Property Reference As String = ""
        Public Property SecondReference As Object
        Public Property StockItem As Object
        Public Property WarehouseItem As Object
        Public Property Location As Object
        Public Property Quantity As Object
        Public Property CostPrice As Object
        Public Property Recipient As Object
        Public Property Customer As Object
        Public Property Supplier As Object
        Public Property WriteOffCategory As Object
        Public Property StockNominalCode As Object
        Public Property PLNominalCode As Object
        Public Property DefaultNarrative As Object
        ''' <summary>The serial/batch numbers of this movement (they know the movement, whose item Populate lists).</summary>
        Public ReadOnly Property TraceableAdjustment As New TraceableGoodsInAdjustment(Me)
        Public Property AnalysisCode1 As String = ""
        Public Property AnalysisCode2 As String = ""
        Public Property AnalysisCode3 As String = ""
        Public Property AnalysisCode4 As String = ""
        Public Property AnalysisCode5 As String = ""
        Public Property AnalysisCode6 As String = ""
        Public Property AnalysisCode7 As String = ""
        Public Property AnalysisCode8 As String = ""
        Public Property AnalysisCode9 As String = ""
        Public Property AnalysisCode10 As String = ""
        Public Property AnalysisCode11 As String = ""
        Public Property AnalysisCode12 As String = ""
        Public Property AnalysisCode13 As String = ""
        Public Property AnalysisCode14 As String = ""
        Public Property AnalysisCode15 As String = ""
        Public Property AnalysisCode16 As String = ""
        Public Property AnalysisCode17 As String = ""
        Public Property AnalysisCode18 As String = ""
        Public Property AnalysisCode19 As String = ""
        Public Property AnalysisCode20 As String = ""
        ''' <summary>True for the goods-in kinds.</summary>
        Protected Overridable ReadOnly Property IsIn As Boolean
            Get
                Return Me.GetType().Name.Contains("GoodsIn")
            End Get
        End Property
        Public Overrides Sub Update(ParamArray args() As Object)
            If StockItem Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A stock item is required.")
            Dim qty = Posting.Num(Quantity)
            If qty <= 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The quantity must be greater than zero.")
            TraceableAdjustment.Apply(Me, IsIn, qty)
            Posting.MoveStock(Posting.BinOf(Location, WarehouseItem), If(IsIn, qty, -qty), Posting.Num(CostPrice), Me)
            Store.Current.Save(Me)
        End Sub
        Public Overrides Sub Post(ParamArray args() As Object)
            Update()
        End Sub
    End Class

    ''' <summary>Moves a quantity from one bin to another.</summary>
    Partial Public Class LocationMovementTransfer
        ''' <summary>The serial/batch numbers of this movement (they know the movement, whose item Populate lists).</summary>
        Public ReadOnly Property TraceableAdjustment As New TraceableGoodsInAdjustment(Me)
        Public Overrides Sub Post(ParamArray args() As Object)
            Dim qty = Posting.Num(TransferQuantity)
            If qty <= 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The quantity must be greater than zero.")
            Dim src = Posting.BinOf(LocationFrom, Nothing), dst = Posting.BinOf(LocationTo, Nothing)
            If src Is Nothing OrElse dst Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("Both bins are required.")
            If src.Id = dst.Id Then Throw New Sage.Accounting.Exceptions.IdenticalCreditDebitCodesException("The bins are the same.")
            Posting.MoveStock(src, -qty, 0, Me)
            Posting.MoveStock(dst, qty, src.LastCostPrice, Me)
            Store.Current.Save(Me)
        End Sub
        Public Overrides Sub Update(ParamArray args() As Object)
            Post()
        End Sub
    End Class

    Public Class TraceableAdjustmentItems
        Inherits PersistentObjectCollection(Of TraceableAdjustmentItem)
        Public Sub New()
            IsChildList = True
        End Sub
    End Class

    ''' <summary>The serial/batch numbers a movement brings in (AdjustmentItems added) or takes out (Populate, then IsSelected).</summary>
    Partial Public Class TraceableGoodsInAdjustment
        Public ReadOnly Property AdjustmentItems As New TraceableAdjustmentItems
        Public Sub New()
        End Sub
        ''' <summary>The numbers of one movement.</summary>
        Public Sub New(activity As PersistentObject)
            Bag("Activity") = activity
        End Sub
        Public Property ActivityQuantity As Object
        Private stock As Object
        Public Sub Populate()
            AdjustmentItems.Clear()
            Dim owner = TryCast(Bag("Activity"), PersistentObject)
            Dim item = If(owner Is Nothing, Nothing, Posting.Member(owner, "StockItem"))
            For Each t As TraceableItem In Store.Current.Rows(GetType(TraceableItem))
                If Store.KeyOf(t.StockItem) <> Store.KeyOf(item) OrElse Posting.Num(t.FreeStockAvailable) <= 0 Then Continue For
                Dim a = AdjustmentItems.AddNew()
                a.IdentificationNo = t.IdentificationNo
                a.Quantity = t.FreeStockAvailable
                a.IsSelected = False
                a.TraceableItemObject = t
            Next
        End Sub
        Friend Sub Apply(activity As PersistentObject, isIn As Boolean, qty As Decimal)
            Bag("Activity") = activity
            For Each a In AdjustmentItems
                If isIn Then
                    Dim t = TryCast(a.TraceableItemObject, TraceableItem)
                    If t Is Nothing Then t = New TraceableItem
                    t.StockItem = Posting.Member(activity, "StockItem")
                    t.IdentificationNo = a.IdentificationNo
                    t.FreeStockAvailable = Posting.Num(t.FreeStockAvailable) + Posting.Num(a.Quantity)
                    If a.SellByDate IsNot Nothing Then t.SellByDate = Posting.DateOf(a.SellByDate)
                    If a.UseByDate IsNot Nothing Then t.UseByDate = Posting.DateOf(a.UseByDate)
                    Store.Current.Save(t)
                ElseIf CBool(If(a.IsSelected, False)) Then
                    Dim t = CType(a.TraceableItemObject, TraceableItem)
                    t.FreeStockAvailable = Posting.Num(t.FreeStockAvailable) - Math.Min(Posting.Num(a.Quantity), qty)
                    Store.Current.Save(t)
                End If
            Next
        End Sub
    End Class

    Partial Public Class TraceableAdjustmentItem
        ''' <summary>Makes the serial/batch record this goods-in line brings (saved when the movement is).</summary>
        Public Function AddGoodsInItem(ParamArray a() As Object) As TraceableItem
            If TraceableItemObject Is Nothing Then TraceableItemObject = New TraceableItem With {.IdentificationNo = IdentificationNo}
            Return CType(TraceableItemObject, TraceableItem)
        End Function
    End Class
End Namespace

Namespace Sage.ObjectStore
    ''' <summary>A purchase ledger transaction as the stand-in keeps it (values signed: invoices positive, credits and payments negative).</summary>
    Public Class PurchaseLedgerEntry
        Inherits PersistentObject
        Public Property SupplierID As Long
        Public Property EntryType As Integer
        Public Property InstrumentNo As String = ""
        Public Property SecondReferenceNo As String = ""
        Public Property InstrumentDate As Date
        Public Property DueDate As Date
        Public Property DocumentGrossValue As Decimal
        Public Property DocumentOutstandingValue As Decimal
        Public Property URN As Long
    End Class

    Partial Public Module Posting
        ''' <summary>A purchase ledger transaction with its nominal lines (creditors control against the analysis).</summary>
        Public Function PurchaseEntry(supplier As Object, entryType As Integer, instrumentNo As String, secondRef As String, entryDate As Object, dueDate As Object,
                                      net As Decimal, tax As Decimal, urn As Long, analysis As IEnumerable(Of Object())) As PurchaseLedgerEntry
            Dim supp = TryCast(supplier, PersistentObject)
            If supp Is Nothing OrElse supp.IsNew Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A supplier account is required.")
            Dim lines As New List(Of Object())(analysis)
            Dim ctl = ControlNominal(Sage.Accounting.ControlNominalCodeTypeEnum.CreditorsControl)
            If ctl IsNot Nothing AndAlso lines.Count > 0 Then
                lines.Add(New Object() {ctl, -lines.Sum(Function(l) CDec(l(1))), "Purchase ledger"})
                NominalJournal(lines, urn, entryDate, "PL")
            End If
            Dim e As New PurchaseLedgerEntry With {.SupplierID = supp.Id, .EntryType = entryType, .InstrumentNo = If(instrumentNo, ""), .SecondReferenceNo = If(secondRef, ""),
                .InstrumentDate = DateOf(entryDate), .DueDate = If(dueDate Is Nothing, DateOf(entryDate), DateOf(dueDate)), .DocumentGrossValue = net + tax, .DocumentOutstandingValue = net + tax, .URN = urn}
            Store.Current.Save(e)
            Return e
        End Function

        ''' <summary>The open entries of an account (customer or supplier) as (date, outstanding value).</summary>
        Public Function OpenEntries(account As PersistentObject) As List(Of KeyValuePair(Of Date, Decimal))
            If TypeOf account Is Sage.Accounting.SalesLedger.Customer Then
                Return Store.Current.Rows(GetType(Sage.Accounting.SalesLedger.Views.TransactionEnquiryView)).Where(Function(v) Store.KeyOf(v.GetField("CustomerID")) = account.Id) _
                    .Select(Function(v) New KeyValuePair(Of Date, Decimal)(DateOf(v.GetField("InstrumentDate")), Num(v.GetField("DocumentOutstandingValue")))).ToList()
            End If
            Return Store.Current.Rows(GetType(PurchaseLedgerEntry)).Cast(Of PurchaseLedgerEntry)().Where(Function(e) e.SupplierID = account.Id) _
                .Select(Function(e) New KeyValuePair(Of Date, Decimal)(e.InstrumentDate, e.DocumentOutstandingValue)).ToList()
        End Function

        ''' <summary>The account's balance by age: current, 1, 2, 3 and 4+ months.</summary>
        Public Function AgedBalances(account As PersistentObject) As Sage.Accounting.TradeLedger.TradingAccountAgedBalanceCoordinator
            Dim c As New Sage.Accounting.TradeLedger.TradingAccountAgedBalanceCoordinator
            Dim l As New List(Of Sage.Accounting.TradeLedger.TradingAccountAgedBalance)
            For m = 0 To 4
                l.Add(New Sage.Accounting.TradeLedger.TradingAccountAgedBalance With {.AgeInMonths = m, .Balance = 0D})
            Next
            For Each e In OpenEntries(account)
                Dim age = Math.Max(0, Math.Min(4, (Date.Today.Year - e.Key.Year) * 12 + Date.Today.Month - e.Key.Month))
                l(age).Balance = CDec(l(age).Balance) + e.Value
            Next
            c.AgedBalances = l
            Return c
        End Function
    End Module
End Namespace

Namespace Sage.Accounting.TradeLedger
    Public Class NominalAnalysisItems
        Inherits PersistentObjectCollection(Of NominalAnalysisItem)
        Public Sub New()
            IsChildList = True
        End Sub
    End Class
    Public Class TaxAnalysisItems
        Inherits PersistentObjectCollection(Of TaxAnalysisItem)
        Public Sub New()
            IsChildList = True
        End Sub
    End Class

    ''' <summary>What sales and purchase invoice/credit instruments share: nominal and tax analysis (one line of each to start with), posted to the account's ledger on Update.</summary>
    Public MustInherit Class TradingInstrument
        Inherits PersistentObject
        Public Property InstrumentNo As String = ""
        Public Property SecondReferenceNo As String = ""
        Public Property InstrumentDate As Object
        Public Property DueDate As Object
        Public Property TaxValue As Object
        Public ReadOnly Property CurrencyCoordinator As New Sage.Accounting.SystemManager.CurrencyCoordinator
        Public ReadOnly Property DocumentToBaseCurrencyRate As Object = New DetailObject
        Public ReadOnly Property NominalAnalysisItems As New NominalAnalysisItems
        Public ReadOnly Property TaxAnalysisItems As New TaxAnalysisItems
        Public ReadOnly Property PostingReference As Object = New DetailObject
        Public Sub New()
            NominalAnalysisItems.AddNew()
            TaxAnalysisItems.AddNew()
        End Sub
        ''' <summary>The goods value: the nominal analysis total.</summary>
        Public Property NetValue As Object
            Get
                ' Assigning NetValue has no effect in this stub, because the setter body is empty.
                ' The value read is always the sum of the nominal analysis amounts, whereas the
                ' Sage 200 instrument keeps the net value it is given.
                Return NominalAnalysisItems.Sum(Function(n) Posting.Num(n.Amount))
            End Get
            Set(value As Object)
            End Set
        End Property
        Protected MustOverride ReadOnly Property IsCredit As Boolean
        Protected Function Analysis(sign As Decimal) As List(Of Object())
            Dim l As New List(Of Object())
            For Each n In NominalAnalysisItems
                If n.NominalSpecification IsNot Nothing AndAlso Posting.Num(n.Amount) <> 0 Then l.Add(New Object() {n.NominalSpecification, sign * Posting.Num(n.Amount), n.Narrative})
            Next
            Dim taxTotal = Posting.Num(TaxValue)
            If taxTotal = 0 Then taxTotal = TaxAnalysisItems.Sum(Function(t) Posting.Num(t.TaxAmount))
            TaxValue = taxTotal
            Return l
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.SalesLedger
    Public MustInherit Class SalesTradingInstrument
        Inherits Sage.Accounting.TradeLedger.TradingInstrument
        Public Property Customer As Object
        ''' <summary>Posts the invoice (or credit) to the customer's ledger: revenue and output tax against the debtors control.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            Dim sign = If(IsCredit, 1D, -1D)
            Dim lines = Analysis(sign)
            Dim tax = Posting.Num(TaxValue)
            If tax <> 0 Then lines.Add(New Object() {Posting.ControlNominal(Sage.Accounting.ControlNominalCodeTypeEnum.OutputTaxAccount), sign * tax, "Tax"})
            If lines.Count = 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The invoice has no value.")
            Dim urn = Posting.NextUrn(), rate = Posting.DocumentRate(Me)
            Posting.SalesEntry(Customer, If(IsCredit, 9, 8), InstrumentNo, SecondReferenceNo, InstrumentDate, DueDate, -sign * Posting.Num(NetValue), -sign * tax, rate, urn, Posting.ToBase(lines, rate))
            PostingReference.URN = urn
            Store.Current.Save(Me)
        End Sub
    End Class
    Public Class SalesInvoiceInstrument
        Inherits SalesTradingInstrument
        Protected Overrides ReadOnly Property IsCredit As Boolean = False
    End Class
    Public Class SalesCreditNoteInstrument
        Inherits SalesTradingInstrument
        Protected Overrides ReadOnly Property IsCredit As Boolean = True
    End Class

    Partial Public Class Customer
        ''' <summary>What the customer owes (its open ledger entries).</summary>
        Public ReadOnly Property AccountBalance As Decimal
            Get
                Return Posting.OpenEntries(Me).Sum(Function(e) e.Value)
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.PurchaseLedger
    Public MustInherit Class PurchaseTradingInstrument
        Inherits Sage.Accounting.TradeLedger.TradingInstrument
        Public Property Supplier As Object
        ''' <summary>Posts the invoice (or credit) to the supplier's ledger: costs and input tax against the creditors control.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            Dim sign = If(IsCredit, -1D, 1D)
            Dim lines = Analysis(sign)
            Dim tax = Posting.Num(TaxValue)
            If tax <> 0 Then lines.Add(New Object() {Posting.ControlNominal(Sage.Accounting.ControlNominalCodeTypeEnum.InputTaxAccount), sign * tax, "Tax"})
            If lines.Count = 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The invoice has no value.")
            Dim urn = Posting.NextUrn()
            Posting.PurchaseEntry(Supplier, If(IsCredit, 9, 8), InstrumentNo, SecondReferenceNo, InstrumentDate, DueDate, sign * Posting.Num(NetValue), sign * tax, urn, Posting.ToBase(lines, Posting.DocumentRate(Me)))
            PostingReference.URN = urn
            Store.Current.Save(Me)
        End Sub
    End Class
    Public Class PurchaseInvoiceInstrument
        Inherits PurchaseTradingInstrument
        Protected Overrides ReadOnly Property IsCredit As Boolean = False
    End Class
    Public Class PurchaseCreditNoteInstrument
        Inherits PurchaseTradingInstrument
        Protected Overrides ReadOnly Property IsCredit As Boolean = True
    End Class
End Namespace

Namespace Sage.Accounting.TradeLedger
    Partial Public Class Trader
        Public ReadOnly Property SupplierAccount As Object
            Get
                Return New AccountFacet(Me)
            End Get
        End Property
        Public ReadOnly Property TradingAccount As Object
            Get
                Return New AccountFacet(Me)
            End Get
        End Property
        Public ReadOnly Property AccountBalance As Decimal
            Get
                Return Posting.OpenEntries(Me).Sum(Function(e) e.Value)
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.ObjectStore
    Partial Public Module Posting
        ''' <summary>Line values (net, tax) and document totals from what the lines hold: quantity × (price − discount), or the charge value.</summary>
        Public Sub Totals(doc As PersistentObject, lines As IEnumerable, priceField As String)
            Dim net As Decimal = 0, tax As Decimal = 0
            For Each l As PersistentObject In lines
                Dim item = TryCast(l.GetField("Item"), PersistentObject)
                If item IsNot Nothing AndAlso CStr(If(l.GetField("ItemCode"), "")) = "" Then l.SetField("ItemCode", item.GetField("Code"))
                If item IsNot Nothing AndAlso CStr(If(l.GetField("ItemDescription"), "")) = "" Then l.SetField("ItemDescription", item.GetField("Name"))
                Dim qty = Num(l.GetField("LineQuantity"))
                Dim lineNet = If(l.GetField("ChargeValue") IsNot Nothing AndAlso qty = 0, Num(l.GetField("ChargeValue")), Math.Round(qty * (Num(l.GetField(priceField)) - Num(l.GetField("UnitDiscountValue"))), 2))
                Dim rate = Num(Member(l.GetField("TaxCode"), "TaxRate"))
                Dim lineTax = Math.Round(lineNet * rate / 100D, 2)
                l.SetField("LineTotalValue", lineNet)
                l.SetField("LineTaxValue", lineTax)
                net += lineNet
                tax += lineTax
            Next
            doc.SetField("TotalNetValue", net)
            doc.SetField("TotalTaxValue", tax)
            doc.SetField("TotalGrossValue", net + tax)
            doc.SetField("DocumentValue", net + tax)
        End Sub

        ''' <summary>Adds a quantity to a holding's column (allocated to sales orders, on purchase order).</summary>
        Public Sub Reserve(line As PersistentObject, column As String, sign As Decimal)
            Dim wi = TryCast(line.GetField("WarehouseItem"), PersistentObject)
            If wi Is Nothing OrElse wi.IsNew Then Return
            wi.SetField(column, Num(wi.GetField(column)) + sign * Num(line.GetField("LineQuantity")))
            Store.Current.Save(wi)
        End Sub

        ''' <summary>Invoices (or credits) a sales document: revenue by line nominal and output tax against the customer, stock issued from the lines' holdings.</summary>
        Public Function InvoiceSales(doc As PersistentObject, lines As IEnumerable, credit As Boolean) As Sage.Accounting.SalesLedger.Views.TransactionEnquiryView
            Dim sign = If(credit, 1D, -1D)
            Dim analysis As New List(Of Object())
            Dim tax As Decimal = 0
            For Each l As PersistentObject In lines
                Dim v = Num(l.GetField("LineTotalValue"))
                tax += Num(l.GetField("LineTaxValue"))
                If v = 0 Then Continue For
                Dim spec = l.GetField("NominalSpecification")
                If spec Is Nothing OrElse CStr(If(Member(spec, "Reference"), "")) = "" Then spec = ControlNominal(Sage.Accounting.ControlNominalCodeTypeEnum.SalesNominalCode)
                analysis.Add(New Object() {spec, sign * v, CStr(If(l.GetField("ItemDescription"), ""))})
                Dim bin = BinOf(Nothing, l.GetField("WarehouseItem"))
                If bin IsNot Nothing AndAlso Num(l.GetField("LineQuantity")) <> 0 Then
                    Sage.Accounting.Application.AllowableWarnings.Add(doc, GetType(Sage.Accounting.Exceptions.StockLevelBelowZeroException))
                    MoveStock(bin, sign * Num(l.GetField("LineQuantity")), 0, doc)
                End If
            Next
            If tax <> 0 Then analysis.Add(New Object() {ControlNominal(Sage.Accounting.ControlNominalCodeTypeEnum.OutputTaxAccount), sign * tax, "Tax"})
            Return SalesEntry(Member(doc, "Customer"), If(credit, 9, 8), CStr(doc.GetField("DocumentNo")), CStr(If(doc.GetField("CustomerDocumentNo"), "")), If(doc.GetField("DocumentDate"), Date.Today), doc.GetField("DocumentDueDate"),
                              -sign * Num(doc.GetField("TotalNetValue")), -sign * tax, 1D, NextUrn(), analysis)
        End Function
    End Module
End Namespace

Namespace Sage.Accounting.SOP

    ''' <summary>What every sales document shares: customer, lines, number and totals; Update numbers and stores it (an invoice/credit also posts to the ledger).</summary>
    Public Class SOPDocument
        Inherits PersistentObject
        Public Property DocumentNo As String = ""
        Public Property DocumentType As Object
        Public Property DocumentStatus As Object
        Public Property DocumentDate As Object
        Public Property Customer As Object
        Public Property TotalNetValue As Decimal
        Public Property TotalTaxValue As Decimal
        Public Property TotalGrossValue As Decimal
        ''' <summary>The lines (a list of SOPOrderReturnLine; invoice lines read as SOPInvoiceCreditLine too).</summary>
        Public ReadOnly Property Lines As New SOPOrderReturnLines With {.IsChildList = True}
        Protected Overridable ReadOnly Property Kind As Integer
            Get
                Return 0
            End Get
        End Property
        Public Overrides Sub Update(ParamArray args() As Object)
            If Customer Is Nothing OrElse Not TypeOf Customer Is PersistentObject Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A customer account is required.")
            If DocumentType Is Nothing Then DocumentType = Kind
            If DocumentStatus Is Nothing Then DocumentStatus = 0
            If DocumentDate Is Nothing Then DocumentDate = Date.Today
            Posting.Totals(Me, Lines, "UnitSellingPrice")
            ' an order allocates its lines' stock once; an invoice or credit posts once it has lines
            If Kind = 0 AndAlso Bag.ContainsKey("Allocated") = False AndAlso Lines.Count > 0 Then
                For Each l As PersistentObject In Lines
                    Posting.Reserve(l, "QuantityAllocatedSOP", 1D)
                Next
                Bag("Allocated") = True
            End If
            MyBase.Update(args)
            If (Kind = 8 OrElse Kind = 9) AndAlso Not Bag.ContainsKey("PostedURN") AndAlso Lines.Count > 0 Then
                Bag("PostedURN") = Posting.InvoiceSales(Me, Lines, CInt(DocumentType) = 9).URN
                Store.Current.Save(Me)
            End If
        End Sub
    End Class

    Partial Public Class SOPOrderReturnLine
        ''' <summary>A line is stored with its document (one posted for a stored document joins its lines).</summary>
        Public Overrides Sub Post(ParamArray args() As Object)
            Posting.PostLine(Me, SOPOrderReturn)
        End Sub
        Public Overrides Sub Update(ParamArray args() As Object)
        End Sub
    End Class

    Partial Public Class SOPOrder
        Protected Overrides ReadOnly Property Kind As Integer = 0
    End Class
    Partial Public Class SOPProforma
        Protected Overrides ReadOnly Property Kind As Integer = 2
    End Class
    Partial Public Class SOPQuote
        Protected Overrides ReadOnly Property Kind As Integer = 3
    End Class
    Partial Public Class SOPInvoiceCredit
        Protected Overrides ReadOnly Property Kind As Integer
            Get
                Return If(CInt(If(InvoiceCreditType, SOPInvoiceCreditTypeEnum.Invoice)) = SOPInvoiceCreditTypeEnum.Credit, 9, 8)
            End Get
        End Property
    End Class

    Partial Public Class SOPLedger
        Public Shared Function CreateNew() As SOPLedger
            Return New SOPLedger
        End Function
    End Class

    ''' <summary>Turns the sales order named by SingleDocumentNo into an invoice posted to the customer's ledger.</summary>
    Partial Public Class SOPPostInvCredCoordinator
        Public Property InvoiceCreditItems As New List(Of Object)
        Public Sub PopulateInvoiceCreditItems()
            InvoiceCreditItems = Posting.Populate(Me, GetType(SOPOrder), GetType(SOPOrderItem)).Where(Function(i) CInt(If(Posting.Member(i, "DocumentStatus"), 0)) <> 2).ToList()
        End Sub
        Public Sub PostInvoiceCredits()
            For Each i As PersistentObject In InvoiceCreditItems
                Dim o = CType(Store.Current.Rows(GetType(SOPOrder)).First(Function(x) x.Id = i.Id), SOPOrder)
                For Each l As PersistentObject In o.Lines
                    Posting.Reserve(l, "QuantityAllocatedSOP", -1D)
                Next
                Posting.InvoiceSales(o, o.Lines, False)
                o.DocumentStatus = 2
                Store.Current.Save(o)
            Next
        End Sub
    End Class

    ''' <summary>The sales orders of the criteria (customer, dates, numbers) as OrderItems.</summary>
    Partial Public Class SOPManageOrdersCoordinator
        Public Property OrderItems As New List(Of Object)
        Public Property ArchivedOrderItems As New List(Of Object)
        Public Sub Populate()
            OrderItems = Posting.Populate(Me, GetType(SOPOrder), GetType(SOPOrderItem)).Where(Function(i) CBool(If(GetField("ShowCompleted"), True)) OrElse CInt(If(Posting.Member(i, "DocumentStatus"), 0)) <> 2).ToList()
        End Sub
    End Class
    Partial Public Class SOPManageQuotesCoordinator
        Public Property QuoteItems As New List(Of Object)
        Public Sub Populate()
            QuoteItems = Posting.Populate(Me, GetType(SOPQuote), GetType(SOPQuoteItem))
        End Sub
    End Class
    Partial Public Class SOPManageProformasCoordinator
        Public Property ProformaItems As New List(Of Object)
        Public Sub Populate()
            ProformaItems = Posting.Populate(Me, GetType(SOPProforma), GetType(SOPProformaItem))
        End Sub
    End Class
    Partial Public Class SOPManageInvoiceCreditCoordinator
        Public Property InvoiceCreditItems As New List(Of Object)
        Public Sub Populate()
            InvoiceCreditItems = Posting.Populate(Me, GetType(SOPInvoiceCredit), GetType(SOPInvoiceCredit))
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.POP
    ''' <summary>A purchase order: lines, number and totals; a new order puts its quantities on order in the holdings.</summary>
    Partial Public Class POPOrderReturn
        Public ReadOnly Property Lines As New POPOrderReturnLines With {.IsChildList = True}
        Public Property TotalNetValue As Decimal
        Public Property TotalTaxValue As Decimal
        Public Property TotalGrossValue As Decimal
        Public Overrides Sub Update(ParamArray args() As Object)
            If Supplier Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A supplier account is required.")
            If DocumentStatus Is Nothing Then DocumentStatus = 0
            If DocumentDate Is Nothing Then DocumentDate = Date.Today
            Posting.Totals(Me, Lines, "UnitBuyingPrice")
            If Not Bag.ContainsKey("OnOrder") AndAlso Lines.Count > 0 Then
                For Each l As PersistentObject In Lines
                    Posting.Reserve(l, "QuantityOnPOPOrder", 1D)
                Next
                Bag("OnOrder") = True
            End If
            MyBase.Update(args)
        End Sub
    End Class
    Partial Public Class POPOrderReturnLine
        ''' <summary>A stock line given no tax code takes its supplier's default tax code, else its item's.</summary>
        Public Overrides Sub Post(ParamArray args() As Object)
            Dim given = If(TryCast(Posting.Member(Posting.Member(POPOrderReturn, "Supplier"), "DefaultTaxCode"), Sage.Accounting.TaxModule.TaxCode), TryCast(Posting.Member(Item, "TaxCode"), Sage.Accounting.TaxModule.TaxCode))
            If TypeOf Me Is POPStandardItemLine AndAlso Store.KeyOf(TaxCodeDbKey) = 0 AndAlso given IsNot Nothing Then TaxCode = given
            Posting.PostLine(Me, POPOrderReturn)
        End Sub
        Public Overrides Sub Update(ParamArray args() As Object)
        End Sub
    End Class
    Partial Public Class POPLedger
        Public Shared Function CreateNew() As POPLedger
            Return New POPLedger
        End Function
    End Class
End Namespace
