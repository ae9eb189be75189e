' Stand-in for Excel's object model (no Excel here): workbooks, their sheet collections and worksheets, kept in memory.
Imports System.Runtime.InteropServices

Public Class _Workbook
    Friend ReadOnly App As _Application
    Friend NameValue As String
    Friend FullNameValue As String = ""
    Friend ReadOnly Window As Window
    Friend ActiveSheetValue As Worksheet
    Public ReadOnly Worksheets As Sheets
    Public FileFormat As Object = XlFileFormat.xlWorkbookNormal
    Public Saved As Boolean = True
    Public ProtectStructure As Boolean = False
    Public ProtectWindows As Boolean = False
    Private password As String = ""

    Friend Sub New(ByVal app As _Application, ByVal name As String)
        Me.App = app
        NameValue = name
        Window = New Window(CType(Me, Workbook))
        Worksheets = New Sheets(CType(Me, Workbook))
    End Sub
    Public ReadOnly Property Application As Application
        Get
            Return App.Application
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return NameValue
        End Get
    End Property
    Public ReadOnly Property FullName As String
        Get
            If FullNameValue = "" Then Return NameValue
            Return FullNameValue
        End Get
    End Property
    Public ReadOnly Property Path As String
        Get
            If FullNameValue = "" Then Return ""
            Return IO.Path.GetDirectoryName(FullNameValue)
        End Get
    End Property
    Public ReadOnly Property Sheets As Sheets
        Get
            Return Worksheets
        End Get
    End Property
    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return ActiveSheetValue
        End Get
    End Property
    ''' <summary>
    ''' Excel returns a Windows collection here, but this stub returns a plain one-element array
    ''' that holds the workbook's single window.
    ''' </summary>
    Public ReadOnly Property Windows As Object
        Get
            Return New Window() {Window}
        End Get
    End Property
    Public Sub Activate()
        If App.Workbooks.Active Is Me Then Exit Sub
        App.Workbooks.Active = CType(Me, Workbook)
        App.OnWorkbookActivate(CType(Me, Workbook))
    End Sub
    Public Sub Save()
        If FullNameValue = "" Then FullNameValue = IO.Path.GetFullPath(NameValue & ".xml")
        WorkbookFile.Save(CType(Me, Workbook), FullNameValue, FileFormat)
        Saved = True
    End Sub
    ''' <summary>Writes CSV when FileFormat is xlCSV or the name ends .csv, else the XML Spreadsheet 2003 format.</summary>
    Public Sub SaveAs(Optional ByVal Filename As Object = Nothing, Optional ByVal FileFormat As Object = Nothing, Optional ByVal Password As Object = Nothing,
                      Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing,
                      Optional ByVal AccessMode As Object = Nothing, Optional ByVal ConflictResolution As Object = Nothing, Optional ByVal AddToMru As Object = Nothing,
                      Optional ByVal TextCodepage As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal Local As Object = Nothing)
        ' Only Filename and FileFormat are used in this stub. Password, WriteResPassword,
        ' ReadOnlyRecommended, CreateBackup, AccessMode and the remaining arguments are ignored,
        ' whereas Excel applies them.
        Dim fn As String = IO.Path.GetFullPath(CStr(If(IsMissing(Filename), FullName, Filename)))
        Dim fmt As Object = If(IsMissing(FileFormat), WorkbookFile.FormatOfName(fn), FileFormat)
        WorkbookFile.Save(CType(Me, Workbook), fn, fmt)
        FullNameValue = fn
        NameValue = IO.Path.GetFileName(fn)
        Me.FileFormat = fmt
        Saved = True
    End Sub
    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, Optional ByVal RouteWorkbook As Object = Nothing)
        ' When SaveChanges is omitted, the stub closes without saving and without asking, whereas
        ' Excel asks the user about unsaved changes when alerts are on. RouteWorkbook is ignored
        ' here.
        If Not IsMissing(SaveChanges) AndAlso CBool(SaveChanges) Then
            If IsMissing(Filename) Then Save() Else SaveAs(Filename)
        End If
        App.Workbooks.Remove(CType(Me, Workbook))
    End Sub
    Public Sub Protect(Optional ByVal Password As Object = Nothing, Optional ByVal [Structure] As Object = Nothing, Optional ByVal Windows As Object = Nothing)
        Me.password = If(IsMissing(Password), "", CStr(Password))
        ProtectStructure = IsMissing([Structure]) OrElse CBool([Structure])
        ProtectWindows = Not IsMissing(Windows) AndAlso CBool(Windows)
    End Sub
    Public Sub Unprotect(Optional ByVal Password As Object = Nothing)
        If Me.password <> "" AndAlso (IsMissing(Password) OrElse CStr(Password) <> Me.password) Then Throw New COMException("The password you supplied is not correct.")
        ProtectStructure = False
        ProtectWindows = False
    End Sub
    Friend Shared Function IsMissing(ByVal o As Object) As Boolean
        Return o Is Nothing OrElse TypeOf o Is Reflection.Missing
    End Function
End Class

Public Class Workbook
    Inherits _Workbook
    Friend Sub New(ByVal app As _Application, ByVal name As String)
        MyBase.New(app, name)
    End Sub
End Class

Public Class Sheets
    Implements IEnumerable
    Friend ReadOnly Book As Workbook
    Friend ReadOnly List As New List(Of Worksheet)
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
    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property
    ''' <summary>By 1-based position or by name (any case); an unknown one raises, as in Excel.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Object
        Get
            If TypeOf Index Is String Then
                For Each s As Worksheet In List
                    If String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return s
                Next
                Throw New COMException("Subscript out of range")
            End If
            Dim i As Integer = CInt(Index)
            If i < 1 OrElse i > List.Count Then Throw New COMException("Subscript out of range")
            Return List(i - 1)
        End Get
    End Property
    ''' <summary>Adds a new sheet before Before (default: before the active sheet) or after After, and activates it.</summary>
    Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing, Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Object
        Dim pos As Integer
        If Not _Workbook.IsMissing(Before) Then
            pos = List.IndexOf(CType(Before, Worksheet))
        ElseIf Not _Workbook.IsMissing(After) Then
            pos = List.IndexOf(CType(After, Worksheet)) + 1
        ElseIf Book.ActiveSheetValue IsNot Nothing Then
            pos = List.IndexOf(Book.ActiveSheetValue)
        Else
            pos = List.Count
        End If
        ' Count and Type are ignored, so the stub always adds exactly one worksheet, whereas Excel
        ' adds Count sheets of the given Type.
        Dim n As Integer = List.Count + 1
        Do While List.Exists(Function(s) String.Equals(s.Name, "Sheet" & n, StringComparison.OrdinalIgnoreCase))
            n += 1
        Loop
        Dim ws As Worksheet = AddSheet("Sheet" & n, pos)
        ws.Activate()
        Return ws
    End Function
    Friend Function AddSheet(ByVal name As String, ByVal pos As Integer) As Worksheet
        Dim ws As New Worksheet(Book, name)
        If pos < 0 OrElse pos > List.Count Then List.Add(ws) Else List.Insert(pos, ws)
        If Book.ActiveSheetValue Is Nothing Then Book.ActiveSheetValue = ws
        Return ws
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.ToArray().GetEnumerator()
    End Function
End Class
