''' <summary>
''' Asks for the MS SQL user name and password; retOK is True when OK was pressed.
''' </summary>
Public Class frmSage50CompanyLogIn
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only Button1 sets True. Cancel, Escape and the title bar's close box all leave False on a
    ''' fresh form.
    ''' </summary>
    Public retOK As Boolean = False

    Friend WithEvents txtUser As New TextBox
    Friend WithEvents txtPassword As New TextBox
    ''' <summary>
    ''' Nothing here acts on the tick; the caller reads it along with the user name and password
    ''' after the form hides.
    ''' </summary>
    Friend WithEvents InpUseSQLChk As New CheckBox
    Friend WithEvents Button1 As New Button
    Friend WithEvents Button2 As New Button
    Friend WithEvents Label1 As New Label
    Friend WithEvents Label2 As New Label

    Public Sub New()
        Me.SuspendLayout()
        Label1.Text = "User name"
        Label1.SetBounds(12, 15, 90, 20)
        txtUser.SetBounds(105, 12, 200, 20)
        Label2.Text = "Password"
        Label2.SetBounds(12, 43, 90, 20)
        txtPassword.SetBounds(105, 40, 200, 20)
        ' The password is masked on screen only, and Text still returns it in full.
        txtPassword.UseSystemPasswordChar = True
        InpUseSQLChk.Text = "Use MS SQL"
        InpUseSQLChk.SetBounds(105, 66, 200, 20)
        Button1.Text = "OK"
        Button1.SetBounds(149, 95, 75, 24)
        Button2.Text = "Cancel"
        Button2.SetBounds(230, 95, 75, 24)
        Me.Controls.AddRange(New Control() {Label1, txtUser, Label2, txtPassword, InpUseSQLChk, Button1, Button2})
        ' Enter runs Button1 and Escape runs Button2, so the keyboard gives the same retOK as
        ' clicking the buttons.
        Me.AcceptButton = Button1
        Me.CancelButton = Button2
        Me.ClientSize = New Size(320, 131)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Name = "frmSage50CompanyLogIn"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        retOK = True
        ' Hiding instead of closing keeps the controls alive so the caller can read them.
        Me.Hide()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        retOK = False
        Me.Hide()
    End Sub
End Class
