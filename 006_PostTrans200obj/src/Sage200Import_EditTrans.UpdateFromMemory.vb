Imports Sage.Accounting.SOP
Imports Sage.Accounting.POP

Partial Public Class Sage200Import_EditTrans

    ''' <summary>
    ''' The line of the document whose key is the line's TLEdLineID, or Nothing.
    ''' </summary>
    Private Function FindDocumentLine(lines As Object, lineID As Long) As Object
        ' A linear, late-bound search that compares each line's key DbValue as a Long. With no
        ' match the caller reports the missing ID.
        For Each l As Object In lines
            If CLng(l.PrimaryKey.DbValue) = lineID Then Return l
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Applies the changed header, the changed existing lines (by line type), the added lines and the
    ''' line commands to the sales order, pro forma or quote numbered TransId, and saves it.
    ''' </summary>
    Private Sub updateTransactionFromMemorySales(ByVal tType As String, ByVal TransId As String, ByVal TransactionStaus As zSage200TransactionStatus, ByVal transType As editTransStructures.transTypeEnum, ByRef DataErrorText As String)
        ' DocNo, the type prefix plus the number, is used for messages and the later calls. The
        ' query filters on TransId alone.
        Dim DocNo As String = tType & TransId
        Dim import As New importEditHelper
        Dim orders As New SOPOrders
        orders.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", TransId))
        Dim sopOrder As SOPOrder = orders.First
        ' If no order has this number, the update ends with an error text before any field is
        ' changed.
        If IsNothing(sopOrder) Then
            DataErrorText = "Cannot find Transaction '" & DocNo & "'"
            Exit Sub
        End If
        lastRowProcessed = transHeader.RowNumber ' a refused header or line is marked on its row
        LastErrorPosition2 = "updateTransactionFromMemorySales header " & DocNo
        ' If the header is refused, the method exits before any line is touched or the order is
        ' saved, and DataErrorText holds the reason.
        If Not import.updateHeaderFieldsSO(transHeader, sopOrder, transType, DataErrorText) Then Exit Sub
        For Each dicLine As KeyValuePair(Of Long, transLinesObjEdit) In transLines
            Dim thisLine As transLinesObjEdit = dicLine.Value
            ' Lines with a negative key, unchanged lines and lines with a command are all skipped
            ' in this loop.
            If dicLine.Key >= 0 And thisLine.LineHasChanged And thisLine.TLEdCommand = "" Then
                lastRowProcessed = thisLine.RowNumber
                Dim l As Object = FindDocumentLine(sopOrder.Lines, thisLine.TLEdLineID)
                If IsNothing(l) Then
                    DataErrorText = "Cannot find line ID:" & thisLine.TLEdLineID & " in " & DocNo
                    Exit Sub
                End If
                LastErrorPosition2 = "updateTransactionFromMemorySales line " & DocNo & " ID:" & thisLine.TLEdLineID
                ' The line's runtime type picks the import method. A line of any other type is
                ' passed over without error.
                If TypeOf l Is SOPStandardItemLine Then
                    import.importStandardLine(l, thisLine, tType, transType, transHeader, DataErrorText, SW_ReadStockDescriptionFromSheet)
                ElseIf TypeOf l Is SOPFreeTextLine Then
                    import.importFreeTextLine(l, thisLine, tType, transType, transHeader, DataErrorText)
                ElseIf TypeOf l Is SOPAdditionalChargeLine Then
                    import.importAdditionalChargeLine(l, thisLine, tType, transType, transHeader, DataErrorText, SW_ReadStockDescriptionFromSheet)
                ElseIf TypeOf l Is SOPCommentLine Then
                    import.importCommentLine(l, thisLine, tType, transType, transHeader, DataErrorText)
                End If
                ' The first line error stops the loop and skips the save, leaving lastRowProcessed
                ' on the failing row.
                If DataErrorText <> "" Then Exit Sub
            End If
        Next
        Dim weHaveErrors As Boolean = False, somethingWasAdded As Boolean = False, somethingLeft As Boolean = False
        ' Added lines are put on the order before the single Update, so an error here also skips
        ' the save.
        AddAnyLines(import, CObj(sopOrder), "", tType, DocNo, TransactionStaus, transType, DataErrorText, weHaveErrors, somethingWasAdded)
        If DataErrorText <> "" Or weHaveErrors Then Exit Sub
        ' Update runs only after the header, every edited line and the added lines have passed
        ' without error.
        sopOrder.Update()
        ' Line commands run after Update and report through the same DataErrorText.
        doLineCommand("", tType, DocNo, TransactionStaus, transType, DataErrorText, somethingLeft)
    End Sub

    ''' <summary>
    ''' The same for a sales invoice or credit note (SOP invoice/credit).
    ''' </summary>
    Private Sub updateTransactionFromMemorySalesSI(ByVal tType As String, ByVal TransId As String, ByVal TransactionStaus As zSage200TransactionStatus, ByVal transType As editTransStructures.transTypeEnum, ByRef DataErrorText As String)
        Dim DocNo As String = tType & TransId
        Dim import As New importEditHelper
        Dim invoices As New SOPInvoiceCredits
        invoices.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", TransId))
        Dim invoice As SOPInvoiceCredit = invoices.First
        If IsNothing(invoice) Then
            DataErrorText = "Cannot find Transaction '" & DocNo & "'"
            Exit Sub
        End If
        lastRowProcessed = transHeader.RowNumber ' a refused header or line is marked on its row
        LastErrorPosition2 = "updateTransactionFromMemorySalesSI header " & DocNo
        If Not import.updateHeaderFieldsSI(transHeader, invoice, transType, DataErrorText) Then Exit Sub
        For Each dicLine As KeyValuePair(Of Long, transLinesObjEdit) In transLines
            Dim thisLine As transLinesObjEdit = dicLine.Value
            If dicLine.Key >= 0 And thisLine.LineHasChanged And thisLine.TLEdCommand = "" Then
                lastRowProcessed = thisLine.RowNumber
                Dim l As Object = FindDocumentLine(invoice.Lines, thisLine.TLEdLineID)
                If IsNothing(l) Then
                    DataErrorText = "Cannot find line ID:" & thisLine.TLEdLineID & " in " & DocNo
                    Exit Sub
                End If
                LastErrorPosition2 = "updateTransactionFromMemorySalesSI line " & DocNo & " ID:" & thisLine.TLEdLineID
                ' All invoice lines go through importSILine, which receives the sheet's lineType
                ' rather than a runtime type test.
                import.importSILine(l, thisLine, thisLine.lineType, tType, transType, transHeader, DataErrorText, SW_ReadStockDescriptionFromSheet)
                If DataErrorText <> "" Then Exit Sub
            End If
        Next
        ' No lines are added for invoices and credits, so the save follows the edited lines
        ' directly.
        invoice.Update()
        Dim somethingLeft As Boolean = False
        doLineCommand("", tType, DocNo, TransactionStaus, transType, DataErrorText, somethingLeft)
    End Sub

    ''' <summary>
    ''' The same for a purchase order.
    ''' </summary>
    Private Sub updateTransactionFromMemoryPurchase(ByVal tType As String, ByVal TransId As String, ByVal TransactionStaus As zSage200TransactionStatus, ByVal transType As editTransStructures.transTypeEnum, ByRef DataErrorText As String)
        Dim DocNo As String = tType & TransId
        Dim import As New importEditHelper
        Dim orders As New POPOrders
        orders.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", TransId))
        Dim popOrder As POPOrder = orders.First
        If IsNothing(popOrder) Then
            DataErrorText = "Cannot find Transaction '" & DocNo & "'"
            Exit Sub
        End If
        lastRowProcessed = transHeader.RowNumber ' a refused header or line is marked on its row
        LastErrorPosition2 = "updateTransactionFromMemoryPurchase header " & DocNo
        ' The header goes through updateHeaderFieldsPO, with the same early exit as the sales
        ' order.
        If Not import.updateHeaderFieldsPO(transHeader, popOrder, transType, DataErrorText) Then Exit Sub
        For Each dicLine As KeyValuePair(Of Long, transLinesObjEdit) In transLines
            Dim thisLine As transLinesObjEdit = dicLine.Value
            If dicLine.Key >= 0 And thisLine.LineHasChanged And thisLine.TLEdCommand = "" Then
                lastRowProcessed = thisLine.RowNumber
                Dim l As Object = FindDocumentLine(popOrder.Lines, thisLine.TLEdLineID)
                If IsNothing(l) Then
                    DataErrorText = "Cannot find line ID:" & thisLine.TLEdLineID & " in " & DocNo
                    Exit Sub
                End If
                LastErrorPosition2 = "updateTransactionFromMemoryPurchase line " & DocNo & " ID:" & thisLine.TLEdLineID
                ' The same dispatch as for sales orders, using the PO import methods.
                If TypeOf l Is POPStandardItemLine Then
                    import.importStandardLinePO(l, thisLine, tType, transType, transHeader, DataErrorText, SW_ReadStockDescriptionFromSheet)
                ElseIf TypeOf l Is POPFreeTextLine Then
                    import.importFreeTextLinePO(l, thisLine, tType, transType, transHeader, DataErrorText)
                ElseIf TypeOf l Is POPAdditionalChargeLine Then
                    import.importAdditionalChargeLinePO(l, thisLine, tType, transType, transHeader, DataErrorText, SW_ReadStockDescriptionFromSheet)
                ElseIf TypeOf l Is POPCommentLine Then
                    import.importCommentLinePO(l, thisLine, tType, transType, transHeader, DataErrorText)
                End If
                If DataErrorText <> "" Then Exit Sub
            End If
        Next
        Dim weHaveErrors As Boolean = False, somethingWasAdded As Boolean = False, somethingLeft As Boolean = False
        ' Added purchase lines go through AddAnyLinesPO, and its error flags likewise block the
        ' save.
        AddAnyLinesPO(import, CObj(popOrder), "", tType, DocNo, TransactionStaus, transType, DataErrorText, weHaveErrors, somethingWasAdded)
        If DataErrorText <> "" Or weHaveErrors Then Exit Sub
        ' The purchase order is saved once, after every edit and addition has succeeded.
        popOrder.Update()
        doLineCommand("", tType, DocNo, TransactionStaus, transType, DataErrorText, somethingLeft)
    End Sub

End Class
