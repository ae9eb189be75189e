' Fills a Windows Forms ListView with Sage accounting documents (sales orders, sales invoices and
' credits, pro formas, quotes and purchase orders), picked by customer, supplier, stock item,
' document number or range, customer order number or date range. Each query routine records an
' error position and builds a Sage coordinator. It maps the caller's criteraRec and query type
' onto that coordinator's filters, rebuilds the list's columns through a Configure_List routine,
' calls Populate, and passes each result row to an AddLine routine that turns it into a
' ListViewItem. All loops stop at the record's row limit and all but the pro forma loop pump
' Windows messages every few hundred rows so the public stopFlg can end them; each writes the
' number of rows added back to criteria.resultCount. processToAndFrom turns a typed number or dash
' range into ten-digit bounds, and aboveOrderNoTo drops order rows above the upper bound.
Imports Sage.Accounting.SOP
Imports Sage.Accounting.OrderProcessing
Imports Sage.Accounting.POP
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.Stock
Imports Sage.Accounting.Common
Imports Sage.Accounting.SalesLedger
Imports System.Windows.Forms

''' <summary>
''' Holds the search state shared by every query on one instance: SingleTransaction and stopFlg are
''' read while a search runs, and the column width constants and checkForStop apply to every list
''' layout and loop.
''' </summary>
Public Class editTransToList
    ''' <summary>
    ''' The query routines switch on all, byCustomer, byRefNo and byCustRefNo only; any other value
    ''' matches no Case and leaves just the status and archive flags set before Populate.
    ''' </summary>
    Public Enum queryCriteriaEnum
        byCustomer
        bySupplier
        byStock
        byRefNo
        byCustRefNo
        all
    End Enum
    Public isCustomer As Boolean = False
    Public Enum transTypeEnum
        none
        Quote
        ProForma
        Invoice
        SalesOrder
        PurchaseOrder
    End Enum
    Public transType As transTypeEnum = transTypeEnum.none
    ''' <summary>
    ''' When True, every Configure_List routine turns off checkboxes and multi-select, whatever the
    ''' query found.
    ''' </summary>
    Public SingleTransaction As Boolean = False
    ''' <summary>
    ''' Read only after Application.DoEvents inside the result loops, so code that runs while
    ''' messages are pumped can set it to end a search early; nothing here resets it to False.
    ''' </summary>
    Public stopFlg As Boolean = False
    ''' <summary>
    ''' Criteria passed into each query and also used to return the row count, so the caller keeps
    ''' the same instance to read resultCount afterwards.
    ''' </summary>
    Class criteraRec
        Public fromDate As Date
        Public toDate As Date
        ''' <summary>
        ''' When True, fromDate and toDate become the coordinator's document date range, but only
        ''' for the all and byCustomer query types.
        ''' </summary>
        Public InpAndChk As Boolean = False
        ''' <summary>
        ''' Drives the completed filter differently per coordinator: ShowCompleted for orders, a
        ''' status filter without Complete for invoices, ShowComplete for pro formas and quotes.
        ''' </summary>
        Public InpCompletedChk As Boolean = False
        ''' <summary>
        ''' Sets DoArchived on order coordinators, which then choose the archived item collection;
        ''' invoice, pro forma and quote queries ignore it.
        ''' </summary>
        Public InpArchivedChk As Boolean = False
        Public InpLimitChk As Boolean = False
        ''' <summary>
        ''' Used only when InpLimitChk is True; the test runs after a row is added and uses "&gt;",
        ''' so a limit of 100 stops the loop after the 101st row.
        ''' </summary>
        Public InpLimit As Long = 100
        ''' <summary>
        ''' Overwritten with the number of rows added when a query finishes; if an exception is
        ''' caught first it keeps its earlier value, 100 on a new record.
        ''' </summary>
        Public resultCount As Long = 100
    End Class
    ''' <summary>
    ''' Column widths in pixels for the shared layouts; the first column holds the key text and a
    ''' checkbox when checkboxes are on.
    ''' </summary>
    Const col_Id As Integer = 20
    Const col_DocumentNo As Integer = 100
    Const col_DocumentDate As Integer = 70
    Const col_DocumentType As Integer = 50
    Const col_DocumentStatus As Integer = 85
    Const col_AccountReference As Integer = 70
    Const col_AccountName As Integer = 120
    Const col_TraderRefNo As Integer = 120
    Const col_DocumentValue As Integer = 70
    ''' <summary>
    ''' Rows processed between message pumps: StopCount must exceed 200, so DoEvents runs on every
    ''' 201st row counted.
    ''' </summary>
    Const checkForStop As Integer = 200

    '
    '   Sales Orders
    '
    Sub SOP_by_StockItem(ByVal list1 As ListView, ByVal StkCode As String, ByVal criteria As criteraRec)

        ' Stored in the global error position so the catch block's message can say which routine
        ' failed.
        Globals.LastErrorPosition2 = "SOP_by_StockItem sage 1"
        ' Created before Try so the Finally block can dispose it on every exit path, including
        ' exceptions.
        Dim mgrSOPcoordinator As New Sage.Accounting.SOP.SOPManageStockItemsCoordinator
        Try
            'configure List
            SOP_by_Customer_Configure_List(list1, False, True)


            Dim Stkitems As New Sage.Accounting.Stock.StockItems
            ' The stock item is looked up by its code from a new StockItems collection and set as
            ' the coordinator's single item, so Populate returns only documents that hold this
            ' item.
            Dim stk As Sage.Accounting.Stock.StockItem : stk = Stkitems.Item(StkCode)
            mgrSOPcoordinator.SingleStockItem = stk


            '   Create Select Parameters
            mgrSOPcoordinator.ShowCompleted = criteria.InpCompletedChk
            mgrSOPcoordinator.DoArchived = criteria.InpArchivedChk

            ' Filters must all be set before Populate, which fills OrderReturnItems or
            ' ArchivedOrderReturnItems according to DoArchived.
            mgrSOPcoordinator.Populate()

            Dim count As Long = 0
            Dim StopCount As Long = 0
            ' The coordinator holds live and archived results in separate collections; DoArchived,
            ' copied from InpArchivedChk, chooses which one is read.
            If mgrSOPcoordinator.DoArchived = False Then
                For Each [single] As Sage.Accounting.SOP.SOPOrderReturnItem In mgrSOPcoordinator.OrderReturnItems
                    ' The stock-item coordinator also returns other document types, so only Order
                    ' rows are listed; the others still advance the stop counter below.
                    If [single].DocumentType = Sage.Accounting.SOP.SOPDocumentTypeEnum.Order Then
                        ' With completed orders requested, every order row is added; otherwise
                        ' rows whose status is Complete are skipped and not counted.
                        If criteria.InpCompletedChk Then
                            SOP_AddLine(list1, [single], False, StkCode)
                            count = count + 1
                        Else
                            If Not ([single].DocumentStatus = DocumentStatusEnum.Complete) Then
                                SOP_AddLine(list1, [single], False, StkCode)
                                count = count + 1
                            End If
                        End If
                        ' The limit check sits inside the Order branch, so skipped document types
                        ' never end the loop through the limit.
                        If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                            Exit For
                        End If
                    End If
                    ' Counts every row examined, listed or not, so a long run of skipped rows
                    ' still lets the UI respond.
                    StopCount = StopCount + 1
                    If StopCount > checkForStop Then
                        StopCount = 0
                        ' Lets the form process clicks and repaints during a long fill; stopFlg is
                        ' read right after so a change made during this call ends the loop.
                        Application.DoEvents()
                        If stopFlg Then
                            Exit For
                        End If
                    End If
                Next
            Else
                For Each [single] As Sage.Accounting.SOP.SOPOrderItem In mgrSOPcoordinator.ArchivedOrderReturnItems
                    If [single].DocumentType = Sage.Accounting.SOP.SOPDocumentTypeEnum.Order Then
                        If criteria.InpCompletedChk Then
                            SOP_AddLine(list1, [single], False, StkCode)
                            count = count + 1
                        Else
                            If Not ([single].DocumentStatus = DocumentStatusEnum.Complete) Then
                                SOP_AddLine(list1, [single], False, StkCode)
                                count = count + 1
                            End If
                        End If
                        If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                            Exit For
                        End If
                    End If
                    StopCount = StopCount + 1
                    If StopCount > checkForStop Then
                        StopCount = 0
                        Application.DoEvents()
                        If stopFlg Then
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Only rows actually added are counted, so the caller sees zero when every returned
            ' row was filtered out.
            criteria.resultCount = count
        Catch ex As Exception
            ' Any exception, including a failed stock lookup or Populate, is shown in a message
            ' box and not rethrown, so the caller gets no error signal other than an unchanged
            ' resultCount.
            MsgBox("Error:" & ex.Message & " at " & LastErrorPosition2, MsgBoxStyle.Critical, ApplicationName)
        Finally
            ' Runs after a normal finish, an early Exit For or an exception.
            mgrSOPcoordinator.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Lists sales order headers from the order coordinator, filtered by customer, date range,
    ''' order number or range, or customer order number; the list is cleared and reconfigured on
    ''' every call.
    ''' </summary>
    Sub SOP_by_Customer(ByVal list1 As ListView, ByVal Code As String, ByVal queryType As queryCriteriaEnum, criteria As criteraRec)

        Globals.LastErrorPosition2 = "SOP_by_Customer sage 1"
        Dim mgrSOPcoordinator As New Sage.Accounting.SOP.SOPManageOrdersCoordinator
        Try
            ' Becomes True only for a single order number without a dash; it hides the key column,
            ' disables checkboxes and ends the loop after the first row.
            Dim singleTransactionPass As Boolean = False
            ' Stays empty except for byRefNo, and an empty value makes aboveOrderNoTo keep every
            ' row.
            Dim orderNoTo As String = ""

            '   Create Select Parameters
            mgrSOPcoordinator.ShowCompleted = criteria.InpCompletedChk
            mgrSOPcoordinator.DoArchived = criteria.InpArchivedChk

            Select Case queryType
                ' With no date range ticked this query returns every order allowed by the
                ' completed and archived flags.
                Case queryCriteriaEnum.all 'list all
                    If criteria.InpAndChk Then
                        mgrSOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrSOPcoordinator.DocumentDateTo = criteria.toDate
                    End If

                Case queryCriteriaEnum.byCustomer
                    ' The customer is fetched by account code and set as the coordinator's single
                    ' customer before the date range is applied.
                    Dim cust As Customer = CustomerFactory.Factory.Fetch(Code)
                    mgrSOPcoordinator.SingleCustomer = cust

                    If criteria.InpAndChk Then
                        mgrSOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrSOPcoordinator.DocumentDateTo = criteria.toDate
                    End If

                Case queryCriteriaEnum.byRefNo
                    ' Looking up by number overrides the completed checkbox, so completed orders
                    ' can still be found by their number.
                    mgrSOPcoordinator.ShowCompleted = True
                    ' The coordinator takes only the lower bound; the loops skip rows above
                    ' orderNoTo, which for a single number is that number.
                    orderNoTo = processToAndFrom(Code, True)
                    ' Both branches set the same lower bound from processToAndFrom; the dash test
                    ' only decides whether single-row mode is on. For "45" the bound is
                    ' "0000000045".
                    If Code.Contains("-") Then
                        mgrSOPcoordinator.OrderReturnNoFrom = processToAndFrom(Code, False)
                    Else
                        mgrSOPcoordinator.OrderReturnNoFrom = processToAndFrom(Code, False)
                        singleTransactionPass = True
                    End If


                Case queryCriteriaEnum.byCustRefNo
                    ' Only the customer order number is set here; the date range is not applied
                    ' for this query type.
                    mgrSOPcoordinator.SingleCustomerOrderNo = Code

            End Select

            ' Configured after the Select so forceSingle reflects the parsed number, and before
            ' Populate so the list is emptied even if Populate throws.
            SOP_by_Customer_Configure_List(list1, singleTransactionPass, False)
            mgrSOPcoordinator.Populate()
            Dim count As Long = 0
            Dim StopCount As Long = 0

            If mgrSOPcoordinator.DoArchived = False Then
                For Each [single] As Sage.Accounting.SOP.SOPOrderItem In mgrSOPcoordinator.OrderItems
                    ' Continue For skips the limit and stop counter too; for an upper bound of
                    ' "0000000050", a row numbered 51 gives 51 > 50 and is dropped without adding
                    ' to count or StopCount.
                    If aboveOrderNoTo([single], orderNoTo) Then Continue For
                    ' runningSOP is True here, so the row gets the ToInv marker and the
                    ' currency-prefixed value column.
                    SOP_AddLine(list1, [single], True)
                    count = count + 1
                    If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                        Exit For
                    End If
                    ' For a single document number only the first row returned is kept. That is
                    ' the order with the requested number.
                    If singleTransactionPass Then
                        Exit For
                    End If
                    StopCount = StopCount + 1
                    If StopCount > checkForStop Then
                        StopCount = 0
                        Application.DoEvents()
                        If stopFlg Then
                            Exit For
                        End If
                    End If
                Next
            Else
                For Each [single] As Sage.Accounting.SOP.SOPOrderItem In mgrSOPcoordinator.ArchivedOrderItems
                    If aboveOrderNoTo([single], orderNoTo) Then Continue For
                    SOP_AddLine(list1, [single], True)
                    count = count + 1
                    If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                        Exit For
                    End If
                    If singleTransactionPass Then
                        Exit For
                    End If
                    StopCount = StopCount + 1
                    If StopCount > checkForStop Then
                        StopCount = 0
                        Application.DoEvents()
                        If stopFlg Then
                            Exit For
                        End If
                    End If
                Next
            End If

            criteria.resultCount = count
        Catch ex As Exception
            MsgBox("Error:" & ex.Message & " at " & LastErrorPosition2, MsgBoxStyle.Critical, ApplicationName)
        Finally
            mgrSOPcoordinator.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Builds one ListViewItem for an order or return row passed late-bound as Object, so
    ''' SOPOrderItem and SOPOrderReturnItem both work as long as they expose the members read here;
    ''' a missing member fails at run time.
    ''' </summary>
    Sub SOP_AddLine(ByVal list1 As ListView, ByVal item As Object, ByVal runningSOP As Boolean, Optional ByVal code As String = "")
        ' Fixed at True, so every call adds exactly one row.
        Dim includeCustomersWithBlockStatus As Boolean = True
        If includeCustomersWithBlockStatus Then
            Dim NewItem As New System.Windows.Forms.ListViewItem
            Dim OStatus = ""
            ' Statuses outside the five listed show as "N/A" in both the key text and the status
            ' column.
            Select Case item.DocumentStatus
                Case DocumentStatusEnum.OnHold : OStatus = "OnHold"
                Case DocumentStatusEnum.Live : OStatus = "Live"
                Case DocumentStatusEnum.Dispute : OStatus = "Dispute"
                Case DocumentStatusEnum.Complete : OStatus = "Complete"
                Case DocumentStatusEnum.Cancel : OStatus = "Cancel"
                Case Else : OStatus = "N/A"
            End Select

            ' Stock-item queries pass the stock code so it ends the key; order 123, status Live,
            ' stock "ABC" gives "SO_123_Live_ABC", while the customer query gives "SO_123_Live".
            If Not code = "" Then
                NewItem.Text = "SO_" & item.DocumentNo.ToString & "_" & OStatus & "_" & code
            Else
                NewItem.Text = "SO_" & item.DocumentNo.ToString & "_" & OStatus
            End If

            ' Subitems must follow the Configure_List column order: number, date, type, status,
            ' account ref, name, customer order number, then value.
            NewItem.SubItems.Add(item.DocumentNo.ToString)
            ' Date drops the time part; converting a midnight date to a string for SubItems.Add
            ' then shows only the date.
            NewItem.SubItems.Add(CDate(item.DocumentDate).Date)
            Dim TT = ""
            ' Each SOP document type maps to a short label for the Type column; an unknown type
            ' shows "N/A".
            Select Case item.DocumentType
                Case SOPDocumentTypeEnum.CreditNote : TT = "CrdNo"
                Case SOPDocumentTypeEnum.Invoice : TT = "Invoice"
                Case SOPDocumentTypeEnum.Order : TT = "Order"
                Case SOPDocumentTypeEnum.ProForma : TT = "Proform"
                Case SOPDocumentTypeEnum.Quote : TT = "Quote"
                Case SOPDocumentTypeEnum.Repeat : TT = "Repeat"
                Case SOPDocumentTypeEnum.Returns : TT = "Return"
                Case SOPDocumentTypeEnum.TaxCreditNote : TT = "TaxCrd"
                Case SOPDocumentTypeEnum.TaxInvoice : TT = "TaxInv"
                Case SOPDocumentTypeEnum.TOrder : TT = "TOrder"
                Case Else : TT = "N/A"
            End Select
            NewItem.SubItems.Add(TT)

            Dim tInv As String = ""
            If runningSOP Then
                ' Only the order-header query asks for this flag, so a Live order ready to invoice
                ' reads "Live, ToInv".
                If item.ReadyForInvoicePrint Then
                    tInv = ", ToInv"
                End If
            End If
            NewItem.SubItems.Add(OStatus & tInv)

            NewItem.SubItems.Add(item.AccountReference)
            NewItem.SubItems.Add(item.AccountName)
            NewItem.SubItems.Add(item.TraderRefNo)
            ' Stock-item rows get no value subitem, which matches the zero-width Value column set
            ' up for that query.
            If runningSOP Then
                ' The value is converted to Double and formatted with the price mask from the
                ' global system settings, after the document's currency symbol and a space.
                NewItem.SubItems.Add(item.CurrencySymbol & " " & Format(CDbl(item.DocumentValue), Globals.acc.curDB.sysSettings.DP_PriceMask))
            End If


            ' The item is added at the end of the list, so rows appear in the order the
            ' coordinator returned them.
            list1.Items.Add(NewItem)
            NewItem = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the nine order columns; forceSingle hides the key column and stockItemQuery hides
    ''' the Value column by giving each width 0.
    ''' </summary>
    Sub SOP_by_Customer_Configure_List(ByVal list1 As ListView, ByVal forceSingle As Boolean, ByVal stockItemQuery As Boolean)
        ' Clearing items and columns first lets repeated searches reuse the same ListView without
        ' stacking columns or keeping old rows.
        list1.Items.Clear()
        list1.Columns.Clear()
        ' Either the instance-wide SingleTransaction setting or a single-number query turns the
        ' list into single selection without checkboxes.
        If SingleTransaction Or forceSingle Then
            list1.CheckBoxes = False
            list1.MultiSelect = False
        Else
            list1.CheckBoxes = True
            list1.MultiSelect = True
        End If
        list1.View = View.Details
        list1.GridLines = True
        list1.FullRowSelect = True
        ' The key column stays in place at width 0 so the subitem positions filled by the AddLine
        ' routines still line up with their headings.
        If forceSingle Then
            list1.Columns.Add("", 0, HorizontalAlignment.Left)
        Else
            list1.Columns.Add("", col_Id, HorizontalAlignment.Left)
        End If
        list1.Columns.Add("Order No", col_DocumentNo, HorizontalAlignment.Left)
        list1.Columns.Add("Order Date", col_DocumentDate, HorizontalAlignment.Left)
        list1.Columns.Add("Type", col_DocumentType, HorizontalAlignment.Left)
        list1.Columns.Add("Order Status", col_DocumentStatus, HorizontalAlignment.Left)
        list1.Columns.Add("A/C Ref", col_AccountReference, HorizontalAlignment.Left)
        list1.Columns.Add("Customer Name", col_AccountName, HorizontalAlignment.Left)
        list1.Columns.Add("Customer Order No", col_TraderRefNo, HorizontalAlignment.Left)
        ' Purchase stock-item queries also use this layout, so their value subitem is present but
        ' in a zero-width column.
        If stockItemQuery Then
            list1.Columns.Add("Value", 0, HorizontalAlignment.Left)
        Else
            list1.Columns.Add("Value", col_DocumentValue, HorizontalAlignment.Left)
        End If

    End Sub

    '
    '   Sales Invoices
    '
    Sub SIN_by_Customer(ByVal list1 As ListView, ByVal Code As String, ByVal queryType As queryCriteriaEnum, criteria As criteraRec)
        ' Lists sales invoices and credit notes from the invoice and credit coordinator; this
        ' query has no archived branch, so InpArchivedChk has no effect.
        Globals.LastErrorPosition2 = "SIN_by_Customer sage 1"
        Dim mgrSOPcoordinator As New Sage.Accounting.SOP.SOPManageInvoiceCreditCoordinator
        Try
            ' Here it only changes the list layout; the result loop below does not stop after one
            ' row.
            Dim singleTransactionPass As Boolean = False
            '   Create Select Parameters
            If criteria.InpCompletedChk Then
            Else
                ' Without completed documents requested, the filter is given six statuses and
                ' leaves Complete out; with them requested the filter is left as the coordinator
                ' created it.
                mgrSOPcoordinator.DocumentStatusFilter.Add(Sage.Accounting.OrderProcessing.DocumentStatusEnum.Cancel)
                mgrSOPcoordinator.DocumentStatusFilter.Add(Sage.Accounting.OrderProcessing.DocumentStatusEnum.Dispute)
                mgrSOPcoordinator.DocumentStatusFilter.Add(Sage.Accounting.OrderProcessing.DocumentStatusEnum.Draft)
                mgrSOPcoordinator.DocumentStatusFilter.Add(Sage.Accounting.OrderProcessing.DocumentStatusEnum.Live)
                mgrSOPcoordinator.DocumentStatusFilter.Add(Sage.Accounting.OrderProcessing.DocumentStatusEnum.OnHold)
                mgrSOPcoordinator.DocumentStatusFilter.Add(Sage.Accounting.OrderProcessing.DocumentStatusEnum.Printed)
            End If


            Select Case queryType
                Case queryCriteriaEnum.all 'list all
                    If criteria.InpAndChk Then
                        mgrSOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrSOPcoordinator.DocumentDateTo = criteria.toDate
                    End If

                Case queryCriteriaEnum.byCustomer
                    Dim cust As Customer = CustomerFactory.Factory.Fetch(Code)
                    mgrSOPcoordinator.SingleCustomer = cust

                    If criteria.InpAndChk Then
                        mgrSOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrSOPcoordinator.DocumentDateTo = criteria.toDate
                    End If

                Case queryCriteriaEnum.byRefNo
                    ' Both ends come from processToAndFrom; for "45" each is "0000000045".
                    mgrSOPcoordinator.DocumentNoFrom = processToAndFrom(Code, False)
                    mgrSOPcoordinator.DocumentNoTo = processToAndFrom(Code, True)
                    ' Equal bounds mean one document number, which turns on single-selection
                    ' layout.
                    If mgrSOPcoordinator.DocumentNoFrom = mgrSOPcoordinator.DocumentNoTo Then singleTransactionPass = True
                    ' Appends Complete to the status filter built above, when one was built.
                    If Not criteria.InpCompletedChk Then mgrSOPcoordinator.DocumentStatusFilter.Add(Sage.Accounting.OrderProcessing.DocumentStatusEnum.Complete)

                Case queryCriteriaEnum.byCustRefNo
                    ' Searches by the customer's document number; as with byRefNo, Complete is
                    ' added when the filter was built above.
                    mgrSOPcoordinator.CustomerDocumentNo = Code
                    If Not criteria.InpCompletedChk Then mgrSOPcoordinator.DocumentStatusFilter.Add(Sage.Accounting.OrderProcessing.DocumentStatusEnum.Complete)

            End Select

            ' Configured after the query type is handled so forceSingle reflects a single invoice
            ' number.
            SIN_by_Customer_Configure_List(list1, singleTransactionPass)
            mgrSOPcoordinator.Populate()
            Dim count As Long = 0
            Dim StopCount As Long = 0
            ' Every returned row is added; this loop has no status or type filtering of its own.
            For Each [single] As Sage.Accounting.SOP.SOPInvoiceCredit In mgrSOPcoordinator.InvoiceCreditItems
                SIN_AddLine(list1, [single])
                count = count + 1
                If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                    Exit For
                End If

                StopCount = StopCount + 1
                If StopCount > checkForStop Then
                    StopCount = 0
                    Application.DoEvents()
                    If stopFlg Then
                        Exit For
                    End If
                End If
            Next
            criteria.resultCount = count
        Catch ex As Exception
            MsgBox("Error:" & ex.Message & " at " & LastErrorPosition2, MsgBoxStyle.Critical, ApplicationName)
        Finally
            mgrSOPcoordinator.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Builds one invoice or credit row; unlike the order routines it is strongly typed and reads
    ''' the customer from the linked Customer object.
    ''' </summary>
    Sub SIN_AddLine(ByVal list1 As ListView, ByVal item As Sage.Accounting.SOP.SOPInvoiceCredit)
        Dim includeCustomersWithBlockStatus As Boolean = True
        If includeCustomersWithBlockStatus Then
            Dim NewItem As New System.Windows.Forms.ListViewItem
            Dim OStatus = ""
            ' Draft and Printed are mapped here as well, since the invoice status filter can
            ' include them.
            Select Case item.DocumentStatus
                Case DocumentStatusEnum.OnHold : OStatus = "OnHold"
                Case DocumentStatusEnum.Live : OStatus = "Live"
                Case DocumentStatusEnum.Dispute : OStatus = "Dispute"
                Case DocumentStatusEnum.Complete : OStatus = "Complete"
                Case DocumentStatusEnum.Cancel : OStatus = "Cancel"
                Case DocumentStatusEnum.Draft : OStatus = "Draft"
                Case DocumentStatusEnum.Printed : OStatus = "Printed"
                Case Else : OStatus = "N/A"
            End Select

            NewItem.Text = "SI_" & item.DocumentNo.ToString & "_" & OStatus

            NewItem.SubItems.Add(item.DocumentNo.ToString)
            NewItem.SubItems.Add(CDate(item.DocumentDate).Date)
            Dim TT = ""
            ' Only Credit and Invoice are mapped; any other type leaves the Type column empty.
            Select Case item.InvoiceCreditType
                Case SOPInvoiceCreditTypeEnum.Credit : TT = "Credit"
                Case SOPInvoiceCreditTypeEnum.Invoice : TT = "Invoice"
            End Select
            NewItem.SubItems.Add(TT)
            NewItem.SubItems.Add(OStatus)
            ' The account reference and name come through item.Customer, so a row with no linked
            ' customer would fail here and end the whole search in the catch block.
            NewItem.SubItems.Add(item.Customer.Reference)
            NewItem.SubItems.Add(item.Customer.Name)
            NewItem.SubItems.Add(item.CustomerDocumentNo)
            ' Shows the invoiced net value with the price mask and no currency symbol.
            NewItem.SubItems.Add(Format(CDbl(item.InvoicedNetValue), Globals.acc.curDB.sysSettings.DP_PriceMask))

            list1.Items.Add(NewItem)
            NewItem = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Same nine-column layout as the order list, with invoice headings and a Value column that is
    ''' always visible.
    ''' </summary>
    Sub SIN_by_Customer_Configure_List(ByVal list1 As ListView, ByVal forceSingle As Boolean)
        list1.Items.Clear()
        list1.Columns.Clear()
        If SingleTransaction Or forceSingle Then
            list1.CheckBoxes = False
            list1.MultiSelect = False
        Else
            list1.CheckBoxes = True
            list1.MultiSelect = True
        End If
        list1.View = View.Details
        list1.GridLines = True
        list1.FullRowSelect = True
        If forceSingle Then
            list1.Columns.Add("", 0, HorizontalAlignment.Left)
        Else
            list1.Columns.Add("", col_Id, HorizontalAlignment.Left)
        End If
        list1.Columns.Add("Invoice No", col_DocumentNo, HorizontalAlignment.Left)
        list1.Columns.Add("Invoice Date", col_DocumentDate, HorizontalAlignment.Left)
        list1.Columns.Add("Type", col_DocumentType, HorizontalAlignment.Left)
        list1.Columns.Add("Invoice Status", col_DocumentStatus, HorizontalAlignment.Left)
        list1.Columns.Add("A/C Ref", col_AccountReference, HorizontalAlignment.Left)
        list1.Columns.Add("Customer Name", col_AccountName, HorizontalAlignment.Left)
        list1.Columns.Add("Customer Order No", col_TraderRefNo, HorizontalAlignment.Left)
        list1.Columns.Add("Value", col_DocumentValue, HorizontalAlignment.Left)

    End Sub

    '
    '   Sales Proforma
    '
    Sub SP_by_Customer(ByVal list1 As ListView, ByVal Code As String, ByVal queryType As queryCriteriaEnum, criteria As criteraRec)
        ' Lists sales pro formas; this routine uses the quote column layout and its loop never
        ' checks stopFlg.
        Globals.LastErrorPosition2 = "SP_by_Customer sage 1"

        Dim mgrSOPcoordinator As New Sage.Accounting.SOP.SOPManageProformasCoordinator
        Try
            Dim singleTransactionPass As Boolean = False
            '   Create Select Parameters
            mgrSOPcoordinator.ShowLive = True
            If criteria.InpCompletedChk Then mgrSOPcoordinator.ShowComplete = True

            Select Case queryType
                Case queryCriteriaEnum.all 'list all
                    If criteria.InpAndChk Then
                        mgrSOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrSOPcoordinator.DocumentDateTo = criteria.toDate
                    End If

                Case queryCriteriaEnum.byCustomer
                    Dim cust As Customer = CustomerFactory.Factory.Fetch(Code)
                    mgrSOPcoordinator.SingleCustomer = cust

                    If criteria.InpAndChk Then
                        mgrSOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrSOPcoordinator.DocumentDateTo = criteria.toDate
                    End If


                Case queryCriteriaEnum.byRefNo
                    mgrSOPcoordinator.ProformaNoFrom = processToAndFrom(Code, False)
                    mgrSOPcoordinator.ProformaNoTo = processToAndFrom(Code, True)
                    If mgrSOPcoordinator.ProformaNoFrom = mgrSOPcoordinator.ProformaNoTo Then singleTransactionPass = True
                    ' A number or customer order number search shows both live and completed
                    ' documents regardless of the checkbox.
                    mgrSOPcoordinator.ShowComplete = True
                    mgrSOPcoordinator.ShowLive = True

                Case queryCriteriaEnum.byCustRefNo
                    mgrSOPcoordinator.SingleCustomerOrderNo = Code
                    mgrSOPcoordinator.ShowComplete = True
                    mgrSOPcoordinator.ShowLive = True
            End Select

            ' Reuses the quote layout, whose nine columns match the key text and eight subitems
            ' that SP_AddLine adds.
            SQU_by_Customer_Configure_List(list1, singleTransactionPass)
            mgrSOPcoordinator.Populate()
            Dim count As Long = 0
            ' Without the DoEvents check this loop can only end at the last row or at the limit.
            For Each [single] As Sage.Accounting.SOP.SOPProformaItem In mgrSOPcoordinator.ProformaItems
                SP_AddLine(list1, [single])
                count = count + 1
                If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                    Exit For
                End If
            Next
            criteria.resultCount = count
        Catch ex As Exception
            MsgBox("Error:" & ex.Message & " at " & LastErrorPosition2, MsgBoxStyle.Critical, ApplicationName)
        Finally
            mgrSOPcoordinator.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Builds one pro forma row, with the value formatted by the price mask and no currency symbol.
    ''' </summary>
    Sub SP_AddLine(ByVal list1 As ListView, ByVal item As Sage.Accounting.SOP.SOPProformaItem)
        Dim includeCustomersWithBlockStatus As Boolean = True
        If includeCustomersWithBlockStatus Then
            Dim NewItem As New System.Windows.Forms.ListViewItem
            Dim OStatus = ""
            ' There is no Case Else, so any other status leaves OStatus empty; the key then ends
            ' with "_", as in "SP_45_".
            Select Case item.DocumentStatus
                Case DocumentStatusEnum.OnHold : OStatus = "OnHold"
                Case DocumentStatusEnum.Live : OStatus = "Live"
                Case DocumentStatusEnum.Dispute : OStatus = "Dispute"
                Case DocumentStatusEnum.Complete : OStatus = "Complete"
                Case DocumentStatusEnum.Cancel : OStatus = "Cancel"
            End Select

            ' The "SP_" prefix marks the key of a pro forma row, as "SO_", "SI_", "SQ_" and "PO_"
            ' mark the other document kinds.
            NewItem.Text = "SP_" & item.DocumentNo.ToString & "_" & OStatus

            NewItem.SubItems.Add(item.DocumentNo.ToString)
            NewItem.SubItems.Add(CDate(item.DocumentDate).Date)
            Dim TT As String
            Select Case item.DocumentType
                Case SOPDocumentTypeEnum.CreditNote : TT = "CrdNo"
                Case SOPDocumentTypeEnum.Invoice : TT = "Invoice"
                Case SOPDocumentTypeEnum.Order : TT = "Order"
                Case SOPDocumentTypeEnum.ProForma : TT = "Proform"
                Case SOPDocumentTypeEnum.Quote : TT = "Quote"
                Case SOPDocumentTypeEnum.Repeat : TT = "Repeat"
                Case SOPDocumentTypeEnum.Returns : TT = "Return"
                Case SOPDocumentTypeEnum.TaxCreditNote : TT = "TaxCrd"
                Case SOPDocumentTypeEnum.TaxInvoice : TT = "TaxInv"
                Case SOPDocumentTypeEnum.TOrder : TT = "TOrder"
                Case Else : TT = "N/A"
            End Select
            NewItem.SubItems.Add(TT)

            NewItem.SubItems.Add(OStatus)
            NewItem.SubItems.Add(item.AccountReference)
            NewItem.SubItems.Add(item.AccountName)
            NewItem.SubItems.Add(item.TraderRefNo)
            NewItem.SubItems.Add(Format(CDbl(item.DocumentValue), Globals.acc.curDB.sysSettings.DP_PriceMask))

            list1.Items.Add(NewItem)
            NewItem = Nothing
        End If
    End Sub

    '
    '   Sales Quotes
    '
    'utility function
    Sub SQU_AddLine(ByVal list1 As ListView, ByVal item As Sage.Accounting.SOP.SOPQuoteItem)
        ' Builds one quote row; as for pro formas, statuses outside the five listed leave the
        ' status text empty.
        Dim includeCustomersWithBlockStatus As Boolean = True
        If includeCustomersWithBlockStatus Then
            Dim NewItem As New System.Windows.Forms.ListViewItem
            Dim OStatus = ""
            Select Case item.DocumentStatus
                Case DocumentStatusEnum.OnHold : OStatus = "OnHold"
                Case DocumentStatusEnum.Live : OStatus = "Live"
                Case DocumentStatusEnum.Dispute : OStatus = "Dispute"
                Case DocumentStatusEnum.Complete : OStatus = "Complete"
                Case DocumentStatusEnum.Cancel : OStatus = "Cancel"
            End Select

            NewItem.Text = "SQ_" & item.DocumentNo.ToString & "_" & OStatus

            NewItem.SubItems.Add(item.DocumentNo.ToString)
            NewItem.SubItems.Add(CDate(item.DocumentDate).Date)
            Dim TT As String
            Select Case item.DocumentType
                Case SOPDocumentTypeEnum.CreditNote : TT = "CrdNo"
                Case SOPDocumentTypeEnum.Invoice : TT = "Invoice"
                Case SOPDocumentTypeEnum.Order : TT = "Order"
                Case SOPDocumentTypeEnum.ProForma : TT = "Proform"
                Case SOPDocumentTypeEnum.Quote : TT = "Quote"
                Case SOPDocumentTypeEnum.Repeat : TT = "Repeat"
                Case SOPDocumentTypeEnum.Returns : TT = "Return"
                Case SOPDocumentTypeEnum.TaxCreditNote : TT = "TaxCrd"
                Case SOPDocumentTypeEnum.TaxInvoice : TT = "TaxInv"
                Case SOPDocumentTypeEnum.TOrder : TT = "TOrder"
                Case Else : TT = "N/A"
            End Select
            NewItem.SubItems.Add(TT)

            NewItem.SubItems.Add(OStatus)
            NewItem.SubItems.Add(item.AccountReference)
            NewItem.SubItems.Add(item.AccountName)
            NewItem.SubItems.Add(item.TraderRefNo)
            ' Quotes show the currency symbol before the formatted value, like sales order rows.
            NewItem.SubItems.Add(item.CurrencySymbol & " " & Format(CDbl(item.DocumentValue), Globals.acc.curDB.sysSettings.DP_PriceMask))

            list1.Items.Add(NewItem)
            NewItem = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Lists sales quotes by customer, date range, quote number or range, or customer order number;
    ''' quotes have no archived branch.
    ''' </summary>
    Sub SQU_by_Customer(ByVal list1 As ListView, ByVal Code As String, ByVal queryType As queryCriteriaEnum, criteria As criteraRec)
        Globals.LastErrorPosition2 = "SQU_by_Customer sage 1"

        Dim mgrSOPcoordinator As New Sage.Accounting.SOP.SOPManageQuotesCoordinator
        Try
            '   Create Select Parameters
            mgrSOPcoordinator.ShowLive = True
            If criteria.InpCompletedChk Then mgrSOPcoordinator.ShowComplete = True
            Dim singleTransactionPass As Boolean = False

            Select Case queryType
                Case queryCriteriaEnum.all 'list all
                    If criteria.InpAndChk Then
                        mgrSOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrSOPcoordinator.DocumentDateTo = criteria.toDate
                    End If

                Case queryCriteriaEnum.byCustomer
                    Dim cust As Customer = CustomerFactory.Factory.Fetch(Code)
                    mgrSOPcoordinator.SingleCustomer = cust

                    If criteria.InpAndChk Then
                        mgrSOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrSOPcoordinator.DocumentDateTo = criteria.toDate
                    End If


                Case queryCriteriaEnum.byRefNo
                    mgrSOPcoordinator.QuotationNoFrom = processToAndFrom(Code, False)
                    mgrSOPcoordinator.QuotationNoTo = processToAndFrom(Code, True)
                    ' Equal parsed bounds, as for any number typed without a dash, switch the list
                    ' to single selection; the loop still adds every returned row.
                    If mgrSOPcoordinator.QuotationNoFrom = mgrSOPcoordinator.QuotationNoTo Then singleTransactionPass = True
                    mgrSOPcoordinator.ShowComplete = True
                    mgrSOPcoordinator.ShowLive = True

                Case queryCriteriaEnum.byCustRefNo
                    mgrSOPcoordinator.SingleCustomerOrderNo = Code
                    mgrSOPcoordinator.ShowComplete = True
                    mgrSOPcoordinator.ShowLive = True

            End Select

            ' Configured before Populate, so the list is cleared even when Populate fails.
            SQU_by_Customer_Configure_List(list1, singleTransactionPass)

            mgrSOPcoordinator.Populate()
            Dim count As Long = 0
            Dim StopCount As Long = 0
            For Each [single] As Sage.Accounting.SOP.SOPQuoteItem In mgrSOPcoordinator.QuoteItems
                SQU_AddLine(list1, [single])
                count = count + 1
                If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                    Exit For
                End If
                StopCount = StopCount + 1
                If StopCount > checkForStop Then
                    StopCount = 0
                    Application.DoEvents()
                    If stopFlg Then
                        Exit For
                    End If
                End If
            Next
            criteria.resultCount = count
        Catch ex As Exception
            MsgBox("Error:" & ex.Message & " at " & LastErrorPosition2, MsgBoxStyle.Critical, ApplicationName)
        Finally
            mgrSOPcoordinator.Dispose()
        End Try
    End Sub

    '
    '   Purchase Orders
    '
    Sub POP_by_StockItem(ByVal list1 As ListView, ByVal StkCode As String, ByVal criteria As criteraRec)
        ' Lists purchase orders that contain one stock item, with the same completed, archived and
        ' limit handling as the sales stock-item query.
        Globals.LastErrorPosition2 = "POP_by_StockItem sage 1"

        Dim mgrPOPcoordinator As New Sage.Accounting.POP.POPManageStockItemsCoordinator
        Try
            'configure List
            SOP_by_Customer_Configure_List(list1, False, True)


            ' An unknown code is not checked here; whatever the lookup returns is set as the
            ' single item, and any exception goes to the catch block.
            Dim Stkitems As New Sage.Accounting.Stock.StockItems
            Dim stk As Sage.Accounting.Stock.StockItem : stk = Stkitems.Item(StkCode)
            mgrPOPcoordinator.SingleStockItem = stk

            '   Create Select Parameters
            mgrPOPcoordinator.ShowCompleted = criteria.InpCompletedChk
            mgrPOPcoordinator.DoArchived = criteria.InpArchivedChk

            mgrPOPcoordinator.Populate()

            Dim count As Long = 0
            Dim StopCount As Long = 0
            ' DoArchived, copied from InpArchivedChk, chooses between the live and archived
            ' order-and-return collections.
            If mgrPOPcoordinator.DoArchived = False Then

                For Each [single] As Sage.Accounting.POP.POPOrderReturnItem In mgrPOPcoordinator.OrderReturnItems

                    ' Return documents are left out, and completed orders are dropped unless
                    ' requested; only rows added count toward the limit.
                    If [single].DocumentType = Sage.Accounting.POP.POPDocumentTypeEnum.Order Then
                        If criteria.InpCompletedChk Then
                            POP_AddLine(list1, [single], StkCode)
                            count = count + 1
                        Else
                            If Not ([single].DocumentStatus = DocumentStatusEnum.Complete) Then
                                POP_AddLine(list1, [single], StkCode)
                                count = count + 1
                            End If
                        End If
                        If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                            Exit For
                        End If

                    End If
                    StopCount = StopCount + 1
                    If StopCount > checkForStop Then
                        StopCount = 0
                        Application.DoEvents()
                        If stopFlg Then
                            Exit For
                        End If
                    End If
                Next
            Else
                ' Archived rows are filtered by document type here, like the live loop
                ' above.
                For Each [single] As Sage.Accounting.POP.POPOrderReturnItem In mgrPOPcoordinator.ArchivedOrderReturnItems
                    If [single].DocumentType = Sage.Accounting.POP.POPDocumentTypeEnum.Order Then
                        If criteria.InpCompletedChk Then
                            POP_AddLine(list1, [single], StkCode)
                            count = count + 1
                        Else
                            If Not ([single].DocumentStatus = DocumentStatusEnum.Complete) Then
                                POP_AddLine(list1, [single], StkCode)
                                count = count + 1
                            End If
                        End If
                        If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                            Exit For
                        End If
                    End If
                    StopCount = StopCount + 1
                    If StopCount > checkForStop Then
                        StopCount = 0
                        Application.DoEvents()
                        If stopFlg Then
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Reports rows added, not rows examined.
            criteria.resultCount = count
        Catch ex As Exception
            MsgBox("Error:" & ex.Message & " at " & LastErrorPosition2, MsgBoxStyle.Critical, ApplicationName)
        Finally
            mgrPOPcoordinator.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Lists purchase orders by supplier, date range or order number; the byCustomer value selects
    ''' the supplier lookup, and byCustRefNo has no case here.
    ''' </summary>
    Sub POP_by_Supplier(ByVal list1 As ListView, ByVal Code As String, ByVal queryType As queryCriteriaEnum, criteria As criteraRec)
        ' This method sets LastErrorPosition2 first, so an error message names this method.
        Globals.LastErrorPosition2 = "POP_by_Supplier sage 1"
        Dim mgrPOPcoordinator As New Sage.Accounting.POP.POPManageOrdersCoordinator
        Try
            '   Create Select Parameters
            mgrPOPcoordinator.ShowCompleted = criteria.InpCompletedChk
            ' The archived flag decides after Populate whether Items or ArchivedItems is read.
            mgrPOPcoordinator.DoArchived = criteria.InpArchivedChk
            Dim singleTransactionPass As Boolean = False
            Dim orderNoTo As String = ""

            Select Case queryType
                Case queryCriteriaEnum.all 'list all
                    If criteria.InpAndChk Then
                        mgrPOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrPOPcoordinator.DocumentDateTo = criteria.toDate
                    End If

                ' The code is fetched as a supplier account and set as the coordinator's single
                ' supplier.
                Case queryCriteriaEnum.byCustomer
                    Dim Supplier As Supplier = SupplierFactory.Factory.Fetch(Code)
                    mgrPOPcoordinator.SingleSupplier = Supplier

                    If criteria.InpAndChk Then
                        mgrPOPcoordinator.DocumentDateFrom = criteria.fromDate
                        mgrPOPcoordinator.DocumentDateTo = criteria.toDate
                    End If


                Case queryCriteriaEnum.byRefNo
                    ' Searching by number includes completed orders whatever the checkbox says.
                    mgrPOPcoordinator.ShowCompleted = True
                    ' The loops skip rows above orderNoTo, the single number or the range end.
                    orderNoTo = processToAndFrom(Code, True)
                    If Code.Contains("-") Then
                        mgrPOPcoordinator.OrderReturnNoFrom = processToAndFrom(Code, False)
                    Else
                        mgrPOPcoordinator.OrderReturnNoFrom = processToAndFrom(Code, False)
                        singleTransactionPass = True
                    End If
            End Select

            ' Purchase orders share the sales order layout, so the headings read Order No and
            ' Customer Name for supplier documents.
            SOP_by_Customer_Configure_List(list1, singleTransactionPass, False)
            mgrPOPcoordinator.Populate()
            Dim count As Long = 0
            Dim StopCount As Long = 0
            If mgrPOPcoordinator.DoArchived = False Then
                ' Unlike the sales order query, this loop has no single-row exit; a single number
                ' relies on the lower bound and aboveOrderNoTo to keep other orders out.
                For Each [single] As Sage.Accounting.POP.POPOrderItem In mgrPOPcoordinator.Items
                    If aboveOrderNoTo([single], orderNoTo) Then Continue For
                    POP_AddLine(list1, [single])
                    count = count + 1
                    If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                        Exit For
                    End If
                    StopCount = StopCount + 1
                    If StopCount > checkForStop Then
                        StopCount = 0
                        Application.DoEvents()
                        If stopFlg Then
                            Exit For
                        End If
                    End If
                Next
            Else
                ' Archived rows arrive as view objects; POP_AddLine reads them late-bound by the
                ' same member names.
                For Each [single] As Sage.Accounting.POP.Views.POPArchivedOrderItemView In mgrPOPcoordinator.ArchivedItems
                    If aboveOrderNoTo([single], orderNoTo) Then Continue For
                    POP_AddLine(list1, [single])
                    count = count + 1
                    If criteria.InpLimitChk AndAlso count > criteria.InpLimit Then
                        Exit For
                    End If
                    StopCount = StopCount + 1
                    If StopCount > checkForStop Then
                        StopCount = 0
                        Application.DoEvents()
                        If stopFlg Then
                            Exit For
                        End If
                    End If
                Next
            End If


            criteria.resultCount = count
        Catch ex As Exception
            MsgBox("Error:" & ex.Message & " at " & LastErrorPosition2, MsgBoxStyle.Critical, ApplicationName)
        Finally
            mgrPOPcoordinator.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Builds one purchase document row from a late-bound item, so live order items,
    ''' order-and-return items and archived views all pass through as long as they expose these
    ''' members.
    ''' </summary>
    Sub POP_AddLine(ByVal list1 As ListView, ByVal item As Object, Optional ByVal code As String = "")
        Dim includeCustomersWithBlockStatus As Boolean = True
        If includeCustomersWithBlockStatus Then
            Dim NewItem As New System.Windows.Forms.ListViewItem
            Dim OStatus = ""
            ' Statuses outside the five listed show as "N/A".
            Select Case item.DocumentStatus
                Case DocumentStatusEnum.OnHold : OStatus = "OnHold"
                Case DocumentStatusEnum.Live : OStatus = "Live"
                Case DocumentStatusEnum.Dispute : OStatus = "Dispute"
                Case DocumentStatusEnum.Complete : OStatus = "Complete"
                Case DocumentStatusEnum.Cancel : OStatus = "Cancel"
                Case Else : OStatus = "N/A"
            End Select

            Dim TT = ""
            ' DocumentType is compared against the listed enum values; a type matching none shows
            ' "N/A".
            Select Case item.DocumentType
                Case SOPDocumentTypeEnum.CreditNote : TT = "CrdNo"
                Case SOPDocumentTypeEnum.Invoice : TT = "Invoice"
                Case SOPDocumentTypeEnum.Order : TT = "Order"
                Case SOPDocumentTypeEnum.ProForma : TT = "Proform"
                Case SOPDocumentTypeEnum.Quote : TT = "Quote"
                Case SOPDocumentTypeEnum.Repeat : TT = "Repeat"
                Case SOPDocumentTypeEnum.Returns : TT = "Return"
                Case SOPDocumentTypeEnum.TaxCreditNote : TT = "TaxCrd"
                Case SOPDocumentTypeEnum.TaxInvoice : TT = "TaxInv"
                Case SOPDocumentTypeEnum.TOrder : TT = "TOrder"
                Case Else : TT = "N/A"
            End Select

            ' Only the stock-item query passes a code, so its keys read like "PO_123_Live_ABC".
            If Not code = "" Then
                NewItem.Text = "PO_" & item.DocumentNo.ToString & "_" & OStatus & "_" & code
            Else
                NewItem.Text = "PO_" & item.DocumentNo.ToString & "_" & OStatus
            End If

            NewItem.SubItems.Add(item.DocumentNo.ToString)
            NewItem.SubItems.Add(CDate(item.DocumentDate).Date)
            NewItem.SubItems.Add(TT)

            NewItem.SubItems.Add(OStatus)
            NewItem.SubItems.Add(item.AccountReference)
            NewItem.SubItems.Add(item.AccountName)
            NewItem.SubItems.Add(item.TraderRefNo)
            ' The value is always added; in the stock-item layout its column has width 0.
            NewItem.SubItems.Add(Format(CDbl(item.DocumentValue), Globals.acc.curDB.sysSettings.DP_PriceMask))

            list1.Items.Add(NewItem)
            NewItem = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Nine-column quote layout, also used by the pro forma query; the first column is hidden at
    ''' width 0 for a single quote number.
    ''' </summary>
    Sub SQU_by_Customer_Configure_List(ByVal list1 As ListView, ByVal forceSingle As Boolean)
        list1.Items.Clear()
        list1.Columns.Clear()
        If SingleTransaction Or forceSingle Then
            list1.CheckBoxes = False
            list1.MultiSelect = False
        Else
            list1.CheckBoxes = True
            list1.MultiSelect = True

        End If
        list1.View = View.Details
        list1.GridLines = True
        list1.FullRowSelect = True
        If forceSingle Then
            list1.Columns.Add("", 0, HorizontalAlignment.Left)
        Else
            list1.Columns.Add("", col_Id, HorizontalAlignment.Left)
        End If
        list1.Columns.Add("Quote No", col_DocumentNo, HorizontalAlignment.Left)
        list1.Columns.Add("Quote Date", col_DocumentDate, HorizontalAlignment.Left)
        list1.Columns.Add("Type", col_DocumentType, HorizontalAlignment.Left)
        list1.Columns.Add("Quote Status", col_DocumentStatus, HorizontalAlignment.Left)
        list1.Columns.Add("A/C Ref", col_AccountReference, HorizontalAlignment.Left)
        list1.Columns.Add("Customer Name", col_AccountName, HorizontalAlignment.Left)
        list1.Columns.Add("Customer Order No", col_TraderRefNo, HorizontalAlignment.Left)
        list1.Columns.Add("Value", col_DocumentValue, HorizontalAlignment.Left)
    End Sub

    ''' <summary>
    ''' True when an upper order number is set and the item's number (late-bound, as in the
    ''' AddLine routines) lies above it.
    ''' </summary>
    Function aboveOrderNoTo(ByVal item As Object, ByVal orderNoTo As String) As Boolean
        ' For orderNoTo "0000000050", a row numbered "51" gives Val 51 > 50 and returns True; an
        ' empty orderNoTo always returns False, so the loops keep every row.
        Return orderNoTo <> "" AndAlso Val(item.DocumentNo) > Val(orderNoTo)
    End Function
    ''' <summary>
    ''' Turns a typed document number or dash range into a ten-digit zero-padded bound; ToFlg picks
    ''' the upper end. Without a dash both calls return the same value, which is how callers detect
    ''' a single document.
    ''' </summary>
    Function processToAndFrom(ByVal code As String, ByVal ToFlg As Boolean) As String

        ' Only a dash switches to range handling, so "45" gives "0000000045" for both the lower
        ' and upper bound.
        If code.Contains("-") Then
            If ToFlg Then
                Globals.Tools.Text.ExtractCode(code, True, "-")
                ' When code is empty after the ExtractCode call, the upper bound becomes the
                ' largest ten-digit number, leaving the range open above.
                If code = "" Then
                    code = "9999999999"
                End If
                ' Val reads leading digits and stops at the first other character, then the mask
                ' pads to ten digits: "50" becomes "0000000050".
                Return Format(Val(code), "0000000000")
            Else
                ' The lower bound is whatever ExtractCode returns for the part before the dash,
                ' converted and padded the same way.
                Dim tCode As String = Globals.Tools.Text.ExtractCode(code, False, "-")
                Return Format(Val(tCode), "0000000000")
            End If
        Else
            ' Text with no leading digits gives Val 0, so a non-numeric code becomes "0000000000"
            ' for both bounds.
            Return Format(Val(code), "0000000000")
        End If
    End Function


End Class
