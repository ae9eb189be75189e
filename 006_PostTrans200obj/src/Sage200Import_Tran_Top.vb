' Imports spreadsheet rows as transactions of the kind chosen by the import type given to the
' constructor: receipts, nominal, cash, adjustments, sales, project adjustments, timesheets and
' expenses. Import_Transaction checks the template tags, skips rows marked POSTED, then walks the
' rows. It hands each non-blank row to the per-type object for that kind, and a change of header
' values on the next row confirms the lines gathered so far. A single status object is passed to
' every per-type call and collects the line, add, update and error counts that drive the final
' messages, usage statistics and the decision to move on to the next sheet.
Partial Public Class Sage200Import_Tran_Top
    Inherits zTransactionFunctions
    ''' <summary>
    ''' Set once by the constructor; every Select Case in Import_Transaction branches on it, so it
    ''' decides which per-type object is actually used.
    ''' </summary>
    Dim importType As zSage200importType
    ''' <summary>
    ''' A separate instance of the same type this class inherits from, so anything it holds between
    ''' calls (validation, header-change and force-new checks) belongs to this object and not to the
    ''' inherited members.
    ''' </summary>
    Dim transFunctions As New zTransactionFunctions

    ''' <summary>
    ''' Only stores the import type; nothing is read from the sheet until Import_Transaction is
    ''' called.
    ''' </summary>
    Sub New(ByVal _importType As zSage200importType)
        importType = _importType
    End Sub
    ''' <summary>
    ''' Runs the whole import in four phases: per-type setup and tag validation, skipping leading
    ''' POSTED rows, a row loop that builds and confirms transactions, and a final confirmation and
    ''' report. Early failures jump to ExitCleanUp, which skips the final confirmation and the
    ''' next-sheet step. Running out of rows jumps to Exitt, which still confirms whatever is
    ''' pending. EvaluationMsg is only passed on to the validateAndConfirm calls.
    ''' </summary>
    Sub Import_Transaction(ByVal EvaluationMsg As String)

        setLastPos("Import_Transaction : Initialisation " & templateStructure.TemplateType_TypeName, "x")

        windowManager.frmStatusShow("Import Transaction " & templateStructure.TemplateType_TypeName)
        windowManager.frmStatusUpdate("Opening Data Connection", "")

        ' When the registration applies evaluation restrictions, the counter below marks some rows
        ' with importingFromCurrentRow for the per-type Import_Line calls.
        Dim evaluating As Boolean = registration.ApplyEvalRestrictions

        ' The counter starts at 1 so the first processed row is marked, then it is reloaded from
        ' evaluingMax. With evaluingMax 3, processed rows 1, 4, 7 and so on are marked and the
        ' rows between them count it down.
        Dim evaluatingCount As Long = 1
        Dim evaluingMax As Integer = 3

        ' Reads the transaction header values before any per-type object is created or any
        ' validation runs.
        templateStructControl.ReadTransHeaderValues()


        ' One object is created for every import type, but only the one matching importType is
        ' called below; the others stay idle. The receipts and sales objects take no import type
        ' argument.
        Dim Sage200ReceiptsTrans As New Sage200Import_TransReceipts

        Dim Sage200NomTrans As New Sage200Import_TransNom(importType)
        Dim Sage200CashTrans As New Sage200Import_TransCash(importType)
        Dim Sage200JournalTrans As New Sage200Import_TransADJ(importType)
        Dim Sage200TimeSheet As New Sage200Import_TransTimeSheet(importType)
        Dim Sage200Expense As New Sage200Import_TransExpense(importType)
        Dim Sage200Transactions As New Sage200Import_Trans

        Dim Sage200ProjectsTrans As New SageLine200jobAdj(importType)

        ' Shared by all per-type calls: Count_line, Count_Add, Count_Update and Count_Error
        ' accumulate here across every transaction and feed the status bar, the summary message
        ' and the post-import decisions.
        Dim AllModeTrans As New zSage200TransactionStatus  'having generic header values helps when we are combining types.


        ' Despite its name, this value is used after each row advance as a tag ID: the current row
        ' is skipped while that tag's value is true. It is 3 for most types and 80 for sales
        ' transactions.
        Dim rowStart As Integer

        Dim allowedToStart As Boolean = True

        ' Passed to ShouldCarryOnProcessing as the loop's start marker, so it is set alongside
        ' rowStart in every case of the setup Select.
        Dim StartMarker2 As Integer = 0

        ' Appears only in the title of the final message box; an import type whose setup case does
        ' not set it keeps this default.
        Dim debtorFromHeader As String = "TransHeader"


        Dim EOFTag As Long = templateStructure.tagDefinitions.EOFTagNumberID
        Dim Count As Long = 0

        ' Tag ID whose value on a row tells whether that row holds data when header values repeat;
        ' 0 until a setup case sets it.
        Dim DebtorTag As Long = 0
        ' It is only assigned here, so it can become True only through the validateAndConfirm
        ' calls it is passed to. If it does, the accounting connection is closed and reopened
        ' after the loop.
        Dim reloadDebtors As Boolean = False

        ' LastErrorPosition2 is overwritten at each stage so an error report can show how far the
        ' import got; the row-loop stages include Count.
        LastErrorPosition2 = "Import_Transaction stage 10"

        ' Only the sales import sets this in this first Select; the later setup Select overwrites
        ' it for every other type, so for sales this value stands.
        Dim HeaderValuesAreRepeated As Boolean = False
        Select Case importType
            Case zSage200importType.Sage200TransReceipt
                'code moved into the transreceipt class

            Case zSage200importType.Sage200Trans
                ' For sales, repeated header values need both sheet setting 7 to be true and tag
                ' 10 to be used in the template.
                HeaderValuesAreRepeated = a1SheetSettings.GetSettingA1(7, zA1SheetSettings.a1DataTypes.a1boolean, False) And templateStructure.TagIsUsed(10)
                ' Without the pro version the repeated-header behaviour is switched off, whatever
                ' the sheet setting says.
                If registration.isProVersion("Qty : Ignore 0 qty Transactions (PRO)") = False Then
                    registration.isProVersion("Qty : Ignore 0 qty Transactions (PRO)", True)
                    HeaderValuesAreRepeated = False
                End If


            Case Else
        End Select

        ' A failed sheet validation closes the status window and goes to ExitCleanUp.
        ' allowedToStart is still True at that point, so no next sheet is posted and no save is
        ' made.
        If transFunctions.CheckSheetValidation() = False Then
            windowManager.frmStatusClose()
            GoTo ExitCleanUp
        End If


        ' Excel column numbers of the debit, credit and amount tags; the checks below treat 0 as a
        ' tag that is not mapped.
        Dim Nominal1TagNumberCol As Long = 0
        Dim Nominal2TagNumberCol As Long = 0
        Dim NominalAmountColumn As Long = 0

        LastErrorPosition2 = "Import_Transaction stage 15"

        ' Header tags are validated before any per-type settings are read; a failure ends the
        ' import the same way as a failed sheet validation.
        If transHeaderMappings.validateHeaderTags() = False Then
            windowManager.frmStatusClose()
            GoTo ExitCleanUp
        End If

        LastErrorPosition2 = "Import_Transaction stage 20"


        ' Per-type setup: row markers, per-type settings, the message title, whether header values
        ' repeat on lines, the debtor tag and the evaluation cycle length. Receipts, sales,
        ' timesheets and expenses stop on a false startByGettingsSettings; nominal, cash and both
        ' adjustment types ignore its result.
        Select Case importType
            Case zSage200importType.Sage200TransReceipt
                rowStart = 3
                StartMarker2 = 4

                ' Goto Exitt rather than ExitCleanUp: with no line read, the end phase shows the
                ' "Nothing to Import" message and can still move on to the next sheet.
                If Sage200ReceiptsTrans.startByGettingsSettings() = False Then
                    GoTo Exitt
                End If


                debtorFromHeader = "Receipt Transaction"

                ' Receipts always treat header values as repeated, so after each row advance the
                ' receipt-specific skip logic further down runs.
                HeaderValuesAreRepeated = True
                DebtorTag = 5
                evaluingMax = 3

            Case zSage200importType.Sage200TransNom
                rowStart = 3
                StartMarker2 = 4

                Sage200NomTrans.startByGettingsSettings()

                debtorFromHeader = "Nominal Transaction"

                HeaderValuesAreRepeated = False
                ' Nominal lines are described either by a debit and a credit column or by a single
                ' signed amount column.
                Nominal1TagNumberCol = templateStructure.tagDefinitions.GetTagByID(zTagNo.TLDebit).ExcelColumnNo
                Nominal2TagNumberCol = templateStructure.tagDefinitions.GetTagByID(zTagNo.TLCredit).ExcelColumnNo
                NominalAmountColumn = templateStructure.tagDefinitions.GetTagByID(zTagNo.TLAmountCol).ExcelColumnNo

                ' Rejects a tag line that maps none of the three columns, since there would be no
                ' way to tell a blank line from a real one.
                If Nominal1TagNumberCol = 0 And Nominal2TagNumberCol = 0 And NominalAmountColumn = 0 Then
                    MsgBox("Tag line must include either " &
                           "TLDebit and TLCredit, or a TLAmount tag " &
                           "to specify the credits/Debits.", MsgBoxStyle.Critical, ApplicationName)
                    windowManager.frmStatusClose()
                    GoTo ExitCleanUp
                End If

                ' Rejects a debit column without a credit column, and the reverse; after this
                ' check both are mapped or neither is.
                If (Nominal1TagNumberCol <> 0 And Nominal2TagNumberCol = 0) Or
                    (Nominal1TagNumberCol = 0 And Nominal2TagNumberCol <> 0) Then
                    MsgBox("Tag line must include both " &
                           "TLDebit and TLCredit, if one of " &
                           "them is specified.", MsgBoxStyle.Critical, ApplicationName)
                    windowManager.frmStatusClose()
                    GoTo ExitCleanUp
                End If

                ' Because of the previous check, Not (debit = 0 Or credit = 0) here means both are
                ' mapped. For example, debit in column 5, credit in 6 and amount in 7 is rejected,
                ' while amount alone or debit and credit alone pass.
                If (NominalAmountColumn <> 0) And Not (Nominal1TagNumberCol = 0 Or Nominal2TagNumberCol = 0) Then
                    MsgBox("if you specify TLAmountCol Tag in Rag line you should not include TLDebit or TLCredit.", MsgBoxStyle.Critical, ApplicationName)
                    windowManager.frmStatusClose()
                    GoTo ExitCleanUp
                End If
                evaluingMax = 3

            Case zSage200importType.Sage200TransCash
                rowStart = 3
                StartMarker2 = 4
                Sage200CashTrans.startByGettingsSettings()
                debtorFromHeader = "Payment/Receipt Transaction"
                HeaderValuesAreRepeated = False
                ' Cash lines use only the amount column; the value is read here but not validated
                ' as it is for nominal.
                NominalAmountColumn = templateStructure.tagDefinitions.GetTagByID(zTagNo.TLAmountCol).ExcelColumnNo
                evaluingMax = 3
            Case zSage200importType.Sage200ProjAdj
                rowStart = 3
                StartMarker2 = 4
                Sage200ProjectsTrans.startByGettingsSettings()
                debtorFromHeader = "Project Adjustment Transaction"
                HeaderValuesAreRepeated = False
                ' Project adjustments use project debit and credit tags in the debit and credit
                ' slots, checked by the same three rules as nominal.
                Nominal1TagNumberCol = templateStructure.tagDefinitions.GetTagByID(zTagNo.Projdebitcol).ExcelColumnNo
                Nominal2TagNumberCol = templateStructure.tagDefinitions.GetTagByID(zTagNo.Projcreditrcol).ExcelColumnNo
                NominalAmountColumn = templateStructure.tagDefinitions.GetTagByID(zTagNo.TLAmountCol).ExcelColumnNo

                If Nominal1TagNumberCol = 0 And Nominal2TagNumberCol = 0 And NominalAmountColumn = 0 Then
                    MsgBox("Tag line must include either " &
                           "TLDebit and TLCredit, or a TLAmount tag " &
                           "to specify the credits/Debits.", MsgBoxStyle.Critical, ApplicationName)
                    windowManager.frmStatusClose()
                    GoTo ExitCleanUp
                End If

                If (Nominal1TagNumberCol <> 0 And Nominal2TagNumberCol = 0) Or
                    (Nominal1TagNumberCol = 0 And Nominal2TagNumberCol <> 0) Then
                    MsgBox("Tag line must include both " &
                           "TLDebit and TLCredit, if one of " &
                           "them is specified.", MsgBoxStyle.Critical, ApplicationName)
                    windowManager.frmStatusClose()
                    GoTo ExitCleanUp
                End If

                If (NominalAmountColumn <> 0) And Not (Nominal1TagNumberCol = 0 Or Nominal2TagNumberCol = 0) Then
                    MsgBox("if you specify TLAmountCol Tag in Rag line you should not include TLDebit or TLCredit.", MsgBoxStyle.Critical, ApplicationName)
                    windowManager.frmStatusClose()
                    GoTo ExitCleanUp
                End If
                evaluingMax = 3
                ' When a nominal code column is mapped, the projects object is told so and that
                ' column becomes the secondary end-of-file column.
                Sage200ProjectsTrans.SW_NominalColumnIsMapped = False
                If templateStructure.TagIsUsed(zTagNo.TLNominalCode) Then
                    Sage200ProjectsTrans.SW_NominalColumnIsMapped = True
                    templateStructure.SecondaryColumnEOFNo = templateStructure.tagDefinitions.GetTagByID(zTagNo.TLNominalCode).ExcelColumnNo
                End If

            Case zSage200importType.Sage200TransAdj
                rowStart = 3
                StartMarker2 = 4
                Sage200JournalTrans.startByGettingsSettings()
                debtorFromHeader = "Adjustment Transaction"
                HeaderValuesAreRepeated = True
                DebtorTag = 10
                ' Adjustments use a cycle of 6, so only every sixth processed row is marked while
                ' evaluating.
                evaluingMax = 6
            Case zSage200importType.Sage200Trans
                rowStart = 80  'changed from 50 10/05/2019 due to adittional tags.
                StartMarker2 = 78  'changed from 48

                ' Unlike the nominal and cash branches, a false result here ends setup and goes
                ' straight to the end phase.
                If Sage200Transactions.startByGettingsSettings() = False Then
                    GoTo Exitt
                End If

                debtorFromHeader = "Sales Transaction"
                DebtorTag = 10
                evaluingMax = 5

                ' Sales need TLDesc or TLStock to find the end of the sheet. TLDesc alone becomes
                ' the main end-of-file column; with TLStock present, TLDesc, if used, becomes the
                ' secondary one.
                If templateStructure.TagIsUsed(zTagNo.TLStock) = False Then
                    If templateStructure.TagIsUsed(zTagNo.TLDesc) = False Then
                        MsgBox("You must specify tag " & "TLDesc" & " OR " & "TLStock" & " in order to import.  These are then used to detect the end of the sheet.", MsgBoxStyle.Critical, ApplicationName)
                        GoTo Exitt
                    End If
                    templateStructure.MainColumnEOFNo = templateStructure.tagDefinitions.GetTagByID(zTagNo.TLDesc).ExcelColumnNo
                Else
                    If templateStructure.TagIsUsed(zTagNo.TLDesc) Then
                        'was the main tag but TLStock takes that role now
                        templateStructure.SecondaryColumnEOFNo = templateStructure.tagDefinitions.GetTagByID(zTagNo.TLDesc).ExcelColumnNo
                    End If
                End If

            ' Timesheets do not repeat header values and confirm every line as it is read, further
            ' down.
            Case zSage200importType.Sage200projTime
                rowStart = 3
                StartMarker2 = 4

                If Sage200TimeSheet.startByGettingsSettings() = False Then
                    GoTo Exitt
                End If

                debtorFromHeader = "TimeSheet Transaction"
                HeaderValuesAreRepeated = False
                DebtorTag = 10
                evaluingMax = 6
            Case zSage200importType.Sage200projExp
                rowStart = 3
                StartMarker2 = 4

                If Sage200Expense.startByGettingsSettings() = False Then
                    GoTo Exitt
                End If

                debtorFromHeader = "Expense Transaction"
                HeaderValuesAreRepeated = False
                DebtorTag = 10
                evaluingMax = 6
            ' This type gets no setup, so rowStart and StartMarker2 stay 0 and none of the
            ' per-type calls below do anything for it.
            Case zSage200importType.Sage200projExpItem

        End Select


        LastErrorPosition2 = "Import_Transaction stage 30"

        LastErrorPosition2 = "RowGetEOFText "


        ' Starts row processing so that tag 1 of the first data row can be read for the POSTED
        ' test.
        templateStructure.RowImportStartProcess()

        Dim TestRawLine As String

        TestRawLine = templateStructure.TagRowImportGet(1)


        ' Skips already-posted rows, which carry "POSTED" at the start of tag 1. If every
        ' remaining row is posted, the jump to Exitt finds no lines and shows the "Nothing to
        ' Import" message.
        Do While Left(TestRawLine, 6) = "POSTED"
            If Not templateStructure.RowImportNext() Then
                GoTo Exitt
            End If
            TestRawLine = templateStructure.TagRowImportGet(1)
        Loop

        ' The end-of-file text of the first unposted row; the loop stops through
        ' ShouldCarryOnProcessing and skips row work while this is empty.
        Dim EOFText As String = templateStructure.RowGetEOFText()

        LastErrorPosition2 = "Import_Transaction stage 40"

        Dim importingFromCurrentRow As Boolean
        ' One pass per sheet row: process the row if it qualifies, advance, confirm the gathered
        ' transaction if the header changed, skip rows that hold no data, then refresh EOFText.
        Do While transFunctions.ShouldCarryOnProcessing(EOFText, StartMarker2)

            LastErrorPosition2 = "Import_Transaction stage 100 line " & Count

            ' The status line shows the row count, the current end-of-file text and the running
            ' counts from the shared status object.
            windowManager.frmStatusUpdate("Reading Line:" & Count & " " & EOFText, "Add:" & AllModeTrans.Count_Add & " , Update:" & AllModeTrans.Count_Update & ", Warnings:" & templateStructure.WarningCount & " Errors:" & AllModeTrans.Count_Error)

            ' Rows that ShouldProcessLine rejects or that have no end-of-file text are not
            ' imported, but the loop still advances past them below.
            If transFunctions.ShouldProcessLine() And EOFText <> "" Then

                LastErrorPosition2 = "Import_Transaction stage 110 line " & Count

                templateStructure.RowImportStartProcess()

                ' Count_line is only incremented after a line is imported and is not reset in this
                ' method, so this header read runs until the first non-blank line is taken. Later
                ' transactions are started by the header-change block after the row advance.
                If AllModeTrans.Count_line = 0 Then

                    ' Clears the new-transaction flag on the shared status and resets the row's
                    ' transaction state before the per-type header is read.
                    AllModeTrans.resetCauseNewTransaction()
                    templateStructure.RowImportPOSTTRANSResetTransaction()

                    Select Case importType
                        Case zSage200importType.Sage200TransReceipt
                            Sage200ReceiptsTrans.StartTransaction()
                            If Sage200ReceiptsTrans.ImportHeaderValues(AllModeTrans) = False Then
                                GoTo ExitCleanUp
                            End If

                        Case zSage200importType.Sage200TransNom
                            Sage200NomTrans.StartTransaction()
                            If Sage200NomTrans.ImportHeaderValues(AllModeTrans) = False Then
                                GoTo ExitCleanUp
                            End If

                            ' The posting type is captured each time a header is read and later
                            ' used as part of the usage-statistics key.
                            PostingTypeToUsage = Sage200NomTrans.PostingTypeToUsage

                            If Sage200NomTrans.ImportOverideHeaderonLines() = False Then
                                GoTo ExitCleanUp
                            End If

                        Case zSage200importType.Sage200TransCash
                            Sage200CashTrans.StartTransaction()
                            If Sage200CashTrans.ImportHeaderValues(AllModeTrans) = False Then
                                GoTo ExitCleanUp
                            End If

                            PostingTypeToUsage = Sage200CashTrans.PostingTypeToUsage

                            If Sage200CashTrans.ImportOverideHeaderonLines() = False Then
                                GoTo ExitCleanUp
                            End If

                        Case zSage200importType.Sage200ProjAdj
                            Sage200ProjectsTrans.StartTransaction()
                            If Sage200ProjectsTrans.ImportHeaderValues(AllModeTrans) = False Then
                                GoTo ExitCleanUp
                            End If

                            PostingTypeToUsage = Sage200ProjectsTrans.PostingTypeToUsage

                            If Sage200ProjectsTrans.ImportOverideHeaderonLines() = False Then
                                GoTo ExitCleanUp
                            End If

                        Case zSage200importType.Sage200TransAdj
                            ' Adjustments, sales, timesheets and expenses validate header values
                            ' here instead of importing them from repeated lines.
                            Sage200JournalTrans.StartTransaction()
                            'Adj Does not look for repeated header values.
                            If Sage200JournalTrans.ValidateHeaderValues(AllModeTrans) = False Then
                                GoTo ExitCleanUp
                            End If

                            PostingTypeToUsage = Sage200JournalTrans.PostingTypeToUsage

                            If Sage200JournalTrans.ImportOverideHeaderonLines() = False Then
                                GoTo ExitCleanUp
                            End If

                        Case zSage200importType.Sage200Trans
                            Sage200Transactions.StartTransaction()
                            If Sage200Transactions.ValidateHeaderValues(AllModeTrans) = False Then
                                GoTo ExitCleanUp
                            End If

                            PostingTypeToUsage = Sage200Transactions.PostingTypeToUsage

                            ' Sales, timesheets and expenses read the header through
                            ' transFunctions; any failure ends the import without a final
                            ' confirmation.
                            If transFunctions.ImportHeaderReadFirstTime = False Then
                                GoTo ExitCleanUp
                            End If

                        Case zSage200importType.Sage200projTime
                            Sage200TimeSheet.StartTransaction()
                            If Sage200TimeSheet.ValidateHeaderValues(AllModeTrans) = False Then
                                GoTo ExitCleanUp
                            End If

                            PostingTypeToUsage = Sage200TimeSheet.PostingTypeToUsage

                            If transFunctions.ImportHeaderReadFirstTime = False Then
                                GoTo ExitCleanUp
                            End If

                        Case zSage200importType.Sage200projExp
                            Sage200Expense.StartTransaction()
                            If Sage200Expense.ValidateHeaderValues(AllModeTrans) = False Then
                                GoTo ExitCleanUp
                            End If

                            PostingTypeToUsage = Sage200Expense.PostingTypeToUsage

                            If transFunctions.ImportHeaderReadFirstTime = False Then
                                GoTo ExitCleanUp
                            End If


                        Case zSage200importType.Sage200projExpItem


                    End Select

                End If

                LastErrorPosition2 = "Import_Transaction stage 120 line " & Count
                ' Decides whether the current row is a real line; only such rows are imported and
                ' counted.
                Dim NotBlankLineFound As Boolean = False
                Select Case importType
                    Case zSage200importType.Sage200TransReceipt
                        NotBlankLineFound = Sage200ReceiptsTrans.shouldIncludeLine()
                    Case zSage200importType.Sage200TransNom
                        ' With an amount column, a non-zero amount marks a line. Otherwise a
                        ' non-zero debit or, failing that, a non-zero credit marks it: debit 0 and
                        ' credit 12.50 counts as a line, while both 0 does not.
                        If NominalAmountColumn > 0 Then

                            Dim nomAmount As Double = templateStructure.TagRowImportGet(zTagNo.TLAmountCol)
                            If nomAmount <> 0.0 Then
                                NotBlankLineFound = True
                            End If

                        Else
                            Dim nomDebitCredit As Double = templateStructure.TagRowImportGet(zTagNo.TLDebit)
                            If nomDebitCredit <> 0.0 Then
                                NotBlankLineFound = True
                            Else
                                nomDebitCredit = templateStructure.TagRowImportGet(zTagNo.TLCredit)
                                If nomDebitCredit <> 0.0 Then
                                    NotBlankLineFound = True
                                End If
                            End If
                        End If

                    ' Same test as nominal but using the project debit and credit tags when there
                    ' is no amount column.
                    Case zSage200importType.Sage200ProjAdj
                        'columns Nominal1TagNumberCol and Nominal2TagNumberCol represents project tags 
                        If NominalAmountColumn > 0 Then

                            Dim projAmount As Double = templateStructure.TagRowImportGet(zTagNo.TLAmountCol)
                            If projAmount <> 0.0 Then
                                NotBlankLineFound = True
                            End If

                        Else
                            Dim projDebitCredit As Double = templateStructure.TagRowImportGet(zTagNo.Projdebitcol)
                            If projDebitCredit <> 0.0 Then
                                NotBlankLineFound = True
                            Else
                                projDebitCredit = templateStructure.TagRowImportGet(zTagNo.Projcreditrcol)
                                If projDebitCredit <> 0.0 Then
                                    NotBlankLineFound = True
                                End If
                            End If
                        End If
                    Case Else
                        ' For the remaining types with repeated headers, a line is real only when
                        ' the debtor tag's value converts to a non-zero number; without repeated
                        ' headers every processed row is taken.
                        If HeaderValuesAreRepeated Then
                            Dim repeatedValue As Double = templateStructure.TagRowImportGet(DebtorTag)
                            If repeatedValue <> 0.0 Then
                                NotBlankLineFound = True
                            End If
                        Else
                            'Add every line exept for blank ones.
                            NotBlankLineFound = True
                        End If

                End Select

                LastErrorPosition2 = "Import_Transaction stage 120 line " & Count

                ' The evaluation cycle runs before the blank-line result is used, so blank rows
                ' also use up places in the cycle.
                importingFromCurrentRow = False
                If evaluating Then
                    If evaluatingCount = 1 Then
                        importingFromCurrentRow = True
                        evaluatingCount = evaluingMax
                    Else
                        evaluatingCount -= 1
                    End If
                End If

                LastErrorPosition2 = "Import_Transaction stage 130 line " & Count

                If NotBlankLineFound Then

                    'Load the current lines into the Current TRansaction.
                    Select Case importType
                        Case zSage200importType.Sage200TransReceipt
                            ' For receipts a marked row is still imported, then the evaluation
                            ' message stops the import through ExitCleanUp, so the pending
                            ' transaction is not confirmed by the end phase.
                            If Sage200ReceiptsTrans.Import_Line(AllModeTrans, importingFromCurrentRow) = False Then
                                GoTo ExitCleanUp
                            End If
                            If importingFromCurrentRow = True Then
                                MsgBox("On Evaluation...", MsgBoxStyle.Critical, ApplicationName)
                                GoTo ExitCleanUp
                            End If
                        Case zSage200importType.Sage200TransNom
                            If Sage200NomTrans.Import_Line(AllModeTrans, importingFromCurrentRow) = False Then
                                GoTo ExitCleanUp
                            End If
                        Case zSage200importType.Sage200TransCash
                            If Sage200CashTrans.Import_Line(AllModeTrans, importingFromCurrentRow) = False Then
                                GoTo ExitCleanUp
                            End If
                        Case zSage200importType.Sage200ProjAdj
                            If Sage200ProjectsTrans.Import_Line(AllModeTrans, importingFromCurrentRow) = False Then
                                GoTo ExitCleanUp
                            End If
                        Case zSage200importType.Sage200TransAdj
                            If Sage200JournalTrans.Import_Line(AllModeTrans, importingFromCurrentRow) = False Then
                                GoTo ExitCleanUp
                            End If
                        Case zSage200importType.Sage200Trans
                            If Sage200Transactions.Import_Line(AllModeTrans, importingFromCurrentRow) = False Then
                                GoTo ExitCleanUp
                            End If
                        Case zSage200importType.Sage200projTime
                            If Sage200TimeSheet.Import_Line(AllModeTrans, importingFromCurrentRow) = False Then
                                GoTo ExitCleanUp
                            End If

                            'save timesheet
                            If Sage200TimeSheet.validateAndConfirm(AllModeTrans, EvaluationMsg) = False Then
                                GoTo ExitCleanUp
                            End If


                        Case zSage200importType.Sage200projExp
                            If Sage200Expense.Import_Line(AllModeTrans, importingFromCurrentRow) = False Then
                                GoTo ExitCleanUp
                            End If
                        Case zSage200importType.Sage200projExpItem

                    End Select

                    ' Count_line is cumulative across transactions and is used as the row suffix:
                    ' the third imported line is ended with "_3".
                    AllModeTrans.Count_line += 1
                    Select Case importType
                        Case zSage200importType.Sage200projTime
                            'done elsewhere due to empty line before footer.
                        Case Else
                            templateStructure.RowImportPOSTTRANSEndRowProcess("_" & AllModeTrans.Count_line)
                    End Select

                End If

            End If

            LastErrorPosition2 = "Import_Transaction stage 140 line " & Count

            ' Stopping from the status window leaves the loop normally, so the end phase still
            ' confirms what has been gathered.
            If windowManager.frmStatusIsStop() Then
                Exit Do
            End If

            ' When there is no next row, Exit Do falls through to Exitt just as the GoTo jumps
            ' elsewhere do.
            If Not templateStructure.RowImportNext() Then
                Exit Do
            End If


            LastErrorPosition2 = "Import_Transaction stage 150 line. " & Count

            ' Now on the next row: if its header or override values differ from the current
            ' transaction, or the force-new check fires, the lines gathered so far are confirmed
            ' and a new transaction starts. A failed confirmation ends the import.
            Select Case importType
                Case zSage200importType.Sage200TransReceipt
                    'New trans
                    If Sage200ReceiptsTrans.Import_ReadOverideHeaderValuesHaveChanged Then

                        If Sage200ReceiptsTrans.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg) = False Then
                            GoTo ExitCleanUp
                        End If

                        Sage200ReceiptsTrans.StartTransaction()

                    End If

                Case zSage200importType.Sage200TransNom

                    ' Nominal and project adjustments ask their own object whether header values
                    ' changed; cash, adjustments, sales and expenses ask transFunctions.
                    If Sage200NomTrans.Import_ReadOverideHeaderValuesHaveChanged Or transFunctions.shouldForceNewTransaction(zImportCols.ProjLineNotes) Then

                        If Sage200NomTrans.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg) = False Then
                            GoTo ExitCleanUp
                        End If

                        Sage200NomTrans.StartTransaction()
                        'we should no longer be ready for a new transaction. therefore clear this flag in line object. 
                        AllModeTrans.resetCauseNewTransaction()

                    End If
                Case zSage200importType.Sage200TransCash

                    If transFunctions.Import_ReadOverideHeaderValuesHaveChanged Or transFunctions.shouldForceNewTransaction(zImportCols.ProjLineNotes) Then

                        If Sage200CashTrans.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg) = False Then
                            GoTo ExitCleanUp
                        End If

                        Sage200CashTrans.StartTransaction()
                        'we should no longer be ready for a new transaction. therefore clear this flag in line object. 
                        AllModeTrans.resetCauseNewTransaction()

                    End If

                Case zSage200importType.Sage200ProjAdj

                    If Sage200ProjectsTrans.Import_ReadOverideHeaderValuesHaveChanged Or transFunctions.shouldForceNewTransaction(zImportCols.ProjLineNotes) Then

                        If Sage200ProjectsTrans.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg) = False Then
                            GoTo ExitCleanUp
                        End If

                        Sage200ProjectsTrans.StartTransaction()
                        'we should no longer be ready for a new transaction. therefore clear this flag in line object. 
                        AllModeTrans.resetCauseNewTransaction()

                    End If


                Case zSage200importType.Sage200TransAdj

                    If transFunctions.Import_ReadOverideHeaderValuesHaveChanged Or transFunctions.shouldForceNewTransaction(zImportCols.ProjLineNotes) Then

                        If Sage200JournalTrans.validateAndConfirm(AllModeTrans, EvaluationMsg) = False Then
                            GoTo ExitCleanUp
                        End If


                        Sage200JournalTrans.StartTransaction()
                        'we should no longer be ready for a new transaction. therefore clear this flag in line object. 
                        AllModeTrans.resetCauseNewTransaction()

                    End If
                Case zSage200importType.Sage200Trans
                    ' Sales combine the project description and line notes column values with a
                    ' bitwise Or into one argument for the force-new check.
                    If transFunctions.Import_ReadOverideHeaderValuesHaveChanged Or transFunctions.shouldForceNewTransaction(zImportCols.ProjDescrip Or zImportCols.LineNotes) Then

                        If Sage200Transactions.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg) = False Then
                            GoTo ExitCleanUp
                        End If

                        Sage200Transactions.StartTransaction()

                        'we should no longer be ready for a new transaction. therefore clear this flag in line object.
                        AllModeTrans.resetCauseNewTransaction()

                    End If

                Case zSage200importType.Sage200projTime
                    'skip OverideHeaderValuesHaveChanged check as all Debtors have the samedummy.

                Case zSage200importType.Sage200projExp
                    If transFunctions.Import_ReadOverideHeaderValuesHaveChanged Or transFunctions.shouldForceNewTransaction(zImportCols.ProjLineNotes) Then

                        If Sage200Expense.validateAndConfirm(AllModeTrans, EvaluationMsg) = False Then
                            GoTo ExitCleanUp
                        End If

                        Sage200Expense.StartTransaction()

                        'we should no longer be ready for a new transaction. therefore clear this flag in line object.
                        AllModeTrans.resetCauseNewTransaction()

                    End If

                Case zSage200importType.Sage200projExpItem

            End Select

            LastErrorPosition2 = "Import_Transaction stage 160 line " & Count

            'test for End of Transactions:
            If templateStructure.TagIsUsed(rowStart) Then
                ' Skips rows for which the value of the tag numbered rowStart is true; running out
                ' of rows goes to Exitt and confirms what is pending.
                Do While templateStructure.TagRowImportGet(rowStart)
                    If Not templateStructure.RowImportNext() Then
                        GoTo Exitt
                    End If
                Loop
            End If


            ' Used as a retry block: Continue Do re-runs the checks on the next row, and reaching
            ' Exit Do at the bottom leaves the cursor where the outer loop should carry on.
            ' Nothing in it runs unless header values repeat.
            Do
                LastErrorPosition2 = "Import_Transaction stage 170 line " & Count

                If HeaderValuesAreRepeated Then

                    LastErrorPosition2 = "Import_Transaction stage 180 row " & templateStructure.RowCurrent


                    Select Case importType
                        Case zSage200importType.Sage200TransReceipt
                            ' Net, reference and tag 1 are read from the current row before it is
                            ' advanced, so each test below is about the row just left.
                            Dim Net As Double = templateStructure.TagRowImportGet(zTagNo.TLNet)
                            Dim Reference As String = templateStructure.TagRowImportGet(zTagNo.TLRef)

                            TestRawLine = templateStructure.TagRowImportGet(1)
                            If Not templateStructure.RowImportNext() Then
                                ' At the last row, a POSTED or empty row ends the import, while a
                                ' real receipt makes the block step back onto it.
                                If Left(TestRawLine, 6) = "POSTED" Or (Reference = "" And Net = 0) Then
                                    GoTo Exitt
                                End If
                                ' The sheet's last row holds a receipt: step back onto it so the
                                ' outer loop imports it.
                                templateStructure.RowCurrent -= 1
                                Exit Do
                            End If

                            'rowNotPosted
                            If Left(TestRawLine, 6) = "POSTED" Then
                                Continue Do
                            End If

                            'test for End of Transactions:
                            If Reference = "" And Net = 0 Then
                                Continue Do
                            Else
                                templateStructure.RowCurrent -= 1

                            End If
                        Case zSage200importType.Sage200projTime
                            Dim debtorValue As Object = templateStructure.TagRowImportGet(DebtorTag)
                            ' For timesheets and expenses, an empty debtor value ends the import
                            ' and goes to the end phase.
                            If debtorValue = "" Then
                                GoTo Exitt
                            End If
                        Case zSage200importType.Sage200projExp
                            Dim debtorValue As Object = templateStructure.TagRowImportGet(DebtorTag)
                            If debtorValue = "" Then
                                GoTo Exitt
                            End If



                        Case Else

                            Dim repeatedLineValue As Double = templateStructure.TagRowImportGet(DebtorTag)
                            ' A debtor value of 0 means a row with no line. The block moves to the
                            ' next row and keeps skipping while the header stays the same; when
                            ' the header changes, or for any other type, it steps back one row
                            ' before leaving.
                            If repeatedLineValue = 0.0 Then

                                If Not templateStructure.RowImportNext() Then
                                    GoTo Exitt
                                End If

                                'test for End of Transactions:

                                Select Case importType


                                    Case zSage200importType.Sage200TransNom

                                        If Sage200NomTrans.Import_ReadOverideHeaderValuesHaveChanged = False Then

                                            Continue Do
                                        End If

                                    Case zSage200importType.Sage200TransCash

                                        If transFunctions.Import_ReadOverideHeaderValuesHaveChanged = False Then

                                            Continue Do
                                        End If

                                    Case zSage200importType.Sage200TransAdj

                                        If transFunctions.Import_ReadOverideHeaderValuesHaveChanged = False Then

                                            Continue Do

                                        End If

                                    Case zSage200importType.Sage200Trans

                                        If transFunctions.Import_ReadOverideHeaderValuesHaveChanged = False Then

                                            Continue Do

                                        End If
                                End Select

                                templateStructure.RowCurrent -= 1

                            End If

                    End Select

                End If

                Exit Do
            Loop

            LastErrorPosition2 = "Import_Transaction stage 190"

            ' Refreshed on whatever row the skip logic left current, since the loop condition and
            ' the row test both depend on it.
            EOFText = templateStructure.RowGetEOFText

            Count += 1

        Loop

