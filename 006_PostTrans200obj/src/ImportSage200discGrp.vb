' Imports spreadsheet rows into Sage 200 product group discount records, with a companion
' quantity-break helper (qtyBreaks) that shares each row's work. Import shows an HTML instruction
' summary and, only when the user answers OK, hands control to Import_Static_TopLevel from the
' base class. ImportRow either finds an existing record by the ID in tag 5 or creates a new one,
' or deletes it when the row is marked for deletion. It then copies each tag's cell value into the
' record, either by custom handling or straight into the field named by the tag's SQLName. Finally
' it saves inside a loop that the exception handler can restart, calling qtyBreaks before and
' after Update and re-linking customer discount groups.
Imports Sage.Accounting.Common
Imports Sage.Accounting.PriceBook
Imports Sage.ObjectStore

Public Class ImportSage200discGrp
    Inherits ImportCommon

    ''' <summary>
    ''' One helper instance serves every row of the import, so ImportRow clears its cache first to
    ''' stop one row's values leaking into the next.
    ''' </summary>
    Private qtyBreaks As New ImportSage200_discQty


    ''' <summary>
    ''' The message is HTML for the summary dialog; the import runs only when that dialog returns
    ''' exactly "OK".
    ''' </summary>
    Public Sub Import()

        importType = zSage200importType.Sage200discGrp

        Dim sTitle = "Import Product Group Discount Records"

        Dim sMsg = "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"

        sMsg &= "<b>IMPORTANT</b>: Please make sure you have read the instructions and watched the training video " & _
        "before using this import functionality.</br></br>"

        sMsg &= "<h3>One to One Relation</h3>"
        sMsg &= "<b>DgDiscGrp column: </b>Beware you should only use the DgDiscGrp column if you have a one to one relationship between Customer Discount Group records and Product Group Discount records. </br></br>"

        sMsg &= "If you have more than one group assigned, to the Product Group Discount listed, and then re assign Customer Discount Group using this column, PostTrans will delete the " & _
        "other assignments and assign only the one Customer Discount group to the record</br>" & _
        "Any allocations of Product Group Discount to a Customer Discount Group will overwrite any others which exist for that " & _
        "Product Group.</br></br>"

        sMsg &= "<h3>One to Many Relation</h3>"
        sMsg &= "If you want to assign many Customer Discount Groups to a Product Group Discount record, use special PostTrans Tempate (Sage200discLink) to assign the relationships between Customer Discount Group <-> Product Group Discount. </br></br>"

        sMsg &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe

        sMsg &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but " & _
                         "due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>" & _
                         "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes " & _
                         "are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"

        ' Every underscore in the assembled text, dev notes included, becomes five non-breaking
        ' spaces, so underscores act as indentation markers.
        sMsg = sMsg.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim os As New zWindowManager.SummaryDisplayOptionsClass
        os.HideCancelALLBut = True

        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, sTitle, sMsg, os) = "OK" Then
            Import_Static_TopLevel()
        End If

    End Sub
    ''' <summary>
    ''' Tag validation is wholly delegated to the quantity-break helper.
    ''' </summary>
    Public Function validateTags() As Boolean
        Return qtyBreaks.validateTags
    End Function

    Private Property PriCode As Boolean
    ''' <summary>
    ''' Returns True when the row ran to its end, including a delete attempt that failed but was
    ''' reported in tag 1. Returns False when the ID is not found, the user cancels, a validated
    ''' lookup fails, the helper sets bForGrp, or a Sage exception is flagged as ignore. Only the
    ''' paths that reach CleanUp call LineEnd.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean
        Dim r As Boolean


        ' Counts the fields written directly through Fields().
        Dim curCode As Long = 0
        Dim sError As String = ""
        r = False

        Dim NewData As Boolean = False

        Dim curCustomerGroup As String = ""
        Dim stockQty As String = ""
        Dim curDiscount As String = ""
        Dim SgDiscAmount As String = ""


        Dim resp2 As zsage200exceptionHandler.exceptionQresponse


        Dim bForGrp As Boolean = False

        ' Must run before any tag is read, because the helper gathers quantity-break values from
        ' the tags of this row only.
        qtyBreaks.ResetAllCache()
        '======================init tags

        Dim curID As Long = CLng(ConvertStringToDouble(templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(5), True, False)))
        ' The over-length check only reports the error; if extractStopOnAndReportAnyErrors returns
        ' False, processing continues with the long text.
        Dim discountTag As zTag = templateStructure.tagDefinitions.GetTagByID(10)
        Dim CusDiscountIDText = templateStructure.TagRowImportGetString(discountTag, True, True)
        If Len(CusDiscountIDText) > discountTag.TextLength Then
            sError = "Discount Group code cannot not be longer than " & discountTag.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(sError, discountTag.TagID) Then GoTo CleanUp
        End If

        Dim lastPos_ID As String = CStr(curID)

        setLastPos(ProcName & ":Find record " & lastPos_ID, "")

        windowManager.frmStatusUpdate("", "Importing discount record:" & curID & " " & CusDiscountIDText)


        Dim prdgrpdis As New ProductGroupDiscounts
        Dim thisprdgrpdis As ProductGroupDiscount = Nothing

        ' An ID of 0 means a new record. A non-zero ID must match an existing
        ' ProductGroupDiscount, otherwise the error is reported against tag 5 and the row returns
        ' False.
        If curID <> 0 Then
            prdgrpdis.Query.Filters.Add(New Filter("ProductGroupDiscount", curID))
            thisprdgrpdis = prdgrpdis.First
            If IsNothing(thisprdgrpdis) Then
                sError = "Cannot find Stock Group Discount record '" & curID & "'"
                templateStructure.extractStopOnAndReportAnyErrors(sError, 5)
                Return r
            End If
        End If


        ' Delete path: declining the deletion warning returns False. Otherwise the row always
        ' returns True, and any failure is recorded in tag 1 as DELETE_NOTALLOWED or
        ' DELETE_CANNOT_FIND ID and counted in Count_Error.
        If templateStructure.RowGetShouldDelete() Then
            setLastPos(ProcName & ":Delete record " & lastPos_ID, "")
            If Not templateStructure.warnAboutDeletion(0) Then Return r

            If Not IsNothing(thisprdgrpdis) Then


                Dim className As String
                Try


                    className = "Sage.Accounting.PriceBook.ProductGroupDiscount"
                    ' The record is registered with the exception handler before the loop so
                    ' HandleException can decide whether a failed delete may be retried.
                    acc.exceptionHandler.AddAllowables(thisprdgrpdis, className)

                    Do
                        Try
                            ' The helper removes the record's linked customer groups before the
                            ' record itself is deleted.
                            qtyBreaks.ProductGroupDiscounts_DeleteAllInGroup(thisprdgrpdis.ProductGroupDiscount, CusDiscountIDText, sError)
                            thisprdgrpdis.Delete()

                            Count_Delete += 1
                            deleteRow.deletedRow(0, 0)
                            Exit Do

                        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim igrnore As Boolean = False
                            ' A True result from HandleException retries the whole attempt,
                            ' including the link removal. A set ignore flag abandons the row with
                            ' False; otherwise the loop ends with the error already written to tag
                            ' 1.
                            If acc.exceptionHandler.HandleException(thisprdgrpdis, className, "Delete Stock Group Discount", ex, sError, igrnore, "") Then Continue Do
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & sError, True)
                            If igrnore Then
                                Return False
                            Else
                                Exit Do
                            End If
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
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND ID", True)
            End If
            r = True
            Return r
        End If


        ' A new record gets NewData = True, which later changes how tag values are read, applies
        ' default values, and writes the new ID back into tag 5.
        If IsNothing(thisprdgrpdis) Then
            NewData = True

            thisprdgrpdis = CType(prdgrpdis.AddNew, Sage.Accounting.PriceBook.ProductGroupDiscount)
        End If



        Dim curProductGroupName As String = ""


        setLastPos(ProcName & " : Initialisation Do Tags ", "")

        ' Tags mapped to a spreadsheet column and not read-only are imported. Tags without a
        ' column only supply their default value, and only to new records.
        For Each ctag In templateStructure.tagDefinitions.tagList

            ' On a development machine, tags flagged STOPcode break into the debugger.
            If runningOnDevMachine Then
                If ctag.Value.STOPcode Then
                    System.Diagnostics.Debugger.Break()
                End If
            End If

            If ctag.Value.ExcelColumnNo > 0 Then
                If ctag.Value.ReadOnlyValue = False Then
                    setLastPos(ProcName & ":Get value record " & lastPos_ID, "")
                    If runningOnDevMachine Then
                        If ctag.Value.STOPcode Then
                            System.Diagnostics.Debugger.Break()
                        End If
                    End If
                    Dim val = templateStructure.TagRowImportGet(ctag.Value,
                                            NewData,
                                            False, True, False,
                                            True)


                    Dim setthis = False

                    ' Manually processed tags leave setthis False, so they are never written
                    ' through Fields() generically.
                    If ctag.Value.ProcessManuallyImport Then

                        setLastPos(ProcName & ":Get value record " & lastPos_ID & " " & ctag.Value.PostransName & " = " & ctag.Value.SQLName, "X")

                        setthis = False

                        Select Case ctag.Value.TagID

                            Case 13
                                '----------------------------------------------------------------------------------------------------------------------------------------
                                'BEWARE - THIS CAN LEAD TO MORE THAN ONE CUSTOMER DISCOUNT GROUP BEING ASSIGNED TO THE SAME GROUP
                                '
                                'IF THE USER EDITS THIS FIELD TO JUST ONE CUSTOMER GROUP AND THERE WERE OTHER CUSTOMER GROUPS ASSIGNED IN THE EXTRACT
                                'WE MUST ALLOW FOR THIS CHANGE AND DELETE THE EXTRA CUSTOMER DISCOUNT GROUPS
                                '----------------------------------------------------------------------------------------------------------------------------------------
                                Dim matcheddis As Boolean = False

                                ' Holds the record's current product group name, looked up from
                                ' ProductGroupDbKey, for comparison with the cell value.
                                Dim CustomerGroup = acc.curDB.stock.lookup.stockGroup.GetNameByID(thisprdgrpdis.ProductGroupDbKey)

                                ' New records always take the cell value. Existing records compare
                                ' names case-insensitively, so "WIDGETS" against "widgets" counts
                                ' as unchanged and no prompt appears. A real change is accepted
                                ' silently once "DgPrdGrp" is ignored; otherwise the user is
                                ' asked.
                                If NewData Then
                                    matcheddis = True
                                Else
                                    If acc.exceptionHandler.isIgnored("DgPrdGrp") Then
                                        If UCase(CustomerGroup) <> UCase(val) Then matcheddis = True

                                    Else

                                        If UCase(CustomerGroup) <> UCase(val) Then
                                            templateStructure.RowCurrent_MoveToCellbyTagID(13)

                                            windowManager.frmStatusTempHide()
                                            resp2 = acc.exceptionHandler.AskAboutException("Product Group is being changed for Group Discount from '" & CustomerGroup & "' to '" & val,
                                                                                           "You may be overwriting an existing record due to copying the ID's in DgID column " & templateStructure.tagDefinitions.GetTagColumnLetterByID(5) & ", if so they should be deleted in the new copied rows." & vbCrLf &
                                                       "Do you want to continue?",
                                                                            "Edit Validation",
                                                                            True)
                                            windowManager.frmStatusTempShowAgain()

                                            ' ProceedAlways and ProceedThisImport record the
                                            ' choice under "DgPrdGrp" so later rows skip the
                                            ' prompt. CancelAll abandons the row with False.
                                            Select Case resp2
                                                Case zsage200exceptionHandler.exceptionQresponse.CancelAll : Return r
                                                Case zsage200exceptionHandler.exceptionQresponse.Proceed
                                                Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways : acc.exceptionHandler.AddAllImport("DgPrdGrp")
                                                Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport : acc.exceptionHandler.AddThisImport("DgPrdGrp")
                                            End Select

                                            matcheddis = True

                                        End If
                                    End If
                                End If


                                If matcheddis Then
                                    ' The group is assigned only when validation passes. A failed
                                    ' validation leaves its message in sError, which is checked
                                    ' after this tag.
                                    If acc.curDB.stock.lookup.stockGroup.validate(val, sError, False) Then
                                        thisprdgrpdis.ProductGroup = acc.curDB.stock.lookup.stockGroup.getObjByCode(val)
                                        curProductGroupName = val
                                    End If
                                End If

                                curProductGroupName = val

                            Case 20

                                If val <> "" Then
                                    ' An empty value, the literal "#>1 GROUP", or a name that
                                    ' fails validation leaves curCustomerGroup empty, so the link
                                    ' step after saving changes no customer groups.
                                    If val <> "#>1 GROUP" Then

                                        If acc.curDB.priceBook.lookup.groupDiscount.validate(val, sError, False) Then

                                            curCustomerGroup = val

                                        End If

                                    End If


                                End If


                            Case 21

                                If val <> "" Then
                                    ' Kept only for building the automatic name.
                                    curDiscount = val


                                End If


                            Case Else

                                ' Tag IDs 981 to 1999 inclusive are quantity-break values, passed
                                ' to the helper instead of the record.
                                If ctag.Value.TagID > 980 And ctag.Value.TagID < 2000 Then
                                    qtyBreaks.ImportSetFieldValues(ctag.Value, val, sError)
                                    setthis = False
                                End If

                        End Select

                    Else

                        ' An unhandled tag with a lookup (ConID > 0) must validate, or the row
                        ' ends at once with False. Otherwise its value is written to the field
                        ' named by SQLName.
                        setAutoImportErrorMessage(ctag.Value)
                        Select Case ctag.Value.TagID

                            Case Else

                                If ctag.Value.ConID > 0 Then
                                    If accLookup.validate(ctag.Value) = False Then Return r
                                End If
                                setthis = True

                        End Select


                    End If


                    If setthis Then

                        ' Records context for error reporting in case the field assignment throws.
                        LastErrorPosition2 = "Setting PostTrans tag '" & ctag.Value.PostransName & "' which is defined as Sage 200 fieldname '" & ctag.Value.SQLName & "' = " & val
                        thisprdgrpdis.Fields(ctag.Value.SQLName).Value = val
                        curCode += 1

                    End If

                    ' Checked once per imported tag with the accumulated sError. A True result
                    ' skips saving and goes straight to CleanUp.
                    If templateStructure.extractStopOnAndReportAnyErrors(sError, ctag.Value.TagID) Then GoTo CleanUp 'dont convert to bool outmesg

                End If
            Else

                If NewData Then

                    If ctag.Value.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & lastPos_ID & " " & ctag.Value.PostransName & " = " & ctag.Value.DefaultValue, "X")
                        ' Defaults are applied only to new records, so existing records keep their
                        ' values for tags that have no column.
                        thisprdgrpdis.Fields(ctag.Value.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(ctag.Value)
                    End If
                End If
            End If


        Next

        ' Runs after every tag has been processed, before any save is attempted.
        templateStructure.RowImportEndProcess()
        setLastPos(ProcName & " : End of process", "X")

        Dim exceptionMessagePrefix As String
        If NewData Then
            exceptionMessagePrefix = "Add Stock Group Discount Record " & CusDiscountIDText
        Else
            exceptionMessagePrefix = "Update Stock Group Discount Record " & CusDiscountIDText
        End If


        Dim className2 As String = "Sage.Accounting.PriceBook.ProductGroupDiscount"
        acc.exceptionHandler.AddAllowables(thisprdgrpdis, className2)

        ' A True result from HandleException re-runs the whole block, including BeforeUpdate,
        ' naming and Update. Other exceptions only set sError and exit, and the row still returns
        ' True with the error passed to LineEnd.
        Do
            Try

                ' Writing the record (check 1) and relinking customer groups (check 2) are gated
                ' separately, so either can run without the other.
                If templateStructure.RowCRCCheck(1) Then

                    Dim aName As String = ""
                    ' The helper may set bForGrp to stop the row before Update. It also supplies
                    ' aName, one input to the automatic name.
                    qtyBreaks.ProductGroupDiscounts_ImportProcessBeforeUpdate(curID, CusDiscountIDText, thisprdgrpdis, sError, bForGrp, aName)
                    If bForGrp Then

                        Return False
                    End If

                    Dim autoName = qtyBreaks.FormatAutoName(curProductGroupName, curCustomerGroup, SgDiscAmount, stockQty, aName, CusDiscountIDText, curDiscount, NewData, thisprdgrpdis.Name)

                    ' A non-empty automatic name replaces both the record name and
                    ' CusDiscountIDText, so AfterUpdate and the link removal below use the new
                    ' name.
                    If autoName <> "" Then
                        thisprdgrpdis.Name = autoName
                        CusDiscountIDText = autoName
                    End If

                    thisprdgrpdis.Update()

                    If NewData Then
                        ' Writing the new ID into tag 5 means re-importing the same sheet finds
                        ' and updates this record instead of adding another.
                        templateStructure.RowCurrent_SetCellValueByTagID(5, CType(thisprdgrpdis.ProductGroupDiscount, Long))

                    End If

                    qtyBreaks.ProductGroupDiscounts_ImportProcessAfterUpdate(curID, CusDiscountIDText, thisprdgrpdis, sError, bForGrp)
                    If bForGrp Then Return False
                End If

                If templateStructure.RowCRCCheck(2) Then
                    If curCustomerGroup <> "" Then
                        If NewData Then
                            thisprdgrpdis.AddCustomerGroup(acc.curDB.priceBook.lookup.groupDiscount.getObjByName(curCustomerGroup))
                        Else

                            ' Existing records have every customer group link removed before the
                            ' single group is added, which enforces the one-to-one relation
                            ' described in Import.
                            Dim alingroupid As Long = acc.curDB.priceBook.lookup.groupDiscount.GetIDByName(curCustomerGroup)

                            qtyBreaks.ProductGroupDiscounts_DeleteAllInGroup(thisprdgrpdis.ProductGroupDiscount, CusDiscountIDText, sError)
                            thisprdgrpdis.AddCustomerGroup(acc.curDB.priceBook.lookup.groupDiscount.getObjByName(curCustomerGroup))
                        End If
                    End If
                End If


            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim ignore As Boolean = False
                If acc.exceptionHandler.HandleException(thisprdgrpdis, className2, exceptionMessagePrefix, ex, sError, ignore, "") Then Continue Do
                If ignore Then
                    Return False
                Else
                    Exit Do
                End If
            Catch ex As Exception
                ' Non-Sage failures do not retry; the message is passed on to LineEnd.
                sError = "The " & TableName & " could not be written. " & ex.Message
            End Try
            Exit Do
        Loop


        r = True

' Reached both on normal completion and from the GoTo jumps, so LineEnd always receives the final
' sError and NewData.
CleanUp:
        LineEnd(sError, NewData)

        Return r

    End Function


End Class
