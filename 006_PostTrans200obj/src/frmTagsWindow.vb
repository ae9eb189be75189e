''' <summary>
''' A tool window over the active Excel sheet that lists tag definitions in up to three list boxes,
''' inserts the selected tags into the current column, and shows and edits the options of the tag in
''' the active cell. populateWithTags and DoSearch fill the lists through
''' templateStructure.tagDefinitions. Selecting an item shows its description, and a double click or
''' Button3 sends the selection through insertTags. UpdateCellProperties reads the active cell's
''' comment and text, writes an HTML summary into WebBrowser1 and shows only the option controls
''' that fit that tag and row; the option handlers then write changes back to the cell text, the
''' cell comment or the row just above PostTrans_TagRow. inhibitSelectedEvent and
''' inhibitOptionEvents keep changes made by the code itself from being handled as user edits, and
''' closing the form only hides it.
''' </summary>
Public Class frmTagsWindow

    ''' <summary>
    ''' True only while insertTags clears the three list selections, so the SelectedIndexChanged
    ''' handlers do not look up a description for a selection that is being emptied.
    ''' </summary>
    Dim inhibitSelectedEvent As Boolean = False
    ''' <summary>
    ''' Number of the list (1, 2 or 3) whose selection changed last, which Button3 passes to
    ''' insertTags. It starts at 0, which matches no branch there, so Button3 pressed before any
    ''' selection collects no tags from the lists.
    ''' </summary>
    Dim LastNo As Long = 0
    ''' <summary>
    ''' Assigned in populateWithTags, with a header-placement message for transaction templates;
    ''' insertTags only compares it with an empty string.
    ''' </summary>
    Dim DontAllowTab3InLines As String
    ''' <summary>
    ''' Handed to DesignWindowLookupComment with each selection change; ClickOnExtraHelp appends
    ''' whatever it holds to settings.webSiteBaseURL.
    ''' </summary>
    Dim LastExtraInforLink As String = ""


    ''' <summary>
    ''' Rebuilds the lists with no search filter. TabPage2 and TabPage3 are removed first and added
    ''' back only when their list received items, so only non-empty groups get a tab, and they come
    ''' back with TabPage3 ahead of TabPage2.
    ''' </summary>
    Public Sub populateWithTags()
        TabControl1.TabPages.Remove(TabPage3)
        TabControl1.TabPages.Remove(TabPage2)
        ' Holding Ctrl latches tagWindowCtrlIsDown to True, and nothing in this class sets it
        ' back. The second block records the key state only on the first call. The flag is passed
        ' to the list and lookup calls and makes UpdateCellProperties add the SQL name and
        ' developer note.
        If My.Computer.Keyboard.CtrlKeyDown = True Then
            tagWindowCtrlIsDown = True
            tagWindowgotctrlIsDown = True
        End If
        If tagWindowgotctrlIsDown = False Then
            tagWindowCtrlIsDown = (My.Computer.Keyboard.CtrlKeyDown)
            tagWindowgotctrlIsDown = True
        End If

        ' An empty filter string asks for the full lists; DoSearch passes the search text here
        ' instead.
        templateStructure.tagDefinitions.DesignWindowPopulateList(tagWindowCtrlIsDown, _
                                                         ListBox1, ListBox2, ListBox3, "")

        txtLine1.Text = ""
        txtLine2e.Text = "Select a tag from list above, double click to add PostTrans Tag into current column."
        ' Captions come from templateStructure; note that TabPage2 takes Tab3 and TabPage3 takes
        ' Tab2.
        TabPage1.Text = templateStructure.Tab1
        TabPage2.Text = templateStructure.Tab3
        TabPage3.Text = templateStructure.Tab2
        DontAllowTab3InLines = False
        If templateStructControl.IsTransactionTemplate = True Then
            DontAllowTab3InLines = "These Tags should be placed in the Header of the transaction."
        End If

        ' Only groups that actually contain tags get their tab back.
        If ListBox3.Items.Count > 0 Then
            TabControl1.TabPages.Add(TabPage3)
        End If
        If ListBox2.Items.Count > 0 Then
            TabControl1.TabPages.Add(TabPage2)
        End If

    End Sub

    Private Sub frmTagsWindow_CursorChanged(sender As Object, e As EventArgs) Handles Me.CursorChanged

    End Sub

    ''' <summary>
    ''' Closing is cancelled and the form is only hidden, so this instance keeps its lists and state
    ''' for the next time it is shown; windowManager's flag is cleared so it knows the window is no
    ''' longer visible.
    ''' </summary>
    Private Sub frmTagsWindow_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Me.Visible = False
        e.Cancel = True
        windowManager.frmTagsWindowsIsVisible = False
    End Sub

    Private Sub frmTagsWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Hide does not raise FormClosing, so windowManager.frmTagsWindowsIsVisible is left as it
        ' is here.
        Me.Hide()
    End Sub

    Private Sub ListBox1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseDoubleClick
        insertTags(1)
    End Sub

    ''' <summary>
    ''' Records which list was used for Button3 and fills txtLine1, txtLine2e and txtExtraInfo with
    ''' the selected tag's description; skipped while insertTags is clearing selections.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged
        If inhibitSelectedEvent = False Then
            LastNo = 1
            templateStructure.tagDefinitions.DesignWindowLookupComment(tagWindowCtrlIsDown, ListBox1, txtLine1, txtLine2e, txtExtraInfo, LastExtraInforLink)
        End If
    End Sub

    Private Sub ListBox2_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ListBox2.MouseDoubleClick
        insertTags(2)
    End Sub

    ''' <summary>
    ''' Same as ListBox1 for the second list, recording 2.
    ''' </summary>
    Private Sub ListBox2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox2.SelectedIndexChanged
        If inhibitSelectedEvent = False Then
            LastNo = 2
            templateStructure.tagDefinitions.DesignWindowLookupComment(tagWindowCtrlIsDown, ListBox2, txtLine1, txtLine2e, txtExtraInfo, LastExtraInforLink)
        End If
    End Sub

    Private Sub ListBox3_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ListBox3.MouseDoubleClick
        insertTags(3)
    End Sub

    ''' <summary>
    ''' Same as ListBox1 for the third list, recording 3.
    ''' </summary>
    Private Sub ListBox3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox3.SelectedIndexChanged
        If inhibitSelectedEvent = False Then
            LastNo = 3
            templateStructure.tagDefinitions.DesignWindowLookupComment(tagWindowCtrlIsDown, ListBox3, txtLine1, txtLine2e, txtExtraInfo, LastExtraInforLink)
        End If
    End Sub

    ''' <summary>
    ''' Collects the selected items of the list numbered ListNo, clears all selections, shows a
    ''' placement tip, then asks tagDefinitions to insert the tags into the active column. Any
    ''' exception is swallowed, but the property panel is still refreshed at the end.
    ''' </summary>
    Public Sub insertTags(ListNo As Long)

        Try
            Dim insertTagsTxt As String = ""
            Dim insertTagsCodeTxt As String = ""
            ' Each selected item adds its full text to insertTagsTxt and its trimmed code (from
            ' ExtractCode with a "|" separator) to insertTagsCodeTxt, each followed by a comma.
            ' With two items selected, both strings have two entries and a trailing comma.
            If ListNo = 1 Then
                For Each lineSel As String In ListBox1.SelectedItems
                    Dim LineSel2 As String = lineSel
                    Dim tagCode As String = Tools.Text.ExtractCode(LineSel2, True, "|")
                    insertTagsTxt = insertTagsTxt & LineSel2 & ","
                    insertTagsCodeTxt = insertTagsCodeTxt & Trim(tagCode) & ","
                Next
            End If
            ' Same collection for the second list.
            If ListNo = 2 Then
                If DontAllowTab3InLines <> "" Then
                    Dim row1 As Long = 0
                    Dim col1 As Long = 0
                    excelHelper.ActiveGetCellAddressRef(row1, col1)
                End If

                For Each lineSel As String In ListBox2.SelectedItems
                    Dim LineSel2 As String = lineSel
                    Dim tagCode As String = Tools.Text.ExtractCode(LineSel2, True, "|")
                    insertTagsTxt = insertTagsTxt & LineSel2 & ","
                    insertTagsCodeTxt = insertTagsCodeTxt & Trim(tagCode) & ","
                Next
            End If
            ' Same collection for the third list.
            If ListNo = 3 Then
                For Each lineSel As String In ListBox3.SelectedItems
                    Dim LineSel2 As String = lineSel
                    Dim tagCode As String = Tools.Text.ExtractCode(LineSel2, True, "|")
                    insertTagsTxt = insertTagsTxt & LineSel2 & ","
                    insertTagsCodeTxt = insertTagsCodeTxt & Trim(tagCode) & ","
                Next
            End If
            ' ClearSelected raises SelectedIndexChanged, so the flag keeps those handlers from
            ' overwriting the description boxes and LastNo during the clear.
            inhibitSelectedEvent = True
            ListBox1.ClearSelected()
            ListBox2.ClearSelected()
            ListBox3.ClearSelected()
            inhibitSelectedEvent = False

            ' In transaction templates, a cell above PostTrans_TagRow is treated as the header
            ' area and gets the header tip only if a collected code starts with "TH". Any cell at
            ' or below the tag row gets the line tip. Static templates always get the static-line
            ' tip.
            If templateStructControl.IsTransactionTemplate = True Then
                Dim row1 As Long = 0
                Dim col1 As Long = 0
                excelHelper.ActiveGetCellAddressRef(row1, col1)
                If row1 < templateStructure.PostTrans_TagRow Then
                    ' The leading comma lets the first code match as well: codes "TH01,AB," become
                    ' ",TH01,AB,", which contains ",TH".
                    If InStr("," & insertTagsCodeTxt, ",TH") > 0 Then
                        Dim tip As New Ztips
                        tip.showTip(Ztips.TipType.Tags_firstTransHeaderTagAdded)
                        tip = Nothing
                    End If
                Else
                    Dim tip As New Ztips
                    tip.showTip(Ztips.TipType.Tags_firstTransLineTagAdded)
                    tip = Nothing
                End If

            Else
                Dim tip As New Ztips
                tip.showTip(Ztips.TipType.Tags_firstStaticLineTagAdded)
                tip = Nothing
            End If

            ' The full item texts, not the extracted codes, are passed for insertion. Only when
            ' this returns True is the sheet marked as changed, and for static templates the
            ' filter line is rewritten first.
            If templateStructure.tagDefinitions.DesignWindowInsertTagsSelected(templateStructure.TemplateType_TypeName, insertTagsTxt, True, True) Then
                If templateStructControl.IsTransactionTemplate = False Then
                    templateStructure.filterDefinitions.WriteFilterLine(True, True)
                End If
                templateStructControl.ChgSheetDesignContentsHasChanged()
            End If

        Catch ex As Exception

        End Try
        ' Sits outside the Try so the panel reflects the active cell even when insertion failed.
        updateCurrentCellProp()

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Inserts from whichever list had the last selection change.
        insertTags(LastNo)
    End Sub

    ''' <summary>
    ''' Shows the tip for the template type named in cell A1, then opens help for that type. The
    ''' help URL comes from AHelp.xml in settings.LocalTagsDirectory. If no entry matches, a
    ''' training-video topic is opened instead, chosen by template kind.
    ''' </summary>
    Private Sub Button86_Click(sender As Object, e As EventArgs) Handles Button86.Click
        Dim templateType1 As String = UCase(a1SheetSettings.GetTemplateTypeInCellA1())
        Dim tip As New Ztips
        If templateStructControl.IsTransactionTemplate = True Then

            If templateType1 = "SAGE200TRANS" Then
                tip.showTip(Ztips.TipType.Tags_Sage200TransactionIO)
            Else
                tip.showTip(Ztips.TipType.Tags_FirstShownTransaction)
            End If
        Else
            tip.showTip(Ztips.TipType.Tags_FirstShownStatic)
        End If
        Dim ShowThis As String = ""
        Dim xpathFileName1 As String = settings.LocalTagsDirectory & "\AHelp.xml"
        Dim NodeName1 As String = "zzzExportHelp"
        Dim shownTrans As Long = 0
        Dim tDoc As New Xml.XmlDocument
        ' With no resolver, loading does not fetch external DTDs or entities referenced by the
        ' file.
        tDoc.XmlResolver = Nothing
        tDoc.Load(xpathFileName1)
        Dim treeLines As Xml.XmlNodeList = tDoc.DocumentElement.SelectNodes("/dataroot/" & NodeName1)

        Dim LanguageName As String = ""
        Dim DescriptionCon As String = ""
        Dim URLtxt As String = ""

        ' Every zzzExportHelp node is checked and the last one whose TYPEId matches wins. The
        ' comparison is case-sensitive against the upper-cased A1 value, so only upper-case TYPEId
        ' entries can match.
        For Each node1 As Xml.XmlNode In treeLines
            Dim SEGtxt As String = node1.SelectSingleNode("TYPEId").InnerText
            If SEGtxt = templateType1 Then
                ShowThis = node1.SelectSingleNode("URL").InnerText
            End If
        Next
        Try
            If ShowThis <> "" Then
                ' Any "#" in the stored URL is removed before "#tags" is appended, so "page#intro"
                ' becomes "pageintro#tags" and the page opens at its tags anchor.
                ShowThis = ShowThis.Replace("#", "")
                Tools.Internet.OpenURLInBrowser(ShowThis & "#tags")
            Else
                If templateStructControl.IsTransactionTemplate = True Then
                    'Still top most
                    windowManager.DoHelpInSettings("TrainingVideo200:Trans")
                Else
                    windowManager.DoHelpInSettings("TrainingVideo200:Static")
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub txtExtraInfo_Click(sender As Object, e As EventArgs) Handles txtExtraInfo.Click
        ClickOnExtraHelp()
    End Sub
    ''' <summary>
    ''' Opens the extra-info page for the last looked-up tag; browser failures are ignored.
    ''' </summary>
    Public Sub ClickOnExtraHelp()
        Try
            Tools.Internet.OpenURLInBrowser(settings.webSiteBaseURL & LastExtraInforLink)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Disabling the timer first makes each start a single shot. handled records whether the
    ''' inhibit state was on at the tick: if it was off, Finally turns it off again after
    ''' message.timerCall, even when timerCall set it or threw; if it was on, it is left for whoever
    ''' set it.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim handled As Boolean = False
        Try
            If IsInhibitEvent() Then handled = True
            Timer1.Enabled = False
            message.timerCall()
        Catch ex As Exception

        Finally
            If handled = False Then
                SetInhibitEvent(False)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' One-shot: it uses the same tip choice as Button86 but opens no help page.
    ''' </summary>
    Private Sub Timer3_Tick(sender As Object, e As EventArgs) Handles Timer3.Tick
        Timer3.Enabled = False
        Dim templateType1 As String = UCase(a1SheetSettings.GetTemplateTypeInCellA1())
        Dim tip As New Ztips
        If templateStructControl.IsTransactionTemplate = True Then
            If templateType1 = "SAGE200TRANS" Then
                tip.showTip(Ztips.TipType.Tags_Sage200TransactionIO)
            Else
                tip.showTip(Ztips.TipType.Tags_FirstShownTransaction)
            End If

        Else
            tip.showTip(Ztips.TipType.Tags_FirstShownStatic)
        End If
        tip = Nothing
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        ' Each tick is forwarded to templateStructControl.oneMinTick.
        templateStructControl.oneMinTick()
    End Sub

    Private Sub inpSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles inpSearch.KeyUp
        ' Every key release re-filters the lists, including keys that do not change the text.
        DoSearch()
    End Sub
    ''' <summary>
    ''' Empty search text restores the full lists and tabs through populateWithTags. Otherwise the
    ''' filtered results go into the lists and the two extra tabs are removed, so only TabPage1,
    ''' captioned "Results", is shown whatever ListBox2 and ListBox3 hold. On Error Resume Next
    ''' skips any failing statement and carries on with the rest.
    ''' </summary>
    Public Sub DoSearch()
        On Error Resume Next
        If inpSearch.Text = "" Then
            populateWithTags()
        Else
            templateStructure.tagDefinitions.DesignWindowPopulateList(tagWindowCtrlIsDown, _
                                                              ListBox1, ListBox2, ListBox3, inpSearch.Text)
            txtLine1.Text = ""
            txtLine2e.Text = "Results of search."
            TabControl1.TabPages.Remove(TabPage3)
            TabControl1.TabPages.Remove(TabPage2)
            TabPage1.Text = "Results"
        End If
    End Sub

    Private Sub Panel2_Paint(sender As Object, e As PaintEventArgs) Handles Panel2.Paint

    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        ' Clearing the box does not go through KeyUp, so DoSearch is called directly; it sees
        ' empty text and repopulates the full lists.
        inpSearch.Clear()
        DoSearch()
    End Sub

    ''' <summary>
    ''' Refreshes the property panel for whichever cell is active; errors are ignored.
    ''' </summary>
    Public Sub updateCurrentCellProp()
        Try
            Dim row As Long = 0
            Dim column As Long = 0
            excelHelper.ActiveGetCellAddressRef(row, column)
            UpdateCellProperties(row, column)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only the top-left cell of the range is used, so a multi-cell selection shows the properties
    ''' of its first cell.
    ''' </summary>
    Public Sub RefreshMeWhenCellChanges(Range As Excel.Range)
        Dim Row2 As Object = Range.Cells(1, 1).Row
        Dim Column2 As Long = Range.Cells(1, 1).Column
        UpdateCellProperties(Row2, Column2)
    End Sub
    ''' <summary>
    ''' Rebuilds the property panel for cell (r, c). Every option control is hidden first, then
    ''' shown again only when the cell's tag and row call for it. inhibitOptionEvents stays True
    ''' throughout, so setting Checked here does not make the handlers write to the sheet; Finally
    ''' always clears it.
    ''' </summary>
    Public Sub UpdateCellProperties(r As Long, c As Long)
        Try
            Dim CellProp As New zTagNameOption
            Dim linetagdef2 As New zTagNameOption
            Dim cellInfoTxt As String = "<b>No tag</b>"
            Dim tagTextFound As Boolean = False
            Me.CheckBoxInCell.Visible = False
            Me.CheckNoExtract.Visible = False
            Me.CheckBlank.Visible = False
            Me.CheckSetValue.Visible = False
            Me.TextBoxSetValue.Visible = False
            Me.CheckSetFormula.Visible = False
            Me.ButtonDeleteTag.Visible = False
            Me.ButtonCopyFormula.Visible = False

            Me.LabelSearchTitle.Visible = False
            Me.LabelOnClearTitle.Visible = False


            inhibitOptionEvents = True
            Me.CheckBoxDontTrim.Visible = False
            Me.ButtonSetValue.Visible = False

            ' Rows below the tag row are clamped to it because the tag for a column lives in
            ' PostTrans_TagRow; with a tag row of 8, a data cell in row 20 shows the tag from row
            ' 8.
            If r > templateStructure.PostTrans_TagRow Then r = templateStructure.PostTrans_TagRow

            Dim tagsInBlankRow As Boolean = False
            Dim thisCurrentCell As Boolean = False
            ' For transaction templates, rows at or just above the tag row name the row that Clear
            ' uses; a tag row of 8 gives "(row 7)".
            If templateStructControl.IsStaticTemplate = True Then
                tagsInBlankRow = False
                Me.LabelOnClearTitle.Text = "On [Clear] button"
            Else
                If r < templateStructure.PostTrans_TagRow - 1 Then
                    Me.LabelOnClearTitle.Text = "On [Clear] button: "
                Else
                    Me.LabelOnClearTitle.Text = "On [Clear] button: (row " & templateStructure.PostTrans_TagRow - 1 & ")"
                End If
            End If

            ' Any tag row above 5 counts as a layout with a blank row and header area, even for
            ' static templates. thisCurrentCell then marks a header cell above the tag row: with a
            ' tag row of 8, row 3 describes that cell and row 8 describes the column.
            If templateStructure.PostTrans_TagRow > 5 Then tagsInBlankRow = True
            If tagsInBlankRow = True And r < templateStructure.PostTrans_TagRow Then

                thisCurrentCell = True
            End If
            ' The tag name is the first line of the cell comment. CellProp parses options from
            ' that name and linetagdef2 parses options from the cell text, so some checkboxes read
            ' the comment and others read the text.
            Dim cellComment1 As String = excelHelper.ActiveSheetGetCellCommentRef(r, c)
            Dim tagName As String = Tools.Text.ExtractLine(cellComment1, 1, vbLf)

            Dim tagNameAndOptions As String = CellProp.getTagName(tagName)
            Dim cellText As String = excelHelper.ActiveSheetGetCellTextByRef(r, c)
            Dim tagNameAndOptions2 As String = linetagdef2.getTagName(cellText)
            ' When no tag matches, the panel shows "No tag" and all option controls stay hidden.
            Dim tag1 As zTag = templateStructure.tagDefinitions.GetTagByName(tagNameAndOptions)
            If Not (IsNothing(tag1)) Then
                With tag1
                    cellInfoTxt = "<b>Tag:" & tagName & "</b><br>" & vbCrLf
                    cellInfoTxt = cellInfoTxt & "<b>ID:" & tag1.TagID & "</b><br>" & vbCrLf
                    cellInfoTxt = cellInfoTxt & "<b>Type</b>:" & .GetDataTypeNameExtendedTxt(True)
                    cellInfoTxt = cellInfoTxt & vbCrLf
                    If .ProVersion Then
                        cellInfoTxt = cellInfoTxt & " <strong>PRO</strong>" & vbCrLf
                    End If
                    cellInfoTxt = cellInfoTxt & "<br>"
                    ' Header cells are described by their full address, for example "C3"; tag-row
                    ' cells by their column letter only.
                    If thisCurrentCell Then
                        cellInfoTxt = cellInfoTxt & "<b>Cell</b>:" & excelHelper.FuncGetColumnLetterFromNumber(c) & r & "<br>" & vbCrLf
                    Else
                        cellInfoTxt = cellInfoTxt & "<b>Column</b>:" & excelHelper.FuncGetColumnLetterFromNumber(c) & "<br>" & vbCrLf
                    End If
                    cellInfoTxt = cellInfoTxt & "<b>Desc</b>:<small>" & .Description & "</small><br><b>" & vbCrLf
                    cellInfoTxt = cellInfoTxt & .GetOptionsTxt(tagWindowCtrlIsDown, True) & "</b><br>" & vbCrLf

                    Dim SEGtxt As String = ""
                    Dim DescriptionCon As String = ""
                    ' Fills both strings; a link is added only when the first is non-empty. Clicks
                    ' on it are handled by LinkClicked.
                    tag1.GetWebSiteCommentTxt(SEGtxt, DescriptionCon)
                    If SEGtxt <> "" Then cellInfoTxt = cellInfoTxt & "<a href='" & DescriptionCon & "'>" & SEGtxt & "</a><br>"

                    If .ModuleCode <> "" Then cellInfoTxt = cellInfoTxt & "<strong>" & .getModuleCodeDesc & "</strong><br>"
                    ' Only the explanatory text differs: one blank cell for static templates and
                    ' five for others.
                    If templateStructControl.IsStaticTemplate() Then
                        If tag1.EOF = True Then cellInfoTxt = cellInfoTxt & "<b>EOF:</b><small>If blank cell then end import</small><br>" & vbCrLf
                    Else
                        If tag1.EOF = True Then cellInfoTxt = cellInfoTxt & "<b>EOF:</b><small>If 5 blank cells then end import</small><br>" & vbCrLf
                    End If


                    ' The key line appears only when the template is static and the tag is both an
                    ' SQL primary key and an EOF tag.
                    If templateStructControl.IsStaticTemplate() And .SQLPrimaryKey Then
                        If tag1.EOF = True Then cellInfoTxt = cellInfoTxt & "<b>Key</b><small>:ID for record</small><br>" & vbCrLf
                    End If


                    cellInfoTxt = cellInfoTxt & .GetComversionListToText
                    If tagWindowCtrlIsDown Then
                        cellInfoTxt = cellInfoTxt & "<b>SQL</b>:" & .SQLName & "<br>" & vbCrLf
                        cellInfoTxt = cellInfoTxt & "<b>Dev</b>:<small>" & .DevNote & "</small><br>" & vbCrLf
                    End If
                    Me.CheckBoxInCell.Visible = True
                    Me.CheckBoxDontTrim.Visible = True
                    Me.ButtonDeleteTag.Visible = True

                    ' The checkbox reflects the option from the comment, but it can be changed
                    ' only for memo and text data types.
                    Me.CheckBoxDontTrim.Checked = (CellProp.doNotTrim)
                    Me.CheckBoxDontTrim.Enabled = True
                    If tag1.DataTypeID <> dataType.tMemo And tag1.DataTypeID <> dataType.tText Then
                        Me.CheckBoxDontTrim.Enabled = False
                    End If

                    ' The no-extract option appears only in the blank-row layout and only for tags
                    ' whose ModuleCode contains "X"; its state is read from the cell text.
                    If tagsInBlankRow = True Then
                        If .ModuleCode.Contains("X") Then
                            Me.CheckNoExtract.Visible = True
                            Me.CheckNoExtract.Checked = linetagdef2.EdDontExtractTo
                        End If
                    End If


                    ' The same checkbox serves two purposes. For tags with a conversion list it
                    ' enables in-cell searching; otherwise, for tags with an associated lookup, it
                    ' is relabelled for that. With neither, it is disabled and unchecked.
                    If .ConversionList <> "" Then
                        Me.CheckBoxInCell.Enabled = True
                        Me.CheckBoxInCell.Checked = (linetagdef2.InCellSearchingEnabled)
                        cellInfoTxt = cellInfoTxt & "<b>In cell Searching</b>:Type code in cell, or partial code to perform search.  Use [SPACE] + TEXT to search on name/description."
                        Me.LabelSearchTitle.Visible = True
                        Me.CheckBoxInCell.Text = "Allow in-Cell Searching"
                    Else
                        Me.CheckBoxInCell.Enabled = False
                        Me.CheckBoxInCell.Checked = False
                        Me.LabelSearchTitle.Visible = True
                        If .LookupAssociated <> "" Then
                            Me.CheckBoxInCell.Enabled = True
                            Me.CheckBoxInCell.Checked = (linetagdef2.InCellSearchingEnabled)
                            cellInfoTxt = cellInfoTxt & "<b>Lookup Associated Value</b> in other columns"
                            Me.LabelSearchTitle.Visible = True
                            Me.CheckBoxInCell.Text = "Lookup Associated Value"
                        End If
                    End If

                    ' Reached on the tag row itself, since r was clamped. The cell directly above
                    ' it holds what Clear puts back, and its content chooses the option. A formula
                    ' ticks Set formula, "X" in any case ticks Blank, other non-empty text ticks
                    ' Set value and copies the text, and an empty cell leaves all three unticked.
                    If tagsInBlankRow = True And thisCurrentCell = False Then
                        Dim OldCode As String = excelHelper.ActiveSheetGetCellTextByRef(r - 1, c)
                        Dim OldFormula As String = excelHelper.ActiveSheetGetCellFormulaByRef(r - 1, c)

                        Me.CheckBlank.Visible = True
                        Me.CheckSetValue.Visible = True
                        Me.TextBoxSetValue.Visible = True
                        Me.ButtonSetValue.Visible = True
                        Me.CheckSetFormula.Visible = True
                        Me.ButtonCopyFormula.Visible = True
                        Me.CheckBlank.Enabled = True
                        Me.CheckSetValue.Enabled = True
                        Me.TextBoxSetValue.Enabled = False
                        Me.ButtonSetValue.Enabled = False
                        Me.CheckSetFormula.Enabled = True


                        Me.CheckBlank.Checked = False
                        Me.CheckSetValue.Checked = False
                        Me.TextBoxSetValue.Text = ""
                        Me.CheckSetFormula.Checked = False

                        Me.LabelOnClearTitle.Visible = True


                        If OldFormula.StartsWith("=") Then
                            Me.CheckSetFormula.Checked = True
                            Me.ButtonCopyFormula.Visible = True
                        Else

                            If UCase(OldCode) = "X" Then
                                Me.CheckBlank.Checked = True
                            Else
                                If OldCode <> "" Then
                                    Me.CheckSetValue.Checked = True
                                    Me.TextBoxSetValue.Text = OldCode
                                    Me.TextBoxSetValue.Enabled = True
                                    Me.ButtonSetValue.Enabled = True
                                    Me.CheckSetValue.Enabled = True
                                End If
                            End If

                        End If
                    Else
                        ' For header cells, Blank shows the inverse of the stored do-not-clear
                        ' flag.
                        If tagsInBlankRow = True Then

                            Me.LabelOnClearTitle.Visible = True
                            Me.CheckBlank.Visible = True

                            'jul2016 show only the header as such the active cell.
                            If thisCurrentCell = True Then
                                Me.CheckBlank.Checked = (Not CellProp.headerCellDontClearEnabled)
                            Else
                                Me.CheckBlank.Checked = (Not linetagdef2.headerCellDontClearEnabled)
                            End If

                        End If

                    End If

                    tagTextFound = True
                End With
            End If

            ' Written even when no tag was found, so the panel always shows the current cell.
            Me.WebBrowser1.DocumentText = settings.htmlStyleSmaller & cellInfoTxt
            If tagTextFound Then Me.ButtonDeleteTag.Visible = True
            linetagdef2 = Nothing
            CellProp = Nothing

        Catch ex As Exception


        Finally
            inhibitOptionEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Handles ButtonCopyFormula: it switches the options to Set formula and, for transaction
    ''' templates, copies the active cell's formula into the row just above the tag row in the same
    ''' column. The checkbox changes here are not under inhibitOptionEvents, so their CheckedChanged
    ''' handlers run when a value actually changes.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles ButtonCopyFormula.Click
        Try

            Me.CheckBlank.Checked = False
            Me.TextBoxSetValue.Text = ""
            Me.TextBoxSetValue.Enabled = True
            Me.ButtonSetValue.Enabled = True
            Me.CheckSetValue.Checked = False
            Me.CheckSetFormula.Checked = True


            Dim row1 As Long = 0
            Dim col1 As Long = 0
            excelHelper.ActiveGetCellAddressRef(row1, col1)
            If templateStructControl.IsStaticTemplate() = False Then
                Dim CellCode As String = excelHelper.ActiveSheetGetCellFormulaByRef(row1, col1)
                ' Without a formula in the active cell there is nothing to copy; the message names
                ' the cell, such as "C9".
                If CellCode.StartsWith("=") = True Then
                    excelHelper.ActiveSheetCopyFormulaToCell(row1, col1, templateStructure.PostTrans_TagRow - 1, col1)
                    excelHelper.ActiveSheetSelectCellRef(row1, col1)
                Else
                    MsgBox("Please define a formula To row " & excelHelper.FuncGetColumnLetterFromNumber(col1) & row1 & " To store.", vbInformation, ApplicationName)
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Handles ButtonDeleteTag: it clears the comment and text of the tag cell in the active
    ''' column, with rows below the tag row clamped to it, then reselects the original cell. In the
    ''' header area, a label to the left ending in ":" is cleared too, so removing a tag from C3
    ''' also blanks "Account:" in B3. The panel is always refreshed afterwards.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles ButtonDeleteTag.Click
        Try

            Dim row1 As Long = 0
            Dim col1 As Long = 0
            Dim currentCell As Long = 0
            excelHelper.ActiveGetCellAddressRef(row1, col1)
            currentCell = row1
            If row1 > templateStructure.PostTrans_TagRow Then row1 = templateStructure.PostTrans_TagRow
            excelHelper.ActiveSheetClearCellCommentRef(row1, col1)
            excelHelper.ActiveSheetSetCellTextRef(row1, col1, "")
            excelHelper.ActiveSheetSelectCellRef(currentCell, col1)
            If col1 > 1 And templateStructure.PostTrans_TagRow > row1 Then

                Dim HeaderTitle1 As String = ""
                HeaderTitle1 = excelHelper.ActiveSheetGetCellTextByRef(row1, col1 - 1)
                If HeaderTitle1.EndsWith(":") = True Then
                    excelHelper.ActiveSheetSetCellTextRef(row1, col1 - 1, "")
                End If

            End If

        Catch ex As Exception

        Finally
            updateCurrentCellProp()
        End Try

    End Sub

    ''' <summary>
    ''' Setting DocumentText replaces every element, so the click handlers are attached again each
    ''' time a page finishes loading.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        Dim links As HtmlElementCollection = WebBrowser1.Document.Links
        For Each link As HtmlElement In links
            link.AttachEventHandler("onclick", AddressOf LinkClicked)
        Next
    End Sub
    ''' <summary>
    ''' Links in a DocumentText page resolve against "about:", so stripping that prefix leaves the
    ''' relative part, which is appended to a fixed site address and opened in the external browser.
    ''' The panel is then rebuilt.
    ''' </summary>
    Private Sub LinkClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim link As HtmlElement = WebBrowser1.Document.ActiveElement

        Dim url As String = link.GetAttribute("href")
        Tools.Internet.OpenURLInBrowser("http://www.tagguide.example/" + url.Replace("about:", ""))
        updateCurrentCellProp()
    End Sub

    ''' <summary>
    ''' Toggles the "^" option for the tag in the active column. Static templates and the tag row
    ''' update both text and comment, while header rows update the comment only. The original cell
    ''' is reselected afterwards.
    ''' </summary>
    Private Sub CheckBoxInCell_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxInCell.CheckedChanged
        Try
            If inhibitOptionEvents Then Exit Sub
            Dim row1 As Long = 0
            Dim col1 As Long = 0
            excelHelper.ActiveGetCellAddressRef(row1, col1)

            Dim TestRow As Long = row1
            If row1 > templateStructure.PostTrans_TagRow Then row1 = templateStructure.PostTrans_TagRow

            If templateStructControl.IsStaticTemplate() Then
                addRemoveTagProperty(row1, col1, "^", CheckBoxInCell.Checked, False)
            Else
                If row1 = templateStructure.PostTrans_TagRow Then
                    addRemoveTagProperty(row1, col1, "^", CheckBoxInCell.Checked, False)
                Else
                    addRemoveTagProperty(row1, col1, "^", CheckBoxInCell.Checked, True)
                End If
            End If
            excelHelper.ActiveSheetSelectCellRef(TestRow, col1)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Adds or removes the one-character option OptionTxt on the tag at (r, c). Replace drops every
    ''' existing occurrence before the marker is appended, so repeated enabling leaves a single
    ''' marker in the text. The new comment is the tag name, plus the marker when enabling, then a
    ''' line feed, followed by the whole previous comment; UpdateCellProperties reads only that
    ''' first line. With justComment True, the cell text is left untouched.
    ''' </summary>
    Sub addRemoveTagProperty(r As Long, c As Long, OptionTxt As String, enableOptions As Boolean, justComment As Boolean)
        Dim cellComment1 As String = excelHelper.ActiveSheetGetCellCommentRef(r, c)
        Dim tagName As String = Tools.Text.ExtractCode(cellComment1, True, vbLf)
        Dim cellText As String = excelHelper.ActiveSheetGetCellTextByRef(r, c)

        Dim linetagdef As New zTagNameOption
        Dim tagNameAndOptions As String = linetagdef.getTagName(tagName)
        Dim tag1 As zTag = templateStructure.tagDefinitions.GetTagByName(tagNameAndOptions)
        If enableOptions Then
            If justComment = False Then
                cellText = cellText.Replace(OptionTxt, "")
                excelHelper.ActiveSheetSetCellTextRef(r, c, cellText & OptionTxt)
            End If
            tagName = tagName.Replace(OptionTxt, "")
            tagName = tagName & OptionTxt & vbLf
            tagName = tagName & cellComment1
            excelHelper.ActiveSheetSetCellCommentRef(r, c, tagName, False)

        Else
            If justComment = False Then
                cellText = cellText.Replace(OptionTxt, "")
                excelHelper.ActiveSheetSetCellTextRef(r, c, cellText)
            End If
            tagName = tagName.Replace(OptionTxt, "")
            tagName = tagName & vbLf
            tagName = tagName & cellComment1
            excelHelper.ActiveSheetSetCellCommentRef(r, c, tagName, False)
        End If
        linetagdef = Nothing
    End Sub

    ''' <summary>
    ''' Unticks the other options under inhibitOptionEvents and empties and enables the value box.
    ''' On the tag row it then writes that now-empty text into the cell above, and the typed value
    ''' reaches the sheet later through TextBoxSetValue_Leave. Static templates and header rows
    ''' change nothing on the sheet.
    ''' </summary>
    Private Sub CheckSetValue_CheckedChanged(sender As Object, e As EventArgs) Handles CheckSetValue.CheckedChanged
        If inhibitOptionEvents Then Exit Sub
        inhibitOptionEvents = True
        Me.CheckBlank.Checked = False
        Me.TextBoxSetValue.Text = ""
        Me.TextBoxSetValue.Enabled = True
        Me.ButtonSetValue.Enabled = True
        Me.CheckSetFormula.Checked = False
        inhibitOptionEvents = False
        Try
            Dim row1 As Long = 0
            Dim col1 As Long = 0

            excelHelper.ActiveGetCellAddressRef(row1, col1)
            If row1 > templateStructure.PostTrans_TagRow Then row1 = templateStructure.PostTrans_TagRow

            If templateStructControl.IsStaticTemplate Then


            Else
                If row1 = templateStructure.PostTrans_TagRow Then
                    excelHelper.ActiveSheetSetCellTextRef(row1 - 1, col1, Me.TextBoxSetValue.Text)
                Else

                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Set by UpdateCellProperties, and briefly by the Set to Value and Set to Formula handlers
    ''' while they untick the other options. Every option handler tests it first.
    ''' </summary>
    Private inhibitOptionEvents As Boolean = False

    ''' <summary>
    ''' Whenever the value box loses focus in a transaction template, its text is written to the row
    ''' just above the tag row in the active column, whatever row is active.
    ''' </summary>
    Private Sub TextBoxSetValue_Leave(sender As Object, e As EventArgs) Handles TextBoxSetValue.Leave
        If inhibitOptionEvents Then Exit Sub
        Try
            Dim row1 As Long = 0
            Dim col1 As Long = 0
            excelHelper.ActiveGetCellAddressRef(row1, col1)

            If templateStructControl.IsStaticTemplate = False Then

                excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagRow - 1, col1, Me.TextBoxSetValue.Text)

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only adjusts the other option controls; the formula itself reaches the sheet through
    ''' ButtonCopyFormula.
    ''' </summary>
    Private Sub CheckSetFormula_CheckedChanged(sender As Object, e As EventArgs) Handles CheckSetFormula.CheckedChanged
        If inhibitOptionEvents Then Exit Sub
        inhibitOptionEvents = True
        Me.CheckBlank.Checked = False
        Me.CheckSetValue.Checked = False
        Me.TextBoxSetValue.Text = ""
        Me.TextBoxSetValue.Enabled = True
        Me.ButtonSetValue.Enabled = True
        inhibitOptionEvents = False
    End Sub

    ''' <summary>
    ''' Toggles the "'" option, following the same row rules as the in-cell checkbox.
    ''' </summary>
    Private Sub CheckBoxDontTrim_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxDontTrim.CheckedChanged
        Try
            If inhibitOptionEvents Then Exit Sub
            Dim row1 As Long = 0
            Dim col1 As Long = 0
            excelHelper.ActiveGetCellAddressRef(row1, col1)

            Dim TestRow As Long = row1
            If row1 > templateStructure.PostTrans_TagRow Then row1 = templateStructure.PostTrans_TagRow

            If templateStructControl.IsStaticTemplate() Then
                addRemoveTagProperty(row1, col1, "'", CheckBoxDontTrim.Checked, False)
            Else
                If row1 = templateStructure.PostTrans_TagRow Then
                    addRemoveTagProperty(row1, col1, "'", CheckBoxDontTrim.Checked, False)
                Else
                    addRemoveTagProperty(row1, col1, "'", CheckBoxDontTrim.Checked, True)
                End If
            End If
            excelHelper.ActiveSheetSelectCellRef(TestRow, col1)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button2_Click_2(sender As Object, e As EventArgs) Handles Button2.Click
        ' Opens the training topic about tag properties.
        windowManager.DoHelpInSettings("TrainingVideo200:TagProp")

    End Sub

    Private Sub ButtonSetValue_Click(sender As Object, e As EventArgs) Handles ButtonSetValue.Click

    End Sub

    Private Sub ButtonCopyFormula_Click(sender As Object, e As EventArgs) Handles ButtonCopyFormula.Click

    End Sub

    ''' <summary>
    ''' Unticks the other options without inhibitOptionEvents. On the tag row, ticking writes "X"
    ''' into the cell above, and unticking writes the value box text, which has just been emptied.
    ''' On header rows, the "!" marker is added to the comment when Blank is unticked and removed
    ''' when it is ticked, the inverse that UpdateCellProperties shows. Static templates leave the
    ''' sheet unchanged.
    ''' </summary>
    Private Sub CheckBlank_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBlank.CheckedChanged
        If inhibitOptionEvents Then Exit Sub
        Me.CheckSetValue.Checked = False
        Me.TextBoxSetValue.Text = ""
        Me.TextBoxSetValue.Enabled = False
        Me.ButtonSetValue.Enabled = False
        Me.CheckSetFormula.Checked = False
        Try
            Dim row1 As Long = 0
            Dim col1 As Long = 0

            excelHelper.ActiveGetCellAddressRef(row1, col1)
            If row1 > templateStructure.PostTrans_TagRow Then row1 = templateStructure.PostTrans_TagRow

            If templateStructControl.IsStaticTemplate Then
                'dont inverse. do nothing
            Else
                If row1 = templateStructure.PostTrans_TagRow Then
                    If CheckBlank.Checked = True Then
                        excelHelper.ActiveSheetSetCellTextRef(row1 - 1, col1, "X")
                    Else
                        excelHelper.ActiveSheetSetCellTextRef(row1 - 1, col1, Me.TextBoxSetValue.Text)
                    End If
                Else
                    addRemoveTagProperty(row1, col1, "!", (Not CheckBlank.Checked), True)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Toggles the "#" option shown as no-extract, following the same row rules as the in-cell
    ''' checkbox.
    ''' </summary>
    Private Sub CheckNoExtract_CheckedChanged(sender As Object, e As EventArgs) Handles CheckNoExtract.CheckedChanged
        Try
            If inhibitOptionEvents Then Exit Sub
            Dim row1 As Long = 0
            Dim col1 As Long = 0
            excelHelper.ActiveGetCellAddressRef(row1, col1)

            Dim TestRow As Long = row1
            If row1 > templateStructure.PostTrans_TagRow Then row1 = templateStructure.PostTrans_TagRow

            If templateStructControl.IsStaticTemplate() Then
                addRemoveTagProperty(row1, col1, "#", CheckNoExtract.Checked, False)
            Else
                If row1 = templateStructure.PostTrans_TagRow Then
                    addRemoveTagProperty(row1, col1, "#", CheckNoExtract.Checked, False)
                Else
                    addRemoveTagProperty(row1, col1, "#", CheckNoExtract.Checked, True)
                End If
            End If
            excelHelper.ActiveSheetSelectCellRef(TestRow, col1)
        Catch ex As Exception

        End Try
    End Sub


End Class
