Imports Xunit

Public Class BomItemTests
    ''' <summary>A component line imports into the bill of its parent stock code (created with it) and is marked posted.</summary>
    <Fact>
    Public Sub ComponentLineImports()
        Dim sh = JobRun.Template("Sage200 Manufacturing.xls", "BOM", "SAGE200MANBOMITEM", "SiPosted", "SiCRC", "SiCommand", "SiParent", "SiType", "SiCode", "SiQty")
        ManufacturingTests.StockItems("ASSY20", "COMP20")
        JobRun.Rows(sh, 5, {Nothing, Nothing, "", "ASSY20", "CO", "COMP20", 2})
        JobRun.Import()
        Assert.Equal("POSTED", JobRun.Cell(sh, 5, 1))
        Dim bom As Object = ManufacturingTests.Records(GetType(Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord), "Reference", "ASSY20").Single()
        Dim lines As New List(Of Object)
        For Each l In bom.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection
            lines.Add(l)
        Next
        Assert.Contains(lines, Function(l) l.StockCode = "COMP20" AndAlso CDbl(l.Quantity) = 2)
    End Sub
End Class
