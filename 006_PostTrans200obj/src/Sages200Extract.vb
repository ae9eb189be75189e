' Fills the active spreadsheet template with records read from the accounting and manufacturing
' libraries, with one public Sub for each kind of record. Each Sub follows the same sequence. It
' sets importType, Field_PrimaryKey and Field_Desc, gathers criteria from a dialog, copies the
' filter flags into inherited fields and turns on templateStructure.SuperFast. It then calls
' ExtractStart, hands each object to a line writer and ends with ExtractEnd. When GetCodeList
' supplies a list of codes, the Sub looks up those codes one at a time instead of running a
' filtered query, and writes ERROR:CANNOT_FIND markers into the tag-1 column for codes it cannot
' resolve. A False from any line writer stops the walk early; processStrockItem and
' zsubComponentList together walk bill-of-materials versions and their queued sub-components.
Imports Sage.Accounting.Stock
Imports Sage.ObjectStore
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.DataFactory.Factories
Imports Sage.Accounting.PriceBook
Imports Sage.Common.Data
Imports Sage.Accounting.BusinessObjects
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.FixedAssets
Imports Sage.Accounting.VatReturns
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.TradeLedger
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories
Imports Sage.Manufacturing.BusinessObjects.Labour
Imports Sage.Manufacturing.BusinessObjects.Labour.Factories
Imports Sage.Manufacturing.BusinessObjects.Machines
Imports Sage.Manufacturing.BusinessObjects.Machines.Factories
Imports Sage.Manufacturing.BusinessObjects.Tools
Imports Sage.Manufacturing.BusinessObjects.Tools.Factories
Imports Sage.Manufacturing.BusinessObjects.Operations
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.Timesheets
Imports Sage.Accounting.TimesheetAndExpenses

Partial Public Class Sages200Extract : Inherits ExtractCommon

