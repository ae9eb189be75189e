' Fills a list view with a fixed set of quote rows when any of the four search buttons is pressed,
' and opens a quote workbook in Excel when a row is double-clicked. Each search clears the list
' first, so repeated clicks never duplicate rows. A double-click hides the form and picks a
' workbook name in the register folder by the accounts app ID setting. It then either selects an
' already-open copy, or opens the workbook and sends an ActivateSheet command. Button4 hides this
' form while a follow-up dialog runs.
Imports Microsoft.VisualBasic
Imports System.Windows.Forms

Public Class frmFindWindow

    Private Sub Button19_Click(sender As Object, e As EventArgs) Handles Button19.Click
        DoSearch()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        DoSearch()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        DoSearch()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        DoSearch()
    End Sub

    ''' <summary>
    ''' Clearing before adding keeps the list at exactly five rows however often a search runs.
    ''' </summary>
    Public Sub DoSearch()
        ListViewBox.Items.Clear()
        addItem("1 Nov 2015", "Quote", 4456.39, "42001", "SW1 3UI", "Quote for replace bathroom in London")
        addItem("9 Octv 2015", "Quote", 56456.34, "42002", "LE3 5FY", "Repaint of bridge")
        addItem("16 Sept 2015", "Quote", 3405.27, "42003", "PE13 2QL", "Supply kitchen materials")
        addItem("12 Sept 2015", "Quote", 2976.0, "42004", "FG2 5AS", "4 Computers and few bits")
        addItem("5 Jan 2015", "Quote", 29000.0, "42005", "J21 8GH", "Reroof flats")
    End Sub

    ''' <summary>
    ''' The first argument becomes the row's main text and the other five become subitems in order,
    ''' so argument order must match the list view's column order.
    ''' </summary>
    Public Sub addItem(T1, ByVal t2, ByVal t3, ByVal t4, ByVal t5, ByVal t6)
        Dim item As New ListViewItem
        item.Text = T1
        item.SubItems.Add(t2)
        item.SubItems.Add(t3)
        item.SubItems.Add(t4)
        item.SubItems.Add(t5)
        item.SubItems.Add(t6)
        ListViewBox.Items.Add(item)
        item = Nothing
    End Sub

    Private Sub frmFindWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub ListViewBox_DoubleClick(sender As Object, e As EventArgs) Handles ListViewBox.DoubleClick
        Dim registerPath As String = settings.globalSettings.getRegisterPath
        Me.Hide()
        Dim myfile As String = ""
        ' The workbook chosen depends only on this setting, not on which row was double-clicked.
        If settings.overideAccountsAppID = "200" Then
            myfile = registerPath & "\" & "QUOTE00042003.xls"
        Else
            myfile = registerPath & "\" & "QUOTE00040503.xls"
        End If
        If My.Computer.FileSystem.FileExists(myfile) Then
            ' An already-open workbook is only selected; opening and the ActivateSheet command
            ' happen just for a fresh open, so no second copy is loaded.
            If Not excelHelper.WorkBookIsOpenAlreadyAndSelect(myfile) Then
                excelHelper.WorkBookOpenExisting(myfile, True)
                message.sendCommand("ActivateSheet", myfile, "", "", "")
            End If
        Else
            MsgBox("Cannot find " & myfile & " to open", MsgBoxStyle.Critical, ApplicationName)
        End If
    End Sub

    Private Sub ListViewBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListViewBox.SelectedIndexChanged

    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Me.Hide()
        Dim frm As New frmFollowUp
        ' ShowDialog blocks until the follow-up form closes, so Me.Show runs only afterwards.
        frm.ShowDialog()
        Me.Show()
    End Sub
End Class
