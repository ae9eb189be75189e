' Imports spreadsheet rows as stock adjustments into the accounting company and posts them one
' line at a time. The caller runs the steps in order: startByGettingsSettings loads the switches,
' StartTransaction makes a fresh header and empties the line store, ValidateHeaderValues selects
' the company and adjustment type and checks header cells, ImportOverideHeaderonLines applies
' per-row header overrides, and Import_Line turns the current row into a transLinesObj.
' validateAndConfirm builds the HTML summary, gets the user's answer and calls PostTransaction.
' PostTransaction hands each line to the shared postAdj poster and writes POSTED or ERROR into the
' row's posted column. Soft row problems go through AddErrorToRow, which marks the line and raises
' the header ErrorCount; hard problems stop the row before it is stored.
Imports Sage.Accounting.Stock


''' <summary>
''' One instance carries a transaction's state across many calls. The postAdj header type chosen in
''' ValidateHeaderValues decides the in/out direction, contra handling and summary text for every
''' line that follows.
''' </summary>
Public Class Sage200Import_TransADJ

    ''' <summary>
    ''' Supplies the date check used by row overrides and the reference write after a successful
    ''' post.
    ''' </summary>
    Dim transFunctions As New zTransactionFunctions
    Dim importType As zSage200ImportType
    ''' <summary>
    ''' Replaced by a new object on each StartTransaction, so ErrorCount, HasJobEntries and
    ''' HasSerialBatch start from their defaults for every transaction. ValidateHeaderValues writes
    ''' into it without a null check, so StartTransaction must run first.
    ''' </summary>
    Dim transHeader As transHeaderObj           'We put the first header in
    ''' <summary>
    ''' Filled only by Import_Line, with keys from transLineCount. Both the summary loop and
    ''' PostTransaction walk this store.
    ''' </summary>
    Dim transLines As New Dictionary(Of Long, transLinesObj)  'and lines here
    ''' <summary>
    ''' Only ever incremented, never reset by StartTransaction. Keys therefore keep rising over the
    ''' instance's life and stay unique after transLines.Clear().
    ''' </summary>
    Dim transLineCount As Long = 0

    ''' <summary>
    ''' A single poster is reused for the whole transaction. init runs in ValidateHeaderValues,
    ''' ResetLine runs before each line in PostTransaction, and its header.THAdjType and
    ''' IsOutMovement drive the branching here.
    ''' </summary>
    Dim postAdj As Sage200postADJ = New Sage200postADJ

    ''' <summary>
    ''' All switches start False and are set only in startByGettingsSettings. Those gated by
    ''' registration.isProVersion keep their previous value when that check returns False.
    ''' </summary>
    Dim SW_displaySummary As Boolean = False
    Dim SW_enforceJobCostingEntry As Boolean = False
    Dim SW_ignoreInsufficientFreeStockException As Boolean = False
    Dim SW_ignoreStockLevelBelowZeroException As Boolean = False
    Dim SW_createBinsIfNeedBe As Boolean = False
    Dim SW_CreateWarehouseRecIfNeedBe As Boolean = False
    Dim SW_createBatchesIfNeedBe As Boolean = False

    ''' <summary>
    ''' Holds the first two characters of the header transaction type text. For example, a type text
    ''' beginning "WO" leaves "WO" here.
    ''' </summary>
    Public PostingTypeToUsage As String = ""
    ''' <summary>
    ''' Set only when tag 31 has a sheet column. When it stays False, Import_Line gives every line
    ''' the bin name "Unspecified".
    ''' </summary>
    Dim isMapped_TLBin As Boolean = False
    ''' <summary>
    ''' The contra-bin equivalent for tag 40. With no mapped column, "Unspecified" is used only on
    ''' lines that have a contra location.
    ''' </summary>
    Dim isMapped_TLContraBin As Boolean = False

#Region "subs"

    ''' <summary>
    ''' Stores the import type passed by the caller; no other setup happens here.
    ''' </summary>
    Sub New(ByVal _importType As zSage200ImportType)
        importType = _importType
    End Sub

    ''' <summary>
    ''' Resets per-transaction state. Both branches end with a new header object, and the lines are
    ''' cleared so lines from a previous transaction are never posted again.
    ''' </summary>
    Public Sub StartTransaction()
        If IsNothing(transHeader) Then
            transHeader = New transHeaderObj
        Else
            transHeader = Nothing
            transHeader = New transHeaderObj
        End If

        ' Header cell values are reloaded for this transaction right after the new header object
        ' exists and before any lines are gathered.
        templateStructControl.ReadTransHeaderValues()
        transLines.Clear()
    End Sub

    ''' <summary>
    ''' Reads the boolean switches by numeric setting index, each with a default of False. It must
    ''' run before Import_Line and validateAndConfirm, which read these fields, and it also copies
    ''' the two ignore switches onto postAdj so the poster sees the same choices.
    ''' </summary>
    Public Sub startByGettingsSettings()

        SW_displaySummary = a1SheetSettings.GetSettingA1(14, zA1SheetSettings.a1DataTypes.a1boolean, False)

        ' This switch is read only when the registration check returns True; otherwise it keeps
        ' whatever value it already had.
        If registration.isProVersion("Enforce Project and Cost Code entry", False) Then
            SW_enforceJobCostingEntry = a1SheetSettings.GetSettingA1(12, zA1SheetSettings.a1DataTypes.a1boolean, False)
        End If
        SW_ignoreInsufficientFreeStockException = a1SheetSettings.GetSettingA1(56, zA1SheetSettings.a1DataTypes.a1boolean, False)
        SW_ignoreStockLevelBelowZeroException = a1SheetSettings.GetSettingA1(57, zA1SheetSettings.a1DataTypes.a1boolean, False)

        ' The poster keeps its own copy of both ignore switches. They must be set here again if
        ' they change later.
        postAdj.ignoreInsufficientFreeStockException = SW_ignoreInsufficientFreeStockException
        postAdj.ignoreStockLevelBelowZeroException = SW_ignoreStockLevelBelowZeroException

        If registration.isProVersion("Create Warehouse rec for stock if need be.", False) Then
            SW_CreateWarehouseRecIfNeedBe = a1SheetSettings.GetSettingA1(71, zA1SheetSettings.a1DataTypes.a1boolean, False)
        End If
        If registration.isProVersion("Create Bins if need be", False) Then
            SW_createBinsIfNeedBe = a1SheetSettings.GetSettingA1(61, zA1SheetSettings.a1DataTypes.a1boolean, False)
        End If
        If registration.isProVersion("Create Batches if need be", False) Then
            SW_createBatchesIfNeedBe = a1SheetSettings.GetSettingA1(73, zA1SheetSettings.a1DataTypes.a1boolean, False)
        End If

        'Only if these are mapped do we actually enter bins in the sage imports.
        If templateStructure.tagDefinitions.GetTagByID(31).ExcelColumnNo > 0 Then
            ' A column number above zero means the tag is mapped to a sheet column. These flags
            ' are only ever set True, never cleared, so repeated calls on the same instance cannot
            ' unmap a bin column.
            isMapped_TLBin = True
        End If
        If templateStructure.tagDefinitions.GetTagByID(40).ExcelColumnNo > 0 Then
            isMapped_TLContraBin = True
        End If

    End Sub

    ''' <summary>
    ''' Checks header cells and fills transHeader. A bad company or adjustment type returns False at
    ''' once, because the later checks depend on both. Every other failure selects the cell, shows a
    ''' message and sets Success False but carries on, so all header problems are reported in one
    ''' pass.
    ''' </summary>
    Public Function ValidateHeaderValues(ByVal TransactionStaus As zSage200TransactionStatus) As Boolean
        ' Runs before the adjustment type is set below, so the type for this transaction is
        ' applied to a freshly initialised poster.
        postAdj.init()

        Dim Success As Boolean = True
        Dim ErrText As String = ""

        Dim tmpStr As String
        'Check if Company value is valid
        Dim TmpOLE As Object = transHeaderMappings.GetHeaderCellValueByTagID(-10)
        Dim ErrTextCoName As String = ""
        ' Tag -10 holds the company code. Every acc.curDB lookup after this line runs against the
        ' company selected here, which is why it comes first.
        If acc.ChangeCompany(TmpOLE, ErrTextCoName) = False Then
            ' LastCellRef is the cell most recently read through transHeaderMappings. Selecting it
            ' puts the user on the offending header cell before the message appears.
            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
            MsgBox("INVALID Company '" & TmpOLE & "'", MsgBoxStyle.Critical, ApplicationName)
            Return False
        End If

        transHeader.TransactionType = transHeaderMappings.GetHeaderCellValueByTagID(25)
        ' SetADJTypeName turns the type text into postAdj.header.THAdjType. All later type checks
        ' in this class compare against that value, so a failure here ends validation.
        If postAdj.header.SetADJTypeName(transHeader.TransactionType, ErrText) = False Then
            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
            MsgBox(ErrText, MsgBoxStyle.Critical, ApplicationName)
            Return False
        End If
        PostingTypeToUsage = Left(transHeader.TransactionType, 2)

        'Header a/c is only required if GR or FO
        If transHeaderMappings.IsHeaderTagIDinHeader(46) Then
            ' The account is read only when tag 46 is present in the header, and the customer
            ' check applies only to the FO out type. A blank reference fails through the explicit
            ' empty test.
            transHeader.THAccRef = transHeaderMappings.GetHeaderCellValueByTagID(46)
            If postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjFOCOUT Then
                If acc.curDB.customer.validate(transHeader.THAccRef, ErrText, SageLine200Customer.custFilters.none) = False Or transHeader.THAccRef = "" Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("You must specify a valid Customer account." & vbCrLf & vbCrLf & "Add tag THAccRef to the header to specify the Customer Account for Stock Adjustment type FO - Free of Charge", MsgBoxStyle.Critical, ApplicationName)
                    Success = False
                End If
            End If
        End If
        'Default location
        transHeader.THDefaultLoc = transHeaderMappings.GetHeaderCellValueByTagID(61)
        ' An empty default location is allowed and skips the check. When it is set and valid,
        ' Import_Line gives it to lines that have no location of their own.
        If transHeader.THDefaultLoc <> "" Then
            If acc.curDB.stock.lookup.location.validate(transHeader.THDefaultLoc, ErrText, False) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("You must specify a valid default location.", MsgBoxStyle.Critical, ApplicationName)
                Success = False
            End If
        End If

        ' Runs whether or not tag 46 is in the header. For the goods-return type with no account
        ' tag, THAccRef keeps its empty default, the empty test fails, and the message tells the
        ' user to add the tag.
        If postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjRetGoodsOUT Then
            If acc.curDB.supplier.validate(transHeader.THAccRef, ErrText) = False Or transHeader.THAccRef = "" Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("You must specify a valid Supplier account." & vbCrLf & vbCrLf & "Add tag THAccRef to the header to specify the Supplier Account for Stock Adjustment type GR - Goods Return", MsgBoxStyle.Critical, ApplicationName)
                Success = False
            End If
        End If

        ' Tag 45 is the write-off category. For the WO and stock-take types, "#INVALID" from
        ' readHeaderValue means the category is missing, which is an error. Other types accept any
        ' readable value and otherwise keep the empty default.
        If transHeaderMappings.IsHeaderTagIDinHeader(45) Then
            If postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjWO Or postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjStkAdj Then
                Dim tmStrTest As String = transHeaderMappings.readHeaderValue(45, 0, False)
                If tmStrTest = "#INVALID" Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("You must specify a Write off category." & vbCrLf & vbCrLf & "Add tag THWoCategory.  This can be placed in header or lines of sheet.", MsgBoxStyle.Critical, ApplicationName)
                    Success = False
                End If
                transHeader.THWoCategory = tmStrTest
            Else
                tmpStr = transHeaderMappings.readHeaderValue(45, 0, False)
                If tmpStr <> "#INVALID" Then
                    transHeader.THWoCategory = tmpStr
                End If
            End If
            ' A non-empty category, from either branch, is checked against the write-off category
            ' lookup.
            If transHeader.THWoCategory <> "" Then
                If acc.curDB.stock.lookup.adjWOcategories.validate(transHeader.THWoCategory, ErrText) = False Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox(ErrText, MsgBoxStyle.Critical, ApplicationName)
                    Success = False
                End If
            End If
        End If

        ' Tags 14 and 32 are copied as read, without validation. Row overrides may replace them
        ' later.
        transHeader.THTranRef = transHeaderMappings.GetHeaderCellValueByTagID(14)
        transHeader.THTranRef2 = transHeaderMappings.GetHeaderCellValueByTagID(32)
        'Transaction Date
        transHeader.THTransDate = transHeaderMappings.GetHeaderCellValueByTagID(13)
        'Project
        transHeader.THProject = transHeaderMappings.GetHeaderCellValueByTagID(8)
        ' When the value contains "/", ExtractCode picks the project code out of the combined
        ' text, and only that code is validated. The check is limited to live job-cost projects.
        If IsNothing(transHeader.THProject) = False Then
            Dim ExtractedName As String = ""
            If InStr(transHeader.THProject, "/", CompareMethod.Text) > 0 Then
                Dim ProjPhase As String = transHeader.THProject
                transHeader.THProject = Tools.Text.ExtractCode(ProjPhase, True, "/")
                ExtractedName = ProjPhase
            End If
            If acc.curDB.jobCosting.project.validate(transHeader.THProject, ErrText, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("Please enter valid Project code", MsgBoxStyle.Critical, ApplicationName)
                Success = False
            End If
        End If


        ' Reaching this line means the company and type are valid; Success reflects the remaining
        ' checks.
        Return Success
    End Function

    ''' <summary>
    ''' Applies row-level overrides for the current row, templateStructure.RowCurrent, so the caller
    ''' must position the row first. A failed company switch returns False at once. Other failures
    ''' select the cell and set Success False, and processing continues.
    ''' </summary>
    Public Function ImportOverideHeaderonLines() As Boolean
        'reeimport Overide Header.
        Dim Success As Boolean = True
        ' A blank multi-company code leaves the company chosen in ValidateHeaderValues in place.
        Dim tmpOLE As String = templateStructControl.GetMultiCompanyCodeFromRow(templateStructure.RowCurrent, True)
        If tmpOLE <> "" Then
            Dim ErrTextCoName As String = ""
            If acc.ChangeCompany(tmpOLE, ErrTextCoName) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("INVALID Company '" & tmpOLE & "'", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If
        End If
        Dim QtyHeaderOveridesFound As Long = 0

        Dim Errtext As String = ""

        ' Only override tags that have a mapped column are read. Each value is also stored in the
        ' override entry's HeaderValue, whatever the tag's name.
        For Each kvpHO As KeyValuePair(Of Long, zTagOverideHeader) In templateStructure.PointerToTagsOverideHeader
            Dim TagID As Long = kvpHO.Key
            Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(TagID)
            If tag.ExcelColumnNo > 0 Then
                Dim tmpVal As String = templateStructure.TagRowImportGet(TagID, False)
                kvpHO.Value.HeaderValue = tmpVal
                ' Only these five names change transHeader. Any other override tag just records
                ' HeaderValue.
                Select Case tag.PostransName
                    Case "THAccRef"
                        transHeader.THAccRef = tmpVal
                        ' Mirrors the header rule: only the FO out type requires a valid customer,
                        ' and a blank cell fails.
                        If postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjFOCOUT Then
                            If acc.curDB.customer.validate(transHeader.THAccRef, Errtext, SageLine200Customer.custFilters.none) = False Or transHeader.THAccRef = "" Then
                                ' Unlike the header checks, this selects the exact row and column
                                ' of the bad override cell.
                                excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, tag.ExcelColumnNo)
                                MsgBox("You must specify a valid Customer account in " & tag.ExcelColumnLetter & templateStructure.RowCurrent & vbCrLf &
                                       vbCrLf &
                                       " to specify the Customer Account for Stock Adjustment type FO - Free of Charge", MsgBoxStyle.Critical, ApplicationName)
                                Success = False
                            End If
                        End If


                    Case "THWoCategory"
                        ' For other adjustment types, a category cell on the row is ignored
                        ' entirely and the header value stands.
                        If postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjWO Or postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjStkAdj Then
                            transHeader.THWoCategory = tmpVal
                            If acc.curDB.stock.lookup.adjWOcategories.validate(transHeader.THWoCategory, Errtext) = False Then
                                excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, tag.ExcelColumnNo)
                                MsgBox(Errtext, MsgBoxStyle.Critical, ApplicationName)
                                Success = False
                            End If
                        End If

                    Case "THTranRef"
                        transHeader.THTranRef = tmpVal
                    Case "THTranRef2"
                        transHeader.THTranRef2 = tmpVal
                    Case "THTransDate"
                        transHeader.THTransDate = templateStructure.TagRowImportGet(TagID, False)
                        ' ValidateDate is given a label and the date. This method itself only
                        ' selects the cell and clears Success.
                        If transFunctions.ValidateDate("Transaction Date", transHeader.THTransDate) = False Then
                            excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, tag.ExcelColumnNo)
                            Success = False
                        End If
                End Select
            End If
            tag = Nothing
        Next

        Return Success
    End Function

    ''' <summary>
    ''' Builds one transLinesObj from the current row and stores it. It returns True only when the
    ''' line is added. An invalid stock code, a missing bin that cannot be created, a failed
    ''' warehouse creation or a Cancel All answer jump to errHandler with False, and the row is not
    ''' stored. Problems recorded through AddErrorToRow still store the line. ApplEvalToLine forces
    ''' a quantity of 1 and fixed details text.
    ''' </summary>
    Public Function Import_Line(ByRef TransactionStaus As zSage200TransactionStatus, ApplEvalToLine As Boolean) As Boolean
        Dim Success As Boolean = False

        Dim line As New transLinesObj
        Dim QtyLineOveridesFound As Long = 0
        If DebugProblem_Flg Then LogDebugProblem_Flg("Import_Line")
        For Each kvp As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim tag As zTag = kvp.Value
            ' A tag flagged with STOPcode breaks into the debugger while this row is read.
            If tag.STOPcode Then Stop
            If tag.ProcessManuallyImport Then
                If tag.ExcelColumnNo > 0 Then
                    ' Records which tag is being read so an error report can name it.
                    LastErrorPosition2 = "Import_Line Reading " & tag.PostransName
                    ' The value arrives as Object, so the assignments below depend on late-bound
                    ' conversion to each field's type.
                    Dim tmpVal As Object = templateStructure.TagRowImportGet(kvp.Value, False, False, True, False, True)
                    Dim ErrText As String = ""
                    ' Only the stock-code case changes isOK. When it turns False, the row is
                    ' abandoned after the Select.
                    Dim isOK As Boolean = True
                    Select Case tag.TagID
                        ' Company is handled per row in ImportOverideHeaderonLines, so nothing is
                        ' done here.
                        Case -10
                        Case 6          'Each Stock Ref in the file
                            ' A successful validate leaves the item in acc.curDB.stock.rec. The
                            ' traceable flags, the default details, the warehouse check and the
                            ' bin lookups later in this method all read that record.
                            isOK = acc.curDB.stock.validate(tmpVal, ErrText)
                            If isOK Then
                                line.TLStock = tmpVal
                                If acc.curDB.stock.rec.TraceableType = Sage.Accounting.Stock.TraceableTypeEnum.EnumTraceableTypeBatch Then line.TLStock_IsBatch = True
                                If acc.curDB.stock.rec.TraceableType = Sage.Accounting.Stock.TraceableTypeEnum.EnumTraceableTypeSerial Then line.TLStock_IsSerial = True
                                ' The stock name becomes the default description. A mapped
                                ' description tag replaces it if that tag is read afterwards.
                                line.TLDetails = acc.curDB.stock.rec.Name
                            End If
                            ' The row number is recorded only in this case. PostTransaction and
                            ' the error writes later use it to find the sheet row.
                            line.RowNumber = templateStructure.RowCurrent
                            ' Copies the header category after any row override, so every line of
                            ' a write-off shares it.
                            line.TLWOCategory = transHeader.THWoCategory
                        Case 7          'Usually the Description.  Blank if Stock analysis is used
                            If ApplEvalToLine Then      'We cant allow a line descr, it spoils the layout & this data wont be put in because we do only 1 line per postransaction
                                line.TLDetails = "PostTrans on Evaluation Qty=1"
                            Else
                                line.TLDetails = tmpVal
                            End If
                        Case 10         'Quantity
                            If ApplEvalToLine Then
                                ' Forced to 1 under evaluation restrictions, whatever the cell
                                ' holds.
                                line.TLQty = 1
                            Else
                                line.TLQty = tmpVal
                            End If

                        Case 11         'Cost price
                            ' An IsNothing guard like this keeps the field's default when the cell
                            ' read returns Nothing.
                            If IsNothing(tmpVal) = False Then
                                line.TLCostPrice = tmpVal
                            End If
                        Case 12         'Standard price
                            If IsNothing(tmpVal) = False Then
                                line.TLStdPrice = tmpVal
                            End If
                        Case 18         'Quantity in stock in the bin
                            If IsNothing(tmpVal) = False Then
                                ' Read from the sheet, not the database. For the stock-take type
                                ' it is compared with TLQty in both the summary and posting. The
                                ' same column is later overwritten on the sheet with the looked-up
                                ' QtyIn.
                                line.StBinQtyInStock = tmpVal
                            End If
                        Case 30         'Main Location or Warehouse ref
                            If IsNothing(tmpVal) = False Then
                                line.TLLoc = tmpVal
                            End If
                        Case 31         'Bin in which we place the stock.
                            If IsNothing(tmpVal) = False Then
                                line.TLBin = tmpVal     'values dependin on a/c setup location and bin allocatyion
                            End If

                        Case 39         'For a stock move, the location the stock is moved from.
                            ' OK ends up True only when the contra column is in use and the value
                            ' is Nothing or empty. That case asks the user about the blank contra.
                            ' When the contra column is not in use, nothing is stored and nothing
                            ' is asked.
                            Dim OK As Boolean = False
                            If postAdj.header.IsContraColumnInUse() Then
                                If IsNothing(tmpVal) = False Then
                                    line.TLContraLoc = tmpVal     'values dependin on a/c setup location and bin allocatyion
                                    If tmpVal = "" Then
                                        OK = True
                                    End If
                                Else
                                    OK = True
                                End If
                            End If

                            If OK Then
                                If acc.exceptionHandler.isIgnored("TLContraLoc") = False Then
                                    ' The status window is hidden so the question dialog is
                                    ' visible, and it is shown again right after.
                                    windowManager.frmStatusTempHide()
                                    Dim CurrResponse As zsage200exceptionHandler.exceptionQresponse = acc.exceptionHandler.AskAboutException("The Contra column is blank.", "For IN/OUT Adjustments this column disignates where the stock is being moved.  If not specified the stock is Written off (if AO-OUT)", _
        "Contra Column Validation", True)
                                    windowManager.frmStatusTempShowAgain()
                                    Select Case CurrResponse
                                        Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                            ' Leaves the row with Success still False, so the line
                                            ' is not stored.
                                            GoTo errHandler
                                        Case zsage200exceptionHandler.exceptionQresponse.Proceed

                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                            ' Registering the key makes isIgnored return True, so
                                            ' later rows skip the question. ProceedAlways and
                                            ' ProceedThisImport differ only in how long the
                                            ' exception handler keeps the key.
                                            acc.exceptionHandler.AddAllImport("TLContraLoc")
                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                            acc.exceptionHandler.AddThisImport("TLContraLoc")
                                    End Select
                                End If
                            End If

                        Case 40         'For a stock move, the bin the stock is moved from.
                            If IsNothing(tmpVal) = False Then
                                line.TLContraBin = tmpVal 'values dependin on a/c setup location and bin allocatyion
                            End If
                        Case 36         'Serialized or Batch values
                            If IsNothing(tmpVal) = False Then
                                ' Re-read as a string through TagRowImportGetString instead of
                                ' using the Object value.
                                line.TLBatSerial = templateStructure.TagRowImportGetString(kvp.Value, False, False)
                                If line.TLBatSerial <> "" Then
                                    ' Any non-empty batch or serial sets this header flag, which
                                    ' the summary's posting help receives.
                                    transHeader.HasSerialBatch = True
                                End If

                                ' Batch checks rely on TLStock_IsBatch and TLQty. Both are set
                                ' only if the stock and quantity tags were read earlier in this
                                ' same loop; otherwise the flag is False and the quantity is 0.
                                If line.TLStock_IsBatch Then
                                    Dim IsOutMovement As Boolean = False
                                    If postAdj.header.IsOutMovement Then
                                        IsOutMovement = True
                                    End If

                                    ' With batch creation on, an out movement must match an
                                    ' existing batch, and a mismatch is a row error. For an in
                                    ' movement, a failed validation means a new batch: the user is
                                    ' asked (unless already ignored) and the line is flagged for
                                    ' creation.
                                    If SW_createBatchesIfNeedBe Then
                                        If postAdj.header.IsOutMovement Then
                                            If acc.curDB.stock.TraceableItems.validateBatch(line.TLStock, line.TLBatSerial, ErrText, line.TLQty, IsOutMovement) = False Then
                                                AddErrorToRow(line, ErrText)
                                            End If
                                        Else
                                            If acc.curDB.stock.TraceableItems.validateBatch(line.TLStock, line.TLBatSerial, ErrText, line.TLQty, IsOutMovement) = False Then
                                                If acc.exceptionHandler.isIgnored("createBatchIfNeedBeADJ") = False Then
                                                    windowManager.frmStatusTempHide()
                                                    Dim CurrResponse As zsage200exceptionHandler.exceptionQresponse = acc.exceptionHandler.AskAboutException("Create new Batch for stock '" & line.TLStock & "' Batch '" & line.TLBatSerial & "' ?", "", _
                                                    "Create new Batch", True)
                                                    windowManager.frmStatusTempShowAgain()
                                                    Select Case CurrResponse
                                                        Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                                            Success = False
                                                            GoTo errHandler
                                                        Case zsage200exceptionHandler.exceptionQresponse.Proceed

                                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                                            acc.exceptionHandler.AddAllImport("createBatchIfNeedBeADJ")
                                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                                            acc.exceptionHandler.AddThisImport("createBatchIfNeedBeADJ")
                                                    End Select
                                                End If
                                                ' Set after any answer except Cancel All, including
                                                ' when the question was skipped. The summary shows
                                                ' it as " CREATE" beside the batch.
                                                line.TLBatSerialCreateBatchFlg = True
                                            End If
                                        End If

                                    Else  ''''''''''''''''''''''''If NOT adjusting the Batch auto create flag.
                                        ' With batch creation off, any batch that fails validation
                                        ' becomes a row error, for both directions.
                                        If acc.curDB.stock.TraceableItems.validateBatch(line.TLStock, line.TLBatSerial, ErrText, line.TLQty, IsOutMovement) = False Then
                                            AddErrorToRow(line, ErrText)
                                        End If
                                    End If
                                End If
                            End If

                        Case 43         'Batch/serial reference
                            If IsNothing(tmpVal) = False Then
                                line.TLBatSerRef = tmpVal
                            End If
                        Case 34         'Batch sell by date
                            If IsNothing(tmpVal) = False Then
                                line.TLSellByDate = tmpVal
                            End If
                        Case 35         'Batch use by date
                            If IsNothing(tmpVal) = False Then
                                line.TLUseByDate = tmpVal
                            End If

                        ' Text like code/phase is split with ExtractCode, and the pair is checked
                        ' as a timesheet project and phase. The project is then checked against
                        ' live job-cost projects. Values are stored even when invalid so the
                        ' summary shows them, and the error goes on the row.
                        Case 8          'Job code and phase
                            'See if we have added the phase on end of project.
                            If tmpVal <> "" Then
                                Dim ErrTextPP As String = ""
                                If InStr(tmpVal, "/", CompareMethod.Text) > 0 Then
                                    Dim ProjPhase As String = tmpVal
                                    tmpVal = Tools.Text.ExtractCode(ProjPhase$, True, "/")
                                    Dim Project$ = ProjPhase$
                                    If acc.curDB.jobCosting.timesheet.ProjectTimesheetItemsAndPhases.validateProject_Phase(tmpVal, Project, ErrTextPP$) = True Then
                                        line.TLPhaseFilter = Project
                                    Else
                                        AddErrorToRow(line, ErrTextPP$)
                                        line.TLPhaseFilter = Project
                                    End If
                                End If
                                If acc.curDB.jobCosting.project.validate(tmpVal, ErrTextPP, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly) = True Then
                                    line.TLProject = tmpVal
                                Else
                                    AddErrorToRow(line, ErrTextPP)
                                    line.TLProject = tmpVal
                                End If
                            Else
                                ' A mapped project column with an empty cell is a row error. The
                                ' header project is not used here, though the fallback at the end
                                ' of this method may fill it.
                                AddErrorToRow(line, "missing project")
                            End If
                        ' A blank phase is allowed. A non-empty phase takes the header project
                        ' when the line has none, because the phase can only be checked against a
                        ' project.
                        Case 66         'Project phase
                            'If project is blank get it from header else line will not post.
                            If tmpVal <> "" Then
                                Dim ErrTextPJ As String = ""
                                If line.TLProject = "" Then
                                    line.TLProject = transHeader.THProject
                                End If
                                If acc.curDB.jobCosting.adj.ProjectADJItemsAndPhases.validateProject_Phase(line.TLProject, tmpVal, ErrTextPJ$) = True Then
                                    line.TLPhaseFilter = tmpVal
                                Else
                                    AddErrorToRow(line, ErrTextPJ$)
                                    line.TLPhaseFilter = tmpVal
                                End If
                            End If
                        Case 67         'Batch Supplier
                            If tmpVal <> "" Then
                                Dim ErrTextSp As String = ""
                                ' The batch supplier is stored only when valid; an invalid one
                                ' leaves the field empty and marks the row.
                                If acc.curDB.supplier.validate(tmpVal, ErrTextSp) = True Then
                                    line.TLSupplier = tmpVal
                                Else
                                    AddErrorToRow(line, ErrTextSp)
                                End If
                            End If

                        Case 68         'Set all quantity for this to primary.  Used in stock move
                            ' Converted to Boolean by late binding. Bin creation later uses it to
                            ' set the new bin as primary.
                            line.TLBinSetPrim = tmpVal

                        Case 69         'Bin allocation priority
                            ' The allocation priority must be 1 to 9. For example, 0 or 10 gives a
                            ' row error and TLBinSetAllocP stays 0; an empty cell leaves it 0.
                            If templateStructure.LastCellContentsRead <> "" Then
                                If tmpVal < 1 Or tmpVal > 9 Then
                                    AddErrorToRow(line, "TLBinSetAllocP = 1 to 9")
                                Else
                                    line.TLBinSetAllocP = tmpVal
                                End If
                            End If
                        ' A cost code is checked against the line project, or the header project
                        ' when the line has none. An empty cell is a row error, unlike an empty
                        ' phase.
                        Case 9          'Project item
                            If tmpVal <> "" Then
                                Dim ErrTextPC$ = ""
                                If line.TLProject = "" Then
                                    'If we don't have a project use the Header project
                                    line.TLProject = transHeader.THProject
                                End If
                                If acc.curDB.jobCosting.adj.ProjectADJItemsAndPhases.validateProject_Item(line.TLProject, tmpVal, ErrTextPC) = True Then
                                    line.TLCostCode = tmpVal
                                Else
                                    AddErrorToRow(line, ErrTextPC)
                                    line.TLCostCode = tmpVal
                                End If
                            Else
                                AddErrorToRow(line, "missing Project Item")
                            End If

                        ' Tag IDs 2001 to 2020 map to TLAnal indices 1 to 20. For example, tag
                        ' 2005 gives Anal 5 and fills TLAnal(5). Index 0 is never used.
                        Case 2001 To 2020    'For Analysis Codes
                            If tmpVal <> "" Then
                                Dim ErrTextA$ = ""
                                Dim Anal As Long = kvp.Value.TagID - 2000
                                If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anStockTran, Anal, tmpVal) = True Then
                                    line.TLAnal(Anal) = tmpVal
                                Else
                                    AddErrorToRow(line, "Invalid TLAnal" & Anal & " in Column " & tag.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                                End If
                            End If
                    End Select
                    ' A failed stock validation abandons the whole row: the cell is selected, the
                    ' message shown, and nothing is stored.
                    If isOK = False Then
                        'Reselct the cell of the invalid value.
                        Dim CellRef As String = excelHelper.FuncGetColumnLetterFromNumber(tag.ExcelColumnNo) & templateStructure.RowCurrent
                        excelHelper.ActiveSheetSelectCellRange(CellRef)
                        MsgBox(ErrText & " in cell " & CellRef, MsgBoxStyle.Critical, ApplicationName)
                        GoTo errHandler
                    End If
                End If

                QtyLineOveridesFound += 1
            End If
            tag = Nothing
        Next

        ' Unmapped bin columns get the literal "Unspecified", so the bin lookup below still has a
        ' bin name to search.
        If isMapped_TLBin = False Then line.TLBin = "Unspecified"
        If isMapped_TLContraBin = False And line.TLContraLoc <> "" Then line.TLContraBin = "Unspecified"
        ' The header default location fills only lines whose location is still empty.
        If line.TLLoc = "" And transHeader.THDefaultLoc <> "" Then
            line.TLLoc = transHeader.THDefaultLoc
        End If

        ' When the stock item has no warehouse record for the line's location, one is created with
        ' zero values. A create failure shows its text and drops the row.
        If SW_CreateWarehouseRecIfNeedBe Then
            'Check if we have the warehouse for the stock item, if not create it
            Dim stLocBinWare As SageLine200stockLocBins.SageLine200wareBins = Nothing
            stLocBinWare = acc.curDB.stock.StockLocBins.LoadWarehouseForStockItem(line.TLLoc, acc.curDB.stock.rec)
            If IsNothing(stLocBinWare) = False Then
                'All OK Warehouse is setup
            Else
                If SW_CreateWarehouseRecIfNeedBe Then
                    Dim WarehouseCreated As Boolean = False
                    Dim ErrTextWH As String = ""
                    If acc.curDB.stock.lookup.location.create(line.TLStock, line.TLLoc, ErrTextWH, WarehouseCreated, 0, 0, 0) = False Then   '.. then we create the warehouse for stock
                        MsgBox(ErrTextWH, MsgBoxStyle.OkOnly, ApplicationName)
                        Success = False
                        GoTo errHandler
                    End If
                Else
                    AddErrorToRow(line, "'" & line.TLLoc & "' location code is INVALID")
                End If
            End If
        End If

        ' Reset to zero before each bin lookup. The values written to the line and the sheet below
        ' come from these variables after the lookup.
        Dim QtyIn, QtyFree As Double
        Dim LastCost As Decimal

        QtyIn = 0 : QtyFree = 0 : LastCost = 0
        If DebugProblem_Flg Then LogDebugProblem_Flg("Row:" & line.RowNumber & " Import_line " & acc.curDB.stock.rec.Code)
        ' Uses the item loaded by the stock validation, together with the line's location and bin.
        ' It returns Nothing when that combination does not exist.
        Dim bin As BinItem = acc.curDB.stock.lookup.location.bins.getObjByCode(acc.curDB.stock.rec.Item, line.TLLoc, line.TLBin, QtyIn, QtyFree, LastCost)

        ' A missing bin is deferred to PostTransaction only for in movements with the create-bins
        ' switch on. An out movement from a missing bin, or any case with the switch off, drops
        ' the row with a message.
        If IsNothing(bin) Then
            'We create in Bin in postADJ()
            If SW_createBinsIfNeedBe = True And postAdj.header.IsOutMovement() = False Then
                line.NeedToCreateBin = True
            Else
                'mark the column not the row
                templateStructure.RowCurrent_MoveToCellbyTagID(30)
                ' Before this message, the cursor is moved to the location column of the current
                ' row.
                MsgBox("Invalid item Location '" & line.TLLoc & "' and Bin '" & line.TLBin & "'", MsgBoxStyle.Critical, ApplicationName)
                Success = False
                GoTo errHandler
            End If
        End If


        ' Out movements need free stock in the source bin. For example, TLQty 10 with QtyFree 4
        ' gives a row error ending "Free=4", unless the ignore switch is on. The line is still
        ' stored either way.
        If postAdj.header.IsOutMovement() Then
            If line.TLQty > QtyFree Then
                If SW_ignoreInsufficientFreeStockException = False Then
                    AddErrorToRow(line, "Free stock for '" & line.TLStock & "', location '" & line.TLLoc & "' and Bin '" & line.TLBin & "' Free=" & QtyFree)
                End If
            End If
        End If

        ' Saved before the contra lookup reuses the same variables. The summary's red marking uses
        ' StQtyFree.
        line.StQtyFree = QtyFree
        line.StQtyIn = QtyIn
        If DebugProblem_Flg Then LogDebugProblem_Flg("  Import_line  line.StLastCost = LastCost " & line.StLastCost)
        line.StLastCost = LastCost

        ' Writes the looked-up free quantity, quantity in stock and last cost back into the row's
        ' columns for tags 17, 18 and 21.
        templateStructure.RowCurrent_SetCellValueByTagID(17, QtyFree)
        templateStructure.RowCurrent_SetCellValueByTagID(18, QtyIn)
        templateStructure.RowCurrent_SetCellValueByTagID(21, LastCost)

        ' The contra bin is looked up only when the type uses a contra column and a contra bin or
        ' location is given. The lookup overwrites QtyIn, QtyFree and LastCost, which is safe only
        ' because the line already holds the main bin's figures.
        If postAdj.header.IsContraColumnInUse() Then
            If line.TLContraBin <> "" Or line.TLContraLoc <> "" Then
                Dim CBin As BinItem = acc.curDB.stock.lookup.location.bins.getObjByCode(acc.curDB.stock.rec.Item, line.TLContraLoc, line.TLContraBin, QtyIn, QtyFree, LastCost)
                If IsNothing(CBin) Then
                    ' This is the reverse of the main-bin rule: a missing contra bin may be
                    ' created only on out movements, where stock moves into it.
                    If SW_createBinsIfNeedBe = True And postAdj.header.IsOutMovement() = True Then
                        line.NeedToCreateContraBin = True
                    Else
                        'mark the column not the row
                        templateStructure.RowCurrent_MoveToCellbyTagID(39)
                        MsgBox("Invalid TLContraLoc/TLContraBin - location '" & line.TLContraLoc & "' and Bin '" & line.TLContraBin & "' for Stock item '" & line.TLStock & "'", MsgBoxStyle.Critical, ApplicationName)
                        Success = False
                        GoTo errHandler
                    End If
                End If

                ' For in movements the contra bin is the source, so its free quantity is checked
                ' against TLQty, and the ignore switch applies as before.
                If postAdj.header.IsOutMovement() = False Then
                    If line.TLQty > QtyFree Then
                        If SW_ignoreInsufficientFreeStockException = False Then
                            AddErrorToRow(line, "Free stock for " & line.TLStock & " -  location '" & line.TLContraLoc & "' and Bin '" & line.TLContraBin & "' Free=" & QtyFree)
                        End If
                    End If
                End If

                ' The contra figures go into the columns for tags 19, 20 and 22.
                templateStructure.RowCurrent_SetCellValueByTagID(19, QtyFree)
                templateStructure.RowCurrent_SetCellValueByTagID(20, QtyIn)
                templateStructure.RowCurrent_SetCellValueByTagID(22, LastCost)
            End If
        End If

        ' The last fallback: any line still without a project takes the header project.
        If line.TLProject = "" Then
            line.TLProject = transHeader.THProject
        End If

        ' Storing the line and setting True happen only here, so every GoTo above leaves the row
        ' out.
        transLineCount += 1
        transLines.Add(transLineCount, line)
        Success = True

' Every jump lands here with Success still False.
errHandler:
        Return Success
    End Function

    ''' <summary>
    ''' Shows the summary, or checks for errors, and posts when the answer is "OK". The return is
    ''' True when posting was attempted, not when it succeeded. With no lines, nothing is asked and
    ''' False is returned. Every line with errors has "ERROR:" and its text written to the posted
    ''' column, whether or not the summary is shown.
    ''' </summary>
    Public Function validateAndConfirm(ByRef TransactionStaus As zSage200TransactionStatus,
                                       ByVal EvaluationMsg As String) As Boolean

        ' A don't-show-again choice for the current cell turns the summary off. The field keeps
        ' that value until startByGettingsSettings reads it again.
        If windowManager.frmSummaryDisplayIsDonShowAgain(templateStructControl.GetCurrentAlCell) = True Then
            SW_displaySummary = False
        End If


        'For the Confirm window. ..
        LastErrorPosition2 = "SaveTransaction stage 1"
        Dim ret As Boolean
        Dim UserConfirmsTransaction$ = ""
        Dim SuccessfullyPostedTransaction As Boolean = False
        ret = False

        Dim errorText As String = ""
        ' Count_line comes from the caller's status object. Zero skips everything and leaves the
        ' answer empty.
        If TransactionStaus.Count_line > 0 Then           'Do we have anything to save ?
            LastErrorPosition2 = "SaveTransaction stage 2"
            Dim TagText As String = ""
            ' Starts from the header type. The project-issue case below also sets it True; since
            ' the type is the same for every line, that holds for all lines.
            Dim IsOutMovement As Boolean = postAdj.header.IsOutMovement()

            ' Quantities and prices in the summary are formatted with the company's decimal masks.
            Dim ImSum As New ImportTransSummaryADJ("Adjustment", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim CanNotCompleteDueTo As Boolean = False

            For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines
                Dim line As transLinesObj = kvp.Value
                If SW_displaySummary = True Then
                    '*****************************************************************
                    '***   The Details txt, the last column of the analysis table
                    '*****************************************************************

                    ' Confirmation Window.  First Column Details
                    Dim TagTextLine As String = ""
                    Dim LineOK As Boolean = False
                    ' TagTextLine describes each movement. For example, location WH1, bin A1 and a
                    ' quantity of 5 on a project issue give "WH1/A1 -> 5", with 5 formatted by the
                    ' quantity mask.
                    Select Case postAdj.header.THAdjType
                        Case Sage200postADJ.Sage200ADJType.adjProjIssueOUT
                            TagTextLine = GetMoveText(line.TLLoc, line.TLBin) & " -> " & Format(line.TLQty, acc.curDB.sysSettings.DP_StockQtyMask)
                            IsOutMovement = True
                            transHeader.HasJobEntries = True
                            LineOK = True
                        Case Sage200postADJ.Sage200ADJType.adjStkAdj        'We show the difference between product qty and Bin found qty
                            ' For the stock-take type, a line whose quantity equals the sheet bin
                            ' quantity is left out of the summary, and PostTransaction skips it as
                            ' well. With a sheet quantity of 10, a TLQty of 12 shows "Move in 2"
                            ' and a TLQty of 7 shows "WO -3".
                            If line.TLQty = line.StBinQtyInStock Then
                                'Correct already
                            Else
                                If line.TLQty > line.StBinQtyInStock Then
                                    TagTextLine = GetMoveText(line.TLLoc, line.TLBin) & " <- Move in " & Format(line.TLQty - line.StBinQtyInStock, acc.curDB.sysSettings.DP_StockQtyMask)
                                Else
                                    TagTextLine = GetMoveText(line.TLLoc, line.TLBin) & " <- WO " & Format(line.TLQty - line.StBinQtyInStock, acc.curDB.sysSettings.DP_StockQtyMask)
                                End If
                                LineOK = True
                            End If

                        Case Else   'eg. BC, BR, JC, JD, JI, JS, PC, PI, WI. WO
                            ' Out lines show where stock goes: the header account for FO or GR,
                            ' the contra bin, or a write-off with its category. In lines show
                            ' their source, either the contra bin or "IN".
                            If IsOutMovement Then
                                Select Case postAdj.header.THAdjType
                                    Case Sage200postADJ.Sage200ADJType.adjFOCOUT, _
                                        Sage200postADJ.Sage200ADJType.adjRetGoodsOUT        'GR/FO
                                        TagTextLine = GetMoveText(line.TLLoc, line.TLBin) & " -> " & transHeader.THAccRef
                                    Case Else
                                        If line.TLContraLoc <> "" Then
                                            TagTextLine = GetMoveText(line.TLLoc, line.TLBin) & " -> " & GetMoveText(line.TLContraLoc, line.TLContraBin)
                                        Else
                                            TagTextLine = GetMoveText(line.TLLoc, line.TLBin) & " -> WO <small> = " & line.TLWOCategory & "</small>"
                                        End If
                                End Select
                            Else
                                Select Case postAdj.header.THAdjType
                                    Case Sage200postADJ.Sage200ADJType.adjStkAdj
                                    Case Else
                                        If line.TLContraLoc <> "" Then
                                            TagTextLine = GetMoveText(line.TLLoc, line.TLBin) & " <- " & GetMoveText(line.TLContraLoc, line.TLContraBin)
                                        Else
                                            TagTextLine = GetMoveText(line.TLLoc, line.TLBin) & " <- IN"
                                        End If
                                End Select
                            End If
                            LineOK = True
                    End Select
                    TagText = ""
                    If LineOK Then
                        ' The first summary column is HTML: the stock code, then any batch or
                        ' serial text cut to 40 characters, with " CREATE" when a new batch will
                        ' be made.
                        TagText = line.TLStock
                        Dim PostCreateText As String = ""
                        If line.TLBatSerialCreateBatchFlg Then
                            PostCreateText = " CREATE"
                        End If
                        If line.TLStock_IsBatch Then
                            If line.TLBatSerial <> "" Then
                                TagText = TagText & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>Bat:" & Left(line.TLBatSerial, 40) & " " & PostCreateText & "</small>"
                            Else
                                TagText = TagText & "<small> (Bat)</small>"
                            End If
                        End If
                        If line.TLStock_IsSerial Then
                            If line.TLBatSerial <> "" Then
                                TagText = TagText & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>Ser:" & Left(line.TLBatSerial, 40) & "</small>"
                            Else
                                TagText = TagText & "<small> (Ser)</small>"
                            End If
                        End If
                        Dim NeedToCreateBinText As String = ""
                        Dim PrimText As String = ""
                        If line.TLBinSetPrim Then
                            PrimText = " PRIMARY"
                        End If
                        ' Tells the user which bins PostTransaction will create, including the
                        ' allocation priority and primary marker for the main bin.
                        If line.NeedToCreateBin And line.NeedToCreateContraBin Then
                            NeedToCreateBinText = "Create Bin:" & line.TLLoc & " (Alloc Pri:" & line.TLBinSetAllocP & PrimText & "):" & line.TLBin & " and Contra Bin:" & line.TLContraLoc & ":" & line.TLContraBin
                        Else
                            If line.NeedToCreateBin Then
                                NeedToCreateBinText = "Create Bin:" & line.TLLoc & " (Alloc Pri:" & line.TLBinSetAllocP & PrimText & "):" & line.TLBin
                            Else
                                If line.NeedToCreateContraBin Then
                                    NeedToCreateBinText = "Create Contra Bin:" & line.TLContraLoc & ":" & line.TLContraBin
                                End If
                            End If
                        End If
                        If NeedToCreateBinText <> "" Then
                            TagText = TagText & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small><strong>" & NeedToCreateBinText & "</strong></small>"
                        End If

                        If IsOutMovement Then 'eg. SI, AO, IC, IJ, IC, IS(??), MO, OI, OO, SC, SF, TO
                            ' Marks the item red when free stock would go negative. For example,
                            ' StQtyFree 3 with TLQty 5 gives -2, so the last argument is True and
                            ' the footnote about insufficient stock is added.
                            If (line.StQtyFree - line.TLQty) < 0 Then    'Will this stock item go below ZERO?
                                ImSum.AddItem(TagText, line.TLQty, TagTextLine, line.TLCostPrice, line.TLStdPrice, line.TLProject, line.TLCostCode, True)
                                CanNotCompleteDueTo = True
                            Else
                                ImSum.AddItem(TagText, line.TLQty, TagTextLine, line.TLCostPrice, line.TLStdPrice, line.TLProject, line.TLCostCode, False)
                            End If
                        Else
                            ImSum.AddItem(TagText, line.TLQty, TagTextLine, line.TLCostPrice, line.TLStdPrice, line.TLProject, line.TLCostCode, False)
                        End If
                    End If
                End If
                If line.RowHasError Then
                    excelHelper.ActiveSheetSetCellTextRef(line.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & line.RowErrorText)
                End If
                line = Nothing
            Next

            LastErrorPosition2 = "SaveTransaction stage 10"
            ' ErrorCount adds up every AddErrorToRow call since StartTransaction, across all rows.
            If transHeader.ErrorCount > 0 Then
                errorText = "Errors, see TLPosted column for more details..."
            End If

            If SW_displaySummary = True Then
                Dim summary As New HTMLSummary

                LastErrorPosition2 = "SaveTransaction stage 30"

                With summary
                    .StartSummary()
                    ' The title names the adjustment type and the company selected by the header
                    ' or the last row override.
                    .AppendLine("<b>" & postAdj.header.GetADJTypeName & "</b> posting into:<b>" & acc.CurrentOLECode & " - " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small>")

                    If errorText <> "" Then
                        .AppendLine("<strong>" & errorText & "</strong>")
                    End If

                    .AppendLine("")
                    .AppendLineWithTitle("Date:", Format(transHeader.THTransDate, "dd MMM yyyy"))
                    .AppendLineWithTitle("Ref:", transHeader.THTranRef)
                    .AppendLineWithTitle("Ref2:", transHeader.THTranRef2)
                    If transHeader.THWoCategory <> "" Then
                        .AppendLineWithTitle("WO Cat:", transHeader.THWoCategory)
                    End If

                    If transHeader.THAccRef <> "" Then
                        .AppendLineWithTitle("Acc Ref:", transHeader.THAccRef)
                    End If
                    If SW_ignoreInsufficientFreeStockException Then
                        .AppendLine("[Setup] switch <strong>IGNORE </strong><b>Insufficient Free Stock is ON</b></br> ")
                    End If
                    If SW_ignoreStockLevelBelowZeroException Then
                        .AppendLine("[Setup] switch <strong>IGNORE </strong><b>Stock Level Below Zero is ON</b></br> ")
                    End If
                    .AppendLine("")
                    ' The evaluation message appears only when registration applies evaluation
                    ' restrictions; it is the same limit that sets ApplEvalToLine in Import_Line.
                    If registration.ApplyEvalRestrictions() Then
                        .AppendLine("<strong>" & EvaluationMsg & "</strong>")
                    End If
                    ' HasJobEntries is set only by project-issue lines in the loop above, and it
                    ' selects the summary layout with job columns.
                    If transHeader.HasJobEntries Then
                        ImSum.GetSummaryTxtWithJobs(summary)
                    Else
                        ImSum.GetSummaryTxtNoJobs(summary)
                    End If

                    If CanNotCompleteDueTo Then
                        .AppendLine("<small><strong>Items in RED cannot be posted due to insufficient stock levels.</strong></small>")
                    End If

                    'Get the periodStr from a date (For user info only)

                    Dim wher As New wherePostedTxtClass
                    Dim isOpen As Boolean
                    Dim periodStr As Boolean
                    ' The period lookup fills isOpen and periodStr for the posting help text. It
                    ' does not affect whether anything is posted.
                    acc.curDB.periods.getPeriodFromDateTxtDesc(transHeader.THTransDate, SageLine200.sage200CompaniesClass.SYSModuleIDtype.NominalLedger, "dd MMM yyyy", isOpen, periodStr)
                    wher.GetPostingHelp_ADJ(summary, isOpen, periodStr, transHeader.HasSerialBatch)

                    wher = Nothing

                    Dim ProRegText As String = registration.profeaturesList.GetBottomRegText()
                    If ProRegText <> "" Then
                        .AppendLine(ProRegText)
                    End If
                    .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>")
                    .EndSummary()
                End With


                ' The first data row is selected before the window opens.
                excelHelper.ActiveSheetSelectCellRef(templateStructure.PostTrans_DataStartRow, 1)

                LastErrorPosition2 = "SaveTransaction stage 40"
                windowManager.frmStatusTempHide()

                ' The window receives the error text and has its Cancel All button hidden.
                Dim options As New zWindowManager.SummaryDisplayOptionsClass
                options.ErrorText = errorText
                options.HideCancelALLBut = True
                ' The window returns a string, and only "OK" leads to posting.
                UserConfirmsTransaction = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell(), False, "Post Product Adjustment Summary", summary.GetText() & templateStructure.tagDefinitions.GetDevNotesIfNeedBe(), options)
                windowManager.frmStatusTempShowAgain()
            Else
                ' Without a summary, any row error blocks posting: the message is shown and the
                ' function returns False.
                If errorText <> "" Then
                    MsgBox(errorText, MsgBoxStyle.Critical, "VALIDATION")
                    Exit Function
                Else
                    UserConfirmsTransaction = "OK"
                End If
            End If

        End If

        If UserConfirmsTransaction = "OK" Then
            LastErrorPosition2 = "SaveTransaction stage 40"
            ' Set before posting, so a confirmed transaction returns True even when some lines
            ' fail to post.
            ret = True
            SuccessfullyPostedTransaction = PostTransaction(TransactionStaus)
            LastErrorPosition2 = "SaveTransaction stage 50"
            If SuccessfullyPostedTransaction Then
                Dim tmpstr As String = "POSTED"
                ' Runs only when every posted line succeeded.
                transFunctions.WriteRefToCellIfNeedBe(tmpstr)
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Copies the header onto the poster, then posts each included line separately. Bins are
    ''' created first where flagged, and "POSTED:ref" or "ERROR:text" is written to the row. A
    ''' failed line clears Success but does not stop the remaining lines, and the status counts are
    ''' updated as it goes.
    ''' </summary>
    Public Function PostTransaction(ByRef TransactionStaus As zSage200TransactionStatus) As Boolean
        Dim Success As Boolean = True

        Dim binsCreatedList As New SortedList

        Dim CurRowNo As Long = 0

        Dim i As Long = 0

        ' Stock-take adjustments go through globals.notImplemented first. When it returns False,
        ' nothing is posted and False is returned.
        If postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjStkAdj Then
            If Not globals.notImplemented("Sorry Stock take is not implemented yet.") Then
                Return False
            End If
        End If

        ' These header values apply to every line posted below.
        With postAdj.header
            .THaccCode = transHeader.THAccRef
            .THTranRef = transHeader.THTranRef
            .THTranRef2 = transHeader.THTranRef2
            .THTransDate = transHeader.THTransDate
        End With

        For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines

            Dim IncludeLine As Boolean = False
            Dim TagText As String = ""
            ' Same inclusion rule as the summary: a stock-take line already at its target quantity
            ' is skipped.
            If postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjStkAdj Then
                If kvp.Value.TLQty = kvp.Value.StBinQtyInStock Then
                    'Correct already
                Else

                    IncludeLine = True
                End If
            Else
                IncludeLine = True
            End If

            If IncludeLine Then
                ' Called before each line so the field copy below starts from the poster's reset
                ' state.
                postAdj.ResetLine()
                With postAdj.line
                    .TLStock = kvp.Value.TLStock
                    .TLDetails = kvp.Value.TLDetails
                    ' The stock-take type posts the difference. A sheet bin quantity of 10 with a
                    ' TLQty of 12 posts 2, and with a TLQty of 7 it posts -3.
                    If postAdj.header.THAdjType = Sage200postADJ.Sage200ADJType.adjStkAdj Then
                        If kvp.Value.TLQty > kvp.Value.StBinQtyInStock Then
                            .TLQty = kvp.Value.TLQty - kvp.Value.StBinQtyInStock   'It is the difference in qty
                        Else
                            .TLQty = kvp.Value.TLQty - kvp.Value.StBinQtyInStock   'It is the difference in qty
                        End If
                    Else
                        .TLQty = kvp.Value.TLQty
                    End If
                    ' Carried to the poster so it can write the posted reference or an error
                    ' against the right sheet row.
                    .RowNumber = kvp.Value.RowNumber   'Used for writing Posted Ref/Errors
                    .TLCostPrice = kvp.Value.TLCostPrice
                    .TLLoc = kvp.Value.TLLoc
                    .TLBin = kvp.Value.TLBin
                    .TLBinSetAllocP = kvp.Value.TLBinSetAllocP
                    .TLBinSetPrim = kvp.Value.TLBinSetPrim
                    .TLContraLoc = kvp.Value.TLContraLoc
                    .TLContraBin = kvp.Value.TLContraBin
                    .TLWOCategory = kvp.Value.TLWOCategory

                    .TLProject = kvp.Value.TLProject
                    .TLPhaseFilter = kvp.Value.TLPhaseFilter
                    .TLCostCode = kvp.Value.TLCostCode
                    ' Copies analysis indices 1 to 20; index 0 is not used.
                    For anal As Integer = 1 To 20
                        .TLAnal(anal) = kvp.Value.TLAnal(anal)
                    Next

                    .SerBat.TLBatSerial = kvp.Value.TLBatSerial
                    .SerBat.TLSellByDate = kvp.Value.TLSellByDate
                    .SerBat.TLUseByDate = kvp.Value.TLUseByDate
                    .SerBat.TLBatSerRef = kvp.Value.TLBatSerRef
                    .SerBat.TLSupplier = kvp.Value.TLSupplier

                    For anal As Integer = 1 To 20
                        .TLAnal(anal) = kvp.Value.TLAnal(anal)
                    Next
                    'Will be Stock/adjustment type dependent
                    Dim error_TLCheck As String = ""

                    ' The key joins location and bin, for example "WH1" and "A1" give "WH1A1". A
                    ' bin already handled in this transaction is not created again. The key is
                    ' recorded even after a create error, so the create is not retried.
                    If kvp.Value.NeedToCreateBin Then
                        If binsCreatedList.ContainsKey(.TLLoc & .TLBin) = False Then
                            ' The main bin is created with the row's allocation priority and
                            ' primary flag; the contra bin below always gets 0 and False.
                            acc.curDB.stock.StockLocBins.createBinIfNeedBe(.TLStock, .TLLoc, .TLBin, error_TLCheck, .TLBinSetAllocP, .TLBinSetPrim)
                            If error_TLCheck <> "" Then
                                ' A create error is shown, but the line is still posted.
                                MsgBox(error_TLCheck, MsgBoxStyle.Critical, ApplicationName)
                            End If
                            binsCreatedList.Add(.TLLoc & .TLBin, "")
                        End If
                    End If
                    If kvp.Value.NeedToCreateContraBin Then
                        If binsCreatedList.ContainsKey(.TLContraLoc & .TLContraBin) = False Then
                            acc.curDB.stock.StockLocBins.createBinIfNeedBe(.TLStock, .TLContraLoc, .TLContraBin, error_TLCheck, 0, False)
                            If error_TLCheck <> "" Then
                                MsgBox(error_TLCheck, MsgBoxStyle.Critical, ApplicationName)
                            End If
                            binsCreatedList.Add(.TLContraLoc & .TLContraBin, "")
                        End If
                    End If

                End With

                ' TagText is empty before the call and holds the text shown in the ERROR cell if
                ' posting fails.
                Dim ret As Boolean = postAdj.PostTransaction(TagText)

                If ret = True Then
                    ' An empty posted reference is written as "N/A", so a successful row always
                    ' has something after "POSTED:".
                    If postAdj.PostedRef = "" Then
                        postAdj.PostedRef = "N/A"
                    End If
                    excelHelper.ActiveSheetSetCellTextRef(kvp.Value.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED:" & postAdj.PostedRef)

                    TransactionStaus.Count_Update += 1
                Else
                    excelHelper.ActiveSheetSetCellTextRef(kvp.Value.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & TagText)

                    TransactionStaus.Count_Error += 1
                    Success = False
                End If

                ' Selects the posted cell to follow progress: first on the 17th included line,
                ' then on every 15th after that.
                If i > 15 Then
                    excelHelper.ActiveSheetSelectCellRef(kvp.Value.RowNumber, templateStructure.MainColumnPOSTEDNo)
                    i = 0
                End If
                i += 1

                CurRowNo += 1
            End If
        Next
        binsCreatedList = Nothing
        LastErrorPosition2 = "PostTransaction DONE"
errHandler:
        Return Success

    End Function

    ''' <summary>
    ''' Joins location and bin for display: "WH1" and "A1" give "WH1/A1", and an empty bin gives
    ''' just "WH1".
    ''' </summary>
    Public Function GetMoveText(ByVal Loc As String, ByVal Bin As String) As String
        If Bin <> "" Then
            Return Loc & "/" & Bin
        Else
            Return Loc
        End If
    End Function

    ''' <summary>
    ''' The first error sets the text and flag; later ones are appended after ", ". For example,
    ''' "missing project" followed by "bad phase" gives "missing project, bad phase". Each call also
    ''' raises the header ErrorCount that validateAndConfirm checks, and because the line is a class
    ''' instance the caller's line is changed.
    ''' </summary>
    Public Sub AddErrorToRow(ByVal line As transLinesObj, ByVal ErrText As String)
        If line.RowHasError Then
            line.RowErrorText = line.RowErrorText & ", " & ErrText
        Else
            line.RowErrorText = line.RowErrorText & ErrText
            line.RowHasError = True
        End If
        transHeader.ErrorCount += 1
    End Sub

#End Region

#Region "Classes"
    ''' <summary>
    ''' Header values gathered from header cells and row overrides. Empty strings mean "not given",
    ''' and the checks above rely on that.
    ''' </summary>
    Public Class transHeaderObj
        Public THAccRef As String = ""
        Public THTranRef As String = ""
        Public THTranRef2 As String = ""
        Public THProject As String = ""
        ''' <summary>
        ''' Keeps this default until a header or row date replaces it.
        ''' </summary>
        Public THTransDate As Date = DateSerial(1900, 1, 1)
        Public TransactionType As String = ""
        Public THWoCategory As String = ""
        Public THDefaultLoc As String = ""
        ''' <summary>
        ''' Set in validateAndConfirm for project-issue lines, and it selects the job layout of the
        ''' summary.
        ''' </summary>
        Public HasJobEntries As Boolean = False

        ''' <summary>
        ''' Raised by any row with a non-empty batch or serial, and passed to the posting help text.
        ''' </summary>
        Public HasSerialBatch As Boolean = False

        ''' <summary>
        ''' Counts AddErrorToRow calls. A value above zero blocks posting when no summary is shown.
        ''' </summary>
        Public ErrorCount As Long = 0
    End Class

    ''' <summary>
    ''' One stored row. Fields starting TL are values read from cells or defaulted, St fields come
    ''' from bin lookups or the sheet, and the remaining fields carry row errors and creation flags.
    ''' </summary>
    Public Class transLinesObj
        Public TLStock As String = ""
        Public TLStock_IsSerial As Boolean = False
        Public TLStock_IsBatch As Boolean = False
        Public TLDetails As String = ""
        Public TLQty As Double = 0
        ''' <summary>
        ''' Read from the sheet, and for the stock-take type it is the quantity TLQty is measured
        ''' against.
        ''' </summary>
        Public StBinQtyInStock As Double = 0

        ''' <summary>
        ''' Figures from the main-bin lookup in Import_Line; the summary uses StQtyFree to flag
        ''' negative stock.
        ''' </summary>
        Public StQtyFree As Double = 0
        Public StQtyIn As Double = 0
        Public StLastCost As Decimal = 0
        Public TLCostPrice As Decimal = 0
        Public TLStdPrice As Double = 0
        Public TLProject As String = ""
        Public TLPhaseFilter As String = ""
        Public TLCostCode As String = ""
        ''' <summary>
        ''' The sheet row the line came from, set only when the stock code tag is read.
        ''' </summary>
        Public RowNumber As Integer = 0
        Public RowErrorText As String = ""
        Public RowHasError As Boolean = False
        Public TLLoc As String = ""
        Public TLBin As String = ""
        ''' <summary>
        ''' 0 when unset, otherwise 1 to 9, as enforced in Import_Line.
        ''' </summary>
        Public TLBinSetAllocP As Long = 0
        Public TLBinSetPrim As Boolean = False
        Public TLContraLoc As String = ""
        Public TLContraBin As String = ""
        Public TLWOCategory As String = ""
        ''' <summary>
        ''' Declared with upper bound 20, so indices 0 to 20 exist; only 1 to 20 are filled and
        ''' copied.
        ''' </summary>
        Public TLAnal(20) As String

        ''' <summary>
        ''' Set by Import_Line when the bin lookup finds nothing and creation is allowed; acted on
        ''' in PostTransaction.
        ''' </summary>
        Public NeedToCreateBin As Boolean = False
        Public NeedToCreateContraBin As Boolean = False

        Public TLSellByDate As Date = DateSerial(1900, 1, 1)
        Public TLUseByDate As Date = DateSerial(1900, 1, 1)
        Public TLBatSerial As String = ""
        ''' <summary>
        ''' Marks a batch that failed validation on an in movement with batch creation on; it adds "
        ''' CREATE" to the summary.
        ''' </summary>
        Public TLBatSerialCreateBatchFlg As Boolean = False
        Public TLBatSerRef As String = ""
        Public TLSupplier As String = ""
    End Class

#End Region

End Class
