' Stand-in for the Sage 200 SDK: discounts (customer discount groups, stock item, product group and order value discounts with their breaks and group links) and stock item units.
Option Strict Off

Namespace Sage.ObjectStore
    ''' <summary>Records stored on their own that point at an owner through a key column (a discount's quantity breaks, its customer group links).</summary>
    Public Class ChildRecords(Of T As {PersistentObject, New})
        Implements IEnumerable
        Private ReadOnly owner As PersistentObject
        Private ReadOnly keyName As String
        Private ReadOnly added As New List(Of T)
        Private ReadOnly removed As New List(Of T)
        ''' <summary>Not held in the owner's record: the records are stored on their own.</summary>
        Public ReadOnly Property IsChildList As Boolean = False

        Public Sub New(owner As PersistentObject, keyName As String)
            Me.owner = owner
            Me.keyName = keyName
        End Sub

        Private Function Stored() As List(Of T)
            If owner.IsNew Then Return New List(Of T)
            Return Store.Current.Rows(GetType(T)).Cast(Of T)().Where(Function(r) Store.KeyOf(r.GetField(keyName)) = owner.Id AndAlso Not removed.Contains(r)).ToList()
        End Function

        ''' <summary>A new record of the owner, stored by its own Update or the list's.</summary>
        Public Function AddNew() As T
            Dim r As New T
            If Not owner.IsNew Then r.SetField(keyName, New Sage.Common.Data.DbKey(owner.Id))
            added.Add(r)
            Return r
        End Function

        ''' <summary>Marks every record of the owner for deletion at the next Update.</summary>
        Public Sub Clear()
            removed.AddRange(Stored())
            added.Clear()
        End Sub

        ''' <summary>Deletes the cleared records and stores the added ones with the owner's key.</summary>
        Public Sub Update()
            For Each r In removed
                r.Delete()
            Next
            removed.Clear()
            For Each r In added
                r.SetField(keyName, New Sage.Common.Data.DbKey(owner.Id))
                r.Update()
            Next
            added.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Stored().Count + added.Where(Function(r) r.IsNew).Count()
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim s = Stored()
            Return s.Concat(added.Where(Function(r) Not s.Contains(r))).ToList().GetEnumerator()
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.PriceBook
    Partial Public Class CustomerDiscountGroup
        ''' <summary>A group carries its own key as CustomerDiscountGroup once stored.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            MyBase.Update(args)
            If CustomerDiscountGroup Is Nothing Then
                CustomerDiscountGroup = New Sage.Common.Data.DbKey(Id)
                Sage.ObjectStore.Store.Current.Save(Me)
            End If
        End Sub
    End Class

    Partial Public Class StockItemDiscounts
        ''' <summary>A discount by its key given as a number.</summary>
        Default Public Overloads ReadOnly Property Item(key As Long) As StockItemDiscount
            Get
                Return MyBase.Item(New Sage.Common.Data.DbKey(key))
            End Get
        End Property
    End Class

    Partial Public Class StockItemDiscount
        ''' <summary>A stock item discount holds its quantity breaks and its links to customer discount groups.</summary>
        Public Sub New()
            QuantityBreaks = New Sage.ObjectStore.ChildRecords(Of StockItemQtyDiscBreak)(Me, "StockItemDiscountDbKey")
            CustomerDiscountGroups = New Sage.ObjectStore.ChildRecords(Of CustStockItemDiscount)(Me, "StockItemDiscountDbKey")
        End Sub
    End Class

    Partial Public Class ProductGroupDiscount
        ''' <summary>A product group discount holds its quantity breaks and its links to customer discount groups.</summary>
        Public Sub New()
            QuantityBreaks = New Sage.ObjectStore.ChildRecords(Of ProductGroupQtyDiscBreak)(Me, "ProductGroupDiscountDbKey")
            CustomerDiscountGroups = New Sage.ObjectStore.ChildRecords(Of CustProdGroupDiscount)(Me, "ProductGroupDiscountDbKey")
        End Sub
    End Class

    Partial Public Class OrderValueDiscount
        ''' <summary>An order value discount holds its value breaks.</summary>
        Public Sub New()
            ValueDiscountBreaks = New Sage.ObjectStore.ChildRecords(Of ValueDiscountBreak)(Me, "OrderValueDiscountDbKey")
        End Sub
    End Class

    Partial Public Class StockItemQtyDiscBreak
        ''' <summary>A break's percentage and amount are one value each, whichever name sets them.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            If DiscountValuePercentage IsNot Nothing Then DiscountPercentValue = DiscountValuePercentage Else DiscountValuePercentage = DiscountPercentValue
            If DiscountValue IsNot Nothing Then DiscountAmountValue = DiscountValue Else DiscountValue = DiscountAmountValue
            MyBase.Update(args)
        End Sub
    End Class

    Partial Public Class ProductGroupQtyDiscBreak
        ''' <summary>A break holds one discount figure, whichever name sets it.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            If DiscountValue IsNot Nothing Then DiscountPercentValue = DiscountValue Else DiscountValue = DiscountPercentValue
            MyBase.Update(args)
        End Sub
    End Class

    ''' <summary>Links between customer discount groups and stock item or product group discounts.</summary>
    Public Module DiscountLinks
        ''' <summary>Stores a link of the discount to the customer discount group (AddCustomerGroup).</summary>
        Public Function Link(discount As Sage.ObjectStore.PersistentObject, group As Object) As Object
            Dim key = New Sage.Common.Data.DbKey(Sage.ObjectStore.Store.KeyOf(group))
            If TypeOf discount Is StockItemDiscount Then
                Dim l As New CustStockItemDiscount With {.CustomerDiscountGroupDbKey = key, .StockItemDiscountDbKey = New Sage.Common.Data.DbKey(discount.Id), .Discount = discount}
                l.Update()
                Return l
            End If
            Dim g As New CustProdGroupDiscount With {.CustomerDiscountGroupDbKey = key, .Discount = discount}
            g.SetField("ProductGroupDiscountDbKey", New Sage.Common.Data.DbKey(discount.Id))
            g.Update()
            Return g
        End Function
    End Module
