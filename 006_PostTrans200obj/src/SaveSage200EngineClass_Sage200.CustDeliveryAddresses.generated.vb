''' <summary>
''' Imports customer delivery addresses one spreadsheet row at a time. Import sets the import type
''' and hands control to the inherited Import_Static_TopLevel, and ImportRow overrides the per-row
''' step. ImportRow finds the parent customer from the account code in tag 8 and looks up an
''' existing address by the key in tag 35. It then either deletes that address or fills a new or
''' existing one tag by tag before saving it. Tags flagged for manual processing are mapped by tag
''' ID to address properties, and all other column tags are written by field name. Accounting
''' exceptions go to the shared exception handler, whose nonzero return makes the code retry the
''' same call.
''' </summary>
Public Class ImportSage200custDel
    Inherits ImportCommon

    Public Sub Import()
        'Set the type of data we are importing e.g. Sage50ImportType.CustomerSupplierTradingAccountDetails or OrderbookImportType.BuyLines etc...
        importType = zSage200importType.Sage200custDel
        'Call the import function.
        Import_Static_TopLevel()
    End Sub

    Public Function validateTags() As Boolean
        ' Returns True without checking any tags, so tag validation never blocks this import.
        validateTags = True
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


        'Get key field here always
        Dim accountID As Long = 0
        accountID = ConvertStringToDouble(templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(17), True, False))
        Dim tagString As zTag = templateStructure.tagDefinitions.GetTagByID(8)
        Dim tagID As zTag = templateStructure.tagDefinitions.GetTagByID(35)
        Dim accountCodeString As String = templateStructure.TagRowImportGetString(tagString, True, True)
        ' Val turns a blank or non-numeric key into 0, so no existing address is looked up and the
        ' row creates a new one.
        Dim Address36 As Double = Val(templateStructure.TagRowImportGetString(tagID, True, False))
        ' For example, with a TextLength of 8 a nine-character code fails here, and
        ' extractStopOnAndReportAnyErrors decides whether the row stops.
        If Len(accountCodeString) > tagString.TextLength Then
            errorString = "Customer Code cannot not be longer than " & CStr(tagString.TextLength)
            If templateStructure.extractStopOnAndReportAnyErrors(errorString, tagString.TagID) Then GoTo LineEnd
        End If
        Dim accountCode As String = accountCodeString
        'Get parent
        Call setLastPos(ProcName & ":Find record " & accountCode)
        Call windowManager.frmStatusUpdate("", "Importing customer Address:" & accountCodeString & " " & CStr(Address36))

        Dim Trader As Sage.Accounting.SalesLedger.Customer
        ' An address needs an existing parent customer; if validation fails, the row is reported
        ' and returns ok False without going through LineEnd.
        If acc.curDB.customer.validate(accountCodeString, errorString, SageLine200Customer.custFilters.none) Then
            Trader = acc.curDB.customer.getObjByCode(accountCodeString)
        Else
            errorString = "Cannot find Address parent account '" & accountCodeString & "'"
            Call templateStructure.extractStopOnAndReportAnyErrors(errorString, tagString.TagID)
            GoTo SingleExitPoint
        End If

        Dim obj As Sage.Accounting.SOP.CustDeliveryAddress = Nothing
        ' Only a positive key triggers a lookup, which filters the address collection on its key
        ' field and takes the first match; otherwise obj stays Nothing.
        If Address36 > 0 Then
            Dim objColl As New Sage.Accounting.SOP.CustDeliveryAddresses
            objColl.Query.Filters.Add(New Sage.ObjectStore.Filter("CustDeliveryAddress", Address36))
            objColl.Find()
            obj = objColl.First
        End If
        Dim CTag As zTag
        Dim fieldData As Object
        Dim validateResult As Boolean

        'now do for every column. This will save the tags for each column but that is ok.

        If templateStructure.RowGetShouldDelete() Then
            ' In the delete path no fields are read, and the method returns before the tag loop.
            Call setLastPos(ProcName & ":Delete record " & accountCode)
            ' If the deletion warning is declined, the row is left untouched and returns not ok.
            If Not templateStructure.warnAboutDeletion(0) Then GoTo SingleExitPoint
            If Not IsNothing(obj) Then
                Try
                    ' The default delivery address is refused and counted as an error; another
                    ' address must be made the default first.
                    If obj.ThisIsDefaultAddress Then
                        Count_Error += 1
                        Call templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:Default Delivery address, assign another address first", True)
                    Else

                        'can only delete address here
                        LAstErrorExtra = "Sage.Accounting.SalesLedger.CustomerDel"

                        'Add a specfic errormessage so we can analyse it easily.
                        acc.exceptionHandler.AddAllowables(Trader, LAstErrorExtra)
