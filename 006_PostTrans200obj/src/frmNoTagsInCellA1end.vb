''' <summary>
''' Help prompt form: Button1 opens settings help for the caller-supplied HelpTag, and both buttons
''' hide the form.
''' </summary>
Public Class frmNoTagsInCellA1end
    Public HelpTag As String

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        GLOBALS.windowManager.DoHelpInSettings(HelpTag)

        Me.Hide()

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Me.Hide()

    End Sub
End Class
