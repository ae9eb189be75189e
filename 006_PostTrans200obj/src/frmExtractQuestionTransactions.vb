''' <summary>
''' Dialog that collects a list choice and extraction options and hands them back through public
''' fields, leaving the form hidden rather than closed so they stay readable. retOK carries the
''' outcome: "#OK" after the main or update button, "#CANCEL" after cancel or a declined grouping
''' warning. The main path runs Button1_Click into Selected, which saves the option controls to the
''' registry, copies the selected row and options into the ret_ fields and reports whether a row was
''' chosen. The same registry path fills the controls when the form loads.
''' </summary>
Public Class frmExtractQuestionTransactions

    Public retOK As String = ""
    Public ret_Code As String = ""
    Public ret_Desc As String = ""
    Public ret_Category As String = ""
    Public ret_IncStock As Boolean
    Public ret_IncNonStock As Boolean
    Public ret_CheckWritePriceListPrice As Boolean
    Public ret_IncServiceStock As Boolean
    Public ret_GoupByCategory As Boolean
    Public ret_RollUp As Boolean
    Public ret_CheckCategoryIncludeNos As Boolean

    Public Function Selected() As Boolean

        ' Saves the current option values first, so they persist even when no row is selected and
        ' the method returns False.
        LoadOrSaveFormText(-1)

        Dim selectedFlg As Boolean = False
        Dim item As ListViewItem

        ' MultiSelect is False, so this runs at most once; with no selection ret_Code stays
        ' empty.
        ret_Code = ""
        For Each item In ListViewBox.SelectedItems
            ret_Code = item.SubItems(0).Text
            ret_Desc = item.SubItems(1).Text
        Next

        If ret_Code = "" Then

            MsgBox("Please select an item from the list", MsgBoxStyle.Information, ApplicationName)

        Else

            ret_IncStock = CheckStock.Checked
            ret_IncNonStock = CheckNonStock.Checked
            ret_IncServiceStock = CheckService.Checked
            ret_Category = TextCategory.Text
            ret_GoupByCategory = CheckGoupByCategory.Checked
            ret_RollUp = CheckRollUp.Checked
            ret_CheckCategoryIncludeNos = CheckCategoryIncludeNos.Checked
            ret_CheckWritePriceListPrice = CheckWritePriceListPrice.Checked

            ' Assigning a Boolean to this String field stores its text form; Button1_Click
            ' replaces it with "#OK" right after a True return.
            retOK = True
            selectedFlg = True

        End If

        Return selectedFlg

    End Function

    Private Sub frmExtractQuestionTransactions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadOrSaveFormText(0)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Marks cancellation; the ret_ fields are left as they were.
        retOK = "#CANCEL"
        Me.Hide()

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        If CheckGoupByCategory.Checked = True Then


            ' When grouping is on, the user must confirm that grouped rows from the template's
            ' data start row onwards were removed by hand; answering No cancels without reading
            ' the selection or saving settings.
            If (MsgBox("Due to a bug in Excel, PostTrans is not able to reliably deleted groups which already exist in the sheet.  " & vbCrLf & vbCrLf & "Please delete these manually before proceeding." & vbCrLf & vbCrLf & "You have delete them from row " & templateStructure.PostTrans_DataStartRow & " onwards...Continue? ", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ApplicationName) = MsgBoxResult.No) Then
                MsgBox("Please simply select grouped rows from row " & templateStructure.PostTrans_DataStartRow & " onwards, right click and select delete.", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, ApplicationName)
                Me.retOK = "#CANCEL"
                Me.Hide()
                Exit Sub
            End If

        End If


        ' On a False return nothing else happens, so the form stays visible for the user to pick a
        ' row.
        If Selected() = True Then
            retOK = "#OK"
            Me.Hide()
        End If

    End Sub

    Public Sub LoadOrSaveFormText(ByVal SaveFlg As Integer)

        ' The path ends with the value from GetCurrentAlCell, so each such value keeps its own
        ' saved options; loading (0) and saving (-1) use the same path.
        Dim SaveRegPath As String = settingsRegNameOnServer & "\Settings\ExtTrans2\" & templateStructControl.GetCurrentAlCell


        Call Tools.Registry.MakeTxtPersistant(SaveFlg, CheckStock, SaveRegPath, zzStuff.zzzRegistrySettings.fieldType.checkBox, True)
        Call Tools.Registry.MakeTxtPersistant(SaveFlg, CheckNonStock, SaveRegPath, zzStuff.zzzRegistrySettings.fieldType.checkBox, True)
        Call Tools.Registry.MakeTxtPersistant(SaveFlg, CheckService, SaveRegPath, zzStuff.zzzRegistrySettings.fieldType.checkBox, True)
        Call Tools.Registry.MakeTxtPersistant(SaveFlg, CheckGoupByCategory, SaveRegPath, zzStuff.zzzRegistrySettings.fieldType.checkBox, True)
        Call Tools.Registry.MakeTxtPersistant(SaveFlg, CheckRollUp, SaveRegPath, zzStuff.zzzRegistrySettings.fieldType.checkBox, True)
        Call Tools.Registry.MakeTxtPersistant(SaveFlg, TextCategory, SaveRegPath, zzStuff.zzzRegistrySettings.fieldType.textBox, Nothing)
        Call Tools.Registry.MakeTxtPersistant(SaveFlg, CheckCategoryIncludeNos, SaveRegPath, zzStuff.zzzRegistrySettings.fieldType.checkBox, True)

        'CheckWritePriceListPrice
        Call Tools.Registry.MakeTxtPersistant(SaveFlg, CheckWritePriceListPrice, SaveRegPath, zzStuff.zzzRegistrySettings.fieldType.checkBox, False)


    End Sub


    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Bypasses the list and options: no settings are saved and the ret_ option fields keep
        ' whatever values they already held.
        ret_Code = "UPDATE"
        ret_Desc = "Update current product list with latest prices and stock Levels"
        Me.retOK = "#OK"
        Me.Hide()

    End Sub

    Private Sub Button68_Click(sender As Object, e As EventArgs) Handles Button68.Click
        Call windowManager.DoHelpInSettings("Sage50Trans:Extract")

    End Sub

    Private Sub ListViewBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListViewBox.SelectedIndexChanged
        ' Stays enabled once any selection occurs, even if the selection is later cleared;
        ' Selected then handles the empty case.
        Button1.Enabled = True
    End Sub
End Class
