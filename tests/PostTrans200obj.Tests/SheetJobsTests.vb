Imports System.IO
Imports Xunit

''' <summary>The add-in's sheet jobs (start-up buttons, Clear, File, Tags, Examples/Help, new template, Setup, sheet events) as AddinModule reaches them.</summary>
Public Class SheetJobsTests
    Private Shared Function Cell(ByVal wb As Excel.Workbook, ByVal sheet As String, ByVal address As String) As String
        Return CStr(CType(wb.Sheets(sheet), Excel.Worksheet).Range(address).Text)
    End Function

    ''' <summary>Start-up: Setup, Tags, Examples and Support are shown; Find, File and Unlock are hidden.</summary>
    <Fact>
    Public Sub StartupShowsTheDesignButtonsAndHidesFindFileAndUnlock()
        Dim a = EngineHost.Addin
        Assert.True(a.InitSageObjects(True))
        Assert.True(a.AdxRibbonButtonSetup.Visible And a.AdxRibbonButtonDesign.Visible And a.AdxRibbonButtonHelp.Visible And a.AdxRibbonButtonSupport.Visible)
        Assert.False(a.AdxRibbonButtonFind.Visible Or a.AdxRibbonGetFile.Visible Or a.AdxRibbonButton3.Visible)
    End Sub

    ''' <summary>Clear on a transaction template: header values go, lines are cleared by the X markers of the delete row.</summary>
    <Fact>
    Public Sub ClearEmptiesHeaderAndLinesOfATransactionTemplate()
        Dim wb = EngineHost.Open("Sage200 Transactions.xls")
        Using d As New DialogAnswers("Yes", "OK")
            Assert.True(EngineHost.Addin.ClickControl("Clear"))
        End Using
        Assert.Equal("", Cell(wb, "Invoice", "C4"))
        Assert.Equal("", Cell(wb, "Invoice", "B30"))
        Assert.Equal("", Cell(wb, "Invoice", "C31"))
        Assert.Equal("TLStock", Cell(wb, "Invoice", "B28"))
        wb.Close(False)
    End Sub

    ''' <summary>Clear on a static template with a single data row clears that row and keeps the tags.</summary>
    <Fact>
    Public Sub ClearEmptiesTheOnlyDataRowOfAStaticTemplate()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Using d As New DialogAnswers("Yes", "OK")
            Assert.True(EngineHost.Addin.ClickControl("Clear"))
        End Using
        Assert.Equal("", Cell(wb, "Stock", "C5"))
        Assert.Equal("StCode", Cell(wb, "Stock", "C1"))
        wb.Close(False)
    End Sub

    ''' <summary>Answering No to the confirmation leaves the sheet as it was.</summary>
    <Fact>
    Public Sub ClearAnsweredNoChangesNothing()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Using d As New DialogAnswers("No", "OK")
            EngineHost.Addin.ClickControl("Clear")
        End Using
        Assert.Equal("WIDGET01", Cell(wb, "Stock", "C5"))
        wb.Close(False)
    End Sub
End Class
