' Wraps the Sage 200 accounting toolkit for the host application. It holds one shared
' Accounting.Application, a dictionary of the companies it can open keyed by generated short
' codes, and for each company a bundle of ledger helper objects. A normal open runs OpenDatabase,
' which calls initiateToolkit to create and connect the application once and load the company
' list, then OpenDatabase2 to make the chosen company active by its list index, and finally sets
' curDB to that company's bundle. ChangeCompany switches company temporarily and UnchangeComany
' goes back to the remembered one. sageApp, CurrentOLECode and LastOpenedDatabaseNo are shared
' state that both close methods reset, while the nested classes keep their own caches until their
' reset methods are called.
Imports Microsoft.Win32
Imports Sage

Public Class SageLine200



    Public MSQL_UserName As String = ""
    Public MSSQL_Password As String = ""
    ''' <summary>
    ''' Starts True. OpenDatabase2 sets it to False when no MS SQL user name is configured, and
    ''' nothing here sets it back to True, so once it is cleared it stays cleared for the life of
    ''' this object.
    ''' </summary>
    Public useMSSQL As Boolean = True
    ''' <summary>
    ''' Built by OpenDatabase2 from the active company's connect string plus uid and pwd parts when
    ''' useMSSQL is on. It is empty otherwise.
    ''' </summary>
    Public DBSQLConnection As String = ""
    ''' <summary>
    ''' Holds the list index that OpenDatabase2 last made active. -1 matches no index from
    ''' GetCompanyList, whose indexes start at 0, so after a close the next OpenDatabase2 always
    ''' selects the company again.
    ''' </summary>
    Public LastOpenedDatabaseNo As Long = -1   'stops toolkit being re-opened a 2nd time
    ''' <summary>
    ''' The single toolkit application shared by every company. initiateToolkit creates it on first
    ''' use, and both close methods disconnect it, dispose it and set it back to Nothing.
    ''' </summary>
    Private sageApp As Accounting.Application
    ''' <summary>
    ''' Keyed by the uppercased codes from GetOLEcode. GetCompanyList fills it only while it is
    ''' empty, so clearing it in CloseDatabaseALL is what forces the companies to be enumerated
    ''' again.
    ''' </summary>
    Private sage200Companies As New Dictionary(Of String, sage200CompaniesClass)



    ''' <summary>
    ''' The bundle of the open company, set by OpenDatabase and ChangeCompany. The close methods
    ''' leave it in place, so after a close it still points at the old bundle, whose helpers are now
    ''' Nothing.
    ''' </summary>
    Public curDB As sage200CompaniesClass
    Public exceptionHandler As New zsage200exceptionHandler
    ''' <summary>
    ''' Key of the open company. An empty value means nothing is open, and OpenDatabase compares
    ''' against it to skip reopening the same company.
    ''' </summary>
    Public CurrentOLECode As String = ""
    ''' <summary>
    ''' The company to return to after ChangeCompany. Empty means no switch is pending.
    ''' </summary>
    Private MainCompanyCode As String = ""
    Public sysSettings As New sage200settings

    Public ToolkitVersion As String = ""

    'just sets the CacheHasBeenRead flag to say that CACHE needs re-reading
    Public Sub ResetAllCache()
        ' Only the current company's caches are reset. Other bundles in the dictionary keep
        ' whatever they have cached.
        If sage200Companies.ContainsKey(CurrentOLECode) Then
            sage200Companies(CurrentOLECode).ResetAllCache()
        End If
    End Sub
    Public Function isDemoCompany() As Boolean
        ' Compares the company name that OpenDatabase2 read from the company detail record against
        ' a fixed literal, so the result is only meaningful after a company has been opened.
        Return sysSettings.CompanyNameInSettings = "HomeStyle Kitchens Ltd"
    End Function
    Private Const REG_PATH As String = "Software\Sage\MMS"
    Private Const REGKEY_VALUE As String = "ClientInstallLocation"
    Public Function getInstallDir() As String
        ' Returns "#INVALID" when the registry key or the value is missing. If the value exists
        ' but is not a string, TryCast yields Nothing and that is returned.
        Dim retVal As String = "#INVALID"
        Dim installDirString As String = String.Empty
        ' Reads from the current-user hive, under Software\Sage\MMS.
        Dim localMachine As RegistryKey = Registry.CurrentUser
        Dim regKey As RegistryKey = localMachine.OpenSubKey(REG_PATH)
        If regKey IsNot Nothing Then
            Dim o As Object
            o = regKey.GetValue(REGKEY_VALUE)
            If o IsNot Nothing Then
                installDirString = TryCast(o, String)
                retVal = installDirString
            End If
            ' The key is closed only on the path where it was actually opened.
            regKey.Close()
        End If
        Return retVal
    End Function
    Public Function getCompanyName() As String
        ' Reads the name through acc.curDB, so a company must have been opened first or curDB is
        ' Nothing.
        Return CurrentOLECode & " " & acc.curDB.CompanyList_Name
    End Function


    ''' <summary>
    ''' Full shutdown. Every bundle drops its helpers, the shared application is disconnected and
    ''' disposed, and the company dictionary is emptied, so the next open runs initiateToolkit and
    ''' GetCompanyList from scratch.
    ''' </summary>
    Public Sub CloseDatabaseALL()
        For Each kvp In sage200Companies
            kvp.Value.CloseDatabase()
        Next
        ' The application is disconnected before it is disposed. The check allows this method to
        ' be called when the toolkit was never started.
        If sageApp IsNot Nothing Then
            sageApp.Disconnect()
            sageApp.Dispose()
        End If
        sageApp = Nothing
        ' These resets go through acc rather than this instance's own fields.
        acc.sysSettings.CompanyName = ""
        acc.CurrentOLECode = ""
        acc.LastOpenedDatabaseNo = -1
        sage200Companies.Clear()
    End Sub
    ''' <summary>
    ''' Closes only the current company's helpers and the shared application, and keeps the company
    ''' dictionary. The next OpenDatabase therefore reconnects through initiateToolkit, but
    ''' GetCompanyList sees a non-empty dictionary and reuses the stored list indexes without
    ''' enumerating again.
    ''' </summary>
    Public Sub CloseDatabase()
        If sage200Companies.ContainsKey(CurrentOLECode) Then
            sage200Companies(CurrentOLECode).CloseDatabase()
        End If
        If sageApp IsNot Nothing Then
            sageApp.Disconnect()
            sageApp.Dispose()
            sageApp = Nothing
        End If

        acc.sysSettings.CompanyName = ""
        acc.CurrentOLECode = ""
        acc.LastOpenedDatabaseNo = -1

    End Sub

    ''' <summary>
    ''' Reopens the company that is open now. The result and the error text from OpenDatabase are
    ''' discarded, because OpenDatabase already reports exceptions in a message box.
    ''' </summary>
    Public Sub CloseAndOpenAgain()
        Dim ErrString As String = ""
        Dim failedToOpenToolkit As Boolean = False
        ' The code must be captured before CloseDatabase runs, because that method blanks
        ' acc.CurrentOLECode.
        Dim ReopenCode As String = CurrentOLECode
        CloseDatabase()
        ' This open succeeds because the close set LastOpenedDatabaseNo to -1, which makes
        ' OpenDatabase2 select the company again. OpenDatabase also recreates the helpers that the
        ' close set to Nothing.
        OpenDatabase(ReopenCode, ErrString, failedToOpenToolkit)

    End Sub
    Public Function ChangeCompany(ByVal CompanyCode As String, ByRef errorString As String) As Boolean
        ' Returns False for a code not in the list or one that fails to open. An empty or Nothing
        ' code, or the current one, returns True without opening anything.
        ChangeCompany = True
        ' Works by calling OpenDatabase2 directly, so the toolkit must already be initialised.
        ' Unlike OpenDatabase, it does not call InitialiseObjectsIfClosed on the target bundle.
        ' For example, with ABCD01 open, ChangeCompany("efgh01") looks up "EFGH01" and stores
        ' ABCD01 as MainCompanyCode. A later switch to WXYZ01 still leaves ABCD01 stored.
        If Not (IsNothing(CompanyCode)) Then
            If CompanyCode <> "" Then
                ' The dictionary keys are uppercased by GetOLEcode, so lowercase input would
                ' otherwise never match.
                CompanyCode = UCase(CompanyCode)
                If CompanyCode <> CurrentOLECode Then
                    If sage200Companies.ContainsKey(CompanyCode) Then
                        If OpenDatabase2(sage200Companies(CompanyCode).CompanyListNo, errorString) Then
                            ' MainCompanyCode keeps the company that was open before the first
                            ' switch, and later switches here do not overwrite it.
                            If MainCompanyCode = "" Then
                                MainCompanyCode = CurrentOLECode
                            End If
                            CurrentOLECode = CompanyCode
                            curDB = sage200Companies(CompanyCode)
                        Else
                            ChangeCompany = False
                        End If
                    Else
                        ChangeCompany = False
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns to the company recorded by the first ChangeCompany, opening it through OpenDatabase
    ''' only if it is not already current. MainCompanyCode is cleared whether or not that reopen
    ''' succeeds, so the next ChangeCompany records a new main company.
    ''' </summary>
    Public Sub UnchangeComany()
        If MainCompanyCode <> "" Then
            If MainCompanyCode <> CurrentOLECode Then
                Dim ErrString As String = ""
                Dim failedToOpenToolkit As Boolean = False
                OpenDatabase(MainCompanyCode, ErrString, failedToOpenToolkit)
            End If
            MainCompanyCode = ""
        End If
    End Sub
    ''' <summary>
    ''' Runs its body only while sageApp is Nothing, and shows a status window around creating the
    ''' application, connecting and loading the list. GetCompanyList calls it with False so that it
    ''' does not call back into GetCompanyList. When the call comes from OpenDatabase with True,
    ''' GetCompanyList's own inner call finds sageApp already set and returns at once.
    ''' </summary>
    Private Sub initiateToolkit(Optional ByVal GetCompanyListFlg As Boolean = True)
        If IsNothing(sageApp) Then
            tools.logs.debugPrintLine("initiateToolkit", "initiate Toolkit for first time started", "", "", "", "", "", "", "", "", "", 1024000L)
            LogToDocs_AddinExpress("initiateToolkit:Called")
            ' LastErrorPosition2 names the current step, and the catch blocks of OpenDatabase and
            ' OpenDatabase2 include it in their error messages.
            LastErrorPosition2 = "OpenDatabase Sage.Accounting.Application"
            windowManager.frmStatusShow("Opening Sage 200")
            windowManager.frmStatusUpdate("Creating Application", "Please wait... ")
            sageApp = New Accounting.Application
            LastErrorPosition2 = "OpenDatabase sageApp.Connect()"
            windowManager.frmStatusUpdate("Connecting to Sage 200", "Please wait...")
            sageApp.Connect()

            windowManager.frmStatusUpdate("Getting Company List", "Please wait...")
            ' Loading the list here means the dictionary is ready before OpenDatabase looks up the
            ' requested code.
            If GetCompanyListFlg Then GetCompanyList()
            windowManager.frmStatusClose()
            tools.logs.debugPrintLine("initiateToolkit", "initiate Toolkit for first time ended OK", "", "", "", "", "", "", "", "", "", 1024000L)
        End If

    End Sub


    ''' <summary>
    ''' Returns True when the code is already current, and otherwise starts the toolkit if needed,
    ''' looks the code up and activates it. The lookup uses the dictionary's default comparer, so
    ''' the code must match the uppercased key exactly. An unknown code sets ErrString to
    ''' "#INVALID". Exceptions are shown in a message box and logged, and the result stays False.
    ''' </summary>
    Public Function OpenDatabase(ByVal CompanyCode As String, ByRef ErrString As String, ByRef failedToOpenToolkit As Boolean) As Boolean
        Dim RetVal As String = ""

        OpenDatabase = False


        ' This comparison happens before ExtractCodeIfNeedBe runs. An empty code while nothing is
        ' open also counts as a match and returns True.
        If CompanyCode = CurrentOLECode Then
            OpenDatabase = True
        Else
            Try
                ' The code is passed through tools.Text.ExtractCodeIfNeedBe with a comma separator
                ' before it is used as a dictionary key.
                tools.Text.ExtractCodeIfNeedBe(CompanyCode, ",")
                ErrString = ""
                tools.logs.debugPrintLine("OpenDatabase", "Stage 1:" & CompanyCode, "", "", "", "", "", "", "", "", "", 1024000L)
                LastErrorPosition2 = "OpenDatabase initiate Toolkit"
                initiateToolkit(True)


                tools.logs.debugPrintLine("OpenDatabase", "Stage 2:" & CompanyCode & " tollkit initialised OK", "", "", "", "", "", "", "", "", "", 1024000L)
                LastErrorPosition2 = "OpenDatabase Open Company"
                If sage200Companies.ContainsKey(CompanyCode) Then
                    Dim comp As sage200CompaniesClass = sage200Companies(CompanyCode)
                    If OpenDatabase2(sage200Companies(CompanyCode).CompanyListNo, ErrString) Then
                        CurrentOLECode = CompanyCode
                        curDB = sage200Companies(CurrentOLECode)
                        ' Recreates any helper objects that an earlier CloseDatabase set to
                        ' Nothing on this bundle. Helpers that still exist keep their caches.
                        curDB.InitialiseObjectsIfClosed()
                        OpenDatabase = True
                    End If
                    comp = Nothing
                Else
                    ' The error text is set only on this path. When an exception is caught,
                    ' ErrString stays empty.
                    ErrString = "#INVALID"
                End If


            Catch ex As Accounting.Exceptions.SageAccountingException
                Dim msg As String = "Error Connecting to Sage 200 DB: " & ex.Message & vbCrLf & vbCrLf & "Last error possition:" & LastErrorPosition2 & " Class:" & ex.GetType.ToString

                MsgBox(msg, MsgBoxStyle.Critical, ApplicationName)
                tools.logs.debugPrintLine("OpenDatabase", msg, "", "", "", "", "", "", "", "", "", 1024000L)

            Catch ex As Exception
                Dim msg As String = "Error Connecting to Sage 200 DB: " & ex.Message & vbCrLf & vbCrLf & "Last error possition:" & LastErrorPosition2 & " Class:" & ex.GetType.ToString
                ' On a development machine the message gets an extra hint about file versions in
                ' the Sage 200 program folder.
                If runningOnDevMachine Then
                    msg &= vbCrLf & vbCrLf & "**** If on dev machine then file versions are wrong in C:\Program Files (x86)\Sage\Sage200 (right click and check file versions"
                End If
                MsgBox(msg, MsgBoxStyle.Critical, ApplicationName)
                tools.logs.debugPrintLine("OpenDatabase", msg, "", "", "", "", "", "", "", "", "", 1024000L)

            End Try
        End If
    End Function

    ''' <summary>
    ''' Makes the company at CompanyListNo the toolkit's active company, stores its connection
    ''' details, and reads its name and the toolkit version. When the index equals
    ''' LastOpenedDatabaseNo the whole block is skipped and the result is False. Exceptions are
    ''' shown and logged, and the result then depends on whether the True assignment had already
    ''' run.
    ''' </summary>
    Public Function OpenDatabase2(ByVal CompanyListNo As Long, ByRef ErrString As String) As Boolean
        Dim RetVal As String = ""

        OpenDatabase2 = False

        Try
            If LastOpenedDatabaseNo <> CompanyListNo Then   'stops toolkit being re-opened a 2nd time

                LastErrorPosition2 = "OpenDatabase Select company"
                tools.logs.debugPrintLine("OpenDatabase2", "Opening company No " & CompanyListNo, "", "", "", "", "", "", "", "", "", 1024000L)
                ' The index comes from the enumeration order in GetCompanyList, which starts at 0.
                ' It is narrowed to Integer for Companies.Item.
                sageApp.ActiveCompany = sageApp.Companies.Item(CInt(CompanyListNo))
                Dim SoftwareDataPath As String = sageApp.ActiveCompany.AttachmentPath
                Dim SoftwareAppPath As String = Accounting.Application.RootPath
                Dim connStr As String = sageApp.ActiveCompany.ConnectString
                ' Saves the active company's connect string under the current user's settings key,
                ' as the value named "cOn".
                tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings\setting", "cOn", connStr)

                'returns the CompanyDetail as a BE object 
                Dim CompanyDetail As Accounting.SystemManager.CompanyDetail = Accounting.SystemManager.CompanyDetailFactory.Factory.Fetch()
                ' The company detail is fetched after ActiveCompany is set, so it describes the
                ' newly selected company. isDemoCompany reads this name.
                acc.sysSettings.CompanyNameInSettings = CompanyDetail.Name



                If settings.globalSettings.getMSSQLuserName() = "" Then useMSSQL = False

                If useMSSQL Then
                    ' For example, a connect string X with user u and password p gives
                    ' "X;uid=u;pwd=p".
                    DBSQLConnection = sageApp.ActiveCompany.ConnectString & ";uid=" & settings.globalSettings.getMSSQLuserName() & ";pwd=" & settings.globalSettings.getMSSQLpassword()
                Else
                    DBSQLConnection = ""
                End If

                ' Before logging, the ";pwd=" segment that carries the configured password is
                ' replaced by ";pwd=****".
                tools.logs.debugPrintLine("OpenDatabase2", "Open OK, DBSQLConnection=" & Replace(DBSQLConnection, ";pwd=" & settings.globalSettings.getMSSQLpassword(), ";pwd=****") & " AttachmentPath=" & SoftwareDataPath & " RootPath=" & SoftwareAppPath, "", "", "", "", "", "", "", "", "", 1024000L)
                LastErrorPosition2 = "OpenDatabase stage 6"

                ' From this line the function returns True, even if reading the name or the
                ' version below throws into a catch.
                OpenDatabase2 = True

                Dim NewCompanyName As String = sageApp.ActiveCompany.Name
                ToolkitVersion = Accounting.Application.VersionString.ToString

                tools.logs.debugPrintLine("OpenDatabase2", "Finished opening :" & NewCompanyName, "", "", "", "", "", "", "", "", "", 1024000L)
                ' This is recorded last, so a failure earlier in the block leaves the previous
                ' index in place and the next call tries the selection again.
                LastOpenedDatabaseNo = CompanyListNo
            End If


        Catch ex As Accounting.Exceptions.SageAccountingException
            Dim exResult As String
            exResult = "Error Connecting to Sage 200 DB: " & ex.Message & vbCrLf & vbCrLf & "Last error possition:" & LastErrorPosition2 & " Class:" & ex.GetType.ToString
            MsgBox(exResult, MsgBoxStyle.Critical, ApplicationName)
            tools.logs.debugPrintLine("OpenDatabase2", exResult, "", "", "", "", "", "", "", "", "", 1024000L)

        Catch ex As Exception
            Dim exResult As String
            exResult = "Exception opening Sage DB:" & ex.Message & vbCrLf & vbCrLf & "Last error possition:" & LastErrorPosition2

            MsgBox("Logon Failed Due To: " & exResult)
            ' Only the general catch blanks sysSettings.CompanyName. The SageAccountingException
            ' catch above leaves it unchanged.
            sysSettings.CompanyName = ""
            tools.logs.debugPrintLine("OpenDatabase2", exResult, "", "", "", "", "", "", "", "", "", 1024000L)

        End Try
    End Function

    ''' <summary>
    ''' Builds text such as "ABCD01=Name A, EFGH01=Name B" in dictionary order. It returns the
    ''' no-access text only when GetCompanyList fails, and an empty string when the list loaded but
    ''' holds no companies.
    ''' </summary>
    Public Function GetCompanyCommaListToDisplay() As String
        Dim RetVal As String = "User has No access to any companies"
        If GetCompanyList() Then
            RetVal = ""
            For Each kvp In sage200Companies
                With kvp.Value
                    If RetVal <> "" Then RetVal &= ", "
                    RetVal &= .CompanyList_OLEcode & "=" & .CompanyList_Name
                End With

            Next
        End If
        Return RetVal
    End Function
    ''' <summary>
    ''' Fills the ListView with code, name and attachment path columns. Items are cleared only after
    ''' the list loads, so a failed load leaves the existing rows in place and returns False.
    ''' </summary>
    Public Function GetCompanyListToDisplay(ByVal list As ListView) As Boolean
        GetCompanyListToDisplay = False
        Dim itm As ListViewItem
        If GetCompanyList() Then
            list.Items.Clear()


            For Each kvp In sage200Companies
                With kvp.Value
                    itm = New ListViewItem
                    itm.Text = .CompanyList_OLEcode
                    itm.SubItems.Add(.CompanyList_Name)
                    itm.SubItems.Add(.CompanyList_Path)
                    list.Items.Add(itm)
                End With

            Next
            GetCompanyListToDisplay = True
        End If
    End Function
    ''' <summary>
    ''' Returns True at once when the dictionary already has entries, and otherwise enumerates the
    ''' toolkit's companies into it. Each entry gets a generated code as its key and its 0-based
    ''' position in the enumeration as CompanyListNo, which OpenDatabase2 later passes to
    ''' Companies.Item. Any exception is shown in a message box and the result stays False.
    ''' </summary>
    Private Function GetCompanyList() As Boolean
        GetCompanyList = False
        If sage200Companies.Count > 0 Then
            GetCompanyList = True
        Else

            Try
                GetCompanyList = False
                Dim companyIndex As Long = 0
                Dim CompanyNo As Long = 1
                Dim CompanyName As String = ""


                ' Passing False stops initiateToolkit from calling back into this method. If the
                ' toolkit is already running, the call does nothing.
                initiateToolkit(False)


                For Each oCompany As Accounting.Company In sageApp.Companies
                    Dim comp As New sage200CompaniesClass
                    ' GetOLEcode checks the entries already added, so it must run before Add. That
                    ' keeps every key unique, and Add never meets a duplicate.
                    CompanyName = GetOLEcode(oCompany.Name)
                    With comp
                        .CompanyList_Name = oCompany.Name
                        .CompanyList_OLEcode = CompanyName

                        .CompanyList_Path = oCompany.AttachmentPath

                        .CompanyListNo = companyIndex
                    End With
                    sage200Companies.Add(CompanyName, comp)
                    companyIndex += 1
                    CompanyNo += 1
                Next
                GetCompanyList = True
            Catch ex As Exception
                ' When the exception text mentions "assembly", the message points the user at a
                ' version mismatch between this program and Sage 200.
                If InStr(ex.ToString, "assembly", CompareMethod.Text) > 0 Then
                    MsgBox("GetCompanyList:" & "Cannot open Sage 200 toolkit." & vbCrLf & "Have you downloaded the correct version of PostTrans for the correct version of Sage 200?" & vbCrLf & vbCrLf & "DETAIL:" & ex.ToString)
                Else
                    MsgBox("GetCompanyList:" & ex.ToString)
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns "#INVALID" for an empty code or for one not in the dictionary. The match is an exact
    ''' key lookup.
    ''' </summary>
    Public Function GetName(ByVal Code As String) As String
        GetName = "#INVALID"
        If Code = "" Then
        ElseIf sage200Companies.ContainsKey(Code) Then
            GetName = sage200Companies.Item(Code).CompanyList_Name
        End If
    End Function

    ''' <summary>
    ''' Scans every entry, comparing its stored code rather than using the dictionary key, and
    ''' returns two lines: the code and name, then the path. It returns "" when nothing matches.
    ''' </summary>
    Public Function RecordToText(ByVal Code As String) As String
        RecordToText = ""
        If Code = "" Then
        Else
            For Each kvp In sage200Companies
                With kvp.Value
                    If .CompanyList_OLEcode = Code Then
                        RecordToText = "ComanyCode:" & .CompanyList_OLEcode & ", " & .CompanyList_Name & vbCrLf
                        RecordToText &= "PATH:" & .CompanyList_Path & vbCrLf
                    End If
                End With

            Next

        End If
    End Function

    ''' <summary>
    ''' Called with the partial text a user has typed. A company matches when its code starts with
    ''' the uppercased text, when its name contains the text in any case, or when the text is a
    ''' single space, which lists every company. One match returns "CODE, Name" straight away,
    ''' whatever andReturnCommaName says. Several matches open a dialog with the first row
    ''' preselected. No match, or a cancelled dialog, returns "".
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        'returns the actual UPdateID not the o/p displayed code
        SearchForTyedSoFar = ""
        If TyedSoFar = "" Then
        Else
            ' The return value is ignored. If the list cannot be loaded, the loop below simply
            ' finds no companies.
            GetCompanyList()
            Dim opt As New frmDisplayList2Col
            opt.ListViewBox.Items.Clear()
            Dim row As ListViewItem
            Dim FoundText As String = ""
            Dim FoundCode As String = ""
            Dim found As Long = 0
            Dim firstCode As String = ""
            Dim firstNo As Long = 0
            Dim codeLen As Integer = Len(TyedSoFar)
            Dim TyedSoFarUcase As String = UCase(TyedSoFar)
            For Each kvp In sage200Companies
                With kvp.Value
                    ' For example, typing "ab" with codes ABCD01 and ABXY01 matches both through
                    ' the prefix test, so the dialog is shown.
                    If (Left(.CompanyList_OLEcode, codeLen) = TyedSoFarUcase) Or (InStr(.CompanyList_Name, TyedSoFarUcase, CompareMethod.Text) > 0) Or (TyedSoFar = " ") Then
                        If found = 0 Then
                            firstCode = .CompanyList_OLEcode
                        End If
                        row = New ListViewItem
                        row.Text = .CompanyList_OLEcode
                        If found = 0 Then row.Selected = True
                        row.SubItems.Add(.CompanyList_Name)

                        opt.ListViewBox.Items.Add(row)
                        found = found + 1
                    End If
                End With

            Next
            ' Exactly one match skips the dialog. The name is looked up again through GetName by
            ' code.
            If found = 1 Then
                SearchForTyedSoFar = firstCode & ", " & GetName(firstCode)
            ElseIf found > 0 Then
                opt.Text = WindowTitle
                Dim r = opt.ShowDialog()
                ' The dialog's code is used only when the user confirmed it. With
                ' andReturnCommaName set, ", Name" is appended the same way as in the single-match
                ' case.
                If opt.retOK Then
                    SearchForTyedSoFar = opt.ret_Code
                    If andReturnCommaName Then
                        SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
                    End If
                End If
            End If
            opt = Nothing
        End If

    End Function
    ''' <summary>
    ''' Generates a unique key by removing spaces from the name, taking up to four characters in
    ''' upper case and adding a two-digit counter that starts at 01. For example, "Big Co Ltd"
    ''' becomes "BIGC01", or "BIGC02" if BIGC01 is taken. A short name such as "Ab" gives "AB01".
    ''' Past 99 the counter prints as three digits.
    ''' </summary>
    Private Function GetOLEcode(ByVal CompanyName As String) As String
        GetOLEcode = ""
        Dim I As Long = 1
        CompanyName = CompanyName.Replace(" ", "")
        Dim NewOleCode As String = UCase(Left(CompanyName, 4)) & Format(I, "00")
' After each collision the counter is raised and the scan restarts from the first entry, because
' an entry already passed could equal the new candidate.
retry:

        For Each kvp In sage200Companies
            With kvp.Value
                If .CompanyList_OLEcode = NewOleCode Then
                    I = I + 1
                    NewOleCode = UCase(Left(CompanyName, 4)) & Format(I, "00")
                    GoTo retry
                End If
            End With


        Next
        'doesnt already exist.
        GetOLEcode = NewOleCode
    End Function

    ''' <summary>
    ''' Reads the stored user name and the decrypted password for one company code under the
    ''' UserPass settings key. The value names are the code followed by "usr" and "pas", and both
    ''' default to "" when nothing is stored.
    ''' </summary>
    Public Sub UserNameandPasswordFromRegisteryGet(ByVal OLEcode As String, ByRef UserName As String, ByRef Password As String)
        UserName = tools.Registry.getLocalUser("Software\" & settingsRegNameOnServer & "\Settings\UserPass", OLEcode & "usr", "")
        Password = tools.Encript.Dycript(tools.Registry.getLocalUser("Software\" & settingsRegNameOnServer & "\Settings\UserPass", OLEcode & "pas", ""))
    End Sub
    ''' <summary>
    ''' Writes only when a user name is given or AllowReset is set, so an empty name does not
    ''' overwrite stored credentials unless a reset is allowed. The password is passed through
    ''' tools.Encript.Encript before it is saved.
    ''' </summary>
    Public Sub UserNameandPasswordFromRegisterySet(ByVal OLEcode As String, ByRef UserName As String, ByRef Password As String, ByVal AllowReset As Boolean)
        If UserName <> "" Or AllowReset Then
            tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings\UserPass", OLEcode & "usr", UserName)
            tools.Registry.SaveLocalUser("Software\" & settingsRegNameOnServer & "\Settings\UserPass", OLEcode & "pas", tools.Encript.Encript(Password))
        End If
    End Sub

    ''' <summary>
    ''' Turns a YYYYMMDD string into a Date, for example "20140131" into 31 Jan 2014. It returns
    ''' Date.MinValue for "", for "00000000", for text containing a space, and for text whose first
    ''' character code is below 33. Because of On Error Resume Next, a failing conversion skips the
    ''' assignment and the function still returns MinValue.
    ''' </summary>
    Public Function ConvertDate(ByVal CValue As Object) As Date 'covert YYYYMMDD  into date
        On Error Resume Next
        ConvertDate = Date.MinValue
        If CValue = "" Or CValue = "00000000" Or InStr(CValue, " ") > 0 Then Exit Function
        If Asc(Left(CValue, 1)) < 33 Then
            ConvertDate = Date.MinValue
        Else
            ' The year is taken from the first four characters, the month from characters five and
            ' six, and the day from the last two characters of the string.
            ConvertDate = DateSerial(CInt(Left(CValue, 4)), CInt(Mid(CValue, 5, 2)), CInt(Right(CValue, 2)))
        End If
    End Function

    ''' <summary>
    ''' Shows the selection form modally. The three ByRef values change only when the user confirmed
    ''' a choice, while noCompaniesInList is always copied back before the form is disposed.
    ''' </summary>
    Public Sub ShowCompanySelection(ByRef CompanyName As String, ByRef CompanyCode As String, ByRef CompanyPATH As String, ByRef noCompaniesInList As Boolean)
        Dim frm As New frmCompanySelection
        frm.Text = "Select Sage Line 50 Company"
        frm.ShowDialog()
        If frm.retOk Then
            CompanyName = frm.ret_CompanyName
            CompanyCode = frm.ret_CopmanyCode
            CompanyPATH = frm.ret_CompanyPATH
        End If
        noCompaniesInList = frm.noCompaniesInList
        frm.Dispose()
        frm = Nothing
    End Sub

    ''' <summary>
    ''' A plain field holder for the outer sysSettings. CompanyName is blanked by the close methods
    ''' and by the general catch in OpenDatabase2, and CompanyNameInSettings is filled by
    ''' OpenDatabase2.
    ''' </summary>
    Public Class sage200settings
        Public CompanyName As String = ""  'users choice in the settings table (has to be validated that it still exists
        Public CompanyNameInSettings As String = ""  'usually same as above but people (HOMESTYLE) could change but not update the SETTINGS
        Public CompanyNumber As Long = 0  'SQL databasse id
        Public PATH As String = ""
        Public CompCode As String = ""
    End Class

    ''' <summary>
    ''' Holds the per-company bundle: the list details filled by GetCompanyList and one helper
    ''' object per ledger area, all created when the bundle is constructed. CloseDatabase sets the
    ''' helpers to Nothing and InitialiseObjectsIfClosed creates any that are missing, so a bundle
    ''' can be closed and reopened without rebuilding the company list.
    ''' </summary>
    Public Class sage200CompaniesClass
        Public functions As New SageLine200functions
        Public CreatedWorkSpace As Boolean = False
        Private SoftwareDataPath As String
        Public CompanyList_Name As String = ""
        Public CompanyList_Path As String = ""
        Public CompanyList_OLEcode As String = ""
        ''' <summary>
        ''' This is the enumeration index from GetCompanyList, and OpenDatabase2 passes it to
        ''' Companies.Item.
        ''' </summary>
        Public CompanyListNo As Integer = 0
        Public customer As New SageLine200Customer
        Public currency As New SageLine200currency
        Public gl As New SageLine200gl
        Public glAnal As New SageLine200nomAnalCodes
        Public stock As New SageLine200stock
        Public transaction As New SageLine200Transaction
        Public supplier As New SageLine200Supplier
        Public manufacturing As New SageLine200Manufact
        Public vat As New SageLine200vat
        Public lookup As New Sage200lookup
        Public analysisCode As New SageLine200analysisCode
        Public priceBook As New SageLine200priceBook
        Public custsuppLookup As New SageLine200custSupp
        Public jobCosting As New SageLine200jobCosting


        Public Function getFormCaption() As String
            Return CompanyList_OLEcode & " " & CompanyList_Name & " (Changed in [Setup] window)"
        End Function

        ''' <summary>
        ''' Inside this class the name resolves to the nested sage200settings below, the one with
        ''' lazy loading, not to the outer field holder.
        ''' </summary>
        Public sysSettings As New sage200settings
        Public ToolkitVersion As String = ""


        ''' <summary>
        ''' On Error Resume Next lets the loop carry on past a helper that is Nothing after
        ''' CloseDatabase, or past one whose reset throws, so the remaining caches are still reset.
        ''' </summary>
        Public Sub ResetAllCache()
            'just sets the CacheHasBeenRead flag to say that CACHE needs re-reading
            On Error Resume Next
            customer.ResetAllCache()
            currency.ResetAllCache()
            gl.ResetAllCache()
            glAnal.ResetAllCache()
            stock.ResetAllCache()

            manufacturing.ResetAllCache()

            supplier.ResetAllCache()
            vat.ResetAllCache()
            lookup.ResetAllCache()
            analysisCode.ResetAllCache()
            priceBook.ResetAllCache()
            custsuppLookup.ResetAllCache()
            jobCosting.ResetAllCache()
            ' For periods this resets only the cached date range and financial year.
            periods.ResetAllCache()
            transaction.ResetAllCache()
            sysSettings.ResetAllCache()

        End Sub


        Public periods As New SageLine200periods
        ''' <summary>
        ''' Resets only these six helpers, and it has no error handler. After CloseDatabase, call
        ''' InitialiseObjectsIfClosed before using it, or the first Nothing helper will throw.
        ''' </summary>
        Public Sub ResetCacheSoft()

            customer.ResetCacheSoft()

            supplier.ResetCacheSoft()

            stock.ResetCacheSoft()
            manufacturing.ResetCacheSoft()
            custsuppLookup.ResetCacheSoft()
            transaction.ResetCacheSoft()
        End Sub

        ''' <summary>
        ''' Drops the references to the helpers so that their caches are released. OpenDatabase
        ''' calls InitialiseObjectsIfClosed to rebuild them the next time this company is opened.
        ''' </summary>
        Public Sub CloseDatabase()
            functions = Nothing
            customer = Nothing
            currency = Nothing
            gl = Nothing
            glAnal = Nothing
            stock = Nothing
            supplier = Nothing
            manufacturing = Nothing
            vat = Nothing
            lookup = Nothing
            analysisCode = Nothing
            priceBook = Nothing
            custsuppLookup = Nothing
            jobCosting = Nothing
            sysSettings = Nothing
            periods = Nothing
            CreatedWorkSpace = False
        End Sub


        ''' <summary>
        ''' Creates only the helpers that are Nothing. Helpers that still exist keep their cached
        ''' data.
        ''' </summary>
        Public Sub InitialiseObjectsIfClosed()
            If IsNothing(functions) Then functions = New SageLine200functions
            If IsNothing(customer) Then customer = New SageLine200Customer
            If IsNothing(currency) Then currency = New SageLine200currency
            If IsNothing(gl) Then gl = New SageLine200gl
            If IsNothing(glAnal) Then glAnal = New SageLine200nomAnalCodes
            If IsNothing(stock) Then stock = New SageLine200stock
            If IsNothing(supplier) Then supplier = New SageLine200Supplier
            If IsNothing(manufacturing) Then manufacturing = New SageLine200Manufact
            If IsNothing(vat) Then vat = New SageLine200vat
            If IsNothing(lookup) Then lookup = New Sage200lookup
            If IsNothing(analysisCode) Then analysisCode = New SageLine200analysisCode
            If IsNothing(priceBook) Then priceBook = New SageLine200priceBook
            If IsNothing(custsuppLookup) Then custsuppLookup = New SageLine200custSupp
            If IsNothing(jobCosting) Then jobCosting = New SageLine200jobCosting
            If IsNothing(sysSettings) Then sysSettings = New sage200settings
            If IsNothing(periods) Then periods = New SageLine200periods
        End Sub

        ''' <summary>
        ''' The parameters are not read. The method nulls the helpers and then creates them again,
        ''' so the recreated ones start with empty caches.
        ''' </summary>
        Public Sub CloseAndOpenAgain(ByVal DBSQLuse As Boolean, ByVal MSQL_User As String, ByVal MSSQL_Password As String)
            Dim ErrString As String = ""


            CloseDatabase()
            InitialiseObjectsIfClosed()

        End Sub


        ''' <summary>
        ''' Text of five or more characters is taken as a complete code and left alone. Shorter text
        ''' is passed to the search for the chosen type, and the result is written back into the
        ''' TextBox. Every lookup goes through acc.curDB, not this bundle, so it searches whichever
        ''' company is current. An unknown type key leaves the text unchanged.
        ''' </summary>
        Public Sub searchFor(ByVal TypeOfSearch As String, ByVal contol As System.Windows.Forms.TextBox, Optional ByVal AndRemoveComma As Boolean = False)
            If Len(contol.Text) >= 5 Then
                'do nothing, is a full code
            Else
                Select Case TypeOfSearch
                    Case "DEP"
                        contol.Text = acc.curDB.gl.lookup.department.SearchForTyedSoFar(False, contol.Text, "Search For Department", AndRemoveComma, -1L, False)
                    Case "CC"
                        contol.Text = acc.curDB.gl.lookup.costCentre.SearchForTyedSoFar(False, contol.Text, "Search For CostCentre", AndRemoveComma, -1L, False)

                    Case "NOM"
                        contol.Text = acc.curDB.gl.SearchForTyedSoFar(False, contol.Text, "Search For Nominal", AndRemoveComma, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "")
                    Case "NOMANALCODE"
                        contol.Text = acc.curDB.glAnal.SearchForTyedSoFar(False, contol.Text, "Search For Analysis Code")
                    Case "NOMexp"
                        contol.Text = acc.curDB.gl.SearchForTyedSoFar(False, contol.Text, "Search For P&L Nominal", AndRemoveComma, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True, "")
                    Case "NOMinc"
                        contol.Text = acc.curDB.gl.SearchForTyedSoFar(False, contol.Text, "Search For Bal Nominal", AndRemoveComma, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.Bal, True, "")


                    Case "Tax"
                        contol.Text = acc.curDB.vat.SearchForTyedSoFar(False, contol.Text, "Search For VAT Code", AndRemoveComma, False, False, False)

                    Case "Cur"
                        contol.Text = acc.curDB.currency.SearchForTyedSoFar(False, contol.Text, "Search For Currency", AndRemoveComma, False, False)
                    Case "Cust"
                        contol.Text = acc.curDB.customer.SearchForTyedSoFar(False, contol.Text, "Search For Customer", AndRemoveComma, SageLine200Customer.custFilters.none)
                    Case "CustHead"
                        contol.Text = acc.curDB.customer.SearchForTyedSoFar(False, contol.Text, "Search For Customer Head Office", AndRemoveComma, SageLine200Customer.custFilters.headOffice)
                    Case "Supp"
                        contol.Text = acc.curDB.supplier.SearchForTyedSoFar(False, contol.Text, "Search For Supplier", AndRemoveComma, False, False)
                    Case "Stock"
                        contol.Text = acc.curDB.stock.SearchForTyedSoFar(False, contol.Text, "Search For Stock", AndRemoveComma, False, False, False, 0L)
                    Case "StockBOM"
                        contol.Text = acc.curDB.manufacturing.bom.SearchForTyedSoFar(False, contol.Text, "Search For BOM", AndRemoveComma)
                    Case "ManBOMCode"
                        contol.Text = acc.curDB.manufacturing.bom.SearchForTyedSoFarNoVersion(False, contol.Text, "Search For BOM", AndRemoveComma)
                    Case "Loc"
                        contol.Text = acc.curDB.stock.lookup.location.SearchForTyedSoFar(False, contol.Text, "Search For Location", AndRemoveComma, 150L, False)
                    Case "StockGroup"
                        contol.Text = acc.curDB.stock.lookup.stockGroup.SearchForTyedSoFar(False, contol.Text, "Search For Stock Group", AndRemoveComma, 150L, False)
                    Case "Role"
                        contol.Text = acc.curDB.custsuppLookup.roleCategory.SearchForTyedSoFar(False, contol.Text, "Search For Role")
                    Case "Country"
                        contol.Text = acc.curDB.lookup.countryCode.SearchForTyedSoFar(False, contol.Text, "Search For Country", AndRemoveComma, -1L, False)
                    Case "Bureau"
                        contol.Text = acc.curDB.custsuppLookup.bureau.SearchForTyedSoFar(False, contol.Text, "Search For Bureau")
                    Case "FinanceCharges"
                        contol.Text = acc.curDB.custsuppLookup.financeCharges.SearchForTyedSoFar(False, contol.Text, "Search For Finance Charges")
                    Case "CreditPositions"
                        contol.Text = acc.curDB.custsuppLookup.creditPositions.SearchForTyedSoFar(False, contol.Text, "Search For Credit Positions")



                    Case "OrderValueDiscounts"
                        contol.Text = acc.curDB.priceBook.lookup.orderValueDiscounts.SearchForTyedSoFar(False, contol.Text, "Search For Order Value Discounts", False, -1L, False)
                    Case "DiscountGroups"
                        contol.Text = acc.curDB.priceBook.lookup.groupDiscount.SearchForTyedSoFar(False, contol.Text, "Search For Discount Groups", False, 150L, False)
                    Case "PriceBands"
                        contol.Text = acc.curDB.priceBook.lookup.priceBands.SearchForTyedSoFar(False, contol.Text, "Search For Price Bands")
                    Case "BankAccount"
                        contol.Text = acc.curDB.gl.lookup.bankAccount.SearchForTyedSoFar(False, contol.Text, "Search For Bank Account", AndRemoveComma, -1L, False)

                    Case "UOM"
                        contol.Text = acc.curDB.stock.lookup.UOM.SearchForTyedSoFar(False, contol.Text, "Search For UOM")

                    Case "DocInvoice"
                        contol.Text = acc.curDB.lookup.docLayout.SearchForTyedSoFar(False, contol.Text, "Search For Invoice Document", Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SIN)
                    Case "DocCredit"
                        contol.Text = acc.curDB.lookup.docLayout.SearchForTyedSoFar(False, contol.Text, "Search For Credit Document", Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SLCredit)
                    Case "DocStatement"
                        contol.Text = acc.curDB.lookup.docLayout.SearchForTyedSoFar(False, contol.Text, "Search For Statement Document", Sage200lookup.SageLine200DocumentLayout.SageLine200docType.statement)
                    Case "ContactSalutation"
                        contol.Text = acc.curDB.custsuppLookup.contactSaluatation.SearchForTyedSoFar(False, contol.Text, "Search For Contact Salutation")
                    Case "NomReportCat"
                        contol.Text = acc.curDB.gl.lookup.nominalCategory.SearchForTyedSoFar(False, contol.Text, "Search For Nominal Category", AndRemoveComma)
                    Case "FactorHouse"
                        contol.Text = acc.curDB.custsuppLookup.factorHouse.SearchForTyedSoFar(False, contol.Text, "Search For Factor House")
                    Case "PayGroup"
                        contol.Text = acc.curDB.custsuppLookup.payGroup.SearchForTyedSoFar(False, contol.Text, "Search For Payment", AndRemoveComma, -1L, False)


                    Case "ProjectItem"
                        contol.Text = acc.curDB.jobCosting.costItem.SearchForTyedSoFar(contol.Text, "Search for Project Item", True)
                    Case "ProjectTemplate"
                        contol.Text = acc.curDB.jobCosting.projectTemplate.SearchForTyedSoFar(False, contol.Text, "Search for Project Template")
                    Case "ProjectStatus"
                        contol.Text = acc.curDB.jobCosting.projectStatus.SearchForTyedSoFar(False, contol.Text, "Search for Project Status")
                    Case "ProjectLive"
                        contol.Text = acc.curDB.jobCosting.project.SearchForTyedSoFar(False, contol.Text, "Search for Project", True, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.none)
                    Case "Project"
                        contol.Text = acc.curDB.jobCosting.project.SearchForTyedSoFar(False, contol.Text, "Search for Project", True, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.Job)
                    Case "ProjectUOM"
                        contol.Text = acc.curDB.jobCosting.projectUOM.SearchForTyedSoFar(False, contol.Text, "Search for Project UOM")
                    Case "ProjectTimeAndMaterialsPricingRule"
                        contol.Text = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.SearchForTyedSoFar(False, contol.Text, "Search for Project Time And Materials Pricing Rule")

                    Case "ProjectGroupLevel"
                        contol.Text = acc.curDB.jobCosting.projectGroupLevel.SearchForTyedSoFar(False, contol.Text, "Search for Project Group Level")
                    Case "ProjectItemType"
                        contol.Text = acc.curDB.jobCosting.costItemType.SearchForTyedSoFar(False, contol.Text, "Search for Project Item Type")
                    Case "ProjectGroup"
                        contol.Text = acc.curDB.jobCosting.projectGroup.SearchForTyedSoFar(False, contol.Text, "Search for Project Group")
                    ' A leading "." means a project item: for example, ".AB" searches items for
                    ' "AB" and writes "." followed by the result. Any other text searches project
                    ' groups.
                    Case "ProjectL1_10"
                        Dim tmp As String = contol.Text
                        If Left(tmp, 1) = "." Then

                            tmp = Right(tmp, Len(tmp) - 1)
                            contol.Text = "." & acc.curDB.jobCosting.costItem.SearchForTyedSoFar(tmp, "Search for Project Item", True)
                        Else
                            contol.Text = acc.curDB.jobCosting.projectGroup.SearchForTyedSoFar(False, contol.Text, "Search For Project/Group")
                        End If



                    Case Else
                        'ANALYSIS CODE
                        Dim LeftTypeOfSearch As String = Left(TypeOfSearch, 8)
                        Dim AnCode As Long = Val(Right(TypeOfSearch, 2))

                        Select Case LeftTypeOfSearch

                            Case "CustAnal"

                                contol.Text = acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anCustomer, AnCode, False, contol.Text)
                            Case "SuppAnal"

                                contol.Text = acc.curDB.analysisCode.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anSupplier, AnCode, False, contol.Text)
                        End Select
                End Select
            End If
        End Sub


        ''' <summary>
        ''' Keeps a one-entry cache of the last period lookup, meaning its date range, module and
        ''' results, and another for the last financial year key. Repeated calls for dates in the
        ''' same period and module then avoid the slower toolkit queries.
        ''' </summary>
        Public Class SageLine200periods
            Private LastYearID As Long = 0
            Private LastYear As Long = 0

            Private LastStartDate As Date = DateSerial(1900, 1, 1)
            Private LastEndDate As Date = DateSerial(1900, 1, 1)
            Private LastIsFuturePosting As Boolean = False
            Private LastIsOpenPosting As Boolean = False
            Private LastSYSModuleID As Long = 0
            Private LastRetYear As Long = 0
            Private LastRetPeriod As Long = 0
            Private LastgetPeriodFromDateTxt As String = ""
            'just sets the CacheHasBeenRead flag to say that CACHE needs re-reading
            Public Sub ResetAllCache()
                LastYearID = 0
                LastYear = 0
                LastStartDate = DateSerial(1900, 1, 1)
                LastEndDate = DateSerial(1900, 1, 1)

            End Sub
            ''' <summary>
            ''' This code returns a description telling WHICH period transDate_ is in....GOOD TO DAY BEFORE WE POST!!! as if toolkit does not know then a exception is thrown
            ''' <example>TransDate is 01/Jan/14, If there is no period setup then #INVALID is returned, if open POSTING then "1-2014 Open Period. otherwise "1-2014 closed" etc</example>
            ''' </summary>
            ''' <param name="transDate_"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function getPeriodFromDateTxt(ByVal transDate_ As Date, ByVal SYSModuleID As sage200CompaniesClass.SYSModuleIDtype, ByRef isOpenPosting As Boolean, ByRef isFuturePosting As Boolean, ByRef retYear As Long, ByRef retPeriod As Long) As String
                ' The time of day is removed for the toolkit query. The cache test below uses the
                ' original value.
                Dim transDate As Date = DateSerial(Year(transDate_), Month(transDate_), transDate_.Day)

                getPeriodFromDateTxt = "#INVALID"
                isOpenPosting = False
                isFuturePosting = False
                retYear = 0
                retPeriod = 0
                ' A cache hit needs the date to fall inside the last stored period and the module
                ' to match what was stored.
                If LastStartDate <= transDate_ And LastEndDate >= transDate_ And LastSYSModuleID = SYSModuleID Then
                    isFuturePosting = LastIsFuturePosting
                    isOpenPosting = LastIsOpenPosting
                    retYear = LastRetYear
                    retPeriod = LastRetPeriod
                    getPeriodFromDateTxt = LastgetPeriodFromDateTxt
                Else
                    ' Finds the accounting period whose start and end dates enclose the date, and
                    ' takes only the first one.
                    Dim periods As Accounting.SystemManager.SYSAccountingPeriods = Accounting.SystemManager.SYSAccountingPeriodsFactory.Factory.CreateNew

                    periods.Query.Filters.Add(New Sage.ObjectStore.Filter("StartDate", Sage.Common.Data.FilterOperator.LessThanOrEqualTo, transDate))
                    periods.Query.Filters.Add(New Sage.ObjectStore.Filter("EndDate", Sage.Common.Data.FilterOperator.GreaterThanOrEqualTo, transDate))
                    Dim period As Accounting.SystemManager.SYSAccountingPeriod
                    period = periods.First
                    ' When no period is found, the result stays "#INVALID" with false flags and
                    ' zeros, and the cache is not updated, so the next call queries again.
                    If Not (IsNothing(period)) Then
                        Dim moduleAccPeriods As Accounting.SystemManager.SYSModuleAccountingPeriods = Accounting.SystemManager.SYSModuleAccountingPeriodsFactory.Factory.CreateNew()
                        moduleAccPeriods.Query.Filters.Add(New Sage.ObjectStore.Filter("SYSAccountingPeriodID", Sage.Common.Data.FilterOperator.EqualTo, CLng(period.SYSAccountingPeriodID)))
                        moduleAccPeriods.Query.Filters.Add(New Sage.ObjectStore.Filter("SYSModuleID", Sage.Common.Data.FilterOperator.EqualTo, CLng(SYSModuleID)))
                        ' The cached range and empty results are stored before the module rows are
                        ' read. The cached results are then written per row, so if several rows
                        ' match, the last one wins.
                        LastStartDate = period.StartDate
                        LastEndDate = period.EndDate
                        LastIsFuturePosting = False
                        LastIsOpenPosting = False
                        LastSYSModuleID = SYSModuleID
                        LastRetYear = 0
                        LastRetPeriod = 0
                        LastgetPeriodFromDateTxt = "#INVALID"
                        For Each moduleAccPeriod As Accounting.SystemManager.SYSModuleAccountingPeriod In moduleAccPeriods
                            Dim PeriodInfo As String = ""
                            ' Status 0 is reported as open, 1 as closed and 2 as future, and
                            ' future also counts as open. Other values leave PeriodInfo empty. The
                            ' flags are not cleared between rows, so once any row sets a flag it
                            ' stays True for the rest of the loop.
                            Select Case moduleAccPeriod.SYSModulePostingStatusID
                                Case 0L
                                    PeriodInfo = "Open Period"
                                    isOpenPosting = True
                                Case 1L
                                    PeriodInfo = "Closed Period"
                                Case 2L
                                    PeriodInfo = "Future Period"
                                    isOpenPosting = True
                                    isFuturePosting = True
                            End Select
                            retPeriod = moduleAccPeriod.AccountingPeriod.Period
                            retYear = getYearFromID(moduleAccPeriod.AccountingPeriod.SYSFinancialYearDbKey)
                            ' For example, year 2014, period 1 and status 0 give "2014-1 Open
                            ' Period".
                            getPeriodFromDateTxt = retYear & "-" & retPeriod & " " & PeriodInfo
                            LastIsFuturePosting = isFuturePosting
                            LastIsOpenPosting = isOpenPosting
                            LastSYSModuleID = SYSModuleID
                            LastRetYear = retYear
                            LastRetPeriod = retPeriod
                            LastgetPeriodFromDateTxt = getPeriodFromDateTxt
                        Next
                    Else

                    End If

                End If
            End Function
            ''' <summary>
            ''' Returns the calendar year in which the financial year with this key starts, or 0 if
            ''' no such year exists. The last key and its result are cached, including a not-found
            ''' result. The cache starts with key 0 and year 0, so key 0 returns 0 without a query.
            ''' </summary>
            Private Function getYearFromID(ByVal SYSFinancialYearDbKey As Long) As Long
                If LastYearID = SYSFinancialYearDbKey Then  'boost performance as this query is slow
                    getYearFromID = LastYear
                Else
                    Dim fyear As Accounting.SystemManager.SYSFinancialYears = Accounting.SystemManager.SYSFinancialYearsFactory.Factory.CreateNew
                    fyear.Query.Filters.Add(New Sage.ObjectStore.Filter("SYSFinancialYearID", Sage.Common.Data.FilterOperator.EqualTo, SYSFinancialYearDbKey))


                    Dim fyr As Accounting.SystemManager.SYSFinancialYear = fyear.First
                    If Not (IsNothing(fyr)) Then
                        getYearFromID = Year(fyr.StartDate)
                    Else
                        getYearFromID = 0
                    End If
                    LastYearID = SYSFinancialYearDbKey
                    LastYear = getYearFromID
                End If
            End Function

            'GOOD TO DAY BEFORE WE POST!!! as if toolkit does not know then a exception is thrown
            Public Function getPeriodFromDateTxtDesc(ByVal transDate As Date, ByVal SYSModuleID As sage200CompaniesClass.SYSModuleIDtype, ByVal formatDate As String, ByRef isOpenPosting As Boolean, ByRef isFuturePosting As Boolean) As String
                Dim retVal As String = ""
                Dim retExtraInfo As String = ""
                Dim retYear As Long
                Dim retPeriod As Long
                retVal = getPeriodFromDateTxt(transDate, SYSModuleID, isOpenPosting, isFuturePosting, retYear, retPeriod)
                If SYSModuleID = SageLine200.sage200CompaniesClass.SYSModuleIDtype.NominalLedger Then
                    If isOpenPosting Then
                        If isFuturePosting Then
                            retExtraInfo = " <small>(Will be in 'Deferred Waiting Postings')</small>"
                        Else
                            retExtraInfo = " <small>(Will be in 'Current Transaction List')</small>"
                        End If
                    Else
                        retExtraInfo = ""
                    End If
                End If


                If retVal = "#INVALID" Then
                    Return "<strong>NO PERIOD set for " & Format(transDate, formatDate) & "</strong> " & retExtraInfo
                Else
                    If Not (isOpenPosting) Then
                        Return retVal & " <strong>NOT OPEN</strong> " & retExtraInfo
                    Else
                        Return retVal & retExtraInfo
                    End If

                End If
            End Function


            ''' <summary>
            ''' Returns the start year of the current financial year as text and sets NoPeriods. If
            ''' the fetch throws, it returns "", leaves NoPeriods unchanged and writes the message
            ''' to debug output.
            ''' </summary>
            Public Function GetCurrentFinancialYear(ByRef NoPeriods As Long) As String
                GetCurrentFinancialYear = ""
                Dim fYear As Accounting.SystemManager.SYSCurrentFinancialYear = Nothing
                Try
                    fYear = Accounting.SystemManager.SYSCurrentFinancialYearFactory.Factory.Fetch()
                    GetCurrentFinancialYear = Year(fYear.StartDate)
                    NoPeriods = fYear.NumberOfPeriodsInYear
                Catch ex As Exception
                    System.Diagnostics.Debug.WriteLine(ex.Message)

                End Try
            End Function


        End Class

        ''' <summary>
        ''' A lazy cache of the company's system settings. The first call to any getter runs read(),
        ''' which loads every field at once, and later calls return the cached values until
        ''' ResetAllCache clears hasBeenRead. DefaultCountryCode comes from the company detail
        ''' record instead and has its own flag.
        ''' </summary>
        Public Class sage200settings
            ''' <summary>
            ''' Format masks for prices, stock quantities and short dates. They are plain fields and
            ''' are not loaded from the toolkit.
            ''' </summary>
            Public DP_PriceMask As String = "#,##0.00"
            Public DP_StockQtyMask As String = "#,##0.00"
            Public DP_DateShortMask As String = "dd MMM yy"
            Private _DefaultCountryCode As String = ""
            Public nonTaxableTaxCode As Long = 0
            Private _OpenAccountingPeriods As Long = 0

            Private _baseCurrencyCode As String = ""
            Private _TransactionDateValidation_Type As Sage.Accounting.TransactionDateValidationTypeEnum
            Private _TransactionDateValidation_PreDaysNormal As Long = 0
            Private _TransactionDateValidation_PostDaysNormal As Long = 0
            Private _TransactionDateValidation_PreDaysAcceptable As Long = 0
            Private _TransactionDateValidation_PostDaysAcceptable As Long = 0
            Private _TransactionPeriodValidation_PreDaysNormal As Long = 0
            Private _TransactionPeriodValidation_PreviousYearClassification As Sage.Accounting.TransactionDateValidationClassificationEnum
            Private _TransactionPeriodValidation_FutureYearClassification As Sage.Accounting.TransactionDateValidationClassificationEnum
            Private _TransactionPeriodValidation_ClosedPeriodClassification As Sage.Accounting.TransactionDateValidationClassificationEnum
            Private _TransactionPeriodValidation_FuturePeriodClassification As Sage.Accounting.TransactionDateValidationClassificationEnum
            Private _UsePeriodExchangeRates As Boolean = False
            Private _UseCostCentreBreakdown As Boolean = False

            Private hasBeenRead As Boolean = False

            Private _UseSegmentedAddress As Boolean = False
            Private companyDetailHasBeenRead As Boolean = False
            'just sets the CacheHasBeenRead flag to say that CACHE needs re-reading
            Public Sub ResetAllCache()

                ' Clears only hasBeenRead. The default country code has its own flag,
                ' companyDetailHasBeenRead, and stays cached until this object is replaced.
                hasBeenRead = False
            End Sub
            Public Function UsePeriodExchangeRates() As Boolean
                If hasBeenRead = False Then
                    read()
                End If
                Return _UsePeriodExchangeRates
            End Function
            Public Function UseCostCentreBreakdown() As Boolean
                If hasBeenRead = False Then read()
                Return _UseCostCentreBreakdown
            End Function

            Public Function UseSegmentedAddress() As Boolean
                If hasBeenRead = False Then
                    read()


                End If
                Return _UseSegmentedAddress
            End Function

            Public Function baseCurrencyCode() As String
                If hasBeenRead = False Then read()
                Return _baseCurrencyCode

            End Function

            Public Function OpenAccountingPeriods() As Long
                If hasBeenRead = False Then read()
                Return _OpenAccountingPeriods
            End Function


            ''' <summary>
            ''' Loads the value on first use and returns the cached code after that.
            ''' </summary>
            Public Function DefaultCountryCode() As String
                ' Uses companyDetailHasBeenRead, loaded by readCompanyDetail from the company detail record, separately
                ' from the system-settings fields.
                If companyDetailHasBeenRead = False Then readCompanyDetail()
                Return _DefaultCountryCode
            End Function


            ''' <summary>
            ''' The flag is set only after the code has been read, so if the fetch throws, the next
            ''' call tries again.
            ''' </summary>
            Private Sub readCompanyDetail()
                Dim company As Accounting.SystemManager.CompanyDetail = Accounting.SystemManager.CompanyDetailFactory.Factory.Fetch()
                _DefaultCountryCode = company.ContactDetail.CountryCode.Code
                companyDetailHasBeenRead = True
            End Sub

            Public Function TransactionDateValidation_Type() As Sage.Accounting.TransactionDateValidationTypeEnum
                If hasBeenRead = False Then read()
                Return _TransactionDateValidation_Type
            End Function
            Public Function TransactionDateValidation_PreDaysNormal() As Long
                If hasBeenRead = False Then read()
                Return _TransactionDateValidation_PreDaysNormal
            End Function
            Public Function TransactionDateValidation_PostDaysNormal() As Long
                If hasBeenRead = False Then read()
                Return _TransactionDateValidation_PostDaysNormal
            End Function
            Public Function TransactionDateValidation_PreDaysAcceptable() As Long
                If hasBeenRead = False Then read()
                Return _TransactionDateValidation_PreDaysAcceptable
            End Function
            Public Function TransactionDateValidation_PostDaysAcceptable() As Long
                If hasBeenRead = False Then read()
                Return _TransactionDateValidation_PostDaysAcceptable
            End Function
            Public Function TransactionPeriodValidation_PreDaysNormal() As Long
                If hasBeenRead = False Then read()
                Return _TransactionPeriodValidation_PreDaysNormal
            End Function
            Public Function TransactionPeriodValidation_PreviousYearClassification() As Sage.Accounting.TransactionDateValidationClassificationEnum
                If hasBeenRead = False Then read()
                Return _TransactionPeriodValidation_PreviousYearClassification
            End Function
            Public Function TransactionPeriodValidation_FutureYearClassification() As Sage.Accounting.TransactionDateValidationClassificationEnum
                If hasBeenRead = False Then read()
                Return _TransactionPeriodValidation_FutureYearClassification

            End Function
            Public Function TransactionPeriodValidation_ClosedPeriodClassification() As Sage.Accounting.TransactionDateValidationClassificationEnum
                If hasBeenRead = False Then
                    read()
                End If
                Return _TransactionPeriodValidation_ClosedPeriodClassification
            End Function
            Public Function TransactionPeriodValidation_FuturePeriodClassification() As Sage.Accounting.TransactionDateValidationClassificationEnum
                If hasBeenRead = False Then read()
                Return _TransactionPeriodValidation_FuturePeriodClassification

            End Function



            ''' <summary>
            ''' Fetches the system settings and the base currency once and copies the values into
            ''' the private fields.
            ''' </summary>
            Private Sub read()

                Dim systemSettings As Accounting.SystemManager.SystemSetting = Accounting.SystemManager.SystemSettingFactory.Factory.Fetch()
                _UseSegmentedAddress = systemSettings.UseSegmentedAddress
                _OpenAccountingPeriods = systemSettings.OpenAccountingPeriods
                _baseCurrencyCode = Accounting.SystemManager.FinancialCurrenciesFactory.Factory.CreateNew.BaseCurrency.CurrencyISOCode.Code


                ' The validation type is captured before the fixed value is assigned on the next
                ' line, so the cached field keeps the value that was fetched.
                _TransactionDateValidation_Type = systemSettings.TransactionDateValidationTerms.TransactionDateValidationType
                systemSettings.TransactionDateValidationTerms.TransactionDateValidationType = CType(2, Accounting.TransactionDateValidationTypeEnum)

                _TransactionDateValidation_PreDaysNormal = systemSettings.TransactionDateValidationTerms.PreDaysNormal
                _TransactionDateValidation_PostDaysNormal = systemSettings.TransactionDateValidationTerms.PostDaysNormal
                _TransactionDateValidation_PreDaysAcceptable = systemSettings.TransactionDateValidationTerms.PreDaysAcceptable
                _TransactionDateValidation_PostDaysAcceptable = systemSettings.TransactionDateValidationTerms.PostDaysAcceptable
                _TransactionPeriodValidation_PreviousYearClassification = systemSettings.TransactionDateValidationTerms.PreviousYearClassification
                _TransactionPeriodValidation_FutureYearClassification = systemSettings.TransactionDateValidationTerms.FutureYearClassification
                _TransactionPeriodValidation_ClosedPeriodClassification = systemSettings.TransactionDateValidationTerms.ClosedPeriodClassification
                _TransactionPeriodValidation_FuturePeriodClassification = systemSettings.TransactionDateValidationTerms.FuturePeriodClassification
                _UsePeriodExchangeRates = systemSettings.UsePeriodExchangeRates
                _UseCostCentreBreakdown = systemSettings.UseCostCentreBreakdown
                ' The flag is set last, so an exception partway through leaves hasBeenRead False
                ' and the next getter calls read again.
                hasBeenRead = True
            End Sub

        End Class

        ''' <summary>
        ''' These numbers are passed as the SYSModuleID filter in getPeriodFromDateTxt, so changing
        ''' one changes which module period rows the filter matches.
        ''' </summary>
        Public Enum SYSModuleIDtype As Integer
            NominalLedger = 3
            CashBook = 10
            PurchaseLedger = 2
            SalesLedger = 1
            POR = 8
            SOR = 7

        End Enum

    End Class


    ''' <summary>
    ''' Numeric rounding helpers and a file picker. ResetAllCache does nothing here.
    ''' </summary>
    Public Class SageLine200functions
        Public Sub ResetAllCache()
        End Sub

        ''' <summary>
        ''' Rounds halves away from zero instead of to even: with dp 0, 2.5 gives 3 and -2.5 gives
        ''' -3.
        ''' </summary>
        Public Function roundDp(ByVal v As Double, Optional ByVal dp As Integer = 2) As Double
            Return Math.Round(v, dp, MidpointRounding.AwayFromZero)
        End Function
        Public Function roundDpDecimal(ByVal v As Double, Optional ByVal dp As Integer = 2) As Decimal
            ' The rounding is done on the Double and the rounded value is then converted to
            ' Decimal.
            Return CDec(Math.Round(v, dp, MidpointRounding.AwayFromZero))
        End Function

        ''' <summary>
        ''' Opens a file dialog at C:\ that shows all files, and returns the chosen path or "" if
        ''' the user cancels. RestoreDirectory puts the process's current directory back after the
        ''' dialog closes.
        ''' </summary>
        Public Function SearchForFile(ByVal WindowTitle As String) As String

            Dim openFileDialog1 As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()

            openFileDialog1.Title = WindowTitle
            openFileDialog1.InitialDirectory = "C:\"
            openFileDialog1.Filter = "All files (*.*)|*.*"
            openFileDialog1.FilterIndex = 1
            openFileDialog1.RestoreDirectory = True
            If openFileDialog1.ShowDialog() = DialogResult.OK Then
                Return openFileDialog1.FileName
            End If
            Return ""
        End Function
    End Class

End Class
