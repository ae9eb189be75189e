' Fills a Sage 200 sales invoice from the shared header record and adds standard stock item lines
' to it, checking each lookup against the current company database on the way. One method sets
' customer, references, dates, user-defined fields, delivery and cash invoice addresses and
' currency on the invoice; the other builds one line against that invoice, validates stock item,
' warehouse, unit, tax and nominal, adds it to the invoice's Lines and posts it. Both return False
' with a message in DataErrorText when input can't be matched. Before each stage they set
' LastErrorPosition2, so after an exception it names the last stage reached. Option Strict Off
' lets the invoice parameters be typed Object and used late-bound.
Option Strict Off
Option Explicit On

Imports Sage.Accounting.Application
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.SOP
Imports Sage.Accounting.Stock
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.TaxModule

Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon


    ''' <summary>
    ''' Copies the class-level header onto siInvoice and returns True, or returns False at the first
    ''' lookup or check that fails, leaving its reason in DataErrorText. A missing customer is
    ''' tested before anything is written to the invoice; a missing currency is found only after the
    ''' other header fields have been set.
    ''' </summary>
    Private Function SI_2017_SelectCustomerAndHeader(ByVal siInvoice As Object, ByRef DataErrorText As String) As Boolean

        Dim cust As Customer
        cust = acc.curDB.customer.getObjByCode(header.THAccCode)
        LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader stage 1 " & header.THAccCode
        If IsNothing(cust) Then
            DataErrorText = "Cannot find customer '" & header.THAccCode & "'"

            Return False
        End If

        siInvoice.Customer = cust

        LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader Set THCustRef to '" & header.THCustRef & "' " & header.THAccCode
        siInvoice.CustomerDocumentNo = header.THCustRef


        LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader Set THCustRef2 to '" & header.THCustRef2 & "' " & header.THAccCode
        ' The second customer reference is cut to its first 20 characters before being stored as
        ' the external reference.
        siInvoice.ExternalReference = Left(header.THCustRef2, 20)

        LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader stage 2 " & header.THAccCode
        ' A date of 1 January 1900 stands for "not supplied". A missing transaction date becomes
        ' the current date and time. A missing due date leaves DocumentDueDate as the invoice
        ' already has it.
        If header.THTransDate = DateSerial(1900, 1, 1) Then
            siInvoice.DocumentDate = Now
        Else
            siInvoice.DocumentDate = header.THTransDate
        End If
        If header.THDueDelDate <> DateSerial(1900, 1, 1) Then
            siInvoice.DocumentDueDate = header.THDueDelDate
        End If

        LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader stage 3 user defined " & header.THAccCode
        If Not IsNothing(header.THuserDefinableHeader) Then
            ' Each entry writes its fieldValue into the Sage field named by its SQLName. The
            ' dictionary key only appears in the trace text.
            For Each val As KeyValuePair(Of String, zUserDefinables.userdefinedField) In header.THuserDefinableHeader.list
                Dim udVal = val.Value

                LastErrorPosition2 = "SISelectCustomerAndHeader Setting PostTrans tag '" & val.Key & "' which is defined as Sage 200 fieldname '" & udVal.SQLName & "' = " & udVal.fieldValue
                siInvoice.Fields(udVal.SQLName).Value = udVal.fieldValue
                udVal = Nothing
            Next
        End If

        ' A delivery name, delivery email or first delivery address line is enough to switch the
        ' invoice off its default address. The full delivery block, including blank parts, is then
        ' copied in.
        If header.THDelName <> "" Or header.THDelEmailAddress <> "" Or header.THDelAdd1 <> "" Then
            LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader stage 5 " & header.THAccCode
            siInvoice.UseInvoiceAddress = False
            With siInvoice.SOPDocDelAddress
                .PostalName = header.THDelName
                .AddressLine1 = header.THDelAdd1
                .AddressLine2 = header.THDelAdd2
                If acc.curDB.sysSettings.UseSegmentedAddress Then
                    .City = header.THDelCity
                    .County = header.THDelCounty
                Else

                    .AddressLine3 = header.THDelCity
                    .AddressLine4 = header.THDelCounty

                End If
                LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader stage 6 " & header.THAccCode
                .PostCode = header.THDelPostcode

                .Country = header.THDelCountry
                .Contact = header.THDelContact
                .EmailAddress = header.THDelEmailAddress
                .FaxNo = header.THDelFaxNo
                .TelephoneNo = header.THDelTelephoneNo
            End With
        End If
        ' A separate invoice address is applied only when an invoice name or first invoice address
        ' line is given. Update is called before the cash invoice address and customer type are
        ' set.
        If header.THInvName <> "" Or header.THInvAdd1 <> "" Then
            LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader stage 8 " & header.THAccCode
            siInvoice.Update()
            With siInvoice.CashAcctInvoiceAddress

                Try

                    ' Any exception while setting the default customer type is reported as the
                    ' customer not being a cash account, and the method stops there.
                    siInvoice.CustomerType = CustomerAccountTypeEnum.SICustomerAccountType_Default
                Catch ex As Exception
                    DataErrorText = "Customer '" & header.THAccCode & "' is not a CASH account"

                    Return False
                End Try


                .PostalName = header.THInvName
                .AddressLine1 = header.THInvAdd1
                .AddressLine2 = header.THInvAdd2
                LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader stage 9 " & header.THAccCode
                If acc.curDB.sysSettings.UseSegmentedAddress Then
                    .City = header.THINVCity
                    .County = header.THINVCounty
                Else

                    .AddressLine3 = header.THINVCity
                    .AddressLine4 = header.THINVCounty
                End If
                .PostCode = header.THINVPostcode

                .Country = header.THINVCountry
            End With

        End If
        ' With no currency code, the invoice's currency is left untouched. Otherwise the ISO code
        ' must match a currency or the method fails.
        If header.THCurrencyCode <> "" Then
            LastErrorPosition2 = "SI_2017_SelectCustomerAndHeader stage 11 " & header.THAccCode
            Dim curr As FinancialCurrency = acc.curDB.currency.getObjByISOcode(header.THCurrencyCode)
            If IsNothing(curr) Then
                DataErrorText = "Cannot find currency '" & header.THCurrencyCode & "'"

                Return False
            End If
            siInvoice.Currency = curr
        End If




        Return True

    End Function

    ''' <summary>
    ''' Builds one standard item line for sopInvoice from line, posts it, and returns True only
    ''' after Post succeeds. prefixError is put in front of most messages so they identify the line.
    ''' A SageAccountingException can retry the whole build through the loop below.
    ''' </summary>
    Private Function SI_2017_AddStandardItemLine(ByVal prefixError As String, ByVal line As lineClass, ByRef DataErrorText As String, ByVal sopInvoice As Object, ByVal sopLedger As SOPLedger) As Boolean

        ' Gives False as the default result; the explicit Return statements below set every result
        ' actually returned.
        SI_2017_AddStandardItemLine = False

        LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 1 " & prefixError
        Dim siLine As New SOPStandardItemLine
        ' The line is tied to its invoice before any other property is set.
        siLine.SOPOrderReturn = sopInvoice

        Dim nameOfFunction As String = "Add So line " & prefixError
        ' This string is the key passed both to AddAllowables and to HandleException, so both look
        ' up the same registered allowables.
        Dim qualifiedClassname As String = "Sage.Accounting.SOP.SOPStandardItemLineINV"
        ' Allowables for this line are registered once, before the loop, so a retry reuses them
        ' under the same key qualifiedClassname.
        acc.exceptionHandler.AddAllowables(siLine, qualifiedClassname)
        ' 1 never equals 0, so the loop ends only through Return or the Exit Do after the Try.
        ' Continue Do restarts the build on the same siLine object.
        Do Until 1 = 0
            Try
                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 2 set stock " & prefixError
                Dim itm As StockItem
                itm = acc.curDB.stock.getObjByCode(line.TLStock, False)

                If Not IsNothing(itm) Then
                    ' Traceable items are rejected here rather than added to the invoice.
                    If itm.IsItemTraceable Then
                        DataErrorText = prefixError & "Stock item '" & line.TLStock & "' is a Traceable item.  Sage 200 does not support these in the invoicing module"
                        Return False
                    Else
                        siLine.Item = itm
                    End If

                Else
                    DataErrorText = prefixError & "Stock item '" & line.TLStock & "' does not exist"
                    Return False
                End If

                ' The sheet's description replaces the stock item's own only when the
                ' SW_ReadStockDescriptionFromSheet switch is on.
                If SW_ReadStockDescriptionFromSheet Then
                    siLine.ItemDescription = line.TLDesc
                    siLine.UseDescription = True
                End If

                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 3 set warehouse " & prefixError
                Dim warehouseItem As WarehouseItem
                Dim levelQty As Decimal = 0
                Dim onOrderInd As Decimal = 0
                warehouseItem = acc.curDB.stock.lookup.location.getStkWhareouseItemObjByName(siLine.Item, line.TLWarehouse, levelQty, onOrderInd)


                If IsNothing(warehouseItem) Then
                    ' The message adds a summary of stock levels to show which warehouses exist.
                    DataErrorText = prefixError & "Invalid Warehouse '" & line.TLWarehouse & "'" & vbCrLf & "Levels:" & vbCrLf & acc.curDB.stock.getStockLevelSummary
                    Return False
                End If
                siLine.WarehouseItem = warehouseItem
                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 4 " & prefixError
                ' A fulfilment type of none matches no case, so the method keeps whatever the line
                ' already has.
                Select Case line.TLFulfilment
                    Case Sage200lineForfillType.FromStock
                        siLine.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOFM_FromStock
                    Case Sage200lineForfillType.SupplierViaWarehouse
                        siLine.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOFM_SUPFromWarehouse
                    Case Sage200lineForfillType.DiectToCustomer
                        siLine.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOFM_DirectSupplier
                End Select

                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 5 uom " & prefixError
                ' A named unit of measure must exist for this item. Without one, a non-zero
                ' quantity multiple is applied instead, and zero leaves the unit multiple
                ' unchanged.
                If line.TLUOM <> "" Then
                    Dim stockItemUnit As StockItemUnit = acc.curDB.stock.StockUOM.StockItemGetUOMbyName(line.TLUOM, itm)
                    If Not IsNothing(stockItemUnit) Then
                        siLine.SellingUnit = stockItemUnit
                    Else
                        DataErrorText = prefixError & "Stock item '" & line.TLStock & "' does not have UOM '" & line.TLUOM & "'"
                        Return False

                    End If





                Else

                    If line.TLQtyMul <> 0 Then
                        siLine.StockUnitMultiple = line.TLQtyMul
                    End If
                End If


                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 7 " & prefixError

                ' The allocation mode is set before the quantity, so the quantity and any later
                ' ToAllocateQuantity are read as quantities to allocate.
                siLine.ToAllocateQuantityMode = SOPAllocationTypeEnum.SOPAT_QuantityToAllocate
                siLine.LineQuantity = line.TLQty


                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 9 " & prefixError
                ' Ex20319Exception is marked as an allowable warning for this line only until the
                ' Finally block below removes it.
                AllowableWarnings.Add(siLine, GetType(Ex20319Exception))


                Dim taxCode As TaxCode = acc.curDB.vat.getObjByCode(line.TLTaxCode)
                If Not IsNothing(taxCode) Then
                    siLine.TaxCode = taxCode
                Else
                    DataErrorText = prefixError & "Invalid Tax code '" & line.TLTaxCode & "'"
                    Return False
                End If

                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 10 " & prefixError
                ' With tax-inclusive pricing, the unit price is derived from the inclusive total.
                ' For example, 120.00 over a quantity of 4 gives 30.00 per unit, and the line
                ' total is then pinned to 120.00. Otherwise the sheet's unit price is used as
                ' given.
                If header.UsesInclusiveTax Then
                    siLine.UnitSellingPrice = line.TLTotIncluOfTax / line.TLQty

                    siLine.LineTotalValue = line.TLTotIncluOfTax
                Else
                    siLine.UnitSellingPrice = line.TLUnitPrice

                End If
                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 11 " & prefixError
                AllowableWarnings.Add(siLine, GetType(Ex20320Exception))


                siLine.UnitDiscountPercent = line.TLDiscPerc
                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 12 " & prefixError
                If line.TLPickListComment <> "" Then
                    siLine.PickingListComment = line.TLPickListComment
                End If
                If line.TLDispatchListComment <> "" Then
                    siLine.DespatchNoteComment = line.TLDispatchListComment
                End If

                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 13 " & prefixError
                ' The fulfilment method is set again here. For from-stock lines, an explicit
                ' allocation quantity is applied only when the header allows allocation and
                ' TlQtyAlloc isn't the -999 marker.
                Select Case line.TLFulfilment
                    Case Sage200lineForfillType.none
                    Case Sage200lineForfillType.DiectToCustomer
                        siLine.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOFM_DirectSupplier
                    Case Sage200lineForfillType.FromStock
                        siLine.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOFM_FromStock


                        If header.StockCanBeAllocated Then
                            If line.TlQtyAlloc <> -999 Then
                                siLine.ToAllocateQuantity = line.TlQtyAlloc

                            End If
                        End If
                    Case Sage200lineForfillType.SupplierViaWarehouse
                        siLine.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPOFM_SUPFromWarehouse
                End Select


                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 14 set nom  - System setting to allow Nominal to be updated is OFF? " & prefixError
                ' Nominal codes are changed only when the ledger defaults allow it. A non-zero
                ' database key takes precedence over the code, cost centre and department lookup.
                ' If none of these is given, the line's own nominal is kept.
                If acc.curDB.customer.defaults.SOPAmendNominalCodes Then
                    If line.TLNomDbKey <> 0 Then
                        Dim nom As NominalSpecification
                        nom = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                        siLine.NominalSpecification = nom


                    Else
                        If line.TLNom <> "" Then
                            Dim nominalSpecification As NominalSpecification
                            nominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)

                            If IsNothing(nominalSpecification) Then
                                DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                                Return False
                            End If
                            LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                            siLine.NominalSpecification = nominalSpecification


                        End If
                    End If
                End If

                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 16 user defines " & prefixError
                If Not IsNothing(line.TLuserDefinableLinesBand1) Then
                    For Each val As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.TLuserDefinableLinesBand1.list
                        Dim udVal = val.Value
                        LastErrorPosition2 = "SIAddStandardItemLine Setting PostTrans tag '" & val.Key & "' which is defined as Sage 200 fieldname '" & udVal.SQLName & "' = " & udVal.fieldValue
                        siLine.Fields(udVal.SQLName).Value = udVal.fieldValue
                        udVal = Nothing
                    Next
                End If

                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 17 " & prefixError
                ' The line is added to the invoice before the delivery dates and the second
                ' nominal pass are applied.
                sopInvoice.Lines.Add(siLine)

                ' As in the header, 1 January 1900 means no date. The line keeps its own requested
                ' and promised dates in that case.
                If Not line.TLReqDelDate = DateSerial(1900, 1, 1) Then
                    siLine.RequestedDeliveryDate = line.TLReqDelDate

                End If
                If Not line.TLPromDelDate = DateSerial(1900, 1, 1) Then
                    siLine.PromisedDeliveryDate = line.TLPromDelDate

                End If


                ' Repeats the nominal assignment after the line has joined the invoice, using the
                ' same key-first precedence and the same failure on an unknown code.
                If acc.curDB.customer.defaults.SOPAmendNominalCodes Then
                    LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 18 set noms " & prefixError
                    If line.TLNomDbKey <> 0 Then
                        Dim nom As NominalSpecification
                        nom = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)

                        siLine.NominalSpecification = nom

                    Else
                        If line.TLNom <> "" Then
                            Dim nominalSpecification As NominalSpecification
                            nominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)

                            If IsNothing(nominalSpecification) Then
                                DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                                Return False
                            End If
                            LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                            siLine.NominalSpecification = nominalSpecification

                        End If
                    End If
                End If

                ' Job costing runs only when a project code is given.
                If line.TLProject <> "" Then
                    AddJobCostingSales(prefixError, line, DataErrorText, siLine)
                End If

                ' On failure, setAnalysisCodes supplies the text in DataErrorText and the line
                ' isn't posted.
                Dim ok As Boolean = setAnalysisCodes(siLine, line, DataErrorText)
                If ok = False Then
                    Return False
                End If

                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 20 " & prefixError
                ' Posting passes the ledger setting that decides whether cancelled order lines are
                ' recorded.
                siLine.Post(sopLedger.Setting.RecordCancelledOrdLines)

                Return True
            Catch ex As SageAccountingException
                Dim ignore As Boolean = False
                ' A True result from the handler retries the build from the top of the loop. An
                ' ignore result ends with False. Otherwise control falls through to Exit Do and
                ' the final Return False. Exceptions of other types are not caught and leave the
                ' method.
                If acc.exceptionHandler.HandleException(siLine, qualifiedClassname, nameOfFunction, ex, DataErrorText, ignore, "") Then
                    Continue Do
                ElseIf ignore = True Then
                    Return False
                End If

            Finally


                ' Finally runs on every exit from the Try, including Return and Continue Do. Both
                ' warnings are therefore removed after each pass, and stages 9 and 11 register
                ' them again on a retry.
                LastErrorPosition2 = "SI_2017_AddStandardItemLine Stage 21 " & prefixError

                Dim warningType As Type = GetType(Ex20319Exception)
                If AllowableWarnings.IsAllowed(siLine, warningType) Then
                    AllowableWarnings.Delete(siLine, warningType)
                End If
                warningType = GetType(Ex20320Exception)
                If AllowableWarnings.IsAllowed(siLine, warningType) Then
                    AllowableWarnings.Delete(siLine, warningType)
                End If

            End Try
            ' Reached only after a caught exception that was neither retried nor ignored.
            Exit Do
        Loop
        Return False
    End Function


End Class
