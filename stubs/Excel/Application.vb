' Stand-in for Excel's object model (no Excel here): the application, its windows and workbooks, kept in memory.
Imports System.Runtime.InteropServices

Public Class _Application
    Public ScreenUpdating As Boolean = True
    Public Calculation As Object = XlCalculation.xlCalculationAutomatic
    Public EnableAutoComplete As Boolean = True
    Public EnableEvents As Boolean = True
    Public DisplayAlerts As Boolean = True
    Public Interactive As Boolean = True
    Public StatusBar As Object = False
    Public OrganizationName As String = ""
    ''' <summary>
    ''' This stub fixes the version string instead of reading it from an installed Excel.
    ''' </summary>
    Public Version As String = "16.0"
    Public Left As Double = 0, Top As Double = 0, Width As Double = 1024, Height As Double = 768
    Public Visible As Boolean = True
    Public ReadOnly Workbooks As Workbooks
    Friend ClipboardSource As Range
    Private cutCopy As Object = False

    Public Event WorkbookOpen(ByVal Wb As Workbook)
    Public Event WorkbookActivate(ByVal Wb As Workbook)
    Public Event WorkbookBeforeClose(ByVal Wb As Workbook, ByRef Cancel As Boolean)
    Public Event SheetActivate(ByVal Sh As Object)
    Public Event SheetDeactivate(ByVal Sh As Object)
    Public Event SheetChange(ByVal Sh As Object, ByVal Target As Range)
    Public Event SheetSelectionChange(ByVal Sh As Object, ByVal Target As Range)
    Public Event SheetBeforeDoubleClick(ByVal Sh As Object, ByVal Target As Range, ByRef Cancel As Boolean)

    Shared Sub New()
        ComRelease.Install()
    End Sub

    Public Sub New()
        Workbooks = New Workbooks(Me)
    End Sub

    Public ReadOnly Property Application As Application
        Get
            Return CType(Me, Application)
        End Get
    End Property
    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return Workbooks.Active
        End Get
    End Property
    Public ReadOnly Property ActiveWindow As Window
        Get
            If ActiveWorkbook Is Nothing Then Return Nothing
            Return ActiveWorkbook.Window
        End Get
    End Property
    Public ReadOnly Property ActiveSheet As Object
        Get
            If ActiveWorkbook Is Nothing Then Return Nothing
            Return ActiveWorkbook.ActiveSheet
        End Get
    End Property
    Public ReadOnly Property ActiveCell As Range
        Get
            If ActiveWindow Is Nothing Then Return Nothing
            Return ActiveWindow.ActiveCell
        End Get
    End Property
    Public ReadOnly Property Selection As Object
        Get
            If ActiveWorkbook Is Nothing Then Return Nothing
            Return ActiveWorkbook.ActiveSheet.SelectionRange
        End Get
    End Property
    Public ReadOnly Property Sheets As Sheets
        Get
            ' This stub's Sheets holds worksheets only. In Excel, Sheets also includes chart
            ' sheets and other sheet types, while Worksheets does not.
            Return ActiveWorkbook.Worksheets
        End Get
    End Property
    Public ReadOnly Property Worksheets As Sheets
        Get
            Return ActiveWorkbook.Worksheets
        End Get
    End Property
    Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
        Get
            Return ActiveWorkbook.ActiveSheet.Range(Cell1, Cell2)
        End Get
    End Property
    Public ReadOnly Property Rows(Optional ByVal Index As Object = Nothing) As Range
        Get
            Return ActiveWorkbook.ActiveSheet.Rows(Index)
        End Get
    End Property
    Public ReadOnly Property Columns(Optional ByVal Index As Object = Nothing) As Range
        Get
            Return ActiveWorkbook.ActiveSheet.Columns(Index)
        End Get
    End Property
    Public ReadOnly Property Cells As Range
        Get
            Return ActiveWorkbook.ActiveSheet.Cells
        End Get
    End Property
    ''' <summary>Setting it to False (or 0) empties the clipboard, as in Excel.</summary>
    Public Property CutCopyMode As Object
        Get
            Return cutCopy
        End Get
        Set(ByVal value As Object)
            If value Is Nothing OrElse Val(value) = 0 Then ClipboardSource = Nothing
            cutCopy = value
        End Set
    End Property
    ''' <summary>
    ''' This stub closes every workbook without saving and ignores DisplayAlerts. Excel prompts to
    ''' save unsaved changes unless alerts are off, then ends the application.
    ''' </summary>
    Public Sub Quit()
        Do While Workbooks.Count > 0
            Workbooks(1).Close(False)
        Loop
    End Sub

    ' ---- what the host (the user) does; these raise the application events as Excel does ----
    Friend Sub OnWorkbookOpen(ByVal wb As Workbook)
        If EnableEvents Then RaiseEvent WorkbookOpen(wb)
    End Sub
    Friend Sub OnWorkbookActivate(ByVal wb As Workbook)
        If EnableEvents Then RaiseEvent WorkbookActivate(wb)
    End Sub
    Friend Sub OnSheetActivate(ByVal oldSheet As Worksheet, ByVal sh As Worksheet)
        If Not EnableEvents Then Exit Sub
        If oldSheet IsNot Nothing Then RaiseEvent SheetDeactivate(oldSheet)
        RaiseEvent SheetActivate(sh)
    End Sub
    ''' <summary>The user types a value (or "=formula") into a cell of the active sheet and presses Enter.</summary>
    Public Sub TypeIntoCell(ByVal address As String, ByVal value As Object)
        Dim sh As Worksheet = ActiveWorkbook.ActiveSheet
        Dim target As Range = sh.Range(address)
        target.Value = value
        If EnableEvents Then RaiseEvent SheetChange(sh, target)
    End Sub
    ''' <summary>The user clicks a cell (or drags over a range) of the active sheet.</summary>
    Public Sub SelectCell(ByVal address As String)
        Dim sh As Worksheet = ActiveWorkbook.ActiveSheet
        Dim target As Range = sh.Range(address)
        target.Select()
        If EnableEvents Then RaiseEvent SheetSelectionChange(sh, target)
    End Sub
    ''' <summary>The user double-clicks a cell of the active sheet; returns True when a handler cancelled Excel's own action.</summary>
    Public Function DoubleClickCell(ByVal address As String) As Boolean
        SelectCell(address)
        Dim sh As Worksheet = ActiveWorkbook.ActiveSheet
        Dim cancel As Boolean = False
        If EnableEvents Then RaiseEvent SheetBeforeDoubleClick(sh, sh.Range(address), cancel)
        Return cancel
    End Function
    ''' <summary>The user inserts whole columns (e.g. "C:D") into the active sheet: Excel reports them as one change.</summary>
    Public Sub InsertColumns(ByVal columns As String)
        Dim sh As Worksheet = ActiveWorkbook.ActiveSheet
        Dim target As Range = sh.Range(columns)
        target.Insert()
        If EnableEvents Then RaiseEvent SheetChange(sh, target)
    End Sub
    ''' <summary>The user drags a cell (value and comment) onto another cell of the active sheet: Excel reports the emptied source, then the target.</summary>
    Public Sub DragCell(ByVal source As String, ByVal target As String)
        Dim sh As Worksheet = ActiveWorkbook.ActiveSheet
        Dim s As Range = sh.Range(source), t As Range = sh.Range(target)
        sh.SetCell(t.R1, t.C1, sh.GetCell(s.R1, s.C1))
        sh.SetCell(s.R1, s.C1, Nothing)
        If Not EnableEvents Then Exit Sub
        RaiseEvent SheetChange(sh, s)
        RaiseEvent SheetChange(sh, t)
    End Sub
    ''' <summary>The user clicks a sheet's tab.</summary>
    Public Sub ActivateSheet(ByVal name As String)
        CType(ActiveWorkbook.Worksheets(name), Worksheet).Activate()
    End Sub
