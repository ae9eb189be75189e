''' <summary>
''' Asks how extracted data should be handled: each of the three buttons stores a reply token in
''' retOK, saves the CheckResizeCols checkbox state to the registry and hides the form. Loading the
''' form restores that checkbox state.
''' </summary>
Public Class frmExtractQuestion

    ''' <summary>
    ''' Empty until one of the three buttons sets it.
    ''' </summary>
    Public retOK As String = ""
    Private Sub Button68_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button68.Click
        windowManager.DoHelpInSettings("Sage200:Extract")
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        retOK = "#OVERITE"
        ' SaveFlg -1 writes the checkbox state, while the Load handler passes 0 to read it back.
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
        LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub

    Private Sub frmExtractQuestion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadOrSaveFormText(0)
    End Sub

    Sub LoadOrSaveFormText(SaveFlg As Integer)
        ' The registry path includes the current template cell, so each cell keeps its own saved
        ' checkbox state.
        Dim fName As String = settingsRegNameOnServer & "\Settings\Ext\" & templateStructControl.GetCurrentAlCell
        Tools.Registry.MakeTxtPersistant(SaveFlg, CheckResizeCols, fName, zzzRegistrySettings.fieldType.checkBox, True)
    End Sub

End Class
