''' <summary>
''' Writes a text log of Sage accounting sales and purchase documents chosen by a list of code
''' strings. process walks the list in order and calls processItem for each code. processItem
''' applies ExtractCode with the "_" separator to get a prefix and a second value. The prefix picks
''' a get method, and the second value is the document number that method queries. Each get method
''' filters its Sage collection on DocumentNo, logs the header of a match, then logs one line per
''' document line, tagged S, F, C or A by line kind. All of this logging happens between the
''' LogStart and LogEnd calls in process.
''' </summary>
Public Class getTransFromList
    ''' <summary>
    ''' Document kinds; processItem passes SalesOrder when it dispatches to getSO.
    ''' </summary>
    Enum transTypeEnum
        none
        Quote
        ProForma
        Invoice
        SalesOrder
        PurchaseOrder
    End Enum
    ''' <summary>
    ''' Each string goes to processItem in list order, and i counts them for LogEnd. An empty list
    ''' skips the loop, so LogStart and LogEnd still run and the count is 0.
    ''' </summary>
    Sub process(selectedList As List(Of String))

        LogStart()

        Dim currentTrans As String = ""
        Dim i As Long
        For Each tran In selectedList
            currentTrans = tran
            processItem(currentTrans)
            i = i + 1
        Next

        LogEnd(i, True)

    End Sub
    ''' <summary>
    ''' The three ExtractCode calls run in this order, and their results go to dbname, DocType and
    ''' filter1. Whatever Code holds afterwards becomes docNo.
    ''' </summary>
    Sub processItem(ByVal Code As String)

        Dim dbname As String = ""
        Dim DocType As String = ""
        Dim docNo As String = ""

        LogAdd("============= " & Code & " ===========")

        dbname = Tools.Text.ExtractCode(Code, True, "_")
        ' Adds a trailing underscore when Code has none, so the separator that the next
        ' ExtractCode calls use is present.
        If Code.Contains("_") = False Then Code = Code & "_"
        DocType = Tools.Text.ExtractCode(Code, True, "_")
        Dim filter1 As String = Tools.Text.ExtractCode(Code, True, "_")
        docNo = Code

        ' Dispatches on the prefix by exact string match. A prefix other than SO, SP, SQ, SI or PO
        ' matches no case, so only the header line is logged for that code.
        Select Case dbname
            Case "SO"
                ' DocType fills each get method's DocNo parameter and docNo fills StockCodeFilter;
                ' getSO also receives a transTypeEnum value.
                getSO(DocType, docNo, transTypeEnum.SalesOrder)

            Case "SP"
                getSP(DocType, docNo)

            Case "SQ"
                getSq(DocType, docNo)

            Case "SI"
                getSi2(DocType, docNo)

            Case "PO"
                getPO(DocType, docNo)

        End Select

    End Sub
    ''' <summary>
    ''' Looks up an invoice or credit by document number and logs its header and lines. Unlike the
    ''' other get methods, it returns without logging when Find matches nothing.
    ''' </summary>
    Sub getSi2(ByVal DocNo As String, ByVal StockCodeFilter As String)
        Dim invcs As New Sage.Accounting.SOP.SOPInvoiceCredits

        invcs.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", DocNo))
        invcs.Find()

        If invcs.Count = 0 Then Exit Sub

        ' When more than one document matches, only the first is logged.
        Dim invc As Sage.Accounting.SOP.SOPInvoiceCredit = invcs.First

        LogAdd("AcCode:" & invc.Customer.Reference)
        LogAdd("Date:" & invc.DocumentDate)


        ' Each line gets a one-letter tag. No item code with a zero price gives C, and no item
        ' code with a price gives F. A code accepted by the additional-charge validate gives A,
        ' and any other code gives S. For example, ItemCode "" with ItemPrice 12.5 logs "F  "
        ' followed by the quantity, 12.5, the empty code and the name.
        For Each line As Sage.Accounting.SOP.SOPInvoiceCreditLine In invc.Lines
            If line.ItemCode = "" Then
                If line.ItemPrice = 0 Then
                    LogAdd("C  " & line.InvoiceCreditQuantity & " " & line.ItemPrice & " " & line.ItemCode & " " & line.ItemName)
                Else
                    LogAdd("F  " & line.InvoiceCreditQuantity & " " & line.ItemPrice & " " & line.ItemCode & " " & line.ItemName)
                End If
            Else
                Dim err As String = ""
                ' Only the Boolean result decides between the A and S tags.
                If acc.curDB.stock.lookup.SOPaddCharge.validate(line.ItemCode, err, False) Then
                    LogAdd("A  " & line.InvoiceCreditQuantity & " " & line.ItemPrice & " " & line.ItemCode & " " & line.ItemName)
                Else
                    LogAdd("S  " & line.InvoiceCreditQuantity & " " & line.ItemPrice & " " & line.ItemCode & " " & line.ItemName)
                End If
            End If
        Next line
    End Sub
    ''' <summary>
    ''' Logs only the customer reference and document date of an invoice or credit. Item(0) requires
    ''' Find to have returned at least one match.
    ''' </summary>
    Sub getSi(ByVal DocNo As String, ByVal StockCodeFilter As String)
        Dim invcs As New Sage.Accounting.SOP.SOPInvoiceCredits

        invcs.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", DocNo))
        invcs.Find()

        Dim invc As Sage.Accounting.SOP.SOPInvoiceCredit = invcs.Item(0)

        LogAdd("AcCode:" & invc.Customer.Reference)
        LogAdd("Date:" & invc.DocumentDate)

    End Sub
    ''' <summary>
    ''' Logs a proforma's customer reference, date and due date, then its lines. Item(0) requires
    ''' Find to have returned at least one proforma.
    ''' </summary>
    Sub getSP(ByVal DocNo As String, ByVal StockCodeFilter As String)
        Dim sprofs As New Sage.Accounting.SOP.SOPProformas

        sprofs.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", DocNo))
        sprofs.Find()

        Dim sprof As Sage.Accounting.SOP.SOPProforma = sprofs.Item(0)

        LogAdd("AcCode:" & sprof.Customer.Reference)
        LogAdd("Date:" & sprof.DocumentDate)
        LogAdd("Due:" & sprof.DocumentDueDate)


        ' LineType decides the tag and which subclass variable the line is assigned to. Each
        ' narrowing assignment relies on LineType matching the line's runtime class. Line types
        ' outside these four cases log nothing.
        For Each line As Sage.Accounting.SOP.SOPOrderReturnLine In sprof.Lines
            Select Case line.LineType
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeStandard 'SOPStandardItemLine
                    Dim line2 As Sage.Accounting.SOP.SOPStandardItemLine = line
                    LogAdd("S  " & line2.LineQuantity & " " & line2.ItemCode & " " & line2.LineDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeFreeText 'SOPFreeTextLine
                    Dim line2 As Sage.Accounting.SOP.SOPFreeTextLine = line
                    LogAdd("F  " & line2.UnitSellingPrice & " " & line2.ItemDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeComment 'SOPCommentLine
                    Dim line2 As Sage.Accounting.SOP.SOPCommentLine = line
                    LogAdd("C  " & line2.LineDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeCharge 'SOPAdditionalChargeLine
                    Dim line2 As Sage.Accounting.SOP.SOPAdditionalChargeLine = line
                    ' Charge lines log the code and description read through the base line
                    ' variable, not line2.
                    LogAdd("A  " & line.ItemCode & " " & line.ItemDescription)

            End Select
        Next line
    End Sub
    ''' <summary>
    ''' Same flow and line tags as getSP, run against quotes; Item(0) again needs at least one
    ''' match.
    ''' </summary>
    Sub getSq(ByVal DocNo As String, ByVal StockCodeFilter As String)
        Dim sprofs As New Sage.Accounting.SOP.SOPQuotes

        sprofs.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", DocNo))
        sprofs.Find()

        Dim sprof As Sage.Accounting.SOP.SOPQuote = sprofs.Item(0)

        LogAdd("AcCode:" & sprof.Customer.Reference)
        LogAdd("Date:" & sprof.DocumentDate)
        LogAdd("Due:" & sprof.DocumentDueDate)


        For Each line As Sage.Accounting.SOP.SOPOrderReturnLine In sprof.Lines
            Select Case line.LineType
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeStandard 'SOPStandardItemLine
                    Dim line2 As Sage.Accounting.SOP.SOPStandardItemLine = line
                    LogAdd("S  " & line2.LineQuantity & " " & line2.ItemCode & " " & line2.LineDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeFreeText 'SOPFreeTextLine
                    Dim line2 As Sage.Accounting.SOP.SOPFreeTextLine = line
                    LogAdd("F  " & line2.UnitSellingPrice & " " & line2.ItemDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeComment 'SOPCommentLine
                    Dim line2 As Sage.Accounting.SOP.SOPCommentLine = line
                    LogAdd("C  " & line2.LineDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeCharge 'SOPAdditionalChargeLine
                    Dim line2 As Sage.Accounting.SOP.SOPAdditionalChargeLine = line
                    LogAdd("A  " & line.ItemCode & " " & line.ItemDescription)

            End Select
        Next line

    End Sub
    ''' <summary>
    ''' Same flow and line tags as getSP, run against sales orders, with the same need for at least
    ''' one match from Find.
    ''' </summary>
    Sub getSO(ByVal DocNo As String, ByVal StockCodeFilter As String, ByVal transType As transTypeEnum)
        Dim sos As New Sage.Accounting.SOP.SOPOrders

        sos.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", DocNo))
        sos.Find()

        Dim so As Sage.Accounting.SOP.SOPOrder = sos.Item(0)

        LogAdd("AcCode:" & so.Customer.Reference)
        LogAdd("Date:" & so.DocumentDate)
        LogAdd("Due:" & so.DocumentDueDate)


        For Each line As Sage.Accounting.SOP.SOPOrderReturnLine In so.Lines
            Select Case line.LineType
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeStandard 'SOPStandardItemLine
                    Dim line2 As Sage.Accounting.SOP.SOPStandardItemLine = line
                    LogAdd("S  " & line2.LineQuantity & " " & line2.ItemCode & " " & line2.LineDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeFreeText 'SOPFreeTextLine
                    Dim line2 As Sage.Accounting.SOP.SOPFreeTextLine = line
                    LogAdd("F  " & line2.UnitSellingPrice & " " & line2.ItemDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeComment 'SOPCommentLine
                    Dim line2 As Sage.Accounting.SOP.SOPCommentLine = line
                    LogAdd("C  " & line2.LineDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeCharge 'SOPAdditionalChargeLine
                    Dim line2 As Sage.Accounting.SOP.SOPAdditionalChargeLine = line
                    LogAdd("A  " & line.ItemCode & " " & line.ItemDescription)

            End Select
        Next line
    End Sub
    ''' <summary>
    ''' Purchase order version. The header logs the supplier reference and document date with no due
    ''' date. Free-text lines show the unit buying price where the sales methods show a selling
    ''' price. Item(0) again needs at least one match.
    ''' </summary>
    Sub getPO(ByVal DocNo As String, ByVal StockCodeFilter As String)
        Dim pos As New Sage.Accounting.POP.POPOrders
        Dim po As Sage.Accounting.POP.POPOrder

        pos.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", DocNo))
        pos.Find()

        po = pos.Item(0)

        LogAdd("AcCode:" & po.Supplier.Reference)
        LogAdd("Date:" & po.DocumentDate)

        For Each line As Sage.Accounting.POP.POPOrderReturnLine In po.Lines
            ' Uses the same four line-type cases and tags as the sales order methods, cast to the
            ' POP line classes.
            Select Case line.LineType
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeStandard 'POPStandardItemLine
                    Dim line2 As Sage.Accounting.POP.POPStandardItemLine = line
                    LogAdd("S  " & line2.LineQuantity & " " & line2.ItemCode & " " & line2.LineDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeFreeText 'POPFreeTextLine
                    Dim line2 As Sage.Accounting.POP.POPFreeTextLine = line
                    LogAdd("F  " & line2.UnitBuyingPrice & " " & line2.ItemDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeComment 'POPCommentLine
                    Dim line2 As Sage.Accounting.POP.POPCommentLine = line
                    LogAdd("C  " & line2.LineDescription)
                Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeCharge 'POPAdditionalChargeLine
                    Dim line2 As Sage.Accounting.POP.POPAdditionalChargeLine = line
                    LogAdd("A  " & line.ItemCode & " " & line.ItemDescription)

            End Select
        Next line
    End Sub

End Class
