''' <summary>
''' Builds and serves a map from tag ID to the cell on the active Excel sheet that holds that tag's
''' header value. ActiveSheetLoadHeader walks the sheet's cell comments and passes each one to
''' CheckHeaderCommentForTags. That method reads a tag name from the comment and records the cell
''' position, the per-tag flags and, optionally, a converted cell value in headerCells. The getters
''' then answer from that dictionary, either converting the stored value or reading the cell text
''' again. WriteToCellValueByTagID and ClearData write back to the mapped cells, and WriteSummary
''' lists every mapping. LastCellRef is shared state set by the two value getters, and reset or a
''' new load empties the map, so lookups depend on a prior load.
''' </summary>
Public Class zHeaderMappings


    ''' <summary>
    ''' One mapping entry: the header cell as an A1-style reference plus row and column, the tag-row
    ''' column whose comment names the same tag, the value captured at load time, and flags copied
    ''' from the tag definition and comment options.
    ''' </summary>
    Class headerrTags
        Public HeaderCellRef As String = ""
        Public Row As Long = 0
        Public Col As Long = 0
        ''' <summary>
        ''' Column of the matching comment in the tag row, or 0 when none was seen; WriteSummary
        ''' shows it and WriteToCellValueByTagID offsets from it.
        ''' </summary>
        Public TagRowCol As Long = 0
        Public CellValueFromHeader As Object
        Public DontClear As Boolean = False
        Public RemoveCodeAtStart As Boolean = False
        Public DataTypeID As dataType
        Public InTagRow As Boolean = False
        Public InHeader As Boolean = False
    End Class
    ''' <summary>
    ''' Keyed by tag ID, so there is one entry per tag; the first comment found for a tag creates
    ''' the entry, and later ones only update its tag-row fields.
    ''' </summary>
    Public headerCells As New Dictionary(Of Long, headerrTags)
    ''' <summary>
    ''' Holds the cell reference behind the last value returned by either value getter, or "" when
    ''' the tag had no mapped cell.
    ''' </summary>
    Public LastCellRef As String = ""

    Public Sub reset()
        headerCells.Clear()
        LastCellRef = ""
    End Sub
    ''' <summary>
    ''' Blanks every mapped cell except those flagged DontClear, those on the tag row and those
    ''' holding a formula, so template formulas and tag text survive.
    ''' </summary>
    Public Sub ClearData()
        For Each sValue As KeyValuePair(Of Long, headerrTags) In headerCells
            Dim info As headerrTags = sValue.Value
            If info.HeaderCellRef <> "" Then
                If info.DontClear = False Then
                    ' An entry created from a tag-row comment has Row equal to the tag row, and
                    ' clearing it would erase the tag text written there.
                    If templateStructure.PostTrans_TagRow <> info.Row Then
                        If excelHelper.ActiveSheetGetCellContainsFormulaByRange(info.HeaderCellRef) = False Then
                            excelHelper.ActiveSheetSetCellTextRange(info.HeaderCellRef, "")
                        End If
                    End If
                End If
            End If
            info = Nothing
        Next
    End Sub


    ''' <summary>
    ''' Returns the code that Tools.Text.ExtractCode takes from the comment anchored at row/col,
    ''' split at line feed, or "" if no comment is there. On Error Resume Next makes any failure
    ''' during the scan also end in "".
    ''' </summary>
    Function ActiveSheetGetCommentFromCell(row As Long, col As Long) As String
        On Error Resume Next

        Dim r As String = ""
        LastErrorPosition2 = "DoesCellHaveComment "
        Dim xApp As Object = excelHelper.Excel
        Dim wS As Excel._Worksheet = CType(excelHelper.ActiveWindow.ActiveSheet, Excel._Worksheet)
        Dim xComment As Excel.Comment
        ' Only the Worksheet of this range is used, so the loop visits every comment on the sheet,
        ' not just those above the tag row.
        Dim xComments As Excel.Worksheet = wS.Range("A1:Z" & CStr(templateStructure.PostTrans_TagRow - 1)).Worksheet
        xComment = Nothing
        For Each xComment In xComments.Comments
            Dim xRng As Excel.Range = CType(xComment.Parent, Excel.Range)
            If row = xRng.Row And col = xRng.Column Then
                r = Tools.Text.ExtractCode(xComment.Text, False, vbLf)
                Exit For
            End If
        Next
        'If error then no comment
        Runtime.InteropServices.Marshal.ReleaseComObject(xComments)
        Runtime.InteropServices.Marshal.ReleaseComObject(xComment)
        xApp = Nothing
        Runtime.InteropServices.Marshal.ReleaseComObject(wS)
        Return r
    End Function


    ''' <summary>
    ''' Rebuilds headerCells from the active sheet's comments. ReadCellValue controls whether header
    ''' values are captured, and AtStartOfTransaction gates the tag-row repair. Returns True when an
    ''' empty tag-row cell was rewritten, in which case the user is asked to retry.
    ''' </summary>
    Function ActiveSheetLoadHeader(Optional ReadCellValue As Boolean = True, Optional AtStartOfTransaction As Boolean = True,
                                    Optional JustDoHeader As Boolean = False) As Boolean
        setLastPos("", "ActiveSheetLoadHeader : Load contents")

        Dim xApp As Object = excelHelper.Excel
        Dim wS As Excel._Worksheet = CType(excelHelper.ActiveWindow.ActiveSheet, Excel._Worksheet)
        headerCells.Clear()

        ' Sheet contents are loaded only when not already present, passing the row after the tag
        ' row.
        If IsNothing(templateStructure.ActiveSheetContents) Then templateStructure.ActiveSheetContentsLoad(templateStructure.PostTrans_TagRow + 1)
        'Now find comments and tags
        Dim xComment As Excel.Comment
        ' As in ActiveSheetGetCommentFromCell, all comments on the sheet arrive here, which is why
        ' comments on the tag row itself can reach the first branch below.
        Dim xComments As Excel.Worksheet = wS.Range("A1:Z" & CStr(templateStructure.PostTrans_TagRow - 1)).Worksheet
        xComment = Nothing
        Dim TagsHaveBeenChanged As Boolean = False
        For Each xComment In xComments.Comments

            Dim xRng As Excel.Range = CType(xComment.Parent, Excel.Range)

            Dim rw As Long = xRng.Row
            ' Tag-row comments mark TagRowCol and InTagRow; comments on any other row create
            ' entries with InHeader set.
            If rw = templateStructure.PostTrans_TagRow Then
                ' Leaves the loop at the first tag-row comment, so any comment enumerated after it
                ' is skipped, whichever row it is in.
                If JustDoHeader = True Then Exit For
                CheckHeaderCommentForTags(xComment.Text, rw, xRng.Column, ReadCellValue, True, TagsHaveBeenChanged, AtStartOfTransaction)
            Else
                CheckHeaderCommentForTags(xComment.Text, rw, xRng.Column, ReadCellValue, False, TagsHaveBeenChanged, AtStartOfTransaction)
            End If
        Next

        Runtime.InteropServices.Marshal.ReleaseComObject(xComments)
        If xComment IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(xComment)
        xApp = Nothing
        Runtime.InteropServices.Marshal.ReleaseComObject(wS)
        ActiveSheetLoadHeader = TagsHaveBeenChanged

        If TagsHaveBeenChanged = True Then MsgBox("PostTrans has fixed the Tag row alteration you have made... Please try operation again..." & vbNewLine & vbNewLine &
               "If you wish to delete tag then delete the comment from cell in row " & templateStructure.PostTrans_TagRow, vbInformation, ApplicationName)
    End Function

    ''' <summary>
    ''' Collects the comma-separated names of tags that are both Required and HeaderOnly but have no
    ''' header cell reference. It shows them in a message and returns False if any are found;
    ''' otherwise it returns True.
    ''' </summary>
    Function validateHeaderTags() As Boolean
        validateHeaderTags = False
        Dim MissingTags As String = ""
        For Each sValue As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim tag As zTag = sValue.Value

            If tag.Required Then
                If tag.HeaderOnly Then
                    ' Uses the transHeaderMappings instance rather than this object's map. An
                    ' entry known only from the tag row also counts as missing, because
                    ' GetHeaderCellRefByTagID requires InHeader.
                    If transHeaderMappings.GetHeaderCellRefByTagID(tag.TagID) = "" Then
                        If MissingTags <> "" Then MissingTags &= ", "
                        MissingTags &= tag.PostransName
                    End If
                End If
            End If
            tag = Nothing
        Next

        If MissingTags <> "" Then
            MsgBox("The header is missing some required tags..." & MissingTags & vbNewLine & vbNewLine &
                   "Please add the following tags:" & MissingTags, vbCritical, ApplicationName & " VALIDATION")
        Else : validateHeaderTags = True
        End If

    End Function


    ''' <summary>
    ''' Reads the cell's current text rather than the value stored at load, and takes
    ''' RemoveCodeAtStart from the caller rather than from the entry. It returns "" when the tag is
    ''' unmapped or has no cell reference.
    ''' </summary>
    Function GetHeaderCellValueStringDirectByTagID(TagID As Long, Optional RemoveCodeAtStart As Boolean = False)
        GetHeaderCellValueStringDirectByTagID = ""
        LastCellRef = ""
        If headerCells.ContainsKey(TagID) Then
            Dim info As headerrTags = headerCells(TagID)
            If info.HeaderCellRef <> "" Then
                GetHeaderCellValueStringDirectByTagID = excelHelper.ActiveSheetGetCellTextByRange(info.HeaderCellRef)
                If RemoveCodeAtStart = True Then

                    ' The return variable itself is passed to Tools.Text.ExtractCodeIfNeedBe with
                    ' a comma separator.
                    Tools.Text.ExtractCodeIfNeedBe(GetHeaderCellValueStringDirectByTagID, ",")
                End If
                LastCellRef = info.HeaderCellRef
            End If
            info = Nothing
        End If
    End Function

    ''' <summary>
    ''' Converts the value captured at load time according to DataTypeID. Yes/no types look only at
    ''' the first letter, case-insensitively. For example, "true" gives True under tYesNoTF but 0
    ''' under tYesNo10, and "yes" gives -1 under tYesNo_10. Data types not listed return Nothing,
    ''' yet LastCellRef is still set.
    ''' </summary>
    Function GetHeaderCellValueByTagID(TagID As Long) As Object
        GetHeaderCellValueByTagID = Nothing
        LastCellRef = ""
        If headerCells.ContainsKey(TagID) Then
            Dim info As headerrTags = headerCells(TagID)
            If info.HeaderCellRef <> "" Then

                Select Case info.DataTypeID
                    Case dataType.tDate, dataType.tDateBlank
                        ' CDate, CDbl and CInt raise an error when the stored value cannot be
                        ' converted to that type.
                        GetHeaderCellValueByTagID = CDate(info.CellValueFromHeader)

                    Case dataType.tText, dataType.tMemo
                        GetHeaderCellValueByTagID = CStr(info.CellValueFromHeader)
                        If info.RemoveCodeAtStart = True Then

                            Tools.Text.ExtractCodeIfNeedBe(GetHeaderCellValueByTagID, ",")
                        End If

                    Case dataType.tDouble, dataType.tCurrency
                        GetHeaderCellValueByTagID = CDbl(info.CellValueFromHeader)

                    ' CInt rounds halves to even, so a stored 2.5 becomes 2 and 3.5 becomes 4.
                    Case dataType.tInteger
                        GetHeaderCellValueByTagID = CInt(info.CellValueFromHeader)

                    Case dataType.tYesNoTF
                        If UCase(Left(CStr(info.CellValueFromHeader), 1)) = "Y" Or UCase(Left(CStr(info.CellValueFromHeader), 1)) = "T" Then
                            GetHeaderCellValueByTagID = True
                        Else : GetHeaderCellValueByTagID = False
                        End If

                    Case dataType.tYesNo10
                        If UCase(Left(CStr(info.CellValueFromHeader), 1)) = "Y" Then
                            GetHeaderCellValueByTagID = 1
                        Else : GetHeaderCellValueByTagID = 0
                        End If
                    Case dataType.tYesNo_10
                        If UCase(Left(CStr(info.CellValueFromHeader), 1)) = "Y" Then
                            GetHeaderCellValueByTagID = -1
                        Else : GetHeaderCellValueByTagID = 0
                        End If

                End Select
                LastCellRef = info.HeaderCellRef
            End If
            info = Nothing
        End If
    End Function

    ''' <summary>
    ''' True even for entries that came only from a tag-row comment; IsHeaderTagIDinHeader makes
    ''' that distinction.
    ''' </summary>
    Public Function IsHeaderTagIDMapped(TagID As Long) As Boolean
        IsHeaderTagIDMapped = False
        If headerCells.ContainsKey(TagID) Then
            IsHeaderTagIDMapped = True
        End If
    End Function

    ''' <summary>
    ''' InHeader is set only when the first comment found for the tag was outside the tag row.
    ''' </summary>
    Public Function IsHeaderTagIDinHeader(TagID As Long) As Boolean
        IsHeaderTagIDinHeader = False
        If headerCells.ContainsKey(TagID) Then
            Dim info As headerrTags = headerCells(TagID)
            If info.InHeader = True Then
                IsHeaderTagIDinHeader = True
            End If
            info = Nothing
        End If
    End Function



    ''' <summary>
    ''' Returns "" for tag-row-only entries even though their HeaderCellRef is filled in.
    ''' </summary>
    Public Function GetHeaderCellRefByTagID(TagID As Long) As String
        GetHeaderCellRefByTagID = ""
        If headerCells.ContainsKey(TagID) Then
            Dim info As headerrTags = headerCells(TagID)
            If info.InHeader = True Then
                GetHeaderCellRefByTagID = info.HeaderCellRef
            End If
            info = Nothing
        End If
    End Function
    ''' <summary>
    ''' r and c are left unchanged when the result is False.
    ''' </summary>
    Public Function GetHeaderCell_RC_ByTagID(TagID As Long, ByRef r As Long, ByRef c As Long) As Boolean
        GetHeaderCell_RC_ByTagID = False
        If headerCells.ContainsKey(TagID) Then
            Dim info As headerrTags = headerCells(TagID)
            If info.InHeader = True Then
                r = info.Row
                c = info.Col
                GetHeaderCell_RC_ByTagID = True
            End If
            info = Nothing
        End If
    End Function

    ''' <summary>
    ''' The comment text up to the first line feed is the long tag, and zTagNameOption takes the tag
    ''' name from it. Unknown names and tags that are neither HeaderTab nor IsARelated are ignored.
    ''' Known tags either update an existing entry or create a new one.
    ''' </summary>
    Private Sub CheckHeaderCommentForTags(Comment As String, r As Long, c As Long, ReadCellValue As Boolean, ProcessingInTagRow As Boolean, ByRef TagsHaveBeenChanged As Boolean, AtStartOfTransaction As Boolean)
        Dim LongTag As String
        LongTag = Tools.Text.ExtractCode(Comment, False, vbLf) 'We extract at line feed as we are not sure what the format is
        Dim TagOption As New zTagNameOption
        Dim TagName As String = TagOption.getTagName(LongTag, 0)
        Dim tag As zTag = templateStructure.tagDefinitions.GetTagByName(TagName, False)
        If Not IsNothing(tag) Then
            With tag
                If .HeaderTab = True Or .IsARelated = True Then 'This Tag is a Header Tag Or the equiv related in entity/tag (related data on line is also stored - eg DeliveryDate)

                    ' Order matters here. If a tag's tag-row comment is met first, its entry
                    ' points into the tag row with InHeader False. A later header comment for the
                    ' same tag then only overwrites TagRowCol with the header column.
                    If headerCells.ContainsKey(.TagID) Then
                        Dim info As headerrTags = headerCells(.TagID)
                        info.TagRowCol = c
                        info.InTagRow = True
                        info = Nothing
                    Else
                        Dim info As New headerrTags
                        With info
                            ' For example, c = 3 and r = 5 give the reference "C5".
                            Dim ColumnLetter As String = excelHelper.FuncGetColumnLetterFromNumber(c)
                            .HeaderCellRef = ColumnLetter & CStr(r)
                            .Col = c
                            .Row = r


                            'This code introduced on 15/12/2016
                            If tag.ProVersion = True Then
                                If registration.isProVersion("Tag in Header:" & tag.PostransName & " - " & tag.Description, True) = False Then
                                End If
                            End If


                            ' The DontClear flag comes from the options parsed out of the comment,
                            ' not from the tag definition.
                            .DontClear = TagOption.headerCellDontClearEnabled
                            .RemoveCodeAtStart = tag.RemoveCodeAtStart
                            .DataTypeID = tag.DataTypeID
                            If ProcessingInTagRow = True Then
                                .TagRowCol = c
                                .InTagRow = True
                                If AtStartOfTransaction = True Then
                                    'only at start of transaction to avoid updating more than once!!!!! - can cause a problem!!!
                                    Dim cv As String = excelHelper.ActiveSheetGetCellTextByRef(r, c)
                                    ' An empty tag-row cell gets the parsed tag option written
                                    ' back into it.
                                    If cv = "" Then
                                        excelHelper.ActiveSheetSetCellTextRef(r, c, TagOption)
                                        ' Makes ActiveSheetLoadHeader return True and show the
                                        ' message asking the user to retry.
                                        TagsHaveBeenChanged = True
                                    End If
                                End If

                            Else : .InHeader = True
                            End If
                            ' Values are captured only for header cells, through the tag's own
                            ' conversion, which receives the column letter as well.
                            If ReadCellValue = True And ProcessingInTagRow = False Then
                                .CellValueFromHeader = tag.GetValueForTagWithConversion(r, c, ColumnLetter, True, False)
                            End If
                        End With
                        headerCells.Add(.TagID, info)
                    End If
                End If
            End With
        End If
        TagOption = Nothing
    End Sub

    ''' <summary>
    ''' Tries up to three sources in order. First, when Row &gt; 0, it reads the tag's own column on
    ''' that row. Next, when LookupColForValue is set, it walks upward from Row-1 to the data start
    ''' row in that column; for example, Row 10 with data starting at row 6 checks rows 9, 8, 7 and
    ''' 6. Last, it reads the mapped header cell. "#INVALID" remains only when no read happens.
    ''' </summary>
    Public Function readHeaderValue(TagID As Long, Optional Row As Long = 0, Optional LookupColForValue As Boolean = False) As Object
        LastErrorPosition2 = "readHeaderValue sage 1 TagID:" & TagID
        readHeaderValue = "#INVALID"
        Dim Newway As Boolean = False
        Dim t As zTag = templateStructure.tagDefinitions.GetTagByID(TagID)

        If Row > 0 Then
            'new trying tag column first
            If t.ExcelColumnNo > 0 Then
                readHeaderValue = excelHelper.ActiveSheetGetCellTextByRef(Row, t.ExcelColumnNo)
                Dim ConvertList As String = t.ConversionList
                ' A non-empty ConversionList means the text may carry a leading code, which is
                ' stripped at the comma.
                If ConvertList <> "" Then Tools.Text.ExtractCodeIfNeedBe(readHeaderValue, ",")
                If readHeaderValue <> "" Then Exit Function 'no further lookup if it has a value
            End If
        End If
        If LookupColForValue = True And t.ExcelColumnNo > 0 Then
            'Lookup
            'Find the section header
            For r As Long = Row - 1 To templateStructure.PostTrans_DataStartRow Step -1
                readHeaderValue = excelHelper.ActiveSheetGetCellTextByRef(r, t.ExcelColumnNo)

                If readHeaderValue <> "" Then
                    Dim ConvertList As String = t.ConversionList
                    If ConvertList <> "" Then Tools.Text.ExtractCodeIfNeedBe(readHeaderValue, ",")
                    Exit Function
                End If

            Next
        End If

        Dim HeaderCellRef As String = ""
        If Newway = False Then
            If transHeaderMappings.headerCells.ContainsKey(TagID) Then
                ' A mapping on the tag row ends the search, returning whatever the earlier steps
                ' left: "#INVALID", or "" from an empty read.
                If transHeaderMappings.headerCells(TagID).Row = templateStructure.PostTrans_TagRow Then Exit Function
                HeaderCellRef = transHeaderMappings.headerCells(TagID).HeaderCellRef
            End If
            If HeaderCellRef <> "" Then
                readHeaderValue = excelHelper.ActiveSheetGetCellTextByRange(HeaderCellRef)
                Dim ConvertList As String = t.ConversionList
                If ConvertList <> "" Then Tools.Text.ExtractCodeIfNeedBe(readHeaderValue, ",")
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes to the mapped cell and returns True whenever the tag is mapped, even if no reference
    ''' was available; it returns False when unmapped. During extraction, a tag flagged
    ''' EdDontExtractTo is redirected 26 columns right of its tag-row column on the entry's row. For
    ''' example, TagRowCol 3 and Row 5 give "AC5".
    ''' </summary>
    Public Function WriteToCellValueByTagID(TagID As Long, valueStr As String, Optional ExtractInTransaction As Boolean = False) As Boolean
        'find if column in header & use to write...

        If headerCells.ContainsKey(TagID) Then
            Dim info As headerrTags = headerCells(TagID)
            Dim CellRef As String = info.HeaderCellRef
            If ExtractInTransaction = True Then
                Dim IsBlocked As Boolean = templateStructure.tagDefinitions.GetTagByID(TagID).EdDontExtractTo
                If IsBlocked = True Then
                    CellRef = excelHelper.FuncGetColumnLetterFromNumber(info.TagRowCol + 26) & info.Row
                End If

            End If
            If CellRef <> "" Then
                excelHelper.ActiveSheetSetCellTextRange(CellRef, valueStr)
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Replaces or adds to the stored value only, leaving the sheet untouched. Empty input is
    ''' ignored, but the result is still True for a mapped tag. With Object operands, += adds
    ''' numbers but joins two strings, so 2 and 3 give 5 while "2" and "3" give "23".
    ''' </summary>
    Function OverideHeaderValue(CellValue As Object, TagID As Long, Optional addToExistingValue As Boolean = False) As Boolean
        If headerCells.ContainsKey(TagID) Then
            If CStr(CellValue) <> "" Then
                If addToExistingValue = True Then
                    headerCells(TagID).CellValueFromHeader += CellValue
                Else
                    headerCells(TagID).CellValueFromHeader = CellValue
                End If

            End If
            Return True
        End If

    End Function

    ''' <summary>
    ''' The loop does not stop on a match, so the tag of the last matching entry is returned, or
    ''' Nothing when none matches. Row and Col are the tag-row cell for entries first seen there.
    ''' </summary>
    Function findTagByRC(Row As Long, Col As Long) As zTag
        'For Import Stuff - find what tag is associated to Header Row/Col
        For Each sValue As KeyValuePair(Of Long, headerrTags) In headerCells
            Dim info As headerrTags = sValue.Value
            If info.Col = Col And info.Row = Row Then
                findTagByRC = templateStructure.tagDefinitions.GetTagByID(sValue.Key)
            End If
            info = Nothing
        Next
    End Function

    ''' <summary>
    ''' Adds one summary item per entry that has a cell reference. When a tag-row column is known,
    ''' its letter is appended to the value, as in "100&lt;br&gt;Col:C"; an empty stored value shows
    ''' as "".
    ''' </summary>
    Sub WriteSummary(summaryHead As ImportTransSummaryMapping)
        For Each sValue As KeyValuePair(Of Long, headerrTags) In headerCells
            Dim info As headerrTags = sValue.Value
            If info.HeaderCellRef <> "" Then
                Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(sValue.Key)
                Dim v As String = CStr(info.CellValueFromHeader)
                If info.TagRowCol > 0 Then
                    v &= "<br>Col:" & excelHelper.FuncGetColumnLetterFromNumber(info.TagRowCol)
                End If

                summaryHead.AddItem(tag.PostransName, tag.Description, info.HeaderCellRef, v)

            End If
            info = Nothing
        Next
    End Sub
End Class
