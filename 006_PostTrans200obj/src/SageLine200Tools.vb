' warning - avoid case-sensitive field names (example Ref vs ref)

Public Class SageLine200ToolsGroup
    ''' <summary>
    ''' Single-record cache shared by GetRecord, validate and GetName. It holds the last tool group
    ''' a lookup returned, and GetName reads Description from it right after GetRecord succeeds.
    ''' </summary>
    Public rec As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroup

    ''' <summary>
    ''' Clears the cached group, so the next GetRecord queries the database even when it is given
    ''' the same code again.
    ''' </summary>
    Sub ResetCacheSoft()
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Has the same effect as ResetCacheSoft here, because rec is the only cached state this class
    ''' keeps.
    ''' </summary>
    Sub ResetAllCache()
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Finds one tool group by exact GroupReference and leaves it in rec, returning True when
    ''' found. With forceReRead False, a cached rec whose code equals ref is reused without a query,
    ''' so GetRecord("TG1") called twice in a row reads the database once.
    ''' </summary>
    Public Function GetRecord(ByVal ref As String, Optional ByVal forceReRead As Boolean = False) As Boolean

        ' Passing forceReRead True skips the cache test, so a group changed elsewhere since the
        ' last read is fetched again.
        If (forceReRead = False) Then
            If Not IsNothing(rec) Then
                If ref = rec.GroupReference Then
                    Return True
                End If
            End If
        End If

        ' Any exception from building or running the query is caught and discarded, so callers
        ' only ever see False. If the failure happens before the assignment to rec, rec keeps the
        ' record it held before.
        Try

            Dim cmdFilter As Sage.ObjectStore.Filter

            ' A new collection is created on each call, so filters from earlier lookups never pile
            ' up on the query.
            Dim oColl As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroupCollection = Sage.Manufacturing.BusinessObjects.Tools.Factories.ToolResourceGroupCollectionFactory.Factory.CreateNew()
            cmdFilter = New Sage.ObjectStore.Filter()
            cmdFilter.Name = "GroupReference"
            cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            cmdFilter.Value = ref
            oColl.Query.Filters.Add(cmdFilter)

            ' Find runs the filtered query, and only the first result is used, so any further rows
            ' sharing the code are ignored.
            oColl.Find()

            ' rec is overwritten before the check, so a lookup that matches nothing also replaces
            ' the earlier cached group with whatever First yields.
            rec = oColl.First

            If Not IsNothing(rec) Then
                Return True
            End If

        Catch ex As Exception
        End Try
        ' Reached both when the query matched nothing and when it threw.
        Return False
    End Function

    ''' <summary>
    ''' Wraps GetRecord for input checking and returns True on a match. On failure it writes a
    ''' message into DataErrorText; for example, ref "X9" gives "Invalid Tool Group code 'X9'". On
    ''' success DataErrorText is not touched, so the caller keeps whatever text it already held.
    ''' </summary>
    Public Function validate(ByVal ref As String, ByRef DataErrorText As String) As Boolean
        validate = False

        If GetRecord(ref) Then
            validate = True
        Else
            DataErrorText = "Invalid Tool Group code '" & ref & "'"
        End If

    End Function

    ''' <summary>
    ''' Returns the description of the group whose code is ref, or "#INVALID" when ref is empty or
    ''' the lookup fails. A successful lookup also leaves that group in rec.
    ''' </summary>
    Public Function GetName(ByVal ref As String) As String

        GetName = "#INVALID"

        ' An empty code answers "#INVALID" at once, without going to GetRecord or the database.
        If ref = "" Then

        ElseIf GetRecord(ref) Then
            GetName = rec.Description
        End If

    End Function

    ''' <summary>
    ''' Turns partly typed text into one chosen group code. It queries the groups and, when more
    ''' than one matches, lets the user pick from a two-column list. It returns "" when the search
    ''' is skipped, when nothing matches, or when the dialog is not confirmed. With
    ''' andReturnCommaName the result is "code, description", for example "TG1, Drills".
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        Dim ret As String = ""

        Dim DoFullNameSearch As Boolean = False
        Dim DoNameFieldSearch As Boolean = False
        ' The settings object chooses, from the typed text, which of three query modes applies by
        ' setting the two ByRef flags.
        Call Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, DoFullNameSearch, DoNameFieldSearch)

        ' With no typed text, only the full-name mode goes on to query. Otherwise the method
        ' returns "" without creating the form.
        If TyedSoFar = "" And DoFullNameSearch = False Then
        Else

            ' The form is filled while results are read but is only shown when two or more records
            ' match.
            Dim frm As New frmDisplayList2Col

            Dim itmx As ListViewItem
            Dim tmpRef As String
            Dim tmpName As String
            Dim tmpSidx As Long


            frm.ListViewBox.Items.Clear()

            ' tmpSidx counts the records read and tells the loop whether the current row is the
            ' first. tmpRef keeps the first row's code for the single-match return.
            tmpRef = ""
            tmpName = ""
            tmpSidx = 0

            ' Allow "partial-string" search. ie. 'swin' would also find 'baby swings', and 'crib swings'
            Dim lenTmp As Integer = Len(TyedSoFar)
            Dim uTmp As String = UCase(TyedSoFar)

            Dim acNE As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroupCollection
            acNE = Sage.Manufacturing.BusinessObjects.Tools.Factories.ToolResourceGroupCollectionFactory.Factory.CreateNew()

            ' Full-name mode adds no filter at all, so every tool group is read and listed.
            If DoFullNameSearch Then
                ' leave filter as is - do not do a name-only-search
            ElseIf DoNameFieldSearch Then
                Dim cmdFilter As New Sage.ObjectStore.Filter
                cmdFilter.Name = "Description"
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                ' Wrapping the text in % on both sides matches it anywhere in the description:
                ' "swin" becomes "%swin%".
                cmdFilter.Value = "%" & TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            Else
                Dim cmdFilter As New Sage.ObjectStore.Filter
                ' Default to searching "code"
                cmdFilter.Name = "GroupReference"
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                ' Only a trailing % is added, so the code must start with the typed text: "TG"
                ' becomes "TG%", which matches "TG1" and "TG20" but not "XTG".
                cmdFilter.Value = TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            End If

            ' always get in code sequence
            acNE.Query.Sorts.Add(New Sage.ObjectStore.Sort("GroupReference", True))
            ' Because rows arrive in code order, the row kept in tmpRef and preselected in the
            ' list is the lowest matching code.
            acNE.Find()
            For Each r As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroup In acNE

                ' Only the first record's code is remembered, which is all the single-match branch
                ' needs.
                If tmpSidx = 0 Then
                    tmpRef = r.GroupReference
                End If

                itmx = New ListViewItem()
                itmx.Text = r.GroupReference
                itmx.SubItems.Add(r.Description)

                ' Preselecting the first row gives the dialog a default choice when it opens.
                If tmpSidx = 0 Then
                    itmx.Selected = True
                End If

                frm.ListViewBox.Items.Add(itmx)
                tmpSidx = tmpSidx + 1
            Next


            ' Exactly one match returns its code straight away, without ever showing the dialog.
            If tmpSidx = 1 Then
                ' only one found - so return it !
                If andReturnCommaName Then
                    ' GetName runs its own lookup by code, which also loads that group into rec.
                    ' If that lookup fails, the result ends in "#INVALID".
                    ret = tmpRef + ", " + GetName(tmpRef)
                Else
                    ret = tmpRef
                End If
            Else
                ' Zero matches fall through with ret still "", and the form is never shown.
                If tmpSidx > 0 Then
                    ' several found - let the user pick one
                    frm.Text = WindowTitle
                    ' The code column gets a fixed width of 150, and the window title comes from
                    ' the caller.
                    frm.SetColWidth(0, "Code", 150)
                    frm.SetColWidth(1, "Description", -1)

                    Dim result As DialogResult = frm.ShowDialog()

                    ' Only a confirmed choice sets ret, so closing the dialog any other way
                    ' returns "".
                    If frm.retOk Then
                        ret = frm.ret_Code
                        If andReturnCommaName Then
                            ret = ret + ", " + GetName(ret)
                        End If
                    End If
                    ' The form's result fields are read before it is disposed in this branch.
                    frm.Dispose()

                End If
            End If

            frm = Nothing
        End If

        Return ret
    End Function

End Class



Public Class SageLine200MachineGroup
    ''' <summary>
    ''' Caches the last machine group found, and it is shared by GetRecord, validate and GetName in
    ''' the same way as the tool group class.
    ''' </summary>
    Public rec As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroup

    ''' <summary>
    ''' Clearing rec forces the next GetRecord to query again.
    ''' </summary>
    Sub ResetCacheSoft()
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Does the same as ResetCacheSoft, since rec is this class's only state.
    ''' </summary>
    Sub ResetAllCache()
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Exact-match lookup of a machine group on GroupReference. A cached rec with an equal code
    ''' short-circuits the query unless forceReRead is True. Errors are swallowed and reported as
    ''' False.
    ''' </summary>
    Public Function GetRecord(ByVal ref As String, Optional ByVal forceReRead As Boolean = False) As Boolean

        If (forceReRead = False) Then
            If Not IsNothing(rec) Then
                If ref = rec.GroupReference Then
                    Return True
                End If
            End If
        End If

        Try

            Dim cmdFilter As Sage.ObjectStore.Filter

            Dim oColl As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroupCollection = Sage.Manufacturing.BusinessObjects.Machines.Factories.MachineResourceGroupCollectionFactory.Factory.CreateNew()
            cmdFilter = New Sage.ObjectStore.Filter()
            cmdFilter.Name = "GroupReference"
            cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            cmdFilter.Value = ref
            oColl.Query.Filters.Add(cmdFilter)

            oColl.Find()

            ' The first result replaces the cache before the check, so a miss also displaces the
            ' previously cached group.
            rec = oColl.First

            If Not IsNothing(rec) Then
                Return True
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns False and fills DataErrorText, such as "Invalid Machine Group code 'MG7'", when the
    ''' code is not found. On success DataErrorText is left as it was.
    ''' </summary>
    Public Function validate(ByVal ref As String, ByRef DataErrorText As String) As Boolean
        validate = False

        If GetRecord(ref) Then
            validate = True
        Else
            DataErrorText = "Invalid Machine Group code '" & ref & "'"
        End If

    End Function

    ''' <summary>
    ''' Gives "#INVALID" for an empty or unknown code, otherwise the group's Description, taken from
    ''' rec after GetRecord loads it.
    ''' </summary>
    Public Function GetName(ByVal ref As String) As String

        GetName = "#INVALID"

        If ref = "" Then

        ElseIf GetRecord(ref) Then
            GetName = rec.Description
        End If

    End Function

    ''' <summary>
    ''' Machine group picker. No text and no full-name mode returns "" at once. Otherwise it filters
    ''' on Description with %text%, on GroupReference with text%, or not at all. One hit returns
    ''' directly, and several open the list dialog.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        Dim ret As String = ""

        Dim DoFullNameSearch As Boolean = False
        Dim DoNameFieldSearch As Boolean = False
        Call Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, DoFullNameSearch, DoNameFieldSearch)

        If TyedSoFar = "" And DoFullNameSearch = False Then
        Else

            Dim frm As New frmDisplayList2Col

            Dim itmx As ListViewItem
            Dim tmpRef As String
            Dim tmpName As String
            Dim tmpSidx As Long


            frm.ListViewBox.Items.Clear()

            tmpRef = ""
            tmpName = ""
            tmpSidx = 0

            ' Allow "partial-string" search. ie. 'swin' would also find 'baby swings', and 'crib swings'
            Dim lenTmp As Integer = Len(TyedSoFar)
            Dim uTmp As String = UCase(TyedSoFar)

            Dim acNE As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroupCollection
            acNE = Sage.Manufacturing.BusinessObjects.Machines.Factories.MachineResourceGroupCollectionFactory.Factory.CreateNew()

            ' In full-name mode the query keeps no filter, so all machine groups are listed.
            If DoFullNameSearch Then
                ' leave filter as is - do not do a name-only-search
            ElseIf DoNameFieldSearch Then
                Dim cmdFilter As New Sage.ObjectStore.Filter
                cmdFilter.Name = "Description"
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                cmdFilter.Value = "%" & TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            Else
                Dim cmdFilter As New Sage.ObjectStore.Filter
                ' Default to searching "code"
                cmdFilter.Name = "GroupReference"
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                cmdFilter.Value = TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            End If

            ' always get in code sequence
            acNE.Query.Sorts.Add(New Sage.ObjectStore.Sort("GroupReference", True))
            ' Results are sorted by GroupReference, so the preselected first row is the lowest
            ' code that matches.
            acNE.Find()
            For Each r As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroup In acNE

                If tmpSidx = 0 Then
                    tmpRef = r.GroupReference
                End If

                itmx = New ListViewItem()
                itmx.Text = r.GroupReference
                itmx.SubItems.Add(r.Description)

                If tmpSidx = 0 Then
                    itmx.Selected = True
                End If

                frm.ListViewBox.Items.Add(itmx)
                tmpSidx = tmpSidx + 1
            Next


            ' A single match is returned without user interaction; with andReturnCommaName, "MG1"
            ' becomes "MG1, " followed by its description.
            If tmpSidx = 1 Then
                ' only one found - so return it !
                If andReturnCommaName Then
                    ret = tmpRef + ", " + GetName(tmpRef)
                Else
                    ret = tmpRef
                End If
            Else
                If tmpSidx > 0 Then
                    ' several found - let the user pick one
                    frm.Text = WindowTitle
                    frm.SetColWidth(0, "Code", 150)
                    frm.SetColWidth(1, "Description", -1)

                    Dim result As DialogResult = frm.ShowDialog()

                    ' Only a confirmed pick yields a code, and cancelling leaves ret as "".
                    If frm.retOk Then
                        ret = frm.ret_Code
                        If andReturnCommaName Then
                            ' Appending the name re-queries through GetName, which leaves the
                            ' picked group cached in rec.
                            ret = ret + ", " + GetName(ret)
                        End If
                    End If

                End If
            End If

            frm = Nothing
        End If

        Return ret
    End Function

