' Tag IDs the importers refer to by name. Each value is the TagID of the tag with that role in
' the template type's tag file (Tags\<TYPECODE>.xml); the files carry the same numbers.

''' <summary>
''' SAGE200CUST tags (ImportSage200cust). Same numbering as SAGE200SUPP and the customer extract.
''' </summary>
Public Enum eBitwisevatCustomer
    CuCode = 8
    CuName = 9
    CuCurrency = 11
    CuCreditLimit = 12
    CuOnHold = 14
    CuAddressLine1 = 16
    CuAddressLine2 = 17
    CuAddressLine3 = 18
    CuAddressLine4 = 19
    CuAddressTown = 20
    CuAddressCounty = 21
    CuAddressPOSTCODE = 22
    CuAddressCountry = 23
    ' Contact tags 25 to 94 are written by the contact helper, so their Case does nothing.
    CuTELADD = 25
    CuCONTNAME = 26
    CuTELCODE = 30
    CuTELNO = 38
    CuFAXCODE = 42
    CuFAXNO = 50
    CuVATCode = 97
    CuFLAGS = 101
    CuNOMCode = 103
    CuCCDeptCode = 104
    CuREG = 105
    CuSageCUSTTYPE = 128
    CuPaymentDueFrom = 132
    CuSageCUSTREFSMX = 141
    CuSageCUSTREFSMZ = 142
    CuSageCUSTREFSNT = 143
    CuTERMSAGREED = 145
    CuSageCUSTREFSNP = 146
    CuNOMAccountRevenue = 148
    CuNOMAccountVAT = 149
    CuNOMPreviousYrAcc = 150
    CuSTDPriceBand = 156
    CuSTDDiscountGroup = 157
    CuSTDOrderValueDiscount = 158
    CuHeadOffice = 160
    CuMakeHeadOfficeAccount = 161
    CuCountryCode = 178
    CuAccountStatus = 179
    CuContMobileCCode = 310
    CuContMobileAreaCode = 320
    CuContMobileSubsNo = 330
    CuContFAXCCode = 340
    CuContFAXAreaCode = 350
    CuContFAXSubsNo = 360
    CuWEBSITE = 370
End Enum

''' <summary>
''' SAGE200STKBIN tags (ImportSage200stkBin and ExtractLineStkBin).
''' </summary>
Public Class zTagGen
    Public Enum zTagEnum
        Sage200stkBin = 1
        SbCRC = 2
        SbID = 8
        SbStkCode = 16
        SbLoc = 18
        SbLocMin = 19
        SbLocMax = 20
        SbLocReorder = 21
        SbLocBin = 23
        SbLocBinPri = 24
        SbInStk = 26
        SbNewInStk = 28
        SbBatSerial = 39
        SbSupplier = 42
        SbMovIn = 44
        SbMovOut = 45
        SbDelete = 46
    End Enum
End Class

''' <summary>
''' The stock bin importer also names the same set as tagDefinitions.zTagEnum.
''' </summary>
Public Class tagDefinitions
    Inherits zTagGen
End Class

''' <summary>
''' Line tags Sage200Import_Tran_Top reads for several transaction types.
''' </summary>
Public Enum zTagNo
    TLNet = 5
    TLRef = 6
    TLStock = 6
    TLNominalCode = 6
    TLDesc = 7
    TLAmountCol = 13
    TLDebit = 29
    TLCredit = 30
    Projdebitcol = 29
    Projcreditrcol = 30
    zFileOutPutByHeader = 1038
End Enum

''' <summary>
''' Tags whose true value starts a new transaction (zTransactionFunctions.shouldForceNewTransaction).
''' SAGE200TRANS passes ProjDescrip Or LineNotes, which is LineNotes.
''' </summary>
Public Enum zImportCols
    ProjDescrip = 1040
    LineNotes = 1041
    ProjLineNotes = 1041
End Enum

