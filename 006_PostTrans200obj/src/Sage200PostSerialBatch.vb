' Applies batch and serial tracking to Sage 200 stock movements, driven by the public TL fields
' set before each call. Serial methods first split TLBatSerial into individual numbers through
' SerailNosPutInArray, while batch methods treat the whole string as one batch number. Deduction
' methods populate the traceable items of a sales line or stock adjustment and mark matching
' unselected items as selected, reporting anything unmatched through DataErrorText. Add methods
' create new goods-in items from the same fields, then pass each created item to
' AddTraceableAttributes.
Imports Sage.Accounting.Stock

Public Class Sage200PostSerialBatch
    ''' <summary>
    ''' DateSerial(1900, 1, 1) means "not set" for both dates; the add methods copy a date onto an
    ''' item only when it differs from this value.
    ''' </summary>
    Public TLSellByDate As Date = DateSerial(1900, 1, 1)
    Public TLUseByDate As Date = DateSerial(1900, 1, 1)
    ''' <summary>
    ''' Holds one batch number for the batch methods, or a list of serial numbers for the serial
    ''' methods.
    ''' </summary>
    Public TLBatSerial As String = ""
    Public TLBatSerRef As String = ""
    Public TLSupplier As String = ""
    Public LookupSupplierIfNotSpecified As Boolean = True

    ''' <summary>
    ''' Splits on commas alone whenever a comma is present, otherwise on CRLF or LF; empty pieces
    ''' are dropped but spaces are kept, so callers trim. For example "A1, A2,,A3" gives "A1", "
    ''' A2", "A3", and an empty string gives an empty array.
    ''' </summary>
    Sub SerailNosPutInArray(ByRef result As String(), TLBatSerial As String)
        If TLBatSerial.Contains(",") Then
            ' used if comma delimited list of serial nos
            Dim separator = {","}
            result = TLBatSerial.Split(separator, System.StringSplitOptions.RemoveEmptyEntries)
        Else
            ' used if carriage return delimited
            Dim separator = {vbCrLf, vbLf}
            result = TLBatSerial.Split(separator, System.StringSplitOptions.RemoveEmptyEntries)
        End If
    End Sub


    Public Sub assignSupplierOrDefault(traceableAdjustmentItem As TraceableAdjustmentItem, stkCode As String, TLSupplier As String)
        ' do nothing
    End Sub
    ''' <summary>
    ''' Marks one traceable allocation item per requested serial number and returns True only when
    ''' every number was matched.
    ''' </summary>
    Public Function Trans_SO_DeductSerialItemsOnTrans(sopStandardItemLine As Object, TLQty As Double, ByRef DataErrorText As String) As Boolean
        Dim b As Boolean = False
        Dim SerialNosIn As New ArrayList()
        Dim SerialNos As String()
        Dim serialFoundCount As Long = 0
        SerailNosPutInArray(SerialNos, TLBatSerial)

        For Each serialNo In SerialNos
            SerialNosIn.Add(Trim(serialNo))
        Next

        Dim tla As TraceableSOPAllocationAdjustment
        ' Loaded as in the batch path, so the line's serial items are there to match.
        sopStandardItemLine.TraceableAllocationAdjustment.Populate()
        tla = sopStandardItemLine.TraceableAllocationAdjustment
        Dim ti As TraceableAdjustmentItems
        ti = tla.AdjustmentItems

        Dim ATLItemset As Boolean = False
        Dim I As Sage.Accounting.Stock.TraceableAdjustmentItem
        ' Matching is exact and case-sensitive, and already-selected items are skipped, so a
        ' serial listed twice needs two unselected items with that number. The loop stops once
        ' every request is matched.
        For Each I In ti
            If (SerialNosIn.Contains(I.IdentificationNo) And (I.IsSelected = False)) Then
                SerialNosIn.Remove(I.IdentificationNo)
                I.IsSelected = True
                ATLItemset = True
                serialFoundCount += 1
            End If
            If SerialNosIn.Count = 0 Then Exit For
        Next


        ' Whatever is left was not matched; requesting "S1,S2" when only S1 exists builds "Cannot
        ' find Serial no:S2," before RemoveLastComma is applied.
        If SerialNosIn.Count > 0 Then
            DataErrorText = "Cannot find Serial no:"
            For Each by In SerialNosIn
                DataErrorText = DataErrorText & by & ","
            Next
            Globals.Tools.Text.RemoveLastComma(DataErrorText)
        Else
            b = True
        End If
        Return b
    End Function

    ''' <summary>
    ''' Selects the first unselected allocation item whose number equals TLBatSerial ignoring case,
    ''' and puts the whole TLQty on that single batch.
    ''' </summary>
    Public Function Trans_SO_DeductBatchItemsOnTrans(sopStandardItemLine As Sage.Accounting.SOP.SOPStandardItemLine, TLQty As Double, ByRef DataErrorText As String) As Boolean
        Dim b As Boolean = False

        sopStandardItemLine.TraceableAllocationAdjustment.Populate()
        Dim ATLItemset As Boolean = False
        For Each ti As Sage.Accounting.Stock.TraceableAdjustmentItem In sopStandardItemLine.TraceableAllocationAdjustment.AdjustmentItems
            If (UCase(TLBatSerial) = UCase(ti.IdentificationNo) And (ti.IsSelected = False)) Then
                ti.IsSelected = True
                ATLItemset = True
                ti.Quantity = TLQty
                Exit For
            End If
        Next


        If Not ATLItemset Then
            DataErrorText = "Cannot find Batch No " & TLBatSerial
        Else
            ' Set only after a batch was found, so a failed lookup leaves the activity quantity
            ' untouched.
            sopStandardItemLine.TraceableAllocationAdjustment.ActivityQuantity = TLQty

            b = True
        End If
        Return b
    End Function
    ''' <summary>
    ''' Creates one goods-in item per serial number, each with quantity 1 and the same reference and
    ''' dates.
    ''' </summary>
    Public Sub ADJ_AddSerialItems(stkCode As String, activity As Object, ByRef DataErrorText As String)
        Dim traceableGoodsInAdjustment As TraceableGoodsInAdjustment
        traceableGoodsInAdjustment = activity.TraceableAdjustment

        Dim attachToLink = False
        Dim attachToBatch = False
        Dim showAttributeDlg = False

        Dim traceableAdjustmentItem As TraceableAdjustmentItem
        traceableAdjustmentItem = Nothing


        Dim SerialNos As String()
        SerailNosPutInArray(SerialNos, TLBatSerial)
        ' Stops here when no serials are given, so the attribute step is never
        ' handed an empty item.
        If SerialNos.Length = 0 Then Exit Sub

        For Each serialNo In SerialNos

            traceableAdjustmentItem = traceableGoodsInAdjustment.AdjustmentItems.AddNew

            With traceableAdjustmentItem
                .IdentificationNo = Trim(serialNo)
                .Quantity = 1
                .AdditionalReference = TLBatSerRef
                If TLSellByDate <> DateSerial(1900, 1, 1) Then
                    .SellByDate = TLSellByDate
                End If
                If TLUseByDate <> DateSerial(1900, 1, 1) Then
                    .UseByDate = TLUseByDate
                End If
                assignSupplierOrDefault(traceableAdjustmentItem, stkCode, TLSupplier)

                traceableAdjustmentItem.AddGoodsInItem(attachToLink, attachToBatch, showAttributeDlg)
                ' Runs for each item right after it is added.
                AddTraceableAttributes(traceableAdjustmentItem.TraceableItemObject)

            End With
        Next
    End Sub
    ''' <summary>
    ''' Creates a single goods-in item holding the whole TLQty under the number TLBatSerial.
    ''' </summary>
    Private Sub ADJ_AddBatchItems(stkCode As String, activity As Object, TLQty As Double, ByRef DataErrorText As String)
        Dim traceableGoodsInAdjustment As TraceableGoodsInAdjustment = activity.TraceableAdjustment


        Dim attachToLink = False
        Dim attachToBatch = True
        Dim showAttributeDlg = False

        Dim traceableAdjustmentItem As TraceableAdjustmentItem
        traceableAdjustmentItem = traceableGoodsInAdjustment.AdjustmentItems.AddNew()
        With traceableAdjustmentItem
            .IdentificationNo = TLBatSerial
            .Quantity = TLQty
            .AdditionalReference = TLBatSerRef
            If TLSellByDate <> DateSerial(1900, 1, 1) Then
                .SellByDate = TLSellByDate
            End If
            If TLUseByDate <> DateSerial(1900, 1, 1) Then
                .UseByDate = TLUseByDate
            End If
            assignSupplierOrDefault(traceableAdjustmentItem, stkCode, TLSupplier)

            .AddGoodsInItem(attachToLink, attachToBatch, showAttributeDlg)
            AddTraceableAttributes(.TraceableItemObject)
        End With

    End Sub

    ''' <summary>
    ''' Uses the same matching as Trans_SO_DeductSerialItemsOnTrans but on a stock adjustment;
    ''' success shows only as ActivityQuantity set to TLQty with DataErrorText left unchanged.
    ''' </summary>
    Public Sub ADJ_DeductSerialItemsADJMovement(ADJ As Object, TLQty As Double, ByRef DataErrorText As String)
        Dim SerialNosIn As New ArrayList()
        Dim SerialNos As String()
        Dim serialFoundCount As Long = 0
        SerailNosPutInArray(SerialNos, TLBatSerial)


        For Each serialNo In SerialNos
            SerialNosIn.Add(Trim(serialNo))
        Next
        ADJ.TraceableAdjustment.Populate()
        Dim ATLItemset As Boolean = False
        For Each ti As Sage.Accounting.Stock.TraceableAdjustmentItem In ADJ.TraceableAdjustment.AdjustmentItems
            If (SerialNosIn.Contains(ti.IdentificationNo) And (ti.IsSelected = False)) Then
                SerialNosIn.Remove(ti.IdentificationNo)
                ti.IsSelected = True
                ATLItemset = True
                serialFoundCount += 1
            End If
            If SerialNosIn.Count = 0 Then
                Exit For
            End If
        Next


        If SerialNosIn.Count > 0 Then
            DataErrorText = "Cannot find Serial no:"
            For Each by In SerialNosIn
                DataErrorText = DataErrorText & by & ","
            Next
            Globals.Tools.Text.RemoveLastComma(DataErrorText)
        Else
            ADJ.TraceableAdjustment.ActivityQuantity = TLQty
        End If
    End Sub
    ''' <summary>
    ''' MoveInFlag True books stock in as a new batch item; False deducts from an existing batch.
    ''' The deduct path's Boolean is not returned, so callers see failure only through
    ''' DataErrorText.
    ''' </summary>
    Public Sub ADJ_doBatchItemsADJMovement(stkCode As String, ADJ As Object, TLQty As Double, ByRef DataErrorText As String, MoveInFlag As Boolean)

        If MoveInFlag Then
            ADJ_AddBatchItems(stkCode, ADJ, TLQty, DataErrorText)
        Else
            ADJ_DeductBatchItemsADJMovement(ADJ, TLQty, DataErrorText)
        End If

    End Sub

    ''' <summary>
    ''' Mirrors Trans_SO_DeductBatchItemsOnTrans for stock adjustments: a case-insensitive match on
    ''' the first unselected item, which takes the whole TLQty.
    ''' </summary>
    Private Function ADJ_DeductBatchItemsADJMovement(ADJ As Object, TLQty As Double, ByRef DataErrorText As String) As Boolean
        Dim b As Boolean = False
        ADJ.TraceableAdjustment.Populate()

        Dim ATLItemset As Boolean = False
        For Each ti As Sage.Accounting.Stock.TraceableAdjustmentItem In ADJ.TraceableAdjustment.AdjustmentItems
            If (UCase(TLBatSerial) = UCase(ti.IdentificationNo) And (ti.IsSelected = False)) Then
                ti.IsSelected = True
                ATLItemset = True
                ti.Quantity = TLQty
                Exit For
            End If
        Next
        If Not ATLItemset Then
            DataErrorText = "Cannot find Batch No " & TLBatSerial
        Else
            ADJ.TraceableAdjustment.ActivityQuantity = TLQty
            b = True
        End If
        Return b
    End Function

    ''' <summary>
    ''' Loads the batch attributes for the item's stock item and identification number, fills some
    ''' values, then saves them together with one Update call.
    ''' </summary>
    Private Sub AddTraceableAttributes(traceableItem As Sage.Accounting.Stock.TraceableItem)
        'Write Attributes
        Dim attributeGroup As STKTraceItemBatchAttributeCoordinator
        Dim traceableItemAttribute As STKTraceItemBatchAttribute
        'Set the coordinator for the attributes
        attributeGroup = New STKTraceItemBatchAttributeCoordinator(traceableItem.StockItem, traceableItem.TraceableItem, traceableItem.IdentificationNo, True)

        'Get the collection of STKTraceItemBatchAttribute 's
        For Each traceableItemAttribute In attributeGroup.STKTraceItemBatchAttributes
            ' An attribute titled "Season" is overwritten with "Winter" whatever it held.
            If traceableItemAttribute.Title = "Season" Then
                traceableItemAttribute.Value = "Winter"
            ElseIf traceableItemAttribute.Value Is Nothing OrElse traceableItemAttribute.Value = String.Empty Then
                For Each pgattr As ProductGroupBatchAttribute In attributeGroup.ProductGroup.ProductGroupBatchAttributes
                    If traceableItemAttribute.Title = pgattr.Title Then
                        If pgattr.IsCompulsory = True Then
                            traceableItemAttribute.Value = "Compulsory"
                        End If
                    End If
                Next

            End If
        Next
        attributeGroup.Update()
    End Sub


End Class
