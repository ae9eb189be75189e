' Keeps a cached copy of the settings sheet and serves settings by cell address. Each setting row
' holds a value, a dataType number one column to its right, and a marker plus description two
' columns to its right. GetSettingByRangeWithConversion converts the cached value by that type,
' and CellRef and CellRefDate settings hold an address whose text is then read from the active
' sheet. The cache loads on the first read when empty, and again when CheckIfWorkbookHasChanged
' sees a different workbook path. SettingSaveToSheet writes to the sheet only, so the cache shows
' new values after ClearCache or CacheLoad, while GetSettingDoesEndpointExistByRange primes a
' one-entry cache that the next conversion for the same address reuses.
Partial Public Class zSheetSettings
    ''' <summary>
    ''' Holds Value2 of the block read from A1; Excel returns it 1-based, so (row, column) match the
    ''' sheet's own numbers. It stays Nothing until loaded.
    ''' </summary>
    Private SettingsSheetContents(,) As Object
    Private SettingsSheetContentsTopRow As Long = 0
    Private lastSettingdatatype As dataType

    ''' <summary>
    ''' Holds the description text of the last setting read, which is used in the LastErrorPosition2
    ''' messages.
    ''' </summary>
    Public lastSettingName As String


    ''' <summary>
    ''' Holds the workbook path after CacheLoad, and then the address used by the last CellRef or
    ''' CellRefDate setting read.
    ''' </summary>
    Public Last_GetSettingByRef As Object

    ''' <summary>
    ''' Holds the workbook path seen at the last check; a different current path triggers a reload.
    ''' </summary>
    Private SelectionChanged_LastWorkBook As String = ""

    Public PostTrans_SetupButtonLockedCell As String = "A3"

    ''' <summary>
    ''' LastRef is the address and LastGetSetting its converted value, both set by
    ''' GetSettingDoesEndpointExistByRange. ClearCache does not reset them, so a repeat of LastRef
    ''' returns the stored value even after a reload.
    ''' </summary>
    Private LastRef As String = ""
    Private LastGetSetting As Object

    Sub ClearCache()
        SettingsSheetContents = Nothing
        SettingsSheetContentsTopRow = 0
    End Sub

    ''' <summary>
    ''' Reads the settings sheet from A1 (two columns and rows past its used range, at least to row 200, so a setting's
    ''' type and name beside it are always in the array) into the cache, indexed (row, column) as
    ''' FuncGetColRowFromRange gives them, and notes the workbook it came from.
    ''' </summary>
    Sub CacheLoad()
        ClearCache()
        If excelHelper.ActiveWindow Is Nothing Then Exit Sub
        If Not excelHelper.DoesSheetExist(settings.settingsSheetName) Then Exit Sub
        Dim sheet As Excel._Worksheet = CType(excelHelper.ActiveWindow, Excel.Window).Application.Sheets(settings.settingsSheetName)
        Dim used As Excel.Range = sheet.UsedRange
        ' At least down to row 200: settings are read by address (A12 to A102) whether or not the
        ' sheet holds them yet, and across their type and name.
        Dim lastRow As Long = Math.Max(used.Row + used.Rows.Count + 1, 200)
        ' Example: a used range of B2:D50 gives lastRow max(2+49+1, 200) = 200 and lastCol
        ' max(2+3+1, 3) = 6, so A1:F200 is read.
        Dim lastCol As Long = Math.Max(used.Column + used.Columns.Count + 1, 3)
        SettingsSheetContents = sheet.Range("A1:" & excelHelper.FuncGetColumnLetterFromNumber(lastCol) & lastRow).Value2
        SettingsSheetContentsTopRow = 1
        Last_GetSettingByRef = excelHelper.WorkbookGetFullPath
    End Sub


    Function CheckIfWorkbookHasChanged() As Boolean
        'if the opened workbook changes the cache should be reloaded.

        CheckIfWorkbookHasChanged = False
        ' Only a change of path reloads and returns True; the same path returns False without
        ' touching the sheet.
        If SelectionChanged_LastWorkBook <> excelHelper.WorkbookGetFullPath Then
            SelectionChanged_LastWorkBook = excelHelper.WorkbookGetFullPath
            CacheLoad()
            CheckIfWorkbookHasChanged = True
        End If

    End Function


    ''' <summary>
    ''' Type numbers are stored in the sheet's type column and read back into a dataType by
    ''' position, so reordering or inserting members changes the meaning of existing sheets.
    ''' </summary>
    Enum dataType
        CellRef             '00
        Text                '00
        Number              '0.00
        CheckBox            'has a hidden value of TRUE or FALSE
        ColRef      'e.g. A:A etc
        CellRefDate
    End Enum

    Function testDoesSettingsSheetExist() As Boolean
        If excelHelper.DoesSheetExist(settings.settingsSheetName) Then
            Return True
        Else
            ClearCache()
            Return False
        End If

    End Function

    Function testIfSettingSheetExistsAndCreate(Optional ByVal Silient As Boolean = False) As Long
        'adds the settings sheet if not present, return 2 if sheet was added...
        If Not excelHelper.DoesSheetExist(settings.settingsSheetName) Then

            ' The previously active sheet is reselected after the add, and the setup window is
            ' recreated; the return is 2 when the sheet was added and 1 when it already existed.
            Dim ActiveSheetName = excelHelper.ActiveSheetGetName
            excelHelper.WorkBookAddNewSheet(settings.settingsSheetName)
            excelHelper.WorkbookSelectSheet(ActiveSheetName)
            excelHelper.WorkbookHideSheet(settings.settingsSheetName, False)
            windowManager.SetupWindowCreateNew()
            testIfSettingSheetExistsAndCreate = 2
        Else
            testIfSettingSheetExistsAndCreate = 1
        End If
    End Function
    Sub SettingSaveToSheet(ByVal Range As String, ByVal Text As String)
        'This is used to save modules info to the POSTSettings sheet

        Dim row As Long = Tools.Text.ExtractNumbers(Range)

        ' Writes only the value cell, without the type or description columns, and leaves the
        ' cache as it was.
        excelHelper.WorkBookSetCellTextByRange(settings.settingsSheetName, Range, Text)
    End Sub

    Sub processAnInsertInTransactionStructure(ByVal Address As String)
        'A100:A200    - 2 cells
        'A100,C100    - 2 cells

        'A100:2a      - 3 cells

        'A100:C200    - ?? cells
        'no idea what to do, thats 3 inserted columns, 2 nothing changes, 3rd affects only part so tell user to manually check the values.       - 2 cells

        Address = Address.Replace("$", "")
        ' A Start that converts to row 0 has no row number, meaning whole columns; the warning
        ' also needs dest to be a single letter.
        Dim Start = Tools.Text.ExtractCode(Address, True, ":")
        Dim dest = Tools.Text.ExtractCode(Address, True, ",")


        Dim settingCellref = GetSettingByRangeNoConversion("A102")
        Dim Row As Long = ConvertStringToDouble(Start)

        If Row = 0 And Tools.Text.ExtractLetters(dest) <> "" And Len(dest) = 1 Then
            Dim StartColNo = excelHelper.FuncGetColNoFromLetter(Start)
            Dim DestColNo = excelHelper.FuncGetColNoFromLetter(dest)
            Dim ColumnsInserted = DestColNo - StartColNo + 1

            ' Setting 37 is read as a column number. Example: with 5 there, an insertion starting
            ' at C (3) warns and one at F (6) stays silent, while 0 skips the check.
            Dim TransHeadingCol As Long = a1SheetSettings.GetSettingA1(37, zA1SheetSettings.a1DataTypes.a1Long)
            If TransHeadingCol > 0 Then
                If StartColNo > TransHeadingCol Then
                Else
                    MsgBox("You have inserted a column/columns which will affect the mappings to transaction headings, which are set in system settings." & vbCrLf & vbCrLf &
                           "Please press [Setup] button to correct column references, else the values posted may be missing or incorrect.", vbInformation, ApplicationName)
                End If
            End If
        End If
    End Sub
    Sub SettingSaveToSheet(ByVal Range As String, ByVal Text As String, ByVal Desc As String, ByVal datatype As dataType)

        Dim sChar = ""
        ' Each type gets a marker for the description column; CellRefDate shares "Ref:" with
        ' CellRef and is told apart only by the type column.
        Select Case datatype
            Case dataType.CellRef
                sChar = "Ref:"
                Text = UCase(Text)
            Case dataType.CheckBox
                sChar = "Chk:"
            Case dataType.Number
                sChar = "Num:"
            Case dataType.Text
                sChar = "Txt:"
            Case dataType.ColRef
                sChar = "ColRef:"
            Case dataType.CellRefDate
                sChar = "Ref:"
        End Select

        Dim row As Long = Tools.Text.ExtractNumbers(Range)
        SetInhibitEvent(True)
        If datatype = dataType.Text Then
            ' The "@" text format is set before writing, so Excel keeps the value as typed instead
            ' of converting digits or dates.
            excelHelper.WorkBookSetCellFormatNumber(settings.settingsSheetName, Range, "@")
        End If
        excelHelper.WorkBookSetCellTextByRange(settings.settingsSheetName, Range, Text)

        ' Example: Range "A20", Text "b5", Desc "Bank" and CellRef put "B5" in A20, the CellRef
        ' type in column systemSettingsInColumn+1, and "Ref: Bank" in column +2.
        excelHelper.WorkBookSetCellTextByRef(settings.settingsSheetName, row, settings.systemSettingsInColumn + 1, datatype)
        excelHelper.WorkBookSetCellTextByRef(settings.settingsSheetName, row, settings.systemSettingsInColumn + 2, sChar & " " & Desc)
        SetInhibitEvent(False)

    End Sub

    Function GetSettingDoesExistByRange(ByVal Range As String) As Boolean
        GetSettingDoesExistByRange = False

        Dim Row As Long = 0, Col As Long = 0
        excelHelper.FuncGetColRowFromRange(Range, Row, Col)
        ' The address must fall inside the cached block (at least A1:C200), and any non-empty
        ' value counts as existing.
        If IsNothing(SettingsSheetContents) Then
            CacheLoad()
        End If
        If SettingsSheetContents(Row, Col) <> "" Then
            GetSettingDoesExistByRange = True
        End If


    End Function

    Function GetSettingDoesEndpointExistByRange(ByVal Range As String) As Boolean
        ' An empty address returns False without reading anything.
        GetSettingDoesEndpointExistByRange = False
        'works with GetSettingByRangeWithConversion
        If Range = "" Then
            Exit Function
        Else
            ' The converted value and its address are stored here, so a following
            ' GetSettingByRangeWithConversion for the same address skips the sheet; a Nothing
            ' result gives False.
            LastGetSetting = GetSettingByRangeWithConversion(Range)
            If Not IsNothing(LastGetSetting) Then GetSettingDoesEndpointExistByRange = True
            LastRef = Range
        End If
    End Function
    Function GetSettingByRangeNoConversion(ByVal Range As String) As String
        Return excelHelper.WorkBookGetCellTextRange(settings.settingsSheetName, Range)
    End Function

    Function GetSettingByRangeWithConversion(ByVal Range As String, Optional ByVal RemoveComma As Boolean = False) As Object

        Dim value = Nothing
        ' A repeat of LastRef returns the stored value. RemoveComma then replaces a value
        ' containing a comma with the trimmed ExtractCode result, as for "code, description" text
        ' written by a lookup.
        If Range = LastRef Then
            'get from cache

            value = LastGetSetting
            If RemoveComma Then
                If InStr(value, ",", CompareMethod.Text) > 0 Then
                    Dim v = Tools.Text.ExtractCode(value, False)
                    value = Trim(v)
                End If
            End If
        Else


            Dim row As Long = 0, col As Long = 0
            excelHelper.FuncGetColRowFromRange(Range, row, col)
            Dim val2 As String
            If IsNothing(SettingsSheetContents) Then
                CacheLoad()
            End If
            val2 = SettingsSheetContents(row, col)
            ' Type and name come from the two columns to the right of the value, which the cache
            ' always includes for settings in column A.
            lastSettingdatatype = SettingsSheetContents(row, col + 1)
            lastSettingName = SettingsSheetContents(row, col + 2)
            ' An empty value cell returns Nothing for every type, as does a type number outside
            ' the enum.
            If val2 <> "" Then
                LastErrorPosition2 = "GetSettingByRef " & Range & " Name:" & lastSettingName
                Select Case lastSettingdatatype
                    Case dataType.Number
                        value = ConvertStringToDouble(val2)
                    Case dataType.Text, dataType.ColRef
                        value = val2
                    Case dataType.CellRef
                        ' The address is recorded before the read and cleared only after success,
                        ' so a failed read leaves it naming the cell.
                        templateStructure.LastCellRefWhichHadConversionError = val2
                        LastErrorPosition2 = "GetSettingByRef : GetSettingByRef : Getting setting for '" & lastSettingName & "' in cell " & val2
                        value = excelHelper.ActiveSheetGetCellTextByRange(val2)
                        If RemoveComma Then
                            If InStr(value, ",", CompareMethod.Text) > 0 Then

                                Dim v = Tools.Text.ExtractCode(value, False)
                                value = Trim(v)
                            End If
                        End If
                        Last_GetSettingByRef = val2
                        templateStructure.LastCellRefWhichHadConversionError = ""
                    Case dataType.CheckBox
                        ' Only the text "True" gives True; anything else gives False.
                        If val2 = "True" Then
                            value = True
                        Else
                            value = False
                        End If
                    Case dataType.CellRefDate
                        templateStructure.LastCellRefWhichHadConversionError = val2
                        LastErrorPosition2 = "GetSettingByRef : CellRefDate : Getting setting for '" & lastSettingName & "' in cell " & val2
                        value = excelHelper.ActiveSheetGetCellTextByRange(val2)
                        If value = "" Then ' if date is shown as blank not defaulted
                            value = Nothing
                        Else
                            value = CDate(value)
                        End If
                        Last_GetSettingByRef = val2
                        templateStructure.LastCellRefWhichHadConversionError = ""
                End Select

            End If
        End If

        Return value
    End Function

    Sub WriteToCellPointedToBeSetting(ByVal ref As String, ByVal ValToWrite As String)
        Dim row As Long = 0, col As Long = 0
        excelHelper.FuncGetColRowFromRange(ref, row, col)
        Dim val2 As String
        If IsNothing(SettingsSheetContents) Then
            CacheLoad()
        End If
        val2 = SettingsSheetContents(row, col)

        ' The setting's value is an address, and ValToWrite goes to that address on the active
        ' sheet, not to the settings sheet: a setting holding "B5" writes to B5.
        excelHelper.ActiveSheetSetCellTextRange(val2, ValToWrite)

    End Sub


End Class