''' <summary>
''' SAGE200TRANS header tags (Sage200Import_Trans ValidateHeaderValues).
''' </summary>
Public Enum zTagIDS
    TLCompanyCode = -10
    TLQty = 10
    TLDueDate = 13
    TLCustOrderNumber = 14
    TLInvoiceAddress1 = 50
    TLInvoiceAddress2 = 51
    TLInvoiceCity = 52
    TLInvoiceCounty = 53
    TLInvoicePostCode = 54
    TLDeliveryContact = 57
    TLDeliveryAddress1 = 58
    TLDeliveryAddress2 = 59
    TLDeliveryCity = 60
    TLDeliveryCounty = 61
    TLDeliveryPostCode = 62
    TLProject = 64
    TLProjectCostCode = 65
    TLDeliveryAddress3 = 66
    TLDeliveryAddress4 = 67
    TLInvoiceAddress3 = 68
    TLInvoiceAddress4 = 69
    TLPayAmt = 73
    TLPayRef = 74
    TLPayMethod = 76
    TLTransactionDate = 79
    TLTaxManTotAmount = 35
    TLExchangeRate = 103
    TLCustOrderNumberCode = 113
    TLPromiseDeliveryDate = 114
    TLManualDocRef = 115
    TLWarehouse = 116
    TLOrderPriority = 117
    TLDeliveryCountry = 118
    TLDeliveryName = 119
    TLDeliveryFax = 120
    TLDeliveryTelephoneNumber = 121
    TLInvoiceName = 122
    TLInvoiceCountry = 123
    TLAnal1 = 124
    TLSpareTxt1 = 144
    TLSpareBit1 = 147
    TLSpareNumber1 = 150
    TLSpareDate1 = 153
    TLSettlTermDays = 198
    TLSettlTermPercent = 199
    TLAddChargeType1 = 201
    TLAddChargeType2 = 202
    TLAddChargeType3 = 203
    TLAddChargeType4 = 204
    TLAddChargeNet1 = 205
    TLAddChargeNet2 = 206
    TLAddChargeNet3 = 207
    TLAddChargeNet4 = 208
    TLAddChargeTxt1 = 221
    TLAddChargeTxt2 = 222
    TLAddChargeTxt3 = 223
    TLAddChargeTxt4 = 224
    TLTotIncluOfTaxAmount = 226
    TLPostalName = 229
    TLRoundGrossTo = 232
    TLBankAccount = 235
    TLBankAccountList = 236
    TLNetDiscount = 1025
    TLNetDiscDesc = 1026
    TLDeliveryEmail = 1035
    TLExtraLine1 = 1042
    TLExtraLine2 = 1043
    TLExtraLine3 = 1044
    TLExtraLine4 = 1045
    TLMessageTop = 1046
    TLMessageBottom1 = 1047
    TLMessageBottom2 = 1048
End Enum

''' <summary>
''' SAGE200TRANS line tags of the edit import (Sage200Import_EditTrans); the edit extract writes
''' the same IDs.
''' </summary>
Public Enum tagIDs
    TLLoc = 5
    TLStock = 6
    TLDesc = 7
    TLQty = 10
    TLUnitPrice = 11
    TLNomCode = 24
    TLDep = 25
    TLReqDelDate = 27
    TLPickListComment = 32
    TLLineType = 33
    TLTaxCode = 36
    TLTaxAmount = 37
    TLDiscValue = 39
    TLDiscPerc = 40
    TLDispatchListComment = 46
    TLQtyAlloc = 108
    TLCC = 112
    TLAnal1 = 158
    TLAnal2 = 159
    TLAnal3 = 160
    TLAnal4 = 161
    TLAnal5 = 162
    TLAnal6 = 163
    TLAnal7 = 164
    TLAnal8 = 165
    TLAnal9 = 166
    TLAnal10 = 167
    TLAnal11 = 168
    TLAnal12 = 169
    TLAnal13 = 170
    TLAnal14 = 171
    TLAnal15 = 172
    TLAnal16 = 173
    TLAnal17 = 174
    TLAnal18 = 175
    TLAnal19 = 176
    TLAnal20 = 177
    TLSpareTxt1 = 179
    TLSpareTxt2 = 180
    TLSpareTxt3 = 181
    TLSpareBit1 = 182
    TLSpareBit2 = 183
    TLSpareBit3 = 184
    TLSpareNumber1 = 185
    TLSpareNumber2 = 186
    TLSpareNumber3 = 187
    TLSpareDate1 = 188
    TLSpareDate2 = 189
    TLSpareDate3 = 190
    TLPromDate = 191
    TLAddChType = 195
    TLCostPrice = 196
    TLEdLineID = 237
    TLEdCommand = 242
End Enum

''' <summary>
''' SAGE200TRANS line warehouse (Sage200Import_Trans).
''' </summary>
Public Enum accTRANSLines_Enum
    Warehouse = 5
