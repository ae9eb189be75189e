' Reads outstanding purchase orders from Sage 200 into outStandingTrans and exports them as CSV.
' GetOutStandingPO first checks getCriteriaFromSheet and empties the list. It then queries POP
' orders with fixed filters and an optional supplier filter, looks up each order's supplier, and
' adds one line object per order line under a document-and-sequence key. GetAllDataToString turns
' the sorted list into quoted CSV text, which writeAndShowDebtors saves to POList.csv and asks to
' open as a sheet. The list is shared state that stays filled between calls until the next read
' clears it.
Partial Public Class Sage200Import_TransPOMatcher
    Public outStandingTrans As New outStandingPOTransClass
    ''' <summary>
    ''' Returns False only when getCriteriaFromSheet fails, before anything is cleared; otherwise
    ''' returns True, even when the user stops the read part-way, leaving the lines read so far in
    ''' the list.
    ''' </summary>
    Public Function GetOutStandingPO() As Boolean

        Dim ret As Boolean

        Dim THuserField As String = ""
        Dim count As Int64 = 0
        Dim ThURNFilter As Int64 = 0
        Dim TLFullNameAndAcode As String = ""
        Dim TLFullAcode As String = ""
        Dim TLCurrencyCode As String = ""

        Dim TLSYSCurrencyID As Int64 = 0
        Dim outStandingPoLineCount As Int64 = 0
        Dim LastSalesID As Int64 = 0
        Dim LineSkipped As Boolean = False
        ret = False
        If outStandingTrans.getCriteriaFromSheet() = False Then
            Exit Function
        End If
        ' Clearing first is required because addItem uses SortedList.Add, which throws on a key
        ' already present, so re-reading the same orders into a filled list would fail.
        outStandingTrans.Clear()

        '--------------------------------------------------------
        THuserField = ""
        count = 0
        TLFullNameAndAcode = ""
        TLFullAcode = ""
        TLCurrencyCode = ""
        LastSalesID = 0
        TLSYSCurrencyID = 0
        outStandingPoLineCount = 0
        ThURNFilter = 0
        LineSkipped = False
        '--------------------------------------------------------

        windowManager.frmStatusShow("Read OutStanding PO")

        ' The query is narrowed by two fixed filters on DocumentTypeDbKey and DocumentStatus, plus
        ' a Supplier filter when filterSupplierID is set.
        Dim bal As New Sage.Accounting.POP.POPOrders
        Dim f1 As New Sage.ObjectStore.Filter
        f1.Name = "DocumentTypeDbKey" : f1.FilterOperator = 0 : f1.Value = 0
        bal.Query.Filters.Add(f1)
        Dim f2 As New Sage.ObjectStore.Filter
        f2.Name = "DocumentStatus" : f2.FilterOperator = 1 : f2.Value = 2
        bal.Query.Filters.Add(f2)
        If outStandingTrans.filterSupplierID <> 0 Then
            Dim fs As New Sage.ObjectStore.Filter
            fs.Name = "Supplier" : fs.FilterOperator = 0 : fs.Value = outStandingTrans.filterSupplierID
            bal.Query.Filters.Add(fs)
        End If
        For Each salesTran As Sage.Accounting.POP.POPOrder In bal
            ' The supplier record is fetched only when the key differs from the previous order's.
            ' For example, orders with supplier keys 5, 5, 7 trigger lookups for 5 and 7 only, and
            ' the cached name, code and currency are reused for the second order.
            If LastSalesID <> salesTran.SupplierDbKey Then
                If acc.curDB.supplier.GetRecord(salesTran.SupplierDbKey) Then
                    With acc.curDB.supplier.rec
                        TLFullNameAndAcode = .Reference & ", " & .Name
                        TLFullAcode = .Reference
                        TLCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID)
                        TLSYSCurrencyID = .SYSCurrencyID
                        LineSkipped = False
                    End With
                Else
                    ' A failed lookup marks every following order as skipped until an order with a
                    ' different supplier key appears.
                    LineSkipped = True
                End If
                LastSalesID = salesTran.SupplierDbKey
            End If
            ' Skipped orders jump past the line loop but still count towards the progress interval
            ' below.
            If LineSkipped = True Then GoTo SkipNext

            With salesTran
                For Each line As Sage.Accounting.POP.POPOrderReturnLine In CType(salesTran, Sage.Accounting.POP.POPOrderReturn).Lines

                    ' Order totals are copied onto each line, so an order with three lines yields
                    ' three entries, each carrying the whole order's gross and net value.
                    Dim ln As New outStandingPOTransClass.outStandingPOTransLine
                    With ln
                        .AcCodeAndName = TLFullNameAndAcode
                        .AcCode = TLFullAcode
                        .TotalGrossValue = salesTran.TotalGrossValue
                        .TotalNetValue = salesTran.TotalNetValue

                        .DocumentDate = CType(salesTran, Sage.Accounting.POP.POPOrderReturn).DocumentDate
                        .DueDateDate = CType(salesTran, Sage.Accounting.POP.POPOrderReturn).RequestedDeliveryDate
                        .CurrencyCode = TLCurrencyCode
                        .CurrencyID = TLSYSCurrencyID
                        .DocumentDate = CType(salesTran, Sage.Accounting.POP.POPOrderReturn).DocumentDate
                        .SupplierDocumentNo = salesTran.SupplierDocumentNo
                        .POPOrderReturnID = salesTran.POPOrderReturn
                        .DocumentNo = CType(salesTran, Sage.Accounting.POP.POPOrderReturn).DocumentNo
                        If THuserField <> "" Then
                            LastErrorPosition2 = "Reading user field '" & THuserField & "' in table SLPostedCustomerTran"
                            .userDef = ((CType(salesTran, Sage.ObjectStore.MetaDataObject)).Fields(THuserField).Value)
                        End If
                        Dim AnString As String
                        ' Statuses not listed here are shown as "N/A"; the same fallback applies
                        ' to the authorisation and line type texts below.
                        Select Case CType(salesTran, Sage.Accounting.POP.POPOrderReturn).DocumentStatus
                            Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.EnumDocumentStatusLive : AnString = "Live"
                            Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.EnumDocumentStatusOnHold : AnString = "OnHold"
                            Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.EnumDocumentStatusComplete : AnString = "Complete"
                            Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.EnumDocumentStatusDispute : AnString = "Dispute"
                            Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.EnumDocumentStatusCancelled : AnString = "Cancelled"
                            Case Else : AnString = "N/A"
                        End Select
                        .EntryType = AnString
                        Select Case salesTran.AuthorisationStatus
                            Case Sage.Accounting.POP.POPAuthorisationStatusEnum.EnumPOPAuthorisationStatusNotRequired : AnString = "NotRequired"
                            Case Sage.Accounting.POP.POPAuthorisationStatusEnum.EnumPOPAuthorisationStatusNotAuthorised : AnString = "NotAuthorised"
                            Case Sage.Accounting.POP.POPAuthorisationStatusEnum.EnumPOPAuthorisationStatusAuthorised : AnString = "Authorised"
                            Case Sage.Accounting.POP.POPAuthorisationStatusEnum.EnumPOPAuthorisationStatusQueried : AnString = "Queried"
                            Case Sage.Accounting.POP.POPAuthorisationStatusEnum.EnumPOPAuthorisationStatusCancelled : AnString = "Cancelled"
                            Case Else : AnString = "N/A"
                        End Select
                        .TLAuthorised = AnString
                        If THuserField <> "" Then
                            LastErrorPosition2 = "Trying to read user defines '" & THuserField & "' in table SLPostedCustomerTran"
                            ln.userDef = DirectCast(DirectCast(salesTran, Sage.ObjectStore.MetaDataObject).Fields(THuserField), Sage.ObjectStore.Builder.Field).ToString
                        End If

                        .TLPOPOrderReturnLineID = line.POPOrderReturnLine
                        .TLStkCode = line.ItemCode

                        .TLQtyOrd = line.LineQuantity

                        ' TLQtyDel receives the line's OnOrderQuantity value, and that is what the
                        ' CSV column headed TLQtyDel shows.
                        .TLQtyDel = line.OnOrderQuantity

                        .TLUnitPrice = line.UnitBuyingPrice
                        .TLUOMDesc = line.BuyingUnitDescription
                        .TLDesc = line.ItemDescription

                        .TLDeliveryDirectFromSupplier = line.DeliveryDirectFromSupplier

                        .TLStkCode = line.ItemCode

                        Select Case line.LineType
                            Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeStandard : AnString = "Standard"
                            Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeFreeText : AnString = "FreeText"
                            Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeCharge : AnString = "AddCharge"
                            Case Sage.Accounting.OrderProcessing.LineTypeEnum.EnumLineTypeComment : AnString = "Comment"
                            Case Else : AnString = "N/A"
                        End Select
                        .TLLineType = AnString

                    End With

                    ' The key is the document number, a "|" and the line's print sequence.
                    ' For example, document "PO12" with sequence 3 gives "PO12|3". The list
                    ' sorts these as strings, so sequence 10 ("PO12|10") comes before sequence
                    ' 2 ("PO12|2").
                    Dim key As String = CType(salesTran, Sage.Accounting.POP.POPOrderReturn).DocumentNo & "|" & CInt(CType(line, Sage.Accounting.PersistentPOPOrderReturnLine).PrintSequenceNumber)
                    ' Two lines with the same document number and print sequence would make Add
                    ' throw, ending the read with an exception.
                    outStandingTrans.addItem(key, ln)

                    outStandingPoLineCount += 1

                Next
            End With
SkipNext:
            count = count + 1
            ' Progress is reported and the stop button is checked once every 50 orders. A stop
            ' request is therefore noticed only at these points, so up to 49 more orders may be
            ' processed after it.
            If count = 50 Then
                count = 0
                windowManager.frmStatusUpdate("Outstanding Transactions " & outStandingPoLineCount, "")
                If (windowManager.frmStatusIsStop()) Then
                    Exit For
                End If
            End If
        Next salesTran

        If runningOnDevMachine Then
            Tools.file.WriteTextToFile("C: \out.txt", outStandingTrans.GetAllDataToString(), -1, -1)
        End If
        ret = True
        Return ret
    End Function
    ''' <summary>
    ''' Exports whatever the list currently holds, so it gives only a header row unless
    ''' GetOutStandingPO has filled the list first.
    ''' </summary>
    Public Sub writeAndShowDebtors()

        Dim filename As String = Globals.settings.LocalWokingDirectory & "\POList.csv"

        Tools.file.WriteTextToFile(filename, outStandingTrans.GetAllDataToString(), -1, -1)

        message.sendCommand("OpenSheet", filename, "", "", "")
    End Sub

    Partial Public Class outStandingPOTransClass

        Function GetAllDataToString() As String
            Dim sb As New Text.StringBuilder
            ' The fourteen header names line up with the row fields below. The AcCode column
            ' carries the code joined with the supplier name, and the Unit column carries the unit
            ' price.
            sb.AppendLine("""POPOrderReturnID"",""DocumentNo"",""AcCode"",""SuppRef"",""POPOrderReturnLineID"",""TLQtyOrd"",""TLQtyDel"",""TLStkCode"",""Currency"",""Unit"",""Direct"",""Auth"", ""LineType"",""Desc""")

            For Each line In lineList
                Dim l As outStandingPOTransLine = line.Value
                ' Every value is wrapped in quotes, but only the free-text fields go through
                ' CsvText. Numbers, the boolean and the currency code are written with default
                ' string conversion, so the Direct column reads True or False.
                sb.AppendLine("""" & l.POPOrderReturnID & """,""" & CsvText(l.DocumentNo) & """,""" & CsvText(l.AcCodeAndName) & """,""" & CsvText(l.SupplierDocumentNo) & """,""" & l.TLPOPOrderReturnLineID & """,""" & l.TLQtyOrd & """,""" & l.TLQtyDel & """,""" & CsvText(l.TLStkCode) & """,""" & l.CurrencyCode & """,""" & l.TLUnitPrice & """,""" & l.TLDeliveryDirectFromSupplier & """,""" & l.TLAuthorised & """,""" & l.TLLineType & """,""" & CsvText(l.TLDesc) & """")
            Next
            Return sb.ToString
        End Function
        Private Shared Function CsvText(s As String) As String
            ' Nothing is passed back unchanged; the & operator then treats it as an empty string,
            ' so the field appears as "".
            If s Is Nothing Then Return s
            ' Embedded quotes are doubled so the value stays inside its quoted field, e.g. 12"
            ' pipe becomes 12"" pipe.
            Return s.Replace("""", """""")
        End Function
        Sub addItem(key As String, rec As outStandingPOTransLine)
            lineList.Add(key, rec)
        End Sub
        Sub Clear()

            ' Records when the list was last reset; GetOutStandingPO calls this just before
            ' reading orders.
            dateLastRead = Now
            lineList.Clear()
        End Sub
    End Class
End Class
