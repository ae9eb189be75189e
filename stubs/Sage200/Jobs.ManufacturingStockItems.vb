' Stand-in for the Sage 200 Manufacturing SDK: members the BOM component/operation line templates call (manufacturing view of stock items).
Option Strict Off

Namespace Sage.Manufacturing.BusinessObjects.Stock.Factories
    Partial Public Class MseStockItemFactory
        ''' <summary>A code: the stock module's item of that code, seen as a manufacturing stock item; else as the base.</summary>
        Public Overrides Function Fetch(ParamArray args() As Object) As Sage.Manufacturing.BusinessObjects.Sage200.Stock.MseStockItem
            If args Is Nothing OrElse args.Length = 0 OrElse Not TypeOf args(0) Is String Then Return MyBase.Fetch(args)
            Dim item = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.Stock.StockItem)).FirstOrDefault(Function(x) Not TypeOf x Is Sage.Manufacturing.BusinessObjects.Sage200.Stock.MseStockItem AndAlso String.Equals(CStr(x.GetField("Code")), CStr(args(0))))
            If item Is Nothing Then Return Nothing
            Dim mse As New Sage.Manufacturing.BusinessObjects.Sage200.Stock.MseStockItem
            For Each p In GetType(Sage.Accounting.Stock.StockItem).GetProperties()
                If p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then p.SetValue(mse, p.GetValue(item, Nothing), Nothing)
            Next
            For Each kv In item.Bag
                mse.Bag(kv.Key) = kv.Value
            Next
            If String.IsNullOrEmpty(mse.Description) Then mse.Description = CStr(item.GetField("Name"))
            Return mse
        End Function
    End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.BillOfMaterials
    Partial Public Class BomRecord
        ''' <summary>A bill holds its default build package: the component and operation lines.</summary>
        Public Sub New()
            BuildPackageSelector.DefaultBuildPackage = New Sage.ObjectStore.DetailObject
            BomVersion = "1"
            VersionCoordinator = New BomVersionCoordinator(Me)
            BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection = New BomComponentLineCollection With {.IsChildList = True}
            BuildPackageSelector.DefaultBuildPackage.BomOperationLineCollection = New BomOperationLineCollection With {.IsChildList = True}
        End Sub
    End Class
End Namespace
