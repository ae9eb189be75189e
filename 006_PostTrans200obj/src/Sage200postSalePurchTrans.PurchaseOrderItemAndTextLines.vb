' Adds purchase order lines to a Sage 200 POP order, one per parsed input line, either as a stock
' item line or as a free text line. Each path looks up and checks the referenced records (stock
' item, warehouse, unit, tax code, nominal), fills the line, applies delivery date, spare fields
' and analysis codes, then posts it using the ledger's RecordCancelledOrdLines setting. Both
' functions return True once the line is posted, and False with DataErrorText filled on a data
' problem, while LastErrorPosition2 tracks the last stage reached. The stock path retries in a
' loop when the shared exception handler asks, and the free text path registers and removes a
' warning allowance on the order itself.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports Interop.SAAUtilitiesInterop36
Imports Sage.Accounting.POP.POPConfirmationIntentEnum
Imports Sage.ObjectStore
Imports TaldeLio
Imports Sage.Accounting.SystemSetup
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Common
Imports Sage.Accounting.POP
Imports Sage.Accounting.Stock
Imports Sage.Accounting.TaxModule
Imports Sage.Accounting.Application


Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon



    ''' <summary>
    ''' Builds one stock item line for popOrder from line and posts it; the whole body sits in a Do
    ''' loop so a Sage exception that the handler resolves reruns every stage on the same line
    ''' object, while lookups that find nothing return False directly with DataErrorText set.
    ''' </summary>
    Private Function POAddStandardItemLine(
prefixError As String,
line As lineClass,
ByRef DataErrorText As String,
popOrder As Sage.Accounting.POP.POPOrderReturn,
popLedger As Sage.Accounting.POP.POPLedger) As Boolean

        ' Returns TRUE if saved otherwise FALSE.
        POAddStandardItemLine = False

        ' LastErrorPosition2 is overwritten at each stage, so after a failure it holds the last
        ' stage reached plus the caller's prefix.
        LastErrorPosition2 = "POAddStandardItemLine Stage 1 " & prefixError

        Dim popOrderLine As New Sage.Accounting.POP.POPStandardItemLine
        ' The line is linked to its order here but is only added to popOrder.Lines later, after
        ' item, warehouse, unit and nominal have been checked.
        popOrderLine.POPOrderReturn = popOrder

        ' These two strings identify the line to acc.exceptionHandler, both when allowables are
        ' registered and when HandleException is called in the Catch below.
        Dim exceptionComment As String = "Add So line " & prefixError
        Dim exceptionObjectClass As String = "Sage.Accounting.POP.POPStandardItemLine"

        LastErrorPosition2 = "POAddStandardItemLine Stage 2 " & prefixError

        ' The class switch is copied to the shared handler before AddAllowables runs, so the
        ' handler works with the current setting for this line.
        acc.exceptionHandler.SW_AllowPOoverMaxQtyLevels = SW_AllowPOoverMaxQtyLevels
        acc.exceptionHandler.AddAllowables(popOrderLine, exceptionObjectClass)
        ' Guards popOrder.Lines.Add so that a retried pass through the loop does not add the same
        ' line object a second time.
        Dim lineAdded As Boolean = False
        Do

            Try
                LastErrorPosition2 = "POAddStandardItemLine Stage 3 Stock " & prefixError
                Dim newStockItem As Sage.Accounting.Stock.StockItem
                ' A stock code that is not found ends the line with an error; when it is found,
                ' the supplier part reference from the sheet wins, otherwise the one from
                ' StockItemGetSupplierRec is used if a record comes back.
                newStockItem = acc.curDB.stock.getObjByCode(line.TLStock, False)
                If IsNothing(newStockItem) = False Then
                    popOrderLine.Item = newStockItem
                    If line.TLPartRef <> "" Then
                        popOrderLine.SupplierPartRef = line.TLPartRef

                    Else
                        Dim supplierRec As Sage.Accounting.Stock.StockItemSupplier
                        supplierRec = acc.curDB.stock.StockItemGetSupplierRec("")
                        If IsNothing(supplierRec) = False Then popOrderLine.SupplierPartRef = supplierRec.SupplierStockCode
                    End If

                Else
                    DataErrorText = prefixError & "Stock item '" & line.TLStock & "' does not exist"
                    Return False
                End If

                ' The sheet's description replaces the item description only when
                ' SW_ReadStockDescriptionFromSheet is on, and UseDescription is set with it.
                If SW_ReadStockDescriptionFromSheet = True Then
                    popOrderLine.ItemDescription = line.TLDesc
                    popOrderLine.UseDescription = True

                End If

                LastErrorPosition2 = "POAddStandardItemLine Stage 4 warehouse " & prefixError

                Dim qWarehouseItem As Sage.Accounting.Stock.WarehouseItem

                Dim useQty As Decimal = 0
                Dim maxQty As Decimal = 0
                ' The warehouse is looked up by name for this item; Nothing means the item has no
                ' such warehouse, and the error text then lists the current stock levels to help
                ' pick a valid one.
                qWarehouseItem = acc.curDB.stock.lookup.location.getStkWhareouseItemObjByName(popOrderLine.Item, line.TLWarehouse, useQty, maxQty)

                If IsNothing(qWarehouseItem) = True Then
                    DataErrorText = prefixError & "Invalid Warehouse '" & line.TLWarehouse & "'" & vbCrLf &
                               "Levels:" & vbCrLf &
                               acc.curDB.stock.getStockLevelSummary
                    Return False
                End If

                popOrderLine.WarehouseItem = qWarehouseItem

                LastErrorPosition2 = "POAddStandardItemLine Stage 5 UOM " & prefixError

                'is the use of unit multiple true
                If line.TLUOM <> "" Then
                    ' A named unit must exist for this stock item or the line fails; with no unit
                    ' name, TLQtyMul is applied as the pricing multiple unless it is zero, in
                    ' which case the existing multiple is left alone.
                    Dim newStockUOMItem As Sage.Accounting.Stock.StockItemUnit
                    newStockUOMItem = acc.curDB.stock.StockUOM.StockItemGetUOMbyName(line.TLUOM, newStockItem)
                    If IsNothing(newStockUOMItem) = False Then
                        'how should we use this in order to automatically show what units this is bought in.
                        popOrderLine.PricingUnit = newStockUOMItem
                    Else
                        DataErrorText = prefixError & "Stock item '" & line.TLStock & "' does not have UOM '" & line.TLUOM & "'"
                        Return False
                    End If
                Else
                    'this is here as UOM does not take effect on the transactions
                    If Not (line.TLQtyMul = 0) Then popOrderLine.PricingUnitMultiple = line.TLQtyMul
                End If

                LastErrorPosition2 = "POAddStandardItemLine Stage 7 (Round to 5 decimal places to fix this issue." & prefixError
                ' Quantity goes in before price, and Ex20319 is allowed for this line only; the
                ' allowance is taken back in the Finally block.
                popOrderLine.LineQuantity = line.TLQty
                AllowableWarnings.Add(
                    popOrderLine,
                    GetType(Sage.Accounting.Exceptions.Ex20319Exception))

                popOrderLine.UnitBuyingPrice = line.TLUnitPrice

                LastErrorPosition2 = "POAddStandardItemLine Stage 8 " & prefixError

                ' Delivery address handling is delegated to POsetDelAddressLine once quantity and
                ' price are in place.
                POsetDelAddressLine(popOrderLine)

                AllowableWarnings.Add(
               popOrderLine,
               GetType(Sage.Accounting.Exceptions.Ex20320Exception)) ' 20320 = Amendments would cause total despatched quantity from inventory warehouse to exceed allocation warehouse.

                LastErrorPosition2 = "POAddStandardItemLine Stage 9 " & prefixError

                popOrderLine.UnitDiscountPercent = line.TLDiscPerc

                ' Nominal choice follows a fixed precedence: a non-zero TLNomDbKey wins, otherwise
                ' TLNom with TLCC and TLDep is looked up and must exist, and if both are empty the
                ' line keeps its default nominal. Nothing is changed when POPAmendNominalCodes is
                ' off.
                If acc.curDB.supplier.defaults.POPAmendNominalCodes = True Then
                    LastErrorPosition2 = "POAddStandardItemLine Stage 10 Set GL - System setting to allow Nominal to be updated is OFF?" & prefixError
                    '3 possibilities - nom&jobcode supplied, nom supplied or default nominal come through
                    Dim newNomCodeObj As Sage.Accounting.Common.NominalSpecification
                    If line.TLNomDbKey <> 0 Then
                        '3)use the LEGACY database key method
                        newNomCodeObj = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                        popOrderLine.NominalSpecification = newNomCodeObj
                    Else
                        If Not line.TLNom = "" Then
                            '2)user below method
                            newNomCodeObj = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
                            If IsNothing(newNomCodeObj) = True Then
                                DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                                Return False
                            End If

                            LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                            popOrderLine.NominalSpecification = newNomCodeObj ' MUST COME AFTER SETTING nom code
                        End If
                    End If
                End If

                LastErrorPosition2 = "POAddStandardItemLine Stage 11 " & prefixError

                ' Lines.Add happens only on the first pass; lineAdded stays True on retries.
                If lineAdded = False Then popOrder.Lines.Add(popOrderLine)
                lineAdded = True
                Try

                    ' 1 Jan 1900 marks "no date". The order header keeps the earliest requested
                    ' date across lines: if the header holds day 10 and this line asks for day 5,
                    ' the header becomes day 5, while a line asking for day 12 leaves it at day
                    ' 10.
                    If line.TLReqDelDate <> DateSerial(1900, 1, 1) Then
                        If IsNothing(popOrder.RequestedDeliveryDate) = True Then
                            popOrder.RequestedDeliveryDate = line.TLReqDelDate
                        Else
                            If popOrder.RequestedDeliveryDate > line.TLReqDelDate Then
                                popOrder.RequestedDeliveryDate = line.TLReqDelDate
                            End If
                        End If


                        popOrderLine.RequestedDeliveryDate = line.TLReqDelDate
                    End If

                Catch ex As Exception
                    ' Any failure while setting either date is turned into a data error that names
                    ' the input row, rather than going to the exception handler.
                    DataErrorText = "Requested Delivery Date " & Format(line.TLReqDelDate, "yyyy MMM dd") & " is not within exceptible range in rom " & line.RowNumber
                    Return False
                End Try

                ' The same nominal precedence is applied again after the line has joined the
                ' order, so the value set here is the last one assigned before posting.
                If acc.curDB.supplier.defaults.POPAmendNominalCodes = True Then
                    LastErrorPosition2 = "POAddStandardItemLine Stage 20 Set GL " & prefixError
                    '3 possibilities - nom&jobcode supplied, nom supplied or default nominal come through
                    Dim newNomCodeObj As Sage.Accounting.Common.NominalSpecification
                    If line.TLNomDbKey <> 0 Then
                        '3)use the LEGACY database key method
                        newNomCodeObj = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                        popOrderLine.NominalSpecification = newNomCodeObj
                    Else
                        If line.TLNom <> "" Then
                            '2)user below method
                            newNomCodeObj = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)

                            If IsNothing(newNomCodeObj) = True Then
                                DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                                Return False
                            End If

                            LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                            popOrderLine.NominalSpecification = newNomCodeObj ' MUST COME AFTER SETTING nom code
                        End If
                    End If
                End If


                ' Job costing is added only when a project is given; its outcome is not checked
                ' before the function carries on.
                If line.TLProject <> "" Then
                    AddJobCostingPurchase(prefixError, line, DataErrorText, popOrderLine)
                End If

                ' Spare fields are copied only when supplied, so Nothing values and empty texts
                ' leave the line's existing values in place.
                With popOrderLine
                    LastErrorPosition2 = "POAddStandardItemLine sage 91"
                    If IsNothing(line.TLSpareBit(1)) = False Then .SpareBit1 = line.TLSpareBit(1)
                    If IsNothing(line.TLSpareBit(2)) = False Then .SpareBit2 = line.TLSpareBit(2)
                    If IsNothing(line.TLSpareBit(3)) = False Then .SpareBit3 = line.TLSpareBit(3)
                    LastErrorPosition2 = "POAddStandardItemLine sage 92"
                    If IsNothing(line.TLSpareDate(1)) = False Then .SpareDate1 = line.TLSpareDate(1)
                    If IsNothing(line.TLSpareDate(2)) = False Then .SpareDate2 = line.TLSpareDate(2)
                    If IsNothing(line.TLSpareDate(3)) = False Then .SpareDate3 = line.TLSpareDate(3)
                    LastErrorPosition2 = "POAddStandardItemLine sage 93"
                    If IsNothing(line.TLSpareNumber(1)) = False Then .SpareNumber1 = line.TLSpareNumber(1)
                    If IsNothing(line.TLSpareNumber(2)) = False Then .SpareNumber2 = line.TLSpareNumber(2)
                    If IsNothing(line.TLSpareNumber(3)) = False Then .SpareNumber3 = line.TLSpareNumber(3)
                    LastErrorPosition2 = "POAddStandardItemLine sage 94"
                    If line.TLSpareText(1) <> "" Then .SpareText1 = line.TLSpareText(1)
                    If line.TLSpareText(2) <> "" Then .SpareText2 = line.TLSpareText(2)
                    If line.TLSpareText(3) <> "" Then .SpareText3 = line.TLSpareText(3)

                End With

                ' setAnalysisCodes fills DataErrorText itself when it fails, so the function just
                ' returns False.
                If setAnalysisCodes(popOrderLine, line, DataErrorText) = False Then
                    Return False
                End If
                LastErrorPosition2 = "POAddStandardItemLine Stage 20b " & prefixError

                ' The line is posted with the ledger's setting for recording cancelled order
                ' lines; reaching Return True means the post raised no exception.
                popOrderLine.Post(popLedger.Setting.RecordCancelledOrdLines)

                Return True

            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim quit As Boolean = False

                Select Case acc.exceptionHandler.HandleException(
popOrderLine, exceptionObjectClass, exceptionComment, ex, DataErrorText, quit, "")
                    Case Sage.ObjectStore.ExceptionHandlerResponse.ReturnError
                        If quit = True Then
                            Return False
                        End If
                    Case Else
                        ' loop again
                        Continue Do
                End Select
            Finally
                ' Finally runs on every exit path, including early Returns and Continue Do, so the
                ' two warning allowances never outlive one pass; a retried pass re-adds them at
                ' the same stages.
                LastErrorPosition2 = "POAddStandardItemLine Stage 21 " & prefixError
                If AllowableWarnings.IsAllowed(popOrderLine, GetType(Sage.Accounting.Exceptions.Ex20319Exception)) = True Then
                    AllowableWarnings.Delete(popOrderLine, GetType(Sage.Accounting.Exceptions.Ex20319Exception))
                End If
                If AllowableWarnings.IsAllowed(popOrderLine, GetType(Sage.Accounting.Exceptions.Ex20320Exception)) = True Then
                    AllowableWarnings.Delete(popOrderLine, GetType(Sage.Accounting.Exceptions.Ex20320Exception))
                End If

            End Try
            ' Reached only after a ReturnError response without quit, since every other path
            ' inside Try either returns or continues the loop.
            Exit Do
        Loop

    End Function


    ''' <summary>
    ''' Builds one free text line and posts it; unlike the stock path there is no retry loop or
    ''' exception handler, so Sage exceptions reach the caller, and popOrder is typed Object, so its
    ''' members are bound late.
    ''' </summary>
    Private Function POAddFreeTextLine(
            prefixError As String,
            line As lineClass,
            ByRef DataErrorText As String,
            popOrder As Object,
            popLedger As Sage.Accounting.POP.POPLedger) As Boolean

        ' Returns TRUE if saved otherwise FALSE.
        POAddFreeTextLine = False
        LastErrorPosition2 = "POAddFreeTextLine Stage 1 " & prefixError

        Dim popOrderLine As New Sage.Accounting.POP.POPFreeTextLine

        ' When negative free text lines are allowed, Ex21190 is allowed on the whole order; the
        ' allowance is removed only after a successful post at the end.
        If settings.lineAllowFreeTextNeg Then AllowableWarnings.Add(popOrder, GetType(Sage.Accounting.Exceptions.Ex21190Exception))

        LastErrorPosition2 = "POAddFreeTextLine Stage 2 " & prefixError


        popOrderLine.POPOrderReturn = popOrder
        ' The line joins the order before any field is checked, so an early False return leaves it
        ' in popOrder.Lines.
        popOrder.Lines.Add(popOrderLine)

        LastErrorPosition2 = "POAddFreeTextLine Stage 5 Dates " & prefixError

        Try
            ' The same 1 Jan 1900 sentinel applies, but here only the line's date is set and the
            ' order header date is left as it is.
            If line.TLReqDelDate <> DateSerial(1900, 1, 1) Then
                popOrderLine.RequestedDeliveryDate = line.TLReqDelDate
            End If
        Catch ex As Exception
            DataErrorText = "Requested Delivery Date " & Format(line.TLReqDelDate, "yyyy MMM dd") & " is not within exceptible range in rom " & line.RowNumber
            Return False
        End Try

        LastErrorPosition2 = "POAddFreeTextLine Stage 2b Qty " & prefixError
        popOrderLine.ItemDescription = line.TLDesc
        popOrderLine.LineQuantity = line.TLQty
        LastErrorPosition2 = "POAddFreeTextLine Stage 3 " & prefixError
        popOrderLine.UnitBuyingPrice = line.TLUnitPrice

        POsetDelAddressLine(popOrderLine)

        LastErrorPosition2 = "POAddFreeTextLine Stage 4 Tax Code " & prefixError
        Dim qTaxCode As Sage.Accounting.TaxModule.TaxCode
        ' A tax code is required on free text lines; a code that is not found ends the line with
        ' an error.
        qTaxCode = acc.curDB.vat.getObjByCode(line.TLTaxCode)
        If IsNothing(qTaxCode) = False Then
            popOrderLine.TaxCode = qTaxCode
        Else
            DataErrorText = prefixError & "Invalid Tax code '" & line.TLTaxCode & "'"
            Return False
        End If


        ' Job costing is applied before the nominal here, which is the reverse of the order used
        ' on stock item lines.
        If line.TLProject <> "" Then
            AddJobCostingPurchase(prefixError, line, DataErrorText, popOrderLine)
        End If

        LastErrorPosition2 = "POAddFreeTextLine Stage 5 GL Code " & prefixError
        ' Same nominal precedence as stock lines: a database key first, then code with cost centre
        ' and department, otherwise the default.
        If acc.curDB.supplier.defaults.POPAmendNominalCodes = True Then
            '3 possibilities - nom&jobcode supplied, nom supplied or default nominal come through
            Dim newNomCodeObj As Sage.Accounting.Common.NominalSpecification
            If line.TLNomDbKey <> 0 Then
                '3)use the LEGACY database key method
                newNomCodeObj = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                popOrderLine.NominalSpecification = newNomCodeObj
            Else
                If Not line.TLNom = "" Then
                    '2)user below method
                    newNomCodeObj = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)

                    If IsNothing(newNomCodeObj) = True Then
                        DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                        Return False
                    End If

                    LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                    popOrderLine.NominalSpecification = newNomCodeObj ' MUST COME AFTER SETTING nom code
                End If
            End If
        End If

        LastErrorPosition2 = "POAddFreeTextLine Stage 7 confirm type " & prefixError

        ' Maps the input line type to a confirmation intent: goods gives 1, service gives 0, and
        ' not required gives 2; any other type keeps the line's default intent.
        Select Case line.TLSOPLineType
            Case Sage200postSalePurchTrans.Sage200SopPopType.FreeTextWithGoods
                popOrderLine.ConfirmationIntentType = 1

            Case Sage200postSalePurchTrans.Sage200SopPopType.FreeTextAsService
                popOrderLine.ConfirmationIntentType = 0

            Case Sage200postSalePurchTrans.Sage200SopPopType.FreeTextConfirmationNotRequired
                popOrderLine.ConfirmationIntentType = 2
                popOrderLine.ConfirmationIntentType = 2

        End Select


        ' Optional spare fields are copied only when present, as on stock item lines.
        With popOrderLine
            LastErrorPosition2 = "POAddFreeTextLine sage 91"
            If IsNothing(line.TLSpareBit(1)) = False Then .SpareBit1 = line.TLSpareBit(1)
            If IsNothing(line.TLSpareBit(2)) = False Then .SpareBit2 = line.TLSpareBit(2)
            If IsNothing(line.TLSpareBit(3)) = False Then .SpareBit3 = line.TLSpareBit(3)
            LastErrorPosition2 = "POAddFreeTextLine sage 92"
            If IsNothing(line.TLSpareDate(1)) = False Then .SpareDate1 = line.TLSpareDate(1)
            If IsNothing(line.TLSpareDate(2)) = False Then .SpareDate2 = line.TLSpareDate(2)
            If IsNothing(line.TLSpareDate(3)) = False Then .SpareDate3 = line.TLSpareDate(3)
            LastErrorPosition2 = "POAddFreeTextLine sage 93"
            If IsNothing(line.TLSpareNumber(1)) = False Then .SpareNumber1 = line.TLSpareNumber(1)
            If IsNothing(line.TLSpareNumber(2)) = False Then .SpareNumber2 = line.TLSpareNumber(2)
            If IsNothing(line.TLSpareNumber(3)) = False Then .SpareNumber3 = line.TLSpareNumber(3)
            LastErrorPosition2 = "POAddFreeTextLine sage 94"
            If line.TLSpareText(1) <> "" Then .SpareText1 = line.TLSpareText(1)
            If line.TLSpareText(2) <> "" Then .SpareText2 = line.TLSpareText(2)
            If line.TLSpareText(3) <> "" Then .SpareText3 = line.TLSpareText(3)

        End With

        ' A failure in the analysis codes leaves DataErrorText as setAnalysisCodes set it.
        If setAnalysisCodes(popOrderLine, line, DataErrorText) = False Then
            Return False
        End If

        LastErrorPosition2 = "POAddFreeTextLine Stage 8 confirm type " & prefixError

        ' The post uses the ledger's setting for recording cancelled order lines, the same as
        ' stock item lines.
        popOrderLine.Post(popLedger.Setting.RecordCancelledOrdLines)

        ' Removes the order-level Ex21190 allowance added at the start, but only on the success
        ' path.
        AllowableWarnings.Delete(popOrder, GetType(Sage.Accounting.Exceptions.Ex21190Exception))

        Return True

    End Function


End Class
