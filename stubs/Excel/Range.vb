' Stand-in for Excel's object model (no Excel here): a range is a rectangle of cells on a worksheet; values and formats are plain properties.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Public Class Range
    Implements IEnumerable, Microsoft.Office.Interop.Excel.Range
    Friend ReadOnly Sheet As Worksheet
    Friend R1, C1, R2, C2 As Integer
    Friend Mode As Integer          ' 0 cells, 1 rows, 2 columns (what Count and Item walk over)
    Friend ConstantsOnly As Boolean ' made by SpecialCells(xlCellTypeConstants)

    Friend Sub New(ByVal sheet As Worksheet, ByVal r1 As Integer, ByVal c1 As Integer, Optional ByVal r2 As Integer = -1, Optional ByVal c2 As Integer = -1)
        Me.Sheet = sheet
        Me.R1 = r1 : Me.C1 = c1
        Me.R2 = If(r2 < 0, r1, r2) : Me.C2 = If(c2 < 0, c1, c2)
        If Me.R1 < 1 OrElse Me.C1 < 1 OrElse Me.R2 > _Worksheet.MaxRows OrElse Me.C2 > _Worksheet.MaxCols Then Throw New COMException("Application-defined or object-defined error")
    End Sub
    Private Function Copy(ByVal mode As Integer) As Range
        Return New Range(Sheet, R1, C1, R2, C2) With {.Mode = mode, .ConstantsOnly = ConstantsOnly}
    End Function
    ''' <summary>Whole rows or columns are clipped to the used area when every cell is walked.</summary>
    Private Sub Bounds(ByRef lr As Integer, ByRef lc As Integer)
        Dim ur As Integer, uc As Integer
        Sheet.UsedBounds(ur, uc)
        ' Whole rows or columns stop at the used area, so Value, Formula, RowHeight, SpecialCells
        ' and For Each see fewer cells than Excel does; Excel's Value on an entire column gives an
        ' array with every row of the sheet.
        lr = If(R2 = _Worksheet.MaxRows, Math.Max(R1, ur), R2)
        lc = If(C2 = _Worksheet.MaxCols, Math.Max(C1, uc), C2)
    End Sub
    Private Iterator Function AllCells() As IEnumerable(Of Integer())
        Dim lr As Integer, lc As Integer
        Bounds(lr, lc)
        For r As Integer = R1 To lr
            For c As Integer = C1 To lc
                Yield New Integer() {r, c}
            Next
        Next
    End Function

    Public ReadOnly Property Worksheet As Worksheet
        Get
            Return Sheet
        End Get
    End Property
    Public ReadOnly Property Parent As Worksheet
        Get
            Return Sheet
        End Get
    End Property
    Public ReadOnly Property Application As Application
        Get
            Return Sheet.Application
        End Get
    End Property
    Public ReadOnly Property Row As Integer Implements Microsoft.Office.Interop.Excel.Range.Row
        Get
            Return R1
        End Get
    End Property
    Public ReadOnly Property Column As Integer Implements Microsoft.Office.Interop.Excel.Range.Column
        Get
            Return C1
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Select Case Mode
                Case 1 : Return R2 - R1 + 1
                Case 2 : Return C2 - C1 + 1
                Case Else : Return (R2 - R1 + 1) * (C2 - C1 + 1)
            End Select
        End Get
    End Property
    ''' <summary>Item(row, column) relative to the top-left cell (column may be a letter); Item(n) walks cells, rows or columns.</summary>
    Default Public ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Range
        Get
            Dim n As Integer = CInt(RowIndex)
            If _Workbook.IsMissing(ColumnIndex) Then
                Select Case Mode
                    Case 1 : Return New Range(Sheet, R1 + n - 1, C1, R1 + n - 1, C2)
                    Case 2 : Return New Range(Sheet, R1, C1 + n - 1, R2, C1 + n - 1)
                End Select
                Dim w As Integer = C2 - C1 + 1
                Return New Range(Sheet, R1 + (n - 1) \ w, C1 + (n - 1) Mod w)
            End If
            Dim c As Integer = If(TypeOf ColumnIndex Is String, _Worksheet.ColumnNumber(CStr(ColumnIndex)), CInt(ColumnIndex))
            Return New Range(Sheet, R1 + n - 1, C1 + c - 1)
        End Get
    End Property
    Public ReadOnly Property Cells As Range
        Get
            Return Copy(0)
        End Get
    End Property
    Public ReadOnly Property Rows(Optional ByVal Index As Object = Nothing) As Range
        Get
            If _Workbook.IsMissing(Index) Then Return Copy(1)
            Return Copy(1)(Index).Copy(1)
        End Get
    End Property
    Public ReadOnly Property Columns(Optional ByVal Index As Object = Nothing) As Range
        Get
            If _Workbook.IsMissing(Index) Then Return Copy(2)
            Return Copy(2)(Index).Copy(2)
        End Get
    End Property
    Public ReadOnly Property EntireRow As Range
        Get
            Return New Range(Sheet, R1, 1, R2, _Worksheet.MaxCols).Copy(1)
        End Get
    End Property
    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(Sheet, 1, C1, _Worksheet.MaxRows, C2).Copy(2)
        End Get
    End Property
    ''' <summary>
    ''' ReferenceStyle, External and RelativeTo are ignored, so the result is always in A1 style
    ''' with no book or sheet name. Whole rows come out as two cell references, where Excel writes
    ''' "$2:$3".
    ''' </summary>
    Public Function Address(Optional ByVal RowAbsolute As Object = Nothing, Optional ByVal ColumnAbsolute As Object = Nothing, Optional ByVal ReferenceStyle As Object = Nothing,
                            Optional ByVal External As Object = Nothing, Optional ByVal RelativeTo As Object = Nothing) As String
        Dim ra As Boolean = _Workbook.IsMissing(RowAbsolute) OrElse CBool(RowAbsolute)
        Dim ca As Boolean = _Workbook.IsMissing(ColumnAbsolute) OrElse CBool(ColumnAbsolute)
        ' whole columns read as Excel writes them: "$C:$D"
        If WholeColumns Then Return If(ca, "$", "") & _Worksheet.ColumnLetters(C1) & ":" & If(ca, "$", "") & _Worksheet.ColumnLetters(C2)
        Dim a As String = Ref(R1, C1, ra, ca)
        If R2 <> R1 OrElse C2 <> C1 Then a &= ":" & Ref(R2, C2, ra, ca)
        Return a
    End Function
    Public Function AddressLocal(Optional ByVal RowAbsolute As Object = Nothing, Optional ByVal ColumnAbsolute As Object = Nothing, Optional ByVal ReferenceStyle As Object = Nothing,
                                 Optional ByVal External As Object = Nothing, Optional ByVal RelativeTo As Object = Nothing) As String
        Return Address(RowAbsolute, ColumnAbsolute, ReferenceStyle, External, RelativeTo)
    End Function
    Private Shared Function Ref(ByVal r As Integer, ByVal c As Integer, ByVal ra As Boolean, ByVal ca As Boolean) As String
        Return If(ca, "$", "") & _Worksheet.ColumnLetters(c) & If(ra, "$", "") & r
    End Function

    ' ---- values ----
    ''' <summary>One cell gives its value; several give a 1-based two-dimensional array, as Excel does.</summary>
    Public Property Value As Object
        Get
            Return Grid(Function(c) If(c Is Nothing, Nothing, c.Value))
        End Get
        Set(ByVal v As Object)
            SetEach(v, AddressOf SetTyped)
        End Set
    End Property
    Public Property Value2 As Object
        Get
            ' Value2 returns Value unchanged, so dates stay Date values; Excel's Value2 gives
            ' dates as serial numbers.
            Return Value
        End Get
        Set(ByVal v As Object)
            Value = v
        End Set
    End Property
    Public Property Formula As Object
        Get
            Return Grid(Function(c) If(c Is Nothing, "", If(c.Formula, CellText(c.Value, "General"))))
        End Get
        Set(ByVal v As Object)
            SetEach(v, AddressOf SetTyped)
        End Set
    End Property
    ''' <summary>What the cell shows: the value formatted by its NumberFormat.</summary>
    Public ReadOnly Property Text As Object
        Get
            ' Only the top-left cell is read. Excel returns Null when the cells of the range show
            ' different text.
            Dim c As Cell = Sheet.GetCell(R1, C1)
            If c Is Nothing Then Return ""
            Return CellText(c.Value, If(c.Fmt.ContainsKey("NumberFormat"), CStr(c.Fmt("NumberFormat")), "General"))
        End Get
    End Property
    Private Function Grid(ByVal f As Func(Of Cell, Object)) As Object
        If R1 = R2 AndAlso C1 = C2 Then Return f(Sheet.GetCell(R1, C1))
        Dim lr As Integer, lc As Integer
        Bounds(lr, lc)
        Dim a As Array = Array.CreateInstance(GetType(Object), New Integer() {lr - R1 + 1, lc - C1 + 1}, New Integer() {1, 1})
        For r As Integer = R1 To lr
            For c As Integer = C1 To lc
                a.SetValue(f(Sheet.GetCell(r, c)), r - R1 + 1, c - C1 + 1)
            Next
        Next
        Return a
    End Function
    Private Sub SetEach(ByVal v As Object, ByVal setter As Action(Of Integer, Integer, Object))
        Sheet.CheckWritable()
        Dim arr As Array = TryCast(v, Array)
        If arr IsNot Nothing AndAlso arr.Rank = 2 Then
            Dim lb0 As Integer = arr.GetLowerBound(0), lb1 As Integer = arr.GetLowerBound(1)
            For i As Integer = 0 To Math.Min(arr.GetLength(0), R2 - R1 + 1) - 1
                For j As Integer = 0 To Math.Min(arr.GetLength(1), C2 - C1 + 1) - 1
                    setter(R1 + i, C1 + j, arr.GetValue(lb0 + i, lb1 + j))
                Next
            Next
        Else
            For Each p In AllCells()
                setter(p(0), p(1), v)
            Next
        End If
    End Sub
    ''' <summary>As when typed: "=..." is a formula, numbers and TRUE/FALSE in text become numbers and booleans ("'" or format "@" keeps text), "" empties.</summary>
    Friend Sub SetTyped(ByVal r As Integer, ByVal c As Integer, ByVal v As Object)
        Dim cell As Cell = Sheet.GetCell(r, c, True)
        cell.Formula = Nothing
        If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then
            cell.Value = Nothing
        ElseIf TypeOf v Is String Then
            Dim s As String = CStr(v)
            Dim isText As Boolean = cell.Fmt.ContainsKey("NumberFormat") AndAlso CStr(cell.Fmt("NumberFormat")) = "@"
            Dim d As Double
            If isText Then
                cell.Value = s
            ElseIf s.StartsWith("=") AndAlso s.Length > 1 Then
                cell.Formula = s
                cell.Value = Nothing
            ElseIf s.StartsWith("'") Then
                cell.Value = s.Substring(1)
            ElseIf Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) AndAlso s.Trim() = s Then
                cell.Value = d
            ElseIf String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, "FALSE", StringComparison.OrdinalIgnoreCase) Then
                cell.Value = String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase)
            Else
                cell.Value = s
            End If
        ElseIf TypeOf v Is Boolean OrElse TypeOf v Is Date Then
            cell.Value = v
        ElseIf IsNumeric(v) Then
            cell.Value = CDbl(v)
        Else
            cell.Value = CStr(v)
        End If
    End Sub
    Friend Shared Function CellText(ByVal v As Object, ByVal fmt As String) As String
        If v Is Nothing Then Return ""
        If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
        If TypeOf v Is String Then Return CStr(v)
        If fmt Is Nothing OrElse fmt = "" OrElse fmt = "General" OrElse fmt = "@" Then
            If TypeOf v Is Date Then Return CDate(v).ToString("d", CultureInfo.CurrentCulture)
            Return CDbl(v).ToString("0.##########", CultureInfo.InvariantCulture)
        End If
        Try
            If TypeOf v Is Date OrElse fmt.Contains("yy") OrElse fmt.Contains("dd") Then
                Dim d As Date = If(TypeOf v Is Date, CDate(v), Date.FromOADate(CDbl(v)))
                ' Format codes go to .NET formatting, not Excel's, with "m" read as month except
                ' after "hh:". A code that makes .NET throw a FormatException gives the bare value
                ' text.
                Return d.ToString(fmt.Replace("m", "M").Replace("hh:MM", "HH:mm"), CultureInfo.InvariantCulture)
            End If
            Return CDbl(v).ToString(fmt, CultureInfo.InvariantCulture)
        Catch ex As FormatException
            Return CStr(v)
        End Try
    End Function

    ' ---- comments ----
    Public ReadOnly Property Comment As Comment
        Get
            Dim c As Cell = Sheet.GetCell(R1, C1)
            If c Is Nothing OrElse c.Comment Is Nothing Then Return Nothing
            Return New Comment(New Range(Sheet, R1, C1))
        End Get
    End Property
    Public Function AddComment(Optional ByVal Text As Object = Nothing) As Comment
        Dim c As Cell = Sheet.GetCell(R1, C1, True)
        If c.Comment IsNot Nothing Then Throw New COMException("Application-defined or object-defined error")
        c.Comment = If(_Workbook.IsMissing(Text), "", CStr(Text))
        Return Comment
    End Function
    Public Sub ClearComments()
        For Each p In AllCells()
            Dim c As Cell = Sheet.GetCell(p(0), p(1))
            If c IsNot Nothing Then c.Comment = Nothing
        Next
    End Sub

    ' ---- clearing, inserting, deleting ----
    Public Sub ClearContents()
        Sheet.CheckWritable()
        For Each p In AllCells()
            Dim c As Cell = Sheet.GetCell(p(0), p(1))
            If c IsNot Nothing AndAlso Not (ConstantsOnly AndAlso c.Formula IsNot Nothing) Then c.Value = Nothing : c.Formula = Nothing
        Next
    End Sub
    Public Sub Clear()
        Sheet.CheckWritable()
        For Each p In AllCells()
            Sheet.SetCell(p(0), p(1), Nothing)
        Next
        If WholeColumns Then Sheet.ColFmts.Keys.Where(Function(c) c >= C1 AndAlso c <= C2).ToList().ForEach(Sub(c) Sheet.ColFmts.Remove(c))
    End Sub
    ''' <summary>SpecialCells(xlCellTypeConstants): the cells holding typed values (no formulas); none raises, as in Excel.</summary>
    Public Function SpecialCells(ByVal Type As Object, Optional ByVal Value As Object = Nothing) As Range
        Dim lr As Integer, lc As Integer, found As Boolean = False
        Bounds(lr, lc)
        For Each p In AllCells()
            Dim c As Cell = Sheet.GetCell(p(0), p(1))
            If c IsNot Nothing AndAlso c.Value IsNot Nothing AndAlso c.Formula Is Nothing Then found = True : Exit For
        Next
        If Not found Then Throw New COMException("No cells were found.")
        Return New Range(Sheet, R1, C1, lr, lc) With {.ConstantsOnly = True}
    End Function
    Private ReadOnly Property WholeRows As Boolean
        Get
            Return C1 = 1 AndAlso C2 = _Worksheet.MaxCols
        End Get
    End Property
    Private ReadOnly Property WholeColumns As Boolean
        Get
            Return R1 = 1 AndAlso R2 = _Worksheet.MaxRows
        End Get
    End Property
    ''' <summary>Inserts empty cells here, moving the others down (xlShiftDown, whole rows) or right (xlShiftToRight, whole columns).</summary>
    Public Function Insert(Optional ByVal Shift As Object = Nothing, Optional ByVal CopyOrigin As Object = Nothing) As Object
        Sheet.CheckWritable()
        ' When Shift is omitted, any range that is not whole columns moves down, and CopyOrigin is
        ' ignored. Excel picks the direction from the range's shape and gives the new cells
        ' formats from above or left.
        Dim right As Boolean = WholeColumns OrElse (Not WholeRows AndAlso Not _Workbook.IsMissing(Shift) AndAlso CInt(Shift) = XlInsertShiftDirection.xlShiftToRight)
        Move(If(right, 0, R2 - R1 + 1), If(right, C2 - C1 + 1, 0))
        Return True
    End Function
    ''' <summary>Deletes these cells, moving the others up (whole rows, xlShiftUp) or left (whole columns, xlShiftToLeft).</summary>
    Public Function Delete(Optional ByVal Shift As Object = Nothing) As Object
        Sheet.CheckWritable()
        Dim left As Boolean = WholeColumns OrElse (Not WholeRows AndAlso Not _Workbook.IsMissing(Shift) AndAlso CInt(Shift) = XlDeleteShiftDirection.xlShiftToLeft)
        Move(If(left, 0, -(R2 - R1 + 1)), If(left, -(C2 - C1 + 1), 0))
        Return True
    End Function
    ''' <summary>Moves the cells at and beyond this range by dr rows / dc columns; cells moved onto are dropped.</summary>
    Private Sub Move(ByVal dr As Integer, ByVal dc As Integer)
        Dim moved As New List(Of KeyValuePair(Of Long, Cell))
        For Each kv In Sheet.CellMap.ToList()
            Dim r As Integer = CInt(kv.Key >> 15), c As Integer = CInt(kv.Key And 32767)
            Dim inBand As Boolean = If(dr <> 0, c >= C1 AndAlso c <= C2 AndAlso r >= R1, r >= R1 AndAlso r <= R2 AndAlso c >= C1)
            If Not inBand Then Continue For
            Sheet.CellMap.Remove(kv.Key)
            Dim inside As Boolean = If(dr <> 0, r <= R2, c <= C2)
            If (dr < 0 OrElse dc < 0) AndAlso inside Then Continue For
            Dim nr As Integer = r + dr, nc As Integer = c + dc
            ' Cells pushed past the sheet edge are dropped without an error. Excel refuses an
            ' insert that would push filled cells off the sheet.
            If nr >= 1 AndAlso nr <= _Worksheet.MaxRows AndAlso nc >= 1 AndAlso nc <= _Worksheet.MaxCols Then moved.Add(New KeyValuePair(Of Long, Cell)(_Worksheet.Key(nr, nc), kv.Value))
        Next
        For Each kv In moved
            Sheet.CellMap(kv.Key) = kv.Value
        Next
        If dr <> 0 AndAlso WholeRows Then ShiftSizes(Sheet.RowHeights, R1, R2, dr)
        If dc <> 0 AndAlso WholeColumns Then ShiftSizes(Sheet.ColWidths, C1, C2, dc) : ShiftSizes(Sheet.ColFmts, C1, C2, dc)
    End Sub
    Private Shared Sub ShiftSizes(Of T)(ByVal sizes As Dictionary(Of Integer, T), ByVal a As Integer, ByVal b As Integer, ByVal d As Integer)
        Dim old = sizes.ToList()
        sizes.Clear()
        For Each kv In old
            If kv.Key < a Then
                sizes(kv.Key) = kv.Value
            ElseIf d > 0 OrElse kv.Key > b Then
                sizes(kv.Key + d) = kv.Value
            End If
        Next
    End Sub

    ' ---- selection, copy and paste ----
    Public Function [Select]() As Object
        ' There is no check that the sheet is active. Excel's Select fails on a sheet that is not
        ' active.
        Sheet.SelectionRange = Me
        Sheet.ActiveCellRange = New Range(Sheet, R1, C1)
        Return True
    End Function
    ''' <summary>
    ''' Excel's Activate on a cell inside the current selection only moves the active cell. Here it
    ''' always replaces the selection.
    ''' </summary>
    Public Function Activate() As Object
        Return [Select]()
    End Function
    ''' <summary>Copy() puts the range on the clipboard for Worksheet.Paste; Copy(Destination) copies at once.</summary>
    Public Function Copy(Optional ByVal Destination As Object = Nothing) As Object
        If _Workbook.IsMissing(Destination) Then
            ' Nothing reaches the system clipboard; only the application object remembers the
            ' source range for a later paste.
            Sheet.Book.App.ClipboardSource = Me
            Sheet.Book.App.CutCopyMode = XlCutCopyMode.xlCopy
        Else
            CopyTo(CType(Destination, Range))
        End If
        Return True
    End Function
    ''' <summary>Copies values, formulas (references moved along) and formats; a one-cell destination takes the source's size, a larger one is filled by repeating it.</summary>
    Friend Sub CopyTo(ByVal dest As Range)
        dest.Sheet.CheckWritable()
        Dim lr As Integer, lc As Integer
        Bounds(lr, lc)
        Dim h As Integer = lr - R1 + 1, w As Integer = lc - C1 + 1
        Dim dh As Integer = Math.Max(h, dest.R2 - dest.R1 + 1), dw As Integer = Math.Max(w, dest.C2 - dest.C1 + 1)
        If dest.R2 = dest.R1 AndAlso dest.C2 = dest.C1 Then dh = h : dw = w
        Dim src As New Dictionary(Of Long, Cell)
        For r As Integer = 0 To h - 1
            For c As Integer = 0 To w - 1
                Dim cell As Cell = Sheet.GetCell(R1 + r, C1 + c)
                src(_Worksheet.Key(r, c)) = If(cell Is Nothing, Nothing, cell.Clone())
            Next
        Next
        For r As Integer = 0 To dh - 1
            For c As Integer = 0 To dw - 1
                Dim s As Cell = src(_Worksheet.Key(r Mod h, c Mod w))
                Dim tr As Integer = dest.R1 + r, tc As Integer = dest.C1 + c
                If s Is Nothing Then dest.Sheet.SetCell(tr, tc, Nothing) : Continue For
                Dim n As Cell = s.Clone()
                ' Comments are not copied. Excel's Copy with a destination brings them along.
                n.Comment = Nothing
                If n.Formula IsNot Nothing Then n.Formula = ShiftFormula(n.Formula, tr - (R1 + r Mod h), tc - (C1 + c Mod w))
                dest.Sheet.SetCell(tr, tc, n)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Type is ignored and the source is repeated, so a series such as 1, 2 is not continued to 3,
    ''' 4 as Excel's AutoFill would.
    ''' </summary>
    Public Function AutoFill(ByVal Destination As Object, Optional ByVal Type As Object = Nothing) As Object
        CopyTo(CType(Destination, Range))
        Return True
    End Function
    ''' <summary>
    ''' The lookbehind skips references that follow "!", so the relative parts of sheet-qualified
    ''' references never move, though Excel moves them. R1C1 references are not touched.
    ''' </summary>
    Private Shared ReadOnly A1Ref As New Regex("(?<![A-Za-z0-9_""!.$])(\$?)([A-Za-z]{1,3})(\$?)([0-9]+)(?![0-9A-Za-z_(""])")
    ''' <summary>Moves the relative A1 references of a formula by dr rows and dc columns ($ parts stay).</summary>
    Friend Shared Function ShiftFormula(ByVal f As String, ByVal dr As Integer, ByVal dc As Integer) As String
        Return A1Ref.Replace(f, Function(m)
                                    Dim c As Integer = _Worksheet.ColumnNumber(m.Groups(2).Value), r As Integer = CInt(m.Groups(4).Value)
                                    If m.Groups(1).Value = "" Then c += dc
                                    If m.Groups(3).Value = "" Then r += dr
                                    If c < 1 OrElse r < 1 Then Return "#REF!"
                                    Return m.Groups(1).Value & _Worksheet.ColumnLetters(c) & m.Groups(3).Value & r
                                End Function)
    End Function

    ' ---- sorting and moving around ----
    ''' <summary>Sorts the rows of the range by up to three key columns (Order 1 ascending, 2 descending); Header 1 (xlYes) keeps the first row.</summary>
    Public Function Sort(Optional ByVal Key1 As Object = Nothing, Optional ByVal Order1 As Object = Nothing, Optional ByVal Key2 As Object = Nothing, Optional ByVal Type As Object = Nothing,
                         Optional ByVal Order2 As Object = Nothing, Optional ByVal Key3 As Object = Nothing, Optional ByVal Order3 As Object = Nothing, Optional ByVal Header As Object = Nothing,
                         Optional ByVal OrderCustom As Object = Nothing, Optional ByVal MatchCase As Object = Nothing, Optional ByVal Orientation As Object = Nothing,
                         Optional ByVal SortMethod As Object = Nothing, Optional ByVal DataOption1 As Object = Nothing, Optional ByVal DataOption2 As Object = Nothing,
                         Optional ByVal DataOption3 As Object = Nothing) As Object
        Sheet.CheckWritable()
        Dim keys As New List(Of Integer()) ' {column, descending}
        For Each k In {New Object() {Key1, Order1}, New Object() {Key2, Order2}, New Object() {Key3, Order3}}
            If _Workbook.IsMissing(k(0)) Then Continue For
            Dim col As Integer = Sheet.ToRange(k(0)).C1
            keys.Add(New Integer() {col, If(Not _Workbook.IsMissing(k(1)) AndAlso CInt(k(1)) = XlSortOrder.xlDescending, 1, 0)})
        Next
        Dim lr As Integer, lc As Integer
        Bounds(lr, lc)
        ' Header 0 (xlGuess) and 2 are both read as no header, while Excel guesses when given
        ' xlGuess. Type, OrderCustom, MatchCase, Orientation, SortMethod and the DataOption
        ' arguments are ignored: rows are always sorted top to bottom and without regard to case.
        Dim first As Integer = If(Not _Workbook.IsMissing(Header) AndAlso CInt(Header) = 1, R1 + 1, R1)
        Dim rows As New List(Of Dictionary(Of Integer, Cell))
        For r As Integer = first To lr
            Dim d As New Dictionary(Of Integer, Cell)
            For c As Integer = C1 To lc
                d(c) = Sheet.GetCell(r, c)
            Next
            rows.Add(d)
        Next
        Dim sorted = rows.Select(Function(d, i) New With {d, i}).ToList()
        ' formulas keep pointing along their own row, as in Excel
        sorted.Sort(Function(a, b)
                        For Each k In keys
                            Dim x As Cell = Nothing, y As Cell = Nothing
                            a.d.TryGetValue(k(0), x) : b.d.TryGetValue(k(0), y)
                            Dim cmp As Integer = CompareValues(If(x Is Nothing, Nothing, x.Value), If(y Is Nothing, Nothing, y.Value), k(1) = 1)
                            If cmp <> 0 Then Return cmp
                        Next
                        Return a.i.CompareTo(b.i)
                    End Function)
        For i As Integer = 0 To sorted.Count - 1
            For Each kv In sorted(i).d
                If kv.Value IsNot Nothing AndAlso kv.Value.Formula IsNot Nothing Then kv.Value.Formula = ShiftFormula(kv.Value.Formula, i - sorted(i).i, 0)
                Sheet.SetCell(first + i, kv.Key, kv.Value)
            Next
        Next
        Return True
    End Function
    ''' <summary>Numbers before text, blanks always last.</summary>
    Private Shared Function CompareValues(ByVal x As Object, ByVal y As Object, ByVal desc As Boolean) As Integer
        If x Is Nothing OrElse y Is Nothing Then Return If(x Is Nothing, If(y Is Nothing, 0, 1), -1)
        Dim r As Integer
        ' Only Double counts as a number here, so Date and Boolean values are compared as their
        ' text. Excel sorts dates as numbers and places logical values after text.
        Dim xn As Boolean = TypeOf x Is Double, yn As Boolean = TypeOf y Is Double
        If xn AndAlso yn Then
            r = CDbl(x).CompareTo(CDbl(y))
        ElseIf xn OrElse yn Then
            r = If(xn, -1, 1)
        Else
            r = String.Compare(CStr(x), CStr(y), StringComparison.OrdinalIgnoreCase)
        End If
        Return If(desc, -r, r)
    End Function
    ''' <summary>End(xlUp/xlDown/xlToLeft/xlToRight): the edge of the block of filled cells, as Ctrl+arrow.</summary>
    Public ReadOnly Property [End](ByVal Direction As Object) As Range
        Get
            Dim dr As Integer = 0, dc As Integer = 0
            Select Case CInt(Direction)
                Case XlDirection.xlUp : dr = -1
                Case XlDirection.xlDown : dr = 1
                Case XlDirection.xlToLeft : dc = -1
                Case Else : dc = 1
            End Select
            Dim ur As Integer, uc As Integer
            Sheet.UsedBounds(ur, uc)
            Dim r As Integer = R1, c As Integer = C1
            Dim filled = Function(rr As Integer, cc As Integer)
                             Dim x As Cell = Sheet.GetCell(rr, cc)
                             Return x IsNot Nothing AndAlso (x.Value IsNot Nothing OrElse x.Formula IsNot Nothing)
                         End Function
            Dim inside = Function(rr As Integer, cc As Integer) rr >= 1 AndAlso cc >= 1 AndAlso rr <= _Worksheet.MaxRows AndAlso cc <= _Worksheet.MaxCols
            If Not inside(r + dr, c + dc) Then Return New Range(Sheet, r, c)
            If filled(r, c) AndAlso filled(r + dr, c + dc) Then
                Do While inside(r + dr, c + dc) AndAlso filled(r + dr, c + dc)
                    r += dr : c += dc
                Loop
            Else
                Do
                    r += dr : c += dc
                    If filled(r, c) OrElse Not inside(r + dr, c + dc) Then Exit Do
                    If (dr > 0 AndAlso r > ur) OrElse (dc > 0 AndAlso c > uc) Then
                        r = If(dr > 0, _Worksheet.MaxRows, r) : c = If(dc > 0, _Worksheet.MaxCols, c)
                        Exit Do
                    End If
                Loop
            End If
            Return New Range(Sheet, r, c)
        End Get
    End Property

    ' ---- formats (kept per cell as plain properties) ----
    Friend Function GetFmt(ByVal key As String, ByVal dflt As Object) As Object
        ' Only the top-left cell is read, where Excel returns Null when the cells differ in this
        ' format. A column format is used only when that cell does not exist yet.
        Dim c As Cell = Sheet.GetCell(R1, C1)
        Dim colFmt As Dictionary(Of String, Object) = Nothing
        If c Is Nothing AndAlso Sheet.ColFmts.TryGetValue(C1, colFmt) AndAlso colFmt.ContainsKey(key) Then Return colFmt(key)
        If c Is Nothing OrElse Not c.Fmt.ContainsKey(key) Then Return dflt
        Return c.Fmt(key)
    End Function
    Friend Sub SetFmt(ByVal key As String, ByVal v As Object)
        ' Only whole columns get a stored column format. A whole-row format reaches only the cells
        ' inside the used area, so cells filled later in that row stay unformatted, unlike in
        ' Excel.
        If WholeColumns AndAlso Not WholeRows Then
            For c As Integer = C1 To C2
                If Not Sheet.ColFmts.ContainsKey(c) Then Sheet.ColFmts(c) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                Sheet.ColFmts(c)(key) = v
            Next
        End If
        For Each p In AllCells()
            Sheet.GetCell(p(0), p(1), True).Fmt(key) = v
        Next
    End Sub
    Public Property NumberFormat As Object
        Get
            Return GetFmt("NumberFormat", "General")
        End Get
        Set(ByVal v As Object)
            SetFmt("NumberFormat", v)
        End Set
    End Property
    Public Property HorizontalAlignment As Object
        Get
            Return GetFmt("HorizontalAlignment", 1)
        End Get
        Set(ByVal v As Object)
            SetFmt("HorizontalAlignment", v)
        End Set
    End Property
    Public Property VerticalAlignment As Object
        Get
            Return GetFmt("VerticalAlignment", -4107)
        End Get
        Set(ByVal v As Object)
            SetFmt("VerticalAlignment", v)
        End Set
    End Property
    Public Property WrapText As Object
        Get
            Return GetFmt("WrapText", False)
        End Get
        Set(ByVal v As Object)
            SetFmt("WrapText", v)
        End Set
    End Property
    Public Property Orientation As Object
        Get
            Return GetFmt("Orientation", 0)
        End Get
        Set(ByVal v As Object)
            SetFmt("Orientation", v)
        End Set
    End Property
    Public Property AddIndent As Object
        Get
            Return GetFmt("AddIndent", False)
        End Get
        Set(ByVal v As Object)
            SetFmt("AddIndent", v)
        End Set
    End Property
    Public Property IndentLevel As Object
        Get
            Return GetFmt("IndentLevel", 0)
        End Get
        Set(ByVal v As Object)
            SetFmt("IndentLevel", v)
        End Set
    End Property
    Public Property MergeCells As Object
        Get
            Return GetFmt("MergeCells", False)
        End Get
        Set(ByVal v As Object)
            SetFmt("MergeCells", v)
        End Set
    End Property
    Public Property ShrinkToFit As Object
        Get
            Return GetFmt("ShrinkToFit", False)
        End Get
        Set(ByVal v As Object)
            SetFmt("ShrinkToFit", v)
        End Set
    End Property
    Public ReadOnly Property Font As Font
        Get
            Return New Font(Me)
        End Get
    End Property
    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Me)
        End Get
    End Property
    Public ReadOnly Property Borders(Optional ByVal Index As Object = Nothing) As Border
        Get
            Return New Border(Me, If(_Workbook.IsMissing(Index), "", CStr(Index)))
        End Get
    End Property
    ''' <summary>Widths in characters per column (8.43 by default); Width in points.</summary>
    Public Property ColumnWidth As Object
        Get
            Dim w As Double
            If Not Sheet.ColWidths.TryGetValue(C1, w) Then w = 8.43
            Return w
        End Get
        Set(ByVal v As Object)
            ' At most 1001 columns are set (C1 to C1 + 1000), so a whole-row range leaves the
            ' others at their old width; Excel sets every column. The getter reads the first
            ' column only, where Excel gives Null for differing widths.
            For c As Integer = C1 To Math.Min(C2, C1 + 1000)
                Sheet.ColWidths(c) = CDbl(v)
            Next
        End Set
    End Property
    Public Property RowHeight As Object
        Get
            Dim h As Double
            If Not Sheet.RowHeights.TryGetValue(R1, h) Then h = 15
            Return h
        End Get
        Set(ByVal v As Object)
            Dim lr As Integer, lc As Integer
            Bounds(lr, lc)
            For r As Integer = R1 To lr
                Sheet.RowHeights(r) = CDbl(v)
            Next
        End Set
    End Property
    Public Property Hidden As Object
        Get
            Return If(Mode = 2, CDbl(ColumnWidth) = 0, CDbl(RowHeight) = 0)
        End Get
        Set(ByVal v As Object)
            ' Hidden is not limited to whole rows or columns as it is in Excel. Mode 0 is treated
            ' as rows. Unhiding sets 15 or 8.43, not the size before hiding as Excel restores it.
            If Mode = 2 Then ColumnWidth = If(CBool(v), 0, 8.43) Else RowHeight = If(CBool(v), 0, 15)
        End Set
    End Property
    Public ReadOnly Property Width As Double
        Get
            Dim w As Double = 0
            For c As Integer = C1 To Math.Min(C2, C1 + 1000)
                Dim cw As Double
                If Not Sheet.ColWidths.TryGetValue(c, cw) Then cw = 8.43
                ' Characters turn into points at a fixed 5.6 each, where Excel's factor depends on
                ' the standard font. Like ColumnWidth, only the first 1001 columns are counted.
                w += cw * 5.6
            Next
            Return w
        End Get
    End Property
    Public ReadOnly Property Height As Double
        Get
            ' Height is the first row's height times the row count. Excel adds up each row's own
            ' height.
            Return CDbl(RowHeight) * (R2 - R1 + 1)
        End Get
    End Property
    ''' <summary>Sets each column's width to its longest text (characters).</summary>
    Public Function AutoFit() As Object
        ' Any range is accepted and only column widths change. Excel's AutoFit needs whole rows or
        ' columns and sets row heights for rows. The width counts the General-text characters of
        ' every cell in the column on the whole sheet, and it never drops below 8.43.
        Dim lr As Integer, lc As Integer
        Bounds(lr, lc)
        For c As Integer = C1 To lc
            Dim w As Double = 0
            Dim cc As Integer = c
            For Each kv In Sheet.CellMap.Where(Function(x) CInt(x.Key And 32767) = cc)
                w = Math.Max(w, CellText(kv.Value.Value, "General").Length + 1)
            Next
            Sheet.ColWidths(c) = Math.Max(w, 8.43)
        Next
        Return True
    End Function
    ''' <summary>Outline grouping is not drawn; the level is kept as a row format.</summary>
    Public Function Group(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing, Optional ByVal By As Object = Nothing, Optional ByVal Periods As Object = Nothing) As Object
        SetFmt("OutlineLevel", CInt(GetFmt("OutlineLevel", 0)) + 1)
        Return True
    End Function
    Public Function Ungroup() As Object
        SetFmt("OutlineLevel", Math.Max(CInt(GetFmt("OutlineLevel", 0)) - 1, 0))
        Return True
    End Function
    Public ReadOnly Property Hyperlinks As Hyperlinks
        Get
            Dim list As New List(Of Hyperlink)
            For Each p In AllCells()
                Dim c As Cell = Sheet.GetCell(p(0), p(1))
                If c IsNot Nothing AndAlso c.Hyperlink IsNot Nothing Then list.Add(New Hyperlink With {.Address = c.Hyperlink, .Range = New Range(Sheet, p(0), p(1))})
            Next
            Return New Hyperlinks(list)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim list As New List(Of Range)
        If Mode = 1 OrElse Mode = 2 Then
            For i As Integer = 1 To Count
                list.Add(Item(i))
            Next
        Else
            For Each p In AllCells()
                list.Add(New Range(Sheet, p(0), p(1)))
            Next
        End If
        Return list.GetEnumerator()
    End Function
End Class

Public Class Font
    Private ReadOnly rng As Range
    Friend Sub New(ByVal rng As Range)
        Me.rng = rng
    End Sub
    Public Property Bold As Object
        Get
            Return rng.GetFmt("Font.Bold", False)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt("Font.Bold", CBool(v))
        End Set
    End Property
    Public Property Italic As Object
        Get
            Return rng.GetFmt("Font.Italic", False)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt("Font.Italic", CBool(v))
        End Set
    End Property
    Public Property ColorIndex As Object
        Get
            Return rng.GetFmt("Font.ColorIndex", -4105)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt("Font.ColorIndex", v)
        End Set
    End Property
    Public Property Color As Object
        Get
            Return rng.GetFmt("Font.Color", 0)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt("Font.Color", v)
        End Set
    End Property
    Public Property Size As Object
        Get
            Return rng.GetFmt("Font.Size", 11)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt("Font.Size", v)
        End Set
    End Property
End Class

Public Class Interior
    Private ReadOnly rng As Range
    Friend Sub New(ByVal rng As Range)
        Me.rng = rng
    End Sub
    Public Property ColorIndex As Object
        Get
            Return rng.GetFmt("Interior.ColorIndex", -4142)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt("Interior.ColorIndex", v)
        End Set
    End Property
    Public Property Color As Object
        Get
            Return rng.GetFmt("Interior.Color", 16777215)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt("Interior.Color", v)
        End Set
    End Property
    Public Property Pattern As Object
        Get
            Return rng.GetFmt("Interior.Pattern", -4142)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt("Interior.Pattern", v)
        End Set
    End Property
End Class

Public Class Border
    Private ReadOnly rng As Range
    Private ReadOnly key As String
    Friend Sub New(ByVal rng As Range, ByVal index As String)
        Me.rng = rng
        ' Borders with no index keep their own "Border." keys, so setting Borders.LineStyle does
        ' not show through Borders(index). In Excel, a setting on the whole collection applies to
        ' each edge.
        key = "Border" & index & "."
    End Sub
    Public Property LineStyle As Object
        Get
            Return rng.GetFmt(key & "LineStyle", -4142)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt(key & "LineStyle", v)
        End Set
    End Property
    Public Property Weight As Object
        Get
            Return rng.GetFmt(key & "Weight", 2)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt(key & "Weight", v)
        End Set
    End Property
    Public Property ColorIndex As Object
        Get
            Return rng.GetFmt(key & "ColorIndex", -4105)
        End Get
        Set(ByVal v As Object)
            rng.SetFmt(key & "ColorIndex", v)
        End Set
    End Property
End Class
