''' <summary> holds extra features for top level work such as combining different license file registration checks together 
''' </summary>
Public Class zRegistrationTop
    Inherits zRegistrationTopBase

    Public mainModule As New postTrans200Module
    Public extrasModule As New postTrans200ExtraModule
    Public manModule As New postTrans200ManModule
    Public projModule As New postTrans200ProjModule



    Public Function IsRegisteredImportButton() As Boolean

        Dim productCodeToTest As String
        If warmUpReistrationAndDoPasswordChange() = False Then Return False
        If areWeUsingDemoCompany() = False Then Return False


        ' refreshLicenseOnNextImport is a countdown. Each import made while it is above zero
        ' runs one forced setup check and uses up one count. For example, a value of 2 forces
        ' the check on the next two imports only.
        If refreshLicenseOnNextImport > 0 Then
            registration.IsRegisteredSetupButton(True)
            refreshLicenseOnNextImport -= 1
        End If

        productCodeToTest = templateStructure.overideProductCode
        ' For the Sage200stkBin template, a mapped column (ExcelColumnNo > 0) for tag 28 or
        ' tag 36 sends the check to the extras licence, whatever the override code says.
        If templateStructControl.GetCurrentAlCell = "Sage200stkBin" Then
            If templateStructure.tagDefinitions.GetTagByID(28).ExcelColumnNo > 0 Or templateStructure.tagDefinitions.GetTagByID(36).ExcelColumnNo > 0 Then
                productCodeToTest = "POSTTRAN200EXTRA"
            End If
        End If


        ' "MANandPro" accepts either licence. The main module is asked first with True as the
        ' second argument, and the MAN module is asked only if that fails.
        If productCodeToTest = "MANandPro" Then
            If mainModule.IsRegistered(basicModule.zcallType.Import, True) = True Then
                Return True
            Else
                Return manModule.IsRegistered(basicModule.zcallType.Import)
            End If
        End If

        ' Any code not listed here, including an empty override, is checked against the main
        ' module.
        Select Case productCodeToTest

            Case "POSTTRAN200MAN"
                Return manModule.IsRegistered(basicModule.zcallType.Import)

            Case "POSTTRAN200PROJ"
                Return projModule.IsRegistered(basicModule.zcallType.Import)

            Case "POSTTRAN200EXTRA"
                Return extrasModule.IsRegistered(basicModule.zcallType.Import)

            Case Else
                Return mainModule.IsRegistered(basicModule.zcallType.Import, False)

        End Select

    End Function

    ''' <summary>
    ''' This follows the same routing as the import check but with the Lookup call type. It has
    ''' no refresh countdown, no Sage200stkBin rerouting and no "MANandPro" case, so "MANandPro"
    ''' is checked against the main module only.
    ''' </summary>
    Public Function IsRegisteredLookup() As Boolean
        Dim productCodeToTest As String
        If warmUpReistrationAndDoPasswordChange() = False Then Return False
        If areWeUsingDemoCompany() = False Then Return False
        productCodeToTest = templateStructure.overideProductCode

        Select Case productCodeToTest

            Case "POSTTRAN200MAN"
                Return manModule.IsRegistered(basicModule.zcallType.Lookup)

            Case "POSTTRAN200PROJ"
                Return projModule.IsRegistered(basicModule.zcallType.Lookup)

            Case "POSTTRAN200EXTRA"
                Return extrasModule.IsRegistered(basicModule.zcallType.Lookup)

            Case Else
                Return mainModule.IsRegistered(basicModule.zcallType.Lookup, False)

        End Select

    End Function

    Public Sub resetAll()
        ' Only the main and extras modules and oldReg are reset here; the MAN and PROJ modules
        ' keep their state.
        mainModule.reset(mainModule.RegNameOnServer)
        extrasModule.reset(extrasModule.RegNameOnServer)
        oldReg.reset()
    End Sub

    Public Function warmUpReistrationAndDoPasswordChange(Optional andReRead As Boolean = False) As Boolean
        ''prompts for password if needed - dpends on flags...
        Dim pswd As String
        Do While True
            ' The loop only ends through a Return. It returns False when reading fails and no
            ' password change is pending, and True once no invalid password is pending. After
            ' a new password is entered, the loop goes round again so readAllModulesIfNeedBe
            ' runs with that password before a result is given.
            If readAllModulesIfNeedBe(andReRead) = False And registrationV2.handlePasswordAsInvalid = False Then Return False
            ''only here if ok or we have an invalid password... or have just alreared handled a valid password
            If registrationV2.handlePasswordAsInvalid = True Then
                pswd = InputBox("Please enter your License Registration password for " & registrationV2.productName & ":", "PostTrans License Registration Password has been changed", "", 100, 100)
                ' InputBox returns an empty string on Cancel, so cancelling or leaving the box
                ' blank ends the check as not registered.
                If pswd = "" Then Return False
                ' All four modules get the same password so that every later per-module check
                ' uses it.
                mainModule.changePassword(pswd)
                extrasModule.changePassword(pswd)
                manModule.changePassword(pswd)
                projModule.changePassword(pswd)

            Else
                Return True
            End If
        Loop
        Return False

    End Function


    ''' <summary> seteth up the license having darn sure that we are registered license file wise - note reads license file in if needed 
    ''' </summary>
    Public Function IsRegisteredSetupButton(Optional andReRead As Boolean = False) As Boolean
        Dim setupType As basicModule.zcallType
        Dim mainSummary As String
        Dim EXTRASSummary As String
        Dim manSummary As String
        Dim projSummary As String
        Dim okMain As Boolean
        Dim okEXTRAS As Boolean
        Dim okManPro As Boolean
        Dim okProj As Boolean


        If warmUpReistrationAndDoPasswordChange(andReRead) = False Then Return False

        setupType = basicModule.zcallType.Setup
        ''this is only ever called if Find Setup button is hit... there is only one occasoon where a refresh is forced - in the import as using an Sage200stkBin
        If andReRead = True Then setupType = basicModule.zcallType.SetupAndRefresh

        setupWindowTxt = ""
        mainSummary = ""
        EXTRASSummary = ""
        manSummary = ""
        projSummary = ""
        okMain = False
        okEXTRAS = False
        okManPro = False
        okProj = False

        ''quick demo tests so long winded demo text not included
        mainModule.IsRegistered(setupType, False)
        mainSummary = mainModule.getLicenseSummary()
        extrasModule.IsRegistered(setupType)
        EXTRASSummary = extrasModule.getLicenseSummary()
        manModule.IsRegistered(setupType)
        manSummary = manModule.getLicenseSummary()
        projModule.IsRegistered(setupType)
        projSummary = projModule.getLicenseSummary()

        ' A module counts as licensed when its summary does not contain "demo", in any letter
        ' case.
        okMain = InStr(mainSummary, "demo", CompareMethod.Text) = 0
        okEXTRAS = InStr(EXTRASSummary, "demo", CompareMethod.Text) = 0
        okManPro = InStr(manSummary, "demo", CompareMethod.Text) = 0
        okProj = InStr(projSummary, "demo", CompareMethod.Text) = 0

        ' If every module is in demo, all four summaries are shown. Otherwise only the
        ' licensed ones are kept, so demo text is dropped once anything is licensed. For
        ' example, a licensed main module with the other three in demo shows just the main
        ' summary line.
        If okMain = False And okEXTRAS = False And okManPro = False And okProj = False Then
            setupWindowTxt = mainSummary & vbCrLf & EXTRASSummary & vbCrLf & manSummary & vbCrLf & projSummary
        Else
            If okMain = True Then setupWindowTxt = setupWindowTxt & mainSummary & vbCrLf
            If okEXTRAS = True Then setupWindowTxt = setupWindowTxt & EXTRASSummary & vbCrLf
            If okManPro = True Then setupWindowTxt = setupWindowTxt & manSummary & vbCrLf
            If okProj = True Then setupWindowTxt = setupWindowTxt & projSummary & vbCrLf
        End If

        ' The customer ID is added after the summaries are chosen, so it appears once, at the
        ' front.
        setupWindowTxt = "ID:" & registrationV2.custID & " - " & setupWindowTxt
        ' The match is case-insensitive across every summary kept, so any one of them can
        ' trigger the payment hint.
        If InStr(setupWindowTxt, "OUTSTANDING", CompareMethod.Text) > 0 Then
            setupWindowTxt = setupWindowTxt & "Press [View your account] to view OUTSTANDING payments"
        End If

    End Function

    ''' <summary> see if we are a pro version return true if the picecmeal pro version has been payed for and the feature covered is specified by ProvsersionFeature 
    ''' </summary>
    Public Function isProVersionFromModule(overideProductCode As String, Optional ProvsersionFeature As String = "", Optional LogAsBeingUsed As Boolean = True) As Boolean

        isProVersionFromModule = False
        ' With no feature name there is nothing to log, so logging is turned off even when the
        ' caller asked for it.
        If ProvsersionFeature = "" Then LogAsBeingUsed = False ''dont bother without a log name
        ' The product code comes from the caller here, not from the template.
        Select Case overideProductCode
            Case "POSTTRAN200MAN"
                isProVersionFromModule = manModule.Proversion

            Case "POSTTRAN200PROJ"
                isProVersionFromModule = projModule.Proversion

            Case "POSTTRAN200EXTRA"
                isProVersionFromModule = extrasModule.Proversion


            Case Else
                isProVersionFromModule = mainModule.Proversion

        End Select

        ' The feature is logged as used whether or not the pro licence covers it.
        If LogAsBeingUsed = True Then registration.profeaturesList.LogAsBeingUsed(ProvsersionFeature)

        Return isProVersionFromModule
    End Function

    ''' <summary> see if we are a pro version return true if the picecmeal pro version has been payed for and the feature covered is specified by ProvsersionFeature 
    ''' </summary>
    Public Function isProVersion(Optional ProvsersionFeature As String = "", Optional LogAsBeingUsed As Boolean = True) As Boolean

        If ProvsersionFeature = "" Then LogAsBeingUsed = False ''dont bother without a log name
        ' This is the same as isProVersionFromModule, but the product code comes from the
        ' current template.
        Select Case templateStructure.overideProductCode
            Case "POSTTRAN200MAN"
                isProVersion = manModule.Proversion

            Case "POSTTRAN200PROJ"
                isProVersion = projModule.Proversion

            Case "POSTTRAN200EXTRA"
                isProVersion = extrasModule.Proversion

            Case Else
                isProVersion = mainModule.Proversion

        End Select

        If LogAsBeingUsed = True Then registration.profeaturesList.LogAsBeingUsed(ProvsersionFeature)
        Return isProVersion

    End Function
    ''' <summary> see if the given A1 tag is OK for use with the product code 
    ''' </summary>
    Public Function CheckA1TagRestrictions(A1Tags As String) As Boolean

        ' The check goes to the module for the template's override code; unlisted codes,
        ' including "MANandPro", go to the main module.
        Select Case templateStructure.overideProductCode

            Case "POSTTRAN200MAN"
                Return manModule.CheckA1TagRestrictions(A1Tags)

            Case "POSTTRAN200PROJ"
                Return projModule.CheckA1TagRestrictions(A1Tags)

            Case "POSTTRAN200EXTRA"
                Return extrasModule.CheckA1TagRestrictions(A1Tags)

            Case Else
                Return mainModule.CheckA1TagRestrictions(A1Tags)

        End Select

    End Function

    ''' <summary> dont let the free version proceed or pop up a reminder
    ''' </summary>
    Public Sub youNeedProLicense()

        Select Case templateStructure.overideProductCode

            Case "POSTTRAN200MAN"
                manModule.youNeedProLicense()

            Case "POSTTRAN200PROJ"
                projModule.youNeedProLicense()

            Case "POSTTRAN200EXTRA"
                extrasModule.youNeedProLicense()

            Case Else
                mainModule.youNeedProLicense()

        End Select


    End Sub

    ''' <summary>
    ''' Pops up waning only if we are evaluation or Demo mode
    ''' </summary>
    Public Function WarnEvaluationRestrictions(msg As String) As Boolean

        Select Case templateStructure.overideProductCode

            Case "POSTTRAN200MAN"
                manModule.WarnEvaluationRestrictions(msg)

            Case "POSTTRAN200PROJ"
                projModule.WarnEvaluationRestrictions(msg)

            Case "POSTTRAN200EXTRA"
                extrasModule.WarnEvaluationRestrictions(msg)

            Case Else
                mainModule.WarnEvaluationRestrictions(msg)

        End Select


    End Function

    ''' <summary> needed to avoid Sage erros when running evaluation copt to DEMO and save edits etc.. adds stuff last pass to the steadtypes to ignore list if reached - relies on using IsRegistered() in there or ApplyEvalRestrictions() added to it 
    ''' </summary>
    Public Function ApplyEvalRestrictions() As String

        Select Case templateStructure.overideProductCode

            Case "POSTTRAN200MAN"
                Return manModule.ApplyEvalRestrictions

            Case "POSTTRAN200PROJ"
                Return projModule.ApplyEvalRestrictions

            Case "POSTTRAN200EXTRA"
                Return extrasModule.ApplyEvalRestrictions

            Case Else
                Return mainModule.ApplyEvalRestrictions

        End Select

    End Function

    ''' <summary>
    ''' _transactionTypeList is passed ByRef, so the chosen module can change the caller's list.
    ''' </summary>
    Public Function CheckTransTypeRestrictions(ByVal TransTypeCode As String, ByRef _transactionTypeList As String) As Boolean

        Select Case templateStructure.overideProductCode

            Case "POSTTRAN200MAN"
                Return manModule.CheckTransTypeRestrictions(TransTypeCode, _transactionTypeList)

            Case "POSTTRAN200PROJ"
                Return projModule.CheckTransTypeRestrictions(TransTypeCode, _transactionTypeList)

            Case "POSTTRAN200EXTRA"
                Return extrasModule.CheckTransTypeRestrictions(TransTypeCode, _transactionTypeList)

            Case Else
                Return mainModule.CheckTransTypeRestrictions(TransTypeCode, _transactionTypeList)

        End Select


    End Function
End Class
