''' <summary>
''' Holds application-wide paths, names and constants, and fills them in at startup from per-user
''' registry values, marker files and where the definitions database is found. initialise does its
''' main work once per instance, guarded by init. It resolves the working directory, derives the
''' network, tags and examples folders from it, points logging at the network folder, and offers an
''' installer upgrade. It then starts a background thread that warms up the registration connection.
''' The nested zglobalSettings and zexampleVersion classes both keep small tag-formatted files in
''' NetWorkDirectory, so that folder must be set before their members are used.
''' </summary>
Public Class zSettings

    ''' <summary>
    ''' Set True at the end of the first successful pass of initialise, so later calls skip straight
    ''' to starting the warm-up thread.
    ''' </summary>
    Private init As Boolean = False

    Public LocalWokingDirectory As String = ""
    Public LocalTagsDirectory As String = ""

    Public NetWorkDirectory_Examples As String = ""

    Public AccountsAppName As String = ""
    Public AccountsAppNameShort As String = ""
    Public NetWorkDirectory As String = ""
    Public CommonNetworkPath As String = ""
    Public AccountsAppID = "200"
    Public AccountsAppVersion As Long = 2020
    Public DefinitionsConnectionStr As String = ""


    Public systemSettingsInColumn = 1

    Public settingsSheetRange = "A1:C200"
    Public settingsSheetName = "PostTransSettings"

    Public settingsInRegistery = "PostTran200"
    ''' <summary>
    ''' Comma-separated list of registry key names; the first entry matches settingsInRegistery.
    ''' </summary>
    Public settingsRegNameAll = "PostTran200,POSTTRAN200MAN,POSTTRAN200PROJ,POSTTRAN200EXTRA"

    Public AccountsName As String = "Sage 200"
    Public webSiteBaseURL = "http://www.journalentry.example/"

    ''' <summary>
    ''' The two lookup markers are read by ShouldDoAFullNameSearch: either one typed alone asks for
    ''' all entries, and either one inside the text asks for a name search.
    ''' </summary>
    Public LookupSearchAllCode = "$"
    Public LookupSearchAllCode2 = " "

    ''' <summary>
    ''' CSS block for generated HTML; htmlStyleSmaller below is the same rule set with table and
    ''' body at 12px instead of 13px.
    ''' </summary>
    Public htmlStyle = "<style>table {font-size:13px;font-family:arial;} body {font-size:13px;font-family:arial;}  small {font-size:11px;font-family:arial;} strong {font-family:arial;color:red;font-weight: bold;} </style>"
    Public htmlStyleSmaller = "<style>table {font-size:12px;font-family:arial;} body {font-size:12px;font-family:arial;} small {font-size:11px;font-family:arial;} strong {font-family:arial;color:red;font-weight: bold;} </style>"

    Public globalSettings As New zglobalSettings

    Public moreThanOneLoaded As Boolean = False
    Public isRunningOn64Bits As Boolean = False

    Public couldNotOpenToolkitbeacuseOf64Bits As Boolean = False

    ''' <summary>
    ''' initialise calls this unconditionally during its first pass, so the flag is True after any
    ''' instance has initialised.
    ''' </summary>
    Public Sub setMoreThanOneLoaded()
        moreThanOneLoaded = True
    End Sub


    ''' <summary>
    ''' Seeds the server registration name from the local registry key name; initialise assigns it
    ''' again for application ID "200".
    ''' </summary>
    Public Sub New()
        settingsRegNameOnServer = settingsInRegistery
    End Sub
    ''' <summary>
    ''' Keeps global options in PostTrans_Global_Settings.txt in the network folder. Each get and
    ''' set method calls load the first time it is used. Because setters load first, a value that is
    ''' set is not later overwritten by a lazy load. Setters only change memory; save must be called
    ''' to write the file.
    ''' </summary>
    Class zglobalSettings
        Private Simply_DataKey As String = ""
        Private RegisterPath As String = ""
        Private MSSQLuserName As String = ""
        Private MSSQLpassword As String = ""
        Private MSSQLuse As Boolean = False

        Private readIn As Boolean = False
        Private LockOutSettings As Boolean = False
        ''' <summary>
        ''' Returns True when the file was read and parsed, and False when it could not be read or
        ''' an exception occurred.
        ''' </summary>
        Public Function load()
            Try
                Dim itext As String = ""
                load = True
                Dim filename As String = settings.NetWorkDirectory & "\PostTrans_Global_Settings.txt"
                ' If the file cannot be read, the fields keep their current values and readIn is
                ' still set below, so later getters do not retry and return defaults.
                If tools.file.ReadFileToText(filename, itext) Then
                    ' The entity is turned back into a pound sign before any tag values are taken,
                    ' so values holding that character come through intact.
                    itext = Replace(itext, "&pound;", "£")
                    Simply_DataKey = tools.Tags.HTMLGetSectionFromTag("simplypostDataKey", itext, "", 0)
                    MSSQLuserName = tools.Tags.HTMLGetSectionFromTag("MSSQLuser", itext, "", 0)
                    RegisterPath = tools.Tags.HTMLGetSectionFromTag("RegisterPath", itext, "", 0)
                    Dim txt As String
                    txt = tools.Tags.HTMLGetSectionFromTag("LockOutSettings", itext, "", 0)

                    ' Only the exact text "Y" switches the option on; a missing tag, a blank value
                    ' or any other text leaves it off.
                    If txt = "Y" Then
                        LockOutSettings = True
                    Else
                        LockOutSettings = False
                    End If

                    txt = tools.Tags.HTMLGetSectionFromTag("MSSQLpassword", itext, "", 0)

                    ' The password is stored encrypted; an empty value is kept as empty and is
                    ' never passed to the decryption routine.
                    If txt <> "" Then
                        txt = tools.Encript.Dycript(txt)
                    End If

                    MSSQLpassword = txt
                    txt = tools.Tags.HTMLGetSectionFromTag("MSSQLuse", itext, "", 0)

                    If txt = "Y" Then
                        MSSQLuse = True
                    Else
                        MSSQLuse = False
                    End If

                Else
                    load = False
                End If
                ' This is not reached when an exception is thrown, so in that case the next getter
                ' or setter calls load again.
                readIn = True
            Catch ex As Exception
                load = False
            End Try
        End Function
        ''' <summary>
        ''' Rewrites the whole file from the in-memory fields, using the same tags and Y/N
        ''' convention that load reads. It reports False only when an exception is thrown; the
        ''' result of WriteTextToFile is not checked.
        ''' </summary>
        Public Function save()
            save = True
            Try
                Dim filename As String = settings.NetWorkDirectory & "\PostTrans_Global_Settings.txt"
                Dim itext As String = "<simplypostDataKey>" + Simply_DataKey + "</simplypostDataKey>" & vbCrLf
                itext = itext & "<MSSQLuser>" + MSSQLuserName + "</MSSQLuser>" & vbCrLf
                itext = itext & "<RegisterPath>" + RegisterPath + "</RegisterPath>" & vbCrLf

                If LockOutSettings = True Then
                    itext = itext & "<LockOutSettings>" + "Y" + "</LockOutSettings>" & vbCrLf
                Else
                    itext = itext & "<LockOutSettings>" + "N" + "</LockOutSettings>" & vbCrLf
                End If
                ' The password is encrypted only when it is non-empty, which matches load skipping
                ' decryption for an empty tag.
                If MSSQLpassword <> "" Then
                    itext = itext & "<MSSQLpassword>" + tools.Encript.Encript(MSSQLpassword) + "</MSSQLpassword>" & vbCrLf
                Else
                    itext = itext & "<MSSQLpassword></MSSQLpassword>" & vbCrLf
                End If

                If MSSQLuse = True Then
                    itext = itext & "<MSSQLuse>" + "Y" + "</MSSQLuse>" & vbCrLf
                Else
                    itext = itext & "<MSSQLuse>" + "N" + "</MSSQLuse>" & vbCrLf
                End If
                tools.file.WriteTextToFile(filename, itext, -1, -1)

            Catch ex As Exception
                save = False
            End Try
        End Function
        ''' <summary>
        ''' The getters below all follow the same pattern: load on first use, then return the field.
        ''' </summary>
        Public Function getSimply_DataKey() As String
            If readIn = False Then
                load()
            End If
            getSimply_DataKey = Simply_DataKey
        End Function
        Public Sub setSimply_DataKey(t As String)
            If readIn = False Then
                load()
            End If
            Simply_DataKey = t
        End Sub
        Public Function getRegisterPath() As String
            If readIn = False Then
                load()
            End If
            getRegisterPath = RegisterPath
        End Function
        Public Sub setRegisterPath(t As String)
            If readIn = False Then
                load()
            End If
            RegisterPath = t
        End Sub

        Public Function getMSSQLuserName() As String
            If readIn = False Then
                load()
            End If
            getMSSQLuserName = MSSQLuserName
        End Function
        Public Sub setMSSQLuserName(t As String)
            If readIn = False Then
                load()
            End If
            MSSQLuserName = t
        End Sub
        Public Function getMSSQLpassword() As String
            If readIn = False Then
                load()
            End If
            getMSSQLpassword = MSSQLpassword
        End Function
        Public Sub setMSSQLpassword(t As String)

            If readIn = False Then
                load()
            End If
            MSSQLpassword = t
        End Sub
        Public Function getMSSQLuse() As Boolean
            If readIn = False Then
                load()
            End If
            getMSSQLuse = MSSQLuse
        End Function
        Public Sub setMSSQLuse(t As Boolean)

            If readIn = False Then
                load()
            End If
            MSSQLuse = t

        End Sub
        Public Function isLockOutSettingsON() As Boolean
            If readIn = False Then
                load()
            End If
            isLockOutSettingsON = LockOutSettings
        End Function

        Public Sub setLockOutSettings(t As Boolean)

            If readIn = False Then
                load()
            End If
            LockOutSettings = t

        End Sub


    End Class

    ''' <summary>
    ''' Tracks which application version last upgraded the example files, using
    ''' PostTrans_example_version.xml in the network folder.
    ''' </summary>
    Class zexampleVersion


        ''' <summary>
        ''' Returns True when the file is missing or unreadable, or when its stored version text
        ''' differs in any way from the running assembly version. It returns False when they match
        ''' or when an exception is thrown.
        ''' </summary>
        Public Function shouldExamplesBeUpgraded() As Boolean
            shouldExamplesBeUpgraded = False
            Try
                Dim itext As String = ""
                Dim filename As String = settings.NetWorkDirectory & "\PostTrans_example_version.xml"
                If tools.file.ReadFileToText(filename, itext) Then
                    itext = Replace(itext, "&pound;", "£")
                    Dim txt As String
                    txt = tools.Tags.HTMLGetSectionFromTag("version", itext, "", 0)
                    ' This is a plain text inequality, not an ordering, so an older running
                    ' version also triggers an upgrade.
                    If txt <> My.Application.Info.Version.ToString Then
                        shouldExamplesBeUpgraded = True
                    End If
                Else
                    shouldExamplesBeUpgraded = True

                End If
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Writes the running assembly version so the next call to shouldExamplesBeUpgraded returns
        ''' False; the function returns False only on an exception.
        ''' </summary>
        Public Function markExamplesBeenUpgraded()
            markExamplesBeenUpgraded = True
            Try

                Dim filename As String = settings.NetWorkDirectory & "\PostTrans_example_version.xml"
                Dim itext As String = "<version>" + My.Application.Info.Version.ToString + "</version>"
                tools.file.WriteTextToFile(filename, itext, -1, -1)

            Catch ex As Exception
                markExamplesBeenUpgraded = False
            End Try
        End Function

    End Class


    Public Sub initialise()

        Try
            ' Everything inside this block runs once per instance; a repeat call only starts
            ' another warm-up thread below.
            If init = False Then
                ' LastErrorPosition2 is updated before each phase so the error message in the
                ' Catch block shows which phase failed.
                LastErrorPosition2 = "Settings.initialise : Initialisation settings."

                ApplicationName = "PostTrans for Sage Line 200"

                ' Holding Ctrl while starting switches log output to message boxes for the
                ' session.
                If My.Computer.Keyboard.CtrlKeyDown Then
                    tools.logs.showMessageBox = True
                End If


                ' The presence of each marker file on C:\ switches on its matching global flag; no
                ' flag is ever switched off here.
                If My.Computer.FileSystem.FileExists("C:\PostTrans_excelRunSlow.flg") = True Then
                    excelRunSlow = True
                End If


                If My.Computer.FileSystem.FileExists("C:\ThisIsAdevMachine.flg") = True Then
                    runningOnDevMachine = True
                End If

                If My.Computer.FileSystem.FileExists("C:\PostTrans_noDemoFlag.flg") = True Then
                    noDemoFlag = True
                End If
                If My.Computer.FileSystem.FileExists("C:\PostTrans_regUseLocalServer.flg") = True Then
                    regUseLocalServer = True
                End If

                If My.Computer.FileSystem.FileExists("C:\PostTrans_regByPass.flg") = True Then
                    regByPass = True
                End If
                setMoreThanOneLoaded()

                ' The registry value may point at the Examples subfolder, so that suffix is
                ' stripped to get the base working directory.
                Dim what As String = tools.Registry.getLocalUser("Software\" & settingsInRegistery & "\Settings", "WorkingDirectory", "")

                what = what.Replace("\Examples", "")

                tools.logs.registeryLogSwitch = "Software\" & settingsInRegistery & "\Settings"

                If runningOnDevMachine Then
                    what = "D:\Sage\PostTrans"

                End If

                tools.logs.debugPrintLine("initialise", "WorkingDirectory=" & what, "", "", "", "", "", "", "", "", "", 1024000)

                Dim Definitionfilename = what & "\Definitions.mdb"

                tools.logs.debugPrintLine("initialise", "Definitionfilename=" & Definitionfilename, "", "", "", "", "", "", "", "", "", 1024000)


                ' The fallback order is: the registry directory, then ApplicationName under the
                ' user's local application data folder (saved back to the registry if found), then
                ' asking the user.
                If My.Computer.FileSystem.FileExists(Definitionfilename) = False Then

                    Dim filepath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                    Definitionfilename = filepath & "\" & ApplicationName & "\Definitions.mdb"
                    If My.Computer.FileSystem.FileExists(Definitionfilename) = False Then
                        MsgBox("Cannot find definitions database, " & Definitionfilename & " please locate...", MsgBoxStyle.Information, ApplicationName)
                        ' Clearing the path forces the file dialog below.
                        what = ""

                    Else
                        what = filepath & "\" & ApplicationName
                        tools.Registry.SaveLocalUser("Software\" & settingsInRegistery & "\Settings", "WorkingDirectory", what)
                        tools.logs.debugPrintLine("initialise", "Found WorkingDirectory=" & what & " using  GetFolderPath(SpecialFolder.LocalApplicationData)", "", "", "", "", "", "", "", "", "", 1024000)
                    End If
                End If

                If what = "" Then

                    ' The loop cannot be left without choosing a file: Cancel leaves the path
                    ' empty, shows the message, and opens the dialog again.
                    While True

                        LastErrorPosition2 = "Settings.initialise : WrkDir is blank"
                        Dim ofd As OpenFileDialog = New OpenFileDialog

                        ofd.Title = "Select Definitions File"
                        ofd.InitialDirectory = "C:\"
                        ofd.Filter = "MS Access File|*.mdb"
                        ofd.FilterIndex = 1
                        ofd.RestoreDirectory = True

                        If (ofd.ShowDialog() = DialogResult.OK) Then
                            what = ofd.FileName
                        End If

                        If what <> "" Then Exit While
                        MsgBox("This file must be selected")
                    End While

                    ' The chosen path is a file, so its folder becomes the working directory and
                    ' is stored for the next start.
                    what = My.Computer.FileSystem.GetParentPath(what)
                    tools.Registry.SaveLocalUser("Software\" & settingsInRegistery & "\Settings", "WorkingDirectory", what)
                    tools.logs.debugPrintLine("initialise", "ASked for WorkingDirectory=" & what, "", "", "", "", "", "", "", "", "", 1024000)

                End If

                LocalWokingDirectory = what

                LastErrorPosition2 = "Settings.initialise : Initialisation settings 2"


                If runningOnDevMachine Then
                    NetWorkDirectory = "D:\Sage\PostTransNetworkFolder200"
                    LocalWokingDirectory = "D:\Sage\PostTrans"
                    NetWorkDirectory_Examples = "D:\Sage\PostTransIMAGE\Sage200Examples"
                    LocalTagsDirectory = "D:\Sage\PostTransIMAGE\Sage200Tags"
                Else

                    ' Outside the development machine, the network, tags and examples folders are
                    ' fixed subfolders of the working directory, and only the network folder is
                    ' created if absent.
                    NetWorkDirectory = LocalWokingDirectory & "\Network"

                    LocalTagsDirectory = LocalWokingDirectory & "\Tags"

                    tools.file.CheckDirectoryExistsOrCreate(NetWorkDirectory)


                    NetWorkDirectory_Examples = LocalWokingDirectory & "\Examples"

                    Dim upgrader As New ZalteNo()

                    upgrader.CheckIfZalteNoNeedsUpgrading(what)

                End If


                If NetWorkDirectory = "" Then MsgBox("The Network Path is '' this has not been set in Software\" & settingsInRegistery & "\Settings\NetworkDirectory, if on dev machine then turn back ON dev flag")

                ' From here on, log output goes to the network folder.
                tools.logs.LogDirectory = NetWorkDirectory

                tools.logs.debugPrintLine("initialise", "=================== Start ====================", "", "", "", "", "", "", "", "", "", 1024000)
                tools.logs.debugPrintLine("initialise", "WorkingDirectory=" & what, "", "", "", "", "", "", "", "", "", 1024000)
                tools.logs.debugPrintLine("initialise", "NetWorkDirectory=" & NetWorkDirectory, "NetWorkDirectory_Examples=" & NetWorkDirectory_Examples, "", "", "", "", "", "", "", "", 1024000)


                LastErrorPosition2 = "Settings.initialise : Initialisation settings 3"


                ' The definitions connection string is set only on the development machine;
                ' elsewhere it keeps its initial empty value.
                If runningOnDevMachine Then
                    Dim newAccessConnectionDefinitions As String
                    newAccessConnectionDefinitions = "provider=Microsoft.Jet.OLEDB.4.0; data source=" & LocalWokingDirectory & "\Definitions.mdb;Jet OLEDB:Database Password=PASSWORD_PLACEHOLDER;"

                    DefinitionsConnectionStr = newAccessConnectionDefinitions
                End If

                AccountsAppNameShort = "Sage"

                Select Case AccountsAppID

                    Case "200"
                        AccountsAppName = "Sage Line 200 V" & AccountsAppVersion
                        settingsRegNameOnServer = "PostTran200"


                End Select

                Dim ver As String
                ver = My.Application.Info.Version.ToString()
                ' The three identical calls take the major, minor and third version parts in turn.
                ' For example, 4.5.12 gives "V4005012": the major part is not padded, while minor
                ' and third are padded to three digits.
                Dim Major As String = tools.Text.ExtractCode(ver, True, ".")
                Dim minor As String = tools.Text.ExtractCode(ver, True, ".")
                Dim svn As String = tools.Text.ExtractCode(ver, True, ".")
                ApplicationVersion = "V" & Major & Format(ConvertStringToDouble(minor), "000") & Format(ConvertStringToDouble(svn), "000")

                LastErrorPosition2 = "Settings.initialise : Check for Updates " & NetWorkDirectory & "\PostTransSetup.msi"

                ' An installer in the network folder counts as newer when its creation time,
                ' formatted by FormatDate, sorts above the stored LastInstallDate. Because both
                ' are fixed-width digit strings, the text comparison follows time order, and an
                ' empty stored value makes any installer look newer.
                If My.Computer.FileSystem.FileExists(NetWorkDirectory & "\PostTransSetup.msi") Then

                    Dim finf As IO.FileInfo

                    finf = My.Computer.FileSystem.GetFileInfo(NetWorkDirectory & "\PostTransSetup.msi")
                    Dim fileDate As DateTime = finf.CreationTime

                    If FormatDate(fileDate) > tools.Registry.getLocalUser("Software\" & settingsInRegistery & "\Settings", "LastInstallDate", "") Then
                        tools.logs.debugPrintLine("initialise", "Inform user of update avaiable.  Install?", "", "", "", "", "", "", "", "", "", 1024000)
                        If MsgBox("A newser version of PostTrans exists on the network, please upgrade to new version..." & vbCrLf & vbCrLf & _
                          "It should be a simple case of allowing the upgrade program to run." & vbCrLf & vbCrLf & _
                          "Do upgrade?" & vbCrLf & vbCrLf & _
                          "New Version:" & FormatDate(fileDate) & " your current version V" & tools.Registry.getLocalUser("Software\" & settingsInRegistery & "\Settings", "LastInstallDate", "") & vbCrLf & NetWorkDirectory & "\PostTransSetup.msi", MsgBoxStyle.YesNo + MsgBoxStyle.Question, ApplicationName) = MsgBoxResult.Yes Then
                            LastErrorPosition2 = "Settings.initialise : Run " & settings.LocalWokingDirectory & "\PostTransDonkey.exe /upgrade"
                            tools.logs.debugPrintLine("initialise", "Start  Install", settings.LocalWokingDirectory & "\PostTransDonkey.exe", "/upgrade", "", "", "", "", "", "", "", 1024000)
                            ' Launches the upgrade program from the working directory with
                            ' /upgrade; LastInstallDate is not changed here.
                            System.Diagnostics.Process.Start((settings.LocalWokingDirectory & "\PostTransDonkey.exe").Replace("\", IO.Path.DirectorySeparatorChar), "/upgrade")

                        End If

                    End If
                Else
                    LastErrorPosition2 = "Settings.initialise : Set InstallDate"

                    ' Without an installer on the network, the install date is recorded only once,
                    ' so an existing value is kept.
                    If tools.Registry.getLocalUser("Software\" & settingsInRegistery & "\Settings", "LastInstallDate", "") = "" Then
                        tools.Registry.SaveLocalUser("Software\" & settingsInRegistery & "\Settings", "LastInstallDate", FormatDate(Now))
                        tools.logs.debugPrintLine("initialise", "Save", "LastInstallDate=" & FormatDate(Now), "", "", "", "", "", "", "", "", 1024000)
                    End If

                End If

                init = True


            End If

            ' The warm-up runs off the calling thread so startup does not wait on the registration
            ' connection; it starts even if initialisation failed before this point.
            Dim t5 As New System.Threading.Thread(AddressOf warmUpServer)
            t5.Start()


        Catch ex As Exception
            Dim txt As String = "ErrorMessage: " & Err.Description & vbCrLf & vbCrLf & "At Position:" & LastErrorPosition & ":" & LastErrorPosition2

            MsgBox(txt, MsgBoxStyle.Critical, ApplicationName)
            tools.logs.LogErrorMessage("ErrorMessage: " & Err.Description & " At Position:" & LastErrorPosition & ":" & LastErrorPosition2)
            tools.logs.LogErrorMessage(ex.Message)
            tools.logs.LogErrorMessage(ex.Source)
            tools.logs.LogErrorMessage(ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Creates the registration object once, using the network folder set by initialise, then warms
    ''' its connection. The result of the warm-up is ignored, and post-initialise installation work
    ''' runs either way.
    ''' </summary>
    Private Sub warmUpServer()

        If IsNothing(registrationV2) Then
            registrationV2 = New zRegistrationV2(settings.NetWorkDirectory, "POSTTRANS", settingsRegNameOnServer, ApplicationName)
        End If
        If registrationV2.warmUpConnection = False Then
        End If

        installation.afterInitialise(False)

    End Sub


    ''' <summary>
    ''' Produces a 12-digit year-to-minute string, so values compare correctly as text and match the
    ''' stored LastInstallDate format.
    ''' </summary>
    Public Function FormatDate(ByVal filedate As DateTime) As String
        Return Format(filedate, "yyyyMMddHHmm")
    End Function

    ''' <summary>
    ''' Returns "DB" when the current cell's text, compared without regard to case, is PTTAGS;
    ''' otherwise it returns the configured accounts application ID.
    ''' </summary>
    Public Function overideAccountsAppID()
        overideAccountsAppID = settings.AccountsAppID

        If UCase(templateStructControl.GetCurrentAlCell) = "PTTAGS" Then
            overideAccountsAppID = "DB"
        End If


    End Function
    ''' <summary>
    ''' Normalises the lookup text in place and only ever sets the two flags to True, so the caller
    ''' must set their starting values. For example, "$smi" becomes "smi" with DoNameSearch set. A
    ''' lone "$" sets IncludeAll, then becomes "" with DoNameSearch set. A lone space sets
    ''' IncludeAll and becomes "", which leaves DoNameSearch unchanged.
    ''' </summary>
    Public Sub ShouldDoAFullNameSearch(ByRef TyedSoFar As String, ByRef IncludeAll As Boolean, ByRef DoNameSearch As Boolean)


        If InStr(TyedSoFar, ",", CompareMethod.Text) > 0 Then TyedSoFar = tools.Text.ExtractCode(TyedSoFar, False, ",")


        If TyedSoFar = LookupSearchAllCode Or TyedSoFar = LookupSearchAllCode2 Then IncludeAll = True

        ' Only one trailing space is removed, before the leading-space check below.
        If Right(TyedSoFar, 1) = " " Then TyedSoFar = Left(TyedSoFar, Len(TyedSoFar) - 1)


        If InStr(TyedSoFar, LookupSearchAllCode, CompareMethod.Text) > 0 Then
            TyedSoFar = TyedSoFar.Replace(LookupSearchAllCode, "")
            DoNameSearch = True
        End If

        If Left(TyedSoFar, 1) = LookupSearchAllCode2 Then
            TyedSoFar = Right(TyedSoFar, Len(TyedSoFar) - 1)
            DoNameSearch = True
        End If

    End Sub

    ''' <summary>
    ''' Returns the file's version text through VersionNo and compares it part by part with the
    ''' running assembly version. FileVersionInfo.GetVersionInfo throws when the file does not
    ''' exist.
    ''' </summary>
    Private Function IsNewVersionOfFile(ByVal filename As String, ByRef VersionNo As String) As Boolean
        Dim versionInfo2 As String = FileVersionInfo.GetVersionInfo(filename).FileVersion
        VersionNo = versionInfo2
        IsNewVersionOfFile = False
        Dim ver As String

        ver = My.Application.Info.Version.ToString()

        Dim Major1 As String = tools.Text.ExtractCode(ver, True, ".")
        Dim minor1 As String = tools.Text.ExtractCode(ver, True, ".")
        Dim svn1 As String = tools.Text.ExtractCode(ver, True, ".")
        ' Each version string is split into three parts, which are then padded for the comparison
        ' below.
        Dim Major2 As String = tools.Text.ExtractCode(versionInfo2, True, ".")
        Dim minor2 As String = tools.Text.ExtractCode(versionInfo2, True, ".")
        Dim svn2 As String = tools.Text.ExtractCode(versionInfo2, True, ".")

        ' Both sides are strings, so this is a text comparison, not a numeric one. For example, a
        ' running version of 4.5.12 gives "004005012" and a file version of 4.5.3 gives "004005003",
        ' so the result is True. It is True only when the running assembly's version sorts above
        ' the file's version.
        If (Format(ConvertStringToDouble(Major1), "000") & Format(ConvertStringToDouble(minor1), "000") & Format(ConvertStringToDouble(svn1), "000")) > (Format(ConvertStringToDouble(Major2), "000") & Format(ConvertStringToDouble(minor2), "000") & Format(ConvertStringToDouble(svn2), "000")) Then IsNewVersionOfFile = True

    End Function


End Class
