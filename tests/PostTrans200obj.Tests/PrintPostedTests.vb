Imports Xunit
Imports EngineTests.TransactionTests

''' <summary>
''' Printing a posted document: an order posted from a SAGE200TRANS sheet behind the licence check writes its
''' reference as the print reads it, the document type before the number, to the rows and to the header's THAftWriteRef;
''' a double-click on the row's POSTED cell hands it to the print server, which the add-in starts from the working folder.
''' </summary>
Public Class PrintPostedTests

    ''' <summary>A sales and a purchase order are posted, then printed from their POSTED cell: the print server writes the document to its printer file.</summary>
    <Theory>
    <InlineData("SO", "ABC001", "Sales Order ", "SOPOrder", "Customer")>
    <InlineData("PO", "SUP001", "Purchase Order ", "POPOrder", "Supplier")>
    Public Sub APostedOrderPrintsFromItsPostedCell(ByVal type As String, ByVal account As String, ByVal title As String, ByVal kind As String, ByVal party As String)
        For Each f In {"postTransPrintServer.exe", "zzStuff.dll", "Sage.Common.dll"} ' the print server as the installed product folder holds it
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), IO.Path.Combine(EngineHost.WorkingDirectory, f), True)
        Next
        For Each k In {"Software\PostTran200\Settings", "Software\Sage\MMS"} ' Mono writes its registry out later: the print server reads it from the file
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(k).Flush()
        Next
        Dim r = Import(Book("SAGE200TRANS", {"THTransactionType=" & type, "THTransDate=" & Today(), "THAftWriteRef="}, {"THAccCode", "TLStock", "TLDesc", "TLQty", "TLUnitPrice", "TLTaxCode", "TLNomCode"},
                            {account, "WIDGET01", "Widget", "2", "4.5", "1", "4000"}), "Post Transaction", "Cancel", "OK")
        Dim doc As Object = If(type = "SO", Rows(Of Sage.Accounting.SOP.SOPOrder)(), Rows(Of Sage.Accounting.POP.POPOrder)()).Last()
        Dim docNo = CStr(doc.DocumentNo)
        Assert.Equal("POSTED:" & type & docNo & "_1", Cell(r.Sheet, 30, 1))
        Assert.Equal(type & docNo, Cell(r.Sheet, 5, 3))

        Dim printer = IO.Path.Combine(Sage.Accounting.Application.DataFolder, "Printer")
        Dim printed = If(IO.Directory.Exists(printer), IO.Directory.GetFiles(printer).Length, 0)
        Using pr As New PrintOptionsAnswer(), d As New DialogAnswers("OK")
            EngineHost.App.DoubleClickCell("A30")
            EventJobsTests.Pump(40)
            Assert.Equal(title & type & docNo, pr.Title)
            Assert.Empty(d.Seen)
        End Using
        Dim file As String = Nothing
        For i = 1 To 120 ' the print server starts, prints the request and deletes it
            file = If(IO.Directory.Exists(printer), IO.Directory.GetFiles(printer).OrderBy(Function(x) x).Skip(printed).FirstOrDefault(), Nothing)
            If file IsNot Nothing Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Assert.NotNull(file)
        Threading.Thread.Sleep(500)
        Dim text = IO.File.ReadAllText(file)
        Assert.StartsWith("Report: " & title & type & docNo & Environment.NewLine, text)
        Assert.Contains("Output: Printer", text)
        ' the order's own record (the stand-in's report lists every kind of document with that number)
        Dim nl = Environment.NewLine
        Assert.Contains(text.Split({nl & "["}, StringSplitOptions.None), Function(x) x.StartsWith(kind & "]" & nl) AndAlso x.Contains("  DocumentNo = " & docNo & nl) AndAlso x.Contains("  " & party & " = " & account & nl))
    End Sub
End Class
