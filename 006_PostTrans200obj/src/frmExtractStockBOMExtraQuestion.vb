''' <summary>
''' Remembers five BOM-extraction checkbox choices per workbook cell and sheet, reading them back
''' when the form loads and writing them when Button3 is clicked, while InpLatestOnly switches the
''' four status checkboxes off and on.
''' </summary>
Public Class frmExtractStockBOMExtraQuestion

   Private Sub GroupBox7_Enter(sender As Object, e As EventArgs)

   End Sub

   Private Sub frmExtractStockBOMExtraQuestion_Load(sender As Object, e As EventArgs) Handles Me.Load
      On Error Resume Next
      ' Loading comes before updateEnabled so that the enabled states follow the restored
      ' InpLatestOnly value.
      LoadOrSaveFormText(0)
      updateEnabled()
   End Sub
   Sub LoadOrSaveFormText(SaveFlg As Integer)

      Dim persistantForm As zpersistantForm
      ' load up
      persistantForm = New zpersistantForm(SaveFlg, settings.NetWorkDirectory & "\" & templateStructControl.GetCurrentAlCell & "_BOM_" & excelHelper.ActiveSheetGetName)

      With persistantForm

         .LoadOrSaveFormText_Start()

         .MakeTxtPersistant(InpNew2, zpersistantForm.fieldType.checkBox, True)
         .MakeTxtPersistant(InpActive, zpersistantForm.fieldType.checkBox, True)
         .MakeTxtPersistant(InpObsolete, zpersistantForm.fieldType.checkBox, False)
         .MakeTxtPersistant(InpLatestOnly, zpersistantForm.fieldType.checkBox, True)
         .MakeTxtPersistant(InpRetired, zpersistantForm.fieldType.checkBox, False)
         .LoadOrSaveFormText_End()
      End With
   End Sub

   Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
      On Error Resume Next
      ' -1 runs the same routine that the load event calls with 0, this time to save.
      LoadOrSaveFormText(-1)

   End Sub

   Private Sub InpLatestOnly_CheckedChanged(sender As Object, e As EventArgs) Handles InpLatestOnly.CheckedChanged
      updateEnabled()
   End Sub
   Sub updateEnabled()
      On Error Resume Next
      ' While latest-only is checked, the four status boxes are disabled, but their checked values
      ' stay as they were.
      If InpLatestOnly.Checked Then
         InpNew2.Enabled = False
         InpActive.Enabled = False
         InpObsolete.Enabled = False
         InpRetired.Enabled = False
      Else
         InpNew2.Enabled = True
         InpActive.Enabled = True
         InpObsolete.Enabled = True
         InpRetired.Enabled = True
      End If
   End Sub
End Class
