' Imports stock item discount records from template rows into the Sage 200 price book. Import
' shows an HTML instruction window and starts the top-level import only when the user answers OK.
' ImportRow handles one row in this order: it reads the ID and either deletes the record or loads
' or creates it. It then walks every tag to set fields, checks the unit, and runs qtyBreaks before
' and after Update. Last, it assigns the customer discount group. The shared qtyBreaks helper
' holds per-row cached state that ImportRow resets at each attempt, and validateTags is meant to
' run before the first row.
Imports PostTrans200obj.zsage200exceptionHandler
Imports Sage.Accounting.PriceBook
Imports Sage.ObjectStore
Partial Public Class ImportSage200discStk : Inherits ImportCommon
    ''' <summary>
    ''' Shared by every row; it caches values read from quantity-break tags and supplies group-link
    ''' deletion, auto naming and the before and after update steps. ImportRow clears its cache at
    ''' each ReImport.
    ''' </summary>
    Dim qtyBreaks As New ImportSage200_discQty

    Private Property PriCode As Boolean

    Public Sub Import()
        ' Records which import is running so that shared base code can treat this import as stock
        ' discounts.
        Me.importType = zSage200importType.Sage200discStk

        Dim windowName As String = "Import Stock Discount Records"
        ' The message is HTML for the summary window and names the company being written to, so
        ' the user can confirm the target before anything is imported.
        Dim msg As String = "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        msg = msg & "<b>IMPORTANT</b>: Please make sure you have read the instructions and watched the training video before using this import functionality.</br></br>"

        msg = msg & "<h3>One to One Relation</h3>"

        msg = msg & "<b>DsDiscGrp column: </b>Beware you should only use the DsDiscGrp column if you have a one to one relationship between Customer Discount Group records and Stock Discount records. </br></br>"
        msg = msg & "If you have more than one group assigned, to the Stock Discount listed, and then re assign Customer Discount Group using this column, PostTrans will delete the other assignments and assign only the one Customer Discount group to the record</br>"
        msg = msg & "Any allocations of Stock Discount to a Customer Discount Group will overwrite any others which exist for that stock code.</br></br>"

        msg = msg & "<h3>One to Many Relation</h3>"
        msg = msg & "If you want to assign many Customer Discount Groups to a Stock Discount record, use special PostTrans Tempate (Sage200discLink) to assign the relationships between Customer Discount Group <-> Stock Discount. </br></br>"

        msg = msg & templateStructure.tagDefinitions.GetDevNotesIfNeedBe
        msg = msg & "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>" & _
        "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  " & _
        "If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"
        ' Every underscore in the finished text, including any added by the dev notes, becomes
        ' five non-breaking spaces, so underscores act as indentation.
        msg = msg.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        Dim opt As New zWindowManager.SummaryDisplayOptionsClass
        opt.HideCancelALLBut = True
        ' Only the "OK" result starts the import; any other answer returns with nothing written.
        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, windowName, msg, opt) = "OK" Then
            Import_Static_TopLevel()
        End If
    End Sub

    ''' <summary>
    ''' Call first before the first call to import row
    ''' </summary>
    Public Function validateTags() As Boolean
        ' Delegates entirely to the quantity-break helper, so tag validation rules live there.
        Return qtyBreaks.validateTags
    End Function

    ''' <summary>
    ''' Returns True after a delete attempt even when the delete failed, because failures are
    ''' counted and written to the row's return message. Otherwise it returns True only when control
    ''' reaches the end normally, and False on cancel, lookup failure or a handler request to stop.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean
        Dim cnt As Long = 0
        Dim msg As String = ""
        Dim success As Boolean = False 'if this row import fully commited successful
        Dim newRecord As Boolean = False

        Dim FoundCashAccCode As Boolean = False 'cust code is supplied in the import file, and found is SL

        Dim txtname, txtstockcode, txtUnit, txtGroupCode As String
        Dim txtStartDate As String
        txtname = "" : txtstockcode = "" : txtUnit = "" : txtGroupCode = "" : txtStartDate = ""
        Dim bCurChangeAgnreed As Boolean = False
        Dim exceptionHandlerWhatImportIs As String = ""
        Dim txtCurrency As String = ""
        Dim qtyBSaveRec As Boolean = False

        ' Re-entry point used after the user agrees to revert a currency change: the whole row is
        ' read again from the sheet, and bCurChangeAgnreed stays True so the currency comparison
        ' is skipped on the second pass.
        ReImport:

        ' Clears values cached from the previous row or attempt so quantity-break data cannot
        ' carry over.
        qtyBreaks.ResetAllCache()

        ' The ID cell is read as text and converted through a double to Long, for example "42"
        ' gives 42. A blank or zero ID means a new record.
        Dim txtID As Long = CLng(ConvertStringToDouble(templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(TagDefID.ID), True, False)))
        Dim taGetName As zTag = templateStructure.tagDefinitions.GetTagByID(TagDefID.DsGrpCode)
        Dim txtDisName As String = templateStructure.TagRowImportGetString(taGetName, True, True)
        ' An over-long name is reported; if the stop-on-error check says stop, the row jumps to
        ' LineEnd without writing anything.
        If Len(txtDisName) > taGetName.TextLength Then
            msg = "Stock Discount code cannot not be longer than " & taGetName.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(msg, taGetName.TagID) Then GoTo LineEnd
        End If

        Dim strID As String = CType(txtID, String)

        setLastPos(ProcName & ":Find record " & strID, "")

        windowManager.frmStatusUpdate("", "Importing discount record:" & txtID & " " & txtDisName)

        Dim sidCol As New Sage.Accounting.PriceBook.StockItemDiscounts
        Dim sID As StockItemDiscount = Nothing

        ' A nonzero ID must already exist, for both delete and update; a missing one is reported
        ' and the row returns False.
        If txtID <> 0 Then
            sID = sidCol.Item(txtID)
            If IsNothing(sID) Then
                msg = "Cannot find Stock Discount record '" & txtID & "'"
                templateStructure.extractStopOnAndReportAnyErrors(msg, TagDefID.ID)
                Return False
            End If
        End If

        If templateStructure.RowGetShouldDelete Then
            'START DELETE PART ==========================

            setLastPos(ProcName & ":Delete record " & strID, "")

            ' Declining the deletion warning ends the row with False before anything is removed.
            If templateStructure.warnAboutDeletion(0) = False Then Return False
            If Not IsNothing(sID) Then
                Try
                    exceptionHandlerWhatImportIs = "Sage.Accounting.PriceBook.StockItemDiscount"
                    ' Registers the record with the exception handler under this type name so
                    ' HandleException can recognise errors raised for it.
                    acc.exceptionHandler.AddAllowables(sID, exceptionHandlerWhatImportIs)
