' Connects the setup window's controls to settings stored in the workbook, and handles the
' window's buttons and menu items. mapSetting, mapCheckedList and mapA1CheckedList each work in
' two directions, chosen by the shared SaveFlg: when it is set they write control values to
' sheetSettings or a1SheetSettings, otherwise they load stored values, or defaults when FirstTime
' is set, into the controls. Cursor-path recording depends on the frmSetupTrackCellMovement and
' frmSetupTrackColumnMovement flags. Button39 and Button62 switch them on,
' RefreshMeWhenCellChanges reads them on each cell change, and StopRecord and closeForm clear
' them. Tab changes rewrite the two help boxes, and the other handlers open help topics, pickers,
' company selection or log files.
Partial Public Class frmSageSetupWindow
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets the direction of every mapping call: True writes control values to storage, False reads
    ''' storage into the controls.
    ''' </summary>
    Private SaveFlg As Boolean
#Region "mapSetting - General Subs  - Cases Begin and End"


    ''' <summary>
    ''' Highest column number found among cell and column references during a save. mapSetting only
    ''' ever replaces it with a larger value, so it holds the maximum across every setting mapped
    ''' while saving.
    ''' </summary>
    Private RightMostCol As Long
    ''' <summary>
    ''' Text is ByRef so one call serves both directions. On load it receives the stored or default
    ''' value, and on save its current value is written under Ref with Desc and datatype.
    ''' </summary>
    Public Sub mapSetting(Ref As String, Desc As String, DefaultValue As Object, ByRef Text As Object, datatype As zSheetSettings.dataType, Tab As TabPage)
        ' Records the setting being mapped before any storage call runs.
        LastErrorPosition2 = "mapSetting : Get/Set " & Ref & " " & Desc
        If SaveFlg Then
            ' once saving we can count correctly
            Select Case datatype
                Case zSheetSettings.dataType.CellRef, zSheetSettings.dataType.ColRef, zSheetSettings.dataType.CellRefDate
                    Dim ColI As String = Tools.Text.ExtractLetters(Text, 0, 0, 0)
                    ' A reference with no letters, such as an empty box, leaves RightMostCol as it
                    ' was.
                    If ColI <> "" Then
                        ' The letters are turned into a column number so columns compare
                        ' numerically, e.g. a reference whose column converts to 30 replaces a
                        ' RightMostCol of 12, while one converting to 5 does not.
                        Dim j As Long = excelHelper.FuncGetColNoFromLetter(ColI)
                        If j > RightMostCol Then
                            RightMostCol = j
                        End If
                    End If
            End Select

            sheetSettings.SettingSaveToSheet(Ref, Text, Desc, datatype)
        Else
            ' On first use the defaults are applied and storage is not read at all.
            If FirstTime Then
                If datatype = zSheetSettings.dataType.CheckBox Then
                    Text = False
                    ' Any default whose upper-cased text starts with T gives True, so "true",
                    ' "TRUE" and a Boolean True (which converts to "TRUE") all tick the box, while
                    ' "False" or an empty default leaves it unticked.
                    If UCase(DefaultValue) Like "T*" Then
                        Text = True
                    Else
                    End If
                Else
                    Text = DefaultValue
                End If
            Else
                ' The stored value is read as raw text, so non-checkbox types receive exactly what
                ' is in the sheet, and check boxes are interpreted below.
                Text = sheetSettings.GetSettingByRangeNoConversion(Ref)
                If datatype = zSheetSettings.dataType.CheckBox Then
                    ' An empty stored check-box value falls back to the default, using the same
                    ' leading-T rule as first-time loading.
                    If Text = "" Then
                        Text = False
                        If UCase(DefaultValue) Like "T*" Then
                            Text = True
                        Else
                        End If
                    Else
                        ' Otherwise the stored text decides by its first letter, e.g. "True" gives
                        ' True, and "FALSE", "0" or "Yes" give False.
                        If UCase(Text) Like "T*" Then
                            Text = True
                        Else
                            Text = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region
#Region "mapA1CheckedList - Case Begin and End"

    ''' <summary>
    ''' Index is this item's position in the list. It is passed ByRef and advanced by one on every
    ''' call, so callers must map items in the same order when loading and saving; otherwise each
    ''' saved check state is written under another item's Ref.
    ''' </summary>
    Public Function mapCheckedList(Ref As String, Desc As String, CheckedList As Object, ByRef Index As Long, DefaultValue As Boolean) As Boolean

        LastErrorPosition2 = "mapCheckedList : " & Ref & " " & Desc

        Dim response As Boolean = False

        If SaveFlg Then
            ' CheckState value 1 is Checked, so an indeterminate item (value 2) is saved as False.
            If CheckedList.GetItemCheckState(Index) = 1 Then
                sheetSettings.SettingSaveToSheet(Ref, True, Desc, zSheetSettings.dataType.CheckBox)
            Else
                sheetSettings.SettingSaveToSheet(Ref, False, Desc, zSheetSettings.dataType.CheckBox)
            End If
        Else
            If FirstTime Then
                ' Loading appends a new item on each call, so Index matches the list position only
                ' when the list starts empty.
                CheckedList.Items.Add(Desc, DefaultValue)
            Else
                ' Only a stored value equal to "TRUE" loads as ticked. Anything else, empty
                ' included, loads unticked, and DefaultValue is not used after the first time.
                If sheetSettings.GetSettingByRangeNoConversion(Ref) = "TRUE" Then
                    CheckedList.Items.Add(Desc, True)
                Else
                    CheckedList.Items.Add(Desc, False)
                End If
            End If
        End If
        ' Index advances on both the save and the load path, keeping the counter in step whichever
        ' direction runs.
        Index += 1
        Return response
    End Function

