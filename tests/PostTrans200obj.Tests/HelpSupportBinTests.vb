Imports Xunit
Imports PostTrans200obj

''' <summary>The help topic of a template as the Examples window opens it, and stock bin rows imported after the importer sorts them by stock code.</summary>
Public Class HelpSupportBinTests
    ''' <summary>Examples: double-clicking the template's help topic opens its page under the web site's address, once.</summary>
    <Fact>
    Public Sub HelpTopicOpensItsPageUnderTheSiteAddress()
        Dim wb = EngineHost.Open("Sage200 Transactions.xls")
        Dim url As String = Nothing
        Using d As New DialogAnswers("OK", "No")
            Using t = SheetJobsTests.WhenShown("frmHelp", Sub(f)
                                                              Dim list = SheetJobsTests.Ctl(Of ListBox)(f, "ListBox2")
                                                              list.SelectedIndex = list.Items.Cast(Of Object).ToList().FindIndex(Function(i) CStr(i).Contains("SAGE200TRANS help"))
                                                              SheetJobsTests.DoubleClick(list)
                                                              url = CStr(f.GetType().GetField("LastSelectedURL", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                                                          End Sub)
                Assert.True(EngineHost.Addin.ClickControl("Examples"))
                SheetJobsTests.PumpUntil(Function() url IsNot Nothing, 5)
            End Using
        End Using
        Assert.Equal("http://www.journalentry.example/help/SAGE200TRANS", url)
        wb.Close(False)
    End Sub

    Private Shared Function Bins() As List(Of String)
        Return New Sage.Accounting.Stock.BinItems().Cast(Of Sage.Accounting.Stock.BinItem)().Select(Function(b) CStr(b.BinName)).ToList()
    End Function

    ''' <summary>Stock bins WIDGET01 A1, WIDGET01 B2, AAUNKNOWN: sorted by stock code the unknown item comes first, is reported and pointed at, and ends the import, so no row carries another row's result.</summary>
    <Fact>
    Public Sub StockBinRowsKeepTheirOwnResultAfterTheSort()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Bins")
        MasterDataTests.SetRow(ws, 5, 3, "WIDGET01", "HOME", "A1", "")
        MasterDataTests.SetRow(ws, 6, 3, "WIDGET01", "HOME", "B2", "")
        MasterDataTests.SetRow(ws, 7, 3, "AAUNKNOWN", "HOME", "C3", "")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(s) s.Contains("Invalid Stock item 'AAUNKNOWN'"))
        Assert.Equal("AAUNKNOWN", MasterDataTests.Cell(ws, CType(EngineHost.App.ActiveCell, Excel.Range).Row, 3))
        Assert.Equal({"", "", ""}, Enumerable.Range(5, 3).Select(Function(r) MasterDataTests.Cell(ws, r, 1)))
        Assert.DoesNotContain("A1", Bins())
    End Sub

    ''' <summary>Stock bins: an X in the delete column on one row of several deletes that row's bin and row, the other bins staying.</summary>
    <Fact>
    Public Sub StockBinDeleteOnOneRowOfSeveralDeletesThatBin()
        Dim ws = MasterDataTests.OpenSheet("Sage200 Stock.xls", "Bins")
        MasterDataTests.SetRow(ws, 1, 8, "SbDelete")
        MasterDataTests.SetRow(ws, 6, 3, "WIDGET01", "HOME", "D1", "")
        MasterDataTests.SetRow(ws, 7, 3, "WIDGET01", "HOME", "D2", "")
        MasterDataTests.ImportSheet("OK", "Yes")
        MasterDataTests.SetRow(ws, 6, 8, "X")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Contains(seen, Function(s) s.Contains("1 deleted"))
        Assert.Equal({"Unspecified", "D2", ""}, Enumerable.Range(5, 3).Select(Function(r) MasterDataTests.Cell(ws, r, 5)))
        Assert.DoesNotContain("D1", Bins())
        Assert.Contains("D2", Bins())
    End Sub
End Class
