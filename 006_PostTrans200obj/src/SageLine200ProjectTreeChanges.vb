' Supports project hierarchy work against the Sage project costing API.
' SageLine200ProjectTreeChanges collects pending delete, update and insert changes, one per unique
' identity, each tied to a sheet row. Process first fills in write-back IDs for inserts from the
' coordinator's project tree, then appends a text report. SageLine200ProjectTreeDepth stores a
' node per item ID as items are visited, so parents must be stored before their children; it then
' answers depth and budget-override questions by walking parent links.
' SageLine200ProjectExtractFilter gathers extract criteria from the sheet or a dialog, then turns
' them into query filters, a join and a sort on a PCProjects collection.
Imports Sage.Accounting.Common
Imports Sage.Accounting.ProjectCosting

Public Class SageLine200ProjectTreeChanges

    ''' <summary>
    ''' Keyed by UniqueIdentity, so each identity holds at most one pending change and a later call
    ''' for it overwrites the earlier one.
    ''' </summary>
    Public changesList As New Generic.Dictionary(Of String, lineChanges)
    Private sundryFuncs As New SageLine200ProjectTreeSundry
    ''' <summary>
    ''' Becomes True once any change arrives with non-empty error text, and only Clear sets it back
    ''' to False.
    ''' </summary>
    Public hasError As Boolean = False

#Region "Sub Objects..."
    Public Enum changeType
        delete
        update
        insert
    End Enum

    Public Class lineChanges
        Public excelRow As Long = 0
        Public UniqueIdentity As String = ""
        Public changeType As changeType
        Public PCProjectItemID As Long = 0
        Public LineInstanceID As Long = 0
        Public IDtoWriteBackToSheet As String = "" 'used during an insert...
        Public DataErrorText As String = ""
    End Class
#End Region

    ''' <summary>
    ''' Reuses the existing record for the same identity, so the last call wins for type, row, IDs
    ''' and error text, while an IDtoWriteBackToSheet set earlier is kept. DataErrorText is passed
    ''' ByRef but is only read here.
    ''' </summary>
    Public Sub addChnage(ct As changeType, LineInstanceID As Long, PCProjectItemID As Long, UniqueIdentity As String, row As Long, ByRef DataErrorText As String)
        'add a change...
        Dim rec As lineChanges
        If Me.changesList.ContainsKey(UniqueIdentity) = True Then
            rec = changesList(UniqueIdentity)
        Else
            rec = New lineChanges
        End If
        With rec
            .PCProjectItemID = PCProjectItemID
            .excelRow = row
            .changeType = ct
            .LineInstanceID = LineInstanceID

            .DataErrorText = DataErrorText
            .UniqueIdentity = UniqueIdentity
        End With
        ' Assigning through the indexer adds or replaces, so a repeated identity never raises a
        ' duplicate-key error.
        changesList(UniqueIdentity) = rec
        ' The flag is sticky: a later clean call for the same identity replaces its error text but
        ' leaves hasError True.
        If DataErrorText <> "" Then Me.hasError = True
    End Sub


    Public Function projectHasError() As Boolean
        Return Me.hasError
    End Function

    Public Sub Clear()
        changesList.Clear()
        Me.hasError = False
    End Sub

    ''' <summary>
    ''' Appends to the caller's text rather than replacing it, one line per change in dictionary
    ''' order. The row is padded to two digits, so row 7 gives "07 Insert ... WriteBack:..." and row
    ''' 123 stays "123".
    ''' </summary>
    Public Sub Process(coordinator As ProjectHierarchyTreeCoordinator, ByRef changes As String)
        Dim change As KeyValuePair(Of String, lineChanges)


        ' Must run before the loop so insert lines can report their write-back IDs.
        processAddParentIDs(coordinator)

        For Each change In Me.changesList
            With change.Value

                Select Case .changeType
                    Case changeType.delete
                        changes = changes & Format(.excelRow, "00") & " Delete " & .DataErrorText & vbCrLf
                    Case changeType.insert
                        changes = changes & Format(.excelRow, "00") & " Insert " & .DataErrorText & " WriteBack:" & .IDtoWriteBackToSheet & vbCrLf
                    Case changeType.update
                        changes = changes & Format(.excelRow, "00") & " Update " & .DataErrorText & vbCrLf
                End Select

            End With

        Next
    End Sub

    ''' <summary>
    ''' Only insert changes are touched. If the tree has no root item, nothing is resolved and every
    ''' write-back ID stays as it was.
    ''' </summary>
    Public Sub processAddParentIDs(coordinator As ProjectHierarchyTreeCoordinator)
        Dim change As KeyValuePair(Of String, lineChanges)
        Dim rec As PCProjectItemInfoView

        If IsNothing(coordinator.PCProjectTree.RootProjectItem) = False Then
            rec = coordinator.PCProjectTree.RootProjectItem
            Dim RootUniqueIdentity As String = rec.UniqueIdentity

            For Each change In Me.changesList
                With change.Value

                    If .changeType = changeType.insert Then
                        ' A match on the root sets both the item ID and the write-back ID.
                        ' Children below only get the write-back ID.
                        If RootUniqueIdentity = change.Value.UniqueIdentity Then

                            'for project level records, this works for ALL cases...
                            .PCProjectItemID = rec.PCProjectItemID
                            .IDtoWriteBackToSheet = sundryFuncs.getProjectID(rec.PCProjectItemType, rec.PCProjectItemParentID, rec.PCProjectItemID)

                        Else
                            'for child level, locate it...
                            For Each child In coordinator.PCProjectTree.GetAllChildren(coordinator.PCProjectTree.RootProjectItemUniqueIdentity)
                                ' Every child of the root is scanned for each insert, so if
                                ' several share the identity the last one wins. With no match the
                                ' write-back ID is left unchanged.
                                If child.UniqueIdentity = change.Value.UniqueIdentity Then
                                    .IDtoWriteBackToSheet = sundryFuncs.getProjectID(child.PCProjectItemType, child.PCProjectItemParentID, child.PCProjectItemID)
                                End If
                            Next

                        End If
                    End If

                End With

            Next

        End If

    End Sub

