Public Class zInstallationVersionFile
    Public localVersionNoStr As String = ""
    Public CommonNetworkPathVersionNoStr As String = ""
    Public localVersionNo As Long = 0
    Public CommonNetworkPathVersionNo As Long = 0
    Public hasbeenRead As Boolean = False
    Public Sub writeVersion()
        Dim path As String = settings.LocalWokingDirectory & "\" & "README.txt"
        Dim contents As String = "DO NOT EDIT -->" &
        "<version>" & Format(My.Application.Info.Version.Major, "000") & _
            Format(My.Application.Info.Version.Minor, "000") & _
            Format(My.Application.Info.Version.Build, "000") & _
            Format(My.Application.Info.Version.Revision, "000") & "</version>" & _
        "<versionStr>" & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, ".") & "</versionStr>" & _
        vbCrLf & vbCrLf & _
       "This file is used by PostTrans to do network updates" & vbCrLf
        If Not Tools.file.WriteTextToFile(path, contents) Then
            MsgBox("PostTrans failed to write to the repository directory at " & path & ".  " &
                  "It needs full access to this directory." & vbCrLf & vbCrLf &
                  "Other users will not get the message to upgrade until this file has been updated." & vbCrLf & vbCrLf &
                  "Please give rights and try again.", MsgBoxStyle.Critical, ApplicationName)
        End If

    End Sub
    Public Sub readBothVersions(CommonNetworkPath As String)
        Dim path As String = settings.LocalWokingDirectory & "\" & "README.txt"

        hasbeenRead = False
        Dim contents As String = ""
        Tools.file.ReadFileToText(path, contents)
        localVersionNoStr = Tools.Tags.HTMLGetSectionFromTag("versionStr", contents)
        localVersionNo = CLng(Val(Tools.Tags.HTMLGetSectionFromTag("version", contents)))
        debugLogToAddinExpressFolder("readBothVersions local " & localVersionNoStr)

        path = CommonNetworkPath & "\README.txt"
        If My.Computer.FileSystem.FileExists(path) Then
            Tools.file.ReadFileToText(path, contents)
            CommonNetworkPathVersionNoStr = Tools.Tags.HTMLGetSectionFromTag("versionStr", contents)
            CommonNetworkPathVersionNo = CLng(Val(Tools.Tags.HTMLGetSectionFromTag("version", contents)))
            debugLogToAddinExpressFolder("readBothVersions network " & CommonNetworkPathVersionNoStr)
            hasbeenRead = True
        End If
    End Sub


