' Keeps a stock item's alternative items in step with up to five code columns and five
' preferred-flag columns on a sheet, and also reads them back out for extraction. On import,
' ImportSetFieldValues fills newList cell by cell. ImportProcess then loads the item's existing
' alternatives into currentlist through LoadRelatedItems and applies the changes: it adds new
' codes, updates preferred flags that differ, and deletes existing entries that no longer appear.
' On extraction, GetTagValue loads the same list and formats one slot per tag. validateTags must
' run first, because LoadRelatedItems compares the item's alternative count with
' NumberOfTagColumnsMapped, and ResetAllCache clears the per-row state between rows.
Imports Sage.Accounting.Stock

Public Class SageLine200StkAlternatives

    ''' <summary>
    ''' Number of slots on the sheet, matching tags 301-305 for codes and 320-324 for preferred
    ''' flags.
    ''' </summary>
    Private Const MaxList As Integer = 5
    ''' <summary>
    ''' Set only by validateTags. While it is still 0, any existing alternative counts as more than
    ''' the mapped columns in LoadRelatedItems.
    ''' </summary>
    Private NumberOfTagColumnsMapped As Long = 0
    ''' <summary>
    ''' Set by the first mapped cell of a row, so ImportProcess does nothing for rows that had no
    ''' alternative columns.
    ''' </summary>
    Private haveAReasonToProcess As Boolean = False
    ''' <summary>
    ''' Existing alternatives of the loaded stock item, keyed 1, 2, 3… in load order, with a
    ''' possible swap of the entry matching FirstColumnData into key 1.
    ''' </summary>
    Private currentlist As New Dictionary(Of Long, Sage200StockAlt)
    ''' <summary>
    ''' Values read from the sheet, keyed 1 to MaxList by slot number and created lazily by
    ''' AddToNewList.
    ''' </summary>
    Private newList As New Dictionary(Of Long, Sage200StockAlt)
    Private FirstColumnData As String = ""
    ''' <summary>
    ''' Stock code whose alternatives are currently in currentlist; Nothing forces a reload.
    ''' </summary>
    Private CurrentStkCode As String = Nothing

    Public Class Sage200StockAlt
        Public AltDbKey As Long = 0
        Public Preferred As Boolean = False
        Public Name As String = ""
        Public Code As String = ""
        ''' <summary>
        ''' Slot number, set only when a code cell is written; SetOnlyONEpreferred uses it as the
        ''' newList key.
        ''' </summary>
        Public _tagIndex As Long = 0
        ''' <summary>
        ''' Starts True; ImportProcess clears it for each existing entry matched by a sheet code,
        ''' and the entries still True are deleted.
        ''' </summary>
        Public _deleteMeFlg As Boolean = True
    End Class

    ''' <summary>
    ''' Clears both lists and the cached stock code, so the next load reads the stock item again.
    ''' </summary>
    Public Sub ResetAllCache()
        Me.currentlist.Clear()
        Me.newList.Clear()
        CurrentStkCode = Nothing
        haveAReasonToProcess = False
    End Sub

    Public Sub SetFirstColumn(ByVal _FirstColumnData As String)
        FirstColumnData = _FirstColumnData
    End Sub

    ''' <summary>
    ''' Maps a tag to a field and slot: 301-305 set the code of slots 1-5, and 320-324 set the
    ''' preferred flag of slots 1-5. Other tags are ignored, but they still mark the row for
    ''' processing, and the result is False.
    ''' </summary>
    Public Function ImportSetFieldValues(ByVal Tag As zTag, ByVal stkGroup As StockItem, ByVal CellValue As Object, ByRef DataErrorText As String) As Boolean
        haveAReasonToProcess = True
        ImportSetFieldValues = False
        Dim tagID As Long = Tag.TagID

        Select Case tagID
            Case 301
                Me.AddToNewList(1, 1, CellValue)
            Case 302
                Me.AddToNewList(1, 2, CellValue)
            Case 303
                Me.AddToNewList(1, 3, CellValue)
            Case 304
                Me.AddToNewList(1, 4, CellValue)
            Case 305
                Me.AddToNewList(1, 5, CellValue)
            Case 320
                Me.AddToNewList(2, 1, CellValue)
            Case 321
                Me.AddToNewList(2, 2, CellValue)
            Case 322
                Me.AddToNewList(2, 3, CellValue)
            Case 323
                Me.AddToNewList(2, 4, CellValue)
            Case 324
                Me.AddToNewList(2, 5, CellValue)
        End Select
    End Function

    ''' <summary>
    ''' fieldNo 1 writes the code and records the slot; fieldNo 2 writes the preferred flag.
    ''' </summary>
    Private Sub AddToNewList(ByVal fieldNo As Long, ByVal unitNumber As Long, ByVal CellValue As Object)
        ' On the first cell of a row, all five slots are created, so Item(unitNumber) below always
        ' finds an entry for units 1-5.
        If newList.Count = 0 Then
            For l As Long = 1 To MaxList
                Dim tmpobj As New Sage200StockAlt
                newList.Add(l, tmpobj)
            Next
        End If

        Dim EditedNewList As Sage200StockAlt = newList.Item(unitNumber)

        With EditedNewList
            Select Case fieldNo
                Case 1 'Code
                    .Code = CellValue
                    ._tagIndex = unitNumber
                Case 2
                    ' Only the first character counts, in any case: "yes" or "True" give True, and
                    ' "No", "" or "1" give False.
                    If UCase(Left(CellValue, 1)) = "Y" Or UCase(Left(CellValue, 1)) = "T" Then
                        .Preferred = True
                    Else
                        .Preferred = False
                    End If
            End Select
        End With
    End Sub

    ' <summary>
    ' Write Alternatives Tostock Item
    ' </summary>
    Public Function ImportProcess(ByVal StkCode As String, ByVal StockItem As StockItem, ByRef DataErrorText As String, ByRef StopAllFlg As Boolean) As Boolean
        ' Add and update errors stop the deletion pass, so existing alternatives are only removed
        ' after every sheet slot went through.
        Dim theKEY As String
        Dim theValue As Sage200StockAlt
        Dim oldvalue As Sage200StockAlt
        Dim IgnoreThisLine As Boolean = False

        ImportProcess = False

        If haveAReasonToProcess = False Then Exit Function

        ' offerIgnoreLine is False here, so an item with more alternatives than mapped columns
        ' shows a message, sets StopAllFlg and ends the import for this row.
        If Not LoadRelatedItems(StkCode, StockItem, StopAllFlg, IgnoreThisLine, False) Then Exit Function

        ' Run before the writes so that at most one added or updated entry carries Preferred =
        ' True.
        SetOnlyONEpreferred()

        'write new data
        For Each Item As KeyValuePair(Of Long, Sage200StockAlt) In newList

            theValue = Item.Value
            theKEY = theValue.Code

            ' Slots with no code, including slots that only had a preferred cell, are skipped and
            ' so cannot keep an existing entry from deletion.
            If (theKEY = "") Then Continue For

            ' Codes are matched without regard to case, so "abc" on the sheet keeps an existing
            ' "ABC" alternative.
            oldvalue = Me.getOldValueByCode(theKEY)

            If IsNothing(oldvalue) Then
                'Add the member.

                If Not (Globals.acc.curDB.stock.validate(Item.Value.Code, DataErrorText)) Then Continue For

                ' Reached only if validate accepted the code. Any text validate leaves in
                ' DataErrorText also makes the deletion pass below skip.
                Dim tmpitem As AlternativeItem = StockItem.AlternativeItems.AddNew
                With tmpitem
                    Dim errMsg As String = "Add Alternative Stock " & StkCode & " " & Item.Value.Code
                    Dim ActionTxt As String = "Sage.Accounting.Stock.AlternativeItems"
                    Globals.acc.exceptionHandler.AddAllowables(tmpitem, ActionTxt)
                    ' Retry loop: HandleException returning True repeats the whole Try body, and
                    ' False leaves the loop with its outcome in DataErrorText and StopAllFlg.
                    Do While True
                        Try
                            .StockItemAlternative = Globals.acc.curDB.stock.getObjByCode(Item.Value.Code, False)
                            .Preferred = Item.Value.Preferred
                            .Update()
                            Exit Do
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            If Globals.acc.exceptionHandler.HandleException(tmpitem, ActionTxt, errMsg, ex, DataErrorText, StopAllFlg, "") Then Continue Do
                            Exit Do
                        Catch ex As Exception
                            ' Errors other than the accounting ones end ImportProcess at once and
                            ' skip the remaining slots and all deletions.
                            DataErrorText = "Add Alternative Stock item in tag " & Item.Value._tagIndex & " '" & Item.Value.Name & "' - " & ex.Message
                            Exit Function
                        End Try
                    Loop
                End With

            Else
                'update the member
                oldvalue._deleteMeFlg = False

                ' Only the preferred flag can differ on a code match, so an unchanged entry is
                ' left untouched.
                If oldvalue.Preferred <> theValue.Preferred Then
                    Dim tmpitem As AlternativeItem = Me.getAlternativeItemobjByDbKey(oldvalue.AltDbKey)
                    With tmpitem
                        Dim errMsg As String = "Update Alternative Stock " & StkCode & " " & oldvalue.Code
                        Dim ActionTxt As String = "Sage.Accounting.Stock.AlternativeItems"
                        Globals.acc.exceptionHandler.AddAllowables(tmpitem, ActionTxt)
                        Do While True
                            Try
                                .Preferred = Item.Value.Preferred
                                .Update()
                                Exit Do
                            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                If Globals.acc.exceptionHandler.HandleException(tmpitem, ActionTxt, errMsg, ex, DataErrorText, StopAllFlg, "") Then Continue Do
                                Exit Do
                            Catch ex As Exception
                                DataErrorText = "Update Alternative Stock item in tag " & Item.Value._tagIndex & " '" & Item.Value.Name & "' - " & ex.Message
                                Exit Function
                            End Try
                        Loop
                    End With
                End If

            End If
        Next

        ' The deletion pass runs only after a clean add and update pass.
        If DataErrorText <> "" Then Exit Function

        'Delete non-matching Item
        For Each Item As KeyValuePair(Of Long, Sage200StockAlt) In Me.currentlist
            ' Entries still flagged were not matched by any sheet code in this row, so they are
            ' removed from the stock item.
            If Item.Value._deleteMeFlg = True Then
                Dim tmpitem As AlternativeItem = Me.getAlternativeItemobjByDbKey(Item.Value.AltDbKey)
                With tmpitem
                    Dim errMsg As String = "Delete Alternative Stock " & StkCode & " " & Item.Value.Code
                    Dim ActionTxt As String = "Sage.Accounting.Stock.AlternativeItems"
                    Globals.acc.exceptionHandler.AddAllowables(tmpitem, ActionTxt)
                    Do While True
                        Try
                            .Delete()
                            Exit Do
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            If Globals.acc.exceptionHandler.HandleException(tmpitem, ActionTxt, errMsg, ex, DataErrorText, StopAllFlg, "") Then Continue Do
                            Exit Do
                        Catch ex As Exception
                            DataErrorText = "Delete Alternative Stock item '" & Item.Value.Name & "'- " & ex.Message
                            Exit Function
                        End Try
                    Loop
                End With
            End If
        Next

    End Function

    ''' <summary>
    ''' When several slots are marked preferred, the last one in key order wins: with slots 2 and 4
    ''' marked, slot 2 is cleared and slot 4 keeps the flag.
    ''' </summary>
    Private Sub SetOnlyONEpreferred()
        Dim prevPreferred As Long = 0
        Dim newEntry As KeyValuePair(Of Long, Sage200StockAlt)

        'ensure only ONE preferred item marked
        For Each newEntry In Me.newList
            If newEntry.Value.Preferred = True Then
                If prevPreferred > 0 Then
                    Me.newList.Item(prevPreferred).Preferred = False
                End If
                prevPreferred = newEntry.Value._tagIndex
            End If
        Next
    End Sub

    ''' <summary>
    ''' Queries the stock item alternatives filtered on the AlternativeItem key and returns the
    ''' first match.
    ''' </summary>
    Private Function getAlternativeItemobjByDbKey(ByVal DbKey As Long) As AlternativeItem
        Dim item As New AlternativeItems
        item.Query.Filters.Add(New Sage.ObjectStore.Filter("AlternativeItem", DbKey))
        Return item.First
    End Function

    ''' <summary>
    ''' Returns the first currentlist entry whose code matches, ignoring case, or Nothing when none
    ''' matches.
    ''' </summary>
    Private Function getOldValueByCode(ByVal Key As String) As Sage200StockAlt
        getOldValueByCode = Nothing
        For Each Item As KeyValuePair(Of Long, Sage200StockAlt) In Me.currentlist
            If UCase(Item.Value.Code) = UCase(Key) Then
                Return Item.Value
            End If
        Next
    End Function

    ''' <summary>
    ''' Code tags must start at 301 and run without gaps. Mapping 301, 302 and 304 fails at 304
    ''' because 304 - 302 = 2, and mapping only 302 fails because 302 - 300 = 2.
    ''' </summary>
    Public Function validateTags() As Boolean
        'valid tags ?
        Me.NumberOfTagColumnsMapped = 0

        Dim lastTagID As Long = 300
        For tag As Long = 301 To 305
            If Globals.templateStructure.tagDefinitions.GetTagColumnByID(tag) > 0 Then
                If tag - lastTagID > 1 Then
                    MsgBox("You have specified tags for StAltCode.  These must be consistantly specified.  You can not specify 1,2 and 4 and miss out 3.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, Globals.ApplicationName)
                    Return False
                End If
                lastTagID = tag
                NumberOfTagColumnsMapped += 1
            End If
        Next
        Return True
    End Function

    Private Function LoadRelatedItems(ByVal StkCode As String, ByVal StkItem As StockItem,
                                      ByRef StopFlg As Boolean, ByRef ignoreThisLine As Boolean, ByVal offerIgnoreLine As Boolean) As Boolean
        ' CurrentStkCode keeps the code of the last complete load until ResetAllCache. The
        ' alternatives are re-read only when the stock code changes, and a repeat call for the
        ' same code returns True with currentlist unchanged.

        LoadRelatedItems = False
        If StkCode = CurrentStkCode Then
            Return True
        End If

        ' The list is rebuilt with fresh entries, so every _deleteMeFlg starts True again for the
        ' new stock code.
        Me.currentlist.Clear()
        Dim FirstItemCode As Long = 0
        Dim count As Long = 1
        Dim hasBeenAsked As Boolean = False

        For Each Item As AlternativeItem In StkItem.AlternativeItems
            ' Only code tags count as mapped columns. With 3 mapped and 4 alternatives, the fourth
            ' alternative triggers this branch.
            If count > NumberOfTagColumnsMapped Then
                'Number of Alts is > the number of AltCodes Mapped to tags
                Dim T As String = "StAltCode1-5"
                Dim errResponse As zsage200exceptionHandler.exceptionQresponse
                ' In the prompt branch, loading continues after any answer except CancelAll, and
                ' all alternatives still go into currentlist. The answer only sets ignoreThisLine,
                ' and the ProceedAlways and ProceedThisImport answers register the key
                ' "StAltCode1", which is the key isIgnored checks above.
                If offerIgnoreLine Then
                    If Not Globals.acc.exceptionHandler.isIgnored("StAltCode1") Then
                        Globals.windowManager.frmStatusTempHide()
                        errResponse = Globals.acc.exceptionHandler.AskAboutException("You have mapped " & NumberOfTagColumnsMapped & " of " & T & " tags, but the stock item '" & StkCode & " has more records than this number of columns, thus reimporting will delete some entries, because they will not be listed on the sheet." & vbCrLf & vbCrLf & "Please specify more " & T & " tags, or ignore (Skip this record extraction)", "", "Stock Extraction", True)
                        Globals.windowManager.frmStatusTempShowAgain()
                        Select Case errResponse
                            Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                StopFlg = True
                                Exit Function
                            Case zsage200exceptionHandler.exceptionQresponse.Proceed
                                ignoreThisLine = True
                            Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                Globals.acc.exceptionHandler.AddAllImport("StAltCode1")
                                ignoreThisLine = True
                            Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                ignoreThisLine = True
                                Globals.acc.exceptionHandler.AddThisImport("StAltCode1")
                        End Select
                    Else
                        ignoreThisLine = True
                    End If
                Else
                    ' Without the prompt option, the surplus is fatal: StopFlg is set and
                    ' CurrentStkCode is left unchanged, so the next call loads again.
                    MsgBox("You have mapped " & Me.NumberOfTagColumnsMapped & " of " & T & " tags, but the stock item '" & StkCode & " has more records than this number of columns, thus reimporting will delete some entries, because they will not be listed on the sheet." & vbCrLf & vbCrLf & "Please specify more " & T & " tags", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, Globals.ApplicationName)
                    StopFlg = True
                    Return False
                End If
            End If

            Dim tmpStkAlt As New Sage200StockAlt

            With tmpStkAlt
                .Code = Item.StockItemAlternative.Code
                .Name = Item.StockItemAlternativeName
                .AltDbKey = Item.AlternativeItem
                .Preferred = Item.Preferred
            End With
            ' Records where the alternative whose code equals the row's first column landed. A
            ' later match overwrites an earlier one.
            If Me.FirstColumnData <> "" Then
                If tmpStkAlt.Code = FirstColumnData Then
                    FirstItemCode = count
                End If
            End If
            currentlist.Add(count, tmpStkAlt)
            count += 1
        Next
        ' Swaps that entry with key 1. With alternatives A, B, C and FirstColumnData "B", the list
        ' becomes B, A, C. A match already at key 1 needs no swap.
        If FirstItemCode > 1 Then
            Dim tmpStkAlt As New Sage200StockAlt
            Dim ReplaceStkAlt As New Sage200StockAlt
            ReplaceStkAlt = currentlist.Item(FirstItemCode)
            tmpStkAlt = currentlist.Item(1)
            currentlist.Item(FirstItemCode) = tmpStkAlt
            currentlist.Item(1) = ReplaceStkAlt
        End If
        CurrentStkCode = StkCode
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when the load fails or is cancelled, and otherwise the formatted value for
    ''' the tag.
    ''' </summary>
    Public Function GetTagValue(ByVal StkCode As String, ByVal StkItem As StockItem, ByVal TagID As Long,
                                ByRef StopFlg As Boolean, ByRef ignoreThisLine As Boolean, ByVal offerIgnoreLine As Boolean) As String
        If LoadRelatedItems(StkCode, StkItem, StopFlg, ignoreThisLine, offerIgnoreLine) Then
            Return GetTagValue(TagID)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetTagValue(ByVal TagID As Long) As String
        Dim rvalue As Object = Nothing
        ' Code tags give 1-5 (301 gives 1). Preferred tags give 20-24 and are shifted down by 19,
        ' so 322 gives 22 and then 3.
        Dim ncurrentItemVal As Long = TagID - 300
        If ncurrentItemVal > 19 Then
            ' Must be a preferred tag
            ncurrentItemVal = ncurrentItemVal - 19
            If Me.currentlist.ContainsKey(ncurrentItemVal) Then
                With currentlist.Item(ncurrentItemVal)
                    If .Preferred Then
                        rvalue = True
                    Else
                        rvalue = False
                    End If
                End With
            End If

        Else
            ' Code tags return "Code, Name", for example "B100, Bolt".
            If Me.currentlist.ContainsKey(ncurrentItemVal) Then
                With currentlist.Item(ncurrentItemVal)
                    rvalue = .Code & ", " & .Name
                End With
            End If
        End If

        ' A slot with no loaded alternative gives "". A preferred flag comes back as the string
        ' form of the Boolean.
        If IsNothing(rvalue) Then Return ""

        Return rvalue
    End Function

End Class
