Option Strict Off
Option Explicit On

Imports Sage.Accounting.SOP
Imports Sage.Accounting.POP
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.PurchaseLedger

' The posting entry points PostTransaction dispatches to: each builds the Sage document from the
' header and lines with the header, line and analysis routines of the other pieces, saves it and
' leaves its number in PostedNo and, behind the two-letter type the print reads (SQ, SP, SO, SI, SC,
' PO, PI, PC), in PostedRef. DataErrorText is set and False returned on a failure.
Partial Public Class Sage200postSalePurchTrans

    ''' <summary>
    ''' Adds every line to a sales quote, pro forma or order by its line type.
    ''' </summary>
    Private Function SOAddAllLines(ByVal PreFix As String, ByRef DataErrorText As String, ByVal sopOrder As Object, ByVal sopLedger As SOPLedger) As Boolean
        Dim n As Long = 0
        For Each kvp As KeyValuePair(Of String, lineClass) In lines
            n += 1
            Dim line As lineClass = kvp.Value
            Dim prefixError As String = PreFix & " line " & n & ": "
            Dim ok As Boolean
            ' The line type picks the line routine. Any type other than standard, the three
            ' free-text kinds or an additional charge is added as a comment line.
            Select Case line.TLSOPLineType
                Case Sage200SopPopType.Standard
                    ok = SOAddStandardItemLine(prefixError, line, DataErrorText, sopOrder, sopLedger)
                Case Sage200SopPopType.FreeTextWithGoods, Sage200SopPopType.FreeTextAsService, Sage200SopPopType.FreeTextConfirmationNotRequired
                    ok = SOAddFreeTextLine(prefixError, line, DataErrorText, sopOrder, sopLedger)
                Case Sage200SopPopType.AdditionalChargeLine
                    ok = SOAddAdditionalChargeLine(prefixError, line, DataErrorText, sopOrder, sopLedger)
                Case Else
                    ok = SOAddCommentLine(prefixError, line, DataErrorText, sopOrder)
            End Select
            ' Both the returned flag and DataErrorText are tested, so a routine that returns True
            ' but fills DataErrorText still stops the loop. The first failing line ends the build,
            ' and Update is never reached.
            If Not ok Or DataErrorText <> "" Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Header, lines, analysis/spare/user fields and footer of a sales document, then saves it.
    ''' </summary>
    Private Function SOPostDocument(ByVal PreFix As String, ByRef DataErrorText As String, ByVal sopOrder As Object) As Boolean
        ' One SOPLedger is created per document and shared by the header and every line routine.
        Dim sopLedger As SOPLedger = Sage.Accounting.SOP.SOPLedger.CreateNew
        ' LastErrorPosition2 names the stage under way, for example "postIt_SO header" when PreFix
        ' is "SO", so a failure can be traced to header, lines or update.
        LastErrorPosition2 = "postIt_" & PreFix & " header"
        If Not SOSelectCustomerAndDoHeader(sopOrder, sopLedger, DataErrorText) Then Return False
        LastErrorPosition2 = "postIt_" & PreFix & " lines"
        ' Lines are added only after the customer and header are set on the document.
        If Not SOAddAllLines(PreFix, DataErrorText, sopOrder, sopLedger) Then Return False
        ' The analysis, spare/user-defined and footer steps all run before DataErrorText is tested
        ' once below, so a later step still runs after an earlier one has filled DataErrorText.
        DoAnalysisFields(DataErrorText, sopOrder)
        DoSpareAndUserDefined(DataErrorText, sopOrder)
        DoFooter(DataErrorText, sopOrder)
        If DataErrorText <> "" Then Return False
        Try
            LastErrorPosition2 = "postIt_" & PreFix & " update"
            ' sopOrder is typed Object, so Update is late-bound and works for quote, pro forma and
            ' order alike.
            sopOrder.Update()
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim stopAll As Boolean = False
            ' The handler gets the document, a type name built from PreFix (for example
            ' "Sage.Accounting.SOP.SQ") and the prefix with the account code as context. Only
            ' SageAccountingException is caught here, and any other exception goes to the caller.
            acc.exceptionHandler.HandleException(sopOrder, "Sage.Accounting.SOP." & PreFix, PreFix & " " & header.THAccCode, ex, DataErrorText, stopAll, "")
            ' If the handler leaves DataErrorText empty, the exception message is used so a
            ' failure never returns with no text.
            If DataErrorText = "" Then DataErrorText = ex.Message
            Return False
        End Try
        ' The number is read only after a successful Update. PreFix "SO" with document number
        ' 0000123 gives the PostedRef "SO0000123".
        PostedRef = PreFix & sopOrder.DocumentNo
        PostedNo = sopOrder.DocumentNo
        Return True
    End Function

    ''' <summary>
    ''' A sales quote, or a pro forma (SP) when isProforma.
    ''' </summary>
    Public Function postIt_SQ(ByVal PreFix As String, ByRef DataErrorText As String, ByVal isProforma As Boolean) As Boolean
        ' Declared as Object so either the pro forma or the quote class can take the same
        ' late-bound path in SOPostDocument.
        Dim sopOrder As Object
        If isProforma Then
            sopOrder = New SOPProforma
        Else
            sopOrder = New SOPQuote
        End If
        Return SOPostDocument(PreFix, DataErrorText, sopOrder)
    End Function

    ''' <summary>
    ''' A sales order (also service orders); isServiceInvoice for a service invoice (SSI).
    ''' </summary>
    Public Function postIt_SO(ByVal PreFix As String, ByRef DataErrorText As String, ByVal isServiceInvoice As Boolean) As Boolean
        Dim sopOrder As New SOPOrder
        Return SOPostDocument(PreFix, DataErrorText, sopOrder)
    End Function

    ''' <summary>
    ''' A purchase order (also purchase service orders).
    ''' </summary>
    Public Function postIt_PO(ByVal PreFix As String, ByRef DataErrorText As String) As Boolean
        ' The purchase order path is SOPostDocument's sequence written inline with POP types.
        Dim popOrder As New POPOrder
        Dim popLedger As POPLedger = Sage.Accounting.POP.POPLedger.CreateNew
        LastErrorPosition2 = "postIt_PO header"
        If Not POSelectSupplierAndDoHeader(popOrder, popLedger, DataErrorText) Then Return False
        Dim n As Long = 0
        For Each kvp As KeyValuePair(Of String, lineClass) In lines
            n += 1
            Dim line As lineClass = kvp.Value
            Dim prefixError As String = PreFix & " line " & n & ": "
            ' ok starts True and the comment-line branch never assigns it, so a comment line fails
            ' only through DataErrorText.
            Dim ok As Boolean = True
            Select Case line.TLSOPLineType
                Case Sage200SopPopType.Standard
                    ok = POAddStandardItemLine(prefixError, line, DataErrorText, popOrder, popLedger)
                Case Sage200SopPopType.FreeTextWithGoods, Sage200SopPopType.FreeTextAsService, Sage200SopPopType.FreeTextConfirmationNotRequired
                    ok = POAddFreeTextLine(prefixError, line, DataErrorText, popOrder, popLedger)
                Case Sage200SopPopType.AdditionalChargeLine
                    ok = POAddAdditionalChargeLine(prefixError, line, DataErrorText, popOrder, popLedger)
                Case Else
                    POAddCommentLine(prefixError, line, DataErrorText, popOrder)
            End Select
            If Not ok Or DataErrorText <> "" Then Return False
        Next
        ' Purchase orders get analysis and spare/user-defined fields but no footer step. Both run
        ' before the single DataErrorText test.
        DoAnalysisFields(DataErrorText, popOrder)
        DoSpareAndUserDefined(DataErrorText, popOrder)
        If DataErrorText <> "" Then Return False
        Try
            LastErrorPosition2 = "postIt_PO update"
            popOrder.Update()
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim stopAll As Boolean = False
            ' The type name passed to the handler is fixed as POPOrder rather than built from
            ' PreFix.
            acc.exceptionHandler.HandleException(popOrder, "Sage.Accounting.POP.POPOrder", PreFix & " " & header.THAccCode, ex, DataErrorText, stopAll, "")
            If DataErrorText = "" Then DataErrorText = ex.Message
            Return False
        End Try
        PostedRef = PreFix & popOrder.DocumentNo
        PostedNo = popOrder.DocumentNo
        Return True
    End Function

    ''' <summary>
    ''' A sales ledger invoice or credit note (SI/SC, and the SOB/SOC opening balances): customer and
    ''' header, exchange rate, the nominal lines, tax analysis, post, then the project analysis.
    ''' </summary>
    Public Function postIt_SI(ByVal PreFix As String, ByRef DataErrorText As String, ByVal isCredit As Boolean, ByVal isOpeningBalance As Boolean) As Boolean
        ' Object holds either the credit note or the invoice instrument, chosen by isCredit.
        Dim objSI As Object
        If isCredit Then
            objSI = New SalesCreditNoteInstrument
        Else
            objSI = New SalesInvoiceInstrument
        End If
        LastErrorPosition2 = "postIt_SI " & PreFix & " header"
        If Not SISelectCustomerAndHeader(objSI, DataErrorText) Then Return False
        ' The exchange-rate step returns nothing. Any failure it records surfaces only through the
        ' DataErrorText test after the tax analysis.
        SISetExchangeRate(objSI, DataErrorText)

        ' All three collections are fresh for each posting. TaxList totals lines per tax code,
        ' ProjectList holds merged project entries, and setAnaysisValues holds net value per
        ' nominal.
        Dim TaxList As New Dictionary(Of String, taxTotals)
        Dim ProjectList As New Dictionary(Of String, projRec)
        Dim setAnaysisValues As New Dictionary(Of String, Decimal)
        Dim TotalNetValue As Decimal = 0
        Dim n As Long = 0
        For Each kvp As KeyValuePair(Of String, lineClass) In lines
            n += 1
            Dim line As lineClass = kvp.Value
            ' A line counts as project-costed whenever TLProject is non-empty.
            Dim toProject As Boolean = (line.TLProject <> "")
            ' The line is merged into ProjectList before it is added to the instrument. Lines that
            ' share project, phase filter, cost code, tax code, description and nominal key become
            ' one entry.
            If toProject Then addToProjectList(line, ProjectList)
            If Not SIAddLines(PreFix & " line " & n & ": ", objSI, line, n, DataErrorText, TotalNetValue, toProject, setAnaysisValues) Then Return False
            ' The tax totals are gathered per line only after the line is added successfully.
            doTaxOnInvoiceLine(TaxList, line)
        Next
        ' Tax analysis runs after every line, because it needs the per-code totals and the
        ' instrument's net value for gross rounding.
        SICalcTaxAnalysisValues(objSI, TaxList, DataErrorText)
        If DataErrorText <> "" Then Return False
        Try
            LastErrorPosition2 = "postIt_SI " & PreFix & " update"
            ' Update comes before the project analysis, which uses the posted InstrumentNo as its
            ' analysis heading.
            objSI.Update()
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim stopAll As Boolean = False
            acc.exceptionHandler.HandleException(objSI, "Sage.Accounting.SalesLedger." & PreFix, PreFix & " " & header.THAccCode, ex, DataErrorText, stopAll, "")
            If DataErrorText = "" Then DataErrorText = ex.Message
            Return False
        End Try
        ' Project analysis is built only when at least one line named a project, and credits use
        ' the credit-note coordinator.
        If ProjectList.Count > 0 Then
            If isCredit Then
                SISet_Project_Analysis_ValuesCREDIT(objSI, ProjectList, DataErrorText, setAnaysisValues)
            Else
                SISet_Project_Analysis_Values(objSI, ProjectList, DataErrorText, setAnaysisValues)
            End If
        End If
        ' The reference prefix is "SC" or "SI" by isCredit alone, not PreFix, so opening balances
        ' get the same two letters.
        PostedRef = If(isCredit, "SC", "SI") & objSI.InstrumentNo
        PostedNo = objSI.InstrumentNo
        ' The posting has already been saved here, yet the result is False if DataErrorText holds
        ' any text.
        Return DataErrorText = ""
    End Function

    ''' <summary>
    ''' The purchase ledger counterpart (PI/PC, POB/POC).
    ''' </summary>
    Public Function postIt_PI(ByVal PreFix As String, ByRef DataErrorText As String, ByVal isCredit As Boolean, ByVal isOpeningBalance As Boolean) As Boolean
        Dim objPI As Object
        If isCredit Then
            objPI = New PurchaseCreditNoteInstrument
        Else
            objPI = New PurchaseInvoiceInstrument
        End If
        LastErrorPosition2 = "postIt_PI " & PreFix & " header"
        ' A missing supplier returns False before any line or rate is set.
        If Not PISelectSupplierAndHeader(objPI, DataErrorText) Then Return False
        PISetExchangeRate(objPI, DataErrorText)

        Dim TaxList As New Dictionary(Of String, taxTotals)
        Dim ProjectList As New Dictionary(Of String, projRec)
        Dim setAnaysisValues As New Dictionary(Of String, Decimal)
        Dim TotalNetValue As Decimal = 0
        Dim n As Long = 0
        For Each kvp As KeyValuePair(Of String, lineClass) In lines
            n += 1
            Dim line As lineClass = kvp.Value
            Dim toProject As Boolean = (line.TLProject <> "")
            If toProject Then addToProjectList(line, ProjectList)
            If Not PIAddLines(PreFix & " line " & n & ": ", objPI, line, n, DataErrorText, TotalNetValue, toProject, setAnaysisValues) Then Return False
            doTaxOnInvoiceLine(TaxList, line)
        Next
        ' The first tax code takes Sage's own item 0, and any gross rounding difference is added
        ' to that item.
        PICalcTaxAnalysisValues(objPI, TaxList, DataErrorText)
        If DataErrorText <> "" Then Return False
        Try
            LastErrorPosition2 = "postIt_PI " & PreFix & " update"
            objPI.Update()
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim stopAll As Boolean = False
            acc.exceptionHandler.HandleException(objPI, "Sage.Accounting.PurchaseLedger." & PreFix, PreFix & " " & header.THAccCode, ex, DataErrorText, stopAll, "")
            If DataErrorText = "" Then DataErrorText = ex.Message
            Return False
        End Try
        If ProjectList.Count > 0 Then
            If isCredit Then
                PISet_Project_Analysis_Values_CREDIT(objPI, ProjectList, DataErrorText, setAnaysisValues)
            Else
                PISet_Project_Analysis_Values(objPI, ProjectList, DataErrorText, setAnaysisValues)
            End If
        End If
        ' As with sales, "PC" or "PI" depends only on isCredit.
        PostedRef = If(isCredit, "PC", "PI") & objPI.InstrumentNo
        PostedNo = objPI.InstrumentNo
        Return DataErrorText = ""
    End Function

    ''' <summary>
    ''' SIA/PIA: the stock lines that move out (sales) or in (purchase) as adjustments once the invoice posts.
    ''' </summary>
    Private Function AddStockAdjustmentLines(ByRef DataErrorText As String) As Boolean
        ' Each call replaces the adjustment object held in the field, so only the latest
        ' document's stock lines are kept.
        PIA_SIA_PostAdjustmentObj = New Sage200ImportTransPIA_SIA_PostAdjustment
        For Each kvp As KeyValuePair(Of String, lineClass) In lines
            ' header.IsCustomer tells the adjustment object whether stock moves out (sales) or in
            ' (purchase).
            PIA_SIA_PostAdjustmentObj.add(kvp.Value, DataErrorText, header.IsCustomer)
            ' The first line that fills DataErrorText stops the loop, and lines added before it
            ' stay in the object.
            If DataErrorText <> "" Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' A sales invoice or credit through the Sage 200 invoicing module (SOP invoice/credit note).
    ''' </summary>
    Public Function SI_2017_postIt(ByVal PreFix As String, ByRef DataErrorText As String, ByVal isCredit As Boolean, ByVal isOpeningBalance As Boolean) As Boolean
        Dim siInvoice As Object
        ' One SOPInvoiceCredit class serves both kinds. InvoiceCreditType is set before the
        ' header, so the header routine sees which kind it is filling.
        siInvoice = New SOPInvoiceCredit
        siInvoice.InvoiceCreditType = If(isCredit, SOPInvoiceCreditTypeEnum.Credit, SOPInvoiceCreditTypeEnum.Invoice)
        Dim sopLedger As SOPLedger = Sage.Accounting.SOP.SOPLedger.CreateNew
        LastErrorPosition2 = "SI_2017_postIt " & PreFix & " header"
        If Not SI_2017_SelectCustomerAndHeader(siInvoice, DataErrorText) Then Return False
        Dim n As Long = 0
        For Each kvp As KeyValuePair(Of String, lineClass) In lines
            n += 1
            Dim line As lineClass = kvp.Value
            Dim prefixError As String = PreFix & " line " & n & ": "
            Dim ok As Boolean
            Select Case line.TLSOPLineType
                Case Sage200SopPopType.Standard
                    ok = SI_2017_AddStandardItemLine(prefixError, line, DataErrorText, siInvoice, sopLedger)
                Case Sage200SopPopType.FreeTextWithGoods, Sage200SopPopType.FreeTextAsService, Sage200SopPopType.FreeTextConfirmationNotRequired
                    ok = SI_2017_AddFreeTextLine(prefixError, line, DataErrorText, siInvoice, sopLedger)
                Case Sage200SopPopType.AdditionalChargeLine
                    ok = SI_2017_AddAdditionalChargeLine(prefixError, line, DataErrorText, siInvoice, sopLedger)
                Case Else
                    ' As in SOAddAllLines, every unrecognised line type is added as a comment.
                    ok = SI_2017_AddCommentLine(prefixError, line, DataErrorText, siInvoice)
            End Select
            If Not ok Or DataErrorText <> "" Then Return False
        Next
        ' This path sets no analysis, spare or footer fields and goes straight to Update once all
        ' lines are in.
        Try
            LastErrorPosition2 = "SI_2017_postIt " & PreFix & " update"
            siInvoice.Update()
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim stopAll As Boolean = False
            acc.exceptionHandler.HandleException(siInvoice, "Sage.Accounting.SOP." & PreFix, PreFix & " " & header.THAccCode, ex, DataErrorText, stopAll, "")
            If DataErrorText = "" Then DataErrorText = ex.Message
            Return False
        End Try
        ' Unlike postIt_SI, the reference here is built from PreFix and the document number.
        PostedRef = PreFix & siInvoice.DocumentNo
        PostedNo = siInvoice.DocumentNo
        Return True
    End Function

End Class