' Reached by falling out of the loop or by a GoTo when rows run out; pending lines are confirmed
' here.
Exitt:
        LastErrorPosition2 = "Import_Transaction stage 200"

        windowManager.frmStatusClose()

        ' Ends row processing before any confirmation or message box.
        templateStructure.RowImportEndProcess()

        LastErrorPosition2 = "Import_Transaction stage 210"

        Dim ImportSuccess As Boolean = False

        ' Confirms the transaction still open after the last row. Timesheets were confirmed line
        ' by line, so they count as successful; the expense-item type leaves ImportSuccess False.
        If AllModeTrans.Count_line > 0 Then


            Select Case importType
                Case zSage200importType.Sage200TransReceipt
                    ImportSuccess = Sage200ReceiptsTrans.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg)
                Case zSage200importType.Sage200TransNom

                    ImportSuccess = Sage200NomTrans.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg)
                Case zSage200importType.Sage200TransCash
                    ImportSuccess = Sage200CashTrans.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg)


                Case zSage200importType.Sage200ProjAdj
                    ImportSuccess = Sage200ProjectsTrans.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg)


                Case zSage200importType.Sage200TransAdj

                    ImportSuccess = Sage200JournalTrans.validateAndConfirm(AllModeTrans, EvaluationMsg)

                Case zSage200importType.Sage200Trans
                    ImportSuccess = Sage200Transactions.validateAndConfirm(AllModeTrans, reloadDebtors, EvaluationMsg)
                Case zSage200importType.Sage200projTime
                    ImportSuccess = True


                Case zSage200importType.Sage200projExp
                    ImportSuccess = Sage200Expense.validateAndConfirm(AllModeTrans, EvaluationMsg)

                Case zSage200importType.Sage200projExpItem

            End Select

        Else
            ' The message names the end-of-file tag and its column letter, since an empty value in
            ' that column is one way to read no rows.
            MsgBox("Nothing to Import... All POSTED or nothing in " & templateStructure.tagDefinitions.GetTagByID(templateStructure.tagDefinitions.EOFTagNumberID).PostransName & " column " & templateStructure.tagDefinitions.GetTagByID(templateStructure.tagDefinitions.EOFTagNumberID).ExcelColumnLetter, MsgBoxStyle.Information, ApplicationName)

        End If

        LastErrorPosition2 = "Import_Transaction stage 220"

        Dim InsertedMSG As String
        ' Reopens the accounting connection if any confirmation asked for the debtors to be
        ' reloaded.
        If reloadDebtors Then
            Globals.acc.CloseAndOpenAgain()
        End If

        ' With 1 line read and 4 transactions posted this builds "Read 1 line, Posted 4
        ' transactions ", choosing singular or plural for each count.
        InsertedMSG = "Read " & AllModeTrans.Count_line
        If AllModeTrans.Count_line = 1 Then
            InsertedMSG = InsertedMSG & " line" & ", Posted "
        Else
            InsertedMSG = InsertedMSG & " lines" & ", Posted "
        End If
        If AllModeTrans.Count_Update = 1 Then
            InsertedMSG = InsertedMSG & AllModeTrans.Count_Update & " transaction "
        Else
            InsertedMSG = InsertedMSG & AllModeTrans.Count_Update & " transactions "
        End If

        ' Puts the selection back on the first data row, column 1, before the result message is
        ' shown.
        excelHelper.ActiveSheetSelectCellRef(templateStructure.PostTrans_DataStartRow, 1)

        If ImportSuccess Then

            LastErrorPosition2 = "Import_Transaction stage 230"

            ' Errors always produce a critical message; a clean run shows its summary only when
            ' not posting silently, then runs the after-import action if the header maps a
            ' file-output cell.
            If AllModeTrans.Count_Error > 0 Then
                MsgBox(InsertedMSG & " and " & AllModeTrans.Count_Error & " errors.", MsgBoxStyle.Critical, "Import " & debtorFromHeader)
            Else

                If SW_PostAllSilently = False Then
                    MsgBox(InsertedMSG, MsgBoxStyle.Information, "Import " & debtorFromHeader)
                End If

                'launch afterimprt action if sheet has one.
                Dim fileOutPutByHeader As String = transHeaderMappings.GetHeaderCellRefByTagID(zTagNo.zFileOutPutByHeader)
                If fileOutPutByHeader <> "" Then
                    Dim Ai As New zfileImport
                    Ai.anyThingToDoAfterImport()
                    Ai = Nothing
                End If

            End If

            LastErrorPosition2 = "Import_Transaction stage 240"

            ' Usage is only recorded for a successful import, keyed on the upper-cased current
            ' cell and posting type and counting updated transactions.
            Dim useStats As New zUseStats(settings.NetWorkDirectory, registrationV2.LicenseID)

            useStats.postUseage(UCase(templateStructControl.GetCurrentAlCell & "_" & PostingTypeToUsage), AllModeTrans.Count_Update, 0, 0)
            useStats = Nothing

        End If

        ' Marks that the end phase was reached; a GoTo ExitCleanUp from earlier keeps it True,
        ' which blocks the next-sheet and save step below.
        allowedToStart = False

        ' Only receipts offer the debtors list when there were errors.
        If AllModeTrans.Count_Error <> 0 Then
            Select Case importType
                Case zSage200importType.Sage200TransReceipt
                    If MsgBox("Matching errors occured." & vbCrLf & vbCrLf & "Open Debtors list for analysis?" & vbCrLf & vbCrLf & "This may help diagnose matching problems...", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ApplicationName) = MsgBoxResult.Yes Then
                        Sage200receiptsMatcher.writeAndShowDebtors()
                    End If
            End Select
        End If

' Reached from early failures and after the end phase; it releases four of the per-type objects.
ExitCleanUp:
        LastErrorPosition2 = "Import_Transaction stage 250"

        Sage200NomTrans = Nothing
        Sage200CashTrans = Nothing
        Sage200JournalTrans = Nothing
        Sage200TimeSheet = Nothing

        ' Posts the next sheet, or saves when there is none, only after an error-free run that
        ' reached the end phase.
        If AllModeTrans.Count_Error = 0 And Not allowedToStart Then

            If Not PostNextSheetIfNeedBe() Then
                TransactionSaveIfNeedBe()
            End If

        End If

        LastErrorPosition2 = "Import_Transaction stage 260"

        ' Every path through the method ends here, so the company change is undone even after an
        ' early failure.
        acc.UnchangeComany()

        LastErrorPosition2 = "Import_Transaction DONE"


    End Sub


End Class
