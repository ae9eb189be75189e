' Shows a list of companies filled by Globals.acc when the form loads and hands the chosen one
' back through public fields. Loading sets noCompaniesInList when the list ends up empty, even if
' filling it threw. Choosing by button or double-click copies code, name and path from the
' selected row, sets retOk and hides the form, while cancelling hides it with retOk False.
Imports System.Windows.Forms
Imports System.Windows.Forms.ListView

Public Class frmCompanySelection
    Public retOk As Boolean = False
    Public noCompaniesInList As Boolean = False

    Public ret_CompanyName As String = ""
    Public ret_CompanyPATH As String = ""
    Public ret_CopmanyCode As String = ""
    Private Property Sage50 As Object

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        SelectCompany()
    End Sub
    Public Sub SelectCompany()
        Dim col As ListView.SelectedListViewItemCollection = Me.CompanyListView.SelectedItems
        ' With no row selected nothing changes and the form stays open.
        If col.Count = 0 Then Exit Sub
        Dim item As ListViewItem
        ' If several rows are selected, each pass overwrites the fields, so the last row wins.
        For Each item In col      'where col is: "System.Windows.Forms.ListView.SelectedListViewItemCollection"
            ret_CopmanyCode = item.SubItems(0).Text
            ret_CompanyName = item.SubItems(1).Text
            ret_CompanyPATH = item.SubItems(2).Text
        Next
        retOk = True
        Me.Hide()
    End Sub

    Private Sub frmCompanySelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        noCompaniesInList = False
        Try
            Call Globals.acc.GetCompanyListToDisplay(CompanyListView)
        Catch ex As Exception
        End Try
        If CompanyListView.Items.Count = 0 Then
            noCompaniesInList = True
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        retOk = False
        Me.Hide()
    End Sub

    Private Sub CompanyListView_DoubleClick(sender As Object, e As EventArgs) Handles CompanyListView.DoubleClick
        SelectCompany()
    End Sub

    Private Sub CompanyListView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CompanyListView.SelectedIndexChanged
        Me.Button1.Enabled = True
    End Sub
End Class
