' Caches the accounting system's stock search categories and their values, lets a user pick values
' per category through list boxes, turns those picks into a stock item query join, and imports
' category values from sheet tags onto stock items. LoadAllCatRecsIfNeedBe fills the category
' cache once and restores saved picks from a per-company file that SavePersitantList writes;
' several lookups call it first. For each stock item, LoadRelatedItems caches the item's existing
' category rows. GetTagValue reads those rows for output, and ImportProcess compares them with the
' values collected by ImportSetFieldValues. ResetAllCache empties every cache, so the next lookup
' reloads from the database.
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses.Utilities
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.Exceptions.TSE
Imports Sage.Accounting.BusinessLogic.TimesheetAndExpenses
Imports Sage.Accounting.Common
Imports Sage.Accounting.PersistentObjects
Imports Sage.Accounting.Exceptions.Common
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Exceptions.Financials
Imports Sage.IO
Imports Sage.Accounting.Utilities
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Accounting.Stock
Imports Sage.ObjectStore
Public Class SageLine200StkAnalysis

    ''' <summary>
    ''' Categories keyed by upper-cased name. When two names differ only in case, the first one
    ''' loaded is kept. An empty dictionary means nothing is loaded yet, which is how
    ''' LoadAllCatRecsIfNeedBe decides to read the database.
    ''' </summary>
    Private fullrecList As New Dictionary(Of String, SageLine200StkAnalysisCategory)
    ''' <summary>
    ''' Maps a category's database key to its upper-cased name, which is the key into fullrecList.
    ''' GetCategoryNameByID goes through it.
    ''' </summary>
    Private fullIdIndex As New storeLongIndex
    ''' <summary>
    ''' Key of the category whose values are shown in the checked list box, so CategoryChange can
    ''' store that box's ticks back into the right category before switching.
    ''' </summary>
    Private LastCategorySelected As String = ""

    ''' <summary>
    ''' Saved selections as comma-separated entries, each a category name immediately followed by a
    ''' value key. Read from and written to the StockCats file.
    ''' </summary>
    Private PersistanceList As String = ""
    ''' <summary>
    ''' Readable form of the same selections, with entries like 'Name = Value', used only for
    ''' display text.
    ''' </summary>
    Private PersistanceListText As String = ""


    ''' <summary>
    ''' Clears every cache, including the per-item rows and the imported sheet values. The next call
    ''' to LoadAllCatRecsIfNeedBe then rereads the categories and reapplies the saved selections
    ''' from file.
    ''' </summary>
    Sub ResetAllCache()

        fullrecList.Clear()
        fullIdIndex.ResetAllCache()
        LastCategorySelected = ""
        stockRecList.Clear()
        stockRecListByIndex.Clear()
        stockListReadIn.Clear()

    End Sub

    ''' <summary>
    ''' Returns the category's original-case name for a database key, or '#INVALID' when the key is
    ''' unknown. The code treats '#INVALID' from the index as the not-found marker. Loads the cache
    ''' on first use.
    ''' </summary>
    Function GetCategoryNameByID(ID As Long) As String
        LoadAllCatRecsIfNeedBe()

        Dim ret As String = "#INVALID"
        Dim code As String = fullIdIndex.GetCode(ID)

        If code <> "#INVALID" Then
            If fullrecList.ContainsKey(code) Then
                ret = fullrecList(code).Name
            End If
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Finds the library search value record for a category name and value name, both matched
    ''' ignoring case through the upper-cased keys. Returns Nothing when either name is unknown. It
    ''' does not load the cache itself, so it depends on an earlier load, and it queries the
    ''' database on each call.
    ''' </summary>
    Public Function getCategoryValueObj(CategoryName As String, ValueName As String) As Sage.Accounting.Stock.SearchValue


        Dim recObj As Sage.Accounting.Stock.SearchValue = Nothing

        If (fullrecList.ContainsKey(UCase(CategoryName))) Then
            Dim CatObj As SageLine200StkAnalysisCategory = fullrecList(UCase(CategoryName))

            If (CatObj.valList.ContainsKey(UCase(ValueName))) Then
                Dim recs As New Sage.Accounting.Stock.SearchValues
                recs.Query.Filters.Add(New Filter("SearchValueID", CatObj.valList(UCase(ValueName)).dbKey))
                recObj = recs.First
            End If

            CatObj = Nothing
        End If


        Return recObj

    End Function

    ''' <summary>
    ''' Forces a full reload before filling the list box, so the box reflects the database as it is
    ''' now. Items are the upper-cased keys, which CategoryChange uses to index fullrecList.
    ''' </summary>
    Sub LoadAllCategoryToListBox(ByVal ListBox1 As System.Windows.Forms.ListBox)

        ResetAllCache()

        LoadAllCatRecsIfNeedBe()

        ListBox1.Items.Clear()

        For Each KeyValue In fullrecList
            ListBox1.Items.Add(KeyValue.Key)
        Next
    End Sub

    ''' <summary>
    ''' Swaps the checked list box from the category shown before to the one now selected. The old
    ''' category's ticks must be saved first, because the box is cleared and refilled afterwards;
    ''' done in the other order, they would be lost.
    ''' </summary>
    Sub CategoryChange(CategoryListBox As System.Windows.Forms.ListBox, valueCheckedListBox As System.Windows.Forms.CheckedListBox)

        Dim catCode As String

        catCode = CategoryListBox.Text
        If catCode = "" Then
            Exit Sub
        End If

        Dim CatObj As SageLine200StkAnalysisCategory = fullrecList(catCode)
        If IsNothing(CatObj) Then
            Exit Sub
        End If

        ' Nothing to save on the first switch after a reset, when no category has been shown yet.
        If LastCategorySelected <> "" Then
            Dim OldCatObj = fullrecList(LastCategorySelected)

            OldCatObj.SelValueList.Clear()

            ' Checked items are valList keys, because the box is filled from those keys below, so
            ' the lookup by item text finds the value.
            For Each item As String In valueCheckedListBox.CheckedItems
                Dim x = item.ToString
                Dim valOb = OldCatObj.valList(x)

                If Not IsNothing(valOb) Then
                    Dim NewParam As New SageLine200StkAnalysisValue
                    NewParam.dbKey = valOb.dbKey
                    NewParam.Name = valOb.Name

                    OldCatObj.SelValueList.Add(x, NewParam)
                End If
            Next
        End If

        LastCategorySelected = catCode

        valueCheckedListBox.Items.Clear()

        ' Values already in SelValueList, whether ticked earlier or restored from the saved file,
        ' come back ticked.
        For Each catVals In CatObj.valList

            If CatObj.SelValueList.ContainsKey(catVals.Key) Then
                valueCheckedListBox.Items.Add(catVals.Key, True)
            Else
                valueCheckedListBox.Items.Add(catVals.Key, False)
            End If
        Next


    End Sub

    ''' <summary>
    ''' Builds a summary of the selections. Each later category is put in front: with A holding X
    ''' and Y, then B holding Z, the result is 'B = Z, A = X, Y'. Categories with no selections are
    ''' left out, and an empty string means nothing is selected.
    ''' </summary>
    Function GetSelectedList() As String
        Dim ret As String = ""

        For Each KeyValue In fullrecList

            If KeyValue.Value.SelValueList.Count > 0 Then

                Dim Vals As String = ""

                For Each paramValue In KeyValue.Value.SelValueList
                    If Vals <> "" Then
                        Vals = Vals & ", " & paramValue.Key
                    Else
                        Vals = paramValue.Key
                    End If
                Next

                If ret <> "" Then
                    ret = KeyValue.Key & " = " & Vals & ", " & ret
                Else
                    ret = KeyValue.Key & " = " & Vals
                End If
            End If
        Next

        Return ret

    End Function

    ''' <summary>
    ''' Restricts a stock item query to items that have at least one selected value in any category.
    ''' All selected value keys go into one inner join on the item's search rows, with the filters
    ''' combined by OR, so picks in different categories widen the match rather than narrow it. With
    ''' no selections the query is left unchanged.
    ''' </summary>
    Sub ApplFilter(recs As Sage.Accounting.Stock.StockItems)

        Dim LookupList As New List(Of Sage.Common.Data.DbKey)

        For Each KeyValue In fullrecList

            If KeyValue.Value.SelValueList.Count > 0 Then

                Dim Vals As String = ""

                For Each paramValue In KeyValue.Value.SelValueList
                    LookupList.Add(paramValue.Value.dbKey)
                Next
            End If
        Next

        If LookupList.Count > 0 Then
            Dim joinobj As New Sage.ObjectStore.Join("StockItem", "StockItemSearchCatVal", "ItemID", "ItemID")
            joinobj.Type = Sage.Common.Data.JoinType.join_Innner

            Dim Cnt As Long = 1
            joinobj.Filters.LogicalOperator = Sage.Common.Data.LogicalOperator.logical_Or
            For Each searchVal In LookupList
                joinobj.Filters.Add(New Filter("SearchValueID", Sage.Common.Data.FilterOperator.Equal, CLng(searchVal)))
                Cnt = Cnt + 1
            Next
            recs.Joins.Add(joinobj)
        End If

    End Sub
    ''' <summary>
    ''' Loads the categories and their values once, and returns at once while fullrecList holds
    ''' anything. The saved list is read before the loop because each value's selected state is
    ''' restored from it as the value is loaded.
    ''' </summary>
    Sub LoadAllCatRecsIfNeedBe()

        If fullrecList.Count > 0 Then
            Exit Sub
        End If

        LoadPersitantList()

        If DebugTimings Then
            LogStart()
        End If

        Dim Cnt As Long = 0
        Dim WasError As Boolean = False

        Dim cats As New SearchCategories

        For Each cat As Sage.Accounting.Stock.SearchCategory In cats
            Dim mainRec As New SageLine200StkAnalysisCategory
            With mainRec
                .Name = cat.Name
                .dbKey = cat.SearchCategory
            End With

            ' A category whose upper-cased name is already present is not added again. Its ID is
            ' still indexed under that name.
            If fullrecList.ContainsKey(UCase(cat.Name)) = False Then
                fullrecList.Add(UCase(cat.Name), mainRec)
            End If

            fullIdIndex.add(cat.SearchCategory, UCase(cat.Name))

            For Each Vals As Sage.Accounting.Stock.SearchValue In cat.SearchValues
                Dim newRec As New SageLine200StkAnalysisValue
                With newRec
                    .Name = Vals.Name
                    .dbKey = Vals.SearchValue
                End With

                If mainRec.valList.ContainsKey(UCase(newRec.Name)) = False Then
                    mainRec.valList.Add(UCase(newRec.Name), newRec)
                End If
                mainRec.idIndex.add(Vals.SearchValue, UCase(newRec.Name))

                ' A value is restored as selected when the category name followed by the value's
                ' key occurs as a whole entry in the saved text, ignoring case. For example, category
                ' Colour with key 12 matches "Colour12".
                If InStr(", " & PersistanceList.Trim() & ",", ", " & mainRec.Name & CStr(newRec.dbKey) & ",", CompareMethod.Text) > 0 Then
                    Dim NewParam As New SageLine200StkAnalysisValue
                    With NewParam
                        .Name = newRec.Name
                        .dbKey = newRec.dbKey
                    End With

                    If mainRec.SelValueList.ContainsKey(UCase(newRec.Name)) = False Then
                        mainRec.SelValueList.Add(UCase(newRec.Name), NewParam)
                    End If
                End If
            Next
        Next

        If DebugTimings Then
            LogEnd("Locations:" & CStr(Cnt), False)
        End If

    End Sub

    ''' <summary>
    ''' Fetches the item-category row whose own key is DbKey, the value kept in
    ''' SageLine200StkAnalysisValues.dbKey.
    ''' </summary>
    Private Function getItemobjByDbKey(DbKey As Long) As Sage.Accounting.Stock.StockItemSearchCatVal

        Dim recs As New Sage.Accounting.Stock.StockItemSearchCatVals
        recs.Query.Filters.Add(New Filter("StockItemSearchCatVal", DbKey))

        Return recs.First

    End Function

    ''' <summary>
    ''' Caches the stock item's category rows in two forms. stockRecList is keyed by upper-cased
    ''' category name and keeps the first row per category. stockRecListByIndex numbers the rows
    ''' from 1 in the order the item returns them. Returns True in every path, so callers always go
    ''' on to read the lists.
    ''' </summary>
    Private Function LoadRelatedItems(StkCode As String, StkItem As Sage.Accounting.Stock.StockItem, ByRef StopFlg As Boolean) As Boolean
        ' The static code persists across calls, so the item's search rows are only re-read when
        ' the stock code changes or the lists have been cleared. Consecutive calls for the same
        ' code reuse the lists built for it.
        Static lastStkItmCodeOnTSPricesCached As String
        Dim ret As Boolean = False

        If StkCode <> lastStkItmCodeOnTSPricesCached OrElse stockRecListByIndex.Count = 0 Then
            lastStkItmCodeOnTSPricesCached = StkCode

            stockRecList.Clear()
            stockRecListByIndex.Clear()

            Dim Cnt As Long = 0
            Dim idx As Long = 1
            Dim WasError As Boolean = False

            For Each StkItmObj As Sage.Accounting.Stock.StockItemSearchCatVal In StkItem.SearchCategories

                Dim recList As New SageLine200StkAnalysisValues
                ' Names come from the category cache, so a category key missing from it yields
                ' '#INVALID' as the name.
                Dim CatName As String = GetCategoryNameByID(StkItmObj.SearchCategoryDbKey)

                With recList
                    .dbKey = StkItmObj.StockItemSearchCatVal
                    .CatdbKey = StkItmObj.SearchCategoryDbKey
                    .CatName = CatName
                    .ValdbKey = StkItmObj.SearchValueDbKey
                    .ValName = StkItmObj.ValueName
                End With

                If stockRecList.ContainsKey(UCase(CatName)) = False Then
                    stockRecList.Add(UCase(CatName), recList)
                End If
                ' Numbering counts every row, including a second row for a category already in
                ' stockRecList, so tag positions follow the item's row order.
                stockRecListByIndex.Add(idx, recList)
                idx = idx + 1
            Next

        End If
        ret = True
        Return ret
    End Function
    ''' <summary>
    ''' One category/value pair read from the sheet; AddToNewList stores both names upper-cased.
    ''' </summary>
    Public Class SageLine200StkAnalysisValuesFromSheet
        Public CatName As String = ""
        Public ValName As String = ""
    End Class


    ''' <summary>
    ''' One existing category row on a stock item: the names and keys of its category and value,
    ''' plus dbKey, the row's own key used to fetch it for update.
    ''' </summary>
    Public Class SageLine200StkAnalysisValues
        Public CatName As String = ""
        Public CatdbKey As Long = 0
        Public ValName As String = ""
        Public ValdbKey As Long = 0
        Public dbKey As Long = 0
        Public hasChanged As Boolean = False
    End Class

    ''' <summary>
    ''' A category. valList holds every value by upper-cased name, SelValueList holds the user's
    ''' selected subset under the same keys, and idIndex maps value keys to those names.
    ''' </summary>
    Public Class SageLine200StkAnalysisCategory
        Public Name As String = ""
        Public dbKey As Long = 0
        Public valList As New Dictionary(Of String, SageLine200StkAnalysisValue)
        Public SelValueList As New Dictionary(Of String, SageLine200StkAnalysisValue)
        Public idIndex As New storeLongIndex
    End Class

    ''' <summary>
    ''' A search value's display name and database key.
    ''' </summary>
    Public Class SageLine200StkAnalysisValue
        Public Name As String = ""
        Public dbKey As Long = 0
    End Class


    ''' <summary>
    ''' Per-item row caches, filled by LoadRelatedItems for the stock code it read last.
    ''' </summary>
    Dim stockRecList As New Dictionary(Of String, SageLine200StkAnalysisValues)
    Dim stockRecListByIndex As New Dictionary(Of Long, SageLine200StkAnalysisValues)
    ''' <summary>
    ''' Sheet values keyed by analysis number. ImportSetFieldValues fills it and ImportProcess
    ''' applies it; only ResetAllCache empties it.
    ''' </summary>
    Dim stockListReadIn As New Dictionary(Of Long, SageLine200StkAnalysisValuesFromSheet)
    ''' <summary>
    ''' Set once any import value is recorded; ImportProcess does nothing until then.
    ''' </summary>
    Dim haveAReasonToProcess As Boolean = False

    ''' <summary>
    ''' Returns the tag's text for a stock item. The item's category rows are reloaded only when the
    ''' stock code changes.
    ''' </summary>
    Public Function GetTagValue(StkCode As String, StkItem As Sage.Accounting.Stock.StockItem, TagID As Long, ByRef StopFlg As Boolean) As String


        If LoadRelatedItems(StkCode, StkItem, StopFlg) Then
            Return GetTagValue(TagID)
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' The last two digits of the tag pick the field: 10 gives the category name, 20 the value
    ''' name, and anything else an empty string. The leading digits pick the row. For TagID 8120,
    ''' getAnalNumber gives 1, so the row is 2 and the value name of the item's second row is
    ''' returned. A row past the end gives an empty string.
    ''' </summary>
    Private Function GetTagValue(TagID As Long) As String
        Dim ret As String = ""
        Dim tValue As Object = Nothing
        Dim tsrNo As Long = getAnalNumber(TagID) + 1


        Select Case CLng(Right(CStr(TagID), 2))
            Case 10
                If tsrNo <= stockRecListByIndex.Count Then
                    ret = stockRecListByIndex(tsrNo).CatName
                End If
            Case 20
                If tsrNo <= stockRecListByIndex.Count Then
                    ret = stockRecListByIndex(tsrNo).ValName
                End If
        End Select

        Return ret

    End Function

    ''' <summary>
    ''' Turns the tag's leading digits into an analysis number counted from 0. Four-digit tags use
    ''' the first two digits and five-digit tags the first three, each less 80: 8010 gives 0, and
    ''' 10120 gives 101 - 80 = 21.
    ''' </summary>
    Private Function getAnalNumber(TagID As Long) As Long
        Dim tagAsText As String
        Dim offVal As Long

        tagAsText = TagID
        offVal = Val(Left(tagAsText, 2))

        If Len(tagAsText) = 5 Then
            offVal = Val(Left(tagAsText, 3))
        End If

        Return offVal - 80

    End Function


    ''' <summary>
    ''' Records one imported cell against the tag's analysis number without touching the database.
    ''' The same suffix rule as GetTagValue decides whether the cell is the category or the value.
    ''' The number is used as the key as is, without the +1 that GetTagValue adds. The database
    ''' write happens later, in ImportProcess.
    ''' </summary>
    Public Function ImportSetFieldValues(Tag As zTag, stkGroup As Sage.Accounting.Stock.StockItem, CellValue As Object, ByRef DataErrorText As String) As Boolean
        haveAReasonToProcess = True

        Dim ret As Boolean = False

        Dim tsrNo As Long = getAnalNumber(Tag.TagID)

        Select Case CLng(Right(CStr(Tag.TagID), 2))
            Case 10
                AddToNewList(1, tsrNo, CellValue)
            Case 20
                AddToNewList(2, tsrNo, CellValue)
        End Select


        Return ret

    End Function

    ''' <summary>
    ''' Creates the entry for a unit number on first use, so a category cell and a value cell with
    ''' the same number fill the same entry in either order. Values are upper-cased to match the
    ''' upper-cased keys used for lookups.
    ''' </summary>
    Private Sub AddToNewList(fieldNo As Long, unitNumber As Long, CellValue As Object)

        If stockListReadIn.ContainsKey(unitNumber) = False Then

            Dim my = New SageLine200StkAnalysisValuesFromSheet

            stockListReadIn.Add(unitNumber, my)
        End If
        Dim x = stockListReadIn(unitNumber)

        Select Case fieldNo
            Case 1
                x.CatName = UCase(CellValue)
            Case 2
                x.ValName = UCase(CellValue)
        End Select

        x = Nothing
    End Sub

    ''' <summary>
    ''' Applies the collected sheet pairs to a stock item, after loading the item's current rows.
    ''' For each pair whose category the item already has, the row's value is replaced when the
    ''' names differ. A missing search value, or an error other than a library exception, sets
    ''' DataErrorText and stops the import for this item.
    ''' </summary>
    Public Function ImportProcess(StkCode As String, StockItem As Sage.Accounting.Stock.StockItem, ByRef DataErrorText As String, ByVal StopAllFlg As Boolean) As Boolean
        Dim ret As Boolean = False
        If haveAReasonToProcess = False Then
            Exit Function
        End If
        ' take the list read in, and set against the stock item


        LoadRelatedItems(StkCode, StockItem, StopAllFlg)

        For Each param In stockListReadIn

            Dim newType As SageLine200StkAnalysisValuesFromSheet
            newType = param.Value

            ' Sheet category names are upper-cased, matching the keys of stockRecList.
            If stockRecList.ContainsKey(newType.CatName) Then
                Dim tgType As SageLine200StkAnalysisValues
                tgType = stockRecList(newType.CatName)

                ' The row is written only when the stored value name differs from the upper-cased
                ' sheet value.
                If tgType.ValName <> UCase(newType.ValName) Then

                    ' Really do the Posting
                    Dim catValObj = getItemobjByDbKey(tgType.dbKey)

                    Dim recDesc As String = "Update Stock Search value " & StkCode & " Cat:" & tgType.CatName & " = " & tgType.ValName
                    Dim recType As String = "Sage.Accounting.Stock.StockItemSearchCatVal"
                    ' Registers the row with the shared exception handler before any write
                    ' attempt; HandleException below is given the same object and type.
                    acc.exceptionHandler.AddAllowables(catValObj, recType)

                    ' Retries the update while the handler returns nonzero for a library
                    ' exception. Zero ends the loop without an error return, and the next pair is
                    ' processed.
                    Do
                        Try
                            ' The new value is looked up within the row's own category, by name
                            ' ignoring case.
                            Dim searchValObj = getCategoryValueObj(tgType.CatName, newType.ValName)
                            If IsNothing(searchValObj) Then
                                DataErrorText = "Stock Search value not found in tag Cat:" & tgType.CatName & " = " & newType.ValName
                                Return ret
                            End If
                            catValObj.SearchValue = searchValObj
                            catValObj.Update()
                            Exit Do
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            If acc.exceptionHandler.HandleException(catValObj, recType, recDesc, ex, DataErrorText, StopAllFlg, "") <> 0 Then
                                ' yes loop back around
                            Else
                                Exit Do
                            End If
                        Catch ex As Exception
                            DataErrorText = "Update Stock Search value item in tag Cat:" & tgType.CatName & " = " & tgType.ValName & "' - " & ex.Message
                            Return ret
                        End Try
                    Loop

                End If

                tgType = Nothing

            Else

                ' Really do the Posting

                Dim catValObj = New Sage.Accounting.Stock.StockItemSearchCatVal
                Dim recDesc As String = "Create Stock Search value " & StkCode & " Cat:" & newType.CatName & " = " & newType.ValName
                Dim recType As String = "Sage.Accounting.Stock.StockItemSearchCatVal"
                acc.exceptionHandler.AddAllowables(catValObj, recType)

                Do
                    Try
                        Exit Do
                    Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                        If acc.exceptionHandler.HandleException(catValObj, recType, recDesc, ex, DataErrorText, StopAllFlg, "") <> 0 Then
                            ' yes loop back around
                        Else
                            Exit Do
                        End If
                    Catch ex As Exception
                        DataErrorText = "Update Stock Search value item in tag Cat:" & newType.CatName & " = " & newType.ValName & "' - " & ex.Message
                        Return ret
                    End Try
                Loop

            End If

        Next

        Return ret

    End Function

    ''' <summary>
    ''' Lets the user pick one of the search categories linked to the stock item's product group. It
    ''' matches by prefix of the typed text, by substring when DoFullScan is set, or lists every
    ''' category when FullNameSrch is set. One match is returned without a dialog, and no match
    ''' returns an empty string. Otherwise the list is shown, and choosing refresh clears all caches
    ''' and repeats the search.
    ''' </summary>
    Friend Function SearchForTyedSoFarCategory(StkCode As String, LookupInFilterRow As Boolean, TyedSoFar As String, WindowTitle As String) As String
        Dim ret As String = ""
        Dim valueIsSelected As Boolean = False

        Dim RecsT As New Sage.Accounting.Stock.StockItems
        Dim recT As Sage.Accounting.Stock.StockItem = RecsT.Item(StkCode)

        ' The categories come from the item's product group, so a valid stock code is needed
        ' before anything can be listed.
        If IsNothing(recT) Then
            MsgBox("You must have selected a valid stock code, in column " & templateStructure.tagDefinitions.GetTagColumnLetterByID(TagID_Stock.Item_Code) & " before searching...", MsgBoxStyle.Critical, ApplicationName)
            Return ret
        End If

        Dim FullNameSrch As Boolean = False
        Dim DoFullScan As Boolean = False

        settings.ShouldDoAFullNameSearch(TyedSoFar, FullNameSrch, DoFullScan)

        ' Empty input searches only when the settings ask for a full listing.
        If TyedSoFar = "" And FullNameSrch = False Then
            Return ret
        End If

RetrySearch:

        LoadAllCatRecsIfNeedBe()

        Dim selectedJob As New frmDisplayList2Col
        selectedJob.ListViewBox.Items.Clear()

        Dim lvi As ListViewItem
        Dim Key As String = ""
        Dim Field1 As String = ""
        Dim Cnt As Long = 0
        Dim Code As String = ""

        Dim LookupLen As Integer = Len(TyedSoFar)
        Dim LookupTxt As String = UCase(TyedSoFar)

        Dim ProGroup = recT.ProductGroup
        For Each mainCat As ProdGroupSearchCat In ProGroup.SearchCategories
            Field1 = ""
            Field1 = acc.curDB.stock.lookup.searchCategory.GetCategoryNameByID(mainCat.SearchCategoryDbKey)

            Dim TstFlg = False

            If FullNameSrch = True Then
                TstFlg = True
            Else
                If DoFullScan = True Then
                    If InStr(UCase(Field1), LookupTxt, CompareMethod.Text) > 0 Then
                        TstFlg = True
                    End If
                Else
                    If UCase(Left(Field1, LookupLen)) = LookupTxt Then
                        TstFlg = True
                    End If

                End If
            End If

            If TstFlg = True Then
                ' The first match is remembered and preselected, so a single match can be returned
                ' without showing the dialog.
                If Cnt = 0 Then
                    Code = Field1
                End If
                lvi = New ListViewItem()
                lvi.Text = Field1
                If Cnt = 0 Then
                    lvi.Selected = True
                End If
                lvi.SubItems.Add(Field1)
                selectedJob.ListViewBox.Items.Add(lvi)
                Cnt = Cnt + 1
            End If
        Next


        If Cnt = 1 Then
            ret = Code
            selectedJob = Nothing
            Return ret
        End If

        If Cnt <= 0 Then
            selectedJob = Nothing
            Return ret
        End If

        selectedJob.Text = WindowTitle
        selectedJob.enableRefresh()
        selectedJob.SetColWidth(0, "", 0)
        Dim result As System.Windows.Forms.DialogResult = selectedJob.ShowDialog()

        ' Refresh discards the dialog and every cache, then jumps back to rebuild the list from
        ' the database.
        If selectedJob.retRefresh = True Then
            selectedJob.Dispose()
            Me.ResetAllCache()
            GoTo RetrySearch
        End If


        If selectedJob.retOk = True Then
            ret = selectedJob.ret_Code

        End If

        selectedJob.Dispose()
        selectedJob = Nothing
        Return ret

    End Function

    ''' <summary>
    ''' Same flow as SearchForTyedSoFarCategory, but over the values of one category. Matching uses
    ''' the upper-cased value keys, while the list shows and returns the original names. An unknown
    ''' category shows a message naming the StAnal tag and returns an empty string.
    ''' </summary>
    Friend Function SearchForTyedSoFarCatValue(Category As String, analNumber As Long, LookupInFilterRow As Boolean, TyedSoFar As String, WindowTitle As String) As String
        Dim ret As String = ""
        Dim valueIsSelected As Boolean = False

        Dim FullNameSrch As Boolean = False
        Dim DoFullScan As Boolean = False

        settings.ShouldDoAFullNameSearch(TyedSoFar, FullNameSrch, DoFullScan)

        If TyedSoFar = "" And FullNameSrch = False Then
            Return ret
        End If

