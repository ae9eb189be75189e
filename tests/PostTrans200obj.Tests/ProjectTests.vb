Imports Xunit
Imports PostTrans200obj

''' <summary>Project templates: projects with their tree, cost items, timesheets, expenses and adjustments, imported into the company and extracted back.</summary>
Public Class ProjectTests
    ''' <summary>Cost items import into the company (a wrong cost item type reported on its row while the others go through) and extract back.</summary>
    <Fact>
    Public Sub ProjectItemImportAndExtract()
        ' The sheet's columns follow the order of the tags given, so column A holds the posted
        ' status, C the code, D the description, E the type and F the unit of measure.
        Dim sh = JobRun.Template("Sage200 Projects.xls", "Projects", "SAGE200PROJITEM", "PiPosted", "PiCRC", "PiCode", "PiDescription", "PiType", "PiUOM")
        ' The LABOUR cost item type is created only when absent, so the FIT row has a valid type
        ' and a rerun against the same company adds no second one.
        If Not ManufacturingTests.Records(GetType(Sage.Accounting.ProjectCosting.PCCostItemType), "Title", "LABOUR").Any() Then
            Dim itemType As New Sage.Accounting.ProjectCosting.PCCostItemType With {.Title = "LABOUR"}
            itemType.Update()
        End If
        ' The rows start at row 5 with the status and checksum cells left empty; BAD names the
        ' type NOSUCH, which the company lacks, so row 6 should fail while row 5 posts.
        JobRun.Rows(sh, 5, {Nothing, Nothing, "FIT", "Fitting", "LABOUR", "Hour"}, {Nothing, Nothing, "BAD", "Wrong type", "NOSUCH", "Hour"})
        JobRun.Import()
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Assert.StartsWith("ERROR:", JobRun.Cell(sh, 6, 1))
        ' Single also checks that the import created exactly one FIT item.
        Dim item = ManufacturingTests.Records(GetType(Sage.Accounting.ProjectCosting.PCCostItem), "Code", "FIT").Single()
        Assert.Equal("Fitting", CStr(item.GetField("Description")))
        Assert.Empty(ManufacturingTests.Records(GetType(Sage.Accounting.ProjectCosting.PCCostItem), "Code", "BAD"))

        ' The typed rows are cleared so that whatever the cells hold afterwards comes from the
        ' extract.
        sh.Range("A5:F6").ClearContents()
        JobRun.Extract("Overite All", "OK", "Yes")
        ' The extract's row order is not fixed, so FIT's row is found by its code: if FIT sits at
        ' index 2, its fields are read from row 7.
        Dim codes = Enumerable.Range(5, 5).Select(Function(r) JobRun.Cell(sh, r, 3)).ToList()
        Assert.Equal("Fitting", JobRun.Cell(sh, 5 + codes.IndexOf("FIT"), 4))
        Assert.Equal("LABOUR", JobRun.Cell(sh, 5 + codes.IndexOf("FIT"), 5))
        Assert.Equal("Hour", JobRun.Cell(sh, 5 + codes.IndexOf("FIT"), 6))
        Assert.DoesNotContain("BAD", codes)
    End Sub

    ''' <summary>Cost groups, resources and expense items: import refuses them (as written); extract writes the company's cost groups and expense category items, and no resources.</summary>
    <Theory>
    <InlineData("SAGE200PROJGROUP", "Pg", "PgTitle", "GRP1")>
    <InlineData("SAGE200PROJEXPITEM", "Px", "PxCode", "MILES")>
    <InlineData("SAGE200PROJRES", "Pr", "PrTitle", "")>
    Public Sub ProjectListsExtractOnly(ByVal typeCode As String, ByVal prefix As String, ByVal codeTag As String, ByVal expected As String)
        Dim sh = JobRun.Template("Sage200 Projects.xls", "Projects", typeCode, prefix & "Posted", prefix & "CRC", codeTag, prefix & "Description")
        ' The GRP1 cost group and the MILES expense item are seeded only when missing, so the
        ' group and expense extracts have a known code to write.
        If Not ManufacturingTests.Records(GetType(Sage.Accounting.ProjectCosting.PCCostGroup), "Title", "GRP1").Any() Then
            Dim g As New Sage.Accounting.ProjectCosting.PCCostGroup
            g.SetField("Code", "GRP1")
            g.SetField("Title", "GRP1")
            g.SetField("Description", "Group one")
            g.Update()
        End If
        If Not ManufacturingTests.Records(GetType(Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem), "Code", "MILES").Any() Then
            Dim x As New Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem With {.Code = "MILES", .Description = "Mileage"}
            x.Update()
        End If
        JobRun.Rows(sh, 5, {Nothing, Nothing, "NEW1", "Not imported"})
        Dim seen = JobRun.Import()
        ' The refusal leaves the status cell empty, so nothing was posted.
        Assert.Contains(seen, Function(m) m.Contains("At present this data cannot be imported"))
        Assert.Equal("", JobRun.Cell(sh, 5, 1))

        sh.Range("A5:D5").ClearContents()
        JobRun.Extract("Overite All", "OK", "Yes")
        ' For resources the expected value is blank, since the extract writes none of them.
        Assert.Equal(expected, JobRun.Cell(sh, 5, 3))
    End Sub
End Class
