Imports Xunit
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials

Public Class Manufacturing2Tests
    Private Shared Function Bills(ByVal reference As String) As List(Of BomRecord)
        Return ManufacturingTests.Records(GetType(BomRecord), "Reference", reference).Cast(Of BomRecord)().OrderBy(Function(b) Val(CStr(b.BomVersion))).ToList()
    End Function

    Private Shared Function Statuses(ByVal reference As String) As String
        Return String.Join(",", Bills(reference).Select(Function(b) CType(b.BomVersionStatus, BomVersionStatus).ToString()))
    End Function

    ''' <summary>Switches the company's BOM version control on for the length of a test.</summary>
    Private Shared Function VersionControl(ByVal isOn As Boolean) As Boolean
        Dim settings = Factories.BomSettingFactory.Factory.Fetch()
        settings.UseVersionControl = isOn
        settings.Update()
        Return isOn
    End Function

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
End Class
