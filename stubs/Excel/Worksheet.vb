' Stand-in for Excel's object model (no Excel here): a worksheet holds its cells in memory, keyed by row and column.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>One cell: value, formula, comment, hyperlink and its format properties.</summary>
Friend Class Cell
    Public Value As Object
    Public Formula As String
    Public Comment As String
    Public Hyperlink As String
    Public ReadOnly Fmt As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property HasContent As Boolean
        Get
            Return Value IsNot Nothing OrElse Formula IsNot Nothing OrElse Comment IsNot Nothing
        End Get
    End Property
    Public Function Clone() As Cell
        Dim c As New Cell With {.Value = Value, .Formula = Formula, .Comment = Comment, .Hyperlink = Hyperlink}
        For Each kv In Fmt
            c.Fmt(kv.Key) = kv.Value
        Next
        Return c
    End Function
End Class

Public Class _Worksheet
    Implements Microsoft.Office.Interop.Excel._Worksheet
    Public Const MaxRows As Integer = 1048576
    Public Const MaxCols As Integer = 16384
    Friend ReadOnly Book As Workbook
    Friend NameValue As String
    Friend ReadOnly CellMap As New Dictionary(Of Long, Cell)
    Friend ReadOnly RowHeights As New Dictionary(Of Integer, Double)
    Friend ReadOnly ColWidths As New Dictionary(Of Integer, Double)
    ''' <summary>Formats given to whole columns: the column's cells made later take them, as in Excel.</summary>
    Friend ReadOnly ColFmts As New Dictionary(Of Integer, Dictionary(Of String, Object))
    Friend SelectionRange As Range
    Friend ActiveCellRange As Range
    Public Visible As Object = XlSheetVisibility.xlSheetVisible
    Public ProtectContents As Boolean = False
    Private password As String = ""
    Public ReadOnly Outline As New Outline

    Friend Sub New(ByVal book As Workbook, ByVal name As String)
        Me.Book = book
        NameValue = name
        ActiveCellRange = New Range(CType(Me, Worksheet), 1, 1, 1, 1)
        SelectionRange = ActiveCellRange
    End Sub

    Friend Shared Function Key(ByVal r As Integer, ByVal c As Integer) As Long
        Return (CLng(r) << 15) Or c
    End Function
    Friend Function GetCell(ByVal r As Integer, ByVal c As Integer, Optional ByVal create As Boolean = False) As Cell
        Dim cell As Cell = Nothing
        If Not CellMap.TryGetValue(Key(r, c), cell) AndAlso create Then
            cell = New Cell
            Dim colFmt As Dictionary(Of String, Object) = Nothing
            If ColFmts.TryGetValue(c, colFmt) Then
                For Each kv In colFmt
                    cell.Fmt(kv.Key) = kv.Value
                Next
            End If
            CellMap(Key(r, c)) = cell
        End If
        Return cell
    End Function
    Friend Sub SetCell(ByVal r As Integer, ByVal c As Integer, ByVal cell As Cell)
        If cell Is Nothing Then CellMap.Remove(Key(r, c)) Else CellMap(Key(r, c)) = cell
    End Sub
    Friend Sub CheckWritable()
        If ProtectContents Then Throw New COMException("The cell or chart you're trying to change is on a protected sheet.")
    End Sub
    ''' <summary>Last row and column that hold a value, formula or comment (1, 1 when empty).</summary>
    Friend Sub UsedBounds(ByRef lastRow As Integer, ByRef lastCol As Integer)
        lastRow = 1 : lastCol = 1
        For Each kv In CellMap
            If kv.Value.HasContent Then
                lastRow = Math.Max(lastRow, CInt(kv.Key >> 15))
                lastCol = Math.Max(lastCol, CInt(kv.Key And 32767))
            End If
        Next
    End Sub

    Public ReadOnly Property Application As Application
        Get
            Return Book.Application
        End Get
    End Property
    Public ReadOnly Property Parent As Workbook
        Get
            Return Book
        End Get
    End Property
    Public Property Name As String
        Get
            Return NameValue
        End Get
        Set(ByVal value As String)
            For Each s As Worksheet In Book.Worksheets.List
                If s IsNot Me AndAlso String.Equals(s.Name, value, StringComparison.OrdinalIgnoreCase) Then Throw New COMException("That name is already taken.")
            Next
            ' Only a name already used by another sheet of the workbook is refused here; Excel
            ' also rejects an empty name, one longer than 31 characters, and one containing : \ /
            ' ? * [ or ].
            NameValue = value
        End Set
    End Property
    Public ReadOnly Property Index As Integer
        Get
            Return Book.Worksheets.List.IndexOf(CType(Me, Worksheet)) + 1
        End Get
    End Property

    ' ---- ranges ----
    Public ReadOnly Property Cells As Range
        Get
            Return New Range(CType(Me, Worksheet), 1, 1, MaxRows, MaxCols)
        End Get
    End Property
    Public ReadOnly Property UsedRange As Range
        Get
            Dim r As Integer, c As Integer
            UsedBounds(r, c)
            ' This range always starts at A1 and counts only cells with a value, formula or
            ' comment. Excel's UsedRange starts at the first used cell and also counts cells that
            ' carry only formatting.
            Return New Range(CType(Me, Worksheet), 1, 1, r, c)
        End Get
    End Property
    ''' <summary>Range("A1"), Range("A1:C3"), Range("B:B"), Range("5:7"), Range(cell1, cell2).</summary>
    Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
        Get
            Dim a As Range = ToRange(Cell1)
            If _Workbook.IsMissing(Cell2) Then Return a
            Dim b As Range = ToRange(Cell2)
            Return New Range(CType(Me, Worksheet), Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
        End Get
    End Property
    Private ReadOnly Property RangeO(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Object Implements Microsoft.Office.Interop.Excel._Worksheet.Range
        Get
            Return Range(Cell1, Cell2)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
        Get
            Return Range(Cell1, Cell2)
        End Get
    End Property
    Public ReadOnly Property Rows(Optional ByVal Index As Object = Nothing) As Range
        Get
            If _Workbook.IsMissing(Index) Then Return Cells.Rows
            If TypeOf Index Is String Then Return ToRange(Index).Rows
            Return New Range(CType(Me, Worksheet), CInt(Index), 1, CInt(Index), MaxCols).Rows
        End Get
    End Property
    Public ReadOnly Property Columns(Optional ByVal Index As Object = Nothing) As Range
        Get
            If _Workbook.IsMissing(Index) Then Return Cells.Columns
            Dim c As Integer
            If TypeOf Index Is String Then
                If CStr(Index).Contains(":") Then Return ToRange(Index).Columns
                c = ColumnNumber(CStr(Index))
            Else
                c = CInt(Index)
            End If
            Return New Range(CType(Me, Worksheet), 1, c, MaxRows, c).Columns
        End Get
    End Property
    Friend Function ToRange(ByVal o As Object) As Range
        If TypeOf o Is Range Then Return CType(o, Range)
        Dim r1, c1, r2, c2 As Integer
        ParseAddress(CStr(o), r1, c1, r2, c2)
        Return New Range(CType(Me, Worksheet), r1, c1, r2, c2)
    End Function

    Friend Shared Function ColumnNumber(ByVal letters As String) As Integer
        Dim n As Integer = 0
        For Each ch As Char In letters.ToUpperInvariant()
            n = n * 26 + (AscW(ch) - 64)
        Next
        Return n
    End Function
    Friend Shared Function ColumnLetters(ByVal c As Integer) As String
        Dim s As String = ""
        Do While c > 0
            Dim m As Integer = (c - 1) Mod 26
            s = ChrW(65 + m) & s
            c = (c - 1) \ 26
        Loop
        Return s
    End Function
    Private Shared ReadOnly RefPart As New Regex("^\$?([A-Za-z]{0,3})\$?([0-9]*)$")
    Friend Shared Sub ParseAddress(ByVal address As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer)
        Dim s As String = address.Trim()
        If s.Contains("!") Then s = s.Substring(s.LastIndexOf("!"c) + 1)
        Dim parts As String() = s.Split(":"c)
        Dim m1 As Match = RefPart.Match(parts(0))
        Dim m2 As Match = RefPart.Match(parts(parts.Length - 1))
        If Not m1.Success OrElse Not m2.Success OrElse parts(0) = "" Then Throw New COMException("Method 'Range' of object '_Worksheet' failed: " & address)
        Dim l1 As String = m1.Groups(1).Value, n1 As String = m1.Groups(2).Value
        Dim l2 As String = m2.Groups(1).Value, n2 As String = m2.Groups(2).Value
        c1 = If(l1 = "", 1, ColumnNumber(l1)) : c2 = If(l2 = "", MaxCols, ColumnNumber(l2))
        ' No limit check is made here, so a row of 0, a row above MaxRows or a column past XFD
        ' passes through, while Excel throws for such an address.
        r1 = If(n1 = "", 1, CInt(n1)) : r2 = If(n2 = "", MaxRows, CInt(n2))
        If l1 = "" AndAlso l2 = "" Then c1 = 1
        If r2 < r1 Then Dim t As Integer = r1 : r1 = r2 : r2 = t
        If c2 < c1 Then Dim t As Integer = c1 : c1 = c2 : c2 = t
    End Sub

    ' ---- comments and links ----
    ''' <summary>The sheet's comments, row by row, left to right.</summary>
    Public ReadOnly Property Comments As Comments
        Get
            Dim list As New List(Of Comment)
            For Each k In CellMap.Keys.OrderBy(Function(x) x)
                If CellMap(k).Comment IsNot Nothing Then list.Add(New Comment(New Range(CType(Me, Worksheet), CInt(k >> 15), CInt(k And 32767))))
            Next
            Return New Comments(list)
        End Get
    End Property
    Public ReadOnly Property Hyperlinks As Hyperlinks
        Get
            Dim list As New List(Of Hyperlink)
            For Each k In CellMap.Keys.OrderBy(Function(x) x)
                If CellMap(k).Hyperlink IsNot Nothing Then list.Add(New Hyperlink With {.Address = CellMap(k).Hyperlink, .Range = New Range(CType(Me, Worksheet), CInt(k >> 15), CInt(k And 32767))})
            Next
            Return New Hyperlinks(list)
        End Get
    End Property

    ' ---- sheet actions ----
    Public Sub Activate()
        Dim old As Worksheet = Book.ActiveSheetValue
        Book.Activate()
        If old Is Me Then Exit Sub
        Book.ActiveSheetValue = CType(Me, Worksheet)
        Book.App.OnSheetActivate(old, CType(Me, Worksheet))
    End Sub
    Public Sub [Select](Optional ByVal Replace As Object = Nothing)
        ' Replace is ignored, so passing False never extends the set of selected sheets as it does
        ' in Excel; selecting only activates this sheet.
        Activate()
    End Sub
    Public Sub Delete()
        Dim list As List(Of Worksheet) = Book.Worksheets.List
        ' This counts all sheets, hidden ones included, so deleting the only visible sheet beside
        ' hidden ones succeeds here while Excel refuses it. No confirmation is ever asked, unlike
        ' Excel with DisplayAlerts on.
        If list.Count = 1 Then Throw New COMException("A workbook must contain at least one visible worksheet.")
        Dim i As Integer = list.IndexOf(CType(Me, Worksheet))
        list.RemoveAt(i)
        If Book.ActiveSheetValue Is Me Then list(Math.Min(i, list.Count - 1)).Activate()
    End Sub
    Public Sub Protect(Optional ByVal Password As Object = Nothing, Optional ByVal DrawingObjects As Object = Nothing, Optional ByVal Contents As Object = Nothing,
                       Optional ByVal Scenarios As Object = Nothing, Optional ByVal UserInterfaceOnly As Object = Nothing, Optional ByVal AllowFormattingCells As Object = Nothing)
        Me.password = If(_Workbook.IsMissing(Password), "", CStr(Password))
        ' Only Password and Contents are kept. UserInterfaceOnly is ignored, so CheckWritable
        ' throws even where Excel would let code change the cells.
        ProtectContents = _Workbook.IsMissing(Contents) OrElse CBool(Contents)
    End Sub
    Public Sub Unprotect(Optional ByVal Password As Object = Nothing)
        ' With a password set and none given, this throws; Excel instead asks the user for the
        ' password.
        If Me.password <> "" AndAlso (_Workbook.IsMissing(Password) OrElse CStr(Password) <> Me.password) Then Throw New COMException("The password you supplied is not correct.")
        ProtectContents = False
    End Sub
    ''' <summary>Pastes what was copied last onto Destination, or onto the selection.</summary>
    Public Sub Paste(Optional ByVal Destination As Object = Nothing, Optional ByVal Link As Object = Nothing)
        Dim src As Range = Book.App.ClipboardSource
        If src Is Nothing Then Throw New COMException("Paste method of Worksheet class failed")
        Dim dest As Range = If(_Workbook.IsMissing(Destination), SelectionRange, CType(Destination, Range))
        ' Link is ignored, so no linked paste is ever made.
        src.CopyTo(dest)
    End Sub
End Class

Public Class Worksheet
    Inherits _Worksheet
    Friend Sub New(ByVal book As Workbook, ByVal name As String)
        MyBase.New(book, name)
    End Sub
End Class

Public Class Comment
    Implements Microsoft.Office.Interop.Excel.Comment
    Private ReadOnly cell As Range
    Friend Sub New(ByVal cell As Range)
        Me.cell = cell
    End Sub
    Public ReadOnly Property Parent As Object Implements Microsoft.Office.Interop.Excel.Comment.Parent
        Get
            Return cell
        End Get
    End Property
    ''' <summary>Text() reads the comment; Text(x) replaces it (or writes from Start when Overwrite is False).</summary>
    Public Function Text(Optional ByVal NewText As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Overwrite As Object = Nothing) As String Implements Microsoft.Office.Interop.Excel.Comment.Text
        Dim c As Cell = cell.Sheet.GetCell(cell.R1, cell.C1, True)
        If Not _Workbook.IsMissing(NewText) Then
            Dim t As String = CStr(NewText)
            If Not _Workbook.IsMissing(Start) AndAlso c.Comment IsNot Nothing Then
                Dim s As Integer = Math.Min(Math.Max(CInt(Start), 1), c.Comment.Length + 1)
                If Not _Workbook.IsMissing(Overwrite) AndAlso Not CBool(Overwrite) Then
                    t = c.Comment.Insert(s - 1, t)
                Else
                    t = c.Comment.Substring(0, s - 1) & t
                End If
            End If
            c.Comment = t
        End If
        Return If(c.Comment, "")
    End Function
    Public ReadOnly Property Author As String
        Get
            ' This is always empty here; Excel gives the name of the comment's author.
            Return ""
        End Get
    End Property
    Public Visible As Boolean = False
    Public ReadOnly Shape As New Shape
    Public Sub Delete()
        Dim c As Cell = cell.Sheet.GetCell(cell.R1, cell.C1)
        If c IsNot Nothing Then c.Comment = Nothing
    End Sub
