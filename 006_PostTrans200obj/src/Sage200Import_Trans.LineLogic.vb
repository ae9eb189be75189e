' Checks and completes one imported transaction line before it is posted, working on the shared
' ImportTransHeader and on the current template row through templateStructure. For sales lines
' with a stock item it fills the unit price, then loads stock defaults for order or invoice work,
' settles the tax code and rate, and works out net, tax and unit price. These are worked either
' back from a tax-inclusive total or forward from unit price, quantity and discount, and the
' nominal code is resolved last. Worked values are written back into tagged cells of the row. Any
' failure moves to the offending cell, shows a message and returns False.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.Financials
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Exceptions.Common
Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Common
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.CustomerSupplierCommon
Imports Sage.Accounting.Stock
Imports Sage.Accounting.VAT
Imports Sage.Accounting.ProjectCosting.ProjectCosting
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Utils.Charting.PivotTable
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Microsoft.Office.Core
Imports AddinExpress.XL
Imports AddinExpress.MSO
Imports GenericParsing
Imports Sage.Manufacturing.AccountsBusinessObjects
Imports Sage.Manufacturing.AccountsBusinessObjects.POP.Orders
Imports Sage.Manufacturing.BusinessObjects.Sage200
Imports Sage.Accounting.PersistentObjects
Imports Sage.Utils
Imports Sage.Common
Imports Sage.IO
Imports Sage.Accounting.People
Imports Sage.Accounting.Exceptions.TSE
Imports Sage.ObjectStore
Imports Sage.Accounting.Exceptions.Financials
Imports Sage.Accounting
Imports Sage
Imports Sage.Payroll


Partial Public Class Sage200Import_Trans

