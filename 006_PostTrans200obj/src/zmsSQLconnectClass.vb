' Asks the user for MS SQL credentials for the Sage 200 company, tests them and stores the outcome
' in global settings. GetUserNameAndPassFromUser hides the calling setup window and makes sure a
' partial connection string is stored in the registry. It then shows the login dialog prefilled
' from settings and replaces Globals.acc with a new SageLine200 that carries the entered
' credentials. validateSQLconnection decides whether direct SQL use is switched on by opening a
' trial connection. warnIfNo_SQLconnection separately warns when a stock product group import maps
' tags that are flagged as under development.
Imports System.Data.SqlClient

Public Class zmsSQLconnectClass

    ''' <summary>
    ''' Returns True only when the dialog is confirmed (retOK), and the parent window is shown again
    ''' on every exit path, including the early exit when no company connection can be made.
    ''' </summary>
    Public Function GetUserNameAndPassFromUser(parent As frmSageSetupWindow) As Boolean
        Dim frmSage50CompanyLogIn As New frmSage50CompanyLogIn()

        GetUserNameAndPassFromUser = False

        Dim partSQLConnection As Object
        ' This is the stored partial connection string from the current-user registry. When it is
        ' empty, a Sage 200 connection must succeed before credentials are asked for; opening the
        ' company stores the string, so it is read again then.
        partSQLConnection = Globals.Tools.Registry.getLocalUser("Software\" & Globals.settingsRegNameOnServer & "\Settings\setting", "con", "")

        parent.Hide()

        If partSQLConnection = "" Then
            If Globals.templateStructControl.connectToAccountsIfNeedBe("", False) = False Then
                MsgBox("Please connect to Sage 200 comany first using the [Connect] button...", MsgBoxStyle.Critical, Globals.ApplicationName)
                parent.Show()
                Exit Function
            End If
            partSQLConnection = Globals.Tools.Registry.getLocalUser("Software\" & Globals.settingsRegNameOnServer & "\Settings\setting", "con", "")
        End If

        With frmSage50CompanyLogIn
            .Text = "Login MS SQL"
            .txtUser.Text = Globals.settings.globalSettings.getMSSQLuserName()
            .txtPassword.Text = Globals.settings.globalSettings.getMSSQLpassword()
            .InpUseSQLChk.Checked = Globals.settings.globalSettings.getMSSQLuse()

            ' Outside the dev machine the checkbox is hidden, so SQL use depends only on whether
            ' the credentials validate. On the dev machine it starts checked, and the user's
            ' choice is kept after a successful test.
            If Not Globals.runningOnDevMachine Then
                .InpUseSQLChk.Visible = False
            Else
                .InpUseSQLChk.Checked = True
            End If

            .ShowDialog()
            If .retOK Then
                ' The previous accounts object is dropped, and the new one holds only the
                ' credentials and flag set below.
                Globals.acc = Nothing
                Globals.acc = New SageLine200
                Globals.acc.MSQL_UserName = .txtUser.Text
                Globals.acc.MSSQL_Password = .txtPassword.Text
                Globals.acc.useMSSQL = .InpUseSQLChk.Checked

                ' A blank user name or password turns SQL use off and clears both values, so a
                ' half-filled pair is never saved.
                If Globals.acc.MSQL_UserName = "" Or Globals.acc.MSSQL_Password = "" Then
                    Globals.acc.useMSSQL = False
                    Globals.acc.MSQL_UserName = ""
                    Globals.acc.MSSQL_Password = ""
                Else
                    If validateSQLconnection(partSQLConnection, Globals.acc.MSQL_UserName, Globals.acc.MSSQL_Password) Then
                        If Not Globals.runningOnDevMachine Then
                            Globals.acc.useMSSQL = True
                        Else
                            Globals.acc.useMSSQL = .InpUseSQLChk.Checked
                        End If
                    Else
                        Globals.acc.useMSSQL = False
                    End If
                End If
                ' Whatever the outcome, including cleared or failed credentials, it is written and
                ' saved, so the next dialog opens prefilled with it.
                Globals.settings.globalSettings.setMSSQLuse(Globals.acc.useMSSQL)
                Globals.settings.globalSettings.setMSSQLuserName(Globals.acc.MSQL_UserName)
                Globals.settings.globalSettings.setMSSQLpassword(Globals.acc.MSSQL_Password)
                Globals.settings.globalSettings.save()
                GetUserNameAndPassFromUser = True
            End If

            ' This runs whether or not the dialog was confirmed, so a cancel still clears the
            ' caches of the current accounts object.
            Globals.acc.ResetAllCache()
        End With

        frmSage50CompanyLogIn = Nothing
        parent.Show()
    End Function

    ''' <summary>
    ''' Example: a partial string "server=S;database=D" with user U and password P becomes
    ''' "server=S;database=D;uid=U;pwd=P". Any exception from building or opening the connection
    ''' yields False. A message box reports the result either way.
    ''' </summary>
    Function validateSQLconnection(partSQLConnection As String, MSQL_User As String, MSSQL_Password As String) As Boolean
        validateSQLconnection = False

        Dim FullSqlConnection As String
        FullSqlConnection = partSQLConnection & ";uid=" & MSQL_User & ";pwd=" & MSSQL_Password
        Dim SqlConnection1 As SqlConnection

        Try
            SqlConnection1 = New SqlConnection(FullSqlConnection)
            SqlConnection1.Open()
            SqlConnection1.Close()
            MsgBox("Successfully connected to MS SQL database!", MsgBoxStyle.Information, Globals.ApplicationName)
            validateSQLconnection = True
        Catch oEx As Exception
            MsgBox("Cannot connect to MS SQL database, Error:" & oEx.Message, MsgBoxStyle.Critical, Globals.ApplicationName)
        End Try
    End Function

    ''' <summary>
    ''' Only the stock product group import type is checked; any other type produces no message.
    ''' </summary>
    Sub warnIfNo_SQLconnection(importType As zSage200importType)
        Dim sMsg As String
        sMsg = ""

        Select Case importType
            Case zSage200importType.Sage200stkPrdGrp
                For Each kvp As KeyValuePair(Of Long, zTag) In Globals.templateStructure.tagDefinitions.tagList
                    Dim oTag As zTag
                    oTag = kvp.Value
                    If oTag.ExcelColumnNo > 0 Then
                        ' A tag counts as a UOM code tag when its TagID is between 1000 and 5999
                        ' and it is mapped to an Excel column (ExcelColumnNo above zero).
                        If oTag.TagID > 999 And oTag.TagID < 6000 Then
                            ' Static keeps this flag across calls on the same instance. "UOM
                            ' Codes" is therefore added once at most, and once it has been set,
                            ' later calls give no warning.
                            Static bWarned As Boolean = False
                            If Not bWarned Then
                                If sMsg <> "" Then
                                    sMsg = sMsg & ", "
                                End If
                                sMsg = sMsg & "UOM Codes "
                                bWarned = True
                            End If

                        End If
                    End If
                    oTag = Nothing
                Next

        End Select

        If sMsg.Length > 0 Then
            MsgBox("You have used " & sMsg & " tags which are under development and may have a non desirable affect.", MsgBoxStyle.Critical, "Warning")
        End If
    End Sub

End Class
