Imports Xunit
Imports PostTrans200obj

''' <summary>
''' Runs a template job as the add-in joins it: an import from where the Import button passes the
''' licence check (Sage200Top.DoImportData, template sheet active, company connected), an extract
''' through the Extract button; modal windows are answered.
''' </summary>
Friend NotInheritable Class JobRun
    ''' <summary>Opens the example workbook (fresh copy) and activates a sheet of it.</summary>
    Public Shared Function Sheet(ByVal workbook As String, ByVal sheetName As String) As Excel.Worksheet
        Assert.True(EngineHost.Addin.InitSageObjects(True))
        ' A fresh copy of the example: the one an earlier run left open is closed unsaved.
        For Each open As Excel.Workbook In EngineHost.App.Workbooks.Cast(Of Excel.Workbook)().ToList()
            If open.Name = workbook Then open.Close(False)
        Next
        Dim wb = EngineHost.Open(workbook)
        EngineHost.App.ActivateSheet(sheetName)
        Application.DoEvents()
        ' A set-up sheet's settings rows (the example holds only a few): each setting's type in B, its value (empty = default) in A.
        Dim settingsSheet As Excel.Worksheet = wb.Sheets("PostTransSettings")
        For r = 1 To 140
            If settingsSheet.Cells(r, 2).Value Is Nothing Then settingsSheet.Cells(r, 2).Value = 1
        Next
        ' Connected to the company as the first import or extract on the sheet connects.
        Using picker = CompanyPicker()
            Assert.True(excelHelper.ExcelInitialise200(EngineHost.Addin.HostApplication.ActiveWindow, EngineHost.Addin.ExcelApp))
            Assert.True(templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton))
            Assert.True(templateStructControl.connectToAccountsIfNeedBe(templateStructControl.GetMultiCompanyCode(0), False))
            templateStructControl.doneJob(zStructureControl.doneJobTypes.actionOnImportButton)
        End Using
        Return CType(EngineHost.App.ActiveSheet, Excel.Worksheet)
    End Function

    ''' <summary>Writes rows of values from row <paramref name="firstRow"/> (Nothing leaves a cell empty).</summary>
    Public Shared Sub Rows(ByVal sh As Excel.Worksheet, ByVal firstRow As Integer, ByVal ParamArray rows As Object()())
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                If rows(r)(c) IsNot Nothing Then sh.Cells(firstRow + r, c + 1).Value = rows(r)(c)
            Next
        Next
    End Sub

    ''' <summary>Answers the company selection the first connect of a new workbook shows: picks the first company.</summary>
    Private Shared Sub PickCompany(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms
            Dim pick = TryCast(f, frmCompanySelection)
            If pick IsNot Nothing AndAlso pick.Visible AndAlso pick.CompanyListView.Items.Count > 0 Then
                pick.CompanyListView.Items(0).Selected = True
                pick.SelectCompany()
                Return
            End If
        Next
    End Sub

    Private Shared Function CompanyPicker() As Timer
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, AddressOf PickCompany
        t.Start()
        Return t
    End Function

    ''' <summary>The workbook's first sheet re-made as a template of another type: A1 comment names the type (the sheet's settings kept), row 1 the tags, data from row 5.</summary>
    Public Shared Function Template(ByVal workbook As String, ByVal sheetName As String, ByVal typeCode As String, ByVal ParamArray tags As String()) As Excel.Worksheet
        Dim sh = Sheet(workbook, sheetName)
        Dim comment As String = CStr(sh.Range("A1").Comment.Text())
        sh.Range("A1:Z40").ClearContents()
        sh.Range("A1").Comment.Text(typeCode & comment.Substring(comment.IndexOfAny({ChrW(13), ChrW(10)})))
        For c = 0 To tags.Length - 1
            sh.Cells(1, c + 1).Value = tags(c)
            sh.Cells(4, c + 1).Value = tags(c)
        Next
        Return sh
    End Function

    Public Shared Function Cell(ByVal sh As Excel.Worksheet, ByVal row As Integer, ByVal col As Integer) As String
        Return CStr(If(sh.Cells(row, col).Value, ""))
    End Function

    ''' <summary>What ButtonImport does before and after the licence check, with DoImportData in between.</summary>
    Public Shared Function Import(ByVal ParamArray answers As String()) As List(Of String)
        Dim addin = EngineHost.Addin
        Assert.True(addin.InitSageObjects(True))
        Using d As New DialogAnswers(If(answers.Length = 0, {"OK", "Yes", "Post", "Continue"}, answers)), picker = CompanyPicker()
            SetInhibitEvent(True)
            Try
                Assert.True(excelHelper.ExcelInitialise200(addin.HostApplication.ActiveWindow, addin.ExcelApp))
                Assert.True(templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton))
                templateStructure.RowCurrentSetDefaultForImport()
                templateStructure.warnAboutDeletionReset()
                Assert.True(templateStructControl.connectToAccountsIfNeedBe(templateStructControl.GetMultiCompanyCode(0), False))
                SW_PostAllSilently = a1SheetSettings.GetSettingA1(62, zA1SheetSettings.a1DataTypes.a1boolean, False)
                Dim top As New Sage200Top
                top.DoImportData()
            Finally
                templateStructControl.doneJob(zStructureControl.doneJobTypes.actionOnImportButton)
                SetInhibitEvent(False)
            End Try
            Return d.Seen
        End Using
    End Function

    ''' <summary>Presses Extract as the user does.</summary>
    Public Shared Function Extract(ByVal ParamArray answers As String()) As List(Of String)
        Using d As New DialogAnswers(answers), picker = CompanyPicker()
            Assert.True(EngineHost.Addin.ClickControl("Extract"))
            Application.DoEvents()
            Return d.Seen
        End Using
    End Function
End Class

Public Class ManufacturingTests
    ''' <summary>Stock items of the company the bills are built on (as the stock module holds them).</summary>
    Friend Shared Sub StockItems(ByVal ParamArray codes As String())
        For Each code In codes
            If Not Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Accounting.Stock.StockItem)).Any(Function(x) String.Equals(CStr(x.GetField("Code")), code)) Then
                Dim item As New Sage.Accounting.Stock.StockItem
                item.SetField("Code", code)
                item.SetField("Name", "Item " & code)
                item.SetField("Description", "Item " & code)
                item.SetField("BOMItemType", Sage.Accounting.Stock.BOMItemTypeEnum.Built)
                item.Update()
            End If
        Next
    End Sub

    Private Shared Function Dump(ByVal sh As Excel.Worksheet, ByVal fromRow As Integer, ByVal toRow As Integer) As String
        Dim s As String = ""
        For r = fromRow To toRow
            For c = 1 To 10
                s &= JobRun.Cell(sh, r, c) & "|"
            Next
            s &= vbLf
        Next
        Return s
    End Function

    Friend Shared Function Records(ByVal kind As Type, ByVal column As String, ByVal value As String) As List(Of Sage.ObjectStore.PersistentObject)
        Return Sage.ObjectStore.Store.Current.Rows(kind).Where(Function(x) String.Equals(CStr(x.GetField(column)), value)).ToList()
    End Function

    ''' <summary>Bills of materials are created on existing stock codes (upper-cased); a code the stock module lacks is reported and its row left unposted.</summary>
    <Fact>
    Public Sub BomImportCreatesBills()
        Dim sh = JobRun.Sheet("Sage200 Manufacturing.xls", "BOM")
        StockItems("ASSY01", "ASSY02")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY01", "Widget assembly", ""}, {Nothing, Nothing, "", "assy02", "Frame", ""}, {Nothing, Nothing, "", "NOSUCH", "Wrong", ""})
        Dim seen = JobRun.Import()
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Assert.Equal("POSTED", JobRun.Cell(sh, 6, 1))
        Assert.Equal("", JobRun.Cell(sh, 7, 1))
        Assert.Contains(seen, Function(m) m.Contains("Cannot find BOM Code item 'NOSUCH'"))
        Dim bom As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord = Records(GetType(Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord), "Reference", "ASSY01").Single()
        Assert.Equal("Widget assembly", bom.Description)
        Assert.Single(Records(GetType(Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord), "Reference", "ASSY02"))
    End Sub

    ''' <summary>Extract (stock criteria dialog) writes the company's bills back to the sheet.</summary>
    <Fact>
    Public Sub BomExtractWritesTheBills()
        Dim sh = JobRun.Sheet("Sage200 Manufacturing.xls", "BOM")
        StockItems("ASSY03")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY03", "Gate", ""})
        JobRun.Import()
        sh.Range("A5:F5").ClearContents()
        Dim seen = JobRun.Extract("Overwrite All", "OK", "Yes")
        Assert.Contains(seen, Function(m) m.StartsWith("Extract Stock"))
        Dim rows As New List(Of String)
        For r = 5 To 12
            rows.Add(JobRun.Cell(sh, r, 4) & "|" & JobRun.Cell(sh, r, 5))
        Next
        Assert.Contains("ASSY03|Gate", rows)
    End Sub

    ''' <summary>Extract with one bill's code typed in the stock criteria dialog writes that bill alone.</summary>
    <Fact>
    Public Sub BomExtractOfATypedCodeWritesThatBill()
        Dim sh = JobRun.Sheet("Sage200 Manufacturing.xls", "BOM")
        StockItems("ASSY05", "ASSY06")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY05", "Hinge", ""}, {Nothing, Nothing, "", "ASSY06", "Latch", ""})
        JobRun.Import()
        sh.Range("A5:F6").ClearContents()
        Dim typer As New Timer With {.Interval = 200}
        AddHandler typer.Tick,
            Sub()
                Dim f = Application.OpenForms.OfType(Of frmExtractStockQuestion)().FirstOrDefault(Function(x) x.Visible)
                If f Is Nothing Then Return
                typer.Stop()
                f.Controls.Find("InpBomCode", True)(0).Text = "ASSY06"
                CType(f.Controls.Find("Button1", True)(0), Button).PerformClick() ' Overwrite All
            End Sub
        typer.Start()
        Try
            JobRun.Extract("OK", "Yes")
        Finally
            typer.Dispose()
        End Try
        Assert.Equal("ASSY06|Latch", JobRun.Cell(sh, 5, 4) & "|" & JobRun.Cell(sh, 5, 5))
        Assert.Equal("", JobRun.Cell(sh, 6, 4))
    End Sub

    ''' <summary>Labour, machine and tool resources, their groups and the operations register: each template imports its rows into its own register (the groups no longer into cost centres); Extract writes them back.</summary>
    <Theory>
    <InlineData("SAGE200MANLAB", "Ml", "LabourResource", "Reference")>
    <InlineData("SAGE200MANMAC", "Mm", "MachineResource", "Reference")>
    <InlineData("SAGE200MANTOOL", "Mt", "ToolResource", "Reference")>
    <InlineData("SAGE200MANLABGRP", "Lg", "LabourResourceGroup", "GroupReference")>
    <InlineData("SAGE200MANMACGRP", "Mg", "MachineResourceGroup", "GroupReference")>
    <InlineData("SAGE200MANTOOLGRP", "Tg", "ToolResourceGroup", "GroupReference")>
    <InlineData("SAGE200MANOPREG", "Mo", "Operation", "Reference")>
    Public Sub ResourceImportAndExtract(ByVal typeCode As String, ByVal prefix As String, ByVal kind As String, ByVal codeField As String)
        Dim sh = JobRun.Template("Sage200 Manufacturing.xls", "BOM", typeCode, prefix & "Posted", prefix & "CRC", prefix & "Reference", prefix & "Description")
        Dim code As String = prefix.ToUpper() & "01"
        JobRun.Rows(sh, 5, {Nothing, Nothing, code, "Made for " & typeCode})
        JobRun.Import()
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Dim t As Type = GetType(Sage.ObjectStore.PersistentObject).Assembly.GetTypes().Single(Function(x) x.Name = kind AndAlso x.Namespace.StartsWith("Sage.Manufacturing"))
        Dim rec = Records(t, codeField, code).Single()
        Assert.Equal("Made for " & typeCode, CStr(rec.GetField("Description")))
        Assert.Empty(Records(GetType(Sage.Accounting.SystemManager.CostCentre), "Code", code))

        sh.Range("A5:D5").ClearContents()
        JobRun.Extract("Overite All", "OK", "Yes")
        Dim rows As New List(Of String)
        For r = 5 To 12
            rows.Add(JobRun.Cell(sh, r, 3) & "|" & JobRun.Cell(sh, r, 4))
        Next
        Assert.Contains(code & "|Made for " & typeCode, rows)
    End Sub

    ''' <summary>Operation resources attach a labour resource to an operation of the register; an unknown operation is reported on its row.</summary>
    <Fact>
    Public Sub OperationResourceImport()
        Dim sh = JobRun.Template("Sage200 Manufacturing.xls", "BOM", "SAGE200MANOPREGRES", "MrPosted", "MrCRC", "MrID", "MrOperation", "MrType", "MrResource", "MrDescription")
        If Not Records(GetType(Sage.Manufacturing.BusinessObjects.Operations.Operation), "Reference", "OPR1").Any() Then
            Dim op As New Sage.Manufacturing.BusinessObjects.Operations.Operation With {.Reference = "OPR1"}
            op.Update()
            Dim lab As New Sage.Manufacturing.BusinessObjects.Labour.LabourResource
            lab.SetField("Reference", "LABR1")
            lab.SetField("Description", "Welder")
            lab.Update()
        End If
        JobRun.Rows(sh, 5, {Nothing, Nothing, Nothing, "OPR1", "0", "LABR1", ""}, {Nothing, Nothing, Nothing, "NOOP", "0", "LABR1", ""})
        JobRun.Import()
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Assert.Equal("ERROR:Invalid Resource Parent Ref 'NOOP'", JobRun.Cell(sh, 6, 1))
        Assert.Equal("Welder", JobRun.Cell(sh, 5, 7))
        Dim res = Sage.ObjectStore.Store.Current.Rows(GetType(Sage.Manufacturing.BusinessObjects.Operations.OperationResource)).Cast(Of Sage.Manufacturing.BusinessObjects.Operations.OperationResource)().Where(Function(r) CStr(r.GetField("Reference")) = "LABR1").ToList()
        Assert.Single(res)
        Assert.Equal("OPR1", CStr(CType(res(0).GetField("Operation"), Sage.Manufacturing.BusinessObjects.Operations.Operation).Reference))
    End Sub
End Class