End Class


Public Class SageLine200LabourGroup
    ''' <summary>
    ''' Last labour group found by GetRecord, which GetName reads its Description from.
    ''' </summary>
    Public rec As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroup

    ''' <summary>
    ''' Empties the cache so the next lookup always reads from the database.
    ''' </summary>
    Sub ResetCacheSoft()
        rec = Nothing
    End Sub

    Sub ResetAllCache()
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Looks up one labour group by exact GroupReference, reusing rec when it already holds that
    ''' code and forceReRead is False. Any query error is discarded and returns False.
    ''' </summary>
    Public Function GetRecord(ByVal ref As String, Optional ByVal forceReRead As Boolean = False) As Boolean

        If (forceReRead = False) Then
            If Not IsNothing(rec) Then
                If ref = rec.GroupReference Then
                    Return True
                End If
            End If
        End If

        Try

            Dim cmdFilter As Sage.ObjectStore.Filter

            Dim oColl As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroupCollection = Sage.Manufacturing.BusinessObjects.Labour.Factories.LabourResourceGroupCollectionFactory.Factory.CreateNew()
            cmdFilter = New Sage.ObjectStore.Filter()
            cmdFilter.Name = "GroupReference"
            cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            cmdFilter.Value = ref
            oColl.Query.Filters.Add(cmdFilter)

            oColl.Find()

            ' rec takes the first result even when the query found nothing, so the old cached
            ' group does not survive a miss.
            rec = oColl.First

            If Not IsNothing(rec) Then
                Return True
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Input check for labour group codes: True when found, otherwise a message like "Invalid
    ''' Labour Group code 'LG3'" in DataErrorText.
    ''' </summary>
    Public Function validate(ByVal ref As String, ByRef DataErrorText As String) As Boolean
        validate = False

        If GetRecord(ref) Then
            validate = True
        Else
            DataErrorText = "Invalid Labour Group code '" & ref & "'"
        End If

    End Function

    ''' <summary>
    ''' An empty ref or failed lookup yields "#INVALID"; otherwise the Description of the record
    ''' just cached.
    ''' </summary>
    Public Function GetName(ByVal ref As String) As String

        GetName = "#INVALID"

        If ref = "" Then

        ElseIf GetRecord(ref) Then
            GetName = rec.Description
        End If

    End Function

    ''' <summary>
    ''' Labour group picker with the same three modes as the other classes. It returns the code
    ''' typed or picked, optionally as "code, description", or "" when skipped, unmatched or
    ''' cancelled.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        Dim ret As String = ""

        Dim DoFullNameSearch As Boolean = False
        Dim DoNameFieldSearch As Boolean = False
        Call Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, DoFullNameSearch, DoNameFieldSearch)

        If TyedSoFar = "" And DoFullNameSearch = False Then
        Else

            Dim frm As New frmDisplayList2Col

            Dim itmx As ListViewItem
            Dim tmpRef As String
            Dim tmpName As String
            Dim tmpSidx As Long


            frm.ListViewBox.Items.Clear()

            tmpRef = ""
            tmpName = ""
            tmpSidx = 0

            ' Allow "partial-string" search. ie. 'swin' would also find 'baby swings', and 'crib swings'
            Dim lenTmp As Integer = Len(TyedSoFar)
            Dim uTmp As String = UCase(TyedSoFar)

            Dim acNE As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroupCollection
            acNE = Sage.Manufacturing.BusinessObjects.Labour.Factories.LabourResourceGroupCollectionFactory.Factory.CreateNew()

            If DoFullNameSearch Then
                ' leave filter as is - do not do a name-only-search
            ElseIf DoNameFieldSearch Then
                Dim cmdFilter As New Sage.ObjectStore.Filter
                cmdFilter.Name = "Description"
                ' Description search matches the typed text anywhere, because % is added before
                ' and after it.
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                cmdFilter.Value = "%" & TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            Else
                Dim cmdFilter As New Sage.ObjectStore.Filter
                ' Default to searching "code"
                cmdFilter.Name = "GroupReference"
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                ' Code search is a prefix match: "LG" finds "LG1" and "LG12".
                cmdFilter.Value = TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            End If

            ' always get in code sequence
            acNE.Query.Sorts.Add(New Sage.ObjectStore.Sort("GroupReference", True))
            acNE.Find()
            For Each r As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroup In acNE

                If tmpSidx = 0 Then
                    tmpRef = r.GroupReference
                End If

                itmx = New ListViewItem()
                itmx.Text = r.GroupReference
                itmx.SubItems.Add(r.Description)

                If tmpSidx = 0 Then
                    itmx.Selected = True
                End If

                frm.ListViewBox.Items.Add(itmx)
                tmpSidx = tmpSidx + 1
            Next


            ' The dialog is skipped entirely when exactly one labour group matches.
            If tmpSidx = 1 Then
                ' only one found - so return it !
                If andReturnCommaName Then
                    ret = tmpRef + ", " + GetName(tmpRef)
                Else
                    ret = tmpRef
                End If
            Else
                If tmpSidx > 0 Then
                    ' several found - let the user pick one
                    frm.Text = WindowTitle
                    frm.SetColWidth(0, "Code", 150)
                    frm.SetColWidth(1, "Description", -1)

                    Dim result As DialogResult = frm.ShowDialog()

                    ' ret_Code is only trusted when retOk reports the dialog was confirmed.
                    If frm.retOk Then
                        ret = frm.ret_Code
                        If andReturnCommaName Then
                            ret = ret + ", " + GetName(ret)
                        End If
                    End If

                End If
            End If

            frm = Nothing
        End If

        Return ret
    End Function

