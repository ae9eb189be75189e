Imports Sage.Manufacturing.BusinessObjects
Imports Microsoft.VisualBasic.ApplicationServices
Imports Sage.Accounting.Invoicing
Imports Sage.Accounting.Purchasing
Imports Sage.Manufacturing.BusinessObjects.Sage200.Stock

Public Class SageLine200ManuWarehouse
    Public Sub ResetAllCache()
    End Sub
    Public Sub ResetCacheSoft()
    End Sub
    ''' <summary>
    ''' Returns False and changes nothing when the stock code is not found.
    ''' </summary>
    Public Function setDefaulManufacturingWarehouse(ByVal stockCode As String, Optional ByVal WarehouseDbKey As Int64 = 0) As Boolean
        Dim mstockItem As Sage.Accounting.Stock.StockItem
        mstockItem = Nothing
        'issue with using code is that for a 200 standard stockitem the key is the code, but it is not guaranteed. Simpler to use the PulseID but here we do not know it
        mstockItem = acc.curDB.stock.getObjByCode(stockCode, False)
        If IsNothing(mstockItem) Then
            Return False
        End If
        Return setDefaulManufacturingWarehouse(mstockItem, WarehouseDbKey)
    End Function

    ''' <summary>
    ''' for the given stock item sets the given warehouse item as the default for Manufacturing purposes, and all others as off
    ''' we assumr at most 1 warehouse item has this property
    ''' if WarehouseDbKey is 0 then uses the first warehouse item (if any exists)
    ''' </summary>
    Public Function setDefaulManufacturingWarehouse(ByVal stockItem As Sage.Accounting.Stock.StockItem, Optional ByVal WarehouseDbKey As Int64 = 0) As Boolean
        Dim ok As Boolean = False
        Dim clearedOne As Boolean = False
        Dim alreadySetOne As Boolean = False
        If WarehouseDbKey = 0 Then
            For Each warItem As Sage.Accounting.Stock.WarehouseItem In stockItem.Warehouses
                WarehouseDbKey = warItem.WarehouseDbKey
                Exit For
            Next
            If WarehouseDbKey = 0 Then
                Return False
            End If
        End If
        ' Every warehouse item is visited, with no early exit, so any other item flagged as
        ' default is cleared. Each Update is written straight away, so an exception part-way
        ' leaves the earlier changes stored.
        For Each warItem As Sage.Accounting.Stock.WarehouseItem In stockItem.Warehouses
            Dim warKey As Int64 = warItem.WarehouseDbKey
            ' fetch the 200 standard object that holds if the given warehouse is the default one
            Dim warKeyM As Sage.Manufacturing.BusinessObjects.Stock.MseWarehouseItemCollection = Sage.Manufacturing.BusinessObjects.Stock.Factories.MseWarehouseItemCollectionFactory.Factory.CreateNew()
            warKeyM.Query.Filters.Add(New Sage.ObjectStore.Filter("WarehouseItemID", warItem))
            warKeyM.Find()
            Dim warMseItem As Sage.Manufacturing.BusinessObjects.Stock.MseWarehouseItem
            ' A warehouse item with no MSE record yet is skipped here; the code after the loop
            ' creates one if needed.
            warMseItem = warKeyM.First()
            If Not (IsNothing(warMseItem)) Then
                If warKey = WarehouseDbKey Then
                    'this is the one we want to be the default
                    If warMseItem.IsDefaultWorksOrderWarehouse Then
                        'this is the one we want to be the default and already is
                        alreadySetOne = True
                        ok = True
                    Else
                        'the one we want to be the default but not yet set
                        warMseItem.IsDefaultWorksOrderWarehouse = True
                        warMseItem.Update()
                        alreadySetOne = True
                        ok = True
                    End If
                Else
                    'this is the not one we want to be the default
                    If warMseItem.IsDefaultWorksOrderWarehouse Then
                        'this is the not one we want to be the default but currently is
                        warMseItem.IsDefaultWorksOrderWarehouse = False
                        warMseItem.Update()
                        clearedOne = True
                    Else
                        'not the one we want to be the default
                    End If
                End If
            End If
        Next
        ' Reached when no existing MSE record matched WarehouseDbKey. A new MSE record is created
        ' and flagged rather than updating an existing one.
        If Not alreadySetOne Then
            'none of current warehouse ones were the default one we want to be the default
            'they are not even a 200 spec object yet
            Dim m_MseWarehouseItem As Sage.Manufacturing.BusinessObjects.Sage200.Stock.MseWarehouseItem
            m_MseWarehouseItem = Sage.Manufacturing.BusinessObjects.Stock.Factories.MseWarehouseItemFactory.Factory.CreateNew()
            ' With WarehouseDbKey 0, the first warehouse item becomes the default.
            If WarehouseDbKey = 0 Then
                m_MseWarehouseItem.WarehouseItemDbKey = stockItem.Warehouses.First().PrimaryKey.GetDbKey()
                m_MseWarehouseItem.IsDefaultWorksOrderWarehouse = True
                m_MseWarehouseItem.Update
                ok = True
            Else
                ' If no warehouse item has WarehouseDbKey, nothing is created and the result stays
                ' False, even if other defaults were cleared above.
                For Each warItem As Sage.Accounting.Stock.WarehouseItem In stockItem.Warehouses
                    If warItem.WarehouseDbKey = WarehouseDbKey Then
                        m_MseWarehouseItem.IsDefaultWorksOrderWarehouse = True
                        m_MseWarehouseItem.WarehouseItemDbKey = warItem.PrimaryKey.GetDbKey
                        m_MseWarehouseItem.Update
                        ok = True
                        Exit For
                    End If
                Next
            End If
        End If
        ' True only when the requested warehouse, or the first one for key 0, ended up flagged as
        ' default.
        Return ok
    End Function
    ''' <summary>
    ''' returns the default manufacturing warehouse for the given stock item
    ''' NB assumes only 1 is the default (hopefully this is enforced in in Sage 200 global
    '''  (it is not in the code behind the program in the go button action)
    ''' </summary>
    Public Function getDefaultManufacturingWarehouse(ByVal stockCode As String) As String
        Dim mstockItem As Sage.Accounting.Stock.StockItem
        getDefaultManufacturingWarehouse = ""
        mstockItem = Nothing
        'issue with using code is that for a 200 standard stockitem the key is the code, but it is not guaranteed. Simpler to use the PulseID but here we do not know it
        mstockItem = acc.curDB.stock.getObjByCode(stockCode, False)
        If IsNothing(mstockItem) Then
            Return ""
        End If
        getDefaultManufacturingWarehouse = getDefaultManufacturingWarehouse(mstockItem)
    End Function
    ''' <summary>
    ''' returns the default manufacturing warehouse for the given stock item
    ''' NB assumes only 1 is the default (hopefully this is enforced in in Sage 200 global
    '''  (it is not in the code behind the program in the go button action)
    ''' </summary>
    Public Function getDefaultManufacturingWarehouse(ByVal stockItem As Sage.Accounting.Stock.StockItem) As String
        getDefaultManufacturingWarehouse = ""
        ' Returns the first flagged warehouse in Warehouses order, as "Name,Description" with no
        ' space, for example "MAIN,Main store". Returns "" when none is flagged or none has an MSE
        ' record.
        For Each warItem As Sage.Accounting.Stock.WarehouseItem In stockItem.Warehouses
            Dim warKeyM As Sage.Manufacturing.BusinessObjects.Stock.MseWarehouseItemCollection = Sage.Manufacturing.BusinessObjects.Stock.Factories.MseWarehouseItemCollectionFactory.Factory.CreateNew()
            warKeyM.Query.Filters.Add(New Sage.ObjectStore.Filter("WarehouseItemID", warItem))
            warKeyM.Find()
            Dim warMseItem As Sage.Manufacturing.BusinessObjects.Stock.MseWarehouseItem
            warMseItem = warKeyM.First()
            If Not (IsNothing(warMseItem)) Then
                If warMseItem.IsDefaultWorksOrderWarehouse Then
                    getDefaultManufacturingWarehouse = warItem.Warehouse.Name & "," & warItem.Warehouse.Description
                    Exit For
                End If
            End If
        Next
        Exit Function
    End Function
End Class
