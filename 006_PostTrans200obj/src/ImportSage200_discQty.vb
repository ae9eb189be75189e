' Imports quantity breaks for Sage Accounting price-book discounts (order value, stock item and
' product group) from mapped spreadsheet cells, and reads the stored breaks back out as cell
' values. During import, ImportSetFieldValues fills newList and FlatRate one cell at a time. The
' BeforeUpdate methods then choose between a flat rate and quantity breaks and build a summary
' text. The AfterUpdate and ImportProcess methods pair stored breaks with imported ones by
' position, then edit, add and delete until they match. During extract, the LoadQtyBreaks methods
' cache one record's breaks in currentList, and the GetTagValue methods answer each tag from that
' cache.
Imports Sage.Accounting

Imports Sage.Accounting.PriceBook

Public Class ImportSage200_discQty

    ''' <summary>
    ''' Chooses which database keys GetCrtieria resolves. discStk fills Criteria_InpStockDbKey,
    ''' discGroup fills Criteria_InpGroupDbKey, and diskLink fills both, taking the group from the
    ''' second stock group box.
    ''' </summary>
    Public Enum discQtyCriterType
        discStk = 0
        discGroup = 1
        diskLink = 2
    End Enum

    ' Prod Group discounts, Stock item discounts, order vlaie discounts
    Private newList As New Dictionary(Of Long, Sage200ord)
    ''' <summary>
    ''' newList holds the breaks read from the sheet during import, and currentList holds the breaks
    ''' loaded from the database for extract. Both are keyed by break number, and every lookup in
    ''' this class reaches entries by that key, never by list position.
    ''' </summary>
    Private currentList As New Dictionary(Of Long, Sage200ord)
    ''' <summary>
    ''' Set by every ImportSetFieldValues call. The import-process methods do nothing while it is
    ''' False. Only the flat-rate paths of the BeforeUpdate methods clear it, so the matching
    ''' AfterUpdate call then leaves the stored breaks alone.
    ''' </summary>
    Private haveAReasonToPRocess As Boolean = False
    ''' <summary>
    ''' Upper bound for break numbers. GetNextQtyBreak stops scanning past it, and each
    ''' LoadQtyBreaks method stops with a message once a record's count passes it.
    ''' </summary>
    Private NumberOfTagColumnsMapped As Long = 12

    'settings
    Private SWautoCreateDiscountName As Boolean = False
    ''' <summary>
    ''' validateTags fills these switches from the settings sheet, and they only shape the names
    ''' built in FormatAutoName. Until validateTags runs they keep their False or empty defaults.
    ''' </summary>
    Private SWautoUpdateDiscountName As Boolean = False
    Private SWincludeCurrency As Boolean = False
    Private SWincludeUOM As Boolean = False
    Private SWincludeDiscSummary As Boolean = False
    ''' <summary>
    ''' Compared with the whole currency code by plain equality, so a currency is left out of an
    ''' auto name only when its code equals this string exactly. SWignoreUOMchars works the same way
    ''' for the unit.
    ''' </summary>
    Private SWIgnoreCurrencyCodeChars As String = ""
    Private SWignoreUOMchars As String = ""

    Public Extract_DsName As String = ""
    Public Extract_DsNameAppend As String = ""
    ''' <summary>
    ''' Flat rate shared by import and extract. ImportSetFieldValues sets it from tag 990. The stock
    ''' and product group load methods reset it and refill it from a flat-rate record.
    ''' GetTagValueFromList returns it for tag 990.
    ''' </summary>
    Public FlatRate As Double = 0
    ''' <summary>
    ''' Filled by GetCrtieria from the extract dialog. The DbKey fields hold IDs looked up from
    ''' those codes, and a DbKey field keeps its earlier value when the chosen search type does not
    ''' set it.
    ''' </summary>
    Public Criteria_InpStockGroup As String = ""
    Public Criteria_InpStockGroup2 As String = ""
    Public Criteria_DiscoutGroup As String = ""
    Public Criteria_DiscoutGroupDbKey As Long = 0
    Public Criteria_InpStockDbKey As Long = 0
    Public Criteria_InpGroupDbKey As Long = 0

    ''' <summary>
    ''' Gathers the extract criteria and returns False only when the user cancels the dialog. In one
    ''' path the user agrees to fetch records by the codes already typed in the tag 6 column. In the
    ''' other, for a template that has a filter, the dialog supplies stock, stock group and discount
    ''' group codes, which are turned into database IDs. The three ByRef flags report list mode,
    ''' whether to append to existing data, and whether to resize columns.
    ''' </summary>
    Public Function GetCrtieria(ByRef GetDataFromListFlg As Boolean, ByRef addToExistingData As Boolean, ByRef CheckResizeCols As Boolean, StockSearchType As discQtyCriterType) As Boolean
        GetCrtieria = False

        'add option to get stock items based on a list of codes
        Dim TagColumnNo As Long = templateStructure.tagDefinitions.GetTagColumnByID(6)
        If TagColumnNo > 0 Then
            Dim CellValueCheck As String = excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_DataStartRow, TagColumnNo)
            If CellValueCheck <> "" Then
                If MsgBox("Get records according to the codes listed in column " & excelHelper.FuncGetColumnLetterFromNumber(TagColumnNo) & "?" & vbCrLf & vbCrLf & "This allows you to list the codes and have PostTrans fill in associated data in other columns...", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ApplicationName) = MsgBoxResult.Yes Then
                    GetDataFromListFlg = True

                    addToExistingData = False 'reset data
                End If
            End If
        End If

        ' In list mode this whole block is skipped: no dialog is shown and the filter line is not
        ' rewritten.
        If GetDataFromListFlg = False Then
            'get additional code
            If templateStructure.TemplateType_NoFilter = False Then
                Dim EOF_Text As String = templateStructure.RowGetEOFText

                Dim ExtractForm As New frmExtractDiscQuestion
                With ExtractForm
                    .StockSearch = StockSearchType
                    .Label1.Text = templateStructure.filterDefinitions.GetWhereText
                    .Text = "Extract Stock - " & acc.curDB.getFormCaption

                    .Button2.Enabled = True

                    '------------------
                    .ShowDialog()
                    ' The dialog's return code decides the mode. #ADD turns on appending. #CANCEL
                    ' ends with a False result before any criteria or filters change, although
                    ' CheckResizeCols has already been copied back. Any other code leaves
                    ' addToExistingData as the caller passed it.
                    CheckResizeCols = .CheckResizeCols.Checked
                    If .retOK = "#ADD" Then addToExistingData = True

                    If .retOK = "#CANCEL" Then Exit Function

                    Criteria_InpStockGroup = .InpStockGroup.Text
                    Criteria_DiscoutGroup = .InpDiscGroup.Text
                    Criteria_InpStockGroup2 = .InpStockGroup2.Text

                    Tools.Text.ExtractCodeIfNeedBe(Criteria_InpStockGroup, ",")
                    Tools.Text.ExtractCodeIfNeedBe(Criteria_DiscoutGroup, ",")
                    Tools.Text.ExtractCodeIfNeedBe(Criteria_InpStockGroup2, ",")

                    ' The discount group ID is resolved whatever the search type.
                    Criteria_DiscoutGroupDbKey = acc.curDB.priceBook.lookup.groupDiscount.GetIDByName(Criteria_DiscoutGroup)

                    ' The first stock box feeds the stock item lookup for discStk and diskLink,
                    ' and the stock group lookup for discGroup.
                    Select Case StockSearchType
                        Case discQtyCriterType.discGroup
                            Criteria_InpGroupDbKey = acc.curDB.stock.lookup.stockGroup.GetIDByName(Criteria_InpStockGroup)

                        Case discQtyCriterType.discStk
                            Criteria_InpStockDbKey = acc.curDB.stock.getIDByCode(Criteria_InpStockGroup)

                        Case discQtyCriterType.diskLink
                            Criteria_InpStockDbKey = acc.curDB.stock.getIDByCode(Criteria_InpStockGroup)
                            Criteria_InpGroupDbKey = acc.curDB.stock.lookup.stockGroup.GetIDByName(Criteria_InpStockGroup2)
                    End Select
                End With
            Else
                CheckResizeCols = True

            End If

            LastErrorPosition2 = "ButtonExtract stage 3"

            ' Clearing the stored primary keys unless appending makes a fresh extract start from
            ' an empty key list. The filter line is written in both cases.
            If addToExistingData = False Then
                templateStructure.filterDefinitions.PrimaryKeyListClear()
            End If

            templateStructure.filterDefinitions.WriteFilterLine(False, False)

        End If

        GetCrtieria = True

    End Function

    ''' <summary>
    ''' Clears both break lists and FlatRate so that a following import or extract starts from empty
    ''' lists. haveAReasonToPRocess and the settings switches are left as they are.
    ''' </summary>
    Public Sub ResetAllCache()
        newList.Clear()
        currentList.Clear()

        FlatRate = 0

    End Sub

    ''' <summary>
    ''' Loads the naming switches from fixed cells on the settings sheet (A32 to A37 and A42). It
    ''' always returns True, so it never rejects a template. FormatAutoName reads these values, so
    ''' this must run before names are built.
    ''' </summary>
    Public Function validateTags() As Boolean

        'settings
        SWautoCreateDiscountName = sheetSettings.GetSettingByRangeWithConversion("A32", False)
        SWautoUpdateDiscountName = sheetSettings.GetSettingByRangeWithConversion("A33", False)
        SWincludeCurrency = sheetSettings.GetSettingByRangeWithConversion("A34", False)
        SWIgnoreCurrencyCodeChars = sheetSettings.GetSettingByRangeWithConversion("A35", False)
        SWincludeUOM = sheetSettings.GetSettingByRangeWithConversion("A36", False)
        SWignoreUOMchars = sheetSettings.GetSettingByRangeWithConversion("A37", False)
        SWincludeDiscSummary = sheetSettings.GetSettingByRangeWithConversion("A42", False)

        Return True

    End Function

    ''' <summary>
    ''' Records one imported cell in the break it belongs to, creating the break the first time any
    ''' of its cells arrives. Code 0 fills QtyFrom and code 10 fills DiscValue. Any other code still
    ''' creates the break but stores nothing, so that break reads 0 in both fields.
    ''' </summary>
    Private Sub AddToNewList(BreakNo As Long, Last2Digits As Long, CellValue As Object)
        Dim row As Sage200ord
        If newList.ContainsKey(BreakNo) = False Then
            row = New Sage200ord
            newList.Add(BreakNo, row)
        Else
            row = newList(BreakNo)
        End If

        'add tag data
        Select Case Last2Digits
            Case 0
                row.QtyFrom = CellValue
            Case 10
                row.DiscValue = CellValue
        End Select
    End Sub

    ''' <summary>
    ''' Only break 1 is checked, and only its QtyFrom. When this returns True, the BeforeUpdate
    ''' methods refuse a flat rate. Example: if break 1 has QtyFrom 0, this returns False and a flat
    ''' rate is still allowed.
    ''' </summary>
    Public Function DoesQtyBreak1exist() As Boolean
        '---------------------
        '   if there is at least 1 qty break (qty must be > 0) then return true;
        '   so to check there is no flat rate can be used !

        If newList.ContainsKey(1) AndAlso newList(1).QtyFrom > 0 Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Returns the next imported break at or after loopno and moves loopno one past it, skipping
    ''' missing numbers. It returns Nothing once loopno passes NumberOfTagColumnsMapped. Example:
    ''' with breaks 1 and 3 present and loopno 1, successive calls return break 1 (loopno 2), then
    ''' break 3 (loopno 4), then Nothing (loopno 13). Callers share one counter across pairing and
    ''' adding, so adding continues where pairing stopped.
    ''' </summary>
    Public Function GetNextQtyBreak(ByRef loopno As Long) As Sage200ord
        Dim r As Sage200ord
        Do While loopno <= NumberOfTagColumnsMapped
            If newList.ContainsKey(loopno) Then
                r = newList(loopno)
                loopno += 1
                Exit Do
            Else
                loopno += 1
            End If
        Loop

        Return r
    End Function

    ''' <summary>
    ''' Decides the discount name to write. If auto naming is off, or auto update is off and the
    ''' record already exists, it returns the typed DsName only when that differs from
    ''' ExitistingName, and otherwise returns an empty string. In every other case it builds a name
    ''' from the stock code, the discount group, and whichever currency, unit and summary parts the
    ''' settings allow. It writes that name to the tag 10 cell of the current row and returns it.
    ''' </summary>
    Public Function FormatAutoName(DsStkCode As String, DsDiscGrp As String, DsCurrency As String, DsUnit As String, DsSummary As String, DsName As String, DsNameAppend As String, AddingNewRecord As Boolean, ExitistingName As String) As String

        ' Each included part carries a trailing space so the next part joins with a gap, and the
        ' stock code always gets one. Example: code ABC, group G1 and an included currency USD
        ' give "ABC G1 USD ".
        If DsDiscGrp <> "" Then DsDiscGrp &= " "
        Dim DiscountName As String = DsStkCode & " " & DsDiscGrp
        If SWincludeCurrency And DsCurrency <> "" Then
            If DsCurrency <> SWIgnoreCurrencyCodeChars Then
                DiscountName &= DsCurrency & " "
            End If
        End If
        If SWincludeUOM And DsUnit <> "" Then
            If DsUnit <> SWignoreUOMchars Then
                DiscountName &= DsUnit & " "
            End If
        End If
        ' The summary part has no blank check, unlike currency and unit.
        If SWincludeDiscSummary Then
            DiscountName &= DsSummary & " "
        End If


        If SWautoCreateDiscountName = False Then
            If DsName <> ExitistingName Then
                Return DsName
            Else
                Return ""
            End If
        Else
            If SWautoUpdateDiscountName = False And AddingNewRecord = False Then
                If DsName <> ExitistingName Then
                    Return DsName
                Else
                    Return ""
                End If
            Else
                'CUSTOM extract name
                Dim Len2 As Long = Len(DsNameAppend)
                If Len2 > 40 Then
                    DsNameAppend = Left(DsNameAppend, 40)
                    Len2 = 40
                End If
                If DsNameAppend <> "" Then
                    DiscountName = Trim(DiscountName.Replace(":", ""))
                    DiscountName = Left(DiscountName, 50 - (Len2)) & ":" & DsNameAppend

                    templateStructure.RowCurrent_SetCellValueByTagID(10, DiscountName)
                    Return DiscountName
                Else
                    ' Without an append, the untrimmed base is cut to 50 characters, so a trailing
                    ' space from the last part can remain.
                    DiscountName = Left(DiscountName, 50)
                    templateStructure.RowCurrent_SetCellValueByTagID(10, DiscountName)
                    Return DiscountName
                End If
            End If
        End If

    End Function

