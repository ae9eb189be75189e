Imports Sage.Accounting.Common
Imports Sage.ObjectStore
Imports Sage.Accounting.PriceBook

Partial Public Class ImportSage200discLink
    ''' <summary>
    ''' Links the customer discount group named in tag 10 to the stock discount named in tag 11 and
    ''' writes the new link's ID to tag 5; a delete row removes the link with that ID.
    ''' </summary>
    Private Function importStockRow(ByVal groupName As String, ByVal linkID As Long, ByRef sError As String, ByVal discountName As String) As Boolean
        Return importLinkRow(groupName, linkID, sError, discountName, True)
    End Function

    ''' <summary>
    ''' The same for the product group discount named in tag 12.
    ''' </summary>
    Private Function importGrpRow(ByVal groupName As String, ByVal linkID As Long, ByRef sError As String, ByVal discountName As String) As Boolean
        Return importLinkRow(groupName, linkID, sError, discountName, False)
    End Function

    ''' <summary>
    ''' Adds or deletes one link. Editing an extracted link (a row with an ID) is not allowed, as the
    ''' import's summary tells.
    ''' </summary>
    Private Function importLinkRow(ByVal groupName As String, ByVal linkID As Long, ByRef sError As String, ByVal discountName As String, ByVal stockDiscount As Boolean) As Boolean
        ' The two kinds differ only in collection types and filter names. The late-bound Object
        ' lets one code path make the same Query, First and Delete calls on either kind.
        Dim links As Object = If(stockDiscount, CObj(New CustStockItemDiscounts), New CustProdGroupDiscounts)
        ' A delete row is handled entirely here and returns True even when the link is missing.
        ' The miss is counted and flagged in tag 1 rather than put in sError.
        If templateStructure.RowGetShouldDelete() Then
            ' If the deletion warning is refused, nothing is deleted and the import stops with
            ' False.
            If Not templateStructure.warnAboutDeletion(0) Then Return False
            ' The delete finds the link by its own ID, the linkID read from the row.
            links.Query.Filters.Add(New Filter(If(stockDiscount, "CustStockItemDiscount", "CustProdGroupDiscount"), linkID))
            Dim link As Object = links.First
            If IsNothing(link) Then
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            Else
                link.Delete()
                Count_Delete += 1
                deleteRow.deletedRow()
            End If
            Return True
        End If

        ' Both name lookups run before the checks below, so they also run for a row that will be
        ' refused.
        Dim discountID As Long
        If stockDiscount Then
            discountID = acc.curDB.priceBook.lookup.discStk.GetDiscountIDbyName(discountName)
        Else
            discountID = acc.curDB.priceBook.lookup.discGrp.GGetDiscountIDbyName(discountName)
        End If
        Dim group As CustomerDiscountGroup = acc.curDB.priceBook.lookup.groupDiscount.getObjByName(groupName)
        ' The checks run in order: a row ID means an edit, then discount ID 0 means the discount
        ' was not found, then a missing group. Only the first failing check sets sError.
        If linkID <> 0 Then
            sError = "An extracted link cannot be edited: delete it and add a new row"
        ElseIf discountID = 0 Then
            sError = "Cannot find " & If(stockDiscount, "Stock", "Stock Group") & " Discount record '" & discountName & "'"
        ElseIf IsNothing(group) Then
            sError = "Cannot find Customer Discount Group '" & groupName & "'"
        Else
            Dim discounts As Object = If(stockDiscount, CObj(New StockItemDiscounts), New ProductGroupDiscounts)
            discounts.Query.Filters.Add(New Filter(If(stockDiscount, "StockItemDiscount", "ProductGroupDiscount"), discountID))
            Dim disc As Object = discounts.First
' TryAgain repeats the add and the ID lookup each time HandleException returns non-zero.
TryAgain:
            Try
                disc.AddCustomerGroup(group)
                ' After the add, the link is found by discount key and group key. Each match
                ' writes its ID to tag 5, so if several match, the last one written stays.
                links.Query.Filters.Add(New Filter(If(stockDiscount, "StockItemDiscountDbKey", "ProductGroupDiscountDbKey"), discountID))
                links.Query.Filters.Add(New Filter("CustomerDiscountGroupDbKey", CLng(group.CustomerDiscountGroup)))
                For Each link As Object In links
                    templateStructure.RowCurrent_SetCellValueByTagID(5, CLng(If(stockDiscount, link.CustStockItemDiscount, link.CustProdGroupDiscount)))
                Next
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim stopAll As Boolean = False
                ' On a zero result, sError holds the message and stopAll decides whether the whole
                ' import ends or only this row fails.
                If acc.exceptionHandler.HandleException(disc, If(stockDiscount, "Sage.Accounting.PriceBook.StockItemDiscount", "Sage.Accounting.PriceBook.ProductGroupDiscount"), "Link " & discountName & " to " & groupName, ex, sError, stopAll, "") <> 0 Then GoTo TryAgain
                If stopAll Then Return False
            End Try
        End If
        ' The result is read after LineEnd and is True only when sError is empty at that point.
        LineEnd(sError, True)
        Return sError = ""
    End Function
End Class
