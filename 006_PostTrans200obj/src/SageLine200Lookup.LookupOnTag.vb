Option Explicit On

Partial Public Class SageLine200Lookup
    Inherits zLookupCommonCode

    ''' <summary>
    ''' Runs the search configured for the tag in this cell's column and queues the chosen value
    ''' for writing back to the same cell. Returns True when a non-empty result was queued or
    ''' when other cells on the row were updated. Returns False without doing anything when the
    ''' tag is unknown, the cell holds a formula or the cell is empty. When a company cannot be
    ''' opened, or a required stock record is not found, it returns False at once and skips the
    ''' associated-value step at the end.
    ''' </summary>
    Public Function DoLookupOnTag(ByVal row As Long, ByVal col As Long, ByVal TagNameCellTxt As String, Optional ByVal ReturnComma As Boolean = False, Optional ByVal doingHeadering As Boolean = False) As Boolean
        ' Starts False and is set True only after the search block, at the write-back or at the
        ' associated-value check. So every early Return in the branches below hands back False,
        ' whichever branch it sits in.
        Dim lookedUp As Boolean
        ' The company is worked out per row, so on a sheet with several companies each search
        ' opens the company that belongs to this row.
        Dim companyCode As String = Globals.templateStructControl.GetMultiCompanyCode(row)
        ' Each stage marker overwrites the one before it in this shared global, so after a failure
        ' it holds the last stage reached. On a full path the stages run 1, 10, 20, 30, 40 or 45,
        ' 50 and DONE, in that order.
        Globals.LastErrorPosition2 = "DoLookupOnTag stage 1"
        ' Stays empty unless a branch assigns it. An empty string at the end means nothing is
        ' queued for this cell: the search was cancelled, found nothing or never ran.
        Dim result As String = ""
        ' Only the BOM item branch fills this, from a sheet setting picked by a prefix character.
        ' It is handed to LookUpAssociatedValues at the end and is empty for every other lookup
        ' type.
        Dim bomItemType As String = ""
        lookedUp = False
        Dim tagNameOption As New zTagNameOption
        ' The definition lookup uses the name that zTagNameOption takes out of TagNameCellTxt with
        ' option 0, not the raw cell text. The address search further down still receives the
        ' whole TagNameCellTxt.
        Dim tagName As String = tagNameOption.getTagName(TagNameCellTxt, 0)
        ' An unmatched name leaves tag as Nothing. The check below turns that into a False result
        ' before any sheet cell is read.
        Dim tag As zTag = Globals.templateStructure.tagDefinitions.GetTagByName(tagName, False)
        ' Every row other than 2 searches with this flag off. Several branches ignore it and pass
        ' a fixed True or False, so a change to the top-row rule does not reach those searches.
        Dim isTopRow As Boolean = False
        ' Row 2 is treated as the top row. Most searches receive this flag, but some pass
        ' False or True explicitly instead.
        If row = 2 Then isTopRow = True
        ' Set by the helpers it is passed to (writeAssociatedColumn, updateADJLine and
        ' LookUpAssociatedValues) when they queue writes to other cells. It is the only way the
        ' bin searches can report success, because they never fill result.
        Dim otherCellsUpdated As Boolean = False

        ' An unknown tag name means no lookup at all: the method returns False without
        ' touching the sheet.
        If Not IsNothing(tag) Then
            ' For lookup tags this holds the caption followed by the lookup type. For list tags it
            ' holds the list items themselves. It is only used after the formula and empty-cell
            ' checks pass.
            Dim conversionList As String = tag.ConversionList
            Globals.LastErrorPosition2 = "DoLookupOnTag stage 10"
            ' The displayed text is what gets searched and what the empty-cell test checks. The
            ' formula is fetched separately, so a formula that shows text still blocks the lookup.
            Dim cellText As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, col)
            Dim cellFormula As String = Globals.excelHelper.ActiveSheetGetCellFormulaByRef(row, col)
            ' A cell whose formula starts with "=" is never overwritten by a looked-up value.
            ' An empty cell gives no text to search on. Both cases return before any company
            ' is opened and before associated values are looked up.
            If Left(cellFormula, 1) = "=" Or cellText = "" Then Return lookedUp
            ' With an empty conversion list no search runs. The associated-value step below
            ' still runs with an empty result.
            If conversionList <> "" Then
                ' The appended comma ends the list with a separator, so the caption and the
                ' type can both be read from it in turn.
                conversionList &= ","
                ' Only lookup, string-pair list, simple list and Calc conversions are handled. Any
                ' other conversion kind falls through with result empty, and the associated-value
                ' step still runs.
                Select Case tag.ConID
                    Case zTag.conversionType.Lookup, zTag.conversionType.LookupBlank
                        Globals.LastErrorPosition2 = "DoLookupOnTag stage 20"
                        ' The first code taken from the list is the caption, used in many dialogs
                        ' as "Select " followed by the caption. Example: a list Customer,CUST
                        ' becomes Customer,CUST, once the comma is added, giving the caption
                        ' Customer here and the type CUST on the next call.
                        Dim lookupCaption As String = Globals.Tools.Text.ExtractCode(conversionList, True, ",")
                        ' The type is upper-cased so that the upper-case Case labels below
                        ' match however the template spells it.
                        Dim lookupType As String = UCase(Globals.Tools.Text.ExtractCode(conversionList, True, ","))
                        ' The stage marker includes the lookup type, so the recorded position
                        ' shows which search was running.
                        Globals.LastErrorPosition2 = "DoLookupOnTag stage 30" & lookupType
                        ' Each Case below is an exact upper-case type name. A name that matches
                        ' none of them reaches Case Else at the end, which treats it as an
                        ' analysis code type.
                        Select Case lookupType
                            Case "PROJECTTIMEPROJECTCODE"
                                ' Every case that needs the accounting database opens the
                                ' row's company first. If that fails, the method returns False
                                ' with nothing written and no associated values looked up.
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' Restricted to live projects that accept costs; the
                                    ' caption uses the company's own term for a project.
                                    result = Globals.acc.curDB.jobCosting.project.SearchForTyedSoFar(isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project), True, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly)
                                Else
                                    ' Every branch follows this pattern. A company that cannot be
                                    ' opened ends the method here with False, before anything is
                                    ' queued for the cell and before associated values are looked
                                    ' up.
                                    Return lookedUp
                                End If

                            ' Resource search by works number. The top-row flag is fixed at False
                            ' here rather than taken from the row.
                            Case "PROJECTTIMERESOURCEBYWORKSNUMBER"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The typed text is matched through the works-number search.
                                    ' The string returned is written to this cell like any other
                                    ' result.
                                    result = Globals.acc.curDB.jobCosting.resource.SearchForTyedSoFarByWorksNumber(False, cellText, "Search for Project Resource by Works Number", True)
                                Else
                                    Return lookedUp
                                End If

                            ' The expense category search takes no top-row flag. Only the typed
                            ' text, a fixed caption and False are passed.
                            Case "PROJECTTIMEEXPCATEGORY"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.expense.expenseCat.SearchForTyedSoFar(cellText, "Search for Expense Category", False)
                                Else
                                    Return lookedUp
                                End If

                            ' The expense item search also takes no top-row flag. Its empty fourth
                            ' argument is passed as it is.
                            Case "PROJECTTIMEEXPITEM"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.expense.expenseItem.SearchForTyedSoFar(cellText, "Search for Expense Item ", "", False)
                                Else
                                    Return lookedUp
                                End If

                            ' Project item lookup for adjustment lines. It needs the adjustment
                            ' type, the project and the phase from this row before it can choose
                            ' between cost and revenue items.
                            Case "PROJECTADJITEMCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The other header reads in this method ask for row 0, but
                                    ' this one passes the current row to readHeaderValue for
                                    ' header tag 17.
                                    Dim adjType As String = CStr(Globals.transHeaderMappings.readHeaderValue(17, row, False))
                                    ' For adjustments, project and phase come from 101 and 102 on
                                    ' this row, not from 10 and 11 as in the timesheet item
                                    ' branch.
                                    Dim projCode As String = GetValueStrFromOtherCol(row, 101, False)
                                    Dim phaseCode As String = GetValueStrFromOtherCol(row, 102, False)
                                    ' Called for its effect on the variable. The search below
                                    ' receives the adjusted value, not the raw text from the
                                    ' other column.
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(projCode, ",")
                                    ' The phase value gets the same extraction call as the project
                                    ' before both are passed to the item search.
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(phaseCode, ",")
                                    ' The first three characters of the value read here pick
                                    ' cost (COS, COP) or revenue
                                    ' (REV, ROP) items. Any other prefix runs no search and
                                    ' writes nothing.
                                    Dim adjPrefix As String = UCase(Left(adjType, 3))
                                    ' UCase makes the prefix test case-insensitive. Example: an
                                    ' adjustment type starting "cos" gives COS and searches cost
                                    ' items, and one starting "rev" gives REV and searches revenue
                                    ' items.
                                    Select Case adjPrefix
                                        Case "COS", "COP"
                                            ' The top-row flag is fixed at True here, and the
                                            ' phase code narrows the item search to one phase of
                                            ' the project.
                                            result = Globals.acc.curDB.jobCosting.projectCostItem.SearchForTypedSoFarProjectItem(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost, projCode, True, cellText, "Search for Project Item for Project ", True, "", phaseCode)
                                        Case "REV", "ROP"
                                            ' Same as the cost search except for the revenue
                                            ' costing type. Both prefixes get the same project,
                                            ' phase and caption.
                                            result = Globals.acc.curDB.jobCosting.projectCostItem.SearchForTypedSoFarProjectItem(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.revenue, projCode, True, cellText, "Search for Project Item for Project ", True, "", phaseCode)
                                    End Select
                                Else
                                    Return lookedUp
                                End If

                            ' Phase lookup for adjustment lines. It uses the same header tag 17
                            ' read for the current row and the same project value from 101.
                            Case "PROJECTADJPHASECODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' Header tag 17 is again read for this row rather than for row
                                    ' 0.
                                    Dim adjType As String = CStr(Globals.transHeaderMappings.readHeaderValue(17, row, False))
                                    Dim projCode As String = GetValueStrFromOtherCol(row, 101, False)
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(projCode, ",")
                                    ' Same three-character rule as above. COS and COP pass
                                    ' True to the phase search, REV and ROP pass False, and
                                    ' any other prefix runs no search.
                                    Dim adjPrefix As String = UCase(Left(adjType, 3))
                                    ' The prefix only sets the first argument of the phase search.
                                    ' Project, caption and the fixed top-row True are the same
                                    ' either way.
                                    Select Case adjPrefix
                                        Case "COS", "COP"
                                            result = Globals.acc.curDB.jobCosting.projectCostItem.SearchForTypedSoFarPhaseItem(True, projCode, True, cellText, "Search for Project Phase for Project ", False)
                                        Case "REV", "ROP"
                                            result = Globals.acc.curDB.jobCosting.projectCostItem.SearchForTypedSoFarPhaseItem(False, projCode, True, cellText, "Search for Project Phase for Project ", False)
                                    End Select
                                Else
                                    Return lookedUp
                                End If

                            ' Timesheet item lookup. It reads project and phase from the same row
                            ' and searches cost items only.
                            Case "PROJECTTIMEITEMCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' Project and phase are read from columns 10 and 11 of
                                    ' this row. The project code is then formatted before the
                                    ' item search.
                                    Dim projCode As String = GetValueStrFromOtherCol(row, 10, False)
                                    ' An empty project or phase cell is passed on to the search as
                                    ' an empty string.
                                    Dim phaseCode As String = GetValueStrFromOtherCol(row, 11, False)
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(projCode, ",")
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(phaseCode, ",")
                                    ' Formatting runs on the value already adjusted by the two
                                    ' extraction calls above.
                                    projCode = Globals.acc.curDB.jobCosting.project.formatProjectCode(projCode)
                                    ' Here the top-row flag comes from the row, unlike the
                                    ' adjustment item search. The caption uses the company's own
                                    ' term for a project item.
                                    result = Globals.acc.curDB.jobCosting.projectCostItem.SearchForTypedSoFarProjectItem(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost, projCode, isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem), False, "", phaseCode)
                                Else
                                    Return lookedUp
                                End If

                            ' Expense item lookup. The project can come from the header or the
                            ' line, but the phase comes only from the line.
                            Case "PROJECTEXPENSEITEMCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The header project is read for row 0; a non-empty
                                    ' project on the line replaces it.
                                    Dim projCode As String = CStr(Globals.transHeaderMappings.readHeaderValue(10, 0, False))
                                    ' The project and phase come from 10 and 11, the same values
                                    ' the timesheet item branch reads.
                                    Dim lineProjCode As String = GetValueStrFromOtherCol(row, 10, False)
                                    Dim phaseCode As String = GetValueStrFromOtherCol(row, 11, False)
                                    ' A non-empty project code on the line overrides the
                                    ' header value; an empty line value keeps the header
                                    ' value.
                                    If lineProjCode <> "" Then projCode = lineProjCode
                                    ' Here the project code is formatted before the code is
                                    ' extracted. In the time item branch above, extraction
                                    ' happens first and formatting second.
                                    projCode = Globals.acc.curDB.jobCosting.project.formatProjectCode(projCode)
                                    ' Extraction acts on the already formatted project code.
                                    ' phaseCode gets no extraction in this branch.
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(projCode, ",")
                                    result = Globals.acc.curDB.jobCosting.projectCostItem.SearchForTypedSoFarProjectItem(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost, projCode, isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem), False, "", phaseCode)
                                Else
                                    Return lookedUp
                                End If

                            ' Timesheet phase lookup. It searches the timesheet's items-and-phases
                            ' list rather than the project cost item list used by the adjustment
                            ' phase branch.
                            Case "PROJECTTIMEPHASECODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' Only the line's project is read here; this branch has no
                                    ' header fallback.
                                    Dim projCode As String = GetValueStrFromOtherCol(row, 10, False)
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(projCode, ",")
                                    ' The phase search is limited to the project in column 10
                                    ' of this row.
                                    result = Globals.acc.curDB.jobCosting.timesheet.ProjectTimesheetItemsAndPhases.SearchForTypedSoFarPhaseItem(cellText, "Search for Project Phase for Project ", projCode)
                                Else
                                    Return lookedUp
                                End If

                            ' Adjustment project lookup, limited to live projects like the plain
                            ' live-project lookup further down.
                            Case "PROJECTADJCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' Live projects only. Unlike the plain live-project
                                    ' lookup, the fifth argument here is True.
                                    result = Globals.acc.curDB.jobCosting.project.SearchForTyedSoFar(isTopRow, cellText, "Select LIVE " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project), True, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobOnly)
                                Else
                                    Return lookedUp
                                End If

                            ' Charge rate search for timesheet lines. The caption is fixed text,
                            ' not taken from the conversion list.
                            Case "PROJECTTIMECHARGERATE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.timesheet.ChrgRate.SearchForTyedSoFar(isTopRow, cellText, "Select Charge Rate", True)
                                Else
                                    Return lookedUp
                                End If

                            ' Cost rate search, built the same way as the charge rate search but
                            ' over its own rate list.
                            Case "PROJECTTIMECOSTRATE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.timesheet.CostRate.SearchForTyedSoFar(isTopRow, cellText, "Select Cost Rate", True)
                                Else
                                    Return lookedUp
                                End If

                            ' Project lookup on transaction lines. The transaction type decides
                            ' both which projects are offered and whether the account code filters
                            ' them.
                            Case "PROJECTCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The header structure is re-read before the header values
                                    ' are used below, so they come from the rows above the tag
                                    ' line.
                                    Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()
                                    ' Each header value is read for row 0 and replaced by a
                                    ' non-empty value on this line. Example: header type SI with
                                    ' line type PI gives PI, so the purchase search runs.
                                    Dim transType As String = CStr(Globals.transHeaderMappings.readHeaderValue(3, 0, False))
                                    Dim lineTransType As String = GetValueStrFromOtherCol(row, 3, False)
                                    If lineTransType <> "" Then transType = lineTransType
                                    ' The account code comes from header tag 4. As with the type,
                                    ' a non-empty line value wins.
                                    Dim accountCode As String = CStr(Globals.transHeaderMappings.readHeaderValue(4, 0, False))
                                    Dim lineAccountCode As String = GetValueStrFromOtherCol(row, 4, False)
                                    If lineAccountCode <> "" Then accountCode = lineAccountCode
                                    ' Purchase types (leading P, any case) search cost-only
                                    ' live projects with no account filter, so the account
                                    ' code is cleared. All other types search sales projects
                                    ' filtered by the account code, which can come from the
                                    ' header or be overridden by the line.
                                    If UCase(Left(transType, 1)) = "P" Then
                                        ' Clearing the account means a purchase line never filters
                                        ' projects by account, even when the header or the line
                                        ' holds one.
                                        accountCode = ""
                                        result = Globals.acc.curDB.jobCosting.project.SearchForTyedSoFar(isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project), True, accountCode, SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly)
                                    Else
                                        ' Only the sales path adjusts the account code before it
                                        ' is used as the filter.
                                        Globals.Tools.Text.ExtractCodeIfNeedBe(accountCode, ",")
                                        result = Globals.acc.curDB.jobCosting.project.SearchForTyedSoFar(isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project), True, accountCode, SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobSalesOnly)
                                    End If
                                Else
                                    Return lookedUp
                                End If

                            ' Project phase lookup on transaction lines. Header rows above the
                            ' data start skip everything, including opening the company.
                            Case "PROJECTPHASE"
                                ' Rows above the first data row run no search, so result stays
                                ' empty. Associated values are still looked up for them.
                                If Not (row < Globals.templateStructure.PostTrans_DataStartRow) Then
                                    If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                        Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()
                                        ' The transaction type comes from header tag 3 and is
                                        ' overridden by a non-empty line value, exactly as in the
                                        ' project lookup.
                                        Dim transType As String = CStr(Globals.transHeaderMappings.readHeaderValue(3, 0, False))
                                        Dim lineTransType As String = GetValueStrFromOtherCol(row, 3, False)
                                        If lineTransType <> "" Then transType = lineTransType
                                        Dim isPurchase As Boolean = False
                                        ' The test is case-insensitive, so both PI and pi give a
                                        ' purchase search.
                                        If UCase(Left(transType, 1)) = "P" Then isPurchase = True
                                        ' The header project can be overridden by column 64 of
                                        ' the line. The purchase flag comes from the same
                                        ' transaction type rule as the project lookup.
                                        Dim projCode As String = CStr(Globals.transHeaderMappings.readHeaderValue(8, 0, False))
                                        Dim lineProjCode As String = GetValueStrFromOtherCol(row, 64, False)
                                        If lineProjCode <> "" Then projCode = lineProjCode
                                        ' Formatting comes before extraction here: the same order
                                        ' as the expense item branch and the reverse of the
                                        ' timesheet item branch.
                                        projCode = Globals.acc.curDB.jobCosting.project.formatProjectCode(projCode)
                                        Globals.Tools.Text.ExtractCodeIfNeedBe(projCode, ",")
                                        ' The phase search receives the purchase flag, the top-row
                                        ' flag from the row, and the company's term for the phase
                                        ' level as its caption.
                                        result = Globals.acc.curDB.jobCosting.projectCostItem.SearchForTypedSoFarPhaseItem(isPurchase, projCode, isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.PhaseLevel), False)
                                    Else
                                        Return lookedUp
                                    End If
                                End If

                            ' Project item lookup on transaction lines. It uses the same data-row
                            ' guard, header fallbacks and project column 64 as the phase lookup.
                            Case "PROJECTCOSTCODE"
                                If Not (row < Globals.templateStructure.PostTrans_DataStartRow) Then
                                    If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                        Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()
                                        ' Transaction type: header tag 3, replaced by a non-empty
                                        ' line value.
                                        Dim transType As String = CStr(Globals.transHeaderMappings.readHeaderValue(3, 0, False))
                                        Dim lineTransType As String = GetValueStrFromOtherCol(row, 3, False)
                                        If lineTransType <> "" Then transType = lineTransType
                                        Dim isPurchase As Boolean = False
                                        If UCase(Left(transType, 1)) = "P" Then isPurchase = True
                                        ' The header project comes from tag 8. The line value from
                                        ' 64 replaces it further down, after the phase is read.
                                        Dim projCode As String = CStr(Globals.transHeaderMappings.readHeaderValue(8, 0, False))
                                        Dim lineProjCode As String = GetValueStrFromOtherCol(row, 64, False)
                                        ' The phase from column 65 narrows the item search to
                                        ' that phase of the project.
                                        Dim phaseCode As String = GetValueStrFromOtherCol(row, 65, False)
                                        If lineProjCode <> "" Then projCode = lineProjCode
                                        ' Formatting comes before extraction here, as in the phase
                                        ' lookup.
                                        projCode = Globals.acc.curDB.jobCosting.project.formatProjectCode(projCode)
                                        Globals.Tools.Text.ExtractCodeIfNeedBe(projCode, ",")
                                        ' Only an upper-case leading S selects revenue items.
                                        ' Anything else, including a lower-case s or an empty
                                        ' type, searches cost items.
                                        If transType.StartsWith("S") Then
                                            ' Sales types get revenue items, filtered by the
                                            ' project and phase from this row.
                                            result = Globals.acc.curDB.jobCosting.projectCostItem.SearchForTypedSoFarProjectItem(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.revenue, projCode, isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem), False, "", phaseCode)
                                        Else
                                            ' Every other type gets cost items, with the same
                                            ' project, phase and caption arguments.
                                            result = Globals.acc.curDB.jobCosting.projectCostItem.SearchForTypedSoFarProjectItem(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost, projCode, isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem), False, "", phaseCode)
                                        End If
                                    Else
                                        Return lookedUp
                                    End If
                                End If

                            ' Plain project item search over the whole item list. No project,
                            ' phase or top-row flag is passed.
                            Case "PROJECTITEM"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.costItem.SearchForTyedSoFar(cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem), False)
                                Else
                                    Return lookedUp
                                End If

                            ' Template search, with the caption taken from the conversion list.
                            Case "PROJECTTEMPLATE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.projectTemplate.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Project status search. The caption adds a suffix to the company's
                            ' term for a project.
                            Case "PROJECTSTATUS"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.projectStatus.SearchForTyedSoFar(isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " Satus")
                                Else
                                    Return lookedUp
                                End If

                            ' Live projects only, with the fifth argument False. The adjustment
                            ' project lookup passes True for the same group type.
                            Case "PROJECTLIVE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.project.SearchForTyedSoFar(isTopRow, cellText, "Select LIVE " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project), False, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobOnly)
                                Else
                                    Return lookedUp
                                End If

                            ' All projects whatever their status, with the fifth argument False
                            ' and no account filter.
                            Case "PROJECT"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' Searches every project, not only live ones, as the "Any"
                                    ' caption says.
                                    result = Globals.acc.curDB.jobCosting.project.SearchForTyedSoFar(isTopRow, cellText, "Select Any " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project), False, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.Job)
                                Else
                                    Return lookedUp
                                End If

                            ' Unit of measure search for projects, with the caption from the
                            ' conversion list.
                            Case "PROJECTUOM"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.projectUOM.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Time and materials pricing rule search, with the caption from the
                            ' conversion list.
                            Case "PROJECTTIMEANDMATERIALSPRICINGRULE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Group level search. The caption uses the company's term for the
                            ' phase level, not a separate group-level term.
                            Case "PROJECTGROUPLEVEL"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.projectGroupLevel.SearchForTyedSoFar(isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.PhaseLevel))
                                Else
                                    Return lookedUp
                                End If

                            ' Item type search. The caption uses the company's term for a project
                            ' item type.
                            Case "PROJECTITEMTYPE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.costItemType.SearchForTyedSoFar(isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItemType))
                                Else
                                    Return lookedUp
                                End If

                            ' Group search. The caption uses the company's term for a group.
                            Case "PROJECTGROUP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.jobCosting.projectGroup.SearchForTyedSoFar(isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group))
                                Else
                                    Return lookedUp
                                End If

                            ' Level search that can return either an item or a group, chosen by
                            ' the first character of the typed text.
                            Case "PROJECTL1_10"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' A copy is taken so the dot can be removed for the group
                                    ' search while cellText stays as typed for the
                                    ' associated-value step at the end.
                                    Dim searchText As String = cellText
                                    ' A leading "." switches from item search to group search.
                                    ' The dot is removed before searching and put back on the
                                    ' result. Example: ".ABC" searches groups for "ABC" and
                                    ' returns "." plus the chosen group. If the group search
                                    ' comes back empty, result is "." alone, which is still
                                    ' non-empty and is written to the cell.
                                    If Left(searchText, 1) = "." Then
                                        ' Exactly one character is dropped from the left, so a
                                        ' lone dot leaves an empty search text.
                                        searchText = Right(searchText, Len(searchText) - 1)
                                        ' The group search always runs with the top-row flag
                                        ' False. Its caption joins the project and group terms
                                        ' with a slash.
                                        result = "." & Globals.acc.curDB.jobCosting.projectGroup.SearchForTyedSoFar(False, searchText, "Search For " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & "/" & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group))
                                    Else
                                        ' The item search receives cellText directly. On this path
                                        ' it equals searchText, because no dot was removed.
                                        result = Globals.acc.curDB.jobCosting.costItem.SearchForTyedSoFar(cellText, "Search for " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem), False)
                                    End If
                                Else
                                    Return lookedUp
                                End If

                            ' Searches either projects or templates. The choice depends on the
                            ' opened company's project code settings and on either the typed text
                            ' or the keyboard state.
                            Case "PJLIST"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Dim searchProjects As Boolean = False
                                    ' When project codes are generated automatically, numeric
                                    ' text means a project search and anything else a template
                                    ' search. Otherwise the Caps Lock state at the moment of
                                    ' the lookup picks projects (on) or templates (off).
                                    If Globals.acc.curDB.jobCosting.defaults.AutoGenerateProjCodes() Then
                                        ' Example: with automatic codes, 1234 searches projects
                                        ' and ABC searches templates.
                                        If Globals.Tools.Text.isANumber(cellText) Then searchProjects = True
                                    Else
                                        ' The Caps Lock state is read at the time of the lookup,
                                        ' so the same text can lead to different searches at
                                        ' different times.
                                        If My.Computer.Keyboard.CapsLock Then searchProjects = True
                                    End If
                                    If searchProjects Then
                                        ' Project search over all projects, with the company's
                                        ' project term in the caption and no account filter.
                                        result = Globals.acc.curDB.jobCosting.project.SearchForTyedSoFar(isTopRow, cellText, "Select " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project), False, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.Job)
                                    Else
                                        ' Template search with a fixed caption.
                                        result = Globals.acc.curDB.jobCosting.projectTemplate.SearchForTyedSoFar(isTopRow, cellText, "Select Template")
                                    End If
                                Else
                                    Return lookedUp
                                End If

                            ' Additional-field lookup, handed over to a separate tree lookup
                            ' object made for this call.
                            Case "PROJADDFIELD"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Dim treeLookup As SageLine200ProjectTreeLookupLine
                                    treeLookup = New SageLine200ProjectTreeLookupLine()
                                    ' The tree lookup receives this object, the tag and the
                                    ' cell position so that it can work with the sheet
                                    ' directly.
                                    result = treeLookup.SearchForTyedSoFar(Me, isTopRow, cellText, tag, row, col)
                                    ' The local reference is dropped once the result has been
                                    ' taken.
                                    treeLookup = Nothing
                                Else
                                    Return lookedUp
                                End If

                            ' User search in the opened company, with the caption from the
                            ' conversion list.
                            Case "SAGEUSER"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.lookup.users.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Cost centre search. The -1 and the two flags are passed through as
                            ' they are.
                            Case "CC"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.gl.lookup.costCentre.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, -1, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Department search with the same arguments as the cost centre search.
                            Case "DEP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.gl.lookup.department.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, -1, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Nominal search with no type or major-type filter. The expense,
                            ' income, PL and Bal variants below differ only in those two filter
                            ' arguments.
                            Case "NOM"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.gl.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "")
                                Else
                                    Return lookedUp
                                End If

                            ' Nominal analysis code search, with the caption from the conversion
                            ' list.
                            Case "NOMANALCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.glAnal.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Contra nominal search with a fixed caption. Besides this cell, it
                            ' can also fill the header cell of tag 23.
                            Case "NOMCODECONTRA"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The full chosen text, trimmed, is also written to the
                                    ' header cell of tag 23 when that tag is mapped. It is
                                    ' added to the same write list as the looked-up cell.
                                    result = Globals.acc.curDB.gl.SearchForTyedSoFar(isTopRow, cellText, "Select Contra Nominal Code", True, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "")
                                    Dim contraName As String = result
                                    Dim contraCode As String = ""
                                    contraCode = Globals.Tools.Text.ExtractCode(contraName, True, ",")
                                    ' When tag 23 is not mapped, nothing is written to the header,
                                    ' but the looked-up cell is still written further down.
                                    If Globals.transHeaderMappings.IsHeaderTagIDMapped(23) Then
                                        Dim headerRow As Long = 0
                                        Dim headerCol As Long = 0
                                        ' Both variables receive the header cell's position before
                                        ' the write is queued.
                                        Globals.transHeaderMappings.GetHeaderCell_RC_ByTagID(23, headerRow, headerCol)
                                        ' When the search returns nothing, the trimmed empty
                                        ' string is still queued for the header cell, while the
                                        ' looked-up cell itself gets no write.
                                        Globals.updateCellsAfterLookup.AddCellToWriteTo(headerRow, headerCol, Trim(contraName))
                                    End If
                                Else
                                    Return lookedUp
                                End If

                            ' Only nominal codes of the Expense type.
                            Case "NOMEXP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.gl.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, SageLine200gl.NominalTypeEnum.Expense, SageLine200gl.NominalMajTypeEnum.none, True, "")
                                Else
                                    Return lookedUp
                                End If

                            ' Only nominal codes of the Income type.
                            Case "NOMINC"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.gl.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, SageLine200gl.NominalTypeEnum.Income, SageLine200gl.NominalMajTypeEnum.none, True, "")
                                Else
                                    Return lookedUp
                                End If

                            ' Filtered on major type PL rather than on nominal type.
                            Case "NOMPL"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.gl.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True, "")
                                Else
                                    Return lookedUp
                                End If

                            ' Filtered on major type Bal rather than on nominal type.
                            Case "NOMBAL"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.gl.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.Bal, True, "")
                                Else
                                    Return lookedUp
                                End If

                            ' Currency search, with the caption from the conversion list.
                            Case "CUR"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.currency.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, False, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Tax code search. The only argument that differs from the variant
                            ' below is the last one, False here.
                            Case "TAX"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.vat.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, False, False, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Same tax search as above, with the last argument True.
                            Case "TAXWITHNONEOPTION"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.vat.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, False, False, True)
                                Else
                                    Return lookedUp
                                End If

                            ' Customer search with no customer filter.
                            Case "CUST"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.customer.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, SageLine200Customer.custFilters.none)
                                    ' With doingHeadering set, the remaining header values are
                                    ' filled from the chosen customer. The command is sent
                                    ' even when the search returned nothing.
                                    If doingHeadering Then Globals.message.sendCommand2("AndFillInOtherHeaderValues", "CUST", result, "", "")
                                Else
                                    Return lookedUp
                                End If

                            ' Customer search filtered to head office accounts. Unlike the plain
                            ' customer search, it sends no header fill command.
                            Case "CUSTHEAD"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.customer.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, SageLine200Customer.custFilters.headOffice)
                                Else
                                    Return lookedUp
                                End If

                            ' Supplier search. The two False arguments are passed through as they
                            ' are.
                            Case "SUPP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.supplier.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, False, False)
                                    ' When doingHeadering is set, the supplier result is sent in a
                                    ' command that fills the other header values, even when the
                                    ' result is empty.
                                    If doingHeadering Then Globals.message.sendCommand2("AndFillInOtherHeaderValues", "SUPP", result, "", "")
                                Else
                                    Return lookedUp
                                End If

                            ' Discount stock search, with the caption from the conversion list.
                            Case "DISCSTOCK"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.priceBook.lookup.discStk.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, False, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Stock code search for transaction lines. It can be limited to the
                            ' row's warehouse and can show extra stock quantity columns.
                            Case "PRODCODENODESC"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Dim transHeader As Sage200ImportTransHeader
                                    Dim accountFound As Boolean
                                    Dim transCode As String
                                    Dim accountCode As String
                                    Dim gotAccount As Boolean
                                    Dim showFreeStock As Boolean
                                    Dim showInStock As Object
                                    Dim showOnOrder As Object
                                    Dim noWarehouseSearch As Object
                                    ' A new header object is made for each lookup and released
                                    ' after the search.
                                    transHeader = New Sage200ImportTransHeader()
                                    accountFound = False
                                    transCode = ""
                                    accountCode = ""
                                    ' Fills transHeader for this row before its THWarehouse is
                                    ' used in the warehouse search below.
                                    gotAccount = transHeader.GetAccountAndTransTypeIfNeedBe(accountFound, accountCode, transCode, row, False, "", True, False)
                                    ' Sheet settings 29, 30, 31 and 72 are all read as Boolean
                                    ' settings. The free-stock flag is converted at once; the
                                    ' other three stay Object and are converted with CBool where
                                    ' they are used.
                                    showFreeStock = CBool(Globals.a1SheetSettings.GetSettingA1(29, zA1SheetSettings.a1DataTypes.a1boolean, False))
                                    showInStock = Globals.a1SheetSettings.GetSettingA1(30, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                    showOnOrder = Globals.a1SheetSettings.GetSettingA1(31, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                    noWarehouseSearch = Globals.a1SheetSettings.GetSettingA1(72, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                    ' Free stock, in-stock and on-order columns in the stock
                                    ' search are switched off unless the pro version check
                                    ' passes for each feature separately.
                                    If showFreeStock Then
                                        ' Each pro version check runs only when its setting is on,
                                        ' so a sheet with all three off runs no checks.
                                        If Not Globals.registration.isProVersion("Show free stock in search", True) Then showFreeStock = False
                                    End If
                                    If CBool(showInStock) Then
                                        If Not Globals.registration.isProVersion("Show In Stock Qty in search", True) Then showInStock = False
                                    End If
                                    If CBool(showOnOrder) Then
                                        If Not Globals.registration.isProVersion("Show Qty on order in search", True) Then showOnOrder = False
                                    End If
                                    ' The warehouse-limited search is used only when multiple
                                    ' locations are in use and the sheet setting does not turn
                                    ' warehouse search off. Otherwise every stock item is
                                    ' searched.
                                    If Globals.acc.curDB.stock.defaults.UseMultipleLocations() And Not noWarehouseSearch Then
                                        ' The warehouse comes from the header object filled above.
                                        ' The three quantity flags are passed as they stand after
                                        ' the pro version checks.
                                        result = Globals.acc.curDB.stock.SearchForTyedSoFarWharehouse(transHeader.THWarehouse, isTopRow, cellText, "Select " & lookupCaption, False, False, False, showFreeStock, CBool(showInStock), CBool(showOnOrder))
                                    Else
                                        ' The plain stock search takes none of the quantity flags.
                                        ' Its fourth argument is False here, where the STOCK
                                        ' branch passes True.
                                        result = Globals.acc.curDB.stock.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, False, False, False, False, 0)
                                    End If
                                    ' The header object is released after either search.
                                    transHeader = Nothing
                                Else
                                    Return lookedUp
                                End If

                            ' Stock code search for adjustment lines. It is limited to the header
                            ' warehouse except for AI adjustments.
                            Case "PRODADJCODENODESC"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The header structure is re-read so the header tags read
                                    ' below come from the rows above the tag line.
                                    Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()
                                    ' The warehouse comes from header tag 61, read for row 0.
                                    Dim warehouse As Object = Globals.transHeaderMappings.readHeaderValue(61, 0, False)
                                    ' Applied to the header warehouse before the code is
                                    ' extracted and before the value is passed to the
                                    ' warehouse search.
                                    Globals.acc.curDB.stock.lookup.location.setHOMEifNoLocations(warehouse)
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(warehouse, ",")
                                    ' Same three quantity settings and pro version checks as the
                                    ' transaction-line stock search. Setting 72 is not read in
                                    ' this branch, so there is no multiple-location test here.
                                    Dim showFreeStock As Boolean = CBool(Globals.a1SheetSettings.GetSettingA1(29, zA1SheetSettings.a1DataTypes.a1boolean, False))
                                    Dim showInStock As Object = Globals.a1SheetSettings.GetSettingA1(30, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                    Dim showOnOrder As Object = Globals.a1SheetSettings.GetSettingA1(31, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                    If showFreeStock Then
                                        If Not Globals.registration.isProVersion("Show free stock in search", True) Then showFreeStock = False
                                    End If
                                    If CBool(showInStock) Then
                                        If Not Globals.registration.isProVersion("Show In Stock Qty in search", True) Then showInStock = False
                                    End If
                                    If CBool(showOnOrder) Then
                                        If Not Globals.registration.isProVersion("Show Qty on order in search", True) Then showOnOrder = False
                                    End If
                                    ' The adjustment type comes from header tag 25 and goes
                                    ' through the extraction call before the comparison below.
                                    Dim adjType As Object = Globals.transHeaderMappings.readHeaderValue(25, 0, False)
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(adjType, ",")
                                    ' "AI" adjustments search all stock without a warehouse
                                    ' limit. Any other value, compared exactly and with case,
                                    ' uses the header warehouse.
                                    If adjType = "AI" Then
                                        result = Globals.acc.curDB.stock.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, False, False, False, False, 0)
                                    Else
                                        ' Every other adjustment type, including an empty one,
                                        ' searches the header warehouse and passes the quantity
                                        ' flags.
                                        result = Globals.acc.curDB.stock.SearchForTyedSoFarWharehouse(CStr(warehouse), isTopRow, cellText, "Select " & lookupCaption, False, False, False, showFreeStock, CBool(showInStock), CBool(showOnOrder))
                                    End If
                                Else
                                    Return lookedUp
                                End If

                            ' Discount group search, with the caption from the conversion list.
                            Case "DISCSTOCKGROUP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.priceBook.lookup.discGrp.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, False, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Warehouse location search. The fourth argument is True here and
                            ' False in the LOCNODESC variant; 150 is passed in both.
                            Case "LOC"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.stock.lookup.location.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, 150, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Batch or serial number lookup on transaction lines. There is no Else
                            ' on the company open, so a failed open falls through with an empty
                            ' result and associated values are still looked up.
                            Case "TRANTLBATSERIAL"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' Only header tag 3 gives the type here. No line value
                                    ' overrides it, and no extraction runs before the S test.
                                    Dim transType As String = CStr(Globals.transHeaderMappings.readHeaderValue(3, 0, False))
                                    ' Transaction lines always offer all batches; this flag does
                                    ' not change in this branch.
                                    Dim showAll As Boolean = True
                                    ' Batch and serial search only runs when the header type
                                    ' starts with an upper-case S. Otherwise, as with an
                                    ' empty header type, nothing is searched and nothing
                                    ' is written.
                                    If Left(transType, 1) = "S" Then
                                        ' Stock code, warehouse and bin come from 6, 5 and 194 on
                                        ' this line. They are read with True as the third
                                        ' argument, where most reads in this method pass False.
                                        Dim stockCode As String = GetValueStrFromOtherCol(row, 6, True)
                                        Dim warehouseName As String = GetValueStrFromOtherCol(row, 5, True)
                                        Dim binName As String = GetValueStrFromOtherCol(row, 194, True)
                                        ' An empty warehouse on the line falls back to the
                                        ' warehouse value from the header.
                                        If warehouseName = "" Then
                                            ' Header tag 116 gives the fallback warehouse. The bin
                                            ' has no fallback.
                                            Dim headerWarehouse As String = CStr(Globals.transHeaderMappings.readHeaderValue(116, 0, False))
                                            warehouseName = headerWarehouse
                                        End If
                                        ' Receive the warehouse and bin picked in the batch or
                                        ' serial dialog, and stay empty when none is picked.
                                        Dim chosenWarehouse As String = ""
                                        Dim chosenBin As String = ""
                                        ' The stock code from the line must exist. If it does
                                        ' not, the method returns False straight away and
                                        ' skips associated values.
                                        If Globals.acc.curDB.stock.GetRecord(stockCode, False) Then
                                            ' GetRecord must succeed first, because the traceable
                                            ' type is read from the record it loaded.
                                            Select Case Globals.acc.curDB.stock.rec.TraceableType
                                                Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeBatch
                                                    result = Globals.acc.curDB.stock.TraceableItems.SearchForTyedSoFar_Batch(cellText, "Select " & lookupCaption, stockCode, warehouseName, binName, chosenWarehouse, chosenBin, showAll)
                                                    ' The warehouse and bin chosen in the batch dialog
                                                    ' are written to their line columns. Passing
                                                    ' otherCellsUpdated lets these writes count as a
                                                    ' successful lookup even when the batch result is
                                                    ' empty.
                                                    If chosenWarehouse <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 5, chosenWarehouse, False)
                                                    ' The bin is written only when one was chosen,
                                                    ' whatever happened to the warehouse.
                                                    If chosenBin <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 194, chosenBin, False)
                                                ' Serial items get the same warehouse and bin
                                                ' write-back as batch items, plus the line quantity.
                                                Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeSerial
                                                    ' The serial search receives the line quantity from
                                                    ' column 10, converted to a number.
                                                    Dim quantity As Double = Globals.ConvertStringToDouble(GetValueStrFromOtherCol(row, 10, False))
                                                    result = Globals.acc.curDB.stock.TraceableItems.SearchForTyedSoFar_Serial(cellText, "Select " & lookupCaption, stockCode, warehouseName, binName, chosenWarehouse, chosenBin, showAll, quantity)
                                                    ' Same columns, 5 and 194, as in the batch case.
                                                    If chosenWarehouse <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 5, chosenWarehouse, False)
                                                    If chosenBin <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 194, chosenBin, False)
                                                Case Else
                                                    ' Stock items that are neither batch nor serial
                                                    ' tracked get a message and no search, so result
                                                    ' stays empty.
                                                    MsgBox("Not a batch or serial Stock item", MsgBoxStyle.Information, Globals.ApplicationName)
                                            End Select
                                        Else
                                            ' An unknown stock code ends the method with False,
                                            ' even though the company was opened.
                                            Return lookedUp
                                        End If
                                    End If
                                End If

                            ' Batch or serial lookup for stock adjustment lines. As on transaction
                            ' lines, a failed company open falls through rather than returning.
                            Case "ADJTLBATSERIAL"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Dim showAllBatches As Boolean = False
                                    ' Header tag 25 is compared as read, with no extraction or
                                    ' upper-casing.
                                    Dim adjType As String = CStr(Globals.transHeaderMappings.readHeaderValue(25, 0, False))
                                    Select Case adjType
                                        ' These adjustment types, and "AI", allow all batches
                                        ' to be shown. Any other type, including an empty one,
                                        ' limits the batches shown. The match is exact and
                                        ' case-sensitive.
                                        Case "AO", "WO", "FO", "PI", "GR"
                                            showAllBatches = True
                                        Case "AI"
                                            showAllBatches = True
                                    End Select
                                    ' The stock code comes from 6. Warehouse and bin start from 30
                                    ' and 31 and are switched to 39 and 40 for AI below.
                                    Dim stockCode As String = GetValueStrFromOtherCol(row, 6, True)
                                    Dim warehouseName As String = GetValueStrFromOtherCol(row, 30, True)
                                    Dim binName As String = GetValueStrFromOtherCol(row, 31, True)
                                    Dim chosenWarehouse As String = ""
                                    Dim chosenBin As String = ""
                                    ' "AI" reads and writes the warehouse and bin in columns
                                    ' 39 and 40 instead of 30 and 31. The write-back below
                                    ' follows the same column choice.
                                    If adjType = "AI" Then
                                        warehouseName = GetValueStrFromOtherCol(row, 39, True)
                                        binName = GetValueStrFromOtherCol(row, 40, True)
                                    End If
                                    ' A stock code that is not found returns False at once, as on
                                    ' transaction lines.
                                    If Globals.acc.curDB.stock.GetRecord(stockCode, False) Then
                                        Select Case Globals.acc.curDB.stock.rec.TraceableType
                                            Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeBatch
                                                ' Unlike transaction lines, there is no header
                                                ' warehouse fallback: an empty warehouse or bin is
                                                ' passed as it is.
                                                result = Globals.acc.curDB.stock.TraceableItems.SearchForTyedSoFar_Batch(cellText, "Select " & lookupCaption, stockCode, warehouseName, binName, chosenWarehouse, chosenBin, showAllBatches)
                                                If adjType = "AI" Then
                                                    If chosenWarehouse <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 39, chosenWarehouse, False)
                                                    If chosenBin <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 40, chosenBin, False)
                                                Else
                                                    If chosenWarehouse <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 30, chosenWarehouse, False)
                                                    If chosenBin <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 31, chosenBin, False)
                                                End If
                                            Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeSerial
                                                ' For serial items the quantity is read from 10, as
                                                ' on transaction lines.
                                                Dim quantity As Double = Globals.ConvertStringToDouble(GetValueStrFromOtherCol(row, 10, False))
                                                ' The serial search receives the same show-all flag
                                                ' as the batch search.
                                                result = Globals.acc.curDB.stock.TraceableItems.SearchForTyedSoFar_Serial(cellText, "Select " & lookupCaption, stockCode, warehouseName, binName, chosenWarehouse, chosenBin, showAllBatches, quantity)
                                                If adjType = "AI" Then
                                                    If chosenWarehouse <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 39, chosenWarehouse, False)
                                                    If chosenBin <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 40, chosenBin, False)
                                                Else
                                                    If chosenWarehouse <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 30, chosenWarehouse, False)
                                                    If chosenBin <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 31, chosenBin, False)
                                                End If
                                            Case Else
                                                ' As on transaction lines, untracked stock shows the
                                                ' message and leaves result empty, so only
                                                ' associated values can still update the row.
                                                MsgBox("Not a batch or serial Stock item", MsgBoxStyle.Information, Globals.ApplicationName)
                                        End Select
                                    Else
                                        Return lookedUp
                                    End If
                                End If

                            ' Location lookup for adjustment lines. A failed company open and an
                            ' unknown stock code both fall through without returning, so result
                            ' stays empty unless the location search runs.
                            Case "ADJTLLOC"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' Header tag 25 is compared exactly in the mode choice below,
                                    ' with no extraction or upper-casing.
                                    Dim adjType As String = CStr(Globals.transHeaderMappings.readHeaderValue(25, 0, False))
                                    ' The quantity from 10 is needed only by the line update that
                                    ' follows a bin search.
                                    Dim quantity As Double = Globals.ConvertStringToDouble(GetValueStrFromOtherCol(row, 10, False))
                                    Dim stockCode As String = GetValueStrFromOtherCol(row, 6, True)
                                    Dim warehouseName As String = GetValueStrFromOtherCol(row, 30, True)
                                    If Globals.acc.curDB.stock.GetRecord(stockCode, False) Then
                                        ' For location lookups, batch items always search
                                        ' available bins. Serial and untracked items search
                                        ' plain locations for "AI" and available bins for
                                        ' every other adjustment type.
                                        Dim searchMode As String = ""
                                        ' Example: a serial item with type AI gives
                                        ' SearchLocation, and the same item with type AO gives
                                        ' SearchAvailBins.
                                        Select Case Globals.acc.curDB.stock.rec.TraceableType
                                            Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeBatch
                                                If adjType = "AI" Then
                                                    searchMode = "SearchAvailBins"
                                                Else
                                                    searchMode = "SearchAvailBins"
                                                End If
                                            Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeSerial
                                                If adjType = "AI" Then
                                                    searchMode = "SearchLocation"
                                                Else
                                                    searchMode = "SearchAvailBins"
                                                End If
                                            Case Else
                                                If adjType = "AI" Then
                                                    searchMode = "SearchLocation"
                                                Else
                                                    searchMode = "SearchAvailBins"
                                                End If
                                        End Select
                                        ' The mode string chosen above picks the search.
                                        ' SearchLocation fills result, while SearchAvailBins fills
                                        ' the line through updateADJLine instead.
                                        Select Case searchMode
                                            Case "SearchLocation"
                                                ' Plain location search with the same arguments as
                                                ' the LOC lookup.
                                                result = Globals.acc.curDB.stock.lookup.location.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, 150, False)
                                            Case "SearchAvailBins"
                                                Dim wareBins As SageLine200stockLocBins.SageLine200wareBins
                                                wareBins = Nothing
                                                ' The bin search does not set result. The line is
                                                ' filled by updateADJLine, and success is reported
                                                ' through otherCellsUpdated.
                                                wareBins = Globals.acc.curDB.stock.StockLocBins.SearchForTyedSoFar(False, cellText, "Search For Warehouse And Bins - " & stockCode, True, "")
                                                ' The two trailing False arguments mark the
                                                ' non-contra side. The contra branches pass True as
                                                ' the first of them.
                                                updateADJLine(row, otherCellsUpdated, wareBins, quantity, stockCode, False, False)
                                            Case "SearchBatches"
                                                Dim chosenWarehouse As String = ""
                                                Dim chosenBin As String = ""
                                                result = Globals.acc.curDB.stock.TraceableItems.SearchForTyedSoFar_Batch(cellText, "Select " & lookupCaption, stockCode, "", "", chosenWarehouse, chosenBin, True)
                                                If chosenWarehouse <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 30, chosenWarehouse, False)
                                                If chosenBin <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 31, chosenBin, False)
                                            Case "SearchSerial"
                                        End Select
                                    End If
                                End If

                            ' Contra location lookup for adjustment lines. It reads the contra
                            ' warehouse from 39 and passes True to the line update.
                            Case "ADJTLCONTRALOC"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Dim adjType As String = CStr(Globals.transHeaderMappings.readHeaderValue(25, 0, False))
                                    Dim quantity As Double = Globals.ConvertStringToDouble(GetValueStrFromOtherCol(row, 10, False))
                                    Dim stockCode As String = GetValueStrFromOtherCol(row, 6, True)
                                    Dim warehouseName As String = GetValueStrFromOtherCol(row, 39, True)
                                    If Globals.acc.curDB.stock.GetRecord(stockCode, False) Then
                                        ' For contra location lookups the mapping is reversed
                                        ' from the location branch above. Serial and untracked
                                        ' items search available bins for "AI" and plain
                                        ' locations otherwise. Batch items always search
                                        ' available bins.
                                        Dim searchMode As String = ""
                                        ' Example: a serial item with type AI gives
                                        ' SearchAvailBins here, and SearchLocation with any other
                                        ' type.
                                        Select Case Globals.acc.curDB.stock.rec.TraceableType
                                            Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeBatch
                                                If adjType = "AI" Then
                                                    searchMode = "SearchAvailBins"
                                                Else
                                                    searchMode = "SearchAvailBins"
                                                End If
                                            Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeSerial
                                                If adjType = "AI" Then
                                                    searchMode = "SearchAvailBins"
                                                Else
                                                    searchMode = "SearchLocation"
                                                End If
                                            Case Else
                                                If adjType = "AI" Then
                                                    searchMode = "SearchAvailBins"
                                                Else
                                                    searchMode = "SearchLocation"
                                                End If
                                        End Select
                                        Select Case searchMode
                                            Case "SearchLocation"
                                                ' Same plain location search as the non-contra
                                                ' branch.
                                                result = Globals.acc.curDB.stock.lookup.location.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, 150, False)
                                            Case "SearchAvailBins"
                                                Dim wareBins As SageLine200stockLocBins.SageLine200wareBins
                                                wareBins = Nothing
                                                ' The contra bin search is not limited to a
                                                ' warehouse; it passes the same empty last argument
                                                ' as the non-contra branch.
                                                wareBins = Globals.acc.curDB.stock.StockLocBins.SearchForTyedSoFar(False, cellText, "Search For Warehouse And Bins - " & stockCode, True, "")
                                                ' True marks this as the contra side in the line
                                                ' update; the non-contra location branch passes
                                                ' False.
                                                updateADJLine(row, otherCellsUpdated, wareBins, quantity, stockCode, True, False)
                                            Case "SearchBatches"
                                                Dim chosenWarehouse As String = ""
                                                Dim chosenBin As String = ""
                                                result = Globals.acc.curDB.stock.TraceableItems.SearchForTyedSoFar_Batch(cellText, "Select " & lookupCaption, stockCode, "", "", chosenWarehouse, chosenBin, True)
                                                If chosenWarehouse <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 30, chosenWarehouse, False)
                                                If chosenBin <> "" Then writeAssociatedColumn(otherCellsUpdated, row, 31, chosenBin, False)
                                            Case "SearchSerial"
                                        End Select
                                    End If
                                End If

                            ' Bin lookup for adjustment lines, limited to the warehouse already on
                            ' the line. A failed open or unknown stock code falls through with an
                            ' empty result.
                            Case "ADJTLBIN"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The quantity from 10 goes to the line update after the bin
                                    ' search.
                                    Dim quantity As Double = Globals.ConvertStringToDouble(GetValueStrFromOtherCol(row, 10, False))
                                    Dim stockCode As String = GetValueStrFromOtherCol(row, 6, True)
                                    ' An empty warehouse cell gives an empty filter and an empty
                                    ' name in the caption.
                                    Dim warehouseName As String = GetValueStrFromOtherCol(row, 30, True)
                                    If Globals.acc.curDB.stock.GetRecord(stockCode, False) Then
                                        Dim stockItem As Sage.Accounting.Stock.StockItem = Globals.acc.curDB.stock.rec
                                        Dim wareBins As SageLine200stockLocBins.SageLine200wareBins = Nothing
                                        ' The bin search is limited to the warehouse named in
                                        ' column 30 of this line. The contra version below
                                        ' uses column 39. result stays empty here too.
                                        wareBins = Globals.acc.curDB.stock.StockLocBins.SearchForTyedSoFar(False, cellText, "Search For Contra Bins - " & stockCode & " " & warehouseName, True, warehouseName)
                                        ' False, False marks the non-contra side, as in the
                                        ' location branch.
                                        updateADJLine(row, otherCellsUpdated, wareBins, quantity, stockCode, False, False)
                                        stockItem = Nothing
                                    End If
                                End If

                            ' Contra bin lookup. It matches the bin lookup except that the
                            ' warehouse comes from 39 and True marks the contra side.
                            Case "ADJTLCONTRABIN"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Dim quantity As Double = Globals.ConvertStringToDouble(GetValueStrFromOtherCol(row, 10, False))
                                    Dim stockCode As String = GetValueStrFromOtherCol(row, 6, True)
                                    Dim warehouseName As String = GetValueStrFromOtherCol(row, 39, True)
                                    If Globals.acc.curDB.stock.GetRecord(stockCode, False) Then
                                        Dim stockItem As Sage.Accounting.Stock.StockItem = Globals.acc.curDB.stock.rec
                                        Dim wareBins As SageLine200stockLocBins.SageLine200wareBins = Nothing
                                        wareBins = Globals.acc.curDB.stock.StockLocBins.SearchForTyedSoFar(False, cellText, "Search For Contra Bins - " & stockCode & " " & warehouseName, True, warehouseName)
                                        ' True marks the contra side in the line update.
                                        updateADJLine(row, otherCellsUpdated, wareBins, quantity, stockCode, True, False)
                                        stockItem = Nothing
                                    End If
                                End If

                            ' Location search without the description. The fourth argument is
                            ' False, where LOC passes True.
                            Case "LOCNODESC"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.stock.lookup.location.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, False, 150, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Role category search, with the caption from the conversion list.
                            Case "ROLE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.custsuppLookup.roleCategory.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Country code search. The -1 and the two flags are the same as in the
                            ' cost centre search.
                            Case "COUNTRYCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.lookup.countryCode.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, -1, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Bureau search, with the caption from the conversion list.
                            Case "BUREAU"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.custsuppLookup.bureau.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Finance charges search, with the caption from the conversion list.
                            Case "FINANCECHARGES"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.custsuppLookup.financeCharges.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Credit position search, with the caption from the conversion list.
                            Case "CREDITPOSITIONS"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.custsuppLookup.creditPositions.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Order value discount search. 150 is passed here, as in the location
                            ' searches, with both flags False.
                            Case "ORDERVALUEDISCOUNTS"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.priceBook.lookup.orderValueDiscounts.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, False, 150, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Discount group search from the price book lookup, with the same
                            ' arguments as the order value discount search.
                            Case "DISCOUNTGROUPS"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.priceBook.lookup.groupDiscount.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, False, 150, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Price band search, with only the top-row flag, typed text and
                            ' caption passed.
                            Case "PRICEBANDS"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.priceBook.lookup.priceBands.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Bank account search. Its arguments follow the cost centre search.
                            Case "BANKACCOUNT"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.gl.lookup.bankAccount.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, -1, False)
                                Else
                                    Return lookedUp
                                End If

                            ' Stock unit of measure search, with the caption from the conversion
                            ' list.
                            Case "UOM"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.stock.lookup.UOM.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Stock group search, with the same trailing arguments as the location
                            ' search.
                            Case "STOCKGROUP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.stock.lookup.stockGroup.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, 150, False)
                                Else
                                    Return lookedUp
                                End If

                            ' One document layout search serves invoices, credit notes and
                            ' statements; only the document type argument differs between the
                            ' three branches.
                            Case "DOCINVOICE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.lookup.docLayout.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SIN)
                                Else
                                    Return lookedUp
                                End If

                            Case "DOCCREDIT"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.lookup.docLayout.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SLCredit)
                                Else
                                    Return lookedUp
                                End If

                            Case "DOCSTATEMENT"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.lookup.docLayout.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, Sage200lookup.SageLine200DocumentLayout.SageLine200docType.statement)
                                Else
                                    Return lookedUp
                                End If

                            ' Nominal report category search. The single True is passed through as
                            ' it is.
                            Case "NOMREPORTCAT"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.gl.lookup.nominalCategory.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            ' Contact salutation search, with the caption from the conversion
                            ' list.
                            Case "CUSTOMERSALUTATION"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.custsuppLookup.contactSaluatation.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Pay group search. Its arguments follow the cost centre search.
                            Case "PAYGROUP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.custsuppLookup.payGroup.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, -1, False)
                                Else
                                    Return lookedUp
                                End If

                            ' The address search gets the row, column and full tag cell text
                            ' instead of a caption. Its result is written back like any other.
                            Case "SIMPLYPOSTCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = SearchForAddress(row, col, isTopRow, cellText, TagNameCellTxt)
                                Else
                                    Return lookedUp
                                End If

                            ' Factor house search, with the caption from the conversion list.
                            Case "FACTORHOUSE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.custsuppLookup.factorHouse.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Category search from the stock lookup, with the caption from the
                            ' conversion list.
                            Case "WOCATEGORY"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.stock.lookup.adjWOcategories.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Payment method search, with the caption from the conversion list.
                            Case "PAYMENTMETHOD"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.lookup.SopPaymentMethod.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            ' Each charge tag writes its name and value to a fixed pair of
                            ' header tags: 7 and 195 for the unnumbered charge, and 221 to 224
                            ' with 205 to 208 for charges 1 to 4.
                            Case "OPADDCHARGE1", "OPADDCHARGE2", "OPADDCHARGE3", "OPADDCHARGE4", "OPADDCHARGE"
                                ' All five charge types share this code. Only the two header tag
                                ' IDs chosen next differ.
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Dim nameTagID As Long = 0
                                    Dim valueTagID As Long = 0
                                    ' Example: OPADDCHARGE3 writes the charge name to header tag
                                    ' 223 and its value to header tag 207.
                                    Select Case lookupType
                                        Case "OPADDCHARGE"
                                            nameTagID = 7
                                            valueTagID = 195
                                        Case "OPADDCHARGE1"
                                            nameTagID = 221
                                            valueTagID = 205
                                        Case "OPADDCHARGE2"
                                            nameTagID = 222
                                            valueTagID = 206
                                        Case "OPADDCHARGE3"
                                            nameTagID = 223
                                            valueTagID = 207
                                        Case "OPADDCHARGE4"
                                            nameTagID = 224
                                            valueTagID = 208
                                    End Select
                                    ' The header structure is re-read before the header object
                                    ' looks up the account and type for this row.
                                    Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()
                                    Dim transHeader As Sage200ImportTransHeader
                                    transHeader = New Sage200ImportTransHeader()
                                    Dim accountFound As Boolean = False
                                    Dim transCode As String = ""
                                    Dim accountCode As String = ""
                                    ' Fills transHeader for this row before its IsCustomer
                                    ' flag is read below.
                                    Dim gotAccount As Boolean = transHeader.GetAccountAndTransTypeIfNeedBe(accountFound, accountCode, transCode, row, False, "", True, False)
                                    ' Customer transactions search sales order charges and all
                                    ' others search purchase order charges. The chosen
                                    ' charge's name and value go to the header tags picked
                                    ' above.
                                    If transHeader.SalePurchTrans.header.IsCustomer Then
                                        ' Sales order charge search. 120 is passed here, and the
                                        ' top-row flag comes from the row.
                                        result = Globals.acc.curDB.stock.lookup.SOPaddCharge.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, False, 120, False)
                                        ' The charge object is found by the text returned from
                                        ' the search. When there is no match, including after
                                        ' a cancelled search, the header tags are left alone.
                                        Dim sopCharge As Sage.Accounting.SOP.SOPAdditionalCharge = Globals.acc.curDB.stock.lookup.SOPaddCharge.getObjByName(result)
                                        If Not IsNothing(sopCharge) Then
                                            WriteBackToHeaderTagData(nameTagID, sopCharge.Name)
                                            ' The charge value goes to the value tag alongside the
                                            ' name. This cell itself gets the search result
                                            ' further down.
                                            WriteBackToHeaderTagData(valueTagID, sopCharge.ChargeValue)
                                        End If
                                    Else
                                        ' Purchase order charge search, with the same arguments as
                                        ' the sales search.
                                        result = Globals.acc.curDB.stock.lookup.POPaddCharge.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, False, 120, False)
                                        ' The purchase charge is found by name from the search
                                        ' result, as for sales.
                                        Dim popCharge As Sage.Accounting.POP.POPAdditionalCharge = Globals.acc.curDB.stock.lookup.POPaddCharge.getObjByName(result)
                                        If Not IsNothing(popCharge) Then
                                            WriteBackToHeaderTagData(nameTagID, popCharge.Name)
                                            WriteBackToHeaderTagData(valueTagID, popCharge.ChargeValue)
                                        End If
                                    End If
                                Else
                                    Return lookedUp
                                End If

                            ' Account code lookup for adjustment headers. It searches customers or
                            ' suppliers depending on the adjustment type.
                            Case "THADJACCCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()
                                    ' Header tag 25 is adjusted and then upper-cased, so fo also
                                    ' selects customers.
                                    Dim adjType As String = CStr(Globals.transHeaderMappings.readHeaderValue(25, 0, False))
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(adjType, ",")
                                    ' "FO" searches customers and "GR" searches suppliers. Any
                                    ' other adjustment type runs no search.
                                    Select Case UCase(adjType)
                                        Case "FO"
                                            ' Both searches fix the top-row flag at False, and
                                            ' this branch sends no header fill command.
                                            result = Globals.acc.curDB.customer.SearchForTyedSoFar(False, cellText, "Search for Customer", True, SageLine200Customer.custFilters.none)
                                        Case "GR"
                                            result = Globals.acc.curDB.supplier.SearchForTyedSoFar(False, cellText, "Search for Supplier", True, False, False)
                                    End Select
                                Else
                                    Return lookedUp
                                End If

                            ' Account code lookup for transaction headers. It searches customers
                            ' or suppliers depending on the transaction type.
                            Case "THACCCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()
                                    Dim transType As String = CStr(Globals.transHeaderMappings.readHeaderValue(3, 0, False))
                                    Dim lineTransType As String = GetValueStrFromOtherCol(row, 3, False)
                                    If lineTransType <> "" Then transType = lineTransType
                                    ' The type is adjusted after the line override, so a line
                                    ' value is treated the same way as the header value.
                                    Globals.Tools.Text.ExtractCodeIfNeedBe(transType, ",")
                                    Select Case UCase(transType)
                                        ' These sales type codes, after code extraction and
                                        ' upper-casing, search customers. Every other value,
                                        ' including an empty one, searches suppliers.
                                        Case "SQ", "SP", "SO", "SI", "SC", "SOB", "SOC", "SSO", "SSI"
                                            ' The top-row flag is fixed at False here too. Unlike
                                            ' the adjustment account lookup, this branch sends the
                                            ' header fill command when doingHeadering is set.
                                            result = Globals.acc.curDB.customer.SearchForTyedSoFar(False, cellText, "Search for Customer", True, SageLine200Customer.custFilters.none)
                                            If doingHeadering Then Globals.message.sendCommand2("AndFillInOtherHeaderValues", "CUST", result, "", "")
                                        Case Else
                                            ' Example: PI, PC and an empty type all search
                                            ' suppliers.
                                            result = Globals.acc.curDB.supplier.SearchForTyedSoFar(False, cellText, "Search for Supplier", True, False, False)
                                            If doingHeadering Then Globals.message.sendCommand2("AndFillInOtherHeaderValues", "SUPP", result, "", "")
                                    End Select
                                Else
                                    Return lookedUp
                                End If

                            ' Category search for analysis values. The category name comes from
                            ' the column of tag 8 on this row.
                            Case "ANALCATEGORY"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    Dim categoryName As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, Globals.templateStructure.tagDefinitions.GetTagColumnByID(8))
                                    ' The category name read above narrows the search to that
                                    ' category.
                                    result = Globals.acc.curDB.stock.lookup.searchCategory.SearchForTyedSoFarCategory(categoryName, isTopRow, cellText, "Select " & lookupCaption)
                                Else
                                    Return lookedUp
                                End If

                            Case "ANALVALUE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The analysis number is the second digit of the tag ID,
                                    ' and the category column belongs to the tag whose ID is
                                    ' 10 lower. Example: tag ID 21 gives analysis number 1 and
                                    ' category tag 11. The tag ID needs at least two digits,
                                    ' otherwise there is no second character to convert.
                                    Dim analysisNo As Long = CLng(Mid(CStr(tag.TagID), 2, 1))
                                    ' With no category column mapped, the user is told and no
                                    ' search runs. The same happens when the category cell on
                                    ' this row is empty.
                                    If Globals.templateStructure.tagDefinitions.GetTagColumnByID(tag.TagID - 10) = 0 Then
                                        ' After the message the method carries on with an empty
                                        ' result, so associated values are still looked up.
                                        MsgBox("You must specify a category column, using tag StAnal" & analysisNo & " before searching...", MsgBoxStyle.Critical, Globals.ApplicationName)
                                    Else
                                        ' The category cell is read from the column of the tag
                                        ' whose ID is 10 lower, on this row.
                                        Dim categoryName As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, Globals.templateStructure.tagDefinitions.GetTagColumnByID(tag.TagID - 10))
                                        If categoryName = "" Then
                                            ' The message names the category column by its letter
                                            ' so the user can find it on the sheet.
                                            MsgBox("You must select a category in column, in column " & Globals.templateStructure.tagDefinitions.GetTagColumnLetterByID(tag.TagID - 10) & " before searching...", MsgBoxStyle.Critical, Globals.ApplicationName)
                                        Else
                                            ' The category name and the analysis number both
                                            ' narrow the value search.
                                            result = Globals.acc.curDB.stock.lookup.searchCategory.SearchForTyedSoFarCatValue(categoryName, analysisNo, isTopRow, cellText, "Select " & lookupCaption)
                                        End If
                                    End If
                                Else
                                    Return lookedUp
                                End If

                            ' This branch does not open a company first, because it searches
                            ' the list of companies itself.
                            Case "COMPANYSELECT"
                                ' The result is the chosen company, written to the cell like
                                ' any other result.
                                result = Globals.acc.SearchForTyedSoFar(cellText, "Select Company", True)

                            ' BOM reason search, with the last argument False.
                            Case "MANBOMREASON"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.reasons.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, False)
                                Else
                                    Return lookedUp
                                End If

                            ' The manufacturing resource searches in these branches all pass True
                            ' as the last argument. The resource-type branch further down passes
                            ' False for the same lists.
                            Case "MANLABOUR"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.labour.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            Case "MANMACHINE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.machines.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            Case "MANTOOL"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.tools.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            Case "MANLABOURGROUP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.labourGroup.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            Case "MANMACHINEGROUP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.machinesGroup.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            Case "MANTOOLGROUP"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.toolsGroup.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            Case "MANCOSTHEADING"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.costHeading.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            Case "MANOPREGCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.operations.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            ' Stock search with the fourth argument True, where the
                            ' transaction-line stock code search passes False.
                            Case "STOCK"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.stock.SearchForTyedSoFar(isTopRow, cellText, "Select " & lookupCaption, True, False, False, False, 0)
                                Else
                                    Return lookedUp
                                End If

                            ' BOM searches without a version. This one and MANBOMCODE pass True;
                            ' STOCKBOMNODESC passes False.
                            Case "STOCKBOM"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.bom.SearchForTyedSoFarNoVersion(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            Case "STOCKBOMNODESC"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.bom.SearchForTyedSoFarNoVersion(isTopRow, cellText, "Select " & lookupCaption, False)
                                Else
                                    Return lookedUp
                                End If

                            Case "MANBOMCODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    result = Globals.acc.curDB.manufacturing.bom.SearchForTyedSoFarNoVersion(isTopRow, cellText, "Select " & lookupCaption, True)
                                Else
                                    Return lookedUp
                                End If

                            ' Resource search for operation lines. The resource type on the row
                            ' decides which list is searched.
                            Case "MANOPREGRES_REF"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The resource-type column (tag 12) must be mapped. Its
                                    ' first character, 0 to 5, picks labour, labour group,
                                    ' machine, machine group, tool or tool group. Any other
                                    ' character runs no search.
                                    If Globals.templateStructure.tagDefinitions.GetTagColumnByID(12) = 0 Then
                                        ' After the message the method carries on with an empty
                                        ' result, so associated values are still looked up.
                                        MsgBox("You must specify tag OrrResType before searching...", MsgBoxStyle.Critical, Globals.ApplicationName)
                                    Else
                                        ' Only the first character of the resource-type cell
                                        ' matters; an empty cell matches no case.
                                        Dim resourceType As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, Globals.templateStructure.tagDefinitions.GetTagColumnByID(12))
                                        ' Example: a resource-type cell starting with 2 searches
                                        ' machines, and one starting with 5 searches tool groups.
                                        Select Case Left(resourceType, 1)
                                            Case "0"
                                                result = Globals.acc.curDB.manufacturing.labour.SearchForTyedSoFar(isTopRow, cellText, "Select Labour", False)
                                            Case "1"
                                                result = Globals.acc.curDB.manufacturing.labourGroup.SearchForTyedSoFar(isTopRow, cellText, "Select Labour Group", False)
                                            Case "2"
                                                result = Globals.acc.curDB.manufacturing.machines.SearchForTyedSoFar(isTopRow, cellText, "Select Machine", False)
                                            Case "3"
                                                result = Globals.acc.curDB.manufacturing.machinesGroup.SearchForTyedSoFar(isTopRow, cellText, "Select Machine Group", False)
                                            Case "4"
                                                result = Globals.acc.curDB.manufacturing.tools.SearchForTyedSoFar(isTopRow, cellText, "Select Tool", False)
                                            Case "5"
                                                result = Globals.acc.curDB.manufacturing.toolsGroup.SearchForTyedSoFar(isTopRow, cellText, "Select Tool Group", False)
                                        End Select
                                    End If
                                Else
                                    Return lookedUp
                                End If

                            ' BOM item lookup. The item type on the row, or a prefix character
                            ' typed before the code, decides what is searched and what is passed
                            ' to the associated-value step.
                            Case "MANBOMSICODE"
                                If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                    ' The column of tag 10 must be mapped before any item type can
                                    ' be read. Otherwise the message is shown and the result stays
                                    ' empty.
                                    If Globals.templateStructure.tagDefinitions.GetTagColumnByID(10) = 0 Then
                                        MsgBox("You must specify tag OrrResType before searching...", MsgBoxStyle.Critical, Globals.ApplicationName)
                                    Else
                                        ' The item type comes from the column of tag 10 on
                                        ' this row. A message is shown instead when that
                                        ' column is not mapped.
                                        Dim itemType As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, Globals.templateStructure.tagDefinitions.GetTagColumnByID(10))
                                        ' typeSetting holds the setting for the prefix found and
                                        ' prefixChar the prefix itself. originalType keeps the
                                        ' row's type before any override, for the change check
                                        ' further down.
                                        Dim typeSetting As String = ""
                                        Dim prefixChar As String = ""
                                        Dim originalType As String = itemType
                                        ' With no item type on the row, a leading prefix
                                        ' character chooses the item type from a sheet
                                        ' setting, and the prefix is removed from the search
                                        ' text. Any other first character uses the default
                                        ' setting, keeps the text unchanged and leaves
                                        ' bomItemType empty.
                                        If itemType = "" Then
                                            ' UCase has no effect on these punctuation prefixes;
                                            ' it only changes letters, and letters all fall to
                                            ' Case Else.
                                            Select Case UCase(Left(cellText, 1))
                                                ' Each prefix reads its own sheet setting: comma
                                                ' A46, dot A45, open bracket A47, semicolon A51,
                                                ' close bracket A52, hash A53.
                                                Case ","
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A46", False))
                                                    bomItemType = typeSetting
                                                    prefixChar = Left(cellText, 1)
                                                    ' Example: ,WIDGET searches for WIDGET with the item
                                                    ' type from setting A46, and that type is also
                                                    ' passed on as bomItemType.
                                                    If Len(cellText) > 0 Then cellText = Right(cellText, Len(cellText) - 1)
                                                    ' A lone prefix character leaves a single space
                                                    ' rather than an empty string as the search text.
                                                    If cellText = "" Then cellText = " "
                                                Case "."
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A45", False))
                                                    bomItemType = typeSetting
                                                    prefixChar = Left(cellText, 1)
                                                    If Len(cellText) > 0 Then cellText = Right(cellText, Len(cellText) - 1)
                                                    If cellText = "" Then cellText = " "
                                                Case "["
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A47", False))
                                                    bomItemType = typeSetting
                                                    prefixChar = Left(cellText, 1)
                                                    If Len(cellText) > 0 Then cellText = Right(cellText, Len(cellText) - 1)
                                                    If cellText = "" Then cellText = " "
                                                Case ";"
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A51", False))
                                                    bomItemType = typeSetting
                                                    prefixChar = Left(cellText, 1)
                                                    If Len(cellText) > 0 Then cellText = Right(cellText, Len(cellText) - 1)
                                                    If cellText = "" Then cellText = " "
                                                Case "]"
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A52", False))
                                                    bomItemType = typeSetting
                                                    prefixChar = Left(cellText, 1)
                                                    If Len(cellText) > 0 Then cellText = Right(cellText, Len(cellText) - 1)
                                                    If cellText = "" Then cellText = " "
                                                Case "#"
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A53", False))
                                                    bomItemType = typeSetting
                                                    prefixChar = Left(cellText, 1)
                                                    If Len(cellText) > 0 Then cellText = Right(cellText, Len(cellText) - 1)
                                                    If cellText = "" Then cellText = " "
                                                Case Else
                                                    ' Without a prefix the item type comes from setting
                                                    ' A43, the text is searched as typed, and
                                                    ' bomItemType stays empty.
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A43", False))
                                            End Select
                                            ' From here on itemType is the type chosen by prefix
                                            ' or default setting, so the search below does not
                                            ' depend on the empty row value.
                                            itemType = typeSetting
                                        Else
                                            ' With an item type already on the row, a prefix
                                            ' character still overrides it with the matching
                                            ' setting. The prefix is stripped once, just below,
                                            ' and only if it is still the first character.
                                            ' Without a prefix the existing item type is kept
                                            ' and bomItemType stays empty.
                                            Select Case UCase(Left(cellText, 1))
                                                ' Same prefix-to-setting mapping as above, but the
                                                ' prefix is not stripped inside each case.
                                                Case ","
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A46", False))
                                                    bomItemType = typeSetting
                                                    itemType = bomItemType
                                                    prefixChar = Left(cellText, 1)
                                                Case "."
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A45", False))
                                                    bomItemType = typeSetting
                                                    itemType = bomItemType
                                                    itemType = bomItemType
                                                    prefixChar = Left(cellText, 1)
                                                Case "["
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A47", False))
                                                    bomItemType = typeSetting
                                                    itemType = bomItemType
                                                    prefixChar = Left(cellText, 1)
                                                Case ";"
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A51", False))
                                                    bomItemType = typeSetting
                                                    itemType = bomItemType
                                                    prefixChar = Left(cellText, 1)
                                                Case "]"
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A52", False))
                                                    bomItemType = typeSetting
                                                    itemType = bomItemType
                                                    prefixChar = Left(cellText, 1)
                                                Case "#"
                                                    typeSetting = CStr(Globals.sheetSettings.GetSettingByRangeWithConversion("A53", False))
                                                    bomItemType = typeSetting
                                                    itemType = bomItemType
                                                    prefixChar = Left(cellText, 1)
                                            End Select
                                            ' Stripping happens only when a prefix was recognised;
                                            ' otherwise prefixChar is empty.
                                            If prefixChar <> "" Then
                                                If Len(cellText) > 0 Then
                                                    ' The first-character check means only the
                                                    ' recognised prefix is removed.
                                                    If Left(cellText, 1) = prefixChar Then
                                                        cellText = Right(cellText, Len(cellText) - 1)
                                                        If cellText = "" Then cellText = " "
                                                    End If
                                                End If
                                            End If
                                            ' The change check runs only when a prefix replaced
                                            ' the row's type. Example: original CO and new OP
                                            ' compare C with O, so tag 27 is checked; CO to CC
                                            ' compares C with C and is allowed at once.
                                            If bomItemType <> "" Then
                                                ' Compares the first letters of the old and new type
                                                ' without regard to case. The change is refused only
                                                ' when the row already has a value in the reference
                                                ' column (tag 27).
                                                If UCase(Left(originalType, 1)) <> UCase(Left(bomItemType, 1)) Then
                                                    ' The cell in tag 27's column on this row is read;
                                                    ' any text there blocks the type change.
                                                    Dim existingReference As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, Globals.templateStructure.tagDefinitions.GetTagColumnByID(27))
                                                    If existingReference <> "" Then
                                                        MsgBox("You cannot change the type of BOM item, Operation to Component or Component to Operation, when it already existing in the Sage 200 database." & vbCrLf & vbCrLf & "Please add a new line, and mark this one for deleteion with an 'X', in column SiCommand.", MsgBoxStyle.Critical, Globals.ApplicationName)
                                                        ' Clearing both values means none of the item-type
                                                        ' searches below matches, so result stays empty.
                                                        ' LookUpAssociatedValues then receives an empty
                                                        ' cellText.
                                                        cellText = ""
                                                        itemType = ""
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' The first two letters of the item type choose the
                                        ' search. For CC, CS, OC and OS the typed text is
                                        ' returned unchanged as the result. CD and OD open a
                                        ' file picker instead of a code search. The "A" case
                                        ' only matches when the whole item type is that single
                                        ' letter.
                                        Select Case UCase(Left(itemType, 2))
                                            ' Component stock search filtered by BOM type. The
                                            ' same call with other filters serves subassemblies
                                            ' and phantoms.
                                            Case "CO"
                                                result = Globals.acc.curDB.stock.SearchForTyedSoFarWithFilter(SageLine200stock.stockSearchByBOMtype.Component, isTopRow, cellText, "Select Component", False, False, False, True)
                                            Case "SB"
                                                result = Globals.acc.curDB.stock.SearchForTyedSoFarWithFilter(SageLine200stock.stockSearchByBOMtype.Subassembly, isTopRow, cellText, "Select Subassembly", False, False, False, True)
                                            Case "PH"
                                                result = Globals.acc.curDB.stock.SearchForTyedSoFarWithFilter(SageLine200stock.stockSearchByBOMtype.Phantom, isTopRow, cellText, "Select Phantom", False, False, False, True)
                                            Case "CC"
                                                ' The typed text, after any prefix stripping,
                                                ' becomes the result without a search.
                                                result = cellText
                                            Case "CS"
                                                result = cellText
                                            Case "CD"
                                                ' A file picker replaces the code search, and
                                                ' whatever it returns is the result.
                                                result = Globals.acc.curDB.functions.SearchForFile("Select Component Document")
                                            Case "OP"
                                                ' Operation search with the top-row flag from the
                                                ' row and the last argument False.
                                                result = Globals.acc.curDB.manufacturing.operations.SearchForTyedSoFar(isTopRow, cellText, "Select Operation", False)
                                            Case "OC"
                                                result = cellText
                                            Case "OS"
                                                result = cellText
                                            Case "OD"
                                                result = Globals.acc.curDB.functions.SearchForFile("Select Operation Document")
                                            Case "A"
                                                ' Same operation search as OP, with a different
                                                ' caption.
                                                result = Globals.acc.curDB.manufacturing.operations.SearchForTyedSoFar(isTopRow, cellText, "Select Document", False)
                                            Case "D"
                                        End Select
                                    End If
                                Else
                                    Return lookedUp
                                End If

                            Case Else
                                ' Any type not listed above is treated as an analysis lookup.
                                ' The first eight characters pick the area and the last two
                                ' give the analysis number. Example: "ANALCUST03" gives prefix
                                ' "ANALCUST" and number 3. A prefix that matches none of the
                                ' areas below leaves result empty, so nothing is written.
                                Dim analysisPrefix As String = Left(lookupType, 8)
                                ' A type whose last two characters are not digits gives
                                ' whatever number the string conversion returns for them.
                                Dim analysisNo As Long = CLng(Globals.ConvertStringToDouble(Right(lookupType, 2)))
                                ' Each known prefix chooses an analysis area. All except the line
                                ' area open the company before reading anything.
                                Select Case analysisPrefix
                                    Case "ANALCUST"
                                        If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                            ' Analysis searches pass no caption: the area, the
                                            ' number, the top-row flag and the typed text are all
                                            ' they receive.
                                            result = Globals.acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anCustomer, analysisNo, isTopRow, cellText)
                                        Else
                                            Return lookedUp
                                        End If
                                    Case "ANALSUPP"
                                        If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                            result = Globals.acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anSupplier, analysisNo, isTopRow, cellText)
                                        Else
                                            Return lookedUp
                                        End If
                                    Case "ANALLINE"
                                        ' This branch reads header and line values before
                                        ' opening the company; the other analysis areas open
                                        ' the company first.
                                        Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()
                                        ' The header type from tag 3 is read after the header
                                        ' structure is refreshed.
                                        Dim transType As String = CStr(Globals.transHeaderMappings.readHeaderValue(3, 0, False))
                                        ' The transaction type column comes from tag 3, or
                                        ' from tag 239 when tag 3 is not mapped. With neither
                                        ' mapped, only the header value is used.
                                        Dim transTypeColumn As Long = Globals.templateStructure.tagDefinitions.GetTagByID(3).ExcelColumnNo
                                        ' Example: with tag 3 unmapped and tag 239 in column 12,
                                        ' transTypeColumn becomes 12.
                                        If transTypeColumn = 0 Then transTypeColumn = Globals.templateStructure.tagDefinitions.GetTagByID(239).ExcelColumnNo
                                        If transTypeColumn > 0 Then
                                            ' The line value is read through
                                            ' GetValueStrFromOtherCol for 3 even when the column
                                            ' came from tag 239; the look-above search below uses
                                            ' transTypeColumn.
                                            Dim lineTransType As String = GetValueStrFromOtherCol(row, 3, False)
                                            ' An empty transaction type on this line is taken
                                            ' from the nearest non-empty cell above in the same
                                            ' column, searching no higher than the first data
                                            ' row.
                                            If lineTransType = "" Then Globals.excelHelper.ActiveSheetGetValueFromColumnAndLookAbove(transTypeColumn, lineTransType, row, Globals.templateStructure.PostTrans_DataStartRow, True)
                                            ' A non-empty line value, direct or found above,
                                            ' replaces the header type.
                                            If lineTransType <> "" Then transType = lineTransType
                                        End If
                                        ' Types starting with P, in any case, search purchase
                                        ' document analysis codes. Everything else, including
                                        ' an empty type, searches sales and invoicing codes.
                                        If UCase(transType).StartsWith("P") Then
                                            ' The company is opened only now, after the header and
                                            ' line reads above.
                                            If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                                result = Globals.acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anPOPDocument, analysisNo, isTopRow, cellText)
                                            Else
                                                Return lookedUp
                                            End If
                                        Else
                                            If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                                result = Globals.acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anSOPandInvModule, analysisNo, isTopRow, cellText)
                                            Else
                                                Return lookedUp
                                            End If
                                        End If
                                    Case "ANALSTOK"
                                        If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                            result = Globals.acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anStock, analysisNo, isTopRow, cellText)
                                        Else
                                            Return lookedUp
                                        End If
                                    Case "ANALBOMS"
                                        If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                            result = Globals.acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anStockBOM, analysisNo, isTopRow, cellText)
                                        Else
                                            Return lookedUp
                                        End If
                                    ' This prefix includes a trailing space, so a type only
                                    ' reaches it when its eighth character is a space, for
                                    ' example "ANALNOM 05". A form like "ANALNOM05" gives the
                                    ' prefix "ANALNOM0" and matches nothing.
                                    Case "ANALNOM "
                                        If Globals.templateStructControl.openCompanyAndReg(companyCode) Then
                                            result = Globals.acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anNominal, analysisNo, isTopRow, cellText)
                                        Else
                                            Return lookedUp
                                        End If
                                End Select
                        End Select
                        ' Recorded after any of the lookup-type searches that did not return
                        ' early.
                        Globals.LastErrorPosition2 = "DoLookupOnTag stage 40" & lookupType

                    ' The list is shown as pairs; conversionList already ends with the comma
                    ' added above before ", " is appended. Example: "Yes,Y,No,N" is passed as
                    ' "Yes,Y,No,N,, ".
                    Case zTag.conversionType.StringPairList, zTag.conversionType.StringPairListBlank
                        ' The stage marker carries the whole list, so the recorded position shows
                        ' which list was being shown.
                        Globals.LastErrorPosition2 = "DoLookupOnTag stage 45" & conversionList
                        ' The typed text is passed along with the list; the two flags are passed
                        ' through as they are.
                        result = DisplayList(conversionList & ", ", cellText, True, False)

                    ' Simple lists are shown from the same terminated list, with ", " appended
                    ' in the same way.
                    Case zTag.conversionType.SimpleList, zTag.conversionType.SimpleListBLANK, zTag.conversionType.SimpleListBLANKboolean
                        Globals.LastErrorPosition2 = "DoLookupOnTag stage 45" & conversionList
                        ' Simple lists take only the list and the typed text.
                        result = DisplaySimpleList(conversionList & ", ", cellText)

                    ' Calc tags run no search, so result stays empty; associated values are
                    ' still looked up.
                    Case zTag.conversionType.Calc
                End Select
            End If
            ' Only a non-empty result is written back, so a cancelled search leaves the cell
            ' as typed. Some branches put a value in result without opening a dialog: the echo
            ' cases for BOM items, and the "." prefix in the level search.
            If result <> "" Then
                ' The value is queued rather than written straight away, so it joins any other
                ' cells queued by the branch above, such as the contra header cell.
                Globals.updateCellsAfterLookup.AddCellToWriteTo(row, col, result)
                ' A queued result is enough for True even if the associated-value step updates
                ' nothing.
                lookedUp = True
            End If
            ' Marks the associated-value step, which runs whether or not a result was written.
            Globals.LastErrorPosition2 = "DoLookupOnTag stage 50"
            ' Runs on every path that reaches this point, including an empty result, an empty
            ' conversion list, a Calc tag and a skipped row range. Paths that returned early
            ' never get here. cellText is passed as it stands after any prefix stripping in
            ' the BOM item branch, so it may differ from the typed text. bomItemType is only
            ' non-empty when a BOM prefix character was recognised.
            LookUpAssociatedValues(companyCode, tag, row, col, result, otherCellsUpdated, cellText, bomItemType)
            ' Associated-column writes on their own count as a successful lookup. The bin and
            ' batch searches leave result empty and rely on this flag to report success.
            If otherCellsUpdated Then lookedUp = True
        End If
        ' Reached on every path that did not return early.
        Globals.LastErrorPosition2 = "DoLookupOnTag DONE"
        ' True when a result was queued or other cells were updated. False otherwise, and on every
        ' early return.
        Return lookedUp
    End Function

End Class