End Class

''' <summary>A comment's box: only its scale is kept.</summary>
Public Class Shape
    Public Width As Double = 100, Height As Double = 60
    Public Sub ScaleWidth(ByVal Factor As Single, ByVal RelativeToOriginalSize As Object, Optional ByVal Scale As Object = Nothing)
        ' RelativeToOriginalSize and Scale are ignored, so each call scales the current size.
        ' Excel, with RelativeToOriginalSize true, scales from the shape's original size.
        Width *= Factor
    End Sub
    Public Sub ScaleHeight(ByVal Factor As Single, ByVal RelativeToOriginalSize As Object, Optional ByVal Scale As Object = Nothing)
        Height *= Factor
    End Sub
End Class

Public Class Comments
    Implements IEnumerable
    Private ReadOnly list As List(Of Comment)
    Friend Sub New(ByVal list As List(Of Comment))
        Me.list = list
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Comment
        Get
            Return list(Index - 1)
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class

Public Class Hyperlink
    Public Address As String = ""
    Public SubAddress As String = ""
    Public Range As Range
End Class

Public Class Hyperlinks
    Implements IEnumerable
    Private ReadOnly list As List(Of Hyperlink)
    Friend Sub New(ByVal list As List(Of Hyperlink))
        Me.list = list
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Hyperlink
        Get
            Return list(Index - 1)
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class

''' <summary>Row/column grouping levels are not drawn here; ShowLevels only records the request.</summary>
Public Class Outline
    Public RowLevels As Integer = 0, ColumnLevels As Integer = 0
    Public Sub ShowLevels(Optional ByVal RowLevels As Object = Nothing, Optional ByVal ColumnLevels As Object = Nothing)
        If Not _Workbook.IsMissing(RowLevels) Then Me.RowLevels = CInt(RowLevels)
        If Not _Workbook.IsMissing(ColumnLevels) Then Me.ColumnLevels = CInt(ColumnLevels)
    End Sub
End Class
