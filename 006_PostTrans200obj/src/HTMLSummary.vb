' Builds an HTML summary page as text in one StringBuilder, which callers fill in order and then
' read with GetText. The per-column style arrays are read by AddCell at the moment each cell is
' written. Alignment, width, bold and span settings must therefore be set before the rows they
' should affect. A usual sequence is StartSummary, free lines, TableStart, one TableHeader, any
' number of TableRow calls, TableEnd, then EndSummary, as the examples method shows.
Imports System.Text
Public Class HTMLSummary
    ' create a class for summaryText

    ' Dim hts As New HTMLSummary
    '  hts.SetAllColsRIGHT
    '  hts.TableStart
    '  hts.TableHeading "h1", "h2", "h3"
    '  hts.TableRow "t1", "t2", "t3", ... to 10

    Public summayTxt As New StringBuilder
    ''' <summary>
    ''' Each array declared with upper bound 10 has 11 slots. The table methods use slots 1 to 10,
    ''' one per column, and never read slot 0. A width of 0 (the default) adds no width attribute.
    ''' </summary>
    Public colWidthsPercent(10) As Integer
    ''' <summary>
    ''' Alignment codes are "L", "R" or "C". Any other value, including the unset default, gives a
    ''' cell with no align attribute.
    ''' </summary>
    Public colAlignmentRow(10) As String
    Public colAlignmentHeading(10) As String
    ''' <summary>
    ''' Span style text is placed as-is inside the opening span tag, so "style='color:red'" gives
    ''' &lt;span style='color:red'&gt;. An empty or unset entry adds no span.
    ''' </summary>
    Public colSpanStyleRow(10) As String
    Public colSpanStyleHeading(10) As String
    Public colBoldRow(10) As Boolean
    Public colBoldHeading(10) As Boolean

    ' table style
    Public TableBorder As Object = 0
    ''' <summary>
    ''' TableBorder and TableWidth are joined into the opening table tag, so a width of 94 renders
    ''' as width='94%'.
    ''' </summary>
    Public TableWidth As Object = 94


    ''' <summary>
    ''' Shows the call order on a fresh instance and displays the result in the summary window.
    ''' Column 1 is reset to left after SetAllColsRIGHT, so the code column reads left while the
    ''' number columns align right.
    ''' </summary>
    Public Sub examples()
        Dim hts As New HTMLSummary
        hts.SetAllColsRIGHT()
        hts.colAlignmentHeading(1) = "L"
        hts.colAlignmentRow(1) = "L"
        hts.SetAllHeadingsBOLD()
        hts.StartSummary()
        hts.AppendLine("Summary of Multi-Company Importing into " & 1 & ":<br>")
        hts.TableStart()
        hts.TableHeader("Code", "h1", "h2", "h3", "h4")
        hts.TableRow("<small>" & 1 & "</small>", 1, 3, 5, 7)
        hts.TableRow("<small>" & 2 & "</small>", 2, 4, 6, 7)
        hts.TableEnd()
        hts.EndSummary()
        Dim options As New zWindowManager.SummaryDisplayOptionsClass
        options.HideCancelALLBut = True
        options.hideCancelAndAgainTick = True
        windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, "Multi-Company Importing ", hts.GetText, options)

    End Sub

    Public Sub SetAllHeadingsBOLD()
        For i = 1 To 10
            colBoldHeading(i) = True
        Next
    End Sub
    Public Sub SetAllColsRIGHT()
        For i = 1 To 10
            colAlignmentRow(i) = "R"
            colAlignmentHeading(i) = "R"
        Next
    End Sub

    ''' <summary>
    ''' The style block from settings.htmlStyle is written before the opening body tag. No html or
    ''' head tag is written by this class.
    ''' </summary>
    Public Sub StartSummary()
        summayTxt.AppendLine(settings.htmlStyle)
        summayTxt.AppendLine("<body>")
    End Sub
    Public Sub EndSummary()
        summayTxt.AppendLine("</body>")
    End Sub
    ''' <summary>
    ''' The added &lt;br&gt; makes each call render as its own line in the page, since the newline
    ''' from AppendLine alone is only whitespace in HTML.
    ''' </summary>
    Public Sub AppendLine(ByVal t As String)
        summayTxt.AppendLine(t & "<br>")
    End Sub
    ''' <summary>
    ''' Only the value is bolded and Title is written as given, so any separator such as a colon
    ''' must be part of Title.
    ''' </summary>
    Public Sub AppendLineWithTitle(ByVal Title As String, ByVal t As String)
        summayTxt.AppendLine(Title & "<b>" & t & "</b><br>")
    End Sub
    Public Function GetText() As String
        Return summayTxt.ToString
    End Function

    Public Sub TableStart()
        summayTxt.AppendLine("<div align='center'><table border='" & TableBorder & "' width='" & TableWidth & "%'>")
    End Sub
    Public Sub TableEnd()
        summayTxt.AppendLine("</table></div>")
    End Sub

    ''' <summary>
    ''' t1 is always written. t2 to t10 are written only when not empty, using the heading arrays
    ''' for each column.
    ''' </summary>
    Public Sub TableHeader(ByVal t1 As String, ByVal t2 As String, Optional ByVal t3 As String = "", Optional ByVal t4 As String = "", Optional ByVal t5 As String = "", Optional ByVal t6 As String = "", Optional ByVal t7 As String = "", Optional ByVal t8 As String = "", Optional ByVal t9 As String = "", Optional ByVal t10 As String = "")
        summayTxt.AppendLine("<tr>")
        AddCell(t1, 1, True)
        If t2 <> "" Then AddCell(t2, 2, True)
        If t3 <> "" Then AddCell(t3, 3, True)
        If t4 <> "" Then AddCell(t4, 4, True)
        If t5 <> "" Then AddCell(t5, 5, True)
        If t6 <> "" Then AddCell(t6, 6, True)
        If t7 <> "" Then AddCell(t7, 7, True)
        If t8 <> "" Then AddCell(t8, 8, True)
        If t9 <> "" Then AddCell(t9, 9, True)
        If t10 <> "" Then AddCell(t10, 10, True)

        summayTxt.AppendLine("</tr>")
    End Sub

    ''' <summary>
    ''' An empty value drops its cell, but later cells keep their own column number for styling. For
    ''' example, TableRow("a", "", "c") writes two cells, and the second is styled by column 3.
    ''' strongFlg applies to every cell written in the row.
    ''' </summary>
    Public Sub TableRow(ByVal t1 As String, ByVal t2 As String, Optional ByVal t3 As String = "", Optional ByVal t4 As String = "", Optional ByVal t5 As String = "", Optional ByVal t6 As String = "", Optional ByVal t7 As String = "", Optional ByVal t8 As String = "", Optional ByVal t9 As String = "", Optional ByVal t10 As String = "", Optional strongFlg As Boolean = False)
        summayTxt.AppendLine("<tr>")
        AddCell(t1, 1, False, strongFlg)
        If t2 <> "" Then AddCell(t2, 2, False, strongFlg)
        If t3 <> "" Then AddCell(t3, 3, False, strongFlg)
        If t4 <> "" Then AddCell(t4, 4, False, strongFlg)
        If t5 <> "" Then AddCell(t5, 5, False, strongFlg)
        If t6 <> "" Then AddCell(t6, 6, False, strongFlg)
        If t7 <> "" Then AddCell(t7, 7, False, strongFlg)
        If t8 <> "" Then AddCell(t8, 8, False, strongFlg)
        If t9 <> "" Then AddCell(t9, 9, False, strongFlg)
        If t10 <> "" Then AddCell(t10, 10, False, strongFlg)
        summayTxt.AppendLine("</tr>")
    End Sub
    Public Sub AddHTML(html As String)
        summayTxt.AppendLine(html)
    End Sub
    ''' <summary>
    ''' Writes one td cell, picking the heading or row arrays by IsHeading. Each attribute is
    ''' appended on its own line, and those line breaks act as the whitespace between attributes in
    ''' HTML.
    ''' </summary>
    Private Sub AddCell(ByVal CellText As String, ByVal CellNo As Long, ByVal IsHeading As Boolean, Optional strongFlg As Boolean = False)
        summayTxt.AppendLine("<td")

        If colWidthsPercent(CellNo) <> Nothing Then
            summayTxt.AppendLine(" width='" & colWidthsPercent(CellNo) & "%'")
        End If
        If IsHeading = True Then
            Select Case colAlignmentHeading(CellNo)
                Case "L"
                    summayTxt.AppendLine("align='left'")
                Case "R"
                    summayTxt.AppendLine("align='right'")
                Case "C"
                    summayTxt.AppendLine("align='center'")

            End Select
            If colBoldHeading(CellNo) Then CellText = "<b>" & CellText & "</b>"
            If colSpanStyleHeading(CellNo) <> "" Then CellText = "<span " & colSpanStyleHeading(CellNo) & ">" & CellText & "</span>"
        Else
            Select Case colAlignmentRow(CellNo)
                Case "L"
                    summayTxt.AppendLine("align='left'")
                Case "R"
                    summayTxt.AppendLine("align='right'")
                Case "C"
                    summayTxt.AppendLine("align='center'")
            End Select
            ' Wrappers nest with strong innermost and span outermost. With strongFlg, colBoldRow
            ' and a span style all set, "5" becomes <span ...><b><strong>5</strong></b></span>.
            If strongFlg = True Then CellText = "<strong>" & CellText & "</strong>"
            If colBoldRow(CellNo) Then CellText = "<b>" & CellText & "</b>"
            If colSpanStyleRow(CellNo) <> "" Then CellText = "<span " & colSpanStyleRow(CellNo) & ">" & CellText & "</span>"


        End If
        summayTxt.AppendLine(">" & CellText & "</td>")


    End Sub
End Class
