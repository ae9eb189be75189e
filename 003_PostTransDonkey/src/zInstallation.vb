' Installs and upgrades the add-in's program files by copying them between a shared network
' edition folder and a per-user local folder, and adds Start-menu shortcuts. A client install
' starts with initForClientInstall, which picks the edition from the sub folders beside the
' running program and records the network folder in the current user's registry. The two upgrade
' methods and createShortCuts first call init, which fills the same four path fields from that
' registry key. Copying goes through syncFolder, which handles one folder level per call and hands
' each file to compareAndCopyIfNewer.
Imports System.Runtime.InteropServices
Imports System.IO

Public Class zInstallation
    ''' <summary>
    ''' Per-user copy of the program files; the four fields below are shared state that each public
    ''' entry method fills before the copy or shortcut steps read them.
    ''' </summary>
    Public LocalWokingDirectory As String = ""
    ''' <summary>
    ''' Full path of the chosen edition's folder on the network share; an empty value makes both
    ''' upgrade methods stop with a message.
    ''' </summary>
    Public CommonNetworkPath As String = ""
    Public appDataDirectory As String = ""
    Public startMenuDirectory As String = ""

    ''' <summary>
    ''' Returns "50" or "200" for the chosen edition and fills the path fields; if neither edition
    ''' folder is found, End stops the whole process instead of returning.
    ''' </summary>
    Public Function initForClientInstall() As String
        '* D:\SageInstallTest\Test\commonNetworkFolder
        '* c:\Progam Files(x86)\Sage\Sage 50 Line\PostTransDonkey.exe
        Dim currentPath As String = My.Application.Info.DirectoryPath

        Dim foundPath As Boolean = False

        Dim assemblyNameInstall As String = My.Application.Info.AssemblyName

        debugLogToAddinExpressFolder("Run from " & currentPath)

        ' Under a debugger, a fixed test folder replaces the folder the program runs from, so the
        ' edition checks below look there.
        If Debugger.IsAttached Then
            currentPath = "D:\SageInstallTest\Test\commonNetworkFolder"
        End If


        Dim install50 As Boolean = False
        Dim install200 As Boolean = False


        If My.Computer.FileSystem.DirectoryExists(currentPath & "\" & "PostTrans for Sage Line 50") Then
            install50 = True
            ' foundPath is True when an edition folder was found, so False at the
            ' check below means neither folder exists.
            foundPath = True
        End If
        If My.Computer.FileSystem.DirectoryExists(currentPath & "\" & "PostTrans for Sage Line 200") Then
            install200 = True
            foundPath = True
        End If

        If foundPath = False Then
            MsgBox("This network install program expects to find either a sub directory called 'PostTrans for Sage Line 200' or 'PostTrans for Sage Line 50' in same folder.  Please run from correct network location.", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground, ApplicationName & " " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, "."))
            End
        End If

        ' With both edition folders present the user picks one, leaving exactly one flag set. For
        ' example, answering No gives appID "200" and CommonNetworkPath set to the running folder
        ' plus the 200 sub folder.
        If install200 And install50 Then
            If MsgBox("Install PostTrans for Sage Line 50?" & vbCrLf & vbCrLf & "Otherwise ([No]) " & "PostTrans for Sage Line 200", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, ApplicationName & " " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, ".")) = MsgBoxResult.Yes Then
                install50 = True
                install200 = False
            Else
                install50 = False
                install200 = True
            End If
        End If

        Dim appID As String = ""
        If install50 = True Then
            appDataDirectory = "PostTrans for Sage Line 50"
            startMenuDirectory = "PostTrans for Sage 50"
            CommonNetworkPath = currentPath & "\" & appDataDirectory
            appID = "50"
            ' The path is stored as ClientInstallDirectory, which init later reads back when given
            ' the matching registry name.
            Tools.Registry.SaveLocalUser("Software\PostTran50\Settings", "ClientInstallDirectory", CommonNetworkPath)
        End If
        If install200 = True Then
            appDataDirectory = "PostTrans for Sage Line 200"
            startMenuDirectory = "PostTrans for Sage 200"
            CommonNetworkPath = currentPath & "\" & appDataDirectory
            appID = "200"
            Tools.Registry.SaveLocalUser("Software\PostTran200\Settings", "ClientInstallDirectory", CommonNetworkPath)
        End If


        ' The local folder is the current user's LocalApplicationData folder plus the edition
        ' folder name.
        LocalWokingDirectory = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & appDataDirectory
        debugLogToAddinExpressFolder("Set local Directory to " & LocalWokingDirectory)

        Return appID
    End Function
    ''' <summary>
    ''' Adds the top-level file counts of the network root and its Examples, Tags and Network
    ''' folders; every file is counted, including ones the sync steps skip.
    ''' </summary>
    Public Function GetNoInstallFiles() As Long
        Dim totalCount As Long = 0
        totalCount += countFiles(CommonNetworkPath)
        totalCount += countFiles(CommonNetworkPath & "\Examples")
        totalCount += countFiles(CommonNetworkPath & "\Tags")
        totalCount += countFiles(CommonNetworkPath & "\Network")

        Return totalCount
    End Function
    ''' <summary>
    ''' Counts only the files directly in the folder, which gives the same number as the array's
    ''' length; a missing folder makes GetFiles throw, and nothing here catches it.
    ''' </summary>
    Private Function countFiles(directory As String) As Long

        Dim dir As DirectoryInfo = New DirectoryInfo(directory)
        Dim fi As IO.FileInfo()

        fi = dir.GetFiles()
        countFiles = 0
        Dim file As IO.FileInfo
        For Each file In fi
            countFiles += 1

        Next file

    End Function
    ''' <summary>
    ''' Reads both working paths from Software\&lt;settingsRegName&gt;\Settings, defaulting to
    ''' empty, then sets the folder names for the edition. An appID other than "0", "50" or "200"
    ''' leaves those names as they were.
    ''' </summary>
    Private Sub init(appID As String, settingsRegName As String)
        LocalWokingDirectory = (Tools.Registry.getLocalUser("Software\" & settingsRegName & "\Settings", "WorkingDirectory", ""))
        CommonNetworkPath = (Tools.Registry.getLocalUser("Software\" & settingsRegName & "\Settings", "ClientInstallDirectory", ""))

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
    ''' Pulls newer files from the network folder down to the local folder, closing EXCEL processes
    ''' first so that files they hold open can be replaced.
    ''' </summary>
    Public Sub upgradeFromCommonNetworkPath(appID As String, settingsRegName As String)
        init(appID, settingsRegName)

        debugLogToAddinExpressFolder("upgradeFromCommonNetworkPath: LocalWokingDirectory = " & LocalWokingDirectory)
        debugLogToAddinExpressFolder("upgradeFromCommonNetworkPath: CommonNetworkPath = " & CommonNetworkPath)

        If CommonNetworkPath <> "" Then

            MsgBox("PostTrans is about to be upgraded, Please close Excel." & vbCrLf & vbCrLf & "Thanks.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, "."))

            ' Checks again after a one-second wait, so a process still listed after the first
            ' kill, or newly started, is killed as well.
            If IsExcelProcessRunning() = True Then
                TerminateExcelByKillProcess()
            End If
            Tools.WaitFor(1)
            If IsExcelProcessRunning() = True Then
                TerminateExcelByKillProcess()
            End If


            Dim NoFiles As Long = 0

            Dim pleaseWait As New pleaseWait

            pleaseWait.Label1.Text = "PostTrans is copying new files...1/3"
            pleaseWait.Show()
            ' DoEvents lets the wait form paint before each blocking copy step.
            System.Windows.Forms.Application.DoEvents()

            ' The root copy skips PostTransDonkey.exe, so that file is not replaced by this
            ' method; the Network folder is not copied down.
            syncFolder(CommonNetworkPath, LocalWokingDirectory, "PostTransDonkey.exe")

            pleaseWait.Label1.Text = "PostTrans is copying new files...2/3"
            System.Windows.Forms.Application.DoEvents()

            syncFolder(CommonNetworkPath & "\Examples", LocalWokingDirectory & "\Examples")
            pleaseWait.Label1.Text = "PostTrans is copying new files...3/3"
            System.Windows.Forms.Application.DoEvents()
            syncFolder(CommonNetworkPath & "\Tags", LocalWokingDirectory & "\Tags")
            pleaseWait.Close()
            pleaseWait = Nothing
            MsgBox("PostTrans has been upgraded please restart Excel." & vbCrLf & vbCrLf & "Thanks.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, "."))

        Else
            MsgBox("CommonNetworkPath Is Not defined.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, "."))
        End If


    End Sub

    ''' <summary>
    ''' Pushes the local files up to the network folder in four steps, for the root, Examples, Tags
    ''' and Network folders, so clients can pull them with upgradeFromCommonNetworkPath.
    ''' </summary>
    Public Sub upgradeToCommonNetworkPath(appID As String, settingsRegName As String)
        init(appID, settingsRegName)

        If CommonNetworkPath <> "" Then

            Dim pleaseWait As New pleaseWait

            pleaseWait.Label1.Text = "PostTrans is copying new files...1/4"
            pleaseWait.Show()
            System.Windows.Forms.Application.DoEvents()

            syncFolder(LocalWokingDirectory, CommonNetworkPath)

            pleaseWait.Label1.Text = "PostTrans is copying new files...2/4"
            System.Windows.Forms.Application.DoEvents()

            syncFolder(LocalWokingDirectory & "\Examples", CommonNetworkPath & "\Examples")
            pleaseWait.Label1.Text = "PostTrans is copying new files...3/4"
            System.Windows.Forms.Application.DoEvents()
            syncFolder(LocalWokingDirectory & "\Tags", CommonNetworkPath & "\Tags")
            pleaseWait.Label1.Text = "PostTrans is copying new files...4/4"
            System.Windows.Forms.Application.DoEvents()
            ' Only Network files whose upper-cased name contains ".DAT" are pushed.
            syncFolder(LocalWokingDirectory & "\Network", CommonNetworkPath & "\Network", , , ".DAT")

            If My.Computer.FileSystem.FileExists(LocalWokingDirectory & "\ClientInstall.exe") Then
                compareAndCopyIfNewer("ClientInstall.exe", LocalWokingDirectory, CommonNetworkPath, True, True)
            End If


            pleaseWait.Close()
            pleaseWait = Nothing
            MsgBox("The New version of PostTrans has been released to your users." & vbCrLf & vbCrLf & "They will be upgraded next time they open Excel.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, "."))

        Else
            MsgBox("CommonNetworkPath Is Not defined.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "PostTrans Upgrade " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, "."))
        End If

    End Sub
    ''' <summary>
    ''' Copies files from one folder level only, with no recursion, which is why callers sync
    ''' Examples and Tags separately. Exclusions are compared in upper case, so they ignore case.
    ''' mustContain is matched against the upper-cased name, so it only matches when given in upper
    ''' case.
    ''' </summary>
    Public Sub syncFolder(Source As String, Destination As String, Optional ExcludeFile As String = "", Optional ExcludeFile2 As String = "", Optional mustContain As String = "")

        Dim dir As DirectoryInfo = New DirectoryInfo(Source)
        Dim fi As IO.FileInfo()

        ' A missing Source folder makes GetFiles throw here, and the exception passes to the
        ' caller.
        fi = dir.GetFiles()
        Dim file As IO.FileInfo
        For Each file In fi
            If file.Name.ToUpper <> ExcludeFile.ToUpper And file.Name.ToUpper <> ExcludeFile2.ToUpper Then
                If mustContain <> "" Then
                    If file.Name.ToUpper.Contains(mustContain) Then
                        compareAndCopyIfNewer(file.Name, Source, Destination, True, True)
                    End If
                Else
                    compareAndCopyIfNewer(file.Name, Source, Destination, True, True)
                End If
            End If
        Next file

    End Sub
    ''' <summary>
    ''' GetObject with no path attaches to an already running instance; when none is running, the
    ''' call throws, and the catch absorbs it.
    ''' </summary>
    Public Sub TerminateExcelByCOM()
        Try
            Dim ExcelApp As Object = GetObject(, "Excel.Application")
            ExcelApp.Application.DisplayAlerts = True
            ExcelApp.Application.Quit()
            ExcelApp = Nothing
        Catch ex As Exception
            '* should produce no error, but will leave an instance of Excel running. Discard error
        End Try
    End Sub
    Public Sub TerminateExcelByKillProcess()
        ' On Error Resume Next keeps the loop going when a process has already exited or cannot be
        ' killed.
        On Error Resume Next
        Dim clsProcess As Process
        For Each clsProcess In Process.GetProcessesByName("EXCEL")
            clsProcess.Kill()
        Next
    End Sub
    ''' <summary>
    ''' Returns True as soon as one process named EXCEL is found; any error while listing processes
    ''' gives False.
    ''' </summary>
    Public Function IsExcelProcessRunning() As Boolean

        Dim retVal As Boolean
        retVal = False
        Try
            Dim proc As Process
            Dim proc_array As Process() = Process.GetProcessesByName("EXCEL")
            For Each proc In proc_array
                retVal = True
                Exit Try
            Next
        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Returns True only when both files exist and the source is newer, even if andIfNewerCopy
    ''' stops the copy. Copying a missing file still returns False. For example, a source written at
    ''' 10:05 over a destination from 10:00 is copied and gives True, while equal times copy
    ''' nothing.
    ''' </summary>
    Public Function compareAndCopyIfNewer(filename As String, source As String, Destination As String, andIfNewerCopy As Boolean, andIfnoExist As Boolean) As Boolean
        Dim retVal As Boolean = False
        Try

            With My.Computer.FileSystem
                If .FileExists(Destination & "\" & filename) And .FileExists(source & "\" & filename) Then
                    'files exits compare
                    If .GetFileInfo(source & "\" & filename).LastWriteTime > .GetFileInfo(Destination & "\" & filename).LastWriteTime Then
                        If andIfNewerCopy = True Then
                            ' CopyFile with overwrite replaces the old file only once the copy can
                            ' be made, so a failed copy leaves the destination in place.
                            .CopyFile(source & "\" & filename, Destination & "\" & filename, True)
                            debugLogToAddinExpressFolder("Copied newer " & source & "\" & filename & " to " & Destination & "\" & filename)
                        End If
                        retVal = True
                        Exit Try
                    End If
                Else
                    ' This branch also runs when only the destination exists; the source check
                    ' then skips the copy.
                    If andIfnoExist = True Then
                        If .FileExists(source & "\" & filename) Then
                            .CopyFile(source & "\" & filename, Destination & "\" & filename)
                            debugLogToAddinExpressFolder("Copied missing " & source & "\" & filename & " to " & Destination & "\" & filename)
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            debugLogToAddinExpressFolder("ERROR Failed Copied " & source & "\" & filename & " to " & Destination & "\" & filename)
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Adds Off, On and Local shortcuts to the add-in only when CheckShortCutFolderExists has just
    ''' created the Start-menu folder. If the folder already existed, no shortcuts are added, even
    ''' if some are missing.
    ''' </summary>
    Public Sub createShortCuts(appID As String, settingsRegName As String)
        init(appID, settingsRegName)

        Dim shortCutFolder As String = ""
        If CheckShortCutFolderExists(startMenuDirectory, shortCutFolder) = True Then
            debugLogToAddinExpressFolder("Adding shourtcuts " & Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\Programs" & shortCutFolder)
            CreateShortCut(shortCutFolder, LocalWokingDirectory & "\PostTransDonkey.exe", "Disable add-in in Excel", "/OFF")
            CreateShortCut(shortCutFolder, LocalWokingDirectory & "\PostTransDonkey.exe", "Enable add-in in Excel", "/ON")
            CreateShortCut(shortCutFolder, LocalWokingDirectory & "\PostTransDonkey.exe", "Show Local Install Directory", "/LOCAL")
            debugLogToAddinExpressFolder("Created shortcuts")

        Else
            ' CheckShortCutFolderExists hands back an empty folder whenever it returns False.
            If shortCutFolder = "" Then
                debugLogToAddinExpressFolder("Cannot Add shourtcuts Pre Windows 8?")
            Else
                debugLogToAddinExpressFolder("shourtcuts already exist in " & shortCutFolder)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Despite its name, returns True only when the folder was missing and it has now created it,
    ''' passing the full path back through shortCutFolder.
    ''' </summary>
    Private Function CheckShortCutFolderExists(folderName As String, ByRef shortCutFolder As String) As Boolean
        Dim shortCutFolderParent As String = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\Programs"
        If My.Computer.FileSystem.DirectoryExists(shortCutFolderParent) Then
            Dim fullshortCutFolder As String = shortCutFolderParent & "\" & folderName
            shortCutFolder = fullshortCutFolder
            If Not My.Computer.FileSystem.DirectoryExists(fullshortCutFolder) Then
                My.Computer.FileSystem.CreateDirectory(fullshortCutFolder)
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
    ''' Builds a .lnk named after Title through the Windows Script Host object model, running
    ''' FileName with CommndOptions as its arguments. WindowStyle 1 opens a normal window.
    ''' </summary>
    Private Sub CreateShortCut(shortCutFolder As String, FileName As String, Title As String, CommndOptions As String)

        Try

            Dim WshShell As New IWshRuntimeLibrary.WshShell
            Dim MyShortcut1 As IWshRuntimeLibrary.IWshShortcut
            MyShortcut1 = CType(WshShell.CreateShortcut(shortCutFolder & "\" & Title & ".lnk"), IWshRuntimeLibrary.IWshShortcut)
            With MyShortcut1
                .TargetPath = FileName
                .WindowStyle = 1
                .Description = Title
                .Arguments = CommndOptions
                .Save()
            End With
        Catch ex As Exception
            debugLogToAddinExpressFolder("ERROR Could not create the shortcut for '" & Title & "'" & Environment.NewLine & ex.Message)
            MessageBox.Show("Could not create the shortcut for '" & Title & "'" & Environment.NewLine & ex.Message, ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
