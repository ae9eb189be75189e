' Checks an imported sales or purchase transaction held in ImportTransHeader and transLines, can
' show the user an HTML confirmation summary, and then posts it through PostTransaction.
' Additional charges and queued extra lines are first merged into transLines. Dates and currency
' are then checked, and one pass over the lines adds up net and tax while filling the stock,
' project, nominal and tax summaries. Soft problems are gathered into ErrorText and handed to the
' summary window, while bad dates, a missing licence or a refused exchange-rate prompt end the run
' with False. After an "OK" answer the transaction is posted, its reference is written back to the
' sheet, some types are printed, and the TransactionStaus counters are updated.
Imports System.Windows.Forms
Imports AddinExpress.XL
Imports Sage.Accounting.Common

Partial Public Class Sage200Import_Trans




''' <summary>
''' Returns True once the answer is "OK", and that value is set before PostTransaction runs, so the
''' result reflects confirmation rather than posting success. Posting success is recorded in
''' TransactionStaus.Count_Add or Count_Error instead. NeedToResetConnection is passed on to
''' PostTransaction and print. EvaluationMsg is shown in the summary only when evaluation
''' restrictions apply.
''' </summary>
Function validateAndConfirm(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean, EvaluationMsg As String) As Boolean
    Dim grossTotal As Decimal = 0

    ' SW_displaySummary is class-level state. Once this line sets it to False, nothing in this
    ' method sets it back to True, so later calls on the same object skip the summary window and
    ' take the automatic "OK" branch.
    If windowManager.frmSummaryDisplayIsDonShowAgain(templateStructControl.GetCurrentAlCell) = True Then
        SW_displaySummary = False
    End If


    ' Without a header there is nothing to check or post, so the method returns False before any
    ' lines are merged or any state is changed.
    If IsNothing(ImportTransHeader) Then
        ValidateAndConfirm = False
        Exit Function
    End If


    ' Only Order/Invoice module transactions carry the four additional-charge slots. A slot is
    ' passed to AddAdditionCharge only when its net is nonzero, so an empty slot is skipped
    ' completely.
    If ImportTransHeader.IsOrderInvoiceModuleTransaction Then

        If ImportTransHeader.THAddChargeNet1 <> 0 Then
            Call AddAdditionCharge(ImportTransHeader.THAddChargeType1, ImportTransHeader.THAddChargeNet1, ImportTransHeader.THAddChargeTxt1, ImportTransHeader.THAddChargeTypeLastRef1)
        End If

        If ImportTransHeader.THAddChargeNet2 <> 0 Then
            Call AddAdditionCharge(ImportTransHeader.THAddChargeType2, ImportTransHeader.THAddChargeNet2, ImportTransHeader.THAddChargeTxt2, ImportTransHeader.THAddChargeTypeLastRef2)
        End If
        If ImportTransHeader.THAddChargeNet3 <> 0 Then
            Call AddAdditionCharge(ImportTransHeader.THAddChargeType3, ImportTransHeader.THAddChargeNet3, ImportTransHeader.THAddChargeTxt3, ImportTransHeader.THAddChargeTypeLastRef3)
        End If
        If ImportTransHeader.THAddChargeNet4 <> 0 Then
            Call AddAdditionCharge(ImportTransHeader.THAddChargeType4, ImportTransHeader.THAddChargeNet4, ImportTransHeader.THAddChargeTxt4, ImportTransHeader.THAddChargeTypeLastRef4)
        End If


    End If


    ' LastErrorPosition2 records the stage reached so far. It is updated at each step and is left
    ' at the last stage that ran.
    LastErrorPosition2 = "SaveTransaction Stage 0 Add any Extra lines"


    ' Extra lines get keys that carry on from transLineCount. For example, with 5 lines already
    ' present, two extra lines become keys 6 and 7. A quantity of 0 is changed to 1 so the line
    ' still has a quantity.
    For Each keyValuePair In transLinesExtraLines
        transLineCount += 1
        If keyValuePair.Value.TLQty = 0 Then
            keyValuePair.Value.TLQty = 1
        End If

        transLines.Add(transLineCount, keyValuePair.Value)
    Next

    ' The queue is emptied after merging, so a later call does not append the same extra lines to
    ' transLines a second time.
    transLinesExtraLines.Clear()


    Dim answer As String = ""
    Dim success As Boolean = False
    Dim lineSummary As String = ""
    Dim TAXEntered As Boolean = False
    Dim NominalEntered As Boolean = False
    ' This sets the default result. Every Exit Function taken before the "OK" branch, including
    ' the licence, exchange-rate and line-date exits, therefore returns False.
    ValidateAndConfirm = False
    Dim net As Decimal = 0
    Dim TAX As Decimal = 0
    Dim discount As Decimal = 0
    Dim TaxNominalEntered As Long = 0

    ' DateSerial(1900, 1, 1) is used throughout as the marker for a blank date. A blank
    ' transaction date becomes Now, which includes the time of day, before the other dates are
    ' compared with it.
    If ImportTransHeader.THTransDate = DateSerial(1900, 1, 1) Then
        ImportTransHeader.THTransDate = Now
    End If


    ' The due/delivery date is checked only when one was entered. For example, a transaction date
    ' of 10 March with a due date of 8 March gives the message and returns False. The label comes
    ' from GetTransDueDateName, so it matches the transaction type.
    If ImportTransHeader.THDueDelDate <> DateSerial(1900, 1, 1) Then
        'check date is not earlier than the trans date... Only do this if a DateDEL is entered in the 
        If ImportTransHeader.THDueDelDate < ImportTransHeader.THTransDate Then
            MsgBox("The " & ImportTransHeader.SalePurchTrans.header.GetTransDueDateName() & " Date on the header cannot be earlier than the transaction date", vbCritical + vbOKOnly, ApplicationName)
            ValidateAndConfirm = False
            Exit Function
        End If
    End If
    ' This is the same rule as above, applied to the header's promised date.
    If ImportTransHeader.THPromDelDate <> DateSerial(1900, 1, 1) Then
        'check date is not earlier than the trans date... Only do this if a DateDEL is entered in the 
        If ImportTransHeader.THPromDelDate < ImportTransHeader.THTransDate Then
            MsgBox("The Promised Date on the header cannot be earlier than the transaction date", vbCritical + vbOKOnly, ApplicationName)
            ValidateAndConfirm = False
            Exit Function
        End If
    End If


    Dim ErrorText As String = ""

    ' All line checks, totals, the summary and the confirmation happen only when the status
    ' reports lines. Otherwise answer stays "", so nothing is posted and the method returns False.
    If TransactionStaus.Count_line > 0 Then
        LastErrorPosition2 = "SaveTransaction Stage 1"

        Dim NetDiscount As Decimal = 0
        Dim TaxDiscount As Decimal = 0


        Dim RowCountForSort As Long = 0

        ' These switches are read from the A1 settings sheet by numeric ID as booleans, defaulting
        ' to False. Some may be changed further down, for example the cash-totals switch.
        Dim SW_lines_ShowPricesOnPickingList As Boolean = CBool(a1SheetSettings.GetSettingA1(34, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Dim SW_lines_Calculate_ShowCashTotals As Boolean = CBool(a1SheetSettings.GetSettingA1(18, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Dim SW_lines_Calculate_ShowVATTotals As Boolean = CBool(a1SheetSettings.GetSettingA1(16, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Dim SW_lines_Calculate_ShowProjectTotals As Boolean = CBool(a1SheetSettings.GetSettingA1(16, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Dim SW_lines_Calculate_ShowNominalTotals As Boolean = CBool(a1SheetSettings.GetSettingA1(17, zA1SheetSettings.a1DataTypes.a1boolean, False))

        Dim SW_invoice_DontProcessIfUnderpay As Boolean = CBool(a1SheetSettings.GetSettingA1(2, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Dim SW_invoice_DontProcessIfOverpay As Boolean = CBool(a1SheetSettings.GetSettingA1(3, zA1SheetSettings.a1DataTypes.a1boolean, False))

        Dim hasAddedQtyAllocColumn As Boolean = False
        ' The TlQtyAlloc column counts as present only when tag 108 is mapped to a column number
        ' above 0. This decides which stock-allocation wording the summary uses.
        If templateStructure.tagDefinitions.GetTagColumnByID(108) > 0 Then
            hasAddedQtyAllocColumn = True
        End If

        ' A header that is not a customer is treated as the purchase side. Prices on the picking
        ' list are turned off for it, and the purchase-side stock checks in the line loop are used
        ' instead of the allocation checks.
        Dim AccountIsNotCustomer As Boolean = False
        If ImportTransHeader.SalePurchTrans.header.IsCustomer = False Then
            SW_lines_ShowPricesOnPickingList = False
            AccountIsNotCustomer = True
        End If

        ' An invalid type or a restricted type does not stop the run here. The text is added to
        ' ErrorText and appears in the summary window's error section.
        If ImportTransHeader.SalePurchTrans.header.transType = Sage200postSalePurchTrans.Sage200SalePurchType.none Then
            addToErrorText(ErrorText, "Invalid Transaction type")
        End If

        Dim RestrictedtransTypeTxtCode As String = ""

        If registration.CheckTransTypeRestrictions(ImportTransHeader.SalePurchTrans.header.transTypeTxtCode, RestrictedtransTypeTxtCode) = True Then
            addToErrorText(ErrorText, "Transaction type restricted to " & RestrictedtransTypeTxtCode)
        End If


        LastErrorPosition2 = "SaveTransaction Stage 2"

        Dim exchageRate As String = ""


        'NOT DEALING WITH BASE CURRENCY 
        If ImportTransHeader.AccCurrencyCode <> acc.curDB.sysSettings.baseCurrencyCode Then
            'CANT IMPORT CURRENCY IF NO REGISTRATION SET
            If registration.isProVersion("Import Currency on Transaction", True) = False Then
                ' A foreign-currency transaction needs the pro licence. Without it, the licence
                ' message is shown and the function exits with its default False.
                registration.youNeedProLicense()
                Exit Function
            End If


            ' With the system-rate switch on, the rate is looked up for the transaction date and
            ' overwrites any imported rate. Otherwise the imported rate is kept and compared
            ' against the system rate.
            If SW_UseSystemExhangeRate = True Then
                ImportTransHeader.THExchangeRate = acc.curDB.currency.GetOneUnitBaseEquals(ImportTransHeader.AccCurrencyCode, ImportTransHeader.THTransDate)
                exchageRate = ImportTransHeader.AccCurrencyCode & ", " & acc.curDB.currency.GetName(ImportTransHeader.AccCurrencyCode) & " System exchange rate:" & ImportTransHeader.THExchangeRate
            Else
                ImportTransHeader.THExchangeRate = CDbl(ImportTransHeader.THExchangeRate)
                Dim systemRate As Double = acc.curDB.currency.GetOneUnitBaseEquals(ImportTransHeader.AccCurrencyCode, ImportTransHeader.THTransDate)
                Dim PercentDiff As Decimal = Math.Abs(ImportTransHeader.THExchangeRate - systemRate)

                ' The percentage check runs only when the system has a positive rate, which also
                ' avoids dividing by zero. For example, a system rate of 1.20 against an imported
                ' 1.35 gives a difference of 0.15, which is 12.5%. That is over 10%, so the user
                ' is asked, and answering No returns False.
                If systemRate > 0 Then

                    PercentDiff = (PercentDiff / systemRate) * 100
                    If PercentDiff > 10 Then 'more than 10% warning
                        If MsgBox("The Exchange rate for currency " & ImportTransHeader.AccCurrencyCode & ", " & acc.curDB.currency.GetName(ImportTransHeader.AccCurrencyCode) & " in the system is " & systemRate & ", and you have overidden this with " & ImportTransHeader.THExchangeRate & vbCrLf & vbCrLf & "Continue?", vbQuestion + vbYesNo, ApplicationName) = vbNo Then
                            Exit Function
                        End If
                    End If
                End If
                exchageRate = ImportTransHeader.AccCurrencyCode & ", " & acc.curDB.currency.GetName(ImportTransHeader.AccCurrencyCode) & " - Overidden Exchange rate:" & ImportTransHeader.THExchangeRate
            End If
        End If

        'set default delivery - will be overwritten if delivery address is chabged
        Dim DirectDelivery As Boolean = False

        ' A non-empty first delivery address line marks the transaction as a direct delivery. This
        ' hides the purchase-side warehouse notes in the loop and adds the "Direct Deliver to"
        ' line later.
        If ImportTransHeader.THDelAdd1 <> "" Then
            DirectDelivery = True
        End If

        LastErrorPosition2 = "SaveTransaction Stage 3"

        Dim Decimalformat As String = acc.curDB.sysSettings.DP_PriceMask
        Dim QuantityFormat As String = acc.curDB.sysSettings.DP_StockQtyMask


        ' Order/Invoice module transactions show stock quantities and prices with five decimal
        ' places. The other transactions use the system quantity and price masks. The project,
        ' nominal and tax summaries use the system price mask in every case.
        If ImportTransHeader.IsOrderInvoiceModuleTransaction Then
            Decimalformat = "#,##0.00000"
            QuantityFormat = "#,##0.00000"
        End If



        ' These four accumulators are filled inside the line loop and written out later as
        ' separate HTML sections of the summary.
        Dim ImportTransSummaryStock As New ImportTransSummary("Stock", QuantityFormat, Decimalformat)
        Dim ImportTransSummaryProject As New ImportTransSummary("Project", QuantityFormat, acc.curDB.sysSettings.DP_PriceMask)
        Dim ImportTransSummaryNominal As New ImportTransSummary("Nominal", QuantityFormat, acc.curDB.sysSettings.DP_PriceMask)
        Dim ImportTransSummaryVAT As New ImportTransSummary("TAX", QuantityFormat, acc.curDB.sysSettings.DP_PriceMask)

        Dim hasShownError As Boolean = False
        Dim showPerPageDueToQuantityAllocated As Boolean = False

        For Each keyValuePair In transLines
            Dim transLine As transLinesObj = keyValuePair.Value

            ' The row of the first line is kept so that the sheet can select it before the summary
            ' window opens.
            If RowCountForSort = 0 Then
                RowCountForSort = transLine.RowNumber
            End If
            'check  ReqDelDate is not earlier than the trans date... Only do this if a ReqDelDate is entered in the 
            If transLine.TLReqDelDate <> DateSerial(1900, 1, 1) Then
                If transLine.TLReqDelDate < ImportTransHeader.THTransDate Then
                    templateStructure.RowCurrent = transLine.RowNumber
                    templateStructure.RowCurrent_MoveToCellbyTagID(27)

                    MsgBox("The " & ImportTransHeader.SalePurchTrans.header.GetTransDueDateName() & " Date on the line cannot be earlier than the transaction date", vbCritical + vbOKOnly, ApplicationName)
                    Exit Function
                End If
            End If
            If transLine.TLPromDelDate <> DateSerial(1900, 1, 1) Then
                If transLine.TLPromDelDate < ImportTransHeader.THTransDate Then
                    templateStructure.RowCurrent = transLine.RowNumber
                    templateStructure.RowCurrent_MoveToCellbyTagID(191)

                    MsgBox("The Promised Date on the line cannot be earlier than the transaction date", vbCritical + vbOKOnly, ApplicationName)
                    Exit Function
                End If
            End If



            ' TLReference is the HTML label used for this line in the stock summary. It starts as
            ' the stock code and gains batch/serial, warehouse, shortfall and error notes below.
            Dim TLReference As String = transLine.TLStock

            Dim AddBatchToCreate As String = ""
            If transLine.TLBatSerialCreateBatchFlg Then AddBatchToCreate = " CREATE"


            ' A batch or serial number is cut to its first 40 characters. An empty number only
            ' tags the line as "(Bat)" or "(Ser)".
            If transLine.TLStock_IsBatch Then
                If transLine.TLBatSerial <> "" Then
                    TLReference = TLReference & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>Bat:" & Left(transLine.TLBatSerial, 40) & " " & AddBatchToCreate & "</small>"
                Else
                    TLReference = TLReference & "<small> (Bat)</small>"
                End If
            End If
            If transLine.TLStock_IsSerial Then
                If transLine.TLBatSerial <> "" Then
                    TLReference = TLReference & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>Ser:" & Left(transLine.TLBatSerial, 40) & "</small>"
                Else
                    TLReference = TLReference & "<small> (Ser)</small>"
                End If
            End If

            If TLReference = "" And transLine.TLAdditionaChargeType <> "" Then
                TLReference = transLine.TLAdditionaChargeType
            End If

            ' Lines with no stock code but a nonzero price get a label. Service and invoice
            ' layouts use the description, shortened when it is longer than 23 characters: a
            ' 30-character description becomes its first 20 characters plus "...". Other layouts
            ' use the line type, or "Service Items" when it is blank.
            If TLReference = "" And transLine.TLUnitPrice <> 0 Then
                If ImportTransHeader.SalePurchTrans.header.IsServiceLayout = True Or ImportTransHeader.SalePurchTrans.header.IsInvoiceLayout Then
                    If Len(transLine.TLDesc) > 23 Then

                        TLReference = Left(transLine.TLDesc, 20) & "..."
                    Else
                        TLReference = transLine.TLDesc
                    End If
                Else
                    If transLine.TLLineType <> "" Then
                        TLReference = transLine.TLLineType
                    Else
                        TLReference = "Service Items"
                    End If
                End If
            End If


            ' The notes and summary items below are built only when the summary will be shown. The
            ' net and tax totals after this block are added up for every line either way.
            If SW_displaySummary Then


                ' On the purchase side a line is flagged when free stock plus the quantity goes
                ' over the stock maximum. For example, 40 free plus 20 ordered is 60, which is
                ' more than a maximum of 50. Lines whose maximum is 0 are not checked.
                If AccountIsNotCustomer = True Then 'Purchase...
                    If transLine.StkMax > 0 Then
                        If transLine.StkQtyFree + transLine.TLQty > transLine.StkMax Then

                            TLReference = TLReference & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small><strong> Qty Free:" & transLine.StkQtyFree & " + Qty:" & transLine.TLQty & " > Max:" & transLine.StkMax & "</strong></small>"
                            showPerPageDueToQuantityAllocated = True

                        End If
                    End If

                    If DirectDelivery = False Then
                        If transLine.needToCreateLocation Then
                            TLReference = TLReference & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small><strong>create " & transLine.TLWarehouse & "</strong></small>"
                        Else
                            TLReference = TLReference & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>-> " & transLine.TLWarehouse & "</small>"
                        End If
                    End If
                Else
                    If transLine.needToCreateLocation Then
                        TLReference = TLReference & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small><strong>create " & transLine.TLWarehouse & "</strong></small>"
                    Else
                        ' When TlQtyAlloc holds -999, free stock is compared with the ordered
                        ' quantity. Any other value is compared as the allocated quantity instead.
                        If transLine.TlQtyAlloc = -999 Then
                            If SW_AllocateStock Then
                                If transLine.StkQtyFree < transLine.TLQty Then
                                    TLReference = TLReference & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small><strong> Qty Free:" & transLine.StkQtyFree & " < Qty:" & transLine.TLQty & "</strong></small>"
                                    showPerPageDueToQuantityAllocated = True
                                End If
                            Else
                                ' Without automatic allocation, a shortfall on a stock line is
                                ' still noted in red, but it does not set the flag that adds the
                                ' "Qtys over limits" error.
                                If transLine.TLStock <> "" Then
                                    If transLine.StkQtyFree < transLine.TLQty Then
                                        TLReference = TLReference & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small><strong> Qty Free:" & transLine.StkQtyFree & " < Qty:" & transLine.TLQty & "</strong></small>"
                                    End If
                                End If
                            End If
                        Else      'show allocated stock
                            If transLine.TLStock <> "" Then
                                If transLine.StkQtyFree < transLine.TlQtyAlloc Then
                                    TLReference = TLReference & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small><strong> Qty Free:" & transLine.StkQtyFree & " < QtyAlloc:" & transLine.TlQtyAlloc & "</strong></small>"
                                    showPerPageDueToQuantityAllocated = True
                                End If
                            End If
                        End If
                    End If
                End If


                If transLine.RowHasError Then TLReference = TLReference & "<br><strong>ERROR: See row for error</strong></small>"

                ' The stock summary is filled only for Order/Invoice module or adjusting
                ' transactions. For any other transaction the cash-totals switch is turned off,
                ' and that also suppresses the stock section and allocation text when the summary
                ' is built.
                If ImportTransHeader.IsOrderInvoiceModuleTransaction = True Or ImportTransHeader.SalePurchTrans.header.andAdjust Then


                    ' A line is added when cash totals are on and its quantity is nonzero. It is
                    ' also added once any earlier line has set the over-limit flag, because that
                    ' flag is never cleared inside the loop.
                    If (SW_lines_Calculate_ShowCashTotals And transLine.TLQty <> 0) Or showPerPageDueToQuantityAllocated = True Then
                        ImportTransSummaryStock.AddItem(TLReference, CDbl(transLine.TLQty), CDbl(transLine.TLTotNet), CDbl(transLine.TLCalcTaxAmount), CDbl(transLine.TLCostPrice * transLine.TLQty), transLine.TLProject)
                    End If
                Else
                    SW_lines_Calculate_ShowCashTotals = False
                End If

                If (SW_lines_Calculate_ShowProjectTotals And ImportTransHeader.HasJobEntries = True) Then
                    ImportTransSummaryProject.AddItem(transLine.TLProject, CDbl(transLine.TLQty), CDbl(transLine.TLTotNet), CDbl(transLine.TLCalcTaxAmount), CDbl(transLine.TLCostPrice * transLine.TLQty), "")
                End If


                ' Commas in a nominal code are turned into HTML line breaks so that each part
                ' shows on its own line. Only lines with a nominal code and a nonzero net are
                ' included.
                If SW_lines_Calculate_ShowNominalTotals And transLine.TLNomCode <> "" And transLine.TLTotNet <> 0 Then
                    ImportTransSummaryNominal.AddItem(transLine.TLNomCode.Replace(",", "<br>&nbsp;&nbsp;<small>") & "</small>", 0, CDbl(transLine.TLTotNet), CDbl(transLine.TLCalcTaxAmount), CDbl(transLine.TLCostPrice * transLine.TLQty), transLine.TLProject)
                    NominalEntered = True
                End If

                ' Only lines with a positive tax amount appear in the tax summary. Zero and
                ' negative tax lines are left out of the section but still count in the TAX total.
                If transLine.TLCalcTaxAmount > 0 Then
                    ImportTransSummaryVAT.AddItem(transLine.TLTaxCode & ", " & acc.curDB.vat.GetName(transLine.TLTaxCode), 0, CDbl(transLine.TLTotNet), CDbl(transLine.TLCalcTaxAmount), 0, "")
                    TAXEntered = True
                End If
            End If

            ' These running totals cover every line, whether or not the summary is shown. A line
            ' that carries an error also has its error text written into the sheet's POSTED
            ' column.
            net += transLine.TLTotNet
            TAX += transLine.TLCalcTaxAmount
            If transLine.RowHasError Then
                excelHelper.ActiveSheetSetCellTextRef(transLine.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & transLine.RowErrorText)
            End If
        Next


        ' Any over-limit or shortfall flag from the loop becomes a single error entry rather than
        ' one entry per line.
        If showPerPageDueToQuantityAllocated Then
            addToErrorText(ErrorText, "Qtys over limits, see text in red")
        End If
        If net = 0 And TransactionStaus.Count_line = 0 Then
            Exit Function
        End If


        LastErrorPosition2 = "SaveTransaction Stage 4"


        If (Not IsNothing(ImportTransHeader.THTransDate)) Then
            If transFunctions.ValidateDateIsBlank(ImportTransHeader.THTransDate) Then
                ImportTransHeader.THTransDate = Today
            End If
        Else
            ImportTransHeader.THTransDate = Now()
        End If


        ' A blank due date is filled in. It is calculated by getInvoiceDate when the header says
        ' due dates are calculated; otherwise it takes the transaction date.
        If (Not IsNothing(ImportTransHeader.THDueDelDate)) Then
            If transFunctions.ValidateDateIsBlank(ImportTransHeader.THDueDelDate) Then
                If ImportTransHeader.SalePurchTrans.header.isDueDateCalculate Then
                    ImportTransHeader.THDueDelDate = getInvoiceDate() 'import trans date has been caluclated
                Else
                    'its has header date
                    ImportTransHeader.THDueDelDate = ImportTransHeader.THTransDate

                End If
            End If
        Else
            ImportTransHeader.THDueDelDate = Now()
        End If


        If ImportTransHeader.ErrorCount > 0 Then
            addToErrorText(ErrorText, "Errors in lines, see TLPosted column for more details...")
        End If

        LastErrorPosition2 = "SaveTransaction Stage 5"

        Dim exceedsCreditLimit As Boolean = False
        exceedsCreditLimit = False
        LastErrorPosition2 = "SaveTransaction Stage 6"

        ' At this point gross is the unrounded sum of the line totals. For example, 100.004 net
        ' plus 20.001 tax gives 120.005. The summary branch later replaces it with a value rounded
        ' to 2 decimal places.
        Dim TotalNet As Decimal = net
        Dim TotalTAX As Decimal = TAX
        grossTotal = TotalNet + TotalTAX
        Dim ExceedsCreditLimitError As Boolean = False

        ' This block runs when the gross is over the available credit or when any error text
        ' already exists. If the switch to not post over the credit limit is set, an error is
        ' added; otherwise only the warning flag is set.
        If grossTotal > ImportTransHeader.AccAccountAvCredit Or ErrorText <> "" Then
            'display message

            If SW_DontPostIfOverCredLimit Then

                addToErrorText(ErrorText, "Over Credit Limt.  Available:" & Format(ImportTransHeader.AccAccountAvCredit, acc.curDB.sysSettings.DP_PriceMask))
            Else
                ExceedsCreditLimitError = True
            End If

        End If
        LastErrorPosition2 = "SaveTransaction Stage 7"


        If SW_displaySummary Then

            'show results...
            Dim htmlOutPut As New HTMLSummary

            ' Everything appended in this With block builds one HTML document. That document is
            ' passed to the summary window together with the tag developer notes.
            With htmlOutPut

                .StartSummary()

                Dim transTypeName As String = ImportTransHeader.SalePurchTrans.header.GetTransTypeName()
                lineSummary = transTypeName & " consists of:"

                ' Sales invoices and credits are labelled with the ledger they post to, which
                ' depends on whether the invoice module switch is on.
                Select Case ImportTransHeader.SalePurchTrans.header.transType
                    Case Sage200postSalePurchTrans.Sage200SalePurchType.SI, Sage200postSalePurchTrans.Sage200SalePurchType.SC
                        If SW_UseSage200InvoiceModule Then
                            transTypeName = transTypeName & " (Invoice Ledger)"
                        Else
                            transTypeName = transTypeName & " (Sales Ledger)"
                        End If

                End Select

                .AppendLine("<b>" & transTypeName & "</b> posting into:<b>" & acc.CurrentOLECode & " - " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small>")


                If ErrorText <> "" Then

                    .AppendLine("<strong>" & "Errors:" & ErrorText & "</strong>")
                End If

                If ExceedsCreditLimitError Then
                    .AppendLine("<strong>" & "Over Credit Limt.  Available:" & Format(ImportTransHeader.AccAccountAvCredit, "#,##0.00") & "</strong>")
                End If

                .AppendLine("")
                ' Both dates are shown as "dd MMM yyyy", and the due date uses the label that
                ' suits the transaction type.
                .AppendLine("Date:<b>" & Format(ImportTransHeader.THTransDate, "dd MMM yyyy") & " </b>" & ImportTransHeader.SalePurchTrans.header.GetTransDueDateName() & " Date:<b>" & Format(ImportTransHeader.THDueDelDate, "dd MMM yyyy") & "</b>")

                .AppendLineWithTitle("Ref:", ImportTransHeader.THCustRef)
                .AppendLineWithTitle("Account:", ImportTransHeader.THAccCode & ", " & ImportTransHeader.AccName)

                If exchageRate <> "" Then .AppendLineWithTitle("Currency:", exchageRate)

                Dim isOpenPosting As Boolean = False
                Dim isFuturePosting As Boolean = False

                If ImportTransHeader.IsOrderInvoiceModuleTransaction Then
                Else

                    ' The period is looked up only for ledger transactions, through the sales or
                    ' purchase ledger according to the side. The lookup fills isOpenPosting, and a
                    ' False value adds the closed-period warning.
                    If ImportTransHeader.isSalesSide Then
                        .AppendLineWithTitle("Period:", acc.curDB.periods.getPeriodFromDateTxtDesc(ImportTransHeader.THTransDate, SageLine200.sage200CompaniesClass.SYSModuleIDtype.SalesLedger, "dd MMM yyyy", isOpenPosting, isFuturePosting))
                    Else

                        .AppendLineWithTitle("Period:", acc.curDB.periods.getPeriodFromDateTxtDesc(ImportTransHeader.THTransDate, SageLine200.sage200CompaniesClass.SYSModuleIDtype.PurchaseLedger, "dd MMM yyyy", isOpenPosting, isFuturePosting))
                    End If


                    If isOpenPosting = False Then .AppendLine("<strong>Period is closed</strong>")
                End If

                If ImportTransHeader.needToCreateLocation Then .AppendLine("<strong>Creating new locations list below</strong> <small>with 'Unspecified' bin, according to switch in settings</small>")
                ' The evaluation message passed in by the caller appears only while evaluation
                ' restrictions apply.
                If registration.ApplyEvalRestrictions() Then
                    .AppendLine("<strong>" & EvaluationMsg & "</strong>")
                End If

                LastErrorPosition2 = "SaveTransaction Stage 8"

                .AppendLine("")
                ' Every column is right-aligned except the first, which holds the text labels and
                ' is left-aligned.
                .SetAllHeadingsBOLD()
                .SetAllColsRIGHT()
                .colAlignmentHeading(1) = "L"
                .colAlignmentRow(1) = "L"

                .TableStart()
                .TableHeader("Totals", "Net", "VAT", "Gross", "&nbsp;", "", "", "", "", "")

                If NetDiscount <> 0 Then
                    .TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & ImportTransHeader.THNetDiscDesc, Format(NetDiscount, acc.curDB.sysSettings.DP_PriceMask), Format(TaxDiscount, acc.curDB.sysSettings.DP_PriceMask), Format(NetDiscount + TaxDiscount, acc.curDB.sysSettings.DP_PriceMask), "&nbsp;", "", "", "", "", "", False)

                End If

                LastErrorPosition2 = "SaveTransaction Stage 9"

                ' The gross is rounded to 2 decimal places here. From this point the payment
                ' checks, the rounding adjustment and PostTransaction all use this rounded value.
                grossTotal = acc.curDB.functions.roundDp(CDbl(net + TAX), 2)
                .TableHeader(" &nbsp; ", Format(TotalNet, acc.curDB.sysSettings.DP_PriceMask), Format(TotalTAX, acc.curDB.sysSettings.DP_PriceMask), Format(TotalNet + TotalTAX, acc.curDB.sysSettings.DP_PriceMask), "&nbsp;", "", "", "", "", "")

                ' The settlement discount note is shown only when the account has a discount
                ' percentage and the import has no payment amount.
                If ImportTransHeader.AccSettlementDiscPerc <> 0 And ImportTransHeader.THPayAmt = 0 Then '
                    If ImportTransHeader.THPayAmt <> 0 Then
                        .AddHTML(" < tr <> td width='100%' colspan='5'><p align='right'><small>Account settlement discount of " & ImportTransHeader.AccSettlementDiscPerc & "% is ignored if posted with payment</small></p></td></tr>")
                    Else

                        .AddHTML("<tr><td width='100%' colspan='5'><p align='right'><small>Applied settlement discount of " & ImportTransHeader.AccSettlementDiscPerc & "% if paid in next " & ImportTransHeader.AccSettlementDueDays & " days</small></p></td></tr>")
                    End If
                End If

                LastErrorPosition2 = "SaveTransaction Stage 10"

                Dim OverUnderPayments As String = ""

                ' A payment row appears for simple payments or receipts, or whenever a payment
                ' amount is given. Over- and under-payment are checked only for transactions that
                ' are not simple payments.
                If ImportTransHeader.SalePurchTrans.header.SimplePaymnetOrReceipt OrElse ImportTransHeader.THPayAmt <> 0 Then 'display any payment

                    If Not ImportTransHeader.SalePurchTrans.header.SimplePaymnetOrReceipt Then

                        ' The payment is compared with the rounded gross. For example, a payment
                        ' of 100.00 against a gross of 120.00 is under paid. With the matching
                        ' switch set, ErrorText is replaced rather than appended, so only this
                        ' message reaches the window.
                        If ImportTransHeader.THPayAmt > grossTotal Then
                            OverUnderPayments = "<strong>OVER PAID</strong>"

                            If SW_invoice_DontProcessIfOverpay Then

                                ErrorText = "Over Paid, cannnot post"
                            End If


                        End If

                        If ImportTransHeader.THPayAmt < grossTotal Then
                            OverUnderPayments = "<strong>UNDER PAID</strong>"
                            If SW_invoice_DontProcessIfUnderpay Then

                                ErrorText = "Under Paid, cannnot post"
                            End If

                        End If
                    End If


                    ' The payment row shows the bank account when one is given. Otherwise it shows
                    ' the payment method, or failing that the payment nominal with its name.
                    If ImportTransHeader.THBankAcc <> "" Then
                        .TableRow("<b>Payment</b><br><small> &nbsp;&nbsp;&nbsp;&nbsp; Bank:" & ImportTransHeader.THBankAcc & ", " & acc.curDB.gl.lookup.bankAccount.GetName(ImportTransHeader.THBankAcc, False) & "<br> &nbsp;&nbsp;&nbsp;&nbsp; Type:" & ImportTransHeader.THPayMethod & "</small>", "&nbsp;", "&nbsp;", "<b>" & Format(ImportTransHeader.THPayAmt, "#,##0.00") & "</b><br>" & OverUnderPayments, "&nbsp;", "", "", "", "", "", False)
                    Else
                        If ImportTransHeader.THPayMethod <> "" Then
                            .TableRow("<b>Payment</b><br><small> &nbsp;&nbsp;&nbsp;&nbsp; Nom:" & ImportTransHeader.THPayMethod & "<br> &nbsp;&nbsp;&nbsp;&nbsp; Type:" & ImportTransHeader.THPayMethod & "</small>", "&nbsp;", "&nbsp;", "<b>" & Format(ImportTransHeader.THPayAmt, "#,##0.00") & "</b><br>" & OverUnderPayments, "&nbsp;", "", "", "", "", "", False)
                        Else
                            .TableRow("<b>Payment</b><br><small> &nbsp;&nbsp;&nbsp;&nbsp; Nom:" & ImportTransHeader.THPaymentNominal & ", " & acc.curDB.gl.GetName(ImportTransHeader.THPaymentNominal, "", "") & "<br> &nbsp;&nbsp;&nbsp;&nbsp; Type:" & ImportTransHeader.THPayMethod & "</small>", "&nbsp;", "&nbsp;", "<b>" & Format(ImportTransHeader.THPayAmt, "#,##0.00") & "</b><br>" & OverUnderPayments, "&nbsp;", "", "", "", "", "", False)
                        End If
                    End If
                End If

                .TableEnd()

                If ImportTransHeader.hasRoundingErrors Then
                    .AppendLine("<strong>This Transaction has potential rounding issues, see section below.</strong>")
                End If


                .AppendLine("")


                ' iWidth is the column width passed to each summary section; TableWidth applies to
                ' the tables that follow.
                Dim iWidth As Integer = 37
                .TableWidth = 90


                LastErrorPosition2 = "SaveTransaction Stage 11"

                ' The stock section is shown only when cash totals are still switched on. That is
                ' not the case for transactions where the line loop turned the switch off.
                If (SW_lines_Calculate_ShowCashTotals) Then


                    Dim Warning As String = "<small> - Short falls allocated Qty shown in red</small>"

                    ' Sales-side wording follows two settings: whether automatic allocation is on
                    ' and whether the TlQtyAlloc column is mapped. This gives four combinations.
                    ' The purchase side shows the direct delivery address instead, when there is
                    ' one.
                    If ImportTransHeader.isSalesSide Then
                        If SW_AllocateStock Then
                            If hasAddedQtyAllocColumn = True Then
                                .AppendLine("Stock Allocation Mode:<b>Auto</b>" & ", but overidden by values in TlQtyAlloc Col:" & templateStructure.tagDefinitions.GetTagColumnLetterByID(108) & Warning)
                            Else
                                .AppendLine("Stock Allocation Mode:<b>Auto</b>" & Warning)
                            End If

                        Else
                            If hasAddedQtyAllocColumn = True Then
                                .AppendLine("Stock Allocation Mode:<b>By values in TlQtyAlloc Col:" & templateStructure.tagDefinitions.GetTagColumnLetterByID(108) & "</b>" & Warning)
                            Else
                                .AppendLineWithTitle("Stock Allocation Mode:", "Nothing Allocated")
                            End If

                        End If
                    Else
                        If DirectDelivery = True Then
                            .AppendLineWithTitle("Direct Deliver to:", ImportTransHeader.THPostalName & ", " & ImportTransHeader.THDelAdd1 & ", " & ImportTransHeader.THDelAdd1 & ", " & ImportTransHeader.THDelAdd2 &
                                    ", " & ImportTransHeader.THDelAdd3 & ", " & ImportTransHeader.THDelAdd4 & ", " & ImportTransHeader.THDelCity & ", " & ImportTransHeader.THDelCounty & ", " & ImportTransHeader.THDelCountry)
                        End If
                    End If

                    ImportTransSummaryStock.GetSummaryTxt(htmlOutPut, ImportTransHeader.HasJobEntries, SW_lines_ShowPricesOnPickingList, iWidth)
                    ' With inclusive tax, the summary warns that additional charges are posted as
                    ' free text.
                    If ImportTransHeader.UsesInclusiveTax Then
                        .AppendLine("")
                        .AppendLineWithTitle("<strong>Additional Charges:</strong>", "Due to restrictions in the Sage 200 SDO additional items are posted as free text when inclusive VAT is on")
                    End If
                    .AppendLine("")
                End If


                ' Order/Invoice module transactions show the full nominal summary. Ledger
                ' transactions show it without quantity and cost columns.
                If (SW_lines_Calculate_ShowNominalTotals And NominalEntered) Then

                    If ImportTransHeader.IsOrderInvoiceModuleTransaction Then
                        ImportTransSummaryNominal.GetSummaryTxt(htmlOutPut, ImportTransHeader.HasJobEntries, SW_lines_ShowPricesOnPickingList, iWidth)
                    Else
                        ImportTransSummaryNominal.GetSummaryTxtNoQtyCost(htmlOutPut, ImportTransHeader.HasJobEntries, iWidth)
                    End If

                    .AppendLine("")
                End If

                LastErrorPosition2 = "SaveTransaction Stage 12"


                If (SW_lines_Calculate_ShowProjectTotals And ImportTransHeader.HasJobEntries = True) Then

                    ImportTransSummaryProject.GetSummaryTxt(htmlOutPut, ImportTransHeader.HasJobEntries, SW_lines_ShowPricesOnPickingList, iWidth)
                    .AppendLine("")
                End If

                LastErrorPosition2 = "SaveTransaction Stage 13"

                ' Holding Ctrl while this runs adds a table of the mapped header values to the
                ' summary.
                If My.Computer.Keyboard.CtrlKeyDown = True Then
                    'add details about transaction header
                    Dim lineSummary_HeaderValues As New ImportTransSummaryMapping("Header Values", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
                    transHeaderMappings.WriteSummary(lineSummary_HeaderValues)
                    lineSummary_HeaderValues.GetSummaryTxt(htmlOutPut)
                    lineSummary_HeaderValues = Nothing
                End If

                If TAXEntered Then
                    ImportTransSummaryVAT.GetSummaryTxtNoQtyCost(htmlOutPut, False, iWidth)
                    .AppendLine("")
                End If
                ImportTransSummaryVAT = Nothing
                ' Each kind of rounding problem has its own header flag. For each flag that is
                ' set, the matching lines are listed from their per-line flags. The general
                ' explanation is added once, after the tables, if any table was shown.
                If ImportTransHeader.hasRoundingErrors Then
                    Dim hasRoundingErrors As Boolean = False
                    Dim RoundingString As String = "<strong>Rounding Issues:</strong>These often occur due to an external systems, or Excel rounding differently to Sage 200 (Rounding up, use =ROUND(D4,2) function).If you change the formatting of the sheet you may see extra decimal places value which when rounded may differ from Sage 200 calculation."


                    If ImportTransHeader.hasRoundingErrors_TLTaxCalculation Then
                        hasRoundingErrors = True

                        .AppendLine("<strong>The Transaction has potential rounding issues</strong> when calculating the VAT in rows:")
                        .TableStart()
                        .TableHeader("Row", "Line Value", "VAT", "Possible Rounding Error", "", "", "", "", "", "")

                        For Each keyValuePair In transLines
                            Dim transLine As transLinesObj = keyValuePair.Value
                            If transLine.hasRoundingErrors_TLTaxCalculation Then
                                htmlOutPut.TableRow(transLine.RowNumber, transLine.TLTotNet, transLine.TLCalcTaxAmount, transLine.TLTaxCalculation_RoundingError, "", "", "", "", "", "", False)
                            End If
                        Next

                        .TableEnd()
                        .AppendLine("")
                    End If

                    If ImportTransHeader.hasRoundingErrors_TLUnitPrice Then
                        hasRoundingErrors = True

                        .AppendLine("<strong>The Transaction has potential rounding issues</strong> when importing the Net/Unit Price in rows:")
                        .TableStart()
                        .TableHeader("Row", "Line Value", "Net/Unit Price", "Possible Rounding Error", "", "", "", "", "", "")

                        For Each keyValuePair In transLines
                            Dim transLine As transLinesObj = keyValuePair.Value
                            If transLine.hasRoundingErrors_TLUnitPrice Then
                                htmlOutPut.TableRow(transLine.RowNumber, transLine.TLTotNet, transLine.TLUnitPrice, transLine.TLUnitPrice_RoundingError, "", "", "", "", "", "", False)
                            End If
                        Next

                        .TableEnd()
                        .AppendLine("")
                    End If

                    If ImportTransHeader.hasRoundingErrors_TLTaxManTotAmount Then
                        hasRoundingErrors = True

                        .AppendLine("<strong>The Transaction has potential rounding issues</strong> when importing the NET Or Tax in rows:")
                        .TableStart()
                        .TableHeader("Row", "Net/Unit Price", "Manual Tax Amount", "Possible Rounding Error", "", "", "", "", "", "")

                        For Each keyValuePair In transLines
                            Dim transLine As transLinesObj = keyValuePair.Value
                            If transLine.hasRoundingErrors_TLTaxManTotAmount Then
                                htmlOutPut.TableRow(transLine.RowNumber, transLine.TLTotNet, transLine.TLCalcTaxAmount, transLine.TLTaxManTotAmount_RoundingError, "", "", "", "", "", "", False)
                            End If
                        Next

                        .TableEnd()
                        .AppendLine("")
                    End If


                    If ImportTransHeader.hasRoundingErrors_TLTotIncluOfTax Then
                        hasRoundingErrors = True

                        .AppendLine("<strong>The Transaction has potential rounding issues</strong> when importing the Inclusive of Tax figure in rows:")
                        .TableStart()
                        .TableHeader("Row", "Inclusive of Tax figure", "Possible Rounding Error", "", "", "", "", "", "", "")

                        For Each keyValuePair In transLines
                            Dim transLine As transLinesObj = keyValuePair.Value
                            If transLine.hasRoundingErrors_TLTotIncluOfTax Then
                                htmlOutPut.TableRow(transLine.RowNumber, transLine.TLTotIncluOfTax, transLine.TLTotIncluOfTax_RoundingError, "", "", "", "", "", "", "", False)
                            End If
                        Next

                        .TableEnd()
                        .AppendLine("")
                    End If

                    ' The header flag is hasRoundingErrors_THPayAmt, but the rows are chosen by
                    ' each line's hasRoundingErrors_TLTHPayAmt flag and show that line's payment
                    ' figure.
                    If ImportTransHeader.hasRoundingErrors_THPayAmt Then
                        hasRoundingErrors = True

                        .AppendLine("<strong>The Transaction has potential rounding issues</strong> when importing the Payment figure on the following rows:")
                        .TableStart()
                        .TableHeader("Row", "Payment figure", "Possible Rounding Error", "", "", "", "", "", "", "")

                        For Each keyValuePair In transLines
                            Dim transLine As transLinesObj = keyValuePair.Value
                            If transLine.hasRoundingErrors_TLTHPayAmt Then
                                htmlOutPut.TableRow(transLine.RowNumber, transLine.TLTHPayAmt, transLine.TLTHPayAmt_RoundingError, "", "", "", "", "", "", "", False)
                            End If
                        Next

                        .TableEnd()
                        .AppendLine("")
                    End If


                    If hasRoundingErrors Then
                        .AppendLine(RoundingString)
                        .AppendLine("")
                    End If

                End If

                ' Help text on where the transaction will post is added, based on the transaction
                ' being an order and having serial/batch items, job entries, a sales side or
                ' stock.
                Dim wherePostedTxt As New wherePostedTxtClass

                wherePostedTxt.GetPostingHelp_Trans(htmlOutPut, ImportTransHeader.IsOrder, ImportTransHeader.HasSerialBatch, ImportTransHeader.HasJobEntries, ImportTransHeader.isSalesSide, ImportTransHeader.TransactionHasStock)
                wherePostedTxt = Nothing

                'add reg closing text
                Dim SummaryBottomTXT As String = registration.profeaturesList.GetBottomRegText()
                If SummaryBottomTXT <> "" Then .AppendLine(SummaryBottomTXT)


                .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use." &
                    "<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window." &
                    "<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>")


                .EndSummary()

                ' A mapped header cell is listed as unsupported when its tag's module code does
                ' not contain "O" for Order/Invoice module transactions, or "I" for others. Header
                ' cells with no cell reference are ignored.
                Dim NotValidTagList As New ArrayList
                Dim headerMapppings As Long = 0
                For Each keyValuePair In transHeaderMappings.headerCells
                    Dim headerCell As zHeaderMappings.headerrTags
                    headerCell = keyValuePair.Value

                    If headerCell.HeaderCellRef <> "" Then

                        Dim TagID As Long = keyValuePair.Key
                        Dim moduleCode As String = templateStructure.tagDefinitions.GetTagByID(TagID).ModuleCode

                        If ImportTransHeader.IsOrderInvoiceModuleTransaction Then
                            If InStr(moduleCode, "O") = 0 Then
                                NotValidTagList.Add(" &nbsp;&nbsp;&nbsp;&nbsp; <small>" & headerCell.HeaderCellRef & " - " & templateStructure.tagDefinitions.GetTagByID(TagID).PostransName & "</small>")
                            End If
                        Else
                            If InStr(moduleCode, "I") = 0 Then
                                NotValidTagList.Add(" &nbsp;&nbsp;&nbsp;&nbsp; <small>" & headerCell.HeaderCellRef & " - " & templateStructure.tagDefinitions.GetTagByID(TagID).PostransName & "</small>")
                            End If
                        End If
                    End If
                Next
                ' Line tags mapped to a column above 0 are checked against the same "O" or "I"
                ' module-code rule, and unsupported ones are listed by column letter.
                For Each keyValuePair In templateStructure.tagDefinitions.tagList

                    Dim TAGDetails As zTag = keyValuePair.Value
                    If TAGDetails.ExcelColumnNo > 0 Then

                        If ImportTransHeader.IsOrderInvoiceModuleTransaction Then
                            If InStr(TAGDetails.ModuleCode, "O") = 0 Then
                                NotValidTagList.Add(" &nbsp;&nbsp;&nbsp;&nbsp; <small>" & TAGDetails.ExcelColumnLetter & " - " & TAGDetails.PostransName & "</small>")
                            End If
                        Else
                            If InStr(TAGDetails.ModuleCode, "I") = 0 Then
                                NotValidTagList.Add(" &nbsp;&nbsp;&nbsp;&nbsp; <small>" & TAGDetails.ExcelColumnLetter & " - " & TAGDetails.PostransName & "</small>")
                            End If
                        End If
                    End If
                Next
                Dim ErrorMSG As String = "Invoices"
                If ImportTransHeader.IsOrderInvoiceModuleTransaction Then ErrorMSG = "Orders"

                If NotValidTagList.Count > 0 Then
                    .AppendLine("</br>The following Column/Tags have been specified but are Not supported for " & ErrorMSG & ":")
                    For Each item As String In NotValidTagList
                        .AppendLine(item)
                    Next
                End If

            End With

            LastErrorPosition2 = "SaveTransaction Stage 14"

            ' The first line's row is selected on the sheet before the window opens. The selection
            ' is skipped when no line was processed.
            If RowCountForSort > 0 Then excelHelper.ActiveSheetSelectCellRef(RowCountForSort, 1)

            windowManager.frmStatusTempHide()
            Dim RoundGrossTo As Double = 0
            ' Rounding to a target gross applies only to invoice layouts. For example, a mapped
            ' target of 100.00 against a gross of 99.97 is a difference of 0.03. When the
            ' difference is larger than grossAmnountForAdjustmentLimit, an error is added. Without
            ' a mapped positive target, the rounded gross itself is used.
            If ImportTransHeader.SalePurchTrans.header.IsInvoiceLayout Then
                If ImportTransHeader.THRoundGrossToIsMapped And ImportTransHeader.THRoundGrossTo > 0 Then

                    RoundGrossTo = ImportTransHeader.THRoundGrossTo

                    If Math.Abs(RoundGrossTo - grossTotal) > grossAmnountForAdjustmentLimit Then
                        Call addToErrorText(ErrorText, "Cannot round transaction more than " & grossAmnountForAdjustmentLimit & "p. The differance between THRoundGrossTo and Transaction total is " & Math.Abs(RoundGrossTo - grossTotal) & ".  Please resolve...")
                    End If
                Else
                    RoundGrossTo = grossTotal
                End If

            End If

            ' The options object carries the error text and the gross to the summary window, and
            ' its gross value is read back after the window returns.
            Dim opts As New zWindowManager.SummaryDisplayOptionsClass
            opts.ErrorText = ErrorText
            opts.grossAmnountForAdjustment = RoundGrossTo

            ' "CANCELALL" ends the run with False. Any other answer goes on to the rounding step,
            ' but only "OK" leads to posting.
            answer = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, False, lineSummary, htmlOutPut.GetText & templateStructure.tagDefinitions.GetDevNotesIfNeedBe, opts)
            If answer = "CANCELALL" Then
                ValidateAndConfirm = False
                Exit Function
            End If
            windowManager.frmStatusTempShowAgain()

            ' The tax adjustment is the gross held in the options object minus the rounded gross,
            ' rounded to 2 decimal places. For example, 100.00 minus 99.97 gives 0.03. When
            ' RoundGrossTo is 0 (not an invoice layout) no adjustment is set.
            If RoundGrossTo > 0 Then 'we need to do tax adjustment
                Dim newTax As Double = acc.curDB.functions.roundDp(opts.grossAmnountForAdjustment - grossTotal, 2)
                ImportTransHeader.taxRoundingAdjustment = newTax
            End If

        Else

            ' With the summary switched off, the transaction is confirmed automatically, and no
            ' window shows ErrorText.
            answer = "OK"

            Dim RoundGrossTo As Double = 0
            If ImportTransHeader.SalePurchTrans.header.IsInvoiceLayout Then
                If ImportTransHeader.THRoundGrossToIsMapped And ImportTransHeader.THRoundGrossTo > 0 Then

                    ' The adjustment is the target minus the gross. In this branch grossTotal is
                    ' still the unrounded net plus tax, so the result is rounded to 2 decimal
                    ' places before it is stored on the header.
                    Dim RoundingAdjustment As Double = acc.curDB.functions.roundDp(ImportTransHeader.THRoundGrossTo - grossTotal, 2)

                    ImportTransHeader.taxRoundingAdjustment = RoundingAdjustment

                    If Math.Abs(RoundingAdjustment) > grossAmnountForAdjustmentLimit Then
                        Call addToErrorText(ErrorText, "Cannot round transaction more than " & grossAmnountForAdjustmentLimit & "p. The differance between THRoundGrossTo and Transaction total is " & Math.Abs(RoundGrossTo - grossTotal) & ".  Please resolve...")
                    End If
                End If
            End If


        End If
    End If
    ' Display results
    If answer = "OK" Then
        ' True is set before posting. A failed post therefore still returns True and is counted in
        ' Count_Error instead.
        ValidateAndConfirm = True

        ' PostTransaction gets the gross worked out above and can set NeedToResetConnection
        ' through its ByRef argument.
        success = PostTransaction(TransactionStaus, NeedToResetConnection, grossTotal)      'but this does the conversion back so net aamounts may be different

        If success Then
            LastErrorPosition2 = "SaveTransaction Posted 1"

            'get here if SAVE!
            TransactionStaus.Count_Add += 1
            Dim refStr As String = ImportTransHeader.TransactionRef
            Dim Alloc As String = ""

            ' A non-empty allocation status from the post is appended to the reference. For
            ' example, reference 1234 with status X gives "POSTED:1234_Alloc:X" in the POSTED
            ' column.
            If TransactionStaus.LastSOPAllocationSataus <> "" Then
                Alloc = "_Alloc:" & TransactionStaus.LastSOPAllocationSataus
            End If
            LastErrorPosition2 = "SaveTransaction Posted 2"

            templateStructure.RowImportPOSTTRANSWriteTransactionRefToPosted("POSTED:" & refStr & Alloc, "")

            If TransactionStaus.LastSOPAllocationSataus <> "" Then

                ' Header tag 1016 receives the type code followed by the allocation status, but
                ' only when there is a status. Header tag 1005 receives the transaction reference
                ' in every successful post.
                transHeaderMappings.WriteToCellValueByTagID(1016, ImportTransHeader.SalePurchTrans.header.transTypeTxtCode & TransactionStaus.LastSOPAllocationSataus, False)
            End If
            transHeaderMappings.WriteToCellValueByTagID(1005, ImportTransHeader.TransactionRef, False)

            LastErrorPosition2 = "SaveTransaction Posted 3"

            ' After a successful post, quotes, sales orders, purchase orders and sales invoices,
            ' credits and SIA types are printed. SP, SIM, SSI and any other type are not printed.
            Select Case ImportTransHeader.SalePurchTrans.header.transType
                Case Sage200postSalePurchTrans.Sage200SalePurchType.SQ
                    Call print(Sage200transPrint.Sage200PrintTransType.SalesQuote, ImportTransHeader.TransactionRef, "Sales Quote " & ImportTransHeader.TransactionRef, NeedToResetConnection, False)

                Case Sage200postSalePurchTrans.Sage200SalePurchType.SO, Sage200postSalePurchTrans.Sage200SalePurchType.SSO

                    Call print(Sage200transPrint.Sage200PrintTransType.SalesOrder, ImportTransHeader.TransactionRef, "Sales Order " & ImportTransHeader.TransactionRef, NeedToResetConnection, False)

                Case Sage200postSalePurchTrans.Sage200SalePurchType.PO, Sage200postSalePurchTrans.Sage200SalePurchType.PSO

                    Call print(Sage200transPrint.Sage200PrintTransType.PurchaseOrder, ImportTransHeader.TransactionRef, "Purchase Order " & ImportTransHeader.TransactionRef, NeedToResetConnection, False)
                Case Sage200postSalePurchTrans.Sage200SalePurchType.SI, Sage200postSalePurchTrans.Sage200SalePurchType.SC, Sage200postSalePurchTrans.Sage200SalePurchType.SIA
                    Call print(Sage200transPrint.Sage200PrintTransType.SalesInvoice, ImportTransHeader.TransactionRef, "Purchase Order " & ImportTransHeader.TransactionRef, NeedToResetConnection, False)
                Case Sage200postSalePurchTrans.Sage200SalePurchType.SP

                Case Sage200postSalePurchTrans.Sage200SalePurchType.SIM

                Case Sage200postSalePurchTrans.Sage200SalePurchType.SSI

            End Select

        Else


            ' A failed post only increases the error count; nothing is written back to the sheet.
            TransactionStaus.Count_Error += 1
        End If

    End If
    ' This final stage marker is set on every path that reaches the end, whether or not a post was
    ' tried.
    LastErrorPosition2 = "SaveTransaction Posted DONE"
End Function

End Class
