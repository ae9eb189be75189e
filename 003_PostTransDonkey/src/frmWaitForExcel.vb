''' <summary>Shown by WaitForExcelToClose while Excel is still running; its Stop button sets StopFlg.</summary>
Public Class frmWaitForExcel
    Inherits System.Windows.Forms.Form
    Public Label1 As New System.Windows.Forms.Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Text = "Please close Excel to continue..."}
    Public WithEvents Button1 As New System.Windows.Forms.Button With {.Dock = DockStyle.Bottom, .Text = "Stop"}

    Public Sub New()
        Me.ClientSize = New Size(320, 100)
        Me.StartPosition = FormStartPosition.CenterScreen
        ' TopMost keeps the prompt above other windows, Excel's included, while the user closes
        ' Excel.
        Me.TopMost = True
        Me.Controls.Add(Label1)
        Me.Controls.Add(Button1)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The click neither closes the form nor stops anything itself; it only sets the shared
        ' flag.
        StopFlg = True
    End Sub
End Class
