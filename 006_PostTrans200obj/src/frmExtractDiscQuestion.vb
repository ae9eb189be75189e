' Shows a dialog asking how extracted discount data should be applied: overwrite, add or cancel.
' The caller sets StockSearch before the form loads. Load adapts the labels and field visibility
' to that mode and then restores saved field values. Leave handlers look each typed code up in the
' current database. Each closing button stores a token in retOK, persists the fields and hides the
' form, so the instance and retOK remain readable afterwards.
Imports Sage.Accounting.Stock
Imports Sage.Common.Localisation


Public Class frmExtractDiscQuestion
    ''' <summary>
    ''' Stays empty unless one of the three closing buttons ran; those set it to "#OVERITE", "#ADD"
    ''' or "#CANCEL".
    ''' </summary>
    Public retOK As String = ""
    ''' <summary>
    ''' Must be set before Load, since it picks the labels, the help topic and the table that
    ''' InpStockGroup is searched against.
    ''' </summary>
    Public StockSearch As ImportSage200_discQty.discQtyCriterType

    Private Sub Button68_Click(sender As Object, e As EventArgs) Handles Button68.Click
        ' Each mode maps to its own help key; any other value shows no help.
        Select Case StockSearch
            Case ImportSage200_discQty.discQtyCriterType.discGroup
                Globals.windowManager.DoHelpInSettings("Sage200:ExtractDiscGrp")
            Case ImportSage200_discQty.discQtyCriterType.discStk
                Globals.windowManager.DoHelpInSettings("Sage200:ExtractDiscStk")
            Case ImportSage200_discQty.discQtyCriterType.diskLink
                Globals.windowManager.DoHelpInSettings("Sage200:ExtractDiscLink")
        End Select
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' If form validation fails, the dialog stays open and retOK keeps its previous value.
        If Not Validate() Then
            Return
        End If
        retOK = "#OVERITE"
        ' Load makes the same call with 0, so fields go through zpersistantForm both when opening
        ' and when closing.
        LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If Not Validate() Then
            Return
        End If
        retOK = "#ADD"
        LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Cancel skips validation, so it can close even with invalid entries, yet it still
        ' persists the fields.
        retOK = "#CANCEL"
        LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub

    Private Sub frmExtractQuestion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any error in the label setup or the loading is ignored, and the remaining statements
        ' still run.
        On Error Resume Next

        ' Select Case
        Select Case StockSearch
            Case ImportSage200_discQty.discQtyCriterType.discGroup
                Label2.Text = "Stock Group:" ' IMPORTANT
                Label3.Text = "Use tag DgList to list a series of Stock Group Items to extract"
                Label4.Visible = False
                InpStockGroup2.Visible = False
            Case ImportSage200_discQty.discQtyCriterType.discStk
                Label2.Text = "Stock Code:"  ' IMPORTANT
                Label3.Text = "Use tag DsList to list a series of Stock Items to extract"
                Label4.Visible = False
                InpStockGroup2.Visible = False
            ' Unlike the other modes, this leaves InpStockGroup2 visible, so either a stock code
            ' or a stock group can be entered.
            Case ImportSage200_discQty.discQtyCriterType.diskLink
                Label2.Text = "Stock Code:"  ' IMPORTANT
                Label3.Text = "Use tag DsList to list a series of Stock Items to extract"
        End Select

        LoadOrSaveFormText(0)
    End Sub
    Public Sub LoadOrSaveFormText(ByVal SaveFlg As Integer)
        ' The key joins network directory, current cell and sheet name, e.g. "N:\Data", "B3" and
        ' "Sheet1" give "N:\Data\B3_Sheet1", so values are kept per cell and sheet.
        Dim p As New zpersistantForm(SaveFlg, Globals.settings.NetWorkDirectory & "\" & Globals.templateStructControl.GetCurrentAlCell() & "_" & Globals.excelHelper.ActiveSheetGetName())
        With p

            ' Every field registration sits between the Start and End calls.
            .LoadOrSaveFormText_Start()
            .MakeTxtPersistant(CheckResizeCols, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpStockGroup, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpStockGroup2, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpDiscGroup, zpersistantForm.fieldType.textBox, Nothing)

            'user settings
            .LoadOrSaveFormText_End()
        End With
    End Sub

    Private Sub InpStockGroup_LostFocus(sender As System.Object, e As System.EventArgs) Handles InpStockGroup.Leave

        Select Case StockSearch
            Case ImportSage200_discQty.discQtyCriterType.discGroup
                Globals.acc.curDB.searchFor("StockGroup", InpStockGroup, True)
            Case ImportSage200_discQty.discQtyCriterType.discStk
                Globals.acc.curDB.searchFor("Stock", InpStockGroup, True)
            Case ImportSage200_discQty.discQtyCriterType.diskLink
                Globals.acc.curDB.searchFor("Stock", InpStockGroup, True)
                ' In link mode a stock code and a stock group exclude each other;
                ' InpStockGroup2_Leave clears the other box the same way.
                If InpStockGroup.Text <> "" Then
                    InpStockGroup2.Text = ""
                End If
        End Select

    End Sub
    Private Sub InpStockGroup2_Leave(sender As System.Object, e As System.EventArgs) Handles InpStockGroup2.Leave
        ' Always searches StockGroup, whatever the mode.
        Globals.acc.curDB.searchFor("StockGroup", InpStockGroup2, True)
        If InpStockGroup2.Text <> "" Then
            InpStockGroup.Text = ""
        End If
    End Sub

    Private Sub InpDiscGroup_Leave(sender As System.Object, e As System.EventArgs) Handles InpDiscGroup.Leave
        Globals.acc.curDB.searchFor("DiscountGroups", InpDiscGroup, True)
    End Sub

    Private Sub Button4_Click_1(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        InpDiscGroup.Text = ""
        InpStockGroup.Text = ""
        InpStockGroup2.Text = ""
        ' Moving focus back means this box's Leave lookup runs again once the user tabs away.
        InpStockGroup.Focus()
    End Sub

    Private Sub TextBox1_TextChanged(sender As System.Object, e As System.EventArgs) Handles InpStockGroup2.TextChanged

    End Sub

    Private Sub GroupBox1_Enter(sender As System.Object, e As System.EventArgs) Handles GroupBox1.Enter

    End Sub

End Class
