''' <summary>
''' Keeps at most one status form in a field. frmStatusShow builds a new one at 100,100 with empty
''' labels. The temp hide and show pair toggle it without losing its text. frmStatusUpdate rewrites
''' its labels. frmStatusClose disposes it and clears the field. zSettings and zSage200Dummy only
''' hold the working and semaphore folder paths and a database number.
''' </summary>
Public Class zWindowManager
    Dim frmStatus As frmStatus

    Public Sub frmStatusShow(ByVal Caption)
        Dim maxWidth As Long = 0
        Dim maxHeight As Long = 0

        ' Only the field is replaced here; a form shown by an earlier call is not closed, so call
        ' frmStatusClose first.
        frmStatus = New frmStatus

        With frmStatus
            .Top = maxHeight + 100
            .Left = maxWidth + 100
            .Text = Caption
            .StopFlg = False
            .txtLable1.Text = ""
            .txtLable2.Text = ""
            .Show()
        End With
    End Sub


    Public Sub frmStatusTempHide()

        ' Both temp methods do nothing when no form exists, as before frmStatusShow or after
        ' frmStatusClose.
        If IsNothing(frmStatus) = False Then frmStatus.Hide()
    End Sub

    Public Sub frmStatusTempShowAgain()

        If IsNothing(frmStatus) = False Then frmStatus.Show()
    End Sub


    ''' <summary>
    ''' Disposes the form so its handles are released. Clearing the reference means the next frmStatusShow
    ''' builds a fresh form.
    ''' </summary>
    Public Sub frmStatusClose()
        On Error Resume Next
        If IsNothing(frmStatus) = False Then
            frmStatus.Hide()
            frmStatus.Dispose()
        End If


        frmStatus = Nothing
    End Sub

    Public Sub frmStatusUpdate(ByVal t1 As String, ByVal t2 As String)
        ' Errors are ignored, so with no form every line fails and the call changes nothing.
        On Error Resume Next

        With frmStatus
            ' An empty argument leaves that label as it was, so one label can be updated alone but
            ' neither can be cleared this way.
            If t1 <> "" Then .txtLable1.Text = t1
            If t2 <> "" Then .txtLable2.Text = t2
            .Refresh()
        End With

    End Sub


    Public Sub DoHelpInSettings(ByVal t As String)

    End Sub

End Class


Public Class zSettings

    Public LocalWokingDirectory As String = ""
    Public PrintSemephoreDir As String = ""
End Class

Public Class zSage200Dummy

    ''' <summary>
    ''' Starts at zero and nothing in this file changes it.
    ''' </summary>
    Public LastOpenedDatabaseNo As Int64 = 0

End Class
