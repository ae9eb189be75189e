''' <summary>
''' A dialog for picking transactions of one kind: quotes, pro formas, invoices, sales orders or
''' purchase orders. It filters them by customer or supplier, stock item, reference, customer
''' reference, dates and flags, fills transList with the matches and hands back the chosen ones. The
''' caller first calls setTransType, which maps a short code to the type combo and lays out the
''' filters. readTransType then shows or hides controls and copies the type onto the shared
''' editTransToList object, and Button1_Click uses that object to run one query into transList and
''' count the hits into a criteria record. Filter values go through LoadOrSaveFormText at setup, on
''' search, cancel and accept. On close, retOK holds a result code and selectedList the first-column
''' texts of the picked rows; the form is only hidden, so the caller reads both afterwards.
''' </summary>
Public Class frmEditTransGet
    ''' <summary>
    ''' Result code read by the caller once the form is hidden: "#CANCEL" from Button3, "#OVERITE"
    ''' from Button2 or "#ADD" from Button5; it stays empty until one of those runs.
    ''' </summary>
    Public retOK As String = ""
    ''' <summary>
    ''' Rebuilt on each AddToList call with the column 0 text of every checked or selected row, in
    ''' list order.
    ''' </summary>
    Public selectedList As New List(Of String)
    ''' <summary>
    ''' Only read by readTransType; nothing in this class changes it, so the stock box starts
    ''' visible before the per-type rules override it.
    ''' </summary>
    Private stockFilterEnabled As Boolean = True
    ''' <summary>
    ''' Shared query state: readTransType writes transType and isCustomer, setTransType writes
    ''' SingleTransaction and Button1_Click writes stopFlg, then passes this object's query methods
    ''' the list view to fill.
    ''' </summary>
    Private transListObj As editTransToList = New editTransToList

    ''' <summary>
    ''' Set while one key box's TextChanged handler clears the other key boxes, so the TextChanged
    ''' events raised by that clearing return at once instead of clearing in turn.
    ''' </summary>
    Private inhibitEvents As Boolean = False
    ''' <summary>
    ''' Default row limit, written into InpLimit on reset and handed to the persistence code as the
    ''' default for that box.
    ''' </summary>
    Const limitToSet = 200

    '*******************************************************************************************************
    ' This sets the nature of the form depending upon which type of transaction it is to handle; these
    ' are mapped to a two char string.
    '*******************************************************************************************************
    Public Sub setTransType(ByVal transType As String, ByVal SingleTransaction_ As Boolean, ByVal isEditing As Boolean, ByVal CompanyName As String)
        '-----------------------------------------------
        On Error Resume Next
        ' A fresh object per call, so the type, customer flag and stop flag from an earlier use of
        ' the dialog do not carry over.
        transListObj = New editTransToList
        transListObj.SingleTransaction = SingleTransaction_

        Me.Text = "Extract Transactions from " & CompanyName

        ' Default window runs from one year before now to three months after it, fifteen months in
        ' all; Button4 resets to the same window.
        inpFrom.Value = DateAdd(DateInterval.Year, -1, Now)
        InpTo.Value = DateAdd(DateInterval.Month, 3, Now)

        ' Runs after the default dates are set, so any values it puts into the controls take the
        ' place of those defaults.
        LoadOrSaveFormText(0)

        ' When editing, the add path (Button5, retOK "#ADD") is turned off, leaving overwrite or
        ' cancel.
        If isEditing Then
            Button5.Enabled = False
        Else
            Button5.Enabled = True
        End If

        ' Two codes, "SI" and "SIM", both give Invoice; no code maps to Sales Order, and any
        ' unmatched code leaves the combo text as loaded, whose persisted default is "Sales
        ' Order".
        Select Case transType
            Case "SQ"
                InpTranType.Text = "Quote"
            Case "SP"
                InpTranType.Text = "Pro Forma"
            Case "SI", "SIM"
                InpTranType.Text = "Invoice"
            Case "PO"
                InpTranType.Text = "Purchase Order"
        End Select

        ' Applies the layout and the transListObj type for whatever the combo now shows.
        readTransType()

    End Sub
    ''' <summary>
    ''' The Select All button and the over-limit label stay hidden and the status text empty until a
    ''' search with more than one hit shows them.
    ''' </summary>
    Private Sub frmEditTransGet_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Button6.Visible = False
        Label4.Text = ""
        Label6.Visible = False
    End Sub
    '**************************************************************************
    ' Standard date+ time for period, reset to point filters
    '**************************************************************************
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Resets every filter to its default: the same fifteen-month window as setTransType, empty
        ' key boxes, a limit of 200 with the limit switched on, and all other flags off.
        inpFrom.Value = DateAdd(DateInterval.Year, -1, Now)
        InpTo.Value = DateAdd(DateInterval.Month, 3, Now)
        InpStock.Text = ""
        InpCustRef.Text = ""
        InpRef.Text = ""
        InpCustomer.Text = ""
        ' The integer constant is converted to the text "200" here; Button1 turns it back into a
        ' number through Val.
        InpLimit.Text = limitToSet
        InpArchivedChk.Checked = False
        InpCompletedChk.Checked = False
        InpAndChk.Checked = False
        InpLimitChk.Checked = True
        ' Relayout is needed because clearing the stock box can bring back the date and archived
        ' controls for sales and purchase orders.
        readTransType()
    End Sub
    '**************************************************************************
    ' This adds all the selected invoices to the collection
    '**************************************************************************
    Public Function AddToList() As Boolean
        ' DoEvents lets the new caption and the hourglass paint before the rows are gathered.
        Me.Text = "Reading Transaction"
        Application.DoEvents()
        Tools.Visual.HourGlass(True)
        ' Cleared first, so rows picked in an earlier call never stay in the result.
        selectedList.Clear()
        Dim s As String = ""
        Dim num As Long = 0
        ' With check boxes shown, ticked rows count; after a single-hit search the check boxes are
        ' off, so the highlighted row is read from SelectedItems instead.
        If transList.CheckBoxes Then
            For Each Item As ListViewItem In transList.CheckedItems
                s = s & Item.SubItems(0).Text
                selectedList.Add(Item.SubItems(0).Text)
                ' num only flags that at least one row was taken; it is set to 1, not counted.
                num = 1
            Next
        Else
            For Each Item As ListViewItem In transList.SelectedItems
                s = s & Item.SubItems(0).Text
                selectedList.Add(Item.SubItems(0).Text)
                num = 1

            Next
        End If
        Tools.Visual.HourGlass(False)
        ' False when nothing was ticked or selected, which makes Button2 and Button5 return
        ' without closing the form.
        Return num > 0
    End Function
    '**************************************************************************
    ' Text field changes.
    '**************************************************************************
    Public Sub readTransType()
        '-----------------------------------------------
        On Error Resume Next
        ' Starts as supplier side; only the customer-side types below set it True, so Purchase
        ' Order and any unmatched combo text show "Supplier:".
        transListObj.isCustomer = False

        ' Base visibility first; the Select Case below then hides or shows controls for the chosen
        ' type, so the later settings win.
        If stockFilterEnabled Then
            InpStock.Visible = True
            Label14.Visible = True
        Else
            InpStock.Visible = False
            Label14.Visible = False
        End If

        ' Reference, customer reference, dates and both flags start visible for every type.
        InpRef.Visible = True
        Label13.Visible = True

        InpCustRef.Visible = True
        Label15.Visible = True
        Label3.Visible = True
        InpAndChk.Visible = True
        inpFrom.Visible = True
        InpTo.Visible = True
        InpArchivedChk.Visible = True
        InpCompletedChk.Visible = True

        If InpAndChk.CheckAlign Then
            inpFrom.Enabled = True
            InpTo.Enabled = True
            Label3.Enabled = True
        Else
            inpFrom.Enabled = False
            InpTo.Enabled = False
            Label3.Enabled = False
        End If

        ' Keyed on the combo's display text, which must match these literals exactly; setTransType
        ' and the persisted default both use them.
        Select Case InpTranType.Text
            ' Quotes, pro formas and invoices use the customer side, hide the archived flag and
            ' the stock box, and set Button1's caption, which Button1_Click later saves and
            ' restores.
            Case "Quote"
                transListObj.isCustomer = True
                transListObj.transType = editTransToList.transTypeEnum.Quote
                InpArchivedChk.Visible = False
                InpCompletedChk.Visible = True

                InpStock.Visible = False
                Label14.Visible = False
                Button1.Text = "Get Quotes"

            Case "Pro Forma"
                transListObj.isCustomer = True
                transListObj.transType = editTransToList.transTypeEnum.ProForma
                InpArchivedChk.Visible = False
                InpCompletedChk.Visible = True

                InpStock.Visible = False
                Label14.Visible = False
                Button1.Text = "Get Pro Formas"

            Case "Invoice"
                transListObj.isCustomer = True
                transListObj.transType = editTransToList.transTypeEnum.Invoice
                InpArchivedChk.Visible = False
                InpCompletedChk.Visible = True

                InpStock.Visible = False
                Label14.Visible = False
                Button1.Text = "Get Invoices"

            ' Sales orders keep the stock box; once a stock code is entered, dates, the and-flag
            ' and archived are hidden, matching Button1 forcing archived off for stock searches.
            Case "Sales Order"
                transListObj.isCustomer = True
                transListObj.transType = editTransToList.transTypeEnum.SalesOrder
                If InpStock.Text <> "" Then
                    Label3.Visible = False
                    InpAndChk.Visible = False
                    inpFrom.Visible = False
                    InpTo.Visible = False
                    InpArchivedChk.Visible = False
                End If
                Button1.Text = "Get Sales Orders"

            ' Purchase orders are the supplier side: the stock box is always shown and the
            ' customer reference box hidden, with the same stock-code rule as sales orders.
            Case "Purchase Order"
                transListObj.isCustomer = False
                transListObj.transType = editTransToList.transTypeEnum.PurchaseOrder
                InpStock.Visible = True
                Label14.Visible = True

                InpCustRef.Visible = False
                Label15.Visible = False

                If InpStock.Text <> "" Then
                    Label3.Visible = False
                    InpAndChk.Visible = False
                    inpFrom.Visible = False
                    InpTo.Visible = False
                    InpArchivedChk.Visible = False
                End If
                Button1.Text = "Get Purchase Orders"

        End Select
        ' Caption for the customer box follows isCustomer, so it reads "Supplier:" only for
        ' purchase orders or unmatched types.
        If transListObj.isCustomer Then
            Label32.Text = "Customer:"
        Else
            Label32.Text = "Supplier:"
        End If

    End Sub
    '**********************************************************************************
    ' Issues read statement based upon filter flags in the form.
    '**********************************************************************************
    '-----------------------------------------------
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' Button1 doubles as the stop control: while its caption reads "Stop", a click only raises
        ' stopFlg for the running query and returns.
        If Button1.Text = "Stop" Then
            transListObj.stopFlg = True
            Exit Sub
        End If


        ' Cleared before each run so a stop from the previous search does not end this one at
        ' once.
        transListObj.stopFlg = False

        ' Saves the current filters before the query runs.
        LoadOrSaveFormText(-1)

        ' Brings transListObj.transType into line with the combo before the dispatch below reads
        ' it.
        readTransType()
        ' The "Get ..." caption is kept here and put back once the search ends.
        Dim orgText As String = Button1.Text
        Button1.Text = "Stop"
        Application.DoEvents()
        ' Hidden until this search reports more than one hit.
        Button6.Visible = False

        ' Crit carries the filters into the query methods and brings back resultCount; Val reads
        ' only the leading number, so "150x" gives 150 and "abc" gives 0.
        Dim Crit As New editTransToList.criteraRec With {
            .fromDate = inpFrom.Value,
            .toDate = InpTo.Value,
            .InpAndChk = InpAndChk.Checked,
            .InpCompletedChk = InpCompletedChk.Checked,
            .InpArchivedChk = InpArchivedChk.Checked,
            .InpLimitChk = InpLimitChk.Checked,
            .InpLimit = CLng(Val(InpLimit.Text)),
            .resultCount = 0
            }

        '-----------------------------------------------

        Try
            Me.Cursor = Cursors.WaitCursor

            ' Only one lookup runs: the first non-empty of customer, stock (sales and purchase
            ' orders only), reference and customer reference, else everything; the TextChanged
            ' handlers normally leave just one of these filled.
            If InpCustomer.Text <> "" Then
                Dim s As String = InpCustomer.Text
                ' The box may hold text chosen in the search dialog; it is copied to s and passed
                ' to ExtractCodeIfNeedBe with a comma separator before s is used as the key.
                Tools.Text.ExtractCodeIfNeedBe(s, ",")
                Select Case transListObj.transType
                    Case editTransToList.transTypeEnum.Quote
                        transListObj.SQU_by_Customer(transList, s, editTransToList.queryCriteriaEnum.byCustomer, Crit)
                    Case editTransToList.transTypeEnum.ProForma
                        transListObj.SP_by_Customer(transList, s, editTransToList.queryCriteriaEnum.byCustomer, Crit)
                    Case editTransToList.transTypeEnum.Invoice
                        transListObj.SIN_by_Customer(transList, s, editTransToList.queryCriteriaEnum.byCustomer, Crit)
                    Case editTransToList.transTypeEnum.SalesOrder
                        transListObj.SOP_by_Customer(transList, s, editTransToList.queryCriteriaEnum.byCustomer, Crit)
                    Case editTransToList.transTypeEnum.PurchaseOrder
                        ' Purchase orders go through the supplier query, but with the same
                        ' byCustomer criterion as the customer-side types.
                        transListObj.POP_by_Supplier(transList, s, editTransToList.queryCriteriaEnum.byCustomer, Crit)

                End Select

            ElseIf InpStock.Text <> "" And
                (transListObj.transType = editTransToList.transTypeEnum.SalesOrder Or
                 transListObj.transType = editTransToList.transTypeEnum.PurchaseOrder) Then

                ' Reached only for sales and purchase orders because of the condition above, so
                ' the first three cases here never act.
                Dim s As String = InpStock.Text
                Tools.Text.ExtractCodeIfNeedBe(s, ",")
                Select Case transListObj.transType
                    Case editTransToList.transTypeEnum.Quote

                    Case editTransToList.transTypeEnum.ProForma
                    Case editTransToList.transTypeEnum.Invoice
                    Case editTransToList.transTypeEnum.SalesOrder
                        ' Stock searches run with archived switched off even when the box was
                        ' ticked.
                        If Crit.InpArchivedChk Then Crit.InpArchivedChk = False ' archive not supported
                        transListObj.SOP_by_StockItem(transList, s, Crit)
                    Case editTransToList.transTypeEnum.PurchaseOrder
                        If Crit.InpArchivedChk Then Crit.InpArchivedChk = False ' archive not supported
                        transListObj.POP_by_StockItem(transList, s, Crit)
                End Select
            ElseIf InpRef.Text <> "" Then

                ' Each type is queried by its document reference through the same method as the
                ' customer search, with byRefNo as the criterion.
                Select Case transListObj.transType
                    Case editTransToList.transTypeEnum.Quote
                        transListObj.SQU_by_Customer(transList, InpRef.Text, editTransToList.queryCriteriaEnum.byRefNo, Crit)
                    Case editTransToList.transTypeEnum.ProForma
                        transListObj.SP_by_Customer(transList, InpRef.Text, editTransToList.queryCriteriaEnum.byRefNo, Crit)
                    Case editTransToList.transTypeEnum.Invoice
                        transListObj.SIN_by_Customer(transList, InpRef.Text, editTransToList.queryCriteriaEnum.byRefNo, Crit)
                    Case editTransToList.transTypeEnum.SalesOrder
                        transListObj.SOP_by_Customer(transList, InpRef.Text, editTransToList.queryCriteriaEnum.byRefNo, Crit)
                    Case editTransToList.transTypeEnum.PurchaseOrder
                        transListObj.POP_by_Supplier(transList, InpRef.Text, editTransToList.queryCriteriaEnum.byRefNo, Crit)
                End Select
            ElseIf InpCustRef.Text <> "" Then

                ' Customer reference search; for purchase orders no query is run, so resultCount
                ' stays 0 and "Nothing found" is shown.
                Select Case transListObj.transType
                    Case editTransToList.transTypeEnum.Quote
                        transListObj.SQU_by_Customer(transList, InpCustRef.Text, editTransToList.queryCriteriaEnum.byCustRefNo, Crit)
                    Case editTransToList.transTypeEnum.ProForma
                        transListObj.SP_by_Customer(transList, InpCustRef.Text, editTransToList.queryCriteriaEnum.byCustRefNo, Crit)
                    Case editTransToList.transTypeEnum.Invoice
                        transListObj.SIN_by_Customer(transList, InpCustRef.Text, editTransToList.queryCriteriaEnum.byCustRefNo, Crit)
                    Case editTransToList.transTypeEnum.SalesOrder
                        transListObj.SOP_by_Customer(transList, InpCustRef.Text, editTransToList.queryCriteriaEnum.byCustRefNo, Crit)
                    Case editTransToList.transTypeEnum.PurchaseOrder
                End Select
            Else
                ' With no key entered the key is empty and the criterion is all, so only the
                ' dates, flags and limit in Crit narrow the result.
                Select Case transListObj.transType
                    Case editTransToList.transTypeEnum.Quote
                        transListObj.SQU_by_Customer(transList, "", editTransToList.queryCriteriaEnum.all, Crit)
                    Case editTransToList.transTypeEnum.ProForma
                        transListObj.SP_by_Customer(transList, "", editTransToList.queryCriteriaEnum.all, Crit)
                    Case editTransToList.transTypeEnum.Invoice
                        transListObj.SIN_by_Customer(transList, "", editTransToList.queryCriteriaEnum.all, Crit)
                    Case editTransToList.transTypeEnum.SalesOrder
                        transListObj.SOP_by_Customer(transList, "", editTransToList.queryCriteriaEnum.all, Crit)
                    Case editTransToList.transTypeEnum.PurchaseOrder
                        transListObj.POP_by_Supplier(transList, "", editTransToList.queryCriteriaEnum.all, Crit)
                End Select
            End If


        Catch ex As Exception

        Finally
            ' Runs whether the query returns or throws; an exception is dropped by the empty
            ' Catch, so the result reporting below still uses whatever resultCount was set.
            Me.Cursor = Cursors.Default
        End Try

        ' The over-limit warning from a previous search is hidden until this result decides it
        ' again.
        Label6.Visible = False
        If Crit.resultCount = 0 Then
            Label4.Text = "Nothing found"
        ElseIf Crit.resultCount = 1 Then
            ' With one hit, check boxes are turned off and the row is selected and focused, so
            ' Button2 or Button5 take it through SelectedItems with no more clicks.
            transList.CheckBoxes = False
            transList.Items(0).Selected = True
            transList.Items(0).EnsureVisible()
            transList.Focus()
            Label4.Text = "Found 1 record"
        Else
            ' Only multi-hit results offer Select All; Button6_Click then ticks or unticks every
            ' row.
            Button6.Visible = True
            Button6.Text = "Select All"
            Label4.Text = "Found " & Crit.resultCount & " records"

            If transListObj.SingleTransaction Then
                ' Zero width hides column 0 from view; its text is still what AddToList collects.
                transList.Columns(0).Width = 0 ' suppress
            End If

            ' The warning shows only when the limit is on and the count exceeds it, for example a
            ' limit of 200 with 250 reported hits; with 200 hits it stays hidden.
            If Crit.InpLimitChk Then
                If Crit.resultCount > Crit.InpLimit Then
                    Label6.Visible = True
                End If
            End If
        End If

        ' Restores the "Get ..." caption, which also ends the Stop mode tested at the top.
        Button1.Text = orgText

    End Sub

    Public Sub LoadOrSaveFormText(ByVal SaveFlg As Integer)
        '----------------------------------------------------------------------------------------------
        On Error Resume Next
        ' The storage key joins the network directory setting with values from
        ' templateStructControl and the active sheet name, so each such combination keeps its own
        ' saved filter set; errors here are skipped by On Error Resume Next.
        Dim useForm As New zpersistantForm(SaveFlg, Globals.settings.NetWorkDirectory & "\" & Globals.templateStructControl.GetCurrentAlCell & "_" & Globals.excelHelper.ActiveSheetGetName)
        With useForm
            ' Each control is registered between the start and end calls, with a default where one
            ' is given.
            .LoadOrSaveFormText_Start()

            .MakeTxtPersistant(inpFrom, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpTo, zpersistantForm.fieldType.textBox, Nothing)

            .MakeTxtPersistant(InpStock, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpCustRef, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpRef, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpCustomer, zpersistantForm.fieldType.textBox, Nothing)

            ' The limit box falls back to limitToSet, 200, when nothing is stored.
            .MakeTxtPersistant(InpLimit, zpersistantForm.fieldType.textBox, limitToSet)
            .MakeTxtPersistant(InpArchivedChk, zpersistantForm.fieldType.checkBox, Nothing)
            .MakeTxtPersistant(InpCompletedChk, zpersistantForm.fieldType.checkBox, Nothing)
            .MakeTxtPersistant(InpAndChk, zpersistantForm.fieldType.checkBox, Nothing)
            .MakeTxtPersistant(InpLimitChk, zpersistantForm.fieldType.checkBox, Nothing)
            ' The type combo falls back to "Sales Order", which is why a code that setTransType
            ' does not map still leaves a valid type.
            .MakeTxtPersistant(InpTranType, zpersistantForm.fieldType.listBox, "Sales Order")


            .LoadOrSaveFormText_End()
        End With
        '----------------------------------------------------------------------------------------------

    End Sub
    '***************************************************************
    ' This flip the previously selected search criteria
    '***************************************************************
    Private Sub InpCustomer_LostFocus(sender As Object, e As EventArgs) Handles InpCustomer.LostFocus
        '-----------------------------------------------
        On Error Resume Next
        ' Nothing to look up for an empty box, so the dialog is not opened.
        If InpCustomer.Text = "" Then Exit Sub
        ' Near-zero opacity makes this form almost invisible while the search dialog is open; it
        ' is set back to 1 afterwards.
        Opacity = 0.01
        ' Called first so isCustomer matches the current combo choice, which picks the customer or
        ' supplier search below.
        readTransType()
        If transListObj.isCustomer Then
            searchFor("Cust", InpCustomer)
        Else
            searchFor("Supp", InpCustomer)
        End If
        ' Called again because the search may have changed the box text, and the layout depends on
        ' the filter boxes.
        readTransType()
        Opacity = 1
    End Sub
    Private Sub InpStock_LostFocus(sender As Object, e As EventArgs) Handles InpStock.LostFocus
        '-----------------------------------------------
        If InpStock.Text = "" Then Exit Sub
        ' Same opacity trick as the customer box; readTransType runs afterwards so a stock code
        ' now set hides the date controls for sales and purchase orders.
        Opacity = 0.01
        searchFor("Stock", InpStock)
        Opacity = 1
        readTransType()
    End Sub

    '***************************************************************
    '  This provides common code to implement the standard search 
    '  for functions against a control. The idea is that it provides
    '  a concise call on the indicated control text.
    ' ************************************************************
    '-----------------------------------------------
    Public Sub searchFor(ByVal TypeOfSearch As String, ByVal contol As TextBox, Optional ByVal length As Long = 6)
        '-----------------------------------------------
        If Len(contol.Text) > 0 Then
            ' Each case replaces the control text with what SearchForTyedSoFar returns, starting
            ' from the text typed so far.
            Select Case TypeOfSearch
                Case "DEP"
                    contol.Text = acc.curDB.gl.lookup.department.SearchForTyedSoFar(False, contol.Text, "Search for Department", True, -1, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "CC"
                    contol.Text = acc.curDB.gl.lookup.costCentre.SearchForTyedSoFar(False, contol.Text, "Search for CostCentre", True, -1, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "NOM"
                    contol.Text = acc.curDB.gl.SearchForTyedSoFar(False, contol.Text, "Search for Nominal", True, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "NOM31"
                    contol.Text = acc.curDB.gl.SearchForTyedSoFar(False, contol.Text, "Search for Nominal UK Sales", True, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, CStr(31))
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "NOMexp"
                    contol.Text = acc.curDB.gl.SearchForTyedSoFar(False, contol.Text, "Search for Nominal - Expenses", True, SageLine200gl.NominalTypeEnum.Expense, SageLine200gl.NominalMajTypeEnum.none, True, "")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "NOMinc"
                    contol.Text = acc.curDB.gl.SearchForTyedSoFar(False, contol.Text, "Search for Nominal - Income", True, SageLine200gl.NominalTypeEnum.Income, SageLine200gl.NominalMajTypeEnum.none, True, "")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "Tax"
                    contol.Text = acc.curDB.vat.SearchForTyedSoFar(False, contol.Text, "Search for VAT Code", True, False, False, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "Cur"
                    contol.Text = acc.curDB.currency.SearchForTyedSoFar(False, contol.Text, "Search for Currency", True, False, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                ' This form only passes "Cust", "Supp" and "Stock", from the two LostFocus
                ' handlers.
                Case "Cust"
                    contol.Text = acc.curDB.customer.SearchForTyedSoFar(False, contol.Text, "Search for Customer", True, SageLine200Customer.custFilters.none)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "Supp"
                    contol.Text = acc.curDB.supplier.SearchForTyedSoFar(False, contol.Text, "Search for Supplier", True, False, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "Stock"
                    contol.Text = acc.curDB.stock.SearchForTyedSoFar(False, contol.Text, "Search for Stock", True, False, False, False, 0)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "Loc"
                    contol.Text = acc.curDB.stock.lookup.location.SearchForTyedSoFar(False, contol.Text, "Search for Location", True, 150, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "Role"
                    contol.Text = acc.curDB.custsuppLookup.roleCategory.SearchForTyedSoFar(False, contol.Text, "Search for Role")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "CountryCode"
                    contol.Text = acc.curDB.lookup.countryCode.SearchForTyedSoFar(False, contol.Text, "Search for Country Code", True, -1, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "Bureau"
                    contol.Text = acc.curDB.custsuppLookup.bureau.SearchForTyedSoFar(False, contol.Text, "Search for Bureau")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "FinanceCharges"
                    contol.Text = acc.curDB.custsuppLookup.financeCharges.SearchForTyedSoFar(False, contol.Text, "Search for Finance Charges")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "CreditPositions"
                    contol.Text = acc.curDB.custsuppLookup.creditPositions.SearchForTyedSoFar(False, contol.Text, "Search for Credit Positions")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "OrderValueDiscounts"
                    contol.Text = acc.curDB.priceBook.lookup.orderValueDiscounts.SearchForTyedSoFar(False, contol.Text, "Search for Order Value Discounts", False, -1, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "DiscountGroups"
                    contol.Text = acc.curDB.priceBook.lookup.groupDiscount.SearchForTyedSoFar(False, contol.Text, "Search for Discount Groups", False, -1, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "PriceBands"
                    contol.Text = acc.curDB.priceBook.lookup.priceBands.SearchForTyedSoFar(False, contol.Text, "Search for Price Bands")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "BankAccount"
                    contol.Text = acc.curDB.gl.lookup.bankAccount.SearchForTyedSoFar(False, contol.Text, "Search for Bank Account", True, -1, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "UOM"
                    contol.Text = acc.curDB.stock.lookup.UOM.SearchForTyedSoFar(False, contol.Text, "Search for UOM")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "StockGroup"
                    contol.Text = acc.curDB.stock.lookup.stockGroup.SearchForTyedSoFar(False, contol.Text, "Search for Stock Group", True, 150, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "DocInvoice"
                    contol.Text = acc.curDB.lookup.docLayout.SearchForTyedSoFar(False, contol.Text, "Search for Invoice Document", Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SIN)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "DocCredit"
                    contol.Text = acc.curDB.lookup.docLayout.SearchForTyedSoFar(False, contol.Text, "Search for Credit Document", Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SLCredit)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "DocStatement"
                    contol.Text = acc.curDB.lookup.docLayout.SearchForTyedSoFar(False, contol.Text, "Search for Statement Document", Sage200lookup.SageLine200DocumentLayout.SageLine200docType.statement)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "ContactSalutation"
                    contol.Text = acc.curDB.custsuppLookup.contactSaluatation.SearchForTyedSoFar(False, contol.Text, "Search for Contact Salutation")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "CustAnal1"
                    contol.Text = acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anCustomer, 1, False, contol.Text)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "NomReportCat"
                    contol.Text = acc.curDB.gl.lookup.nominalCategory.SearchForTyedSoFar(False, contol.Text, "Search for Nominal Category", True)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "FactorHouse"
                    contol.Text = acc.curDB.custsuppLookup.factorHouse.SearchForTyedSoFar(False, contol.Text, "Search for Factor House")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "PayGroup"
                    contol.Text = acc.curDB.custsuppLookup.payGroup.SearchForTyedSoFar(False, contol.Text, "Search for Payment", True, -1, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "WOCategory"
                    contol.Text = acc.curDB.stock.lookup.adjWOcategories.SearchForTyedSoFar(False, contol.Text, "Search for WOCategory")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "PaymentMethod"
                    contol.Text = acc.curDB.lookup.SopPaymentMethod.SearchForTyedSoFar(False, contol.Text, "Search for PaymentMethod")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "SOPAddCharge"
                    contol.Text = acc.curDB.stock.lookup.SOPaddCharge.SearchForTyedSoFar(False, contol.Text, "Search for SOPAddCharge", False, -1, False)
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
                Case "StockUOM"
                    contol.Text = acc.curDB.stock.StockUOM.SearchForTyedSoFar(False, contol.Text, "Search for StockUOM")
                    Dim strArr As String = contol.Text
                    Tools.Text.ExtractCodeIfNeedBe(strArr, ",")
            End Select
        End If
    End Sub

    Private Sub InpTranType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles InpTranType.SelectedIndexChanged
        ' Relayout on each type change, so visibility, captions and transListObj.transType follow
        ' the combo.
        readTransType()
    End Sub
    Private Sub InpRef_TextChanged(sender As Object, e As EventArgs) Handles InpRef.TextChanged
        '-----------------------------------------------
        On Error Resume Next

        ' Returns during a clear started by another key box, so clearing does not cascade back.
        If inhibitEvents Then Exit Sub
        ' An empty box clears nothing, so erasing this box by hand, or the cascade itself, leaves
        ' the others alone.
        If InpRef.Text = "" Then Exit Sub
        inhibitEvents = True
        InpStock.Text = ""
        InpCustRef.Text = ""
        InpCustomer.Text = ""
        inhibitEvents = False

    End Sub
    Private Sub InpRef_LostFocus(sender As Object, e As EventArgs) Handles InpRef.LostFocus
    End Sub
    Private Sub InpCustRef_TextChanged(sender As Object, e As EventArgs) Handles InpCustRef.TextChanged
        '-----------------------------------------------
        On Error Resume Next

        ' Same rule as the reference box: a non-empty customer reference clears the other three
        ' key boxes.
        If inhibitEvents Then Exit Sub
        If InpCustRef.Text = "" Then Exit Sub
        inhibitEvents = True
        InpStock.Text = ""
        InpRef.Text = ""
        InpCustomer.Text = ""
        inhibitEvents = False
    End Sub

    Private Sub InpCustomer_TextChanged(sender As Object, e As EventArgs) Handles InpCustomer.TextChanged
        '-----------------------------------------------
        On Error Resume Next
        ' Same rule: typing a customer or supplier clears the stock, reference and customer
        ' reference boxes.
        If inhibitEvents Then Exit Sub
        If InpCustomer.Text = "" Then Exit Sub
        inhibitEvents = True
        InpStock.Text = ""
        InpCustRef.Text = ""
        InpRef.Text = ""
        inhibitEvents = False
        '-----------------------------------------------
    End Sub
    Private Sub InpStock_TextChanged(sender As Object, e As EventArgs) Handles InpStock.TextChanged
        On Error Resume Next
        ' Same rule: a stock code clears the three other key boxes, leaving stock as the only
        ' lookup key.
        If inhibitEvents Then Exit Sub
        If InpStock.Text = "" Then Exit Sub
        inhibitEvents = True
        InpCustRef.Text = ""
        InpRef.Text = ""
        InpCustomer.Text = ""
        inhibitEvents = False
    End Sub
    '**************************************************************************
    ' Cancel
    '**************************************************************************
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Filters are saved even on cancel; hiding rather than closing keeps retOK readable by the
        ' caller.
        retOK = "#CANCEL"
        LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Nothing picked keeps the form open with retOK unchanged.
        If AddToList() = False Then Exit Sub
        retOK = "#OVERITE"
        LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub
    '**************************************************************************
    ' Add to list
    '**************************************************************************
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' Same flow as Button2 but returns "#ADD"; the button is disabled when setTransType was
        ' called for editing.
        If AddToList() = False Then Exit Sub
        retOK = "#ADD"
        LoadOrSaveFormText(-1)
        Me.Hide()

    End Sub
    Private Sub Button68_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button68.Click
        ' Opens help under this form's topic key.
        Globals.windowManager.DoHelpInSettings("Sage200:TransExtract")
    End Sub

    '**************************************************************************
    ' Toggle the selection
    '**************************************************************************
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        ' Caption toggles each click; when check boxes are off, as after a single hit, only the
        ' caption changes.
        If Button6.Text = "Select All" Then
            If transList.CheckBoxes Then
                For Each Item As ListViewItem In transList.Items
                    Item.Checked = True
                Next
            End If
            Button6.Text = "DeSelect All"
        Else
            If transList.CheckBoxes Then
                For Each Item As ListViewItem In transList.Items
                    Item.Checked = False
                Next
            End If
            Button6.Text = "Select All"
        End If
    End Sub
    Private Sub transList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles transList.SelectedIndexChanged
    End Sub

    '****************************************************************************
    ' Given that the extract may return no data, I have coded against this 
    ' eventuallity.
    '****************************************************************************
    Private Sub transList_DrawItem(sender As Object, e As DrawListViewItemEventArgs) Handles transList.DrawItem
        ' An index of -1 has no item, so default drawing is used and no colour is set.
        If e.ItemIndex = -1 Then
            e.DrawDefault = True
            Exit Sub
        End If

        ' Default drawing does the painting; only the row colour is changed first.
        e.DrawDefault = True
        ' Odd indexes get a light green background, so index 3 (3 Mod 2 = 1) is tinted and index 4
        ' is not; the colour is set on the item itself, so it stays.
        If e.ItemIndex Mod 2 = 1 Then
            e.Item.BackColor = Color.FromArgb(236, 246, 236)
            e.Item.UseItemStyleForSubItems = True
        End If
    End Sub
    Private Sub transList_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs) Handles transList.DrawColumnHeader
        ' Needed when the list is owner drawn, since headers are otherwise left unpainted.
        e.DrawDefault = True
    End Sub

    Private Sub GroupBox3_Enter(sender As Object, e As EventArgs) Handles GroupBox3.Enter

    End Sub

    Private Sub Label32_Click(sender As Object, e As EventArgs) Handles Label32.Click

    End Sub

    Private Sub Label15_Click(sender As Object, e As EventArgs) Handles Label15.Click

    End Sub

    Private Sub Label13_Click(sender As Object, e As EventArgs) Handles Label13.Click

    End Sub

    Private Sub Label14_Click(sender As Object, e As EventArgs) Handles Label14.Click

    End Sub

    ''' <summary>
    ''' No action on a date change; the dates are only read when Button1 builds Crit.
    ''' </summary>
    Private Sub inpFrom_ValueChanged(sender As Object, e As EventArgs) Handles inpFrom.ValueChanged

    End Sub

    Private Sub GroupBoxDate_Enter(sender As Object, e As EventArgs) Handles GroupBoxDate.Enter

    End Sub

    ''' <summary>
    ''' The limit text is only read when a search builds Crit, through Val.
    ''' </summary>
    Private Sub InpLimit_TextChanged(sender As Object, e As EventArgs) Handles InpLimit.TextChanged

    End Sub

    Private Sub InpLimitChk_CheckedChanged(sender As Object, e As EventArgs) Handles InpLimitChk.CheckedChanged

    End Sub

    Private Sub InpArchivedChk_CheckedChanged(sender As Object, e As EventArgs) Handles InpArchivedChk.CheckedChanged

    End Sub

    ''' <summary>
    ''' Ticking this box does not itself run readTransType; the date controls' enabled state only
    ''' changes the next time readTransType runs.
    ''' </summary>
    Private Sub InpAndChk_CheckedChanged(sender As Object, e As EventArgs) Handles InpAndChk.CheckedChanged

    End Sub

    Private Sub InpCompletedChk_CheckedChanged(sender As Object, e As EventArgs) Handles InpCompletedChk.CheckedChanged

    End Sub

    Private Sub Label5_Click(sender As Object, e As EventArgs) Handles Label5.Click

    End Sub

    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click

    End Sub


    Private Sub InpTo_ValueChanged(sender As Object, e As EventArgs) Handles InpTo.ValueChanged

    End Sub

    Private Sub Label4_Click(sender As Object, e As EventArgs) Handles Label4.Click
    End Sub

    Private Sub Label6_Click(sender As Object, e As EventArgs) Handles Label6.Click

    End Sub

    Private Sub GroupBox1_Enter(sender As Object, e As EventArgs) Handles GroupBox1.Enter

    End Sub
End Class
