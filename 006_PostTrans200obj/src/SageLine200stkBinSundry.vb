Imports System.Object
Imports Sage.ObjectStore
Imports Sage.Utils
Imports Sage.Common.Data
Imports Sage.Accounting.Common
Imports Sage.Accounting.Data
Imports Sage.Accounting.Stock
Imports Sage.Accounting
Imports Sage.Accounting.Common.PeriodYear
Imports Sage.Common.Syntax
Imports Sage.Accounting.PAFBasedAnalysis.Extensions
Imports Sage.MMS
Imports Sage.BusinessLogic
Imports Sage.BusinessLogic.Controls.DataSets
Imports Sage.Common.Services
Imports Sage.Services.Core
Imports Sage.Schedule
Imports Sage.Accounting.Reporting
Imports Sage.Accounting.MMS
Imports Sage.Accounting.Nominal
Imports Sage.Common.Mapping
Imports Sage.Common.Syntax.SQL



Public Class SageLine200stkBinSundry
#Region "Sundry/Lookup functions for stockbin format"

    ''' <summary>
    ''' Splits a composite SbID into its keys, in the same order that SbIDcreateString writes them:
    ''' stock, warehouse, location, bin, then confirmed quantity. Val turns a blank or non-numeric
    ''' field into 0.
    ''' </summary>
    Sub SbIDgetParts(ByVal SbID As String, ByRef StockID As Long, ByRef WarehouseID As Long, ByRef LocationID As Long, ByRef BinID As Long, ByRef ConfirmedQtyInStock As Double)
        ' function to extract the individual key fields from an internal SbID text string representation of the Stock Bin record
        If Len(SbID) > 5 Then
            ' normal situation - break down the SbID to get the individual keys - append a separator character to allow ExtractCode to strip the subfields
            ' this also alllows for special cases where some of the key fields(warehouseID,LocationID or BinID) maybe blank (not 0) - I'm doing this for future compatability - to allow me to later occomodate other bin systems
            SbID = SbID & "_"
            StockID = Val(Tools.Text.ExtractCode(SbID, True, "_"))
            WarehouseID = Val(Tools.Text.ExtractCode(SbID, True, "_"))
            LocationID = Val(Tools.Text.ExtractCode(SbID, True, "_"))
            BinID = Val(Tools.Text.ExtractCode(SbID, True, "_"))
            ConfirmedQtyInStock = Val(Tools.Text.ExtractCode(SbID, True, "_"))
        Else
            ' Too short to hold all five fields, so the stock, location and bin keys come back as
            ' 0.
            StockID = 0
            LocationID = 0 ' notta - only temporary
            BinID = 0 ' notta - only temporary
        End If
    End Sub
    ''' <summary>
    ''' For example, 12, 3, 0, 45 and 7.5 give "12_3_0_45_7.5". The field order must match
    ''' SbIDgetParts.
    ''' </summary>
    Function SbIDcreateString(ByVal StockID As Long, ByVal WarehouseID As Long, ByVal LocationID As Long, ByVal BinID As Long, ByVal ConfirmedQtyInStock As Double) As String
        ' function to create an SbID string from the key parts
        Return CStr(StockID) & "_" & CStr(WarehouseID) & "_" & CStr(LocationID) & "_" & CStr(BinID) & "_" & ConfirmedQtyInStock.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Returns the first of the stock item's warehouse records whose WarehouseDbKey matches, or
    ''' Nothing if none does.
    ''' </summary>
    Function getLocationObjByDbKey(ByVal WharehouseDbKey As Long, ByVal StockItem As Sage.Accounting.Stock.StockItem) As Sage.Accounting.Stock.WarehouseItem
        getLocationObjByDbKey = Nothing
        For Each tWarehouseObj As Sage.Accounting.Stock.WarehouseItem In StockItem.Warehouses
            If CLng(tWarehouseObj.WarehouseDbKey) = WharehouseDbKey Then
                getLocationObjByDbKey = tWarehouseObj
                Exit For
            End If
        Next
    End Function
    Function getLocationObjByName(ByVal WharehouseName As String, ByVal StockItem As Sage.Accounting.Stock.StockItem) As Sage.Accounting.Stock.WarehouseItem
        getLocationObjByName = Nothing
        For Each tWarehouseObj As Sage.Accounting.Stock.WarehouseItem In StockItem.Warehouses
            ' UCase on both sides makes the name match case-insensitive.
            If UCase(tWarehouseObj.Warehouse.Name) = UCase(WharehouseName) Then
                getLocationObjByName = tWarehouseObj
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' This overload is chosen for a String argument and matches by warehouse name, not by key.
    ''' </summary>
    Function getLocationObjByDbKey(ByVal WharehouseName As String, ByVal StockItem As Sage.Accounting.Stock.StockItem) As Sage.Accounting.Stock.WarehouseItem
        getLocationObjByDbKey = Nothing
        For Each tWarehouseObj As Sage.Accounting.Stock.WarehouseItem In StockItem.Warehouses
            If UCase(tWarehouseObj.Warehouse.Name) = UCase(WharehouseName) Then
                getLocationObjByDbKey = tWarehouseObj
                Exit For
            End If
        Next
    End Function
    Function getBinObjByDbKey(ByVal BinDbKey As Long, ByVal WarehouseItemDbKey As Long, ByVal StockItem As Sage.Accounting.Stock.StockItem) As Sage.Accounting.Stock.BinItem
        getBinObjByDbKey = Nothing
        For Each tWarehouseObj As Sage.Accounting.Stock.WarehouseItem In StockItem.Warehouses
            ' The warehouse is matched on its WarehouseItem key, not on WarehouseDbKey.
            If CLng(tWarehouseObj.WarehouseItem) = WarehouseItemDbKey Then
                For Each tBinObj As Sage.Accounting.Stock.BinItem In tWarehouseObj.Bins
                    If CLng(tBinObj.BinItem) = BinDbKey Then
                        getBinObjByDbKey = tBinObj
                        Exit For
                    End If
                Next
                ' Only the first matching warehouse is searched. If its bins hold no match, the
                ' result stays Nothing.
                Exit For
            End If
        Next
    End Function

#End Region


End Class
