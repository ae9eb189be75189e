Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials
Imports Sage.Manufacturing.BusinessObjects.Stock
Imports Sage.Manufacturing.BusinessObjects.Operations


''' <summary>
''' Imports one spreadsheet row at a time into the lines of a BOM record's default build package.
''' New lines are only added to that package here. Their Sage line IDs are written back to the sheet
''' later by ScanBOMwriteBackIDToLines, after the parent BOM has been saved.
''' </summary>
Public Class ImportSage200manBOMLines
    Inherits ImportCommon

    ''' <summary>
    ''' Filled as new lines are added during an import. Every row still held here has not yet had
    ''' its line ID written back to the sheet.
    ''' </summary>
    Public updateLineIDs As New ImportSage200manBOMitemUpdateLineIDsClass 'holds Sage 200 prod BOM LIne ID in the same line - used when updating BOM line and updating where the BOM prod has the line as well
    Public writeToAllSameRows As New ImportSage200manBOMitemwriteToAllSameRows

    '****************************************************************************
    Public Function ImportRowComponent(ByVal bomRecord As BomRecord, ByVal SiParent As String, ByVal SiVersion As String, ByRef bomParentRecordNeedsUpdating As Boolean, ByVal SbCommand As String, useSheetDescription As Boolean, Optional ShowFlag As Boolean = False) As Boolean
        '---------------------------------------------------------------------------------------
        Dim Count_Add As Long = 0   'this procedure
        'template tag values
        Dim LineType As zLineType 'set later
        ' Imports the current row as a component, subassembly, phantom, comment or document line.
        ' Returns True when the line was written, updated or deleted. Returns False when the user
        ' cancels, a lookup fails, a write error stops the row, or the deletion is refused.
        ' bomParentRecordNeedsUpdating is only ever set to True here, never cleared, so the caller
        ' must save the parent once any row has added or deleted a line.
        Dim DataErrorText As String = ""
        Dim ImportProcessOK As Boolean = False
        Dim CreateNewRecord As Boolean = False
        Dim CreateComponentCode As Boolean = False  'flagged if need to create a component/subassembly/phantom code (that did not exist before)
        'Get Primary BOM record key & the Guess BOM record key
        Dim SbCode As String = ""
        Dim ErrorsForLog As String = ""
        '----- getting values from spreadsheet -----
        Dim SiType As Long = 27 '_tagLine_Type  '27
        Dim SiID As Long = 11   '_tagLine_ID    '11
        Dim SbID As Long = 12   '_tagLine_SBCode '12
        Dim SidCodeFullString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(SiID), True, False) 'Change value
        Dim SidCode As Long = 0 ' Check we have lineID from the pre-fixed number in component infront of the besiID number
        Dim ReadCode As String = ""
        Dim SidTypeFullString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(SiType), True, False) 'Change value
        ' The cell holds a type letter followed by the Sage line ID. For example, "C57" splits
        ' into "C" and 57, and an empty cell gives "" and 0.
        spiltSiID(SidTypeFullString, ReadCode, SidCode)
        ' An ID written back for an operation line ("O...") must not be used to look up a
        ' component line. Setting it to zero keeps the two sets of IDs apart.
        If ReadCode <> "C" Then SidCode = 0 'if line type not component then set SideCode back to zero
        Dim tagDefLineId As zTag = templateStructure.tagDefinitions.GetTagByID(SiID)      'used for line ID
        Dim SbCodeDisplayString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(SbID), False, False) 'Change value
        '------------------------------------------
        '---------------------------------------------------------------------------------------
        'Find record
        setLastPos(ProcName & ":Find record " & SidCodeFullString, "")
        windowManager.frmStatusUpdate("", "Importing component record:" & SidCodeFullString & " " & SbCodeDisplayString)

        Dim rec As BillOfMaterials.BomComponentLine = Nothing 'So we check if record is shown with no Sage code is not locked
        ' With an empty ID cell no lookup is made and rec stays Nothing, so the row is created as
        ' a new line below. The same happens when no line in the default build package has this
        ' ID.
        If SidTypeFullString <> "" Then rec = GetComponentRecord(bomRecord, SidCode)

        '---------------------------------------------------------------------------------------
        'If removing record - remove record and exit process
        Dim DeleteRowState As Boolean = templateStructure.RowGetShouldDelete() 'told to get action
        ' If the deletion is declined (deleteCompononetRecord returns False), this block is left
        ' without exiting. The row then goes on through the create/update path below.
        If DeleteRowState = True Then
            If deleteCompononetRecord(SidCodeFullString, rec, ErrorsForLog) = True Then
                bomParentRecordNeedsUpdating = True
                ImportProcessOK = True
                ' LineExit skips LineEnd, so nothing further is written to the row after a
                ' deletion. deleteCompononetRecord has already written its own status text to the
                ' row.
                GoTo LineExit
            End If
        End If
        '---------------------------------------------------------------------------------------
        'If record does not exist then create record
        If IsNothing(rec) = True Then 'record does not exist so create a new record
            ' The new line is not attached to the BOM until the write step after the column loop.
            ' Any column that exits early leaves it unattached.
            CreateNewRecord = True
            rec = BillOfMaterials.Factories.BomComponentLineFactory.Factory.CreateNew
            bomParentRecordNeedsUpdating = True 'set flag to write record
        End If
        '---------------------------------------------------------------------------------------
        'loop each column in template and load data from Excel sheet
        For Each kvp As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            ' Columns are handled in tagList order. The type column (billRecord) sets LineType,
            ' which the stock-code and description columns depend on. Until the type column has
            ' been read, LineType keeps its default of 0, which is Component.
            Dim tag As zTag = kvp.Value
            If runningOnDevMachine = True Then
                If tag.STOPcode = True Then Stop
            End If
            ' Tags with no sheet column (column 0) only supply default values, and only for new
            ' lines. See the Else branch below.
            If tag.ExcelColumnNo > 0 Then 'Excel column not zero
                ' Read-only tags jump past the error check at the end of the loop body as well.
                If tag.ReadOnlyValue = True Then GoTo NotProcessedSkipToNext 'not required as already has been done once
                '-----------------
                setLastPos(ProcName & ":Get value record " & SidCodeFullString, "")
                If runningOnDevMachine = True Then
                    If tag.STOPcode = True Then Stop
                End If
                Dim newValue As Object = templateStructure.TagRowImportGet(kvp.Value, CreateNewRecord, False, True, False, True)
                '-----------------
                Dim ImportTheColumn As Boolean = False
                ' Tags marked for manual import are handled one by one in the Select below. They
                ' are never written through rec.Fields, because ImportTheColumn stays False. A
                ' manual tag with no Case here, or with an empty Case, is read but not stored.
                If tag.ProcessManuallyImport = True Then
                    '-----------------
                    setLastPos(ProcName & ":Get value record " & SidCodeFullString & " " & tag.PostransName & " = " & tag.SQLName, "X")
                    If runningOnDevMachine = True Then
                        If tag.STOPcode = True Then Stop
                    End If
                    ImportTheColumn = False
                    Select Case kvp.Value.TagID 'processes SQL fields 
                        Case TagID.PART_SEQ 'Component Line Sequence
                            ' The "BOMcompSeq" ignore key is shared with ImportRowOperation.
                            ' Choosing ProceedAlways or ProceedThisImport for one line kind
                            ' therefore also silences the question for the other.
                            rec.SequenceNumber = newValue
                            '-------------------
                            'check value has been entered in spreadsheet!
                            If Not acc.exceptionHandler.isIgnored("BOMcompSeq") Then    'zero seq number!
                                If rec.SequenceNumber = 0 Then
                                    windowManager.frmStatusTempHide()
                                    Dim response As zsage200exceptionHandler.exceptionQresponse
                                    response = acc.exceptionHandler.AskAboutException("Sequence number is zero!", "Do you want to continue?", "Sequence number is zero", True)
                                    windowManager.frmStatusTempShowAgain()
                                    ' CancelAll returns False through LineExit without calling
                                    ' LineEnd. Proceed continues this row only and will ask again
                                    ' on the next zero sequence. The other two answers add the key
                                    ' to an ignore list, so the question is not asked again.
                                    Select Case response
                                        Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                            ErrorsForLog = "Sequence number is zero!"
                                            GoTo LineExit
                                        Case zsage200exceptionHandler.exceptionQresponse.Proceed 'proceed to stop error, but don''t add to ignore list
                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways 'add warning to list of errors to do always
                                            acc.exceptionHandler.AddAllImport("BOMcompSeq")
                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                            acc.exceptionHandler.AddThisImport("BOMcompSeq")
                                    End Select
                                End If 'sequence number is zero
                            End If  'do not ignore exception
                        Case TagID.billRecord 'Set BOM Line Type
                            ' CC and CS both create comment lines. They differ only in
                            ' ShowCommentOnReport. Any other code leaves rec.LineType unchanged
                            ' and sets an error, which the check at the end of this column
                            ' reports.
                            Select Case UCase(templateStructure.TagRowImportGetString(tag, True, True))
                                Case "CO"
                                    '--------------------------
                                    rec.LineType = BomComponentLineType.Component
                                    LineType = zLineType.Component
                                Case "SB"
                                    '--------------------------
                                    rec.LineType = BomComponentLineType.Subassembly
                                    LineType = zLineType.Subassembly
                                Case "PH"
                                    '--------------------------
                                    rec.LineType = BomComponentLineType.Phantom
                                    LineType = zLineType.Phantom
                                Case "CC"
                                    '--------------------------
                                    rec.ShowCommentOnReport = False
                                    rec.LineType = BomComponentLineType.Comment
                                    LineType = zLineType.Comment
                                Case "CS"
                                    '--------------------------
                                    rec.ShowCommentOnReport = True
                                    rec.LineType = BomComponentLineType.Comment
                                    LineType = zLineType.Comment
                                Case "CD"
                                    '--------------------------
                                    'CD Insert Empty Line (Document) into Operations List
                                    rec.LineType = BomComponentLineType.Document
                                    LineType = zLineType.Document
                                Case Else
                                    '--------------------------
                                    ErrorsForLog = "Invalid Type x '" & newValue & "'"
                            End Select
                        ' For this line kind the stock code column means different things
                        ' depending on the line type. It holds a stock code for CO/SB/PH, a file
                        ' path for CD, and the comment text for CC/CS.
                        Case TagID.stockRecord 'Stock Code 
                            Select Case LineType
                                Case zLineType.Component, zLineType.Subassembly, zLineType.Phantom
                                    '---------------------------------------------------------------
                                    'check validity of record
                                    If Len(SidCodeFullString) > tagDefLineId.TextLength Then
                                        ' The length checked here is that of the line ID cell
                                        ' text, against the ID tag's TextLength. It is not the
                                        ' stock code's length.
                                        ErrorsForLog = "Code '" & SidCodeFullString & "' cannot not be longer than " & tagDefLineId.TextLength
                                        If templateStructure.extractStopOnAndReportAnyErrors(ErrorsForLog, tagDefLineId.TagID) = True Then GoTo LineExitWithErrorWriting
                                    End If
                                    '---------------------------------------------------------------
                                    'Only set details if stock code is valid
                                    If acc.curDB.stock.validate(newValue, ErrorsForLog) = True Then
                                        ' The stock item is only fetched again when the code
                                        ' changes. On an update with the same code, the existing
                                        ' description and line type are left as they are.
                                        If rec.StockCode <> newValue Then
                                            '-------------------
                                            rec.StockCode = newValue
                                            rec.StockItem = Sage.Manufacturing.BusinessObjects.Stock.Factories.MseStockItemFactory.Factory.Fetch(newValue)
                                            ' This resets the description to the stock item's
                                            ' text. A sheet description only wins if the
                                            ' description column is processed after the stock code
                                            ' column.
                                            rec.Description = rec.StockItem.Description 'default description from stock item
                                            If IsNothing(rec.StockItem) Then ErrorsForLog = "Cannot find stock item '" & newValue & "'"
                                            ' When the sheet type disagrees with the stock item's
                                            ' BOM type, the stock item decides. Both rec.LineType
                                            ' and the type cell are rewritten, for example to
                                            ' "SB,Subassembly". The local LineType keeps the value
                                            ' read from the type column for the rest of this row.
                                            Select Case rec.StockItem.BomStockItemType 'set BOM item type to match stock record (only if already don't match
                                                Case BomStockItemType.Component 'Component
                                                    If rec.LineType <> BomComponentLineType.Component Then
                                                        templateStructure.RowCurrent_SetCellValueByTagID(TagID.billRecord, "CO,Component")
                                                        rec.LineType = BomComponentLineType.Component
                                                    End If
                                                Case BomStockItemType.Subassembly 'SubAssembly
                                                    If rec.LineType <> BomComponentLineType.Subassembly Then
                                                        templateStructure.RowCurrent_SetCellValueByTagID(TagID.billRecord, "SB,Subassembly")
                                                        rec.LineType = BomComponentLineType.Subassembly
                                                    End If
                                                Case BomStockItemType.Phantom 'Phantom
                                                    If rec.LineType <> BomComponentLineType.Phantom Then
                                                        templateStructure.RowCurrent_SetCellValueByTagID(TagID.billRecord, "PH,Phantom")
                                                        rec.LineType = BomComponentLineType.Phantom
                                                    End If
                                            End Select
                                            '-------------------
                                        End If
                                    End If
                                    '-----------------
                                Case zLineType.Document
                                    '-----------------
                                    If My.Computer.FileSystem.FileExists(newValue) = True Then
                                        ' FileExists is checked from the machine running the
                                        ' import. A path that is only valid elsewhere is rejected.
                                        rec.DocumentFile = newValue
                                    Else
                                        ErrorsForLog = "Cannot find file '" & newValue & "'"
                                    End If
                                Case zLineType.Comment
                                    '-----------------
                                    rec.CommentText = newValue
                                    '-----------------
                            End Select
                        Case TagID.description 'Description
                            ' For comment lines the text comes from the stock code column, so the
                            ' description column is not used.
                            If LineType = zLineType.Comment Then
                                'comment, will be imported by either stock or component code line
                            Else
                                'insert description from worksheet as Sage sets to the item description from Stocks
                                If useSheetDescription = True Then
                                    ' Applied only when useSheetDescription is set. Otherwise a
                                    ' component line keeps the stock item's description from
                                    ' above.
                                    If LineType <> zLineType.Document Then
                                        '--------------------------
                                        rec.Description = newValue
                                    End If
                                End If
                            End If
                        Case TagID.unitOfMeasure 'Unit of Measure
                            ' A blank unit of measure leaves the line's current or default value
                            ' unchanged rather than clearing it.
                            If newValue <> "" Then
                                '--------------------------
                                rec.UnitOfMeasure = newValue
                            End If
                        Case TagID.Qty 'Quantity
                            '---------
                            rec.Quantity = newValue
                        ' These tags are known for component lines but are deliberately not
                        ' stored. They fall into the read-only part of this Select.
                        Case TagID.routingID 'ROUT_ID
                            'routing ID for BOM operation lines
                        Case TagID.Rec_WC
                        Case TagID.OPER_NO
                        Case TagID.stop_input_Component 'inputStop
                        Case TagID.Instructions 'Instructions
                            rec.Instructions = newValue
                            '--------------------------
                        Case TagID.costPrice
                        Case TagID.notes
                            rec.Notes = newValue
                        Case TagID.saveCRCfromImport 'remove CRC from spreadsheet (cell A)
                            '--------------------------
                        Case Else
                            '--------------------------
                    End Select
                        '-----------------
                Else 'standard name/value store in system 
                    ' Tags not marked for manual import are written straight into the Sage field
                    ' named by tag.SQLName.
                    setAutoImportErrorMessage(kvp.Value) 'This shows new add in for Sage 200 exceptions
                    Select Case kvp.Value.TagID
                        Case Else
                            '--------------------------
                            If tag.ConID > 0 Then
                                ' A failed lookup for a tag with a ConID exits without LineEnd and
                                ' returns False, so no error text is written to the row here.
                                If accLookup.validate(kvp.Value) = False Then GoTo LineExit
                            End If
                            ImportTheColumn = True
                    End Select
                End If
                If ImportTheColumn Then
                    '-----------------
                    LastErrorPosition2 = "Setting PostTrans tag '" & tag.PostransName & "' which is defined as Sage 200 fieldname '" & tag.SQLName & "' = " & newValue
                    ' tag.SQLName must be a field name that rec.Fields knows. Otherwise the error
                    ' is caught only by the caller, not by this function.
                    rec.Fields.Item(tag.SQLName).Value = newValue
                    Count_Add += 1
                    '-----------------
                End If
                '----------------- 
                If templateStructure.extractStopOnAndReportAnyErrors(ErrorsForLog, kvp.Value.TagID) = True Then GoTo LineExitWithErrorWriting 'do not carry on - show screen error
NotProcessedSkipToNext:
            Else 'If row does not have a excel coulmn then is a default value
                'NO EXCEL COLUMN FO FIELD - OR ZERO
                If CreateNewRecord = True Then 'only preset values from column zero for new records
                    ' Defaults are only applied to new lines, so an update never overwrites
                    ' existing values with template defaults.
                    If tag.DefaultValue <> "" Then 'set field to a zero column default value
                        '-----------------
                        setLastPos(ProcName & " : Set default value " & SidCodeFullString & " " & tag.PostransName & " = " & tag.DefaultValue, "X")
                        rec.Fields.Item(tag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(kvp.Value)
                        '-----------------
                    End If 'has a default value
                End If 'create new record - so check column zero for a default value (done once only)
            End If
        Next
        '----- finished processing - write record -----
        templateStructure.RowImportEndProcess() 'Clear CRC column for all lines with BOM header code and fix values for lines with sub collectiosn
        ' From here on, rec holds every column of the row and is written once.
        setLastPos(ProcName & " : End of process", "X")
        Dim message
        If CreateNewRecord Then
            message = "Add component rec " & SidCodeFullString
        Else
            message = "Update component rec " & SidCodeFullString
        End If
        Dim bType = "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomComponentLine"
        acc.exceptionHandler.AddAllowables(rec, DataErrorText)
        ' HandleException returning non-zero retries the write. When it returns zero and does not
        ' set the stop flag, the loop leaves through Exit Do and the row counts as imported.
        Do
            Try
                '----------------------------------
                If CreateNewRecord = True Then
                    setLastPos(ProcName & " : End of process stage 1", "X")
                    ' The new line joins the default build package collection and is saved with
                    ' the parent BOM, not on its own. That is why bomParentRecordNeedsUpdating was
                    ' set when it was created.
                    bomRecord.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection.Add(rec)
                    setLastPos(ProcName & " : End of process stage 2", "X")
                    ' The new line has no Sage ID yet. The row, type, reference and sequence are
                    ' stored so the ID can be matched and written back after the parent is saved.
                    ' The reference stored is SidCodeFullString, and the write-back compares it
                    ' with the saved line's stock code, comment text or document path.
                    updateLineIDs.addBOMcomponentLine(rec.LineType, SidCodeFullString, CDbl(rec.SequenceNumber))
                Else
                    setLastPos(ProcName & " : End of process stage 3", "X")
                    ' Existing lines are saved straight away, unlike new lines.
                    rec.Update()
                End If
                '----------------------------------
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim extractHasStopErrorsNow As Boolean = False
                If acc.exceptionHandler.HandleException(rec, bType, message, ex, ErrorsForLog, extractHasStopErrorsNow, "") <> 0 Then
                    Continue Do
                End If
                ' The stop flag ends the row without LineEnd, and the import moves on to the next
                ' row.
                If extractHasStopErrorsNow = True Then 'do this row, fan out to next row
                    ImportProcessOK = False
                    GoTo LineExit
                End If
            Catch ex As Exception
                ' Any other exception is written to the row through LineEnd and the row returns
                ' False.
                ErrorsForLog = "The " & TableName & " could not be written. " & ex.Message
                GoTo LineExitWithErrorWriting
            End Try
            Exit Do
        Loop
        '----------------------------------
        setLastPos(ProcName & " : End of process stage 4", "X")
        ImportProcessOK = True
        ' Only new rows get their CRC cell reset here. Updated rows are finished by LineEnd below.
        If CreateNewRecord = True Then templateStructure.RowExtractCRCWrite(0)
LineExitWithErrorWriting:
        setLastPos(ProcName & " : End of process stage 5", "X")
        ' New rows without errors skip LineEnd, because their ID, version and POSTED flag are
        ' written later by ScanBOMwriteBackIDToLines.
        If CreateNewRecord = False Or ErrorsForLog <> "" Then LineEnd(ErrorsForLog, CreateNewRecord)
LineExit:
        Return ImportProcessOK
    End Function

    '****************************************************************************
    Public Function ImportRowAttachment(ByVal bomRecord As BomRecord, ByVal SiParent As String, ByVal SiVersion As String, ByRef bomRecordNeedsUpdating As Boolean, ByVal SbCommand As String) As Boolean
        'Done not in Sage 200

    End Function

    '****************************************************************************
    Public Function ImportRowDrawing(ByVal bomRecord As BomRecord, ByVal SiParent As String, ByVal SiVersion As String, ByRef bomRecordNeedsUpdating As Boolean, ByVal SbCommand As String) As Boolean
        'Done not in 200

    End Function

    '****************************************************************************
    Public Function ImportRowOperation(ByVal bomRecord As BomRecord, ByVal SiParent As String, ByVal SiVersion As String, ByRef bomParentRecordNeedsUpdating As Boolean, ByVal SbCommand As String, useSheetDescription As Boolean, Optional ShowFlag As Boolean = False) As Boolean

        '---------------------------------------------------------------------------------------
        Dim Count_Add As Long = 0   'this procedure
        'template tag values

        Dim LineType As zLineType
        ' Imports the current row as an operation, comment or document line. It follows the same
        ' flow, return values and exits as ImportRowComponent. It also uses the same shared
        ' "BOMcompSeq" ignore key.
        Dim DataErrorText As String = ""
        Dim ImportProcessOK As Boolean = False
        Dim CreateNewRecord As Boolean = False
        Dim CreateOperationCode As Boolean = False  'flagged if need to create a component/subassembly/phantom code (that did not exist before)
        'Get Primary BOM record key & the Guess BOM record key
        Dim SbCode As String = ""
        Dim ErrorsForLog As String = ""
        '----- getting values from spreadsheet -----
        Dim SiType As Long = 27 '_tagLine_Type  '27
        Dim SiID As Long = 11   '_tagLine_ID    '11
        Dim SbID As Long = 12   '_tagLine_SBCode '12
        Dim SidCodeFullString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(SiID), True, False) 'Change value
        Dim SidCode As Long = 0 ' Check we have lineID from the pre-fixed number in component infront of the besiID number
        Dim ReadCode As String = ""
        Dim SidTypeFullString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(SiType), True, False) 'Change value
        spiltSiID(SidTypeFullString, ReadCode, SidCode)
        ' The ID is only used as an operation line ID when it starts with "O". A component ID
        ' ("C...") must not find an operation line.
        If ReadCode <> "O" Then SidCode = 0 'if line type not operation then set SideCode back to zero
        Dim tagDefLineId As zTag = templateStructure.tagDefinitions.GetTagByID(SiID)      'used for line ID
        Dim SbCodeDisplayString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(SbID), False, False) 'Change value
        '------------------------------------------
        '---------------------------------------------------------------------------------------
        'Find record
        setLastPos(ProcName & ":Find record " & SidCodeFullString, "")
        windowManager.frmStatusUpdate("", "Importing operation record:" & SidCodeFullString & " " & SbCodeDisplayString)

        Dim rec As BillOfMaterials.BomOperationLine = Nothing 'So we check if record is shown with no Sage code is not locked
        ' An empty ID cell, or an ID not found in the default build package, makes the row a new
        ' line.
        If SidTypeFullString <> "" Then rec = GetOperationRecord(bomRecord, SidCode)

        '---------------------------------------------------------------------------------------
        'If removing record - remove record and exit process
        Dim DeleteRowState As Boolean = templateStructure.RowGetShouldDelete() 'told to get action
        ' A declined deletion falls through to the create/update path, the same as for components.
        If DeleteRowState = True Then
            If deleteOperationRecord(SidCodeFullString, rec, ErrorsForLog) = True Then
                bomParentRecordNeedsUpdating = True
                ImportProcessOK = True
                GoTo LineExit
            End If
        End If
        '---------------------------------------------------------------------------------------
        'If record does not exist then create record
        If IsNothing(rec) = True Then 'record does not exist so create a new record
            CreateNewRecord = True
            ' A new operation line has no BomOperationObject until a valid OP code is read in the
            ' stock code column.
            rec = BillOfMaterials.Factories.BomOperationLineFactory.Factory.CreateNew
            bomParentRecordNeedsUpdating = True 'set flag to write record
        End If
        '---------------------------------------------------------------------------------------
        'loop each column in template and load data from Excel sheet
        For Each kvp As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim tag As zTag = kvp.Value
            If runningOnDevMachine = True Then
                If tag.STOPcode = True Then Stop
            End If
            If tag.ExcelColumnNo > 0 Then 'Excel column not zero
                If tag.ReadOnlyValue = True Then GoTo NotProcessedSkipToNext 'not required as already has been done once
                '-----------------
                setLastPos(ProcName & ":Get value record " & SidCodeFullString, "")
                If runningOnDevMachine = True Then
                    If tag.STOPcode = True Then Stop
                End If
                Dim newValue As Object = templateStructure.TagRowImportGet(kvp.Value, CreateNewRecord, False, True, False, True)
                '-----------------
                Dim ImportTheColumn As Boolean = False
                ' As for components, manually imported tags with no Case, or with an empty Case,
                ' are read but not stored.
                If tag.ProcessManuallyImport = True Then
                    '-----------------
                    setLastPos(ProcName & ":Get value record " & SidCodeFullString & " " & tag.PostransName & " = " & tag.SQLName, "X")
                    If runningOnDevMachine = True Then
                        If tag.STOPcode = True Then Stop
                    End If
                    ImportTheColumn = False
                    Select Case kvp.Value.TagID 'processes SQL fields 
                        Case TagID.parent
                            '-------------------
                        Case TagID.PART_SEQ 'Operation Line Sequence
                            rec.SequenceNumber = newValue
                            '-------------------
                            'check value has been entered in spreadsheet!
                            If Not acc.exceptionHandler.isIgnored("BOMcompSeq") Then    'zero seq number!
                                If rec.SequenceNumber = 0 Then
                                    windowManager.frmStatusTempHide()
                                    Dim response As zsage200exceptionHandler.exceptionQresponse
                                    response = acc.exceptionHandler.AskAboutException("Sequence number is zero!", "Do you want to continue?", "Sequence number is zero", True)
                                    windowManager.frmStatusTempShowAgain()
                                    Select Case response
                                        Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                            ErrorsForLog = "Sequence number is zero!"
                                            GoTo LineExit
                                        Case zsage200exceptionHandler.exceptionQresponse.Proceed 'proceed to stop error, but don''t add to ignore list
                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways 'add warning to list of errors to do always
                                            acc.exceptionHandler.AddAllImport("BOMcompSeq")
                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                            acc.exceptionHandler.AddThisImport("BOMcompSeq")
                                    End Select
                                End If 'sequence number is zero
                            End If  'do not ignore exception
                        Case TagID.billRecord 'by TagID
                            ' Only OP, OC, OS and OD are valid here. Component codes such as CO
                            ' give the invalid type error.
                            Select Case UCase(templateStructure.TagRowImportGetString(tag, True, True))
                                Case "OP"
                                    '--------------------------
                                    rec.LineType = BomOperationLineType.Operation
                                    LineType = zLineType.Operation
                                Case "OC"
                                    '--------------------------
                                    rec.ShowCommentOnReport = False
                                    rec.LineType = BomOperationLineType.Comment
                                    LineType = zLineType.Comment
                                Case "OS"
                                    '--------------------------
                                    rec.ShowCommentOnReport = True
                                    rec.LineType = BomOperationLineType.Comment
                                    LineType = zLineType.Comment
                                Case "OD"
                                    '--------------------------
                                    'OD Insert Empty Line (Document) into Operations List
                                    rec.LineType = BomOperationLineType.Document
                                    LineType = zLineType.Document
                                Case Else
                                    '--------------------------
                                    ErrorsForLog = "Invalid Type x '" & newValue & "'"
                            End Select
                        ' For operation lines this column holds the operation code for OP, a file
                        ' path for OD, and the comment text for OC/OS.
                        Case TagID.stockRecord 'Operation Code 
                            Select Case LineType
                                Case zLineType.Operation
                                    '---------------------------------------------------------------
                                    'Only set details if operation code is valid
                                    If acc.curDB.manufacturing.operations.validate(newValue, ErrorsForLog) = True Then
                                        '-------------------
                                        If CreateNewRecord = True Then
                                            ' The operation object is only built for new lines. On
                                            ' an existing line the code is validated, but the
                                            ' attached operation and OPOperationID are left
                                            ' unchanged.
                                            Dim opRecord = BillOfMaterials.Factories.BomOperationFactory.Factory.CreateNew
                                            ' opRec is read straight after validate succeeds, so
                                            ' these lines must stay directly after that call.
                                            opRecord.PopulateFromOperationsRegister(acc.curDB.manufacturing.operations.opRec)
                                            rec.OPOperationID = acc.curDB.manufacturing.operations.opRec.PrimaryKey.GetDbKey
                                            rec.BomOperationObject = opRecord
                                        End If
                                        '-------------------
                                    End If
                                    '-----------------
                                Case zLineType.Document
                                    '-----------------
                                    If My.Computer.FileSystem.FileExists(newValue) = True Then
                                        rec.DocumentFile = newValue
                                    Else
                                        ErrorsForLog = "Cannot find file '" & newValue & "'"
                                    End If
                                Case zLineType.Comment
                                    '-----------------
                                    rec.CommentText = newValue
                                    '-----------------
                            End Select
                        Case TagID.description 'Description
                            ' Descriptions are not imported for operation lines of any type.
                            If LineType = zLineType.Comment Then
                                'this line not required for operation lines
                            End If
                        Case TagID.unitOfMeasure 'not required for operation line
                        Case TagID.Qty 'Quantity Per Run
                            ' This and the other CType(rec.BomOperationObject...) lines only apply
                            ' when BomOperationObject is set. For a new line that only happens when
                            ' the type column is OP and the operation code column was read earlier
                            ' in tagList.
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).QuantityPerRun = newValue 'over write the default number of 1'
                        Case TagID.routingID 'ROUT_ID 'Worker Group/Rate
                        Case TagID.rec_wc 'Resource No.
                        Case TagID.OPER_NO
                            'excel BOM template code operation number, allows user to identify operations(might not be resource code)
                        Case TagID.stop_input_Component 'inputStop
                        Case TagID.Instructions
                        Case TagID.costPrice
                        Case TagID.notes
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).Notes = newValue 'overwrite default description'
                        Case TagID.saveCRCfromImport 'remove CRC from spreadsheet (cell A)
                            '--------------------------
                        Case TagID.docRecord 'Drawing Reference 
                            'overwrite default blank
                            rec.DocumentFile = newValue
                        Case TagID.opt_W_sub 'is_subcontract
                            '--------------------------
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).Subcontract = newValue
                        Case TagID.prompt_for_start_qty 'non-printing
                            '--------------------------
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).Nonprinting = newValue
                        Case TagID.opt_overlap_qty 'Overlap Quatity
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).OverlapQuantity = newValue
                        Case TagID.shrinkageRate 'shrinkage percentage value
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).Shrinkage = newValue
                        Case TagID.opt_overlap_qty_percent 'Overlap Percentage
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).OverlapPercentage = newValue
                        Case TagID.opt_runtime_hrs_def 'Run Time Hours
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).DefaultRunTimeHours = newValue
                        Case TagID.opt_runtime_min_def 'Run Time Minutes
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).DefaultRunTimeMinutes = newValue
                        Case TagID.opt_runtime_sec_def 'Run Time Seconds
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).DefaultRunTimeSeconds = newValue
                        Case TagID.opt_delay_hrs_def 'Delay Hours
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).DelayHours = newValue
                        Case TagID.opt_delay_min_def 'Delay Minutes
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).DelayMinutes = newValue
                        Case TagID.opt_delay_sec_def 'Delay Seconds
                            If rec.BomOperationObject IsNot Nothing Then CType(rec.BomOperationObject, Operations.Operation).DelaySeconds = newValue
                        Case Else

                    End Select
                        '-----------------
                Else 'standard name/value store in system 
                    ' The same generic path as for components: the value is written to the Sage
                    ' field named by tag.SQLName.
                    setAutoImportErrorMessage(kvp.Value) 'This shows new add in for Sage 200 exceptions
                    Select Case kvp.Value.TagID
                        Case Else
                            '--------------------------
                            If tag.ConID > 0 Then
                                If accLookup.validate(kvp.Value) = False Then GoTo LineExit
                            End If
                            ImportTheColumn = True
                    End Select
                End If
                If ImportTheColumn Then
                    '-----------------
                    LastErrorPosition2 = "Setting PostTrans tag '" & tag.PostransName & "' which is defined as Sage 200 fieldname '" & tag.SQLName & "' = " & newValue
                    rec.Fields.Item(tag.SQLName).Value = newValue
                    Count_Add += 1
                    '-----------------
                End If
                '----------------- 
                If templateStructure.extractStopOnAndReportAnyErrors(ErrorsForLog, kvp.Value.TagID) = True Then GoTo LineExitWithErrorWriting 'do not carry on - show screen error
NotProcessedSkipToNext:
            Else 'If row does not have a excel coulmn then is a default value
                'NO EXCEL COLUMN FO FIELD - OR ZERO
                If CreateNewRecord = True Then 'only preset values from column zero for new records
                    If tag.DefaultValue <> "" Then 'set field to a zero column default value
                        '-----------------
                        setLastPos(ProcName & " : Set default value " & SidCodeFullString & " " & tag.PostransName & " = " & tag.DefaultValue, "X")
                        rec.Fields.Item(tag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(kvp.Value)
                        '-----------------
                    End If 'has a default value
                End If 'create new record - so check column zero for a default value (done once only)
            End If
        Next
        '----- finished processing - write record -----
        templateStructure.RowImportEndProcess() 'Clear CRC column for all lines with BOM header code and fix values for lines with sub collectiosn
        setLastPos(ProcName & " : End of process", "X")
        Dim message
        If CreateNewRecord Then
            message = "Add operation rec " & SidCodeFullString
        Else
            message = "Update operation rec " & SidCodeFullString
        End If
        Dim bType = "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomOperationLine"
        acc.exceptionHandler.AddAllowables(rec, DataErrorText)
        Do
            Try
                '----------------------------------
                If CreateNewRecord = True Then
                    ' As for components, the new line is saved with the parent BOM, and its ID is
                    ' written back later by ScanBOMwriteBackIDToLines.
                    bomRecord.BuildPackageSelector.DefaultBuildPackage.BomOperationLineCollection.Add(rec)
                    ' Operation line types are stored with an offset of 10 by addBOMoperationLine,
                    ' so they cannot be confused with component types during write-back.
                    updateLineIDs.addBOMoperationLine(rec.LineType, SidCodeFullString, CDbl(rec.SequenceNumber))
                Else
                    ' Existing operation lines are saved with UpdateWithCascade, while component
                    ' lines use Update.
                    rec.UpdateWithCascade()
                End If
                '----------------------------------
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim extractHasStopErrorsNow As Boolean = False
                If acc.exceptionHandler.HandleException(rec, bType, message, ex, ErrorsForLog, extractHasStopErrorsNow, "") <> 0 Then
                    Continue Do
                End If
                If extractHasStopErrorsNow = True Then 'do this row, fan out to next row
                    ImportProcessOK = False
                    GoTo LineExit
                End If
            Catch ex As Exception
                ErrorsForLog = "The " & TableName & " could not be written. " & ex.Message
                GoTo LineExitWithErrorWriting
            End Try
            Exit Do
        Loop
        '----------------------------------
        ImportProcessOK = True
        ' New rows without errors get no LineEnd. Their ID, version and POSTED flag come from
        ' ScanBOMwriteBackIDToLines.
        If CreateNewRecord = True Then templateStructure.RowExtractCRCWrite(0)
LineExitWithErrorWriting:
        If CreateNewRecord = False Or ErrorsForLog <> "" Then LineEnd(ErrorsForLog, CreateNewRecord)
LineExit:
        Return ImportProcessOK
    End Function

    '****************************************************************************
    Public Sub spiltSiID(ByVal SiIDTxt As String, ByRef lineTypeAtStartOfID As String, ByRef SiID As Long)
        ' The first character is the line type letter ("C" or "O"). The rest is parsed with Val,
        ' which gives 0 for non-numeric text.
        lineTypeAtStartOfID = Left(SiIDTxt, 1)
        SiID = 0  'get line ID of item if has one
        If Len(SiIDTxt) > 1 Then
            ' For example, "C57" sets SiID to 57. "C" alone, or an empty string, leaves it at 0.
            SiID = Val(Right(SiIDTxt, Len(SiIDTxt) - 1))
        End If
    End Sub

    '****************************************************************************
    Public Function deleteCompononetRecord(ByVal SiCode As String, ByVal componentLineRecord As BillOfMaterials.BomComponentLine, ByRef DataErrorText As String) As Boolean
        ' Returns True whenever the deletion was confirmed, even if the line was not found or the
        ' delete failed. Those outcomes are written to row tag 1 and counted in Count_Error.
        ' Returns False when warnAboutDeletion refuses, or when HandleException sets the noUnlock
        ' flag. The caller then continues with the create/update path.
        Dim return1 As Boolean = False
        Dim bType As String = ""
        '-------------------------
        setLastPos(ProcName & ":Delete record " & SiCode, "")
        If templateStructure.warnAboutDeletion(0) = False Then
        Else
            If IsNothing(componentLineRecord) = False Then
                Try
                    bType = "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomComponentLine"
                    acc.exceptionHandler.AddAllowables(componentLineRecord, bType)
                    ' HandleException returning non-zero retries the delete. Any other outcome
                    ' leaves the loop after one attempt.
                    Do
                        Try
                            componentLineRecord.Delete()
                            Count_Delete += 1
                            ' Records the deleted row so the sheet can be updated once the import
                            ' finishes.
                            deleteRow.deletedRow(0, 0) 'INPUT sent date delete
                            Exit Do
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim noUnlock As Boolean = False
                            If acc.exceptionHandler.HandleException(componentLineRecord, bType, "Delete Component Record", ex, DataErrorText, noUnlock, "") <> 0 Then
                                Continue Do
                            End If
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & DataErrorText, True)
                            ' The line is still on the BOM. Returning False here makes the caller
                            ' treat the row as an update.
                            If noUnlock = True Then
                                Return False
                            End If
                        Catch ex As Exception
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                            Count_Error += 1
                        End Try
                        Exit Do
                    Loop

                Catch ex As Exception
                    Count_Error += 1
                    templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                End Try
            Else 'record not found
                ' A delete row with an empty or unknown ID is reported as DELETE_CANNOT_FIND and
                ' still returns True.
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If
            return1 = True
        End If
        '-------------------------
        Return return1
    End Function

    '****************************************************************************
    Public Function deleteOperationRecord(ByVal SiCode As String, ByVal operationLineRecord As BillOfMaterials.BomOperationLine, ByRef DataErrorText As String) As Boolean
        ' Returns the same results under the same rules as deleteCompononetRecord, but for
        ' operation lines.
        Dim return1 As Boolean = False
        Dim bType As String = ""
        '-------------------------
        setLastPos(ProcName & ":Delete record " & SiCode, "")
        If templateStructure.warnAboutDeletion(0) = False Then
        Else
            If IsNothing(operationLineRecord) = False Then
                Try
                    bType = "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomOperationLine"
                    acc.exceptionHandler.AddAllowables(operationLineRecord, bType)
                    Do
                        Try
                            operationLineRecord.Delete()
                            Count_Delete += 1
                            deleteRow.deletedRow(0, 0) 'INPUT sent date delete
                            Exit Do
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim noUnlock As Boolean = False
                            If acc.exceptionHandler.HandleException(operationLineRecord, bType, "Delete Operation Record", ex, DataErrorText, noUnlock, "") <> 0 Then
                                Continue Do
                            End If
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & DataErrorText, True)
                            If noUnlock = True Then
                                Return False
                            End If
                        Catch ex As Exception
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                            Count_Error += 1
                        End Try
                        Exit Do
                    Loop

                Catch ex As Exception
                    Count_Error += 1
                    templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                End Try
            Else 'record not found
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If
            return1 = True
        End If
        '-------------------------
        Return return1
    End Function

    ''' <summary>
    ''' Searches only the default build package. Any exception while reading it returns Nothing, so
    ''' the row is then treated as a new line.
    ''' </summary>
    Public Function GetOperationRecord(ByVal rec As BomRecord, ByVal OperationLineID As Long) As BillOfMaterials.BomOperationLine
        'returns the record from a sage 200 BOM record (rec) if with the same ID (lineID)
        Dim foundRecord As BillOfMaterials.BomOperationLine = Nothing
        Try
            Dim BOMoperationLineCollection = rec.BuildPackageSelector.DefaultBuildPackage.BomOperationLineCollection
            For Each operationLine As BillOfMaterials.BomOperationLine In BOMoperationLineCollection
                If OperationLineID = operationLine.BomOperationLineID Then
                    foundRecord = operationLine
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        Return foundRecord
    End Function

    ''' <summary>
    ''' Same rules as GetOperationRecord. An ID of 0, from an empty cell or an "O" ID, only matches
    ''' a line whose ID is 0.
    ''' </summary>
    Public Function GetComponentRecord(ByVal rec As BomRecord, ByVal ComponentLineID As Long) As BillOfMaterials.BomComponentLine
        'returns the record from a sage 200 BOM record (rec) if with the same ID (lineID)
        Dim foundRecord As BillOfMaterials.BomComponentLine = Nothing
        Try
            Dim BOMcomponentLineCollection = rec.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection
            For Each componentLine As BillOfMaterials.BomComponentLine In BOMcomponentLineCollection
                If ComponentLineID = componentLine.BomComponentLineID Then
                    foundRecord = componentLine
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        Return foundRecord
    End Function

    ''' <summary>
    ''' Holds the new lines added during an import so their Sage IDs can be written back once the
    ''' parent BOM has been saved. Entries are keyed by sheet row, and each is removed once its ID
    ''' has been written.
    ''' </summary>
    Public Class ImportSage200manBOMitemUpdateLineIDsClass
        'these procedure used to write back Line IDs form Prod BOM to check file BOM for
        'any line where new code cannot be used at time of writing, holds the stock code at the time of writing so when updating the ID at the end it optimises checking
        'held in list order by spreadsheet row
        Private recList As New SortedList(Of Long, updateLine) 'holds the spreadshet row, lineType, stock code and sequence number of the line

        Public Sub addBOMcomponentLine(ByVal _LineType As Integer, ByVal _StockCode As String, ByVal _SequenceNumber As Double)
            'add a line from a BOM component item to the list
            addBOMLine(_LineType, _StockCode, _SequenceNumber)
        End Sub

        ''' <summary>
        ''' The offset keeps operation types apart from component types. For example, an operation
        ''' document line (3) is stored as 13, while a component comment (3) stays as 3.
        ''' </summary>
        Public Sub addBOMoperationLine(ByVal _LineType As Integer, ByVal _StockCode As String, ByVal _SequenceNumber As Double)
            'add a line from and operation item to the list
            addBOMLine(_LineType + 10, _StockCode, _SequenceNumber) 'the '10' is to line types for component treat as different from operation line by up 10
        End Sub

        ''' <summary>
        ''' The reference is stripped, trimmed and cut to 300 characters. The write-back compares
        ''' against text prepared the same way, so these limits must match
        ''' ScanBOMwriteBackIDToLines.
        ''' </summary>
        Private Sub addBOMLine(ByVal _LineType As Integer, ByVal _StockCode As String, ByVal _SequenceNumber As Double)
            'add a stock item to the list of items to check later
            Dim newUpdateLine As New updateLine
            With newUpdateLine
                .LineType = _LineType
                .SequenceNumber = _SequenceNumber
                .Reference = Left(Tools.Text.StripHiddenAndTrim(_StockCode, 0), 300)
            End With
            ' SortedList.Add throws ArgumentException if the key already exists, so each sheet row
            ' can only be added once before it is matched and removed.
            recList.Add(templateStructure.RowCurrent, newUpdateLine) 'add row with line types (connected with row in spreedhseet)
        End Sub

        ''' <summary>
        ''' Run after the parent BOM has been saved, when the new lines have Sage IDs. A row matches
        ''' a saved line when its sequence number, reference and line type are all equal. For a
        ''' match, the row receives the ID ("C57" or "O57"), the version if that column exists, and
        ''' "POSTED". Count_Add is increased by the number of rows matched. Unmatched rows stay in
        ''' the list.
        ''' </summary>
        Public Sub ScanBOMwriteBackIDToLines(ByVal bomRecord As BomRecord, ByVal BomVersion As String, ByRef Count_Add As Long) 'record all stock items codes in memory
            'scan each spreadsheet row with this ID written back the sage 200 prod BOM, write the ID back the sheet, and then clear from list
            'list order by spreadsheet row
            Dim tagColPostransFlag As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagID.processedToSage200) 'returns Excel column number
            ' Tag 27 is the same column that ImportRowComponent and ImportRowOperation split with
            ' spiltSiID. The prefix written here decides which lookup can use it next time.
            Dim tagColID As Long = templateStructure.tagDefinitions.GetTagColumnByID(27) 'line ID column
            Dim tagColVersion As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagID.BOMversion)
            Dim foundLineMatchesTextLine As Boolean = False
            Dim useText As String = ""
            'start with component code lines - search for code
            Try
                Dim BOMcomponentCollection = bomRecord.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection
                For Each bomLine As BillOfMaterials.BomComponentLine In BOMcomponentCollection
                    foundLineMatchesTextLine = False 'reset
                    For Each kvp As KeyValuePair(Of Long, updateLine) In recList
                        useText = ""
                        ' The numbers are Sage component line type values: 3 is a comment and 4 is
                        ' a document. They must follow the same text rules as addBOMLine to match.
                        Select Case bomLine.LineType
                            Case 3
                                'comment  use comment text
                                useText = Left(Tools.Text.StripHiddenAndTrim(bomLine.CommentText, 0), 300)
                            Case 4
                                'document use document link 
                                useText = Left(bomLine.DocumentFile, 300)
                            Case Else
                                'others - use stock code
                                useText = Left(bomLine.StockCode, 300)
                        End Select
                        ' Line types are compared as stored, with no offset for component lines.
                        ' Because of the offset, an operation entry can never match here.
                        If kvp.Value.SequenceNumber = CDbl(bomLine.SequenceNumber) And kvp.Value.Reference = useText And kvp.Value.LineType = bomLine.LineType Then
                            'a match - so write back ot spreadsheet (i.e. mark as uploaded)
                            Dim BOMlineID As String = "C" & CStr(bomLine.BomComponentLineID)
                            excelHelper.ActiveSheetSetCellTextRef(kvp.Key, tagColID, BOMlineID) 'write to spreadsheet
                            If tagColVersion > 0 Then
                                'only write back if column exists
                                excelHelper.ActiveSheetSetCellTextRef(kvp.Key, tagColVersion, BomVersion) 'write to spreadsheet
                            End If
                            excelHelper.ActiveSheetSetCellTextRef(kvp.Key, tagColPostransFlag, "POSTED") 'write to spreadsheet
                            Count_Add += 1
                            ' Removing the entry changes recList during its own For Each. The Exit
                            ' For straight after is what stops the enumerator from being used
                            ' again.
                            recList.Remove(kvp.Key) 'delete key (component already matched prod BOM with the same ID and stock Code)
                            kvp = Nothing 'delete reference
                            foundLineMatchesTextLine = True
                            Exit For
                        End If
                    Next
                Next
            Catch ex As Exception

            End Try
            'carry on with the operation BOM lines (if any left unmatched)
            If recList.Count > 0 Then
                Try
                    Dim BOMoperationLineCollection = bomRecord.BuildPackageSelector.DefaultBuildPackage.BomOperationLineCollection
                    For Each bomLine As BillOfMaterials.BomOperationLine In BOMoperationLineCollection
                        foundLineMatchesTextLine = False 'reset
                        For Each kvp As KeyValuePair(Of Long, updateLine) In recList
                            useText = ""
                            ' Sage operation line type values: 2 is a comment and 3 is a document.
                            ' Operation lines are matched by the operation's Reference.
                            Select Case bomLine.LineType
                                Case 2
                                    'comment  use comment text
                                    useText = Left(Tools.Text.StripHiddenAndTrim(bomLine.CommentText, 0), 300)
                                Case 3
                                    'document use document link 
                                    useText = Left(bomLine.DocumentFile, 300)
                                Case Else
                                    'others - use operation reference
                                    useText = Left(CType(bomLine.BomOperationObject, Operations.Operation).Reference, 300)
                            End Select
                            ' The offset of 10 added in addBOMoperationLine is applied again here
                            ' before comparing.
                            If kvp.Value.SequenceNumber = CDbl(bomLine.SequenceNumber) And kvp.Value.Reference = useText And kvp.Value.LineType = bomLine.LineType + 10 Then
                                'a match - so write back ot spreadsheet (i.e. mark as uploaded)
                                Dim BOMlineID As String = "O" & CStr(bomLine.BomOperationLineID)
                                If tagColVersion > 0 Then
                                    'only write back if column exists
                                    excelHelper.ActiveSheetSetCellTextRef(kvp.Key, tagColVersion, BomVersion) 'write to spreadsheet
                                End If
                                excelHelper.ActiveSheetSetCellTextRef(kvp.Key, tagColPostransFlag, "POSTED") 'write to spreadsheet
                                Count_Add += 1
                                excelHelper.ActiveSheetSetCellTextRef(kvp.Key, tagColID, BOMlineID) 'write to spreadsheet
                                ' As above, this Remove must be followed directly by Exit For.
                                recList.Remove(kvp.Key) 'delete key (operation already matched prod BOM with the same ID and reference)
                                kvp = Nothing 'delete reference
                                foundLineMatchesTextLine = True
                                Exit For
                            End If
                        Next
                    Next
                Catch ex As Exception

                End Try
            End If
        End Sub

        ''' <summary>
        ''' One pending write-back: the line type (operation types with the offset of 10), the
        ''' prepared reference text and the sequence number.
        ''' </summary>
        Public Class updateLine
            Public LineType As Integer = 0
            Public Reference As String = ""
            Public SequenceNumber As Double = 0
        End Class
    End Class

    ''' <summary>
    ''' Writes status values to every row of one BOM block, where a block is the run of adjacent
    ''' rows found around a row for a parent code.
    ''' </summary>
    Public Class ImportSage200manBOMitemwriteToAllSameRows
        Public Sub New()
        End Sub

        ''' <summary>
        ''' With a version number given, the block must match both the parent code and the existing
        ''' version (SiVersion). Without one, only the parent code is matched. The block is searched
        ''' for around the current row.
        ''' </summary>
        Public Sub writeVersionNo(ByVal SiParent As String, ByVal SiVersion As String, ByVal newVersionNumber28 As String, ByVal SbCommand3 As String, ByVal postedColumnValue1 As String, ByVal clearCRCcolumn As Boolean, SiIDColumn As Boolean)
            'write the version number to all rows with the code ic column 8 SiParent is at row (by default) or a row match - this procedure is used a number of times in this proc
            '-----------------------------------------------------------
            Dim targetRow As Long = templateStructure.RowCurrent '(default) or find row where SfcodeValue matches text SfcodeValue 
            Dim TopRow As Long = 0 'return value from below procedure with top row number
            Dim bottomRow As Long = 0 'return value from below procedure with bottom row number
            Dim tagCommandCol As Long = templateStructure.tagDefinitions.GetTagByID(TagID.confirmRecord).ExcelColumnNo
            Dim tagPostedFlagCol As Long = templateStructure.tagDefinitions.GetTagByID(TagID.processedToSage200).ExcelColumnNo
            Dim tagVersionNoCol As Long = templateStructure.tagDefinitions.GetTagByID(TagID.BOMversion).ExcelColumnNo
            Dim tagSiParentCol As Long = templateStructure.tagDefinitions.GetTagByID(TagID.parent).ExcelColumnNo
            Dim tagCRCcol As Long = templateStructure.tagDefinitions.GetTagByID(TagID.saveCRCfromImport).ExcelColumnNo
            Dim tagSiIDcol As Long = templateStructure.tagDefinitions.GetTagByID(27).ExcelColumnNo 'line ID column
            '-----------------------------------------------------------
            If newVersionNumber28 <> "" Then
                If excelHelper.ActiveSheetGetCol4TopAndBottomWithSameValueIn2Columns(tagSiParentCol, SiParent, tagVersionNoCol, SiVersion, targetRow, TopRow, bottomRow) = True Then 'matched values found
                    ' The loop steps +1 from bottomRow to TopRow, so it only visits rows when the
                    ' helper returns bottomRow not greater than TopRow.
                    For rowIndex As Long = bottomRow To TopRow
                        If tagCommandCol > 0 Then excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagCommandCol, SbCommand3) 'set import flag
                        ' Unlike the command column, the posted flag column has no check for being
                        ' 0.
                        excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagPostedFlagCol, postedColumnValue1) 'write to spreadsheet
                        If tagVersionNoCol > 0 And newVersionNumber28 <> "" Then excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagVersionNoCol, newVersionNumber28) 'write version number to spreadsheet
                        If clearCRCcolumn = True Then excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagCRCcol, "") 'clear CRC value (should be clear anyway)
                        If SiIDColumn = True Then excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagSiIDcol, "") 'clear Sage 200 ID 
                    Next
                End If
            Else
                If excelHelper.ActiveSheetGetCol4TopAndBottomWithSameValue(tagSiParentCol, SiParent, targetRow, TopRow, bottomRow, True) = True Then 'matched values found

                    ' In this branch newVersionNumber28 is empty, so the version cell is never
                    ' written.
                    For rowIndex As Long = bottomRow To TopRow
                        If tagCommandCol > 0 Then excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagCommandCol, SbCommand3) 'set import flag
                        excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagPostedFlagCol, postedColumnValue1) 'write to spreadsheet
                        If tagVersionNoCol > 0 And newVersionNumber28 <> "" Then excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagVersionNoCol, newVersionNumber28) 'write version number to spreadsheet
                        If clearCRCcolumn = True Then excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagCRCcol, "") 'clear CRC value (should be clear anyway)
                        If SiIDColumn = True Then excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagSiIDcol, "") 'clear Sage 200 ID 
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes only the version number to the block of rows with this parent code around the
        ''' current row. SiVersion is not used to find the block.
        ''' </summary>
        Public Sub writeVersionNo(ByVal SiParent As String, ByVal SiVersion As String, ByVal newVersionNumber28 As String)
            'write the version number to all rows with the code ic column 8 SiParent is at row (by default) or a row match - this procedure is used a number of times in this proc
            '-----------------------------------------------------------
            Dim targetRow As Long = templateStructure.RowCurrent '(default) or find row where SfcodeValue matches text SfcodeValue 
            Dim TopRow As Long = 0 'return value from below procedure with top row number
            Dim bottomRow As Long = 0 'return value from below procedure with bottom row number
            Dim tagVersionNoCol As Long = templateStructure.tagDefinitions.GetTagByID(TagID.BOMversion).ExcelColumnNo
            Dim tagSiParentCol As Long = templateStructure.tagDefinitions.GetTagByID(TagID.parent).ExcelColumnNo
            '-----------------------------------------------------------
            If excelHelper.ActiveSheetGetCol4TopAndBottomWithSameValue(tagSiParentCol, SiParent, targetRow, TopRow, bottomRow, True) = True Then 'matched values found
                For rowIndex As Long = bottomRow To TopRow
                    If tagVersionNoCol > 0 Then excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagVersionNoCol, newVersionNumber28) 'write version number to spreadsheet
                Next
            End If
        End Sub

        ''' <summary>
        ''' Clears the CRC cell on every row of the parent's block around the given row. The block
        ''' is found by parent code only.
        ''' </summary>
        Public Sub writeClearCRCcolWithSameParent(ByVal SiParent As String, ByVal row As Long)
            'when setting finished (or row to empty for row deletion) clear all the CRC's of lines with the same parent
            '-----------------------------------------------------------
            Dim top As Long = 0
            Dim bottom As Long = 0
            '-----------------------------------------------------------
            Dim tagCRCcol As Long = templateStructure.tagDefinitions.GetTagByID(TagID.saveCRCfromImport).ExcelColumnNo
            Dim tagSiParentCol As Long = templateStructure.tagDefinitions.GetTagByID(TagID.parent).ExcelColumnNo
            If excelHelper.ActiveSheetGetCol4TopAndBottomWithSameValue(tagSiParentCol, SiParent, row, top, bottom, True) = True Then 'matched values found
                ' As in writeVersionNo, rows are only visited when bottom is not greater than top.
                For rowIndex As Long = bottom To top 'write to all rows with the same SFcode value in SfcodeColumn from top row to bottom row
                    excelHelper.ActiveSheetSetCellTextRef(rowIndex, tagCRCcol, "")
                Next
            End If
            '-----------------------------------------------------------
        End Sub
    End Class

    ''' <summary>
    ''' Used only for branching inside this class. Its values are not Sage line type values and must
    ''' not be compared with rec.LineType. Component is 0, so it is what a row starts as before its
    ''' type column is read.
    ''' </summary>
    Public Enum zLineType
        Component = 0
        Subassembly = 1
        Comment = 2
        Document = 3
        Operation = 4
        Phantom = 5
    End Enum

End Class
