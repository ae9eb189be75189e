' Imports expense claim rows from the active worksheet and posts them as a single expense claim
' through SageLine200projectExpensePost. The caller first runs startByGettingsSettings to check
' the template and set the summary and tax-override switches. It then runs StartTransaction to
' reset state, ValidateHeaderValues to switch company and read the header cells, Import_Line once
' per sheet row, and finally validateAndConfirm, which shows an optional summary and calls
' PostTransaction. The header lives in transHeader and rows collect in transLines, and all these
' calls share both. Most row problems are recorded on the line instead of stopping the run, and
' results are written back into the sheet's posted column.
Imports PostTrans200obj.zTransactionFunctions
Imports Sage.Accounting.Expense
Imports Sage.Accounting.BatchProcessing
Imports Sage.Accounting.ExpenseSubmission
Imports Sage.Common.Enumeration
Imports Sage.Accounting.SmartForms
Imports System
Imports Sage.ObjectStore
Imports Sage.Accounting
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Sage.ObjectStore.Builder.Utilities
Imports Sage.Accounting.PersistentObjects
Public Class Sage200Import_TransExpense

    ''' <summary>
    ''' Used in this class for the transaction date check in ValidateHeaderValues.
    ''' </summary>
    Private transFunctions As New zTransactionFunctions
    Private importType As zSage200importType

    ''' <summary>
    ''' The summary treats header status 2 as Submitted, which matches the Submitted value here; any
    ''' other status is shown as Saved.
    ''' </summary>
    Enum targetExpStatusRec
        [none] = -1
        [Draft] = 0
        [Saved] = 1
        [Submitted] = 2
        [Rejected] = 3
        [Authorised] = 4
        [Posted] = 5
        [Complete] = 6
    End Enum

    ''' <summary>
    ''' Stores the import type supplied by the caller.
    ''' </summary>
    Public Sub New(_importType As zSage200importType)
        importType = _importType
    End Sub

    'tranHeader
 
    Public Class transHeaderObj
        ''' <summary>
        ''' Header values for one claim. PeHDate starts at 1 Jan 1900, and ValidateHeaderValues
        ''' treats any date not later than that as no date given.
        ''' </summary>
        Public PeHWorksNumber As String = ""
        Public WorksNumberName As String = "" 'CN
        Public PeHReferance As String = ""
        Public PeHChequeNo As String = ""
        Public PeHDate As Date = DateSerial(1900, 1, 1)
        Public PeHProjectCode As String = ""
        Public PeHCurrency As String = ""
        ''' <summary>
        ''' Passed unchanged to the posting header; the confirmation summary shows 2 as Submitted
        ''' and every other value as Saved.
        ''' </summary>
        Public PeHStatus As Long = 0
        ''' <summary>
        ''' Raised by one on every AddErrorToRow call across all lines of the claim; any non-zero
        ''' value puts the error notice into the confirmation step.
        ''' </summary>
        Public ErrorCount As Long = 0
    End Class

    'tranlines
    Public Class transLinesObj
        ''' <summary>
        ''' Values for one sheet row, plus the row number and error text used to report back into
        ''' the sheet.
        ''' </summary>
        Public PeHProjectCode As String = ""
        Public PeProjectItem As String = ""
        Public PePhaseFilter As String = ""
        Public PeExpenseGroup As String = ""
        Public PeExpenseItem As String = ""
        ''' <summary>
        ''' Import_Line overwrites this default with the header date as soon as it creates the line,
        ''' so Today only survives on objects built elsewhere.
        ''' </summary>
        Public PeExpDate As Date = Sage.Common.Clock.Today
        Public PeNarative As String = ""
        ''' <summary>
        ''' Import_Line also turns a quantity of 0 back into 1 after reading the row.
        ''' </summary>
        Public PeQty As Double = 1
        ''' <summary>
        ''' Gross, net and manual tax start at -1 and keep that value unless a mapped column
        ''' supplies one or validateAndConfirm derives them from a unit rate. They are copied to the
        ''' posting line as they stand.
        ''' </summary>
        Public PeGross As Double = -1
        Public PeNet As Double = -1
        Public PeManTax As Double = -1
        Public PeReceiptAtt As Boolean = True
        ''' <summary>
        ''' Both rates are passed to the expense item validation call and are read later by
        ''' validateAndConfirm, which derives amounts whenever the unit rate is above zero.
        ''' </summary>
        Public ExpenseItemUnitRate As Double = 0
        Public ExpenseItemTaxRate As Double = 0
        '
        'ErrorChecking RowErrorText 
        Public RowNumber As Integer = 0
        ''' <summary>
        ''' AddErrorToRow joins several messages with ", " and sets RowHasError on the first one.
        ''' </summary>
        Public RowErrorText As String = ""
        Public RowHasError As Boolean = False
    End Class

    'CREATE new 200 objects
    Dim transHeader As transHeaderObj
    ''' <summary>
    ''' Keys come from transLineCount. That counter is not reset in StartTransaction, so keys keep
    ''' rising across claims; because the dictionary is cleared, they never collide.
    ''' </summary>
    Dim transLines As New Dictionary(Of Long, transLinesObj)
    Dim transLineCount As Long = 0 '<< used to count lineds in transLines 
    ''' <summary>
    ''' Recreated at the start of validateAndConfirm; PostTransaction builds its own local posting
    ''' object.
    ''' </summary>
    Dim expensePostLine As SageLine200projectExpensePost
    ''' <summary>
    ''' The row currently being built by Import_Line, replaced with a new object on every call.
    ''' </summary>
    Dim line As transLinesObj

    ''' <summary>
    ''' Both branches leave a brand-new header object. The header values are then re-read through
    ''' templateStructControl and the line store is emptied, so nothing from the previous claim
    ''' carries over.
    ''' </summary>
    Public Sub StartTransaction()
        If IsNothing(transHeader) Then
            transHeader = New transHeaderObj
        Else
            transHeader = Nothing
            transHeader = New transHeaderObj
        End If


        '<<
        templateStructControl.ReadTransHeaderValues()
        '>>


        transLines.Clear()

    End Sub
    ''' <summary>
    ''' Loaded from the sheet settings in startByGettingsSettings. validateAndConfirm can switch it
    ''' off when the summary window's don't-show-again option is set for the current cell.
    ''' </summary>
    Dim SW_displaySummary As Boolean = False
    Public PostingTypeToUsage As String = ""
    ''' <summary>
    ''' True only when the template maps both a PeNet and a PeManTax column; otherwise amounts
    ''' travel as gross.
    ''' </summary>
    Public SW_taxOverideIsON As Boolean = False
    '
    Public Function startByGettingsSettings() As Boolean
        '
        Dim RetVal As Boolean = True
        '
        'SW_displaySummary
        SW_displaySummary = a1SheetSettings.GetSettingA1(zA1SheetSettings.SummaryDisplay_confirm, zA1SheetSettings.a1DataTypes.a1boolean, False)
        '
        'Project / Works Number Validate
        Dim WorksNumberCol As Long
        Dim ProjectCodeCol As Long
        ' A column number of 0 means the works number is not mapped on the lines, so the header
        ' must supply a cell for it instead.
        WorksNumberCol = templateStructure.tagDefinitions.GetTagColumnByID(zTagFixedCode.tg_PtHWorksNumber)
        If WorksNumberCol = 0 Then
            Dim PeHWorksNumberCellRef As String = transHeaderMappings.GetHeaderCellRefByTagID(zTagFixedCode.tg_PtHWorksNumber)
            If PeHWorksNumberCellRef = "" Then
                ' When neither a line column nor a header cell exists, the import cannot continue
                ' and the caller receives False.
                MsgBox("PtHWorksNumber must be specified in Header or Lines.", MsgBoxStyle.Critical, ApplicationName)
                RetVal = False
                ' Jumping to nextstage also skips the tax override detection below, so
                ' SW_taxOverideIsON keeps whatever value it had before this call.
                GoTo nextstage
            End If
        End If
        '       
        ProjectCodeCol = templateStructure.tagDefinitions.GetTagColumnByID(zTagFixedCode.tg_PaxProjectCode)
        ' Same rule as the works number: the project code must come from a line column or from a
        ' header cell.
        If ProjectCodeCol = 0 Then
            Dim PeHProjectCodeCellRef As String = transHeaderMappings.GetHeaderCellRefByTagID(zTagFixedCode.tg_PaxProjectCode)
            If PeHProjectCodeCellRef = "" Then 'Not Project valuë AT header level
                MsgBox("PtHProjectCode must be specified in Header or Lines.", MsgBoxStyle.Critical, ApplicationName)
                RetVal = False
                GoTo nextstage
            End If
        End If
        '

        SW_taxOverideIsON = False


        ' For example, a template with PeNet in column 5 and PeManTax in column 6 turns the
        ' override on; a template with only PeNet leaves it off, and amounts then go through
        ' gross.
        Dim dataCol As Long = templateStructure.tagDefinitions.GetTagColumnByID(zTagFixedCode.tg_PeNet)
        Dim dataColb As Long = templateStructure.tagDefinitions.GetTagColumnByID(zTagFixedCode.tg_PeManTax)
        If dataCol > 0 And dataColb > 0 Then SW_taxOverideIsON = True

nextstage:

        ' True only when both the works number and the project code have a source.
        Return RetVal
    End Function

    ''' <summary>
    ''' Checks and loads the header cells in a fixed order: company, date, works number, project,
    ''' cheque number, reference, status and currency. Each failure selects the offending cell and
    ''' shows a message. A bad company returns at once; any other failure sets the result to False
    ''' but lets the remaining checks run, so the user sees every problem in one pass.
    ''' </summary>
    Public Function ValidateHeaderValues(ByVal TransactionStaus As zSage200TransactionStatus) As Boolean

        Dim Retval As Boolean = True

        'COmpany
        Dim CompanyOLE As Object
        CompanyOLE = transHeaderMappings.GetHeaderCellValueByTagID(zTagFixedCode.tg_CompanyOLE)
        Dim ReturnErrorString As String = ""
        ' The company is switched first because every later check queries acc.curDB for the newly
        ' selected company.
        If Not acc.ChangeCompany(CompanyOLE, ReturnErrorString) Then
            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
            MsgBox("INVALID Company '" & CompanyOLE & "'", MsgBoxStyle.Critical, ApplicationName)
            Return False
        End If

        ' LastErrorPosition2 is a progress marker naming the step currently running.
        LastErrorPosition2 = "ImportHeaderValues PeHDate"
        transHeader.PeHDate = transHeaderMappings.GetHeaderCellValueByTagID(zTagFixedCode.tg_PeHDate)
        ' A real date such as 15 Mar 2024 is validated. A missing date comes back as a value not
        ' later than 1 Jan 1900 and takes the Else branch.
        If transHeader.PeHDate > DateSerial(1900, 1, 1) Then
            If transHeaderMappings.LastCellRef <> "" And Not IsNothing(transHeader.PeHDate) Then
                If Not transFunctions.ValidateDate("Transaction Date", transHeader.PeHDate) Then
                    ' This jump only skips to the end of the date block; the works number, project
                    ' and currency checks still run.
                    Retval = False : excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef) : GoTo nextstage
                End If
            End If
        Else 'no value = should have a marked as posted column but may be good to just use today, rather than stopping
            ' A missing date falls back to the current date and time instead of stopping the
            ' import.
            transHeader.PeHDate = Now()
        End If
nextstage:

        '------------------ Works number
        Dim ReturnErrors As String = ""

        transHeader.PeHWorksNumber = transHeaderMappings.GetHeaderCellValueByTagID(zTagFixedCode.tg_PtHWorksNumber)
        If Not IsNothing(transHeader.PeHWorksNumber) Then
            ' WorksNumberName is passed to the validation call and is later shown beside the
            ' number in the summary.
            If Not acc.curDB.jobCosting.resource.validateByWorksNumber(transHeader.PeHWorksNumber, ReturnErrors, transHeader.WorksNumberName) Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef) : MsgBox("Please enter valid Works Number", MsgBoxStyle.Critical, ApplicationName) : Retval = False
            End If
        End If
        '------------------ project code

        transHeader.PeHProjectCode = transHeaderMappings.GetHeaderCellValueByTagID(zTagFixedCode.tg_PaxProjectCode)
        If Not IsNothing(transHeader.PeHProjectCode) Then
            ' Only projects of the live job-cost group type pass; the validation's own error text
            ' is shown to the user.
            If Not acc.curDB.jobCosting.project.validate(transHeader.PeHProjectCode, ReturnErrors, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly) Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef) : MsgBox(ReturnErrors, MsgBoxStyle.Critical, ApplicationName) : Retval = False
            End If
        End If


        'Cheque Neo
        Dim chequeNo As String = transHeaderMappings.GetHeaderCellValueByTagID(zTagFixedCode.tg_PeHChequeNo)
        ' Cheque number and reference are optional and keep their empty defaults when no cell is
        ' mapped.
        If Not IsNothing(chequeNo) Then transHeader.PeHChequeNo = chequeNo
        '
        'PeHReferance
        Dim PeHReferance As String = transHeaderMappings.GetHeaderCellValueByTagID(zTagFixedCode.tg_PeHReferance)
        If Not IsNothing(PeHReferance) Then transHeader.PeHReferance = PeHReferance
        '
        'Expense line status
        Dim ptrStatus As String = transHeaderMappings.GetHeaderCellValueByTagID(zTagFixedCode.tg_PeHStatus)
        ' The status text is converted implicitly to the numeric field, so the cell must hold a
        ' number such as 2.
        If Not IsNothing(ptrStatus) Then transHeader.PeHStatus = ptrStatus
        '
        'currency code validation
        'check currency is pass in to check even if its read from database.
        Dim transheader_Currency As String = transHeaderMappings.GetHeaderCellValueByTagID(zTagFixedCode.tg_PeHCurrency)
        ' A currency cell that fails validation leaves PeHCurrency at its empty default and
        ' returns False.
        If Not IsNothing(transheader_Currency) Then
            If Not acc.curDB.currency.validate(transheader_Currency, ReturnErrors) Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef) : MsgBox("Please enter valid Currency code", MsgBoxStyle.Critical, ApplicationName) : Retval = False

            Else
                transHeader.PeHCurrency = transheader_Currency
            End If
        Else
            ' Without a currency cell, the company's base currency is used.
            transHeader.PeHCurrency = acc.curDB.sysSettings.baseCurrencyCode()
        End If


        Return Retval
    End Function

    ''' <summary>
    ''' Reads the current sheet row into a new line and adds it to transLines, returning True. Only
    ''' a failed works number check stops the row: it shows a message, selects the cell and returns
    ''' False without adding the line. Every other problem is recorded on the line through
    ''' AddErrorToRow, and the line is still added.
    ''' </summary>
    Function Import_Line(ByRef TransactionStaus As zSage200TransactionStatus, ByVal ApplEvalToLine As Boolean) As Boolean

        Dim returnSW As Boolean = False

        line = Nothing
        ' A fresh object is needed because the previous line object is already stored in
        ' transLines and must not be changed.
        line = New transLinesObj
        'Defaults
        line.PeExpDate = transHeader.PeHDate

        Dim tkey As KeyValuePair(Of Long, zTag)
        Dim tagProcessed As Long = 0

        ' Tags are handled in tagList order, and that order matters. Phase and project item fall
        ' back to the header project only when no earlier project column filled the line. Expense
        ' item validation uses whatever expense group was read before it.
        For Each tkey In templateStructure.tagDefinitions.tagList
            Dim tobj As zTag = tkey.Value
            If tobj.ProcessManuallyImport = True Then
                ' Only tags flagged for manual import that are mapped to a sheet column are read.
                If tobj.ExcelColumnNo > 0 Then


                    LastErrorPosition2 = "Import_Line Reading " & tobj.PostransName
                    Dim DataValueObj As Object
                    ' TagRowImportGet reads this tag's cell on the current row.
                    DataValueObj = templateStructure.TagRowImportGet(tkey.Value, False)

                    Dim DataErrorText As String = ""
                    Dim SW_OK As Boolean = True

                    Select Case tobj.TagID
                        '------------------------------
                        Case zTagFixedCode.tg_PtHWorksNumber
                            If DataValueObj <> "" Then
                                ' A valid row-level works number overwrites the header value, so
                                ' the last valid row's number applies to the whole claim.
                                If Not acc.curDB.jobCosting.resource.validateByWorksNumber(DataValueObj, DataErrorText, transHeader.WorksNumberName) Then
                                    SW_OK = False
                                Else
                                    transHeader.PeHWorksNumber = DataValueObj
                                End If
                            End If
                            '------------------------------
                        Case zTagFixedCode.tg_PaxProjectCode
                            If DataValueObj <> "" Then

                                Dim tmpDataErrorText As String = ""
                                ' A combined value is split on "/" into project and phase, as the
                                ' a/aa note describes. The phase is kept on the line even when the
                                ' pair fails validation, and the error is recorded.
                                If InStr(DataValueObj, "/", CompareMethod.Text) > 0 Then
                                    Dim combinedCode As String = DataValueObj
                                    'a/aa = Project / Phase
                                    DataValueObj = Tools.Text.ExtractCode(combinedCode, True, "/")
                                    Dim phaseCode_exp As String = combinedCode
                                    If acc.curDB.jobCosting.timesheet.ProjectTimesheetItemsAndPhases.validateProject_Phase(DataValueObj, phaseCode_exp, tmpDataErrorText) Then
                                        line.PePhaseFilter = phaseCode_exp
                                    Else
                                        AddErrorToRow(line, tmpDataErrorText) : line.PePhaseFilter = phaseCode_exp
                                    End If
                                End If
                                ' The project is checked whether or not it was split. An invalid
                                ' code is still stored so the row keeps what the user typed.
                                If acc.curDB.jobCosting.project.validate(DataValueObj, tmpDataErrorText) Then
                                    line.PeHProjectCode = DataValueObj
                                Else
                                    AddErrorToRow(line, tmpDataErrorText) : line.PeHProjectCode = DataValueObj
                                End If
                            Else
                                ' An empty cell in a mapped project column counts as an error even
                                ' when the header supplies a project.
                                AddErrorToRow(line, "missing project")
                            End If
                            '------------------------------
                        Case zTagFixedCode.tg_PaxPhaseCode
                            If DataValueObj <> "" Then
                                Dim tmpDataErrorText As String = ""

                                ' Falls back to the header project only when no project was read
                                ' for this line earlier in the tag order.
                                If transHeader.PeHProjectCode <> "" And line.PeHProjectCode = "" Then line.PeHProjectCode = transHeader.PeHProjectCode
                                If acc.curDB.jobCosting.timesheet.ProjectTimesheetItemsAndPhases.validateProject_Phase(line.PeHProjectCode, DataValueObj, tmpDataErrorText) Then
                                    'okay 
                                    line.PePhaseFilter = DataValueObj
                                Else
                                    AddErrorToRow(line, tmpDataErrorText) : line.PePhaseFilter = DataValueObj
                                End If
                            End If
                            '------------------------------
                        Case zTagFixedCode.tg_PeProjectItem 'TSE item ~~> PeProjectItem
                            If DataValueObj <> "" Then
                                If transHeader.PeHProjectCode <> "" And line.PeHProjectCode = "" Then line.PeHProjectCode = transHeader.PeHProjectCode
                                If line.PeHProjectCode = "" Then line.PeHProjectCode = transHeader.PeHProjectCode
                                ' The item is validated as a cost item belonging to the line's
                                ' project.
                                If acc.curDB.jobCosting.projectCostItem.validate(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost, line.PeHProjectCode, DataValueObj, DataErrorText) Then
                                    line.PeProjectItem = DataValueObj  'okay 
                                Else
                                    AddErrorToRow(line, DataErrorText) : line.PeProjectItem = DataValueObj
                                End If
                            Else
                                AddErrorToRow(line, "missing Project Item")
                            End If
                            '------------------------------
                        Case zTagFixedCode.tg_PeNarative
                            ' Under evaluation restrictions, the row's narrative is replaced with
                            ' a fixed evaluation text.
                            If ApplEvalToLine Then
                                line.PeNarative = "PostTrans on Evaluation Qty=1"
                            Else
                                line.PeNarative = DataValueObj
                            End If
                            '------------------------------
                        Case zTagFixedCode.tg_PeHDate  'Or lineDate (this is not used?)
                            If Not IsNothing(DataValueObj) Then
                                ' A row date overwrites the header date for the whole claim. The
                                ' line's own PeExpDate was already copied from the header when the
                                ' line was created.
                                transHeader.PeHDate = DataValueObj
                            Else
                                'OK
                            End If
                            '------------------------------
                        Case zTagFixedCode.tg_PeExpenseGroup
                            If DataValueObj <> "" Then
                                Dim tmpDataErrorText As String = ""
                                If acc.curDB.jobCosting.expense.expenseCat.validate(DataValueObj, tmpDataErrorText) Then
                                    line.PeExpenseGroup = DataValueObj  'okay 
                                Else
                                    AddErrorToRow(line, tmpDataErrorText) : line.PeExpenseGroup = DataValueObj
                                End If
                            End If
                            '------------------------------
                        Case zTagFixedCode.tg_PeGross
                            If Not IsNothing(DataValueObj) Then line.PeGross = DataValueObj
                            '------------------------------
                        Case zTagFixedCode.tg_PeExpenseItem
                            If DataValueObj <> "" Then
                                Dim tmpDataErrorText As String = ""
                                ' The item is validated within the group read so far. If no group
                                ' was read, an empty group is passed.
                                If acc.curDB.jobCosting.expense.expenseItem.validate(line.PeExpenseGroup, DataValueObj, tmpDataErrorText, line.ExpenseItemUnitRate, line.ExpenseItemTaxRate) Then
                                    line.PeExpenseItem = DataValueObj  'okay 
                                Else
                                    AddErrorToRow(line, tmpDataErrorText) : line.PeExpenseItem = DataValueObj
                                End If
                            Else
                                ' An empty expense item is recorded with this message text.
                                AddErrorToRow(line, "Cost Rate is required")
                            End If
                            '------------------------------
                        Case zTagFixedCode.tg_PeReceiptAtt
                            If Not IsNothing(DataValueObj) Then line.PeReceiptAtt = DataValueObj
                            '------------------------------
                        Case zTagFixedCode.tg_PeQty
                            If Not IsNothing(DataValueObj) Then line.PeQty = DataValueObj
                            '------------------------------
                        Case zTagFixedCode.tg_PeHReferance
                            ' Row reference and cheque number overwrite the header values, so the
                            ' last non-empty row value wins.
                            If Not IsNothing(DataValueObj) Then transHeader.PeHReferance = DataValueObj
                            '------------------------------
                        Case zTagFixedCode.tg_PeHChequeNo ''Prev bug PeHReferance
                            '============= IF ANY DATA fails preflight, no 200 LINE is ADDED TO THE OBJECT
                            If Not IsNothing(DataValueObj) Then transHeader.PeHChequeNo = DataValueObj
                            '------------------------------


                        Case zTagFixedCode.tg_PeNet
                            If Not IsNothing(DataValueObj) Then line.PeNet = DataValueObj
                        Case zTagFixedCode.tg_PeManTax
                            If Not IsNothing(DataValueObj) Then line.PeManTax = DataValueObj

                        Case zTagFixedCode.tg_PeExpDate
                            If Not IsNothing(DataValueObj) Then
                                line.PeExpDate = DataValueObj
                            Else
                                ' A mapped expense date column with no value is recorded as a row
                                ' error.
                                AddErrorToRow(line, "missing line date")
                            End If
                    End Select
                    ' In this method only the works number case sets SW_OK to False. The cell
                    ' reference combines the column letter with the current row, so column 3 on
                    ' row 12 gives C12.
                    If SW_OK = False Then
                        Dim CellRef As String = (excelHelper.FuncGetColumnLetterFromNumber(tobj.ExcelColumnNo)) & CStr(templateStructure.RowCurrent)
                        excelHelper.ActiveSheetSelectCellRange(CellRef)
                        MsgBox(DataErrorText & " in cell " & CellRef, MsgBoxStyle.Critical, ApplicationName)
                        ' Skips adding the line, so the method returns False and transLines is
                        ' left unchanged.
                        GoTo nextstage
                    End If

                End If
                tagProcessed += 1
            End If
        Next
        '====================================

        line.RowNumber = templateStructure.RowCurrent

        'default qty to 1 if not provided
        'converting error tries to post narative line.
        If line.PeQty = 0 Then line.PeQty = 1


        ' The first line of a run gets key 1; keys are unique because the counter is only ever
        ' raised.
        transLineCount += 1
        transLines.Add(transLineCount, line)
        returnSW = True
nextstage:
        Return returnSW
    End Function

 

    ''' <summary>
    ''' Builds the per-line summary, marks errored rows in the sheet, and either shows a
    ''' confirmation window or skips it. It then posts on "OK". The return value only reflects that
    ''' the user confirmed; the posting outcome is written to the sheet and to TransactionStaus.
    ''' </summary>
    Public Function validateAndConfirm(ByRef TransactionStaus As zSage200TransactionStatus, EvaluationMsg As String) As Boolean
        ' The summary stays off until startByGettingsSettings reads the setting again.
        If windowManager.frmSummaryDisplayIsDonShowAgain(templateStructControl.GetCurrentAlCell) Then
            SW_displaySummary = False
        End If


        Dim RetVal As Boolean
        Dim newTransactionRef As String = ""
        Dim tranTotalNet As Double = 0
        Dim tranTotalTax As Double = 0
        Dim fncResult As String = ""
        Dim SummaryOption As String = ""
        Dim tranClaimGross As Double
        '
        expensePostLine = Nothing
        expensePostLine = New SageLine200projectExpensePost
        '
        LastErrorPosition2 = "SaveTransaction stage 1"
        Dim ConfirmImportText As String = ""
        Dim posted As Boolean = False
        RetVal = False
        LastErrorPosition2 = "SaveTransaction stage 2"

        ' The summary formats quantities and prices with the company's decimal masks.
        Dim SummaryReport As New ImportTransSummaryExpense("Expense", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
        Dim SummaryReportItemKey As Long = 0

        Dim oneItemSW As Boolean = False
        For Each linekeyVal As KeyValuePair(Of Long, transLinesObj) In transLines
            Dim TransLine As transLinesObj = linekeyVal.Value

            ' Amounts are derived from the unit rate only inside this branch, so with the summary
            ' off the column or default values are posted as they are.
            If SW_displaySummary Then
                Dim ItemNameShort As String = TransLine.PeExpenseGroup & "/" & TransLine.PeExpenseItem

                If (TransLine.PeExpenseGroup = "") Then ItemNameShort = TransLine.PeExpenseItem
                Dim _extraText As String = ""
                ' For example, quantity 3, unit rate 10 and tax rate 20 give net 30 and tax 6 when
                ' the override is on; without it they give gross 30 + 6 = 36.
                If TransLine.ExpenseItemUnitRate > 0 Then
                    oneItemSW = True
                    _extraText = "Unit " & TransLine.ExpenseItemUnitRate
                    If SW_taxOverideIsON Then
                        TransLine.PeNet = TransLine.PeQty * TransLine.ExpenseItemUnitRate
                        TransLine.PeManTax = TransLine.PeNet * (TransLine.ExpenseItemTaxRate / 100)
                    Else
                        TransLine.PeGross = TransLine.PeQty * TransLine.ExpenseItemUnitRate
                        TransLine.PeGross = TransLine.PeGross + (TransLine.PeGross * (TransLine.ExpenseItemTaxRate / 100))
                    End If
                End If
                If SW_taxOverideIsON = True Then
                    ' With the override on, the summary shows net and tax separately; otherwise it
                    ' shows gross with zero tax.
                    SummaryReport.AddItem(SummaryReportItemKey, ItemNameShort, TransLine.PeQty, TransLine.PeNet, TransLine.PeManTax, TransLine.PeHProjectCode, TransLine.PeProjectItem, CStr(TransLine.ExpenseItemTaxRate), _extraText)
                Else
                    SummaryReport.AddItem(SummaryReportItemKey, ItemNameShort, TransLine.PeQty, TransLine.PeGross, 0, TransLine.PeHProjectCode, TransLine.PeProjectItem, CStr(TransLine.ExpenseItemTaxRate), _extraText)
                End If
                SummaryReportItemKey += 1
            End If

            ' Rows with recorded errors get "ERROR:" plus their text in the posted column. They
            ' remain in transLines.
            If TransLine.RowHasError Then excelHelper.ActiveSheetSetCellTextRef(TransLine.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & TransLine.RowErrorText)

            ' Clears only the loop variable; the line object stays in the dictionary.
            TransLine = Nothing
        Next

        ' With no lines read, nothing is posted and the method returns False.
        If transLines.Count = 0 Then
            MsgBox("Nothing to import.  No Narative values?", MsgBoxStyle.Critical, "VALIDATION")
            GoTo nextstage
        End If

        LastErrorPosition2 = "SaveTransaction stage 10"
        ' With the summary off, this notice stops the import before posting. With it on, the text
        ' is passed to the window.
        If transHeader.ErrorCount > 0 Then ConfirmImportText = "Errors, see PtPosted column for more details..."

        If SW_displaySummary Then
            Dim widthInChars As Long = 35
            Dim heightInLines As Long = 10
            Dim htmltxt As New HTMLSummary
            With htmltxt
                LastErrorPosition2 = "SaveTransaction stage 30"
                .StartSummary()
                .AppendLine("<b>Expense</b> posting into:<b>" & acc.CurrentOLECode & " - " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small>")
                .AppendLineWithTitle("Date:", Format(transHeader.PeHDate, "dd MMM yyyy"))
                .AppendLineWithTitle("Works NO:", transHeader.PeHWorksNumber & ", " & transHeader.WorksNumberName)
                .AppendLineWithTitle("Ref:", transHeader.PeHReferance)
                .AppendLineWithTitle("Currency:", transHeader.PeHCurrency)


                ' Status 2 is reported as Submitted; every other value is reported as Saved.
                Select Case transHeader.PeHStatus
                    Case 2 : .AppendLine("Expense Line Status:Submitted") : GoTo statusDone
                    Case Else : .AppendLine("Expense Line Status:Saved")
                End Select
statusDone:
                If SW_taxOverideIsON = True Then .AppendLine("TAX OVERIDE ON: Tax posted from value in PeManTax")

                If ConfirmImportText <> "" Then .AppendLine("<strong>" & ConfirmImportText & "</strong>")
                .AppendLine("")
                .AppendLine("Stop when no PeNarative")
                If registration.ApplyEvalRestrictions Then
                    .AppendLine("<strong>" & EvaluationMsg & "</strong>")
                End If

                ' SummaryReport appends its line table, laid out by the tax override switch.
                SummaryReport.GetSummaryTxt(htmltxt, SW_taxOverideIsON)


                Dim wherePostedHelp As New wherePostedTxtClass
                ' oneItemSW is True when any line had a unit rate above zero, which changes the
                ' posting help text.
                wherePostedHelp.GetPostingHelp_Expenses(htmltxt, oneItemSW)
                wherePostedHelp = Nothing


                Dim ProfeaturesItemstr As String = registration.profeaturesList.GetBottomRegText
                If ProfeaturesItemstr <> "" Then .AppendLine(ProfeaturesItemstr)


                .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>")

                .EndSummary()
            End With
            ' The first data cell is selected, and the status window is hidden around the summary
            ' window and shown again afterwards.
            excelHelper.ActiveSheetSelectCellRef(templateStructure.PostTrans_DataStartRow, 1)
            LastErrorPosition2 = "SaveTransaction stage 40"
            windowManager.frmStatusTempHide()
            Dim options As New zWindowManager.SummaryDisplayOptionsClass
            options.ErrorText = ConfirmImportText
            options.HideCancelALLBut = True
            ' The returned option is compared with "OK" below; any other answer skips posting.
            SummaryOption = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, False, "Post TimeSheet Summary", htmltxt.GetText & templateStructure.tagDefinitions.GetDevNotesIfNeedBe, options)
            windowManager.frmStatusTempShowAgain()
        Else
            'NO CONFIRMATION
            If ConfirmImportText <> "" Then
                ' Without a confirmation window, recorded row errors stop the import here.
                MsgBox(ConfirmImportText, MsgBoxStyle.Critical, "VALIDATION") : GoTo nextstage
            Else
                SummaryOption = "OK" 'drop trough
            End If
        End If
        ' RetVal becomes True once the user has confirmed, before and whatever the outcome of
        ' posting.
        If SummaryOption = "OK" Then
            Dim ErrorReturnString As String = ""
            RetVal = True
            LastErrorPosition2 = "SaveTransaction stage 40"
            '-------------------------------------------------------------------

            posted = PostTransaction(TransactionStaus, fncResult, ErrorReturnString)

            LastErrorPosition2 = "SaveTransaction stage 50"
            ' Raised once for each confirmed claim, whether or not posting succeeded.
            TransactionStaus.Count_line += 1
        End If

nextstage:
        Return RetVal
    End Function



    ''' <summary>
    ''' Builds a fresh posting object, copies the header, and adds each line in key order. If any
    ''' addLine call fails, it returns False with that error and marks no rows. Otherwise it posts
    ''' the claim and writes the claim number, or the posting error, into every row's posted column,
    ''' counting one update or one error per claim.
    ''' </summary>
    Function PostTransaction(ByRef TransactionStaus As zSage200TransactionStatus, ByRef DataErrorText As String, ByRef TransactionRef As String) As Boolean

        Dim retBol As Boolean = True

        'lines
        Dim lineCount As Long = 0

        Dim tmptrans As New SageLine200projectExpensePost
        ' The posting object is initialised before any settings, header values or lines are set on
        ' it.
        tmptrans.init(False)

        ' The posting object receives the same tax override switch that shaped the summary
        ' amounts.
        tmptrans.settings.SW_taxOverideIsON = SW_taxOverideIsON


        Dim keyval As KeyValuePair(Of Long, transLinesObj)
        With tmptrans
            .header.PeHWorksNumber = transHeader.PeHWorksNumber
            .header.PeHDate = transHeader.PeHDate
            .header.PeHReferance = transHeader.PeHReferance
            .header.PeHChequeNo = transHeader.PeHChequeNo
            .header.PeHCurrency = transHeader.PeHCurrency

            ' The numeric status travels unchanged; the summary reads 2 as Submitted and anything
            ' else as Saved.
            .header.PeHStatus = transHeader.PeHStatus ' saved or submitted

            '------------------------------------------------------------line loop
            For Each keyval In transLines
                Dim SageLine As transLinesObj = keyval.Value

                Dim postLine As New SageLine200projectExpensePost.lineClass
                With keyval.Value
                    ' The line's project, which may have come from the header fallback, becomes
                    ' the posting line's project code.
                    postLine.PeProjectCode = .PeHProjectCode
                    postLine.PeProjectItem = .PeProjectItem
                    postLine.PePhaseFilter = .PePhaseFilter
                    postLine.PeExpDate = .PeExpDate
                    postLine.PeExpenseGroup = .PeExpenseGroup
                    postLine.PeExpenseItem = .PeExpenseItem
                    postLine.PeNarative = .PeNarative
                    postLine.PeQty = .PeQty
                    postLine.PeGross = .PeGross 'Cost
                    postLine.PeNet = .PeNet 'Cost
                    postLine.PeManTax = .PeManTax 'Cost

                    postLine.PeReceiptAtt = .PeReceiptAtt
                    'for error return
                    postLine.RowNumber = .RowNumber
                End With

                ' A rejected line ends the whole claim: nothing is posted, no row is marked, and
                ' no status counter changes.
                If Not tmptrans.addLine(postLine, DataErrorText) Then 'default = false  is a post on lines  error.
                    retBol = False
                    GoTo nextstage
                End If
                keyval = Nothing
            Next
            '---------------------------------------------------------has100PostLine


            If tmptrans.PostTransaction(DataErrorText) Then
                LastErrorPosition2 = "PostTransaction DONE"
                ' Every row of the claim receives the same returned claim number.
                TransactionRef = tmptrans.ReturnedClaimNo
                For Each keyval In transLines
                    Dim SageLine As transLinesObj = keyval.Value

                    excelHelper.ActiveSheetSetCellTextRef(SageLine.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED:" & TransactionRef)
                Next

                ' Counted once per posted claim, not once per line.
                TransactionStaus.Count_Update += 1

                LastErrorPosition2 = "PostTransaction DONE"
                retBol = True
            Else

                For Each keyval In transLines
                    Dim SageLine As transLinesObj = keyval.Value

                    ' A failed post marks every row with the same error text.
                    excelHelper.ActiveSheetSetCellTextRef(SageLine.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & DataErrorText)
                Next


                TransactionStaus.Count_Error += 1
                LastErrorPosition2 = "PostTransaction DONE"
                retBol = False
            End If
        End With
nextstage:
        Return retBol
    End Function


    ''' <summary>
    ''' Joins location and bin with "/" when a bin is given; for example "A1" and "B2" give "A1/B2",
    ''' while an empty bin returns "A1" alone.
    ''' </summary>
    Function GetMoveText(ByVal Loc As String, ByVal Bin As String) As String

        If Bin <> "" Then
            Return Loc & "/" & Bin
        Else
            Return Loc
        End If
    End Function


    ''' <summary>
    ''' Records a validation message on a line without stopping the import. The first message is set
    ''' as is; later ones are appended after ", ", so two failures give, for example, "missing
    ''' project, missing line date". Each call also raises the header ErrorCount, so one row with
    ''' two errors adds 2.
    ''' </summary>
    Sub AddErrorToRow(ByVal line As transLinesObj, ByVal ErrText As String)
        With line
            If .RowHasError Then
                .RowErrorText = .RowErrorText & ", " & ErrText
            Else
                .RowErrorText = .RowErrorText & ErrText
                .RowHasError = True
            End If
        End With
        transHeader.ErrorCount += 1
    End Sub


End Class