' Retry point: when HandleException returns nonzero, the group links and the record are deleted
' again.
Label1:             'reimport point
                    Try
                        ' The discount's customer group links are removed before the discount
                        ' itself is deleted.
                        qtyBreaks.StockItemDiscount_DeleteAllInGroup(sID.StockItemDiscount, txtDisName, msg)
                        sID.Delete()
                        Count_Delete += 1
                        deleteRow.deletedRow(0, 0)
                    Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                        Dim preventAccountingEngineHandlingWarning As Boolean = False
                        If acc.exceptionHandler.HandleException(sID, exceptionHandlerWhatImportIs, "Delete Stock Discount", ex, msg, preventAccountingEngineHandlingWarning, "") <> 0 Then
                            GoTo Label1
                        Else
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(TagDefID.returnMess, "DELETE_NOTALLOWED:" & msg, True)
                            ' When the handler asks to suppress its warning the row returns False;
                            ' otherwise the failure is only counted and reported, and the row
                            ' still returns True.
                            If preventAccountingEngineHandlingWarning Then Return False
                        End If
                    Catch ex As Exception
                        templateStructure.RowExtractTagSet(TagDefID.returnMess, "DELETE_NOTALLOWED:" & ex.Message, True)
                        Count_Error += 1
                    End Try
                Catch ex As Exception
                    Count_Error += 1
                    templateStructure.RowExtractTagSet(TagDefID.returnMess, "DELETE_NOTALLOWED:" & ex.Message, True)
                End Try
            Else
                ' A delete row with no usable ID cannot be matched, so it is counted as an error
                ' with a fixed message.
                Count_Error += 1
                templateStructure.RowExtractTagSet(TagDefID.returnMess, "DELETE_CANNOT_FIND ID", True)
            End If
            'END DELETE PART ==========================
            Return True
        End If

        ' newRecord decides later behaviour: default values, the currency rule and whether a stock
        ' code change needs confirmation.
        If IsNothing(sID) = False Then
        Else
            newRecord = True
            sID = sidCol.AddNew()

        End If

        setLastPos(ProcName & " : Initialisation Do Tags ", "")
        ' Each tag with a sheet column that is not read-only is read from the row. Tags without a
        ' column only supply default values, and only for new records.
        For Each org As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim ut As zTag = org.Value
            If runningOnDevMachine Then If ut.STOPcode Then Stop 'for dev only

            If ut.ExcelColumnNo > 0 Then
                'check this tag is actually present 
                If ut.ReadOnlyValue = False Then
                    setLastPos(ProcName & ":Get value record " & strID, "")
                    If runningOnDevMachine Then If ut.STOPcode Then Stop 'for dev only
                    Dim val As Object = templateStructure.TagRowImportGet(org.Value, newRecord, False, True, False, True)
                    Dim setUsingSageMetaData As Boolean = False
                    ' Tags flagged for manual processing are handled case by case below; all
                    ' others are written straight to the Sage field named by SQLName.
                    If ut.ProcessManuallyImport Then
                        'need special process
                        setLastPos(ProcName & ":Get value record " & strID & " " & ut.PostransName & " = " & ut.SQLName, "X")
                        setUsingSageMetaData = False
                        Select Case org.Value.TagID
                            Case TagDefID.DsType
                                ' The cell is converted to a number: "0" gives Percentage, "1"
                                ' gives Value and "2" gives ConvertValue. Any other value only
                                ' sets msg, which is reported after the Select.
                                Select Case ConvertStringToDouble(CStr(val))
                                    Case 0
                                        sID.DiscountType = DiscountTypeEnum.Percentage
                                    Case 1
                                        sID.DiscountType = DiscountTypeEnum.Value
                                    Case 2
                                        sID.DiscountType = DiscountTypeEnum.ConvertValue
                                    Case Else
                                        msg = "Invalid discouint type"
                                End Select

                            Case TagDefID.DsCur
                                ' On a new record the currency is set when the cell is non-empty
                                ' and valid, and txtCurrency then feeds the auto name.
                                If newRecord Then
                                    If val <> "" Then
                                        If acc.curDB.currency.validate(val, msg) Then
                                            sID.Currency = acc.curDB.currency.getObjByISOcode(val)
                                            txtCurrency = val
                                        End If
                                    End If
                                Else  'edit
                                    ' On edit, txtCurrency starts as the record's existing ISO
                                    ' code. The cell value is passed through ExtractCodeIfNeedBe
                                    ' with a comma before it is compared, but val itself is what
                                    ' gets validated and set.
                                    If val <> "" And bCurChangeAgnreed = False Then
                                        Dim oldISO As String = acc.curDB.currency.GetCodeByID(sID.Currency.SYSCurrencyID)
                                        txtCurrency = oldISO
                                        Dim newISO As String = val
                                        Globals.Tools.Text.ExtractCodeIfNeedBe(newISO, ",")
                                        If newISO <> oldISO Then
                                            If acc.curDB.currency.validate(val, msg) Then
                                                ' Setting the currency on an existing record can
                                                ' throw. The user is then asked whether to revert:
                                                ' No leaves the function with its default False, and
                                                ' Yes writes the old code into the cell and restarts
                                                ' the row at ReImport.
                                                Try
                                                    sID.Currency = acc.curDB.currency.getObjByISOcode(val)
                                                    txtCurrency = val
                                                Catch ex As Exception
                                                    windowManager.frmStatusTempHide()
                                                    templateStructure.RowCurrent_MoveToCellbyTagID(TagDefID.DsCur)
                                                    Dim res As DialogResult = MsgBox("You have nominated to change the currency from " & oldISO & " to " & val & " but this cannot be edited on a LIVE account." & vbNewLine & vbNewLine & "Revert back to " & oldISO & "?", MsgBoxStyle.YesNo, ApplicationName)
                                                    If res <> DialogResult.Yes Then Exit Function
                                                    templateStructure.RowCurrent_SetCellValueByTagID(TagDefID.DsCur, oldISO)
                                                    windowManager.frmStatusTempShowAgain()
                                                    bCurChangeAgnreed = True
                                                    GoTo ReImport
                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                            Case TagDefID.DsStkCode
                                Dim doTag As Boolean = False
                                ' The code currently held by the record is looked up by its stock
                                ' item key, so a changed cell value can be detected.
                                Dim oldCode As String = acc.curDB.stock.GetCodeByID(sID.StockItemDbKey)

                                If newRecord Then
                                    doTag = True
                                Else
                                    ' isIgnored is true after the user chose to proceed always or
                                    ' for this import, so changed codes are applied without
                                    ' asking.
                                    If acc.exceptionHandler.isIgnored("DsStkCode") Then
                                        If UCase(oldCode) <> UCase(val) Then doTag = True
                                    Else
                                        If UCase(oldCode) <> UCase(val) Then
                                            templateStructure.RowCurrent_MoveToCellbyTagID(TagDefID.DsStkCode)
                                            windowManager.frmStatusTempHide()
                                            ' CancelAll ends the row with False. The two
                                            ' remembering answers store the choice, so later rows
                                            ' take the isIgnored path, and every answer except
                                            ' CancelAll applies the change.
                                            Dim res As exceptionQresponse = acc.exceptionHandler.AskAboutException("Stock Item is being changed for Stock Discount from '" & oldCode & "' to '" & val, _
                                                                                                            "You may be overwriting an existing record due to copying the ID's in DsID column " & templateStructure.tagDefinitions.GetTagColumnLetterByID(6) & ", if so they should be deleted in the new copied rows." & vbNewLine & _
                                                                                                            "Do you want to continue?", "Edit Validation", True)
                                            windowManager.frmStatusTempShowAgain()
                                            Select Case res
                                                Case exceptionQresponse.CancelAll : Return False
                                                Case exceptionQresponse.Proceed
                                                Case exceptionQresponse.ProceedAlways : acc.exceptionHandler.AddAllImport("DsStkCode")
                                                Case exceptionQresponse.ProceedThisImport : acc.exceptionHandler.AddThisImport("DsStkCode")
                                            End Select
                                            doTag = True
                                        End If
                                    End If
                                End If


                                If doTag = True Then

                                    ' An invalid code leaves msg set, which stops or reports the
                                    ' row at the per-tag error check.
                                    If acc.curDB.stock.validate(val, msg) Then
                                        sID.StockItem = acc.curDB.stock.getObjByCode(val, False)
                                        txtstockcode = val
                                    End If
                                End If

                                ' txtstockcode takes the cell value whether or not the stock item
                                ' was changed, so the auto name always uses the sheet's code.
                                txtstockcode = val

                            Case TagDefID.DsUnit

                                ' The unit is only remembered here; it is matched against the
                                ' stock item's units after all tags are read.
                                If acc.curDB.stock.lookup.UOM.validate(val, msg) Then txtUnit = val

                            Case TagDefID.DsDiscGrp
                                If val <> "" Then
                                    ' The "#>1 GROUP" marker and blank cells leave txtGroupCode
                                    ' empty, so existing group links are left untouched later.
                                    If val <> "#>1 GROUP" Then
                                        If acc.curDB.priceBook.lookup.groupDiscount.validate(val, msg, False) Then txtGroupCode = val
                                    End If
                                End If
                            Case TagDefID.DicStartDate
                                If val <> "" Then txtStartDate = val
                            Case Else
                                ' Tag IDs 981 to 1999 are quantity-break fields; they are stored
                                ' in the helper rather than written to the record's fields.
                                If ut.TagID > 980 And ut.TagID < 2000 Then ' set here
                                    qtyBreaks.ImportSetFieldValues(org.Value, val, msg)
                                    setUsingSageMetaData = False
                                End If
                        End Select
                    Else
                        ' Tags with a ConID above zero are checked by accLookup, and a failed
                        ' check ends the row with False at once.
                        setAutoImportErrorMessage(org.Value)
                        Select Case org.Value.TagID
                            Case Else

                        End Select

                        If CType(ut.ConID, Integer) > 0 Then
                            If accLookup.validate(org.Value) = False Then
                                'error
                                Return False
                            Else
                                'done in accLookup
                            End If
                        End If
                        setUsingSageMetaData = True
                    End If
                    If setUsingSageMetaData Then
                        LastErrorPosition2 = "Setting PostTrans tag '" & ut.PostransName & "' which is defined as Sage 200 fieldname '" & ut.SQLName & "' = " & val
                        ' cnt counts how many fields were written this way.
                        sID.Fields().Item(ut.SQLName).Value = val
                        cnt += 1
                    End If

                    ' Checked after every read tag; a stop jumps to LineEnd and skips Update
                    ' entirely.
                    If templateStructure.extractStopOnAndReportAnyErrors(msg, ut.TagID) Then GoTo LineEnd
                End If
            Else

                ' Existing records keep their current values for columns missing from the sheet;
                ' only new records receive defaults.
                If newRecord Then
                    If ut.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & strID & " " & ut.PostransName & " = " & ut.DefaultValue, "X")
                        sID.Fields().Item(ut.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(org.Value)
                    End If
                End If

            End If
            ut = Nothing
        Next
        'finished initialisation tags FROM MEM


        'START UPDATE PART ==========================

        templateStructure.RowImportEndProcess()

        setLastPos(ProcName & " : End of process", "X")
        Dim reportMsg As Object
        If newRecord Then
            ' This text labels the operation in the exception handler's prompts and reports.
            reportMsg = "Add Stock Discount Record " & txtDisName
        Else
            reportMsg = "Update Stock Discount Record " & txtDisName
        End If

        Dim updateWhatImportIs As String = "Sage.Accounting.PriceBook.StockItemDiscount"
        ' Registers the record for update errors, just as the delete path does.
        acc.exceptionHandler.AddAllowables(sID, updateWhatImportIs)
' Retry point for the whole write section, both the update and the group assignment, after
' HandleException returns nonzero.
ReimportUpdate:   'REIMPORT BUTTON

        Try
            '#########################################################
            'main set values on database
            '#########################################################
            If templateStructure.RowCRCCheck(1) Then

                Dim itemFound As Boolean = False
                Dim itemListing As String = ""
                ' The unit is matched by exact name against the stock item's units, and the names
                ' checked before a match are collected. With units "Each" and "Box" and a cell of
                ' "Pack", the error lists "Each, Box".
                For Each iti As Sage.Accounting.Stock.StockItemUnit In sID.StockItem.Units
                    If iti.UnitName = txtUnit Then
                        itemFound = True
                        sID.StockItemUnit = iti
                        Exit For
                    End If
                    If itemListing = "" Then
                        itemListing = iti.UnitName
                    Else
                        itemListing = itemListing & ", " & iti.UnitName
                    End If
                Next
                If itemFound = False Then
                    'error
                    msg = "Invalid unit for stock item.  Possible values are " & itemListing
                    If templateStructure.extractStopOnAndReportAnyErrors(msg, TagDefID.DsUnit) Then GoTo LineEnd
                End If

                Dim adjustedText As String = ""

                ' The helper may fill adjustedText for the name and may set qtyBSaveRec. That flag
                ' ends the row with False before Update and without calling LineEnd.
                qtyBreaks.StockItemDiscount_ImportProcessBeforeUpdate(CStr(txtID), txtDisName, sID, msg, qtyBSaveRec, adjustedText)
                If qtyBSaveRec Then
                    Return False
                End If

                ' An empty result keeps the record's current name; otherwise the composed name
                ' replaces it and is used in later messages.
                Dim newName As String = qtyBreaks.FormatAutoName(txtstockcode, txtGroupCode, txtCurrency, txtUnit, adjustedText, txtDisName, txtStartDate, newRecord, sID.Name)
                If newName <> "" Then
                    sID.Name = newName
                    txtDisName = newName
                End If

                ' Saving gives a new record its ID, which is then written into the ID cell so that
                ' rerunning the sheet edits the record instead of adding another.
                sID.Update()

                If newRecord Then
                    templateStructure.RowCurrent_SetCellValueByTagID(TagDefID.ID, CType(sID.StockItemDiscount, Long))
                End If

                'dates and value
                qtyBreaks.StockItemDiscount_ImportProcessAfterUpdate(CStr(txtID), txtDisName, sID, msg, qtyBSaveRec)
                ' txtID still holds the value first read from the sheet, so for a new record the
                ' after-update step receives "0".
                If qtyBSaveRec Then
                    Return False
                End If

            End If

            If templateStructure.RowCRCCheck(2) Then
                ' On edit, all existing group links are deleted before the single group is added;
                ' this is the one-to-one behaviour the instruction window warns about.
                If txtGroupCode <> "" Then
                    If newRecord Then
                        sID.AddCustomerGroup(acc.curDB.priceBook.lookup.groupDiscount.getObjByName(txtGroupCode))
                    Else
                        Dim groupid As Long = acc.curDB.priceBook.lookup.groupDiscount.GetIDByName(txtGroupCode)
                        'Remove all other assignments for given stock discount
                        qtyBreaks.StockItemDiscount_DeleteAllInGroup(sID.StockItemDiscount, txtDisName, msg)
                        sID.AddCustomerGroup(acc.curDB.priceBook.lookup.groupDiscount.getObjByName(txtGroupCode))
                    End If
                End If
            End If


        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim preventAccountingEngineHandlingWarning As Boolean = False
            ' A nonzero result means retry, so both write sections run again from ReimportUpdate.
            If acc.exceptionHandler.HandleException(sID, updateWhatImportIs, CStr(reportMsg), ex, msg, preventAccountingEngineHandlingWarning, "") <> 0 Then
                GoTo ReimportUpdate 'REIMPORT BUTTON
            Else
                'not caught errors
                If preventAccountingEngineHandlingWarning Then
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Other exceptions only set msg; control falls through to LineEnd, which receives the
            ' message.
            msg = "The " & TableName & " could not be written. " & ex.Message
        End Try

        success = True
' Reached normally with success True, or by GoTo from a per-tag or unit error with success still
' False.
LineEnd:
        ' Common finish for the row, given the last message and whether the record was new.
        LineEnd(msg, newRecord)

        Return success

    End Function

End Class
