' Fills a purchase invoice or credit note object before posting. It sets the supplier, references,
' dates and user fields, then the exchange rate, then the tax analysis and the project costing
' lines. Per-line data is first grouped into dictionaries by addToProjectList and
' addTosetAnaysisValues. The analysis methods then read those groups, and every calculation draws
' on the shared header and acc.curDB objects. PISetExchangeRate reads objPI.Supplier, which
' PISelectSupplierAndHeader assigns, so the header must be selected first.
' Globals.LastErrorPosition2 is updated at each stage so that a failure can be traced to the step
' that was running.
Imports Sage.Accounting.SystemManager

Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon

#Region "PI"


    ''' <summary>
    ''' Builds one tax analysis item per entry in TaxList, which is keyed by tax code string, and
    ''' sums the tax into objPI.TaxValue. With inclusive tax, the tax is the inclusive total minus
    ''' the net: 120.00 - 100.00 gives 20.00. With exclusive tax, a manual override amount is used
    ''' if one is set; otherwise the percent rate is divided by 100, applied to the goods and
    ''' rounded to 2dp. For example, 20 and 99.99 give 19.998, which rounds to 20.00. Gross rounding
    ''' is applied afterwards to the first item.
    ''' </summary>
    Private Sub PICalcTaxAnalysisValues(objPI As Object, TaxList As Dictionary(Of String, taxTotals), ByRef DataErrorText As String)
        '------------------
        '   TAX ANALYSIS
        '------------------
        '---------------------------
        'calculate the Tax Amounts 
        '---------------------------
        Globals.LastErrorPosition2 = "PICalcTaxAnalysisValues Stage 1 "
        ' vlc is 1 only on the first pass of the loop. That pass reuses the analysis item at index
        ' 0 of the invoice instead of adding a new one.
        Dim vlc As Long = 1
        Dim totalTaxAmount As Decimal = 0
        Dim TaxAnalysisItem As Sage.Accounting.TradeLedger.TaxAnalysisItem = Nothing

        For Each VatAnalysisItem As KeyValuePair(Of String, taxTotals) In TaxList
            If vlc = 1 Then
                Globals.LastErrorPosition2 = "PICalcTaxAnalysisValues Stage 2 "

                'use Sage supplied first item
                TaxAnalysisItem = objPI.TaxAnalysisItems(0)

                ' The dictionary key is looked up as a tax code. The item's Goods and TaxAmount
                ' below depend on the rate of that code.
                TaxAnalysisItem.TaxCode = acc.curDB.vat.getObjByCode(VatAnalysisItem.Key)
                Dim thisTaxAmount As Decimal = 0

                Dim thistaxRate As Decimal = TaxAnalysisItem.TaxCode.TaxRate


                If header.UsesInclusiveTax Then
                    'Have to reverse engineer the Goods Value of the line based on the total incl of tax
                    'Tax inclusive line
                    'sage 200 wants Goods to be the net amount.
                    ' net = total - tax
                    ' tax = total - net
                    thisTaxAmount = VatAnalysisItem.Value.TLTotIncluOfTax - VatAnalysisItem.Value.netOnInvoiceLine
                    TaxAnalysisItem.Goods = VatAnalysisItem.Value.netOnInvoiceLine
                Else
                    'Tax exclusive
                    TaxAnalysisItem.Goods = VatAnalysisItem.Value.netOnInvoiceLine

                    If header.THTaxIsOveridden Then
                        thisTaxAmount = VatAnalysisItem.Value.TLTaxManTotAmount
                    Else
                        If thistaxRate <> 0 Then thistaxRate /= 100
                        ' Only the first item adds header.taxRoundingAdjustment, so the adjustment
                        ' is counted once per invoice and not once per tax code.
                        thisTaxAmount = CDec(acc.curDB.functions.roundDp(thistaxRate * TaxAnalysisItem.Goods, 2) + header.taxRoundingAdjustment)
                    End If
                End If


                TaxAnalysisItem.TaxAmount = thisTaxAmount
                totalTaxAmount += thisTaxAmount

            Else
                Globals.LastErrorPosition2 = "PICalcTaxAnalysisValues Stage 3"

                ' Every tax code after the first gets a fresh item from AddNew.
                Dim newTaxAnalysisItem As Sage.Accounting.TradeLedger.TaxAnalysisItem = objPI.TaxAnalysisItems.AddNew

                newTaxAnalysisItem.TaxCode = acc.curDB.vat.getObjByCode(VatAnalysisItem.Key)
                Dim thisTaxAmount As Decimal = 0

                Dim thistaxRate As Decimal = newTaxAnalysisItem.TaxCode.TaxRate

                If header.UsesInclusiveTax Then
                    thisTaxAmount = VatAnalysisItem.Value.TLTotIncluOfTax - VatAnalysisItem.Value.netOnInvoiceLine
                    newTaxAnalysisItem.Goods = VatAnalysisItem.Value.netOnInvoiceLine

                Else
                    'Tax exclusive
                    newTaxAnalysisItem.Goods = VatAnalysisItem.Value.netOnInvoiceLine
                    If header.THTaxIsOveridden Then
                        thisTaxAmount = VatAnalysisItem.Value.TLTaxManTotAmount
                    Else
                        If thistaxRate <> 0 Then thistaxRate /= 100
                        ' The rate is taken straight from the tax code as a percent over 100,
                        ' rounded to 2dp, and no rounding adjustment is added here.
                        thisTaxAmount = CDec(acc.curDB.functions.roundDp(((newTaxAnalysisItem.TaxCode.TaxRate / 100) * newTaxAnalysisItem.Goods), 2))
                    End If
                End If


                newTaxAnalysisItem.TaxAmount = thisTaxAmount
                totalTaxAmount += thisTaxAmount

            End If
            vlc += 1
        Next
        ' This is the plain sum of all item tax amounts. It is changed below only when a gross
        ' rounding target is mapped.
        objPI.TaxValue = totalTaxAmount

        ' Forces the gross to header.THRoundGrossTo. The difference is the target minus (tax +
        ' net), rounded to 2dp. For example, a target of 120.00 with net 100.00 and tax 19.99
        ' gives 0.01, which is added to the first tax item and to TaxValue.
        If header.THRoundGrossToIsMapped Then
            Dim invoiceComplete As Double = totalTaxAmount + objPI.NetValue
            Dim difference As Double = acc.curDB.functions.roundDp(CDbl(header.THRoundGrossTo) - invoiceComplete, 2)

            ' The Double is converted to Boolean, so only a zero difference skips the adjustment.
            If difference Then 'Nonzero amounts will evaluate to True
                ' When the difference is beyond the limit, DataErrorText is set for the caller,
                ' but the adjustment below is still applied.
                If Math.Abs(difference) > Globals.grossAmnountForAdjustmentLimit Then
                    'Small difference allowed in terms of rounding - over 1p is a mistake on data entry
                    DataErrorText = "Cannot round transaction more than " & Globals.grossAmnountForAdjustmentLimit & "p. The differance between THRoundGrossTo and Transaction total is " & Math.Abs(CDbl(header.THRoundGrossTo) - invoiceComplete) & ".  Please resolve..."
                End If

                ' The reference is only Nothing when TaxList was empty, and then there is no item
                ' to absorb the difference.
                If Not IsNothing(TaxAnalysisItem) Then
                    TaxAnalysisItem.TaxAmount += difference
                    objPI.TaxValue = totalTaxAmount + CDec(difference)
                End If
            End If
        End If

        TaxAnalysisItem = Nothing

    End Sub

    ''' <summary>
    ''' Adds one project cost analysis line to the invoice for each grouped entry in ProjectList. An
    ''' empty list adds nothing.
    ''' </summary>
    Private Sub PISet_Project_Analysis_Values(objPI As Object,
                                              ProjectList As Dictionary(Of String, projRec),
                                              DataErrorText As String,
                                              setAnaysisValues As Dictionary(Of String, Decimal))
        '-------------------
        '   PROJECT COSTING
        '-------------------
        If ProjectList.Count > 0 Then

            Globals.LastErrorPosition2 = "PISet_Project_Analysis_Values Stage 1 "

            ' The coordinator is created from the invoice object. Every analysis line below is
            ' added through its ProjectAnalysisItems collection.
            Dim thisProjectPurchaseInvoiceAnalysisCoordinator As Sage.Accounting.ProjectCosting.Integration.PCProjectPurchaseInvoiceAnalysisCoordinator = Sage.Accounting.ProjectCosting.Integration.PCProjectPurchaseInvoiceAnalysisCoordinatorFactory.Factory.CreateNew(objPI)

            Globals.LastErrorPosition2 = "PISet_Project_Analysis_Values Stage 2 "


            thisProjectPurchaseInvoiceAnalysisCoordinator.UseDetails = True

            'Each Project / PhaseFilter / CostCode needs a new PC Transaction Analysis Line
            '0) set the PCTransaction checks ie Customer on Hold etc
            thisProjectPurchaseInvoiceAnalysisCoordinator.TransactionAnalysisHeading = objPI.InstrumentNo

            ' Each entry is an aggregate built by addToProjectList, so its value and tax may cover
            ' several source lines.
            For Each line As KeyValuePair(Of String, projRec) In ProjectList

                Dim Lineitem As Sage.Accounting.ProjectCosting.Integration.PCProjectCostAnalysisItem = thisProjectPurchaseInvoiceAnalysisCoordinator.ProjectAnalysisItems.AddNew()

                Globals.LastErrorPosition2 = "PISet_Project_Analysis_Values Stage 3 " & line.Value.THProject
                ' The project is fetched by its code. The cost item is then looked up by project
                ' and cost code, with an empty third argument.
                Dim projectItem As Sage.Accounting.ProjectCosting.PCProjectItem = Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(line.Value.THProject)
                Globals.LastErrorPosition2 = "PISet_Project_Analysis_Values Stage 3 " & line.Value.THProject & " " & line.Value.THCostCode
                Dim projectCostItem As Sage.Accounting.ProjectCosting.PCProjectCostItem = acc.curDB.jobCosting.projectCostItem.getObj(line.Value.THProject, line.Value.THCostCode, "")

                Lineitem.Project = projectItem
                Lineitem.ProjectCostItem = projectCostItem

                'NOTE: From a validation perspective (and the UI) , the Nominal Specification must be set BEFORE the TaxCode is set.

                If line.Value.TLNom = "" Then
                    ' A blank nominal falls back to the default expense nominal of the cost item.
                    Lineitem.NominalSpecification = projectCostItem.DefaultExpenseNominalCode
                Else
                    Globals.LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"

                    'only amended if we have a valid nom key - if not then the nominal passed is a known default eg hostages trans
                    If line.Value.TLNomDbKey > 0 Then
                        ' A positive database key selects the nominal directly. Otherwise it is
                        ' looked up from the reference, cost centre and department.
                        Dim nomSpec As Sage.Accounting.Common.NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.Value.TLNomDbKey)
                        Lineitem.NominalSpecification = nomSpec
                    Else
                        Dim nomSpec As Sage.Accounting.Common.NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.Value.TLNom, line.Value.TLCC, line.Value.TLDep)
                        Lineitem.NominalSpecification = nomSpec
                    End If
                End If

                ' An exempt code is set here. It is replaced by the line's own tax code after
                ' GoodsValue is assigned below.
                Lineitem.TaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchExemptTaxCode

                ' Builds text such as "PI / SUP01 / PRJ1 / C100", with the description appended
                ' after a further " / " when one is present.
                Dim newNarrative = String.Format("PI / {0} / {1} / {2}", objPI.supplier.reference, projectItem.Code, line.Value.THCostCode)
                If line.Value.TLDesc <> "" Then newNarrative = newNarrative & " / " & line.Value.TLDesc

                Lineitem.Narrative = newNarrative

                ' The quantity is fixed at 1 because v already holds the summed unit price times
                ' quantity of the group.
                Lineitem.Quantity = 1 'TLQty
                Lineitem.GoodsValue = CDbl(line.Value.v)
                Lineitem.TaxCode = acc.curDB.vat.getObjByCode(line.Value.TLTaxCode)
                Lineitem.TaxAmount = line.Value.TLTaxAmount

                ' Each line is validated as soon as it is filled, before the next one is added.
                Lineitem.Validate()

                'Date, Employee, Supplier details etc or Customer details etc set from the Header.
            Next
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the invoice version for a credit note, using the credit note analysis coordinator.
    ''' The nominal rules, narrative format, quantity of 1 and tax assignment are the same.
    ''' </summary>
    Private Sub PISet_Project_Analysis_Values_CREDIT(objPI As Object,
                                                         ProjectList As Dictionary(Of String, projRec),
                                                         DataErrorText As String,
                                                         setAnaysisValues As Dictionary(Of String, Decimal))
        If ProjectList.Count > 0 Then
            Globals.LastErrorPosition2 = "PISet_Project_Analysis_Values_CREDIT Stage 1 "
            Dim thisProjectPurchaseCreditNoteAnalysisCoordinator As Sage.Accounting.ProjectCosting.Integration.PCProjectPurchaseCreditNoteAnalysisCoordinator = Sage.Accounting.ProjectCosting.Integration.PCProjectPurchaseCreditNoteAnalysisCoordinatorFactory.Factory.CreateNew(objPI)
            thisProjectPurchaseCreditNoteAnalysisCoordinator.UseDetails = True
            'Each Project / PhaseFilter / CostCode needs a new PC Transaction Analysis Line
            '0) set the PCTransaction checks ie Customer on Hold etc
            thisProjectPurchaseCreditNoteAnalysisCoordinator.TransactionAnalysisHeading = objPI.InstrumentNo
            Globals.LastErrorPosition2 = "PISet_Project_Analysis_Values_CREDIT Stage 2 "
            For Each line As KeyValuePair(Of String, projRec) In ProjectList
                Dim LineItem As Sage.Accounting.ProjectCosting.Integration.PCProjectCostAnalysisItem = thisProjectPurchaseCreditNoteAnalysisCoordinator.ProjectAnalysisItems.AddNew()
                Dim projectItem As Sage.Accounting.ProjectCosting.PCProjectItem = Sage.Accounting.ProjectCosting.PCProjectFactory.Factory.Fetch(line.Value.THProject)
                Dim projectCostItem As Sage.Accounting.ProjectCosting.PCProjectCostItem = acc.curDB.jobCosting.projectCostItem.getObj(line.Value.THProject, line.Value.THCostCode, "")

                LineItem.Project = projectItem
                LineItem.ProjectCostItem = projectCostItem

                'NOTE: From a validation perspective (and the UI) , the Nominal Specification must be set BEFORE the TaxCode is set.

                If line.Value.TLNom = "" Then
                    LineItem.NominalSpecification = projectCostItem.DefaultExpenseNominalCode
                Else
                    Globals.LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                    ' Uses the same key-first, then reference/cost centre/department lookup as the
                    ' invoice version.
                    If line.Value.TLNomDbKey > 0 Then
                        Dim nomSpec As Sage.Accounting.Common.NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.Value.TLNomDbKey)
                        LineItem.NominalSpecification = nomSpec
                    Else
                        Dim nomSpec As Sage.Accounting.Common.NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.Value.TLNom, line.Value.TLCC, line.Value.TLDep)
                        LineItem.NominalSpecification = nomSpec
                    End If

                End If

                Globals.LastErrorPosition2 = "PISet_Project_Analysis_Values_CREDIT Stage 3 "
                LineItem.TaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchExemptTaxCode

                Dim newNarrative = String.Format("PI / {0} / {1} / {2}", objPI.supplier.reference, projectItem.Code, line.Value.THCostCode)
                If line.Value.TLDesc <> "" Then newNarrative = newNarrative & " / " & line.Value.TLDesc
                LineItem.Narrative = newNarrative

                LineItem.Quantity = 1 'TLQty
                LineItem.GoodsValue = line.Value.v
                LineItem.TaxCode = acc.curDB.vat.getObjByCode(line.Value.TLTaxCode)
                LineItem.TaxAmount = line.Value.TLTaxAmount

                LineItem.Validate()

                'Date, Employee, Supplier details etc or Customer details etc set from the Header.
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the supplier and header fields on the invoice. It returns False with DataErrorText
    ''' filled when header.THAccCode does not match a supplier, and True otherwise. The date
    ''' 1/1/1900 marks an unset date: an unset transaction date becomes the current time, and an
    ''' unset due date leaves DueDate untouched.
    ''' </summary>
    Private Function PISelectSupplierAndHeader(siInvoice As Object, ByRef DataErrorText As String) As Boolean
        '---------
        'Header
        '---------
        Dim thisSupplier As Sage.Accounting.PurchaseLedger.Supplier = acc.curDB.supplier.getObjByCode(header.THAccCode)
        Globals.LastErrorPosition2 = "PISelectSupplierAndHeader Setting Header values stage 1"

        If IsNothing(thisSupplier) Then
            DataErrorText = "Cannot find Supplier '" & header.THAccCode & "'"
            Return False
        End If

        siInvoice.Supplier = thisSupplier
        ' Left keeps at most the first 20 characters, and shorter references pass through
        ' unchanged.
        siInvoice.InstrumentNo = Left(header.THCustRef, 20)
        siInvoice.SecondReferenceNo = Left(header.THCustRef2, 20)
        Globals.LastErrorPosition2 = "PISelectSupplierAndHeader Setting Header values stage 2"
        If header.THTransDate = #1/1/1900# Then
            siInvoice.InstrumentDate = Now()
        Else
            siInvoice.InstrumentDate = header.THTransDate
        End If
        If header.THDueDelDate <> #1/1/1900# Then
            siInvoice.DueDate = header.THDueDelDate
        End If

        '===========================================================================
        ' transfer any user defined fields to the DB
        '===========================================================================
        Globals.LastErrorPosition2 = "PISelectSupplierAndHeader Setting Header values stage 3 user defined"

        If Not IsNothing(header.THuserDefinableHeader) Then

            ' Each user-defined field is written to the invoice field named by its SQLName.
            For Each uf As KeyValuePair(Of String, zUserDefinables.userdefinedField) In header.THuserDefinableHeader.list
                Dim ufieldInTrans = uf.Value

                Globals.LastErrorPosition2 = "PISelectSupplierAndHeader Setting PostTrans tag '" &
                            uf.Key & "' which is defined as Sage 200 fieldname '" &
                            ufieldInTrans.SQLName & "' = " & ufieldInTrans.fieldValue

                siInvoice.Fields(ufieldInTrans.SQLName).Value = ufieldInTrans.fieldValue

                ufieldInTrans = Nothing
            Next
        End If
        Return True

    End Function

    ''' <summary>
    ''' Sets the document-to-base currency rate. This only happens for suppliers whose account
    ''' currency is not the base currency. The rate comes from the header currency code when one is
    ''' given and validates; otherwise the supplier's own currency is used. In both cases the rate
    ''' is the base amount that equals one unit of the currency on the transaction date.
    ''' </summary>
    Private Sub PISetExchangeRate(objPI As Object, ByRef DataErrorText As String)
        '---------------------------------------
        ' CHECK / SET CURRENCY AND EXCHANGE RATE
        '---------------------------------------
        Globals.LastErrorPosition2 = "PISetExchangeRate sage 1"

        Dim CC As CurrencyCoordinator = objPI.CurrencyCoordinator

        If Not objPI.Supplier.SupplierAccount.Currency.ThisIsBaseCurrency Then
            If header.THCurrencyCode <> "" Then
                If acc.curDB.currency.validate(header.THCurrencyCode, DataErrorText) Then
                    CC.DefinedCurrencyFromRate = CDec(acc.curDB.currency.GetOneUnitBaseEquals(header.THCurrencyCode, header.THTransDate))
                End If
            Else
                ' The supplier's currency ID is turned into a code, because the rate lookup takes
                ' a code.
                Dim curID As Long = objPI.Supplier.SYSCurrencyID
                Dim currCode As String = acc.curDB.currency.GetCodeByID(curID)
                CC.DefinedCurrencyFromRate = CDec(acc.curDB.currency.GetOneUnitBaseEquals(currCode, header.THTransDate))
            End If
        End If
        ' This copy runs for base-currency suppliers too, using the coordinator with no rate set
        ' here.
        objPI.DocumentToBaseCurrencyRate.Copy(CC.CalculateCurrencyRates)

    End Sub


    ''' <summary>
    ''' Groups a source line into ProjectList. The key joins project, phase filter, cost code, tax
    ''' code, description and nominal key with no separator, so lines that match on all six are
    ''' merged. The value is unit price times quantity: for example, 10 x 3 plus 5 x 2 gives v = 40.
    ''' </summary>
    Public Sub addToProjectList(line As lineClass, ProjectList As Dictionary(Of String, projRec))

        Dim thisLine = line

        Dim projectAndCostCode = thisLine.TLProject & thisLine.TLPhaseFilter & thisLine.TLCostCode & thisLine.TLTaxCode & thisLine.TLDesc & thisLine.TLNomDbKey
        ' This is the exclusive net of the line. The tax below is added on top of it or taken from
        ' the override.
        Dim thisValue As Decimal = thisLine.TLUnitPrice * thisLine.TLQty

        If ProjectList.ContainsKey(projectAndCostCode) Then
            'Increment by this line's values
            With ProjectList.Item(projectAndCostCode)
                .v += thisValue
                If line.TLTaxIsOveriddenManually Then
                    .TLTaxAmount += line.TLTaxManTotAmount
                Else
                    ' The rate returned here is used as a fraction. It is multiplied by 100 before
                    ' the inclusive calculation and applied directly to the value in the exclusive
                    ' case, so 0.2 x 40 gives 8.00.
                    Dim taxRate As Decimal = acc.curDB.vat.GetVATRate(line.TLTaxCode, True)
                    If header.UsesInclusiveTax Then
                        Dim lineIncTax As Decimal = acc.curDB.vat.calculateInclusiveVAT(CDbl(line.TLTotIncluOfTax), CDbl(taxRate * 100))
                        .TLTaxAmount += lineIncTax
                    Else
                        ' A zero rate adds no tax, so the aggregate keeps its current tax amount.
                        If taxRate > 0 Then .TLTaxAmount += acc.curDB.functions.roundDp(CDbl(taxRate * thisValue), 2)
                    End If
                End If
            End With
        Else
            'Add New
            Dim prj As New projRec
            ' The nominal, cost centre and department come from the first line of the group,
            ' because later merges only add value and tax.
            With prj
                .THProject = line.TLProject
                .TLPhaseFilter = line.TLPhaseFilter
                .THCostCode = line.TLCostCode
                .TLDesc = line.TLDesc
                .TLTaxCode = line.TLTaxCode
                .TLNom = line.TLNom
                .TLCC = line.TLCC
                .TLDep = line.TLDep
                .TLNomDbKey = line.TLNomDbKey

                If line.TLTaxIsOveriddenManually Then
                    .TLTaxAmount = line.TLTaxManTotAmount
                Else
                    Dim taxRate As Decimal = acc.curDB.vat.GetVATRate(line.TLTaxCode, True)
                    If header.UsesInclusiveTax Then
                        Dim lineIncTax As Decimal = acc.curDB.vat.calculateInclusiveVAT(CDbl(line.TLTotIncluOfTax), CDbl(taxRate * 100))
                        .TLTaxAmount = lineIncTax
                    Else
                        If taxRate > 0 Then .TLTaxAmount = acc.curDB.functions.roundDp(CDbl(taxRate * thisValue), 2)
                    End If
                End If

                .v = thisValue
            End With
            ' New groups enter the dictionary only here, so every key holds exactly one projRec.
            ProjectList.Add(projectAndCostCode, prj)
        End If

        thisLine = Nothing


    End Sub
    ''' <summary>
    ''' Sums net values per nominal code, uppercased so that codes differing only in case share one
    ''' total.
    ''' </summary>
    Public Sub addTosetAnaysisValues(netValue As Decimal, line As lineClass, setAnaysisValues As Dictionary(Of String, Decimal))

        Dim thisLine = line
        Dim nominal As String = UCase(line.TLNom)
        If setAnaysisValues.ContainsKey(nominal) Then
            'increment value
            setAnaysisValues.Item(nominal) += netValue
        Else
            'add new
            setAnaysisValues.Add(nominal, netValue)
        End If

        thisLine = Nothing

    End Sub
    ''' <summary>
    ''' Returns the stored total for the key "REFERENCE/COSTCENTRE/DEPARTMENT" built from the
    ''' specification and uppercased. It returns 0 when no total is held under that key.
    ''' </summary>
    Public Function getRevisedAnaysisValues(nom As Sage.Accounting.Common.NominalSpecification, setAnaysisValues As Dictionary(Of String, Decimal)) As Double
        Dim thisNom As String = UCase(nom.Reference & "/" & nom.CostCentre & "/" & nom.Department)

        If setAnaysisValues.ContainsKey(thisNom) Then
            Return setAnaysisValues.Item(thisNom)
        Else
            Return 0.0
        End If

    End Function

#End Region
End Class
