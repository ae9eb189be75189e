Imports Sage.Accounting.SOP
Imports Sage.ObjectStore
Imports Sage.Accounting.PurchaseOrder
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions2
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Application
Imports Sage.Accounting.Enums
Imports Sage.Accounting
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.TaxModule
Imports Sage.Accounting.Financials
Imports Sage.Accounting.NominalLedger
Imports Sage.Common.Maths
Imports Sage.Accounting.Discounts
Imports Sage.Accounting.MultiCurrency
Imports Sage.Accounting.ProjectCosting


Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon


#Region "Header 200 code"

    'holds all header details for the Sage 200 posting file  in memory 

#End Region

#Region "Settings 200 code"

    'holds various settings used in postings

    Public Class settingsClass


        ''' <summary>
        ''' Every setting defaults to True, so a caller must switch off any behaviour it does not
        ''' want.
        ''' </summary>
        Public Sales_SuppressExceedsCreditLimitException As Boolean = True
        Public applyBestDiscount As Boolean = True
        Public overrideOnHold As Boolean = True
        Public confirmLines As Boolean = True
        Public lineAllowFreeTextNeg As Boolean = True
    End Class
#End Region

#Region "SOP"


    ''' <summary>
    ''' Adds one free-text line to the invoice and posts it. It returns False with DataErrorText set
    ''' when the tax code or nominal code is invalid or the analysis codes fail. LastErrorPosition2
    ''' is updated before each stage, so a failure can be traced to the last stage reached.
    ''' </summary>
    Private Function SI_2017_AddFreeTextLine(prefixError As String, line As lineClass, ByRef DataErrorText As String, sopInvoice As Object, sopLedger As SOPLedger) As Boolean

        Dim ftl As SOPFreeTextLine
        Dim nomSpec As NominalSpecification


        LastErrorPosition2 = "SI_2017_AddFreeTextLine Stage 1 " & prefixError

        'the sales free text
        ftl = New SOPFreeTextLine

        Dim excepType As Type = GetType(Ex21190Exception)
        ' Ex21190Exception is registered as an allowable warning on this invoice before the line
        ' is built, so the line is accepted while that setting is on.
        If settings.lineAllowFreeTextNeg Then  'need to turn this on for the transaction otherwise we will get an allowed exception
            AllowableWarnings.Add(sopInvoice, excepType)
        End If

        ftl.SOPOrderReturn = sopInvoice

        LastErrorPosition2 = "SI_2017_AddFreeTextLine Stage 2 " & prefixError
        sopInvoice.Lines.Add(ftl)

        ftl.ItemDescription = line.TLDesc
        ftl.LineQuantity = line.TLQty

        LastErrorPosition2 = "SI_2017_AddFreeTextLine Stage 3 Tax code " & prefixError

        Dim taxCodeRef As TaxCode

        taxCodeRef = acc.curDB.vat.getObjByCode(line.TLTaxCode)
        If Not IsNothing(taxCodeRef) Then 'If Nothing then not a valid tax code
            ftl.TaxCode = taxCodeRef
        Else
            DataErrorText = prefixError & "Invalid Tax code '" & line.TLTaxCode & "'"
            Return False
        End If

        If header.UsesInclusiveTax Then
            ' The gross total is spread over the quantity, e.g. 120.00 inclusive over a quantity
            ' of 4 gives a unit price of 30.00. TLQty must be non-zero here because Decimal.Divide
            ' throws on zero.
            ftl.UnitSellingPrice = Decimal.Divide(line.TLTotIncluOfTax, line.TLQty)
        Else
            ftl.UnitSellingPrice = line.TLUnitPrice
        End If

        LastErrorPosition2 = "SI_2017_AddFreeTextLine Stage 4 " & prefixError

        ' 1 Jan 1900 is the "no date" value, the same default the header dates use, so the line
        ' keeps its own date unless a real one was supplied.
        If line.TLReqDelDate <> DateSerial(1900, 1, 1) Then
            ftl.RequestedDeliveryDate = line.TLReqDelDate
        End If

        If line.TLPromDelDate <> DateSerial(1900, 1, 1) Then
            ftl.PromisedDeliveryDate = line.TLPromDelDate
        End If


        If (line.TLProject) <> "" Then AddJobCostingSales(prefixError, line, DataErrorText, ftl)

        LastErrorPosition2 = "SI_2017_AddFreeTextLine Stage 5 Noms " & prefixError


        ' Nominal codes are set only when the customer defaults allow amending them. Otherwise the
        ' line keeps the nominal code the ledger assigns.
        If acc.curDB.customer.defaults.SOPAmendNominalCodes <> 0 Then
            'there is a slight anomoly here the nominal code coming through might not be numeric even though the sage setting is.. for the whole batch
            'the only way around this is to turn sage controls off.. and process again [is a pain though]

            'nom code from db
            If line.TLNomDbKey Then

                nomSpec = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                ftl.NominalSpecification = nomSpec

            ElseIf (line.TLNom) <> "" Then

                ' The lookup uses the nominal code, cost centre and department together. A match
                ' on the code alone is not enough.
                nomSpec = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)

                'If Nothing then not a valid Nom code
                If IsNothing(nomSpec) Then
                    DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                    Return False
                End If


                '01303 - You can change a nominal code if you turn off the Sales Ledger System preference.
                LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                'put in the correct code depending on the Ledger
                ftl.NominalSpecification = nomSpec

            End If
        End If

        LastErrorPosition2 = "SI_2017_AddFreeTextLine Stage 7 " & prefixError

        ' Line types other than these three leave the confirmation intent at its default.
        Select Case line.TLSOPLineType
            Case Sage200SopPopType.FreeTextWithGoods
                ftl.ConfirmationIntentType = SOPConfirmationIntentEnum.sceistGoodsReceived
            Case Sage200SopPopType.FreeTextAsService
                ftl.ConfirmationIntentType = SOPConfirmationIntentEnum.sceistService
            Case Sage200SopPopType.FreeTextConfirmationNotRequired
                ftl.ConfirmationIntentType = SOPConfirmationIntentEnum.sceistNotRequired
        End Select

        LastErrorPosition2 = "SI_2017_AddFreeTextLine Stage 8 user define " & prefixError
        'user define fields

        If Not IsNothing(line.TLuserDefinableLinesBand2) Then
            ' Each user-defined value is written to the line field named by its SQLName, not by
            ' the tag key.
            For Each item As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.TLuserDefinableLinesBand2.list
                Dim ud As zUserDefinables.userdefinedField = item.Value
                LastErrorPosition2 = "SIAddFreeTextLine Setting PostTrans tag '" & item.Key & "' which is defined as Sage 200 fieldname '" & ud.SQLName & "' = " & ud.fieldValue
                ftl.Fields(ud.SQLName).Value = ud.fieldValue
            Next
        End If

        ' Analysis codes are set after the user fields and before Post, so a failure here returns
        ' before anything is posted.
        If Not setAnalysisCodes(ftl, line, DataErrorText) Then
            Return False
        End If

        LastErrorPosition2 = "SI_2017_AddFreeTextLine Stage 9 " & prefixError

        ' The ledger's RecordCancelledOrdLines setting is passed through to the post.
        ftl.Post(sopLedger.Setting.RecordCancelledOrdLines)

        ' The allowance is removed after the post so that it does not carry over to later lines on
        ' the same invoice.
        AllowableWarnings.Delete(sopInvoice, excepType)

        Return True
    End Function


    ''' <summary>
    ''' Adds one additional charge line. The charge type must match a stored additional charge by
    ''' name, and a quantity above 1 is rejected.
    ''' </summary>
    Private Function SI_2017_AddAdditionalChargeLine(prefixError As String, line As lineClass, ByRef DataErrorText As String, sopInvoice As Object, sopLedger As SOPLedger) As Boolean

        Dim adChargLine As SOPAdditionalChargeLine
        Dim nomSpec As NominalSpecification


        '///////////////////////////////////////////////////////////////
        'addditional charge
        LastErrorPosition2 = "SI_2017_AddAdditionalChargeLine Stage 1 " & prefixError

        adChargLine = New SOPAdditionalChargeLine
        adChargLine.SOPOrderReturn = sopInvoice
        'check the real additional charges for a match  in the Sage 200 tables
        'the POP file contains all additional charges per POP data, this has been setup by the user

        'select * from Stock_SOPAddCharge 
        Dim addCharge As SOPAdditionalCharge = acc.curDB.stock.lookup.SOPaddCharge.getObjByName(line.TLAdditionaChargeType)

        If addCharge IsNot Nothing Then
            adChargLine.StoredCharge = addCharge

            'this version will only work with transaction where taxcode is passed down
            LastErrorPosition2 = "SI_2017_AddAdditionalChargeLine Stage 2 Tax Code " & prefixError

            Dim taxCodeRef As TaxCode

            taxCodeRef = acc.curDB.vat.getObjByCode(line.TLTaxCode)
            If Not IsNothing(taxCodeRef) Then 'If Nothing then not a valid tax code
                adChargLine.TaxCode = taxCodeRef
            Else
                DataErrorText = prefixError & "Invalid Tax code '" & line.TLTaxCode & "'"
                Return False
            End If


            LastErrorPosition2 = "SI_2017_AddAdditionalChargeLine Stage 3 " & prefixError
            ' An additional charge is a single unit. Quantities of 0 or less are forced to 1
            ' rather than rejected.
            If line.TLQty > 1 Then
                DataErrorText = prefixError & "Additional Charge can only have a qty of 1"
                Return False
            Else 'just to be safe if qty is zero also set to 1
                line.TLQty = 1
            End If

            ' With a quantity of 1, the inclusive total is both the unit price and the line total.
            ' A net line sets only ChargeValue from the unit price.
            If header.UsesInclusiveTax Then
                '21028 - Cannot save a logically invalid line for the transaction with reference '1'.
                adChargLine.UnitSellingPrice = line.TLTotIncluOfTax
                adChargLine.LineTotalValue = line.TLTotIncluOfTax
            Else
                adChargLine.ChargeValue = line.TLUnitPrice
            End If

            LastErrorPosition2 = "SI_2017_AddAdditionalChargeLine Stage 4 NOm " & prefixError

            If acc.curDB.customer.defaults.SOPAmendNominalCodes <> 0 Then

                If line.TLNomDbKey Then

                    nomSpec = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                    adChargLine.NominalSpecification = nomSpec

                ElseIf (line.TLNom) <> "" Then

                    nomSpec = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)

                    'If Nothing then not a valid Nom code
                    If IsNothing(nomSpec) Then
                        DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                        Return False
                    End If


                    '01303 - You cannot change a nominal code if you turn off the Sales Ledger System preference.
                    LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                    'put in the correct code depending on the Ledger

                    adChargLine.NominalSpecification = nomSpec

                End If
            End If


            LastErrorPosition2 = "SI_2017_AddAdditionalChargeLine Stage 6 " & prefixError

            'item description 35 chars
            adChargLine.ItemDescription = line.TLDesc
            'New stock qtu mul
            If line.TLQtyMul <> 0 Then
                ' A stock unit multiple of 0 means none was supplied, so the line keeps its
                ' default.
                adChargLine.StockUnitMultiple = line.TLQtyMul
            End If

            LastErrorPosition2 = "SI_2017_AddAdditionalChargeLine Stage 7 " & prefixError

            If line.TLReqDelDate <> DateSerial(1900, 1, 1) Then
                adChargLine.RequestedDeliveryDate = line.TLReqDelDate
            End If

            If line.TLPromDelDate <> DateSerial(1900, 1, 1) Then
                adChargLine.PromisedDeliveryDate = line.TLPromDelDate
            End If

            'add Job Cost code
            If line.TLProject <> "" Then AddJobCostingSales(prefixError, line, DataErrorText, adChargLine)

            LastErrorPosition2 = "SI_2017_AddAdditionalChargeLine Stage 8 user define " & prefixError
            'user define fields

            If Not IsNothing(line.TLuserDefinableLinesBand3) Then
                For Each item As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.TLuserDefinableLinesBand3.list
                    Dim ud As zUserDefinables.userdefinedField = item.Value
                    LastErrorPosition2 = "SIAddAdditionalChargeLine Setting PostTrans tag '" & item.Key & "' which is defined as Sage 200 fieldname '" & ud.SQLName & "' = " & ud.fieldValue
                    adChargLine.Fields(ud.SQLName).Value = ud.fieldValue
                Next
            End If
            LastErrorPosition2 = "SI_2017_AddAdditionalChargeLine Stage 9 " & prefixError

            ' Unlike the free-text line, the charge line is added to the invoice only after all
            ' its fields are set, and before analysis codes and Post.
            sopInvoice.Lines.Add(adChargLine)

            If Not setAnalysisCodes(adChargLine, line, DataErrorText) Then
                Return False
            End If

            adChargLine.Post()
            'If Nothing then not a valid additional charge in Sage
        Else
            DataErrorText = prefixError & "Additional Charge Type '" & line.TLAdditionaChargeType & "' is INVALID"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds a comment line. It has no tax code, price or nominal code, so the only failure is from
    ''' the analysis codes.
    ''' </summary>
    Private Function SI_2017_AddCommentLine(prefixError As String, line As lineClass, ByRef DataErrorText As String, sopInvoice As Object) As Boolean

        Dim commentLine As SOPCommentLine

        '///////////////////////////////////////////////////////////////
        'comment
        commentLine = New SOPCommentLine
        LastErrorPosition2 = "SI_2017_AddCommentLine Stage 1 " & prefixError

        commentLine.SOPOrderReturn = sopInvoice

        'could be comment for customer or a Picking comment
        commentLine.ItemDescription = line.TLDesc 'schema max legth of 70 while 35 is probably enough

        ' A customer-document comment is shown on invoices and orders, and a picking comment on
        ' picking lists. Any other type leaves both flags at their defaults.
        Select Case line.TLSOPLineType
            Case Sage200SopPopType.CommentINV_ORD
                commentLine.ShowOnCustomerDocs = True
            Case Sage200SopPopType.CommentPicking
                commentLine.ShowOnPickingListType = SOPShowOnPickingListEnum.EnumShowOnPickingListTypeYes
        End Select


        LastErrorPosition2 = "SI_2017_AddCommentLine Stage 2 " & prefixError
        If line.TLReqDelDate <> DateSerial(1900, 1, 1) Then
            commentLine.RequestedDeliveryDate = line.TLReqDelDate
        End If

        If line.TLPromDelDate <> DateSerial(1900, 1, 1) Then
            commentLine.PromisedDeliveryDate = line.TLPromDelDate
        End If


        LastErrorPosition2 = "SI_2017_AddCommentLine Stage 3 " & prefixError
        'user define fields

        If Not IsNothing(line.TLuserDefinableLinesBand4) Then
            For Each item As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.TLuserDefinableLinesBand4.list
                Dim ud As zUserDefinables.userdefinedField = item.Value
                LastErrorPosition2 = "SIAddCommentLine Setting PostTrans tag '" & item.Key & "' which is defined as Sage 200 fieldname '" & ud.SQLName & "' = " & ud.fieldValue
                commentLine.Fields(ud.SQLName).Value = ud.fieldValue
            Next
        End If

        LastErrorPosition2 = "SI_2017_AddCommentLine Stage 4 " & prefixError

        sopInvoice.Lines.Add(commentLine)

        If Not setAnalysisCodes(commentLine, line, DataErrorText) Then
            Return False
        End If

        commentLine.Post()

        Return True
    End Function

#End Region

#Region "Totals table"
    'a summary structure to hold the totals associated with th eline level after tax adjustment

    Public Class taxTotals
        Public netOnInvoiceLine As Decimal
        Public TLTaxManTotAmount As Decimal
        Public TLTotIncluOfTax As Decimal

    End Class

#End Region


#Region "job costing"


    Public Class projRec
        Public THProject As String = ""
        Public THCostCode As String = ""
        Public TLPhaseFilter As String = ""
        Public TLDesc As String = ""
        Public TLTaxCode As String = ""
        Public v As Decimal   'net amount
        Public TLTaxAmount As Decimal
        Public TLNom As String = ""
        Public TLCC As String = ""
        Public TLDep As String = ""
        Public TLNomDbKey As Long = 0 'nomimal code
    End Class


#End Region

#Region "Header 200"


    'holds all header details for the Sage 200 posting file  in memory 
    Partial Public Class headerClass
        Public THuserDefinableHeader As zUserDefinables
        Public transType As Sage200SalePurchType
        Public transTypeTxtCode As String = ""
        ''' <summary>
        ''' Declared without a type, so this field is an Object and not a String.
        ''' </summary>
        Public THAccCode = ""
        Public THTaxIsOveridden As Boolean = False
        Public UsesInclusiveTax As Boolean = False
        Public THManDocRef As String = ""
        Public THCustRef As String = ""
        Public THCustRef2 As String = ""
        ''' <summary>
        ''' 1 Jan 1900 marks a date that was not supplied. The line methods test for this same
        ''' value.
        ''' </summary>
        Public THTransDate As Date = DateSerial(1900, 1, 1)
        Public THDueDelDate As Date = DateSerial(1900, 1, 1)
        Public THPromDelDate As Date = DateSerial(1900, 1, 1)
        Public THWarehouse As String = ""
        Public THProject As String = ""
        Public THCostCode As String = ""
        Public THDelName As String = ""
        Public THPostalName As String = ""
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
        ''' <summary>
        ''' A VB array bound of 20 gives 21 elements, indexed 0 to 20.
        ''' </summary>
        Public THAnal(20) As String
        Public THOrderPriority As String = ""
        Public THPayMethod As String = ""
        Public THPayValue As Decimal = 0
        Public THTotalValue As Decimal = 0
        Public THPayRef As String = ""
        Public THInvoicePaymentImmediatelyFlg As Boolean = False
        Public THBankAccList As String = ""
        Public THBankAcc As String = ""
        Public THCurrencyCode As String = ""
        ''' <summary>
        ''' These default to -999 rather than 0, so an unset value can be told apart from a real
        ''' zero.
        ''' </summary>
        Public THExchangeRate As Decimal = -999
        Public THSetDays As Decimal = -999
        Public THSetDisc As Decimal = -999
        Public THOveralDiscount As Decimal = 0 'discount trading entered on the header
        ''' <summary>
        ''' Each of these spare arrays holds five elements, indexed 0 to 4.
        ''' </summary>
        Public THSpareText(4) As String
        Public THSpareBit(4) As Boolean
        Public THSpareNumber(4) As Long
        Public THSpareDate(4) As Date
        Public _DataErrorText As String = ""
        Public IsCustomer As Boolean = False
        Public StockCanBeAllocated As Boolean = False
        Public IsInvoiceLayout As Boolean = False
        Public isDueDateCalculate As Boolean = False
        Public IsServiceLayout As Boolean = False
        Public IsOrderInvoiceModule As Boolean = False
        Public IsOrder As Boolean = False

        'v12.07 is  Invoice and Adjustment  SIA MATE 123

        Public andAdjust As Boolean = False
        Public andAdjustIN As Boolean = False

        ' 24.04.2013 added to make iry index in programmability work .. for rounding to pound issue. A12.2 post bank code code
        Public hasRoundingErrors As Boolean = False
        Public hasRoundingErrors_TLTaxCalculation As Boolean = False
        Public hasRoundingErrors_TLUnitPrice As Boolean = False
        Public hasRoundingErrors_TLTaxManTotAmount As Boolean = False
        Public hasRoundingErrors_TLTotIncluOfTax As Boolean = False

        ''' <summary>
        ''' Determines if Payment/Receipt is Simple 
        ''' </summary>
        Public SimplePaymnetOrReceipt As Boolean = False
        Public taxRoundingAdjustment As Decimal = 0

        Public THRoundGrossTo As Decimal = 0 'verion 11.004 added rounding of GROSS[Lines are left alone here after adjustment.. line level tax is added to THLTaxAmount
        Public THRoundGrossToIsMapped As Boolean = False


#Region "header and lines  Sage200postHeaderAndLines"

        ''' <summary>
        ''' Returns code and name pairs in one comma-separated string, 17 pairs in all. Splitting on
        ''' commas gives alternating code and name items, with no trailing comma after the last
        ''' name.
        ''' </summary>
        Public Function GetListOfTypes() As String

            Return "SQ,Sales Quote," &
                               "SP,Proforma," &
                               "SO,Sales Order," &
                               "SSO,Sales Service Order," &
                               "SI,Sales Invoice," &
                               "SIA,Sales Invoice And Adj," &
                               "SSI,Sales Service Invoice," &
                               "SC,Sales Credit," &
                               "SOB,Sales Opening Bal," &
                               "SOC,Sales Opening Bal Credit," &
                               "PO,Purchase Order," &
                               "PSO,Purchase Service Order," &
                               "PI,Purchase Invoice," &
                               "PIA,Purchase Invoice and Adj," &
                               "PC,Purchase Credit," &
                               "POB,Purchase Open Balance," &
                               "POC,Purchase Open Balance"

        End Function
#End Region

    End Class

#End Region


End Class
