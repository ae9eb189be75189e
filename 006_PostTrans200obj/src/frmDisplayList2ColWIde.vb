' Shows a list for the user to pick a row from, and returns the pick through public fields rather
' than a return value. The caller fills ListViewBox, and can set columns with SetColWidth or show
' the refresh button with enableRefresh. Every exit hides the form instead of closing it, so the
' caller can still read the fields.
Imports System.Windows.Forms

Public Class frmDisplayList2ColWIde
    ''' <summary>
    ''' The caller reads these after the form hides. retOk marks a pick, and retRefresh marks a
    ''' request to reload the cached list.
    ''' </summary>
    Public retOk As Boolean = False
    Public retRefresh As Boolean = False
    Public ret_Code As String = ""
    Public ret_Desc As String = ""


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer turns itself off first, so the focus and the first-row preselect happen only
        ' once.
        Timer1.Enabled = False
        ListViewBox.Focus()
        If ListViewBox.Items.Count > 0 Then
            ListViewBox.Items(0).Selected = True
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Selected()
    End Sub

    Private Sub ListViewBox_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewBox.DoubleClick
        Selected()
    End Sub

    Public Sub Selected()
        Dim listitems As ListView.SelectedListViewItemCollection = ListViewBox.SelectedItems

        ' Only the last selected item's first two cells are kept. With nothing selected, retOk
        ' still becomes True and the fields keep their earlier values.
        For Each item As ListViewItem In listitems
            ret_Code = item.SubItems(0).Text
            ret_Desc = item.SubItems(1).Text
        Next
        retOk = True
        Me.Hide()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Hides without setting retOk or retRefresh, so both stay False.
        Me.Hide()
    End Sub

    Private Sub ListViewBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewBox.SelectedIndexChanged
        Button1.Enabled = True
    End Sub

    Public Sub SetColWidth(ByVal Col As Integer, ByVal Name As String, Optional ByVal Width As Long = -1)
        ' A Col past the last index appends a new column. For example, with two columns, Col 2
        ' adds the third.
        If Col > ListViewBox.Columns.Count - 1 Then
            ListViewBox.Columns.Add(Name)
        Else
            ListViewBox.Columns(Col).Text = Name
        End If
        ' The default Width of -1 leaves the current width unchanged.
        If Width > -1 Then ListViewBox.Columns(Col).Width = Width
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        MsgBox("In order to offer premium performance, PostTrans caches this data.  PostTrans will REFRESH this data.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, ApplicationName)
        retRefresh = True
        Me.Hide()
    End Sub

    Public Sub enableRefresh()
        Button3.Visible = True
    End Sub

    Private Sub frmDisplayList2Col_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
