' Imports bill-of-materials lines (components, operations, attachments and drawings) from the
' active sheet into Sage 200 manufacturing BOMs. Import shows an explanatory summary dialog and
' starts the run only when the user answers OK. ImportRow then handles one whole BOM group: it
' finds or creates the BOM from the first row's BOM code and version, runs any version command,
' and passes each line to a per-line method chosen by its command code. It keeps reading following
' rows until the BOM code changes or, with versioning on, the version changes, so rows must stay
' grouped by BOM code. A BOM created in the call is saved once at the end, and then line IDs and
' any new version number are written back to the sheet.
Imports Sage.Accounting.Stock
Imports Sage.Accounting.SOP
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.PurchaseOrderProcessing
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories

''' <summary>
''' The per-line helpers, the row counters and the sheet cursor used below are not declared in this
''' class and come from outside it.
''' </summary>
Public Class ImportSage200manBOMitem
    Inherits PostTrans200obj.ImportSage200manBOMLines

    ''' <summary>
    ''' Set to True in Import only when the manufacturing defaults enable versioning; nothing in
    ''' this class sets it back to False. It controls both the dialog text and whether the version
    ''' column is part of the group key in ImportRow.
    ''' </summary>
    Private useBomVersioning As Boolean = False 'Setup Setting in Book 5.Stock 5.  changed to global varaible to save calling SDO everytime
    ''' <summary>
    ''' Filled in Import from sheet setting A48, but ImportRow declares a local with the same name
    ''' and reads A48 again for each group, so the per-line calls use that local.
    ''' </summary>
    Private useSheetCompOpDescriptions As Boolean = False

    ''' <summary>
    ''' Builds an HTML summary whose text depends on demo-company and versioning state, and starts
    ''' the import only if the dialog returns "OK".
    ''' </summary>
    Public Sub Import()
        importType = zSage200importType.Sage200manBOMitem
        ' Read once per run and not once per row, because ImportRow checks this flag for every
        ' sheet row it reads.
        If acc.curDB.manufacturing.bom.defaults.useBomVersioning Then useBomVersioning = True

        ' The default of False applies when cell A48 gives no usable value.
        useSheetCompOpDescriptions = sheetSettings.GetSettingByRangeWithConversion("A48", False)
        Dim summaryOptions As PostTrans200obj.zWindowManager.SummaryDisplayOptionsClass
        Dim Header As String = "Import Manufacturing BOM Item Records"
        Dim Body As String = ""
        ' Adds the module notice only for the demo company, ahead of the target company line.
        If registration.IsUseingDemoCompany Then
            Body += "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
        End If
        Body += "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        Body += "<b>Care must be taken</b></br>"
        Body += "When BOM components are extracted the column SiID is populated with the BOM Component Line ID.  This is then used by PostTrans to update any edits to the same Component/Operation Line within the BOM.    Thus any part of the line can be edited.  If the SiID does not relate to the current BOM then it is ignored and treated as a new line in BOM, and thus added to BOM.</br></br>"
        Body += "To delete Component/Operation lines from a BOM, Enter 'X' in the SiCommand column.</br></br>"
        Body += "If SiID is empty PostTrans will create a new item within the BOM.</br></br>"
        Body += "<b>Important:</b></br>"
        Body += "The BOM Components must be in <b>BOM Code (SiParent) order</b>.   If you extract the BOM, and then sort into different order, you need to put back to BOM Code order before import.</br></br>"
        ' The version-command help is shown only when versioning is enabled, matching the only
        ' case where ImportRow compares versions.
        If useBomVersioning = True Then
            Body += "<b>Version Control</b></br>"
            Body += "New record versions will be automatically given a version number.</br></br>"
            Body += "New versions of a BOM are created by issuing commands in the SbCommand column:</br>"
            Body += "__C automatically create a new version and import lines listed in sheet to create a new version of BOM, then Activate version.</br></br>"
            Body += "__N automatically create a new version and import lines listed in sheet to create a new version of BOM.</br></br>"
            Body += "__R to Retired</br>"
            Body += "__A to Activate Version</br>"
            Body += "Each BOM version is identified by SbRef (Stock code) and SbVersion (Version number) combination.</br></br>"
            Body += "PostTrans will then update the Column (SbVersion) with the newly created version number and status if need be.</br>"

        End If
        ' Developer notes are added before the underscore replacement below, so any underscores in
        ' them are also turned into spaces.
        Body += templateStructure.tagDefinitions.GetDevNotesIfNeedBe

        Body += "</br></br>" & "<small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"

         ' Each underscore becomes five non-breaking spaces, so "__C" shows as ten spaces of
         ' indent followed by "C". Every underscore in the body is replaced, not only those at the
         ' start of a line.
         Body = Body.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        summaryOptions = New PostTrans200obj.zWindowManager.SummaryDisplayOptionsClass
        summaryOptions.HideCancelALLBut = True
        ' Only the literal result "OK" starts the import; any other result ends Import and nothing
        ' is written.
        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, Header, Body, summaryOptions) = "OK" Then

            Import_Static_TopLevel()

        End If

    End Sub

    ''' <summary>
    ''' Always returns True, so tag validation never blocks this import type.
    ''' </summary>
    Public Function validateTags() As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Processes a run of rows that share one BOM code (and version, with versioning on) and
    ''' returns whether the last processed line succeeded. On success the sheet cursor is left on
    ''' the last row of the group, or the row before the next group.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean

        ' Tag 10 is the line command, tag 8 the BOM code and tag 28 the version. The version is
        ' read with a different last argument from the other two.
        Dim tagCommand As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(10), True, True)
        Dim tagcSSSBOM As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(8), True, True)
        Dim tagVersion As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(28), True, False)
        Dim bomRecAddingNew As Boolean = False
        Dim stockType As String = ""
        Dim isNewBomVersion As Boolean = False
        Dim IsBomNewRecord As Boolean = False
        Dim bomVersioning As New ImportSage200manBOMversion 'used to create new bom version, edit record and convert into bom
        Dim bomRec As BomRecord = Nothing

        ' Shadows the class field of the same name; every dispatch below uses this per-call value.
        Dim useSheetCompOpDescriptions As Boolean

        useSheetCompOpDescriptions = sheetSettings.GetSettingByRangeWithConversion("A48", False)
        setLastPos(ProcName & " : Import BOM Items " & templateStructure.RowCurrent, "")

        ' With a blank BOM code no lookup happens and bomRec stays Nothing when it reaches the
        ' version command and the line handlers.
        If tagcSSSBOM <> "" Then
            If Not acc.curDB.manufacturing.bom.GetRecord(tagcSSSBOM, acc.curDB.manufacturing.bom.bomCodeVersion.getBOMversionFromString(tagVersion), False) Then  'version blank if not using versioning; the sheet holds it as written back ("A_2")
                bomRecAddingNew = True

                ' A BOM can be created only for a code that exists as a stock item; on failure the
                ' cursor moves to the BOM code cell so the user can see which row stopped the
                ' import.
                If Not acc.curDB.stock.validate(tagcSSSBOM, stockType) Then
                    MsgBox("Cannot find BOM Code item '" & tagcSSSBOM & "' (Sage 200 is case sensitive)", MsgBoxStyle.Critical, ApplicationName)
                    templateStructure.RowCurrent_MoveToCellbyTagID(8)
                    Return False
                End If

                ' A stock item whose BOM type is 0 is converted first; if the conversion fails the
                ' row fails and no BOM is created.
                If acc.curDB.stock.rec.BOMItemType = 0 Then 'state BOM in stock set to BOM
                    If Not bomVersioning.convertToBuilt(tagcSSSBOM, bomRec) Then
                        Return False
                    End If
                End If
                ' Any record returned by convertToBuilt is replaced here by a new factory record
                ' for the same code.
                bomRec = BomRecordFactory.Factory.CreateNew(tagcSSSBOM, True, True)

                bomRec.Reference = tagcSSSBOM
                IsBomNewRecord = True
                ' A new BOM with a blank version cell is marked as a new version, so its assigned
                ' version number is written back to the sheet after saving.
                If useBomVersioning Then
                    Dim bomversionNo As String = bomRec.VersionCoordinator.MostRecentBomVersionNumber
                    If tagVersion = "" Then
                        isNewBomVersion = True  'look to see if any newly added version

                    End If
                End If
            Else
                ' Uses the record loaded by GetRecord, then soft-resets the BOM cache.
                bomRec = acc.curDB.manufacturing.bom.rec
                acc.curDB.manufacturing.bom.ResetCacheSoft()
            End If
        End If
        ' Tag 3 is the BOM-level command. Blank and "X" are not passed to runCommand; any other
        ' value, such as C, N, R or A from the dialog text, is.
        Dim bomcommand As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(3), True, True)


        '______________________________________________________ Version Control -  create new bom version

        If bomcommand <> "" And bomcommand <> "X" Then
            ' A failed version command fails the row before any line is dispatched.
            If Not bomVersioning.runCommand(writeToAllSameRows, bomcommand, deleteRow, bomRec, tagcSSSBOM, tagVersion, useBomVersioning, ProcName, Count_Delete, Count_Error, extraOnEndOfPosted, True) Then
                Return False
            End If

        End If

        ' Twelve line commands are accepted. Six go to ImportRowComponent and four to
        ' ImportRowOperation, where only CS and OS force the description lookup from the stock
        ' item. A and D go to the attachment and drawing handlers. An unmatched command leaves
        ' ImportRow at its default False.
        Select Case UCase(tagCommand)

            Case "CO"  'Create New component for BOM
                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)

            Case "SB"  'Create New sub for BOM
                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)
            Case "CD"  'Create New sub for BOM
                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)

            Case "PH"  'Create New Component PhantomSubBOM
                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)


            Case "CC"  'create New Component for NEW Version of BOM
                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)

            Case "CS"  'create New Component/sub for NEW Version of BOM
                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, True) ' For CS we ALWAYS assume look up Description from StockItem

            Case "OP"  'create New Operation
                ImportRow = ImportRowOperation(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)
            Case "OD"  'create New Dummy Operation (OP also works for dummy)
                ImportRow = ImportRowOperation(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)

            Case "OC"  'create New Operation for NEW Version of BOM
                ImportRow = ImportRowOperation(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)
            Case "OS"  'create New Operation Sub for NEW Version of BOM
                ImportRow = ImportRowOperation(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, True) ' For OS we ALWAYS assume look up Description from StockItem

            Case "A"
                ImportRow = ImportRowAttachment(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand)

            Case "D"
                ImportRow = ImportRowDrawing(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand)

        End Select

        ' Nothing more is done on failure. On success the following rows are read as part of the
        ' same BOM.
        If Not ImportRow Then
        Else
            ' The next row's EOF text is reduced by ExtractCodeIfNeedBe using "," as the
            ' separator; the result is compared with the BOM code below.
            templateStructure.RowImportNext()
            EOFColText = templateStructure.RowGetEOFText
            Tools.Text.ExtractCodeIfNeedBe(EOFColText, ",")

            ' An empty EOF text ends the group as the end of the data.
            Do While EOFColText <> ""
                StartLine()

                ' A different BOM code, or with versioning a different version, starts a new
                ' group. Stepping back one row leaves the cursor on this group's last row. For
                ' example, rows "A"/"1", "A"/"1", "B"/"1" stop at the third row and the cursor
                ' goes back to the second.
                If tagcSSSBOM <> EOFColText OrElse (useBomVersioning AndAlso tagVersion <> templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(28), True, False)) Then
                    templateStructure.RowCurrent = templateStructure.RowCurrent - 1
                    Exit Do
                End If

                ' When this returns True the row is not imported and the loop moves on.
                If templateStructure.RowClearPOSTEDifNeedBeAndSelect() = True Then
                    'is okay so move on
                Else

                    ' Only rows that pass the CRC check are dispatched; the command is read again
                    ' from each row because lines in one group can have different commands.
                    If templateStructure.RowCRCCheck Then
                        templateStructure.RowImportStartProcess()
                        templateStructure.RowCurrent_MoveToCellbyTagID(2)
                        tagCommand = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(10), True, True)

                        ' This mirrors the dispatch above, so keep both in step. An unmatched
                        ' command here fails the row.
                        Select Case UCase(tagCommand)

                            Case "CO"  'Create New component for BOM
                                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)

                            Case "SB"  'Create New sub for BOM
                                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)
                            Case "CD"  'Create New sub for BOM
                                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)

                            Case "PH"  'Create New Component PhantomSubBOM
                                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)


                            Case "CC"  'create New Component for NEW Version of BOM
                                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)

                            Case "CS"  'create New Component/sub for NEW Version of BOM
                                ImportRow = ImportRowComponent(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, True) ' For CS we ALWAYS assume look up Description from StockItem

                            Case "OP"  'create New Operation
                                ImportRow = ImportRowOperation(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)
                            Case "OD"  'create New Dummy Operation (OP also works for dummy)
                                ImportRow = ImportRowOperation(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)

                            Case "OC"  'create New Operation for NEW Version of BOM
                                ImportRow = ImportRowOperation(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, False)
                            Case "OS"  'create New Operation Sub for NEW Version of BOM
                                ImportRow = ImportRowOperation(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand, useSheetCompOpDescriptions, True) ' For OS we ALWAYS assume look up Description from StockItem

                            Case "A"
                                ImportRow = ImportRowAttachment(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand)

                            Case "D"
                                ImportRow = ImportRowDrawing(bomRec, tagcSSSBOM, tagVersion, IsBomNewRecord, bomcommand)

                            Case Else
                                ImportRow = False

                        End Select

                    End If

                    ' The stop request is checked only every frmStatusUpdateEvery rows to limit
                    ' window calls; a stop ends the loop, and the BOM save below still runs.
                    If ImportRow = True Then
                        If frmStatusCount = windowManager.frmStatusUpdateEvery Then 'update frm periodically
                            If windowManager.frmStatusIsStop Then Exit Do
                            frmStatusCount = 0
                        Else
                            frmStatusCount += 1
                        End If

                        templateStructure.RowImportEndRowProcess()
                    Else
                        ' A failed line ends the loop, but the code after the loop still runs for
                        ' the BOM.
                        Exit Do

                    End If

                End If

                ' The cursor is advanced before the group check at the top of the next pass, which
                ' may step it back again.
                templateStructure.RowImportNext()
                EOFColText = templateStructure.RowGetEOFText
                Tools.Text.ExtractCodeIfNeedBe(EOFColText, ",")

                If useBomVersioning Then
                    Dim versionNo As String = ""
                    ' An exception while reading the version is ignored and leaves versionNo
                    ' blank.
                    Try
                        versionNo = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(28), True, False)
                    Catch ex As Exception

                    End Try
                    ' The group key joins code and version, e.g. "A" and "2" give "A2".
                    ' LastRowEOFChanged records the row where that key last changed.
                    If LastEOFColText <> EOFColText & versionNo Then
                        LastRowEOFChanged = templateStructure.RowCurrent
                        LastEOFColText = EOFColText & versionNo

                    End If
                Else
                    If LastEOFColText <> EOFColText Then
                        LastRowEOFChanged = templateStructure.RowCurrent
                        LastEOFColText = EOFColText
                    End If
                End If

                PrimaryKeyColText = templateStructure.RowGetPrimaryKeyText()

                count += 1
                If ApplyEvalRestrictions = True Then
                    ' In evaluation mode, more than five adds plus updates or a row past 20 ends
                    ' the function at once, so the BOM save and the write-back below do not run.
                    If Count_Add + Count_Update > 5 Or templateStructure.RowCurrent > 20 Then
                        registration.DisplayStoppedDueToEvaluationMode()
                        Exit Function 'Stop processing rows
                    End If
                End If
            Loop
            Dim errstr As String = ""
            'Write properties

            Dim actionString As String
            ' Chosen from whether GetRecord found the BOM, and passed to the exception handler as
            ' the action wording.
            If bomRecAddingNew Then
                actionString = "Add BOM record "
            Else
                actionString = "Update BOM record "
            End If


            ' Update is called only for a BOM created in this call; an existing BOM is not saved
            ' by this method.
            If IsBomNewRecord = True Then

                ' A blank description falls back to the stock item name for the BOM code.
                If bomRec.Description = "" Then
                    bomRec.Description = acc.curDB.stock.GetName(tagcSSSBOM)
                End If

                Dim ModuleName As String = "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord"
                ' Must run before Update so the exception handler knows the allowables for this
                ' record type.
                acc.exceptionHandler.AddAllowables(bomRec, ModuleName)

                ' The loop repeats Update only when HandleException returns True; a non-fatal
                ' unhandled Sage exception leaves the loop and carries on to the write-back.
                Do
                    Try
                        bomRec.Update()
                    Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                        Dim isFatalError As Boolean = False
                        If acc.exceptionHandler.HandleException(bomRec, ModuleName, actionString, ex, errstr, isFatalError, "") Then
                            Continue Do
                        End If
                        If isFatalError Then
                            Return False
                        End If
                    Catch ex As Exception
                        ' Any other exception is final: it counts one error, and the hint is added
                        ' when the message says the version status is not Active.
                        errstr = "The " & TableName & " could not be written. " & ex.Message
                        If InStr(errstr, "can not be used as the version status is not Active.", CompareMethod.Text) > 0 Then errstr += "   Is sub component imported?"
                        Count_Error += 1
                        ' If the current row has no EOF text, the cursor has moved past the group,
                        ' so it steps back to put the error on the last data row.
                        If excelHelper.ActiveSheetGetCellTextByRef(templateStructure.RowCurrent, templateStructure.MainColumnEOFNo) = "" Then templateStructure.RowCurrent = templateStructure.RowCurrent - 1
                        ' The CRC column is cleared on every row with the same BOM code, and then
                        ' the message is written into tag 1's column on the current row.
                        writeToAllSameRows.writeClearCRCcolWithSameParent(tagcSSSBOM, templateStructure.RowCurrent)
                        excelHelper.ActiveSheetSetCellTextRef(templateStructure.RowCurrent, templateStructure.tagDefinitions.GetTagByID(1).ExcelColumnNo, "ERROR:" & errstr)
                        Exit Function
                    End Try
                    Exit Do
                Loop

                ' Read after the save so it reflects the version the save assigned.
                Dim bomversionNo As String = acc.curDB.manufacturing.bom.bomCodeVersion.getBOMversionString(bomRec)

                'Reload compid for new bom record
                updateLineIDs.ScanBOMwriteBackIDToLines(bomRec, bomversionNo, Count_Add)

                ' The C command is the only one that activates the new version after saving; N
                ' leaves it as saved.
                If useBomVersioning Then

                    If bomcommand = "C" Then
                        If Not bomVersioning.makeActive(writeToAllSameRows, bomRec, tagcSSSBOM, tagVersion, useBomVersioning, ProcName, Count_Delete, Count_Error, extraOnEndOfPosted, True) Then
                            Exit Function
                        End If

                    End If
                    ' Only a new BOM whose version cell was blank has the saved version number
                    ' written to the group's rows.
                    If isNewBomVersion = True Then
                        writeToAllSameRows.writeVersionNo(tagcSSSBOM, tagVersion, bomversionNo)
                    End If

                End If
            End If

        End If

        ' Not reached on the early Return and Exit Function paths above.
        bomVersioning = Nothing

    End Function


End Class
