''' <summary>
''' Keeps a product licence tied to an online account. It exchanges pipe-joined requests with a
''' registration web service and caches the replies in per-product files under NetWorkDirectory.
''' IsRegistered is the main entry: it reads the cached licence through LoadFromFile, falls back to
''' the account dialogs in CreateOrMatchAccount when no file exists, and re-validates through
''' AccountValidate once nextAskServerDate has passed or the caller forces it. readMainRecord and
''' the other call helpers copy tag-delimited server replies into the public fields, which
''' SaveToFile writes back and LoadFromFile reads again, so those three must agree on tag names. The
''' password also lives in a second file written by savePassword, and it replaces the licence file's
''' password whenever that file exists.
''' </summary>
Public Class zRegistrationV2
    '
    ' Registration object
    ' $$$$ Main Registration functions
    ' $$$$$  Main function CALL in application = function IsRegistered
    '
    Private Const encript As Boolean = True
    Public NoPromoCode As Boolean = False ' Set this to TRUE to disable promocodes
    ''' <summary>
    ''' Appended to the forgot-password prompt in CreateOrMatchAccount when the user asks for a
    ''' reminder without typing an account ID or e-mail.
    ''' </summary>
    Private accountCanBeFound As String = "This would have set by the person who setup the account, " & _
         "and will be shown in the [Setup] window of other installed copies of PostTrans."
    ''' <summary>
    ''' Read from the licence file by LoadFromFile and reported by isAllowedToUpgrade; no server
    ''' reply handler in this class sets it.
    ''' </summary>
    Public RcNoUpgrades As Boolean = False         '  Upgrades no longer free, kept just incase we want to re-implement
    ''' <summary>
    ''' Raised when a server reply brings a SettingsDate different from the one held before the
    ''' call, in IsRegistered, AccountValidate or AccountValidate4AllLicenses. Only IsRegistered
    ''' clears it, at its start, so callers should read it right after that call.
    ''' </summary>
    Public settingsHaveChanged As Boolean = False

    Public UpgradeVersionDesc As String = ""
    Public productName As String = "" ' e.g. Sage50 Interface
    ''' <summary>
    ''' Account number; 0 means no account is known, and sendError then sends nothing. It is kept in
    ''' the registry after login or creation and sent with several requests.
    ''' </summary>
    Public custID As Long = 0
    Public Restrictions As String = ""
    Public RestrictionsDesc As String = ""
    Public licenseLevelNo As Long = 0
    Public licenseLevel As String = ""
    Public licenseDesc As String = ""   ' PREMIUM
    Public subscription As String = ""   'weeCMS
    Public showtxt As String = "" 'THis is like the title that appears at the top of
    ' the application giving some details.
    Public CurrencyCode As String = "GBP"

    ' $$ These can be hardcoded, when code is compiled above
    Public serverURL As String = ""
    ''' <summary>
    ''' ProductCode names the licence and password files and is the default wherever an
    ''' overideProductCode argument is empty.
    ''' </summary>
    Public ProductCode As String = ""
    ''' <summary>
    ''' ProductGroup is sent with promo-code checks in CheckResellerCode.
    ''' </summary>
    Public ProductGroup As String = ""
    ''' <summary>
    ''' ProductDesc is sent with forgotten-password requests in DoForgotPassword.
    ''' </summary>
    Public ProductDesc As String = ""
    ''' <summary>
    ''' Folder holding the .DAT licence and password files; see getLicenseFileName.
    ''' </summary>
    Public NetWorkDirectory As String = ""

    Public email As String = "" ' only used on Account creation options.
    ''' <summary>
    ''' Sent inside the data string of validation, allocation and settings requests; LoadFromFile
    ''' replaces it from the password file when that file exists.
    ''' </summary>
    Public Password As String = "" ' 4 Digit password
    Public LicenseID As Long = 0

    Public resellerName As String = "" ' name of person gave funding money for this licence
    ''' <summary>
    ''' Set by CheckResellerCode, readMainRecord or LoadFromFile; whatever value is in place when
    ''' AccountCreate runs is what gets sent with the new account.
    ''' </summary>
    Public ResellerID As Long = 0

    Public onStopMessage As String = "" ' if something is wrong with the account then
    ' call the Reigstraion SetLicense will put the important message in this variable
    ' the application should check this as soon as the user opens the account window
    ' and excape from its self.
    Public userCountInUse As Long = 0
    Public licenseNoUsers As Long = 0
    Public forgotPasswordURL As String = ""
    ''' <summary>
    ''' Opened by openAccountInBrowser and by the pay-online prompts; empty until a server reply or
    ''' the licence file supplies it.
    ''' </summary>
    Public accountURl As String = ""
    Public userList As String = ""
    Public invoiceOutstanding As Double = 0

    Public CompanyName As String = ""
    ''' <summary>
    ''' Set only by LoadFromFile, never by a server reply. Together with COMPID it lets
    ''' isComputerAllowedToUse pass without contacting the server while the date has not passed.
    ''' </summary>
    Public LicenseUntil As Date = DateSerial(1900, 1, 1)
    ''' <summary>
    ''' Compared before and after a server reply to raise settingsHaveChanged; a reply without the
    ''' SettingsDate tag leaves it unchanged.
    ''' </summary>
    Public SettingsDate As Date = DateSerial(1900, 1, 1)
    Private COMPID As String = "" ' ComputerName+Mac Adresss of registration. (used as password)
    ''' <summary>
    ''' Both trial flags are reset to False on each parse and set again only when their tag holds a
    ''' non-zero number.
    ''' </summary>
    Public onTrial As Boolean = False
    Public onTrueOnTrial As Boolean    ' Propably used for evaluation only.

    ''' <summary>
    ''' Set by IsRegistered and readAllModulesIfNeedBe so the caller can tell a cancelled dialog
    ''' from a failed check. Only readAllModulesIfNeedBe clears them; IsRegistered only ever sets
    ''' them.
    ''' </summary>
    Public userCanceledLicenseCreation As Boolean = False
    Public userCreatenNewLicense As Boolean = False
    ''' <summary> used as a set it and forget it routine to follow the requests of the support programmer next
    ''' as to when to ask the next time. </summary>
    Public nextAskServerDate As Date
    ''' <summary>
    ''' Set when the all-modules validation reports a changed or wrong password, and cleared at the
    ''' start of AccountValidate4AllLicenses.
    ''' </summary>
    Public handlePasswordAsInvalid As Boolean = False
    ''' <summary>
    ''' Chooses the service address from the shared regUseLocalServer switch and stores the identity
    ''' values. Nothing is read from file or network here, so IsRegistered or LoadFromFile must run
    ''' before the account fields hold anything.
    ''' </summary>
    Public Sub New(ByVal _NetWorkDirectory As String, ByVal _RsProductGroup As String, _
                            ByVal _ProductCode As String, ByVal _ProductDesc As String)
        ' LastErrorPosition is a shared breadcrumb updated at each step throughout the class, so
        ' an error report can name the last step reached.
        LastErrorPosition = "zRegistrationV2:new"
        '
        If regUseLocalServer Then
            serverURL = "http://localhost:60748/Reg/WebService/XMLfunctions.aspx"
        Else
            serverURL = "https://www.registration-server.example/Reg/WebService/XMLfunctions.aspx"
        End If
        ProductCode = _ProductCode
        NetWorkDirectory = _NetWorkDirectory
        ProductGroup = _RsProductGroup
        ProductDesc = _ProductDesc
    End Sub
    ''' <summary>
    ''' Builds the licence path and upper-cases the whole of it; for example NetWorkDirectory
    ''' C:\Data with code abc gives C:\DATA\ABC.DAT. An empty override falls back to ProductCode.
    ''' </summary>
    Function getLicenseFileName(ByVal overideProductCode As String) As String
        If overideProductCode = "" Then overideProductCode = ProductCode
        Return UCase(NetWorkDirectory & "\" & overideProductCode & ".dat")
    End Function
    ''' <summary>
    ''' Uses ProductCode and ignores any override, so licence files saved under override codes share
    ''' this one password file.
    ''' </summary>
    Function getPasswordFileName() As String
        Return UCase(NetWorkDirectory & "\" & ProductCode & "2.dat")
    End Function

    ''' <summary>
    ''' After the delete, LoadFromFile for that code returns False, so the next IsRegistered treats
    ''' the code as having no cached licence.
    ''' </summary>
    Sub KillLiciense(ByVal overideProductCode As String)
        LastErrorPosition = "zRegistrationV2:KillLiciense"
        If My.Computer.FileSystem.FileExists(getLicenseFileName(overideProductCode)) Then
            My.Computer.FileSystem.DeleteFile(getLicenseFileName(overideProductCode))
        End If
    End Sub
    ''' <summary>
    ''' On Error Resume Next means a failure to launch the browser is ignored. Without accountURl,
    ''' which arrives with a server reply or a licence file load, the user is told to refresh the
    ''' registration first.
    ''' </summary>
    Public Sub openAccountInBrowser()
        On Error Resume Next
        LastErrorPosition = "zRegistrationV2:openAccountInBrowser"
        If Not accountURl = "" Then
            ' Sets the shared refreshLicenseOnNextImport value to 2 before the account page opens.
            refreshLicenseOnNextImport = 2
            Tools.Internet.OpenURLInBrowser(accountURl)
        Else
            MsgBox("Please press [Refresh Registration Button], in [setup] window, to connect to your account first.", MsgBoxStyle.Information, ApplicationName)
        End If
    End Sub
    ''' <summary>
    ''' Returns True when a cached licence exists and either the next check date has not arrived or
    ''' the server accepts the account without a stop message. Each Exit Function path returns
    ''' False, the default of the Boolean result. AskServer forces a server check; _CurrencyCode
    ''' only matters when a new account is created.
    ''' </summary>
    Function IsRegistered(ByVal overideProductCode As String, _
                        Optional ByVal AskServer As Boolean = False, _
                        Optional ByVal _CurrencyCode As String = "") _
                        As Boolean
        Dim retV As Boolean = False
        ' Cleared here so the flag reports only changes seen during this call.
        settingsHaveChanged = False
        LastErrorPosition = "zRegistrationV2:IsRegistered step 1"
        ' From this point on functions will read the object variables.
        ' not call the direct calls as SettingsGet
        '
