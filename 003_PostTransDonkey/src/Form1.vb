' Runs one setup action for the PostTrans add-in, picked from the command line or from an option
' dialog. Form1_Load runs the action, writes per-user settings under
' Software\PostTran200\Settings, and fills the result text; the chosen command is kept in
' RunCommand. Button1_Click then opens the example workbook, starts the upgrade manager or deletes
' the settings, and ends the process. Install, upgrade and on/off paths register or unregister the
' add-in DLL through the registrator tool beside the executable. The upgrade path first waits
' until no Excel process is running.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class Form1
    Dim DevWorkingDirectory As String = "D:\Sage\PostTrans"
    ''' <summary>
    ''' Forms every settings key used here as "Software\" &amp; this &amp; "\Settings"; uninstallMe
    ''' deletes the whole "Software\" &amp; this tree.
    ''' </summary>
    Dim settingsRegNameOnServer As String = "PostTran200"
    ''' <summary>
    ''' Middle part of the example workbook path: Button1_Click joins LocalApplicationData &amp;
    ''' this &amp; OpenOnOK, so this must start and end with a backslash.
    ''' </summary>
    Dim onFinishOpenExample As String = "\Gardetia Accounts Ltd\PostTrans for Sage\"
    Dim findWindowAtEndOfInstall As String = "PostTrans for Sage"

    ''' <summary>
    ''' Default shown in the install text and the /ON and /OFF prompts; the install and upgrade
    ''' branches overwrite it from accID.
    ''' </summary>
    Dim AccountsName As String = "Sage Line 200"
    ''' <summary>
    ''' Path of the example workbook, relative to the folder built in Button1_Click; left empty when
    ''' accID matches no case, and then nothing is opened.
    ''' </summary>
    Dim OpenOnOK As String = ""
    ''' <summary>
    ''' Set at the end of Form1_Load to the command that finally ran, which may be one picked in the
    ''' option dialog; Button1_Click acts on it.
    ''' </summary>
    Dim RunCommand As String = ""
    Private Declare Function BringWindowToTop Lib "user32" (ByVal hwnd As Long) As Long
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Long

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Button1.Text = "OK"
        Dim txt As String = ""
        Dim netPath As String = ""

        ' The whole argument string is compared as one value, so extra arguments or different
        ' letter case fall through to Case Else and the option dialog.
        Dim cmds As String = Command()
        Tools.logs.debugPrintLine("Donkey1", "Command=" & Command(), "", "", "", "", "", "", "", "", "", 1024000)

        Me.Text = "Install PostTrans fro Sage 200 " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, ".")


        Try
            ' Each handled command leaves with Exit While or ends the process; only Case Else
            ' loops, after replacing cmds with the dialog choice, so the next pass runs that
            ' command.
            While True
                debugLogToAddinExpressFolder("===============  PostTransDonkey run with " & cmds & " " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, ".") & " ========================", "", "", "", "", "", "", "", "", "", "", 1024000)
                Select Case cmds
                    Case "/install"
                        ' An empty value means a fresh install. The /upgrade branch writes this
                        ' value before starting the setup package, so an /install run after it
                        ' takes the upgrade path.
                        Dim lastInstallDate As Object = Tools.Registry.getLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "LastInstallDateTemp", "")
                        If lastInstallDate = "" Then
                            Dim WorkingDirectory As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
                            ' Replace strips every "\Examples" in the path, so an executable in
                            ' C:\App\Examples gives C:\App.
                            WorkingDirectory = WorkingDirectory.Replace("\Examples", "")

                            Tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "WorkingDirectory", WorkingDirectory)

                            ' accID is fixed to "200" here, so on a fresh install only the "200"
                            ' branches below run.
                            Dim accID As String = "200"

                            Dim zdb As New zgetDatabaseConnection

                            Select Case accID
                                Case "50"
                                    Dim line50LogonLocation As Object
                                    line50LogonLocation = Tools.Registry.getLocalMachine("Software\Wow6432Node\Sage\Line 50\SettingsFolder", "", "")

                                    ' Ends the process before any more settings are written, when
                                    ' the settings-folder value is empty.
                                    If line50LogonLocation = "" Then
                                        MsgBox("Sage Line 50 does not appear to be installed on this PC?  Please install first...", MsgBoxStyle.Critical, "Install aborted")
                                        End
                                    End If
                                Case "200"
                            End Select
                            zdb = Nothing

                            Tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "accID", accID)
                            Tools.logs.debugPrintLine("Donkey2", settingsRegNameOnServer & "=" & accID, "", "", "", "", "", "", "", "", "", 1024000)
                            Tools.logs.debugPrintLine("Donkey3", "WorkingDirectory=" & WorkingDirectory, "", "", "", "", "", "", "", "", "", 1024000)

                            txt &= vbCrLf & vbCrLf & "PostTrans for " & AccountsName & " has been installed." & vbCrLf & vbCrLf & _
                                 "For user:" & Environment.UserName & vbCrLf & vbCrLf & _
                                 "It can be accessed from the PostTrans toolbar within Excel." & vbCrLf & vbCrLf & _
                                "To uninstall use windows uninstaller."


                            Select Case accID
                                Case "50"
                                    OpenOnOK = "Examples\Sage50 A TestSheet.xls"
                                    AccountsName = "Sage Line 50"
                                    ' The network folder is a PostTrans subfolder of the settings
                                    ' folder read from the machine registry; it is created if
                                    ' needed and saved as NetworkDirectory for the /upgrade and
                                    ' /NETWORK commands.
                                    netPath = Tools.Registry.getLocalMachine("Software\Wow6432Node\Sage\Line 50\SettingsFolder", "", "") & "\PostTrans"

                                    Tools.file.CheckDirectoryExistsOrCreate(netPath)

                                    Tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "NetworkDirectory", netPath)
                                    Tools.logs.debugPrintLine("Donkey4", "NetworkDirectory=" & netPath, "", "", "", "", "", "", "", "", "", 1024000)
                                Case "200"
                                    OpenOnOK = "Examples\Sage200 A TestSheet.xls"
                                    AccountsName = "Sage Line 200"

                                    ' netPath is still empty on this path, so the logged
                                    ' NetworkDirectory is blank and no NetworkDirectory value is
                                    ' saved.
                                    Tools.logs.debugPrintLine("Donkey5", "NetworkDirectory=" & netPath, "", "", "", "", "", "", "", "", "", 1024000)
                                Case Else

                            End Select
                            debugLogToAddinExpressFolder("PostTransDonkey WrkDir = " & WorkingDirectory, "", "", "", "", "", "", "", "", "", "", 1024000)

                        Else
                            txt &= vbCrLf & vbCrLf & "PostTrans for " & AccountsName & " has been upgraded."


                            ' Promotes the date stored by /upgrade to LastInstallDate. The temp
                            ' value stays set, so later /install runs keep taking this branch.
                            Dim lastInstallDateTemp As String = Tools.Registry.getLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "LastInstallDateTemp", "")
                            Tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "LastInstallDate", lastInstallDateTemp)
                            Tools.logs.debugPrintLine("Donkey6", "LastInstallDate=" & lastInstallDateTemp, "", "", "", "", "", "", "", "", "", 1024000)

                            ' Reads the accID saved at first install; if it is missing or unknown,
                            ' the defaults stay and OpenOnOK stays empty.
                            Dim accID As String = Tools.Registry.getLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "accID", "")
                            Tools.logs.debugPrintLine("Donkey7", "accID=" & accID, "", "", "", "", "", "", "", "", "", 1024000)

                            Select Case accID
                                Case "50"
                                    OpenOnOK = "Examples\Sage50 A TestSheet.xls"
                                    AccountsName = "Sage Line 50"
                                Case "200"
                                    OpenOnOK = "Examples\Sage200 A TestSheet.xls"
                                    AccountsName = "Sage Line 200"
                                Case Else
                            End Select
                        End If

                        ' Both the fresh and the upgrade path end by registering the add-in and
                        ' setting its load behaviour.
                        installInExcel()
                        Exit While

                    Case "/upgrade"
                        netPath = Tools.Registry.getLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "NetworkDirectory", "")
                        Tools.logs.debugPrintLine("Donkey8", "NetworkDirectory=" & netPath, "", "", "", "", "", "", "", "", "", 1024000)

                        ' True means the wait was stopped through StopFlg rather than by Excel
                        ' closing; the process then ends without upgrading.
                        If WaitForExcelToClose("PostTrans Upgrade") Then
                            End
                        End If
                        Tools.logs.debugPrintLine("Donkey9", "InstallSetup=" & netPath & "\PostTransSetup.msi", "", "", "", "", "", "", "", "", "", 1024000)


                        If My.Computer.FileSystem.FileExists(netPath & "\PostTransSetup.msi") Then
                            Dim di As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(netPath & "\PostTransSetup.msi")
                            ' Stores the package's creation time as a 12-digit yyyyMMddHHmm stamp
                            ' before launching it, so the following /install run reports an
                            ' upgrade.
                            Tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "LastInstallDateTemp", FormatDate(di.CreationTime))

                            ' The process ends right after starting the package, so installInExcel
                            ' below runs only when the package is missing.
                            Tools.file.startProcess(netPath & "\PostTransSetup.msi")
                            End
                        Else
                            MsgBox("Cannot find " & netPath & "\PostTransSetup.msi")
                        End If

                        installInExcel()
                        Exit While

                    Case "/uninstall"
                        txt = "PostTrans has been uninstalled"
                        unInstallInExcel()
                        Exit While
                    Case "/LOCAL"
                        ' Input is upper-cased before the comparison, so the check ignores letter
                        ' case; any other input just ends the process.
                        Dim passwerd As String = UCase(InputBox("Password:", "PostTrans"))
                        Dim devFolderPath As String

                        If passwerd = "PASSWORD_PLACEHOLDER" Then
                            devFolderPath = Path.GetDirectoryName(Application.ExecutablePath)
                            devFolderPath = devFolderPath.Replace("\Examples", "")

                            Process.Start("explorer.exe", devFolderPath)
                            txt = "The PostTrans Local directory should have been shown"
                        End If
                        End
                        Exit While
                    Case "/NETWORK"
                        Dim passwerd As String = UCase(InputBox("Password:", "PostTrans"))
                        Dim devFolderPath As String


                        If passwerd = "PASSWORD_PLACEHOLDER" Then
                            ' Opens the saved NetworkDirectory; if none was saved, explorer gets
                            ' an empty argument.
                            devFolderPath = Tools.Registry.getLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "NetworkDirectory", "")

                            Process.Start("explorer.exe", devFolderPath)
                            txt = "The PostTrans Network directory should have been shown"
                        End If
                        End
                        Exit While
                    Case "/ON"
                        ' Choosing No ends the process at once, so RunCommand is never set and
                        ' Button1_Click is never reached.
                        If MsgBox("Enable PostTrans for " & AccountsName & " Add-in in Excel?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "PostTrans for " & AccountsName) = MsgBoxResult.Yes Then
                            installInExcel()
                            txt = "PostTrans add-in has been Enabled"
                        Else
                            End
                        End If
                        Exit While

                    Case "/OFF"
                        If MsgBox("Disable PostTrans for " & AccountsName & " Add-in in Excel?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "PostTrans for " & AccountsName) = MsgBoxResult.Yes Then
                            unInstallInExcel()
                            txt = "PostTrans add-in has been Disabled"
                        Else
                            End
                        End If
                        Exit While
                    Case "/upgradeFromCommonNetworkPath"
                        debugLogToAddinExpressFolder("================ Upgrade From common network PATH ==================", "", "", "", "", "", "", "", "", "", "", 1024000)

                        ' These three commands hand the work to zInstallation with the fixed
                        ' accounts ID "200" and the settings name, then end without showing the
                        ' form.
                        Dim z As New zInstallation

                        z.upgradeFromCommonNetworkPath("200", settingsRegNameOnServer)

                        z = Nothing

                        End
                        Exit While

                    Case "/upgradeToCommonNetworkPath"

                        debugLogToAddinExpressFolder("================ Publish Upgrade to common network PATH ==================", "", "", "", "", "", "", "", "", "", "", 1024000)

                        Dim z As New zInstallation
                        z.upgradeToCommonNetworkPath("200", settingsRegNameOnServer)

                        z = Nothing

                        End
                        Exit While

                    Case "/createShortCuts"

                        Dim z As New zInstallation
                        z.createShortCuts("200", settingsRegNameOnServer)

                        z = Nothing

                        End
                        Exit While

                    Case Else
                        Dim frmoptionSelection As New optionSelection()
                        frmoptionSelection.ShowDialog()

                        ' Any ret other than 1 ends the process; on 1 the first space-separated
                        ' word of the selected list item becomes the next command, e.g. "/install
                        ' Install add-in" gives "/install".
                        If frmoptionSelection.ret = 1 Then
                            cmds = Tools.Text.ExtractFirstWord(frmoptionSelection.ListBox1.Text, " ", 0)
                        Else
                            End
                        End If

                End Select
            End While

        Catch ex As Exception
            ' Err.Description reflects the caught exception; the message is logged and shown, the
            ' loop is left, and RunCommand takes whatever cmds held.
            Dim errmessage As String = "ErrorMessage : " & Err.Description & vbCrLf & vbCrLf & "At Position " & LastErrorPosition & ":" & LastErrorPosition2
            debugLogToAddinExpressFolder(errmessage, "", "", "", "", "", "", "", "", "", "", 1024000)
            MsgBox(errmessage, MsgBoxStyle.Critical, ApplicationName)
        End Try
        RunCommand = cmds
        txtRegistration.Text = txt
    End Sub
    ''' <summary>
    ''' Copies only the top-level files of Source into destPath, not subfolders.
    ''' </summary>
    Sub copyDirectory(ByVal Source As String, ByVal destPath As String)

        ' Any failure is skipped silently, including a file that already exists at the
        ' destination, since File.Copy is called without overwrite.
        On Error Resume Next

        Dim strFile As String
        Dim toFile As String
        Dim fromFile As String

        'Get the files to copy from the Source directory.
        Dim FilesInFolder As String() = _
                Directory.GetFiles(Source, "*.*")

        'Loop through each file and copy to the destination
        For Each strFile In FilesInFolder
            fromFile = strFile
            toFile = Path.Combine(destPath, Path.GetFileName(strFile))
            System.IO.File.Copy(fromFile, toFile)
        Next
    End Sub
    Sub installInExcel()

        Dim InstProgram As String
        ' Uses the same "\Examples" stripping as Form1_Load, so the registrator is looked for in
        ' the parent folder when run from Examples.
        Dim DirWk As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        DirWk = DirWk.Replace("\Examples", "")

        InstProgram = DirWk & "\adxregistrator.exe"
        Dim InstCmd As String
        ' Registers the DLL for the current user only, so no machine-wide rights are needed.
        InstCmd = "/install=""PostTrans200.dll"" /privileges=user"

        Call Tools.file.ExecuteProcessWithLongName(InstProgram, InstCmd, -1, -1)
        ' Sets LoadBehavior to 3 for the add-in under the current user, which the host reads as
        ' load at startup, so the add-in loads when Excel starts.
        Tools.Registry.SaveLocalUser("Software\Microsoft\Office\Excel\Addins\PostTrans200.AddinModule", "LoadBehavior", 3)
    End Sub
    Sub unInstallInExcel()

        Dim UnInstProgram As String
        Dim DirWk As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        DirWk = DirWk.Replace("\Examples", "")

        UnInstProgram = DirWk & "\adxregistrator.exe"
        Dim UnInstCmd As String
        UnInstCmd = "/uninstall=""PostTrans200.dll"" /privileges=user"

        ' Only unregisters the DLL; the LoadBehavior value set by installInExcel is left in place.
        Call Tools.file.ExecuteProcessWithLongName(UnInstProgram, UnInstCmd, -1, -1)

    End Sub
    Sub uninstallMe()
        ' Errors such as the key already being gone are ignored.
        On Error Resume Next

        Tools.Registry.DeleteLocalUserSubKey("Software\" & settingsRegNameOnServer)
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try

            ' The form is hidden only when there is a workbook to open; a missing file is logged
            ' and skipped.
            If OpenOnOK <> "" Then
                Me.Hide()
                Dim fname As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & onFinishOpenExample & OpenOnOK

                If My.Computer.FileSystem.FileExists(fname) Then
                    Tools.logs.debugPrintLine("Donkey", "Open file", fname, "", "", "", "", "", "", "", "", 1024000)
                    Tools.file.OpenDocument(fname)
                Else
                    Tools.logs.debugPrintLine("Donkey", "Cannot open file", fname, "", "", "", "", "", "", "", "", 1024000)
                End If
            Else
                Tools.logs.debugPrintLine("Donkey", "No open file set", "", "", "", "", "", "", "", "", "", 1024000)
            End If

            ' This reads the command that Form1_Load ran, including one picked in the option
            ' dialog.
            Select Case RunCommand
                ' The install, upgrade and enable paths start the upgrade manager from the install
                ' folder with /fromInstall; its result is not checked.
                Case "/ON", "/upgrade", "/install"
                    Dim wrkDir As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
                    wrkDir = wrkDir.Replace("\Examples", "")
                    OpenUpgradeManager(wrkDir, "/fromInstall")

                ' Only the uninstall path deletes the per-user settings tree, after the add-in was
                ' unregistered in Form1_Load.
                Case "/uninstall"
                    uninstallMe()
                Case Else
            End Select
        Catch ex As Exception

        End Try
        End
    End Sub

    ''' <summary>
    ''' Returns False when ZalteNo.exe is not in folder or the start throws, True once the process
    ''' has been started; it does not wait for it.
    ''' </summary>
    Public Function OpenUpgradeManager(ByVal folder As String, ByVal arguments As String) As Boolean


        Try
            Dim managerPath As String = Path.Combine(folder, "ZalteNo.exe")

            If Not File.Exists(managerPath) Then
                Return False
            End If

            Dim openStartInfo As New ProcessStartInfo
            openStartInfo.FileName = managerPath
            openStartInfo.Arguments = arguments
            openStartInfo.WorkingDirectory = folder
            ' Shell execute starts the program through the shell with folder as its working
            ' directory.
            openStartInfo.UseShellExecute = True

            Process.Start(openStartInfo)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    Function FormatDate(ByVal filedate As DateTime) As String


        ' Gives a 12-digit stamp of year, month, day, hour and minute, with no separators and
        ' seconds dropped.
        Return Format(filedate, "yyyyMMddHHmm")

    End Function
    Public Function WaitForExcelToClose(ByVal Title As String) As Boolean

        Dim ret As Boolean = False

        ' StopFlg is shared state, reset here so a stop left over from an earlier wait does not
        ' end this one at once.
        StopFlg = False
        Dim frmProgress As New frmWaitForExcel
        frmProgress.Text = Title
        frmProgress.Show()
        frmProgress.Refresh()
        Dim ct As Long = 0

        ' Polls every 500 ms while any Excel process exists; DoEvents lets the progress form
        ' handle events between polls.
        While (isExcelOpen(Title) And Not StopFlg)
            Application.DoEvents()

            System.Threading.Thread.Sleep(500)
            ct += 1
        End While

        frmProgress.Hide()

        frmProgress = Nothing
        ' Returns True only when the loop ended through StopFlg; a False result means Excel is
        ' closed.
        If StopFlg Then ret = True

        Return ret

    End Function
    Public Function isExcelOpen(ByVal Title As String) As Boolean
        Dim Count As Integer

        ' Matches every process named EXCEL, for any user or window; Title does not affect the
        ' result.
        Dim ExcelList As Process() = Process.GetProcessesByName("EXCEL")

        Count = ExcelList.Count

        If Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub PrintProcesses()
        Dim ProcessList As Process() = Process.GetProcesses()
        For Each l_Process As Process In ProcessList
        Next l_Process
    End Sub

    Private Sub txtRegistration_Click(sender As Object, e As EventArgs) Handles txtRegistration.Click

    End Sub
End Class
