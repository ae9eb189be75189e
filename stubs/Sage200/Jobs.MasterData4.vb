' Stand-in for the Sage 200 SDK: a product group's nominal accounts, one of each usage, kept for the group.
Option Strict Off
Imports Sage.ObjectStore

Namespace Sage.Accounting.Stock
    Partial Public Class ProductGroup
        Private ReadOnly unstoredCodes As New List(Of ProductGroupNominalCode)

        ''' <summary>
        ''' The group's nominal account of each usage (accrued receipts, issues, sales, stock value): those stored for
        ''' it, and for a usage it has none of, a new one without an account, stored by its Update (a new group's with the
        ''' group). A method, so that the company file does not walk it when it saves the group.
        ''' </summary>
        Public Function NominalCodes() As ProductGroupNominalCodes
            Dim c As New ProductGroupNominalCodes
            c.Query.Filters.Add(New Filter("ProductGroup", Sage.Common.Data.FilterOperator.Equal, Me))
            c.Find()
            For Each usage In {NominalUsageTypeEnum.NominalUsageAccruedReceipts, NominalUsageTypeEnum.NominalUsageIssues, NominalUsageTypeEnum.NominalUsageSales, NominalUsageTypeEnum.NominalUsageStockValue}
                If c.Any(Function(n) Posting.Num(n.NominalUsage) = usage) Then Continue For
                Dim entry = unstoredCodes.FirstOrDefault(Function(n) Posting.Num(n.NominalUsage) = usage)
                If entry Is Nothing Then
                    entry = New ProductGroupNominalCode With {.NominalUsage = usage}
                    entry.SetField("ProductGroup", Me)
                    unstoredCodes.Add(entry)
                End If
                c.Add(entry)
            Next
            Return c
        End Function

        Public Overrides Sub Update(ParamArray args() As Object)
            MyBase.Update(args)
            For Each entry In unstoredCodes.ToList()
                entry.Update()
            Next
        End Sub

        Friend Sub Stored(entry As ProductGroupNominalCode)
            unstoredCodes.Remove(entry)
        End Sub
    End Class

    Partial Public Class ProductGroupNominalCode
        ''' <summary>Stored for its group; a new group's are stored when the group is.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            Dim group = TryCast(GetField("ProductGroup"), ProductGroup)
            If group IsNot Nothing AndAlso group.IsNew Then Return
            MyBase.Update(args)
            If group IsNot Nothing Then group.Stored(Me)
        End Sub
    End Class
End Namespace
