' Shows a stock item's quantities per warehouse and per bin and, for serial or batch tracked
' items, lists each traceable number with its free stock and dates. The stock code comes from the
' text box, from a search run when focus leaves it, from the button, or from a caller using the
' overload that takes a code. Each path runs the code through the comma extraction helper, fills
' both lists and puts the code in the form caption.
Imports Sage.Accounting.Stock
Imports Sage.Accounting.Sales
Imports Sage.Accounting.Purchasing
Imports Sage.ObjectStore
Public Class frmShowStockLevel

    Private Sub InpStock_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InpStock.Leave
        Me.Hide()
        ' The form is hidden while the search dialog is open and shown again afterwards, and the
        ' chosen result replaces the typed text.
        InpStock.Text = acc.curDB.stock.SearchForTyedSoFar(False, InpStock.Text, "Search for Stock", True, False, False, False, 0L)
        Me.Show()
        GetStock()

    End Sub
    Sub GetStock()
        Dim stkCode As String = InpStock.Text
        Tools.Text.ExtractCodeIfNeedBe(stkCode, ",")
        DisplayStockLevels(stkCode, Me.ListBox2, Me.ListBox3)
        Text = "Stock Levels:" & stkCode

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        GetStock()

    End Sub

    ''' <summary>
    ''' Lets a caller load a code directly, setting the text box as well.
    ''' </summary>
    Sub GetStock(ByVal stkCode As String)
        InpStock.Text = stkCode
        Tools.Text.ExtractCodeIfNeedBe(stkCode, ",")
        DisplayStockLevels(stkCode, Me.ListBox2, Me.ListBox3)
        Text = "Stock Levels:" & stkCode

    End Sub

    ''' <summary>
    ''' Both lists are cleared first, so an unknown code leaves them empty after the message.
    ''' </summary>
    Sub DisplayStockLevels(ByVal StockCode As String, ByVal LevelsList As ListBox, ByVal SerBat As ListBox)
        LevelsList.Items.Clear()
        SerBat.Items.Clear()

        Dim Stock As Sage.Accounting.Stock.StockItem = acc.curDB.stock.getObjByCode(StockCode, True)
        If IsNothing(Stock) Then
            MsgBox("Invalid Stock item")
            Exit Sub
        End If

        For Each wareItm As WarehouseItem In Stock.Warehouses
            Dim binTotal As Double
            ' "In" adds confirmed and unconfirmed quantities, so 5 confirmed and 2 unconfirmed
            ' shows In:7.
            LevelsList.Items.Add(acc.curDB.stock.lookup.location.GetCodeByID(wareItm.WarehouseDbKey) & " In:" & wareItm.ConfirmedQtyInStock + wareItm.UnconfirmedQtyInStock & " Free:" & acc.curDB.stock.lookup.location.CalcFree(wareItm) & "     Min:" & wareItm.MinimumLevel & " Max:" & wareItm.MaximumLevel)

            For Each BinItm As BinItem In wareItm.Bins

                binTotal = acc.curDB.stock.lookup.location.bins.CalcInStock(BinItm)

                ' Bin lines are indented by four spaces beneath their warehouse line.
                LevelsList.Items.Add("    " & BinItm.BinName & " LastCost:" & BinItm.LastCostPrice & " In:" & binTotal & " Free:" & acc.curDB.stock.lookup.location.bins.CalcFree(BinItm))
            Next
        Next

        ' TraceableItem --
        Select Case Stock.TraceableType
            ' Other traceable types leave the second list empty.
            Case TraceableTypeEnum.TraceableTypeSerial, TraceableTypeEnum.TraceableTypeBatch
                Dim TItems As New TraceableItems
                ' Only this item's traceable records are fetched, ordered by identification
                ' number.
                TItems.Query.Filters.Add(New Filter("StockItemDbKey", Stock.Item))
                TItems.Query.Sorts.Add(New Sort("IdentificationNo", False))
                TItems.Find()
                For Each titem As TraceableItem In TItems
                    Dim sellbyusebystr As String = ""
                    ' A year of 1900 or earlier is treated as no date, so that date is left out.
                    If titem.SellByDate.Year > 1900 Then sellbyusebystr = sellbyusebystr & " Sellby:" & Format(titem.SellByDate, "ddd dd MMM yyyy")
                    If titem.UseByDate.Year > 1900 Then sellbyusebystr = sellbyusebystr & " Useby:" & Format(titem.UseByDate, "ddd dd MMM yyyy")
                    SerBat.Items.Add(titem.IdentificationNo & " Free:" & titem.FreeStockAvailable & sellbyusebystr)

                Next
        End Select
        Stock = Nothing
    End Sub

    Private Sub frmShowStockLevel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
