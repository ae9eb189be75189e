''' <summary>
''' A sign-in dialog that reports the user's choice through the public ret field, which a caller
''' reads after the form hides itself rather than closing. Only the OK handler checks input, setting
''' ret to OK once both fields pass a minimum-length test, while cancel, new-account and
''' forgot-password set ret unconditionally. On load, the ID box is prefilled from a stored per-user
''' registry value.
''' </summary>
Public Class frmRegistrationGetAccount
    ''' <summary>
    ''' Stays empty until a button handler sets it.
    ''' </summary>
    Public ret As String = ""

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If (ValidateStuff()) Then
            ret = "OK"
            Me.Hide()
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ret = "CANCEL"
        Me.Hide()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ret = "NEW"
        Me.Hide()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ret = "FORGOT"
        Me.Hide()
    End Sub

    Function ValidateStuff() As Boolean
        ' Returns True only when ID and password each have at least 5 characters; it stops at the
        ' first failure and focuses that field, so an ID of "abcd" fails before the password is
        ' checked.
        ValidateStuff = False
        Button1.Enabled = True
        If (Len(InpID.Text) < 5) Then
            MsgBox("Please enter either account ID or the email address used to open account", MsgBoxStyle.Information, "Sign in")
            InpID.Focus()
            ValidateStuff = False
            Exit Function
        End If
        If (Len(InpPassword1.Text) < 5) Then
            MsgBox("Please enter password", MsgBoxStyle.Information, "Sign in")
            InpPassword1.Focus()
            ValidateStuff = False
            Exit Function
        End If
        ValidateStuff = True
    End Function


    Private Sub frmRegistrationGetAccount_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' If the registry read fails, the ID box is left unchanged instead of raising an error.
        On Error Resume Next
        InpID.Text = CStr(Tools.Registry.getLocalUser("Software\Gardetia\Settings\UserPass", "AccID", ""))
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click

    End Sub
End Class
