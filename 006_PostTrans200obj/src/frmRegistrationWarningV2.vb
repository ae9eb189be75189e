''' <summary>
''' The demonstration/restriction warning: the message, the restrictions and a "don't show again" tick.
''' </summary>
Public Class frmRegistrationWarningV2
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both boxes are read-only and multiline with a vertical scroll bar. Nothing here fills them,
    ''' so their text comes from the code that shows the form.
    ''' </summary>
    Friend WithEvents txtRegistration As New TextBox
    Friend WithEvents txtRegistration2 As New TextBox
    ''' <summary>
    ''' No handler here reads the tick, so it stays on the hidden form for the caller to check.
    ''' </summary>
    Friend WithEvents CheckBox1 As New CheckBox
    Friend WithEvents Button1 As New Button

    Public Sub New()
        Me.SuspendLayout()
        txtRegistration.Multiline = True
        txtRegistration.ReadOnly = True
        txtRegistration.ScrollBars = ScrollBars.Vertical
        txtRegistration.SetBounds(12, 12, 460, 110)
        txtRegistration2.Multiline = True
        txtRegistration2.ReadOnly = True
        txtRegistration2.ScrollBars = ScrollBars.Vertical
        txtRegistration2.SetBounds(12, 130, 460, 110)
        CheckBox1.Text = "Don't show this message again"
        CheckBox1.AutoSize = True
        CheckBox1.Location = New Point(12, 252)
        Button1.Text = "OK"
        ' Under ShowDialog, DialogResult OK ends the modal loop. The Click handler also hides the
        ' form, so a form opened with Show leaves the screen as well.
        Button1.DialogResult = DialogResult.OK
        Button1.SetBounds(397, 248, 75, 24)
        Me.Controls.AddRange(New Control() {txtRegistration, txtRegistration2, CheckBox1, Button1})
        Me.AcceptButton = Button1
        Me.ClientSize = New Size(484, 284)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Name = "frmRegistrationWarningV2"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Hide()
    End Sub
End Class
