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
End Class
