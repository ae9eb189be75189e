''' <summary>
''' Wraps the accounting library's project-costing records in one object, with one helper instance
''' for each kind of record. Most nested classes share one shape: a getObjBy... lookup, a validate
''' that writes an error text using the company's configured term names, and a SearchFor... routine
''' that filters records by typed text and either returns a lone match or shows a two-column pick
''' list. Several helpers read their term labels and the auto-generate setting through
''' Globals.acc.curDB.jobCosting, so that global must point at a loaded instance before they run.
''' ResetAllCache clears cached state so that later calls read the data again.
''' </summary>
Public Class SageLine200jobCosting
    ''' <summary>
    ''' Each field holds one helper created with this object. The nested classes reach sibling
    ''' helpers, such as terms and defaults, through Globals.acc.curDB.jobCosting rather than
    ''' through these fields.
    ''' </summary>
    Public project As New SageLine200project
    Public projectCostItem As New SageLine200ProjectCostItem
    Public costItem As New SageLine200CostItem
    Public costItemType As New SageLine200costItemType
    Public projectTemplate As New SageLine200projectTemplate
    Public projectGroup As New SageLine200projectGroup
    Public projectGroupLevel As New SageLine200projectGroupLevels
    ''' <summary>
    ''' No class for projectStatus appears here. validateAndGetNominal and the project-item search
    ''' call its isStatusClosed and getStatusFromParents_fromCache to reject items whose status, or
    ''' a parent group's status, is closed.
    ''' </summary>
    Public projectStatus As New SageLine200projectStatus
    Public projectTimeAndMaterialsPricingRule As New SageLine200projectTimeAndMaterialsPricingRules
    Public projectUOM As New SageLine200projectUOM
    Public resource As New SageLine200projectResource
    Public lookup As New SageLine200projectLookup
    Public defaults As New SageLine200ProjDef
    ''' <summary>
    ''' terms supplies the configured labels for project, group and item. Every CodeName and error
    ''' message in the nested classes is built from these labels.
    ''' </summary>
    Public terms As New SageLine200projectTerms
    Public timesheet As New SageLine200projectTimesheet
    Public expense As New SageLine200projectExpense
    Public adj As New SageLine200projectADJ

    ''' <summary>
    ''' Calls ResetAllCache on fifteen of the seventeen helpers; projectTimeAndMaterialsPricingRule
    ''' and lookup are not called. Many of the shown resets have empty bodies. The defaults reset
    ''' drops its cached setting, so the next AutoGenerateProjCodes call fetches the settings record
    ''' again.
    ''' </summary>
    Public Sub ResetAllCache()
        project.ResetAllCache()
        projectCostItem.ResetAllCache()
        costItem.ResetAllCache()
        projectGroup.ResetAllCache()
        projectTemplate.ResetAllCache()
        projectStatus.ResetAllCache()
        resource.ResetAllCache()
        projectUOM.ResetAllCache()
        costItemType.ResetAllCache()
        projectGroupLevel.ResetAllCache()
        terms.ResetAllCache()
        timesheet.ResetAllCache()
        expense.ResetAllCache()
        defaults.ResetAllCache()
        adj.ResetAllCache()
    End Sub

    ''' <summary>
    ''' Caches the configurable terminology table. Keys are the library's default term names in
    ''' upper case, and values are the labels configured for the company. getTermName reads from
    ''' this table and loads it on first use.
    ''' </summary>
    Public Class SageLine200projectTerms
        Inherits SageLine50_CommonSearch2

        ''' <summary>
        ''' Loads once per reset: after a load, listRead makes later calls return at once. Keys are
        ''' upper-cased so that getTermName's mixed-case names, such as 'Project Item' and 'GROUP',
        ''' still match. If two default terms upper-case to the same key, the first one read wins,
        ''' although recCount counts both.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            CodeName = "Project Term"
            If DebugTimings Then LogStart()
            Dim recCount As Long = 0

            Dim terms As Sage.Accounting.ProjectCosting.PCConfigurableTerms = Sage.Accounting.ProjectCosting.PCConfigurableTermsFactory.Factory.CreateNew()
            With terms
                For Each term As Sage.Accounting.ProjectCosting.PCConfigurableTerm In terms

                    Dim key As String = UCase(term.DefaultTerm)
                    Dim val As String = term.ConfiguredTerm
                    If Not recList.ContainsKey(key) Then recList.Add(key, val)
                    recCount += 1
                Next
            End With

            If DebugTimings Then LogEnd(CodeName & ":" & recCount, False)
            ' The flag is set only after the loop completes. If the read throws, the cache stays
            ' marked unread and the next call retries, and the ContainsKey check then skips keys
            ' that were already added.
            listRead = True
        End Sub

        ''' <summary>
        ''' Each member maps to one fixed default-term name inside getTermName. A new member needs a
        ''' matching Case there, or its lookup will not find a configured label.
        ''' </summary>
        Public Enum termType
            Project
            Group 'Job
            ProjectItem 'Cost item
            ProjectLevel
            PhaseLevel
            ProjectItemType
            Customer
            Quantity
        End Enum

        ''' <summary>
        ''' Forces the load, maps the enum to a default term name and returns the configured label
        ''' for it. For example, termType.PhaseLevel maps to 'GROUPING Level', which becomes
        ''' 'GROUPING LEVEL' for the lookup. If the company's table has no such key, the caller gets
        ''' '#INVALID', and that text then appears as is inside error messages.
        ''' </summary>
        Public Function getTermName(ByVal term As termType) As String
            LoadRecsIfNeedBe()

            Dim ret As String = "#INVALID"
            Dim termName As String = ""

            Select Case term
                Case termType.Project
                    termName = "Project"
                Case termType.Group
                    termName = "GROUP"
                Case termType.ProjectItem
                    termName = "Project Item"
                Case termType.ProjectLevel
                    termName = "Project Level"
                Case termType.PhaseLevel
                    termName = "GROUPING Level"
                Case termType.ProjectItemType
                    termName = "Project Item Type"
                Case termType.Customer
                    termName = "Customer"
                Case termType.Quantity
                    termName = "Quantity"
            End Select

            ' Both the stored keys and this probe are upper-cased, so the casing of the names in
            ' the Select Case has no effect.
            If recList.ContainsKey(UCase(termName)) Then ret = recList(UCase(termName))

            Return ret
        End Function

    End Class

    ''' <summary>
    ''' Caches time-and-materials price rules by RuleName. idIndex maps each rule's PriceModifierID
    ''' back to its name. getObjByCode bypasses the cache and queries the library directly.
    ''' </summary>
    Public Class SageLine200projectTimeAndMaterialsPricingRules
        Inherits SageLine50_CommonSearch1

        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            CodeName = "Time And Materials Pricing Rule"
            If DebugTimings Then LogStart()
            Dim recCount As Long = 0

            Dim rulesList As Sage.Accounting.ProjectCosting.PCTimeMaterialsPriceRules = Sage.Accounting.ProjectCosting.PCTimeMaterialsPriceRulesFactory.Factory.CreateNew()
            With rulesList
                For Each rule As Sage.Accounting.ProjectCosting.PriceModifier In rulesList

                    Dim key As String = rule.RuleName

                    ' Rules with a blank name are skipped entirely: they get neither a name entry
                    ' nor an ID entry, but recCount still counts them. When a name repeats,
                    ' recList keeps the first entry, while every rule's ID is still passed to
                    ' idIndex.add.
                    If key <> "" Then
                        If Not recList.ContainsKey(key) Then recList.Add(key, key)
                        idIndex.add(rule.PriceModifierID, key)
                    End If

                    recCount += 1
                Next
            End With

            If DebugTimings Then LogEnd("Role:" & recCount, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' Builds a fresh filtered collection on each call, matching RuleName exactly, and returns
        ''' its first item. It neither reads nor fills the cached list.
        ''' </summary>
        Public Function getObjByCode(Name As String) As Sage.Accounting.ProjectCosting.PriceModifier
            Dim recList As Sage.Accounting.ProjectCosting.PCTimeMaterialsPriceRules = Sage.Accounting.ProjectCosting.PCTimeMaterialsPriceRulesFactory.Factory.CreateNew()
            recList.Query.Filters.Add(New Sage.ObjectStore.Filter("RuleName", Name))
            Return recList.First
        End Function

    End Class

    ''' <summary>
    ''' Caches grouping levels by Title, with an ID-to-title index. CodeName is the configured Group
    ''' label followed by ' level', so loading this list also loads the terms table.
    ''' </summary>
    Public Class SageLine200projectGroupLevels
        Inherits SageLine50_CommonSearch1

        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            ' The label is read through the global jobCosting instance, so Globals.acc.curDB must
            ' be set before the first load of this list.
            CodeName = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Group) & " level"
            If DebugTimings Then LogStart()
            Dim recCount As Long = 0

            Dim levelsList As Sage.Accounting.ProjectCosting.PCGroupingLevels = Sage.Accounting.ProjectCosting.PCGroupingLevelsFactory.Factory.CreateNew()
            With levelsList
                For Each level As Sage.Accounting.ProjectCosting.PCGroupingLevel In levelsList

                    Dim key As String = level.Title

                    ' Blank titles are left out of both recList and idIndex. For a repeated title,
                    ' recList keeps the first entry.
                    If key <> "" Then
                        If Not recList.ContainsKey(key) Then recList.Add(key, key)
                        idIndex.add(level.PCGroupingLevelID, key)
                    End If

                    recCount += 1
                Next
            End With

            If DebugTimings Then LogEnd(CodeName & ":" & recCount, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' Matches Title exactly with a live query on each call. It does not depend on the cache.
        ''' </summary>
        Public Function getObjByCode(Name As String) As Sage.Accounting.ProjectCosting.PCGroupingLevel
            Dim recList As Sage.Accounting.ProjectCosting.PCGroupingLevels = Sage.Accounting.ProjectCosting.PCGroupingLevelsFactory.Factory.CreateNew()
            recList.Query.Filters.Add(New Sage.ObjectStore.Filter("Title", Name))
            Return recList.First
        End Function

    End Class

    ''' <summary>
    ''' Caches cost item types by Title and answers per-type defaults: nominal codes, unit of
    ''' measure and pricing rule IDs. Every default getter calls getObjByCode, so each one runs a
    ''' separate live query rather than reading the cache.
    ''' </summary>
    Public Class SageLine200costItemType
        Inherits SageLine50_CommonSearch1

        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            ' CodeName uses the ProjectItem label, so the first load of this list also loads the
            ' terms table through the global instance.
            CodeName = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.ProjectItem)
            If DebugTimings Then LogStart()
            Dim recCount As Long = 0

            Dim typeList As Sage.Accounting.ProjectCosting.PCCostItemTypes = Sage.Accounting.ProjectCosting.PCCostItemTypesFactory.Factory.CreateNew()
            With typeList
                For Each rec As Sage.Accounting.ProjectCosting.PCCostItemType In typeList

                    Dim key As String = rec.Title

                    If key <> "" Then
                        If Not recList.ContainsKey(key) Then recList.Add(key, key)
                        idIndex.add(rec.PCCostItemTypeID, key)
                    End If

                    recCount += 1
                Next
            End With

            If DebugTimings Then LogEnd("Role:" & recCount, False)
            listRead = True
        End Sub
        ''' <summary>
        ''' Looks up one type by exact Title. The getters that follow depend on it and treat a
        ''' Nothing result as an unknown type name.
        ''' </summary>
        Public Function getObjByCode(Name As String) As Sage.Accounting.ProjectCosting.PCCostItemType
            Dim recList As Sage.Accounting.ProjectCosting.PCCostItemTypes = Sage.Accounting.ProjectCosting.PCCostItemTypesFactory.Factory.CreateNew()
            recList.Query.Filters.Add(New Sage.ObjectStore.Filter("Title", Name))
            Return recList.First
        End Function
        ''' <summary>
        ''' Chooses which of the type's three default nominal codes getDefaultNominal copies into
        ''' its outputs.
        ''' </summary>
        Public Enum getGlType
            Expense
            Revenue
            WIP
        End Enum
        ''' <summary>
        ''' Clears the three outputs first, so that on a False return for an unknown type the caller
        ''' sees empty strings, not old values. On success it copies Reference, CostCentre and
        ''' Department from the nominal code chosen by glType; for example, WIP reads
        ''' DefaultWIPNominalCode. The return value only tells whether the type was found, not
        ''' whether those fields contain anything.
        ''' </summary>
        Public Function getDefaultNominal(ByVal TypeName As String, ByRef Nom As String, ByRef CC As String, ByRef Dep As String, ByVal glType As getGlType) As Boolean
            Dim rec As Sage.Accounting.ProjectCosting.PCCostItemType = getObjByCode(TypeName)
            Nom = ""
            CC = ""
            Dep = ""
            If IsNothing(rec) Then
                Return False
            Else
                Select Case glType
                    Case getGlType.Expense
                        Nom = rec.DefaultExpenseNominalCode.Reference
                        CC = rec.DefaultExpenseNominalCode.CostCentre
                        Dep = rec.DefaultExpenseNominalCode.Department
                    Case getGlType.Revenue
                        Nom = rec.DefaultRevenueNominalCode.Reference
                        CC = rec.DefaultRevenueNominalCode.CostCentre
                        Dep = rec.DefaultRevenueNominalCode.Department
                    Case getGlType.WIP
                        Nom = rec.DefaultWIPNominalCode.Reference
                        CC = rec.DefaultWIPNominalCode.CostCentre
                        Dep = rec.DefaultWIPNominalCode.Department
                End Select
                Return True
            End If
        End Function
        ''' <summary>
        ''' Returns the type's default cost unit of measure, or Nothing when the type name is
        ''' unknown.
        ''' </summary>
        Public Function getDefaultUOM(ByVal TypeName As String) As Sage.Accounting.ProjectCosting.PCUnitOfMeasure
            Dim rec As Sage.Accounting.ProjectCosting.PCCostItemType = getObjByCode(TypeName)
            If IsNothing(rec) Then
                Return Nothing
            Else
                Return rec.DefaultCostPCUnitOfMeasureBO
            End If
        End Function
        ''' <summary>
        ''' For an unknown type, Return Nothing in a Long function gives 0, so a caller cannot tell
        ''' an unknown type from a stored ID of 0. The two getters that follow behave the same way.
        ''' </summary>
        Public Function getDefaultStockIssuesPricingRuleID(ByVal TypeName As String) As Long
            Dim rec As Sage.Accounting.ProjectCosting.PCCostItemType = getObjByCode(TypeName)
            If IsNothing(rec) Then
                Return Nothing
            Else
                Return rec.StockIssuesPricingRuleID
            End If
        End Function
        ''' <summary>
        ''' Returns the type's TimesheetPricingRuleID, or 0 when the type is unknown.
        ''' </summary>
        Public Function getDefaultTimeAndMaterialsPricingRuleID(ByVal TypeName As String) As Long
            Dim rec As Sage.Accounting.ProjectCosting.PCCostItemType = getObjByCode(TypeName)
            If IsNothing(rec) Then
                Return Nothing
            Else
                Return rec.TimesheetPricingRuleID
            End If
        End Function
        ''' <summary>
        ''' Returns the type's OtherCostsPricingRuleID, or 0 when the type is unknown.
        ''' </summary>
        Public Function getDefaultOtherCostsPricingRuleID(ByVal TypeName As String) As Long
            Dim rec As Sage.Accounting.ProjectCosting.PCCostItemType = getObjByCode(TypeName)
            If IsNothing(rec) Then
                Return Nothing
            Else
                Return rec.OtherCostsPricingRuleID
            End If
        End Function

    End Class

    ''' <summary>
    ''' Caches units of measure by Name, with an ID-to-name index. The CodeName is the Project label
    ''' followed by ' UOM'.
    ''' </summary>
    Public Class SageLine200projectUOM
        Inherits SageLine50_CommonSearch1

        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            CodeName = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & " UOM"
            If DebugTimings Then LogStart()
            Dim recCount As Long = 0

            Dim uomList As Sage.Accounting.ProjectCosting.PCUnitOfMeasures = Sage.Accounting.ProjectCosting.PCUnitOfMeasuresFactory.Factory.CreateNew()
            With uomList
                For Each UOM As Sage.Accounting.ProjectCosting.PCUnitOfMeasure In uomList
                    Dim key As String = UOM.Name

                    ' Blank names are skipped. For a repeated name, recList keeps the first entry.
                    If key <> "" Then
                        If Not recList.ContainsKey(key) Then recList.Add(key, key)
                        idIndex.add(UOM.PCUnitOfMeasureID, key)
                    End If

                    recCount += 1
                Next
            End With

            If DebugTimings Then LogEnd(CodeName & ":" & recCount, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' Matches Name exactly with a live query, separate from the cache.
        ''' </summary>
        Public Function getObjByCode(Name As String) As Sage.Accounting.ProjectCosting.PCUnitOfMeasure
            Dim recList As Sage.Accounting.ProjectCosting.PCUnitOfMeasures = Sage.Accounting.ProjectCosting.PCUnitOfMeasuresFactory.Factory.CreateNew()
            recList.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", Name))
            Return recList.First
        End Function
    End Class

    ''' <summary>
    ''' Caches the one project-costing setting used here, AutoGenerateProjCodes. The settings record
    ''' is fetched on the first request and again on the first request after ResetAllCache.
    ''' </summary>
    Public Class SageLine200ProjDef
        Private hasBeenRead As Boolean = False
        Private _JCAutoGenerateProjCodes As Boolean = False


        Public Sub ResetAllCache()
            hasBeenRead = False
        End Sub

        ''' <summary>
        ''' formatProjectCode and the project search call this on every use, so the cache avoids a
        ''' settings fetch each time. The value stays fixed until ResetAllCache is called.
        ''' </summary>
        Public Function AutoGenerateProjCodes() As Boolean
            If Not hasBeenRead Then read()
            Return _JCAutoGenerateProjCodes
        End Function

        ''' <summary>
        ''' hasBeenRead is set only after the value is copied. A Fetch that throws therefore leaves
        ''' the flag False, and the next call tries again.
        ''' </summary>
        Private Sub read()
            Dim jcdefaults As Sage.Accounting.ProjectCosting.PCSetting = Sage.Accounting.ProjectCosting.PCSettingFactory.Factory.Fetch
            _JCAutoGenerateProjCodes = jcdefaults.AutoGenerateProjectCodes
            hasBeenRead = True
        End Sub

    End Class

    ''' <summary>
    ''' Looks up cost groups by Code and keeps no cache. Its ResetAllCache is empty, so the parent's
    ''' reset call does nothing here.
    ''' </summary>
    Public Class SageLine200projectGroup
        Public Sub New()
        End Sub

        Public Sub ResetAllCache()
        End Sub

        ''' <summary>
        ''' Uses the pick-list pattern shared by the searches in this file.
        ''' settings.ShouldDoAFullNameSearch sets two flags from the typed text; if neither flag is
        ''' set and the text is empty, the function returns '' at once. Full-name mode adds no
        ''' filter and lists every group; model name mode requires Title to contain the text;
        ''' otherwise Code must start with it. Groups that fail AvailableForSelection are dropped. A
        ''' single survivor is returned without a dialog; several open the list; none returns ''.
        ''' </summary>
        Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String) As String
            SearchForTyedSoFar = ""
            Dim doNameSearch As Boolean = False
            Dim modelFilterisNameSearch As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, doNameSearch, modelFilterisNameSearch)

            If TyedSoFar = "" And Not doNameSearch Then Exit Function
            Dim dispList As New frmDisplayList2Col

            dispList.ListViewBox.Items.Clear()
            Dim lstItem As ListViewItem
            Dim old_key As String = ""
            Dim old_key2 As String = ""
            Dim recCount As Long = 0
            Dim retOnlyRec As String = ""
            Dim tylen As Integer = Len(TyedSoFar)
            Dim Lookfor As String = UCase(TyedSoFar)

            Dim reclist As Sage.Accounting.ProjectCosting.PCCostGroups = Sage.Accounting.ProjectCosting.PCCostGroupsFactory.Factory.CreateNew()


            If doNameSearch Then
            Else
                If modelFilterisNameSearch Then
                    Dim nameFilter As New Sage.ObjectStore.Filter()
                    nameFilter.Name = "Title"
                    nameFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    ' A '%' on both sides matches the text anywhere, so typing 'Van' matches the
                    ' Title 'Site Van Hire'. The prefix form in the Else branch only matches codes
                    ' that begin with the text.
                    nameFilter.Value = "%" & TyedSoFar & "%"
                    reclist.Query.Filters.Add(nameFilter)
                Else

                    Dim codeFilter As New Sage.ObjectStore.Filter()
                    codeFilter.Name = "Code"
                    codeFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    codeFilter.Value = TyedSoFar & "%"
                    reclist.Query.Filters.Add(codeFilter)
                End If
            End If

            reclist.Query.Sorts.Add(New Sage.ObjectStore.Sort("Title", True))
            reclist.Find()
            For Each rec As Sage.Accounting.ProjectCosting.PCCostGroup In reclist

                Dim DoThis As Boolean = True
                If DoThis And Not rec.AvailableForSelection() Then DoThis = False
                If DoThis Then
                    ' retOnlyRec is taken from the first kept row so that the single-match case
                    ' can return without showing the dialog.
                    If recCount = 0 Then retOnlyRec = rec.Code
                    lstItem = New ListViewItem
                    lstItem.Text = rec.Code
                    lstItem.SubItems.Add(rec.Title)
                    If recCount = 0 Then lstItem.Selected = True
                    dispList.ListViewBox.Items.Add(lstItem)

                    recCount = recCount + 1
                End If

            Next

            If recCount = 1 Then
                'return this without the list
                SearchForTyedSoFar = retOnlyRec
            Else
                If recCount > 0 Then
                    'display a list
                    dispList.Text = WindowTitle
                    dispList.SetColWidth(0, "Code", 150)
                    dispList.SetColWidth(1, "Title", -1)
                    ' ShowDialog blocks until the list closes. The result comes from the form's
                    ' retOk and ret_Code, not from the DialogResult, and the first row starts out
                    ' selected.
                    Dim res As DialogResult = dispList.ShowDialog()
                    If dispList.retOk Then
                        SearchForTyedSoFar = dispList.ret_Code
                    End If
                Else
                    'no records found
                End If
            End If

            dispList = Nothing

        End Function

        ''' <summary>
        ''' The value is matched against the group Code by getObjByCode. On failure it returns False
        ''' with a message built from the configured Group label; for example, if groups are
        ''' labelled 'Job', the text reads "Job 'G1' is INVALID".
        ''' </summary>
        Public Function validate(ByRef GroupTitle As String, ByRef DataErrorText As String) As Boolean
            validate = False

            Dim Ref As Sage.Accounting.ProjectCosting.PCCostGroup = Me.getObjByCode(GroupTitle)
            If IsNothing(Ref) Then
                DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Group) & " '" & GroupTitle & "' is INVALID"
                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' Runs an exact Code equality query and returns the first row. validate treats a Nothing
        ''' result as not found.
        ''' </summary>
        Public Function getObjByCode(GroupTitle As String) As Sage.Accounting.ProjectCosting.PCCostGroup

            Dim recList As Sage.Accounting.ProjectCosting.PCCostGroups = Sage.Accounting.ProjectCosting.PCCostGroupsFactory.Factory.CreateNew()

            Dim dbCriteria As New Sage.ObjectStore.Filter()
            dbCriteria.Name = "Code"
            dbCriteria.FilterOperator = Sage.Common.Data.FilterOperator.Equals
            dbCriteria.Value = GroupTitle
            recList.Query.Filters.Add(dbCriteria)

            recList.Find()
            Return recList.First

        End Function

    End Class

    Public Class SageLine200projectLookup
        ''' <summary>
        ''' Maps a project item type ID to a configured label: the project, grouping header and cost
        ''' item types each get their own term, and any other ID returns the literal 'Unkown'. The
        ''' return type is Object, but every branch returns a String.
        ''' </summary>
        Public Function GetProjectRecordTypeDescription(ByVal PCProjectItemTypeID As Long) As Object

            Select Case PCProjectItemTypeID
                Case Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Project
                    Return Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project)
                Case Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.GroupingHeader
                    Return Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Group)
                Case Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.CostItem
                    Return Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.ProjectItem)
                Case Else
                    Return "Unkown"
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Looks up master cost items, which are not tied to any project, by code or by ID through the
    ''' library factory. It keeps no local cache.
    ''' </summary>
    Public Class SageLine200CostItem
        '-------------------------------------------
        Public Sub New()
        End Sub

        Public Sub ResetAllCache()
        End Sub

        ''' <summary>
        ''' The result starts True and becomes False only when FetchWithCode returns Nothing.
        ''' DataErrorText is left untouched on success, so a caller that reuses the variable keeps
        ''' its old text.
        ''' </summary>
        Function validate(ByVal CostCode As String, ByRef DataErrorText As String) As Boolean
            validate = True
            Dim Ref As Sage.Accounting.ProjectCosting.PCCostItem = getObjByCode(CostCode)
            If IsNothing(Ref) Then
                DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.ProjectItem) & " code '" & CostCode & "' is INVALID"
                Return False
            End If
        End Function

        ''' <summary>
        ''' Looks up by code through FetchWithCode, while getObjByCodeByID fetches by database ID.
        ''' Both call the library on every request.
        ''' </summary>
        Public Function getObjByCode(CostCode As String) As Sage.Accounting.ProjectCosting.PCCostItem
            Return Sage.Accounting.ProjectCosting.PCCostItemFactory.Factory.FetchWithCode(CostCode)
        End Function
        Public Function getObjByCodeByID(ID As Long) As Sage.Accounting.ProjectCosting.PCCostItem
            Return Sage.Accounting.ProjectCosting.PCCostItemFactory.Factory.Fetch(ID)
        End Function

        ''' <summary>
        ''' Returns the item's Title, or '#INVALID' when the code is unknown. The search uses it to
        ''' build results in the form 'code, title'.
        ''' </summary>
        Function GetDescription(ByVal CostCode As String) As String
            Dim Ref As Sage.Accounting.ProjectCosting.PCCostItem = getObjByCode(CostCode)
            GetDescription = "#INVALID"
            If Not IsNothing(Ref) Then GetDescription = Ref.Title
        End Function

        ''' <summary>
        ''' Follows the same pick-list pattern over master cost items. Full-name mode adds no filter
        ''' and sorts all items by Code. Model name mode ORs a Code-contains filter with a
        ''' Title-contains filter, and prefix mode requires Code to start with the text. With
        ''' andReturnCommaName, the result becomes 'CODE, Title', for example 'LAB01, Labour', using
        ''' a second lookup through GetDescription.
        ''' </summary>
        Function SearchForTyedSoFar(ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
            SearchForTyedSoFar = ""
            Dim doNameSearch As Boolean = False
            Dim modelFilterisNameSearch As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, doNameSearch, modelFilterisNameSearch)

            If TyedSoFar = "" And Not doNameSearch Then Exit Function
            Dim dispList As New frmDisplayList2Col

            dispList.ListViewBox.Items.Clear()
            Dim lstItem As ListViewItem
            Dim old_key As String = ""
            Dim old_key2 As String = ""
            Dim recCount As Long = 0
            Dim retOnlyRec As String = ""
            Dim tylen As Integer = Len(TyedSoFar)
            Dim Lookfor As String = UCase(TyedSoFar)

            Dim reclist As Sage.Accounting.ProjectCosting.PCCostItems = Sage.Accounting.ProjectCosting.PCCostItemsFactory.Factory.CreateNew()

            If doNameSearch Then
                reclist.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))
            Else
                If modelFilterisNameSearch Then
                    Dim codeFilter As New Sage.ObjectStore.Filter()
                    codeFilter.Name = "Code"
                    codeFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    codeFilter.Value = "%" & TyedSoFar & "%"
                    reclist.Query.Filters.Add(codeFilter)

                    ' The Or operator makes the two Like filters alternatives, so an item matches
                    ' when either its Code or its Title contains the text.
                    reclist.Query.Filters.LogicalOperator = Sage.Common.Data.LogicalOperator.Or

                    Dim nameFilter As New Sage.ObjectStore.Filter()
                    nameFilter.Name = "Title"
                    nameFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    nameFilter.Value = "%" & TyedSoFar & "%"
                    reclist.Query.Filters.Add(nameFilter)

                    reclist.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))

                Else
                    Dim codeFilter As New Sage.ObjectStore.Filter()
                    codeFilter.Name = "Code"
                    codeFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    codeFilter.Value = TyedSoFar & "%"
                    reclist.Query.Filters.Add(codeFilter)

                    reclist.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))
                End If
            End If

            For Each rec As Sage.Accounting.ProjectCosting.PCCostItem In reclist
                ' Starts False, so a row is kept only when one of the branches accepts it.
                ' AvailableForSelection can still drop a row after that.
                Dim DoThis As Boolean = False

                If doNameSearch Then
                    DoThis = True
                Else
                    ' Each row is checked again after the query, ignoring case. Name mode checks
                    ' Title and Code; prefix mode checks the leading characters of Code.
                    If modelFilterisNameSearch Then
                        ' Example: typing 'lab' against the Title 'Labour' gives InStr('LABOUR',
                        ' 'LAB') = 1, which is greater than 0, so the row is kept.
                        If InStr(UCase(rec.Title), UCase(TyedSoFar), CompareMethod.Text) > 0 Or InStr(UCase(rec.Code), UCase(TyedSoFar), CompareMethod.Text) > 0 Then DoThis = True
                    Else
                        ' Left with the typed length compares only the leading characters. For
                        ' example, typing 'L1' against the Code 'l100' compares 'L1' with 'L1', so
                        ' the row is kept.
                        If Left(UCase(rec.Code), Len(TyedSoFar)) = UCase(TyedSoFar) Then DoThis = True
                    End If
                End If
                If DoThis And Not rec.AvailableForSelection() Then DoThis = False
                If DoThis Then
                    If recCount = 0 Then retOnlyRec = rec.Code
                    lstItem = New ListViewItem
                    lstItem.Text = rec.Code
                    lstItem.SubItems.Add(rec.Title)
                    If recCount = 0 Then lstItem.Selected = True
                    dispList.ListViewBox.Items.Add(lstItem)

                    recCount = recCount + 1
                End If
            Next

            If recCount = 1 Then
                'return this without the list
                If andReturnCommaName Then
                    ' GetDescription runs a fresh FetchWithCode for the code it is given.
                    SearchForTyedSoFar = retOnlyRec & ", " & GetDescription(retOnlyRec)
                Else
                    SearchForTyedSoFar = retOnlyRec
                End If
            Else
                If recCount > 0 Then
                    'display a list
                    dispList.Text = WindowTitle
                    dispList.SetColWidth(0, "Code", 150)
                    dispList.SetColWidth(1, "Title", -1)
                    Dim res As DialogResult = dispList.ShowDialog()
                    If dispList.retOk Then
                        SearchForTyedSoFar = dispList.ret_Code

                        If andReturnCommaName Then
                            SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetDescription(SearchForTyedSoFar)
                        End If
                    End If
                Else
                    'no records found
                End If
            End If

            dispList = Nothing
        End Function

    End Class

    ''' <summary>
    ''' Handles cost items as attached to a particular project: validation with budget and status
    ''' checks, nominal lookup, pick lists for project items and phases, and finding a project's
    ''' first cost or revenue line.
    ''' </summary>
    Public Class SageLine200ProjectCostItem
        '-------------------------------------------
        Public Enum costingTypes
            cost
            revenue
            all
        End Enum

        Public Sub New()
        End Sub

        Public Sub ResetAllCache()
        End Sub

        ''' <summary>
        ''' Runs the same checks as validateAndGetNominal and discards the nominal outputs.
        ''' </summary>
        Function validate(costingType As costingTypes, ProjectCode As String, ByVal CostCode As String, ByRef DataErrorText As String, Optional TLPhaseFilter As String = "") As Boolean
            Dim moninal As String = ""
            Dim CC As String = ""
            Dim dep As String = ""
            Return validateAndGetNominal(costingType, ProjectCode, CostCode, DataErrorText, moninal, CC, dep, TLPhaseFilter)
        End Function
        ''' <summary>
        ''' Resolves CostCode within ProjectCode and returns its nominal. It fetches the project and
        ''' the views with that code, then picks a row: the first row when there is no phase filter,
        ''' or the first row whose parent Code matches the phase. It then fetches the full item,
        ''' requires the master item's budget flag for cost or revenue, and rejects the item if it
        ''' or a parent group is closed. The outputs are set only when every check passes. The
        ''' function returns True on success; each failure returns False with a message.
        ''' </summary>
        Function validateAndGetNominal(costingType As costingTypes, ProjectCode As String, ByVal CostCode As String, ByRef DataErrorText As String, ByRef moninal As String, ByRef CC As String, ByRef Dep As String, Optional TLPhaseFilter As String = "") As Boolean
            validateAndGetNominal = True

            ' The project is fetched by its code string. An unknown project fails here with a
            ' message that uses the ProjectItem label.
            Dim TheProject As Sage.Accounting.ProjectCosting.PCProject = Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(ProjectCode)
            If IsNothing(TheProject) Then
                DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.ProjectItem) & " code '" & ProjectCode & "' is INVALID"
                Return False
            End If
            ' CostAndRevenue lists items of both kinds. The cost or revenue restriction is applied
            ' later through the master item, not in this query.
            Dim theCostItemsViews As New Sage.Accounting.ProjectCosting.Views.PCProjectCostItemViews(TheProject, Sage.Accounting.ProjectCosting.CostRevenueTypeEnum.CostAndRevenue)
            theCostItemsViews.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", CostCode))
            theCostItemsViews.Find()

            Dim costItem As Sage.Accounting.ProjectCosting.PCProjectCostItem
            Dim costItemKey As Long = 0
            ' costItemKey stays 0 when nothing matches, and the key > 0 test afterwards treats
            ' that as not found.
            If TLPhaseFilter = "" Then
                If IsNothing(theCostItemsViews.First) Then
                    DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.ProjectItem) & " code '" & CostCode & "' is INVALID for " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & ":" & ProjectCode
                Else
                    costItemKey = theCostItemsViews.First.PrimaryKey.GetDbKey
                End If
            Else
                ' A code can appear under more than one phase, so each matching row is tested. For
                ' each row, the parent's status view is fetched by PCProjectItemID and its Code is
                ' compared with TLPhaseFilter ignoring case; for example, the filter 'ph1' matches
                ' the parent Code 'PH1'. A row whose parent has no status view is skipped. Each
                ' matching row costs one extra query.
                For Each rec As Sage.Accounting.ProjectCosting.Views.PCProjectCostItemView In theCostItemsViews
                    Dim PhaseKey As Long = rec.PCProjectItemParentID
                    Dim thePhases As Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
                    thePhases = New Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
                    thePhases.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemID", Sage.Common.Data.FilterOperator.Equals, New Sage.Common.Data.DbKey(PhaseKey)))
                    Dim thePhase As Sage.Accounting.ProjectCosting.Views.PCProjectStatusView = thePhases.First
                    If Not IsNothing(thePhase) Then
                        If UCase(TLPhaseFilter) = UCase(thePhase.Code) Then
                            costItemKey = rec.PrimaryKey.GetDbKey
                            Exit For
                        End If
                    End If
                Next
            End If

            ' costItem is assigned only inside this block. When the key is 0 it keeps its default
            ' of Nothing, and control falls into the not-found branch.
            If costItemKey > 0 Then

                costItem = Sage.Accounting.ProjectCosting.PCProjectCostItemFactory.Factory.Fetch(costItemKey)
                ' The budget flags are read from the master cost item, fetched by PCCostItemID,
                ' not from the project's copy of the item. A missing master item also clears
                ' costItem, so the code is reported as invalid.
                If Not costingType = costingTypes.all Then
                    Dim vanilaCostItem As Sage.Accounting.ProjectCosting.PCCostItem = Sage.Accounting.ProjectCosting.PCCostItemFactory.Factory.Fetch(costItem.PCCostItemID)
                    If Not IsNothing(vanilaCostItem) Then
                        If costingType = costingTypes.cost Then
                            If Not vanilaCostItem.ShowCostBudgets Then costItem = Nothing
                        Else
                            If Not vanilaCostItem.ShowRevenueBudgets Then costItem = Nothing
                        End If
                    Else
                        costItem = Nothing
                    End If
                End If
            End If

            ' The phase version of the message is used whenever a filter was given, whether the
            ' code was absent or only the budget check failed.
            If IsNothing(costItem) Then
                ' do we only not find it as it has been tied in on a diferent phase?
                If TLPhaseFilter <> "" Then
                    DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.ProjectItem) & " code '" & CostCode & "' is INVALID for " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & ":" & ProjectCode & " under Phase '" & TLPhaseFilter & "'"
                Else
                    DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.ProjectItem) & " code '" & CostCode & "' is INVALID for " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & ":" & ProjectCode
                End If
                Return False
            Else

                'at this point we've got the correct project item
                Dim ClosedStatusName As String = ""
                ' isStatusClosed receives the costing side and the item's own status ID. When it
                ' returns True, the status name it fills in is placed in the message.
                If Globals.acc.curDB.jobCosting.projectStatus.isStatusClosed(costingType, costItem.PCProjectStatusID, ClosedStatusName) Then
                    DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.ProjectItem) & " code '" & CostCode & "' is '" & ClosedStatusName & "' for " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & ":" & ProjectCode
                    Return False
                Else
                    Dim ParentGroupName As String = ""
                    ' Each ancestor group is then checked through projectStatus's cached method.
                    ' On True, it fills in both the status name and the name of the closed parent
                    ' group, and the message includes both.
                    If Globals.acc.curDB.jobCosting.projectStatus.getStatusFromParents_fromCache(costingType, costItem.PCProjectItemParentID, TheProject, ClosedStatusName, ParentGroupName) Then
                        DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.ProjectItem) & " code '" & CostCode & "' is Status='" & ClosedStatusName & "' for " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & ":" & ProjectCode & " in " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Group) & " '" & ParentGroupName & "'"
                        Return False
                    Else
                        'status is fine so return nominal
                        If costingType = costingTypes.revenue Then
                            ' Only revenue takes the revenue nominal; cost and all both fall
                            ' through to the expense nominal.
                            moninal = costItem.DefaultRevenueNominalCode.Reference
                            CC = costItem.DefaultRevenueNominalCode.CostCentre
                            Dep = costItem.DefaultRevenueNominalCode.Department
                        Else
                            moninal = costItem.DefaultExpenseNominalCode.Reference
                            CC = costItem.DefaultExpenseNominalCode.CostCentre
                            Dep = costItem.DefaultExpenseNominalCode.Department
                        End If

                    End If
                End If

            End If

        End Function

        ''' <summary>
        ''' Resolves the code and phase the same way as validateAndGetNominal, but runs no budget or
        ''' status checks and produces no message. It returns the full project cost item, or
        ''' Nothing.
        ''' </summary>
        Function getObj(ProjectCode As String, ByVal CostCode As String, Optional TLPhaseFilter As String = "") As Sage.Accounting.ProjectCosting.PCProjectCostItem

            Dim TheProject As Sage.Accounting.ProjectCosting.PCProject = Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(ProjectCode)
            If IsNothing(TheProject) Then
                Return Nothing
            End If
            Dim theCostItemsViews As New Sage.Accounting.ProjectCosting.Views.PCProjectCostItemViews(TheProject, Sage.Accounting.ProjectCosting.CostRevenueTypeEnum.CostAndRevenue)
            theCostItemsViews.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", CostCode))
            theCostItemsViews.Find()

            Dim costItemKey As Long = 0
            If TLPhaseFilter = "" Then
                If Not IsNothing(theCostItemsViews.First) Then costItemKey = theCostItemsViews.First.PrimaryKey.GetDbKey
            Else
                For Each rec As Sage.Accounting.ProjectCosting.Views.PCProjectCostItemView In theCostItemsViews
                    Dim PhaseKey As Long = rec.PCProjectItemParentID
                    Dim thePhases As Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
                    thePhases = New Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
                    thePhases.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemID", Sage.Common.Data.FilterOperator.Equals, New Sage.Common.Data.DbKey(PhaseKey)))
                    Dim thePhase As Sage.Accounting.ProjectCosting.Views.PCProjectStatusView = thePhases.First
                    If Not IsNothing(thePhase) Then
                        If UCase(TLPhaseFilter) = UCase(thePhase.Code) Then
                            costItemKey = rec.PrimaryKey.GetDbKey
                            Exit For
                        End If
                    End If
                Next
            End If

            If costItemKey > 0 Then
                Return Sage.Accounting.ProjectCosting.PCProjectCostItemFactory.Factory.Fetch(costItemKey)
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Calls getObj without a phase filter, so a code that sits under several phases is
        ''' described by the first row found. The searches use this for results in the form 'code,
        ''' description'.
        ''' </summary>
        Public Function GetDescription(ByVal ProjectCode As String, ByVal CostCode As String) As String
            Dim Ref As Sage.Accounting.ProjectCosting.PCProjectCostItem = Me.getObj(ProjectCode, CostCode)
            If IsNothing(Ref) Then Return "#INVALID"
            Return Ref.Description
        End Function

        ''' <summary>
        ''' Walks up the tree using only the rows already in projectCostItemViewsSales, with no
        ''' extra queries. Each call scans the list for the type-1 row with the current ID. If that
        ''' row's status is closed it returns True; otherwise it recurses on the row's parent. The
        ''' walk ends with False on reaching projectID or on an ID with no type-1 row. Example: for
        ''' an item under group G2, under G1, under project P, G2 and G1 are open, then P equals
        ''' projectID and the result is False.
        ''' </summary>
        Function getStatusFromParents_FromView(ByVal currentProjectItemID As Long, ByVal projectID As Long, costingType As costingTypes, ByVal projectCostItemViewsSales As Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews) As Object
            ' Returns True if the CuurentProjectItemID is closed OR ANY of its parents are closed
            If currentProjectItemID = projectID Then Return False
            Dim ClosedStatusName As String = ""
            ' Each level scans the whole list again, so the work grows with the number of rows
            ' times the depth of the tree.
            For Each Item As Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemView In projectCostItemViewsSales
                If Item.PCProjectItemTypeID = 1 Then
                    If Item.PCProjectItemID = currentProjectItemID Then
                        If Globals.acc.curDB.jobCosting.projectStatus.isStatusClosed(costingType, Item.ProjectItem.PCProjectStatusID, ClosedStatusName) Then
                            Return True
                        End If
                        Return getStatusFromParents_FromView(Item.PCProjectItemParentID, projectID, costingType, projectCostItemViewsSales)
                    Else
                        ' This is some other item, keep looking.
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Builds a pick list of one project's cost items. The project is fetched first; if that
        ''' fails, the user sees a message box and '' is returned before the typed text is checked.
        ''' All cost and group views for the project are read and then filtered in memory. A row is
        ''' listed only if it has type ID 2, matches the text, has the required budget flag, passes
        ''' the phase filter, and neither it nor any parent group is closed.
        ''' </summary>
        Function SearchForTypedSoFarProjectItem(ByVal costingType As costingTypes, ByVal ProjectCode As String, ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal AccFilter As String = "", Optional ByVal TLPhaseFilter As String = "") As String
            SearchForTypedSoFarProjectItem = ""
            Dim optionalProjectCodePrepop As String = ProjectCode
            ' ExtractCodeIfNeedBe works on a copy, with ',' as the separator. That copy is used
            ' for the fetch, the message and GetDescription, and ProjectCode is not read again.
            Globals.Tools.Text.ExtractCodeIfNeedBe(optionalProjectCodePrepop, ",")
            Dim TheProject As Sage.Accounting.ProjectCosting.PCProject = Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(optionalProjectCodePrepop)
            If IsNothing(TheProject) Then
                MsgBox("Valid " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & " code must be selected first. Project='" & optionalProjectCodePrepop & "'")
                Return ""
            End If

            Dim doNameSearch As Boolean = False
            Dim modelFilterisNameSearch As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, doNameSearch, modelFilterisNameSearch)

            If TyedSoFar = "" And Not doNameSearch Then Exit Function
            Dim dispList As New frmDisplayList2Col

            dispList.ListViewBox.Items.Clear()
            Dim lstItem As ListViewItem
            Dim old_key As String = ""
            Dim old_key2 As String = ""
            Dim recCount As Long = 0
            Dim retOnlyRec As String = ""
            Dim tylen As Integer = Len(TyedSoFar)
            Dim Lookfor As String = UCase(TyedSoFar)


            Dim projectCostItemViews As Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews

            If True Then
                ' The view list is built once per search and reused by
                ' getStatusFromParents_FromView, so the parent checks need no extra queries.
                projectCostItemViews = New Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews(TheProject, Sage.Accounting.ProjectCosting.CostRevenueTypeEnum.CostAndRevenue)

                For Each rec As Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemView In projectCostItemViews
                    Dim DoThis As Boolean = False
                    ' Rows of any other type are skipped before the text test. The type-1 rows
                    ' still remain in the list for the parent walk.
                    If rec.PCProjectItemTypeID <> 2 Then
                        Continue For
                    End If

                    If doNameSearch Then
                        DoThis = True
                    Else
                        If modelFilterisNameSearch Then
                            If InStr(UCase(rec.Description), UCase(TyedSoFar), CompareMethod.Text) > 0 Or InStr(UCase(rec.Code), UCase(TyedSoFar), CompareMethod.Text) > 0 Then DoThis = True
                        Else
                            If Left(UCase(rec.Code), Len(TyedSoFar)) = UCase(TyedSoFar) Then DoThis = True
                        End If
                    End If
                    ' The budget flags come from the row's ProjectItem. The all setting skips this
                    ' check.
                    If DoThis And Not costingType = costingTypes.all Then
                        If costingType = costingTypes.cost Then
                            If Not rec.ProjectItem.ShowCostBudgets Then DoThis = False
                        Else
                            If Not rec.ProjectItem.ShowRevenueBudgets Then DoThis = False
                        End If
                    End If
                    If DoThis Then
                        ' DoThis is cleared only when a parent status view exists and its Code
                        ' differs from the filter, ignoring case. A row whose parent has no status
                        ' view therefore stays in the list.
                        If TLPhaseFilter <> "" Then
                            Dim PhaseKey As Long = rec.PCProjectItemParentID
                            Dim thePhases As Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
                            thePhases = New Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
                            thePhases.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemID", Sage.Common.Data.FilterOperator.Equals, New Sage.Common.Data.DbKey(PhaseKey)))
                            Dim thePhase As Sage.Accounting.ProjectCosting.Views.PCProjectStatusView = thePhases.First
                            If Not IsNothing(thePhase) Then
                                If UCase(TLPhaseFilter) <> UCase(thePhase.Code) Then
                                    DoThis = False
                                End If
                            End If
                        End If
                    End If

                    If DoThis Then
                        Dim ClosedStatusName As String = ""
                        ' The empty Then branches drop closed rows: an item is listed only when
                        ' its own status is open and getStatusFromParents_FromView finds no closed
                        ' ancestor. Rejected rows do not count toward the single-match shortcut.
                        If Globals.acc.curDB.jobCosting.projectStatus.isStatusClosed(costingType, rec.ProjectItem.PCProjectStatusID, ClosedStatusName) Then
                        Else
                            If getStatusFromParents_FromView(rec.PCProjectItemParentID, TheProject.PCProjectItemID, costingType, projectCostItemViews) Then
                            Else
                                If recCount = 0 Then retOnlyRec = rec.Code
                                lstItem = New ListViewItem
                                lstItem.Text = rec.Code
                                lstItem.SubItems.Add(rec.Description)
                                If recCount = 0 Then lstItem.Selected = True
                                dispList.ListViewBox.Items.Add(lstItem)

                                recCount = recCount + 1
                            End If
                        End If
                    End If
                Next
            End If



            If recCount = 1 Then
                'return this without the list
                If andReturnCommaName Then
                    SearchForTypedSoFarProjectItem = retOnlyRec & ", " & GetDescription(optionalProjectCodePrepop, retOnlyRec)
                Else
                    SearchForTypedSoFarProjectItem = retOnlyRec
                End If
            Else
                If recCount > 0 Then
                    'display a list
                    dispList.Text = WindowTitle
                    dispList.SetColWidth(0, "Code", 150)
                    dispList.SetColWidth(1, "Description", -1)
                    Dim res As DialogResult = dispList.ShowDialog()
                    If dispList.retOk Then
                        SearchForTypedSoFarProjectItem = dispList.ret_Code

                        If andReturnCommaName Then
                            SearchForTypedSoFarProjectItem = SearchForTypedSoFarProjectItem & ", " & GetDescription(optionalProjectCodePrepop, SearchForTypedSoFarProjectItem)
                        End If
                    End If
                Else
                    'no records found
                End If
            End If

            dispList = Nothing
        End Function

        ''' <summary>
        ''' Builds a pick list of a project's phases. The views are built with
        ''' CostRevenueTypeEnum.None, only type-1 rows are kept, and there is no budget or status
        ''' filtering. Name mode matches on Title or Code, but the list shows Description. With
        ''' andReturnCommaName, the appended text comes from GetDescription, which looks the code up
        ''' as a project cost item.
        ''' </summary>
        Function SearchForTypedSoFarPhaseItem(ByVal IsCostingSide As Boolean, ByVal ProjectCode As String, ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
            SearchForTypedSoFarPhaseItem = ""
            Dim optionalProjectCodePrepop As String = ProjectCode
            Globals.Tools.Text.ExtractCodeIfNeedBe(optionalProjectCodePrepop, ",")
            Dim TheProject As Sage.Accounting.ProjectCosting.PCProject = Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(optionalProjectCodePrepop)
            If IsNothing(TheProject) Then
                MsgBox("Valid " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & " code must be selected first. Project='" & optionalProjectCodePrepop & "'")
                Return ""
            End If

            Dim doNameSearch As Boolean = False
            Dim modelFilterisNameSearch As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, doNameSearch, modelFilterisNameSearch)

            If TyedSoFar = "" And Not doNameSearch Then Exit Function
            Dim dispList As New frmDisplayList2Col

            dispList.ListViewBox.Items.Clear()
            Dim lstItem As ListViewItem
            Dim old_key As String = ""
            Dim old_key2 As String = ""
            Dim recCount As Long = 0
            Dim retOnlyRec As String = ""
            Dim tylen As Integer = Len(TyedSoFar)
            Dim Lookfor As String = UCase(TyedSoFar)


            Dim projectCostItemViews As Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews

            If True Then
                projectCostItemViews = New Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews(TheProject, Sage.Accounting.ProjectCosting.CostRevenueTypeEnum.None)

                For Each rec As Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemView In projectCostItemViews
                    Dim DoThis As Boolean = False
                    If doNameSearch Then
                        DoThis = True
                    Else
                        If modelFilterisNameSearch Then
                            If InStr(UCase(rec.Title), UCase(TyedSoFar), CompareMethod.Text) > 0 Or InStr(UCase(rec.Code), UCase(TyedSoFar), CompareMethod.Text) > 0 Then DoThis = True
                        Else
                            If Left(UCase(rec.Code), Len(TyedSoFar)) = UCase(TyedSoFar) Then DoThis = True
                        End If
                    End If
                    ' The type test runs after the text test and overrides it, so only type-1 rows
                    ' are listed whatever the text matched.
                    If rec.PCProjectItemTypeID <> 1 Then DoThis = False
                    If DoThis Then
                        If recCount = 0 Then retOnlyRec = rec.Code
                        lstItem = New ListViewItem
                        lstItem.Text = rec.Code
                        lstItem.SubItems.Add(rec.Description)
                        If recCount = 0 Then lstItem.Selected = True
                        dispList.ListViewBox.Items.Add(lstItem)

                        recCount = recCount + 1
                    End If
                Next
            End If

            If recCount = 1 Then
                'return this without the list
                If andReturnCommaName Then
                    SearchForTypedSoFarPhaseItem = retOnlyRec & ", " & GetDescription(optionalProjectCodePrepop, retOnlyRec)
                Else
                    SearchForTypedSoFarPhaseItem = retOnlyRec
                End If
            Else
                If recCount > 0 Then
                    'display a list
                    dispList.Text = WindowTitle
                    dispList.SetColWidth(0, "Code", 150)
                    dispList.SetColWidth(1, "Description", -1)
                    Dim res As DialogResult = dispList.ShowDialog()
                    If dispList.retOk Then
                        SearchForTypedSoFarPhaseItem = dispList.ret_Code

                        If andReturnCommaName Then
                            SearchForTypedSoFarPhaseItem = SearchForTypedSoFarPhaseItem & ", " & GetDescription(optionalProjectCodePrepop, SearchForTypedSoFarPhaseItem)
                        End If
                    End If
                Else
                    'no records found
                End If
            End If

            dispList = Nothing
        End Function

        ''' <summary>
        ''' Returns the project item behind the first view row, limited to the TimesheetJournal and
        ''' StockIssues integration options on the cost side. It returns Nothing when the project
        ''' has no such row. Which row comes first depends on the view's default order.
        ''' </summary>
        Public Function GetCostItem(project As Sage.Accounting.ProjectCosting.PCProject) As Sage.Accounting.ProjectCosting.PCProjectCostItem

            Dim Types As New List(Of Sage.Accounting.ProjectCosting.PCIntegrationOptionTypeEnum)
            Types.Add(Sage.Accounting.ProjectCosting.PCIntegrationOptionTypeEnum.TimesheetJournal)
            Types.Add(Sage.Accounting.ProjectCosting.PCIntegrationOptionTypeEnum.StockIssues)
            Dim liveProjectCostItemViews As Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews
            liveProjectCostItemViews = New Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews(project, Types, Sage.Accounting.ProjectCosting.CostRevenueTypeEnum.CostOnly)

            If IsNothing(liveProjectCostItemViews.First) Then
                Return Nothing
            End If

            Return liveProjectCostItemViews.First.ProjectItem
        End Function

        ''' <summary>
        ''' Works like GetCostItem on the revenue side: it takes the first row for the
        ''' TimesheetJournal option, or returns Nothing.
        ''' </summary>
        Public Function GetRevenueItem(project As Sage.Accounting.ProjectCosting.PCProject) As Sage.Accounting.ProjectCosting.PCProjectCostItem

            Dim liveProjectCostItemViews As Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews
            liveProjectCostItemViews = New Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemViews(project, Sage.Accounting.ProjectCosting.PCIntegrationOptionTypeEnum.TimesheetJournal, Sage.Accounting.ProjectCosting.CostRevenueTypeEnum.RevenueOnly)

            If IsNothing(liveProjectCostItemViews.First) Then
                Return Nothing
            End If

            Return liveProjectCostItemViews.First.ProjectItem
        End Function

    End Class

    Public Class SageLine200project

        ''' <summary>
        ''' Resolves the project and fetches its PCProjectItem by the same ID. It then adds the
        ''' attachment and saves the attachment collection and the item, in that order. An unknown
        ''' project returns False with a message; otherwise the result is what the add returns,
        ''' which is True whenever it returns.
        ''' </summary>
        Public Function attachmentAddToProject(filePath As String, description As String, projectNo As String, ByRef DataErrorText As String, Optional replaceExisitng As Boolean = True) As Boolean
            Dim pp As Sage.Accounting.ProjectCosting.PCProject = acc.curDB.jobCosting.project.getObjByProjectCode(projectNo)
            If IsNothing(pp) Then
                DataErrorText = "Cannot find " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & " '" & projectNo & "'"
                Return False
            Else
                Dim ppibo As Sage.Accounting.ProjectCosting.PCProjectItem = Sage.Accounting.ProjectCosting.PCProjectItemFactory.Factory.Fetch(pp.PCProjectItemID)
                attachmentAddToProject = attachmentAddToPCProjectItem(filePath, description, ppibo, replaceExisitng)
                ppibo.Attachments.Update()
                ppibo.Update()
            End If
        End Function

        ''' <summary>
        ''' When replaceExisitng is True, it first deletes one existing attachment whose description
        ''' matches, ignoring case. The path becomes a Uri, so it must be absolute, because the Uri
        ''' constructor throws on a relative path. This method only adds the attachment to the
        ''' item's collection; saving is left to the caller, as attachmentAddToProject does.
        ''' </summary>
        Public Function attachmentAddToPCProjectItem(filePath As String, description As String, projItem As Sage.Accounting.ProjectCosting.PCProjectItem, Optional replaceExisitng As Boolean = True) As Boolean

            If replaceExisitng Then attachmentDeleteIfExists(description, projItem)

            Dim ioFileInfo As Sage.IO.IFileInfo
            ioFileInfo = New Sage.IO.SageIOFileInfo()
            ioFileInfo.Uri = New Uri(filePath)
            ioFileInfo.DateTimeModified = DateTime.Now

            Dim attachmentMetaData As Sage.Accounting.Common.IFileAttachmentMetadata = _
            New Sage.Accounting.Common.FileAttachmentMetadata(description, True)

            projItem.Attachments.Add(ioFileInfo, attachmentMetaData, False)
            Return True
        End Function

        ''' <summary>
        ''' Fetches the item's attachments again and deletes the first one whose description
        ''' matches, ignoring case, then stops, so each call removes at most one of several
        ''' duplicates. The Object result is never assigned, so it is Nothing.
        ''' </summary>
        Public Function attachmentDeleteIfExists(description As String, projItem As Sage.Accounting.ProjectCosting.PCProjectItem) As Object
            Dim attachments As Sage.Accounting.ProjectCosting.PCProjectItemAttachments = Sage.Accounting.ProjectCosting.PCProjectItemAttachmentsFactory.Factory.Fetch(projItem)
            For Each rec As Sage.Accounting.ProjectCosting.PCProjectItemAttachment In attachments
                If UCase(rec.Description) = UCase(description) Then
                    rec.Delete()
                    Exit For
                End If
            Next
        End Function

        Public Sub New()
        End Sub

        Public Sub ResetAllCache()
            'here for compatibility with other versions of this OBJ
        End Sub

        Public Function formatProjectCode(ByVal ProjectCode As String) As String
            If acc.curDB.jobCosting.defaults.AutoGenerateProjCodes Then
                If Len(ProjectCode) < 10 Then
                    If Not containsLetters(ProjectCode) Then
                        Return Format(Val(ProjectCode), "0000000000")
                    Else
                        Return ProjectCode
                    End If
                Else
                    Return ProjectCode
                End If
            Else
                Return ProjectCode
            End If
        End Function
        ''' <summary>
        ''' Returns True at the first character outside ASCII 48 to 57, so spaces, signs and
        ''' punctuation count as letters too. For example, '12-3' returns True and is left unpadded,
        ''' while a string of only digits returns False.
        ''' </summary>
        Private Function containsLetters(ByVal TEXT As String) As Boolean
            On Error Resume Next
            Dim I As Integer = 0

            containsLetters = False
            If Len(TEXT) > 0 Then
                For I = 1 To Len(TEXT)
                    If Asc(Mid$(TEXT, I, 1)) < 58 And Asc(Mid$(TEXT, I, 1)) > 47 Then
                    Else
                        Return True
                    End If
                Next
            End If
        End Function

        ''' <summary>
        ''' Chooses which project items a search or lookup accepts. The three Live values add extra
        ''' filters in SearchForTyedSoFar and addFilters. Both and none get no type or status filter
        ''' from addFilters.
        ''' </summary>
        Enum JobGroupTypeEnum
            Job
            LiveJobOnly
            LiveJobSalesOnly
            LiveJobCostOnly
            Group
            Both
            none
        End Enum

        ''' <summary>
        ''' Builds a project pick list using a loop. With auto-generation on, the text is padded and
        ''' matched exactly; for example, '42' looks for the Code '0000000042'. Otherwise, the first
        ''' pass filters by the typed text. If nothing matches and full-name mode is off, a second
        ''' pass runs with Scource set, which lets a Code prefix search match the text anywhere in
        ''' Code. Each pass rebuilds the query, adds the type and customer filters, and handles one,
        ''' several or no matches as the other searches do.
        ''' </summary>
        Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal FilterCustomerRef As String = "", Optional ByVal JobGroupType As JobGroupTypeEnum = JobGroupTypeEnum.LiveJobOnly) As String
            SearchForTyedSoFar = ""
            Dim doNameSearch As Boolean = False
            Dim modelFilterisNameSearch As Boolean = False
            Dim Scource As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, doNameSearch, modelFilterisNameSearch)

            If TyedSoFar = "" And Not doNameSearch Then Exit Function
            Dim dispList As New frmDisplayList2Col

            dispList.ListViewBox.Items.Clear()
            Dim lstItem As ListViewItem
            Dim old_key As String = ""
            Dim old_key2 As String = ""
            Dim recCount As Long = 0
            Dim retOnlyRec As String = ""
            Dim tylen As Integer = Len(TyedSoFar)
            Dim Lookfor As String = UCase(TyedSoFar)

            Dim jobCodes As Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
            Do
                jobCodes = New Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews

                If doNameSearch Then
                Else
                    If modelFilterisNameSearch Then
                        Dim nameFilter As New Sage.ObjectStore.Filter()
                        nameFilter.Name = "Title"
                        nameFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                        nameFilter.Value = "%" & TyedSoFar & "%"
                        jobCodes.Query.Filters.Add(nameFilter)
                    Else
                        If acc.curDB.jobCosting.defaults.AutoGenerateProjCodes Then
                            Dim codeFilter As New Sage.ObjectStore.Filter()
                            codeFilter.Name = "Code"
                            codeFilter.FilterOperator = Sage.Common.Data.FilterOperator.Equals
                            codeFilter.Value = Format(Val(TyedSoFar), "0000000000")
                            jobCodes.Query.Filters.Add(codeFilter)
                        Else
                            Dim codeFilter As New Sage.ObjectStore.Filter()
                            codeFilter.Name = "Code"
                            codeFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                            ' Scource is False on the first pass and True only on the retry, which
                            ' switches the Code pattern from a prefix match to a contains match.
                            If Scource Then
                                codeFilter.Value = "%" & TyedSoFar & "%"
                            Else
                                codeFilter.Value = TyedSoFar & "%"
                            End If
                            jobCodes.Query.Filters.Add(codeFilter)
                        End If
                    End If
                End If

                ' For the three Live values, the query requires type ID 0. addFilters then adds
                ' the archive-status filter, or the AllowCosts or AllowRevenue and project-type
                ' filters, for the same value.
                If JobGroupType = JobGroupTypeEnum.LiveJobOnly Or JobGroupType = JobGroupTypeEnum.LiveJobCostOnly Or JobGroupType = JobGroupTypeEnum.LiveJobSalesOnly Then
                    Dim liveCriteria As New Sage.ObjectStore.Filter()
                    liveCriteria.Name = "PCProjectItemTypeID"
                    liveCriteria.FilterOperator = Sage.Common.Data.FilterOperator.Equals
                    liveCriteria.Value = 0
                    jobCodes.Query.Filters.Add(liveCriteria)
                End If
                If JobGroupType = JobGroupTypeEnum.LiveJobCostOnly Then
                    Dim liveCriteria As New Sage.ObjectStore.Filter()
                    liveCriteria.Name = "AllowCosts"
                    liveCriteria.FilterOperator = Sage.Common.Data.FilterOperator.Equals
                    liveCriteria.Value = True
                    jobCodes.Query.Filters.Add(liveCriteria)
                End If
                If JobGroupType = JobGroupTypeEnum.LiveJobSalesOnly Then
                    Dim liveCriteria As New Sage.ObjectStore.Filter()
                    liveCriteria.Name = "AllowRevenue"
                    liveCriteria.FilterOperator = Sage.Common.Data.FilterOperator.Equals
                    liveCriteria.Value = True
                    jobCodes.Query.Filters.Add(liveCriteria)
                End If

                jobCodes.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))

                addFilters(jobCodes, JobGroupType, FilterCustomerRef)

                jobCodes.Find()
                For Each rec As Sage.Accounting.ProjectCosting.Views.PCProjectStatusView In jobCodes

                    If recCount = 0 Then retOnlyRec = rec.Code
                    lstItem = New ListViewItem
                    lstItem.Text = rec.Code
                    lstItem.SubItems.Add(rec.Title)
                    If recCount = 0 Then lstItem.Selected = True
                    dispList.ListViewBox.Items.Add(lstItem)

                    recCount = recCount + 1
                Next

                If recCount = 1 Then
                    'return this without the list
                    If andReturnCommaName Then
                        SearchForTyedSoFar = retOnlyRec & ", " & GetDescription(retOnlyRec)
                    Else
                        SearchForTyedSoFar = retOnlyRec
                    End If
                Else
                    If recCount > 0 Then
                        'display a list
                        dispList.Text = WindowTitle
                        dispList.SetColWidth(0, "Code", 150)
                        dispList.SetColWidth(1, "Description", -1)
                        Dim res As DialogResult = dispList.ShowDialog()
                        If dispList.retOk Then
                            SearchForTyedSoFar = dispList.ret_Code

                            If andReturnCommaName Then
                                SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetDescription(SearchForTyedSoFar)
                            End If
                        End If
                    Else
                        'no records found
                        If recCount = 0 And FilterCustomerRef <> "" And (doNameSearch Or acc.curDB.jobCosting.defaults.AutoGenerateProjCodes Or Scource) Then
                            ' The message appears only on a final pass that has a customer filter,
                            ' so a first pass that finds nothing and is about to retry stays
                            ' silent.
                            MsgBox("No matching LIVE " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & " for account '" & FilterCustomerRef & "'", MsgBoxStyle.Information, ApplicationName)
                        End If
                    End If
                End If
                If doNameSearch Or acc.curDB.jobCosting.defaults.AutoGenerateProjCodes Or recCount > 0 Or Scource Then Exit Do
                Scource = True
                jobCodes = Nothing
            Loop

            dispList = Nothing
        End Function

        ''' <summary>
        ''' Appends filters according to JobGroupType. Job and Group restrict the item type to
        ''' project or grouping header, and LiveJobOnly requires the Active archive status. The cost
        ''' and sales values require AllowCosts or AllowRevenue plus the project type, while Both
        ''' and none add nothing. projects is passed ByRef, but only its query and joins are
        ''' changed.
        ''' </summary>
        Private Sub addFilters(ByRef projects As Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews, JobGroupType As JobGroupTypeEnum, FilterCustomerRef As String)
            If JobGroupType = JobGroupTypeEnum.Job Then
                projects.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemTypeID", Sage.Common.Data.FilterOperator.Equals, Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Project))

            ElseIf JobGroupType = JobGroupTypeEnum.LiveJobOnly Then
                projects.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectArchiveStatusID", Sage.Common.Data.FilterOperator.Equals, Sage.Accounting.ProjectCosting.PCProjectArchiveStatusEnum.Active))

            ElseIf JobGroupType = JobGroupTypeEnum.LiveJobCostOnly Then
                Dim liveCriteria0 As New Sage.ObjectStore.Filters()
                liveCriteria0.Add(New Sage.ObjectStore.Filter("AllowCosts", True))
                liveCriteria0.LogicalOperator = Sage.Common.Data.LogicalOperator.And
                projects.Query.Filters.Add(liveCriteria0)

                Dim liveCriteria As New Sage.ObjectStore.Filters()
                liveCriteria.Add(New Sage.ObjectStore.Filter("PCProjectItemTypeID", Sage.Common.Data.FilterOperator.Equals, Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Project))
                liveCriteria.LogicalOperator = Sage.Common.Data.LogicalOperator.And
                projects.Query.Filters.Add(liveCriteria)

            ElseIf JobGroupType = JobGroupTypeEnum.LiveJobSalesOnly Then
                Dim liveCriteria0 As New Sage.ObjectStore.Filters()
                liveCriteria0.Add(New Sage.ObjectStore.Filter("AllowRevenue", True))
                liveCriteria0.LogicalOperator = Sage.Common.Data.LogicalOperator.And
                projects.Query.Filters.Add(liveCriteria0)

                Dim liveCriteria As New Sage.ObjectStore.Filters()
                liveCriteria.Add(New Sage.ObjectStore.Filter("PCProjectItemTypeID", Sage.Common.Data.FilterOperator.Equals, Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Project))
                liveCriteria.LogicalOperator = Sage.Common.Data.LogicalOperator.And
                projects.Query.Filters.Add(liveCriteria)

            ElseIf JobGroupType = JobGroupTypeEnum.Group Then
                projects.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemTypeID", Sage.Common.Data.FilterOperator.Equals, Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.GroupingHeader))
            Else
                ' Leave in all
            End If
            ' A customer reference adds a join from PCProjectItem to BLContract on
            ' PCProjectItemID. This keeps only projects whose contract row has that customer's
            ' SLCustomerID, and the ID comes from the customer helper's getIDByCode.
            If FilterCustomerRef <> "" Then
                Dim custID As Long = acc.curDB.customer.getIDByCode(FilterCustomerRef)
                Dim join As New Sage.ObjectStore.Join("PCProjectItem", "BLContract", "PCProjectItemID", "PCProjectItemID")
                join.Filters.Add(New Sage.ObjectStore.Filter("SLCustomerID", custID))
                projects.Joins.Add(join)
            End If
        End Sub

        ''' <summary>
        ''' Formats ProjectCode first and writes it back through ByRef. So with auto-generation on,
        ''' a caller that passes '123' gets '0000000123' back even when validation fails. The lookup
        ''' then applies the customer and group-type filters. The default is LiveJobOnly, so a
        ''' project whose archive status is not Active fails.
        ''' </summary>
        Function validate(ByRef ProjectCode As String, ByRef DataErrorText As String, Optional ByVal FilterCustomerRef As String = "", Optional ByVal JobGroupType As JobGroupTypeEnum = JobGroupTypeEnum.LiveJobOnly) As Boolean
            validate = False
            ProjectCode = formatProjectCode(ProjectCode)

            Dim Ref As Sage.Accounting.ProjectCosting.PCProject = Nothing
            Ref = getObjByProjectCode(ProjectCode, FilterCustomerRef, JobGroupType)
            If Not IsNothing(Ref) Then
                Return True

            Else
                DataErrorText = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200projectTerms.termType.Project) & " code '" & ProjectCode & "' is INVALID"
                Return False

            End If
        End Function

        ''' <summary>
        ''' Returns the project's Title, or '#INVALID', by calling getObjByProjectCode with only the
        ''' code.
        ''' </summary>
        Public Function GetDescription(ByVal ProjectCode As String) As String
            GetDescription = "#INVALID"
            Dim Ref As Sage.Accounting.ProjectCosting.PCProject = Nothing
            Ref = getObjByProjectCode(ProjectCode)
            If Not IsNothing(Ref) Then GetDescription = Ref.Title
        End Function

        ''' <summary>
        ''' Returns the project's PCProjectItemID, or 0 when no project has the code.
        ''' </summary>
        Public Function getIDByCode(ProjectCode As String) As Long
            getIDByCode = 0
            Dim Ref As Sage.Accounting.ProjectCosting.PCProject = Nothing
            Ref = getObjByProjectCode(ProjectCode)
            If Not IsNothing(Ref) Then getIDByCode = Ref.PCProjectItemID
        End Function

        ''' <summary>
        ''' Formats the code, then requires an exact Code match and the Project item type, with no
        ''' archive or customer filter. The ID of the matching view row is then fetched as a full
        ''' project.
        ''' </summary>
        Public Function getObjByProjectCode(ProjectCode As String) As Sage.Accounting.ProjectCosting.PCProject
            getObjByProjectCode = Nothing
            ProjectCode = formatProjectCode(ProjectCode)

            Dim cis As New Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
            cis.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", Sage.Common.Data.FilterOperator.Equals, ProjectCode))
            cis.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemTypeID", Sage.Common.Data.FilterOperator.Equals, Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Project))
            cis.Find()
            If cis.Count() > 0 Then
                getObjByProjectCode = Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(cis.First.PCProjectItemID)
            Else
                Return Nothing
            End If
        End Function

        Public Function getObjByProjectID(ByVal PCProjectItemID As Long) As Sage.Accounting.ProjectCosting.PCProject
            Return Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(PCProjectItemID)
        End Function

        ''' <summary>
        ''' This overload does not format the code, so callers pass one that is already formatted,
        ''' as validate does. addFilters then applies the group type, LiveJobOnly by default, and
        ''' any customer join.
        ''' </summary>
        Public Function getObjByProjectCode(ProjectCode As String, Optional FilterCustomerRef As String = "", Optional JobGroupType As JobGroupTypeEnum = JobGroupTypeEnum.LiveJobOnly) As Sage.Accounting.ProjectCosting.PCProject
            getObjByProjectCode = Nothing

            Dim cis As New Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
            cis.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", Sage.Common.Data.FilterOperator.Equals, ProjectCode))
            cis.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemTypeID", Sage.Common.Data.FilterOperator.Equals, Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Project))
            addFilters(cis, JobGroupType, FilterCustomerRef)

            cis.Find()
            If cis.Count() > 0 Then
                Dim key As Long = cis.First.PCProjectItemID
                getObjByProjectCode = Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(key)
            Else
                Return Nothing
            End If
        End Function

    End Class

    ''' <summary>
    ''' Looks up project templates by Title only. Title fills both list columns and is the value the
    ''' search returns.
    ''' </summary>
    Public Class SageLine200projectTemplate

        Public Sub New()

        End Sub

        Public Sub ResetAllCache()
            'here for compatibility with other versions of this OBJ
        End Sub

        ''' <summary>
        ''' Follows the same pick-list pattern, but both the contains filter and the prefix filter
        ''' are on Title. The second column repeats Title and is given width 0.
        ''' </summary>
        Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String) As String
            SearchForTyedSoFar = ""
            Dim doNameSearch As Boolean = False
            Dim modelFilterisNameSearch As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, doNameSearch, modelFilterisNameSearch)

            If TyedSoFar = "" And Not doNameSearch Then Exit Function
            Dim dispList As New frmDisplayList2Col

            dispList.ListViewBox.Items.Clear()
            Dim lstItem As ListViewItem
            Dim old_key As String = ""
            Dim old_key2 As String = ""
            Dim recCount As Long = 0
            Dim retOnlyRec As String = ""
            Dim tylen As Integer = Len(TyedSoFar)
            Dim Lookfor As String = UCase(TyedSoFar)

            Dim reclist As Sage.Accounting.ProjectCosting.PCProjectTemplates = Sage.Accounting.ProjectCosting.PCProjectTemplatesFactory.Factory.CreateNew()


            If doNameSearch Then
            Else
                If modelFilterisNameSearch Then
                    Dim nameFilter As New Sage.ObjectStore.Filter()
                    nameFilter.Name = "Title"
                    nameFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    nameFilter.Value = "%" & TyedSoFar & "%"
                    reclist.Query.Filters.Add(nameFilter)
                Else
                    Dim codeFilter As New Sage.ObjectStore.Filter()
                    codeFilter.Name = "Title"
                    codeFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    codeFilter.Value = TyedSoFar & "%"
                    reclist.Query.Filters.Add(codeFilter)
                End If
            End If

            reclist.Query.Sorts.Add(New Sage.ObjectStore.Sort("Title", True))
            reclist.Find()
            For Each rec As Sage.Accounting.ProjectCosting.PCProjectTemplate In reclist
                If recCount = 0 Then retOnlyRec = rec.Title
                lstItem = New ListViewItem
                lstItem.Text = rec.Title
                lstItem.SubItems.Add(rec.Title)
                If recCount = 0 Then lstItem.Selected = True
                dispList.ListViewBox.Items.Add(lstItem)

                recCount = recCount + 1
            Next

            If recCount = 1 Then
                'return this without the list
                SearchForTyedSoFar = retOnlyRec
            Else
                If recCount > 0 Then
                    'display a list
                    dispList.Text = WindowTitle
                    dispList.SetColWidth(0, "Title", 1500)
                    dispList.SetColWidth(1, "Description", 0)
                    Dim res As DialogResult = dispList.ShowDialog()
                    If dispList.retOk Then
                        SearchForTyedSoFar = dispList.ret_Code
                    End If
                Else
                    'no records found
                End If
            End If

            dispList = Nothing

        End Function

        ''' <summary>
        ''' Matches the Title exactly through getObjByCode. The message uses the fixed word
        ''' 'Template', not a configured term.
        ''' </summary>
        Public Function validate(ByRef TemplateTitle As String, ByRef DataErrorText As String) As Boolean
            validate = False

            Dim Ref As Sage.Accounting.ProjectCosting.PCProjectTemplate = Me.getObjByCode(TemplateTitle)
            If IsNothing(Ref) Then
                DataErrorText = "Template '" & TemplateTitle & "' is INVALID"
                Return False
            End If

            Return True

        End Function

        Public Function getObjByCode(TemplateTitle As String) As Sage.Accounting.ProjectCosting.PCProjectTemplate

            Dim recList As Sage.Accounting.ProjectCosting.PCProjectTemplates = Sage.Accounting.ProjectCosting.PCProjectTemplatesFactory.Factory.CreateNew()

            Dim dbCriteria As New Sage.ObjectStore.Filter()
            dbCriteria.Name = "Title"
            dbCriteria.FilterOperator = Sage.Common.Data.FilterOperator.Equals
            dbCriteria.Value = TemplateTitle
            recList.Query.Filters.Add(dbCriteria)

            recList.Find()
            Return recList.First

        End Function

    End Class

    ''' <summary>
    ''' Looks up people in two ways: Persons by SurnameForename, returning TSPerson as the code, and
    ''' HumanResources by WorksNumber. Works numbers pass through fiddleDemoResources at each entry
    ''' point.
    ''' </summary>
    Public Class SageLine200projectResource
        '-------------------------------------------
        Public Sub New()

        End Sub

        Public Sub ResetAllCache()
            'here for compatibility with other versions of this OBJ
        End Sub

        ''' <summary>
        ''' Acts only when the demo-company flag is set. It then replaces a fixed list of short
        ''' works numbers with padded forms, for example '5' becomes '00005', and leaves every other
        ''' value alone. No output in the list is also an input, so applying it twice, as
        ''' validateByWorksNumber followed by getObjByWorksNumber does, gives the same result.
        ''' </summary>
        Sub fiddleDemoResources(ByRef worksNo As String)
            If registration.IsUseingDemoCompany Then
                If worksNo = "1" Then worksNo = "00001"
                If worksNo = "5" Then worksNo = "00005"
                If worksNo = "7" Then worksNo = "00007"
                If worksNo = "11" Then worksNo = "00011"
                If worksNo = "001" Then worksNo = "00100"
                If worksNo = "10" Then worksNo = "0010"
                If worksNo = "15" Then worksNo = "00015"
                If worksNo = "1005" Then worksNo = "001005"
            End If
        End Sub

        ''' <summary>
        ''' Searches Persons on SurnameForename with either a contains or a prefix match. The list's
        ''' Code column has width 0 and holds TSPerson as text, and that string is what the function
        ''' returns.
        ''' </summary>
        Function SearchForTyedSoFarBySurnameForename(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String) As String
            SearchForTyedSoFarBySurnameForename = ""
            Dim doNameSearch As Boolean = False
            Dim modelFilterisNameSearch As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, doNameSearch, modelFilterisNameSearch)

            If TyedSoFar = "" And Not doNameSearch Then Exit Function
            Dim dispList As New frmDisplayList2Col

            dispList.ListViewBox.Items.Clear()
            Dim lstItem As ListViewItem
            Dim old_key As String = ""
            Dim old_key2 As String = ""
            Dim recCount As Long = 0
            Dim retOnlyRec As String = ""
            Dim tylen As Integer = Len(TyedSoFar)
            Dim Lookfor As String = UCase(TyedSoFar)

            Dim reclist As Sage.Accounting.People.Persons = Sage.Accounting.People.PersonsFactory.Factory.CreateNew()


            If doNameSearch Then
            Else
                If modelFilterisNameSearch Then
                    Dim nameFilter As New Sage.ObjectStore.Filter()
                    nameFilter.Name = "SurnameForename"
                    nameFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    nameFilter.Value = "%" & TyedSoFar & "%"
                    reclist.Query.Filters.Add(nameFilter)
                Else
                    Dim codeFilter As New Sage.ObjectStore.Filter()
                    codeFilter.Name = "SurnameForename"
                    codeFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    codeFilter.Value = TyedSoFar & "%"
                    reclist.Query.Filters.Add(codeFilter)
                End If
            End If

            reclist.Query.Sorts.Add(New Sage.ObjectStore.Sort("SurnameForename", True))
            reclist.Find()
            For Each rec As Sage.Accounting.People.Person In reclist
                If recCount = 0 Then retOnlyRec = rec.TSPerson.ToString
                lstItem = New ListViewItem
                lstItem.Text = rec.TSPerson.ToString
                lstItem.SubItems.Add(rec.SurnameForename)
                If recCount = 0 Then lstItem.Selected = True
                dispList.ListViewBox.Items.Add(lstItem)

                recCount = recCount + 1
            Next

            If recCount = 1 Then
                'return this without the list
                SearchForTyedSoFarBySurnameForename = retOnlyRec
            Else
                If recCount > 0 Then
                    'display a list
                    dispList.Text = WindowTitle
                    dispList.SetColWidth(0, "Code", 0)
                    dispList.SetColWidth(1, "Name", 1000)
                    Dim res As DialogResult = dispList.ShowDialog()
                    If dispList.retOk Then
                        SearchForTyedSoFarBySurnameForename = dispList.ret_Code
                    End If
                Else
                    'no records found
                End If
            End If

            dispList = Nothing

        End Function

        ''' <summary>
        ''' Applies the demo mapping to the typed text before the mode check, so typing '5' in the
        ''' demo company searches for '00005'. Here andReturnCommaName defaults to True. The
        ''' single-match path builds 'works number, name' from the row itself, while the dialog path
        ''' looks the name up again.
        ''' </summary>
        Function SearchForTyedSoFarByWorksNumber(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = True) As String
            SearchForTyedSoFarByWorksNumber = ""
            fiddleDemoResources(TyedSoFar)
            Dim doNameSearch As Boolean = False
            Dim modelFilterisNameSearch As Boolean = False
            settings.ShouldDoAFullNameSearch(TyedSoFar, doNameSearch, modelFilterisNameSearch)

            If TyedSoFar = "" And Not doNameSearch Then Exit Function
            Dim dispList As New frmDisplayList2Col

            dispList.ListViewBox.Items.Clear()
            Dim lstItem As ListViewItem
            Dim old_key As String = ""
            Dim old_key2 As String = ""
            Dim recCount As Long = 0
            Dim retOnlyRec As String = ""
            Dim tylen As Integer = Len(TyedSoFar)
            Dim Lookfor As String = UCase(TyedSoFar)

            Dim reclist As Sage.Accounting.People.HumanResources = Sage.Accounting.People.HumanResourcesFactory.Factory.CreateNew()


            If doNameSearch Then
            Else
                If modelFilterisNameSearch Then
                    Dim nameFilter As New Sage.ObjectStore.Filter()
                    nameFilter.Name = "WorksNumber"
                    nameFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    nameFilter.Value = "%" & TyedSoFar & "%"
                    reclist.Query.Filters.Add(nameFilter)
                Else
                    Dim codeFilter As New Sage.ObjectStore.Filter()
                    codeFilter.Name = "WorksNumber"
                    codeFilter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                    codeFilter.Value = TyedSoFar & "%"
                    reclist.Query.Filters.Add(codeFilter)
                End If
            End If

            reclist.Query.Sorts.Add(New Sage.ObjectStore.Sort("WorksNumber", True))
            reclist.Find()
            For Each rec As Sage.Accounting.People.HumanResource In reclist
                If recCount = 0 Then
                    If andReturnCommaName Then
                        retOnlyRec = rec.WorksNumber & ", " & rec.SurnameForename
                    Else
                        retOnlyRec = rec.WorksNumber
                    End If
                End If

                lstItem = New ListViewItem
                lstItem.Text = rec.WorksNumber
                lstItem.SubItems.Add(rec.SurnameForename)
                If recCount = 0 Then lstItem.Selected = True
                dispList.ListViewBox.Items.Add(lstItem)

                recCount = recCount + 1
            Next

            If recCount = 1 Then
                'return this without the list
                SearchForTyedSoFarByWorksNumber = retOnlyRec
            Else
                If recCount > 0 Then
                    'display a list
                    dispList.Text = WindowTitle
                    dispList.SetColWidth(0, "Code", 150)
                    dispList.SetColWidth(1, "Name", 10000)
                    Dim res As DialogResult = dispList.ShowDialog()
                    If dispList.retOk Then
                        SearchForTyedSoFarByWorksNumber = dispList.ret_Code
                        If andReturnCommaName Then
                            SearchForTyedSoFarByWorksNumber = SearchForTyedSoFarByWorksNumber & ", " & GetSurnameForenameByWorksNumber(SearchForTyedSoFarByWorksNumber)
                        End If
                    End If
                Else
                    'no records found
                End If
            End If

            dispList = Nothing

        End Function

        ''' <summary>
        ''' Returns the name for a works number, or '#INVALID'. It maps the number for demo data
        ''' before the exact lookup.
        ''' </summary>
        Function GetSurnameForenameByWorksNumber(ByVal WorksNumber As String) As String
            GetSurnameForenameByWorksNumber = "#INVALID"
            fiddleDemoResources(WorksNumber)
            Dim Ref As Sage.Accounting.People.HumanResource = Me.getObjByWorksNumber(WorksNumber)
            If Not IsNothing(Ref) Then GetSurnameForenameByWorksNumber = Ref.SurnameForename
        End Function

        ''' <summary>
        ''' WorksNumber is ByRef, so the caller receives the demo-mapped value. Name is filled only
        ''' on success, and DataErrorText only on failure.
        ''' </summary>
        Public Function validateByWorksNumber(ByRef WorksNumber As String, ByRef DataErrorText As String, ByRef Name As String) As Boolean
            validateByWorksNumber = False
            fiddleDemoResources(WorksNumber)
            Dim Ref As Sage.Accounting.People.HumanResource = Me.getObjByWorksNumber(WorksNumber)
            If Not IsNothing(Ref) Then
                validateByWorksNumber = True
                Name = Ref.SurnameForename
            Else
                DataErrorText = "Resource Works Nummber '" & WorksNumber & "' is INVALID"
            End If
        End Function

        ''' <summary>
        ''' Matches WorksNumber exactly. The mapping here changes only the local copy, because the
        ''' parameter is passed ByVal, so the caller's string is unchanged.
        ''' </summary>
        Public Function getObjByWorksNumber(WorksNumber As String) As Sage.Accounting.People.HumanResource
            fiddleDemoResources(WorksNumber)
            Dim recList As Sage.Accounting.People.HumanResources = Sage.Accounting.People.HumanResourcesFactory.Factory.CreateNew()
            Dim dbCriteria As New Sage.ObjectStore.Filter()
            dbCriteria.Name = "WorksNumber"
            dbCriteria.FilterOperator = Sage.Common.Data.FilterOperator.Equals
            dbCriteria.Value = WorksNumber
            recList.Query.Filters.Add(dbCriteria)
            recList.Find()
            Return recList.First
        End Function

        ''' <summary>
        ''' Returns False with a message when no person's SurnameForename equals the given text
        ''' exactly.
        ''' </summary>
        Public Function validateBySurnameForename(ByRef SurnameForename As String, ByRef DataErrorText As String) As Boolean
            validateBySurnameForename = False

            Dim Ref As Sage.Accounting.People.Person = getObjBySurnameForename(SurnameForename)
            If IsNothing(Ref) Then
                DataErrorText = "Resource name '" & SurnameForename & "' is INVALID"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs an exact SurnameForename equality query over Persons. When several people share a
        ''' name, the first row is returned.
        ''' </summary>
        Public Function getObjBySurnameForename(SurnameForename As String) As Sage.Accounting.People.Person
            Dim recList As Sage.Accounting.People.Persons = Sage.Accounting.People.PersonsFactory.Factory.CreateNew()
            Dim dbCriteria As New Sage.ObjectStore.Filter()
            dbCriteria.Name = "SurnameForename"
            dbCriteria.FilterOperator = Sage.Common.Data.FilterOperator.Equals
            dbCriteria.Value = SurnameForename
            recList.Query.Filters.Add(dbCriteria)
            recList.Find()
            Return recList.First
        End Function

    End Class

End Class
