' Writes Sage 200 project hierarchies into an Excel worksheet laid out by a PostTrans template,
' one row per project item. extractTemplateTree loads a named template and extracts it, while
' extractProjectTree loads a single project's tree through a fresh hierarchy coordinator, reads
' from the template which cost centre, department and customer columns are mapped, and then calls
' extractTreeToExcel. That routine walks the root item and all its children, works out each item's
' depth and calls ExtractJobLine for each row. ExtractJobLine fills every mapped tag column,
' applies filters, bolds group rows and polls for a user stop. State passes between these calls
' through class fields (mapping flags, template name, the list of extracted roots) and through the
' inherited coordinator, depth tracker and templateStructure, so a tree must be loaded into the
' coordinator before extractTreeToExcel runs.
Imports System.Windows.Forms
Imports AddinExpress.XL
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Accountancy
Imports Sage.Accounting.PersistentObjects
Imports Sage.Utils
Imports Sage.Accounting.Common
Imports Sage.Accounting.ProjectCosting.Billing

Imports Sage.Accounting.Common.BaseNote
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.TimesheetAndExpenses.TimesheetExpense
Imports Sage.Common.Data
Imports Sage.Accounting.People
Imports Sage.Accounting.ProjectCosting.Evaluators.Project
Imports Sage.Data
Imports Sage.Data.Criteria.CriteriaOperator

