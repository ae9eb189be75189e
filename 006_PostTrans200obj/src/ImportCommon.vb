' Imports rows of a PostTrans Excel template into Sage 200 records: departments, cost centres,
' labour, machine and tool resource groups, and project costing cost items. Import_Static_TopLevel
' drives the run. ImportStart checks for template changes and reads the first row, then each row
' passes through StartLine, an optional CRC skip, ImportRow and LineEnd. LineEnd writes a POSTED,
' UPDATED, WARNING_POSTED or ERROR status into the tag 1 column. ImportRow fetches or creates the
' record by its code, copies tag values into its fields and calls Update, or deletes the record
' when the row is marked for deletion. The public counters are shared by all these calls and feed
' the final summary and usage statistics, while deleted rows are queued in deleteRowClass and
' removed from the sheet only after the loop.
Imports AccountsBusinessObjects
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.Financials
Imports BusinessObjects
''' <summary>
''' ImportRow and Delete_Record are Overridable, so a derived class can change per-row handling
''' while reusing the loop, counters and status writing here.
''' </summary>
Public Class ImportCommon

    ''' <summary>
    ''' Selects which Sage 200 factory ImportRow uses; any value not matched there is treated as a
    ''' cost centre, and Sage200manOpRegRes also gets a resource-type check in the main loop.
    ''' </summary>
    Public importType As zSage200importType
    Public TableName As String = ""
    ''' <summary>
    ''' Read once when the object is built; when True the main loop stops early.
    ''' </summary>
    Public ApplyEvalRestrictions As Boolean = registration.ApplyEvalRestrictions()
    Public TableIDTagNo As Long = templateStructure.tagDefinitions.EOFTagNumberID
    ''' <summary>
    ''' Incremented once for every row the loop moves past, including blank and unchanged rows.
    ''' </summary>
    Public count As Long = 0
    Public Count_Add As Long = 0
    Public Count_Update As Long = 0
    Public Count_Error As Long = 0 '--- keep count...
    ''' <summary>
    ''' Counts non-blank rows since the last status refresh. StartLine refreshes only when it is
    ''' zero, and the loop resets it after it reaches frmStatusUpdateEvery.
    ''' </summary>
    Public frmStatusCount As Long = 0 '--- keep count - to not update frmStatus too often
    Public Count_Delete As Long = 0
    ''' <summary>
    ''' End-of-file column text for the current row; the main loop keeps going while this is
    ''' non-empty.
    ''' </summary>
    Public EOFColText As String = ""
    Public LastEOFColText As String = ""
    ''' <summary>
    ''' Row at which EOFColText last took a new value.
    ''' </summary>
    Public LastRowEOFChanged As Long = 0
    Public PrimaryKeyColText As String = ""

    '---Arbitrary input
    Public ProcName As String = ""
    ''' <summary>
    ''' Suffix appended to POSTED or UPDATED by LineEnd. StartLine clears it for every row, so a
    ''' suffix set for one row never reaches the next.
    ''' </summary>
    Public extraOnEndOfPosted As String = ""


    ''' <summary>
    ''' Built with the class, so the sheet setting that decides row removal is read once per import
    ''' object.
    ''' </summary>
    Public deleteRow As New deleteRowClass
    Public showMsgIfNothingIMported As Boolean = True


#Region "Start Import"
    ''' <summary>
    ''' Returns False, without opening the status window, when the user declines the data-loss
    ''' warning. Otherwise it primes EOFColText, LastEOFColText, LastRowEOFChanged and
    ''' PrimaryKeyColText from the current row for the loop.
    ''' </summary>
    Public Function ImportStart() As Boolean
        setLastPos("Import_Sage50Cust : Initialisation " & templateStructure.TemplateType_TypeName, "x")
        Dim retVal As Boolean = False

        acc.curDB.ResetCacheSoft() '---- just incase we load the DB...


        ' The warning is shown only when the template's tag structure changed since the filter
        ' line was written.
        If templateStructure.filterDefinitions.WriteFilterLine_HasChanged Then
            If Not warnAboutDataLoss() Then
                ' Leaving here returns the default False, which makes Import_Static_TopLevel exit
                ' before touching any row.
                Exit Function
            End If
        End If

        windowManager.frmStatusShow("Import Data " & templateStructure.TemplateType_TypeName)
        windowManager.frmStatusUpdate("Opening Data Connection", "")

        ' Cleared so an abort flagged by an earlier run does not end this one.
        templateStructure.extractStopOnAndReportAnyErrors_Aborted = False

        LastErrorPosition2 = "RowGetEOFText "
        EOFColText = templateStructure.RowGetEOFText
        LastEOFColText = EOFColText
        ' Starting the change tracking at the first row means the first EOF value counts as
        ' already seen.
        LastRowEOFChanged = templateStructure.RowCurrent
        PrimaryKeyColText = templateStructure.RowGetPrimaryKeyText


        retVal = True
        ImportStart = retVal
    End Function