' After the handler registers this error context, a nonzero HandleException return jumps back here
' and repeats obj.Delete until the handler returns 0.
RetryDelete:
                        Try
                            obj.Delete()
                            Count_Delete += 1
                            Call deleteRow.deletedRow(0, 0)
                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim hasBeenFixed As Boolean = False
                            If acc.exceptionHandler.HandleException(Trader, LAstErrorExtra, "Delete address", ex, errorString, hasBeenFixed, "") <> 0 Then GoTo RetryDelete
                            ' When the handler gives up, the failure text goes into row tag 1 with
                            ' the DELETE_NOTALLOWED prefix.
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

            ' Every other delete outcome, failures included, ends here with ok True; failures show
            ' only through tag 1 and Count_Error.
            ok = True
            GoTo SingleExitPoint
        End If
        ' An existing address is updated in place. Otherwise a new object is created, and
        ' NewRecord turns on default values and the key write-back after saving.
        If Not IsNothing(obj) Then
        Else
            NewRecord = True
            obj = New Sage.Accounting.SOP.CustDeliveryAddress
        End If

        Call setLastPos(ProcName & " : Initialisation Do Tags ")

        ' Column tags that are not read-only are read and applied. Tags without a spreadsheet
        ' column only supply default values, and only to new records.
        For Each tagKeyPair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            CTag = tagKeyPair.Value
            ' Breaks into the debugger on tags marked STOPcode, and only on a dev machine.
            If runningOnDevMachine Then If CTag.STOPcode Then Stop

            If CTag.ExcelColumnNo > 0 Then
                If Not CTag.ReadOnlyValue Then
                    Call setLastPos(ProcName & ":Get value record " & accountCode)

                    If runningOnDevMachine Then If CTag.STOPcode Then Stop

                    fieldData = templateStructure.TagRowImportGet(tagKeyPair.Value, NewRecord, False, True, False, True)

                    validateResult = False

                    ' Manual tags leave validateResult False, so only the Select Case below
                    ' applies them, never the generic Fields assignment.
                    If CTag.ProcessManuallyImport Then

                        Call setLastPos(ProcName & ":Get value record " & accountCode & " " & CTag.PostransName & " = " & CTag.SQLName, "X")

                        If runningOnDevMachine Then If CTag.STOPcode Then Stop
                        validateResult = False
                        Select Case tagKeyPair.Value.TagID
                            Case 8
                                'dont need to set the customer as only the first one is to create the address
                                'as there is only one customer for each address. 
                                If NewRecord Then
                                    ' A new address is tied to the customer found from the account
                                    ' code.
                                    obj.Customer = Trader
                                Else
                                    'just check that it is the same customer and if not change it to the one that is importing
                                    If obj.CustomerDbKey <> Trader.SLCustomerAccount Then
                                        obj.Customer = Trader
                                    End If
                                End If
                            Case 22
                                obj.PostCode = fieldData
                            Case 24
                                ' A country is looked up only when segmented addresses are
                                ' enabled, while a blank value always falls back to the default
                                ' country. A failed lookup leaves errorString set for the check
                                ' after the Select.
                                If fieldData <> "" Then
                                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                                        Dim DeliveryID As String = ""
                                        Dim validateCodeOut As String = ""
                                        If acc.curDB.lookup.countryCode.validateByIdOrName(CStr(fieldData), errorString, DeliveryID, validateCodeOut) Then
                                            obj.CountryCode = acc.curDB.lookup.countryCode.getObjByCode(DeliveryID)
                                        End If
                                    End If
                                Else
                                    obj.CountryCode = acc.curDB.lookup.countryCode.getObjByCode(acc.curDB.sysSettings.DefaultCountryCode)
                                End If

                            Case 25
                                If fieldData = "" Then
                                    ' A blank tax code takes the customer default tax code. An
                                    ' invalid code keeps the current value and leaves an error in
                                    ' errorString.
                                    obj.TaxCode = acc.curDB.vat.getObjByCode(acc.curDB.customer.defaults.SLDefaultTaxCode)
                                Else
                                    If acc.curDB.vat.validate(CStr(fieldData), errorString) Then
                                        obj.TaxCode = acc.curDB.vat.getObjByCode(CStr(fieldData))
                                    End If
                                End If

                            Case 30
                                ' Only the first character counts: "Yes" or "True" set the default
                                ' flag, while "No", "False" or a blank clear it.
                                If Left(fieldData, 1) = "Y" Or Left(fieldData, 1) = "T" Then
                                    If obj.ThisIsDefaultAddress = False Then
                                        obj.ThisIsDefaultAddress = True
                                    End If
                                Else
                                    If obj.ThisIsDefaultAddress = True Then
                                        obj.ThisIsDefaultAddress = False
                                    End If
                                End If
                        End Select

                    Else
                        'Here we add which values to which fields
                        setAutoImportErrorMessage(tagKeyPair.Value)
                        'Auto import
                        If CTag.ConID > 0 Then
                            ' A lookup tag (ConID above 0) that fails validation abandons the row
                            ' with ok False and no save.
                            If accLookup.validate(tagKeyPair.Value) = False Then GoTo SingleExitPoint
                        End If
                        validateResult = True

                    End If

                    If validateResult = True Then
                        LastErrorPosition2 = "Setting PostTrans tag '" & CTag.PostransName & "' which is defined as Sage 200 fieldname '" & CTag.SQLName & "' = " & fieldData

                        ' Auto-imported values are written by the tag's SQLName through the
                        ' object's Fields collection.
                        obj.Fields(CTag.SQLName).Value = fieldData
                        ID = ID + 1
                    End If

                    ' This check runs after every column tag, so an error from a mapping or lookup
                    ' can stop the row before the save.
                    If (templateStructure.extractStopOnAndReportAnyErrors(errorString, CTag.TagID)) Then GoTo LineEnd
                End If
            Else
                'now set any default values that need to be set
                If NewRecord Then
                    If CTag.DefaultValue <> "" Then
                        'get teh name of the tag...will align with the properts of the customer object
                        Call setLastPos(ProcName & " : Set default value " & accountCode & " " & CTag.PostransName & " = " & CTag.DefaultValue, "X")
                        obj.Fields(CTag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(tagKeyPair.Value)
                    End If
                End If
            End If
            CTag = Nothing
        Next

        templateStructure.RowImportEndProcess()

        ' Now try to save it
        Call setLastPos(ProcName & " : End of process", "X")

        Dim CallerFunction As Object
        If NewRecord Then
            CallerFunction = "Add Customer " & accountCode

        Else
            CallerFunction = "Update Customer " & accountCode

        End If

' A nonzero HandleException return means the handler changed something, so Update is attempted
' again.
Retry:
        Try
            obj.Update()

            If NewRecord Then
                ' The new key is written into the tag 35 cell, so re-importing the row finds this
                ' address by the lookup above and updates it instead of adding another.
                templateStructure.RowCurrent_SetCellValueByTagID(35, CLng(obj.CustDeliveryAddress))
            End If
            ok = True
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            'and the exceptionHandler go and fix the problem for us.
            'this only makes changes if the error is recognised by the exceception handler.
            'and the fix is added.
            'Otherwise the bus have to look after it.
            Dim hasBeenFixed As Boolean = False
            If acc.exceptionHandler.HandleException(Trader, LAstErrorExtra, CStr(CallerFunction), ex, errorString, hasBeenFixed, "") <> 0 Then GoTo Retry
            ' A handler fix that still returns 0 ends the row with ok False and skips LineEnd.
            If hasBeenFixed Then
                ok = False
                GoTo SingleExitPoint
            End If
        Catch ex As Exception
            ' Any other exception becomes a message that LineEnd reports.
            errorString = "The " & TableName & " could not be written. " & ex.Message
        End Try
        ok = True

' Both a save attempt and an early stop-on-error jump arrive here with errorString and NewRecord,
' while SingleExitPoint bypasses LineEnd.
LineEnd:
        Call LineEnd(errorString, NewRecord)
SingleExitPoint:
        Return ok
    End Function

End Class
