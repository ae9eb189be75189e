''' <summary>
''' Collects the filter criteria typed into a worksheet's filter row, plus a set of primary-key
''' codes. AddFilter parses each cell's text into a zTagsFilterRec keyed by tag ID, and GetWhereText
''' turns the collected records back into a readable summary joined with AND. WriteFilterLine writes
''' the "Filter Row:" label, its help comment and its formatting through excelHelper, and can append
''' a dot to the label that WriteFilterLine_HasChanged later reads back. ReadTagLineResetColumns
''' must run before the filter row is parsed again, because adding a second filter for the same tag
''' ID throws.
''' </summary>
Public Class zTagsFilter

    ''' <summary>
    ''' Keyed by tag ID, so each tag column carries at most one filter.
    ''' </summary>
    Public filterList As New Dictionary(Of Long, zTagsFilterRec)
    ''' <summary>
    ''' Used as a set of codes: the stored value is always 1 and only the keys are read.
    ''' </summary>
    Public primmaryKeyList As New Dictionary(Of String, Integer)
    Public LastExtractRowWasFiltered As Boolean = False

    ''' <summary>
    ''' Clears only the filters; the primary-key list is kept until PrimaryKeyListClear is called.
    ''' </summary>
    Public Sub ReadTagLineResetColumns()
        filterList.Clear()
    End Sub

    ''' <summary>
    ''' Each filter contributes its PostransName, an operator word and its match value, joined to
    ''' the others by AND; e.g. a text tag Name with *LTD* gives Name contains 'LTD'. Returns None
    ''' when there are no filters.
    ''' </summary>
    Public Function GetWhereText() As String
        Dim returnText As New Text.StringBuilder

        For Each item As KeyValuePair(Of Long, zTagsFilterRec) In filterList
            Dim fieldName As String = ""
            With item.Value

                If returnText.Length > 0 Then returnText.Append(" AND ")
                returnText.Append(.PostransName)
                Dim addFieldVal As Boolean = False
                'fNone = 0
                'fEquals = 1
                'fbegins = 2
                'fcontains = 3
                'fGreaterThan = 4
                'fLessThan = 5
                'fBetween = 6
                'fLessGreaterThan = 7

                Select Case .filterType
                    Case zTagsFilterRec.filterTypes.fBegins : returnText.Append(" begins with ")
                    Case zTagsFilterRec.filterTypes.fContains : returnText.Append(" contains ")
                    Case zTagsFilterRec.filterTypes.fEquals : returnText.Append(" = ")
                    Case zTagsFilterRec.filterTypes.fGreaterThan : returnText.Append(" > ")
                    Case zTagsFilterRec.filterTypes.fLessThan : returnText.Append(" < ")
                    Case zTagsFilterRec.filterTypes.fLessGreaterThan : returnText.Append(" <> ")
                    ' Between has no operator word: the whole original text, such as 2000 TO 4000,
                    ' is appended and the value step below is skipped.
                    Case zTagsFilterRec.filterTypes.fBetween
                        returnText.Append(.OriginalText)
                        addFieldVal = True
                End Select

                If addFieldVal = False Then
                    Select Case .DataTypeID
                        ' Dates show the computed match date rather than the typed day offset.
                        Case dataType.tDate, dataType.tDateBlank
                            returnText.Append(Format(.filterMatchDate, "ddd dd MMM yyyy"))
                        Case dataType.tText, dataType.tMemo
                            returnText.Append("'" & .filterMatchValue & "'")
                        Case Else
                            returnText.Append(.filterMatchValue)

                    End Select
                End If

            End With
        Next

        If returnText.Length > 0 Then
            Return returnText.ToString
        Else
            Return "None"
        End If
    End Function
    ''' <summary>
    ''' The trailing dot is the marker WriteFilterLine adds to the label in row 2, column 1, so its
    ''' presence is what this reports.
    ''' </summary>
    Public Function WriteFilterLine_HasChanged() As Boolean
        Dim CurrentsettingN As String = excelHelper.ActiveSheetGetCellTextByRef(2, 1)

        If InStr(CurrentsettingN, ".", CompareMethod.Text) > 0 Then Return True Else Return False
    End Function
    ''' <summary>
    ''' TagHasBeenAdded enables the static-template check. simplySettingFlag writes only the label
    ''' and skips the comments and formatting.
    ''' </summary>
    Public Sub WriteFilterLine(ByVal TagHasBeenAdded As Boolean, Optional simplySettingFlag As Boolean = False)
        If templateStructure.TemplateType_NoFilter = True Then
            Exit Sub
        End If

        Dim myComment As String _
            = "When extracting data, filter criteria can be added in this row." & vbLf &
                "For example, for customer data, we could:" & vbLf &
                      "1) in Tax Code column, enter ‘T1’, for All T1 tax customers" & vbLf &
                      "2) in Balance column, enter ‘>10000’, for all customers with balance over 10,000" & vbLf &
                      "3) in code column ‘<>6’, for all not equal to" & vbLf &
                      "4) in Name column, enter ‘Cromp*’, for all customers beginning with ‘Cromp’" & vbLf &
                      "5) in Name column, enter ‘*LTD*’, for all customers containing with ‘Ltd’" & vbLf &
                      "6) in Date fields such as Last Invoiced, enter ‘>-30’, for all customers who have been invoice in last 30 days" & vbLf &
                      "7) if a number you can say '2000 to 4000', useful for GL List"

        Dim myText As String = "Filter Row:"

        If TagHasBeenAdded = True Then

            If templateStructControl.IsStaticTemplate = True Then


                ' For a static template the label gets a dot only when the first data row already
                ' holds a value under tag 2. If that cell is empty nothing is written at all, and
                ' if tag 2 has no column the plain label is written.
                Dim tagCol As Long = templateStructure.tagDefinitions.GetTagColumnByID(2)
                If tagCol > 0 Then
                    Dim testText As String = excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_DataStartRow, tagCol)

                    If testText <> "" Then
                        myText = myText & "."
                    Else
                        Exit Sub
                    End If

                End If
            End If
        End If

        excelHelper.ActiveSheetSetCellTextRef(2, 1, myText)

        If simplySettingFlag = True Then
            Exit Sub
        End If
        excelHelper.ActiveSheetSetCellCommentRef(2, 1, myComment, False)
        excelHelper.ActiveSheetRowFormatText(2, 2)
        excelHelper.ActiveSheetRowBold(2, True, 0)
        excelHelper.ActiveSheetRowForegroundColour(2, 30)

        ' Only a layout whose data starts at row 5 gets the extra related row, labelled on
        ' PostTrans_TagExtra.
        If templateStructure.PostTrans_DataStartRow = 5 Then

            Dim myComment2 As String = "This row is used to define the related data written/read in the columns below, Such as " & templateStructure.TemplateType_StaticDataRelatedDesc

            excelHelper.ActiveSheetSetCellCommentRef(templateStructure.PostTrans_TagExtra, 1, myComment2, False)
            excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagExtra, 1, "Related Row:")
            excelHelper.ActiveSheetRowBold(templateStructure.PostTrans_TagExtra, True, 0)

        End If
        ' The help comment is also placed on the row just above the data, and that row is then
        ' bordered as the headings row.
        excelHelper.ActiveSheetSetCellCommentRef(templateStructure.PostTrans_DataStartRow - 1, 1, myComment, False)

        excelHelper.ActiveSheetSetRowBorderForHeadings(templateStructure.PostTrans_DataStartRow - 1, True)

    End Sub

    ''' <summary>
    ''' Only the text before the first comma is used, trimmed and uppercased. OriginalText keeps it
    ''' before the operator symbols are stripped.
    ''' </summary>
    Public Sub AddFilter(ByVal row As Long, ByVal ColNo As Long, ByVal ColLetter As String, ByVal TagID As Long, ByVal filterText As String, ByVal SQLName As String, ByVal PostransName As String, ByVal DataTypeID As dataType)
        Dim newFilter As New zTagsFilterRec()

        With newFilter

            filterText = Tools.Text.ExtractCode(filterText & ",", False, ",") : filterText = UCase(Trim(filterText))

            .TagID = TagID
            .DataTypeID = DataTypeID
            .ExcelColumnLetter = ColLetter
            .ExcelColumnNo = ColNo
            .OriginalText = filterText
            .SQLName = SQLName
            .PostransName = PostransName

            ' <> is tested before the single-character cases, or it would be read as <. Replace
            ' removes every occurrence of the symbol, so *LTD* becomes contains LTD and CROMP*
            ' becomes begins with CROMP.
            If Left(filterText, 2) = "<>" Then
                .filterType = zTagsFilterRec.filterTypes.fLessGreaterThan
                filterText = filterText.Replace("<>", "")
            Else
                Select Case Left(filterText, 1)

                    Case "<" : .filterType = zTagsFilterRec.filterTypes.fLessThan : filterText = filterText.Replace("<", "")
                    Case ">" : .filterType = zTagsFilterRec.filterTypes.fGreaterThan : filterText = filterText.Replace(">", "")
                    Case "*" : .filterType = zTagsFilterRec.filterTypes.fContains : filterText = filterText.Replace("*", "")
                    Case Else
                        Select Case Right(filterText, 1)
                            Case "*" : .filterType = zTagsFilterRec.filterTypes.fBegins : filterText = filterText.Replace("*", "")
                            Case Else
                                ' The star checks come first, so a range such as 2000 TO 4000 is
                                ' only recognised without stars. The lower bound comes from the
                                ' first space-delimited ExtractCode call, and filterMatchValue2 is
                                ' whatever remains in tempTxt after the second call.
                                If InStr(UCase(filterText), " TO ", CompareMethod.Text) > 0 Then
                                    .filterType = zTagsFilterRec.filterTypes.fBetween
                                    Dim tempTxt As String = UCase(filterText)
                                    filterText = Trim(Tools.Text.ExtractCode(tempTxt, True, " "))
                                    Tools.Text.ExtractCode(tempTxt, True, " ")
                                    .filterMatchValue2 = Trim(tempTxt)
                                Else
                                    ' Anything else, including empty text, becomes an exact match
                                    ' on the remaining text.
                                    .filterType = zTagsFilterRec.filterTypes.fEquals
                                End If

                        End Select
                End Select
            End If
            .filterMatchValue = filterText

            ' For dates, the number taken from the remaining text is added as days to Now, keeping
            ' the current time of day; an offset of -30 gives a point 30 days back.
            If DataTypeID = dataType.tDate Or DataTypeID = dataType.tDateBlank Then
                Dim daysToAdd As Long = Tools.Text.ExtractNumbers(filterText, 0, 0, 0)
                .filterMatchDate = DateAdd(DateInterval.Day, daysToAdd, Now)

            End If

        End With

        ' Dictionary.Add throws if this tag ID already has a filter.
        If newFilter.filterType <> zTagsFilterRec.filterTypes.fNone Then
            filterList.Add(TagID, newFilter)
        End If

    End Sub

    ''' <summary>
    ''' Throws on a duplicate code, so PrimaryKeyisAlreadyInList can be checked first.
    ''' </summary>
    Public Sub PrimaryKeyAdd(ByVal code As String)
        primmaryKeyList.Add(code, 1)
    End Sub
    Public Function PrimaryKeyDoesExist() As Boolean
        If primmaryKeyList.Count > 0 Then Return True Else Return False
    End Function
    Public Function PrimaryKeyisAlreadyInList(ByVal code As String) As Boolean
        If primmaryKeyList.ContainsKey(code) = True Then Return True Else Return False
    End Function
    Public Sub PrimaryKeyListClear()
        primmaryKeyList.Clear()
    End Sub
End Class
