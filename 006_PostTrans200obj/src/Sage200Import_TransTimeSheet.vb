' Reads timesheet rows from a template worksheet, checks them against the company's job costing
' data, shows a confirmation summary and posts each row as one or more project timesheet lines.
' The expected call order is startByGettingsSettings to fix the layout mode and total columns,
' then StartTransaction to reset the header, then ValidateHeaderValues, and then, for each row,
' Import_Line followed by validateAndConfirm, which calls PostTransaction once the user accepts.
' State passes between these calls through fields: transHeader holds header defaults and the error
' count, line holds the row just read, and TimesheetPostLine carries the stage-one post line into
' posting. A row is either a simple entry with one hours value and one date, or a weekly entry
' with seven day columns dated from the header's week start day. Each posted or failed row writes
' its outcome back into the sheet's posted column.
Option Explicit On
Imports AddinExpress.MSO
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Sage.Accounting.Reports
Imports Sage.Accounting.Financials
Imports Sage.Accounting.ProjectCosting


''' <summary>
''' One instance serves one import run. Its methods depend on each other's side effects on the
''' fields below, so calling them out of the order described above leaves line, transHeader or
''' TimesheetPostLine empty or stale.
''' </summary>
Public Class Sage200Import_TransTimeSheet
    ''' <summary>
    ''' Used only after a successful post, to write the posting reference back to the sheet.
    ''' </summary>
    Dim transFunctions As New zTransactionFunctions

    Dim importType As zSage200importType
    ''' <summary>
    ''' True when the template maps a PtHours column, so each row posts one entry. False means the
    ''' row spreads hours over the seven day columns. startByGettingsSettings sets it, and
    ''' validateAndConfirm and PostTransaction branch on it.
    ''' </summary>
    Public isSimpleList As Boolean = False

#Region "Transaction Structures"

    '
    ' Transaction Header
    '

    Public Class transHeaderObj
        Public PtHWorksNumber As String = ""
        Public WorksNumberName As String = ""
        Public PtHProjectCode As String = ""
        ''' <summary>
        ''' This default means no week start has been read yet. ValidateHeaderValues overwrites it
        ''' from the header cell, and in weekly mode every posting date is an offset from it.
        ''' </summary>
        Public PtHFirstDayDate As Date = DateSerial(1900, 1, 1)
        ''' <summary>
        ''' -1 means the header gives no status. Import_Line copies the header status onto a line
        ''' only when this is not -1.
        ''' </summary>
        Public PtHStatus As Long = -1
        ''' <summary>
        ''' Counts every error that AddErrorToRow records on any row since the last
        ''' StartTransaction.
        ''' </summary>
        Public ErrorCount As Long = 0
    End Class
    ''' <summary>
    ''' Stays Nothing until StartTransaction runs. Import_Line and AddErrorToRow read its fields
    ''' directly, so StartTransaction must come before any row is imported.
    ''' </summary>
    Dim transHeader As transHeaderObj
    ''' <summary>
    ''' Cleared by StartTransaction so that each transaction starts with no lines.
    ''' </summary>
    Dim transLines As Generic.Dictionary(Of Long, transLinesObj) = New Generic.Dictionary(Of Long, transLinesObj)
    Dim transLineCount As Long = 0
    Public Class transLinesObj
        Public PtHWorksNumber As String = ""
        Public PtHProjectCode As String = ""
        Public PtProjectItem As String = ""
        Public PtPhaseFilter As String = ""
        Public PtNarative As String = ""
        Public PtDate As Date = DateSerial(1900, 1, 1)
        Public PtHours As Decimal
        Public PtDays As Double = 0
        ''' <summary>
        ''' Indices 1 to 7 hold the hours for the days of the week, counted from PtHFirstDayDate.
        ''' Indices 0 and 8 are never read here.
        ''' </summary>
        Public PtDay(8) As Double
        Public PtChrgRateType As String = ""
        ''' <summary>
        ''' -1 remains when the sheet gives no rate. putLineInTimesheetPostLine passes the value on
        ''' unchanged, in the same way as PtCostRate below.
        ''' </summary>
        Public PtChrgeRate As Double = -1
        Public PtCostRateType As String = ""
        Public PtCostRate As Double = -1
        Public PtStatus As Long = -1
        Public PtPostToPayroll As Boolean = False
        Public RowNumber As Integer = 0
        ''' <summary>
        ''' Error texts accumulate here as a comma-separated list. A row that has any entry is
        ''' written back with an "ERROR:" prefix.
        ''' </summary>
        Public RowErrorText As String = ""
        Public RowHasError As Boolean = False
    End Class
    ''' <summary>
    ''' Built and run through stage 1 in validateAndConfirm, then reused by PostTransaction for
    ''' stage 2. In weekly mode it carries the first day that has hours.
    ''' </summary>
    Dim TimesheetPostLine As SageLine200projectTimesheetPostLine

    ''' <summary>
    ''' The row that Import_Line filled most recently. validateAndConfirm, PostTransaction and
    ''' putLineInTimesheetPostLine all read this field instead of taking the row as a parameter.
    ''' </summary>
    Dim line As transLinesObj
