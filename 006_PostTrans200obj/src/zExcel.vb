' Drives a running Excel instance through COM so that the rest of the program can read cells,
' write cells, format rows and columns, manage sheets and workbooks, and convert between column
' letters and numbers. ExcelInitialise or ExcelInitialise200 must run first, because they store
' the ActiveWindow and ExcelApp references that nearly every helper depends on. Most helpers look
' up the active sheet from ActiveWindow on each call. They do nothing when ActiveWindow is
' Nothing, and they release the sheet's COM reference when finished. Many formatting helpers
' Select a range and then act on ExcelApp.Selection, so calling them moves the user's selection.
' Several methods go through the excelHelper instance rather than through Me.
Imports System.Reflection

Partial Public Class zExcel
    ''' <summary>
    ''' Guards CreateExcelObject and CloseExcelObject, so GetObject runs only once until the object
    ''' is cleared again.
    ''' </summary>
    Private excelSetObj As Boolean
    ''' <summary>
    ''' Late-bound Excel application object, set only by CreateExcelObject. It is separate from the
    ''' typed ExcelApp reference that the other helpers use.
    ''' </summary>
    Public [Excel] As Object
    ''' <summary>
    ''' Window whose ActiveSheet most helpers read. Leaving it Nothing turns those helpers into
    ''' no-ops that return their default values.
    ''' </summary>
    Public ActiveWindow As Object = Nothing
    ''' <summary>
    ''' Typed application reference used for Selection, Range, Sheets, Workbooks and the application
    ''' settings.
    ''' </summary>
    Public ExcelApp As Excel._Application = Nothing
    Private init As Boolean = False
    ''' <summary>
    ''' Threshold of 300 that has two uses: a comment's text length in ActiveSheetSetCellCommentRef,
    ''' and an autofitted selection width in ActiveSheetColAutoFit.
    ''' </summary>
    Const ifColWidthIsOveX = 300 ' This is used is getting the length of the return string to work out the size of a comment.
    ''' <summary>
    ''' Column width that ActiveSheetColAutoFit applies when the autofitted width goes past
    ''' ifColWidthIsOveX.
    ''' </summary>
    Const thenSetToY = 40
    ''' <summary>
    ''' Mirrors the last state passed to ExcelSpeedScreenUpdating. It is not updated while
    ''' excelRunSlow is True.
    ''' </summary>
    Public screenUpdatingIsON As Boolean = True
