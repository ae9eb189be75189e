''' <summary>
''' Form whose single button handler does nothing when it runs.
''' </summary>
Public Class frmTestLookup

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