End Class

<ProgId("Excel.Application")>
Public Class Application
    Inherits _Application
End Class

Public Class Window
    Implements Microsoft.Office.Interop.Excel.Window
    Friend ReadOnly Book As Workbook
    Public FreezePanes As Boolean = False
    Public Visible As Boolean = True
    Friend Sub New(ByVal book As Workbook)
        Me.Book = book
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
    Public ReadOnly Property Caption As String
        Get
            Return Book.Name
        End Get
    End Property
    Public ReadOnly Property ActiveSheet As Object Implements Microsoft.Office.Interop.Excel.Window.ActiveSheet
        Get
            Return Book.ActiveSheet
        End Get
    End Property
    Public ReadOnly Property ActiveCell As Range
        Get
            If Book.ActiveSheet Is Nothing Then Return Nothing
            Return Book.ActiveSheet.ActiveCellRange
        End Get
    End Property
    Public ReadOnly Property Selection As Object
        Get
            If Book.ActiveSheet Is Nothing Then Return Nothing
            Return Book.ActiveSheet.SelectionRange
        End Get
    End Property
    Public Sub Activate()
        Book.Activate()
    End Sub
End Class

Public Class Workbooks
    Implements IEnumerable
    Private ReadOnly app As _Application
    Private ReadOnly books As New List(Of Workbook)
    Friend Active As Workbook
    Friend Sub New(ByVal app As _Application)
        Me.app = app
    End Sub
    Public ReadOnly Property Application As Application
        Get
            Return app.Application
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return books.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
        Get
            If TypeOf Index Is String Then
                For Each b As Workbook In books
                    If String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return b
                Next
                Throw New COMException("Subscript out of range")
            End If
            ' In this stub, a numeric index outside 1 to Count raises the List's
            ' ArgumentOutOfRangeException, not the COMException that a missing name raises. Excel
            ' reports both cases as "Subscript out of range".
            Return books(CInt(Index) - 1)
        End Get
    End Property
    ''' <summary>A new workbook with one empty sheet; it becomes the active one.</summary>
    Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
        ' This stub numbers names from the current count. Excel keeps a running counter for the
        ' session, so after Book1 of Book1 and Book2 is closed, this stub names the next workbook
        ' Book2 again, where Excel would give Book3.
        Dim wb As New Workbook(app, "Book" & (books.Count + 1))
        ' Template is ignored, so every new workbook gets exactly one sheet named Sheet1. Excel
        ' can build the workbook from a template file or a sheet type.
        wb.Worksheets.AddSheet("Sheet1", -1)
        books.Add(wb)
        wb.Activate()
        Return wb
    End Function
    ''' <summary>Reads a CSV or XML Spreadsheet 2003 file; raises WorkbookOpen, then activates it.</summary>
    Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                         Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing,
                         Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing,
                         Optional ByVal Editable As Object = Nothing, Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing,
                         Optional ByVal AddToMru As Object = Nothing, Optional ByVal Local As Object = Nothing, Optional ByVal CorruptLoad As Object = Nothing) As Workbook
        ' Every argument after Filename is ignored by this stub, including ReadOnly, Password,
        ' Delimiter and Format. Excel applies them when it opens the file.
        Dim full As String = IO.Path.GetFullPath(Filename)
        For Each b As Workbook In books
            If String.Equals(b.FullName, full, StringComparison.OrdinalIgnoreCase) Then
                b.Activate()
                Return b
            End If
        Next
        Dim wb As New Workbook(app, IO.Path.GetFileName(full))
        WorkbookFile.Load(wb, full)
        wb.FullNameValue = full
        books.Add(wb)
        app.OnWorkbookOpen(wb)
        wb.Activate()
        Return wb
    End Function
    Friend Sub Remove(ByVal wb As Workbook)
        books.Remove(wb)
        If Active Is wb Then
            Active = Nothing
            If books.Count > 0 Then books(books.Count - 1).Activate()
        End If
    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return books.ToArray().GetEnumerator()
    End Function
