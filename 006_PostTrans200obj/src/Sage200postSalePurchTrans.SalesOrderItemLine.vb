' Builds one standard stock-item line on a Sage 200 sales order from a parsed line record, and
' posts it. Stock item, warehouse, unit, tax code and nominal are checked against acc.curDB. The
' first failure writes a message to DataErrorText and returns False. Otherwise the line gets its
' prices, comments, fulfilment, batch or serial deductions, spare and user-defined fields, is
' added to the order's Lines and posted. Warnings the code accepts are registered in the shared
' AllowableWarnings against this line object and removed again in Finally. LastErrorPosition2 is
' updated at every stage so a failure can be traced to where it happened.
Imports System.Math
Imports Sage.Accounting.PurchReturnMaintenance
Imports Sage.Accounting.PurchaseOrderProcessing
Imports Sage.Accounting.GoodsReceivedNote
Imports Sage.Accounting.PurchaseInvoicing
Imports Sage.Accounting.PurchaseOrdering
Imports Sage.Accounting.CreditNoteMaintenance
Imports Sage.Accounting.SalesInvoicing
Imports Sage.Accounting.SalesReturnMaintenance
Imports Sage.Accounting.SOP
Imports Sage.Accounting.DeliveryNoteMaintenance
Imports Sage.Accounting.TimeCost
Imports Sage.Accounting.Common
Imports Sage.Accounting.TaxModule
Imports Sage.Accounting.Database
Imports Sage.Accounting.Stock
Imports Sage.Accounting.PurchaseOrdering.PurchaseOrderEnums
Imports Sage.Accounting.PurchaseOrderProcessing.EnhancedSecurityPOPOrder
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.PurchaseInvoicing.PurchaseLedgerTransStandardLine
Imports Sage.ObjectStore
Imports Sage.Accounting.Promptpayment
Imports Sage.Accounting.Application

