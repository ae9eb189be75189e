' Stand-in for the Sage 200 SDK: what the further transaction jobs (stock transfers, project issues, traceable items) read besides postings.
Option Strict Off
Imports Sage.ObjectStore

Namespace Sage.Accounting.Stock
    Partial Public Class Warehouses
        ''' <summary>A warehouse by its name (the code a user knows it by), or by key or position.</summary>
        Default Public Shadows ReadOnly Property Item(index As Object) As Warehouse
            Get
                If TypeOf index Is String Then Return Me.FirstOrDefault(Function(w) String.Equals(w.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return MyBase.Item(index)
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.ObjectStore
    Partial Public Module Posting
        ''' <summary>Units of the document's currency that one unit of base currency buys: its currency coordinator's defined rate, 1 when none is set.</summary>
        Public Function DocumentRate(instr As Object) As Decimal
            Dim r = Num(Member(Member(instr, "CurrencyCoordinator"), "DefinedCurrencyFromRate"))
            Return If(r <= 0, 1D, r)
        End Function

        ''' <summary>Journal lines (spec, value, narrative) turned from the document's currency into base currency.</summary>
        Public Function ToBase(lines As List(Of Object()), rate As Decimal) As List(Of Object())
            For Each l In lines
                l(1) = Math.Round(CDec(l(1)) / rate, 2)
            Next
            Return lines
        End Function
    End Module
End Namespace

Namespace Sage.ObjectStore
    Partial Public Module Posting
        ''' <summary>A stock item's nominal account of one usage (a NominalUsageTypeEnum), Nothing when it has none.</summary>
        Public Function UsageNominal(item As PersistentObject, usage As Object) As Object
            Dim c As New Sage.Accounting.Stock.StockItemNominalCodes
            c.Query.Filters.Add(New Filter("StockItem", Sage.Common.Data.FilterOperator.Equal, item))
            Return c.FirstOrDefault(Function(n) Num(n.NominalUsageType) = CInt(usage))
        End Function
    End Module
End Namespace

Namespace Sage.Accounting.ProjectCosting.Integration
    Partial Public Class ProjectIssueCoordinator
        ''' <summary>Issues the stock activity's quantity out of its bin and records the movement against the cost item.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            Dim activity = TryCast(StockActivity, PersistentObject)
            If activity Is Nothing OrElse CostItem Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("A cost item and a stock activity are required.")
            activity.Update()
            Dim movement = TryCast(Posting.Member(activity, "Recipient"), PersistentObject)
            If movement IsNot Nothing Then
                movement.Bag("CostItem") = CostItem
                movement.Bag("StockItem") = Posting.Member(activity, "StockItem")
                movement.Bag("Quantity") = Posting.Num(Posting.Member(activity, "Quantity"))
                movement.Bag("MovementDate") = Posting.Member(activity, "ActivityDate")
                Store.Current.Save(movement)
            End If
            MyBase.Update(args)
        End Sub
    End Class
End Namespace
