' Lets the user unlock the program by typing a registration number that is checked against the
' organisation name, and checks on load whether a stored 30-day evaluation has lapsed. On load,
' the form fills the organisation field, reads the saved state from registration.oldReg, and
' expires or refreshes it. The unlock button runs decrypt, which turns the name into a letter sum
' and compares it with a value taken from the typed number, then writes the result, user count and
' any evaluation dates back through registration.oldReg.save.
Option Explicit On
Public Class frmOLDunlock

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Any error raised inside decrypt resumes here with res still 0, so the form stays open unless
    ''' the number box is empty; decrypt returns -1 (True) on success, which hides the form.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        On Error Resume Next
        Dim res As Integer
        res = decrypt()
        If regno.Text = "" Then Me.Hide()
        If res <> 0 Then Me.Hide()
    End Sub
    Private Function decrypt() As Integer
        decrypt = 0
        Dim s As String
        Dim p As String
        Dim TotalNumber As Long
        Dim length As Long
        Dim j As Integer
        Dim expired As Integer
        Dim TempNumber As Long
        Dim Temp As String
        Dim orgbit As String
        Dim NoUsers As Long

        Dim UserStr As Long

        Dim OrgName As String

        Dim UserName As String
        Dim version As String = ""

        OrgName = Me.OrgName.Text

        If regno.Text = "" Then
            MsgBox("Please fill in Reg Number")
            Exit Function
        End If

        'Create org string
        length = Len(OrgName)
        If length > 10 Then length = 10
        For j = 1 To length
            TempNumber = Asc(UCase(Mid$(OrgName, j, 1))) - 64
            If TempNumber > 0 And TempNumber < 30 Then
                TotalNumber = TotalNumber + TempNumber
            End If
        Next


        Temp = regno.Text
        UserStr = 0
        ' A number with a colon carries an extra six-character part that encodes the user count.
        ' Without one, UserStr stays 0.
        If InStr(Temp, ":") <> 0 Then
            TempNumber = Strings.Left(Temp, InStr(Temp, ":") - 1)
            ' orgbit is everything after the colon, measured from the length of the parsed number,
            ' so the prefix must not have leading zeros.
            orgbit = Strings.Right(Temp, Len(Temp) - Len(CStr(TempNumber)) - 1)

            If Len(orgbit) <> 6 Then
                MsgBox(("Second part of unlock should be 6 chars long!"), MsgBoxStyle.Critical, "PostTrans")
                Exit Function
            End If

            Dim str1 As String
            Dim str2 As String

            str1 = Strings.Left(orgbit, 3)
            str2 = Strings.Right(orgbit, 3)
            Dim n1 As Long
            Dim n2 As Long
            n1 = 234 - ConvertStringToDouble(str1)
            n2 = ConvertStringToDouble(str2) - 538

            ' The two halves must decode to the same non-zero count under the first pair of
            ' offsets. Otherwise the second pair is tried.
            If n1 = n2 Then
                UserStr = n1
            End If
            If UserStr = 0 Then
                n1 = 321 - ConvertStringToDouble(str1)
                n2 = ConvertStringToDouble(str2) - 853

                If n1 = n2 Then
                    UserStr = n1
                End If

                ' ProfVersion is set as soon as the first pair fails, even if the second pair also
                ' fails and the function exits below.
                registration.oldReg.ProfVersion = True
                version = " (Professional version)"

            Else
                registration.oldReg.ProfVersion = False
            End If

            If UserStr = 0 Then
                MsgBox(("Second part of unlock code is not correct!"), MsgBoxStyle.Critical, "PostTrans")
                Exit Function
            End If

        Else
            TempNumber = regno.Text
        End If

        ' Numbers above this threshold mark an evaluation licence: the offset is removed and
        ' expired is set to -1.
        If TempNumber > 194361701 Then
            TempNumber = TempNumber - 199761700
            expired = True
        End If

        ' Assigning the quotient to a Long rounds it, so the typed number only has to fall near a
        ' multiple of the divisor.
        TempNumber = TempNumber / 747545
        If TotalNumber = TempNumber Then
            decrypt = True
            MsgBox(("Registration number accepted for " & UserStr & " users. " & version), MsgBoxStyle.Information, "Transaction Importer")
            registration.oldReg.reg = "YES"
            registration.oldReg.ExpDate = ""
            registration.oldReg.LDate = ""
            If expired <> 0 Then
                ' The expiry date and last-used date are saved as yyyyMMdd strings, which Load
                ' later compares with Now.
                registration.oldReg.ExpDate = Format(DateAdd(DateInterval.Day, 30, Now), "yyyyMMdd")
                MsgBox("30 day evaluation period ending " & Format(DateAdd(DateInterval.Day, 30, Now), "dd MMM yyyy"), MsgBoxStyle.Information, "Transaction Importer")
                registration.oldReg.LDate = Format(Now, "yyyyMMdd")
            End If
        Else
            decrypt = False
            MsgBox("Registration NOT number accepted", MsgBoxStyle.Information, "Transaction Importer")
            Me.Text = "Not Registered"
            registration.oldReg.reg = "NO"
            registration.oldReg.ExpDate = ""
        End If
        ' Runs on both outcomes, so a rejected number still saves its user count and re-enables
        ' the old registration system.
        registration.oldReg.NoUsers = UserStr
        registration.oldReg.save()
        registration.oldReg.setEnabledState(True)

    End Function

    Private Sub frmOLDunlock_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            ' The name is prefixed with a letter taken from the last digit of the year plus 65, so
            ' it matches the one decrypt sums.
            OrgName.Text = Chr(ConvertStringToDouble(Microsoft.VisualBasic.Right(Format(Now, "YYYY"), 1)) + 65) & excelHelper.FuncGetOrganizationName()
            If OrgName.Text = "" Then
                OrgName.Text = "AN" & Chr(ConvertStringToDouble(Microsoft.VisualBasic.Right(Format(Now, "YYYY"), 1)) + 65) & Chr(ConvertStringToDouble(Microsoft.VisualBasic.Right(Format(Now, "YYYY"), 1)) + 78) & Chr(ConvertStringToDouble(Microsoft.VisualBasic.Right(Format(Now, "YYYY"), 1)) + 75)
            End If

            registration.oldReg.load()
            If registration.oldReg.reg = "YES" Then
                Dim expired As Integer
                expired = 0
                If registration.oldReg.ExpDate <> "" Then
                    ' The evaluation ends if the last-used date is later than today, meaning the
                    ' clock went back, or if today is past the expiry date.
                    If CDate(registration.oldReg.LDate) > Now Or Now > CDate(registration.oldReg.ExpDate) Then
                        Dim s As String
                        s = "This program has exceeded 30 days" & vbNewLine
                        s = s & "You must re-register the software" & vbNewLine
                        MsgBox(s, MsgBoxStyle.Critical, "Excel Transaction Importer")
                        registration.oldReg.reg = "NO"
                        registration.oldReg.ExpDate = ""
                        registration.oldReg.save()
                        expired = -1
                    End If
                    ' Moves the last-used date forward so that a later clock rollback can be
                    ' detected.
                    If CDate(registration.oldReg.LDate) < Now Then
                        registration.oldReg.LDate = Format(Now, "yyyyMMdd")
                        registration.oldReg.save()
                    End If

                End If
            End If

            Me.Text = registration.oldReg.GetRegistrationText

            Exit Sub
        Catch ex As Exception
            Dim msg As String
            msg = "ErrorMessage: " & Err.Description
            Tools.logs.LogErrorMessage(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Switches the old unlock system off and clears all registration data before asking the user
    ''' to reopen Setup.
    ''' </summary>
    Private Sub TurnOffManualUnlockSystemToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles TurnOffManualUnlockSystemToolStripMenuItem.Click
        On Error Resume Next
        registration.oldReg.setEnabledState(False)
        registration.resetAll()
        Me.Hide()
        MsgBox("Reopen [Setup] to start New licience", MsgBoxStyle.Information, ApplicationName)

    End Sub


End Class
