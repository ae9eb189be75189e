' A task pane for the Excel add-in that lists tag definitions in up to three list boxes and
' inserts the selected tags into the current sheet column. populateWithTags fills the lists and
' adds the second and third tabs only when their lists have entries. Selecting an item records the
' source list in LastNo and shows its description; a double click or Button3 then passes that list
' number to insertTags. insertTags joins the selected items into a comma-separated string, shows a
' tip chosen by template type and active row, hands the string to the tag definitions for
' insertion and marks the sheet as changed.
Imports System.Windows.Forms
Imports AddinExpress.XL


Partial Public Class frmTaskPainDesign

    ''' <summary>
    ''' Set true while insertTags clears the list selections, so the SelectedIndexChanged handlers
    ''' return at once and leave LastNo and the description boxes alone.
    ''' </summary>
    Private inhibitSelectedEvent As Boolean = False
    ''' <summary>
    ''' Holds 1, 2 or 3 for the list last selected; it stays 0 until a selection is made, so Button3
    ''' then calls insertTags(0) and no list is read.
    ''' </summary>
    Private LastNo As Long = 0 'last selected , to point Tag Insert to
    Private DontAllowTab3InLines As String
    ''' <summary>
    ''' Passed to DesignWindowLookupComment on each selection and appended to
    ''' settings.webSiteBaseURL by ClickOnExtraHelp.
    ''' </summary>
    Private LastExtraInforLink As String = ""
    ''' <summary>
    ''' Lets the pane hide itself the first time it is about to be shown and never again.
    ''' </summary>
    Private HidesAtStartUp As Boolean = True

    Public Sub populateWithTags()
        ' Both optional tabs are taken out first, so the checks below can add each one back only
        ' when its list has entries.
        TabControl1.TabPages.Remove(TabPage3)
        TabControl1.TabPages.Remove(TabPage2)

        ' The lists must be filled before their item counts are checked at the end of this method.
        templateStructure.tagDefinitions.DesignWindowPopulateList(False, ListBox1, ListBox2, ListBox3, "")
        txtLine1.Text = ""
        txtLine2e.Text = "Select a tag from list above, double click to add PostTrans Tag into current column."
        TabPage1.Text = templateStructure.Tab1
        TabPage2.Text = templateStructure.Tab2
        TabPage3.Text = templateStructure.Tab3
        DontAllowTab3InLines = CStr(False)
        If templateStructControl.IsTransactionTemplate() Then DontAllowTab3InLines = "These Tags should be placed in the Header of the transaction."

        ' TabPage3 is added before TabPage2, so when both have entries the third tab appears ahead
        ' of the second.
        If ListBox3.Items.Count > 0 Then TabControl1.TabPages.Add(TabPage3)
        If ListBox2.Items.Count > 0 Then TabControl1.TabPages.Add(TabPage2)
    End Sub


    ''' <summary>
    ''' Looks up the help URL for the current cell type among the zzzExportHelp rows of AHelp.xml
    ''' and opens it at the tags anchor.
    ''' </summary>
    Private Sub Button86_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button86.Click
        Dim URL = ""
        Dim myDoc As String = settings.LocalTagsDirectory & "\AHelp.xml"
        Dim str As String = "zzzExportHelp" ' for task pane
        Dim PostTransTagEditNo As Long = 0

        Dim doc As New System.Xml.XmlDocument
        ' With no resolver, external references in the help file are not fetched while it loads.
        doc.XmlResolver = Nothing
        'Load the xml document
        doc.Load(myDoc)

        Dim ndeList As Xml.XmlNodeList = _
        doc.DocumentElement.SelectNodes("/dataroot/" & str)

        Dim myACt2Name = ""
        Dim myACtContents = ""
        Dim myParentContents = ""

        ' Every row is checked, so when several TYPEId values match, the URL of the last match is
        ' used.
        For Each RowNode As Xml.XmlNode In ndeList

            Dim typeIdNode As Xml.XmlNode = RowNode.SelectSingleNode("TYPEId")
            Dim id As String = typeIdNode.InnerText
            If id = templateStructControl.GetCurrentAlCell() Then
                Dim urlNode As Xml.XmlNode = RowNode.SelectSingleNode("URL")

                URL = urlNode.InnerText
            End If

        Next


        Try
            If URL <> "" Then
                ' Any # already stored in the URL is removed so only the #tags anchor is left,
                ' e.g. "page#top" becomes "pagetop#tags".
                URL = URL.Replace("#", "")
                Tools.Internet.OpenURLInBrowser(URL & "#tags")
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Hide()
    End Sub

    Private Sub ListBox1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListBox1.MouseDoubleClick
        Call insertTags(1)
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If inhibitSelectedEvent Then Return

        LastNo = 1
        templateStructure.tagDefinitions.DesignWindowLookupComment(False, ListBox1, txtLine1, txtLine2e, txtExtraInfo, LastExtraInforLink)

    End Sub

    ''' <summary>
    ''' ListNo picks the list box that supplies the items; any value other than 1, 2 or 3 adds
    ''' nothing, but the tip and insertion steps still run with empty strings.
    ''' </summary>
    Public Sub insertTags(ByVal ListNo As Long)

        Try

            Dim StrTag As String = ""
            Dim strDesc As String = ""

            If ListNo = 1 Then
                For Each item As String In ListBox1.SelectedItems
                    Dim strTagFullDesc As String = item
                    Dim strHideDesc As String = Tools.Text.ExtractCode(strTagFullDesc, True, "|")
                    ' Every selected item adds its full text and a comma to StrTag, and its
                    ' trimmed code plus a comma to strDesc, so two items give two trailing-comma
                    ' entries.
                    StrTag = StrTag & strTagFullDesc & ","
                    strDesc = strDesc & Trim(strHideDesc) & ","
                Next
            End If

            If ListNo = 2 Then
                If DontAllowTab3InLines <> "" Then
                    Dim row As Long = 0
                    Dim col As Long = 0
                    excelHelper.ActiveGetCellAddressRef(row, col)
                End If

                For Each item As String In ListBox2.SelectedItems
                    Dim strTagFullDesc As String = item
                    Dim strHideDesc As String = Tools.Text.ExtractCode(strTagFullDesc, True, "|")
                    StrTag = StrTag & strTagFullDesc & ","
                    strDesc = strDesc & Trim(strHideDesc) & ","
                Next
            End If

            If ListNo = 3 Then
                For Each item As String In ListBox3.SelectedItems
                    Dim strTagFullDesc As String = item
                    Dim strHideDesc As String = Tools.Text.ExtractCode(strTagFullDesc, True, "|")
                    StrTag = StrTag & strTagFullDesc & ","
                    strDesc = strDesc & Trim(strHideDesc) & ","
                Next
            End If

            ' Clearing the selections raises SelectedIndexChanged, so the flag is raised around
            ' these calls and dropped straight after.
            inhibitSelectedEvent = True
            ListBox1.ClearSelected()
            ListBox2.ClearSelected()
            ListBox3.ClearSelected()
            inhibitSelectedEvent = False

            If templateStructControl.IsTransactionTemplate() Then
                Dim row As Long = 0
                Dim col As Long = 0
                excelHelper.ActiveGetCellAddressRef(row, col)
                ' Rows above PostTrans_TagRow are treated as the transaction header; there a tip
                ' shows only when some selected code starts with TH, while every row at or below
                ' it gets the line tip.
                If row < templateStructure.PostTrans_TagRow Then
                    ' The leading comma lets the first code match the same ",TH" pattern as the
                    ' later ones, e.g. "THDATE,LN1," becomes ",THDATE,LN1," and matches.
                    If InStr("," & strDesc, ",TH") > 0 Then
                        Dim tip As New Ztips
                        Call tip.showTip(Ztips.TipType.Tags_firstTransHeaderTagAdded)
                        tip = Nothing
                    End If
                Else
                    Dim tip As New Ztips
                    Call tip.showTip(Ztips.TipType.Tags_firstTransLineTagAdded)
                    tip = Nothing
                End If

            Else
                Dim tip As New Ztips
                tip.showTip(Ztips.TipType.Tags_firstStaticLineTagAdded)
                tip = Nothing

            End If


            ' The sheet is marked changed only when the insertion reports success, and
            ' non-transaction templates also rewrite their filter line first.
            If templateStructure.tagDefinitions.DesignWindowInsertTagsSelected(templateStructure.TemplateType_TypeName, StrTag, True, True) Then
                If templateStructControl.IsTransactionTemplate() = False Then
                    templateStructure.filterDefinitions.WriteFilterLine(True, True)
                End If
                templateStructControl.ChgSheetDesignContentsHasChanged()
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub ListBox2_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox2.DoubleClick
        Call insertTags(2)
    End Sub

    Private Sub ListBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox2.SelectedIndexChanged
        If inhibitSelectedEvent Then Return
        LastNo = 2
        templateStructure.tagDefinitions.DesignWindowLookupComment(False, ListBox2, txtLine1, txtLine2e, txtExtraInfo, LastExtraInforLink)

    End Sub

    Private Sub ListBox3_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox3.DoubleClick
        Call insertTags(3)
    End Sub

    Private Sub ListBox3_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox3.SelectedIndexChanged
        If inhibitSelectedEvent Then Return
        LastNo = 3
        templateStructure.tagDefinitions.DesignWindowLookupComment(False, ListBox3, txtLine1, txtLine2e, txtExtraInfo, LastExtraInforLink)
    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        ' Each tick of Timer2 is forwarded to the template controller's periodic routine.
        templateStructControl.oneMinTick()
    End Sub

    Private Sub txtExtraInfo_Click(sender As Object, e As EventArgs) Handles txtExtraInfo.Click
        Call ClickOnExtraHelp()
    End Sub

    Public Sub ClickOnExtraHelp()
        Try
            ' The address is the site base URL plus the link recorded at the last selection; any
            ' error from opening the browser is swallowed.
            Tools.Internet.OpenURLInBrowser(settings.webSiteBaseURL & LastExtraInforLink)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub frmTaskPainDesign_ADXBeforeTaskPaneShow(sender As Object, e As ADXBeforeTaskPaneShowEventArgs) Handles MyBase.ADXBeforeTaskPaneShow
        If HidesAtStartUp Then
            ' Hiding here means the pane stays out of view on its first show until code makes it
            ' visible.
            Me.Visible = False
            HidesAtStartUp = False
        End If
    End Sub

    Private Sub frmTaskPainDesign_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Inserts from whichever list was last selected, using LastNo.
        insertTags(LastNo)
    End Sub

    Private Sub Timer3_Tick(sender As Object, e As EventArgs) Handles Timer3.Tick

        Timer3.Enabled = False 'only fire once when pane first populated

        'shows user the first tip for the template type
        Dim pType As String = UCase(a1SheetSettings.GetTemplateTypeInCellA1())
        ' The tip depends on the template type, and the type from A1 is upper-cased so the
        ' comparison with SAGE200TRANS ignores case.
        Dim tip As New Ztips

        If templateStructControl.IsTransactionTemplate() Then
            If pType = "SAGE200TRANS" Then
                tip.showTip(Ztips.TipType.Tags_Sage200TransactionIO)
            Else
                tip.showTip(Ztips.TipType.Tags_FirstShownTransaction)
            End If
        Else
            tip.showTip(Ztips.TipType.Tags_FirstShownStatic)
        End If
        ' Releases the reference once the single tip for this template type has been shown.
        tip = Nothing

    End Sub

End Class
