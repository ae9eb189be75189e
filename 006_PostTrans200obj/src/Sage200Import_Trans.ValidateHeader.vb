' Reads the header cells of a spreadsheet import template, checks them against the current Sage
' 200 company, and copies the accepted values onto ImportTransHeader before the transaction is
' built. ValidateHeaderValues works in a fixed order: it switches company, resolves transaction
' type and account, checks which tags the template contains, then handles project, dates,
' discount, payment, location, additional charges, extra lines, analysis codes and the free-text
' fields. Before each read it sets LastErrorPosition2, so a failure can be traced to its stage. On
' the first rejected value it selects the cell last reported by transHeaderMappings.LastCellRef,
' shows a critical message and returns False.
Imports Sage.Accounting.Common
Imports Sage.Accounting.Financials
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Common.Data
Imports Sage.Common.Syscon
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.ObjectStore
Imports Sage.Utils
Imports SageLine200.OL

Partial Public Class Sage200Import_Trans


#Region "Import Trans specifics"



    ''' <summary>
    ''' Returns True only when every header stage passes. Any rejection returns False part way
    ''' through, so ImportTransHeader can be left partly filled. Callers must treat its contents as
    ''' unusable after a False result. Paths that leave through Exit Function also yield False,
    ''' because the function's return value is never assigned on those paths.
    ''' </summary>
    Public Function ValidateHeaderValues(ByVal TransactionStaus As zSage200TransactionStatus) As Boolean
        ' Stays False until the very last stage sets it, so an early exit can never report
        ' success.
        Dim blnOK As Boolean = False
        Dim errorMsg As String = ""
        Dim objValue, objCellValue As Object

        With ImportTransHeader

            ' Breadcrumb text for error reporting; every stage below overwrites it before it
            ' reads, so it always names the most recent stage reached.
            LastErrorPosition2 = "ValidateHeaderValues reading Company Code"
            ''set the company
            objValue = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLCompanyCode)
            Dim errStr As String = ""
            ' Company selection runs ahead of every acc.curDB lookup in this method. All the later
            ' project, lookup, stock and analysis checks therefore run only after the company
            ' named in the template has been accepted.
            If acc.ChangeCompany(objValue, errStr) = False Then
                ' Pointing the active sheet at the offending cell lets the user see which header
                ' value was rejected before the message box appears.
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)


                MsgBox("INVALID Company '" & objValue, vbCritical, ApplicationName)
                Return False ''exit
            End If

            '
            'Transaction Type
            '

            LastErrorPosition2 = "ValidateHeaderValues reading Transaction Type, and account"
            Dim errTransType As Boolean = False
            Dim errAccountRef As String = ""
            ' Resolves the transaction type and the account in one call. The account error is the
            ' return value, the type error comes back through errTransType, and the cell holding
            ' the bad account comes back through errAccountRef. The type error is tested first, so
            ' it is the one reported when both fail.
            Dim errAccount As Boolean = .GetAccountAndTransTypeIfNeedBe(errTransType, transHeaderMappings.LastCellRef, errAccountRef, templateStructure.PostTrans_DataStartRow)
            ' On a type failure transHeaderMappings.LastCellRef is the cell selected, whereas an
            ' account failure uses the separate errAccountRef.
            If errTransType Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                MsgBox("Transaction Type is invalid... in cell " & transHeaderMappings.LastCellRef, vbCritical, ApplicationName)
                Return False
            End If

            If errAccount Then
                excelHelper.ActiveSheetSelectCellRange(errAccountRef)

                MsgBox("Transaction Customer Account Code is invalid... in cell " & errAccountRef, vbCritical, ApplicationName)
                Return False
            End If

            'SW_FullyDefinedTransactions - so the values are PostingTypeToUsage(0/1/2) rather than inv/credit (as before)
            If SW_IgnoreZeroQty Then
                ' Applies only when zero quantities are ignored and the layout is neither invoice
                ' nor service. Such layouts cannot post unless the template has a TLQty column;
                ' GetTagColumnByID returning 0 is treated as the tag being absent.
                If Not ImportTransHeader.SalePurchTrans.header.IsInvoiceLayout And Not ImportTransHeader.SalePurchTrans.header.IsServiceLayout Then
                    ''bug....if SI do not insist have qty
                    If templateStructure.tagDefinitions.GetTagColumnByID(zTagIDS.TLQty) = 0 Then
                        MsgBox("In order to Post Orders, Quotes and Proforma TLQty code should be included in the Lines section of the Template", vbCritical, ApplicationName)
                        Return False
                    End If
                End If
            End If

            ' For layouts other than invoice these two tag checks only warn: no Return follows
            ' them, so validation carries on after the message box is closed.
            If Not ImportTransHeader.SalePurchTrans.header.IsInvoiceLayout Then
                If templateStructure.tagDefinitions.GetTagColumnByID(zTagIDS.TLTaxManTotAmount) > 0 Then
                    MsgBox("Only SI/SC/PI/PC transaction types posted to financials can have manually calculated VAT using tag TLTaxManTotAmount (column " & templateStructure.tagDefinitions.GetTagColumnLetterByID(zTagIDS.TLTaxManTotAmount) & ").  VAT will be calculated based on Unit/Net value automatically, This tag could be changed to TLTaxAmount to stop this message.  This Is a restriction of the Sage 200 SDK.", vbCritical, ApplicationName)
                End If

                If templateStructure.tagDefinitions.GetTagColumnByID(zTagIDS.TLTotIncluOfTaxAmount) > 0 Then
                    MsgBox("Only SI/SC/PI/PC transaction types posted to financials can use inclusive of VAT tag TLTotIncluOfTax (column " & templateStructure.tagDefinitions.GetTagColumnLetterByID(zTagIDS.TLTotIncluOfTaxAmount) & ").  VAT will be calculated based on Unit/Net value automatically.  This Is a restriction of the Sage 200 SDK.", vbCritical, ApplicationName)
                End If
            End If


            ' Copied to the class-level field only after GetAccountAndTransTypeIfNeedBe has run
            ' above, so it is taken from the header after that call.
            PostingTypeToUsage = .PostingTypeToUsage

            ' Customer transactions may only use jobs in the live sales-only group; anything else
            ' is switched to the live cost-only group before the project is validated.
            Dim jobGroupType As SageLine200jobCosting.SageLine200project.JobGroupTypeEnum = SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobSalesOnly
            If Not ImportTransHeader.SalePurchTrans.header.IsCustomer Then jobGroupType = SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly


            ''Job stuff
            ''Project
            LastErrorPosition2 = "ValidateHeaderValues stage Project"

            ' An empty or unmapped project cell yields Nothing and skips project handling
            ' entirely, leaving THProject and HasJobEntries untouched.
            objValue = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLProject)

            If Not IsNothing(objValue) Then

                ' The job group chosen above restricts which projects are accepted, so a valid
                ' project of the wrong kind for this side is still rejected.
                If Not acc.curDB.jobCosting.project.validate(objValue, errorMsg, jobGroupType:=jobGroupType) Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("Please enter valid Project code", vbCritical, ApplicationName)
                    Return False
                Else
                    ImportTransHeader.THProject = objValue
                    ' HasJobEntries is only ever raised here and at the cost code step, and only
                    ' after a successful validation.
                    ImportTransHeader.HasJobEntries = True
                End If
            End If

            ''Project Cost Code
            LastErrorPosition2 = "ValidateHeaderValues reading Cost Code"

            ' objValue must still hold the project value read above, because the cost code is
            ' validated against it; reading any other cell into objValue between the two steps
            ' would break this check.
            objCellValue = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLProjectCostCode)
            If Not IsNothing(objCellValue) Then

                ' The first argument turns the side into a number using the language's boolean
                ' conversion, where True becomes -1 and False becomes 0. For a customer,
                ' IsCustomer is True, Not gives False and the argument is 0. For a supplier, Not
                ' gives True and the argument is -1. When no project was entered, objValue is
                ' Nothing at this point.
                If Not acc.curDB.jobCosting.projectCostItem.validate(CInt(Not .SalePurchTrans.header.IsCustomer), objValue, objCellValue, errorMsg) Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("Please enter valid Project Cost code", vbCritical, ApplicationName)
                    Return False
                Else
                    ImportTransHeader.THCostCode = objCellValue
                    ImportTransHeader.HasJobEntries = True
                End If
            End If


            ''Date if not mapped then use system's date
            LastErrorPosition2 = "ValidateHeaderValues reading THTransDate"
            ' Today's date is the default and is only replaced by a mapped, non-blank, valid cell
            ' date.
            .THTransDate = Date.Today
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLTransactionDate) Then
                objCellValue = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLTransactionDate)
                ' Values on or before 1 January 1900 count as not entered and keep today's date.
                ' Only later values go through ValidateDate, which can reject the whole header.
                If objCellValue > DateSerial(1900, 1, 1) Then
                    If Not transFunctions.ValidateDate("Transaction Date", CDate(objCellValue)) Then
                        excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                        Return False
                    Else
                        .THTransDate = CDate(objCellValue)
                    End If
                End If
            End If

            ''TLRoundGrossTo Stage 1
            LastErrorPosition2 = "ValidateHeaderValues reading THRoundGrossTo"
            ' Stored as read with no validation here; the mapped flag tells later stages to apply
            ' the rounding even when the value itself is zero or blank.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLRoundGrossTo) Then
                .THRoundGrossTo = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLRoundGrossTo)
                .THRoundGrossToIsMapped = True
            End If

            ''Date
            LastErrorPosition2 = "ValidateHeaderValues reading THDueDate"
            ' blnDateSet records whether the cell supplied a usable due date, so the fallback
            ' below runs only when it did not.
            Dim blnDateSet As Boolean = False
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLDueDate) Then
                objCellValue = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDueDate)
                If objCellValue > DateSerial(1900, 1, 1) Then
                    If Not transFunctions.ValidateDate("Transaction Date", CDate(objCellValue)) Then
                        excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                        Return False
                    Else
                        .THDueDelDate = CDate(objCellValue)
                        blnDateSet = True
                    End If
                End If
            End If

            ' Reached when the due date tag is unmapped or holds a value on or before 1 January
            ' 1900.
            If Not blnDateSet Then
                If .SalePurchTrans.header.isDueDateCalculate Then
                    ' 'WE SET THE DUE DATE TO THE INVOICE even though sometimes the invoice date may not be set (in the template)  
                    ''so we can warn the users "Due Date Before Invoice Date" 
                    .THDueDelDate = getInvoiceDate()
                Else
                    ' THTransDate has already been settled above, so this fallback depends on the
                    ' transaction date stage running first.
                    .THDueDelDate = .THTransDate
                End If

            End If


            ''Date
            LastErrorPosition2 = "ValidateHeaderValues reading THPromDelDate"
            ' The same flag is reused for the promised delivery date and must be reset here.
            ' Otherwise a due date found above would suppress this fallback.
            blnDateSet = False
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLPromiseDeliveryDate) Then
                objCellValue = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLPromiseDeliveryDate)
                If objCellValue > DateSerial(1900, 1, 1) Then
                    If Not transFunctions.ValidateDate("Transaction Date", CDate(objCellValue)) Then
                        excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                        Return False
                    Else
                        .THPromDelDate = CDate(objCellValue)
                        blnDateSet = True
                    End If
                End If

            End If

            ' With no usable promised date, invoice layouts take the invoice date and every other
            ' layout takes the transaction date.
            If Not blnDateSet Then
                If .SalePurchTrans.header.IsInvoiceLayout Then
                    .THPromDelDate = getInvoiceDate()
                Else
                    .THPromDelDate = .THTransDate
                End If

            End If


        End With

        ' Only the second With block below uses these two.
        Dim objDiscount, objCellDiscDesc As Object

        'name of object to create
        With ImportTransHeader
            ''Net Discount
            LastErrorPosition2 = "ValidateHeaderValues reading THNetDiscount"
            ' A blank cell gives Nothing and skips discount handling entirely.
            objCellValue = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLNetDiscount)

            If Not IsNothing(objCellValue) Then
                ' The cell text is converted to a decimal first, so a cell that converts to 0 is
                ' ignored instead of being rejected on the purchase side.
                objDiscount = Globals.ConvertStringToDecimal(objCellValue)
                ' A non-zero discount is accepted only for customers; on the purchase side it
                ' stops validation.
                If objDiscount <> 0 Then
                    '1) Only SI / SC can have transaction based payment methods.
                    '2) Only Customer has Net Discount.
                    If Not .SalePurchTrans.header.IsCustomer Then
                        excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                        MsgBox("Net discount Is Not supported On Purchase Side In " & transHeaderMappings.LastCellRef, vbCritical, ApplicationName)
                        Return False
                    Else
                        .THNetDiscount = objDiscount
                    End If
                End If
            End If

            ''Net Discount 
            ''LEVEL 1: Use Standard Discount Or Template Col Disc %
            ''LEVEL 2: TLNetDiscDesc /Standard Discount Description or Template Description
            LastErrorPosition2 = "ValidateHeaderValues reading TLNetDiscDesc"
            objCellDiscDesc = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLNetDiscDesc)
            ' The description is filled whenever the discount cell produced a value, whether or
            ' not that discount turned out to be zero.
            If Not IsNothing(objCellValue) Then
                ' A blank description cell falls back to the fixed text "Discount Value".
                If objCellDiscDesc <> "" Then
                    .THNetDiscDesc = objCellDiscDesc
                Else
                    .THNetDiscDesc = "Discount Value"
                End If
            End If


            LastErrorPosition2 = "ValidateHeaderValues reading THPayType Stage 1"
            ' Payment handling runs only when the TLPayAmt tag is in the template. The amount is
            ' rounded to 2 decimal places before use, so a value that rounds to zero skips the
            ' method, reference and nominal steps below.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLPayAmt) Then
                .THPayAmt = acc.curDB.functions.roundDp(transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLPayAmt), 2)
                .THPayMethod = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLPayMethod)

                ' Only a non-zero amount leads to the method, reference and bank nominal steps
                ' below.
                If .THPayAmt <> 0 Then
                    'get method
                    If Not IsNothing(.THPayMethod) Then
                        ' A payment with no method cell still carries on to the reference and
                        ' nominal steps below, with THPayMethod left as Nothing.
                        LastErrorPosition2 = "ValidateHeaderValues reading THPayMethod Stage 2"
                        'check if needs to extract code
                        Globals.Tools.Text.ExtractCodeIfNeedBe(.THPayMethod, ",")

                        '1) Only SI / SC can have transaction based payment methods.
                        '2) Only Customer has Net Discount.
                        If Not .SalePurchTrans.header.IsCustomer Then
                            ' Payments are customer-only, so any supplier transaction with a
                            ' payment method ends here before the method is looked up.
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                            MsgBox("A Purchase Order cannot have payment " & transHeaderMappings.LastCellRef, vbCritical, ApplicationName)
                            Return False


                        ElseIf Not acc.curDB.lookup.SopPaymentMethod.validate(.THPayMethod, errorMsg) Then
                            ' For customers the method must exist as a sales order payment method;
                            ' errorMsg holds the lookup's own explanation and is shown unchanged.
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                            MsgBox(errorMsg, vbCritical, ApplicationName)
                            Return False
                        End If

                    End If

                    ' Reached for any non-zero payment amount, after the method checks have passed
                    ' or have been skipped because no method was given.
                    LastErrorPosition2 = "ValidateHeaderValues reading THPayType Stage 6"
                    .THPayRef = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLPayRef)
                    ' A missing reference is stored as an empty string rather than Nothing.
                    If IsNothing(.THPayRef) Then .THPayRef = ""
                    ''recalcTransPayments
                    .THPaymentNominal = acc.curDB.lookup.SopPaymentMethod.getBankNominal(.THPayMethod)

                End If
            End If

            'LOCATION -200 2.1 has only, need to check 2.6
            LastErrorPosition2 = "ValidateHeaderValues reading THLoc"
            ' THWarehouse is not read from a cell in this method; it is checked only when it
            ' already holds a non-empty value.
            If .THWarehouse <> "" Then
                ' A failed location check leaves through Exit Function, which returns False like
                ' the explicit Return False paths.
                If Not acc.curDB.stock.lookup.location.validate(.THWarehouse, errorMsg) Then
                    Dim strLoc As String = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLWarehouse)
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                    MsgBox(errorMsg, vbCritical, ApplicationName)
                    Exit Function
                End If
            End If


            ' Additional charge 1 is read only when its type tag is mapped; the net amount is
            ' taken even if the type cell turns out to be blank.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLAddChargeType1) Then
                LastErrorPosition2 = "ValidateHeaderValues reading THAddChargeNet1"
                .THAddChargeNet1 = Globals.ConvertStringToDecimal(transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeNet1))
                LastErrorPosition2 = "ValidateHeaderValues reading THAddChargeType1"
                .THAddChargeType1 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeType1)
                ' The type cell's reference is captured immediately after reading the type, before
                ' TLAddChargeTxt1 is read further down. That later read moves LastCellRef on, so
                ' this order must be kept.
                .THAddChargeTypeLastRef1 = transHeaderMappings.LastCellRef
                ' Customers validate the charge against the sales order charge list and suppliers
                ' against the purchase order list. On success a blank description defaults to the
                ' charge type code.
                If Not IsNothing(.THAddChargeType1) Then
                    If .SalePurchTrans.header.IsCustomer Then
                        If Not acc.curDB.stock.lookup.SOPaddCharge.validate(.THAddChargeType1, errorMsg) Then
                            ' LastCellRef still points at the type cell here, because the
                            ' description cell is only read on the success branch.
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                            MsgBox(errorMsg, vbCritical, ApplicationName)
                            Exit Function
                        Else
                            .THAddChargeTxt1 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeTxt1)
                            ' A blank description cell yields the charge type itself as the text.
                            If .THAddChargeTxt1 = "" Then .THAddChargeTxt1 = .THAddChargeType1
                        End If
                    Else
                        'PURCHASE SIDE
                        If Not acc.curDB.stock.lookup.POPaddCharge.validate(.THAddChargeType1, errorMsg) Then
                            ' Same rejection as the sales branch, but after the purchase order
                            ' charge lookup.
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                            MsgBox(errorMsg, vbCritical, ApplicationName)
                            Exit Function
                        Else
                            .THAddChargeTxt1 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeTxt1)
                            If .THAddChargeTxt1 = "" Then .THAddChargeTxt1 = .THAddChargeType1

                        End If
                    End If

                End If
            End If

            ' Additional charge 2 follows exactly the same steps and rules as charge 1, using its
            ' own tags and fields.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLAddChargeType2) Then
                LastErrorPosition2 = "ValidateHeaderValues reading THAddChargeNet2"
                .THAddChargeNet2 = Globals.ConvertStringToDecimal(transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeNet2))
                LastErrorPosition2 = "ValidateHeaderValues reading THAddChargeType2"
                .THAddChargeType2 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeType2)
                .THAddChargeTypeLastRef2 = transHeaderMappings.LastCellRef
                If Not IsNothing(.THAddChargeType2) Then
                    If .SalePurchTrans.header.IsCustomer Then
                        If Not acc.curDB.stock.lookup.SOPaddCharge.validate(.THAddChargeType2, errorMsg) Then
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                            MsgBox(errorMsg, vbCritical, ApplicationName)
                            Exit Function
                        Else
                            .THAddChargeTxt2 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeTxt2)
                            If .THAddChargeTxt2 = "" Then .THAddChargeTxt2 = .THAddChargeType2
                        End If
                    Else
                        'PURCHASE SIDE
                        If Not acc.curDB.stock.lookup.POPaddCharge.validate(.THAddChargeType2, errorMsg) Then
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                            MsgBox(errorMsg, vbCritical, ApplicationName)
                            Exit Function
                        Else
                            .THAddChargeTxt2 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeTxt2)
                            If .THAddChargeTxt2 = "" Then .THAddChargeTxt2 = .THAddChargeType2

                        End If
                    End If

                End If
            End If

            ' Additional charge 3 repeats the charge 1 pattern with its own tags and fields.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLAddChargeType3) Then
                LastErrorPosition2 = "ValidateHeaderValues reading THAddChargeNet3"
                .THAddChargeNet3 = Globals.ConvertStringToDecimal(transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeNet3))
                LastErrorPosition2 = "ValidateHeaderValues reading THAddChargeType3"
                .THAddChargeType3 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeType3)
                .THAddChargeTypeLastRef3 = transHeaderMappings.LastCellRef
                If Not IsNothing(.THAddChargeType3) Then
                    If .SalePurchTrans.header.IsCustomer Then
                        If Not acc.curDB.stock.lookup.SOPaddCharge.validate(.THAddChargeType3, errorMsg) Then
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                            MsgBox(errorMsg, vbCritical, ApplicationName)
                            Exit Function
                        Else
                            .THAddChargeTxt3 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeTxt3)
                            If .THAddChargeTxt3 = "" Then .THAddChargeTxt3 = .THAddChargeType3
                        End If
                    Else
                        'PURCHASE SIDE
                        If Not acc.curDB.stock.lookup.POPaddCharge.validate(.THAddChargeType3, errorMsg) Then
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                            MsgBox(errorMsg, vbCritical, ApplicationName)
                            Exit Function
                        Else
                            .THAddChargeTxt3 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeTxt3)
                            If .THAddChargeTxt3 = "" Then .THAddChargeTxt3 = .THAddChargeType3

                        End If
                    End If

                End If
            End If

            ' Additional charge 4 repeats the charge 1 pattern with its own tags and fields.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLAddChargeType4) Then
                LastErrorPosition2 = "ValidateHeaderValues reading THAddChargeNet4"
                .THAddChargeNet4 = Globals.ConvertStringToDecimal(transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeNet4))
                LastErrorPosition2 = "ValidateHeaderValues reading THAddChargeType4"
                .THAddChargeType4 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeType4)
                .THAddChargeTypeLastRef4 = transHeaderMappings.LastCellRef
                If Not IsNothing(.THAddChargeType4) Then
                    If .SalePurchTrans.header.IsCustomer Then
                        If Not acc.curDB.stock.lookup.SOPaddCharge.validate(.THAddChargeType4, errorMsg) Then
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                            MsgBox(errorMsg, vbCritical, ApplicationName)
                            Exit Function
                        Else
                            .THAddChargeTxt4 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeTxt4)
                            If .THAddChargeTxt4 = "" Then .THAddChargeTxt4 = .THAddChargeType4
                        End If
                    Else
                        'PURCHASE SIDE
                        If Not acc.curDB.stock.lookup.POPaddCharge.validate(.THAddChargeType4, errorMsg) Then
                            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                            MsgBox(errorMsg, vbCritical, ApplicationName)
                            Exit Function
                        Else
                            .THAddChargeTxt4 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAddChargeTxt4)
                            If .THAddChargeTxt4 = "" Then .THAddChargeTxt4 = .THAddChargeType4

                        End If
                    End If

                End If
            End If

            ' Each extra line code is validated against the sales order charge list for both
            ' customers and suppliers. Any rejection stops validation and names the code and its
            ' cell.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLExtraLine1) Then
                .THExAddChrCode1 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLExtraLine1)
                Globals.Tools.Text.ExtractCodeIfNeedBe(.THExAddChrCode1, ",")

                If Not acc.curDB.stock.lookup.SOPaddCharge.validate(.THExAddChrCode1, errorMsg) Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("THExAddChrCode1 '" & .THExAddChrCode1 & "' (Extra Line Product is invalid) is invalid in cell " & transHeaderMappings.LastCellRef, vbCritical, ApplicationName)
                    Return False
                End If
            End If
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLExtraLine2) Then
                .THExAddChrCode2 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLExtraLine2)
                Globals.Tools.Text.ExtractCodeIfNeedBe(.THExAddChrCode2, ",")
                If Not acc.curDB.stock.lookup.SOPaddCharge.validate(.THExAddChrCode2, errorMsg) Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("THExAddChrCode2 '" & .THExAddChrCode2 & "' (Extra Line Product is invalid) is invalid in cell " & transHeaderMappings.LastCellRef, vbCritical, ApplicationName)
                    Return False
                End If

            End If
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLExtraLine3) Then
                .THExAddChrCode3 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLExtraLine3)
                Globals.Tools.Text.ExtractCodeIfNeedBe(.THExAddChrCode3, ",")
                If Not acc.curDB.stock.lookup.SOPaddCharge.validate(.THExAddChrCode3, errorMsg) Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("THExAddChrCode3 '" & .THExAddChrCode3 & "' (Extra Line Product is invalid) is invalid in cell " & transHeaderMappings.LastCellRef, vbCritical, ApplicationName)
                    Return False
                End If


            End If
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLExtraLine4) Then
                .THExAddChrCode4 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLExtraLine4)
                Globals.Tools.Text.ExtractCodeIfNeedBe(.THExAddChrCode4, ",")
                If Not acc.curDB.stock.lookup.SOPaddCharge.validate(.THExAddChrCode4, errorMsg) Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    MsgBox("THExAddChrCode4 '" & .THExAddChrCode4 & "' (Extra Line Product is invalid) is invalid in cell " & transHeaderMappings.LastCellRef, vbCritical, ApplicationName)
                    Return False
                End If

            End If


            ''TLMessTop	1020
            ''Description	Message (Top)
            ''Full Description Message above transaction lines.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLMessageTop) Then
                LastErrorPosition2 = "ValidateHeaderValues reading THMessTop"
                ' Message texts are stored as read, with no length or content checks.
                .THMessTop = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLMessageTop)
            End If

            ''TLMessBot1	1021
            'Description	Message (Bottom 1)
            ''Full Description	Message below transaction 
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLMessageBottom1) Then
                LastErrorPosition2 = "ValidateHeaderValues reading THMessBot1"
                .THMessBot1 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLMessageBottom1)
            End If

            ''TLMessBot2	1022
            'Description	Message (Bottom 2)
            'Full Description	Message below transaction 
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLMessageBottom2) Then
                LastErrorPosition2 = "ValidateHeaderValues reading THMessBot2"
                .THMessBot2 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLMessageBottom2)
            End If

            ''TLManDocRef
            LastErrorPosition2 = "ValidateHeaderValues reading THManDocRef"
            ' These reference fields are read without a mapping check, unlike the exchange rate,
            ' settlement and priority fields below.
            .THManDocRef = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLManualDocRef)

            ''TLCustOrderNumber
            LastErrorPosition2 = "ValidateHeaderValues reading THCustRef"
            .THCustRef = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLCustOrderNumber)

            ''TLCustOrderNumber
            LastErrorPosition2 = "ValidateHeaderValues reading THCustRef2"
            .THCustRef2 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLCustOrderNumberCode)


            ''TLExchangeRate
            LastErrorPosition2 = "ValidateHeaderValues reading THExchangeRate"
            ' The exchange rate is only overwritten when its tag is mapped, so an unmapped tag
            ' leaves the header's existing rate in place.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLExchangeRate) Then .THExchangeRate = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLExchangeRate)

            ''------------------Header Delivery Details' ------------------
            ''also in header object two properites we need to determine
            ''THDelAlter(Boolean) 
            ''THPostalAlter (Boolean)

            ''TLDeliveryName
            LastErrorPosition2 = "ValidateHeaderValues reading THDelName"
            ' Delivery and postal details are copied straight from the cells with no validation,
            ' apart from the country.
            .THDelName = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryName)


            ''TLPostalName
            LastErrorPosition2 = "ValidateHeaderValues reading THPostalName"
            .THPostalName = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLPostalName)


            ''TLDeliveryAddress1
            LastErrorPosition2 = "ValidateHeaderValues reading THDelAdd1"
            .THDelAdd1 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryAddress1)


            ''TLDeliveryAddress2
            LastErrorPosition2 = "ValidateHeaderValues reading THDelAdd2"
            .THDelAdd2 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryAddress2)

            ''TLDeliveryAddress3
            LastErrorPosition2 = "ValidateHeaderValues reading THDelAdd3"
            .THDelAdd3 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryAddress3)

            ''TLDeliveryAddress4
            LastErrorPosition2 = "ValidateHeaderValues reading THDelAdd4"
            .THDelAdd4 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryAddress4)


            ''TLDeliveryCity
            LastErrorPosition2 = "ValidateHeaderValues reading THDelCity"
            .THDelCity = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryCity)

            ''TLDeliveryCounty
            LastErrorPosition2 = "ValidateHeaderValues reading THDelCounty"
            .THDelCounty = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryCounty)

            ''TLDeliveryPostCode
            LastErrorPosition2 = "ValidateHeaderValues reading THDelPostcode"
            .THDelPostcode = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryPostCode)
            ''TLDeliveryCountry
            LastErrorPosition2 = "ValidateHeaderValues reading THDelCountry"
            ' The delivery country cell goes through countryCode.getNameByCodeOrName before it is
            ' stored, instead of being copied raw.
            .THDelCountry = acc.curDB.lookup.countryCode.getNameByCodeOrName(transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryCountry))

            LastErrorPosition2 = "ValidateHeaderValues reading THDelContact"
            .THDelContact = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryContact)

            LastErrorPosition2 = "ValidateHeaderValues reading THDelEmailAddress"
            .THDelEmailAddress = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryEmail)

            LastErrorPosition2 = "ValidateHeaderValues reading THDelFaxNo"
            .THDelFaxNo = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryFax)


            ''TLDeliveryTelephoneNumber	121
            ''TLDeliveryTelephoneNumber	Delivery Telephone Number	121	0	DN									Header	S	Charact	20		40200	Option	D	TLHead	Delivery Telephone Number	Delivery a/c This Layout

            LastErrorPosition2 = "ValidateHeaderValues reading THDelTelephoneNo"
            ' The telephone number is copied without any format checks.
            .THDelTelephoneNo = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLDeliveryTelephoneNumber)


            ''------------------------------
            ''Invoice Side (THInvAlter)
            '' THINVName
            LastErrorPosition2 = "ValidateHeaderValues reading THInvName"
            ' Invoice address fields are copied the same way as the delivery ones, again with only
            ' the country going through a lookup.
            .THInvName = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLInvoiceName)

            ''THINVAdd1 -> THINVPostcode
            LastErrorPosition2 = "ValidateHeaderValues reading THInvAdd1"
            .THInvAdd1 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLInvoiceAddress1)
            LastErrorPosition2 = "ValidateHeaderValues reading THInvAdd2"
            .THInvAdd2 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLInvoiceAddress2)
            LastErrorPosition2 = "ValidateHeaderValues reading THInvAdd3"
            .THInvAdd3 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLInvoiceAddress3)
            LastErrorPosition2 = "ValidateHeaderValues reading THInvAdd4"
            .THInvAdd4 = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLInvoiceAddress4)

            LastErrorPosition2 = "ValidateHeaderValues reading THINVCity"
            .THINVCity = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLInvoiceCity)
            LastErrorPosition2 = "ValidateHeaderValues reading THINVCounty"
            .THINVCounty = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLInvoiceCounty)
            LastErrorPosition2 = "ValidateHeaderValues reading THINVPostcode"
            .THINVPostcode = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLInvoicePostCode)
            'get the ccde and find name
            '

            LastErrorPosition2 = "ValidateHeaderValues reading THINVCountry"
            ' The invoice country uses the same getNameByCodeOrName lookup as the delivery
            ' country.
            .THINVCountry = acc.curDB.lookup.countryCode.getNameByCodeOrName(transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLInvoiceCountry))

            LastErrorPosition2 = "ValidateHeaderValues reading THSetDays"
            ' Settlement days, settlement percent and order priority are overwritten only when
            ' their tags are mapped; otherwise existing header values stay.
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLSettlTermDays) Then .THSetDays = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLSettlTermDays)

            LastErrorPosition2 = "ValidateHeaderValues reading THSetDisc"
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLSettlTermPercent) Then .THSetDisc = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLSettlTermPercent)

            'TLOrderPriority
            LastErrorPosition2 = "ValidateHeaderValues reading THOrderPriority"
            If transHeaderMappings.IsHeaderTagIDMapped(zTagIDS.TLOrderPriority) Then .THOrderPriority = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLOrderPriority)


            ''analysiscodes
            For aCtr As Integer = 1 To 20
                LastErrorPosition2 = "ValidateHeaderValues reading THAnal" & aCtr + 1
                ' Analysis tags are addressed by offset from TLAnal1, so this loop relies on
                ' TLAnal1 to TLAnal20 having consecutive IDs. For example, aCtr = 1 reads TLAnal1
                ' and aCtr = 20 reads TLAnal1 + 19.
                Dim strAnal As String = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLAnal1 + aCtr - 1)

                ' A blank or missing cell compares equal to "" in VB, so it is skipped and leaves
                ' that THAnal slot unchanged.
                If strAnal <> "" Then
                    ' Analysis values are validated and stored only for the order and invoice
                    ' module. For any other module, even a non-blank value is neither checked nor
                    ' stored.
                    If .SalePurchTrans.header.IsOrderInvoiceModule Then
                        If .SalePurchTrans.header.IsCustomer Then

                            ' Customers are validated against the sales order and invoicing
                            ' analysis area, using aCtr as the analysis slot number.
                            If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, aCtr, strAnal) Then
                                .THAnal(aCtr) = strAnal
                            Else
                                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                                MsgBox("Invalid TLAnal" & aCtr & " in Cell " & transHeaderMappings.LastCellRef & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values", vbCritical, ApplicationName)

                                Return False
                            End If
                        Else
                            ' Suppliers are validated against the purchase order document analysis
                            ' area, using the same slot numbering.
                            If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, aCtr, strAnal) Then
                                .THAnal(aCtr) = strAnal
                            Else
                                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                                MsgBox("Invalid TLAnal" & aCtr & " in Cell " & transHeaderMappings.LastCellRef & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values", vbCritical, ApplicationName)

                                Return False
                            End If

                        End If
                    End If
                End If
            Next

            ' Spare text, bit, number and date fields each fill slots 1 to 3 from tags at offsets
            ' 0 to 2. The loops therefore depend on each group of three tag IDs being consecutive.
            ' None of these values is validated.
            For ctr As Integer = 0 To 2
                LastErrorPosition2 = "ValidateHeaderValues reading THSpareText" & ctr + 1
                .THSpareText(ctr + 1) = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLSpareTxt1 + ctr)
            Next
            For ctr As Integer = 0 To 2
                LastErrorPosition2 = "ValidateHeaderValues reading THSpareBit" & ctr + 1

                .THSpareBit(ctr + 1) = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLSpareBit1 + ctr)
            Next
            For ctr As Integer = 0 To 2
                LastErrorPosition2 = "ValidateHeaderValues reading THSpareNumber" & ctr + 1

                .THSpareNumber(ctr + 1) = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLSpareNumber1 + ctr)
            Next
            For ctr As Integer = 0 To 2
                LastErrorPosition2 = "ValidateHeaderValues reading THSpareDate" & ctr + 1

                .THSpareDate(ctr + 1) = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLSpareDate1 + ctr)
            Next


            ''Banking Stuff
            LastErrorPosition2 = "ValidateHeaderValues reading THBankAccList"
            ''TLBankAccountList	227
            '' TLBankAccountList	Bank Account List (Sage Pay E-Commerce)	227	0	DN				Yes			Header	S	Charact	40		45000	Option	D	TLHead	Bank Account List (Sage Pay E-Commerce)	Additional information taken from the list Sage Pay has provided for this transaction
            .THBankAccList = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLBankAccountList)
            ' Bank account details are copied without any checks.
            LastErrorPosition2 = "ValidateHeaderValues reading THBankAcc"
            '' TLBankAccount	 235
            '' TLBankAccount	Bank Account	235	0	DN						Header	S	Charact	20		45050	Option	D	TLHead	Bank Account	Additional bank account information requested by Sage Pay for this transaction

            .THBankAcc = transHeaderMappings.GetHeaderCellValueByTagID(zTagIDS.TLBankAccount)


            'TLHeMiscCharge1 (selling price but the code here covers purchasing as well).

            userDefinableHeader.scanForHeaderValues(1)
            ''value headers



            LastErrorPosition2 = "ValidateHeaderValues Done"
            ' Reached only after every stage above, including the user-definable header scan, has
            ' completed without returning.
            blnOK = True


        End With

        ' The True here is the only success result this method produces.
        Return blnOK

    End Function


#End Region

End Class
