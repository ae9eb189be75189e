''' <summary>
''' The follow-up window the find window (prototype) opens; it only closes.
''' </summary>
Public Class frmFollowUp
    Inherits System.Windows.Forms.Form

    Friend WithEvents Button1 As New Button

    Public Sub New()
        Button1.Text = "Close"
        Button1.SetBounds(197, 227, 75, 24)
        Button1.DialogResult = DialogResult.OK
        Me.Controls.Add(Button1)
        Me.AcceptButton = Button1
        Me.ClientSize = New Size(284, 261)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Follow up"
        Me.Name = "frmFollowUp"
    End Sub
End Class
