Imports Sage.ObjectStore
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.SalesLedger
Imports VB = Microsoft.VisualBasic

''' <summary>
''' This class imports supplier contacts. Each row finds its supplier by code and its contact by ID,
''' then deletes that contact or applies the row's tags.
''' </summary>
Public Class ImportSage200suppCont
    Inherits ImportCommon
    Private contact As New SageLine200CustSuppContact
    Private address As New SageLine200custSuppAddress                                        ' Uses tags from the address object

    Public Sub Import()
        importType = zSage200importType.Sage200suppCont
        Me.Import_Static_TopLevel()
        Return
    End Sub

    ''' <summary>
    ''' Every check runs even after one fails, so all tag problems are reported together. The result
    ''' is False if any check fails.
    ''' </summary>
    Function validateTags() As Boolean
        Dim a_OK As Boolean = True
        If a_OK <> contact.validateTagsCustomerContact() Then a_OK = False
        If Not contact.Role_readRoleColumnHeadings() Then a_OK = False
        If a_OK <> address.validateTags() Then a_OK = False                                 ' Uses tags from address
        Return a_OK
    End Function

    Public Overrides Function ImportRow() As Boolean
        'Prepare the "Sage200 line" to be imported from the excel spreadsheet
        'This is read from the current row in the incoming spreadsheet  
        'The errors relating to this row are added to the excel spreadsheet into the output error column.

        Dim Count_Import As Long = 0                       ' No of new lines imported i.e. created
        Dim e As String = ""                               ' Text description of the last error that occurred whilst processing 1 row
        ImportRow = False
        Dim tagIsNew As Boolean = False
        Dim entityName As String = ""
        Dim tagKVP As KeyValuePair(Of Long, zTag)
        Dim tag As zTag
        Dim value As Object
        Dim doImport As Boolean
        Dim tagID As Long

        ' Both caches are cleared at the start of each row, before any tag is read.
        contact.ResetAllCache(False)
        address.ResetAllCache()

        ' The contact ID comes from tag 17. CLng rounds any fraction to the nearest whole number,
        ' with ties to even (2.5 gives 2). Zero skips the contact search.
        Dim Sage200ContID As Long = CLng(Globals.ConvertStringToDouble(templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(17), True, False)))

        '************* get the fields which are needed for the program to operate *************
        Dim tagTrContact As zTag = templateStructure.tagDefinitions.GetTagByID(16)
        ' The supplier code from tag 16 is only length-checked. When the check does not stop the
        ' row it carries on with the long value.
        Dim sCont As String = templateStructure.TagRowImportGetString(tagTrContact, True, True)
        ' Get the Account No and validate it for length (its mandatory as ACC NO is primary key)
        If VB.Len(sCont) > tagTrContact.TextLength Then
            e = "Supplier code cannot not be longer than " & tagTrContact.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(e, tagTrContact.TagID) Then GoTo Out1
        End If

        Globals.setLastPos(ProcName & ":Find record " & sCont, "")
        Globals.windowManager.frmStatusUpdate("", "Importing supplier contact:" & sCont & " " & Sage200ContID)

        ' Does the trader exist (its mandatory as ACC NO is primary key)
        Dim bo_Trader As Sage.Accounting.PurchaseLedger.Supplier
        Dim bo_Contact As Sage.Accounting.PurchaseLedger.SupplierContact = Nothing

        ' The supplier must already exist. Otherwise the error is reported against tag 16 and the
        ' row exits with ImportRow False whatever that call returns.
        If acc.curDB.supplier.validate(sCont, e) Then
            bo_Trader = acc.curDB.supplier.getObjByCode(sCont)
            If Sage200ContID <> 0 Then
                For Each cont As Sage.Accounting.PurchaseLedger.SupplierContact In bo_Trader.Contacts
                    ' Contacts are matched by DbKey only among this supplier's contacts. An ID
                    ' from another supplier, or 0, leaves bo_Contact Nothing.
                    If CType(Sage200ContID, Sage.Common.Data.DbKey) = cont.PLSupplierContactDbKey Then
                        bo_Contact = cont
                        Exit For
                    End If
                Next
            End If
        Else
            e = "Cannot find contact parent account '" & sCont & "'"
            templateStructure.extractStopOnAndReportAnyErrors(e, 16)
            Exit Function
        End If

        ' Find the relevant line & delete it.
        '*************************************
        If templateStructure.RowGetShouldDelete() Then
            Globals.setLastPos(ProcName & ":Delete record " & sCont, "")

            ' Declining the deletion warning leaves the row with ImportRow False.
            If templateStructure.warnAboutDeletion(0) Then

                If Not IsNothing(bo_Contact) Then
                    Try
                        ' The default contact is refused before any removal. Exit Try skips the
                        ' delete loop, and the row still returns True.
                        If bo_Contact.IsDefaultContact Then
                            Count_Error = Count_Error + 1
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:Default Contact, assign another contact first", True)
                            Exit Try
                        End If

                        entityName = "Sage.Accounting.PurchaseLedger.Supplier"
                        acc.exceptionHandler.AddAllowables(bo_Trader, entityName)
                        While True                      'used to repeatedly provide this catch block in the event of more than 1 exception
                            Try
                                ' The contact is removed through its supplier, so the supplier is
                                ' marked dirty and updated to save the removal.
                                bo_Trader.Contacts.Remove(bo_Contact)
                                bo_Trader.IsDirty = True
                                bo_Trader.Update()
                                Count_Delete = Count_Delete + 1
                                deleteRow.deletedRow(0, 0)
                                Exit While
                            Catch ex2 As Sage.Accounting.Exceptions.SageAccountingException
                                Dim autoRetry As Boolean = False
                                ' A non-zero handler response repeats the removal. Otherwise the
                                ' handler's message in e is written to the row.
                                Dim response As zsage200exceptionHandler.exceptionQresponse = acc.exceptionHandler.HandleException(bo_Trader, entityName, "Delete Contact", ex2, e, autoRetry, "")
                                If response Then                       ' handler returned true
                                    Continue While
                                End If
                                Count_Error = Count_Error + 1                      ' increment our counter used at the bottom of the form 
                                templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & e, True)
                                ' With autoRetry set the error is recorded first, then the row
                                ' exits with ImportRow False.
                                If autoRetry Then
                                    ImportRow = False
                                    Exit Function
                                End If
                                Exit While                                        'Any more errors ? No do  get out
                            Catch ex As Exception                           ' Any other exception condertion 
                                templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                                Count_Error = Count_Error + 1                               ' Increment our counter used at the bottom of the form 
                                Exit While
                            End Try
                        End While

                    Catch ex As Exception
                        Count_Error = Count_Error + 1
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                    End Try
                Else
                    ' Delete was requested but no contact matched the ID on this supplier, or the
                    ' ID was 0.
                    Count_Error = Count_Error + 1
                    templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
                End If
            Else
                ' User chooses to stop the delete
                Exit Function
            End If
            ' Finished Deleting We dont want to do anything else on this row
            Return (True)
        End If

        ' ******* Initialisation of all the tag variables ********
        ' ****** initial processing of sage line **********
        Globals.setLastPos(ProcName & " : Initialisation Do Tags ", "")
        'Step through the tagDefinition collection
        'of tags and process data in all the tags in line with their properties

        For Each tagKVP In templateStructure.tagDefinitions.tagList
            tag = tagKVP.Value
            ' This stops only on a development machine and only for tags flagged in the template.
            If runningOnDevMachine Then                    ' STOP CODE set in the template tag definitions
                If tag.STOPcode Then Stop
            End If
            ' Check that the tag has an excel column number linked to it 
            If tag.ExcelColumnNo > 0 Then
                ' Check if the tag is for "Readonly" purposes.
                If Not tag.ReadOnlyValue Then
                    Globals.setLastPos(ProcName & ":Get value record " & sCont, "")
                    If runningOnDevMachine Then                    ' STOP CODE set in the template tag definitions
                        If tag.STOPcode Then Stop
                    End If
                    value = templateStructure.TagRowImportGet(tagKVP.Value, tagIsNew, False, True, False, True)
                    doImport = False

                    If tag.ProcessManuallyImport Then
                        Globals.setLastPos(ProcName & ":Get value record " & sCont & " " &
                                            tag.PostransName & " = " & tag.SQLName, "X")
                        If runningOnDevMachine Then                    ' STOP CODE set in the template tag definitions
                            If tag.STOPcode Then Stop
                        End If
                        doImport = False
                        tagID = tagKVP.Value.TagID
                        ' Manually handled tags with IDs 24 to 94 go to the contact object, and
                        ' only when RowCRCCheck(1) holds. Otherwise the value is read but not
                        ' applied.
                        If tagID > 23 And tagID < 95 Then
                            If templateStructure.RowCRCCheck(1) Then
                                contact.ImportSetFieldValues(tagKVP.Value.TagID, value, e)
                                doImport = False
                            End If
                        End If
                    Else
                        setAutoImportErrorMessage(tagKVP.Value)
                        tagID = tagKVP.Value.TagID
                        If tag.ConID > 0 Then
                            ' A failed lookup leaves the row with ImportRow False and skips
                            ' LineEnd.
                            If Not accLookup.validate(tagKVP.Value) Then
                                Exit Function
                            End If
                        End If

                        doImport = True
                    End If

                    ' This sets all the other import fields, 
                    If doImport Then
                        LastErrorPosition2 = "Setting PostTrans tag '" & tag.PostransName &
                                                      "' which is defined as Sage 200 fieldname '" & tag.SQLName & "' = " & value
                        ' Automatically imported tags are written to the supplier's field named by
                        ' SQLName, not to the contact.
                        bo_Trader.Fields(tag.SQLName).Value = value

                        ' increment the number of SQL fields set in the import record
                        Count_Import = Count_Import + 1
                    End If

                    ' When this returns True the jump skips the write, and LineEnd still reports
                    ' e.
                    If templateStructure.extractStopOnAndReportAnyErrors(e, tag.TagID) Then GoTo Out1
                End If
            Else
                ' Set a field default value if nessessary
                If tagIsNew Then
                    If tag.DefaultValue <> "" Then
                        Globals.setLastPos(ProcName & " : Set default value " & sCont & " " &
                                           tag.PostransName & " = " & tag.DefaultValue, "X")
                        bo_Trader.Fields(tag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(tagKVP.Value)
                    End If
                End If
            End If
            tag = Nothing
        Next
        templateStructure.RowImportEndProcess()

        ' End of setting up routines ******************************************
        Globals.setLastPos(ProcName & " : End of process", "X")

        '   Write Line
        '*************
        Dim hasChanged As Boolean = False
        If templateStructure.RowCRCCheck(1) Then
            ' The contact is written here, inside this call, and only when RowCRCCheck(1) holds.
            ' When hasChanged comes back True the row returns False without reaching LineEnd.
            contact.PLImportProcessSupplier(sCont, Sage200ContID, bo_Trader, e, hasChanged, LastRowEOFChanged)
            If hasChanged Then
                ImportRow = False
                Exit Function
            End If
        End If

        ImportRow = True

' This is reached on normal completion and from the GoTo jumps. The early Exit Function paths skip
' it.
Out1:
        LineEnd(e, tagIsNew)
    End Function

End Class
