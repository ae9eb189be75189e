' Fills a Sage 200 sales invoice and a purchase order from a parsed transaction: the shared header
' supplies customer or supplier, references, dates, currency and user-defined fields, and the
' parsed lines supply nominal analysis and tax analysis rows. Line methods add to a running net
' total, and the tax method then reads the invoice's NetValue, so lines should be posted before
' tax is calculated. Globals.LastErrorPosition2 is overwritten before each stage as a breadcrumb,
' so its last value shows how far a method got before it failed. Lookup failures come back as a
' False return with DataErrorText filled.
Imports GenericParsing
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.POP
Imports Sage.Accounting.SOP
Imports Sage.Accounting.Contracts
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.Common
Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon

    ' ReSharper disable once MemberHidesStaticFromOuterClass

    Private Function SIAddLinesOLD(ByVal prefixLine As String, ByVal objSI As Object, ByVal line As lineClass, ByVal LineCount As Long, ByRef DataErrorText As String, ByRef TotalNetValue As Decimal, ByVal isBeingBookedToJobCosting As Boolean, ByVal setAnaysisValues As Dictionary(Of String, Decimal)) As Boolean

        ' Adds one parsed line as a nominal analysis row on the sales invoice and adds its net
        ' value to the ByRef TotalNetValue. It returns False with DataErrorText set when the
        ' nominal, cost centre and department combination cannot be resolved.
        Globals.LastErrorPosition2 = "SIAddLines Stage 1 " + prefixLine
        ' Net is unit price times quantity, with no discount or tax applied. For example, 12.50 ×
        ' 4 gives 50.00, which is also stored on the line for the tax pass to use.
        Dim netOnLine = line.TLUnitPrice * line.TLQty
        line.netOnInvoiceLine = netOnLine
        ' The first line reuses the analysis item already present at index 0 of the invoice
        ' instead of adding one. Later lines call AddNew, so the count of rows matches the count
        ' of lines.
        If LineCount = 1 Then
            Globals.LastErrorPosition2 = "SIAddLines Stage 2 " + prefixLine
            Dim tAnalys As NominalAnalysisItem = objSI.NominalAnalysisItems(0)
            ' A Nothing result means the code combination does not exist in the ledger. The method
            ' stops before any amount is written or added to the total.
            Dim objNomSpec = Globals.acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
            If IsNothing(objNomSpec) Then
                DataErrorText = "Invalid Nominal code '" + line.TLNom + " " + line.TLCC + " " + line.TLDep
                Return False ' or you could throw an exception.
            End If
            tAnalys.NominalSpecification = objNomSpec
            Globals.LastErrorPosition2 = "SIAddLines Stage 2 " + prefixLine
            tAnalys.Narrative = line.TLDesc
            tAnalys.Amount = netOnLine
            TotalNetValue = TotalNetValue + tAnalys.Amount
            Globals.LastErrorPosition2 = "SIAddLines Stage 3 user defined " + prefixLine
            If Not IsNothing(line.TLuserDefinableLinesBand1) Then
                ' Each user-defined tag maps to a Sage 200 field by its SQLName. A field name that
                ' is not present on the analysis item fails here, and the breadcrumb above then
                ' names the tag and field involved.
                For Each pair As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.TLuserDefinableLinesBand1.list
                    Dim uf = pair.Value
                    Globals.LastErrorPosition2 = "SIAddLines Setting PostTrans tag '" + pair.Key + "' which is defined as Sage 200 fieldname '" + uf.SQLName + "' = " & uf.fieldValue
                    tAnalys.Fields(uf.SQLName).Value = uf.fieldValue
                    uf = Nothing
                Next
            End If
        Else
            Globals.LastErrorPosition2 = "SIAddLines Stage 10 " + prefixLine
            Dim tAnalys As NominalAnalysisItem = objSI.NominalAnalysisItems.AddNew()
            Dim objNomSpec = Globals.acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
            If IsNothing(objNomSpec) Then
                DataErrorText = prefixLine + "Invalid Nominal code '" + line.TLNom + " " + line.TLCC + " " + line.TLDep
                Return False ' or you could throw an exception.
            End If
            tAnalys.NominalSpecification = objNomSpec
            Globals.LastErrorPosition2 = "SIAddLines Stage 11 " + prefixLine

            tAnalys.Narrative = line.TLDesc
            tAnalys.Amount = netOnLine
            TotalNetValue = TotalNetValue + tAnalys.Amount

            Globals.LastErrorPosition2 = "SIAddLines Stage 12 User Defined " + prefixLine
            If Not IsNothing(line.TLuserDefinableLinesBand1) Then
                For Each pair As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.TLuserDefinableLinesBand1.list
                    Dim uf = pair.Value
                    Globals.LastErrorPosition2 = "SIAddLines Setting PostTrans tag '" + pair.Key + "' which is defined as Sage 200 fieldname '" + uf.SQLName + "' = " & uf.fieldValue
                    tAnalys.Fields(uf.SQLName).Value = uf.fieldValue
                    uf = Nothing
                Next
            End If
        End If
        Globals.LastErrorPosition2 = "SIAddLines Stage 14 " + prefixLine
        ' Analysis values are collected only when the line is not going to job costing.
        If Not isBeingBookedToJobCosting Then
            addTosetAnaysisValues(netOnLine, line, setAnaysisValues)
        End If
        Return True


    End Function
    ''' <summary>
    ''' Writes one tax analysis row per tax code in TaxList and sets the invoice TaxValue to their
    ''' sum. It can then push the gross total onto a requested figure by adjusting the first row.
    ''' </summary>
    Private Sub SICalcTaxAnalysisValues(ByVal objSI As Object, ByVal TaxList As Dictionary(Of String, taxTotals), ByRef DataErrorText As String)
        Globals.LastErrorPosition2 = "SICalcTaxAnalysisValues Stage 1 "
        ' TaxObj keeps the first tax row after the loop, because that row is the one the gross
        ' rounding step adjusts. If TaxList is empty, it stays Nothing and no rounding adjustment
        ' is made.
        Dim TaxObj As TaxAnalysisItem = Nothing
        Dim TCount As Long = 1
        Dim taxTotal As Decimal = 0.0
        For Each pair As KeyValuePair(Of String, taxTotals) In TaxList
            If TCount = 1 Then
                Globals.LastErrorPosition2 = "SICalcTaxAnalysisValues Stage 2 "
                ' As with nominal rows, the first tax code reuses the pre-existing item at index
                ' 0, and later codes add new items.
                TaxObj = objSI.TaxAnalysisItems(0)
                TaxObj.TaxCode = Globals.acc.curDB.vat.getObjByCode(pair.Key)
                Dim tVatAmount As Decimal = 0
                Dim TaxRate = TaxObj.TaxCode.TaxRate ' 20
                ' Tax is found one of three ways. Inclusive pricing gives gross minus net. An
                ' overridden header uses the manual total. Otherwise the code's percentage rate is
                ' applied to the net goods value.
                If header.UsesInclusiveTax Then
                    tVatAmount = pair.Value.TLTotIncluOfTax - pair.Value.netOnInvoiceLine
                    TaxObj.Goods = pair.Value.netOnInvoiceLine
                Else
                    TaxObj.Goods = pair.Value.netOnInvoiceLine
                    If header.THTaxIsOveridden Then
                        tVatAmount = pair.Value.TLTaxManTotAmount
                    Else
                        If TaxRate <> 0 Then TaxRate = TaxRate / 100
                        ' Example: rate 20 becomes 0.2, and on goods of 50.00 the tax is 10.00
                        ' after rounding to 2 dp. The header's taxRoundingAdjustment is then
                        ' added, and only on this first row.
                        tVatAmount = Globals.acc.curDB.functions.roundDp(Convert.ToDouble(TaxRate * TaxObj.Goods), 2) + Convert.ToDouble(header.taxRoundingAdjustment)
                    End If
                End If

                TaxObj.TaxAmount = tVatAmount
                taxTotal = taxTotal + tVatAmount
            Else
                Globals.LastErrorPosition2 = "SICalcTaxAnalysisValues Stage 3 "
                Dim tTaxObj As TaxAnalysisItem = objSI.TaxAnalysisItems.AddNew()
                tTaxObj.TaxCode = Globals.acc.curDB.vat.getObjByCode(pair.Key)
                Dim tVatAmount As Decimal = 0
                Dim TaxRate = tTaxObj.TaxCode.TaxRate ' 20
                If header.UsesInclusiveTax Then
                    tVatAmount = pair.Value.TLTotIncluOfTax - pair.Value.netOnInvoiceLine
                    tTaxObj.Goods = pair.Value.netOnInvoiceLine
                Else
                    tTaxObj.Goods = pair.Value.netOnInvoiceLine
                    If header.THTaxIsOveridden Then
                        tVatAmount = pair.Value.TLTaxManTotAmount
                    Else
                        If TaxRate <> 0 Then TaxRate = TaxRate / 100
                        ' Later rows divide the tax code's rate by 100 directly and add no header
                        ' rounding adjustment.
                        tVatAmount = Globals.acc.curDB.functions.roundDp(Convert.ToDouble((tTaxObj.TaxCode.TaxRate / 100) * tTaxObj.Goods), 2)
                    End If
                End If
                tTaxObj.TaxAmount = tVatAmount
                taxTotal = taxTotal + tVatAmount
            End If
            TCount = TCount + 1
        Next

        Globals.LastErrorPosition2 = "SICalcTaxAnalysisValues Stage 4 "
        ' TaxValue is set before rounding so it holds the plain sum when no rounding is requested
        ' or none is needed.
        objSI.TaxValue = taxTotal
        If header.THRoundGrossToIsMapped Then
            ' This relies on NetValue already holding the posted lines' net. Example: net 50.00
            ' and tax 10.00 against a THRoundGrossTo of 60.01 gives an adjustment of 0.01.
            Dim totalAmount As Double = taxTotal + objSI.NetValue
            Dim groAdj As Double = header.THRoundGrossTo - totalAmount
            groAdj = Globals.acc.curDB.functions.roundDp(groAdj, 2)
            If groAdj <> 0 Then
                ' If the gap exceeds the global limit, only the message is written to
                ' DataErrorText. The adjustment below still runs, so callers must check
                ' DataErrorText afterwards.
                If (Math.Abs(groAdj) > Globals.grossAmnountForAdjustmentLimit) Then DataErrorText = "Cannot round transaction more than " + Globals.grossAmnountForAdjustmentLimit.ToString + "p. The differance between THRoundGrossTo and Transaction total is " + Math.Abs(header.THRoundGrossTo - totalAmount).ToString + ".  Please resolve..."
                If Not IsNothing(TaxObj) Then
                    ' The whole adjustment goes onto the first tax row, and TaxValue is recomputed
                    ' from the unadjusted total plus the adjustment so the two stay consistent.
                    TaxObj.TaxAmount = TaxObj.TaxAmount + groAdj
                    objSI.TaxValue = taxTotal + Convert.ToDecimal(groAdj)
                End If
            End If
        End If

        TaxObj = Nothing

    End Sub

    ''' <summary>
    ''' Sets the document-to-base exchange rate for foreign-currency customers, using the rate in
    ''' force on the transaction date. Base-currency customers skip the lookups, but their rates are
    ''' still copied in the last step.
    ''' </summary>
    Private Sub SISetExchangeRate(ByVal objSI As Object, ByRef DataErrorText As String)
        Globals.LastErrorPosition2 = "SISetExchangeRate Stage 1"
        Dim cCoordSI As CurrencyCoordinator = objSI.CurrencyCoordinator
        If Not objSI.Customer.CustomerAccount.Currency.ThisIsBaseCurrency Then
            ' if header.THCurrencyCode is <> "" then set exchange rate to value 
            If header.THCurrencyCode <> "" Then
                Globals.LastErrorPosition2 = "SISetExchangeRate Stage 2"
                ' If validation fails, no rate is assigned and the message is left in
                ' DataErrorText. The sub still carries on to the copy step and does not report
                ' failure by return value.
                If Globals.acc.curDB.currency.validate(header.THCurrencyCode, DataErrorText) Then
                    cCoordSI.DefinedCurrencyFromRate = Globals.acc.curDB.currency.GetOneUnitBaseEquals(header.THCurrencyCode, header.THTransDate)
                End If
            Else
                Globals.LastErrorPosition2 = "SISetExchangeRate Stage 3"
                Dim currID As Long = objSI.Customer.SYSCurrencyID
                Dim fromCur = Globals.acc.curDB.currency.GetCodeByID(currID)
                cCoordSI.DefinedCurrencyFromRate = Globals.acc.curDB.currency.GetOneUnitBaseEquals(fromCur, header.THTransDate)
            End If
        End If
        Globals.LastErrorPosition2 = "SISetExchangeRate Stage 4"
        ' The rates worked out by the coordinator are copied into the invoice in every case, not
        ' only when a rate was defined above.
        objSI.DocumentToBaseCurrencyRate.Copy(cCoordSI.CalculateCurrencyRates())
    End Sub

    ''' <summary>
    ''' Resolves the customer from THAccCode and fills the invoice header fields. It returns False
    ''' with a message when the account code is unknown.
    ''' </summary>
    Private Function SISelectCustomerAndHeader(ByVal siInvoice As Object, ByRef DataErrorText As String) As Boolean
        Dim oCust As Sage.Accounting.SalesLedger.Customer = Globals.acc.curDB.customer.getObjByCode(header.THAccCode)
        ' ----------------------------------------
        ' SELECT Customer
        ' ----------------------------------------
        Globals.LastErrorPosition2 = "SISelectCustomerAndHeader Setting Header values Stage 1"
        If IsNothing(oCust) Then
            DataErrorText = "Cannot find customer '" & header.THAccCode & "'"
            Return False
        End If
        siInvoice.Customer = oCust
        '=======================
        ' Set Header Values
        '=======================
        ' SI InstrumentNo is SI.THCustRef
        Globals.LastErrorPosition2 = "SISelectCustomerAndHeader Setting Header values Stage 2"
        ' References are cut to their first 20 characters.
        siInvoice.InstrumentNo = Left(header.THCustRef, 20)
        ' SecondReference = THCustRef2
        siInvoice.SecondReferenceNo = Left(header.THCustRef2, 20)
        ' A date of 1 January 1900 is treated as blank, so the current date and time are used
        ' instead.
        If header.THTransDate = DateSerial(1900, 1, 1) Then
            siInvoice.InstrumentDate = Now()
        Else
            siInvoice.InstrumentDate = header.THTransDate
        End If

        ' A blank due date leaves the invoice's existing due date unchanged.
        If header.THDueDelDate <> DateSerial(1900, 1, 1) Then
            siInvoice.DueDate = header.THDueDelDate
        End If
        ' Set user defined Fields  on Header 
        ' ---------------------------------------------------
        Globals.LastErrorPosition2 = "SISelectCustomerAndHeader Setting Header values Stage 3 user defined"
        If Not IsNothing(header.THuserDefinableHeader) Then
            For Each pair As KeyValuePair(Of String, zUserDefinables.userdefinedField) In header.THuserDefinableHeader.list
                Dim uf = pair.Value
                Globals.LastErrorPosition2 = "SISelectCustomerAndHeader Setting PostTrans tag '" + pair.Key + "' which is defined as Sage 200 fieldname '" + uf.SQLName + "' = " & uf.fieldValue
                siInvoice.Fields(uf.SQLName).Value = uf.fieldValue
                uf = Nothing
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Resolves the supplier and fills the purchase order header. Header values of -999 and a date
    ''' of 1 January 1900 mean not supplied, so supplier defaults or the document date are used
    ''' instead.
    ''' </summary>
    Private Function POSelectSupplierAndDoHeader(ByVal popOrder As POPOrderReturn, ByVal sopLedger As POPLedger, ByRef DataErrorText As String) As Boolean
        ' ----------------------------------------
        ' SELECT Supplier
        ' ----------------------------------------
        Dim oSup As Supplier = Globals.acc.curDB.supplier.getObjByCode(header.THAccCode)
        Globals.LastErrorPosition2 = "POSelectSupplier Stage 1 " & header.THAccCode
        If IsNothing(oSup) Then
            DataErrorText = "Cannot find supplier '" & header.THAccCode & "'"
            Return False
        End If
        popOrder.Supplier = oSup

        ' ---------------------------------------------------------------------------------------------------------
        '    The Document No field 
        '        ------------------------
        '       Purchase Order Numbers will automatically be generated when an order is entered if the 
        '       Purchase Order and Despatch Note Numbers are Automatically Generated option is selected in 
        '       the  Ordering and stock Settings screen. When Purchase Order numbers are generated 
        '       automatically the next in the sequence will be inserted here and the Allocated Number which 
        '       appears next to this field will be updated to the next number in the sequence after the 
        '       transaction has been processed
        ' ---------------------------------------------------------------------------------------------------------
        ' ---------------------------------------------------
        ' set the value from the next auto gen number eg SBPO2 
        ' ---------------------------------------------------
        If Not sopLedger.Setting.AutoGenOrderReturnNos Then
            ' Without ledger auto-numbering the caller's manual reference becomes the document
            ' number. With it, a temporary number is taken, which the ledger replaces with the
            ' real sequence number.
            popOrder.DocumentNo = header.THManDocRef
        Else
            popOrder.DocumentNo = TemporaryDocumentNumberManager.GetNextTemporaryDocumentNumber()
        End If

        ' ---------------------------------------------------
        ' set the setllement discount
        ' ---------------------------------------------------

        If header.THSetDisc <> -999 Then
            ' An explicit settlement discount from the header overrides the supplier's early
            ' settlement default.
            popOrder.SettlementDiscPercent = header.THSetDisc
        Else
            popOrder.SettlementDiscPercent = oSup.EarlySettlementDiscountPercent
        End If
        Globals.LastErrorPosition2 = "POSelectSupplier Stage 2 " & header.THAccCode
        ' ---------------------------------------------------
        ' set the setllement days
        ' ---------------------------------------------------
        If header.THSetDisc <> -999 Then
            ' The days are taken from the header only when THSetDisc is supplied, regardless of
            ' THSetDays. Convert.ToInt16 throws an OverflowException for values outside the Int16
            ' range.
            popOrder.SettlementDiscountDays = Convert.ToInt16(header.THSetDays)
        Else
            popOrder.SettlementDiscountDays = oSup.EarlySettlementDiscountDays
        End If
        ' exchange rate
        If header.THExchangeRate <> -999 Then
            ' With no exchange rate supplied, the order keeps whatever rate the API assigned.
            popOrder.ExchangeRate = header.THExchangeRate
        End If
        Globals.LastErrorPosition2 = "POSelectSupplier Stage 3 " & header.THAccCode
        ' more order level defaults e.g. supplier, currency, etc are set automatically in the BO API
        popOrder.SupplierDocumentNo = header.THCustRef

        If header.THTransDate = DateSerial(1900, 1, 1) Then
            popOrder.DocumentDate = Now()
        Else
            popOrder.DocumentDate = header.THTransDate
        End If

        ' if the requested date is blank make it the same as the transaction date.
        If header.THDueDelDate = DateSerial(1900, 1, 1) Then
            ' This must follow the DocumentDate assignment above, since a blank requested date
            ' copies it.
            popOrder.RequestedDeliveryDate = popOrder.DocumentDate
        Else
            popOrder.RequestedDeliveryDate = header.THDueDelDate
        End If

        If header.THWarehouse <> "" Then
            ' NOTE the POPORder does not have a warehousestock property it only has a warehouse property.
            popOrder.Warehouse = Globals.acc.curDB.stock.lookup.location.getObjByCode(header.THWarehouse)
        End If

        Return True
    End Function
    ''' <summary>
    ''' Turns the order into a direct-from-supplier delivery with an address of type Other, but only
    ''' when at least one of delivery name, email or first address line is non-blank. It returns
    ''' True in every case.
    ''' </summary>
    Public Function POsetDelAddressLine(ByVal popOrder As Object) As Boolean

        Globals.LastErrorPosition2 = "POsetDelAddressLine Stage 1 "
        If header.THDelName <> "" Or header.THDelEmailAddress <> "" Or header.THDelAdd1 <> "" Then
            popOrder.DeliveryDirectFromSupplier = True
            Dim dAddress As POPOrdReturnLineDelAddress = popOrder.DirectDeliveryAddress
            dAddress.DeliveryAddressType = POPDeliveryAddressTypeEnum.Other
            With dAddress
                .Source = 0
                Globals.LastErrorPosition2 = "POsetDelAddressLine Stage 2 "
                .PostalName = header.THDelName
                .AddressLine1 = header.THDelAdd1
                .AddressLine2 = header.THDelAdd2
                .AddressLine3 = header.THDelAdd3
                .AddressLine4 = header.THDelAdd4
                ' City and County are written only when the system uses segmented addresses, so
                ' otherwise those header values are ignored.
                If Globals.acc.curDB.sysSettings.UseSegmentedAddress() Then
                    .City = header.THDelCity
                    .County = header.THDelCounty
                End If
                Globals.LastErrorPosition2 = "POsetDelAddressLine Stage 3 "
                .PostCode = header.THDelPostcode
                .Country = header.THDelCountry
                .Contact = header.THDelContact
                .EmailAddress = header.THDelEmailAddress
                .FaxNo = header.THDelFaxNo
                .TelephoneNo = header.THDelTelephoneNo
            End With
        End If
        Return True
    End Function
End Class
