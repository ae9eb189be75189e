' Keeps the paths for one installation and mirrors files between a shared network folder and a
' per-user local folder. initForClientInstall works out both paths from the executable's folder.
' init instead reads them from the current user's registry and runs first in both upgrade routines
' and in createShortCuts. All copying goes through compareAndCopyIfNewer, which copies only when
' the source has a later last-write time or the destination file is missing. Repeated runs
' therefore copy only what changed. The four public path fields are state shared with callers, who
' read them after one of the initialising calls.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Reflection

Public Class zInstallation
    ''' <summary>
    ''' Per-user copy location: under LocalApplicationData after initForClientInstall, or the
    ''' WorkingDirectory registry value after init.
    ''' </summary>
    Public LocalWokingDirectory As String
    ''' <summary>
    ''' Network source root; after initForClientInstall it already includes the chosen product
    ''' subfolder.
    ''' </summary>
    Public CommonNetworkPath As String
    Public appDataDirectory As String
    Public startMenuDirectory As String

    ''' <summary>
    ''' Empty strings let callers test for "" and concatenate before any init has run.
    ''' </summary>
    Sub New()
        LocalWokingDirectory = ""
        CommonNetworkPath = ""
        appDataDirectory = ""
        startMenuDirectory = ""
    End Sub
    ''' <summary>
    ''' Starts from the executable's folder, looks for the two product subfolders and picks one,
    ''' asking the user only when both exist. The chosen subfolder is appended to CommonNetworkPath
    ''' and saved to the user's registry. The local directory is built from the same subfolder name.
    ''' Returns "50" or "200".
    ''' </summary>
    Function initForClientInstall() As String
        CommonNetworkPath = My.Application.Info.DirectoryPath
        Dim foundPath As Boolean = False
        Dim exeName As String = My.Application.Info.AssemblyName
        debugLogToAddinExpressFolder("Run from " & CommonNetworkPath)
        If System.Diagnostics.Debugger.IsAttached Then
            ' Under a debugger, a fixed test folder replaces the executable's folder.
            CommonNetworkPath = "D:\SageInstallTest\Test\commonNetworkFolder"
        End If

        Dim postTransLine50 As Boolean = False
        If My.Computer.FileSystem.DirectoryExists(CommonNetworkPath & "\PostTrans for Sage Line 50") Then
            postTransLine50 = True
            foundPath = True
        End If

        Dim postTransLine200 As Boolean = False
        If My.Computer.FileSystem.DirectoryExists(CommonNetworkPath & "\PostTrans for Sage Line 200") Then
            postTransLine200 = True
            foundPath = True
        End If

        ' End stops the whole process here, so this function never returns without a product
        ' chosen.
        If foundPath = False Then
            MsgBox("This network install program expects to find either a sub directory called 'PostTrans for Sage Line 200' or 'PostTrans for Sage Line 50' in same folder.  Please run from correct network location.", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, Globals.ApplicationName & " " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString(), "."))
            End
        End If

        ' The answer clears the other flag, so exactly one of the two blocks below runs and the
        ' subfolder is appended only once.
        If postTransLine200 And postTransLine50 Then
            If MsgBox("Install PostTrans for Sage Line 50?" & vbCrLf & vbCrLf & "Otherwise ([No]) PostTrans for Sage Line 200", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground, Globals.ApplicationName & " " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString(), ".")) = vbYes Then
                postTransLine50 = True
                postTransLine200 = False
            Else
                postTransLine50 = False
                postTransLine200 = True
            End If
        End If

        Dim AppId As String = ""
        If postTransLine50 Then
            appDataDirectory = "PostTrans for Sage Line 50"
            startMenuDirectory = "PostTrans for Sage 50"
            CommonNetworkPath = CommonNetworkPath & "\" & appDataDirectory
            AppId = "50"
            ' The value name written here is the same one init reads as ClientInstallDirectory, so
            ' later upgrades find this network path.
            Tools.Registry.SaveLocalUser("Software\PostTran50\Settings", "ClientInstallDirectory", CommonNetworkPath)
        End If
        If postTransLine200 Then
            appDataDirectory = "PostTrans for Sage Line 200"
            startMenuDirectory = "PostTrans for Sage 200"
            CommonNetworkPath = CommonNetworkPath & "\" & appDataDirectory
            AppId = "200"
            Tools.Registry.SaveLocalUser("Software\PostTran200\Settings", "ClientInstallDirectory", CommonNetworkPath)
        End If

        LocalWokingDirectory = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & appDataDirectory
        debugLogToAddinExpressFolder("Set local Directory to " & LocalWokingDirectory)
        Return AppId
    End Function
    ''' <summary>
    ''' Counts the top-level files of the same four folders the installer form syncs; a missing
    ''' folder makes GetFiles throw.
    ''' </summary>
    Function GetNoInstallFiles() As Int64
        Dim count As Int64 = countFiles(CommonNetworkPath)
        count += countFiles(CommonNetworkPath & "\Examples")
        count += countFiles(CommonNetworkPath & "\Tags")
        count += countFiles(CommonNetworkPath & "\Network")
        Return count
    End Function
    Private Function countFiles(ByVal directory As String) As Int64
        Dim dir As New DirectoryInfo(directory)
        Dim fileArray() As FileInfo = dir.GetFiles()
        Dim count As Int64 = 0
        For Each filedetails In fileArray
            count += 1
        Next
        Return count
    End Function
    ''' <summary>
    ''' Reads both paths from the current user's registry, with "" when a value is absent. An appID
    ''' other than "0", "50" or "200" leaves the two name fields unchanged.
    ''' </summary>
    Private Sub init(ByVal appID As String, ByVal settingsRegName As String)

        LocalWokingDirectory = Tools.Registry.getLocalUser("Software\" & settingsRegName & "\Settings", "WorkingDirectory", "")
        CommonNetworkPath = Tools.Registry.getLocalUser("Software\" & settingsRegName & "\Settings", "ClientInstallDirectory", "")

        Select Case appID
            Case "0"
                appDataDirectory = "PostTrans Online"
                startMenuDirectory = "PostTrans Online"
            Case "50"
                appDataDirectory = "PostTrans for Sage Line 50"
                startMenuDirectory = "PostTrans for Sage 50"
            Case "200"
                appDataDirectory = "PostTrans for Sage Line 200"
                startMenuDirectory = "PostTrans for Sage 200"
        End Select
    End Sub
    ''' <summary>
    ''' Pulls newer files from the network copy to the local one. This needs a non-empty
    ''' CommonNetworkPath from the registry. Processes named EXCEL are killed twice, with a wait in
    ''' between, to catch any that survive or restart. Only three folders are copied; the Network
    ''' folder is skipped.
    ''' </summary>
    Sub upgradeFromCommonNetworkPath(ByVal appID As String, ByVal settingsRegName As String)
        init(appID, settingsRegName)
        debugLogToAddinExpressFolder("upgradeFromCommonNetworkPath: LocalWokingDirectory = " & LocalWokingDirectory)
        debugLogToAddinExpressFolder("upgradeFromCommonNetworkPath: CommonNetworkPath = " & CommonNetworkPath)
        If CommonNetworkPath <> "" Then
            MsgBox("PostTrans is about to be upgraded, Please close Excel." & vbCrLf & vbCrLf & "Thanks.", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString(), "."))
            If IsExcelProcessRunning() = True Then
                ' Killing does not save open work; the message box above is the only warning.
                TerminateExcelByKillProcess()
            End If
            Tools.WaitFor(1)
            If IsExcelProcessRunning() = True Then
                TerminateExcelByKillProcess()
            End If
            Dim filecount As Int64 = 0
            Dim wait As New pleaseWait
            wait.Label1.Text = "PostTrans is copying new files...1/3"
            ' Shown modelessly; the DoEvents calls let the changed label text repaint between the
            ' blocking copies.
            wait.Show()
            Application.DoEvents()
            ' The helper executable is left alone in the root folder; the comparison ignores case.
            syncFolder(CommonNetworkPath, LocalWokingDirectory, "PostTransDonkey.exe")
            wait.Label1.Text = "PostTrans is copying new files...2/3"
            Application.DoEvents()
            syncFolder(CommonNetworkPath & "\Examples", LocalWokingDirectory & "\Examples")
            wait.Label1.Text = "PostTrans is copying new files...3/3"
            Application.DoEvents()
            syncFolder(CommonNetworkPath & "\Tags", LocalWokingDirectory & "\Tags")
            wait.Close()
            wait = Nothing
            MsgBox("PostTrans has been upgraded please restart Excel." & vbCrLf & vbCrLf & "Thanks.", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString(), "."))
        Else
            MsgBox("CommonNetworkPath Is Not defined.", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString(), "."))
        End If
    End Sub
    ''' <summary>
    ''' Publishes the local copy to the network folder, the reverse direction, without closing
    ''' EXCEL. From the Network folder only files whose upper-cased name contains ".DAT" are sent;
    ''' for example "data.dat" qualifies. ClientInstall.exe is copied last, if it exists locally.
    ''' </summary>
    Sub upgradeToCommonNetworkPath(ByVal appID As String, ByVal settingsRegName As String)
        init(appID, settingsRegName)
        If CommonNetworkPath <> "" Then
            Dim wait As New pleaseWait
            wait.Label1.Text = "PostTrans is copying new files...1/4"
            wait.Show()
            Application.DoEvents()
            syncFolder(LocalWokingDirectory, CommonNetworkPath)
            wait.Label1.Text = "PostTrans is copying new files...2/4"
            Application.DoEvents()
            syncFolder(LocalWokingDirectory & "\Examples", CommonNetworkPath & "\Examples")
            wait.Label1.Text = "PostTrans is copying new files...3/4"
            Application.DoEvents()
            syncFolder(LocalWokingDirectory & "\Tags", CommonNetworkPath & "\Tags")
            wait.Label1.Text = "PostTrans is copying new files...4/4"
            Application.DoEvents()
            syncFolder(LocalWokingDirectory & "\Network", CommonNetworkPath & "\Network", "", "", ".DAT")
            If My.Computer.FileSystem.FileExists(LocalWokingDirectory & "\ClientInstall.exe") Then
                compareAndCopyIfNewer("ClientInstall.exe", LocalWokingDirectory, CommonNetworkPath, True, True)
            End If
            wait.Close()
            wait = Nothing
            MsgBox("The New version of PostTrans has been released to your users." & vbCrLf & vbCrLf & "They will be upgraded next time they open Excel.", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString(), "."))
        Else
            MsgBox("CommonNetworkPath Is Not defined.", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString(), "."))
        End If
    End Sub
    ''' <summary>
    ''' Same filtering as the form's version, without counting or progress. A blank exclude name
    ''' never equals a real file name, so the defaults exclude nothing.
    ''' </summary>
    Sub syncFolder(ByVal Source As String, ByVal Destination As String, Optional ByVal ExcludeFile As String = "", Optional ByVal ExcludeFile2 As String = "", Optional mustContain As String = "")

        Dim dir As New DirectoryInfo(Source)
        Dim fileArray() As FileInfo = dir.GetFiles()
        For Each filedetails In fileArray
            If (filedetails.Name.ToUpper() <> ExcludeFile.ToUpper() And filedetails.Name.ToUpper() <> ExcludeFile2.ToUpper()) Then
                If mustContain <> "" Then
                    If filedetails.Name.ToUpper().Contains(mustContain) Then
                        compareAndCopyIfNewer(filedetails.Name, Source, Destination, True, True)
                    End If
                Else
                    compareAndCopyIfNewer(filedetails.Name, Source, Destination, True, True)
                End If
            End If
        Next
    End Sub

    Sub TerminateExcelByCOM()
        Try
            Dim excelApp As Object
            ' GetObject with no path attaches to a running instance and throws when there is none;
            ' the empty Catch ignores that.
            excelApp = GetObject(, "Excel.Application")
            ' With alerts on, Quit can stop at a save prompt instead of closing.
            excelApp.Application.DisplayAlerts = True
            excelApp.Application.Quit()
            excelApp = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Sub TerminateExcelByKillProcess()
        ' Keeps looping when one Kill fails, for example if that process has already exited.
        On Error Resume Next
        'Kill all EXCEL.EXE processes
        For Each proc As Process In System.Diagnostics.Process.GetProcessesByName("EXCEL")
            proc.Kill()
        Next
    End Sub

    ''' <summary>
    ''' True as soon as one process named EXCEL is found; an enumeration error is reported as False.
    ''' </summary>
    Function IsExcelProcessRunning() As Boolean
        Dim res As Boolean = False
        Try
            Dim proc As Process
            For Each proc In System.Diagnostics.Process.GetProcessesByName("EXCEL")
                res = True
                Exit For
            Next
        Catch ex As Exception
            res = False
        End Try
        Return res
    End Function

    ''' <summary>
    ''' When both files exist, it copies only when the source's LastWriteTime is strictly later, and
    ''' in that case it returns True even if andIfNewerCopy is False. When the destination is
    ''' missing, it copies without overwrite and returns False. For example, a source at 10:05 over
    ''' a destination at 10:00 is overwritten and returns True; equal times do nothing.
    ''' </summary>
    Function compareAndCopyIfNewer(ByVal filename As String, ByVal source As String, ByVal Destination As String, ByVal andIfNewerCopy As Boolean, ByVal andIfnoExist As Boolean) As Boolean
        Dim res As Boolean = False
        Try
            With My.Computer.FileSystem
                If .FileExists(Destination & "\" & filename) And .FileExists(source & "\" & filename) Then
                    If .GetFileInfo(source & "\" & filename).LastWriteTime > .GetFileInfo(Destination & "\" & filename).LastWriteTime Then
                        If andIfNewerCopy = True Then
                            ' Overwriting leaves the old file in place when the copy fails.
                            .CopyFile(source & "\" & filename, Destination & "\" & filename, True)
                            debugLogToAddinExpressFolder("Copied newer " & source & "\" & filename & " to " & Destination & "\" & filename)
                        End If
                        res = True
                    End If
                Else
                    If andIfnoExist = True Then
                        If .FileExists(source & "\" & filename) Then
                            .CopyFile(source & "\" & filename, Destination & "\" & filename)
                            debugLogToAddinExpressFolder("Copied missing " & source & "\" & filename & " to " & Destination & "\" & filename)
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            ' The error is only logged. A failed overwrite leaves res False because the assignment
            ' after the copy is skipped.
            debugLogToAddinExpressFolder("ERROR Failed Copied " & source & "\" & filename & " to " & Destination & "\" & filename)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Reads the paths with init, then adds three shortcuts to the helper executable with /OFF, /ON
    ''' and /LOCAL. This happens only when the Start Menu subfolder had to be created, so existing
    ''' shortcuts are never rewritten.
    ''' </summary>
    Sub createShortCuts(ByVal appID As String, ByVal settingsRegName As String)
        init(appID, settingsRegName)
        Dim shortCutFolder As String = ""
        If CheckShortCutFolderExists(startMenuDirectory, shortCutFolder) Then
            debugLogToAddinExpressFolder("Adding shourtcuts " & System.Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\Programs" & shortCutFolder)
            CreateShortCut(shortCutFolder, LocalWokingDirectory & "\PostTransDonkey.exe", "Disable add-in in Excel", "/OFF")
            CreateShortCut(shortCutFolder, LocalWokingDirectory & "\PostTransDonkey.exe", "Enable add-in in Excel", "/ON")
            CreateShortCut(shortCutFolder, LocalWokingDirectory & "\PostTransDonkey.exe", "Show Local Install Directory", "/LOCAL")
            debugLogToAddinExpressFolder("Created shortcuts")
        Else
            If shortCutFolder = "" Then
                debugLogToAddinExpressFolder("Cannot Add shourtcuts Pre Windows 8?")
            Else
                debugLogToAddinExpressFolder("shourtcuts already exist in " & shortCutFolder)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only after it creates the folder, and then shortCutFolder holds its full path.
    ''' Both False paths clear shortCutFolder.
    ''' </summary>
    Private Function CheckShortCutFolderExists(ByVal folderName As String, ByRef shortCutFolder As String) As Boolean
        Dim startmenu As String = System.Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\Programs"
        If My.Computer.FileSystem.DirectoryExists(startmenu) = True Then
            Dim createFolder As String = startmenu & "\" & folderName
            shortCutFolder = createFolder
            If My.Computer.FileSystem.DirectoryExists(createFolder) = False Then
                My.Computer.FileSystem.CreateDirectory(createFolder)
                Return True
            Else
                shortCutFolder = ""
                Return False
            End If
        Else
            shortCutFolder = ""
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the Windows Script Host shell to write Title.lnk into the folder. WindowStyle 1 opens
    ''' the target in a normal window. A failure is logged and shown but not rethrown, so the
    ''' remaining shortcuts are still attempted.
    ''' </summary>
    Private Sub CreateShortCut(ByVal shortCutFolder As String, ByVal FileName As String, ByVal Title As String, ByVal CommndOptions As String)
         Try
            Dim WsShell As New IWshRuntimeLibrary.WshShell
            Dim OurShortcut As IWshRuntimeLibrary.IWshShortcut
            OurShortcut = CType(WsShell.CreateShortcut(shortCutFolder & "\" & Title & ".lnk"), IWshRuntimeLibrary.IWshShortcut)
            With OurShortcut
                .TargetPath = FileName
                .WindowStyle = 1
                .Description = Title
                .Arguments = CommndOptions
                .Save()
            End With
        Catch ex As Exception
            debugLogToAddinExpressFolder("ERROR Could not create the shortcut for '" & Title & "'" & Environment.NewLine & ex.Message)
            MessageBox.Show("Could not create the shortcut for '" & Title & "'" & Environment.NewLine & ex.Message, Globals.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
    End Sub
End Class
