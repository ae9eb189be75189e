Imports System.IO
Imports Microsoft.Win32
Imports Xunit

Public Class StartupTests
    ''' <summary>The add-in's start-up finds the Sage assemblies, creates the engine with the working folder, and hides Find.</summary>
    <Fact>
    Public Sub AddinStartsTheEngineOnTheWorkingFolder()
        Dim addin = EngineHost.Addin
        Assert.True(addin.InitSageObjects(True))
        Assert.False(addin.AdxRibbonButtonFind.Visible)
    End Sub

    ''' <summary>A start whose recorded working folder has gone (the product moved) finds the product in the local application-data folder, works from it and records it.</summary>
    <Fact>
    Public Sub AStartWhoseWorkingFolderHasGoneUsesAndRecordsTheLocalOne()
        Dim unused = EngineHost.Addin
        Const key As String = "HKEY_CURRENT_USER\Software\PostTran200\Settings"
        Registry.SetValue(key, "WorkingDirectory", Path.Combine(Environment.GetEnvironmentVariable("HOME"), "moved"))
        Try
            Dim settings As New PostTrans200obj.zSettings
            settings.initialise()
            EngineHost.CloseWarmUpBox()
            Assert.Equal(EngineHost.WorkingDirectory, settings.LocalWokingDirectory.Replace("\", "/"))
            Assert.Equal(EngineHost.WorkingDirectory, CStr(Registry.GetValue(key, "WorkingDirectory", "")).Replace("\", "/"))
        Finally
            Registry.SetValue(key, "WorkingDirectory", EngineHost.WorkingDirectory)
        End Try
    End Sub
End Class
