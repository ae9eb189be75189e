' Shows one customer's or supplier's ledger in a form, using the Sage accounting API. The first
' Timer1 tick does one-time setup: it resolves the account key if needed, fills the aged balance
' summary, then calls QueryDataToDisplay. For customers, QueryDataToDisplay loads tab 0 (posted
' sales transactions) or the other tab (sales orders) on the first visit to that tab. Toggling
' CheckOS reloads the current tab. Selecting a header row fills a detail list: nominal splits for
' transactions, found by the URN in column 8, or order lines, found by the document number in
' column 0. For suppliers, both tabs are removed and only the HTML summary is shown.
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.SalesLedger.Views
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.SOP
Imports Sage.Accounting.PurchaseLedger
Imports Sage.ObjectStore
Imports System.Runtime.InteropServices

Public Class frmShowLedger

    ''' <summary>
    ''' Per-tab load flags: GotInvoices covers tab 0 and GotOrders covers the other tab. Once a flag
    ''' is True, QueryDataToDisplay skips that tab unless a reload is forced.
    ''' </summary>
    Dim GotOrders, GotInvoices As Boolean

    ''' <summary>
    ''' Becomes True only at the end of the first Timer1 tick, so CheckOS changes made before then
    ''' do not start a query.
    ''' </summary>
    Dim hasbeenInitialised As Boolean = False
    ''' <summary>
    ''' AccCode, AccDbKey and IsCustomer are set by the caller before the timer fires. An AccDbKey
    ''' of 0 makes the tick look the key up from AccCode.
    ''' </summary>
    Public AccCode As String = ""
    Public AccDbKey As Long = 0
    Public IsCustomer As Boolean
    Dim AccAvailableCredit As Double = 0
    Dim AccCreditLimit As Double = 0
    Dim AccBalance As Double = 0


    Private Sub headersListView_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        splitsListView.Items.Clear()

    End Sub
    Private Sub closeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Me.Close()
    End Sub


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Turned off first so the setup below runs once per enabling of the timer.
        Timer1.Enabled = False

        ' With a nonzero key passed in, this block is skipped, so AccCreditLimit stays 0 and
        ' txtSummary is not filled.
        If AccDbKey = 0 Then

            If IsCustomer Then
                acc.curDB.customer.GetRecord(AccCode)
                AccDbKey = acc.curDB.customer.rec.SLCustomerAccount
                Dim custrec As SageLine200Customer.SageLine200CustomerCreditRec = acc.curDB.customer.credit.GetCustomerBalance(acc.curDB.customer.rec)
                AccCreditLimit = custrec.CreditLimit


                ' MonthBal(1) is the current month and MonthBal(2) to (4) are the older periods
                ' labelled ">1" to ">3". Every figure is formatted with DP_PriceMask.
                txtSummary.Text = "Balance:" & Format(custrec.Balance, acc.curDB.sysSettings.DP_PriceMask) & " " & "This month:" & Format(custrec.MonthBal(1), acc.curDB.sysSettings.DP_PriceMask) & " " & ">1:" & Format(custrec.MonthBal(2), acc.curDB.sysSettings.DP_PriceMask) & " " & ">2:" & Format(custrec.MonthBal(3), acc.curDB.sysSettings.DP_PriceMask) & " " & ">3:" & Format(custrec.MonthBal(4), acc.curDB.sysSettings.DP_PriceMask)

            Else

                acc.curDB.supplier.GetRecord(AccCode)
                AccDbKey = acc.curDB.supplier.rec.PLSupplierAccount
                Dim suprec As SageLine200Supplier.SageLine200SupplierCreditRec = acc.curDB.supplier.credit.GetSupplierBalance(acc.curDB.supplier.rec)
                AccCreditLimit = suprec.CreditLimit
                txtSummary.Text = "Balance:" & Format(suprec.Balance, acc.curDB.sysSettings.DP_PriceMask) & " " & "This month:" & Format(suprec.MonthBal(1), acc.curDB.sysSettings.DP_PriceMask) & " " & ">1:" & Format(suprec.MonthBal(2), acc.curDB.sysSettings.DP_PriceMask) & " " & ">2:" & Format(suprec.MonthBal(3), acc.curDB.sysSettings.DP_PriceMask) & " " & ">3:" & Format(suprec.MonthBal(4), acc.curDB.sysSettings.DP_PriceMask)

            End If

        End If

        ' Runs before hasbeenInitialised is set, so a CheckOS event raised during this first load
        ' cannot start a second query.
        QueryDataToDisplay()

        hasbeenInitialised = True

    End Sub

    ''' <summary>
    ''' Passing True forces a reload of the selected tab, whatever its load flag says.
    ''' </summary>
    Sub QueryDataToDisplay(Optional ByVal OSHasChnaged As Boolean = False)

        ' Any runtime error here, or one raised by a called routine and not caught there, resumes
        ' at the next statement, so a failed load can leave a list half filled instead of raising.
        On Error Resume Next

        Dim perform As Boolean = False
        If OSHasChnaged = True Then
            perform = True
        Else
            ' For example, the first visit to tab 0 with GotInvoices False loads data, while a
            ' later return to tab 0 does nothing.
            If TabControl1.SelectedIndex = 0 Then
                If GotInvoices = False Then
                    perform = True
                End If
            Else
                If GotOrders = False Then
                    perform = True
                End If
            End If
        End If


        If perform = True Then

            Dim Grouporders As Boolean

            ' The flag is set before the load runs, so a load that fails is not retried on a tab
            ' switch; only a CheckOS toggle forces it again.
            If TabControl1.SelectedIndex = 0 Then
                Grouporders = False
                GotInvoices = True
            Else
                Grouporders = True
                GotOrders = True
            End If

            Dim showOSOnly As Boolean = False
            showOSOnly = CheckOS.Checked

            If IsCustomer Then
                If Grouporders Then
                    CustomerGetSOHeaderTransactions(SOheadersListView)
                    SOheadersListView.Focus()
                    ' Selecting the first row raises SelectedIndexChanged, which fills the
                    ' matching detail list straight away.
                    If SOheadersListView.Items.Count > 0 Then SOheadersListView.Items(0).Selected = True
                Else
                    CustomerGetSIHeaderTransactions(headersListView)
                    headersListView.Focus()
                    If headersListView.Items.Count > 0 Then headersListView.Items(0).Selected = True
                End If
            Else

                ' Suppliers get no transaction or order tabs, only the summary panel.
                TabControl1.TabPages.Remove(TabPage1)
                TabControl1.TabPages.Remove(TabPage2)
                showSupplierDetails()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the customer's sales orders through SOPManageOrdersCoordinator into the given list.
    ''' Ticking CheckOS sets ShowCompleted to False. The coordinator is disposed in Finally even
    ''' when Populate fails, and exceptions only go to debug output.
    ''' </summary>
    Sub CustomerGetSOHeaderTransactions(ByVal headersListView As ListView)
        Dim coord As New SOPManageOrdersCoordinator
        Try
            Dim cust As Customer = CustomerFactory.Factory.Fetch(AccCode)

            ' Also refreshes the HTML summary panel for the same customer.
            showCustomerDetails(cust)

            coord.SingleCustomer = cust
            coord.ShowCompleted = Not CheckOS.Checked
            coord.DoArchived = False
            coord.Populate()

            headersListView.Items.Clear()

            If coord.DoArchived = False Then

                For Each order As SOPOrderItem In coord.OrderItems
                    CustomerGetSOHeaderAddLine(headersListView, order)
                Next

            Else

                For Each order As SOPOrderItem In coord.OrderItems
                    CustomerGetSOHeaderAddLine(headersListView, order)
                Next
            End If

        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        Finally
            coord.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Adds one row per order in this column order: document number, type label, date, customer
    ''' reference, value, status label. CustomerGetSOTransaction reads column 0 back as the document
    ''' number, so that column must stay first.
    ''' </summary>
    Sub CustomerGetSOHeaderAddLine(ByVal headersListView As ListView, ByVal item As SOPOrderItem)

        Dim doadd As Boolean = True

        If doadd Then
            Dim lvi As New ListViewItem
            lvi.Text = item.DocumentNo.ToString

            Dim strTyp As String
            ' Maps the numeric document type to a short label; any code not listed shows "N/A".
            Select Case item.DocumentType
                Case 9
                    strTyp = "CrdNo"
                Case 8
                    strTyp = "Invoice"
                Case 0
                    strTyp = "Order"
                Case 2
                    strTyp = "Proform"
                Case 3
                    strTyp = "Quote"
                Case 4
                    strTyp = "Repeat"
                Case 1
                    strTyp = "Return"
                Case 6
                    strTyp = "TaxCrd"
                Case 5
                    strTyp = "TaxInv"
                Case 7
                    strTyp = "TOrder"
                Case Else
                    strTyp = "N/A"
            End Select

            lvi.SubItems.Add(strTyp)
            lvi.SubItems.Add(item.DocumentDate.Date)
            lvi.SubItems.Add(item.TraderRefNo)
            lvi.SubItems.Add(Format(Convert.ToDouble(item.DocumentValue), acc.curDB.sysSettings.DP_PriceMask))
            Dim stat As String = ""

            ' Status codes 0 and 2 both show blank, and any code not listed shows "Complete".
            Select Case item.DocumentStatus
                Case 6
                    stat = "Printed"
                Case 5
                    stat = "Draft"
                Case 1
                    stat = "OnHold"
                Case 0
                    stat = ""
                Case 3
                    stat = "Dispute"
                Case 2
                    stat = ""
                Case 4
                    stat = "Cancel"
                Case Else
                    stat = "Complete"
            End Select

            lvi.SubItems.Add(stat)


            headersListView.Items.Add(lvi)
            lvi = Nothing

        End If

    End Sub
    ''' <summary>
    ''' Fills the list with the customer's posted sales transactions, filtered on CustomerID =
    ''' AccDbKey. The fetch and summary refresh run outside the Try, so their errors fall back to
    ''' the caller's On Error Resume Next.
    ''' </summary>
    Sub CustomerGetSIHeaderTransactions(ByVal headersListView As ListView)

        Dim cust As Customer = CustomerFactory.Factory.Fetch(AccCode)


        showCustomerDetails(cust)

        Dim transactions As TransactionEnquiryViews = New TransactionEnquiryViews
        ' Depends on AccDbKey having been set by the Timer1 tick.
        transactions.Query.Filters.Add(New Filter("CustomerID", AccDbKey))
        transactions.Query.Sorts.Add(New Sort("PostedDate", False))

        Dim showOSOnly As Boolean = CheckOS.Checked

        Try
            headersListView.Items.Clear()

            ' Sort it so that the most recent transactions are at the top
            Dim printedHeader As Boolean
            printedHeader = True
            For Each transaction As TransactionEnquiryView In transactions
                If showOSOnly = True Then
                    ' Outstanding-only keeps any nonzero balance, so negative outstanding values
                    ' such as credits are kept too.
                    If transaction.DocumentOutstandingValue <> 0 Then Call CustomerGetSIHeaderAddLine(headersListView, transaction)
                Else
                    Call CustomerGetSIHeaderAddLine(headersListView, transaction)
                End If
            Next
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        Finally
            transactions.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Columns are: 0 number, 1 type, 2 date, 3 second reference, 4 gross value, 5 status, 6
    ''' outstanding, 7 due date with day count, 8 URN. CustomerGetSITransation reads the URN from
    ''' index 8.
    ''' </summary>
    Sub CustomerGetSIHeaderAddLine(ByVal headersListView As ListView, ByVal item As TransactionEnquiryView)

        Dim doadd As Boolean = True

        If doadd Then
            Dim lvi As New ListViewItem

            lvi.Text = item.InstrumentNo

            Dim strTyp As String
            Select Case item.EntryType
                Case 9
                    strTyp = "CrdNo"
                Case 8
                    strTyp = "Invoice"
                Case 0
                    strTyp = "Order"
                Case 2
                    strTyp = "Proform"
                Case 3
                    strTyp = "Quote"
                Case 4
                    strTyp = "Invoice"
                Case 1
                    strTyp = "Return"
                Case 6
                    strTyp = "TaxCrd"
                Case 5
                    strTyp = "TaxInv"
                Case 7
                    strTyp = "TOrder"
                Case Else
                    strTyp = "N/A"
            End Select

            lvi.SubItems.Add(strTyp)
            lvi.SubItems.Add(item.InstrumentDate)
            lvi.SubItems.Add(item.SecondReferenceNo)
            lvi.SubItems.Add(Format(Convert.ToDouble(item.DocumentGrossValue), acc.curDB.sysSettings.DP_PriceMask))
            Dim stat As String = ""

            ' Status codes not listed leave the status column blank.
            Select Case item.DocumentStatus
                Case 1
                    stat = "Hold"
                Case 0
                    stat = ""
                Case 3
                    stat = "Dispute"
                Case 2
                    stat = "Complete"
                Case 4
                    stat = "Cancel"
            End Select

            lvi.SubItems.Add(stat)


            Dim OSValue As Double = Convert.ToDouble(item.DocumentOutstandingValue)

            lvi.SubItems.Add(Format(OSValue, acc.curDB.sysSettings.DP_PriceMask))

            If OSValue <> 0 Then
                ' Shows the days until due. For example, a due date 10 days ago gives DateDiff 10
                ' and shows "-10", while a due date in 5 days shows "5".
                lvi.SubItems.Add(item.DueDate.ToShortDateString & " - " & -DateDiff(DateInterval.Day, item.DueDate, Now))
            Else
                lvi.SubItems.Add("")
            End If

            ' Must stay the ninth sub-item so that SubItems(8) finds it.
            lvi.SubItems.Add(item.URN)


            headersListView.Items.Add(lvi)
            lvi = Nothing

        End If

    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Hides rather than closes, so the form instance and its loaded lists and flags remain
        ' available to the caller.
        Me.Hide()
    End Sub


    Private Sub frmShowLedger_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        ' Deactivate passes -1 and Load passes 0.
        LoadOrSaveFormText(-1)
    End Sub
    Private Sub frmShowLedger_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadOrSaveFormText(0)
    End Sub

    Sub LoadOrSaveFormText(ByVal SaveFlg As Integer)

        Dim strBaseRegName As String
        ' Builds the base settings name under settingsRegNameOnServer for this form.
        strBaseRegName = settingsRegNameOnServer & "\Settings\ShwLedger\"

    End Sub


    Private Sub CheckOS_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckOS.CheckedChanged

        ' Ignored until the first load has finished. After that, the selected tab is reloaded with
        ' the new outstanding-only setting.
        If hasbeenInitialised = True Then
            QueryDataToDisplay(True)
        End If
    End Sub


    Private Sub TabControl1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.Click

    End Sub

    Private Sub headersListView_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles headersListView.SelectedIndexChanged
        CustomerGetSITransation()
    End Sub
    ''' <summary>
    ''' Rebuilds splitsListView from the selected transaction row. With no selection, or a blank
    ''' URN, the list is left empty.
    ''' </summary>
    Sub CustomerGetSITransation()

        splitsListView.Items.Clear()
        Dim Ref As String = ""

        For Each lvi As ListViewItem In headersListView.SelectedItems
            ' With several rows selected, the URN of the last one wins.
            Ref = lvi.SubItems(8).Text   'Get Ref link
        Next

        If Ref = "" Then Exit Sub

        Try

            ' Re-queries the posted entry by its URN. A Nothing result means no match, and nothing
            ' is listed.
            Dim item As PostedSalesAccountEntry = CustomerGetSIGetCustomerAndInvoice(Ref)

            If Not item Is Nothing Then
                Dim td As TradingAccountEntryDrillDown = item.TradingTransactionDrillDown


                For Each itm As NominalAccountEntryView In td.NominalEntries

                    Dim tempLvi As New ListViewItem

                    Dim Cc As String = itm.AccountCostCentre
                    Dim Dp As String = itm.AccountDepartment
                    Dim Nmnl As String = itm.AccountNumber
                    ' For example, account "4000" with no cost centre and department "SAL" gives
                    ' "4000//SAL". Account numbers with neither part show alone.
                    If Cc <> "" Or Dp <> "" Then
                        tempLvi.Text = Nmnl & "/" & Cc & "/" & Dp
                    Else
                        tempLvi.Text = Nmnl
                    End If

                    ' The goods value is in base currency and formatted with DP_PriceMask.
                    tempLvi.SubItems.Add(Format(Convert.ToDouble(itm.GoodsValueInBaseCurrency), acc.curDB.sysSettings.DP_PriceMask))

                    tempLvi.SubItems.Add(itm.AccountName)
                    tempLvi.SubItems.Add(itm.Narrative)


                    splitsListView.Items.Add(tempLvi)

                    tempLvi = Nothing
                Next
            End If

        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Fetches the customer again by AccCode, filters its posted entries on URN, runs Find and
    ''' returns the first match.
    ''' </summary>
    Public Function CustomerGetSIGetCustomerAndInvoice(ByVal Ref As String) As PostedSalesAccountEntry

        Dim cust As Customer = CustomerFactory.Factory.Fetch(AccCode)
        Dim sales As PostedSalesAccountEntries = cust.CustomerAccount.PostedEntries

        sales.Query.Filters.Add(New Filter("URN", Ref))
        sales.Find()

        Return sales.First

    End Function

    ''' <summary>
    ''' Rebuilds the given lines list from the order selected in SOheadersListView. It finds the
    ''' order by the document number in column 0 and adds each of its lines. Errors only go to debug
    ''' output.
    ''' </summary>
    Sub CustomerGetSOTransaction(ByVal LinesListView As ListView)
        LinesListView.Items.Clear()
        Dim Ref As String = ""

        For Each lvi As ListViewItem In SOheadersListView.SelectedItems
            Ref = lvi.SubItems(0).Text   'Get Ref link
        Next

        If Ref = "" Then Exit Sub

        Try
            Dim item As SOPOrderReturnLine
            Dim soc As New SOPOrderItems


            soc.Query.Filters.Add(New Filter("DocumentNo", Ref))
            soc.Find()

            ' Only the first order with that document number is used.
            Dim item2 As SOPOrderItem = soc.First
            If IsNothing(item2) = False Then
                For Each item In item2.Order.Lines
                    CustomerGetSOTransactionAddToLine(LinesListView, item)
                Next
            End If
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Adds one row per order line: type label, item code, description, quantity, unit price, tax,
    ''' total and allocated quantity. Zero values show as blank cells, and quantities use
    ''' DP_StockQtyMask while money uses DP_PriceMask.
    ''' </summary>
    Sub CustomerGetSOTransactionAddToLine(ByVal LinesListView As ListView, ByVal line As SOPOrderReturnLine)

        Dim lvi As New ListViewItem

        Dim lTyp As String
        ' Maps the numeric line type to a label; codes not listed show "N/A".
        Select Case line.LineType
            Case 2
                lTyp = "Chrg"
            Case 3
                lTyp = "Comment"
            Case 1
                lTyp = "Free"
            Case 0
                lTyp = "Std"
            Case Else
                lTyp = "N/A"
        End Select
        lvi.Text = lTyp
        lvi.SubItems.Add(line.ItemCode)
        lvi.SubItems.Add(line.ItemDescription)
        If line.LineQuantity <> 0 Then
            lvi.SubItems.Add(Format(Convert.ToDouble(line.LineQuantity), acc.curDB.sysSettings.DP_StockQtyMask))
        Else
            lvi.SubItems.Add("")
        End If
        If line.UnitSellingPrice <> 0 Then
            lvi.SubItems.Add(Format(Convert.ToDouble(line.UnitSellingPrice), acc.curDB.sysSettings.DP_PriceMask))
        Else
            lvi.SubItems.Add("")
        End If
        If line.LineTaxValue <> 0 Then
            lvi.SubItems.Add(Format(Convert.ToDouble(line.LineTaxValue), acc.curDB.sysSettings.DP_PriceMask))
        Else
            lvi.SubItems.Add("")
        End If

        If line.LineTotalValue <> 0 Then
            lvi.SubItems.Add(Format(Convert.ToDouble(line.LineTotalValue), acc.curDB.sysSettings.DP_PriceMask))
        Else
            lvi.SubItems.Add("")
        End If

        If line.AllocatedQuantity <> 0 Then
            lvi.SubItems.Add(Format(Convert.ToDouble(line.AllocatedQuantity), acc.curDB.sysSettings.DP_StockQtyMask))
        Else
            lvi.SubItems.Add("")
        End If


        LinesListView.Items.Add(lvi)
        lvi = Nothing

    End Sub

    Private Sub SOheadersListView_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SOheadersListView.SelectedIndexChanged
        ' Fills SoLines from the newly selected order.
        CustomerGetSOTransaction(SoLines)
    End Sub


    Private Sub txtSummary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSummary.Click

    End Sub


    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged

        ' Called without forcing, so a tab loads only on its first visit.
        QueryDataToDisplay()

    End Sub

    ''' <summary>
    ''' Renders the customer summary as HTML in WebBrowser1. The credit limit comes from
    ''' AccCreditLimit, which the Timer1 tick sets.
    ''' </summary>
    Sub showCustomerDetails(ByVal customer As Sage.Accounting.SalesLedger.Customer)
        Dim summary As New HTMLSummary()

        With summary
            .AppendLineWithTitle("Account:", AccCode & ", " & customer.Name)
            .AppendLineWithTitle("Credit Limit:", AccCreditLimit)

            .AppendLineWithTitle("Country Code:", customer.CountryCode.Code & " " & customer.CountryCode.Name)

            ' The note after the tax code shows whether the default tax code is used or the code
            ' is taken from the stock record.
            If customer.UseTaxCodeAsDefault Then
                .AppendLineWithTitle("Tax Code:", customer.DefaultTaxCode.Code & " " & customer.DefaultTaxCode.Name & " (Use this default)")
            Else
                .AppendLineWithTitle("Tax Code:", customer.DefaultTaxCode.Code & " " & customer.DefaultTaxCode.Name & " (Get from Stock rec)")
            End If

            ' Band and discount IDs from the customer account are turned into names through the
            ' lookups under acc.curDB.priceBook.
            .AppendLineWithTitle("Price Band:", acc.curDB.priceBook.lookup.priceBands.GetNameByID(customer.CustomerAccount.PriceBandID))
            .AppendLineWithTitle("Discount Group:", acc.curDB.priceBook.lookup.orderValueDiscounts.GetNameByID(customer.CustomerAccount.OrderValueDiscountDbKey))
            .AppendLineWithTitle("Order Val Disc:", acc.curDB.priceBook.lookup.orderValueDiscounts.GetNameByID(customer.CustomerAccount.OrderValueDiscountDbKey))
            WebBrowser1.DocumentText = "<font face='Arial'>" & .GetText & "</font>"
        End With
    End Sub


    ''' <summary>
    ''' Fetches the supplier by AccCode and renders its summary, including the payment group code
    ''' and name, into WebBrowser1. It uses the same HTMLSummary layout as the customer summary.
    ''' </summary>
    Public Sub showSupplierDetails()
        Dim summary As New HTMLSummary()

        Dim sup As Supplier = SupplierFactory.Factory.Fetch(AccCode)

        With summary
            .AppendLineWithTitle("Account:", AccCode & ", " & sup.Name)
            .AppendLineWithTitle("Credit Limit:", AccCreditLimit)
            .AppendLineWithTitle("Country Code:", sup.CountryCode.Code & " " & sup.CountryCode.Name)
            .AppendLineWithTitle("Tax Code:", sup.DefaultTaxCode.Code & " " & sup.DefaultTaxCode.Name)
            .AppendLineWithTitle("Payment Group:", acc.curDB.custsuppLookup.payGroup.GetCodeAndNameByCode(sup.SupplierPaymentGroup.PaymentGroup.Code))
            WebBrowser1.DocumentText = "<font face='Arial'>" & .GetText & "</font>"
        End With
    End Sub


End Class