End Class
Public Class zInstallation
    Private versionFile As New zInstallationVersionFile
    Private thisIsNewerVersionFlg As Boolean = False
    Public SetupWindowText As String = ""
    Public Sub setCommonNetworkPath(NewData As String)
        Dim NewCommonNetworkPath As String = Tools.Tags.HTMLGetSectionFromTag("commonNetworkFolder", NewData)
        Dim repoChangeFlag As Boolean = False

        If NewCommonNetworkPath = "" Then
            'CSV data might not have this, can be legacy, so default is reg entry commonNetworkFolder
            NewCommonNetworkPath = Tools.Registry.getLocalUser("Software\" & settings.settingsInRegistery & "\Settings", "ClientInstallDirectory", "")
        End If
        If NewCommonNetworkPath <> settings.CommonNetworkPath Then
            LastErrorPosition2 = "setCommonNetworkPath changed"
            If UCase(NewCommonNetworkPath) = "BLANK" Then
                settings.CommonNetworkPath = ""
                SetupWindowText = "Repository Directory = DISABLED "
            Else
                If My.Computer.FileSystem.DirectoryExists(NewCommonNetworkPath) Then
                    settings.CommonNetworkPath = NewCommonNetworkPath
                    repoChangeFlag = True
                    SetupWindowText = "Repository Directory =" & settings.CommonNetworkPath
                Else
                    SetupWindowText = "Repository Directory =" & NewCommonNetworkPath & " NOT VISIBLE"
                End If
            End If
            LastErrorPosition2 = "setCommonNetworkPath changed2"
            Tools.Registry.SaveLocalUser("Software\" & settings.settingsInRegistery & "\Settings", "ClientInstallDirectory", settings.CommonNetworkPath)

            If repoChangeFlag Then
                afterInitialise(True)
            End If

            debugLogToAddinExpressFolder("commonNetworkFolder = " & NewCommonNetworkPath)
        End If

    End Sub

    Public Function afterInitialise(Optional dontDoUpgrade As Boolean = False) As Boolean
        Dim quit As Boolean = False
        Try
            LastErrorPosition2 = "afterInitialise versionFile.writeVersion()"
            quit = True
            versionFile.writeVersion()

            LastErrorPosition2 = "afterInitialise Stage2"
            settings.CommonNetworkPath = Tools.Registry.getLocalUser("Software\" & settings.settingsInRegistery & "\Settings", "ClientInstallDirectory", "")

            Dim PathToTheCommonNetworkPath As String = settings.CommonNetworkPath & "\"



            LastErrorPosition2 = "afterInitialise Stage3"
            If compareAndCopyIfNewer("PostTransDonkey.exe", settings.LocalWokingDirectory & "\" & "Tags", settings.LocalWokingDirectory, True) Then
                debugLogToAddinExpressFolder("Tags/PostTransDonkey.exe  is newer and was updated")
            End If

            '3 versions of the PostTransDonkey shortcut
            LastErrorPosition2 = "afterInitialise Stage6"
            Dim Folder As String = ""
            Select Case settings.AccountsAppID
                Case "50"
                    Folder = "PostTrans for Sage 50"
                Case "200"
                    Folder = "PostTrans for Sage 200"
                Case Else
                    Folder = "PostTrans Online"
            End Select

            LastErrorPosition2 = "afterInitialise Stage7"

            If Not CheckShortCutFolderExists(Folder) Then
                debugLogToAddinExpressFolder("/createShortCuts cause no folder " & Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\Programs\" & Folder)

                If My.Computer.FileSystem.FileExists(settings.LocalWokingDirectory & "\" & "PostTransDonkey.exe") Then
                    Tools.file.ExecuteProcessWithArg(settings.LocalWokingDirectory & "\" & "PostTransDonkey.exe", "/createShortCuts")
                End If
            Else
                debugLogToAddinExpressFolder("check /createShortCuts folder exists " & Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\Programs\" & Folder)
            End If


            If settings.CommonNetworkPath.Length > 5 Then
                Dim repoChangeFlg As Boolean = False
                SetupWindowText = "Repository Directory =" & settings.CommonNetworkPath
                LastErrorPosition2 = "afterInitialise Stage4"
                If My.Computer.FileSystem.DirectoryExists(settings.CommonNetworkPath) Then

                    If compareAndCopyIfNewer("PostTransDonkey.exe", PathToTheCommonNetworkPath, settings.LocalWokingDirectory, False) Then
                        debugLogToAddinExpressFolder("CommonNetworkPath PostTransDonkey is newer")
                    End If


                    LastErrorPosition2 = "afterInitialise Stage5"
                    versionFile.readBothVersions(PathToTheCommonNetworkPath)

                    If versionFile.hasbeenRead Then
                        If versionFile.CommonNetworkPathVersionNo > versionFile.localVersionNo Then
                            repoChangeFlg = True
                            debugLogToAddinExpressFolder("CommonNetworkPath version is newer " & versionFile.CommonNetworkPathVersionNoStr)
                        ElseIf versionFile.CommonNetworkPathVersionNo < versionFile.localVersionNo Then
                            thisIsNewerVersionFlg = True
                            'if the local version is higher then server, then we need to push this version to the server when idle time allows
                        End If
                    Else
                        thisIsNewerVersionFlg = True
                        'everythings new on the common folder, so lets upgrade it
                    End If

                    uploadRegfilesIfNeedBe()

                    LastErrorPosition2 = "afterInitialise Stage8"
                    If repoChangeFlg Then
                        If dontDoUpgrade Then
                            MsgBox("PostTrans has a newer version available.  Please reboot Excel to upgrade.", MsgBoxStyle.Information, ApplicationName)
                        Else
                            If compareAndCopyIfNewer("PostTransDonkey.exe", PathToTheCommonNetworkPath, settings.LocalWokingDirectory, True) Then
                                debugLogToAddinExpressFolder("PostTransDonkey.exe updated")
                            End If
                            If compareAndCopyIfNewer("readme.txt", PathToTheCommonNetworkPath, settings.LocalWokingDirectory, True) Then
                                debugLogToAddinExpressFolder("readme.txt updated")
                            End If

                            LastErrorPosition2 = "afterInitialise Stage9"
                            Tools.file.ExecuteProcessWithArg(settings.LocalWokingDirectory & "\" & "PostTransDonkey.exe", "/upgradeFromCommonNetworkPath")
                            quit = False
                            debugLogToAddinExpressFolder("run " & settings.LocalWokingDirectory & "\" & "PostTransDonkey.exe " & "/upgradeFromCommonNetworkPath")
                            excelHelper.ApplicationClose()
                        End If
                    End If
                Else
                    SetupWindowText = "Repository Directory =" & settings.CommonNetworkPath & " NOT VISIBLE"
                End If
            End If

        Catch ex As Exception
            Dim TracePosition As String = "ErrorMessage: " & Err.Description & vbCrLf & vbCrLf & "At Position " & LastErrorPosition & ":" & LastErrorPosition2

            Tools.logs.LogErrorMessage("ErrorMessage: " & Err.Description & " At Position " & LastErrorPosition & ":" & LastErrorPosition2)
            debugLogToAddinExpressFolder("ErrorMessage: " & Err.Description & " At Position " & LastErrorPosition & ":" & LastErrorPosition2)
        End Try


        Return quit
    End Function
    Private Function CheckShortCutFolderExists(folderName As String) As Boolean
        Dim result As Boolean = False
        Try

            Dim PathToShortCuts As String = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\Programs"
            If My.Computer.FileSystem.DirectoryExists(PathToShortCuts) Then
                Dim PathToShortCut As String = PathToShortCuts & "\" & folderName
                result = My.Computer.FileSystem.DirectoryExists(PathToShortCut)
                Exit Try
            End If


        Catch ex As Exception

        End Try

        Return result
    End Function

    Public Sub pushUpdatesToCommonFolder()
        Try
            Tools.file.ExecuteProcessWithArg(settings.LocalWokingDirectory & "\" & "PostTransDonkey.exe", "/upgradeToCommonNetworkPath")
        Catch ex As Exception

        End Try
    End Sub
    Public Function thisIsNewerVersion() As Boolean
        Return thisIsNewerVersionFlg
    End Function
    Public Sub thisIsNewerVersionReset()
        thisIsNewerVersionFlg = False
    End Sub
    Private Function compareAndCopyIfNewer(filename As String, source As String, Destination As String, andCopy As Boolean) As Boolean
        Dim IsNewer As Boolean = False
        Try
            With My.Computer.FileSystem
                If .FileExists(Destination & "\" & filename) And .FileExists(source & "\" & filename) Then
                    If .GetFileInfo(source & "\" & filename).LastWriteTime > .GetFileInfo(Destination & "\" & filename).LastWriteTime Then
                        'The Repository version is newer, update localDisk
                        If andCopy Then
                            .CopyFile(source & "\" & filename, Destination & "\" & filename, True)

                            debugLogToAddinExpressFolder("Copied " & source & "\" & filename & " to " & Destination & "\" & filename)
                        End If
                        IsNewer = True
                    End If
                End If
            End With
        Catch ex As Exception
            debugLogToAddinExpressFolder("ERROR Failed Copied " & source & "\" & filename & " to " & Destination & "\" & filename)
        End Try

        Return IsNewer
    End Function

    Public Sub uploadRegfilesIfNeedBe()
        Dim PathToTheCommonNetworkPath As String = settings.CommonNetworkPath & "\"
        Dim RegistrationPath As String = PathToTheCommonNetworkPath & "Network"

        Try
            Select Case settings.AccountsAppID
                Case "50"
                    If Not My.Computer.FileSystem.FileExists(RegistrationPath & "\POSTTRAN50.DAT") Then
                        Tools.file.CheckDirectoryExistsOrCreate(RegistrationPath)

                        debugLogToAddinExpressFolder("CommonNetworkPath copy registration " & RegistrationPath & "\POSTTRAN50.DAT  to " & PathToTheCommonNetworkPath & "\Network\" & "POSTTRAN50.DAT")
                        My.Computer.FileSystem.CopyFile(settings.LocalWokingDirectory & "\" & "Network\" & "POSTTRAN50.DAT",
                                                        PathToTheCommonNetworkPath & "\Network\" & "POSTTRAN50.DAT")
                        My.Computer.FileSystem.CopyFile(settings.LocalWokingDirectory & "\" & "Network\" & "POSTTRAN50EXTRA.DAT",
                                                        PathToTheCommonNetworkPath & "\Network\" & "POSTTRAN50EXTRA.DAT")
                    Else

                    End If


                Case "200"
                    If Not My.Computer.FileSystem.FileExists(RegistrationPath & "\POSTTRAN200.DAT") Then
                        Tools.file.CheckDirectoryExistsOrCreate(RegistrationPath)
                        debugLogToAddinExpressFolder("CommonNetworkPath copy registration " & RegistrationPath & "\POSTTRAN200.DAT  to " & PathToTheCommonNetworkPath & "\Network\" & "POSTTRAN200.DAT")
                        My.Computer.FileSystem.CopyFile(settings.LocalWokingDirectory & "\" & "Network\" & "POSTTRAN200.DAT",
                                                        PathToTheCommonNetworkPath & "\Network\" & "POSTTRAN200.DAT")
                        My.Computer.FileSystem.CopyFile(settings.LocalWokingDirectory & "\" & "Network\" & "POSTTRAN200EXTRA.DAT",
                                                        PathToTheCommonNetworkPath & "\Network\" & "POSTTRAN200EXTRA.DAT")
                        My.Computer.FileSystem.CopyFile(settings.LocalWokingDirectory & "\" & "Network\" & "POSTTRAN200MAN.DAT",
                                                        PathToTheCommonNetworkPath & "\Network\" & "POSTTRAN200MAN.DAT")
                        My.Computer.FileSystem.CopyFile(settings.LocalWokingDirectory & "\" & "Network\" & "POSTTRAN200PROJ.DAT",
                                                        PathToTheCommonNetworkPath & "\Network\" & "POSTTRAN200PROJ.DAT")
                    Else

                    End If

                Case Else
                    'Online does not need registration


            End Select

        Catch ex As Exception

        End Try
    End Sub
End Class


Public Class zfileImportMode
    Private Const opt0 As String = "0 Single file at a time"
    Private Const opt1 As String = "1 All files in dir. in Name order + Archive to Move dir."
    Private Const opt2 As String = "2 All files In dir. In Date order + Archive to Move dir."
    Public Sub loadAndSetOption(l As ComboBox, t As String)
        l.Items.Clear()
        l.Items.Add(opt0)
        l.Items.Add(opt1)
        l.Items.Add(opt2)
        Select Case t
            Case "1"
                l.Text = opt1
            Case "2"
                l.Text = opt2
            Case Else
                l.Text = opt0
        End Select

    End Sub
    Public Sub SetOptionLabel(l As ComboBox, label As Label)
        Select Case l.Text.Substring(0, 1)
            Case "1", "2"
                label.Text = "Import all files matching file criteria.  Last column has file name appended, " &
                                "And move to Move Directory after import to sheet."
            Case Else
                label.Text = "If the Tag THImportFullName " &
                                "Is In the header Of template, Then PostTrans will move this file To the following directory " &
                                "On successful import."
        End Select
    End Sub
End Class
