' Imports a sheet of stock bin and location rows into Sage 200, one stock code at a time. Import
' shows an instruction window, sorts the rows by stock code and calls Import_Static_TopLevel.
' ImportRow gathers the consecutive changed rows of one stock code into binLines through
' ImportBinRow, and processChanges applies them. processChanges first adds or updates warehouse
' items and bins, then, in stock take or movement mode, queues adjustments in binADJ, confirms
' them with the user and posts them, and then deletes flagged bins. writebackToExcel then writes
' status text, rebuilt SbID values and fresh CRCs back to the sheet, while the dictionaries,
' StockItem and error flags are shared by every step and reset per stock code.
Imports Sage.Accounting.Stock
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Common
Imports Sage.Accounting
Imports Sage.Common

''' <summary>
''' Keeps per-stock-code state between ImportRow and the processing methods. The flags set in
''' validateTags choose between three modes: plain bin maintenance, stock take and stock movement.
''' </summary>
Public Class ImportSage200stkBin
    Inherits ImportCommon

    ''' <summary>
    ''' Parsed rows of the current stock code, keyed by sheet row number, so writebackToExcel can
    ''' address each row's cells and processINandOUT2s can report a total mismatch on a given row.
    ''' </summary>
    Private binLines As New Dictionary(Of Long, ImportSage200stkBin_BinLine)
    ''' <summary>
    ''' Queued adjustments for the current stock code. The add* helpers key them 1, 2, 3 and so on
    ''' by creation count, and processMovements and showConfirmation walk them from this dictionary.
    ''' </summary>
    Private binADJ As New Dictionary(Of Long, ImportSage200stkBin_binADJ)

    ''' <summary>
    ''' Set at the top of ImportRow and read by every later step, including error texts, summary
    ''' titles and the TLStock of each posting.
    ''' </summary>
    Private CurrentStockCode As String = ""
    ''' <summary>
    ''' The Sage 200 item for CurrentStockCode. Bin and warehouse lookups, checkBinLineIsValid and
    ''' new warehouse items all work through its Warehouses collection.
    ''' </summary>
    Private StockItem As Sage.Accounting.Stock.StockItem

    ''' <summary>
    ''' Helper that splits and builds SbID values and finds warehouse items and bins by key or name
    ''' for the current StockItem.
    ''' </summary>
    Public sundryFuncs As New SageLine200stkBinSundry
    ''' <summary>
    ''' weHaveAnError is set by any failing row, lookup or posting. StopAllFlg is passed to the
    ''' shared exception handler, which can set it. Either flag stops processChanges before its next
    ''' stage.
    ''' </summary>
    Private weHaveAnError As Boolean = False
    Private StopAllFlg As Boolean = False
    ''' <summary>
    ''' Mode flags filled by validateTags. stkTakeMapped is set when the SbNewInStk column is
    ''' mapped, and stkIN_OUTmapped when SbMovIn or SbMovOut is mapped. validateTags refuses both at
    ''' once.
    ''' </summary>
    Private stkTakeMapped As Boolean = False
    Private stkIN_OUTmapped As Boolean = False
    ''' <summary>
    ''' When True, showConfirmation shows the adjustment summary and waits for OK. When False, it
    ''' returns True at once and posting goes ahead without a window.
    ''' </summary>
    Private showConformation As Boolean = True

    ''' <summary>
    ''' Write-off category read from sheet setting A54 in validateTags. It is checked there in stock
    ''' take mode, shown in the Import help text and put on every postWo line.
    ''' </summary>
    Private WOCategory As String = ""

    Sub New()
    End Sub

    ''' <summary>
    ''' Builds an HTML instruction window for the active mode. Only when the user answers OK does it
    ''' sort, reload and start the import.
    ''' </summary>
    Sub Import()
        importType = zSage200importType.Sage200cust
        showMsgIfNothingIMported = False

        ' Both [Setup] switches are read once per run and copied onto every Sage200postADJ
        ' posting, so a change to them needs a new import run.
        SW_ignoreInsufficientFreeStockException = a1SheetSettings.GetSettingA1(zA1SheetSettings.a1Cell.ignoreInsufficientFreeStockException, zA1SheetSettings.a1DataTypes.a1boolean, False)
        SW_ignoreStockLevelBelowZeroException = a1SheetSettings.GetSettingA1(zA1SheetSettings.a1Cell.ignoreStockLevelBelowZeroException, zA1SheetSettings.a1DataTypes.a1boolean, False)

        Dim Heading As String = "Import Stock Bin & Location Records"
        Dim info As String = ""
        Dim errorInfo As String = ""
        ' The mode flags read here are the ones validateTags last set. The text lists the target
        ' company, the switch states and the rules for the mapped mode.
        If registration.IsUseingDemoCompany And stkTakeMapped Then errorInfo &= "An Import, with SbNewInStk tag (stock take), requires the <strong>PostTrans 'Extras' Module</strong></br>"
        If registration.IsUseingDemoCompany And stkIN_OUTmapped Then errorInfo &= "An Import, with SbMovIn/SbMovOut (Stock movement), requires the <strong>PostTrans 'Extras' Module</strong></br>"
        errorInfo &= "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"

        If SW_ignoreInsufficientFreeStockException Then errorInfo &= "[Setup] switch <strong>IGNORE </strong><b>Insufficient Free Stock is ON</b></br> "
        If SW_ignoreStockLevelBelowZeroException Then errorInfo &= "[Setup] switch <strong>IGNORE </strong><b>Stock Level Below Zero is ON</b></br> "
        If stkTakeMapped Then
            errorInfo &= "<strong>IMPORTANT:</strong> <b>Since extracted, no physical stock movement taken place.</b></br></br>"
            errorInfo &= "<b>Bin In Stock Qty</b> is entered in SbNewInStk column.  PostTrans will then stock adjust the</br>_difference between SbInStk and SbNewInStk column.</br></br>"
            errorInfo &= "_If Qty is reduced in one bin by 2, and increase ion another by 2, the a movement is</br>__stock movement is posted for 2 between the two locations</br>"
            errorInfo &= "_If Qty is reduced in one bin by 2 on its own for a stock item, then the stock is written</br>__ off" & " using Wrtie Off Category '" & WOCategory & "', set in [Setup])</br>"
            errorInfo &= "_If Qty is increased in one bin by 2 on its own for a stock item, then the stock is Moved</br>__IN at Last Cost price</br>"
            errorInfo &= "</br>"
            ' ADJref becomes THTranRef on every adjustment posted in this run, so postings carry a
            ' stock take or movement reference depending on the mode.
            ADJref = "PostTrans Stock Take"
        End If

        If stkIN_OUTmapped Then
            errorInfo &= "<b>Qty IN:</b>simply enter the IN qty against the existing BIN. </br>"
            errorInfo &= "_'X' to move all stock out of Bin</br>"
            errorInfo &= "_<b>Add New Bin</b> by adding a line, or Qty IN against blank line</br></br>"
            errorInfo &= "<b>Qty Out:</b></br>"
            errorInfo &= "__Enter full Qty against to move full Qty out of</br>"
            errorInfo &= "__Enter Qty's against to move Qty out of separate Bins</br></br>"
            errorInfo &= "<b>Delete Bin </b>Simply enter -1 in Qty IN column.  PostTrans will delete it if allowed by Sage 200</br>"
            errorInfo &= "</br>"
            ADJref = "PostTrans Movement"
        End If
        ' Without movement columns, deletion is asked for through the SbDelete column with 'X'. In
        ' movement mode the help text points to the IN column instead.
        If Not stkIN_OUTmapped Then
            errorInfo &= "<b>Delete Bin </b>Simply enter 'X' In Delete column.  PostTrans will delete it If allowed by Sage 200</br>"
        End If

        errorInfo &= "<b>Rename Bin </b>If extracted from Sage 200, simply edit the SbLocBin column</br>"
        errorInfo &= "<b>Add Bin </b>by adding new line with Bin name, Stock Code and Location filled in.</br>"
        errorInfo &= "_Enter 'X' for `Unspecified` bin name.<br>"

        errorInfo &= "</br>PostTrans will import lines until it finds a blank location code in SbLoc column</br>"
        errorInfo &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe
        errorInfo &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small> "
        ' Underscores in the text are indentation markers. Each becomes five non-breaking spaces,
        ' so no literal underscore can be shown in this message.
        errorInfo = errorInfo.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim SDOC = New zWindowManager.SummaryDisplayOptionsClass
        ' The window is shown without the cancel-all button, leaving OK or a plain cancel as the
        ' choices.
        SDOC.HideCancelALLBut = True

        With templateStructControl
            ' Only the exact reply "OK" starts the import. Any other reply returns without reading
            ' or changing anything.
            If windowManager.frmSummaryDisplay(.GetCurrentAlCell, True, Heading, errorInfo, SDOC) = "OK" Then
                ' ImportRow only groups adjacent rows with the same stock code, so the sort must
                ' happen before importing, and the rows read before it are read again.
                templateStructure.sortByTagID(16, 0, 0, 1, 1, 1) 'by stock code
                .LoadStructure(zStructureControl.loadTypes.actionOnImportButton)

                Import_Static_TopLevel()
            End If
        End With

    End Sub

    ''' <summary>
    ''' Tag handles resolved in validateTags. writebackToExcel uses their ExcelColumnNo to place the
    ''' status text, the rebuilt SbID, the new in-stock figure and the 'Unspecified' bin name.
    ''' </summary>
    Dim Sage200stkBinTag As zTag = Nothing
    Dim SbIDTag As zTag = Nothing
    Dim tagSbStkCode As zTag

    Dim SbInStkTag As zTag
    Dim SbLocBinTag As zTag

    ''' <summary>
    ''' Copied into THTranRef and THTranRef2 of every adjustment header. Import sets ADJref
    ''' according to the mode.
    ''' </summary>
    Private ADJref As String = ""
    Private ADJref2 As String = ""
    Private SW_ignoreInsufficientFreeStockException As Boolean = False
    Private SW_ignoreStockLevelBelowZeroException As Boolean = False

    ''' <summary>
    ''' Resolves the tags and settings used later and decides the mode from which quantity columns
    ''' are mapped. Any invalid combination is refused with a message and a False result.
    ''' </summary>
    Function validateTags() As Boolean
        validateTags = True

        tagSbStkCode = templateStructure.tagDefinitions.GetTagByID(tagDefinitions.zTagEnum.SbStkCode)
        ' A Nothing result is turned into an empty string, so later concatenation and the
        ' write-off validation get a string.
        WOCategory = sheetSettings.GetSettingByRangeWithConversion("A54", True)
        If IsNothing(WOCategory) Then WOCategory = ""

        Sage200stkBinTag = templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.Sage200stkBin)
        SbIDTag = templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbID)
        SbInStkTag = templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbInStk)
        SbLocBinTag = templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbLocBin)

        ' An ExcelColumnNo above zero means the tag is mapped to a sheet column. Every mode test
        ' below uses this rule.
        If templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbNewInStk).ExcelColumnNo > 0 Then
            stkTakeMapped = True
        End If


        If templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbMovIn).ExcelColumnNo > 0 _
        Or templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbMovOut).ExcelColumnNo > 0 Then
            stkIN_OUTmapped = True
        End If

        ' Stock take compares counted figures, while movement posts explicit in and out
        ' quantities, so a sheet mapping both is refused before anything is read.
        If stkTakeMapped And stkIN_OUTmapped Then
            MsgBox("You cannot use tag SbNewInStk (Stock Take) with SbMovIn/SbMovOut (Stock movement), please remove column.", MsgBoxStyle.Critical, ApplicationName)
            Return False
        End If

        ' Movement mode needs both columns because processINandOUT2s balances the IN total against
        ' the OUT total.
        If stkIN_OUTmapped Then
            If templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbMovIn).ExcelColumnNo = 0 _
            Or templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbMovOut).ExcelColumnNo = 0 Then
                MsgBox("For Stock Movements, you must have both tag SbMovIn/SbMovOut, please add tagged column.", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If
        End If

        ' Plain bin maintenance, with no quantity columns, needs the Pro licence. If the check
        ' passes, the function ends with the True set at its start, because this branch has no
        ' Return.
        If Not stkTakeMapped And Not stkIN_OUTmapped Then
            If Not registration.isProVersion("Import Stock Bins", True) Then
                registration.youNeedProLicense()
                Return False
            End If
        Else
            Dim returnerror As String = ""
            If stkTakeMapped Then
                'ensure that the defualt write Off category has been set up
                acc.curDB.stock.lookup.adjWOcategories.setCategoryifONE(WOCategory)
                ' A stock take can end in write-offs, so the category must validate here before
                ' any row is read, not fail later inside postWo.
                If Not acc.curDB.stock.lookup.adjWOcategories.validate(WOCategory, returnerror) Then
                    MsgBox("The default Write Off category is not valid, please set in [Setup], under the 'Stock Take' tab.", MsgBoxStyle.Critical, ApplicationName)
                    Return False

                End If
            End If

            ' Here SbBatSerial is refused only together with the movement columns. In stock take
            ' mode with a batch/serial column the result is True.
            If templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbBatSerial).ExcelColumnNo > 0 Then
                If templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbMovIn).ExcelColumnNo > 0 _
                Or templateStructure.tagDefinitions.GetTagByID(zTagGen.zTagEnum.SbMovOut).ExcelColumnNo > 0 Then
                    MsgBox("You cannot use the SbBatSerial tag with Stock Adjustment sheets or Stock Take sheet.   Please use the stock adjustment sheet to move Batches and Serial items.", MsgBoxStyle.Critical, ApplicationName)
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If

        End If


    End Function

    'to import at stock code level
    Public Overrides Function ImportRow() As Boolean
        ' Both dictionaries and both flags are reset for each stock code, so nothing from the
        ' previous group reaches processChanges.
        ImportRow = False
        weHaveAnError = False
        StopAllFlg = False

        binLines.Clear()
        binADJ.Clear()
        ' The code on the row under the cursor defines the group. The loop below keeps reading
        ' rows until a different non-blank code appears.
        CurrentStockCode = templateStructure.TagRowImportGetString(tagSbStkCode, True, True)
        Dim returnError As String = ""
        Dim stockId As Long = 0

        'lookup stock code
        StockItem = acc.curDB.stock.getObjByCode(CurrentStockCode, False)
        ' An unknown stock code ends the import at once. The cursor is left on the offending
        ' SbStkCode cell and the status window is hidden, so the message is visible.
        If IsNothing(StockItem) Then
            templateStructure.RowCurrent_MoveToCellbyTagID(tagDefinitions.zTagEnum.SbStkCode)
            windowManager.frmStatusTempHide()
            MsgBox("Invalid Stock item '" & CurrentStockCode & "'", MsgBoxStyle.Exclamation, ApplicationName & " Validation")
            Return False

        Else
            setLastPos(ProcName & " : Import Bin Items " & templateStructure.RowCurrent, "")
            Dim CRC_1_WasChanged As Boolean = False
            Dim CRC_2_WasChanged As Boolean = False
            Dim CRC_3_WasChanged As Boolean = False

            ' EOFColText is refreshed after each row from RowGetEOFText, so the loop also ends at
            ' the first row whose end-of-file column is blank.
            Do While EOFColText <> ""
                StartLine()
                ' When this call returns True, the row is passed over without being read. It still
                ' advances and counts below.
                If templateStructure.RowClearPOSTEDifNeedBeAndSelect Then
                Else
                    Dim currentRowStockCode = templateStructure.TagRowImportGetString(tagSbStkCode, True, True)
                    ' A row with a blank stock code stays in the current item's group. Only a
                    ' different non-blank code ends the group.
                    If currentRowStockCode <> "" Then
                        'if no bincode, so part of stock items first line
                        If currentRowStockCode <> CurrentStockCode Then
                            Exit Do
                        End If
                    End If
                    'see if the line has alterd i.e. CRC
                    If templateStructure.RowCRCCheck Then
                        ' Only rows whose CRC check reports a change are read. Unchanged rows
                        ' never enter binLines, so they take no part in moves, write-offs or
                        ' deletions. The three part-checks tell later steps which column groups
                        ' changed.
                        templateStructure.RowCurrent_MoveToCellbyTagID(zTagGen.zTagEnum.SbCRC)
                        CRC_1_WasChanged = templateStructure.RowCRCCheck(1) 'stock,warehouse, loccation
                        CRC_2_WasChanged = templateStructure.RowCRCCheck(2) 'Min/maxtgag
                        CRC_3_WasChanged = templateStructure.RowCRCCheck(3) 'supplier

                        ' A False result from ImportBinRow means the user declined a deletion
                        ' warning. Everything gathered for this stock code is discarded and the
                        ' import ends.
                        If ImportBinRow(CRC_1_WasChanged, CRC_2_WasChanged, CRC_3_WasChanged) Then
                            templateStructure.RowImportEndRowProcess()
                        Else
                            binADJ.Clear()
                            binLines.Clear()
                            Return False
                        End If
                    End If
                End If

                templateStructure.RowImportNext()
                EOFColText = templateStructure.RowGetEOFText()
                ' LastRowEOFChanged records the row at which the end-of-file text last changed
                ' value.
                If LastEOFColText <> EOFColText Then
                    LastRowEOFChanged = templateStructure.RowCurrent
                    LastEOFColText = EOFColText
                End If

                PrimaryKeyColText = templateStructure.RowGetPrimaryKeyText()
                count += 1
            Loop
            ' The loop exits on the first row that does not belong to this stock code. Stepping
            ' back leaves the cursor on this group's last row.
            templateStructure.RowCurrent -= 1  'step back one
            ' processChanges does all the Sage 200 work for the group. If it fails, both queues
            ' are emptied and False is returned.
            If processChanges() Then
                Return True
            Else
                binADJ.Clear()
                binLines.Clear()
                Return False
            End If
        End If
    End Function

    'to import at bin level
    Function ImportBinRow(ByVal CRC_1Changed As Boolean, ByVal CRC_2Changed As Boolean, ByVal CRC_3Changed As Boolean) As Boolean
        ' Reads one sheet row into a new BinLine by visiting every tag that is mapped to a column
        ' and not read-only. It validates the location and supplier and stores the line in
        ' binLines under its row number. It returns False only when a deletion warning is
        ' declined, and validation failures still return True with weHaveAnError set.
        Dim binLine As New ImportSage200stkBin_BinLine
        binLine.excelRow = templateStructure.RowCurrent

        setLastPos(ProcName & " : Initialisation Do Tags ", "")

        For Each entry As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim taginfoSub = entry.Value
            ' On a development machine, a tag marked STOPcode breaks into the debugger before its
            ' value is read.
            If runningOnDevMachine Then If taginfoSub.STOPcode Then System.Diagnostics.Debugger.Break()
            'Do the ones that dont read from tag first
            If taginfoSub.ExcelColumnNo > 0 Then 'Tag on a column that is currently active
                If Not taginfoSub.ReadOnlyValue Then
                    setLastPos(ProcName & ":Get value record " & templateStructure.RowCurrent, "")
                    ' RecordValue is the typed cell value. The quantity, level and supplier cases
                    ' also read the text form, so a blank cell is told apart from zero.
                    Dim RecordValue = templateStructure.TagRowImportGet(entry.Value, False, False, True, False, True)
                    setLastPos(ProcName & ":Get value record " & templateStructure.RowCurrent & " " & taginfoSub.PostransName & " = " & taginfoSub.SQLName, "X")
                    If runningOnDevMachine Then If taginfoSub.STOPcode Then System.Diagnostics.Debugger.Break()

                    Select Case entry.Value.TagID
                        Case tagDefinitions.zTagEnum.SbLoc
                            ' An unknown location marks the row in error. Later, processChanges
                            ' stops on weHaveAnError before any Sage 200 change is made for this
                            ' stock code.
                            If acc.curDB.stock.lookup.location.validate(RecordValue, binLine.DataErrorText, False) Then
                                binLine.SbLoc = RecordValue
                            Else
                                weHaveAnError = True
                                Count_Error += 1
                            End If


                        Case tagDefinitions.zTagEnum.SbLocMin
                            ' Min, max and reorder call their setters only when the cell has text,
                            ' so a blank cell is not passed on as zero.
                            If templateStructure.TagRowImportGetString(entry.Value, True, False) <> "" Then
                                binLine.setSbLocMin(RecordValue)
                            End If

                        Case tagDefinitions.zTagEnum.SbLocMax
                            If templateStructure.TagRowImportGetString(entry.Value, True, False) <> "" Then
                                binLine.setSbLocMax(RecordValue)
                            End If

                        Case tagDefinitions.zTagEnum.SbLocReorder
                            If templateStructure.TagRowImportGetString(entry.Value, True, False) <> "" Then
                                binLine.SetSbLocReorder(RecordValue)
                            End If

                        Case tagDefinitions.zTagEnum.SbLocBin
                            ' 'X' in either case stands for the unnamed bin. For example 'x' is
                            ' stored as 'Unspecified', and the row later gets that name written
                            ' back when the bin is created.
                            If UCase(RecordValue) = "X" Then RecordValue = "Unspecified"
                            binLine.SbLocBin = RecordValue

                        Case tagDefinitions.zTagEnum.SbLocBinPri
                            binLine.setSbLocBinPri(RecordValue)

                        Case tagDefinitions.zTagEnum.SbNewInStk
                            If templateStructure.TagRowImportGetString(entry.Value, True, False) <> "" Then
                                ' In stock take mode, -1 means delete the bin. After the warning
                                ' is accepted, the count becomes 0, so processStockTake moves or
                                ' writes off all the extracted stock before processDeletions
                                ' removes the bin. Declining exits with False and abandons the
                                ' whole stock code.
                                If RecordValue = -1 Then
                                    If templateStructure.warnAboutDeletion(entry.Value.ExcelColumnNo) Then
                                        binLine.setSbNewInStk(0)
                                        binLine.SbDelete = True
                                    Else
                                        Exit Function
                                    End If
                                Else
                                    binLine.setSbNewInStk(RecordValue)
                                    ' A count on a row with no bin name goes to the unnamed bin,
                                    ' so the adjustment has a bin to post to.
                                    If binLine.SbLocBin = "" Then binLine.SbLocBin = "Unspecified"
                                End If
                            End If

                        Case tagDefinitions.zTagEnum.SbSupplier
                            If RecordValue <> "" Then
                                Dim returnerror As String = ""
                                ' A supplier that does not validate marks the row in error. A
                                ' blank supplier cell is simply skipped.
                                If acc.curDB.supplier.validate(RecordValue, binLine.DataErrorText) Then
                                    binLine.SbSupplier = RecordValue
                                Else
                                    weHaveAnError = True
                                    Count_Error += 1
                                End If
                            End If

                        Case tagDefinitions.zTagEnum.SbMovIn
                            Dim movInText As String = templateStructure.TagRowImportGetString(entry.Value, True, False)
                            If movInText <> "" Then
                                ' 'X' in the IN column is stored as an OUT of -1, which
                                ' processINandOUT2s reads as "move the whole IN total out of this
                                ' bin". A non-zero number sets the IN quantity and defaults a
                                ' blank bin name to 'Unspecified'. Zero is ignored.
                                If UCase(movInText) = "X" Then
                                    binLine.setSbMovOut(-1)
                                Else
                                    If Val(RecordValue) <> 0 Then
                                        binLine.setSbMovIn(RecordValue)
                                        If binLine.SbLocBin = "" Then binLine.SbLocBin = "Unspecified"
                                    End If
                                End If
                            End If

                        Case tagDefinitions.zTagEnum.SbMovOut
                            Dim movOutText As String = templateStructure.TagRowImportGetString(entry.Value, True, False)
                            If movOutText <> "" Then
                                ' Same rule for OUT. Val turns text such as '3' into 3, and text
                                ' that does not start with a number gives 0, which is ignored.
                                If UCase(movOutText) = "X" Then
                                    binLine.setSbMovOut(-1)
                                Else
                                    If Val(RecordValue) <> 0 Then
                                        binLine.setSbMovOut(Val(RecordValue))
                                        If binLine.SbLocBin = "" Then binLine.SbLocBin = "Unspecified"
                                    End If
                                End If
                            End If

                        Case tagDefinitions.zTagEnum.SbBatSerial
                            If RecordValue <> "" Then
                                binLine.SbBatSerial = RecordValue
                            End If


                        Case tagDefinitions.zTagEnum.SbDelete
                            ' 'X' in the delete column asks for confirmation with
                            ' warnAboutDeletion(0). Declining abandons the stock code in the same
                            ' way as the stock take -1 case.
                            If UCase(RecordValue) = "X" Then
                                If templateStructure.warnAboutDeletion(0) Then
                                    binLine.SbDelete = True
                                Else
                                    Exit Function
                                End If
                            End If

                        Case tagDefinitions.zTagEnum.SbID
                            Dim StockCode As Long = 0
                            Dim WHCode As Long = 0
                            Dim LocCode As Long = 0
                            Dim BinCode As Long = 0
                            Dim InStkFig As Double = 0.0

                            ' SbID carries the stock, warehouse, location and bin keys and the
                            ' in-stock figure from the last extract. The figure becomes SbInStk,
                            ' the baseline for a stock take. Later steps treat a key of 0 as
                            ' unknown and look up or create the object.
                            sundryFuncs.SbIDgetParts(RecordValue, StockCode, WHCode, LocCode, BinCode, InStkFig)
                            binLine.SbID_StockID = StockCode
                            binLine.SbID_WarehouseID = WHCode
                            binLine.SbID_LocationID = LocCode
                            binLine.SbID_BinID = BinCode
                            binLine.SbInStk = InStkFig

                    End Select

                End If 'not reaad only
            End If 'column greater than 0
        Next
        ' CRC flags are copied onto the line, so processLocationAndBins can decide per line which
        ' Sage 200 objects to touch.
        binLine.CRC_1Changed = CRC_1Changed 'stock,warehouse, loccation
        binLine.CRC_2Changed = CRC_2Changed 'Min/maxtgag
        binLine.CRC_3Changed = CRC_3Changed 'supplier
        ' Keyed by row number, so each sheet row gives exactly one line.
        binLines.Add(templateStructure.RowCurrent, binLine)
        Return True


    End Function

    'do all the processing to mathc whats in the spreadsheet as quickly as possible
    Function processChanges()

        ' Runs the stages in a fixed order. Locations and bins come first, so new bins have keys
        ' before adjustments refer to them. The mode's adjustments follow, each batch confirmed by
        ' the user, then deletions, so stock leaves a bin before it is removed. Last comes the
        ' sheet write-back, which runs even after an error so row messages reach the sheet.
        processChanges = True
        setLastPos("processChanges:Get value record " & templateStructure.RowCurrent, "X")

        processLocationAndBins()

        ' A bin or location error stops everything after it. Rows already added or updated still
        ' get their status and SbID written.
        If StopAllFlg Or weHaveAnError Then
            writebackToExcel()
            Return False
        End If

        If stkTakeMapped Then
            processStockTake()

            ' With nothing queued, no window is shown. A cancelled window returns False straight
            ' away without a write-back.
            If binADJ.Count > 0 Then
                Dim ok As Boolean
                ok = showConfirmation()
                ' Errors found while queuing, such as unbalanced IN and OUT totals, are shown in
                ' the window. Even after OK they stop processing here, before anything is posted.
                If StopAllFlg Or weHaveAnError Then
                    writebackToExcel()
                    Return False
                End If
                If ok Then
                    processMovements()
                Else
                    Return False
                End If
            End If
        End If

        If stkIN_OUTmapped Then
            processINandOUT2s()

            If binADJ.Count > 0 Then
                Dim ok As Boolean
                ok = showConfirmation()
                If StopAllFlg Or weHaveAnError Then
                    writebackToExcel()
                    Return False
                End If
                If ok Then
                    processMovements()
                Else
                    Return False
                End If
            End If
        End If

        ' Deletions run in every mode, after any postings.
        processDeletions()

        writebackToExcel()
        ' The result reflects errors from every stage, deletions included.
        If StopAllFlg Or weHaveAnError Then
            Return False
        Else

            Return True
        End If

    End Function

    ''' <summary>
    ''' Writes each line's outcome to its row. The status column gets ERROR:, POSTED or UPDATED,
    ''' with any extra description after a colon. Deleted rows are removed, and SbID and SbInStk are
    ''' rewritten where flagged. The row CRC is refreshed only for lines that succeeded, so failed
    ''' rows still read as changed on the next run.
    ''' </summary>
    Public Sub writebackToExcel()
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            With kvp.Value
                Dim PostedOK As Boolean = False

                ' The error text is written first. A POSTED or UPDATED status later in this block
                ' goes to the same cell and replaces it.
                If .DataErrorText <> "" Then
                    excelHelper.ActiveSheetSetCellTextRef(.excelRow, Sage200stkBinTag.ExcelColumnNo, "ERROR:" & .DataErrorText)
                End If
                If .excelPOSTED Then
                    ' A posted deletion removes the sheet row instead of writing a status to it.
                    If .SbDelete Then
                        deleteRow.deletedRow(.excelRow, 0)
                    Else
                        If .excelExtraPosted <> "" Then
                            excelHelper.ActiveSheetSetCellTextRef(.excelRow, Sage200stkBinTag.ExcelColumnNo, "POSTED:" & .excelExtraPosted)
                        Else
                            excelHelper.ActiveSheetSetCellTextRef(.excelRow, Sage200stkBinTag.ExcelColumnNo, "POSTED")
                        End If
                    End If
                    PostedOK = True

                Else
                    If .excelUPDATED Then
                        If .excelExtraPosted <> "" Then
                            excelHelper.ActiveSheetSetCellTextRef(.excelRow, Sage200stkBinTag.ExcelColumnNo, "UPDATED:" & .excelExtraPosted)
                        Else
                            excelHelper.ActiveSheetSetCellTextRef(.excelRow, Sage200stkBinTag.ExcelColumnNo, "UPDATED")
                        End If
                        PostedOK = True
                    End If
                End If
                ' A failed adjustment cancels the success, so the CRC is not refreshed even when
                ' the bin itself was added or updated.
                If .ADJfailed Then PostedOK = False

                If .SbID_needsWritingBack Or .SbInStk_needsWritingBack Then
                    ' SbID is rebuilt from the line's current keys with SbNewInStk as its stock
                    ' figure. The next run reads that figure back into SbInStk through
                    ' SbIDgetParts, so a repeat stock take compares against the last counted
                    ' quantity.
                    Dim newSbID = sundryFuncs.SbIDcreateString(.SbID_StockID, .SbID_WarehouseID, .SbID_LocationID, .SbID_BinID, .SbNewInStk)
                    excelHelper.ActiveSheetSetCellTextRef(.excelRow, SbIDTag.ExcelColumnNo, newSbID)
                End If
                If .SbInStk_needsWritingBack Then
                    excelHelper.ActiveSheetSetCellTextRef(.excelRow, SbInStkTag.ExcelColumnNo, .SbNewInStk)
                End If
                ' Rows whose bin was created under the name 'Unspecified' get that name written
                ' into SbLocBin. For example, an 'X' entry becomes 'Unspecified' on the sheet.
                If .SbLocBinWriteBack_Unspecified Then
                    excelHelper.ActiveSheetSetCellTextRef(.excelRow, SbLocBinTag.ExcelColumnNo, "Unspecified")
                End If

                If PostedOK Then
                    templateStructure.RowExtractCRCWrite(.excelRow) 'write back and update CRC if sucsessful

                End If
            End With
        Next
    End Sub


    ''' <summary>
    ''' Fills the keys of a row that has no bin key. It searches the stock item's warehouses for a
    ''' bin with the same name (exact case) in a location with the same name (any case) and copies
    ''' the keys across, marking SbID for write-back. If several match, the last one found wins. In
    ''' stock take mode a match also sets DataErrorText, because without SbID the extracted in-stock
    ''' figure is unknown.
    ''' </summary>
    Private Function checkBinLineIsValid(ByVal binLine As ImportSage200stkBin_BinLine, ByRef DataErrorText As String) As Boolean
        With binLine
            'first check we were nt given BIN detail 
            If .SbID_BinID = 0 Then
                'we have no BIN information
                For Each LocOBj As Sage.Accounting.Stock.WarehouseItem In StockItem.Warehouses

                    For Each BinObj As Sage.Accounting.Stock.BinItem In LocOBj.Bins
                        If .SbLocBin = BinObj.BinName And UCase(.SbLoc) = UCase(LocOBj.Warehouse.Name) Then
                            If stkTakeMapped Then
                                DataErrorText = "When performing a Stock Take, the SbID column contains the InStk Figure.   On this line it is blank and Bin exists in Sage 200, But PostTrans does not know the stock level because it has been deleted in this column."
                            End If

                            .SbID_StockID = StockItem.Item
                            .SbID_WarehouseID = LocOBj.WarehouseDbKey
                            .SbID_LocationID = LocOBj.WarehouseItem
                            .SbID_BinID = BinObj.BinItem
                            .SbID_needsWritingBack = True
                        End If
                    Next
                Next


            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' For each line, makes Sage 200 match the sheet. It adds or updates the warehouse item when
    ''' the second CRC group changed, and adds or renames the bin when the first group changed. Each
    ''' Sage call sits in a retry loop. If the shared handler resolves an exception, the call is
    ''' retried; otherwise the line is marked in error and the next line follows.
    ''' </summary>
    Function processLocationAndBins() As Boolean
        Dim WarehouseOBJ As Sage.Accounting.Stock.WarehouseItem = Nothing
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines 'the incoming data
            WarehouseOBJ = Nothing
            With kvp.Value
                setLastPos("", "processLocationAndBins:Stage 1 " & kvp.Value.excelRow)
                ' A change in the third CRC group on a row with no bin key also runs the bin step,
                ' so that row gets a bin found or created.
                If .CRC_3Changed Then
                    If .SbID_BinID = 0 Then
                        'we have no BIN information
                        .CRC_1Changed = True
                    End If

                End If

                ' The lookup by name runs before any add, so an existing bin typed without SbID is
                ' updated instead of duplicated.
                If checkBinLineIsValid(kvp.Value, .DataErrorText) = False Then
                    weHaveAnError = True
                    Count_Error += 1
                    Exit Function
                End If

' Jump target used by the bin step when no warehouse item exists. The bin step sets CRC_2Changed
' and comes back here to create the item first.
checkLocation:
                'all locations for a  stock code
                If .CRC_2Changed Then
                    setLastPos("", "processLocationAndBins:Stage 10 " & kvp.Value.excelRow)
                    'first check we were nt given BIN detail 
                    If .SbID_LocationID > 0 Then
                        WarehouseOBJ = sundryFuncs.getLocationObjByDbKey(.SbID_LocationID, StockItem)
                    End If
                    If IsNothing(WarehouseOBJ) Then WarehouseOBJ = sundryFuncs.getLocationObjByDbKey(.SbLoc, StockItem)

                    setLastPos("", "processLocationAndBins:Stage 11 " & kvp.Value.excelRow)
                    If IsNothing(WarehouseOBJ) Then 'not found
                        ' No warehouse item exists yet. A new one is linked to the stock item and
                        ' to the location whose code is SbLoc, given any levels that were
                        ' supplied, saved, and its keys copied into the line for SbID write-back.
                        WarehouseOBJ = StockItem.Warehouses.AddNew
                        Dim msgTitle As String = "Add Warehouse " & CurrentStockCode & " " & .SbLoc
                        Dim classkey As String = "Sage.Accounting.Stock.WarehouseItems"
                        ' Registers the object and class key with the shared exception handler
                        ' used in the Catch below.
                        acc.exceptionHandler.AddAllowables(WarehouseOBJ, classkey)
                        Do
                            Try
                                WarehouseOBJ.Item = StockItem
                                WarehouseOBJ.Warehouse = acc.curDB.stock.lookup.location.getObjByCode(.SbLoc)

                                If .fieldSetFlg(1) Then WarehouseOBJ.MaximumLevel = .SbLocMax
                                If .fieldSetFlg(0) Then WarehouseOBJ.MinimumLevel = .SbLocMin
                                If .fieldSetFlg(2) Then WarehouseOBJ.ReorderLevel = .SbLocReorder

                                WarehouseOBJ.Update()
                                If .SbID_StockID = 0 Then .SbID_StockID = StockItem.Item
                                If .SbID_WarehouseID = 0 Then .SbID_WarehouseID = WarehouseOBJ.Warehouse.PrimaryKey.DbValue
                                .SbID_LocationID = WarehouseOBJ.WarehouseItem()

                                .SbID_needsWritingBack = True
                                .excelPOSTED = True
                                .setExtraPostedDesc("Warehouse")
                                Count_Add += 1
                                Exit Do
                            Catch es As Sage.Accounting.Exceptions.SageAccountingException
                                ' When HandleException reports the exception as handled, the error
                                ' text it filled is cleared and the same steps are retried.
                                ' Otherwise the line is counted as an error and the loop ends.
                                If acc.exceptionHandler.HandleException(WarehouseOBJ, classkey, msgTitle, es, .DataErrorText, StopAllFlg, "") Then
                                    .DataErrorText = ""
                                    Continue Do
                                Else
                                    weHaveAnError = True
                                    Count_Error += 1
                                End If
                                Exit Do
                            Catch ex As Exception
                                ' Any other exception ends the whole method. The rest of the lines
                                ' are not processed, and weHaveAnError stops processChanges.
                                .DataErrorText = "Delete  Alternative Stock item '" & CurrentStockCode & " " & .SbLoc & "'- " & ex.Message
                                weHaveAnError = True
                                Count_Error += 1
                                Exit Function
                            End Try
                        Loop
                    Else 'found
                        setLastPos("", "processLocationAndBins:Stage 20 " & kvp.Value.excelRow)

                        ' The warehouse item already exists. Only the levels that were supplied
                        ' are written, and the keys are completed for SbID.
                        Dim msgTitle As String = "Add Update " & CurrentStockCode & " " & .SbLoc
                        Dim classkey As String = "Sage.Accounting.Stock.WarehouseItems"
                        acc.exceptionHandler.AddAllowables(WarehouseOBJ, classkey)
                        Do
                            Try
                                If .fieldSetFlg(1) Then WarehouseOBJ.MaximumLevel = .SbLocMax
                                If .fieldSetFlg(0) Then WarehouseOBJ.MinimumLevel = .SbLocMin
                                If .fieldSetFlg(2) Then WarehouseOBJ.ReorderLevel = .SbLocReorder

                                If .SbID_StockID = 0 Then .SbID_StockID = StockItem.Item
                                If .SbID_WarehouseID = 0 Then .SbID_WarehouseID = WarehouseOBJ.Warehouse.PrimaryKey.DbValue
                                If .SbID_LocationID = 0 Then .SbID_LocationID = CType(WarehouseOBJ, PersistentWarehouseItem).WarehouseItem()

                                ' An existing location is saved when min, max or reorder was
                                ' given. Otherwise its keys are still filled in for SbID,
                                ' but nothing is saved and the row is not marked UPDATED.
                                If .fieldSetFlg(0) _
                                Or .fieldSetFlg(1) _
                                Or .fieldSetFlg(2) Then
                                    WarehouseOBJ.Update()
                                    .excelUPDATED = True
                                    .setExtraPostedDesc("Warehouse")
                                    Count_Update += 1

                                End If


                                Exit Do
                            Catch es As Sage.Accounting.Exceptions.SageAccountingException
                                If acc.exceptionHandler.HandleException(WarehouseOBJ, classkey, msgTitle, es, .DataErrorText, StopAllFlg, "") Then
                                    .DataErrorText = ""
                                    Continue Do
                                Else
                                    weHaveAnError = True
                                    Count_Error += 1
                                End If
                                Exit Do
                            Catch ex As Exception
                                .DataErrorText = "Delete  Alternative Stock item '" & CurrentStockCode & " " & .SbLoc & "'- " & ex.Message
                                weHaveAnError = True
                                Count_Error += 1
                                Exit Function
                            End Try
                        Loop

                    End If
                End If
                ' Lines flagged for deletion skip the bin step, because processDeletions handles
                ' them.
                If .CRC_1Changed Then
                    If .SbDelete Then GoTo nextb

                    setLastPos("", "processLocationAndBins:Stage 30 " & kvp.Value.excelRow)
                    'look of the bin object -this will always how up
                    Dim BinObj As Sage.Accounting.Stock.BinItem = Nothing
                    ' A stored bin key is tried first, under the line's location key. With no key,
                    ' or no match, a new bin is created.
                    If .SbID_BinID > 0 Then
                        BinObj = sundryFuncs.getBinObjByDbKey(.SbID_BinID, .SbID_LocationID, StockItem)
                    End If

                    If IsNothing(BinObj) Then 'bin not found so add
                        Dim newBin As New Sage.Accounting.Stock.BinItem

                        Dim msgTitle As String = "Add BIN " & CurrentStockCode & " " & .SbLoc & " Bin:" & .SbLocBin
                        Dim classkey As String = "Sage.Accounting.Stock.BinItems"
                        acc.exceptionHandler.AddAllowables(newBin, classkey)
                        Do
                            Try
                                ' When the location step did not run for this line, the warehouse
                                ' item is found by location name or by warehouse key.
                                If IsNothing(WarehouseOBJ) Then
                                    If .SbID_WarehouseID = 0 Then
                                        WarehouseOBJ = sundryFuncs.getLocationObjByName(.SbLoc, StockItem)
                                    Else
                                        WarehouseOBJ = sundryFuncs.getLocationObjByDbKey(.SbID_WarehouseID, StockItem)
                                    End If

                                End If

                                ' Example: a new row for a location whose warehouse item does not
                                ' exist, with the second CRC group unchanged. The bin step finds
                                ' no item, sets CRC_2Changed and jumps back. The location step
                                ' creates the item, and the bin step then runs again with it.
                                If IsNothing(WarehouseOBJ) Then
                                    .CRC_2Changed = True
                                    GoTo checkLocation
                                End If
                                ' The new bin's name and priority come from the sheet. Its key is
                                ' stored, so the next run finds it through SbID instead of by
                                ' name.
                                newBin = WarehouseOBJ.AddBin(.SbLocBin, .SbLocBinPri)
                                newBin.Update()
                                If .SbLocBin = "Unspecified" Then .SbLocBinWriteBack_Unspecified = True
                                If .SbID_StockID = 0 Then .SbID_StockID = StockItem.Item
                                If .SbID_WarehouseID = 0 Then .SbID_WarehouseID = WarehouseOBJ.Warehouse.PrimaryKey.DbValue
                                If .SbID_LocationID = 0 Then .SbID_LocationID = CType(WarehouseOBJ, PersistentWarehouseItem).WarehouseItem()
                                .SbID_BinID = newBin.BinItem()

                                .SbID_needsWritingBack = True
                                .excelPOSTED = True
                                .setExtraPostedDesc("Bin")
                                Count_Add += 1
                                Exit Do

                            Catch es As Sage.Accounting.Exceptions.SageAccountingException
                                If acc.exceptionHandler.HandleException(newBin, classkey, msgTitle, es, .DataErrorText, StopAllFlg, "") Then
                                    .DataErrorText = ""
                                    Continue Do
                                Else
                                    weHaveAnError = True
                                    Count_Error += 1
                                End If
                                Exit Do
                            Catch ex As Exception
                                .DataErrorText = "Add BIN " & CurrentStockCode & " " & .SbLoc & " Bin:" & .SbLocBin & "'- " & ex.Message
                                weHaveAnError = True
                                Count_Error += 1
                                Exit Do
                            End Try
                        Loop
                    Else 'bin found to update
                        ' With a matching bin key, the name from SbLocBin is written on every
                        ' update, which is how an extracted bin is renamed. Priority is written
                        ' only when it was supplied.
                        setLastPos("", "processLocationAndBins:Stage 40 " & kvp.Value.excelRow)
                        Dim msgTitle As String = "Update BIN " & CurrentStockCode & " " & .SbLoc & " Bin:" & .SbLocBin
                        Dim classkey As String = "Sage.Accounting.Stock.BinItems"
                        acc.exceptionHandler.AddAllowables(BinObj, classkey)
                        Do
                            Try
                                If .fieldSetFlg(3) Then BinObj.AllocationPriorityText = .SbLocBinPri
                                BinObj.BinName = .SbLocBin
                                BinObj.Update()
                                If .SbID_StockID = 0 Then .SbID_StockID = StockItem.Item
                                If .SbID_WarehouseID = 0 Then .SbID_WarehouseID = WarehouseOBJ.Warehouse.PrimaryKey.DbValue
                                If .SbID_LocationID = 0 Then .SbID_LocationID = CType(WarehouseOBJ, PersistentWarehouseItem).WarehouseItem()
                                If .SbID_BinID = 0 Then .SbID_BinID = BinObj.BinItem()

                                .excelUPDATED = True
                                .setExtraPostedDesc("Bin")

                                Count_Update += 1

                                Exit Do
                            Catch es As Sage.Accounting.Exceptions.SageAccountingException
                                If acc.exceptionHandler.HandleException(BinObj, classkey, msgTitle, es, .DataErrorText, StopAllFlg, "") Then
                                    .DataErrorText = ""
                                    Continue Do
                                Else
                                    weHaveAnError = True
                                    Count_Error += 1
                                End If
                                Exit Do
                            Catch ex As Exception
                                .DataErrorText = "Update BIN " & CurrentStockCode & " " & .SbLoc & " Bin:" & .SbLocBin & "'- " & ex.Message
                                weHaveAnError = True
                                Count_Error += 1
                                Exit Do
                            End Try
                        Loop

                    End If
                End If
nextb:
            End With
        Next
        Exit Function
    End Function

    ''' <summary>
    ''' Deletes the bin of each line flagged SbDelete, found only by its stored key. Each line is
    ''' handled on its own, so one failure does not stop the others.
    ''' </summary>
    Function processDeletions() As Object
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            Dim DeleteLocation As Boolean = False
            With kvp.Value
                If .SbDelete Then
                    setLastPos("", "processDeletions:Stage 1 " & kvp.Value.excelRow)
                    'look of the bin object -this will always how up
                    Dim DeleteBinObject As Sage.Accounting.Stock.BinItem = Nothing
                    If .SbID_BinID > 0 Then
                        DeleteBinObject = sundryFuncs.getBinObjByDbKey(.SbID_BinID, .SbID_LocationID, StockItem)
                    End If


                    ' With no bin key, or a key that no longer matches, nothing can be deleted.
                    ' The row is marked in error and the next line is tried.
                    If IsNothing(DeleteBinObject) Then
                        .DataErrorText = "Cannot find BIN, by ID, to delete " & CurrentStockCode & " " & .SbLoc & " Bin:" & .SbLocBin
                        weHaveAnError = True
                        Count_Error += 1
                        GoTo reloop
                    End If
                    Dim msgTitle As String = "Delete BIN " & CurrentStockCode & " " & .SbLoc & " Bin:" & .SbLocBin
                    Dim classkey As String = "Sage.Accounting.Stock.BinItems"
                    acc.exceptionHandler.AddAllowables(DeleteBinObject, classkey)
                    Do
                        Try
                            DeleteBinObject.Delete()
                            .excelPOSTED = True
                            Count_Delete += 1
                            If DeleteLocation Then
                                Dim DeleteLocObject As Sage.Accounting.Stock.WarehouseItem = Nothing
                                If .SbID_WarehouseID = 0 Then
                                    DeleteLocObject = sundryFuncs.getLocationObjByName(.SbLoc, StockItem)
                                Else
                                    DeleteLocObject = sundryFuncs.getLocationObjByDbKey(.SbID_WarehouseID, StockItem)
                                End If
                                DeleteLocObject.Delete()
                            End If
                            Exit Do
                        Catch bex As Sage.Accounting.Exceptions.DeleteLastBinException
                            .DataErrorText = "Cannot delete last Bin in a location.  Sage 200 does not allow it."
                            weHaveAnError = True
                            Count_Error += 1
                            Exit Do
                        Catch es As Sage.Accounting.Exceptions.SageAccountingException
                            If acc.exceptionHandler.HandleException(DeleteBinObject, classkey, msgTitle, es, .DataErrorText, StopAllFlg, "") Then
                                .DataErrorText = ""
                                Continue Do
                            Else
                                weHaveAnError = True
                                Count_Error += 1
                            End If
                            Exit Do
                        Catch ex As Exception
                            .DataErrorText = "Update BIN " & CurrentStockCode & " " & .SbLoc & " Bin:" & .SbLocBin & "'- " & ex.Message
                            weHaveAnError = True
                            Count_Error += 1
                            Exit Do
                        End Try
                    Loop

                End If
reloop:
            End With
        Next

        Return True
    End Function

    Function processStockTake()
        ' Turns counted quantities into queued adjustments. Each line's SbInStk minus SbNewInStk
        ' gives stock to take out if positive, or put in if negative. Each needed IN is first met
        ' by moving surplus from other bins, preferring the same warehouse and then any bin of the
        ' item. Whatever IN is left is queued as found stock, and whatever OUT is left as a
        ' write-off.
        Dim totQtyToStockIN As Double = 0
        Dim totQtyToStockOUT As Double = 0
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            setLastPos("", "processStockTake:Stage 1 " & kvp.Value.excelRow)
            With kvp.Value
                ' -1 marks a deletion, so the whole extracted figure becomes an OUT.
                If .SbNewInStk = -1 Then
                    .SbDelete = True
                    .qtyOUT = .SbInStk
                Else
                    ' Example: SbInStk 10 and SbNewInStk 7 give 3, so 3 must leave the bin.
                    ' SbInStk 4 and SbNewInStk 6 give -2, so 2 must arrive. Equal figures give 0
                    ' and queue nothing.
                    Dim qty As Double = .SbInStk - .SbNewInStk
                    If qty < 0 Then 'they have put more stock in.
                        .qtyIN = Math.Abs(qty)
                        ' The calc fields are working copies used up while matching, and qtyIN and
                        ' qtyOUT keep the original figures.
                        .qtyINcalc = .qtyIN
                    Else
                        .qtyOUT = qty
                        .qtyOUTcalc = .qtyOUT
                    End If
                End If
                totQtyToStockIN += .qtyIN
                totQtyToStockOUT += .qtyOUT
            End With

        Next

        'make the stock movements
        If totQtyToStockIN > 0 Then


            For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
                Dim takeFromThisBin As ImportSage200stkBin_BinLine
                setLastPos("", "processStockTake:Stage 10 " & kvp.Value.excelRow)
                With kvp.Value
                    ' Example: bin A needs 5 in, bin B in the same warehouse has 3 to go out, and
                    ' bin C elsewhere has 4. The first pass takes 3 from B, leaving A needing 2,
                    ' and then finds nothing more in that warehouse. The second pass takes 2 of
                    ' C's 4. A is satisfied and C keeps 2 to write off.
                    If .qtyINcalc > 0 Then 'we may have stock we can move from BIN to bin

                        Dim allDone As Boolean = False
                        While allDone = False
                            ' Each search prefers one bin that covers the whole amount and
                            ' otherwise takes any bin with something left. The loop repeats until
                            ' the need is met or no source remains.
                            takeFromThisBin = findBINtoTakeStockOUTof(.SbID_WarehouseID, .qtyINcalc)
                            If Not IsNothing(takeFromThisBin) Then
                                If takeFromThisBin.qtyOUTcalc >= .qtyINcalc Then
                                    takeFromThisBin.qtyOUTcalc -= .qtyINcalc
                                    addStockMovement(kvp.Value, takeFromThisBin, .qtyINcalc)
                                    .qtyINcalc = 0
                                    allDone = True
                                Else
                                    .qtyINcalc -= takeFromThisBin.qtyOUTcalc
                                    addStockMovement(kvp.Value, takeFromThisBin, takeFromThisBin.qtyOUTcalc)
                                    takeFromThisBin.qtyOUTcalc = 0

                                End If
                            Else
                                allDone = True 'nothing more to take from.
                            End If

                        End While
                        If .qtyINcalc <> 0 Then
                            setLastPos("", "processStockTake:Stage 20 " & kvp.Value.excelRow)
                            'still some left, try for the whole stock coe
                            allDone = False
                            While allDone = False
                                ' Warehouse key 0 makes findBINtoTakeStockOUTof match every line
                                ' of the stock item, so moves can cross warehouses.
                                takeFromThisBin = findBINtoTakeStockOUTof(0, .qtyINcalc)
                                If Not IsNothing(takeFromThisBin) Then
                                    If takeFromThisBin.qtyOUTcalc >= .qtyINcalc Then
                                        takeFromThisBin.qtyOUTcalc -= .qtyINcalc
                                        addStockMovement(kvp.Value, takeFromThisBin, .qtyINcalc)
                                        .qtyINcalc = 0
                                        allDone = True
                                    Else
                                        .qtyINcalc -= takeFromThisBin.qtyOUTcalc
                                        addStockMovement(kvp.Value, takeFromThisBin, takeFromThisBin.qtyOUTcalc)
                                        takeFromThisBin.qtyOUTcalc = 0

                                    End If
                                Else
                                    allDone = True 'nothing more to take from.
                                End If

                            End While

                        End If
                    End If
                End With


            Next
        End If

        ' Leftovers: any IN not covered by a move is queued as found stock, and any OUT not used
        ' is queued as a write-off under WOCategory.
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            With kvp.Value
                setLastPos("", "processStockTake:Stage 40 " & kvp.Value.excelRow)
                If .qtyINcalc > 0 Then
                    addStockFound(kvp.Value, .qtyINcalc)
                    .qtyINcalc = 0
                End If
                If .qtyOUTcalc > 0 Then
                    addStockWO(kvp.Value, .qtyOUTcalc)
                    .qtyOUTcalc = 0
                End If
            End With
        Next
    End Function

    Function processINandOUTs() As Boolean
        Dim totQtyToStockIN As Double = 0
        Dim totQtyToStockOUT As Double = 0
        Dim FirstRow As Long = 0
        Dim highestIN As Double = 0
        Dim highestOUT As Double = 0
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            With kvp.Value
                setLastPos("", "processINandOUTs:Stage 10 " & kvp.Value.excelRow)
                If .SbMovIn <> 0 Then
                    .qtyIN = .SbMovIn
                    .qtyINcalc = 0  'We wait until 
                    If .qtyIN > highestIN Then highestIN = .qtyIN
                    totQtyToStockIN += .qtyIN
                    FirstRow = .excelRow
                End If
            End With
        Next

        If totQtyToStockIN > 0 Then
            For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
                With kvp.Value
                    setLastPos("", "processINandOUTs:Stage 20 " & kvp.Value.excelRow)
                    If .SbMovOut = -1 Then
                        .qtyOUTcalc = 0
                        .qtyOUT = totQtyToStockIN
                        If .qtyOUT > highestOUT Then highestOUT = .qtyOUT
                    Else
                        If .SbMovOut > 0 Then
                            .qtyOUT = .SbMovOut
                            .qtyOUTcalc = 0
                            If .qtyOUT > highestOUT Then highestOUT = .qtyOUT
                        End If

                    End If
                    totQtyToStockOUT += .qtyOUT
                End With
            Next
        End If
        If totQtyToStockIN <> totQtyToStockOUT Then
            binLines(FirstRow).DataErrorText = "Total IN " & Format(totQtyToStockIN, acc.curDB.sysSettings.DP_StockQtyMask) & " and Total OUT " & Format(totQtyToStockOUT, acc.curDB.sysSettings.DP_StockQtyMask) & " does not agree."
            weHaveAnError = True
            Count_Error += 1


        End If

        Dim allOUTwilltakeAllOfOneBin As Boolean = False
        If highestOUT > highestIN Then allOUTwilltakeAllOfOneBin = True

        'make the stock movements
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            With kvp.Value
                setLastPos("", "processStockTake:Stage 40 " & kvp.Value.excelRow)
                If .qtyIN > 0 Then
                    addStockIN(kvp.Value, .qtyIN)
                    .qtyIN = 0
                End If
                If .qtyOUT > 0 Then
                    addStockOUT(kvp.Value, .qtyOUT)
                    .qtyOUT = 0
                End If
            End With
        Next


    End Function

    ''' <summary>
    ''' Movement-mode queuing. SbMovIn and SbMovOut give explicit quantities per bin, and an OUT of
    ''' -1 (from 'X') stands for the whole IN total. The IN and OUT totals must agree. INs are
    ''' paired with OUTs by the same matching as the stock take, and anything left unpaired is
    ''' queued as found stock or a write-off.
    ''' </summary>
    Function processINandOUT2s() As Boolean
        Dim totQtyToStockIN As Double = 0
        Dim totQtyToStockOUT As Double = 0
        Dim FirstRow As Long = 0
        Dim highestIN As Double = 0
        Dim highestOUT As Double = 0
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            With kvp.Value
                setLastPos("", "processINandOUTs:Stage 10 " & kvp.Value.excelRow)
                ' Any non-zero IN counts, negatives included. FirstRow ends up as the last such
                ' row, which is where a total mismatch is reported.
                If .SbMovIn <> 0 Then
                    .qtyIN = .SbMovIn
                    .qtyINcalc = .qtyIN  'We wait until 
                    If .qtyIN > highestIN Then highestIN = .qtyIN
                    totQtyToStockIN += .qtyIN
                    FirstRow = .excelRow
                End If
            End With
        Next

        ' OUTs are read only when some IN exists. With no IN at all, both totals stay 0 and
        ' nothing is queued.
        If totQtyToStockIN > 0 Then
            For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
                With kvp.Value
                    setLastPos("", "processINandOUTs:Stage 20 " & kvp.Value.excelRow)
                    ' Example: bin A has IN 5 and bin B has 'X' in OUT, so B's OUT becomes 5 and
                    ' the totals agree. If bin C also had OUT 2, the totals would be 5 and 7 and
                    ' the error below would be raised.
                    If .SbMovOut = -1 Then
                        .qtyOUTcalc = totQtyToStockIN
                        .qtyOUT = totQtyToStockIN
                        If .qtyOUT > highestOUT Then highestOUT = .qtyOUT
                    Else
                        If .SbMovOut > 0 Then
                            .qtyOUT = .SbMovOut
                            .qtyOUTcalc = .SbMovOut
                            If .qtyOUT > highestOUT Then highestOUT = .qtyOUT
                        End If

                    End If
                    totQtyToStockOUT += .qtyOUT


                End With
            Next
        End If
        ' A mismatch does not stop queuing. The adjustments are still built, so the confirmation
        ' window shows them beside the error, and processChanges then stops before posting.
        If totQtyToStockIN <> totQtyToStockOUT Then
            binLines(FirstRow).DataErrorText = "Total IN " & Format(totQtyToStockIN, acc.curDB.sysSettings.DP_StockQtyMask) & " and Total OUT " & Format(totQtyToStockOUT, acc.curDB.sysSettings.DP_StockQtyMask) & " does not agree."
            weHaveAnError = True
            Count_Error += 1

        End If

        'make the IN stock movements FIRST
        If totQtyToStockIN > 0 Then


            For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
                Dim takeFromThisBin As ImportSage200stkBin_BinLine
                setLastPos("", "processStockTake:Stage 10 " & kvp.Value.excelRow)
                With kvp.Value
                    ' Same pairing as processStockTake: same warehouse first, then any bin of the
                    ' item. Each pairing queues one bin-to-bin movement.
                    If .qtyINcalc > 0 Then 'we may have stock we can move from BIN to bin

                        Dim allDone As Boolean = False
                        While allDone = False
                            takeFromThisBin = findBINtoTakeStockOUTof(.SbID_WarehouseID, .qtyINcalc)
                            If Not IsNothing(takeFromThisBin) Then
                                If takeFromThisBin.qtyOUTcalc >= .qtyINcalc Then
                                    takeFromThisBin.qtyOUTcalc -= .qtyINcalc
                                    addStockMovement(kvp.Value, takeFromThisBin, .qtyINcalc)
                                    .qtyINcalc = 0
                                    allDone = True
                                Else
                                    .qtyINcalc -= takeFromThisBin.qtyOUTcalc
                                    addStockMovement(kvp.Value, takeFromThisBin, takeFromThisBin.qtyOUTcalc)
                                    takeFromThisBin.qtyOUTcalc = 0

                                End If
                            Else
                                allDone = True 'nothing more to take from.
                            End If

                        End While
                        If .qtyINcalc <> 0 Then
                            setLastPos("", "processStockTake:Stage 20 " & kvp.Value.excelRow)
                            'still some left, try for the whole stock coe
                            allDone = False
                            While allDone = False
                                takeFromThisBin = findBINtoTakeStockOUTof(0, .qtyINcalc)
                                If Not IsNothing(takeFromThisBin) Then
                                    If takeFromThisBin.qtyOUTcalc >= .qtyINcalc Then
                                        takeFromThisBin.qtyOUTcalc -= .qtyINcalc
                                        addStockMovement(kvp.Value, takeFromThisBin, .qtyINcalc)
                                        .qtyINcalc = 0
                                        allDone = True
                                    Else
                                        .qtyINcalc -= takeFromThisBin.qtyOUTcalc
                                        addStockMovement(kvp.Value, takeFromThisBin, takeFromThisBin.qtyOUTcalc)
                                        takeFromThisBin.qtyOUTcalc = 0

                                    End If
                                Else
                                    allDone = True 'nothing more to take from.
                                End If

                            End While

                        End If
                    End If
                End With


            Next
        End If

        'make the stock movements
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            With kvp.Value
                setLastPos("", "processStockTake:Stage 40 " & kvp.Value.excelRow)
                ' Whatever the pairing did not use is queued as found stock or a write-off, as in
                ' the stock take.
                If .qtyINcalc > 0 Then
                    addStockFound(kvp.Value, .qtyINcalc)
                    .qtyINcalc = 0
                End If
                If .qtyOUTcalc > 0 Then
                    addStockWO(kvp.Value, .qtyOUTcalc)
                    .qtyOUTcalc = 0
                End If
            End With
        Next


    End Function

    ''' <summary>
    ''' Queues a bin-to-bin move. The key is the next count, so entries keep their creation order,
    ''' and the row recorded is the receiving bin's.
    ''' </summary>
    Private Sub addStockMovement(ByVal BinIN As ImportSage200stkBin_BinLine, ByVal BinOUT As ImportSage200stkBin_BinLine, qty As Double)
        Dim setAdj As New ImportSage200stkBin_binADJ
        With setAdj
            .BinIN = BinIN
            .BinOUT = BinOUT
            .qty = qty
            .type = ImportSage200stkBin_binADJ_Type.Movement
            .excelRow = BinIN.excelRow
        End With
        binADJ.Add(binADJ.Count + 1, setAdj)
    End Sub

    ''' <summary>
    ''' Single-bin adjustments keep their bin in BinIN whatever the direction. showConfirmation and
    ''' the post methods read BinIN for all of them.
    ''' </summary>
    Private Sub addStockIN(ByVal Bin As ImportSage200stkBin_BinLine, ByVal qty As Double)
        Dim setAdj As New ImportSage200stkBin_binADJ
        With setAdj
            .BinIN = Bin
            .qty = qty
            .type = ImportSage200stkBin_binADJ_Type.movIN
            .excelRow = Bin.excelRow
        End With
        binADJ.Add(binADJ.Count + 1, setAdj)
    End Sub

    ''' <summary>
    ''' The bin giving up stock is stored in BinIN. postMoveQty reads it from there for an internal
    ''' OUT.
    ''' </summary>
    Private Sub addStockOUT(ByVal Bin As ImportSage200stkBin_BinLine, ByVal qty As Double)
        Dim setAdj As New ImportSage200stkBin_binADJ
        With setAdj
            .BinIN = Bin
            .qty = qty
            .type = ImportSage200stkBin_binADJ_Type.movOUT
            .excelRow = Bin.excelRow
        End With
        binADJ.Add(binADJ.Count + 1, setAdj)
    End Sub

    ''' <summary>
    ''' Queues a write-off. postWo later adds WOCategory to it.
    ''' </summary>
    Private Sub addStockWO(ByVal Bin As ImportSage200stkBin_BinLine, ByVal qty As Double)
        Dim setAdj As New ImportSage200stkBin_binADJ
        With setAdj
            .BinIN = Bin
            .qty = qty
            .type = ImportSage200stkBin_binADJ_Type.Wo
            .excelRow = Bin.excelRow
        End With
        binADJ.Add(binADJ.Count + 1, setAdj)
    End Sub

    ''' <summary>
    ''' Queues stock found in the bin. postFound posts it as a plain adjustment in.
    ''' </summary>
    Private Sub addStockFound(ByVal Bin As ImportSage200stkBin_BinLine, ByVal qty As Double)
        Dim setAdj As New ImportSage200stkBin_binADJ
        With setAdj
            .BinIN = Bin
            .qty = qty
            .type = ImportSage200stkBin_binADJ_Type.Found
            .excelRow = Bin.excelRow
        End With
        binADJ.Add(binADJ.Count + 1, setAdj)
    End Sub

    ''' <summary>
    ''' Scans binLines twice. The first scan looks for a line in the warehouse (0 means any) whose
    ''' remaining OUT covers the whole amount. The second takes any such line with OUT left. Nothing
    ''' is returned when no line has OUT left, which ends the callers' loops. Example: a need of 4
    ''' with remaining OUTs of 2 and 6 gets the 6, and a need of 8 gets the first line, the 2.
    ''' </summary>
    Private Function findBINtoTakeStockOUTof(ByVal WarehouseID As Long, ByVal qtyOUTtoFind As Double) As ImportSage200stkBin_BinLine
        'find a BIn in the Warehouse qith the qtyOUTtoFind available
        findBINtoTakeStockOUTof = Nothing
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            With kvp.Value
                setLastPos("", "findBINtoTakeStockOUTof:Stage 10 " & kvp.Value.excelRow)
                Dim WarehouseMatch As Boolean = False
                If WarehouseID = 0 Then
                    WarehouseMatch = True
                Else
                    If WarehouseID = .SbID_WarehouseID Then WarehouseMatch = True
                End If

                If WarehouseMatch Then
                    If .qtyOUTcalc >= qtyOUTtoFind Then
                        Return kvp.Value
                    End If
                End If

            End With
        Next
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
            setLastPos("", "findBINtoTakeStockOUTof:Stage 20 " & kvp.Value.excelRow)
            With kvp.Value
                Dim WarehouseMatch As Boolean = False
                If WarehouseID = 0 Then
                    WarehouseMatch = True
                Else
                    If WarehouseID = .SbID_WarehouseID Then WarehouseMatch = True
                End If

                If WarehouseMatch Then
                    If .qtyOUTcalc > 0 Then
                        Return kvp.Value
                    End If
                End If
            End With
        Next

    End Function

    ''' <summary>
    ''' Builds an HTML summary of the queued adjustments for this stock code, in tables for
    ''' write-offs, found stock, moves and in/out moves. It lists row errors when weHaveAnError is
    ''' set, then shows the window. It returns True on OK, or at once when confirmation is off. Any
    ''' other reply leaves the default False and brings the status window back.
    ''' </summary>
    Function showConfirmation() As Boolean
        Dim ret As String, Hd As String
        If showConformation Then
            setLastPos("", "showConfirmation:Stage 10 ")

            ret = ""
            Hd = ""
            ' Each summary object collects the lines of one table. GetSummaryTxt below writes them
            ' into the HTML in the order write-off, IN, move, in/out.
            Dim sumWrtOfSTK As New ImportTransSummaryStkBin("Write Off", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim sumINSTK As New ImportTransSummaryStkBin("IN", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim sumMOVSTK As New ImportTransSummaryStkBin("Movement", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim sumMOVSTK_INOUT As New ImportTransSummaryStkBinInOut("Movement", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)

            For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_binADJ) In binADJ
                With kvp.Value

                    Dim h As String = ""
                    Select Case .type
                        Case ImportSage200stkBin_binADJ_Type.Found
                            ' The batch/serial text is cut to 40 characters for display only, and
                            ' postings carry the full value.
                            If .BinIN.SbBatSerial <> "" Then
                                h = .BinIN.SbLoc & " - " & .BinIN.SbLocBin & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>Bat:" & Left(.BinIN.SbBatSerial, 40) & "</small>"
                            Else
                                h = .BinIN.SbLoc & " - " & .BinIN.SbLocBin
                            End If
                            sumINSTK.AddItem(h, .qty)
                        Case ImportSage200stkBin_binADJ_Type.Wo
                            If .BinIN.SbBatSerial <> "" Then
                                h = .BinIN.SbLoc & " - " & .BinIN.SbLocBin & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>Bat:" & Left(.BinIN.SbBatSerial, 40) & "</small>"
                            Else
                                h = .BinIN.SbLoc & " - " & .BinIN.SbLocBin
                            End If
                            sumWrtOfSTK.AddItem(h, .qty)
                        Case ImportSage200stkBin_binADJ_Type.Movement
                            If .BinIN.SbBatSerial <> "" Then
                                ' A movement line reads "from bin -> to bin", taking the source
                                ' from BinOUT and the target from BinIN.
                                h = .BinOUT.SbLoc & " - " & .BinOUT.SbLocBin & " -> " & .BinIN.SbLoc & " - " & .BinIN.SbLocBin & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>Bat:" & Left(.BinIN.SbBatSerial, 40) & "</small>"
                            Else
                                h = .BinOUT.SbLoc & " - " & .BinOUT.SbLocBin & " -> " & .BinIN.SbLoc & " - " & .BinIN.SbLocBin
                            End If
                            sumMOVSTK.AddItem(h, .qty)

                        Case ImportSage200stkBin_binADJ_Type.movIN
                            If .BinIN.SbBatSerial <> "" Then
                                h = "IN " & .BinIN.SbLoc & " - " & .BinIN.SbLocBin & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>Bat:" & Left(.BinIN.SbBatSerial, 40) & "</small>"
                            Else
                                h = "IN " & .BinIN.SbLoc & " - " & .BinIN.SbLocBin
                            End If
                            ' In/out moves share one table with separate IN and OUT columns, and 0
                            ' fills the column that does not apply.
                            sumMOVSTK_INOUT.AddItem(h, .qty, 0)
                        Case ImportSage200stkBin_binADJ_Type.movOUT
                            If .BinIN.SbBatSerial <> "" Then
                                h = "OUT " & .BinIN.SbLoc & " - " & .BinIN.SbLocBin & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>Bat:" & Left(.BinIN.SbBatSerial, 40) & "</small>"
                            Else
                                h = "OUT " & .BinIN.SbLoc & " - " & .BinIN.SbLocBin
                            End If
                            sumMOVSTK_INOUT.AddItem(h, 0, .qty)

                    End Select
                End With
            Next

            Dim HTMLsumm As New HTMLSummary
            With HTMLsumm
                LastErrorPosition2 = "showConfirmation stage 10"
                .StartSummary()


                .AppendLine("Stock movement in company:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b><br><br>")

                .AppendLineWithTitle("Stock Item:", CurrentStockCode)
                sumWrtOfSTK.GetSummaryTxt(HTMLsumm, "Write Off", "WO Qty")
                sumINSTK.GetSummaryTxt(HTMLsumm, "IN", "IN Qty")
                sumMOVSTK.GetSummaryTxt(HTMLsumm, "Move", "Qty")
                sumMOVSTK_INOUT.GetSummaryTxt(HTMLsumm, "Move", "IN", "OUT")


                ' Row errors are listed under the summary so the user sees them before deciding.
                ' processChanges still stops after the window while weHaveAnError is set.
                If weHaveAnError Then
                    .AppendLine("<strong>We have the following errors:</strong>")
                    For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_BinLine) In binLines
                        With kvp.Value
                            If .DataErrorText <> "" Then
                                HTMLsumm.AppendLineWithTitle("Row " & .excelRow, .DataErrorText)
                            End If
                        End With
                    Next

                End If
                .AppendLine("")
                .AppendLine("</br>")

                Dim extra As String = registration.profeaturesList.GetBottomRegText
                If extra <> "" Then .AppendLine(extra)

                .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>")


                .EndSummary()

            End With

            If weHaveAnError Then Hd = "Errors shown in RED"
            windowManager.frmStatusTempHide()
            Dim StoreName As String = "StkBin"
            If stkTakeMapped Then StoreName = "StkBinTake"
            If stkIN_OUTmapped Then StoreName = "StkBinINOUT"
            Dim sdo = New zWindowManager.SummaryDisplayOptionsClass
            sdo.ErrorText = Hd
            ' Only the exact reply "OK" confirms. The developer notes are appended to the shown
            ' text when GetDevNotesIfNeedBe returns any.
            If windowManager.frmSummaryDisplay(StoreName, False, "Post Stock Take:" & CurrentStockCode, HTMLsumm.GetText & templateStructure.tagDefinitions.GetDevNotesIfNeedBe, sdo) = "OK" Then
                showConfirmation = True
            Else
                windowManager.frmStatusTempShowAgain()
            End If
        Else
            showConfirmation = True
        End If
    End Function



    ''' <summary>
    ''' Posts every queued adjustment, one Sage transaction each, choosing the post method by type.
    ''' A failed posting marks its lines and sets weHaveAnError but does not stop the remaining
    ''' postings, and the result is True either way.
    ''' </summary>
    Function processMovements() As Boolean
        For Each kvp As KeyValuePair(Of Long, ImportSage200stkBin_binADJ) In binADJ
            With kvp.Value
                Select Case kvp.Value.type
                    Case ImportSage200stkBin_binADJ_Type.Found
                        setLastPos("", "processMovements:posting ADJ postFound:" & kvp.Value.BinIN.excelRow)
                        postFound(kvp.Value)
                    Case ImportSage200stkBin_binADJ_Type.Wo
                        setLastPos("", "processMovements:posting ADJ postWo:" & kvp.Value.BinIN.excelRow)
                        postWo(kvp.Value)
                    Case ImportSage200stkBin_binADJ_Type.Movement
                        setLastPos("", "processMovements:posting ADJ postMovement:" & kvp.Value.BinIN.excelRow)
                        postMovement(kvp.Value)

                    Case ImportSage200stkBin_binADJ_Type.movIN
                        setLastPos("", "processMovements:posting ADJ moveIN:" & kvp.Value.BinIN.excelRow)
                        postMoveQty(kvp.Value, Sage200postADJ.Sage200ADJType.adjIntIN, "IN " & kvp.Value.qty)
                    Case ImportSage200stkBin_binADJ_Type.movOUT
                        setLastPos("", "processMovements:posting ADJ moveOUT:" & kvp.Value.BinIN.excelRow)
                        postMoveQty(kvp.Value, Sage200postADJ.Sage200ADJType.adjIntOUT, "OUT " & kvp.Value.qty)


                End Select
            End With
        Next

        Return True
    End Function


    ''' <summary>
    ''' Posts a single-bin internal IN or OUT of adjLine.qty for the current stock code, dated
    ''' today. Success marks the bin UPDATED with desc, for example "IN 5". Failure stores the
    ''' returned message on the bin and sets ADJfailed, which keeps writebackToExcel from refreshing
    ''' that row's CRC.
    ''' </summary>
    Private Function postMoveQty(ByVal adjLine As ImportSage200stkBin_binADJ, ByVal THAdjType As Sage200postADJ.Sage200ADJType, ByVal desc As String)
        Dim postADJ As New Sage200postADJ
        postADJ.init()
        postADJ.ResetLine()
        postADJ.ignoreInsufficientFreeStockException = SW_ignoreInsufficientFreeStockException
        postADJ.ignoreStockLevelBelowZeroException = SW_ignoreStockLevelBelowZeroException

        With postADJ.header
            .THTransDate = Today
            .THAdjType = THAdjType
            .THTranRef = ADJref
            .THTranRef2 = ADJref2
        End With
        With postADJ.line
            .TLStock = CurrentStockCode
            .TLQty = adjLine.qty
            .TLLoc = adjLine.BinIN.SbLoc
            .TLBin = adjLine.BinIN.SbLocBin
            .TLDetails = "PT StockTake Movement"
            .SerBat.TLBatSerial = adjLine.BinIN.SbBatSerial

            Dim errorReturn As String = ""
            Dim res = postADJ.PostTransaction(errorReturn)
            ' Failure is detected by a non-empty error string, not by the value PostTransaction
            ' returns.
            If errorReturn <> "" Then
                adjLine.BinIN.DataErrorText = errorReturn
                weHaveAnError = True
                Count_Error += 1
                adjLine.BinIN.ADJfailed = True
                Return False
            Else
                adjLine.BinIN.excelUPDATED = True
                adjLine.BinIN.setExtraPostedDesc(desc)
                Count_Update += 1
                If stkTakeMapped Then adjLine.BinIN.setQtyHasBeenUpdated()

                Return True
            End If
        End With

    End Function


    ''' <summary>
    ''' Posts a move as one internal-IN transaction into BinIN, with BinOUT's location and bin as
    ''' the contra, so one posting both adds and removes stock. Both rows are marked on success. On
    ''' failure both get ADJfailed, so neither CRC is refreshed.
    ''' </summary>
    Private Function postMovement(ByVal adjLine As ImportSage200stkBin_binADJ)
        Dim postADJ As New Sage200postADJ
        postADJ.init()
        postADJ.ignoreInsufficientFreeStockException = SW_ignoreInsufficientFreeStockException
        postADJ.ignoreStockLevelBelowZeroException = SW_ignoreStockLevelBelowZeroException
        postADJ.ResetLine()

        With postADJ.header
            .THTransDate = Today
            .THAdjType = Sage200postADJ.Sage200ADJType.adjIntIN
            .THTranRef = ADJref
            .THTranRef2 = ADJref2
        End With
        With postADJ.line
            .TLStock = CurrentStockCode
            .TLQty = adjLine.qty
            .TLLoc = adjLine.BinIN.SbLoc
            .TLBin = adjLine.BinIN.SbLocBin
            .TLContraLoc = adjLine.BinOUT.SbLoc
            .TLContraBin = adjLine.BinOUT.SbLocBin
            .TLDetails = "PT StockTake Movement"
            .SerBat.TLBatSerial = adjLine.BinIN.SbBatSerial

            Dim errorReturn As String = ""
            Dim res = postADJ.PostTransaction(errorReturn)
            If errorReturn <> "" Then
                adjLine.BinIN.DataErrorText = errorReturn
                weHaveAnError = True
                Count_Error += 1
                adjLine.BinIN.ADJfailed = True
                adjLine.BinOUT.ADJfailed = True
                Return False
            Else
                adjLine.BinIN.excelUPDATED = True
                adjLine.BinIN.setExtraPostedDesc("IN " & .TLQty)
                adjLine.BinOUT.excelUPDATED = True
                adjLine.BinOUT.setExtraPostedDesc("OUT " & .TLQty)
                Count_Update += 1
                If stkTakeMapped Then adjLine.BinIN.setQtyHasBeenUpdated()
                If stkTakeMapped Then adjLine.BinOUT.setQtyHasBeenUpdated()

                Return True
            End If
        End With

    End Function

    ''' <summary>
    ''' Posts a write-off from the bin under the WOCategory that validateTags checked. The bin is
    ''' marked with "WO" and the quantity on success.
    ''' </summary>
    Private Function postWo(ByVal adjLine As ImportSage200stkBin_binADJ)
        Dim postADJ As New Sage200postADJ
        postADJ.init()
        postADJ.ignoreInsufficientFreeStockException = SW_ignoreInsufficientFreeStockException
        postADJ.ignoreStockLevelBelowZeroException = SW_ignoreStockLevelBelowZeroException
        postADJ.ResetLine()

        With postADJ.header
            .THTransDate = Today
            .THAdjType = Sage200postADJ.Sage200ADJType.adjWO
            .THTranRef = ADJref
            .THTranRef2 = ADJref2
        End With
        With postADJ.line
            .TLStock = CurrentStockCode
            .TLQty = adjLine.qty
            .TLLoc = adjLine.BinIN.SbLoc
            .TLBin = adjLine.BinIN.SbLocBin
            .TLWOCategory = WOCategory
            .TLDetails = "PT StockTake WO"
            .SerBat.TLBatSerial = adjLine.BinIN.SbBatSerial

            Dim errorReturn As String = ""
            Dim res = postADJ.PostTransaction(errorReturn)
            If errorReturn <> "" Then
                adjLine.BinIN.DataErrorText = errorReturn
                weHaveAnError = True
                Count_Error += 1
                adjLine.BinIN.ADJfailed = True
                Return False
            Else
                adjLine.BinIN.excelUPDATED = True
                adjLine.BinIN.setExtraPostedDesc("WO " & .TLQty)
                Count_Update += 1
                If stkTakeMapped Then adjLine.BinIN.setQtyHasBeenUpdated()
                Return True
            End If
        End With

    End Function

    ''' <summary>
    ''' Posts found stock as a plain adjustment in to the bin, with the quantity in the row's extra
    ''' status text on success.
    ''' </summary>
    Private Function postFound(ByVal adjLine As ImportSage200stkBin_binADJ)
        Dim postADJ As New Sage200postADJ
        postADJ.init()
        postADJ.ignoreInsufficientFreeStockException = SW_ignoreInsufficientFreeStockException
        postADJ.ignoreStockLevelBelowZeroException = SW_ignoreStockLevelBelowZeroException
        postADJ.ResetLine()

        With postADJ.header
            .THTransDate = Today
            .THAdjType = Sage200postADJ.Sage200ADJType.adjIN
            .THTranRef = ADJref
            .THTranRef2 = ADJref2
        End With
        With postADJ.line
            .TLStock = CurrentStockCode
            .TLQty = adjLine.qty
            .TLLoc = adjLine.BinIN.SbLoc
            .TLBin = adjLine.BinIN.SbLocBin
            .TLDetails = "PT StockTake Found"
            .SerBat.TLBatSerial = adjLine.BinIN.SbBatSerial

            Dim errorReturn As String = ""
            Dim res = postADJ.PostTransaction(errorReturn)
            If errorReturn <> "" Then
                adjLine.BinIN.DataErrorText = errorReturn
                weHaveAnError = True
                adjLine.BinIN.ADJfailed = True
                Count_Error += 1
                Return False
            Else

                adjLine.BinIN.excelUPDATED = True
                adjLine.BinIN.setExtraPostedDesc("IN " & .TLQty)
                Count_Update += 1
                If stkTakeMapped Then adjLine.BinIN.setQtyHasBeenUpdated()
                Return True
            End If
        End With

    End Function


End Class
