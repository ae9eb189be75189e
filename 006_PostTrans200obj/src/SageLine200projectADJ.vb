''' <summary>
''' Caches the cost items and phases of one Sage 200 project and uses that cache to validate phase
''' and project-item codes and to drive pick-list dialogs. The nested class does all the work, and
''' the outer ResetAllCache only passes through to it. loadProject fills both dictionaries from the
''' Sage project-costing views and is called at the start of every validate and search method, so
''' callers never load the cache themselves. The search dialogs can ask for a refresh, which clears
''' the cache and loops back so the next load fetches fresh data from Sage.
''' </summary>
Public Class SageLine200projectADJ
    ''' <summary>
    ''' Single shared instance, so every caller sees the same one-project cache.
    ''' </summary>
    Public ProjectADJItemsAndPhases As New SageLine200projectADJgetProjectItems
    Public Class SageLine200projectADJgetProjectItems
        ''' <summary>
        ''' One cost item as read from Sage: its code, its description and the code of its parent
        ''' phase, which is empty when no parent status record was found.
        ''' </summary>
        Public Class SageLine200projectADJgetProjectItemsRec
            Public ProjectItem As String = ""
            Public Name As String = ""
            Public parentPhase As String = ""
        End Class

        ''' <summary>
        ''' Keyed by parent phase code, a slash and the item code, for example "PH1/LAB01", so the
        ''' same item code under two phases gives two entries.
        ''' </summary>
        Public projectItems As New Dictionary(Of String, SageLine200projectADJgetProjectItemsRec)
        ''' <summary>
        ''' Maps a phase code to its title, filled only for parents whose item type ID is non-zero.
        ''' </summary>
        Public projectPhaseItems As New Dictionary(Of String, String)

        ''' <summary>
        ''' Emptying lastProjectCode as well as the dictionaries makes the next loadProject fetch
        ''' from Sage even for the same project code.
        ''' </summary>
        Public Sub ResetAllCache()
            projectItems.Clear()
            projectPhaseItems.Clear()
            lastProjectCode = ""
        End Sub

        ''' <summary>
        ''' Returns True when any cached item has this code, under whatever phase; otherwise returns
        ''' False with DataErrorText either from the load or listing the valid keys.
        ''' </summary>
        Public Function validateProject_Item(ptProjectCode As String, ProjectItem As String, ByRef DataErrorText As String) As Boolean

            Dim isOK As Boolean
            If Not loadProject(ptProjectCode, DataErrorText) Then
                isOK = False
            Else
                ' Linear scan over the values, since the dictionary key also holds the phase and
                ' cannot be looked up by item code alone.
                For Each valuesPair As KeyValuePair(Of String, SageLine200projectADJgetProjectItemsRec) In projectItems
                    If valuesPair.Value.ProjectItem = ProjectItem Then
                        Return True
                    End If
                Next

                ' The list shows the full "phase/item" keys, for example "Valid codes
                ' are:PH1/LAB01, PH2/MAT02", with no space after the colon before the first key.
                DataErrorText = "ProjectItem is invalid.  Valid codes are:"
                Dim lp As Long = 0
                For Each valuesPair As KeyValuePair(Of String, SageLine200projectADJgetProjectItemsRec) In projectItems
                    If lp > 0 Then
                        DataErrorText = DataErrorText + ", " + valuesPair.Key
                    Else
                        DataErrorText = DataErrorText + valuesPair.Key
                    End If
                    lp += 1
                Next
            End If
            Return isOK

        End Function

        ''' <summary>
        ''' Phase-only check: a phase counts as valid when at least one cached item has it as its
        ''' parent, so a phase with no items fails here even if projectPhaseItems holds it.
        ''' </summary>
        Public Function validateProject_Phase(ptProjectCode As String, Phase As String, ByRef DataErrorText As String) As Boolean

            Dim isOK As Boolean
            If Not loadProject(ptProjectCode, DataErrorText) Then
                isOK = False
            Else
                ' Compares exactly and with case, so "ph1" does not match "PH1".
                For Each valuesPair As KeyValuePair(Of String, SageLine200projectADJgetProjectItemsRec) In projectItems
                    If valuesPair.Value.parentPhase = Phase Then
                        Return True
                    End If
                Next

                DataErrorText = "Phase is invalid.  Valid codes are:"
                Dim lp As Long = 0
                For Each valuesPair As KeyValuePair(Of String, SageLine200projectADJgetProjectItemsRec) In projectItems
                    If lp > 0 Then
                        DataErrorText = DataErrorText + ", " + valuesPair.Key
                    Else
                        DataErrorText = DataErrorText + valuesPair.Key
                    End If
                    lp += 1
                Next
            End If
            Return isOK

        End Function

        ''' <summary>
        ''' Overload that requires the phase and the item to appear together on one cached entry,
        ''' the same pair that forms that entry's key.
        ''' </summary>
        Public Function validateProject_Phase(ptProjectCode As String, Phase As String, ProjectItem As String, ByRef DataErrorText As String) As Boolean

            Dim isOK As Boolean
            If Not loadProject(ptProjectCode, DataErrorText) Then
                isOK = False
            Else
                For Each valuesPair As KeyValuePair(Of String, SageLine200projectADJgetProjectItemsRec) In projectItems
                    ' Both sides of And are evaluated; the result is True only for an entry whose
                    ' phase and item code both match exactly.
                    If valuesPair.Value.parentPhase = Phase And valuesPair.Value.ProjectItem = ProjectItem Then
                        Return True
                    End If
                Next

                DataErrorText = "Phase/Project Item combination is invalid.  Valid codes are:"
                Dim lp As Long = 0
                For Each valuesPair As KeyValuePair(Of String, SageLine200projectADJgetProjectItemsRec) In projectItems
                    If lp > 0 Then
                        DataErrorText = DataErrorText + ", " + valuesPair.Key
                    Else
                        DataErrorText = DataErrorText + valuesPair.Key
                    End If
                    lp += 1
                Next
            End If
            Return isOK

        End Function

        ''' <summary>
        ''' Project code of the last load that completed; stays empty after a failed or cleared
        ''' load.
        ''' </summary>
        Private lastProjectCode As String = ""
        ''' <summary>
        ''' Returns True once the cache holds ptProjectCode, otherwise False with ErrorText set from
        ''' a validation message or from a caught exception's message.
        ''' </summary>
        Public Function loadProject(ptProjectCode As String, ByRef ErrorText As String) As Boolean
            Dim isOK As Boolean = False

            ' The cache holds one project at a time. A call with the code of the last successful load returns True with
            ' no reload, and a different code clears both dictionaries before the fetch.
            If lastProjectCode = ptProjectCode Then
                Return True
            End If
            ' Cleared before the fetch so that if anything below fails, the half-filled cache is
            ' not taken as a good load on the next call.
            lastProjectCode = ""
            projectItems.Clear()
            projectPhaseItems.Clear()
            Try
                ' Checked first, so when time sheet entry is off no project is fetched and the
                ' cache stays empty.
                If Not acc.curDB.jobCosting.timesheet.defaults.AllowTimeSheetEntry Then
                    ErrorText = "Time sheet entry not enabled in Sage 200"
                    isOK = False
                    Return isOK
                End If

                ' A project code Sage does not recognise gives Nothing here and takes the Else
                ' branch with an "Invalid Project code" message.
                Dim prj As Sage.Accounting.ProjectCosting.PCProject = Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(ptProjectCode)

                If prj IsNot Nothing Then
                    Dim projItems As Sage.Accounting.ProjectCosting.Views.PCProjectCostItemViews
                    projItems = New Sage.Accounting.ProjectCosting.Views.PCProjectCostItemViews(prj, CType(0, Sage.Accounting.ProjectCosting.CostRevenueTypeEnum))
                    Dim dataReadOK As Boolean = False
                    Dim ParentPObject As String = ""
                    Dim ParentPhaseDesc As String = ""
                    For Each ProjectItemRec As Sage.Accounting.ProjectCosting.Views.PCProjectCostItemView In projItems
                        ParentPObject = ""
                        ' Each item's parent is resolved by a separate status-view query on its
                        ' parent ID, so loading costs one query per cost item.
                        Dim parentID As Int64 = ProjectItemRec.PCProjectItemParentID
                        Dim status As Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews = New Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews()
                        ' Only the first matching status record is used; when none matches, the
                        ' item is stored with an empty phase and a key such as "/LAB01".
                        status.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemID", Sage.Common.Data.FilterOperator.Equal, New Sage.Common.Data.DbKey(parentID)))
                        Dim statusrec As Sage.Accounting.ProjectCosting.Views.PCProjectStatusView = status.First
                        If Not IsNothing(statusrec) Then
                            ParentPObject = statusrec.Code
                            ParentPhaseDesc = statusrec.Title
                        End If
                        Dim SageLine200projectADJgetProjectItemsRec As New SageLine200projectADJgetProjectItemsRec
                        With SageLine200projectADJgetProjectItemsRec
                            .ProjectItem = ProjectItemRec.Code
                            .Name = ProjectItemRec.Description
                            .parentPhase = ParentPObject
                        End With
                        ' When two items give the same phase/code key, the first one read is kept
                        ' and later ones are skipped, so Add cannot throw on a duplicate.
                        If Not projectItems.ContainsKey(ParentPObject & "/" & ProjectItemRec.Code) Then
                            projectItems.Add(ParentPObject & "/" & ProjectItemRec.Code, SageLine200projectADJgetProjectItemsRec)
                        End If
                        ' A parent is listed as a phase only when its item type ID is non-zero;
                        ' items under other parents still go into projectItems.
                        If Not IsNothing(statusrec) AndAlso statusrec.PCProjectItemTypeID <> 0 Then
                            If Not projectPhaseItems.ContainsKey(ParentPObject) Then
                                projectPhaseItems.Add(ParentPObject, ParentPhaseDesc)
                            End If
                        End If
                    Next
                    projItems = Nothing
                Else
                    ErrorText = "Invalid Project code '" & ptProjectCode & "'"
                    isOK = False
                    Return isOK
                End If
                ' Reached only after every item was read without an exception, and only then is
                ' the project code recorded for the cache hit above.
                isOK = True
                lastProjectCode = ptProjectCode
            Catch x1 As Sage.Accounting.Exceptions.Ex70128Exception
                Debug.WriteLine(x1.Message)
                ErrorText = x1.Message
            Catch x2 As Sage.Accounting.Exceptions.Ex70105Exception
                Debug.WriteLine(x2.Message)
                ErrorText = x2.Message
            Catch x3 As Sage.Accounting.Exceptions.Ex70130Exception
                Debug.WriteLine(x3.Message)
                ErrorText = x3.Message
            Catch x4 As Sage.Accounting.Exceptions.Ex70148Exception
                Debug.WriteLine(x4.Message)
                ErrorText = x4.Message
            Catch x5 As Exception
                Debug.WriteLine(x5.Message)
                ErrorText = x5.Message
            End Try
            Return isOK
        End Function
        ''' <summary>
        ''' Returns "" when nothing is typed and no full list is wanted, when the load fails or when
        ''' nothing matches; returns the single match without showing a dialog; otherwise returns
        ''' what the user picks.
        ''' </summary>
        Public Function SearchForTypedSoFarProjectItem(TyedSoFar As String, WindowTitle As String, ptProjectCode As String, PtPhaseFilter As String) As String
            SearchForTypedSoFarProjectItem = ""

            WindowTitle = WindowTitle & " " & ptProjectCode


            ' if the user has not typed in anything then give the the user the option of listing everything
            Dim FullListRequired As Boolean = False
            Dim BrowseSelected As Boolean = False

            ' address Full Name search options
            settings.ShouldDoAFullNameSearch(TyedSoFar, FullListRequired, BrowseSelected)

            ' Whether an empty entry exits here depends on FullListRequired as it stands after the
            ' settings call above.
            If TyedSoFar = "" And Not FullListRequired Then
                Exit Function
            End If

            ' Display Matching Records

            Dim dwin As frmDisplayList2Col
            ' Each pass reloads the project, so after a refresh the cleared cache is fetched again
            ' from Sage before the list is rebuilt.
            While True
                Dim errmsg As String = ""
                If Not loadProject(ptProjectCode, errmsg) Then
                    Return ""
                End If


                dwin = New frmDisplayList2Col
                dwin.ListViewBox.Items.Clear()
                Dim lvwitem As ListViewItem
                Dim Aname As String = ""
                Dim currCode As String = ""
                Dim Count As Long = 0
                Dim first As String = ""
                Dim SearchString As Integer = Len(TyedSoFar)
                Dim Ucase_TyedSoFar As String = UCase(TyedSoFar)
                ' Rows are built from projectItems, and PtPhaseFilter can narrow them to a single
                ' phase.
                For Each AccRec As KeyValuePair(Of String, SageLine200projectADJgetProjectItemsRec) In projectItems
                    Dim Ucase_Acc As String
                    Dim col1Required, SearchColsMatch As Boolean
                    Ucase_Acc = ""
                    col1Required = False
                    SearchColsMatch = False
                    currCode = AccRec.Value.ProjectItem
                    If FullListRequired Then
                        col1Required = True
                    Else
                        Ucase_Acc = AccRec.Key
                        ' A row matches when its key starts with the typed text, when the key
                        ' equals "T" followed by the typed text, or when the item code contains it
                        ' in any case; typing "lab" matches "PH1/LAB01" through the third test
                        ' because "LAB01" contains "LAB".
                        If Left(Ucase_Acc, SearchString) = Ucase_TyedSoFar Or
                            Ucase_Acc = "T" & Ucase_TyedSoFar Or
                            InStr(UCase(currCode), Ucase_TyedSoFar, CompareMethod.Text) > 0 Then
                            col1Required = True
                        End If
                    End If

                    If col1Required Then
                        ' The phase filter is compared without case and only removes rows; an
                        ' empty filter keeps every match.
                        If PtPhaseFilter <> "" Then
                            If UCase(AccRec.Value.parentPhase) <> UCase(PtPhaseFilter) Then
                                col1Required = False
                            End If
                        End If
                    End If


                    If col1Required Then
                        If Count = 0 Then
                            first = currCode
                        End If

                        ' An item code shared by several phases gets one row, and Count grows only
                        ' for new rows, so such a code alone still counts as one match and is
                        ' returned directly.
                        If Not dwin.ListViewBox.Items.ContainsKey(currCode) Then
                            lvwitem = New System.Windows.Forms.ListViewItem()
                            lvwitem.Text = currCode
                            lvwitem.Name = currCode
                            lvwitem.SubItems.Add(currCode)
                            If Count = 0 Then
                                lvwitem.Selected = True
                            End If
                            dwin.ListViewBox.Items.Add(lvwitem)
                            Count = Count + 1
                        End If

                    End If

                Next
                ' With exactly one distinct code the list is skipped and that code is returned.
                If Count = 1 Then
                    Return first
                End If
                If Count <= 0 Then
                    Exit Function
                End If

                dwin.Text = WindowTitle
                dwin.SetColWidth(0, "Code", 150)
                dwin.enableRefresh()
                Dim retval As DialogResult = dwin.ShowDialog
                ' When the dialog reports a refresh the loop goes round again; any other close
                ' leaves the loop with dwin still open for reading its result.
                If Not dwin.retRefresh Then
                    Exit While
                End If
                dwin.Dispose()
                ' Clearing the cache here makes the loadProject call at the top of the loop
                ' refetch the same project.
                ResetAllCache()
            End While

            Dim chosen As String = ""
            ' The code is taken only when the dialog reports OK; a cancel returns "".
            If dwin.retOk Then
                chosen = dwin.ret_Code
            End If
            dwin.Dispose()
            Return chosen

        End Function

        ''' <summary>
        ''' Works like the project-item search but over projectPhaseItems, showing each phase's
        ''' title in the second column.
        ''' </summary>
        Public Function SearchForTypedSoFarPhaseItem(TyedSoFar As String, WindowTitle As String, ptProjectCode As String) As String
            SearchForTypedSoFarPhaseItem = ""

            WindowTitle = WindowTitle & " " & ptProjectCode


            ' if the user has not typed in anything then give the the user the option of listing everything
            Dim FullListRequired As Boolean = False
            Dim BrowseSelected As Boolean = False

            ' address Full Name search options
            settings.ShouldDoAFullNameSearch(TyedSoFar, FullListRequired, BrowseSelected)

            If TyedSoFar = "" And Not FullListRequired Then
                Exit Function
            End If

            ' Display Matching Records

            Dim dwin As frmDisplayList2Col
            While True
                Dim errmsg As String = ""
                If Not loadProject(ptProjectCode, errmsg) Then
                    Return ""
                End If


                dwin = New frmDisplayList2Col
                dwin.ListViewBox.Items.Clear()
                Dim lvwitem As ListViewItem
                Dim currCode As String = ""
                Dim currName As String = ""
                Dim Count As Long = 0
                Dim first As String = ""
                Dim SearchString As Integer = Len(TyedSoFar)
                Dim Ucase_TyedSoFar As String = UCase(TyedSoFar)
                For Each AccRec As KeyValuePair(Of String, String) In projectPhaseItems
                    Dim Ucase_Acc As String
                    Dim col1Required, SearchColsMatch As Boolean
                    Ucase_Acc = ""
                    col1Required = False
                    SearchColsMatch = False
                    currCode = AccRec.Key
                    currName = AccRec.Value
                    If FullListRequired Then
                        col1Required = True
                    Else
                        ' Matches when the phase code starts with or contains the typed text, or
                        ' when the title contains it; the contains test covers the starts-with
                        ' case.
                        Ucase_Acc = UCase(AccRec.Key)
                        If Left(Ucase_Acc, SearchString) = Ucase_TyedSoFar Or
                            InStr(UCase(currName), Ucase_TyedSoFar, CompareMethod.Text) > 0 Then
                            col1Required = True
                        End If

                        If InStr(Ucase_Acc, Ucase_TyedSoFar, CompareMethod.Text) > 0 Then
                            col1Required = True
                        End If
                    End If

                    If col1Required Then
                        ' A phase whose code equals the project code is never offered, whatever
                        ' the typed text.
                        If UCase(ptProjectCode) = UCase(AccRec.Key) Then
                            col1Required = False
                        End If
                    End If


                    If col1Required Then
                        If Count = 0 Then
                            first = currCode
                        End If

                        If Not dwin.ListViewBox.Items.ContainsKey(currCode) Then
                            lvwitem = New System.Windows.Forms.ListViewItem()
                            lvwitem.Text = currCode
                            lvwitem.SubItems.Add(currName)
                            If Count = 0 Then
                                lvwitem.Selected = True
                            End If
                            dwin.ListViewBox.Items.Add(lvwitem)
                        End If
                        Count = Count + 1
                    End If

                Next
                ' One matching phase is returned at once without opening the dialog.
                If Count = 1 Then
                    Return first
                End If
                If Count <= 0 Then
                    Exit Function
                End If

                dwin.Text = WindowTitle
                dwin.enableRefresh()
                Dim retval As DialogResult = dwin.ShowDialog
                If Not dwin.retRefresh Then
                    Exit While
                End If
                dwin.Dispose()
                ' Same refresh path as the project-item search: the cache is cleared and the next
                ' pass reloads it.
                ResetAllCache()
            End While

            Dim chosen As String = ""
            If dwin.retOk Then
                chosen = dwin.ret_Code
            End If
            dwin.Dispose()
            Return chosen

        End Function

    End Class
    ''' <summary>
    ''' Forwards to the nested cache so callers holding the outer object can force a reload.
    ''' </summary>
    Public Sub ResetAllCache()
        ProjectADJItemsAndPhases.ResetAllCache()
    End Sub
End Class
