''' <summary>
''' A four-button choice dialog: each button stores its own code in ret (Button1 1, Button3 2,
''' Button4 3, Button2 4) and hides the form, and the caller reads ret afterwards, which starts at
''' 1.
''' </summary>
Public Class frm200exceptionDialog
    Public ret As Long = 1
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ret = 1
        Me.Hide()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ret = 2
        Me.Hide()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ret = 3
        Me.Hide()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ret = 4
        Me.Hide()
    End Sub

    Private Sub frm200exceptionDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
