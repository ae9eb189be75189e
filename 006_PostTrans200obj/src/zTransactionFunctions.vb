''' <summary>
''' Turns imported sheet values into SQL fragments, decides which spreadsheet rows get posted, and
''' handles the workbook around a posting run. zTestDatabaseSundryItems formats one field at a time
''' for INSERT value lists or UPDATE SET lists. zTransactionFunctions reads header cells by numeric
''' tag ID and per-row tag values through shared helpers (templateStructure, transHeaderMappings,
''' excelHelper). SaveSheet stamps a row "POSTED:" and ShouldProcessLine skips such rows, so a rerun
''' does not post them again. ImportHeaderReadFirstTime must run before
''' Import_ReadOverideHeaderValuesHaveChanged, because it stores the baseline values that the later
''' call compares against. zTestTransactionStaus holds the run counters and warning flags.
''' </summary>
Public Class zTestDatabaseSundryItems
    ''' <summary>
    ''' Returns one value for an INSERT list, with a leading comma whenever FieldCount is above
    ''' zero. Data types not listed below, and Nothing dates, give "" with no comma.
    ''' LastErrorPosition2 is set before each conversion so an error report can name the field being
    ''' converted.
    ''' </summary>
    Public Function AddSQLfield(ValueToSave As Object, Tag As zTag, FieldCount As Long) As String
        Dim ret As String = ""
        Dim prefix As String = ""
        If FieldCount > 0 Then prefix = ","
        Select Case Tag.DataTypeID
            Case dataType.tText, dataType.tMemo
                LastErrorPosition2 = "AddSQLfield : Text : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                ret = prefix & Tools.SQL.CleanTextForSQL(CStr(ValueToSave), Tag.TextLength, True)
            Case dataType.tYesNo10
                LastErrorPosition2 = "AddSQLfield : Yes/No : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                ' Only the first character counts and case is ignored: "yes", "True" and "t" give
                ' 1, while anything else, including "", gives 0.
                If UCase(Left(CStr(ValueToSave), 1)) = "Y" Or UCase(Left(CStr(ValueToSave), 1)) = "T" Then ret = prefix & "1" Else ret = prefix & "0"
            Case dataType.tYesNo_10
                LastErrorPosition2 = "AddSQLfield : Yes/No : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                ' Same test as above, but a true value is written as -1.
                If UCase(Left(CStr(ValueToSave), 1)) = "Y" Or UCase(Left(CStr(ValueToSave), 1)) = "T" Then ret = prefix & "-1" Else ret = prefix & "0"
            Case dataType.tYesNoTF
                LastErrorPosition2 = "AddSQLfield : Yes/No : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                If UCase(Left(CStr(ValueToSave), 1)) = "Y" Or UCase(Left(CStr(ValueToSave), 1)) = "T" Then ret = prefix & "1" Else ret = prefix & "0"
            Case dataType.tDouble, dataType.tInteger, dataType.tCurrency
                LastErrorPosition2 = "AddSQLfield : Number : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                ' Numbers are not quoted. Integer and currency tags go through the same double
                ' conversion.
                ret = prefix & ConvertStringToDouble(CStr(ValueToSave))
            Case dataType.tDate, dataType.tDateBlank
                If Not IsNothing(ValueToSave) Then
                    LastErrorPosition2 = "AddSQLfield : Date : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                    ret = prefix & Tools.SQL.QueryDate(ValueToSave, 0, False)
                End If
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Builds one "name=value" item for an UPDATE SET list, and returns "" when VF_Name is empty.
    ''' The prefix is placed between the comma and the column name. Example: FieldCount 2, prefix
    ''' "t.", VF_Name "Qty" and value "5" give ",t.Qty=" followed by the converted number.
    ''' </summary>
    Public Function UpdateSQLfield(VF_Name As String, ValueToSave As Object, Tag As zTag, prefix As String, FieldCount As Long) As String
        Dim ret As String = ""
        If VF_Name <> "" Then
            Dim prefix2 As String = ""
            If FieldCount > 0 Then prefix2 = ","

            Select Case Tag.DataTypeID
                Case dataType.tText, dataType.tMemo
                    LastErrorPosition2 = "UpdateSQLfield : Text : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                    ret = prefix2 & prefix & VF_Name & "=" & Tools.SQL.CleanTextForSQL(CStr(ValueToSave), Tag.TextLength, True)
                Case dataType.tYesNo10
                    LastErrorPosition2 = "UpdateSQLfield : Yes/No : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                    If UCase(Left(CStr(ValueToSave), 1)) = "Y" Or UCase(Left(CStr(ValueToSave), 1)) = "T" Then ret = prefix2 & prefix & VF_Name & "=1" Else ret = prefix2 & prefix & VF_Name & "=0"
                Case dataType.tYesNo_10
                    LastErrorPosition2 = "UpdateSQLfield : Yes/No : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                    If UCase(Left(CStr(ValueToSave), 1)) = "Y" Or UCase(Left(CStr(ValueToSave), 1)) = "T" Then ret = prefix2 & prefix & VF_Name & "=-1" Else ret = prefix2 & prefix & VF_Name & "=0"
                Case dataType.tDouble, dataType.tInteger, dataType.tCurrency
                    LastErrorPosition2 = "UpdateSQLfield : Number : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                    ret = prefix2 & prefix & VF_Name & "=" & ConvertStringToDouble(CStr(ValueToSave))
                Case dataType.tDate, dataType.tDateBlank
                    If Not IsNothing(ValueToSave) Then
                        LastErrorPosition2 = "UpdateSQLfield : Date : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                        ret = prefix2 & prefix & VF_Name & "=" & Tools.SQL.QueryDate(ValueToSave, 0, False)
                    End If
                ' Unlike AddSQLfield, which writes 1/0 for this type, the update form writes the
                ' literals True and False.
                Case dataType.tYesNoTF
                    LastErrorPosition2 = "UpdateSQLfield : Yes/No : " & Tag.PostransName & " : " & Tag.SQLName & " = " & ValueToSave
                    If UCase(Left(CStr(ValueToSave), 1)) = "Y" Or UCase(Left(CStr(ValueToSave), 1)) = "T" Then ret = prefix2 & prefix & VF_Name & "=True" Else ret = prefix2 & prefix & VF_Name & "=False"
            End Select
        End If
        Return ret
    End Function


End Class
Public Class zTransactionFunctions
    ''' <summary>
    ''' Allows a short run of empty rows before stopping. Count is a static local, so it persists
    ''' between calls on the same instance. A non-empty EOFColText resets it. A forced blank row
    ''' continues without changing it. The first five unforced blank rows in a row raise Count from
    ''' 0 to 5 and return True, and the sixth returns False.
    ''' </summary>
    Public Function ShouldCarryOnProcessing(ByVal EOFColText As String, ByVal SPForceBlankDesc As Long) As Boolean
        Static Count As Long = 0
        If EOFColText <> "" Then
            ShouldCarryOnProcessing = True
            Count = 0
        Else
            If ForceAblankDescription(SPForceBlankDesc) = True Then
                ShouldCarryOnProcessing = True
            Else
                ' what about if nothing in the description is in the EOFColText
                If Count < 5 Then
                    ShouldCarryOnProcessing = True
                    Count = Count + 1
                Else
                    ShouldCarryOnProcessing = False
                End If
            End If
        End If
        Return ShouldCarryOnProcessing
    End Function
    Public Function ShouldProcessLine() As Boolean
        ' The posted/warning text of the current row decides whether the row is processed.
        Dim CurrentErrorLine As String = templateStructure.RowGetPostedWarningText()
        If IsNothing(CurrentErrorLine) Then
            Return True
        Else
            ' Rows whose text begins with "_" are processed again.
            If Left(CurrentErrorLine, 1) = "_" And Left(CurrentErrorLine, 6) <> "POSTED" Then
                Return True
            Else
                ' Error rows are retried: the POSTED column cell is cleared first so the old error
                ' text does not remain. Any other text, such as the "POSTED:" stamp written by
                ' SaveSheet, causes the row to be skipped.
                If Left(CurrentErrorLine, 6) = "ERROR:" Then
                    excelHelper.ActiveSheetSetCellTextRef(templateStructure.RowCurrent, templateStructure.MainColumnPOSTEDNo, "")
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Stamps the current row with "POSTED:" and the reference, then saves a numbered copy through
    ''' TransactionSaveIfNeedBe. It returns True whether or not a copy was saved.
    ''' </summary>
    Public Function SaveSheet(ByVal TransactionRef As Object) As Boolean
        templateStructure.RowImportPOSTTRANSWriteTransactionRefToPosted("POSTED:" & TransactionRef, "")
        Dim filepath As String = TransactionSaveIfNeedBe()
        If filepath <> "" Then
            Dim PostNextSheet As Object
            Dim SwNextSheet As Boolean = False
            ' Header tag 1011 is read only after a copy was saved, and its value goes through
            ' CBool.
            PostNextSheet = transHeaderMappings.GetHeaderCellValueByTagID(1011)
            If CBool(PostNextSheet) = True Then
                Dim bongra As Boolean = False
            End If

        End If
        Return True
    End Function
    Public Function ValidateDate(ByVal Title As String, ByVal D As Date) As Boolean
        ' Both bounds are strict and measured from the current date and time. A date exactly
        ' twenty years ago, or one year or more ahead, fails and shows a message.
        If D > Now.AddYears(-20) And D < Now.AddYears(1) Then
            ValidateDate = True
        Else
            ValidateDate = False
            MsgBox(Title & " date is invalid = " & Format(D, "ddd dd MMM yyyy"), MsgBoxStyle.Critical, ApplicationName)
        End If
    End Function
    Public Function ValidateDateIsBlank(ByVal D As Date) As Boolean
        ' Treats any date 100 or more years in the past as blank, which covers an unset Date (1
        ' Jan 0001).
        If D > Now.AddYears(-100) Then ValidateDateIsBlank = False Else ValidateDateIsBlank = True
    End Function

    ''' <summary>
    ''' Sends one command for each header value that is set: tag 1009 sends PostNextSheet and tag
    ''' 1015 sends SwNextSheet. Each command carries the cell reference. The function returns False
    ''' on every path.
    ''' </summary>
    Public Function PostNextSheetIfNeedBe() As Boolean
        Dim PostNextSheet As String
        PostNextSheet = CStr(transHeaderMappings.GetHeaderCellValueByTagID(1009))
        If PostNextSheet <> "" Then
            message.sendCommand("PostNextSheet", PostNextSheet, transHeaderMappings.GetHeaderCellRefByTagID(1009), "", "")
        End If

        Dim SwNextSheet As String
        SwNextSheet = CStr(transHeaderMappings.GetHeaderCellValueByTagID(1015))
        If SwNextSheet <> "" Then
            message.sendCommand("SwNextSheet", SwNextSheet, transHeaderMappings.GetHeaderCellRefByTagID(1015), "", "")
        End If

        Return False
    End Function

    Public Function CheckSheetValidation() As Boolean
        CheckSheetValidation = True
        ' Tag 1003 holds a blocking message. Tag 1036 is checked only when 1003 is empty, and it
        ' lets the user choose to continue. The status form is hidden first so the message box is
        ' not covered.
        Dim ValidationMessage As String = CStr(transHeaderMappings.GetHeaderCellValueByTagID(1003))
        If ValidationMessage <> "" Then
            windowManager.frmStatusTempHide()
            MsgBox(ValidationMessage, MsgBoxStyle.Critical, "Validation in " & transHeaderMappings.GetHeaderCellRefByTagID(1003))
            CheckSheetValidation = False
        Else
            ValidationMessage = CStr(transHeaderMappings.GetHeaderCellValueByTagID(1036))
            If ValidationMessage <> "" Then
                windowManager.frmStatusTempHide()
                If MsgBox(ValidationMessage & vbCrLf & vbCrLf & "Continue?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Validation in " & transHeaderMappings.GetHeaderCellRefByTagID(1036)) = MsgBoxResult.No Then
                    CheckSheetValidation = False
                End If
                windowManager.frmStatusShow("Passed Validation")
            End If
        End If
    End Function
    Public Sub WriteRefToCellIfNeedBe(ByVal TransactionRef As String)
        ' An empty cell reference means no cell is mapped, so nothing is written.
        Dim strCell As String = transHeaderMappings.GetHeaderCellRefByTagID(1005)
        If strCell <> "" Then
            excelHelper.ActiveSheetSetCellTextRange(strCell, TransactionRef)
        End If
    End Sub
    ''' <summary>
    ''' True only when the tag is used in the template and the current row value converts to True.
    ''' Tag 2 is the default. ForceAblankDescription applies the same test to the tag it is given.
    ''' </summary>
    Public Function shouldForceNewTransaction(Optional ByVal TagNo As Long = 2) As Boolean
        Dim ret As Boolean = False
        If templateStructure.TagIsUsed(TagNo) Then
            If CBool(templateStructure.TagRowImportGet(TagNo, False)) = True Then ret = True
        End If
        Return ret
    End Function
    Public Function ForceAblankDescription(ByVal SPForceBlankDesc As Long) As Boolean
        Dim ret As Boolean = False
        If templateStructure.TagIsUsed(SPForceBlankDesc) Then
            If CBool(templateStructure.TagRowImportGet(SPForceBlankDesc, False)) = True Then ret = True
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Saves the workbook as a numbered copy and returns its path. It returns "" when the name has
    ''' no dot, the folder or name cell is blank, the save fails, or an exception occurs. strmsg
    ''' records the current step so the error message says what was being done.
    ''' </summary>
    Public Function TransactionSaveIfNeedBe() As String
        Dim strmsg As String = ""
        Dim filepath As String = ""
        Try
            Dim fullname As String = excelHelper.WorkbookGetFullPath()
            strmsg = " sorting out the sheet extension for " & fullname

            Dim loc As Long = InStrRev(fullname, ".")
            If loc <> 0 Then

                ' The extension keeps its dot. Template extensions are mapped to their workbook
                ' forms so the copy is saved as a normal workbook.
                Dim ext As String = Mid(fullname, CInt(loc), Len(fullname))
                If ext = ".xlt" Then ext = ".xls"
                If ext = ".xltx" Then ext = ".xlsx"
                If ext = ".xltm" Then ext = ".xlsm"

                strmsg = " Getting Sheet value in " & transHeaderMappings.GetHeaderCellRefByTagID(1012)
                Dim SaveAsFolder As String = CStr(transHeaderMappings.GetHeaderCellValueByTagID(1012))

                strmsg = " Getting Sheet value in " & transHeaderMappings.GetHeaderCellRefByTagID(1013)
                Dim SaveAsSubFolder As String = CStr(transHeaderMappings.GetHeaderCellValueByTagID(1013))

                strmsg = " Getting Sheet value in " & transHeaderMappings.GetHeaderCellRefByTagID(1014)
                Dim SaveAsName As String = CStr(transHeaderMappings.GetHeaderCellValueByTagID(1014))

                If SaveAsFolder <> "" And SaveAsName <> "" Then
                    Dim orig As String = SaveAsFolder
                    If SaveAsSubFolder <> "" Then
                        SaveAsFolder = SaveAsFolder & "\" & SaveAsSubFolder
                    Else
                        ' With no subfolder set, a folder named after today's date (yyyyMMdd) is
                        ' used.
                        SaveAsFolder = SaveAsFolder & "\" & Format(Now, "yyyyMMdd")
                    End If
                    strmsg = " creating diectory " & SaveAsFolder
                    Tools.file.CheckDirectoryExistsOrCreate(SaveAsFolder)

                    Dim cnt As Long = 1
                    filepath = SaveAsFolder & "\" & SaveAsName & "_" & Format(cnt, "0000") & ext
                    strmsg = " does file " & filepath & " exist"
                    ' Numbering starts at 0001. For example, if Inv_0001.xlsx and Inv_0002.xlsx
                    ' exist, the copy is saved as Inv_0003.xlsx. The loop ends once cnt passes
                    ' 9999, which leaves the name _10000.
                    Do While My.Computer.FileSystem.FileExists(filepath) = True And cnt <= 9999
                        cnt = cnt + 1
                        filepath = SaveAsFolder & "\" & SaveAsName & "_" & Format(cnt, "0000") & ext
                        strmsg = " does file " & filepath & " exist"
                    Loop
                    strmsg = " save file " & filepath
                    If excelHelper.WorkBookSaveAs(filepath) = True Then
                        Return filepath
                    End If
                End If
            End If
        Catch ex As Exception
            Dim strError As String = "ErrorMessage: " & Err.Description & vbCrLf & vbCrLf & "when " & strmsg
            MsgBox(strError, MsgBoxStyle.Critical, ApplicationName)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns False for every set of arguments.
    ''' </summary>
    Public Function DoMapping(ByRef TransHeaderFieldObj As Object, TransactionStaus As zTestTransactionStaus, ByRef LastRef As String, Optional ByVal RemoveComma As Boolean = False) As Boolean
        Return False
    End Function

    Public Function ImportHeaderReadFirstTime() As Boolean
        ' If the row names a company, the session switches to that company before any header
        ' values are read. On failure the last mapped cell is selected and False is returned.
        Dim CompCode As String = templateStructControl.GetMultiCompanyCodeFromRow(templateStructure.RowCurrent, True)
        If CompCode <> "" Then
            Dim ErrMsg As String = ""
            If acc.ChangeCompany(CompCode, ErrMsg) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("INVALID Company '" & CompCode & "'", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If
        End If

        'get the overide Header values and populate those first
        Dim NewGroupValue As String
        Dim pair As KeyValuePair(Of Long, zTagOverideHeader)
        Dim cnt As Long = 0
        ' Stores the current row value of each override-header tag that has an Excel column. These
        ' stored values are the baseline for Import_ReadOverideHeaderValuesHaveChanged.
        For Each pair In templateStructure.PointerToTagsOverideHeader
            Dim TagNo As Long = pair.Key
            Dim Tag As zTag = templateStructure.tagDefinitions.GetTagByID(TagNo)
            If Tag.ExcelColumnNo > 0 Then
                NewGroupValue = CStr(templateStructure.TagRowImportGet(TagNo, False))
                pair.Value.HeaderValue = NewGroupValue
            End If
            Tag = Nothing
        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns True when any override-header tag with an Excel column now holds a value that
    ''' differs from the stored one. The stored values are not changed here.
    ''' </summary>
    Public Function Import_ReadOverideHeaderValuesHaveChanged() As Boolean


        LastErrorPosition2 = "Import_ReadOverideHeaderValuesHaveChanged "
        Dim ret As Boolean = False

        Dim pair As KeyValuePair(Of Long, zTagOverideHeader)
        Dim cnt As Long = 0
        Dim NewGroupValue As String
        For Each pair In templateStructure.PointerToTagsOverideHeader
            Dim TagNo As Long = pair.Key
            Dim Tag As zTag = templateStructure.tagDefinitions.GetTagByID(TagNo)
            If Tag.ExcelColumnNo > 0 Then
                LastErrorPosition2 = "Import_ReadOverideHeaderValuesHaveChanged  Excel col " & Tag.ExcelColumnNo
                NewGroupValue = CStr(templateStructure.TagRowImportGet(TagNo, False))
                ' Blank and "0" values are never counted as a change, so a row that leaves the
                ' group cell empty stays in the current group.
                If NewGroupValue <> "" And NewGroupValue <> "0" Then
                    If pair.Value.HeaderValue <> NewGroupValue Then
                        ret = True
                    End If
                End If
            End If
            Tag = Nothing
        Next

        Return ret

    End Function

End Class
''' <summary>
''' Per-run counters and flags shared with the posting code.
''' </summary>
Public Class zTestTransactionStaus
    Public Count_Add As Long = 0
    Public Count_Update As Long = 0
    Public Count_Error As Long = 0
    Public frmStatusCount As Long = 0
    Public Count_line As Long = 0
    Public LastSOPAllocationSataus As String = ""
    Public A31_WarningSupressed As Boolean = False
    Public A33_WarningSupressed As Boolean = False
    Public A15_WarningSupressed As Boolean = False

    ''' <summary>
    ''' Clears the warning-suppression flags and the allocation status, but leaves the add, update
    ''' and error counts as they are.
    ''' </summary>
    Public Sub resetNewProcess()

        A31_WarningSupressed = False
        A33_WarningSupressed = False
        A15_WarningSupressed = False
        LastSOPAllocationSataus = ""
    End Sub
    ''' <summary>
    ''' Only the line count restarts when a new transaction begins.
    ''' </summary>
    Public Sub resetCauseNewTransaction()
        Count_line = 0
    End Sub

End Class
