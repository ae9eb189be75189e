''' <summary>
''' Double-clicking an entry accepts the dialog: the result is set to OK and the form is hidden
''' rather than closed.
''' </summary>
Public Class frmDisplayList

    Private Sub ListBox1_DoubleClick(sender As System.Object, e As System.EventArgs) Handles ListBox1.DoubleClick
        DialogResult = vbOK
        Hide()
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

    End Sub
End Class
