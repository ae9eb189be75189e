' Stand-in for Excel's object model (no Excel here): reads and writes workbooks as CSV or XML Spreadsheet 2003 files.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Friend Module WorkbookFile
    Const SS As String = "urn:schemas-microsoft-com:office:spreadsheet"
    Const X As String = "urn:schemas-microsoft-com:office:excel"

    Function FormatOfName(ByVal fileName As String) As Object
        If Path.GetExtension(fileName).ToLowerInvariant() = ".csv" Then Return XlFileFormat.xlCSV
        Return XlFileFormat.xlXMLSpreadsheet
    End Function

    Sub Load(ByVal wb As Workbook, ByVal fileName As String)
        ' This stub can read only CSV, TXT and XML Spreadsheet 2003 text, whereas Excel also opens
        ' its binary and Open XML workbook formats.
        If Not File.Exists(fileName) Then Throw New COMException("'" & fileName & "' could not be found.")
        Dim text As String = File.ReadAllText(fileName)
        If text.TrimStart().StartsWith("<") Then
            LoadXml(wb, text)
            wb.FileFormat = XlFileFormat.xlXMLSpreadsheet
        ElseIf Path.GetExtension(fileName).ToLowerInvariant() = ".csv" OrElse Path.GetExtension(fileName).ToLowerInvariant() = ".txt" Then
            LoadCsv(wb.Worksheets.AddSheet(Path.GetFileNameWithoutExtension(fileName), -1), text)
            wb.FileFormat = XlFileFormat.xlCSV
        Else
            Throw New COMException("The file format or file extension of '" & fileName & "' is not valid (only CSV and XML Spreadsheet 2003 files can be read here).")
        End If
        wb.Saved = True
    End Sub

    Sub Save(ByVal wb As Workbook, ByVal fileName As String, ByVal fmt As Object)
        If fmt IsNot Nothing AndAlso CInt(fmt) = XlFileFormat.xlCSV Then
            ' File.WriteAllText writes UTF-8 without a byte order mark here, whereas Excel's xlCSV
            ' format writes text in the system's ANSI code page.
            File.WriteAllText(fileName, Csv(If(wb.ActiveSheet, wb.Worksheets.List(0))))
        Else
            SaveXml(wb, fileName)
        End If
    End Sub

    ' ---- CSV ----
    Private Sub LoadCsv(ByVal ws As Worksheet, ByVal text As String)
        Dim r As Integer = 1, c As Integer = 1, i As Integer = 0
        Dim field As New StringBuilder, quoted As Boolean = False, inQuotes As Boolean = False
        Dim put = Sub()
                      Dim s As String = field.ToString()
                      ' A quoted field that looks numeric is stored with a leading apostrophe, so
                      ' it stays text in this stub. Excel, when it opens a CSV, converts quoted
                      ' numbers just as it does unquoted ones.
                      If s <> "" Then Call New Range(ws, r, c).SetTyped(r, c, If(quoted AndAlso IsNumeric(s), "'" & s, s))
                      field.Clear() : quoted = False
                  End Sub
        Do While i < text.Length
            Dim ch As Char = text(i)
            If inQuotes Then
                If ch = """"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                    field.Append(""""c) : i += 1
                ElseIf ch = """"c Then
                    inQuotes = False
                Else
                    field.Append(ch)
                End If
            ElseIf ch = """"c Then
                inQuotes = True : quoted = True
            ElseIf ch = ","c Then
                put() : c += 1
            ElseIf ch = vbCr OrElse ch = vbLf Then
                If ch = vbCr AndAlso i + 1 < text.Length AndAlso text(i + 1) = vbLf Then i += 1
                put() : r += 1 : c = 1
            Else
                field.Append(ch)
            End If
            i += 1
        Loop
        put()
    End Sub
    Private Function Csv(ByVal ws As Worksheet) As String
        Dim lr As Integer, lc As Integer
        ws.UsedBounds(lr, lc)
        Dim sb As New StringBuilder
        For r As Integer = 1 To lr
            Dim cells As New List(Of String)
            For c As Integer = 1 To lc
                Dim s As String = CStr(New Range(ws, r, c).Text)
                If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then s = """" & s.Replace("""", """""") & """"
                cells.Add(s)
            Next
            sb.Append(String.Join(",", cells)).Append(vbCrLf)
        Next
        Return sb.ToString()
    End Function

    ' ---- XML Spreadsheet 2003 ----
    Private Sub LoadXml(ByVal wb As Workbook, ByVal text As String)
        Dim doc As New XmlDocument
        doc.LoadXml(text)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("ss", SS) : ns.AddNamespace("x", X)
        Dim styles As New Dictionary(Of String, Dictionary(Of String, Object))
        For Each st As XmlElement In doc.SelectNodes("//ss:Styles/ss:Style", ns)
            ' Only bold, number format and interior colour are kept from each style, whereas Excel
            ' also reads the other font, alignment, border and protection settings.
            Dim f As New Dictionary(Of String, Object)
            Dim font As XmlElement = CType(st.SelectSingleNode("ss:Font", ns), XmlElement)
            If font IsNot Nothing AndAlso font.GetAttribute("Bold", SS) = "1" Then f("Font.Bold") = True
            Dim nf As XmlElement = CType(st.SelectSingleNode("ss:NumberFormat", ns), XmlElement)
            If nf IsNot Nothing AndAlso nf.GetAttribute("Format", SS) <> "" Then f("NumberFormat") = nf.GetAttribute("Format", SS)
            Dim interior As XmlElement = CType(st.SelectSingleNode("ss:Interior", ns), XmlElement)
            If interior IsNot Nothing AndAlso interior.GetAttribute("Color", SS) <> "" Then f("Interior.Color") = Integer.Parse(interior.GetAttribute("Color", SS).TrimStart("#"c), NumberStyles.HexNumber)
            styles(st.GetAttribute("ID", SS)) = f
        Next
        For Each wsEl As XmlElement In doc.SelectNodes("/ss:Workbook/ss:Worksheet", ns)
            Dim ws As Worksheet = wb.Worksheets.AddSheet(wsEl.GetAttribute("Name", SS), -1)
            Dim vis As XmlNode = wsEl.SelectSingleNode("x:WorksheetOptions/x:Visible", ns)
            If vis IsNot Nothing Then ws.Visible = If(vis.InnerText = "SheetVeryHidden", XlSheetVisibility.xlSheetVeryHidden, XlSheetVisibility.xlSheetHidden)
            Dim prot As XmlNode = wsEl.SelectSingleNode("x:WorksheetOptions/x:ProtectContents", ns)
            If prot IsNot Nothing AndAlso prot.InnerText = "True" Then ws.ProtectContents = True
            Dim col As Integer = 0
            For Each ce As XmlElement In wsEl.SelectNodes("ss:Table/ss:Column", ns)
                col = If(ce.GetAttribute("Index", SS) <> "", CInt(ce.GetAttribute("Index", SS)), col + 1)
                If ce.GetAttribute("Width", SS) <> "" Then ws.ColWidths(col) = Double.Parse(ce.GetAttribute("Width", SS), CultureInfo.InvariantCulture) / 5.6
                If ce.GetAttribute("Hidden", SS) = "1" Then ws.ColWidths(col) = 0
                Dim colSt As Dictionary(Of String, Object) = Nothing
                If styles.TryGetValue(ce.GetAttribute("StyleID", SS), colSt) Then ws.ColFmts(col) = New Dictionary(Of String, Object)(colSt, StringComparer.OrdinalIgnoreCase)
            Next
            Dim r As Integer = 0
            For Each re As XmlElement In wsEl.SelectNodes("ss:Table/ss:Row", ns)
                r = If(re.GetAttribute("Index", SS) <> "", CInt(re.GetAttribute("Index", SS)), r + 1)
                If re.GetAttribute("Height", SS) <> "" Then ws.RowHeights(r) = Double.Parse(re.GetAttribute("Height", SS), CultureInfo.InvariantCulture)
                If re.GetAttribute("Hidden", SS) = "1" Then ws.RowHeights(r) = 0
                Dim c As Integer = 0
                For Each ce As XmlElement In re.SelectNodes("ss:Cell", ns)
                    c = If(ce.GetAttribute("Index", SS) <> "", CInt(ce.GetAttribute("Index", SS)), c + 1)
                    Dim cell As Cell = ws.GetCell(r, c, True)
                    Dim st As Dictionary(Of String, Object) = Nothing
                    If styles.TryGetValue(ce.GetAttribute("StyleID", SS), st) Then
                        For Each kv In st
                            cell.Fmt(kv.Key) = kv.Value
                        Next
                    End If
                    Dim data As XmlElement = CType(ce.SelectSingleNode("ss:Data", ns), XmlElement)
                    If data IsNot Nothing Then cell.Value = DataValue(data.GetAttribute("Type", SS), data.InnerText)
                    If ce.GetAttribute("Formula", SS) <> "" Then cell.Formula = FromR1C1(ce.GetAttribute("Formula", SS), r, c)
                    If ce.GetAttribute("HRef", SS) <> "" Then cell.Hyperlink = ce.GetAttribute("HRef", SS)
                    Dim cm As XmlNode = ce.SelectSingleNode("ss:Comment/ss:Data", ns)
                    If cm IsNot Nothing Then cell.Comment = cm.InnerText
                    ' In this stub MergeAcross only skips the covered columns and MergeDown is not
                    ' read, whereas Excel merges those cells.
                    Dim across As String = ce.GetAttribute("MergeAcross", SS)
                    If across <> "" Then c += CInt(across)
                Next
            Next
        Next
        If wb.Worksheets.Count = 0 Then wb.Worksheets.AddSheet("Sheet1", -1)
        Dim act As XmlNode = doc.SelectSingleNode("/ss:Workbook/x:ExcelWorkbook/x:ActiveSheet", ns)
        wb.ActiveSheetValue = wb.Worksheets.List(If(act Is Nothing, 0, Math.Min(CInt(act.InnerText), wb.Worksheets.Count - 1)))
    End Sub
    Private Function DataValue(ByVal type As String, ByVal s As String) As Object
        Select Case type
            Case "Number" : Return Double.Parse(s, CultureInfo.InvariantCulture)
            Case "Boolean" : Return s = "1" OrElse String.Equals(s, "true", StringComparison.OrdinalIgnoreCase)
            Case "DateTime" : Return Date.Parse(s, CultureInfo.InvariantCulture)
            Case Else : Return If(s = "", Nothing, s)
        End Select
    End Function

    Private Sub SaveXml(ByVal wb As Workbook, ByVal fileName As String)
        Dim styleIds As New Dictionary(Of String, String)
        Dim styleOf = Function(fmt As Dictionary(Of String, Object)) As String
                          Dim bold As Boolean = fmt.ContainsKey("Font.Bold") AndAlso CBool(fmt("Font.Bold"))
                          Dim nf As String = If(fmt.ContainsKey("NumberFormat"), CStr(fmt("NumberFormat")), "General")
                          Dim color As String = If(fmt.ContainsKey("Interior.Color"), "#" & CInt(fmt("Interior.Color")).ToString("X6"), "")
                          If Not bold AndAlso nf = "General" AndAlso color = "" Then Return ""
                          Dim k As String = bold & "|" & nf & "|" & color
                          If Not styleIds.ContainsKey(k) Then styleIds(k) = "s" & (21 + styleIds.Count)
                          Return styleIds(k)
                      End Function
        For Each ws As Worksheet In wb.Worksheets.List
            For Each fmt In ws.CellMap.Values.Select(Function(cell) cell.Fmt).Concat(ws.ColFmts.Values)
                styleOf(fmt)
            Next
        Next
        Dim settings As New XmlWriterSettings With {.Indent = True, .Encoding = New UTF8Encoding(False), .NewLineHandling = NewLineHandling.Entitize}
        Using w As XmlWriter = XmlWriter.Create(fileName, settings)
            w.WriteStartDocument()
            w.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
            w.WriteStartElement("Workbook", SS)
            w.WriteAttributeString("xmlns", "ss", Nothing, SS)
            w.WriteAttributeString("xmlns", "x", Nothing, X)
            w.WriteStartElement("ExcelWorkbook", X)
            w.WriteElementString("ActiveSheet", X, CStr(Math.Max(wb.Worksheets.List.IndexOf(wb.ActiveSheet), 0)))
            w.WriteEndElement()
            w.WriteStartElement("Styles", SS)
            For Each kv In styleIds
                Dim p As String() = kv.Key.Split("|"c)
                w.WriteStartElement("Style", SS) : w.WriteAttributeString("ID", SS, kv.Value)
                If p(0) = "True" Then w.WriteStartElement("Font", SS) : w.WriteAttributeString("Bold", SS, "1") : w.WriteEndElement()
                If p(2) <> "" Then w.WriteStartElement("Interior", SS) : w.WriteAttributeString("Color", SS, p(2)) : w.WriteAttributeString("Pattern", SS, "Solid") : w.WriteEndElement()
                If p(1) <> "General" Then w.WriteStartElement("NumberFormat", SS) : w.WriteAttributeString("Format", SS, p(1)) : w.WriteEndElement()
                w.WriteEndElement()
            Next
            w.WriteEndElement()
            For Each ws As Worksheet In wb.Worksheets.List
                w.WriteStartElement("Worksheet", SS) : w.WriteAttributeString("Name", SS, ws.Name)
                w.WriteStartElement("Table", SS)
                For Each col In ws.ColWidths.Keys.Union(ws.ColFmts.Keys).OrderBy(Function(x) x)
                    w.WriteStartElement("Column", SS) : w.WriteAttributeString("Index", SS, CStr(col))
                    Dim colSid As String = If(ws.ColFmts.ContainsKey(col), styleOf(ws.ColFmts(col)), "")
                    If colSid <> "" Then w.WriteAttributeString("StyleID", SS, colSid)
                    Dim width As Double
                    If ws.ColWidths.TryGetValue(col, width) Then
                        If width = 0 Then w.WriteAttributeString("Hidden", SS, "1") Else w.WriteAttributeString("Width", SS, (width * 5.6).ToString(CultureInfo.InvariantCulture))
                    End If
                    w.WriteEndElement()
                Next
                Dim rows = ws.CellMap.Keys.Select(Function(k) CInt(k >> 15)).Union(ws.RowHeights.Keys).Distinct().OrderBy(Function(x) x)
                For Each r As Integer In rows
                    w.WriteStartElement("Row", SS) : w.WriteAttributeString("Index", SS, CStr(r))
                    Dim h As Double
                    If ws.RowHeights.TryGetValue(r, h) Then
                        If h = 0 Then w.WriteAttributeString("Hidden", SS, "1") Else w.WriteAttributeString("Height", SS, h.ToString(CultureInfo.InvariantCulture))
                    End If
                    Dim rr As Integer = r
                    For Each k In ws.CellMap.Keys.Where(Function(x) CInt(x >> 15) = rr).OrderBy(Function(x) x)
                        Dim c As Integer = CInt(k And 32767), cell As Cell = ws.CellMap(k)
                        If Not cell.HasContent AndAlso cell.Hyperlink Is Nothing AndAlso styleOf(cell.Fmt) = "" Then Continue For
                        w.WriteStartElement("Cell", SS) : w.WriteAttributeString("Index", SS, CStr(c))
                        Dim sid As String = styleOf(cell.Fmt)
                        If sid <> "" Then w.WriteAttributeString("StyleID", SS, sid)
                        If cell.Formula IsNot Nothing Then w.WriteAttributeString("Formula", SS, ToR1C1(cell.Formula, r, c))
                        If cell.Hyperlink IsNot Nothing Then w.WriteAttributeString("HRef", SS, cell.Hyperlink)
                        If cell.Value IsNot Nothing Then
                            w.WriteStartElement("Data", SS)
                            If TypeOf cell.Value Is Double Then
                                w.WriteAttributeString("Type", SS, "Number") : w.WriteString(CDbl(cell.Value).ToString("R", CultureInfo.InvariantCulture))
                            ElseIf TypeOf cell.Value Is Boolean Then
                                w.WriteAttributeString("Type", SS, "Boolean") : w.WriteString(If(CBool(cell.Value), "1", "0"))
                            ElseIf TypeOf cell.Value Is Date Then
                                w.WriteAttributeString("Type", SS, "DateTime") : w.WriteString(CDate(cell.Value).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture))
                            Else
                                w.WriteAttributeString("Type", SS, "String") : w.WriteString(CStr(cell.Value))
                            End If
                            w.WriteEndElement()
                        End If
                        If cell.Comment IsNot Nothing Then
                            w.WriteStartElement("Comment", SS)
                            w.WriteElementString("Data", SS, cell.Comment)
                            w.WriteEndElement()
                        End If
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
                w.WriteStartElement("WorksheetOptions", X)
                If CInt(ws.Visible) = XlSheetVisibility.xlSheetHidden Then w.WriteElementString("Visible", X, "SheetHidden")
                If CInt(ws.Visible) = XlSheetVisibility.xlSheetVeryHidden Then w.WriteElementString("Visible", X, "SheetVeryHidden")
                If ws.ProtectContents Then w.WriteElementString("ProtectContents", X, "True")
                w.WriteEndElement()
                w.WriteEndElement()
            Next
            w.WriteEndElement()
        End Using
    End Sub

    ' The file format writes formulas in R1C1 form relative to their cell.
    Private ReadOnly A1 As New Regex("(?<![A-Za-z0-9_""!.$])(\$?)([A-Za-z]{1,3})(\$?)([0-9]+)(?![0-9A-Za-z_(""])")
    Private ReadOnly RC As New Regex("(?<![A-Za-z0-9_""])R(\[-?[0-9]+\]|[0-9]+)?C(\[-?[0-9]+\]|[0-9]+)?(?![A-Za-z0-9_(""])")
    Function ToR1C1(ByVal f As String, ByVal r As Integer, ByVal c As Integer) As String
        Return A1.Replace(f, Function(m)
                                 Dim cc As Integer = _Worksheet.ColumnNumber(m.Groups(2).Value), rr As Integer = CInt(m.Groups(4).Value)
                                 Dim rp As String = If(m.Groups(3).Value = "$", "R" & rr, If(rr = r, "R", "R[" & (rr - r) & "]"))
                                 Dim cp As String = If(m.Groups(1).Value = "$", "C" & cc, If(cc = c, "C", "C[" & (cc - c) & "]"))
                                 Return rp & cp
                             End Function)
    End Function
    Function FromR1C1(ByVal f As String, ByVal r As Integer, ByVal c As Integer) As String
        Return RC.Replace(f, Function(m)
                                 Dim rp As String = m.Groups(1).Value, cp As String = m.Groups(2).Value
                                 Dim rr As String = If(rp = "", CStr(r), If(rp.StartsWith("["), CStr(r + CInt(rp.Trim("["c, "]"c))), "$" & rp))
                                 Dim cc As String = If(cp = "", _Worksheet.ColumnLetters(c), If(cp.StartsWith("["), _Worksheet.ColumnLetters(c + CInt(cp.Trim("["c, "]"c))), "$" & _Worksheet.ColumnLetters(CInt(cp))))
                                 Return cc & rr
                             End Function)
    End Function
End Module