End Enum

''' <summary>
''' SAGE200STK stock code (SageLine200StkAnalysis).
''' </summary>
Public Enum TagID_Stock
    Item_Code = 8
End Enum

''' <summary>
''' SAGE200MANBOMITEM tags (ImportSage200manBOMLines and Sages200ExtractManBOMitem).
''' </summary>
Partial Public Class ImportSage200manBOMLines
    Public Enum TagID
        processedToSage200 = 1
        saveCRCfromImport = 2
        confirmRecord = 3
        parent = 8
        PART_SEQ = 9
        billRecord = 10
        stockRecord = 11
        description = 12
        unitOfMeasure = 13
        Qty = 14
        routingID = 15
        Rec_WC = 16
        OPER_NO = 17
        stop_input_Component = 18
        costPrice = 19
        Instructions = 22
        docRecord = 24
        notes = 26
        BOMversion = 28
        opt_W_sub = 29
        prompt_for_start_qty = 30
        opt_overlap_qty = 31
        shrinkageRate = 32
        opt_overlap_qty_percent = 33
        opt_runtime_hrs_def = 34
        opt_runtime_min_def = 35
        opt_runtime_sec_def = 36
        opt_delay_hrs_def = 37
        opt_delay_min_def = 38
        opt_delay_sec_def = 39
    End Enum
End Class

''' <summary>
''' SAGE200PROJITEM tags (ImportSage200projItem). "Depart" is the cost centre slot and "Job" the
''' department slot, as validateWithCcDep takes them.
''' </summary>
Public Enum tagTYPES
    AITEMProjItemCode = 8
    AITEMHadCOSTITEMCOSTCODE = 9
    AITEMCostItemTypeCode = 12
    AITEMProjItemUnitOfMeasureCode = 28
    AITEMTnMPricingRuleCode = 31
    AITEMStockPricingRuleCode = 32
    AITEMOtherCostsPricingRuleCode = 33
    AITEMExpenseNominalCode = 40
    AITEMRevenueNominalCode = 41
    AITEMWIPNominalCode = 42
    AITEMExpenseDepartCode = 44
    AITEMRevenueDepartCode = 45
    AITEMWIPDepartCode = 46
    AITEMExpenseJobCode = 48
    AITEMRevenueJobCode = 49
    AITEMWIPJobCode = 50
End Enum

''' <summary>
''' SAGE200DISCSTK tags (ImportSage200discStk).
''' </summary>
Public Enum TagDefID
    returnMess = 1
    ID = 5
    DsGrpCode = 10
    DsType = 11
    DsCur = 12
    DsStkCode = 13
    DsUnit = 14
    DicStartDate = 15
    DsDiscGrp = 20
End Enum

''' <summary>
''' Address tags of SAGE200CUST/SUPP (SageLineAddress_) and SAGE200CUSTDEL (SageLineCrDB).
''' </summary>
Public Enum zenumIDs
    SageLineCrDBR_ref = 8
    SageLineAddress_AddressLine1 = 16
    SageLineAddress_AddressLine2 = 17
    SageLineAddress_AddressLine3 = 18
    SageLineAddress_AddressLine4 = 19
    SageLineAddress_City = 20
    SageLineAddress_County = 21
    SageLineAddress_PCode = 22
    SageLineAddress_Country = 23
    SageLineCrDBAddress_Postcode = 22
    SageLineCrDBAddress_Country = 24
    SageLineCrDBAddress_TaxCode = 25
    SageLineCrDBLineDefault = 30
    SageLineCrDBLineADBkey = 35
