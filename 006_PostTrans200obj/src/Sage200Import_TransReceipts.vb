' Imports customer receipts from sheet rows and posts each receipt to the ledger, allocated
' against outstanding customer transactions held by a shared matcher. startByGettingsSettings must
' run first, because it creates or refreshes that matcher and reads the summary switch. For each
' receipt, StartTransaction clears the shared transLines dictionary and the carried references,
' and Import_Line turns each included row into a transLinesObj. validateAndConfirm then matches
' every line, works out its allocation, can show a summary, and hands the receipt to
' PostTransaction. Last_TLRcRef and Last_TLRcRef2 carry the opening row's references across 'X'
' rows into the posted receipt, and ExtractDateIntoSheet writes the matcher's outstanding list
' into the sheet.
Imports System.Runtime.InteropServices.Marshal

Public Class Sage200Import_TransReceipts
    ''' <summary>
    ''' Set from the settings sheet in startByGettingsSettings. When True, validateAndConfirm shows
    ''' the receipt summary window before posting, unless the user has chosen not to see it again
    ''' for the current cell.
    ''' </summary>
    Private SW_displaySummary As Boolean = False '"Display Summary at end of import. Even if no errors found."

    Public Sub New()
        MyBase.New()

    End Sub
    
    ''' <summary>
    ''' Must run before validateAndConfirm and ExtractDateIntoSheet, because both read the shared
    ''' matcher it creates. The first call loads the outstanding transaction list. Later calls keep
    ''' the cached list unless the user asks to reread it. Every branch returns the result of
    ''' reading the match criteria from the sheet, whether or not the list was reloaded.
    ''' </summary>
    Public Function startByGettingsSettings() As Boolean
        SW_displaySummary = CBool(a1SheetSettings.GetSettingA1(14, zA1SheetSettings.a1DataTypes.a1boolean, False))

        If IsNothing(Sage200receiptsMatcher) Then
            Sage200receiptsMatcher = New Sage200Import_TransReciptsMatcher
            startByGettingsSettings = Sage200receiptsMatcher.outStandingTrans.getCriteriaFromSheet
            Sage200receiptsMatcher.GetOutStandingBills("")
        Else
            ' The message shows when the cached list was last read, so the user can judge whether
            ' invoices posted since then are missing from matching.
            Dim msg = "In order to match payments to outstanding invoices, PostTrans reads the debtor list and stores it in memory.  So if you have added new Invoices, and posted them to ledger, since this was last read, you should reread this list." &
            vbNewLine & vbNewLine & "It was last read " & Format(Sage200receiptsMatcher.outStandingTrans.dateLastRead, "Long Time") & vbNewLine & vbNewLine & "Read Debtors List?"
            If MsgBox(msg, MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then
                startByGettingsSettings = Sage200receiptsMatcher.outStandingTrans.getCriteriaFromSheet
                Sage200receiptsMatcher.GetOutStandingBills("")
            Else
                ' Declining still rereads the criteria, so changed matching settings take effect
                ' while the cached list is kept.
                startByGettingsSettings = Sage200receiptsMatcher.outStandingTrans.getCriteriaFromSheet
            End If
        End If
    End Function

    'Extra Transactions variables used for imports
    Public Class transLinesObj
        ''' <summary>
        ''' One imported sheet row. Import_Line fills the sheet fields, and validateAndConfirm adds
        ''' the matched transaction's ID, currency and allocateAmount. PostTransaction reads only
        ''' the transaction ID, allocation and row number.
        ''' </summary>
        Public TLRef As String = ""
        Public TLPayment As Double = 0
        Public SP_INTERNAL_REF As String = ""
        Public TLPaymentDate As Date = Now
        Public TLAcCode As String = ""
        Public TLMatch As String = ""
        Public TLProject As String = ""
        Public SP_DETAILS As String = ""
        ''' <summary>
        ''' Kept as the tax code when no tax code is read from the sheet.
        ''' </summary>
        Public SP_TAX_CODE As String = "9"
        Public SP_TAX_AMOUNT As Double = 0
        Public SP_NOMINAL_CODE As String = ""

        ''' <summary>
        ''' The sheet row this line came from. It is set only while reading the payment column, so
        ''' it stays 0 when that column is not mapped. The not-found and posted write-backs skip
        ''' rows of 0.
        ''' </summary>
        Public RowNumber As Integer = 0

        Public TLCurrencyCode As String = ""
        Public TLExchangeRate As Double = 0

        Public SLPostedCustomerTranID As Long = 0
        Public CurrencyID As Long = 0


        ''' <summary>
        ''' The amount validateAndConfirm decided to allocate to the matched transaction.
        ''' PostTransaction sends it and writes it back to the row.
        ''' </summary>
        Public allocateAmount As Double = 0
    End Class

    ''' <summary>
    ''' Lines of the current receipt, keyed by transLineCount. StartTransaction replaces the
    ''' dictionary, so it holds only the rows read since the last StartTransaction call.
    ''' </summary>
    Public transLines As New Dictionary(Of Long, transLinesObj)

    Private transFunctions As New zTransactionFunctions
    ''' <summary>
    ''' Not reset by StartTransaction, so keys keep rising across receipts. They stay unique because
    ''' each receipt gets a new dictionary.
    ''' </summary>
    Private transLineCount As Long = 0

    '--------------------
    Private Last_TLRcRef As String = ""
    ''' <summary>
    ''' Last_TLRcRef holds the reference of the row that opened the current receipt and is carried
    ''' to 'X' rows. Last_TLRcRef2 holds that row's internal reference. Both become the posted Ref
    ''' and Ref2 and also appear in the summary.
    ''' </summary>
    Private Last_TLRcRef2 As String = ""
    Public Sub StartTransaction()
        'Application Specific
        Last_TLRcRef = ""
        Last_TLRcRef2 = ""
        ' Header values are read once per receipt, before any of its lines.
        templateStructControl.ReadTransHeaderValues()
        transLines = Nothing
        transLines = New Dictionary(Of Long, transLinesObj)
    End Sub

    ''' <summary>
    ''' Does no header work for receipts and always returns True. The reference that heads a receipt
    ''' is tracked per line in Import_Line instead.
    ''' </summary>
    Public Function ImportHeaderValues(TransactionStaus As zSage200TransactionStatus) As Boolean
        Dim res As Boolean = True

        LastErrorPosition2 = "ImportHeaderValues DONE"
        Return res
    End Function


    ''' <summary>
    ''' A row is imported when it has a nonzero payment (tag 5) or any reference (tag 6). For
    ''' example, a row with amount 0 and reference 'X' is still included, so it can be allocated
    ''' from what is left of the receipt total.
    ''' </summary>
    Public Function shouldIncludeLine() As Boolean
        Dim sp_invoice_amount As Double = templateStructure.TagRowImportGet(5, False)
        Dim SP_INTERNAL_REF As String = templateStructure.TagRowImportGet(6, False)
        If sp_invoice_amount <> 0 Or SP_INTERNAL_REF <> "" Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Signals that a new receipt starts on this row. It returns True only for a reference that is
    ''' not empty, is not 'X' in any case, and differs from Last_TLRcRef, which Import_Line sets.
    ''' With previous reference 'R1', the values 'X', '' and 'R1' give False and 'R2' gives True.
    ''' The comparison with the previous reference is case-sensitive.
    ''' </summary>
    Public Function Import_ReadOverideHeaderValuesHaveChanged() As Boolean
        Dim tagText As String
        LastErrorPosition2 = "Import_ReadOverideHeaderValuesHaveChanged  "
        Import_ReadOverideHeaderValuesHaveChanged = False

        tagText = templateStructure.TagRowImportGet(6, False)
        If UCase(tagText) = "X" Or tagText = "" Then
            Import_ReadOverideHeaderValuesHaveChanged = False
        ElseIf tagText = Last_TLRcRef Then
            Import_ReadOverideHeaderValuesHaveChanged = False
        Else
            Import_ReadOverideHeaderValuesHaveChanged = True
        End If
    End Function

    ''' <summary>
    ''' Reads every mapped, automatically imported column of the current row into a new
    ''' transLinesObj, validating currency, date, tax code and project along the way. On the first
    ''' invalid cell it reports and selects that cell, then returns False without storing the line.
    ''' Otherwise Import_LineLogic decides whether the line is added to transLines.
    ''' </summary>
    Public Function Import_Line(ByRef TransactionStaus As zSage200TransactionStatus, ApplEvalToLine As Boolean) As Boolean

        LastErrorPosition2 = "Import_Line stage 10 "
        Dim res As Boolean = False
        Dim thisLine As New transLinesObj
        Dim textFound As Boolean = False
        ' Left untyped so it can hold text, numbers or dates as returned by TagRowImportGet. The
        ' Case branches rely on implicit conversion from it.
        Dim tempvar

        '---------------
        'Import Values
        Dim line As KeyValuePair(Of Long, zTag)
        Dim cnt As Long = 0
        For Each line In templateStructure.tagDefinitions.tagList
            With line.Value
                ' Columns marked for manual processing are skipped entirely and are not counted.
                If Not .ProcessManuallyImport Then

                    '---------------------------

                    If .ExcelColumnNo > 0 Then
                        LastErrorPosition2 = "Import_Line Reading " & .PostransName
                        tempvar = templateStructure.TagRowImportGet(line.Value, False, False, True, False, True)

                        Dim logMsg As String = ""
                        Dim isValid As Boolean = True
                        Dim customLogic As Boolean = False

                        Select Case .TagID
                            Case -10
                            'do nothing

                            Case 5
                                ' This case also sets the default details text and the row number.
                                ' The details text is replaced if the details column (tag 9) comes
                                ' later in the tag list.
                                thisLine.TLPayment = tempvar
                                thisLine.SP_DETAILS = "Sales Recipt"

                                thisLine.RowNumber = templateStructure.RowCurrent
                                '---------------------

                            Case 6
                                If UCase(tempvar) <> "X" And tempvar <> "" Then
                                    Last_TLRcRef = tempvar
                                    ' textFound marks that this row opened a new receipt, which
                                    ' lets tag 7 replace Last_TLRcRef2 below.
                                    textFound = True
                                ElseIf UCase(tempvar) = "X" Then
                                    If Last_TLRcRef = "" Then
                                        isValid = False
                                        logMsg = "First Line cannot have ref 'X' "
                                    End If
                                End If
                                ' An "X" row inherits the reference of the last non-X row, which
                                ' groups it into the same receipt. Because of this carry-over, the
                                ' first row of a run cannot be "X". An empty cell keeps the receipt's
                                ' reference but gives the line none, so a payment on it still needs a Ref or "X".
                                thisLine.TLRef = If(tempvar = "", "", Last_TLRcRef)
                            Case 7
                                thisLine.SP_INTERNAL_REF = tempvar
                                ' Only a row that opened a receipt updates Ref2, and only if tag 6
                                ' was read before tag 7 in this loop. 'X' rows keep the opening
                                ' row's value.
                                If textFound Then Last_TLRcRef2 = tempvar

                            Case 9
                                ' In evaluation mode the sheet text is ignored and a fixed details
                                ' text is posted instead.
                                If ApplEvalToLine Then
                                    thisLine.SP_DETAILS = "PostTrans on Evaluation"
                                Else
                                    If IsNothing(tempvar) Then
                                        thisLine.SP_DETAILS = "Sales Recipt"
                                    Else
                                        thisLine.SP_DETAILS = tempvar
                                    End If
                                End If
                            Case 12
                                thisLine.TLAcCode = tempvar

                            Case 13
                                thisLine.TLMatch = tempvar
                            Case 15
                                If Not IsNothing(tempvar) Then
                                    ' logMsg is passed to the validator so its text can be shown
                                    ' by the error block below.
                                    If acc.curDB.currency.validate(tempvar, logMsg) Then
                                        thisLine.TLCurrencyCode = tempvar
                                    Else
                                        isValid = False
                                    End If
                                End If
                            Case 18
                                If Not IsNothing(tempvar) Then
                                    If transFunctions.ValidateDate("Transaction Date", tempvar) Then
                                        thisLine.TLPaymentDate = tempvar
                                    Else
                                        isValid = False
                                        logMsg = "Invalid Date '" & tempvar & "'"
                                    End If
                                End If

                            Case 22
                                If Not IsNothing(tempvar) Then
                                    ' The tax code is checked as an integer but stored as text.
                                    If acc.curDB.vat.validate(CInt(tempvar), logMsg) Then
                                        thisLine.SP_TAX_CODE = tempvar
                                    Else
                                        isValid = False
                                    End If
                                End If
                            Case 24
                                If Not IsNothing(tempvar) Then
                                    ' An empty project cell is accepted and leaves TLProject
                                    ' empty. A non-empty one must pass project validation.
                                    If tempvar <> "" Then
                                        If acc.curDB.jobCosting.project.validate(tempvar, logMsg, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobSalesOnly) Then
                                            thisLine.TLProject = tempvar
                                        Else
                                            isValid = False
                                        End If
                                    End If
                                End If

                        End Select

                        If Not isValid Then
                            ' The error cell is built from the column letter and the current row,
                            ' for example 'C' and 12 give 'C12'. The cell is then selected so the
                            ' user lands on it.
                            Dim cellRefError = excelHelper.FuncGetColumnLetterFromNumber(.ExcelColumnNo) & templateStructure.RowCurrent
                            MsgBox(logMsg & " In cell " & cellRefError, MsgBoxStyle.Critical, ApplicationName)
                            excelHelper.ActiveSheetSelectCellRange(cellRefError)

                            ' res is still False here, so the row is rejected and nothing is added
                            ' to transLines.
                            Return res
                        End If
                        '-----------------------
                    End If
                    cnt += 1 ' counts as we have counted all columns EXCEPT RECON and those marked NOT to be imported
                End If

            End With
        Next
        '---------------


        'Generate additional Values
        'SAGE Specific

        If Not Import_LineLogic(thisLine, TransactionStaus) Then
            res = False
        Else

            ' The counter is incremented before Add, so each key is new.
            transLineCount += 1
            transLines.Add(transLineCount, thisLine)
            res = True
            LastErrorPosition2 = "Import_Line DONE"
        End If

        Return res
    End Function

    ''' <summary>
    ''' Rejects a positive payment whose reference is empty, moving to the reference cell and naming
    ''' it in the message. A zero or negative payment with no reference passes, as does any row with
    ''' a reference or 'X'.
    ''' </summary>
    Public Function Import_LineLogic(transLine As transLinesObj, ByRef TransactionStaus As zSage200TransactionStatus)
        If transLine.TLPayment > 0 And transLine.TLRef = "" Then
            templateStructure.RowCurrent_MoveToCellbyTagID(6)
            MsgBox("NO referance for payment. Should be a Ref or 'X' to allocate previos ref.  In cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(6) & templateStructure.RowCurrent, MsgBoxStyle.Critical, ApplicationName)
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Runs once per receipt after its lines are read. It matches each line to an outstanding
    ''' transaction, works out how much to allocate to each, and checks that the receipt uses one
    ''' account and a consistent currency. It can then show the summary before posting through
    ''' PostTransaction. It returns False when a check stops the receipt or the summary is not
    ''' confirmed. It returns True when there are no lines, when a line cannot be matched, or once
    ''' posting has been attempted.
    ''' </summary>
    Public Function validateAndConfirm(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean, EvaluationMsg As String) As Boolean
        Dim Result1 As String = ""
        Dim TranslinesPosted As Boolean = False
        LastErrorPosition2 = "SaveTransaction stage 1"
        validateAndConfirm = False
        Dim errorString As String = ""


        Dim findInvoiceAtMatch As Sage200Import_TransReciptsMatcher.outStandingTransClass.outStandingTransLine = Nothing

        Dim transactionDateTime As Date = Now
        Dim AcCode_FOR_TYPE_CheckingAndHeader As String = ""
        Dim currencySymbol As String = ""

        Dim RowNumber As Long = 0
        ' Exact tolerance forbids partial allocation. It is checked for each positive payment and
        ' for any money left over after all lines.
        Dim SW_MatchCodeMustToleranceMustBeExact As Boolean = (Sage200receiptsMatcher.outStandingTrans.matchTolerance = Sage200Import_TransReciptsMatcher.outStandingTransClass.matchToleranceEnum.Exact)

        If transLines.Count = 0 Then 'Application Specific
            validateAndConfirm = True
        Else
            'AND CHECK coherence VALUES 

            'This would be the best place to add more validation.


            LastErrorPosition2 = "SaveTransaction stage 2"


            '--------------------

            Dim summaryCrDb As New ImportTransSummaryCrDb("Nominal code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)

            Dim TotalPaid_inForeignCurrency As Double = 0
            Dim TotalAmountLeft As Double = 0

            ' The total of all payments in the receipt is the pool that zero-payment lines draw
            ' from. RowNumber ends as the last line's row and is used in the later
            ' partial-allocation messages.
            For Each thisLine In transLines
                TotalAmountLeft += thisLine.Value.TLPayment
                RowNumber = thisLine.Value.RowNumber
            Next
            TotalPaid_inForeignCurrency = TotalAmountLeft

            '-------------------------------------------

            For Each thisLine In transLines

                'GET ITEM IN AND MATCH
                findInvoiceAtMatch = Sage200receiptsMatcher.outStandingTrans.findTrans(thisLine.Value.TLMatch, thisLine.Value.TLAcCode, thisLine.Value.TLPayment)

                ' A line with no match value ends the whole receipt here, returning False with no
                ' message.
                If thisLine.Value.TLMatch = "" Then
                    Exit Function
                Else
                    If Not IsNothing(findInvoiceAtMatch) Then
                        'ACCOUNTS AND CURRENCY MUST MATCH
                        If AcCode_FOR_TYPE_CheckingAndHeader = "" Then
                            ' The first matched line fixes the account and currency symbol for the
                            ' receipt. Every later match must be on the same account.
                            AcCode_FOR_TYPE_CheckingAndHeader = findInvoiceAtMatch.AcCode 'SET CORRECT ACCOUNT CODE
                            currencySymbol = findInvoiceAtMatch.CurrencyCode
                        Else
                            If AcCode_FOR_TYPE_CheckingAndHeader <> findInvoiceAtMatch.AcCode Then
                                MsgBox("Account code has changed in same allocation from '" & AcCode_FOR_TYPE_CheckingAndHeader & "' to '" & findInvoiceAtMatch.AcCode & "' row " & thisLine.Value.RowNumber, MsgBoxStyle.Critical, ApplicationName)
                                Exit Function
                            End If
                        End If


                        ' A currency given in the sheet must equal the matched transaction's
                        ' currency. An empty one takes the matched currency.
                        If thisLine.Value.TLCurrencyCode <> "" Then
                            If thisLine.Value.TLCurrencyCode <> findInvoiceAtMatch.CurrencyCode Then
                                MsgBox("Currency does not match found transaction.  In sheet '" & thisLine.Value.TLCurrencyCode & "' found '" & findInvoiceAtMatch.CurrencyCode & "' row " & thisLine.Value.RowNumber, MsgBoxStyle.Critical, ApplicationName)
                                Exit Function
                            End If
                        End If
                        thisLine.Value.TLCurrencyCode = findInvoiceAtMatch.CurrencyCode
                        thisLine.Value.SLPostedCustomerTranID = findInvoiceAtMatch.SLPostedCustomerTranID
                        thisLine.Value.CurrencyID = findInvoiceAtMatch.CurrencyID


                        'DATE NOT CHANGING
                        transactionDateTime = thisLine.Value.TLPaymentDate 'Set Posting Date




                        Dim allocateAmount As Double = 0
                        Dim partialSetting As Boolean = False
                        ' A positive payment pays its own invoice up to the outstanding amount,
                        ' while a zero or negative payment draws on what is left of the receipt
                        ' total. Example: row A pays 150 against 100 outstanding, allocating 100
                        ' and leaving 50. Row B pays 0 against 80 outstanding, so it allocates the
                        ' remaining 50 as partial and leaves 0.
                        If thisLine.Value.TLPayment > 0 Then 'Paying Something: We match differently depending on tolerance
                            If thisLine.Value.TLPayment >= findInvoiceAtMatch.OutStandingAmountInCurrency Then 'Equal or OVERPAY
                                allocateAmount = findInvoiceAtMatch.OutStandingAmountInCurrency
                            Else ' Partial
                                allocateAmount = thisLine.Value.TLPayment
                                partialSetting = True
                                If SW_MatchCodeMustToleranceMustBeExact Then
                                    MsgBox("Allocation cannot be Partial, row " & thisLine.Value.RowNumber, MsgBoxStyle.Critical, ApplicationName)
                                    Exit Function
                                End If

                            End If
                        Else
                            ' Partial allocations in this branch are not stopped by the
                            ' exact-tolerance setting.
                            If TotalAmountLeft >= findInvoiceAtMatch.OutStandingAmountInCurrency Then 'Equal or OVERPAY
                                allocateAmount = findInvoiceAtMatch.OutStandingAmountInCurrency
                            Else ' Partial
                                allocateAmount = TotalAmountLeft
                                partialSetting = True
                            End If

                        End If
                        'Must Allow partial creditnotes to be allocated 



                        TotalAmountLeft -= allocateAmount
                        ' Stored on the line because PostTransaction builds its allocation list
                        ' from these amounts.
                        thisLine.Value.allocateAmount = allocateAmount

                        '-fullCheck
                        Dim validationError As String = ""

                        ' The summary object compares the allocation with the outstanding amount
                        ' and reports any problem through validationError. The partial flag marks
                        ' lines that pay less than the amount outstanding.
                        If partialSetting Then
                            summaryCrDb.AddItemForRecipts(thisLine.Value.TLMatch, findInvoiceAtMatch.OutStandingAmountInCurrency, allocateAmount, True, validationError)
                        Else
                            summaryCrDb.AddItemForRecipts(thisLine.Value.TLMatch, findInvoiceAtMatch.OutStandingAmountInCurrency, allocateAmount, False, validationError)
                        End If
                        If validationError <> "" Then
                            MsgBox(validationError & " in row " & thisLine.Value.RowNumber, MsgBoxStyle.Critical, ApplicationName)

                            ' The error text is written to the row's posted column so it stays
                            ' visible in the sheet.
                            excelHelper.ActiveSheetSetCellTextRef(thisLine.Value.RowNumber, templateStructure.MainColumnPOSTEDNo, validationError)

                            Exit Function
                        End If

                    Else
                        ' Falls back to the current row when the line has no row number, so the
                        ' match-column cell can still be selected.
                        Dim cellRefError = excelHelper.FuncGetColumnLetterFromNumber(templateStructure.tagDefinitions.GetTagByID(13).ExcelColumnNo) & If(thisLine.Value.RowNumber > 0, thisLine.Value.RowNumber, templateStructure.RowCurrent)
                        excelHelper.ActiveSheetSelectCellRange(cellRefError)
                        'only go back to correct invoice if value > 0
                        If thisLine.Value.RowNumber > 0 Then excelHelper.ActiveSheetSetCellTextRef(thisLine.Value.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:Cannot match: '" & thisLine.Value.TLMatch & "' is it outstanding?")


                        TransactionStaus.Count_Error += 1

                        ' Returns True without posting. The unmatched receipt is only counted as
                        ' an error and its row is marked, and later lines are not examined.
                        Return True

                    End If

                End If
            Next

            '-------------------

            If TotalAmountLeft > 0 And SW_MatchCodeMustToleranceMustBeExact Then
                MsgBox("Allocation cannot be Partial, row " & RowNumber, MsgBoxStyle.Critical, ApplicationName)
                Exit Function
            End If

            'IF SHOULD DISPLAY 
            If SW_displaySummary And (Not windowManager.frmSummaryDisplayIsDonShowAgain(templateStructControl.GetCurrentAlCell)) Then
                Dim htmlSumamry As New HTMLSummary

                With htmlSumamry
                    LastErrorPosition2 = "SaveTransaction stage 60"

                    .StartSummary()
                    .AppendLine("<b>Receipt</b> posting into:<b>" & acc.sysSettings.CompCode & " - " & acc.sysSettings.CompanyName & "</b>  <small>(Changed in [Setup] window)</small>")

                    If errorString <> "" Then .AppendLine("<strong>" & errorString & "</strong>")
                    .AppendLine("")
                    .AppendLineWithTitle("Matched by:", Sage200receiptsMatcher.outStandingTrans.matchByValueStr)
                    .AppendLineWithTitle("Bank List:", Sage200receiptsMatcher.outStandingTrans.bankAccountCode_List)
                    .AppendLineWithTitle("Match Tolerance:'", Sage200receiptsMatcher.outStandingTrans.matchByToleranceStr & "'")
                    .AppendLineWithTitle("Date:", Format(transactionDateTime, "dd MMM yyyy") & " - " & acc.curDB.periods.getPeriodFromDateTxtDesc(transactionDateTime, SageLine200.sage200CompaniesClass.SYSModuleIDtype.SOR, "dd MMM yyyy", False, False))
                    .AppendLine("")
                    .AppendLineWithTitle("Account: ", AcCode_FOR_TYPE_CheckingAndHeader & " " & acc.curDB.customer.GetName(AcCode_FOR_TYPE_CheckingAndHeader))
                    ' The amount shown is the whole receipt total with the matched currency code,
                    ' not the allocated sum.
                    .AppendLineWithTitle("Pay Amount:", currencySymbol & " " & TotalPaid_inForeignCurrency)
                    .AppendLineWithTitle("Referance:", Last_TLRcRef)
                    If Last_TLRcRef2 <> "" Then .AppendLineWithTitle("Referance2:", Last_TLRcRef2)
                    .AppendLine("")

                    summaryCrDb.GetSummaryTxtForRecipts(htmlSumamry, "Allocation " & Sage200receiptsMatcher.outStandingTrans.matchByValueStr, "Outstanding", "Allocate")

                    ' Any remainder is shown as not allocated. With non-exact tolerance the
                    ' receipt still continues.
                    If TotalAmountLeft > 0 Then
                        .AppendLine("<strong>NOT ALLOCATED " & Format(TotalAmountLeft, acc.curDB.sysSettings.DP_PriceMask) & "</strong>")
                        If SW_MatchCodeMustToleranceMustBeExact Then
                            MsgBox("Allocation cannot be Partial, row " & RowNumber, MsgBoxStyle.Critical, ApplicationName)
                            Exit Function
                        End If
                    End If

                    .AppendLine("")

                    If registration.ApplyEvalRestrictions Then .AppendLine("<strong>" & EvaluationMsg & "</strong>")

                    Dim WPTxt = New wherePostedTxtClass
                    WPTxt.GetPostingHelp_Reciept(htmlSumamry)
                    WPTxt = Nothing

                    Dim ftrTEXT As String = registration.profeaturesList.GetBottomRegText

                    If ftrTEXT <> "" Then .AppendLine(ftrTEXT)

                    .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>")

                    .EndSummary()
                End With
                LastErrorPosition2 = "SaveTransaction stage 80"
                Call windowManager.frmStatusTempHide()
                Dim overiteTxtd = New zWindowManager.SummaryDisplayOptionsClass
                overiteTxtd.ErrorText = errorString
                ' The user's choice comes back as text. 'CANCELALL' returns False at once, only
                ' 'OK' leads to posting, and any other value ends without posting.
                Result1 = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, False, "Post Receipt Summary",
                   htmlSumamry.GetText & templateStructure.tagDefinitions.GetDevNotesIfNeedBe,
                   overiteTxtd)
                If Result1 = "CANCELALL" Then
                    validateAndConfirm = False
                    Exit Function '_____________END
                End If
                Call windowManager.frmStatusTempShowAgain()
            Else
                'Usually have to DISPLAYout Error Summary
                If errorString <> "" Then
                    MsgBox(errorString, MsgBoxStyle.Critical, "VALIDATION")
                    Exit Function '_____________END
                End If
                Result1 = "OK"
            End If


            '-----------------------------------------------------

            LastErrorPosition2 = "SaveTransaction stage 90"
            'CHECK IF Display submary window ans send to Display submary window
            If Result1 = "OK" Then
                ' Set before posting, so the function returns True even if posting fails. The
                ' failure is recorded in the status count and in the cell instead.
                validateAndConfirm = True
                Dim TransactionRef As String = ""


                TranslinesPosted = PostTransaction(TransactionStaus, NeedToResetConnection, findInvoiceAtMatch, transactionDateTime, AcCode_FOR_TYPE_CheckingAndHeader, TransactionRef)

                LastErrorPosition2 = "SaveTransaction stage 100"

                If TranslinesPosted Then
                    TransactionStaus.Count_Add += 1
                    ' TransactionRef holds the receipt number on success or the error text on
                    ' failure, and it is written out through the shared transaction helper.
                    transFunctions.WriteRefToCellIfNeedBe("POSTED:" & TransactionRef)
                Else
                    TransactionStaus.Count_Error += 1
                    transFunctions.WriteRefToCellIfNeedBe("ERROR " & TransactionRef)
                End If


            End If
            LastErrorPosition2 = "SaveTransaction DONE"

        End If


    End Function

    ''' <summary>
    ''' Sends the whole receipt as one payment, with every line adding its matched transaction ID
    ''' and allocation amount to two parallel comma-separated lists. If posting fails it returns
    ''' False with the poster's error text in TransactionRef. On success TransactionRef names the
    ''' receipt number and result, and each row with a row number is marked posted with its own
    ''' allocation.
    ''' </summary>
    Public Function PostTransaction(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean, rec As Sage200Import_TransReciptsMatcher.outStandingTransClass.outStandingTransLine, THTransDate As Date, AccCode As String, ByRef TransactionRef As String) As Boolean
        LastErrorPosition2 = "PostTransaction stage 10"


        PostTransaction = True

        Dim postData As New Sage200postSalePayment

        'Application Specific
        Dim postReceiptTo_Account_Code As String = AccCode
        Dim allocateTo_SLPostedCustomerTranID_List As String = ""
        Dim amountToAllocate_List As String = ""

        Dim LastLineKey As KeyValuePair(Of Long, transLinesObj)
        ' The lists are built in dictionary order with a trailing comma. For example, IDs 101 and
        ' 102 with amounts 100 and 50 give '101,102,' and '100,50,', and the two lists must keep
        ' the same order.
        For Each LastLineKey In transLines
            allocateTo_SLPostedCustomerTranID_List &= LastLineKey.Value.SLPostedCustomerTranID & ","
            amountToAllocate_List &= LastLineKey.Value.allocateAmount & ","
        Next

        With postData
            .allocateTo_SLPostedCustomerTranID_List = allocateTo_SLPostedCustomerTranID_List
            .amountToAllocate_List = amountToAllocate_List
            .forceNominalPosting = False


            ' Bank accounts and fallback nominal codes come from the matcher's criteria read from
            ' the sheet, not from the rows.
            .bankAccountCode_List = Sage200receiptsMatcher.outStandingTrans.bankAccountCode_List
            .NomainlCodeIfNoCashBook_List = Sage200receiptsMatcher.outStandingTrans.NomainlCodeIfNoCashBook_List

            .custAccountCode = postReceiptTo_Account_Code
            ' Ref and Ref2 are those of the row that opened the receipt.
            .Ref = Last_TLRcRef
            .Ref2 = Last_TLRcRef2

            .recieptDate = THTransDate

            'Post Trans
            Dim recieptResult As Double = 0
            If Not .PostPaymentransaction(recieptResult, False) Then
                TransactionRef = .ErrorTxt
                PostTransaction = False
            Else
                TransactionRef = "RcURN:" & .Receipt_URN & " = " & recieptResult

                Dim LastLineKey1Vb As KeyValuePair(Of Long, transLinesObj)
                For Each LastLineKey1Vb In transLines
                    With LastLineKey1Vb.Value
                        If .RowNumber > 0 Then excelHelper.ActiveSheetSetCellTextRef(.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED RcURN:" & postData.Receipt_URN & " = " & LastLineKey1Vb.Value.allocateAmount)
                    End With
                Next
            End If

        End With
        postData = Nothing

        '-------------------------------------------------------------

        LastErrorPosition2 = "PostTransaction DONE"
    End Function


    Public Sub AssignJobCosting(oProject As Object, objItem As Object, Project As String, LineCount As Long)
        On Error Resume Next

    End Sub


    ''' <summary>
    ''' Writes the matcher's outstanding transactions into the sheet, one per row from the data
    ''' start row, after clearing the existing rows. Screen updating is off while writing. Every 50
    ''' rows the status text is refreshed and a stop request ends the loop early, after which
    ''' updating is switched back on.
    ''' </summary>
    Public Sub ExtractDateIntoSheet()

        windowManager.frmStatusUpdate("Writing data to sheet", "")

        Sage200receiptsMatcher.outStandingTrans.GetAllDataToString()

        excelHelper.ExcelSpeedScreenUpdating(0)
        templateStructure.RowClearAllBeforeExtract(False, -1)
        Dim currentRowNumber As Long = templateStructure.PostTrans_DataStartRow
        Dim cnt As Long = 0
        For Each outstandingInvobj In Sage200receiptsMatcher.outStandingTrans.lineList
            With outstandingInvobj.Value
                'Write Data
                templateStructure.RowCurrent = currentRowNumber

                ' Each field goes to the column of its tag ID. Tags 13 and 12 are the ones
                ' Import_Line reads back as the match value and the account code.
                templateStructure.RowExtractTagSet(13, .URN, False)
                templateStructure.RowExtractTagSet(12, .AcCodeAndNAme, False)
                templateStructure.RowExtractTagSet(28, .OutStandingAmountInCurrency, False)
                templateStructure.RowExtractTagSet(30, .DueDateDate, False)
                templateStructure.RowExtractTagSet(29, .TransDate, False)
                templateStructure.RowExtractTagSet(15, .CurrencyCode, False)
                templateStructure.RowExtractTagSet(32, .ref, False)
                templateStructure.RowExtractTagSet(31, .ref2, False)

                templateStructure.RowExtractTagSet(27, .EntryType, False)


                currentRowNumber += 1
            End With
            cnt += 1
            ' Counting in blocks of 50 keeps status updates and stop checks infrequent during long
            ' lists.
            If cnt = 50 Then
                cnt = 0
                windowManager.frmStatusUpdate("Writing data to sheet row " & currentRowNumber, "")
                If windowManager.frmStatusIsStop Then
                    Exit For
                End If
            End If
        Next
        excelHelper.ExcelSpeedScreenUpdating(-1)
    End Sub
End Class
