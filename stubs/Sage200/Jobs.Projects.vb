' Stand-in for the Sage 200 SDK: project costing (project trees built, loaded and saved through the hierarchy coordinator; project views read from the stored items).
Option Strict Off
Imports Sage.ObjectStore

Namespace Sage.Accounting.ProjectCosting

    Partial Public Class PCProjectItem
        ''' <summary>A node of a project tree holds its own analysis field selections.</summary>
        Public Sub New()
            AnalysisFieldSelections = New PCAnalysisFieldSelections With {.IsChildList = True}
        End Sub
    End Class

    Partial Public Class PCProject
        ''' <summary>A project is the root of its tree; its billing contracts are the contracts that point at it.</summary>
        Public Sub New()
            PCProjectItemTypeID = PCProjectItemTypeEnum.Project
            BillingContracts = New OwnedRecords(Of Billing.BillingContract)(Me, "Project")
        End Sub
    End Class

    Partial Public Class PCCostItem
        ''' <summary>A new cost item shows cost and revenue budgets.</summary>
        Public Sub New()
            ShowCostBudgets = True
            ShowRevenueBudgets = True
        End Sub
    End Class

    Partial Public Class PCProjectTemplate
        Public Sub New()
            PCProjectItemTypeID = PCProjectItemTypeEnum.pcSubProjectTemplate
        End Sub
    End Class

    Partial Public Class PCProjectCostItem
        Public Sub New()
            PCProjectItemTypeID = PCProjectItemTypeEnum.ProjectItem
        End Sub
        ''' <summary>The same cost item may sit in many projects: its code is not unique.</summary>
        Public Overrides Sub Validate()
        End Sub
    End Class

    Partial Public Class PCProjectCostGroup
        Public Sub New()
            PCProjectItemTypeID = PCProjectItemTypeEnum.Group
        End Sub
        Public Overrides Sub Validate()
        End Sub
    End Class

    Partial Public Class PCProjectCostItemFactory
        ''' <summary>A project cost item made from one of the company's cost items (its code, title and budget settings).</summary>
        Public Overrides Function CreateNew(ParamArray args() As Object) As PCProjectCostItem
            Dim n = MyBase.CreateNew()
            Dim src = If(args IsNot Nothing AndAlso args.Length > 0, TryCast(args(0), PCCostItem), Nothing)
            If src IsNot Nothing Then
                n.Code = src.Code
                n.Title = If(src.Title <> "", src.Title, src.Description)
                n.Description = src.Description
                n.PCCostItemID = New Sage.Common.Data.DbKey(src.Id)
                n.ShowCostBudgets = If(src.ShowCostBudgets, True)
                n.ShowRevenueBudgets = If(src.ShowRevenueBudgets, True)
                n.ShowCostUnits = If(src.ShowCostUnits, True)
                n.UnitCost = src.UnitCost
                n.UpliftRatePercentage = src.UpliftRatePercentage
                n.CostPCUnitOfMeasureID = src.CostPCUnitOfMeasureID
                n.ShowDefaultCostNominalCode = If(src.ShowDefaultCostNominalCode, True)
                n.ShowDefaultRevenueNominalCode = If(src.ShowDefaultRevenueNominalCode, True)
                n.ShowDefaultWIPNominalCode = If(src.ShowDefaultWIPNominalCode, True)
            End If
            Return n
        End Function
    End Class

    Partial Public Class PCProjectCostGroupFactory
        ''' <summary>A project group made from one of the company's cost groups.</summary>
        Public Overrides Function CreateNew(ParamArray args() As Object) As PCProjectCostGroup
            Dim n = MyBase.CreateNew()
            Dim src = If(args IsNot Nothing AndAlso args.Length > 0, TryCast(args(0), PCCostGroup), Nothing)
            If src IsNot Nothing Then
                n.Code = src.Code
                n.Title = src.Title
                n.Description = src.Description
                n.ShowCostBudgets = If(src.ShowCostBudgets, True)
                n.ShowRevenueBudgets = If(src.ShowRevenueBudgets, True)
            End If
            Return n
        End Function
    End Class

    ''' <summary>The tree of one project: nodes (project, groups, cost items) in their order under each parent.</summary>
    Partial Public Class PCProjectTree
        Private Class Node
            Public Item As PCProjectItem
            Public Uid As String
            Public Parent As Node
            Public ReadOnly Children As New List(Of Node)
        End Class

        Private root As Node
        Private ReadOnly removed As New List(Of PCProjectItem)
        Private Shared lastUid As Long

        Private Function Find(uid As String) As Node
            Return Walk(root).FirstOrDefault(Function(n) n.Uid = uid)
        End Function

        Private Shared Function Walk(n As Node) As List(Of Node)
            Dim l As New List(Of Node)
            If n Is Nothing Then Return l
            l.Add(n)
            For Each c In n.Children
                l.AddRange(Walk(c))
            Next
            Return l
        End Function

        Private Function View(n As Node) As PCProjectItemInfoView
            If n Is Nothing Then Return Nothing
            Dim t = Convert.ToInt64(If(n.Item.PCProjectItemTypeID, 0))
            Dim v As New PCProjectItemInfoView With {.PCProjectItem = n.Item, .UniqueIdentity = n.Uid, .Title = n.Item.Title, .Code = n.Item.Code, .InstanceID = n.Item.InstanceID}
            v.PCProjectItemType = If(t = PCProjectItemTypeEnum.ProjectItem OrElse t = PCProjectItemTypeEnum.Group, CType(t, PCProjectItemTypeEnum), PCProjectItemTypeEnum.Project)
            v.PCProjectItemID = n.Item.Id
            v.PCProjectItemParentID = If(n.Parent Is Nothing, 0L, n.Parent.Item.Id)
            v.Sequence = CLng(If(n.Parent Is Nothing, 0, n.Parent.Children.IndexOf(n)))
            Return v
        End Function

        ''' <summary>Adds a node under the parent of that identity at the sequence given (no parent: the node becomes the root); returns its identity.</summary>
        Public Function AddNode(item As Object, parentUid As String, sequence As Integer) As String
            lastUid += 1
            Dim n As New Node With {.Item = CType(item, PCProjectItem), .Uid = "N" & lastUid}
            If n.Item.InstanceID Is Nothing Then n.Item.InstanceID = lastUid
            If String.IsNullOrEmpty(parentUid) Then
                root = n
            Else
                Dim p = Find(parentUid)
                If p Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The parent node '" & parentUid & "' is not in the tree.")
                n.Parent = p
                p.Children.Insert(Math.Max(0, Math.Min(sequence, p.Children.Count)), n)
            End If
            Return n.Uid
        End Function

        Public Sub RemoveNode(uid As String)
            Dim n = Find(uid)
            If n Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The node '" & uid & "' is not in the tree.")
            If n.Parent Is Nothing Then root = Nothing Else n.Parent.Children.Remove(n)
            removed.AddRange(Walk(n).Select(Function(x) x.Item).Where(Function(x) Not x.IsNew))
        End Sub

        Public ReadOnly Property RootProjectItem As PCProjectItemInfoView
            Get
                Return View(root)
            End Get
        End Property

        Public ReadOnly Property RootProjectItemUniqueIdentity As String
            Get
                Return If(root Is Nothing, "", root.Uid)
            End Get
        End Property

        Default Public ReadOnly Property Item(uid As String) As PCProjectItemInfoView
            Get
                Return View(Find(uid))
            End Get
        End Property

        Public Function GetImmediateChildren(uid As String) As List(Of PCProjectItemInfoView)
            Dim n = Find(uid)
            If n Is Nothing Then Return New List(Of PCProjectItemInfoView)
            Return n.Children.Select(Function(c) View(c)).ToList()
        End Function

        ''' <summary>Every node below the one of that identity, each parent before its children.</summary>
        Public Function GetAllChildren(uid As String) As List(Of PCProjectItemInfoView)
            Dim n = Find(uid)
            If n Is Nothing Then Return New List(Of PCProjectItemInfoView)
            Return Walk(n).Skip(1).Select(Function(c) View(c)).ToList()
        End Function

        ''' <summary>Reads the stored tree under the item of that key.</summary>
        Public Sub LoadTree(key As Object, Optional applyLock As Boolean = False)
            Dim id = Store.KeyOf(key)
            Dim all = Store.Current.Rows(GetType(PCProjectItem))
            Dim r = all.FirstOrDefault(Function(x) x.Id = id)
            If r Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("Project item " & id & " not found.")
            removed.Clear()
            root = Load(CType(r, PCProjectItem), Nothing, all)
        End Sub

        Private Function Load(item As PCProjectItem, parent As Node, all As List(Of PersistentObject)) As Node
            lastUid += 1
            Dim n As New Node With {.Item = item, .Uid = "N" & lastUid, .Parent = parent}
            For Each c In all.Where(Function(x) x.Id <> item.Id AndAlso Store.KeyOf(x.GetField("PCProjectItemParentID")) = item.Id).OrderBy(Function(x) CLng(Store.KeyOf(x.GetField("Sequence"))))
                n.Children.Add(Load(CType(c, PCProjectItem), n, all))
            Next
            Return n
        End Function

        Public Sub SetCostBudgetOverride(line As PCProjectItemInfoView, value As Object)
            line.PCProjectItem.OverrideSubItemCostBudgets = value
        End Sub
        Public Sub SetRevenueBudgetOverride(line As PCProjectItemInfoView, value As Object)
            line.PCProjectItem.OverrideSubItemRevenueBudgets = value
        End Sub
        Public Sub SetBudgetCostQuantity(line As PCProjectItemInfoView, value As Object)
            line.PCProjectItem.BudgetCostQuantity = CDec(value)
        End Sub
        Public Sub SetBudgetCostValue(line As PCProjectItemInfoView, value As Object)
            line.PCProjectItem.BudgetCostValue = CDec(value)
        End Sub
        Public Sub SetBudgetRevenueQuantity(line As PCProjectItemInfoView, value As Object)
            line.PCProjectItem.BudgetRevenueQuantity = CDec(value)
        End Sub
        Public Sub SetBudgetRevenueValue(line As PCProjectItemInfoView, value As Object)
            line.PCProjectItem.BudgetRevenueValue = CDec(value)
        End Sub

        ''' <summary>Copies a stored project or template (all its nodes, as new items) under a parent, or as the root; returns the copy's identity.</summary>
        Public Function CopyFromExistingProject(source As PCProjectItem, parentUid As String, sequence As Integer, Optional applyLock As Boolean = False) As String
            Dim src As New PCProjectTree
            src.LoadTree(source.Id)
            Return CopyNode(src.root, parentUid, sequence)
        End Function
        Public Function CopyFromExistingTemplate(source As PCProjectItem, parentUid As String, sequence As Integer, Optional applyLock As Boolean = False) As String
            Return CopyFromExistingProject(source, parentUid, sequence, applyLock)
        End Function

        Private Function CopyNode(n As Node, parentUid As String, sequence As Integer) As String
            Dim copy = CType(Activator.CreateInstance(If(TypeOf n.Item Is PCProjectTemplate, GetType(PCProject), n.Item.GetType())), PCProjectItem)
            For Each p In Store.Props(n.Item.GetType())
                If p.CanWrite AndAlso Store.Prop(copy.GetType(), p.Name) IsNot Nothing AndAlso Not Store.IsListType(p.PropertyType) AndAlso
                    p.Name <> "PCProjectItemID" AndAlso p.Name <> "InstanceID" AndAlso p.Name <> "PCProjectItemTypeID" AndAlso p.Name <> "BillingContracts" Then p.SetValue(copy, p.GetValue(n.Item, Nothing), Nothing)
            Next
            If n.Parent Is Nothing Then copy.Code = ""
            Dim uid = AddNode(copy, parentUid, sequence)
            For i = 0 To n.Children.Count - 1
                CopyNode(n.Children(i), uid, i)
            Next
            Return uid
        End Function

        ''' <summary>Stores the tree: a new project gets the company's next project number when it has no code; groups not overriding their budgets take the sum of their children's; removed nodes are deleted.</summary>
        Friend Sub Save()
            If root Is Nothing Then Return
            If String.IsNullOrEmpty(root.Item.Code) Then root.Item.Code = Store.Current.NextNumber("PCProject")
            RollUp(root)
            SaveNode(root, 0, 0)
            For Each r In removed
                r.Delete()
            Next
            removed.Clear()
            Store.Current.Flush()
        End Sub

        Private Shared Sub RollUp(n As Node)
            If n.Children.Count = 0 Then Return
            For Each c In n.Children
                RollUp(c)
            Next
            If Not CBool(If(n.Item.OverrideSubItemCostBudgets, False)) Then
                n.Item.BudgetCostQuantity = n.Children.Sum(Function(c) CDec(If(c.Item.BudgetCostQuantity, 0D)))
                n.Item.BudgetCostValue = n.Children.Sum(Function(c) CDec(If(c.Item.BudgetCostValue, 0D)))
            End If
            If Not CBool(If(n.Item.OverrideSubItemRevenueBudgets, False)) Then
                n.Item.BudgetRevenueQuantity = n.Children.Sum(Function(c) CDec(If(c.Item.BudgetRevenueQuantity, 0D)))
                n.Item.BudgetRevenueValue = n.Children.Sum(Function(c) CDec(If(c.Item.BudgetRevenueValue, 0D)))
            End If
        End Sub

        Private Shared Sub SaveNode(n As Node, parentId As Long, sequence As Integer)
            Dim item = n.Item
            item.PCProjectItemParentID = parentId
            item.SetField("Sequence", CLng(sequence))
            If item.IsNew Then item.SetField("DateCreated", Date.Now)
            Dim statusId = Store.KeyOf(item.PCProjectStatusID)
            If statusId <> 0 AndAlso (item.PCProjectStatus Is Nothing OrElse item.PCProjectStatus.Id <> statusId) Then item.PCProjectStatus = PCProjectStatusFactory.Factory.Fetch(statusId)
            item.Update()
            item.PCProjectItemID = New Sage.Common.Data.DbKey(item.Id)
            For i = 0 To n.Children.Count - 1
                SaveNode(n.Children(i), item.Id, i)
            Next
        End Sub
    End Class

    Partial Public Class ProjectHierarchyTreeCoordinator
        ''' <summary>The tree the coordinator was made with (or a new one).</summary>
        Public ReadOnly Property PCProjectTree As PCProjectTree
            Get
                Dim held As Object = Nothing
                Bag.TryGetValue("Owner", held)
                Dim t = TryCast(held, PCProjectTree)
                If t Is Nothing Then
                    t = New PCProjectTree
                    Bag("Owner") = t
                End If
                Return t
            End Get
        End Property

        Public Sub UpdateExcludingAttachments()
            PCProjectTree.Save()
        End Sub
    End Class

    Public Class PCProjectStatusFactory
        Inherits FactoryBase(Of PCProjectStatusFactory, PCProjectStatus)
    End Class

    ''' <summary>The project views, computed from the stored project items.</summary>
    Friend Module ProjectViews
        Private registered As Boolean

        Friend Sub Register()
            If registered Then Return
            registered = True
            If Store.Derived.Count = 0 Then Posting.RegisterViews()
            Store.Derived(GetType(Views.PCProjectStatusView)) = Function() StatusViews()
            Store.Derived(GetType(Views.PCProjectCostItemView)) = Function() CostItemViews()
            Store.Derived(GetType(PCCostRevenueSummaryView)) = Function() SummaryViews()
        End Sub

        ''' <summary>One row per cost item of a project: its code, title, parent and project.</summary>
        ''' <summary>One row per cost item of a project for the cost and revenue enquiry: the project's code, the parent's title, the item's code.</summary>
        Private Function SummaryViews() As List(Of PersistentObject)
            Dim all = Store.Current.Rows(GetType(PCProjectItem)).ToDictionary(Function(x) x.Id)
            Dim l As New List(Of PersistentObject)
            For Each o In all.Values.OfType(Of PCProjectCostItem)()
                Dim parent As PersistentObject = Nothing
                all.TryGetValue(Store.KeyOf(o.PCProjectItemParentID), parent)
                Dim v As New PCCostRevenueSummaryView With {.Id = o.Id, .PCProjectItemID = o.Id}
                v.Bag("ProjectItemCode") = o.Code
                v.Bag("ParentProjectItemCode") = If(TryCast(RootOf(o, all), PCProjectItem)?.Code, "")
                v.Bag("ParentProjectItemTitle") = If(TryCast(parent, PCProjectItem)?.Title, "")
                l.Add(v)
            Next
            Return l
        End Function

        Private Function RootOf(o As PersistentObject, all As Dictionary(Of Long, PersistentObject)) As PersistentObject
            Dim root = o
            Dim parent As PersistentObject = Nothing
            While all.TryGetValue(Store.KeyOf(root.GetField("PCProjectItemParentID")), parent) AndAlso parent IsNot root
                root = parent
            End While
            Return root
        End Function

        Private Function CostItemViews() As List(Of PersistentObject)
            Dim all = Store.Current.Rows(GetType(PCProjectItem)).ToDictionary(Function(x) x.Id)
            Dim l As New List(Of PersistentObject)
            For Each o In all.Values.OfType(Of PCProjectCostItem)()
                Dim root = RootOf(o, all)
                Dim v As New Views.PCProjectCostItemView With {.Id = o.Id, .Code = o.Code, .Description = o.Title, .PCProjectItemParentID = Store.KeyOf(o.PCProjectItemParentID), .Project = TryCast(root, PCProject)}
                v.Bag("PCCostItemID") = Store.KeyOf(o.PCCostItemID)
                l.Add(v)
            Next
            Return l
        End Function

        ''' <summary>One row per project, template and group: its code, title, type, status (costs and revenue allowed) and creation date.</summary>
        Private Function StatusViews() As List(Of PersistentObject)
            Dim l As New List(Of PersistentObject)
            For Each o In Store.Current.Rows(GetType(PCProjectItem))
                Dim item = CType(o, PCProjectItem)
                Dim t = Convert.ToInt64(If(item.PCProjectItemTypeID, 0))
                If t = PCProjectItemTypeEnum.ProjectItem Then Continue For
                Dim v As New Views.PCProjectStatusView With {.Id = item.Id, .Code = item.Code, .Title = item.Title, .PCProjectItemID = item.Id, .PCProjectItemTypeID = t}
                Dim status = item.PCProjectStatus
                Dim statusId = Store.KeyOf(item.PCProjectStatusID)
                If statusId <> 0 AndAlso (status Is Nothing OrElse status.Id <> statusId) Then status = PCProjectStatusFactory.Factory.Fetch(statusId)
                If status IsNot Nothing AndAlso status.IsNew Then status = Nothing
                v.Bag("PCProjectArchiveStatusID") = CLng(Store.KeyOf(item.GetField("PCProjectArchiveStatusID")))
                v.Bag("ProjectStatusDbKey") = If(status Is Nothing, 0L, status.Id)
                v.Bag("AllowCosts") = If(status Is Nothing, True, CBool(If(status.AllowCosts, True)))
                v.Bag("AllowRevenue") = If(status Is Nothing, True, CBool(If(status.AllowRevenue, True)))
                v.Bag("DateCreated") = item.GetField("DateCreated")
                v.Bag("PCProjectItemParentID") = Store.KeyOf(item.PCProjectItemParentID)
                l.Add(v)
            Next
            Return l
        End Function
    End Module
End Namespace

Namespace Sage.Accounting.ProjectCosting
    Partial Public Class PCCostRevenueSummaryViews
        Shared Sub New()
            ProjectViews.Register()
        End Sub
        ''' <summary>The cost (or revenue) enquiry of project items.</summary>
        Public Shared Function CreateNew(analysis As CostRevenueAnalysisEnum, grouping As ProjectEnquiryGroupingEnum) As PCCostRevenueSummaryViews
            Return New PCCostRevenueSummaryViews
        End Function
    End Class

    ''' <summary>Opening balance items gathered before they are handed to the adjustment.</summary>
    Partial Public Class PCProjectCostAdjustmentItems
        Public Sub New()
            IsChildList = True
        End Sub
    End Class
    Partial Public Class PCProjectRevenueAdjustmentItems
        Public Sub New()
            IsChildList = True
        End Sub
    End Class

    ''' <summary>A project cost or revenue adjustment (or opening balance): its items post together when they balance, under a journal number.</summary>
    Partial Public Class PCProjectItemAdjustmentCoordinator
        Public Sub New()
            ProjectAdjustmentItems = New PersistentObjectCollection(Of PCProjectAdjustmentItem) With {.IsChildList = True}
        End Sub
        Private Function Items() As List(Of PersistentObject)
            Dim l = TryCast(ProjectAdjustmentItems, IEnumerable)
            If l Is Nothing Then Return New List(Of PersistentObject)
            Return l.OfType(Of PersistentObject)().ToList()
        End Function
        Public ReadOnly Property TotalGoodsValue As Decimal
            Get
                Return Items().Sum(Function(i) CDec(If(i.GetField("GoodsValue"), 0D)))
            End Get
        End Property
        ''' <summary>Each item needs a value and either a project cost item or a nominal account.</summary>
        Public Overrides Sub Validate()
            If Items().Count = 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The adjustment has no items.")
            For Each i In Items()
                If CDec(If(i.GetField("GoodsValue"), 0D)) = 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("An adjustment item has no value.")
                If i.GetField("Project") IsNot Nothing AndAlso i.GetField("ProjectCostItem") Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("An adjustment item has a project but no project item.")
                If i.GetField("Project") Is Nothing AndAlso i.GetField("NominalSpecification") Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("An adjustment item has neither a project item nor a nominal account.")
            Next
        End Sub
        ''' <summary>Stores the posted adjustment (a record of its own, with the items as posted).</summary>
        Public Overrides Sub Post(ParamArray args() As Object)
            Validate()
            JournalNumber = CLng(Store.Current.NextNumber("PCProjectAdjustment"))
            Dim posted = CType(Activator.CreateInstance(Me.GetType()), PCProjectItemAdjustmentCoordinator)
            For Each p In Store.Props(Me.GetType())
                If p.CanWrite AndAlso p.Name <> "ProjectAdjustmentItems" Then p.SetValue(posted, p.GetValue(Me, Nothing), Nothing)
            Next
            Dim postedItems As New PersistentObjectCollection(Of PersistentObject) With {.IsChildList = True}
            For Each i In Items()
                postedItems.Add(i)
            Next
            posted.ProjectAdjustmentItems = postedItems
            posted.Update()
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.ProjectCosting.Views
    Partial Public Class PCProjectCostItemView
        ''' <summary>The project the cost item belongs to (a view made for a project keeps its items).</summary>
        Public Property Project As Sage.Accounting.ProjectCosting.PCProject
    End Class

    Partial Public Class PCProjectCostItemViews
        Shared Sub New()
            ProjectViews.Register()
        End Sub
    End Class

    Partial Public Class PCProjectStatusViews
        Shared Sub New()
            ProjectViews.Register()
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.People
    ''' <summary>A resource's rate of one rate type (its code and description are the type's).</summary>
    Public MustInherit Class ResourceRate
        Inherits Sage.ObjectStore.PersistentObject
        Public Property RateTypeID As Object
        Public Property RateValue As Decimal
        Public Property HumanResource As HumanResource
        ''' <summary>The rate types of this kind of rate.</summary>
        Protected MustOverride Function RateTypes() As IEnumerable
        Private ReadOnly Property RateType As Object
            Get
                Return RateTypes().Cast(Of PersistentObject)().FirstOrDefault(Function(t) t.Id = Store.KeyOf(RateTypeID))
            End Get
        End Property
        Public ReadOnly Property Code As Object
            Get
                Return If(RateType Is Nothing, "", RateType.Code)
            End Get
        End Property
        Public ReadOnly Property Description As Object
            Get
                Return If(RateType Is Nothing, "", RateType.Description)
            End Get
        End Property
    End Class

    Partial Public Class ChargeRate
        Public ReadOnly Property ChargeRateID As Sage.Common.Data.DbKey
            Get
                Return New Sage.Common.Data.DbKey(Id)
            End Get
        End Property
        Protected Overrides Function RateTypes() As IEnumerable
            Return ChargeRateTypesFactory.Factory.CreateNew()
        End Function
    End Class

    Partial Public Class CostRate
        Public ReadOnly Property CostRateID As Sage.Common.Data.DbKey
            Get
                Return New Sage.Common.Data.DbKey(Id)
            End Get
        End Property
        Protected Overrides Function RateTypes() As IEnumerable
            Return CostRateTypesFactory.Factory.CreateNew()
        End Function
    End Class

    Partial Public Class ChargeRates
        Public Sub New()
        End Sub
        Public Sub New(owner As HumanResource)
            MyBase.New({owner})
        End Sub
    End Class

    Partial Public Class CostRates
        Public Sub New()
        End Sub
        Public Sub New(owner As HumanResource)
            MyBase.New({owner})
        End Sub
    End Class

    Partial Public Class HumanResource
        ''' <summary>The resource's rates: the rate records that point at it.</summary>
        Public Sub New()
            ChargeRates = New ChargeRates(Me)
            CostRates = New CostRates(Me)
        End Sub
        ''' <summary>The resource as timesheets know it (the same record).</summary>
        Public ReadOnly Property TSHumanResource As Long
            Get
                Return Id
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.TimesheetAndExpenses
    Partial Public Class ActivityGroupFactory
        ''' <summary>The timesheet activities of a project: one per cost item of its tree.</summary>
        Public Function FetchTimesheetProject(projectId As Object, Optional includeChildren As Boolean = True) As ActivityGroup
            Dim tree As New Sage.Accounting.ProjectCosting.PCProjectTree
            tree.LoadTree(projectId)
            Dim g As New ActivityGroup
            Dim items As New List(Of ActivityComponent)
            For Each v In tree.GetAllChildren(tree.RootProjectItemUniqueIdentity)
                Dim ci = TryCast(v.PCProjectItem, Sage.Accounting.ProjectCosting.PCProjectCostItem)
                If ci IsNot Nothing Then items.Add(New ActivityComponent With {.PCProjectCostItem = ci, .ID = ci.Id, .Code = ci.Code, .Description = ci.Title})
            Next
            g.Children = items
            g.Bag("PCProjectItemID") = Store.KeyOf(projectId)
            Return g
        End Function
    End Class

    ''' <summary>Posts time records: each is checked (resource, project cost item, rates, hours) and stored with its cost and charge.</summary>
    Partial Public Class TimeRecordCoordinator
        Private ReadOnly sheets As New List(Of Sage.Accounting.Contracts.TimesheetsAndExpenses.ITimesheet)
        Public ReadOnly Property Errors As New List(Of Sage.Common.Faults.ApplicationError)
        Public ReadOnly Property TimesheetNumbers As New List(Of Long)
        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Errors.Count > 0
            End Get
        End Property

        Public Shared Function CreateNew(ParamArray timesheets() As Sage.Accounting.Contracts.TimesheetsAndExpenses.ITimesheet) As TimeRecordCoordinator
            Dim c As New TimeRecordCoordinator
            c.sheets.AddRange(timesheets)
            Return c
        End Function

        Public Sub Create()
            Post(False)
        End Sub
        ''' <summary>Changes the stored records the timesheets name.</summary>
        Public Sub Amend()
            Post(True)
        End Sub

        Private Sub Post(amend As Boolean)
            Errors.Clear()
            TimesheetNumbers.Clear()
            For Each t In sheets
                Dim fail = Sub(text As String) Errors.Add(New Sage.Common.Faults.ApplicationError With {.Description = text})
                Dim rec As TimeRecord = If(amend, TimeRecordFactory.Factory.Fetch(If(t.TimeRecordId, 0L)), New TimeRecord)
                Dim resource = Sage.Accounting.People.HumanResourcesFactory.Factory.CreateNew().Cast(Of Sage.Accounting.People.HumanResource)().FirstOrDefault(Function(h) h.Id = If(t.HumanResourceId, 0L))
                Dim item = TryCast(Store.Current.Rows(GetType(Sage.Accounting.ProjectCosting.PCProjectCostItem)).FirstOrDefault(Function(x) x.Id = If(t.ProjectItemId, 0L)), Sage.Accounting.ProjectCosting.PCProjectCostItem)
                Dim charge = If(resource Is Nothing, Nothing, CType(resource.ChargeRates, IEnumerable).Cast(Of Sage.Accounting.People.ChargeRate)().FirstOrDefault(Function(r) r.Id = If(t.ChargeRateId, 0L)))
                Dim cost = If(resource Is Nothing, Nothing, CType(resource.CostRates, IEnumerable).Cast(Of Sage.Accounting.People.CostRate)().FirstOrDefault(Function(r) r.Id = If(t.CostRateId, 0L)))
                If rec Is Nothing Then
                    fail("The time record " & t.TimeRecordId & " does not exist.")
                ElseIf resource Is Nothing Then
                    fail("The resource does not exist.")
                ElseIf item Is Nothing Then
                    fail("The project item does not exist.")
                ElseIf charge Is Nothing OrElse cost Is Nothing Then
                    fail("The resource has no such charge or cost rate.")
                ElseIf t.Hours <= 0 OrElse t.Hours > 24 Then
                    fail("Hours must be more than 0 and at most 24.")
                Else
                    Dim chargeValue = If(t.ChargeRateValue, charge.RateValue)
                    Dim costValue = If(t.CostRateValue, cost.RateValue)
                    rec.Resource = resource
                    rec.ActivityItem = item
                    rec.StartDate = t.Date
                    rec.SetField("Hours", t.Hours)
                    rec.ChargeRate = charge
                    rec.CostRate = cost
                    rec.SetField("ChargeRateValue", chargeValue)
                    rec.SetField("CostRateValue", costValue)
                    rec.TotalCharge = Math.Round(t.Hours * chargeValue, 2)
                    rec.TotalCost = Math.Round(t.Hours * costValue, 2)
                    rec.Narrative = If(t.Narrative, "")
                    rec.SetField("Status", t.Status)
                    rec.Update()
                    TimesheetNumbers.Add(rec.Id)
                End If
            Next
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.People
    Partial Public Class HumanResource
        ''' <summary>How the resource's expense claims are paid (none unless set).</summary>
        Public Property PaymentMethod As Object = Sage.Accounting.TimesheetAndExpenses.PaymentMethodEnum.None
    End Class
End Namespace

Namespace Sage.Accounting.TimesheetAndExpenses
    ''' <summary>An expense claim: its claim records, payment details and status; the company numbers it when saved.</summary>
    Partial Public Class ExpenseSheet
        Public ReadOnly Property ClaimRecords As PersistentObjectCollection(Of ExpenseRecord) = New PersistentObjectCollection(Of ExpenseRecord) With {.IsChildList = True}
        Public Property PLSupplierAccountID As Object
        Public Property CBAccountID As Object
        Public Property NominalAccountNumber As Object
        Public Property Claimant As Sage.Accounting.People.Person
        Public Property Status As Object
        Public ReadOnly Property CBAccount As Sage.Accounting.CashBook.Bank
            Get
                Dim k = Store.KeyOf(CBAccountID)
                Return CType(Store.Current.Rows(GetType(Sage.Accounting.CashBook.Bank)).FirstOrDefault(Function(b) b.Id = k AndAlso k <> 0), Sage.Accounting.CashBook.Bank)
            End Get
        End Property
        ''' <summary>A claim needs a claimant and at least one record, each with a date and an amount or quantity.</summary>
        Public Overrides Sub Validate()
            If Claimant Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The expense claim has no claimant.")
            If ClaimRecords.Count = 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The expense claim has no expense records.")
            For Each r In ClaimRecords
                If r.DateIncurred Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("An expense record has no date.")
                If CDec(If(r.GrossAmount, 0D)) = 0 AndAlso CDec(If(r.Quantity, 0D)) = 0 Then Throw New Sage.Accounting.Exceptions.SageAccountingException("An expense record has no amount.")
            Next
        End Sub
        Public Overrides Sub Update(ParamArray args() As Object)
            If ClaimNumber Is Nothing OrElse CStr(ClaimNumber) = "" Then ClaimNumber = Store.Current.NextNumber("ExpenseSheet")
            MyBase.Update(args)
        End Sub
    End Class

    ''' <summary>Enters an expense claim for a claimant (a person with a resource record) and saves it as saved or submitted.</summary>
    Partial Public Class ExpenseSheetCoordinator
        Private claimantPerson As Sage.Accounting.People.Person
        Public Sub New()
            ExpenseClaimSheet = New ExpenseSheet
        End Sub
        Public Property Claimant As Sage.Accounting.People.Person
            Get
                Return claimantPerson
            End Get
            Set(value As Sage.Accounting.People.Person)
                claimantPerson = value
                ExpenseClaimSheet.Claimant = value
            End Set
        End Property
        ''' <summary>The claimant's resource record.</summary>
        Public ReadOnly Property ClaimantHumanResource As Sage.Accounting.People.HumanResource
            Get
                If claimantPerson Is Nothing Then Return Nothing
                Return Sage.Accounting.People.HumanResourcesFactory.Factory.CreateNew().Cast(Of Sage.Accounting.People.HumanResource)().FirstOrDefault(Function(h) Store.KeyOf(h.PersonID) = claimantPerson.Id)
            End Get
        End Property
        Public Sub UpdateExpense(status As ExpenseSheetStatusEnum)
            Dim sheet = CType(ExpenseClaimSheet, ExpenseSheet)
            sheet.Status = status
            sheet.Update()
        End Sub
    End Class
End Namespace
