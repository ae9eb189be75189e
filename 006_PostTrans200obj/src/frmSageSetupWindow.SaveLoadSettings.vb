Partial Public Class frmSageSetupWindow

    ''' <summary>
    ''' 0 fills the window from the sheet, -1 (any other value) saves it. txtA&lt;n&gt; and A&lt;n&gt; controls
    ''' map to the settings sheet cell A&lt;n&gt; (mapSetting); the Import File tab's boxes and its mode to
    ''' the A1 settings 41-53 that zfileImport reads (MapA1Controls); the switch lists to their A1
    ''' settings (mapA1CheckedList); the cursor paths (txtA66, txtA67) to the A1 comment. Labels
    ''' (company, path, database) are shown, not saved.
    ''' </summary>
    Public Sub SaveLoadSettings(ByVal Flg As Integer)
        SaveFlg = (Flg <> 0)
        For Each ctrl As Control In AllControls(Me)
            Dim name As String = ctrl.Name
            If TypeOf ctrl Is Label Or ctrl Is txtA66 Or ctrl Is txtA67 Or ParentTab(ctrl) Is TabImport Then Continue For
            Dim n As String = If(name Like "txtA#*", name.Substring(4), If(name Like "A#*", name.Substring(1), ""))
            If IsNumeric(n) Then
                Dim Text As Object = ControlValue(ctrl)
                Dim dt As zSheetSettings.dataType = If(TypeOf ctrl Is CheckBox, zSheetSettings.dataType.CheckBox, zSheetSettings.dataType.Text)
                mapSetting("A" & n, name, If(TypeOf ctrl Is CheckBox, "False", ""), Text, dt, ParentTab(ctrl))
                If Not SaveFlg Then SetControlValue(ctrl, Text)
            End If
        Next

        ' The Import File tab, by the A1 setting ids zfileImport reads (the fixed length spec keeps its commas).
        MapA1Controls(New Object() {41, txtA27, 42, txtA28, 43, txtA29, 44, txtA30, 45, txtA31, 46, txtA32, 47, txtA33, 48, txtA34, 49, txtA35, 51, txtA37})
        MapA1Controls(New Object() {50, txtA36}, True)
        If SaveFlg Then
            a1SheetSettings.SetSettingA1(53, Strings.Left(txtModeNoCombo.Text, 1), zA1SheetSettings.a1DataTypes.a1String, False)
        Else
            Call New zfileImportMode().loadAndSetOption(txtModeNoCombo, a1SheetSettings.GetSettingA1(53, zA1SheetSettings.a1DataTypes.a1String, False))
        End If

        ' The switches, by the A1 setting ids the importers read.
        MapSwitches(CheckedListBoxConformation, New Object() {14, "Display confirmation summary before posting"})
        MapSwitches(CheckedListJournal, New Object() {60, "Create valid Nominal/Cost Centre/Department combinations"})
        MapSwitches(CheckedListADJ, New Object() {56, "Ignore insufficient free stock", 57, "Ignore stock level going below zero"})
        MapSwitches(CheckedListBoxProjects, New Object() {12, "Enforce project entry on every line"})
        MapSwitches(CheckedListBoxBins, New Object() {61, "Create bins if need be", 71, "Create warehouse records if need be", 73, "Create batches if need be"})
        MapSwitches(CheckedPrintingOptions, New Object() {33, "Show print options", 38, "Offer the account's email address as well", 40, "Email using the THprint* tags and display the address"})

        ' The cursor paths the recorder fills are kept in the A1 comment.
        If SaveFlg Then
            a1SheetSettings.Save(txtA66.Text, txtA67.Text)
        Else
            txtA66.Text = a1SheetSettings.HeaderCursorPath
            txtA67.Text = a1SheetSettings.LineCursorPath
        End If
    End Sub

    Private Sub MapSwitches(list As CheckedListBox, idsAndDescs() As Object)
        If Not SaveFlg Then list.Items.Clear()
        Dim Index As Long = 0
        For i As Integer = 0 To idsAndDescs.Length - 1 Step 2
            mapA1CheckedList(CLng(idsAndDescs(i)), CStr(idsAndDescs(i + 1)), list, Index)
        Next
    End Sub

    Private Sub MapA1Controls(idsAndControls() As Object, Optional CommaDelimited As Boolean = False)
        For i As Integer = 0 To idsAndControls.Length - 1 Step 2
            Dim ctrl As Control = CType(idsAndControls(i + 1), Control)
            Dim dt As zA1SheetSettings.a1DataTypes = If(TypeOf ctrl Is CheckBox, zA1SheetSettings.a1DataTypes.a1boolean, zA1SheetSettings.a1DataTypes.a1String)
            If SaveFlg Then
                a1SheetSettings.SetSettingA1(CLng(idsAndControls(i)), ControlValue(ctrl), dt, CommaDelimited)
            Else
                SetControlValue(ctrl, a1SheetSettings.GetSettingA1(CLng(idsAndControls(i)), dt, CommaDelimited))
            End If
        Next
    End Sub

    Private Function AllControls(parent As Control) As List(Of Control)
        Dim list As New List(Of Control)
        For Each c As Control In parent.Controls
            list.Add(c)
            list.AddRange(AllControls(c))
        Next
        Return list
    End Function

    Private Function ParentTab(ctrl As Control) As TabPage
        Dim p As Control = ctrl.Parent
        While p IsNot Nothing AndAlso Not TypeOf p Is TabPage
            p = p.Parent
        End While
        Return CType(p, TabPage)
    End Function

    Private Function ControlValue(ctrl As Control) As Object
        If TypeOf ctrl Is CheckBox Then Return CType(ctrl, CheckBox).Checked
        Return ctrl.Text
    End Function

    Private Sub SetControlValue(ctrl As Control, value As Object)
        If TypeOf ctrl Is CheckBox Then
            CType(ctrl, CheckBox).Checked = CBool(value)
        Else
            ctrl.Text = CStr(value)
        End If
    End Sub

    ''' <summary>
    ''' Shows whether MS SQL is used for contacts and under which user.
    ''' </summary>
    Public Sub UpdateMSSQLtxt()
        If settings.globalSettings.getMSSQLuse() Then
            Label21.Text = "Using MS SQL as " & settings.globalSettings.getMSSQLuserName() & ". The connection is closed after 15 mins of inactivity"
        Else
            Label21.Text = "MS SQL not used. The connection is closed after 15 mins of inactivity"
        End If
    End Sub

End Class