End Class


Public Class SageLine200Machine
    ''' <summary>
    ''' Last machine found, keyed on Reference rather than GroupReference, and shared by GetRecord
    ''' and GetName.
    ''' </summary>
    Public rec As Sage.Manufacturing.BusinessObjects.Machines.MachineResource

    ''' <summary>
    ''' Forces the next GetRecord to query instead of reusing rec.
    ''' </summary>
    Sub ResetCacheSoft()
        rec = Nothing
    End Sub

    Sub ResetAllCache()
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Finds one machine by exact Reference and caches it in rec. The cache is reused when the code
    ''' matches and forceReRead is False, and exceptions end as False.
    ''' </summary>
    Public Function GetRecord(ByVal ref As String, Optional ByVal forceReRead As Boolean = False) As Boolean

        If (forceReRead = False) Then
            If Not IsNothing(rec) Then
                If ref = rec.Reference Then
                    Return True
                End If
            End If
        End If

        Try

            Dim cmdFilter As Sage.ObjectStore.Filter

            Dim oColl As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceCollection = Sage.Manufacturing.BusinessObjects.Machines.Factories.MachineResourceCollectionFactory.Factory.CreateNew()
            cmdFilter = New Sage.ObjectStore.Filter()
            cmdFilter.Name = "Reference"
            cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            cmdFilter.Value = ref
            oColl.Query.Filters.Add(cmdFilter)

            oColl.Find()

            ' A failed search still overwrites rec, so the cache always reflects the most recent
            ' query.
            rec = oColl.First

            If Not IsNothing(rec) Then
                Return True
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True for a known machine code; otherwise it sets DataErrorText to a message such as
    ''' "Invalid Machine code 'M5'".
    ''' </summary>
    Public Function validate(ByVal ref As String, ByRef DataErrorText As String) As Boolean
        validate = False

        If GetRecord(ref) Then
            validate = True
        Else
            DataErrorText = "Invalid Machine code '" & ref & "'"
        End If

    End Function

    ''' <summary>
    ''' "#INVALID" covers both an empty code and an unknown one. A known code returns the cached
    ''' machine's Description.
    ''' </summary>
    Public Function GetName(ByVal ref As String) As String

        GetName = "#INVALID"

        If ref = "" Then

        ElseIf GetRecord(ref) Then
            GetName = rec.Description
        End If

    End Function

    ''' <summary>
    ''' Machine picker: it queries by Description contains, by Reference prefix, or with no filter
    ''' depending on the settings flags. It returns a lone match at once and asks the user when
    ''' several match.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        Dim ret As String = ""

        Dim DoFullNameSearch As Boolean = False
        Dim DoNameFieldSearch As Boolean = False
        Call Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, DoFullNameSearch, DoNameFieldSearch)

        If TyedSoFar = "" And DoFullNameSearch = False Then
        Else

            Dim frm As New frmDisplayList2Col

            Dim itmx As ListViewItem
            Dim tmpRef As String
            Dim tmpName As String
            Dim tmpSidx As Long


            frm.ListViewBox.Items.Clear()

            tmpRef = ""
            tmpName = ""
            tmpSidx = 0

            ' Allow "partial-string" search. ie. 'swin' would also find 'baby swings', and 'crib swings'
            Dim lenTmp As Integer = Len(TyedSoFar)
            Dim uTmp As String = UCase(TyedSoFar)

            Dim acNE As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceCollection
            acNE = Sage.Manufacturing.BusinessObjects.Machines.Factories.MachineResourceCollectionFactory.Factory.CreateNew()

            If DoFullNameSearch Then
                ' leave filter as is - do not do a name-only-search
            ElseIf DoNameFieldSearch Then
                Dim cmdFilter As New Sage.ObjectStore.Filter
                cmdFilter.Name = "Description"
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                cmdFilter.Value = "%" & TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            Else
                Dim cmdFilter As New Sage.ObjectStore.Filter
                ' Default to searching "code"
                cmdFilter.Name = "Reference"
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                ' Prefix pattern on Reference: typed "M1" becomes "M1%", matching "M1" and "M10".
                cmdFilter.Value = TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            End If

            ' always get in code sequence
            acNE.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))
            acNE.Find()
            For Each r As Sage.Manufacturing.BusinessObjects.Machines.MachineResource In acNE

                If tmpSidx = 0 Then
                    tmpRef = r.Reference
                End If

                itmx = New ListViewItem()
                itmx.Text = r.Reference
                itmx.SubItems.Add(r.Description)

                If tmpSidx = 0 Then
                    itmx.Selected = True
                End If

                frm.ListViewBox.Items.Add(itmx)
                tmpSidx = tmpSidx + 1
            Next


            ' A single machine match returns immediately; zero matches return "".
            If tmpSidx = 1 Then
                ' only one found - so return it !
                If andReturnCommaName Then
                    ret = tmpRef + ", " + GetName(tmpRef)
                Else
                    ret = tmpRef
                End If
            Else
                If tmpSidx > 0 Then
                    ' several found - let the user pick one
                    frm.Text = WindowTitle
                    frm.SetColWidth(0, "Code", 150)
                    frm.SetColWidth(1, "Description", -1)

                    Dim result As DialogResult = frm.ShowDialog()

                    If frm.retOk Then
                        ret = frm.ret_Code
                        If andReturnCommaName Then
                            ' The description is fetched by a fresh GetName call on the picked
                            ' code, so an unknown code would give "code, #INVALID".
                            ret = ret + ", " + GetName(ret)
                        End If
                    End If

                End If
            End If

            frm = Nothing
        End If

        Return ret
    End Function

End Class

Public Class SageLine200Tool
    ''' <summary>
    ''' Last tool found by GetRecord, matched on Reference.
    ''' </summary>
    Public rec As Sage.Manufacturing.BusinessObjects.Tools.ToolResource

    ''' <summary>
    ''' Drops the cached tool so the next lookup reads again.
    ''' </summary>
    Sub ResetCacheSoft()
        rec = Nothing
    End Sub

    Sub ResetAllCache()
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Exact lookup of one tool by Reference. A cached rec with the same code avoids the query
    ''' unless forceReRead is True. Any exception is swallowed and reported as False.
    ''' </summary>
    Public Function GetRecord(ByVal ref As String, Optional ByVal forceReRead As Boolean = False) As Boolean

        If (forceReRead = False) Then
            If Not IsNothing(rec) Then
                If ref = rec.Reference Then
                    Return True
                End If
            End If
        End If

        Try

            Dim cmdFilter As Sage.ObjectStore.Filter

            Dim oColl As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceCollection = Sage.Manufacturing.BusinessObjects.Tools.Factories.ToolResourceCollectionFactory.Factory.CreateNew()
            cmdFilter = New Sage.ObjectStore.Filter()
            cmdFilter.Name = "Reference"
            cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            cmdFilter.Value = ref
            oColl.Query.Filters.Add(cmdFilter)

            oColl.Find()

            ' The first result replaces rec even when nothing matched, clearing the earlier cached
            ' tool.
            rec = oColl.First

            If Not IsNothing(rec) Then
                Return True
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Validates a tool code; on a miss DataErrorText gets "Invalid Tool code '" plus the code and
    ''' a closing quote.
    ''' </summary>
    Public Function validate(ByVal ref As String, ByRef DataErrorText As String) As Boolean
        validate = False

        If GetRecord(ref) Then
            validate = True
        Else
            DataErrorText = "Invalid Tool code '" & ref & "'"
        End If

    End Function

    ''' <summary>
    ''' Returns the tool's Description, or "#INVALID" for an empty or unknown code.
    ''' </summary>
    Public Function GetName(ByVal ref As String) As String

        GetName = "#INVALID"

        If ref = "" Then

        ElseIf GetRecord(ref) Then
            GetName = rec.Description
        End If

    End Function

    ''' <summary>
    ''' Tool picker: it builds the query from the settings flags, lists the matches in code order,
    ''' and returns one code, optionally with its description. It returns "" when the search is
    ''' skipped, nothing matches or the dialog is cancelled.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        Dim ret As String = ""

        Dim DoFullNameSearch As Boolean = False
        Dim DoNameFieldSearch As Boolean = False
        Call Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, DoFullNameSearch, DoNameFieldSearch)

        If TyedSoFar = "" And DoFullNameSearch = False Then
        Else

            Dim frm As New frmDisplayList2Col

            Dim itmx As ListViewItem
            Dim tmpRef As String
            Dim tmpName As String
            Dim tmpSidx As Long


            frm.ListViewBox.Items.Clear()

            tmpRef = ""
            tmpName = ""
            tmpSidx = 0

            ' Allow "partial-string" search. ie. 'swin' would also find 'baby swings', and 'crib swings'
            Dim lenTmp As Integer = Len(TyedSoFar)
            Dim uTmp As String = UCase(TyedSoFar)

            Dim acNE As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceCollection
            acNE = Sage.Manufacturing.BusinessObjects.Tools.Factories.ToolResourceCollectionFactory.Factory.CreateNew()

            If DoFullNameSearch Then
                ' leave filter as is - do not do a name-only-search
            ElseIf DoNameFieldSearch Then
                Dim cmdFilter As New Sage.ObjectStore.Filter
                cmdFilter.Name = "Description"
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                cmdFilter.Value = "%" & TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            Else
                Dim cmdFilter As New Sage.ObjectStore.Filter
                ' Default to searching "code"
                cmdFilter.Name = "Reference"
                cmdFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                ' Only a trailing wildcard is used, so the tool code must begin with the typed
                ' text.
                cmdFilter.Value = TyedSoFar & "%"
                acNE.Query.Filters.Add(cmdFilter)
            End If

            ' always get in code sequence
            acNE.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))
            acNE.Find()
            For Each r As Sage.Manufacturing.BusinessObjects.Tools.ToolResource In acNE

                If tmpSidx = 0 Then
                    tmpRef = r.Reference
                End If

                itmx = New ListViewItem()
                itmx.Text = r.Reference
                itmx.SubItems.Add(r.Description)

                If tmpSidx = 0 Then
                    itmx.Selected = True
                End If

                frm.ListViewBox.Items.Add(itmx)
                tmpSidx = tmpSidx + 1
            Next


            ' Exactly one tool found means its code is returned without showing the list.
            If tmpSidx = 1 Then
                ' only one found - so return it !
                If andReturnCommaName Then
                    ret = tmpRef + ", " + GetName(tmpRef)
                Else
                    ret = tmpRef
                End If
            Else
                If tmpSidx > 0 Then
                    ' several found - let the user pick one
                    frm.Text = WindowTitle
                    frm.SetColWidth(0, "Code", 150)
                    frm.SetColWidth(1, "Description", -1)

                    Dim result As DialogResult = frm.ShowDialog()

                    ' A cancelled dialog leaves retOk unset and ret empty, and the method then
                    ' returns "".
                    If frm.retOk Then
                        ret = frm.ret_Code
                        If andReturnCommaName Then
                            ret = ret + ", " + GetName(ret)
                        End If
                    End If

                End If
            End If

            frm = Nothing
        End If

        Return ret
    End Function

End Class