End Enum

''' <summary>
''' SAGE200TRANSNOM header tags (Sage200Import_TransNom). 15-17 and 34 as in SAGE200TRANSCASH;
''' 35 is the header tax type the nominal lookup copies to line tag 27.
''' </summary>
Public Enum TagsOverideHeader
    THRef = 15
    THDate = 16
    THJournalType = 17
    THReversalDate = 18
    THTaxCode = 34
    THTaxType = 35
    THContraNom = 36
    THContraCC = 37
    THContraDept = 38
    THContraDesc = 39
    THRecDates1 = 40
    THRecDates2 = 41
    THRecDates3 = 42
    THRecDates4 = 43
    THRecDates5 = 44
    THRecDates6 = 45
    THRecDates7 = 46
    THRecDates8 = 47
    THRecDates9 = 48
    THRecDates10 = 49
    THRecDates11 = 50
    THRecDates12 = 51
End Enum

''' <summary>
''' SAGE200TRANSNOM line tags (Sage200Import_TransNom). The nominal lookup writes 6, 8, 9, 22, 25
''' and 27; debit and credit are zTagNo.TLDebit and TLCredit.
''' </summary>
Public Enum TagsLines
    SP_NOMINAL_CODE = 6
    SP_INTERNAL_REF = 7
    SP_DEPT_CODE = 8
    SP_DETAILS = 9
    SP_NET_AMOUNT = 13
    SP_TAX_CODE = 22
    SP_TaxCode_NoTax = 23
    SP_CC_CODE = 25
    SP_ANAL_CODE_G = 26
    SP_TaxType = 27
    SP_TRANSCODE_BankImport = 28
    SP_NET_AMOUNT_EX = 29
    SP_NET_AMOUNT_CR = 30
End Enum

''' <summary>
''' SAGE200PROJTIME tags (Sage200Import_TransTimeSheet). PtHours is 10, the DebtorTag that
''' Sage200Import_Tran_Top reads for this type.
''' </summary>
Public Class TagsClass
    Public Enum TagIDsEnum
        OLEFileName = -10
        PtDate = 5
        PtNarative = 9
        PtHours = 10
        PtDays = 11
        PtPhaseFilter = 12
        PtProjectItem = 13
        PtHWorksNumber = 15
        PtHProjectCode = 16
        PtHWeekStartDay = 17
        PtHStatus = 18
        Day1 = 21
        Day2 = 22
        Day3 = 23
        Day4 = 24
        Day5 = 25
        Day6 = 26
        Day7 = 27
        PtChrgeRateType = 30
        PtChrgeRate = 31
        PtCostRateType = 32
        PtCostRate = 33
        PtPosted = 34
        PtTotalCharge = 35
        PtTotalCost = 36
    End Enum
End Class

''' <summary>
''' SAGE200PROJEXP tags (Sage200Import_TransExpense). tg_PeGross is 10, the DebtorTag that
''' Sage200Import_Tran_Top reads for this type.
''' </summary>
Public Enum zTagFixedCode
    tg_CompanyOLE = -10
    tg_PeExpDate = 5
    tg_PeExpenseGroup = 6
    tg_PeExpenseItem = 7
    tg_PeNarative = 9
    tg_PeGross = 10
    tg_PeNet = 11
    tg_PeManTax = 12
    tg_PeProjectItem = 13
    tg_PeQty = 14
    tg_PtHWorksNumber = 15
    tg_PaxProjectCode = 16
    tg_PaxPhaseCode = 17
    tg_PeHDate = 18
    tg_PeHChequeNo = 19
    tg_PeHReferance = 20
    tg_PeHStatus = 21
    tg_PeHCurrency = 22
    tg_PeReceiptAtt = 23
End Enum
