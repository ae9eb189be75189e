' Fills lookup tags on the current template row from the Sage 200 stock item held in
' acc.curDB.stock.rec: warehouse quantities, supplier details, unit price, cost and tax. It also
' runs a postcode address search that writes either to the transaction header or to the current
' row, forwards a double-clicked line cell as a command message, fills adjustment lines from a
' warehouse bin, and scans upward for the highest BOM or operation sequence number. The update
' methods share templateStructure, whose RowCurrent and tag definitions decide which row and which
' Excel columns are written. They also share acc.curDB, so the stock record must be loaded before
' updateSalesLine or updateADJLine is called. Cell reads go through excelHelper against the active
' sheet.
Partial Public Class SageLine200Lookup
    Inherits zLookupCommonCode


    ''' <summary>
    ''' Resolves the tag ID to its Excel column through the tag definitions, reads that cell's text
    ''' on the given row and converts it with ConvertStringToDouble. Returns 0 when the tag has no
    ''' column (column number 0 or less), so callers cannot tell an unmapped tag from a zero cell.
    ''' </summary>
    Public Function GetValueDblFromOtherCol(ByVal row As Long, ByVal TagID As Long) As Double
        Dim ColNo As Long
        Dim S As String
        Dim ret As Double = 0
        ColNo = templateStructure.tagDefinitions.GetTagByID(TagID).ExcelColumnNo
        If ColNo > 0 Then
            S = excelHelper.ActiveSheetGetCellTextByRef(row, ColNo)
            ret = ConvertStringToDouble(S)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' String form of GetValueDblFromOtherCol, also used by the BOM sequence scan. Returns "" both
    ''' for an unknown tag ID and for a tag with no Excel column.
    ''' </summary>
    Public Function GetValueStrFromOtherCol(ByVal row As Long, ByVal TagID As Long, Optional ByVal removeCommaFlg As Boolean = False) As String
        Dim ColNo As Long
        Dim S As String
        Dim ret As String = ""
        Dim tag As zTag
        tag = templateStructure.tagDefinitions.GetTagByID(TagID)
        If IsNothing(tag) Then Return ret
        ColNo = tag.ExcelColumnNo
        If ColNo > 0 Then
            S = excelHelper.ActiveSheetGetCellTextByRef(row, ColNo)
            ret = S
            ' With removeCommaFlg set, the text goes through Tools.Text.ExtractCodeIfNeedBe with a
            ' comma separator before it is returned.
            If removeCommaFlg Then Tools.Text.ExtractCodeIfNeedBe(ret, ",")
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Replaces the last character of Key with the character whose code is one lower and keeps the
    ''' rest. For example, "AB3" gives "AB2", because Asc("3") is 51 and Chr(50) is "2", and "ABA"
    ''' gives "AB@".
    ''' </summary>
    Public Function KeyGetOneBefore(ByVal Key As String) As String
        Dim L As String
        L = Right(Key, 1)
        L = Chr(Asc(L) - 1)
        Return Microsoft.VisualBasic.Left(Key, Len(Key) - 1) & L
    End Function

    ''' <summary>
    ''' Refreshes the lookup tags of templateStructure.RowCurrent for the stock item already loaded
    ''' in acc.curDB.stock.rec. SW_dontUpdateTLUnitPrice is inverted, and when it is True the whole
    ''' pricing block is skipped. OverideWarehouse, when not empty, wins over the warehouse typed on
    ''' the row.
    ''' </summary>
    Public Sub updateSalesLine(ByVal ImportTransHeader As Sage200ImportTransHeader, ByVal SW_dontUpdateTLUnitPrice As Boolean, ByVal OverideWarehouse As String)
        Dim SW_UpdateTLUnitPrice As Boolean
        Dim val As Double
        Dim val2 As Double
        Dim updateTagIDcost As Boolean
        Dim S As String
        Dim searchWarehouse As String
        Dim SW_updateWarehouseQtyDetails As Boolean
        Dim PriceTagExcelColNo As Long
        Dim PriceBandName As String

        SW_UpdateTLUnitPrice = Not SW_dontUpdateTLUnitPrice

        Dim StockItem As Sage.Accounting.Stock.StockItem

        Dim SW_ReadFromStockCustomer As Boolean
        ' A customer header drives the price-book and band pricing path later on. A supplier
        ' header drives the last-buy or list price path.
        SW_ReadFromStockCustomer = ImportTransHeader.SalePurchTrans.header.IsCustomer

        StockItem = acc.curDB.stock.rec
        ' Writes the stock item name to tag 7 of the current row.
        templateStructure.RowExtractTagSet(7, StockItem.Name, False)

        val = 0
        ' Cost tag 196 is recalculated only when the template maps it to a column. This flag is
        ' read again in the customer pricing branch.
        updateTagIDcost = (templateStructure.tagDefinitions.GetTagColumnByID(196) > 0)

        S = ""

        searchWarehouse = ""
        ' Warehouse precedence is the override first, then the row's tag 5, then the header's
        ' THWarehouse. When the header value is used it is also written back to tag 5. For
        ' example, with no override and an empty tag 5 cell, a header warehouse "MAIN" becomes
        ' both the search key and the new tag 5 value.
        If OverideWarehouse <> "" Then
            searchWarehouse = OverideWarehouse
        Else
            searchWarehouse = GetValueStrFromOtherCol(templateStructure.RowCurrent, 5, False)
        End If

        If searchWarehouse = "" Then
            searchWarehouse = ImportTransHeader.THWarehouse
            templateStructure.RowExtractTagSet(5, searchWarehouse, False)
        End If

        ' When no warehouse is found at any level, the quantity tags below are left as they were.
        If searchWarehouse <> "" Then
            Dim searchWarehouseObjA As SageLine200stockLocBins.SageLine200wareBins = Nothing
            searchWarehouseObjA = acc.curDB.stock.StockLocBins.LoadWarehouseForStockItem(searchWarehouse, acc.curDB.stock.rec)
            ' When no warehouse record is returned for this item, the quantity, max and min tags
            ' are zeroed, so no values from an earlier item remain.
            If Not IsNothing(searchWarehouseObjA) Then
                templateStructure.RowExtractTagSet(17, searchWarehouseObjA.free, False)        '  TL Free: 17
                templateStructure.RowExtractTagSet(18, searchWarehouseObjA.InStock, False)     '  TL In Stock: 18
                ' Assigned is derived as InStock minus free. For example, 10 in stock with 7 free
                ' writes 3.
                templateStructure.RowExtractTagSet(19, searchWarehouseObjA.InStock - searchWarehouseObjA.free, False)     '  TL Assigned: 19
                templateStructure.RowExtractTagSet(218, searchWarehouseObjA.Max, False)
                templateStructure.RowExtractTagSet(219, searchWarehouseObjA.Min, False)
            Else
                templateStructure.RowExtractTagSet(17, 0, False)        '  TL Free: 17
                templateStructure.RowExtractTagSet(18, 0, False)     '  TL In Stock: 18
                templateStructure.RowExtractTagSet(19, 0, False)     '  TL Assigned: 19
                templateStructure.RowExtractTagSet(218, 0, False)
                templateStructure.RowExtractTagSet(219, 0, False)
            End If
            searchWarehouseObjA = Nothing
        End If


        val = 0

        SW_updateWarehouseQtyDetails = False

        ' Tag 11 needs the supplier record only on purchase transactions, so last-buy reading is
        ' limited to non-customer headers with tag 11 mapped.
        Dim SW_readLastBuy As Boolean = False
        If templateStructure.tagDefinitions.GetTagColumnByID(11) > 0 And (ImportTransHeader.SalePurchTrans.header.IsCustomer = False) Then SW_readLastBuy = True

        ' The supplier record is read only when at least one supplier-derived tag is mapped or a
        ' last buy is needed. Otherwise the else branch resets all of those tags to zero or empty.
        If (templateStructure.tagDefinitions.GetTagColumnByID(23) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(2034) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(82) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(2014) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(90) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(87) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(85) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(88) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(89) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(84) > 0) _
       Or (templateStructure.tagDefinitions.GetTagColumnByID(197) > 0) _
       Or (SW_readLastBuy = True) Then

            Dim StockItemSupplier As Sage.Accounting.Stock.StockItemSupplier
            ' Customer transactions ask StockItemGetSupplierRec with an empty account code.
            ' Supplier transactions pass the header account code, so the record found depends on
            ' that call.
            If SW_ReadFromStockCustomer Then
                Dim emptyTHAccCode As String = ""
                StockItemSupplier = acc.curDB.stock.StockItemGetSupplierRec(emptyTHAccCode)
            Else
                StockItemSupplier = acc.curDB.stock.StockItemGetSupplierRec(ImportTransHeader.THAccCode)
            End If

            ' When no supplier record comes back, these tags keep their previous values and
            ' SW_updateWarehouseQtyDetails stays False. On a purchase line that makes the pricing
            ' block do its own supplier lookup.
            If Not IsNothing(StockItemSupplier) Then
                With StockItemSupplier

                    Dim TempSupplierStockCode As String = StockItemSupplier.SupplierStockCode
                    Dim ListPrice As Double = CDbl(.ListPrice)
                    Dim LastBuyingPriceInBase As Double = CDbl(.LastBuyingPriceInBase)

                    Dim ListPriceIssueCurrency As Double = 0
                    Dim LastBuyingPriceInBaseIssueCurrency As Double = 0

                    ' Only the values written to tags 88 and 89 go through
                    ' acc.curDB.currency.convert with the account currency. The unconverted base
                    ' values are the ones chosen as val further down.
                    LastBuyingPriceInBaseIssueCurrency = acc.curDB.currency.convert(LastBuyingPriceInBase, ImportTransHeader.AccCurrencyCode, "")
                    ListPriceIssueCurrency = acc.curDB.currency.convert(ListPrice, ImportTransHeader.AccCurrencyCode, "")

                    templateStructure.RowExtractTagSet(89, ListPriceIssueCurrency, False)

                    templateStructure.RowExtractTagSet(88, LastBuyingPriceInBaseIssueCurrency, False)
                    templateStructure.RowExtractTagSet(85, .LeadTime, False)
                    templateStructure.RowExtractTagSet(87, .LeadTimeUnit, False)
                    templateStructure.RowExtractTagSet(90, .QuantityOnOrder, False)
                    ' Dates are formatted with the system short date mask before they are written
                    ' as text.
                    templateStructure.RowExtractTagSet(2014, Format(.DateLastOrder, acc.curDB.sysSettings.DP_DateShortMask), False)
                    templateStructure.RowExtractTagSet(82, .MinimumOrderQuantity, False)
                    templateStructure.RowExtractTagSet(2034, Format(.DateListPriceChanged, acc.curDB.sysSettings.DP_DateShortMask), False)
                    templateStructure.RowExtractTagSet(23, .SupplierStockCode, False)
                    Dim suppDBkey As Long
                    suppDBkey = .SupplierDbKey
                    ' Supplier code and name cost an extra lookup by SupplierDbKey, so each is
                    ' fetched only when its tag is mapped.
                    If templateStructure.tagDefinitions.GetTagColumnByID(84) > 0 Then
                        templateStructure.RowExtractTagSet(84, acc.curDB.supplier.GetCodeAndNameByID(suppDBkey), False)
                    End If
                    If templateStructure.tagDefinitions.GetTagColumnByID(197) > 0 Then
                        templateStructure.RowExtractTagSet(197, acc.curDB.supplier.GetCodeByID(suppDBkey), False)
                    End If

                    ' PricingSource 0 selects the last buying price, and any other value selects
                    ' the list price. Both are base, unconverted amounts.
                    If .PricingSource = 0 Then
                        val = LastBuyingPriceInBase
                    Else
                        val = ListPrice
                    End If

                    ' Records that a supplier record was read, so the purchase pricing branch
                    ' reuses val instead of reading the supplier again.
                    SW_updateWarehouseQtyDetails = True
                End With
            End If
        Else
            ' No supplier-derived tag is mapped, so numeric tags are reset to 0 and text tags to
            ' "". This keeps stale values off the row.
            templateStructure.RowExtractTagSet(89, 0, False)
            templateStructure.RowExtractTagSet(88, 0, False)
            templateStructure.RowExtractTagSet(85, 0, False)
            templateStructure.RowExtractTagSet(87, "", False)
            templateStructure.RowExtractTagSet(90, 0, False)
            templateStructure.RowExtractTagSet(2014, "", False)
            templateStructure.RowExtractTagSet(82, 0, False)
            templateStructure.RowExtractTagSet(2034, "", False)
            templateStructure.RowExtractTagSet(23, "", False)
            templateStructure.RowExtractTagSet(84, "", False)
            templateStructure.RowExtractTagSet(197, "", False)
        End If


        val2 = 0

        ' When the caller suppresses the unit price update, tags 11, 107 and 12 are not touched at
        ' all.
        If SW_UpdateTLUnitPrice Then

            '** Get best price for a Customer Sale 
            If SW_ReadFromStockCustomer Then

                Dim custResult As String = ""
                Dim filterResult As Boolean = False

                ' When A1 sheet setting 58 is True the price book is skipped and the band price
                ' below is used.
                Dim useBestPrice As Boolean = CBool(a1SheetSettings.GetSettingA1(58, zA1SheetSettings.a1DataTypes.a1boolean, False))
                If Not useBestPrice Then

                    ' The price book is consulted only when the header account validates and is
                    ' not empty, with quantity 1. filterResult stops the band price from
                    ' overwriting that result.
                    If acc.curDB.customer.validate(ImportTransHeader.THAccCode, custResult, SageLine200Customer.custFilters.none) Then
                        If ImportTransHeader.THAccCode <> "" Then
                            val2 = acc.curDB.priceBook.GetBestPrice(ImportTransHeader.THAccCode, StockItem.Code, 1)
                            filterResult = True
                        End If
                    End If

                End If

                ' The fallback band is looked up under the header's THCurCode.
                PriceBandName = ImportTransHeader.THCurCode
                If Not filterResult Then
                    val2 = acc.curDB.stock.StockItemGetPriceOnBand(PriceBandName, 0)
                End If

                ' Here val is replaced by a calculated cost price for the account currency and the
                ' chosen warehouse, and the result is written to tag 196.
                If updateTagIDcost Then
                    val = acc.curDB.stock.StockItemCalcCostPrice(ImportTransHeader.AccCurrencyCode, searchWarehouse, "", "")
                    templateStructure.RowExtractTagSet(196, val, False)
                End If

            Else

                '** Buy/Pur Trans

                If Not SW_updateWarehouseQtyDetails Then

                    '** Get LastBuy price from StockSupplier match with Account Code
                    Dim StockItemSupplier As Sage.Accounting.Stock.StockItemSupplier
                    ' This second lookup runs only when the earlier supplier block did not load a
                    ' record. It takes ListBasePrice rather than ListPrice for the list choice.
                    StockItemSupplier = acc.curDB.stock.StockItemGetSupplierRec(ImportTransHeader.THAccCode)
                    If Not IsNothing(StockItemSupplier) Then
                        With StockItemSupplier
                            Dim ListPrice As Double = CDbl(.ListBasePrice)
                            Dim LastBuyingPriceInBase As Double
                            LastBuyingPriceInBase = CDbl(.LastBuyingPriceInBase)

                            If .PricingSource = 0 Then
                                val = LastBuyingPriceInBase
                            Else
                                val = ListPrice
                            End If
                        End With
                    End If

                End If
                ' On purchase lines the unit price is the supplier cost chosen above. If no
                ' supplier record was found at either point, val is still 0 from its reset, so tag
                ' 11 receives 0.
                val2 = val
            End If

            If SW_UpdateTLUnitPrice Then
                ' Tag 11 receives val2 from whichever branch ran: price book, band price or
                ' supplier cost.
                templateStructure.RowExtractTagSet(11, val2, False)
            End If

            ' Tag 107 gets the THCurCode band price, converted only when the band name differs
            ' from the account currency code. For example, a "EUR" band on a "GBP" account is
            ' converted, while a "GBP" band on a "GBP" account is written as is.
            If templateStructure.tagDefinitions.GetTagColumnByID(107) > 0 Then
                Dim tPriceBandName As String = ImportTransHeader.THCurCode
                Dim tPrice As Double = acc.curDB.stock.StockItemGetPriceOnBand(tPriceBandName, 0)

                If tPriceBandName <> ImportTransHeader.AccCurrencyCode Then
                    tPrice = acc.curDB.currency.convert(tPrice, ImportTransHeader.AccCurrencyCode, "")
                End If

                templateStructure.RowExtractTagSet(107, tPrice, False)
            End If

            ' Discount is reset whenever prices are refreshed, so an old discount is not applied
            ' to the new price.
            templateStructure.RowExtractTagSet(12, 0, False)                    '  TL Discount
        End If

        ' Tax tags are filled only when tag 36 is mapped. Tag 36 receives "code, name" built from
        ' the account's default tax code, and tag 220 receives that code's rate. The val variable
        ' is reused for the rate.
        PriceTagExcelColNo = templateStructure.tagDefinitions.GetTagColumnByID(36)
        If PriceTagExcelColNo > 0 Then
            S = ImportTransHeader.AccDefaultTaxCode
            templateStructure.RowExtractTagSet(36, S & ", " & acc.curDB.vat.GetName(S), False)                 '  Tax Code | tag
            val = acc.curDB.vat.GetVATRate(ImportTransHeader.AccDefaultTaxCode, False)
            templateStructure.RowExtractTagSet(220, val, False)                 '  Tax Rate
        End If

        StockItem = Nothing

    End Sub


    ''' <summary>
    ''' Runs a postcode lookup dialog for the address group named by TagNameCellTxt and returns the
    ''' postcode to use. The input comes back unchanged when there is no data key, the input is
    ''' empty, the name matches no case, the dialog is not needed or it is cancelled. The
    ''' ...ColumnNo variables hold tag IDs, not Excel columns; they go to GetTagByID,
    ''' WriteToCellValueByTagID and RowExtractTagSet.
    ''' </summary>
    Public Function SearchForAddress(ByVal row As Long, ByVal col As Long, ByVal LookupInFilterRow As Boolean, ByVal TypedSoFar As String, ByVal TagNameCellTxt As String) As String
        Dim key As String
        Dim TagColumnNo As Long
        Dim TagAddr1ColumnNo As Long
        Dim TagAddr2ColumnNo As Long
        Dim TagTownColumnNo As Long
        Dim TagCountyColumnNo As Long
        Dim TagPostCodeColumnNo As Long
        Dim TagSegmentedCountryColumnNo As Long
        Dim TagTagAddrColumnNo As Long
        Dim TagCountryColumnNo As Long
        Dim TagSegmentedPostCodeColumnNo As Long

        Dim SW_callAddress As Boolean
        Dim BasedOnValue As String

        Dim ret As String

        ' Without a data key from the global settings, no search takes place and the typed text is
        ' returned.
        key = settings.globalSettings.getSimply_DataKey()
        ret = TypedSoFar

        If key <> "" And TypedSoFar <> "" Then

            ' Ensures the tag line has been read before any tag ID is resolved to a column below.
            Call templateStructure.ReadTagLineFromRowIfNeedBe()

            TagColumnNo = 0

            TagAddr1ColumnNo = 0        '  Shared
            TagAddr2ColumnNo = 0        '  Shared

            TagTagAddrColumnNo = 0

            TagTownColumnNo = 0         '  Shared
            TagCountyColumnNo = 0       '  Shared

            TagSegmentedCountryColumnNo = 0

            TagCountryColumnNo = 0

            TagPostCodeColumnNo = 0     '  Shared
            TagSegmentedPostCodeColumnNo = 0

            BasedOnValue = ""

            SW_callAddress = False

            ' The header cases (AcAdd, THDel, THInv) set SW_callAddress and write results to the
            ' header. The supplier and customer cases leave it False and write to the current row.
            ' UseSegmentedAddress changes which tag IDs take town and county.
            Select Case TagNameCellTxt

                Case "AcAddPostcode^"

                    TagAddr1ColumnNo = 2005
                    TagAddr2ColumnNo = 2006
                    TagTownColumnNo = 2007          '  Shared
                    TagCountyColumnNo = 2008        '  Shared

                    TagCountryColumnNo = 2009
                    ' The header structure is read with its values first, so the tag 2005 value
                    ' can decide whether a search is needed.
                    templateStructControl.ReadTransHeaderStructureAboveTagLineWithValues()

                    BasedOnValue = transHeaderMappings.GetHeaderCellValueByTagID(TagAddr1ColumnNo)
                    SW_callAddress = True


                Case "THDelPostcode^"
                    Dim SW_readAddressFromCust As Boolean
                    ' Sheet setting A24 decides whether the returned company name goes to tag 57.
                    SW_readAddressFromCust = CBool(sheetSettings.GetSettingByRangeWithConversion("A24", False))

                    If SW_readAddressFromCust Then TagColumnNo = 57

                    TagAddr1ColumnNo = 58
                    TagAddr2ColumnNo = 59

                    ' With segmented addresses, town and county go to 60 and 61, the third line to
                    ' 66, postcode tag 67 is cleared and country tag 118 is set. Otherwise 66 and
                    ' 67 take town and county, and nothing is cleared.
                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                        TagTownColumnNo = 60
                        TagCountyColumnNo = 61

                        TagTagAddrColumnNo = 66
                        TagSegmentedPostCodeColumnNo = 67

                        TagSegmentedCountryColumnNo = 118
                    Else
                        TagTownColumnNo = 66
                        TagCountyColumnNo = 67

                        TagPostCodeColumnNo = 0
                        TagSegmentedPostCodeColumnNo = 0

                    End If

                    TagCountryColumnNo = 62

                    templateStructControl.ReadTransHeaderStructureAboveTagLineWithValues()
                    BasedOnValue = transHeaderMappings.GetHeaderCellValueByTagID(TagAddr1ColumnNo)

                    SW_callAddress = True

                Case "THInvPostcode^"
                    TagAddr1ColumnNo = 50
                    TagAddr2ColumnNo = 51

                    ' Same layout as the delivery case, using the invoice tags 50 to 54, 68, 69
                    ' and 123.
                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                        TagTownColumnNo = 52
                        TagCountyColumnNo = 53

                        TagTagAddrColumnNo = 68
                        TagSegmentedPostCodeColumnNo = 69
                        TagSegmentedCountryColumnNo = 123
                    Else
                        TagTownColumnNo = 68
                        TagCountyColumnNo = 69

                        TagPostCodeColumnNo = 0
                        TagSegmentedPostCodeColumnNo = 0
                    End If

                    TagCountryColumnNo = 54

                    templateStructControl.ReadTransHeaderStructureAboveTagLineWithValues()
                    BasedOnValue = transHeaderMappings.GetHeaderCellValueByTagID(TagAddr1ColumnNo)

                    SW_callAddress = True

                Case "SuMainPostcode^"
                    ' Sheet setting A15 decides whether the company name goes to tag 110.
                    If CBool(sheetSettings.GetSettingByRangeWithConversion("A15", False)) Then
                        TagColumnNo = 110
                    End If

                    TagAddr1ColumnNo = 16
                    TagAddr2ColumnNo = 17

                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                        TagTownColumnNo = 20
                        TagCountyColumnNo = 21

                        TagTagAddrColumnNo = 18
                        TagSegmentedCountryColumnNo = 23
                    Else
                        TagTownColumnNo = 18
                        TagCountyColumnNo = 19
                    End If

                    TagCountryColumnNo = 22

                    ' Row cases set RowCurrent, reload the sheet contents from the tag row and
                    ' re-read the tag line. This makes ExcelColumnNo match the sheet before the
                    ' tag 16 cell on this row is read as BasedOnValue.
                    templateStructure.RowCurrent = row
                    templateStructure.ActiveSheetContentsLoad(templateStructure.PostTrans_TagRow)
                    templateStructure.ReadTagLineFromRow(False, False, False)

                    Dim AddrExcelCol As Long = templateStructure.tagDefinitions.GetTagByID(TagAddr1ColumnNo).ExcelColumnNo
                    If AddrExcelCol > 0 Then
                        BasedOnValue = excelHelper.ActiveSheetGetCellTextByRef(row, AddrExcelCol)
                    End If

                Case "CuDelPostcode^"
                    Dim SW_readAddressFromCust As Boolean
                    SW_readAddressFromCust = False

                    ' Customer delivery addresses always write the company to tag 77 and have no
                    ' segmented layout.
                    TagColumnNo = 77

                    TagAddr1ColumnNo = 78
                    TagAddr2ColumnNo = 79
                    TagTownColumnNo = 80
                    TagCountyColumnNo = 81

                    TagCountryColumnNo = 82

                    templateStructure.RowCurrent = row
                    templateStructure.ActiveSheetContentsLoad(templateStructure.PostTrans_TagRow)
                    templateStructure.ReadTagLineFromRow(False, False, False)
                    Dim AddrExcelCol As Long = templateStructure.tagDefinitions.GetTagByID(TagAddr1ColumnNo).ExcelColumnNo
                    If AddrExcelCol > 0 Then
                        BasedOnValue = excelHelper.ActiveSheetGetCellTextByRef(row, AddrExcelCol)
                    End If

                Case "CuMainPostcode^"
                    ' Sheet setting A23 decides whether the company name goes to tag 6. The tag
                    ' layout matches the supplier main address case.
                    If CBool(sheetSettings.GetSettingByRangeWithConversion("A23", False)) Then
                        TagColumnNo = 6
                    End If

                    TagAddr1ColumnNo = 16
                    TagAddr2ColumnNo = 17

                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                        TagTownColumnNo = 20
                        TagCountyColumnNo = 21

                        TagTagAddrColumnNo = 18
                        TagSegmentedCountryColumnNo = 23
                    Else
                        TagTownColumnNo = 18
                        TagCountyColumnNo = 19
                    End If

                    TagCountryColumnNo = 22

                    templateStructure.RowCurrent = row
                    templateStructure.ActiveSheetContentsLoad(templateStructure.PostTrans_TagRow)
                    templateStructure.ReadTagLineFromRow(False, False, False)
                    Dim AddrExcelCol As Long = templateStructure.tagDefinitions.GetTagByID(TagAddr1ColumnNo).ExcelColumnNo
                    If AddrExcelCol > 0 Then
                        BasedOnValue = excelHelper.ActiveSheetGetCellTextByRef(row, AddrExcelCol)
                    End If

            End Select

            ' Every case sets a country tag, so this test skips the dialog only when
            ' TagNameCellTxt matched no case.
            If TagCountryColumnNo > 0 Then
                Dim frmAdr As New frmSimplyPostcode

                Dim SW_doSearch As Boolean = False

                ' The dialog opens only when the first address line is empty, the input starts
                ' with a space, or the input is 7 or 8 characters long. A 7-character entry
                ' therefore searches even over an existing address, while a 4-character entry does
                ' not.
                If BasedOnValue = "" Then SW_doSearch = True
                If Left(TypedSoFar, 1) = " " Then SW_doSearch = True
                If Len(TypedSoFar) > 6 And Len(TypedSoFar) < 9 Then SW_doSearch = True

                If SW_doSearch Then
                    With frmAdr
                        .DataKey = key
                        ' The input is trimmed, so a leading space used to force a search is not
                        ' passed on. Timer1 is enabled only when the trimmed entry is 6 to 8
                        ' characters long.
                        .InpPostcode.Text = Trim(TypedSoFar)
                        .Text = "Search for company address"
                        If Len(.InpPostcode.Text) > 5 And Len(.InpPostcode.Text) < 9 Then
                            .Timer1.Enabled = True
                        End If

                        Call frmAdr.ShowDialog()
                        If (.ret_OK) Then

                            ' Header cases write through transHeaderMappings; row cases write into
                            ' the current row with RowExtractTagSet. The company is written only
                            ' when a company tag was chosen and the dialog returned one.
                            If SW_callAddress Then
                                If TagColumnNo > 0 And .ret_Company <> "" Then
                                    transHeaderMappings.WriteToCellValueByTagID(TagColumnNo, .ret_Company, False)
                                End If

                                transHeaderMappings.WriteToCellValueByTagID(TagAddr1ColumnNo, .ret_Add1, False)
                                transHeaderMappings.WriteToCellValueByTagID(TagAddr2ColumnNo, .ret_Add2, False)

                                If TagTagAddrColumnNo > 0 Then transHeaderMappings.WriteToCellValueByTagID(TagTagAddrColumnNo, .ret_Add3, False)

                                transHeaderMappings.WriteToCellValueByTagID(TagTownColumnNo, .ret_Town, False)
                                transHeaderMappings.WriteToCellValueByTagID(TagCountyColumnNo, .ret_County, False)

                                ' For segmented layouts the country tag is set to the fixed text
                                ' "Great Britain".
                                If TagSegmentedCountryColumnNo > 0 Then transHeaderMappings.WriteToCellValueByTagID(TagSegmentedCountryColumnNo, "Great Britain", False)
                                ' The dialog's postcode becomes the function result in place of
                                ' the typed text.
                                ret = .ret_Postcode

                                If TagPostCodeColumnNo > 0 Then transHeaderMappings.WriteToCellValueByTagID(TagPostCodeColumnNo, "", False)
                                If TagSegmentedPostCodeColumnNo > 0 Then transHeaderMappings.WriteToCellValueByTagID(TagSegmentedPostCodeColumnNo, "", False)

                            Else
                                If TagColumnNo > 0 And .ret_Company <> "" Then
                                    templateStructure.RowExtractTagSet(TagColumnNo, .ret_Company, False)
                                End If

                                templateStructure.RowExtractTagSet(TagAddr1ColumnNo, .ret_Add1, False)
                                templateStructure.RowExtractTagSet(TagAddr2ColumnNo, .ret_Add2, False)

                                If TagTagAddrColumnNo > 0 Then templateStructure.RowExtractTagSet(TagTagAddrColumnNo, .ret_Add3, False)
                                templateStructure.RowExtractTagSet(TagTownColumnNo, .ret_Town, False)
                                templateStructure.RowExtractTagSet(TagCountyColumnNo, .ret_County, False)

                                ret = .ret_Postcode

                                If TagSegmentedCountryColumnNo > 0 Then templateStructure.RowExtractTagSet(TagSegmentedCountryColumnNo, "Great Britain", False)
                                If TagPostCodeColumnNo > 0 Then templateStructure.RowExtractTagSet(TagPostCodeColumnNo, "", False)
                                If TagSegmentedPostCodeColumnNo > 0 Then templateStructure.RowExtractTagSet(TagSegmentedPostCodeColumnNo, "", False)


                            End If


                        End If

                    End With

                    ' The form is disposed after each search, whether or not OK was pressed.
                    frmAdr.Dispose()
                    frmAdr = Nothing

                End If


            End If

        End If

        Return ret

    End Function


    ''' <summary>
    ''' Sends a DOUBLEONLINE command built as "row|col||text", with each colon in the text replaced
    ''' by a semicolon. For example, row 12, column 3 and text "A:B" send "12|3||A;B". An empty cell
    ''' sends nothing, and cancel is never changed.
    ''' </summary>
    Public Sub DoDoubleClickOnLinesTag(ByVal Row As Long, ByVal Col As Long, ByRef cancel As Boolean)
        Dim txt As String
        txt = excelHelper.ActiveSheetGetCellTextByRef(Row, Col)
        If txt = "" Then Exit Sub

        message.sendCommand("DOUBLEONLINE", Row & "|" & Col & "||" & txt.Replace(":", ";"), "", "", "")

    End Sub

    ''' <summary>
    ''' Fills an adjustment line from a warehouse bin through writeAssociatedColumn, which receives
    ''' SomethingMapped by reference. ContrSideFlg selects the contra tag set (39, 40, 19, 20, 22,
    ''' 50) or the main set (30, 31, 17, 18, 11, 26).
    ''' </summary>
    Public Sub updateADJLine(ByVal row As Long, ByRef SomethingMapped As Boolean, ByVal searchWarehouseBin As SageLine200stockLocBins.SageLine200wareBins, ByVal TLQty As Double, ByVal TLStock As String, ByVal ContrSideFlg As Boolean, ByVal clearTLContraLoc_BIN As Boolean)

        If ContrSideFlg Then
            If Not IsNothing(searchWarehouseBin) Then
                ' With a bin, cost of sale is LastCost times TLQty; for example, a last cost of
                ' 2.5 and quantity 4 write 10. Tag 65 receives InStock on either side.
                writeAssociatedColumn(SomethingMapped, row, 39, searchWarehouseBin.WhareHouse, False)
                writeAssociatedColumn(SomethingMapped, row, 40, searchWarehouseBin.Bin, False)
                writeAssociatedColumn(SomethingMapped, row, 19, searchWarehouseBin.free, False)                        '  TL Contra Free
                writeAssociatedColumn(SomethingMapped, row, 20, searchWarehouseBin.InStock, False)                     '  TL Contra In Stock

                writeAssociatedColumn(SomethingMapped, row, 22, searchWarehouseBin.LastCost, False)                    '  TL Unit Cost <--
                writeAssociatedColumn(SomethingMapped, row, 50, CDbl(searchWarehouseBin.LastCost) * TLQty, False) '  TL Cost of Sale <--
                writeAssociatedColumn(SomethingMapped, row, 65, searchWarehouseBin.InStock, False)
            Else
                ' Without a bin, location and bin are cleared only when clearTLContraLoc_BIN is
                ' set. The quantity and cost tags are always zeroed, but tag 65 is not written.
                If clearTLContraLoc_BIN Then writeAssociatedColumn(SomethingMapped, row, 39, "", False)
                If clearTLContraLoc_BIN Then writeAssociatedColumn(SomethingMapped, row, 40, "", False)

                writeAssociatedColumn(SomethingMapped, row, 19, 0, False)                        '  TL Contra Free
                writeAssociatedColumn(SomethingMapped, row, 20, 0, False)                     '  TL Contra In Stock

                writeAssociatedColumn(SomethingMapped, row, 22, 0, False)                    '  TL Unit Cost <--
                writeAssociatedColumn(SomethingMapped, row, 50, 0, False) '  TL Cost of Sale <--
            End If
        Else

            If Not IsNothing(searchWarehouseBin) Then

                writeAssociatedColumn(SomethingMapped, row, 30, searchWarehouseBin.WhareHouse, False)
                writeAssociatedColumn(SomethingMapped, row, 31, searchWarehouseBin.Bin, False)
                writeAssociatedColumn(SomethingMapped, row, 17, searchWarehouseBin.free, False)                           '  TL Free
                writeAssociatedColumn(SomethingMapped, row, 18, searchWarehouseBin.InStock, False)                         '  TL In Stock
                writeAssociatedColumn(SomethingMapped, row, 65, searchWarehouseBin.InStock, False)
                writeAssociatedColumn(SomethingMapped, row, 11, searchWarehouseBin.LastCost, False)                       '  TL Unit Cost  <--
                writeAssociatedColumn(SomethingMapped, row, 26, CDbl(searchWarehouseBin.LastCost) * TLQty, False)   '  TL Cost of Sale  <--
            Else
                If clearTLContraLoc_BIN Then writeAssociatedColumn(SomethingMapped, row, 30, "", False)
                If clearTLContraLoc_BIN Then writeAssociatedColumn(SomethingMapped, row, 31, "", False)
                writeAssociatedColumn(SomethingMapped, row, 17, 0, False)                           '  TL Free
                writeAssociatedColumn(SomethingMapped, row, 18, 0, False)                         '  TL In Stock
                writeAssociatedColumn(SomethingMapped, row, 11, 0, False)                       '  TL Unit Cost  <--
                writeAssociatedColumn(SomethingMapped, row, 26, 0, False)   '  TL Cost of Sale  <--
            End If

        End If

        Dim Ser_Bat As String = ""
        ' The unit, traceability and price all come from the stock item currently loaded in
        ' acc.curDB.stock.rec.
        Dim StockItem As Sage.Accounting.Stock.StockItem = acc.curDB.stock.rec

        If templateStructure.tagDefinitions.GetTagNoByColumnNumber(63) <> 0 Then
            Dim UnitName As String = StockItem.StockUnitName
            writeAssociatedColumn(SomethingMapped, row, 63, UnitName, False)                 '  TL Unit
        End If

        writeAssociatedColumn(SomethingMapped, row, 63, StockItem.StockUnitName, False)                 '  TL Unit

        ' Traceability goes to tag 64 as "Bat" for batch items, "Ser" for serial items and ""
        ' otherwise.
        Select Case StockItem.TraceableType
            Case Sage.Accounting.Stock.TraceableTypeEnum.EnumTraceableTypeBatch
                Ser_Bat = "Bat"
            Case Sage.Accounting.Stock.TraceableTypeEnum.EnumTraceableTypeSerial
                Ser_Bat = "Ser"
            Case Else
                Ser_Bat = ""
        End Select
        writeAssociatedColumn(SomethingMapped, row, 64, Ser_Bat, False)

        ' The band price is fetched only when tag 23, 12 or 27 is mapped, and it is requested with
        ' an empty band name. Tags 12 and 23 get that price, and tag 27 gets it times TLQty; for
        ' example, 3.00 times 4 gives 12.00.
        If (templateStructure.tagDefinitions.GetTagColumnByID(23) > 0) _
            Or (templateStructure.tagDefinitions.GetTagColumnByID(12) > 0) _
            Or (templateStructure.tagDefinitions.GetTagColumnByID(27) > 0) _
        Then
            Dim PriceBandName2 As String = ""

            Dim convPrice As Double = acc.curDB.stock.StockItemGetPriceOnBand(PriceBandName2, 0)
            writeAssociatedColumn(SomethingMapped, row, 12, convPrice, False)                                 '  TL Unit Price
            writeAssociatedColumn(SomethingMapped, row, 23, convPrice, False)                                 '  TL Net Amount
            writeAssociatedColumn(SomethingMapped, row, 27, convPrice * TLQty, False)                 '  TL VAT
        End If

        StockItem = Nothing

    End Sub

    ''' <summary>
    ''' Scans upward from the row above down to row 4, so rows 1 to 3 are never examined, and
    ''' returns the highest SiSeqCol value among rows whose ParentStkCol text equals ParentStkCode.
    ''' The first character of each row's tag 10 text selects "C" or "S" rows when lookAtCompononets
    ''' is True and "O" rows otherwise. It returns 0 when nothing matches or row is 4 or less.
    ''' </summary>
    Public Function getLastHighestBOMSequenceNo(ByVal lookAtCompononets As Boolean, ByVal row As Long, ByVal ParentStkCode As String, ByVal ParentStkCol As Long, ByVal SiSeqCol As Long, ByRef CountedZero As Long) As Long
        Dim ret As Long = 0
        Dim ParentSeqNo As String

        Dim startRow As Long
        startRow = row - 1
        For x As Long = startRow To 4 Step -1
            ParentSeqNo = GetValueStrFromOtherCol(x, 10, False)
            Dim LineStkCode As String = excelHelper.ActiveSheetGetCellTextByRef(x, ParentStkCol)
            If LineStkCode = ParentStkCode Then
                Dim LineType As String = Microsoft.VisualBasic.Left(ParentSeqNo, 1)
                Select Case LineType
                    Case "C", "S"
                        If lookAtCompononets Then
                            Dim SiSeqNo As Long
                            SiSeqNo = CLng(excelHelper.ActiveSheetGetCellTextByRefNumber(x, SiSeqCol))
                            If SiSeqNo > ret Then ret = SiSeqNo
                            ' CountedZero is incremented only while the maximum is still 0 and is
                            ' never reset here, so the caller supplies its start value. The
                            ' nearest rows are seen first: sequence values 0, 10, 0 going upward
                            ' add 1, since the last 0 comes after the maximum has reached 10.
                            If ret = 0 Then CountedZero = CountedZero + 1
                        End If
                    Case "O"
                        If Not lookAtCompononets Then
                            Dim SiSeqNo As Long
                            SiSeqNo = CLng(excelHelper.ActiveSheetGetCellTextByRefNumber(x, SiSeqCol))
                            If SiSeqNo > ret Then ret = SiSeqNo
                            If ret = 0 Then CountedZero = CountedZero + 1
                        End If
                End Select
            End If
        Next

        Return ret

    End Function

    ''' <summary>
    ''' Same upward scan from the row above down to row 4, but with no line-type filter. It returns
    ''' the highest SiSeqCol value among all rows whose ParentStkCol text equals ParentStkCode, or 0
    ''' when none match.
    ''' </summary>
    Public Function getLastHighestOperationSequenceNo(ByVal lookAtCompononets As Boolean, ByVal row As Long, ByVal ParentStkCode As String, ByVal ParentStkCol As Long, ByVal SiSeqCol As Long) As Long
        Dim ret As Long = 0

        Dim startRow As Long
        startRow = row - 1
        For x As Long = startRow To 4 Step -1
            Dim LineStkCode As String = excelHelper.ActiveSheetGetCellTextByRef(x, ParentStkCol)
            If LineStkCode = ParentStkCode Then
                Dim SiSeqNo As Long
                SiSeqNo = CLng(excelHelper.ActiveSheetGetCellTextByRefNumber(x, SiSeqCol))
                If SiSeqNo > ret Then ret = SiSeqNo
            End If
        Next

        Return ret

    End Function


End Class
