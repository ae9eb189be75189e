''' <summary>
''' A dialog that records which button the user pressed in RetOK and lets them step a gross amount
''' up or down by 0.01 within a window around its original value. Every button hides the form
''' instead of closing it, so the caller can still read RetOK and the adjusted amount afterwards.
''' The amount, its original value and the label prefix are public fields that the form reads but
''' never fills in itself.
''' </summary>
Public Class frmSummary

    ''' <summary>
    ''' Stays empty until a button sets it to OK, CANCEL or CANCELALL.
    ''' </summary>
    Public RetOK As String = ""
    Public grossAmnountForAdjustment As Double = 0.00
    Public grossAmnountForAdjustmentOriginalValue As Double = 0.00
    Public grossAmnountForAdjustmentTxt As String = ""

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        RetOK = "CANCEL"
        Me.Hide()

    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        RetOK = "OK"
        Me.Hide()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        RetOK = "OK"
        Me.Hide()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        RetOK = "CANCELALL"
        Me.Hide()
    End Sub

    Private Sub WebBrowser1_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

    End Sub

    Private Sub ButtonMinus_Click(sender As Object, e As EventArgs) Handles ButtonMinus.Click
        ' With an original value of 10.00 and a limit of 0.05, clicks are refused once the amount
        ' reaches 9.95. Both sides are rounded so that floating-point drift cannot let the amount
        ' slip past the bound.
        If Math.Round(grossAmnountForAdjustment, 2) <= Math.Round(grossAmnountForAdjustmentOriginalValue - Globals.grossAmnountForAdjustmentLimit, 2) Then
            MsgBox("The maximum you are allowed to adjust is " & Globals.grossAmnountForAdjustmentLimit & " peance", MsgBoxStyle.Critical, Globals.ApplicationName)
        Else
            ' The result is rounded again after each step, so repeated 0.01 steps do not build up
            ' binary error.
            grossAmnountForAdjustment = Math.Round(grossAmnountForAdjustment - 0.01, 2)
            updateGrossAmnountForAdjustmentTxt()
        End If
    End Sub

    Public Sub updateGrossAmnountForAdjustmentTxt()
        ' The Double is appended with default formatting, so 12.30 shows as 12.3.
        LabelGross.Text = grossAmnountForAdjustmentTxt & grossAmnountForAdjustment
    End Sub

    Private Sub ButtonPlus_Click(sender As Object, e As EventArgs) Handles ButtonPlus.Click
        ' This mirrors the minus check. With the same figures, clicks are refused once the amount
        ' reaches 10.05.
        If Math.Round(grossAmnountForAdjustment, 2) >= Math.Round(grossAmnountForAdjustmentOriginalValue + Globals.grossAmnountForAdjustmentLimit, 2) Then
            MsgBox("The maximum you are allowed to adjust is " & Globals.grossAmnountForAdjustmentLimit & " peance", MsgBoxStyle.Critical, Globals.ApplicationName)
        Else
            grossAmnountForAdjustment = Math.Round(grossAmnountForAdjustment + 0.01, 2)
            updateGrossAmnountForAdjustmentTxt()
        End If
    End Sub

    Private Sub frmSummary_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub
End Class