End Class


Public Class SageLine200ProjectTreeDepth

    ''' <summary>
    ''' Keyed by PCProjectItemID, so a child can look up its parent's depth and override flags.
    ''' </summary>
    Public recList As New Generic.Dictionary(Of Long, node)

#Region "sub Objects"
    Public Class node
        Public depth As Long = 0
        Public parentID As Long = 0
        Public costOveridden As Boolean = False
        Public revOveridden As Boolean = False
    End Class

#End Region

    Public Sub Clear()
        With recList
            .Clear()
        End With
    End Sub

    ''' <summary>
    ''' NOT folder aware
    ''' </summary>
    Public Function GetDepthAndStoreNodes(rec As PCProjectItemInfoView) As Long
        'get the depth of the current item and store in order to work out deeper levels...

        Dim newdepth As Long


        ' With the parent already stored, depth is the parent's depth plus one, e.g. a parent at
        ' depth 2 gives 3. A parent not yet stored is treated as root with depth 0. Dictionary.Add
        ' throws if the same item ID is stored twice.
        If recList.ContainsKey(rec.PCProjectItemParentID) Then
            'Not root, get depth based on parent...
            newdepth = recList(rec.PCProjectItemParentID).depth + 1
            Dim newNode As New node
            With newNode
                If rec.PCProjectItem.OverrideSubItemCostBudgets = True Then .costOveridden = True
                If rec.PCProjectItem.OverrideSubItemRevenueBudgets = True Then .revOveridden = True
                .parentID = rec.PCProjectItemParentID
                .depth = newdepth
            End With
            recList.Add(rec.PCProjectItemID, newNode)

            Return newdepth
        Else
            'is root item, set depth to zero
            Dim newNode As New node
            ' The root node keeps parentID 0, which getIsOveridden treats as the top and stops at.
            With newNode
                If rec.PCProjectItem.OverrideSubItemCostBudgets = True Then .costOveridden = True
                If rec.PCProjectItem.OverrideSubItemRevenueBudgets = True Then .revOveridden = True
                .depth = 0
            End With
            recList.Add(rec.PCProjectItemID, newNode)
            Return 0
        End If

    End Function


    ''' <summary>
    ''' Gives the depth a child of this parent would have, e.g. a parent at depth 1 gives 2. An
    ''' unknown parent gives 0, the same as a root.
    ''' </summary>
    Public Function GetDepthOfParent(PCProjectItemParentID As Long) As Long
        Dim depth As Long = 0
        If recList.ContainsKey(PCProjectItemParentID) Then
            depth = recList(PCProjectItemParentID).depth + 1
        End If
        Return depth
    End Function

    Public Function getIsCostOveridden(rec As PCProjectItemInfoView) As Boolean
        Return getIsOveridden(rec.PCProjectItemParentID, True)
    End Function

    Public Function getIsRevOveridden(rec As PCProjectItemInfoView) As Boolean
        Return getIsOveridden(rec.PCProjectItemParentID, False)
    End Function

    ''' <summary>
    ''' Checks the parent's flag first. If it is not set, it recurses through that node's parentID
    ''' until a flag is set, ID 0 is reached, or an ID is missing from recList. For example, a
    ''' parent without the flag under a grandparent with costOveridden gives True. The item's own
    ''' flags are never consulted.
    ''' </summary>
    Private Function getIsOveridden(ParentID As Long, GetCost As Boolean) As Boolean
        Dim ret As Boolean = False

        If ParentID = 0 Then Return False 'At Root...

        If recList.ContainsKey(ParentID) Then
            With recList(ParentID)

                If GetCost = True Then
                    If .costOveridden = True Then Return True
                Else
                    If .revOveridden = True Then Return True
                End If

                'need to find out... ie. is a folder...
                ret = getIsOveridden(.parentID, GetCost)

            End With
        End If
        Return ret
    End Function

