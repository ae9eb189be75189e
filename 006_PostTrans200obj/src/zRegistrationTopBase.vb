''' <summary>
''' Holds the registration state shared by the licensing checks and nests the classes that do the
''' work: a tracker of pro features used, basicModule with the core license check, a reader and
''' writer for the older unlock-file registration, and one small subclass per product code. Each
''' subclass's IsRegistered fixes its product code and calls basicModule.baseIsRegistered, which
''' loads the stored registration through registrationV2 and then takes a demo, stop-message,
''' seat-allocation or no-license path. The demo shortcut in baseIsRegistered reads
''' IsUseingDemoCompany from the global registration instance, so areWeUsingDemoCompany must run
''' before it for the shortcut to apply. Most subclasses also refresh server settings afterwards
''' when registrationV2 reports they have changed.
''' </summary>
Public Class zRegistrationTopBase
    Public profeaturesList As New zProfeaturesList
    ''' <summary>
    ''' Caches a successful module read so readAllModulesIfNeedBe does not repeat the read. It stays
    ''' False after a failure, so the next call tries again.
    ''' </summary>
    Private haveReadAllModuleFiles As Boolean = False
    ''' <summary>
    ''' Set only by areWeUsingDemoCompany. baseIsRegistered reads it to skip all license checks on a
    ''' demo company.
    ''' </summary>
    Public IsUseingDemoCompany As Boolean = False

    ''' <summary>
    ''' Stays "N/A" until areWeUsingDemoCompany handles a known accounts app ID. It is then sent to
    ''' the server when a seat is requested.
    ''' </summary>
    Public ToolkitVersion As String = "N/A"
    Public setupWindowTxt As String = ""

    'populated in zget
    Public oldReg As New oldRegistration

    Public Sub DisplayStoppedDueToEvaluationMode()
        MsgBox("Import has stopped due to PostTrans being on evaluation.   PostTrans will work fully with " + settings.AccountsAppNameShort + " Demonstration data.", MsgBoxStyle.Critical, ApplicationName)
    End Sub
    ''' <summary>
    ''' Returns True without reading anything when regByPass is set. Otherwise it reads the module
    ''' files once, or again whenever andReRead is True.
    ''' </summary>
    Public Function readAllModulesIfNeedBe(Optional andReRead As Boolean = False) As Boolean

        If regByPass Then Return True

        ' Or does not short-circuit, but both sides are plain Booleans, so nothing is lost by
        ' evaluating both.
        If haveReadAllModuleFiles = False Or andReRead = True Then
            ' The cache flag is only set after a successful read, so a failed read is retried on
            ' the next call.
            If registrationV2.readAllModulesIfNeedBe() Then
                haveReadAllModuleFiles = True
                Return True
            Else
                Return False
            End If
        Else
            Return True 'loaded all ready

        End If

    End Function
    ''' <summary>
    ''' Always returns True. The real results are the IsUseingDemoCompany flag and ToolkitVersion.
    ''' Any app ID other than "50" or "200" leaves the flag False and ToolkitVersion unchanged.
    ''' </summary>
    Public Function areWeUsingDemoCompany() As Boolean
        ' Cleared first so a flag left from an earlier company cannot carry over.
        IsUseingDemoCompany = False

        Select Case globals.settings.overideAccountsAppID
            Case Is = "50"
                ' When noDemoFlag is set, Exit Select also skips the ToolkitVersion assignment
                ' below, so ToolkitVersion keeps its previous value.
                If globals.noDemoFlag Then
                    'we are running the demo - always allow the import
                    Exit Select
                Else
                    ' Only a demo company sets the flag. This is what lets baseIsRegistered return
                    ' True for Import and Lookup calls without any license.
                    If globals.acc.isDemoCompany Then
                        'we are running the demo - always allow the import
                        IsUseingDemoCompany = True
                        Tools.logs.debugPrintLine("IsRegistered", "IsUseingDemoCompany=" + IsUseingDemoCompany.ToString, "", "", "", "", "", "", "", "", "", 1024000)
                    Else
                        IsUseingDemoCompany = False
                    End If
                End If
                ' Builds a "V" prefix, the toolkit version from acc, and a fixed numeric suffix.
                ' The "200" branch below builds it the same way.
                ToolkitVersion = "V" + globals.acc.ToolkitVersion + " " + CStr(2020)

            Case Is = "200"

                If globals.noDemoFlag Then
                    'we are running the demo - always allow the import
                    Exit Select
                Else
                    If globals.acc.isDemoCompany Then
                        'we are running the demo - always allow the import
                        IsUseingDemoCompany = True
                        Tools.logs.debugPrintLine("IsRegistered", "IsUseingDemoCompany=" + IsUseingDemoCompany.ToString, "", "", "", "", "", "", "", "", "", 1024000)
                    Else
                        IsUseingDemoCompany = False
                    End If
                End If
                ToolkitVersion = "V" + globals.acc.ToolkitVersion + " " + CStr(2020)
        End Select

        Return True

    End Function

    ''' <summary>
    ''' Collects the distinct names of pro features used in this session, for display as plain text
    ''' or as HTML.
    ''' </summary>
    Public Class zProfeaturesList
        ''' <summary>
        ''' Insertion-ordered list of feature names. Duplicates are kept out by LogAsBeingUsed.
        ''' </summary>
        Private ProVersioFetaures As New ArrayList

        ''' <summary>
        ''' The duplicate check reads the list through the global registration instance, while the
        ''' add writes to this instance's list.
        ''' </summary>
        Public Sub LogAsBeingUsed(ByVal ProvsersionFeature As String)
            If Not registration.profeaturesList.ProVersioFetaures.Contains(ProvsersionFeature) Then
                ProVersioFetaures.Add(ProvsersionFeature)
            End If
        End Sub

        ''' <summary>
        ''' Each feature gets a leading space and a trailing CRLF. For example, features A and B
        ''' give " A" CRLF " B" CRLF. An empty list returns "".
        ''' </summary>
        Public Function proversionGetFeaturesUsed() As String
            Dim feature As String = ""
            Dim res As String = ""
            For Each feature In ProVersioFetaures
                res = res + " " + feature + vbCrLf
            Next
            Return res
        End Function

        Public Sub proVersionReset()
            ProVersioFetaures.Clear()
        End Sub

        ''' <summary>
        ''' Returns "" when no features are logged, so callers can test for an empty result before
        ''' showing a block.
        ''' </summary>
        Public Function GetBottomRegText() As String
            Dim feature As String = ""
            Dim res As String = ""
            For Each feature In ProVersioFetaures
                res = res + " &nbsp;&nbsp;&nbsp;&nbsp;  " + feature + "<br>"
            Next
            ' res is only non-empty when at least one feature was logged.
            If res <> "" Then
                ' App ID "200" gets a heading that also mentions modules. Every other ID,
                ' including an unset one, gets the features-only heading.
                Select Case settings.overideAccountsAppID
                    Case Is = "200"
                        Return "<b><strong>PRO Features or Modules</strong> used since started:</b><br>" + res
                    Case Else
                        Return "<b><strong>PRO Features</strong> used since started:</b><br>" + res
                End Select
            Else
                Return ""
            End If
        End Function
    End Class

    ''' <summary>
    ''' Shared license logic for every product code. The subclasses add only their product code and
    ''' their post-check steps.
    ''' </summary>
    Public Class basicModule
        ''' <summary>
        ''' baseIsRegistered treats Setup and SetupAndRefresh as evaluation calls that the demo
        ''' shortcut does not cover. Only Import and Lookup can allocate a seat.
        ''' </summary>
        Enum zcallType
            [Import] = 0
            Setup = 1
            SetupAndRefresh = 2
            [Lookup] = 3
        End Enum

        'public vars used by pt200
        Public sendExtraDataWithUser As String = ""

        Friend AccDatafileIsDemoCompany As Boolean = True
        ''' <summary>
        ''' When False, WarnEvaluationRestrictions shows nothing.
        ''' </summary>
        Friend ApplyEvalRestrictions As Boolean
        Friend Proversion As Boolean = True
        Friend NoUsers As Long = 0
        ''' <summary>
        ''' Once set from the warning dialog's checkbox, it silences further evaluation warnings for
        ''' the life of this instance.
        ''' </summary>
        Friend suppressDemoWarnign As Boolean = False
        Friend suppressProWarnign As Boolean = False
        Friend TransSactionTypeList As String
        Friend licenseDescAll As String = ""

        'old unlock system
        Friend lookupRegistrationLastA1 As String = ""
        Friend lookupRegistrationLastValue As Boolean = False

        ''' <summary>
        ''' Remembers that this instance already holds a seat, so later Import or Lookup checks
        ''' return True without asking the server again.
        ''' </summary>
        Friend weHaveAlreadyAllocatedUser As Boolean = False

        Public Function baseChangePassword(ByVal newPassword As String, overideProductCode As String) As Boolean
            Return registrationV2.baseChangePassword(newPassword, overideProductCode)

        End Function

        ''' <summary>
        ''' Returns True only through the demo or bypass shortcut, an existing seat, or a seat
        ''' granted by isComputerAllowedToUse. Every other path returns False, either explicitly or
        ''' because the result is preset to False and the function falls off the end. silentFlag
        ''' suppresses only the stop-message dialogs.
        ''' </summary>
        Public Function baseIsRegistered(callType As zcallType, overideProductCode As String, Optional silentFlag As Boolean = False) As Boolean

            Static expiredflag As Boolean = False

            Dim IsEvalImport As Boolean

            ' For example, a Setup call on a demo company is not shortcut. It continues to the
            ' stored-license checks.
            IsEvalImport = (callType = zcallType.Setup) Or (callType = zcallType.SetupAndRefresh)

            LastErrorPosition = "zRegistrationTopBase:baseIsRegistered step 1"

            ' This default is what a fall-through path returns: no seats, or a call type other
            ' than Import or Lookup.
            baseIsRegistered = False

            'public vars used by pt200
            sendExtraDataWithUser = settings.CommonNetworkPath


            ' If no stored registration is found for this product code, the function returns False
            ' at once.
            If registrationV2.LoadFromFile(overideProductCode) Then

                Tools.logs.debugPrintLine("baseIsRegistered-" & overideProductCode, "LoadFromFile - We already have registration details", "", "", "", "", "", "", "", "", "", 1024000)

                LastErrorPosition = "zRegistrationTopBase:baseIsRegistered step 5"

                ' regByPass short-circuits here as well. The call then reports a pro, single-user,
                ' non-trial license.
                If (registration.IsUseingDemoCompany And Not IsEvalImport) Or regByPass Then
                    registrationV2.onTrial = False
                    registrationV2.licenseLevelNo = 1
                    registrationV2.licenseNoUsers = 1
                    NoUsers = 1
                    Proversion = True
                    Tools.logs.debugPrintLine("baseIsRegistered-" & overideProductCode, "baseIsRegistered=true - On Demo company so by pass all other stuff", "", "", "", "", "", "", "", "", "", 1024000)
                    Return True
                Else
                    registrationV2.onTrial = False
                    NoUsers = registrationV2.licenseNoUsers
                    ' Pro only at license level 1. For example, licenseLevelNo 2 gives Proversion
                    ' False.
                    Proversion = registrationV2.licenseLevelNo = 1

                    Tools.logs.debugPrintLine("baseIsRegistered-" & overideProductCode, "NoUsers=" & NoUsers & " Proversion=" & Proversion & " - next get if computer allowed", "", "", "", "", "", "", "", "", "", 1024000)

                    ' Setup and SetupAndRefresh calls skip everything inside this block and end
                    ' with False.
                    If callType = zcallType.Import Or callType = zcallType.Lookup Then
                        ' An informational text from the registration is shown before any stop
                        ' check.
                        If Not registrationV2.showtxt = "" Then
                            MsgBox(registrationV2.showtxt, MsgBoxStyle.Information, "Login Successful")
                        End If

                        LastErrorPosition = "zRegistrationTopBase:baseIsRegistered step 10"

                        'Cancelled Due to non payment. Please re-reg or buy new license online

                        If registrationV2.onStopMessage <> "" Then

                            If Not silentFlag Then
                                MsgBox(registrationV2.onStopMessage, MsgBoxStyle.Critical, ApplicationName)
                            End If
                            ' Moves nextAskServerDate back to a fixed early value whenever a stop
                            ' message applies.
                            registrationV2.nextAskServerDate = DateSerial(1900, 1, 1)

                            LastErrorPosition = "zRegistrationTopBase:baseIsRegistered step 15"


                            ' Compares the first 12 characters, uppercased. For example,
                            ' "Outstanding: 2 invoices" matches, and the user is then offered the
                            ' account page.
                            If UCase(Left(registrationV2.onStopMessage, 12)) = "OUTSTANDING:" Then
                                If Not silentFlag Then
                                    If MsgBox("Pay on line?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then
                                        Tools.Internet.OpenURLInBrowser(registrationV2.accountURl)
                                    End If
                                End If
                            End If

                            LastErrorPosition = "zRegistrationTopBase:baseIsRegistered step 17"

                            Tools.logs.debugPrintLine("baseIsRegistered-" & overideProductCode, "baseIsRegistered=false - registrationV2.onStopMessage <> ''", "", "", "", "", "", "", "", "", "", 1024000)

                            Return False
                        End If

                        LastErrorPosition = "zRegistrationTopBase:baseIsRegistered step 20"

                        ' A licence with no user count takes the else branch. There the user is
                        ' shown a purchase prompt and the call returns False.
                        If NoUsers > 0 Then 'look for max users allocated for normal licences
                            ' Skips the server round trip once a seat is held by this instance.
                            If weHaveAlreadyAllocatedUser Then
                                'we are already allocated a user
                                LastErrorPosition = "zRegistrationTopBase:baseIsRegistered step 22"
                                Tools.logs.debugPrintLine("baseIsRegistered-" & overideProductCode, "weHaveAlreadyAllocatedUser", "", "", "", "", "", "", "", "", "", 1024000)
                                Return True
                            Else
                                LastErrorPosition = "zRegistrationTopBase:baseIsRegistered step 25"

                                ' A granted seat is cached in weHaveAlreadyAllocatedUser. A
                                ' refusal is not cached, so the next call asks again.
                                If registrationV2.isComputerAllowedToUse(overideProductCode, registration.ToolkitVersion, "", "", sendExtraDataWithUser) Then
                                    weHaveAlreadyAllocatedUser = True 'we have got the seat!
                                    Tools.logs.debugPrintLine("baseIsRegistered-" & overideProductCode, "baseIsRegistered=true - isComputerAllowedToUse YES", "", "", "", "", "", "", "", "", "", 1024000)
                                    Return True
                                Else
                                    Tools.logs.debugPrintLine("baseIsRegistered-" & overideProductCode, "baseIsRegistered=false - isComputerAllowedToUse NO", "", "", "", "", "", "", "", "", "", 1024000)
                                    Return False
                                End If
                            End If
                        Else
                            'server returns no computers available becuase they used all up - so don't ask for one until they buy more!
                            Dim x = ""
                            ' Maps the product code to a label for the message. UCase lets
                            ' "PostTran200" match "POSTTRAN200". A code not listed, such as
                            ' "POSTTRAN0", leaves x empty, and the message reads "No License...".
                            Select Case UCase(overideProductCode)
                                Case Is = "POSTTRAN200" : x = "'Standard/Pro' "
                                Case Is = "POSTTRAN200EXTRA" : x = "'Extras Module' "
                                Case Is = "POSTTRAN200MAN" : x = "'Manufacturing Module' "
                                Case Is = "POSTTRAN200PROJ" : x = "'Projects Module' "
                                Case Is = "POSTTRAN50" : x = "'Standard/Pro' "
                                Case Is = "POSTTRAN50EXTRA" : x = "'Extras Module' "
                            End Select
                            Dim res = MsgBox("No " & x & "License..." & vbCrLf & vbCrLf & _
                                             "PostTrans will work 100% with Sage demo company for evaluation purposes." & vbCrLf & vbCrLf & _
                                             "Best to setup test data in the Sage demo company for testing and evaluation brefore using with your live company." & vbCrLf & vbCrLf & _
                                             "Purchase license online?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName)

                            ' vbYes holds the same value as MsgBoxResult.Yes, so the comparison
                            ' works with the MsgBox result.
                            If res = vbYes Then
                                registrationV2.openAccountInBrowser()
                            End If

                        End If

                    Else
                        'not lookup or import! 
                        'we should not be here unless we have allocated a user! only way to allocate a user is to import!
                    End If
                End If
            Else
                'not found registration details - no license at all
                Return False
            End If

            ' Only the no-seat branch and the branch for other call types reach this point. Both
            ' return the False preset above.
            LastErrorPosition = "zRegistrationTopBase:baseIsRegistered step 100"

        End Function

        Public Function getLicenseSummary() As String
            Return registrationV2.getLicenseSummary
        End Function
        Public Sub reset(ByVal RegNameOnServer As String)
            'test method only

            registrationV2.KillLiciense(RegNameOnServer)

        End Sub

        Public Sub youNeedProLicense()
            ' Users on an account subscription are told to contact a reseller. Everyone else is
            ' told how to upgrade from their own account.
            If isOnAccount() Then
                MsgBox("Sorry you need the PRO version to use this function!" & vbCrLf & vbCrLf & "Please contact your reseller to upgrade to the PRO version of " + "PostTrans", MsgBoxStyle.Critical, ApplicationName)
            Else
                MsgBox("Sorry you need the PRO version to use this function!" & vbCrLf & vbCrLf & "To upgrade simply press [Setup] button, and then [View Your Account]." & vbCrLf & vbCrLf & "You can upgrade the license from within your account.", MsgBoxStyle.Critical, ApplicationName)
            End If
        End Sub


        ''' <summary>
        ''' Shows the evaluation dialog only when restrictions apply, warnings are not suppressed
        ''' and msg is non-empty.
        ''' </summary>
        Public Sub WarnEvaluationRestrictions(ByVal msg As String)


            If Not ApplyEvalRestrictions Then
                Exit Sub
            End If

            If suppressDemoWarnign Then
                Exit Sub
            End If

            If Not msg = "" Then
                ' The dialog is modal, so the checkbox is read only after the user closes it.
                With New frmRegistrationWarningV2
                    .Text = "PostTrans Demonstration"
                    .txtRegistration.Text = msg
                    .txtRegistration2.Text = registrationV2.RestrictionsDesc
                    .ShowDialog()
                    If .CheckBox1.Checked Then
                        suppressDemoWarnign = True
                    End If
                End With
            End If
        End Sub
        Public Function isOnAccount() As Boolean


            ' A case-insensitive substring test. For example, a subscription of "On Account"
            ' returns True.
            If InStr(registrationV2.subscription, "account", CompareMethod.Text) > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns True only when restrictions exist and A1Tag does not occur in them, after
        ''' telling the user. When the tag is found, it returns False and rebuilds
        ''' TransSactionTypeList for CheckTransTypeRestrictions.
        ''' </summary>
        Public Function CheckA1TagRestrictions(A1Tag As String) As Boolean

            CheckA1TagRestrictions = True

            TransSactionTypeList = ""

            ' With no restrictions, the function returns False and TransSactionTypeList stays
            ' empty.
            If registrationV2.Restrictions <> "" Then
                Dim validTypes = UCase(registrationV2.Restrictions)
                ' InStr returns a position, and any non-zero position counts as True. The match is
                ' on a substring, so tag "IN" is found inside "INV".
                If InStr(validTypes, UCase(A1Tag), CompareMethod.Text) Then
                    CheckA1TagRestrictions = False
                    TransSactionTypeList = ""
                    Dim res = ""
                    ' The trailing comma makes the last item delimited like the others.
                    validTypes = validTypes & ","
                    res = Trim(Tools.Text.ExtractCode(validTypes, True, ","))
                    ' The loop relies on ExtractCode removing each leading item from validTypes.
                    ' Items longer than 5 characters are dropped. For example,
                    ' "INV,CRN,SALESINVOICE" gives the list "INV,CRN,".
                    Do While res <> ""
                        If Len(res) <= 5 Then
                            TransSactionTypeList = TransSactionTypeList & res & ","
                        End If
                        res = Trim(Tools.Text.ExtractCode(validTypes, True, ","))
                    Loop
                Else
                    MsgBox("Sorry you copy of PostTrans for " + settings.AccountsName + " is restricted to templates of type " & registrationV2.RestrictionsDesc & vbCrLf & vbCrLf & "Thus is type of template is not supported.", MsgBoxStyle.Critical, ApplicationName)
                End If
            Else
                CheckA1TagRestrictions = False
            End If

        End Function
        Public Function LoadFromFile(ProductCode As String) As Boolean

            LoadFromFile = registrationV2.LoadFromFile(ProductCode)

        End Function


        ''' <summary>
        ''' Depends on TransSactionTypeList having been built by CheckA1TagRestrictions first. It
        ''' returns True only when that list is non-empty and lacks the code. In that case it also
        ''' hands the list back through _transactionTypeList.
        ''' </summary>
        Public Function CheckTransTypeRestrictions(ByVal TransTypeCode As String, ByRef _transactionTypeList As String) As Boolean
            'check code restrictions

            CheckTransTypeRestrictions = True

            If TransSactionTypeList <> "" Then
                ' CompareMethod.Text already ignores case, so UCase here does not change the
                ' result.
                If InStr(TransSactionTypeList, UCase(TransTypeCode), CompareMethod.Text) Then
                    CheckTransTypeRestrictions = False
                Else
                    ' The ByRef parameter is written only on this path. On every other path the
                    ' caller's value is left unchanged.
                    _transactionTypeList = TransSactionTypeList
                End If
            Else
                ' An empty list means no type restriction, so the result is False.
                CheckTransTypeRestrictions = False
            End If

        End Function
    End Class

    ''' <summary>
    ''' Stores the older unlock registration in two files in the network directory. A flag file
    ''' switches the system on, and a data file holds an encrypted, comma-separated record.
    ''' </summary>
    Public Class oldRegistration
        'V7 - old unlock system
        '--------------------------
        Public NoUsers As Long = 0
        Public LDate As String = ""
        Public ExpDate As String = ""
        Public reg As String = ""
        Public ProfVersion As Boolean = False

        '************************************************************************
        Public Function enabled() As Boolean
            ' Only the flag file's presence matters. Its contents are never read, and the function
            ' returns False when the file is absent.
            If My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & "\PostTranOldReg.flg") Then
                enabled = True
            End If
        End Function
        ''' <summary>
        ''' Deletes both the flag file and the data file, which turns the old system off and
        ''' discards its stored record.
        ''' </summary>
        Public Sub reset()

            If My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & "\PostTranOldReg.flg") Then
                My.Computer.FileSystem.DeleteFile(settings.NetWorkDirectory & "\PostTranOldReg.flg")
            End If
            If My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & "\sageedi64.dll") Then
                My.Computer.FileSystem.DeleteFile(settings.NetWorkDirectory & "\sageedi64.dll")
            End If

        End Sub
        ''' <summary>
        ''' Writes the flag file only if it is missing, and deletes it only if it exists, so
        ''' repeated calls are harmless.
        ''' </summary>
        Public Sub setEnabledState(state As Boolean)
            If state Then
                If Not My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & "\PostTranOldReg.flg") Then
                    Tools.file.WriteTextToFile(settings.NetWorkDirectory & "\PostTranOldReg.flg", "On old unlock system", -1, -1)
                End If
            Else
                If My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & "\PostTranOldReg.flg") Then
                    My.Computer.FileSystem.DeleteFile(settings.NetWorkDirectory & "\PostTranOldReg.flg")
                End If
            End If
        End Sub


        Public Sub save()
            ' The field order here must match load. A Boolean concatenates as "True" or "False",
            ' which CBool in load reads back.
            Dim x = CStr(NoUsers) & "," & LDate & "," & ExpDate & "," & reg & "," & ProfVersion & "," & vbCrLf

            Tools.file.WriteTextToFile(settings.NetWorkDirectory & "\sageedi64.dll", Tools.encrypt.Encrypt(x), -1, -1)
            ' Sets the data file's date after writing it.
            Tools.file.setFileDate(settings.NetWorkDirectory & "\sageedi64.dll")
        End Sub
        ''' <summary>
        ''' If the data file is missing, every field keeps its current value. Each ExtractCode call
        ''' takes the next comma-separated field, in the same order save wrote them.
        ''' </summary>
        Public Sub load()
            Dim res As String = ""
            If My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & "\sageedi64.dll") Then
                '-old style
                Tools.file.ReadFileToText(settings.NetWorkDirectory & "\sageedi64.dll", res)
                res = Tools.encrypt.Decrypt(res)
                ' The user count goes through a Double into the Long field, so a fractional value
                ' is rounded on assignment.
                NoUsers = ConvertStringToDouble(Tools.Text.ExtractCode(res, True, ","))
                LDate = Tools.Text.ExtractCode(res, True, ",")
                ExpDate = Tools.Text.ExtractCode(res, True, ",")
                reg = Tools.Text.ExtractCode(res, True, ",")
                ProfVersion = CBool(Tools.Text.ExtractCode(res, True, ","))
            End If
        End Sub
        ''' <summary>
        ''' Only a reg value of "YES" counts as registered. Without ExpDate the text gives the user
        ''' count. With an expiry date, the yyyymmdd text is shown as a formatted date.
        ''' </summary>
        Public Function GetRegistrationText()
            Dim x = ""
            If ProfVersion Then x = " (Prof. version)"
            If reg = "YES" Then
                If ExpDate = "" Then
                    Return "Registered " & NoUsers & " users" & x & " old unlock system"
                Else
                    Return "Expires " & Format(Tools.DateManip.ConvertYYYMMDDtoDate(ExpDate), "ddd dd MMM yyyy") & " with " & NoUsers & " users" & x & " old unlock system"
                End If
            Else
                Return "Not Registered"
            End If
        End Function
        ''' <summary>
        ''' Returns False when ExpDate is empty or not yet passed.
        ''' </summary>
        Public Function isExpired() As Boolean
            'old unlock system
            If ExpDate <> "" Then
                ' Both sides are eight-digit yyyymmdd strings, so a plain string comparison orders
                ' them like dates. On the expiry day itself the strings are equal, so the
                ' registration is not yet expired.
                If Format(Now, "yyyyMMdd") > ExpDate Then
                    Return True
                End If
            End If
        End Function

        '************************************************************************

    End Class
    ''' <summary>
    ''' Subclass for the POSTTRAN0 product code. Its license check honours regByPass before asking
    ''' the base check.
    ''' </summary>
    Public Class postTransXeroModule
        Inherits basicModule
        ''' <summary>
        ''' RegNameOnServer has no declared type, so it is an Object holding the product code sent
        ''' to the server.
        ''' </summary>
        Public RegNameOnServer = "POSTTRAN0"

        Public Function changePassword(newPassword As String)
            Return baseChangePassword(newPassword, RegNameOnServer)

        End Function

        Public Function IsRegistered(callType As zcallType) As Boolean

            'public vars used by pt200
            sendExtraDataWithUser = settings.CommonNetworkPath

            ' The bypass sets the same single-user pro values as the shortcut in baseIsRegistered,
            ' without loading any registration.
            If regByPass Then
                registrationV2.onTrial = False
                registrationV2.licenseLevelNo = 1
                registrationV2.licenseNoUsers = 1
                NoUsers = 1
                Proversion = True
                Return True
            Else
                ' The server-settings refresh below runs whatever the license result was.
                IsRegistered = baseIsRegistered(callType, RegNameOnServer)

                ' The settings are fetched and applied, then the flag is cleared, so each change
                ' is processed only once.
                If registrationV2.settingsHaveChanged Then
                    Dim tot = registrationV2.serverSettingsGet("")
                    Dim x As New zServerSettings
                    x.processServerSettings(tot)
                    x = Nothing
                    registrationV2.settingsHaveChanged = False
                End If


            End If
        End Function
    End Class
    Public Class postTrans50Module
        Inherits basicModule
        Public RegNameOnServer = "PostTran50"
        ' '******************** Connect functions
        Public Function changePassword(newPassword As String)
            Return baseChangePassword(newPassword, RegNameOnServer)

        End Function

        Public Function IsRegistered(callType As zcallType) As Boolean

            'public vars used by pt200
            sendExtraDataWithUser = settings.CommonNetworkPath

            If regByPass Then
                registrationV2.onTrial = False
                registrationV2.licenseLevelNo = 1
                registrationV2.licenseNoUsers = 1
                NoUsers = 1
                Proversion = True
                Return True
            Else
                IsRegistered = baseIsRegistered(callType, RegNameOnServer)

                If registrationV2.settingsHaveChanged Then
                    Dim tot = registrationV2.serverSettingsGet("")
                    Dim x As New zServerSettings
                    x.processServerSettings(tot)
                    x = Nothing
                    registrationV2.settingsHaveChanged = False
                End If
            End If
        End Function
        '******************** Connect functions
    End Class
    Public Class postTrans50ExtraModule
        Inherits basicModule
        Public RegNameOnServer = "POSTTRAN50EXTRA"

        Public Function changePassword(newPassword As String)
            Return baseChangePassword(newPassword, RegNameOnServer)

        End Function

        ''' <summary>
        ''' Unlike most of the other subclasses, this one skips the server-settings refresh.
        ''' </summary>
        Public Function IsRegistered(callType As zcallType) As Boolean

            'public vars used by pt200
            sendExtraDataWithUser = settings.CommonNetworkPath

            IsRegistered = baseIsRegistered(callType, RegNameOnServer)
            ' Forces pro status after the base check, replacing the value the base check derived
            ' from the license level.
            Proversion = True

        End Function
    End Class
    Public Class postTrans200Module
        Inherits basicModule
        Public RegNameOnServer = "PostTran200"

        Public Function changePassword(newPassword As String)
            Return baseChangePassword(newPassword, RegNameOnServer)

        End Function

        ''' <summary>
        ''' The only subclass that passes silentFlag through, so its caller can suppress the
        ''' stop-message dialogs.
        ''' </summary>
        Public Function IsRegistered(callType As zcallType, Optional silentFlag As Boolean = False) As Boolean

            'public vars used by pt200
            sendExtraDataWithUser = settings.CommonNetworkPath

            'We have two types of registration (the global one and the module one)


            IsRegistered = baseIsRegistered(callType, RegNameOnServer, silentFlag)

            ' LastErrorPosition is updated around the refresh so that a failure inside it can be
            ' placed.
            If registrationV2.settingsHaveChanged Then
                LastErrorPosition = "zRegistrationTopBase:IsRegistered step 1"
                Dim tot = registrationV2.serverSettingsGet("")
                Dim x As New zServerSettings
                x.processServerSettings(tot)
                x = Nothing
                registrationV2.settingsHaveChanged = False
            End If

            LastErrorPosition = "zRegistrationTopBase:IsRegistered Done"

        End Function
    End Class
    Public Class postTrans200ManModule
        Inherits basicModule
        Public RegNameOnServer = "POSTTRAN200MAN"

        Public Function changePassword(newPassword As String)
            Return baseChangePassword(newPassword, RegNameOnServer)

        End Function

        Public Function IsRegistered(callType As zcallType) As Boolean

            'public vars used by pt200
            sendExtraDataWithUser = settings.CommonNetworkPath

            IsRegistered = baseIsRegistered(callType, RegNameOnServer)
            ' Forced to True whatever the base check found. The same pattern appears in the Proj
            ' and Extra module subclasses.
            Proversion = True

            If registrationV2.settingsHaveChanged Then
                Dim tot = registrationV2.serverSettingsGet("")
                Dim x As New zServerSettings
                x.processServerSettings(tot)
                x = Nothing
                registrationV2.settingsHaveChanged = False
            End If

            'im assuming if your POSTTRAN200EXTRA registered thern you have paid for it.

        End Function
    End Class
    Public Class postTrans200ProjModule
        Inherits basicModule
        Public RegNameOnServer = "POSTTRAN200PROJ"

        Public Function changePassword(newPassword As String)
            Return baseChangePassword(newPassword, RegNameOnServer)

        End Function

        Public Function IsRegistered(callType As zcallType) As Boolean

            'public vars used by pt200
            sendExtraDataWithUser = settings.CommonNetworkPath

            IsRegistered = baseIsRegistered(callType, RegNameOnServer)
            Proversion = True

            If registrationV2.settingsHaveChanged Then
                Dim tot = registrationV2.serverSettingsGet("")
                Dim x As New zServerSettings
                x.processServerSettings(tot)
                x = Nothing
                registrationV2.settingsHaveChanged = False
            End If

            'im assuming if your POSTTRAN200EXTRA registered thern you have paid for it.

        End Function
    End Class
    Public Class postTrans200ExtraModule
        Inherits basicModule
        Public RegNameOnServer = "POSTTRAN200EXTRA"

        Public Function changePassword(newPassword As String)
            Return baseChangePassword(newPassword, RegNameOnServer)

        End Function

        Public Function IsRegistered(callType As zcallType) As Boolean

            'public vars used by pt200
            sendExtraDataWithUser = settings.CommonNetworkPath

            IsRegistered = baseIsRegistered(callType, RegNameOnServer)
            Proversion = True

            If registrationV2.settingsHaveChanged Then
                Dim tot = registrationV2.serverSettingsGet("")
                Dim x As New zServerSettings
                x.processServerSettings(tot)
                x = Nothing
                registrationV2.settingsHaveChanged = False
            End If

            'im assuming if your POSTTRAN200EXTRA registered thern you have paid for it.

        End Function
    End Class

End Class
