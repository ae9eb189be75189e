Imports Xunit
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials

Public Class BomVersionAndLineTests
    Private Shared Function Bills(ByVal reference As String) As List(Of BomRecord)
        Return ManufacturingTests.Records(GetType(BomRecord), "Reference", reference).Cast(Of BomRecord)().OrderBy(Function(b) Val(CStr(b.BomVersion))).ToList()
    End Function

    Private Shared Function Statuses(ByVal reference As String) As String
        Return String.Join(",", Bills(reference).Select(Function(b) CType(b.BomVersionStatus, BomVersionStatus).ToString()))
    End Function

    ''' <summary>Switches the company's BOM version control on for the length of a test.</summary>
    Private Shared Sub VersionControl(ByVal isOn As Boolean)
        Dim settings = Factories.BomSettingFactory.Factory.Fetch()
        settings.UseVersionControl = isOn
        settings.Update()
    End Sub

    ''' <summary>A re-import skips the row whose checksum is unchanged (the user is told why, and Sage keeps its value); a changed row updates the bill.</summary>
    <Fact>
    Public Sub BomUnchangedRowSkippedChangedRowUpdated()
        Dim sh = JobRun.Sheet("Sage200 Manufacturing.xls", "BOM")
        ManufacturingTests.StockItems("ASSY1300")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1300", "Door", ""})
        JobRun.Import()
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Dim bom = Bills("ASSY1300").Single()
        bom.Description = "Changed in Sage"
        bom.Update()

        Dim seen = JobRun.Import("OK", "No")
        Assert.Contains(seen, Function(m) m.Contains("nothing has changed"))
        Assert.Equal("Changed in Sage", Bills("ASSY1300").Single().Description)

        sh.Cells(5, 5).Value = "Door frame"
        JobRun.Import()
        Assert.Equal("UPDATED", JobRun.Cell(sh, 5, 1))
        Assert.Equal("Door frame", Bills("ASSY1300").Single().Description)
    End Sub

    ''' <summary>With version control on, a new bill is version 1 (written back to SbVersion); SbCommand C makes a new version and activates it, A activates a version (the active one becomes obsolete), R retires one.</summary>
    <Fact>
    Public Sub BomVersionCommands()
        Dim sh = JobRun.Sheet("Sage200 Manufacturing.xls", "BOM")
        ManufacturingTests.StockItems("ASSY1301")
        VersionControl(True)
        Try
            JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1301", "Gate", ""})
            JobRun.Import()
            Assert.StartsWith("POSTED", JobRun.Cell(sh, 5, 1))
            Assert.Equal("N_1", JobRun.Cell(sh, 5, 6))

            sh.Cells(5, 3).Value = "C"
            JobRun.Import()
            Assert.Equal("N_2", JobRun.Cell(sh, 5, 6))
            Assert.Equal("None,Active", Statuses("ASSY1301"))

            JobRun.Rows(sh, 6, {Nothing, Nothing, "A", "ASSY1301", "Gate", "N_1"}, {Nothing, Nothing, "R", "ASSY1301", "Gate", "O_2"})
            JobRun.Import()
            Assert.Equal("A_1", JobRun.Cell(sh, 6, 6))
            Assert.Equal("Active,Retired", Statuses("ASSY1301"))
        Finally
            VersionControl(False)
        End Try
    End Sub

    Private Shared Function ItemSheet() As Excel.Worksheet
        Return JobRun.Template("Sage200 Manufacturing.xls", "BOM", "SAGE200MANBOMITEM", "SiPosted", "SiCRC", "SiCommand", "SiParent", "SiSeq", "SiType", "SiCode", "SiQty", "SiLineID")
    End Function

    Private Shared Sub RegisterOperation(ByVal reference As String)
        If Not ManufacturingTests.Records(GetType(Operations.Operation), "Reference", reference).Any() Then
            Dim op As New Operations.Operation With {.Reference = reference, .Description = "Cut " & reference, .QuantityPerRun = 1}
            op.Update()
        End If
    End Sub

    Private Shared Function Package(ByVal reference As String) As Object
        Return Bills(reference).Single().BuildPackageSelector.DefaultBuildPackage
    End Function

    ''' <summary>An operation line imports into the bill (a copy of the register's operation); each new line's ID is written back, and a row carrying a line ID updates that line instead of adding one.</summary>
    <Fact>
    Public Sub BomItemOperationLineAndUpdateById()
        Dim sh = ItemSheet()
        ManufacturingTests.StockItems("ASSY1310", "COMP1310")
        RegisterOperation("OP1310")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1310", 10, "CO", "COMP1310", 2}, {Nothing, Nothing, "", "ASSY1310", 20, "OP", "OP1310", 5})
        JobRun.Import()
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Assert.Equal("POSTED", JobRun.Cell(sh, 6, 1))
        Dim comp As BomComponentLine = CType(Package("ASSY1310").BomComponentLineCollection, IEnumerable).Cast(Of BomComponentLine)().Single()
        Dim op As BomOperationLine = CType(Package("ASSY1310").BomOperationLineCollection, IEnumerable).Cast(Of BomOperationLine)().Single()
        Assert.NotEqual(0L, CLng(comp.BomComponentLineID))
        Assert.Equal("C" & CLng(comp.BomComponentLineID), JobRun.Cell(sh, 5, 9))
        Assert.Equal("O" & CLng(op.BomOperationLineID), JobRun.Cell(sh, 6, 9))
        Dim bomOp As Operations.Operation = op.BomOperationObject
        Assert.Equal("OP1310", CStr(bomOp.Reference))
        Assert.Equal(5, CInt(bomOp.QuantityPerRun))

        sh.Cells(5, 8).Value = 7
        JobRun.Import()
        Assert.Equal("UPDATED", JobRun.Cell(sh, 5, 1))
        comp = CType(Package("ASSY1310").BomComponentLineCollection, IEnumerable).Cast(Of BomComponentLine)().Single()
        Assert.Equal(7, CInt(comp.Quantity))
        Assert.Equal("C" & CLng(comp.BomComponentLineID), JobRun.Cell(sh, 5, 9))
    End Sub

    ''' <summary>Extract (criteria dialog) writes each operation's resources under their operation; re-importing the extracted sheet changes nothing, an edited row updates its resource (the operation column holds code and name).</summary>
    <Fact>
    Public Sub OperationResourceExtractAndReimport()
        Dim sh = JobRun.Template("Sage200 Manufacturing.xls", "BOM", "SAGE200MANOPREGRES", "MrPosted", "MrCRC", "MrID", "MrOperation", "MrType", "MrResource", "MrDescription")
        RegisterOperation("OPR1320")
        If Not ManufacturingTests.Records(GetType(Labour.LabourResource), "Reference", "LABR1320").Any() Then
            Dim lab As New Labour.LabourResource
            lab.SetField("Reference", "LABR1320")
            lab.SetField("Description", "Fitter")
            lab.Update()
        End If
        JobRun.Rows(sh, 5, {Nothing, Nothing, Nothing, "OPR1320", "0", "LABR1320", ""})
        JobRun.Import()
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Dim count = Sage.ObjectStore.Store.Current.Rows(GetType(Operations.OperationResource)).Count

        sh.Range("A5:G5").ClearContents()
        Dim seen = JobRun.Extract("Overite All", "OK", "Yes")
        Assert.Contains(seen, Function(m) m.StartsWith("Extract"))
        Dim row = Enumerable.Range(5, 10).Single(Function(r) JobRun.Cell(sh, r, 4).StartsWith("OPR1320"))
        Assert.Equal("OPR1320, Cut OPR1320|0,Labour|LABR1320|Fitter", JobRun.Cell(sh, row, 4) & "|" & JobRun.Cell(sh, row, 5) & "|" & JobRun.Cell(sh, row, 6) & "|" & JobRun.Cell(sh, row, 7))

        seen = JobRun.Import("OK", "No")
        Assert.Contains(seen, Function(m) m.Contains("nothing has changed"))
        Assert.Equal(count, Sage.ObjectStore.Store.Current.Rows(GetType(Operations.OperationResource)).Count)

        sh.Cells(row, 7).Value = "Senior fitter"
        JobRun.Import()
        Assert.Equal("UPDATED", JobRun.Cell(sh, row, 1))
        Assert.Equal(count, Sage.ObjectStore.Store.Current.Rows(GetType(Operations.OperationResource)).Count)
        Assert.Equal("Senior fitter", ManufacturingTests.Records(GetType(Operations.OperationResource), "Reference", "LABR1320").Cast(Of Operations.OperationResource)().Single().Description)
    End Sub

    ''' <summary>With version control on, Extract asks for the versions too (stock criteria, then BOM version criteria: highest version by default) and writes code and version; re-importing the extracted sheet changes nothing.</summary>
    <Fact>
    Public Sub BomVersionExtractAndReimport()
        Dim sh = JobRun.Sheet("Sage200 Manufacturing.xls", "BOM")
        ManufacturingTests.StockItems("ASSY1330")
        VersionControl(True)
        Try
            JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1330", "Hinge", ""})
            JobRun.Import()
            sh.Cells(5, 3).Value = "C"
            JobRun.Import()
            Assert.Equal("None,Active", Statuses("ASSY1330"))

            sh.Range("A5:F6").ClearContents()
            Dim seen = JobRun.Extract("Overwrite All", "OK", "Yes")
            Assert.Contains(seen, Function(m) m.StartsWith("Extract BOM Version"))
            Dim rows = Enumerable.Range(5, 10).Select(Function(r) JobRun.Cell(sh, r, 4) & "|" & JobRun.Cell(sh, r, 5) & "|" & JobRun.Cell(sh, r, 6)).ToList()
            Assert.Contains("ASSY1330|Hinge|A_2", rows)
            Assert.Single(rows, Function(r) r.StartsWith("ASSY1330|"))

            seen = JobRun.Import("OK", "No")
            Assert.Contains(seen, Function(m) m.Contains("nothing has changed"))
            Assert.Equal("None,Active", Statuses("ASSY1330"))
        Finally
            VersionControl(False)
        End Try
    End Sub

    ''' <summary>Extract (stock criteria dialog) writes a bill's operation lines with their IDs; re-importing the extracted sheet changes nothing, and an edited operation row updates its line.</summary>
    <Fact>
    Public Sub BomItemOperationLineExtractAndReimport()
        Dim sh = ItemSheet()
        ManufacturingTests.StockItems("ASSY1340", "COMP1340")
        Dim item = ManufacturingTests.Records(GetType(Sage.Accounting.Stock.StockItem), "Code", "ASSY1340").Single()
        item.SetField("BOMItemType", Sage.Accounting.Stock.BOMItemTypeEnum.BuiltInHouse)
        item.Update()
        RegisterOperation("OP1340")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1340", 10, "CO", "COMP1340", 2}, {Nothing, Nothing, "", "ASSY1340", 20, "OP", "OP1340", 5})
        JobRun.Import()

        sh.Range("A5:I6").ClearContents()
        JobRun.Extract("Overwrite All", "OK", "Yes")
        Dim op As BomOperationLine = CType(Package("ASSY1340").BomOperationLineCollection, IEnumerable).Cast(Of BomOperationLine)().Single()
        Dim row = Enumerable.Range(5, 10).Single(Function(r) JobRun.Cell(sh, r, 4).StartsWith("ASSY1340") AndAlso JobRun.Cell(sh, r, 6).StartsWith("OP"))
        Assert.Equal("ASSY1340,Item ASSY1340|OP,Operation|OP1340|5|O" & CLng(op.BomOperationLineID), String.Join("|", {4, 6, 7, 8, 9}.Select(Function(c) JobRun.Cell(sh, row, c))))

        Dim seen = JobRun.Import("OK", "No")
        Assert.Contains(seen, Function(m) m.Contains("nothing has changed"))
        Assert.Equal(2, CType(Package("ASSY1340").BomComponentLineCollection, IEnumerable).Cast(Of Object)().Count() + CType(Package("ASSY1340").BomOperationLineCollection, IEnumerable).Cast(Of Object)().Count())

        sh.Cells(row, 8).Value = 9
        JobRun.Import()
        Assert.Equal("UPDATED", JobRun.Cell(sh, row, 1))
        op = CType(Package("ASSY1340").BomOperationLineCollection, IEnumerable).Cast(Of BomOperationLine)().Single()
        Assert.Equal(9, CInt(CType(op.BomOperationObject, Operations.Operation).QuantityPerRun))
    End Sub

    ''' <summary>SbCommand X deletes the bill of its row (after the deletion warning); the other rows go through.</summary>
    <Fact>
    Public Sub BomDeleteByCommand()
        Dim sh = JobRun.Sheet("Sage200 Manufacturing.xls", "BOM")
        ManufacturingTests.StockItems("ASSY1350", "ASSY1351")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1350", "Shelf", ""}, {Nothing, Nothing, "", "ASSY1351", "Rail", ""})
        JobRun.Import()
        Assert.Single(Bills("ASSY1350"))

        sh.Cells(5, 3).Value = "X"
        sh.Cells(6, 5).Value = "Long rail"
        Dim seen = JobRun.Import("OK", "Yes")
        Assert.Contains(seen, Function(m) m.Contains("You have opted to delete records"))
        Assert.Empty(Bills("ASSY1350"))
        Assert.Equal("Long rail", Bills("ASSY1351").Single().Description)
    End Sub

    ''' <summary>SiCommand X deletes the line of its row's ID from the bill (after the deletion warning); the bill's other lines stay.</summary>
    <Fact>
    Public Sub BomItemLineDeleteByCommand()
        Dim sh = ItemSheet()
        ManufacturingTests.StockItems("ASSY1360", "COMP1360", "COMP1361")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1360", 10, "CO", "COMP1360", 1}, {Nothing, Nothing, "", "ASSY1360", 20, "CO", "COMP1361", 1})
        JobRun.Import()
        Assert.StartsWith("C", JobRun.Cell(sh, 5, 9))

        sh.Cells(5, 3).Value = "X"
        Dim seen = JobRun.Import("OK", "Yes")
        Assert.Contains(seen, Function(m) m.Contains("You have opted to delete records"))
        Dim codes = CType(Package("ASSY1360").BomComponentLineCollection, IEnumerable).Cast(Of BomComponentLine)().Select(Function(l) l.StockCode).ToList()
        Assert.Equal({"COMP1361"}, codes)
    End Sub

    ''' <summary>A line with an unknown stock code is reported on its row; the bill keeps the lines before it and the import stops there (as the code is written).</summary>
    <Fact>
    Public Sub BomItemWrongLineReported()
        Dim sh = ItemSheet()
        ManufacturingTests.StockItems("ASSY1361", "COMP1362", "COMP1363")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1361", 10, "CO", "COMP1362", 1}, {Nothing, Nothing, "", "ASSY1361", 20, "CO", "NOSUCH13", 1}, {Nothing, Nothing, "", "ASSY1361", 30, "CO", "COMP1363", 1})
        JobRun.Import()
        Assert.Equal("POSTED|ERROR|", String.Join("|", {5, 6, 7}.Select(Function(r) JobRun.Cell(sh, r, 1).Split(":"c)(0))))
        Assert.Contains("NOSUCH13", JobRun.Cell(sh, 6, 1))
        Dim codes = CType(Package("ASSY1361").BomComponentLineCollection, IEnumerable).Cast(Of BomComponentLine)().Select(Function(l) l.StockCode).ToList()
        Assert.Equal({"COMP1362"}, codes)
    End Sub

    ''' <summary>With version control on, BOM item rows build version 1 of a new bill (written back to SiVersion) whose rows then update it; SiCommand C on the bill's first row makes a new version from the sheet's lines and activates it.</summary>
    <Fact>
    Public Sub BomItemNewVersionCommand()
        Dim sh = JobRun.Template("Sage200 Manufacturing.xls", "BOM", "SAGE200MANBOMITEM", "SiPosted", "SiCRC", "SiCommand", "SiParent", "SiSeq", "SiType", "SiCode", "SiQty", "SiLineID", "SiVersion")
        ManufacturingTests.StockItems("ASSY1370", "COMP1370", "COMP1371")
        VersionControl(True)
        Try
            JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1370", 10, "CO", "COMP1370", 1}, {Nothing, Nothing, "", "ASSY1370", 20, "CO", "COMP1371", 2})
            JobRun.Import()
            Assert.Equal("POSTED|POSTED|N_1|N_1", JobRun.Cell(sh, 5, 1) & "|" & JobRun.Cell(sh, 6, 1) & "|" & JobRun.Cell(sh, 5, 10) & "|" & JobRun.Cell(sh, 6, 10))

            sh.Cells(6, 8).Value = 3
            JobRun.Import()
            Assert.Equal("UPDATED", JobRun.Cell(sh, 6, 1))
            Dim v1 = Bills("ASSY1370").Single().BuildPackageSelector.DefaultBuildPackage
            Assert.Equal(3, CInt(CType(v1.BomComponentLineCollection, IEnumerable).Cast(Of BomComponentLine)().Single(Function(l) l.StockCode = "COMP1371").Quantity))

            sh.Cells(5, 3).Value = "C"
            JobRun.Import()
            Assert.Equal("None,Active", Statuses("ASSY1370"))
            Dim v2 = Bills("ASSY1370")(1).BuildPackageSelector.DefaultBuildPackage
            Assert.Equal({"COMP1370", "COMP1371"}, CType(v2.BomComponentLineCollection, IEnumerable).Cast(Of BomComponentLine)().Select(Function(l) l.StockCode))
        Finally
            VersionControl(False)
        End Try
    End Sub

    ''' <summary>A comment row (OC, no operation behind it) with a blank quantity imports as a comment line of the bill's operations, next to a component row.</summary>
    <Fact>
    Public Sub BomItemCommentLineImports()
        Dim sh = ItemSheet()
        ManufacturingTests.StockItems("ASSY1380", "COMP1380")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1380", 10, "CO", "COMP1380", 1}, {Nothing, Nothing, "", "ASSY1380", 20, "OC", "Check the hinges", ""})
        JobRun.Import()
        Assert.DoesNotContain("ERROR", JobRun.Cell(sh, 6, 1))
        Dim op As BomOperationLine = CType(Package("ASSY1380").BomOperationLineCollection, IEnumerable).Cast(Of BomOperationLine)().Single()
        Assert.Equal("Check the hinges", op.CommentText)
    End Sub

    ''' <summary>With version control on, a row whose SbCommand C made and activated a new version goes on to the next row: its bill is imported too.</summary>
    <Fact>
    Public Sub BomNewVersionRowLetsTheNextRowImport()
        Dim sh = JobRun.Sheet("Sage200 Manufacturing.xls", "BOM")
        ManufacturingTests.StockItems("ASSY1390", "ASSY1391")
        VersionControl(True)
        Try
            JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY1390", "Frame", ""})
            JobRun.Import()
            sh.Cells(5, 3).Value = "C"
            JobRun.Rows(sh, 6, {Nothing, Nothing, "", "ASSY1391", "Panel", ""})
            JobRun.Import()
            Assert.Equal("None,Active", Statuses("ASSY1390"))
            Assert.StartsWith("POSTED", JobRun.Cell(sh, 6, 1))
            Assert.Single(Bills("ASSY1391"))
        Finally
            VersionControl(False)
        End Try
    End Sub
End Class
