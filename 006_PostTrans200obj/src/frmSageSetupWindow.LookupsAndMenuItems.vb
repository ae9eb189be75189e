' Event handlers for the setup form: field lookups, help buttons, tag and license tools, and debug
' and cache menu items. Lookups on leaving a field share one path: get a company code, make sure
' the accounts connection is open, then run a search seeded with the typed text and write the
' choice back into the field. Handlers that open their own dialog or long task hide this form
' first. Those that return to the form call MyBase.Show afterwards; those that finish a task leave
' it hidden or close it.
Imports System.Text
Imports VB = Microsoft.VisualBasic

Partial Public Class frmSageSetupWindow
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' On leaving the field, replaces the typed text with a stock location picked from a search
    ''' that starts from what was typed. The form is hidden only when no company name is loaded yet.
    ''' </summary>
    Private Sub InpStockLocation_Leave(sender As Object, e As EventArgs) Handles InpStockLocation.Leave
        Try

            If acc.sysSettings.CompanyName = "" Then Me.Hide()

            ' The lookup runs only if the connection for this company code is open or can be
            ' opened; otherwise the field keeps the user's text.
            Dim code As String = templateStructControl.GetMultiCompanyCode(0)
            If templateStructControl.connectToAccountsIfNeedBe(code, False) Then

                InpStockLocation.Text = acc.curDB.stock.lookup.location.SearchForTyedSoFar(False, InpStockLocation.Text, "Search for Location", True, 150, False)

            End If

            ' Shows the form again if it was hidden above, whether or not the lookup ran.
            If Not Me.Visible Then MyBase.Show()

        Catch ex As Exception
            ' Also shows the form again on an exception, so a failed connection or search does not
            ' leave it hidden.
            If Not Me.Visible Then MyBase.Show()
        End Try
    End Sub

    ''' <summary>
    ''' Resets the recorded pro-feature usage, then shows the usage summary again in InpProFeat so
    ''' the box reflects the reset.
    ''' </summary>
    Private Sub Button18_Click(sender As Object, e As EventArgs) Handles Button18.Click
        registration.profeaturesList.proVersionReset()

        InpProFeat.Text = registration.profeaturesList.proversionGetFeaturesUsed()
    End Sub

    Private Sub Button20_Click(sender As Object, e As EventArgs) Handles Button20.Click
        ' Stores debug = 1 under the current user's Settings key, built from
        ' settings.settingsInRegistery. Button21 stores 0 under the same key. The message says it
        ' applies only after a restart.
        Tools.Registry.SaveLocalUser("Software\" & settings.settingsInRegistery & "\Settings", "debug", 1)
        MsgBox("You must restart excel for this change to take affect.")
    End Sub

    ''' <summary>
    ''' Opens help by topic key, as Button23, Button24 and Button27 also do.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        doHelp("Sage200PriceDiscount")

    End Sub

    Private Sub Button23_Click(sender As Object, e As EventArgs) Handles Button23.Click
        doHelp("Sage200Stock")
    End Sub

    ''' <summary>
    ''' The members take the default Integer values 0 to 4, from NOM = 0 to discountPrice = 4.
    ''' </summary>
    Enum switchTab As Integer
        NOM
        ADJ
        otherTrans
        none
        discountPrice
    End Enum

    Private Sub txtA38_TextChanged(sender As Object, e As EventArgs) Handles txtA38.TextChanged

    End Sub

    Private Sub Button24_Click(sender As Object, e As EventArgs) Handles Button24.Click
        doHelp("Sage200pro")
    End Sub

    Private Sub ListTagsUsedToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ListTagsUsedToolStripMenuItem.Click
        ' Lists the tags, then closes this form through closeForm.
        templateStructure.TagsList(False)
        closeForm()
    End Sub

    Private Sub UpdateAllTagCommentsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateAllTagCommentsToolStripMenuItem.Click
        templateStructure.TagsUpdate()
    End Sub

    Private Sub UpdateAllTagCommentsInWorkbookToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateAllTagCommentsInWorkbookToolStripMenuItem.Click
        ' Hides the form before the workbook-wide tag update and does not show it again.
        Me.Hide()
        templateStructure.TagsUpdateWorkbook()
    End Sub

    Private Sub UpdateAllTagsInExamplesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateAllTagsInExamplesToolStripMenuItem.Click
        ' Runs the update over all examples only after a Yes, since it opens every example.
        If MsgBox("This will open all examples And update tag comments.  This will take a few minutes.  Continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ApplicationName) = MsgBoxResult.Yes Then
            Me.Hide()
            templateStructure.TagsUpdateAllExamples()
            MsgBox("done!")
        End If
    End Sub

    Private Sub Button25_Click(sender As Object, e As EventArgs) Handles Button25.Click
        Me.Hide()
        registrationV2.openAccountInBrowser()
    End Sub

    Private Sub ServerSettingsLogToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ServerSettingsLogToolStripMenuItem.Click
        ' Errors are skipped, so a failure opening the log file still lets the server settings log
        ' show, and the reverse.
        On Error Resume Next
        Tools.logs.OpenLogByName("serverSettings", False)
        Dim so As New zServerSettings
        so.LogShow(False)
        so = Nothing
    End Sub

    Private Sub A43_Leave(sender As Object, e As EventArgs) Handles A43.Leave
        bomLoookup(A43)
    End Sub

    ''' <summary>
    ''' A comma-separated list for DisplayList. The first entry is "1BOM Line Type", then codes
    ''' alternate with their names: CO and Component, SB and Subassembly, and so on up to OD and
    ''' OpDoc.
    ''' </summary>
    Private Const BOMtypes As String = "1BOM Line Type" & ",CO,Component,SB,Subassembly,CC,CompComment,CS,CompCommentShow,CD,CompDoc,OP,Operation,OC,OpComment,OS,OpCommentShow,OD,OpDoc"
    ''' <summary>
    ''' Hides the form, shows the BOM type list seeded with the field's text, and writes the chosen
    ''' value back into the field. Any exception is ignored.
    ''' </summary>
    Sub bomLoookup(field As TextBox)
        Try
            Dim testinp As String = field.Text

            Me.Hide()
            Dim lookupArr As String = BOMtypes
            Dim lu As New zLookupCommonCode
            ' A trailing ", " is added to the list before it is passed in.
            Dim newContraTxt As String = lu.DisplayList(lookupArr & ", ", testinp, True, False)
            ' An empty result clears the field instead of keeping the typed text.
            If newContraTxt <> "" Then
                field.Text = newContraTxt
            Else
                field.Text = ""
            End If
            MyBase.Show()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub A46_Leave(sender As Object, e As EventArgs) Handles A46.Leave
        bomLoookup(A46)
    End Sub

    Private Sub A45_Leave(sender As Object, e As EventArgs) Handles A45.Leave
        bomLoookup(A45)
    End Sub

    Private Sub A47_Leave(sender As Object, e As EventArgs) Handles A47.Leave
        bomLoookup(A47)
    End Sub

    Private Sub A51_Leave(sender As Object, e As EventArgs) Handles A51.Leave
        bomLoookup(A51)
    End Sub

    Private Sub A52_Leave(sender As Object, e As EventArgs) Handles A52.Leave
        bomLoookup(A52)
    End Sub

    Private Sub A53_Leave(sender As Object, e As EventArgs) Handles A53.Leave
        bomLoookup(A53)
    End Sub

    Private Sub A46_TextChanged(sender As Object, e As EventArgs) Handles A46.TextChanged

    End Sub

    ''' <summary>
    ''' Same location lookup as InpStockLocation_Leave, applied to A49.
    ''' </summary>
    Private Sub A49_Leave(sender As Object, e As EventArgs) Handles A49.Leave
        Try

            If acc.sysSettings.CompanyName = "" Then Me.Hide()

            Dim code As String = templateStructControl.GetMultiCompanyCode(0)
            If templateStructControl.connectToAccountsIfNeedBe(code, False) Then

                A49.Text = acc.curDB.stock.lookup.location.SearchForTyedSoFar(False, A49.Text, "Search for Location", True, 150, False)

            End If

            If Not Me.Visible Then MyBase.Show()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button26_Click(sender As Object, e As EventArgs) Handles Button26.Click

    End Sub

    ''' <summary>
    ''' Same connect-then-search path, but it searches write-off categories and passes only three
    ''' arguments.
    ''' </summary>
    Private Sub InpWOcategory_Leave(sender As Object, e As EventArgs) Handles InpWOcategory.Leave
        Try

            If acc.sysSettings.CompanyName = "" Then Me.Hide()

            Dim code As String = templateStructControl.GetMultiCompanyCode(0)
            If templateStructControl.connectToAccountsIfNeedBe(code, False) Then

                InpWOcategory.Text = acc.curDB.stock.lookup.adjWOcategories.SearchForTyedSoFar(False, InpWOcategory.Text, "Search for Write Off Category")

            End If

            If Not Me.Visible Then MyBase.Show()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button27_Click(sender As Object, e As EventArgs) Handles Button27.Click
        doHelp("Sage200stkBin")
    End Sub

    Private Sub Button28_Click(sender As Object, e As EventArgs)
        doHelp("Sage200TransReceipt")
    End Sub

    Private Sub GroupBox34_Enter(sender As Object, e As EventArgs)

    End Sub

    Private Sub txtA6_TextChanged(sender As Object, e As EventArgs) Handles txtA6.TextChanged

    End Sub

    Private Sub Button90_Click_1(sender As Object, e As EventArgs) Handles Button90.Click
        On Error Resume Next
        Dim ms As New zmsSQLconnectClass
        ' Asks for the database login only after a Yes. The credentials dialog is owned by this
        ' form, and UpdateMSSQLtxt then refreshes the displayed connection details.
        If MsgBox("For efficiency reasons, when extracting Customer/Supplier CONTACTS and CONTACT ROLES, PostTrans needs To login To the Sage Line 200 MS SQL Server.  It only uses this connection for READ ONLY access to extract this data.  Otherwise not needed and these fields will be ignored." & vbCrLf & vbCrLf & "Continue to provide MS SQL log in details?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ApplicationName) = MsgBoxResult.Yes Then
            ms.GetUserNameAndPassFromUser(Me)
            UpdateMSSQLtxt()
        End If
    End Sub

    Private Sub Label21_Click(sender As Object, e As EventArgs) Handles Label21.Click

    End Sub

    Private Sub txtSmallHelp_Click(sender As Object, e As EventArgs) Handles txtSmallHelp.Click

    End Sub

    Private Sub txtModeNoCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles txtModeNoCombo.SelectedIndexChanged
        ' A zfileImport instance is made only to use its mode helper, which sets Label11 from the
        ' combo's current selection.
        Dim r As New zfileImport
        r.mode.SetOptionLabel(txtModeNoCombo, Label11)
        r = Nothing
    End Sub

    Private Sub PushUpgradeToOtherUsersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PushUpgradeToOtherUsersToolStripMenuItem.Click

        ' After a Yes, pushes the files to the common folder first, then clears the newer-version
        ' flag, then closes the form.
        If MsgBox("Push new version to Repository Directory for other users to upgrade to next time they open Excel?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then
            installation.pushUpdatesToCommonFolder()
            installation.thisIsNewerVersionReset()
            Me.Close()
        End If

    End Sub

    Private Sub txtRegistration_Click(sender As Object, e As EventArgs) Handles txtRegistration.Click

    End Sub

    Private Sub Button28_Click_1(sender As Object, e As EventArgs) Handles Button28.Click
        ' Same license reset as the Reset License menu item.
        deleteLiense()
    End Sub

    ''' <summary>
    ''' After a Yes, deletes each *.DAT file in settings.NetWorkDirectory and blanks the stored
    ''' AccID value. Under On Error Resume Next, a failing step is skipped and the remaining steps
    ''' still run.
    ''' </summary>
    Sub deleteLiense()
        On Error Resume Next
        Dim answer As MsgBoxResult = MsgBox("Delete License details?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "License")
        If answer = MsgBoxResult.Yes Then
            Dim xF As String
            For Each xF In System.IO.Directory.GetFiles(settings.NetWorkDirectory, "*.DAT")
                System.IO.File.Delete(xF)
            Next
            Tools.Registry.SaveLocalUser("Software\Gardetia\Settings\UserPass", "AccID", "")
            MsgBox("Please restart excel", MsgBoxStyle.Information, "License")
        End If
    End Sub

    Private Sub Button29_Click(sender As Object, e As EventArgs) Handles Button29.Click
        ' Opens both the network and the local working directories; a failure on the first still
        ' lets the second open.
        On Error Resume Next
        Tools.file.OpenDocument(settings.NetWorkDirectory)
        Tools.file.OpenDocument(settings.LocalWokingDirectory)
    End Sub

    Private Sub ClearCachedDataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearCachedDataToolStripMenuItem.Click
        ' Clears all cached account data held by acc.
        acc.ResetAllCache()
        MsgBox("Cached Data cleared.")
    End Sub

    Private Sub ResetLicenseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetLicenseToolStripMenuItem.Click
        deleteLiense()
    End Sub

    Private Sub AnalysisCodesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AnalysisCodesToolStripMenuItem.Click

        ' The company code comes from GetMultiCompanyCode(20). Nothing happens unless
        ' openCompanyAndReg succeeds for that code.
        Dim companyCode As String = templateStructControl.GetMultiCompanyCode(20)
        If templateStructControl.openCompanyAndReg(companyCode) Then

            Dim con As New StringBuilder
            Me.Hide()
            ' GetDefinitions appends the analysis code definitions to con. The form stays hidden
            ' after this.
            acc.curDB.analysisCode.GetDefinitions(con)

            ' The clipboard is cleared and filled only when at least one character was produced,
            ' so an empty result leaves the clipboard unchanged and shows no message.
            If con.Length > 0 Then
                Clipboard.Clear()
                Clipboard.SetText(con.ToString)
                MsgBox("The Analysis codes for " & acc.CurrentOLECode & " - " & acc.curDB.CompanyList_Name & " are on the clipboard." & vbCrLf & vbCrLf & "Please paste into your favorite Text editor or Word Processor")

            End If

        End If
    End Sub

    Private Sub CheckForUpdatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheckForUpdatesToolStripMenuItem.Click
        ' Hides the form before the update check and does not show it again.
        Me.Hide()
        windowManager.CheckForUpdates()
    End Sub

    Private Sub Button21_Click(sender As Object, e As EventArgs) Handles Button21.Click
        Tools.Registry.SaveLocalUser("Software\" & settings.settingsInRegistery & "\Settings", "debug", 0)
        MsgBox("You must restart excel for this change to take affect.")
    End Sub

    Private Sub Button22_Click(sender As Object, e As EventArgs) Handles Button22.Click
        On Error Resume Next
        ' Opens the debug log; any error is skipped.
        Tools.logs.OpenLogByName("debugLog", True)

    End Sub

End Class
