' Looks up Sage 200 purchase ledger suppliers and turns them into codes, names, contact email
' lists, credit figures and ledger defaults. The field rec caches one supplier: both GetRecord
' overloads return early when it already holds the requested one, and validate, GetName and
' RecordToText read from it. Any of these calls can therefore replace a supplier that a caller
' loaded earlier. Nested classes compute credit from aged balances and cache ledger-wide settings
' until ResetCacheSoft clears them.
Imports System.Math

Public Class SageLine200Supplier
    ''' <summary>
    ''' Last supplier loaded by GetRecord, shared by validate, GetName, RecordToText and the
    ''' comma-name path of SearchForTyedSoFar; both reset methods clear it.
    ''' </summary>
    Public rec As Sage.Accounting.PurchaseLedger.Supplier
    Public defaults As New SageLine200Def
    ''' <summary>
    ''' Holds no state of its own; it only computes figures from the supplier passed in.
    ''' </summary>
    Public credit As New SageLine200SupplierCredit
    ''' <summary>
    ''' Builds a comma list of role and email pairs, with contacts whose role appears inside
    ''' RoleName placed first. Because the test is Contains, RoleName can hold several roles. For
    ''' example, contacts Accounts/a@x and Sales/b@x with RoleName "Accounts" give
    ''' "Accounts,a@x,Sales,b@x". An unknown account code returns an empty string.
    ''' </summary>
    Public Function getEmailForContacts(ByVal AccCode As String, ByVal RoleName As String) As String
        Dim cust As Sage.Accounting.PurchaseLedger.Supplier
        cust = Sage.Accounting.PurchaseLedger.SupplierFactory.Factory.Fetch(AccCode)
        If IsNothing(cust) = False Then
            Dim allrec As Sage.Accounting.PurchaseLedger.SupplierContactViews
            allrec = Sage.Accounting.PurchaseLedger.SupplierContactViewsFactory.Factory.FetchWithSupplier(cust)

            allrec.Find()
            ' cnt counts entries in retp and cntp counts entries in ret; each only decides whether
            ' a leading comma is needed.
            Dim cnt As Long = 1
            Dim cntp As Long = 1
            Dim ret As String = ""
            Dim retp As String = ""
            For Each a As Sage.Accounting.PurchaseLedger.SupplierContactView In allrec
                Dim nam As String = a.ContactRoleName
                ' Contacts without a role are reported, and matched, as No Role.
                If nam = "" Then nam = "No Role"
                ' An email already in either list is skipped, so an address shared by several
                ' contacts appears once, under the first contact met.
                If ret.Contains(a.DefaultEmail) = False And retp.Contains(a.DefaultEmail) = False Then
                    If RoleName.Contains(nam) Then
                        If cntp = 1 Then
                            ret = ret & nam & "," & a.DefaultEmail
                        Else
                            ret = ret & "," & nam & "," & a.DefaultEmail
                        End If
                        cntp = cntp + 1
                    Else
                        If cnt = 1 Then
                            retp = retp & nam & "," & a.DefaultEmail
                        Else
                            retp = retp & "," & nam & "," & a.DefaultEmail
                        End If
                        cnt = cnt + 1
                    End If
                End If
            Next

            ' The joining comma is always added, so with no matching role the result starts with a
            ' comma.
            Return ret & "," & retp
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Clears only the cached supplier; cached ledger defaults stay until ResetCacheSoft.
    ''' </summary>
    Sub ResetAllCache()
        rec = Nothing
    End Sub
    Sub ResetCacheSoft()
        defaults.ResetCacheSoft()
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Uses a fresh collection and leaves rec untouched.
    ''' </summary>
    Public Function getObjByCode(ByVal code As String) As Sage.Accounting.PurchaseLedger.Supplier
        Dim cr As Sage.Accounting.PurchaseLedger.Suppliers
        cr = Sage.Accounting.PurchaseLedger.SuppliersFactory.Factory.CreateNew
        getObjByCode = cr.Item(code)
    End Function
    ''' <summary>
    ''' Returns the supplier's PLSupplierAccount, or 0 when the code finds no supplier.
    ''' </summary>
    Function getIDByCode(ByVal code As String) As Long
        Dim cr As Sage.Accounting.PurchaseLedger.Suppliers
        cr = Sage.Accounting.PurchaseLedger.SuppliersFactory.Factory.CreateNew
        Dim c As Sage.Accounting.PurchaseLedger.Supplier = cr.Item(code)
        If IsNothing(c) = False Then
            Return c.PLSupplierAccount
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Key 0 returns #INVALID without a fetch; otherwise the result reads like "ABC01, Supplier
    ''' Name".
    ''' </summary>
    Public Function GetCodeAndNameByID(ByVal DbKey As Long) As String
        Dim ret As String = "#INVALID"
        If DbKey = 0 Then
        Else
            Dim sc As Sage.Accounting.PurchaseLedger.Supplier = Sage.Accounting.PurchaseLedger.SupplierFactory.Factory.Fetch(DbKey)
            If IsNothing(sc) = False Then ret = sc.Reference & ", " & sc.Name
        End If
        Return ret
    End Function
    Function GetCodeByID(ByVal DbKey As Long) As String
        Dim ret As String = "#INVALID"
        If DbKey = 0 Then Return ret
        Dim sc As Sage.Accounting.PurchaseLedger.Supplier = Sage.Accounting.PurchaseLedger.SupplierFactory.Factory.Fetch(DbKey)
        If IsNothing(sc) = False Then ret = sc.Reference
        Return ret
    End Function

    ''' <summary>
    ''' Reuses rec when it already holds this key; otherwise rec takes the first row of a query
    ''' filtered on PLSupplierAccount. A miss returns False.
    ''' </summary>
    Public Function GetRecord(ByVal ID As Long) As Boolean
        If IsNothing(rec) = False Then
            If ID = rec.PLSupplierAccount Then Return True
        End If
        Dim cr As Sage.Accounting.PurchaseLedger.Suppliers
        cr = Sage.Accounting.PurchaseLedger.SuppliersFactory.Factory.CreateNew
        GetRecord = False
        Dim k As Long = 0
        cr.Query.Filters.Add(New Sage.ObjectStore.Filter("PLSupplierAccount", ID))
        cr.Find()
        rec = cr.First
        If IsNothing(rec) = False Then

            GetRecord = True
            Exit Function
        End If
        GetRecord = False
    End Function

    ''' <summary>
    ''' Reuses rec when its Reference equals Code. An exception from the lookup is caught, and the
    ''' result stays False.
    ''' </summary>
    Public Function GetRecord(ByVal Code As String) As Boolean
        If IsNothing(rec) = False Then
            If Code = rec.Reference Then Return True
        End If

        Dim cr As Sage.Accounting.PurchaseLedger.Suppliers
        cr = Sage.Accounting.PurchaseLedger.SuppliersFactory.Factory.CreateNew
        GetRecord = False
        ' The start and end logging calls bracket the lookup, only when debug timings are on.
        If Globals.DebugTimings Then Call LogStart()
        Dim k As Long = 0
        Try
            rec = cr.Item(Code)
            If IsNothing(rec) = False Then GetRecord = True
        Catch ex As Exception

        End Try
        If Globals.DebugTimings Then Call LogEnd("Get Customer Record:" & Code, False)
    End Function

    ''' <summary>
    ''' Loads rec and returns True for a known code. Otherwise it writes a message naming the code
    ''' into DataErrorText, which is left untouched on success.
    ''' </summary>
    Function validate(ByVal Code As String, ByRef DataErrorText As String) As Boolean
        validate = False
        If GetRecord(Code) Then
            validate = True
        Else
            DataErrorText = "Invalid Supplier code '" & Code & "'"
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' An empty code or an unknown supplier gives #INVALID; a known one also becomes the cached
    ''' rec.
    ''' </summary>
    Public Function GetName(ByVal Code As String) As String
        GetName = "#INVALID"
        If Code = "" Then
        Else
            If GetRecord(Code) Then
                GetName = rec.Name
            End If
        End If
    End Function
    Public Function RecordToText(ByVal Code As String) As String
        RecordToText = ""
        If Code = "" Then
        Else
            If GetRecord(Code) Then
                RecordToText = "Code:" & rec.Reference & ", " & rec.Name & vbNewLine
                RecordToText = RecordToText & "Short Name:" & rec.ShortName & vbNewLine
                RecordToText = RecordToText & "AddressLine1:" & rec.MainAddress.AddressLine1 & vbNewLine
            End If
        End If
    End Function

    ''' <summary>
    ''' Resolves partly typed input to a supplier code, optionally followed by ", " and the name. No
    ''' match or a cancelled list gives an empty string. One match returns at once without a window,
    ''' and several matches open a pick list.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal filterECVAT As Boolean = False, Optional ByVal returnForPurchase As Boolean = False) As String
        SearchForTyedSoFar = ""
        Dim FullNameSearch As Boolean
        Dim NameSearch As Boolean
        ' The two flags read after this call choose the query: a full list sorted by reference, a
        ' name-contains search, or a reference prefix search.
        Call settings.ShouldDoAFullNameSearch(TyedSoFar, FullNameSearch, NameSearch)
        ' Empty input ends the search unless a full list was asked for.
        If TyedSoFar = "" And FullNameSearch = False Then Exit Function
        Dim fr As New frmDisplayList2ColWIde
        fr.ListViewBox.Items.Clear()
        Dim ls As System.Windows.Forms.ListViewItem
        Dim s As String = ""
        Dim LastCode As String = ""
        Dim RecordCount As Long = 0
        Dim Code As String = ""
        Dim Le As Integer = Len(TyedSoFar)
        Dim UCaseTyedSoFar As String = UCase(TyedSoFar)
        Dim cr As Sage.Accounting.PurchaseLedger.Suppliers
        cr = Sage.Accounting.PurchaseLedger.SuppliersFactory.Factory.CreateNew
        If FullNameSearch Then
            cr.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))
        Else
            If NameSearch Then
                Dim a As New Sage.ObjectStore.Filter
                a.Name = "Name"
                a.FilterOperator = Sage.Common.Data.FilterOperator.Like
                ' Typing "lee" becomes %lee%, matching anywhere in the name.
                a.Value = "%" & TyedSoFar & "%"
                cr.Query.Filters.Add(a)
                cr.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))
            Else
                Dim a As New Sage.ObjectStore.Filter
                a.Name = "Reference"
                a.FilterOperator = Sage.Common.Data.FilterOperator.Like
                ' Typing "AB" becomes AB%, which finds AB01 but not XAB1.
                a.Value = TyedSoFar & "%"
                cr.Query.Filters.Add(a)
                cr.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))
            End If
        End If
        cr.Find()

        For Each Supplier As Sage.Accounting.PurchaseLedger.Supplier In cr
            ' The first row's code is kept so a single match can be returned without the list;
            ' that row is also preselected.
            If RecordCount = 0 Then LastCode = Supplier.Reference

            ls = New ListViewItem
            ls.Text = Supplier.Reference
            ls.SubItems.Add(Supplier.Name)
            If RecordCount = 0 Then ls.Selected = True
            fr.ListViewBox.Items.Add(ls)

            RecordCount = RecordCount + 1
        Next
        If RecordCount = 1 Then                   'Matched just 1
            If andReturnCommaName Then
                ' GetName also reloads rec with this supplier.
                SearchForTyedSoFar = LastCode & ", " & GetName(LastCode)
            Else
                SearchForTyedSoFar = LastCode
            End If
            Exit Function
        End If
        If RecordCount > 0 Then
            fr.Text = WindowTitle
            Call fr.SetColWidth(0, "Code", 110)
            Call fr.SetColWidth(1, "Name", -1)
            Dim res As DialogResult = fr.ShowDialog()
            If fr.retOk Then
                SearchForTyedSoFar = fr.ret_Code
                If andReturnCommaName Then
                    SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
                End If
            End If
        End If
        fr = Nothing
    End Function

    ''' <summary>
    ''' MonthBal and MonthNo have indices 0 to 5; GetSupplierBalance fills them from index 1.
    ''' </summary>
    Class SageLine200SupplierCreditRec
        Public Balance As Double = 0
        ''' <summary>
        ''' GetSupplierBalance replaces this 10000 with the supplier's own limit.
        ''' </summary>
        Public CreditLimit As Double = 10000
        Public CreditAvail As Double = 10000
        Public MonthBal(5) As Double
        Public MonthNo(5) As Double
        Sub New()
        End Sub
    End Class
    Class SageLine200SupplierCredit
        Sub New()
        End Sub

        ''' <summary>
        ''' Sums the aged balances into a total and buckets, then sets available credit to limit
        ''' minus total. The first four balances go to indices 1 to 4, and every later one is added
        ''' into 5, so seven balances land on 1,2,3,4,5,5,5. MonthNo sums each bucket's ages in
        ''' months. A limit of 5000 and a total of 1200 give a CreditAvail of 3800, which goes
        ''' negative once the total passes the limit.
        ''' </summary>
        Function GetSupplierBalance(ByVal Supplier As Sage.Accounting.PurchaseLedger.Supplier) As SageLine200SupplierCreditRec
            Dim m As Sage.Accounting.TradeLedger.TradingAccountAgedBalanceCoordinator = Supplier.TradingAccount.AgedBalances
            Dim iOrder As Long = 1
            Dim MonthIndex As Long = 0
            Dim ret As New SageLine200SupplierCreditRec
            For Each AgedM As Sage.Accounting.TradeLedger.TradingAccountAgedBalance In m.AgedBalances
                With ret
                    If iOrder > 5 Then
                        MonthIndex = 5
                    Else
                        MonthIndex = iOrder
                    End If
                    .Balance += AgedM.Balance
                    .MonthBal(MonthIndex) += AgedM.Balance
                    .MonthNo(MonthIndex) += AgedM.AgeInMonths
                    iOrder = iOrder + 1

                End With
            Next
            ' Disposed only after the loop has read every balance.
            m.Dispose()
            m = Nothing

            ret.CreditLimit = Supplier.TradingAccount.CreditLimit
            ret.CreditAvail = ret.CreditLimit - ret.Balance
            Return ret
        End Function

    End Class

    ''' <summary>
    ''' Every getter calls read on first use, so the first call fetches from the database and later
    ''' calls return the stored fields.
    ''' </summary>
    Class SageLine200Def
        Private _DefaultPaymentTermsBasiss As String = ""
        Private _PLEarlySettlementDiscountDays As Long = 0
        Private _PLEarlySettlementDiscountPercent As Double = 0
        Private _PLCalMonthsToKeep As Long = 0 'PersistentPurchaseLedger.CalendarMonthsToKeepTransactions
        Private _PLAutoGenerateAccountReference As Boolean = False 'Purchase Ledger Auto Generate Account Refs 
        Private _PLDefaultTermsAgreed As Boolean = False ' default purchase terms agreed for new Accounts
        Private _PLAuthorisationAmount As Double = 0
        Private _PLNextAccountNumber As Long = 0
        Private _PLDefaultTaxCode As String = "" 'PurchaseLedger.OrganisationTaxTerms.Code
        Private _POPAmendNominalCodes As Boolean = False
        Private _POPAmendAnalysisCodes As Boolean = False
        Private _POPAmendHeaderAnalysisCodes As Boolean = False
        Private hasBeenRead As Boolean = False
        Dim _POP_UseNomFromStockElseAccount As Boolean = False
        Dim _POP_UseAccountCC_DEP As Boolean = False

        Sub New()
        End Sub
        Public Function POP_UseNomFromStockElseAccount() As Boolean
            If hasBeenRead = False Then Call read()
            Return _POP_UseNomFromStockElseAccount
        End Function
        Public Function POP_UseAccountCC_DEP() As Boolean
            If hasBeenRead = False Then Call read()
            Return _POP_UseAccountCC_DEP
        End Function
        Public Function PLAutoGenerateAccountReference() As Boolean
            If hasBeenRead = False Then Call read()
            Return _PLAutoGenerateAccountReference
        End Function
        Public Function PLDefaultTermsAgreed() As Boolean
            If hasBeenRead = False Then Call read()
            Return _PLDefaultTermsAgreed
        End Function
        Public Function PLCalMonthsToKeep() As Long
            If hasBeenRead = False Then Call read()
            Return _PLCalMonthsToKeep
        End Function

        Public Function PLEarlySettlementDiscountDays() As Long
            If hasBeenRead = False Then Call read()
            Return _PLEarlySettlementDiscountDays
        End Function
        Public Function PLEarlySettlementDiscountPercent() As Double
            If hasBeenRead = False Then Call read()
            Return _PLEarlySettlementDiscountPercent
        End Function
        Public Function PLAuthorisationAmount() As Double
            If hasBeenRead = False Then Call read()
            Return _PLAuthorisationAmount
        End Function
        Public Function PLNextAccountNumber() As Long
            If hasBeenRead = False Then Call read()
            Return _PLNextAccountNumber
        End Function
        Public Function PLDefaultTaxCode() As String
            If hasBeenRead = False Then Call read()
            Return _PLDefaultTaxCode
        End Function
        ''' <summary>
        ''' The Boolean field passes through a String result, so callers get the text True or False.
        ''' </summary>
        Public Function POPAmendNominalCodes() As String
            If hasBeenRead = False Then Call read()
            Return _POPAmendNominalCodes
        End Function
        Public Function POPAmendAnalysisCodes() As String
            If hasBeenRead = False Then Call read()
            Return _POPAmendAnalysisCodes
        End Function
        Public Function POPAmendHeaderAnalysisCodes() As String
            If hasBeenRead = False Then Call read()
            Return _POPAmendHeaderAnalysisCodes
        End Function
        Public Function PLDefaultPaymentTermsBasiss() As String
            If hasBeenRead = False Then Call read()
            Return _DefaultPaymentTermsBasiss
        End Function
        ''' <summary>
        ''' If either fetch throws, hasBeenRead stays False and the next getter tries again.
        ''' </summary>
        Private Sub read()
            Dim rec As Sage.Accounting.PurchaseLedger.PurchaseLedger = Sage.Accounting.PurchaseLedger.PurchaseLedgerFactory.Factory.Fetch()
            _PLAutoGenerateAccountReference = rec.GenerateAccountReference
            _PLEarlySettlementDiscountDays = rec.EarlySettlementDiscountDays
            _PLEarlySettlementDiscountPercent = rec.EarlySettlementDiscountPercent
            _PLDefaultTermsAgreed = rec.DefaultTermsAgreed
            _PLCalMonthsToKeep = rec.CalendarMonthsToKeepTransactions

            ' An enum value not listed keeps the previous text, which is empty on the first read.
            Select Case rec.DefaultPaymentTermsBasis
                Case Sage.Accounting.TraderPaymentDueFromEnum.DueFromCalendarMonth
                    _DefaultPaymentTermsBasiss = "Payment Due From Calendar Month"
                Case Sage.Accounting.TraderPaymentDueFromEnum.DueFromDocumentDate
                    _DefaultPaymentTermsBasiss = "Payment Due From Document Date"
                Case Sage.Accounting.TraderPaymentDueFromEnum.DueFromEndOfMonth
                    _DefaultPaymentTermsBasiss = "Payment Due From End Of Month"
                Case Sage.Accounting.TraderPaymentDueFromEnum.DueFromStartOfMonth
                    _DefaultPaymentTermsBasiss = "Payment Due From Start Of Month"
            End Select

            _PLAuthorisationAmount = rec.AuthorisationAmount
            _PLNextAccountNumber = rec.NextAccountNumber
            _PLDefaultTaxCode = rec.OrganisationTaxTerms.Code

            Dim ap As Sage.Accounting.POP.POPLedger = Sage.Accounting.POP.POPLedger.CreateNew
            With ap.Setting
                _POPAmendNominalCodes = .AmendNominalCodes
                _POPAmendAnalysisCodes = .AmendAnalysisCodes
                _POPAmendHeaderAnalysisCodes = .AmendHeaderAnalysisCodes
                _POP_UseNomFromStockElseAccount = .StockNominalAcctSameAs
                _POP_UseAccountCC_DEP = .UseSameCCDeptAsSupplier
            End With

            hasBeenRead = True
        End Sub
        ''' <summary>
        ''' The next getter rereads everything; the fields keep their old values until then.
        ''' </summary>
        Public Sub ResetCacheSoft()
            hasBeenRead = False
        End Sub
    End Class

End Class