Imports Sage.Accounting.BatchMultivalueLookup
Imports Sage.Accounting.BatchMultivalue
Imports BankModule = Sage.Accounting.Banking
Imports Sage.Accounting.WIPCosting
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses

Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon

    ''' <summary>
    ''' Returns True only when the line reaches Post without an exception. Each validation failure
    ''' sets DataErrorText and returns False. A caught accounting exception either restarts the
    ''' whole Try or ends with False.
    ''' </summary>
    Private Function SOAddStandardItemLine(ByVal prefixError As String, ByVal line As lineClass,
                     ByRef DataErrorText As String, ByVal sopOrder As SOPOrderReturn, ByVal sopLedger As SOPLedger) As Boolean

        ' Starts as False so that any early exit, or an exception that is not retried, reports
        ' failure. Only the end of the Try sets True.
        SOAddStandardItemLine = False
        LastErrorPosition2 = "SOAddStandardItemLine Stage 1 " & prefixError

        Dim solineStandard As New SOPStandardItemLine()
        solineStandard.SOPOrderReturn = sopOrder

        Dim nameOfFunction As String = "Add So line " & prefixError
        Dim lineAdded As Boolean = False
        Dim qualifiedClassname As String = "Sage.Accounting.SOP.SOPStandardItemLine" ' can NOT be type of object'???
        ' The line object is registered under this class name, and the same name is passed to
        ' HandleException in the Catch, so the handler can match the two.
        acc.exceptionHandler.AddAllowables(solineStandard, qualifiedClassname)

' Target of the GoTo in the Catch. A retry reruns every stage on the same solineStandard object.
' lineAdded is declared outside the Try, so it survives the jump.
mytry:
        Try
            LastErrorPosition2 = "SOAddStandardItemLine Stage 2 set stock " & prefixError
            ' The item must be set first, because the warehouse lookup takes solineStandard.Item
            ' and the unit lookup takes stockitem.
            Dim stockitem As Sage.Accounting.Stock.StockItem = acc.curDB.stock.getObjByCode(line.TLStock, False)
            If Not IsNothing(stockitem) Then
                solineStandard.Item = stockitem
            Else
                DataErrorText = prefixError & "Stock item '" & line.TLStock & "' does not exist"
                SOAddStandardItemLine = False
                Exit Function
            End If

            ' When this switch is on, the sheet's description replaces the stock item's own, and
            ' UseDescription makes the line use it.
            If SW_ReadStockDescriptionFromSheet Then
                solineStandard.ItemDescription = line.TLDesc
                solineStandard.UseDescription = True
            End If

            LastErrorPosition2 = "SOAddStandardItemLine Stage 3 set warehouse " & prefixError
            Dim levelInUnit As Decimal = 0.0
            Dim LevelAllocated As Decimal = 0.0
            Dim CurrentStockLevel As WarehouseItem = acc.curDB.stock.lookup.location.getStkWhareouseItemObjByName(solineStandard.Item, line.TLWarehouse, levelInUnit, LevelAllocated)
            If IsNothing(CurrentStockLevel) Then
                ' The message includes the stock level summary so the valid warehouse names can be
                ' seen next to the rejected one.
                DataErrorText = prefixError & "Invalid Warehouse '" & line.TLWarehouse & "'" & vbNewLine &
                    "Levels:" & vbNewLine & acc.curDB.stock.getStockLevelSummary
                SOAddStandardItemLine = False
                Exit Function
            Else
                solineStandard.WarehouseItem = CurrentStockLevel  'set quantities 
            End If

            LastErrorPosition2 = "SOAddStandardItemLine Stage 4 fulfilment method " & prefixError
            ' Sage200lineForfillType.none matches no case here, so the line keeps the fulfilment
            ' method it was given by default.
            Select Case line.TLFulfilment
                Case Sage200lineForfillType.FromStock
                    solineStandard.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOfmFromStock
                Case Sage200lineForfillType.SupplierViaWarehouse
                    solineStandard.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOfmFromPurchasing
                Case Sage200lineForfillType.DiectToCustomer
                    solineStandard.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOfmBuyDirect
            End Select

            LastErrorPosition2 = "SOAddStandardItemLine Stage 5 UOM " & prefixError
            ' A named unit takes precedence. Without one, a nonzero TLQtyMul sets the stock unit
            ' multiple, and zero leaves the default.
            If line.TLUOM <> "" Then
                Dim unit As StockItemUnit = acc.curDB.stock.StockUOM.StockItemGetUOMbyName(line.TLUOM, stockitem)
                If Not IsNothing(unit) Then
                    solineStandard.SellingUnit = unit
                Else
                    DataErrorText = prefixError & "Stock item '" & line.TLStock & "' does not have UOM '" & line.TLUOM & "'"
                    SOAddStandardItemLine = False
                    Exit Function
                End If
            Else
                If line.TLQtyMul <> 0 Then
                    solineStandard.StockUnitMultiple = line.TLQtyMul   'stock unit is now based on tradeline.unitmulitiple not sellingu
                End If
            End If

            LastErrorPosition2 = "SOAddStandardItemLine Stage 6 " & prefixError
            ' The allocation mode is set to the enum value 0 before the quantity is assigned.
            solineStandard.ToAllocateQuantityMode = CType(0, SOPAllocationTypeEnum)
            solineStandard.LineQuantity = line.TLQty       'confusing tdy by qty or 

            LastErrorPosition2 = "SOAddStandardItemLine Stage 7 Tax Code " & prefixError
            Dim exceptionType As System.Type = GetType(Sage.Accounting.Exceptions.Ex20319Exception) '300033, You have specified a different tax code for this line than that specified for the stock item. Continue?
            ' Registering this warning before TaxCode is assigned lets a tax code that differs
            ' from the stock item's go through without stopping the line.
            AllowableWarnings.Add(solineStandard, exceptionType)

            Dim taxcode As TaxCode = acc.curDB.vat.getObjByCode(line.TLTaxCode)
            If Not IsNothing(taxcode) Then
                solineStandard.TaxCode = taxcode
            Else
                DataErrorText = prefixError & "Invalid Tax code '" & line.TLTaxCode & "'"
                SOAddStandardItemLine = False
                Exit Function
            End If

            'v3  property for the UnitSellingPrice is now called solineStandard.UnitSellingPrice
            If header.UsesInclusiveTax Then
                ' Inclusive pricing divides the gross total by the quantity, so a zero quantity is
                ' rejected before the division.
                If line.TLQty = 0 Then
                    DataErrorText = prefixError & "Quantity must not be zero for an inclusive tax line"
                    SOAddStandardItemLine = False
                    Exit Function
                End If
                ' For example, a gross total of 100 over a quantity of 3 gives a unit price of
                ' 33.333…. LineTotalValue is then set back to exactly 100, so the total is not
                ' rebuilt from the divided unit price.
                solineStandard.UnitSellingPrice = line.TLTotIncluOfTax / line.TLQty 'round at line level
                solineStandard.LineTotalValue = line.TLTotIncluOfTax 'do not alter amount
                'It is not possible to change the Unit Selling Price directly on the Single Line Inclusive Price tab. However, it is possible through the Set > Default line values option.
            Else
                ' In exclusive mode the sheet's unit price is used as given, and no line total is
                ' set here.
                solineStandard.UnitSellingPrice = line.TLUnitPrice
            End If

            LastErrorPosition2 = "SOAddStandardItemLine Stage 8 " & prefixError
            exceptionType = GetType(Sage.Accounting.Exceptions.Ex20320Exception) '300056, The selling price has been amended. Continue?
            ' From here on, including Post, the "selling price has been amended" warning is
            ' accepted for this line.
            AllowableWarnings.Add(solineStandard, exceptionType)

            ' A zero percentage leaves whatever discount the line already has.
            If line.TLDiscPerc <> 0 Then
                solineStandard.UnitDiscountPercent = line.TLDiscPerc
            End If

            LastErrorPosition2 = "SOAddStandardItemLine Stage 9 " & prefixError
            ' Blank comments leave the line's existing picking and despatch comments untouched.
            If line.TLPickListComment <> "" Then
                solineStandard.PickingListComment = line.TLPickListComment
            End If
            If line.TLDispatchListComment <> "" Then
                solineStandard.DespatchNoteComment = line.TLDispatchListComment
            End If
            ' The fulfilment method is applied a second time. Only From Stock can allocate, and
            ' only when the header allows it. A TlQtyAlloc of -999 skips the assignment.
            Select Case line.TLFulfilment
                Case Sage200lineForfillType.none
                    ' do not change fulfillment method
                Case Sage200lineForfillType.DiectToCustomer
                    solineStandard.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOfmBuyDirect
                Case Sage200lineForfillType.FromStock
                    solineStandard.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOfmFromStock
                    If header.StockCanBeAllocated Then
                        If line.TlQtyAlloc <> -999 Then
                            solineStandard.ToAllocateQuantity = line.TlQtyAlloc
                        End If
                    End If
                Case Sage200lineForfillType.SupplierViaWarehouse
                    solineStandard.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOfmFromPurchasing
            End Select

            'Nominal need to be instantiated for the Posting Area otherwise there is no heades or details of the columns
            LastErrorPosition2 = "SOAddStandardItemLine Stage 10 Set GL - System setting to allow Nominal to be updated is OFF?" & prefixError
            ' Nominal override happens only when the customer defaults allow amending SOP nominal
            ' codes. A nonzero database key takes precedence over the code, cost centre and
            ' department. A blank TLNom leaves the item's default nominal.
            If acc.curDB.customer.defaults.SOPAmendNominalCodes <> 0 Then
                If line.TLNomDbKey <> 0 Then
                    Dim specn As NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                    solineStandard.NominalSpecification = specn
                Else
                    If line.TLNom <> "" Then
                        Dim specn As NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
                        If IsNothing(specn) Then
                            DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                            SOAddStandardItemLine = False
                            Exit Function
                        Else
                            LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                            solineStandard.NominalSpecification = specn
                        End If
                    End If
                End If
            End If

            ' Only lines carrying a batch or serial reference reach this block. A traceable item
            ' is forced to From Stock when no method was given, and its whole TLQty is allocated.
            If line.SerBat.TLBatSerial <> "" Then
                If CInt(stockitem.TraceableType) <> 0 Then ' 
                    If line.TLFulfilment = Sage200lineForfillType.none Then
                        solineStandard.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOfmFromStock ' Yes (Always From Stock)
                    End If
                    solineStandard.ToAllocateQuantity = line.TLQty
                End If
                ' Only sales orders deduct batch or serial items here; the purchase transaction
                ' types do nothing at line level. The deduction routines write into DataErrorText,
                ' but processing continues regardless.
                Select Case stockitem.TraceableType
                    Case TraceableTypeEnum.Batch
                        Select Case header.transType
                            Case Sage200SalePurchType.GRN, Sage200SalePurchType.RRO, Sage200SalePurchType.PurchINV,
                                Sage200SalePurchType.PurchCRN
                                'on purchase side the line level can not be definded .. its set when posting at header level 
                            Case Sage200SalePurchType.SO
                                line.SerBat.Trans_SO_DeductBatchItemsOnTrans(solineStandard, line.TLQty, DataErrorText)
                        End Select
                    Case TraceableTypeEnum.Serial
                        Select Case header.transType
                            Case Sage200SalePurchType.GRN, Sage200SalePurchType.RRO, Sage200SalePurchType.PurchINV,
                                Sage200SalePurchType.PurchCRN

                            Case Sage200SalePurchType.SO
                                line.SerBat.Trans_SO_DeductSerialItemsOnTrans(solineStandard, line.TLQty, DataErrorText)
                        End Select
                End Select
            End If

            ' Spare bits, dates and numbers are copied only when present, and spare texts only
            ' when non-empty, so existing values are never cleared.
            With solineStandard
                LastErrorPosition2 = "SOAddStandardItemLine sage 91"
                If Not IsNothing(line.TLSpareBit(1)) Then .SpareBit1 = line.TLSpareBit(1)
                If Not IsNothing(line.TLSpareBit(2)) Then .SpareBit2 = line.TLSpareBit(2)
                If Not IsNothing(line.TLSpareBit(3)) Then .SpareBit3 = line.TLSpareBit(3)
                LastErrorPosition2 = "SOAddStandardItemLine sage 92"
                If Not IsNothing(line.TLSpareDate(1)) Then .SpareDate1 = line.TLSpareDate(1)
                If Not IsNothing(line.TLSpareDate(2)) Then .SpareDate2 = line.TLSpareDate(2)
                If Not IsNothing(line.TLSpareDate(3)) Then .SpareDate3 = line.TLSpareDate(3)
                LastErrorPosition2 = "SOAddStandardItemLine sage 93"
                If Not IsNothing(line.TLSpareNumber(1)) Then .SpareNumber1 = line.TLSpareNumber(1)
                If Not IsNothing(line.TLSpareNumber(2)) Then .SpareNumber2 = line.TLSpareNumber(2)
                If Not IsNothing(line.TLSpareNumber(3)) Then .SpareNumber3 = line.TLSpareNumber(3)

                LastErrorPosition2 = "SOAddStandardItemLine sage 94"
                If line.TLSpareText(1) <> "" Then .SpareText1 = line.TLSpareText(1)
                If line.TLSpareText(2) <> "" Then .SpareText2 = line.TLSpareText(2)
                If line.TLSpareText(3) <> "" Then .SpareText3 = line.TLSpareText(3)
            End With

            LastErrorPosition2 = "SOAddStandardItemLine Stage 11 User defined  " & prefixError
            If Not IsNothing(line.TLuserDefinableLinesBand1) Then
                Dim PostTransUDMandForeachLine As KeyValuePair(Of String, zUserDefinables.userdefinedField)
                Dim Sage200UD As zUserDefinables.userdefinedField


                ' Each user-defined entry is keyed by its tag name and written into the line's
                ' Fields collection under its Sage 200 column name.
                For Each PostTransUDMandForeachLine In line.TLuserDefinableLinesBand1.list
                    Sage200UD = PostTransUDMandForeachLine.Value
                    ' The position text records the tag, column and value, so a failing field can
                    ' be identified from LastErrorPosition2.
                    LastErrorPosition2 = "SOAddStandardItemLine Setting PostTrans tag '" &
                        PostTransUDMandForeachLine.Key & "' which is defined as Sage 200 fieldname '" & Sage200UD.SQLName & "' = " & Sage200UD.fieldValue

                    solineStandard.Fields(Sage200UD.SQLName).Value = Sage200UD.fieldValue

                    Sage200UD = Nothing
                Next
            End If

            LastErrorPosition2 = "SOAddStandardItemLine Stage 12 " & prefixError
            ' The lineAdded guard keeps a retry through mytry from adding the same line object to
            ' the order's Lines twice.
            If Not lineAdded Then
                sopOrder.Lines.Add(solineStandard)
                lineAdded = True
            End If
            ' A date of 1 January 1900 is treated as not supplied and leaves the requested
            ' delivery date unset. The promised delivery date below follows the same rule.
            If line.TLReqDelDate <> DateSerial(1900, 1, 1) Then
                solineStandard.RequestedDeliveryDate = line.TLReqDelDate
            End If
            If line.TLPromDelDate <> DateSerial(1900, 1, 1) Then
                solineStandard.PromisedDeliveryDate = line.TLPromDelDate
            End If
            ' The nominal assignment is repeated now that the line is in the order's Lines and its
            ' dates are set. It uses the same precedence and the same error as the earlier block.
            If acc.curDB.customer.defaults.SOPAmendNominalCodes <> 0 Then
                If line.TLNomDbKey <> 0 Then
                    Dim specn As NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                    solineStandard.NominalSpecification = specn
                Else
                    If line.TLNom <> "" Then
                        Dim specn As NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
                        If IsNothing(specn) Then
                            DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                            SOAddStandardItemLine = False
                            Exit Function
                        Else
                            LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                            solineStandard.NominalSpecification = specn
                        End If

                    End If
                End If
            End If

            'set project area 
            If line.TLProject <> "" Then
                ' Project details go through AddJobCostingSales only when a project code is given.
                ' Its outcome does not stop this line.
                AddJobCostingSales(prefixError, line, DataErrorText, solineStandard)
            End If

            ' A failure in the analysis codes ends the function with False before the line is
            ' posted.
            If Not setAnalysisCodes(solineStandard, line, DataErrorText) Then
                SOAddStandardItemLine = False
                Exit Function
            End If

            LastErrorPosition2 = "SOAddStandardItemLine Stage 13 " & prefixError
            ' Post takes the sales ledger's setting for recording cancelled order lines.
            solineStandard.Post(sopLedger.Setting.RecordCancelledOrdLines)

            SOAddStandardItemLine = True

        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim Error_Renamed As Boolean = False
            ' A nonzero result from HandleException means the handler has dealt with the exception
            ' and wants a retry, so control jumps back to mytry.
            Dim myerror As Integer = acc.exceptionHandler.HandleException(solineStandard, qualifiedClassname, nameOfFunction, ex, DataErrorText, Error_Renamed, "")
            If myerror <> 0 Then
                GoTo mytry
            Else
                '300022, The user does not have permissions to amend the Unit Selling Price
                If InStr(DataErrorText, "The user does not have permissions to amend the Unit Selling Price", CompareMethod.Text) > 0 Then
                    DataErrorText = DataErrorText & " 'SOP >> SOP Utils >> Setup >> User Permission' to enable"
                End If

                '300026, The item is not available for supply from the default warehouse
                If InStr(DataErrorText, "The item is not available for supply from the default", CompareMethod.Text) > 0 Then
                    DataErrorText = DataErrorText & " Check that stock item has a warehouse record defined for '" & line.TLWarehouse & "'"
                End If
                ' Whether or not Error_Renamed is set, the function still returns False here,
                ' because the True assignment was never reached.
                If Error_Renamed = True Then ' stop processing this line and exit 
                    SOAddStandardItemLine = False
                    Exit Function
                End If
            End If
        Finally
            ' Finally also runs on every Exit Function inside the Try. Removing the allowances
            ' here keeps this line's accepted warnings from applying to later objects that share
            ' AllowableWarnings.
            LastErrorPosition2 = "SOAddStandardItemLine Stage 14 " & prefixError
            Dim exceptionType As System.Type = GetType(Sage.Accounting.Exceptions.Ex20319Exception)
            '300033, You have specified a different tax code for this line than that specified for the stock item. Continue?
            If AllowableWarnings.IsAllowed(solineStandard, exceptionType) Then
                AllowableWarnings.Delete(solineStandard, exceptionType)
            End If
            '300056, The selling price has been amended. Continue?       
            exceptionType = GetType(Sage.Accounting.Exceptions.Ex20320Exception)
            If AllowableWarnings.IsAllowed(solineStandard, exceptionType) Then
                AllowableWarnings.Delete(solineStandard, exceptionType)
            End If
            '301178, This document failed to save - Quantity must not be less than zero.
            exceptionType = GetType(Sage.Accounting.Exceptions.Ex21478Exception)
            If AllowableWarnings.IsAllowed(solineStandard, exceptionType) Then
                AllowableWarnings.Delete(solineStandard, exceptionType)
            End If

            LastErrorPosition2 = "SOAddStandardItemLine Stage 15 " & prefixError
        End Try

    End Function

End Class
