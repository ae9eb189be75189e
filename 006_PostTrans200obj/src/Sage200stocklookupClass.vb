''' <summary>
''' Groups seven stock-related lookup objects under one instance, so callers can reach each one
''' through a field and reset them all together. Each nested lookup class fills its cached lists
''' once, on first need, by enumerating the matching Sage 200 collection. In those lists, recList
''' maps a key to a display value and idIndex maps each record's database id to a key. The ID and
''' name lookups call LoadRecsIfNeedBe first, so they work without an explicit load, and setting
''' listRead stops later calls from reading the database again. The getObj functions bypass the
''' cache and query Sage on every call.
''' </summary>
Public Class Sage200stocklookupClass
    Public location As New SageLine200location
    Public UOM As New SageLine200UOM
    Public stockGroup As New SageLine200stockGroup
    Public searchCategory As New SageLine200StkAnalysis
    Public adjWOcategories As New SageLine200AdjWOcategories
    Public SOPaddCharge As New SageLine200SOPaddCharge
    Public POPaddCharge As New SageLine200POPaddCharge
    ''' <summary>
    ''' Every lookup held by the fields above is reset here. A new lookup field must be added to
    ''' this list too, or its cached list would survive a reset.
    ''' </summary>
    Sub ResetAllCache()
        Me.location.ResetAllCache()
        Me.UOM.ResetAllCache()
        Me.stockGroup.ResetAllCache()
        Me.searchCategory.ResetAllCache()
        Me.adjWOcategories.ResetAllCache()
        Me.SOPaddCharge.ResetAllCache()
        Me.POPaddCharge.ResetAllCache()
    End Sub
    Class SageLine200POPaddCharge
        Inherits SageLine50_CommonSearch2


        ''' <summary>
        ''' Queries Sage directly on each call, filtering on the Code column even though the
        ''' parameter is a name, and returns the first match.
        ''' </summary>
        Public Function getObjByName(ByVal Name As String) As Sage.Accounting.POP.POPAdditionalCharge
            Dim recs As New Sage.Accounting.POP.POPAdditionalCharges
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", Name))
            Return recs.First
        End Function

        ''' <summary>
        ''' Loads only once: the listRead guard returns at once after the first full pass until the
        ''' cache is reset.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            CodeName = "POP Additional Charge"
            If DebugTimings Then LogStart()
            Dim cnt As Long = 0
            Dim dbitems As New Sage.Accounting.POP.POPAdditionalCharges
            For Each row As Sage.Accounting.POP.POPAdditionalCharge In dbitems
                Dim key As String = row.Name
                If key = "" Then key = "No Desc" 'need this to avoid Key cant be a blank when importing.
                ' Because blank names were just replaced, this test always passes here, so every
                ' charge id reaches idIndex with a non-empty key.
                If key <> "" Then
                    ' Where two charges share a name, only the first is kept in recList, but
                    ' idIndex still maps both ids to that shared name.
                    If Not recList.ContainsKey(key) Then
                        recList.Add(key, key)
                    End If
                End If
                idIndex.add(row.POPAdditionalCharge, key)
                cnt += 1
            Next
            If DebugTimings Then LogEnd("POP Additional Charge:" & cnt, False)
            listRead = True
        End Sub
    End Class
    Class SageLine200SOPaddCharge
        Inherits SageLine50_CommonSearch2


        ''' <summary>
        ''' Like the purchase version, this filters on Code and returns the first hit, or whatever
        ''' First gives for an empty result.
        ''' </summary>
        Public Function getObjByName(ByVal Name As String) As Sage.Accounting.SOP.SOPAdditionalCharge
            Dim recs As New Sage.Accounting.SOP.SOPAdditionalCharges
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", Name))
            Return recs.First
        End Function

        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            CodeName = "SOP Additional Charge"
            If DebugTimings Then LogStart()
            Dim cnt As Long = 0
            Dim dbitems As New Sage.Accounting.SOP.SOPAdditionalCharges
            ' Unlike the purchase charges, recList is keyed by Code with the name as its value,
            ' while idIndex maps the charge id to the name rather than the code.
            For Each row As Sage.Accounting.SOP.SOPAdditionalCharge In dbitems
                Dim key As String = row.Name
                ' Blank names are not replaced here, so a charge with an empty name stays out of
                ' recList but is still added to idIndex with an empty key.
                If key <> "" Then
                    If Not recList.ContainsKey(row.Code) Then
                        recList.Add(row.Code, key)
                    End If
                End If
                idIndex.add(row.SOPAdditionalCharge, key)
                cnt += 1
            Next
            If DebugTimings Then LogEnd("SOP Additional Charge:" & cnt, False)
            listRead = True
        End Sub
    End Class
    Class SageLine200AdjWOcategories
        Inherits SageLine50_CommonSearch1
        ''' <summary>
        ''' Holds the first non-blank category name met during loading; setCategoryifONE relies on
        ''' it.
        ''' </summary>
        Private firstItem As String = ""


        Public Function getObjByName(ByVal Name As String) As Sage.Accounting.Stock.WriteOffCategory
            Dim recs As New Sage.Accounting.Stock.WriteOffCategories
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", Name))
            Return recs.First
        End Function
        ''' <summary>
        ''' Overwrites the caller's category only when exactly one distinct name is cached. For
        ''' example, a single category "Damaged" gives recList.Count = 1, so WOCategory becomes
        ''' "Damaged". With two or more names, or none, the caller's value is left as it was.
        ''' </summary>
        Sub setCategoryifONE(ByRef WOCategory As String)
            Call LoadRecsIfNeedBe()
            If recList.Count = 1 Then
                WOCategory = firstItem
            End If
        End Sub
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            CodeName = "Stock WO Category"
            If DebugTimings Then LogStart()
            Dim cnt As Long = 0
            Dim dbitems As New Sage.Accounting.Stock.WriteOffCategories
            For Each row As Sage.Accounting.Stock.WriteOffCategory In dbitems
                Dim key As String = row.Name
                ' Blank-named categories are skipped entirely, so they are neither counted nor
                ' able to become firstItem.
                If key <> "" Then
                    If Not recList.ContainsKey(key) Then
                        recList.Add(key, key)
                    End If
                    idIndex.add(row.WriteOffCategory, key)
                    ' cnt counts only non-blank rows, so this captures the first named category in
                    ' enumeration order.
                    If cnt = 0 Then firstItem = key
                    cnt += 1
                End If
            Next
            If DebugTimings Then LogEnd("Stock WO Category:" & cnt, False)
            listRead = True
        End Sub
    End Class
    Class SageLine200stockGroup
        Inherits SageLine50_CommonSearch2

        ''' <summary>
        ''' Uses the collection's indexer with the code. If that read raises an error, execution
        ''' resumes and the initial Nothing is returned.
        ''' </summary>
        Public Function getObjByCode(ByVal code As String) As Sage.Accounting.Stock.ProductGroup
            Dim ret As Sage.Accounting.Stock.ProductGroup
            Dim recs As New Sage.Accounting.Stock.ProductGroups
            ret = Nothing
            On Error Resume Next ' ignore failed read (sage code is aweful so can only do this
            ret = recs(code)
            Return ret
        End Function
        ''' <summary>
        ''' Joins the cached group descriptions, each followed by ", ", in the order recList
        ''' enumerates them. The result therefore ends with a trailing ", ", and an empty cache
        ''' gives "".
        ''' </summary>
        Function GetStockGroupsToString() As String
            LoadRecsIfNeedBe()
            Dim info As String = ""
            For Each item In recList
                info += item.Value + ", "
            Next
            Return info
        End Function
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            CodeName = "Stock Group"
            If DebugTimings Then LogStart()
            Dim cnt As Long = 0
            Dim dbitems As New Sage.Accounting.Stock.ProductGroups
            ' Sorting by code before loading decides which group wins when two share a code, and
            ' sets the order in which entries are added.
            dbitems.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))
            For Each row As Sage.Accounting.Stock.ProductGroup In dbitems
                ' The names are swapped here: key holds the description and desc holds the code.
                ' recList therefore maps code to description, and idIndex maps the group id, as a
                ' string, to the code.
                Dim key As String = row.Description
                Dim desc As String = row.Code
                ' Groups with a blank description are left out of both lists but are still counted
                ' in cnt.
                If key <> "" Then
                    If Not recList.ContainsKey(desc) Then
                        recList.Add(desc, key)
                    End If
                    idIndex.add(row.ProductGroup.ToString(), desc)
                End If
                cnt += 1
            Next
            If DebugTimings Then LogEnd("Bank Account:" & cnt, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' Resolves the id in two steps: id to code through idIndex, then code to description
        ''' through recList. For example, an id mapped to "FIN" with the description "Finished
        ''' goods" returns "Finished goods". Any miss in either step returns "#INVALID".
        ''' </summary>
        Function GetNameByID(ByVal ID As Object) As String
            LoadRecsIfNeedBe()
            Dim ret As String = "#INVALID"
            Dim code As String = idIndex.GetCode(ID)
            If code <> "#INVALID" Then
                If recList.ContainsKey(code) Then
                    ret = recList(code)
                End If
            End If
            Return ret
        End Function
    End Class
    Class SageLine200UOM
        Inherits SageLine50_CommonSearch1

        Public Function getObjByName(ByVal code As String) As Sage.Accounting.Stock.Unit
            Dim recs As New Sage.Accounting.Stock.Units
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", code))
            Return recs.First
        End Function

        ''' <summary>
        ''' Returns the unit name stored in idIndex for the id. A blank name counts as not found,
        ''' and then the result is "" when InvalidasBlank is set or "#INVALID" otherwise. Any
        ''' non-empty string from GetCode is returned unchanged.
        ''' </summary>
        Function GetCodeAndNameByID(ByVal ID As Long, Optional ByVal InvalidasBlank As Boolean = False) As String
            LoadRecsIfNeedBe()
            Dim ret As String
            If InvalidasBlank Then
                ret = ""
            Else
                ret = "#INVALID"
            End If
            Dim code As String = idIndex.GetCode(ID)
            If code <> "" Then ret = code
            Return ret
        End Function

        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            CodeName = "UOM Units"
            If DebugTimings Then LogStart()
            Dim cnt As Long = 0
            Dim dbitems As New Sage.Accounting.Stock.Units
            For Each row As Sage.Accounting.Stock.Unit In dbitems
                Dim key As String = row.Name
                ' Units with blank names get no entry in either list, so their ids later resolve
                ' as not found.
                If key <> "" Then
                    If Not recList.ContainsKey(key) Then
                        recList.Add(key, key)
                    End If
                    idIndex.add(row.Unit, key)
                End If
                cnt += 1
            Next
            If DebugTimings Then LogEnd("Bank Account:" & cnt, False)
            listRead = True
        End Sub
        ''' <summary>
        ''' Because recList maps each unit name to itself, a successful lookup returns the same name
        ''' as GetCodeAndNameByID. The two differ only in how a miss is reported.
        ''' </summary>
        Function GetNameByID(ByVal ID As Object) As String
            LoadRecsIfNeedBe()
            Dim ret As String = "#INVALID"
            Dim code As String = idIndex.GetCode(ID)
            If code <> "#INVALID" Then
                If recList.ContainsKey(code) Then
                    ret = recList(code)
                End If
            End If
            Return ret
        End Function

    End Class
    Class SageLine200location
        Inherits SageLine50_CommonSearch2
        Public bins As New SageLine200bins
        ''' <summary>
        ''' Free stock is the in-stock total less every allocation and reservation. For example,
        ''' confirmed 10 + unconfirmed 2 − (stock 3 + BOM 1 + SOP 4 + reserved 0) = 4. The result
        ''' can be negative when allocations exceed stock.
        ''' </summary>
        Function CalcFree(ByVal WharehouseObj As Sage.Accounting.Stock.WarehouseItem) As Double
            Return WharehouseObj.ConfirmedQtyInStock + WharehouseObj.UnconfirmedQtyInStock _
             - (WharehouseObj.QuantityAllocatedStock + WharehouseObj.QuantityAllocatedBOM + WharehouseObj.QuantityAllocatedSOP + WharehouseObj.QuantityReserved)
        End Function

        ''' <summary>
        ''' Adds a warehouse record for a stock item, then a default bin. It retries the whole
        ''' attempt whenever the shared exception handler asks for another try after a Sage
        ''' accounting error. It returns True only after Update and AddBin both complete. Any other
        ''' failure leaves a message in DataErrorText and returns False.
        ''' </summary>
        Function create(ByVal TLStock As String, ByVal TLWarehouse As String, ByRef DataErrorText As String, ByRef StopAllFlg As Boolean, Optional ByVal MaximumLevel As Long = 0, _
                        Optional ByVal MinimumLevel As Long = 0, Optional ByVal ReorderLevel As Long = 0) As Boolean
            Dim success As Boolean
            Dim firstTime As Boolean = True
            Dim ActionDescription As String = "Add Warehouse " & TLStock & " " & TLWarehouse
            Dim ExtraMsg As String = "Sage.Accounting.Stock.WarehouseItems"
            Dim stockWarehouseObj As Sage.Accounting.Stock.WarehouseItem = Nothing
            ' Each pass of this loop re-reads the stock item and calls AddNew again. A retried
            ' attempt therefore starts from a fresh warehouse item rather than reusing the one
            ' that failed.
            While True
                Try
                    Dim recs As New Sage.Accounting.Stock.StockItems
                    Dim stkObj As New Sage.Accounting.Stock.StockItem

                    Dim prefFilter As New Sage.ObjectStore.Filter
                    prefFilter.Name = "Code"
                    prefFilter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
                    prefFilter.Value = TLStock
                    recs.Query.Filters.Add(prefFilter)
                    recs.Find()
                    stkObj = recs.First
                    If IsNothing(stkObj) = False Then
                        stockWarehouseObj = stkObj.Warehouses.AddNew
                        ' Allowables are registered with the exception handler only on the first
                        ' pass, so a retry does not register them twice.
                        If firstTime Then
                            acc.exceptionHandler.AddAllowables(stockWarehouseObj, ExtraMsg)
                        End If
                        firstTime = False
                        stockWarehouseObj.Item = stkObj
                        ' The warehouse object comes from the location lookup on the current
                        ' database, fetched by code. An unknown code surfaces as an exception
                        ' inside this Try.
                        stockWarehouseObj.Warehouse = acc.curDB.stock.lookup.location.getObjByCode(TLWarehouse)
                        stockWarehouseObj.MaximumLevel = MaximumLevel
                        stockWarehouseObj.MinimumLevel = MinimumLevel
                        stockWarehouseObj.ReorderLevel = ReorderLevel
                        ' Update must come before AddBin, since the bin is attached to the
                        ' warehouse item just saved.
                        stockWarehouseObj.Update()
                        ' add the default unspecified bin for the new warehouse
                        stockWarehouseObj.AddBin("Unspecified")
                        success = True
                        Exit While
                    Else
                        ' No exception is raised for a missing item; control falls through to the
                        ' Exit While after the Try, so no retry happens.
                        DataErrorText = "Cannot find stock item " & TLStock
                        success = False
                    End If
                Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                    ' HandleException decides between retrying, which reruns the whole lookup and
                    ' add, and giving up with the current success value.
                    If acc.exceptionHandler.HandleException(stockWarehouseObj, ExtraMsg, ActionDescription, ex, DataErrorText, StopAllFlg, "") Then
                        Continue While
                    Else
                        Exit While
                    End If
                Catch ex As Exception
                    DataErrorText = "Stock item '" & TLStock & " " & TLWarehouse & "' - " & ex.Message

                End Try
                ' Every path that does not continue or exit earlier ends the loop here, so a retry
                ' happens only when the handler asks for it.
                Exit While
            End While
            Return success
        End Function
        ''' <summary>
        ''' Rebuilds the list from every warehouse sorted by name. Each entry shows the name and
        ''' description, with the database key after a run of spaces and a '|'.
        ''' </summary>
        Sub loadToCheckList(ByVal list As CheckedListBox, Optional ByVal locationIDlist As String = "")
            list.Items.Clear()
            Dim recs As New Sage.Accounting.Stock.Warehouses
            recs.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))
            For Each rec As Sage.Accounting.Stock.Warehouse In recs
                Dim wname As String = rec.Name
                Dim descript As String = rec.Description
                Dim wID As String = rec.PrimaryKey.GetDbKey
                If descript = "" Then
                    descript = "No Desc"
                End If
                Dim chkd As Boolean = False
                If locationIDlist <> "" Then
                    ' A leading comma is added to the ID list and the key is wrapped in commas, so
                    ' only whole entries match and are compared case-insensitively. For example,
                    ' "3,12," becomes ",3,12," and checks key 12 but not 2. An ID is matched only
                    ' when a comma follows it in the list.
                    If InStr("," & locationIDlist, "," & wID & ",", CompareMethod.Text) > 0 Then
                        chkd = True
                    End If
                End If
                list.Items.Add(wname & ", " & descript & "                                                                                                        |" & wID, chkd)
            Next
        End Sub
        ''' <summary>
        ''' Finds the item's warehouse record by warehouse name among views whose warehouse type is
        ''' not the Warehouse enum value and which are marked for sales trading. When there is no
        ''' match it returns Nothing and leaves both ByRef levels unchanged. Otherwise it sets
        ''' InStockLevel to confirmed + unconfirmed quantity and FreeStockLevel from CalcFree.
        ''' </summary>
        Function getStkWhareouseItemObjByName(ByVal stockItemObj As Sage.Accounting.Stock.StockItem, ByVal WarehouseName As String, ByRef InStockLevel As Double, ByRef FreeStockLevel As Double) As Sage.Accounting.Stock.WarehouseItem
            Dim recs As New Sage.Accounting.Stock.Views.StockItemWarehouseViews
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("Item", stockItemObj))
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("WarehouseTypeDbKey", Sage.Common.Data.FilterOperator.NotEqual, Sage.Accounting.Stock.WarehouseTypeEnum.Warehouse))
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("UseForSalesTrading", True))
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("[Warehouse].Name", WarehouseName))
            recs.Find()
            If recs.IsEmpty Then
                Return Nothing
            Else
                Dim recitem As Sage.Accounting.Stock.Views.StockItemWarehouseView = recs.First
                Dim retObj As Sage.Accounting.Stock.WarehouseItem = recitem.WarehouseItem
                InStockLevel = recitem.WarehouseItem.ConfirmedQtyInStock + recitem.WarehouseItem.UnconfirmedQtyInStock
                FreeStockLevel = CalcFree(recitem.WarehouseItem)
                recitem = Nothing
                Return retObj
            End If
        End Function
        ''' <summary>
        ''' Same query and result as the overload above, without working out any stock levels.
        ''' </summary>
        Function getStkWhareouseItemObjByName(ByVal stockItemObj As Sage.Accounting.Stock.StockItem, ByVal WarehouseName As String) As Sage.Accounting.Stock.WarehouseItem
            Dim recs As New Sage.Accounting.Stock.Views.StockItemWarehouseViews
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("Item", stockItemObj))
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("WarehouseTypeDbKey", Sage.Common.Data.FilterOperator.NotEqual, Sage.Accounting.Stock.WarehouseTypeEnum.Warehouse))
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("UseForSalesTrading", True))
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("[Warehouse].Name", WarehouseName))
            recs.Find()
            If recs.IsEmpty Then
                Return Nothing
            Else
                Dim recitem As Sage.Accounting.Stock.Views.StockItemWarehouseView = recs.First
                Dim retObj As Sage.Accounting.Stock.WarehouseItem = recitem.WarehouseItem
                recitem = Nothing
                Return retObj
            End If
        End Function
        ''' <summary>
        ''' Only when multiple locations are off, this scans the cached names for one equal to
        ''' "HOME" regardless of case. It then sets the caller's value to that name as stored, for
        ''' example "Home". Otherwise the caller's value is left unchanged.
        ''' </summary>
        Function setHOMEifNoLocations(ByRef setLocation As String)
            If Not acc.curDB.stock.defaults.UseMultipleLocations() Then
                LoadRecsIfNeedBe()
                For Each item As KeyValuePair(Of String, String) In recList
                    If UCase(item.Key) = "HOME" Then setLocation = item.Key
                Next
            End If
        End Function
        ''' <summary>
        ''' Returns the location name for a warehouse id, but only if that name is also a recList
        ''' key. Every other case gives "#INVALID".
        ''' </summary>
        Function GetCodeByID(ByVal ID As Object) As String
            LoadRecsIfNeedBe()
            Dim ret As String = "#INVALID"
            Dim code As String = idIndex.GetCode(ID)
            If code <> "#INVALID" Then
                If recList.ContainsKey(code) Then
                    ret = code
                End If
            End If
            Return ret
        End Function
        ''' <summary>
        ''' Returns the description cached for the id's location name. Loading stored the name
        ''' itself when the description was blank, so a found location never yields an empty
        ''' description.
        ''' </summary>
        Function GetNameByID(ByVal ID As Object) As String
            LoadRecsIfNeedBe()
            Dim ret As String = "#INVALID"
            Dim code As String = idIndex.GetCode(ID)
            If code <> "#INVALID" Then
                If recList.ContainsKey(code) Then
                    ret = recList(code)
                End If
            End If
            Return ret
        End Function
        ''' <summary>
        ''' idIndex is keyed by warehouse name here, so the name is passed as the code. Whatever
        ''' GetIDbyCode returns for an unknown name is passed straight back.
        ''' </summary>
        Function GetIDByName(ByVal Name As String) As Long
            LoadRecsIfNeedBe()
            Dim ret As Long = 0
            ret = idIndex.GetIDbyCode(Name)
            Return ret
        End Function
        ''' <summary>
        ''' Reads a warehouse straight from Sage by indexing with the code. Unlike the stock group
        ''' lookup, a failed read is not suppressed here.
        ''' </summary>
        Public Function getObjByCode(ByVal code As String) As Sage.Accounting.Stock.Warehouse
            Dim recs As New Sage.Accounting.Stock.Warehouses
            Return recs(code)
        End Function

        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            CodeName = "Location"
            If DebugTimings Then LogStart()
            Dim cnt As Long = 0
            ' Use sage database function to get the list of records -- they arent data tables
            If Not acc.curDB.stock.defaults.UseMultipleLocations() Then
                'standard sage does not track locations
                Dim dbitems As New Sage.Accounting.Stock.Warehouses  'these are not just warehouses but locations - assume location = warehouse record in this edition
                ' Both branches load every warehouse sorted by name into recList (name to
                ' description) and idIndex (warehouse id to name), so the same lists are built
                ' whichever setting is active.
                dbitems.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))   'sort by name
                For Each row As Sage.Accounting.Stock.Warehouse In dbitems
                    Dim key As String = row.Name
                    Dim desc As String = row.Description
                    ' A blank description falls back to the name, so name lookups always have
                    ' something to show.
                    If desc = "" Then desc = key
                    ' Duplicate names keep the first description in sorted order, while idIndex
                    ' still records each warehouse id.
                    If Not recList.ContainsKey(key) Then
                        recList.Add(key, desc)
                    End If
                    idIndex.add(row.Warehouse, key)
                Next
            Else
                'this PE has location functionality turned on
                Dim dbitems As New Sage.Accounting.Stock.Warehouses
                dbitems.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))   'sort by name
                For Each row As Sage.Accounting.Stock.Warehouse In dbitems
                    Dim key As String = row.Name
                    Dim desc As String = row.Description
                    ' As in the other branch, an empty description is replaced by the location
                    ' name before caching.
                    If desc = "" Then desc = key
                    If Not recList.ContainsKey(key) Then
                        recList.Add(key, desc)
                    End If
                    idIndex.add(row.Warehouse, key)
                Next
            End If
            If DebugTimings Then LogEnd("Locations:" & cnt, False)
            listRead = True
        End Sub
    End Class
End Class
