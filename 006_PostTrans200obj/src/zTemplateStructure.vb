' Maps a worksheet template's tag row onto column numbers, then drives row-by-row import from the
' active sheet and extraction back into it. ReadTagLineFromRow resolves each tag cell through
' tagDefinitions and fills the Main*No column fields, the formula list, the CRC groups and the
' filters. The TagRowImportGet* readers then convert cells of RowCurrent from the
' ActiveSheetContents cache, which ActiveSheetContentsLoad must fill first. Writes go straight to
' the sheet through RowExtractTagSet and the POSTED-column helpers, while per-group CRC text kept
' in the CRC column shows whether a row's values differ from when it was written. The row layout
' (tag, delete and data start rows) comes from the template type matched against cell A1 in an XML
' file and from sheet settings.
Imports Sage.Accounting.Common
Imports Sage.Accounting.Financials
Imports System.Collections.Generic 'required for generic collection item below
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.TimesheetAndExpenses
Imports System.Xml
Imports System.Text
Imports System.Runtime.InteropServices
''' <summary>
''' Most state lives in public fields reached through Globals.templateStructure, so methods act on
''' RowCurrent and on the column numbers set by the last ReadTagLineFromRow rather than taking them
''' as arguments.
''' </summary>
Public Class zTemplateStructure

    ''' <summary>
    ''' Queues text for the POSTED column of particular rows during posting and writes it all in one
    ''' pass in Process, after the transaction references have been written.
    ''' </summary>
    Public Class zpostUpdateRowsAfterPosting
        Enum changeType
            append = 0 : replace = 1
        End Enum
        ''' <summary>
        ''' One pending write; in Process, isAnError decides whether Text is appended to what the
        ''' cell already holds or replaces it.
        ''' </summary>
        Public Class lineChanges
            Public excelRow As Long = 0
            Public Text As String = ""
            Public changeType As changeType
            Public isAnError As Boolean = False
        End Class
        ''' <summary>
        ''' Keyed by sheet row, so there is at most one pending change per row.
        ''' </summary>
        Public rowList As New Dictionary(Of Long, lineChanges)

        ''' <summary>
        ''' When the title is set and any queued change is an error, Process shows these as the
        ''' caption and text of one message box, then empties both.
        ''' </summary>
        Public secondryPostingTitleIfErrors As String
        Public secondryPostingDescIfErrors As String

        ''' <summary>
        ''' A second call for a row that is already queued reuses its entry and overwrites all four
        ''' fields, so the last call wins. Example: addChange(40, "A") then addChange(40, "B",
        ''' False) leaves one entry for row 40 that writes "B" as a replacement. Calls mark the
        ''' change as an error unless told otherwise.
        ''' </summary>
        Public Sub addChange(ByVal row As Long, ByVal txtToWrite As String, Optional ByVal flagAsError As Boolean = True, Optional ByVal ct As changeType = changeType.append)
            Dim l As lineChanges

            If rowList.ContainsKey(row) Then
                l = rowList.Item(row)
            Else
                l = New lineChanges
            End If

            With l
                .excelRow = row
                .changeType = ct
                .Text = txtToWrite
                .isAnError = flagAsError
            End With
            ' Only new entries are added; an existing entry has already been changed in place.
            If Not rowList.ContainsKey(row) Then
                rowList.Add(row, l)
            End If
        End Sub

        ''' <summary>
        ''' Writes every queued change into column POSTEDColumnNo of the active sheet and shows at
        ''' most one error box. It then clears the queue and both captions, so the next transaction
        ''' starts empty.
        ''' </summary>
        Public Sub Process(ByVal POSTEDColumnNo As Long)
            Dim containsErr As Boolean = False
            For Each kvp As KeyValuePair(Of Long, lineChanges) In rowList
                Dim c As lineChanges = kvp.Value
                If c.isAnError Then
                    ' Error text is appended directly, with no separator, to the current cell
                    ' text. A row just written as "INV42_1" with the text " tax code" becomes
                    ' "INV42_1 tax code".
                    Dim txt As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(c.excelRow, POSTEDColumnNo)
                    Globals.excelHelper.ActiveSheetSetCellTextRef(c.excelRow, POSTEDColumnNo, txt & c.Text)

                    containsErr = True
                Else
                    ' Non-error entries replace the cell text entirely.
                    Globals.excelHelper.ActiveSheetSetCellTextRef(c.excelRow, POSTEDColumnNo, c.Text)
                End If
                c = Nothing
            Next

            ' The box needs a non-empty title; the description may be empty.
            If containsErr And secondryPostingTitleIfErrors <> "" Then
                MsgBox(secondryPostingDescIfErrors, MsgBoxStyle.Critical, secondryPostingTitleIfErrors)
            End If
            rowList.Clear()

            secondryPostingTitleIfErrors = ""
            secondryPostingDescIfErrors = ""


        End Sub


    End Class

    'CRC Row stuff
    Const CRCGroups_Max As Integer = 20
    ''' <summary>
    ''' Group numbers found on the tag row, filled by ReadTagLineFromRow. A SortedList keeps the
    ''' keys ascending, so GetCRCForRow builds its CRC text in group order.
    ''' </summary>
    Dim CRCGroupsList As New SortedList
    ''' <summary>
    ''' Indexed by group number, so groups must lie between 0 and CRCGroups_Max. Holds the checksum
    ''' last computed for each group.
    ''' </summary>
    Dim CRCGroupsListValues(CRCGroups_Max) As Long
    ''' <summary>
    ''' Set per group by GetCRCForRow when the stored checksum for that group differs or is missing;
    ''' read by RowCRCCheck(group).
    ''' </summary>
    Dim CRCGroupsListHasChanged(CRCGroups_Max) As Boolean
    ''' <summary>
    ''' True after GetCRCForRow when any group changed; reset at the start of each call.
    ''' </summary>
    Dim CRCSomethingHasChanged As Boolean
    Dim CRClastCRCwasBlankFlg As Boolean 'The CRC on this row had been found blank

    ''' <summary>
    ''' The row for which RowCRCCheck() last ran GetCRCForRow. Repeated checks on the same row reuse
    ''' the flags instead of reading the sheet again; RowImportStartProcess resets this to 0.
    ''' </summary>
    Dim LastCRC_RowCRCCheck_RowCurrent As Long = 0
    Dim LastCRC_ReturnActualCRCcell As String = ""

    ''' <summary>
    ''' Columns whose tag-row cell holds an unknown tag but a formula. RowExtractEndProcess copies
    ''' those formulas down the data rows.
    ''' </summary>
    Dim formulaList As New Dictionary(Of Long, String)
    ''' <summary>
    ''' One entry per TagID whose tag has DetectCellChange set; rebuilt on every ReadTagLineFromRow.
    ''' </summary>
    Public PointerToTagsOverideHeader As New Dictionary(Of Long, zTagOverideHeader)

    ''' <summary>
    ''' Pending POSTED-column writes, flushed by RowImportPOSTTRANSWriteTransactionRefToPosted after
    ''' it writes the transaction references.
    ''' </summary>
    Public postUpdateRowsAfterPosting As New zpostUpdateRowsAfterPosting

    ''' <summary>
    ''' Re-arms the delete confirmation so the next warnAboutDeletion asks again.
    ''' </summary>
    Public Sub warnAboutDeletionReset()
        wardAboutDelete = False
    End Sub
    ''' <summary>
    ''' Set once the user confirms deletion. It stays True until warnAboutDeletionReset, so a run
    ''' that deletes many rows asks only once.
    ''' </summary>
    Dim wardAboutDelete As Boolean = False
    ''' <summary>
    ''' Returns True to go ahead. The first call selects the delete cell of RowCurrent and hides the
    ''' status form while asking, and the form is shown again whatever the answer. Answering No
    ''' returns False and leaves the flag clear, so the next call asks again.
    ''' </summary>
    Public Function warnAboutDeletion(Optional ByVal overideCol As Long = 0) As Boolean
        Dim RETURN_GO_AHEAD As Boolean = False
        ' A column of 0 means the delete column found on the tag row.
        If overideCol = 0 Then overideCol = MainColumnDeleteNo
        If wardAboutDelete = False Then
            Globals.excelHelper.ActiveSheetSelectCellRef(Globals.templateStructure.RowCurrent, overideCol)
            Globals.windowManager.frmStatusTempHide()
            Select Case MsgBox(("You have opted to delete records... Continue?"), vbYesNo + vbQuestion, Globals.ApplicationName & " : DELETE")
                Case MsgBoxResult.Yes
                    wardAboutDelete = True
                    RETURN_GO_AHEAD = True
                    Globals.windowManager.frmStatusTempShowAgain()
                Case Else
                    Globals.windowManager.frmStatusTempShowAgain()
            End Select
        Else
            RETURN_GO_AHEAD = True
        End If
        Return RETURN_GO_AHEAD
    End Function

    ''' <summary>
    ''' Builds a user message from the exception and appends troubleshooting text for two recognised
    ''' messages. It writes a detailed block to the error log, reports the same details in six
    ''' numbered parts when registrationV2 exists, and finally shows a critical message box.
    ''' </summary>
    Public Sub displayAndSendError(ByVal ex As Exception, ByVal opType As String, ByVal errNo As Long)
        ' With On Error Resume Next, a step that fails here is skipped and the method carries on,
        ' so the final message box is still reached when logging or reporting fails.
        On Error Resume Next

        Dim Version As String = " V" & Globals.Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString, ".")
        Dim sageMsg As String = ex.Message

        ' Only this exact message text is replaced by a longer explanation; any other message
        ' passes through unchanged.
        Select Case sageMsg
            Case "Bank account currency does not match customer/supplier currency.: Split.FundRef"
                sageMsg = "Bank account currency does not match customer/supplier currency.  This can be caused by trying to post Receipt from an account of one currency to a bank account of a differing currency.  Please check the currencies are all the same on account, transaction and Bank account.  ALL MUST BE SAME CURRENCY!"
        End Select

        ' Matched by substring, and the extra text is appended rather than replacing the message.
        If sageMsg.Contains("The tax code selected cannot be used on a SR. To post the transaction") Then
            sageMsg &= "The Tax code the SR is posting must match the Tax Code of invoice.  PostTrans looks at first TAX code, with value, on invoice.   And uses that on the SR. therefore must VAT codes on Invoice may cause problems. Manually enter receipt."
        End If

        ' The user message carries the error number, the possibly extended message and both
        ' last-position markers.
        Dim msg As String = "Error:" & errNo & " Message:" & sageMsg & vbCrLf & vbCrLf & "At Position:" & Globals.LastErrorPosition & vbCrLf & vbCrLf & Globals.LastErrorPosition2
        ' TagRowImportGet leaves this reference set when a conversion throws, so the failing cell
        ' is selected for the user. After a successful read it is empty.
        If Globals.templateStructure.LastCellRefWhichHadConversionError <> "" Then
            Globals.excelHelper.ActiveSheetSelectCellRange(Globals.templateStructure.LastCellRefWhichHadConversionError)
        End If


        Dim getTimeElapsed As String = Globals.Tools.timer.getTimeElapsed

        Dim LineNumber As Long
        Dim x As System.Diagnostics.StackTrace
        x = New System.Diagnostics.StackTrace(True)
        ' The trace is built from the exception with file information, so frames carry line
        ' numbers only where debug symbols are available.
        x = New System.Diagnostics.StackTrace(ex, True)

        Dim inMethod As Boolean = False
        Dim sInMethod As String = ""
        Dim sInLine As String = ""
        LineNumber = 0

        For Each f As System.Diagnostics.StackFrame In x.GetFrames()
            If f.GetFileLineNumber() > 0 Then
                If LineNumber = 0 Then
                    sInLine = sInMethod & " Line " & f.GetFileLineNumber() & " inproc " & f.GetMethod().ToString()
                Else
                    sInLine &= " <- " & f.GetMethod().ToString()
                End If
                LineNumber = LineNumber + 1
            Else
                sInMethod = "Sage obj:" & f.GetMethod().ToString() & " <- "
            End If
        Next

        Globals.Tools.logs.LogErrorMessage("===========================================================================")
        ' The log block uses the original exception message, not the extended text shown to the
        ' user.
        Dim txtLog As String = "ErrorMessage:" & vbTab & ex.Message & vbCrLf
        txtLog &= "At Position:" & vbTab & Globals.LastErrorPosition & vbCrLf
        txtLog &= "At Position2:" & vbTab & Globals.LastErrorPosition2 & vbCrLf
        txtLog &= "Type:" & vbTab & ex.GetType().ToString & vbCrLf
        txtLog &= "A1Cell:" & vbTab & UCase(Globals.templateStructControl.GetCurrentAlCell) & vbCrLf
        txtLog &= "getTimeElapsed:" & vbTab & getTimeElapsed & " " & Version & vbCrLf
        txtLog &= "In Line:" & vbTab & sInLine & vbCrLf
        txtLog &= "Source:" & vbTab & ex.Source & vbCrLf
        If Not IsNothing(ex.InnerException) Then
            If ex.InnerException.ToString <> "" Then
                txtLog &= "InnerException:" & vbTab & ex.InnerException.ToString()
            End If
        End If

        Globals.Tools.logs.LogErrorMessage(txtLog)

        ' One timestamp is shared by every part sent below, so the parts can be matched together.
        Dim NowTxt As String = Format(Now(), "yyyyMMddhhmmss")

        ' A non-empty posting type is given a leading underscore before it is added as a suffix to
        ' the A1 cell text sent below.
        If Globals.PostingTypeToUsage <> "" Then Globals.PostingTypeToUsage = "_" & Globals.PostingTypeToUsage

        If Not IsNothing(Globals.registrationV2) Then
            Dim ex2 As String = "Error:" & errNo & " Message:" & ex.Message & " At Position:" & Globals.LastErrorPosition & " At Position2:" & Globals.LastErrorPosition2
            ' Each part carries the same operation, timestamp, cell text and error number and
            ' differs only by its numbered label and content; the last call passes an extra True.
            Globals.registrationV2.sendError(opType, NowTxt, "1Display", UCase(Globals.templateStructControl.GetCurrentAlCell) & Globals.PostingTypeToUsage, errNo, ex2)

            Globals.registrationV2.sendError(opType, NowTxt, "2StopWatch", UCase(Globals.templateStructControl.GetCurrentAlCell) & Globals.PostingTypeToUsage, errNo, getTimeElapsed & " " & Version)
            ' The status-bar part is sent only when the status form has text.
            If Globals.windowManager.frmStatusGetTxt <> "" Then
                Globals.registrationV2.sendError(opType, NowTxt, "3Status Bar", UCase(Globals.templateStructControl.GetCurrentAlCell) & Globals.PostingTypeToUsage, errNo, Globals.windowManager.frmStatusGetTxt)
            End If
            Globals.registrationV2.sendError(opType, NowTxt, "4Type", UCase(Globals.templateStructControl.GetCurrentAlCell) & Globals.PostingTypeToUsage, errNo, ex.GetType().ToString())
            Globals.registrationV2.sendError(opType, NowTxt, "5LastPos", UCase(Globals.templateStructControl.GetCurrentAlCell) & Globals.PostingTypeToUsage, errNo, Globals.LastErrorPosition & " Last2:" & Globals.LastErrorPosition2)
            Globals.registrationV2.sendError(opType, NowTxt, "6InLine", UCase(Globals.templateStructControl.GetCurrentAlCell) & Globals.PostingTypeToUsage, errNo, sInLine, True)
        End If


        MsgBox(msg, MsgBoxStyle.Critical, Globals.ApplicationName & Version)

    End Sub

    ''' <summary>
    ''' Filled from the matching template-type node in GetTypeOfTemplateAndLoadTagsFromDB.
    ''' </summary>
    Public TemplateType_TypeName As String = ""
    Public TemplateType_StructureID As Long = 0
    Public TemplateType_TypeNote As String = ""
    Public TemplateType_NoFilter As Boolean = False
    Public TemplateType_ExtractOfferPrevCodes As Boolean = False
    Public LastExtractTable As String = ""
    Public TemplateType_StaticDataStart As Long = 0
    Public TemplateType_StaticDataRelatedDesc As String = ""

    ''' <summary>
    ''' The sheet row that the readers and writers act on. RowImportNext and RowExtractNext move it
    ''' one row at a time.
    ''' </summary>
    Public RowCurrent As Long = 0
    Public StartRow As Long = 0
    ''' <summary>
    ''' Warnings for the current row, joined with ", ". Cleared by setting Length to 0 at the start
    ''' of each row or run.
    ''' </summary>
    Public RowWarning As New StringBuilder("")
    Public WarningCount As Long = 0
    Public ErrorCount As Long = 0
    ''' <summary>
    ''' Set to the cell reference before TagRowImportGet converts a value and cleared afterwards, so
    ''' a non-empty value means the last conversion did not finish.
    ''' </summary>
    Public LastCellRefWhichHadConversionError As String = ""
    ''' <summary>
    ''' Raw text of the last cell read by TagRowImportGet, after optional trimming and code removal.
    ''' </summary>
    Public LastCellContentsRead As String = ""
    Public RowCurrentHasWarnings = False

    ''' <summary>
    ''' Rows written by RowImportPOSTTRANSEndRowProcess for the transaction being posted, in order.
    ''' </summary>
    Dim RowListOfLinesInTransaction As New ArrayList


    'This should be a seperate class and obj
    Public tagDefinitions As New zTags
    Public filterDefinitions As New zTagsFilter

    ''' <summary>
    ''' Column numbers found on the tag row; 0 means the tag is not on the sheet. The POSTED and CRC
    ''' columns come from TagIDs 1 and 2.
    ''' </summary>
    Public MainColumnCRCNo As Long = 0
    Public MainColumnPOSTEDNo As Long = 0
    Public MainColumnEOFNo As Long = 0
    ''' <summary>
    ''' Extra columns that RowGetEOFText falls back to, in order, when earlier ones are empty; a
    ''' value of 0 skips that column.
    ''' </summary>
    Public SecondaryColumnEOFNo As Long = 0
    Public ThirdColumnEOFNo As Long = 0
    Public ForthColumnEOFNo As Long = 0
    Public FithColumnEOFNo As Long = 0
    Public MainColumnDeleteNo As Long = 0 ' Delete column
    Public MainColumPrimaryKeyNo As Long = 0
    ''' <summary>
    ''' The highest column holding a recognised tag. GetCRCForRow reads row cells from column 1 up
    ''' to this one.
    ''' </summary>
    Public LastTagColum As Long = 0

    Public TagRowImportGet_LastPostransName As String = ""
    Public TagRowImportGet_LastRef As String = ""

    ''' <summary>
    ''' When True, screen updating is changed around extraction by RowExtractStartProcess and
    ''' RowExtractEndProcess.
    ''' </summary>
    Public SuperFast As Boolean = False

    ''' <summary>
    ''' Layout rows set by SetPostTransRowNumbers. In a transaction layout the delete and tag rows
    ''' sit three and two rows above PostTrans_DataStartRow.
    ''' </summary>
    Public PostTrans_DeleteRow As Long
    Public PostTrans_TagRow As Long
    Public PostTrans_DataStartRow As Long
    Public PostTrans_DataEndRow As Long
    Public PostTrans_TagExtra As Long


    'Active Sheet contents to import - OPEN
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public ActiveSheetContents(,) As Object
    ''' <summary>
    ''' Upper bounds of ActiveSheetContents, or 0 when nothing is loaded. Readers compare RowCurrent
    ''' against the row bound to find the end of the data.
    ''' </summary>
    Dim ActiveSheetContentsTopRow As Long
    Dim ActiveSheetContentsTopCol

    ' OPEN DOCUMENT - READ ROW (sort out what is opposite) -CLOSE 
    Public extractStopOnAndReportAnyErrors_Aborted As Boolean = False
    'make a list of tags with error so nerver again nothing for these.


    Function extractStopOnAndReportAnyErrors(ByVal DataErrorText As String, ByVal TagID As Long) As Boolean
        ' Returns True to abort. The tag's cell in RowCurrent is selected and DataErrorText is
        ' shown only when stopping on field errors is switched on and the text is non-empty.
        ' Otherwise nothing is shown and processing continues.
        Dim Abort As Boolean = False
        If Globals.templateStructControl.stopOnFieldErrors Then
            If DataErrorText <> "" Then
                Globals.templateStructure.RowCurrent_MoveToCellbyTagID(TagID)

                Globals.windowManager.frmStatusTempHide()
                MsgBox(DataErrorText, MsgBoxStyle.Exclamation, Globals.ApplicationName & " Validation")
                extractStopOnAndReportAnyErrors_Aborted = True
                Abort = True
            Else
                'ok
            End If

        Else
            ' leave it in the WARNINGS column
        End If
        Return Abort
    End Function

    Public Sub MoveCursorToFirstCell(ByVal orCellA1 As Boolean)
        ' The header cursor path is reduced by ExtractCode. When that gives nothing, A1 is
        ' selected only if orCellA1 is True.
        Dim cellList As String = Globals.Tools.Text.ExtractCode(Globals.a1SheetSettings.HeaderCursorPath, False)
        If cellList <> "" Then
            Globals.excelHelper.ActiveSheetSelectCellRange(cellList)
        Else
            If orCellA1 Then Globals.excelHelper.ActiveSheetSelectCellRange("A1")
        End If
    End Sub


    ''' <summary>
    ''' One-shot flag: RowExtractEndRowProcess skips its row selection once and then clears the
    ''' flag.
    ''' </summary>
    Public donMoveToFirstCell As Boolean = False
    Public Sub RowExtractNext()
        ' Unlike RowImportNext, this makes no bound check against the loaded contents.
        RowCurrent += 1
    End Sub

    Public Sub RowClearAllBeforeExtract(Optional ClearHeader As Boolean = True, Optional ByVal SkipColumnNo As Long = -1)
        ' ClearHeader chooses between clearing everything and clearing lines only; SkipColumnNo is
        ' passed through unchanged.
        Dim clear As New zClearData
        If ClearHeader Then
            clear.ClearData(True, zClearData.clearDataOtion.All, , , SkipColumnNo)
        Else
            clear.ClearData(True, zClearData.clearDataOtion.LinesOnly, , , SkipColumnNo)
        End If
        clear = Nothing
    End Sub

    Public Sub RowExtractStartRowProcess()
        ' Resets the per-row warning state; call this before reading each row.
        RowWarning.Length = 0
        RowCurrentHasWarnings = False

    End Sub

    Public Sub RowExtractEndRowProcess()
        Globals.LastErrorPosition2 = "RowExtractEndRowProcess select row=" & RowCurrent
        ' Toggles the flag back to False, so exactly one row end is skipped.
        If donMoveToFirstCell Then
            donMoveToFirstCell = Not donMoveToFirstCell
        Else
            ' No selection is made while screen updating is off.
            If Globals.excelHelper.screenUpdatingIsON Then
                Globals.excelHelper.ActiveSheetSelectCellRef(RowCurrent)
            End If
        End If
    End Sub

    Public Sub RowExtractEndProcess()
        ' Undoes the change made by RowExtractStartProcess when SuperFast is on.
        If SuperFast Then Globals.excelHelper.ExcelSpeedScreenUpdating(-1)

        Globals.excelHelper.ActiveSheetSelectCellRange("A4")
        ' Sorts the extracted rows by up to three columns configured in the tag definitions.
        ' sortByTagID does nothing when the first tag ID is 0.
        With Globals.templateStructure.tagDefinitions
            sortByTagID(.sortColumnAfterExtract1, .sortColumnAfterExtract2, .sortColumnAfterExtract3, .sortColumn1SortOrder, .sortColumn2SortOrder, .sortColumn3SortOrder)

        End With

        ' Formula columns are copied down only when RowCurrent has moved past the first data row.
        If RowCurrent > PostTrans_DataStartRow Then
            ReadTagLineCopyDownFormulas(RowCurrent)
        End If
    End Sub

    Public Sub RowExtractStartProcess()
        If SuperFast Then Globals.excelHelper.ExcelSpeedScreenUpdating(0)

    End Sub

    Private Sub ReadTagLineCopyDownFormulas(ByVal lastRow As Long)
        ' Copies each formula column from PostTrans_DataStartRow down to lastRow.
        For Each kvp As KeyValuePair(Of Long, String) In formulaList  ' (key = target colno, value= sheet colLetter
            Globals.excelHelper.ActiveSheetCopyFormulaDownColoumn(1, kvp.Key, kvp.Value, PostTrans_DataStartRow, lastRow)
        Next kvp

    End Sub

    ''' <summary>
    ''' Reads the tag row only while no EOF column is known, that is, before a successful
    ''' ReadTagLineFromRow has mapped one. Contents are loaded only down to the tag row, and filters
    ''' are not read.
    ''' </summary>
    Public Sub ReadTagLineFromRowIfNeedBe()
        If MainColumnEOFNo = 0 Then
            ActiveSheetContentsLoad(Globals.templateStructure.PostTrans_TagRow)
            ReadTagLineFromRow(False)
        Else
            If MainColumnEOFNo = 0 Then
                ActiveSheetContentsLoad(Globals.templateStructure.PostTrans_TagRow)
                ReadTagLineFromRow(False)
            Else
            End If
            'ok
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the mapping from tags to sheet columns using the tag row in ActiveSheetContents,
    ''' which must already hold that row. Returns True when every tag cell is recognised or holds a
    ''' formula and, when ValidatRequiredTags is set, no tag repeats and every required non-header
    ''' tag is present. An unknown tag may let tryToFindTagLine move the tag row, after which the
    ''' whole read restarts at retry.
    ''' </summary>
    Public Function ReadTagLineFromRow(ByVal AndProcessFilter As Boolean, Optional ByVal ValidatRequiredTags As Boolean = False, Optional ByVal OnImportButton As Boolean = False) As Boolean
retry:

        ' Every per-read collection is emptied here, so a retry after the tag row moved starts
        ' from nothing.
        tagDefinitions.ResetTagColumns()
        filterDefinitions.ReadTagLineResetColumns()
        formulaList.Clear()
        PointerToTagsOverideHeader.Clear()
        CRCGroupsList.Clear()

        sortByCol1 = 0
        sortByCol2 = 0
        sortByCol3 = 0
        ' This may load the template type and row layout first, when PostTrans_TagRow is still 0.
        Dim sheetRowNo As Long = Globals.templateStructure.GetDefaultRowNumberForTypeName

        Dim RETURN_OK As Boolean = False
        LastTagColum = 0
        If Globals.RunningOnDevMachine Then If sheetRowNo = 0 Then Stop

        ' A tag row beyond the loaded contents reads nothing and returns False.
        If sheetRowNo > ActiveSheetContentsTopRow Then
            'ok
        Else

            ' Remembers the last unknown tag name across calls, so the same invalid tag is
            ' reported only once unless OnImportButton forces the message.
            Static lastTagGet As String = ""

            Dim sheetColNo As Long

            Dim lastTagColumnEnds As Long = ActiveSheetContentsTopCol
            For sheetColNo = 1 To lastTagColumnEnds
                Dim TagRowText As String = ActiveSheetContents(sheetRowNo, sheetColNo)

                If IsNothing(TagRowText) Then
                    ' ok no text
                Else


                    Dim zTnOpt As New zTagNameOption
                    ' The tag text is replaced by what getTagName returns, and the option fields
                    ' read below come from the same zTnOpt.
                    TagRowText = zTnOpt.getTagName(TagRowText, sheetColNo)


                    Dim tagName As String = TagRowText

                    ' 0.01 sort by developer code
                    If zTnOpt.sortByCol1 > 0 Then sortByCol1 = zTnOpt.sortByCol1
                    ' Any tag cell may set the sort columns; a later column's non-zero value
                    ' overrides an earlier one, and sortSheetBeforeImport uses the result.
                    If zTnOpt.sortByCol2 > 0 Then sortByCol2 = zTnOpt.sortByCol2
                    If zTnOpt.sortByCol3 > 0 Then sortByCol3 = zTnOpt.sortByCol3

                    If tagName <> "" Then

                        Dim TagFromExcel As zTag = tagDefinitions.GetTagByName(tagName, False)
                        If IsNothing(TagFromExcel) Then
                            'If paste formulae in it then ok
                            Dim formula As String = Globals.excelHelper.ActiveSheetGetCellFormulaByRef(sheetRowNo, sheetColNo)
                            If Microsoft.VisualBasic.Left(formula, 1) = "=" Then
                                ' ok its formual
                                formulaList.Add(sheetColNo, Globals.excelHelper.FuncGetColumnLetterFromNumber(sheetColNo))
                            Else
                                ' For an unknown tag that is not a formula, the function returns
                                ' False whether or not the message is shown.
                                If lastTagGet <> tagName Or OnImportButton Then
                                    Dim TheRange As String = Globals.excelHelper.FuncGetColumnLetterFromNumber(sheetColNo) & sheetRowNo
                                    ' Before an error is reported, a tag row below row 1 is
                                    ' checked against a "TLPosted" comment. If that moved the tag
                                    ' row, everything is read again.
                                    If sheetRowNo > 1 Then
                                        If tryToFindTagLine(sheetRowNo) = True Then GoTo retry
                                    End If
                                    ' The longer message is used when the accounts application ID
                                    ' is "50".
                                    If Globals.settings.AccountsAppID = "50" Then
                                        MsgBox("Tag in column " & TheRange & " is invalid.  Please remove or press the [Design] button to see a list of Tags to use, these are used to identify column contents." & vbCrLf & vbCrLf & "If you are using an older copy of Sage 50, then the invalid tags may relate to newer Sage 50 fields specified in the spreadsheet, which are invalid for this version of Sage 50 V" & Globals.settings.AccountsAppVersion & ".  Please remove them to clear error…", MsgBoxStyle.Critical, Globals.ApplicationName)
                                    Else
                                        MsgBox("Tag in column " & TheRange & " is invalid.  Please remove or press the [Design] button to see a list of Tags to use, these are used to identify column contents.", MsgBoxStyle.Critical, Globals.ApplicationName)
                                    End If
                                    Globals.excelHelper.ActiveSheetSelectCellRange(TheRange)
                                End If

                                lastTagGet = tagName
                                Return RETURN_OK
                            End If

                        Else
                            With TagFromExcel
                                Dim TagColumnLetter As String = Globals.excelHelper.FuncGetColumnLetterFromNumber(sheetColNo)

                                ' Checked only when validating: a column letter already set on the
                                ' tag in this pass means the same tag appears twice.
                                If ValidatRequiredTags And .ExcelColumnLetter <> "" Then
                                    MsgBox("Tag '" & tagName & "' in column " & TagColumnLetter & " has already been used in column " & .ExcelColumnLetter, MsgBoxStyle.Critical, Globals.ApplicationName)
                                    Globals.excelHelper.ActiveSheetSelectCellRange(TagColumnLetter & sheetRowNo)
                                    Return RETURN_OK
                                End If

                                ' Pro-only tags are skipped, and stay unmapped, when isProVersion
                                ' returns False.
                                If .ProVersion Then
                                    If Not Globals.registration.isProVersion("Tag:" & .PostransName & " - " & TagFromExcel.Description) Then
                                        Continue For
                                    End If
                                End If

                                ' A formula option is stored with a leading "=" added.
                                If zTnOpt.formulaAfterTag <> "" Then
                                    .formulaAfterTag = "=" & zTnOpt.formulaAfterTag
                                End If


                                .ExcelColumnNo = sheetColNo
                                .ExcelColumnLetter = TagColumnLetter

                                .EdDontExtractTo = zTnOpt.EdDontExtractTo
                                .TagContainsArrowInSheet = zTnOpt.InCellSearchingEnabled
                                .TagDoNotTrim = zTnOpt.doNotTrim

                                ' TagID 1 marks the POSTED column and TagID 2 the CRC column;
                                ' other methods rely on these two IDs.
                                If .TagID = 1 Then MainColumnPOSTEDNo = sheetColNo
                                If .TagID = 2 Then MainColumnCRCNo = sheetColNo

                                ' When several tags qualify, the right-most column wins for the
                                ' primary key, EOF and delete columns, because the loop runs left
                                ' to right and overwrites.
                                If .SQLPrimaryKey Then
                                    MainColumPrimaryKeyNo = sheetColNo
                                    tagDefinitions.PrimaryKeyID = sheetColNo
                                End If

                                If .EOF Then
                                    MainColumnEOFNo = sheetColNo
                                End If

                                If .DeleteFlg Then
                                    MainColumnDeleteNo = sheetColNo
                                End If

                                'CRC processing
                                If .includeCRCcalc And .CRCGroup > -1 Then
                                    ' Each distinct group of a CRC-included tag whose group is
                                    ' above -1 is registered once.
                                    If CRCGroupsList.ContainsKey(.CRCGroup) Then
                                        'ok
                                    Else
                                        CRCGroupsList.Add(.CRCGroup, 0)
                                    End If

                                End If

                                If sheetColNo > LastTagColum Then LastTagColum = sheetColNo

                                ' Filter values are read from the row just below the tag row;
                                ' column 1 is never a filter.
                                If AndProcessFilter Then
                                    If sheetColNo > 1 Then
                                        Dim str2 As String = ActiveSheetContents(sheetRowNo + 1, sheetColNo)
                                        If str2 <> "" Then
                                            filterDefinitions.AddFilter(sheetRowNo + 1, .ExcelColumnNo, .ExcelColumnLetter, .TagID, str2, .SQLName, .PostransName, .DataTypeID)
                                        End If
                                    End If
                                End If

                                ' A fresh header-override object replaces any previous one for
                                ' this TagID.
                                If .DetectCellChange Then
                                    Dim tagOverideHeader As New zTagOverideHeader
                                    PointerToTagsOverideHeader(.TagID) = tagOverideHeader

                                End If

                            End With

                        End If
                    End If

                End If
            Next

            ' If no column received TagID 1 (the POSTED tag), the tag row is searched for again,
            ' and the read restarts when it moved.
            If sheetRowNo > 1 Then
                If Globals.templateStructure.tagDefinitions.GetTagByID(1).ExcelColumnNo = 0 Then
                    If tryToFindTagLine(sheetRowNo) = True Then GoTo retry
                End If

            End If

            ' Builds a comma-separated list of PostransName values for required tags that are
            ' neither mapped nor header-only. Any entry makes the result False.
            If ValidatRequiredTags Then
                Dim list As String = ""
                For Each kvp As KeyValuePair(Of Long, zTag) In Globals.templateStructure.tagDefinitions.tagList
                    With kvp.Value
                        If .Required Then
                            If .ExcelColumnNo = 0 And .HeaderOnly = False Then
                                If list <> "" Then list &= ", "
                                list &= .PostransName

                            End If

                        End If
                    End With
                Next kvp

                If list <> "" Then
                    MsgBox("Row " & sheetRowNo & ", the tag row, is missing some required tags..." & list & vbCrLf & vbCrLf &
                           "Please add the following tags:" & list, MsgBoxStyle.Critical, Globals.ApplicationName & " VALIDATION")

                Else
                    RETURN_OK = True
                End If
            Else

                RETURN_OK = True
            End If

        End If

        Return RETURN_OK
    End Function

    ''' <summary>
    ''' Looks for a cell comment starting with "TLPosted". If one is found, it saves the data start
    ''' row as two rows below that comment in setting A26 and recalculates the layout. Returns True
    ''' only when the layout was changed, so callers restart the tag read. It returns False at once
    ''' when the current row already contains a "TLPosted" cell.
    ''' </summary>
    Private Function tryToFindTagLine(ByVal currentRow As Long) As Boolean
        Dim RETURN_OK As Boolean

        Dim colNo As Long
        For colNo = 1 To ActiveSheetContentsTopCol
            ' look for TLPosted
            Dim vValue As String = ActiveSheetContents(currentRow, colNo)
            If vValue = "TLPosted" Then
                Return False
            End If

        Next

        RETURN_OK = False

        Dim excelObj As Object = Globals.excelHelper.Excel
        Dim ws As Excel._Worksheet = Globals.excelHelper.ActiveWindow.ActiveSheet
        ' Range(...).Worksheet returns the sheet that owns the range, so the loop below visits
        ' every comment on the sheet, not only those in columns A to Z.
        Dim wsheet As Excel.Worksheet = ws.Range("A1:Z" & Globals.templateStructure.PostTrans_TagRow - 1).Worksheet
        Dim cmt As Excel.Comment = Nothing

        For Each cmt In wsheet.Comments
            Dim rng As Excel.Range = CType(cmt.Parent, Excel.Range)
            Dim txt As String = rng.Comment.Text
            Dim TagRowNumber As Long = rng.Row
            If Microsoft.VisualBasic.Left(txt, 8) = "TLPosted" Then
                ' Example: a comment in row 28 stores 30 in A26, and SetPostTransRowNumbers(True)
                ' then gives data start row 30, tag row 28 and delete row 27.
                Globals.sheetSettings.SettingSaveToSheet("A26", TagRowNumber + 2)
                ' The cache is cleared before SetPostTransRowNumbers reads A26 again.
                Globals.sheetSettings.ClearCache()
                SetPostTransRowNumbers(True)
                RETURN_OK = True
                Exit For


            End If

        Next
        ' The COM references obtained here are released explicitly once the search ends.
        Marshal.ReleaseComObject(wsheet)
        If cmt IsNot Nothing Then Marshal.ReleaseComObject(cmt)
        excelObj = Nothing
        Marshal.ReleaseComObject(ws)

        Return RETURN_OK
    End Function

    ''' <summary>
    ''' Copies the active sheet's values into ActiveSheetContents in one COM call, so the readers
    ''' can index the array instead of touching cells. With MaxRow set, it reads from A1 down to
    ''' that row across as many columns as the used range has; otherwise it takes the used range.
    ''' With no active window, the previous contents and bounds stay as they were.
    ''' </summary>
    Public Sub ActiveSheetContentsLoad(Optional ByVal MaxRow As Long = 0)

        Static LastMaxRow As Long = 0

        Globals.setLastPos("", "ActiveSheetContentsLoad : Load contents")

        If Globals.excelHelper.ActiveWindow Is Nothing Then
            'ok
        Else
            Dim objSheet As Excel._Worksheet = Globals.excelHelper.ActiveWindow.ActiveSheet
            If objSheet Is Nothing Then
                Exit Sub
            End If
            Dim sheetCells As Excel.Range = objSheet.UsedRange

            Globals.setLastPos("", "ActiveSheetContentsLoad : sheetCells.Value ")
            If MaxRow <> 0 Then
                ' Value2 of a single cell is a scalar rather than an array, so a one-cell used
                ' range is read as A1:B2 to keep a two-dimensional array.
                If sheetCells.Columns.Count = 1 And sheetCells.Rows.Count = 1 Then
                    ActiveSheetContents = objSheet.Range("a1:b2").Value2
                Else
                    ' Starting at A1 makes the 1-based Value2 indices equal the sheet row and
                    ' column numbers. Example: MaxRow 28 with 12 used columns reads A1:L28.
                    ActiveSheetContents = objSheet.Range("a1:" & Globals.excelHelper.FuncGetColumnLetterFromNumber(sheetCells.Columns.Count) & MaxRow).Value2
                End If
            Else
                If sheetCells.Columns.Count = 1 And sheetCells.Rows.Count = 1 Then
                    ActiveSheetContents = objSheet.Range("a1:b2").Value2
                Else
                    ActiveSheetContents = sheetCells.Value2
                End If
            End If

            Marshal.ReleaseComObject(objSheet)

            ' Bounds are recomputed after each load; RowImportNext, RowGetEOFText and the other
            ' row readers stop at the row bound.
            If IsNothing(ActiveSheetContents) Then
                ActiveSheetContentsTopRow = 0
                ActiveSheetContentsTopCol = 0
            Else
                ActiveSheetContentsTopRow = ActiveSheetContents.GetUpperBound(0)
                ActiveSheetContentsTopCol = ActiveSheetContents.GetUpperBound(1)
            End If

        End If

    End Sub


    ''' <summary>
    ''' clears teh memory stoed.  MUST be called to save memory. Not 100% sure of datatype, just need to give it something
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ActiveSheetContentsRelease()
        ' Only acts when a load produced contents, so a second call does nothing.
        If ActiveSheetContentsTopCol > 0 Then
            ActiveSheetContents = Nothing
            ActiveSheetContentsTopRow = 0
            ActiveSheetContentsTopCol = 0
        End If
    End Sub

    Public Function getActiveSheetContentsTopRowUsed() As Long
        Return ActiveSheetContentsTopRow 'Gives the row from cash

    End Function


    ' Row procesing
    Public Sub SetCurrentRowNo(ByVal r As Long)
        RowCurrent = r
    End Sub

    ''' <summary>
    ''' Moves RowCurrent down until all EOF columns are empty. It stops on the first such row, or
    ''' past the loaded contents, where RowGetEOFText returns empty text.
    ''' </summary>
    Public Sub SetCurrentToLastRowInEOFColumn()
        Dim EOfText As String = Globals.templateStructure.RowGetEOFText()
        Do While EOfText <> ""
            RowImportNext()

            EOfText = Globals.templateStructure.RowGetEOFText()

        Loop
    End Sub

    ''' <summary>
    ''' Matches A1CellValue against the template-type XML and, on success, has tagDefinitions read
    ''' its tags for that value. On failure it returns False and offers the new-template list
    ''' through a message command, but only when AllowStartNew is True.
    ''' </summary>
    Public Function loadTagsFromDB(A1CellValue As String, ByVal AllowStartNew As Boolean) As Boolean
        Dim OK As Boolean = False
        Globals.setLastPos("", "TemplateStructure.load : Get value A1")

        If GetTypeOfTemplateAndLoadTagsFromDB(A1CellValue) Then
            ' This sheet DOES contain a tag in cell A1
            tagDefinitions.ReadAllTagsFromDB(A1CellValue)

            OK = True
        Else
            Debug.Print("CrashProb: failed to get GetTypeOfTemplateAndLoadTagsFromDB " & A1CellValue)
            If AllowStartNew Then
                Select Case MsgBox("This sheet does Not contain a valid PostTrans tag in cell A1." & vbCrLf & vbCrLf &
                "Would you Like to create a New PostTrans Template sheet, Or use an existing example?",
                vbYesNo + vbQuestion, Globals.ApplicationName & " - New Template?")
                    Case MsgBoxResult.Yes

                        Globals.message.sendCommand("ShowNewTemplates")

                End Select

            Else
                ' Not enable
            End If

        End If
        Return OK
    End Function

    ''' <summary>
    ''' Reads ATemplateType.xml from the local tags directory and takes the first
    ''' zzzExportTemplateType node whose TypeCode equals the A1 value, ignoring case. That node
    ''' fills the TemplateType_* fields, the tab names and the product-code override, and its
    ''' TransactionLayout value selects the row layout through SetPostTransRowNumbers. Returns False
    ''' when no node matches, with the tab names left empty.
    ''' </summary>
    Public Function GetTypeOfTemplateAndLoadTagsFromDB(ByVal LastA1CellValue) As Boolean

        Dim OK As Boolean = False
        Globals.setLastPos("", "TemplateStructure.GetTypeOfTemplateAndLoadTags")
        Dim f As Boolean = False
        If My.Computer.Keyboard.CtrlKeyDown Then f = True


        ' Change to say IDColFromsheet - goes into templateStructure
        Dim SOP As Long = 1
        Dim PurchaseCrID As Long = 1

        ' Cleared before the search, so a failed match leaves no tab names from an earlier
        ' template.
        Tab1 = ""
        Tab2 = ""
        Tab3 = ""
        Tab4 = ""

        Dim LoadXML As String = Globals.settings.LocalTagsDirectory & "\ATemplateType.xml"
        Dim XMLTable As String = "zzzExportTemplateType"
        Dim structID As Long = 0
        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' With no resolver set, the document loads without fetching any external resources it
        ' refers to.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(LoadXML)
        Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & XMLTable)

        Debug.Print("CrashProb: nodes count " & nodes.Count & " " & LoadXML)
        Dim TransactionLayoutString As String = ""
        Dim StaticHeadingsString As String = ""
        Dim postTransAreaCodeString As String = ""

        For Each node As XmlNode In nodes
            '.. then save to 

            Dim TypeCode As String = node.SelectSingleNode("TypeCode").InnerText
            Globals.setLastPos("", "TemplateStructure.GetTypeOfTemplateAndLoadTags " & TypeCode)

            Dim ThisIsTheMatch As Boolean = False

            If UCase(LastA1CellValue) = UCase(TypeCode) Then
                ThisIsTheMatch = True
            End If

            If ThisIsTheMatch Then
                ' Val reads leading digits and gives 0 for blank or non-numeric text, so a blank
                ' flag below counts as False.
                Dim id As Long = Val(node.SelectSingleNode("TypeID").InnerText)
                Dim TypeName As String = node.SelectSingleNode("TypeName").InnerText
                Dim typeSW As String = node.SelectSingleNode("SearchWords").InnerText

                TemplateType_TypeName = TypeName
                TemplateType_TypeNote = node.SelectSingleNode("Typenote").InnerText
                TemplateType_StructureID = id

                If Val(node.SelectSingleNode("NoFilter").InnerText) <> 0 Then
                    TemplateType_NoFilter = True
                Else
                    TemplateType_NoFilter = False
                End If

                If Val(node.SelectSingleNode("ExtractOfferPrevCodes").InnerText) <> 0 Then
                    TemplateType_ExtractOfferPrevCodes = True
                Else
                    TemplateType_ExtractOfferPrevCodes = False
                End If

                Tab1 = node.SelectSingleNode("Tab1").InnerText
                Tab2 = node.SelectSingleNode("Tab2").InnerText
                Tab3 = node.SelectSingleNode("Tab3").InnerText
                Tab4 = node.SelectSingleNode("Tab4").InnerText
                overideProductCode = ""

                overideProductCode = node.SelectSingleNode("overideProductCode").InnerText 'DONT do it  here

                ' The text is converted implicitly to Long, so this node must hold a number.
                TemplateType_StaticDataStart = node.SelectSingleNode("StaticDataStart").InnerText
                TemplateType_StaticDataRelatedDesc = node.SelectSingleNode("StaticDataRelatedDesc").InnerText


                ' The node text is converted implicitly to Boolean: "True", "False" or a number,
                ' where any non-zero number means True.
                SetPostTransRowNumbers(node.SelectSingleNode("TransactionLayout").InnerText)

                OK = True
                Exit For
            End If

        Next
        If OK = False Then Debug.Print("CrashProb: Failed to find ")
        Return OK

    End Function


    ''' <summary>
    ''' Computes the layout rows. A transaction layout reads the data start row from sheet setting
    ''' A26 and the row count from A12. A static layout puts the tags on row 1 and the data at
    ''' TemplateType_StaticDataStart, so that field must be loaded first.
    ''' </summary>
    Public Sub SetPostTransRowNumbers(TransactionLayoutFlg As Boolean)

        If TransactionLayoutFlg Then
            PostTrans_DataStartRow = Globals.sheetSettings.GetSettingByRangeWithConversion("A26")
            ' Example: A26 = 30 and A12 = 2000 give data rows 30 to 2030, delete row 27 and tag
            ' row 28.
            PostTrans_DataEndRow = Globals.sheetSettings.GetSettingByRangeWithConversion("A12") + PostTrans_DataStartRow
            ' When A26 gives 0, the fixed layout of rows 30 to 2030 is used.
            If PostTrans_DataStartRow = 0 Then
                ' might be stuff default
                PostTrans_DataStartRow = 30
                PostTrans_DataEndRow = 2030
            End If
            PostTrans_DeleteRow = PostTrans_DataStartRow - 3
            PostTrans_TagRow = PostTrans_DataStartRow - 2
            Globals.templateStructControl.SetIsTransaction(True, PostTrans_DataStartRow)

        Else
            ' Example: StaticDataStart 5 gives data from row 5, tags on row 1 and
            ' PostTrans_TagExtra 3, while the data end row stays 0.
            PostTrans_TagExtra = TemplateType_StaticDataStart - 2
            PostTrans_DataStartRow = TemplateType_StaticDataStart
            PostTrans_DeleteRow = 0
            PostTrans_TagRow = 1
            PostTrans_DataEndRow = 0

            Globals.templateStructControl.SetIsTransaction(False, PostTrans_DataStartRow)
        End If


    End Sub

    ' row write
    Public Sub RowCurrent_MoveToCellbyTagID(ByVal TagID As Long)
        ' Selection is skipped when the tag has no column (0).
        Dim colno As Long = Globals.templateStructure.tagDefinitions.GetTagColumnByID(TagID)
        If colno > 0 Then
            Globals.excelHelper.ActiveSheetSelectCellRef(Globals.templateStructure.RowCurrent, colno)
        End If
    End Sub

    Public Sub RowCurrent_SetCellValueByTagID(ByVal TagID As Long, ByVal ValueToSet As Object)
        ' Writes to RowCurrent only when the tag is mapped; a tag that is not mapped writes
        ' nothing.
        Dim colno As Long = Globals.templateStructure.tagDefinitions.GetTagColumnByID(TagID)
        If colno > 0 Then
            Globals.excelHelper.ActiveSheetSetCellTextRef(Globals.templateStructure.RowCurrent, colno, ValueToSet)
        End If
    End Sub

    ''' <summary>
    ''' Walks down from StrartRow over the rows whose group column holds the same text as StrartRow,
    ''' writing replaceBy into column replaceTagColumnColNo of each row except RowCurrent. "*"
    ''' replaces every such row; otherwise only cells starting with matchTheStartOf, ignoring case,
    ''' are replaced. Example: group cells "INV1", "INV1", "INV2" in rows 10 to 12, with start 10
    ''' and current row 11: only row 10 can change, and the walk stops at row 12.
    ''' </summary>
    Public Sub RowCurrent_RemoveOtherValuesInColumn(ByVal groupByTagID As Long, ByVal replaceTagColumnColNo As Long, ByVal matchTheStartOf As String, ByVal replaceBy As String, ByVal StrartRow As Long)
        If matchTheStartOf = "" Then
            Exit Sub
        End If

        Dim matchLen As Integer = Len(matchTheStartOf)
        Dim GroupTagColumnNo As Long = Globals.templateStructure.tagDefinitions.GetTagColumnByID(groupByTagID)

        If GroupTagColumnNo > 0 And replaceTagColumnColNo > 0 Then

            Dim row As Long = StrartRow
            Dim valueOfGroupItem As String
            Dim valueOfGroupItemNextRow As String

            valueOfGroupItem = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, GroupTagColumnNo)
            valueOfGroupItemNextRow = valueOfGroupItem

            ' The first row's value stays fixed in valueOfGroupItemNextRow, so the loop ends at
            ' the first row whose group text differs or is empty.
            Do Until valueOfGroupItemNextRow <> valueOfGroupItem Or valueOfGroupItem = ""
                ' check we dont replace current row
                If row <> RowCurrent Then

                    If matchTheStartOf = "*" Then
                        Globals.excelHelper.ActiveSheetSetCellTextRef(row, replaceTagColumnColNo, replaceBy)

                    Else
                        Dim seeIfInProductGroup As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, replaceTagColumnColNo)
                        If UCase(Left(seeIfInProductGroup, matchLen)) = UCase(matchTheStartOf) Then
                            Globals.excelHelper.ActiveSheetSetCellTextRef(row, replaceTagColumnColNo, replaceBy)
                        End If
                    End If

                    ' now check if next row is part of group
                End If

                row += 1
                valueOfGroupItem = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, GroupTagColumnNo)
            Loop

        End If
    End Sub

    ''' <summary>
    ''' While PostTrans_TagRow is 0, the layout is loaded from the last A1 value without the
    ''' new-template prompt; once it is set, it is returned directly.
    ''' </summary>
    Public Function GetDefaultRowNumberForTypeName() As Long
        If PostTrans_TagRow = 0 Then
            Dim LastA1CellValue As String = Globals.templateStructControl.getLastA1CellRef
            Debug.Print("CrashProb: GetDefaultRowNumberForTypeName " & LastA1CellValue)
            If LastA1CellValue <> "" Then
                loadTagsFromDB(LastA1CellValue, False)
            End If

        End If
        Return PostTrans_TagRow
    End Function

    ''' <summary>
    ''' Same lazy load as GetDefaultRowNumberForTypeName, but returns the first data row.
    ''' </summary>
    Public Function GetDefaultRowNumberForData() As Long
        If PostTrans_TagRow = 0 Then
            Dim LastA1CellValue As String = Globals.templateStructControl.getLastA1CellRef
            If LastA1CellValue <> "" Then
                loadTagsFromDB(LastA1CellValue, False)
            End If

        End If
        Return PostTrans_DataStartRow
    End Function

    ''' <summary>
    ''' Same lazy load and result as GetDefaultRowNumberForTypeName.
    ''' </summary>
    Public Function GetDefaultRowNumberForTags() As Long
        If PostTrans_TagRow = 0 Then
            Dim LastA1CellValue As String = Globals.templateStructControl.getLastA1CellRef
            If LastA1CellValue <> "" Then
                loadTagsFromDB(LastA1CellValue, False)
            End If

        End If

        Return PostTrans_TagRow
    End Function

    ''' <summary>
    ''' StartRow keeps the first data row for the run.
    ''' </summary>
    Public Sub RowCurrentSetDefaultForImport()
        RowCurrent = PostTrans_DataStartRow
        StartRow = RowCurrent
    End Sub

    ''' <summary>
    ''' Moves the selection ahead of the import without selecting every row. The counter reaches 11
    ''' after eleven calls, so every twelfth call selects the row seven below RowCurrent and
    ''' restarts the count. The static counter carries over between runs.
    ''' </summary>
    Public Sub RowImportEndRowProcess()
        Static doneRows As Long = 0
        If doneRows > 10 Then
            If Not Globals.templateStructure.extractStopOnAndReportAnyErrors_Aborted Then
                Globals.excelHelper.ActiveSheetSelectCellRef(RowCurrent + 7)
            End If

            doneRows = 0
        Else
            doneRows += 1
        End If

    End Sub


    ''' <summary>
    ''' Writes AndWriteTxt into column 1 of RowCurrent and records the row for the transaction. The
    ''' counter is checked before it is incremented, so the first selection happens on the 17th call
    ''' and then on every 16th.
    ''' </summary>
    Public Sub RowImportPOSTTRANSEndRowProcess(ByVal AndWriteTxt As String)
        Static RowImportPOSTTRANSEndRowProcess_counter As Long = 0

        If RowImportPOSTTRANSEndRowProcess_counter > 15 Then
            Globals.excelHelper.ActiveSheetSelectCellRef(RowCurrent)
            RowImportPOSTTRANSEndRowProcess_counter = 0
        End If
        RowImportPOSTTRANSEndRowProcess_counter += 1
        Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, 1, AndWriteTxt)
        RowListOfLinesInTransaction.Add(RowCurrent)

    End Sub
    ''' <summary>
    ''' Call this before each new transaction; otherwise the next reference is also written over the
    ''' rows of earlier transactions.
    ''' </summary>
    Public Sub RowImportPOSTTRANSResetTransaction()
        RowListOfLinesInTransaction.Clear()
    End Sub

    ''' <summary>
    ''' Writes TransactionRef plus a 1-based sequence number into the POSTED column of each recorded
    ''' row. It then flushes postUpdateRowsAfterPosting, so queued messages land after, or in place
    ''' of, these references. Example: "INV42" over three rows writes "INV42_1", "INV42_2" and
    ''' "INV42_3", each followed by extraOnEndOfPosted.
    ''' </summary>
    Public Sub RowImportPOSTTRANSWriteTransactionRefToPosted(ByVal TransactionRef As String, Optional extraOnEndOfPosted As String = "")
        Dim row As Long = 0
        Dim seq As Long = 1
        For Each row In RowListOfLinesInTransaction
            Globals.excelHelper.ActiveSheetSetCellTextRef(row, Globals.templateStructure.MainColumnPOSTEDNo, TransactionRef & "_" & seq & extraOnEndOfPosted)
            Globals.postFeedBackHelper.SetLastRow(row)
            seq += 1
        Next
        postUpdateRowsAfterPosting.Process(Globals.templateStructure.MainColumnPOSTEDNo)

    End Sub

    ''' <summary>
    ''' RowCurrent always advances; the result, boxed as Object, becomes False once it passes the
    ''' last loaded row.
    ''' </summary>
    Public Function RowImportNext()
        Dim MoveNextReturn As Object = True
        RowCurrent += 1


        If RowCurrent > ActiveSheetContentsTopRow Then
            MoveNextReturn = False
        End If
        Return MoveNextReturn
    End Function

    ''' <summary>
    ''' Sorts the data rows from PostTrans_DataStartRow to the sheet's last row and last column,
    ''' keyed by the columns of up to three tags. Only the combinations 1, 1+2 and 1+2+3 sort
    ''' anything; for example Tag1ID 0, or Tag2ID 0 with Tag3ID set, sorts nothing.
    ''' </summary>
    Public Sub sortByTagID(ByVal Tag1ID As Long,
                           Optional ByVal Tag2ID As Long = 0,
                           Optional ByVal Tag3ID As Long = 0,
                           Optional ByVal Orientation1 As Long = zExcel.xlSortOrder.xlAscending,
                           Optional ByVal Orientation2 As Long = zExcel.xlSortOrder.xlAscending,
                           Optional ByVal Orientation3 As Long = zExcel.xlSortOrder.xlAscending)

        Dim tagDefIn As zTags = Globals.templateStructure.tagDefinitions

        If Tag1ID <> 0 And Tag2ID = 0 And Tag3ID = 0 Then
            Dim lastColumnLetter As String = Globals.excelHelper.ActiveSheetGetLastCol(True)
            Dim tag1Letter As String = tagDefIn.GetTagByID(Tag1ID).ExcelColumnLetter
            Dim lastRow As Long = Globals.excelHelper.ActiveSheetGetLastRow()

            ' The key cells are the tag column letters on the first data row, e.g. "C30" when the
            ' tag sits in column C and data starts at row 30.
            Globals.excelHelper.ActiveSheetSortRange("A" & PostTrans_DataStartRow & ":" & lastColumnLetter & lastRow, tag1Letter & PostTrans_DataStartRow, Orientation1)
        End If

        If Tag1ID <> 0 And Tag2ID <> 0 And Tag3ID = 0 Then
            Dim lastColumnLetter As String = Globals.excelHelper.ActiveSheetGetLastCol(True)
            Dim tag1Letter As String = tagDefIn.GetTagByID(Tag1ID).ExcelColumnLetter
            Dim tag2Letter As String = tagDefIn.GetTagByID(Tag2ID).ExcelColumnLetter
            Dim lastRow As Long = Globals.excelHelper.ActiveSheetGetLastRow()

            Globals.excelHelper.ActiveSheetSortRange("A" & PostTrans_DataStartRow & ":" & lastColumnLetter & lastRow,
                                                     tag1Letter & PostTrans_DataStartRow, Orientation1,
                                                     tag2Letter & PostTrans_DataStartRow, Orientation2,
                                                     "", zExcel.xlSortOrder.xlAscending)


        End If


        If Tag1ID <> 0 And Tag2ID <> 0 And Tag3ID <> 0 Then
            Dim lastColumnLetter As String = Globals.excelHelper.ActiveSheetGetLastCol(True)
            Dim tag1Letter As String = tagDefIn.GetTagByID(Tag1ID).ExcelColumnLetter
            Dim tag2Letter As String = tagDefIn.GetTagByID(Tag2ID).ExcelColumnLetter
            Dim tag3Letter As String = tagDefIn.GetTagByID(Tag3ID).ExcelColumnLetter
            Dim lastRow As Long = Globals.excelHelper.ActiveSheetGetLastRow()

            Globals.excelHelper.ActiveSheetSortRange("A" & PostTrans_DataStartRow & ":" & lastColumnLetter & lastRow,
                                                    tag1Letter & PostTrans_DataStartRow, Orientation1,
                                                    tag2Letter & PostTrans_DataStartRow, Orientation2,
                                                    tag3Letter & PostTrans_DataStartRow, Orientation3)

        End If

        tagDefIn = Nothing
    End Sub

    ''' <summary>
    ''' Resets the counters, the warnings and the RowCRCCheck cache, then sorts by the before-import
    ''' columns with ascending order for every key.
    ''' </summary>
    Public Sub RowImportStartProcess()
        LastCRC_RowCRCCheck_RowCurrent = 0
        LastCRC_ReturnActualCRCcell = ""
        WarningCount = 0
        ErrorCount = 0
        RowCurrentHasWarnings = False
        RowWarning.Length = 0

        With Globals.templateStructure.tagDefinitions
            sortByTagID(.sortColumnBeforeImport1, .sortColumnBeforeImport2, .sortColumnBeforeImport3)

        End With

    End Sub

    ''' <summary>
    ''' Unlike RowImportStartProcess, this neither resets the CRC cache nor sorts.
    ''' </summary>
    Public Sub RowImportPOSTTRANSStartProcess()
        WarningCount = 0
        ErrorCount = 0
        RowWarning.Length = 0

    End Sub

    Public Sub RowImportEndProcess()

        ' Selects the row above RowCurrent unless extraction was aborted by a field error.
        If Not Globals.templateStructure.extractStopOnAndReportAnyErrors_Aborted Then
            Globals.excelHelper.ActiveSheetSelectCellRef(RowCurrent - 1)
        End If

    End Sub

    ''' <summary>
    ''' Computes a checksum per registered group from the row's live cell values and compares each
    ''' with the value stored for that group in the CRC column, setting the per-group and overall
    ''' change flags. Returns the new CRC text: for each group in ascending order, "_", then the
    ''' group as two digits, then the checksum. Example: groups 0 and 3 with checksums 1234 and
    ''' 56789 give "_001234_0356789". ReturnActualCRCcell receives the text currently in the CRC
    ''' cell.
    ''' </summary>
    Public Function GetCRCForRow(ByRef ReturnActualCRCcell As String, ByVal RowToProcess As Long) As String
        Dim CRC As String = ""
        CRCSomethingHasChanged = False
        CRClastCRCwasBlankFlg = False
        Dim actualSheetRowValues(,) As Object = Nothing

        ' Start by reading in whats been SELECTED ie: Entered

        Globals.LastErrorPosition2 = "GetCRCForRow a row=" & RowToProcess

        If Not Globals.excelHelper.ActiveWindow Is Nothing Then
            Dim objSheet As Excel._Worksheet = Globals.excelHelper.ActiveWindow.ActiveSheet
            If Not objSheet Is Nothing Then
                ' A row of zero height returns "" with both flags left False.
                Dim rng As Excel.Range = objSheet.Cells(RowToProcess, MainColumnEOFNo)  'allows us to se if row is deleted!
                If rng.RowHeight = 0 Then
                    Return ""
                End If
                Dim rngF As Excel.Range = objSheet.Cells(RowToProcess, 1)
                Dim rngT As Excel.Range = objSheet.Cells(RowToProcess, LastTagColum)
                Dim rng2 As Excel.Range = objSheet.Range(rngF, rngT)

                ' Cells are read live from column 1 to LastTagColum. Value2 gives a 1-based array,
                ' so row index 1 and the sheet column number address each cell.
                actualSheetRowValues = rng2.Value2
                Marshal.ReleaseComObject(objSheet)
            End If
        End If

        Globals.LastErrorPosition2 = "GetCRCForRow b row=" & RowToProcess

        ' in list of groups.

        Dim e As IDictionaryEnumerator = CRCGroupsList.GetEnumerator()
        Do While e.MoveNext
            Dim obj As Object = e.Current
            Dim ThisGroup As Long = obj.key

            Globals.LastErrorPosition2 = "GetCRCForRow c row=" & RowToProcess & " groupID:" & ThisGroup

            ' Each group starts marked as unchanged; the array index is the group number.
            CRCGroupsListHasChanged(ThisGroup) = False

            ' GET NEW
            Dim GroupStr As New StringBuilder
            Dim CRCcalc As New zCRC16
            ' loop thorugh tags which are in this group
            For Each kvp As KeyValuePair(Of Long, zTag) In Globals.templateStructure.tagDefinitions.tagList
                Dim t As zTag = kvp.Value
                If t.ExcelColumnNo > 0 Then
                    If t.includeCRCcalc Then
                        If t.CRCGroup = ThisGroup Then
                            ' The values of the group's tags are concatenated in tagList order,
                            ' with no separator, before hashing.
                            GroupStr.Append(actualSheetRowValues.GetValue(1, t.ExcelColumnNo))
                        End If
                    End If
                End If
            Next

            Dim CRCcalcValue As Long = CRCcalc.ComputeChecksumFromString(GroupStr.ToString)
            ReturnActualCRCcell = CStr(actualSheetRowValues.GetValue(1, MainColumnCRCNo))  ' CRC found in cell

            CRCGroupsListValues(ThisGroup) = CRCcalcValue
            ' A group missing from the stored text gives 0, which counts as changed unless the
            ' computed checksum is also 0.
            Dim CRC2 As Long = GetCRCforGroupFromAcutalList(ReturnActualCRCcell, ThisGroup)

            ' In VB an empty string equals Nothing, so an empty CRC cell also marks the group as
            ' changed.
            If CRC2 <> CRCcalcValue Or ReturnActualCRCcell = Nothing Then
                CRCGroupsListHasChanged(ThisGroup) = True
                CRCSomethingHasChanged = True
            End If

            CRC = CRC & "_" & Format(ThisGroup, "00") & CRCcalcValue

            GroupStr = Nothing
            CRCcalc = Nothing
        Loop

        ' Lets CRClastCRCwasBlank report whether the CRC cell was empty for this row.
        If actualSheetRowValues.GetValue(1, MainColumnCRCNo) = "" Then
            CRClastCRCwasBlankFlg = True
        End If

        Globals.LastErrorPosition2 = "GetCRCForRow d finished row=" & RowToProcess
        Return CRC

    End Function

    Public Function CRClastCRCwasBlank() As Boolean
        Return CRClastCRCwasBlankFlg
    End Function

    ''' <summary>
    ''' Writes the freshly computed CRC text into the CRC column, so later checks see the row as
    ''' unchanged, then reports the row to multiPost. With no Row given it uses RowCurrent and
    ''' writes only when a CRC column exists.
    ''' </summary>
    Public Sub RowExtractCRCWrite(Optional ByVal Row As Long = 0)
        Dim Ref As String = ""

        If Row > 0 Then
            Globals.excelHelper.ActiveSheetSetCellTextRef(Row, MainColumnCRCNo, GetCRCForRow(Ref, Row))
            Globals.multiPost.import_RowOK(Row)
        Else
            If MainColumnCRCNo > 0 Then Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, MainColumnCRCNo, GetCRCForRow(Ref, RowCurrent))
            Globals.multiPost.import_RowOK(RowCurrent)
        End If

    End Sub

    ''' <summary>
    ''' Finds one group's stored checksum in CRC text of the form GetCRCForRow writes: each piece
    ''' separated by "_" starts with a two-digit group, and the rest is the checksum. Example:
    ''' "_001234_0356789" with group 3 gives 56789. Returns 0 for Nothing or when the group is
    ''' absent.
    ''' </summary>
    Public Function GetCRCforGroupFromAcutalList(ByVal CRClistFromCell As String, ByVal CRCGroup As Long) As Long
        Dim rtnCRC As Long = 0
        If Not IsNothing(CRClistFromCell) Then
            ' should come from excel, then find the appropriate item in list and return
            Dim itm() As String = Globals.Tools.Text.ExtractTextToArray(CRClistFromCell, "_")
            rtnCRC = 0
            For Each itm2 As String In itm
                ' should my _10_23232245 or 5 or 10 ie: _ORDRAMT_
                Dim grp As Long = Globals.ConvertStringToDouble(Microsoft.VisualBasic.Left(itm2, 2))
                If grp = CRCGroup Then
                    rtnCRC = Globals.ConvertStringToDouble(Right(itm2, Len(itm2) - 2))
                    Exit For
                End If

            Next

        End If

        Return rtnCRC

    End Function

    ''' <summary>
    ''' Reports the flag left by the last GetCRCForRow for that group, so GetCRCForRow or
    ''' RowCRCCheck() must run for the row first.
    ''' </summary>
    Public Function RowCRCCheck(ByVal CRCGroup As Long) As Boolean
        Return CRCGroupsListHasChanged(CRCGroup)

    End Function

    ''' <summary>
    ''' Runs GetCRCForRow only when RowCurrent differs from the row last checked, then reports
    ''' whether any group changed.
    ''' </summary>
    Public Function RowCRCCheck() As Boolean
        ' something has changed?
        Dim rtn As Boolean = False

        If RowCurrent <> LastCRC_RowCRCCheck_RowCurrent Then
            Dim dummy As String = GetCRCForRow(LastCRC_ReturnActualCRCcell, RowCurrent)
            LastCRC_RowCRCCheck_RowCurrent = RowCurrent
        End If
        rtn = CRCSomethingHasChanged

        Return rtn

    End Function

    ''' <summary>
    ''' True when the tag was found on the tag row.
    ''' </summary>
    Public Function TagIsUsed(ByVal TagNo As Long) As Boolean
        Dim KeepTag As Boolean = False
        Dim TagObj As zTag = tagDefinitions.GetTagByID(TagNo)

        If TagObj.ExcelColumnNo > 0 Then
            KeepTag = True
        End If


        Return KeepTag
    End Function


    ''' <summary>
    ''' Reads RowCurrent's cell for the tag from ActiveSheetContents; a tag that is not mapped, or
    ''' an empty cell, gives valueIfNotMappedOrEmpty. Other text is converted implicitly to Double,
    ''' which throws on non-numeric text.
    ''' </summary>
    Public Function TagRowImportGetDouble(ByVal tag As zTag, Optional ByVal valueIfNotMappedOrEmpty As Double = 0, Optional ExtractCodeIfNeedBe As Boolean = False) As Double
        Dim vvalue As Double
        Dim obj As zTag = tag
        If obj.ExcelColumnNo > 0 Then
            Dim v2value As String = ActiveSheetContents(RowCurrent, obj.ExcelColumnNo)
            If IsNothing(v2value) Then
                vvalue = valueIfNotMappedOrEmpty
            Else
                ' When requested, the text is first passed to ExtractCodeIfNeedBe.
                If ExtractCodeIfNeedBe Then Globals.Tools.Text.ExtractCodeIfNeedBe(v2value)
                vvalue = v2value
            End If
        Else
            vvalue = valueIfNotMappedOrEmpty
        End If
        obj = Nothing
        Return vvalue
    End Function

    ''' <summary>
    ''' Same rules as TagRowImportGetDouble, but converting to Decimal.
    ''' </summary>
    Public Function TagRowImportGetDecimal(ByVal tag As zTag, Optional ByVal valueIfNotMappedOrEmpty As Decimal = 0, Optional ExtractCodeIfNeedBe As Boolean = False) As Decimal
        Dim vvalue As Decimal
        Dim obj As zTag = tag
        If obj.ExcelColumnNo > 0 Then
            Dim v2value As String = ActiveSheetContents(RowCurrent, obj.ExcelColumnNo)
            If IsNothing(v2value) Then
                vvalue = valueIfNotMappedOrEmpty
            Else
                If ExtractCodeIfNeedBe Then Globals.Tools.Text.ExtractCodeIfNeedBe(v2value)
                vvalue = v2value
            End If
        Else
            vvalue = valueIfNotMappedOrEmpty
        End If
        obj = Nothing
        Return vvalue
    End Function

    ''' <summary>
    ''' A tag that is not mapped returns ""; an empty mapped cell stays Nothing unless
    ''' NullToEmptySttring is True.
    ''' </summary>
    Public Function TagRowImportGetString(ByVal tag As zTag, Optional NullToEmptySttring As Boolean = False, Optional ExtractCodeIfNeedBe As Boolean = False) As String
        Dim vValue As String
        Dim obj As zTag = tag
        If obj.ExcelColumnNo > 0 Then
            vValue = ActiveSheetContents(RowCurrent, obj.ExcelColumnNo)

        Else
            vValue = ""

        End If
        obj = Nothing
        If NullToEmptySttring Then
            If IsNothing(vValue) Then vValue = ""
        End If

        If ExtractCodeIfNeedBe Then Globals.Tools.Text.ExtractCodeIfNeedBe(vValue)

        Return vValue
    End Function

    ''' <summary>
    ''' Looks the tag up by ID and returns the cell as stored in ActiveSheetContents, keeping its
    ''' Object type (for example a Double for a numeric cell), unlike the String overload.
    ''' </summary>
    Public Function TagRowImportGetString(ByVal TagID As Long, Optional NullToEmptySttring As Boolean = False, Optional ExtractCodeIfNeedBe As Boolean = False) As Object
        Dim vValue As Object
        Dim obj As zTag = tagDefinitions.GetTagByID(TagID)
        vValue = ActiveSheetContents(RowCurrent, obj.ExcelColumnNo)
        obj = Nothing
        If NullToEmptySttring Then
            If IsNothing(vValue) Then vValue = ""
        End If

        If ExtractCodeIfNeedBe Then Globals.Tools.Text.ExtractCodeIfNeedBe(vValue)

        Return vValue
    End Function

    ''' <summary>
    ''' Converts the tag's DefaultValue to the type its data type expects, without reading the
    ''' sheet. Yes/No types look only at the first letter, so "Yes" gives 1, -1 or True, and any
    ''' other non-empty text gives 0 or False. An empty default leaves Nothing for those types, as
    ''' do data types not listed.
    ''' </summary>
    Public Function TagRowImportGetDefaultValue(ByVal tag As zTag) As Object
        Dim v1value As Object = Nothing
        Dim v2value As String = ""
        Dim obj As zTag = tag


        Select Case obj.DataTypeID
            Case dataType.tDate, dataType.tDateBlank
                v1value = CDate(obj.DefaultValue)

            Case dataType.tText
                Globals.LastErrorPosition2 = "TagRowImportGetDefaultValue : Get Text value at " & obj.ExcelColumnLetter & RowCurrent & " for " & obj.PostransName
                v1value = obj.DefaultValue

            Case dataType.tYesNo10
                Globals.LastErrorPosition2 = "TagRowImportGetDefaultValue : Get Yes/No 1/0 value at " & obj.ExcelColumnLetter & RowCurrent & " for " & obj.PostransName
                v2value = obj.DefaultValue

                If Len(v2value) > 0 Then
                    If UCase(Microsoft.VisualBasic.Left(v2value, 1)) = "Y" Then
                        v1value = 1
                    Else
                        v1value = 0
                    End If
                End If

            Case dataType.tYesNo_10
                Globals.LastErrorPosition2 = "TagRowImportGetDefaultValue : Get Yes/No -1/0 value at " & obj.ExcelColumnLetter & RowCurrent & " for " & obj.PostransName
                v2value = obj.DefaultValue

                If Len(v2value) > 0 Then
                    If UCase(Microsoft.VisualBasic.Left(v2value, 1)) = "Y" Then
                        v1value = -1
                    Else
                        v1value = 0
                    End If
                End If

            Case dataType.tYesNoTF
                Globals.LastErrorPosition2 = "TagRowImportGetDefaultValue : Get Yes/No T/F value at " & obj.ExcelColumnLetter & RowCurrent & " for " & obj.PostransName

                v2value = obj.DefaultValue

                If Len(v2value) > 0 Then
                    If UCase(Microsoft.VisualBasic.Left(v2value, 1)) = "Y" Then
                        v1value = True

                    Else
                        v1value = False
                    End If
                End If

            Case dataType.tDouble, dataType.tCurrency
                Globals.LastErrorPosition2 = "TagRowImportGetDefaultValue : Get Double/Currency value at " & obj.ExcelColumnLetter & RowCurrent & " for " & obj.PostransName & " = '" & v2value & "'"
                v1value = Globals.ConvertStringToDouble(obj.DefaultValue)

            Case dataType.tInteger
                Globals.LastErrorPosition2 = "TagRowImportGetDefaultValue : Get Integer value at " & obj.ExcelColumnLetter & RowCurrent & " for " & obj.PostransName & " = '" & v2value & "'"
                v1value = CLng(Globals.ConvertStringToDouble(obj.DefaultValue))


        End Select
        obj = Nothing
        ' Cleared so that a later error report does not point at a cell.
        LastCellRefWhichHadConversionError = ""

        Return v1value
    End Function


    ''' <summary>
    ''' Used Tag Row to get valuef rom A1 sheet
    ''' </summary>
    ''' <param name="tag"></param>
    ''' <param name="AddingNewRecord"></param>
    ''' <param name="DoEval"></param>
    ''' <param name="AndWriteBackAnyDefaultValues"></param>
    ''' <returns></returns>
    Public Function TagRowImportGet(ByVal tag As zTag, _
                                    Optional ByVal AddingNewRecord As Boolean = False, _
                                    Optional ByVal DoEval As Boolean = False, _
                                    Optional ByVal AndWriteBackAnyDefaultValues As Boolean = True, _
                                    Optional ByVal DontDoTextLimit As Boolean = False, _
                                    Optional ByVal stripHidden As Boolean = True _
                                    ) As Object

        ' Reads and converts the tag's cell on RowCurrent from ActiveSheetContents according to
        ' its data type, using the default for empty cells. With AddingNewRecord and
        ' AndWriteBackAnyDefaultValues, the default is also written into the sheet. The cell
        ' reference is stored before conversion and cleared only at the end, so an exception
        ' leaves it set for displayAndSendError. The two static counters persist across calls and
        ' across tags.
        Static doEvalCounter As Long = 0
        Static doEvalCounter_Doubles As Long = 0
        Dim v1value As Object = Nothing


        Dim obj As zTag = tag
        ' TagDoNotTrim keeps leading and trailing spaces; otherwise they are removed.
        If obj.TagDoNotTrim Then
            LastCellContentsRead = ActiveSheetContents(RowCurrent, obj.ExcelColumnNo)
        Else
            LastCellContentsRead = Trim(ActiveSheetContents(RowCurrent, obj.ExcelColumnNo))
        End If

        Dim ColLetter As String = Globals.excelHelper.FuncGetColumnLetterFromNumber(obj.ExcelColumnNo)
        LastCellRefWhichHadConversionError = ColLetter & RowCurrent

        ' A leading code is removed by appending "," and passing the text to ExtractCode.
        If obj.RemoveCodeAtStart Then LastCellContentsRead = Globals.Tools.Text.ExtractCode(LastCellContentsRead & ",")

        TagRowImportGet_LastPostransName = obj.PostransName
        TagRowImportGet_LastRef = LastCellRefWhichHadConversionError

        Select Case obj.DataTypeID
            Case dataType.tDate, dataType.tDateBlank
                ' Dates come from the cell's displayed text on the live sheet, not from the cached
                ' value, and are parsed by FuncConvertStringToDate.
                Dim SheetCellText As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(RowCurrent, obj.ExcelColumnNo)
                Globals.LastErrorPosition2 = "RowImportTagGet : Get Date value at " & ColLetter & RowCurrent & " for " & obj.PostransName & " = '" & SheetCellText & "'"
                ' An empty date gives Nothing unless a new record has a default.
                If SheetCellText = "" Then
                    v1value = Nothing
                    If AddingNewRecord Then
                        If obj.DefaultValue <> "" Then
                            v1value = CDate(obj.DefaultValue)
                            If AndWriteBackAnyDefaultValues Then
                                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, obj.ExcelColumnNo, v1value)
                            End If
                        End If
                    End If
                Else
                    Globals.LastErrorPosition2 = "RowImportTagGet : Invalid Date?"
                    v1value = Globals.excelHelper.FuncConvertStringToDate(SheetCellText)
                End If



            Case dataType.tText, dataType.tMemo
                Globals.LastErrorPosition2 = "RowImportTagGet : Get Text value at " & ColLetter & RowCurrent & " for " & obj.PostransName

                ' With DoEval, the counter is incremented up to 6. The seventh such call returns
                ' the fixed text "PostTrans Eval" instead of the cell and resets the counter.
                If DoEval Then
                    If doEvalCounter > 5 Then
                        v1value = "PostTrans Eval"
                        doEvalCounter = 0
                        LastCellRefWhichHadConversionError = ""
                        Return v1value
                    Else
                        doEvalCounter += 1
                    End If
                End If


                Dim tLen As Long = Len(LastCellContentsRead)
                ' Text longer than TextLength is cut and recorded as a warning, e.g. "Name Len >
                ' 30 (42)", and cut text skips StripHidden. DontDoTextLimit keeps the full text.
                If tLen > obj.TextLength And DontDoTextLimit = False Then
                    Globals.LastErrorPosition2 = "RowImportTagGet : Get Text value at " & ColLetter & RowCurrent & " for " & obj.PostransName & " step 2"
                    v1value = Left(LastCellContentsRead, obj.TextLength)
                    If RowWarning.Length > 0 Then RowWarning.Append(", ")
                    RowWarning.Append(obj.PostransName & " Len > " & obj.TextLength & " (" & tLen & ")")
                    RowCurrentHasWarnings = True
                    WarningCount += 1
                Else
                    If stripHidden Then
                        v1value = Globals.Tools.Text.StripHidden(LastCellContentsRead)
                    Else
                        v1value = LastCellContentsRead

                    End If

                End If

                ' For a new record, an empty value takes the default, which may be written back.
                ' For an existing record, the default is used without writing, and only when the
                ' raw cell was empty.
                If AddingNewRecord Then
                    If v1value = "" Then
                        If obj.DefaultValue <> "" Then

                            v1value = obj.DefaultValue
                            If AndWriteBackAnyDefaultValues Then
                                Globals.LastErrorPosition2 = "RowImportTagGet : Get Text value at " & ColLetter & RowCurrent & " for " & obj.PostransName & " step 3"
                                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, obj.ExcelColumnNo, v1value)
                            End If
                        End If
                    End If
                Else
                    If LastCellContentsRead = "" Then
                        If obj.DefaultValue <> "" Then
                            v1value = obj.DefaultValue
                        End If
                    End If


                End If

            Case dataType.tYesNo10
                Globals.LastErrorPosition2 = "RowImportTagGet : Get Yes/No 1/0 value at " & ColLetter & RowCurrent & " for " & obj.PostransName

                ' Any text starting with Y or y gives 1; other non-empty text gives 0.
                If Len(LastCellContentsRead) > 0 Then
                    If UCase(Microsoft.VisualBasic.Left(LastCellContentsRead, 1)) = "Y" Then
                        v1value = 1
                    Else
                        v1value = 0
                    End If
                Else
                    If AddingNewRecord Then
                        If obj.DefaultValue <> "" Then
                            ' The default must be numeric here because CLng converts it. A
                            ' non-zero default writes "YES"; zero writes an empty cell.
                            v1value = CLng(obj.DefaultValue)
                            If AndWriteBackAnyDefaultValues Then
                                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, obj.ExcelColumnNo, IIf(v1value <> 0, "YES", ""))
                            End If
                        Else
                            v1value = 0
                        End If
                    Else
                        v1value = 0
                    End If
                End If


            Case dataType.tYesNo_10
                Globals.LastErrorPosition2 = "RowImportTagGet : Get Yes/No -1/0 value at " & ColLetter & RowCurrent & " for " & obj.PostransName

                If Len(LastCellContentsRead) > 0 Then
                    ' Same rules as the 1/0 type, but "Y" gives -1.
                    If UCase(Microsoft.VisualBasic.Left(LastCellContentsRead, 1)) = "Y" Then
                        v1value = -1
                    Else
                        v1value = 0
                    End If
                Else
                    If AddingNewRecord Then
                        If obj.DefaultValue <> "" Then
                            v1value = CLng(obj.DefaultValue)
                            If AndWriteBackAnyDefaultValues Then
                                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, obj.ExcelColumnNo, IIf(v1value <> 0, "YES", ""))
                            End If
                        Else
                            v1value = 0
                        End If
                    Else
                        v1value = 0
                    End If

                End If

            Case dataType.tYesNoTF
                Globals.LastErrorPosition2 = "RowImportTagGet : Get Yes/No T/F value at " & ColLetter & RowCurrent & " for " & obj.PostransName

                If Len(LastCellContentsRead) > 0 Then
                    If UCase(Microsoft.VisualBasic.Left(LastCellContentsRead, 1)) = "Y" Then
                        v1value = True

                    Else
                        v1value = False
                    End If
                Else
                    If AddingNewRecord Then
                        ' For this type, any non-empty default means True, and "YES" is written.
                        If obj.DefaultValue <> "" Then

                            If AndWriteBackAnyDefaultValues Then
                                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, obj.ExcelColumnNo, "YES")
                            End If
                            v1value = True
                        Else
                            v1value = False
                        End If
                    Else
                        v1value = False
                    End If

                End If

            Case dataType.tDouble, dataType.tCurrency
                Globals.LastErrorPosition2 = "RowImportTagGet : Get Double/Currency value at " & ColLetter & RowCurrent & " for " & obj.PostransName & " = '" & LastCellContentsRead & "'"

                If AddingNewRecord Then
                    ' The default replaces the empty text before conversion, so it is also what
                    ' gets converted below.
                    If LastCellContentsRead = "" Then
                        If obj.DefaultValue <> "" Then
                            LastCellContentsRead = obj.DefaultValue
                            ' The write-back is skipped when the default is -9999; this comparison
                            ' converts the text to a number.
                            If AndWriteBackAnyDefaultValues And LastCellContentsRead <> -9999 Then
                                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, obj.ExcelColumnNo, LastCellContentsRead)
                            End If
                        Else
                        End If

                    End If

                End If

                If DoEval Then
                    ' DoEval shares doEvalCounter_Doubles with the integer case: the seventh such
                    ' call returns 1 instead of the cell.
                    If doEvalCounter_Doubles > 5 Then
                        doEvalCounter_Doubles = 0
                        v1value = 1
                        LastCellRefWhichHadConversionError = ""
                        Return v1value
                    Else
                        doEvalCounter_Doubles += 1
                    End If
                End If

                Dim getDefault As Boolean = False
                ' Still empty here only when no new-record default applied; the tag default is
                ' then used.
                If LastCellContentsRead = "" Then
                    If obj.DefaultValue <> "" Then
                        v1value = Globals.ConvertStringToDouble(obj.DefaultValue)
                        getDefault = True
                    End If

                End If
                If Not getDefault Then
                    v1value = Globals.ConvertStringToDouble(LastCellContentsRead)
                End If

            Case dataType.tInteger
                Globals.LastErrorPosition2 = "RowImportTagGet : Get Integer value at " & ColLetter & RowCurrent & " for " & obj.PostransName & " = '" & LastCellContentsRead & "'"
                If AddingNewRecord Then
                    If LastCellContentsRead = "" Then
                        If obj.DefaultValue <> "" Then
                            LastCellContentsRead = obj.DefaultValue

                            If AndWriteBackAnyDefaultValues And LastCellContentsRead <> -9999 Then
                                Dim CodeReplace As String = LastCellContentsRead
                                ' For tags with a ConID, the text written back goes through
                                ' GetCodeDescriptionIfNeedBe, while the value returned still comes
                                ' from the default itself.
                                If obj.ConID > 0 Then
                                    Dim lookup As New zLookupCommonCode
                                    lookup.GetCodeDescriptionIfNeedBe(CodeReplace, tag)
                                    lookup = Nothing
                                End If

                                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, obj.ExcelColumnNo, CodeReplace)
                            End If

                        Else
                        End If

                    End If

                End If

                If DoEval Then
                    If doEvalCounter_Doubles > 5 Then
                        doEvalCounter_Doubles = 0
                        v1value = 1
                        LastCellRefWhichHadConversionError = ""
                        Return v1value
                    Else
                        doEvalCounter_Doubles += 1
                    End If
                End If
                Dim getDefault As Boolean = False
                If LastCellContentsRead = "" Then
                    If obj.DefaultValue <> "" Then
                        ' The default is converted with CLng directly, so it must be numeric text.
                        v1value = CLng(obj.DefaultValue)
                        getDefault = True
                    End If

                End If
                If Not getDefault Then
                    ' The Double result is rounded by CLng to the nearest whole number, with
                    ' halves going to the even number.
                    v1value = CLng(Globals.ConvertStringToDouble(LastCellContentsRead))
                End If

            ' Other data types return the text as read.
            Case Else
                v1value = LastCellContentsRead
        End Select
        Globals.LastErrorPosition2 = "RowImportTagGet : Get Text value at " & ColLetter & RowCurrent & " for " & obj.PostransName & " finished"

        obj = Nothing
        ' Reaching this point means conversion succeeded, so the cell reference is cleared.
        LastCellRefWhichHadConversionError = ""
        Return v1value
    End Function

    ''' <summary>
    ''' Looks the tag up by ID and reads it with no new-record defaults and with hidden characters
    ''' stripped.
    ''' </summary>
    Public Function TagRowImportGet(ByVal TagID As Long, Optional ByVal DoEval As Boolean = False) As Object

        Dim tmp As Object
        Dim TagObj As zTag = tagDefinitions.GetTagByID(TagID)
        tmp = TagRowImportGet(TagObj, , DoEval, , , True)
        TagObj = Nothing
        Return tmp
    End Function

    ' row write
    Public Function RowExtractTagSet(ByVal tag As zTag, ByVal V As Object, Optional ByVal WritingToExcel As Boolean = False, Optional ByVal OverideColNo As Long = 0) As Object
        ' Writes V into RowCurrent in the tag's column, or in OverideColNo when that is above 0,
        ' formatting it by data type; always returns False. Dates are written as day, abbreviated
        ' month and four-digit year, and heading tags write nothing.
        Dim rtn As Object = False
        Dim obj As zTag = tag
        Dim colNo As Long = obj.ExcelColumnNo
        If OverideColNo > 0 Then colNo = OverideColNo
        Dim str2 As String

        Select Case obj.DataTypeID
            Case dataType.tHeading
                Exit Select

            Case dataType.tDate
                Globals.LastErrorPosition2 = "RowExtractTagSet : Date : " & obj.PostransName & " = " & V
                If V = "" Then
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, "")
                Else
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, Format(CDate(V), "dd MMM yyyy"))
                End If


            Case dataType.tDateBlank
                Globals.LastErrorPosition2 = "RowExtractTagSet : Date : " & obj.PostransName & " = " & V
                ' "00:00:00" or "" leaves the cell empty for this type.
                If V = "00:00:00" Or V = "" Then
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, "")
                Else
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, Format(CDate(V), "dd MMM yyyy"))
                End If

            Case dataType.tDouble
                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, V)

            Case dataType.tYesNo10
                ' Only a first character of "1" writes "YES".
                str2 = UCase(Microsoft.VisualBasic.Left(V, 1))
                If str2 = "1" Then
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, "YES")
                Else
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, "")
                End If

            Case dataType.tYesNo_10
                ' Any first character other than "0", including an empty value, writes "YES"; for
                ' example, "-1" and "1" both do.
                str2 = UCase(Microsoft.VisualBasic.Left(V, 1))
                If str2 <> "0" Then
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, "YES")
                Else
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, "")
                End If

            Case dataType.tYesNoTF
                ' A Boolean True becomes "True" as text, so its first letter "T" writes "YES".
                str2 = UCase(Microsoft.VisualBasic.Left(V, 1))
                If str2 = "T" Then
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, "YES")
                Else
                    Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, "")
                End If

            Case dataType.tInteger
                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, V)

            Case dataType.tText, dataType.tMemo
                ' WritingToExcel writes the value as given, trimmed unless TagDoNotTrim is set,
                ' with no length limit.
                If WritingToExcel Then
                    If obj.TagDoNotTrim Then
                        Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, CStr(V))
                    Else
                        Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, Trim(V))
                    End If
                Else
                    Dim TxtToSave As String
                    TxtToSave = Trim(V)

                    If obj.RemoveCodeAtStart Then
                        ' A leading code is removed using "," before the length check.
                        TxtToSave = Trim(Globals.Tools.Text.ExtractCode(TxtToSave, , ","))
                    End If
                    Dim tLen As Integer = Len(TxtToSave)
                    ' Text longer than TextLength is cut and a warning added, e.g. "Ref Len > 30
                    ' (45)", with WarningCount increased.
                    If tLen > obj.TextLength Then
                        Dim TxtToSaveResized As String
                        TxtToSaveResized = Left(TxtToSave, obj.TextLength)

                        Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, TxtToSaveResized)
                        If RowWarning.Length > 0 Then RowWarning.Append(", ")
                        RowWarning.Append(obj.PostransName & " Len > " & obj.TextLength & " (" & tLen & ")")
                        WarningCount += 1
                    Else
                        Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, TxtToSave)
                    End If
                End If

            Case dataType.tCurrency
                Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, colNo, V)
        End Select
        Return rtn
    End Function

    ''' <summary>
    ''' Returns True when the POSTED cell reads exactly "DELETED". Any other non-empty text is
    ''' cleared through the TagID overload of RowExtractTagSet for TagID 1, the POSTED tag.
    ''' </summary>
    Public Function RowClearPOSTEDifNeedBeAndSelect() As Boolean
        Dim RtnIsDeleting As Boolean = False
        Dim PostedText As String = ActiveSheetContents(RowCurrent, MainColumnPOSTEDNo)
        If PostedText <> "" Then
            If PostedText = "DELETED" Then
                RtnIsDeleting = True
            Else
                Globals.templateStructure.RowExtractTagSet(1, "", True)
            End If
        End If
        Return RtnIsDeleting
    End Function

    Public Function RowGetPostedWarningText() As String
        Return ActiveSheetContents(RowCurrent, MainColumnPOSTEDNo)
    End Function

    Public Function RowGetCRCcolText() As String
        Return ActiveSheetContents(RowCurrent, MainColumnCRCNo)
    End Function

    ''' <summary>
    ''' Returns the first non-empty text among the EOF column and up to four fall-back columns,
    ''' checked in order and skipping any numbered 0. Text in the second column starting with
    ''' "TIP:", in any case, counts as empty, so "Tip: enter a code" there does not extend the data.
    ''' Past the loaded rows the result is "".
    ''' </summary>
    Public Function RowGetEOFText() As String
        Dim String_RowGetEOFText As String

        If RowCurrent <= ActiveSheetContentsTopRow Then
            String_RowGetEOFText = ActiveSheetContents(RowCurrent, MainColumnEOFNo)
            If IsNothing(String_RowGetEOFText) Then String_RowGetEOFText = ""
            If String_RowGetEOFText = "" Then
                If SecondaryColumnEOFNo > 0 Then
                    String_RowGetEOFText = ActiveSheetContents(RowCurrent, SecondaryColumnEOFNo)
                    If IsNothing(String_RowGetEOFText) Then String_RowGetEOFText = ""
                    If UCase(String_RowGetEOFText).StartsWith("TIP:") Then
                        'ignore tips
                        String_RowGetEOFText = ""
                    End If
                    If String_RowGetEOFText = "" Then
                        If ThirdColumnEOFNo > 0 Then
                            String_RowGetEOFText = ActiveSheetContents(RowCurrent, ThirdColumnEOFNo)
                            If IsNothing(String_RowGetEOFText) Then String_RowGetEOFText = ""
                        End If
                        If String_RowGetEOFText = "" Then
                            If ForthColumnEOFNo > 0 Then
                                String_RowGetEOFText = ActiveSheetContents(RowCurrent, ForthColumnEOFNo)
                                If IsNothing(String_RowGetEOFText) Then String_RowGetEOFText = ""
                            End If
                            If String_RowGetEOFText = "" Then
                                If FithColumnEOFNo > 0 Then
                                    String_RowGetEOFText = ActiveSheetContents(RowCurrent, FithColumnEOFNo)
                                    If IsNothing(String_RowGetEOFText) Then String_RowGetEOFText = ""
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Else
            String_RowGetEOFText = ""
        End If

        Return String_RowGetEOFText
    End Function

    ''' <summary>
    ''' A delete-column value starting with Y or X, in any case, marks the row for deletion; rows
    ''' past the loaded data never are.
    ''' </summary>
    Public Function RowGetShouldDelete() As Boolean
        Dim REturnDeleteFlg As Boolean = False

        If RowCurrent <= ActiveSheetContentsTopRow Then
            If MainColumnDeleteNo > 0 Then
                Dim flg As String = UCase(Microsoft.VisualBasic.Left(ActiveSheetContents(RowCurrent, MainColumnDeleteNo), 1))
                If flg = "Y" Or flg = "X" Then
                    REturnDeleteFlg = True

                End If

            End If
        End If

        Return REturnDeleteFlg
    End Function

    ''' <summary>
    ''' Reads the primary key from the cache, or returns "" past the loaded rows.
    ''' </summary>
    Public Function RowGetPrimaryKeyText() As String
        If RowCurrent <= ActiveSheetContentsTopRow Then
            Return ActiveSheetContents(RowCurrent, MainColumPrimaryKeyNo)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Writes V as given, with no type handling, when the tag is mapped. RowCurrent is recorded as
    ''' the last fed-back row even when nothing was written.
    ''' </summary>
    Public Function RowExtractTagSet(ByVal TagID As Long, ByVal V As Object, Optional ByVal ExcludeFromWarning As Boolean = False) As Object
        Dim rtn As Object = False

        Dim tagColNo As Long = tagDefinitions.GetTagColumnByID(TagID)
        If tagColNo > 0 Then
            Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, tagColNo, V)
        End If
        Globals.postFeedBackHelper.SetLastRow(RowCurrent)
        Return rtn
    End Function

    ''' <summary>
    ''' An explicit Warning replaces the accumulated row warnings. With none given, RowWarning is
    ''' written, which may be empty and so clears the cell.
    ''' </summary>
    Public Sub RowExtractWriteWarning(Optional ByVal Warning As String = "")

        If Warning <> "" Then
            Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, MainColumnPOSTEDNo, Warning)
        Else
            Globals.excelHelper.ActiveSheetSetCellTextRef(RowCurrent, MainColumnPOSTEDNo, RowWarning.ToString)
        End If
        Globals.postFeedBackHelper.SetLastRow(RowCurrent)
    End Sub

    Public Function RowWarningsExist() As Boolean
        Dim WarnExist As Boolean = False
        If RowWarning.Length > 0 Then WarnExist = True

        Return WarnExist
    End Function


    ''' <summary>
    ''' Reloads the structure for the active sheet and builds a text report of header-cell tags (for
    ''' transaction layouts) and column tags, ending in a list of "ID,ref," pairs. With
    ''' AndUpdateComments, it instead writes each tag's comment into the sheet and its short name
    ''' into the row above the data, then moves the cursor. Otherwise the report is written to
    ''' tempOutput.txt and opened.
    ''' </summary>
    Public Sub TagsList(Optional ByVal AndUpdateComments As Boolean = False)
        Dim LastA1CellValue As String = Globals.a1SheetSettings.GetTemplateTypeInCellA1()
        If LastA1CellValue = "" Then
            Exit Sub
        End If

        If Globals.templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton) Then
            Dim FileContents As String = "Tag in Cell A1:" & LastA1CellValue & vbCrLf
            Dim ListOfCodes As String = ""
            Dim ListOfCodes2 As String = ""
            Dim ListOfCodes3 As String = ""
            ' Static templates have no header cells, so only column tags are listed for them.
            If Globals.templateStructControl.IsStaticTemplate = False Then

                Globals.templateStructControl.ReadTransHeaderValues()
                FileContents &= vbCrLf & vbCrLf & "Cursor Path:" & Globals.a1SheetSettings.HeaderCursorPath & vbCrLf
                FileContents &= "Cursor Path in Lines:" & Globals.a1SheetSettings.LineCursorPath & vbCrLf

                ' transHeaderMappings.headerCells left in PostransName as key
                FileContents &= vbCrLf & vbCrLf & "Tags in Headers:" & vbCrLf

                ' Header tags are keyed by TagID in headerCells; entries without a cell reference
                ' are skipped.
                For Each Mappings As KeyValuePair(Of Long, zHeaderMappings.headerrTags) In Globals.transHeaderMappings.headerCells
                    Dim Headers As zHeaderMappings.headerrTags = Mappings.Value
                    If Headers.HeaderCellRef <> "" Then

                        Dim TagObj As zTag = Globals.templateStructure.tagDefinitions.GetTagByID(Mappings.Key)
                        If Not IsNothing(TagObj) Then
                            FileContents &= TagObj.TagID & " " & Headers.HeaderCellRef & vbTab & TagObj.PostransName & vbTab
                            ' Example: tag 5 in header cell B3 adds "5,B3," to the list.
                            ListOfCodes &= TagObj.TagID & "," & Headers.HeaderCellRef & ","
                            If Headers.DataTypeID = dataType.tText Then FileContents &= " len:" & TagObj.TextLength
                            If Headers.DontClear Then FileContents &= " DONT CLEAR" ' apply this to the result.
                            If TagObj.LookupAssociated <> "" Then FileContents &= vbCrLf & "            Lookup Ass:" & TagObj.LookupAssociated
                            If TagObj.ConversionList <> "" Then FileContents &= vbCrLf & "            Lookup Conv.:" & TagObj.ConversionList
                            If TagObj.DevNote <> "" Then FileContents &= vbCrLf & "            Dev note:" & TagObj.DevNote
                            FileContents &= vbCrLf
                        End If

                        If AndUpdateComments Then
                            ' thsi bit will:
                            '   1) show which headers have been DONT CLEARED
                            '   2) add comments to headers.
                            Dim sheetCellComment As String = TagObj.GetTagCellComment


                            Dim row As Long = 0, col As Long = 0
                            Globals.excelHelper.FuncGetColRowFromRange(Headers.HeaderCellRef, row, col)
                            Globals.excelHelper.ActiveSheetSetCellCommentRef(row, col, sheetCellComment)
                        End If


                    End If
                Next


            End If


            FileContents &= vbCrLf & vbCrLf & "Tags in columns:" & vbCrLf

            For Each kvp As KeyValuePair(Of Long, zTag) In Globals.templateStructure.tagDefinitions.tagList
                With kvp.Value
                    If .ExcelColumnLetter <> "" Then
                        Dim TagObj As zTag = Globals.templateStructure.tagDefinitions.GetTagByID(kvp.Key)
                        FileContents &= .TagID & " " & .ExcelColumnLetter & vbTab & .PostransName & vbTab
                        ListOfCodes2 &= .TagID & "," & .ExcelColumnLetter & ","
                        If .DataTypeID = dataType.tText Then FileContents &= " len:" & TagObj.TextLength
                        If TagObj.LookupAssociated <> "" Then FileContents &= vbCrLf & "            Lookup Ass:" & TagObj.LookupAssociated
                        If TagObj.ConversionList <> "" Then FileContents &= vbCrLf & "            Lookup Conv.:" & TagObj.ConversionList
                        If TagObj.DevNote <> "" Then FileContents &= vbCrLf & "            Dev note:" & TagObj.DevNote

                        FileContents &= vbCrLf

                        If AndUpdateComments = True Then
                            Dim sheetCellComment As String = .GetTagCellComment
                            Globals.excelHelper.ActiveSheetSetCellCommentRef(Globals.templateStructure.PostTrans_TagRow, .ExcelColumnNo, sheetCellComment)
                            ' The short name goes in the row just above the first data row, e.g.
                            ' row 29 when data starts at row 30.
                            Globals.excelHelper.ActiveSheetSetCellTextRef(Globals.templateStructure.PostTrans_DataStartRow - 1, .ExcelColumnNo, .ShortName)
                        End If

                    End If
                End With

            Next

            ' When both lists exist, they are labelled as header and line sections. Otherwise
            ' whichever list is non-empty, or an empty one, follows "=".
            If ListOfCodes <> "" And ListOfCodes2 <> "" Then
                FileContents &= vbCrLf & "List of IDs:" & vbCrLf & "=In Header Section (top part)," & ListOfCodes & "In Line Section (rows lower section)," & ListOfCodes2
            Else
                If ListOfCodes <> "" Then
                    FileContents &= vbCrLf & "List of IDs:" & vbCrLf & "=" & ListOfCodes
                Else
                    FileContents &= vbCrLf & "List of IDs:" & vbCrLf & "=" & ListOfCodes2
                End If

            End If

            If AndUpdateComments Then
                MoveCursorToFirstCell(True)
            Else
                Dim filename As String = Globals.settings.LocalWokingDirectory & "\tempOutput.txt"
                Globals.Tools.file.WriteTextToFile(filename, FileContents)
                Globals.Tools.file.OpenDocument(filename)
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each entry in AExamplesProcess.xml that has a file name, opens that workbook from the
    ''' examples network directory unless it is already open, selects the named sheet and refreshes
    ''' its tag comments. A missing file is reported, and any exception for one file is swallowed so
    ''' the remaining files still run.
    ''' </summary>
    Public Sub TagsUpdateAllExamples()
        Dim LoadXML As String = Globals.settings.LocalTagsDirectory & "\AExamplesProcess.xml"
        Dim XMLTable As String = "zzzExportExamplesProcess"
        Dim structID As Long = 0
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(LoadXML)
        Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & XMLTable)

        For Each node As XmlNode In nodes
            Dim ExamplesTitle As String = node.SelectSingleNode("Title").InnerText
            Dim FilePath As String = node.SelectSingleNode("Filename").InnerText
            Dim SheetTabNo As String = node.SelectSingleNode("Sheet").InnerText

            If FilePath <> "" Then

                Try

                    FilePath = Globals.settings.NetWorkDirectory_Examples & "\" & FilePath
                    If My.Computer.FileSystem.FileExists(FilePath) Then

                        ' If the workbook was not open, it is opened and then selected with a
                        ' second call.
                        If Not Globals.excelHelper.WorkBookIsOpenAlreadyAndSelect(FilePath) Then
                            Globals.excelHelper.WorkBookOpenExisting(FilePath)
                            Globals.excelHelper.WorkBookIsOpenAlreadyAndSelect(FilePath)
                        End If


                        Globals.excelHelper.WorkbookSelectSheet(SheetTabNo)

                        TagsList(True)
                    Else
                        MsgBox("Cannot find " & FilePath & " to open", vbCritical + vbOKOnly, Globals.ApplicationName)
                    End If

                Catch ex As Exception


                End Try

            End If

        Next


    End Sub

    ''' <summary>
    ''' Asks first, then refreshes the tag comments on the active sheet only.
    ''' </summary>
    Public Sub TagsUpdate()
        If MsgBox("This will update the tag comments in current sheet.  Continue?", vbYesNo + vbQuestion, Globals.ApplicationName) = MsgBoxResult.Yes Then


            TagsList(True)
        End If

    End Sub

    Public Sub TagsUpdateWorkbook()
        If MsgBox("This will update the tag comments in current Workbook.  Continue?", vbYesNo + vbQuestion, Globals.ApplicationName) = MsgBoxResult.Yes Then

            Try

                Dim nn As Integer
                Dim xlSheets As Excel.Sheets

                xlSheets = Globals.excelHelper.ExcelApp.ActiveWorkbook.Worksheets
                For nn = 1 To xlSheets.Count

                    ' TagsList works on the active sheet, so each sheet is activated in turn. An
                    ' error skips the remaining sheets and is shown instead of "Done!".
                    xlSheets(nn).Activate()

                    TagsList(True)
                Next

                Marshal.ReleaseComObject(xlSheets)

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, Globals.ApplicationName)
                Exit Sub
            Finally
                ' DisplayAlerts is set back to True whether the loop finishes or fails.
                Globals.excelHelper.ExcelApp.DisplayAlerts = True
            End Try

            MsgBox("Done!")
        End If

    End Sub
    ''' <summary>
    ''' Tab names and product-code override taken from the matched template-type node.
    ''' </summary>
    Public Tab1 As String
    Public Tab2 As String
    Public Tab3 As String
    Public Tab4 As String
    Public overideProductCode As String
    ''' <summary>
    ''' Sort columns taken from tag-row options during ReadTagLineFromRow; 0 means unused.
    ''' </summary>
    Public sortByCol1 As Long = 0
    Public sortByCol2 As Long = 0
    Public sortByCol3 As Long = 0
    ''' <summary>
    ''' Sorts the data rows ascending by up to three sheet columns, then reloads the structure
    ''' through LoadStructure. Only the combinations col1, col1+2 and col1+2+3 sort anything; any
    ''' other combination does nothing, and unused keys are passed as "".
    ''' </summary>
    Public Sub sortSheetBeforeImport()
        Dim RangeToSort As String = ""
        If sortByCol1 > 0 And sortByCol2 = 0 And sortByCol3 = 0 Then
            Globals.setLastPos("sortSheetBeforeImport:Column 1=" & sortByCol1, "X")
            RangeToSort = "A" & Globals.templateStructure.PostTrans_DataStartRow & ":" & Globals.excelHelper.ActiveSheetGetLastCol(True) & Globals.excelHelper.ActiveSheetGetLastRow()
            Globals.excelHelper.ActiveSheetSortRange(RangeToSort,
                                                    Globals.excelHelper.FuncGetColumnLetterFromNumber(sortByCol1) & Globals.templateStructure.PostTrans_DataStartRow, zExcel.xlSortOrder.xlAscending,
                                                     "", zExcel.xlSortOrder.xlAscending,
                                                     "", zExcel.xlSortOrder.xlAscending
                                                     )

            Globals.templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton)
            Exit Sub
        End If
        If sortByCol1 > 0 And sortByCol2 > 0 And sortByCol3 = 0 Then
            Globals.setLastPos("sortSheetBeforeImport:Column 1=" & sortByCol1 & " 2=" & sortByCol2, "X")
            RangeToSort = "A" & Globals.templateStructure.PostTrans_DataStartRow & ":" & Globals.excelHelper.ActiveSheetGetLastCol(True) & Globals.excelHelper.ActiveSheetGetLastRow()
            Globals.excelHelper.ActiveSheetSortRange(RangeToSort,
                                                     Globals.excelHelper.FuncGetColumnLetterFromNumber(sortByCol1) & Globals.templateStructure.PostTrans_DataStartRow, zExcel.xlSortOrder.xlAscending,
                                                     Globals.excelHelper.FuncGetColumnLetterFromNumber(sortByCol2) & Globals.templateStructure.PostTrans_DataStartRow, zExcel.xlSortOrder.xlAscending,
                                                     "", zExcel.xlSortOrder.xlAscending
                                                     )

            Globals.templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton)
            Exit Sub
        End If
        If sortByCol1 > 0 And sortByCol2 > 0 And sortByCol3 > 0 Then
            Globals.setLastPos("sortSheetBeforeImport:Column 1=" & sortByCol1 & " 2=" & sortByCol2 & " 3=" & sortByCol3, "X")

            RangeToSort = "A" & Globals.templateStructure.PostTrans_DataStartRow & ":" & Globals.excelHelper.ActiveSheetGetLastCol(True) & Globals.excelHelper.ActiveSheetGetLastRow()
            Globals.excelHelper.ActiveSheetSortRange(RangeToSort,
                                                     Globals.excelHelper.FuncGetColumnLetterFromNumber(sortByCol1) & Globals.templateStructure.PostTrans_DataStartRow, zExcel.xlSortOrder.xlAscending,
                                                     Globals.excelHelper.FuncGetColumnLetterFromNumber(sortByCol2) & Globals.templateStructure.PostTrans_DataStartRow, zExcel.xlSortOrder.xlAscending,
                                                     Globals.excelHelper.FuncGetColumnLetterFromNumber(sortByCol3) & Globals.templateStructure.PostTrans_DataStartRow, zExcel.xlSortOrder.xlAscending
                                       )

            Globals.templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton)
        End If

    End Sub

End Class
