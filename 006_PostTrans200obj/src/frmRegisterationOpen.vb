''' <summary>
''' A registration form that checks company, contact, e-mail, phone and password fields as the user
''' types, and hides itself once they pass. The load event and every TextChanged handler call
''' ValidateStuff, which decides whether Button1 is enabled. Button2 checks a promo code through the
''' registration object, which must be assigned before that click. Button1 will not proceed while a
''' typed promo code has not passed that check. Hiding rather than closing keeps the form instance
''' and its field values available.
''' </summary>
Public Class frmRegisterationOpen

    Public registration As zRegistrationV2
    ''' <summary>
    ''' Set from the outcome of the most recent promo check in Button2_Click.
    ''' </summary>
    Dim PromoValidated As Boolean = False

    Private Sub frmNorvoTroServerRegisteration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.ValidateStuff()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' An empty promo field skips this check. A non-empty one must already have passed Button2.
        If Me.InpPromo.Text <> "" Then
            If Me.PromoValidated = False Then
                MsgBox("Please press [Check Code] button to check the promo code.", MsgBoxStyle.Information, Globals.ApplicationName)
                Exit Sub
            End If
        End If

        Dim msg As String = ""
        ' Each assignment raises TextChanged and reruns ValidateStuff. The e-mail field also keeps
        ' "@", ".", "-", "_" and "+".
        Me.InpCompany.Text = Globals.Tools.Text.ExtractChrsSpaceAndNumbers(Me.InpCompany.Text, "", "")
        Me.InpFirst.Text = Globals.Tools.Text.ExtractChrsSpaceAndNumbers(Me.InpFirst.Text, "", "")
        Me.InpSurname.Text = Globals.Tools.Text.ExtractChrsSpaceAndNumbers(Me.InpSurname.Text, "", "")
        Me.InpEmail.Text = Globals.Tools.Text.ExtractChrsSpaceAndNumbers(Me.InpEmail.Text, "@.-_+", "")
        Me.InpPhone.Text = Globals.Tools.Text.ExtractChrsSpaceAndNumbers(Me.InpPhone.Text, "", "")

        ' Enabled is read after the sanitising assignments, because the ValidateStuff runs they
        ' trigger can disable the button when removed characters leave a field below its minimum
        ' length.
        If Not Me.Button1.Enabled Then Exit Sub

        Me.Hide()

    End Sub

    ''' <summary>
    ''' Starts by enabling Button1 and hiding every marker. Each failing rule then shows its marker
    ''' and disables the button, and nothing re-enables it, so the button stays on only if every
    ''' rule passes. Rules sharing a label overwrite its text. For example, e-mail "a@" first gets
    ''' "Invalid" (no dot) and then "Required" (length 2).
    ''' </summary>
    Sub ValidateStuff()

        Me.ReqContact.Visible = False
        Me.Button1.Enabled = True

        Me.ReqComanyName.Visible = False
        Me.ReqContact.Visible = False
        Me.ReqEmail.Visible = False
        Me.ReqPassword.Visible = False
        Me.ReqPhone.Visible = False

        ' At least 8 characters are needed. For example, "Acme Ltd" is exactly 8 and passes.
        If Len(Me.InpCompany.Text) < 8 Then
            Me.ReqComanyName.Text = "Required"
            Me.ReqComanyName.Visible = True
            Me.Button1.Enabled = False
        End If

        ' First name and surname share the ReqContact marker, so either one being short shows it.
        If Len(Me.InpFirst.Text) < 3 Then
            Me.ReqContact.Text = "Required"
            Me.ReqContact.Visible = True
            Me.Button1.Enabled = False

        End If

        If Len(Me.InpSurname.Text) < 3 Then
            Me.ReqContact.Text = "Required"
            Me.ReqContact.Visible = True
            Me.Button1.Enabled = False
        End If

        ' Both "@" and "." must appear somewhere, in any order and position.
        If Len(Me.InpEmail.Text) > 0 Then
            If InStr(Me.InpEmail.Text, "@") = 0 Or InStr(Me.InpEmail.Text, ".") = 0 Then
                Me.ReqEmail.Text = "Invalid"
                Me.ReqEmail.Visible = True
                Me.Button1.Enabled = False
            End If
        End If
        If Len(Me.InpEmail.Text) < 3 Then
            Me.ReqEmail.Text = "Required"
            Me.ReqEmail.Visible = True
            Me.Button1.Enabled = False
        End If

        If Len(Me.InpPhone.Text) < 5 Then
            Me.ReqPhone.Text = "Required"
            Me.ReqPhone.Visible = True
            Me.Button1.Enabled = False

        End If

        ' Only the first field's length is checked. The second field just has to match it.
        If Me.InpPassword1.Text <> Me.InpPassword2.Text Then
            Me.ReqPassword.Text = "Password must be the same"
            Me.ReqPassword.Visible = True
            Me.Button1.Enabled = False
        End If
        ' When both rules fail, this length message replaces the mismatch text.
        If Len(Me.InpPassword1.Text) < 8 Then
            Me.ReqPassword.Text = "Please enter password of 8 chars"
            Me.ReqPassword.Visible = True
            Me.Button1.Enabled = False
        End If


    End Sub


    Private Sub InpCompany_TextChanged(sender As Object, e As EventArgs) Handles InpCompany.TextChanged
        Me.ValidateStuff()
    End Sub

    Private Sub InpEmail_TextChanged(sender As Object, e As EventArgs) Handles InpEmail.TextChanged
        Me.ValidateStuff()
    End Sub

    Private Sub InpPhone_TextChanged(sender As Object, e As EventArgs) Handles InpPhone.TextChanged
        Me.ValidateStuff()
    End Sub

    Private Sub InpSurname_TextChanged(sender As Object, e As EventArgs) Handles InpSurname.TextChanged
        Me.ValidateStuff()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim msg As String = ""
        ' The message in msg is displayed whether the check succeeds or fails.
        If Me.registration.CheckResellerCode(Me.InpPromo.Text, msg) Then
            MsgBox(msg, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Check Promo code")

            ' A ResellerID of zero labels the code as a discount. Any other value labels it as a
            ' reseller.
            If Me.registration.ResellerID = 0 Then
                Me.LabelReseller.Text = "Discount:" & msg
            Else
                Me.LabelReseller.Text = "Reseller:" & msg
            End If
            Me.LabelReseller.Visible = True
            Me.PromoValidated = True

        Else
            Me.LabelReseller.Visible = True
            Me.LabelReseller.Text = msg

            ' A failed check clears the flag, so Button1 blocks again until a code passes or the
            ' promo field is emptied.
            Me.PromoValidated = False
            MsgBox(msg, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Check Promo code")
        End If

    End Sub

    Private Sub InpPassword2_TextChanged(sender As Object, e As EventArgs) Handles InpPassword2.TextChanged
        Me.ValidateStuff()
    End Sub

    Private Sub InpPassword1_TextChanged(sender As Object, e As EventArgs) Handles InpPassword1.TextChanged
        Me.ValidateStuff()
    End Sub

    Private Sub InpFirst_TextChanged(sender As Object, e As EventArgs) Handles InpFirst.TextChanged
        Me.ValidateStuff()
    End Sub

    Private Sub ReqContact_Click(sender As Object, e As EventArgs) Handles ReqContact.Click

    End Sub
End Class
