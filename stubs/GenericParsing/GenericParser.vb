' Stand-in for the GenericParsing library (not in a registry here): reads delimited or fixed-width text files row by row.
Imports System.IO
Imports System.Text

Public Enum FieldType
    Delimited = 0
    FixedWidth = 1
End Enum

''' <summary>
''' SetDataSource(file), then Read() row after row; Item(i) and ColumnCount give the row's fields.
''' Delimited rows split on ColumnDelimiter, with TextQualifier quoting (a doubled qualifier is a
''' literal one; Chr(0) means none); fixed-width rows are cut by ColumnWidths. Empty rows are skipped,
''' and the first SkipStartingDataRows rows are dropped.
''' </summary>
Public Class GenericParser
    Implements IDisposable
    ''' <summary>
    ''' These are plain fields here. The library also has settings such as FirstRowHasHeader and
    ''' SkipEmptyRows, which this stub lacks, so a header row is never taken and empty rows are
    ''' always dropped.
    ''' </summary>
    Public TextFieldType As FieldType = FieldType.Delimited
    Public ColumnDelimiter As Char = ","c
    Public TextQualifier As Char = """"c
    Public ColumnWidths As Integer()
    Public SkipStartingDataRows As Integer = 0
    Public StripControlChars As Boolean = False
    Public TrimResults As Boolean = False
    Private reader As TextReader
    Private fields As New List(Of String)
    Private rowsRead As Integer = 0

    Public Sub SetDataSource(ByVal fileName As String)
        SetDataSource(fileName, Encoding.UTF8)
    End Sub
    Public Sub SetDataSource(ByVal fileName As String, ByVal encoding As Encoding)
        Close()
        reader = New StreamReader(fileName, encoding, True)
        rowsRead = 0
    End Sub
    Public Sub SetDataSource(ByVal textReader As TextReader)
        Close()
        reader = textReader
        rowsRead = 0
    End Sub

    Public ReadOnly Property ColumnCount As Integer
        Get
            Return fields.Count
        End Get
    End Property
    ''' <summary>
    ''' This stub has only a numeric index, which gives Nothing when out of range; the library can
    ''' also look a field up by its header name.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As String
        Get
            If index < 0 OrElse index >= fields.Count Then Return Nothing
            Return fields(index)
        End Get
    End Property

    Public Function Read() As Boolean
        If reader Is Nothing Then Throw New InvalidOperationException("No data source set.")
        Do
            Dim row As List(Of String) = If(TextFieldType = FieldType.FixedWidth, ReadFixed(), ReadDelimited())
            If row Is Nothing Then Return False
            If row.Count = 0 OrElse (row.Count = 1 AndAlso row(0) = "") Then Continue Do
            rowsRead += 1
            If rowsRead <= SkipStartingDataRows Then Continue Do
            fields = row.Select(AddressOf Clean).ToList()
            Return True
        Loop
    End Function

    Private Function Clean(ByVal s As String) As String
        If StripControlChars Then s = New String(s.Where(Function(ch) Not Char.IsControl(ch)).ToArray())
        If TrimResults Then s = s.Trim()
        Return s
    End Function

    Private Function ReadFixed() As List(Of String)
        Dim line As String = reader.ReadLine()
        If line Is Nothing Then Return Nothing
        Dim row As New List(Of String)
        If line = "" Then Return row
        Dim pos As Integer = 0
        For Each w As Integer In If(ColumnWidths, New Integer() {})
            If pos >= line.Length Then row.Add("") : Continue For
            Dim n As Integer = Math.Max(Math.Min(w, line.Length - pos), 0)
            row.Add(line.Substring(pos, n))
            pos += n
        Next
        Return row
    End Function

    Private Function ReadDelimited() As List(Of String)
        If reader.Peek() < 0 Then Return Nothing
        Dim row As New List(Of String)
        Dim field As New StringBuilder
        Dim inQuotes As Boolean = False
        Dim q As Char = TextQualifier
        Do
            Dim n As Integer = reader.Read()
            If n < 0 Then Exit Do
            Dim ch As Char = ChrW(n)
            If inQuotes Then
                If ch = q Then
                    If reader.Peek() = AscW(q) Then
                        field.Append(q) : reader.Read()
                    Else
                        inQuotes = False
                    End If
                Else
                    field.Append(ch)
                End If
            ElseIf q <> ChrW(0) AndAlso ch = q Then
                inQuotes = True
            ElseIf ch = ColumnDelimiter Then
                row.Add(field.ToString()) : field.Clear()
            ElseIf ch = vbCr OrElse ch = vbLf Then
                If ch = vbCr AndAlso reader.Peek() = 10 Then reader.Read()
                Exit Do
            Else
                field.Append(ch)
            End If
        Loop
        row.Add(field.ToString())
        Return row
    End Function

    Public Sub Close()
        If reader IsNot Nothing Then reader.Dispose()
        reader = Nothing
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub
End Class