End Class

Public Class SageLine200ProjectExtractFilter

    Public Criteria_Project As String = ""
    Public Criteria_Template As String = ""
    Public Criteria_InpCustomer As String = ""
    Public Criteria_InpStatus As String = ""
    Public Criteria_CreatedSinceDays As Long = 0
    Public Criteria_ProjectsRecordsOnly As Boolean = False
    Public PjProjItemNOTmapped As Boolean = False
    Public boldGroups As Boolean = True

    ''' <summary>
    ''' Returns True unless the dialog is cancelled. In that case Exit Function leaves the implicit
    ''' return value at False, and the Criteria fields keep their previous values. The ByRef flags
    ''' pass the user's choices back to the caller.
    ''' </summary>
    Public Function GetCrtieria(ByRef GetDataFromListFlg As Boolean, ByRef addToExistingData As Boolean, ByRef CheckResizeCols As Boolean, ByRef getSpecifcTemplate As Boolean) As Boolean
        Dim ret As Boolean = False

        '---------------------------------------------------------------------------------------------
        'Check if using a list of codes...

        Dim TagCol As Long
        ' When the template defines this tag column and its first data row holds text, the user
        ' can choose to extract by the listed codes. This also stops data being added to existing
        ' rows.
        TagCol = templateStructure.tagDefinitions.GetTagColumnByID(6)
        If TagCol > 0 Then
            Dim Tagvalue As String
            Tagvalue = excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_DataStartRow, TagCol)
            If Tagvalue <> "" Then
                If MsgBox("Get records according to the codes listed in column " & excelHelper.FuncGetColumnLetterFromNumber(TagCol) & "?" & vbCrLf & vbCrLf & "This allows you to list the codes and have PostTrans fill in associated data in other columns...", vbYesNo + vbQuestion, ApplicationName) = MsgBoxResult.Yes Then
                    GetDataFromListFlg = True
                    addToExistingData = False
                End If
            End If
        End If


        'get base filtering criteria.... If not based on a list of codes... 
        'we don't know that we want to filter records when based on a list of codes...
        If GetDataFromListFlg = False Then

            ' No-filter templates skip the dialog entirely and always resize columns.
            If templateStructure.TemplateType_NoFilter = False Then

                Dim EOF As String
                EOF = templateStructure.RowGetEOFText()

                Using GetCriteria As New frmExtractJobs
                With GetCriteria
                    .Label1.Text = templateStructure.filterDefinitions.GetWhereText()
                    .Text = "Extract Jobs " & acc.curDB.getFormCaption
                    GetCriteria.Button2.Enabled = True 'If using a list...
                    .ShowDialog()


                    CheckResizeCols = .CheckResizeCols.Checked
                    ' "#ADD" keeps existing data and "#CANCEL" exits before any criterion is
                    ' copied.
                    If .retOK = "#ADD" Then addToExistingData = True

                    If .retOK = "#CANCEL" Then Exit Function

                    Criteria_Project = .InpProject.Text
                    Criteria_Template = .InpTemplate.Text
                    Criteria_InpCustomer = .InpCustomer.Text
                    Criteria_InpStatus = .InpStatus.Text
                    ' Val yields 0 for blank or non-numeric text, and applyFilter treats 0 as no
                    ' date limit.
                    Criteria_CreatedSinceDays = Val(.InpCreatedSince.Text)
                    Criteria_ProjectsRecordsOnly = .INpProjectsOnlyChk.Checked

                    Tools.Text.ExtractCodeIfNeedBe(Criteria_InpCustomer, ",")
                    Tools.Text.ExtractCodeIfNeedBe(Criteria_Project, ",")
                    Tools.Text.ExtractCodeIfNeedBe(Criteria_Template, ",")
                    ' Only a template code left non-empty after extraction marks the request as
                    ' template-specific.
                    If Criteria_Template <> "" Then getSpecifcTemplate = True

                End With
                End Using

            Else
                CheckResizeCols = True
            End If

            LastErrorPosition2 = "ButtonExtract stage 3"
            ' Unless adding to existing data, the primary key list is cleared so the new extract
            ' replaces the previous keys.
            If addToExistingData = False Then templateStructure.filterDefinitions.PrimaryKeyListClear()
            templateStructure.filterDefinitions.WriteFilterLine(False, False)

        End If

        Return True
    End Function

    ''' <summary>
    ''' Always adds one item-type filter: sub-project template when a template code is set,
    ''' otherwise project. The other criteria add filters only when non-empty or positive.
    ''' </summary>
    Public Sub applyFilter(projects As PCProjects)

        'JobType ==3 being the template...
        If Criteria_Template <> "" Then
            projects.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemTypeID", Sage.Common.Data.FilterOperator.Equal, Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.pcSubProjectTemplate))
        Else
            projects.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemTypeID", Sage.Common.Data.FilterOperator.Equal, Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.pcProject))
        End If
        ' If both project and template codes are given, two equality filters on Code are added
        ' together.
        If Criteria_Project <> "" Then projects.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", Sage.Common.Data.FilterOperator.Equal, Criteria_Project))
        If Criteria_Template <> "" Then projects.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", Sage.Common.Data.FilterOperator.Equal, Criteria_Template))


        'Why the complexity to filter customer? 
        'May have to join to contract table with customer, however 
        'may have to do >1 query which is easier to do with a type filter in a loop..
        If Criteria_InpCustomer <> "" Then
            ' The customer is resolved from code to ID, and a join from PCProjectItem to
            ' BLContract on PCProjectItemID restricts rows to contracts with that SLCustomerID.
            Dim customerID As Long = acc.curDB.customer.getIDByCode(Criteria_InpCustomer)
            Dim join As New Sage.ObjectStore.Join("PCProjectItem", "BLContract", "PCProjectItemID", "PCProjectItemID")
            join.Filters.Add(New Sage.ObjectStore.Filter("SLCustomerID", customerID))
            projects.Joins.Add(join)
        End If
        If Criteria_InpStatus <> "" Then
            Dim hKey As Long = acc.curDB.jobCosting.projectStatus.GetIDByName(Criteria_InpStatus)
            projects.Query.Filters.Add(New Sage.ObjectStore.Filter("ProjectStatusDbKey", Sage.Common.Data.FilterOperator.Equal, hKey))
        End If
        If Criteria_CreatedSinceDays > 0 Then
            ' For example, 30 gives DateCreated on or after the current moment minus 30 days,
            ' including the time of day.
            projects.Query.Filters.Add(New Sage.ObjectStore.Filter("DateCreated", Sage.Common.Data.FilterOperator.GreaterOrEqual, DateAdd(DateInterval.Day, -CDbl(Criteria_CreatedSinceDays), Now)))
        End If

        ' Results are sorted on Code after all filters are in place.
        projects.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))
    End Sub
End Class
