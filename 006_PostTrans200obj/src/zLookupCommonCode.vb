''' <summary>
''' Turns text typed in a cell into a chosen code and queues each result cell through
''' updateCellsAfterLookup instead of writing to the sheet directly. The row and column overloads of
''' DisplayList and DisplaySimpleList call the string overloads. Those filter a comma list against
''' the typed text and return a single match at once, or show frmDisplayList2Col when several match;
''' an empty return means nothing is queued. Lists are read as a headline item followed by code and
''' description items (DisplaySimpleList reads codes only), and a headline starting with "1" or "!"
''' changes how DisplayList matches and shows entries. GetCodeDescriptionIfNeedBe and the write-back
''' methods append descriptions and queue header cells and associated columns for mapped tags.
''' </summary>
Public Class zLookupCommonCode
    Friend Sub GetCodeDescriptionIfNeedBe(ByRef valueToWriteBack As String, ByVal tag As zTag)

        With tag

            Select Case .ConID

                Case zTag.conversionType.Lookup

                Case zTag.conversionType.StringPairList

                    ' Only StringPairList tags change the value: a code found in the list becomes
                    ' "code, description", and an unlisted code becomes "code, None"; Lookup and
                    ' other types leave it as it was.
                    valueToWriteBack = valueToWriteBack & ", " & Trim(GetDescriptionFromList(valueToWriteBack, tag.ConversionList))

            End Select
        End With

    End Sub

    Friend Function GetDescriptionFromList(ByVal CodeToFind As String, ByVal ConversionList As String) As String

        ' An empty extraction is replaced by "None", so the caller always has text to append after
        ' the comma.
        GetDescriptionFromList = Tools.Text.ExtractCodeAfterThisCode(ConversionList, CodeToFind)
        If GetDescriptionFromList = "" Then
            GetDescriptionFromList = "None"
        End If
    End Function

    Friend Sub WriteBackToHeaderTagData(ByVal TagID As Long, ByVal valueToWrite As Object)
        ' A header reference such as "C12" is split into row 12 and column 3 before queuing; an
        ' empty reference means the tag has no header cell, and nothing is queued.
        Dim cellref = transHeaderMappings.GetHeaderCellRefByTagID(TagID)
        If cellref <> "" Then
            updateCellsAfterLookup.AddCellToWriteTo(Tools.Text.ExtractNumbers(cellref), excelHelper.FuncGetColNoFromLetter(Tools.Text.ExtractLetters(cellref)), valueToWrite)
        End If
    End Sub

    Friend Sub writeAssociatedColumn(ByRef SomethingMapped As Boolean, ByVal row As Long, ByVal TagID As Long, ByVal valueToWrite As Object,
                                     Optional ByVal DontOveriteCellValue As Boolean = False)

        ' SomethingMapped is only ever set to True here and never reset, so a caller can pass one
        ' flag through several calls and learn whether any of them queued a write. An unknown tag
        ' or a column number of 0 or less queues nothing.
        Dim tag = templateStructure.tagDefinitions.GetTagByID(TagID)
        If Not IsNothing(tag) Then
            If tag.ExcelColumnNo > 0 Then
                ' With DontOveriteCellValue, the active sheet's current text in that row and
                ' column is checked, and any non-empty text leaves the cell alone.
                If DontOveriteCellValue = True Then
                    Dim Text = ""
                    Text = excelHelper.ActiveSheetGetCellTextByRef(row, tag.ExcelColumnNo)
                    If Text <> "" Then Exit Sub
                End If
                SomethingMapped = True
                updateCellsAfterLookup.AddCellToWriteTo(row, tag.ExcelColumnNo, valueToWrite)
            End If
        End If


    End Sub


    Friend Function DisplaySimpleList(ByVal row As Long, ByVal col As Long, ByVal CommaList As String, ByVal TypedSoFar As String) As Boolean

        Dim Written = False
        ' The string overload returns an empty string when nothing matched or the dialog was not
        ' confirmed; only a non-empty pick is queued and reported as True.
        Dim value = DisplaySimpleList(CommaList, TypedSoFar)
        If value <> "" Then
            updateCellsAfterLookup.AddCellToWriteTo(row, col, value)
            Written = True
        End If

        Return Written
    End Function
    Friend Function DisplayList(ByVal row As Long, ByVal col As Long, ByVal CommaList As String, ByVal TypedSoFar As String, ByVal andReturnCommaName As Boolean) As Boolean

        Dim Written = False
        Dim value = DisplayList(CommaList, TypedSoFar, andReturnCommaName)
        If value <> "" Then
            updateCellsAfterLookup.AddCellToWriteTo(row, col, value)
            Written = True
        End If

        Return Written
    End Function

    Friend Function DisplayList(ByVal CommaList As String, ByVal TypedSoFar As String, ByVal andReturnCommaName As Boolean, Optional IsASingleList As Boolean = False) As String

        DisplayList = ""
        Dim frmDisplayList = New frmDisplayList2Col
        frmDisplayList.ListViewBox.Items.Clear()
        Dim LVItem As System.Windows.Forms.ListViewItem

        Dim DoFullName = False
        Dim DoCompleteName = False
        ' ShouldDoAFullNameSearch sets the two flags from the typed text. Full-name accepts every
        ' entry, complete-name also matches anywhere in "code, desc", and otherwise the prefix
        ' rules below apply.
        settings.ShouldDoAFullNameSearch(TypedSoFar, DoFullName, DoCompleteName)

        Dim headline = Tools.Text.ExtractCode(CommaList)

        'this code will break down if useres define code or descriptions including the : or , characters but i want 2 columns in lists and this is an easy way
        'to do it and it works in 95% of the cases
        Dim ShowCodeOnlyInListBox = False
        Dim SingleColumnList = False
        ' A headline starting with "1" shows codes only and then needs an exact code match; "!"
        ' also shows codes only, in one wide column, but keeps the prefix matching of the normal
        ' search.
        If Left(headline, 1) = "1" Then
            ShowCodeOnlyInListBox = True
        End If
        If Left(headline, 1) = "!" Then
            ShowCodeOnlyInListBox = True
            SingleColumnList = True
        End If
        Dim SingleColumnValue = ""
        Dim Code = ""
        Dim Desc = ""
        Dim CountOk As Long = 0
        Dim firstOkCode = ""
        Dim firstOkDesc = ""

        ' Upper-casing here lets every comparison below ignore case. An empty typed text matches
        ' every entry in the prefix tests, because Left(x, 0) is empty, but it never passes the
        ' exact-code test, since the loop only runs for non-empty codes.
        TypedSoFar = UCase(TypedSoFar)

        ' The headline has already been taken, so items are read in pairs, code then description,
        ' and the loop stops at the first empty code.
        Code = Tools.Text.ExtractCode(CommaList)
        Desc = Tools.Text.ExtractCode(CommaList)


        Do While Code <> ""

            Dim Comma As String
            Comma = Code & ", " & Desc
            Dim ok = False
            ' Example: with "ab" typed and entries ABC/Apple bank and XY/Abbey, the normal search
            ' matches ABC by code prefix and XY by description prefix, so both rows appear. Under
            ' a "1" headline neither code equals "AB", and nothing is returned.
            If DoFullName Then
                ok = True
            Else
                If DoCompleteName Then
                    If UCase(Code) = TypedSoFar Or
                        Left(UCase(Desc), Len(TypedSoFar)) = TypedSoFar Or
                         InStr(UCase(Comma), TypedSoFar, CompareMethod.Text) > 0 Then
                        ok = True
                    End If
                Else
                    'Proper normal search, not full name no complete name(starts with)
                    If ShowCodeOnlyInListBox And Not SingleColumnList Then
                        If UCase(Code) = TypedSoFar Then
                            ok = True
                        End If
                    Else
                        'TYPED SO FAR   Code  Desc
                        If UCase(Code) = TypedSoFar Or
                            Left(UCase(Code), Len(TypedSoFar)) = TypedSoFar Or
                             Left(UCase(Desc), Len(TypedSoFar)) = TypedSoFar Then
                            ok = True
                            'code starts with
                            'desc starts with
                        End If
                    End If
                End If
            End If

            If ok Then
                If CountOk = 0 Then
                    firstOkCode = Code
                    firstOkDesc = Desc
                End If

                LVItem = New System.Windows.Forms.ListViewItem

                LVItem.Text = Code
                ' The first match is preselected in the list and also kept in firstOkCode and
                ' firstOkDesc for the single-match case.
                If CountOk = 0 Then LVItem.Selected = True
                LVItem.SubItems.Add(Desc)
                frmDisplayList.ListViewBox.Items.Add(LVItem)
                CountOk = CountOk + 1


            End If

            Code = Tools.Text.ExtractCode(CommaList)
            Desc = Tools.Text.ExtractCode(CommaList)

        Loop

        ' Exactly one match is returned without showing the dialog; zero matches fall through to
        ' dispose the form and return the empty string.
        If CountOk = 1 Then
            frmDisplayList.Dispose()
            If andReturnCommaName Then
                DisplayList = firstOkCode & ", " & firstOkDesc
            Else
                DisplayList = firstOkCode
            End If
        Else
            If CountOk > 0 Then
                If ShowCodeOnlyInListBox Then
                    ' Only the leading marker is removed, so "1Bank 1" becomes "Bank
                    ' 1".
                    frmDisplayList.Text = Mid(headline, 2)
                    If SingleColumnList Then
                        ' For "!" headlines every "!" is removed from the title, and the
                        ' description column gets width 0, so only values show.
                        frmDisplayList.Text = Replace(headline, "!", "")
                        frmDisplayList.SetColWidth(0, "Value", 2500)
                        frmDisplayList.SetColWidth(1, "Description", 0)
                    End If
                Else
                    frmDisplayList.SetColWidth(0, "Code", 120)
                    frmDisplayList.SetColWidth(1, "Description", 5000)
                    frmDisplayList.Text = headline
                End If

                ' The dialog is modal, and the pick is read from retOk, ret_Code and ret_Desc on
                ' the form afterwards; when retOk is False the result stays empty.
                Dim ret = frmDisplayList.ShowDialog()
                If frmDisplayList.retOk Then
                    firstOkCode = frmDisplayList.ret_Code
                    firstOkDesc = frmDisplayList.ret_Desc
                    If andReturnCommaName Then
                        DisplayList = firstOkCode & ", " & firstOkDesc
                    Else
                        DisplayList = firstOkCode
                    End If
                    frmDisplayList.Dispose()
                    Exit Function
                End If
            End If
            frmDisplayList.Dispose()
            frmDisplayList = Nothing
        End If


    End Function

    ''' <summary>
    ''' Follows the same flow as DisplayList for a list of codes without descriptions: after the
    ''' headline every item is a code, matched by exact value or by prefix of the typed text, unless
    ''' a full-name search accepts all.
    ''' </summary>
    Friend Function DisplaySimpleList(ByVal CommaList As String, ByVal TypedSoFar As String) As String

        DisplaySimpleList = ""


        Dim frmDisplayList = New frmDisplayList2Col
        frmDisplayList.ListViewBox.Items.Clear()
        Dim LVItem As System.Windows.Forms.ListViewItem

        Dim DoFullName = False
        Dim DoCompleteName = False
        settings.ShouldDoAFullNameSearch(TypedSoFar, DoFullName, DoCompleteName)

        Dim headline = Tools.Text.ExtractCode(CommaList)

        'this code will break down if useres define code or descriptions including the : or , characters but i want 2 columns in lists and this is an easy way
        'to do it and it works in 95% of the cases

        Dim SingleColumnValue = ""
        Dim Code = ""

        Dim CountOk As Long = 0
        Dim firstOkCode = ""

        TypedSoFar = UCase(TypedSoFar)

        Code = Tools.Text.ExtractCode(CommaList)

        Do While Code <> ""

            Dim Comma As String
            Comma = Code
            Dim ok = False
            If DoFullName Then
                ok = True
            Else
                If UCase(Code) = TypedSoFar Or
                       Left(UCase(Code), Len(TypedSoFar)) = TypedSoFar Then
                    ok = True
                    'code starts with
                End If

            End If

            If ok Then
                If CountOk = 0 Then
                    firstOkCode = Code
                End If

                LVItem = New System.Windows.Forms.ListViewItem

                LVItem.Text = Code
                If CountOk = 0 Then LVItem.Selected = True
                frmDisplayList.ListViewBox.Items.Add(LVItem)
                CountOk = CountOk + 1


            End If

            Code = Tools.Text.ExtractCode(CommaList)

        Loop

        ' One match is returned directly, and several open the single-column dialog titled by the
        ' headline without any "!"; no match, or an unconfirmed dialog, returns the empty string.
        If CountOk = 1 Then
            frmDisplayList.Dispose()
            DisplaySimpleList = firstOkCode
        Else
            If CountOk > 0 Then
                frmDisplayList.Text = Replace(headline, "!", "")
                frmDisplayList.SetColWidth(0, "Value", 2500)
                frmDisplayList.SetColWidth(1, "Description", 0)

                Dim ret = frmDisplayList.ShowDialog()
                If frmDisplayList.retOk Then
                    firstOkCode = frmDisplayList.ret_Code
                    DisplaySimpleList = firstOkCode
                    frmDisplayList.Dispose()
                    Exit Function
                End If
            End If
            frmDisplayList.Dispose()
            frmDisplayList = Nothing
        End If


    End Function


End Class
