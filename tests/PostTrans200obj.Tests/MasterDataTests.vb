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
        Dim err = "", readOnlyCompany = False
        Assert.True(acc.OpenDatabase("HARB01", err, readOnlyCompany)) ' the company the settings name, open for the test's own reads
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
        Assert.Contains("0030", Enumerable.Range(5, count).Select(Function(r) Cell(ws, r, 3)))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", Cell(ws, r, 2)))
        Assert.Equal("", Cell(ws, 5 + count, 3))

        seen = ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub

    ''' <summary>Nominal extract with the range "4000 TO 4999" in the filter row of the code column: the accounts in the range written, and an account with a letter code passed over without ending the extract.</summary>
    <Fact>
    Public Sub NominalExtractRangeFilterWritesTheAccountsInTheRange()
        Dim ws = OpenSheet("Sage200 Nominal.xls", "Nominal")
        SetRow(ws, 5, 3, "SUSP", "", "", "Suspense", "P")
        ImportSheet("OK")
        SetRow(ws, 2, 3, "4000 TO 4999")
        Assert.Contains(Extract("OK"), Function(s) s.Contains(" written "))
        Dim codes = Enumerable.Range(5, 40).Select(Function(r) Cell(ws, r, 3)).TakeWhile(Function(c) c <> "").ToList()
        Assert.Contains("4000", codes)
        Assert.All(codes, Sub(c) Assert.InRange(CInt(c), 4000, 4999))
    End Sub

    ''' <summary>
    ''' Nominal extract into a template the add-in makes (Clear on a blank sheet, Nominal chosen) and the user saves
    ''' and opens again: the code column, a text tag's, keeps the seeded code 0030 as text.
    ''' </summary>
    <Fact>
    Public Sub NominalExtractIntoANewSavedTemplateKeepsLeadingZeros()
        Dim ws = SheetJobsTests.NewTemplate("SAGE200NOM")
        Dim wb = CType(ws.Parent, Excel.Workbook)
        Dim name = ws.Name, file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xls")
        CType(CType(wb.Sheets("PostTransSettings"), Excel.Worksheet).Range("A14"), Excel.Range).Value = "HARB01"
        wb.SaveAs(file)
        wb.Close(False)
        ws = EngineHost.Open(file).Sheets(name)
        ws.Activate()
        Dim col = Enumerable.Range(1, 20).First(Function(c) Cell(ws, 1, c) = "NmCode")
        Extract("OK")
        Assert.Contains("0030", Enumerable.Range(5, 40).Select(Function(r) Cell(ws, r, col)))
        ws.Parent.Close(False)
    End Sub

    ''' <summary>The Cost Centres sheet of the nominal example made a template of the type: its A1 type and the type's status, checksum, key and description tags.</summary>
    Private Shared Function CodeAndDescriptionSheet(typeCode As String, tags As String) As Excel.Worksheet
        Dim ws = OpenSheet("Sage200 Nominal.xls", "Cost Centres")
        Dim c = CType(ws.Range("A1"), Excel.Range).Comment
        c.Text(c.Text().Replace("SAGE200COSTCENTRE", typeCode))
        SetRow(ws, 1, 1, tags.Split(","c))
        Return ws
    End Function

    ''' <summary>Records of the simple code-and-description types, by the collection their extract reads.</summary>
    Private Shared Function Descriptions(typeCode As String) As Dictionary(Of String, String)
        Dim records As IEnumerable, key = "Code", desc = "Description"
        Select Case typeCode
            Case "SAGE200COSTCENTRE" : records = New Sage.Accounting.SystemManager.CostCentres : desc = "Name"
            Case "SAGE200DEPART" : records = New Sage.Accounting.SystemManager.Departments : desc = "Name"
            Case "SAGE200NOMREPCAT" : records = New Sage.Accounting.NominalLedger.NominalCategories
            Case "SAGE200STKLOC" : records = New Sage.Accounting.Stock.Warehouses : key = "Name"
            Case "SAGE200PRICEBAND" : records = New Sage.Accounting.PriceBook.PriceBands : key = "Name"
            Case Else : records = New Sage.Accounting.Stock.ProductGroups
        End Select
        Dim d As New Dictionary(Of String, String)
        For Each r As Object In records
            d(CStr(r.Fields(key).Value)) = CStr(r.Fields(desc).Value)
        Next
        Return d
    End Function

    ''' <summary>Import of the code-and-description types: new records created, an over-long code reported in the status column; on the next import a changed row is updated, an unchanged one skipped through its checksum, the put-right row created.</summary>
    <Theory>
    <InlineData("SAGE200COSTCENTRE", "CcPosted,CcCRC,CcCode,CcName")>
    <InlineData("SAGE200DEPART", "DpPosted,DpCRC,DpCode,DpName")>
    <InlineData("SAGE200NOMREPCAT", "RcPosted,RcCRC,RcCode,RcDescription")>
    <InlineData("SAGE200STKLOC", "LcPosted,LcCRC,LcName,LcDescription")>
    <InlineData("SAGE200PRICEBAND", "PbPosted,PbCRC,PbName,PbDescription")>
    <InlineData("SAGE200STKPRDGRP", "SgPosted,SgCRC,SgCode,SgDescription")>
    Public Sub CodeAndDescriptionImportAddsUpdatesReportsAWrongRowAndSkipsUnchangedRows(typeCode As String, tags As String)
        Dim ws = CodeAndDescriptionSheet(typeCode, tags)
        SetRow(ws, 5, 3, "Q1", "First")
        SetRow(ws, 6, 3, "Q2", "Second")
        SetRow(ws, 7, 3, New String("L"c, 40), "Too long")
        Dim seen = ImportSheet("OK", "Yes")
        Assert.Equal({"POSTED", "POSTED"}, {Cell(ws, 5, 1), Cell(ws, 6, 1)})
        Assert.Matches("^ERROR:.*cannot not be longer than \d+$", Cell(ws, 7, 1))

        SetRow(ws, 5, 4, "First renamed")
        SetRow(ws, 7, 3, "Q3")
        seen = ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(s) s.Contains("Imported 1 new, 1 updated"))
        Assert.Equal({"UPDATED", "", "POSTED"}, {Cell(ws, 5, 1), Cell(ws, 6, 1), Cell(ws, 7, 1)})
        Dim d = Descriptions(typeCode)
        Assert.Equal({"First renamed", "Second", "Too long"}, {d("Q1"), d("Q2"), d("Q3")})
        Assert.False(d.ContainsKey(New String("L"c, 40)))
    End Sub

    ''' <summary>Extract of the code-and-description types (Extract button, "Overwrite all" in its criteria dialog): the company's records written with their checksums, so importing the unchanged sheet changes nothing.</summary>
    <Theory>
    <InlineData("SAGE200COSTCENTRE", "CcPosted,CcCRC,CcCode,CcName")>
    <InlineData("SAGE200DEPART", "DpPosted,DpCRC,DpCode,DpName")>
    <InlineData("SAGE200NOMREPCAT", "RcPosted,RcCRC,RcCode,RcDescription")>
    <InlineData("SAGE200STKLOC", "LcPosted,LcCRC,LcName,LcDescription")>
    <InlineData("SAGE200PRICEBAND", "PbPosted,PbCRC,PbName,PbDescription")>
    <InlineData("SAGE200STKPRDGRP", "SgPosted,SgCRC,SgCode,SgDescription")>
    Public Sub CodeAndDescriptionExtractWritesTheRecordsWithChecksumsThatReimportUnchanged(typeCode As String, tags As String)
        Dim ws = CodeAndDescriptionSheet(typeCode, tags)
        If typeCode = "SAGE200NOMREPCAT" AndAlso Descriptions(typeCode).Count = 0 Then
            Dim cat = Sage.Accounting.NominalLedger.NominalCategoryFactory.Factory.CreateNew()
            cat.Code = "SAL" : cat.Description = "Sales"
            cat.Update()
        ElseIf typeCode = "SAGE200PRICEBAND" AndAlso Descriptions(typeCode).Count = 0 Then
            Dim band As New Sage.Accounting.PriceBook.PriceBand
            band.Name = "TRADE" : band.Fields("Description").Value = "Trade prices"
            band.Update()
        End If
        Dim known = Descriptions(typeCode).First(Function(kv) kv.Key <> "")
        Dim seen = Extract("Overite All", "OK")
        Assert.Contains(seen, Function(s) s.StartsWith("Extract Data"))
        Dim count = CInt(Text.RegularExpressions.Regex.Match(String.Join(" ", seen), "Read (\d+), written \1 records").Groups(1).Value)
        Assert.Contains(known.Key & "=" & known.Value, Enumerable.Range(5, count).Select(Function(r) Cell(ws, r, 3) & "=" & Cell(ws, r, 4)))
        Assert.Equal("", Cell(ws, 5 + count, 3))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", Cell(ws, r, 2)))

        seen = ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub

    ''' <summary>The Customers or Suppliers sheet of the test example (customer contact columns left out: AccountContactTests imports and extracts them).</summary>
    Private Shared Function AccountSheet(sheet As String) As Excel.Worksheet
        Dim ws = OpenSheet("Sage200 A TestSheet.xls", sheet)
        CType(ws.Range("I1:L6"), Excel.Range).ClearContents()
        Return ws
    End Function

    Private Shared Function AccountName(sheet As String, code As String) As String
        Dim accounts As IEnumerable = If(sheet = "Customers", CType(New Sage.Accounting.SalesLedger.Customers, IEnumerable), New Sage.Accounting.PurchaseLedger.Suppliers)
        For Each a As Object In accounts
            If CStr(a.Reference) = code Then Return CStr(a.Name)
        Next
        Return Nothing
    End Function

    ''' <summary>Customer and supplier import: an account renamed (after the code's rename warning), a new account created, an over-long account code reported; the next import skips the done rows through their checksums.</summary>
    <Theory>
    <InlineData("Customers", "ABC001")>
    <InlineData("Suppliers", "SUP001")>
    Public Sub AccountImportAddsUpdatesReportsAWrongRowAndSkipsUnchangedRows(sheet As String, existing As String)
        Dim ws = AccountSheet(sheet)
        SetRow(ws, 5, 3, existing, "Renamed " & existing)
        SetRow(ws, 6, 3, "N" & existing, "New account", "1 New Road", "Hull", "HU1 1AA", "1000")
        SetRow(ws, 7, 3, "TOOLONGCODE", "Too long", "", "", "", "1000")
        Dim seen = ImportSheet("OK", "Yes", "Proceed")
        Assert.Contains(seen, Function(s) s.Contains("is being changed for account '" & existing & "'"))
        Assert.Equal({"UPDATED", "POSTED"}, {Cell(ws, 5, 1), Cell(ws, 6, 1)})
        Assert.Matches("^ERROR:.*8", Cell(ws, 7, 1))
        Assert.Equal({"Renamed " & existing, "New account", Nothing}, {AccountName(sheet, existing), AccountName(sheet, "N" & existing), AccountName(sheet, "TOOLONGCODE")})

        SetRow(ws, 7, 3, "TOOLONG")
        seen = ImportSheet("OK", "Yes", "Proceed")
        Assert.Contains(seen, Function(s) s.Contains("Imported 1 new, 0 updated"))
        Assert.Equal({"", "", "POSTED"}, {Cell(ws, 5, 1), Cell(ws, 6, 1), Cell(ws, 7, 1)})
    End Sub

    ''' <summary>Customer and supplier extract (Extract button, its account criteria dialog answered Extract): the accounts written with their checksums, so importing the unchanged sheet changes nothing.</summary>
    <Theory>
    <InlineData("Customers", "ABC001")>
    <InlineData("Suppliers", "SUP001")>
    Public Sub AccountExtractWritesTheAccountsWithChecksumsThatReimportUnchanged(sheet As String, seeded As String)
        Dim ws = AccountSheet(sheet)
        Dim seen = Extract("Extract", "OK")
        Dim count = CInt(Text.RegularExpressions.Regex.Match(String.Join(" ", seen), "Read (\d+), written \1 records").Groups(1).Value)
        Assert.Contains(seeded, Enumerable.Range(5, count).Select(Function(r) Cell(ws, r, 3)))
        Assert.All(Enumerable.Range(5, count), Sub(r) Assert.StartsWith("_01", Cell(ws, r, 2)))
        Assert.Equal("", Cell(ws, 5 + count, 3))

        seen = ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub
End Class
