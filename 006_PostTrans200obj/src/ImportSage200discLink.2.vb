Imports Sage.Accounting.Common
Imports Sage.ObjectStore
Imports Sage.Accounting.PriceBook

Partial Public Class ImportSage200discLink

    ''' <summary>
    ''' Links the stock discount cDiscountID to the customer discount group, replacing the groups it
    ''' had; a delete row removes its group links.
    ''' </summary>
    Private Function importStockRow(ByVal cDiscountIDText As String, ByVal cDiscountID As Long, ByRef sError As String, ByVal customerGroup As String) As Boolean
        Dim discounts As New StockItemDiscounts
        discounts.Query.Filters.Add(New Filter("StockItemDiscount", cDiscountID))
        Dim disc As StockItemDiscount = discounts.First
        If IsNothing(disc) Then
            sError = "Cannot find Stock Discount record '" & cDiscountID & "' " & cDiscountIDText
            templateStructure.extractStopOnAndReportAnyErrors(sError, 5)
            Return False
        End If
        If templateStructure.RowGetShouldDelete() Then
            If Not templateStructure.warnAboutDeletion(0) Then Return False
            discountBreaks.StockItemDiscount_DeleteAllInGroup(disc.StockItemDiscount, disc.Name, sError)
            deleteRow.deletedRow()
            Count_Delete += 1
            Return True
        End If
TryAgain:
        Try
            discountBreaks.StockItemDiscount_DeleteAllInGroup(disc.StockItemDiscount, disc.Name, sError)
            disc.AddCustomerGroup(acc.curDB.priceBook.lookup.groupDiscount.getObjByName(customerGroup))
            Count_Update += 1
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim stopAll As Boolean = False
            If acc.exceptionHandler.HandleException(disc, "Sage.Accounting.PriceBook.StockItemDiscount", "Link " & cDiscountIDText & " to " & customerGroup, ex, sError, stopAll, "") <> 0 Then GoTo TryAgain
            Count_Error += 1
            templateStructure.RowExtractTagSet(1, sError, True)
            Return Not stopAll
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The same for a product group discount.
    ''' </summary>
    Private Function importGrpRow(ByVal cDiscountIDText As String, ByVal cDiscountID As Long, ByRef sError As String, ByVal customerGroup As String) As Boolean
        Dim discounts As New ProductGroupDiscounts
        discounts.Query.Filters.Add(New Filter("ProductGroupDiscount", cDiscountID))
        Dim disc As ProductGroupDiscount = discounts.First
        If IsNothing(disc) Then
            sError = "Cannot find Stock Group Discount record '" & cDiscountID & "' " & cDiscountIDText
            templateStructure.extractStopOnAndReportAnyErrors(sError, 5)
            Return False
        End If
        If templateStructure.RowGetShouldDelete() Then
            If Not templateStructure.warnAboutDeletion(0) Then Return False
            discountBreaks.ProductGroupDiscounts_DeleteAllInGroup(disc.ProductGroupDiscount, disc.Name, sError)
            deleteRow.deletedRow()
            Count_Delete += 1
            Return True
        End If
TryAgain:
        Try
            discountBreaks.ProductGroupDiscounts_DeleteAllInGroup(disc.ProductGroupDiscount, disc.Name, sError)
            disc.AddCustomerGroup(acc.curDB.priceBook.lookup.groupDiscount.getObjByName(customerGroup))
            Count_Update += 1
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim stopAll As Boolean = False
            If acc.exceptionHandler.HandleException(disc, "Sage.Accounting.PriceBook.ProductGroupDiscount", "Link " & cDiscountIDText & " to " & customerGroup, ex, sError, stopAll, "") <> 0 Then GoTo TryAgain
            Count_Error += 1
            templateStructure.RowExtractTagSet(1, sError, True)
            Return Not stopAll
        End Try
        Return True
    End Function

End Class