#Region "EXCEL HELPER SECTION"

    ''' <summary>
    ''' Values passed straight to HorizontalAlignment and VerticalAlignment in
    ''' ActiveSheetSetCellJustification.
    ''' </summary>
    Enum justificationType
        xlRight = -4152
        xlCenter = -4108
        xlLeft = -4131
        xlBottom = -4107
        xltop = -4160
    End Enum
    ''' <summary>
    ''' Sort directions passed straight to Range.Sort by ActiveSheetSortRange.
    ''' </summary>
    Enum xlSortOrder
        xlAscending = 1
        xlDescending = 2
    End Enum

    ''' <summary>
    ''' Initialises only when ActiveWindow is still Nothing, so later calls keep the first window
    ''' and application. The function ends up True on both branches.
    ''' </summary>
    Public Function ExcelInitialise200(ActiveWindow_ As Object, XL As Excel._Application) As Boolean
        ' INITIALISE Excel object 
        If IsNothing(ActiveWindow) Then
            ExcelInitialise200 = False
            ' Sets a progress marker before the assignments, so a failure during initialisation
            ' leaves this text in LastErrorPosition2.
            LastErrorPosition2 = "initialiseExcel : Initialisation of Excel object, please reboot. "
            ActiveWindow = ActiveWindow_
            ExcelApp = XL
            ExcelInitialise200 = True
            init = True

        Else
            ExcelInitialise200 = True
        End If


    End Function
    ''' <summary>
    ''' Same as ExcelInitialise200, but takes the window from Addin.HostApplication.ActiveWindow
    ''' through late binding. The Addin object must expose that chain.
    ''' </summary>
    Public Function ExcelInitialise(Addin As Object, XL As Excel._Application) As Boolean
        ' INITIALISE Excel object 
        If IsNothing(ActiveWindow) Then
            ExcelInitialise = False
            LastErrorPosition2 = "initialiseExcel : Initialisation of Excel object, please reboot."
            ActiveWindow = Addin.HostApplication.ActiveWindow
            ExcelApp = XL
            ExcelInitialise = True
            init = True

        Else
            ExcelInitialise = True
        End If
    End Function
    ''' <summary>
    ''' Clearing ActiveWindow makes the ActiveWindow-based helpers no-ops, and it lets the next
    ''' ExcelInitialise call store a new window.
    ''' </summary>
    Public Sub ExcelRelease()
        LastErrorPosition2 = "releaseExcel"
        ActiveWindow = Nothing
    End Sub
    ''' <summary>
    ''' State is an Integer: 0 turns screen updating and automatic calculation off, and any other
    ''' value turns them on. Nothing changes while excelRunSlow is True.
    ''' </summary>
    Public Sub ExcelSpeedScreenUpdating(ByVal State As Integer)
        If excelRunSlow = False Then
            ExcelApp.Application.ScreenUpdating = CBool(State)
            ' Switches calculation together with screen updating, so turning updating off also
            ' puts Excel into manual calculation.
            excelHelper.ExcelSpeedCalculation(State)
            screenUpdatingIsON = CBool(State)
        End If

    End Sub
    Public Sub ExcelEnableAutoComplete(ByVal State As Boolean)
        ExcelApp.Application.EnableAutoComplete = State
    End Sub
    ''' <summary>
    ''' A nonzero State selects automatic calculation, and 0 selects manual.
    ''' </summary>
    Private Sub ExcelSpeedCalculation(ByVal State As Integer)
        If State Then
            ExcelApp.Application.Calculation = Global.Excel.XlCalculation.xlCalculationAutomatic
        Else
            ExcelApp.Application.Calculation = Global.Excel.XlCalculation.xlCalculationManual

        End If

    End Sub

    ''' <summary>
    ''' Copies one cell to the top of a target column, then AutoFills it down to pasteBotRow, so
    ''' relative references adjust row by row. For example, copying from row 2, column 3 into column
    ''' "E" rows 5 to 20 pastes at E5 and fills E5:E20.
    ''' </summary>
    Public Sub ActiveSheetCopyFormulaDownColoumn(ByVal copyFromRow As Long, ByVal copyFromCol As Long, ByVal pasteColLetter As String, ByVal pasteTopRow As Long, ByVal pasteBotRow As Long)

        Dim ws As Excel._Worksheet


        excelHelper.ActiveSheetSelectCellRef(copyFromRow, copyFromCol)
        ' CutCopyMode is set before the copy and again after the paste.
        excelHelper.ExcelApp.CutCopyMode = CType(-1, Excel.XlCutCopyMode)
        excelHelper.ExcelApp.Selection.Copy()
        excelHelper.ExcelApp.Range(pasteColLetter & pasteTopRow).Select()

        excelHelper.ExcelApp.ActiveSheet.Paste()
        excelHelper.ExcelApp.CutCopyMode = CType(-1, Excel.XlCutCopyMode)


        ' The AutoFill uses the sheet from excelHelper.ActiveWindow, so that window must show the
        ' sheet the paste went to.
        ws = CType(excelHelper.ActiveWindow, Excel.Window).ActiveSheet
        With ws
            ' AutoFill extends the content of the pasted top cell over the whole target range,
            ' which includes the top cell itself.
            Call .Range(pasteColLetter & pasteTopRow).AutoFill(.Range(pasteColLetter & pasteTopRow & ":" & pasteColLetter & pasteBotRow))
        End With
        System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)


    End Sub
    ''' <summary>
    ''' Copies and pastes a single cell through the clipboard. The target column number becomes a
    ''' letter through FuncGetColumnLetterFromNumber, so columns above 468 produce an empty
    ''' reference.
    ''' </summary>
    Public Sub ActiveSheetCopyFormulaToCell(ByVal copyFromRow As Long, ByVal copyFromCol As Long, ByVal copyToRow As Long, ByVal copyToCol As Long)

        excelHelper.ActiveSheetSelectCellRef(copyFromRow, copyFromCol)
        excelHelper.ExcelApp.CutCopyMode = CType(-1, Excel.XlCutCopyMode)
        excelHelper.ExcelApp.Selection.Copy()
        excelHelper.ExcelApp.Range(FuncGetColumnLetterFromNumber(copyToCol) & copyToRow).Select()
        excelHelper.ExcelApp.ActiveSheet.Paste()
        excelHelper.ExcelApp.CutCopyMode = CType(-1, Excel.XlCutCopyMode)

    End Sub

    ''' <summary>
    ''' Returns "" when there is no window or no active sheet. Row and column are 1-based sheet
    ''' coordinates taken from ws.Cells.
    ''' </summary>
    Public Function ActiveSheetGetCellFormulaByRef(ByVal r As Long, ByVal c As Long) As String
        Dim ws As Excel._Worksheet
        Dim cells As Excel.Range


        ActiveSheetGetCellFormulaByRef = ""
        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                cells = ws.Cells
                ActiveSheetGetCellFormulaByRef = TryCast(cells(r, c), Excel.Range).Formula
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cells)

            End If
        End If


    End Function
    ''' <summary>
    ''' Range is any A1-style reference string that the sheet's default member accepts, for example
    ''' "B7".
    ''' </summary>
    Public Function ActiveSheetGetCellFormulaByRange(ByVal Range As String) As String

        Dim sSheet As Excel._Worksheet

        ActiveSheetGetCellFormulaByRange = ""
        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sSheet IsNot Nothing Then
                ActiveSheetGetCellFormulaByRange = sSheet(Range).Formula
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)

            End If
        End If

    End Function
    ''' <summary>
    ''' True only when the formula text starts with "=". A constant cell returns its value as
    ''' Formula, so it gives False, and so does an empty cell.
    ''' </summary>
    Public Function ActiveSheetGetCellContainsFormulaByRange(ByVal Range As String) As Boolean
        ActiveSheetGetCellContainsFormulaByRange = False
        If Left(ActiveSheetGetCellFormulaByRange(Range), 1) = "=" Then
            ActiveSheetGetCellContainsFormulaByRange = True
        End If

    End Function
    ''' <summary>
    ''' Returns the cell's displayed Text, which follows the cell's number format, and not its
    ''' underlying value.
    ''' </summary>
    Public Function ActiveSheetGetCellTextByRef(ByVal r As Long, ByVal c As Long) As String
        Dim ws As Excel._Worksheet
        Dim cells As Excel.Range


        ActiveSheetGetCellTextByRef = ""
        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                cells = ws.Cells
                ActiveSheetGetCellTextByRef = TryCast(cells(r, c), Excel.Range).Text
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cells)
            End If
        End If

    End Function
    ''' <summary>
    ''' The displayed text is converted to Double implicitly. With On Error Resume Next, text that
    ''' cannot convert, such as "" or a word, leaves the result at 0.
    ''' </summary>
    Public Function ActiveSheetGetCellTextByRefNumber(ByVal r As Long, ByVal c As Long) As Double
        Dim ws As Excel._Worksheet
        Dim cells As Excel.Range

        On Error Resume Next
        ActiveSheetGetCellTextByRefNumber = 0

        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                cells = ws.Cells
                ActiveSheetGetCellTextByRefNumber = TryCast(cells(r, c), Excel.Range).Text
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cells)

            End If
        End If

    End Function
    ''' <summary>
    ''' UsedRange.Rows.Count gives the number of used rows. It equals the last used row only when
    ''' the used range starts at row 1.
    ''' </summary>
    Public Function ActiveSheetGetLastRow() As Long
        Dim ws As Excel._Worksheet
        Dim rng As Excel.Range

        ActiveSheetGetLastRow = 0
        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                rng = ws.UsedRange
                ActiveSheetGetLastRow = rng.Rows.Count
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)
            End If
        End If

    End Function
    ''' <summary>
    ''' Starts from the used range's last row in the given column, calls End and returns the
    ''' absolute Row of the cell it reaches. The column number is passed to Cells as a letter.
    ''' </summary>
    Public Function ActiveSheetGetLastRowInColumn(ByVal ColNumber As Long) As Long
        Dim ws As Excel._Worksheet
        Dim rng As Excel.Range


        ActiveSheetGetLastRowInColumn = 0
        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                rng = ws.UsedRange

                ActiveSheetGetLastRowInColumn = rng.Cells(rng.Rows.Count, FuncGetColumnLetterFromNumber(ColNumber)).End(-4162).Row
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
            End If
        End If

    End Function
    ''' <summary>
    ''' Walks down from StartRow and stops after EmptyCount + 1 consecutive empty cells, so short
    ''' gaps do not end the scan. rng(r, c) is relative to the used range's top-left cell.
    ''' </summary>
    Public Function ActiveSheetGetLastRowInColumnLoop(ByVal ColNumber As Long, Optional ByVal StartRow As Long = 1, Optional ByVal EmptyCount As Long = 5) As Long
        Dim ws As Excel._Worksheet
        Dim rng As Excel.Range
        Dim r As Long
        Dim e As Long
        Dim s As String

        ActiveSheetGetLastRowInColumnLoop = 0
        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                rng = ws.UsedRange

                r = StartRow
                e = 0
                s = ""
                While e <= EmptyCount
                    s = TryCast(rng(r, ColNumber), Excel.Range).Text
                    If s = "" Then
                        e = e + 1
                    Else
                        e = 0
                    End If
                    r = r + 1
                End While
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)

                ' For example, with StartRow 1, EmptyCount 5 and text in rows 1 to 3: rows 4 to 9
                ' are empty, so e reaches 6 and r reaches 10. The result is 10 - 6 = 4, one past
                ' the last filled row. A column empty from StartRow onward returns StartRow.
                ActiveSheetGetLastRowInColumnLoop = r - e
            End If
        End If

    End Function
    ''' <summary>
    ''' Finds the run of consecutive rows around currentRow whose column value equals valueToScan.
    ''' TopRow receives the highest row number in the run and BottomRow the lowest. Cell lookups are
    ''' relative to the used range. Returns True only when both ends are nonzero.
    ''' </summary>
    Public Function ActiveSheetGetCol4TopAndBottomWithSameValue(ByVal ColNumberToScan As Long, ByVal valueToScan As String, ByVal currentRow As Long, ByRef TopRow As Long, ByRef BottomRow As Long, Optional ByVal extractCodeFlg As Boolean = True) As Boolean
        Dim ws As Excel._Worksheet
        Dim rng As Excel.Range
        Dim r As Long
        Dim v As String


        ActiveSheetGetCol4TopAndBottomWithSameValue = False
        ' An empty valueToScan returns False at once, and TopRow and BottomRow are left untouched.
        If valueToScan = "" Then
            Exit Function
        End If
        TopRow = 0
        BottomRow = 0

        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                rng = ws.UsedRange

                r = currentRow
                v = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                ' With extractCodeFlg, each cell's text first goes through Tools.Text.ExtractCode
                ' with a comma argument before the comparison, and the same happens inside both
                ' loops.
                If extractCodeFlg = True Then v = Tools.Text.ExtractCode(v, False, ",")
                While v = valueToScan
                    r = r + 1
                    v = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                    If extractCodeFlg = True Then v = Tools.Text.ExtractCode(v, False, ",")
                End While
                ' For example, if rows 5 to 8 hold the value and currentRow is 6, r stops at 9 and
                ' TopRow becomes 8. If currentRow does not match, r never moves and TopRow stays
                ' 0.
                If r <> currentRow Then TopRow = r - 1

                r = currentRow
                v = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                If extractCodeFlg = True Then v = Tools.Text.ExtractCode(v, False, ",")
                ' The upward walk stops at the first non-matching row or at row 1, whichever comes
                ' first.
                While Not ((v <> valueToScan) Or (r = 1))
                    r = r - 1
                    v = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                    If extractCodeFlg = True Then v = Tools.Text.ExtractCode(v, False, ",")
                End While
                ' Continuing the example, r stops at 4, which does not match, so BottomRow is 5.
                ' If row 1 still matches, BottomRow is 1. When currentRow is 1, this loop never
                ' moves, so BottomRow stays 0 and the function returns False.
                If r <> currentRow Then BottomRow = If(v = valueToScan, r, r + 1)

                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)

                If TopRow <> 0 And BottomRow <> 0 Then
                    ActiveSheetGetCol4TopAndBottomWithSameValue = True
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Walks upward from currentRow until it finds a non-empty value or passes TopRow, and returns
    ''' that value in valueFound. TopRow is only read.
    ''' </summary>
    Public Function ActiveSheetGetValueFromColumnAndLookAbove(ByVal ColNumberToScan As Long, ByRef valueFound As String, ByVal currentRow As Long, ByRef TopRow As Long, Optional ByVal extractCodeFlg As Boolean = True) As Boolean
        Dim ws As Excel._Worksheet
        Dim rng As Excel.Range
        Dim r As Long

        ActiveSheetGetValueFromColumnAndLookAbove = False
        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                rng = ws.UsedRange

                r = currentRow
                valueFound = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                If extractCodeFlg = True Then valueFound = Tools.Text.ExtractCode(valueFound, False, ",")
                ' The test runs before the step, so the loop can read one row above TopRow. For
                ' example, with currentRow 10, TopRow 8 and rows 7 to 10 empty, it reads rows 10,
                ' 9, 8 and 7, then stops with valueFound empty.
                While valueFound = "" And r >= TopRow
                    r = r - 1
                    valueFound = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                    ' Inside the loop, ExtractCode runs only when the text contains a comma, while
                    ' the first read at currentRow runs it whenever extractCodeFlg is True.
                    If extractCodeFlg = True And valueFound.Contains(",") Then valueFound = Tools.Text.ExtractCode(valueFound, False, ",")
                End While
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)

                If valueFound <> "" Then
                    ActiveSheetGetValueFromColumnAndLookAbove = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same upward search as ActiveSheetGetValueFromColumnAndLookAbove, and it also reports in
    ''' foundinRow the row where the walk ended.
    ''' </summary>
    Public Function ActiveSheetGetValueFromColumnAndLookAboveAndReturnRow(ByVal ColNumberToScan As Long, ByRef valueFound As String, ByVal currentRow As Long, ByRef TopRow As Long, ByRef foundinRow As Long, Optional ByVal extractCodeFlg As Boolean = True) As Boolean
        Dim ws As Excel._Worksheet
        Dim rng As Excel.Range
        Dim r As Long

        ActiveSheetGetValueFromColumnAndLookAboveAndReturnRow = False
        ' foundinRow is set only inside the upward loop and only when extractCodeFlg is True, so a
        ' value found on currentRow itself leaves it at 0.
        foundinRow = 0
        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                rng = ws.UsedRange

                r = currentRow
                valueFound = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                If extractCodeFlg = True Then valueFound = Tools.Text.ExtractCode(valueFound, False, ",")
                While valueFound = "" And r >= TopRow
                    r = r - 1
                    valueFound = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                    If extractCodeFlg = True Then
                        foundinRow = r
                        valueFound = Tools.Text.ExtractCode(valueFound, False, ",")
                    End If
                End While
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)

                If valueFound <> "" Then
                    ActiveSheetGetValueFromColumnAndLookAboveAndReturnRow = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same run search as ActiveSheetGetCol4TopAndBottomWithSameValue, but a row matches only when
    ''' both columns equal their values, and no ExtractCode step is applied.
    ''' </summary>
    Public Function ActiveSheetGetCol4TopAndBottomWithSameValueIn2Columns(ByVal ColNumberToScan As Long, ByVal valueToScan As String, ByVal ColNumberToScan2 As Long, ByVal valueToScan2 As String, ByVal currentRow As Long, ByRef TopRow As Long, ByRef BottomRow As Long) As Boolean
        Dim ws As Excel._Worksheet
        Dim rng As Excel.Range
        Dim r As Long
        Dim v As String
        Dim v2 As String


        ActiveSheetGetCol4TopAndBottomWithSameValueIn2Columns = False
        If valueToScan = "" Then
            Exit Function
        End If

        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                rng = ws.UsedRange

                r = currentRow
                v = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                v2 = TryCast(rng(r, ColNumberToScan2), Excel.Range).Text
                While Not ((v <> valueToScan) Or (v2 <> valueToScan2))
                    r = r + 1
                    v = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                    v2 = TryCast(rng(r, ColNumberToScan2), Excel.Range).Text
                End While
                If r <> currentRow Then TopRow = r - 1

                r = currentRow
                v = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                v2 = TryCast(rng(r, ColNumberToScan2), Excel.Range).Text
                While Not ((v <> valueToScan) Or (v2 <> valueToScan2) Or (r = 1))
                    r = r - 1
                    v = TryCast(rng(r, ColNumberToScan), Excel.Range).Text
                    v2 = TryCast(rng(r, ColNumberToScan2), Excel.Range).Text
                End While
                ' BottomRow is the row where the upward walk stopped if that row still matches on
                ' both columns, which happens at row 1; otherwise it is the row below.
                If r <> currentRow Then BottomRow = If(v = valueToScan And v2 = valueToScan2, r, r + 1)

                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)

                If TopRow <> 0 And BottomRow <> 0 Then
                    ActiveSheetGetCol4TopAndBottomWithSameValueIn2Columns = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The result is untyped: a column count, or a letter string when ReturnAsLetter is True. The
    ''' count covers the used range's width, so it equals the last column only when the used range
    ''' starts at column A.
    ''' </summary>
    Public Function ActiveSheetGetLastCol(Optional ByVal ReturnAsLetter As Boolean = False)
        Dim ws As Excel._Worksheet
        Dim rng As Excel.Range

        ActiveSheetGetLastCol = 0
        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                rng = ws.UsedRange
                ActiveSheetGetLastCol = rng.Columns.Count

                If ReturnAsLetter = True Then ActiveSheetGetLastCol = FuncGetColumnLetterFromNumber(ActiveSheetGetLastCol)

                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)
            End If
        End If
    End Function

    ''' <summary>
    ''' Untyped counterpart of the formula reader that returns the displayed Text of an A1-style
    ''' reference.
    ''' </summary>
    Public Function ActiveSheetGetCellTextByRange(ByVal Range As String)
        Dim sSheet As Excel._Worksheet


        ActiveSheetGetCellTextByRange = ""
        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sSheet IsNot Nothing Then
                ActiveSheetGetCellTextByRange = sSheet(Range).Text
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)

            End If
        End If


    End Function

    ''' <summary>
    ''' GetObject with an empty path attaches to an Excel instance that is already running. It
    ''' raises if none is running, and then excelSetObj stays False.
    ''' </summary>
    Public Sub CreateExcelObject()
        If excelSetObj = False Then

            [Excel] = GetObject(, "Excel.Application")
            excelSetObj = True
        End If
    End Sub
    Public Sub CloseExcelObject()
        If excelSetObj = True Then
            [Excel] = Nothing
            excelSetObj = False
        End If
    End Sub

    ''' <summary>
    ''' The sheet is looked up by name through Application.Sheets, so it comes from the active
    ''' workbook, and an unknown name raises instead of returning Nothing.
    ''' </summary>
    Public Function WorkBookGetCellTextRange(ByVal SheetName As String, ByVal Range As String)
        Dim sSheet As Excel._Worksheet


        WorkBookGetCellTextRange = ""
        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).Application.Sheets(SheetName)
            If sSheet IsNot Nothing Then
                WorkBookGetCellTextRange = sSheet(Range).Text
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)

            End If
        End If
    End Function
    ''' <summary>
    ''' Writes through Value, so a string that starts with "=" is stored as a formula.
    ''' </summary>
    Public Sub WorkBookSetCellTextByRange(ByVal SheetName As String, ByVal Range As String, ByVal value As Object)
        Dim sSheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).Application.Sheets(SheetName)
            If sSheet IsNot Nothing Then
                sSheet(Range).Value = value
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)

            End If
        End If

    End Sub
    ''' <summary>
    ''' Any failure, such as a bad reference or a protected sheet, is caught and ignored.
    ''' </summary>
    Public Sub WorkBookSetCellFormatNumber(ByVal SheetName As String, ByVal ref As String, Optional ByVal NumberFormat As String = "#,##0.00")
        Dim sSheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).Application.Sheets(SheetName)
            If sSheet IsNot Nothing Then
                Try
                    sSheet(ref).NumberFormat = NumberFormat
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)

                Catch ex As Exception

                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' x is the row and y is the column, in that order, as Cells(row, column) expects.
    ''' </summary>
    Public Sub WorkBookSetCellTextByRef(ByVal SheetName As String, ByVal x As Long, ByVal y As Long, ByVal value As Object)
        Dim sSheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).Application.Sheets(SheetName)
            If sSheet IsNot Nothing Then
                sSheet.Cells(x, y).Value = value
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)

            End If
        End If

    End Sub
    ''' <summary>
    ''' True whenever ActiveGetCellAddress completes without raising. With ActiveWindow Nothing it
    ''' returns "" without raising, so the result is also True.
    ''' </summary>
    Public Function WorkbookIsASheetOpen() As Boolean
        Dim cellAddress As String
        WorkbookIsASheetOpen = False
        Try
            cellAddress = excelHelper.ActiveGetCellAddress
            WorkbookIsASheetOpen = True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' On Error Resume Next covers a cell that has no comment: reading Text from a missing Comment
    ''' raises, and the result stays "".
    ''' </summary>
    Public Function ActiveSheetGetCellCommentRef(ByVal r As Long, ByVal c As Long) As String


        ActiveSheetGetCellCommentRef = ""
        On Error Resume Next
        If ActiveWindow IsNot Nothing Then
            Dim sheet As Excel._Worksheet
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                Dim cells As Excel.Range
                cells = sheet.Cells
                ActiveSheetGetCellCommentRef = TryCast(cells(r, c), Excel.Range).Comment.Text()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cells)

            End If
        End If
    End Function
    ''' <summary>
    ''' Selects the cell before clearing its comments, so the selection moves. Errors are caught and
    ''' ignored.
    ''' </summary>
    Public Sub ActiveSheetClearCellCommentRef(ByVal r As Long, ByVal c As Long)
        Dim sheet As Excel._Worksheet

        Try
            If ActiveWindow IsNot Nothing Then
                sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
                If sheet IsNot Nothing Then
                    sheet.Cells(r, c).Select()
                    sheet.Cells(r, c).ClearComments()

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)

                End If

            End If
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Replaces any existing comment, sets its text, and, unless KeepSmall is set, scales the
    ''' comment box by text length.
    ''' </summary>
    Public Sub ActiveSheetSetCellCommentRef(ByVal r As Long, ByVal c As Long, ByVal Value As Object, Optional ByVal KeepSmall As Boolean = False)
        Dim sheet As Excel._Worksheet
        Dim comment As Object

        Try
            If ActiveWindow IsNot Nothing Then
                sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
                If sheet IsNot Nothing Then
                    sheet.Cells(r, c).Select()
                    sheet.Cells(r, c).ClearComments()
                    sheet.Cells(r, c).AddComment()

                    comment = sheet.Cells(r, c).Comment
                    comment.Text(Value)
                    If KeepSmall Then

                    Else
                        ' Length over 300 scales width and height by 2.8. Over 150 scales by 2.23
                        ' wide and 2 high. Anything shorter scales by 2.8 wide and 1.4 high. For
                        ' example, a 200-character note gets 2.23 by 2.
                        If Len(Value) > ifColWidthIsOveX Then
                            comment.Shape.ScaleWidth(2.8, False, 0)
                            comment.Shape.ScaleHeight(2.8, False, 0)
                        Else
                            If Len(Value) > 150 Then
                                comment.Shape.ScaleWidth(2.23, False, 0)
                                comment.Shape.ScaleHeight(2, False, 0)
                            Else
                                comment.Shape.ScaleWidth(2.8, False, 0)
                                comment.Shape.ScaleHeight(1.4, False, 0)
                            End If
                        End If
                    End If
                    comment = Nothing
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)

                End If

            End If
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Builds a column span such as "C:F" from two numbers, selects it and autofits the selection.
    ''' Errors are caught and ignored.
    ''' </summary>
    Public Sub ActiveSheetColsAutoFit(ByVal ColStart As Long, ByVal ColEnd As Long)
        Dim ws As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                Try
                    ws.Columns(FuncGetColumnLetterFromNumber(ColStart) & ":" & FuncGetColumnLetterFromNumber(ColEnd)).Select()
                    ExcelApp.Selection.Columns.AutoFit()

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)

                Catch ex As Exception

                End Try
            End If
        End If


    End Sub
    ''' <summary>
    ''' Sets ShrinkToFit on a single whole column, selected as "X:X" for that column's letter.
    ''' </summary>
    Public Sub ActiveSheetColsFormatShrinkToFit(ByVal Column As Long)
        Dim ws As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                Try
                    ws.Columns(FuncGetColumnLetterFromNumber(Column) & ":" & FuncGetColumnLetterFromNumber(Column)).Select()
                    ExcelApp.Selection.ShrinkToFit = True
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)

                Catch ex As Exception

                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Applies a number format to one whole column. The default "#,##0.00" gives thousands
    ''' separators and two decimals.
    ''' </summary>
    Public Sub ActiveSheetColsFormatNumber(ByVal Column As Long, Optional ByVal NumberFormat As String = "#,##0.00")
        Dim ws As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                Try
                    ws.Columns(FuncGetColumnLetterFromNumber(Column) & ":" & FuncGetColumnLetterFromNumber(Column)).Select()
                    ExcelApp.Selection.NumberFormat = NumberFormat

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)

                Catch ex As Exception

                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Selects the whole column and sets HorizontalAlignment to the same value as
    ''' justificationType.xlRight.
    ''' </summary>
    Public Sub ActiveSheetColsRightJustify(ByVal Column As Long)
        Dim ws As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                Try
                    ws.Columns(FuncGetColumnLetterFromNumber(Column) & ":" & FuncGetColumnLetterFromNumber(Column)).Select()
                    With ExcelApp.Selection
                        .HorizontalAlignment = -4152
                    End With
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)

                Catch ex As Exception

                End Try
            End If
        End If


    End Sub

    ''' <summary>
    ''' Formats any A1-style reference, selecting it first, which moves the selection.
    ''' </summary>
    Public Sub ActiveSheetCellFormatNumber(ByVal ref As String, Optional ByVal NumberFormat As String = "#,##0.00")
        Dim ws As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                Try
                    ws(ref).Select()
                    ExcelApp.Selection.NumberFormat = NumberFormat

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)

                Catch ex As Exception

                End Try
            End If
        End If


    End Sub
    ''' <summary>
    ''' Overload that limits the format to rows RowFrom to RowTo of one column. For example, column
    ''' 3 with rows 2 to 10 selects "C2:C10".
    ''' </summary>
    Public Sub ActiveSheetColsFormatNumber(ByVal Column As Long, ByVal RowFrom As Long, ByVal RowTo As Long, Optional ByVal NumberFormat As String = "#,##0.00")
        Dim ws As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                Try
                    ws(FuncGetColumnLetterFromNumber(Column) & RowFrom & ":" & FuncGetColumnLetterFromNumber(Column) & RowTo).Select()
                    ExcelApp.Selection.NumberFormat = NumberFormat
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)

                Catch ex As Exception

                End Try
            End If
        End If


    End Sub
    ''' <summary>
    ''' Formats a single cell given as row and column, selecting it first.
    ''' </summary>
    Public Sub ActiveSheetSetCellNumberFormat(ByVal r As Long, ByVal c As Long, Optional ByVal NumberFormat As String = "#,##0.00")
        Dim ws As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If ws IsNot Nothing Then
                Try
                    ws.Cells(r, c).Select()
                    ExcelApp.Selection.NumberFormat = NumberFormat

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)

                Catch ex As Exception

                End Try
            End If
        End If


    End Sub

    ''' <summary>
    ''' ColumnWidth is in character units, and the sheet's default member receives a column span
    ''' such as "D:D".
    ''' </summary>
    Public Sub ActiveSheetColSetWidth(ByVal ColLetter As String, ByVal width As Long)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                Try
                    sheet(ColLetter & ":" & ColLetter).ColumnWidth = width

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)

                Catch ex As Exception

                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Autofits a column but caps very wide results. If the autofitted selection is wider than 300
    ''' points, ColumnWidth is set to 40 characters instead.
    ''' </summary>
    Public Sub ActiveSheetColAutoFit(ByVal ColLetter As String)
        Dim sheet As Excel._Worksheet
        Dim colwidth As Long

        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                Try
                    sheet.Columns(ColLetter & ":" & ColLetter).Select()
                    ExcelApp.Selection.Columns.AutoFit()
                    colwidth = ExcelApp.Selection.width
                    If colwidth > ifColWidthIsOveX Then
                        sheet(ColLetter & ":" & ColLetter).ColumnWidth = thenSetToY
                    End If
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)

                Catch ex As Exception

                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Fills rows rowFrom to RowTo with a solid pattern using palette index 15.
    ''' </summary>
    Public Sub ActiveSheetRowsMakeColour(ByVal rowFrom As Long, ByVal RowTo As Long)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                Try
                    sheet.Rows(rowFrom & ":" & RowTo).Select()
                    With ExcelApp.Selection.Interior
                        .ColorIndex = 15
                        .Pattern = 1 'xlSolid
                    End With

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
                Catch ex As Exception

                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets the font colour of one whole row by palette index.
    ''' </summary>
    Public Sub ActiveSheetRowForegroundColour(ByVal row As Long, ByVal ColorIndex As Long)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                Try
                    sheet.Rows(row & ":" & row).Select()
                    With ExcelApp.Selection
                        .Font.colorindex = ColorIndex
                    End With
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
                Catch ex As Exception

                End Try
            End If
        End If


    End Sub
    ''' <summary>
    ''' Fills one whole row with a solid pattern. The default palette index is 40.
    ''' </summary>
    Public Sub ActiveSheetRowBackgroundColour(ByVal row As Long, Optional ByVal ColorIndex As Long = 40)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                Try
                    sheet.Rows(row & ":" & row).Select()
                    With ExcelApp.Selection.Interior
                        .colorindex = ColorIndex
                        .Pattern = 1 ' xlSolid
                    End With
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
                Catch ex As Exception

                End Try
            End If
        End If

    End Sub


    ''' <summary>
    ''' The "@" format makes the rows treat new entries as text. Cells that already hold values keep
    ''' them.
    ''' </summary>
    Public Sub ActiveSheetRowFormatText(ByVal RowStart As Long, ByVal RowEnd As Long)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then

                sheet.Rows(RowStart & ":" & RowEnd).Select()
                ExcelApp.Selection.NumberFormat = "@"

                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Collapses the sheet's outline to level 1, so only the top-level groups stay visible.
    ''' </summary>
    Public Sub ActiveSheetRowGroupRollUpAll()
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                sheet.Outline.ShowLevels(1)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Groups or ungroups through ExcelApp.Rows, which refers to the application's active sheet.
    ''' Errors, such as ungrouping rows that are not grouped, are suppressed.
    ''' </summary>
    Public Sub ActiveSheetRowGroup(ByVal RowStart As Long, ByVal RowEnd As Long, ByVal Group As Boolean)
        Dim sheet As Excel._Worksheet


        On Error Resume Next
        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then

                If Group = True Then
                    ExcelApp.Rows(RowStart & ":" & RowEnd).Rows.Group()
                Else
                    ExcelApp.Rows(RowStart & ":" & RowEnd).Rows.Ungroup()
                End If

                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If


    End Sub
    ''' <summary>
    ''' ToRow of 0 means the single row Row. With valuesOnly, only the cells that SpecialCells
    ''' returns are cleared, and On Error Resume Next absorbs the error SpecialCells raises when no
    ''' such cells exist.
    ''' </summary>
    Public Sub ActiveSheetRowClearContents(ByVal Row As Long, Optional ByVal ToRow As Long = 0, Optional ByVal valuesOnly As Boolean = True)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then


                If ToRow <> 0 Then
                    sheet.Rows(Row & ":" & ToRow).Select()
                Else
                    sheet.Rows(Row & ":" & Row).Select()
                End If

                If valuesOnly Then
                    On Error Resume Next
                    ExcelApp.Selection.SpecialCells(2).ClearContents()
                Else
                    ExcelApp.Selection.ClearContents()
                End If

                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If


    End Sub

    ''' <summary>
    ''' ToRow of 0 deletes the single row Row. Deleting shifts the rows below up, so row numbers the
    ''' caller holds for later rows change.
    ''' </summary>
    Public Sub ActiveSheetRowDelete(ByVal Row As Long, Optional ByVal ToRow As Long = 0)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then

                If ToRow <> 0 Then
                    sheet.Rows(Row & ":" & ToRow).Select()
                Else
                    sheet.Rows(Row & ":" & Row).Select()
                End If

                ExcelApp.Selection.Delete(-4162)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Draws a thin top edge and a medium bottom edge across the heading row and clears the other
    ''' listed borders.
    ''' </summary>
    Public Sub ActiveSheetSetRowBorderForHeadings(ByVal row As Long, ByVal AndFreezePains As Boolean)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then

                sheet.Rows(row & ":" & row).Select()
                With ExcelApp.Selection.Borders(2)
                    .LineStyle = -4142 ' xlLineStyleNone
                End With
                With ExcelApp.Selection.Borders(6) '7 is xlEdgeLeft, 8 is xlEdgetop,  9 is xlEdgeBottom , 10 is xlEdgeRight ,  11 is xlInsideVertical, 12 is xlInsideHorizontal
                    .LineStyle = -4142 ' xlLineStyleNone
                End With
                With ExcelApp.Selection.Borders(7) '7 is xlEdgeLeft, 8 is xlEdgetop,  9 is xlEdgeBottom , 10 is xlEdgeRight ,  11 is xlInsideVertical, 12 is xlInsideHorizontal
                    .LineStyle = -4142 ' xlLineStyleNone
                End With
                With ExcelApp.Selection.Borders(8) '7 is xlEdgeLeft, 8 is xlEdgetop,  9 is xlEdgeBottom , 10 is xlEdgeRight ,  11 is xlInsideVertical, 12 is xlInsideHorizontal
                    .LineStyle = 1 ' xlContinuous
                    .Weight = 2 ' xlThin
                    .ColorIndex = -4105
                End With
                With ExcelApp.Selection.Borders(9) '7 is xlEdgeLeft, 8 is xlEdgetop,  9 is xlEdgeBottom , 10 is xlEdgeRight ,  11 is xlInsideVertical, 12 is xlInsideHorizontal
                    .LineStyle = 1 ' xlContinuous
                    .Weight = -4138 ' xlMedium
                    .ColorIndex = -4105
                End With
                With ExcelApp.Selection.Borders(10) '7 is xlEdgeLeft, 8 is xlEdgetop,  9 is xlEdgeBottom , 10 is xlEdgeRight ,  11 is xlInsideVertical, 12 is xlInsideHorizontal
                    .LineStyle = -4142 ' xlLineStyleNone
                End With
                With ExcelApp.Selection.Borders(11) '7 is xlEdgeLeft, 8 is xlEdgetop,  9 is xlEdgeBottom , 10 is xlEdgeRight ,  11 is xlInsideVertical, 12 is xlInsideHorizontal
                    .LineStyle = -4142 ' xlLineStyleNone
                End With
                ' Freezing panes splits above the active cell, so selecting the row below the
                ' heading keeps rows 1 to row fixed while scrolling. This goes through the
                ' late-bound ActiveWindow.
                If AndFreezePains = True Then
                    sheet.Rows(CStr(row + 1) & ":" & CStr(row + 1)).Select()
                    ActiveWindow.FreezePanes = True
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If


    End Sub
    ''' <summary>
    ''' ToRow of 0 affects only Row. Bold is set directly on the rows without changing the
    ''' selection.
    ''' </summary>
    Public Sub ActiveSheetRowBold(ByVal Row As Long, Optional ByVal setBold As Boolean = True, Optional ByVal ToRow As Long = 0)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                If ToRow = 0 Then
                    sheet.Rows(Row & ":" & Row).Font.Bold = setBold
                Else
                    sheet.Rows(Row & ":" & ToRow).Font.Bold = setBold

                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Gives the referenced cells a solid fill with palette index ColourWhite, 0 by default, and
    ''' selects them first.
    ''' </summary>
    Public Sub ActiveSheetCellWhite(ByVal ref As String, Optional ByVal setBold As Boolean = True, Optional ByVal ColourWhite As Long = 0)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                sheet(ref).Select()
                With ExcelApp.Selection.Interior
                    .colorindex = ColourWhite
                    .Pattern = 1 ' xlSolid
                End With
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Overload by A1 reference; the row and column overload below does the same for one cell.
    ''' </summary>
    Public Sub ActiveSheetCellBold(ByVal ref As String, Optional ByVal setBold As Boolean = True)
        Dim sheet As Excel._Worksheet

        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                sheet(ref).Select()
                ExcelApp.Selection.Font.Bold = setBold

                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If


    End Sub
    Public Sub ActiveSheetCellBold(ByVal r As Long, ByVal c As Long, Optional ByVal setBold As Boolean = True)
        Dim sheet As Excel._Worksheet

        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                sheet.Cells(r, c).Select()
                ExcelApp.Selection.Font.Bold = setBold
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)

            End If
        End If


    End Sub
    ''' <summary>
    ''' Assigns through Value, so a formula string starting with "=" is entered as a formula. Row
    ''' and column are 1-based.
    ''' </summary>
    Public Sub ActiveSheetSetCellFormulaRef(ByVal r As Long, ByVal c As Long, ByVal formula As String)
        Dim sSheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sSheet IsNot Nothing Then
                sSheet.Cells(r, c).Value = formula
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Assigns through Formula to an A1-style reference, which can cover more than one cell.
    ''' </summary>
    Public Sub ActiveSheetSetCellTFormulaRange(ByVal Range As String, ByVal formula As String)
        Dim sSheet As Excel._Worksheet

        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sSheet IsNot Nothing Then
                sSheet(Range).Formula = formula
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)

            End If
        End If


    End Sub
    ''' <summary>
    ''' On Error Resume Next lets a write to a protected or invalid cell pass without raising.
    ''' </summary>
    Public Sub ActiveSheetSetCellTextRef(ByVal r As Long, ByVal c As Long, ByVal Value As Object)
        Dim sSheet As Excel._Worksheet

        On Error Resume Next
        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sSheet IsNot Nothing Then
                sSheet.Cells(r, c).Value = Value
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)

            End If
        End If


    End Sub
    ''' <summary>
    ''' Has no error trap, so failures such as a locked cell reach the caller. FuncIsSheetLocked
    ''' relies on that.
    ''' </summary>
    Public Sub ActiveSheetSetCellTextRange(ByVal Range As String, ByVal Value As Object)
        Dim sSheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sSheet IsNot Nothing Then
                sSheet(Range).Value = Value
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)

            End If
        End If


    End Sub
    ''' <summary>
    ''' Sets both alignments and resets wrap, orientation, indent, shrink and merge, so any earlier
    ''' merge or wrap on the range is removed.
    ''' </summary>
    Public Sub ActiveSheetSetCellJustification(ByVal Range As String, ByVal horizontalAlighnment As justificationType, Optional ByVal verticalAlighnment As justificationType = justificationType.xlBottom)
        Dim sSheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sSheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sSheet IsNot Nothing Then
                sSheet(Range).Select()
                With ExcelApp.Selection
                    .HorizontalAlignment = horizontalAlighnment
                    .VerticalAlignment = verticalAlighnment
                    .WrapText = False
                    .Orientation = 0
                    .AddIndent = False
                    .IndentLevel = 0
                    .ShrinkToFit = False
                    .MergeCells = False
                End With
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSheet)
            End If
        End If


    End Sub
    ''' <summary>
    ''' r and c are left unchanged when there is no window or no active cell.
    ''' </summary>
    Public Sub ActiveGetCellAddressRef(ByRef r As Long, ByRef c As Long)
        Dim cell As Excel.Range


        If ActiveWindow IsNot Nothing Then
            cell = CType(ActiveWindow, Excel.Window).ActiveCell
            If Not cell Is Nothing Then
                r = cell.Row
                c = cell.Column
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cell)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Returns the active cell's relative A1 address without dollar signs, for example "B3", or ""
    ''' when there is no window.
    ''' </summary>
    Public Function ActiveGetCellAddress() As String
        Dim cell As Excel.Range


        ActiveGetCellAddress = ""
        If ActiveWindow IsNot Nothing Then
            cell = CType(ActiveWindow, Excel.Window).ActiveCell
            If Not cell Is Nothing Then
                ActiveGetCellAddress = cell.AddressLocal(False, False, Global.Excel.XlReferenceStyle.xlA1)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cell)
            End If
        End If


    End Function

    ''' <summary>
    ''' Defaults to column 1, so passing only a row selects column A of that row.
    ''' </summary>
    Public Sub ActiveSheetSelectCellRef(ByVal r As Long, Optional ByVal c As Long = 1)
        ActiveSheetSelectCellRefDoWork(r, c)
    End Sub

    Private Sub ActiveSheetSelectCellRefDoWork(ByVal r As Long, ByVal c As Long)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                sheet.Cells(r, c).Select()
                ' Records the selected position in LastPositionCol and LastPositionRow for other
                ' code to read.
                LastPositionCol = c
                LastPositionRow = r

                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Selects the range, then parses its leading letters and digits with FuncGetColRowFromRange to
    ''' update the last-position fields. An empty string returns before anything is touched.
    ''' </summary>
    Public Sub ActiveSheetSelectCellRange(ByVal Range As String)
        Dim ws As Excel._Worksheet


        If Range = "" Then Exit Sub
        If ActiveWindow IsNot Nothing Then
            ws = CType(ActiveWindow, Excel.Window).ActiveSheet
            If Not ws Is Nothing Then
                ws.Range(Range).Select()
                Dim r As Long = 0
                Dim c As Long = 0
                excelHelper.FuncGetColRowFromRange(Range, r, c)
                LastPositionCol = c
                LastPositionRow = r
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
            End If
        End If


    End Sub
    ''' <summary>
    ''' An empty name returns at once. An unknown name raises from Sheets.
    ''' </summary>
    Public Sub WorkbookSelectSheet(ByVal SheetName As String)

        If SheetName = "" Then Exit Sub
        If ActiveWindow IsNot Nothing Then
            Dim sh As Excel._Worksheet
            sh = CType(ActiveWindow, Excel.Window).Application.Sheets(SheetName)
            If Not sh Is Nothing Then
                sh.Select()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sh)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The Boolean is converted to the visibility enum: True becomes -1 and False becomes 0.
    ''' </summary>
    Public Sub WorkbookHideSheet(ByVal SheetName As String, ByVal visState As Boolean)
        Dim sh As Excel._Worksheet

        If ActiveWindow IsNot Nothing Then
            sh = CType(ActiveWindow, Excel.Window).Application.Sheets(SheetName)
            If Not sh Is Nothing Then
                sh.Visible = CType(visState, Excel.XlSheetVisibility)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sh)
            End If
        End If

    End Sub
    ''' <summary>
    ''' rowOrColumn is matched exactly against "Column" or "Row". Any other value inserts nothing
    ''' but still selects the range.
    ''' </summary>
    Public Sub ActiveSheetInsertRangeRowOrColumn(ByVal rangeName As String, ByVal rowOrColumn As String)
        Dim rng As Excel.Range

        ' Resolves the range through ExcelApp.Range, so it refers to the application's active
        ' sheet and not to ActiveWindow.
        rng = ExcelApp.Range(rangeName)
        Select Case rowOrColumn
            Case "Column"
                rng.Insert(-4161)
            Case "Row"
                rng.Insert(-4121)
            Case Else
        End Select

        rng.Select()
        System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)
    End Sub
    ''' <summary>
    ''' Sorts with one to three keys, depending on which optional key strings are given. The header
    ''' flag is 1, orientation is 2 and the sort method is PinYin.
    ''' </summary>
    Public Sub ActiveSheetSortRange(ByVal dataRangeToSort As String, ByVal keyByRange1 As String, ByVal orientation1 As xlSortOrder, Optional ByVal keyByRange2 As String = "", Optional ByVal orientation2 As xlSortOrder = xlSortOrder.xlAscending, Optional ByVal keyByRange3 As String = "", Optional ByVal orientation3 As xlSortOrder = xlSortOrder.xlAscending)
        Dim rngData As Excel.Range
        Dim rng1 As Excel.Range
        Dim rng2 As Excel.Range
        Dim rng3 As Excel.Range

        rngData = ExcelApp.Range(dataRangeToSort)
        rng1 = ExcelApp.Range(keyByRange1)
        Dim SortHasHeadings As Integer = 1
        Dim SortOrientation As Integer = 2
        Dim SortMatchCase As Integer = 0
        Dim SortOrder As Integer = 0
        Dim SortMethod As Integer = 1
        ' When a third key is given, keyByRange2 is resolved as well, so the second key must also
        ' be a valid reference.
        If keyByRange3 <> "" Then
            rng2 = ExcelApp.Range(keyByRange2)
            rng3 = ExcelApp.Range(keyByRange3)
            rngData.Sort(rng1, orientation1, rng2, Missing.Value, orientation2, rng3, orientation3, SortOrientation, 1, False, SortMethod, Global.Excel.XlSortMethod.xlPinYin)
        Else
            If keyByRange2 <> "" Then
                Dim rng5 As Excel.Range
                rng5 = ExcelApp.Range(keyByRange2)
                ' With two keys the unused third order is fixed at ascending; with one key both
                ' unused orders are.
                rngData.Sort(rng1, orientation1, rng5, Missing.Value, orientation2, Missing.Value, Global.Excel.XlSortOrder.xlAscending, SortOrientation, 1, False, SortMethod, Global.Excel.XlSortMethod.xlPinYin)
            Else
                rngData.Sort(rng1, orientation1, Missing.Value, Missing.Value, Global.Excel.XlSortOrder.xlAscending, Missing.Value, Global.Excel.XlSortOrder.xlAscending, SortOrientation, 1, False, SortMethod, Global.Excel.XlSortMethod.xlPinYin)

            End If
        End If

        System.Runtime.InteropServices.Marshal.ReleaseComObject(rngData)
    End Sub

    ''' <summary>
    ''' Reads the active sheet through the Application, not through the window, so it reflects
    ''' whatever sheet Excel currently has active.
    ''' </summary>
    Public Function ActiveSheetGetName() As String
        Dim sheet As Excel._Worksheet


        ActiveSheetGetName = ""
        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).Application.ActiveSheet
            If Not sheet Is Nothing Then
                ActiveSheetGetName = sheet.Name
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If

    End Function
    ''' <summary>
    ''' FullName includes the path and file name, while WorkbookGetPathOnly returns only the folder.
    ''' </summary>
    Public Function WorkbookGetFullPath() As String
        Dim wb As Excel._Workbook


        WorkbookGetFullPath = ""
        If ActiveWindow IsNot Nothing Then
            wb = CType(ActiveWindow, Excel.Window).Application.ActiveWorkbook
            If Not wb Is Nothing Then
                WorkbookGetFullPath = wb.FullName
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wb)
            End If
        End If

    End Function

    Public Function WorkbookGetPathOnly() As String
        Dim wb As Excel._Workbook


        WorkbookGetPathOnly = ""
        If ActiveWindow IsNot Nothing Then
            wb = CType(ActiveWindow, Excel.Window).Application.ActiveWorkbook
            If Not wb Is Nothing Then
                WorkbookGetPathOnly = wb.Path
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wb)
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, including when ActiveWindow or the workbook is
    ''' Nothing and nothing is saved.
    ''' </summary>
    Public Function WorkBookSaveAs(ByVal filename As String) As Boolean
        Dim wb As Excel._Workbook


        WorkBookSaveAs = False
        Try
            If ActiveWindow IsNot Nothing Then
                wb = CType(ActiveWindow, Excel.Window).Application.ActiveWorkbook
                If Not wb Is Nothing Then
                    wb.SaveAs(filename)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(wb)
                End If

            End If
            WorkBookSaveAs = True
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Saves and then closes the active workbook. The result is True unless one of those calls
    ''' raises.
    ''' </summary>
    Public Function WorkBookSaveClose() As Boolean
        Dim wb As Excel._Workbook


        WorkBookSaveClose = False
        Try
            If ActiveWindow IsNot Nothing Then
                wb = CType(ActiveWindow, Excel.Window).Application.ActiveWorkbook
                If Not wb Is Nothing Then
                    wb.Save()
                    wb.Close()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(wb)
                End If

            End If
            WorkBookSaveClose = True
        Catch ex As Exception

        End Try

    End Function
    Public Function WorkBookSave() As Boolean
        Dim sWsSheet As Excel._Workbook

        WorkBookSave = False
        Try
            If ActiveWindow IsNot Nothing Then
                sWsSheet = CType(ActiveWindow, Excel.Window).Application.ActiveWorkbook
                If Not sWsSheet Is Nothing Then
                    ' A workbook in the xlExcel9795 format is saved again under its own name with
                    ' the xlWorkbookNormal format; any other format is saved in place.
                    If sWsSheet.FileFormat = Excel.XlFileFormat.xlExcel9795 Then

                        sWsSheet.SaveAs(sWsSheet.FullName, Excel.XlFileFormat.xlWorkbookNormal)

                    Else
                        sWsSheet.Save()
                    End If
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sWsSheet)
                End If
            End If
            WorkBookSave = True
        Catch ex As Exception

        End Try

    End Function
    Public Sub WorkBookProtect(ByVal passWord As String, ByVal protect As Boolean)
        Dim sWsSheet As Excel._Workbook


        If ActiveWindow IsNot Nothing Then
            sWsSheet = CType(ActiveWindow, Excel.Window).Application.ActiveWorkbook
            If Not sWsSheet Is Nothing Then
                If protect Then
                    ' Protects the workbook structure with the given password but leaves windows
                    ' unprotected.
                    sWsSheet.Protect(passWord, Structure:=True, Windows:=False)
                Else
                    sWsSheet.Unprotect(passWord)
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sWsSheet)
            End If
        End If

    End Sub
    ''' <summary>
    ''' The first positional argument of Worksheets.Add is Before, so the new sheet is placed before
    ''' the current last sheet. A duplicate or invalid name raises when Name is set.
    ''' </summary>
    Public Sub WorkBookAddNewSheet(ByVal sheetName As String)
        Dim sheetcount As Long
        Dim sheet As Excel.Worksheet


        sheetcount = ExcelApp.Sheets.Count
        sheet = ExcelApp.ActiveWorkbook.Worksheets.Add(ExcelApp.Sheets(sheetcount))
        sheet.Name = sheetName
        System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)

    End Sub
    ''' <summary>
    ''' Compares names in upper case, so the check is case-insensitive. It counts through
    ''' ExcelApp.Sheets, which covers every sheet type.
    ''' </summary>
    Public Function DoesSheetExist(ByVal SheetName As String) As Boolean
        Dim i As Long
        Dim SheetCount As Long

        DoesSheetExist = False
        SheetCount = ExcelApp.Sheets.Count
        i = 0
        SheetName = UCase(SheetName)
        For i = 1 To SheetCount
            If UCase(ExcelApp.Sheets(i).name) = SheetName Then
                DoesSheetExist = True
                Exit For
            End If
        Next

    End Function
    ''' <summary>
    ''' Holding Shift opens the file without passing the read-only flag. Otherwise ReadOnlyFlg
    ''' decides, read-only by default. Any failure is suppressed.
    ''' </summary>
    Public Sub WorkBookOpenExisting(ByVal filePath As String, Optional ByVal ReadOnlyFlg As Boolean = True)
        Dim wk As Excel.Workbook
        Dim books As Excel.Workbooks

        On Error Resume Next
        wk = Nothing
        books = ExcelApp.Workbooks
        With books
            If My.Computer.Keyboard.ShiftKeyDown Then
                wk = .Open(filePath, False)
            Else
                wk = .Open(filePath, False, ReadOnlyFlg)
            End If
        End With
        System.Runtime.InteropServices.Marshal.ReleaseComObject(books)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(wk)
    End Sub
    ''' <summary>
    ''' Alerts are turned off so Delete runs without a confirmation prompt. Names are compared
    ''' exactly, and only the first match is deleted.
    ''' </summary>
    Public Sub WorkBookDeleteSheet(ByVal sheetName As String)
        Dim i As Integer
        Dim allSheets As Excel.Sheets

        ExcelApp.DisplayAlerts = False
        allSheets = ExcelApp.ActiveWorkbook.Worksheets
        With allSheets
            For i = 1 To .Count
                Dim ws As Excel.Worksheet = TryCast(.Item(i), Excel.Worksheet)
                If ws.Name = sheetName Then
                    ws.Delete()
                    Exit For
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
            Next
        End With
        ExcelApp.DisplayAlerts = True
        System.Runtime.InteropServices.Marshal.ReleaseComObject(allSheets)
    End Sub
    ''' <summary>
    ''' Looks for an open workbook whose FullName equals filename, activates it and returns True.
    ''' Alerts are off during the search and restored by Finally.
    ''' </summary>
    Public Function WorkBookIsOpenAlreadyAndSelect(ByVal filename As String)
        Dim i As Integer
        Dim wb As Excel.Workbook
        Dim allSheets As Excel.Sheets

        WorkBookIsOpenAlreadyAndSelect = False
        ExcelApp.DisplayAlerts = False
        Try
            allSheets = ExcelApp.ActiveWorkbook.Worksheets
            For i = 1 To ExcelApp.Workbooks.Count
                wb = ExcelApp.Workbooks(i)
                If wb.FullName = filename Then
                    WorkBookIsOpenAlreadyAndSelect = True
                    ExcelApp.Workbooks(i).Activate()
                    ' Jumping out of the Try block still runs Finally, so DisplayAlerts is
                    ' restored on a match too.
                    GoTo Found
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wb)
            Next
            System.Runtime.InteropServices.Marshal.ReleaseComObject(allSheets)
        Catch ex As Exception

        Finally
            ExcelApp.DisplayAlerts = True
        End Try
Found:

    End Function

    ''' <summary>
    ''' Clears the rectangle from (r1, c1) to (r2, c2) on ExcelApp.ActiveSheet. If r2 is below r1 it
    ''' is raised to r1, so at least one row is covered.
    ''' </summary>
    Public Sub ActiveSheetClearCellsContentsRef(ByVal r1 As Long, ByVal c1 As Long, ByVal r2 As Long, ByVal c2 As Long, Optional ByVal valuesOnly As Boolean = True)
        Dim sheet As Excel._Worksheet
        Dim cells As Excel.Range
        Dim cell1 As Excel.Range
        Dim cell2 As Excel.Range
        Dim rng As Excel.Range

        If r2 < r1 Then r2 = r1
        sheet = TryCast(ExcelApp.ActiveSheet, Excel._Worksheet)
        cells = sheet.Cells
        cell1 = TryCast(cells(r1, c1), Excel.Range)
        cell2 = TryCast(cells(r2, c2), Excel.Range)


        rng = sheet.Range(cell1, cell2)
        ' Sets a marker naming this step, so if ClearContents fails, for example on merged cells,
        ' LastErrorPosition2 says where.
        LastErrorPosition2 = "ActiveSheetDeleteRef delete contents of column.  PLEASE DELETE the data part of the sheet... PostTrans does not like merged cells"
        If valuesOnly Then
            On Error Resume Next
            ' SpecialCells raises when no constants exist in the range, and On Error Resume Next
            ' absorbs that, so an empty range clears nothing.
            rng.SpecialCells(Global.Excel.XlCellType.xlCellTypeConstants).ClearContents()
        Else
            rng.ClearContents()
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(cells)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(cell1)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(cell2)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)

    End Sub
    ''' <summary>
    ''' Single-cell overload that works on ActiveWindow's sheet. valuesOnly uses the same
    ''' SpecialCells filter and error trap.
    ''' </summary>
    Public Sub ActiveSheetClearCellsContentsRef(ByVal r1 As Long, ByVal c1 As Long, Optional ByVal valuesOnly As Boolean = True)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                If valuesOnly Then
                    On Error Resume Next
                    sheet.Cells(r1, c1).SpecialCells(2).ClearContents()
                Else
                    sheet.Cells(r1, c1).ClearContents()
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If

        End If
    End Sub
    Public Sub ActiveSheetDeleteRange(ByVal Range As String)
        Dim sheet As Excel._Worksheet


        If ActiveWindow IsNot Nothing Then
            sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
            If sheet IsNot Nothing Then
                ' Deletes through ExcelApp.ActiveSheet while the non-null check uses
                ' ActiveWindow's sheet, so both must refer to the same sheet.
                ExcelApp.ActiveSheet.range(Range).Delete()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Setting StatusBar to text shows it in Excel's status bar until it is changed.
    ''' </summary>
    Public Sub ExcelSetStatusBar(ByVal Text As String)

        ExcelApp.StatusBar = Text

    End Sub
    ''' <summary>
    ''' Returns the application window's left, top, height and width, in points.
    ''' </summary>
    Public Sub ExcelGetPosAndSize(ByRef x As Long, ByRef y As Long, ByRef h As Long, ByRef W As Long)
        Dim app As Excel.Application

        app = ExcelApp.Application
        y = app.Top
        x = app.Left
        h = app.Height
        W = app.Width
        app = Nothing
    End Sub
    ''' <summary>
    ''' Toggling Interactive raises while a cell is being edited, so an exception means editing is
    ''' in progress. If Interactive is already False, it returns False without trying.
    ''' </summary>
    Public Function ExcelIsEditing() As Boolean
        ' Are we in the middle of editing a worksheet? Can be determined by trying
        ' to perform user actions while in wait state.

        ExcelIsEditing = False

        If ExcelApp.Interactive = False Then
            ExcelIsEditing = False
            Exit Function
        End If
        Try
            ExcelApp.Interactive = False
            ExcelApp.Interactive = True
        Catch
            ExcelIsEditing = True
        End Try

    End Function
    ''' <summary>
    ''' Splits a reference such as "AB12" into a column and a row. For "AB12", the column is (65 -
    ''' 64) * 26 + (66 - 64) = 28, and the remaining "12" is converted to the row. "C7" gives column
    ''' 3 and row 7. Only one or two leading letters are recognised.
    ''' </summary>
    Public Sub FuncGetColRowFromRange(ByVal CellRef As String, ByRef row As Long, ByRef ColNo As Long)
        Dim CellRef1 As String

        CellRef = UCase(CellRef)
        CellRef1 = Left(CellRef, 1)
        ColNo = Asc(CellRef1) - 64
        If (Asc(Mid(CellRef, 2, 1)) < 91) And (Asc(Mid(CellRef, 2, 1)) > 64) Then
            CellRef1 = CellRef1 & Mid(CellRef, 2, 1)
            ColNo = (Asc(Mid(CellRef, 1, 1)) - 64) * 26
            ColNo = ColNo + (Asc(Mid(CellRef, 2, 1)) - 64)
        End If
        row = ConvertStringToDouble(Right(CellRef, Len(CellRef) - Len(CellRef1)))
    End Sub
    ''' <summary>
    ''' Returns the same row one column to the left, for example "C5" gives "B5". For column A the
    ''' column number becomes 0, and the letter produced is "@".
    ''' </summary>
    Public Function FuncGetColumToTheLeft(ByVal ref As String) As String
        Dim l As String
        Dim n As Long
        Dim col As Long

        l = Tools.Text.ExtractLetters(ref, 0, 0, 0)
        n = Tools.Text.ExtractNumbers(ref, 0, 0, 0)
        col = excelHelper.FuncGetColNoFromLetter(l)
        Return excelHelper.FuncGetColumnLetterFromNumber(col - 1) & n
    End Function
    ''' <summary>
    ''' A space is appended so that a single-letter input still has a second character. For "A" the
    ''' space is not a letter, so the result is 1. For "AZ" it is 1 * 26 + 26 = 52.
    ''' </summary>
    Public Function FuncGetColNoFromLetter(ByVal CellRef As String) As Long
        Dim CellRef1 As String

        CellRef = UCase(CellRef) + " "
        CellRef1 = Left(CellRef, 1)
        FuncGetColNoFromLetter = Asc(CellRef1) - 64
        If (Asc(Mid(CellRef, 2, 1)) < 91) And (Asc(Mid(CellRef, 2, 1)) > 64) Then
            CellRef1 = CellRef1 & Mid(CellRef, 2, 1)
            FuncGetColNoFromLetter = (Asc(Mid(CellRef, 1, 1)) - 64) * 26
            FuncGetColNoFromLetter = FuncGetColNoFromLetter + (Asc(Mid(CellRef, 2, 1)) - 64)
        End If

    End Function

    ''' <summary>
    ''' Version is converted to Double on return.
    ''' </summary>
    Public Function FuncGetExcelVersion() As Double
        Return ExcelApp.Application.Version
    End Function


    ''' <summary>
    ''' Builds one or two letters from a column number in steps of 26. For example, 28 falls in the
    ''' second band and gives "A" &amp; Chr(2 + 64) = "AB". Numbers above 468 match no case and
    ''' return "".
    ''' </summary>
    Public Function FuncGetColumnLetterFromNumber(ByVal No As Long) As String
        FuncGetColumnLetterFromNumber = ""
        Select Case No
            Case Is <= 26
                FuncGetColumnLetterFromNumber = Chr(No + 64)
            Case Is <= 52
                FuncGetColumnLetterFromNumber = "A" & Chr(No - 26 + 64)
            Case Is <= 78
                FuncGetColumnLetterFromNumber = "B" & Chr(No - 52 + 64)
            Case Is <= 104
                FuncGetColumnLetterFromNumber = "C" & Chr(No - 78 + 64)
            Case Is <= 130
                FuncGetColumnLetterFromNumber = "D" & Chr(No - 104 + 64)
            Case Is <= 156
                FuncGetColumnLetterFromNumber = "E" & Chr(No - 130 + 64)
            Case Is <= 182
                FuncGetColumnLetterFromNumber = "F" & Chr(No - 156 + 64)
            Case Is <= 208
                FuncGetColumnLetterFromNumber = "G" & Chr(No - 182 + 64)
            Case Is <= 234
                FuncGetColumnLetterFromNumber = "H" & Chr(No - 208 + 64)
            Case Is <= 260
                FuncGetColumnLetterFromNumber = "I" & Chr(No - 234 + 64)
            Case Is <= 286
                FuncGetColumnLetterFromNumber = "J" & Chr(No - 260 + 64)
            Case Is <= 312
                FuncGetColumnLetterFromNumber = "K" & Chr(No - 286 + 64)
            Case Is <= 338
                FuncGetColumnLetterFromNumber = "L" & Chr(No - 312 + 64)
            Case Is <= 364
                FuncGetColumnLetterFromNumber = "M" & Chr(No - 338 + 64)
            Case Is <= 390
                FuncGetColumnLetterFromNumber = "N" & Chr(No - 364 + 64)
            Case Is <= 416
                FuncGetColumnLetterFromNumber = "O" & Chr(No - 390 + 64)
            Case Is <= 442
                FuncGetColumnLetterFromNumber = "P" & Chr(No - 416 + 64)
            Case Is <= 468
                FuncGetColumnLetterFromNumber = "Q" & Chr(No - 442 + 64)

        End Select

    End Function

    ''' <summary>
    ''' Adds a new workbook to the application. No sheet is added to the current workbook.
    ''' </summary>
    Public Sub WorkbookCreateNewSheet()

        ExcelApp.Workbooks.Add()
    End Sub
    ''' <summary>
    ''' Reports locked when writing A1's formula back to A1 raises. It starts as True, so any failure
    ''' counts as locked.
    ''' </summary>
    Public Function FuncIsSheetLocked() As Boolean
        Dim cellValue As String

        FuncIsSheetLocked = True
        Try
            cellValue = ActiveSheetGetCellFormulaByRange("A1")
            ActiveSheetSetCellTextRange("A1", cellValue)
            FuncIsSheetLocked = False
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Protects or unprotects the active sheet with a fixed password, depending on
    ''' CBool(LockState). Returns True on success. On any exception it shows a message box and
    ''' returns False.
    ''' </summary>
    Public Function FuncSheetLocked(ByVal LockState As Object) As Boolean
        Dim sheet As Excel._Worksheet

        FuncSheetLocked = False
        Try


            If ActiveWindow IsNot Nothing Then
                sheet = CType(ActiveWindow, Excel.Window).ActiveSheet
                If sheet IsNot Nothing Then
                    If CBool(LockState) Then
                        sheet.Protect("sexonlegs", DrawingObjects:=True, Contents:=True, Scenarios:=True)
                    Else
                        sheet.Unprotect("sexonlegs")
                    End If
                    FuncSheetLocked = True
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)

                End If
            End If
        Catch ex As Exception
            MsgBox("You have protected the sheet, but no with the password ‘sexonlegs’.   The password must be set to this else PostTrans will not be able to unlock protection while posting sheet.", vbCritical, ApplicationName)
        End Try

    End Function

    Public Function FuncGetOrganizationName() As String
        Return ExcelApp.Application.OrganizationName
    End Function
    ''' <summary>
    ''' A digits-only string is read as an OLE Automation day serial and converted with
    ''' Date.FromOADate. Anything else goes to CDate, which raises on text it cannot parse,
    ''' including "".
    ''' </summary>
    Public Function FuncConvertStringToDate(ByVal StrValue As String) As Date
        Dim number As Double

        If System.Text.RegularExpressions.Regex.IsMatch(StrValue, "^[0-9]+$") Then
            number = Val(StrValue)
            Return Date.FromOADate(number)
        Else
            Return CDate(StrValue)
        End If
    End Function
    ''' <summary>
    ''' Only the local variable is set and then cleared; ExcelApp itself keeps its value.
    ''' </summary>
    Public Sub ApplicationClose()
        Dim xlapp As Excel.Application

        xlapp = ExcelApp.Application
        xlapp = Nothing

    End Sub

#End Region
End Class
