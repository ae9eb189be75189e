' Imports Sage 200 Manufacturing machine records and operation records from spreadsheet rows. Each
' class shows a confirmation summary in Import, and only an "OK" answer passes control to
' Import_Static_TopLevel. ImportRow then handles one row at a time. It reads the reference, looks
' up an existing record, and either deletes it or creates or updates it by mapping each tag onto a
' Sage field. The save and delete calls sit in retry loops driven by the shared exception handler.
' Both classes set importType before the import starts, and the inherited counters and row helpers
' carry state between rows.
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing.BusinessObjects.Machines
Imports Sage.Manufacturing.BusinessObjects.Machines.Factories
Imports Sage.Manufacturing.BusinessObjects.Operations.Factories

''' <summary>
''' Imports machine resources: plain fields, group and cost heading lookups, service and calibration
''' frequency codes, and two nominal account combinations built from separate tag values.
''' </summary>
Public Class ImportSage200manMachine
    Inherits ImportCommon

    ''' <summary>
    ''' Builds an HTML summary message, shows it in a summary window tied to the current cell, and
    ''' starts the row-by-row import only when the window returns "OK".
    ''' </summary>
    Public Sub Import()
        ' Set before Import_Static_TopLevel runs so the inherited import code knows which import
        ' type is active.
        importType = zSage200importType.Sage200manMachine
        Dim Heading As String = "Import Machine Register Items"
        Dim Msg As String = ""
        If registration.IsUseingDemoCompany Then
            Msg = Msg & "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
        End If
        Msg = Msg & "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"

        Msg = Msg & templateStructure.tagDefinitions.GetDevNotesIfNeedBe
        Msg = Msg & "</br></br>" & "<small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory. " & " If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"
        ' Replaces every underscore in the whole message, including the company name and any
        ' developer notes, with five non-breaking spaces.
        Msg = Msg.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        Dim SDO As New zWindowManager.SummaryDisplayOptionsClass
        SDO.HideCancelALLBut = True
        ' HideCancelALLBut is set on the options first; any return value other than "OK" ends the
        ' import without touching data.
        Dim RetVal As String = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, Heading, Msg, SDO)
        If RetVal = "OK" Then
            Import_Static_TopLevel()
        End If
    End Sub


    ''' <summary>
    ''' Accepts any tag layout; it makes no checks.
    ''' </summary>
    Public Function validateTags() As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Imports one row. It returns False when it stops early (deletion refused, a lookup validation
    ''' fails, or the user cancels a Sage error) and True once a delete or save attempt has
    ''' finished. Errors on a delete row are counted but still give True.
    ''' </summary>
    Overrides Function ImportRow() As Boolean
        Dim RowNo As Long = 0
        Dim Msg As String = ""
        ImportRow = False
        Dim NewRecord As Boolean = False
        Dim ReplaceRecord As Boolean = False
        Dim RefColumn As String = ""
        Dim Type As String = ""


        ' Fixed tag IDs for the key column and the description column of this import.
        Dim TagIDRef As Long = 8
        Dim TagIDDescription As Long = 9

        Dim Reference As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(TagIDRef), True, False)
        Dim Ref As zTag = templateStructure.tagDefinitions.GetTagByID(TagIDRef)
        Dim Description As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(TagIDDescription), False, False)

        ' For example, a 12-character reference against a tag TextLength of 10 produces the
        ' message. The row is abandoned only if extractStopOnAndReportAnyErrors returns True;
        ' otherwise processing continues with the long reference.
        If Len(Reference) > Ref.TextLength Then
            Msg = "Code '" & Reference & "' cannot not be longer than " & Ref.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(Msg, Ref.TagID) Then GoTo RowEnd
        End If


        ' setLastPos records the current step so a later failure can be traced to this reference.
        setLastPos(ProcName & ":Find record " & Reference, "")
        windowManager.frmStatusUpdate("", "Importing record:" & Reference & " " & Description)

        Dim rec As MachineResource = Nothing

        ' An empty reference skips the lookup, leaving rec as Nothing, so the row is treated as a
        ' new machine.
        If Reference <> "" Then
            If acc.curDB.manufacturing.machines.GetRecord(Reference, False) Then
                ' The found object is copied out of the lookup helper before ResetCacheSoft is
                ' called on that helper.
                rec = acc.curDB.manufacturing.machines.rec
                acc.curDB.manufacturing.machines.ResetCacheSoft()
            End If
        End If

        ' Delete rows never reach the field mapping below. They either remove the found record or
        ' log why not, then leave with True.
        If templateStructure.RowGetShouldDelete Then
            setLastPos(ProcName & ":Delete record " & Reference, "")
            ' If the deletion warning is not accepted, the function exits with False and skips
            ' LineEnd.
            If Not templateStructure.warnAboutDeletion(0) Then Exit Function


            If Not IsNothing(rec) Then

                Try
                    Type = "Sage.Manufacturing.BusinessObjects.Machines.MachineResource"

                    ' Registers this record and type with the exception handler before Delete, so
                    ' that HandleException can act on it.
                    acc.exceptionHandler.AddAllowables(rec, Type)

                    ' Retries Delete until it succeeds or an error ends the loop. A non-zero
                    ' RetVal from HandleException falls through and repeats the delete.
                    While True
                        Try
                            rec.Delete()
                            Count_Delete += 1
                            deleteRow.deletedRow(0, 0)
                            Exit While
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim Cancel As Boolean = False
                            Dim RetVal As Long = acc.exceptionHandler.HandleException(rec, Type, "Delete Record", ex, Msg, Cancel, "")
                            ' Zero means the handler did not resolve the error. The reason is
                            ' written to tag 1 with a DELETE_NOTALLOWED prefix, and Cancel decides
                            ' whether to stop the row with False or just end the loop.
                            If RetVal = 0 Then
                                Count_Error += 1
                                Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & Msg, True)
                                If Cancel Then
                                    ImportRow = False
                                    Exit Function
                                Else
                                    Exit While
                                End If
                            End If
                        Catch ex As Exception

                            Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                            Count_Error += 1
                            Exit While

                        End Try
                    End While
                Catch ex As Exception

                    Count_Error += 1
                    Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)

                End Try

            Else
                ' A delete row whose reference matched nothing is counted as an error and marked
                ' DELETE_CANNOT_FIND.
                Count_Error += 1
                Call templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)

            End If
            ImportRow = True

            Exit Function
        End If

        ' No existing machine was found, so a blank one is created from the factory and NewRecord
        ' makes default values apply below.
        If IsNothing(rec) Then
            NewRecord = True

            rec = MachineResourceFactory.Factory.CreateNew

        End If

        ' Parts of the two nominal account codes are gathered from separate tags during the loop
        ' and combined only after every tag is read.
        Dim LabGroup As String = ""
        Dim LabCostHeading As String = ""
        Dim NomDept As String = ""
        Dim OverHeadNom As String = ""
        Dim OverHeadDep As String = ""
        Dim OverHeadSubDep As String = ""
        setLastPos(ProcName & " : Initialisation Do Tags ", "")

        ' Walks every defined tag. Tags with a column are read from the row, and tags without one
        ' can only supply defaults to new records.
        For Each KeyValuePairTagID As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim ztag As zTag = KeyValuePairTagID.Value
            ' On a development machine, a tag flagged with STOPcode breaks into the debugger here.
            If runningOnDevMachine Then
                If ztag.STOPcode Then
                    Stop
                End If
            End If
            If ztag.ExcelColumnNo > 0 Then
                ' Read-only tags are ignored completely, so they neither set a field nor trigger
                ' error reporting.
                If Not ztag.ReadOnlyValue Then

                    setLastPos(ProcName & ":Get value record " & Reference, "")
                    If runningOnDevMachine Then
                        If ztag.STOPcode Then
                            Stop
                        End If
                    End If
                    ' NewRecord is passed through so the value getter can tell a new record from
                    ' an update.
                    Dim Value As Object = templateStructure.TagRowImportGet(KeyValuePairTagID.Value, NewRecord, False, True, False, True)
                    Dim SetValue As Boolean = False

                    ' Tags marked for manual processing are handled by the Select below and are
                    ' never written through rec.Fields, because SetValue stays False.
                    If ztag.ProcessManuallyImport Then

                        setLastPos(ProcName & ":Get value record " & Reference & " " & ztag.PostransName & " = " & ztag.SQLName, "X")

                        If runningOnDevMachine Then
                            If ztag.STOPcode Then
                                Stop
                            End If
                        End If

                        ' run specific code for this tag
                        SetValue = False
                        Dim TgID As Long = KeyValuePairTagID.Value.TagID
                        Select Case TgID
                            Case 11
                                ' Looks the value up as a machine group code. If it is not found,
                                ' Msg is set and reported at the end of this iteration.
                                If acc.curDB.manufacturing.machinesGroup.GetRecord(Value, False) Then
                                    rec.MachineResourceGroup = acc.curDB.manufacturing.machinesGroup.rec
                                    acc.curDB.manufacturing.machinesGroup.ResetCacheSoft()
                                Else
                                    Msg = "Invalid Labour Group '" & Value & "'"
                                End If

                            Case 22
                                ' Cost headings are resolved the same way; an unknown code leaves
                                ' rec.CostHeading unchanged and sets Msg.
                                If acc.curDB.manufacturing.costHeading.GetRecord(Value, False) Then
                                    rec.CostHeading = acc.curDB.manufacturing.costHeading.costHeading
                                    acc.curDB.manufacturing.costHeading.ResetCacheSoft()
                                Else
                                    Msg = "Invalid Cost Heading '" & Value & "'"
                                End If
                            ' These six tags only collect text. They feed the nominal account
                            ' validation after the loop.
                            Case 13
                                LabGroup = Value
                            Case 16
                                LabCostHeading = Value
                            Case 19
                                NomDept = Value
                            Case 14
                                OverHeadNom = Value
                            Case 17
                                OverHeadDep = Value
                            Case 20
                                OverHeadSubDep = Value
                            Case 36
                                ' Maps a code to a frequency. For example, "3" sets Quarterly,
                                ' while "0", "6" or an empty value all fall to None.
                                Select Case Value
                                    Case "1"
                                        rec.ServiceIntervalFrequency = PeriodFrequency.Yearly
                                    Case "2"
                                        rec.ServiceIntervalFrequency = PeriodFrequency.HalfYearly
                                    Case "3"
                                        rec.ServiceIntervalFrequency = PeriodFrequency.Quarterly
                                    Case "4"
                                        rec.ServiceIntervalFrequency = PeriodFrequency.FourWeekly
                                    Case "5"
                                        rec.ServiceIntervalFrequency = PeriodFrequency.Monthly
                                    Case Else
                                        rec.ServiceIntervalFrequency = PeriodFrequency.None
                                End Select
                            Case 38
                                ' Uses the same code-to-frequency table as the service interval,
                                ' applied to calibration.
                                Select Case Value
                                    Case "1"
                                        rec.CalibrationIntervalFrequency = PeriodFrequency.Yearly
                                    Case "2"
                                        rec.CalibrationIntervalFrequency = PeriodFrequency.HalfYearly
                                    Case "3"
                                        rec.CalibrationIntervalFrequency = PeriodFrequency.Quarterly
                                    Case "4"
                                        rec.CalibrationIntervalFrequency = PeriodFrequency.FourWeekly
                                    Case "5"
                                        rec.CalibrationIntervalFrequency = PeriodFrequency.Monthly
                                    Case Else
                                        rec.CalibrationIntervalFrequency = PeriodFrequency.None
                                End Select

                        End Select


                    Else
                        ' Automatically imported tags are written straight into the Sage field
                        ' named by SQLName.
                        setAutoImportErrorMessage(KeyValuePairTagID.Value)
                        Dim TgID As Long = KeyValuePairTagID.Value.TagID

                        ' Tags tied to a lookup list (ConID greater than 0) must pass
                        ' accLookup.validate. A failure exits with False and skips LineEnd.
                        If ztag.ConID > 0 Then
                            If Not accLookup.validate(KeyValuePairTagID.Value) Then
                                Exit Function
                            End If
                        End If

                        SetValue = True
                    End If

                    If SetValue Then

                        ' Stores a description of the field being set, so an exception from the
                        ' assignment below can be traced to its tag.
                        LastErrorPosition2 = "Setting PostTrans tag '" & ztag.PostransName & "' which is defined as Sage 200 fieldname '" & ztag.SQLName & "' = " & Value
                        rec.Fields(ztag.SQLName).Value = Value
                        RowNo += 1
                    End If

                    ' Msg is not cleared between tags. Once a lookup fails, the same text is
                    ' passed again for each later tag.
                    If templateStructure.extractStopOnAndReportAnyErrors(Msg, ztag.TagID) Then GoTo RowEnd
                End If

            Else

                ' Unmapped tags apply their default only to new records. Existing machines keep
                ' their current values for those fields.
                If NewRecord Then

                    If ztag.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & Reference & " " & ztag.PostransName & " = " & ztag.DefaultValue, "X")
                        rec.Fields(ztag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(KeyValuePairTagID.Value)

                    End If
                End If

            End If

        Next

        ' cvNom receives the account number that validateWithCcDep resolves, and it is reused for
        ' the overhead check.
        Dim cvNom As Long = 0
        If LabGroup <> "" Then
            ' Validates the group, cost heading and department as one nominal combination. A
            ' failure is reported against tag 48 and skips the save.
            If Not acc.curDB.gl.validateWithCcDep(LabGroup, LabCostHeading, NomDept, cvNom, Msg, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") Then
                Call templateStructure.extractStopOnAndReportAnyErrors(Msg & "  In tag MtNom", 48)

                GoTo RowEnd
            End If

            ' The account object is replaced only when the validated number differs from the
            ' current one. For example, if both resolve to the same number, the existing link is
            ' kept.
            If cvNom <> rec.NominalAccount.NLNominalAccount Then
                rec.NominalAccount = acc.curDB.gl.getObjmanNominalAccount(LabGroup, LabCostHeading, NomDept)
            End If
        End If

        ' Checks the overhead combination the same way and reuses cvNom; it is skipped when no
        ' overhead nominal was supplied.
        If OverHeadNom <> "" Then
            If Not acc.curDB.gl.validateWithCcDep(OverHeadNom, OverHeadDep, OverHeadSubDep, cvNom, Msg, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") Then
                Call templateStructure.extractStopOnAndReportAnyErrors(Msg & "  In tag MtOvr", 48)

                GoTo RowEnd
            End If
            If cvNom <> rec.OverheadNominalAccount.NLNominalAccount Then
                rec.OverheadNominalAccount = acc.curDB.gl.getObjmanNominalAccount(OverHeadNom, OverHeadDep, OverHeadSubDep)
            End If
        End If


        ' Row post-processing runs after all fields are set and before the record is saved.
        templateStructure.RowImportEndProcess()
        setLastPos(ProcName & " : End of process", "X")

        ' Type2 is the action text passed to HandleException and depends on whether the record is
        ' new.
        Dim Type2
        If NewRecord Then
            Type2 = "Add Labour rec " & Reference
        Else
            Type2 = "Update Labour rec " & Reference
        End If
        Dim Type3 As String = "Sage.Manufacturing.BusinessObjects.Machines.MachineResource"
        ' The record is registered with the exception handler before Update, just as it is before
        ' Delete.
        acc.exceptionHandler.AddAllowables(rec, Type3)


        ' Retries Update while HandleException returns non-zero. A zero return either cancels the
        ' row with False or ends the loop.
        While True
            Try
                rec.Update()
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim Cancel As Boolean = False
                Dim RetVal As Long = acc.exceptionHandler.HandleException(rec, Type3, Type2, ex, Msg, Cancel, "")

                If RetVal <> 0 Then
                    Continue While
                ElseIf Cancel Then
                    ImportRow = False
                    Exit Function
                Else
                    Exit While
                End If
            Catch ex As System.Exception
                Msg = "The " & TableName & " could not be written. " & ex.Message
            End Try
            Exit While
        End While
        ImportRow = True

' Reached on normal completion and from each GoTo. After a GoTo, ImportRow is still False and Msg
' holds the reported error.
RowEnd:
        LineEnd(Msg, NewRecord)
    End Function


End Class


''' <summary>
''' Imports manufacturing operations. It follows the same confirm, look up, delete or save flow as
''' the machine import, but it has no tag-specific lookups or nominal handling.
''' </summary>
Public Class ImportSage200manOpReg
    Inherits ImportCommon

    ''' <summary>
    ''' Shows the same confirmation summary with an operations heading and only starts the import
    ''' when the window returns "OK".
    ''' </summary>
    Public Sub Import()
        ' Tells the inherited import code that operations are being imported.
        importType = zSage200importType.Sage200manOpReg
        Dim Heading As String = "Import Manufacturing Operations Register"
        Dim Msg As String = ""
        If registration.IsUseingDemoCompany Then
            Msg = Msg & "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
        End If
        Msg = Msg & "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"

        Msg = Msg & templateStructure.tagDefinitions.GetDevNotesIfNeedBe
        Msg = Msg & "</br></br>" & "<small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory. " & " If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"
        ' Every underscore in the message becomes five non-breaking spaces, as in the machine
        ' import.
        Msg = Msg.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        Dim SDO As New zWindowManager.SummaryDisplayOptionsClass
        SDO.HideCancelALLBut = True
        Dim RetVal As String = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, Heading, Msg, SDO)
        If RetVal = "OK" Then
            Import_Static_TopLevel()
        End If
    End Sub


    ''' <summary>
    ''' Accepts any tag layout; it makes no checks.
    ''' </summary>
    Public Function validateTags() As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Imports one operation row and returns values the same way as the machine ImportRow: False on
    ''' an early stop, True once a delete or save attempt has finished.
    ''' </summary>
    Overrides Function ImportRow() As Boolean
        Dim RowNo As Long = 0
        Dim Msg As String = ""
        ImportRow = False
        Dim NewRecord As Boolean = False
        Dim ReplaceRecord As Boolean = False
        Dim RefColumn As String = ""
        Dim Type As String = ""


        ' This import uses a different pair of fixed tag IDs for the reference and the
        ' description.
        Dim TagIDRef As Long = 12
        Dim TagIDDescription As Long = 13

        Dim Reference As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(TagIDRef), True, False)
        Dim Ref As zTag = templateStructure.tagDefinitions.GetTagByID(TagIDRef)
        Dim Description As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(TagIDDescription), False, False)

        ' An overlong reference stops the row only when extractStopOnAndReportAnyErrors returns
        ' True.
        If Len(Reference) > Ref.TextLength Then
            Msg = "Code '" & Reference & "' cannot not be longer than " & Ref.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(Msg, Ref.TagID) Then GoTo RowEnd
        End If


        setLastPos(ProcName & ":Find record " & Reference, "")
        windowManager.frmStatusUpdate("", "Importing record:" & Reference & " " & Description)

        Dim rec As Operations.Operation = Nothing

        ' An empty reference skips the lookup, so the row creates a new operation.
        If Reference <> "" Then
            If acc.curDB.manufacturing.operations.GetRecord(Reference, False) Then
                ' The operations helper exposes its found record as opRec; it is copied out before
                ' ResetCacheSoft is called.
                rec = acc.curDB.manufacturing.operations.opRec
                acc.curDB.manufacturing.operations.ResetCacheSoft()
            End If
        End If

        ' Delete rows remove the found operation or log why not, then return True without mapping
        ' any fields.
        If templateStructure.RowGetShouldDelete Then
            setLastPos(ProcName & ":Delete record " & Reference, "")
            ' Declining the deletion warning exits with False and skips LineEnd.
            If Not templateStructure.warnAboutDeletion(0) Then Exit Function


            If Not IsNothing(rec) Then

                Try
                    Type = "Sage.Manufacturing.BusinessObjects.Operations.Operation"

                    acc.exceptionHandler.AddAllowables(rec, Type)

                    ' A non-zero HandleException result repeats Delete. Zero logs
                    ' DELETE_NOTALLOWED on tag 1 and then cancels or ends the loop.
                    While True
                        Try
                            rec.Delete()
                            Count_Delete += 1
                            deleteRow.deletedRow(0, 0)
                            Exit While
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim Cancel As Boolean = False
                            Dim RetVal As Long = acc.exceptionHandler.HandleException(rec, Type, "Delete Record", ex, Msg, Cancel, "")
                            If RetVal = 0 Then
                                Count_Error += 1
                                Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & Msg, True)
                                If Cancel Then
                                    ImportRow = False
                                    Exit Function
                                Else
                                    Exit While
                                End If
                            End If
                        Catch ex As Exception

                            Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                            Count_Error += 1
                            Exit While

                        End Try
                    End While
                Catch ex As Exception

                    Count_Error += 1
                    Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)

                End Try

            Else
                ' A delete row with no matching operation is counted as an error and marked
                ' DELETE_CANNOT_FIND.
                Count_Error += 1
                Call templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)

            End If
            ImportRow = True

            Exit Function
        End If

        ' New operations get their reference from the key column straight away, so the code is set
        ' even when no other tag maps it.
        If IsNothing(rec) Then
            NewRecord = True

            rec = OperationFactory.Factory.CreateNew
            rec.Reference = Reference
        End If

        setLastPos(ProcName & " : Initialisation Do Tags ", "")

        ' Walks every defined tag with the same rules as the machine import: column-mapped tags
        ' are read, unmapped ones supply defaults for new records.
        For Each KeyValuePairTagID As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim ztag As zTag = KeyValuePairTagID.Value
            If runningOnDevMachine Then
                If ztag.STOPcode Then
                    Stop
                End If
            End If
            If ztag.ExcelColumnNo > 0 Then
                If Not ztag.ReadOnlyValue Then

                    setLastPos(ProcName & ":Get value record " & Reference, "")
                    If runningOnDevMachine Then
                        If ztag.STOPcode Then
                            Stop
                        End If
                    End If
                    Dim Value As Object = templateStructure.TagRowImportGet(KeyValuePairTagID.Value, NewRecord, False, True, False, True)
                    Dim SetValue As Boolean = False

                    ' No tag-specific handling exists here, so a manually processed tag is read
                    ' but never stored on the operation.
                    If ztag.ProcessManuallyImport Then

                        setLastPos(ProcName & ":Get value record " & Reference & " " & ztag.PostransName & " = " & ztag.SQLName, "X")

                        If runningOnDevMachine Then
                            If ztag.STOPcode Then
                                Stop
                            End If
                        End If

                        ' run specific code for this tag
                        SetValue = False
                        Dim TgID As Long = KeyValuePairTagID.Value.TagID


                    Else
                        setAutoImportErrorMessage(KeyValuePairTagID.Value)
                        Dim TgID As Long = KeyValuePairTagID.Value.TagID

                        ' A lookup-list tag that fails validation ends the row with False and
                        ' skips LineEnd.
                        If ztag.ConID > 0 Then
                            If Not accLookup.validate(KeyValuePairTagID.Value) Then
                                Exit Function
                            End If
                        End If

                        SetValue = True
                    End If

                    If SetValue Then

                        LastErrorPosition2 = "Setting PostTrans tag '" & ztag.PostransName & "' which is defined as Sage 200 fieldname '" & ztag.SQLName & "' = " & Value
                        ' Auto-imported values go into the Sage field named by the tag's SQLName.
                        rec.Fields(ztag.SQLName).Value = Value
                        RowNo += 1
                    End If

                    If templateStructure.extractStopOnAndReportAnyErrors(Msg, ztag.TagID) Then GoTo RowEnd
                End If

            Else

                ' Defaults are applied only to new operations; existing ones keep their field
                ' values.
                If NewRecord Then

                    If ztag.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & Reference & " " & ztag.PostransName & " = " & ztag.DefaultValue, "X")
                        rec.Fields(ztag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(KeyValuePairTagID.Value)

                    End If
                End If

            End If

        Next

        ' Post-processing runs once all fields are set and before the save.
        templateStructure.RowImportEndProcess()
        setLastPos(ProcName & " : End of process", "X")

        Dim Type2
        If NewRecord Then
            Type2 = "Add Labour rec " & Reference
        Else
            Type2 = "Update Labour rec " & Reference
        End If
        Dim Type3 As String = "Sage.Manufacturing.BusinessObjects.Operations.Operation"
        acc.exceptionHandler.AddAllowables(rec, Type3)


        ' Uses the same Update retry loop as the machine import. A non-zero HandleException result
        ' retries, Cancel returns False, and any other outcome ends the loop.
        While True
            Try
                rec.Update()
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim Cancel As Boolean = False
                Dim RetVal As Long = acc.exceptionHandler.HandleException(rec, Type3, Type2, ex, Msg, Cancel, "")

                If RetVal <> 0 Then
                    Continue While
                ElseIf Cancel Then
                    ImportRow = False
                    Exit Function
                Else
                    Exit While
                End If
            Catch ex As System.Exception
                Msg = "The " & TableName & " could not be written. " & ex.Message
            End Try
            Exit While
        End While
        ImportRow = True

' Shared exit for normal completion and for the reference length check, with ImportRow still False
' after a GoTo.
RowEnd:
        LineEnd(Msg, NewRecord)
    End Function

End Class
