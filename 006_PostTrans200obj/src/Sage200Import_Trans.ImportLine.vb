' Turns one spreadsheet row of a transaction import into a new line object and adds it to the
' transaction's line collection. It first copies the header's analysis values onto the line, then
' walks every tag in the template's tag list and branches on the tag ID. Each branch fills a line
' field, overwrites a shared header field, or checks a code against the accounting database.
' Problems are attached to the line with AddErrorToRow and the loop carries on, but a CancelAll
' answer to the batch-creation prompt ends the method at once. Because header fields are
' overwritten by whichever row sets them, later rows win for header values. After the loop, an
' invoice date read from the row resets the header transaction, due and promise dates, and
' Import_LineLogic decides whether the line is numbered and stored.
Imports VB = Microsoft.VisualBasic

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Imports Sage.Accounting.Contracts
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Common
Imports Sage.Accounting.PersistentObjects
Imports Sage.Accounting.People
Imports Sage.MMS.SAA.Client
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Sage.Accounting.ProjectCosting
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.ObjectStore
Imports Sage.Accounting.Exceptions.TSE
Imports Sage.Accounting.Exceptions.Financials
Imports Sage.MMS.Exceptions
Imports Sage.Manufacturing.BusinessObjects.Sage200


Partial Public Class Sage200Import_Trans

    ''' <summary>
    ''' Returns True only when the row passed Import_LineLogic and was added to transLines.
    ''' TransactionStaus is passed ByRef straight to Import_LineLogic, so that call can change the
    ''' caller's status. ApplEvalToLine is also only forwarded there.
    ''' </summary>
    Public Function Import_Line(ByRef TransactionStaus As zSage200TransactionStatus, ByVal ApplEvalToLine As Boolean) As Boolean

        ' Sets the default result to False, so each Exit Function below reports failure unless the
        ' end of the method is reached.
        Import_Line = False

        ' LastErrorPosition2 works as a breadcrumb. It is updated at each stage and for each tag,
        ' so an error report shows how far processing got.
        LastErrorPosition2 = "Import_Line Stage 1"
        Dim d As transLinesObj
        d = New transLinesObj
        ' Keeps the spreadsheet row number on the line, so later messages and processing can point
        ' back to the source row.
        d.RowNumber = templateStructure.RowCurrent

        ' Seeds all 20 line analysis slots from the header. Tags 158 to 177 below can replace
        ' single slots, and a slot that is not replaced keeps the header value.
        For i = 1 To 20
            d.TLAnal(i) = ImportTransHeader.THAnal(i)
        Next

        ' StockVal receives the message text from several validate calls (stock, batch, bank
        ' account) and also appears in the message box below. After the loop it is passed to
        ' Import_LineLogic, so it holds whatever was written last.
        Dim StockVal As String = ""
        ' Set only by tag 36 and passed to the additional-charge calls. It is True there only if
        ' the tax-code tag comes before the charge tags in the tag list.
        Dim TaxCodeFound As Boolean = False
        ' The first of January 1900 marks "not supplied" for these three dates. The block after
        ' the loop compares against the same value to choose between the row's date and a derived
        ' one.
        Dim DateVal As New Date(1900, 1, 1)
        Dim DueDelVal As New Date(1900, 1, 1)
        Dim PromDelVal As New Date(1900, 1, 1)

        Dim SpareNumberCount As Long = 0

        Dim de As System.Collections.Generic.KeyValuePair(Of Long, zTag)

        ' Tags are handled in the tag list's order, and several cases read fields set by earlier
        ' tags. Tag 99 uses d.TLProject and d.TLPhaseFilter, tag 213 uses d.TLStock, d.TLQty and
        ' the batch flag, and tag 11 defaults d.TLQty. Those source tags must come earlier in the
        ' list for the values to be present.
        For Each de In templateStructure.tagDefinitions.tagList
            ' Reset for each tag. Branches set it when the row supplied a value of its own, and
            ' tags 27, 191, 64 and 99 fall back to a header value when it is still False.
            Dim proceedToProcessTag As Boolean
            proceedToProcessTag = False
            Dim t As zTag
            t = de.Value
            ' Adds the tag's name to the breadcrumb, so a failure inside a case can be traced to
            ' the column being read.
            LastErrorPosition2 = "Import_Line Reading " & t.PostransName

            ' Declared without a type, so TagValue is an Object. The later comparisons such as
            ' TagValue <> "" and TagValue <> 0 are resolved at run time against whatever
            ' TagRowImportGet returned.
            Dim TagValue = Nothing

            Dim noErrors As Boolean = True

            '--------------------------------------------------------------------------------
            '           Get tag values from Excel
            '--------------------------------------------------------------------------------

            If runningOnDevMachine Then If t.STOPcode Then Stop

            ' Only tags that are mapped to a column and not read-only are read. An unmapped tag
            ' skips the whole block, so its header fallbacks (project, cost code, dates) are not
            ' applied either.
            If t.ExcelColumnNo > 0 And Not t.ReadOnlyValue Then
                ' Tag 7 is the only tag read with the fifth argument set to True, which the
                ' existing comment ties to the description lookup in the alias import.
                If t.TagID = 7 Then
                    'used by alias import when checking descrip in collection. Only this method content descriptions
                    'stored in collection so pass true to check
                    TagValue = templateStructure.TagRowImportGet(de.Value, False, False, True, True, True)
                Else
                    TagValue = templateStructure.TagRowImportGet(de.Value, False, False, True, False, True)
                End If

                ' Each case handles one tag ID. Range cases map a block of IDs onto 1-based array
                ' slots by subtracting a fixed offset, and cases that leave a value blank usually
                ' keep the existing line or header value.
                Select Case t.TagID

                    '================================================================================================
                    '                                   header data
                    '================================================================================================

                    Case -10 'not in use yet

                    Case 03
                        'Account
                        'handled in Import_GetHeader
                    Case 04
                        'Trans type

                        If ShouldUseValue(TagValue) Then

                            Dim accountNotFound As Boolean = False
                            Dim tranTypeNotFound As Boolean = False

                            Dim invAlias As String = ""
                            Dim GLaliasCode = ""

                            ' Lets the header resolve the account and transaction type from the
                            ' customer reference. The function result and the ByRef
                            ' accountNotFound flag each lead to a row error, and the header itself
                            ' keeps the resolved values.
                            tranTypeNotFound = ImportTransHeader.GetAccountAndTransTypeIfNeedBe(accountNotFound, GLaliasCode, invAlias, templateStructure.RowCurrent, False, ImportTransHeader.THCustRef, False, False)
                            If accountNotFound Then
                                AddErrorToRow(d, "INVALID THTransType")
                            End If
                            If tranTypeNotFound Then
                                AddErrorToRow(d, "INVALID Account")
                            End If

                            ImportTransHeader.THAccCode = ImportTransHeader.THAccCode

                        End If

                    Case 05 'warehouse code (line level)
                        ' The warehouse is stored as text with no check here.
                        If ShouldUseValue(TagValue) Then
                            d.TLWarehouse = CStr(TagValue)
                        End If

                    Case 06 'stock code

                        ' The switch decides which transaction types skip stock lookup. With the
                        ' invoice module, only SSO and PSO skip it. Without the module, SSI is
                        ' skipped as well. Every other type validates the stock code.
                        If SW_UseSage200InvoiceModule Then
                            Select Case ImportTransHeader.SalePurchTrans.header.transType
                                Case Sage200postSalePurchTrans.Sage200SalePurchType.SSO, Sage200postSalePurchTrans.Sage200SalePurchType.PSO

                                Case Else
                                    If ShouldUseValue(TagValue) Then
                                        ' On success the stock helper's rec points at the matching
                                        ' item, and the code below reads it. On failure StockVal
                                        ' holds the message, which becomes the row error.
                                        If acc.curDB.stock.validate(CStr(TagValue), StockVal) Then
                                            d.TLStock = TagValue

                                            ' Stores the item identifier from the persistent stock
                                            ' record alongside the code, so later steps can use
                                            ' the record key rather than the text code.
                                            d.TLStockID = ((CType(acc.curDB.stock.rec, Sage.Accounting.PersistentStockItem).Item))
                                            ' Marks the whole transaction as containing stock as
                                            ' soon as any row has a valid stock code.
                                            ImportTransHeader.TransactionHasStock = True

                                            ' The batch and serial flags set here control tag 213.
                                            ' Only a line flagged as batch gets its batch code
                                            ' validated there.
                                            Select Case acc.curDB.stock.rec.TraceableType
                                                Case Sage.Accounting.Stock.TraceableTypeEnum.EnumTraceableTypeBatch
                                                    d.TLStock_IsBatch = True

                                                Case Sage.Accounting.Stock.TraceableTypeEnum.EnumTraceableTypeSerial
                                                    d.TLStock_IsSerial = True

                                            End Select
                                        Else
                                            AddErrorToRow(d, StockVal)
                                        End If
                                    End If
                            End Select
                        Else
                            Select Case ImportTransHeader.SalePurchTrans.header.transType
                                Case Sage200postSalePurchTrans.Sage200SalePurchType.SSO, Sage200postSalePurchTrans.Sage200SalePurchType.PSO, Sage200postSalePurchTrans.Sage200SalePurchType.SSI
                                Case Else
                                    If ShouldUseValue(TagValue) Then
                                        ' Same validation as the invoice-module branch above; only
                                        ' the list of skipped transaction types differs.
                                        If acc.curDB.stock.validate(CStr(TagValue), StockVal) Then
                                            d.TLStock = TagValue

                                            d.TLStockID = ((CType(acc.curDB.stock.rec, Sage.Accounting.PersistentStockItem).Item))
                                            ImportTransHeader.TransactionHasStock = True

                                            Select Case acc.curDB.stock.rec.TraceableType
                                                Case Sage.Accounting.Stock.TraceableTypeEnum.EnumTraceableTypeBatch
                                                    d.TLStock_IsBatch = True

                                                Case Sage.Accounting.Stock.TraceableTypeEnum.EnumTraceableTypeSerial
                                                    d.TLStock_IsSerial = True

                                            End Select
                                        Else
                                            AddErrorToRow(d, StockVal)
                                        End If
                                    End If
                            End Select
                        End If

                    Case 07
                        'description
                        If ShouldUseValue(TagValue) Then
                            ' Text from the cell is stored as the line description as is.
                            d.TLDesc = CStr(TagValue)
                        End If
                    Case 10
                        'qty
                        If Not IsNothing(TagValue) Then
                            ' Quantity is converted with CDec whenever the reader returned
                            ' something, unlike most text tags, which first pass through
                            ' ShouldUseValue.
                            d.TLQty = CDec(TagValue)
                        End If

                    Case 108
                        'qty alloc
                        If ShouldUseValue(TagValue) Then
                            ' Allocated quantity is converted from its text form with
                            ' ConvertStringToDecimal, not CDec.
                            d.TlQtyAlloc = ConvertStringToDecimal(CStr(TagValue))
                        End If

                    Case 11

                        'unit price excl tax

                        If Not IsNothing(TagValue) Then

                            ' Non-order/invoice transactions are rounded to 2 decimal places. For
                            ' example, if roundDp turns 12.3456 into 12.35, the difference 12.3456
                            ' - 12.35 = -0.0044 is stored as the line's rounding error, and the
                            ' header rounding flags are raised.
                            Dim roundedValue As Double = CDbl(TagValue)

                            If Not ImportTransHeader.IsOrderInvoiceModuleTransaction Then
                                roundedValue = acc.curDB.functions.roundDp(CDbl(TagValue), 2)
                            End If

                            If roundedValue <> TagValue Then
                                d.TLUnitPrice_RoundingError = TagValue - roundedValue
                                ImportTransHeader.hasRoundingErrors = True
                                ImportTransHeader.hasRoundingErrors_TLUnitPrice = True
                                d.hasRoundingErrors_TLUnitPrice = True
                            End If
                            ' A zero price is accepted only when the cell text is not empty. This
                            ' keeps a blank cell, which reads as 0, apart from an entered 0.
                            ' TLUnitPriceSet records that a price was actually given.
                            If roundedValue = 0 Then

                                Dim cellvalue As String
                                cellvalue = templateStructure.TagRowImportGetString(de.Value, True, False)

                                If cellvalue <> "" Then
                                    d.TLUnitPrice = CDec(roundedValue)
                                    d.TLUnitPriceSet = True
                                End If

                            Else

                                d.TLUnitPrice = CDec(roundedValue)
                                d.TLUnitPriceSet = True


                            End If

                        End If
                        ' Runs even when the cell was empty. If a price is present and no quantity
                        ' has been set yet, the quantity becomes 1. A later quantity tag in the
                        ' list would still overwrite this.
                        If d.TLUnitPrice <> 0 Then
                            If d.TLQty = 0 Then
                                d.TLQty = 1
                            End If
                        End If
                    Case 12
                        'unit price  incl tax
                        'handled in uplift, vat

                    Case 13
                        'trans due date
                        If Not IsNothing(TagValue) Then
                            ' The due date is held in DueDelVal and only reaches the header in the
                            ' date block after the loop, and only when an invoice date was also
                            ' read.
                            If transFunctions.ValidateDate("Transaction Date", CDate(TagValue)) Then
                                DueDelVal = CDate(TagValue)
                            Else
                                AddErrorToRow(d, "Date INVALID in " & t.ExcelColumnLetter)
                            End If

                        End If
                    Case 14
                        'payee / customer ref
                        If ShouldUseValue(TagValue) Then
                            ' Overwrites the header customer reference from this row, so the last
                            ' row that supplies one decides the value.
                            ImportTransHeader.THCustRef = CStr(TagValue)
                        End If

                    Case 24
                        'nominal code (line level)
                        If ShouldUseValue(TagValue) Then

                            ' An explicit nominal replaces any stock default. The default flag is
                            ' cleared and the key is reset to 0, so the code text is what counts
                            ' from here on. Tag 99 also leaves TLNomCode alone once it is
                            ' non-empty.
                            d.TLNomCode = CStr(TagValue)
                            d.TLNomCodeStockDefault = False
                            d.TLNomCodeDbKey = 0

                        End If

                    Case 25
                        'department code
                        If ShouldUseValue(TagValue) Then
                            ' Department text is stored as is. Tag 99 can replace it only when no
                            ' nominal code has been set.
                            d.TLDep = CStr(TagValue)
                        End If

                    Case 112
                        'cost center code
                        If ShouldUseValue(TagValue) Then
                            d.TLCC = CStr(TagValue)
                        End If

                    Case 27
                        'Due Delivery Date
                        If Not IsNothing(TagValue) Then
                            ' A valid row date marks the tag as supplied. An invalid date adds an
                            ' error and also falls through to the header default below.
                            If transFunctions.ValidateDate("Transaction Date", CDate(TagValue)) Then
                                d.TLReqDelDate = CDate(TagValue)
                                proceedToProcessTag = True
                            Else
                                AddErrorToRow(d, "Date INVALID in " & t.ExcelColumnLetter)
                            End If
                        End If
                        If Not proceedToProcessTag Then
                            ' With no usable row date, the line takes the header's due delivery
                            ' date.
                            d.TLReqDelDate = ImportTransHeader.THDueDelDate
                        End If

                    Case 191
                        'Promise Date

                        If Not IsNothing(TagValue) Then
                            ' Works like the due delivery date: a valid row date is used,
                            ' otherwise the header's promise date.
                            If transFunctions.ValidateDate("Transaction Date", CDate(TagValue)) Then
                                d.TLPromDelDate = CDate(TagValue)
                                proceedToProcessTag = True
                            Else
                                AddErrorToRow(d, "Date INVALID in " & t.ExcelColumnLetter)
                            End If
                        End If
                        If Not proceedToProcessTag Then
                            d.TLPromDelDate = ImportTransHeader.THPromDelDate
                        End If

                    Case 32
                        'pick list comment
                        If ShouldUseValue(TagValue) Then
                            d.TLPickListComment = CStr(TagValue)
                        End If
                    Case 33
                        'line type
                        If Not IsNothing(TagValue) Then
                            ' Line type is stored as text with no validation, and an empty string
                            ' is accepted because only Nothing is excluded.
                            d.TLLineType = CStr(TagValue)
                        End If

                    Case 35
                        'manual tax template (line level)
                        If Not IsNothing(TagValue) Then

                            Dim TagValueAsInteger As Double
                            ' The manual tax amount is parsed from text and then rounded to 2
                            ' decimal places. The unrounded cell value minus the rounded value is
                            ' kept as the rounding error, in the same way as the unit price.
                            TagValueAsInteger = ConvertStringToDecimal(CStr(TagValue))

                            Dim roundedValue As Double = acc.curDB.functions.roundDp(TagValueAsInteger, 2)

                            If roundedValue <> TagValue Then
                                d.TLTaxManTotAmount_RoundingError = TagValue - roundedValue
                                ImportTransHeader.hasRoundingErrors = True
                                ImportTransHeader.hasRoundingErrors_TLTaxManTotAmount = True
                                d.hasRoundingErrors_TLTaxManTotAmount = True
                            End If

                            ' Setting a manual amount also marks both the line and the whole
                            ' header as having manually overridden tax.
                            d.TLTaxManTotAmount = roundedValue
                            d.TLTaxIsOveriddenManually = True
                            ImportTransHeader.THTaxIsOveridden = True

                        End If

                    Case 36
                        'tax code (line level)
                        If ShouldUseValue(TagValue) Then
                            d.TLTaxCode = CStr(TagValue)
                            ' Recorded so the additional-charge cases later in the list know that
                            ' this row supplied its own tax code.
                            TaxCodeFound = True
                        End If

                    Case 37
                        'tax amount (line level)

                    Case 39
                        'discount value
                        If Not IsNothing(TagValue) Then
                            ' Discount value and discount percentage are both stored when present.
                            ' How they combine is decided later, not here.
                            d.TLDiscValue = CDec(TagValue)
                        End If

                    Case 40
                        'discount %

                        If Not IsNothing(TagValue) Then
                            d.TLDiscPerc = CDec(TagValue)
                        End If

                    Case 46
                        'Dispatch note

                        If ShouldUseValue(TagValue) Then
                            d.TLDispatchListComment = CStr(TagValue)
                        End If

                    Case 50
                        'invoiceAddress
                        If ShouldUseValue(TagValue) Then
                            ' Tags 50 to 54 each replace one header invoice address field with
                            ' this row's text. A blank cell leaves the header value alone.
                            ImportTransHeader.THInvAdd1 = CStr(TagValue)
                        End If
                    Case 51
                        'invoiceAddress
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THInvAdd2 = CStr(TagValue)
                        End If
                    Case 52
                        'invoiceAddress
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THINVCity = CStr(TagValue)
                        End If
                    Case 53
                        'invoiceAddress
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THINVCounty = CStr(TagValue)
                        End If

                    Case 54
                        'invoiceAddress
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THINVPostcode = CStr(TagValue)
                        End If

                    Case 57
                        'delivery contact (line level)
                        If ShouldUseValue(TagValue) Then
                            'Special case, do not use delivery cont code at head level if cell empty
                            ImportTransHeader.THDelContact = CStr(TagValue)
                        End If

                    Case 229
                        'Delivery contact

                        If ShouldUseValue(TagValue) Then
                            ' Despite the tag's name, the value is written to the header postal
                            ' name.
                            ImportTransHeader.THPostalName = CStr(TagValue)
                        End If

                    Case 58
                        'goods delivery address
                        If ShouldUseValue(TagValue) Then
                            ' Tags 58 to 62 each replace one header delivery address field. As
                            ' with the invoice address, the last row with a value wins.
                            ImportTransHeader.THDelAdd1 = CStr(TagValue)
                        End If

                    Case 59
                        'goods delivery address
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THDelAdd2 = CStr(TagValue)
                        End If
                    Case 60
                        'goods delivery address
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THDelCity = CStr(TagValue)
                        End If
                    Case 61
                        'goods delivery address
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THDelCounty = CStr(TagValue)
                        End If

                    Case 62
                        'goods delivery address
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THDelPostcode = CStr(TagValue)
                        End If

                    Case 64
                        'project (line level)
                        If Not IsNothing(TagValue) Then
                            ' A non-empty project is checked against live jobs only. Whether valid
                            ' or not, the tag counts as supplied, so no header fallback follows,
                            ' and the transaction is marked as having job entries.
                            If TagValue <> "" Then
                                Dim OutText As String = ""

                                If acc.curDB.jobCosting.project.validate(TagValue, OutText, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobOnly) Then
                                    d.TLProject = CStr(TagValue)
                                Else
                                    AddErrorToRow(d, "'" & TagValue & "' project is INVALID in " & t.ExcelColumnLetter)
                                End If
                                proceedToProcessTag = True

                                If Not ImportTransHeader.HasJobEntries Then
                                    ImportTransHeader.HasJobEntries = True
                                End If
                            End If
                        End If
                        ' With no project in the row, the header project is used. If the header
                        ' has none and job-costing entry is enforced, the row gets an error.
                        If Not proceedToProcessTag Then
                            If Not IsNothing(ImportTransHeader.THProject) Then
                                d.TLProject = ImportTransHeader.THProject
                            Else
                                If SW_enforceJobCostingEntry Then
                                    AddErrorToRow(d, "missing project")
                                End If
                            End If
                        End If

                    Case 65
                        'phase (line level)
                        If Not IsNothing(TagValue) Then
                            If TagValue <> "" Then
                                Dim OutText As String = ""

                                ' The phase is checked as a project group. It is kept in
                                ' TLPhaseFilter, which tag 99 then passes when it checks the cost
                                ' item.
                                If acc.curDB.jobCosting.projectGroup.validate(TagValue, OutText) Then
                                    d.TLPhaseFilter = CStr(TagValue)
                                Else
                                    AddErrorToRow(d, "'" & TagValue & "' group is INVALID in " & t.ExcelColumnLetter)
                                End If
                                proceedToProcessTag = True
                            End If
                        End If


                    Case 99
                        'iCOA (line level)


                        If Not IsNothing(TagValue) Then
                            Dim OutNominal As String = ""
                            Dim OutCC As String = ""
                            Dim OutDEP As String = ""
                            If TagValue <> "" Then
                                Dim OutText As String = ""
                                ' Customer transactions check the cost item as a revenue item, and
                                ' other transactions check it as a cost item. Both checks use the
                                ' line's project and phase, so tags 64 and 65 need to be read
                                ' before this one.
                                If ImportTransHeader.SalePurchTrans.header.IsCustomer Then
                                    If acc.curDB.jobCosting.projectCostItem.validateAndGetNominal(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.revenue, d.TLProject, TagValue, OutText, OutNominal, OutCC, OutDEP, d.TLPhaseFilter) Then
                                        d.TLCostCode = CStr(TagValue)
                                        ' The cost item's nominal, cost centre and department are
                                        ' used only when no nominal code was set earlier. If tag
                                        ' 24 came first, its code stays, and the department and
                                        ' cost centre are left as they were.
                                        If d.TLNomCode = "" Then
                                            d.TLNomCode = OutNominal
                                            d.TLCC = OutCC
                                            d.TLDep = OutDEP
                                        End If
                                    Else
                                        AddErrorToRow(d, OutText)
                                    End If

                                Else
                                    If acc.curDB.jobCosting.projectCostItem.validateAndGetNominal(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost, d.TLProject, TagValue, OutText, OutNominal, OutCC, OutDEP, d.TLPhaseFilter) Then
                                        d.TLCostCode = CStr(TagValue)
                                        If d.TLNomCode = "" Then
                                            d.TLNomCode = OutNominal
                                            d.TLCC = OutCC
                                            d.TLDep = OutDEP
                                        End If
                                    Else
                                        AddErrorToRow(d, OutText)
                                    End If

                                End If

                                proceedToProcessTag = True
                            End If
                        End If
                        ' With no cost code in the row, the header cost code is used. If the
                        ' header has none and job-costing entry is enforced, the row gets an
                        ' error.
                        If Not proceedToProcessTag Then
                            If Not IsNothing(ImportTransHeader.THCostCode) Then
                                d.TLCostCode = ImportTransHeader.THCostCode
                            Else
                                If SW_enforceJobCostingEntry Then
                                    AddErrorToRow(d, "missing cost code")
                                End If
                            End If
                        End If

                    Case 73
                        'Gross pay amount (analysis field)
                        'no writeback to transactions

                        If Not IsNothing(TagValue) Then
                            Dim TagValueAsDouble As Double

                            ' The pay amount is rounded to 2 decimal places, and any difference
                            ' from the cell value is recorded as a rounding error.
                            TagValueAsDouble = acc.curDB.functions.roundDp(CDbl(TagValue), 2)

                            If TagValueAsDouble <> TagValue Then

                                d.TLTHPayAmt_RoundingError = TagValue - TagValueAsDouble
                                ImportTransHeader.hasRoundingErrors = True
                                ImportTransHeader.hasRoundingErrors_THPayAmt = True
                                d.hasRoundingErrors_TLTHPayAmt = True
                            End If

                            d.TLTHPayAmt = TagValueAsDouble
                            ' Adds to a running header total instead of replacing it. For example,
                            ' rows of 100.00 and 50.25 add 150.25 to the header's pay amount.
                            ImportTransHeader.THPayAmt = ImportTransHeader.THPayAmt + TagValueAsDouble

                        End If
                    Case 74
                        'Employees pension id (Analysis field)
                        ''not cached anywhere
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THPayRef = CStr(TagValue)
                        End If


                    Case 76
                        'payment type - cash /cheque

                        If ShouldUseValue(TagValue) Then
                            ' Only the first row that gives a payment type sets it. Later rows are
                            ' ignored once paymentTypeSetInLine is True, even if the first value
                            ' was invalid.
                            If Not ImportTransHeader.paymentTypeSetInLine Then
                                ImportTransHeader.THPayMethod = CStr(TagValue)

                                ' The payment method is turned into its bank nominal. An empty
                                ' result means the method was not found, and the row is flagged
                                ' with the column letter.
                                ImportTransHeader.THPaymentNominal = acc.curDB.lookup.SopPaymentMethod.getBankNominal(ImportTransHeader.THPayMethod)

                                If ImportTransHeader.THPaymentNominal = "" Then
                                    'NOT FOUND
                                    AddErrorToRow(d, "INVALID Payment type in " & t.ExcelColumnLetter)
                                End If

                                ImportTransHeader.paymentTypeSetInLine = True
                            End If
                        End If

                    Case 79
                        'invoiceDate
                        If Not IsNothing(TagValue) Then
                            If transFunctions.ValidateDate("Transaction Date", CDate(TagValue)) Then
                                ' The invoice date is held in DateVal. After the loop it decides
                                ' whether the header dates are reset at all.
                                DateVal = CDate(TagValue)
                            Else
                                AddErrorToRow(d, "Date INVALID in " & t.ExcelColumnLetter)
                            End If
                        End If

                    Case 103
                        'exchange rate 

                        If TagValue <> 0 Then
                            ImportTransHeader.THExchangeRate = CDec(TagValue)
                        End If


                    Case 105
                        'curCode
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THCurCode = CStr(TagValue)

                        End If

                    Case 113
                        'our Ref
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THCustRef2 = CStr(TagValue)
                        End If


                    Case 114
                        'deliveryNoteDate
                        If Not IsNothing(TagValue) Then
                            If transFunctions.ValidateDate("Transaction Date", CDate(TagValue)) Then
                                PromDelVal = CDate(TagValue)
                            Else
                                AddErrorToRow(d, "Date INVALID in " & t.ExcelColumnLetter)
                            End If
                        End If

                    ' mapOverideHeader is called for this tag even when the cell is empty. The
                    ' header document reference is then set only when the value passes
                    ' ShouldUseValue.
                    Case 115
                        'Our Doc ref
                        mapOverideHeader(CStr(TagValue), d, de.Value, "")

                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THManDocRef = CStr(TagValue)
                        End If

                    Case 117
                        'Order priority
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THOrderPriority = CStr(TagValue)
                        End If


                    Case 118
                        'delivery country

                        If ShouldUseValue(TagValue) Then
                            'my lookup version of getNameByCodeOrName
                            ImportTransHeader.THDelCountry = CStr(acc.curDB.lookup.countryCode.getNameByCodeOrName(TagValue))
                        End If


                    Case 119
                        'delivery name
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THDelName = CStr(TagValue)
                        End If
                    Case 120
                        'delivery fax
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THDelFaxNo = CStr(TagValue)
                        End If
                    Case 121
                        'deliveryTel
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THDelTelephoneNo = CStr(TagValue)
                        End If
                    Case 122
                        'invoice name
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THInvName = CStr(TagValue)
                        End If

                    Case 123
                        'address 
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THINVCountry = CStr(acc.curDB.lookup.countryCode.getNameByCodeOrName(TagValue))
                        End If

                    ' Tags 124 to 143 are read from their columns but not stored.
                    Case 124 To 143
                        'spare text

                    Case 144 To 146
                        'spare text
                        If ShouldUseValue(TagValue) Then
                            ' Maps tags 144 to 146 onto header spare text slots 1 to 3 (for
                            ' example, 145 - 143 = 2).
                            ImportTransHeader.THSpareText(t.TagID - 143) = CStr(TagValue)
                        End If

                    Case 147 To 149
                        'spare bit
                        Dim cellvalue As String
                        ' The spare bit, number and date ranges check the cell's raw text instead
                        ' of TagValue. A converted blank cell could look like False, 0 or a
                        ' default date, and would otherwise overwrite the header value.
                        cellvalue = templateStructure.TagRowImportGetString(de.Value, False, False)
                        If ShouldUseValue(cellvalue) Then
                            ' Tags 147 to 149 map to header spare bits 1 to 3.
                            ImportTransHeader.THSpareBit(t.TagID - 146) = CBool(TagValue)
                        End If

                    Case 150 To 152
                        'spare number
                        Dim cellvalue As String
                        cellvalue = templateStructure.TagRowImportGetString(de.Value, False, False)
                        If ShouldUseValue(cellvalue) Then
                            ' Tags 150 to 152 map to header spare numbers 1 to 3. A fractional
                            ' value is rounded by CLng.
                            ImportTransHeader.THSpareNumber(t.TagID - 149) = CLng(TagValue)
                        End If

                    Case 153 To 155
                        'spare date
                        Dim cellvalue As String
                        cellvalue = templateStructure.TagRowImportGetString(de.Value, False, False)
                        If ShouldUseValue(cellvalue) Then
                            ' Tags 153 to 155 map to header spare dates 1 to 3.
                            ImportTransHeader.THSpareDate(t.TagID - 152) = CDate(TagValue)
                        End If


                    Case 158 To 177
                        'analysis field

                        If ShouldUseValue(TagValue) Then
                            Dim AnValue As String = ""
                            ' Tags 158 to 177 become analysis codes 1 to 20, matching the slots
                            ' seeded from the header (for example, 160 - 157 = 3).
                            Dim Ancode As Long = de.Value.TagID - 157
                            ' Line analysis values are checked and stored only for order/invoice
                            ' module transactions. Customers use the sales-order area and
                            ' suppliers the purchase-order area. For other transactions the
                            ' header-seeded value stays.
                            If ImportTransHeader.SalePurchTrans.header.IsOrderInvoiceModule Then
                                If ImportTransHeader.SalePurchTrans.header.IsCustomer Then
                                    If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, Ancode, CStr(TagValue)) Then
                                        d.TLAnal(CInt(Ancode)) = CStr(TagValue)
                                    Else
                                        AddErrorToRow(d, "Invalid TLAnal" & Ancode & " in Column " & t.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                                    End If
                                Else
                                    If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, Ancode, CStr(TagValue)) Then
                                        d.TLAnal(CInt(Ancode)) = CStr(TagValue)
                                    Else
                                        AddErrorToRow(d, "Invalid TLAnal" & Ancode & " in Column " & t.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                                    End If
                                End If
                            End If
                        End If


                    Case 179 To 181
                        'spare text
                        If ShouldUseValue(TagValue) Then
                            ' Tags 179 to 181 map to line spare text slots 1 to 3.
                            d.TLSpareText(t.TagID - 178) = CStr(TagValue)
                        End If

                    Case 182 To 184
                        'spare bit
                        Dim cellvalue As String
                        cellvalue = templateStructure.TagRowImportGetString(de.Value, False, False)
                        If ShouldUseValue(cellvalue) Then
                            ' Tags 182 to 184 map to line spare bits 1 to 3. As with the header
                            ' spares, the raw cell text decides whether a value exists.
                            d.TLSpareBit(t.TagID - 181) = CStr(TagValue)
                        End If

                    Case 185 To 187
                        'spare number
                        Dim cellvalue As String
                        cellvalue = templateStructure.TagRowImportGetString(de.Value, False, False)
                        If ShouldUseValue(cellvalue) Then
                            ' Tags 185 to 187 map to line spare numbers 1 to 3. The value is
                            ' stored without conversion.
                            d.TLSpareNumber(t.TagID - 184) = TagValue
                        End If

                    Case 188 To 190
                        'spare date
                        Dim cellvalue As String
                        cellvalue = templateStructure.TagRowImportGetString(de.Value, False, False)
                        If ShouldUseValue(cellvalue) Then
                            ' Tags 188 to 190 map to line spare dates 1 to 3, stored through CStr.
                            d.TLSpareDate(t.TagID - 187) = CStr(TagValue)
                        End If

                    Case 194
                        'bin
                        If ShouldUseValue(TagValue) Then
                            d.TLBin = TagValue

                        End If


                    Case 195
                        'additional charge type
                        If ShouldUseValue(TagValue) Then
                            d.TLAdditionaChargeType = CStr(TagValue)
                        End If

                    Case 198
                        'setDaysDueTill
                        If ShouldUseValue(TagValue) Then
                            ' Settlement days and discount overwrite the header values whenever a
                            ' row supplies them.
                            ImportTransHeader.THSetDays = TagValue
                        End If

                    Case 199
                        'set Disc %
                        If ShouldUseValue(TagValue) Then
                            ImportTransHeader.THSetDisc = TagValue
                        End If

                    Case 209
                        'Fulfilment pick
                        If Not IsNothing(TagValue) Then
                            ' The fulfilment quantity is parsed from text whenever the reader
                            ' returned a value.
                            d.TLFulfilment = ConvertStringToDecimal(CStr(TagValue))
                        End If


                    Case 210
                        'uom
                        If ShouldUseValue(TagValue) Then
                            d.TLUOM = TagValue
                        End If

                    Case 211
                        'qty mul
                        If Not IsNothing(TagValue) Then
                            ' The quantity multiplier is parsed from text in the same way.
                            d.TLQtyMul = ConvertStringToDecimal(CStr(TagValue))
                        End If


                    Case 213
                        'bat seial no
                        If Not IsNothing(TagValue) Then
                            ' The batch or serial code is read as the cell's text instead of
                            ' TagValue. Any non-empty code marks the transaction as having serial
                            ' or batch data.
                            d.TLBatSerial = templateStructure.TagRowImportGetString(de.Value, False, False)

                            If d.TLBatSerial <> "" Then
                                ImportTransHeader.HasSerialBatch = True
                            End If

                            ' Only batch items are checked, using the stock code and quantity read
                            ' earlier in this row. Serial items are not checked here.
                            If d.TLStock_IsBatch Then
                                Dim LiveBatch As Boolean = False
                                ' When batch creation is allowed, customer transactions still need
                                ' an existing batch. For supplier transactions, an unknown batch
                                ' can be flagged for creation, after a prompt unless that prompt
                                ' has been set to be skipped.
                                If SW_createBatchesIfNeedBe Then
                                    If ImportTransHeader.SalePurchTrans.header.IsCustomer Then
                                        If Not acc.curDB.stock.TraceableItems.validateBatch(d.TLStock, d.TLBatSerial, StockVal, (d.TLQty), LiveBatch) Then
                                            AddErrorToRow(d, StockVal)
                                        End If
                                    Else
                                        'VALID ITEM but invalid BATCHCODE
                                        If Not acc.curDB.stock.TraceableItems.validateBatch(d.TLStock, d.TLBatSerial, StockVal, (d.TLQty), LiveBatch) Then
                                            If Not acc.exceptionHandler.isIgnored("createBatchIfNeedBe") Then
                                                ' The status window is hidden while the question is
                                                ' shown and brought back afterwards, so the dialog
                                                ' is not covered.
                                                windowManager.frmStatusTempHide()
                                                Dim exceptionIgnoreResponse As zsage200exceptionHandler.exceptionQresponse = acc.exceptionHandler.AskAboutException("Create new Batch for stock '" & d.TLStock & "' Batch '" & d.TLBatSerial & "' ?", "", "Create new Batch", True)
                                                windowManager.frmStatusTempShowAgain()

                                                ' CancelAll abandons the row and returns False at
                                                ' once. Proceed applies to this batch only.
                                                ' ProceedAlways and ProceedThisImport record the
                                                ' exception, so later rows skip the prompt for all
                                                ' imports or for this import.
                                                Select Case exceptionIgnoreResponse
                                                    Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                                        Import_Line = False
                                                        Exit Function
                                                    Case zsage200exceptionHandler.exceptionQresponse.Proceed
                                                    Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                                        acc.exceptionHandler.AddAllImport("createBatchIfNeedBe")
                                                    Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                                        acc.exceptionHandler.AddThisImport("createBatchIfNeedBe")
                                                End Select
                                            End If
                                            ' Set after any failed check on the supplier path,
                                            ' whether a prompt was shown or skipped, unless the
                                            ' user chose CancelAll.
                                            d.TLBatSerialCreateBatchFlg = True
                                        End If
                                    End If
                                Else
                                    ' Without batch creation, an unknown batch is always a row
                                    ' error, whatever the transaction side.
                                    If Not acc.curDB.stock.TraceableItems.validateBatch(d.TLStock, d.TLBatSerial, StockVal, (d.TLQty), LiveBatch) Then
                                        AddErrorToRow(d, StockVal)
                                    End If
                                End If

                            End If

                        End If

                    Case 214
                        'sell by date
                        If Not IsNothing(TagValue) Then
                            ' Sell-by and use-by dates are converted with CDate, without the date
                            ' validation used for the transaction dates.
                            d.TLSellByDate = CDate(TagValue)
                        End If


                    Case 215
                        'use by date
                        If Not IsNothing(TagValue) Then
                            d.TLUseByDate = CDate(TagValue)
                        End If

                    Case 216
                        'bat/serialCustRef
                        If ShouldUseValue(TagValue) Then
                            ' The batch or serial customer reference is stored as text.
                            d.TLBatSerRef = CStr(TagValue)
                        End If

                    Case 226
                        'total inc tax
                        'raw input
                        If Not IsNothing(TagValue) Then

                            ' The total including tax is rounded to 2 decimal places, and any
                            ' difference is recorded as a rounding error. The rounded value is
                            ' stored through its string form.
                            Dim roundedValue As Double = acc.curDB.functions.roundDp(CDbl(TagValue), 2)
                            If roundedValue <> TagValue Then

                                d.TLTotIncluOfTax_RoundingError = TagValue - roundedValue
                                ImportTransHeader.hasRoundingErrors = True
                                ImportTransHeader.hasRoundingErrors_TLTotIncluOfTax = True
                                d.hasRoundingErrors_TLTotIncluOfTax = True
                            End If

                            d.TLTotIncluOfTax = ConvertStringToDecimal(CStr(roundedValue))

                        End If

                    Case 232
                        'round grosss to
                        If ShouldUseValue(TagValue) Then
                            ' Also sets a flag, so later logic can tell a mapped rounding value
                            ' apart from the default.
                            ImportTransHeader.THRoundGrossTo = CDec(TagValue)
                            ImportTransHeader.THRoundGrossToIsMapped = True
                        End If

                    Case 233
                        's/se SetBinPrimary
                        d.TLBinSetPrim = CBool(TagValue)


                    Case 234
                        's/se SetBinAllocatePriorty
                        ' An empty cell reads as 0, so the cell's text decides whether a value is given.
                        If templateStructure.LastCellContentsRead <> "" Then
                            ' Accepts allocation priorities from 1 to 9 only. For example, 0 or 10
                            ' gives an error, and 4 is stored.
                            If TagValue < 1 Or TagValue > 9 Then
                                AddErrorToRow(d, "TLBinSetAllocP = 1 to 9")
                            Else
                                d.TLBinSetAllocP = CLng(TagValue)
                            End If
                        End If


                    Case 235
                        'bank acc
                        If ShouldUseValue(TagValue) Then
                            ' The header bank account is set before validation, so an invalid code
                            ' is still kept. The validation message in StockVal becomes the row
                            ' error.
                            ImportTransHeader.THBankAcc = TagValue
                            If Not acc.curDB.gl.lookup.bankAccount.validate(ImportTransHeader.THBankAcc, StockVal, False) Then
                                AddErrorToRow(d, StockVal)
                            End If
                        End If


                    Case 1035
                        'delivery email address
                        If ShouldUseValue(TagValue) Then
                            ' The delivery email address overwrites the header value whenever a
                            ' row supplies one.
                            ImportTransHeader.THDelEmailAddress = CStr(TagValue)
                        End If

                        '*****************
                        'line
                    Case 1028
                        'Our Doc ref
                        If ShouldUseValue(TagValue) Then
                            ' Unlike tag 115, this tag calls mapOverideHeader only when the value
                            ' passes ShouldUseValue.
                            mapOverideHeader(CStr(TagValue), d, de.Value, "")
                        End If

                    Case 1034 'userdefinablfields.dbkey
                        ' Only a positive key is passed on. Zero or a negative value is ignored.
                        If TagValue > 0 Then
                            mapOverideHeader(CStr(TagValue), d, de.Value, "")
                        End If

                    Case 2221 '7.2 modules
                        If Not IsNothing(TagValue) Then
                            ' Any non-Nothing value, including empty text, becomes the line part
                            ' reference.
                            d.TLPartRef = CStr(TagValue)
                        End If


                    Case 4004, 4009 ' Additional Charge 1
                        If Not IsNothing(TagValue) Then
                            ' Each charge group maps two tag IDs to one call, with the group's
                            ' base tag, its charge number and the header charge code. Every mapped
                            ' tag in the pair that has a value triggers its own call.
                            TransAddExtraLineAdditionalCharge(4000, d, 1, TaxCodeFound, ImportTransHeader.THExAddChrCode1)
                        End If
                    Case 4104, 4109 ' Additional Charge 2
                        If Not IsNothing(TagValue) Then
                            TransAddExtraLineAdditionalCharge(4100, d, 2, TaxCodeFound, ImportTransHeader.THExAddChrCode2)
                        End If
                    Case 4204, 4209 ' Additional Charge 3
                        If Not IsNothing(TagValue) Then
                            TransAddExtraLineAdditionalCharge(4200, d, 3, TaxCodeFound, ImportTransHeader.THExAddChrCode3)
                        End If
                    Case 4304, 4309 ' Additional Charge 4
                        If Not IsNothing(TagValue) Then
                            TransAddExtraLineAdditionalCharge(4300, d, 4, TaxCodeFound, ImportTransHeader.THExAddChrCode4)
                        End If
                    Case 1100000 To 1199900 'static
                        ' The four user-definable bands are chosen by tag range. Every tag in a
                        ' range is added with its name, SQL name and raw value, including an empty
                        ' value.
                        d.userDefinableLinesBand1.AddValue(t.PostransName, t.SQLName, TagValue)
                    Case 1200000 To 1299900 'static
                        d.userDefinableLinesBand2.AddValue(t.PostransName, t.SQLName, TagValue)
                    Case 1300000 To 1399900 'static
                        d.userDefinableLinesBand3.AddValue(t.PostransName, t.SQLName, TagValue)
                    Case 1400000 To 1499900 'static
                        d.userDefinableLinesBand4.AddValue(t.PostransName, t.SQLName, TagValue)

                    ' Any tag ID not listed above is read from its column but not stored.
                    Case Else

                        'ignoreColumns

                End Select

                If Not noErrors Then
                    Dim excelCell As String
                    ' Builds a cell reference such as C12 from the column letter and current row.
                    ' The message box uses it, and the sheet selects that cell.
                    excelCell = excelHelper.FuncGetColumnLetterFromNumber(t.ExcelColumnNo) & templateStructure.RowCurrent
                    MsgBox(StockVal & " in cell " & excelCell, MsgBoxStyle.Critical, ApplicationName)
                    excelHelper.ActiveSheetSelectCellRange(excelCell)
                    Exit Function

                Else

                    SpareNumberCount = SpareNumberCount + 1
                End If
            End If
            t = Nothing
        Next


        '-------------------------------------------------------------------------------------------------------------------------------

        'Header date from line date
        If DateVal > New Date(1900, 1, 1) Then
            ImportTransHeader.THTransDate = DateVal

            ' With no due date in the row, the header due date is calculated when the transaction
            ' type needs it, and otherwise equals the transaction date.
            If DueDelVal = New Date(1900, 1, 1) Then
                'ORDER INV
                If ImportTransHeader.SalePurchTrans.header.isDueDateCalculate Then
                    ImportTransHeader.THDueDelDate = getInvoiceDate()
                Else
                    ImportTransHeader.THDueDelDate = ImportTransHeader.THTransDate
                End If
            Else
                ImportTransHeader.THDueDelDate = DueDelVal
            End If


            ' With no delivery-note date, the promise date follows the due date just set. So a row
            ' with only an invoice date gets the same value in all three header dates when no
            ' calculation applies.
            If PromDelVal = New Date(1900, 1, 1) Then
                ImportTransHeader.THPromDelDate = ImportTransHeader.THDueDelDate
            Else
                ImportTransHeader.THPromDelDate = PromDelVal
            End If

        End If

        ' Import_LineLogic does the final checks on the finished line. It also receives the last
        ' StockVal message, and a False result leaves the line out of transLines.
        If Not Import_LineLogic(d, TransactionStaus, ApplEvalToLine, StockVal) Then
            Exit Function       'do not want to set Import_Line = TRUE
        End If
        '-------------------------------------------------------------------------------------------------------------------------
        transLineCount += 1

        ' The line is stored under the incremented counter, so lines are keyed in the order they
        ' were accepted.
        transLines.Add(transLineCount, d)
        Import_Line = True
        LastErrorPosition2 = "Import_Line Done"

    End Function


End Class