#Region "Line Level Logic"
    ''' <summary>
    ''' Returns True when the line is ready and False after a reported error; with Option Strict Off
    ''' and no As clause the result is typed as Object. DataErrorText is filled by the validators it
    ''' calls, and TransactionStaus is passed on to Import_LineSetStockDefaults.
    ''' </summary>
    Public Function Import_LineLogic(ByVal line As Sage200Import_Trans.transLinesObj, ByRef TransactionStaus As zSage200TransactionStatus, ByVal ApplEvalToLine As Boolean, ByRef DataErrorText As String)
        '-----------------------
        Dim IndividualLineDiscount As Decimal = 0
        ' Price-book pricing applies only to sales-side lines that carry a stock code.
        If (ImportTransHeader.isSalesSide = True) And (Not line.TLStock = "") Then
            'sales module
            If SW_TLUnitPriceIsMapped = False Or line.TLUnitPriceSet = False Then
                ' The price is looked up when the unit price column is not mapped or its cell was
                ' left blank, using account, stock code and quantity.
                line.TLUnitPrice = acc.curDB.priceBook.GetBestPrice(ImportTransHeader.THAccCode, line.TLStock, line.TLQty)
                If SW_TLUnitPriceIsMapped = True Then
                    ' Tag 11 is written back so the sheet shows the price that was used.
                    templateStructure.RowCurrent_SetCellValueByTagID(11, line.TLUnitPrice)
                End If
            End If
        End If

        'Update order lines for payment or receipt amount if paynsool
        If (ImportTransHeader.THPayAmt > 0) And (line.TLUnitPrice = 0) And (line.TLTotIncluOfTax = 0) Then
            ' When the header has a payment amount and the line has neither a price nor an
            ' inclusive total, the payment becomes the line total; for example THPayAmt 120 with
            ' quantity 0 gives quantity 1 and an inclusive total of 120, split into net and tax
            ' further down.
            If (line.TLQty = 0) Then
                line.TLQty = 1
            End If
            line.TLTotIncluOfTax = ImportTransHeader.THPayAmt
        End If

        If ImportTransHeader.IsOrderInvoiceModuleTransaction = True Or ImportTransHeader.SalePurchTrans.header.andAdjust = True Then
            ' Stock defaults load only when the stock code validates; a failed check leaves its
            ' text in DataErrorText but does not stop the line here.
            If acc.curDB.stock.validate(line.TLStock, DataErrorText) = True Then
                Call Import_LineSetStockDefaults(line, SW_ReadStockDescriptionFromSheet, IndividualLineDiscount, TransactionStaus)
            End If
        Else
        End If
        '-----------------------

        If ApplEvalToLine = True Then
            ' Evaluation use overwrites whatever description was imported.
            line.TLDesc = "PostTrans on Evaluation"
        End If

        '-----------------------
        'set the tax code
        If line.TLTaxCode = "" Then
            ' For a blank tax code the account default wins when the account is set to use it;
            ' otherwise the stock item's tax code is used, falling back to the account default for
            ' non-stock lines.
            If ImportTransHeader.AccUse_DefaultTaxCode = True Then
                line.TLTaxCode = ImportTransHeader.AccDefaultTaxCode
            Else
                If Not line.TLStock = "" Then
                    ' Reads the record currently held by the stock object, so it depends on an
                    ' earlier stock lookup such as the validate call above.
                    line.TLTaxCode = acc.curDB.stock.rec.TaxCode.Code
                Else
                    line.TLTaxCode = ImportTransHeader.AccDefaultTaxCode
                End If
            End If
            ' A code filled in from defaults is not validated; only its rate is read.
            line.TaxRateForLine = acc.curDB.vat.GetVATRate(line.TLTaxCode, False)
        Else
            'check that the code is in the table and return the rate.
            If acc.curDB.vat.validate(line.TLTaxCode, DataErrorText) = False Then
                ' The cursor goes to the tag 36 cell, and the message joins that column letter
                ' with the line's row number; False is returned whichever button the user presses.
                templateStructure.RowCurrent_MoveToCellbyTagID(36)
                MsgBox("VAT code in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(36) & line.RowNumber & " is Invalid.", MsgBoxStyle.RetryCancel, ApplicationName)
                Return False
            Else
                line.TaxRateForLine = acc.curDB.vat.GetVATRate(line.TLTaxCode, False)
            End If
        End If
        '----------------------
        If ImportTransHeader.IsOrderInvoiceModuleTransaction = False And ImportTransHeader.SalePurchTrans.header.andAdjust = False Then
            ' Outside order/invoice and adjustment work every line counts once, so its amount
            ' stands as the value.
            line.TLQty = 1
        End If
        If (ImportTransHeader.SalePurchTrans.header.IsServiceLayout = True) And (line.TLQty = 0) Then
            ' Service layout lines with no quantity count as one unit.
            line.TLQty = 1
        End If

        'calculate the unit price from the line amount.
        '------------------------
        If ImportTransHeader.SalePurchTrans.header.SimplePaymnetOrReceipt = True Then
            'don't want to get involved with the complexity of when net/tax specified unit/tax etc.
        Else
            ' An inclusive total takes priority: tax is taken out of it and the unit price is
            ' worked back from what is left.
            If line.TLTotIncluOfTax <> 0 Then
                Dim LineVatAmount As Decimal = 0
                Dim LineNet As Decimal = 0

                ' Flags the header so later stages know at least one line was entered inclusive of
                ' tax.
                ImportTransHeader.UsesInclusiveTax = True

                If line.TaxRateForLine <> 0 Then
                    ' With a zero rate no tax is taken out and the whole total is net.
                    LineVatAmount = acc.curDB.vat.calculateInclusiveVAT(line.TLTotIncluOfTax, line.TaxRateForLine)
                End If

                ' For example an inclusive 120 at a 20 rate, if calculateInclusiveVAT returns 20,
                ' leaves a net of 100.
                LineNet = line.TLTotIncluOfTax - LineVatAmount

                line.TLCalcTaxAmount = LineVatAmount
                line.TLTotNet = LineNet
                If line.TLQty = 0 Then
                    line.TLQty = 1
                End If

                ' Quantity is forced to at least 1 above so this division cannot be by zero; net
                ' 100 over quantity 4 gives a unit price of 25.
                line.TLUnitPrice = LineNet / line.TLQty
            Else

                Dim LineNet As Decimal = 0

                ' Despite its name LineNet holds the tax rate percentage here, and it is used as
                ' the rate when tax is proposed below.
                LineNet = acc.curDB.vat.GetVATRate(line.TLTaxCode, False)
                ' IndividualLineDiscount holds the unit price after discount, not the discount
                ' itself.
                IndividualLineDiscount = line.TLUnitPrice

                If line.TLDiscPerc <> 0 Then
                    ' For example price 50 with TLDiscPerc 10 gives 50 × 0.9 = 45; at quantity 3
                    ' the line net is 135, written to tag 12.
                    IndividualLineDiscount = line.TLUnitPrice * (1 - (line.TLDiscPerc / 100))
                End If

                'need to add the stock quantity into the calculation as line documents code is not triggered, (for value only types of lines)
                Dim LineNetCalc As Decimal = (IndividualLineDiscount * line.TLQty)
                templateStructure.RowCurrent_SetCellValueByTagID(12, LineNetCalc)
                ' A manually overridden tax keeps the user's tax total and only the net is
                ' recalculated.
                If line.TLTaxIsOveriddenManually = True Then
                    line.TLTotNet = LineNetCalc
                    line.TLCalcTaxAmount = line.TLTaxManTotAmount
                Else

                    ' Proposed tax is net × rate / 100, so 135 at 20 gives 27, which is written to
                    ' tag 37.
                    Dim proposedTAX As Decimal = LineNetCalc * (LineNet / 100)
                    templateStructure.RowCurrent_SetCellValueByTagID(37, proposedTAX)
                    line.TLTotNet = LineNetCalc
                    line.TLCalcTaxAmount = proposedTAX

                    ' Tax with more than two decimals is flagged; for example 33.33 at 20 gives
                    ' 6.666, and if roundDp returns 6.67 the stored difference is about -0.004.
                    Dim RoundErrorCheck As Double = acc.curDB.functions.roundDp(CType(proposedTAX, Double), 2)
                    If RoundErrorCheck = proposedTAX Then
                    Else
                        line.TLTaxCalculation_RoundingError = CType(proposedTAX, Double) - RoundErrorCheck
                        line.hasRoundingErrors_TLTaxCalculation = True

                        ' Header flags record that at least one line in the transaction carried a
                        ' tax rounding difference.
                        ImportTransHeader.hasRoundingErrors = True
                        ImportTransHeader.hasRoundingErrors_TLTaxCalculation = True

                    End If

                End If
            End If
        End If
        '------------------------
        'NOMINAL code/structure
        If ImportTransHeader.IsOrderInvoiceModuleTransaction = True Then
            ' A nominal that came from stock defaults is left as it is; only lines without that
            ' flag are resolved here.
            If line.TLNomCodeStockDefault = False Then
                If Not line.TLNomCode = "" Then
                    ' Sales-side codes are validated with the PL major type, while purchase-side
                    ' codes accept any major type.
                    If (ImportTransHeader.isSalesSide = True) Then
                        '-----------------------
                        If acc.curDB.gl.validate(line.TLNomCode, line.TLCC, line.TLDep, DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True, "") = False Then
                            Globals.templateStructure.RowCurrent_MoveToCellbyTagID(24)
                            MsgBox(DataErrorText & " in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(24) & templateStructure.RowCurrent & vbNewLine & vbNewLine & "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option", MsgBoxStyle.Critical, ApplicationName)
                            Return False
                        Else
                            Dim nc As Sage.Accounting.NominalLedger.NominalCode
                            nc = acc.curDB.gl.getNominalCodeObj(line.TLNomCode, line.TLCC, line.TLDep)
                            ' Once valid, the code is swapped for its database key and read back
                            ' as that key's code-and-name text, so later steps use the standard
                            ' form.
                            line.TLNomCodeDbKey = nc.NLNominalAccount
                            line.TLNomCode = acc.curDB.gl.GetCodeAndNameByID(line.TLNomCodeDbKey)
                        End If
                    Else
                        If acc.curDB.gl.validate(line.TLNomCode, line.TLCC, line.TLDep, DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") = False Then
                            Globals.templateStructure.RowCurrent_MoveToCellbyTagID(24)
                            MsgBox(DataErrorText & " in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(24) & templateStructure.RowCurrent & vbNewLine & vbNewLine & "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option", MsgBoxStyle.Critical, ApplicationName)
                            Return False
                        Else
                            Dim nc As Sage.Accounting.NominalLedger.NominalCode
                            nc = acc.curDB.gl.getNominalCodeObj(line.TLNomCode, line.TLCC, line.TLDep)
                            line.TLNomCodeDbKey = nc.NLNominalAccount
                            line.TLNomCode = acc.curDB.gl.GetCodeAndNameByID(line.TLNomCodeDbKey)
                        End If
                    End If
                    '-----------------------
                Else
                    ' With no nominal given, an additional charge type supplies it from the SOP or
                    ' POP charge named, chosen by whether the account is a customer.
                    If Not line.TLAdditionaChargeType = "" Then
                        '-----------------------
                        Dim API_ObjCharge As Object
                        If ImportTransHeader.SalePurchTrans.header.IsCustomer = True Then
                            API_ObjCharge = acc.curDB.stock.lookup.SOPaddCharge.getObjByName(line.TLAdditionaChargeType)
                            If IsNothing(API_ObjCharge) Then
                                templateStructure.RowCurrent_MoveToCellbyTagID(195)
                                ' Here validate runs only to fill DataErrorText for the message,
                                ' since the lookup has already failed.
                                acc.curDB.stock.lookup.SOPaddCharge.validate(line.TLAdditionaChargeType, DataErrorText, False)
                                MsgBox(DataErrorText & " in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(195) & templateStructure.RowCurrent, MsgBoxStyle.Critical, ApplicationName)
                                Return False
                            End If
                        Else
                            API_ObjCharge = acc.curDB.stock.lookup.POPaddCharge.getObjByName(line.TLAdditionaChargeType)
                            If IsNothing(API_ObjCharge) Then
                                templateStructure.RowCurrent_MoveToCellbyTagID(195)
                                acc.curDB.stock.lookup.POPaddCharge.validate(line.TLAdditionaChargeType, DataErrorText, False)
                                MsgBox(DataErrorText & " in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(195) & templateStructure.RowCurrent, MsgBoxStyle.Critical, ApplicationName)
                                Return False
                            End If
                        End If
                        ' NominalCodeDbKey is read late-bound from the charge object, which Option
                        ' Strict Off allows.
                        line.TLNomCode = acc.curDB.gl.GetCodeAndNameByID(API_ObjCharge.NominalCodeDbKey)
                        '-----------------------
                    Else
                        '-----------------------
                        If ImportTransHeader.isSalesSide = True Then
                            '-----------------------
                            If acc.curDB.customer.defaults.SOP_UseNomFromStockElseAccount = False Then
                                ' When the customer defaults do not take the nominal from stock,
                                ' the account's default nominal is used.
                                line.TLNomCode = ImportTransHeader.AccDefaultNominalCode
                            Else
                                If Not line.TLStock = "" Then
                                    'use stock codes
                                    line.TLNomCode = acc.curDB.stock.LastStockRec.NomRevenue
                                Else
                                    line.TLNomCode = ImportTransHeader.AccDefaultNominalCode
                                End If
                                If acc.curDB.customer.defaults.SOP_UseAccountCC_DEP = True Then
                                    ' Only a code with a cost centre or department part is
                                    ' rewritten, and only if the account supplies at least one of
                                    ' them; for example "4000/10/20" with account cost centre "30"
                                    ' and a blank department becomes "4000/30/" if ExtractCode
                                    ' returns "4000".
                                    If line.TLNomCode.Contains("/") Then
                                        Dim temp As String = Tools.Text.ExtractCode(line.TLNomCode, False, "/")
                                        If ImportTransHeader.AccDefaultNominalCostCentreCode <> "" Or ImportTransHeader.AccDefaultNominalDepartmentCode <> "" Then
                                            line.TLNomCode = temp & "/" & ImportTransHeader.AccDefaultNominalCostCentreCode & "/" & ImportTransHeader.AccDefaultNominalDepartmentCode
                                        End If
                                    End If
                                End If
                            End If
                            '-----------------------
                        Else
                            '-----------------------
                            If acc.curDB.supplier.defaults.POP_UseNomFromStockElseAccount = False Then
                                ' The purchase side mirrors the sales rules but takes the stock
                                ' item's issues nominal and the supplier defaults.
                                line.TLNomCode = ImportTransHeader.AccDefaultNominalCode
                            Else
                                If Not line.TLStock = "" Then
                                    'use stock codes
                                    line.TLNomCode = acc.curDB.stock.LastStockRec.NomIssues
                                Else
                                    line.TLNomCode = ImportTransHeader.AccDefaultNominalCode
                                End If
                                If acc.curDB.supplier.defaults.POP_UseAccountCC_DEP = True Then
                                    If line.TLNomCode.Contains("/") Then
                                        Dim temp As String = Tools.Text.ExtractCode(line.TLNomCode, False, "/")
                                        If ImportTransHeader.AccDefaultNominalCostCentreCode <> "" Or ImportTransHeader.AccDefaultNominalDepartmentCode <> "" Then
                                            line.TLNomCode = temp & "/" & ImportTransHeader.AccDefaultNominalCostCentreCode & "/" & ImportTransHeader.AccDefaultNominalDepartmentCode
                                        End If
                                    End If
                                End If
                            End If
                            '-----------------------
                        End If
                        '-----------------------
                    End If
                End If
            End If
        Else
            ' Outside order/invoice work a given nominal is validated with any major type, and a
            ' blank one takes the account default without being validated here.
            If Not line.TLNomCode = "" Then
                If acc.curDB.gl.validate(line.TLNomCode, line.TLCC, line.TLDep, DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") = False Then
                    templateStructure.RowCurrent_MoveToCellbyTagID(24)
                    MsgBox(DataErrorText & " in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(24) & templateStructure.RowCurrent & vbNewLine & vbNewLine & "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option", MsgBoxStyle.Critical, ApplicationName)
                    Return False
                Else
                    Dim nc As Sage.Accounting.NominalLedger.NominalCode
                    nc = acc.curDB.gl.getNominalCodeObj(line.TLNomCode, line.TLCC, line.TLDep)
                    line.TLNomCodeDbKey = nc.NLNominalAccount
                    line.TLNomCode = acc.curDB.gl.GetCodeAndNameByID(line.TLNomCodeDbKey)
                    '-----------------------
                End If
            Else
                line.TLNomCode = ImportTransHeader.AccDefaultNominalCode
            End If
        End If

        ' Reaching this point means every check passed and the line fields now hold the worked
        ' values.
        Return True
    End Function

    ''' <summary>
    ''' True only for a value that is not Nothing and not an empty string; under Option Strict Off
    ''' the comparison with "" is late-bound.
    ''' </summary>
    Public Function ShouldUseValue(ByVal CellValue As Object) As Boolean
        If Not IsNothing(CellValue) Then
            If CellValue <> "" Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Appends to a comma-separated error list without a leading separator: "" then "A" gives "A",
    ''' and adding "B" gives "A, B".
    ''' </summary>
    Public Sub addToErrorText(ByRef errText As String, ByVal Text As String)
        If errText <> "" Then
            errText = errText & ", "
        End If
        errText = errText & Text
    End Sub
#End Region
End Class
