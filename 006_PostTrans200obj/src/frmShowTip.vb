''' <summary>
''' Shows one tip from Ztips.showTip and records the user's choice in RetOK. Either OK button sets
''' "OK". Don't-show-again sets "NoMore" after writing "N" under tipno, so showTip skips that tip
''' later. The link label sets "SHOW" and opens LineURL in the browser. Every choice hides the form
''' rather than closing it.
''' </summary>
Public Class frmShowTip

    Public RetOK As String = ""
    Public tipno As Long = 0
    Public LineURL As String = ""

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click

        RetOK = "OK"

        Me.Hide()

    End Sub

    Private Sub ButtonDontShowAgain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDontShowAgain.Click
        On Error Resume Next
        RetOK = "NoMore"

        GLOBALS.Tools.Registry.SaveLocalUser("Software\" & GLOBALS.settingsRegNameOnServer & "\Settings\tip", tipno, "N")

        Me.Hide()

    End Sub

    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label3.Click
        On Error Resume Next

        RetOK = "SHOW"
        Me.Hide()
        GLOBALS.Tools.Internet.OpenURLInBrowser(LineURL)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        RetOK = "OK"
        Me.Hide()

    End Sub
End Class
