' Looks up one stock item's bin at a named location and derives its stock figures. getObjByCode
' filters the warehouse bin view by item key, location name and bin name, takes the first match,
' and fills the caller's ByRef outputs through CalcInStock and CalcFree. CalcFree relies on
' CalcAloc for the allocated quantity.
Imports Sage.Accounting.Stock
Public Class SageLine200bins

    Function CalcInStock(binObj As Sage.Accounting.Stock.BinItem) As Double

        ' Confirmed and unconfirmed stock are counted together; for example, 8 confirmed plus 2
        ' unconfirmed gives 10.
        CalcInStock = binObj.ConfirmedQtyInStock + binObj.UnconfirmedQtyInStock
    End Function

    Function CalcFree(binObj As Sage.Accounting.Stock.BinItem) As Double
        ' Free stock is in-stock minus all allocations and reservations. With 10 in stock, 7
        ' allocated and 4 reserved, the result is -1, because nothing clamps it at zero.
        Return CalcInStock(binObj) - CalcAloc(binObj)
    End Function

    Function CalcAloc(binObj As Sage.Accounting.Stock.BinItem) As Double
        Return binObj.QuantityAllocatedStock + binObj.QuantityAllocatedBOM + binObj.QuantityAllocatedSOP + binObj.QuantityReserved
    End Function
    ''' <summary>
    ''' Matches item key, location Name and bin name, and uses only the first result. The ByRef
    ''' outputs are zeroed when nothing matches. An exception while reading the bin is passed on to the caller.
    ''' </summary>
    Public Function getObjByCode(stockItemDbKey As Long, LocationCode As String, BinCode As String, ByRef InStockLevel As Double, ByRef FreeStockLevel As Double, ByRef LastCost As Decimal) As Sage.Accounting.Stock.BinItem
        ' An empty bin code is replaced with the bin name "Unspecified" before filtering.
        If BinCode = "" Then
            BinCode = "Unspecified"
        End If
        Dim q As New Sage.ObjectStore.Query
        q.Filters.Add(New Sage.ObjectStore.Filter("ItemDbKey", stockItemDbKey))
        q.Filters.Add(New Sage.ObjectStore.Filter("Name", LocationCode))
        q.Filters.Add(New Sage.ObjectStore.Filter("BinName", BinCode))

        Dim results As New Sage.Accounting.Stock.Views.BinItemWarehouseViews
        results.Find(q)
        If results.Count > 0 Then
            Try
                Dim binObj As Sage.Accounting.Stock.BinItem = results.First.BinItem
                If Not IsNothing(binObj) Then
                    InStockLevel = CalcInStock(binObj)
                    FreeStockLevel = CalcFree(binObj)
                    LastCost = binObj.LastCostPrice
                    If DebugProblem_Flg Then
                        logDebugProblem_Flg("  SageLine200bins.getObjByCode Loc=" & LocationCode & " Bin=" & BinCode & " LastCost=" & LastCost)
                    End If
                    Return binObj
                Else
                    InStockLevel = 0
                    FreeStockLevel = 0
                    LastCost = 0
                    Return Nothing
                End If
            Catch ex As Exception
                Throw
            End Try
        Else
            InStockLevel = 0
            FreeStockLevel = 0
            LastCost = 0
            Return Nothing
        End If

    End Function
End Class
