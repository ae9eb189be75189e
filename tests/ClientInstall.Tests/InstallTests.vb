Imports System.IO
Imports Xunit

''' <summary>
''' Runs the ClientInstall form against a product folder created beside the test's executable.
''' </summary>
Public Class InstallTests
    Private Const Product As String = "PostTrans for Sage Line 200"

    ''' <summary>
    ''' Creates an empty folder under the temp path, named "ci-" plus a 32-digit GUID without
    ''' hyphens, so repeated runs never share files.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ci-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' The start beside a product folder records ClientInstallDirectory and points the local copy at
    ''' the user's application-data folder; Proceed's folder sync then copies missing and newer files
    ''' and leaves a newer local file alone.
    ''' </summary>
    <Fact>
    Public Sub StartRecordsTheShareAndSyncCopiesMissingAndNewerFiles()
        ' The share has to exist beside the executable, with its Examples, Tags and Network
        ' folders, before the form is shown.
        Dim exeDir As String = ClientInstall.My.MyProject.Application.Info.DirectoryPath
        Dim share As String = Path.Combine(exeDir, Product)
        For Each folder In {"Examples", "Tags", "Network"}
            Directory.CreateDirectory(Path.Combine(share, folder))
        Next
        Try
            Dim frm As New ClientInstall.Form1()
            frm.Show()
            Assert.Equal(exeDir & "\" & Product, ClientInstall.Globals.Tools.Registry.getLocalUser("Software\PostTran200\Settings", "ClientInstallDirectory", ""))
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & Product, ClientInstall.Globals.Installation.LocalWokingDirectory)

            Dim source As String = NewFolder(), target As String = NewFolder()
            File.WriteAllText(Path.Combine(source, "new.xml"), "new")
            File.WriteAllText(Path.Combine(source, "changed.xml"), "changed")
            File.WriteAllText(Path.Combine(target, "changed.xml"), "old")
            ' Backdating the local copy makes the source newer, so changed.xml is overwritten;
            ' backdating the source kept.xml makes the local file newer, so it stays.
            File.SetLastWriteTime(Path.Combine(target, "changed.xml"), DateTime.Now.AddDays(-1))
            File.WriteAllText(Path.Combine(source, "kept.xml"), "share")
            File.WriteAllText(Path.Combine(target, "kept.xml"), "local")
            File.SetLastWriteTime(Path.Combine(source, "kept.xml"), DateTime.Now.AddDays(-1))

            ' Count is a Long read back after the call, so syncFolder must take it ByRef; from 1
            ' it is expected to reach 4 over three source files.
            Dim count As Long = 1
            frm.syncFolder(count, source, target)
            frm.Close()

            Assert.Equal(4, count)
            Assert.Equal("new", File.ReadAllText(Path.Combine(target, "new.xml")))
            Assert.Equal("changed", File.ReadAllText(Path.Combine(target, "changed.xml")))
            Assert.Equal("local", File.ReadAllText(Path.Combine(target, "kept.xml")))
        Finally
            ' The share is removed even when an assertion fails, so the next run starts without
            ' it.
            Directory.Delete(share, True)
        End Try
    End Sub
End Class
