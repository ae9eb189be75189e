' Runs the interactive client install. On load it works out the product folder through
' Globals.Installation, sets the title and prompt, and logs the run context. Clicking the button
' counts the files and waits until no EXCEL process is running. It then mirrors four folders from
' the network path into the local working directory, advancing a progress bar, and finally
' launches the local helper executable with /install. noFiles must be set before any syncFolder
' call so updateProgress can compute a percentage, and filecount is passed ByRef so the count
' accumulates across all four folders.
Imports System.Environment
Imports System.IO
Imports System.Security.Principal

Public Class Form1
    ''' <summary>
    ''' Receives the code returned by initForClientInstall; it is only written to the log.
    ''' </summary>
    Dim AppId As String = ""
    ''' <summary>
    ''' Total set at the start of each click; while it is zero, updateProgress leaves the bar
    ''' untouched.
    ''' </summary>
    Dim noFiles As Int64 = 0
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If My.Computer.FileSystem.FileExists("C:\ThisIsAdevMachine.flg") = True Then
            Globals.runningOnDevMachine = True
        End If
        Globals.ApplicationName = "PostTrans Client Install"
        Me.Text = Globals.ApplicationName & " " & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, ".")
        ' The label below reads startMenuDirectory, which initForClientInstall fills in, so this
        ' call has to come first.
        AppId = Globals.Installation.initForClientInstall()
        Label1.Text = "Install " & Globals.Installation.startMenuDirectory & "?" & vbCrLf & "IMPORTANT: Please make sure Excel is closed"
        ' The empty entry separates this run from earlier runs in the shared log.
        debugLogToAddinExpressFolder("")
        debugLogToAddinExpressFolder("============ Client install for PostTrans " & AppId & " =============")
        debugLogToAddinExpressFolder("Is elevated:" & isElevatedTxt())
        debugLogToAddinExpressFolder("User:" & Environment.UserName)
    End Sub

    ''' <summary>
    ''' Under UAC the Administrators role is in the token only in an elevated process, so this
    ''' reflects elevation rather than group membership.
    ''' </summary>
    Public Function isElevated() As Boolean
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Function isElevatedTxt() As String
        If isElevated() Then
            Return "Yes"
        Else
            Return "No"
        End If
    End Function
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click

        ' Records where the work started so the catch block can report it.
        Globals.LastErrorPosition = Globals.ApplicationName

        Try

            noFiles = Globals.Installation.GetNoInstallFiles()
            ' Starts at 1 and rises by one for every listed file in all four folders.
            ' updateProgress caps the result at 100, so the bar cannot exceed its range.
            Dim filecount As Int64 = 1

            ProgressBar1.Visible = True
            ProgressBar1.Value = 0
            debugLogToAddinExpressFolder("install started")
            ' Lets the bar appear before the blocking work begins.
            Application.DoEvents()

            Dim counter As Int64 = 0
            ' Each pass shows a modal prompt, then checks again. Counter values 1 to 3 only
            ' prompt; on the fourth check with EXCEL still running, End terminates the program.
            While Globals.Installation.IsExcelProcessRunning = True
                counter += 1
                If counter > 3 Then
                    MsgBox("Please close Excel.exe process by rebooting.  This install program will close.", MsgBoxStyle.Critical, Globals.ApplicationName)
                    End
                Else
                    MsgBox("Please close Excel.", MsgBoxStyle.Critical, Globals.ApplicationName)
                End If
            End While

            ' The root folder comes first, then the subfolders; each call adds its files to
            ' filecount.
            syncFolder(filecount, Globals.Installation.CommonNetworkPath, Globals.Installation.LocalWokingDirectory)
            syncFolder(filecount, Globals.Installation.CommonNetworkPath & "\Examples", Globals.Installation.LocalWokingDirectory & "\Examples")
            syncFolder(filecount, Globals.Installation.CommonNetworkPath & "\Tags", Globals.Installation.LocalWokingDirectory & "\Tags")
            syncFolder(filecount, Globals.Installation.CommonNetworkPath & "\Network", Globals.Installation.LocalWokingDirectory & "\Network")
            debugLogToAddinExpressFolder("install finished " & filecount & " files")

            Dim donkeyFile As String = Globals.Installation.LocalWokingDirectory & "\PostTransDonkey.exe"
            Globals.LastErrorPosition2 = "run donkey  /install " & donkeyFile
            debugLogToAddinExpressFolder("run " & donkeyFile & " /install")
            Label1.Text = "Installing into Excel"
            Application.DoEvents()
            Tools.WaitFor(3)
            ' The form is hidden before the helper starts. The End after the Try ends this program
            ' whether the launch succeeded or failed, and it does not wait for the helper.
            Me.Hide()
            System.Diagnostics.Process.Start(donkeyFile.Replace("\", IO.Path.DirectorySeparatorChar), "/install")

        Catch ex As Exception
            ' Err.Description carries the caught exception's message; the two position values show
            ' the last step recorded before the failure.
            Dim msg As String = "ErrorMessage: " & Err.Description & vbCrLf & vbCrLf & "At Position " & LastErrorPosition & ":" & Globals.LastErrorPosition2
            Me.Hide()
            MsgBox(msg, MsgBoxStyle.Critical, Globals.ApplicationName)
            debugLogToAddinExpressFolder("ErrorMessage: " & Err.Description & " At Position " & LastErrorPosition & ":" & Globals.LastErrorPosition2)
        End Try
        End
    End Sub

    ''' <summary>
    ''' Computes filecount / noFiles * 100, and CLng rounds half to even: 3 of 8 gives 37.5, which
    ''' becomes 38. The 50 ms sleep adds that delay for every file.
    ''' </summary>
    Sub updateProgress(ByVal filecount As Int64)
        If noFiles > 0 Then
            Dim newPercent As Int64 = CLng((filecount / noFiles) * 100)
            If newPercent > 100 Then
                newPercent = 100
            End If
            ProgressBar1.Value = CInt(newPercent)
        End If
        Application.DoEvents()
        System.Threading.Thread.Sleep(50)
    End Sub

    ''' <summary>
    ''' Looks only at the top-level files of Source, and GetFiles throws if the folder is missing,
    ''' which ends up in the click handler's catch. Excluded names are compared case-insensitively.
    ''' mustContain is matched against the upper-cased name but is not upper-cased itself, so it
    ''' only matches when given in upper case.
    ''' </summary>
    Sub syncFolder(ByRef filecount As Int64,
                              ByVal Source As String,
                              ByVal Destination As String,
                              Optional ByVal ExcludeFile As String = "",
                              Optional ByVal ExcludeFile2 As String = "",
                              Optional ByVal mustContain As String = "")
        ' Names the current folder pair for the error message.
        Globals.LastErrorPosition2 = "sync " & Source & " to " & Destination
        Dim dir As New DirectoryInfo(Source)
        Dim fileArray() As FileInfo = dir.GetFiles()

        For Each filedetails In fileArray
            If (filedetails.Name.ToUpper() <> ExcludeFile.ToUpper() And filedetails.Name.ToUpper() <> ExcludeFile2.ToUpper()) Then
                If mustContain <> "" Then
                    If filedetails.Name.ToUpper().Contains(mustContain) Then
                        Globals.Installation.compareAndCopyIfNewer(filedetails.Name, Source, Destination, True, True)
                    End If
                Else
                    Globals.Installation.compareAndCopyIfNewer(filedetails.Name, Source, Destination, True, True)
                End If
            End If
            ' Counts every listed file, copied or not, matching the plain file count from
            ' GetNoInstallFiles.
            filecount = filecount + 1
            Label1.Text = "Install " & filedetails.Name
            updateProgress(filecount)
        Next
    End Sub


End Class