#Region " --PriceBook.OrderValueDiscount--"

    ''' <summary>
    ''' Loads one order value discount's breaks into currentList, keyed 1, 2, 3 in collection order,
    ''' with ValueMoreThan as QtyFrom and DiscountPercentValue as DiscValue. The Static OVname
    ''' remembers the last record name loaded, so repeated calls for the same name reuse the list
    ''' without reading the breaks again. A record with more breaks than NumberOfTagColumnsMapped
    ''' shows a message, sets StopFlg and returns False.
    ''' </summary>
    Private Function OrderValueDiscount_LoadQtyBreaks(ordValRec As OrderValueDiscount, ByRef StopFlg As Boolean) As Boolean
        Static OVname As String
        OrderValueDiscount_LoadQtyBreaks = False

        If ordValRec.Name <> OVname Then
            OVname = ordValRec.Name
            currentList.Clear()

            Dim TotalCount As Long = 1
            Dim RowCount As Long = 0

            For Each ordValRow As ValueDiscountBreak In ordValRec.ValueDiscountBreaks
                Dim row As Sage200ord
                ' The check runs before each break is added, so a 13th break triggers it after 12
                ' have already gone into currentList.
                If TotalCount > NumberOfTagColumnsMapped Then
                    Dim ColLetter As String = "OvQty1-5"
                    MsgBox("Your data contains over 12 qty breaks.   PostTrans can handle a maximum of 12 breaks.", MsgBoxStyle.Critical, ApplicationName)
                    StopFlg = True
                    Exit Function
                Else
                    row = New Sage200ord
                End If

                With row
                    .QtyFrom = ordValRow.ValueMoreThan
                    .DiscValue = ordValRow.DiscountPercentValue
                    .dbKey = ordValRow.ValueDiscountBreak
                End With

                'add data
                currentList.Add(TotalCount, row)

                TotalCount += 1
            Next

        End If

        OrderValueDiscount_LoadQtyBreaks = True
    End Function

    ''' <summary>
    ''' Receives one mapped cell during import. Tag 990 is the flat rate. Any other tag ID is split
    ''' into its first two digits minus 10, which give the break number, and its last two digits,
    ''' which give the field code. Example: tag 1100 gives break 1, code 0 (QtyFrom), and tag 1310
    ''' gives break 3, code 10 (DiscValue). The result is always False; what matters is the state
    ''' left in newList, FlatRate and haveAReasonToPRocess.
    ''' </summary>
    Public Function ImportSetFieldValues(Tag As zTag, CellValue As Object, ByRef DataErrorText As String) As Boolean

        haveAReasonToPRocess = True

        ImportSetFieldValues = False

        If Tag.TagID = 990 Then
            FlatRate = CellValue
            haveAReasonToPRocess = True
        Else
            Dim TagID As Long = Tag.TagID
            Dim firstpartNo As Long = ConvertStringToDouble(Left(TagID, 2))
            firstpartNo -= 10
            Dim lastpartNo As Long = ConvertStringToDouble(Right(TagID, 2))

            AddToNewList(firstpartNo, lastpartNo, CellValue)
        End If

    End Function

    ''' <summary>
    ''' Makes an order value discount's stored breaks match the imported ones, pairing them by
    ''' position so that the n-th stored break takes the n-th imported break. Stored breaks with no
    ''' imported partner are deleted, and leftover imported breaks are added. Every path leaves the
    ''' result False, and problems are reported through DataErrorText and StopAllFlg.
    ''' </summary>
    Public Function OrderValueDiscount_ImportProcess(OvID As String, OvName As String, ordValRec As OrderValueDiscount, ByRef DataErrorText As String, ByRef StopAllFlg As Boolean) As Boolean

        OrderValueDiscount_ImportProcess = False

        If haveAReasonToPRocess = False Then
            ' do nothing
        Else
            ' The load refreshes currentList for this record. It is also where a record with too
            ' many breaks stops the import through StopAllFlg.
            If OrderValueDiscount_LoadQtyBreaks(ordValRec, StopAllFlg) = False Then Exit Function

            Dim ord200qty As Sage200ord
            Dim existingDbKeys As New ArrayList

            Dim i As Long = 1
            ' Each stored break is compared with the next imported one and rewritten only when the
            ' threshold or the value differs. Unlike the stock and group versions there is no zero
            ' check here, so an imported 0/0 break overwrites its partner.
            For Each ordValRow As ValueDiscountBreak In ordValRec.ValueDiscountBreaks
                ord200qty = GetNextQtyBreak(i)

                If Not IsNothing(ord200qty) Then
                    'edit
                    If ordValRow.ValueMoreThan <> ord200qty.QtyFrom Or ordValRow.DiscountPercentValue <> ord200qty.DiscValue Then
                        With ordValRow
                            .ValueMoreThan = ord200qty.QtyFrom
                            .DiscountPercentValue = ord200qty.DiscValue

                            '-------------------------------------
                            Dim actText As String = "Edit Qty break " & OvName
                            Dim classname As String = "Sage.Accounting.PriceBook.ValueDiscountBreak"
                            acc.exceptionHandler.AddAllowables(ordValRow, classname)
                            ' Retry loop. A Sage accounting exception goes to HandleException: a
                            ' True result repeats the Update, and False abandons this break and
                            ' moves on. Any other exception records its message in DataErrorText
                            ' and ends the whole method, leaving later breaks untouched.
                            Do
                                Try
                                    .Update()
                                    Exit Do
                                Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                    If acc.exceptionHandler.HandleException(ordValRow, classname, actText, ex, DataErrorText, StopAllFlg, "") Then
                                        'repeat save with user warning added
                                    Else
                                        Exit Do
                                    End If
                                Catch ex As Exception
                                    DataErrorText = "Edit Qty break " & OvName & " - " & ex.Message
                                    Exit Function
                                End Try
                            Loop
                        End With
                    End If
                Else
                    'delete
                    existingDbKeys.Add(ordValRow.ValueDiscountBreak)
                End If
            Next

            'add new
            ord200qty = GetNextQtyBreak(i)
            ' Adding continues from the shared counter, so only imported breaks beyond the last
            ' paired one are added. A break is added only when both QtyFrom and DiscValue are
            ' non-zero, and a zero break is skipped without ending the loop. Example: with 2
            ' stored breaks and imported breaks 1 to 4, breaks 3 and 4 are the candidates.
            Do While Not IsNothing(ord200qty)
                If ord200qty.QtyFrom <> 0 And ord200qty.DiscValue <> 0 Then
                    Dim newRec As ValueDiscountBreak = ordValRec.ValueDiscountBreaks.AddNew()
                    With newRec
                        .ValueMoreThan = ord200qty.QtyFrom
                        .DiscountPercentValue = ord200qty.DiscValue

                        '-------------------------------------
                        Dim actText As String = "Add Qty break " & OvName
                        Dim classname As String = "Sage.Accounting.PriceBook.ValueDiscountBreak"
                        acc.exceptionHandler.AddAllowables(newRec, classname)
                        Do
                            Try
                                ' The parent key is set inside the retry, so every attempt links
                                ' the new break to this order value discount before saving.
                                .OrderValueDiscountDbKey = ordValRec.OrderValueDiscount
                                .Update()
                                Exit Do
                            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                If acc.exceptionHandler.HandleException(newRec, classname, actText, ex, DataErrorText, StopAllFlg, "") Then
                                    'repeat save with user warning added
                                Else
                                    Exit Do
                                End If
                            Catch ex As Exception
                                DataErrorText = "Add Qty break " & OvName & " - " & ex.Message
                                Exit Function
                            End Try
                        Loop
                    End With
                End If
                ord200qty = GetNextQtyBreak(i)
            Loop

            'Delete any existing excess
            Do While existingDbKeys.Count > 0
                For Each ordValRow As ValueDiscountBreak In ordValRec.ValueDiscountBreaks
                    If existingDbKeys.Contains(ordValRow.ValueDiscountBreak) Then

                        existingDbKeys.Remove(ordValRow.ValueDiscountBreak)

                        '-------------------------------------
                        Dim actText As String = "Delete Qty break " & OvName
                        Dim classname As String = "Sage.Accounting.PriceBook.ValueDiscountBreak"
                        acc.exceptionHandler.AddAllowables(ordValRow, classname)
                        While True
                            Try
                                ordValRow.Delete()
                                Continue Do 'rescan to avoid interator error 
                            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                If acc.exceptionHandler.HandleException(ordValRow, classname, actText, ex, DataErrorText, StopAllFlg, "") Then
                                    'repeat save with user warning added
                                Else
                                    Exit While
                                End If
                            Catch ex As Exception
                                DataErrorText = "Delete Qty break " & OvName & " - " & ex.Message
                                Exit Function
                            End Try
                        End While
                    End If
                Next
                Exit Do
            Loop

        End If

    End Function

    ''' <summary>
    ''' Answers one tag for an order value discount, loading its breaks first when the record
    ''' differs from the last one loaded. A load stopped by the break limit yields an empty string.
    ''' </summary>
    Public Function OrderValueDiscount_GetTagValue(ordValRec As OrderValueDiscount, TagID As Long) As String

        Dim StopFlg As Boolean = False
        If OrderValueDiscount_LoadQtyBreaks(ordValRec, StopFlg) = False Then Return ""

        Return GetTagValueFromList(TagID)

    End Function