Public Class SageLine200ProjectTreeExtract
    Inherits SageLine200ProjectTree

    ''' <summary>
    ''' When non-empty, ExtractJobLine writes "NEW_" plus this name into the project column on the
    ''' first row only and skips the level project ID; when empty, real project codes are written.
    ''' </summary>
    Private weAreExtractionsTemplateName As String = ""
    ''' <summary>
    ''' Keeps the extract object, which carries the running row counters, and the filter, which
    ''' supplies the template name, bold-group and projects-only options, for later extract calls.
    ''' </summary>
    Public Sub New(_extractObj As Sages200Extract, _jobCriteria As SageLine200ProjectExtractFilter)
        extractObj = _extractObj
        jobCriteria = _jobCriteria
    End Sub

    Private extractObj As Sages200Extract
    Private jobCriteria As SageLine200ProjectExtractFilter

    ''' <summary>
    ''' Recomputed from the template's tag columns at the start of each extractProjectTree call.
    ''' </summary>
    Private revCCandDepMapped As Boolean = False
    Private expCCandDepMapped As Boolean = False
    ''' <summary>
    ''' When True, ExtractJobLine reads the project's billing contracts on the root row so the
    ''' quotation and customer columns can be filled.
    ''' </summary>
    Private customerMapped As Boolean = False

    ''' <summary>
    ''' Holds the root item IDs of trees already written by this object; extractTreeToExcel leaves
    ''' at once if asked to write the same root again, so a project never appears twice in one run.
    ''' </summary>
    Private extractedProjectList As New ArrayList

    ''' <summary>
    ''' Returns False and shows a message if the template cannot be loaded; otherwise it extracts
    ''' with the filter's boldGroups setting, runs in search-code mode (rows cleared and project
    ''' cell selected) and returns True whatever extractTreeToExcel returns.
    ''' </summary>
    Public Function extractTemplateTree(NoFilter As Boolean) As Boolean
        Dim pcode As String = ""
        extractTemplateTree = False

        ' Set before loading so every row written for the template gets the NEW_ placeholder
        ' instead of a real project code.
        weAreExtractionsTemplateName = jobCriteria.Criteria_Template

        If treeLoadTemplate(jobCriteria.Criteria_Template, pcode, False) = False Then
            MsgBox("Failed to load template " & jobCriteria.Criteria_Template)
            Exit Function
        End If

        extractTreeToExcel(NoFilter, jobCriteria.boldGroups, True)
        extractTemplateTree = True

    End Function

    ''' <summary>
    ''' c is only used in the status text. The result is False only when the user has pressed stop;
    ''' a load or extraction failure shows a message but leaves the result True, so a calling loop
    ''' moves on to the next project.
    ''' </summary>
    Public Function extractProjectTree(c As Long,
                                       project As PCProject,
                                       NoFilter As Boolean,
                                       _weAreExtractionsTemplateName As String,
                                       boldGroups As Boolean,
                                       extractingDueToSearchCode As Boolean,
                                       getOnlyProject As Boolean) As Boolean
        Dim pcode As String = ""
        extractProjectTree = True
        weAreExtractionsTemplateName = _weAreExtractionsTemplateName

        'read info to determine if we have cost centre and departments mapped for revenue  or expense grids
        revCCandDepMapped = (templateStructure.tagDefinitions.GetTagByID(59).ExcelColumnNo > 0 Or templateStructure.tagDefinitions.GetTagByID(60).ExcelColumnNo > 0)
        ' Same test as the line above, made against the pair of columns that WriteNominalCCDep
        ' fills for the revenue nominal.
        expCCandDepMapped = (templateStructure.tagDefinitions.GetTagByID(72).ExcelColumnNo > 0 Or templateStructure.tagDefinitions.GetTagByID(73).ExcelColumnNo > 0)

        ' Tag 61 holds the customer; if it has no column, any of tags 62 to 67 having a column
        ' still counts, because those values also come from the billing contract read in
        ' ExtractJobLine.
        customerMapped = (templateStructure.tagDefinitions.GetTagByID(61).ExcelColumnNo > 0)
        If customerMapped = False Then
            customerMapped = (templateStructure.tagDefinitions.GetTagByID(62).ExcelColumnNo > 0 Or
                 templateStructure.tagDefinitions.GetTagByID(63).ExcelColumnNo > 0 Or
                 templateStructure.tagDefinitions.GetTagByID(64).ExcelColumnNo > 0 Or
                 templateStructure.tagDefinitions.GetTagByID(65).ExcelColumnNo > 0 Or
                 templateStructure.tagDefinitions.GetTagByID(66).ExcelColumnNo > 0 Or
                 templateStructure.tagDefinitions.GetTagByID(67).ExcelColumnNo > 0)
        End If

        'PCProjectHierarchyTreeCoordinator needed for above function calls here
        coordinator = Nothing
        ' A new coordinator is built for each project so the tree from the previous project is not
        ' reused.
        coordinator = Sage.Accounting.ProjectCosting.ProjectHierarchyTreeCoordinatorFactory.Factory.CreateNew(PCProjectTreeFactory.Factory.CreateNew())

        Try

            ' The tree is loaded by the project item's database key; an exception here (for
            ' example a locked project) lands in the Catch below.
            coordinator.PCProjectTree.LoadTree(New Sage.Common.Data.DbKey(CType(project, PCProjectItem).PCProjectItemID), False)
            currentProjectCode = CType(project, PCProjectItem).Code

            ' Resets the inherited change tracking so the freshly loaded tree starts with no
            ' pending updates.
            updateAndChanges.clear()
            Me.IsDirty = False

            ' Checking stop before any row is written lets the user cancel between projects.
            If windowManager.frmStatusIsStop() = True Then
                Return False
            End If

            windowManager.frmStatusUpdate("", "Reading:" & c & " " & CType(project, PCProjectItem).Code & " " & project.Title)

            extractTreeToExcel(NoFilter, boldGroups, extractingDueToSearchCode, getOnlyProject)

        Catch ex As Exception
            MsgBox("Failed to load Project '" & CType(project, PCProjectItem).Code & "', could be locked?")
        End Try
    End Function

    ''' <summary>
    ''' Writes the loaded tree starting at templateStructure.RowCurrent: the root row first, then,
    ''' unless only the project is wanted or only project records are requested, one row per child
    ''' in the order GetAllChildren returns them.
    ''' </summary>
    Private Function extractTreeToExcel(NoFilter As Boolean,
                                        boldGroups As Boolean,
                                        extractingDueToSearchCode As Boolean,
                                        Optional getOnlyProject As Boolean = False) As Boolean

        ' A new depth tracker per tree so node depths stored for an earlier tree play no part in
        ' this one.
        depth = Nothing
        depth = New SageLine200ProjectTreeDepth()

        Dim rootBO As PCProjectItemInfoView = coordinator.PCProjectTree.RootProjectItem
        Dim ParentPOID As Long = 0
        ParentPOID = rootBO.PCProjectItemID

        ' The ArrayList holds boxed Long values, and Contains compares them by value, so a root ID
        ' added on an earlier call is found.
        If extractedProjectList.Contains(ParentPOID) = True Then
            Exit Function

        End If
        extractedProjectList.Add(ParentPOID)

        Dim depthNo As Long = depth.GetDepthAndStoreNodes(rootBO)
        'local detail line/row count, global dealt with in ExtractJobLine
        Dim lineCount As Long = 0

        ' Kept so that, after all rows are written, the cursor can be returned to the project's
        ' first row.
        Dim RowStart As Long
        RowStart = templateStructure.RowCurrent

        ' Only the root row is written, so the block to bold and clear is one line long.
        If getOnlyProject = True Then
            Dim lengthOfSetOfProjectLines As Long = 1
            If extractingDueToSearchCode = True Then
                'bold and clear all fields except project code if ( > 1 as we mark anywhere with project code, and group on beginning row)
                excelHelper.ActiveSheetRowBold(templateStructure.RowCurrent, False, templateStructure.RowCurrent + lengthOfSetOfProjectLines)
                ' Removes earlier values across the block before new ones are written; with a
                ' single project line the range passed runs from RowCurrent to RowCurrent + 1.
                excelHelper.ActiveSheetRowClearContents(templateStructure.RowCurrent, templateStructure.RowCurrent + lengthOfSetOfProjectLines, True)
            End If

            ExtractJobLine(lineCount, extractObj, depthNo, rootBO, ParentPOID, NoFilter, boldGroups)
            lineCount += 1

        Else
            ' When projects-only is set and getOnlyProject is False, neither the root nor any
            ' child row is written in this branch.
            If jobCriteria.Criteria_ProjectsRecordsOnly = False Then
                Dim lines As List(Of PCProjectItemInfoView) = coordinator.PCProjectTree.GetAllChildren(coordinator.PCProjectTree.RootProjectItemUniqueIdentity)
                ' The block covers every child plus the root; for a project with 4 children the
                ' rows passed run from RowCurrent to RowCurrent + 5.
                Dim lengthOfSetOfProjectLines As Long = lines.Count + 1
                If extractingDueToSearchCode = True Then
                    'bold and clear all fields except project code if ( > 1 as we mark anywhere with project code, and group on beginning row)
                    excelHelper.ActiveSheetRowBold(templateStructure.RowCurrent, False, templateStructure.RowCurrent + lengthOfSetOfProjectLines)
                    excelHelper.ActiveSheetRowClearContents(templateStructure.RowCurrent, templateStructure.RowCurrent + lengthOfSetOfProjectLines, True)
                End If

                ' ExtractJobLine returns False only after the user pressed stop, and then no child
                ' rows are written.
                If ExtractJobLine(lineCount, extractObj, depthNo, rootBO, ParentPOID, NoFilter, boldGroups) = False Then Exit Function
                lineCount += 1

                ' Group items (type below 2) become the parent ID for the items that follow and
                ' have their own depth stored; all other items take the depth already stored for
                ' their parent. ParentPOID therefore holds the last group met in list order, which
                ' feeds the level project ID of tag 8.
                For Each projBO As PCProjectItemInfoView In lines
                    'PCProjectItemType License, Group=0 Top, Group=1 Standard, Project = 2 Task=3 Resource=4  Baseline=5, WIP
                    If projBO.PCProjectItemType < 2 Then
                        ParentPOID = projBO.PCProjectItemID
                        depthNo = depth.GetDepthAndStoreNodes(projBO)
                    Else
                        depthNo = depth.GetDepthOfParent(projBO.PCProjectItemParentID)
                    End If

                    If ExtractJobLine(lineCount, extractObj, depthNo, projBO, ParentPOID, NoFilter, boldGroups) = False Then Exit For
                    lineCount += 1

                Next
            End If
        End If

        ' In search-code mode the first row's cell in the column of tag 11 is selected so the user
        ' lands on the project code.
        If extractingDueToSearchCode = True Then
            excelHelper.ActiveSheetSelectCellRef(RowStart, templateStructure.tagDefinitions.GetTagColumnByID(11))
        End If

    End Function

    ''' <summary>
    ''' Writes one worksheet row for projectLine. lineCount 0 marks the root row, which is the only
    ''' one that reads billing contracts or gets the NEW_ template code. Returns False only when the
    ''' periodic stop check finds a stop request.
    ''' </summary>
    Private Function ExtractJobLine(lineCount As Long,
                                    extractObj As Sages200Extract,
                                    depthNo As Long,
                                    projectLine As PCProjectItemInfoView,
                                    ParentPCProjectItemID As Long,
                                    NoFilter As Boolean,
                                    boldGroups As Boolean) As Boolean
        ExtractJobLine = True

        Dim pcode As String = ""
        Dim ptitle As String = ""
        Dim ActionTagValueText As String = ""

        ptitle = projectLine.Title
        pcode = projectLine.Code

        setLastPos("ExtractJobLine : read " & pcode, "X")

        ' The status text is refreshed only when the counter is 0, that is on the first row after
        ' each reset below.
        If extractObj.frmStatusCount = 0 Then windowManager.frmStatusUpdate("", "Reading:" & extractObj.c & " " & pcode & ", " & ptitle)

        'get a row to start writing to, will return existing row if it fits the bill, else new row is inserted as long as template does not have it locked (on insert unlocked it)
        templateStructure.RowExtractStartRowProcess()

        Dim rowFiltered As Boolean = False
        Dim REIGroup As Boolean = False

        ' Cleared before the tag loop so callers never see a filter result left over from the
        ' previous row.
        templateStructure.filterDefinitions.LastExtractRowWasFiltered = False
        ' Counts every row attempted, including ones later dropped by a filter; extractObj.c is
        ' only advanced for rows kept.
        extractObj.WrittenCount += 1

        Dim PTLine As New SageLine200ProjectTreeLine

        ' We have seen a project with more than one customer.  The BO layer uses only the first found customer.  
        ' If the project is updated, the other customer is deleted.
        ' To avoid this, we should warn the user at extract time that the project contains multiple customers
        If customerMapped Then
            ' NB: This check will only be done once per project, since the PTLine is populated the first time through.
            Dim ctr As Long = 0
            ' Each contract overwrites the same fields, so with one contract its values are used
            ' and with several the last one's values remain. For example, two contracts give ctr =
            ' 2, the customer is replaced by the warning text and the message box is shown.
            If lineCount = 0 Then
                Dim prj As PCProject = CType(projectLine.PCProjectItem, PCProject)
                For Each contract As BillingContract In prj.BillingContracts
                    ctr += 1
                    PTLine.PjQQty = Convert.ToDouble(contract.Quantity)
                    PTLine.PjQUnit = Convert.ToDouble(contract.UnitPrice)
                    PTLine.PjQPrice = Convert.ToDouble(contract.PriceQuoted)
                    PTLine.PjQSalesOrdNo = contract.SalesOrderNumber
                    PTLine.PjCust = contract.Customer.Reference
                    PTLine.PjQUOM = contract.UnitOfMeasure.Name
                Next
                If ctr > 1 Then
                    PTLine.PjCust = "More than one customer!"
                    MsgBox("IMPORTANT:Project '" & pcode & "' has more than one customer.  Updating this Project will delete one customer.  PostTrans supports only one customer per Project.  Please remove the PjCust and associated tags to overcome this.", MsgBoxStyle.Critical, ApplicationName)
                End If
            End If
        End If
        ' Fills the levels, budgets, nominals, flags and other values that the Select below reads;
        ' ActionTagValueText is passed as an empty string.
        PTLine.setFromProjectLine(projectLine, depth, depthNo, ActionTagValueText, jobCriteria.PjProjItemNOTmapped)

        ' Every template tag is visited, but only those placed in a column (ExcelColumnNo above 0)
        ' produce a cell.
        For Each TKP As System.Collections.Generic.KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            With TKP.Value
                If .ExcelColumnNo > 0 Then
                    Dim stringFromSource As String = ""
                    Dim addCell As Boolean = True

                    ' Tags flagged for manual extraction are worked out by tag ID; all others are
                    ' read straight from the item's field named by SQLName in the Else branch.
                    If .ProcessManuallyExtract = True Then
                        setLastPos(extractObj.ProcName & " : Reading Manual " & extractObj.TableName & " " & .PostransName & " " & .SQLName, "X")

                        If runningOnDevMachine Then If .STOPcode = True Then Debugger.Break()

                        Select Case .TagID
                            Case Is = 8 'Level - (depth of project)
                                ' Only for real projects: the ID is built from the item type, the
                                ' current group parent and the item's own ID.
                                If weAreExtractionsTemplateName = "" Then 'this test prevents spurious projectID.projectID.ProjectID if project is not selected in advance
                                    stringFromSource = sundryFuncs.getProjectID(projectLine.PCProjectItemType, ParentPCProjectItemID, projectLine.PCProjectItemID)
                                End If
                            Case Is = 11 'PROJECT (level 1)
                                ' In template mode the first row gets, for example, "NEW_ABC" for
                                ' a template named ABC and is marked as a group; later rows leave
                                ' the project cell untouched.
                                If weAreExtractionsTemplateName <> "" Then
                                    If lineCount = 0 Then
                                        stringFromSource = "NEW_" & weAreExtractionsTemplateName
                                        REIGroup = True
                                    Else
                                        addCell = False
                                    End If
                                Else
                                    If PTLine.PjRoot <> "" Then
                                        stringFromSource = PTLine.PjRoot
                                        REIGroup = True
                                    Else
                                        addCell = False
                                    End If
                                End If
                            Case Is = 12 'L2

                                ' Level tags 12 to 21 read PjL(1) to PjL(10). An empty level
                                ' leaves the cell unwritten, and a value starting with "." marks
                                ' the row as a group for bolding.
                                If PTLine.PjL(1) <> "" Then
                                    stringFromSource = PTLine.PjL(1)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If
                            Case Is = 13 'L3
                                If PTLine.PjL(2) <> "" Then
                                    stringFromSource = PTLine.PjL(2)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If

                            Case Is = 14 'L4
                                If PTLine.PjL(3) <> "" Then
                                    stringFromSource = PTLine.PjL(3)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If

                            Case Is = 15 'L5
                                If PTLine.PjL(4) <> "" Then
                                    stringFromSource = PTLine.PjL(4)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If
                            Case Is = 16 'L6
                                If PTLine.PjL(5) <> "" Then
                                    stringFromSource = PTLine.PjL(5)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If

                            Case Is = 17 'L7
                                If PTLine.PjL(6) <> "" Then
                                    stringFromSource = PTLine.PjL(6)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If
                            Case Is = 18 'L8
                                If PTLine.PjL(7) <> "" Then
                                    stringFromSource = PTLine.PjL(7)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If
                            Case Is = 19 'L9
                                If PTLine.PjL(8) <> "" Then
                                    stringFromSource = PTLine.PjL(8)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If
                            Case Is = 20 'L10
                                If PTLine.PjL(9) <> "" Then
                                    stringFromSource = PTLine.PjL(9)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If
                            Case Is = 21 'L11
                                If PTLine.PjL(10) <> "" Then
                                    stringFromSource = PTLine.PjL(10)
                                    If stringFromSource.StartsWith(".") Then REIGroup = True
                                Else
                                    addCell = False
                                End If
                            Case Is = 22 'PProjIte 'PJ_PROJITEM
                                stringFromSource = PTLine.PjProjItem
                            Case Is = 24 'Title 'PJ_DESCRIPTION
                                stringFromSource = projectLine.Title
                            Case Is = 25 'Project Description 'PJ_TITLE, MULTILINE
                                stringFromSource = projectLine.PCProjectItem.Description
                            ' Exit Select leaves stringFromSource empty and addCell True, so tag
                            ' 38 writes an empty cell, subject to its filter.
                            Case (38)
                                Exit Select
                            Case Is = 27 'PJ_TotalCostBudgeQty   'pjCostQty 
                                ' Budget cells are written only when the matching budget flag is
                                ' set; otherwise the existing cell is left unchanged.
                                If PTLine.PjCostBudgetSet = True Then stringFromSource = PTLine.PjCostQty Else addCell = False
                            Case Is = 28 'REVISED BUDGET - COST TOTAL VALUE  'PJ_TotalCostBudgeVal
                                If PTLine.PjCostBudgetSet = True Then stringFromSource = PTLine.PjCostVal Else addCell = False
                            Case Is = 29 'REVISED BUDGET - COST TOTAL OVERRIDE   'PJ_TotalCostBudgeOvr
                                ' Override flags always write a cell, either "YES" or blank.
                                If PTLine.PjCostOvr = True Then stringFromSource = "YES" Else stringFromSource = ""
                            Case Is = 31 'RevsedBudgetRevTotalQty 'pjRevQty
                                If PTLine.PjRevBugetSet = True Then stringFromSource = PTLine.PjRevQty Else addCell = False
                            Case Is = 32 'REVISED BUDGET - REV TOTAL VALUE  'PJ_RevsedBudgetRevTotalVal
                                If PTLine.PjRevBugetSet = True Then stringFromSource = PTLine.PjRevVal Else addCell = False
                            Case Is = 33 'REVISED BUDGET - REV TOTAL OVERRIDE   'PJ_RevsedBudgetRevTotalOvr
                                If PTLine.PjRevOvr = True Then stringFromSource = "YES" Else stringFromSource = ""


                            Case Is = 54 'REPORTING - COST - TOTAL QTY
                                If PTLine.TotalCostBudgetSet = True Then stringFromSource = PTLine.TotalBudgetCostQuantity Else addCell = False
                            Case Is = 55 'REPORTING - COST - TOTAL VALUE
                                If PTLine.TotalCostBudgetSet = True Then stringFromSource = PTLine.TotalBudgetCostValue Else addCell = False

                            Case Is = 57 'REPORTING - REVENUE - TOTAL QTY
                                If PTLine.TotalRevBudgetSet = True Then stringFromSource = PTLine.TotalBudgetRevQuantity Else addCell = False
                            Case Is = 58 'REPORTING - REVENUE - TOTAL VALUE
                                If PTLine.TotalRevBudgetSet = True Then stringFromSource = PTLine.TotalBudgetRevValue Else addCell = False

                            Case Is = 35 'Status
                                stringFromSource = PTLine.PjStatus

                            Case Is = 36 '% complete
                                ' Percentage complete is blanked when the item hides it, otherwise
                                ' written as text.
                                If projectLine.PCProjectItem.ShowPercentageComplete = False Then
                                    stringFromSource = ""
                                Else
                                    stringFromSource = CStr(projectLine.PCProjectItem.PercentageComplete)
                                End If

                            Case Is = 40 'Project Leader
                                ' An owner ID of 0 or less gives a blank leader name instead of a
                                ' lookup.
                                If PTLine.PjOwnerID > 0 Then
                                    stringFromSource = acc.curDB.lookup.users.GetNameByID(PTLine.PjOwnerID)
                                Else
                                    stringFromSource = ""
                                End If

                            Case Is = 42 'Use Cost Units
                                If PTLine.PjShowCostUnits = True Then stringFromSource = PTLine.PjUnitCost Else addCell = False
                            Case Is = 43
                                If PTLine.PjShowCostUnits = True Then stringFromSource = PTLine.PjUOM Else addCell = False
                            Case Is = 44
                                If PTLine.PjShowCostUnits = True Then stringFromSource = PTLine.PjUplift Else addCell = False
                            Case Is = 46 'T&M - Hours Pricing Rule
                                stringFromSource = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetNameByID(projectLine.PCProjectItem.TimesheetPricingRuleID)
                            Case Is = 47 'T&M - Materials Pricing Rule
                                stringFromSource = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetNameByID(projectLine.PCProjectItem.StockIssuesPricingRuleID)
                            Case Is = 48 'T&M - Other Pricing Rule
                                stringFromSource = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetNameByID(projectLine.PCProjectItem.OtherCostsPricingRuleID)

                            ' The nominal is passed on as nominal/cost centre/department, for
                            ' example "4000/10/20", and WriteNominalCCDep writes the nominal cell
                            ' and tags 59 and 60 itself, so this cell is not written again. With
                            ' no nominal, addCell stays True and an empty cell is written.
                            Case Is = 50 'PJ_ExpNom
                                If PTLine.PjExpNom <> "" Then
                                    WriteNominalCCDep(PTLine.PjExpNom & "/" & PTLine.PjExpNomCC & "/" & PTLine.PjExpNomDep, TKP.Value, 59, 60)
                                    addCell = False
                                End If

                            ' Cost centre and department tags are written only through
                            ' WriteNominalCCDep from their nominal tag, never on their own.
                            Case Is = 59
                                addCell = False
                            Case Is = 60
                                addCell = False

                            Case Is = 71 'PJ_RevNom
                                If PTLine.PjRevNom <> "" Then
                                    WriteNominalCCDep(PTLine.PjRevNom & "/" & PTLine.PjRevNomCC & "/" & PTLine.PjRevNomDep, TKP.Value, 72, 73)
                                    addCell = False
                                End If

                            Case Is = 72
                                addCell = False
                            Case Is = 73
                                addCell = False

                            Case Is = 74 'PJ_WIPNom
                                If PTLine.PjWIPNom <> "" Then
                                    WriteNominalCCDep(PTLine.PjWIPNom & "/" & PTLine.PjWIPNomCC & "/" & PTLine.PjWIPNomDep, TKP.Value, 75, 76)
                                    addCell = False
                                End If

                            Case Is = 75
                                addCell = False
                            Case Is = 76
                                addCell = False


                            Case Is = 52 'PJ_REVCON
                                addCell = False

                            Case Is = 61 'PJ_QCUST
                                stringFromSource = PTLine.PjCust

                            Case Is = 62 'PJ_QTY
                                ' When the quantity flag is not set, stringFromSource stays empty
                                ' and a blank cell is still written.
                                If PTLine.fieldSetFlg(62) = True Then stringFromSource = PTLine.PjQQty

                            Case Is = 63 'PJ_UNITPRICE
                                If PTLine.fieldSetFlg(63) = True Then stringFromSource = PTLine.PjQUnit

                            Case Is = 64 'PJ_QUOM
                                stringFromSource = PTLine.PjQUOM

                            Case Is = 65 'PJ_PriceQuoted 
                                If PTLine.fieldSetFlg(65) = True Then stringFromSource = PTLine.PjQPrice

                            Case Is = 66 'PJ_QSalesOrdNo
                                stringFromSource = PTLine.PjQSalesOrdNo

                            Case Is = 67 'PJ_CodeTemplate
                                stringFromSource = PTLine.PjDefTemplate
                            Case Is = 68 'Is Cost Line?
                                stringFromSource = PTLine.PjIsCost
                            Case Is = 69 'Is Revenue Line?
                                stringFromSource = PTLine.PjIsRev
                            Case Is = 70 'Is PI Line?
                                stringFromSource = PTLine.PjIsPI
                            ' Select Case takes the first matching case, so 70 and the IDs 71 to
                            ' 76 listed above never reach this range; only IDs 77 to 200 are
                            ' handed to extractTagColumn. Unlisted IDs below 70 write an empty
                            ' cell.
                            Case (70) To (200)
                                stringFromSource = PTLine.extractTagColumn(TKP.Value.TagID, projectLine)
                        End Select
                    Else
                        ' The message is recorded before the field read so that, if
                        ' Fields(.SQLName) fails for a wrong name, the last recorded position
                        ' names this tag.
                        setLastPos(vbCrLf & "Tag '" & .PostransName & "' has an invalid Sage 200 object name (Set to '" & .SQLName & "')" _
                                             & vbCrLf & vbCrLf & "Please remove tag '" & .PostransName & "' from template", "")

                        stringFromSource = projectLine.Fields(.SQLName).Value

                        If runningOnDevMachine Then If .STOPcode = True Then Debugger.Break()

                        ' Only tags showing a lookup arrow with a ConID above 0 are turned into
                        ' code descriptions; integer-typed ones are first re-read from the item's
                        ' own fields and converted through ConvertStringToDouble.
                        If .TagContainsArrowInSheet = True Then
                            If .ConID > 0 Then
                                If .DataTypeID = dataType.tInteger Then
                                    stringFromSource = ConvertStringToDouble(projectLine.PCProjectItem.Fields.Item(.SQLName).Value)
                                End If
                                accLookup.GetCodeDescriptionIfNeedBe(stringFromSource, TKP.Value)
                            End If
                        End If

                    End If

                    ' The first tag whose filter rejects its value marks the row filtered and ends
                    ' the tag loop, so later columns are not written and the row is not closed by
                    ' ExtractEndRow below. NoFilter skips all filters.
                    If addCell = True Then
                        If NoFilter = False Then
                            If templateStructure.filterDefinitions.filterList.ContainsKey(.TagID) = True Then
                                If templateStructure.filterDefinitions.filterList.Item(.TagID).ApplyFilterToField(stringFromSource) = False Then
                                    rowFiltered = True
                                    templateStructure.filterDefinitions.LastExtractRowWasFiltered = True
                                    Exit For
                                End If
                            End If
                        End If
                        templateStructure.RowExtractTagSet(TKP.Value, stringFromSource, True)
                    End If
                End If
            End With
        Next

        ' Group rows are bolded only when bold groups is requested and a group marker was found in
        ' this row.
        If boldGroups = True And REIGroup = True Then
            excelHelper.ActiveSheetRowBold(templateStructure.RowCurrent, True)
        End If

        ' Only rows that passed every filter are closed and counted in extractObj.c.
        If rowFiltered = False Then
            extractObj.ExtractEndRow()
            extractObj.c += 1
        End If

        ' The counter climbs from 0 to frmStatusUpdateEvery and then resets, so the stop check
        ' runs once every frmStatusUpdateEvery + 1 rows; with a setting of 50 that is every 51
        ' rows.
        If extractObj.frmStatusCount = windowManager.frmStatusUpdateEvery Then
            If windowManager.frmStatusIsStop() = True Then
                ExtractJobLine = False
            End If

            extractObj.frmStatusCount = 0

        Else
            extractObj.frmStatusCount += 1
        End If
        PTLine = Nothing

    End Function

    ''' <summary>
    ''' Bolds cell (r, c) and sets ISaGROUP to True when t starts with "."; otherwise neither the
    ''' cell nor ISaGROUP is changed.
    ''' </summary>
    Public Sub SetCellBOLD(ByVal r As Long, ByVal c As Long, ByVal t As String, ByRef ISaGROUP As Boolean)
        If t.StartsWith(".") Then
            excelHelper.ActiveSheetCellBold(r, c, True)
            ISaGROUP = True
        Else

        End If
    End Sub

    ''' <summary>
    ''' Nominal arrives as "nominal/costcentre/department". When both the cost centre and department
    ''' tags have columns, the three parts are written to their own cells; otherwise the whole value
    ''' goes into the nominal cell alone.
    ''' </summary>
    Public Sub WriteNominalCCDep(ByVal Nominal As String, NominalTag As zTag, CCTagID As Long, DepTagID As Long)
        Dim NomL As String = ""
        Dim NomCC As String = ""
        Dim NomDep As String = ""
        Dim NomDetail As String = ""

        Dim tgCC As zTag = templateStructure.tagDefinitions.GetTagByID(CCTagID)
        Dim tgDep As zTag = templateStructure.tagDefinitions.GetTagByID(DepTagID)


        'Nominal, CC and Dep values wont write into tags until the tags entry in the Template sheet has been
        'altered to include the following format: {lookupName}{structure gapCode}{value}
        'cost centre and department code formats come from the templates sheet (defualtly set to 2*2)
        'example 'Select A2 if {CC/2*2/}{90}; {Marketing}Select B2 if {DEP/2*2/}{90};{AS}
        If tgCC.ExcelColumnNo > 0 And tgDep.ExcelColumnNo > 0 Then

            ' A trailing "/" is added so each of the three ExtractCode calls takes one segment in
            ' turn; for example "4000/10/20/" yields "4000", "10" and "20".
            NomDetail = Nominal & "/"
            NomL = Tools.Text.ExtractCode(NomDetail, True, "/")
            NomCC = Tools.Text.ExtractCode(NomDetail, True, "/")
            NomDep = Tools.Text.ExtractCode(NomDetail, True, "/")

            ' With no cost centre or department the name is looked up by the plain nominal code;
            ' otherwise by the full composite string. Either way the cell shows, for example,
            ' "4000, " followed by the name.
            If NomCC = "" And NomDep = "" Then
                NomL = NomL & ", " & acc.curDB.gl.GetName(NomL, "", "")
            Else
                NomL = NomL & ", " & acc.curDB.gl.GetName(Nominal, "", "")
            End If

            templateStructure.RowExtractTagSet(NominalTag, NomL)

            ' Cost centre and department values are passed through the lookup for their own tags
            ' before being written, so their cells can carry descriptions.
            accLookup.GetCodeDescriptionIfNeedBe(NomCC, tgCC)
            templateStructure.RowExtractTagSet(tgCC, NomCC)


            accLookup.GetCodeDescriptionIfNeedBe(NomDep, tgDep)
            templateStructure.RowExtractTagSet(tgDep, NomDep)

        Else
            ' Empty cost centre and department leave "4000//", which is trimmed to "4000"; a value
            ' such as "4000/10/20" is kept whole in the nominal cell.
            NomL = If(Nominal.EndsWith("//"), Nominal.Substring(0, Nominal.Length - 2), Nominal)
            accLookup.GetCodeDescriptionIfNeedBe(NomL, NominalTag)
            templateStructure.RowExtractTagSet(NominalTag, NomL)
        End If

    End Sub

End Class
