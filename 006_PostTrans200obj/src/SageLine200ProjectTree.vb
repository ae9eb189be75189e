' Builds and edits a Sage 200 project-costing hierarchy held in a ProjectHierarchyTreeCoordinator,
' driven by SageLine200ProjectTreeLine rows that each carry an ExcelRow. A tree is either loaded
' with treeLoadProject or treeLoadTemplate and then changed with tree_LineSave, lineDelete and the
' treeAdd methods, or built from scratch row by row with createTreeAddLine, which tracks the
' current parent at each depth in createTreeParentID and the next child position in
' createTreeSequence. Every edit goes through lineSaveToProjectLine, sets IsDirty and records a
' change in updateAndChanges; budget and customer changes on newly added nodes are queued there
' instead of being set on the node. treeSaveIfNeedBe or createTreeSaveNew then asks for
' confirmation, writes the tree, processes the queued changes, writes again and drops the
' coordinator, so a fresh load or Clear must come before any further edits.
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.Exceptions
Imports Sage.Common.Data
Imports Sage.ObjectStore
Imports Sage.Accounting.Financials

Partial Public Class SageLine200ProjectTree

    ''' <summary>
    ''' Working tree for all edits. Clear, treeLoadProject, treeLoadTemplate and createTreeAddLine
    ''' (when it is Nothing) create it, and both save methods set it to Nothing in their Finally
    ''' blocks, so the other tree methods need a load or Clear first.
    ''' </summary>
    Public coordinator As Sage.Accounting.ProjectCosting.ProjectHierarchyTreeCoordinator

    ''' <summary>
    ''' Code passed to the last successful treeLoadProject or treeLoadTemplate; emptied when a load
    ''' fails and by Clear.
    ''' </summary>
    Public currentProjectCode As String = ""
    Public additionalFields As New SageLine200ProjectTreeAdditionalFields
    ''' <summary>
    ''' When True, lineSaveToProjectLine and lineDelete pass each line they handle to
    ''' AddToDisplaySummary.
    ''' </summary>
    Public showConformation As Boolean = True
    ''' <summary>
    ''' Set by each add, save or delete step; treeSaveIfNeedBe writes nothing while it is False, and
    ''' a successful load or save resets it.
    ''' </summary>
    Public IsDirty As Boolean = False
    ''' <summary>
    ''' Depth tracker rebuilt by tree_TestPopulateListBox and read by
    ''' tree_TestPopulateListBoxDumpLineToFile; Clear sets it to Nothing.
    ''' </summary>
    Public depth As SageLine200ProjectTreeDepth
    Public sundryFuncs As New SageLine200ProjectTreeSundry
    ''' <summary>
    ''' Queue of changes keyed by node identity and ExcelRow; budgets and customers for newly added
    ''' nodes wait here until Process runs after the first tree write.
    ''' </summary>
    Public updateAndChanges As New SageLine200updateAfterNew


    ''' <summary>
    ''' Switches read by lineSaveToProjectLine: the first two make groups and project items take
    ''' their title from the group or cost item record instead of the row, and
    ''' SW_fillInZEROunitcosts keeps an item's unit cost, unit of measure and uplift when the row
    ''' gives zero or empty.
    ''' </summary>
    Public SW_useSyetemTileForGroups As Boolean
    Public SW_useSyetemTitleForProjectItems As Boolean
    Public SW_setRevToCustomerBudget As Boolean
    Public SW_fillInZEROunitcosts As Boolean

    ''' <summary>
    ''' Code given to the root project created by createTreeAddLine for row 0; when empty the root
    ''' keeps the code it was created with.
    ''' </summary>
    Public createNewProjectCode As String = ""
    ''' <summary>
    ''' Per-depth build state, indexes 0 to 11: createTreeParentID(d) holds the identity of the last
    ''' group (or the root at 0) added at depth d, and createTreeSequence(d) the next child position
    ''' to use at depth d.
    ''' </summary>
    Public createTreeParentID(11) As String
    Public createTreeSequence(11) As Long
    ''' <summary>
    ''' Counts rows that failed in createTreeAddLine; Clear does not reset it, so the identities
    ''' built from it keep rising within one instance.
    ''' </summary>
    Public ErrorCountInTree As Int64 = 0

    ''' <summary>
    ''' Returns the object to an empty state with a new blank coordinator, ready for
    ''' createTreeAddLine to build a project starting from row 0.
    ''' </summary>
    Public Sub Clear()
        coordinator = Nothing
        coordinator = ProjectHierarchyTreeCoordinatorFactory.Factory.CreateNew(PCProjectTreeFactory.Factory.CreateNew)
        depth = Nothing
        updateAndChanges.clear()
        IsDirty = False
        currentProjectCode = ""
        createNewProjectCode = ""
        ' All 12 depth slots are reset so a new build starts with no recorded parents and every
        ' child position at 0.
        For SW1 As Integer = 0 To 11
            createTreeParentID(SW1) = ""
            createTreeSequence(SW1) = 0
        Next
        summaryLines.Clear()
    End Sub

    ''' <summary>
    ''' Copies the flagged fields of one row onto a tree node and returns True only when
    ''' DataErrorText ends empty. Only fields whose fieldSetFlg is set are written; for cost
    ''' quantity and value an unflagged field is instead filled from the node, so the summary shows
    ''' the figures in force. AddingNewLine chooses between queuing budget changes and setting them
    ''' through the tree. The body sits in a loop so that when the exception handler accepts a
    ''' SageAccountingException the whole pass is replayed from the start.
    ''' </summary>
    Function lineSaveToProjectLine(ByVal projectLine As PCProjectItemInfoView,
                                   ByRef DataErrorText As String,
                                   ByVal line As SageLine200ProjectTreeLine,
                                   ByVal AddingNewLine As Boolean) As Boolean

        Dim CF1 As String = "Sage.Accounting.ProjectCosting.ProjectHierarchyTreeCoordinator"
        ' Names the step under way; it is appended after "When:" in the error text, so a failure
        ' reports the group, item or nominal code being set at the time.
        Dim SetPosition As String = ""

        ' Runs once unless the handler asks for a retry, in which case every step below is
        ' repeated on the same node and row.
        While True
            Try

                Dim updateProjFlg As Boolean = False
                Dim cItem As Sage.Accounting.ProjectCosting.PCProjectItem

                cItem = projectLine.PCProjectItem

                Dim updateCustomer As Boolean = False
                Dim UpdateResources As Boolean = False
                Dim UpdateWithProjectCode As Boolean = False

                If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjTitle) Then cItem.Description = line.PjDescription

                If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjPercent) Then cItem.PercentageComplete = Val(line.PjPercent)

                ' Pricing rule names are resolved to IDs only when the item shows time and
                ' materials pricing; otherwise the three rule fields in the row are ignored.
                If cItem.ShowTimeAndMaterialsPricingInfo Then
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjTimeSheet) Then
                        cItem.TimesheetPricingRuleID = Globals.acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetIDByName(line.PjTimeSheet)
                    End If
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjStockIssues) Then
                        cItem.StockIssuesPricingRuleID = Globals.acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetIDByName(line.PjStockIssues)
                    End If
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjOtherCost) Then
                        cItem.OtherCostsPricingRuleID = Globals.acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetIDByName(line.PjOtherCost)
                    End If
                End If

                ' For a node created in this session the budget and override values are not set on
                ' the node; each one that differs is queued in updateAndChanges with the node
                ' identity and ExcelRow, to be applied after the first write.
                If AddingNewLine Then

                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjCostQty) Then
                        If cItem.BudgetCostQuantity <> line.PjCostQty Then
                            updateAndChanges.addBudgetUpdate_PjCostQty(projectLine.UniqueIdentity,
                                                                  line.ExcelRow,
                                                                  AddingNewLine,
                                                                  line.PjCostQty)
                        End If
                    Else
                        ' Not supplied: the row takes the node's current cost quantity, so the
                        ' summary reports the real figure.
                        line.PjCostQty = cItem.BudgetCostQuantity
                    End If
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjCostVal) Then
                        If cItem.BudgetCostValue <> line.PjCostVal Then
                            updateAndChanges.addBudgetUpdate_PjCostVal(projectLine.UniqueIdentity,
                                                                  line.ExcelRow,
                                                                  AddingNewLine,
                                                                  line.PjCostVal)
                        End If
                    Else
                        line.PjCostVal = cItem.BudgetCostValue
                    End If

                    ' Revenue quantity and value are queued only when supplied; unlike cost, an
                    ' unsupplied revenue field is not copied back into the row.
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjRevQty) Then
                        If cItem.BudgetRevenueQuantity <> line.PjRevQty Then
                            updateAndChanges.addBudgetUpdate_PjRevQty(projectLine.UniqueIdentity,
                                                                 line.ExcelRow,
                                                                 AddingNewLine,
                                                                 line.PjRevQty)
                        End If
                    End If

                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjRevVal) Then
                        If cItem.BudgetRevenueValue <> line.PjRevVal Then
                            updateAndChanges.addBudgetUpdate_PjRevVal(projectLine.UniqueIdentity,
                                                                 line.ExcelRow,
                                                                 AddingNewLine,
                                                                 line.PjRevVal)
                        End If
                    End If
                    ' The two override flags and the trading-period flag are compared and queued
                    ' in the same way as the budgets.
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjCostOvr) Then
                        If cItem.OverrideSubItemCostBudgets <> line.PjCostOvr Then
                            updateAndChanges.addBudgetUpdate_PjCostOvr(projectLine.UniqueIdentity,
                                                                 line.ExcelRow,
                                                                 AddingNewLine,
                                                                 line.PjCostOvr)
                        End If
                    End If

                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjRevOvr) Then
                        If cItem.OverrideSubItemRevenueBudgets <> line.PjRevOvr Then
                            updateAndChanges.addBudgetUpdate_PjRevOvr(projectLine.UniqueIdentity,
                                                                 line.ExcelRow,
                                                                 AddingNewLine,
                                                                 line.PjRevOvr)

                        End If
                    End If
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjUsePeriod) Then
                        If cItem.AnalyseBudgetsByTradingPeriod <> line.PjUsePeriod Then
                            updateAndChanges.addBudgetUpdate_PjUsePeriod(projectLine.UniqueIdentity,
                                                                   line.ExcelRow,
                                                                   AddingNewLine,
                                                                   line.PjUsePeriod)

                        End If

                    End If
                Else

                    ' Existing node: the cost override is set through the tree before any cost
                    ' budget, and the budget quantity before its value.
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjCostOvr) Then
                        If cItem.OverrideSubItemCostBudgets <> line.PjCostOvr Then
                            coordinator.PCProjectTree.SetCostBudgetOverride(projectLine, line.PjCostOvr)
                        End If
                    End If

                    ' Cost budgets are touched only when the item shows them; otherwise supplied
                    ' cost figures are not applied and the row keeps them.
                    If projectLine.PCProjectItem.ShowCostBudgets Then
                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjCostQty) Then
                            ' A nonzero value with a zero quantity forces the quantity to 1: value
                            ' 250 with quantity 0 becomes quantity 1, value 250. Not binds before
                            ' And, so the test reads (value <> 0) And (quantity = 0).
                            If Not line.PjCostVal = 0.0 And line.PjCostQty = 0 Then line.PjCostQty = 1
                            If cItem.BudgetCostQuantity <> line.PjCostQty Then coordinator.PCProjectTree.SetBudgetCostQuantity(projectLine, line.PjCostQty)
                        Else
                            line.PjCostQty = cItem.BudgetCostQuantity
                        End If
                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjCostVal) Then
                            If cItem.BudgetCostValue <> line.PjCostVal Then coordinator.PCProjectTree.SetBudgetCostValue(projectLine, line.PjCostVal)
                        Else
                            line.PjCostVal = cItem.BudgetCostValue
                        End If
                    End If


                    ' Revenue follows the same order as cost: override first, then quantity, then
                    ' value, and only when the item shows revenue budgets.
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjRevOvr) Then
                        If cItem.OverrideSubItemRevenueBudgets <> line.PjRevOvr Then coordinator.PCProjectTree.SetRevenueBudgetOverride(projectLine, line.PjRevOvr)
                    End If

                    If projectLine.PCProjectItem.ShowRevenueBudgets Then
                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjRevQty) Then
                            ' Same rule as for cost: a nonzero revenue value with quantity 0 sends
                            ' quantity 1 to the tree.
                            If Not line.PjRevVal = 0.0 And line.PjRevQty = 0 Then line.PjRevQty = 1
                            If cItem.BudgetRevenueQuantity <> line.PjRevQty Then coordinator.PCProjectTree.SetBudgetRevenueQuantity(projectLine, line.PjRevQty)
                        Else
                            ' Even without a supplied revenue quantity, a nonzero row value
                            ' against a node quantity of 0 sets the node quantity to 1.
                            If Not line.PjRevVal = 0.0 And cItem.BudgetRevenueQuantity = 0 Then coordinator.PCProjectTree.SetBudgetRevenueQuantity(projectLine, 1)
                        End If
                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjRevVal) Then
                            If cItem.BudgetRevenueValue <> line.PjRevVal Then coordinator.PCProjectTree.SetBudgetRevenueValue(projectLine, line.PjRevVal)
                        End If
                    End If

                    ' Trading-period analysis is set directly on the item for existing nodes,
                    ' while new nodes have it queued above.
                    If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjUsePeriod) Then
                        If cItem.AnalyseBudgetsByTradingPeriod <> line.PjUsePeriod Then
                            cItem.AnalyseBudgetsByTradingPeriod = line.PjUsePeriod
                        End If

                    End If
                End If

                ' Status applies only to projects and groups; project items instead set
                ' updateProjFlg, which is passed to the summary.
                Select Case projectLine.PCProjectItemType
                    Case PCProjectItemTypeEnum.Project, PCProjectItemTypeEnum.Group


                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjStatus) Then
                            ' The row status is compared with the current status description and
                            ' then looked up by code; when the lookup gives Nothing, DataErrorText
                            ' is replaced with an invalid-status message.
                            If line.PjStatus <> cItem.PCProjectStatus.Description Then
                                Dim PCProjectStatus1 As PCProjectStatus
                                PCProjectStatus1 = Globals.acc.curDB.jobCosting.projectStatus.getObjByCode(line.PjStatus)
                                If Not IsNothing(PCProjectStatus1) Then
                                    cItem.PCProjectStatusID = PCProjectStatus1.PCProjectStatusID
                                Else
                                    DataErrorText = "Invalid " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " Status '" & line.PjStatus & "'"
                                End If
                            End If
                        End If
                    Case PCProjectItemTypeEnum.ProjectItem
                        updateProjFlg = True


                End Select

                Select Case projectLine.PCProjectItemType


                    Case PCProjectItemTypeEnum.Project 'PROJECT

                        ' Customer details are handled only for the project root and only when a
                        ' customer reference is given.
                        If line.PjCust <> "" Then
                            setCustomer(projectLine.UniqueIdentity, projectLine.PCProjectItem, line, AddingNewLine, DataErrorText)
                        End If

                End Select

                Select Case projectLine.PCProjectItemType

                    Case PCProjectItemTypeEnum.Project

                        ' The project title always comes from the row, whether or not its title
                        ' flag is set.
                        cItem.Title = line.PjTitle
                        Dim projectCase As PCProject
                        projectCase = projectLine.PCProjectItem
                        With projectCase
                            If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.Owner) Then
                                ' The owner name is resolved to a user ID and converted with CInt
                                ' before it is stored on the project authoriser.
                                .ProjectAuthoriser.MMSUserNumber = CInt(Globals.acc.curDB.lookup.users.GetIDByName(line.PjOwner))
                            End If
                        End With

                    Case PCProjectItemTypeEnum.Group

                        SetPosition = "Set Group '" & line.JobOrGroupCode & "'"
                        Dim costGroup As PCCostGroup

                        ' The group switch, or a title of "X" in any case, replaces the title with
                        ' the group record's title and writes it back to the row; otherwise the
                        ' row title is used but the group code is still checked to exist.
                        If SW_useSyetemTileForGroups Or UCase(line.PjTitle) = "X" Then
                            costGroup = Globals.acc.curDB.jobCosting.projectGroup.getObjByCode(line.JobOrGroupCode)
                            If Not IsNothing(costGroup) Then
                                cItem.Title = costGroup.Title
                                line.PjTitle = costGroup.Title
                            Else
                                Globals.addToError(Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group) & " '" & line.JobOrGroupCode & "'", DataErrorText)
                            End If
                        Else
                            cItem.Title = line.PjTitle
                            costGroup = Globals.acc.curDB.jobCosting.projectGroup.getObjByCode(line.JobOrGroupCode)
                            If IsNothing(costGroup) Then
                                Globals.addToError(Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group) & " '" & line.JobOrGroupCode & "'", DataErrorText)
                            End If
                        End If
                        costGroup = Nothing

                    Case PCProjectItemTypeEnum.ProjectItem

                        SetPosition = "Set ProjItem '" & line.PjProjItem & "'"
                        Dim projectItem As PCCostItem
                        ' Same choice as for groups: the switch or a title of "X" takes the cost
                        ' item's own title, otherwise the row title is used and the item code is
                        ' still checked.
                        If SW_useSyetemTitleForProjectItems Or UCase(line.PjTitle) = "X" Then
                            projectItem = Globals.acc.curDB.jobCosting.costItem.getObjByCode(line.PjProjItem)
                            If Not IsNothing(projectItem) Then
                                cItem.Title = projectItem.Title
                                line.PjTitle = projectItem.Title
                            Else
                                Globals.addToError("Invalid " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group) & " '" & line.JobOrGroupCode & "'", DataErrorText)
                            End If
                        Else
                            cItem.Title = line.PjTitle
                            projectItem = Globals.acc.curDB.jobCosting.costItem.getObjByCode(line.PjProjItem)
                            If IsNothing(projectItem) Then
                                Globals.addToError("Invalid " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem) & " '" & line.JobOrGroupCode & "'", DataErrorText)
                            End If

                        End If
                        projectItem = Nothing
                        ' The node is treated as a project cost item from here, so the cost-unit
                        ' and nominal-code properties below are reachable.
                        Dim projectCase As PCProjectCostItem
                        projectCase = projectLine.PCProjectItem
                        With projectCase

                            ' Unit cost, unit of measure and uplift apply only when the item shows
                            ' cost units. With SW_fillInZEROunitcosts on, a zero or empty row
                            ' value leaves the existing value; with it off, zero is written.
                            If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjUnitCost) Then
                                If .ShowCostUnits Then
                                    If SW_fillInZEROunitcosts And line.PjUnitCost = 0 Then
                                    Else
                                        .UnitCost = line.PjUnitCost

                                    End If
                                End If
                            End If



                            If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjUOM) Then
                                If .ShowCostUnits Then
                                    If SW_fillInZEROunitcosts And line.PjUOM = "" Then
                                    Else
                                        ' An empty unit of measure defaults to "Hour" before the
                                        ' lookup, and the row is changed to match.
                                        If line.PjUOM = "" Then line.PjUOM = "Hour"
                                        Dim PCUnitOfMeasure1 As PCUnitOfMeasure
                                        PCUnitOfMeasure1 = Globals.acc.curDB.jobCosting.projectUOM.getObjByCode(line.PjUOM)
                                        If IsNothing(PCUnitOfMeasure1) Then
                                            Globals.addToError("Invalid '" & line.PjUOM & "'", DataErrorText)
                                        Else
                                            .CostPCUnitOfMeasureID = PCUnitOfMeasure1.PCUnitOfMeasureID
                                        End If
                                    End If
                                End If
                            End If

                            If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjUplift) Then
                                If .ShowCostUnits Then
                                    If SW_fillInZEROunitcosts And line.PjUplift = 0 Then
                                    Else
                                        .UpliftRatePercentage = line.PjUplift
                                    End If
                                End If
                            End If

                            ' Each default nominal code is set only when the item shows that code
                            ' and its flag is set; the row's account, cost centre and department
                            ' are resolved together by getObjNominalSpec.
                            If .ShowDefaultCostNominalCode Then
                                If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjExpRef) Then
                                    SetPosition = "Set ProjItem '" & line.PjProjItem & "' ExpenseNominalCode to " & line.PjExpNom & " " & line.PjExpNomCC & " " & line.PjExpNomDep
                                    .DefaultExpenseNominalCode = Globals.acc.curDB.gl.getObjNominalSpec(line.PjExpNom, line.PjExpNomCC, line.PjExpNomDep)
                                End If
                            End If


                            If .ShowDefaultRevenueNominalCode Then
                                If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjRevRef) Then
                                    SetPosition = "Set ProjItem '" & line.PjProjItem & "' RevenueNominalCode to " & line.PjRevNom & " " & line.PjRevNomCC & " " & line.PjRevNomDep
                                    .DefaultRevenueNominalCode = Globals.acc.curDB.gl.getObjNominalSpec(line.PjRevNom, line.PjRevNomCC, line.PjRevNomDep)
                                End If
                            End If

                            If .ShowDefaultWIPNominalCode Then
                                If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjNomRef) Then
                                    SetPosition = "Set ProjItem '" & line.PjProjItem & "' WIPNominalCode to " & line.PjWIPNom & " " & line.PjWIPNomCC & " " & line.PjWIPNomDep
                                    .DefaultWIPNominalCode = Globals.acc.curDB.gl.getObjNominalSpec(line.PjWIPNom, line.PjWIPNomCC, line.PjWIPNomDep)

                                End If
                            End If
                        End With

                End Select

                cItem = Nothing
                SetPosition = "Set ProjItem '" & line.PjProjItem & "'"


                ' Analysis fields are applied to every node type, after the type-specific fields.
                additionalFields.setAnalysisField(projectLine.PCProjectItem.AnalysisFieldSelections, line, DataErrorText, AddingNewLine)

                ' Title and cost figures passed here are the row values after the fill-ins and
                ' title replacements above.
                If showConformation Then AddToDisplaySummary(projectLine.UniqueIdentity, updateProjFlg, line.GetDepthNo, line.PjTitle, line.PjCostQty, line.PjCostVal, line.PjRevQty, line.PjRevVal, DataErrorText, line.PjProjItem)
                IsDirty = True



            Catch ex As SageAccountingException
                ' HandleException decides whether to retry: True replays the loop; False leaves a
                ' message ending in SetPosition and, when showError is set, returns False at once.
                Dim showError As Boolean = False
                If Globals.acc.exceptionHandler.HandleException(Me.coordinator, CF1, "Save " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " Line ", ex, DataErrorText, showError, "") Then
                    Continue While
                Else
                    DataErrorText = "Save " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " Line not be written. " & ex.Message & vbCrLf & vbCrLf & "When:" & SetPosition
                    If showError Then
                        Return False
                    End If
                End If
            Catch ex As Exception
                ' Any other exception records its message with the step reached, and there is no
                ' retry.
                DataErrorText = "Save " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " Line not be written. " & ex.Message & vbCrLf & vbCrLf & "When:" & SetPosition
            End Try
            Exit While
        End While

        ' Any text left in DataErrorText, including messages from the lookups above, makes the
        ' result False even when no exception occurred.
        If DataErrorText = "" Then
            Return True
        Else
            Return False
        End If


    End Function


    ''' <summary>
    ''' Validates the customer reference and, for an existing project, walks its billing contracts
    ''' in order. Each contract met before the one for this customer is deleted; the matching one is
    ''' updated from the flagged row fields and the walk stops, leaving later contracts as they are.
    ''' If none matches, every contract is deleted and BillingFlg stays True. New projects skip the
    ''' walk. For every valid customer the change is queued with BillingFlg.
    ''' </summary>
    Public Sub setCustomer(ByVal UniqueIdentity As String,
                           ByVal PCProject As PCProject,
                           ByRef line As SageLine200ProjectTreeLine,
                           ByVal AddingNewLine As Boolean,
                           ByRef DataErrorText As String)

        Dim BillingFlg As Boolean = False


        ' An invalid customer leaves contracts and queue untouched; validate receives
        ' DataErrorText for its message.
        If Globals.acc.curDB.customer.validate(line.PjCust, DataErrorText, SageLine200Customer.custFilters.none) Then

            If AddingNewLine Then
                BillingFlg = True
            Else
                Dim billingRec As Sage.Accounting.ProjectCosting.Billing.BillingContract
                BillingFlg = True
                For Each billingRec In PCProject.BillingContracts
                    If billingRec.Customer.Reference = line.PjCust Then
                        BillingFlg = False
                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjQQty) Then billingRec.Quantity = line.PjQQty
                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjQUnit) Then
                            billingRec.UnitPrice = line.PjQUnit
                            ' A nonzero unit price with row quantity 0 sets the row quantity to 1;
                            ' the contract quantity already assigned is unchanged, but the
                            ' computed quote below uses 1.
                            If line.PjQQty = 0 And billingRec.UnitPrice <> 0 Then line.PjQQty = 1
                        End If

                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjQUOM) Then
                            billingRec.UnitOfMeasure = Globals.acc.curDB.jobCosting.projectUOM.getObjByCode(line.PjQUOM)
                        Else
                            ' Without a supplied unit, the unit is looked up by the code "<Not
                            ' Applicable>".
                            billingRec.UnitOfMeasure = Globals.acc.curDB.jobCosting.projectUOM.getObjByCode("<Not Applicable>")
                        End If
                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjQPrice) Then
                            billingRec.PriceQuoted = line.PjQPrice
                        Else
                            ' Without a supplied quoted price it is quantity times unit price: 3
                            ' at 50 gives 150.
                            billingRec.PriceQuoted = line.PjQQty * billingRec.UnitPrice
                        End If

                        If line.fieldSetFlg(SageLine200ProjectTreeLine.cplVariable.PjQSalesOrdNo) Then billingRec.SalesOrderNumber = line.PjQSalesOrdNo

                        billingRec.Update()
                        Exit For
                    Else
                        billingRec.Delete()
                    End If
                Next
            End If

            updateAndChanges.addCustomerUpdate(UniqueIdentity,
                                           line.ExcelRow, line,
                                           AddingNewLine,
                                           BillingFlg)


        End If
    End Sub


    ''' <summary>
    ''' Replaces the coordinator with a new one and loads the project's whole tree from its root
    ''' item, optionally locking records. On failure the previous tree is already gone, the current
    ''' code is cleared and the queue emptied; on success the queue is emptied and IsDirty reset.
    ''' </summary>
    Public Function treeLoadProject(ByVal ProjectCode As String,
                                    ByRef DataErrorText As String,
                                    Optional ByVal ApplyRecLock As Boolean = False) As Boolean


        coordinator = Nothing
        coordinator = ProjectHierarchyTreeCoordinatorFactory.Factory.CreateNew(PCProjectTreeFactory.Factory.CreateNew)

        Dim project As PCProject
        project = PCProjectFactory.Factory.Fetch(ProjectCode)

        If IsNothing(project) Then
            ' A project code that Fetch cannot return gives Nothing; the message allows for a
            ' locked record as well as a wrong code.
            DataErrorText = "Invalid " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " '" & ProjectCode & "' or locked perhaps?"
            currentProjectCode = ""
            updateAndChanges.clear()
            updateAndChanges.clear()
            Return False
        Else
            coordinator.PCProjectTree.LoadTree(New Sage.Common.Data.DbKey(CLng(project.PCProjectItemID)), ApplyRecLock)
            currentProjectCode = ProjectCode
            updateAndChanges.clear()
            IsDirty = False
            Return True
        End If

    End Function

    ''' <summary>
    ''' Same as treeLoadProject, but the tree is loaded from a project template found by its code.
    ''' </summary>
    Public Function treeLoadTemplate(ByVal TemplateCode As String,
                                     ByRef DataErrorText As String,
                                     Optional ByVal ApplyRecLock As Boolean = False) As Boolean


        coordinator = Nothing
        coordinator = ProjectHierarchyTreeCoordinatorFactory.Factory.CreateNew(PCProjectTreeFactory.Factory.CreateNew)

        Dim project As PCProjectTemplate
        project = Globals.acc.curDB.jobCosting.projectTemplate.getObjByCode(TemplateCode)

        If IsNothing(project) Then
            DataErrorText = "Invalid Template '" & TemplateCode & "'"
            currentProjectCode = ""
            updateAndChanges.clear()
            Return False
        Else
            coordinator.PCProjectTree.LoadTree(New Sage.Common.Data.DbKey(CLng(project.PCProjectItemID)), ApplyRecLock)
            currentProjectCode = TemplateCode
            updateAndChanges.clear()
            IsDirty = False
            Return True
        End If

    End Function
    ''' <summary>
    ''' Writes a loaded, edited tree and returns True when it did. When IsDirty is False nothing is
    ''' written and False is returned. Otherwise the confirmation must answer "OK"; the tree is
    ''' written, the queued changes are processed against it and, when Process returns True, the
    ''' tree is written a second time. The Finally block drops the coordinator in every case,
    ''' including a declined confirmation, so the tree must be reloaded before further edits.
    ''' </summary>
    Public Function treeSaveIfNeedBe(ByRef DataErrorText As String,
                                     ByRef changesTxt As String,
                                     ByVal testProcess As Boolean) As Boolean
        treeSaveIfNeedBe = False
        Try
            If IsDirty Then
                Dim responce As String

                responce = displayConformation(False)
                If responce <> "OK" Then
                    Return False
                End If
                coordinator.UpdateExcludingAttachments()
                If updateAndChanges.Process(coordinator, DataErrorText, changesTxt, testProcess) Then

                    coordinator.UpdateExcludingAttachments()

                End If
                treeSaveIfNeedBe = True
                IsDirty = False

            End If

        Catch ex As Exception
            ' An exception leaves its message and a False result, and IsDirty stays True.
            DataErrorText = ex.Message
        Finally
            coordinator = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Saves a tree built by createTreeAddLine. After the confirmation answers "OK", nothing is
    ''' written when updateAndChanges reports a project error, and False is returned with no message
    ''' set here. On success the new root's code is returned in newProjectCode. The coordinator is
    ''' dropped in every case.
    ''' </summary>
    Public Function createTreeSaveNew(ByRef DataErrorText As String,
                                      ByRef changesTxt As String,
                                      ByRef newProjectCode As String,
                                      ByVal testProcess As Boolean) As Boolean
        createTreeSaveNew = False
        Try
            Dim responce As String
            responce = displayConformation(True)
            If responce <> "OK" Then
                Return False
            End If


            If Not updateAndChanges.projectHasError() Then


                coordinator.UpdateExcludingAttachments()

                If updateAndChanges.Process(coordinator, DataErrorText, changesTxt, testProcess) Then

                    coordinator.UpdateExcludingAttachments()
                End If
                createTreeSaveNew = True
                ' The root code is read only after both writes.
                With coordinator.PCProjectTree.RootProjectItem
                    newProjectCode = .Code
                End With


            End If
        Catch ex As Exception

            DataErrorText = ex.Message
        Finally
            coordinator = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Removes the node with this ID from the loaded tree and queues a delete change for it. An ID
    ''' not in the tree returns False with no message. The delete change is queued after the retry
    ''' loop whatever its outcome, carrying any error text.
    ''' </summary>
    Public Function lineDelete(ByVal PCProjectItemID As Long, ByRef DataErrorText As String, ByVal ExcelRow As Long) As Boolean
        Dim projectLine As PCProjectItemInfoView = getProjectLineFromTree(PCProjectItemID)

        If Not IsNothing(projectLine) Then
            Dim UniqueIdentity As String = projectLine.UniqueIdentity
            Dim CF1 As String = "Sage.Accounting.ProjectCosting.ProjectHierarchyTreeCoordinator"

            While True
                Try

                    coordinator.PCProjectTree.RemoveNode(UniqueIdentity)
                    If showConformation Then
                        Dim PCItem As PCProjectItem
                        PCItem = projectLine.PCProjectItem
                        ' Depth -1 marks the summary entry as a removal; its figures come from the
                        ' item object held from before the removal.
                        AddToDisplaySummary(projectLine.UniqueIdentity,
                                        projectLine.PCProjectItemType = PCProjectItemTypeEnum.ProjectItem,
                                        -1,
                                        projectLine.Title,
                                        PCItem.BudgetCostQuantity,
                                        PCItem.BudgetCostValue,
                                        PCItem.BudgetRevenueQuantity,
                                        PCItem.BudgetRevenueValue,
                                        DataErrorText, "")
                        PCItem = Nothing
                    End If

                    IsDirty = True

                Catch ex As SageAccountingException
                    Dim showError As Boolean = False
                    If Globals.acc.exceptionHandler.HandleException(Me.coordinator,
                                          CF1,
                                          "Remove node from " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project),
                                          ex,
                                          DataErrorText,
                                          showError,
                                          "") Then
                        Continue While
                    End If
                    If showError Then
                        Return False
                    End If
                Catch ex As Exception
                    ' Any other exception records its message; the delete change below is still
                    ' queued.
                    DataErrorText = "Remove node from " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " performed. " & ex.Message
                End Try
                Exit While
            End While

            updateAndChanges.addChange(SageLine200updateAfterNew.changeType.delete, projectLine.InstanceID, PCProjectItemID, projectLine.UniqueIdentity, ExcelRow, DataErrorText, False)

            If DataErrorText = "" Then
                Return True
            Else
                Return False
            End If

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Adds a cost item under an existing node of a loaded tree. With a positive parent ID the
    ''' parent is found and the item goes at its next free child position; with 0 or less,
    ''' uniqueIdentityIfGroupJustAdded names the parent and position 0 is used. The node is then
    ''' filled through lineSaveToProjectLine as a new line, so its budgets are queued, and an insert
    ''' change is queued.
    ''' </summary>
    Public Function treeAddProjectCostItemLine(ByVal ParentPCProjectItemID As Long,
                                               ByVal uniqueIdentityIfGroupJustAdded As String,
                                               ByVal line As SageLine200ProjectTreeLine,
                                               ByRef DataErrorText As String) As Boolean
        Dim projectLine As PCProjectItemInfoView
        Dim UniqueIdentity As String = ""
        Dim sequence As Long = 0
        Dim InstanceID As Long = 0


        If ParentPCProjectItemID > 0 Then
            ' The parent lookup also returns the next free child position in sequence.
            projectLine = getProjectLineFromTree(ParentPCProjectItemID, sequence)
            If IsNothing(projectLine) Then
                Return False
            Else
                UniqueIdentity = projectLine.UniqueIdentity
            End If
        Else
            UniqueIdentity = uniqueIdentityIfGroupJustAdded
        End If

        Dim CF1 As String = "Sage.Accounting.ProjectCosting.ProjectHierarchyTreeCoordinator"

        While True

            Try
                Dim projectitem As Sage.Accounting.ProjectCosting.PCCostItem
                projectitem = PCCostItemFactory.Factory.FetchWithCode(line.PjProjItem)
                Dim nNode As PCProjectCostItem
                nNode = PCProjectCostItemFactory.Factory.CreateNew(projectitem)
                Globals.acc.exceptionHandler.AddAllowables(Me.coordinator, CF1)

                ' sequence is narrowed with CInt for the tree calls.
                Dim projectItemID As String = coordinator.PCProjectTree.AddNode(nNode, UniqueIdentity, CInt(sequence))
                InstanceID = nNode.InstanceID
                IsDirty = True
                Dim projectLine2 As PCProjectItemInfoView
                ' The new node is read back from the parent's immediate children at the same index
                ' it was added at.
                projectLine2 = coordinator.PCProjectTree.GetImmediateChildren(UniqueIdentity)(CInt(sequence))
                ' The return value is not checked; the error text it sets is what decides the
                ' result below.
                lineSaveToProjectLine(projectLine2, DataErrorText, line, True)
                updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, InstanceID, 0, projectItemID, line.ExcelRow, DataErrorText, False)

            Catch ex As Sage.Accounting.Exceptions.SageAccountingException

                Dim showError As Boolean = False
                If Globals.acc.exceptionHandler.HandleException(Me.coordinator, CF1, "Add " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem) & " to " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & "", ex, DataErrorText, showError, "") Then

                    Continue While
                Else
                    If showError Then
                        Return False
                    End If
                End If

            Catch ex As Exception
                ' Any other exception records its message and stops; no insert change is queued
                ' for this line then.
                DataErrorText = "The " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem) & " to " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " could Not be written. " & ex.Message
            End Try
            Exit While
        End While

        If DataErrorText = "" Then
            Return True
        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Adds a group under the existing node with this ID at its next free child position, then
    ''' fills and queues it as for a cost item. Besides the tree change it advances the
    ''' createTreeSequence counter at the row's depth, resets the next depth's counter to 0 and
    ''' records the new group's identity in createTreeParentID at the row's depth.
    ''' </summary>
    Public Function treeAddProjectGroupLine(ByVal ParentPCProjectItemID As Long,
                                            ByVal line As SageLine200ProjectTreeLine,
                                            ByRef DataErrorText As String) As Boolean
        Dim projectLine As PCProjectItemInfoView
        Dim UniqueIdentity As String
        Dim sequence As Long = 0
        projectLine = getProjectLineFromTree(ParentPCProjectItemID, sequence)
        If Not IsNothing(projectLine) Then
            Dim InstanceID As Long = 0
            UniqueIdentity = projectLine.UniqueIdentity

            Dim CF1 As String = "Sage.Accounting.ProjectCosting.ProjectHierarchyTreeCoordinator"

            While True

                Try
                    Dim projectGroup As Sage.Accounting.ProjectCosting.PCCostGroup
                    projectGroup = PCCostGroupFactory.Factory.FetchWithCode(line.JobOrGroupCode)
                    Dim nNode As PCProjectCostGroup
                    nNode = PCProjectCostGroupFactory.Factory.CreateNew(projectGroup)
                    Dim seq As Long = getNextSequenceNo(line.GetDepthNo())
                    createTreeSequence(line.GetDepthNo() + 1) = 0

                    Globals.acc.exceptionHandler.AddAllowables(Me.coordinator, CF1)
                    Dim ProjectItemID As String = ""




                    ' The node goes at the position from the parent lookup, not at the build
                    ' counter taken above.
                    ProjectItemID = coordinator.PCProjectTree.AddNode(nNode, UniqueIdentity, CInt(sequence))
                    createTreeParentID(line.GetDepthNo()) = ProjectItemID
                    InstanceID = nNode.InstanceID

                    IsDirty = True
                    Dim projectLine2 As PCProjectItemInfoView
                    projectLine2 = coordinator.PCProjectTree.GetImmediateChildren(UniqueIdentity)(CInt(sequence))
                    lineSaveToProjectLine(projectLine2, DataErrorText, line, True)
                    updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, InstanceID, 0, ProjectItemID, line.ExcelRow, DataErrorText, False)

                Catch ex As Sage.Accounting.Exceptions.SageAccountingException

                    Dim showError As Boolean = False
                    If Globals.acc.exceptionHandler.HandleException(Me.coordinator,
                                          CF1,
                                          "Add " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group) & " to " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & "", ex, DataErrorText, showError, "") Then

                        Continue While
                    End If
                    If showError Then
                        Return False
                    End If
                Catch ex As Exception
                    DataErrorText = "The " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group) & " to " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " could Not be written. " & ex.Message
                End Try

                Exit While
            End While

            If DataErrorText = "" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Creates and writes a new project copied from a template when TemplateName is given,
    ''' otherwise from the existing project ProjectCode, and returns the new root's ID and code. It
    ''' uses a local coordinator, so the loaded tree in the field is untouched. An unknown source
    ''' returns False with a message; a write failure leaves the exception message and falls through
    ''' to the end, returning False.
    ''' </summary>
    Public Function treeCopyProject(ByVal TemplateName As String,
                                    ByVal ProjectCode As String,
                                    ByVal TitleOfNewProject As String,
                                    ByRef DataErrorText As String,
                                    ByRef PCProjectItemID As Long,
                                    ByRef PCProjectCode As String) As Boolean

        Dim coordinator As ProjectHierarchyTreeCoordinator

        If TemplateName <> "" Then

            Dim project As PCProjectTemplate
            project = Globals.acc.curDB.jobCosting.projectTemplate.getObjByCode(TemplateName)
            If IsNothing(project) Then
                DataErrorText = "Template '" & TemplateName & "' is INVALID"
                Return False
            Else
                coordinator = Nothing
                coordinator = ProjectHierarchyTreeCoordinatorFactory.Factory.CreateNew(PCProjectTreeFactory.Factory.CreateNew)
                If Not project Is Nothing Then

                    ' The source object's title is changed in memory before copying, and the
                    ' copied root's title is set again afterwards.
                    project.Title = TitleOfNewProject
                    Dim ProjectItemid As String = coordinator.PCProjectTree.CopyFromExistingTemplate(project, String.Empty, 0, False)
                    coordinator.PCProjectTree(ProjectItemid).PCProjectItem.Title = project.Title

                End If
                Try
                    coordinator.UpdateExcludingAttachments()

                    With coordinator.PCProjectTree.RootProjectItem
                        PCProjectItemID = CLng(.PCProjectItemID)
                        PCProjectCode = .Code
                    End With
                    Return True
                Catch ex As Exception
                    DataErrorText = ex.Message
                Finally
                    coordinator = Nothing

                End Try

            End If
        Else
            Dim project As Sage.Accounting.ProjectCosting.PCProject
            project = Globals.acc.curDB.jobCosting.project.getObjByProjectCode(ProjectCode)
            If IsNothing(project) Then
                DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " '" & ProjectCode & "' is INVALID"
                Return False
            Else
                coordinator = Nothing
                coordinator = ProjectHierarchyTreeCoordinatorFactory.Factory.CreateNew(PCProjectTreeFactory.Factory.CreateNew)

                ' As for templates, the title is set on the source project before the copy and
                ' again on the copied root.
                project.Title = TitleOfNewProject
                Dim ProjectItemID As String = coordinator.PCProjectTree.CopyFromExistingProject(project, String.Empty, 0, False)
                coordinator.PCProjectTree(ProjectItemID).PCProjectItem.Title = TitleOfNewProject
                Try
                    coordinator.UpdateExcludingAttachments()

                    With coordinator.PCProjectTree.RootProjectItem
                        PCProjectItemID = CLng(.PCProjectItemID)
                        PCProjectCode = .Code
                    End With
                    Return True
                Catch ex As Exception
                    DataErrorText = ex.Message
                Finally
                    coordinator = Nothing

                End Try
            End If
        End If

    End Function


    ''' <summary>
    ''' Lists the loaded tree in a list box and writes one tab-separated log row per node under a
    ''' fixed header. The depth tracker is rebuilt from scratch. The root is written first, then
    ''' every descendant in the order GetAllChildren returns.
    ''' </summary>
    Public Sub tree_TestPopulateListBox(ByVal ListBox1 As System.Windows.Forms.ListBox, ByRef DataErrorText As String, ByVal dontWriteStructureToFile As Boolean)
        If Globals.DebugTimings Then Globals.LogStart()

        ListBox1.Items.Clear()
        depth = Nothing
        depth = New SageLine200ProjectTreeDepth
        Globals.LogAdd("ID" & vbTab &
                       "Command" & vbTab &
                       "Root" & vbTab &
                       "L1" & vbTab &
                       "L2" & vbTab &
                       "L3" & vbTab &
                       "L4" & vbTab &
                       "L5" & vbTab &
                       "L6" & vbTab &
                       "ProjectItemCode" & vbTab &
                       "Title" & vbTab &
                       "Status" & vbTab &
                       "%" & vbTab &
                       "Bud" & vbTab &
                       "BudCostQty" & vbTab &
                       "BudCostValue" & vbTab &
                       "TotCostQty" & vbTab &
                       "TotCCostValue" & vbTab &
                       "Add1" & vbTab &
                       "Add1Value" & vbTab &
                       "Add2" & vbTab &
                       "Add2Value" & vbTab &
                       "Add3" & vbTab &
                       "Add3Value" & vbTab &
                       "Add4" & vbTab &
                       "Add4Value" & vbTab &
                       "Description"
                       )
        Dim catchRootCode As Long = 0

        Dim projectLine As PCProjectItemInfoView = coordinator.PCProjectTree.RootProjectItem
        catchRootCode = CLng(projectLine.PCProjectItemID)
        Dim depthNo As Long = depth.GetDepthAndStoreNodes(projectLine)

        Dim indent As String = ""
        Dim ID As Long = 0
        ' Entries read as a two-digit count (7 gives "07"), three spaces per depth level, code,
        ' title and the ID text from getProjectID.
        ListBox1.Items.Add(Format(ID, "00") & " " & indent & projectLine.Code & " " & projectLine.Title & " " & sundryFuncs.getProjectID(projectLine.PCProjectItemType, 0, projectLine.PCProjectItemID))

        tree_TestPopulateListBoxDumpLineToFile(indent, depthNo, projectLine, catchRootCode, DataErrorText)

        Dim tempList As List(Of PCProjectItemInfoView) = coordinator.PCProjectTree.GetAllChildren(coordinator.PCProjectTree.RootProjectItemUniqueIdentity)

        For Each projectLine2 In tempList

            Dim tDepth As String = ""
            ' Projects and groups register their own depth; project items take their parent's
            ' depth. catchRootCode follows the last project or group met and is passed as the
            ' parent ID for the log rows that follow.
            If projectLine2.PCProjectItemType < PCProjectItemTypeEnum.ProjectItem Then
                catchRootCode = projectLine2.PCProjectItemID
                depthNo = depth.GetDepthAndStoreNodes(projectLine2)
                tDepth = Val(depthNo)
            Else
                depthNo = depth.GetDepthOfParent(projectLine2.PCProjectItemParentID)
                tDepth = ""
            End If

            ID = ID + 1
            indent = Globals.Tools.Text.RepeatString("   ", depthNo)
            ListBox1.Items.Add(Format(ID, "00") & " " & indent & projectLine2.Code & " " & projectLine2.Title & " " & sundryFuncs.getProjectID(projectLine2.PCProjectItemType, projectLine2.PCProjectItemParentID, projectLine2.PCProjectItemID))
            tree_TestPopulateListBoxDumpLineToFile(indent, depthNo, projectLine2, catchRootCode, DataErrorText)

        Next

        ' Timing is closed only when writing is not suppressed and debug timings are on; the final
        ' count is logged with it.
        If dontWriteStructureToFile = False Then
            If Globals.DebugTimings Then Globals.LogEnd(CStr(ID), True)
        End If

    End Sub

    ''' <summary>
    ''' Builds one tab-separated log row for a node. A project or group code goes in the column for
    ''' its depth 0 to 6, a project item's code in the item column. Budget columns carry values only
    ''' when cost is overridden for the node, marked "YES"; otherwise projects and groups show their
    ''' figures as totals and items show zeros. Four analysis label and value pairs follow, read
    ''' into a fresh row.
    ''' </summary>
    Public Sub tree_TestPopulateListBoxDumpLineToFile(ByVal indent As String, ByVal depthNo As Long, ByVal projectLine As PCProjectItemInfoView, ByVal ParentPCProjectItemID As Long, ByRef DataErrorText As String)
        Dim projectCode As String = ""
        Dim JobOrGroupCode As String = ""
        Dim PCProject As PCProjectItem = projectLine.PCProjectItem
        Dim BudgetCostQty As String = ""
        Dim BudgetCostValue As String = ""
        Dim TotCostQty As String = ""
        Dim TotCostValue As String = ""
        Dim PjOvr As String = ""
        Dim PjStatus As String = ""
        Dim depth0 As String = ""
        Dim depth1 As String = ""
        Dim depth2 As String = ""
        Dim depth3 As String = ""
        Dim depth4 As String = ""
        Dim depth5 As String = ""
        Dim depth6 As String = ""

        ' Type IDs below ProjectItem cover projects and groups.
        If PCProject.PCProjectItemTypeID < PCProjectItemTypeEnum.ProjectItem Then

            projectCode = PCProject.Code
            If depth.getIsCostOveridden(projectLine) Then
                BudgetCostQty = PCProject.BudgetCostQuantity
                BudgetCostValue = PCProject.BudgetCostValue
                TotCostQty = 0
                TotCostValue = 0
                PjOvr = "YES"
            Else
                BudgetCostQty = 0
                BudgetCostValue = 0
                TotCostQty = PCProject.BudgetCostQuantity
                TotCostValue = PCProject.BudgetCostValue

            End If

            PjStatus = PCProject.PCProjectStatus.Description
            Select Case depthNo
                Case 0
                    depth0 = projectCode
                Case 1
                    depth1 = projectCode
                Case 2
                    depth2 = projectCode
                Case 3
                    depth3 = projectCode
                Case 4
                    depth4 = projectCode
                Case 5
                    depth5 = projectCode
                Case 6
                    depth6 = projectCode
                ' Depth 7 or more leaves every depth column empty and sets an error text, but the
                ' row is still logged.
                Case Else
                    DataErrorText = "This " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " has items deeper than 6 levels"
            End Select
        Else
            JobOrGroupCode = PCProject.Code


            If depth.getIsCostOveridden(projectLine) Then
                BudgetCostQty = PCProject.BudgetCostQuantity
                BudgetCostValue = PCProject.BudgetCostValue
                TotCostQty = 0
                TotCostValue = 0
                PjOvr = "YES"
            Else
                BudgetCostQty = 0
                BudgetCostValue = 0
                TotCostQty = 0
                TotCostValue = 0
            End If

            PjStatus = ""

        End If
        Dim additionalFields1 As SageLine200ProjectTreeLine
        additionalFields1 = New SageLine200ProjectTreeLine
        ' Analysis fields are read into a new row so the caller's data is not touched.
        additionalFields.testgetAnalysisField(projectLine.PCProjectItem.AnalysisFieldSelections, additionalFields1, False)

        Globals.LogAdd(sundryFuncs.getProjectID(projectLine.PCProjectItemType, ParentPCProjectItemID, projectLine.PCProjectItemID) & vbTab &
                       vbTab &
                       depth0 & vbTab &
                       depth1 & vbTab &
                       depth2 & vbTab &
                       depth3 & vbTab &
                       depth4 & vbTab &
                       depth5 & vbTab &
                       depth6 & vbTab &
                       JobOrGroupCode & vbTab &
                       PCProject.Title & vbTab &
                       PjStatus & vbTab &
                       PCProject.PercentageComplete & vbTab &
                       PjOvr & vbTab &
                       BudgetCostQty & vbTab &
                       BudgetCostValue & vbTab &
                       TotCostQty & vbTab &
                       TotCostValue & vbTab &
                       additionalFields1.PjAddL(0) & vbTab &
                       additionalFields1.PjAddV(0) & vbTab &
                       additionalFields1.PjAddL(1) & vbTab &
                       additionalFields1.PjAddV(1) & vbTab &
                       additionalFields1.PjAddL(2) & vbTab &
                       additionalFields1.PjAddV(2) & vbTab &
                       additionalFields1.PjAddL(3) & vbTab &
                       additionalFields1.PjAddV(3) & vbTab &
                        PCProject.Description
                       )
        additionalFields1 = Nothing
        PCProject = Nothing
    End Sub


    ''' <summary>
    ''' Reads the node with this ID back into a row: title, description and cost budget quantity and
    ''' value, plus status description and percent complete for projects and groups; items get an
    ''' empty status and 0 percent. Analysis fields follow. Returns False only when the ID is not in
    ''' the tree.
    ''' </summary>
    Function tree_TestLineLoad(ByVal PCProjectItemID As Long,
                               ByVal line As SageLine200ProjectTreeLine,
                               ShowDetail As Boolean) As Boolean




        Dim projectLine As PCProjectItemInfoView
        projectLine = getProjectLineFromTree(PCProjectItemID)
        If Not IsNothing(projectLine) Then
            Select Case projectLine.PCProjectItemType

                Case PCProjectItemTypeEnum.Project, PCProjectItemTypeEnum.Group


                    If projectLine.PCProjectItemType = PCProjectItemTypeEnum.Project Then
                        line.InpLineTitle = "Project " & projectLine.Code
                    Else
                        line.InpLineTitle = "Group " & projectLine.Code
                    End If
                    With projectLine.PCProjectItem

                        line.PjTitle = .Title
                        line.PjDescription = .Description
                        line.PjCostQty = .BudgetCostQuantity
                        line.PjCostVal = .BudgetCostValue

                        line.PjStatus = .PCProjectStatus.Description

                        line.PjPercent = .PercentageComplete

                    End With

                Case PCProjectItemTypeEnum.ProjectItem

                    line.InpLineTitle = "Project Item " & projectLine.Code
                    With projectLine.PCProjectItem

                        line.PjTitle = .Title
                        line.PjDescription = .Description
                        line.PjCostQty = .BudgetCostQuantity
                        line.PjCostVal = .BudgetCostValue


                        line.PjStatus = ""

                        line.PjPercent = 0

                    End With

            End Select

            additionalFields.testgetAnalysisField(projectLine.PCProjectItem.AnalysisFieldSelections,
                                           line,
                                           ShowDetail)

            Return True
        Else

            Return False
        End If


    End Function

    ''' <summary>
    ''' Applies a row to an existing node and queues an update change under its instance ID and
    ''' identity, whether or not the save succeeded; the result is that of lineSaveToProjectLine. An
    ''' unknown ID returns False with no message and no queued change.
    ''' </summary>
    Function tree_LineSave(ByVal PCProjectItemID As Long,
                           ByVal ExcelRow As Long,
                           ByRef DataErrorText As String,
                           ByVal line As SageLine200ProjectTreeLine,
                           ByVal AddingNewLine As Boolean) As Boolean
        Dim projectLine As PCProjectItemInfoView
        projectLine = getProjectLineFromTree(PCProjectItemID)

        If Not IsNothing(projectLine) Then

            Dim InstanceID As Long = projectLine.InstanceID
            tree_LineSave = lineSaveToProjectLine(projectLine, DataErrorText, line, AddingNewLine)
            updateAndChanges.addChange(SageLine200updateAfterNew.changeType.update, InstanceID, PCProjectItemID, projectLine.UniqueIdentity, ExcelRow, DataErrorText, False)
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Hands out the next child position at a depth and advances it: a counter at 2 returns 2 and
    ''' becomes 3.
    ''' </summary>
    Private Function getNextSequenceNo(ByVal depthNo As Long) As Long

        getNextSequenceNo = createTreeSequence(depthNo)
        createTreeSequence(depthNo) += 1

    End Function
    ''' <summary>
    ''' Finds a node by ID: the root, else the first match in a linear scan of all descendants;
    ''' Nothing when absent.
    ''' </summary>
    Private Function getProjectLineFromTree(ByVal PCProjectItemID As Long) As PCProjectItemInfoView

        Dim projectLine As PCProjectItemInfoView
        projectLine = coordinator.PCProjectTree.RootProjectItem

        If PCProjectItemID = projectLine.PCProjectItemID Then
            getProjectLineFromTree = projectLine
        Else

            Dim tempList As List(Of PCProjectItemInfoView) = coordinator.PCProjectTree.GetAllChildren(coordinator.PCProjectTree.RootProjectItemUniqueIdentity)

            For Each projectLine2 In tempList

                If PCProjectItemID = projectLine2.PCProjectItemID Then
                    getProjectLineFromTree = projectLine2
                    Exit For
                End If
            Next

        End If
    End Function
    ''' <summary>
    ''' Same lookup, but sequence also returns the next free child sequence: one more than the
    ''' highest Sequence among children whose parent is this ID. Children at 0, 1 and 2 give 3, and
    ''' no children give 0. The whole list is scanned rather than stopping at the match.
    ''' </summary>
    Private Function getProjectLineFromTree(ByVal PCProjectItemID As Long, ByRef sequence As Long) As PCProjectItemInfoView

        Dim projectLine As PCProjectItemInfoView
        projectLine = coordinator.PCProjectTree.RootProjectItem
        sequence = -1
        Dim catchPCProjectItemID As Long = 0
        If PCProjectItemID = projectLine.PCProjectItemID Then
            getProjectLineFromTree = projectLine
            catchPCProjectItemID = projectLine.PCProjectItemID
        End If


        Dim tempList As List(Of PCProjectItemInfoView) = coordinator.PCProjectTree.GetAllChildren(coordinator.PCProjectTree.RootProjectItemUniqueIdentity)

        For Each projectLine2 In tempList

            If PCProjectItemID = projectLine2.PCProjectItemID Then
                getProjectLineFromTree = projectLine2
                catchPCProjectItemID = projectLine2.PCProjectItemID
            End If

            If PCProjectItemID = projectLine2.PCProjectItemParentID Then
                If projectLine2.Sequence > sequence Then
                    sequence = projectLine2.Sequence
                End If
            End If

        Next
        sequence += 1

    End Function

    ''' <summary>
    ''' Adds one row to a tree being built from scratch and returns the new node's identity. Row 0
    ''' creates the project root; later rows create a project item when PjProjItem is filled,
    ''' otherwise a group, placed under the last group recorded at the depth above. Rows therefore
    ''' have to arrive in tree order, each group before its children. A failed row is counted and
    ''' queued as an insert carrying its error text.
    ''' </summary>
    Public Function createTreeAddLine(ByVal line As SageLine200ProjectTreeLine, ByRef revenueProjectItemCount As Long) As String

        createTreeAddLine = ""
        ' A coordinator is created on first use when none exists.
        If IsNothing(coordinator) Then coordinator = ProjectHierarchyTreeCoordinatorFactory.Factory.CreateNew(PCProjectTreeFactory.Factory.CreateNew)
        Dim DataErrorText As String = ""
        If line.LineNo = 0 Then
            Dim child As PCProject
            Dim projectlevels As PCProjectLevels
            projectlevels = PCProjectLevelsFactory.Factory.CreateNew
            Dim LVL1 As PCProjectLevel
            ' The root is built on the first entry of a new PCProjectLevels collection.
            LVL1 = projectlevels.First
            child = PCProjectFactory.Factory.CreateNew(LVL1)
            If createNewProjectCode <> "" Then child.Code = createNewProjectCode
            coordinator.PCProjectTree.AddNode(child, String.Empty, 0)


            ' Root fields are filled as a new line, so its budgets and customer are queued rather
            ' than set.
            lineSaveToProjectLine(coordinator.PCProjectTree.RootProjectItem, DataErrorText, line, True)
            createTreeAddLine = coordinator.PCProjectTree.RootProjectItemUniqueIdentity
            createTreeParentID(0) = createTreeAddLine
            updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, child.InstanceID, 0, createTreeAddLine, line.ExcelRow, DataErrorText, True)
        Else

            If line.PjProjItem <> "" Then
                createTreeAddLine = createTreeAddLine_ProjectItem(line, DataErrorText, revenueProjectItemCount)
            Else
                createTreeAddLine = createTreeAddLine_Group(line, DataErrorText)
            End If

            If DataErrorText <> "" Then
                ErrorCountInTree += 1
                ' The identity is fixed text plus the running count, so the third failure gets
                ' suffix 3 and each failed row has its own key, with InstanceID 0.
                updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, 0, 0, "BOLLOCKS" & ErrorCountInTree, line.ExcelRow, DataErrorText, True)

            End If

        End If
    End Function

    ''' <summary>
    ''' Creates a group at the row's depth d (1 or more) under createTreeParentID(d-1) at the next
    ''' position for depth d, records it as the parent for depth d, and resets depth d+1's counter
    ''' so its children start at 0. Example: root at 0; the first group at depth 1 gets position 0;
    ''' two items at depth 2 under it get 0 and 1; a second group at depth 1 gets 1 and its first
    ''' item 0 again. The arrays end at index 11, so d must stay at most 10.
    ''' </summary>
    Public Function createTreeAddLine_Group(ByVal line As SageLine200ProjectTreeLine, ByRef DataErrorText As String) As String
        Dim projectgroup As Sage.Accounting.ProjectCosting.PCCostGroup
        Dim nNodeID As String = ""

        ' Depth 0 is the root, which only row 0 creates.
        If line.GetDepthNo() < 1 Then
            DataErrorText = "Cannot create a " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group) & " at root"
            createTreeAddLine_Group = ""
            Exit Function
        End If


        projectgroup = PCCostGroupFactory.Factory.FetchWithCode(line.JobOrGroupCode)
        If Not IsNothing(projectgroup) Then
            Dim PCProjectCostGroup As PCProjectCostGroup
            PCProjectCostGroup = PCProjectCostGroupFactory.Factory.CreateNew(projectgroup)
            Dim seq As Long = getNextSequenceNo(line.GetDepthNo)
            createTreeSequence(line.GetDepthNo + 1) = 0
            nNodeID = coordinator.PCProjectTree.AddNode(PCProjectCostGroup, createTreeParentID(line.GetDepthNo - 1), seq)
            createTreeParentID(line.GetDepthNo) = nNodeID

            Dim projectLine2 As PCProjectItemInfoView
            ' The new group is read back from its parent's children at the index it was added at.
            projectLine2 = coordinator.PCProjectTree.GetImmediateChildren(createTreeParentID(line.GetDepthNo - 1))(seq)


            lineSaveToProjectLine(projectLine2, DataErrorText, line, True)

            updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, PCProjectCostGroup.InstanceID, 0, nNodeID, line.ExcelRow, DataErrorText, False)


            createTreeAddLine_Group = nNodeID
        Else
            ' An unknown group code leaves the tree unchanged and no identity is returned.
            DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group) & " '" & line.JobOrGroupCode & "' is invalid, sub projects have to be added manually in Sage 200"
        End If


    End Function

    ''' <summary>
    ''' Creates a project item at depth d (1 or more) under createTreeParentID(d-1) at the next
    ''' position for depth d; unlike a group it is not recorded as a parent, though depth d+1's
    ''' counter is still reset to 0. revenueProjectItemCount grows by one for each item whose cost
    ''' item shows revenue budgets.
    ''' </summary>
    Public Function createTreeAddLine_ProjectItem(ByVal line As SageLine200ProjectTreeLine, ByRef DataErrorText As String, ByRef revenueProjectItemCount As Long) As String
        Dim projectitem As Sage.Accounting.ProjectCosting.PCCostItem
        Dim pitem As PCProjectCostItem
        Dim nNodeID As String = ""

        Dim midCodeSearchString As String = line.getLevelName()
        createTreeAddLine_ProjectItem = ""
        If line.GetDepthNo() < 1 Then
            DataErrorText = "Cannot create a " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem) & " at root"
            Exit Function
        End If

        ' An unknown item code skips the tree and sets an invalid-item message.
        projectitem = PCCostItemFactory.Factory.FetchWithCode(line.PjProjItem)
        If Not IsNothing(projectitem) Then
            pitem = PCProjectCostItemFactory.Factory.CreateNew(projectitem)
            Dim seq As Long = getNextSequenceNo(line.GetDepthNo)
            nNodeID = coordinator.PCProjectTree.AddNode(pitem, createTreeParentID(line.GetDepthNo - 1), seq)
            createTreeSequence(line.GetDepthNo + 1) = 0

            Dim projectLine2 As PCProjectItemInfoView
            projectLine2 = coordinator.PCProjectTree.GetImmediateChildren(createTreeParentID(line.GetDepthNo - 1))(seq)


            lineSaveToProjectLine(projectLine2, DataErrorText, line, True)

            ' The count is taken from the cost item record, not from the new tree node.
            If projectitem.ShowRevenueBudgets Then revenueProjectItemCount += 1

            updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, pitem.InstanceID, 0, nNodeID, line.ExcelRow, DataErrorText, False)


            createTreeAddLine_ProjectItem = nNodeID
        Else

            DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem) & " '" & line.PjProjItem & "' is invalid"
        End If
    End Function

End Class