#Region "Sage200 line extract"


    ''' <summary>
    ''' Extracts stock-item discounts. It hands the inherited GetDataFromListFlg, addToExistingData
    ''' and CheckResizeCols fields to the discount criteria dialog in discStk mode, and never reads
    ''' _CheckResizeCols or _addToExistingData. With a code list, each code is a stock code and that
    ''' item's discounts are written in Name order. Without a list, the dialog's discount-group and
    ''' stock keys narrow one query over all stock discounts.
    ''' </summary>
    Public Sub Sage200discStk(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200discStk
        ' Both the key and the description property are Name for stock discounts. Every Sub in
        ' this class sets this pair before ExtractStart, so the shared extract code always starts
        ' with the properties of the record kind being extracted.
        Field_PrimaryKey = "Name"
        Field_Desc = "Name"

        Dim dss As New ImportSage200_discQty
        ' A False from the dialog, for example a cancel, leaves the Sub before any inherited flag
        ' is changed or the template is touched.
        If dss.GetCrtieria(GetDataFromListFlg, addToExistingData, CheckResizeCols, ImportSage200_discQty.discQtyCriterType.discStk) = False Then Exit Sub


        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        templateStructure.SuperFast = True
        ' If ExtractStart returns False, the Sub returns at once and ExtractEnd is not called. No
        ' query or line writing happens after a failed start.
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                ' The stock helper turns each listed code into a database key, and the discount
                ' query filters on that key. A code with no discounts writes nothing and raises no
                ' error.
                Dim stkID As Long = acc.curDB.stock.getIDByCode(Code)

                Dim objs As New StockItemDiscounts
                objs.Query.Sorts.Add(New Sort("Name", True))
                objs.Query.Filters.Add(New Filter("StockItem", stkID))
                For Each obj As StockItemDiscount In objs
                    ' The null check inside the loop shows a critical message naming the listed
                    ' code but does not stop the loop.
                    If IsNothing(obj) Then
                        MsgBox("Cannot find Stock Discount '" & Code & "'", MsgBoxStyle.Critical, Globals.ApplicationName)
                    Else
                        ' The list branch passes True as ExtractLine's second argument, while the
                        ' query branch passes False. A False result leaves only the inner discount
                        ' loop, so the next listed stock code is still processed.
                        If Me.ExtractLine(obj, True, "") = False Then Exit For
                    End If
                Next obj
                row += 1

            Next
        Else
            Dim objs As New StockItemDiscounts
            objs.Query.Sorts.Add(New Sort("Name", True))
            ' A positive discount-group key adds an inner join to CustStockItemDiscount, so only
            ' discounts linked to that customer discount group pass the CustomerDiscountGroupID
            ' filter. A key of zero or below leaves the query unjoined. Example: group key 7 with
            ' stock key 0 returns every stock discount tied to group 7, for any stock item.
            If dss.Criteria_DiscoutGroupDbKey > 0 Then
                Dim join As New Join("StockItemDiscount", "CustStockItemDiscount", "StockItemDiscountID ", "StockItemDiscountID ")
                join.Type = JoinType.inner
                objs.Joins.Add(join)
                objs.Query.Filters.Add(New Filter("CustomerDiscountGroupID", dss.Criteria_DiscoutGroupDbKey))
            End If
            ' The stock filter is ANDed with the group join. For example, group key 7 and stock
            ' key 12 return only stock item 12's discounts that belong to group 7.
            If dss.Criteria_InpStockDbKey > 0 Then objs.Query.Filters.Add(New Filter("StockItem", dss.Criteria_InpStockDbKey))
            For Each obj As StockItemDiscount In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub
    ''' <summary>
    ''' Extracts product-group discounts. It has the same shape as the stock-discount extract, but
    ''' the dialog runs in discGroup mode and codes in the list are stock group names rather than
    ''' stock codes.
    ''' </summary>
    Public Sub Sage200discGrp(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200discGrp
        Field_PrimaryKey = "Name"
        Field_Desc = "Name"

        Dim dss As New ImportSage200_discQty
        If dss.GetCrtieria(GetDataFromListFlg, addToExistingData, CheckResizeCols, ImportSage200_discQty.discQtyCriterType.discGroup) = False Then Exit Sub

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                Dim ErrorMsg As String = ""
                Dim stkID As Long
                ' Each listed code must pass stock-group validation before its key is looked up. A
                ' code that fails is skipped with no message and no sheet marker, and row still
                ' advances for it.
                If acc.curDB.stock.lookup.stockGroup.validate(Code, ErrorMsg, False) = True Then
                    stkID = acc.curDB.stock.lookup.stockGroup.GetIDByName(Code)

                    Dim objs As New ProductGroupDiscounts
                    objs.Query.Sorts.Add(New Sort("Name", True))
                    ' Discounts are matched to the group through ProductGroupDbKey, the same
                    ' property the query branch filters on with Criteria_InpGroupDbKey.
                    objs.Query.Filters.Add(New Filter("ProductGroupDbKey", stkID))
                    For Each obj As ProductGroupDiscount In objs
                        If IsNothing(obj) Then
                            MsgBox("Cannot find Group Discount '" & Code & "'", MsgBoxStyle.Critical, Globals.ApplicationName)
                        Else
                            If Me.ExtractLine(obj, True, "") = False Then Exit For
                        End If
                    Next obj
                End If
                row += 1

            Next
        Else
            Dim objs As New ProductGroupDiscounts
            objs.Query.Sorts.Add(New Sort("Name", True))
            If dss.Criteria_DiscoutGroupDbKey > 0 Then
                ' A positive discount-group key joins ProductGroupDiscount to
                ' CustProdGroupDiscount, so only group discounts assigned to that customer
                ' discount group are returned.
                Dim join As New Join("ProductGroupDiscount", "CustProdGroupDiscount", "ProductGroupDiscountID", "ProductGroupDiscountID")
                join.Type = JoinType.inner
                objs.Joins.Add(join)
                objs.Query.Filters.Add(New Filter("CustomerDiscountGroupID", dss.Criteria_DiscoutGroupDbKey))
            End If

            ' This query is narrowed by Criteria_InpGroupDbKey, not by the stock key used in the
            ' stock-discount extract. Both filters apply together when both keys are positive.
            If dss.Criteria_InpGroupDbKey > 0 Then objs.Query.Filters.Add(New Filter("ProductGroupDbKey", dss.Criteria_InpGroupDbKey))
            For Each obj As ProductGroupDiscount In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts the links between customer discount groups and discounts, keyed on
    ''' CustomerDiscountGroup. It runs two passes: stock-item links from CustStockItemDiscounts,
    ''' then product-group links from CustProdGroupDiscounts. There is no code-list branch; only the
    ''' dialog's three keys shape the queries.
    ''' </summary>
    Public Sub Sage200discLink(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200discLink_stk
        Field_PrimaryKey = "CustomerDiscountGroup"
        Field_Desc = "CustomerDiscountGroup"

        Dim dss As New ImportSage200_discQty
        If dss.GetCrtieria(GetDataFromListFlg, addToExistingData, CheckResizeCols, ImportSage200_discQty.discQtyCriterType.diskLink) = False Then Exit Sub

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim objs As New CustStockItemDiscounts

        ' In the stock-link pass, the customer discount group is filtered directly on
        ' CustomerDiscountGroupDbKey, with no join.
        If dss.Criteria_DiscoutGroupDbKey > 0 Then objs.Query.Filters.Add(New Filter("CustomerDiscountGroupDbKey", dss.Criteria_DiscoutGroupDbKey))
        ' The stock-link pass runs only when no product group was chosen, and the group-link pass
        ' only when no stock item was chosen. Examples: both keys 0 runs both passes; stock key 12
        ' with group key 0 runs only stock links for item 12; group key 4 with stock key 0 runs
        ' only group links for group 4; both keys positive runs neither pass.
        If dss.Criteria_InpGroupDbKey = 0 Then
            If dss.Criteria_InpStockDbKey > 0 Then
                ' Stock-item filtering needs the join to StockItemDiscount, because the
                ' StockItemID filter is applied to the joined discount rows.
                Dim join As New Join("CustStockItemDiscount", "StockItemDiscount", "StockItemDiscountID", "StockItemDiscountID")
                join.Type = JoinType.inner
                objs.Joins.Add(join)
                objs.Query.Filters.Add(New Filter("StockItemID", dss.Criteria_InpStockDbKey))
            End If
            importType = zSage200importType.Sage200discLink_stk
            ' A False from ExtractLine ends only this pass. The group-link pass below still runs
            ' if its own condition holds.
            For Each obj As CustStockItemDiscount In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj

        End If


        If dss.Criteria_InpStockDbKey = 0 Then
            Dim objs2 As New CustProdGroupDiscounts
            If dss.Criteria_DiscoutGroupDbKey > 0 Then objs2.Query.Filters.Add(New Filter("CustomerDiscountGroupDbKey", dss.Criteria_DiscoutGroupDbKey))

            If dss.Criteria_InpGroupDbKey > 0 Then
                ' The group key is applied through a join to ProductGroupDiscount, and
                ' ProductGroupID is filtered on the joined rows. This mirrors the stock join
                ' above.
                Dim join As New Join("CustProdGroupDiscount", "ProductGroupDiscount", "ProductGroupDiscountID", "ProductGroupDiscountID")
                join.Type = JoinType.inner
                objs2.Joins.Add(join)
                objs2.Query.Filters.Add(New Filter("ProductGroupID", dss.Criteria_InpGroupDbKey))
            End If

            ' importType is switched to the group-link kind before this loop, so ExtractLine sees
            ' a different import type for CustProdGroupDiscount objects than for the stock links
            ' written above.
            importType = zSage200importType.Sage200discLink_grp
            For Each obj2 As CustProdGroupDiscount In objs2
                If Me.ExtractLine(obj2, False, "") = False Then Exit For
            Next obj2
        End If

        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts every customer discount group in Name order, with Description as the description
    ''' property. The four arguments are copied into the inherited flags before the common criteria
    ''' dialog, which is the pattern most of the simple extracts below follow.
    ''' </summary>
    Public Sub Sage200disc(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200disc
        Field_PrimaryKey = "Name"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        ' No filter is applied, so any rows already on the sheet are handled only through the
        ' inherited flags such as DontFilterExisting.
        Dim objs As New CustomerDiscountGroups
        objs.Query.Sorts.Add(New Sort("Name", True))
        For Each obj As CustomerDiscountGroup In objs
            If Me.ExtractLine(obj, False, "") = False Then Exit For
        Next obj
        Me.ExtractEnd()
    End Sub
    ''' <summary>
    ''' Extracts every order value discount in Name order, using the common criteria dialog and no
    ''' extra filters.
    ''' </summary>
    Public Sub Sage200ordVal(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200ordVal
        Field_PrimaryKey = "Name"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim objs As New OrderValueDiscounts
        objs.Query.Sorts.Add(New Sort("Name", True))
        For Each obj As OrderValueDiscount In objs
            If Me.ExtractLine(obj, False, "") = False Then Exit For
        Next obj
        Me.ExtractEnd()
    End Sub
    ''' <summary>
    ''' Extracts cost centres in Code order. Cost centres come from the library factory's CreateNew
    ''' collection, not from New.
    ''' </summary>
    Public Sub Sage200CostCentre(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200CostCentre
        Field_PrimaryKey = "Code"
        Field_Desc = "Name"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim objs As CostCentres = Sage.Accounting.SystemManager.CostCentresFactory.Factory.CreateNew
        objs.Query.Sorts.Add(New Sort("Code", True))
        For Each obj As CostCentre In objs
            ' Cost centres with an empty Code are skipped and write no line.
            If obj.Code <> "" Then
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            End If
        Next obj
        Me.ExtractEnd()
    End Sub
    ''' <summary>
    ''' Extracts departments in Code order. Like cost centres, departments with a blank Code are
    ''' left out.
    ''' </summary>
    Public Sub Sage200Depart(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200Depart
        Field_PrimaryKey = "Code"
        Field_Desc = "Name"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub


        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        ' The type is written with its full namespace, which keeps Department unambiguous among
        ' the many imported namespaces.
        Dim objs As Sage.Accounting.SystemManager.Departments = Sage.Accounting.SystemManager.DepartmentsFactory.Factory.CreateNew
        objs.Query.Sorts.Add(New Sort("Code", True))
        For Each obj As Sage.Accounting.SystemManager.Department In objs
            If obj.Code <> "" Then
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            End If
        Next obj
        Me.ExtractEnd()
    End Sub


    ''' <summary>
    ''' Extracts every nominal code in Reference order. It copies the flags and goes straight to
    ''' ExtractStart without calling GetNormalCrtieria, so no criteria dialog is shown for this
    ''' record kind.
    ''' </summary>
    Public Sub Sage200nom(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200nom
        Field_PrimaryKey = "Reference"
        Field_Desc = "Name"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim objs As NominalCodes = Sage.Accounting.NominalLedger.NominalCodesFactory.Factory.CreateNew
        objs.Query.Sorts.Add(New Sort("Reference", True))
        For Each obj As NominalCode In objs
            If Me.ExtractLine(obj, False, "") = False Then Exit For
        Next obj
        Me.ExtractEnd()
    End Sub
    ''' <summary>
    ''' Extracts all price bands in Name order, with Description as the description property.
    ''' </summary>
    Public Sub Sage200priceBand(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200priceBand
        Field_PrimaryKey = "Name"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim objs As New PriceBands
        objs.Query.Sorts.Add(New Sort("Name", True))
        For Each obj As PriceBand In objs
            If Me.ExtractLine(obj, False, "") = False Then Exit For
        Next obj
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts nominal reporting categories in Code order, from the library factory's collection.
    ''' </summary>
    Public Sub Sage200nomRepCat(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200nomRepCat
        Field_PrimaryKey = "Code"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim objs As NominalCategories = Sage.Accounting.NominalLedger.NominalCategoriesFactory.Factory.CreateNew
        objs.Query.Sorts.Add(New Sort("Code", True))
        For Each obj As NominalCategory In objs
            If Me.ExtractLine(obj, False, "") = False Then Exit For
        Next obj
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts stock locations, which are read as Warehouse objects sorted by Name.
    ''' </summary>
    Public Sub Sage200stkLoc(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200stkLoc
        Field_PrimaryKey = "Name"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub
        Dim locs As New Warehouses
        locs.Query.Sorts.Add(New Sort("Name", True))
        For Each loc As Warehouse In locs
            If Me.ExtractLine(loc, False, "") = False Then Exit For
        Next loc

        Me.ExtractEnd()
    End Sub


    ''' <summary>
    ''' Extracts customers. custSuppCriteria.GetCrtieria is called with True for the customer side,
    ''' while the supplier extracts pass False. It receives the inherited list, append and resize
    ''' flags instead of this Sub's _CheckResizeCols and _addToExistingData arguments.
    ''' </summary>
    Public Sub Sage200cust(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200cust
        Field_PrimaryKey = "Reference"
        Field_Desc = "Name"
        If custSuppCriteria.GetCrtieria(True, GetDataFromListFlg, addToExistingData, CheckResizeCols) = False Then Exit Sub

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        ' row starts at the template's current row and advances once for each listed code, found
        ' or not, so each error marker lines up with its code. Example: RowCurrent 12 and codes A,
        ' B, C with B unknown puts ERROR:CANNOT_FIND:B in row 13 of the tag-1 column.
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                ' A new Customers collection is created for each code, and Item(Code) fetches by
                ' reference. A Nothing result is what triggers the error marker.
                Dim objsCust As Customers = CustomersFactory.Factory.CreateNew
                Dim obj As Customer = objsCust.Item(Code)
                If IsNothing(obj) Then
                    excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & Code)
                Else
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
                row += 1
            Next
        Else
            If custSuppCriteria.InpHeadOffice <> "" Then
                Dim hof As Customers = CustomersFactory.Factory.CreateNew
            End If


            Dim objs As Customers = CustomersFactory.Factory.CreateNew
            ' The customer criteria are applied as filters before the Reference sort is added. An
            ' empty result only shows the information message; the loop then writes nothing and
            ' ExtractEnd still runs.
            custSuppCriteria.applyFilterCustomers(objs)
            objs.Query.Sorts.Add(New Sort("Reference", True))
            If objs.Count = 0 Then
                MsgBox("No records found. Try refining you criteria, or press [Clear Criteria] button in the [Extract] window to reset the criteria.", MsgBoxStyle.Information, Globals.ApplicationName)
            End If
            For Each obj As Customer In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If

        Me.ExtractEnd()
    End Sub
    ''' <summary>
    ''' Extracts suppliers. It mirrors the customer extract, calling the criteria dialog with False
    ''' for the supplier side and applyFilterSuppliers for the query.
    ''' </summary>
    Public Sub Sage200supp(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200supp
        Field_PrimaryKey = "Reference"
        Field_Desc = "Name"
        If custSuppCriteria.GetCrtieria(False, GetDataFromListFlg, addToExistingData, CheckResizeCols) = False Then Exit Sub

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting


        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                Dim objsSupp As Suppliers = SuppliersFactory.Factory.CreateNew
                Dim obj As Supplier = objsSupp.Item(Code)
                If IsNothing(obj) Then
                    excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & Code)
                Else
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
                row += 1
            Next
        Else
            ' The supplier filter from the dialog is applied first, then the Reference sort. The
            ' zero-count message is informational only.
            Dim objs As Suppliers = SuppliersFactory.Factory.CreateNew
            custSuppCriteria.applyFilterSuppliers(objs)
            objs.Query.Sorts.Add(New Sort("Reference", True))
            If objs.Count = 0 Then
                MsgBox("No records found. Try refining you criteria, or press [Clear Criteria] button in the [Extract] window to reset the criteria.", MsgBoxStyle.Information, Globals.ApplicationName)
            End If
            For Each obj As Supplier In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts fixed assets keyed on AssetNumber. No sort is added, so assets arrive in the
    ''' collection's default order.
    ''' </summary>
    Public Sub Sage200asset(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200asset
        Field_PrimaryKey = "AssetNumber"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim objs As FixedAssetItems = FixedAssetItemsFactory.Factory.CreateNew
        For Each obj As FixedAssetItem In objs
            If Me.ExtractLine(obj, False, "") = False Then Exit For
        Next
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts customer contacts. It selects customers exactly as the customer extract does, but
    ''' under the contact import type, so ExtractLine receives the same Customer objects with a
    ''' different import type. There is no empty-result message here.
    ''' </summary>
    Public Sub Sage200custCont(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200custCont
        Field_PrimaryKey = "Reference"
        Field_Desc = "Name"
        If custSuppCriteria.GetCrtieria(True, GetDataFromListFlg, addToExistingData, CheckResizeCols) = False Then Exit Sub

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                Dim objsCust As Customers = CustomersFactory.Factory.CreateNew
                Dim obj As Customer = objsCust.Item(Code)
                If IsNothing(obj) Then
                    excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & Code)
                Else
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
                row += 1
            Next
        Else
            If custSuppCriteria.InpHeadOffice <> "" Then
                Dim hof As Customers = CustomersFactory.Factory.CreateNew
            End If

            Dim objs As Customers = CustomersFactory.Factory.CreateNew
            custSuppCriteria.applyFilterCustomers(objs)
            objs.Query.Sorts.Add(New Sort("Reference", True))
            For Each obj As Customer In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts customer delivery data under its own import type. It selects customers as the
    ''' customer extract does, and passes delrec, an empty string declared once, as the third
    ''' argument to every ExtractLine call.
    ''' </summary>
    Public Sub Sage200custDel(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200custDel
        Field_PrimaryKey = "Reference"
        Field_Desc = "Name"
        If custSuppCriteria.GetCrtieria(True, GetDataFromListFlg, addToExistingData, CheckResizeCols) = False Then Exit Sub

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim delrec As String = ""

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                Dim objsCust As Customers = CustomersFactory.Factory.CreateNew
                Dim obj As Customer = objsCust.Item(Code)
                If IsNothing(obj) Then
                    excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & Code)
                Else
                    If Me.ExtractLine(obj, False, delrec) = False Then Exit For
                End If
                row += 1
            Next
        Else
            If custSuppCriteria.InpHeadOffice <> "" Then
                Dim hof As Customers = CustomersFactory.Factory.CreateNew
                MsgBox("custSuppCriteria.InpHeadOffice no longer supported in sage 2000")

            End If

            Dim objs As Customers = CustomersFactory.Factory.CreateNew
            custSuppCriteria.applyFilterCustomers(objs)
            objs.Query.Sorts.Add(New Sort("Reference", True))
            For Each obj As Customer In objs
                If Me.ExtractLine(obj, False, delrec) = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts supplier contacts. It selects suppliers as the supplier extract does, under the
    ''' supplier-contact import type, with no empty-result message.
    ''' </summary>
    Public Sub Sage200suppCont(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200suppCont
        Field_PrimaryKey = "Reference"
        Field_Desc = "Name"
        If custSuppCriteria.GetCrtieria(False, GetDataFromListFlg, addToExistingData, CheckResizeCols) = False Then Exit Sub

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting


        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                Dim objsSupp As Suppliers = SuppliersFactory.Factory.CreateNew
                Dim obj As Supplier = objsSupp.Item(Code)
                If IsNothing(obj) Then
                    excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & Code)
                Else
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
                row += 1
            Next
        Else
            Dim objs As Suppliers = SuppliersFactory.Factory.CreateNew
            custSuppCriteria.applyFilterSuppliers(objs)
            objs.Query.Sorts.Add(New Sort("Reference", True))
            For Each obj As Supplier In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts every product group with no sort and no filter. The roomList variable here is the
    ''' ProductGroups collection itself, not an array of codes.
    ''' </summary>
    Public Sub Sage200stkPrdGrp(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200stkPrdGrp
        Field_PrimaryKey = "Code"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim roomList As New ProductGroups
        For Each room As ProductGroup In roomList
            If Me.ExtractLine(room, False, "") = False Then Exit For
        Next room
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts stock items. The stock criteria dialog runs in stock mode with no price-list
    ''' source. In list mode, codes are resolved through the stock helper's getObjByCode, and
    ''' unknown codes get the ERROR:CANNOT_FIND marker on their own row.
    ''' </summary>
    Public Sub Sage200stk(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200stk
        Field_PrimaryKey = "Code"
        Field_Desc = "Name"
        If stockCriteria.GetStockCrtieria(extractStockCriteria.StockCriteriaTypeRec.stock, GetDataFromListFlg, addToExistingData, CheckResizeCols, False, False, "") = False Then Exit Sub

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting


        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                Dim obj As StockItem = acc.curDB.stock.getObjByCode(Code, False)
                If IsNothing(obj) Then
                    excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & Code)
                Else
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
                row += 1
            Next
        Else

            Dim objs As New StockItems
            ' stockCriteria.applyFilter adds the dialog's stock filters to the collection. The
            ' BOM-type test below is applied afterwards, item by item, in code rather than in the
            ' query.
            stockCriteria.applyFilter(objs)
            If objs.Count = 0 Then
                MsgBox("No records found. Try refining you criteria, or press [Clear Criteria] button in the [Extract] window to reset the criteria.", MsgBoxStyle.Information, Globals.ApplicationName)
            End If

            For Each obj As StockItem In objs
                Dim write As Boolean = False
                ' When any of the four BOM-type boxes is ticked, an item is written only if its
                ' BOMItemType matches one of the ticked types. When none is ticked, every item is
                ' written. Example: with Built and Bought ticked, a Built item and a Bought item
                ' are written, but a Component or Phantom item is skipped.
                If stockCriteria.InpBomStkBuilt = True Or stockCriteria.InpBomStkPhantom = True Or stockCriteria.InpBomStkBought = True Or stockCriteria.InpBOMStkComponent = True Then
                    If stockCriteria.InpBOMStkComponent = True Then
                        If obj.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.Component Then write = True
                    End If
                    If stockCriteria.InpBomStkBuilt = True Then
                        If obj.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.Built Then write = True
                    End If
                    If stockCriteria.InpBomStkPhantom = True Then
                        If obj.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.Phantom Then write = True
                    End If
                    If stockCriteria.InpBomStkBought = True Then
                        If obj.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.Bought Then write = True
                    End If

                Else
                    write = True
                End If

                If write = True Then
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Fills transaction lines with stock items for a sales or purchase document built on the
    ''' template. The Sub reads the document header, optionally picks a supplier price list,
    ''' validates the account and then acts on stockCriteria.retOK. "#UPDATEEXISTING" reprices the
    ''' rows already on the sheet, while "#OVERITE" and "#ADD" extract new lines. Any other retOK
    ''' value does nothing but release the helper objects.
    ''' </summary>
    Public Sub Sage200trans(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, ByVal A1Tag As String)

        importType = zSage200importType.Sage200Trans
        Field_PrimaryKey = "Code"
        Field_Desc = "Name"

        Dim AccountName As String = ""

        Dim ImportTransHeader As New Sage200ImportTransHeader
        Dim POACcodeSelected As Boolean = False

        Dim THAccCodeAutoType As String = ""
        Dim THAccCodeAutoClosingSOP As String = ""

        ' The header object is asked for the account and transaction type, starting from
        ' PostTrans_DataStartRow. Its Boolean result, kept in runningTotalOK, decides whether the
        ' supplier price-list prompt appears below.
        Dim runningTotalOK As Boolean = ImportTransHeader.GetAccountAndTransTypeIfNeedBe(POACcodeSelected, THAccCodeAutoClosingSOP, THAccCodeAutoType, templateStructure.PostTrans_DataStartRow, False, "", False, False)
        Dim acToGetPriceListFrom As String = ""
        ' Only a supplier-side header whose call returned False gets the price-list prompt.
        ' acToGetPriceListFrom becomes the code, a comma and the supplier name, for example
        ' "SUP01, N" for supplier SUP01 named N. It stays empty for customer transactions or if
        ' the user answers No.
        If ImportTransHeader.SalePurchTrans.header.IsCustomer = False Then
            If runningTotalOK = False Then
                acToGetPriceListFrom = ImportTransHeader.THAccCode
                acToGetPriceListFrom &= ", " & acc.curDB.supplier.GetName(acToGetPriceListFrom)
                If MsgBox("Do you want to get list prices for supplier '" & acToGetPriceListFrom & "'?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Globals.ApplicationName) = MsgBoxResult.No Then
                    acToGetPriceListFrom = ""
                End If
            End If
        End If

        ' The stock criteria dialog runs in transaction mode and receives the price-list source
        ' chosen above. A False result ends the Sub before the account is validated.
        If stockCriteria.GetStockCrtieria(extractStockCriteria.StockCriteriaTypeRec.transaction, GetDataFromListFlg, addToExistingData, CheckResizeCols, True, True, acToGetPriceListFrom) = False Then Exit Sub

        If ImportTransHeader.SalePurchTrans.header.IsCustomer = True Then
            ' An invalid account code does not stop the extract on its own. The user decides
            ' through the prompt, whose text states the pricing consequence, and answering No ends
            ' the Sub.
            If acc.curDB.customer.validate(ImportTransHeader.THAccCode, AccountName, SageLine200Customer.custFilters.none) = False Then
                If MsgBox("The account code is not valid.  If a valid account code then will get prices for Customer, other wise STANDARD priceband.  Continue?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Globals.ApplicationName) = MsgBoxResult.No Then Exit Sub
            End If
        Else
            If acc.curDB.supplier.validate(ImportTransHeader.THAccCode, AccountName) = False Then
                If MsgBox("The account code is not valid.  If a valid account code then will get prices for Supplier.  Continue?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Globals.ApplicationName) = MsgBoxResult.No Then Exit Sub
            End If
        End If

        Dim LookupLocalClass As New SageLine200Lookup
        Select Case stockCriteria.retOK
            Case "#UPDATEEXISTING"
                ' Update mode skips ExtractStart and ExtractEnd completely;
                ' PopulateWithStockUpdate walks the existing rows itself.
                PopulateWithStockUpdate(ImportTransHeader, LookupLocalClass)


            Case "#OVERITE", "#ADD"

                AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
                ' Transaction extracts always force DontFilterExisting to True, whatever the
                ' caller wanted.
                DontFilterExisting = True
                templateStructure.SuperFast = True


                ' Grouping by category removes the old data block first. Every row from
                ' PostTrans_DataStartRow to the last used row in tag 7's column is deleted.
                ' Example: data start 10 and last row 40 deletes rows 10 to 40, while a last row
                ' of 10 or less deletes nothing. The template rows are then cleared either way.
                If stockCriteria.InpGroupByCategory Then
                    Dim groupByColumn As Long = templateStructure.tagDefinitions.GetTagByID(7).ExcelColumnNo

                    Dim posLast As Long = excelHelper.ActiveSheetGetLastRowInColumn(groupByColumn)
                    If posLast > templateStructure.PostTrans_DataStartRow Then
                        excelHelper.ActiveSheetRowDelete(templateStructure.PostTrans_DataStartRow, posLast)
                    End If
                    templateStructure.RowClearAllBeforeExtract(False, -1)

                End If

                If ExtractStart(False) = False Then Exit Sub

                Dim IDV As Boolean = False


                Dim nTAG As Long = templateStructure.tagDefinitions.GetTagColumnByID(6)
                Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
                Dim row As Long = templateStructure.RowCurrent

                ' A1 sheet setting 55 is read as a Boolean that defaults to False, and is passed
                ' to ExtractLineTrans in the list branch below.
                Dim InpLinesAppend As Boolean = Globals.a1SheetSettings.GetSettingA1(55, zA1SheetSettings.a1DataTypes.a1boolean, False)

                ' List mode reads stock codes straight from the tag-6 column, starting at
                ' RowCurrent. If the first cell is blank, IDV stays False and the query branch
                ' runs instead.
                If GetDataFromListFlg Then
                    DontFilterExisting = True
                    Dim stockCode As String = excelHelper.ActiveSheetGetCellTextByRef(row, nTAG)
                    ' Each cell's text goes through ExtractCodeIfNeedBe with a comma separator
                    ' before it is used as a stock code. The same step repeats for every following
                    ' cell.
                    Globals.Tools.Text.ExtractCodeIfNeedBe(stockCode, ",")
                    If stockCode <> "" Then
                        IDV = True


                        Dim clr1 As New zClearData
                        ' The sheet is cleared against the tag-6 column before any line is
                        ' written. This happens only once the first code is known to be non-empty.
                        clr1.ClearData(False, zClearData.clearDataOtion.All, 0, False, nTAG)
                        clr1 = Nothing

                        ' The walk stops at the first blank code cell or at the first False from
                        ' ExtractLineTrans. A code that cannot be found writes ERROR:CANNOT_FIND
                        ' on its row, and the walk carries on to the next row.
                        While stockCode <> ""
                            Dim objs As New StockItems
                            ' Stock lookup is by the upper-cased code through the StockItems
                            ' indexer, so "ab1" and "AB1" resolve to the same item.
                            Dim obj As StockItem = objs(UCase(stockCode))
                            If IsNothing(obj) Then
                                excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & stockCode)
                            Else

                                If ExtractLineTrans(obj, ImportTransHeader, LookupLocalClass, InpLinesAppend) = False Then Exit While


                            End If
                            row += 1
                            stockCode = excelHelper.ActiveSheetGetCellTextByRef(row, nTAG)
                            Globals.Tools.Text.ExtractCodeIfNeedBe(stockCode, ",")
                        End While

                    End If
                End If
                ' The query branch also runs when list mode found an empty first cell. A non-blank
                ' header warehouse adds an inner join to WarehouseItem, so only items stocked in
                ' that warehouse are returned, on top of the dialog filters.
                If IDV = False Then
                    Dim objs As New StockItems
                    stockCriteria.applyFilter(objs)
                    If ImportTransHeader.THWarehouse <> "" Then
                        ' The warehouse name from the header is turned into its ID through the
                        ' location lookup before being used as the WarehouseID filter.
                        Dim whs As Long = acc.curDB.stock.lookup.location.GetIDByName(ImportTransHeader.THWarehouse)
                        Dim join As New Join("StockItem", "WarehouseItem", "ItemID", "ItemID")
                        join.Type = JoinType.inner
                        objs.Joins.Add(join)
                        objs.Query.Filters.Add(New Filter("WarehouseID", whs))
                    End If

                    For Each obj As StockItem In objs
                        If ExtractLineTrans(obj, ImportTransHeader, LookupLocalClass, stockCriteria.InpTLUnitPrice) = False Then Exit For

                    Next obj
                End If
                ' EndTransactionExtractProcess runs before ExtractEnd, and only in the overwrite
                ' and add cases.
                Me.EndTransactionExtractProcess()
                Me.ExtractEnd()
        End Select


        LookupLocalClass = Nothing
        ImportTransHeader = Nothing
    End Sub




    ''' <summary>
    ''' Reprices the transaction lines already on the sheet. It scans the tag-6 product column from
    ''' PostTrans_DataStartRow and, for each code that the stock helper can load, calls
    ''' ExtractLineTrans with the caller's header and lookup objects. Group-by-category is switched
    ''' off first, and the Sub stops if no product column is mapped.
    ''' </summary>
    Public Sub PopulateWithStockUpdate(ByVal ImportTransHeader As Sage200ImportTransHeader, ByVal Lookupclass As SageLine200Lookup)
        stockCriteria.InpGroupByCategory = False
        'After extract do the following...
        Dim nTAG As Long = templateStructure.tagDefinitions.GetTagColumnByID(6)
        If nTAG = 0 Then MsgBox("No product column defined.", MsgBoxStyle.Critical, Globals.ApplicationName) : Exit Sub
        Dim clr1 As New zClearData
        ' Only the line data tied to the product column is cleared. The codes themselves are read
        ' afterwards and drive the rest of the Sub.
        clr1.ClearData(True, zClearData.clearDataOtion.LinesOnly, 0, False, nTAG)
        clr1 = Nothing

        Dim row2 As Long = templateStructure.PostTrans_DataStartRow
        Dim consecBlankCells As Long = 0

        Dim stockCode As String = excelHelper.ActiveSheetGetCellTextByRef(row2, nTAG)
        ' The scan ends once five rows in a row are blank or hold unknown codes; any valid code
        ' resets the count. Example: start at row 10 with codes in rows 10 to 12 and rows 13 to 17
        ' blank. The count reaches 5 at row 17, and the loop exits with row2 equal to 18.
        While consecBlankCells <= 4
            ' RowCurrent is moved to every scanned row before any work, so the shared row pointer
            ' matches the cell whose code is being repriced.
            templateStructure.RowCurrent = row2
            If stockCode = "" Then

                consecBlankCells += 1
            Else
                consecBlankCells = 0
                ' GetRecord loads the item into acc.curDB.stock.rec, and that cached record is
                ' what ExtractLineTrans receives. A False from ExtractLineTrans leaves the Sub
                ' without the closing message.
                If acc.curDB.stock.GetRecord(stockCode, False) = True Then
                    If ExtractLineTrans(acc.curDB.stock.rec, ImportTransHeader, Lookupclass, stockCriteria.InpTLUnitPrice) = False Then Exit Sub
                Else
                    consecBlankCells += 1
                End If
            End If

            row2 += 1
            stockCode = excelHelper.ActiveSheetGetCellTextByRef(row2, nTAG)
        End While
        ' The reported row is the first row after the scan ended, which is 18 in the example
        ' above, not the last row updated.
        MsgBox("Updated data to row " & row2, MsgBoxStyle.Information, Globals.ApplicationName)
    End Sub

    ''' <summary>
    ''' Extracts stock adjustment lines for one location. The stock criteria dialog runs in
    ''' transaction mode, then the header above the tag line is read for the two location values.
    ''' Each selected item is passed to ExtractLineADJ with the location code, its name, its
    ''' warehouse key and LocationMDF.
    ''' </summary>
    Public Sub Sage200transADJ(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, ByVal A1Tag As String)

        importType = zSage200importType.Sage200TransAdj
        Field_PrimaryKey = "Code"
        Field_Desc = "Name"


        If stockCriteria.GetStockCrtieria(extractStockCriteria.StockCriteriaTypeRec.transaction, GetDataFromListFlg, addToExistingData, CheckResizeCols, True, False, "") = False Then Exit Sub

        Dim AccountName As String = ""

        ' The header structure must be read before readHeaderValue is called, because the two
        ' values below come from the mappings it loads.
        templateStructControl.ReadTransHeaderStructureAboveTagLine()
        Dim LocationMDF As String = transHeaderMappings.readHeaderValue(25, 0, False)
        Dim currentLocation As String = transHeaderMappings.readHeaderValue(61, 0, False)





        ' An invalid location stops the Sub before ExtractStart. This is the one hard stop in the
        ' Sub; the account problems in the other transaction extract only prompt.
        If acc.curDB.stock.lookup.location.validate(currentLocation, AccountName, False) = False Then
            MsgBox("Location must be valid...", MsgBoxStyle.Critical, Globals.ApplicationName)
            Exit Sub
        End If
        Dim locationName As String = acc.curDB.stock.lookup.location.GetName(currentLocation, False)

        ' The warehouse key is taken from the location's Warehouse object and kept as WHS. The
        ' object reference is dropped once the key is read.
        Dim locWHS As Warehouse = acc.curDB.stock.lookup.location.getObjByCode(currentLocation)
        Dim WHS As Long = locWHS.Warehouse
        locWHS = Nothing



        Dim LookupLocalClass As New SageLine200Lookup

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = True
        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub


        Dim IDV As Boolean = False


        Dim nTAG As Long = templateStructure.tagDefinitions.GetTagColumnByID(6)
        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        ' GetCodeList is called here with True as its last argument. Each listed code is looked up
        ' upper-cased, and unknown codes get the ERROR:CANNOT_FIND marker on their row.
        If GetCodeList(GetDataFromListFlg, roomList, "", True) Then

            For Each Code As String In roomList
                Dim objs As New StockItems
                Dim obj As StockItem = objs(UCase(Code))
                If IsNothing(obj) Then
                    excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & Code)
                Else
                    ' A False from ExtractLineADJ stops the walk in either branch, and ExtractEnd
                    ' still runs afterwards.
                    If ExtractLineADJ(obj, LookupLocalClass, currentLocation, locationName, WHS, LocationMDF) = False Then Exit For
                End If
                row += 1
            Next

        Else
            Dim objs As New StockItems
            stockCriteria.applyFilter(objs)
            For Each obj As StockItem In objs
                If ExtractLineADJ(obj, LookupLocalClass, currentLocation, locationName, WHS, LocationMDF) = False Then Exit For

            Next obj
        End If

        Me.ExtractEnd()


        LookupLocalClass = Nothing
    End Sub


    ''' <summary>
    ''' Extracts labour resources, sorted on Field_PrimaryKey (Reference). In list mode each code is
    ''' a labour group reference, and every resource in that group is written. Resources with a
    ''' blank Reference are skipped in both branches.
    ''' </summary>
    Public Sub Sage200manLabour(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200manLabour
        Field_PrimaryKey = "Reference"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", True) Then
            For Each Code As String In roomList
                If acc.curDB.manufacturing.labourGroup.GetRecord(Code, False) = True Then
                    ' The group is loaded by GetRecord, and its LabLabourResourceGroupID drives
                    ' FetchByLabourResourceGroup. An unknown group code writes nothing and does
                    ' not advance row.
                    Dim objs As LabourResourceCollection = LabourResourceCollectionFactory.Factory.FetchByLabourResourceGroup(acc.curDB.manufacturing.labourGroup.rec.LabLabourResourceGroupID)
                    objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
                    For Each obj As LabourResource In objs
                        If obj.Reference <> "" Then
                            ' A False from ExtractLine leaves only this group's loop, so the next
                            ' listed group is still processed.
                            If Me.ExtractLine(obj, False, "") = False Then Exit For
                        End If
                    Next obj
                    row += 1
                End If
                ' ResetCacheSoft runs after every listed code, found or not, so the next GetRecord
                ' does not reuse this group's cached record.
                acc.curDB.manufacturing.labourGroup.ResetCacheSoft()
            Next
        Else
            Dim objs As LabourResourceCollection = LabourResourceCollectionFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
            For Each obj As LabourResource In objs
                If obj.Reference <> "" Then
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
            Next obj
        End If
        Me.ExtractEnd()
    End Sub




    ''' <summary>
    ''' Extracts machine resources by machine group, the same way the labour extract works by labour
    ''' group. In this Sub, GetCodeList also receives stockCriteria.InpBomCode.
    ''' </summary>
    Public Sub Sage200manMachine(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200manMachine
        Field_PrimaryKey = "Reference"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, stockCriteria.InpBomCode, False) Then
            For Each Code As String In roomList
                If acc.curDB.manufacturing.machinesGroup.GetRecord(Code, False) = True Then
                    ' The group's MachMachineResourceGroupID selects its resources. The group
                    ' cache is soft-reset after each code, as in the labour extract.
                    Dim objs As MachineResourceCollection = MachineResourceCollectionFactory.Factory.FetchByMachineResourceGroup(acc.curDB.manufacturing.machinesGroup.rec.MachMachineResourceGroupID)
                    objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
                    For Each obj As MachineResource In objs
                        If obj.Reference <> "" Then
                            If Me.ExtractLine(obj, False, "") = False Then Exit For
                        End If
                    Next obj
                    row += 1
                End If
                acc.curDB.manufacturing.machinesGroup.ResetCacheSoft()
            Next
        Else
            Dim objs As MachineResourceCollection = MachineResourceCollectionFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
            For Each obj As MachineResource In objs
                If obj.Reference <> "" Then
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
            Next obj
        End If
        Me.ExtractEnd()
    End Sub


    ''' <summary>
    ''' Extracts tool resources by tool group, following the same pattern as the machine extract.
    ''' The ToolToolingResourceGroupID of each loaded group selects its resources.
    ''' </summary>
    Public Sub Sage200manTool(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200manTool
        Field_PrimaryKey = "Reference"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, stockCriteria.InpBomCode, False) Then
            For Each Code As String In roomList
                If acc.curDB.manufacturing.toolsGroup.GetRecord(Code, False) = True Then
                    Dim objs As ToolResourceCollection = ToolResourceCollectionFactory.Factory.FetchByToolResourceGroup(acc.curDB.manufacturing.toolsGroup.rec.ToolToolingResourceGroupID)
                    objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
                    For Each obj As ToolResource In objs
                        If obj.Reference <> "" Then
                            If Me.ExtractLine(obj, False, "") = False Then Exit For
                        End If
                    Next obj
                    row += 1
                End If
                acc.curDB.manufacturing.toolsGroup.ResetCacheSoft()
            Next
        Else
            Dim objs As ToolResourceCollection = ToolResourceCollectionFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
            For Each obj As ToolResource In objs
                If obj.Reference <> "" Then
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts manufacturing operations. In list mode, each code is matched exactly against
    ''' Field_PrimaryKey (Reference) through an Equal filter, with no sort and no blank-reference
    ''' check. In query mode, all operations are sorted by Reference and those with a blank
    ''' Reference are skipped.
    ''' </summary>
    Public Sub Sage200manOpReg(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200manOpReg
        Field_PrimaryKey = "Reference"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            Dim stopExtract As Boolean = False
            For Each Code As String In roomList
                Dim objs As Sage.Manufacturing.BusinessObjects.Operations.OperationCollection = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationCollectionFactory.Factory.CreateNew
                Dim flt2 As New Filter
                flt2.Name = Me.Field_PrimaryKey : flt2.FilterOperator = FilterOperator.Equal : flt2.Value = Code
                objs.Query.Filters.Add(flt2)
                For Each obj As Sage.Manufacturing.BusinessObjects.Operations.Operation In objs
                    ' stopExtract carries a False from ExtractLine out of the inner loop, so the
                    ' outer code loop also ends after row advances.
                    If Me.ExtractLine(obj, False, "") = False Then stopExtract = True : Exit For
                Next obj
                row += 1
                If stopExtract Then Exit For
            Next
        Else
            Dim objs As Sage.Manufacturing.BusinessObjects.Operations.OperationCollection = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationCollectionFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
            For Each obj As Sage.Manufacturing.BusinessObjects.Operations.Operation In objs
                If obj.Reference <> "" Then
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                End If
            Next obj
        End If
        Me.ExtractEnd()
    End Sub


    ''' <summary>
    ''' Extracts the resources of manufacturing operations. Each OperationResource is written with
    ''' its parent operation's Reference and Description joined by a comma as the third ExtractLine
    ''' argument, for example "OP10, Cutting".
    ''' </summary>
    Public Sub Sage200manOpRegRes(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200manOpRegRes
        Field_PrimaryKey = "Reference"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                Dim objs As Sage.Manufacturing.BusinessObjects.Operations.OperationCollection = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationCollectionFactory.Factory.CreateNew
                Dim flt2 As New Filter
                flt2.Name = Me.Field_PrimaryKey : flt2.FilterOperator = FilterOperator.Equal : flt2.Value = Code
                objs.Query.Filters.Add(flt2)
                ' In list mode only the first operation matching the code is used. Its resources
                ' are written, and a missing operation writes nothing.
                Dim obj As Operation = objs.First
                If Not IsNothing(obj) Then
                    For Each objc As OperationResource In obj.OperationResources
                        If Me.ExtractLine(objc, False, obj.Reference & ", " & obj.Description) = False Then Exit For
                    Next objc
                End If
                row += 1
            Next
        Else
            Dim objs As Sage.Manufacturing.BusinessObjects.Operations.OperationCollection = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationCollectionFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
            For Each obj As Sage.Manufacturing.BusinessObjects.Operations.Operation In objs
                For Each objc As OperationResource In obj.OperationResources
                    ' In the query branch, a False from ExtractLine leaves only the current
                    ' operation's resource loop; the next operation is still processed.
                    If Me.ExtractLine(objc, False, obj.Reference & ", " & obj.Description) = False Then Exit For
                Next objc
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts bills of materials through processStrockItem, and can follow sub-assemblies. The
    ''' stock criteria dialog runs in BOM mode, and BOM versioning adds a second choice of which
    ''' versions to include. Items come from the code list or from a stock query. When sub-items are
    ''' wanted, component codes queued in zsubComponentList are processed afterwards until the queue
    ''' is empty.
    ''' </summary>
    Public Sub Sage200manBOM(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200manBOM
        Field_PrimaryKey = "Reference"
        Field_Desc = "Description"
        Dim bomVersionCriteria As New extractStockBOMExtraCriteria

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If stockCriteria.GetStockCrtieria(extractStockCriteria.StockCriteriaTypeRec.bom, GetDataFromListFlg, addToExistingData, CheckResizeCols, False, False, "") = False Then Exit Sub

        ' With versioning on and no BOM code given, the extra version criteria dialog is shown.
        ' With a code given, answering Yes sets latest-only, and answering No shows the dialog.
        ' With versioning off, bomVersionCriteria keeps its initial values.
        If acc.curDB.manufacturing.bom.defaults.useBomVersioning Then
            If stockCriteria.InpBomCode = "" Then
                bomVersionCriteria.GetBOMExtraCrtieria()
            Else
                If MsgBox("Get latest version, else all?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Globals.ApplicationName) = MsgBoxResult.Yes Then
                    bomVersionCriteria.InpLatestOnly = True
                Else
                    bomVersionCriteria.GetBOMExtraCrtieria()
                End If
            End If

        End If

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim subComponentList As New zsubComponentList

        ' The sub-assembly checkbox decides whether each processed BOM also queues its component
        ' stock codes for later processing.
        Dim getSubItems As Boolean = stockCriteria.InpBOMsubAssChk

        Dim stopExtract As Boolean = False

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, stockCriteria.InpBomCode, False) Then
            For Each Code As String In roomList
                If processStrockItem(Code, bomVersionCriteria, row, colPosted, getSubItems, subComponentList) = False Then
                    stopExtract = True
                    Exit For
                End If

            Next
        Else
            Dim objs2 As New StockItems
            stockCriteria.applyFilter(objs2)
            Dim flt21 As New Filter
            ' A BOMItemType of zero or more is required in the query itself, on top of the
            ' dialog's stock filters.
            flt21.Name = "BOMItemType" : flt21.FilterOperator = FilterOperator.GreaterThanOrEqual : flt21.Value = 0
            objs2.Query.Filters.Add(flt21)

            For Each obj2 As StockItem In objs2
                Dim write As Boolean = False
                ' An item is processed only if its type matches a ticked Built, Phantom or Bought
                ' box. If none of the three is ticked, no item in the query is processed.
                If stockCriteria.InpBomIncBuiltChk = True Then
                    If obj2.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.Built Then write = True
                End If
                If stockCriteria.InpBomIncPahntomChk = True Then
                    If obj2.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.Phantom Then write = True
                End If
                If stockCriteria.InpBomIncBoughtChk = True Then
                    If obj2.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.Bought Then write = True
                End If
                If write = True Then
                    If processStrockItem(obj2.Code, bomVersionCriteria, row, colPosted, getSubItems, subComponentList) = False Then
                        stopExtract = True
                        Exit For
                    End If
                End If
            Next obj2
        End If

        ' The queue is worked only if the main pass was not stopped. Each code handed back by
        ' GetNextItemToProcess goes through processStrockItem. The loop ends on an empty code or
        ' on a False result, and zsubComponentList decides which codes it returns.
        If stopExtract = False Then
            If subComponentList.weHaveStuffToDo = True Then
                Dim codeToProcess As String = ""
                codeToProcess = subComponentList.GetNextItemToProcess
                While codeToProcess <> ""
                    If processStrockItem(codeToProcess, bomVersionCriteria, row, colPosted, getSubItems, subComponentList) = False Then Exit While
                    row += 1
                    codeToProcess = subComponentList.GetNextItemToProcess
                End While
            End If
        End If


        subComponentList = Nothing


        Me.ExtractEnd()
        bomVersionCriteria = Nothing
    End Sub

    ''' <summary>
    ''' Writes the BOM records for one stock code and returns False only when ExtractLine does. row
    ''' is passed ByRef and advances once per BOM written. With getSubItems, each written BOM's
    ''' reference is recorded as processed, and the stock codes of its default build package's
    ''' component lines are queued in subComponentList.
    ''' </summary>
    Function processStrockItem(ByVal codeToProcess As String, ByVal bomVersionCriteria As extractStockBOMExtraCriteria, ByRef row As Long, ByVal POSTEDColumnNo As Long, ByVal getSubItems As Boolean, ByVal subComponentList As zsubComponentList) As Boolean
        ' BOMs are fetched by the upper-cased stock code. Nothing in a fetched collection writes
        ' nothing and still returns True.
        Dim boms As BomRecordCollection = BomRecordCollectionFactory.Factory.Fetch(UCase(codeToProcess))
        ' Latest-only keeps the BOM whose BomVersion, converted to Double, is highest and above
        ' zero. Example: versions "1", "3" and "2" pick "3", and "1.10" against "1.9" picks "1.9",
        ' because 1.1 is less than 1.9. If every version is 0 or below, or the value cannot be
        ' converted, nothing is chosen.
        If bomVersionCriteria.InpLatestOnly = True Then
            Dim bomLatest As BomRecord = Nothing
            Dim bomVers As Double = 0
            For Each orddet As BomRecord In boms
                If IsNothing(orddet) Then Continue For
                If CDbl(orddet.BomVersion) > bomVers Then
                    bomLatest = orddet
                    bomVers = CDbl(orddet.BomVersion)
                End If
            Next
            If IsNothing(bomLatest) = False Then
                If Me.ExtractLine(bomLatest, False, "") = False Then Return False
                row += 1
                If getSubItems = True Then
                    subComponentList.addHaveProcessed(bomLatest.Reference)
                    Dim bomComponentLineCollection As BomComponentLineCollection = bomLatest.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection
                    Dim i As Integer = 0
                    For Each bcomLinex As BomComponentLine In bomComponentLineCollection
                        ' Only lines of type BomComponent are queued. Other line types in the
                        ' build package are ignored.
                        If bcomLinex.LineType = BomComponentLineType.BomComponent Then
                            subComponentList.addToDo(bcomLinex.StockCode)
                        End If
                    Next
                    bomComponentLineCollection = Nothing
                End If
            End If
            bomLatest = Nothing
        Else
            For Each obj As BomRecord In boms
                If IsNothing(obj) Then Continue For
                Dim include As Boolean = False

                ' With versioning on, a BOM is written only if its status box was ticked in the
                ' version criteria. For example, with only Active ticked, Obsolete, Retired and
                ' New versions are skipped. With versioning off, every fetched BOM is written.
                If acc.curDB.manufacturing.bom.defaults.useBomVersioning Then
                    Select Case obj.BomVersionStatus
                        Case BomVersionStatus.Active : If bomVersionCriteria.InpActive = True Then include = True
                        Case BomVersionStatus.Obsolete : If bomVersionCriteria.InpObsolete = True Then include = True
                        Case BomVersionStatus.Retired : If bomVersionCriteria.InpRetired = True Then include = True
                        Case BomVersionStatus.[New] : If bomVersionCriteria.InpNew = True Then include = True
                    End Select
                Else
                    include = True
                End If


                If include = True Then
                    If Me.ExtractLine(obj, False, "") = False Then Return False
                    row += 1

                    If getSubItems = True Then
                        subComponentList.addHaveProcessed(obj.Reference)
                        Dim bomComponentLineCollection As BomComponentLineCollection = obj.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection
                        Dim i As Integer = 0
                        For Each bcomLinex As BomComponentLine In bomComponentLineCollection
                            If bcomLinex.LineType = BomComponentLineType.BomComponent Then
                                subComponentList.addToDo(bcomLinex.StockCode)
                            End If
                        Next
                        bomComponentLineCollection = Nothing
                    End If
                End If
            Next
        End If

        ' True is returned whether or not any BOM was found or written, so only an ExtractLine
        ' failure stops the caller.
        Return True

    End Function


    ''' <summary>
    ''' Extracts labour resource groups keyed on GroupReference. Listed codes are loaded through the
    ''' labour group helper, and its cached rec is what gets written. Unknown codes write nothing
    ''' and do not advance row, and the helper's cache is soft-reset after every code.
    ''' </summary>
    Public Sub Sage200manLabourGrp(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200manLabourGrp
        Field_PrimaryKey = "GroupReference"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", True) Then


            For Each Code As String In roomList
                If acc.curDB.manufacturing.labourGroup.GetRecord(Code, False) = True Then
                    If Me.ExtractLine(acc.curDB.manufacturing.labourGroup.rec, False, "") = False Then Exit For
                    row += 1
                End If
                acc.curDB.manufacturing.labourGroup.ResetCacheSoft()
            Next
        Else
            Dim objs As LabourResourceGroupCollection = LabourResourceGroupCollectionFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
            For Each obj As LabourResourceGroup In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub


    ''' <summary>
    ''' Extracts machine resource groups in the same way as labour groups, through the machine group
    ''' helper's GetRecord and rec.
    ''' </summary>
    Public Sub Sage200manMachineGrp(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200manMachineGrp
        Field_PrimaryKey = "GroupReference"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub


        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", True) Then
            For Each Code As String In roomList
                If acc.curDB.manufacturing.machinesGroup.GetRecord(Code, False) = True Then
                    If Me.ExtractLine(acc.curDB.manufacturing.machinesGroup.rec, False, "") = False Then Exit For
                    row += 1
                End If
                acc.curDB.manufacturing.machinesGroup.ResetCacheSoft()
            Next
        Else
            Dim objs As MachineResourceGroupCollection = MachineResourceGroupCollectionFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
            For Each obj As MachineResourceGroup In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub


    ''' <summary>
    ''' Extracts tool resource groups in the same way, through the tool group helper.
    ''' </summary>
    Public Sub Sage200manToolGrp(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200manToolGrp
        Field_PrimaryKey = "GroupReference"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", True) Then
            For Each Code As String In roomList
                If acc.curDB.manufacturing.toolsGroup.GetRecord(Code, False) = True Then
                    If Me.ExtractLine(acc.curDB.manufacturing.toolsGroup.rec, False, "") = False Then Exit For
                    row += 1
                End If
                acc.curDB.manufacturing.toolsGroup.ResetCacheSoft()
            Next
        Else
            Dim objs As ToolResourceGroupCollection = ToolResourceGroupCollectionFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort(Field_PrimaryKey, True))
            For Each obj As ToolResourceGroup In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts project cost groups keyed on Title. Listed codes that getObjByCode cannot find are
    ''' skipped silently, with no marker. The full query is sorted by PCCostGroupID rather than by
    ''' Title.
    ''' </summary>
    Public Sub Sage200projGroup(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200projGroup
        Field_PrimaryKey = "Title"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", True) Then
            For Each Code As String In roomList
                Dim obj As PCCostGroup = acc.curDB.jobCosting.projectGroup.getObjByCode(Code)
                If Not IsNothing(obj) Then
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                    row += 1
                End If
            Next
        Else
            Dim objs As PCCostGroups = PCCostGroupsFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort("PCCostGroupID", True))
            For Each obj As PCCostGroup In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts project cost items keyed on Code. Unknown listed codes are skipped silently, and
    ''' the full query is ordered by PCCostItemTypeID.
    ''' </summary>
    Public Sub Sage200projItem(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200projItem
        Field_PrimaryKey = "Code"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        If GetCodeList(GetDataFromListFlg, roomList, "", True) Then
            For Each Code As String In roomList
                Dim obj As PCCostItem = acc.curDB.jobCosting.costItem.getObjByCode(Code)
                If Not IsNothing(obj) Then
                    If Me.ExtractLine(obj, False, "") = False Then Exit For
                    row += 1
                End If
            Next
        Else
            Dim objs As PCCostItems = PCCostItemsFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort("PCCostItemTypeID", True))
            For Each obj As PCCostItem In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

    Public Sub Sage200projRes(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200projRes
        Field_PrimaryKey = "Title"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub


        templateStructure.SuperFast = True

        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing


        ExtractEnd()

    End Sub

    ''' <summary>
    ''' Extracts projects or project templates as trees through SageLine200ProjectTreeExtract, which
    ''' receives this extractor and the job criteria. In list mode each code is tried first as a
    ''' project template, then as a project code, and a code that is neither gets the
    ''' ERROR:CANNOT_FIND marker. Without a list, either the template tree or every filtered project
    ''' is extracted.
    ''' </summary>
    Public Sub Sage200proj(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200proj
        Field_PrimaryKey = "Code"
        Field_Desc = "Name"

        Dim getTemplates As Boolean = False
        If jobCriteria.GetCrtieria(GetDataFromListFlg, addToExistingData, CheckResizeCols, getTemplates) = False Then Exit Sub

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing

        Dim treeEtract As New SageLine200ProjectTreeExtract(Me, jobCriteria)

        ' When tag 22 has no column, the criteria are flagged with PjProjItemNOTmapped before any
        ' tree is extracted, so the tree extractor sees the flag from the start.
        If templateStructure.tagDefinitions.GetTagColumnByID(22) = 0 Then jobCriteria.PjProjItemNOTmapped = True

        Dim i As Long = 0
        If GetCodeList(GetDataFromListFlg, roomList, "", False) Then
            For Each Code As String In roomList
                Dim projRoot As String = ""
                Dim projTemplate As PCProjectTemplate = acc.curDB.jobCosting.projectTemplate.getObjByCode(Code)
                If Not IsNothing(projTemplate) Then
                    ' A template match passes its own code as the fourth argument, while a project
                    ' match passes an empty string. A False from extractProjectTree ends the code
                    ' loop.
                    If treeEtract.extractProjectTree(i, projTemplate, False, Code, jobCriteria.boldGroups, True, jobCriteria.Criteria_ProjectsRecordsOnly) = False Then Exit For
                Else
                    Dim proj As PCProject = acc.curDB.jobCosting.project.getObjByProjectCode(Code)
                    If IsNothing(proj) Then
                        excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & Code)
                    Else
                        If treeEtract.extractProjectTree(i, proj, False, "", jobCriteria.boldGroups, True, jobCriteria.Criteria_ProjectsRecordsOnly) = False Then Exit For
                    End If
                End If
                i += 1
                row += 1
            Next
        Else

            ' When getTemplates is True, the template tree is extracted on its own and no project
            ' query is run.
            If getTemplates = True Then

                treeEtract.extractTemplateTree(False)
            Else
                Dim objs As PCProjects = PCProjectsFactory.Factory.CreateNew
                ' jobCriteria.applyFilter adds the dialog's filters, and Find runs the query
                ' before the loop enumerates the projects.
                jobCriteria.applyFilter(objs)
                objs.Find()
                For Each obj As PCProject In objs

                    Dim include As Boolean = True
                    If include = True Then
                        If treeEtract.extractProjectTree(i, obj, False, "", jobCriteria.boldGroups, False, jobCriteria.Criteria_ProjectsRecordsOnly) = False Then Exit For
                    End If
                Next
                i += 1
            End If
        End If
        treeEtract = Nothing
        Me.ExtractEnd()
    End Sub

    ''' <summary>
    ''' Extracts stock bin lines through ExtractLineStkBin. In list mode, stock codes are read from
    ''' the tag-6 column until the first blank, and each cell is emptied before its item is written.
    ''' Otherwise the filtered stock query is used. DontFilterExisting is always forced to True, as
    ''' in the other line extracts.
    ''' </summary>
    Public Sub Sage200stkBin(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, ByVal A1Tag As String, ByVal importType As zSage200importType)

        Field_PrimaryKey = "Code"
        Field_Desc = "Name"

        If stockCriteria.GetStockCrtieria(extractStockCriteria.StockCriteriaTypeRec.bins, GetDataFromListFlg, addToExistingData, CheckResizeCols, False, False, "") = False Then Exit Sub

        ' In list mode, an extra set of bin-line criteria is requested after the main stock
        ' criteria dialog.
        If GetDataFromListFlg = True Then stockCriteria.GetStockCrtieria_4StkBimLineExtract()

        Dim AccountName As String = ""

        Dim LookupLocalClass As New SageLine200Lookup

        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = True
        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim IDV As Boolean = False
        Dim nTAG As Long = templateStructure.tagDefinitions.GetTagColumnByID(6)
        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent
        ' mappedOpUnit is True only when tag 39 is mapped to a column number above zero, and it is
        ' passed to every ExtractLineStkBin call.
        Dim mappedOpUnit As Boolean = (templateStructure.tagDefinitions.GetTagByID(39).ExcelColumnNo > 0)


        If GetDataFromListFlg = True Then
            DontFilterExisting = True
            Dim stockCode As String = excelHelper.ActiveSheetGetCellTextByRef(row, nTAG)
            Globals.Tools.Text.ExtractCodeIfNeedBe(stockCode, ",")
            If stockCode <> "" Then
                IDV = True

                Dim clr1 As New zClearData
                ' The sheet is cleared against the tag-6 column once the first code is known to be
                ' non-empty, and this happens before the loop starts.
                clr1.ClearData(True, zClearData.clearDataOtion.All, 0, False, nTAG)
                clr1 = Nothing

                While stockCode <> ""
                    ' Each code cell is blanked before its item is extracted, so rows that cannot
                    ' be found keep only their ERROR:CANNOT_FIND marker.
                    excelHelper.ActiveSheetSetCellTextRef(row, nTAG, "")
                    Dim objs As New StockItems
                    Dim obj As StockItem = objs(UCase(stockCode))
                    If IsNothing(obj) Then
                        excelHelper.ActiveSheetSetCellTextRef(row, colPosted, "ERROR:CANNOT_FIND:" & stockCode)
                    Else

                        If ExtractLineStkBin(obj, LookupLocalClass, stockCriteria, mappedOpUnit) = False Then Exit While


                    End If
                    row += 1
                    stockCode = excelHelper.ActiveSheetGetCellTextByRef(row, nTAG)
                    Globals.Tools.Text.ExtractCodeIfNeedBe(stockCode, ",")
                End While

            End If
        End If
        If IDV = False Then
            Dim objs As New StockItems
            stockCriteria.applyFilter(objs)
            If objs.Count = 0 Then
                MsgBox("No records found. Try refining you criteria, or press [Clear Criteria] button in the [Extract] window to reset the criteria.", MsgBoxStyle.Information, Globals.ApplicationName)
            End If
            For Each obj As StockItem In objs
                ' A False from ExtractLineStkBin stops the query walk. ExtractEnd still runs, and
                ' the lookup helper is released afterwards.
                If ExtractLineStkBin(obj, LookupLocalClass, stockCriteria, mappedOpUnit) = False Then Exit For

            Next obj
        End If

        Me.ExtractEnd()


        LookupLocalClass = Nothing
    End Sub

    ''' <summary>
    ''' Extracts project expense items keyed on Code. Listed codes are resolved through the expense
    ''' item helper, and any that return Nothing are skipped silently. The full query is ordered by
    ''' ParentCategoryID.
    ''' </summary>
    Public Sub Sage200projExpItem(ByVal _CheckResizeCols As Boolean, ByVal _addToExistingData As Boolean, ByVal _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
        importType = zSage200importType.Sage200projExpItem
        Field_PrimaryKey = "Code"
        Field_Desc = "Description"

        CheckResizeCols = _CheckResizeCols
        addToExistingData = _addToExistingData
        AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
        DontFilterExisting = _DontFilterExisting

        If GetNormalCrtieria() = False Then Exit Sub

        templateStructure.SuperFast = True
        If ExtractStart(False) = False Then Exit Sub

        Dim colPosted As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
        Dim row As Long = templateStructure.RowCurrent

        Dim roomList() As String = Nothing
        Dim ErrorMsg As String = ""
        If GetCodeList(GetDataFromListFlg, roomList, "", True) Then
            For Each Code As String In roomList
                Dim ItmCategory As ExpenseCategoryItem = ExpenseCategoryItemFactory.Factory.CreateNew
                ' getObjByCode receives ErrorMsg, which is shared across all listed codes.
                ItmCategory = acc.curDB.jobCosting.expense.expenseItem.getObjByCode(Code, ErrorMsg)
                If Not IsNothing(ItmCategory) Then
                    If Me.ExtractLine(ItmCategory, False, "") = False Then Exit For
                    row += 1
                End If
            Next
        Else
            Dim objs As ExpenseCategoryItems = ExpenseCategoryItemsFactory.Factory.CreateNew
            objs.Query.Sorts.Add(New Sort("ParentCategoryID", True))
            For Each obj As ExpenseCategoryItem In objs
                If Me.ExtractLine(obj, False, "") = False Then Exit For
            Next obj
        End If
        Me.ExtractEnd()
    End Sub

#End Region

End Class
