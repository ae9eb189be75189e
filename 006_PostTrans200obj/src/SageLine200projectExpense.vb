''' <summary>
''' Caches Sage 200 expense configuration, expense category groups and expense category items in
''' memory, and checks or looks up typed codes against them. Each nested cache fills itself lazily
''' from the Sage object store on first use. It stays filled until its own ResetAllCache empties it,
''' and the outer ResetAllCache clears all three at once. Item records are keyed by the upper-cased
''' parent category code, a slash and the upper-cased item code; the parent code comes from a
''' category lookup by ID made while the items load. Both SearchForTyedSoFar methods return a single
''' match directly or show a pick list, and choosing refresh in that list clears the cache and
''' repeats the search.
''' </summary>
Public Class SageLine200projectExpense
    Public expenseCat As New SageLine200projectExpCategory
    Public defaults As New SageLine200ProjExpSheetDef

    ''' <summary>
    ''' Holds the two expense-sheet settings from the Sage expenses configuration, fetched together
    ''' on the first call to either accessor and reused until ResetAllCache.
    ''' </summary>
    Public Class SageLine200ProjExpSheetDef
        ''' <summary>
        ''' False means the fields below are not yet loaded; both accessors test it before returning
        ''' a value.
        ''' </summary>
        Private hasBeenRead As Boolean = False
        Public Sub ResetAllCache()
            ' Only the flag is cleared; the stored values stay until the next accessor call
            ' fetches them again.
            hasBeenRead = False
        End Sub
        Private _AllowExpenseSheetEntry As Boolean = False
        Private _UseExpenseCategories As Boolean = False

        Public Function AllowExpenseSheetEntry() As Boolean
            If Not hasBeenRead Then read()
            Return _AllowExpenseSheetEntry
        End Function
        Public Function UseExpenseCategories() As Boolean
            If Not hasBeenRead Then read()
            Return _UseExpenseCategories
        End Function
        ''' <summary>
        ''' Fetches the configuration and copies both flags; hasBeenRead is set last, so if Fetch
        ''' throws, the next accessor call tries the fetch again.
        ''' </summary>
        Private Sub read()
            Dim expCfg As Sage.Accounting.TimesheetAndExpenses.ExpensesConfig = _
                           Sage.Accounting.TimesheetAndExpenses.ExpensesConfigFactory.Factory.Fetch()
            _AllowExpenseSheetEntry = expCfg.AllowExpenseUserEntry
            _UseExpenseCategories = expCfg.UseExpenseCategories
            hasBeenRead = True
        End Sub
    End Class
    Public expenseItem As New SageLine200projectExpItem


    ''' <summary>
    ''' Cache of expense category items, one entry per distinct parent/code pair, plus direct
    ''' object-store lookups for codes the cache alone cannot settle.
    ''' </summary>
    Public Class SageLine200projectExpItem
        ''' <summary>
        ''' ID is the item's own CategoryID and parentId its ParentCategoryID; unitRate stays 0 for
        ''' items that are not unit based.
        ''' </summary>
        Public Class SageLine200projectExpenseItem
            Public Code As String = ""
            Public Name As String = ""
            Public parent As String = ""  'parent category code
            Public unitRate As Double = 0.0#
            Public TaxRate As Double = 0.0#
            Public ID As Int64 = 0
            Public parentId As Int64 = 0
        End Class

        ''' <summary>
        ''' Keys look like TRAVEL/MILEAGE; an empty dictionary means not loaded, so the next lookup
        ''' reloads it.
        ''' </summary>
        Public List As New Dictionary(Of String, SageLine200projectExpenseItem)
        Public Sub ResetAllCache()
            List.Clear()
        End Sub

        ' THIS IS ONLY CALLED WHEN DUPES EXISTS ACROSS ALL EXPENSE CATEGORIES
        Public Function getObjByCode(ByVal code As String, ByRef DataErrorText As String) As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem
            ' Queries the object store for items with this Code in any category: exactly one gives
            ' that item, more than one sets a not-unique message, none sets an invalid message,
            ' and both failures return Nothing.
            Dim info As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItems = _
                Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItemsFactory.Factory.CreateNew()
            info.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", code))
            If info.Count = 1 Then Return CType(info.First, Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem)
            If info.Count > 1 Then
                DataErrorText = "Expense item '" & code & "' is not unique"
                Return Nothing
            End If
            DataErrorText = "Expense item '" & code & "' is INVALID"
            Return Nothing
        End Function
        ''' <summary>
        ''' With no category this falls back to the all-categories overload; otherwise the group is
        ''' found by code first and its CategoryID narrows the item query.
        ''' </summary>
        Public Function getObjByCode(ByVal ExpenseCategory As String, ByVal code As String, ByRef DataErrorText As String) As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem
            If ExpenseCategory = "" Then Return getObjByCode(code, DataErrorText)
            Dim groupInfo As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroups = _
                Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroupsFactory.Factory.CreateNew()

            groupInfo.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", ExpenseCategory))
            groupInfo.Find()
            Dim TheCat As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroup = groupInfo.First
            ' An unknown group stops here with an error text, before any item query runs.
            If IsNothing(TheCat) Then DataErrorText = "Expense Group '" & ExpenseCategory & "' is invalid" : Return Nothing

            Dim info As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItems = _
                Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItemsFactory.Factory.CreateNew()
            info.Query.Filters.Add(New Sage.ObjectStore.Filter("ParentCategoryID", TheCat.CategoryID))
            info.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", code))
            ' Both filters must hold, so an item code that exists only under another group is
            ' reported invalid.
            info.Query.Filters.LogicalOperator = Sage.Common.Data.LogicalOperator.And
            info.Find()
            Dim TheItem As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem = info.First
            If IsNothing(TheItem) Then DataErrorText = "Expense Item '" & code & "' is invalid" : Return Nothing
            Return TheItem
        End Function
        Public Sub LoadRecsIfNeedBe()
            ' A non-empty list counts as loaded; ResetAllCache empties it to force the reload.
            If List.Count > 0 Then Exit Sub
            Dim expenseList As _
            Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItems = _
                    Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItemsFactory.Factory.CreateNew()
            For Each exitem As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem In expenseList
                Dim i As New SageLine200projectExpenseItem
                With i
                    .Code = UCase(exitem.Code)
                    .Name = exitem.Description
                    .parent = UCase(acc.curDB.jobCosting.expense.expenseCat.GetCodeByID(exitem.ParentCategoryID))
                    .TaxRate = exitem.TaxCode.TaxRate
                    .ID = exitem.CategoryID
                    .parentId = exitem.ParentCategoryID
                    ' Items that are not unit based keep unitRate at 0, which the search display
                    ' uses to decide whether to show a Unit= suffix.
                    If exitem.IsUnitBased Then .unitRate = exitem.UnitRate
                End With

                Dim key As String = UCase(i.parent) & "/" & UCase(i.Code)
                ' When a parent/code pair repeats, the first item read is kept and later ones are
                ' dropped.
                If Not List.ContainsKey(key) Then List.Add(key, i)
            Next
        End Sub

        ''' <summary>
        '''  return TRUE if it can be found
        '''       FALSE if it can't be found
        ''' </summary>
        Public Function validate(ByVal expenseGroup As String, ByVal expItem As String, ByRef DataErrorText As String, ByRef unitRate As Double, ByRef ExpenseItemTaxRate As Double) As Boolean
            ' Fills the cache, then checks a code either within one group or across all groups,
            ' passing back the item's unit rate and tax rate through the ByRef arguments on
            ' success.
            LoadRecsIfNeedBe()
            If expenseGroup <> "" Then
                'sage200projectExpense.expItemGroup
                Dim key As String = expenseGroup & "/" & expItem
                ' The key is built without upper-casing, while stored keys are upper-cased and the
                ' dictionary compares case-sensitively, so callers must pass upper-case codes:
                ' TRAVEL and MILEAGE match TRAVEL/MILEAGE, but travel does not.
                validate = List.ContainsKey(key)
                If validate Then
                    unitRate = List(key).unitRate
                    ExpenseItemTaxRate = List(key).TaxRate
                Else
                    ' On a miss the message lists, comma separated, every item code whose parent
                    ' equals the group.
                    DataErrorText = "Expense Category Code is invalid.  Valid codes are:"
                    Dim cnt As Int64 = 0
                    For Each el As KeyValuePair(Of String, SageLine200projectExpenseItem) In List
                        If el.Value.parent = expenseGroup Then
                            If cnt > 0 Then
                                DataErrorText &= ", " & el.Value.Code
                            Else
                                DataErrorText &= el.Value.Code
                            End If
                            unitRate = el.Value.unitRate
                            ExpenseItemTaxRate = el.Value.TaxRate
                            cnt += 1
                        End If
                    Next
                End If
            Else
                'item only so search for multiples
                Dim cnt As Int64 = 0
                Dim validCodes As String = ""
                ' With no group, every cached item with this code is counted: one match is valid,
                ' several are ambiguous, and none returns False leaving DataErrorText as it was
                ' passed in.
                For Each el As KeyValuePair(Of String, SageLine200projectExpenseItem) In List
                    If el.Value.Code = expItem Then
                        If cnt > 0 Then
                            validCodes &= ", " & el.Value.Code
                        Else
                            validCodes &= el.Value.Code
                        End If
                        unitRate = el.Value.unitRate
                        ExpenseItemTaxRate = el.Value.TaxRate
                        cnt += 1
                    End If
                Next
                ' For example, MILEAGE under both TRAVEL and SITE gives cnt = 2, so the call fails
                ' with the not-unique message.
                If cnt > 1 Then
                    DataErrorText = "Expense Item code '" & expItem & "' is not unique. " & validCodes
                    Return False
                ElseIf cnt = 1 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function
        ''' <summary>
        ''' Returns the code of a single matching item, or code plus name and unit rate when
        ''' andReturnCommaName is set. When several match it returns the code the user picks in a
        ''' list dialog, and an empty string when nothing matches or the dialog is cancelled.
        ''' </summary>
        Public Function SearchForTyedSoFar(ByVal TyedSoFar As String, ByVal WindowTitle As String, ByVal expenseGroup As String, Optional ByVal andReturnCommaName As Boolean = False) As String
            expenseGroup = UCase(expenseGroup)
            Dim ret As String = ""
            ' The category is appended to the dialog title so the user sees which group the list
            ' is limited to.
            WindowTitle = WindowTitle & " " & expenseGroup

            Dim DoAFullNameSearch As Boolean = False
            Dim DoASubstringSearch As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, DoAFullNameSearch, DoASubstringSearch)

            ' Empty input returns at once unless the settings call asked for a full-name search,
            ' which lists everything.
            If TyedSoFar = "" And Not DoAFullNameSearch Then Return ret
            ' The loop body runs once per search and repeats only after the user presses refresh
            ' in the dialog.
            While True
                LoadRecsIfNeedBe()
                Dim DisplayCode As String = ""
                Dim DisplayName As String = ""
                Dim foundCnt As Int64 = 0
                Dim CommaName As String = ""

                'sage200projectExpense
                Dim tSFlen As Integer = Len(TyedSoFar)
                Dim tSFu As String = UCase(TyedSoFar)
                Dim frmDisp As New frmDisplayList2Col
                frmDisp.ListViewBox.Items.Clear()
                Dim AVItem As ListViewItem
                For Each aval As KeyValuePair(Of String, SageLine200projectExpenseItem) In List
                    Dim searchCode As String = ""
                    Dim found As Boolean = False
                    Dim StrtsWith As Boolean = False
                    DisplayCode = aval.Value.Code
                    If DoAFullNameSearch Then
                        found = True
                    Else
                        searchCode = aval.Key
                        ' The prefix test runs against the whole key, so typed text matches the
                        ' start of the category part: TR matches TRAVEL/MILEAGE. The contains test
                        ' runs against the item code alone.
                        If Left(searchCode, tSFlen) = tSFu _
                        Or searchCode = "T" & tSFu _
                        Or InStr(UCase(DisplayCode), tSFu, CompareMethod.Text) > 0 Then found = True
                    End If
                    If found And expenseGroup <> "" Then
                        ' The group filter compares with the upper-cased parent, which is why
                        ' expenseGroup was upper-cased on entry.
                        If Not expenseGroup = aval.Value.parent Then found = False
                    End If
                    If found Then
                        ' Only the first match builds CommaName, and that is what a single-match
                        ' search returns.
                        If foundCnt = 0 Then
                            If andReturnCommaName Then
                                If aval.Value.unitRate > 0.0# Then
                                    CommaName = DisplayCode & ", " & aval.Value.Name & " Unit=" & aval.Value.unitRate
                                Else
                                    CommaName = DisplayCode & ", " & aval.Value.Name
                                End If
                            Else
                                CommaName = DisplayCode
                            End If
                        End If

                        ' List rows are keyed by item code, so the same code under two groups
                        ' shows one row; foundCnt still counts both, so the dialog appears even
                        ' with a single row.
                        If Not frmDisp.ListViewBox.Items.ContainsKey(DisplayCode) Then
                            AVItem = New ListViewItem
                            AVItem.Text = DisplayCode
                            AVItem.Name = DisplayCode
                            If aval.Value.unitRate > 0.0# Then
                                AVItem.SubItems.Add(aval.Value.Name & " Unit=" & aval.Value.unitRate)
                            Else
                                AVItem.SubItems.Add(aval.Value.Name)
                            End If
                            If foundCnt = 0 Then AVItem.Selected = True
                            frmDisp.ListViewBox.Items.Add(AVItem)
                        End If

                        foundCnt += 1
                    End If
                Next

                ' One match skips the dialog; more than one shows it; none falls through with an
                ' empty result.
                If foundCnt = 1 Then
                    ret = CommaName
                ElseIf foundCnt > 0 Then
                    frmDisp.Text = WindowTitle
                    frmDisp.enableRefresh()
                    frmDisp.SetColWidth(0, "Code", 150)
                    frmDisp.SetColWidth(1, "Description", -1)
                    Dim dlgRes As DialogResult = frmDisp.ShowDialog
                    ' Refresh empties this item cache, so the next pass reloads it from Sage
                    ' before searching again.
                    If frmDisp.retRefresh Then
                        ResetAllCache()
                        frmDisp.Dispose()
                        Continue While
                    Else
                        If frmDisp.retOk Then
                            ret = frmDisp.ret_Code
                            ' With andReturnCommaName the picked code and the dialog's description
                            ' are joined by a comma and space.
                            If andReturnCommaName Then ret = frmDisp.ret_Code & ", " & frmDisp.ret_Desc
                        End If
                        frmDisp.Dispose()
                        Exit While
                    End If
                End If
                frmDisp.Dispose()
                Exit While
            End While
            Return ret
        End Function


        ''' <summary>
        ''' Scans the cached items by their own ID and returns that item's parent category ID, or 0
        ''' when no item has that ID.
        ''' </summary>
        Public Function getExpenseCategoryIDfromExpenseID(ByVal ID As Int64) As Int64
            LoadRecsIfNeedBe()
            Dim ExpenseCategoryID As Int64 = 0
            For Each val As KeyValuePair(Of String, SageLine200projectExpenseItem) In List
                If val.Value.ID = ID Then Return val.Value.parentId
            Next
            Return 0
        End Function
    End Class


    ''' <summary>
    ''' Cache of expense category groups keyed by upper-cased code, with a separate index from
    ''' category ID to code for reverse lookups.
    ''' </summary>
    Public Class SageLine200projectExpCategory
        Public Class SageLine200CostRate
            Public Code As String = ""
            Public Description As String = ""
            Public ID As Int64
        End Class

        Public list As New Dictionary(Of String, SageLine200CostRate)
        ''' <summary>
        ''' Filled with list in LoadRecsIfNeedBe and cleared with it in ResetAllCache, so the two
        ''' stay in step.
        ''' </summary>
        Dim idIndex As New storeLongIndex
        Public Sub ResetAllCache()
            list.Clear()
            idIndex.ResetAllCache()
        End Sub
        Public Function validate(ByVal CellValue As String, ByRef DataErrorText As String) As Boolean
            LoadRecsIfNeedBe()
            ' Exact, case-sensitive key match; on a miss the message lists every cached category
            ' code.
            validate = list.ContainsKey(CellValue)
            If Not validate Then
                DataErrorText = "Expense Category Code is invalid.  Valid codes are:"
                Dim cnt As Int64 = 0
                For Each el As KeyValuePair(Of String, SageLine200CostRate) In list
                    If cnt > 0 Then
                        DataErrorText &= ", " & el.Key
                    Else
                        DataErrorText &= el.Key
                    End If
                    cnt += 1
                Next
            End If
        End Function


        ''' <summary>
        ''' Goes straight to the object store, bypassing the cache, and returns the first group with
        ''' that code.
        ''' </summary>
        Public Function getObjByCode(ByVal code As String) As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroup
            Dim info As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroups = _
                Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroupsFactory.Factory.CreateNew()

            info.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", code))
            Return CType(info.First, Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroup)
        End Function
        Public Function getObjByID(ByVal ID As Int64) As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroup
            ' An ID the cache cannot resolve gives the code "#INVALID", which is then passed on as
            ' the search code.
            Dim code As String = GetCodeByID(ID)
            Return getObjByCode(code)
        End Function


        Private Sub LoadRecsIfNeedBe()
            ' Same lazy-load rule as the item cache: a non-empty list is treated as loaded.
            If list.Count > 0 Then Exit Sub
            If DebugTimings Then LogStart()

            Dim cnt As Int64 = 0
            Dim expenseList As _
            Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroups = _
                    Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroupsFactory.Factory.CreateNew()
            For Each eg As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroup In expenseList
                Dim CostRate As New SageLine200CostRate
                With CostRate
                    .Code = UCase(eg.Code)
                    .Description = eg.Description
                    .ID = eg.CategoryID
                End With
                ' A repeated code keeps its first record in list, while the ID index still
                ' receives every group's ID.
                If Not list.ContainsKey(UCase(eg.Code)) Then
                    list.Add(UCase(eg.Code), CostRate)
                End If
                idIndex.add(eg.CategoryID, UCase(eg.Code))
                cnt += 1
            Next
            If DebugTimings Then LogEnd("Expense Category codes:" & cnt, False)
        End Sub
        ''' <summary>
        ''' Returns 0 for an empty or unknown code; the ID itself comes from the index, not from the
        ''' record's ID field.
        ''' </summary>
        Public Function GetIdByCode(ByVal Code As String) As Int64
            GetIdByCode = 0
            If Code = "" Then Exit Function
            LoadRecsIfNeedBe()
            If Not list.ContainsKey(Code) Then Exit Function
            Dim rec As SageLine200CostRate = list(Code)
            If IsNothing(rec) Then Exit Function
            GetIdByCode = idIndex.GetIDbyCode(Code)
        End Function
        Public Function GetName(ByVal Code As String) As String
            ' Returns "#INVALID" rather than an empty string when the code is empty or not cached.
            GetName = "#INVALID"
            If Code = "" Then Exit Function
            LoadRecsIfNeedBe()
            If Not list.ContainsKey(Code) Then Exit Function
            Dim rec As SageLine200CostRate = list(Code)
            If IsNothing(rec) Then Exit Function
            GetName = rec.Description
        End Function
        Public Function GetCodeAndNameByID(ByVal ID As Object) As String
            LoadRecsIfNeedBe()
            GetCodeAndNameByID = "#INVALID"
            ' An index result of "#INVALID" is treated as an unknown ID, and any other code must
            ' also be in list for the call to succeed.
            Dim Code As String = idIndex.GetCode(ID)
            If Code = "#INVALID" Then Exit Function
            If Not list.ContainsKey(Code) Then Exit Function
            ' Result has a comma but no space between code and description, for example
            ' TRAVEL,Travel costs.
            GetCodeAndNameByID = Code & "," & list(Code).Description
        End Function
        Public Function GetCodeByID(ByVal ID As Object) As String
            LoadRecsIfNeedBe()
            GetCodeByID = "#INVALID"
            Dim Code As String = idIndex.GetCode(ID)
            If Code = "#INVALID" Then Exit Function
            If Not list.ContainsKey(Code) Then Exit Function
            GetCodeByID = Code
        End Function
        ''' <summary>
        ''' Same search and pick-list flow as the item search, but over category codes and
        ''' descriptions. The contains test runs on the description, and every match gets its own
        ''' row because the keys are unique.
        ''' </summary>
        Public Function SearchForTyedSoFar(ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
            Dim ret As String = ""
            Dim DoAFullNameSearch As Boolean = False
            Dim DoASubstringSearch As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, DoAFullNameSearch, DoASubstringSearch)

            If TyedSoFar = "" And Not DoAFullNameSearch Then Return ret
            While True
                LoadRecsIfNeedBe()
                Dim DisplayCode As String = ""
                Dim DisplayName As String = ""
                Dim foundCnt As Int64 = 0
                Dim CommaName As String = ""

                'sage200projectExpCategory
                Dim tSFlen As Integer = Len(TyedSoFar)
                Dim tSFu As String = UCase(TyedSoFar)
                Dim frmDisp As New frmDisplayList2Col
                frmDisp.ListViewBox.Items.Clear()
                Dim AVItem As ListViewItem
                For Each aval As KeyValuePair(Of String, SageLine200CostRate) In list
                    Dim searchCode As String = ""
                    Dim found As Boolean = False
                    Dim StrtsWith As Boolean = False
                    DisplayName = aval.Value.Description
                    If DoAFullNameSearch Then
                        found = True
                    Else
                        searchCode = aval.Key
                        ' Here the key is just the category code, so TR matches TRAVEL by prefix,
                        ' and a key equal to T plus the typed text also matches.
                        If Left(searchCode, tSFlen) = tSFu _
                        Or searchCode = "T" & tSFu _
                        Or InStr(UCase(DisplayName), tSFu, CompareMethod.Text) > 0 Then found = True
                    End If
                    If found Then
                        If foundCnt = 0 Then
                            If andReturnCommaName Then
                                CommaName = aval.Key & ", " & DisplayName
                            Else
                                CommaName = aval.Key
                            End If
                        End If

                        Dim Key As String = aval.Key

                        AVItem = New ListViewItem
                        AVItem.Text = Key
                        AVItem.SubItems.Add(DisplayName)
                        If foundCnt = 0 Then AVItem.Selected = True
                        frmDisp.ListViewBox.Items.Add(AVItem)

                        foundCnt += 1
                    End If
                Next

                If foundCnt = 1 Then
                    ret = CommaName
                ElseIf foundCnt > 0 Then
                    frmDisp.Text = WindowTitle
                    frmDisp.enableRefresh()
                    frmDisp.SetColWidth(0, "Code", 150)
                    frmDisp.SetColWidth(1, "Description", -1)
                    Dim dlgRes As DialogResult = frmDisp.ShowDialog
                    If frmDisp.retRefresh Then
                        ' Refresh empties both the category list and the ID index, then the loop
                        ' reloads them and searches again.
                        ResetAllCache()
                        frmDisp.Dispose()
                        Continue While
                    Else
                        If frmDisp.retOk Then
                            ret = frmDisp.ret_Code
                            If andReturnCommaName Then ret = frmDisp.ret_Code & ", " & frmDisp.ret_Desc
                        End If
                        frmDisp.Dispose()
                        Exit While
                    End If
                End If
                frmDisp.Dispose()
                Exit While
            End While
            Return ret
        End Function
        ''' <summary>
        ''' Builds a two-line text of code, description and ID for display; it is empty when the
        ''' code is empty or not cached.
        ''' </summary>
        Public Function RecordToText(ByVal Code As String) As String
            RecordToText = ""
            If Code = "" Then Exit Function
            LoadRecsIfNeedBe()
            If Not list.ContainsKey(Code) Then Exit Function
            Dim rec As SageLine200CostRate = list(Code)
            If IsNothing(rec) Then Exit Function
            RecordToText = "Code:" & rec.Code & ", " & rec.Description & vbCrLf
            RecordToText &= "ID:" & rec.ID & vbCrLf
        End Function
    End Class
    ''' <summary>
    ''' Clears all three caches; each reloads from Sage the next time it is used.
    ''' </summary>
    Public Sub ResetAllCache()
        expenseCat.ResetAllCache()
        expenseItem.ResetAllCache()
        defaults.ResetAllCache()
    End Sub
End Class
