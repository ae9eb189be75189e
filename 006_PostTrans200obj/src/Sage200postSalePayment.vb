' Posts a customer receipt to the Sage 200 sales ledger and then allocates it against existing
' customer transactions. PostPaymentransaction totals the comma-separated amounts and picks one of
' three instruments: a payment on account, a cash book bank receipt, or a nominal bank payment
' when the cash book is disabled or nominal posting is forced. Each creator fetches the customer,
' resolves a bank or nominal code for the customer's currency, sets references and the exchange
' rate, and calls Update. The posted entry IDs are then used by PostAllocation as the credit side
' against the listed debit transactions. The steps share state through fields, so the customer
' setter must run before the bank or nominal setter, and ErrorTxt carries the reason for any False
' result.
Imports Sage.Accounting.Common
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.NominalLedger
Imports Sage.Common.DataAccess
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.CashBook
Imports Sage.Common.Utility

Public Class Sage200postSalePayment
    ''' <summary>
    ''' Debit transaction IDs to allocate against. PostAllocation pairs them with
    ''' amountToAllocate_List by position, in the order the debit entries are enumerated.
    ''' </summary>
    Public allocateTo_SLPostedCustomerTranID_List As String = "" 'comma delineated
    Public amountToAllocate_List As String = ""  'comma delineated
    Public custAccountCode As String = ""

    Public forceNominalPosting As Boolean = False
    Public bankAccountCode_List As String = "" 'keyvalue pair seperated by comma e.g. GBP,1,EUR,2,USD,3'
    ''' <summary>
    ''' When non-empty, this code is used instead of a lookup in bankAccountCode_List on both cash
    ''' book paths. It also satisfies the settings check for the nominal path, but the nominal
    ''' customer setter does not read it.
    ''' </summary>
    Public bankAccountCodeOveride As String = ""

    Public NomainlCodeIfNoCashBook_List As String = "" 'keyvalue pair seperated by comma e.g. GBP,16800,USD,16602,EUR,16601
    Public Ref As String = ""
    Public Ref2 As String = ""
    ''' <summary>
    ''' Taken when the object is created. It is used as both the instrument date and the allocation
    ''' date.
    ''' </summary>
    Public recieptDate As Date = Now
    ''' <summary>
    ''' Holds the message from the first failing step. It is only written on failure and is never
    ''' cleared here.
    ''' </summary>
    Public ErrorTxt As String = ""
    ''' <summary>
    ''' Filled from the posted instrument after Update. It is left unchanged when posting fails.
    ''' </summary>
    Public Receipt_URN As String = ""
    ''' <summary>
    ''' The posted account entry ID(s) of the receipt. PostAllocation splits this on commas to find
    ''' the credit entries.
    ''' </summary>
    Public Receipt_SLPostedCustomerTranID_List As String = ""

    ''' <summary>
    ''' Sum of amountToAllocate_List. The sum becomes the instrument's NetValue and the credit
    ''' allocation amount.
    ''' </summary>
    Private allocationTotal As Double = 0
    Private SalesBankPaymentInstrument As Sage.Accounting.SalesLedger.SalesBankPaymentInstrument = Nothing
    Private salesBankReceiptInstrument As Sage.Accounting.SalesLedger.SalesBankReceiptInstrument = Nothing
    Private salesNominalBankPaymentInstrument As Sage.Accounting.SalesLedger.SalesNominalBankPaymentInstrument = Nothing
    Private salesAllocation As SalesAllocationAdjustment
    ''' <summary>
    ''' Set by whichever customer setter ran last. The exchange rate routines read its currency
    ''' flags, so they must run after that setter.
    ''' </summary>
    Private customer As Customer = Nothing
    ''' <summary>
    ''' Customer account currency. The bank setters compare it against the bank's currency.
    ''' </summary>
    Private custSYSCurrencyID As Long = 0
    ''' <summary>
    ''' Resolved by the cash book customer setters and then passed to the bank setters.
    ''' </summary>
    Private bankAccountCode As String = ""
    ''' <summary>
    ''' Resolved from the nominal list by Set_Nominal_Bank_Payment_Instrument_Customer and consumed
    ''' by Set_Nominal_Bank_Payment_Instrument_Nominal.
    ''' </summary>
    Private NomainlCodeIfNoCashBook As String = ""

    ''' <summary>
    ''' Returns True only when both the instrument posting and the allocation succeed.
    ''' retAllocationTotal receives the summed amounts on every path except the missing nominal list
    ''' path, which returns first.
    ''' </summary>
    Public Function PostPaymentransaction(ByRef retAllocationTotal As Double, Post_PaymentOnAccount As Boolean) As Boolean

        Globals.Tools.Text.ExtractCodeIfNeedBe(custAccountCode, ",")     'just in case passed as custcode,custname
        ' The literal 1 is taken as StringSplitOptions.RemoveEmptyEntries, so blank entries such
        ' as a trailing comma are skipped. For example, "100.50,25," sums to 125.5. A non-numeric
        ' entry makes CDbl throw here, outside any Try, so the exception reaches the caller.
        Dim allocateAmountArray As String() = amountToAllocate_List.Split(New String() {","}, 1)
        allocationTotal = 0
        For Each allocateAmount In allocateAmountArray
            allocationTotal += CDbl(allocateAmount)
        Next
        ' Payment on account is only posted through the cash book. If the cash book is disabled or
        ' nominal posting is forced, no instrument is created, the function result stays False and
        ' allocation is skipped.
        If Post_PaymentOnAccount Then
            If (Sage.Accounting.CashBook.CashBookModuleFactory.Factory.Fetch().Enabled And forceNominalPosting = False) Then
                If (bankAccountCode_List <> "" Or bankAccountCodeOveride <> "") Then
                    PostPaymentransaction = Create_Sales_Payment_On_Account_Instrument()
                Else
                    ErrorTxt = "Bank account list, for each currency, should be specified in settings e.g. GBP,1,EUR,2,USD,3"
                End If
            Else
                ErrorTxt = "Payment on account needs the cash book enabled and nominal posting not forced"
            End If
        Else
            ' A cash book receipt needs either a per-currency bank list or an override code.
            ' Otherwise the nominal route needs a per-currency nominal list.
            If (Sage.Accounting.CashBook.CashBookModuleFactory.Factory.Fetch().Enabled And forceNominalPosting = False) Then
                If (bankAccountCode_List <> "" Or bankAccountCodeOveride <> "") Then
                    PostPaymentransaction = Create_Sales_Cashbook_Bank_Receipt_Instrument()
                Else
                    ErrorTxt = "Bank account list, for each currency, should be specified in settings e.g. GBP,1,EUR,2,USD,3"
                End If
            Else
                If (NomainlCodeIfNoCashBook_List <> "" Or bankAccountCodeOveride <> "") Then
                    PostPaymentransaction = Create_Sales_Nominal_Bank_Payment_Instrument()
                Else
                    ErrorTxt = "Nominal list, for each currency, should be specified in settings e.g. GBP,16800,USD,16602,EUR,16601"
                    Return False
                End If
            End If
        End If
        retAllocationTotal = allocationTotal

        'after bank rec instrument is posted allocate it
        If PostPaymentransaction Then
            ' Allocation runs only after a successful posting, because it relies on
            ' Receipt_SLPostedCustomerTranID_List, which Update fills.
            PostPaymentransaction = PostAllocation()
        Else
            PostPaymentransaction = False
        End If
    End Function

    ''' <summary>
    ''' Builds and posts a payment-on-account bank instrument for allocationTotal. Any exception
    ''' from the Sage objects becomes ErrorTxt and a False result.
    ''' </summary>
    Private Function Create_Sales_Payment_On_Account_Instrument() As Boolean
        Create_Sales_Payment_On_Account_Instrument = False

        Try
            SalesBankPaymentInstrument = SalesBankPaymentInstrumentFactory.Factory.CreateNew
            ' This must come first. It loads the customer, records its currency and resolves
            ' bankAccountCode, which the bank setter on the next step needs.
            If Not Set_Bank_Payment_Instrument_Customer(custAccountCode) Then
                Exit Function
            End If
            If Not Set_Bank_Payment_Instrument_Bank(bankAccountCode) Then
                Exit Function
            End If

            ' Suppresses the credit limit exception and marks the no-transactions warning as
            ' processed, so Update does not stop on these two conditions.
            SalesBankPaymentInstrument.SuppressExceedsCreditLimitException = True
            SalesBankPaymentInstrument.NoTransactionsWarningProcessed = True
            SalesBankPaymentInstrument.InstrumentDate = recieptDate
            ' References are cut to at most 20 characters. Shorter values pass through unchanged.
            SalesBankPaymentInstrument.InstrumentNo = Strings.Left(Ref, 20)
            SalesBankPaymentInstrument.SecondReferenceNo = Strings.Left(Ref2, 20)
            ' Must run after the customer is set, because it reads the customer's currency.
            Set_Bank_Payment_Instrument_Exchange_Rate()
            SalesBankPaymentInstrument.NetValue = allocationTotal
            SalesBankPaymentInstrument.Update()
            'get posted ids of transaction
            Receipt_URN = SalesBankPaymentInstrument.PostingReference.URN
            ' This ID list is what PostAllocation filters the credit entries by.
            Receipt_SLPostedCustomerTranID_List = SalesBankPaymentInstrument.ActualPostedAccountEntryID
        Catch ex As Exception
            ErrorTxt = ex.Message
            Return False
        End Try

        Create_Sales_Payment_On_Account_Instrument = True
    End Function

    ''' <summary>
    ''' Euro currencies get the rate as DefinedCurrencyToRate, and other non-base currencies as
    ''' DefinedCurrencyFromRate. Base currency sets neither. In every case the calculated rates are
    ''' then copied into ChequeToAccountCurrencyRate.
    ''' </summary>
    Private Sub Set_Bank_Payment_Instrument_Exchange_Rate()
        With SalesBankPaymentInstrument
            If (customer.CustomerAccount.Currency.ThisIsEuroCurrency) Then
                .CurrencyCoordinator.DefinedCurrencyToRate() = acc.curDB.currency.GetRate(customer.CustomerAccount.Currency.CurrencyISOCode.Code)
            Else
                If Not customer.CustomerAccount.Currency.ThisIsBaseCurrency Then
                    .CurrencyCoordinator.DefinedCurrencyFromRate() = acc.curDB.currency.GetRate(customer.CustomerAccount.Currency.CurrencyISOCode.Code)
                End If
            End If
            .ChequeToAccountCurrencyRate.Copy(.CurrencyCoordinator.CalculateCurrencyRates())
        End With
    End Sub

    ''' <summary>
    ''' Looks up the cash book bank by Reference and rejects it when its currency differs from the
    ''' customer's. This means a GBP customer cannot be paid into a bank resolved as a EUR account.
    ''' </summary>
    Private Function Set_Bank_Payment_Instrument_Bank(bankAccountCode As String) As Boolean
        Dim bankAccounts As Sage.Accounting.CashBook.Banks = Sage.Accounting.CashBook.BanksFactory.Factory.CreateNew
        bankAccounts.Query.Filters.Add(New Sage.ObjectStore.Filter("Reference", bankAccountCode))
        bankAccounts.Find()

        If Not IsNothing(bankAccounts.First) Then
            SalesBankPaymentInstrument.Bank = bankAccounts.First
            If SalesBankPaymentInstrument.Bank.AccountSYSCurrencyID <> custSYSCurrencyID Then
                ErrorTxt = "Account Currency " & acc.curDB.currency.GetCodeByID(custSYSCurrencyID) & " does Not match bank account code '" & bankAccountCode & "'"
                Return False
            End If
        Else
            ErrorTxt = "Cannot find cashbook bank account ref '" & bankAccountCode & "'"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fetches the customer and resolves the bank code. An override code is only validated, while a
    ''' list lookup uses the customer's currency ISO code. Either way, the resolved code is stored
    ''' in bankAccountCode for the bank setter.
    ''' </summary>
    Private Function Set_Bank_Payment_Instrument_Customer(AcCode As String) As Boolean
        customer = CustomerFactory.Factory.Fetch(AcCode)

        If Not customer Is Nothing Then
            SalesBankPaymentInstrument.Customer = customer
            custSYSCurrencyID = customer.CustomerAccount.Currency.SYSCurrencyID

            If bankAccountCodeOveride <> "" Then
                bankAccountCode = bankAccountCodeOveride

                Dim stReturn As String = ""
                If Not acc.curDB.gl.lookup.bankAccount.validate(bankAccountCode, stReturn, False) Then
                    ErrorTxt = "Bank Account code is invalid '" & bankAccountCode & "'"
                    Return False
                End If
            Else
                Dim account_currency_ISO_Code As String = acc.curDB.currency.GetCodeByID(custSYSCurrencyID)
                bankAccountCode = getBankFromList(account_currency_ISO_Code)
                ' "#INVALID" is the marker getBankFromList returns when the currency has no entry
                ' in the list.
                If bankAccountCode = "#INVALID" Then
                    ErrorTxt = "Account Currency " & account_currency_ISO_Code & " is not specified in Bank Account list in settings '" & bankAccountCode_List & "'"
                    Return False
                End If
                Dim stReturn As String = ""
                If Not acc.curDB.gl.lookup.bankAccount.validate(bankAccountCode, stReturn, False) Then
                    ErrorTxt = "Bank Account list in settings has invalid Bank code '" & bankAccountCode & "' in '" & bankAccountCode_List & "' should be like GBP,1,EUR,2,USD,3"
                    Return False
                End If
            End If

        Else
            ErrorTxt = "Cannot find customer account ref '" & AcCode & "'"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Works in the same sequence as the payment-on-account creator, but builds a sales bank
    ''' receipt instrument. Field state and error handling are shared in the same way.
    ''' </summary>
    Private Function Create_Sales_Cashbook_Bank_Receipt_Instrument() As Boolean
        Create_Sales_Cashbook_Bank_Receipt_Instrument = False
        Try
            salesBankReceiptInstrument = SalesBankReceiptInstrumentFactory.Factory.CreateNew
            If Not Set_Bank_Receipt_Instrument_Customer(custAccountCode) Then
                Exit Function
            End If
            If Not Set_Bank_Receipt_Instrument_Bank(bankAccountCode) Then
                Exit Function
            End If

            salesBankReceiptInstrument.SuppressExceedsCreditLimitException = True
            salesBankReceiptInstrument.NoTransactionsWarningProcessed = True
            salesBankReceiptInstrument.InstrumentDate = recieptDate
            salesBankReceiptInstrument.InstrumentNo = Strings.Left(Ref, 20)
            salesBankReceiptInstrument.SecondReferenceNo = Strings.Left(Ref2, 20)
            Set_Bank_Receipt_Instrument_Exchange_Rate()
            salesBankReceiptInstrument.NetValue = allocationTotal
            salesBankReceiptInstrument.Update()
            'get posted ids of transaction
            Receipt_URN = salesBankReceiptInstrument.PostingReference.URN
            Receipt_SLPostedCustomerTranID_List = salesBankReceiptInstrument.ActualPostedAccountEntryID
        Catch ex As Exception
            ErrorTxt = ex.Message
            Return False
        End Try

        Create_Sales_Cashbook_Bank_Receipt_Instrument = True
    End Function

    ''' <summary>
    ''' Same lookup and currency check as Set_Bank_Payment_Instrument_Bank, but it assigns the bank
    ''' to the receipt instrument.
    ''' </summary>
    Private Function Set_Bank_Receipt_Instrument_Bank(bankAccountCode As String) As Boolean
        Dim bankAccounts As Sage.Accounting.CashBook.Banks = Sage.Accounting.CashBook.BanksFactory.Factory.CreateNew
        bankAccounts.Query.Filters.Add(New Sage.ObjectStore.Filter("Reference", bankAccountCode))
        bankAccounts.Find()

        If Not IsNothing(bankAccounts.First) Then
            salesBankReceiptInstrument.Bank = bankAccounts.First
            If salesBankReceiptInstrument.Bank.AccountSYSCurrencyID <> custSYSCurrencyID Then
                ErrorTxt = "Account Currency " & acc.curDB.currency.GetCodeByID(custSYSCurrencyID) & " does Not match bank account code '" & bankAccountCode & "'"
                Return False
            End If
        Else
            ErrorTxt = "Cannot find cashbook bank account ref '" & bankAccountCode & "'"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same resolution rules as Set_Bank_Payment_Instrument_Customer, but it sets the customer on
    ''' the receipt instrument.
    ''' </summary>
    Private Function Set_Bank_Receipt_Instrument_Customer(AcCode As String) As Boolean
        customer = CustomerFactory.Factory.Fetch(AcCode)

        If Not customer Is Nothing Then
            salesBankReceiptInstrument.Customer = customer
            custSYSCurrencyID = customer.CustomerAccount.Currency.SYSCurrencyID
            If bankAccountCodeOveride <> "" Then
                bankAccountCode = bankAccountCodeOveride

                Dim stReturn As String = ""
                If Not acc.curDB.gl.lookup.bankAccount.validate(bankAccountCode, stReturn, False) Then
                    ErrorTxt = "Bank Account code is invalid '" & bankAccountCode & "'"
                    Return False
                End If
            Else
                Dim account_currency_ISO_Code As String = acc.curDB.currency.GetCodeByID(custSYSCurrencyID)
                bankAccountCode = getBankFromList(account_currency_ISO_Code)
                If bankAccountCode = "#INVALID" Then
                    ErrorTxt = "Account Currency " & account_currency_ISO_Code & " is not specified in Bank Account list in settings '" & bankAccountCode_List & "'"
                    Return False
                End If
                Dim stReturn As String = ""
                If Not acc.curDB.gl.lookup.bankAccount.validate(bankAccountCode, stReturn, False) Then
                    ErrorTxt = "Bank Account list in settings has invalid Bank code '" & bankAccountCode & "' in '" & bankAccountCode_List & "' should be like GBP,1,EUR,2,USD,3"
                    Return False
                End If
            End If
        Else
            ErrorTxt = "Cannot find customer account ref '" & AcCode & "'"
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same rate selection as the payment instrument: euro uses the To rate and other non-base
    ''' currencies use the From rate, followed by the copy of the calculated rates.
    ''' </summary>
    Private Sub Set_Bank_Receipt_Instrument_Exchange_Rate()
        With salesBankReceiptInstrument
            If (customer.CustomerAccount.Currency.ThisIsEuroCurrency) Then
                .CurrencyCoordinator.DefinedCurrencyToRate() = acc.curDB.currency.GetRate(customer.CustomerAccount.Currency.CurrencyISOCode.Code)
            Else
                If Not customer.CustomerAccount.Currency.ThisIsBaseCurrency Then
                    .CurrencyCoordinator.DefinedCurrencyFromRate() = acc.curDB.currency.GetRate(customer.CustomerAccount.Currency.CurrencyISOCode.Code)
                End If
            End If
            .ChequeToAccountCurrencyRate.Copy(.CurrencyCoordinator.CalculateCurrencyRates())
        End With
    End Sub

    ''' <summary>
    ''' Used when the cash book is disabled or nominal posting is forced. The bank side is a nominal
    ''' account taken from NomainlCodeIfNoCashBook_List instead of a cash book bank.
    ''' </summary>
    Private Function Create_Sales_Nominal_Bank_Payment_Instrument() As Boolean
        Try
            Create_Sales_Nominal_Bank_Payment_Instrument = False
            salesNominalBankPaymentInstrument = SalesNominalBankPaymentInstrumentFactory.Factory.CreateNew
            If Not Set_Nominal_Bank_Payment_Instrument_Customer(custAccountCode) Then
                Exit Function
            End If
            ' Depends on the customer setter above having filled NomainlCodeIfNoCashBook.
            If Not Set_Nominal_Bank_Payment_Instrument_Nominal(NomainlCodeIfNoCashBook) Then
                Exit Function
            End If

            salesNominalBankPaymentInstrument.SuppressExceedsCreditLimitException = True
            salesNominalBankPaymentInstrument.NoTransactionsWarningProcessed = True
            salesNominalBankPaymentInstrument.InstrumentDate = recieptDate
            salesNominalBankPaymentInstrument.InstrumentNo = Strings.Left(Ref, 20)

            ' On this path the second reference is cut to 10 characters, not 20.
            salesNominalBankPaymentInstrument.SecondReferenceNo = Strings.Left(Ref2, 10)
            Set_Nominal_Bank_Payment_Instrument_Exchange_Rate()
            salesNominalBankPaymentInstrument.NetValue = allocationTotal
            salesNominalBankPaymentInstrument.Update()
            'get posted ids of transaction
            Receipt_URN = salesNominalBankPaymentInstrument.PostingReference.URN
            Receipt_SLPostedCustomerTranID_List = salesNominalBankPaymentInstrument.ActualPostedAccountEntryID

        Catch ex As Exception
            ErrorTxt = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The nominal code always comes from NomainlCodeIfNoCashBook_List by currency;
    ''' bankAccountCodeOveride is not consulted. For example, a USD customer with the list
    ''' "GBP,16800,USD,16602" resolves to 16602.
    ''' </summary>
    Private Function Set_Nominal_Bank_Payment_Instrument_Customer(AcCode As String) As Boolean
        customer = CustomerFactory.Factory.Fetch(AcCode)

        If Not customer Is Nothing Then
            salesNominalBankPaymentInstrument.Customer = customer
            custSYSCurrencyID = customer.CustomerAccount.Currency.SYSCurrencyID

            Dim account_currency_ISO_Code As String = acc.curDB.currency.GetCodeByID(custSYSCurrencyID)
            NomainlCodeIfNoCashBook = getGLFromList(account_currency_ISO_Code)
            If NomainlCodeIfNoCashBook = "#INVALID" Then
                ErrorTxt = "Account Currency " & account_currency_ISO_Code & " is not specified in Nominal list in settings '" & NomainlCodeIfNoCashBook_List & "'"
                Return False
            End If
            Dim strReturn As String = ""
            If Not acc.curDB.gl.validate(NomainlCodeIfNoCashBook, strReturn, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") Then
                ErrorTxt = "Nominal list in settings has invalid Nominal code '" & NomainlCodeIfNoCashBook & "' in '" & NomainlCodeIfNoCashBook_List & "' should be like GBP,16800,USD,16602,EUR,16601"
                Return False
            End If
        Else
            ErrorTxt = "Cannot find customer account ref '" & AcCode & "'"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A plain code is matched with empty cost centre and department filters. A code containing "/"
    ''' is split by successive ExtractCode calls on the same string into reference, cost centre and
    ''' department, in that order. The matched nominal's specification is copied onto the
    ''' instrument.
    ''' </summary>
    Private Function Set_Nominal_Bank_Payment_Instrument_Nominal(NOMINAL_CODE As String) As Boolean
        Dim COSTCENTRECODE As String = ""
        Dim DEPARTMENTCODE As String = ""

        If (InStr(NOMINAL_CODE, "/") > 0) Then
            ' Appends a trailing slash so the final part ends with the same delimiter as the
            ' earlier parts.
            Dim str As String = NOMINAL_CODE & "/"
            NOMINAL_CODE = Globals.Tools.Text.ExtractCode(str, True, "/")
            COSTCENTRECODE = Globals.Tools.Text.ExtractCode(str, True, "/")
            DEPARTMENTCODE = Globals.Tools.Text.ExtractCode(str, True, "/")
        End If
        Dim nominalAccounts As Sage.Accounting.NominalLedger.NominalCodes = Sage.Accounting.NominalLedger.NominalCodesFactory.Factory.CreateNew
        nominalAccounts.Query.Filters.Add(New Sage.ObjectStore.Filter("Reference", NOMINAL_CODE))
        nominalAccounts.Query.Filters.Add(New Sage.ObjectStore.Filter("CostCentreCode", COSTCENTRECODE))
        nominalAccounts.Query.Filters.Add(New Sage.ObjectStore.Filter("DepartmentCode", DEPARTMENTCODE))
        nominalAccounts.Find()

        If Not IsNothing(nominalAccounts.First.NominalSpecification) Then
            salesNominalBankPaymentInstrument.BankNominalSpecification.Copy(nominalAccounts.First.NominalSpecification)
        Else
            ErrorTxt = "Cannot find nominal account ref '" & NOMINAL_CODE & "'"
            Return False
        End If
        Return True
    End Function

    Private Sub Set_Nominal_Bank_Payment_Instrument_Exchange_Rate()
        With salesNominalBankPaymentInstrument
            If (customer.CustomerAccount.Currency.ThisIsEuroCurrency) Then
                .CurrencyCoordinator.DefinedCurrencyToRate() = acc.curDB.currency.GetRate(customer.CustomerAccount.Currency.CurrencyISOCode.Code)

            Else
                If Not customer.CustomerAccount.Currency.ThisIsBaseCurrency Then
                    .CurrencyCoordinator.DefinedCurrencyFromRate() = acc.curDB.currency.GetRate(customer.CustomerAccount.Currency.CurrencyISOCode.Code)
                End If

            End If

            .ChequeToAccountCurrencyRate.Copy(.CurrencyCoordinator.CalculateCurrencyRates())
        End With
    End Sub

    ''' <summary>
    ''' Public, so it can also be called on its own. It then needs custAccountCode, the two
    ''' allocation lists, allocationTotal and Receipt_SLPostedCustomerTranID_List to be set
    ''' beforehand.
    ''' </summary>
    Public Function PostAllocation() As Boolean
        Dim d_Customer As Customer = CustomerFactory.Factory.Fetch(custAccountCode)
        If IsNothing(d_Customer) Then
            ErrorTxt = "Cannot find customer ref '" & custAccountCode & "'"
            Return False
        End If

        salesAllocation = SalesAllocationAdjustmentFactory.Factory.CreateNew
        ' Registers SalesAllocation_Warnings so that specific warnings raised during Validate or
        ' Allocate are answered automatically.
        AddHandler salesAllocation.Warnings, AddressOf SalesAllocation_Warnings
        salesAllocation.Customer = d_Customer
        salesAllocation.AllocationDate = recieptDate

        'Adding the debits first
        Dim lasInvoice_NumberArray As String() = allocateTo_SLPostedCustomerTranID_List.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim iFilter As Sage.ObjectStore.InFilter
        ' Selects the debit entries whose SLPostedCustomerTranID is in the caller's list. IDs that
        ' match nothing are simply absent from the result.
        iFilter = Sage.ObjectStore.InFilter.CreateNew("SLPostedCustomerTranID", Sage.Common.Expressions.InOperator.In, lasInvoice_NumberArray)
        salesAllocation.DebitEntries.Query.Filters.Add(iFilter)
        salesAllocation.DebitEntries.Find()
        ' Resets the allocation handler on the freshly found debit entries before any amounts are
        ' set.
        salesAllocation.ResetDebitAllocationHandler(salesAllocation.DebitEntries)
        Dim allocateAmountArray As String() = amountToAllocate_List.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim x As Long = 0
        Try
            For Each invoice As SalesAllocationEntryView In salesAllocation.DebitEntries
                ' Amounts are paired with entries by position in enumeration order, and negatives
                ' are made positive with Math.Abs. For example, with IDs "501,502" and amounts
                ' "100,-25", the first entry gets 100 and the second 25. If there are more entries
                ' than amounts, the index goes out of range and the Catch records the error.
                invoice.AllocateThisTime = Math.Abs(CDbl(allocateAmountArray(x)))
                x = x + 1
            Next

            'Add Credits after debits
            Dim bankAccountCodesArray As String() = Receipt_SLPostedCustomerTranID_List.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            ' The array holds the receipt's posted transaction IDs, not bank codes. This makes the
            ' newly posted receipt the credit side.
            iFilter = Sage.ObjectStore.InFilter.CreateNew("SLPostedCustomerTranID", Sage.Common.Expressions.InOperator.In, bankAccountCodesArray)
            salesAllocation.CreditEntries.Query.Filters.Add(iFilter)
            salesAllocation.CreditEntries.Find()
            salesAllocation.ResetCreditAllocationHandler(salesAllocation.CreditEntries)

            For Each credit As SalesAllocationEntryView In salesAllocation.CreditEntries
                ' Each matching credit entry is given the whole absolute total, so the receipt is
                ' allocated in full against the debits.
                credit.AllocateThisTime = Math.Abs(allocationTotal)
            Next
            ' Validate runs before Allocate. Warnings raised along the way go to
            ' SalesAllocation_Warnings.
            salesAllocation.Validate()
            salesAllocation.Allocate()
        Catch ex As Exception
            ErrorTxt = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Responds to two specific Sage exceptions. Ex10279Exception triggers ReduceCreditAllocations
    ''' and Ex10280Exception triggers GenerateDiscountInstrument. Any other warning is left alone,
    ''' and errors inside this handler are only written to debug output.
    ''' </summary>
    Private Sub SalesAllocation_Warnings(sender As Object, args As WarningArgs)
        Try
            Dim se As SageAccountingException = TryCast(args.ExceptionFailureIndicator.FailureException, SageAccountingException)
            If TypeOf se Is Ex10279Exception Then
                salesAllocation.TradingAllocationAdjustmentHelper.ReduceCreditAllocations()
            ElseIf TypeOf se Is Ex10280Exception Then
                salesAllocation.GenerateDiscountInstrument()
            End If
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads bankAccountCode_List as currency/code pairs and returns the element right after the
    ''' first exact match of the currency. For example, "EUR" in "GBP,1,EUR,2,USD,3" gives "2". If
    ''' the currency is missing, or is the last element, the result is "#INVALID".
    ''' </summary>
    Public Function getBankFromList(currenctCodeToGet As String) As String
        Dim bankAccountCode As String = "#INVALID"
        Dim curBanksArray As String() = bankAccountCode_List.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim foundCurrencyCode As Boolean = False

        For Each currentCurrencyCode In curBanksArray
            If foundCurrencyCode = True Then
                bankAccountCode = currentCurrencyCode
                Exit For
            End If
            If currenctCodeToGet = currentCurrencyCode Then
                foundCurrencyCode = True
                'get bank account code next in array
            End If
        Next
        Return bankAccountCode
    End Function


    ''' <summary>
    ''' Same pair scan over NomainlCodeIfNoCashBook_List. For example, "USD" in
    ''' "GBP,16800,USD,16602,EUR,16601" gives "16602". A returned value may also carry "/cost
    ''' centre/department" parts for the nominal setter to split.
    ''' </summary>
    Public Function getGLFromList(currenctCodeToGet As String) As String
        Dim bankAccountCode As String = "#INVALID"
        Dim curBanksArray As String() = NomainlCodeIfNoCashBook_List.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim foundCurrencyCode As Boolean = False

        For Each currentCurrencyCode In curBanksArray
            If foundCurrencyCode = True Then
                bankAccountCode = currentCurrencyCode
                Exit For
            End If
            If currenctCodeToGet = currentCurrencyCode Then
                foundCurrencyCode = True
                'get bank account code next in array
            End If
        Next
        Return bankAccountCode
    End Function
End Class
