' Imports Sage 200 Manufacturing labour resources from template rows. Import builds an HTML
' notice, shows it in the summary window and, only on "OK", calls Import_Static_TopLevel.
' ImportRow handles one row. It finds the resource by its code tag, and deletes it if the row is
' flagged for deletion. Otherwise it creates or updates the resource: it copies tag values into
' business object fields, resolves group, cost heading and nominal accounts, then calls Update.
' Delete and Update each retry through acc.exceptionHandler, and outcomes are tallied in the
' inherited Count_Delete and Count_Error.
Imports System.Windows.Forms

Public Class ImportSage200manLabour : Inherits ImportCommon

    Sub Import()
        ' Recorded on the inherited field before any dialog or import work happens.
        importType = zSage200importType.Sage200manLabour

        Dim Title As String = "Import Labour Register Items"
        Dim Message As String = ""

        ' The demo-company notice is placed first, so it heads the message above the target
        ' company line.
        If registration.IsUseingDemoCompany Then Message &= "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
        Message &= "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        Message &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe

        Message &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>" &
        "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"

        ' The replacement runs over the whole assembled message, so underscores in the company
        ' name or dev notes are converted too.
        Message = Message.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;") ' Convert underscore to non-breaking spaces so the list keeps as one column

        Dim Options As New zWindowManager.SummaryDisplayOptionsClass
        Options.HideCancelALLBut = True

        ' Any result other than "OK" ends Import without importing anything.
        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell(), True, Title, Message, Options) = "OK" Then
            Import_Static_TopLevel()
        End If

    End Sub

    ''' <summary>
    ''' No checks are made here, so every template passes.
    ''' </summary>
    Function validateTags() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the delete or write path finishes, even if errors were counted. Returns
    ''' False when ExitOnError is reached, a lookup validation fails, deletion is declined, or the
    ''' exception handler asks for a rethrow. Only the write path and ExitOnError call LineEnd.
    ''' </summary>
    Overrides Function ImportRow() As Boolean
        Dim ErrorText As String = "" : Dim CountInRow As Long = 0
        Dim td As zTag
        Dim res As Boolean = False

        Dim IsStartOfTD As Boolean = False
        Dim FoundNatc As Boolean = False
        Dim LastFoundORDstring As String = "" : Dim SAType As String = ""
        ' Tag IDs 8 and 9 hold the record code and its descriptive name in the template.
        Dim AcCodeTagID As Long = 8
        Dim AcNameTagID As Long = 9
        Dim RecordCode As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(AcCodeTagID), True, False)
        Dim codeTag As zTag = templateStructure.tagDefinitions.GetTagByID(AcCodeTagID)
        Dim RecordText As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(AcNameTagID), False, False) ' This is used as a descriptive name for teh user no requires an image check on import.

        ' DO some quick text length checks
        If Len(RecordCode) > codeTag.TextLength Then
            ' For example, a 12-character code against a TextLength of 10 produces this error.
            ' Whether the row stops depends on extractStopOnAndReportAnyErrors.
            ErrorText = "Code '" & RecordCode & "' cannot not be longer than " & codeTag.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(ErrorText, codeTag.TagID) Then GoTo ExitOnError
        End If

        setLastPos(ProcName & ":Find record " & RecordCode, "")
        windowManager.frmStatusUpdate("", "Importing record:" & RecordCode & " " & RecordText)

        Dim Labr As Sage.Manufacturing.BusinessObjects.Labour.LabourResource = Nothing
        ' A blank code, or a code that GetRecord cannot find, leaves Labr as Nothing. Further
        ' down, that means a new resource on import, or DELETE_CANNOT_FIND on delete.
        If RecordCode = "" Then
            ' DO NOTHING as this will create a new record
        ElseIf acc.curDB.manufacturing.labour.GetRecord(RecordCode, False) = False Then
        Else
            Labr = acc.curDB.manufacturing.labour.rec
            ' Labr keeps the reference taken on the previous line before the cache is soft-reset.
            acc.curDB.manufacturing.labour.ResetCacheSoft()
        End If

        If templateStructure.RowGetShouldDelete() Then
            ' =========== DELETE Row in sage
            setLastPos(ProcName & ":Delete record " & RecordCode, "")
            ' Declining the deletion returns False without calling LineEnd.
            If templateStructure.warnAboutDeletion(0) = False Then GoTo ExitNormaly

            If Not IsNothing(Labr) Then
                Try
                    SAType = "Sage.Manufacturing.BusinessObjects.Labour.LabourResource"
                    ' Registering the object first lets HandleException change its allowable
                    ' conditions before a retry.
                    acc.exceptionHandler.AddAllowables(Labr, SAType)

                    ' Delete is retried for as long as HandleException returns non-zero. Any other
                    ' outcome counts an error, writes a DELETE_NOTALLOWED message to the row and
                    ' leaves the loop.
                    Do
                        Try
                            Labr.Delete()
                            Count_Delete += 1
                            deleteRow.deletedRow(0, 0)
                            Exit Do
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim pReThrowException As Boolean = False
                            ' opportunity to try to resolve exception by changing allowable conditions
                            If acc.exceptionHandler.HandleException(Labr, SAType, "Delete Record", ex, ErrorText, pReThrowException, "") <> 0 Then
                                Continue Do
                            End If
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ErrorText, True)
                            ' A rethrow request abandons the row with res False.
                            If pReThrowException Then
                                res = False
                                GoTo ExitNormaly
                            End If
                            Exit Do
                        Catch ex As Exception
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                            Count_Error += 1
                            Exit Do
                        End Try
                    Loop
                Catch ex As Exception
                    Count_Error += 1
                    templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                End Try
            Else
                ' Reached when the code was blank or not found in Sage.
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If
            ' The delete path reports True whether or not the delete succeeded, since errors are
            ' already counted and written to the row.
            res = True
            GoTo ExitNormaly
        Else
            ' Only add if not exist.  New accounts now added via template definition and added.
            If Not IsNothing(Labr) Then
            Else
                ' Create new Labour resource
                IsStartOfTD = True
                ' IsStartOfTD marks a new record. It is passed to TagRowImportGet, and it is the
                ' only case in which default values are applied to unmapped tags.
                Labr = Sage.Manufacturing.BusinessObjects.Labour.Factories.LabourResourceFactory.Factory.CreateNew
            End If
        End If

        ' Both nominal accounts need code, cost centre and department together. The parts are
        ' gathered during the tag loop and resolved only after it.
        Dim MtNCCode As String : MtNCCode = ""
        Dim MtNDept As String : MtNDept = ""
        Dim MtNdept_db As String = ""
        Dim MtOCCode As String : MtOCCode = ""
        Dim MtODept As String : MtODept = ""
        Dim MtODept_db As String = ""

        setLastPos(ProcName & " : Initialisation Do Tags ", "")
        ' Tags with a spreadsheet column are either handled by ID (ProcessManuallyImport) or
        ' written straight into Labr.Fields by SQLName. Tags without a column get their default
        ' only on new records.
        For Each kvp As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            td = kvp.Value

            If runningOnDevMachine Then If td.STOPcode Then Debugger.Break()

            If td.ExcelColumnNo > 0 Then
                ' Read-only tags are never written back to Sage.
                If td.ReadOnlyValue = True Then GoTo NextTag
                setLastPos(ProcName & ":Get value record " & RecordCode, "")
                If runningOnDevMachine Then If td.STOPcode Then Debugger.Break()

                Dim tdValue As Object = templateStructure.TagRowImportGet(kvp.Value, IsStartOfTD, False, True, False, True)
                Dim SetValue As Boolean = False

                If td.ProcessManuallyImport Then
                    setLastPos(ProcName & ":Get value record " & RecordCode & " " & td.PostransName & " = " & td.SQLName, "X")
                    If runningOnDevMachine Then If td.STOPcode Then Debugger.Break()
                    SetValue = False

                    ' Group and cost heading lookups that fail only set ErrorText. It is acted on
                    ' by extractStopOnAndReportAnyErrors at the end of this tag.
                    Select Case kvp.Value.TagID
                        Case 11 'RESOUCE GROUP
                            If acc.curDB.manufacturing.labourGroup.GetRecord(CStr(tdValue), False) Then
                                Labr.LabourResourceGroup = acc.curDB.manufacturing.labourGroup.rec
                                acc.curDB.manufacturing.labourGroup.ResetCacheSoft()
                            Else
                                ErrorText = "Invalid Labour Group '" & tdValue & "'"
                            End If

                        Case 22 'Cost Heading
                            If acc.curDB.manufacturing.costHeading.GetRecord(CStr(tdValue), False) Then
                                Labr.CostHeading = acc.curDB.manufacturing.costHeading.costHeading
                                acc.curDB.manufacturing.costHeading.ResetCacheSoft()
                            Else
                                ErrorText = "Invalid Cost Heading '" & tdValue & "'"
                            End If

                        Case 13 'Nominal Account
                            MtNCCode = CStr(tdValue)
                        Case 16 'Nominal Cost Centre
                            MtNDept = CStr(tdValue)
                        Case 19 'Nominal Department
                            MtNdept_db = CStr(tdValue)

                        Case 14 'Overhead Nominal Account
                            MtOCCode = CStr(tdValue)
                        Case 17 'Overhead Cost Centre
                            MtODept = CStr(tdValue)
                        Case 20 'Overhead Department
                            MtODept_db = CStr(tdValue)
                        ' Other manually processed tags are read but not applied.
                        Case Else

                    End Select

                Else
                    ' Prepares the error message used for automatic tags before their value is
                    ' validated and written.
                    setAutoImportErrorMessage(kvp.Value)

                    Select Case kvp.Value.TagID
                    Case Else

                    End Select

                    If td.ConID > 0 Then
                        ' A failed lookup validation abandons the row with res False and without
                        ' LineEnd.
                        If Not accLookup.validate(kvp.Value) Then GoTo ExitNormaly
                    End If

                    SetValue = True

                End If

                If SetValue Then
                    LastErrorPosition2 = "Setting PostTrans tag '" & td.PostransName & "' which is defined as Sage 200 fieldname '" & td.SQLName & "' = " & tdValue
                    ' Fields is indexed by the tag's SQLName. A tag whose SQLName is not a field
                    ' of the resource fails here.
                    Labr.Fields(td.SQLName).Value = tdValue

                    CountInRow += 1
                End If

                If templateStructure.extractStopOnAndReportAnyErrors(ErrorText, td.TagID) Then GoTo ExitOnError
            Else
                ' If there's no spreadsheet column set to the tag check if it has got a default value
                If IsStartOfTD Then
                Else
                    GoTo NextTag
                End If
                If td.DefaultValue <> "" Then
                    setLastPos(ProcName & " : Set default value " & RecordCode & " " & td.PostransName & " = " & td.DefaultValue, "X")
                    Labr.Fields(td.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(kvp.Value)
                Else
                    GoTo NextTag
                End If
            End If
NextTag:
            td = Nothing
        Next

        ' ===========GL Enter - validate GL Account
        Dim dbalt As Long = 0
        ' The main nominal account is changed only when a code was supplied. validateWithCcDep
        ' fills dbalt with the account's key. The key is compared with the current account, and
        ' the account is replaced only when they differ. Validation errors are reported against
        ' tag 48.
        If MtNCCode <> "" Then
            If acc.curDB.gl.validateWithCcDep(MtNCCode, MtNDept, MtNdept_db,
                                                dbalt, ErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") = False Then
                templateStructure.extractStopOnAndReportAnyErrors(ErrorText & "  In tag MtNom", 48)
                GoTo ExitOnError
            End If
            If CType(dbalt, Global.Sage.Common.Data.DbKey) <> Labr.NominalAccount.NLNominalAccount Then
                Labr.NominalAccount = acc.curDB.gl.getObjmanNominalAccount(MtNCCode, MtNDept, MtNdept_db)
            End If
        End If
        ' dbalt is reused; this validation overwrites the key left by the main nominal check.
        If MtOCCode <> "" Then
            If acc.curDB.gl.validateWithCcDep(MtOCCode, MtODept, MtODept_db,
                                           dbalt, ErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") = False Then
                templateStructure.extractStopOnAndReportAnyErrors(ErrorText & "  In tag MtOvr", 48)
                GoTo ExitOnError
            End If
            If CType(dbalt, Global.Sage.Common.Data.DbKey) <> Labr.OverheadNominalAccount.NLNominalAccount Then
                Labr.OverheadNominalAccount = acc.curDB.gl.getObjmanNominalAccount(MtOCCode, MtODept, MtODept_db)
            End If
        End If

        ' Called after every tag is processed and before the business object is written.
        templateStructure.RowImportEndProcess()

        setLastPos(ProcName & " : End of process", "X")

        '============ Write to Sage Labour business object
        Dim SAOp
        ' SAOp labels the operation passed to HandleException.
        If IsStartOfTD Then
            SAOp = "Add Labour rec " & RecordCode
        Else
            SAOp = "Update Labour rec " & RecordCode
        End If

        Dim CustObjType2 As String = "Sage.Manufacturing.BusinessObjects.Labour.LabourResource"
        acc.exceptionHandler.AddAllowables(Labr, CustObjType2)

        ' Update follows the same retry pattern as Delete. A non-Sage exception stores its message
        ' in ErrorText and leaves the loop.
        Do
            Try
                Labr.Update()
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim pReThrowException As Boolean = False
                ' opportunity to try to resolve exception by changing allowable conditions
                If acc.exceptionHandler.HandleException(Labr, CustObjType2, SAOp, ex,
                                                               ErrorText, pReThrowException, "") <> 0 Then
                    Continue Do
                End If
                If pReThrowException Then
                    res = False
                    GoTo ExitNormaly
                End If

            Catch ex As Exception
                ErrorText = "The " & TableName & " could not be written. " & ex.Message
            End Try
            Exit Do
        Loop

        ' res is True even when a non-Sage exception set ErrorText. That text is passed on to
        ' LineEnd below.
        res = True
ExitOnError:
        ' Reached both after a successful write and on ExitOnError, with the accumulated error
        ' text and whether the record was new.
        LineEnd(ErrorText, IsStartOfTD)

ExitNormaly:
        Return res
    End Function
End Class