CheckLicenseFile:
        ' When the override file is missing but the base product file loads, the base file is
        ' saved under the override name and the check restarts at CheckLicenseFile. If neither
        ' file exists, the result is False and no dialog is shown.
        If Not LoadFromFile(overideProductCode) Then
            LastErrorPosition = "zRegistrationV2:IsRegistered step 2"
            ' Without a reachable server there is no point prompting for an account, so the call
            ' returns False after warmUpConnection has shown its own message.
            If warmUpConnection() = False Then Exit Function
            If Not overideProductCode = "" Then
                If Not LoadFromFile("") Then
                    GoTo RegisteredDone
                Else
                    SaveToFile(overideProductCode)
                    GoTo CheckLicenseFile
                End If
            Else
' Reached for a first registration. The GoTo further down also returns here when the server
' rejects stored credentials, so the user can log in again.
GetInfoFromUser:
                If Not _CurrencyCode = "" Then
                    ' Currency code can be added at the 
                    CurrencyCode = _CurrencyCode
                End If
                ' If user cancels creation of licence, then given him a chance to say no upgrades. 
                If Not CreateOrMatchAccount(overideProductCode) Then
                    ' Marks the cancel so the caller can tell it apart from a failed validation;
                    ' the function then returns False.
                    userCanceledLicenseCreation = True
                    Exit Function
                End If
                userCreatenNewLicense = True
            End If
        End If
        ' Receives the server's message or error text from AccountValidate.
        Dim msg As String = ""
        '
        Dim oldSettingsDate As Date = SettingsDate
        '
        If warmUpConnection() = False Then Exit Function
        LastErrorPosition = "zRegistrationV2:IsRegistered step 3"
        ' The server is asked when nextAskServerDate lies before today or the caller forces it;
        ' otherwise the cached file is trusted and the result is True. Example: a reply that set
        ' nextAskServerDate to tomorrow lets today's later calls skip the server.
        If nextAskServerDate < Today Or AskServer = True Then
            If AccountValidate(custID, Password, msg, overideProductCode) Then
                LastErrorPosition = "zRegistrationV2:IsRegistered step 4"
                If Not onStopMessage = "" Then
                    MsgBox(onStopMessage, MsgBoxStyle.Critical, ApplicationName)
                    retV = False
                    ' Resetting the next-check date to the sentinel makes the following call ask
                    ' the server again instead of trusting the cache while a stop message stands.
                    nextAskServerDate = DateSerial(1900, 1, 1)
                    ' A stop message whose first 12 characters are OUTSTANDING: (compared in upper
                    ' case) also offers to open the account page for payment.
                    If UCase(Left(onStopMessage, 12)) = "OUTSTANDING:" Then
                        If MsgBox("Pay on line?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then
                            Tools.Internet.OpenURLInBrowser(accountURl)
                        End If
                    End If
                Else
                    retV = True
                End If
                ' readMainRecord has just applied the reply's SettingsDate, so a difference from
                ' the value captured before the call means the settings moved on.
                If Not oldSettingsDate = SettingsDate Then
                    settingsHaveChanged = True
                End If
                LastErrorPosition = "zRegistrationV2:IsRegistered step 5"
                ' Saved whether or not there is a stop message, so the new next-check date and the
                ' message both persist.
                SaveToFile(overideProductCode)
            Else
                LastErrorPosition = "zRegistrationV2:IsRegistered step 6"
                ' AccountValidate returns this fixed text when the reply has no error text. It is
                ' treated as a connection problem and does not re-prompt, while any other error
                ' sends the user back to the account dialog.
                If msg = "Invalid response from server" Then
                    MsgBox("Problem communication with registration server... Please try again in a few minutes.", MsgBoxStyle.Critical, "Log In Failed")
                    retV = False
                Else
                    MsgBox(msg, MsgBoxStyle.Critical, "Log In Failed")
                    ' Jumps back to the dialog; after a successful login the code falls through to
                    ' the warm-up and server check again.
                    GoTo GetInfoFromUser
                End If

            End If
        Else
            retV = True
        End If

RegisteredDone:
        LastErrorPosition = "zRegistrationV2:IsRegistered step DONE"
        Return retV
    End Function
    ''' <summary>
    ''' Reads the cached flag only; it does not contact the server.
    ''' </summary>
    Function isAllowedToUpgrade() As Boolean
        Return RcNoUpgrades = False
    End Function


    ''' <summary>
    ''' Succeeds only when the reply's errorcode tag is 0. Any other reply, including an empty one
    ''' from an unreachable server, shows a message, copies the last download error to the
    ''' clipboard, opens a help page and returns False.
    ''' </summary>
    Function warmUpConnection() As Boolean
        ' Unfortunlatly in large datacenters like ours, servers go to sleep when
        ' not used for sometime. This can cause the code to timeout when communicating
        ' with the server. Sending a little initial bit of data to get the connection
        ' warm will help this.
        LastErrorPosition = "zRegistrationV2:warmUpConnection step 1"
        Dim retV As Boolean = False
        Dim response As String = callFunction("WarmUp", ProductCode, 1)
        Dim errCode As String = Tools.Tags.HTMLGetSection("<errorcode>", " " & response & " ", "</errorcode>", "", 0)
        If errCode = "0" Then
            retV = True
        Else
            Dim WarningMsg As String = "Cannot call our Registration Server.  Blocked by firewall or cannot resolve the URL..." & vbCrLf & vbCrLf & _
             "Please allow firewall, ports 80 or 443 to domain 'registration-server.example'.  A web page will now opened" & _
             " to give more detail." & vbCrLf & vbCrLf & "Error details are on clipboard"
            MsgBox(WarningMsg, MsgBoxStyle.Information, "Failed to talk to Registration Server")
            ' The variable is reused to carry the download error text from Tools.Internet onto the
            ' clipboard.
            WarningMsg = Tools.Internet.LastGetURLerror
            ' Clipboard calls can throw, and the empty Catch lets the help page still open.
            Try
                System.Windows.Forms.Clipboard.Clear()
                System.Windows.Forms.Clipboard.SetText(WarningMsg)
            Catch ex As Exception
            End Try
            Tools.Internet.OpenURLInBrowser("https://www.product-site.example/T/Cannot-Contact-Server")
        End If
        Return retV
    End Function
    ''' <summary>
    ''' Shows the account dialog and acts on its ret value: OK logs in to an existing account, NEW
    ''' runs the creation form, FORGOT requests a password reminder, and anything else counts as a
    ''' cancel and returns False. Failed logins and failed creations loop back to a dialog instead
    ''' of returning, so the method ends on success, after a reminder request, or on a cancel from
    ''' the account dialog.
    ''' </summary>
    Function CreateOrMatchAccount(ByVal overideProductCode As String) As Boolean
        Dim fac As New frmRegistrationGetAccount
        Dim FirstName As String = ""
        Dim Surname As String = ""
        Dim phone As String = ""
        Dim CompName As String = ""
        Dim msg As String = ""
        '
        Dim retV As Boolean = True
        LastErrorPosition = "zRegistrationV2:CreateOrMatchAccount step 1"
GetNextID:
        ' Pre-fills the ID box when an account number is already known, for example from an
        ' earlier load.
        If custID > 0 Then
            fac.InpID.Text = custID
        End If
        fac.ShowDialog()
        '
        Select Case fac.ret
            Case "OK"   ' a number has been entered
                LastErrorPosition = "zRegistrationV2:CreateOrMatchAccount OK"
                ' The ID box may hold an account number or an e-mail; both go out as
                ' UserIDorEmail. On success readMainRecord has already filled the fields, and the
                ' typed password is kept and written to both files.
                If AccountValidate(fac.InpID.Text, fac.InpPassword1.Text, msg, overideProductCode) Then
                    If Not msg = "" Then MsgBox(msg, MsgBoxStyle.Information, "Login Successful")
                    Password = fac.InpPassword1.Text
                    ' In this branch the method's result is the result of the licence-file write.
                    retV = SaveToFile(overideProductCode)
                    Call savePassword()
                    LastErrorPosition = "zRegistrationV2:CreateOrMatchAccount OK2"
                    MsgBox("Account found " & custID & " " & CompanyName, MsgBoxStyle.Information, "Account Connected")
                    ' Remembers the account number under the current user's registry settings.
                    Tools.Registry.SaveLocalUser("Software\Gardetia\Settings\UserPass", "AccID", custID)
                Else
                    MsgBox(msg, MsgBoxStyle.Critical, "Log In Failed")
                    GoTo GetNextID
                End If
            Case "NEW"
                LastErrorPosition = "zRegistrationV2:CreateOrMatchAccount NEW"
                Dim fnr As New frmRegisterationOpen
                fnr.registration = Me
                ' With NoPromoCode set, the promo-code controls and the reseller label are hidden.
                If NoPromoCode Then
                    fnr.Button2.Visible = False
                    fnr.InpPromo.Visible = False
                    fnr.Label5.Visible = False
                    fnr.LabelReseller.Visible = False
                End If
NextDoAccountCreate:
                fnr.ShowDialog()
                Dim errorCode As Long = 0
                ' Each pass reads the form again, so the user can correct the details and retry.
                If AccountCreate(fnr, msg, errorCode, overideProductCode) Then
                    SaveToFile(overideProductCode)
                    Call savePassword()
                    '
                    If Not msg = "" Then MsgBox(msg, MsgBoxStyle.Information, "Account Created")
                Else
                    MsgBox(msg, MsgBoxStyle.Critical, "Account Created Failed")
                    ' try new Account Details Again
                    If errorCode = 4 Then
                        ' Error code 4 from the service returns to the login dialog; any other
                        ' failure reopens the creation form at NextDoAccountCreate.
                        GoTo GetNextID
                    End If

                    GoTo NextDoAccountCreate
                End If
                fnr = Nothing
            Case "FORGOT"
                LastErrorPosition = "zRegistrationV2:CreateOrMatchAccount FORGOT"
                ' A reminder needs an ID or e-mail typed into the login dialog. After the request
                ' the method returns False, so IsRegistered treats it like a cancel.
                If Not fac.InpID.Text = "" Then
                    If DoForgotPassword(fac.InpID.Text, msg) Then
                        MsgBox(msg, MsgBoxStyle.Information, "Forgot Password")
                    Else
                        MsgBox(msg, MsgBoxStyle.Critical, "Forgot Password")
                    End If
                    Return False
                Else
                    MsgBox("Please enter e-mail address or Account ID of account..." & vbCrLf & vbCrLf & accountCanBeFound, MsgBoxStyle.Critical, ApplicationName)
                    GoTo GetNextID
                End If
            Case Else
                Return False
        End Select
        fac = Nothing
        Return retV
    End Function
    ''' <summary> Route check if computer is allowed by hitting the Registration server. Can it increasing usercount on List  </summary>
    Function isComputerAllowedToUse(ByVal overideProductCode As String, _
            ByVal AccSoftwareVersion As String, _
            Optional ByVal ComputerName As String = "", _
            Optional ByVal MacAddress As String = "", _
            Optional ByVal sendExtraDataWithUser As String = "") _
            As Boolean
        ' Empty name or hardware arguments default to this machine's values, the same ones
        ' getComputername and getMacAddress send elsewhere.
        If ComputerName = "" Then ComputerName = getComputername()
        If MacAddress = "" Then MacAddress = getMacAddress()
        LastErrorPosition = "zRegistrationV2:isComputerAllowedToUse step 1"
        Dim usercountAllocated As Boolean
        Dim retV As Boolean = False

        ' The cached licence supplies LicenseID, custID and Password for the request; without it
        ' the check shows a message and returns False.
        If Not LoadFromFile(overideProductCode) Then
            MsgBox("isComputerAllowedToUse:Cannot load liceisne file", MsgBoxStyle.Critical, "User Count")
        Else
            LastErrorPosition = "zRegistrationV2:isComputerAllowedToUse step 2"
            ' Offline pass: while LicenseUntil is today or later and the hardware string equals
            ' the COMPID saved in the licence file, the server is not contacted. Example:
            ' LicenseUntil set to tomorrow with a matching COMPID returns True straight away.
            If LicenseUntil >= Today And MacAddress = COMPID Then
                Return True
            End If
            '
            Dim txt As String = ""
            ' The reply decides the outcome in this order. A stop message refuses, and an existing
            ' allocation accepts. A text mentioning PURCHASE offers the account page and refuses,
            ' and a text with the second keyword is shown and refuses. Anything else is taken as
            ' an offer to take a user slot.
            If callIsComputerAllowedToUse(ComputerName, MacAddress, txt, usercountAllocated) Then
                LastErrorPosition = "zRegistrationV2:isComputerAllowedToUse step 3"
                If Not onStopMessage = "" Then
                    MsgBox(onStopMessage, MsgBoxStyle.Critical, ApplicationName)
                    Return False
                ElseIf usercountAllocated = True Then
                    Return True
                ElseIf InStr(UCase(txt), "PURCHASE", CompareMethod.Text) > 0 Then
                    If MsgBox(txt, MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then
                        Tools.Internet.OpenURLInBrowser(accountURl)
                    End If
                    Return False
                ElseIf InStr(UCase(txt), "GARDETIA", CompareMethod.Text) > 0 Then
                    MsgBox(txt, MsgBoxStyle.Critical, ApplicationName)
                    Return False
                Else
                    LastErrorPosition = "zRegistrationV2:isComputerAllowedToUse step 4"
                    ' In silent-posting mode (the shared SW_PostAllSilently flag) the slot is
                    ' taken without asking; otherwise the server's text is shown as a Yes/No
                    ' question.
                    If SW_PostAllSilently = True Then
                        ' The allocation asks for 1 day (TakenDays). On success the licence file
                        ' is saved, so the counts and flags refreshed by the check just made
                        ' persist.
                        If allocateComputerToUserCount(ComputerName, MacAddress, 1, txt, AccSoftwareVersion, sendExtraDataWithUser) Then
                            SaveToFile(overideProductCode)
                            Return True
                        Else
                            ' A failed allocation falls through to the final return, which gives
                            ' False.
                            MsgBox(txt, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, ApplicationName)
                        End If
                    Else
                        If MsgBox(txt, MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then
                            If allocateComputerToUserCount(ComputerName, MacAddress, 1, txt, AccSoftwareVersion, sendExtraDataWithUser) Then
                                SaveToFile(overideProductCode)
                                Return True
                            Else
                                MsgBox(txt, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, ApplicationName)
                            End If
                        Else
                            Return False
                        End If
                    End If
                End If
            Else
                ' A failed check shows the error text and returns False.
                MsgBox(txt, MsgBoxStyle.Critical, ApplicationName)
            End If
        End If
        LastErrorPosition = "zRegistrationV2:isComputerAllowedToUse step DONE"
        Return retV
    End Function

    ''' <summary>
    ''' Sends the licence, machine, account and version details as pipe-joined fields in the order
    ''' the service reads them, and succeeds when errorcode is 0. On failure txt gets the service's
    ''' error text, or a fixed message when the reply has no errortxt tag. In both cases &lt;br&gt;
    ''' markers become line breaks.
    ''' </summary>
    Private Function allocateComputerToUserCount(ByVal ComputerName As String, _
                                        ByVal MacAddress As String, _
                                        ByVal TakenDays As Long, _
                                        ByRef txt As String, _
                                        ByVal AccSoftwareVersion As String, _
                                        ByVal sendExtraDataWithUser As String) As Boolean
        '
        Dim outputs As String = ""
        Dim retV As Boolean = False
        LastErrorPosition = "zRegistrationV2:allocateComputerToUserCount step 1"
        ' getVersionNumber packs the application version into one string, for example 3002015.
        Dim RegVersionNo As String = getVersionNumber()
        txt = ""
        '
        ' Just uses a filler so it gets ignored.
        Dim Zone As TimeZone = Nothing
        Zone = TimeZone.CurrentTimeZone
        ' Only the whole-hour part of the UTC offset is sent, so an offset of +5:30 goes out as 5.
        Dim ts As TimeSpan = Zone.GetUtcOffset(Date.Now)
        Dim data As String = LicenseID _
            & "|" & ComputerName _
            & "|" & MacAddress _
            & "|" & custID _
            & "|" & Password _
            & "|" & RegVersionNo _
            & "|" & TakenDays _
            & "|" & ts.Hours _
            & "|" & AccSoftwareVersion _
            & "|" & sendExtraDataWithUser
        Dim response As String = callFunction("allocateComputerToUserCount", data, 1)
        Dim errCode As String = Tools.Tags.HTMLGetSection("<errorcode>", " " & response & " ", "</errorcode>", "", 0)
        Dim userAlreadyInListLong As Long = 0
        LastErrorPosition = "zRegistrationV2:allocateComputerToUserCount step2"
        If errCode = "0" Then
            retV = True
        Else
            If InStr(response, "<errortxt>") = 0 Then
                txt = "Invalid response from server"
            Else
                txt = Tools.Tags.HTMLGetSection("<errortxt>", " " & response & " ", "</errortxt>", "", 0)
            End If
        End If
        txt = addCrLf(txt)

        Return retV
    End Function

    ''' <summary>
    ''' Asks the service whether this machine may use the licence, without taking a slot. On
    ''' errorcode 0 it refreshes the user-count, level, restriction, trial and stop-message fields
    ''' from the reply. It sets userAlreadyInListBool when the userAlreadyInList tag is non-zero and
    ''' returns the showtxt text in txt for the caller to show or match on.
    ''' </summary>
    Private Function callIsComputerAllowedToUse(ByVal ComputerName As String, _
                                                ByVal MacAddress As String, _
                                                ByRef txt As String, _
                                                ByRef userAlreadyInListBool As Boolean)
        Dim outputs As String = ""
        Dim retV As Boolean = False
        txt = ""
        userAlreadyInListBool = False
        LastErrorPosition = "zRegistrationV2:callIsComputerAllowedToUse step 1"
        ' Just uses a filler so it gets ignored.
        Dim Zone As TimeZone = Nothing
        Zone = TimeZone.CurrentTimeZone
        Dim ts As TimeSpan = Zone.GetUtcOffset(Date.Now)
        Dim data As String = LicenseID _
            & "|" & ComputerName _
            & "|" & MacAddress _
            & "|" & custID _
            & "|" & Password _
            & "|" & ts.Hours _
            & "|" & outputs
        Dim response As String = callFunction("isComputerAllowedToUse", data, 1)
        Dim errCode As String = Tools.Tags.HTMLGetSection("<errorcode>", " " & response & " ", "</errorcode>", "", 0)
        Dim userAlreadyInListLong As Long = 0
        LastErrorPosition = "zRegistrationV2:callIsComputerAllowedToUse step 2"
        If errCode = "0" Then
            ' Proper response from server
            ' cut up the incoming string. Functions above pass just what is between <> </>
            licenseNoUsers = Val(Tools.Tags.HTMLGetSection("<licenseNoUsers>", response, "</licenseNoUsers>", "", 0))
            userCountInUse = Val(Tools.Tags.HTMLGetSection("<userCountInUse>", response, "</userCountInUse>", "", 0))
            userList = Tools.Tags.HTMLGetSection("<userList>", response, "</userList>", "", 0)
            userAlreadyInListLong = Tools.Tags.HTMLGetSection("<userAlreadyInList>", response, "</userAlreadyInList>", "", 0)
            licenseLevel = Tools.Tags.HTMLGetSection("<licenseLevel>", response, "</licenseLevel>", "", 0)
            licenseLevelNo = Val(Tools.Tags.HTMLGetSection("<licenseLevelNo>", response, "</licenseLevelNo>", "", 0))
            onStopMessage = addCrLf(Tools.Tags.HTMLGetSection("<onStopMessage>", response, "</onStopMessage>", "", 0))
            Restrictions = Tools.Tags.HTMLGetSection("<Restrictions>", response, "</Restrictions>", "", 0)
            onTrial = False
            ' A non-zero number in the tag turns the flag on; an empty or missing value gives Val
            ' 0 and leaves it off.
            If Not Val(Tools.Tags.HTMLGetSection("<onTrial>", response, "</onTrial>", "", 0)) = 0 Then onTrial = True
            onTrueOnTrial = False
            If Not Val(Tools.Tags.HTMLGetSection("<onTrueOnTrial>", response, "</onTrueOnTrial>", "", 0)) = 0 Then onTrueOnTrial = True
            If Not userAlreadyInListLong = 0 Then userAlreadyInListBool = True
            txt = Tools.Tags.HTMLGetSection("<showtxt>", " " & response & " ", "</showtxt>", "", 0)
            retV = True
        Else
            LastErrorPosition = "zRegistrationV2:callIsComputerAllowedToUse step 3"
            If InStr(response, "<errortxt>") = 0 Then
                txt = "Invalid response from server"
            Else
                txt = Tools.Tags.HTMLGetSection("<errortxt>", " " & response & " ", "</errortxt>", "", 0)
            End If
        End If
        txt = addCrLf(txt)
        Return retV
    End Function
    ''' <summary>
    ''' Server texts mark line breaks as &lt;br&gt;, and this turns them into CR LF for message
    ''' boxes, so Line1&lt;br&gt;Line2 shows as two lines.
    ''' </summary>
    Private Function addCrLf(ByVal t As String) As String
        Return t.Replace("<br>", vbCrLf)
    End Function
    ''' <summary>
    ''' Takes the first three parts of the application version and zero-pads the second and third to
    ''' three digits. If the three ExtractCode calls return 3, 2 and 15, the result is 3002015.
    ''' </summary>
    Function getVersionNumber() As String
        Dim s As String = My.Application.Info.Version.ToString
        Dim s1 As String = Tools.Text.ExtractCode(s, True, ".")
        Dim s2 As String = Tools.Text.ExtractCode(s, True, ".")
        Dim s3 As String = Tools.Text.ExtractCode(s, True, ".")
        Return s1 & Format(CDbl(s2), "000") & Format(CDbl(s3), "000")
    End Function

    ''' <summary>
    ''' Copies the creation form into the request; email and Password are also kept on the object,
    ''' while the other form values are only sent. It adds the currency, reseller, time offset and
    ''' hardware string. On errorcode 0 it takes the new custID and LicenseID from the reply and
    ''' stores the account number in the registry. On failure errorCode receives the numeric service
    ''' code, which CreateOrMatchAccount uses to choose where to loop back.
    ''' </summary>
    Private Function AccountCreate(ByVal f As frmRegisterationOpen, _
                                    ByRef txt As String, _
                                    ByRef errorCode As Long, _
                                    ByVal overideProductCode As String)
        Dim FirstName As String = ""
        Dim Surname As String = ""
        Dim phone As String = ""
        Dim CompName As String = ""
        Dim txt2 As String = ""
        Dim promoCode As String = ""
        LastErrorPosition = "zRegistrationV2:AccountCreate step 1"
        email = f.InpEmail.Text
        FirstName = f.InpFirst.Text
        Surname = f.InpSurname.Text
        Password = f.InpPassword1.Text
        CompName = f.InpCompany.Text
        phone = f.InpPhone.Text
        ' The checkbox state goes out as its Boolean text, True or False.
        txt2 = f.InpSendMe.Checked
        promoCode = f.InpPromo.Text
        '
        Dim retV As Boolean = False
        '
        ' Just uses a filler so it gets ignored.
        Dim Zone As TimeZone = Nothing
        Zone = TimeZone.CurrentTimeZone
        LastErrorPosition = "zRegistrationV2:AccountCreate step 2"
        Dim ts As TimeSpan = Zone.GetUtcOffset(Date.Now)
        ' An empty override means the licence is created for ProductCode.
        If overideProductCode = "" Then overideProductCode = ProductCode
        Dim data As String = overideProductCode _
            & "|" & email _
            & "|" & Password _
            & "|" & CurrencyCode _
            & "|" & phone _
            & "|" & FirstName _
            & "|" & Surname _
            & "|" & CompName _
            & "|" & ResellerID _
            & "|" & ts.Hours _
            & "|" & getMacAddress() _
            & "|" & txt2 _
            & "|" & promoCode
        LastErrorPosition = "zRegistrationV2:AccountCreate step 3"
        Dim response As String = callFunction("AccountCreate", data, 1)
        Dim errCode As String = Tools.Tags.HTMLGetSection("<errorcode>", response, "</errorcode>", "", 0)
        If errCode = "0" Then
            LastErrorPosition = "zRegistrationV2:AccountCreate step 4"
            custID = Val(Tools.Tags.HTMLGetSection("<custID>", response, "</custID>", "", 0))
            LicenseID = Val(Tools.Tags.HTMLGetSection("<LicenseID>", response, "</LicenseID>", "", 0))
            txt = Tools.Tags.HTMLGetSection("<showtxt>", response, "</showtxt>", "", 0)
            retV = True
            Tools.Registry.SaveLocalUser("Software\Gardetia\Settings\UserPass", "AccID", custID)
        Else
            LastErrorPosition = "zRegistrationV2:AccountCreate step 5"
            errorCode = Val(errCode)
            If InStr(response, "<errortxt>") = 0 Then
                txt = "Invalid response from server"
            Else
                txt = Tools.Tags.HTMLGetSection("<errortxt>", response, "</errortxt>", "", 0)
            End If
        End If
        txt = addCrLf(txt)
        Return retV
    End Function

    ''' <summary>
    ''' Makes sure the main module has a cached licence, running the account dialogs when it has
    ''' none. It then validates the modules listed in settings.settingsRegNameAll in one server call
    ''' through AccountValidate4AllLicenses. It returns False on a failed warm-up, a cancelled
    ''' dialog or a failed validation.
    ''' </summary>
    Function readAllModulesIfNeedBe() As Boolean
        ' Pre Feb 2014 the mainmodule registration details where seperate to the other modules
        ' however it is better to have them all in the one so customers don't have to repetedly enter
        ' the password.

        ' # have problem witht this as third party product has oneother reg file that is updated to this one at the moment
        ' the problem with third party app is that it refreshes it self from this mian module file each time it runs
        ' and this module refreshes the file each time imports run.
        ' this cycle does not allow a new login to the customers cloud.

        userCanceledLicenseCreation = False
        userCreatenNewLicense = False
        ' The load goes through registration.mainModule with the name in
        ' settings.settingsInRegistery, while the dialog and the validation below use this
        ' object's fields.
        If registration.mainModule.LoadFromFile(settings.settingsInRegistery) = False Then
            LastErrorPosition = "zRegistrationV2:IsRegistered step 2"
            If warmUpConnection() = False Then Return False
            ' If user cancels creation of licence, then given him a chance to say no upgrades. 
            If CreateOrMatchAccount(settings.settingsInRegistery) = False Then
                userCanceledLicenseCreation = True
                Return False
            End If
            userCreatenNewLicense = True
        End If
        '
        Return AccountValidate4AllLicenses(custID, Me.Password)
    End Function
    ''' <summary>
    ''' Sends the comma-separated module list with the credentials and machine details to
    ''' AccountValidateAll. The reply holds one section per module, wrapped in tags named after it.
    ''' For each name, the cached file is loaded first to capture its SettingsDate, the section is
    ''' applied through readMainRecord, and the result is saved back under that name.
    ''' </summary>
    Private Function AccountValidate4AllLicenses(ByVal UserIDorEmail As String, _
                                                 ByVal PasswordToValidate As String) As Boolean

        Dim retV As Boolean = False
        handlePasswordAsInvalid = False
        LastErrorPosition = "zRegistrationV2:AccountValidate step 1"
        ' Just uses a filler so it gets ignored.
        Dim Zone As TimeZone = Nothing
        Zone = TimeZone.CurrentTimeZone
        Dim ts As TimeSpan = Zone.GetUtcOffset(Date.Now)
        Dim RegVersionNo As String = getVersionNumber()
        '
        Dim data As String = settings.settingsRegNameAll _
            & "|" & UserIDorEmail _
            & "|" & PasswordToValidate _
            & "|" & getComputername() _
            & "|" & getMacAddress() _
            & "|" & ts.Hours _
            & "|" & RegVersionNo _
            & "|"
        '
        Dim response As String = callFunction("AccountValidateAll", data, 1)
        LastErrorPosition = "zRegistrationV2:AccountValidate step 2"
        Dim errCode As String = Tools.Tags.HTMLGetSection("<errorcode>", response, "</errorcode>", "", 0)
        If errCode = "0" Then
            '
            ' Read all the different modules and tags.
            '
            Dim DoneModules As Object = settings.settingsRegNameAll & ","
            Dim Mod2 As String
            Dim Mod1a As String
            Dim Mod3 As String = ""
            Dim LoadedSettingsDate As Date

            Mod2 = Tools.Text.ExtractCode(DoneModules, True, ",")
            Mod1a = Mod2
            '
            While Not Len(Mod2) < 4
                ' Loading first fills Password, LicenseUntil, COMPID and RcNoUpgrades, which
                ' readMainRecord does not set, so they survive into the saved file.
                If LoadFromFile(Mod2) Then
                    LoadedSettingsDate = SettingsDate
                End If
                ' Mod3 is this module's own section of the combined reply, which readMainRecord
                ' applies as if it were a single-licence reply.
                Mod3 = Tools.Tags.HTMLGetSection("<" & Mod2 & ">", response, "</" & Mod2 & ">", "", 0)
                readMainRecord(Mod3)
                If Not LoadedSettingsDate = SettingsDate Then
                    settingsHaveChanged = True
                End If
                LastErrorPosition = "zRegistrationV2:AccountValidate4AllLicenses step 5"
                Call SaveToFile(Mod2)

                Mod2 = Tools.Text.ExtractCode(DoneModules, True, ",")
            End While

            retV = True
        Else
            Dim msg As String = ""
            If InStr(response, "<errortxt>") = 0 Then
                msg = "Invalid response from server, bad internet connection?"
            Else
                msg = Tools.Tags.HTMLGetSection("<errortxt>", response, "</errortxt>", "", 0)
            End If

            ' The exact service text is matched. Any other wording is shown as a general error and
            ' leaves handlePasswordAsInvalid False.
            If msg = "Password has changed or is wrong" Then
                handlePasswordAsInvalid = True
                MsgBox("The License Registration password for " & productName & " has changed." & vbCrLf & vbCrLf & _
                       "You will be prompted for this License Registration password (Your online account with Gardetia Account Ltd) next.", MsgBoxStyle.Critical, ApplicationName)
            Else
                MsgBox("Error:AccountValidate4AllLicenses: " & msg, MsgBoxStyle.Critical, ApplicationName)
            End If
        End If
        LastErrorPosition = "zRegistrationV2:AccountValidate4AllLicenses step 50"
        Return retV
    End Function
    ''' <summary>
    ''' Checks one licence's credentials with the service. On errorcode 0 the reply is applied
    ''' through readMainRecord and its showtxt is returned in txt. On failure txt carries the error
    ''' text, or the fixed Invalid response from server string that IsRegistered tests for.
    ''' </summary>
    Private Function AccountValidate(ByVal UserIDorEmail As String, _
                                             ByVal Password As String, _
                                             ByRef txt As String, _
                                             ByVal overideProductCode As String) As Boolean
        Dim retV As Boolean = False
        LastErrorPosition = "zRegistrationV2:AccountValidate step 1"
        ' Just uses a filler so it gets ignored.
        Dim Zone As TimeZone = Nothing
        Zone = TimeZone.CurrentTimeZone
        Dim ts As TimeSpan = Zone.GetUtcOffset(Date.Now)
        '
        Dim RegVersionNo As String = getVersionNumber()
        If overideProductCode = "" Then overideProductCode = ProductCode
        ' The Password parameter hides the field of the same name, so the value sent is the
        ' caller's and the field is left for the caller to set.
        Dim data As String = overideProductCode _
            & "|" & UserIDorEmail _
            & "|" & Password _
            & "|" & getComputername() _
            & "|" & getMacAddress() _
            & "|" & ts.Hours _
            & "|" & RegVersionNo _
            & "|"
        '
        Dim response As String = callFunction("AccountValidate", data, 1)
        LastErrorPosition = "zRegistrationV2:AccountValidate step 2"
        Dim errCode As String = Tools.Tags.HTMLGetSection("<errorcode>", response, "</errorcode>", "", 0)
        Dim beforeDate As Date
        ' Before the reply is applied, the base ProductCode file is loaded to get the comparison
        ' date, which also replaces the current fields with the cached ones. If that file cannot
        ' be read, beforeDate keeps Date's default and any SettingsDate counts as a change.
        If errCode = "0" Then
            '
            If LoadFromFile(ProductCode) Then
                beforeDate = SettingsDate
            End If

            '
            txt = readMainRecord(response)
            If Not beforeDate = SettingsDate Then
                settingsHaveChanged = True
            End If
            retV = True
        Else
            If InStr(response, "<errortxt>") = 0 Then
                txt = "Invalid response from server"
            Else
                txt = Tools.Tags.HTMLGetSection("<errortxt>", response, "</errortxt>", "", 0)
            End If
        End If
        txt = addCrLf(txt)
        Return retV
    End Function


    ''' <summary>
    ''' Copies one reply, or one module section of a reply, into the public fields and returns its
    ''' showtxt. It does not set Password, LicenseUntil, COMPID or RcNoUpgrades, which keep their
    ''' loaded values. SettingsDate changes only when its tag is non-empty, while nextAskServerDate
    ''' is assigned from its tag text every time.
    ''' </summary>
    Private Function readMainRecord(ByVal response As String) As String
        showtxt = Tools.Tags.HTMLGetSection("<showtxt>", response, "</showtxt>", "", 0)
        Dim txt As String = showtxt
        email = Tools.Tags.HTMLGetSection("<email>", response, "</email>", "", 0)
        custID = Val(Tools.Tags.HTMLGetSection("<custID>", response, "</custID>", "", 0))
        ResellerID = Val(Tools.Tags.HTMLGetSection("<ResellerID>", response, "</ResellerID>", "", 0))
        LicenseID = Val(Tools.Tags.HTMLGetSection("<LicenseID>", response, "</LicenseID>", "", 0))
        resellerName = Tools.Tags.HTMLGetSection("<resellerName>", response, "</resellerName>", "", 0)
        productName = Tools.Tags.HTMLGetSection("<productName>", response, "</productName>", "", 0)
        licenseDesc = Tools.Tags.HTMLGetSection("<licenseDesc>", response, "</licenseDesc>", "", 0)
        ' The stop message has its <br> markers turned into line breaks before IsRegistered or
        ' isComputerAllowedToUse shows it.
        onStopMessage = addCrLf(Tools.Tags.HTMLGetSection("<onStopMessage>", response, "</onStopMessage>", "", 0))
        subscription = Tools.Tags.HTMLGetSection("<subscription>", response, "</subscription>", "", 0)
        userCountInUse = Tools.Tags.HTMLGetSection("<userCountInUse>", response, "</userCountInUse>", "", 0)
        licenseNoUsers = Tools.Tags.HTMLGetSection("<licenseNoUsers>", response, "</licenseNoUsers>", "", 0)
        forgotPasswordURL = Tools.Tags.HTMLGetSection("<forgotPasswordURL>", response, "</forgotPasswordURL>", "", 0)
        accountURl = Tools.Tags.HTMLGetSection("<accountURl>", response, "</accountURl>", "", 0)
        userList = Tools.Tags.HTMLGetSection("<userList>", response, "</userList>", "", 0)
        invoiceOutstanding = Val(Tools.Tags.HTMLGetSection("<invoiceOutstanding>", response, "</invoiceOutstanding>", "", 0))
        '
        licenseLevel = Tools.Tags.HTMLGetSection("<licenseLevel>", response, "</licenseLevel>", "", 0)
        licenseLevelNo = Tools.Tags.HTMLGetSection("<licenseLevelNo>", response, "</licenseLevelNo>", "", 0)
        '
        CompanyName = Tools.Tags.HTMLGetSection("<CompanyName>", response, "</CompanyName>", "", 0)

        Restrictions = Tools.Tags.HTMLGetSection("<Restrictions>", response, "</Restrictions>", "", 0)
        RestrictionsDesc = Tools.Tags.HTMLGetSection("<RestrictionsDesc>", response, "</RestrictionsDesc>", "", 0)
        '
        UpgradeVersionDesc = Tools.Tags.HTMLGetSection("<UpgradeVersionDesc>", response, "</UpgradeVersionDesc>", "", 0)
        nextAskServerDate = Tools.Tags.HTMLGetSection("<nextAskServerDate>", " " & response & " ", "</nextAskServerDate>", "", 0)
        Dim s As String = Tools.Tags.HTMLGetSection("<SettingsDate>", " " & response & " ", "</SettingsDate>", "", 0)
        If Not s = "" Then
            SettingsDate = s
        End If
        onTrial = False
        If Not Val(Tools.Tags.HTMLGetSection("<onTrial>", response, "</onTrial>", "", 0)) = 0 Then onTrial = True
        onTrueOnTrial = False
        If Not Val(Tools.Tags.HTMLGetSection("<onTrueOnTrial>", response, "</onTrueOnTrial>", "", 0)) = 0 Then onTrueOnTrial = True


        Return txt
    End Function

    Private Function getComputername() As String
        Return My.Computer.Name
    End Function
    ''' <summary>
    ''' Builds the hardware string from the first listed adapter's physical address, an underscore
    ''' and the tail of the computer name, capped at 40 characters. With a 12-character address,
    ''' padding is 13, so at most the last 27 characters of the name are kept: 12 + 1 + 27 = 40.
    ''' </summary>
    Private Function getMacAddress()

        Dim NICs As System.Net.NetworkInformation.NetworkInterface() = _
                System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

        Dim macAddress As String = NICs(0).GetPhysicalAddress.ToString
        Dim padding As Integer = Len(macAddress) + 1
        macAddress = macAddress & "_" & Right(My.Computer.Name, 40 - padding)
        Return Left(macAddress, 40)
    End Function
    ''' <summary>
    ''' Asks the service to send a password reminder for an ID or e-mail, naming the product by
    ''' ProductDesc. On errorcode 0, txt gets the confirmation text and resellerName is refreshed;
    ''' otherwise txt gets the errortxt section.
    ''' </summary>
    Private Function DoForgotPassword(ByVal UserIDorEmail As String, _
                                             ByRef txt As String) As Boolean
        ' Just uses a filler so it gets ignored.
        LastErrorPosition = "zRegistrationV2:DoForgotPassword step 1"
        Dim retV As Boolean = False
        '
        Dim Datatxt As String = ""
        Dim data As String = UserIDorEmail _
            & "|" & ProductDesc _
            & "|" & Datatxt
        Dim response As String = callFunction("DoForgotPassword", data, 1)
        Dim errCode As String = Tools.Tags.HTMLGetSection("<errorcode>", " " & response & " ", "</errorcode>", "", 0)
        If errCode = "0" Then
            txt = Tools.Tags.HTMLGetSection("<showtxt>", response, "</showtxt>", "", 0)
            resellerName = Tools.Tags.HTMLGetSection("<resellerName>", response, "</resellerName>", "", 0)
            retV = True
        Else
            txt = Tools.Tags.HTMLGetSection("<errortxt>", " " & response & " ", "</errortxt>", "", 0)
        End If
        txt = addCrLf(txt)
        Return retV
    End Function
    ''' <summary> data changes per software + updating version. </summary>
    Function CheckResellerCode(ByVal PromoCode As String, _
                ByRef txt As String) As Boolean
        ' Validates a promo code within ProductGroup. On success ResellerID and resellerName are
        ' set, ready to be sent by AccountCreate, and txt returns the reseller name for display.
        LastErrorPosition = "zRegistrationV2:CheckResellerCode step 1"
        ' Just uses a filler so it gets ignored.
        '
        Dim retV As Boolean = False
        '
        Dim Datatxt As String = ""
        Dim data As String = ProductGroup _
            & "|" & PromoCode _
            & "|" & Datatxt
        Dim response As String = callFunction("ResellerPromoCodeValidate", data, 1)
        Dim errCode As String = Tools.Tags.HTMLGetSection("<errorcode>", response, "</errorcode>", "", 0)
        If errCode = "0" Then
            ResellerID = Val(Tools.Tags.HTMLGetSection("<ResellerID>", response, "</ResellerID>", "", 0))
            resellerName = Tools.Tags.HTMLGetSection("<resellerName>", response, "</resellerName>", "", 0)
            txt = resellerName
            retV = True
        Else
            If InStr(response, "<errortxt>") = 0 Then
                txt = "Invalid response from server"
            Else
                txt = Tools.Tags.HTMLGetSection("<errortxt>", response, "</errortxt>", "", 0)
            End If
        End If
        txt = addCrLf(txt)
        Return retV
    End Function

    ''' <summary>
    ''' Requests take the form serverURL?func=name&amp;data=value. The value is the version number
    ''' and a pipe in front of the pipe-joined fields, passed through EncryptSHA384 and URL-encoded
    ''' with a very large limit. The finished URL is cut to 2048 characters before the download, so
    ''' anything past that point is dropped.
    ''' </summary>
    Private Function callFunction(ByVal func As String, ByVal data As String, Optional ByVal VersionNo As Long = 1) As String
        Dim url As String = serverURL & "?func=" & func _
        & "&data=" & Tools.Internet.URLEncode(Tools.Encrypt2.EncryptSHA384(VersionNo & "|" & data, "ENCRYPTION_KEY_PLACEHOLDER"), 999999999999)
        Return Tools.Internet.GetURL(Left(url, 2048))
    End Function
    ''' <summary>
    ''' Reads the licence file for the given code, passes it through DecryptSHA384 and copies each
    ''' tag into its field. It then separately reads the password file, whose Password replaces the
    ''' licence file's. It returns True only when the licence file was read. On Error Resume Next
    ''' lets a field that fails to convert keep its old value while the rest still load.
    ''' </summary>
    Function LoadFromFile(ByVal overideProductCode As String) As Boolean
        On Error Resume Next
        '
        LastErrorPosition = "zRegistrationV2:LoadFromFile step 1"
        Dim txt As String = ""
        Dim Filename As String = getLicenseFileName(overideProductCode)

        Dim r As Boolean
        If Tools.file.ReadFileToText(Filename, txt) Then
            Dim data As String
            Dim tFirst As Boolean = True
            Dim retV As Boolean = True
            '
            txt = Tools.Encrypt2.DecryptSHA384(txt, "")
            '
            email = Tools.Tags.HTMLGetSection("<email>", " " & txt & " ", "</email>", "", 0)
            showtxt = Tools.Tags.HTMLGetSection("<showtxt>", " " & txt & " ", "</showtxt>", "", 0)
            Password = Tools.Tags.HTMLGetSection("<Password>", " " & txt & " ", "</Password>", "", 0)
            custID = Tools.Tags.HTMLGetSection("<custID>", " " & txt & " ", "</custID>", "", 0)
            ResellerID = Tools.Tags.HTMLGetSection("<ResellerID>", " " & txt & " ", "</ResellerID>", "", 0)
            LicenseID = Tools.Tags.HTMLGetSection("<LicenseID>", " " & txt & " ", "</LicenseID>", "", 0)
            resellerName = Tools.Tags.HTMLGetSection("<resellerName>", " " & txt & " ", "</resellerName>", "", 0)
            productName = Tools.Tags.HTMLGetSection("<productName>", " " & txt & " ", "</productName>", "", 0)
            licenseDesc = Tools.Tags.HTMLGetSection("<licenseDesc>", " " & txt & " ", "</licenseDesc>", "", 0)
            onStopMessage = Tools.Tags.HTMLGetSection("<onStopMessage>", " " & txt & " ", "</onStopMessage>", "", 0)
            subscription = Tools.Tags.HTMLGetSection("<subscription>", " " & txt & " ", "</subscription>", "", 0)
            userCountInUse = Tools.Tags.HTMLGetSection("<userCountInUse>", " " & txt & " ", "</userCountInUse>", "", 0)
            licenseNoUsers = Tools.Tags.HTMLGetSection("<licenseNoUsers>", " " & txt & " ", "</licenseNoUsers>", "", 0)
            forgotPasswordURL = Tools.Tags.HTMLGetSection("<forgotPasswordURL>", " " & txt & " ", "</forgotPasswordURL>", "", 0)
            accountURl = Tools.Tags.HTMLGetSection("<accountURl>", " " & txt & " ", "</accountURl>", "", 0)
            userList = Tools.Tags.HTMLGetSection("<userList>", " " & txt & " ", "</userList>", "", 0)
            invoiceOutstanding = Tools.Tags.HTMLGetSection("<invoiceOutstanding>", " " & txt & " ", "</invoiceOutstanding>", "", 0)
            licenseLevel = Tools.Tags.HTMLGetSection("<licenseLevel>", " " & txt & " ", "</licenseLevel>", "", 0)
            licenseLevelNo = Tools.Tags.HTMLGetSection("<licenseLevelNo>", " " & txt & " ", "</licenseLevelNo>", "", 0)
            LicenseUntil = Tools.Tags.HTMLGetSection("<LicenseUntil>", " " & txt & " ", "</LicenseUntil>", "", 0)
            Restrictions = Tools.Tags.HTMLGetSection("<Restrictions>", " " & txt & " ", "</Restrictions>", "", 0)
            RestrictionsDesc = Tools.Tags.HTMLGetSection("<RestrictionsDesc>", " " & txt & " ", "</RestrictionsDesc>", "", 0)
            '
            Dim datetxt As String = Tools.Tags.HTMLGetSection("<SettingsDate>", " " & txt & " ", "</SettingsDate>", "", 0)
            ' An empty SettingsDate tag keeps the date already in memory instead of attempting a
            ' conversion.
            If Not datetxt = "" Then
                SettingsDate = datetxt
            End If
            nextAskServerDate = Tools.Tags.HTMLGetSection("<nextAskServerDate>", " " & txt & " ", "</nextAskServerDate>", "", 0)
            onTrial = False

            If Not Val(Tools.Tags.HTMLGetSection("<onTrial>", txt, "</onTrial>", "", 0)) = 0 Then onTrial = True
            onTrueOnTrial = False

            If Not Val(Tools.Tags.HTMLGetSection("<onTrueOnTrial>", txt, "</onTrueOnTrial>", "", 0)) = 0 Then onTrueOnTrial = True


            RcNoUpgrades = False
            If Not Val(Tools.Tags.HTMLGetSection("<RcNoUpgrades>", txt, "</RcNoUpgrades>", "", 0)) = 0 Then RcNoUpgrades = True
            ' COMPID is the hardware string that isComputerAllowedToUse compares for its offline
            ' pass.
            COMPID = Tools.Tags.HTMLGetSection("<COMPID>", " " & txt & " ", "</COMPID>", "", 0)
            r = True
        End If

        ' The password file is read whether or not the licence file was found.
        If Tools.file.ReadFileToText(getPasswordFileName(), txt) Then
            Dim data As String
            Dim tFirst As Boolean = True
            Dim retV As Boolean = True
            '
            txt = Tools.Encrypt2.DecryptSHA384(txt, "")
            Password = Tools.Tags.HTMLGetSection("<Password>", " " & txt & " ", "</Password>", "", 0)

        Else
            ' With no password file yet, one is created from the Password now in memory, so later
            ' loads read it from there.
            savePassword()
        End If

        Return r
    End Function
    ''' <summary>
    ''' Changes the password only after the licence file loads, and writes just the password file.
    ''' Because LoadFromFile lets that file override the licence file, the new password wins on the
    ''' next load even though the licence file still holds the old one.
    ''' </summary>
    Function baseChangePassword(ByVal newPassword As String, ByVal overideProductCode As String)
        ' Used on loading in program. This encrypts the data and stors the password in a bit of file that only
        ' stores password.
        ' THen before any calls to write to server, the password can be encrpted from this string and consistently used.
        If LoadFromFile(overideProductCode) Then
            Password = newPassword
            savePassword()
        End If
    End Function
    ''' <summary>
    ''' Writes a single Password tag, passed through EncryptSHA384, to the ProductCode password file
    ''' and returns the write result.
    ''' </summary>
    Private Function savePassword() As Boolean
        Dim txt As String = ""
        LastErrorPosition = "zRegistrationV2:savePassword step 1"
        '
        txt = txt & "<Password>" & Password & "</Password>" & vbCrLf
        Dim retV As Boolean = True
        txt = Tools.Encrypt2.EncryptSHA384(txt, "ENCRYPTION_KEY_PLACEHOLDER")
        Return Tools.file.WriteTextToFile(getPasswordFileName, txt, -1, -1)
    End Function

    ''' <summary>
    ''' Writes the cached fields one tag per line, passes the text through EncryptSHA384, writes it
    ''' to the licence file for the given code and returns the write result. The tag names must
    ''' match the ones LoadFromFile looks for, or a saved value will not come back on the next load.
    ''' </summary>
    Private Function SaveToFile(ByVal overideProductCode As String) As Boolean
        Dim txt As String = ""
        LastErrorPosition = "zRegistrationV2:SaveToFile step 1"
        txt = txt & "<showtxt>" & showtxt & "</showtxt>" & vbCrLf
        txt = txt & "<email>" & email & "</email>" & vbCrLf
        txt = txt & "<Password>" & Password & "</Password>" & vbCrLf
        txt = txt & "<custID>" & custID & "</custID>" & vbCrLf
        txt = txt & "<ResellerID>" & ResellerID & "</ResellerID>" & vbCrLf
        txt = txt & "<LicenseID>" & LicenseID & "</LicenseID>" & vbCrLf
        '
        txt = txt & "<resellerName>" & resellerName & "</resellerName>" & vbCrLf
        txt = txt & "<productName>" & productName & "</productName>" & vbCrLf
        txt = txt & "<licenseDesc>" & licenseDesc & "</licenseDesc>" & vbCrLf
        txt = txt & "<onStopMessage>" & onStopMessage & "</onStopMessage>" & vbCrLf
        txt = txt & "<subscription>" & subscription & "</subscription>" & vbCrLf
        '
        txt = txt & "<userCountInUse>" & userCountInUse & "</userCountInUse>" & vbCrLf
        txt = txt & "<licenseNoUsers>" & licenseNoUsers & "</licenseNoUsers>" & vbCrLf
        txt = txt & "<forgotPasswordURL>" & forgotPasswordURL & "</forgotPasswordURL>" & vbCrLf
        txt = txt & "<accountURl>" & accountURl & "</accountURl>" & vbCrLf
        txt = txt & "<userList>" & userList & "</userList>" & vbCrLf
        txt = txt & "<invoiceOutstanding>" & invoiceOutstanding & "</invoiceOutstanding>" & vbCrLf
        '
        txt = txt & "<licenseLevel>" & licenseLevel & "</licenseLevel>" & vbCrLf
        txt = txt & "<licenseLevelNo>" & licenseLevelNo & "</licenseLevelNo>" & vbCrLf
        '
        txt = txt & "<CompanyName>" & CompanyName & "</CompanyName>" & vbCrLf
        txt = txt & "<LicenseUntil>" & LicenseUntil & "</LicenseUntil>" & vbCrLf
        txt = txt & "<SettingsDate>" & SettingsDate & "</SettingsDate>" & vbCrLf
        txt = txt & "<RestrictionsDesc>" & RestrictionsDesc & "</RestrictionsDesc>" & vbCrLf
        txt = txt & "<Restrictions>" & Restrictions & "</Restrictions>" & vbCrLf
        txt = txt & "<COMPID>" & COMPID & "</COMPID>" & vbCrLf
        '
        txt = txt & "<onTrial>" & Val(onTrial) & "</onTrial>" & vbCrLf
        txt = txt & "<onTrueOnTrial>" & Val(onTrueOnTrial) & "</onTrueOnTrial>" & vbCrLf
        txt = txt & "<RcNoUpgrades>" & RcNoUpgrades & "</RcNoUpgrades>" & vbCrLf
        txt = txt & "<nextAskServerDate>" & nextAskServerDate & "</nextAskServerDate>" & vbCrLf
        Dim retV As Boolean = True
        txt = Tools.Encrypt2.EncryptSHA384(txt, "ENCRYPTION_KEY_PLACEHOLDER")
        Dim Filename As String = getLicenseFileName(overideProductCode)
        LastErrorPosition = "zRegistrationV2:SaveToFile step 10 " & Filename
        Return Tools.file.WriteTextToFile(Filename, txt, -1, -1)
    End Function
    ''' <summary>
    ''' Prefers the readable RestrictionsDesc and falls back to the raw Restrictions value. With
    ''' Restrictions UK and no description the result is Restricted to:UK; with neither it is empty.
    ''' </summary>
    Function getRetrictionsDesc() As String
        Dim t As String = RestrictionsDesc
        If t = "" Then t = Restrictions
        If Not t = "" Then t = "Restricted to:" & t
        Return t
    End Function
    ''' <summary>
    ''' Sent as its number in the mail request built by SendMail.
    ''' </summary>
    Enum MailTypes
        ErrorMail = 0
        WarningMail = 1
        GardetiaMail = 2
        SimpleSend = 3
    End Enum
    ''' <summary>
    ''' Sends a mail through a separate mail service by placing the pipe-joined fields straight into
    ''' the query string without URL encoding. It returns True only when the reply's Confirm tag
    ''' reads Yes. A TimeOut reply or a runtime error, caught by On Error GoTo ReturnF, returns
    ''' False.
    ''' </summary>
    Function SendMail(ByVal MailType As MailTypes, _
                      ByVal ToAddr As String, _
                      ByVal Subject As String, _
                      ByVal Body As String, _
                      Optional ByVal SecretEmailFlg As Integer = 0, _
                      Optional ByVal OnlySendIfConnected As Integer = 0) As Boolean


        On Error GoTo ReturnF

        SendMail = False

        Dim value As String
        Dim st As String

        ' Because the body is not encoded, line breaks, ampersands and question marks are replaced
        ' so they cannot split the query string; line breaks become the _NL marker.
        Body = Replace(Body, vbCrLf, "_NL")
        Body = Replace(Body, "&", " and ")
        Body = Replace(Body, "?", " ")

        Dim URL As String = "http://www.mail-server.example/ZServerSendMail.aspx"
        URL = URL & "?parm=" & Left(CompanyName, 50) _
        & "|" & custID _
        & "|" & settings.AccountsAppID _
        & "|" & MailType _
        & "|" & ToAddr _
        & "|" & ProductCode _
        & "|" & Subject _
        & "|" & My.Computer.Name _
        & "|" & Body

        ' The whole request, body included, goes to the debug log.
        Tools.logs.debugPrintLine("SendMail", "strUrl=" & URL, "", "", "", "", "", "", "", "", "", 1024000)
        value = Tools.Internet.GetURL(Left(URL, 2048))

        If value = "TimeOut" Then
            Exit Function
        End If


        st = Tools.Tags.HTMLGetSection("<Confirm>", " " & value & " ", "</Confirm>", "", 0)
        If st = "Yes" Then
            SendMail = True
        Else
            ' The Integer flag is compared with True, which converts to -1, so a failure is logged
            ' unless SecretEmailFlg is -1.
            If Not SecretEmailFlg = True Then
                Tools.logs.LogErrorMessage("Could not e-mail ", Subject & " " & Body)
            End If
        End If
        Return SendMail

ReturnF:
        Return SendMail
    End Function

    ''' <summary>
    ''' Fetches a named setting from the service using the cached LicenseID, custID and Password,
    ''' and returns the _data_ section on success. On failure the same string carries the error text
    ''' instead.
    ''' </summary>
    Function serverSettingsGet(Optional ByVal settingName As String = "") As String
        '
        ' returns nothing if nothing with that settings name, else returns what is in settings file
        '
        Dim Datatxt As String = ""
        Dim txt As String = ""
        LastErrorPosition = "zRegistrationV2:SettingsGet step 1"
        Dim data As String = LicenseID _
            & "|" & custID _
            & "|" & Password _
            & "|" & settingName _
            & "|" & Datatxt
        Dim response As String = callFunction("SettingsGet", data, 1)
        Dim errCode As String = Tools.Tags.HTMLGetSection("<errorcode>", " " & response & " ", "</errorcode>", "", 0)
        Dim userAlreadyInListLong As Long = 0
        LastErrorPosition = "zRegistrationV2:SettingsGet step2"
        If errCode = "0" Then
            ' Proper response from server
            ' cut up the incoming string. Functions above pass just what is between <> </>
            txt = Tools.Tags.HTMLGetSection("<_data_>", " " & response & " ", "</_data_>", "", 0)
        Else
            If InStr(response, "<errortxt>") = 0 Then
                txt = "Invalid response from server"
            Else
                txt = Tools.Tags.HTMLGetSection("<errortxt>", " " & response & " ", "</errortxt>", "", 0)
            End If
        End If
        Return txt
    End Function
    Function serverSettingsSyncLog(ByVal settingName As String, _
                                   ByVal LogFileFullName As String, _
                                   Optional ByVal Length As Long = 10240) As Boolean
        Return True
    End Function

    Function serverSettingsSyncSettings(ByVal settingName As String, _
                                        ByVal syncFileFullName As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Builds the same request shape as callFunction, but sends the data in a data2 parameter that
    ''' is only URL-encoded, with MaxURLEncode as the encoding limit. The URL is still cut to 2048
    ''' characters.
    ''' </summary>
    Private Function callFunctionNoEncryption(ByVal func As String, ByVal data As String, _
                        Optional ByVal VersionNo As Long = 1, _
                        Optional ByVal MaxURLEncode As Long = 1800) As String
        Dim url As String = serverURL & "?func=" & func _
        & "&data2=" & Tools.Internet.URLEncode(VersionNo & "|" & data, MaxURLEncode)
        Return Tools.Internet.GetURL(Left(url, 2048))
    End Function
    ''' <summary>
    ''' Reports an error to the service's LogError function through the unencrypted call. Nothing is
    ''' sent while custID is 0, and the reply is not examined.
    ''' </summary>
    Sub sendError(ByVal ReAreaTxt As String, _
                        ByVal ErrorID As String, _
                        ByVal MessageType As String, _
                        ByVal A1Tag As String, _
                        ByVal ErrorNo As Long, _
                        ByVal Message As String, _
                        Optional ByVal IsLastInSeries As Boolean = False)

        If custID = 0 Then Exit Sub
        '
        Dim MacAddress As Object = getMacAddress()
        Dim RegVersionNo As String = getVersionNumber()
        Dim lastinseries As String = ""
        ' The first field is Y for the last message of a series and empty otherwise.
        If IsLastInSeries Then lastinseries = "Y"
        '
        Dim data As String = lastinseries _
        & "|" & ReAreaTxt _
        & "|" & ErrorID _
        & "|" & MessageType _
        & "|" & MacAddress _
        & "|" & RegVersionNo _
        & "|" & settings.settingsInRegistery _
        & "|" & custID _
        & "|" & LicenseID _
        & "|" & A1Tag _
        & "|" & ErrorNo _
        & "|" & Message
        '
        ' Call server
        '
        LastErrorPosition = "sendError:AccountCreate step 1"

        Dim response As String = callFunctionNoEncryption("LogError", data, 1, 1800)

    End Sub
    ''' <summary>
    ''' Appends OUTSTANDING to the licence description when a stop message is present or the
    ''' subscription text contains OVERDUE in any letter case. For example, PREMIUM with
    ''' subscription overdue gives PREMIUM OUTSTANDING.
    ''' </summary>
    Function getLicenseSummary() As String
        Dim r As String = licenseDesc
        If Not onStopMessage = "" Then
            r = r & " OUTSTANDING"
        Else
            If InStr(subscription, "OVERDUE", CompareMethod.Text) > 0 Then r = r & " OUTSTANDING"
        End If
        Return r
    End Function
End Class