#End Region

    ''' <summary>
    ''' Follows the same Index contract as mapCheckedList but uses the a1SheetSettings store by
    ''' numeric ID with the a1boolean type. There is no first-time branch, so loading always reads
    ''' the stored value.
    ''' </summary>
    Public Function mapA1CheckedList(ID As Long, Desc As String, CheckedList As Object, ByRef Index As Long) As Boolean

        LastErrorPosition2 = "mapA1CheckedList : " & ID & " " & Desc

        Dim response As Boolean = False

        If SaveFlg Then
            If CheckedList.GetItemCheckState(Index) = 1 Then
                a1SheetSettings.SetSettingA1(ID, True, zA1SheetSettings.a1DataTypes.a1boolean, False)
            Else
                a1SheetSettings.SetSettingA1(ID, False, zA1SheetSettings.a1DataTypes.a1boolean, False)
            End If
        Else
            Dim Text As String = a1SheetSettings.GetSettingA1(ID, zA1SheetSettings.a1DataTypes.a1boolean, False)
            ' Only the first character is tested, so any value starting with T or t ticks the
            ' item, and an empty value leaves it unticked.
            If UCase(Strings.Left(Text, 1)) Like "T*" Then
                CheckedList.Items.Add(Desc, True)
            Else
                CheckedList.Items.Add(Desc, False)
            End If
        End If
        Index += 1
        Return response
    End Function

    ''' <summary>
    ''' ID is the outer tab index, and ID2 is the inner tab index, which is only used for outer tabs
    ''' 3 and 4. An unlisted pair blanks both boxes, e.g. (4, 2). The pairs (3, 2) and (3, 3) set
    ''' only the first box and blank the second.
    ''' </summary>
    Public Sub updatetxtHelp(ID As Long, Optional ID2 As Long = -1)

        Dim s1 As String = ""
        Dim s2 As String = ""

        Select Case ID
            Case 0 ' general
                s1 = "Working Dir:" & settings.LocalWokingDirectory
                s2 = ""
            Case 1 ' transaction
                s1 = "This tab allows you to set various options on the Transaction Header/Line and the confirmation windows displayed before posting transaction"
                s2 = "These settings are stored in sheet, thus unique to sheet"
            Case 2 ' cursor path
                s1 = "This tab allows you to set the cursor path in the sheet.  Simple press record and move the cursor with mose to set path."
                s2 = "These settings are stored in sheet, thus unique to sheet"
            Case 3 ' sage 200
                Select Case ID2
                    Case 0 'Cursor
                        s1 = "This tab allows you to set cursor path, or order of cells, as the user enters data in a Transaction Header, and Transaction lines."
                        s2 = "These settings are stored in sheet, thus unique to sheet"
                    Case 1 'Lookup
                        s1 = "This tab allows you switch on Address Lookup when entering Customer, Supplier or Delivery Address in Transaction"
                        s2 = "This key is stored globally for you installation. Switches in sheet"
                    Case 2
                        s1 = "This tab allows define cells to be updated with account information after entering an account code."
                    Case 3
                        s1 = "This tab allows define columns to be updated with stock information after selecting a stock code."
                End Select
            Case 4
                Select Case ID2
                    Case 0 ' prints
                        s1 = "This tab allows you to printing options in PRO version of PostTrans."
                        s2 = "Tick Options are stores in sheet, Email text in Workbook"
                    Case 1 ' Windows
                        s1 = "This tab allows you to printing options in PRO version of PostTrans."
                        s2 = "This key is stored globally for you installation. Switches in sheet"
                    Case 2 'errors
                End Select
            Case 5
                s1 = "This tab allows you to import file into PostTrans Template, and rename after sucessful import. "
                s2 = "PRO Version - These settings are stored in sheet, thus unique to sheet"
            Case Else
        End Select

        txtSmallHelp.Text = s1
        txtSmallHelp2.Text = s2
    End Sub

    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged

        ' Both tab handlers pass both indexes, so changing either tab control rebuilds the help
        ' text from the current pair.
        updatetxtHelp(TabControl1.SelectedIndex, TabControl2.SelectedIndex)

    End Sub

    Private Sub TabControl2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl2.SelectedIndexChanged

        updatetxtHelp(TabControl1.SelectedIndex, TabControl2.SelectedIndex)

    End Sub

    ''' <summary>
    ''' Branches on AccountsAppID. For "DB", txtA1 changes only when changeDataFile returns text, so
    ''' a cancelled choice keeps the old value. For "50" and "200", the three boxes take whatever
    ''' comes back, empty strings included.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Try
            Select Case settings.AccountsAppID
                Case "DB" ' ACCESS
                    Dim td As New zTestDatabase
                    Dim s As String = td.changeDataFile

                    If s <> "" Then
                        txtA1.Text = s
                    End If
                    td = Nothing

                Case "50"
                    Dim SageDB As String = ""
                    Dim SageCompany As String = ""
                    Dim Path As String = ""
                    Dim ReadOnlyFlg As Boolean = False
                    ' The window is hidden while company selection is open and shown again once
                    ' the call returns.
                    Me.Hide()
                    acc.ShowCompanySelection(SageCompany, SageDB, Path, ReadOnlyFlg)
                    Me.Show()
                    txtA1.Text = SageCompany
                    txtA13.Text = Path
                    txtA14.Text = SageDB

                Case "200"
                    Dim SageDB As String = ""
                    Dim SageCompany As String = ""
                    Dim Path As String = ""
                    Dim ReadOnlyFlg As Boolean = False
                    Me.Hide()
                    acc.ShowCompanySelection(SageCompany, SageDB, Path, ReadOnlyFlg)
                    Me.Show()
                    txtA1.Text = SageCompany
                    txtA13.Text = Path
                    txtA14.Text = SageDB
                    ' Only the "200" branch writes the choice to the sheet straight away, under
                    ' the refs A1, A13 and A14 that match the three boxes.
                    sheetSettings.SettingSaveToSheet("A1", SageCompany)
                    sheetSettings.SettingSaveToSheet("A13", Path)
                    sheetSettings.SettingSaveToSheet("A14", SageDB)


            End Select
        Catch ex As Exception
            ' Showing the window again here stops a failure during company selection from leaving
            ' the form hidden.
            Me.Show()
            MsgBox(ex.Message, vbExclamation, ApplicationName)
        End Try

    End Sub

    Private Sub Button90_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button85_Click(sender As Object, e As EventArgs) Handles Button85.Click
        ' The window is hidden before the update check runs.
        Me.Hide()
        windowManager.CheckForUpdates()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        ' A wait cursor is shown during the registration check. The licence text is then rebuilt
        ' without a message box, and the lock and upgrade menu items are refreshed.
        Me.Cursor = Cursors.WaitCursor

        registration.IsRegisteredSetupButton(True)

        doRegText(False)

        Me.Cursor = Cursors.Default


        updateDesignState()

    End Sub