#End Region

#Region "Read one line from template"
    ''' <summary>
    ''' Called at the top of every non-empty row. It records the cell and row in ProcName for error
    ''' positions and refreshes the status window only when frmStatusCount is zero.
    ''' </summary>
    Public Sub StartLine()
        TableName = templateStructure.TemplateType_TypeName
        ProcName = "ImportRow:" & templateStructControl.GetCurrentAlCell & " row " & templateStructure.RowCurrent
        setLastPos(ProcName + " : find record")


        If frmStatusCount = 0 Then
            windowManager.frmStatusUpdate("Reading:" & count & " " & PrimaryKeyColText, "Add:" & Count_Add & " , Update:" & Count_Update & ", Warnings:" & templateStructure.WarningCount & " Errors:" & Count_Error)
        End If


        extraOnEndOfPosted = ""
    End Sub

    ''' <summary>
    ''' Finishes a row. Empty DataErrorText means success, and AddingNewRecord picks between the add
    ''' and update counters and statuses.
    ''' </summary>
    Public Sub LineEnd(DataErrorText As String, AddingNewRecord As Boolean)
        LastErrorPosition2 = "Done"

        ' Any non-empty text counts as an error: it is written as a row warning and as an ERROR:
        ' status in tag 1, and neither the CRC nor the add/update counters are touched.
        If DataErrorText <> "" Then
            Count_Error += 1
            templateStructure.RowExtractWriteWarning(DataErrorText)
            templateStructure.RowExtractTagSet(1, "ERROR:" & DataErrorText, True)
        Else
            ' The CRC is written only on success, and before the status text is set.
            templateStructure.RowExtractCRCWrite(0)

            '--- Keep track of any changes.
            If AddingNewRecord Then
                Count_Add += 1
            Else
                Count_Update += 1
            End If


            ' Warnings take precedence: a new record that raised a warning gets
            ' WARNING_POSTED:<warning> rather than POSTED.
            If templateStructure.RowCurrentHasWarnings Then
                templateStructure.RowExtractTagSet(1, "WARNING_POSTED:" & templateStructure.RowWarning.ToString, True)
            Else
                If AddingNewRecord Then
                    '--- new record = POSTED 
                    templateStructure.RowExtractTagSet(1, "POSTED" & extraOnEndOfPosted, True)
                Else
                    '--- Changed record = UPDATED 
                    templateStructure.RowExtractTagSet(1, "UPDATED" & extraOnEndOfPosted, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Main import loop. It walks rows until the EOF column is blank, then closes the status
    ''' window, shows a summary, removes queued deleted rows and posts usage statistics.
    ''' </summary>
    Public Sub Import_Static_TopLevel()
        If Not ImportStart() Then Exit Sub

        ' Called once before the loop and again for each imported row.
        templateStructure.RowImportStartProcess()

        While EOFColText <> ""

            '---set ProcName & count
            Dim impType As zSage200importType = importType
            StartLine()

            '--check for blank lines & set deletions
            If templateStructure.RowClearPOSTEDifNeedBeAndSelect Then
            Else

                '--- if the CRC hasnt changed since last import - dont re-import
                If Not templateStructure.RowCRCCheck() Then
                Else
                    Dim DataErrorText As String

                    ' Per-row start, done only for rows whose CRC check says they need importing.
                    templateStructure.RowImportStartProcess()
                    Select Case impType
                        Case zSage200importType.Sage200manOpRegRes




                            '--- Get Code so can see if it is a labour line or a machine line.
                            templateStructure.RowCurrent_MoveToCellbyTagID(2)
                            ' Moves to the tag 2 cell, then reads the tag 12 value, whose first
                            ' character encodes the resource type.
                            Dim mnupcode As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(12), True, False)
                            ' For example, "3Lathe" gives "3". An empty code gives "", which
                            ' matches no case below.
                            Dim mnupty As String = Microsoft.VisualBasic.Strings.Left(mnupcode, 1)


                            Dim ty_ok As Boolean = False
                            ' Only the digits 0 to 5 are accepted; "9X" leaves ty_ok False and
                            ' produces "Invalid Resource Type '9'".
                            Select Case mnupty
                                Case "0" '--- "0"+"?" If ‘?’ is a Labour type, for example LABOUR, then use specified Resource Group type for import.
                                    ty_ok = True
                                Case "1" '--- e.g. "1"+"A" - If ‘A’ is a Work Centre, for example A4 Printer, the default Resource Group type is planning.machineOrLabourResourceGroup.labour for import.
                                    ty_ok = True
                                Case "2" '--- e.g. "2"+"C1" - If ‘C1’ is a Planner, for example Machine Resource, the default resource type is planning. machineOrLabourResourceGroup.machine for import.
                                    ty_ok = True
                                Case "3" '--- Resource Group type. e.g. "3"+"Lathe"+" is a Resource Group of Machine Resources. Note this value is not listed in the reference data, so we use the next 2 default values.
                                    ty_ok = True
                                Case "4" '--- Resource Group type: Labour
                                    ty_ok = True
                                Case "5" '--- Resource Group type: Machine
                                    ty_ok = True
                            End Select
                            If ty_ok = False Then
                                DataErrorText = "Invalid Resource Type '" & Microsoft.VisualBasic.Strings.Left(mnupcode, 1) & "'"
                                ' If the error handler asks to stop, Exit While jumps to the
                                ' end-of-run processing without calling LineEnd for this row.
                                If templateStructure.extractStopOnAndReportAnyErrors(DataErrorText, 12) Then Exit While
                                LineEnd(DataErrorText, False)
                            End If


                            ' A rejected type skips ImportRow. ImportRow returning False jumps to
                            ' line_finished, which skips the status close, summary and sheet row
                            ' deletion but still posts usage.
                            If ty_ok AndAlso Not ImportRow() Then GoTo line_finished
                        Case Else
                            If Not ImportRow() Then GoTo line_finished
                    End Select

                End If
                '--- update window every 5 times
                If frmStatusCount = windowManager.frmStatusUpdateEvery Then
                    ' Every frmStatusUpdateEvery + 1 non-blank rows the user's stop request is
                    ' checked; with a value of 5 that is rows numbered 0 to 5 of each cycle.
                    If windowManager.frmStatusIsStop() Then
                        Exit While
                    End If
                    frmStatusCount = 0
                Else
                    frmStatusCount += 1
                End If
                ' Reached only for rows not handled by RowClearPOSTEDifNeedBeAndSelect, including
                ' rows skipped by the CRC check.
                templateStructure.RowImportEndRowProcess()
            End If

            '----- move on to next row.
            '------------------------
            templateStructure.RowImportNext()
            ' Next row's EOF text; a blank value ends the loop.
            EOFColText = templateStructure.RowGetEOFText
            ' LastRowEOFChanged only moves when the EOF text differs from the previous row's.
            If LastEOFColText <> EOFColText Then
                LastRowEOFChanged = templateStructure.RowCurrent
                LastEOFColText = EOFColText
            End If
            PrimaryKeyColText = templateStructure.RowGetPrimaryKeyText


            count += 1

            '---- removed for demo code ----
            If ApplyEvalRestrictions Then
                ' With ApplyEvalRestrictions, the Sub exits once adds plus updates exceed five
                ' (the sixth) or the row passes 20. Neither the summary nor usage posting runs
                ' then.
                If Count_Add + Count_Update > 5 Or templateStructure.RowCurrent > 20 Then
                    registration.DisplayStoppedDueToEvaluationMode()
                    Exit Sub
                End If
            End If
        End While
        '----- END WHILE LOOP

        windowManager.frmStatusClose()

        ' Closes the import process opened by RowImportStartProcess before the loop.
        templateStructure.RowImportEndProcess()


        Dim deleteText As String = ""
        ' The delete part appears in the summary only when at least one record was deleted.
        If Count_Delete > 0 Then deleteText = ", " & Count_Delete & " deleted, "
        Dim importRecText As String =
            "Imported " & Count_Add & " new, " & Count_Update & " updated records, with " & deleteText & templateStructure.WarningCount & " warnings, " & Count_Error & " errors."

        ' Offered only when nothing was added, updated, deleted or failed. Warnings alone do not
        ' suppress it.
        If Count_Add = 0 And Count_Update = 0 And Count_Delete = 0 And Count_Error = 0 And showMsgIfNothingIMported Then
            importRecText &=
            vbNewLine + vbNewLine +
                "Why has nothing has been updated?" + vbNewLine + vbNewLine +
                "The column " & templateStructure.tagDefinitions.GetTagByID(2).PostransName & " is used to track changes and nothing has changed.  To force an update, you need to delete the numbers out of this column " & templateStructure.tagDefinitions.GetTagByID(2).ExcelColumnLetter & " where appropriate." + vbNewLine + vbNewLine +
                "Would you Like to clear this column and try import ALL again?"

            If MsgBox(importRecText, MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName & " : Import " & templateStructure.TemplateType_TypeName) = MsgBoxResult.Yes Then
                ' Clears the tag 2 cells from PostTrans_DataStartRow down to the current row,
                ' which the message says makes the next Import process every row.
                excelHelper.ActiveSheetClearCellsContentsRef(templateStructure.PostTrans_DataStartRow, templateStructure.tagDefinitions.GetTagByID(2).ExcelColumnNo, templateStructure.RowCurrent, templateStructure.tagDefinitions.GetTagByID(2).ExcelColumnNo, True)
                MsgBox("Press Import to process ALL again...", MsgBoxStyle.Information, ApplicationName & " : Import " & templateStructure.TemplateType_TypeName)
            End If
        Else
            MsgBox(importRecText, MsgBoxStyle.Information, ApplicationName & " : Import " & templateStructure.TemplateType_TypeName)
        End If

        '--- See if any lines need deleting.
        deleteRow.ScanAndDeleteAllDetetedLines()

