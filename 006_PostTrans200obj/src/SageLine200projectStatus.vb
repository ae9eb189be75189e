''' <summary>
''' Tells whether a project item is closed for a costing type by walking up its chain of parent
''' items until one has a closed status. The first query for a project caches that project's items,
''' keyed by item ID, into statusList. Closed-ness comes from isStatusClosed on the shared instance
''' reached through Globals, not from Me. That base class loads every project status once, flagged
''' by listRead, and records each one's cost and revenue permissions by status ID. In the derived
''' class, statusList hides the base field of the same name, so each class works with its own
''' dictionary.
''' </summary>
Public Class SageLine200projectStatus
    Inherits SageLine200projectStatus_StatusCache
    ''' <summary>
    ''' Keyed by project code; only the presence of a key matters, since the stored value is always
    ''' False.
    ''' </summary>
    Public jobListReadIN As New Dictionary(Of String, Boolean)
    Public statusList As New Dictionary(Of String, ItemStatusRec)
    Public Class ItemStatusRec
        Public PCProjectItemID As Long = 0
        Public PCProjectItemParentID As Long = 0
        Public StatusID As Long = 0
        Public title As String = ""
    End Class
    ''' <summary>
    ''' Empties only the item caches; the status records and listRead in the base class stay loaded.
    ''' </summary>
    Public Sub ClearCache()
        jobListReadIN.Clear()
        statusList.Clear()
    End Sub
    ''' <summary>
    ''' Returns a boxed Boolean. For example, if item 12 has an open status and its parent 5 has a
    ''' closed status "Complete", the second call sets groupName to item 5's title and StatusTxt to
    ''' "Complete", then returns True.
    ''' </summary>
    Public Function getStatusFromParents_fromCache(costingType As SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes,
                ByVal currentProjectItemID As Long,
                ByVal project As Sage.Accounting.ProjectCosting.PCProject,
                ByRef StatusTxt As String,
                ByRef groupName As String) As Object
        ' First we will collect ALL the project items into a list (if need be)
        If Not jobListReadIN.ContainsKey(project.Code) Then
            ' Loads all items of the project that have type ID 1, once per project code.
            Dim projectCostItemList As New Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews(project, CType(3, Sage.Accounting.ProjectCosting.CostRevenueTypeEnum))
            For Each projectCostItem As Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemView In projectCostItemList
                If projectCostItem.PCProjectItemTypeID = CType(1L, Sage.Common.Data.DbKey) Then
                    Dim ItemStatusRec As New ItemStatusRec
                    With ItemStatusRec
                        .PCProjectItemID = projectCostItem.PCProjectItemID
                        .PCProjectItemParentID = projectCostItem.PCProjectItemParentID
                        .StatusID = CType(projectCostItem.ProjectItem, Sage.Accounting.ProjectCosting.PCProjectItem).PCProjectStatusID
                        .title = projectCostItem.Title
                    End With
                    ' Items from every loaded project share this dictionary, so item IDs must be
                    ' unique across them; Add throws on a repeated key.
                    statusList.Add(CStr(CLng(projectCostItem.PCProjectItemID)), ItemStatusRec)
                End If
            Next
            jobListReadIN.Add(project.Code, False)
            projectCostItemList = Nothing
        End If

        ' The walk ends with False when an ID is not cached, such as a parent ID that has no item
        ' record.
        If statusList.ContainsKey(CStr(currentProjectItemID)) Then
            ' item in list
            Dim ItemStatusRec As ItemStatusRec = statusList.Item(CStr(currentProjectItemID))
            ' does it have a status and is it closed
            If (Globals.acc.curDB.jobCosting.projectStatus.isStatusClosed(costingType, ItemStatusRec.StatusID, StatusTxt)) Then
                groupName = ItemStatusRec.title
                Return True
            Else
                ' Each level calls isStatusClosed again, which overwrites StatusTxt, so on False
                ' it holds the description of the last status checked.
                Return getStatusFromParents_fromCache(costingType, ItemStatusRec.PCProjectItemParentID, project, StatusTxt, groupName)
            End If
        Else
            Return False
        End If
    End Function

End Class

Public Class SageLine200projectStatus_StatusCache
    Inherits SageLine50_CommonSearch1
    Public statusList As New Dictionary(Of Long, statusRec)
    Public Class statusRec
        Public allowCost As Boolean = False
        Public allowRev As Boolean = False
        Public desc As String = ""
    End Class

    ''' <summary>
    ''' Cost checks allowCost and revenue checks allowRev; any other type counts as closed only when
    ''' neither is allowed. With allowCost True and allowRev False, cost gives False, revenue gives
    ''' True and any other type gives False.
    ''' </summary>
    Public Function isStatusClosed(costingType As SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes, Status As Long, ByRef StatusTxt As String) As Boolean
        LoadRecsIfNeedBe()
        StatusTxt = ""
        If (statusList.ContainsKey(Status)) Then
            Dim status_cache As statusRec = statusList.Item(Status)
            StatusTxt = status_cache.desc
            If costingType = SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost Then
                Return Not status_cache.allowCost
            Else
                If costingType = SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.revenue Then
                    Return Not status_cache.allowRev
                Else
                    Return Not (status_cache.allowRev Or status_cache.allowCost)
                End If
            End If
        Else
            ' An unknown status ID, for example 0 on an item with no status, counts as open, and
            ' StatusTxt is left empty.
            Return False
        End If
    End Function
    Public Overrides Sub LoadRecsIfNeedBe()
        If listRead Then Return
        statusList.Clear()
        CodeName = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " Status"

        If Globals.DebugTimings Then Globals.LogStart()

        Dim cnt As Long = 0
        Dim statuses As Sage.Accounting.ProjectCosting.PCProjectStatuses = Sage.Accounting.ProjectCosting.PCProjectStatusesFactory.Factory.CreateNew()
        For Each Status As Sage.Accounting.ProjectCosting.PCProjectStatus In statuses
            Dim desc As String = Status.Description
            ' Statuses with an empty description are skipped, but they are still counted in cnt
            ' for the timing log.
            If desc <> "" Then
                ' recList keeps one entry per description, while statusList and idIndex are keyed
                ' by status ID.
                If Not recList.ContainsKey(desc) Then recList.Add(desc, desc)
                idIndex.add(CLng(Status.PCProjectStatusID), desc)
                Dim newStatusRec As New statusRec
                With newStatusRec
                    .allowCost = Status.AllowCosts
                    .allowRev = Status.AllowRevenue
                    .desc = Status.Description
                End With
                statusList.Add(CLng(Status.PCProjectStatusID), newStatusRec)
            End If
            cnt = cnt + 1
        Next
        If Globals.DebugTimings Then Globals.LogEnd(CodeName & ":" & cnt, False)

        listRead = True
    End Sub
    Public Function getObjByCode(StatusDesc As String) As Sage.Accounting.ProjectCosting.PCProjectStatus
        Dim Status As Sage.Accounting.ProjectCosting.PCProjectStatuses = Sage.Accounting.ProjectCosting.PCProjectStatusesFactory.Factory.CreateNew()

        ' Builds a filter on the Description field with operator value 0; the result is the first
        ' status that Find returns.
        Dim ProjectCodeFilter As New Sage.ObjectStore.Filter
        ProjectCodeFilter.Name = "Description"
        ProjectCodeFilter.FilterOperator = CType(0, Sage.Common.Data.FilterOperator)
        ProjectCodeFilter.Value = StatusDesc
        Status.Query.Filters.Add(ProjectCodeFilter)
        Status.Find()
        Return Status.First
    End Function
End Class