#End Region

    Sub New(_importType As zSage200importType)
        importType = _importType
    End Sub

    ''' <summary>
    ''' Both branches leave a new, empty header object. Header values are reloaded from the template
    ''' and any lines held from the previous transaction are dropped.
    ''' </summary>
    Sub StartTransaction()
        If IsNothing(transHeader) Then
            transHeader = New transHeaderObj
        Else
            transHeader = Nothing
            transHeader = New transHeaderObj
        End If

        Call templateStructControl.ReadTransHeaderValues()

        transLines.Clear()
    End Sub

    ''' <summary>
    ''' Controls whether validateAndConfirm shows the HTML summary window or posts straight away
    ''' after its own error check.
    ''' </summary>
    Private SW_displaySummary As Boolean = False

    Public PostingTypeToUsage As String = ""
    ''' <summary>
    ''' A column number of 0 means the total tag is not mapped, and PostTransaction then skips
    ''' writing that total.
    ''' </summary>
    Dim PtTotalChrgeColumnNo As Long = 0
    Dim PtTotalCostColumnNo As Long = 0

    ''' <summary>
    ''' Checks that the template layout can be processed and fixes the mode for the run. It returns
    ''' False after showing a message on the first layout problem it finds. The caller should stop
    ''' when it returns False, because the fields set here are then only partly filled.
    ''' </summary>
    Function startByGettingsSettings() As Boolean
        startByGettingsSettings = True


        ' Reads the summary switch from the settings sheet, with False as the default.
        SW_displaySummary = a1SheetSettings.GetSettingA1(14, zA1SheetSettings.a1DataTypes.a1boolean, False)

        '
        ' Get Col for ChrgRate and CostRate
        '
        PtTotalChrgeColumnNo = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.PtTotalCharge)
        PtTotalCostColumnNo = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.PtTotalCost)

        '
        ' Validate input fields
        '
        Dim ptHoursColNumber As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.PtHours)
        ' The mode is decided solely by whether a PtHours column is mapped. The checks below then
        ' insist that the seven day columns are either all absent or all present.
        If ptHoursColNumber > 0 Then isSimpleList = True

        Dim Day1ColNo As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.Day1)
        Dim Day2ColNo As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.Day2)
        Dim Day3ColNo As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.Day3)
        Dim Day4ColNo As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.Day4)
        Dim Day5ColNo As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.Day5)
        Dim Day6ColNo As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.Day6)
        Dim Day7ColNo As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.Day7)

        Dim ColNumber As Long


        ' In simple mode any mapped day column is rejected. For example, PtHours plus Day3 fails
        ' here, which prevents a row from holding both an hours value and per-day values.
        If isSimpleList Then
            '
            ' Expect only Hours
            '
            If Day1ColNo > 0 Or
               Day2ColNo > 0 Or
               Day3ColNo > 0 Or
               Day4ColNo > 0 Or
               Day5ColNo > 0 Or
               Day6ColNo > 0 Or
               Day7ColNo > 0 Then
                MsgBox("Template design: You whould either use PtHours OR PtDay1-7, but not mix the two.", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If

        Else
            '
            ' Expect Day 1-7
            '
            If Day1ColNo = 0 Or
               Day2ColNo = 0 Or
               Day3ColNo = 0 Or
               Day4ColNo = 0 Or
               Day5ColNo = 0 Or
               Day6ColNo = 0 Or
               Day7ColNo = 0 Then
                MsgBox("Template design: You should specify either PtHours column or all PtDay1-7.", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If


            ' Weekly rows carry no dates of their own. The header cell for the week start is the
            ' only source from which posting dates are computed.
            Dim cell As String = transHeaderMappings.GetHeaderCellRefByTagID(TagsClass.TagIDsEnum.PtHWeekStartDay)
            If cell = "" Then
                MsgBox("Template design: If you use PtDay1-7, then tag PtHWeekStartDay should be added to specify the firstday of the week.", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If
        End If

        '
        ' Validate that Works Number and Project Code have a value
        '
        ColNumber = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.PtHWorksNumber)


        ' A works number may come from a line column or a header cell. It is rejected only when
        ' neither is mapped, and the same rule applies to the project code below.
        If ColNumber = 0 Then
            Dim _txt As String = transHeaderMappings.GetHeaderCellRefByTagID(TagsClass.TagIDsEnum.PtHWorksNumber)
            If _txt = "" Then
                MsgBox("PtHWorksNumber must be specified in Header or Lines.", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If
        End If
        ColNumber = templateStructure.tagDefinitions.GetTagColumnByID(TagsClass.TagIDsEnum.PtHProjectCode)


        If ColNumber = 0 Then
            Dim _txt As String = transHeaderMappings.GetHeaderCellRefByTagID(TagsClass.TagIDsEnum.PtHProjectCode)
            If _txt = "" Then
                MsgBox("PtHProjectCode must be specified in Header or Lines.", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Loads the header values into transHeader and validates them against the company data. A
    ''' company that cannot be switched to stops the function at once. Other failures set the result
    ''' to False but let the checks continue, so the user sees one message for each bad header
    ''' value.
    ''' </summary>
    Function ValidateHeaderValues(TransactionStaus As zSage200TransactionStatus) As Boolean

        ValidateHeaderValues = True

        Dim Errtxt As String = ""


        '
        ' Make sure Company is correct
        '
        Dim CompanyName = transHeaderMappings.GetHeaderCellValueByTagID(TagsClass.TagIDsEnum.OLEFileName)
        Dim CompanyOLECode As String = ""
        ' Every later lookup goes through acc.curDB, so the company must be switched before the
        ' works number, project and rates are validated.
        If acc.ChangeCompany(CompanyName, CompanyOLECode) = False Then
            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
            MsgBox("INVALID Company '" & CompanyName & "'", MsgBoxStyle.Critical, ApplicationName)
            ValidateHeaderValues = False
            Exit Function
        End If

        Dim _value
        Dim blnResult As Boolean

        '
        ' PtHWorksNumber 
        '
        transHeader.PtHWorksNumber = transHeaderMappings.GetHeaderCellValueByTagID(TagsClass.TagIDsEnum.PtHWorksNumber)
        ' Validation runs only when the lookup returns a value. Otherwise the header leaves the
        ' works number to the line columns.
        If Not IsNothing(transHeader.PtHWorksNumber) Then

            With acc.curDB.jobCosting.resource
                blnResult = .validateByWorksNumber(transHeader.PtHWorksNumber, Errtxt, transHeader.WorksNumberName)
                If blnResult = False Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("Please enter valid Works Number", MsgBoxStyle.Critical, ApplicationName)
                    ValidateHeaderValues = False
                End If
            End With

        End If


        '
        ' PtProjectCode 
        '
        transHeader.PtHProjectCode = transHeaderMappings.GetHeaderCellValueByTagID(TagsClass.TagIDsEnum.PtHProjectCode)
        If Not IsNothing(transHeader.PtHProjectCode) Then

            With acc.curDB.jobCosting.project
                ' Only live job-cost projects are accepted, and the same filter is used for
                ' line-level project codes in Import_Line.
                blnResult = .validate(transHeader.PtHProjectCode, Errtxt, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly)
                If blnResult = False Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("Please enter valid Project code", MsgBoxStyle.Critical, ApplicationName)
                    ValidateHeaderValues = False
                End If
            End With

        End If


        '
        ' Status (Only used in Timesheet in header)
        '

        _value = transHeaderMappings.GetHeaderCellValueByTagID(TagsClass.TagIDsEnum.PtHStatus)

        If Not IsNothing(_value) Then
            ' Status must be between 0 and 5 inclusive. For example, 6 or -1 selects the cell and
            ' fails validation, and the header keeps -1.
            If _value < 0 Or _value > 5 Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("Please enter valid Status", MsgBoxStyle.Critical, ApplicationName)
                ValidateHeaderValues = False
            Else
                transHeader.PtHStatus = _value
            End If
        End If

        ' The week start is taken without validation. startByGettingsSettings has already required
        ' the header cell to be mapped when day columns are used.
        transHeader.PtHFirstDayDate = transHeaderMappings.GetHeaderCellValueByTagID(TagsClass.TagIDsEnum.PtHWeekStartDay)


    End Function

    ''' <summary>
    ''' Reads one worksheet row into a new line by walking every manually processed tag that has a
    ''' column and handling each tag in its own case. Most validation failures are only recorded on
    ''' the row with AddErrorToRow, and reading continues. Only a failed works number check shows a
    ''' message and returns False at once. Because several cases fall back to or depend on fields
    ''' set by other tags, the results depend on the order of tagList.
    ''' </summary>
    Function Import_Line(ByRef TransactionStaus As zSage200TransactionStatus, ApplEvalToLine As Boolean) As Boolean

        Import_Line = False

        ' A fresh object for each row, so values from the previous row cannot leak into this one.
        line = Nothing
        line = New transLinesObj
        Dim kvp As KeyValuePair(Of Long, zTag)
        Dim counter As Long = 0
        For Each kvp In templateStructure.tagDefinitions.tagList
            With kvp.Value
                If .ProcessManuallyImport = True Then

                    If .ExcelColumnNo > 0 Then

                        ' Records the tag being read, for error reporting if reading fails.
                        LastErrorPosition2 = "Import_Line Reading " & .PostransName

                        Dim ScannedValue = templateStructure.TagRowImportGet(kvp.Value, False, False, True, False, True)
                        Dim LineErrtxt As String = ""
                        Dim SW_IsLineOK As Boolean = True

                        Select Case .TagID
                            Case TagsClass.TagIDsEnum.OLEFileName


                            Case TagsClass.TagIDsEnum.PtHWorksNumber
                                ' An empty cell leaves the line's works number blank, so the
                                ' PtNarative case can later fill it from the header. On failure
                                ' the value is still stored, so the row shows what was entered.
                                If ScannedValue <> "" Then
                                    SW_IsLineOK = acc.curDB.jobCosting.resource.validateByWorksNumber(ScannedValue, LineErrtxt, transHeader.WorksNumberName)
                                    If SW_IsLineOK = False Then
                                        Call AddErrorToRow(line, LineErrtxt)
                                        line.PtHWorksNumber = ScannedValue
                                    Else
                                        '
                                        ' String should be correct at this point
                                        '
                                        line.PtHWorksNumber = ScannedValue
                                    End If
                                End If


                            Case TagsClass.TagIDsEnum.PtHProjectCode
                                If ScannedValue <> "" Then
                                    Dim ProjectErrtxt As String = ""
                                    ' A value such as a project code followed by "/" and a phase
                                    ' is split. The phase is then validated against the extracted
                                    ' project code before the project code itself is checked.
                                    If InStr(ScannedValue, "/", CompareMethod.Text) > 0 Then
                                        'extract a project code and keep the remainder as phase
                                        Dim passedTxt As String = ScannedValue
                                        ScannedValue = Tools.Text.ExtractCode(passedTxt, True, "/")
                                        Dim holdPhase As String = passedTxt

                                        '
                                        ' 4. Validate Phase number
                                        '
                                        If acc.curDB.jobCosting.timesheet.ProjectTimesheetItemsAndPhases.validateProject_Phase(ScannedValue, holdPhase, ProjectErrtxt) Then
                                            line.PtPhaseFilter = holdPhase
                                        Else
                                            Call AddErrorToRow(line, ProjectErrtxt)
                                            line.PtPhaseFilter = holdPhase
                                        End If
                                    End If

                                    ' The raw value is stored even when validation fails, and an
                                    ' empty cell records "missing project" instead.
                                    If acc.curDB.jobCosting.project.validate(ScannedValue, ProjectErrtxt, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly) Then
                                        line.PtHProjectCode = ScannedValue
                                    Else
                                        Call AddErrorToRow(line, ProjectErrtxt)
                                        line.PtHProjectCode = ScannedValue
                                    End If
                                Else
                                    Call AddErrorToRow(line, "missing project")
                                End If


                            Case TagsClass.TagIDsEnum.PtPhaseFilter
                                If ScannedValue <> "" Then
                                    '
                                    ' 4. Validate Phase number
                                    '
                                    Dim pPhaseCode As String = ""
                                    ' Without a project code on the line yet, the phase is checked
                                    ' against the header project code. If the project column is
                                    ' processed after this tag, it then overwrites the project
                                    ' code without a second phase check.
                                    If transHeader.PtHProjectCode <> "" And line.PtHProjectCode = "" Then line.PtHProjectCode = transHeader.PtHProjectCode

                                    If acc.curDB.jobCosting.timesheet.ProjectTimesheetItemsAndPhases.validateProject_Phase(line.PtHProjectCode, ScannedValue, pPhaseCode) Then
                                        line.PtPhaseFilter = ScannedValue
                                    Else
                                        Call AddErrorToRow(line, pPhaseCode)
                                        line.PtPhaseFilter = ScannedValue
                                    End If
                                End If

                            Case TagsClass.TagIDsEnum.PtProjectItem
                                If ScannedValue <> "" Then

                                    ' The item is validated against the line's project, or against
                                    ' the header project when the line has none yet.
                                    If line.PtHProjectCode = "" Then line.PtHProjectCode = transHeader.PtHProjectCode

                                    If acc.curDB.jobCosting.projectCostItem.validate(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost, line.PtHProjectCode, ScannedValue, LineErrtxt, "") Then
                                        line.PtProjectItem = ScannedValue

                                        Dim Cos As String = ""
                                        Dim dep As String = ""
                                        Dim job As String = ""

                                        ' This second lookup receives the phase already read. Only
                                        ' its success decides whether an error is added, and the
                                        ' nominal, department and job outputs are not kept.
                                        If acc.curDB.jobCosting.projectCostItem.validateAndGetNominal(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost, line.PtHProjectCode, ScannedValue, LineErrtxt, Cos, dep, job, line.PtPhaseFilter) Then
                                        Else
                                            Call AddErrorToRow(line, LineErrtxt)
                                        End If

                                    Else
                                        Call AddErrorToRow(line, LineErrtxt)
                                        line.PtProjectItem = ScannedValue
                                    End If


                                Else
                                    Call AddErrorToRow(line, "missing Project Item")
                                End If

                            Case TagsClass.TagIDsEnum.PtNarative
                                ' In evaluation mode the narrative is replaced by fixed text, and
                                ' the hours and days cases below force the quantity to 1.
                                If ApplEvalToLine = True Then
                                    line.PtNarative = "PostTrans on Evaluation Qty=1"
                                Else
                                    line.PtNarative = ScannedValue
                                End If


                                ' Header defaults are applied only inside the narrative case. The
                                ' status is copied whenever the header has one, and the works
                                ' number and project code are copied only where the line is still
                                ' blank. A template without a narrative column therefore gets none
                                ' of these defaults.
                                If transHeader.PtHStatus <> -1 Then line.PtStatus = transHeader.PtHStatus


                                '
                                ' 4a. Set line.PtHWorksNumber to Header String if set
                                '
                                If transHeader.PtHWorksNumber <> "" And line.PtHWorksNumber = "" Then
                                    line.PtHWorksNumber = transHeader.PtHWorksNumber
                                End If
                                '
                                ' 4a. Set line.PtHProjectCode to Header String
                                '
                                If transHeader.PtHProjectCode <> "" And line.PtHProjectCode = "" Then
                                    line.PtHProjectCode = transHeader.PtHProjectCode
                                End If


                            Case TagsClass.TagIDsEnum.PtDate
                                ' A missing date is recorded as a row error. In weekly mode
                                ' validateAndConfirm later replaces PtDate with a date computed
                                ' from the week start.
                                If IsNothing(ScannedValue) = False Then
                                    line.PtDate = ScannedValue
                                Else
                                    Call AddErrorToRow(line, "missing date")
                                End If


                            Case TagsClass.TagIDsEnum.PtHours
                                If ApplEvalToLine = True Then
                                    line.PtHours = 1
                                Else
                                    ' Assigned to a Decimal, so the scanned value is converted on
                                    ' assignment.
                                    line.PtHours = ScannedValue
                                End If


                            Case TagsClass.TagIDsEnum.PtDays
                                If ApplEvalToLine = True Then
                                    line.PtDays = 1

                                Else
                                    line.PtDays = ScannedValue

                                End If


                            Case TagsClass.TagIDsEnum.PtChrgeRateType


                                If ScannedValue <> "" Then

                                    '
                                    ' Set Rate to upper case
                                    '
                                    ScannedValue = UCase(ScannedValue)

                                    '
                                    ' 5. Validate Charge rate code is correct
                                    '
                                    Dim _errtxt As String = ""
                                    ' The rate code is upper-cased first, so "std" and "STD"
                                    ' validate the same way. An empty code records that the rate
                                    ' is required, and the cost rate code below follows the same
                                    ' rule.
                                    If acc.curDB.jobCosting.timesheet.ChrgRate.validate(ScannedValue, _errtxt) = True Then
                                        line.PtChrgRateType = ScannedValue
                                    Else
                                        Call AddErrorToRow(line, _errtxt)
                                        line.PtChrgRateType = ScannedValue
                                    End If

                                Else
                                    Call AddErrorToRow(line, "Charge Rate is required")
                                End If

                            Case TagsClass.TagIDsEnum.PtChrgeRate
                                If Not IsNothing(ScannedValue) Then
                                    ' Only a non-empty cell replaces the -1 default.
                                    line.PtChrgeRate = ScannedValue
                                End If

                            Case TagsClass.TagIDsEnum.PtCostRateType


                                If ScannedValue <> "" Then

                                    '
                                    ' Set Rate to upper case
                                    '
                                    ScannedValue = UCase(ScannedValue)

                                    '
                                    ' 5. Validate Cost rate code is correct
                                    '
                                    Dim _errtxt As String = ""
                                    If acc.curDB.jobCosting.timesheet.CostRate.validate(ScannedValue, _errtxt) = True Then
                                        line.PtCostRateType = ScannedValue
                                    Else
                                        Call AddErrorToRow(line, _errtxt)
                                        line.PtCostRateType = ScannedValue
                                    End If

                                Else
                                    Call AddErrorToRow(line, "Cost Rate is required")
                                End If

                            Case TagsClass.TagIDsEnum.PtCostRate

                                If Not IsNothing(ScannedValue) Then
                                    line.PtCostRate = ScannedValue
                                End If


                            Case TagsClass.TagIDsEnum.Day1

                                If Not IsNothing(ScannedValue) Then
                                    ' Each Day tag fills its own slot in PtDay. A blank cell
                                    ' leaves 0, which later counts as a day with no hours.
                                    line.PtDay(1) = ScannedValue
                                End If

                            Case TagsClass.TagIDsEnum.Day2

                                If Not IsNothing(ScannedValue) Then
                                    line.PtDay(2) = ScannedValue
                                End If

                            Case TagsClass.TagIDsEnum.Day3

                                If Not IsNothing(ScannedValue) Then
                                    line.PtDay(3) = ScannedValue
                                End If

                            Case TagsClass.TagIDsEnum.Day4

                                If Not IsNothing(ScannedValue) Then
                                    line.PtDay(4) = ScannedValue
                                End If

                            Case TagsClass.TagIDsEnum.Day5

                                If Not IsNothing(ScannedValue) Then
                                    line.PtDay(5) = ScannedValue
                                End If


                            Case TagsClass.TagIDsEnum.Day6

                                If Not IsNothing(ScannedValue) Then
                                    line.PtDay(6) = ScannedValue
                                End If


                            Case TagsClass.TagIDsEnum.Day7

                                If Not IsNothing(ScannedValue) Then
                                    line.PtDay(7) = ScannedValue
                                End If

                            Case TagsClass.TagIDsEnum.PtHStatus

                                If Not IsNothing(ScannedValue) Then
                                    line.PtStatus = ScannedValue
                                End If

                            Case TagsClass.TagIDsEnum.PtPosted

                                If Not IsNothing(ScannedValue) Then
                                    ' The posted tag's value sets PtPostToPayroll.
                                    line.PtPostToPayroll = ScannedValue
                                End If

                        End Select

                        ' Only the works number case sets SW_IsLineOK to False. The failing cell
                        ' is selected and named in the message before the function returns False.
                        If SW_IsLineOK = False Then

                            Dim CellRef As String = excelHelper.FuncGetColumnLetterFromNumber(.ExcelColumnNo) & templateStructure.RowCurrent
                            excelHelper.ActiveSheetSelectCellRange(CellRef)

                            MsgBox(LineErrtxt & " in cell " & CellRef, MsgBoxStyle.Critical, ApplicationName)

                            Exit Function
                        End If


                    End If
                    counter += 1

                End If
            End With
        Next


        ' Records the sheet row, so that results and errors can be written back to the same row
        ' during posting.
        line.RowNumber = templateStructure.RowCurrent

        transLineCount += 1

        ' True means the row was read, not that it is free of errors. Recorded errors are checked
        ' later in validateAndConfirm through RowHasError.
        Import_Line = True

    End Function


    ''' <summary>
    ''' Prepares the current line for posting, shows a summary or checks for errors, and posts when
    ''' the reply is "OK". It returns False if stage 1 fails, or if errors are found while no
    ''' summary is shown. Once the user confirms it returns True, whatever PostTransaction returns.
    ''' Posting failures are reported through the row cell and TransactionStaus instead.
    ''' </summary>
    Function validateAndConfirm(ByRef TransactionStaus As zSage200TransactionStatus, EvaluationMsg As String) As Boolean


        ' A "don't show again" choice stored for the current cell overrides the summary switch
        ' read from settings.
        If windowManager.frmSummaryDisplayIsDonShowAgain(templateStructControl.GetCurrentAlCell) = True Then
            SW_displaySummary = False
        End If

        Dim errText As String = ""

        Dim _chrgRate As Double = 0
        Dim _costRate As Double = 0
        Dim _statusString As String = ""
        Dim errMsg As String = ""
        TimesheetPostLine = Nothing
        TimesheetPostLine = New SageLine200projectTimesheetPostLine

        Dim ThisLine As transLinesObj

        ' ThisLine refers to the same object as line, so the hours and date set below are written
        ' into line itself.
        ThisLine = line

        If isSimpleList = False Then
            '
            ' Use the first day that has hours
            '
            For i As Integer = 1 To 7
                ' Uses the first day with positive hours. For example, PtDay = 0,0,4,0,6,0,0 gives
                ' PtHours = 4 and PtDate = week start + 2 days. If no day is positive, PtHours
                ' stays 0 and PtDate keeps its earlier value.
                If ThisLine.PtDay(i) > 0 Then
                    ThisLine.PtHours = ThisLine.PtDay(i)
                    ThisLine.PtDate = DateAdd(DateInterval.Day, i - 1, transHeader.PtHFirstDayDate)
                    Exit For
                End If
            Next


        End If

        ' Stage 1 runs only for this first entry. In weekly mode PostTransaction builds and runs
        ' stage 1 for each further day.
        Call putLineInTimesheetPostLine(TimesheetPostLine, ThisLine.PtHours)

        ' Stage 1 resolves the rates and status text that are used for the summary amounts below.
        If TimesheetPostLine.PostLineStage1(errText) = True Then
            _chrgRate = TimesheetPostLine.SetPtChrgeRate
            _costRate = TimesheetPostLine.SetPtCostRate
            _statusString = TimesheetPostLine.SetStatusString
        Else

            ' A stage 1 failure is written to the posted column and shown, and the function
            ' returns False without posting.
            excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & errText)
            errMsg = "Row: " & line.RowNumber & " Errors, see PtPosted column for more details..."

            MsgBox("Error: " & errText, vbCritical, ApplicationName)
            validateAndConfirm = False
            Exit Function
        End If
        ThisLine = Nothing

        LastErrorPosition2 = "SaveTransaction stage 1"
        Dim bUserReplyResult As String = ""

        Dim CreateTransOK As Boolean = False


        ' Reset so that every path that exits before the user replies "OK" returns False.
        validateAndConfirm = False
        LastErrorPosition2 = "SaveTransaction stage 2"


        Dim summaryData2 As ImportTransSummaryTime
        summaryData2 = New ImportTransSummaryTime("TimeSheet", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)


        With line

            If SW_displaySummary = True Then
                If isSimpleList Then
                    ' Amounts are rate times hours. For example, 7.5 hours at a cost rate of 20
                    ' and a charge rate of 40 give a cost of 150 and a charge of 300.
                    summaryData2.AddItem(.PtHWorksNumber, .PtDate, .PtHours, _costRate * .PtHours, _chrgRate * .PtHours, .PtHProjectCode, .PtProjectItem, "", False)
                Else

                    Dim FromDate As Date = transHeader.PtHFirstDayDate

                    For i As Integer = 1 To 7
                        Dim _date As Date = DateAdd(DateInterval.Day, i - 1, FromDate)
                        If .PtDay(i) > 0 Then

                            summaryData2.AddItem(.PtHWorksNumber, _date, .PtDay(i), _costRate * .PtDay(i), _chrgRate * .PtDay(i), .PtHProjectCode, .PtProjectItem, "", False)
                        Else
                            ' Days without hours still get a summary row with non-breaking spaces,
                            ' so the week always shows seven rows in date order.
                            summaryData2.AddItem("&nbsp;", _date, 0, 0, 0, "&nbsp;", "&nbsp;", "&nbsp;", False)
                        End If
                    Next

                End If
            End If
            ' Row errors gathered by Import_Line are written to the posted column before the
            ' summary appears, so they stay visible even if posting is cancelled.
            If .RowHasError = True Then
                excelHelper.ActiveSheetSetCellTextRef(.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & .RowErrorText)
            End If
        End With

        LastErrorPosition2 = "SaveTransaction stage 10"

        ' Only errors recorded on the current row set errMsg.
        If line.RowHasError = True Then
            errMsg = "Errors, see PtPosted column for more details..."
        End If


        If SW_displaySummary = True Then

            Dim summaryHTML As New HTMLSummary



            With summaryHTML
                LastErrorPosition2 = "SaveTransaction stage 30"
                .StartSummary()

                ' The heading names the company code and name that are currently selected, which
                ' lets the user confirm the target before posting.
                .AppendLine("<b>Time Sheet</b> posting into:<b>" & acc.CurrentOLECode & " - " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small>")
                .AppendLine("Timesheet Line Status:" & _statusString)

                If errMsg <> "" Then
                    .AppendLine("<strong>" & errMsg & "</strong>")
                End If
                .AppendLine("")

                .AppendLine("Stop when no PtNarative")
                If registration.ApplyEvalRestrictions = True Then
                    .AppendLine("<strong>" & EvaluationMsg & "</strong>")
                End If

                summaryData2.GetSummaryTxt(summaryHTML)


                Dim WherePostedHelpTxt As New wherePostedTxtClass
                WherePostedHelpTxt.GetPostingHelp_Timesheet(summaryHTML)
                WherePostedHelpTxt = Nothing

                Dim txt As String = registration.profeaturesList.GetBottomRegText
                If txt <> "" Then
                    .AppendLine(txt)
                End If

                .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>")

                .EndSummary()

            End With

            '
            ' Select First Line out of data area
            '
            excelHelper.ActiveSheetSelectCellRef(templateStructure.PostTrans_DataStartRow, 1)

            ' Selects a cell outside the data area and hides the status window while the modal
            ' summary is open. The status window is shown again afterwards.
            LastErrorPosition2 = "SaveTransaction stage 40"
            Call windowManager.frmStatusTempHide()
            Dim _summaryDisplayOptions = New zWindowManager.SummaryDisplayOptionsClass

            _summaryDisplayOptions.ErrorText = errMsg
            _summaryDisplayOptions.HideCancelALLBut = True

            ' The returned string is the user's choice, and only "OK" leads to posting.
            bUserReplyResult = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, False,
                                                               "Post TimeSheet Summary",
                                                               summaryHTML.GetText & templateStructure.tagDefinitions.GetDevNotesIfNeedBe,
                                                               _summaryDisplayOptions)

            Call windowManager.frmStatusTempShowAgain()

        Else

            ' Not Summary Page Display 
            If errMsg <> "" Then
                ' Without a summary there is no chance to confirm, so any row error blocks posting
                ' for this row.
                MsgBox(errMsg, MsgBoxStyle.Critical, "VALIDATION")
                Exit Function
            End If

            bUserReplyResult = "OK"
        End If

        ' In both paths posting happens only after an "OK", whether the user gave it or it was set
        ' because no summary was shown.
        If bUserReplyResult = "OK" Then

            LastErrorPosition2 = "SaveTransaction stage 40"
            validateAndConfirm = True


            ' The result is not returned to the caller. It only decides whether the posting
            ' reference is written back.
            CreateTransOK = PostTransaction(TransactionStaus)

            LastErrorPosition2 = "SaveTransaction stage 50"

            If CreateTransOK = True Then
                Dim strStatus As String = "POSTED"
                transFunctions.WriteRefToCellIfNeedBe(strStatus)
            End If

        End If

    End Function


    ''' <summary>
    ''' Runs stage 2 for the current line and writes the outcome and totals to the row. Each row
    ''' adds exactly one to either Count_Update or Count_Error in TransactionStaus. It relies on
    ''' TimesheetPostLine having passed stage 1 in validateAndConfirm, and it returns False on any
    ''' posting failure.
    ''' </summary>
    Function PostTransaction(ByRef TransactionStaus As zSage200TransactionStatus) As Boolean

        PostTransaction = True


        Dim ErrorText As String = ""
        Dim TransLoopCount As Long = 0

        With line

            If isSimpleList = True Then


                '
                ' Hours recorded, simple 1 line Timesheet entry
                '
                If TimesheetPostLine.PostLineStage2(ErrorText) = True Then

                    ' The posted column receives the record number reported by the post line.
                    Call excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED:" & TimesheetPostLine.postedRecordNumber)
                    TransactionStaus.Count_Update += 1

                    If PtTotalChrgeColumnNo > 0 Then
                        ' The total is computed as resolved rate times hours. For example, a
                        ' charge rate of 40 and 7.5 hours writes 300.
                        Call excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, PtTotalChrgeColumnNo, TimesheetPostLine.SetPtChrgeRate * TimesheetPostLine.PtHours)
                    End If

                    If PtTotalCostColumnNo > 0 Then
                        Call excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, PtTotalCostColumnNo, TimesheetPostLine.SetPtCostRate * TimesheetPostLine.PtHours)
                    End If

                Else
                    excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & ErrorText)
                    TransactionStaus.Count_Error += 1
                    PostTransaction = False
                End If

            Else
                '
                ' Loop for Hours for each day 
                '
                Dim FromDate As Date = transHeader.PtHFirstDayDate

                Dim ErrorsTotalChrgeColumnNo As Double = 0
                Dim ErrorsTotalCostColumnNo As Double = 0
                Dim LineHasErrors As Boolean = False
                Dim FirstDay As Boolean = True


                ' Posts one timesheet entry for each day with positive hours. For example, days 3
                ' and 5 with 4 and 6 hours at a charge rate of 50 post two entries, dated start +
                ' 2 and start + 4, and give a charge total of 200 + 300 = 500.
                For i As Integer = 1 To 7

                    If .PtDay(i) > 0 Then
                        Dim _date As Date = DateAdd(DateInterval.Day, i - 1, FromDate)

                        ' The first positive day reuses TimesheetPostLine, which
                        ' validateAndConfirm already ran through stage 1 with this same day's
                        ' hours and date, so only stage 2 is needed here.
                        If FirstDay = True Then

                            If TimesheetPostLine.PostLineStage2(ErrorText) = True Then

                                ErrorsTotalChrgeColumnNo += TimesheetPostLine.SetPtChrgeRate * .PtDay(i)
                                ErrorsTotalCostColumnNo += TimesheetPostLine.SetPtCostRate * .PtDay(i)

                            Else

                                LineHasErrors = True
                                PostTransaction = False
                                Exit For

                            End If
                            FirstDay = False
                        Else
                            ' Every later day needs its own post line with its own date, and it
                            ' must pass stage 1 before stage 2. The first failure ends the loop,
                            ' and the remaining days are not attempted.
                            Dim DayPostLine As SageLine200projectTimesheetPostLine = New SageLine200projectTimesheetPostLine
                            Call putLineInTimesheetPostLine(DayPostLine, .PtDay(i))
                            DayPostLine.PtDate = _date

                            If DayPostLine.PostLineStage1(ErrorText) = False Then
                                LineHasErrors = True
                                PostTransaction = False
                                Exit For
                            End If

                            If DayPostLine.PostLineStage2(ErrorText) = True Then

                                ErrorsTotalChrgeColumnNo += DayPostLine.SetPtChrgeRate * .PtDay(i)
                                ErrorsTotalCostColumnNo += DayPostLine.SetPtCostRate * .PtDay(i)


                            Else

                                LineHasErrors = True
                                PostTransaction = False
                                Exit For

                            End If
                            DayPostLine = Nothing
                        End If

                    End If
                Next

                ' Totals are written even after a failure. They then cover only the days that
                ' reached a successful stage 2.
                If PtTotalChrgeColumnNo > 0 Then
                    Call excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, PtTotalChrgeColumnNo, ErrorsTotalChrgeColumnNo)
                End If


                If PtTotalCostColumnNo > 0 Then
                    Call excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, PtTotalCostColumnNo, ErrorsTotalCostColumnNo)
                End If

                If LineHasErrors = True Then
                    '
                    ' Has Error
                    '

                    If ErrorText = "Contract Failure: Entered by cannot be null or empty." Then
                        ' This one error text is extended with a hint that the current user must
                        ' be set up as a resource.
                        ErrorText = "Contract Failure: Entered by cannot be null or empty.  You as a user must be defined in resources with in Sage 200, please check correct"
                    End If
                    Call excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & ErrorText)
                    TransactionStaus.Count_Error += 1
                Else
                    '
                    ' Posted OK
                    '
                    Call excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED:" & TimesheetPostLine.postedRecordNumber)
                    ' On success the posted column shows the record number of the first day's
                    ' entry only.
                    TransactionStaus.Count_Update += 1
                End If

            End If

        End With


        TransLoopCount += 1

        LastErrorPosition2 = "PostTransaction DONE"


    End Function

    ''' <summary>
    ''' Copies the fields of the current line into the given post line. Hours come from the
    ''' parameter, so the same line can produce one post line for each day. The date is copied from
    ''' line.PtDate, and PostTransaction overrides it for the later days.
    ''' </summary>
    Sub putLineInTimesheetPostLine(TimesheetPostLine As SageLine200projectTimesheetPostLine, PtHours As Decimal)
        With line

            TimesheetPostLine.PtWorksNumber = .PtHWorksNumber
            TimesheetPostLine.PtNarative = .PtNarative

            TimesheetPostLine.PtDate = .PtDate
            TimesheetPostLine.PtHours = PtHours
            TimesheetPostLine.PtProjectCode = .PtHProjectCode
            TimesheetPostLine.PtProjectItem = .PtProjectItem
            TimesheetPostLine.PtPhaseFilter = .PtPhaseFilter


            TimesheetPostLine.PtStatus = .PtStatus
            TimesheetPostLine.PtPostToPayroll = .PtPostToPayroll
            TimesheetPostLine.PtChrgRateType = .PtChrgRateType
            TimesheetPostLine.PtCostRateType = .PtCostRateType
            TimesheetPostLine.PtCostRate = .PtCostRate
            TimesheetPostLine.PtChrgeRate = .PtChrgeRate

        End With
    End Sub


    ''' <summary>
    ''' Joins a location and a bin with "/", so "A1" and "B2" give "A1/B2". An empty bin returns the
    ''' location alone.
    ''' </summary>
    Function GetMoveText(Loc As String, Bin As String) As String
        If Bin <> "" Then
            GetMoveText = Loc & "/" & Bin
        Else
            GetMoveText = Loc
        End If
    End Function

    ''' <summary>
    ''' Appends an error to a row's text, separated by ", ". For example, "missing date" followed by
    ''' "Charge Rate is required" becomes "missing date, Charge Rate is required".
    ''' </summary>
    Sub AddErrorToRow(line As transLinesObj, ErrText As String)
        With line
            If .RowHasError = True Then
                .RowErrorText = .RowErrorText & ", " & ErrText
            Else
                .RowErrorText = .RowErrorText & ErrText
                .RowHasError = True
            End If
        End With

        ' Dereferences transHeader, so StartTransaction must have run before any row error is
        ' recorded.
        transHeader.ErrorCount += 1

    End Sub
End Class