End Namespace

Namespace Sage.Accounting.NominalLedger
    Partial Public Class NominalCategory
        ''' <summary>A reporting category carries its own number as NLAccountReportCategory once stored.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            MyBase.Update(args)
            If NLAccountReportCategory Is Nothing Then
                NLAccountReportCategory = Id
                Sage.ObjectStore.Store.Current.Save(Me)
            End If
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.Stock
    Partial Public Class Unit
        ''' <summary>A unit carries its own key as Unit once stored.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            MyBase.Update(args)
            If Unit Is Nothing Then
                Unit = New Sage.Common.Data.DbKey(Id)
                Sage.ObjectStore.Store.Current.Save(Me)
            End If
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting
    Partial Public Class PersistentStockItem
        ''' <summary>An item's units: the unit records stored for it, else its stock unit (a multiple of one of itself).</summary>
        Public Sub New()
            Units = New ItemUnitList(Me)
            CType(StockUnitOfMeasure, Sage.ObjectStore.DetailObject).Bag("StockItemUnit") = New Sage.Accounting.Stock.StockItemUnit With {.UnitName = "Each", .MultipleOfBaseUnit = 1D, .MultipleOfStockUnit = 1D}
        End Sub
    End Class

    ''' <summary>The units of one stock item, read from the company each time the list is walked.</summary>
    Public Class ItemUnitList
        Implements IEnumerable
        Private ReadOnly item As PersistentStockItem
        Public ReadOnly Property IsChildList As Boolean = False
        Public Sub New(item As PersistentStockItem)
            Me.item = item
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim l = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.Stock.StockItemUnit)).Cast(Of Sage.Accounting.Stock.StockItemUnit)().Where(Function(u) Not item.IsNew AndAlso Sage.ObjectStore.Store.KeyOf(u.GetField("StockItemDbKey")) = item.Id).ToList()
            If l.Count = 0 AndAlso CStr(If(item.StockUnitName, "")) <> "" Then
                Dim unit = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.Stock.Unit)).Cast(Of Sage.Accounting.Stock.Unit)().FirstOrDefault(Function(u) String.Equals(u.Name, CStr(item.StockUnitName), StringComparison.OrdinalIgnoreCase))
                l.Add(New Sage.Accounting.Stock.StockItemUnit With {.UnitName = item.StockUnitName, .MultipleOfStockUnit = 1D, .MultipleOfBaseUnit = 1D, .UnitDbKey = If(unit Is Nothing, Nothing, New Sage.Common.Data.DbKey(unit.Id))})
            End If
            Return l.GetEnumerator()
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.FixedAssets
    Partial Public Class FixedAssetItem
        ''' <summary>The balance sheet depreciation account as "reference/cost centre/department".</summary>
        Public ReadOnly Property BSFormattedDepreciationNominalCode As String
            Get
                Return Formatted(BSDepreciationAccountDetails)
            End Get
        End Property
        ''' <summary>The profit and loss depreciation account as "reference/cost centre/department".</summary>
        Public ReadOnly Property PLFormattedDepreciationNominalCode As String
            Get
                Return Formatted(PLDepreciationAccountDetails)
            End Get
        End Property
        Private Shared Function Formatted(spec As Object) As String
            If spec Is Nothing Then Return ""
            Return Sage.ObjectStore.Posting.CodeText(spec.Reference) & "/" & Sage.ObjectStore.Posting.CodeText(spec.CostCentre) & "/" & Sage.ObjectStore.Posting.CodeText(spec.Department)
        End Function
    End Class
End Namespace
