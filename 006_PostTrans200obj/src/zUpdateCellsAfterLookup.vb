''' <summary>
''' Collects and runs commands that arrive as a command name plus up to four string arguments. It
''' also buffers cell writes so they can be applied to the active Excel sheet in one pass. doMessage
''' dispatches each command: opening workbooks and sheets, showing windows, posting, printing or
''' drilling into ledgers after a click on a line or header tag, and moving tags after a drag.
''' AddCellToWriteTo and SetFocusAfterUpdate fill the shared queue and focus cell ahead of time. A
''' later "PASTE" (or "AndFillInOtherHeaderValues") drains the queue through ProcessList, and reset
''' then empties the queue and zeroes the focus cell.
''' </summary>
Public Class zUpdateCellsAfterLookup
    ''' <summary>
    ''' Pending cell writes in arrival order; AddCellToWriteTo adds to it and ProcessList writes it
    ''' out and clears it.
    ''' </summary>
    Private writeList As New Queue
    ''' <summary>
    ''' Row to select after the next PASTE; 0 means no focus cell has been set since the last reset.
    ''' </summary>
    Dim setFocusRow As Long = 0
    Dim setFocusCol As Long = 0
    Sub doMessage(ByVal Command As String, Optional ByVal Data1 As String = "", Optional ByVal Data2 As String = "",
                  Optional ByVal Data3 As String = "",
                  Optional ByVal Data4 As String = "")

        ' Set before the Try, so every command, including one that fails early, runs with the flag
        ' already raised.
        SetInhibitEvent(True)
        Try
            Dim r As Long
            Dim c As Long
            excelHelper.ActiveGetCellAddressRef(r, c)

            LastErrorPosition = "zUpdateCellsAfterLookup:doMessage step 10 " & Command

            Select Case Command
                ' Data3 and Data4 go through CLng, so a non-numeric value throws here and is
                ' reported by the outer handler.
                Case "EXTRACTLINE"
                    Dim l As New SageLine200extractLine
                    l.processLookUpWholeLineViaTimer(Data1, Data2, CLng(Data3), CLng(Data4))
                    l = Nothing
                Case "ShowNewTemplates"
                    windowManager.showfrmNoTagsInCellA1()
                Case "ShowTags"
                    windowManager.showTagsWindows(True)
                Case "ShowFileImportButton"
                    windowManager.showFileImportButton(True)
                Case "HideFileImportButton"
                    windowManager.showFileImportButton(False)
                Case "POST"
                    windowManager.CommandPostTransaction()

                Case "PASTE"
                    ' The focus cell must be copied before ProcessList, because ProcessList ends
                    ' in reset, which zeroes both fields.
                    Dim focusRow As Long = setFocusRow
                    Dim focusCol As Long = setFocusCol
                    ProcessList()
                    ' A zero row means SetFocusAfterUpdate was not called since the last reset, so
                    ' the selection is left where it is.
                    If focusRow > 0 Then
                        excelHelper.ActiveSheetSelectCellRef(focusRow, focusCol)
                    End If
                Case "AndFillInOtherHeaderValues"
                    'PASTE REQUESTED FROM THE SAGE LINE 200
                    accLookup.AndFillInOtherHeaderValues(Data2, Data1)
                    updateCellsAfterLookup.ProcessList()
                Case "ActivateSheet"
                    'sheet has opened so now read all the structure
                    excelHelper.WorkBookIsOpenAlreadyAndSelect(Data1)
                    ' The tab activation goes back through the message channel, so it arrives
                    ' later as its own command instead of running inside this call.
                    message.sendCommand("ActivatePostTransTab", "", "", "", "") '2'20 do a little later.
                Case "ActivatePostTransTab"

                    windowManager.ActivatePostTransTab()

                Case "OpenExample"
                    Dim sheetname As String = Data1
                    Dim tabName As String = Data2
                    ' Data1 is taken as a file name relative to the examples directory, e.g.
                    ' "Sales.xlsx" becomes NetWorkDirectory_Examples & "\Sales.xlsx".
                    Dim fn As String = settings.NetWorkDirectory_Examples & "\" & sheetname
                    Try
                        ' WorkBookIsOpenAlreadyAndSelect selects the workbook if it is already
                        ' open. Only when it is not open is the file opened and the check run
                        ' again to make it active.
                        If My.Computer.FileSystem.FileExists(fn) Then
                            If Not excelHelper.WorkBookIsOpenAlreadyAndSelect(fn) Then
                                excelHelper.WorkBookOpenExisting(fn, True)
                                excelHelper.WorkBookIsOpenAlreadyAndSelect(fn) 'makes active
                            End If
                        Else
                            ' The path is put on the clipboard so the user can paste it and see
                            ' where the lookup went.
                            My.Computer.Clipboard.SetText(fn)
                            MsgBox("Cannot find " & fn & " to open.  Filename on clipboard.", MsgBoxStyle.Critical, ApplicationName)
                        End If
                    Catch ex As Exception
                        My.Computer.Clipboard.SetText(fn)
                        MsgBox("Cannot open " & fn & " in Excel.  Filename on clipboard.", MsgBoxStyle.Critical, ApplicationName)
                    End Try
                    ' The sheet selection runs even when the open failed, so the user can see both
                    ' error messages.
                    Try
                        excelHelper.WorkbookSelectSheet(tabName)
                    Catch ex As Exception
                        MsgBox("Cannot select sheet '" & tabName & "' in Excel", MsgBoxStyle.Critical, ApplicationName)
                    End Try
                    ' Both steps run whether or not the open or the sheet selection worked.
                    windowManager.ActivatePostTransTab()
                    templateStructControl.scanForHelpWebPage(True)
                Case "OpenSheet"
                    Dim sheetname As String = Data1
                    Dim tabName As String = Data2
                    ' Unlike OpenExample, Data1 is used as the full path with no directory prefix,
                    ' and nothing goes to the clipboard.
                    Dim fn As String = sheetname
                    Try
                        If My.Computer.FileSystem.FileExists(fn) Then
                            If Not excelHelper.WorkBookIsOpenAlreadyAndSelect(fn) Then
                                excelHelper.WorkBookOpenExisting(fn, True)
                                excelHelper.WorkBookIsOpenAlreadyAndSelect(fn) 'makes active
                            End If
                        Else
                            MsgBox("Cannot find " & fn & " to open", MsgBoxStyle.Critical, ApplicationName)
                        End If
                    Catch ex As Exception
                        MsgBox("Cannot open " & fn & " in Excel", MsgBoxStyle.Critical, ApplicationName)
                    End Try
                    ' With an empty tab name, neither the sheet nor the PostTrans tab is selected;
                    ' the workbook open is the only effect.
                    If tabName <> "" Then
                        Try
                            excelHelper.WorkbookSelectSheet(tabName)
                        Catch ex As Exception
                            MsgBox("Cannot select sheet '" & tabName & "' in Excel", MsgBoxStyle.Critical, ApplicationName)
                        End Try
                        windowManager.ActivatePostTransTab()
                    End If
                ' These two commands are matched so they fall through without doing anything.
                Case "CUSTLIST"
                Case "SUPPLIST"

                Case "PostNextSheet"
                    ' Data1 names the sheet to select; Data2 is used only in the error text. The
                    ' posting runs only if the selection did not throw.
                    If registration.isProVersion("Process next sheet", True) Then
                        Try
                            excelHelper.WorkbookSelectSheet(Data1)
                            windowManager.CommandPostTransaction()
                        Catch ex As Exception
                            MsgBox("Error:PostNextSheet Selecting Sheet '" & Data1 & "' according to cell " & Data2)
                        End Try
                    Else
                        MsgBox("You need the PRO version to Process next sheet.", MsgBoxStyle.Information, ApplicationName)
                    End If

                ' Only selects the sheet; no posting follows.
                Case "SwNextSheet"
                    If registration.isProVersion("Switch next sheet", True) Then
                        Try
                            excelHelper.WorkbookSelectSheet(Data1)
                        Catch ex As Exception
                            MsgBox("Error:SwNextSheet Selecting Sheet '" & Data1 & "' according to cell " & Data2)
                        End Try
                    Else
                        MsgBox("You need the PRO version to Process next sheet.", MsgBoxStyle.Information, ApplicationName)
                    End If
                    ' DoubleClickEvent happens on single click since we want to avoid the double click event being done when the user
                    ' is just single clicking to change the value in the cell.
                    ' we cannot just wait for the single click event because the single click in most cases does not give us the row
                    ' that was clicked on
                Case "DOUBLEONLINE", "DOUBLEONHEADERTAG"
                    'double click event
                    'data1 has the row no
                    'data2 has the column number
                    'data3 has the contents of cell of tag
                    'data4 has the condition for action when double clicked

                    '12'07'19
                    'doubleClickEventHappened will lead to:
                    '   DOUBLEONLINE%%row|col|x
                    '   DOUBLEONHEADERTAG%%row|col|x
                    'x=the value of the cell.
                    Data1 = Data1 & "|"

                    ' Data1 arrives as "row|col|tag|condition", and the trailing "|" added above
                    ' gives the last field a delimiter. The four identical calls return successive
                    ' fields, so each call takes the leading field off Data1. Example:
                    ' "12|4|THAccCode|x|" gives row 12, col 4, tag "THAccCode", condition "x".
                    Dim row As Long = ConvertStringToDouble(Tools.Text.ExtractCode(Data1, True, "|"))
                    Dim col As Long = ConvertStringToDouble(Tools.Text.ExtractCode(Data1, True, "|"))
                    Dim tagContents As String = Tools.Text.ExtractCode(Data1, True, "|")
                    Dim condition As String = Tools.Text.ExtractCode(Data1, True, "|")

                    Dim dONLINE As Boolean = False
                    Dim dONHTAG As Boolean = False
                    ' A click at or below the first data row counts as a line click, whatever the
                    ' column.
                    If row >= templateStructure.PostTrans_DataStartRow Then dONLINE = True
                    ' InStr does a case-insensitive substring test, so a fragment such as "AcBal"
                    ' also matches. The empty check is needed because InStr returns a position for
                    ' an empty search string. The later Select Case needs an exact name, so a
                    ' fragment leads to the connect and load work but to no action.
                    If InStr("AcBalance^,AcAvCredit^,AcOutOvr30Days^,AcCreditLimit^,AcOutDaysTxt^,THAftWriteRef,THAccCode,THAccCode^", tagContents, CompareMethod.Text) > 0 And tagContents <> "" Then dONHTAG = True '04' 11 '21 added caret to headertag list

                    If dONLINE Or dONHTAG Then
                        ' Company code 0 is used for the connection; if connecting fails, the
                        ' click has no effect and no message is shown.
                        Dim accnum As String = templateStructControl.GetMultiCompanyCode(0)
                        If templateStructControl.connectToAccountsIfNeedBe(accnum, False) Then

                            ' The structure and the header values above the tag line are reloaded
                            ' before the header object is built, so it works from the sheet as it
                            ' is now.
                            templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton)
                            templateStructControl.ReadTransHeaderStructureAboveTagLineWithValues()

                            Dim trans As New Sage200ImportTransHeader
                            Dim exists As Boolean = False
                            Dim oldacc As String = ""
                            Dim oldtype As String = ""
                            ' The result is kept in ok, and the ledger drill-down further down
                            ' runs only when it is False.
                            Dim ok As Boolean = trans.GetAccountAndTransTypeIfNeedBe(exists, oldtype, oldacc, row, False, "", True, True)

                            Dim line As New Sage200Import_Trans
                            Dim issued As Boolean = False
                            ' The line object shares the header, and its print calls below work
                            ' against that header.
                            line.ImportTransHeader = trans
                            If dONLINE Then

                                ' When no tag is defined at the clicked column, the Select runs on
                                ' "" and matches no case.
                                Dim dTag As zTag = templateStructure.tagDefinitions.GetTagByColumnNumber(col)
                                Select Case UCase(If(dTag Is Nothing, "", dTag.PostransName))
                                    Case "TLPOSTED"

                                        ' The last ";"-separated word of the condition is taken,
                                        ' then cut with ExtractCode on "_". The first two
                                        ' characters of the result pick the document type, and the
                                        ' whole result is passed as the number. Example: "SO1234"
                                        ' prints with code 3 under the title "Sales Order SO1234".
                                        Dim t As String = Tools.Text.ExtractLastWord(condition, ";", 0)
                                        t = Tools.Text.ExtractCode(t, False, "_")
                                        If Len(t) >= 3 Then 'like Syy_ 'so at least _0
                                            Dim tono As String = t

                                            If registration.isProVersion("Print Transaction", True) Then
                                                Select Case Left(t, 2)
                                                    Case "SQ"
                                                        line.print(1, tono, "Sales Quote " & tono, issued, True)
                                                    Case "SP" : line.print(2, tono, "Sales ProForma " & tono, issued, True)
                                                    Case "SO" : line.print(3, tono, "Sales Order " & tono, issued, True)
                                                    ' Both invoices and credits are printed only when A1
                                                    ' sheet setting 59 reads as True. Otherwise nothing
                                                    ' is printed and no message is shown.
                                                    Case "SI" : Dim ssi As Boolean = a1SheetSettings.GetSettingA1(59, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                                        If ssi Then line.print(4, tono, "Sales Invoice " & tono, issued, True)
                                                    Case "SC" : Dim ssc As Boolean = a1SheetSettings.GetSettingA1(59, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                                        If ssc Then line.print(5, tono, "Sales Credit " & tono, issued, True)
                                                    Case "PO" : line.print(6, tono, "Purchase Order " & tono, issued, True)
                                                    Case Else
                                                        MsgBox("Transaction type not supported '" & Left(t, 2) & "'", MsgBoxStyle.Critical, ApplicationName)
                                                End Select
                                            Else
                                            End If
                                        End If


                                    Case "TLSTOCK"
                                        ' The last ";"-separated word of the condition is passed
                                        ' straight to the stock-level window.
                                        Dim t As String = Tools.Text.ExtractLastWord(condition, ";", 0)
                                        acc.curDB.stock.showStockLevels(t)
                                    Case "TLBIN"
                                        'values for stock code and wharehouse code
                                        Dim sl As New SageLine200Lookup
                                        ' Both values come from the clicked row: column 6, and
                                        ' column 5, or column 30 when the current A1 cell reads
                                        ' "SAGE200TRANSADJ" in any case.
                                        Dim stockitem As String = sl.GetValueStrFromOtherCol(row, 6, True) 'we know row
                                        Dim iWarehouseCol As Integer = 5
                                        If UCase(templateStructControl.GetCurrentAlCell()) = "SAGE200TRANSADJ" Then iWarehouseCol = 30
                                        Dim warehouse As String = sl.GetValueStrFromOtherCol(row, iWarehouseCol, True)  'needs updating
                                        ' If the stock record is not found, the bins search is not
                                        ' opened and nothing is shown.
                                        If acc.curDB.stock.GetRecord(stockitem, False) Then
                                            Dim item As Sage.Accounting.Stock.StockItem = acc.curDB.stock.rec
                                            Dim sbins As SageLine200stockLocBins.SageLine200wareBins = Nothing
                                            sbins = acc.curDB.stock.StockLocBins.SearchForTyedSoFar(False, " ", "Bins - " & stockitem & " " & warehouse, True, warehouse)
                                            item = Nothing
                                        End If
                                    Case "TLBATSERIAL"
                                        'values for stock code and wharehouse code
                                        Dim sl As New SageLine200Lookup
                                        Dim stockitem As String = sl.GetValueStrFromOtherCol(row, 6, True) 'we know row
                                        Dim iWarehouseCol As Integer = 5
                                        If UCase(templateStructControl.GetCurrentAlCell()) = "SAGE200TRANSADJ" Then iWarehouseCol = 30
                                        Dim warehouse As String = sl.GetValueStrFromOtherCol(row, iWarehouseCol, True)  'needs updating
                                        ' Same column rules as the bins case; the batch and serial
                                        ' search opens only when the stock record is found.
                                        If acc.curDB.stock.GetRecord(stockitem, False) Then
                                            Dim item As Sage.Accounting.Stock.StockItem = acc.curDB.stock.rec
                                            Dim batchRec As String = ""
                                            Dim serRec As String = ""
                                            acc.curDB.stock.TraceableItems.SearchForTyedSoFar_Batch(" ", "Batches - " & stockitem, stockitem, "", "", batchRec, serRec, True)
                                            item = Nothing
                                        End If
                                End Select

                            End If
                            If dONHTAG Then

                                ' These matches are exact and case-sensitive, unlike the InStr
                                ' test that let the click through.
                                Select Case tagContents
                                    Case "THAftWriteRef"
                                        Dim t As String = condition
                                        If Len(condition) >= 3 Then 'like Syy_ 'so at least _0
                                            ' Here the number drops the two-letter prefix for the
                                            ' title only; the full text still goes to print.
                                            ' Example: "SO123" gives print(3, "SO123", "Sales
                                            ' Order 123").
                                            Dim tono As String = Right(t, Len(t) - 2)
                                            If registration.isProVersion("Print Transaction", True) Then
                                                '16'08'19 print transaction should look and print heading now as well - ie use same logic as line cell
                                                Select Case Left(t, 2)
                                                    Case "SQ" : line.print(1, t, "Sales Quote " & tono, issued, True)
                                                    Case "SP" : line.print(2, t, "Sales ProForma " & tono, issued, True)
                                                    Case "SO" : line.print(3, t, "Sales Order " & tono, issued, True)
                                                    Case "PO" : line.print(6, t, "Purchase Order " & tono, issued, True)
                                                    Case Else
                                                        MsgBox("Transaction type not supported '" & Left(t, 2) & "'", MsgBoxStyle.Critical, ApplicationName)
                                                End Select
                                            Else
                                            End If
                                        End If
                                    ' The ledger opens only when the lookup above returned False.
                                    ' IsCustomer chooses between the customer and supplier
                                    ' ledgers, and a condition of "#INVALID" shows a message
                                    ' instead.
                                    Case "AcBalance^", "AcAvCredit^", "AcOutOvr30Days^", "AcCreditLimit^", "AcOutDaysTxt^", "THAccCode", "THAccCode^"

                                        If ok = False Then
                                            If trans.SalePurchTrans.header.IsCustomer Then
                                                If registration.isProVersion("Customer Ledger Drill Down", True) Then
                                                    If condition = "#INVALID" Then
                                                        MsgBox("Invalid Account", MsgBoxStyle.Critical, ApplicationName)
                                                    Else
                                                        acc.curDB.custsuppLookup.showLedger(trans.THAccCode, True)
                                                    End If
                                                Else
                                                    MsgBox("You need the PRO version to drill down to ledger.", MsgBoxStyle.Information, ApplicationName)
                                                End If
                                            Else
                                                If registration.isProVersion("Supplier Ledger Drill Down", True) Then
                                                    If condition = "#INVALID" Then
                                                        MsgBox("Invalid Account", MsgBoxStyle.Critical, ApplicationName)
                                                    Else
                                                        acc.curDB.custsuppLookup.showLedger(trans.THAccCode, False)
                                                    End If
                                                Else
                                                    MsgBox("You need the PRO version to drill down to ledger.", MsgBoxStyle.Information, ApplicationName)
                                                End If
                                            End If
                                        End If

                                End Select
                            End If

                            ' Both objects are released on every path that reached the connection,
                            ' whatever action ran.
                            line = Nothing
                            trans = Nothing
                        End If
                    End If
                Case "DRAGTAG"
                    'doDragDrop(dir, row, col,  lc, lr) as numbers
                    Data1 = Data1 & "|"
                    ' The fields are read in the order direction, last row, last column, row,
                    ' column. They are passed to doDragDrop in that same order.
                    Dim Dir As Long = ConvertStringToDouble(Tools.Text.ExtractCode(Data1, True, "|"))
                    Dim LastRow As Long = ConvertStringToDouble(Tools.Text.ExtractCode(Data1, True, "|"))
                    Dim lastcol As Long = ConvertStringToDouble(Tools.Text.ExtractCode(Data1, True, "|"))
                    Dim row As Long = ConvertStringToDouble(Tools.Text.ExtractCode(Data1, True, "|"))
                    Dim col As Long = ConvertStringToDouble(Tools.Text.ExtractCode(Data1, True, "|"))
                    doDragDrop(Dir, LastRow, lastcol, row, col)

            End Select
        Catch ex As Exception
            templateStructure.displayAndSendError(ex, "DoMESSAGE", Err.Number)
        End Try
        LastErrorPosition = "zUpdateCellsAfterLookup:doMessage step DONE " & Command
    End Sub

    ''' <summary>
    ''' Moves a tag from its source cell (LastRow, lastCol) to the drop cell (row, col). Dir 1 takes
    ''' the tag from the tag row by column; any other Dir looks it up in the header mappings. If no
    ''' tag is found, nothing changes. Once a tag is found, the structure is reloaded even when the
    ''' move is refused.
    ''' </summary>
    Public Sub doDragDrop(ByVal Dir As Long, ByVal LastRow As Long, ByVal lastCol As Long,
                          ByVal row As Long, ByVal col As Long)
        Debug.Print(Dir & " " & lastCol & "," & LastRow & "->" & col & "," & row)
        If Dir = 1 Then
            'get from tagslist column col
            Dim dTag As zTag = templateStructure.tagDefinitions.GetTagByColumnNumber(lastCol)
            If Not IsNothing(dTag) Then
                '27'08'19 without the following it comes back with just the column LAG 30 Giving tag 43 which clears the tag list - bug in tagDefinitions.GetTagByColumnNumber() - so not just for LAG
                Debug.Print(dTag.PostransName & " " & lastCol & "," & LastRow & "->" & col & "," & row)

                ' A tag that is not a header tag is refused with a message and the sheet is left
                ' unchanged.
                If dTag.HeaderTab = False Then
                    MsgBox("Tag " & dTag.PostransName & " can only be used in row " & templateStructure.PostTrans_TagRow & " if placed here it will be ignored.", MsgBoxStyle.Information, ApplicationName)
                Else
                    'remove tag text from lastrow lastcol    text from lastrow lastcol 2 (if not header tag)
                    Dim t As String = excelHelper.ActiveSheetGetCellTextByRef(LastRow + 1, lastCol)
                    ' The short name one row below the source is cleared only if it still holds
                    ' this tag's short name, so user text there is kept.
                    If t = dTag.ShortName Then excelHelper.ActiveSheetSetCellTextRef(LastRow + 1, lastCol, "")
                    'paste dTag.postranName in row cell activecell.row activecell.col
                    excelHelper.ActiveSheetSetCellTextRef(row, col, "")
                    ' A label is added only when there is a column to the left and that cell is
                    ' empty. Example: a drop at col 4, row 10 writes "Name:" into C10, aligned
                    ' right and bottom and set to bold.
                    If col > 1 Then
                        Dim t2 As String = excelHelper.ActiveSheetGetCellTextByRef(row, col - 1)
                        If t2 = "" Then

                            excelHelper.ActiveSheetSetCellTextRef(row, col - 1, dTag.ShortName & ":")  'add short name to the left of cell dropped into
                            Dim cellrc As String = excelHelper.FuncGetColumnLetterFromNumber(col - 1) & row
                            excelHelper.ActiveSheetSetCellJustification(cellrc, zExcel.justificationType.xlRight, zExcel.justificationType.xlBottom)
                            excelHelper.ActiveSheetCellBold(cellrc, True)
                        End If
                    End If
                End If
                templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton)
            End If
        Else
            '2 is dragging to a header area tag from the tags at the top
            Dim dTag As zTag = transHeaderMappings.findTagByRC(LastRow, lastCol)
            If Not IsNothing(dTag) Then
                Debug.Print(dTag.PostransName & " " & lastCol & "," & LastRow & "->" & col & "," & row)

                ' Tags that are not header tags, or that are header-only, are refused in this
                ' direction.
                If dTag.HeaderTab = False Or dTag.HeaderOnly Then 'at present the only calc tag that can ge in the header is TLPOSTED ( used for thaftwriteref - the new type of trans ref
                    MsgBox("Tag " & dTag.PostransName & " can only be used in header section of PostTrans. (Above row " & templateStructure.PostTrans_TagRow & ")", MsgBoxStyle.Information, ApplicationName)
                Else
                    excelHelper.ActiveSheetSetCellTextRef(row, col, dTag.PostransName)  'put tag in here
                    ' The short name is written one row below the tag. The Dir 1 branch later
                    ' compares this cell when the tag is moved again.
                    excelHelper.ActiveSheetSetCellTextRef(row + 1, col, dTag.ShortName) 'put shortname below to allow for movements

                    ' The old label left of the source is cleared only if it still reads exactly
                    ' ShortName followed by ":".
                    If lastCol > 1 Then
                        Dim t As String = excelHelper.ActiveSheetGetCellTextByRef(LastRow, lastCol - 1)
                        If t = dTag.ShortName & ":" Then
                            'clear the short name from where it is in lastrow, lastcol-1
                            excelHelper.ActiveSheetSetCellTextRef(LastRow, lastCol - 1, "")
                        End If
                    End If
                End If
                templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the PASTE command reads these values, and a later call overwrites an earlier one.
    ''' </summary>
    Sub SetFocusAfterUpdate(ByVal r As Long, ByVal c As Long)
        setFocusRow = r
        setFocusCol = c
    End Sub

    ''' <summary>
    ''' Writes each queued cell in the order it was added, so a later entry for the same cell wins.
    ''' Enumerating does not dequeue, so reset is what empties the list. If a write throws, reset is
    ''' skipped and the queue and focus cell are kept.
    ''' </summary>
    Private Sub ProcessList()
        For Each cell As cellValueToWrite In writeList
            With cell
                excelHelper.ActiveSheetSetCellTextRef(.r, .c, .v)
            End With
        Next
        reset()
    End Sub

    Private Sub reset()
        writeList.Clear()
        setFocusCol = 0
        setFocusRow = 0
    End Sub
    ''' <summary>
    ''' A zero column is dropped silently; the row and value are not checked. The value stays an
    ''' Object and is written as it stands.
    ''' </summary>
    Sub AddCellToWriteTo(ByVal _r As Long, ByVal _c As Long, ByVal _v As Object)
        If _c = 0 Then Exit Sub 'this is because we have a call to "Paste" OR
        Dim cell As New cellValueToWrite
        With cell
            .r = _r
            .c = _c
            .v = _v
        End With
        writeList.Enqueue(cell)
    End Sub

    ''' <summary>
    ''' Holds one pending write: row, column and the value to put in that cell.
    ''' </summary>
    Public Class cellValueToWrite
        Public r As Long = 0
        Public c As Long = 0
        Public v As Object
    End Class

End Class
