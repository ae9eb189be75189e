' Wraps Sage 200 stock items behind one current record, rec, which most methods load through the
' private GetRecord and then read from. Lookups by code or by key reuse rec when it already holds
' the requested item, so repeated calls for the same item skip the query. ResetAllCache and
' ResetCacheSoft clear rec and the nested helpers' caches. Once rec is loaded, callers can ask for
' its cost price, band price, supplier prices, nominal codes and a text summary of warehouse and
' bin levels. The search methods build a filtered StockItems query sorted by code from typed text,
' return a single match directly and otherwise show a pick list. Warehouse, supplier, currency and
' ledger lookups go through the shared acc.curDB object.
Imports System.Text
Imports Sage.Common.Data.Model
Imports Sage.Common.Utilities
Imports System.ComponentModel
Imports Sage.Accounting.Financials
Imports Sage.Common
Imports Sage.ObjectStore
Imports Sage.ObjectStore.Builder
Imports Sage.Common.Utilities.TypeNameResolver
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses

Public Class SageLine200stock
    ''' <summary>
    ''' The single stock-level window that showStockLevels reuses and ResetAllCache hides and drops.
    ''' </summary>
    Dim frmShowStockLevelWindow As frmShowStockLevel

    ''' <summary>
    ''' The current stock item, filled by GetRecord and read by most other methods, which expect it
    ''' to be loaded first. It is Nothing before the first lookup and after a reset.
    ''' </summary>
    Public rec As Sage.Accounting.Stock.StockItem
    Public defaults As New SageLine200Def
    Public lookup As New Sage200stocklookupClass
    Public StockUOM As New SageLine200StockUOM
    Public StockLocBins As New SageLine200stockLocBins
    ''' <summary>
    ''' Filled by StockItemGetNoms, which creates it on first use and reuses it afterwards.
    ''' </summary>
    Public LastStockRec As LastStockRecord
    Public TraceableItems As New SageLine200traceableItems

    ''' <summary>
    ''' Lazily caches four stock setting flags. The first getter call reads them from the first
    ''' StockSettings row, and later calls return the stored values until a reset clears
    ''' hasBeenRead.
    ''' </summary>
    Public Class SageLine200Def
        Private _UseMultipleLocations As Boolean = False
        Private _UseLandedCosts As Boolean = False
        Private _UsesDynamicFields As Boolean = False
        Private _UseSearchCategories As Boolean = False

        ''' <summary>
        ''' Set by read. While it is False, the next getter call reloads all four flags.
        ''' </summary>
        Dim hasBeenRead As Boolean = False

        Public Sub ResetAllCache()
            hasBeenRead = False
        End Sub
        Public Function UseMultipleLocations() As Boolean
            If Not hasBeenRead Then read()
            Return _UseMultipleLocations
        End Function
        Public Function UseLandedCosts() As Boolean
            If Not hasBeenRead Then read()
            Return _UseLandedCosts
        End Function
        Public Function UsesDynamicFields() As Boolean
            If Not hasBeenRead Then read()
            Return _UsesDynamicFields
        End Function
        Public Function UseSearchCategories() As Boolean
            If Not hasBeenRead Then read()
            Return _UseSearchCategories
        End Function

        ''' <summary>
        ''' Reads all four flags from the same settings row in one pass, so they always match each
        ''' other. GetRecord also calls this on every lookup, which refreshes the flags whatever
        ''' hasBeenRead says.
        ''' </summary>
        Public Sub read()
            Dim x As New Sage.Accounting.Stock.StockSettings
            _UseMultipleLocations = x(0).UseMultipleLocations
            _UseLandedCosts = x(0).UseLandedCosts
            _UsesDynamicFields = x(0).UsesDynamicFields
            _UseSearchCategories = x(0).UseSearchCategories
            hasBeenRead = True
        End Sub
        ''' <summary>
        ''' Has the same effect as ResetAllCache here: the flags reload on the next getter call.
        ''' </summary>
        Public Sub ResetCacheSoft()
            hasBeenRead = False
        End Sub
    End Class
    ''' <summary>
    ''' Full reset: clears the lookup, unit-of-measure, settings and traceable-item caches and the
    ''' current record, then hides and drops the stock-level window. On Error Resume Next comes
    ''' after the cache resets, so it covers only the window steps; a failure while hiding the form
    ''' does not reach the caller.
    ''' </summary>
    Public Sub ResetAllCache()
        lookup.ResetAllCache()
        StockUOM.ResetAllCache()
        defaults.ResetAllCache()
        TraceableItems.ResetAllCache()
        rec = Nothing
        On Error Resume Next
        If Not IsNothing(frmShowStockLevelWindow) Then
            frmShowStockLevelWindow.Hide()
            frmShowStockLevelWindow = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Lighter reset that clears only the settings flags and the current record, so the lookup and
    ''' unit-of-measure caches survive.
    ''' </summary>
    Public Sub ResetCacheSoft()
        defaults.ResetCacheSoft()
        rec = Nothing
    End Sub
    ''' <summary>
    ''' Builds a new window when none exists or the last one has been disposed, as happens when the
    ''' user closes it. The window is shown first and then loads the levels for StkCode.
    ''' </summary>
    Public Sub showStockLevels(StkCode As String)
        If IsNothing(frmShowStockLevelWindow) Then frmShowStockLevelWindow = New frmShowStockLevel
        If frmShowStockLevelWindow.IsDisposed Then frmShowStockLevelWindow = New frmShowStockLevel
        With frmShowStockLevelWindow
            .Show()
            .GetStock(StkCode)
        End With
    End Sub
    ''' <summary>
    ''' An empty code returns False at once, with no query, and leaves rec unchanged. Otherwise the
    ''' lookup runs by code with key 0.
    ''' </summary>
    Public Function GetRecord(ByVal Code As String, Optional forceReRead As Boolean = False) As Boolean
        If Code = "" Then Return False Else Return GetRecord(Code, 0, forceReRead)
    End Function
    ''' <summary>
    ''' A key of 0 returns False at once. Otherwise the lookup runs by key with an empty code.
    ''' </summary>
    Public Function GetRecord(ByVal Key As Long, Optional forceReRead As Boolean = False) As Boolean
        If Key = 0 Then Return False Else Return GetRecord("", Key, forceReRead)
    End Function

    ''' <summary>
    ''' this will return the currently set cost price for stock
    ''' If the costing method is FIFO/LIFO then it gets the FIFO cost unless a warehouse/bin reference is passed in
    ''' If it is Specific Costing, then the cost price is held against the specific serial/batch stored on the Warehouse/Bin line item
    ''' </summary>
    ''' <param name="TLCostPriceCurrencyCode"></param>
    ''' <param name="TLWarehouse">the warehouse refernce</param>
    ''' <param name="BinName">the bin location reference - only required if warehouse is specific costing batch/seriel specific</param>
    ''' <param name="SerialBatchCode">the batch code - this is required if the warehouse Bin is passed in and it is a bin per serial/batch costing type</param>
    ''' <returns></returns>
    Public Function StockItemCalcCostPrice(ByVal TLCostPriceCurrencyCode As String, Optional ByVal TLWarehouse As String = "", Optional BinName As String = "", Optional ByVal SerialBatchCode As String = "") As Double
        ' Reads rec.Code before anything else, so rec must already be loaded by a GetRecord call;
        ' the item code is written to a log file.
        Tools.logs.LogToActualFile("C:\test.log", rec.Code, "", "", "", "", "", "", "", "", "", "", 1024000)
        Dim TLCostPriceInCurr As Double = 0
        ' These static locals keep the last warehouse name and its ID between calls. When the same
        ' name comes again, the location lookup is skipped and the stored ID is reused.
        Static WarehouseName As String = ""
        Static Warehouse As Long = 0
        If TLWarehouse <> "" Then
            If TLWarehouse <> WarehouseName Then
                'need to find the warehouse ID for this
                Warehouse = acc.curDB.stock.lookup.location.GetIDByName(TLWarehouse)
                WarehouseName = TLWarehouse
            End If
        Else
            ' With no warehouse given the ID is 0, which the average-cost branch treats as any
            ' warehouse.
            Warehouse = 0
        End If
        With rec

            ' The branch follows the item's costing method: FIFO and batch or individually
            ' specific use the cost of sale, average cost walks the buying prices, and standard
            ' cost uses the stored standard cost. Any other method leaves the price at 0. Only the
            ' average-cost branch looks at the warehouse.
            Select Case .CostingMethod
                Case Sage.Accounting.Stock.CostingMethodTypeEnum.FIFO, Sage.Accounting.Stock.CostingMethodTypeEnum.BatchOrIndividuallySpecific
                    TLCostPriceInCurr = Convert.ToDouble(.GetCostOfSale())
                Case Sage.Accounting.Stock.CostingMethodTypeEnum.AverageCost
                    Try
                        ' Every movement balance is visited and each match overwrites the last, so
                        ' the final matching balance gives the cost. With no warehouse given, that
                        ' is the last balance across all buying prices. An error that stops the
                        ' walk is passed on to the caller.
                        For Each r As Sage.Accounting.Stock.StockItemBuyingPrice In .Holding.BuyingPrices
                            If r.MovementBuyingPrices.Count > 0 Then
                                For Each mbp As Sage.Accounting.Stock.MovementBuyingPrice In r.MovementBuyingPrices
                                    ' Example: balances at warehouses 3 and then 7, with costs
                                    ' 4.50 and 5.00. With Warehouse 0 the result is 5.00, the last
                                    ' one visited; with Warehouse 3 it is 4.50.
                                    If Warehouse = 0 Then
                                        With mbp.MovementBalance
                                            TLCostPriceInCurr = Convert.ToDouble(.CostPrice)
                                        End With
                                    Else
                                        'specific warehouse cost price is being asked for
                                        If Warehouse = mbp.MovementBalance.Warehouse Then
                                            With mbp.MovementBalance
                                                TLCostPriceInCurr = Convert.ToDouble(.CostPrice)
                                            End With
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Catch ex As Exception
                        Throw

                    End Try

                Case Sage.Accounting.Stock.CostingMethodTypeEnum.StandardCost
                    TLCostPriceInCurr = Convert.ToDouble(.StandardCost)

            End Select
        End With

        ' The chosen cost goes through the shared currency converter with the requested currency
        ' code, so the caller gets that converter's figure, not the raw item cost.
        Return acc.curDB.currency.convert(TLCostPriceInCurr, TLCostPriceCurrencyCode, "")
    End Function
    ''' <summary>
    ''' Holds the nominal accounts of the last item read by StockItemGetNoms, each as a database key
    ''' plus a display string.
    ''' </summary>
    Public Class LastStockRecord
        Public code As String = ""
        Public Name As String = ""
        Public Description As String = ""
        Public DbKey As Long = 0
        Public NomStock As String = ""
        Public NomStockDbKey As Long = 0
        Public NomRevenue As String = ""
        Public NomRevenueDbKey As Long = 0
        Public NomIssues As String = ""
        Public NomIssuesDbKey As Long = 0
        Public NomAccruedReceipts As String = ""
        Public NomAccruedReceiptsDbKey As Long = 0
    End Class
    ''' <summary>
    ''' Copies each nominal code of rec into LastStockRec by usage type, storing the key and the
    ''' text that the ledger lookup returns for it. LastStockRec is reused, so usage types the item
    ''' lacks keep the values from an earlier item. The code, name, description and key fields are
    ''' not set here. When no item is loaded it returns False and leaves the fields alone.
    ''' </summary>
    Public Function StockItemGetNoms() As Boolean
        If IsNothing(LastStockRec) Then LastStockRec = New LastStockRecord
        If Not IsNothing(rec) Then
            For Each ing As Sage.Accounting.Stock.StockItemNominalCode In rec.NominalCodes
                Select Case ing.NominalUsageType
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.StockAsset
                        LastStockRec.NomStockDbKey = ing.NominalCodeDbKey
                        LastStockRec.NomStock = acc.curDB.gl.GetCodeAndNameByID(LastStockRec.NomStockDbKey)
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.Revenue
                        LastStockRec.NomRevenueDbKey = ing.NominalCodeDbKey
                        LastStockRec.NomRevenue = acc.curDB.gl.GetCodeAndNameByID(LastStockRec.NomRevenueDbKey)
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.CostOfSales
                        LastStockRec.NomIssuesDbKey = ing.NominalCodeDbKey
                        LastStockRec.NomIssues = acc.curDB.gl.GetCodeAndNameByID(LastStockRec.NomIssuesDbKey)
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.AccruedReceipts
                        LastStockRec.NomAccruedReceiptsDbKey = ing.NominalCodeDbKey
                        LastStockRec.NomAccruedReceipts = acc.curDB.gl.GetCodeAndNameByID(LastStockRec.NomAccruedReceiptsDbKey)
                End Select
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the loaded item or Nothing. A successful call also leaves the item in rec.
    ''' </summary>
    Public Function getObjByCode(ByVal code As String, Optional forceReRead As Boolean = False) As Sage.Accounting.Stock.StockItem
        If Me.GetRecord(code, forceReRead) Then
            Return rec
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The item's Item property serves as its database key. The result is 0 when the code is empty
    ''' or not found.
    ''' </summary>
    Public Function getIDByCode(ByVal code As String) As Long
        If Me.GetRecord(code, False) Then
            Return rec.Item
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' A lookup by key reuses the cached rec when its Item already matches. The result is an empty
    ''' string when the item is not found.
    ''' </summary>
    Public Function GetCodeByID(ByVal DbKey As Long) As String
        If Me.GetRecord(DbKey, False) Then
            Return rec.Code
        End If
        Return ""
    End Function

    Public Function GetNameByID(ByVal DbKey As Long) As String
        If Me.GetRecord(DbKey, False) Then
            Return rec.Name
        End If
        Return ""
    End Function
    ''' <summary>
    ''' The result has the form "CODE, Name", or is empty when the key is not found.
    ''' </summary>
    Public Function GetCodeAndNameByID(ByVal DbKey As Long) As String
        If Me.GetRecord(DbKey, False) Then
            Return rec.Code + ", " + rec.Name
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Both ByRef prices are set to zero first, so any failure leaves them at 0. They start from
    ''' the supplier's base-currency figures and go through the currency converter with the
    ''' supplier's currency only when that currency differs from the system base currency. The
    ''' result is True only when both the supplier link and the supplier record are found. If the
    ''' supplier record fails to load, the base figures stay but the result is False. The supplier
    ''' link comes from acc.curDB.stock.
    ''' </summary>
    Public Function StockItemGetSupplierPriceInCurrency(ByRef AccCode As String, ByRef LastOrderPrice As Double, ByRef ListPrice As Double) As Boolean
        Dim x As Sage.Accounting.Stock.StockItemSupplier = acc.curDB.stock.StockItemGetSupplierRec(AccCode)
        LastOrderPrice = 0
        ListPrice = 0
        If Not IsNothing(x) Then
            LastOrderPrice = Convert.ToDouble(x.LastBuyingPriceInBase)
            ListPrice = Convert.ToDouble(x.ListPriceInBase)
            If acc.curDB.supplier.GetRecord(x.SupplierDbKey) Then
                Dim SupCurC As String = acc.curDB.currency.GetCodeByID(acc.curDB.supplier.rec.SYSCurrencyID)
                If SupCurC <> acc.curDB.sysSettings.baseCurrencyCode Then
                    LastOrderPrice = acc.curDB.currency.convert(LastOrderPrice, SupCurC, "")
                    ListPrice = acc.curDB.currency.convert(ListPrice, SupCurC, "")
                End If
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Needs rec loaded. An empty AccCode picks the first supplier flagged as preferred; otherwise
    ''' it picks the supplier whose key matches the account's key. Returns Nothing when no supplier
    ''' qualifies.
    ''' </summary>
    Public Function StockItemGetSupplierRec(ByRef AccCode As String) As Sage.Accounting.Stock.StockItemSupplier
        Dim result As Sage.Accounting.Stock.StockItemSupplier
        result = Nothing
        Dim SupDbKey As Long = 0
        If AccCode <> "" Then
            SupDbKey = acc.curDB.supplier.getIDByCode(AccCode)
        End If
        Dim Found As Boolean = False
        For Each x As Sage.Accounting.Stock.StockItemSupplier In rec.Suppliers
            If AccCode = "" Then
                ' Found stays True once set, so the loop stops at the first supplier that
                ' qualifies.
                If x.Preferred Then Found = True
            Else
                If SupDbKey = x.SupplierDbKey Then Found = True
            End If
            If Found Then
                result = x
                Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Builds a text block with one line per warehouse, indented two spaces, and one line per bin
    ''' below it, indented four. The block is empty when no item is loaded.
    ''' </summary>
    Public Function getStockLevelSummary() As String
        Dim result As String
        If IsNothing(rec) Then
            result = ""
        Else
            result = ""
            For Each x As Sage.Accounting.Stock.WarehouseItem In rec.Warehouses
                ' "In" is the confirmed plus the unconfirmed quantity; for example, confirmed 10
                ' and unconfirmed 2 give In:12. "Free" comes from the location helper.
                result += "  " + acc.curDB.stock.lookup.location.GetCodeByID(x.WarehouseDbKey) + " In:" + CStr(x.ConfirmedQtyInStock + x.UnconfirmedQtyInStock) + " Free:" + CStr(acc.curDB.stock.lookup.location.CalcFree(x)) + vbNewLine
                For Each bin As Sage.Accounting.Stock.BinItem In x.Bins
                    Dim cin As Double = acc.curDB.stock.lookup.location.bins.CalcInStock(bin)
                    result += "    " & bin.BinName & " LastCost:" + CStr(bin.LastCostPrice) + " In:" + CStr(cin) + " Free:" + CStr(acc.curDB.stock.lookup.location.bins.CalcFree(bin)) + vbNewLine
                Next
            Next
        End If

        Return result
    End Function
    ''' <summary>
    ''' A PriceBandID of 0 means the standard band. The loop remembers the standard band's price and
    ''' currency as it goes, and returns at once on the first price for the requested band that does
    ''' not defer to the standard. If no such price exists, it returns the standard price and only
    ''' then writes that price's currency into CurrencyISOCode; on the early return, CurrencyISOCode
    ''' keeps the value the caller passed.
    ''' </summary>
    Public Function StockItemGetPriceOnBand(ByRef CurrencyISOCode As String, Optional ByVal PriceBandID As Long = 0) As Double
        Dim DefaultBand As Long = acc.curDB.priceBook.lookup.priceBands.GetStandardPriceDbKey
        If PriceBandID = 0 Then
            PriceBandID = DefaultBand
        End If
        StockItemGetPriceOnBand = 0
        Dim StockCName As String = ""
        Dim StdCurrencyCode As String = ""

        For Each x As Sage.Accounting.PriceBook.StockItemPrice In rec.StockItemPrices
            If x.PriceBandDbKey = DefaultBand Then
                StockItemGetPriceOnBand = Convert.ToDouble(x.Price)
                StdCurrencyCode = x.Currency.CurrencyISOCode.Code
            End If
            ' Example: if the requested band 5 has its price flagged UseStandard and the standard
            ' price is 10, the result is 10, the same as when band 5 has no price at all. An
            ' unflagged band 5 price of 12 returns 12.
            If (x.PriceBandDbKey = PriceBandID) And (Not x.UseStandard) Then
                StockCName = x.Currency.CurrencyISOCode.Code
                Return Convert.ToDouble(x.Price)
            End If
        Next
        CurrencyISOCode = StdCurrencyCode
    End Function
    ''' <summary>
    ''' Central loader behind every lookup. It first refreshes the settings flags. Unless
    ''' forceReRead is set, it returns True at once when rec already holds the item, matched by code
    ''' when a code is given and by key otherwise. Otherwise it runs an equality query on Code when
    ''' ID is 0, or on Item when it is not, and stores the first result in rec. Any exception during
    ''' the query is caught and gives False.
    ''' </summary>
    Private Function GetRecord(ByVal Code As String, ByVal ID As Long, Optional forceReRead As Boolean = False) As Boolean
        defaults.read()

        If Not forceReRead Then
            If Not IsNothing(rec) Then
                If Code <> "" Then
                    If Code = rec.Code Then Return True
                Else
                    If ID = rec.Item Then Return True
                End If
            End If
        End If
        GetRecord = False
        Dim x As New Sage.Accounting.Stock.StockItems
        Try
            If ID = 0 Then
                Dim flt As New Sage.ObjectStore.Filter
                flt.Name = "Code"
                flt.FilterOperator = Sage.Common.Data.FilterOperator.Equal
                flt.Value = Code
                x.Query.Filters.Add(flt)
                x.Find()

                ' rec is replaced by the query result, so when First gives Nothing the previously
                ' loaded item is dropped too.
                rec = x.First
                If Not IsNothing(rec) Then Return True
            Else
                Dim flt As New Sage.ObjectStore.Filter
                flt.Name = "Item"
                flt.FilterOperator = Sage.Common.Data.FilterOperator.Equal
                flt.Value = ID
                x.Query.Filters.Add(flt)
                x.Find()
                rec = x.First
                If Not IsNothing(rec) Then Return True
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' This call resolves to the private overload by code, so an empty code is not rejected up
    ''' front and goes to the query. Only a failure sets DataErrorText; on success it is left as
    ''' passed.
    ''' </summary>
    Public Function validate(ByVal Code As String, ByRef DataErrorText As String) As Boolean
        validate = False
        If GetRecord(Code, 0) Then
            validate = True
        Else
            DataErrorText = "Invalid stock code '" & Code & "' (Sage 200 is case sensitive)"
        End If

    End Function

    ''' <summary>
    ''' Returns "#INVALID" for an empty or unknown code, so callers can tell a missing item from a
    ''' blank name.
    ''' </summary>
    Public Function GetName(ByVal Code As String) As String
        GetName = "#INVALID"
        If Code = "" Then
            Exit Function
        End If
        If GetRecord(Code, False) Then GetName = rec.Name
    End Function
    ''' <summary>
    ''' Returns an empty string for an empty or unknown code; otherwise a single line "Code:CODE,
    ''' Name" ending in a newline.
    ''' </summary>
    Public Function RecordToText(ByVal Code As String) As String
        RecordToText = ""
        If Code = "" Then
            Return ""
        End If
        If GetRecord(Code, False) Then RecordToText = "Code:" & rec.Code & ", " & rec.Name & vbNewLine
    End Function
    ''' <summary>
    ''' Values passed as the BOM item type filter to SearchForTyedSoFarWithFilter.
    ''' </summary>
    Public Enum stockSearchByBOMtype
        Component = 0
        Subassembly = 1
        Phantom = 2
        Bought = 3
    End Enum
    ''' <summary>
    ''' Asks the shared settings whether the typed text calls for a full list or a name search. A
    ''' full list adds no text filter. A name search matches the text anywhere in Name. Otherwise
    ''' Code must start with the text, so "AB" becomes "AB%". Empty text without a full-list request
    ''' returns an empty string and runs no query.
    ''' </summary>
    Public Function SearchForTyedSoFarWithFilter(ByVal BomTypeFilter As stockSearchByBOMtype, ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal filterECVAT As Boolean = False, Optional returnForPurchase As Boolean = False, Optional addSUBcomponent As Boolean = False) As String
        SearchForTyedSoFarWithFilter = ""
        Dim FullNameSearch As Boolean = False
        Dim FullCaseSearch As Boolean = False
        settings.ShouldDoAFullNameSearch(TyedSoFar, FullNameSearch, FullCaseSearch)
        If TyedSoFar = "" And (Not FullNameSearch) Then
            Exit Function
        End If
        Dim frmLookupWindow As New frmDisplayList2ColWIde
        frmLookupWindow.ListViewBox.Items.Clear()
        Dim lv As System.Windows.Forms.ListViewItem
        Dim ret_code As String = ""
        Dim ret_descr As String = ""
        Dim ReccntTd As Long = 0
        Dim FirstCode As String = ""
        Dim Tylen As Integer = Len(TyedSoFar)
        Dim UpperTy As String = UCase(TyedSoFar)
        Dim x As New Sage.Accounting.Stock.StockItems
        If Not FullNameSearch Then
            If FullCaseSearch Then
                Dim flt As New Sage.ObjectStore.Filter
                flt.Name = "Name"
                flt.FilterOperator = Sage.Common.Data.FilterOperator.Like
                flt.Value = "%" + TyedSoFar + "%"
                x.Query.Filters.Add(flt)
            Else
                Dim flt As New Sage.ObjectStore.Filter
                flt.Name = "Code"
                flt.FilterOperator = Sage.Common.Data.FilterOperator.Like
                flt.Value = TyedSoFar + "%"
                x.Query.Filters.Add(flt)
            End If
        End If

        ' Every defined member is below 4, so the BOM filter applies for each of them. Only a
        ' value of 4 or more, cast in by a caller, skips the filter and searches all types.
        If BomTypeFilter < 4 Then
            Dim fltBOM As New Sage.ObjectStore.Filter
            fltBOM.Name = "BOMItemTypeID"
            fltBOM.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            fltBOM.Value = BomTypeFilter
            x.Query.Filters.Add(fltBOM)
        End If

        x.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))
        x.Find()
        ' Each match becomes a row with its code and name. The first row is preselected, and its
        ' code is kept for the single-match case.
        For Each curr As Sage.Accounting.Stock.StockItem In x
            If ReccntTd = 0 Then
                FirstCode = curr.Code
            End If
            lv = New System.Windows.Forms.ListViewItem
            lv.Text = curr.Code
            Dim ItmName As String = curr.Name
            ' With addSUBcomponent set, every item whose BOM type is not Component gets " SUB"
            ' after its name, in the list only.
            If addSUBcomponent Then
                If Not curr.BOMItemType = Sage.Accounting.Stock.BOMComponentTypeEnum.Component Then
                    ItmName = ItmName + " SUB"
                End If
            End If
            lv.SubItems.Add(ItmName)
            If ReccntTd = 0 Then
                lv.Selected = True
            End If
            frmLookupWindow.ListViewBox.Items.Add(lv)
            ReccntTd = ReccntTd + 1
        Next
        ' Exactly one match returns its code without a dialog. No match returns an empty string.
        ' More than one match shows the modal pick list, and the chosen code is used only if the
        ' user confirmed.
        If ReccntTd = 1 Then
            'gone to return the ret_code
            If andReturnCommaName Then
                SearchForTyedSoFarWithFilter = FirstCode + ", " + GetName(FirstCode)
            Else
                SearchForTyedSoFarWithFilter = FirstCode
            End If

        Else
            If ReccntTd > 0 Then
                frmLookupWindow.Text = WindowTitle
                frmLookupWindow.SetColWidth(0, "Code", 150)
                frmLookupWindow.SetColWidth(1, "Description", -1)
                Dim xx As System.Windows.Forms.DialogResult = frmLookupWindow.ShowDialog
                If frmLookupWindow.retOk Then
                    SearchForTyedSoFarWithFilter = frmLookupWindow.ret_Code
                    ' GetName reloads rec, so after a result with the name added, rec holds the
                    ' chosen item.
                    If andReturnCommaName Then
                        SearchForTyedSoFarWithFilter = SearchForTyedSoFarWithFilter + ", " + GetName(SearchForTyedSoFarWithFilter)
                    End If
                End If
            End If
        End If
        ' The form is disposed on every path that reaches this point, whether or not the dialog
        ' was shown.
        frmLookupWindow.Dispose()
        frmLookupWindow = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Runs the same search as SearchForTyedSoFarWithFilter but without the BOM type filter. A
    ''' positive ProductGroupID limits results to that product group; 0 or less covers all groups.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal filterECVAT As Boolean = False, Optional returnForPurchase As Boolean = False, Optional addSUBcomponent As Boolean = False, Optional ProductGroupID As Long = 0) As String
        SearchForTyedSoFar = ""
        Dim FullNameSearch As Boolean = False
        Dim FullCaseSearch As Boolean = False
        settings.ShouldDoAFullNameSearch(TyedSoFar, FullNameSearch, FullCaseSearch)
        If TyedSoFar = "" And (Not FullNameSearch) Then
            Exit Function
        End If
        Dim frmLookupWindow As New frmDisplayList2ColWIde
        frmLookupWindow.ListViewBox.Items.Clear()
        Dim lv As System.Windows.Forms.ListViewItem
        Dim ret_code As String = ""
        Dim ret_descr As String = ""
        Dim ReccntTd As Long = 0
        Dim FirstCode As String = ""
        Dim Tylen As Integer = Len(TyedSoFar)
        Dim UpperTy As String = UCase(TyedSoFar)
        Dim x As New Sage.Accounting.Stock.StockItems
        If Not FullNameSearch Then
            If FullCaseSearch Then
                Dim flt As New Sage.ObjectStore.Filter
                flt.Name = "Name"
                flt.FilterOperator = Sage.Common.Data.FilterOperator.Like
                flt.Value = "%" + TyedSoFar + "%"
                x.Query.Filters.Add(flt)
            Else
                Dim flt As New Sage.ObjectStore.Filter
                flt.Name = "Code"
                flt.FilterOperator = Sage.Common.Data.FilterOperator.Like
                flt.Value = TyedSoFar + "%"
                x.Query.Filters.Add(flt)
            End If
        End If

        x.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))
        If ProductGroupID > 0 Then
            x.Query.Filters.Add(New Sage.ObjectStore.Filter("ProductGroupDbKey", Sage.Common.Data.FilterOperator.Equal, ProductGroupID))
        End If
        x.Find()
        For Each curr As Sage.Accounting.Stock.StockItem In x
            If ReccntTd = 0 Then
                FirstCode = curr.Code
            End If
            lv = New System.Windows.Forms.ListViewItem
            lv.Text = curr.Code
            Dim ItmName As String = curr.Name
            If addSUBcomponent Then
                If Not curr.BOMItemType = Sage.Accounting.Stock.BOMComponentTypeEnum.Component Then
                    ItmName = ItmName + " SUB"
                End If
            End If
            lv.SubItems.Add(ItmName)
            If ReccntTd = 0 Then
                lv.Selected = True
            End If
            frmLookupWindow.ListViewBox.Items.Add(lv)
            ReccntTd = ReccntTd + 1
        Next
        ' One match returns directly, several show the pick list, and none gives an empty string.
        If ReccntTd = 1 Then
            'gone to return the ret_code
            If andReturnCommaName Then
                SearchForTyedSoFar = FirstCode + ", " + GetName(FirstCode)
            Else
                SearchForTyedSoFar = FirstCode
            End If

        Else
            If ReccntTd > 0 Then
                frmLookupWindow.Text = WindowTitle
                frmLookupWindow.SetColWidth(0, "Code", 150)
                frmLookupWindow.SetColWidth(1, "Description", -1)
                Dim xx As System.Windows.Forms.DialogResult = frmLookupWindow.ShowDialog
                If frmLookupWindow.retOk Then
                    SearchForTyedSoFar = frmLookupWindow.ret_Code
                    If andReturnCommaName Then
                        SearchForTyedSoFar = SearchForTyedSoFar + ", " + GetName(SearchForTyedSoFar)
                    End If
                End If
            End If
        End If
        frmLookupWindow.Dispose()
        frmLookupWindow = Nothing
        Exit Function
    End Function


    ''' <summary>
    ''' Works like SearchForTyedSoFar, but can limit results to items held in one warehouse and show
    ''' their stock levels beside each name. The window title gets " in all locations" or " in "
    ''' plus the warehouse name.
    ''' </summary>
    Public Function SearchForTyedSoFarWharehouse(ByVal WharehouseName As String, ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal filterECVAT As Boolean = False, Optional returnForPurchase As Boolean = False, Optional SW_showFreeStock As Boolean = False, Optional SW_showInStock As Boolean = False, Optional SW_showQtyOnOrder As Boolean = False) As String
        SearchForTyedSoFarWharehouse = ""
        If WharehouseName = "" Then
            WindowTitle = WindowTitle + " in all locations"
        Else
            WindowTitle = WindowTitle + " in " + WharehouseName
        End If
        Dim WharehouseDbkey As Long = 0
        If WharehouseName <> "" Then
            ' Only a positive key from this lookup turns on the warehouse join and the stock-level
            ' text.
            WharehouseDbkey = acc.curDB.stock.lookup.location.GetIDByName(WharehouseName)
        End If
        Dim FullNameSearch As Boolean = False
        Dim FullCaseSearch As Boolean = False
        settings.ShouldDoAFullNameSearch(TyedSoFar, FullNameSearch, FullCaseSearch)
        If TyedSoFar = "" And (Not FullNameSearch) Then
            Exit Function
        End If
        Dim frmLookupWindow As New frmDisplayList2Col
        frmLookupWindow.ListViewBox.Items.Clear()
        Dim lv As System.Windows.Forms.ListViewItem
        Dim ret_code As String = ""
        Dim ret_descr As String = ""
        Dim ReccntTd As Long = 0
        Dim FirstCode As String = ""
        Dim Tylen As Integer = Len(TyedSoFar)
        Dim UpperTy As String = UCase(TyedSoFar)
        Dim x As New Sage.Accounting.Stock.StockItems
        If Not FullNameSearch Then
            If FullCaseSearch Then
                Dim flt As New Sage.ObjectStore.Filter
                flt.Name = "Name"
                flt.FilterOperator = Sage.Common.Data.FilterOperator.Like
                flt.Value = "%" + TyedSoFar + "%"
                x.Query.Filters.Add(flt)
            Else
                Dim flt As New Sage.ObjectStore.Filter
                flt.Name = "Code"
                flt.FilterOperator = Sage.Common.Data.FilterOperator.Like
                flt.Value = TyedSoFar + "%"
                x.Query.Filters.Add(flt)
            End If
        End If
        If WharehouseDbkey > 0 Then
            'add in join on warehouseItems
            Dim j As New Sage.ObjectStore.Join("StockItem", "WarehouseItem", "ItemID", "ItemID")
            j.Type = Sage.Common.Data.JoinType.Inner
            x.Joins.Add(j)

            x.Query.Filters.Add(New Sage.ObjectStore.Filter("WarehouseID", WharehouseDbkey))
        End If
        x.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))
        x.Find()
        For Each curr As Sage.Accounting.Stock.StockItem In x
            If ReccntTd = 0 Then
                FirstCode = curr.Code
            End If

            lv = New System.Windows.Forms.ListViewItem
            lv.Text = curr.Code
            Dim itmDesc As String = curr.Name
            If WharehouseDbkey > 0 Then
                ' show stock quantity
                If SW_showFreeStock Or SW_showInStock Then
                    Dim setFreeStock As Double = 0
                    ' Appends the level text from StockLocBins for this item and warehouse, and
                    ' setFreeStock comes back ByRef holding the free quantity.
                    itmDesc += " " + StockLocBins.GetLocationsStockLevelDesc(curr.Item, WharehouseDbkey, setFreeStock, SW_showFreeStock, SW_showInStock, SW_showQtyOnOrder)
                    If SW_showFreeStock Then
                        ' Free stock below 0.01, including zero and negatives, colours the row
                        ' red; for example, 0.005 is red and 1 is not.
                        If setFreeStock < 0.01 Then lv.ForeColor = System.Drawing.Color.Red
                    End If
                End If
            End If
            lv.SubItems.Add(itmDesc)
            If ReccntTd = 0 Then
                lv.Selected = True
            End If
            frmLookupWindow.ListViewBox.Items.Add(lv)
            ReccntTd = ReccntTd + 1
        Next
        ' A single match returns without a dialog, as in the other searches.
        If ReccntTd = 1 Then
            'gone to return the ret_code
            If andReturnCommaName Then
                SearchForTyedSoFarWharehouse = FirstCode + ", " + GetName(FirstCode)
            Else
                SearchForTyedSoFarWharehouse = FirstCode
            End If

        Else
            If ReccntTd > 0 Then
                frmLookupWindow.Text = WindowTitle
                frmLookupWindow.SetColWidth(0, "Code", 150)
                frmLookupWindow.SetColWidth(1, "Description", -1)
                Dim xx As System.Windows.Forms.DialogResult = frmLookupWindow.ShowDialog
                If frmLookupWindow.retOk Then
                    SearchForTyedSoFarWharehouse = frmLookupWindow.ret_Code
                    If andReturnCommaName Then
                        SearchForTyedSoFarWharehouse = SearchForTyedSoFarWharehouse + ", " + GetName(SearchForTyedSoFarWharehouse)
                    End If
                End If
            End If
        End If
        frmLookupWindow.Dispose()
        frmLookupWindow = Nothing
        Exit Function
    End Function

End Class
