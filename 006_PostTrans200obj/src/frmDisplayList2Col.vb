''' <summary>
''' The pick list most cell lookups show: frmDisplayList2ColWIde (same list, buttons and ret fields) at
''' the standard width.
''' </summary>
Public Class frmDisplayList2Col
    Inherits frmDisplayList2ColWIde

    Public Sub New()
        MyBase.New()
        Me.Name = "frmDisplayList2Col"
        Me.Text = ""
        Me.ClientSize = New System.Drawing.Size(420, 331)
    End Sub
End Class