' Reached by falling through after a normal run or by GoTo when ImportRow returns False.
line_finished:
        Dim usestats As New zUseStats(settings.NetWorkDirectory, registrationV2.LicenseID)
        ' Posts the add, update and delete counts under the current cell name, in upper case.
        usestats.postUseage(UCase(templateStructControl.GetCurrentAlCell), Count_Add, Count_Update, Count_Delete)
        usestats = Nothing

    End Sub
#End Region

#Region "ImportRow"
    ''' <summary>
    ''' Imports the current row. It returns False when the run should stop: a stop request from the
    ''' error handler, a declined deletion warning, or a failed lookup validation. On success or a
    ''' handled error it returns True and LineEnd records the outcome.
    ''' </summary>
    Public Overridable Function ImportRow() As Boolean
        Dim retVal As Boolean = False
        Dim lineCount As Long = 0
        Dim DataErrorText As String = ""

        Dim SW_adding As Boolean = False

        Dim table_ok As Boolean = False

        Dim ref As String

        Dim depart As String = ""

        '--Line Values 
        Dim mnCode As String = ""
        Dim mnLab As String = ""
        Dim mnLOut As String = ""
        Dim mnOvF As String = ""
        Dim mnNom As String = ""
        Dim mnDep As String = ""


        Dim tag As zTag

        Dim rawImportData As Object
        ' Tag 8 holds the record code used both to look up the Sage 200 record and to set it on a
        ' new one.
        Dim tagDef200Code As zTag = templateStructure.tagDefinitions.GetTagByID(8)
        Dim rawMnupCode As String

        Dim record As Object

        rawMnupCode = templateStructure.TagRowImportGetString(tagDef200Code, True, False)

        ' For example, with TextLength 8 the code "ABCDEFGHI" (9 characters) is reported. If the
        ' handler does not ask to stop, the too-long code is still used.
        If Len(rawMnupCode) > tagDef200Code.TextLength Then
            DataErrorText = "Code cannot not be longer than " & tagDef200Code.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(DataErrorText, tagDef200Code.TagID) Then GoTo line_finished
        End If
        ref = rawMnupCode


        setLastPos(ProcName + ":Find record " & ref)

        windowManager.frmStatusUpdate("", "Importing :" & ref)

        ' Each factory returns Nothing when no record has the code, and that sends the row down
        ' the add path below.
        Select Case importType
            Case zSage200importType.Sage200Depart
                record = Sage.Accounting.SystemManager.DepartmentFactory.Factory.FetchWithDepartmentCode(rawMnupCode)

            Case zSage200importType.Sage200labResGroup
                record = Sage.Manufacturing.BusinessObjects.Labour.Factories.LabourResourceGroupFactory.Factory.FetchForReference(rawMnupCode)

            Case zSage200importType.Sage200macResGroup
                record = Sage.Manufacturing.BusinessObjects.Machines.Factories.MachineResourceGroupFactory.Factory.FetchForReference(rawMnupCode)

            Case zSage200importType.Sage200tooResGroup
                record = Sage.Manufacturing.BusinessObjects.Tools.Factories.ToolResourceGroupFactory.Factory.FetchForReference(rawMnupCode)

            Case zSage200importType.Sage200ProCostItem
                record = Sage.Accounting.ProjectCosting.PCCostItemFactory.Factory.FetchWithCode(rawMnupCode)

            Case Else
                record = Sage.Accounting.SystemManager.CostCentreFactory.Factory.FetchWithCostCentreCode(rawMnupCode)
        End Select


        '--- Easy bit, delete
        If templateStructure.RowGetShouldDelete Then
            setLastPos(ProcName + ":Delete record " & ref)
            ' Declining returns False at once, without LineEnd, and the caller then ends the run.
            If Not templateStructure.warnAboutDeletion(0) Then Exit Function

            If Not IsNothing(record) Then

                Try
                    ' A successful delete marks the row DELETED and queues it for removal. A
                    ' refused delete counts an error and writes DELETE_NOTALLOWED with the reason.
                    If Delete_Record(record, DataErrorText) Then
                        deleteRow.deletedRow()
                        Count_Delete += 1
                    Else
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & DataErrorText, True)
                    End If
                Catch ex As Exception
                    ' An exception thrown here is only written to debug output; no counter or
                    ' status changes.
                    Debug.WriteLine(ex.Message)
                End Try
            Else
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If
            ' Returns True but skips LineEnd, so a deleted row gets no CRC write and no add or
            ' update count.
            retVal = True


            GoTo LineFinished2
            '--- done
        End If

        '--- Add/update record 
        If IsNothing(record) Then
            ' SW_adding marks a new record; it decides which counter LineEnd bumps and whether
            ' defaults are applied.
            SW_adding = True

            Select Case importType
                Case zSage200importType.Sage200Depart
                    record = Sage.Accounting.SystemManager.DepartmentFactory.Factory.CreateNew()
                    record.Code = rawMnupCode

                Case zSage200importType.Sage200labResGroup
                    record = Sage.Manufacturing.BusinessObjects.Labour.Factories.LabourResourceGroupFactory.Factory.CreateNew()
                    record.GroupReference = rawMnupCode

                Case zSage200importType.Sage200macResGroup
                    record = Sage.Manufacturing.BusinessObjects.Machines.Factories.MachineResourceGroupFactory.Factory.CreateNew()
                    record.GroupReference = rawMnupCode

                Case zSage200importType.Sage200tooResGroup
                    record = Sage.Manufacturing.BusinessObjects.Tools.Factories.ToolResourceGroupFactory.Factory.CreateNew()
                    record.GroupReference = rawMnupCode

                Case zSage200importType.Sage200ProCostItem
                    record = Sage.Accounting.ProjectCosting.PCCostItemFactory.Factory.CreateNew()
                    record.Code = rawMnupCode

                Case Else

                    record = Sage.Accounting.SystemManager.CostCentreFactory.Factory.CreateNew()
                    record.Code = rawMnupCode
            End Select
        End If


        ' The account parts are gathered from manual tags in the loop and resolved after it.
        mnNom = ""
        mnDep = ""
        mnOvF = ""
        mnLab = ""
        mnCode = ""
        mnLOut = ""

        setLastPos(ProcName + " : Initialisation Do Tags ")

        ' Every tag definition is visited. Tags with a sheet column supply values, and tags
        ' without one supply defaults only for new records.
        For Each kvp In templateStructure.tagDefinitions.tagList
            tag = kvp.Value

            '------------------ setup multi tag/dim array ----------------------
            '----- WRITE INDIVIDUAL DATA ITEM
            If runningOnDevMachine Then If tag.STOPcode Then Stop

            If tag.ExcelColumnNo > 0 Then

                '-----  get value from spreadsheet
                If Not tag.ReadOnlyValue Then
                    setLastPos(ProcName + ":Get value record " & ref)
                    If runningOnDevMachine Then If tag.STOPcode Then Stop
                    ' SW_adding is passed so the read can treat a new record differently from an
                    ' update.
                    rawImportData = templateStructure.TagRowImportGet(kvp.Value, SW_adding, False, True, False, True)
                    Dim SW_setRecordData As Boolean = False

                    ' Manual tags are collected into locals or handled specially; all others are
                    ' written straight to record.Fields by SQLName.
                    If tag.ProcessManuallyImport Then
                        setLastPos(ProcName + ":Get value record " & ref & " " & tag.PostransName & " = " & tag.SQLName, "X")
                        If runningOnDevMachine Then If tag.STOPcode Then Stop
                        Select Case importType

                            Case zSage200importType.Sage200labResGroup, zSage200importType.Sage200macResGroup, zSage200importType.Sage200tooResGroup
                                ' Only resource group imports use these IDs. Tags 15, 18 and 21
                                ' are read but ignored, and unmatched IDs fall to Case Else.
                                Select Case kvp.Value.TagID
                                    Case 13 ' "wMnNom"
                                        mnNom = rawImportData
                                    Case 14
                                        mnLab = rawImportData
                                    Case 15
                                    Case 16 'refDepartment
                                        mnDep = rawImportData
                                    Case 17
                                        mnCode = rawImportData
                                    Case 18
                                    Case 19
                                        mnOvF = rawImportData
                                    Case 20
                                        mnLOut = rawImportData
                                    Case 21
                                    Case 22 ' "wHead"
                                        ' The cost heading is assigned only if GetRecord finds it;
                                        ' the cached heading is then reset so the next row looks
                                        ' it up afresh.
                                        If acc.curDB.manufacturing.costHeading.GetRecord(rawImportData, False) = True Then

                                            record.CostHeading = acc.curDB.manufacturing.costHeading.costHeading
                                            acc.curDB.manufacturing.costHeading.ResetCacheSoft()
                                        Else
                                            ' The row carries on through the remaining tags, and
                                            ' this text later reaches LineEnd as the row's error
                                            ' unless it is replaced first.
                                            DataErrorText = "Invalid Cost Heading '" & rawImportData & "'"
                                        End If
                                    Case Else
                                        '--- Default get data.
                                End Select
                            Case Else


                        End Select


                    Else
                        ' Records the tag and its field name as the last position before it is
                        ' validated and written.
                        setAutoImportErrorMessage(tag)
                        Dim tagID As Long = kvp.Value.TagID
                        ' Tags with a ConID are validated and converted first; a failure returns
                        ' False without LineEnd, ending the run.
                        If kvp.Value.ConID > 0 Then
                            '--Check & Validate & Convert data.
                            If Not accLookup.validate(kvp.Value) Then Exit Function
                        End If
                        SW_setRecordData = True

                    End If

                    If SW_setRecordData Then
                        '--finally Save it to database.

                        LastErrorPosition2 = "Setting PostTrans tag '" & tag.PostransName & "' which is defined as Sage 200 fieldname '" & tag.SQLName & "' = " & rawImportData
                        ' A field name the record does not have fails here, which is why the
                        ' position text above names the tag and field.
                        record.Fields(tag.SQLName).Value = rawImportData

                        lineCount += 1
                    End If

                End If

            ElseIf SW_adding Then
                '--- It does not come from the sheet, so every time we add a record, use default value, but only when setting up record.
                If tag.DefaultValue <> "" Then
                    setLastPos(ProcName + " : Set default value " & ref & " " & tag.PostransName & " = " & tag.DefaultValue, "X")
                    record.Fields(tag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(kvp.Value)
                End If
            End If
            tag = Nothing
        Next
        '------------ EndFor

        Select Case importType

            ' Nominal accounts are resolved after the loop because each needs three collected
            ' parts: mnNom with mnDep and mnOvF, and mnLab with mnCode and mnLOut.
            Case zSage200importType.Sage200labResGroup, zSage200importType.Sage200macResGroup, zSage200importType.Sage200tooResGroup
                Dim currExC As Long = 0

                If mnNom <> "" Then
                    '--- fix NL
                    If Not acc.curDB.gl.validateWithCcDep(mnNom, mnDep, mnOvF, currExC, DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") Then
                        ' A failed lookup is reported against tag 48 and jumps to LineEnd with the
                        ' error text, skipping Update; retVal stays False.
                        templateStructure.extractStopOnAndReportAnyErrors(DataErrorText & "  In tag MtNom", 48)
                        GoTo line_finished
                    End If
                    '--- find account & set if account has changed.
                    If currExC <> record.NominalAccount.NLNominalAccount Then
                        record.NominalAccount = acc.curDB.gl.getObjmanNominalAccount(mnNom, mnDep, mnOvF)
                    End If
                End If

                If mnLab <> "" Then
                    '--- Find ovh acc
                    If Not acc.curDB.gl.validateWithCcDep(mnLab, mnCode, mnLOut, currExC, DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") Then
                        templateStructure.extractStopOnAndReportAnyErrors(DataErrorText & "  In tag MtOvr", 48)
                        GoTo line_finished
                    End If
                    If currExC <> record.OverheadNominalAccount.NLNominalAccount Then
                        record.OverheadNominalAccount = acc.curDB.gl.getObjmanNominalAccount(mnLab, mnCode, mnLOut)
                    End If
                End If


        End Select


        templateStructure.RowImportEndProcess()

        setLastPos(ProcName + " : End of process", "X")


        Try
            ' A failed Update is caught and its message becomes the row error, and retVal still
            ' becomes True so the run continues.
            record.Update()
        Catch ex As Exception
            DataErrorText = "The " & TableName & " could not be written. " & ex.Message
        End Try

        retVal = True

line_finished:
        LineEnd(DataErrorText, SW_adding)

LineFinished2: '--- The above does not catch ALL lines that do nothing.

        Return retVal
    End Function

    ''' <summary>
    ''' Deletes through the record's own Delete. It returns False with the exception message in
    ''' DataErrorText instead of throwing.
    ''' </summary>
    Public Overridable Function Delete_Record(ByVal record As Object, ByRef DataErrorText As String) As Boolean
        Delete_Record = False
        Try
            record.Delete()
            Delete_Record = True
        Catch ex As Exception
            DataErrorText = ex.Message
        End Try
        Return Delete_Record
    End Function


    ''' <summary>
    ''' Selects the offending cell and shows its address; for tag column C on row 12 the message
    ''' ends "in cell C12". The result is always False.
    ''' </summary>
    Public Function doFatalImportError(ByVal TagID As Long, ByVal txt As String) As Boolean
        Dim retVal As Boolean = False

        excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, templateStructure.tagDefinitions.GetTagColumnByID(TagID))
        MsgBox(txt & " in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(TagID) & templateStructure.RowCurrent, MsgBoxStyle.Critical, ApplicationName)
        Return retVal
    End Function

    ''' <summary>
    ''' Shows an HTML warning; OK rewrites the filter line and returns True, and anything else
    ''' returns False so the import does not start.
    ''' </summary>
    Public Function warnAboutDataLoss() As Boolean
        Dim retVal As Boolean

        Dim title As String = "Structure Change Warning"
        Dim msg As String = ""
        msg &= "<b><font color='red'>DATA LOSS WARNING:</font></b>You have added a tag to the template, while the PostTrans template contains extracted data. </br> </br>"
        msg &= "PostTrans tracks changed data, and normally only updates changed records, but after such an addition PostTrans <b><font color='red'>will update ALL records</font></b>, and for the column added may <b><font color='red'>DELETE all data contained in that column</font></b>.</br> </br>"
        msg &= "<b><font color='red'>IMPORTANT:</font></b> It is important that you understand that re-importing this data may clear all data in the tag column you have added since extracting the data from Sage 200."

        msg &= "</font>"


        Dim locSummaryOptions As New zWindowManager.SummaryDisplayOptionsClass
        ' Hides the cancel-all button so the choice is between OK and a plain cancel.
        locSummaryOptions.HideCancelALLBut = True
        If windowManager.frmSummaryDisplay("", True, title, msg, locSummaryOptions) = "OK" Then
            retVal = True
            templateStructure.filterDefinitions.WriteFilterLine(False, True)
        Else
            retVal = False
        End If

        warnAboutDataLoss = retVal
    End Function

    ''' <summary>
    ''' Records through setLastPos a message naming the tag and its Sage 200 field, so an error
    ''' while handling a non-manual tag points at that tag.
    ''' </summary>
    Public Sub setAutoImportErrorMessage(ByVal tag As zTag)
        setLastPos(vbCrLf + "Tag '" + tag.PostransName + "' has an invalid Sage 200 object name (Set to '" + tag.SQLName + "')" &
            vbCrLf + vbCrLf + "Please remove tag '" + tag.PostransName + "' from template")
    End Sub
#End Region

#Region "Delete Lines"

    ''' <summary>
    ''' Marks deleted rows and, when enabled, queues their row ranges so
    ''' ScanAndDeleteAllDetetedLines can remove them after the loop.
    ''' </summary>
    Public Class deleteRowClass
        Private SW_DeleteRowAfterDeleted As Boolean = False 'This makes us move deleted rows to the bottom of the sheet and delete.

        ''' <summary>
        ''' Rows are physically removed unless the sheet setting at A50 is True; a missing setting
        ''' converts to False, so removal is on.
        ''' </summary>
        Sub New()
            '---- put dlete row at end and delete.
            SW_DeleteRowAfterDeleted = Not sheetSettings.GetSettingByRangeWithConversion("A50", False)
        End Sub

        ''' <summary>
        ''' The row defaults to the current row and the range end defaults to the start, so
        ''' deletedRow() on row 12 queues "12:12".
        ''' </summary>
        Public Sub deletedRow(Optional ByVal r As Long = 0, Optional ByVal rTO As Long = 0)
            If r = 0 Then r = templateStructure.RowCurrent
            Dim PostedCol = templateStructure.tagDefinitions.GetTagColumnByID(1)

            ' The DELETED status is written only when the template has a tag 1 column.
            If PostedCol > 0 Then excelHelper.ActiveSheetSetCellTextRef(r, PostedCol, "DELETED")

            If SW_DeleteRowAfterDeleted Then
                Dim rec As New deleteRec
                rec.r = r

                If rTO = 0 Then rTO = r

                rec.rTo = rTO
                ' Keys count down from 10000000, so the most recently queued row gets the smallest
                ' key.
                recList.Add(index, rec)
                index -= 1
            End If
        End Sub


        Private recList As New SortedList(Of Long, deleteRec)
        Private index As Long = 10000000

        ''' <summary>
        ''' Ascending key order deletes the latest-queued rows first. If rows 5 then 9 were queued,
        ''' row 9 goes before row 5, so removing row 5 cannot shift row 9.
        ''' </summary>
        Public Sub ScanAndDeleteAllDetetedLines()
            For Each rec As KeyValuePair(Of Long, deleteRec) In recList
                excelHelper.ActiveSheetDeleteRange(rec.Value.r & ":" & rec.Value.rTo)
            Next
        End Sub

        ''' <summary>
        ''' One queued sheet range, from row r to row rTo inclusive.
        ''' </summary>
        Public Class deleteRec
            Public r As Long = 0
            Public rTo As Long = 0
        End Class

    End Class

#End Region
End Class
