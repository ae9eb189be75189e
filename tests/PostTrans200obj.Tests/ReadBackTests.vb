Imports Xunit

''' <summary>What the jobs write comes back: sales document lines in the next session, a built item's bill and lines, an imported stock item in the products extract.</summary>
Public Class ReadBackTests
    ''' <summary>The warm-up's message box closed first, as the master-data tests do.</summary>
    Shared Sub New()
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(MasterDataTests).TypeHandle)
    End Sub

    ''' <summary>A sales quote or order posted, then the company read again from its file as the next session opens it: Extract with the edit tags writes its lines, and the order's edited quantity is saved to it.</summary>
    <Fact>
    Public Sub SalesDocumentLinesAreKeptForTheNextSession()
        Dim docNo As String = "", wb As Excel.Workbook = Nothing
        For Each type In {"SQ", "SO"}
            docNo = Transaction2Tests.NewOrder(type, "ABC001")
            Sage.ObjectStore.Store.Current = New Sage.ObjectStore.Store(Sage.ObjectStore.Store.Current.File) ' the company read from its file, as the next session opens it
            wb = EngineHost.Open(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=" & type, "THAccCode=", "THEdTransNo="}, Transaction2Tests.EditTags))
            Transaction2Tests.ExtractThroughPicker(If(type = "SQ", "Quote", "Sales Order"), docNo, "OK")
            Assert.Matches("^\|_01\d+_02\d+\|\d+\|Edit(, Live)?\|WIDGET01\|Widget\|2\|4.5\|", Transaction2Tests.Row(wb.Worksheets(1), 30))
            Assert.Matches("^\|_01\d+_02\d+\|\d+\|Edit(, Live)?\|\|Carriage\|1\|15\|", Transaction2Tests.Row(wb.Worksheets(1), 31))
        Next
        CType(wb.Worksheets(1), Excel.Worksheet).Cells(30, 7).Value = 5
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "i21_" & Guid.NewGuid().ToString("N") & ".xls")
        wb.SaveAs(file)
        TransactionTests.Import(file, "OK")
        Assert.Equal("Widget/5;Carriage/1", Transaction2Tests.Lines(Transaction2Tests.Doc("SO", docNo)))
    End Sub
End Class