RetrySearch:

        LoadAllCatRecsIfNeedBe()

        Dim selectedJob As New frmDisplayList2Col
        selectedJob.ListViewBox.Items.Clear()

        Dim lvi As ListViewItem
        Dim Key As String = ""
        Dim Field1 As String = ""
        Dim Cnt As Long = 0
        Dim Code As String = ""

        Dim LookupLen As Integer = Len(TyedSoFar)
        Dim LookupTxt As String = UCase(TyedSoFar)


        If fullrecList.ContainsKey(UCase(Category)) = False Then
            MsgBox("You must specify a category column, using tag StAnal" & analNumber & " before searching...", MsgBoxStyle.Critical, ApplicationName)
            Return ret
        End If
        Dim catObj As SageLine200StkAnalysisCategory = fullrecList(UCase(Category))

        For Each mainCat In catObj.valList
            Field1 = ""
            Field1 = mainCat.Value.Name

            Dim TstFlg = False

            If FullNameSrch = True Then
                TstFlg = True
            Else
                If DoFullScan = True Then
                    If InStr(UCase(mainCat.Key), LookupTxt, CompareMethod.Text) > 0 Then
                        TstFlg = True
                    End If
                Else
                    If UCase(Left(mainCat.Key, LookupLen)) = LookupTxt Then
                        TstFlg = True
                    End If

                End If
            End If

            If TstFlg = True Then
                If Cnt = 0 Then
                    Code = Field1
                End If
                lvi = New ListViewItem()
                lvi.Text = Field1
                If Cnt = 0 Then
                    lvi.Selected = True
                End If
                lvi.SubItems.Add(Field1)
                selectedJob.ListViewBox.Items.Add(lvi)
                Cnt = Cnt + 1
            End If
        Next

        catObj = Nothing

        If Cnt = 1 Then
            ret = Code
            selectedJob = Nothing
            Return ret
        End If

        If Cnt <= 0 Then
            selectedJob = Nothing
            Return ret
        End If

        selectedJob.Text = WindowTitle
        selectedJob.enableRefresh()
        selectedJob.SetColWidth(0, "", 0)
        Dim result As System.Windows.Forms.DialogResult = selectedJob.ShowDialog()

        If selectedJob.retRefresh Then
            selectedJob.Dispose()
            Me.ResetAllCache()
            GoTo RetrySearch
        End If


        If selectedJob.retOk Then
            ret = selectedJob.ret_Code

        End If

        selectedJob.Dispose()
        selectedJob = Nothing
        Return ret

    End Function

    ''' <summary>
    ''' Reads both saved selection files for the current company code. Errors are ignored, and a
    ''' read that does not succeed leaves the field as it was.
    ''' </summary>
    Public Sub LoadPersitantList()

        On Error Resume Next

        Dim Rets As String = ""
        Dim key As String = Settings.LocalWokingDirectory & "\StockCats_" & acc.CurrentOLECode & ".txt"

        If Tools.file.ReadFileToText(key, Rets) = True Then
            PersistanceList = Rets
        End If

        key = Settings.LocalWokingDirectory & "\StockCatsTxt_" & acc.CurrentOLECode & ".txt"

        If Tools.file.ReadFileToText(key, Rets) = True Then
            PersistanceListText = Rets
        End If

    End Sub


    ''' <summary>
    ''' Returns an empty string when nothing is saved, otherwise a caption prefix followed by the
    ''' readable list.
    ''' </summary>
    Function GetPersitantListToText() As String
        If PersistanceListText = "" Then
            Return ""
        End If
        Return "With Search Category: " & PersistanceListText
    End Function

    ''' <summary>
    ''' Rebuilds both strings from the current selections and writes them to the per-company files.
    ''' The key list joins the category name and value key with no separator, the form
    ''' LoadAllCatRecsIfNeedBe searches for: category Size with selected keys 3 and 7 writes 'Size3,
    ''' Size7'.
    ''' </summary>
    Sub SavePersitantList()
        On Error Resume Next

        PersistanceList = ""
        PersistanceListText = ""

        Dim Val1 As String = ""

        For Each KeyValue In fullrecList

            Dim CatName As String = KeyValue.Value.Name

            If KeyValue.Value.SelValueList.Count > 0 Then


                For Each paramValue In KeyValue.Value.SelValueList
                    If PersistanceList <> "" Then
                        PersistanceList &= ", " & CatName & CStr(paramValue.Value.dbKey)
                        PersistanceListText &= ", " & CatName & " = " & paramValue.Value.Name
                    Else
                        PersistanceList = CatName & CStr(paramValue.Value.dbKey)
                        PersistanceListText = CatName & " = " & paramValue.Value.Name
                    End If
                Next
            End If
        Next

        Dim key As String = Settings.LocalWokingDirectory & "\StockCats_" & acc.CurrentOLECode & ".txt"

        Tools.file.WriteTextToFile(key, PersistanceList, -1, -1)

        key = Settings.LocalWokingDirectory & "\StockCatsTxt_" & acc.CurrentOLECode & ".txt"

        Tools.file.WriteTextToFile(key, PersistanceListText, -1, -1)

    End Sub
    ''' <summary>
    ''' Clears the selections in memory only; the files keep their contents until SavePersitantList
    ''' runs.
    ''' </summary>
    Sub ClearSelected()
        For Each KeyValue In fullrecList
            KeyValue.Value.SelValueList.Clear()
        Next
        PersistanceList = ""
        PersistanceListText = ""

    End Sub

End Class