#End Region

#Region " --StockItemDiscount--"

    ''' <summary>
    ''' Deletes every customer assignment of one stock item discount. The collection is filtered on
    ''' StockItemDiscountDbKey, cleared, then saved with Update, and that Clear followed by Update
    ''' is what removes the rows. Retries follow the HandleException pattern, and other exceptions
    ''' set DataErrorText and end the method.
    ''' </summary>
    Public Sub StockItemDiscount_DeleteAllInGroup(StockItemDiscountDbKey As Long, DsName As String, ByRef DataErrorText As String)
        '-------------------------------------
        'Create Query
        Dim toDeletelist As New Sage.Accounting.PriceBook.CustStockItemDiscounts

        '-------------------------------------
        'current discount groups
        Dim actText As Object = "Delete Disocunt Groups assigned to " & DsName
        Dim classname As String = "Sage.Accounting.PriceBook.CustStockItemDiscounts"
        acc.exceptionHandler.AddAllowables(toDeletelist, classname)
        Do
            Try
                toDeletelist.Query.Filters.Add(New Sage.ObjectStore.Filter("StockItemDiscountDbKey", StockItemDiscountDbKey))

                'delete all
                toDeletelist.Clear()
                toDeletelist.Update()

                Exit Do
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                If acc.exceptionHandler.HandleException(toDeletelist, classname, actText, ex, DataErrorText, False, "") Then
                    'repeat save with user warning added
                Else
                    Exit Do
                End If
            Catch ex As Exception
                DataErrorText = "The Discount Group record could not be unassigned. " & ex.Message
                Exit Sub
            End Try
        Loop


    End Sub

    ''' <summary>
    ''' Prepares a stock item discount before it is saved and builds the summary text used for its
    ''' name. With a non-zero FlatRate it switches the record to a flat rate, unless break 1 also
    ''' has a quantity, which stops the whole import. Without a flat rate it turns flat rate off and
    ''' appends each imported break to DsSummary. It returns True only after setting a flat rate.
    ''' </summary>
    Public Function StockItemDiscount_ImportProcessBeforeUpdate(OvID As String, OvName As String, discRec As StockItemDiscount, ByRef DataErrorText As String, ByRef StopAllFlg As Boolean, ByRef DsSummary As String) As Boolean

        StockItemDiscount_ImportProcessBeforeUpdate = False

        If haveAReasonToPRocess = False Then
            ' do nothing
        Else
            ' For special and amount types, the type writes a prefix into DsSummary, replacing the
            ' caller's text. A percentage type keeps DsSummary as passed and adds a % suffix to
            ' the first value. Any other type leaves DsSummary as passed.
            Dim ValueType As String = ""
            Select Case discRec.DiscountType
                Case DiscountTypeEnum.Special
                    DsSummary = "Sp "
                Case DiscountTypeEnum.Amount
                    DsSummary = "Amt "
                Case DiscountTypeEnum.Percentage
                    ValueType = "%"
            End Select
            Dim isPercentage As Boolean = (discRec.DiscountType = DiscountTypeEnum.Percentage)

            '-----------------------------

            If FlatRate <> 0 Then
                ' The conflict check looks only at break 1. On a conflict, the cursor moves to the
                ' flat rate cell (tag 990) before the message, and the whole import stops.
                If DoesQtyBreak1exist() Then
                    templateStructure.RowCurrent_MoveToCellbyTagID(990)
                    MsgBox("You cannot have Qty breaks and a flat rate!.", MsgBoxStyle.Critical, ApplicationName)
                    StopAllFlg = True
                    Return False
                Else

                    'set as flat rate
                    discRec.FlatRateUsed = True

                    ' Percentage records take the flat rate in FlatRateValuePercentage, and other
                    ' records in FlatRateValue. Example: an amount type with FlatRate 2.5 gives
                    ' "Flat Amt 2.5", and a special type with FlatRate 3 gives "Flat Sp 3".
                    If isPercentage Then
                        discRec.FlatRateValuePercentage = FlatRate
                        DsSummary = "Flat " & DsSummary & FlatRate & ValueType
                    Else
                        discRec.FlatRateValue = FlatRate
                        DsSummary = "Flat " & DsSummary & FlatRate & ValueType
                    End If

                    ' Clearing the flag makes the AfterUpdate step skip break syncing for this
                    ' record, so the stored quantity breaks stay as they are.
                    haveAReasonToPRocess = False
                    Return True
                End If
            Else
                'no flat rate

                discRec.FlatRateUsed = False
                ' FlatRateValue is zeroed, but FlatRateValuePercentage is left as stored.
                If discRec.FlatRateValue <> 0 Then
                    discRec.FlatRateValue = 0
                End If

                ' The first imported break is written as qty=value with the type suffix, and later
                ' ones as ,qty=value without it. Breaks with QtyFrom 0 are left out. Example:
                ' percentage breaks (10, 5) and (20, 7.5) give "10=5%,20=7.5". qtyNo is cleared
                ' after the first break even when its quantity is 0, so in that case the text
                ' starts with a comma.
                Dim qtyNo As Boolean = True
                Dim i As Long = 1
                Dim ord200qty As Sage200ord = GetNextQtyBreak(i)
                Do While Not IsNothing(ord200qty)
                    If qtyNo Then
                        If ord200qty.QtyFrom > 0 Then
                            DsSummary &= ord200qty.QtyFrom & "=" & ord200qty.DiscValue & ValueType
                        End If
                        qtyNo = False
                    Else
                        If ord200qty.QtyFrom > 0 Then
                            DsSummary &= "," & ord200qty.QtyFrom & "=" & ord200qty.DiscValue
                        End If
                    End If

                    ord200qty = GetNextQtyBreak(i)
                Loop

            End If

        End If


    End Function

    ''' <summary>
    ''' Makes a stock item discount's stored quantity breaks match the imported ones after the
    ''' discount itself is saved, pairing by position as OrderValueDiscount_ImportProcess does. A
    ''' stored break paired with an imported 0/0 break, or with none, is queued and deleted at the
    ''' end. The result is always False.
    ''' </summary>
    Public Function StockItemDiscount_ImportProcessAfterUpdate(OvID As String, OvName As String, discRec As StockItemDiscount, ByRef DataErrorText As String, ByRef StopAllFlg As Boolean) As Boolean

        StockItemDiscount_ImportProcessAfterUpdate = False

        If haveAReasonToPRocess = False Then
            ' do nothing
        Else
            '----------
            Dim ord200qty As Sage200ord
            Dim existingDbKeys As New ArrayList

            Dim i As Long = 1


            Dim IsPercentage As Boolean = (discRec.DiscountType = DiscountTypeEnum.Percentage)

            Do
                ' The Do wrapper exists so that Continue Do can restart this For loop after the
                ' breaks are cleared; a normal pass ends at Exit Do.
                For Each PersistentRec As StockItemQtyDiscBreak In discRec.QuantityBreaks
                    ord200qty = GetNextQtyBreak(i)

                    If Not IsNothing(ord200qty) Then
                        Dim matchFlg As Boolean = False
                        With PersistentRec
                            ' Percentage records are compared on DiscountValuePercentage and other
                            ' records on DiscountAmountValue. The surcharge and discount branches
                            ' compare the same way. A True matchFlg means the pair differs and
                            ' needs an edit.
                            If IsPercentage Then
                                If .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge Then
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Or .DiscountValuePercentage <> ord200qty.DiscValue Then matchFlg = True
                                Else
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Or .DiscountValuePercentage <> ord200qty.DiscValue Then matchFlg = True
                                End If
                            Else
                                If .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge Then
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Or .DiscountAmountValue <> ord200qty.DiscValue Then matchFlg = True
                                Else
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Or .DiscountAmountValue <> ord200qty.DiscValue Then matchFlg = True
                                End If
                            End If

                            ' An imported break with both fields 0 marks its stored partner for
                            ' deletion instead of an edit.
                            If ord200qty.QtyFrom = 0 And ord200qty.DiscValue = 0 Then
                                existingDbKeys.Add(PersistentRec)
                                matchFlg = False
                            End If

                            If matchFlg Then
                                '-------------------------------------
                                Dim actText As String = "Edit Stock Qty break " & OvName
                                Dim classname As String = "Sage.Accounting.PriceBook.StockItemQtyDiscBreak"
                                acc.exceptionHandler.AddAllowables(PersistentRec, classname)
                                Try
                                    ' Values are stored as their absolute size, and the sign of
                                    ' DiscValue chooses surcharge (negative) or discount; the load
                                    ' reverses this by negating surcharges. Example: DiscValue -3
                                    ' is stored as 3 with type Surcharge.
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Then .QuantityMoreThan = ord200qty.QtyFrom
                                    If IsPercentage Then
                                        .DiscountValuePercentage = Math.Abs(ord200qty.DiscValue)
                                    Else
                                        .DiscountValue = Math.Abs(ord200qty.DiscValue)
                                    End If
                                    If ord200qty.DiscValue < 0 Then
                                        .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge
                                    Else
                                        .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Discount
                                    End If
                                    .Update()

                                Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                    '--- this is reqd if the qty from is just changed - this cannot be overcome in DB when using GUI
                                    discRec.QuantityBreaks.Clear()
                                    discRec.QuantityBreaks.Update()
                                    ' With i back at 1 and the For loop rerun over the cleared
                                    ' collection, no stored break gets paired, so the add step
                                    ' below recreates the breaks from break 1 onward.
                                    i = 1
                                    Continue Do

                                Catch ex As Exception
                                    DataErrorText = "Edit Stock Qty break " & OvName & " - " & ex.Message
                                    Exit Function
                                End Try
                            End If

                        End With
                    Else
                        'delete
                        existingDbKeys.Add(PersistentRec)
                    End If
                Next
                Exit Do
            Loop


            'add new
            ord200qty = GetNextQtyBreak(i)
            ' Unlike the order value version, adding stops at the first imported break whose
            ' QtyFrom or DiscValue is 0, so later breaks are not added. Example: with no stored
            ' breaks and imported (10, 5), (0, 0), (30, 8), only the first is added.
            Do While Not IsNothing(ord200qty)
                If ord200qty.QtyFrom <> 0 And ord200qty.DiscValue <> 0 Then

                    Dim newRec As StockItemQtyDiscBreak = discRec.QuantityBreaks.AddNew()
                    With newRec
                        '-------------------------------------
                        Dim actText As String = "Add Stock Qty break " & OvName
                        Dim classname As String = "Sage.Accounting.PriceBook.StockItemQtyDiscBreak"
                        acc.exceptionHandler.AddAllowables(newRec, classname)
                        Do
                            Try
                                .QuantityMoreThan = ord200qty.QtyFrom
                                If IsPercentage Then
                                    .DiscountValuePercentage = Math.Abs(ord200qty.DiscValue)
                                Else
                                    .DiscountValue = Math.Abs(ord200qty.DiscValue)
                                End If
                                If ord200qty.DiscValue < 0 Then
                                    .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge
                                Else
                                    .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Discount
                                End If
                                .StockItemDiscountDbKey = discRec.StockItemDiscount
                                .Update()
                                Exit Do
                            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                If acc.exceptionHandler.HandleException(newRec, classname, actText, ex, DataErrorText, StopAllFlg, "") Then
                                    'repeat save with user warning added
                                Else
                                    Exit Do
                                End If
                            Catch ex As Exception
                                DataErrorText = "Add Stock Qty break " & OvName & " - " & ex.Message
                                Exit Function
                            End Try
                        Loop
                    End With
                Else
                    Exit Do
                End If
                ord200qty = GetNextQtyBreak(i)
            Loop

            'Delete any existing excess

            Dim actText1 As String = "Delete Stock Qty break " & OvName
            ' Queued rows are deleted late-bound through Object. The first exception stops the
            ' remaining deletions and leaves its message in DataErrorText, without setting
            ' StopAllFlg.
            Try
                With existingDbKeys
                    For Each itm As Object In existingDbKeys
                        itm.Delete()
                    Next
                End With

            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                DataErrorText = "Delete Stock Qty break " & OvName & " - " & ex.Message
            Catch ex As Exception
                DataErrorText = "Delete Stock Qty break " & OvName & " - " & ex.Message
            End Try
        End If
    End Function

    ''' <summary>
    ''' The same tag lookup as OrderValueDiscount_GetTagValue, for stock item discounts.
    ''' </summary>
    Public Function StockItemDiscount_GetTagValue(discRec As Sage.Accounting.PriceBook.StockItemDiscount, TagID As Long) As String

        Dim StopFlg As Boolean = False
        If StockItemDiscount_LoadQtyBreaks(discRec, StopFlg) Then Return GetTagValueFromList(TagID)

        Return ""

    End Function

    ''' <summary>
    ''' Loads a stock item discount's breaks into currentList, and resets FlatRate, only when its
    ''' name differs from the last one loaded. Keys follow each break's position in QuantityBreaks
    ''' and advance for every break read, including skipped ones, so gaps can appear. Example:
    ''' breaks (0, 0) and (10, 5) give only key 2, so tag 1100 reads empty and tag 1200 reads 10. A
    ''' break without a flat rate is kept only when both its quantity and its value are above 0.
    ''' </summary>
    Private Function StockItemDiscount_LoadQtyBreaks(discRec As StockItemDiscount, ByRef StopFlg As Boolean) As Boolean
        Static OVname As String

        StockItemDiscount_LoadQtyBreaks = False

        If discRec.Name <> OVname Then
            OVname = discRec.Name
            currentList.Clear()
            FlatRate = 0

            Dim TotalCount As Long = 1
            Dim RowCount As Long = 0

            Dim IsPercentage As Boolean = False
            If discRec.DiscountType = Sage.Accounting.PriceBook.DiscountTypeEnum.Percentage Then IsPercentage = True

            ' Read once before the loop; the record's flag decides whether its breaks feed
            ' FlatRate or currentList.
            Dim ThisIsFlatRate As Boolean = discRec.FlatRateUsed

            Dim itemFoundFlg As Boolean = False
            For Each persRec As Sage.Accounting.PriceBook.StockItemQtyDiscBreak In discRec.QuantityBreaks
                ' The limit counts every break read, whether or not it is kept.
                If TotalCount > NumberOfTagColumnsMapped Then
                    MsgBox("Your data contains over 12 qty breaks.   PostTrans can handle a maximum of 12 breaks.", MsgBoxStyle.Critical, ApplicationName)
                    StopFlg = True
                    Exit Function
                End If
                ' FlatRate is reset above. It is set only when the record uses a flat
                ' rate, from the last break read.
                If ThisIsFlatRate Then
                    If IsPercentage Then
                        FlatRate = persRec.DiscountPercentValue
                    Else
                        FlatRate = persRec.DiscountAmountValue
                    End If
                Else

                    Dim addFlg As Boolean = False
                    If IsPercentage Then
                        If persRec.QuantityMoreThan > 0 And persRec.DiscountPercentValue > 0 Then addFlg = True
                    Else
                        If persRec.QuantityMoreThan > 0 And persRec.DiscountValue > 0 Then addFlg = True
                    End If

                    If addFlg Then
                        Dim row As New Sage200ord
                        With row
                            .QtyFrom = persRec.QuantityMoreThan

                            If IsPercentage Then
                                .DiscValue = persRec.DiscountPercentValue
                                If persRec.DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge AndAlso .DiscValue > 0 Then .DiscValue = -.DiscValue
                            Else
                                .DiscValue = persRec.DiscountValue

                                ' Surcharges are turned negative here, for both amount and
                                ' percentage values.
                                If persRec.DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge Then
                                    If .DiscValue > 0 Then
                                        .DiscValue = -.DiscValue
                                    End If
                                End If
                            End If
                            .dbKey = persRec.StockItemQtyDiscBreak
                        End With

                        'add data
                        currentList.Add(TotalCount, row)
                    End If
                End If
                TotalCount += 1
            Next

        End If

        StockItemDiscount_LoadQtyBreaks = True
    End Function

