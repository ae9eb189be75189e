Imports Sage.Accounting.Stock
Imports Sage.ObjectStore

Partial Public Class Sage200postADJ

    ''' <summary>
    ''' Posts the current line as one stock movement activity (goods in when isIN, else goods out):
    ''' stock item, warehouse/bin, date, references, serial/batch, quantity, cost, narrative and
    ''' analysis codes, and the customer, supplier or write-off category the activity needs
    ''' (recipient). Stock warnings the switches allow are registered and the post retried.
    ''' DataErrorText is empty on success.
    ''' </summary>
    Function postLine(ByVal isIN As Boolean, ByVal activity As Object, ByVal TLQty As Double, ByVal TLLoc As String, ByVal TLBin As String, ByRef DataErrorText As String, ByVal PreFix As String, ByVal recipient As Object) As Boolean
        ' Logging happens only when DebugProblem_Flg is set, and the prefix in the message shows
        ' which kind of movement is being posted.
        If DebugProblem_Flg Then logDebugProblem_Flg(" postLine " & PreFix)
        ' The stock code comes from the class's current line, not a parameter, so line must be set
        ' before the call. An unknown code fails here, before any activity field is touched.
        Dim stockItem As StockItem = Globals.acc.curDB.stock.getObjByCode(line.TLStock, False)
        If IsNothing(stockItem) Then
            DataErrorText = "Invalid Stock item " & line.TLStock
            Return False
        End If

        ' The view is filtered by item and warehouse name, and by bin only when TLBin is
        ' non-empty. With no bin given, the first bin row the view returns for that item and
        ' warehouse is used.
        Dim binItemFilteredViews As New Sage.Accounting.Stock.Views.BinItemWarehouseViews
        binItemFilteredViews.Query.Filters.Add(New Filter("ItemDbKey", stockItem))
        binItemFilteredViews.Query.Filters.Add(New Filter("Name", TLLoc))
        If TLBin <> "" Then
            binItemFilteredViews.Query.Filters.Add(New Filter("BinName", TLBin))
        End If
        binItemFilteredViews.Find()
        Dim binView As Sage.Accounting.Stock.Views.BinItemWarehouseView = binItemFilteredViews.First
        If IsNothing(binView) Then
            DataErrorText = "Invalid Wharehouse/Bin item " & TLLoc & " - " & TLBin
            Return False
        End If

        ' retry is reset on every pass, so the loop repeats only when a catch below has registered
        ' a warning for this activity.
        Dim retry As Boolean
        Do
            retry = False
            Try
                activity.StockItem = stockItem
                activity.WarehouseItem = binView.BinItem.WarehouseItem
                activity.Location = binView.BinItem
                ' A date of 1 Jan 1900 means no date was supplied, so today's date is used
                ' instead.
                If header.THTransDate = DateSerial(1900, 1, 1) Then
                    activity.ActivityDate = Sage.Common.Clock.Today
                Else
                    activity.ActivityDate = header.THTransDate
                End If
                ' Both references are cut to their first 20 characters, so a 25-character
                ' reference posts only its first 20.
                activity.Reference = Left(header.THTranRef, 20)
                activity.SecondReference = Left(header.THTranRef2, 20)

                ' Only the FO, GR and WO prefixes assign the recipient; any other prefix leaves
                ' all three fields as they were.
                Select Case PreFix
                    Case "FO" : activity.Customer = recipient
                    Case "GR" : activity.Supplier = recipient
                    Case "WO" : activity.WriteOffCategory = recipient
                End Select

                ' Batch and serial items get their batches or serial numbers first: added on the way
                ' in, taken on the way out.
                Select Case stockItem.TraceableType
                    ' These helpers report failure only through DataErrorText, and a retry runs
                    ' them again on the same activity.
                    Case TraceableTypeEnum.TraceableTypeBatch
                        line.SerBat.ADJ_doBatchItemsADJMovement(line.TLStock, activity, TLQty, DataErrorText, isIN)
                    Case TraceableTypeEnum.TraceableTypeSerial
                        If isIN Then
                            line.SerBat.ADJ_AddSerialItems(line.TLStock, activity, DataErrorText)
                        Else
                            line.SerBat.ADJ_DeductSerialItemsADJMovement(activity, TLQty, DataErrorText)
                        End If
                End Select
                ' DataErrorText is never cleared in this function, so a non-empty value passed in
                ' also stops the post here.
                If DataErrorText <> "" Then Return False

                activity.Quantity = TLQty
                ' A cost is set only on goods in and only when non-zero; otherwise the activity's
                ' own cost price stays.
                If isIN And line.TLCostPrice <> 0 Then activity.CostPrice = line.TLCostPrice
                If line.TLDetails <> "" Then activity.DefaultNarrative = line.TLDetails
                ' Slots 1 to 20 are copied by late binding to the AnalysisCode1 to AnalysisCode20
                ' properties. Slot 0 is not used, and blank codes are skipped.
                For i As Integer = 1 To 20
                    If line.TLAnal(i) <> "" Then CallByName(activity, "AnalysisCode" & i, CallType.Let, line.TLAnal(i))
                Next

                ' If Update throws, Commit is never reached and disposing the transaction leaves
                ' nothing committed. The catches below then decide whether to retry.
                Using trans As New Sage.ObjectStore.PersistentObjectTransaction
                    activity.Update()
                    trans.Commit()
                End Using
                ' The posted reference and count change only after a successful commit, and
                ' PostedNo keeps counting across calls.
                PostedRef = header.THTranRef
                PostedNo += 1
            Catch ex As Sage.Accounting.Exceptions.StockLevelBelowZeroException
                ' When the switch is off, the warning ends the post. When it is on, the warning is
                ' allowed for this activity and the whole setup runs again.
                If Not ignoreStockLevelBelowZeroException Then
                    DataErrorText = "Stock Level Below Zero " & line.TLStock
                    Return False
                End If
                Sage.Accounting.Application.AllowableWarnings.Add(activity, GetType(Sage.Accounting.Exceptions.StockLevelBelowZeroException))
                retry = True
            Catch ex As Sage.Accounting.Exceptions.InsufficientFreeStockException
                If Not ignoreInsufficientFreeStockException Then
                    DataErrorText = "Insufficient Free Stock " & line.TLStock
                    Return False
                End If
                Sage.Accounting.Application.AllowableWarnings.Add(activity, GetType(Sage.Accounting.Exceptions.InsufficientFreeStockException))
                retry = True
            Catch ex As Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException
                ' The reorder-level warning is registered as well, so it is already allowed when
                ' the retry posts.
                Sage.Accounting.Application.AllowableWarnings.Add(activity, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException))
                Sage.Accounting.Application.AllowableWarnings.Add(activity, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException))
                retry = True
            Catch ex As Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException
                Sage.Accounting.Application.AllowableWarnings.Add(activity, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException))
                retry = True
            Catch ex As Sage.Accounting.Exceptions.StockItemHoldingExceedsMaximumException
                Sage.Accounting.Application.AllowableWarnings.Add(activity, GetType(Sage.Accounting.Exceptions.StockItemHoldingExceedsMaximumException))
                retry = True
            Catch ex As Exception
                If DebugProblem_Flg Then logDebugProblem_Flg(" EXCEPTION  Mess:" & ex.Message)
                DataErrorText = "Sage200:" & ex.Message
                Return False
            End Try
        Loop While retry
        ' This is reached only after a pass in which no catch asked for a retry.
        Return True
    End Function

End Class
