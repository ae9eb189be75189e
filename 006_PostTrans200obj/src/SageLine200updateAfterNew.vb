' Queues budget, customer-contract and change records for a Sage 200 project tree, keyed by each
' project item's UniqueIdentity, and applies them once the items exist. Callers fill the three
' dictionaries through the add methods. Then Process walks the root and all of its descendants.
' For each item, processTreeItem looks up that item's queued records, writes budget values through
' the tree coordinator, creates billing contracts and fills in write-back IDs. When testProcess is
' set, Process also builds a text summary of the queued changes, one line per sheet row, and clear
' empties the queues between runs.
Imports Sage.Accounting
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions.Common
Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Accounting.Exceptions.Financials
Imports Sage.Accounting.Exceptions.TSE
Imports Sage.Accounting.ProjectCosting.Billing
Imports Sage.Common.Utilities
Imports Sage.Common.DataAccess
Imports Sage.Common.Syntax

Public Class SageLine200updateAfterNew
    ''' <summary>
    ''' Customer and quote data per tree item; only entries whose NeedtoAddToProjectAfter is True
    ''' lead processTreeItem to create and persist a billing contract.
    ''' </summary>
    Public custList As New Dictionary(Of String, lineCust)
    Private UpdateCustomerLater = False
    ''' <summary>
    ''' Class-level quote quantity and unit, applied to every item with type ID 2 during a walk
    ''' rather than to one line; the matching Set flags record whether a value was supplied at all.
    ''' </summary>
    Public PjQQty As Double = 0
    Public PjQUnit As Double = 0
    Public PjQQtySet As Boolean = False
    Public PjQUnitSet As Boolean = False

    ''' <summary>
    ''' Stores the unit value and marks it supplied, so processTreeItem writes it as the revenue
    ''' budget value of type-2 items.
    ''' </summary>
    Sub SetPjQUnit(value As Double)
        PjQUnit = value
        PjQUnitSet = True
    End Sub
    ''' <summary>
    ''' Stores the quantity and marks it supplied, so processTreeItem writes it as the revenue
    ''' budget quantity of type-2 items.
    ''' </summary>
    Sub SetPjQQty(value As Double)
        PjQQty = value
        PjQQtySet = True
    End Sub

    ''' <summary>
    ''' Budget fields per tree item, merged across the addBudgetUpdate calls so that each item has
    ''' at most one lineBudget.
    ''' </summary>
    Public budgetList As New Dictionary(Of String, lineBudget)
    Private UpdateBudgetsLater = False

    ''' <summary>
    ''' One change record per tree item; Process reads it for the test summary, and processTreeItem
    ''' stamps it with the ID to write back.
    ''' </summary>
    Public changesList As New Dictionary(Of String, lineChanges)

    Private sundryFuncs As New SageLine200ProjectTreeSundry
    ''' <summary>
    ''' Raised by addChange whenever error text is supplied, and reset only by clear.
    ''' </summary>
    Public hasError As Boolean = False

    ''' <summary>
    ''' Returns True if any tree item, budget or contract was written. The changes text is appended
    ''' to rather than reset, so the caller decides whether it starts empty.
    ''' </summary>
    Public Function Process(ByVal coordinator As ProjectHierarchyTreeCoordinator, ByRef DataErrorText As String, ByRef changes As String, ByVal testProcess As Boolean) As Boolean
        '  need to generate a stack an create on iteration for each task /activity not already created...
        Dim AnythingHasChanged = False
        Dim pjitem As PCProjectItemInfoView
        Dim PcUniqueIdentyToDo As String
        ' With no root item nothing is walked, so the result is False, although the test summary
        ' is still built from changesList.
        If Not IsNothing(coordinator.PCProjectTree.RootProjectItem) Then
            pjitem = coordinator.PCProjectTree.RootProjectItem
            PcUniqueIdentyToDo = pjitem.UniqueIdentity
            ' The root is handled before its descendants, which follow in the order GetAllChildren
            ' returns them.
            processTreeItem(coordinator, pjitem, DataErrorText, AnythingHasChanged)

            Dim lc = coordinator.PCProjectTree.GetAllChildren(coordinator.PCProjectTree.RootProjectItemUniqueIdentity)
            For Each childItem As PCProjectItemInfoView In lc
                processTreeItem(coordinator, childItem, DataErrorText, AnythingHasChanged)
            Next
        End If

        ' The summary is built after the walk so that insert lines carry the IDtoWriteBackToSheet
        ' values filled in by processTreeItem.
        If testProcess Then
            For Each changeRow In changesList
                With changeRow.Value
                    Select Case .changeType
                        Case changeType.delete
                            ' The "00" format pads the row to two digits, for example 7 becomes
                            ' "07", while 123 stays "123".
                            changes = changes & Format$(.excelRow, "00") & " Delete " & .DataErrorText & vbNewLine
                        Case changeType.insert
                            changes = changes & Format$(.excelRow, "00") & " Insert " & .DataErrorText & " WriteBack:" & .IDtoWriteBackToSheet & vbNewLine
                        Case changeType.update
                            changes = changes & Format$(.excelRow, "00") & " Update " & .DataErrorText & vbNewLine
                    End Select
                End With
            Next
        End If
        Return AnythingHasChanged
    End Function


    ''' <summary>
    ''' Applies every queued record for one tree item. Each budget write goes through the
    ''' coordinator's tree setters and sets AnythingHasChanged only when it actually writes
    ''' something.
    ''' </summary>
    Sub processTreeItem(ByVal coordinator As ProjectHierarchyTreeCoordinator, ByVal projectLine As PCProjectItemInfoView, ByRef DataErrorText As String, ByRef AnythingHasChanged As Boolean)

        ' The ID comes from the item's type, parent ID and item ID, which exist only once the item
        ' is in the tree, so this must run after the items have been created.
        If changesList.ContainsKey(projectLine.UniqueIdentity) Then
            With changesList(projectLine.UniqueIdentity)
                .IDtoWriteBackToSheet = sundryFuncs.getProjectID(projectLine.PCProjectItemType, projectLine.PCProjectItemParentID, projectLine.PCProjectItemID)
            End With
        End If
        '     ---   Customer data  ---
        If custList.ContainsKey(projectLine.UniqueIdentity) Then
            With custList(projectLine.UniqueIdentity)

                ' Builds a new billing contract from the fields that were supplied, links it to
                ' this project item and the customer found by code, and persists it.
                If .NeedtoAddToProjectAfter Then
                    Dim myBillingContract As BillingContract = BillingContractFactory.Factory.CreateNew
                    If .PjQQtySet Then myBillingContract.Quantity = .PjQQty
                    If .PjQUnitSet Then
                        myBillingContract.UnitPrice = .PjQUnit
                        ' With no quantity and a nonzero unit, for example unit 25, the stored
                        ' quantity becomes 1, so the quoted price below comes to 1 × 25 = 25. The
                        ' contract's Quantity has already been assigned by this point and is not
                        ' changed.
                        If .PjQQty = 0 And Not (myBillingContract.UnitPrice = 0) Then
                            .PjQQty = 1
                        End If
                    End If
                    ' The unit of measure is looked up by code, and the "<Not Applicable>" code is
                    ' used when none was supplied.
                    If .PjQUOMSet Then
                        myBillingContract.UnitOfMeasure = acc.curDB.jobCosting.projectUOM.getObjByCode(.PjQUOM)
                    Else
                        myBillingContract.UnitOfMeasure = acc.curDB.jobCosting.projectUOM.getObjByCode("<Not Applicable>")
                    End If

                    ' An explicit price takes precedence; otherwise the price is quantity times
                    ' unit, for example 3 × 40 = 120.
                    If .PjQPriceSet Then
                        myBillingContract.PriceQuoted = .PjQPrice
                    Else
                        myBillingContract.PriceQuoted = .PjQQty * .PjQUnit
                    End If
                    If .PjQSalesOrdNoSet Then
                        myBillingContract.SalesOrderNumber = .PjQSalesOrdNo
                    End If
                    myBillingContract.Project = projectLine.PCProjectItem
                    myBillingContract.Customer = acc.curDB.customer.getObjByCode(.PjCust)
                    ' The cast to PersistentBusinessObject gives access to Update, which saves the
                    ' new contract.
                    CType(myBillingContract, PersistentBusinessObject).Update()
                    AnythingHasChanged = True
                End If
            End With
        End If

        '     ---   Budget data  ---
        If budgetList.ContainsKey(projectLine.UniqueIdentity) Then
            With budgetList(projectLine.UniqueIdentity)
                ' Cost fields are written only when the item shows cost budgets, and each setter
                ' runs only when the value differs from the item's current one.
                If CType(projectLine.PCProjectItem, PCItem).ShowCostBudgets Then

                    If .PjCostOvrSet Then
                        If projectLine.PCProjectItem.OverrideSubItemCostBudgets <> .PjCostOvr Then
                            coordinator.PCProjectTree.SetCostBudgetOverride(projectLine, .PjCostOvr)
                            AnythingHasChanged = True
                        End If
                    End If
                    If .PjCostQtySet Then
                        ' A cost value with a zero quantity is stored as quantity 1, for example
                        ' value 500 and quantity 0 become quantity 1, value 500.
                        If .PjCostVal <> 0 And .PjCostQty = 0 Then
                            .PjCostQty = 1
                        End If
                        If CType(projectLine.PCProjectItem, PCItem).BudgetCostQuantity <> .PjCostQty Then
                            coordinator.PCProjectTree.SetBudgetCostQuantity(projectLine, .PjCostQty)

                            AnythingHasChanged = True
                        End If
                    Else
                        ' When no quantity was supplied but there is a nonzero value and the
                        ' item's quantity is 0, quantity 1 is written to the item.
                        If .PjCostVal <> 0 And CType(projectLine.PCProjectItem, PCItem).BudgetCostQuantity = 0 Then
                            coordinator.PCProjectTree.SetBudgetCostQuantity(projectLine, 1)
                        End If
                    End If
                    ' The value is written only when it was supplied and differs, so repeated runs
                    ' with the same data report no change.
                    If .PjCostValSet Then
                        If CType(projectLine.PCProjectItem, PCItem).BudgetCostValue <> .PjCostVal Then
                            coordinator.PCProjectTree.SetBudgetCostValue(projectLine, .PjCostVal)
                            AnythingHasChanged = True
                        End If
                    End If
                End If

                ' Revenue fields follow the same pattern as the cost fields, but only when the
                ' item shows revenue budgets.
                If CType(projectLine.PCProjectItem, PCItem).ShowRevenueBudgets Then
                    If projectLine.PCProjectItem.OverrideSubItemRevenueBudgets <> .PjRevOvr Then
                        coordinator.PCProjectTree.SetRevenueBudgetOverride(projectLine, .PjRevOvr)
                        AnythingHasChanged = True
                    End If
                    If .PjRevQtySet Then
                        ' As with cost, a nonzero revenue value with a zero quantity is stored as
                        ' quantity 1 before the comparison.
                        If .PjRevVal <> 0 And .PjRevQty = 0 Then
                            .PjRevQty = 1
                        End If
                        If CType(projectLine.PCProjectItem, PCItem).BudgetRevenueQuantity <> .PjRevQty Then
                            coordinator.PCProjectTree.SetBudgetRevenueQuantity(projectLine, .PjRevQty)

                            AnythingHasChanged = True
                        Else
                            If .PjRevVal <> 0 And CType(projectLine.PCProjectItem, PCItem).BudgetRevenueQuantity = 0 Then
                                coordinator.PCProjectTree.SetBudgetRevenueQuantity(projectLine, 1)
                            End If
                        End If
                    End If
                    ' The revenue value is written only when it was supplied and differs from the
                    ' item's current value.
                    If .PjRevValSet Then
                        If CType(projectLine.PCProjectItem, PCItem).BudgetRevenueValue <> .PjRevVal Then
                            coordinator.PCProjectTree.SetBudgetRevenueValue(projectLine, .PjRevVal)

                            AnythingHasChanged = True
                        End If
                    End If
                End If
                If projectLine.PCProjectItem.AnalyseBudgetsByTradingPeriod <> .PjUsePeriod Then
                    coordinator.PCProjectTree.SetRevenueBudgetOverride(projectLine, .PjUsePeriod)
                    AnythingHasChanged = True
                End If

            End With
        End If

        'MY JOB QUOTE DATA  ----
        If projectLine.PCProjectItem.PCProjectItemTypeID = CType(2, PCProjectItemTypeEnum) Then
            If CType(projectLine.PCProjectItem, PCItem).ShowRevenueBudgets Then
                If PjQUnitSet Then
                    coordinator.PCProjectTree.SetBudgetRevenueValue(projectLine, PjQUnit)
                    AnythingHasChanged = True
                End If
                If PjQQtySet Then
                    coordinator.PCProjectTree.SetBudgetRevenueQuantity(projectLine, PjQQty)
                    AnythingHasChanged = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets all queues and flags for the next run. PjQQty and PjQUnit keep their values, but with
    ''' their Set flags cleared they are no longer applied.
    ''' </summary>
    Public Sub clear()
        budgetList.Clear()
        UpdateBudgetsLater = False
        custList.Clear()
        UpdateCustomerLater = False
        changesList.Clear()
        hasError = False
        PjQQtySet = False
        PjQUnitSet = False
    End Sub

    ''' <summary>
    ''' Exposes hasError, which any addChange call with non-empty error text sets.
    ''' </summary>
    Public Function projectHasError() As Boolean
        Return hasError
    End Function

    ''' <summary>
    ''' Each addBudgetUpdate method gets or creates one lineBudget for the identity, sets one field
    ''' and its flag, and overwrites excelRow and NewLine with the latest call. As a result, calls
    ''' for different columns of one item merge into a single record.
    ''' </summary>
    Public Sub addBudgetUpdate_PjCostQty(UniqueIdentity As String, excelRow As Long, NewLine As Boolean, newValue As Double)
        UpdateBudgetsLater = True
        Dim budget As lineBudget
        Dim isNew As Boolean = False
        If budgetList.ContainsKey(UniqueIdentity) Then
            budget = budgetList(UniqueIdentity)
        Else
            budget = New lineBudget
            isNew = True
        End If
        With budget
            .PjCostQty = newValue
            .PjCostQtySet = True
            .UniqueIdentity = UniqueIdentity
            .excelRow = excelRow
            .NewLine = NewLine
        End With
        ' Only a newly created record is added; an existing one was updated in place through its
        ' reference, and adding its key again would throw from Dictionary.Add.
        If isNew Then budgetList.Add(UniqueIdentity, budget)
    End Sub

    ''' <summary>
    ''' Cost value for the item; processTreeItem also uses it to decide whether a zero cost quantity
    ''' becomes 1.
    ''' </summary>
    Public Sub addBudgetUpdate_PjCostVal(UniqueIdentity As String, excelRow As Long, NewLine As Boolean, newValue As Double)
        UpdateBudgetsLater = True
        Dim budget As lineBudget
        Dim isNew As Boolean = False
        If budgetList.ContainsKey(UniqueIdentity) Then
            budget = budgetList(UniqueIdentity)
        Else
            budget = New lineBudget
            isNew = True
        End If
        With budget
            .PjCostVal = newValue
            .PjCostValSet = True
            .UniqueIdentity = UniqueIdentity
            .excelRow = excelRow
            .NewLine = NewLine
        End With
        If isNew Then budgetList.Add(UniqueIdentity, budget)
    End Sub

    ''' <summary>
    ''' Revenue quantity for the item; a zero quantity is turned into 1 when the revenue value is
    ''' nonzero.
    ''' </summary>
    Public Sub addBudgetUpdate_PjRevQty(UniqueIdentity As String, excelRow As Long, NewLine As Boolean, newValue As Double)
        UpdateBudgetsLater = True
        Dim budget As lineBudget
        Dim isNew As Boolean = False
        If budgetList.ContainsKey(UniqueIdentity) Then
            budget = budgetList(UniqueIdentity)
        Else
            budget = New lineBudget
            isNew = True
        End If
        With budget
            .PjRevQty = newValue
            .PjRevQtySet = True
            .UniqueIdentity = UniqueIdentity
            .excelRow = excelRow
            .NewLine = NewLine
        End With
        If isNew Then budgetList.Add(UniqueIdentity, budget)
    End Sub

    ''' <summary>
    ''' Revenue value for the item, written only when it differs from the item's current revenue
    ''' value.
    ''' </summary>
    Public Sub addBudgetUpdate_PjRevVal(UniqueIdentity As String, excelRow As Long, NewLine As Boolean, newValue As Double)
        UpdateBudgetsLater = True
        Dim budget As lineBudget
        Dim isNew As Boolean = False
        If budgetList.ContainsKey(UniqueIdentity) Then
            budget = budgetList(UniqueIdentity)
        Else
            budget = New lineBudget
            isNew = True
        End If
        With budget
            .PjRevVal = newValue
            .PjRevValSet = True
            .UniqueIdentity = UniqueIdentity
            .excelRow = excelRow
            .NewLine = NewLine
        End With
        If isNew Then budgetList.Add(UniqueIdentity, budget)
    End Sub

    ''' <summary>
    ''' Cost-budget override flag, written through SetCostBudgetOverride when it differs from the
    ''' item's OverrideSubItemCostBudgets.
    ''' </summary>
    Public Sub addBudgetUpdate_PjCostOvr(UniqueIdentity As String, excelRow As Long, NewLine As Boolean, newValue As Boolean)
        UpdateBudgetsLater = True
        Dim budget As lineBudget
        Dim isNew As Boolean = False
        If budgetList.ContainsKey(UniqueIdentity) Then
            budget = budgetList(UniqueIdentity)
        Else
            budget = New lineBudget
            isNew = True
        End If
        With budget
            .PjCostOvr = newValue
            .PjCostOvrSet = True
            .UniqueIdentity = UniqueIdentity
            .excelRow = excelRow
            .NewLine = NewLine
        End With
        If isNew Then budgetList.Add(UniqueIdentity, budget)
    End Sub

    ''' <summary>
    ''' Revenue-budget override flag for the item, compared against its
    ''' OverrideSubItemRevenueBudgets.
    ''' </summary>
    Public Sub addBudgetUpdate_PjRevOvr(UniqueIdentity As String, excelRow As Long, NewLine As Boolean, newValue As Boolean)
        UpdateBudgetsLater = True
        Dim budget As lineBudget
        Dim isNew As Boolean = False
        If budgetList.ContainsKey(UniqueIdentity) Then
            budget = budgetList(UniqueIdentity)
        Else
            budget = New lineBudget
            isNew = True
        End If
        With budget
            .PjRevOvr = newValue
            .PjRevOvrSet = True
            .UniqueIdentity = UniqueIdentity
            .excelRow = excelRow
            .NewLine = NewLine
        End With
        If isNew Then budgetList.Add(UniqueIdentity, budget)
    End Sub

    ''' <summary>
    ''' Use-period flag for the item, compared against its AnalyseBudgetsByTradingPeriod.
    ''' </summary>
    Public Sub addBudgetUpdate_PjUsePeriod(UniqueIdentity As String, excelRow As Long, NewLine As Boolean, newValue As Boolean)
        UpdateBudgetsLater = True
        Dim budget As lineBudget
        Dim isNew As Boolean = False
        If budgetList.ContainsKey(UniqueIdentity) Then
            budget = budgetList(UniqueIdentity)
        Else
            budget = New lineBudget
            isNew = True
        End If
        With budget
            .PjUsePeriod = newValue
            .PjUsePeriodSet = True
            .UniqueIdentity = UniqueIdentity
            .excelRow = excelRow
            .NewLine = NewLine
        End With
        If isNew Then budgetList.Add(UniqueIdentity, budget)
    End Sub

    ''' <summary>
    ''' Copies each quote field from the line only when the line's fieldSetFlg for that field index
    ''' is set, so fields that were not supplied keep their defaults and their Set flags stay False.
    ''' PjCust is copied unconditionally.
    ''' </summary>
    Public Sub addCustomerUpdate(UniqueIdentity As String, excelRow As Long, ByRef line As SageLine200ProjectTreeLine, AddingNewLine As Boolean, NeedtoAddToProjectAfter As Boolean)
        UpdateCustomerLater = True
        Dim cust As lineCust
        If custList.ContainsKey(UniqueIdentity) Then
            cust = custList(UniqueIdentity)
        Else
            cust = New lineCust
        End If
        With cust
            .UniqueIdentity = UniqueIdentity
            If line.fieldSetFlg(62) Then
                .PjQQty = line.PjQQty
                .PjQQtySet = True
            End If
            If line.fieldSetFlg(63) Then
                .PjQUnit = line.PjQUnit
                .PjQUnitSet = True
            End If
            If line.fieldSetFlg(64) Then
                .PjQUOM = line.PjQUOM
                .PjQUOMSet = True
            End If
            If line.fieldSetFlg(65) Then
                .PjQPrice = line.PjQPrice
                .PjQPriceSet = True
            End If
            If line.fieldSetFlg(66) Then
                .PjQSalesOrdNo = line.PjQSalesOrdNo
                .PjQSalesOrdNoSet = True
            End If
            If line.fieldSetFlg(67) Then
                .PjDefTemplate = line.PjDefTemplate
                .PjDefTemplateSet = True
            End If
            .PjCust = line.PjCust
            .excelRow = excelRow
            .AddingNewLine = AddingNewLine
            .NeedtoAddToProjectAfter = NeedtoAddToProjectAfter
        End With
        custList.Add(UniqueIdentity, cust)
    End Sub

    ''' <summary>
    ''' Records the latest change type, row and error text for an item. Any non-empty DataErrorText
    ''' sets hasError, which stays set until clear.
    ''' </summary>
    Public Sub addChange(ct As changeType, LineInstanceID As Long, PCProjectItemID As Long, UniqueIdentity As String, row As Long, ByRef DataErrorText As String, recalcCRC As Boolean)
        Dim change As lineChanges
        If changesList.ContainsKey(UniqueIdentity) Then
            change = changesList(UniqueIdentity)
        Else
            change = New lineChanges
        End If
        With change
            .PCProjectItemID = PCProjectItemID
            .excelRow = row
            .changeType = ct
            .LineInstanceID = LineInstanceID
            .DataErrorText = DataErrorText
            .UniqueIdentity = UniqueIdentity
            .recalcCRC = recalcCRC
        End With
        changesList.Add(UniqueIdentity, change)
        If DataErrorText <> "" Then hasError = True
    End Sub

    ''' <summary>
    ''' Customer and quote values for one item, each paired with a Set flag so that a value left out
    ''' can be told apart from a supplied zero or empty string.
    ''' </summary>
    Public Class lineCust
        Public UniqueIdentity As String = ""
        Public excelRow As Long = 0
        Public PjCust As String = ""
        Public PjQQty As Double = 0
        Public PjQUnit As Double = 0
        Public PjQPrice As Double = 0
        Public PjQUOM As String = ""
        Public PjQSalesOrdNo As String = ""
        Public PjDefTemplate As String = ""
        Public PjCustSet As Boolean = False
        Public PjQQtySet As Boolean = False
        Public PjQUnitSet As Boolean = False
        Public PjQPriceSet As Boolean = False
        Public PjQUOMSet As Boolean = False
        Public PjQSalesOrdNoSet As Boolean = False
        Public PjDefTemplateSet As Boolean = False
        Public AddingNewLine As Boolean
        Public NeedtoAddToProjectAfter As Boolean
    End Class

    ''' <summary>
    ''' Budget values for one item; each Set flag tells processTreeItem whether the matching value
    ''' was supplied.
    ''' </summary>
    Public Class lineBudget
        Public UniqueIdentity As String = ""
        Public excelRow As Long = 0
        Public PjCostQty As Double = 0
        Public PjCostVal As Double = 0
        Public PjRevQty As Double = 0
        Public PjRevVal As Double = 0
        Public PjCostOvr As Boolean = False
        Public PjRevOvr As Boolean = False
        Public PjUsePeriod As Boolean = False
        Public NewLine As Boolean = False
        Public PjCostQtySet As Boolean = False
        Public PjCostValSet As Boolean = False
        Public PjRevQtySet As Boolean = False
        Public PjRevValSet As Boolean = False
        Public PjCostOvrSet As Boolean = False
        Public PjRevOvrSet As Boolean = False
        Public PjUsePeriodSet As Boolean = False
    End Class

    ''' <summary>
    ''' Change record for one sheet row. IDtoWriteBackToSheet stays empty until processTreeItem
    ''' reaches the matching tree item.
    ''' </summary>
    Public Class lineChanges
        Public excelRow As Long = 0
        Public UniqueIdentity As String = ""
        Public changeType As SageLine200updateAfterNew.changeType
        Public PCProjectItemID As Long = 0
        Public LineInstanceID As Long = 0
        Public IDtoWriteBackToSheet As String = ""
        Public recalcCRC As Boolean = False
        Public DataErrorText As String = ""
    End Class

    ''' <summary>
    ''' Selects the label Process writes for each row in the test summary: Delete, Update or Insert.
    ''' </summary>
    Public Enum changeType As Integer
        delete = 0
        update = 1
        insert = 2
    End Enum

End Class