#End Region

#Region " --PriceBook.ProductGroupDiscount--"

    ''' <summary>
    ''' Product group counterpart of StockItemDiscount_ImportProcessBeforeUpdate, with the same
    ''' summary text, the same check on break 1, and a True result only after setting a flat rate.
    ''' On the flat-rate path it writes FlatRateValue for both percentage and amount types.
    ''' </summary>
    Public Function ProductGroupDiscounts_ImportProcessBeforeUpdate(OvID As String, OvName As String, discRec As ProductGroupDiscount, ByRef DataErrorText As String, ByRef StopAllFlg As Boolean, ByRef DsSummary As String) As Boolean
        ProductGroupDiscounts_ImportProcessBeforeUpdate = False

        If haveAReasonToPRocess = False Then
            ' do nothing
        Else
            Dim ValueType As String = ""
            Select Case discRec.DiscountType
                Case DiscountTypeEnum.Special
                    DsSummary = "Sp "
                Case DiscountTypeEnum.Amount
                    DsSummary = "Amt "
                Case DiscountTypeEnum.Percentage
                    ValueType = "%"
            End Select
            Dim isPercentage As Boolean = (discRec.DiscountType = DiscountTypeEnum.Percentage)
            '-----------------------------

            If FlatRate <> 0 Then
                If DoesQtyBreak1exist() Then
                    templateStructure.RowCurrent_MoveToCellbyTagID(990)
                    MsgBox("You cannot have Qty breaks and a flat rate!.", MsgBoxStyle.Critical, ApplicationName)
                    StopAllFlg = True
                    Return False
                Else
                    'set as flat rate
                    discRec.FlatRateUsed = True

                    'set a nominal value
                    discRec.FlatRateValue = 6.5
                    ' This Update saves the record with FlatRateUsed True and FlatRateValue 6.5.
                    ' FlatRate is assigned only afterwards, without another save here, so that
                    ' value reaches the database only when the record is next saved.
                    discRec.Update()

                    discRec.FlatRateValue = FlatRate
                    DsSummary = "Flat " & DsSummary & FlatRate & ValueType

                    haveAReasonToPRocess = False
                    Return True
                End If
            Else
                'no flat rate
                discRec.FlatRateValue = 0
                ' Both fields are cleared unconditionally here, whereas the stock version zeroes
                ' FlatRateValue only when it is non-zero.
                discRec.FlatRateUsed = False

                Dim qtyNo As Boolean = True
                Dim i As Long = 1
                Dim ord200qty As Sage200ord = GetNextQtyBreak(i)
                Do While Not IsNothing(ord200qty)
                    If qtyNo Then
                        If ord200qty.QtyFrom > 0 Then
                            DsSummary &= ord200qty.QtyFrom & "=" & ord200qty.DiscValue & ValueType
                        End If
                        qtyNo = False
                    Else
                        If ord200qty.QtyFrom > 0 Then
                            DsSummary &= "," & ord200qty.QtyFrom & "=" & ord200qty.DiscValue
                        End If
                    End If

                    ord200qty = GetNextQtyBreak(i)
                Loop

            End If

        End If

    End Function

    ''' <summary>
    ''' Product group counterpart of StockItemDiscount_ImportProcessAfterUpdate, with the same
    ''' positional pairing, deletion of 0/0 pairs, reset and rebuild after a Sage accounting
    ''' exception during an edit, and stop at the first zero break when adding. It compares on
    ''' DiscountPercentValue for percentage records and on DiscountValue otherwise, and it writes
    ''' DiscountValue in both cases.
    ''' </summary>
    Public Function ProductGroupDiscounts_ImportProcessAfterUpdate(OvID As String, OvName As String, discRec As ProductGroupDiscount, ByRef DataErrorText As String, ByRef StopAllFlg As Boolean) As Boolean
        ProductGroupDiscounts_ImportProcessAfterUpdate = False

        If haveAReasonToPRocess = False Then
            ' do nothing
        Else
            '----------
            Dim ord200qty As Sage200ord
            Dim existingDbKeys As New ArrayList

            Dim i As Long = 1

            Dim IsPercentage As Boolean = (discRec.DiscountType = DiscountTypeEnum.Percentage)

            Do
                For Each PersistentRec As ProductGroupQtyDiscBreak In discRec.QuantityBreaks
                    ord200qty = GetNextQtyBreak(i)

                    If Not IsNothing(ord200qty) Then
                        Dim matchFlg As Boolean = False
                        With PersistentRec
                            If IsPercentage Then
                                If .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge Then
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Or .DiscountPercentValue <> ord200qty.DiscValue Then matchFlg = True
                                Else
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Or .DiscountPercentValue <> ord200qty.DiscValue Then matchFlg = True
                                End If
                            Else
                                If .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge Then
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Or .DiscountValue <> ord200qty.DiscValue Then matchFlg = True
                                Else
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Or .DiscountValue <> ord200qty.DiscValue Then matchFlg = True
                                End If
                            End If

                            If ord200qty.QtyFrom = 0 And ord200qty.DiscValue = 0 Then
                                existingDbKeys.Add(PersistentRec)
                                matchFlg = False
                            End If

                            If matchFlg Then
                                '-------------------------------------
                                Dim actText As String = "Edit Stock Group Qty break " & OvName
                                Dim classname As String = "Sage.Accounting.PriceBook.ProductGroupQtyDiscBreak"
                                acc.exceptionHandler.AddAllowables(PersistentRec, classname)
                                Try
                                    If .QuantityMoreThan <> ord200qty.QtyFrom Then .QuantityMoreThan = ord200qty.QtyFrom
                                    If IsPercentage Then
                                        .DiscountValue = Math.Abs(ord200qty.DiscValue)
                                    Else
                                        .DiscountValue = Math.Abs(ord200qty.DiscValue)
                                    End If
                                    If ord200qty.DiscValue < 0 Then
                                        .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge
                                    Else
                                        .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Discount
                                    End If
                                    .Update()

                                Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                    '--- this is reqd if the qty from is just changed - this cannot be overcome in DB when using GUI
                                    discRec.QuantityBreaks.Clear()
                                    discRec.QuantityBreaks.Update()
                                    ' Restarting with i at 1 after the breaks are cleared sends
                                    ' every imported break to the add step.
                                    i = 1
                                    Continue Do

                                Catch ex As Exception
                                    DataErrorText = "Edit Stock Group Qty break " & OvName & " - " & ex.Message
                                    Exit Function
                                End Try
                            End If

                        End With
                    Else
                        'delete
                        existingDbKeys.Add(PersistentRec)
                    End If
                Next
                Exit Do
            Loop

            'add new
            ord200qty = GetNextQtyBreak(i)
            ' As in the stock version, adding stops at the first imported break that has a zero
            ' field.
            Do While Not IsNothing(ord200qty)
                If ord200qty.QtyFrom <> 0 And ord200qty.DiscValue <> 0 Then

                    Dim newRec As ProductGroupQtyDiscBreak = discRec.QuantityBreaks.AddNew()
                    With newRec
                        '-------------------------------------
                        Dim actText As String = "Add Stock Group Qty break " & OvName
                        Dim classname As String = "Sage.Accounting.PriceBook.ProductGroupQtyDiscBreak"
                        acc.exceptionHandler.AddAllowables(newRec, classname)
                        Do
                            Try
                                .QuantityMoreThan = ord200qty.QtyFrom
                                If IsPercentage Then
                                    .DiscountValue = Math.Abs(ord200qty.DiscValue)
                                Else
                                    .DiscountValue = Math.Abs(ord200qty.DiscValue)
                                End If
                                If ord200qty.DiscValue < 0 Then
                                    .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge
                                Else
                                    .DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Discount
                                End If
                                .ProductGroupDiscountDbKey = discRec.ProductGroupDiscount
                                .Update()
                                Exit Do
                            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                If acc.exceptionHandler.HandleException(newRec, classname, actText, ex, DataErrorText, StopAllFlg, "") Then
                                    'repeat save with user warning added
                                Else
                                    Exit Do
                                End If
                            Catch ex As Exception
                                DataErrorText = "Add Stock Group Qty break " & OvName & " - " & ex.Message
                                Exit Function
                            End Try
                        Loop
                    End With
                Else
                    Exit Do
                End If
                ord200qty = GetNextQtyBreak(i)
            Loop

            'Delete any existing excess

            Dim actText1 As String = "Delete Stock Group Qty break " & OvName
            Try
                With existingDbKeys
                    For Each itm As Object In existingDbKeys
                        itm.Delete()
                    Next
                End With

            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                DataErrorText = "Delete Stock Group Qty break " & OvName & " - " & ex.Message
            Catch ex As Exception
                DataErrorText = "Delete Stock Group Qty break " & OvName & " - " & ex.Message
            End Try
        End If
    End Function

    ''' <summary>
    ''' Deletes every customer assignment of one product group discount by filtering
    ''' CustProdGroupDiscounts on ProductGroupDiscountDbKey, clearing the collection and saving it.
    ''' Retries work as in StockItemDiscount_DeleteAllInGroup.
    ''' </summary>
    Public Sub ProductGroupDiscounts_DeleteAllInGroup(StockGroupItemDiscountDbKey As Long, DsName As String, ByRef DataErrorText As String)

        '-------------------------------------
        'Create Query
        Dim toDeletelist As New CustProdGroupDiscounts

        '-------------------------------------
        'current discount groups
        Dim actText As Object = "Delete Disocunt Groups assigned to " & DsName
        Dim classname As String = "Sage.Accounting.PriceBook.CustProdGroupDiscounts"
        acc.exceptionHandler.AddAllowables(toDeletelist, classname)
        Do
            Try
                toDeletelist.Query.Filters.Add(New Sage.ObjectStore.Filter("ProductGroupDiscountDbKey", StockGroupItemDiscountDbKey))

                'delete all
                toDeletelist.Clear()
                toDeletelist.Update()

                Exit Do
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                If acc.exceptionHandler.HandleException(toDeletelist, classname, actText, ex, DataErrorText, False, "") Then
                    'repeat save with user warning added
                Else
                    Exit Do
                End If
            Catch ex As Exception
                DataErrorText = "The Discount Group record could not be unassigned. " & ex.Message
                Exit Sub
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Loads a product group discount's breaks into currentList when its name differs from the last
    ''' one loaded, resetting FlatRate. Unlike the stock version, keys advance only for kept breaks,
    ''' so they stay contiguous. Example: breaks (0, 0) and (10, 5) give key 1. A break is kept
    ''' whenever QuantityMoreThan is non-zero, whatever its value.
    ''' </summary>
    Private Function ProductGroupDiscounts_LoadQtyBreaks(discRec As Sage.Accounting.PriceBook.ProductGroupDiscount, ByRef StopFlg As Boolean) As Boolean
        Static SGcode As String
        ProductGroupDiscounts_LoadQtyBreaks = False
        If discRec.Name <> SGcode Then
            SGcode = discRec.Name
            currentList.Clear()
            FlatRate = 0

            Dim TotalCount As Long = 1
            Dim RowCount As Long = 0


            Dim IsPercentage As Boolean = False
            If discRec.DiscountType = Sage.Accounting.PriceBook.DiscountTypeEnum.Percentage Then IsPercentage = True

            Dim ThisIsFlatRate As Boolean = discRec.FlatRateUsed

            For Each persRec As Sage.Accounting.PriceBook.ProductGroupQtyDiscBreak In discRec.QuantityBreaks
                If TotalCount > NumberOfTagColumnsMapped Then
                    MsgBox("Your data contains over 12 qty breaks.   PostTrans can handle a maximum of 12 breaks.", MsgBoxStyle.Critical, ApplicationName)
                    StopFlg = True
                    Exit Function
                End If

                ' For a flat-rate record, FlatRate takes DiscountValue when the type is percentage
                ' and DiscountPercentValue otherwise. It is read from each break, so the last
                ' break wins.
                If ThisIsFlatRate Then
                    If IsPercentage Then
                        FlatRate = persRec.DiscountValue
                    Else
                        FlatRate = persRec.DiscountPercentValue
                    End If
                Else
                    If persRec.QuantityMoreThan <> 0 Then
                        Dim row As New Sage200ord
                        With row
                            .QtyFrom = persRec.QuantityMoreThan

                            ' Surcharges are always negated here, using the same field choice as
                            ' the flat rate: percentage types read DiscountValue, and other types
                            ' read DiscountPercentValue.
                            If persRec.DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.Surcharge Then
                                If IsPercentage Then
                                    .DiscValue = -persRec.DiscountValue
                                Else
                                    .DiscValue = -persRec.DiscountPercentValue
                                End If
                            Else
                                If IsPercentage Then
                                    .DiscValue = persRec.DiscountValue
                                Else
                                    .DiscValue = persRec.DiscountPercentValue
                                End If
                            End If
                            .dbKey = persRec.ProductGroupQtyDiscBreak
                        End With

                        'add data
                        currentList.Add(TotalCount, row)
                        TotalCount += 1
                    End If
                End If

            Next

        End If

        ProductGroupDiscounts_LoadQtyBreaks = True
    End Function

    ''' <summary>
    ''' The same tag lookup for product group discounts; it returns an empty string when the load
    ''' stops at the break limit.
    ''' </summary>
    Public Function ProductGroupDiscounts_getTagValue(discRec As Sage.Accounting.PriceBook.ProductGroupDiscount, TagID As Long) As String
        Dim StopFlg As Boolean = False
        If ProductGroupDiscounts_LoadQtyBreaks(discRec, StopFlg) = False Then Return ""

        Return GetTagValueFromList(TagID)

    End Function

#End Region

    ''' <summary>
    ''' Decodes a tag ID the way ImportSetFieldValues does, then reads currentList. Tag 990 returns
    ''' FlatRate, code 0 returns QtyFrom and code 10 returns DiscValue. A missing break or any other
    ''' code returns an empty string. Example: tag 1310 gives break 3's DiscValue, and tag 1305
    ''' gives an empty string. Numbers come back converted to strings, so a stored 0 returns "0",
    ''' not an empty string.
    ''' </summary>
    Private Function GetTagValueFromList(TagID As Long) As String

        If TagID = 990 Then
            Return FlatRate
        End If

        Dim firstpartNo As Long = ConvertStringToDouble(Left(TagID, 2))
        firstpartNo -= 10
        Dim lastpartNo As Long = ConvertStringToDouble(Right(TagID, 2))

        Dim returnValue As Object = Nothing
        If currentList.ContainsKey(firstpartNo) Then
            Select Case lastpartNo
                Case 0
                    returnValue = currentList(firstpartNo).QtyFrom
                Case 10
                    returnValue = currentList(firstpartNo).DiscValue
            End Select
        End If

        If IsNothing(returnValue) Then
            Return ""
        Else
            Return returnValue
        End If

    End Function

    ''' <summary>
    ''' One quantity break as held in newList or currentList. QtyFrom is the threshold and DiscValue
    ''' the value; the stock item and product group loads make DiscValue negative for surcharges.
    ''' dbKey is the stored break's key when the break was loaded from the database.
    ''' </summary>
    Public Class Sage200ord
        Public QtyFrom As Double = 0
        Public DiscValue As Double = 0
        Public dbKey As Long = 0
        Public Action As String = ""

        'processing
        Public _ProcessedFlg As Boolean = False
    End Class

End Class
