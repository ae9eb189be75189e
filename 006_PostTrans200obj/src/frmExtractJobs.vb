''' <summary>
''' A modal-style filter dialog that collects criteria for an extraction: customer, status,
''' created-since, project, template and two checkboxes. Each lookup field is checked against the
''' current database when focus leaves it, and some choices clear conflicting fields. Field values
''' are saved and restored per network directory, current cell and active sheet. The caller reads
''' the chosen action from retOK after the form hides itself.
''' </summary>
Public Class frmExtractJobs

    ''' <summary>
    ''' Stays empty until one of the three action buttons sets "#OVERITE", "#ADD" or "#CANCEL". The
    ''' form hides rather than closes, so the caller can still read it.
    ''' </summary>
    Public retOK As String = ""
    Private Sub Button68_Click(sender As System.Object, e As System.EventArgs) Handles Button68.Click
        Call windowManager.DoHelpInSettings("Sage200:ExtractJob")
    End Sub

    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        ' Resets every filter except CheckResizeCols.
        Me.InpCreatedSince.Text = ""
        Me.InpCustomer.Text = ""
        Me.InpStatus.Text = ""
        Me.InpProject.Text = ""
        Me.InpTemplate.Text = ""
        Me.INpProjectsOnlyChk.Checked = False
        Me.InpCustomer.Focus()


    End Sub

    Public Sub LoadOrSaveFormText(ByVal SaveFlg As Integer)
        ' The storage key combines the network directory, the current cell and the sheet name, so
        ' each sheet and cell location keeps its own saved values. The form passes 0 when loading
        ' and -1 from the action buttons.
        With New zpersistantForm(SaveFlg, settings.NetWorkDirectory & "\" & templateStructControl.GetCurrentAlCell() & "_" & excelHelper.ActiveSheetGetName())
            .LoadOrSaveFormText_Start()
            Call .MakeTxtPersistant(Me.CheckResizeCols, zpersistantForm.fieldType.checkBox, True)
            Call .MakeTxtPersistant(Me.INpProjectsOnlyChk, zpersistantForm.fieldType.checkBox, False)
            Call .MakeTxtPersistant(Me.InpCustomer, zpersistantForm.fieldType.textBox, Nothing)
            Call .MakeTxtPersistant(Me.InpStatus, zpersistantForm.fieldType.textBox, Nothing)
            Call .MakeTxtPersistant(Me.InpCreatedSince, zpersistantForm.fieldType.textBox, Nothing)
            Call .MakeTxtPersistant(Me.InpProject, zpersistantForm.fieldType.textBox, Nothing)
            Call .MakeTxtPersistant(Me.InpTemplate, zpersistantForm.fieldType.textBox, Nothing)
            Call .LoadOrSaveFormText_End()


        End With
    End Sub
    
   
    Private Sub InpProject_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpProject.Leave
        acc.curDB.searchFor("Project", InpProject, True)
        ' A project is used alone, so choosing one clears all other criteria. A customer clears
        ' only project and template, so it can still be combined with status and date.
        If Me.InpProject.Text <> "" Then
            Me.InpCreatedSince.Text = ""
            Me.InpCustomer.Text = ""
            Me.InpStatus.Text = ""
            Me.InpTemplate.Text = ""
        End If
    End Sub

    Private Sub InpTemplate_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpTemplate.Leave
        acc.curDB.searchFor("ProjectTemplate", InpTemplate, True)
        If Me.InpTemplate.Text <> "" Then
            Me.InpCreatedSince.Text = ""
            Me.InpCustomer.Text = ""
            Me.InpStatus.Text = ""
            Me.InpProject.Text = ""
        End If
    End Sub

    Private Sub frmExtractJobs_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' An error while restoring saved values is ignored, so the dialog still opens.
        On Error Resume Next
        Call LoadOrSaveFormText(0)
    End Sub

    Private Sub InpStatus_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpStatus.Leave
        acc.curDB.searchFor("ProjectStatus", InpStatus, True)
    End Sub

    Private Sub InpCustomer_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpCustomer.Leave
        acc.curDB.searchFor("Cust", InpCustomer, True)
        If Me.InpCustomer.Text <> "" Then
            Me.InpProject.Text = ""
            Me.InpTemplate.Text = ""
        End If
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' If validation of the focused control fails, nothing is saved and the form stays open.
        If Not Me.Validate() Then Exit Sub
        Me.retOK = "#OVERITE"
        Call LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If Not Me.Validate() Then Exit Sub
        Me.retOK = "#ADD"
        Call LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Me.retOK = "#CANCEL"
        ' Cancel skips validation but still saves the current field values.
        Call LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub
End Class
