Imports PostTrans200obj
Imports Xunit

''' <summary>
''' Transaction templates: existing documents copied or edited through the Extract button's
''' transaction picker (frmEditTransGet) and saved back by the edit import (tags 2 and 237), products
''' extracted to the sheet, and returns; each sheet made for its case, the result read back from the
''' sheet and the stand-in company.
''' </summary>
Public Class OrderCopyAndEditTests
    Friend Shared ReadOnly EditTags As String() = {"TLEdCRC", "TLEdLineID", "TLEdStatus", "TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode", "THTransDate", "TLEdCommand"}

    ''' <summary>Saves a sales or purchase order through the import and gives its document number.</summary>
    Friend Shared Function NewOrder(ByVal type As String, ByVal account As String) As String
        TransactionTests.Import(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=" & type, "THTransDate=" & TransactionTests.Today()}, {"THAccCode", "TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                                {account, "WIDGET01", "Widget", "2", "4.5", "1", "4000"}, {account, "", "Carriage", "1", "15", "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Return CStr(CType(Docs(type).Last(), Object).DocumentNo)
    End Function

    ''' <summary>
    ''' Presses the Extract button on the open sheet; in the transaction picker it chooses the type, types the
    ''' document number, gets the list and extracts the one found; other windows are answered as given.
    ''' </summary>
    Friend Shared Function ExtractThroughPicker(ByVal typeText As String, ByVal docNo As String, ParamArray answers As String()) As List(Of String)
        Dim picker As New Timer With {.Interval = 300}
        Dim state As Integer = 0
        Dim found As String = ""
        AddHandler picker.Tick,
            Sub()
                Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) TypeOf x Is frmEditTransGet AndAlso x.Visible)
                If f Is Nothing Then Return
                Dim ctl = Function(name As String) f.Controls.Find(name, True)(0)
                If state = 0 Then
                    ctl("InpTranType").Text = typeText
                    ctl("InpRef").Text = docNo
                    state = 1
                    CType(ctl("Button1"), Button).PerformClick()
                ElseIf state = 1 Then
                    state = 2
                    found = ctl("Label4").Text
                    CType(ctl(If(CType(ctl("transList"), ListView).Items.Count = 0, "Button3", "Button2")), Button).PerformClick()
                Else
                    CType(ctl("Button3"), Button).PerformClick() ' nothing chosen: cancel
                End If
            End Sub
        picker.Start()
        Try
            Using d As New DialogAnswers(answers)
                Assert.True(EngineHost.Addin.ClickControl("Extract"))
                d.Seen.Add("picker: " & found)
                Return d.Seen
            End Using
        Finally
            picker.Stop()
            picker.Dispose()
        End Try
    End Function

    ''' <summary>A new order of the type, then a sheet with the edit tags mapped filled with it through the Extract button and its picker.</summary>
    Private Shared Function ExtractedOrder(ByVal type As String) As (Book As Excel.Workbook, Sheet As Excel.Worksheet, DocNo As String, Seen As List(Of String))
        Dim docNo = NewOrder(type, If(type = "PO", "SUP001", "ABC001"))
        Dim wb = EngineHost.Open(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=" & type, "THAccCode=", "THEdTransNo="}, EditTags))
        Dim seen = ExtractThroughPicker(If(type = "PO", "Purchase Order", If(type = "SQ", "Quote", "Sales Order")), docNo, "OK")
        Return (wb, CType(wb.Worksheets(1), Excel.Worksheet), docNo, seen)
    End Function

    Friend Shared Function Row(ByVal ws As Excel.Worksheet, ByVal r As Integer) As String
        Return String.Join("|", Enumerable.Range(1, 11).Select(Function(c) TransactionTests.Cell(ws, r, c)))
    End Function

    Private Shared Function Docs(ByVal type As String) As List(Of Sage.ObjectStore.PersistentObject)
        Return If(type = "PO", TransactionTests.Rows(Of Sage.Accounting.POP.POPOrder)(), If(type = "SQ", TransactionTests.Rows(Of Sage.Accounting.SOP.SOPQuote)(), TransactionTests.Rows(Of Sage.Accounting.SOP.SOPOrder)()))
    End Function

    Friend Shared Function Doc(ByVal type As String, ByVal docNo As String) As Object
        Return Docs(type).Cast(Of Object).First(Function(o) o.DocumentNo = docNo)
    End Function

    Friend Shared Function Lines(ByVal doc As Object) As String
        Return String.Join(";", CType(doc.Lines, IEnumerable).Cast(Of Object).Select(Function(l) l.ItemDescription & "/" & CDec(l.LineQuantity).ToString("0.##")))
    End Function

    ''' <summary>Extract on a sheet with the edit tags mapped: the sales or purchase order chosen in the picker is written to the rows, one a line, with its line ids and checksums.</summary>
    <Fact>
    Public Sub ExtractCopiesAnExistingOrderToTheSheet()
        For Each type In {"SO", "PO"}
            Dim x = ExtractedOrder(type)
            Dim ids = CType(Doc(type, x.DocNo).Lines, IEnumerable).Cast(Of Sage.ObjectStore.PersistentObject).Select(Function(l) CStr(l.PrimaryKey.DbValue)).ToList()
            Assert.Equal(type & x.DocNo, TransactionTests.Cell(x.Sheet, 5, 3))
            Assert.Matches("^\|_01\d+_02\d+\|" & ids(0) & "\|Edit\|WIDGET01\|Widget\|2\|4.5\|", Row(x.Sheet, 30))
            Assert.Matches("^\|_01\d+_02\d+\|" & ids(1) & "\|Edit\|\|Carriage\|1\|15\|1,Standard rate\|", Row(x.Sheet, 31))
            Assert.Equal("", TransactionTests.Cell(x.Sheet, 32, 6))
        Next
    End Sub

    ''' <summary>An order delivered to another address in another county, extracted with the delivery country in the header: the cell gets the country.</summary>
    <Fact>
    Public Sub ExtractWritesTheDeliveryCountryToTheHeader()
        TransactionTests.Import(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=SO", "THTransDate=" & TransactionTests.Today(), "THDelAdd1=1 Quay", "THDelCounty=Humberside", "THDelCountry=GB"}, {"THAccCode", "TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                                {"ABC001", "WIDGET01", "Widget", "2", "4.5", "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Dim docNo = CStr(CType(Docs("SO").Last(), Object).DocumentNo)
        Dim wb = EngineHost.Open(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=SO", "THAccCode=", "THEdTransNo=", "THDelCountry="}, EditTags))
        ExtractThroughPicker("Sales Order", docNo, "OK")
        Dim ws = CType(wb.Worksheets(1), Excel.Worksheet)
        Assert.Equal("United Kingdom", TransactionTests.Cell(ws, 6, 3))
    End Sub

    ''' <summary>Extract with only the document number tag (239) mapped copies an existing sales order or quote into the header and rows; importing the sheet posts it as a new document with the same lines.</summary>
    <Fact>
    Public Sub CopyOfAnExistingOrderPostsAsANewOrder()
        For Each type In {"SO", "SQ"}
            Dim docNo = NewOrder(type, "ABC001")
            Dim wb = EngineHost.Open(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=", "THAccCode=", "THEdTransNo=", "THTransDate=" & TransactionTests.Today()}, {"TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"}))
            ExtractThroughPicker(If(type = "SQ", "Quote", "Sales Order"), docNo, "OK")
            Dim ws = CType(wb.Worksheets(1), Excel.Worksheet)
            Assert.Equal({type, "ABC001", type & docNo}, {TransactionTests.Cell(ws, 3, 3).Substring(0, 2), TransactionTests.Cell(ws, 4, 3), TransactionTests.Cell(ws, 5, 3)})
            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "j15c_" & Guid.NewGuid().ToString("N") & ".xls")
            wb.SaveAs(file)
            Dim r = TransactionTests.Import(file, "Post Transaction", "Cancel", "OK")
            Dim copy As Object = Docs(type).Last()
            Assert.NotEqual(docNo, CStr(copy.DocumentNo))
            Assert.Equal("POSTED:" & type & CStr(copy.DocumentNo) & "_1", TransactionTests.Cell(r.Sheet, 30, 1))
            Assert.Equal(Lines(Doc(type, docNo)), Lines(copy))
        Next
    End Sub

    ''' <summary>The edit import (tags 2 and 237 mapped): an extracted order with a changed quantity, description and document date is saved to the existing document, the rows marked.</summary>
    <Fact>
    Public Sub EditedOrderValuesAreSavedToTheDocument()
        For Each type In {"SO", "PO"}
            Dim x = ExtractedOrder(type)
            x.Sheet.Cells(30, 7).Value = 5
            x.Sheet.Cells(31, 6).Value = "Carriage by van"
            x.Sheet.Cells(30, 11).Value = Date.Today.AddDays(-3)
            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "j15e_" & Guid.NewGuid().ToString("N") & ".xls")
            x.Book.SaveAs(file)
            Dim count = TransactionTests.Rows(Of Sage.Accounting.SOP.SOPOrder)().Count + TransactionTests.Rows(Of Sage.Accounting.POP.POPOrder)().Count
            Dim r = TransactionTests.Import(file, "OK")
            Assert.Contains(r.Seen, Function(s) s.Contains("Imported 0 new, 2 updated records"))
            Assert.Equal({"POSTED Header", "UPDATED"}, {TransactionTests.Cell(r.Sheet, 30, 1), TransactionTests.Cell(r.Sheet, 31, 1)})
            Dim d = Doc(type, x.DocNo)
            Assert.Equal("Widget/5;Carriage by van/1", Lines(d))
            Assert.Equal(Date.Today.AddDays(-3), CDate(d.DocumentDate))
            Assert.Equal(count, TransactionTests.Rows(Of Sage.Accounting.SOP.SOPOrder)().Count + TransactionTests.Rows(Of Sage.Accounting.POP.POPOrder)().Count)
        Next
    End Sub

    ''' <summary>The edit import's line commands: a row without a line id adds a line to the document (its new id written back), a row marked X deletes its line.</summary>
    <Fact>
    Public Sub EditAddsAndDeletesOrderLines()
        For Each type In {"SO", "PO"}
            Dim x = ExtractedOrder(type)
            x.Sheet.Cells(31, 12).Value = "X"
            For Each c In {"5|WIDGET01", "6|Widget", "7|3", "8|4.5", "9|1", "10|4000"}
                x.Sheet.Cells(32, CInt(c.Split("|"c)(0))).Value = c.Split("|"c)(1)
            Next
            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "j15e_" & Guid.NewGuid().ToString("N") & ".xls")
            x.Book.SaveAs(file)
            Dim r = TransactionTests.Import(file, "OK")
            Dim d = Doc(type, x.DocNo)
            Assert.Contains(r.Seen, Function(s) s.Contains("Imported 1 new, 0 updated records, with , 1 deleted"))
            Assert.Equal("Widget/2;Widget/3", Lines(d))
            Assert.Equal({"DELETED", "POSTED"}, {TransactionTests.Cell(r.Sheet, 31, 1), TransactionTests.Cell(r.Sheet, 32, 1)})
            Assert.Equal(CStr(CType(d.Lines, IEnumerable).Cast(Of Sage.ObjectStore.PersistentObject).Last().PrimaryKey.DbValue), TransactionTests.Cell(r.Sheet, 32, 3))
        Next
    End Sub

    ''' <summary>An edited line with an unknown stock code is refused with the code's message on its row, and the document keeps its lines.</summary>
    <Fact>
    Public Sub EditWithAnUnknownStockCodeIsRefusedOnItsRow()
        Dim x = ExtractedOrder("SO")
        x.Sheet.Cells(30, 5).Value = "NOSUCH01"
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "j15e_" & Guid.NewGuid().ToString("N") & ".xls")
        x.Book.SaveAs(file)
        Dim r = TransactionTests.Import(file, "OK")
        Assert.StartsWith("ERROR:Invalid stock code 'NOSUCH01'", TransactionTests.Cell(r.Sheet, 30, 1))
        Assert.Equal("Widget/2;Carriage/1", Lines(Doc("SO", x.DocNo)))
    End Sub

    ''' <summary>An edited header with a date out of range is refused with the code's message: the status window is closed and the failing cell stays selected.</summary>
    <Fact>
    Public Sub EditWithAnInvalidHeaderDateClosesTheStatusWindow()
        Dim x = ExtractedOrder("SO")
        x.Sheet.Cells(30, 11).Value = Date.Today.AddYears(-30)
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "j15e_" & Guid.NewGuid().ToString("N") & ".xls")
        x.Book.SaveAs(file)
        Dim r = TransactionTests.Import(file, "OK")
        Assert.Contains(r.Seen, Function(s) s.Contains("Date INVALID in column K"))
        Assert.Equal("", windowManager.frmStatusGetTxt())
        Assert.Equal("K30", EngineHost.App.ActiveCell.Address(False, False))
    End Sub

    ''' <summary>Only one of the two edit tags mapped: the import and the extract refuse with the code's message, and nothing is posted.</summary>
    <Fact>
    Public Sub OnlyOneOfTheEditTagsMappedIsRefused()
        Dim count = TransactionTests.Rows(Of Sage.Accounting.SOP.SOPOrder)().Count
        Dim file = TransactionTests.Book("SAGE200TRANS", {"THTransactionType=SO", "THAccCode=ABC001"}, {"TLEdCRC", "TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode"}, {"", "WIDGET01", "Widget", "2", "4.5", "1"})
        Dim r = TransactionTests.Import(file, "Post Transaction", "Cancel", "OK")
        Assert.Contains(r.Seen, Function(s) s.Contains("If editing Transaction both TLEdCRC and TLEdLineID, must be mapped."))
        Assert.Equal("", TransactionTests.Cell(r.Sheet, 30, 1))
        Assert.Equal(count, TransactionTests.Rows(Of Sage.Accounting.SOP.SOPOrder)().Count)
        Using d As New DialogAnswers("OK")
            Assert.True(EngineHost.Addin.ClickControl("Extract"))
            Assert.Contains(d.Seen, Function(s) s.Contains("If editing Transaction both TLEdCRC and TLEdLineID, must be mapped."))
        End Using
        Assert.Equal("WIDGET01", TransactionTests.Cell(r.Sheet, 30, 3))
    End Sub

    ''' <summary>Extract on a sheet without the edit tags writes the company's products to the rows: on a sales sheet each item with the customer's price, grouped by category as the criteria window offers.</summary>
    <Fact>
    Public Sub ExtractProductsToTheSheet()
        Dim wb = EngineHost.Open(TransactionTests.Book("SAGE200TRANS", {"THTransactionType=SI", "THAccCode=ABC001"}, {"TLStock", "TLDesc", "TLQty", "TLUnitPrice"}))
        Dim seen = MasterDataTests.Extract("Yes", "Overwrite All", "OK")
        Dim ws = CType(wb.Worksheets(1), Excel.Worksheet)
        Assert.Contains(seen, Function(s) s.Contains("written 1 records"))
        Assert.Equal({"|GEN, General|||", "|WIDGET01|Widget||4.5"}, Enumerable.Range(30, 2).Select(Function(r) String.Join("|", Enumerable.Range(1, 5).Select(Function(c) TransactionTests.Cell(ws, r, c)))).ToArray())
    End Sub

    ''' <summary>On a stock adjustment sheet the extract writes the items held in the sheet's default warehouse, with their bin and free stock.</summary>
    <Fact>
    Public Sub ExtractStockHoldingsToAnAdjustmentSheet()
        Dim wb = EngineHost.Open(TransactionTests.Book("SAGE200TRANSADJ", {"THAdjType=IN", "THDefaultLoc=HOME"}, {"TLStock", "TLDesc", "TLLoc", "TLBin", "TLFree"}))
        MasterDataTests.Extract("Yes", "Overwrite All", "OK")
        Dim ws = CType(wb.Worksheets(1), Excel.Worksheet)
        Assert.Equal("WIDGET01|Widget|HOME|Unspecified|100", String.Join("|", Enumerable.Range(2, 5).Select(Function(c) TransactionTests.Cell(ws, 30, c))))
    End Sub
End Class
