''' <summary>The small "please wait" window the upgrade methods show while they copy files.</summary>
Public Class pleaseWait
    Inherits System.Windows.Forms.Form
    Public Label1 As New System.Windows.Forms.Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        Me.Text = Globals.ApplicationName
        Me.ClientSize = New Size(320, 80)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.Controls.Add(Label1)
    End Sub
End Class
