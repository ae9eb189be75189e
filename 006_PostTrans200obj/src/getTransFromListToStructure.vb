' Loads one existing sales order, pro forma, quote, invoice, credit note or purchase order from
' the Sage accounting objects into the inherited transHeader and transLines structures so that it
' can be edited. processItem takes a code split into a prefix, a document number, an optional
' status and an optional stock-code filter, resets both structures, and passes the parts to one of
' three loaders chosen by the prefix. Each loader finds the document by DocumentNo, copies the
' header fields, then walks the document lines, storing each one under a 1-based key with an
' edit-status string. logTransaction is meant to run after a successful load and writes what was
' loaded to the log. lastCode and LastErrorPosition2 are updated at each step so that a failure
' can be traced to the stage and line being read.
Imports Sage.Accounting
Imports Sage.ObjectStore
Imports Sage.Accounting.SOP
Imports Sage.Accounting.POP

Public Class getTransFromListToStructure
    Inherits editTransStructures
    ''' <summary>
    ''' Holds the prefix and document number being read, extended with " line n" inside the line
    ''' loops; it is only used to build the LastErrorPosition2 breadcrumb text.
    ''' </summary>
    Private lastCode As String = ""


    ''' <summary>
    ''' codeParts must have at least two elements (prefix, number), or the log line below throws. An
    ''' unrecognised prefix returns False with DataErrorText untouched, because ok starts as False
    ''' and Case Else does nothing. A loader returns False only when the document cannot be found;
    ''' other exceptions from the loaders propagate to the caller.
    ''' </summary>
    Public Function processItem(codeParts() As String, ByRef DataErrorText As String, frm As frmEditTransGet) As Boolean
        ' read the info in a record to create the object
        Dim ok As Boolean
        Dim prefix As String = ""
        Dim DocNo As String = ""
        Dim StockCodeFilter As String = ""
        Dim Status As String = ""

        ' Prefix and number are joined with no separator, so "SO" and "1234" log as "SO1234".
        LogAdd("============= " & codeParts(0) & codeParts(1) & " ===========")
        prefix = codeParts(0)
        DocNo = codeParts(1)
        ' Status and filter are optional and stay "" when absent; the loaders treat an empty
        ' filter as "take every line". For example {"SO","1234","Draft"} gives Status "Draft" and
        ' no filter.
        If codeParts.Count > 2 Then
            Status = codeParts(2)
        End If
        If codeParts.Count > 3 Then
            StockCodeFilter = codeParts(3)
        End If

        ' A fresh header and dictionary are needed for every item, because each loader adds lines
        ' with keys starting at 1 and would hit a duplicate key if the previous transaction's
        ' dictionary were reused.
        transHeader = New Sage200ImportTransHeaderEdit
        transLines = New Dictionary(Of Long, transLinesObjEdit) ' clear array for next transaction


        LastErrorPosition2 = "Reading " & prefix & codeParts(1)
        ' Shows progress in the calling form's title bar while the document is read.
        frm.Text = "Reading Transaction " & prefix & codeParts(1)
        ' SO, SP and SQ share the sales-order loader and differ only in transType; SI and SC use
        ' the invoice/credit loader; PO uses the purchase-order loader.
        Select Case prefix
            Case "SO"
                ok = getTransactionToMemorySO(prefix, DocNo, StockCodeFilter, Status, transTypeEnum.SalesOrder, DataErrorText)
            Case "SP"
                ok = getTransactionToMemorySO(prefix, DocNo, StockCodeFilter, Status, transTypeEnum.ProForma, DataErrorText)
            Case "SQ"
                ok = getTransactionToMemorySO(prefix, DocNo, StockCodeFilter, Status, transTypeEnum.Quote, DataErrorText)
            Case "SI"
                ok = getTransactionToMemorySI(prefix, DocNo, StockCodeFilter, Status, transTypeEnum.Invoice, DataErrorText)
            Case "SC"
                ok = getTransactionToMemorySI(prefix, DocNo, StockCodeFilter, Status, transTypeEnum.Credit, DataErrorText)
            Case "PO"
                ok = getTransactionToMemoryPO(prefix, DocNo, StockCodeFilter, Status, transTypeEnum.PurchaseOrder, DataErrorText)
            Case Else
        End Select

        Return ok
    End Function


    ''' <summary>
    ''' Reads whatever the last processItem call left in transHeader and transLines, so it only
    ''' reflects a transaction after a successful load.
    ''' </summary>
    Public Sub logTransaction()
        ' once it has been successfully processed, log some information
        '-------------------------------------------------------------
        Dim tempTHLLine As KeyValuePair(Of Long, transLinesObjEdit)

        With transHeader
            LogAdd("Ref:" & .THEdDocNo & " AcCode:" & .THAccCode)
            LogAdd("Due:" & CStr(.THDueDelDate) & " Date:" & CStr(.THTransDate))
            LogAdd("Status:" & .THEdStatus & " Date:" & CStr(.THTransDate))
        End With

        For Each tempTHLLine In transLines
            With tempTHLLine.Value
                ' Each line is logged behind a one-letter type tag (S, F, C, A); additional charge
                ' lines show TLAddChType where the others show the stock code, and lines with any
                ' other lineType are not logged.
                Select Case .lineType
                    Case lineTypeEnum.Standard
                        LogAdd("S " & " " & CStr(.TLQty) & " " & CStr(.TLUnitPrice) & " " & .TLStock & " " & .TLDesc)
                    Case lineTypeEnum.FreeText
                        LogAdd("F " & " " & CStr(.TLQty) & " " & CStr(.TLUnitPrice) & " " & .TLStock & " " & .TLDesc)
                    Case lineTypeEnum.Comment
                        LogAdd("C " & " " & CStr(.TLQty) & " " & CStr(.TLUnitPrice) & " " & .TLStock & " " & .TLDesc)
                    Case lineTypeEnum.AddCharge
                        LogAdd("A " & " " & CStr(.TLQty) & " " & CStr(.TLUnitPrice) & " " & .TLAddChType & " " & .TLDesc)
                End Select
            End With
        Next

    End Sub


    ''' <summary>
    ''' Declares the collection and the document as Object and relies on late binding, so one body
    ''' serves orders, pro formas and quotes. It filters the matching collection by DocumentNo,
    ''' takes the first match, copies the header, then builds the lines. Not finding the document is
    ''' the only case that returns False.
    ''' </summary>
    Public Function getTransactionToMemorySO(prefix As String, DocNo As String, StockCodeFilter As String, Status As String, transType As transTypeEnum, ByRef DataErrorText As String) As Boolean
        Dim objTrans As Object
        Dim inv As Object
        lastCode = prefix & DocNo
        LastErrorPosition2 = "getTransactionToMemorySO sage 1 '" & lastCode & "'"
        ' Invoice and Credit map to the invoice/credit collection here, but processItem routes SI
        ' and SC to getTransactionToMemorySI. Through processItem, only sales orders, pro formas
        ' and quotes reach this method.
        Select Case transType
            Case transTypeEnum.Invoice
                objTrans = New SOPInvoiceCredits
            Case transTypeEnum.Credit
                objTrans = New SOPInvoiceCredits
            Case transTypeEnum.ProForma
                objTrans = New SOPProformas
            Case transTypeEnum.Quote
                objTrans = New SOPQuotes
            Case transTypeEnum.SalesOrder
                objTrans = New SOPOrders
        End Select

        With objTrans
            ' Adds an equality filter on DocumentNo; Find then fills the collection with the
            ' matching documents.
            .Query.Filters.Add(New Filter("DocumentNo", DocNo))
            .Find()
        End With

        Select Case transType
            Case transTypeEnum.Invoice
                inv = New SOPInvoiceCredit
            Case transTypeEnum.Credit
                inv = New SOPInvoiceCredit
            Case transTypeEnum.ProForma
                inv = New SOPProforma
            Case transTypeEnum.PurchaseOrder
                'do nothing
            Case transTypeEnum.Quote
                inv = New SOPQuote
            Case Else
                inv = New SOPOrder
        End Select
        LastErrorPosition2 = "getTransactionToMemorySO sage  2 '" & lastCode & "'"

        ' Indexing an empty collection throws, and the catch turns that into a not-found message,
        ' e.g. DocNo "1234" gives "Cannot find Transaction 1234".
        Try
            inv = objTrans(0)
        Catch ex As Exception
            DataErrorText = "Cannot find Transaction " & DocNo
            Return False
        End Try

        LastErrorPosition2 = "getTransactionToMemorySO sage  3 '" & lastCode & "'"
        With transHeader
            .THTransactionType = .getTrasactionType(transType)
            .THEdStatus = Status
            .isSalesSide = True
            LastErrorPosition2 = "getTransactionToMemorySO sage  4 '" & lastCode & "'"
            ' The customer reference goes into THAccCode before getAccountInfo is called on the
            ' header.
            .THAccCode = inv.Customer.Reference
            .getAccountInfo()
            .THTransDate = inv.DocumentDate

            ' Orders, pro formas and quotes go through Case Else, which reads delivery dates,
            ' external reference, priority and the cash-account invoice and delivery addresses. It
            ' also turns the warehouse, currency and payment-method database keys into code/name
            ' text through the acc.curDB lookups.
            Select Case transType
                Case transTypeEnum.Invoice
                    inv = New SOPInvoiceCredit
                    .readCashAddress(inv.SOPInvCredAddress)
                    .readDeliveryAddress(inv.SOPInvCredDelAddress)
                Case transTypeEnum.Credit
                    inv = New SOPInvoiceCredit
                    .readCashAddress(inv.SOPInvCredAddress)
                    .readDeliveryAddress(inv.SOPInvCredDelAddress)
                Case Else
                    .THDueDelDate = inv.DocumentDueDate
                    .THPromDelDate = inv.PromisedDeliveryDate
                    .THCustRef2 = inv.ExternalReference
                    .THWarehouse = acc.curDB.stock.lookup.location.GetCodeAndNameByID(inv.WarehouseDbKey, True)
                    .THCurCode = acc.curDB.currency.GetCodeAndNameByID(inv.CurrencyDbKey)
                    .THPayMethod = acc.curDB.lookup.SopPaymentMethod.GetNameByID(inv.PaymentMethodDbKey)
                    .readCashAddress(inv.CashAcctInvoiceAddress)
                    .readDeliveryAddress(inv.SOPDocDelAddress)
                    .THOrderPriority = inv.Priority
            End Select

            .THEdDocNo = DocNo
            .THCustRef = inv.CustomerDocumentNo
            .THExchangeRate = inv.ExchangeRate
            LastErrorPosition2 = "getTransactionToMemorySO sage 5 '" & lastCode & "'"
            .THPayAmt = inv.PaymentValue
            .THPayRef = inv.PaymentReference
            .THPaymentNominal = inv.PaymentNominalAccountRef
            .UsesInclusiveTax = inv.ArePricesTaxInclusive
            LastErrorPosition2 = "getTransactionToMemorySO sage  6 '" & lastCode & "'"
            ' The whole document object and its type are passed so the header can pull its
            ' analysis and spare fields from it.
            .readAnalAndSpareTH(inv, transType)
            LastErrorPosition2 = "getTransactionToMemorySO sage 7 '" & lastCode & "'"
            ' THNetDiscount receives the document discount value, while THNetDiscDesc receives the
            ' discount percent.
            .THNetDiscount = inv.DocumentDiscountValue
            .THNetDiscDesc = inv.DocumentDiscountPercent
        End With

        Dim lineCount As Long = 0

        ' Any non-empty filter switches to filtered mode. That mode keeps only standard lines
        ' whose ItemCode equals the filter exactly, numbers only the kept lines, and sets no
        ' TLEdStatus here.
        Dim blnFilteredLines As Boolean = False
        If StockCodeFilter <> "" Then blnFilteredLines = True


        If blnFilteredLines Then
            For Each line As SOPOrderReturnLine In inv.Lines
                lastCode = prefix & DocNo & " line " & lineCount
                LastErrorPosition2 = "getTransactionToMemorySO sage 0 " & lastCode
                Dim tLine As transLinesObjEdit

                Select Case line.LineType
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeStandard
                        ' only want this one if it matches filter
                        Dim StandardLine As SOPStandardItemLine = line
                        If line.ItemCode = StockCodeFilter Then
                            tLine = New transLinesObjEdit
                            lineCount = lineCount + 1
                            ' One traceable (serial/batch) line is enough to flag the whole
                            ' header; nothing here resets the flag, so only the fresh header from
                            ' processItem clears it.
                            If CInt(StandardLine.TraceableType) <> 0 Then
                                transHeader.HasSerialBatch = True
                            End If
                            LastErrorPosition2 = "getTransactionToMemorySO sage 0a " & lastCode & " Standard"
                            tLine.readStandardLine(StandardLine, prefix, transType, transHeader)
                            transLines.Add(lineCount, tLine)
                        End If
                    Case Else
                        'dont want all other lines at the moment
                End Select
            Next
        Else
            ' Unfiltered mode stores every document line under keys 1..n in document order. A line
            ' matching none of the four types is still stored, as an unread transLinesObjEdit with
            ' no status.
            For Each line As SOPOrderReturnLine In inv.Lines
                Dim tLine As New transLinesObjEdit
                lineCount = lineCount + 1
                lastCode = DocNo & " line " & lineCount
                LastErrorPosition2 = "getTransactionToMemorySO sage  1 " & lastCode
                Select Case line.LineType
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeStandard
                        Dim StandardLine As SOPStandardItemLine = line
                        If CInt(StandardLine.TraceableType) <> 0 Then
                            transHeader.HasSerialBatch = True
                        End If
                        LastErrorPosition2 = "getTransactionToMemorySO sage  1 " & lastCode & " Standard"
                        tLine.readStandardLine(StandardLine, prefix, transType, transHeader)
                        ' For sales orders, the edit status comes from the line's own
                        ' IsLineAmendable flag, and amendable standard lines with an allocated
                        ' quantity above 0 are marked "Edit/Alloc". For pro formas and quotes it
                        ' comes from the passed Status: "Draft" or "OnHold" gives "Edit, Draft" or
                        ' "Edit, OnHold", "" or "Live" gives "Edit, Live", and any other value
                        ' gives "Locked".
                        If transType = transTypeEnum.SalesOrder Then
                            If StandardLine.IsLineAmendable Then
                                If StandardLine.AllocatedQuantity > 0 Then
                                    tLine.TLEdStatus = "Edit/Alloc"
                                Else
                                    tLine.TLEdStatus = "Edit"
                                End If
                            Else
                                tLine.TLEdStatus = "Locked"
                            End If
                        Else
                            Select Case Status
                                Case "Draft", "OnHold"
                                    tLine.TLEdStatus = "Edit, " & Status
                                Case "", "Live"
                                    tLine.TLEdStatus = "Edit, " & "Live"
                                Case Else
                                    tLine.TLEdStatus = "Locked"
                            End Select
                        End If
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeFreeText
                        Dim FreeTextLine As SOPFreeTextLine = line
                        LastErrorPosition2 = "getTransactionToMemorySO sage  1 " & lastCode & " FreeText"
                        tLine.readFreeTextLine(FreeTextLine, prefix, transType, transHeader)
                        ' Free-text lines follow the same rules as standard lines, except that
                        ' allocation is not checked on sales orders, so an amendable line is
                        ' simply "Edit".
                        If transType = transTypeEnum.SalesOrder Then
                            If FreeTextLine.IsLineAmendable Then
                                tLine.TLEdStatus = "Edit"
                            Else
                                tLine.TLEdStatus = "Locked"
                            End If
                        Else
                            Select Case Status
                                Case "Draft", "OnHold"
                                    tLine.TLEdStatus = "Edit, " & Status
                                Case "", "Live"
                                    tLine.TLEdStatus = "Edit, " & "Live"
                                Case Else
                                    tLine.TLEdStatus = "Locked"
                            End Select
                        End If
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeComment
                        Dim commentline As SOPCommentLine = line
                        LastErrorPosition2 = "getTransactionToMemorySO sage  1 " & lastCode & " Comment"
                        tLine.readCommentLine(commentline, prefix, transType, transHeader)
                        ' Comment lines on sales orders are always "Edit", with no amendable
                        ' check; other types use the Status mapping.
                        If transType = transTypeEnum.SalesOrder Then
                            tLine.TLEdStatus = "Edit"
                        Else
                            Select Case Status
                                Case "Draft", "OnHold"
                                    tLine.TLEdStatus = "Edit, " & Status
                                Case "", "Live"
                                    tLine.TLEdStatus = "Edit, " & "Live"
                                Case Else
                                    tLine.TLEdStatus = "Locked"
                            End Select
                        End If
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeCharge
                        Dim additionalChargeLine As SOPAdditionalChargeLine = line
                        LastErrorPosition2 = "getTransactionToMemorySO sage  1 " & lastCode & " Additional Charge"
                        tLine.readAdditionalChargeLine(additionalChargeLine, prefix, transType, transHeader)
                        ' Additional charge lines use IsLineAmendable on sales orders and the
                        ' Status mapping otherwise, the same as free-text lines.
                        If transType = transTypeEnum.SalesOrder Then
                            If additionalChargeLine.IsLineAmendable Then
                                tLine.TLEdStatus = "Edit"
                            Else
                                tLine.TLEdStatus = "Locked"
                            End If
                        Else
                            Select Case Status
                                Case "Draft", "OnHold"
                                    tLine.TLEdStatus = "Edit, " & Status
                                Case "", "Live"
                                    tLine.TLEdStatus = "Edit, " & "Live"
                                Case Else
                                    tLine.TLEdStatus = "Locked"
                            End Select
                        End If
                End Select
                ' The line is added after the type switch, so its key always equals its position
                ' in the document.
                transLines.Add(lineCount, tLine)
            Next
        End If
        LastErrorPosition2 = "getTransactionToMemorySO done"
        ' Returns True even when the document has no lines or no line matched the filter.
        Return True

    End Function


    ''' <summary>
    ''' Strongly typed version for invoices and credit notes. Find and First both sit inside the
    ''' Try, so any exception from either is reported as "Cannot find Transaction" and False. The
    ''' header takes fewer fields than the order loader: no due dates, warehouse, currency, cash
    ''' address or analysis fields.
    ''' </summary>
    Public Function getTransactionToMemorySI(prefix As String, DocNo As String, StockCodeFilter As String, Status As String, transType As transTypeEnum, ByRef DataErrorText As String) As Boolean
        Dim objTrans As New Sage.Accounting.SOP.SOPInvoiceCredits
        lastCode = prefix & DocNo
        LastErrorPosition2 = "getTransactionToMemorySI sage 1 '" & lastCode & "'"
        With objTrans
            .Query.Filters.Add(New Filter("DocumentNo", DocNo))
        End With
        LastErrorPosition2 = "getTransactionToMemorySI sage  2 '" & lastCode & "'"
        Dim inv As SOPInvoiceCredit
        Try
            objTrans.Find()
            inv = objTrans.First
        Catch ex As Exception
            DataErrorText = "Cannot find Transaction " & DocNo
            Return False
        End Try


        LastErrorPosition2 = "getTransactionToMemorySI sage 3 '" & lastCode & "'"
        With transHeader
            .THTransactionType = .getTrasactionType(transType)
            .isSalesSide = True
            .THEdStatus = Status
            LastErrorPosition2 = "getTransactionToMemorySO sage  4 '" & lastCode & "'"
            .THAccCode = inv.Customer.Reference
            .getAccountInfo()
            .THTransDate = inv.DocumentDate
            .THEdDocNo = DocNo
            .THCustRef = inv.CustomerDocumentNo
            .THExchangeRate = inv.ExchangeRate
            LastErrorPosition2 = "getTransactionToMemorySO sage 5 '" & lastCode & "'"
            .THPayAmt = inv.PaymentValue
            .THPayRef = inv.PaymentReference
            .THPaymentNominal = inv.PaymentNominalAccountRef
            .UsesInclusiveTax = inv.ArePricesTaxInclusive
            ' Only the delivery address is read for invoices and credits; no cash or invoice
            ' address is copied.
            .readDeliveryAddress(inv.SOPInvCredDelAddress)
            LastErrorPosition2 = "getTransactionToMemorySO sage  6 '" & lastCode & "'"
            LastErrorPosition2 = "getTransactionToMemorySO sage 7 '" & lastCode & "'"
            .THNetDiscount = inv.DocumentDiscountValue
            .THNetDiscDesc = inv.DocumentDiscountPercent
        End With

        Dim lineCount As Long = 0
        ' convert the line(s) into a line object
        For Each line As SOPInvoiceCreditLine In inv.Lines
            Dim trline As New transLinesObjEdit
            lineCount = lineCount + 1
            lastCode = prefix & DocNo & " line " & lineCount
            LastErrorPosition2 = "getTransactionToMemorySI sage 11 " & lastCode

            With trline
                ' An empty ItemCode with a zero price becomes a comment, and an empty ItemCode
                ' with any other price becomes free text. For example ItemCode "" and ItemPrice
                ' 12.5 gives FreeText with "FG, FreeTextWithGoods".
                If line.ItemCode = "" Then
                    If line.ItemPrice = 0 Then
                        .lineType = lineTypeEnum.Comment
                        .TLLineType = "CI, Comment INV/ORD"
                    Else
                        .lineType = lineTypeEnum.FreeText
                        .TLLineType = "FG, FreeTextWithGoods"
                    End If
                Else
                    LastErrorPosition2 = "getTransactionToMemorySI sage 12 " & lastCode
                    Dim addChargeCode As String = ""
                    ' A code that validates against the SOP additional-charge lookup becomes an
                    ' additional charge; any other code is treated as stock and marks the header
                    ' with TransactionHasStock.
                    If acc.curDB.stock.lookup.SOPaddCharge.validate(line.ItemCode, addChargeCode, False) Then
                        .lineType = lineTypeEnum.AddCharge
                        .TLLineType = "AC, AdditionalChargeLine"
                    Else
                        .lineType = lineTypeEnum.Standard
                        .TLLineType = "ST, Standard"
                        transHeader.TransactionHasStock = True
                    End If
                    ' TLStock is only assigned when there is an item code, so comment and
                    ' free-text lines keep the object's default.
                    .TLStock = line.ItemCode
                End If


                LastErrorPosition2 = "getTransactionToMemorySI sage 13 " & lastCode
                .TLDesc = line.ItemName
                ' Quantity, price and discount percent are converted to Double with CDbl; the line
                ' total is assigned without conversion.
                .TLQty = CDbl(line.InvoiceCreditQuantity)
                .TLUnitPrice = CDbl(line.ItemPrice)
                LastErrorPosition2 = "getTransactionToMemorySI sage 14 " & lastCode

                .TLNomCode = line.NominalAccountNumber
                .TLDep = line.NominalDepartment
                .TLCC = line.NominalCostCentre
                .TLTaxCode = line.TaxCode.Code
                .TLDiscPerc = CDbl(line.LineDiscountPercent)
                .TLTotNet = line.LineTotalValue
                ' Stores the source line's SOPInvoiceCreditLine value as a Long in TLEdLineID.
                .TLEdLineID = CLng(line.SOPInvoiceCreditLine)
                ' Unlike the order loader, only an empty Status maps to "Edit, Live" here. An
                ' explicit "Live" falls to Case Else and gives "Locked"; "Draft" and "OnHold" give
                ' "Edit, Draft" and "Edit, OnHold".
                Select Case Status
                    Case "Draft", "OnHold"
                        .TLEdStatus = "Edit, " & Status
                    Case ""
                        .TLEdStatus = "Edit, " & "Live"
                    Case Else
                        .TLEdStatus = "Locked"
                End Select
            End With
            LastErrorPosition2 = "getTransactionToMemorySI sage 15 " & lastCode
            ' Every invoice line is added, whatever its type; this loader takes StockCodeFilter
            ' but never reads it.
            transLines.Add(lineCount, trline)
        Next
        LastErrorPosition2 = "getTransactionToMemorySI DONE " & lastCode
        Return True
    End Function

    ''' <summary>
    ''' Purchase-order version: it filters POPOrders by DocumentNo and takes Item(0) inside a Try,
    ''' so an empty result returns False with the not-found message. It then copies the
    ''' supplier-based header and builds the lines with the PO-specific read methods.
    ''' </summary>
    Public Function getTransactionToMemoryPO(prefix As String, DocNo As String, StockCodeFilter As String, Status As String, transType As transTypeEnum, ByRef DataErrorText As String) As Boolean
        Dim objTrans As New Sage.Accounting.POP.POPOrders
        lastCode = prefix & DocNo
        LastErrorPosition2 = "getTransactionToMemory sage 1 '" & lastCode & "'"
        With objTrans
            .Query.Filters.Add(New Filter("DocumentNo", DocNo))
            .Find()
        End With
        LastErrorPosition2 = "getTransactionToMemory sage  2 '" & lastCode & "'"
        Dim inv As POPOrder
        Try
            inv = objTrans.Item(0)
        Catch ex As Exception
            DataErrorText = "Cannot find Transaction " & DocNo
            Return False
        End Try


        LastErrorPosition2 = "getTransactionToMemory sage  3 '" & lastCode & "'"

        With transHeader
            .THTransactionType = .getTrasactionType(transType)
            .isSalesSide = True
            .THEdStatus = Status
            LastErrorPosition2 = "getTransactionToMemory sage  4 '" & lastCode & "'"
            ' The account code comes from the supplier reference, and the supplier document number
            ' goes into THCustRef.
            .THAccCode = inv.Supplier.Reference
            .getAccountInfo()
            .THTransDate = inv.DocumentDate
            .THDueDelDate = inv.RequestedDeliveryDate
            .THEdDocNo = DocNo
            .THCustRef = inv.SupplierDocumentNo
            .THWarehouse = acc.curDB.stock.lookup.location.GetCodeAndNameByID(inv.WarehouseDbKey, False)
            .THExchangeRate = inv.ExchangeRate
            LastErrorPosition2 = "getTransactionToMemory sage 5 '" & lastCode & "'"
            ' Only the default delivery address is read; no cash or invoice address is copied.
            .readDeliveryAddress(inv.DefaultDeliveryAddress)
            LastErrorPosition2 = "getTransactionToMemory sage  6 '" & lastCode & "'"
            .readAnalAndSpareTH(inv, transType)
            LastErrorPosition2 = "getTransactionToMemory sage 7 '" & lastCode & "'"

            ' Only the discount percent is copied; THNetDiscount is not assigned by this loader.
            .THNetDiscDesc = inv.DocumentDiscountPercent
        End With

        Dim lineCount As Long = 0
        Dim blnFilteredLines As Boolean = False
        If StockCodeFilter <> "" Then blnFilteredLines = True


        ' Filtered mode works as in the sales-order loader: only standard lines whose ItemCode
        ' equals the filter are kept, numbered among kept lines only, and no TLEdStatus is set on
        ' them here.
        If blnFilteredLines Then
            For Each line As POPOrderReturnLine In inv.Lines
                lastCode = prefix & DocNo & " line " & lineCount
                LastErrorPosition2 = "getTransactionToMemory sage 0 " & lastCode

                Select Case line.LineType
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeStandard
                        ' only want this one if it matches filter
                        Dim StandardLine As POPStandardItemLine = line
                        If line.ItemCode = StockCodeFilter Then
                            Dim tline As New transLinesObjEdit
                            lineCount = lineCount + 1
                            If CInt(StandardLine.TraceableType) <> 0 Then
                                transHeader.HasSerialBatch = True
                            End If
                            LastErrorPosition2 = "getTransactionToMemory sage 0a " & lastCode & " Standard"
                            tline.readStandardLinePO(StandardLine, prefix, transType, transHeader)
                            transLines.Add(lineCount, tline)
                        End If
                    Case Else
                        'dont want all other lines at the moment
                End Select
            Next
        Else
            ' Unfiltered mode stores every line under keys 1..n in document order.
            For Each line As POPOrderReturnLine In inv.Lines
                Dim trline As New transLinesObjEdit
                lineCount = lineCount + 1
                lastCode = DocNo & " line " & lineCount
                LastErrorPosition2 = "getTransactionToMemory sage  1 " & lastCode
                ' Only a Status of exactly "Live" makes PO lines editable; an empty or any other
                ' status gives "Locked". The status is set before the type-specific read call.
                If Status = "Live" Then
                    trline.TLEdStatus = "Edit"
                Else
                    trline.TLEdStatus = "Locked"
                End If
                Select Case line.LineType
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeStandard
                        Dim StandardLine As POPStandardItemLine = line
                        If CInt(StandardLine.TraceableType) <> 0 Then
                            transHeader.HasSerialBatch = True
                        End If
                        LastErrorPosition2 = "getTransactionToMemory sage  1 " & lastCode & " Standard"
                        trline.readStandardLinePO(StandardLine, prefix, transType, transHeader)
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeFreeText
                        Dim FreeTextLine As POPFreeTextLine = line
                        LastErrorPosition2 = "getTransactionToMemory sage  1 " & lastCode & " FreeText"
                        trline.readFreeTextLinePO(FreeTextLine, prefix, transType, transHeader)
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeComment
                        Dim commentline As POPCommentLine = line
                        LastErrorPosition2 = "getTransactionToMemory sage  1 " & lastCode & " Comment"
                        trline.readCommentLinePO(commentline, prefix, transType, transHeader)
                    Case OrderProcessing.LineTypeEnum.EnumLineTypeCharge
                        Dim additionalChargeLine As POPAdditionalChargeLine = line
                        LastErrorPosition2 = "getTransactionToMemory sage  1 " & lastCode & " Additional Charge"
                        trline.readAdditionalChargeLinePO(additionalChargeLine, prefix, transType, transHeader)
                End Select
                transLines.Add(lineCount, trline)
            Next
        End If

        LastErrorPosition2 = "getTransactionToMemory done"
        ' Returns True once all lines are stored, even if none were added.
        Return True

    End Function


End Class
