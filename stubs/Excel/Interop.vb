' Stand-in for Excel's object model: the names that files write in full as Microsoft.Office.Interop.Excel.X; the Excel.X classes implement them.
Namespace Global.Microsoft.Office.Interop.Excel
    Public Interface Window
        ReadOnly Property ActiveSheet As Object
    End Interface
    Public Interface _Worksheet
        ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Object
    End Interface
    Public Interface Range
        ReadOnly Property Row As Integer
        ReadOnly Property Column As Integer
    End Interface
    Public Interface Comment
        ReadOnly Property Parent As Object
        Function Text(Optional ByVal NewText As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Overwrite As Object = Nothing) As String
    End Interface
End Namespace
