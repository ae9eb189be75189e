Imports Xunit
Imports PostTrans200obj
Imports Sage.Accounting.ProjectCosting

''' <summary>Project templates: projects with their tree imported and extracted back; timesheets, expenses and adjustments posted to projects.</summary>
Public Class ProjectTreeAndPostingTests
    ''' <summary>The company's cost group GRP1 and cost item INST6 that projects are built from.</summary>
    Friend Shared Sub CostGroupAndItem()
        ' Each record is looked up by its Code before it is created, so every test can call this
        ' first without making a second GRP1 or INST6. The group and the item are checked
        ' separately, so if only one of them is stored, the missing one is still made.
        If Not ManufacturingTests.Records(GetType(PCCostGroup), "Code", "GRP1").Any() Then
            Dim g As New PCCostGroup With {.Code = "GRP1", .Title = "GRP1", .Description = "Group one"}
            g.Update()
        End If
        If Not ManufacturingTests.Records(GetType(PCCostItem), "Code", "INST6").Any() Then
            Dim i As New PCCostItem With {.Code = "INST6", .Title = "Installing", .Description = "Installing"}
            i.Update()
        End If
    End Sub

    ''' <summary>A project P600 (group GRP1 holding cost item INST6) as the tree import leaves it.</summary>
    Friend Shared Sub Project()
        CostGroupAndItem()
        If ManufacturingTests.Records(GetType(PCProject), "Code", "P600").Any() Then Return
        ' The three nodes are added to the tree this coordinator wraps and are saved by its
        ' UpdateExcludingAttachments call at the end.
        Dim c = ProjectHierarchyTreeCoordinatorFactory.Factory.CreateNew(PCProjectTreeFactory.Factory.CreateNew())
        Dim p = PCProjectFactory.Factory.CreateNew()
        p.Code = "P600"
        p.Title = "Workshop"
        ' The root node has no parent (the empty string). Each AddNode result becomes the parent
        ' of the next node, giving P600 > GRP1 > INST6. The timesheet, expense and adjustment
        ' tests name these codes.
        Dim root = c.PCProjectTree.AddNode(p, "", 0)
        Dim g = c.PCProjectTree.AddNode(PCProjectCostGroupFactory.Factory.CreateNew(PCCostGroupFactory.Factory.FetchWithCode("GRP1")), root, 0)
        c.PCProjectTree.AddNode(PCProjectCostItemFactory.Factory.CreateNew(PCCostItemFactory.Factory.FetchWithCode("INST6")), g, 0)
        c.UpdateExcludingAttachments()
    End Sub

    ''' <summary>Employee E600 with standard charge (60) and cost (40) rates.</summary>
    Friend Shared Sub Resource()
        ' Only the works number is checked. The STD rate types, the person and both rates are
        ' created together with E600, so when E600 exists none of them is made again.
        If ManufacturingTests.Records(GetType(Sage.Accounting.People.HumanResource), "WorksNumber", "E600").Any() Then Return
        Dim chargeType As New Sage.Accounting.People.ChargeRateType With {.Code = "STD", .Description = "Standard"}
        chargeType.Update()
        Dim costType As New Sage.Accounting.People.CostRateType With {.Code = "STD", .Description = "Standard"}
        costType.Update()
        Dim person As New Sage.Accounting.People.Person With {.SurnameForename = "Smith, Jo"}
        person.Update()
        ' The person is updated first, and the key it then has in the store links it to the human
        ' resource.
        Dim h As New Sage.Accounting.People.HumanResource With {.WorksNumber = "E600", .SurnameForename = "Smith, Jo", .PersonID = Key(person)}
        h.Update()
        ' The STD charge rate (60) and cost rate (40) belong to h. A timesheet line of 7.5 hours
        ' naming STD for both gives a charge of 7.5 × 60 = 450 and a cost of 7.5 × 40 = 300.
        Dim charge As New Sage.Accounting.People.ChargeRate With {.RateTypeID = chargeType.ChargeRateTypeID, .RateValue = 60D, .HumanResource = h}
        charge.Update()
        Dim cost As New Sage.Accounting.People.CostRate With {.RateTypeID = costType.CostRateTypeID, .RateValue = 40D, .HumanResource = h}
        cost.Update()
    End Sub

    ''' <summary>A timesheet of employee E600 on project P600 posts time records with their cost and charge (the resource's rates, or a charge rate given on the line); a line naming a cost item the project lacks is reported on its row.</summary>
    <Fact>
    Public Sub TimesheetPostsTimeRecords()
        JobRun.Sheet("Sage200 Projects.xls", "Projects")
        Project()
        Resource()
        ' The test treats the records after the first `before` ones as the ones its imports added,
        ' taken in the order they were posted.
        Dim before = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.TimesheetAndExpenses.TimeRecord)).Count
        ' The header tag fixes the project for every line. The first line names INST6, which P600
        ' holds. The second names NOSUCH, which the project lacks.
        Dim file = TransactionTests.Book("SAGE200PROJTIME", {"PtHProjectCode=P600"}, {"PtHWorksNumber", "PtProjectItem", "PtDate", "PtHours", "PtNarative", "PtChrgeRateType", "PtCostRateType"},
                                         {"E600", "INST6", TransactionTests.Today(), "7.5", "Site survey", "STD", "STD"},
                                         {"E600", "NOSUCH", TransactionTests.Today(), "2", "Wrong item", "STD", "STD"})
        ' The strings after the file are the answers the import's prompts receive.
        Dim r = TransactionTests.Import(file, "OK", "Yes", "Post Transaction", "Post", "Continue", "Cancel")
        ' Line rows start at 30, so row 30 holds the first line's status in column 1 and row 31
        ' holds the second line's.
        Assert.StartsWith("POSTED", JobRun.Cell(r.Sheet, 30, 1))
        ' The bad line is reported on its own row while the good line still posts, so this import
        ' adds exactly one time record.
        Assert.Equal("ERROR:No match for Project 'P600' and Project Item'NOSUCH'", JobRun.Cell(r.Sheet, 31, 1))
        ' The extra PtChrgeRate column overrides the resource's rate. Two hours cost 2 × 75 = 150
        ' rather than 2 × 60 = 120.
        file = TransactionTests.Book("SAGE200PROJTIME", {"PtHProjectCode=P600"}, {"PtHWorksNumber", "PtProjectItem", "PtDate", "PtHours", "PtNarative", "PtChrgeRateType", "PtCostRateType", "PtChrgeRate"},
                                     {"E600", "INST6", TransactionTests.Today(), "2", "Overtime", "STD", "STD", "75"})
        r = TransactionTests.Import(file, "OK", "Yes", "Post Transaction", "Post", "Continue", "Cancel")
        Dim recs = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.TimesheetAndExpenses.TimeRecord)).Cast(Of Sage.Accounting.TimesheetAndExpenses.TimeRecord)().Skip(before).ToList()
        ' The NOSUCH line added nothing, so two records remain: 7.5 hours from the first import
        ' and 2 hours from the second.
        Assert.Equal(2, recs.Count)
        ' 7.5 hours × 60 charge rate = 450; 7.5 hours × 40 cost rate = 300.
        Assert.Equal(450D, CDec(recs(0).TotalCharge))
        Assert.Equal(300D, CDec(recs(0).TotalCost))
        Assert.Equal("INST6", CType(recs(0).ActivityItem, PCProjectCostItem).Code)
        ' 2 hours × the line's own rate of 75 = 150.
        Assert.Equal(150D, CDec(recs(1).TotalCharge))
    End Sub

    ''' <summary>A week timesheet (Day1-7 columns) posts each day's hours on the week's start plus the day's offset.</summary>
    <Fact>
    Public Sub TimesheetWeekDaysPostOnTheirOwnDates()
        JobRun.Sheet("Sage200 Projects.xls", "Projects")
        Project()
        Resource()
        ' Only Day1 (3 hours) and Day3 (4 hours) are filled in. They fall at offsets 0 and 2 from
        ' this start, and the blank days post nothing, so two records are expected.
        Dim start As Date = Date.Today.AddDays(-10)
        Dim before = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.TimesheetAndExpenses.TimeRecord)).Count
        ' There is no PtDate column; the week start in the header, written as yyyy-MM-dd, is what
        ' dates every day's hours.
        Dim file = TransactionTests.Book("SAGE200PROJTIME", {"PtHProjectCode=P600", "PtHWeekStartDay=" & start.ToString("yyyy-MM-dd")}, {"PtHWorksNumber", "PtProjectItem", "PtNarative", "PtChrgeRateType", "PtCostRateType", "Day1", "Day2", "Day3", "Day4", "Day5", "Day6", "Day7"},
                                         {"E600", "INST6", "Week", "STD", "STD", "3", "", "4", "", "", "", ""})
        Dim r = TransactionTests.Import(file, "OK", "Yes", "Post Transaction", "Post", "Continue", "Cancel")
        Assert.StartsWith("POSTED", JobRun.Cell(r.Sheet, 30, 1))
        Dim recs = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.TimesheetAndExpenses.TimeRecord)).Cast(Of Sage.Accounting.TimesheetAndExpenses.TimeRecord)().Skip(before).ToList()
        ' Only the date parts are compared, so any time of day on StartDate is ignored.
        Assert.Equal({start, start.AddDays(2)}, recs.Select(Function(x) CDate(x.StartDate).Date).ToArray())
    End Sub

    ''' <summary>An expense sheet of employee E600 on project P600 is saved as submitted with its mileage record and reference; an unknown expense item stops the sheet with the reason on the sheet.</summary>
    <Fact>
    Public Sub ExpenseSheetIsSubmitted()
        JobRun.Sheet("Sage200 Projects.xls", "Projects")
        Project()
        Resource()
        ' The expense group and its item are created together, once, guarded only by the group
        ' code TRAVEL6.
        If Not ManufacturingTests.Records(GetType(Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroup), "Code", "TRAVEL6").Any() Then
            Dim g As New Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroup With {.Code = "TRAVEL6", .Description = "Travel"}
            g.Update()
            ' After its first Update the group has a store key. That key becomes its CategoryID
            ' and is saved with the second Update, and the item's ParentCategoryID then refers to
            ' it.
            g.CategoryID = Key(g)
            g.Update()
            ' Single requires exactly one tax code "0" in the company and throws if there are none
            ' or several.
            Dim tax As Sage.Accounting.TaxModule.TaxCode = ManufacturingTests.Records(GetType(Sage.Accounting.TaxModule.TaxCode), "Code", "0").Single()
            Dim x As New Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem With {.Code = "MILES6", .Description = "Mileage", .ParentCategoryID = g.CategoryID, .TaxCode = tax, .IsUnitBased = False}
            x.Update()
        End If
        ' The header carries the project, the reference EXP600 and a status. The single line
        ' claims a gross of 24 against cost item INST6.
        Dim file = TransactionTests.Book("SAGE200PROJEXP", {"PaxProjectCode=P600", "PeHReferance=EXP600", "PeHStatus=2"}, {"PtHWorksNumber", "PeExpDate", "PeExpenseGroup", "PeExpenseItem", "PeNarative", "PeGross", "PeProjectItem"},
                                         {"E600", TransactionTests.Today(), "TRAVEL6", "MILES6", "Mileage to site", "24", "INST6"})
        Dim r = TransactionTests.Import(file, "OK", "Yes", "Post Transaction", "Post", "Continue", "Cancel")
        Assert.StartsWith("POSTED", JobRun.Cell(r.Sheet, 30, 1))
        ' Last takes the latest of any sheets stored under EXP600.
        Dim sheet As Sage.Accounting.TimesheetAndExpenses.ExpenseSheet = ManufacturingTests.Records(GetType(Sage.Accounting.TimesheetAndExpenses.ExpenseSheet), "Reference", "EXP600").Last()
        Assert.Equal(Sage.Accounting.TimesheetAndExpenses.ExpenseSheetStatusEnum.Submitted, sheet.Status)
        Assert.Equal("Smith, Jo", CStr(sheet.Claimant.SurnameForename))
        Assert.Equal(24D, CDec(sheet.ClaimRecords.Single().GrossAmount))
        ' The status cell reads "POSTED" followed by one separator character and then the claim
        ' number, so Substring(7) leaves only the number.
        Assert.Equal(CStr(sheet.ClaimNumber), JobRun.Cell(r.Sheet, 30, 1).Substring(7))

        ' This second sheet, EXP601, names an expense item that does not exist and has no status
        ' header.
        file = TransactionTests.Book("SAGE200PROJEXP", {"PaxProjectCode=P600", "PeHReferance=EXP601"}, {"PtHWorksNumber", "PeExpDate", "PeExpenseGroup", "PeExpenseItem", "PeNarative", "PeGross", "PeProjectItem"},
                                     {"E600", TransactionTests.Today(), "TRAVEL6", "NOSUCH", "Unknown item", "10", "INST6"})
        r = TransactionTests.Import(file, "OK", "Yes", "Post Transaction", "Post", "Continue", "Cancel")
        Assert.StartsWith("ERROR:Expense Category Code is invalid", JobRun.Cell(r.Sheet, 30, 1))
        ' The whole sheet is refused rather than a single line, so nothing at all is stored under
        ' EXP601.
        Assert.Empty(ManufacturingTests.Records(GetType(Sage.Accounting.TimesheetAndExpenses.ExpenseSheet), "Reference", "EXP601"))
    End Sub

    ''' <summary>A cost adjustment moving 100 from a nominal account onto cost item INST6 of project P600 posts under a journal number with its nominal journal; an adjustment naming an item the project lacks is refused on its row; a cost opening balance posts alone.</summary>
    <Fact>
    Public Sub CostAdjustmentPostsToTheProjectItem()
        JobRun.Sheet("Sage200 Projects.xls", "Projects")
        Project()
        ' This counts the nominal entries on 7500 before the import; posting with
        ' THUpdateNominal=Y should add exactly one.
        Dim before = TransactionTests.Entries("7500").Count
        Dim tags = {"TLProject", "TLProjectItem", "TLNominalCode", "TLDetails", "TLAmountCol"}
        ' This is a COS journal. The first line moves 100 onto P600/INST6 via nominal 7500. The
        ' second line has only nominal 7510 at −100, so the two lines balance to zero.
        Dim file = TransactionTests.Book("SAGE200PROJADJ", {"THJournalType=COS", "THDate=" & TransactionTests.Today(), "THRef=ADJ600", "THUpdateNominal=Y"}, tags,
                                         {"P600", "INST6", "7500", "Materials", "100"}, {"", "", "7510", "Materials", "-100"})
        Dim r = TransactionTests.Import(file, "OK", "Yes", "Post Transaction", "Post", "Continue", "Cancel")
        Assert.StartsWith("POSTED", JobRun.Cell(r.Sheet, 30, 1))
        ' Last takes the latest adjustment stored under ADJ600.
        Dim adj As PCProjectCostAdjustment = ManufacturingTests.Records(GetType(PCProjectCostAdjustment), "Reference", "ADJ600").Last()
        Dim items = CType(adj.ProjectAdjustmentItems, IEnumerable).Cast(Of PCProjectAdjustmentItem)().ToList()
        Assert.Equal("INST6", CType(items(0).ProjectCostItem, PCProjectCostItem).Code)
        Assert.Equal(100D, CDec(items(0).GoodsValue))
        Assert.Equal(-100D, CDec(items(1).GoodsValue))
        ' Exactly one new entry on 7500 shows that the nominal journal was written.
        Assert.Equal(before + 1, TransactionTests.Entries("7500").Count)

        ' This is the same two-line shape, but the project line names NOSUCH, and THUpdateNominal
        ' is left out.
        file = TransactionTests.Book("SAGE200PROJADJ", {"THJournalType=COS", "THDate=" & TransactionTests.Today(), "THRef=ADJ601"}, tags,
                                     {"P600", "NOSUCH", "7500", "Materials", "50"}, {"", "", "7510", "Materials", "-50"})
        r = TransactionTests.Import(file, "OK", "Yes", "Post Transaction", "Post", "Continue", "Cancel")
        Assert.Equal("ERROR:Cost Item code 'NOSUCH' is INVALID for Project:P600", JobRun.Cell(r.Sheet, 30, 1))
        ' The refusal reported on the row stores nothing under ADJ601.
        Assert.Empty(ManufacturingTests.Records(GetType(PCProjectCostAdjustment), "Reference", "ADJ601"))

        ' A cost opening balance of the item needs no balancing line.
        file = TransactionTests.Book("SAGE200PROJADJ", {"THJournalType=COP", "THDate=" & TransactionTests.Today(), "THRef=OB600"}, tags, {"P600", "INST6", "7500", "Brought forward", "40"})
        ' This COP journal has a single line of 40 with no balancing line, and it is still
        ' expected to post.
        r = TransactionTests.Import(file, "OK", "Yes", "Post Transaction", "Post", "Continue", "Cancel")
        ' If the assertion fails, its message carries every dialog text the import showed plus the
        ' status cell.
        Assert.True(JobRun.Cell(r.Sheet, 30, 1).StartsWith("POSTED"), String.Join(" || ", r.Seen) & " / " & JobRun.Cell(r.Sheet, 30, 1))
        Dim ob As PCProjectCostOpeningBalance = ManufacturingTests.Records(GetType(PCProjectCostOpeningBalance), "Reference", "OB600").Last()
        ' The opening balance holds exactly one item, typed PCProjectCostAdjustmentItem, with a
        ' value of 40.
        Assert.Equal(40D, CDec(CType(ob.ProjectAdjustmentItems, IEnumerable).Cast(Of PCProjectCostAdjustmentItem)().Single().GoodsValue))
    End Sub

    ''' <summary>A cost adjustment with no transaction date is refused with the code's message and posts nothing.</summary>
    <Fact>
    Public Sub CostAdjustmentWithoutADateIsRefused()
        JobRun.Sheet("Sage200 Projects.xls", "Projects")
        Project()
        ' The header has no THDate tag, and this is the only difference from the valid ADJ600
        ' journal.
        Dim file = TransactionTests.Book("SAGE200PROJADJ", {"THJournalType=COS", "THRef=ADJ602"}, {"TLProject", "TLProjectItem", "TLNominalCode", "TLDetails", "TLAmountCol"},
                                         {"P600", "INST6", "7500", "Materials", "100"}, {"", "", "7510", "Materials", "-100"})
        Dim r = TransactionTests.Import(file, "OK", "Yes", "Post Transaction", "Post", "Continue", "Cancel")
        ' The refusal appears among the dialog texts the import showed.
        Assert.Contains(r.Seen, Function(m) m.Contains("Transaction Date has not been specified!"))
        Assert.Empty(ManufacturingTests.Records(GetType(PCProjectCostAdjustment), "Reference", "ADJ602"))
    End Sub

    ''' <summary>
    ''' This returns the object's key in the store, used to set link ids and to match records by
    ''' their parent references.
    ''' </summary>
    Private Shared Function Key(ByVal o As Object) As Long
        Return Sage.ObjectStore.Store.KeyOf(o)
    End Function

    ''' <summary>A project with a group and a cost item is created with its budget; a second project with an unknown cost item stops the import on that row and is not created; the extract writes the first project's tree back.</summary>
    <Fact>
    Public Sub ProjectTreeImportAndExtract()
        ' Columns 1 to 11 follow this tag order: PjPosted is column 1, PjID column 3, PjRoot 4,
        ' PjL1 5, PjL2 6, PjTitle 7, PjCostBudget 8 and PjQuoteCustomer 9.
        Dim sh = JobRun.Template("Sage200 Projects.xls", "Projects", "SAGE200PROJ", "PjPosted", "PjCRC", "PjID", "PjRoot", "PjL1", "PjL2", "PjTitle", "PjCostBudget", "PjQuoteCustomer", "PjQuoteQty", "PjQuoteUnitPrice")
        CostGroupAndItem()
        ' "P6" plus the time to hundredths of a second gives each run a project code that has not
        ' been stored before.
        Dim code = "P6" & Date.Now.ToString("HHmmssff")
        ' Rows 5–7 hold the first project, with a quote of 2 at 500 for ABC001, then group GRP1 at
        ' level one, then item INST6 at level two with a budget of 250. Rows 8–10 hold the second
        ' project, whose item NOSUCH does not exist.
        JobRun.Rows(sh, 5, {Nothing, Nothing, Nothing, code, Nothing, Nothing, "Office refit", Nothing, "ABC001", 2, 500},
                    {Nothing, Nothing, Nothing, Nothing, ".GRP1", Nothing, "Phase one"},
                    {Nothing, Nothing, Nothing, Nothing, Nothing, "INST6", "Installing", 250},
                    {Nothing, Nothing, Nothing, code & "B", Nothing, Nothing, "Second"},
                    {Nothing, Nothing, Nothing, Nothing, ".GRP1", Nothing, "Phase"},
                    {Nothing, Nothing, Nothing, Nothing, Nothing, "NOSUCH", "Wrong item"})
        Dim seen = JobRun.Import("OK", "Yes", "Proceed", "Post Transaction")
        ' Rows 5 and 7 post, and row 10 carries the error. The failure on row 10 also keeps the
        ' second project from being created at all.
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Assert.Equal("POSTED", JobRun.Cell(sh, 7, 1))
        Assert.StartsWith("ERROR:", JobRun.Cell(sh, 10, 1))
        Assert.Contains(seen, Function(m) m.Contains("Failed to add line"))
        Dim project As PCProject = ManufacturingTests.Records(GetType(PCProject), "Code", code).Single()
        Assert.Equal("Office refit", project.Title)
        Assert.Empty(ManufacturingTests.Records(GetType(PCProject), "Code", code & "B"))
        Dim item As PCProjectCostItem = ManufacturingTests.Records(GetType(PCProjectCostItem), "Title", "Installing").Last()
        ' The group is found as the item's parent by key, and its own parent must be the new
        ' project.
        Dim group As PCProjectCostGroup = Sage.ObjectStore.Store.Current.Rows(GetType(PCProjectCostGroup)).Single(Function(g) Key(g) = Key(item.PCProjectItemParentID))
        Assert.Equal(Key(project), Key(group.PCProjectItemParentID))
        Assert.Equal(250D, CDec(item.BudgetCostValue))
        Assert.Equal({2D, 500D}, {CDec(item.BudgetRevenueQuantity), CDec(item.BudgetRevenueValue)}) ' the quote's, as the sheet's setting 15 asks
        ' Column 3 (PjID) of the item row is filled with "I", the group key, an underscore and the
        ' item key.
        Assert.Equal("I" & Key(group) & "_" & Key(item), JobRun.Cell(sh, 7, 3))
        Dim contract As Sage.Accounting.ProjectCosting.Billing.BillingContract = CType(project.BillingContracts, IEnumerable).Cast(Of Sage.Accounting.ProjectCosting.Billing.BillingContract)().Single()
        Assert.Equal("ABC001", CStr(contract.Customer.Reference))
        ' The contract's quoted price is quantity × unit price: 2 × 500 = 1000.
        Assert.Equal(1000D, CDec(contract.PriceQuoted))

        ' Clearing the imported rows leaves the extract as the only source of what is read below.
        sh.Range("A5:K10").ClearContents()
        JobRun.Extract("Overwrite All", "OK")
        ' Other projects, such as P600, can be extracted too, so rows 5–204 are searched for the
        ' one whose PjRoot is this code. First throws if it is not among them.
        Dim r = Enumerable.Range(5, 200).First(Function(x) JobRun.Cell(sh, x, 4) = code)
        Assert.Equal("ABC001", JobRun.Cell(sh, r, 9))
        Assert.Equal(".GRP1", JobRun.Cell(sh, r + 1, 5))
        Assert.Equal("INST6", JobRun.Cell(sh, r + 2, 6))
        Assert.Equal("Installing", JobRun.Cell(sh, r + 2, 7))

        ' The extracted project edited: a cost item's budget changed, another item added under the group.
        sh.Cells(r + 2, 8).Value = 300
        ' Row r + 2 had its budget changed from 250 to 300, and this new row, placed directly
        ' under it, adds a second INST6 item titled "Second fit" with a budget of 80.
        JobRun.Rows(sh, r + 3, {Nothing, Nothing, Nothing, Nothing, Nothing, "INST6", "Second fit", 80})
        seen = JobRun.Import("OK", "Yes", "Proceed", "Post Transaction")
        ' The edited existing item is reported as UPDATED, and the new row as POSTED.
        Assert.Equal("UPDATED", JobRun.Cell(sh, r + 2, 1))
        Assert.Equal("POSTED", JobRun.Cell(sh, r + 3, 1))
        Dim children = Sage.ObjectStore.Store.Current.Rows(GetType(PCProjectCostItem)).Cast(Of PCProjectCostItem)().Where(Function(c) Key(c.PCProjectItemParentID) = Key(group)).ToList()
        ' The group's children, in store order, carry the edited budget of 300 and the new budget
        ' of 80.
        Assert.Equal({300D, 80D}, children.Select(Function(c) CDec(c.BudgetCostValue)).ToArray())
        ' The group's budget is the sum of its items: 300 + 80 = 380.
        Assert.Equal(380D, CDec(Sage.ObjectStore.Store.Current.Rows(GetType(PCProjectCostGroup)).Cast(Of PCProjectCostGroup)().Single(Function(g) Key(g) = Key(group)).BudgetCostValue))
    End Sub

    ''' <summary>A cost item added under a stored project's group that holds no items yet is posted on its row and stored under that group with its budget.</summary>
    <Fact>
    Public Sub ProjectTreeItemAddedUnderEmptyGroup()
        ' There are no quote columns here, only the budget in column 8.
        Dim sh = JobRun.Template("Sage200 Projects.xls", "Projects", "SAGE200PROJ", "PjPosted", "PjCRC", "PjID", "PjRoot", "PjL1", "PjL2", "PjTitle", "PjCostBudget")
        CostGroupAndItem()
        Dim code = "P7" & Date.Now.ToString("HHmmssff")
        ' The first import stores the project and a group with no items.
        JobRun.Rows(sh, 5, {Nothing, Nothing, Nothing, code, Nothing, Nothing, "Store room"}, {Nothing, Nothing, Nothing, Nothing, ".GRP1", Nothing, "Phase one"})
        JobRun.Import("OK", "Yes", "Proceed", "Post Transaction")
        Assert.Equal("POSTED", JobRun.Cell(sh, 6, 1))

        ' Row 7 adds an INST6 item with a budget of 120 below the stored group's row, and it is
        ' sent in a second import.
        JobRun.Rows(sh, 7, {Nothing, Nothing, Nothing, Nothing, Nothing, "INST6", "Shelving", 120})
        JobRun.Import("OK", "Yes", "Proceed", "Post Transaction")
        Assert.Equal("POSTED", JobRun.Cell(sh, 7, 1))
        Dim project As PCProject = ManufacturingTests.Records(GetType(PCProject), "Code", code).Single()
        ' The project must have exactly one group, and that group exactly one item; Single throws
        ' on none or several.
        Dim group = Sage.ObjectStore.Store.Current.Rows(GetType(PCProjectCostGroup)).Cast(Of PCProjectCostGroup)().Single(Function(g) Key(g.PCProjectItemParentID) = Key(project))
        Dim item = Sage.ObjectStore.Store.Current.Rows(GetType(PCProjectCostItem)).Cast(Of PCProjectCostItem)().Single(Function(c) Key(c.PCProjectItemParentID) = Key(group))
        Assert.Equal(120D, CDec(item.BudgetCostValue))
    End Sub
End Class
