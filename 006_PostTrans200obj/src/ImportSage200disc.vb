Imports VB = Microsoft.VisualBasic

''' <summary>
''' This class imports customer discount groups. Each row finds its group by ID or adds one, applies
''' its tags, and writes the group in one Update.
''' </summary>
Public Class ImportSage200disc
    Inherits ImportCommon

    Public Sub Import()
        importType = zSage200importType.Sage200disc                 ' Identify what sage line we are importing
        Import_Static_TopLevel()
        Return
    End Sub

    ''' <summary>
    ''' Discount imports have no tag requirements to check.
    ''' </summary>
    Function validateTags() As Boolean
        Return (True)
    End Function

    Public Overrides Function ImportRow() As Boolean
        'Prepare the "Sage200 line" to be imported from the excel spreadsheet
        'This is read from the current row in the incoming spreadsheet  
        'it then either finds the discount group associated with the ID or creates a new one.
        'The discount group is populated with the new data from the incoming spreadsheet
        'and written. The errors relating to this write are 
        'added to the excel spreadsheet into the output error column.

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

        ' The group ID comes from tag 5. CLng rounds any fraction to the nearest whole number,
        ' with ties to even (2.5 gives 2). Zero means the row names no existing group.
        Dim discountID As Long = CLng(Globals.ConvertStringToDouble(templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(5), True, False)))

        '************* get the fields which are needed for the program to operate *************
        Dim tagTrContact As zTag = templateStructure.tagDefinitions.GetTagByID(10)
        ' The discount code from tag 10 is only length-checked here. When the check does not stop
        ' the row it carries on with the long value.
        Dim Discount As String = templateStructure.TagRowImportGetString(tagTrContact, True, True)
        ' Validate the discount code for length
        If VB.Len(Discount) > tagTrContact.TextLength Then
            e = "Discount code cannot not be longer than " & tagTrContact.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(e, tagTrContact.TagID) Then GoTo Out1
        End If

        ' This is the ID as text for progress messages; it reads "0" for a new group.
        Dim text_item As String = CStr(discountID)
        Globals.setLastPos(ProcName & ":Find record " & text_item, "")
        Globals.windowManager.frmStatusUpdate("", "Importing discount record:" & discountID & " " & Discount)

        Dim custDiscGroups As Sage.Accounting.PriceBook.CustomerDiscountGroups = New Sage.Accounting.PriceBook.CustomerDiscountGroups
        Dim custDiscGroup As Sage.Accounting.PriceBook.CustomerDiscountGroup = Nothing

        ' Find the relevant line
        '*************************************
        If discountID <> 0 Then
            ' A non-zero ID must already exist. If it does not, the error is reported against tag
            ' 6 and the row exits with ImportRow False whatever that call returns, so a bad ID
            ' never creates a new group.
            custDiscGroup = custDiscGroups.Item(CType(discountID, Sage.Common.Data.DbKey))
            If IsNothing(custDiscGroup) Then
                e = "Cannot find Discount record '" & discountID & "'"
                templateStructure.extractStopOnAndReportAnyErrors(e, 6)
                Exit Function
            End If
        End If

        ' Deleting needs an existing group. With ID 0 the row gets DELETE_CANNOT_FIND, and every
        ' delete path returns before any field is set.
        If templateStructure.RowGetShouldDelete() Then
            Globals.setLastPos(ProcName & ":Delete record " & text_item, "")

            ' Declining the deletion warning leaves with ImportRow False.
            If templateStructure.warnAboutDeletion(0) Then
                If Not IsNothing(custDiscGroup) Then            ' I.E. IF WE HAVE A EXISTING DISCOUNT TO DELETE
                    Try
                        entityName = "Sage.Accounting.PriceBook.CustomerDiscountGroup"
                        acc.exceptionHandler.AddAllowables(custDiscGroup, entityName)
                        While True                      'used to repeatedly provide this catch block in the event of more than 1 exception
                            Try
                                custDiscGroup.Delete()
                                Count_Delete = Count_Delete + 1
                                deleteRow.deletedRow(0, 0)
                                Exit While
                            Catch ex2 As Sage.Accounting.Exceptions.SageAccountingException
                                Dim autoRetry As Boolean = False
                                ' A non-zero response retries Delete. Otherwise the handler's
                                ' message in e is written to the row.
                                Dim response As zsage200exceptionHandler.exceptionQresponse = acc.exceptionHandler.HandleException(custDiscGroup, entityName, "Delete Discount", ex2, e, autoRetry, "")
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


        ' No ID on the row means a new group is added, and tagIsNew makes unmapped tags take their
        ' default values and skips the rename prompt.
        If Not IsNothing(custDiscGroup) Then

        Else
            tagIsNew = True
            custDiscGroup = custDiscGroups.AddNew
        End If

        ' ******* Initialisation of all the tag variables ********
        ' ****** initial processing of sage line **********
        Globals.setLastPos(ProcName & " : Initialisation Do Tags ", "")
        'Step through the tagDefinition collection
        'of tags and process data in all the tags in line with their properties

        For Each tagKVP In templateStructure.tagDefinitions.tagList
            tag = tagKVP.Value
            If runningOnDevMachine Then                    ' STOP CODE set in the template tag definitions
                If tag.STOPcode Then Stop
            End If
            ' Check that the tag has an excel column number linked to it 
            If tag.ExcelColumnNo > 0 Then
                ' Check if the tag is for "Readonly" purposes.
                If Not tag.ReadOnlyValue Then
                    Globals.setLastPos(ProcName & ":Get value record " & text_item, "")
                    If runningOnDevMachine Then                    ' STOP CODE set in the template tag definitions
                        If tag.STOPcode Then Stop
                    End If
                    value = templateStructure.TagRowImportGet(tagKVP.Value, tagIsNew, False, True, False, True)
                    doImport = False

                    If tag.ProcessManuallyImport Then
                        Globals.setLastPos(ProcName & ":Get value record " & text_item & " " &
                                           tag.PostransName & " = " & tag.SQLName, "X")
                        If runningOnDevMachine Then                    ' STOP CODE set in the template tag definitions
                            If tag.STOPcode Then Stop
                        End If
                        doImport = False
                        tagID = tagKVP.Value.TagID

                        '   Determine what tag we are checking and process it
                        Select Case tagID
                            ' The name comparison ignores case, so "Trade" against "TRADE" counts
                            ' as no change: no prompt and Name is not set. New groups take the
                            ' name without asking.
                            Case 10
                                Dim AnychangeinCRC As Boolean = False
                                Dim origName As String = custDiscGroup.Name
                                If tagIsNew Then           ' tagIsNew means that the line is being added.
                                    AnychangeinCRC = True
                                Else
                                    If acc.exceptionHandler.isIgnored("DiName") Then
                                        If UCase(origName) <> UCase(value) Then
                                            AnychangeinCRC = True
                                        End If
                                    Else
                                        If UCase(origName) <> UCase(value) Then
                                            ' The name has changed
                                            templateStructure.RowCurrent_MoveToCellbyTagID(10)
                                            Globals.windowManager.frmStatusTempHide()
                                            ' Any answer other than CancelAll falls through and
                                            ' sets the name, Proceed included. The two "always"
                                            ' answers record the choice under "DiName", the same
                                            ' key isIgnored checks above, so they apply to the
                                            ' rows that follow.
                                            Dim response As zsage200exceptionHandler.exceptionQresponse = Globals.acc.exceptionHandler.AskAboutException("Discount Group Name is being changed from '" & origName & "' to '" & value,
                                                    "You may be overwriting an existing record due to copying the ID's in DiID column " &
                                                    templateStructure.tagDefinitions.GetTagColumnLetterByID(6) &
                                                    ", if so they should be deleted in the new copied rows." & VB.vbCrLf &
                                                    "Do you want to continue?", "Edit Validation", True)
                                            Globals.windowManager.frmStatusTempShowAgain()

                                            Select Case response                                    ' We asked the question is the response always proceed or cancell & always proceed ?
                                                ' Cancelling leaves with ImportRow False and skips
                                                ' LineEnd, so nothing is written for this row.
                                                Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                                    Exit Function
                                                Case zsage200exceptionHandler.exceptionQresponse.Proceed
                                                Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                                    Globals.acc.exceptionHandler.AddAllImport("DiName")
                                                Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                                    Globals.acc.exceptionHandler.AddThisImport("DiName")
                                            End Select
                                            AnychangeinCRC = True
                                        End If
                                    End If
                                End If
                                If AnychangeinCRC Then
                                    custDiscGroup.Name = value
                                End If

                        End Select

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
                        ' Automatically imported tags go straight to the group field named by
                        ' SQLName.
                        custDiscGroup.Fields(tag.SQLName).Value = value

                        ' increment the number of SQL fields set in the import record
                        Count_Import = Count_Import + 1
                    End If

                    ' When this returns True the jump skips the write, and LineEnd still reports
                    ' e.
                    If templateStructure.extractStopOnAndReportAnyErrors(e, tag.TagID) Then GoTo Out1
                End If

                ' Bug Fix 05/06/2013 This code was not at the correct indentation, if the tag
                '  was contained on the EVEN row it was changed. 
            Else
                ' Set a field default value if nessessary
                If tagIsNew Then
                    If tag.DefaultValue <> "" Then
                        Globals.setLastPos(ProcName & " : Set default value " & text_item & " " &
                                           tag.PostransName & " = " & tag.DefaultValue, "X")
                        custDiscGroup.Fields(tag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(tagKVP.Value)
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
        ' Writing the line (add or update) writes the whole discount group to the database
        ' it either does this in add mode or update mode

        Dim writeMessage As String                       ' Informational message for the write of the discount group
        ' This message labels the write for the exception handler, so add and update failures can
        ' be told apart.
        If tagIsNew Then
            writeMessage = "Add Discount rec " & Discount
        Else
            writeMessage = "Update Discount rec " & Discount
        End If
        Dim tblName As String = "Sage.Accounting.PriceBook.CustomerDiscountGroup"

        acc.exceptionHandler.AddAllowables(custDiscGroup, tblName)
        While True                      'used to repeatedly provide this catch block in the event of more than 1 exception
            Try

                custDiscGroup.Update()
                If tagIsNew Then
                    ' New groups get their ID only from Update, so it is written back to the DiID
                    ' cell (tag 5) afterwards. A later run of this row then finds the group by ID
                    ' at the lookup above instead of adding another.
                    templateStructure.RowCurrent_SetCellValueByTagID(5, CLng(CType(custDiscGroup, Sage.Accounting.PersistentCustomerDiscountGroup).CustomerDiscountGroup))
                End If
            Catch ex2 As Sage.Accounting.Exceptions.SageAccountingException
                Dim autoRetry As Boolean = False
                Dim response As zsage200exceptionHandler.exceptionQresponse = acc.exceptionHandler.HandleException(custDiscGroup, tblName, writeMessage, ex2, e, autoRetry, "")
                ' A non-zero handler response repeats Update, so the loop runs until the write
                ' succeeds or the handler gives up.
                If response Then                           ' handler returned true
                    Continue While
                End If
                ' With autoRetry set the row leaves with ImportRow False, skipping LineEnd.
                ' Otherwise e holds the handler's message and LineEnd reports it below.
                If autoRetry Then
                    ImportRow = False
                    Exit Function
                End If
            Catch ex As Exception                           ' Any other exception condertion 
                ' Other failures are not retried. The message goes into e, the loop ends, and
                ' LineEnd reports it as this row's error.
                e = "The " & TableName & " could not be written. " & ex.Message
            End Try
            ' A successful Update also leaves the loop here.
            Exit While
        End While
        ImportRow = True

Out1:
        ' This line of code gets called either from an error condition or at the end of the row
        '   and provides centralised processing of the end of the line
        '*********************************************************************************************************
        LineEnd(e, tagIsNew)

    End Function

End Class
