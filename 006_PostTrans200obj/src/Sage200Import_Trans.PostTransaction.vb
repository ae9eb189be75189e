' Turns one imported sales or purchase transaction (a header plus the keyed lines in transLines)
' into a posted Sage 200 document. PostTransaction copies header fields onto
' ImportTransHeader.SalePurchTrans.header and adds an optional top comment. It then converts each
' imported line into a lineClass, creating stock locations or bins where needed and choosing a
' line type and allocation, adds bottom comments, posts, and records the resulting reference.
' AddAdditionCharge queues an extra charge line in transLines, so it has to run before
' PostTransaction for the charge to be included; AddTextLine adds a comment straight to the
' posting object. AddErrorToRow and mapOverideHeader support validation by recording row errors
' and applying sheet cells as header overrides. Failures stop the run by returning False, usually
' after a message box.
Imports Sage.Accounting.Stock
Partial Public Class Sage200Import_Trans

    'should we add the stock description to the stock description field during invoice or Order creation
    'should we allow POs to to be created after alloc amount reach maxQuantity


    Public Function PostTransaction(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean _
                                    , THTotalValue As Decimal) As Boolean


        ' The return value starts as False, so every early Exit Function below reports failure;
        ' only reaching the final assignment after a successful post returns True.
        PostTransaction = False

        ' LastErrorPosition2 is a shared field recording the current stage; it is reassigned
        ' before and after the final post.
        LastErrorPosition2 = "PostTransaction stage 1"
        ' Both switches are set on the posting object before any line is added or the transaction
        ' is posted.
        With ImportTransHeader.SalePurchTrans
            .SW_AllowPOoverMaxQtyLevels = SW_AllowPOoverMaxQtyLevels
            .SW_ReadStockDescriptionFromSheet = SW_ReadStockDescriptionFromSheet
        End With
        With ImportTransHeader.SalePurchTrans.header
            .THuserDefinableHeader = userDefinableHeader
            .THAccCode = ImportTransHeader.THAccCode                      '  Account code
            .THManDocRef = ImportTransHeader.THManDocRef                              '  Manual document ref
            .THCustRef = ImportTransHeader.THCustRef                     '  Customer reference
            .THCustRef2 = ImportTransHeader.THCustRef2                       '  Customer reference 2
            .THTransDate = ImportTransHeader.THTransDate          '  Transaction date
            .THDueDelDate = ImportTransHeader.THDueDelDate                       '  Due delivery date
            .THPromDelDate = ImportTransHeader.THPromDelDate           '  Promised delivery date
            ' The total comes from the caller's argument rather than from ImportTransHeader,
            ' unlike the surrounding fields.
            .THTotalValue = THTotalValue       '  Total value only filled when running routine CalculateToTal
            .THWarehouse = ImportTransHeader.THWarehouse                         '  Warehouse
            .UsesInclusiveTax = ImportTransHeader.UsesInclusiveTax
            .taxRoundingAdjustment = ImportTransHeader.taxRoundingAdjustment
            .THExchangeRate = ImportTransHeader.THExchangeRate
            .THCurrencyCode = ImportTransHeader.THCurCode                        '  Currency code
            .THPayMethod = ImportTransHeader.THPayMethod                         '  Payment method
            .THPayValue = ImportTransHeader.THPayAmt                       '  Payment value
            .THPayRef = ImportTransHeader.THPayRef
            .THDelName = ImportTransHeader.THDelName                                '  Delivery name
            .THPostalName = ImportTransHeader.THPostalName                                '  Postal name
            .THDelAdd1 = ImportTransHeader.THDelAdd1                                '  Delivery address 1
            .THDelAdd2 = ImportTransHeader.THDelAdd2                                '  Delivery address 2
            .THDelAdd3 = ImportTransHeader.THDelAdd3                                '  Delivery address 3
            .THDelAdd4 = ImportTransHeader.THDelAdd4                                '  Delivery address 4
            .THDelCity = ImportTransHeader.THDelCity
            .THDelCounty = ImportTransHeader.THDelCounty
            .THDelPostcode = ImportTransHeader.THDelPostcode
            .THDelCountry = ImportTransHeader.THDelCountry
            .THDelContact = ImportTransHeader.THDelContact
            .THDelEmailAddress = ImportTransHeader.THDelEmailAddress
            .THDelFaxNo = ImportTransHeader.THDelFaxNo
            .THDelTelephoneNo = ImportTransHeader.THDelTelephoneNo
            .THInvName = ImportTransHeader.THInvName                                '  Invoice name
            .THInvAdd1 = ImportTransHeader.THInvAdd1                                '  Invoice address 1
            .THInvAdd2 = ImportTransHeader.THInvAdd2                                '  Invoice address 2
            .THINVCity = ImportTransHeader.THINVCity
            .THINVCounty = ImportTransHeader.THINVCounty
            .THINVPostcode = ImportTransHeader.THINVPostcode
            .THINVCountry = ImportTransHeader.THINVCountry
            .THSetDays = ImportTransHeader.THSetDays
            .THSetDisc = ImportTransHeader.THSetDisc
            .THOrderPriority = ImportTransHeader.THOrderPriority
            .THTaxIsOveridden = ImportTransHeader.THTaxIsOveridden
            .THBankAccList = ImportTransHeader.THBankAccList
            .THBankAcc = ImportTransHeader.THBankAcc

            ' Analysis codes sit in slots 1 to 20; header slot i is copied to the same slot on the
            ' posting header.
            For i = 1 To 20
                .THAnal(i) = ImportTransHeader.THAnal(i)        'Analysis Codes Array is populated (Required to auto post to General Ledger)
            Next
            For i = 1 To 3
                .THSpareText(i) = ImportTransHeader.THSpareText(i)                                 'Spare Text Fields Array populated
            Next
            For i = 1 To 3
                .THSpareBit(i) = ImportTransHeader.THSpareBit(i)                                       ' Spare bit fields
            Next
            For i = 1 To 3
                .THSpareNumber(i) = ImportTransHeader.THSpareNumber(i)                                    ' Spare number fields
            Next
            For i = 1 To 3  'Spare Date Fields Array populated
                .THSpareDate(i) = ImportTransHeader.THSpareDate(i)
            Next
        End With
        Dim ErrMess As String = ""
        ' lineCount counts only comment lines added through AddTextLine; item lines added in the
        ' loop below do not change it.
        Dim lineCount As Long = 1
        ' The top message is added before any item line so it appears first; an empty message adds
        ' nothing, and a failure abandons the post with False.
        If ImportTransHeader.THMessTop <> "" Then
            If Not AddTextLine(ImportTransHeader.THMessTop, lineCount) Then
                Exit Function
            End If
        End If

        ' Each entry of transLines becomes one lineClass, added to the posting object at the end
        ' of its iteration; a failure part way leaves earlier lines on the object and returns
        ' False without posting.
        For Each line In transLines

            Dim PostLine As New Sage200postSalePurchTrans.lineClass
            With line.Value
                Tools.Text.ExtractCodeIfNeedBe(.TLNomCode, ",")
                PostLine.RowNumber = .RowNumber
                ' When the line needs a stock location it is created first. A failed create shows
                ' its error, and a create that reports LocationCreated also ends the run with
                ' False, so posting only continues when no new location had to be made.
                If .needToCreateLocation Then
                    Dim LocationCreated As Boolean = False
                    If Not acc.curDB.stock.lookup.location.create(.TLStock, .TLWarehouse, ErrMess, LocationCreated, 0, 0, 0) Then
                        MsgBox(ErrMess, , ApplicationName)
                        PostTransaction = False
                        Exit Function
                    Else
                        If LocationCreated Then
                            PostTransaction = False
                            Exit Function
                        End If
                    End If
                End If

                ' Bin checks apply to inward adjustments and to supplier orders (IsOrder and not
                ' IsCustomer); sales orders and invoices skip them.
                Dim ItemOrder As Boolean = False        'Means that we need to check if Item has Bin number for stockable items
                If ImportTransHeader.SalePurchTrans.header.andAdjustIN Or
                        (ImportTransHeader.SalePurchTrans.header.IsOrder And Not ImportTransHeader.SalePurchTrans.header.IsCustomer) Then
                    ItemOrder = True
                End If
                ' Lines with no stock ID are free text and have no bin to check.
                If ItemOrder And Not .TLStockID = Nothing Then      'If item is not a free text
                    Dim qtyInStock As Double = 0
                    Dim qtyInhand As Double = 0
                    Dim binAlloc As Decimal = Nothing
                    Dim Bin As BinItem

                    ' Looks up the bin by item, warehouse and bin code; Nothing back means the bin
                    ' does not exist.
                    Bin = acc.curDB.stock.lookup.location.bins.getObjByCode(.TLStockID, .TLWarehouse, .TLBin, qtyInStock, qtyInhand, binAlloc)
                    If IsNothing(Bin) Then
                        ' With SW_createBinsIfNeedBe the bin is created using the line's
                        ' allocation and primary flags, and any returned error text stops the run;
                        ' otherwise the cursor moves to the line's Warehouse cell and the run
                        ' stops with an invalid location message.
                        If SW_createBinsIfNeedBe Then
                            .NeedToCreateBin = True
                            Dim ErrorMessage2 As String = ""
                            acc.curDB.stock.StockLocBins.createBinIfNeedBe(.TLStock, .TLWarehouse, .TLBin, ErrorMessage2, .TLBinSetAllocP, .TLBinSetPrim)
                            If Not ErrorMessage2 = "" Then
                                MsgBox(ErrorMessage2, vbCritical, ApplicationName)
                                PostTransaction = False
                                Exit Function
                            End If
                        Else
                            templateStructure.RowCurrent_MoveToCellbyTagID(accTRANSLines_Enum.Warehouse)
                            MsgBox("Invalid item Location '" & .TLWarehouse & "' and Bin '" & .TLBin & "'", vbCritical, ApplicationName)
                            PostTransaction = False
                            Exit Function
                        End If
                    End If
                    PostLine.TLWarehouse = .TLWarehouse
                    PostLine.TLBin = .TLBin
                End If


                PostLine.TLPartRef = .TLPartRef
                PostLine.TLuserDefinableLinesBand1 = .userDefinableLinesBand1
                PostLine.TLuserDefinableLinesBand2 = .userDefinableLinesBand2
                PostLine.TLuserDefinableLinesBand3 = .userDefinableLinesBand3
                PostLine.TLuserDefinableLinesBand4 = .userDefinableLinesBand4
                ' For adjustments the original quantity and unit price are kept on the adjustment
                ' fields, then the line is collapsed to one unit at the total price. Example:
                ' quantity 5 at 2.50 becomes quantity 1 at 12.50, and those are the values later
                ' copied into TLQty and TLUnitPrice.
                If ImportTransHeader.SalePurchTrans.header.andAdjust Then
                    PostLine.TLStock = .TLStock
                    PostLine.TLQtyForAdjustment = .TLQty
                    PostLine.TLUnitPriceForAdjustment = .TLUnitPrice
                    .TLUnitPrice = .TLUnitPrice * .TLQty
                    .TLQty = 1
                End If

                ' Outside the order and invoice modules stock codes are dropped, so every line
                ' takes the nominal branch below and posts against TLNomCode.
                If Not ImportTransHeader.IsOrderInvoiceModuleTransaction Then
                    .TLStock = ""
                End If
                ' A line with a stock code becomes a standard item line; all other lines become
                ' nominal, additional charge, free text or comment lines.
                If Not .TLStock = "" Then
                    PostLine.TLSOPLineType = Sage200postSalePurchTrans.Sage200SopPopType.Standard
                    PostLine.TLStock = .TLStock
                    ' TLFulfilment 1 maps to supplier via warehouse, 2 to drop ship direct to the
                    ' customer, and any other value, including unset, to from stock.
                    Select Case .TLFulfilment
                        Case 1 'supplier via warehouse
                            PostLine.TLFulfilment = Sage200postSalePurchTrans.Sage200lineForfillType.SupplierViaWarehouse
                        Case 2 'drop ship
                            PostLine.TLFulfilment = Sage200postSalePurchTrans.Sage200lineForfillType.DiectToCustomer
                        Case Else
                            PostLine.TLFulfilment = Sage200postSalePurchTrans.Sage200lineForfillType.FromStock
                    End Select

                    ' -999 is the case where no allocation was given. With SW_AllocateStock the
                    ' line allocates the smaller of free stock and quantity: free 4 with quantity
                    ' 10 gives 4, and free 12 gives 10. Without the switch, allocation is 0.
                    If .TlQtyAlloc = -999 Then
                        If SW_AllocateStock Then
                            If .StkQtyFree > 0 Then
                                If .StkQtyFree < .TLQty Then
                                    PostLine.TlQtyAlloc = .StkQtyFree
                                Else
                                    PostLine.TlQtyAlloc = .TLQty
                                End If
                            End If
                        Else
                            PostLine.TlQtyAlloc = 0
                        End If
                    Else
                        ' An explicit allocation is capped at free stock, so 8 requested with 5
                        ' free gives 5. When free stock is zero or negative, neither branch sets
                        ' an allocation on the posting line.
                        If .StkQtyFree > 0 Then
                            If .StkQtyFree < .TlQtyAlloc Then
                                PostLine.TlQtyAlloc = .StkQtyFree
                            Else
                                PostLine.TlQtyAlloc = .TlQtyAlloc
                            End If
                        End If
                    End If
                    ' Unit of measure and quantity multiplier are only passed when given,
                    ' otherwise the posting line keeps its own values.
                    If Not .TLUOM = "" Then
                        PostLine.TLUOM = .TLUOM
                    End If
                    If Not .TLQtyMul = Nothing Then
                        PostLine.TLQtyMul = .TLQtyMul
                    End If
                    PostLine.TLNom = .TLNomCode
                Else
                    ' Transactions outside the order modules post straight to the nominal code.
                    If Not ImportTransHeader.IsOrderInvoiceModuleTransaction Then
                        PostLine.TLNom = .TLNomCode
                    Else
                        ' Within the order modules a named additional charge type wins. Otherwise
                        ' a non-zero unit price makes a free text line and a zero price makes a
                        ' comment line.
                        If Not .TLAdditionaChargeType = "" Then
                            PostLine.TLAdditionaChargeType = .TLAdditionaChargeType
                            PostLine.TLSOPLineType = Sage200postSalePurchTrans.Sage200SopPopType.AdditionalChargeLine
                        Else
                            If Not .TLUnitPrice = 0 Then
                                ' For transaction types SIM, SCM, SSO, PSO and SSI every priced
                                ' free text line is confirmation not required, whatever TLLineType
                                ' says. Other types use FG for goods, FN for confirmation not
                                ' required, and FS or any other value for service.
                                Select Case ImportTransHeader.SalePurchTrans.header.transType
                                    Case Sage200postSalePurchTrans.Sage200SalePurchType.SIM, Sage200postSalePurchTrans.Sage200SalePurchType.SCM, Sage200postSalePurchTrans.Sage200SalePurchType.SSO, Sage200postSalePurchTrans.Sage200SalePurchType.PSO, Sage200postSalePurchTrans.Sage200SalePurchType.SSI
                                        PostLine.TLSOPLineType = Sage200postSalePurchTrans.Sage200SopPopType.FreeTextConfirmationNotRequired
                                    Case Else
                                        Select Case .TLLineType
                                            Case "FG"
                                                PostLine.TLSOPLineType = Sage200postSalePurchTrans.Sage200SopPopType.FreeTextWithGoods
                                            Case "FS"
                                                PostLine.TLSOPLineType = Sage200postSalePurchTrans.Sage200SopPopType.FreeTextAsService
                                            Case "FN"
                                                PostLine.TLSOPLineType = Sage200postSalePurchTrans.Sage200SopPopType.FreeTextConfirmationNotRequired
                                            Case Else
                                                PostLine.TLSOPLineType = Sage200postSalePurchTrans.Sage200SopPopType.FreeTextAsService
                                        End Select
                                End Select
                            Else
                                PostLine.TLSOPLineType = Sage200postSalePurchTrans.Sage200SopPopType.CommentINV_ORD
                            End If
                        End If
                        ' The nominal dbKey is only passed when set; TLNom itself is not assigned
                        ' in this branch.
                        If .TLNomCodeDbKey <> Nothing Then
                            PostLine.TLNomDbKey = .TLNomCodeDbKey
                        End If
                    End If

                End If



                ' These common fields are copied for every line type after the branches above, so
                ' an adjusted quantity and price reach TLQty and TLUnitPrice. TLWarehouse and
                ' TLBin are assigned here for all lines, whether or not the bin check ran.
                PostLine.TLTotIncluOfTax = .TLTotIncluOfTax
                PostLine.TLDesc = .TLDesc                                         '  Description field
                PostLine.TLQty = .TLQty                                       '  Transaction quantity
                PostLine.TLTaxCode = .TLTaxCode                                 '  T/N vat code
                PostLine.TLTaxManTotAmount = .TLTaxManTotAmount
                PostLine.TLTaxIsOveriddenManually = .TLTaxIsOveriddenManually
                PostLine.TLUnitPrice = .TLUnitPrice                               '  Nett price for a single item (UOM)
                PostLine.TLCostPrice = .TLCostPrice                               '  Cost price
                PostLine.TLDiscPerc = .TLDiscPerc                                 '  Discount percentage
                PostLine.TLWarehouse = .TLWarehouse                                 '  Warehouse
                PostLine.TLBin = .TLBin                                        '  Bin number
                PostLine.TLProject = .TLProject                                  '  Project dbKey
                PostLine.TLCostCode = .TLCostCode                                    '  Cost Centre dbKey
                PostLine.TLPhaseFilter = .TLPhaseFilter                               '  Cost Centre - Department dbKey

                ' Line analysis codes use the same 1 to 20 slots as the header.
                For i = 1 To 20
                    PostLine.TLAnal(i) = .TLAnal(i)
                Next   '  Analysis code
                ''Pick list instruction
                PostLine.TLPickListComment = .TLPickListComment
                PostLine.TLDispatchListComment = .TLDispatchListComment

                'Line date fields
                PostLine.TLReqDelDate = .TLReqDelDate                               'requested delivery date
                PostLine.TLPromDelDate = .TLPromDelDate                                   'promised delivery date

                'Spare fields to populate
                For i = 1 To 3
                    PostLine.TLSpareText(i) = .TLSpareText(i)
                Next
                For i = 1 To 3
                    PostLine.TLSpareBit(i) = .TLSpareBit(i)
                Next
                For i = 1 To 3
                    PostLine.TLSpareNumber(i) = .TLSpareNumber(i)
                Next
                For i = 1 To 3
                    PostLine.TLSpareDate(i) = .TLSpareDate(i)
                Next
                If line.Value.TLBatSerialCreateBatchFlg Then
                End If
                ' Batch or serial details go into the SerBat sub-object for every line, stock or
                ' not.
                PostLine.SerBat.TLBatSerial = .TLBatSerial
                PostLine.SerBat.TLSellByDate = .TLSellByDate
                PostLine.SerBat.TLUseByDate = .TLUseByDate
                PostLine.SerBat.TLBatSerRef = .TLBatSerRef


            End With
            ' addLine reports failure through its return value; the function then returns False
            ' without showing ErrMess.
            If Not ImportTransHeader.SalePurchTrans.addLine(PostLine, ErrMess) Then
                Exit Function
            End If
        Next
        ' Bottom messages are added after all item lines, THMessBot1 first and then THMessBot2;
        ' each is skipped when empty.
        If ImportTransHeader.THMessBot1 <> "" Then
            If Not AddTextLine(ImportTransHeader.THMessBot1, lineCount) Then
                Exit Function
            End If
        End If
        If ImportTransHeader.THMessBot2 <> "" Then
            If Not AddTextLine(ImportTransHeader.THMessBot2, lineCount) Then
                Exit Function
            End If
        End If


        'Finished with post comments - start posting transaction
        LastErrorPosition2 = "PostTransaction Post transaction"
        With ImportTransHeader.SalePurchTrans
            ' The post passes SW_UseSage200InvoiceModule to the posting object. On success the
            ' posted reference is stored on ImportTransHeader, handed to the lookup window and
            ' counted in TransactionStaus.Count_Update; on failure the error is shown and False
            ' returned.
            If .PostTransaction(ErrMess, SW_UseSage200InvoiceModule) Then
                LastErrorPosition2 = "PostTransaction stage 1020"
                ImportTransHeader.TransactionRef = .PostedRef
                windowManager.frmTestLookupSetSopNo(ImportTransHeader.TransactionRef)
                TransactionStaus.Count_Update += 1
            Else
                MsgBox(ErrMess, , ApplicationName)
                PostTransaction = False
                Exit Function
            End If
        End With
        ' Reached only after a successful post.
        PostTransaction = True
    End Function
    ''' <summary>
    ''' Builds one additional charge line and queues it in transLines, so PostTransaction later
    ''' converts and posts it. The charge type is looked up among customer (SOP) or supplier (POP)
    ''' charges, chosen by the header's IsCustomer. If it is not found, the function returns False
    ''' with a message naming the sheet cell TypeRange.
    ''' </summary>
    Public Function AddAdditionCharge(ChargeType As String, ChargeNet As Decimal, Txt As String, TypeRange As String) As Boolean
        Dim line As New transLinesObj
        With line
            .TLAdditionaChargeType = ChargeType
            ' Declared without a type so the SOP and POP charge objects can share it; TaxCode and
            ' NominalCodeDbKey are then resolved at run time.
            Dim additionalCharge
            If ImportTransHeader.SalePurchTrans.header.IsCustomer Then
                additionalCharge = acc.curDB.stock.lookup.SOPaddCharge.getObjByName(.TLAdditionaChargeType)
                If IsNothing(additionalCharge) Then
                    MsgBox("Customer Additional Charge type in cell '" & TypeRange & "' is invalid", vbCritical, ApplicationName)
                    Return False
                End If
            Else
                additionalCharge = acc.curDB.stock.lookup.POPaddCharge.getObjByName(.TLAdditionaChargeType)
                If IsNothing(additionalCharge) Then
                    MsgBox("Supplier Additional Charge type in cell '" & TypeRange & "' is invalid", vbCritical, ApplicationName)
                    Return False
                End If

            End If
            .TLUnitPrice = ChargeNet
            .TLTotNet = ChargeNet
            .TLDesc = Txt
            .TLQty = 1
            ' The account's default tax code is kept when its rate is zero; when its rate is above
            ' zero, the charge's own tax code and rate replace it.
            .TLTaxCode = ImportTransHeader.AccDefaultTaxCode    'Use default tax code
            Dim taxRate As Decimal = Nothing
            taxRate = acc.curDB.vat.GetVATRate(.TLTaxCode, False)
            If taxRate > 0 Then     'If the default tax code has a value, then get new tax code from charge 
                .TLTaxCode = additionalCharge.TaxCode.code
                taxRate = acc.curDB.vat.GetVATRate(.TLTaxCode, False)
            Else
            End If

            ' Tax is net times rate over 100, so a charge of 50 at 20 percent gives
            ' TLCalcTaxAmount 10; quantity is fixed at 1, so net equals ChargeNet.
            Dim totalNom = .TLUnitPrice * .TLQty
            .TLCalcTaxAmount = totalNom * (taxRate / 100)
            ' The nominal is stored as code and name text from the charge's nominal dbKey. It
            ' reaches the posting line as TLNom only outside the order modules, because inside
            ' them the additional charge branch is taken.
            .TLNomCode = acc.curDB.gl.GetCodeAndNameByID(additionalCharge.NominalCodeDbKey)

        End With
        ' The counter is bumped before use, so the new line's key is one past the previous count.
        transLineCount += 1
        transLines.Add(transLineCount, line)

        Return True
    End Function
    ''' <summary>
    ''' Adds a comment line carrying text t directly to the posting object and increments LineCount
    ''' only after addLine succeeds. Returns False without a message when addLine fails, or with a
    ''' message when it succeeds but leaves text in ErrMess.
    ''' </summary>
    Public Function AddTextLine(t As String, ByRef LineCount As Long) As Boolean
        AddTextLine = False
        Dim ErrMess As String = ""
        Dim TextLine As New Sage200postSalePurchTrans.lineClass
        With TextLine
            .TLSOPLineType = Sage200postSalePurchTrans.Sage200SopPopType.CommentINV_ORD
            .TLDesc = t
        End With

        If Not ImportTransHeader.SalePurchTrans.addLine(TextLine, ErrMess) Then
            Exit Function
        End If
        TextLine = Nothing
        LineCount += 1
        If Not ErrMess = "" Then
            MsgBox("Error adding THMessTop", vbCritical, ApplicationName)
            AddTextLine = False
        Else
            AddTextLine = True
        End If
    End Function


    ''' <summary>
    ''' Marks a row as failed and appends ErrText. The first error sets RowHasError and later ones
    ''' join with a comma, so "A" then "B" gives "A, B". ErrorCount rises on every call, so a row
    ''' with two errors adds 2.
    ''' </summary>
    Public Sub AddErrorToRow(ByVal line As transLinesObj, ByVal ErrText As String)
        With line
            If .RowHasError Then
                .RowErrorText = .RowErrorText & ", " & ErrText
            Else
                .RowErrorText = .RowErrorText & ErrText
                .RowHasError = True
            End If
        End With
        ImportTransHeader.ErrorCount += 1
    End Sub


    ''' <summary>
    ''' Applies a non-empty cell value as an override for the header field identified by tag.TagID
    ''' and returns True; Nothing or an empty string returns False and leaves the header untouched.
    ''' The raw text is applied first. Only when ErrorTextIfNotSpecifield is given are date, integer
    ''' and double tags converted and checked: an invalid value records that text on the row, and a
    ''' valid one is applied again in converted form. A failed check changes neither the True result
    ''' nor the earlier override. Other data types get no check.
    ''' </summary>
    Public Function mapOverideHeader(CellValue As String, line As transLinesObj, tag As zTag, Optional ErrorTextIfNotSpecifield As String = "") As Boolean
        If Not IsNothing(CellValue) Then
            If Not CellValue = "" Then
                mapOverideHeader = True
                transHeaderMappings.OverideHeaderValue(CellValue, tag.TagID, False)
                If Not ErrorTextIfNotSpecifield = "" Then
                    'validate the override value by its data type and record an error on the row if it is invalid

                    Select Case tag.DataTypeID
                        Case dataType.tDate
                            ' CDate, CInt and CDbl raise an exception on text they cannot convert,
                            ' before the row error path is reached.
                            CellValue = CDate(CellValue)
                            If Not transFunctions.ValidateDate(ErrorTextIfNotSpecifield, CellValue) Then
                                AddErrorToRow(line, ErrorTextIfNotSpecifield)
                            Else
                                transHeaderMappings.OverideHeaderValue(CellValue, tag.TagID, False)
                            End If

                        Case dataType.tInteger
                            CellValue = CInt(CellValue)
                            If ConvertStringToDecimal(CellValue) = Nothing Then
                                AddErrorToRow(line, ErrorTextIfNotSpecifield)
                            Else
                                transHeaderMappings.OverideHeaderValue(CellValue, tag.TagID, False)

                            End If
                        Case dataType.tDouble
                            CellValue = CDbl(CellValue)
                            If ConvertStringToDecimal(CellValue) = Nothing Then
                                AddErrorToRow(line, ErrorTextIfNotSpecifield)
                            Else
                                transHeaderMappings.OverideHeaderValue(CellValue, tag.TagID, False)

                            End If
                    End Select
                End If
            Else
                mapOverideHeader = False
            End If
        Else
            mapOverideHeader = False
        End If
    End Function
End Class
