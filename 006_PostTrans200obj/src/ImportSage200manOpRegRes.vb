' Imports template rows into Sage 200 manufacturing operation resources, creating, updating or
' deleting one resource per row. Import shows an HTML summary of the target company and the
' defaults, and only calls the inherited Import_Static_TopLevel once the user confirms with OK;
' ImportRow handles a single row. ImportRow finds an existing resource by the numeric ID held in
' the row. It then maps each template tag either by hand (operation, phase, type, reference,
' description) or straight onto the business object's named field. Before saving, it checks the
' reference against the table that matches the resource type. Sage exceptions on save or delete go
' to the shared exception handler, which can ask for another attempt, and after a new record is
' saved its ID is written back to the row.
Imports System.Data.OleDb
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Sage.Accounting.Common
Imports Sage.Accounting
Imports Sage.Accounting.Accounts
Imports Sage.Accounting.Cashbook
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Exceptions.TSE
Imports Sage.Accounting.Exceptions.Common
Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Manufacturing.BusinessObjects
Imports System.Runtime.InteropServices


Public Class ImportSage200manOpRegRes
    Inherits ImportCommon
    Sub New()
    End Sub

    ''' <summary>
    ''' Builds the help text for the summary window and starts the import only when that window
    ''' returns "OK"; any other result does nothing further.
    ''' </summary>
    Public Sub Import()
        ImportType = zSage200importType.Sage200manOpRegRes

        Dim HelpTitle As String = "Import Manufacturing Operations Resource Register"
        Dim HelpText As String = ""
        ' The module notice is added only when the registration reports the demo company.
        If (registration.IsUseingDemoCompany) Then HelpText &= "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
        HelpText &= "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"

        HelpText &= "Unless specified, created records will have the following defaults:</br>"

        HelpText &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe
        HelpText &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small> "

        ' Every underscore in the text becomes five non-breaking spaces, including any in the dev
        ' notes or the company name; this is how indented lines are written in the help text.
        HelpText = HelpText.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim OptionsToDisplay As New zWindowManager.SummaryDisplayOptionsClass
        ' Hides the cancel-all button in the summary window.
        OptionsToDisplay.HideCancelALLBut = True

        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, HelpTitle, HelpText, OptionsToDisplay) = "OK" Then
            Import_Static_TopLevel()
        End If

    End Sub

    ''' <summary>
    ''' Performs no checks and returns True for any template.
    ''' </summary>
    Public Function validateTags() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the row was handled: saved, deleted, or failed in a way the handler did
    ''' not ask to cancel. Returns False when the row stops at Fin through GoTo, fails a lookup
    ''' validation, has its deletion warning declined, or gets cancel-all from the exception
    ''' handler.
    ''' </summary>
    Overrides Function ImportRow() As Boolean

        Dim theCount As Long = 0
        Dim ErrorText As String = ""

        ImportRow = False


        Dim theNewRecord As Boolean = False
        Dim MustBeNewRecordButItExists As Boolean = False

        Dim RowAction As String = ""

        Dim customerOrSupplier As String = ""

        Dim LinkTo As String = ""

        ' Tag IDs in the template: 8 holds the resource's numeric ID, 9 the parent operation
        ' reference, 13 the resource reference and 14 its description; 11 and 12 below are phase
        ' and type.
        Const UpdateORCreate As Long = 8
        Const ROcode As Long = 9
        Const ORcode As Long = 13
        Const ORdescription As Long = 14

        Dim tagValue As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(ORcode), True, False)

        ' Val turns the ID cell into a number: '42' gives 42, while an empty or non-numeric cell
        ' gives 0, and 0 means no existing resource is taken up below.
        Dim UpdateORCreateValue As Long = Val(templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(UpdateORCreate), True, False))

        Dim tagList_len_field As zTag = templateStructure.tagDefinitions.GetTagByID(ORcode)
        ' Example: with a TextLength of 10, a 12-character code is reported, and the row only
        ' stops if extractStopOnAndReportAnyErrors says so.
        If Len(tagValue) > tagList_len_field.TextLength Then
            ErrorText = "Code '" & tagValue & "' cannot not be longer than " & tagList_len_field.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(ErrorText, tagList_len_field.TagID) Then GoTo Fin
        End If

        setLastPos(ProcName & ":Find record " & tagValue, "")
        windowManager.frmStatusUpdate("", "Importing record:" & tagValue)

        Dim opRecRes As Operations.OperationResource = Nothing
        ' With a blank code no lookup is done and opRecRes stays Nothing, so a delete reports it
        ' cannot find the record and otherwise a new resource is created.
        If tagValue <> "" Then

            ' The lookup is by the numeric ID from tag 8, not by the code; when it fails, opRecRes
            ' stays Nothing.
            If Not acc.curDB.manufacturing.operationsResource.GetRecord(UpdateORCreateValue, False) Then
            Else


                ' An ID of 0 never takes up a record, even if the lookup reports success.
                If UpdateORCreateValue <> 0 Then
                    'Must use old 
                    opRecRes = acc.curDB.manufacturing.operationsResource.opRecRes
                    acc.curDB.manufacturing.operationsResource.ResetCacheSoft()

                    ' If the row's parent operation reference differs from the found resource's
                    ' operation, the match is dropped and a new resource is created for this row
                    ' instead of changing the old one.
                    Dim compOp As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(ROcode), True, True)
                    If compOp <> opRecRes.Operation.Reference Then
                        opRecRes = Nothing 'What we have found has the wrong operation for resource.  Must Create one!
                    End If
                End If

            End If

        End If

        ' Deletion is handled entirely inside this branch, and every path through it leaves the
        ' function before the field mapping.
        If templateStructure.RowGetShouldDelete Then
            'Do Delete
            setLastPos(ProcName & ":Delete record " & tagValue, "")

            ' Declining the deletion warning exits with ImportRow still False and no counter
            ' changed.
            If Not templateStructure.warnAboutDeletion(0) Then Exit Function

            If Not IsNothing(opRecRes) Then


                Try
                    LinkTo = "Sage.Manufacturing.BusinessObjects.Operations.OperationResource"
                    ' The resource is registered with the exception handler under its business
                    ' object type before the delete, and the same name is passed to
                    ' HandleException below.
                    acc.exceptionHandler.AddAllowables(opRecRes, LinkTo)

' Any HandleException result other than Failed jumps back here and tries the delete again.
TryDeleteAgain:
                    Try
                        opRecRes.Delete()
                        Count_Delete += 1
                        deleteRow.deletedRow(0, 0)
                    Catch ex As SageAccountingException
                        Dim ErrorDescription As String = ""
                        Dim _cancelAll As Boolean = False
                        Select Case acc.exceptionHandler.HandleException(opRecRes, LinkTo, "Delete Record", ex, ErrorText, _cancelAll, "")
                            ' Failed counts the error and marks the row; without cancel-all the
                            ' branch still ends with ImportRow True.
                            Case zExceptionHandlingClass.ResolveActions.Failed
                                Count_Error += 1
                                templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ErrorText, True)
                                If _cancelAll Then
                                    ImportRow = False
                                    Exit Function
                                End If

                            Case Else : GoTo TryDeleteAgain
                        End Select


                    Catch ex As Exception
                        ' Other exceptions from Delete are recorded once, without another attempt.
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                        Count_Error += 1
                    End Try

                Catch ex As Exception
                    ' Reached by exceptions from AddAllowables or from code inside the inner
                    ' Catch, such as HandleException.
                    Count_Error += 1
                    templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                End Try

            Else
                ' No matching resource counts as an error: a blank code, an ID of 0, an unknown ID
                ' or a different operation all end here.
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)

            End If
            ImportRow = True
            Exit Function
        End If


        ' An existing resource is updated in place; otherwise a new one comes from the factory,
        ' and theNewRecord turns on defaults for unmapped tags.
        If Not IsNothing(opRecRes) Then GoTo UPDATETOSAGE

        theNewRecord = True

        opRecRes = Operations.Factories.OperationResourceFactory.Factory.CreateNew()

UPDATETOSAGE:

        ' Reference and description are held until after the loop because the table the reference
        ' belongs to depends on the resource type tag, so the check does not depend on the order
        ' in which tags are visited.
        Dim labourGroupRef As String = ""
        Dim labourDescription As String = ""

        setLastPos(ProcName & " : Initialisation Do Tags ", "")
        For Each KVP As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim tag As zTag = KVP.Value
            If runningOnDevMachine Then If tag.STOPcode = True Then Debugger.Break()

            If tag.ExcelColumnNo > 0 Then
                ' Read-only tags are neither read nor written; the jump skips straight to the end
                ' of the loop body.
                If tag.ReadOnlyValue = True Then GoTo set_empty

                setLastPos(ProcName & ":Get value record " & tagValue, "")
                If runningOnDevMachine Then If tag.STOPcode = True Then Debugger.Break()
                Dim tagdataValue As Object = templateStructure.TagRowImportGet(KVP.Value, theNewRecord, False, True, False, True) 'checkDuplicateCustomerSupplier


                Dim DoASageFieldImport As Boolean = False

                '************************** SAGE BUSINESS OBJECT FIELD IMPORT *****************************************************************************************
                If tag.ProcessManuallyImport Then
                    setLastPos(ProcName & ":Get value record " & tagValue & " " & tag.PostransName & " = " & tag.SQLName, "X")
                    If runningOnDevMachine Then If tag.STOPcode = True Then Debugger.Break()

                    DoASageFieldImport = False
                    Dim tagID As Long = KVP.Value.TagID
                    Select Case tagID
                        ' Tag 8 only locates the record and is never written to the business
                        ' object.
                        Case UpdateORCreate 'We don't pass to business object
                        Case ROcode

                            ' The parent operation is looked up by its reference and attached as
                            ' an object; an unknown reference sets ErrorText, which is checked
                            ' after this Select.
                            If acc.curDB.manufacturing.operations.GetRecord(templateStructure.TagRowImportGetString(tag, True, True), False) Then
                                opRecRes.Operation = acc.curDB.manufacturing.operations.opRec
                                acc.curDB.manufacturing.operations.ResetCacheSoft()
                            Else
                                ErrorText = "Invalid Resource Parent Ref '" & tagdataValue & "'"
                            End If

                        Case 11 'Phase
                            ' Only the first character counts, so both '1 Process' and '1' give
                            ' Process; anything outside 0 to 2 is an error.
                            Select Case Left(tagdataValue, 1)
                                Case "0" : opRecRes.OperationPhase = OperationPhase.Setup
                                Case "1" : opRecRes.OperationPhase = OperationPhase.Process
                                Case "2" : opRecRes.OperationPhase = OperationPhase.Finish
                                Case Else
                                    ErrorText = "Invalid Resource Phase '" & Left(tagdataValue, 1) & "'"
                            End Select

                        Case 12 'Type Labour Labour Group Machine Machine Group Tools Tools Group 
                            ' The same first-character rule applies, from '0' for Labour to '5'
                            ' for ToolsGroup; for example, '3' gives MachineGroup.
                            Select Case Left(tagdataValue, 1)
                                Case "0" : opRecRes.ResourceType = OperationResourceType.Labour
                                Case "1" : opRecRes.ResourceType = OperationResourceType.LabourGroup
                                Case "2" : opRecRes.ResourceType = OperationResourceType.Machine
                                Case "3" : opRecRes.ResourceType = OperationResourceType.MachineGroup
                                Case "4" : opRecRes.ResourceType = OperationResourceType.Tool
                                Case "5" : opRecRes.ResourceType = OperationResourceType.ToolsGroup
                                Case Else
                                    ErrorText = "Invalid Resource Type '" & Left(tagdataValue, 1) & "'"
                            End Select
                        Case ORcode 'Reference
                            ' Kept for the type-specific lookup after the loop rather than set on
                            ' the object here.
                            labourGroupRef = tagdataValue
                        Case ORdescription 'Desc
                            labourDescription = tagdataValue
                        Case Else


                    End Select

                Else
                    ' Tags not handled by hand go straight to the Sage field named by SQLName.
                    setAutoImportErrorMessage(KVP.Value)

                    'Not manual - Can we set it anyway

                    Dim tagID As Long = KVP.Value.TagID
                    Select Case True
                        ' Tags with a ConID must first pass accLookup.validate; a failure leaves
                        ' at once with ImportRow False and without reaching LineEnd.
                        Case tag.ConID > 0
                            If Not accLookup.validate(KVP.Value) Then
                                Exit Function
                            End If
                    End Select
                    DoASageFieldImport = True

                End If

                '************************** SAGE BUSINESS OBJECT FIELD IMPORT *****************************************************************************************
                If DoASageFieldImport Then

                    LastErrorPosition2 = "Setting PostTrans tag '" & tag.PostransName & "' which is defined as Sage 200 fieldname '" & tag.SQLName & "' = " & tagdataValue
                    opRecRes.Fields(tag.SQLName).Value = tagdataValue
                    theCount += 1
                End If

                ' Each Excel-mapped tag checks ErrorText here, so a bad value can stop the row
                ' before the save; ErrorText is not cleared between tags.
                If templateStructure.extractStopOnAndReportAnyErrors(ErrorText, tag.TagID) Then GoTo Fin
            Else 'ExcelColumnNo<=0 !!!!!!!!!!!!!!!!!!!!!
                ' Tags with no column get their default only on new records, and only when the
                ' default is not blank; updates keep the existing Sage values.
                If theNewRecord Then
                    If tag.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & tagValue & " " & tag.PostransName & " = " & tag.DefaultValue, "X")
                        opRecRes.Fields(tag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(KVP.Value)
                    End If
                End If ' on UPDATES of record we do not push defaults
            End If

set_empty:
            tag = Nothing
        Next

        'Set the description which has been read from sure post tags
        Select Case opRecRes.ResourceType
            ' The reference from tag 13 must exist in the table for the chosen type. A blank
            ' description is filled from that record and written back to the row's tag 14 cell.
            Case OperationResourceType.Labour 'Type Labour Labour Group Machine Machine Group Tools Tools Group 
                If acc.curDB.manufacturing.labour.GetRecord(labourGroupRef, False) Then
                    opRecRes.Reference = labourGroupRef
                    If labourDescription = "" Then
                        labourDescription = acc.curDB.manufacturing.labour.rec.Description
                        templateStructure.RowCurrent_SetCellValueByTagID(ORdescription, labourDescription)
                    End If
                    opRecRes.Description = labourDescription
                    acc.curDB.manufacturing.labour.ResetCacheSoft()
                Else
                    ' A missing reference leaves Reference and Description unset and only sets
                    ' ErrorText, which reaches LineEnd after the save.
                    ErrorText = "Invalid Labour Ref '" & labourGroupRef & "'"
                End If

            Case OperationResourceType.LabourGroup 'Type Labour Labour Group Machine Machine Group Tools Tools Group 
                If acc.curDB.manufacturing.labourGroup.GetRecord(labourGroupRef, False) Then
                    opRecRes.Reference = labourGroupRef
                    If labourDescription = "" Then
                        labourDescription = acc.curDB.manufacturing.labourGroup.rec.Description
                        templateStructure.RowCurrent_SetCellValueByTagID(ORdescription, labourDescription)
                    End If
                    opRecRes.Description = labourDescription
                    acc.curDB.manufacturing.labourGroup.ResetCacheSoft()
                Else
                    ErrorText = "Invalid Labour Group Ref '" & labourGroupRef & "'"
                End If

            Case OperationResourceType.Machine 'Type Labour Labour Group Machine Machine Group Tools Tools Group 
                If acc.curDB.manufacturing.machines.GetRecord(labourGroupRef, False) Then
                    opRecRes.Reference = labourGroupRef
                    If labourDescription = "" Then
                        labourDescription = acc.curDB.manufacturing.machines.rec.Description
                        templateStructure.RowCurrent_SetCellValueByTagID(ORdescription, labourDescription)
                    End If
                    opRecRes.Description = labourDescription
                    acc.curDB.manufacturing.machines.ResetCacheSoft()
                Else
                    ErrorText = "Invalid Labour Group Ref '" & labourGroupRef & "'"
                End If

            Case OperationResourceType.MachineGroup 'Type Labour Labour Group Machine Machine Group Tools Tools Group 
                If acc.curDB.manufacturing.machinesGroup.GetRecord(labourGroupRef, False) Then
                    opRecRes.Reference = labourGroupRef
                    If labourDescription = "" Then
                        labourDescription = acc.curDB.manufacturing.machinesGroup.rec.Description
                        templateStructure.RowCurrent_SetCellValueByTagID(ORdescription, labourDescription)
                    End If
                    opRecRes.Description = labourDescription
                    acc.curDB.manufacturing.machinesGroup.ResetCacheSoft()
                Else
                    ErrorText = "Invalid Labour Group Ref '" & labourGroupRef & "'"
                End If

            Case OperationResourceType.Tool 'Type Labour Labour Group Machine Machine Group Tools Tools Group 
                If acc.curDB.manufacturing.tools.GetRecord(labourGroupRef, False) Then
                    opRecRes.Reference = labourGroupRef
                    If labourDescription = "" Then
                        labourDescription = acc.curDB.manufacturing.tools.rec.Description
                        templateStructure.RowCurrent_SetCellValueByTagID(ORdescription, labourDescription)
                    End If
                    opRecRes.Description = labourDescription
                    acc.curDB.manufacturing.tools.ResetCacheSoft()
                Else
                    ErrorText = "Invalid Labour Group Ref '" & labourGroupRef & "'"
                End If

            Case OperationResourceType.ToolsGroup 'Type Labour Labour Group Machine Machine Group Tools Tools Group 
                If acc.curDB.manufacturing.toolsGroup.GetRecord(labourGroupRef, False) Then
                    opRecRes.Reference = labourGroupRef
                    If labourDescription = "" Then
                        labourDescription = acc.curDB.manufacturing.toolsGroup.rec.Description
                        templateStructure.RowCurrent_SetCellValueByTagID(ORdescription, labourDescription)
                    End If
                    opRecRes.Description = labourDescription
                    acc.curDB.manufacturing.toolsGroup.ResetCacheSoft()
                Else
                    ErrorText = "Invalid Labour Group Ref '" & labourGroupRef & "'"
                End If

        End Select

        templateStructure.RowImportEndProcess()

        setLastPos(ProcName & " : End of process", "X")
        '*******************************************************************************************************


        ' Save
        ' Some OK, so do the SAVE:
        Dim OperationText As Object
        If theNewRecord Then
            ' OperationText labels the save in the exception handler's messages.
            OperationText = "Add Labour rec " & tagValue
        Else
            OperationText = "Update Labour rec " & tagValue
        End If

        LinkTo = "Sage.Manufacturing.BusinessObjects.Operations.OperationResource"
        acc.exceptionHandler.AddAllowables(opRecRes, LinkTo)
        ' The loop runs once unless HandleException returns something other than Failed; then
        ' Continue Do runs Update again, and every other path reaches Exit Do.
        Do
            Try
                opRecRes.Update()

                If theNewRecord Then
                    ' Writing the new OperationResourceID into tag 8 lets a later import of the
                    ' same row find this resource by ID and update it instead of adding another.
                    templateStructure.RowCurrent_SetCellValueByTagID(UpdateORCreate, CLng(opRecRes.OperationResourceID))
                End If

            Catch ex As SageAccountingException
                Dim result As zExceptionHandlingClass.ResolveActions
                Dim _cancelAll As Boolean = False
                result = acc.exceptionHandler.HandleException(opRecRes, LinkTo, OperationText, ex, ErrorText, _cancelAll, "")

                Select Case result
                    ' Failed without cancel-all falls through to Exit Do, so ImportRow still
                    ' becomes True and ErrorText goes to LineEnd.
                    Case zExceptionHandlingClass.ResolveActions.Failed
                        If _cancelAll Then
                            ImportRow = False
                            Exit Function
                        End If
                    Case Else
                        Continue Do
                End Select

                '******End of exception handling

            Catch ex As Exception
                ' Non-Sage errors get no second attempt; the message is reported through LineEnd.
                ErrorText = "The " & TableName & " could not be written. " & ex.Message

            End Try
            Exit Do
        Loop While True

        ImportRow = True
Fin:
        ' The normal path and every GoTo Fin end here, so LineEnd sees ErrorText and whether the
        ' record was new; the GoTo paths skip the ImportRow = True above.
        LineEnd(ErrorText, theNewRecord)
    End Function
End Class