End Class

''' <summary>
''' Excel's objects are COM objects, and the add-in hands each one back with
''' Marshal.ReleaseComObject. Mono refuses any object that is not its own COM wrapper, so on Mono
''' (x86-64) the stand-in points that call at a method that accepts its objects (Nothing still
''' raises ArgumentException, as before).
''' </summary>
Friend Module ComRelease
    <DllImport("libc", EntryPoint:="mprotect")>
    Private Function mprotect(ByVal addr As IntPtr, ByVal len As IntPtr, ByVal prot As Integer) As Integer
    End Function
    Private installed As Boolean = False

    Public Function Release(ByVal o As Object) As Integer
        If o Is Nothing Then Throw New ArgumentException("Value cannot be null.", "o")
        Return 0
    End Function

    Sub Install()
        If installed OrElse Type.GetType("Mono.Runtime") Is Nothing OrElse IntPtr.Size <> 8 Then Exit Sub
        If RuntimeInformation.ProcessArchitecture <> Architecture.X64 Then Exit Sub
        installed = True
        Try
            Dim src As IntPtr = GetType(Marshal).GetMethod("ReleaseComObject").MethodHandle.GetFunctionPointer()
            Dim dst As IntPtr = GetType(ComRelease).GetMethod("Release").MethodHandle.GetFunctionPointer()
            mprotect(New IntPtr(src.ToInt64() And Not 4095L), New IntPtr(8192), 7)
            Marshal.WriteByte(src, 0, &H48)   ' mov rax, dst
            Marshal.WriteByte(src, 1, &HB8)
            Marshal.WriteInt64(src, 2, dst.ToInt64())
            Marshal.WriteByte(src, 10, &HFF)  ' jmp rax
            Marshal.WriteByte(src, 11, &HE0)
        Catch ex As Exception
        End Try
    End Sub
End Module
