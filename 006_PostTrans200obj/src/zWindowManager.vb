' Manages the add-in's Windows Forms dialogs and tool windows for Excel and tracks the shared
' state they use. Status, setup, help, tags and lookup forms are each held in a field and are
' created, shown, hidden or disposed on demand. Most windows are placed relative to the Excel
' window using the position and size that Globals.excelHelper reports. A "Cancel All" answer from
' the summary dialog sets a flag that frmStatusIsStop reports until frmStatusShow starts a new
' run. Ribbon-related calls are forwarded late-bound to the add-in module object, so
' SetHandleToAddinModule has to be called before any of them.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class zWindowManager

    ''' <summary>
    ''' Late-bound because it is declared As Object, so member calls are resolved at run time and
    ''' fail if SetHandleToAddinModule has not yet supplied it.
    ''' </summary>
    Private addinModule As Object

    ''' <summary>
    ''' Set when the summary dialog returns "CANCELAll" and cleared by frmStatusShow, so one Cancel
    ''' All stops the rest of the current run only.
    ''' </summary>
    Private cancelAll As Boolean = False


    ''' <summary>
    ''' Shared by showfrmNoTagsInCellA1 and frmNoTagsInCellA1endShow, and read by ALLClose and
    ''' AllHide to decide whether to hide frmNoTagsInCellA1.
    ''' </summary>
    Private frmNoTagsInCellA1IsShowen As Boolean = False
    Private frmNoTagsInCellA1 As New frmNoTagsInCellA1

    Private frmStatus As frmStatus

    Private taskPane As frmTagsWindow
    Public frmStatusUpdateEvery As Long = 9

    Private frmNoTagsInCellA1end As frmNoTagsInCellA1end
    Public frmTagsWindowsIsVisible As Boolean = False

    ''' <summary>
    ''' GetAsyncKeyState returns a Short whose bits report the key's state; IsEnterPressed treats
    ''' any nonzero value as True.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function GetAsyncKeyState(ByVal vKey As Keys) As Short
    End Function

    ''' <summary>
    ''' Mutable options passed to frmSummaryDisplay; grossAmnountForAdjustment is also written back
    ''' after the dialog closes, so callers read the adjusted value from the same instance.
    ''' </summary>
    Public Class SummaryDisplayOptionsClass
        Public ErrorText As String = ""
        Public HideCancelALLBut As Boolean = False
        Public hideCancelAndAgainTick As Boolean = False
        Public ProceedButtonText As String = "Post Transaction"
        Public InpDontShowAgain As Boolean = True
        Public grossAmnountForAdjustment As Double = 0

    End Class


    ''' <summary>
    ''' Ensures a live tags window exists before enabling its timer, so this works even if the
    ''' window was never shown or was closed.
    ''' </summary>
    Public Sub TurnOnTimer()
        checkRefanceToTaskPain()
        taskPane.Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' A form closed by the user becomes disposed, so both the Nothing and IsDisposed cases are
    ''' replaced with a fresh instance.
    ''' </summary>
    Public Sub checkRefanceToTaskPain()
        If IsNothing(taskPane) Then taskPane = New frmTagsWindow
        If taskPane.IsDisposed Then taskPane = New frmTagsWindow
    End Sub


    ''' <summary>
    ''' Because DoMove is set True just before it is tested, the pane is repositioned on every show,
    ''' not only the first.
    ''' </summary>
    Public Sub showTagsWindows(VisibleState As Boolean)
        Static DoMove As Boolean = True
        checkRefanceToTaskPain()

        If VisibleState Then
            With taskPane
                .Width = 209
                .Height = 658

                DoMove = True
                If DoMove Then
                    Dim myleft As Integer
                    Dim mytop As Integer
                    Dim myWidthOuter As Long
                    Dim mHeightOuter As Long


                    ' The pane is placed beside the Excel window: its left is the reported left
                    ' plus the outer-width value, and its top is the reported top plus 20.
                    Globals.excelHelper.ExcelGetPosAndSize(myleft, mytop, mHeightOuter, myWidthOuter)

                    myleft += myWidthOuter
                    mytop += 20

                    .Location = New System.Drawing.Point(myleft, mytop)

                    DoMove = False
                End If
                .inpSearch.Text = ""
                ' The form is shown before it is populated, then Timer3 is started once the list
                ' and current-cell details are filled.
                .Show()
                .populateWithTags()
                .updateCurrentCellProp()
                frmTagsWindowsIsVisible = True
                .Timer3.Enabled = True
            End With
        Else
            taskPane.Hide()
            frmTagsWindowsIsVisible = False
        End If

    End Sub

    ''' <summary>
    ''' Exceptions are swallowed so a failure in the tags window cannot escape from the
    ''' cell-selection handler that calls this.
    ''' </summary>
    Public Sub frmTagsWindowsRefreshMeWhenCellChanges(selection As Excel.Range)
        Try
            If Not IsNothing(taskPane) Then
                taskPane.RefreshMeWhenCellChanges(selection)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' True whenever GetAsyncKeyState returns nonzero for Enter, since the Short converts to
    ''' Boolean as nonzero = True.
    ''' </summary>
    Public Function IsEnterPressed() As Boolean

        IsEnterPressed = GetAsyncKeyState(Keys.Enter)

    End Function

    Private frmTestLookup As frmTestLookup


    ''' <summary>
    ''' Created and shown only the first time; later calls do nothing while the reference is held,
    ''' even if the form has since been closed.
    ''' </summary>
    Public Sub frmTestLookupShow()
        If IsNothing(frmTestLookup) Then
            frmTestLookup = New frmTestLookup
            frmTestLookup.Show()
        End If
    End Sub

    Public Sub frmTestLookupSetTransactionNo(No As String)
        If Not IsNothing(frmTestLookup) Then
            frmTestLookup.txtTrans2.Text = No
        End If
    End Sub
    Public Sub frmTestLookupSetSopNo(No As String)
        If Not IsNothing(frmTestLookup) Then
            frmTestLookup.txtSOP2.Text = No
        End If
    End Sub


    ''' <summary>
    ''' Disposes the status form and hides and releases the others; showfrmNoTagsInCellA1 recreates
    ''' frmNoTagsInCellA1 later because it checks for Nothing.
    ''' </summary>
    Public Sub ALLClose()
        If Not IsNothing(frmStatus) Then
            frmStatus.Dispose()
            frmStatus = Nothing
        End If

        If Not IsNothing(frmSetupWindow) Then
            If Not IsNothing(frmSetupWindow) Then
                frmSetupWindow.Hide()
            End If
            frmSetupWindow = Nothing
        End If

        If Not IsNothing(frmHelpWindow) Then
            frmHelpWindow.Hide()
            frmHelpWindow = Nothing
        End If

        If frmNoTagsInCellA1IsShowen Then
            frmNoTagsInCellA1IsShowen = False
            frmNoTagsInCellA1.Hide()
            frmNoTagsInCellA1 = Nothing
        End If

        If Not IsNothing(frmTestLookup) Then
            frmTestLookup.Hide()
            frmTestLookup = Nothing
        End If

    End Sub

    ''' <summary>
    ''' On Error Resume Next keeps one failing Hide from stopping the rest. The status and help
    ''' windows are always hidden; setup and no-tags windows only when AtStartOfProcesss is True.
    ''' </summary>
    Public Sub AllHide(AtStartOfProcesss As Boolean)
        On Error Resume Next

        If Not IsNothing(frmStatus) Then
            frmStatus.Hide()
        End If

        If Not IsNothing(frmHelpWindow) Then
            frmHelpWindow.Hide()
        End If

        If AtStartOfProcesss Then
            If Not IsNothing(frmSetupWindow) Then
                frmSetupWindow.Hide()
            End If
            If frmNoTagsInCellA1IsShowen Then
                frmNoTagsInCellA1.Hide()
            End If
        End If

    End Sub


    Public Function frmSummaryDisplayIsDonShowAgain(ImportType) As Boolean

        If Globals.dontShowAgainList.Contains(ImportType) Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns Nothing, which the Boolean return type turns into False regardless of whether the
    ''' entry was removed.
    ''' </summary>
    Public Function frmSummaryDisplayRemoveDontShowAgain(ImportType) As Boolean

        If Globals.dontShowAgainList.Contains(ImportType) Then
            Globals.dontShowAgainList.Remove(ImportType)
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' The same window, its answer given as T.
    ''' </summary>
    Public Function frmSummaryDisplay(Of T)(ImportType As String, DisplayOKButton As Boolean, Title As String, SummaryText As String, options As SummaryDisplayOptionsClass) As T
        ' The String answer is boxed and cast to T, so the result follows CType's conversion rules
        ' for a boxed String.
        Return CType(CObj(frmSummaryDisplay(ImportType, DisplayOKButton, Title, SummaryText, options)), T)
    End Function

    ''' <summary>
    ''' Returns the dialog's RetOK value, or "OK" without showing anything when ImportType is
    ''' non-empty and already in Globals.dontShowAgainList.
    ''' </summary>
    Public Function frmSummaryDisplay(ImportType As String, DisplayOKButton As Boolean, Title As String, SummaryText As String, options As SummaryDisplayOptionsClass) As String


        Dim v As New frmSummary

        frmSummaryDisplay = False

        With v
            .Text = Title
            ' The shared HTML style from settings is prefixed so every summary renders with the
            ' same styling.
            .WebBrowser1.DocumentText = Globals.settings.htmlStyle & SummaryText

            If DisplayOKButton = True Then
                .Button1.Text = "OK"
                .InpDontShowAgain.Visible = False
            Else
                .Button1.Text = options.ProceedButtonText
                .InpDontShowAgain.Visible = options.InpDontShowAgain
            End If

            ' A non-empty ErrorText disables the proceed button and shows the text in Label2, so
            ' the user can only cancel.
            If options.ErrorText <> "" Then
                .Button1.Enabled = False
            Else
                .Button1.Enabled = True
            End If

            If options.ErrorText <> "" Then
                .Label2.Text = options.ErrorText
            Else
                .Label2.Visible = False
            End If

            If options.HideCancelALLBut = True Then
                .Button3.Visible = False
            End If

            ' hideCancelAndAgainTick swaps the proceed and cancel buttons for Button4 alone.
            If options.hideCancelAndAgainTick = True Then
                .Button1.Visible = False
                .Button2.Visible = False
                .Button4.Visible = True
            End If

        End With

        ' A non-empty ImportType always shows the "don't show again" tick, overriding the
        ' visibility set above.
        If ImportType <> "" Then
            v.InpDontShowAgain.Visible = True
            If Globals.dontShowAgainList.Contains(ImportType) Then
                v.Dispose()
                Return "OK"
            End If
        End If

        ' The gross-adjustment controls appear only for a positive amount with no error; the
        ' original amount is kept alongside the working value, and the label text is built from
        ' both by updateGrossAmnountForAdjustmentTxt.
        If (options.grossAmnountForAdjustment > 0) And (options.ErrorText = "") Then

            v.LabelGross.Visible = True
            v.ButtonMinus.Visible = True
            v.ButtonPlus.Visible = True
            v.grossAmnountForAdjustmentTxt = "Adjust VAT to Total Gross of:"

            v.grossAmnountForAdjustment = options.grossAmnountForAdjustment
            v.grossAmnountForAdjustmentOriginalValue = options.grossAmnountForAdjustment

            v.updateGrossAmnountForAdjustmentTxt()

        Else
            v.LabelGross.Visible = False
            v.ButtonMinus.Visible = False
            v.ButtonPlus.Visible = False
        End If


        v.ShowDialog()

        ' Copies the user's adjusted gross back into options under the same condition, e.g. a
        ' passed 120.00 becomes whatever the plus/minus buttons left it at.
        If (options.grossAmnountForAdjustment > 0) And (options.ErrorText = "") Then
            options.grossAmnountForAdjustment = v.grossAmnountForAdjustment
        End If


        ' The tick is read after the modal dialog closes, so a later call with the same ImportType
        ' skips the dialog and returns "OK".
        If ImportType <> "" Then
            If v.InpDontShowAgain.Checked Then
                Globals.dontShowAgainList.Add(ImportType)
            End If
        End If

        ' Remembered in cancelAll so frmStatusIsStop returns True for the remainder of the run.
        If v.RetOK = "CANCELAll" Then
            cancelAll = True
        End If
        frmSummaryDisplay = v.RetOK
        v.Dispose()

    End Function

    Public Sub CheckForUpdates()

        Dim x As New ZalteNo
        ' Passes the local working directory and "/fromPT" to the upgrade manager.
        x.OpenUpgradeManager(Globals.settings.LocalWokingDirectory, "/fromPT")

    End Sub

    ''' <summary>
    ''' Creates the form once and shows it non-modally only when it is not already visible, also
    ''' setting the shared shown flag.
    ''' </summary>
    Public Sub frmNoTagsInCellA1endShow()

        If IsNothing(frmNoTagsInCellA1end) Then
            frmNoTagsInCellA1end = New frmNoTagsInCellA1end()
        End If

        If Not frmNoTagsInCellA1end.Visible Then
            frmNoTagsInCellA1end.Show()
            frmNoTagsInCellA1IsShowen = True
        End If

    End Sub

    Private frmSetupWindow As frmSageSetupWindow

    ''' <summary>
    ''' Modal: after it closes, a non-empty ret_A1Code builds a new sheet for that code. Events are
    ''' re-enabled afterwards through Globals.SetInhibitEvent(False).
    ''' </summary>
    Public Sub showfrmNoTagsInCellA1()

        If IsNothing(frmNoTagsInCellA1) Then
            frmNoTagsInCellA1 = New frmNoTagsInCellA1()
        End If

        If Not frmNoTagsInCellA1.Visible Then

            With frmNoTagsInCellA1
                .StartPosition = FormStartPosition.CenterParent
                .Text = "Select new template type or Example"
                .populateWithData("")
                .ShowDialog()
                If .ret_A1Code <> "" Then
                    Dim x As New zSage200CreateExampleTempalate
                    x.MakeNewSheet(.ret_A1Code)
                End If
            End With

            frmNoTagsInCellA1IsShowen = True

            Globals.SetInhibitEvent(False)
        End If
    End Sub

    ''' <summary>
    ''' Exceptions are swallowed so a setup-window refresh error never escapes from the
    ''' selection-change path.
    ''' </summary>
    Public Sub frmSetupRefreshMeWhenCellChanges(selection As Excel.Range)
        Try
            If Not IsNothing(frmSetupWindow) Then
                frmSetupWindow.RefreshMeWhenCellChanges(selection)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Always discards any previous setup form and builds a freshly populated one without showing
    ''' it.
    ''' </summary>
    Public Sub SetupWindowCreateNew()
        'make sure is a blank at the strt
        frmSetupWindow = Nothing
        If IsNothing(frmSetupWindow) Then frmSetupWindow = New frmSageSetupWindow()

        With frmSetupWindow
            .populateWithData()
        End With

    End Sub

    ' used fot testing only
    Public Sub showSetupWindow(ShowAsDialogue As Boolean)
        Dim typ As Object

        ' Loads the template structure first, if needed, so the setup form has data to populate
        ' from.
        Globals.templateStructControl.LoadStructure(zStructureControl.loadTypes.loadStructureIfNeeedBe)


        typ = Globals.settings.overideAccountsAppID()

        ' The setup window is shown only when the overriding accounts app ID is "200"; any other
        ' value does nothing.
        If typ = "200" Then
            If Not IsNothing(frmSetupWindow) Then
                If frmSetupWindow.Visible Then
                    Exit Sub
                End If
            End If

            'make sure is a blank at the strt
            frmSetupWindow = Nothing
            frmSetupWindow = New frmSageSetupWindow()

            If frmSetupWindow.Visible Then
                Exit Sub
            End If

            Dim myleft As Long
            Dim mytop As Long
            Dim myWidthOuter As Long
            Dim mHeightOuter As Long


            Globals.excelHelper.ExcelGetPosAndSize(myleft, mytop, mHeightOuter, myWidthOuter)
            Debug.Print("x=" & myleft & " y=" & mytop & " h=" & mHeightOuter & " w=" & myWidthOuter)

            'popup in centre of window
            With frmSetupWindow


                .StartPosition = FormStartPosition.Manual

                ' The left edge is the Excel left plus half its width, while the top centres the
                ' form vertically, clamped to at least 150. For example, top 0, height 400 and
                ' form height 400 gives 0, which becomes 150.
                Dim newLeft As Long = CLng(myleft + (myWidthOuter / 2))
                Dim newTop As Long = CLng(mytop + (mHeightOuter / 2) - (.Height / 2))

                .Left = newLeft
                If newTop < 150 Then
                    newTop = 150
                End If
                .Top = newTop
                Debug.Print("x=" & newLeft & " y=" & newTop)

                .Text = "System Setup : " & Globals.ApplicationName

                .populateWithData()
                ' As a dialog, Button2 is disabled and the call blocks until the form closes;
                ' otherwise it shows non-modally and returns.
                If ShowAsDialogue Then
                    .Button2.Enabled = False

                    .ShowDialog()
                Else
                    .Show()
                End If
            End With

        End If

    End Sub

    Private frmHelpWindow As frmHelp

    ''' <summary>
    ''' Does nothing if help is already visible; otherwise it clears the search, populates, starts
    ''' Timer1 and shows the help modally.
    ''' </summary>
    Public Sub showHelpWindow()

        If IsNothing(frmHelpWindow) Then frmHelpWindow = New frmHelp

        'is this form active
        If frmHelpWindow.Visible Then
            Exit Sub
        End If

        With frmHelpWindow
            .Text = "Help "
            .inpSearch.Text = ""
            .populateWithData()
            .Timer1.Enabled = True
            .ShowDialog()

        End With

    End Sub

    ''' <summary>
    ''' Hides without disposing, so frmStatusTempShowAgain can show the same form with its text
    ''' intact.
    ''' </summary>
    Public Sub frmStatusTempHide()
        If Not IsNothing(frmStatus) Then
            frmStatus.Hide()
        End If
    End Sub
    Public Sub frmStatusTempShowAgain()
        If Not IsNothing(frmStatus) Then
            frmStatus.Show()
        End If
    End Sub

    ''' <summary>
    ''' Starts a new progress run: clears cancelAll, disposes any old status form and creates a new
    ''' one 100 pixels right of and below Excel's reported top-left, with StopFlg cleared.
    ''' </summary>
    Public Sub frmStatusShow(Caption)
        Dim myleft As Long
        Dim mytop As Long
        Dim mWidthOuter As Long
        Dim mHeightOuter As Long

        cancelAll = False
        If Not IsNothing(frmStatus) Then frmStatus.Dispose()
        frmStatus = New frmStatus

        Globals.excelHelper.ExcelGetPosAndSize(myleft, mytop, mWidthOuter, mHeightOuter)


        With frmStatus
            ' probably need to check it fots (evwn if crop the bottom half)  given scrren
            .Top = mytop + 100
            .Left = myleft + 100

            .Text = Caption
            .StopFlg = False
            .txtLable1.Text = ""
            .txtLable2.Text = ""
            .Show()
        End With


    End Sub

    ''' <summary>
    ''' On Error Resume Next lets this run even if the form was already disposed, and the field is
    ''' always cleared afterwards.
    ''' </summary>
    Public Sub frmStatusClose()
        On Error Resume Next
        If Not IsNothing(frmStatus) Then
            frmStatus.Hide()
            frmStatus.Dispose()
        End If
        frmStatus = Nothing
    End Sub

    ''' <summary>
    ''' Joins caption and both labels with a trailing pipe, e.g. "Posting|Row 5|Saved|"; returns ""
    ''' when no status form exists.
    ''' </summary>
    Public Function frmStatusGetTxt() As String
        If Not IsNothing(frmStatus) Then
            frmStatusGetTxt = frmStatus.Text & "|" & frmStatus.txtLable1.Text & "|" & frmStatus.txtLable2.Text & "|"
        Else
            frmStatusGetTxt = ""

        End If

    End Function

    ''' <summary>
    ''' An empty t1 or t2 leaves that label unchanged; Refresh repaints immediately during long
    ''' loops. oneMinTock runs on every call, even with no status form.
    ''' </summary>
    Public Sub frmStatusUpdate(t1 As String, t2 As String)
        On Error Resume Next
        If Not IsNothing(frmStatus) Then

            With frmStatus
                If t1 <> "" Then .txtLable1.Text = t1
                If t2 <> "" Then .txtLable2.Text = t2
                .Refresh()
            End With

        End If

        Globals.templateStructControl.oneMinTock()
    End Sub

    ''' <summary>
    ''' DoEvents lets a pending Stop click be processed before StopFlg is read. Either that flag or
    ''' a prior Cancel All makes this return True.
    ''' </summary>
    Public Function frmStatusIsStop() As Boolean
        frmStatusIsStop = False
        Application.DoEvents()
        If Not IsNothing(frmStatus) Then frmStatusIsStop = frmStatus.StopFlg
        If cancelAll Then frmStatusIsStop = True

    End Function

    ''' <summary>
    ''' Returns the dialog's retOK string, with "#CANCEL" meaning cancelled, and reports the
    ''' resize-columns tick through the ByRef argument.
    ''' </summary>
    Public Function ExtractAskAddData(ByRef CheckResizeCols As Boolean) As String
        Dim v As New frmExtractQuestion
        Dim myleft As Long
        Dim mytop As Long
        Dim mWidthOuter As Long
        Dim mHeightOuter As Long
        ' Static across calls: holds the current-A1 value from the last non-cancelled extract, and
        ' Button2 is enabled only when the current value still matches it.
        Static ForSheetName As String = ""

        ExtractAskAddData = False

        Globals.excelHelper.ExcelGetPosAndSize(myleft, mytop, mWidthOuter, mHeightOuter)

        v.Label1.Text = Globals.templateStructure.filterDefinitions.GetWhereText

        With v
            .Text = "Extract Data"

            If Not (ForSheetName = Globals.templateStructControl.GetCurrentAlCell) Then
                .Button2.Enabled = False
            Else
                .Button2.Enabled = True
            End If


            .ShowDialog()
            ExtractAskAddData = .retOK
            CheckResizeCols = .CheckResizeCols.Checked

            If .retOK <> "#CANCEL" Then
                ForSheetName = Globals.templateStructControl.GetCurrentAlCell
            End If

        End With

    End Function
    Public Sub showFindWindow()
        Dim v As New frmFindWindow
        v.ShowDialog()
        v = Nothing

    End Sub
    'open the template to paste it back
    '=================================
    Public Sub OpenExample(openFilename As String, SheetName As String)
        ' Delegates opening to Globals.message as an "OpenExample" command with the file and sheet
        ' names.
        Globals.message.sendCommand("OpenExample", openFilename, SheetName, "", "")
    End Sub

    'opens an example template by its ID
    '----------------------
    Public Sub OpenExample(ID As Long)
        Dim mFilenamerelative As String = ""
        Dim mXmlFilePath As String = Globals.settings.LocalTagsDirectory & "\AExamples.xml"
        Dim mXMLTopNode As String = "zzzExportExamples"
        Dim mXMLWhereVal As Long = 0
        Dim xmlDoc As XmlDocument
        Dim nodelist As XmlNodeList

        xmlDoc = New XmlDocument
        xmlDoc.Load(mXmlFilePath)

        nodelist = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & mXMLTopNode)

        Dim mURL As String = ""
        Dim mTagTyp As String = ""
        Dim mTagTxt As String = ""

        ' The loop does not stop at a match, so the last node with this ID and a non-empty
        ' Filename wins.
        For Each v As XmlNode In nodelist
            Dim mID As Long = Val(v.SelectSingleNode("ID").InnerText)
            If mID = ID Then
                Dim mFL As String = v.SelectSingleNode("Filename").InnerText
                If mFL <> "" Then
                    mFilenamerelative = mFL
                End If

            End If


        Next

        Dim FileName As String
        FileName = Globals.settings.NetWorkDirectory_Examples & "\" & mFilenamerelative

        Try
            ' Check to see if the file exists.
            If My.Computer.FileSystem.FileExists(FileName) Then
                OpenExample(mFilenamerelative, "")
            Else
                MsgBox("Cannot find " & FileName & " to open", MsgBoxStyle.Critical, Globals.ApplicationName)
            End If
        Catch ex As Exception
            MsgBox("Cannot open " & FileName & " in Excel", MsgBoxStyle.Critical, Globals.ApplicationName)
        End Try

    End Sub

    Public Sub SetIsPOSTTRANSsheet()
        addinModule.IsPOSTTRANSsheet = True
    End Sub

    Public Sub ShowHideSetupButton()
        addinModule.ShowHideSetupButton()
    End Sub

    Public Sub ActivatePostTransTab()
        addinModule.ActivatePostTransTab()

    End Sub

    Public Sub showFileFindButton(state)
        addinModule.showFileFindButton(state)
    End Sub

    Public Sub showFileImportButton(state)
        addinModule.showFileImportButton(state)
    End Sub

    Public Sub CommandPostTransaction()
        addinModule.ButtonImport()
    End Sub


    ''' <summary>
    ''' Must be called before SetIsPOSTTRANSsheet, ShowHideSetupButton and the other forwarding
    ''' methods, which all dereference this object.
    ''' </summary>
    Public Sub SetHandleToAddinModule(_addinModule As Object)
        addinModule = _addinModule
    End Sub


    ''' <summary>
    ''' Finds the node in AHelpInSettings.xml whose TagTxt equals Tag and opens its URLtxt in the
    ''' browser.
    ''' </summary>
    Public Sub DoHelpInSettings(Tag As String)

        Dim mXmlFilePath As String = Globals.settings.LocalTagsDirectory & "\AHelpInSettings.xml"
        Dim mXMLTopNode As String = "zzzHelpInSettings"
        Dim mXMLWhereVal As Long = 0
        Dim xmlDoc As XmlDocument
        Dim nodelist As XmlNodeList

        xmlDoc = New XmlDocument
        xmlDoc.Load(mXmlFilePath)

        nodelist = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & mXMLTopNode)

        Dim mURL As String = ""
        Dim mTagTyp As String = ""
        Dim mTagTxt As String = ""

        For Each v As XmlNode In nodelist

            Dim mTagTxt0 As String = v.SelectSingleNode("TagTxt").InnerText

            If mTagTxt0 = Tag Then
                ' If opening a URL throws, the error is ignored and the loop moves on to any later
                ' node with the same tag; the first successful open ends the loop.
                Try
                    Globals.Tools.Internet.OpenURLInBrowser(v.SelectSingleNode("URLtxt").InnerText)
                    Exit For
                Catch ex As Exception

                End Try
            End If

        Next
    End Sub

End Class