#Region "Front Home Page Buttons  - Button Begin and End"
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Settings are saved and loaded first, and the cache is reloaded only afterwards.
        ' Recording then stops, the window hides, and the cursor moves to the template's first
        ' cell.
        SaveLoadSettings(-1)
        sheetSettings.CacheLoad()
        StopRecord()
        Me.Hide()
        templateStructure.MoveCursorToFirstCell(True)
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        closeForm()
    End Sub
    ''' <summary>
    ''' When cell tracking is on, appends the changed cell's address to the cell-path box. When only
    ''' column tracking is on, appends its column letters to the column box. Cell tracking wins if
    ''' both flags are set. Entries are comma-joined and not de-duplicated, e.g. visiting B3, C3 and
    ''' B3 gives "B3,C3,B3".
    ''' </summary>
    Public Sub RefreshMeWhenCellChanges(Range As Excel.Range)
        ' Passing False, False gives a relative address such as "D7" rather than "$D$7".
        ' LeadingColumnLetters needs this, because it stops at the first non-letter and would
        ' return nothing for a leading $.
        Dim Add As String = Range.AddressLocal(False, False, Excel.XlReferenceStyle.xlA1)
        Dim FldText As String = ""
        If frmSetupTrackCellMovement Then
            FldText = Me.txtA66.Text
            If FldText = "" Then
                Me.txtA66.Text = Add
            Else
                Me.txtA66.Text = FldText & "," & Add
            End If
        Else
            If frmSetupTrackColumnMovement Then
                FldText = Me.txtA67.Text
                If FldText = "" Then
                    ' Column mode keeps only the leading letters of the relative address, so "D7"
                    ' adds "D".
                    Me.txtA67.Text = LeadingColumnLetters(Add)
                Else
                    Me.txtA67.Text = FldText & "," & LeadingColumnLetters(Add)
                End If
            End If
        End If
    End Sub

    Private Sub Button39_Click(sender As Object, e As EventArgs) Handles Button39.Click
        Try
            ' The button caption holds the recording state. Record turns tracking on and lets
            ' cell-change events through, and Stop turns tracking off and inhibits events again.
            If Me.Button39.Text = "Record" Then
                MsgBox("Now move with the mouse through the cells you require the user to enter data into, to record the cursor path through spreadsheet." & vbCrLf & vbCrLf &
               "Then press [stop] when finished",
                vbInformation, ApplicationName)
                frmSetupTrackCellMovement = True
                SetInhibitEvent(False)
                Me.Button39.Text = "Stop"
                ' Starting a recording overwrites the existing path with the active cell, so the
                ' previous path is discarded.
                Me.txtA66.Text = excelHelper.ActiveGetCellAddress


            Else
                frmSetupTrackCellMovement = False
                SetInhibitEvent(True)
                Me.Button39.Text = "Record"
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Button62_Click(sender As Object, e As EventArgs) Handles Button62.Click
        ' column
        Try
            ' Any running cell recording is stopped first. RefreshMeWhenCellChanges prefers cell
            ' tracking, so column recording would add nothing while it stays on.
            If Me.Button39.Text <> "Record" Then
                frmSetupTrackCellMovement = False
                SetInhibitEvent(True)
                Me.Button39.Text = "Record"
            End If

            If Me.Button62.Text = "Record" Then
                MsgBox("Now move with the mouse through the columns, in transaction line you require the user to enter data into, to record the cursor path through transaction lines." & vbCrLf & vbCrLf &
               "When the user moves passed the last cell you record, PostTrans will move down one row, and back to start column." & vbCrLf & vbCrLf &
               "Then press [stop] when finished",
                vbInformation, ApplicationName)
                frmSetupTrackColumnMovement = True
                SetInhibitEvent(False)
                Me.Button62.Text = "Stop"
                ' The column path restarts from the active cell's letters, e.g. an active cell of
                ' "F12" gives "F".
                Me.txtA67.Text = LeadingColumnLetters(excelHelper.ActiveGetCellAddress)


            Else
                frmSetupTrackColumnMovement = False
                SetInhibitEvent(True)
                Me.Button62.Text = "Record"
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region
#Region "Back Home Page Buttons  - Button Begin and End"
    Sub doHelp(Tag As String)
        ' Each help button passes a fixed topic tag to the settings help.
        windowManager.DoHelpInSettings(Tag)
    End Sub
    Private Sub Button84_Click(sender As Object, e As EventArgs) Handles Button84.Click
        doHelp("Sage200:LookupSwithches")
    End Sub

    Private Sub Button86_Click(sender As Object, e As EventArgs) Handles Button86.Click
        doHelp("Lookup:Account")
    End Sub

    Private Sub Button87_Click(sender As Object, e As EventArgs) Handles Button87.Click
        doHelp("Lookup:Stock")
    End Sub

    Private Sub Button88_Click(sender As Object, e As EventArgs) Handles Button88.Click
        doHelp("Lookup:Address Lookup")
    End Sub

    Private Sub Button16_Click(sender As Object, e As EventArgs) Handles Button16.Click
        doHelp("Lookup:Simply Postcode")
        ' Unlike the other help buttons, this one also closes the window.
        closeForm()
    End Sub
    Private Sub Button76_Click(sender As Object, e As EventArgs) Handles Button76.Click
        doHelp("Sage200Trans:Print")
    End Sub

    Private Sub Button17_Click(sender As Object, e As EventArgs) Handles Button17.Click
        doHelp("ImportFile")
    End Sub

    Private Sub Button94_Click(sender As Object, e As EventArgs) Handles Button94.Click
        doHelp("Sage200TransNom:Nom")
    End Sub

    Private Sub Button95_Click(sender As Object, e As EventArgs) Handles Button95.Click
        doHelp("Sage200Trans:ADJ")
    End Sub
    Private Sub Button71_Click(sender As Object, e As EventArgs) Handles Button71.Click
        doHelp("Sage200Trans:Switches")
    End Sub

    Private Sub Button83_Click(sender As Object, e As EventArgs) Handles Button83.Click
        doHelp("Cursor Path")
    End Sub
