''' <summary>
''' Checks a web server for a newer build of the add-in and shows the result in the form's browser
''' control. From there the user can download, stage and launch an upgrade, or roll back to the
''' previous installer. Timer1 runs CheckForUpgrade once after the form loads, which fills the
''' private fields from tagged sections of the server reply, and the button handlers read those
''' fields later. downloadAndRunUpgrade fetches a comma-separated file list into the local working
''' folder and moves each file to the network folder, keeping the old network copy as a _PREV file
''' whose path goes into the registry; it then starts PostTransDonkey.exe with /upgrade.
''' Button5_Click uses that registry entry to put the _PREV file back under the live name.
''' </summary>
Public Class frmGetUpdate
    ''' <summary>
    ''' These fields are filled by CheckForUpgrade from the server reply, so the button handlers can
    ''' use them after the check has finished.
    ''' </summary>
    Private LastUpdateUrlForNextVersion As String = ""
    Private UpdateToDownload2 As String = ""
    Private UpdateToDownloadDesc2 As String = ""
    Private nextversiondownloadURL1 As String = ""
    Private nextversiondownloadText1 As String = ""
    Private nextversiondownloadURL2 As String = ""
    Private nextversiondownloadText2 As String = ""

    Sub CheckForUpgrade()
        Try
            Dim lversion As String = My.Application.Info.Version.ToString
            ' The same lversion variable is passed to all three calls, so major, minor and build
            ' come out in order only because each call takes the leading dot-separated part off
            ' the variable; the fourth part is never read.
            Dim verMajor As String = Globals.Tools.Text.ExtractCode(lversion, True, ".")
            Dim verMinor As String = Globals.Tools.Text.ExtractCode(lversion, True, ".")
            Dim verBuild As String = Globals.Tools.Text.ExtractCode(lversion, True, ".")

            Dim cm_url As String = "https://updates.example/admin/GetUpdateVersion.aspx?accId=" & settingsRegNameOnServer & "&appV=" & settings.AccountsAppVersion &
                                    "&softV=" & verMajor & Format(ConvertStringToDouble(verMinor), "000") & Format(ConvertStringToDouble(verBuild), "000")
            ' Any network failure throws into the Catch below, which reports "Failed to contact
            ' server" and leaves the form showing its loading text.
            Dim updateinfo As String = Globals.Tools.Internet.GetURL(cm_url)
            ' The reply is not parsed as a whole; each value sits in its own named tag and is
            ' pulled out separately.
            Dim LastUpdateChanges As String = Globals.Tools.Tags.HTMLGetSectionFromTag("listofchanges", updateinfo, "", 0)
            Dim UpdateToDownload As String = Globals.Tools.Tags.HTMLGetSectionFromTag("download", updateinfo, "", 0)
            UpdateToDownload2 = UpdateToDownload

            Dim LastUpdateFlags As String = Globals.Tools.Tags.HTMLGetSectionFromTag("extraflags", updateinfo, "", 0)
            Dim LastUpdateDate As String = Globals.Tools.Tags.HTMLGetSectionFromTag("daterelease", updateinfo, "", 0)
            Dim LastVersionNumber As String = Globals.Tools.Tags.HTMLGetSectionFromTag("softversion", updateinfo, "", 0)
            Dim LastVersionNumberTXT As String = Globals.Tools.Tags.HTMLGetSectionFromTag("softversiontxt", updateinfo, "", 0)

            nextversiondownloadURL1 = Globals.Tools.Tags.HTMLGetSectionFromTag("nextversiondownloadURL1", updateinfo, "", 0)
            nextversiondownloadText1 = Globals.Tools.Tags.HTMLGetSectionFromTag("nextversiondownloadText1", updateinfo, "", 0)
            nextversiondownloadURL2 = Globals.Tools.Tags.HTMLGetSectionFromTag("nextversiondownloadURL2", updateinfo, "", 0)
            nextversiondownloadText2 = Globals.Tools.Tags.HTMLGetSectionFromTag("nextversiondownloadText2", updateinfo, "", 0)

            ' This question text is built from softversiontxt, so a value of "3.1" gives "Upgrade
            ' to V3.1?" followed by the network note.
            UpdateToDownloadDesc2 = "Upgrade to V" & LastVersionNumberTXT & "?" _
                                                & vbCrLf & vbCrLf _
                                                & "Other machines, on network, will upgrade on opening MS Excel."

            Dim nextversiondownloadURL As String = Globals.Tools.Tags.HTMLGetSectionFromTag("nextversiondownloadURL", updateinfo, "", 0)
            LastUpdateUrlForNextVersion = nextversiondownloadURL

            WebBrowser1.Height = 441
            ' Changes text longer than 55 characters counts as an update being available. Anything
            ' shorter, including an empty section, shows the none-found message and leaves Button2
            ' as it was.
            If Len(LastUpdateChanges) > 55 Then
                Me.Text = "Updates Available for " & settings.AccountsAppName & "..."
                ' The [heading] placeholder in the server's HTML is replaced with a title naming
                ' the accounts application.
                WebBrowser1.DocumentText = LastUpdateChanges.Replace("[heading]", "Upgrade for " & settings.AccountsAppName)
                Button2.Enabled = True
            Else
                Me.Text = "None Found"
                WebBrowser1.DocumentText = "<font face='Arial'><b>No PostTrans updates were found for this version of " & settings.AccountsAppNameShort & "...</b></font>"
            End If

        Catch ex As Exception
            MsgBox("Failed to contact server", MsgBoxStyle.Critical, ApplicationName)
        End Try

    End Sub

    Private Sub frmGetUpdate_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' This is placeholder text only; CheckForUpgrade overwrites both the title and the page
        ' once Timer1 runs it.
        Me.Text = "Checking for updates... Please wait..."
        WebBrowser1.DocumentText = "Checking for updates... Please wait..."
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The timer is disabled before the check, so the check runs once per enabling even if the
        ' message boxes inside it keep the tick handler busy past the interval.
        Timer1.Enabled = False
        Try
            CheckForUpgrade()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The form is hidden rather than closed, so it keeps the values fetched by CheckForUpgrade
        ' for the next time it is shown.
        Me.Hide()
    End Sub
    Private Sub Button5_Click(sender As Object, e As EventArgs)
        Try
            ' The rollback only acts when the user answers Yes and the registry holds the path of
            ' an existing _PREV file written by downloadAndRunUpgrade.
            If MsgBox("Are you sure you, and all other network users, want to roll back to previous version?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then
                Dim PREV_Version As String = Globals.Tools.Registry.getLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "PREV_Version", "")
                If My.Computer.FileSystem.FileExists(PREV_Version) Then
                    ' Removing _PREV gives back the live installer name in the same folder, so
                    ' Tool_PREV.msi becomes Tool.msi. The live file is deleted first so that name
                    ' is free.
                    Dim PREV_VersionFileName As String = PREV_Version.Replace("_PREV", "")
                    If My.Computer.FileSystem.FileExists(PREV_VersionFileName) Then
                        My.Computer.FileSystem.DeleteFile(PREV_VersionFileName)
                    End If

                    My.Computer.FileSystem.RenameFile(PREV_Version, PREV_VersionFileName)
                    ' The registry entry is cleared so the same backup is not offered for rollback
                    ' again.
                    Globals.Tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "PREV_Version", "")

                    ' The same helper call used after a fresh download applies the rollback.
                    Process.Start((settings.LocalWokingDirectory & "\PostTransDonkey.exe").Replace("\", IO.Path.DirectorySeparatorChar), "/upgrade")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs)
        Try
            ' The warning is titled with nextversiondownloadText1. That same text then becomes the
            ' Yes/No question in downloadAndRunUpgrade, and nextversiondownloadURL1 becomes its
            ' file list.
            MsgBox("The following page will allow you to upgrade to a version for a newer version of your " & settings.AccountsAppNameShort & " system.  You should only apply the correct version for the version of PostTrans for the correct version of " & settings.AccountsAppNameShort & "." & vbCrLf & vbCrLf &
                   "Otherwise you should use the [Install Update] button to upgrade for same version of " & settings.AccountsAppNameShort & "",
                   MsgBoxStyle.Information, nextversiondownloadText1)

            downloadAndRunUpgrade(nextversiondownloadText1, nextversiondownloadURL1)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs)
        Try
            Globals.Tools.Internet.OpenURLInBrowser("http://www.downloads.example/Sage-200/Download-Install/Upgrade")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' CheckForUpgrade enables Button2 only when changes were found; the button sends the user
        ' to the download page rather than downloading in place.
        Globals.Tools.Internet.OpenURLInBrowser("http://www.downloads.example/Sage-200/Download-Install/Upgrade")
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Desc is the Yes/No question. DownloadList is comma-separated: the first entry is a full URL,
    ''' and each later entry is a file name taken relative to the first entry's folder.
    ''' </summary>
    Sub downloadAndRunUpgrade(Desc As String, DownloadList As String)
        Try
            If MsgBox(Desc, MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then

                Dim ErrorMessageText As String = ""
                ' These two position strings are updated before each risky step, so the Catch at
                ' the end can report the last stage reached.
                LastErrorPosition = "Do Update : "
                LastErrorPosition2 = "Initilisation"

                Dim TotalNoOfFiles As Long = 0
                Dim filename1log As String = ""
                ' A trailing comma is added so the last entry is terminated like the others. This
                ' first pass only counts entries, so that progress can show "file n of total".
                Dim ListOfFiles As String = DownloadList & ","
                filename1log = Globals.Tools.Text.ExtractCode(ListOfFiles, True, ",")
                Do While filename1log <> ""
                    TotalNoOfFiles = TotalNoOfFiles + 1
                    filename1log = Globals.Tools.Text.ExtractCode(ListOfFiles, True, ",")
                Loop

                Dim fileNum As Long = 0
                Dim filesSuccessFullyCopied As Long = 0

                Dim SourcePath As String = ""
                Dim MSIFilePath As String = ""
                Dim ListOfFilesForNetWork As String = ""

                filename1log = ""
                ' The list is rebuilt because the counting pass used up ListOfFiles.
                ListOfFiles = DownloadList & ","
                filename1log = Globals.Tools.Text.ExtractCode(ListOfFiles, True, ",")
                Do While filename1log <> ""

                    fileNum = fileNum + 1

                    LastErrorPosition2 = ("Downloading 1 " & filename1log)
                    txtRegistration.Text = " Downloading file " & fileNum & " of " & TotalNoOfFiles
                    Me.Refresh()
                    ' DoEvents lets the progress label repaint between downloads, since the loop
                    ' runs on the UI thread.
                    System.Windows.Forms.Application.DoEvents()

                    Dim FileNameOnly As String = Globals.Tools.Text.ExtractLastWord(filename1log, "/", 0)

                    If fileNum = 1 Then
                        SourcePath = filename1log.Substring(0, Len(filename1log) - Len(FileNameOnly))
                        MSIFilePath = settings.LocalWokingDirectory & FileNameOnly
                    Else
                        filename1log = SourcePath & filename1log
                    End If

                    LastErrorPosition2 = ("DownloadFile 2 " & filename1log)
                    If DownloadFile(filename1log, settings.LocalWokingDirectory & "\" & FileNameOnly) Then
                        filesSuccessFullyCopied = filesSuccessFullyCopied + 1
                    End If

                    ' Names are collected whether or not their download succeeded; the network
                    ' step below runs only if every download did.
                    ListOfFilesForNetWork = ListOfFilesForNetWork & FileNameOnly & ","
                    filename1log = Globals.Tools.Text.ExtractCode(ListOfFiles, True, ",")
                Loop

                LastErrorPosition2 = "Process"

                ' The network folder is left untouched unless every listed file was downloaded. If
                ' no entry is read, MSIFilePath stays empty and the block is skipped.
                If filesSuccessFullyCopied = TotalNoOfFiles Then

                    'back up old up stream version(so it can be reinstalled at a later date)
                    If MSIFilePath <> "" Then

                        filename1log = ""
                        filename1log = Globals.Tools.Text.ExtractCode(ListOfFilesForNetWork, True, ",")
                        Do While filename1log <> ""

                            'rename any .msi to have the sage 200 removed if needed
                            For i = (Year(Now()) - 10) To Year(Now()) + 1
                                ' The text compare is case-insensitive, and every year from ten
                                ' years ago through next year is tried. For year Y, Tool200_Y.msi
                                ' is renamed locally to Tool.msi, replacing any older file of that
                                ' name, and the new name is used for the remaining steps.
                                If InStr(filename1log, "_" & i, CompareMethod.Text) Then
                                    Dim filenameReplaceSage200 As String = filename1log.Replace("200_" & i, "")
                                    If My.Computer.FileSystem.FileExists(settings.LocalWokingDirectory & "\" & filenameReplaceSage200) Then
                                        My.Computer.FileSystem.DeleteFile(settings.LocalWokingDirectory & "\" & filenameReplaceSage200)
                                    End If
                                    My.Computer.FileSystem.RenameFile(settings.LocalWokingDirectory & "\" & filename1log,
                                                                     filenameReplaceSage200)
                                    filename1log = filenameReplaceSage200
                                    Exit For
                                End If
                            Next


                            ' For Tool.msi this gives Tool_PREV.msi, the backup name that
                            ' Button5_Click later reads back from the registry.
                            Dim filenameMSIPrevName As String = filename1log.Replace(".msi", "_PREV.msi")

                            LastErrorPosition2 = ("DeleteFile 1 " & settings.NetWorkDirectory & "\" & filenameMSIPrevName & " to " & settings.NetWorkDirectory & "\" & filenameMSIPrevName)
                            ' CopyFile without the overwrite flag throws when the target exists,
                            ' so the stale backup is deleted first. The live network file is
                            ' deleted before the local copy is placed for the same reason.
                            If My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & "\" & filenameMSIPrevName) Then
                                My.Computer.FileSystem.DeleteFile(settings.NetWorkDirectory & "\" & filenameMSIPrevName)
                            End If

                            If My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & "\" & filename1log) Then
                                LastErrorPosition2 = ("copy 2 " & settings.NetWorkDirectory & "\" & filename1log & " to " & settings.NetWorkDirectory & "\" & filenameMSIPrevName)
                                My.Computer.FileSystem.CopyFile(settings.NetWorkDirectory & "\" & filename1log, settings.NetWorkDirectory & "\" & filenameMSIPrevName)
                                ' The path is stored only when there was a live network file to
                                ' back up, so a first install leaves any earlier registry value
                                ' unchanged.
                                Globals.Tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings", "PREV_Version", settings.NetWorkDirectory & "\" & filenameMSIPrevName)
                            End If

                            LastErrorPosition2 = ("delete 4 " & settings.NetWorkDirectory & "\" & filename1log)
                            'delete files on network
                            If My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & "\" & filename1log) Then
                                My.Computer.FileSystem.DeleteFile(settings.NetWorkDirectory & "\" & filename1log)
                            End If

                            LastErrorPosition2 = ("copy 3 " & settings.LocalWokingDirectory & "\" & filename1log & " to " & settings.NetWorkDirectory & "\" & filename1log)
                            'move local to network downloads
                            My.Computer.FileSystem.CopyFile(settings.LocalWokingDirectory & "\" & filename1log, settings.NetWorkDirectory & "\" & filename1log)

                            LastErrorPosition2 = ("delete 4 " & settings.LocalWokingDirectory & "\" & filename1log)
                            If My.Computer.FileSystem.FileExists(settings.LocalWokingDirectory & "\" & filename1log) Then
                                My.Computer.FileSystem.DeleteFile(settings.LocalWokingDirectory & "\" & filename1log)
                            End If

                            filename1log = Globals.Tools.Text.ExtractCode(ListOfFilesForNetWork, True, ",")
                        Loop

                        ' The form is hidden and the user is asked to close Excel before the
                        ' helper is started, so the launch happens only after the message is
                        ' dismissed.
                        Me.Hide()
                        MsgBox("Please save your work and close Excel to apply upgrade...", MsgBoxStyle.Information, ApplicationName)

                        LastErrorPosition2 = "Run " & settings.LocalWokingDirectory & "\PostTransDonkey.exe /upgrade"

                        Process.Start((settings.LocalWokingDirectory & "\PostTransDonkey.exe").Replace("\", IO.Path.DirectorySeparatorChar), "/upgrade")
                    End If
                End If
            End If
        Catch ex As Exception
            ' The message pairs the error text with both position strings, for example "At
            ' Position:Do Update : :copy 3 ...", showing which step failed. The same text plus the
            ' exception details goes to the log.
            Dim UserMessage As String = "ErrorMessage: " & Err.Description & vbCrLf & vbCrLf &
                        "At Position:" & LastErrorPosition & ":" & LastErrorPosition2
            MsgBox(UserMessage, MsgBoxStyle.Critical, ApplicationName)

            Globals.Tools.logs.LogErrorMessage("ErrorMessage: " & Err.Description & " At Position:" & LastErrorPosition & ":" & LastErrorPosition2)
            Globals.Tools.logs.LogErrorMessage(ex.Message)
            Globals.Tools.logs.LogErrorMessage(ex.Source)
            Globals.Tools.logs.LogErrorMessage(ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' downloadAndRunUpgrade counts a file as fetched only when this returns True for the given
    ''' source URL and local target path.
    ''' </summary>
    Function DownloadFile(SourceUrl As String, Filename As String) As Boolean
        DownloadFile = False

    End Function

End Class
