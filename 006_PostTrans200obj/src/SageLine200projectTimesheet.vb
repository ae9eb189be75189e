' Caches Sage 200 timesheet reference data in memory and uses it to check and look up codes typed
' into timesheet entry: the company's timesheet settings, cost rate types, charge rate types, and
' the items and phases of one project at a time. Each cache fills on first use and stays until its
' ResetAllCache runs. The outer class's ResetAllCache clears all four at once. The search
' functions filter the cached rows against the typed text. They return the code at once when
' exactly one row matches, otherwise they show a two-column pick list whose refresh option clears
' the cache and searches again from fresh data.
Imports System.Data.SqlClient
Imports Sage.Accounting
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Financials
Imports Sage.Accounting.PersistentObjects
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.ProjectCosting.Views
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.ObjectStore

''' <summary>
''' Holds one instance of each cache, so every lookup that goes through the same object shares the
''' same loaded data.
''' </summary>
Public Class SageLine200projectTimesheet
    Public defaults As SageLine200ProjTimeSheetDef = New SageLine200ProjTimeSheetDef
    Public CostRate As SageLine200projectTimesheetCostRate = New SageLine200projectTimesheetCostRate
    Public ChrgRate As SageLine200projectTimesheetChargeRate = New SageLine200projectTimesheetChargeRate
    Public ProjectTimesheetItemsAndPhases As SageLine200projectTimesheetgetProjectItems = New SageLine200projectTimesheetgetProjectItems
    ''' <summary>
    ''' Clears every cache. Each one reloads from Sage on its next use, so call this after reference
    ''' data has changed in Sage.
    ''' </summary>
    Public Sub ResetAllCache()
        CostRate.ResetAllCache()
        ChrgRate.ResetAllCache()
        ProjectTimesheetItemsAndPhases.ResetAllCache()
        defaults.ResetAllCache()
    End Sub

    ''' <summary>
    ''' Lazily reads the four timesheet configuration flags together and serves them from memory
    ''' until ResetAllCache.
    ''' </summary>
    Public Class SageLine200ProjTimeSheetDef
        ''' <summary>
        ''' Set only at the end of read, after all four fields are filled. The getters test it to
        ''' decide whether a read is needed.
        ''' </summary>
        Private hasBeenRead As Boolean = False
        Private _AllowTimeSheetEntry As Boolean = False
        Private _RequireTimesheetAuthorisation As Boolean = False
        Private _ProjectIntegration_IsIntegrated As Boolean = False
        Private _FinancialsIntegration_IsIntegrated As Boolean = False

        ''' <summary>
        ''' Only clears the flag. The old values remain in place but are overwritten by the next
        ''' read before any getter returns.
        ''' </summary>
        Public Sub ResetAllCache()
            hasBeenRead = False
        End Sub
        ''' <summary>
        ''' Each getter below reads the configuration first if needed, so any one of them loads all
        ''' four values in a single fetch.
        ''' </summary>
        Public Function AllowTimeSheetEntry() As Boolean
            If Not hasBeenRead Then
                read()
            End If
            Return _AllowTimeSheetEntry
        End Function
        Public Function RequireTimesheetAuthorisation() As Boolean
            If Not hasBeenRead Then
                read()
            End If
            Return _RequireTimesheetAuthorisation
        End Function
        Public Function ProjectIntegration_IsIntegrated() As Boolean
            If Not hasBeenRead Then
                read()
            End If
            Return _ProjectIntegration_IsIntegrated
        End Function
        Public Function FinancialsIntegration_IsIntegrated() As Boolean
            If Not hasBeenRead Then
                read()
            End If
            Return _FinancialsIntegration_IsIntegrated
        End Function

        Private Sub read()
            ' A single configuration fetch supplies all four values, so they always come from the
            ' same read.
            Dim c As Sage.Accounting.TimesheetAndExpenses.TimesheetsConfig = Sage.Accounting.TimesheetAndExpenses.TimesheetsConfigFactory.Factory.Fetch
            _AllowTimeSheetEntry = c.AllowTimesheetUserEntry
            _RequireTimesheetAuthorisation = c.RequireTimesheetAuthorisation
            _ProjectIntegration_IsIntegrated = c.ProjectIntegration.IsIntegrated
            _FinancialsIntegration_IsIntegrated = c.FinancialsIntegration.IsIntegrated
            hasBeenRead = True
        End Sub
    End Class
    ''' <summary>
    ''' Caches cost rate types, keyed by code, with a separate index from each type's numeric ID
    ''' back to its code.
    ''' </summary>
    Public Class SageLine200projectTimesheetCostRate
        ''' <summary>
        ''' Filled once by LoadRecsIfNeedBe. A non-empty dictionary is what marks the cache as
        ''' loaded.
        ''' </summary>
        Public list As Generic.Dictionary(Of String, SageLine200CostRate) = New Generic.Dictionary(Of String, SageLine200CostRate)
        ''' <summary>
        ''' Filled in the same pass as list. GetIdByCode and GetCodeAndNameByID go through it rather
        ''' than through the ID stored on each record.
        ''' </summary>
        Private idIndex As storeLongIndex = New storeLongIndex()

        Public Sub ResetAllCache()
            list.Clear()
            idIndex.ResetAllCache()
        End Sub
        ''' <summary>
        ''' Returns True when the code is a cached key. The comparison is the dictionary's default,
        ''' so it is case-sensitive. On failure, DataErrorText lists every valid code, for example
        ''' "Cost Rate Code is invalid.  Valid codes are:A, B". On success DataErrorText is left
        ''' untouched.
        ''' </summary>
        Public Function validate(CellValue As String, ByRef DataErrorText As String) As Boolean
            Dim isOk = False
            LoadRecsIfNeedBe()

            isOk = list.ContainsKey(CellValue)
            If Not isOk Then
                DataErrorText = "Cost Rate Code is invalid.  Valid codes are:"
                Dim RecCount As Int64 = 0
                Dim rec As KeyValuePair(Of String, SageLine200CostRate)
                For Each rec In list
                    If RecCount > 0 Then
                        DataErrorText = DataErrorText & ", " & rec.Key
                    Else
                        DataErrorText = DataErrorText & rec.Key
                    End If
                    RecCount += 1
                Next
            End If
            Return isOk
        End Function
        ''' <summary>
        ''' Queries Sage directly each time instead of using the cache, and returns the first cost
        ''' rate type whose Code equals the argument.
        ''' </summary>
        Public Function getObjByCode(ByVal code As String) As Sage.Accounting.People.CostRateType
            Dim ourCreditGroup As Sage.Accounting.People.CostRateTypes = Sage.Accounting.People.CostRateTypesFactory.Factory.CreateNew
            ourCreditGroup.Query.Filters.Add(New Filter("Code", code))
            Return ourCreditGroup.First
        End Function
        Private Sub LoadRecsIfNeedBe()
            ' The cache counts as loaded once it holds any row. If Sage returns no cost rate
            ' types, every call queries Sage again.
            If list.Count > 0 Then Exit Sub
            If Globals.DebugTimings Then
                Globals.LogStart()
            End If
            Dim linesCounter As Int64 = 0
            Dim VATCodes As Sage.Accounting.People.CostRateTypes = Sage.Accounting.People.CostRateTypesFactory.Factory.CreateNew
            For Each Account As Sage.Accounting.People.CostRateType In VATCodes
                Dim d = New SageLine200CostRate
                With d
                    .Code = Account.Code
                    .Description = Account.Description
                    .ID = Account.CostRateTypeID
                End With
                ' If two types share a code, the first one read stays in the dictionary, but each
                ' ID is still added to the index below.
                If Not list.ContainsKey(Account.Code) Then
                    list.Add(Account.Code, d)
                End If

                idIndex.add(Account.CostRateTypeID, Account.Code)

                linesCounter += 1
            Next
            If Globals.DebugTimings Then
                Globals.LogEnd("VAT codes:" & linesCounter, False)
            End If
        End Sub
        ''' <summary>
        ''' Returns 0 for an empty or unknown code. Otherwise it returns the ID the index holds for
        ''' that code, not rec.ID.
        ''' </summary>
        Function GetIdByCode(ByVal Code As String) As Int64

            Dim ret = 0
            If Code = "" Then
                Return ret
            End If
            LoadRecsIfNeedBe()

            If list.ContainsKey(Code) Then
                Dim rec = list(Code)
                If Not IsNothing(rec) Then
                    Return idIndex.GetIDbyCode(Code)
                End If
            End If

            Return 0
        End Function
        ''' <summary>
        ''' Returns the description for a code. It returns "#INVALID" both for an empty code and for
        ''' a code not in the cache.
        ''' </summary>
        Function GetName(ByVal Code As String) As String

            Dim ret = "#INVALID"
            If Code = "" Then
                Return ret
            End If

            LoadRecsIfNeedBe()

            If list.ContainsKey(Code) Then
                Dim rec = list(Code)
                If Not IsNothing(rec) Then
                    Return rec.Description
                End If
            End If

            Return ret
        End Function
        ''' <summary>
        ''' Turns an ID into "CODE,Description", with no space after the comma. The index's code is
        ''' also checked against list, so an ID whose code was never added to list still gives
        ''' "#INVALID".
        ''' </summary>
        Public Function GetCodeAndNameByID(ByVal ID As Object) As String
            LoadRecsIfNeedBe()

            Dim ret = "#INVALID"

            ' A code of "#INVALID" from the index is treated as "not found" and is never looked up
            ' in list.
            Dim Code = idIndex.GetCode(ID)
            If Code <> "#INVALID" Then
                If list.ContainsKey(Code) Then
                    Return Code & "," & list(Code).Description
                End If
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Looks up a cost rate code from partly typed text. Each pass reloads the cache if it is
        ''' empty and collects every matching row. With one match it returns that code, with "CODE,
        ''' Description" form when andReturnCommaName is set. With several it shows a pick list.
        ''' With none, or when the list is cancelled, it returns "".
        ''' </summary>
        Function SearchForTyedSoFar(LookupInFilterRow As Boolean, TyedSoFar As String, WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
            Dim ret = ""
            Dim shouldSearchInName = False
            Dim shouldSearchByStartCharOnly = False
            ' Lets the shared settings decide from the typed text whether a full listing is
            ' wanted. When shouldSearchInName comes back True, every row matches, whatever was
            ' typed.
            Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, shouldSearchInName, shouldSearchByStartCharOnly)
            ' Empty text with no full listing requested returns straight away, without loading
            ' data or showing a form.
            If TyedSoFar = "" And Not shouldSearchInName Then
                Return ""
            End If
            Dim redo As Boolean
            ' Repeats only when the user picks refresh in the list. The caches are then cleared,
            ' and LoadRecsIfNeedBe at the top reloads them from Sage.
            Do
                redo = False
                LoadRecsIfNeedBe()
                Dim lForm As frmDisplayList2Col = New frmDisplayList2Col


                lForm.ListViewBox.Items.Clear()
                Dim lLVitem As System.Windows.Forms.ListViewItem
                Dim recordIDFilt As String = ""
                Dim recordNameFilt As String = ""
                Dim recCount As Int64 = 0
                Dim recIDIfOnlyone As String = ""
                Dim nameMatched As Boolean
                Dim idMatched As Boolean
                Dim TyedSoFarLen = Len(TyedSoFar)
                Dim TyedSoFarButUpper As String = UCase(TyedSoFar)

                For Each Account As KeyValuePair(Of String, SageLine200CostRate) In list
                    recordIDFilt = ""
                    nameMatched = False
                    idMatched = False
                    recordNameFilt = Account.Value.Description
                    If shouldSearchInName Then
                        nameMatched = True
                    Else
                        recordIDFilt = Account.Key
                        ' A row matches when its code, as stored, starts with the upper-cased
                        ' text, or equals "T" plus that text. For example, typed "ab" matches
                        ' codes "ABC" and "TAB". Because the stored code is not upper-cased, a
                        ' lowercase code cannot prefix-match.
                        If Left(recordIDFilt, TyedSoFarLen) = TyedSoFarButUpper Or recordIDFilt = "T" & TyedSoFarButUpper Then
                            idMatched = True
                        Else
                            ' Failing the code test, a row still matches when its description
                            ' contains the typed text anywhere, ignoring case.
                            If InStr(UCase(recordNameFilt), TyedSoFarButUpper, CompareMethod.Text) > 0 Then
                                nameMatched = True
                            End If
                        End If
                    End If
                    ' The first matching row is remembered for the single-match shortcut and
                    ' pre-selected in the list.
                    If nameMatched Or idMatched Then
                        If recCount = 0 Then
                            recIDIfOnlyone = Account.Key
                        End If
                        lLVitem = New System.Windows.Forms.ListViewItem
                        lLVitem.Text = Account.Key
                        lLVitem.SubItems.Add(recordNameFilt)

                        If recCount = 0 Then
                            lLVitem.Selected = True
                        End If
                        lForm.ListViewBox.Items.Add(lLVitem)
                        recCount += 1
                    End If
                Next
                ' A single match returns without the dialog ever being shown.
                If recCount = 1 Then

                    If andReturnCommaName Then
                        ret = recIDIfOnlyone & ", " & GetName(recIDIfOnlyone)
                    Else
                        ret = recIDIfOnlyone
                    End If
                    Exit Do
                End If
                If recCount > 0 Then
                    lForm.Text = WindowTitle
                    lForm.enableRefresh()
                    Dim dr As DialogResult = lForm.ShowDialog()
                    ' Refresh takes priority over OK. After a refresh the loop rebuilds a new form
                    ' from reloaded data. After OK, ret_Code is the chosen code.
                    If lForm.retRefresh Then
                        ResetAllCache()
                        redo = True
                    ElseIf lForm.retOk Then
                        ret = lForm.ret_Code

                        If andReturnCommaName Then
                            ret = ret & ", " & GetName(ret)
                        End If
                    End If
                    lForm.Dispose()

                End If
            Loop While redo
            Return ret
        End Function
        ''' <summary>
        ''' Formats a cached record as two CRLF-terminated lines, "Code:X, Description" and "ID:n".
        ''' It returns "" for an empty or unknown code.
        ''' </summary>
        Public Function RecordToText(ByVal Code As String) As String


            Dim ret = ""
            If Code = "" Then
                Return ret
            End If

            LoadRecsIfNeedBe()

            Dim rec As SageLine200CostRate = Nothing
            If list.ContainsKey(Code) Then
                rec = list(Code)
            End If
            If Not IsNothing(rec) Then
                ret = "Code:" & rec.Code & ", " & rec.Description & vbCrLf
                ret = ret & "ID:" & rec.ID & vbCrLf

            End If

            Return ret
        End Function

        ''' <summary>
        ''' One cached cost rate type: its code, its description and its Sage ID.
        ''' </summary>
        Public Class SageLine200CostRate
            Public Code As String = ""
            Public Description As String = ""
            Public ID As Int64
        End Class

    End Class
    ''' <summary>
    ''' Mirrors the cost rate cache line for line, but reads charge rate types and uses
    ''' ChargeRateTypeID as the ID. The same rules on loading, case-sensitive keys and return values
    ''' apply.
    ''' </summary>
    Public Class SageLine200projectTimesheetChargeRate
        Public list As Generic.Dictionary(Of String, SageLine200ChrgRate) = New Generic.Dictionary(Of String, SageLine200ChrgRate)
        Private idIndex As storeLongIndex = New storeLongIndex()

        Public Sub ResetAllCache()
            list.Clear()
            idIndex.ResetAllCache()
        End Sub
        ''' <summary>
        ''' Same check as the cost rate version. It accepts only exact cached codes and, on failure,
        ''' lists every charge rate code in DataErrorText.
        ''' </summary>
        Public Function validate(CellValue As String, ByRef DataErrorText As String) As Boolean
            Dim isOk = False
            LoadRecsIfNeedBe()

            isOk = list.ContainsKey(CellValue)
            If Not isOk Then
                DataErrorText = "Charge Rate Code is invalid.  Valid codes are:"
                Dim RecCount As Int64 = 0
                Dim rec As KeyValuePair(Of String, SageLine200ChrgRate)
                For Each rec In list
                    If RecCount > 0 Then
                        DataErrorText = DataErrorText & ", " & rec.Key
                    Else
                        DataErrorText = DataErrorText & rec.Key
                    End If
                    RecCount += 1
                Next
            End If
            Return isOk
        End Function
        ''' <summary>
        ''' Bypasses the cache and returns the first charge rate type whose Code matches, fetched
        ''' from Sage on each call.
        ''' </summary>
        Public Function getObjByCode(ByVal code As String) As Sage.Accounting.People.ChargeRateType
            Dim ourCreditGroup As Sage.Accounting.People.ChargeRateTypes = Sage.Accounting.People.ChargeRateTypesFactory.Factory.CreateNew
            ourCreditGroup.Query.Filters.Add(New Filter("Code", code))
            Return ourCreditGroup.First
        End Function
        ''' <summary>
        ''' Loads only when the dictionary is empty. A duplicate code keeps its first record, while
        ''' every ID still goes into the index.
        ''' </summary>
        Private Sub LoadRecsIfNeedBe()
            If list.Count > 0 Then Exit Sub
            If Globals.DebugTimings Then
                Globals.LogStart()
            End If
            Dim linesCounter As Int64 = 0
            Dim VATCodes As Sage.Accounting.People.ChargeRateTypes = Sage.Accounting.People.ChargeRateTypesFactory.Factory.CreateNew
            For Each Account As Sage.Accounting.People.ChargeRateType In VATCodes
                Dim d = New SageLine200ChrgRate
                With d
                    .Code = Account.Code
                    .Description = Account.Description
                    .ID = Account.ChargeRateTypeID
                End With
                If Not list.ContainsKey(Account.Code) Then
                    list.Add(Account.Code, d)
                End If

                idIndex.add(Account.ChargeRateTypeID, Account.Code)

                linesCounter += 1
            Next
            If Globals.DebugTimings Then
                Globals.LogEnd("VAT codes:" & linesCounter, False)
            End If
        End Sub
        ''' <summary>
        ''' Returns 0 for an empty or unknown code, otherwise the ID that idIndex holds for the
        ''' code.
        ''' </summary>
        Function GetIdByCode(ByVal Code As String) As Int64

            Dim ret = 0
            If Code = "" Then
                Return ret
            End If
            LoadRecsIfNeedBe()

            If list.ContainsKey(Code) Then
                Dim rec = list(Code)
                If Not IsNothing(rec) Then
                    Return idIndex.GetIDbyCode(Code)
                End If
            End If

            Return 0
        End Function
        ''' <summary>
        ''' Returns the description, or "#INVALID" for an empty or unknown code.
        ''' </summary>
        Function GetName(ByVal Code As String) As String

            Dim ret = "#INVALID"
            If Code = "" Then
                Return ret
            End If

            LoadRecsIfNeedBe()

            If list.ContainsKey(Code) Then
                Dim rec = list(Code)
                If Not IsNothing(rec) Then
                    Return rec.Description
                End If
            End If

            Return ret
        End Function
        ''' <summary>
        ''' Returns "CODE,Description" for an ID that the index and list both know, otherwise
        ''' "#INVALID".
        ''' </summary>
        Public Function GetCodeAndNameByID(ByVal ID As Object) As String
            LoadRecsIfNeedBe()

            Dim ret = "#INVALID"

            Dim Code = idIndex.GetCode(ID)
            If Code <> "#INVALID" Then
                If list.ContainsKey(Code) Then
                    Return Code & "," & list(Code).Description
                End If
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Same flow as the cost rate search: prefix or "T"-prefix match on the code, substring
        ''' match on the description, a direct return for one match, a pick list with refresh for
        ''' several, and "" for none.
        ''' </summary>
        Function SearchForTyedSoFar(LookupInFilterRow As Boolean, TyedSoFar As String, WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
            Dim ret = ""
            Dim shouldSearchInName = False
            Dim shouldSearchByStartCharOnly = False
            Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, shouldSearchInName, shouldSearchByStartCharOnly)
            If TyedSoFar = "" And Not shouldSearchInName Then
                Return ""
            End If
            Dim redo As Boolean
            Do
                redo = False
                LoadRecsIfNeedBe()
                Dim lForm As frmDisplayList2Col = New frmDisplayList2Col


                lForm.ListViewBox.Items.Clear()
                Dim lLVitem As System.Windows.Forms.ListViewItem
                Dim recordIDFilt As String = ""
                Dim recordNameFilt As String = ""
                Dim recCount As Int64 = 0
                Dim recIDIfOnlyone As String = ""
                Dim nameMatched As Boolean
                Dim idMatched As Boolean
                Dim TyedSoFarLen = Len(TyedSoFar)
                Dim TyedSoFarButUpper As String = UCase(TyedSoFar)

                For Each Account As KeyValuePair(Of String, SageLine200ChrgRate) In list
                    recordIDFilt = ""
                    nameMatched = False
                    idMatched = False
                    recordNameFilt = Account.Value.Description
                    If shouldSearchInName Then
                        nameMatched = True
                    Else
                        recordIDFilt = Account.Key
                        If Left(recordIDFilt, TyedSoFarLen) = TyedSoFarButUpper Or recordIDFilt = "T" & TyedSoFarButUpper Then
                            idMatched = True
                        Else
                            If InStr(UCase(recordNameFilt), TyedSoFarButUpper, CompareMethod.Text) > 0 Then
                                nameMatched = True
                            End If
                        End If
                    End If
                    If nameMatched Or idMatched Then
                        If recCount = 0 Then
                            recIDIfOnlyone = Account.Key
                        End If
                        lLVitem = New System.Windows.Forms.ListViewItem
                        lLVitem.Text = Account.Key
                        lLVitem.SubItems.Add(recordNameFilt)

                        If recCount = 0 Then
                            lLVitem.Selected = True
                        End If
                        lForm.ListViewBox.Items.Add(lLVitem)
                        recCount += 1
                    End If
                Next
                If recCount = 1 Then

                    If andReturnCommaName Then
                        ret = recIDIfOnlyone & ", " & GetName(recIDIfOnlyone)
                    Else
                        ret = recIDIfOnlyone
                    End If
                    Exit Do
                End If
                If recCount > 0 Then
                    lForm.Text = WindowTitle
                    lForm.enableRefresh()
                    Dim dr As DialogResult = lForm.ShowDialog()
                    If lForm.retRefresh Then
                        ResetAllCache()
                        redo = True
                    ElseIf lForm.retOk Then
                        ret = lForm.ret_Code

                        If andReturnCommaName Then
                            ret = ret & ", " & GetName(ret)
                        End If
                    End If
                    lForm.Dispose()

                End If
            Loop While redo
            Return ret
        End Function
        ''' <summary>
        ''' Two CRLF-terminated lines for a cached charge rate, or "" when the code is empty or
        ''' unknown.
        ''' </summary>
        Public Function RecordToText(ByVal Code As String) As String


            Dim ret = ""
            If Code = "" Then
                Return ret
            End If

            LoadRecsIfNeedBe()

            Dim rec As SageLine200ChrgRate = Nothing
            If list.ContainsKey(Code) Then
                rec = list(Code)
            End If
            If Not IsNothing(rec) Then
                ret = "Code:" & rec.Code & ", " & rec.Description & vbCrLf
                ret = ret & "ID:" & rec.ID & vbCrLf

            End If

            Return ret
        End Function

        ''' <summary>
        ''' One cached charge rate type: code, description and Sage ID.
        ''' </summary>
        Public Class SageLine200ChrgRate
            Public Code As String = ""
            Public Description As String = ""
            Public ID As Int64
        End Class

    End Class
    ''' <summary>
    ''' Caches the activity items and phases of the single most recently loaded project. Validation
    ''' and search for a different project code reload both dictionaries.
    ''' </summary>
    Public Class SageLine200projectTimesheetgetProjectItems

        ''' <summary>
        ''' Keyed "PHASE/ITEM", for example "PH1/LAB". An item whose parent phase could not be found
        ''' gets an empty phase and a key such as "/LAB".
        ''' </summary>
        Public projectItems As Generic.Dictionary(Of String, SageLine200projectTimesheetgetProjectItemsRec) = New Generic.Dictionary(Of String, SageLine200projectTimesheetgetProjectItemsRec)
        ''' <summary>
        ''' Phase code mapped to phase title, built from the parents of the project's activity
        ''' items.
        ''' </summary>
        Public projectPhaseItems As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
        ''' <summary>
        ''' The code of the project now held in the two dictionaries. It is empty when nothing is
        ''' loaded or the last load failed.
        ''' </summary>
        Private lastProjectCode As String = ""

        ''' <summary>
        ''' Clearing lastProjectCode as well forces the next loadProject call to query Sage, even
        ''' for the same project.
        ''' </summary>
        Public Sub ResetAllCache()
            projectItems.Clear()
            projectPhaseItems.Clear()

            lastProjectCode = ""
        End Sub
        ''' <summary>
        ''' Loads the project if needed. It is True when any item in the project has this item code
        ''' under any phase, and the comparison is case-sensitive. If the load fails, DataErrorText
        ''' holds the load error.
        ''' </summary>
        Public Function validateProject_Item(ptProjectCode As String, ProjectItem As String, ByRef DataErrorText As String) As Boolean

            If Not loadProject(ptProjectCode, DataErrorText) Then
                Return False
            End If

            Dim rec As KeyValuePair(Of String, SageLine200projectTimesheetgetProjectItemsRec)
            For Each rec In projectItems
                If rec.Value.ProjectItem = ProjectItem Then
                    Return True
                End If

            Next
            ' The list of valid codes is built from the "PHASE/ITEM" keys, not from the bare item
            ' codes that were compared.
            DataErrorText = "ProjectItem is invalid.  Valid codes are:"
            Dim RecCount As Int64 = 0
            For Each rec In projectItems
                If RecCount > 0 Then
                    DataErrorText = DataErrorText & ", " & rec.Key
                Else
                    DataErrorText = DataErrorText & rec.Key
                End If
                RecCount += 1
            Next

            Return False
        End Function
        ''' <summary>
        ''' True when at least one item in the project has this parent phase. The error text again
        ''' lists the "PHASE/ITEM" keys.
        ''' </summary>
        Public Function validateProject_Phase(ptProjectCode As String, Phase As String, ByRef DataErrorText As String) As Boolean

            If Not loadProject(ptProjectCode, DataErrorText) Then
                Return False
            End If

            Dim rec As KeyValuePair(Of String, SageLine200projectTimesheetgetProjectItemsRec)
            For Each rec In projectItems
                If rec.Value.parentPhase = Phase Then
                    Return True
                End If

            Next
            DataErrorText = "Phase is invalid.  Valid codes are:"
            Dim RecCount As Int64 = 0
            For Each rec In projectItems
                If RecCount > 0 Then
                    DataErrorText = DataErrorText & ", " & rec.Key
                Else
                    DataErrorText = DataErrorText & rec.Key
                End If
                RecCount += 1
            Next

            Return False
        End Function
        ''' <summary>
        ''' This overload needs a single item that has both the given phase and the given item code.
        ''' A valid phase and a valid item that never occur together fail.
        ''' </summary>
        Public Function validateProject_Phase(ptProjectCode As String, Phase As String, ProjectItem As String, ByRef DataErrorText As String) As Boolean

            If Not loadProject(ptProjectCode, DataErrorText) Then
                Return False
            End If

            Dim rec As KeyValuePair(Of String, SageLine200projectTimesheetgetProjectItemsRec)
            For Each rec In projectItems
                If rec.Value.parentPhase = Phase And rec.Value.ProjectItem = ProjectItem Then
                    Return True
                End If

            Next
            DataErrorText = "Phase/Project Item combination is invalid.  Valid codes are:"
            Dim RecCount As Int64 = 0
            For Each rec In projectItems
                If RecCount > 0 Then
                    DataErrorText = DataErrorText & ", " & rec.Key
                Else
                    DataErrorText = DataErrorText & rec.Key
                End If
                RecCount += 1
            Next

            Return False
        End Function
        ''' <summary>
        ''' Loads the items and phases of one project into the two dictionaries and remembers its
        ''' code. Calling again with the code of the last successful load returns True at once and
        ''' does no query. On any failure it returns False with the reason in ErrorText.
        ''' </summary>
        Function loadProject(ptProjectCode As String, ByRef ErrorText As String) As Boolean
            ' Sets the default return value. Every path below either returns explicitly or falls
            ' through to the final Return False.
            loadProject = False

            ' An empty project code equals the cleared state. So after ResetAllCache or a failed
            ' load, an empty code returns True with empty lists.
            If lastProjectCode = ptProjectCode Then
                Return True
            End If
            ' The code is cleared with both lists before the fetch and recorded only on success, so
            ' items from the previously loaded project never mix with this one.
            lastProjectCode = ""
            projectItems.Clear()
            projectPhaseItems.Clear()
            Try
                ' Read through the timesheet defaults reached from Globals. When entry is disabled
                ' the method fails before any project query.
                If Not Globals.acc.curDB.jobCosting.timesheet.defaults.AllowTimeSheetEntry Then
                    ErrorText = "Time sheet entry not enabled in Sage 200"
                    Return False
                End If

                ' The new time record is never saved here. It only holds the activity group
                ' fetched for the project, whose children are the bookable items.
                Dim newTimeRecord As Sage.Accounting.TimesheetAndExpenses.TimeRecord = Sage.Accounting.TimesheetAndExpenses.TimeRecordFactory.Factory.CreateNew()

                Dim projRec As Sage.Accounting.ProjectCosting.PCProject = Globals.acc.curDB.jobCosting.project.getObjByProjectCode(ptProjectCode)
                If IsNothing(projRec) Then
                    ErrorText = "Invalid Project code '" & ptProjectCode & "'"
                    Return False
                End If
                ' Fetches the project's timesheet activity group by the database key of the
                ' project record.
                newTimeRecord.ActivityGroup = Sage.Accounting.TimesheetAndExpenses.ActivityGroupFactory.Factory.FetchTimesheetProject(CType(projRec, Sage.Common.DataAccess.PersistableBusinessObject).PrimaryKey.GetDbKey, True)

                Dim ReadLastValue As Boolean = False
                Dim lastParentCode As String = ""
                Dim lastParentName As String = ""

                ' Each child produces one item row. A child that is not an ActivityItem fails the
                ' cast below and ends up in the general catch, so the whole load returns False.
                For Each at In newTimeRecord.ActivityGroup.Children

                    lastParentCode = ""
                    Dim abstractActivityComponent As Sage.Accounting.TimesheetAndExpenses.ActivityComponent = at
                    Dim title2 As Sage.Accounting.TimesheetAndExpenses.ActivityItem = CType(abstractActivityComponent, Sage.Accounting.TimesheetAndExpenses.ActivityItem)
                    ' The item's parent in project costing is treated as its phase. Its code and
                    ' title come from the status view row whose PCProjectItemID equals this parent
                    ' ID.
                    Dim ParentProjectCostItemID As Int64 = title2.PCProjectCostItem.PCProjectItemParentID
                    Dim ps As Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews = New Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
                    ps.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemID", Sage.Common.Data.FilterOperator.Equals, New Sage.Common.Data.DbKey(ParentProjectCostItemID)))
                    Dim PCProjectiStatusView As Sage.Accounting.ProjectCosting.Views.PCProjectStatusView = ps.First
                    ' When no status view matches, lastParentCode stays empty, so the item is
                    ' stored under phase "". lastParentName keeps an older value, but that value
                    ' is used only when a view is found.
                    If Not IsNothing(PCProjectiStatusView) Then
                        lastParentCode = PCProjectiStatusView.Code
                        lastParentName = PCProjectiStatusView.Title
                    End If

                    Dim j = New SageLine200projectTimesheetgetProjectItemsRec
                    With j
                        .ProjectItem = abstractActivityComponent.Code
                        .Name = abstractActivityComponent.Description
                        .parentPhase = lastParentCode
                    End With
                    ' A repeated "PHASE/ITEM" key keeps the first item read.
                    If Not projectItems.ContainsKey(lastParentCode & "/" & abstractActivityComponent.Code) Then projectItems.Add(lastParentCode & "/" & abstractActivityComponent.Code, j)
                    ' A phase is recorded only when its status view exists and has a non-zero
                    ' PCProjectItemTypeID. Items can therefore carry a phase code that is absent
                    ' from projectPhaseItems.
                    If Not IsNothing(PCProjectiStatusView) AndAlso PCProjectiStatusView.PCProjectItemTypeID <> 0 Then
                        If Not projectPhaseItems.ContainsKey(lastParentCode) Then projectPhaseItems.Add(lastParentCode, lastParentName)
                    End If
                Next

                newTimeRecord = Nothing

                ' The code is recorded only after every child has been processed, so a load that
                ' throws part-way leaves lastProjectCode empty.
                lastProjectCode = ptProjectCode
                Return True
            Catch ex As Sage.Accounting.Exceptions.Ex70128Exception
                Debug.WriteLine(ex.Message)
                ErrorText = ex.Message
            Catch ex1 As Sage.Accounting.Exceptions.Ex70105Exception
                Debug.WriteLine(ex1.Message)
                ErrorText = ex1.Message
            Catch ex2 As Sage.Accounting.Exceptions.Ex70130Exception
                Debug.WriteLine(ex2.Message)
                ErrorText = ex2.Message
            Catch ex3 As Sage.Accounting.Exceptions.Ex70148Exception
                Debug.WriteLine(ex3.Message)
                ErrorText = ex3.Message
            Catch ex4 As Exception
                Debug.WriteLine(ex4.Message)
                ErrorText = ex4.Message
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Looks up an item code within one project, optionally restricted to one phase. Rows are
        ''' matched, then filtered by phase, then reduced to distinct item codes. One distinct code
        ''' is returned directly, several are shown in a pick list, and none, or a failed load,
        ''' gives "".
        ''' </summary>
        Function SearchForTypedSoFarProjectItem(TyedSoFar As String, WindowTitle As String, ptProjectCode As String, PtPhaseFilter As String) As String

            Dim ret = ""

            ' The project code is appended to the title shown on the pick list.
            WindowTitle = WindowTitle & " " & ptProjectCode
            Dim shouldSearchInName = False
            Dim shouldSearchByStartCharOnly = False
            Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, shouldSearchInName, shouldSearchByStartCharOnly)
            If TyedSoFar = "" And Not shouldSearchInName Then
                Return ""
            End If

            Dim redo As Boolean
            Do
                redo = False
                Dim ErrorText As String = ""
                ' A load failure returns "" and the error text is discarded. After a refresh, this
                ' call reloads the same project because the cache has been cleared.
                If Not loadProject(ptProjectCode, ErrorText) Then
                    Return ""
                End If

                Dim lForm As frmDisplayList2Col = New frmDisplayList2Col


                lForm.ListViewBox.Items.Clear()
                Dim lLVitem As System.Windows.Forms.ListViewItem
                Dim recordIDFilt As String = ""
                Dim recordNameFilt As String = ""
                Dim recCount As Int64 = 0
                Dim recIDIfOnlyone As String = ""
                Dim nameMatched As Boolean
                Dim idMatched As Boolean
                Dim TyedSoFarLen = Len(TyedSoFar)
                Dim TyedSoFarButUpper As String = UCase(TyedSoFar)

                For Each rec As KeyValuePair(Of String, SageLine200projectTimesheetgetProjectItemsRec) In projectItems

                    recordIDFilt = ""
                    nameMatched = False
                    idMatched = False
                    ' The item code itself serves as the "name" here, so both list columns show
                    ' the item code and the returned value is the item code, not the "PHASE/ITEM"
                    ' key.
                    recordNameFilt = rec.Value.ProjectItem
                    If shouldSearchInName Then
                        nameMatched = True
                    Else
                        recordIDFilt = rec.Key
                        ' The prefix tests run against the whole "PHASE/ITEM" key, so typed text
                        ' is compared with the start of the phase code, not the item code. Item
                        ' codes are matched by the substring test below.
                        If Left(recordIDFilt, TyedSoFarLen) = TyedSoFarButUpper Or recordIDFilt = "T" & TyedSoFarButUpper Then
                            idMatched = True
                        Else
                            If InStr(UCase(recordNameFilt), TyedSoFarButUpper, CompareMethod.Text) > 0 Then
                                nameMatched = True
                            End If
                        End If
                    End If
                    If nameMatched Or idMatched Then
                        ' The phase filter is applied after matching and ignores case. An empty
                        ' filter keeps items from every phase.
                        If PtPhaseFilter <> "" Then
                            If UCase(rec.Value.parentPhase) <> UCase(PtPhaseFilter) Then
                                nameMatched = False
                                idMatched = False
                            End If
                        End If
                    End If
                    If nameMatched Or idMatched Then
                        If recCount = 0 Then
                            recIDIfOnlyone = recordNameFilt
                        End If
                        ' The same item code under several phases is listed once. For example,
                        ' typed "la" matches "PH1/LAB" and "PH2/LAB" through the item code. The
                        ' second is skipped, recCount stays 1, and "LAB" is returned without a
                        ' dialog.
                        If Not lForm.ListViewBox.Items.ContainsKey(recordNameFilt) Then
                            lLVitem = New System.Windows.Forms.ListViewItem
                            lLVitem.Text = recordNameFilt
                            lLVitem.Name = recordNameFilt
                            lLVitem.SubItems.Add(recordNameFilt)

                            If recCount = 0 Then
                                lLVitem.Selected = True
                            End If
                            lForm.ListViewBox.Items.Add(lLVitem)
                            recCount += 1
                        End If
                    End If
                Next
                If recCount = 1 Then
                    ret = recIDIfOnlyone
                    Return ret
                End If
                If recCount > 0 Then
                    lForm.Text = WindowTitle
                    ' Widens the first column, headed "Code", to 150.
                    lForm.SetColWidth(0, "Code", 150)
                    lForm.enableRefresh()
                    Dim dr As DialogResult = lForm.ShowDialog()
                    If lForm.retRefresh Then
                        ResetAllCache()
                        redo = True
                    ElseIf lForm.retOk Then
                        ret = lForm.ret_Code
                    End If
                    lForm.Dispose()

                End If
            Loop While redo
            Return ret
        End Function
        ''' <summary>
        ''' Looks up a phase code for a project from partly typed text. The phases come from
        ''' projectPhaseItems, and the behaviour for one match, several matches, none and refresh is
        ''' the same as in the item search.
        ''' </summary>
        Function SearchForTypedSoFarPhaseItem(TyedSoFar As String, WindowTitle As String, ptProjectCode As String) As String

            Dim ret = ""

            WindowTitle = WindowTitle & " " & ptProjectCode
            Dim shouldSearchInName = False
            Dim shouldSearchByStartCharOnly = False
            Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, shouldSearchInName, shouldSearchByStartCharOnly)
            If TyedSoFar = "" And Not shouldSearchInName Then
                Return ""
            End If

            Dim redo As Boolean
            Do
                redo = False
                Dim ErrorText As String = ""
                If Not loadProject(ptProjectCode, ErrorText) Then
                    Return ""
                End If

                Dim lForm As frmDisplayList2Col = New frmDisplayList2Col


                lForm.ListViewBox.Items.Clear()
                Dim lLVitem As System.Windows.Forms.ListViewItem
                Dim recordIDFilt As String = ""
                Dim recordNameFilt As String = ""
                Dim recCount As Int64 = 0
                Dim recIDIfOnlyone As String = ""
                Dim nameMatched As Boolean
                Dim idMatched As Boolean
                Dim TyedSoFarLen = Len(TyedSoFar)
                Dim TyedSoFarButUpper As String = UCase(TyedSoFar)

                For Each rec As KeyValuePair(Of String, String) In projectPhaseItems
                    Dim recordIDFiltUpper As String = ""
                    nameMatched = False
                    idMatched = False
                    recordIDFilt = rec.Key
                    recordNameFilt = rec.Value
                    If shouldSearchInName Then
                        nameMatched = True
                    Else
                        recordIDFiltUpper = UCase(rec.Key)
                        ' Unlike the rate searches, the phase code is upper-cased before the
                        ' prefix test, so the prefix comparison ignores case.
                        If Left(recordIDFiltUpper, TyedSoFarLen) = TyedSoFarButUpper Then
                            idMatched = True
                        Else
                            If InStr(UCase(recordNameFilt), TyedSoFarButUpper, CompareMethod.Text) > 0 Then
                                nameMatched = True
                            End If
                        End If
                        ' A phase code containing the typed text anywhere, ignoring case, also
                        ' counts as a match.
                        If InStr(recordIDFiltUpper, TyedSoFarButUpper, CompareMethod.Text) > 0 Then
                            idMatched = True
                        End If

                    End If
                    If nameMatched Or idMatched Then
                        ' A phase whose code equals the project code, ignoring case, is always
                        ' left out of the results.
                        If UCase(ptProjectCode) = UCase(rec.Key) Then
                            nameMatched = False
                            idMatched = False
                        End If
                    End If
                    If nameMatched Or idMatched Then
                        If recCount = 0 Then
                            recIDIfOnlyone = recordIDFilt
                        End If
                        If Not lForm.ListViewBox.Items.ContainsKey(recordIDFilt) Then
                            lLVitem = New System.Windows.Forms.ListViewItem
                            lLVitem.Text = recordIDFilt
                            lLVitem.SubItems.Add(recordNameFilt)

                            If recCount = 0 Then
                                lLVitem.Selected = True
                            End If
                            lForm.ListViewBox.Items.Add(lLVitem)
                        End If
                        recCount += 1
                    End If
                Next
                ' recCount counts matching phases. The phase codes are distinct dictionary keys,
                ' so one match means exactly one phase, and its code is returned without a dialog.
                If recCount = 1 Then
                    ret = recIDIfOnlyone
                    Return ret
                End If
                If recCount > 0 Then
                    lForm.Text = WindowTitle
                    lForm.enableRefresh()
                    Dim dr As DialogResult = lForm.ShowDialog()
                    If lForm.retRefresh Then
                        ResetAllCache()
                        redo = True
                    ElseIf lForm.retOk Then
                        ret = lForm.ret_Code
                    End If
                    lForm.Dispose()

                End If
            Loop While redo
            Return ret
        End Function
        ''' <summary>
        ''' One cached project activity item: its item code, its description and the code of its
        ''' parent phase, which may be empty.
        ''' </summary>
        Public Class SageLine200projectTimesheetgetProjectItemsRec
            Public ProjectItem As String = ""
            Public Name As String = ""
            Public parentPhase As String = ""

        End Class
    End Class

End Class
