''' <summary>
''' Holds a parameterless constructor and import_RowOK, which takes a Long row number; neither
''' member runs any statements.
''' </summary>
Public Class ZMultiPost
    Public Sub New()
    End Sub
    Function import_RowOK(row As Long)

    End Function
End Class
