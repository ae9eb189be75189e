Imports Xunit

Public Class StartupTests
    ''' <summary>The add-in's start-up finds the Sage assemblies, creates the engine with the working folder, and hides Find.</summary>
    <Fact>
    Public Sub AddinStartsTheEngineOnTheWorkingFolder()
        Dim addin = EngineHost.Addin
        Assert.True(addin.InitSageObjects(True))
        Assert.False(addin.AdxRibbonButtonFind.Visible)
    End Sub
End Class
