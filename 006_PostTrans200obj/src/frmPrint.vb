' A print dialog for one transaction: the user picks a printer, a number of copies and the e-mail
' recipients held in a Sage200transPrint object. populateData must run first, because it stores
' that object and fills the printer combo and recipient checklist from its params. The OK button
' writes the choices back into SagePrint.params, sets ret and the two flags, and hides the form so
' the caller can read them. Button1 prints at once behind a wait message, which Timer1 later
' replaces with the help text saved in txtSmallHelpText.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Sage.Accounting.Common
Imports Sage.Accounting.Financials
Imports Sage.ObjectStore.Builder.controls
Imports Sage.Utils
Imports Sage.Common
Imports Sage.Accounting.PersistentObjects
Imports Sage.ObjectStore

Public Class frmPrint
    ''' <summary>
    ''' Set to "OK" by Button3 and "Cancel" by Button2; it stays Nothing if the form is dismissed
    ''' any other way.
    ''' </summary>
    Public ret As String
    ''' <summary>
    ''' Both flags are copied from the checkboxes only when OK is accepted.
    ''' </summary>
    Public CheckEmailFlg As Boolean = False
    Public CheckPrintFlg As Boolean = False

    Public SagePrint As Sage200transPrint

    Private txtSmallHelpText As String = ""

    Private _convertStringToDouble As Object

    ''' <summary>
    ''' Parses with the current culture and any number style, so "1,000" gives 1000 in an English
    ''' locale; unparseable text returns the backing field, which is Nothing unless the setter has
    ''' run.
    ''' </summary>
    Private Property ConvertStringToDouble(p1 As String) As Object
        Get
            Dim result As Double = 0
            If Double.TryParse(p1, NumberStyles.Any, CultureInfo.CurrentCulture, result) Then
                Return result
            End If
            Return _convertStringToDouble
        End Get
        Set(value As Object)
            _convertStringToDouble = value
        End Set
    End Property



    Public Sub populateData(_SagePrint As Sage200transPrint)
        SagePrint = _SagePrint

        'make a combo of printers
        Dim x As New zPrinterClass
        x.getListOfPrinters(Me.ComboPrinters)
        ' A saved printer name is shown only if zPrinterClass accepts it, otherwise the default
        ' printer is used.
        If x.validate(SagePrint.params.PrinterName) Then
            Me.ComboPrinters.Text = SagePrint.params.PrinterName
        Else
            Me.ComboPrinters.Text = x.getDefaultPrinter()
        End If

        txtSmallHelp.Text = ""
        Dim p As Sage200transPrint.Sage50PrintParams = SagePrint.params

        If p.emailToaCC <> "" Then
            txtSmallHelp.Text = "CC to " & p.emailToaCC
        End If
        txtSmallHelpText = txtSmallHelp.Text

        'Ok ... Fill up the listbox
        Dim d As Dictionary(Of String, emailList) = New Dictionary(Of String, emailList)
        Dim Name As String = ""
        Dim email As String = ""
        'e.g.
        'emailTO = "to1,to2"
        'emailOfferOthers = "aa,a@c.com"


        Dim t As String = p.EmailTO + ","
        email = Globals.Tools.Text.ExtractCode(t, True, ",")
        ' The loop carries on past empty entries and ends only when t is under five characters and
        ' the last extraction gave no address.
        Do While Not ((Len(t) < 5) And (email = ""))
            If email <> "" Then


                Dim e As New emailList
                With e
                    .name = "To"
                    .email = email
                    .selected = True
                End With
                ' An address that appears twice in EmailTO is listed once.
                If Not d.ContainsKey(email) Then d.Add(email, e)
            End If
            email = Globals.Tools.Text.ExtractCode(t, True, ",")
        Loop

        ' emailOfferOthers is read as alternating name,email pairs, so each pass takes two fields.
        t = p.emailOfferOthers & ",,"
        Name = Globals.Tools.Text.ExtractCode(t, True, ",")
        email = Globals.Tools.Text.ExtractCode(t, True, ",")
        Do While Not ((Len(t) < 5) And (email = ""))
            If email <> "" Then
                ' An address already taken from EmailTO keeps its ticked state and only takes the
                ' friendlier name.
                If d.ContainsKey(email) Then
                    d(email).name = Name
                Else
                    Dim e As New emailList
                    With e
                        .name = Name
                        .email = email
                        .selected = False
                    End With
                    d.Add(email, e)
                End If
            End If
            Name = Globals.Tools.Text.ExtractCode(t, True, ",")
            email = Globals.Tools.Text.ExtractCode(t, True, ",")
        Loop

        ' Each item reads "name email"; Button3 relies on the address being the last word.
        For Each kvp As KeyValuePair(Of String, emailList) In d
            With kvp.Value
                If .selected Then
                    CheckedList.Items.Add(.name & " " & .email, True)
                Else
                    CheckedList.Items.Add(.name & " " & .email, False)
                End If
            End With
        Next kvp


        InpNoCopies.Text = p.noCopiesToPrint
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If TextManualEmail.Text <> "" Then
            If Not Globals.Tools.Mail.IsValidEmail(TextManualEmail.Text, False) Then
                MsgBox("Manual e-mail address is invalid...", MsgBoxStyle.Critical, Globals.ApplicationName)
                Exit Sub
            End If
        End If

        ret = "OK"

        With SagePrint.params
            ' A copy count of zero is raised to one.
            .noCopiesToPrint = ConvertStringToDouble(InpNoCopies.Text)
            If .noCopiesToPrint = 0 Then
                .noCopiesToPrint = 1
            End If
            .PrinterName = ComboPrinters.Text

            Dim recipientsString As String = ""
            For i As Int32 = 0 To CheckedList.Items.Count - 1
                If CheckedList.GetItemCheckState(i) = CheckState.Checked Then
                    Dim r As String = CheckedList.Items(i).ToString
                    recipientsString = recipientsString & Globals.Tools.Text.ExtractLastWord(r, " ", 0) & ","
                End If
            Next i

            If TextManualEmail.Text <> "" Then
                If recipientsString <> "" Then
                    recipientsString = recipientsString & TextManualEmail.Text
                Else
                    recipientsString = TextManualEmail.Text
                End If
            End If

            .EmailTO = recipientsString
            CheckEmailFlg = CheckEmail.Checked
            CheckPrintFlg = CheckPrint.Checked
        End With

        ' The form is hidden, not closed, so its fields and the edited params stay readable.
        Me.Hide()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Only ret changes here; params and the flags keep their earlier values.
        ret = "Cancel"
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim errmsg As String = ""
        ' The wait message and hourglass are set before the print call, and Timer1 clears them
        ' afterwards.
        ShowPleaseWait()
        SagePrint.PrintTransaction(errmsg, 1, False, True) 'False = I get an object of which I check the .error and not raise the error
    End Sub


    Private Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click

        Globals.windowManager.DoHelpInSettings("Sage50Trans:Print")
    End Sub

    Public Sub ShowPleaseWait()
        ' The flag is global, so only the first call in the whole application gets the longer
        ' six-second wait.
        If Globals.printingNotInitialised = False Then
            ' The help text is saved when the dialog is filled and again on the first call.
            ' Every later tick restores that saved text.
            Globals.printingNotInitialised = True 'the 1st time through it's a timer
            txtSmallHelpText = txtSmallHelp.Text
            txtSmallHelp.Text = "Opening PostTrans Print Server please wait..."
            Timer1.Interval = 6000
            Timer1.Enabled = True
            Globals.Tools.Visual.HourGlass(True)

        Else
            txtSmallHelp.Text = "PostTrans Print Server preparing the document..."

            Timer1.Interval = 3000
            Timer1.Enabled = True
            Globals.Tools.Visual.HourGlass(True)

        End If
    End Sub

    ''' <summary>
    ''' A one-shot handler: it disables Timer1 after restoring the help text and cursor, so each
    ''' ShowPleaseWait call yields one tick.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        txtSmallHelp.Text = txtSmallHelpText
        Globals.Tools.Visual.HourGlass(False)
        Timer1.Enabled = False
    End Sub

    Private Sub frmPrint_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' One recipient row, keyed by address in populateData; selected is True only for addresses
    ''' from EmailTO.
    ''' </summary>
    Public Class emailList
        Public name = ""
        Public email = ""
        Public selected As Boolean = False
    End Class
End Class
