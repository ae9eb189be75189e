' Stand-in for the Sage 200 SDK: stock item prices per price band (a new item gets its Standard band price; an item lists its prices).
Option Strict Off

Namespace Sage.Accounting.Stock
    Partial Public Class StockItem
        ''' <summary>An item's price list is the company's price records pointing at the item.</summary>
        Public Sub New()
            StockItemPrices = New Sage.Accounting.PriceBook.ItemPriceList(Me)
        End Sub
        ''' <summary>A new item is given a price in the company's Standard band.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            Dim created = IsNew
            MyBase.Update(args)
            If Not created Then Return
            Dim band = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.PriceBook.PriceBand)).Cast(Of Sage.Accounting.PriceBook.PriceBand)().FirstOrDefault(Function(b) String.Equals(b.Name, "Standard", StringComparison.OrdinalIgnoreCase))
            If band IsNot Nothing Then
                Dim p As New Sage.Accounting.PriceBook.StockItemPrice With {.ItemDbKey = Id, .PriceBandDbKey = band.Id, .Price = 0D, .UseStandard = False}
                p.AddNew()
            End If
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.PriceBook
    Partial Public Class StockItemPrice
        ''' <summary>Stores a new price record.</summary>
        Public Shadows Sub AddNew()
            Update()
        End Sub
        ''' <summary>A price record carries its own key as StockItemPrice.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            MyBase.Update(args)
            If StockItemPrice Is Nothing Then
                StockItemPrice = Id
                Sage.ObjectStore.Store.Current.Save(Me)
            End If
        End Sub
    End Class

    ''' <summary>The prices of one stock item, read from the company each time the list is walked.</summary>
    Public Class ItemPriceList
        Inherits StockItemPrices
        Implements IEnumerable(Of StockItemPrice)
        Private ReadOnly owner As Sage.ObjectStore.PersistentObject
        Public Sub New(owner As Sage.ObjectStore.PersistentObject)
            Me.owner = owner
        End Sub
        Public Shadows Function GetEnumerator() As IEnumerator(Of StockItemPrice) Implements IEnumerable(Of StockItemPrice).GetEnumerator
            Return Sage.ObjectStore.Store.Current.Rows(GetType(StockItemPrice)).Cast(Of StockItemPrice)().Where(Function(p) Not owner.IsNew AndAlso Sage.ObjectStore.Store.CompareValues(p.ItemDbKey, owner.Id) = 0).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator2() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.SOP
    Partial Public Class CustDeliveryAddress
        ''' <summary>A new delivery address takes the company's tax code for deliveries unless one is given.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            If TaxCode Is Nothing Then TaxCode = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.TaxModule.TaxCode)).Cast(Of Sage.Accounting.TaxModule.TaxCode)().OrderByDescending(Function(t) Sage.ObjectStore.Store.CompareValues(t.Rate, 0) > 0).FirstOrDefault()
            MyBase.Update(args)
        End Sub
    End Class
End Namespace