#End Region
#Region "Purchase Home Page Buttons  - Button Begin and End"

    Private Sub Button68_Click(sender As Object, e As EventArgs) Handles Button68.Click
        doHelp("General:Company")
    End Sub
    Private Sub Button70_Click(sender As Object, e As EventArgs) Handles Button70.Click
        doHelp("General:Register")
    End Sub

#End Region

    Private Sub Button63_Click(sender As Object, e As EventArgs) Handles Button63.Click
        Dim p As New zSimplyPostcode
        ' The reseller ID is set before the account-opening call. The helper object is then
        ' released and the window closed.
        p.ResellerID = 329
        p.OpenAnAccountAndLinkToResellerForInternalUse()
        p = Nothing

        closeForm()
    End Sub

    Private Sub Button15_Click(sender As Object, e As EventArgs) Handles Button15.Click
        ' The Text property is passed ByRef, so Visual Basic writes the changed value back to the
        ' box after the call, clearing it or filling it with a column.
        SetCellRef(Me.txtA31.Text, True)
    End Sub

    Private Sub Button14_Click(sender As Object, e As EventArgs) Handles Button14.Click
        ' The chosen batch file replaces txtA27 only when the dialog returns OK.
        Dim openFileDialog1 As New OpenFileDialog()

        openFileDialog1.Title = "Open File Dialog"
        openFileDialog1.InitialDirectory = "C:\"
        openFileDialog1.Filter = "Batch files|*.BAT"
        openFileDialog1.FilterIndex = 2
        openFileDialog1.RestoreDirectory = True

        Dim ResponseWindow As DialogResult = openFileDialog1.ShowDialog()
        If ResponseWindow = DialogResult.OK Then
            txtA27.Text = openFileDialog1.FileName
        End If

    End Sub

    Private Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click
        Dim folderBrowserDialog1 As FolderBrowserDialog = New FolderBrowserDialog()

        ' The box is only changed when a folder is chosen; cancelling keeps the current path.
        If folderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            Me.txtA28.Text = folderBrowserDialog1.SelectedPath
        End If
    End Sub
    Private Sub Button13_Click(sender As Object, e As EventArgs) Handles Button13.Click
        Dim folderBrowserDialog1 As FolderBrowserDialog = New FolderBrowserDialog()

        If folderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            ' As with txtA28, the path box changes only when a folder is chosen.
            Me.txtA30.Text = folderBrowserDialog1.SelectedPath
        End If

    End Sub

    Private Sub Button64_Click(sender As Object, e As EventArgs) Handles Button64.Click

        ' Static keeps the value between clicks, so the button alternates. The first click passes
        ' True, and only that hiding direction also selects the settings sheet.
        Static hideSheet As Boolean = False

        hideSheet = Not hideSheet

        excelHelper.WorkbookHideSheet(settings.settingsSheetName, hideSheet)

        If hideSheet Then
            excelHelper.WorkbookSelectSheet(settings.settingsSheetName)
        End If

        closeForm()
    End Sub


    Private Sub Button141_Click(sender As Object, e As EventArgs) Handles Button141.Click
        ' The test lookup window opens only when the accounts connection succeeds, and the form
        ' closes either way.
        If templateStructControl.connectToAccountsIfNeedBe("", False) Then

            windowManager.frmTestLookupShow()
        End If

        closeForm()
    End Sub

    Public Sub StopRecord()
        ' Clears both tracking flags but leaves button captions and event inhibition untouched, so
        ' callers handle those.
        frmSetupTrackCellMovement = False
        frmSetupTrackColumnMovement = False

    End Sub
    ''' <summary>
    ''' Toggles a reference box. A filled box is cleared. An empty box takes the active cell's
    ''' address, or only its column letters in column mode, and the selection then moves on. Cell
    ''' mode advances the first coordinate, and column mode advances the second.
    ''' </summary>
    Public Sub SetCellRef(ByRef fieldText As String, Optional ReturnOnlyColRef As Boolean = False)
        If fieldText <> "" Then
            fieldText = ""
        Else
            Dim cell As String = excelHelper.ActiveGetCellAddress
            Dim x As Long = 0
            Dim y As Long = 0
            excelHelper.ActiveGetCellAddressRef(x, y)
            If ReturnOnlyColRef Then
                excelHelper.ActiveSheetSelectCellRef(x, y + 1)
                ' Only the leading letters of the address are kept as the column.
                fieldText = LeadingColumnLetters(cell)
            Else
                excelHelper.ActiveSheetSelectCellRef(x + 1, y)
                fieldText = cell
            End If
        End If
    End Sub
    ''' <summary>
    ''' Counts letters from the start until the first non-letter, e.g. "AB12" gives "AB", "$D$7"
    ''' gives "" and an empty address gives "".
    ''' </summary>
    Private Function LeadingColumnLetters(address As String) As String
        Dim i As Integer = 0
        While i < address.Length AndAlso Char.IsLetter(address(i))
            i += 1
        End While
        Return Strings.Left(address, i)
    End Function
    Public Sub doRegText(showInMessage As Boolean)

        ' The licence text is always written to txtRegistration, and is also shown in a message
        ' box only when showInMessage is True.
        Dim s As String = registration.setupWindowTxt & vbCrLf & vbCrLf &
        ApplicationName & " V" & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, ".") & vbCrLf &
        "for " & settings.AccountsAppName & " Toolkit - Sage 200 " & registration.ToolkitVersion & vbCrLf & vbCrLf & "When used to import data, a user license is taken for one working day." & vbCrLf &
        installation.SetupWindowText

        If showInMessage Then
            MsgBox("License:" & vbCrLf & s, vbInformation, ApplicationName)
        End If
        txtRegistration.Text = s

    End Sub

    Public Sub closeForm()
        ' Both tracking flags are cleared before event inhibition is switched off, so cell changes
        ' after the window hides add nothing to the path boxes.
        StopRecord()
        SetInhibitEvent(False)
        Me.Hide()
    End Sub

    Private Sub frmSageSetupWindow_Load(sender As Object, e As EventArgs)
        updateDesignState()

        ' The examples menu item is hidden except on a development machine. Holding Ctrl while
        ' loading reveals Button90 and Label21.
        If Not runningOnDevMachine Then
            UpdateAllTagsInExamplesToolStripMenuItem.Visible = False
        End If
        If My.Computer.Keyboard.CtrlKeyDown Then
            Button90.Visible = True
            Label21.Visible = True
        End If

    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click

        ' Any failure while opening the error log is ignored.
        On Error Resume Next

        Tools.logs.OpenErrorLog()

    End Sub

    Private Sub MenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked

    End Sub


    Private Sub ExceptionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExceptionsToolStripMenuItem.Click

        On Error Resume Next

        ' The window is hidden before the error log is opened.
        Me.Hide()
        Tools.logs.OpenLogByName("error", False)

    End Sub

    Private Sub UsersToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button19_Click(sender As Object, e As EventArgs) Handles Button19.Click
        Dim folderBrowserDialog1 As FolderBrowserDialog = New FolderBrowserDialog()

        If folderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            Me.InpRegisterPath.Text = folderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub LockDesignToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LockDesignToolStripMenuItem.Click
        ' Toggles the global lock setting. Locking asks for confirmation, saves the setting,
        ' updates the setup button and refreshes the menu caption. Unlocking saves and refreshes
        ' the caption but does not call ShowHideSetupButton.
        If Not settings.globalSettings.isLockOutSettingsON Then
            If MsgBox("This will hide the setup button...  The Password to access it again, using the [Unlock] button is SEXONLEGS.", vbQuestion + vbYesNo, ApplicationName) = MsgBoxResult.Yes Then
                MsgBox("Save the sheet, and then reopen it.  You will find that the [Setup] and [Tags] button will be disabled until [Unlock] button pressed, and password SEXONLEGS.", vbInformation, ApplicationName)
                settings.globalSettings.setLockOutSettings(True)
                settings.globalSettings.save()
                windowManager.ShowHideSetupButton()
                updateDesignState()
            End If
        Else
            If MsgBox("Unlock setup button... ", vbQuestion + vbYesNo, ApplicationName) = MsgBoxResult.Yes Then
                settings.globalSettings.setLockOutSettings(False)
                settings.globalSettings.save()
                updateDesignState()
            End If
        End If

    End Sub
    Public Sub updateDesignState()

        ' The caption always shows the opposite action to the current lock state. The ampersand
        ' marks the access-key letter.
        If settings.globalSettings.isLockOutSettingsON Then
            LockDesignToolStripMenuItem.Text = "&Unlock Design"
        Else
            LockDesignToolStripMenuItem.Text = "&Lock Design"
        End If

        ' The push-upgrade menu item is visible only while the installation reports a newer
        ' version.
        If installation.thisIsNewerVersion Then
            PushUpgradeToOtherUsersToolStripMenuItem.Visible = True
        Else
            PushUpgradeToOtherUsersToolStripMenuItem.Visible = False
        End If


    End Sub

    Private Sub ResetTipsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetTipsToolStripMenuItem.Click
        ' Each click works through a new tips object, which is released straight after the call.
        Dim t As New Ztips
        t.ClearAllTips()
        t = Nothing
    End Sub

    Private Sub SuppressTipsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SuppressTipsToolStripMenuItem.Click
        Dim t As New Ztips
        t.SuppressAllTips()
        t = Nothing
    End Sub

End Class
