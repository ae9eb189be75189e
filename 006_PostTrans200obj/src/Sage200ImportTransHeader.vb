' Holds the header-level state of one sale or purchase transaction read from the active Excel
' sheet, and fills part of it from the sheet and the Sage 200 ledgers.
' GetAccountAndTransTypeIfNeedBe resolves the transaction type first, from a mapped column on the
' given row or a mapped header cell. It hands that type to the shared SalePurchTrans object and
' derives the order, order/invoice and sales-side flags from the result. Only then does it resolve
' the account code the same way. The type decides whether the customer or the supplier ledger is
' read, and that record's tax, nominal, currency, terms, settlement and credit figures are copied
' into the Acc fields. Last it reads the warehouse for the stock location lookup; the public
' fields keep their values between calls, so anything a call does not reach still holds what an
' earlier call left.
Imports System.Windows.Forms


Imports Sage.Accounting.Commercials

Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Accounting.Exceptions.TSE
Imports Sage.Manufacturing.AccountsBusinessObjects

''' <summary>
''' Callers read and write the public fields directly; most start as empty text, zero or False.
''' </summary>
Public Class Sage200ImportTransHeader
    Public PostingTypeToUsage As String = ""

    ''' <summary>
    ''' Re-initialised with init(False) on every call to GetAccountAndTransTypeIfNeedBe before its
    ''' type is set, so its header type, layout and customer/supplier side come from the latest
    ''' call.
    ''' </summary>
    Public SalePurchTrans As New Sage200postSalePurchTrans

    Public THTaxIsOveridden As Boolean = False
    Public TransactionHasStock As Boolean = False
    Public AccDefaultTaxCode As String = ""
    Public AccUse_DefaultTaxCode As Boolean = False
    Public hasRoundingErrors As Boolean = False
    Public hasRoundingErrors_TLTaxManTotAmount As Boolean = False
    Public hasRoundingErrors_THPayAmt As Boolean = False

    Public hasRoundingErrors_TLTotIncluOfTax As Boolean = False
    Public hasRoundingErrors_TLUnitPrice As Boolean = False
    Public hasRoundingErrors_TLTaxCalculation As Boolean = False

    Public AccDefaultNominalCode As String = ""
    Public AccDefaultNominalCostCentreCode As String = ""
    Public AccDefaultNominalDepartmentCode As String = ""

    Public AccCurrencyCode As String = ""
    Public AccCountryCode As String = ""

    Public AccSettlementDiscPerc As Decimal = 0
    Public AccSettlementDueDays As Long = 0

    Public AccAccountAvCredit As Decimal = 0
    Public AccBalance As Decimal = 0
    Public AccCreditLimit As Decimal = 0
    Public AccPaymentDaysAdd As Long = 0
    Public AccPaymentTermsBasis As Integer = 0

    Public AccName As String = ""

    Public IsOrderInvoiceModuleTransaction As Boolean = False
    Public isSalesSide As Boolean = False
    Public IsOrder As Boolean = False

    Public THAccCode As String = ""
    Public THManDocRef As String = ""
    Public THCustRef As String = ""
    Public THCustRef2 As String = ""

    Public THTransDate As Date = DateSerial(1900, 1, 1)

    Public THDueDelDate As Date = DateSerial(1900, 1, 1)
    Public THPromDelDate As Date = DateSerial(1900, 1, 1)

    Public THWarehouse As String = ""
    Public needToCreateLocation As Boolean = False
    Public THRoundGrossTo As Decimal = 0D
    Public THRoundGrossToIsMapped As Boolean = False

    Public THProject As String = ""
    Public THCostCode As String = ""

    Public HasJobEntries As Boolean = False
    Public HasSerialBatch As Boolean = False

    Public ErrorCount As Long = 0


    Public TransactionRef As String = ""

    Public THExchangeRate As Decimal = -999

    Public THCurCode As String = ""

    Public THPayMethod As String = ""
    Public THPayAmt As Decimal = 0
    Public THPayRef As String = ""
    ''' <summary>
    ''' Unlike its neighbours this field has no initialiser, so it starts as Nothing; VB's = and
    ''' &lt;&gt; treat Nothing as equal to "", but string methods called on it would throw.
    ''' </summary>
    Public THPaymentNominal As String
    Public paymentTypeSetInLine As Boolean = False

    Public UsesInclusiveTax As Boolean = False

    Public THDelName As String = ""
    Public THPostalName As String = ""

    'NOTE: If you add data here DO NOT FORGET TO DO GetExcelDeliveryAddressFromRef which gets the delivery details

    Public THDelAdd1 As String = ""
    Public THDelAdd2 As String = ""
    Public THDelAdd3 As String = ""
    Public THDelAdd4 As String = ""
    Public THDelCity As String = ""
    Public THDelCounty As String = ""
    Public THDelPostcode As String = ""
    Public THDelCountry As String = ""
    Public THDelContact As String = ""
    Public THDelEmailAddress As String = ""
    Public THDelFaxNo As String = ""
    Public THDelTelephoneNo As String = ""


    Public THInvName As String = ""

    Public THInvAdd1 As String = ""
    Public THInvAdd2 As String = ""
    Public THInvAdd3 As String = ""
    Public THInvAdd4 As String = ""
    Public THINVCity As String = ""
    Public THINVCounty As String = ""
    Public THINVPostcode As String = ""
    Public THINVCountry As String = ""

    Public THSetDays As Decimal = -999
    Public THSetDisc As Decimal = -999

    ''' <summary>
    ''' A bound of 20 gives 21 slots, indices 0 to 20.
    ''' </summary>
    Public THAnal() As String = New String(20) {}
    Public THOrderPriority As String = ""
    ''' <summary>
    ''' Each spare array here has bound 4, so five slots, indices 0 to 4; the Boolean, Long and Date
    ''' arrays start at False, 0 and the default Date.
    ''' </summary>
    Public THSpareText() As String = New String(4) {}
    Public THSpareBit() As Boolean = New Boolean(4) {}
    Public THSpareNumber() As Long = New Long(4) {}
    Public THSpareDate() As Date = New Date(4) {}

    Public THMessBot1 As String = ""
    Public THMessBot2 As String = ""
    Public THMessTop As String = ""

    Public THAddChargeNet1 As Decimal = 0
    Public THAddChargeType1 As String = ""

    Public THAddChargeNet2 As Decimal = 0
    Public THAddChargeType2 As String = ""

    Public THAddChargeNet3 As Decimal = 0
    Public THAddChargeType3 As String = ""

    Public THAddChargeNet4 As Decimal = 0
    Public THAddChargeType4 As String = ""

    Public THAddChargeTypeLastRef1 As String = ""
    Public THAddChargeTypeLastRef2 As String = ""
    Public THAddChargeTypeLastRef3 As String = ""
    Public THAddChargeTypeLastRef4 As String = ""

    Public THAddChargeTxt1 As String = ""
    Public THAddChargeTxt2 As String = ""
    Public THAddChargeTxt3 As String = ""
    Public THAddChargeTxt4 As String = ""
    Public THNetDiscount As Decimal = 0
    Public THNetDiscDesc As String = ""

    Public THExAddChrCode1 As String = ""
    Public THExAddChrCode2 As String = ""
    Public THExAddChrCode3 As String = ""
    Public THExAddChrCode4 As String = ""

    Public THBankAccList As String = ""
    Public THBankAcc As String = ""

    Public taxRoundingAdjustment As Decimal = 0


    ''' <summary>
    ''' Returns True when no account record was loaded and False only when the customer or supplier
    ''' record was found. It therefore also returns True after a type-only call, for 'Tip:' account
    ''' text and when acc is Nothing. The ByRef arguments hand back whether SetType rejected the
    ''' type and the cell references the type and account were read from. A row of 0 or less skips
    ''' the per-row columns and uses only the mapped header cells.
    ''' </summary>
    Public Function GetAccountAndTransTypeIfNeedBe(ByRef THTransTypeIsINVALID As Boolean, ByRef THTransTypeLastRef As String, ByRef THAccCodeLastRef As String, ByVal row As Long, Optional JustGetTransactionType As Boolean = False, Optional UseSameAccountAsBeforeIfNeedBe As String = "", Optional andScanUpColumnForValues As Boolean = True, Optional doNotMoanAboutNoAccountCode As Boolean = False) As Boolean
        'returns True - didnt find it, FALSE - Found it
        GetAccountAndTransTypeIfNeedBe = True


        ' Runs first on every call, ahead of every templateStructure and transHeaderMappings read
        ' below.
        templateStructControl.ReadTransHeaderStructureAboveTagLine()

        ' LastErrorPosition2 is overwritten at each stage with a stage label and, further on, the
        ' type, account or warehouse text, so its value shows how far the method got.
        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 1"


        Dim gotTransactionTypeControl As Boolean = False
        Dim TransactionTypeStr As String = ""

        ' Tag 3 is read as the transaction type. A row above the data area takes the type from the
        ' first data row. A row inside it reads its own cell and, if that is blank and scanning is
        ' allowed, fills it from the rows above, bounded by the first data row.
        If row > 0 Then
            Dim tag = templateStructure.tagDefinitions.GetTagByID(3)
            If tag.ExcelColumnNo > 0 Then
                If row < templateStructure.PostTrans_DataStartRow Then
                    TransactionTypeStr = UCase(excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_DataStartRow, tag.ExcelColumnNo))
                    Tools.Text.ExtractCodeIfNeedBe(TransactionTypeStr, ",")
                    ' A blank result leaves gotTransactionTypeControl False, so a mapped but empty
                    ' column still falls back to the header cell below.
                    If TransactionTypeStr <> "" Then
                        gotTransactionTypeControl = True
                    End If

                Else
                    TransactionTypeStr = UCase(excelHelper.ActiveSheetGetCellTextByRef(row, tag.ExcelColumnNo))
                    If TransactionTypeStr = "" And andScanUpColumnForValues Then
                        excelHelper.ActiveSheetGetValueFromColumnAndLookAbove(tag.ExcelColumnNo, TransactionTypeStr, row, templateStructure.PostTrans_DataStartRow, True)
                    End If
                    Tools.Text.ExtractCodeIfNeedBe(TransactionTypeStr, ",")
                    If TransactionTypeStr <> "" Then
                        gotTransactionTypeControl = True
                    End If
                End If

            End If
        End If

        ' Fallback is the header cell mapped to tag 3. If none is mapped, THTransTypeLastRef keeps
        ' the reference the caller passed in and that is read instead; an empty reference leaves
        ' the type empty.
        If gotTransactionTypeControl = False Then
            If transHeaderMappings.headerCells.ContainsKey(3) Then
                THTransTypeLastRef = transHeaderMappings.headerCells.Item(3).HeaderCellRef
            End If
            If THTransTypeLastRef <> "" Then

                TransactionTypeStr = CStr(excelHelper.ActiveSheetGetCellTextByRange(THTransTypeLastRef))
                PostTrans200obj.Tools.Text.ExtractCodeIfNeedBe(TransactionTypeStr, ",")


            End If
        End If


        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 2 TransactionTypeStr='" & TransactionTypeStr & "'"

        PostTrans200obj.Tools.Text.ExtractCodeIfNeedBe(TransactionTypeStr, ",")
        ' Left gives at most two characters, so a shorter type text is kept whole and an empty one
        ' stays empty.
        PostingTypeToUsage = Left(TransactionTypeStr, 2)
        SalePurchTrans.init(False)

        ' SetType returning False marks the type as invalid, but the flags below are still derived
        ' from whatever transType the header then holds.
        THTransTypeIsINVALID = Not SalePurchTrans.header.SetType(TransactionTypeStr)
        ' Anything not laid out as an invoice counts as an order/invoice module transaction; the
        ' setting below also forces SI and SC into that group.
        IsOrderInvoiceModuleTransaction = Not SalePurchTrans.header.IsInvoiceLayout

        Dim orderInvoiceOption As Boolean = False
        ' A1 sheet setting 59, read as a Boolean that defaults to False.
        orderInvoiceOption = CBool(a1SheetSettings.GetSettingA1(59, zA1SheetSettings.a1DataTypes.a1boolean, False))
        If orderInvoiceOption = True Then
            Select Case SalePurchTrans.header.transType
                Case Sage200postSalePurchTrans.Sage200SalePurchType.SI, Sage200postSalePurchTrans.Sage200SalePurchType.SC
                    IsOrderInvoiceModuleTransaction = True
            End Select
        End If

        ' Reset on every call so an earlier order type does not linger; only SO and PO set it.
        IsOrder = False
        Select Case SalePurchTrans.header.transType
            Case Sage200postSalePurchTrans.Sage200SalePurchType.SO, Sage200postSalePurchTrans.Sage200SalePurchType.PO
                IsOrder = True
        End Select

        isSalesSide = SalePurchTrans.header.IsCustomer


        ' Type-only calls stop here and return True, leaving the account, the Acc fields and the
        ' warehouse as earlier calls set them.
        If JustGetTransactionType Then
            Exit Function
        End If

        Dim THAccCodeStr As String = ""

        Dim gotAccountControl As Boolean = False
        ' Tag 4 is read as the account code. Unlike the type, a mapped column counts as found even
        ' when the cell and the rows above it are blank, so the header-cell fallback is then
        ' skipped and only UseSameAccountAsBeforeIfNeedBe can fill the gap.
        If row > 0 Then
            LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 3 (get Account from row) TransactionTypeStr='" & TransactionTypeStr & "'"

            Dim tag = templateStructure.tagDefinitions.GetTagByID(4)
            If tag.ExcelColumnNo > 0 Then
                THAccCodeStr = excelHelper.ActiveSheetGetCellTextByRef(row, tag.ExcelColumnNo)
                If THAccCodeStr = "" And andScanUpColumnForValues Then
                    excelHelper.ActiveSheetGetValueFromColumnAndLookAbove(tag.ExcelColumnNo, THAccCodeStr, row, templateStructure.PostTrans_DataStartRow, True)
                End If
                ' Hands the caller a column-letter-plus-row reference, such as B15 for row 15.
                THAccCodeLastRef = excelHelper.FuncGetColumnLetterFromNumber(tag.ExcelColumnNo) & row
                PostTrans200obj.Tools.Text.ExtractCodeIfNeedBe(THAccCodeStr, ",")
                gotAccountControl = True
            End If
        End If


        If gotAccountControl = False Then
            LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 4 TransactionTypeStr='" & TransactionTypeStr & "'"

            ' Same fallback as for the type: the header cell mapped to tag 4, or else the
            ' reference the caller passed in.
            If transHeaderMappings.headerCells.ContainsKey(4) Then
                THAccCodeLastRef = transHeaderMappings.headerCells.Item(4).HeaderCellRef
            End If
            If THAccCodeLastRef <> "" Then
                THAccCodeStr = CStr(excelHelper.ActiveSheetGetCellTextByRange(THAccCodeLastRef))
                PostTrans200obj.Tools.Text.ExtractCodeIfNeedBe(THAccCodeStr, ",")
            End If
        End If

        ' Used only when every other source gave an empty account code.
        If UseSameAccountAsBeforeIfNeedBe <> "" Then
            If THAccCodeStr = "" Then
                THAccCodeStr = UseSameAccountAsBeforeIfNeedBe
            End If
        End If

        ' With no acc object, no ledger is read and the return value stays True.
        If Not IsNothing(acc) Then


            LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5 TransactionTypeStr='" & TransactionTypeStr & "'"

            ' Account text beginning 'Tip:' is treated as no account: the exit returns True before
            ' THAccCode, the Acc fields or the warehouse are touched.
            If Left(THAccCodeStr, 4) = "Tip:" Then
                Exit Function
            End If

            '*** ACCOUNT ERROR / WARNING CHECKS
            '*** ACCOUNT DEFAULTS
            '*** ACCOUNT DEFAULT NOMINAL CODE
            'first set these to prevent past values staying active
            AccDefaultNominalCostCentreCode = ""
            AccDefaultNominalDepartmentCode = ""
            ' Stored before the lookup, so THAccCode holds the code even when the record is not
            ' found, and the message below names it.
            THAccCode = THAccCodeStr


            If SalePurchTrans.header.IsCustomer Then

                ' Customer side: the loaded record's fields are copied into the Acc fields, and
                ' the return value becomes False only on this success path.
                If acc.curDB.customer.GetRecord(THAccCode) Then
                    With acc.curDB.customer.rec
                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5a .DefaultTaxCode.Code THAccCode='" & THAccCode & "'"
                        ' CInt then CStr gives plain integer text, so a code of 05 becomes 5.
                        AccDefaultTaxCode = CStr(CInt(.DefaultTaxCode.Code))

                        ' Taken from the customer record here, whereas the supplier branch always
                        ' sets it True.
                        AccUse_DefaultTaxCode = .UseTaxCodeAsDefault

                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5b .DefaultNominalAccountNumber THAccCode='" & THAccCode & "'"
                        ' With a cost centre or department, the code becomes account/cost
                        ' centre/department with empty parts kept, so 4000, CC1 and no department
                        ' give 4000/CC1/. Otherwise it is the bare account number.
                        If .DefaultNominalCostCentre <> "" Or .DefaultNominalDepartment <> "" Then
                            AccDefaultNominalCode = .DefaultNominalAccountNumber & "/" & .DefaultNominalCostCentre & "/" & .DefaultNominalDepartment


                            AccDefaultNominalCostCentreCode = .DefaultNominalCostCentre
                            AccDefaultNominalDepartmentCode = .DefaultNominalDepartment

                        Else
                            AccDefaultNominalCode = .DefaultNominalAccountNumber
                        End If

                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5c AccDefaultNominalCode = THAccCode='" & THAccCode & "'"


                        ' The GL name is appended, so the final form is code, comma, space, name,
                        ' for example 4000/CC1/ followed by ', ' and the name.
                        AccDefaultNominalCode &= ", " & acc.curDB.gl.GetName(AccDefaultNominalCode, "", "")

                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5e AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID) THAccCode='" & THAccCode & "'"
                        AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID)
                        ' The '#INVALID' result falls back to the base currency, so this path
                        ' never leaves that marker in AccCurrencyCode.
                        If AccCurrencyCode = "#INVALID" Then
                            AccCurrencyCode = acc.curDB.sysSettings.baseCurrencyCode()
                        End If

                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5d .PaymentTermsDays THAccCode='" & THAccCode & "'"

                        AccPaymentDaysAdd = .PaymentTermsDays
                        AccPaymentTermsBasis = .PaymentTermsBasis

                        AccName = .Name

                        AccSettlementDiscPerc = .EarlySettlementDiscountPercent ' Early Settlement Discount 
                        AccSettlementDueDays = .EarlySettlementDiscountDays '  Early Settlement Discount Days 

                        AccCountryCode = .CountryCode.Code

                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5e SageLine200CustomerCreditRec = acc.curDB.customer.credit.GetCustomerBalance(acc.curDB.customer.rec) THAccCode='" & THAccCode & "'"
                        Dim customerBalance As SageLine200Customer.SageLine200CustomerCreditRec = acc.curDB.customer.credit.GetCustomerBalance(acc.curDB.customer.rec)
                        ' Available credit is the limit minus the balance, so a limit of 5000 with
                        ' a balance of 1200 gives 3800; a balance over the limit gives a negative
                        ' figure.
                        AccAccountAvCredit = customerBalance.CreditLimit - customerBalance.Balance
                        AccBalance = customerBalance.Balance
                        AccCreditLimit = customerBalance.CreditLimit
                    End With
                    GetAccountAndTransTypeIfNeedBe = False
                Else
                    ' Record not found: the return value stays True and the message shows unless
                    ' it is suppressed. Acc fields other than the just-cleared cost centre and
                    ' department codes keep their earlier values.
                    If Not doNotMoanAboutNoAccountCode Then
                        MsgBox("Cannot find account '" & THAccCode & "' thus cannot get account defaults which are needed to lookup price etc." & vbCrLf & vbCrLf & "So either set the Account Code in the Transaction Header or the current row if mapped.", MsgBoxStyle.Critical, ApplicationName)
                    End If
                End If
            Else

                ' The supplier side mirrors the customer side using the supplier ledger and
                ' GetSupplierBalance; the one difference is AccUse_DefaultTaxCode, which is set
                ' True whatever the record holds.
                If acc.curDB.supplier.GetRecord(THAccCode) Then
                    With acc.curDB.supplier.rec
                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51a .DefaultTaxCode.Code THAccCode='" & THAccCode & "'"
                        AccDefaultTaxCode = CStr(CInt(.DefaultTaxCode.Code))
                        AccUse_DefaultTaxCode = True

                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51b AccDefaultNominalCode = .DefaultNominalAccountNumber THAccCode='" & THAccCode & "'"
                        'just to make life a bit easier for the frameworks to just use nominal account and do a loopup
                        'if we have cost centre or dept then we create a combination codefor them (we assume again that it is allowed and
                        'not blocked by the dept/cc setting of the nominal account)
                        If .DefaultNominalCostCentre <> "" Or .DefaultNominalDepartment <> "" Then
                            AccDefaultNominalCode = .DefaultNominalAccountNumber & "/" & .DefaultNominalCostCentre & "/" & .DefaultNominalDepartment


                            AccDefaultNominalCostCentreCode = .DefaultNominalCostCentre
                            AccDefaultNominalDepartmentCode = .DefaultNominalDepartment

                        Else
                            AccDefaultNominalCode = .DefaultNominalAccountNumber
                        End If
                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51c AccDefaultNominalCode= THAccCode='" & THAccCode & "'"

                        AccDefaultNominalCode &= ", " & acc.curDB.gl.GetName(AccDefaultNominalCode, "", "")

                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51e AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID) THAccCode='" & THAccCode & "'"
                        AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID)
                        If AccCurrencyCode = "#INVALID" Then
                            AccCurrencyCode = acc.curDB.sysSettings.baseCurrencyCode()
                        End If

                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51d .PaymentTermsDays THAccCode='" & THAccCode & "'"
                        AccPaymentDaysAdd = .PaymentTermsDays
                        AccPaymentTermsBasis = .PaymentTermsBasis

                        AccName = .Name

                        AccSettlementDiscPerc = .EarlySettlementDiscountPercent ' Early Settlement Discount 
                        AccSettlementDueDays = .EarlySettlementDiscountDays '  Early Settlement Discount Days 

                        AccCountryCode = .CountryCode.Code

                        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51f SageLine200SupplierCreditRec = acc.curDB.supplier.credit.GetSupplierBalance(acc.curDB.supplier.rec) THAccCode='" & THAccCode & "'"
                        Dim SupplierBalance As SageLine200Supplier.SageLine200SupplierCreditRec = acc.curDB.supplier.credit.GetSupplierBalance(acc.curDB.supplier.rec)
                        AccAccountAvCredit = SupplierBalance.CreditLimit - SupplierBalance.Balance
                        AccBalance = SupplierBalance.Balance
                        AccCreditLimit = SupplierBalance.CreditLimit
                    End With

                    GetAccountAndTransTypeIfNeedBe = False
                Else
                    If Not doNotMoanAboutNoAccountCode Then
                        MsgBox("Cannot find account '" & THAccCode & "' thus cannot get account defaults which are needed to lookup price etc." & vbCrLf & vbCrLf & "So either set the Account Code in the Transaction Header or the current row if mapped.", MsgBoxStyle.Critical, ApplicationName)
                    End If
                End If
            End If
        End If


        'Now get translocation
        Dim warehouseStr As String = ""

        LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5 THDefaultLoc='" & TransactionTypeStr & "'"

        ' Tag 116 is read as the warehouse and, unlike tags 3 and 4, is checked for Nothing. The
        ' row cell is read without scanning upward, and THWarehouse is set from it even when the
        ' cell is blank.
        Dim tag1 = templateStructure.tagDefinitions.GetTagByID(116)

        If Not IsNothing(tag1) Then
            If tag1.ExcelColumnNo > 0 Then
                warehouseStr = excelHelper.ActiveSheetGetCellTextByRef(row, tag1.ExcelColumnNo)
                PostTrans200obj.Tools.Text.ExtractCodeIfNeedBe(warehouseStr, ",")
                THWarehouse = warehouseStr 'needed for lookups - like tax

            End If
        End If

        ' A blank row value falls back to the header cell mapped to 116. THWarehouse is
        ' overwritten only when the column is mapped or that header reference is non-empty;
        ' otherwise it keeps its previous value.
        If warehouseStr = "" Then
            If transHeaderMappings.headerCells.ContainsKey(116) Then
                Dim warehouseCellRef As String = transHeaderMappings.headerCells.Item(116).HeaderCellRef
                If warehouseCellRef <> "" Then
                    warehouseStr = CStr(excelHelper.ActiveSheetGetCellTextByRange(warehouseCellRef))
                    PostTrans200obj.Tools.Text.ExtractCodeIfNeedBe(warehouseStr, ",")
                    THWarehouse = warehouseStr
                End If
            End If
        End If


        ' Reached on every call that gets past the type-only and 'Tip:' exits, including when the
        ' account was not found, using whatever THWarehouse now holds.
        acc.curDB.stock.lookup.location.setHOMEifNoLocations(THWarehouse)

    End Function

End Class
