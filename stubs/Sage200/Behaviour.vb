' Stand-in for the Sage 200 SDK: hand-written members of generated types (behaviour the callers read back).
Option Strict Off

Namespace Sage.Accounting.Stock
    Partial Public Class StockSettings
        ''' <summary>The settings record read as a one-row list.</summary>
        Default Public ReadOnly Property Item(index As Object) As StockSettings
            Get
                Return Me
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.NominalLedger
    Partial Public Class ControlNominalCodes
        ''' <summary>The control account of one kind (ControlNominalCodeTypeEnum), as the company data holds it.</summary>
        Default Public ReadOnly Property Item(kind As Object) As ControlNominalCode
            Get
                Dim k = CInt(kind)
                Return Sage.ObjectStore.Store.Current.Rows(GetType(ControlNominalCode)).Cast(Of ControlNominalCode)().FirstOrDefault(Function(c) CInt(If(c.GetField("Type"), -1)) = k)
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.SystemManager
    Partial Public Class FinancialCurrencies
        Public ReadOnly Property BaseCurrency As FinancialCurrency
            Get
                Return FinancialCurrencyFactory.Factory.GetBaseCurrency()
            End Get
        End Property
    End Class
    Partial Public Class FinancialCurrencyFactory
        Public Function GetBaseCurrency(ParamArray a() As Object) As FinancialCurrency
            Return Sage.ObjectStore.Store.Current.Rows(GetType(FinancialCurrency)).Cast(Of FinancialCurrency)().FirstOrDefault(Function(c) CBool(If(c.ThisIsBaseCurrency, False)))
        End Function
    End Class
    Partial Public Class FinancialCurrency
        ''' <summary>The rate to the base currency (1 for the base currency itself).</summary>
        Public ReadOnly Property GetLatestCurrencyRate(ParamArray a() As Object) As Object
            Get
                Dim r As Object = New Sage.ObjectStore.DetailObject
                r.CurrencyRate = If(CBool(If(ThisIsBaseCurrency, False)), 1D, CDec(If(CoreCurrencyRate, 1D)))
                Return r
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.CashBook
    Partial Public Class BankFactory
        Public Function FetchBankWithReference(ParamArray a() As Object) As Bank
            Return FetchWhere("AccountCode", a(0))
        End Function
    End Class
    Partial Public Class BanksFactory
        Public Function FetchBanksWithCurrencyType(ParamArray a() As Object) As Banks
            ' This stub ignores its argument and returns every bank, whereas the SDK returns only
            ' the banks of the requested currency type.
            Dim b As New Banks
            b.Find()
            Return b
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.Stock
    Partial Public Class WarehouseFactory
        ''' <summary>The company's home warehouse (named HOME), else its first.</summary>
        Public Shared Function FetchHomeWarehouse(ParamArray a() As Object) As Warehouse
            Return If(Factory.FetchWhere("Name", "HOME"), Factory.Fetch())
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.TaxModule
    Partial Public Class TaxCodeFactory
        Public Function FetchExemptTaxCode(ParamArray a() As Object) As TaxCode
            Return Sage.ObjectStore.Store.Current.Rows(GetType(TaxCode)).Cast(Of TaxCode)().FirstOrDefault(Function(t) t.Name.IndexOf("exempt", StringComparison.OrdinalIgnoreCase) >= 0)
        End Function
    End Class
End Namespace
