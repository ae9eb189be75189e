' Stand-in for the Sage 200 SDK: what the transaction jobs read besides postings (the company's accounting periods).
Option Strict Off
Imports Sage.Accounting.SystemManager

Namespace Sage.ObjectStore
    Partial Public Module Posting
        ''' <summary>Calendar financial years of twelve monthly periods, from last year to next, open in every module.</summary>
        Friend Sub RegisterPeriods()
            Dim first = Date.Today.Year - 1
            Store.Derived(GetType(SYSFinancialYear)) = Function() Enumerable.Range(first, 3).Select(Function(y) CType(New SYSFinancialYear With {.Id = y, .StartDate = New Date(y, 1, 1)}, PersistentObject)).ToList()
            Store.Derived(GetType(SYSCurrentFinancialYear)) = Function() New List(Of PersistentObject) From {New SYSCurrentFinancialYear With {.Id = 1, .StartDate = New Date(Date.Today.Year, 1, 1), .NumberOfPeriodsInYear = 12}}
            Store.Derived(GetType(SYSAccountingPeriod)) = Function() Enumerable.Range(first * 12, 36).Select(Function(m) CType(New SYSAccountingPeriod With {.Id = m, .StartDate = New Date(m \ 12, m Mod 12 + 1, 1), .EndDate = New Date(m \ 12, m Mod 12 + 1, 1).AddMonths(1).AddDays(-1)}, PersistentObject)).ToList()
            Store.Derived(GetType(SYSModuleAccountingPeriod)) =
                Function()
                    Dim l As New List(Of PersistentObject)
                    For m = first * 12 To first * 12 + 35
                        For moduleId = 1 To 12
                            Dim p As New SYSModuleAccountingPeriod With {.Id = m * 100 + moduleId, .SYSModulePostingStatusID = 0L}
                            p.Bag("SYSAccountingPeriodID") = CLng(m)
                            p.Bag("SYSModuleID") = CLng(moduleId)
                            Dim a As New DetailObject
                            a.Bag("Period") = m Mod 12 + 1
                            a.Bag("SYSFinancialYearDbKey") = CLng(m \ 12)
                            p.AccountingPeriod = a
                            l.Add(p)
                        Next
                    Next
                    Return l
                End Function
        End Sub
    End Module
End Namespace

Namespace Sage.Accounting.SystemManager
    Partial Public Class FinancialCurrency
        ''' <summary>The currency's ISO code as a bank account's currency gives it.</summary>
        Public ReadOnly Property SYSCurrencyISOCode As Object
            Get
                Return CurrencyISOCode
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.NominalLedger
    Partial Public Class NominalCodes
        ''' <summary>The nominal account a specification names, Nothing when the company has none.</summary>
        Default Public Overloads ReadOnly Property Item(spec As Sage.Accounting.Common.NominalSpecification) As NominalCode
            Get
                Try
                    Return Sage.ObjectStore.Posting.Nominal(spec)
                Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                    Return Nothing
                End Try
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting
    Partial Public Class PersistentStockItem
        Private ReadOnly unstoredCodes As New List(Of Sage.Accounting.Stock.StockItemNominalCode)
        ''' <summary>The item's nominal account of each usage (stock, revenue, cost of sales, accrued receipts: Posting.UsageCodes); given a usage, the one stored of it (Posting.UsageNominal).</summary>
        Public Function NominalCodes(ParamArray usage() As Object) As Object
            If usage.Length > 0 Then Return Sage.ObjectStore.Posting.UsageNominal(Me, usage(0))
            Dim c = Sage.ObjectStore.Posting.UsageCodes(New Sage.Accounting.Stock.StockItemNominalCodes, Me, "StockItem", "NominalUsageType", unstoredCodes)
            ' an account not given for the item is its product group's of the same usage
            Dim groupCodes As New Sage.Accounting.Stock.ProductGroupNominalCodes
            groupCodes.Query.Filters.Add(New Sage.ObjectStore.Filter("ProductGroup", Sage.Common.Data.FilterOperator.Equal, GetField("ProductGroup")))
            groupCodes.Find()
            For Each n In unstoredCodes.Where(Function(u) u.NominalCode Is Nothing)
                n.NominalCode = groupCodes.Where(Function(g) Sage.ObjectStore.Posting.Num(g.NominalUsage) = Sage.ObjectStore.Posting.Num(n.NominalUsageType)).Select(Function(g) g.NominalCode).FirstOrDefault()
            Next
            Return c
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.SOP
    Partial Public Class SOPSetting
        Public Property RecordCancelledOrdLines As Object
    End Class
End Namespace
