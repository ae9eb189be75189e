' Stand-in for the Sage 200 SDK: a product group's and a stock item's nominal accounts, one of each usage, kept for the group or item.
Option Strict Off
Imports Sage.ObjectStore

Namespace Sage.ObjectStore
    Partial Public Module Posting
        ''' <summary>
        ''' A product group's or stock item's nominal account of each usage (accrued receipts, issues, sales, stock value), in c:
        ''' those stored for the owner, and for a usage it has none of, a new one without an account (kept in unstored), stored by
        ''' its Update (a new owner's by the owner's, StoreUsageCodes). Given by a method, so that the company file does not walk
        ''' it when it saves the owner.
        ''' </summary>
        Friend Function UsageCodes(Of T As {PersistentObject, New})(c As PersistentObjectCollection(Of T), owner As PersistentObject, ownerField As String, usageField As String, unstored As List(Of T)) As PersistentObjectCollection(Of T)
            c.Query.Filters.Add(New Filter(ownerField, Sage.Common.Data.FilterOperator.Equal, owner))
            c.Find()
            For Each usage In {Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageAccruedReceipts, Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageIssues, Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageSales, Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageStockValue}
                If c.Any(Function(n) Num(n.GetField(usageField)) = usage) Then Continue For
                Dim entry = unstored.FirstOrDefault(Function(n) Num(n.GetField(usageField)) = usage)
                If entry Is Nothing Then
                    entry = New T
                    entry.SetField(usageField, usage)
                    entry.SetField(ownerField, owner)
                    unstored.Add(entry)
                End If
                c.Add(entry)
            Next
            Return c
        End Function

        ''' <summary>Stores the entries UsageCodes gave for an owner just stored.</summary>
        Friend Sub StoreUsageCodes(Of T As PersistentObject)(unstored As List(Of T))
            For Each entry In unstored.ToList()
                If entry.IsNew Then entry.Update()
            Next
            unstored.Clear()
        End Sub

        ''' <summary>Whether an entry is stored by its own Update: not while its owner (ownerField) is new, whose Update stores it.</summary>
        Friend Function OwnerStored(entry As PersistentObject, ownerField As String) As Boolean
            Dim owner = TryCast(entry.GetField(ownerField), PersistentObject)
            Return owner Is Nothing OrElse Not owner.IsNew
        End Function
    End Module
End Namespace

Namespace Sage.Accounting.Stock
    Partial Public Class ProductGroup
        Private ReadOnly unstoredCodes As New List(Of ProductGroupNominalCode)

        ''' <summary>The group's nominal account of each usage (Posting.UsageCodes).</summary>
        Public Function NominalCodes() As ProductGroupNominalCodes
            Return Posting.UsageCodes(New ProductGroupNominalCodes, Me, "ProductGroup", "NominalUsage", unstoredCodes)
        End Function

        Public Overrides Sub Update(ParamArray args() As Object)
            MyBase.Update(args)
            Posting.StoreUsageCodes(unstoredCodes)
        End Sub
    End Class

    Partial Public Class ProductGroupNominalCode
        ''' <summary>Stored for its group; a new group's are stored when the group is.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            If Posting.OwnerStored(Me, "ProductGroup") Then MyBase.Update(args)
        End Sub
    End Class

    Partial Public Class StockItemNominalCode
        ''' <summary>Stored for its item; a new item's are stored when the item is.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            If Posting.OwnerStored(Me, "StockItem") Then MyBase.Update(args)
        End Sub
    End Class
End Namespace
