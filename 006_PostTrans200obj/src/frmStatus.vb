Public Class frmStatus


    ''' <summary>
    ''' Only the Stop button sets this; nothing here clears it.
    ''' </summary>
    Public StopFlg As Boolean = False 'Use this to stop your looping
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        StopFlg = True
    End Sub
End Class
