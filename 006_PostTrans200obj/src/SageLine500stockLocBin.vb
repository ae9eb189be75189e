' Caches and searches stock levels by warehouse and bin for the current stock record, and looks up
' stock units of measure. SageLine200stockLocBins reads Globals.acc.curDB.stock.rec into list,
' keyed by counter strings, with idIndex mapping the Sage item keys to those keys.
' LoadLocAndBinRecord and SearchForTyedSoFar read that cache, rebuilding it when the record or
' mode changes. createBinIfNeedBe, getBinObj and the two warehouse lookups query Sage directly and
' skip the cache. SageLine200StockUOM fills the inherited recList with the current record's unit
' names.
Option Strict Off
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports Line = Sage.Accounting.Stock
Imports LineT = Sage.Accounting.Stock
Imports Sage.Accounting
Imports Sage.Common
Imports Sage.ObjectStore
Imports Sage.Common.Data
Imports Sage.Accounting.DBSetup

Public Class SageLine200stockLocBins

    ''' <summary>
    ''' One cached row, holding either a single bin or a whole warehouse. In warehouse mode Bin
    ''' stays empty and LastCost stays 0. Min and Max are set only by LoadWarehouseForStockItem.
    ''' </summary>
    Public Class SageLine200wareBins
        Public WhareHouse As String = ""
        Public Bin As String = ""
        Public free As Double = 0
        Public InStock As Double = 0
        Public LastCost As Decimal = 0
        Public Min As Double = 0
        Public Max As Double = 0
    End Class
    ''' <summary>
    ''' Keys are the counter strings made in LoadRecsIfNeedBe, such as "2", "3", and not warehouse
    ''' codes. SearchForTyedSoFar turns the chosen key back into a row.
    ''' </summary>
    Public list As New Dictionary(Of String, SageLine200wareBins)     'warehouse :  bins
    ''' <summary>
    ''' Maps each BinItem key (bin mode) or WarehouseDbKey (warehouse mode) to the matching key in
    ''' list.
    ''' </summary>
    Dim idIndex As New storeLongIndex
    ''' <summary>
    ''' Clears both caches, so the next lookup reloads from the current stock record.
    ''' SearchForTyedSoFar calls this when the user asks for a refresh.
    ''' </summary>
    Public Sub ResetAllCache()
        list.Clear()
        idIndex.ResetAllCache()
    End Sub


    ''' <summary>
    ''' Removes the default bin from a warehouse item so that only the bins named by the caller
    ''' remain.
    ''' </summary>
    Public Sub deleteUnspecified_Bin(ByVal warehouseItem As LineT.WarehouseItem)
        'when creating a stock item with bins, an Unspecified bin is created, so delete it
        For Each obj As LineT.BinItem In warehouseItem.Bins
            ' The match is exact and case-sensitive, so "unspecified" would not be removed.
            If obj.BinName = "Unspecified" Then
                obj.Delete()
                ' Stops after the first match, so at most one bin is removed and the loop does not
                ' go on over the collection it just changed.
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns True when the bin already exists or has been created, and False with DataErrorText
    ''' filled in otherwise. The user may be asked first, unless the question was ignored earlier.
    ''' Because getBinObj filters on the current stock record's item key, that record should be the
    ''' item named by StCode.
    ''' </summary>
    Public Function createBinIfNeedBe(ByVal StCode As String, ByVal warehouse As String, ByVal BinName As String, ByRef DataErrorText As String, Optional ByVal TLBinAllocPriP As Long = 0, Optional ByVal setAsPrimary As Boolean = False) As Boolean
        Dim rv As Boolean = False

        'does the stock item have this bin
        Dim StockitemObj As LineT.StockItem = Nothing
        StockitemObj = Globals.acc.curDB.stock.getObjByCode(StCode, False)
        If Not IsNothing(StockitemObj) Then
            'form wareHouseItem dbkey
            Dim WharehouseItemDbKey As Long = 0
            Dim binObj As LineT.BinItem
            ' An empty warehouse leaves the key at 0, so the check below returns False with a
            ' "Cannot find location" message.
            If warehouse <> "" Then
                Dim WarehouseItem As LineT.WarehouseItem = Globals.acc.curDB.stock.lookup.location.getStkWhareouseItemObjByName(StockitemObj, warehouse)   'Warehouse IS the location in 500
                If IsNothing(WarehouseItem) Then
                    DataErrorText = "Cannot find location '" & warehouse & "'"
                    rv = False
                    Return rv
                End If
                WharehouseItemDbKey = WarehouseItem.WarehouseItem
            End If
            ' A key of 0 can also come from a warehouse item whose own key is 0. Both cases give
            ' the same error.
            If WharehouseItemDbKey = 0 Then
                DataErrorText = "Cannot find location '" & warehouse & "'"
                rv = False
            Else
                ' An existing bin skips creation completely and falls through to rv = True.
                binObj = getBinObj(WharehouseItemDbKey, BinName)
                If IsNothing(binObj) Then
                    'check if they want to create new bin
                    Dim location As LineT.Warehouse = Globals.acc.curDB.stock.lookup.location.getObjByCode(warehouse)    'notice becuase we are doing a sage200/500 mapping 200 location = 500 warehouse'
                    If IsNothing(location) Then
                        DataErrorText = "Cannot find location '" & warehouse & "'"
                        rv = False
                        Return rv
                    End If
                    ' Once ProceedAlways or ProceedThisImport has been chosen, isIgnored lets
                    ' later calls create bins without asking. The status window is hidden only
                    ' while the question is shown.
                    If Globals.acc.exceptionHandler.isIgnored("createBinIfNeedBe") = False Then
                        Globals.windowManager.frmStatusTempHide()
                        Dim question = Globals.acc.exceptionHandler.AskAboutException("Create new Bin for stock '" & StCode & "' location '" & warehouse & "' Bin '" & BinName & "' ?", "", "Create new Bin", True)
                        Globals.windowManager.frmStatusTempShowAgain()
                        ' Only CancelAll aborts. Proceed, the two "always" answers and any other
                        ' response all go on to create the bin.
                        Select Case question
                            Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                Return False
                            Case zsage200exceptionHandler.exceptionQresponse.Proceed
                            Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                Globals.acc.exceptionHandler.AddAllImport("createBinIfNeedBe")
                            Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                Globals.acc.exceptionHandler.AddThisImport("createBinIfNeedBe")
                        End Select
                    End If

                    ' CLng(True) is -1 and CLng(False) is 0, so the primary flag reaches
                    ' AddLocation as -1 or 0.
                    binObj = StockitemObj.AddLocation(BinName, location, CLng(setAsPrimary))       'Warehouse IS the location in 500
                    If IsNothing(binObj) Then
                        DataErrorText = "Cannot find location '" & warehouse & "'"
                        rv = False
                        Return rv
                    End If
                    ' A priority of 0 or less keeps whatever AddLocation set and saves a second
                    ' Update call.
                    If TLBinAllocPriP > 0 Then
                        binObj.AllocationPriority = TLBinAllocPriP
                        binObj.Update()
                    End If
                    location = Nothing
                End If
                StockitemObj = Nothing
                rv = True
            End If
        Else
            DataErrorText = "createBinIfNeedBe : Cannot find stock item '" & StCode & "'"
            rv = False
        End If
        Return rv
    End Function

    ''' <summary>
    ''' Finds a bin by name inside one warehouse item. It also filters on the current stock record's
    ''' item key. Any exception in building the query or in Find returns Nothing, as if the bin were
    ''' not there.
    ''' </summary>
    Public Function getBinObj(ByVal WharehouseItemDbKey As Long, ByVal BinName As String) As LineT.BinItem
        Dim PoBins As New LineT.BinItems      'Warehouse IS the location in 500'
        Try
            Dim wareHouseFilter As New Filter
            wareHouseFilter.Name = "BinName"
            wareHouseFilter.FilterOperator = FilterOperator.Equals
            wareHouseFilter.Value = BinName
            PoBins.Query.Filters.Add(wareHouseFilter)
            Dim wareHouseFilter2 As New Filter   'dbkey
            wareHouseFilter2.Name = "WarehouseItemDbKey"
            wareHouseFilter2.FilterOperator = FilterOperator.Equals
            wareHouseFilter2.Value = WharehouseItemDbKey
            PoBins.Query.Filters.Add(wareHouseFilter2)

            Dim wareHouseFilter3 As New Filter   'dbkey
            wareHouseFilter3.Name = "ItemDbKey"
            wareHouseFilter3.FilterOperator = FilterOperator.Equals
            ' This comes from Globals.acc.curDB.stock.rec and not from a parameter, so the bin
            ' found depends on which stock record is current.
            wareHouseFilter3.Value = Globals.acc.curDB.stock.rec.Item
            PoBins.Query.Filters.Add(wareHouseFilter3)
            PoBins.Find()
            ' With no rows this gives Nothing, which callers treat as "bin not found".
            Return PoBins.First
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a short text of stock figures for one stock item in one warehouse, such as "
    ''' Free:&lt;n&gt; In:&lt;n&gt;". Each part starts with a space and is formatted with the system
    ''' stock quantity mask. An unknown item/warehouse pair gives "". FreeStockLevel is written only
    ''' when SW_showFreeStock is True. Otherwise the caller's value is left as it was.
    ''' </summary>
    Public Function GetLocationsStockLevelDesc(ByVal stockDbKey As Long, ByVal WharehouseNameDbKey As Long, ByRef FreeStockLevel As Double, Optional SW_showFreeStock As Boolean = False, Optional SW_showInStock As Boolean = False, Optional SW_showQtyOnOrder As Boolean = False) As String
        Dim rVal As String = ""

        'get the location'
        Dim LocationObj As LineT.WarehouseItem
        Dim warehouseItemViews As New LineT.Views.StockItemWarehouseViews

        warehouseItemViews.Query.Filters.Add(New Sage.ObjectStore.Filter("Item", stockDbKey))
        warehouseItemViews.Query.Filters.Add(New Sage.ObjectStore.Filter("WarehouseKey", WharehouseNameDbKey))
        warehouseItemViews.Find()
        LocationObj = Nothing
        Dim warehouseItemView As LineT.Views.StockItemWarehouseView = warehouseItemViews.First
        If Not IsNothing(warehouseItemView) Then
            LocationObj = warehouseItemView.WarehouseItem      'Warehouse
            Dim Found As SageLine200wareBins = Nothing
            If Not IsNothing(LocationObj) Then
                'get the level'
                Dim StkLevel As String = ""
                ' Free is computed by the location lookup's CalcFree, not read from a field.
                If SW_showFreeStock Then
                    FreeStockLevel = Globals.acc.curDB.stock.lookup.location.CalcFree(LocationObj)
                    StkLevel = " Free:" & Format(FreeStockLevel, Globals.acc.curDB.sysSettings.DP_StockQtyMask)
                End If
                If SW_showInStock Then
                    StkLevel &= " In:" & Format(LocationObj.ConfirmedQtyInStock + LocationObj.UnconfirmedQtyInStock, Globals.acc.curDB.sysSettings.DP_StockQtyMask)
                End If
                If SW_showQtyOnOrder Then
                    ' A zero on-order quantity is left out even when asked for, so " OnOrd:"
                    ' appears only for nonzero amounts.
                    If LocationObj.QuantityOnPOPOrder <> 0 Then
                        StkLevel &= " OnOrd:" & Format(LocationObj.QuantityOnPOPOrder, Globals.acc.curDB.sysSettings.DP_StockQtyMask)
                    End If
                End If

                rVal = StkLevel
            Else
            End If
        Else
        End If

        Return rVal
    End Function

    '' this will load a location and bin record
    Public Function LoadLocAndBinRecord(ByVal warehouse As String, ByVal Bin As String) As SageLine200wareBins
        ' Looks up a cached bin row for a warehouse, reloading the cache in bin mode. With a bin
        ' name it returns the first case-insensitive match. With an empty bin name it returns a
        ' row only if the warehouse has exactly one bin. For example, a warehouse with bins A1 and
        ' B2 gives matchCount 2 and returns Nothing.
        Dim rVal As SageLine200wareBins = Nothing
        LoadRecsIfNeedBe(True)
        Dim matchCount As Long = 0
        Dim matchkey As String = ""

        For Each xx In list
            ' Cached warehouse codes are stored uppercase, so only the argument needs UCase.
            If xx.Value.WhareHouse = UCase(warehouse) Then
                If Bin = "" Then
                    matchCount += 1
                    matchkey = xx.Key
                Else
                    If UCase(xx.Value.Bin) = UCase(Bin) Then
                        rVal = xx.Value
                        Exit For
                    End If
                End If
            End If
        Next
        ' matchCount stays 0 whenever Bin was given, so this applies only to the empty-bin search.
        If matchCount = 1 Then
            rVal = list(matchkey)
        End If
        Return rVal
    End Function

    ''' <summary>
    ''' Builds a new warehouse-level row straight from Sage for the given item, without touching
    ''' list or idIndex. Bin and LastCost are left at their defaults. An unknown warehouse name or
    ''' an item not stocked there returns Nothing.
    ''' </summary>
    Public Function LoadWarehouseForStockItem(ByVal Warehouse As String, ByVal stockItem As Sage.Accounting.Stock.StockItem) As SageLine200wareBins
        'get the Warehouse
        Dim LocationObj As LineT.WarehouseItem
        Dim warehouseNameDbKey As Long = Globals.acc.curDB.stock.lookup.location.GetIDByName(Warehouse)

        ' because when we added a warehouse than we need to add a few fields to it, otherwise it doesnt read the fields back
        Dim warehouseItemView As New LineT.Views.StockItemWarehouseViews
        warehouseItemView.Query.Filters.Add(New Sage.ObjectStore.Filter("Item", stockItem))
        warehouseItemView.Query.Filters.Add(New Sage.ObjectStore.Filter("WarehouseKey", warehouseNameDbKey))
        warehouseItemView.Find()
        LocationObj = Nothing
        Dim warehouseItem As LineT.Views.StockItemWarehouseView = warehouseItemView.First
        If Not IsNothing(warehouseItem) Then
            LocationObj = warehouseItem.WarehouseItem      'Warehouse
            If Not IsNothing(LocationObj) Then
                'exists in warehouse'
                Dim warehousebin As New SageLine200wareBins
                warehousebin.WhareHouse = Warehouse
                ' In stock counts both confirmed and unconfirmed quantities, the same way as the
                ' cache and GetLocationsStockLevelDesc.
                warehousebin.InStock = LocationObj.ConfirmedQtyInStock + LocationObj.UnconfirmedQtyInStock
                warehousebin.free = Globals.acc.curDB.stock.lookup.location.CalcFree(LocationObj)
                warehousebin.Min = LocationObj.MinimumLevel
                warehousebin.Max = LocationObj.MaximumLevel
                Return warehousebin
            End If
            Return Nothing
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Fills list from the current stock record, with one row per bin when LoadBinsFlg is True and
    ''' one row per warehouse otherwise. The static locals keep the last mode and stock code between
    ''' calls, so the list is rebuilt only when either one changes or the list is empty.
    ''' </summary>
    Private Sub LoadRecsIfNeedBe(ByVal LoadBinsFlg As Boolean)
        Static HaveValueBeenStoredFLG As Boolean = False
        Static LastStockItemCode As String = ""
        Dim StockCode As String = Globals.acc.curDB.stock.rec.Code
        ' Bin rows and warehouse rows must never mix in list, so changing mode forces a reload.
        If Not HaveValueBeenStoredFLG = LoadBinsFlg Then
            list.Clear()         'this is if debuging and changing in midflight'
        End If
        ' Moving to another stock record drops the previous item's rows.
        If StockCode <> LastStockItemCode Then
            list.Clear()         'reset
        End If
        HaveValueBeenStoredFLG = LoadBinsFlg
        ' When neither check cleared the list, the cached rows are reused as they are.
        If list.Count > 0 Then Exit Sub
        LastStockItemCode = StockCode

        If Globals.DebugTimings Then Globals.LogStart()
        Dim counter As Long = 1

        ' Codes are uppercased here. That is what LoadLocAndBinRecord and the typed-text search
        ' expect.
        For Each WareHouseObj As Sage.Accounting.Stock.WarehouseItem In Globals.acc.curDB.stock.rec.Warehouses
            Dim WarehouseCode As String = Globals.acc.curDB.stock.lookup.location.GetCodeByID(WareHouseObj.WarehouseDbKey)
            ' In bin mode the quantities come from the bin-level CalcInStock and CalcFree, not
            ' from the warehouse item.
            If LoadBinsFlg Then
                For Each warehousebino As Sage.Accounting.Stock.BinItem In WareHouseObj.Bins
                    Dim warehousebin As New SageLine200wareBins
                    With warehousebin
                        .WhareHouse = UCase(WarehouseCode)
                        .Bin = warehousebino.BinName
                        Dim InStock As Double = Globals.acc.curDB.stock.lookup.location.bins.CalcInStock(warehousebino)
                        .InStock = InStock        'same as qty in stock
                        .free = Globals.acc.curDB.stock.lookup.location.bins.CalcFree(warehousebino)
                        .LastCost = warehousebino.LastCostPrice
                    End With

                    ' The counter is increased before the add, so bin keys start at "2". Warehouse
                    ' keys, below, start at "1".
                    counter += 1
                    list.Add(CStr(counter), warehousebin)
                    idIndex.add(warehousebino.BinItem, CStr(counter))      'only done for this object (not wareHouseObj)

                Next

            Else
                ' A warehouse row has no bin name, so the search shows an empty Bin column for it.
                Dim warehousebin As New SageLine200wareBins
                With warehousebin
                    .WhareHouse = UCase(WarehouseCode)
                    .InStock = WareHouseObj.ConfirmedQtyInStock + WareHouseObj.UnconfirmedQtyInStock        'same as qty in stock
                    .free = Globals.acc.curDB.stock.lookup.location.CalcFree(WareHouseObj)
                End With
                list.Add(CStr(counter), warehousebin)
                idIndex.add(WareHouseObj.WarehouseDbKey, CStr(counter))
                ' The counter is increased after the add here, so the first warehouse gets key
                ' "1".
                counter += 1
            End If
        Next

        If Globals.DebugTimings Then Globals.LogEnd("Load Bins:" & CStr(counter), False)
    End Sub
    ''' <summary>
    ''' Lets the user pick a cached bin or warehouse row that matches the typed text, and returns
    ''' that row or Nothing. A single match is returned without showing a list. Several matches open
    ''' a dialog, whose refresh button clears the cache and runs the search again.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, ByVal LoadBinsFlg As Boolean, Optional ByVal FilterBinBywarehouse As String = "") As SageLine200wareBins
        Dim rVal As SageLine200wareBins = Nothing
        Dim IncludeAllSW As Boolean = False
        Dim NameSearchSW As Boolean = False
        Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, IncludeAllSW, NameSearchSW)

        ' ShouldDoAFullNameSearch may set IncludeAllSW. Without it, empty text returns Nothing at
        ' once.
        If TyedSoFar = "" And Not IncludeAllSW Then
            Exit Function
        End If
        Dim DisplayListfrm As frmDisplayList2Col
        Dim result As Long
        ' Each pass reloads the cache and builds a new dialog. Only the refresh path goes round
        ' again, and every other outcome leaves the loop through Exit Do.
        Do While True      'used for refresh
            LoadRecsIfNeedBe(LoadBinsFlg)
            DisplayListfrm = New frmDisplayList2Col
            DisplayListfrm.ListViewBox.Items.Clear()

            Dim RetText1 As String = ""
            Dim RetText2 As String = ""
            Dim matchCount As Long = 0
            Dim matchStr As String = ""
            Dim Leng = Len(TyedSoFar)
            Dim TypedSoFarU = UCase(TyedSoFar)


            For Each xx In list
                'now search entire box
                Dim RecText1 As String = ""
                Dim RecText2 As String = ""
                Dim IncludeRecFLG As Boolean = False

                ' RecText1 is filled but never shown. The list item text and the returned code
                ' both come from RecText2, the cache key.
                If LoadBinsFlg Then
                    RecText2 = xx.Key
                    If IncludeAllSW Then
                        'full name search
                        IncludeRecFLG = True
                    Else
                        RecText1 = xx.Key
                        ' This is a prefix match on the warehouse code or the bin name, ignoring
                        ' case. For example, typing "ma" matches warehouse MAIN and also bin MA3
                        ' in warehouse STORE.
                        If Left(xx.Value.WhareHouse, Leng) = TypedSoFarU Or xx.Value.WhareHouse = TypedSoFarU _
                            Or UCase(Left(xx.Value.Bin, Leng)) = TypedSoFarU Or UCase(xx.Value.Bin) = TypedSoFarU Then
                            IncludeRecFLG = True

                        End If
                    End If


                Else
                    RecText2 = xx.Key
                    If IncludeAllSW Then
                        'full name search
                        IncludeRecFLG = True
                    Else
                        RecText1 = xx.Key
                        If Left(xx.Value.WhareHouse, Leng) = TypedSoFarU Or xx.Value.WhareHouse = TypedSoFarU Then
                            IncludeRecFLG = True

                        End If
                    End If

                End If
                ' The comparison is exact against the uppercase cached code, so
                ' FilterBinBywarehouse must be passed in uppercase to match.
                If FilterBinBywarehouse <> "" Then
                    If IncludeRecFLG = True Then
                        If Not FilterBinBywarehouse = xx.Value.WhareHouse Then
                            IncludeRecFLG = False
                        End If
                    End If
                Else
                End If
                If IncludeRecFLG = True Then
                    If matchCount = 0 Then matchStr = RecText2
                    Dim lstitem As ListViewItem = New ListViewItem
                    lstitem.Text = RecText2
                    lstitem.SubItems.Add(xx.Value.WhareHouse)
                    lstitem.SubItems.Add(xx.Value.Bin)
                    lstitem.SubItems.Add(xx.Value.free)
                    lstitem.SubItems.Add(xx.Value.InStock)
                    If matchCount = 0 Then lstitem.Selected = True
                    DisplayListfrm.ListViewBox.Items.Add(lstitem)
                    matchCount += 1
                End If
            Next

            'now process if just 1 item found
            result = 0
            ' matchStr holds the first matched key, so a lone match such as "3" becomes result 3
            ' with no dialog.
            If matchCount = 1 Then

                result = CLng(matchStr)
                Exit Do
            ElseIf matchCount > 0 Then
                DisplayListfrm.Text = WindowTitle
                DisplayListfrm.enableRefresh()
                ' A width of 0 hides the key column, but ret_Code can still read it back.
                DisplayListfrm.SetColWidth(0, "Code", 0)
                DisplayListfrm.SetColWidth(1, "Warehouse", 100)
                DisplayListfrm.SetColWidth(2, "Bin", 100)
                DisplayListfrm.SetColWidth(3, "Free", 40)
                DisplayListfrm.SetColWidth(4, "In", 40)

                Dim resp = DisplayListfrm.ShowDialog()
                ' A dialog closed without OK leaves result at 0, which returns Nothing below.
                If DisplayListfrm.retRefresh = False Then
                    If DisplayListfrm.retOk Then
                        result = DisplayListfrm.ret_Code
                    End If
                    Exit Do
                Else      'its true we hit a refresh
                    DisplayListfrm.Dispose()
                    ' Clearing the cache makes the next pass reload it from Sage, so the figures
                    ' shown are current.
                    ResetAllCache()
                End If
            Else
                Exit Do
            End If
        Loop       'this is for the refresh one'

        If Not IsNothing(DisplayListfrm) Then DisplayListfrm.Dispose()
        DisplayListfrm = Nothing

        ' A result of 0, or a key no longer in list, returns Nothing.
        If result > 0 Then
            If list.ContainsKey(CStr(result)) Then
                rVal = list.Item(CStr(result))
            End If
        End If

        Return rVal

    End Function

End Class


'''''Class well do mmore than stock codes so....
Public Class SageLine200StockUOM
    Inherits SageLine50_CommonSearch1
    ''' <summary>
    ''' The item key of the stock record last loaded into recList, used to decide when to reload.
    ''' </summary>
    Dim LastStockDbKey As Long = 0
    ''' <summary>
    ''' Returns the item's stock-type unit with exactly this name, or Nothing when there is none.
    ''' </summary>
    Public Function StockItemGetUOMbyName(ByVal stockItemUnitName As String, ByVal stockItem As Sage.Accounting.Stock.StockItem) As LineT.StockItemUnit
        Dim rlst As LineT.StockItemUnit = Nothing
        Dim stockItemUnitViews As New LineT.Views.StockItemUnitViews
        stockItemUnitViews.Query.Filters.Add(New Sage.ObjectStore.Filter("ItemID", stockItem))
        stockItemUnitViews.Query.Filters.Add(New Sage.ObjectStore.Filter("UnitOfMeasureTypeID", Sage.Accounting.Stock.UnitTypeEnum.Stock))
        stockItemUnitViews.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", stockItemUnitName))
        stockItemUnitViews.Find()
        If Not IsNothing(stockItemUnitViews.First) Then
            rlst = stockItemUnitViews.First.StockItemUnit
        End If

        Return rlst

    End Function

    ''' <summary>
    ''' Loads the item by code through a new StockItems collection and returns the name of its first
    ''' unit. An unknown code, or an item with no units, returns "".
    ''' </summary>
    Public Function StockItemGetUOMname(ByVal stkCode As String) As String
        Dim ret As String = ""
        Dim stockItems As New Line.StockItems
        Dim stockItem As Sage.Accounting.Stock.StockItem = stockItems.Item(stkCode)
        If IsNothing(stockItem) Then Return ret
        ' Only the first unit in the item's Units order is used.
        For Each stockItemUnit As Sage.Accounting.Stock.StockItemUnit In stockItem.Units
            ret = stockItemUnit.UnitName    'only returns one anyway'
            Exit For
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Rebuilds recList when the current stock record's item key changes. With the same key it
    ''' reloads only if recList is empty.
    ''' </summary>
    Public Overrides Sub LoadRecsIfNeedBe()
        If LastStockDbKey = Globals.acc.curDB.stock.rec.Item Then
            If recList.Count > 0 Then Exit Sub
        Else
            LastStockDbKey = Globals.acc.curDB.stock.rec.Item
        End If

        recList.Clear()           'reset
        CodeName = "Stock UOM"

        If Globals.DebugTimings Then Globals.LogStart()
        Dim counter As Long = 0
        ' Units with a blank name are skipped, but they still add to counter, so the logged count
        ' covers every unit.
        For Each StockUomObj As Sage.Accounting.Stock.StockItemUnit In Globals.acc.curDB.stock.rec.Units
            Dim pKey As String = StockUomObj.UnitName
            If pKey <> "" Then
                ' Units sharing a name appear once in recList, with the name used as both key and
                ' value.
                If Not recList.ContainsKey(pKey) Then
                    recList.Add(pKey, pKey)
                End If

                ' Each unit's key is indexed, even when its name is a duplicate, so several unit
                ' keys can point to the same name.
                idIndex.add(StockUomObj.StockItemUnit, pKey)

            End If
            ' The counter starts at 0 and is only logged, so it equals the number of units on the
            ' record.
            counter += 1
        Next

        If Globals.DebugTimings Then Globals.LogEnd("Stock UOM:" & CStr(counter), False)


    End Sub
End Class
