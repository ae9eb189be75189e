''' <summary>
''' Extract criteria for customers (CS "C") or suppliers (CS "S"): five date conditions, currency,
''' price band, order value discount, discount group, head office, terms and the 20 analysis codes.
''' retOK is "#OVERITE", "#ADD" or "#CANCEL"; the form hides so the caller can read its fields.
''' </summary>
Public Class frmExtractCustSuppQuestion
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' retOK stays "#CANCEL" unless Extract or Add runs. The title bar's close box changes nothing,
    ''' so a fresh form closed that way still reports a cancel.
    ''' </summary>
    Public retOK As String = "#CANCEL"
    Public CS As String = "C"
    ''' <summary>
    ''' CSanal becomes the last part of the file name in LoadOrSaveFormText. Load reads that file on
    ''' first display, so the caller must set this before showing the form for a different value to
    ''' select a separate saved set.
    ''' </summary>
    Public CSanal As String = "CustAnal"

    Friend WithEvents Label1 As New Label
    Friend WithEvents InpDateCond1 As New ComboBox
    Friend WithEvents InpDateCond2 As New ComboBox
    Friend WithEvents InpDateCond3 As New ComboBox
    Friend WithEvents InpDateCond4 As New ComboBox
    Friend WithEvents InpDateCond5 As New ComboBox
    Friend WithEvents DateTimePicker1 As New DateTimePicker
    Friend WithEvents DateTimePicker2 As New DateTimePicker
    Friend WithEvents DateTimePicker3 As New DateTimePicker
    Friend WithEvents DateTimePicker4 As New DateTimePicker
    Friend WithEvents DateTimePicker5 As New DateTimePicker
    Friend WithEvents Label12 As New Label
    Friend WithEvents InpCurrency As New TextBox
    Friend WithEvents Label14 As New Label
    Friend WithEvents InpPriceBand As New TextBox
    Friend WithEvents Label15 As New Label
    Friend WithEvents InpOrdVal As New TextBox
    Friend WithEvents Label13 As New Label
    Friend WithEvents InpDiscGrp As New TextBox
    Friend WithEvents Label30 As New Label
    Friend WithEvents InpHeadOffice As New TextBox
    Friend WithEvents InpTermsAgreed As New CheckBox
    Friend WithEvents InpTermsNotAgreed As New CheckBox
    Friend WithEvents CheckResizeCols As New CheckBox
    Friend WithEvents Button1 As New Button
    Friend WithEvents Button2 As New Button
    Friend WithEvents Button3 As New Button

    ''' <summary>
    ''' The arrays are sized (20), so indexes 0 to 20 exist, but the constructor fills only 1 to 20.
    ''' Index 0 therefore stays Nothing.
    ''' </summary>
    Private analLabels(20) As Label
    Private analBoxes(20) As TextBox

    Public Sub New()
        Me.SuspendLayout()
        Label1.SetBounds(12, 8, 640, 30)
        Me.Controls.Add(Label1)

        Dim dateNames() As String = {"Account opened", "Last credit review", "Next credit review", "Application date", "Date received"}
        Dim conds() As ComboBox = {InpDateCond1, InpDateCond2, InpDateCond3, InpDateCond4, InpDateCond5}
        Dim pickers() As DateTimePicker = {DateTimePicker1, DateTimePicker2, DateTimePicker3, DateTimePicker4, DateTimePicker5}
        ' Each of the five date rows sits 26 pixels below the one before. For i = 2 the label is
        ' at y 97, and the combo and picker are at y 94.
        For i As Integer = 0 To 4
            Dim l As New Label With {.Text = dateNames(i)}
            l.SetBounds(12, 45 + i * 26, 120, 20)
            conds(i).DropDownStyle = ComboBoxStyle.DropDownList
            ' DropDownList fixes the choices, and index 0 selects "None", so every condition
            ' starts off. The date rows are not in LoadOrSaveFormText, so each new instance
            ' returns them to these defaults.
            conds(i).Items.AddRange(New Object() {"None", "<", ">", "="})
            conds(i).SelectedIndex = 0
            conds(i).SetBounds(135, 42 + i * 26, 60, 20)
            pickers(i).Format = DateTimePickerFormat.Short
            pickers(i).SetBounds(200, 42 + i * 26, 110, 20)
            Me.Controls.AddRange(New Control() {l, conds(i), pickers(i)})
        Next

        ' The three arrays pair by position, so Label13 is fourth in order to label the discount
        ' group box. Reordering one array without the others mislabels the boxes.
        Dim texts() As TextBox = {InpCurrency, InpPriceBand, InpOrdVal, InpDiscGrp, InpHeadOffice}
        Dim labels() As Label = {Label12, Label14, Label15, Label13, Label30}
        Dim names() As String = {"Currency", "Price band", "Order value discount", "Discount group", "Head office"}
        For i As Integer = 0 To 4
            labels(i).Text = names(i)
            labels(i).SetBounds(330, 45 + i * 26, 130, 20)
            texts(i).SetBounds(465, 42 + i * 26, 185, 20)
            Me.Controls.AddRange(New Control() {labels(i), texts(i)})
        Next
        InpTermsAgreed.Text = "Terms agreed"
        InpTermsAgreed.SetBounds(12, 178, 150, 20)
        InpTermsNotAgreed.Text = "Terms not agreed"
        InpTermsNotAgreed.SetBounds(170, 178, 150, 20)
        Me.Controls.AddRange(New Control() {InpTermsAgreed, InpTermsNotAgreed})

        For i As Integer = 1 To 20
            ' Each column holds ten codes. For i = 13, col = 12 \ 10 = 1 and row = 12 Mod 10 = 2,
            ' which puts the label at (342, 260) and the box at (475, 257).
            Dim col As Integer = (i - 1) \ 10
            Dim row As Integer = (i - 1) Mod 10
            analLabels(i) = New Label With {.Name = "LabelAnal" & i, .Visible = False}
            analLabels(i).SetBounds(12 + col * 330, 208 + row * 26, 130, 20)
            analBoxes(i) = New TextBox With {.Name = "InpAnal" & i, .Visible = False}
            analBoxes(i).SetBounds(145 + col * 330, 205 + row * 26, 170, 20)
            Me.Controls.AddRange(New Control() {analLabels(i), analBoxes(i)})
        Next

        CheckResizeCols.Text = "Resize columns"
        CheckResizeCols.Checked = True
        CheckResizeCols.SetBounds(12, 472, 150, 20)
        Button1.Text = "Extract"
        Button1.SetBounds(330, 470, 100, 24)
        Button2.Text = "Add to existing"
        ' Nothing in this form enables this button, so the form can return "#ADD" only after other
        ' code enables it.
        Button2.Enabled = False
        Button2.SetBounds(440, 470, 100, 24)
        Button3.Text = "Cancel"
        Button3.SetBounds(550, 470, 100, 24)
        Me.Controls.AddRange(New Control() {CheckResizeCols, Button1, Button2, Button3})
        ' Enter runs Button1, which gives "#OVERITE", and Escape runs Button3, which gives
        ' "#CANCEL".
        Me.AcceptButton = Button1
        Me.CancelButton = Button3
        Me.ClientSize = New Size(664, 504)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Name = "frmExtractCustSuppQuestion"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>
    ''' Analysis code i (1 to 20): a non-blank name labels and shows its box; setValue puts value in
    ''' the box, else value receives the box's text.
    ''' </summary>
    Public Sub getSetAnal(ByVal i As Long, ByRef value As String, ByVal setValue As Boolean, ByVal name As String)
        ' A blank name leaves the label and its visibility as they were, so a call with "" only
        ' reads or writes the value. i must be 1 to 20: 0 reaches the empty slot, and anything
        ' above 20 is out of range.
        If name <> "" Then
            analLabels(CInt(i)).Text = name
            analLabels(CInt(i)).Visible = True
            analBoxes(CInt(i)).Visible = True
        End If
        If setValue Then
            analBoxes(CInt(i)).Text = value
        Else
            value = analBoxes(CInt(i)).Text
        End If
    End Sub

    Private Sub frmExtractCustSuppQuestion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Load fires only on first display. The buttons hide the form rather than close it, so
        ' showing the same instance again keeps its current values without reloading. Any error
        ' while loading is skipped, which leaves the constructor defaults.
        On Error Resume Next
        LoadOrSaveFormText(0)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        retOK = "#OVERITE"
        ' Saving before Hide means the stored file matches what the caller reads. Cancel does not
        ' save, so its edits are never written to disk.
        LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        retOK = "#ADD"
        LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        retOK = "#CANCEL"
        Me.Hide()
    End Sub

    ''' <summary>
    ''' 0 loads and -1 saves the criteria, one file per template cell, sheet and ledger.
    ''' </summary>
    Public Sub LoadOrSaveFormText(ByVal SaveFlg As Integer)
        ' If building the path or the zpersistantForm fails, p is left Nothing and Resume Next
        ' skips every later call, so nothing is loaded or saved.
        On Error Resume Next
        ' For cell SAGE200CUST on a sheet named Sheet1 with the default CSanal, the file is the
        ' network directory followed by \SAGE200CUST_Sheet1_CustAnal.
        Dim p As New zpersistantForm(SaveFlg, Globals.settings.NetWorkDirectory & "\" & Globals.templateStructControl.GetCurrentAlCell() & "_" & Globals.excelHelper.ActiveSheetGetName() & "_" & CSanal)
        With p
            ' The same calls between Start and End serve both loading and saving, so a field added
            ' here once is both read and written.
            .LoadOrSaveFormText_Start()
            .MakeTxtPersistant(CheckResizeCols, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpCurrency, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpPriceBand, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpOrdVal, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpDiscGrp, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpHeadOffice, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpTermsAgreed, zpersistantForm.fieldType.checkBox, Nothing)
            .MakeTxtPersistant(InpTermsNotAgreed, zpersistantForm.fieldType.checkBox, Nothing)
            ' Hidden boxes are stored and restored too, so a value is kept even on a run where its
            ' code has no name.
            For i As Integer = 1 To 20
                .MakeTxtPersistant(analBoxes(i), zpersistantForm.fieldType.textBox, Nothing)
            Next
            .LoadOrSaveFormText_End()
        End With
    End Sub

End Class
