Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Each test lays out a product folder with PostTransDonkey (started through Driver as the
''' program starts), the registrator and an add-in dll, gives the child its own HOME (so its own
''' registry) and runs it with one switch, as the Start menu, ClientInstall or the add-in do.
''' </summary>
Public Class DonkeyTests
    Implements IDisposable
    ''' <summary>
    ''' Key paths are kept in lower case because Values lower-cases every key it reads, so lookups
    ''' such as reg(Settings &amp; "|accID") only match in this form. Value names keep their case.
    ''' </summary>
    Private Const Settings As String = "software\posttran200\settings"
    Private Const Addin As String = "software\microsoft\office\excel\addins\posttrans200.addinmodule"
    ''' <summary>
    ''' Each test gets a new class instance and so its own root under the temp folder. Product
    ''' folder, HOME registry and record files never mix between tests, and Dispose removes the
    ''' whole tree.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "donkey-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly product As String = Path.Combine(root, "PostTrans")
    Private ReadOnly home As String = Path.Combine(root, "home")
    ''' <summary>
    ''' Run puts this folder in front of PATH for the child, so fake programs written here, such as
    ''' explorer.exe, are found before any other program of that name.
    ''' </summary>
    Private ReadOnly tools As String = Path.Combine(root, "bin")

    ''' <summary>
    ''' Copies the built test exe, the program, its dlls and the registrator into product, so the
    ''' child runs from the product folder. The test exe is copied again as PostTrans200.dll so the
    ''' registrator finds FakeAddinModule's class there.
    ''' </summary>
    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(product) : Directory.CreateDirectory(home) : Directory.CreateDirectory(tools)
        For Each name In {"PostTransDonkey.Tests.exe", "PostTransDonkey.exe", "zzStuff.dll", "Interop.IWshRuntimeLibrary.dll", "adxregistrator.exe"}
            ' File.Copy throws when a name is missing from the build output, which fails the test
            ' before any child runs.
            File.Copy(Path.Combine(bin, name), Path.Combine(product, name))
        Next
        File.Copy(Path.Combine(bin, "PostTransDonkey.Tests.exe"), Path.Combine(product, "PostTrans200.dll"))
    End Sub

    ''' <summary>A program (or, for /upgrade, the setup package) that records its folder and arguments in the file given.</summary>
    Private Sub FakeProgram(path As String, record As String)
        ' Writes a shell script that overwrites record with "its folder|its arguments". Started
        ' from product with /fromInstall, it writes product & "|/fromInstall", which the install
        ' tests compare.
        File.WriteAllText(path, "#!/bin/sh" & vbLf & "echo ""$PWD|$@"" > '" & record & "'" & vbLf)
        ' Waiting for chmod makes the script executable before the child can start it.
        Process.Start("chmod", "+x """ & path & """").WaitForExit()
    End Sub

    ''' <summary>
    ''' Starts the test exe under mono with the switch, so Driver runs Form1. Answers go in
    ''' DONKEY_ANSWERS ("|"-separated, one per dialog) and reg goes in DONKEY_REG ("key|name|value"
    ''' lines). The result is the child's stdout: its DIALOG and FORM1 lines.
    ''' </summary>
    Private Function Run(switch As String, Optional answers As String = "", Optional reg As String = "") As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(product, "PostTransDonkey.Tests.exe") & """ " & switch)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        ' The child's own HOME gives it its own Mono registry inside the test folder, and Values
        ' reads that same store.
        info.EnvironmentVariables("HOME") = home
        ' MONO_IOMAP=all lets the program's Windows-style paths, with backslashes and any letter
        ' case, resolve on this file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("PATH") = tools & ":" & Environment.GetEnvironmentVariable("PATH")
        info.EnvironmentVariables("DONKEY_ANSWERS") = answers
        info.EnvironmentVariables("DONKEY_REG") = reg
        ' A child that dies before it prints anything (Mono's start under Xvfb, now and then) is started once more.
        For attempt As Integer = 1 To 2
            Using p As Process = Process.Start(info)
                ' Output is read asynchronously before waiting, so a child that fills the pipe
                ' can't block while WaitForExit waits.
                Dim output = p.StandardOutput.ReadToEndAsync()
                ' A child still running after 60 seconds is killed, and the assert below then
                ' fails with what it printed.
                If Not p.WaitForExit(60000) Then p.Kill()
                ' Only a first attempt that exited nonzero and printed nothing is retried. Any
                ' other failure, and a failing second attempt, go to the assert.
                If attempt = 1 AndAlso p.HasExited AndAlso p.ExitCode <> 0 AndAlso output.Result = "" Then Continue For
                Assert.True(p.HasExited AndAlso p.ExitCode = 0, "stopped or failed: " & output.Result)
                Return output.Result
            End Using
        Next
        Return ""
    End Function

    ''' <summary>The child's HKCU values as "key|name" → value, keys in lower case.</summary>
    Private Function Values() As Dictionary(Of String, String)
        ' Starts the child with DONKEY_DUMP=1 and the same HOME. Driver then prints every HKCU
        ' value and returns before Form1 exists.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(product, "PostTransDonkey.Tests.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables("DONKEY_DUMP") = "1"
        Dim found As New Dictionary(Of String, String)
        Using p As Process = Process.Start(info)
            ' Splitting on LF leaves a trailing empty entry, which the length check below drops.
            For Each line In p.StandardOutput.ReadToEnd().Split(CChar(vbLf))
                Dim parts = line.Split("|"c)
                ' A value containing "|" splits into more than three parts and is left out. Keys
                ' are lower-cased, names are not, and a repeated key and name keeps the last
                ' value.
                If parts.Length = 3 Then found(parts(0).ToLower() & "|" & parts(1)) = parts(2)
            Next
            p.WaitForExit()
        End Using
        Return found
    End Function

    ''' <summary>
    ''' Each call starts a new dump child, so it sees the registry as it is now. A missing key or
    ''' name gives Nothing, which the tests check with Assert.Null.
    ''' </summary>
    Private Function Value(key As String, name As String) As String
        Dim v As String = Nothing
        Return If(Values().TryGetValue(key & "|" & name, v), v, Nothing)
    End Function

    ''' <summary>
    ''' Polls 50 times at 100 ms (about 5 seconds), since a fake started by the child may write
    ''' after Run returns. The length check skips a file created but not yet written. Returns "" on
    ''' timeout.
    ''' </summary>
    Private Function WaitForFile(path As String) As String
        For i As Integer = 1 To 50
            If File.Exists(path) AndAlso New FileInfo(path).Length > 0 Then Return File.ReadAllText(path).Trim()
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    ''' <summary>A real process named EXCEL (a copy of sleep) for the Excel checks.</summary>
    Private Function StartExcel(seconds As Integer) As Process
        ' The file name makes the process name EXCEL. The copy is made once per root and reused by
        ' later calls.
        Dim exe As String = Path.Combine(root, "EXCEL")
        If Not File.Exists(exe) Then File.Copy("/bin/sleep", exe) : Process.Start("chmod", "+x """ & exe & """").WaitForExit()
        ' sleep ends after the given seconds: StartExcel(3) is an Excel closed within 3 seconds,
        ' while 30 outlasts a run.
        Return Process.Start(exe, seconds.ToString())
    End Function

    <Fact>
    Public Sub InstallRecordsTheFolderRegistersTheAddinAndStartsTheUpgradeManager()
        FakeProgram(Path.Combine(product, "ZalteNo.exe"), Path.Combine(root, "zalteno.txt"))
        Dim output As String = Run("/install")

        Assert.Contains("FORM1   PostTrans for Sage Line 200 has been installed.", output)
        ' Install writes the product folder as WorkingDirectory, accID 200 and LoadBehavior 3. It
        ' points the class's inprocserver32 CodeBase at the PostTrans200.dll copy and sets no
        ' LastInstallDate on a first install.
        Dim reg = Values()
        Assert.Equal(product, reg(Settings & "|WorkingDirectory"))
        Assert.Equal("200", reg(Settings & "|accID"))
        Assert.Equal("3", reg(Addin & "|LoadBehavior"))
        Assert.Equal(Path.Combine(product, "PostTrans200.dll"), reg("software\classes\clsid\{2646731a-6977-460e-add7-fe4521f68fb6}\inprocserver32|CodeBase"))
        Assert.False(reg.ContainsKey(Settings & "|LastInstallDate"))
        Assert.Equal(product & "|/fromInstall", WaitForFile(Path.Combine(root, "zalteno.txt")))
    End Sub

    <Fact>
    Public Sub InstallAfterAnUpgradeCopiesTheTempDateAndKeepsTheFolder()
        ' A preset LastInstallDateTemp leads to the "upgraded" message. The run copies that date
        ' to LastInstallDate and keeps the preset WorkingDirectory instead of recording product.
        Dim output As String = Run("/install", , Settings & "|LastInstallDateTemp|202401311245" & vbLf & Settings & "|accID|200" & vbLf & Settings & "|WorkingDirectory|elsewhere")

        Assert.Contains("FORM1   PostTrans for Sage Line 200 has been upgraded.", output)
        Dim reg = Values()
        Assert.Equal("202401311245", reg(Settings & "|LastInstallDate"))
        Assert.Equal("202401311245", reg(Settings & "|LastInstallDateTemp"))
        Assert.Equal("elsewhere", reg(Settings & "|WorkingDirectory"))
        Assert.Equal("3", reg(Addin & "|LoadBehavior"))
    End Sub

    <Fact>
    Public Sub UpgradeWaitsForExcelThenRecordsThePackageDateAndStartsIt()
        Dim net As String = Path.Combine(root, "net")
        Directory.CreateDirectory(net)
        Dim msi As String = Path.Combine(net, "PostTransSetup.msi")
        FakeProgram(msi, Path.Combine(root, "opened.txt"))
        ' This Excel ends after 3 seconds, and the run must wait for it (checked by HasExited)
        ' before it records the package date and starts the package.
        Dim excel As Process = StartExcel(3)

        Dim output As String = Run("/upgrade", , Settings & "|NetworkDirectory|" & net)

        Assert.True(excel.HasExited)
        Assert.DoesNotContain("FORM1", output)
        ' The date is the package's creation time to the minute, e.g. "202401311245", the form
        ' used in the test above.
        Assert.Equal(File.GetCreationTime(msi).ToString("yyyyMMddHHmm"), Value(Settings, "LastInstallDateTemp"))
        Assert.NotEqual("", WaitForFile(Path.Combine(root, "opened.txt")))
    End Sub

    <Fact>
    Public Sub UpgradeWithoutThePackageSaysCannotFindAndRegistersAgain_StopLeavesItAlone()
        ' With no NetworkDirectory set, the run reports that it can't find the package (answered
        ' OK). It then registers again (LoadBehavior 3) and records no temp date.
        Dim output As String = Run("/upgrade", "OK")
        Assert.Contains("Cannot find \PostTransSetup.msi", output)
        Assert.Contains("FORM1 ", output)
        Assert.Equal("3", Value(Addin, "LoadBehavior"))
        Assert.Null(Value(Settings, "LastInstallDateTemp"))

        ' A 30-second Excel keeps the wait dialog open. "Stop" makes Driver press its first
        ' button, after which the run leaves Excel running and never reaches the package check.
        Dim excel As Process = StartExcel(30)
        Try
            output = Run("/upgrade", "Stop")
            Assert.False(excel.HasExited)
            Assert.DoesNotContain("Cannot find", output)
        Finally
            ' Kill in Finally so the sleep process doesn't outlive the test.
            excel.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheRegistrationAndTheSettings()
        ' Installing first gives the uninstall a registration and settings to remove.
        Run("/install")
        Dim output As String = Run("/uninstall")

        Assert.Contains("FORM1 PostTrans has been uninstalled", output)
        Dim reg = Values()
        Assert.False(reg.ContainsKey(Addin & "|LoadBehavior"))
        ' Values lists only keys that hold values, so this checks that no value is left under the
        ' settings root.
        Assert.False(reg.Keys.Any(Function(k) k.StartsWith("software\posttran200")))
    End Sub

    <Fact>
    Public Sub OnAndOffSetAndRemoveLoadBehaviourOnlyWhenConfirmed()
        ' Answers are used one per dialog: Yes confirms enabling, and No to the OFF question
        ' leaves LoadBehavior and shows no FORM1 line.
        Assert.Contains("FORM1 PostTrans add-in has been Enabled", Run("/ON", "Yes"))
        Assert.Equal("3", Value(Addin, "LoadBehavior"))

        Assert.DoesNotContain("FORM1", Run("/OFF", "No"))
        Assert.Equal("3", Value(Addin, "LoadBehavior"))

        Assert.Contains("FORM1 PostTrans add-in has been Disabled", Run("/OFF", "Yes"))
        ' Disabling removes the value rather than setting it to another number.
        Assert.Null(Value(Addin, "LoadBehavior"))
    End Sub

    <Fact>
    Public Sub LocalAndNetworkShowTheirFolderOnlyWithThePassword()
        Dim shown As String = Path.Combine(root, "explorer.txt")
        ' The fake named explorer.exe is found through PATH and records the folder it is asked to
        ' show.
        FakeProgram(Path.Combine(tools, "explorer.exe"), shown)

        ' "text:" fills the dialog's first text box and presses OK. A wrong entry opens nothing,
        ' which is checked once both runs are done.
        Run("/LOCAL", "text:wrong")
        ' NetworkDirectory written here stays in the registry under home, so the later /NETWORK
        ' run doesn't set it again.
        Run("/NETWORK", "text:wrong", Settings & "|NetworkDirectory|/srv/share")
        Assert.False(File.Exists(shown))

        Run("/LOCAL", "text:password_placeholder")
        ' EndsWith because the fake records "its folder|arguments" and only the argument is the
        ' shown folder.
        Assert.EndsWith("|" & product, WaitForFile(shown))
        ' Deleted so the next WaitForFile can't read the /LOCAL result.
        File.Delete(shown)
        Run("/NETWORK", "text:Password_Placeholder")
        Assert.EndsWith("|/srv/share", WaitForFile(shown))
    End Sub

    <Fact>
    Public Sub UpgradeFromCommonNetworkPathClosesExcelAndCopiesNewFiles()
        ' common plays ClientInstallDirectory and local plays WorkingDirectory, as set through
        ' DONKEY_REG in the run below.
        Dim common As String = Path.Combine(root, "common"), local As String = Path.Combine(root, "local")
        For Each folder In {"Examples", "Tags"}
            Directory.CreateDirectory(Path.Combine(common, folder)) : Directory.CreateDirectory(Path.Combine(local, folder))
        Next
        File.WriteAllText(Path.Combine(common, "PostTrans200.dll"), "new")
        File.WriteAllText(Path.Combine(common, "PostTransDonkey.exe"), "new")
        File.WriteAllText(Path.Combine(common, "Examples", "Sage200 A TestSheet.xls"), "new")
        File.WriteAllText(Path.Combine(common, "Tags", "AHelp.xml"), "new")
        File.WriteAllText(Path.Combine(local, "Tags", "AHelp.xml"), "old")
        ' The local AHelp.xml is made a day older, so the common copy is the newer one and must
        ' replace it.
        File.SetLastWriteTime(Path.Combine(local, "Tags", "AHelp.xml"), DateTime.Now.AddDays(-1))
        Dim excel As Process = StartExcel(30)

        ' The two OKs answer the "about to be upgraded" notice and the final message. Excel would
        ' run 30 seconds, so its exit within 5 seconds shows the run closed it.
        Dim output As String = Run("/upgradeFromCommonNetworkPath", "OK|OK", Settings & "|WorkingDirectory|" & local & vbLf & Settings & "|ClientInstallDirectory|" & common)

        Assert.True(excel.WaitForExit(5000))
        Assert.Contains("about to be upgraded", output)
        Assert.Contains("PostTrans has been upgraded please restart Excel.", output)
        Assert.Equal("new", File.ReadAllText(Path.Combine(local, "PostTrans200.dll")))
        ' PostTransDonkey.exe is in common but must not be copied into local.
        Assert.False(File.Exists(Path.Combine(local, "PostTransDonkey.exe")))
        Assert.Equal("new", File.ReadAllText(Path.Combine(local, "Examples", "Sage200 A TestSheet.xls")))
        Assert.Equal("new", File.ReadAllText(Path.Combine(local, "Tags", "AHelp.xml")))
    End Sub

    <Fact>
    Public Sub UpgradeToCommonNetworkPathPublishesTheFilesAndOnlyDatNetworkFiles()
        Dim common As String = Path.Combine(root, "common"), local As String = Path.Combine(root, "local")
        For Each folder In {"Examples", "Tags", "Network"}
            Directory.CreateDirectory(Path.Combine(common, folder)) : Directory.CreateDirectory(Path.Combine(local, folder))
        Next
        ' Publishing goes from local to common. Under Network only the .DAT file is copied, and
        ' notes.txt must stay behind.
        File.WriteAllText(Path.Combine(local, "ClientInstall.exe"), "client")
        File.WriteAllText(Path.Combine(local, "Tags", "AHelp.xml"), "tags")
        File.WriteAllText(Path.Combine(local, "Network", "users.DAT"), "dat")
        File.WriteAllText(Path.Combine(local, "Network", "notes.txt"), "txt")

        Dim output As String = Run("/upgradeToCommonNetworkPath", "OK", Settings & "|WorkingDirectory|" & local & vbLf & Settings & "|ClientInstallDirectory|" & common)

        Assert.Contains("released to your users", output)
        Assert.Equal("client", File.ReadAllText(Path.Combine(common, "ClientInstall.exe")))
        Assert.Equal("tags", File.ReadAllText(Path.Combine(common, "Tags", "AHelp.xml")))
        Assert.Equal("dat", File.ReadAllText(Path.Combine(common, "Network", "users.DAT")))
        Assert.False(File.Exists(Path.Combine(common, "Network", "notes.txt")))
    End Sub

    ''' <summary>
    ''' Mono has no Start menu folder (""), so the code's Start menu "Programs" folder is \Programs:
    ''' the test makes it for the run and removes what it made.
    ''' </summary>
    <Fact>
    Public Sub CreateShortCutsWritesTheThreeShortcutsOnce()
        Dim programs As String = "/Programs", folder As String = "/Programs/PostTrans for Sage 200"
        ' Remembers whether /Programs already existed, so Finally removes it only when the test
        ' made it. The shortcut folder must not exist beforehand, or the check that shortcuts are
        ' written once proves nothing.
        Dim madePrograms As Boolean = Not Directory.Exists(programs)
        Assert.False(Directory.Exists(folder))
        Directory.CreateDirectory(programs)
        Try
            Dim local As String = Path.Combine(root, "local")
            Run("/createShortCuts", , Settings & "|WorkingDirectory|" & local)
            Dim onLink As String = File.ReadAllText(Path.Combine(folder, "Enable add-in in Excel.lnk"))
            ' Each shortcut is read back as text holding TargetPath= and Arguments= lines. The
            ' target joins WorkingDirectory and the exe with a backslash.
            Assert.Contains("TargetPath=" & local & "\PostTransDonkey.exe", onLink)
            Assert.Contains("Arguments=/ON", onLink)
            Assert.Contains("Arguments=/OFF", File.ReadAllText(Path.Combine(folder, "Disable add-in in Excel.lnk")))
            Assert.Contains("Arguments=/LOCAL", File.ReadAllText(Path.Combine(folder, "Show Local Install Directory.lnk")))

            File.Delete(Path.Combine(folder, "Enable add-in in Excel.lnk"))
            ' The second run doesn't restore the deleted shortcut: once the folder exists, the
            ' shortcuts are not written again.
            Run("/createShortCuts", , Settings & "|WorkingDirectory|" & local)
            Assert.False(File.Exists(Path.Combine(folder, "Enable add-in in Excel.lnk")))
        Finally
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            If madePrograms Then Directory.Delete(programs, True)
        End Try
    End Sub

    <Fact>
    Public Sub NoSwitchRunsTheCommandPickedInTheOptionDialog()
        ' With no switch the option dialog shows. Cancel closes it, so no command runs and
        ' LoadBehavior stays unset.
        Assert.DoesNotContain("FORM1", Run("", "Cancel"))
        Assert.Null(Value(Addin, "LoadBehavior"))

        ' "pick:/ON" selects the entry starting with "/ON " and presses OK, and Yes answers the
        ' confirmation that follows.
        Dim output As String = Run("", "pick:/ON|Yes")
        Assert.Contains("FORM1 PostTrans add-in has been Enabled", output)
        Assert.Equal("3", Value(Addin, "LoadBehavior"))
    End Sub

    <Fact>
    Public Sub InstallAndUninstallPickedInTheOptionDialogFinishAsTheirSwitchesDo()
        FakeProgram(Path.Combine(product, "ZalteNo.exe"), Path.Combine(root, "zalteno.txt"))
        ' A picked /install must start the same program, from the same folder and with the same
        ' argument, as the switch does.
        Run("", "pick:/install")
        Assert.Equal(product & "|/fromInstall", WaitForFile(Path.Combine(root, "zalteno.txt")))

        Run("", "pick:/uninstall")
        Assert.False(Values().Keys.Any(Function(k) k.StartsWith("software\posttran200")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub
End Class
