Imports System.IO

''' <summary>
''' Keeps a form's criteria between uses in one small file per template cell and sheet (the name the
''' caller gives). SaveFlg 0 restores the controls, any other value (-1) saves them:
''' LoadOrSaveFormText_Start, one MakeTxtPersistant per control, LoadOrSaveFormText_End.
''' </summary>
Public Class zpersistantForm

    Public Enum fieldType
        textBox
        checkBox
        listBox
    End Enum

    Private saveFlg As Integer
    Private fileName As String
    Private values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal _SaveFlg As Integer, ByVal _fileName As String)
        saveFlg = _SaveFlg
        fileName = _fileName
    End Sub

    ''' <summary>
    ''' Reads the saved values (a file of name=value lines); a save keeps values of controls not
    ''' named this time.
    ''' </summary>
    Public Sub LoadOrSaveFormText_Start()
        values.Clear()
        If File.Exists(fileName) Then
            For Each line As String In File.ReadAllLines(fileName)
                Dim pos As Integer = line.IndexOf("="c)
                If pos > 0 Then values(line.Substring(0, pos)) = line.Substring(pos + 1).Replace("\n", vbCrLf)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Restores or records one control: a CheckBox's Checked, a ListBox/ComboBox's selected text, else
    ''' its Text. defaultValue applies when nothing was saved (Nothing leaves the control as it is).
    ''' </summary>
    Public Sub MakeTxtPersistant(ByVal ctrl As Control, ByVal kind As fieldType, ByVal defaultValue As Object)
        If saveFlg <> 0 Then
            If kind = fieldType.checkBox Then
                values(ctrl.Name) = If(CType(ctrl, CheckBox).Checked, "1", "0")
            Else
                values(ctrl.Name) = ctrl.Text.Replace(vbCrLf, "\n")
            End If
            Exit Sub
        End If
        Dim saved As String = Nothing
        If Not values.TryGetValue(ctrl.Name, saved) Then
            If defaultValue Is Nothing Then Exit Sub
            saved = If(kind = fieldType.checkBox, If(CBool(defaultValue), "1", "0"), CStr(defaultValue))
        End If
        Select Case kind
            Case fieldType.checkBox
                CType(ctrl, CheckBox).Checked = (Val(saved) <> 0)
            Case fieldType.listBox
                If TypeOf ctrl Is ListControl AndAlso TypeOf ctrl Is ListBox Then
                    Dim i As Integer = CType(ctrl, ListBox).FindStringExact(saved)
                    If i >= 0 Then CType(ctrl, ListBox).SelectedIndex = i
                Else
                    ctrl.Text = saved
                End If
            Case Else
                ctrl.Text = saved
        End Select
    End Sub

    ''' <summary>
    ''' Writes the values when saving.
    ''' </summary>
    Public Sub LoadOrSaveFormText_End()
        If saveFlg = 0 Then Exit Sub
        Dim folder As String = Path.GetDirectoryName(fileName)
        If folder <> "" AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        Dim lines As New List(Of String)
        For Each kvp As KeyValuePair(Of String, String) In values
            lines.Add(kvp.Key & "=" & kvp.Value)
        Next
        File.WriteAllLines(fileName, lines.ToArray)
    End Sub

End Class
