Imports Xunit
Imports PostTrans200obj

''' <summary>Master-data templates: rows of a template sheet imported into the company (behind the Import button's licence check) and the company's records extracted back to the sheet.</summary>
Public Class MasterDataTests

    ''' <summary>Opens a sheet of a fresh copy of an example workbook, its settings naming the stand-in's company (as the company selection writes them).</summary>
    Friend Shared Function OpenSheet(workbook As String, sheet As String) As Excel.Worksheet
        Dim copy = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xls")
        IO.File.Copy(IO.Path.Combine(EngineHost.WorkingDirectory, "Examples", workbook), copy)
        Dim wb = EngineHost.Open(copy)
        CType(CType(wb.Sheets("PostTransSettings"), Excel.Worksheet).Range("A14"), Excel.Range).Value = "HARB01"
        Dim ws As Excel.Worksheet = wb.Sheets(sheet)
        ws.Activate()
        Return ws
    End Function

    ''' <summary>The steps of PostTrans.ButtonImport that follow its licence check: Sage200Top.DoImportData on the active template sheet.</summary>
    Friend Shared Function ImportSheet(ParamArray answers As String()) As List(Of String)
        Using d As New DialogAnswers(answers)
            Assert.True(excelHelper.ExcelInitialise200(EngineHost.Addin, EngineHost.App))
            Try
                Assert.True(templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton))
                templateStructure.RowCurrentSetDefaultForImport()
                templateStructure.warnAboutDeletionReset()
                Assert.True(templateStructControl.connectToAccountsIfNeedBe(templateStructControl.GetMultiCompanyCode(0), False))
                Call New Sage200Top().DoImportData()
            Finally
                templateStructControl.doneJob(zStructureControl.doneJobTypes.actionOnImportButton)
            End Try
            Return d.Seen
        End Using
    End Function

    ''' <summary>Presses the add-in's Extract button.</summary>
    Friend Shared Function Extract(ParamArray answers As String()) As List(Of String)
        Using d As New DialogAnswers(answers)
            Assert.True(EngineHost.Addin.ClickControl("Extract"))
            Return d.Seen
        End Using
    End Function

    Friend Shared Function Cell(ws As Excel.Worksheet, row As Integer, col As Integer) As String
        Return CStr(CType(ws.Cells(row, col), Excel.Range).Text)
    End Function

    Friend Shared Sub SetRow(ws As Excel.Worksheet, row As Integer, firstCol As Integer, ParamArray values As String())
        For i = 0 To values.Length - 1
            CType(ws.Cells(row, firstCol + i), Excel.Range).Value = values(i)
        Next
    End Sub

    Private Shared Function Nominal(code As String) As Sage.Accounting.NominalLedger.NominalCode
        Return Sage.Accounting.NominalLedger.NominalCodeFactory.Factory.Fetch(Sage.Accounting.Common.NominalSpecificationFactory.Factory.CreateNew(code, "", ""))
    End Function

    ''' <summary>Nominal import: a renamed account updated, a new one created, an over-long code reported in the status column; on the next import the two done rows are skipped through their checksums.</summary>
    <Fact>
    Public Sub NominalImportAddsUpdatesReportsAWrongRowAndSkipsUnchangedRows()
        Dim ws = OpenSheet("Sage200 Nominal.xls", "Nominal")
        SetRow(ws, 5, 3, "4010", "", "", "Sales - Consulting", "P")  ' an account of the company, renamed
        SetRow(ws, 6, 3, "4020", "", "", "Sales - Repairs", "P")     ' a new account
        SetRow(ws, 7, 3, "401234567", "", "", "Too long", "P")      ' code longer than its 8 characters
        Dim seen = ImportSheet("OK")
        Assert.Equal({"UPDATED", "POSTED"}, {Cell(ws, 5, 1), Cell(ws, 6, 1)})
        Assert.StartsWith("ERROR:Nominal code cannot not be longer than 8", Cell(ws, 7, 1))
        Assert.Equal("Sales - Consulting", Nominal("4010").Fields("Name").Value)
        Assert.Equal("Sales - Repairs", Nominal("4020").Fields("Name").Value)
        Assert.Null(Nominal("401234567"))
        Assert.StartsWith("_01", Cell(ws, 6, 2))

        SetRow(ws, 7, 3, "4030")  ' the wrong row put right
        seen = ImportSheet("OK")
        Assert.Contains(seen, Function(s) s.Contains("Imported 1 new, 0 updated"))
        Assert.Equal({"", "", "POSTED"}, {Cell(ws, 5, 1), Cell(ws, 6, 1), Cell(ws, 7, 1)})
    End Sub

    ''' <summary>Nominal extract (Extract button): every account of the company written with its checksum, so importing the unchanged sheet changes nothing.</summary>
    <Fact>
    Public Sub NominalExtractWritesTheAccountsWithChecksumsThatReimportUnchanged()
        Dim ws = OpenSheet("Sage200 Nominal.xls", "Nominal")
        Dim seen = Extract("OK")
        Dim count = CInt(Text.RegularExpressions.Regex.Match(String.Join(" ", seen), "Read (\d+), written \1 records").Groups(1).Value)
        Assert.True(count >= 13)
        Assert.Equal("Debtors Control Account", Cell(ws, 6, 6))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", Cell(ws, r, 2)))
        Assert.Equal("", Cell(ws, 5 + count, 3))

        seen = ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub

    ''' <summary>The Cost Centres sheet of the nominal example, or the same sheet made a departments template (its A1 type and tag names).</summary>
    Private Shared Function CodeAndNameSheet(typeCode As String) As Excel.Worksheet
        Dim ws = OpenSheet("Sage200 Nominal.xls", "Cost Centres")
        If typeCode = "SAGE200DEPART" Then
            Dim c = CType(ws.Range("A1"), Excel.Range).Comment
            c.Text(c.Text().Replace("SAGE200COSTCENTRE", typeCode))
            SetRow(ws, 1, 1, "DpPosted", "DpCRC", "DpCode", "DpName")
        End If
        Return ws
    End Function

    Private Shared Function CodeName(typeCode As String, code As String) As String
        Dim r As Object = If(typeCode = "SAGE200DEPART",
            CObj(Sage.Accounting.SystemManager.DepartmentFactory.Factory.FetchWithDepartmentCode(code)),
            Sage.Accounting.SystemManager.CostCentreFactory.Factory.FetchWithCostCentreCode(code))
        Return If(r Is Nothing, Nothing, CStr(r.Name))
    End Function

    ''' <summary>Cost centre and department import (ImportCommon.ImportRow): an existing code renamed, a new one created, an over-long code reported; the next import skips the done rows through their checksums.</summary>
    <Theory>
    <InlineData("SAGE200COSTCENTRE", "ADM")>
    <InlineData("SAGE200DEPART", "SAL")>
    Public Sub CodeAndNameImportAddsUpdatesReportsAWrongRowAndSkipsUnchangedRows(typeCode As String, existing As String)
        Dim ws = CodeAndNameSheet(typeCode)
        SetRow(ws, 5, 3, existing, "Renamed " & existing)
        SetRow(ws, 6, 3, "NTH", "North")
        SetRow(ws, 7, 3, "LONG", "Too long")
        Dim seen = ImportSheet("OK")
        Assert.Contains(seen, Function(s) s.Contains("Code cannot not be longer than 3"))
        Assert.Equal({"UPDATED", "POSTED", "ERROR:Code cannot not be longer than 3"}, {Cell(ws, 5, 1), Cell(ws, 6, 1), Cell(ws, 7, 1)})
        Assert.Equal({"Renamed " & existing, "North", Nothing}, {CodeName(typeCode, existing), CodeName(typeCode, "NTH"), CodeName(typeCode, "LONG")})

        SetRow(ws, 7, 3, "STH", "South")
        seen = ImportSheet("OK")
        Assert.Contains(seen, Function(s) s.Contains("Imported 1 new, 0 updated"))
        Assert.Equal("South", CodeName(typeCode, "STH"))
    End Sub

    ''' <summary>Cost centre and department extract (Extract button, "Overwrite all" in its criteria dialog): every coded record written with its checksum, so importing the unchanged sheet changes nothing.</summary>
    <Theory>
    <InlineData("SAGE200COSTCENTRE", "Production")>
    <InlineData("SAGE200DEPART", "Sales")>
    Public Sub CodeAndNameExtractWritesTheRecordsWithChecksumsThatReimportUnchanged(typeCode As String, seeded As String)
        Dim ws = CodeAndNameSheet(typeCode)
        Dim seen = Extract("Overite All", "OK")
        Assert.Contains(seen, Function(s) s.StartsWith("Extract Data"))
        Dim count = CInt(Text.RegularExpressions.Regex.Match(String.Join(" ", seen), "Read (\d+), written \1 records").Groups(1).Value)
        Assert.Contains(seeded, Enumerable.Range(5, count).Select(Function(r) Cell(ws, r, 4)))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", Cell(ws, r, 2)))

        seen = ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub
End Class
