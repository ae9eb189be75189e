''' <summary>
''' Dialog that looks up the addresses for a typed postcode and returns the chosen one through
''' public fields. The caller sets DataKey, shows the form, then reads ret_OK and the ret_ fields
''' once it hides; the form hides rather than closes, so those fields stay readable. search fills
''' ListBox1 through PostcodeSearch and records LastSearched. SelectIt asks the same object for the
''' full record of the selected entry and copies it into the ret_ fields. After each call, the title
''' bar shows the credits text.
''' </summary>
Public Class frmSimplyPostcode

    ''' <summary>
    ''' Set True only after SelectIt fetches a record; cancelling or opening the buy-credits page
    ''' sets it False.
    ''' </summary>
    Public ret_OK As Boolean
    Public ret_Company As String = ""
    Public ret_Add1 As String = ""
    Public ret_Add2 As String = ""
    Public ret_Add3 As String = ""
    Public ret_Town As String = ""
    Public ret_County As String = ""
    Public ret_Postcode As String = ""

    Public DataKey As String = ""

    Dim LinkToBuyMoreCredits = "http://www.simplypostcode.com/"

    Dim PostcodeSearch As New zSimplyPostcode

    ''' <summary>
    ''' Lets Button1 and LostFocus tell whether the box text has already been searched, so a second
    ''' Enter selects instead of searching again.
    ''' </summary>
    Dim LastSearched As String = ""

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Button1 is the Accept button, so Enter lands here; with no results yet, or a postcode not
        ' yet searched, it always searches.
        If ListBox1.Items.Count = 0 Or Me.InpPostcode.Text <> LastSearched Then ' We need to search the postcode
            search()
            Exit Sub
        End If
        Dim d As Long = ListBox1.SelectedIndex
        ' With the postcode box focused, Enter searches again even when an entry is selected.
        If d <> -1 And Me.InpPostcode.Focused = False Then
            SelectIt()
            Exit Sub
        End If


        search()

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ret_OK = False
        Me.Hide()
    End Sub

    Private Sub ListBox1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.DoubleClick
        SelectIt()
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

    End Sub


    Private Sub LinkTOBuyMore_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkTOBuyMore.LinkClicked
        If MsgBox("This optiona will take you to the web site to purchase SimplyPostcode credits/liciences.  Continue?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, ApplicationName) <> MsgBoxResult.Yes Then Exit Sub
        PostcodeSearch.ShowAccountAdminPage()
        ret_OK = False
        Me.Hide()
    End Sub

    Sub search()
        ' Cleared before the lookup, so a failed search leaves an empty list and the next Enter
        ' searches again.
        ListBox1.Items.Clear()
        LastSearched = Me.InpPostcode.Text
        With PostcodeSearch
            ' Fills ListBox1 directly; False means failure, reported with the credits and error
            ' text.
            If .GetFullAddressToList(DataKey, Me.InpPostcode.Text, ListBox1) Then
                LinkTOBuyMore.Visible = True
                If ListBox1.Items.Count > 0 Then
                    ListBox1.Focus()
                    ' Preselecting the first entry lets a second Enter accept it.
                    ListBox1.SelectedIndex = 0
                End If
            Else
                MsgBox(.General_credits_display_text & ControlChars.NewLine & .General_errormessage, MsgBoxStyle.Critical, ApplicationName)
            End If
        End With
        Me.Text = "Simply Postcode Lookup : " & PostcodeSearch.General_credits_display_text
        Return

    End Sub

    Sub SelectIt()
        With PostcodeSearch

            ' The record is looked up from ListBox1's current selection.
            If .GetFullAddressRecord(DataKey, ListBox1) Then
                ret_Company = .Address_Organisation

                ret_Add1 = .Address_Line1
                ret_Add2 = .Address_Line2
                ret_Add3 = .Address_Line3
                ret_Town = .Address_Town
                ret_County = .Address_County
                ret_Postcode = .Address_Postcode


            Else
                ' On failure the ret_ fields and ret_OK are left unchanged and the form stays
                ' open.
                MsgBox(.General_credits_display_text & ControlChars.NewLine & .General_errormessage, MsgBoxStyle.Critical, ApplicationName)
                Me.Text = "Simply Postcode Lookup : " & .General_credits_display_text
                Exit Sub
            End If
        End With

        Me.Text = "Simply Postcode Lookup : " & PostcodeSearch.General_credits_display_text


        ret_OK = True
        Me.Hide()
    End Sub


    Private Sub InpPostcode_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpPostcode.LostFocus
        ' Searches on leaving the box when it holds more than 5 characters not yet searched,
        ' except when focus leaves because the left button is pressed over Button1, whose click
        ' handler searches anyway.
        If Len(InpPostcode.Text) > 5 And InpPostcode.Text <> LastSearched And Not ((MouseButtons And System.Windows.Forms.MouseButtons.Left) = System.Windows.Forms.MouseButtons.Left And Button1.ClientRectangle.Contains(Button1.PointToClient(MousePosition))) Then search()


    End Sub

    Private Sub InpPostcode_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InpPostcode.TextChanged


    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Disabled first so each enabling gives one search.
        Timer1.Enabled = False

        search()
    End Sub

End Class
