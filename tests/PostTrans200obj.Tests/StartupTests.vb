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
        CloseWarmUpBox()
        Const key As String = "HKEY_CURRENT_USER\Software\PostTran200\Settings"
        Registry.SetValue(key, "WorkingDirectory", Path.Combine(Environment.GetEnvironmentVariable("HOME"), "moved"))
        Try
            Dim settings As New PostTrans200obj.zSettings
            settings.initialise()
            CloseWarmUpBox()
            Assert.Equal(EngineHost.WorkingDirectory, settings.LocalWokingDirectory.Replace("\", "/"))
            Assert.Equal(EngineHost.WorkingDirectory, CStr(Registry.GetValue(key, "WorkingDirectory", "")).Replace("\", "/"))
        Finally
            Registry.SetValue(key, "WorkingDirectory", EngineHost.WorkingDirectory)
        End Try
    End Sub

    ''' <summary>
    ''' A start's warm-up (another thread) tells with a message box that the registration server cannot be
    ''' reached; two such boxes drawn at once can bring Mono's toolkit down, so each is closed on its own thread.
    ''' </summary>
    Private Shared Sub CloseWarmUpBox()
        Dim until = Date.Now.AddSeconds(10)
        While Date.Now < until
            Application.DoEvents()
            Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.InvokeRequired)
            If box IsNot Nothing Then
                box.BeginInvoke(New MethodInvoker(Sub() box.Close()))
                Threading.Thread.Sleep(500)
                Exit Sub
            End If
            Threading.Thread.Sleep(100)
        End While
    End Sub
End Class
