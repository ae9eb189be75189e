''' <summary>
''' Imports customer contacts one spreadsheet row at a time. Import sets the import type and hands
''' control to the inherited Import_Static_TopLevel, and ImportRow overrides the per-row step. The
''' contact and address helper fields live for the whole import: validateTags checks the template
''' through both, and ImportRow clears their caches at the start of each row. ImportRow finds the
''' customer by account code and the contact by the key in tag 17. It then either removes that
''' contact or passes the contact tags to the helper. The final save goes through the helper's
''' SLImportProcessCustomer and runs only when RowCRCCheck(1) is True.
''' </summary>
Public Class ImportSage200custCont
    Inherits ImportCommon

    ''' <summary>
    ''' Receives contact values through ImportSetFieldValues and performs the save through
    ''' SLImportProcessCustomer.
    ''' </summary>
    Dim contact As New SageLine200CustSuppContact
    Dim address As New SageLine200custSuppAddress

    Public Sub Import()
        'Set the type of data we are importing e.g. Sage50ImportType.CustomerSupplierTradingAccountDetails or OrderbookImportType.BuyLines etc...
        importType = zSage200importType.Sage200custCont
        'Call the import function.
        Import_Static_TopLevel()
    End Sub

    Public Function validateTags() As Boolean
        ' The result is True only when all three checks pass: the contact tags, the role column
        ' headings and the address tags. Once it is False, the later comparisons cannot set it
        ' back to True.
        validateTags = True
        If validateTags <> contact.validateTagsCustomerContact() Then
            validateTags = False
        End If
        If contact.Role_readRoleColumnHeadings = False Then
            validateTags = False
        End If
        If validateTags <> address.validateTags Then
            validateTags = False
        End If
    End Function

    Public Overrides Function ImportRow() As Boolean
        'Get one row of data from the template or the results.xls file and save it.
        Dim ID As Long = 0
        Dim errorString As String = ""
        Dim ok As Boolean = False
        Dim NewRecord As Boolean = False
        Dim EOF As Boolean = False
        Dim SDBName As String = ""
        Dim LAstErrorExtra As String = ""

        ' Both helpers are cleared before any value of this row is read.
        contact.ResetAllCache(False)
        address.ResetAllCache()

        'Get key field here always
        Dim accountID As Long = 0
        ' Tag 17 carries the contact key, and a value of 0 means no existing contact is searched
        ' for.
        accountID = ConvertStringToDouble(templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(17), True, False))
        Dim tagString As zTag = templateStructure.tagDefinitions.GetTagByID(16)
        Dim accountCodeString As String = templateStructure.TagRowImportGetString(tagString, True, True)
        ' For example, with a TextLength of 10 an eleven-character code fails, and the
        ' stop-on-error setting decides whether the row continues.
        If Len(accountCodeString) > tagString.TextLength Then
            errorString = "Customer Code cannot not be longer than " & CStr(tagString.TextLength)
            If templateStructure.extractStopOnAndReportAnyErrors(errorString, tagString.TagID) Then GoTo LineEnd
        End If
        Dim accountCode As String = accountCodeString
        'Get parent
        Call setLastPos(ProcName & ":Find record " & accountCode)
        Call windowManager.frmStatusUpdate("", "Importing customer contact:" & accountCodeString & " " & CStr(accountID))

        Dim Trader As Sage.Accounting.SalesLedger.Customer
        Dim obj As Sage.Accounting.SalesLedger.CustomerContact = Nothing
        ' A missing customer reports against tag 16 and ends the row with ok False, skipping
        ' LineEnd.
        If acc.curDB.customer.validate(accountCodeString, errorString, SageLine200Customer.custFilters.none) = True Then
            Trader = acc.curDB.customer.getObjByCode(accountCodeString)
            ' The key is converted to a DbKey and compared with each contact of the customer; if
            ' nothing matches, obj stays Nothing.
            If accountID <> 0 Then
                For Each contactItem As Sage.Accounting.SalesLedger.CustomerContact In Trader.Contacts
                    If CType(accountID, Sage.Common.Data.DbKey) = contactItem.SLCustomerContactDbKey Then
                        obj = contactItem
                        Exit For
                    End If
                Next
            End If
        Else
            errorString = "Cannot find contact parent account '" & accountCodeString & "'"
            Call templateStructure.extractStopOnAndReportAnyErrors(errorString, 16)
            GoTo SingleExitPoint
        End If

        Dim CTag As zTag
        Dim fieldData As Object
        Dim validateResult As Boolean

        'now do for every column. This will save the tags for each column but that is ok.

        If templateStructure.RowGetShouldDelete() Then
            Call setLastPos(ProcName & ":Delete record " & accountCode)
            ' If the deletion warning is declined, the row returns not ok and nothing is removed.
            If Not templateStructure.warnAboutDeletion(0) Then GoTo SingleExitPoint
            If Not IsNothing(obj) Then
                Try
                    ' The default contact cannot be removed and is counted as an error instead.
                    If obj.IsDefaultContact Then
                        Count_Error += 1
                        Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:Default Contact, assign another contact first", True)
                    Else
                        LAstErrorExtra = "Sage.Accounting.SalesLedger.Customer"
                        'Add a specfic errormessage so we can analyse it easily.
                        acc.exceptionHandler.AddAllowables(Trader, LAstErrorExtra)
' The contact is removed through its customer: it leaves the Contacts collection, IsDirty is
' forced and the customer is saved. A nonzero HandleException return jumps back here and repeats
' all three steps.
RetryDelete:
                        Try
                            Trader.Contacts.Remove(obj)
                            Trader.IsDirty = True
                            Trader.Update()
                            Count_Delete += 1
                            Call deleteRow.deletedRow(0, 0)
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim hasBeenFixed As Boolean = False
                            If acc.exceptionHandler.HandleException(Trader, LAstErrorExtra, "Delete Contact", ex, errorString, hasBeenFixed, "") <> 0 Then GoTo RetryDelete
                            Count_Error += 1
                            Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & errorString, True)
                            ' If hasBeenFixed is set but the handler returned 0, the row ends with
                            ' ok False.
                            If hasBeenFixed Then
                                ok = False
                                GoTo SingleExitPoint
                            End If
                        Catch ex As Exception
                            Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                            Count_Error += 1
                        End Try
                    End If
                Catch ex As Exception
                    Count_Error += 1
                    Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                End Try
            Else
                Count_Error += 1
                Call templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If

            ' Every other delete outcome ends here with ok True, and failures show only in tag 1
            ' and Count_Error.
            ok = True
            GoTo SingleExitPoint
        End If
        Call setLastPos(ProcName & " : Initialisation Do Tags ")

        For Each tagKeyPair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            CTag = tagKeyPair.Value
            If runningOnDevMachine Then If CTag.STOPcode Then Stop

            If CTag.ExcelColumnNo > 0 Then
                If Not CTag.ReadOnlyValue Then
                    Call setLastPos(ProcName & ":Get value record " & accountCode)

                    If runningOnDevMachine Then If CTag.STOPcode Then Stop

                    fieldData = templateStructure.TagRowImportGet(tagKeyPair.Value, NewRecord, False, True, False, True)

                    validateResult = False

                    If CTag.ProcessManuallyImport Then

                        'then the contact. this is complex as there may be row(s) that have changed the contact
                        Call setLastPos(ProcName & ":Get value record " & accountCode & " " & CTag.PostransName & " = " & CTag.SQLName, "X")

                        If runningOnDevMachine Then If CTag.STOPcode Then Stop
                        validateResult = False
                        Select Case tagKeyPair.Value.TagID
                            Case Else
                                ' Only tag IDs 24 to 94 are handled; for example, 24 and 94 are
                                ' passed on, while 23 and 95 are ignored. Because validateResult
                                ' stays False, these values go to the contact helper and never to
                                ' the customer's Fields.
                                If (CTag.TagID > 23) And (CTag.TagID < 95) Then
                                    ' Values are handed over only when RowCRCCheck(1) returns
                                    ' True; otherwise this row's manual contact fields are not
                                    ' applied.
                                    If templateStructure.RowCRCCheck(1) Then
                                        'set these values now......if the CRC indicates that the 2 contacts are diff
                                        contact.ImportSetFieldValues(tagKeyPair.Value.TagID, fieldData, errorString)
                                        validateResult = False
                                    End If
                                End If

                        End Select

                    Else
                        'Here we add which values to which fields
                        setAutoImportErrorMessage(tagKeyPair.Value)
                        'Auto import
                        If CTag.ConID > 0 Then
                            ' A lookup tag that fails validation abandons the row with ok False
                            ' before any save.
                            If accLookup.validate(tagKeyPair.Value) = False Then GoTo SingleExitPoint
                        End If
                        validateResult = True
                    End If

                    If validateResult = True Then
                        LastErrorPosition2 = "Setting PostTrans tag '" & CTag.PostransName & "' which is defined as Sage 200 fieldname '" & CTag.SQLName & "' = " & fieldData

                        ' Auto-imported tags are written onto the customer record by SQLName, not
                        ' onto the contact.
                        Trader.Fields(CTag.SQLName).Value = fieldData
                        ID = ID + 1
                    End If

                    ' This check runs after every column tag, so an error reported by the contact
                    ' helper can stop the row before the save.
                    If (templateStructure.extractStopOnAndReportAnyErrors(errorString, CTag.TagID)) Then GoTo LineEnd
                End If
            Else
                'now set any default values that need to be set
                If NewRecord Then
                    If CTag.DefaultValue <> "" Then
                        'get teh name of the tag...will align with the properts of the customer object
                        Call setLastPos(ProcName & " : Set default value " & accountCode & " " & CTag.PostransName & " = " & CTag.DefaultValue, "X")
                        Trader.Fields(CTag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(tagKeyPair.Value)
                    End If
                End If

            End If
            CTag = Nothing
        Next

        templateStructure.RowImportEndProcess()

        ' Now try to save it
        Call setLastPos(ProcName & " : End of process", "X")

        Dim processFailed As Boolean = False
        ' The same RowCRCCheck(1) gate controls the save: when it is False, the helper is not
        ' called and the row still ends ok. When the helper reports processFailed, the row ends
        ' with ok False and skips LineEnd.
        If templateStructure.RowCRCCheck(1) Then
            contact.SLImportProcessCustomer(accountCodeString, accountID, Trader, errorString, processFailed, LastRowEOFChanged, False, False)
            If processFailed Then
                ok = False
                GoTo SingleExitPoint
            End If
        End If
        ok = True

LineEnd:
        Call LineEnd(errorString, NewRecord)
SingleExitPoint:
        Return ok
    End Function

End Class
