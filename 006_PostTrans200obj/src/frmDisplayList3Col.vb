' Offers the same pick-a-row dialog for a three-column list. A selection copies the first two
' cells into ret_Code and ret_Desc and sets retOk. The refresh button sets retRefresh instead, and
' cancel sets neither. The form is hidden, not closed, so its fields stay readable to the caller.
Imports System.Windows.Forms

Public Class frmDisplayList3Col
    Public retOk As Boolean = False
    Public retRefresh As Boolean = False
    Public ret_Code As String = ""
    Public ret_Desc As String = ""

    Public Sub Selected()
        Dim listitems As ListView.SelectedListViewItemCollection = ListViewBox.SelectedItems

        ' When several rows are selected, the last one overwrites the earlier ones. With none
        ' selected, the fields keep their prior values, but retOk is still set.
        For Each item As ListViewItem In listitems
            ret_Code = item.SubItems(0).Text
            ret_Desc = item.SubItems(1).Text
        Next
        retOk = True
        Me.Hide()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Selected()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Hide()
    End Sub

    Private Sub ListViewBox_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewBox.DoubleClick
        Selected()
    End Sub

    Private Sub ListViewBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewBox.SelectedIndexChanged
        ' The selection button becomes usable only after the list's selection first changes.
        Button1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Disabling the timer before acting makes this a one-shot startup step that focuses the
        ' list and selects row 0 if there is one.
        Timer1.Enabled = False
        ListViewBox.Focus()
        If ListViewBox.Items.Count > 0 Then
            ListViewBox.Items(0).Selected = True
        End If
    End Sub

    Private Sub frmDisplayList3Col_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub


    Public Sub SetColWidth(ByVal Col As Integer, ByVal Name As String, Optional ByVal Width As Long = -1)
        ' Unlike the two-column form, this never adds columns, so Col must index an existing
        ' column. A Width of -1 keeps the current width.
        If Width > -1 Then ListViewBox.Columns(Col).Width = Width
        ListViewBox.Columns(Col).Text = Name
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        MsgBox("In order to offer premium performance, PostTrans caches this data.  PostTrans will REFRESH this data.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, ApplicationName)
        ' Marks a reload request rather than a pick, so retOk remains False.
        retRefresh = True
        Me.Hide()
    End Sub

    Public Sub enableRefresh()
        Button3.Visible = True
    End Sub
End Class
