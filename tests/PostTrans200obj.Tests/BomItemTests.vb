Imports Xunit

Public Class BomItemTests
    ''' <summary>A BOM item sheet with one component line of parent (both stock items made first), imported.</summary>
    Friend Shared Function ImportComponentLine(ByVal parent As String, ByVal component As String, ByVal qty As Integer) As Excel.Worksheet
        Dim sh = JobRun.Template("Sage200 Manufacturing.xls", "BOM", "SAGE200MANBOMITEM", "SiPosted", "SiCRC", "SiCommand", "SiParent", "SiType", "SiCode", "SiQty")
        ManufacturingTests.StockItems(parent, component)
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", parent, "CO", component, qty})
        JobRun.Import()
        Return sh
    End Function

    ''' <summary>A component line imports into the bill of its parent stock code (created with it) and is marked posted.</summary>
    <Fact>
    Public Sub ComponentLineImports()
        Dim sh = ImportComponentLine("ASSY20", "COMP20", 2)
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Dim bom As Object = ManufacturingTests.Records(GetType(Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord), "Reference", "ASSY20").Single()
        Dim lines As New List(Of Object)
        For Each l In bom.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection
            lines.Add(l)
        Next
        Assert.Contains(lines, Function(l) l.StockCode = "COMP20" AndAlso CDbl(l.Quantity) = 2)
    End Sub

    ''' <summary>Extract (stock criteria dialog) writes a built-in-house item's component lines back to the sheet.</summary>
    <Fact>
    Public Sub ComponentLineExtracts()
        Dim sh = JobRun.Template("Sage200 Manufacturing.xls", "BOM", "SAGE200MANBOMITEM", "SiPosted", "SiCRC", "SiCommand", "SiParent", "SiType", "SiCode", "SiQty")
        ManufacturingTests.StockItems("ASSY21", "COMP21")
        Dim item = ManufacturingTests.Records(GetType(Sage.Accounting.Stock.StockItem), "Code", "ASSY21").Single()
        item.SetField("BOMItemType", Sage.Accounting.Stock.BOMItemTypeEnum.BuiltInHouse)
        item.Update()
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY21", "CO", "COMP21", 3})
        JobRun.Import()
        sh.Range("A5:G5").ClearContents()
        JobRun.Extract("Overwrite All", "OK", "Yes")
        Dim rows As New List(Of String)
        For r = 5 To 12
            rows.Add(JobRun.Cell(sh, r, 4) & "|" & JobRun.Cell(sh, r, 5) & "|" & JobRun.Cell(sh, r, 6) & "|" & JobRun.Cell(sh, r, 7))
        Next
        Assert.Contains("ASSY21,Item ASSY21|CO,Component|COMP21|3", rows)
    End Sub
End Class
