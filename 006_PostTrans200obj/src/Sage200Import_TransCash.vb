' Reads bank payment and bank receipt rows from the active worksheet and posts each transaction to
' the Sage 200 cash book as one journal instrument. The caller resets state with StartTransaction
' and fills the shared transHeader from mapped header cells through ImportHeaderValues.
' ImportOverideHeaderonLines lets a row override header fields and switch company, and Import_Line
' turns each row into a transLinesObj, validates its nominal analysis and fills blanks through
' Import_LineLogic. validateAndConfirm then totals transLines, checks the total against any cheque
' total, optionally shows an HTML summary and picks one of four PostTransaction_ methods by
' journal type and tax content. Each posting method builds a Sage instrument, calls Update and
' writes the posting URN beside the source rows, while the global LastErrorPosition2 records the
' last stage reached for failure messages.
Imports Sage.Accounting.Accruals
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.Common
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Lookups
Imports Sage.Accounting.NominalLedger


Public Class Sage200Import_TransCash

    ''' <summary>
    ''' Helper whose ValidateDate check is applied to the header date and to any per-row date
    ''' override.
    ''' </summary>
    Private transFunctions As New zTransactionFunctions

    ''' <summary>
    ''' Stored from the constructor; the journal type that decides which instrument is posted is the
    ''' one read into transHeader.THJournalType, not this field.
    ''' </summary>
    Private importType As zSage200importType
    ''' <summary>
    ''' Header of the transaction currently being built, shared by every import, validation and
    ''' posting method and replaced by StartTransaction, so it is Nothing until that method has run
    ''' once.
    ''' </summary>
    Private transHeader As transHeaderObj
    ''' <summary>
    ''' Lines of the current transaction keyed by transLineCount; cleared by StartTransaction and
    ''' read in dictionary order by validateAndConfirm and the posting methods.
    ''' </summary>
    Private transLines As New Dictionary(Of Long, transLinesObj)
    ''' <summary>
    ''' Running key for transLines; StartTransaction does not reset it, so keys keep rising across
    ''' transactions, e.g. a second transaction's first line may get key 4, which does not clash
    ''' because the dictionary itself is cleared.
    ''' </summary>
    Private transLineCount As Long = 0

    ''' <summary>
    ''' Sets importType only; header and lines are created later by StartTransaction.
    ''' </summary>
    Sub New(ByVal _importType As zSage200importType)
        importType = _importType
    End Sub

    ''' <summary>
    ''' Posting kinds for this importer; notSet is the default in transHeaderObj and
    ''' validateAndConfirm refuses to post while the header still holds it.
    ''' </summary>
    Public Enum zSage200importType
        bankPayment = 0
        bankReceipt = 1
        notSet = 2
    End Enum

    ''' <summary>
    ''' Decides whether validateAndConfirm builds and shows the HTML confirmation summary; loaded by
    ''' startByGettingsSettings and forced off when the summary window reports it should not be
    ''' shown again.
    ''' </summary>
    Private SW_displaySummary As Boolean = False
    ''' <summary>
    ''' Begins a new transaction and must run before ImportHeaderValues or Import_Line, because both
    ''' write into transHeader and transLines.
    ''' </summary>
    Public Sub StartTransaction()

        ' Both branches end with a fresh transHeaderObj, so every header field, including
        ' totalAmount and HasTaxContent, starts from its declared default for each transaction.
        If IsNothing(transHeader) Then
            transHeader = New transHeaderObj
        Else
            transHeader = Nothing
            transHeader = New transHeaderObj
        End If
        ' Header values are read from the template after the new header exists and before any
        ' lines are collected for it.
        templateStructControl.ReadTransHeaderValues()
        ' Drops lines from the previous transaction so totals and postings include only rows
        ' imported since this call.
        transLines.Clear()

    End Sub


    ''' <summary>
    ''' Loads per-run switches from sheet settings; it should run before validateAndConfirm, which
    ''' reads SW_displaySummary, otherwise the summary stays off from its field default.
    ''' </summary>
    Public Sub startByGettingsSettings()

        ' Setting 14 is read as a boolean with False as the default argument.
        SW_displaySummary = CBool(a1SheetSettings.GetSettingA1(14, zA1SheetSettings.a1DataTypes.a1boolean, False))

        ' The combination switch on the shared general ledger object is changed only when the
        ' registration check passes; otherwise it keeps whatever value it already had.
        If registration.isProVersion("Create valid Nom/Cost Centre/Department comb.", False) Then
            Dim VAL As Boolean = False
            VAL = CBool(a1SheetSettings.GetSettingA1(60, zA1SheetSettings.a1DataTypes.a1boolean, False))
            acc.curDB.gl.SW_autoCreateNomCCdepCombinations = VAL
        End If
    End Sub


    ''' <summary>
    ''' Maps header cells onto transHeader and returns False if any header value is rejected. Bank
    ''' account and journal type errors return at once; date, currency and tax code errors set the
    ''' result to False but let the remaining fields be read, so several messages can appear for one
    ''' header. Relies on StartTransaction having created transHeader.
    ''' </summary>
    Function ImportHeaderValues(ByVal TransactionStaus As zSage200TransactionStatus) As Boolean

        Dim DataErrorText As String = ""
        Dim tempCode As String = ""
        ImportHeaderValues = True

        ' LastErrorPosition2 names the stage being attempted so failure messages can report where
        ' processing stood.
        LastErrorPosition2 = "ImportHeaderValues THDate"
        ' Tag 16 supplies the transaction date.
        transHeader.transDate = CDate(transHeaderMappings.GetHeaderCellValueByTagID(16))
        ' A Date left at its default has year 1, so an empty date skips ValidateDate, e.g.
        ' 01/01/0001 gives Year 1 and is not checked here; validateAndConfirm later rejects that
        ' default date.
        If Year(transHeader.transDate) > 2 Then
            ' LastCellRef holds the reference of the header cell just read, used to select that
            ' cell on failure; validation runs only when a reference exists.
            If transHeaderMappings.LastCellRef <> "" And Not IsNothing(transHeader.transDate) Then
                Dim SW_OK2 As Boolean = transFunctions.ValidateDate("Transaction Date", transHeader.transDate)
                If SW_OK2 = False Then
                    ImportHeaderValues = False
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                End If
            End If
        End If


        LastErrorPosition2 = "ImportHeaderValues THNarative"
        ' Tag 37 narrative; when blank, posting falls back to the first line's details captured in
        ' Import_Line.
        transHeader.THNarative = CStr(transHeaderMappings.GetHeaderCellValueByTagID(37))

        LastErrorPosition2 = "ImportHeaderValues THBankAcc"
        ' Bank account code from tag 29 must exist in the bank lookup; its currency then becomes
        ' the transaction currency unless tag 30 supplies one below.
        tempCode = CStr(transHeaderMappings.GetHeaderCellValueByTagID(29))  'BankACC Code
        If tempCode <> "" Then
            transHeader.THBankAcc = tempCode
            If acc.curDB.gl.lookup.bankAccount.validate(transHeader.THBankAcc, DataErrorText, False) = False Then
                MsgBox("Invalid Bank Account code in Bank Account '" & transHeader.THBankAcc & "'", vbCritical, ApplicationName)
                ImportHeaderValues = False
                Exit Function
            End If
            ' THCurrency and THCurrencyCode both get the bank's currency code; the posting methods
            ' look up the cheque currency by THCurrencyCode.
            transHeader.THCurrency = acc.curDB.gl.lookup.bankAccount.getBankCurrencyCodeByBankID(transHeader.THBankAcc)
            transHeader.THCurrencyCode = transHeader.THCurrency
        End If

        LastErrorPosition2 = "ImportHeaderValues THCurrency"
        ' Runs after the bank account step, so a non-empty currency cell overrides the bank's
        ' currency, e.g. a bank account in one currency with tag 30 set to another code posts in
        ' the tag 30 code.
        tempCode = CStr(transHeaderMappings.GetHeaderCellValueByTagID(30))  'ISO Code
        If tempCode <> "" Then
            transHeader.THCurrency = tempCode
            transHeader.THCurrencyCode = transHeader.THCurrency
            ' Only THCurrencyCode goes through ExtractCodeIfNeedBe with a comma separator;
            ' THCurrency keeps the cell text and is what gets validated here and shown in the
            ' summary.
            Tools.Text.ExtractCodeIfNeedBe(transHeader.THCurrencyCode, ",")
            If acc.curDB.currency.validate(transHeader.THCurrency, DataErrorText) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                ImportHeaderValues = False
                MsgBox("Invalid Default Tax Code in THCurrency", vbCritical, ApplicationName)
            End If
        End If

        LastErrorPosition2 = "ImportHeaderValues THTaxCode"
        ' Tag 34 is the default tax code applied to lines that have none of their own.
        transHeader.THTaxCode = CStr(transHeaderMappings.GetHeaderCellValueByTagID(34))
        ' "N" in any case means no default tax code; anything else non-empty must convert with
        ' CLng and pass VAT validation.
        If UCase(transHeader.THTaxCode) = "N" Then
            transHeader.THTaxCode = ""
        ElseIf transHeader.THTaxCode <> "" Then
            transHeader.THTaxCodeNo = CLng(transHeader.THTaxCode)
            If acc.curDB.vat.validate(CStr(transHeader.THTaxCodeNo), DataErrorText) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                ImportHeaderValues = False
                MsgBox("Invalid Default Tax Code in THTaxCode", vbCritical, ApplicationName)
            Else
                ' THTaxRate keeps the rate as returned by GetVATRate; Import_LineLogic divides it
                ' by 100 when copying it to a line, e.g. 20 becomes 0.2. A non-zero rate marks the
                ' transaction as taxable, which routes posting to a tax instrument.
                transHeader.THTaxRate = acc.curDB.vat.GetVATRate(CStr(transHeader.THTaxCodeNo), False)
                If transHeader.THTaxRate <> 0 Then
                    transHeader.HasTaxContent = True
                End If
            End If
        End If

        LastErrorPosition2 = "ImportHeaderValues THJournalType"
        ' Tag 17 journal type; an empty cell leaves THJournalType at notSet unless a row overrides
        ' it.
        tempCode = CStr(transHeaderMappings.GetHeaderCellValueByTagID(17))
        If tempCode <> "" Then
            ' Upper-casing here accepts "bp" or "Br"; the per-row override compares without
            ' upper-casing. PostingTypeToUsage mirrors the chosen type as "BP" or "BR".
            Select Case UCase(tempCode)
                Case "BP"
                    transHeader.THJournalType = zSage200importType.bankPayment
                    PostingTypeToUsage = "BP"
                Case "BR"
                    transHeader.THJournalType = zSage200importType.bankReceipt
                    PostingTypeToUsage = "BR"
                Case Else
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    ImportHeaderValues = False
                    MsgBox("Invalid Journal Type", vbCritical, ApplicationName)
                    Exit Function
            End Select

        End If

        LastErrorPosition2 = "ImportHeaderValues THChequeTotal"
        ' Tag 31 cheque total; zero means validateAndConfirm skips the comparison with the summed
        ' lines.
        transHeader.THChequeTotal = CDbl(transHeaderMappings.GetHeaderCellValueByTagID(31))

        LastErrorPosition2 = "ImportHeaderValues THChequeNo"
        ' Tag 15 becomes the instrument number and tag 28 below the second reference on the posted
        ' instrument.
        transHeader.THChequeNo = CStr(transHeaderMappings.GetHeaderCellValueByTagID(15))

        LastErrorPosition2 = "ImportHeaderValues THRef2"
        transHeader.THRef2 = CStr(transHeaderMappings.GetHeaderCellValueByTagID(28))

    End Function

    ''' <summary>
    ''' Applies per-row overrides to transHeader for the current row, first switching company when
    ''' the row names one, then copying each override tag that has a worksheet column. Returns False
    ''' and selects the offending cell on the first rejected value, leaving overrides already
    ''' applied from that row in place.
    ''' </summary>
    Function ImportOverideHeaderonLines() As Boolean
        ImportOverideHeaderonLines = True
        Dim DataErrorText As String = ""
        Dim SW_OK As Boolean = True
        ' Company code taken from the current row; an empty code keeps the current company.
        Dim theCompanyCode As String = templateStructControl.GetMultiCompanyCodeFromRow(templateStructure.RowCurrent, True)

        If theCompanyCode <> "" Then
            Dim cmyText = ""
            ' The company is switched before any override is validated, so the bank and currency
            ' checks below run against the row's company.
            If acc.ChangeCompany(theCompanyCode, cmyText) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("INVALID Company '" & theCompanyCode & "'", vbCritical, ApplicationName)
                ImportOverideHeaderonLines = False
                Exit Function
            End If
        End If


        ' Dictionary order of PointerToTagsOverideHeader decides precedence: a THBankAcc override
        ' resets the currency to the bank's, so a THCurrency override in the same row survives
        ' only if it is processed after THBankAcc.
        For Each keyValuePair In templateStructure.PointerToTagsOverideHeader
            Dim tagID As Long = keyValuePair.Key
            Dim theTag As zTag = templateStructure.tagDefinitions.GetTagByID(tagID)

            ' Override tags without a mapped column are ignored, so the value read by
            ' ImportHeaderValues stays in force.
            If theTag.ExcelColumnNo > 0 Then
                'Get the RAW value..
                Dim tagValue As String = CStr(templateStructure.TagRowImportGet(tagID, False))
                ' The raw text is recorded on the override entry before it is interpreted.
                keyValuePair.Value.HeaderValue = tagValue

                Select Case theTag.PostransName
                    Case "THDate"
                        ' The date is read again without string conversion and must pass
                        ' ValidateDate; a failure selects the row's date cell.
                        transHeader.transDate = CDate(templateStructure.TagRowImportGet(tagID, False))
                        SW_OK = transFunctions.ValidateDate("Transaction Date", transHeader.transDate)
                        If SW_OK = False Then
                            excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, theTag.ExcelColumnNo)
                            ImportOverideHeaderonLines = False
                            Exit Function
                        End If

                    Case "THNarative"
                        transHeader.THNarative = tagValue

                    Case "THCurrency"
                        transHeader.THCurrency = tagValue
                        transHeader.THCurrencyCode = transHeader.THCurrency
                        Tools.Text.ExtractCodeIfNeedBe(transHeader.THCurrencyCode, ",")
                        If acc.curDB.currency.validate(transHeader.THCurrency, DataErrorText) = False Then
                            MsgBox(DataErrorText, vbCritical, ApplicationName)
                            excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, theTag.ExcelColumnNo)
                            ImportOverideHeaderonLines = False
                            Exit Function
                        End If

                    Case "THJournalType"
                        ' Exact match on "BP" or "BR", so lower case is rejected here although the
                        ' header mapping accepts it.
                        Select Case tagValue
                            Case "BP"
                                transHeader.THJournalType = zSage200importType.bankPayment
                                PostingTypeToUsage = "BP"
                            Case "BR"
                                transHeader.THJournalType = zSage200importType.bankReceipt
                                PostingTypeToUsage = "BR"
                            Case Else
                                excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, theTag.ExcelColumnNo)
                                MsgBox("Invalid Journal Type", vbCritical, ApplicationName)
                                ImportOverideHeaderonLines = False
                                Exit Function
                        End Select


                    Case "THChequeTotal"
                        ' Overrides the cheque total that validateAndConfirm compares with the
                        ' line sum.
                        transHeader.THChequeTotal = CDbl(templateStructure.TagRowImportGet(tagID, False))

                    Case "THChequeNo"
                        transHeader.THChequeNo = tagValue

                    Case "THRef2"
                        transHeader.THRef2 = tagValue


                    Case "THBankAcc"
                        transHeader.THBankAcc = tagValue
                        If acc.curDB.gl.lookup.bankAccount.validate(transHeader.THBankAcc, DataErrorText, False) = False Then
                            MsgBox("Invalid Bank Account code in Bank Account '" & transHeader.THBankAcc & "'", vbCritical, ApplicationName)
                            excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, theTag.ExcelColumnNo)
                            ImportOverideHeaderonLines = False
                            Exit Function
                        End If
                        ' As with the header mapping, a valid bank override also replaces both
                        ' currency fields with the bank's currency.
                        transHeader.THCurrency = acc.curDB.gl.lookup.bankAccount.getBankCurrencyCodeByBankID(transHeader.THBankAcc)
                        transHeader.THCurrencyCode = transHeader.THCurrency


                End Select
            End If


        Next
    End Function
    ''' <summary>
    ''' Turns the current worksheet row into a transLinesObj and appends it to transLines, returning
    ''' True only when every mapped tag is accepted, the nominal/cost centre/department combination
    ''' resolves and Import_LineLogic succeeds. A failing tag selects its cell, shows a message and
    ''' exits with the default False. ApplEvalToLine replaces the row's details with fixed
    ''' evaluation text.
    ''' </summary>
    Function Import_Line(ByRef TransactionStaus As zSage200TransactionStatus, ByVal ApplEvalToLine As Boolean) As Boolean

        LastErrorPosition2 = "Import_Line stage 10 "
        Dim blnSavedOK As Boolean = False
        Dim DataErrorText As String = ""

        Dim transLine As New transLinesObj
        Dim tagCounter As Long = 0
        ' Every defined tag is visited; those flagged for manual import or without a worksheet
        ' column are skipped, and tag IDs not listed in the Select Case are read but not stored.
        For Each rec In templateStructure.tagDefinitions.tagList
            Dim theTag = rec.Value
            If theTag.ProcessManuallyImport = False Then
                If theTag.ExcelColumnNo > 0 Then
                    LastErrorPosition2 = "Import_Line Reading " & theTag.PostransName
                    Dim TagValue = templateStructure.TagRowImportGet(rec.Value, False, False, True, False, True)
                    ' The message text and validity flag are reset per tag so a message from an
                    ' earlier column is not carried over.
                    DataErrorText = ""
                    Dim SW_datavalidateOK As Boolean = True
                    Dim ApplyStandardErrorMsg As Boolean = False

                    Select Case theTag.TagID
                        ' Tag -10 is accepted without storing anything.
                        Case -10

                        ' Tag 6 is the nominal code, optionally written as nominal/cost
                        ' centre/department in one cell.
                        Case 6

                            Dim nomCode As String = ""
                            Dim ccCode As String = ""
                            Dim deptCode As String = ""

                            Dim OLdValue As String = CStr(TagValue)
                            ' Appending "//" guarantees enough separators for the three
                            ' ExtractCode calls, which take the nominal, cost centre and
                            ' department segments in turn, e.g. "4000/100" becomes "4000/100//",
                            ' giving nominal "4000", cost centre "100" and an empty department.
                            If InStr(CStr(TagValue), "/") > 0 Then
                                TagValue = TagValue & "//"
                                nomCode = Tools.Text.ExtractCode(TagValue, True, "/")
                                ccCode = Tools.Text.ExtractCode(TagValue, True, "/")
                                deptCode = Tools.Text.ExtractCode(TagValue, True, "/")
                                ' The whole original text, not just the nominal segment, goes to
                                ' the general ledger validation.
                                SW_datavalidateOK = acc.curDB.gl.validate(OLdValue, DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "")
                                If SW_datavalidateOK Then
                                    transLine.SP_NOMINAL_CODE = nomCode
                                End If
                                ' Cost centre and department segments are checked separately only
                                ' when present; an empty segment leaves the line's field blank.
                                If ccCode <> "" Then
                                    SW_datavalidateOK = acc.curDB.gl.lookup.costCentre.validate(ccCode, DataErrorText, False)
                                    If SW_datavalidateOK Then
                                        transLine.SP_CC_CODE = ccCode
                                    End If
                                End If
                                If deptCode <> "" Then
                                    SW_datavalidateOK = acc.curDB.gl.lookup.department.validate(deptCode, DataErrorText, False)
                                    If SW_datavalidateOK Then
                                        transLine.SP_DEPT_CODE = deptCode
                                    End If
                                End If

                            Else
                                ' A plain code is stored unchecked here; the GetName lookup after
                                ' the loop rejects an unknown code.
                                transLine.SP_NOMINAL_CODE = CStr(TagValue)
                            End If
                            ' RowNumber is set only when tag 6 is processed; a line with RowNumber
                            ' 0 is skipped when the posting methods write the URN back.
                            transLine.RowNumber = CInt(templateStructure.RowCurrent)
                        ' Separate department (8) and cost centre (25) columns; depending on tag
                        ' order they can replace segments taken from a combined tag 6 value, while
                        ' blank cells leave the fields as they are.
                        Case 8
                            If TagValue <> "" Then
                                SW_datavalidateOK = acc.curDB.gl.lookup.department.validate(CStr(TagValue), DataErrorText, False)
                                If SW_datavalidateOK Then
                                    transLine.SP_DEPT_CODE = CStr(TagValue)
                                End If
                            End If
                        Case 25
                            If TagValue <> "" Then
                                SW_datavalidateOK = acc.curDB.gl.lookup.costCentre.validate(CStr(TagValue), DataErrorText, False)
                                If SW_datavalidateOK Then
                                    transLine.SP_CC_CODE = CStr(TagValue)
                                End If
                            End If
                        ' In evaluation mode the details text is fixed. Otherwise the first
                        ' non-empty details value in the transaction is kept on the header as the
                        ' fallback instrument narrative.
                        Case 9
                            If ApplEvalToLine = True Then
                                transLine.SP_DETAILS = "PostTrans on Evaluation"
                            Else
                                transLine.SP_DETAILS = CStr(TagValue)
                                If transHeader.THNarativeFromFirstLine = "" Then
                                    transHeader.THNarativeFromFirstLine = CStr(TagValue)
                                End If
                            End If
                        Case 13
                            ' Tag 13 amount; a non-numeric cell raises a conversion error rather
                            ' than a validation message.
                            transLine.amount = CDbl(TagValue)
                        ' Tag 22 line tax code; 0 or Nothing means the line inherits the header
                        ' default in Import_LineLogic.
                        Case 22
                            If Not IsNothing(TagValue) Then
                                If TagValue <> 0 Then
                                    If acc.curDB.vat.validate(CStr(TagValue), DataErrorText) Then
                                        ' Stored as a fraction, e.g. a VAT rate of 20 gives
                                        ' TaxRate 0.2; any non-zero line rate makes the whole
                                        ' transaction taxable.
                                        transLine.TaxRate = acc.curDB.vat.GetVATRate(CStr(TagValue), False) / 100
                                        transLine.SP_TAX_CODE = CStr(TagValue)
                                        ApplyStandardErrorMsg = True
                                        If transLine.TaxRate <> 0 Then
                                            transHeader.HasTaxContent = True
                                        End If
                                    Else
                                        SW_datavalidateOK = False
                                    End If
                                End If
                            End If


                    End Select

                    ' Builds the address from column letter and current row, e.g. column 3 on row
                    ' 12 gives "C12", selects it and reports the validation text; leaving here
                    ' returns the Boolean default False.
                    If SW_datavalidateOK = False Then
                        Dim theCellRef = excelHelper.FuncGetColumnLetterFromNumber(theTag.ExcelColumnNo) & templateStructure.RowCurrent
                        excelHelper.ActiveSheetSelectCellRange(theCellRef)
                        MsgBox(DataErrorText & " in cell " & theCellRef, vbCritical, ApplicationName)
                        Exit Function
                    End If
                End If
                tagCounter += 1
            End If
        Next

        '***************************************************************************
        Dim NomDesc = acc.curDB.gl.GetName(transLine.SP_NOMINAL_CODE, transLine.SP_CC_CODE, transLine.SP_DEPT_CODE)
        ' GetName returns the marker "#INVALID" when the nominal, cost centre and department do
        ' not form a known combination; otherwise its description is passed to Import_LineLogic as
        ' the last-resort line narrative.
        If NomDesc = "#INVALID" Then
            excelHelper.ActiveSheetSelectCellRange(templateStructure.tagDefinitions.GetTagColumnLetterByID(6) & templateStructure.RowCurrent)
            Import_Line = False
            MsgBox("Invalid Nominal code, or Cost Centre/Depatment combination in row " & templateStructure.RowCurrent & vbNewLine & vbNewLine & _
                   "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option", vbCritical, ApplicationName)
            Exit Function
        End If
        '***************************************************************************

        If Not Import_LineLogic(transLine, TransactionStaus, ApplEvalToLine, DataErrorText, NomDesc) Then
            Import_Line = False
            Exit Function
        End If

        ' The key is taken only after every check has passed, so rejected rows never consume a key
        ' or reach transLines.
        transLineCount += 1
        transLines.Add(transLineCount, transLine)

        Import_Line = True
        LastErrorPosition2 = "Import_Line DONE"
    End Function
    ''' <summary>
    ''' Fills blanks on a line from the header: details fall back to the header narrative and then
    ''' to the nominal description, and a missing tax code takes the header default code with its
    ''' rate divided by 100. With no header default the line keeps an empty code and a rate of 0.
    ''' Returns True in every path shown.
    ''' </summary>
    Function Import_LineLogic(ByVal line As transLinesObj, ByRef TransactionStaus As zSage200TransactionStatus, ByVal ApplEvalToLine As Boolean, ByRef DataErrorText As String, ByVal NominalDesc As String)
        ' Order matters: the header narrative wins over the nominal description.
        If line.SP_DETAILS = "" Then
            line.SP_DETAILS = transHeader.THNarative
        End If

        If line.SP_DETAILS = "" Then
            If line.SP_DETAILS = "" Then
                line.SP_DETAILS = NominalDesc
            End If
        End If

        ' Example: header THTaxRate 20 with THTaxCode "1" gives the line TaxRate 0.2 and tax code
        ' "1".
        If line.SP_TAX_CODE = "" Then
            line.TaxRate = transHeader.THTaxRate / 100
            line.SP_TAX_CODE = transHeader.THTaxCode
        End If

        Return True

    End Function
    ''' <summary>
    ''' Validates the assembled transaction, optionally shows the confirmation summary, and posts
    ''' it. Returns True once posting has been attempted, whether or not Sage accepted it; the
    ''' outcome goes into TransactionStaus.Count_Add or Count_Error instead. With no counted lines
    ''' nothing is posted and the result is False.
    ''' </summary>
    Function validateAndConfirm(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean, ByVal EvaluationMsg As String) As Boolean
        ' Honours the summary window's don't-show-again choice for the current cell, which turns
        ' the summary off for this and later calls.
        If windowManager.frmSummaryDisplayIsDonShowAgain(templateStructControl.GetCurrentAlCell) = True Then
            SW_displaySummary = False
        End If

        LastErrorPosition2 = "SaveTransaction stage 1"
        Dim LastErrState As String = ""
        Dim SaveOK As Boolean = False
        validateAndConfirm = False
        ' triggerError carries the decision through the method: it must equal "OK" at the end for
        ' posting to happen.
        Dim triggerError As String = ""

        Dim count As Long = 1
        ' Count_line is maintained by the caller; when it is zero the whole block is skipped,
        ' triggerError stays empty and no posting occurs.
        If TransactionStaus.Count_line > 0 Then

            ' A date still at the Date default and a journal type still notSet both stop the
            ' transaction before any totals are computed.
            LastErrState = "SaveTransaction stage 2"
            'check if transDate set

            If transHeader.transDate = Nothing Then
                MsgBox("Transaction Date has not been specified!", vbCritical, ApplicationName)
                validateAndConfirm = False
                Exit Function
            End If
            If transHeader.THJournalType = zSage200importType.notSet Then
                MsgBox("Transaction Types is not set", vbCritical, ApplicationName)
                validateAndConfirm = False
                Exit Function
            End If


            LastErrorPosition2 = "SaveTransaction stage 10"

            ' Three grouped views of the same lines for the summary, by nominal, department and
            ' cost centre, built with the company's quantity and price masks.
            Dim nomSummary As New ImportTransSummaryCashbook("Nominal code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim deptSummary As New ImportTransSummaryCashbook("Department code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim ccSummary As New ImportTransSummaryCashbook("Cost Centre code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            ' Sums every line into transHeader.totalAmount, which starts at 0 because
            ' StartTransaction created a new header; summary rows are added only when the summary
            ' is shown.
            For Each keyValue In transLines
                Dim LineItem = keyValue.Value

                If SW_displaySummary = True Then
                    LastErrorPosition2 = "SaveTransaction stage 20 line " & count
                    Dim taxRateTxt As String = ""

                    ' TaxRate is a fraction, so 0.2 is shown as "20%".
                    taxRateTxt = CStr(LineItem.TaxRate * 100) & "%"
                    nomSummary.AddItem(LineItem.SP_NOMINAL_CODE & "<small>, " & acc.curDB.gl.GetName(LineItem.SP_NOMINAL_CODE, LineItem.SP_CC_CODE, LineItem.SP_DEPT_CODE) & "</small>", LineItem.SP_NOMINAL_CODE, LineItem.amount, LineItem.SP_TAX_CODE, taxRateTxt)

                    LastErrorPosition2 = "SaveTransaction stage 30 line " & count
                    ' Lines without a department, and below without a cost centre, are grouped
                    ' under "None".
                    If LineItem.SP_DEPT_CODE = "" Then
                        deptSummary.AddItem("None", "None", LineItem.amount, LineItem.SP_TAX_CODE, taxRateTxt)
                    Else
                        deptSummary.AddItem(LineItem.SP_DEPT_CODE & "<small>, " & acc.curDB.gl.lookup.department.GetName(LineItem.SP_DEPT_CODE, False) & "</small>", LineItem.SP_DEPT_CODE, LineItem.amount, LineItem.SP_TAX_CODE, taxRateTxt)
                    End If

                    If LineItem.SP_CC_CODE = "" Then
                        ccSummary.AddItem("None", "None", LineItem.amount, LineItem.SP_TAX_CODE, taxRateTxt)
                    Else
                        ccSummary.AddItem(LineItem.SP_CC_CODE & "<small>, " & acc.curDB.gl.lookup.costCentre.GetName(LineItem.SP_CC_CODE, False) & "</small>", LineItem.SP_CC_CODE, LineItem.amount, LineItem.SP_TAX_CODE, taxRateTxt)
                    End If
                End If

                LastErrorPosition2 = "SaveTransaction stage 40 line " & count
                transHeader.totalAmount += LineItem.amount

                count += 1

                LineItem = Nothing
            Next

            ' Rounding to 2 places avoids false mismatches from Double addition, e.g. 10.1 + 20.2
            ' sums to slightly less than 30.3 in binary floating point but rounds to 30.3 and
            ' matches a cheque total of 30.3. The rounded total is also the cheque value posted.
            transHeader.totalAmount = Math.Round(transHeader.totalAmount, 2)

            ' A cheque total of zero disables the comparison; any other value must equal the
            ' rounded total exactly.
            If transHeader.THChequeTotal <> 0 Then
                If transHeader.THChequeTotal <> transHeader.totalAmount Then
                    MsgBox("Transaction lines total " & Format(transHeader.totalAmount, acc.curDB.sysSettings.DP_PriceMask) & " do not agree with Cheque Total " & Format(transHeader.THChequeTotal, acc.curDB.sysSettings.DP_PriceMask), vbCritical, ApplicationName)
                    validateAndConfirm = False
                    Exit Function
                End If
            End If


            LastErrorPosition2 = "SaveTransaction stage 50"
            ' Summary HTML: heading with journal kind and company, bank, amount, date, tax flag,
            ' nominal period, evaluation note, the three grouped tables and the closing notes.
            If SW_displaySummary = True Then
                Dim htmlSummary = New HTMLSummary
                With htmlSummary
                    LastErrorPosition2 = "SaveTransaction stage 60"
                    .StartSummary()

                    .AppendLine("<b>" & transHeader.GetNOMtype & "</b> posting into:<b>" & acc.CurrentOLECode & " - " & acc.curDB.CompanyList_Name & "</b><small>(Changed in [Setup] window)</small>")
                    If triggerError <> "" Then .AppendLine("<strong>" & triggerError & "</strong>")

                    .AppendLine("")
                    .AppendLineWithTitle("Bank:", transHeader.THBankAcc & " " & acc.curDB.gl.lookup.bankAccount.GetName(transHeader.THBankAcc, False))
                    .AppendLineWithTitle("Amount:", Format(transHeader.totalAmount, acc.curDB.sysSettings.DP_PriceMask) & " " & transHeader.THCurrency)
                    .AppendLineWithTitle("Date:", Format(transHeader.transDate, "dd MMM yyyy"))
                    If transHeader.HasTaxContent Then
                        .AppendLine("<strong>Has Tax Content</strong>")
                    Else
                        .AppendLine("<strong>No Tax Content</strong>")
                    End If


                    ' The period is checked only on this summary path; a closed nominal period
                    ' sets triggerError, which is handed to the summary window as its error text.
                    Dim SW_PeriodOpen As Boolean
                    Dim SW_YearOpen As Boolean
                    Select Case transHeader.THJournalType
                        Case zSage200importType.bankPayment, zSage200importType.bankReceipt
                            .AppendLineWithTitle("Nominal Period:", acc.curDB.periods.getPeriodFromDateTxtDesc(transHeader.transDate, SageLine200.sage200CompaniesClass.SYSModuleIDtype.NominalLedger, "dd MMM yyyy", SW_PeriodOpen, SW_YearOpen))
                            If SW_PeriodOpen = False Then
                                .AppendLine("<strong>Period is closed</strong>")
                                triggerError = "Period is closed"
                            End If

                    End Select
                    .AppendLine("")

                    If registration.ApplyEvalRestrictions Then
                        .AppendLine("<strong>" & EvaluationMsg & "</strong>")
                    End If


                    nomSummary.GetSummaryTxt(htmlSummary, "Nominal", transHeader.HasTaxContent)
                    LastErrorPosition2 = "SaveTransaction stage 70"
                    .AppendLine("")

                    deptSummary.GetSummaryTxt(htmlSummary, "Department", transHeader.HasTaxContent)
                    LastErrorPosition2 = "SaveTransaction stage 75"
                    .AppendLine("")
                    ccSummary.GetSummaryTxt(htmlSummary, "Cost Centre", transHeader.HasTaxContent)


                    'Bottom text
                    Dim wherePosted_Bottom = New wherePostedTxtClass
                    wherePosted_Bottom.GetPostingHelp_Cash(htmlSummary)
                    wherePosted_Bottom = Nothing

                    'Reg type text
                    Dim regTypeText = registration.profeaturesList.GetBottomRegText
                    If regTypeText <> "" Then
                        .AppendLine(regTypeText)
                    End If


                    .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>")
                    .EndSummary()

                End With
                LastErrorPosition2 = "SaveTransaction stage 80"

                ' Moves the selection to the first data row and hides the status window while the
                ' summary is displayed.
                excelHelper.ActiveSheetSelectCellRef(templateStructure.PostTrans_DataStartRow, 1)
                windowManager.frmStatusTempHide()
                Dim sumOptions As New zWindowManager.SummaryDisplayOptionsClass
                sumOptions.ErrorText = triggerError
                ' The window's return value replaces triggerError: "CANCELALL" in any case aborts
                ' at once, and any other text than "OK" also ends without posting because of the
                ' check below.
                triggerError = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, False, "Post Nominal Journal Summary", htmlSummary.GetText & templateStructure.tagDefinitions.GetDevNotesIfNeedBe, sumOptions)
                If UCase(triggerError) = "CANCELALL" Then
                    validateAndConfirm = False
                    Exit Function
                Else
                    ' On every answer except cancel, the status window is restored before posting.
                    windowManager.frmStatusTempShowAgain()
                End If

            Else
                ' triggerError is set only in the summary branch, so here it is still empty and
                ' the transaction continues as "OK".
                If triggerError <> "" Then
                    MsgBox(triggerError, vbCritical, "VALIDATION")
                    validateAndConfirm = False
                    Exit Function
                End If
                triggerError = "OK"
            End If

        End If
        LastErrorPosition2 = "SaveTransaction stage 90"

        ' The posting routine is chosen by journal type and HasTaxContent: taxable payment,
        ' non-taxable payment, taxable receipt or non-taxable receipt instrument.
        If triggerError = "OK" Then
            validateAndConfirm = True
            Select Case transHeader.THJournalType
                Case zSage200importType.bankPayment
                    If transHeader.HasTaxContent Then
                        SaveOK = PostTransaction_NominalTaxablePayment(TransactionStaus, NeedToResetConnection)
                    Else
                        SaveOK = PostTransaction_NominalNONTaxablePayment(TransactionStaus, NeedToResetConnection)
                    End If
                Case zSage200importType.bankReceipt
                    If transHeader.HasTaxContent Then
                        SaveOK = PostTransaction_NominalTaxableReceipt(TransactionStaus, NeedToResetConnection)
                    Else
                        SaveOK = PostTransaction_NominalNONTaxableReceipt(TransactionStaus, NeedToResetConnection)
                    End If

            End Select


            LastErrorPosition2 = "SaveTransaction stage 100"
            ' Count_Add and Count_Error record the posting outcome; the posting methods
            ' additionally raise Count_Update on success.
            If SaveOK = True Then
                Dim updateType As String = "POSTED"
                '*****************************
                TransactionStaus.Count_Add += 1
            Else
                TransactionStaus.Count_Error += 1
            End If
        End If

        LastErrorPosition2 = "SaveTransaction DONE"
    End Function


    ''' <summary>
    ''' Posts a non-taxable bank receipt: sets bank, date, instrument number, narrative, second
    ''' reference, currency and cheque value from transHeader, adds one nominal settlement item per
    ''' line with its gross amount and details, then calls Update. On success every row with a
    ''' RowNumber gets the posting URN; an exception from the SDK is reported with the last
    ''' LastErrorPosition2 stage and the method returns False.
    ''' </summary>
    Public Function PostTransaction_NominalNONTaxableReceipt(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean
        LastErrorPosition2 = "PostTransaction_NominalNONTaxableReceipt stage 1"
        PostTransaction_NominalNONTaxableReceipt = True
        Dim lineCounter As Long = 1

        ' The instrument is created before the Try so it can be disposed after it whatever the
        ' outcome.
        Dim nomJournalObj As Sage.Accounting.CashBook.BankReceiptJournalInstrument = BankReceiptJournalInstrumentFactory.Factory.CreateNew
        Try
            ' Bank object fetched by code; the code was validated when it was read from the header
            ' or row.
            nomJournalObj.Bank = acc.curDB.gl.lookup.bankAccount.GetObjByCode(transHeader.THBankAcc)
            LastErrorPosition2 = "PostTransaction_NominalNONTaxableReceipt stage 2"
            nomJournalObj.InstrumentDate = transHeader.transDate
            nomJournalObj.InstrumentNo = transHeader.THChequeNo
            ' Header narrative first, otherwise the first line's details captured in Import_Line.
            If transHeader.THNarative = "" Then
                nomJournalObj.InstrumentItemNarrative = transHeader.THNarativeFromFirstLine
            Else
                nomJournalObj.InstrumentItemNarrative = transHeader.THNarative
            End If

            nomJournalObj.SecondReferenceNo = transHeader.THRef2

            LastErrorPosition2 = "PostTransaction_NominalNONTaxableReceipt stage 3"
            ' Looked up by THCurrencyCode, the code produced during mapping, not by the raw
            ' THCurrency text.
            nomJournalObj.ChequeCurrency = acc.curDB.currency.getObjByISOcode(transHeader.THCurrencyCode)
            ' The cheque value is the rounded line total from validateAndConfirm converted to
            ' Decimal.
            nomJournalObj.ChequeValue = CDec(transHeader.totalAmount)

            Dim nomJournalObj_Line As Sage.Accounting.NominalLedger.NominalSettlementJournalInstrumentItem


            For Each keyValuePair In transLines
                Dim lineItem = keyValuePair.Value
                LastErrorPosition2 = "PostTransaction_NominalNONTaxableReceipt row " & lineItem.RowNumber
                ' One settlement item per stored line, in dictionary order.
                nomJournalObj_Line = nomJournalObj.NominalSettlementJournalInstrumentItems.AddNew
                LastErrorPosition2 = "PostTransaction_NominalNONTaxableReceipt row " & lineItem.RowNumber & " set Nominal to " & lineItem.SP_NOMINAL_CODE & "\" & lineItem.SP_CC_CODE & "\" & lineItem.SP_DEPT_CODE


                ' The nominal specification combines the three codes, whose combination was
                ' already checked by GetName in Import_Line.
                nomJournalObj_Line.NominalSpecification = acc.curDB.gl.getObjNominalSpec(lineItem.SP_NOMINAL_CODE, lineItem.SP_CC_CODE, lineItem.SP_DEPT_CODE)
                LastErrorPosition2 = "PostTransaction_NominalNONTaxableReceipt row " & lineItem.RowNumber & " stage 2"
                nomJournalObj_Line.GrossAmount = CDec(lineItem.amount)

                nomJournalObj_Line.Narrative = lineItem.SP_DETAILS

                ' A tax code is attached only when the transaction is marked taxable and the line
                ' has a code.
                If transHeader.HasTaxContent Then
                    If lineItem.SP_TAX_CODE <> "" Then
                        LastErrorPosition2 = "PostTransaction_NominalNONTaxableReceipt row " & lineItem.RowNumber & " set Tax code to " & lineItem.SP_TAX_CODE
                        nomJournalObj_Line.TaxCode = acc.curDB.vat.getObjByCode(lineItem.SP_TAX_CODE)
                    End If
                End If

                nomJournalObj_Line = Nothing
                lineItem = Nothing
                lineCounter += 1
            Next

            '*******************************************************
            LastErrorPosition2 = "PostTransaction_NominalNONTaxableReceipt stage 4 Post"


            LastErrorPosition2 = "PostTransaction_NominalNONTaxableReceipt Sage SDK Validation"
            ' Update submits the instrument; SDK validation failures surface as exceptions handled
            ' in the Catch below.
            nomJournalObj.Update()

            ' All rows share one URN because the whole transaction is a single instrument.
            For Each keyValuePair In transLines
                Dim lineItem = keyValuePair.Value
                If lineItem.RowNumber > 0 Then
                    excelHelper.ActiveSheetSetCellTextRef(lineItem.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED URN:" & nomJournalObj.PostingReference.URN)
                End If
                lineItem = Nothing
            Next
            ' Count_Update counts successful postings, separately from Count_Add in
            ' validateAndConfirm.
            TransactionStaus.Count_Update += 1
            PostTransaction_NominalNONTaxableReceipt = True
        Catch ex As Exception
            ' The message combines the SDK text with LastErrorPosition2, which names the row and
            ' stage reached, such as the nominal being set.
            MsgBox("PostTransaction_NominalNONTaxableReceipt: Transaction Posting Failed" & vbNewLine & "Sage SDK Error:" & ex.Message & vbNewLine & vbNewLine & "At:" & LastErrorPosition2, , ApplicationName)
            PostTransaction_NominalNONTaxableReceipt = False
        End Try

        ' Dispose runs on both paths since the Catch does not rethrow.
        nomJournalObj.Dispose()
        nomJournalObj = Nothing
    End Function
    ''' <summary>
    ''' Same sequence as the non-taxable receipt, using the tax receipt instrument chosen when
    ''' HasTaxContent is True; lines with a tax code get the matching VAT object.
    ''' </summary>
    Public Function PostTransaction_NominalTaxableReceipt(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean
        LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt stage 1"
        PostTransaction_NominalTaxableReceipt = True
        Dim lineCounter As Long = 1

        ' Tax receipt instrument; header fields are set exactly as for the non-taxable receipt.
        Dim nomJournalObj As Sage.Accounting.CashBook.BankTaxReceiptJournalInstrument = BankTaxReceiptJournalInstrumentFactory.Factory.CreateNew
        Try
            nomJournalObj.Bank = acc.curDB.gl.lookup.bankAccount.GetObjByCode(transHeader.THBankAcc)
            LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt stage 2"
            nomJournalObj.InstrumentDate = transHeader.transDate
            nomJournalObj.InstrumentNo = transHeader.THChequeNo
            If transHeader.THNarative = "" Then
                nomJournalObj.InstrumentItemNarrative = transHeader.THNarativeFromFirstLine
            Else
                nomJournalObj.InstrumentItemNarrative = transHeader.THNarative
            End If
            nomJournalObj.SecondReferenceNo = transHeader.THRef2

            LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt stage 3"
            nomJournalObj.ChequeCurrency = acc.curDB.currency.getObjByISOcode(transHeader.THCurrencyCode)
            nomJournalObj.ChequeValue = CDec(transHeader.totalAmount)

            Dim nomJournalObj_Line As Sage.Accounting.NominalLedger.NominalSettlementJournalInstrumentItem


            For Each keyValuePair In transLines
                Dim lineItem = keyValuePair.Value
                LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt row " & lineItem.RowNumber
                nomJournalObj_Line = nomJournalObj.NominalSettlementJournalInstrumentItems.AddNew
                LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt row " & lineItem.RowNumber & " set Nominal to " & lineItem.SP_NOMINAL_CODE & "\" & lineItem.SP_CC_CODE & "\" & lineItem.SP_DEPT_CODE

                nomJournalObj_Line.NominalSpecification = acc.curDB.gl.getObjNominalSpec(lineItem.SP_NOMINAL_CODE, lineItem.SP_CC_CODE, lineItem.SP_DEPT_CODE)
                LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt row " & lineItem.RowNumber & " stage 2"
                nomJournalObj_Line.GrossAmount = CDec(lineItem.amount)

                nomJournalObj_Line.Narrative = lineItem.SP_DETAILS

                If transHeader.HasTaxContent Then
                    If lineItem.SP_TAX_CODE <> "" Then
                        LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt row " & lineItem.RowNumber & " set Tax code to " & lineItem.SP_TAX_CODE
                        ' Lines without their own code have already inherited the header default
                        ' in Import_LineLogic, so an empty code here means neither row nor header
                        ' gave one.
                        nomJournalObj_Line.TaxCode = acc.curDB.vat.getObjByCode(lineItem.SP_TAX_CODE)
                    End If
                End If


                nomJournalObj_Line = Nothing
                lineItem = Nothing
                lineCounter += 1
            Next

            '*******************************************************
            LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt stage 4 Post"

            LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt Sage SDK Validation"
            nomJournalObj.Update()

            ' Rows without a RowNumber, i.e. lines whose nominal column was not processed, are
            ' left unmarked.
            For Each keyValuePair In transLines
                Dim lineItem = keyValuePair.Value
                If lineItem.RowNumber > 0 Then
                    excelHelper.ActiveSheetSetCellTextRef(lineItem.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED URN:" & nomJournalObj.PostingReference.URN)
                End If
                lineItem = Nothing
            Next
            TransactionStaus.Count_Update += 1
            PostTransaction_NominalTaxableReceipt = True
        Catch ex As Exception
            MsgBox("NominalTaxablReceipt: Transaction Posting Failed" & vbNewLine & "Sage SDK Error:" & ex.Message & vbNewLine & vbNewLine & "At:" & LastErrorPosition2, , ApplicationName)
            PostTransaction_NominalTaxableReceipt = False
        End Try

        ' Disposal happens whether Update succeeded or the Catch ran.
        nomJournalObj.Dispose()
        nomJournalObj = Nothing

    End Function
    ''' <summary>
    ''' Same sequence for a bank payment instrument, chosen for payments without tax content.
    ''' </summary>
    Public Function PostTransaction_NominalNONTaxablePayment(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean
        LastErrorPosition2 = "PostTransaction_NominalNONTaxablePayment stage 1"
        PostTransaction_NominalNONTaxablePayment = True
        Dim lineCounter As Long = 1

        Dim nomJournalObj As Sage.Accounting.CashBook.BankPaymentJournalInstrument = BankPaymentJournalInstrumentFactory.Factory.CreateNew
        Try
            nomJournalObj.Bank = acc.curDB.gl.lookup.bankAccount.GetObjByCode(transHeader.THBankAcc)
            LastErrorPosition2 = "PostTransaction_NominalNONTaxablePayment stage 2"
            nomJournalObj.InstrumentDate = transHeader.transDate
            nomJournalObj.InstrumentNo = transHeader.THChequeNo
            If transHeader.THNarative = "" Then
                nomJournalObj.InstrumentItemNarrative = transHeader.THNarativeFromFirstLine
            Else
                nomJournalObj.InstrumentItemNarrative = transHeader.THNarative
            End If
            nomJournalObj.SecondReferenceNo = transHeader.THRef2

            LastErrorPosition2 = "PostTransaction_NominalNONTaxablePayment stage 3"
            nomJournalObj.ChequeCurrency = acc.curDB.currency.getObjByISOcode(transHeader.THCurrencyCode)
            ' Payments use the same rounded line total as receipts for the cheque value.
            nomJournalObj.ChequeValue = CDec(transHeader.totalAmount)

            Dim nomJournalObj_Line As Sage.Accounting.NominalLedger.NominalSettlementJournalInstrumentItem


            For Each keyValuePair In transLines
                Dim lineItem = keyValuePair.Value
                LastErrorPosition2 = "PostTransaction_NominalNONTaxablePayment row " & lineItem.RowNumber
                nomJournalObj_Line = nomJournalObj.NominalSettlementJournalInstrumentItems.AddNew
                LastErrorPosition2 = "PostTransaction_NominalNONTaxablePayment row " & lineItem.RowNumber & " set Nominal to " & lineItem.SP_NOMINAL_CODE & "\" & lineItem.SP_CC_CODE & "\" & lineItem.SP_DEPT_CODE


                nomJournalObj_Line.NominalSpecification = acc.curDB.gl.getObjNominalSpec(lineItem.SP_NOMINAL_CODE, lineItem.SP_CC_CODE, lineItem.SP_DEPT_CODE)
                LastErrorPosition2 = "PostTransaction_NominalNONTaxablePayment row " & lineItem.RowNumber & " stage 2"
                nomJournalObj_Line.GrossAmount = CDec(lineItem.amount)

                nomJournalObj_Line.Narrative = lineItem.SP_DETAILS

                If transHeader.HasTaxContent Then
                    If lineItem.SP_TAX_CODE <> "" Then
                        LastErrorPosition2 = "PostTransaction_NominalNONTaxablePayment row " & lineItem.RowNumber & " set Tax code to " & lineItem.SP_TAX_CODE
                        nomJournalObj_Line.TaxCode = acc.curDB.vat.getObjByCode(lineItem.SP_TAX_CODE)
                    End If
                End If

                nomJournalObj_Line = Nothing
                lineItem = Nothing
                lineCounter += 1
            Next

            '*******************************************************
            LastErrorPosition2 = "PostTransaction_NominalNONTaxablePayment stage 4 Post"


            LastErrorPosition2 = "PostTransaction_NominalNONTaxablePayment Sage SDK Validation"
            ' Exceptions raised here are reported with the validation stage name set just before.
            nomJournalObj.Update()

            For Each keyValuePair In transLines
                Dim lineItem = keyValuePair.Value
                If lineItem.RowNumber > 0 Then
                    excelHelper.ActiveSheetSetCellTextRef(lineItem.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED URN:" & nomJournalObj.PostingReference.URN)
                End If
                lineItem = Nothing
            Next
            TransactionStaus.Count_Update += 1
            PostTransaction_NominalNONTaxablePayment = True
        Catch ex As Exception
            MsgBox("Nominal NON Taxable Payment: Transaction Posting Failed" & vbNewLine & "Sage SDK Error:" & ex.Message & vbNewLine & vbNewLine & "At:" & LastErrorPosition2, , ApplicationName)
            PostTransaction_NominalNONTaxablePayment = False
        End Try

        nomJournalObj.Dispose()
        nomJournalObj = Nothing

    End Function
    ''' <summary>
    ''' Same sequence for the tax payment instrument, chosen for payments with tax content.
    ''' </summary>
    Public Function PostTransaction_NominalTaxablePayment(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean

        LastErrorPosition2 = "PostTransaction_NominalTaxablePayment stage 1"
        PostTransaction_NominalTaxablePayment = True
        Dim lineCounter As Long = 1

        Dim nomJournalObj As Sage.Accounting.CashBook.BankTaxPaymentJournalInstrument = BankTaxPaymentJournalInstrumentFactory.Factory.CreateNew
        Try
            nomJournalObj.Bank = acc.curDB.gl.lookup.bankAccount.GetObjByCode(transHeader.THBankAcc)
            LastErrorPosition2 = "PostTransaction_NominalTaxablePayment stage 2"
            nomJournalObj.InstrumentDate = transHeader.transDate
            nomJournalObj.InstrumentNo = transHeader.THChequeNo
            If transHeader.THNarative = "" Then
                nomJournalObj.InstrumentItemNarrative = transHeader.THNarativeFromFirstLine
            Else
                nomJournalObj.InstrumentItemNarrative = transHeader.THNarative
            End If
            nomJournalObj.SecondReferenceNo = transHeader.THRef2

            LastErrorPosition2 = "PostTransaction_NominalTaxablePayment stage 3"
            nomJournalObj.ChequeCurrency = acc.curDB.currency.getObjByISOcode(transHeader.THCurrencyCode)
            nomJournalObj.ChequeValue = CDec(transHeader.totalAmount)

            Dim nomJournalObj_Line As Sage.Accounting.NominalLedger.NominalSettlementJournalInstrumentItem


            For Each keyValuePair In transLines
                Dim lineItem = keyValuePair.Value
                LastErrorPosition2 = "PostTransaction_NominalTaxablePayment row " & lineItem.RowNumber
                nomJournalObj_Line = nomJournalObj.NominalSettlementJournalInstrumentItems.AddNew
                LastErrorPosition2 = "PostTransaction_NominalTaxablePayment row " & lineItem.RowNumber & " set Nominal to " & lineItem.SP_NOMINAL_CODE & "\" & lineItem.SP_CC_CODE & "\" & lineItem.SP_DEPT_CODE

                nomJournalObj_Line.NominalSpecification = acc.curDB.gl.getObjNominalSpec(lineItem.SP_NOMINAL_CODE, lineItem.SP_CC_CODE, lineItem.SP_DEPT_CODE)
                LastErrorPosition2 = "PostTransaction_NominalTaxablePayment row " & lineItem.RowNumber & " stage 2"
                nomJournalObj_Line.GrossAmount = CDec(lineItem.amount)

                nomJournalObj_Line.Narrative = lineItem.SP_DETAILS

                If transHeader.HasTaxContent Then
                    If lineItem.SP_TAX_CODE <> "" Then
                        LastErrorPosition2 = "PostTransaction_NominalTaxablReceipt row " & lineItem.RowNumber & " set Tax code to " & lineItem.SP_TAX_CODE
                        nomJournalObj_Line.TaxCode = acc.curDB.vat.getObjByCode(lineItem.SP_TAX_CODE)
                    End If
                End If

                nomJournalObj_Line = Nothing
                lineItem = Nothing
                lineCounter += 1
            Next

            '*******************************************************
            LastErrorPosition2 = "PostTransaction_NominalTaxablePayment stage 4 Post"

            LastErrorPosition2 = "PostTransaction_NominalTaxablePayment Sage SDK Validation"
            nomJournalObj.Update()

            For Each keyValuePair In transLines
                Dim lineItem = keyValuePair.Value
                If lineItem.RowNumber > 0 Then
                    excelHelper.ActiveSheetSetCellTextRef(lineItem.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED URN:" & nomJournalObj.PostingReference.URN)
                End If
                lineItem = Nothing
            Next
            TransactionStaus.Count_Update += 1
            PostTransaction_NominalTaxablePayment = True
        Catch ex As Exception
            ' On failure the caller counts an error; rows keep whatever text they had because the
            ' URN loop is never reached.
            MsgBox("Nominal Taxable Payment: Transaction Posting Failed" & vbNewLine & "Sage SDK Error:" & ex.Message & vbNewLine & vbNewLine & "At:" & LastErrorPosition2, , ApplicationName)
            PostTransaction_NominalTaxablePayment = False
        End Try

        nomJournalObj.Dispose()
        nomJournalObj = Nothing
    End Function

    ''' <summary>
    ''' Per-transaction header values; the declared defaults are what validateAndConfirm tests
    ''' against, e.g. transDate left at Nothing and THJournalType left at notSet both block posting.
    ''' </summary>
    Class transHeaderObj
        Public transDate As Date = Nothing
        Public THChequeNo As String = ""
        Public THRef2 As String = ""
        Public THBankAcc As String = ""
        ''' <summary>
        ''' Sum of line amounts, accumulated and rounded to 2 places by validateAndConfirm.
        ''' </summary>
        Public totalAmount As Double = 0
        ''' <summary>
        ''' Zero disables the cheque total comparison.
        ''' </summary>
        Public THChequeTotal As Double = 0
        Public THContraDesc As String = ""
        ''' <summary>
        ''' Set when the header default or any line tax rate is non-zero; selects the taxable
        ''' instruments.
        ''' </summary>
        Public HasTaxContent As Boolean = False
        Public THJournalType As zSage200importType = zSage200importType.notSet
        Public THTaxCode As String = ""
        Public THTaxCodeNo As Long = 0
        Public THCurrency As String = ""
        Public THCurrencyCode As String = ""
        ''' <summary>
        ''' Percentage as returned by GetVATRate, unlike transLinesObj.TaxRate, which is a fraction.
        ''' </summary>
        Public THTaxRate As Double = 0
        Public THNarative As String = ""
        ''' <summary>
        ''' Details of the first line that had details, used as the instrument narrative when
        ''' THNarative is empty.
        ''' </summary>
        Public THNarativeFromFirstLine As String = ""

        ''' <summary>
        ''' Heading text for the summary; any value other than the two posting types gives
        ''' "INVALID".
        ''' </summary>
        Function GetNOMtype() As String
            Select Case THJournalType
                Case zSage200importType.bankPayment
                    Return "Bank Payment"
                Case zSage200importType.bankReceipt
                    Return "Bank Receipt"
                Case Else
                    Return "INVALID"
            End Select
        End Function
    End Class

    ''' <summary>
    ''' One imported row, filled by Import_Line and completed by Import_LineLogic.
    ''' </summary>
    Class transLinesObj
        Public SP_DETAILS As String = ""
        Public SP_TAX_CODE As String = ""
        Public amount As Double = 0
        Public SP_DEPT_CODE As String = ""
        Public SP_CC_CODE As String = ""
        Public SP_NOMINAL_CODE As String = ""
        ''' <summary>
        ''' Worksheet row that receives the posting URN; 0 means no row is written.
        ''' </summary>
        Public RowNumber As Integer = 0
        ''' <summary>
        ''' Fraction, e.g. 0.2 for a VAT rate of 20.
        ''' </summary>
        Public TaxRate As Double = 0
        Public lineDate As Date = DateSerial(1900, 1, 1)
    End Class

    ''' <summary>
    ''' Set to "BP" or "BR" whenever a journal type is accepted from the header or a row override;
    ''' StartTransaction does not reset it.
    ''' </summary>
    Public PostingTypeToUsage As String = ""

End Class
