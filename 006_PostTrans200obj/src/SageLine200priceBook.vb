' Gets selling prices from the Sage 200 price book. GetBestPrice asks the library's
' BestPricePicker for the best price of the stock item for the customer at a given quantity.
' ResetAllCache passes the cache reset on to the shared lookup object.
Imports System.Data.OleDb


Imports EFsysLogPackage.SysLogMod
Imports EFdbConstants

Imports GenericParsing

Imports Sage.Accounting
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Common
Imports Sage.Accounting.Contract
Imports Sage.Accounting.GovernmentTax
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.Projects
Imports Sage.Accounting.Stock
Imports Sage.ObjectStore

Public Class SageLine200priceBook
    Public lookup As New SageLine200priceBookLookup
    Public Sub ResetAllCache()
        Call lookup.ResetAllCache()
    End Sub
    Public Function getCostPrice(ByVal stockDbKey As Long) As Double
        getCostPrice = 0
    End Function
    Public Function GetBestPrice(ByVal CustomerCode As String, ByVal StockCode As String, ByVal Qty As Double) As Double
        Dim Customer As Sage.Accounting.CRM.Customer
        Dim bestPriceProfile As Sage.Accounting.PriceBook.PriceProfile

        ' The picker takes the customer and stock item from the records currently held on
        ' acc.curDB. Those records must be loaded for the intended customer and item before this
        ' is called.
        Dim pricePicker As New Sage.Accounting.PriceBook.BestPricePicker
        pricePicker.Customer = acc.curDB.customer.rec
        pricePicker.StockItem = acc.curDB.stock.rec
        pricePicker.Quantity = CDec(Qty)
        ' The stock item's own unit of measure is used as both pricing and trading unit, with its
        ' base-unit multiple for both.
        Dim saeUnit As Sage.Accounting.Stock.StockItemUnit = acc.curDB.stock.rec.StockUnitOfMeasure.StockItemUnit

        pricePicker.StockUnitMultiple = saeUnit.MultipleOfBaseUnit
        pricePicker.PricingUnit = saeUnit
        pricePicker.TradingUnitMultiple = saeUnit.MultipleOfBaseUnit

        ' The currency comes from the customer's account, so the returned price is in that
        ' currency.
        pricePicker.TradingCurrency = acc.curDB.customer.rec.CustomerAccount.Currency


        bestPriceProfile = pricePicker.Evaluate()
        GetBestPrice = Convert.ToDouble(bestPriceProfile.Price)
    End Function
End Class
