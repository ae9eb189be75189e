' Builds the free text, additional charge and comment lines of a Sage 200 sales order from one
' parsed lineClass each, adds them to an order passed in as a late-bound Object, and posts them.
' Option Strict Off is what allows late-bound calls such as sopOrder.Lines.Add on that Object.
' Each function writes a stage label into the shared LastErrorPosition2 before each step, so an
' exception can be traced to the step that raised it. Data problems instead come back as False
' with a message in DataErrorText. For every line the order is: link it to the order, fill its
' fields, add it to the order's Lines, apply analysis codes through setAnalysisCodes, and only
' then call Post.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports CommonSQL
Imports Sage


Partial Public Class Sage200postSalePurchTrans
        Inherits Sage200postCommon

#Region "Properties"
#End Region

        'STOP=StartFunctionSage200postSalePurchTrans

#Region "Functions"

#Region "SO Actions"

        ''' <summary>
        ''' Add a SO free text line
        ''' </summary>
        ''' <param name="DataErrorText"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SOAddFreeTextLine(ByVal prefixError As String, ByVal line As lineClass, ByRef DataErrorText As String, ByVal sopOrder As Object, ByVal sopLedger As Accounting.SOP.SOPLedger) As Boolean
            ' Every stage label carries prefixError, so the recorded position also identifies
            ' which input line was being processed.
            LastErrorPosition2 = "SOAddFreeTextLine Stage 1 " & prefixError
            ' Starts as False so that any path leaving without an explicit Return True reports
            ' failure.
            SOAddFreeTextLine = False

            'now start processing - Add the free text line
            Dim soFreeTextLine As New Accounting.SOP.SOPFreeTextLine
            ' This exception type is registered as an allowable warning on the order and deleted
            ' again after the line is posted.
            Dim exAllowType As System.Type = GetType(Accounting.Exceptions.Ex21190Exception)

            ' Registering the warning is what lets a negative free text value through, so the
            ' setting must be on before any negative price reaches this line.
            If settings.lineAllowFreeTextNeg Then
                'Allow -ve free text line values
                Accounting.Application.AllowableWarnings.Add(sopOrder, exAllowType)
            End If

            LastErrorPosition2 = "SOAddFreeTextLine Stage 2 " & prefixError
            ' The line is linked to its order and added to the order's Lines before its
            ' description, quantity and price are set, unlike the other two line types, which are
            ' added only after all their fields are filled.
            soFreeTextLine.SOPOrderReturn = sopOrder

            sopOrder.Lines.Add(soFreeTextLine)
            soFreeTextLine.ItemDescription = line.TLDesc
            soFreeTextLine.LineQuantity = line.TLQty

            'Lookup Tax Code
            LastErrorPosition2 = "SOAddFreeTextLine Stage 3 Tax Code " & prefixError
            Dim objTaxcode As Accounting.TaxModule.TaxCode
            ' A tax code that is not found is a data error: the line is not posted and the caller
            ' receives the code in the message.
            objTaxcode = acc.curDB.vat.getObjByCode(line.TLTaxCode)
            If Not IsNothing(objTaxcode) Then
                soFreeTextLine.TaxCode = objTaxcode
            Else
                DataErrorText = prefixError & "Invalid Tax code '" & line.TLTaxCode & "'"
                Return False
            End If

            'Lookup Nominal Code - assumes cc & dp have been entered as well
            If header.UsesInclusiveTax Then
                '=====================================================================================================================================
                'deal with the included of tax value
                '=====================================================================================================================================						

                'NB issuing Sage API setting UnitSellingPrice will cause this to calculate the LineTotalValue of SOP with tax
                If line.TLQty = 0 Then
                    DataErrorText = prefixError & "Quantity must not be zero for an inclusive tax line"
                    Return False
                End If
                ' The unit price is derived from the tax-inclusive total, e.g. TLTotIncluOfTax 120
                ' and TLQty 4 give a UnitSellingPrice of 30.
                soFreeTextLine.UnitSellingPrice = (line.TLTotIncluOfTax / line.TLQty)

                'SOP  ACTUALLY SETS LineTotalValue for ex-vat
                soFreeTextLine.LineTotalValue = line.TLTotIncluOfTax

            Else
                ' With exclusive tax the supplied unit price is used as given, and the line total
                ' is left to the API.
                soFreeTextLine.UnitSellingPrice = line.TLUnitPrice
            End If

            ' A date of 1 January 1900 marks a date that was not supplied, so the line keeps
            ' whatever default the API gives it.
            LastErrorPosition2 = "SOAddFreeTextLine Stage 3 Date " & prefixError

            'Only set dates if they are not just zero
            If line.TLReqDelDate <> DateSerial(1900, 1, 1) Then
                soFreeTextLine.RequestedDeliveryDate = line.TLReqDelDate
            End If
            If line.TLPromDelDate <> DateSerial(1900, 1, 1) Then
                soFreeTextLine.PromisedDeliveryDate = line.TLPromDelDate
            End If

            ' Job costing is only applied when a project is given. The helper receives the same
            ' DataErrorText, but its result does not stop this function.
            If line.TLProject <> "" Then
                AddJobCostingSales(prefixError, line, DataErrorText, soFreeTextLine)
            End If

            'The free text line nominal must be a sales nominal
            LastErrorPosition2 = "SOAddFreeTextLine Stage 4 nom codes " & prefixError

            ' Nominal codes are only touched when the customer defaults allow SOP lines to amend
            ' them; otherwise the line keeps the nominal the API chooses.
            If acc.curDB.customer.defaults.SOPAmendNominalCodes <> 0 Then
                ' A non-zero database key takes precedence over the nominal, cost centre and
                ' department codes, which are only consulted when no key is given.
                If line.TLNomDbKey <> 0 Then
                    Dim objNomCodeSpec As Accounting.Common.NominalSpecification
                    objNomCodeSpec = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                    soFreeTextLine.NominalSpecification = objNomCodeSpec
                Else
                    If line.TLNom <> "" Then
                        Dim objNomCodeSpec As Accounting.Common.NominalSpecification
                        ' The text lookup uses all three parts, so a nominal code whose cost
                        ' centre or department does not match is not found and is reported as
                        ' invalid.
                        objNomCodeSpec = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)

                        If IsNothing(objNomCodeSpec) Then
                            DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                            Return False
                        Else
                            ' If assigning the nominal throws, this text is what the error
                            ' position shows, pointing at the system setting that governs nominal
                            ' changes.
                            LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                            soFreeTextLine.NominalSpecification = objNomCodeSpec
                        End If
                    End If
                End If
            Else
                'do nothing as user cannot change nominal code
            End If

            LastErrorPosition2 = "SOAddFreeTextLine Stage 5 " & prefixError
            'decode the SOP line type into value in the enumeration:
            Select Case line.TLSOPLineType
                Case Sage200SopPopType.FreeTextWithGoods
                    soFreeTextLine.ConfirmationIntentType = Accounting.SOP.SOPConfirmationIntentEnum.enumConfirmationIntentTypeGoods
                Case Sage200SopPopType.FreeTextAsService
                    soFreeTextLine.ConfirmationIntentType = Accounting.SOP.SOPConfirmationIntentEnum.enumConfirmationIntentTypeNoGoods
                Case Sage200SopPopType.FreeTextConfirmationNotRequired
                    soFreeTextLine.ConfirmationIntentType = Accounting.SOP.SOPConfirmationIntentEnum.enumConfirmationIntentConfirmationNotRequired
    
            End Select

            ' Spare bits, dates and numbers are copied only when the slot is not Nothing, and
            ' spare texts only when non-empty, so unsupplied slots keep their existing values.
            With soFreeTextLine
                'spare fields
                LastErrorPosition2 = "SOAddFreeTextLine sage 91"
                If Not IsNothing(line.TLSpareBit(1)) Then
                    .SpareBit1 = line.TLSpareBit(1)
                End If
                If Not IsNothing(line.TLSpareBit(2)) Then
                    .SpareBit2 = line.TLSpareBit(2)
                End If
                If Not IsNothing(line.TLSpareBit(3)) Then
                    .SpareBit3 = line.TLSpareBit(3)
                End If

                LastErrorPosition2 = "SOAddFreeTextLine sage 92"
                If Not IsNothing(line.TLSpareDate(1)) Then
                    .SpareDate1 = line.TLSpareDate(1)
                End If
                If Not IsNothing(line.TLSpareDate(2)) Then
                    .SpareDate2 = line.TLSpareDate(2)
                End If
                If Not IsNothing(line.TLSpareDate(3)) Then
                    .SpareDate3 = line.TLSpareDate(3)
                End If

                LastErrorPosition2 = "SOAddFreeTextLine sage 93"
                If Not IsNothing(line.TLSpareNumber(1)) Then
                    .SpareNumber1 = line.TLSpareNumber(1)
                End If
                If Not IsNothing(line.TLSpareNumber(2)) Then
                    .SpareNumber2 = line.TLSpareNumber(2)
                End If
                If Not IsNothing(line.TLSpareNumber(3)) Then
                    .SpareNumber3 = line.TLSpareNumber(3)
                End If

                LastErrorPosition2 = "SOAddFreeTextLine sage 94"
                If line.TLSpareText(1) <> "" Then
                    .SpareText1 = line.TLSpareText(1)
                End If
                If line.TLSpareText(2) <> "" Then
                    .SpareText2 = line.TLSpareText(2)
                End If
                If line.TLSpareText(3) <> "" Then
                    .SpareText3 = line.TLSpareText(3)
                End If
            End With

            'User defineables
            LastErrorPosition2 = "SOAddFreeTextLine Stage 6 User defined " & prefixError
            If Not IsNothing(line.TLuserDefinableLinesBand2) Then
                ' Each user-defined entry maps an input tag to a Sage field name; the value is
                ' written straight into the line's Fields collection under that name.
                For Each kvp As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.TLuserDefinableLinesBand2.list
                    Dim ud As zUserDefinables.userdefinedField = kvp.Value
                    ' The position is updated per field so that an unknown field name or a
                    ' rejected value can be traced to the tag and value that caused it.
                    LastErrorPosition2 = "SOAddFreeTextLine Setting PostTrans tag '" & kvp.Key & "' which is defined as Sage 200 fieldname '" & ud.SQLName & "' = " & ud.fieldValue
                    soFreeTextLine.Fields.Item(ud.SQLName).Value = ud.fieldValue
                    ud = Nothing
                Next
            End If

            ' Analysis codes are applied after the line is in the order's Lines; a failure here
            ' stops the line before it is posted.
            If setAnalysisCodes(soFreeTextLine, line, DataErrorText) = False Then
                Return False
            End If

            LastErrorPosition2 = "SOAddFreeTextLine Stage 7 " & prefixError
            ' Unlike the other two line types, the free text line is posted with the ledger's
            ' setting for recording cancelled order lines.
            soFreeTextLine.Post(sopLedger.Setting.RecordCancelledOrdLines)

            ' The warning registered before posting is deleted once the line is posted.
            Accounting.Application.AllowableWarnings.Delete(sopOrder, exAllowType)


            Return True
        End Function

        ''' <summary>
        ''' Add an additional charge line
        ''' </summary>
        ''' <param name="DataErrorText"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SOAddAdditionalChargeLine(ByVal prefixError As String, ByVal line As lineClass, ByRef DataErrorText As String, ByVal sopOrder As Object, ByVal sopLedger As Accounting.SOP.SOPLedger) As Boolean
            'now start processing - Add the Additional charge line

            LastErrorPosition2 = "SOAddAdditionalChargeLine Stage 1 " & prefixError
            ' The charge line is linked to the order here but is added to the order's Lines only
            ' after all its fields are set.
            Dim soAdditionalCharge As New Accounting.SOP.SOPAdditionalChargeLine

            soAdditionalCharge.SOPOrderReturn = sopOrder

            ' The charge type is looked up by name; if none matches, the else branch at the end of
            ' the function reports it as invalid.
            Dim additionaChargeType As Accounting.SOP.SOPAdditionalCharge = acc.curDB.stock.lookup.SOPaddCharge.getObjByName(line.TLAdditionaChargeType)

            If Not additionaChargeType Is Nothing Then

                LastErrorPosition2 = "SOAddAdditionalChargeLine Stage 2 " & prefixError
                soAdditionalCharge.StoredCharge = additionaChargeType

                'Lookup Tax Code
                LastErrorPosition2 = "SOAddAdditionalChargeLine Stage 3 Tax code " & prefixError
                Dim objTaxcode As Accounting.TaxModule.TaxCode
                objTaxcode = acc.curDB.vat.getObjByCode(line.TLTaxCode)
                If Not IsNothing(objTaxcode) Then
                    soAdditionalCharge.TaxCode = objTaxcode
                Else
                    DataErrorText = prefixError & "Invalid Tax code '" & line.TLTaxCode & "'"
                    Return False
                End If

                ' An additional charge is a single unit: quantities above 1 are rejected, and
                ' anything else, including 0 or a negative quantity, is then overwritten with 1
                ' below.
                If line.TLQty > 1 Then
                    DataErrorText = prefixError & "Additional Charge can only have a qty of 1"
                    Return False
                End If

                LastErrorPosition2 = "SOAddAdditionalChargeLine Stage 4 " & prefixError
                line.TLQty = 1

                ' With inclusive tax the supplied unit price is written to both the unit price and
                ' the line total, e.g. TLUnitPrice 50 gives 50 for both. With exclusive tax it
                ' goes to the charge value instead.
                If header.UsesInclusiveTax Then
                    'NB It is not possible to put inc tax value into Additional charge line
                    soAdditionalCharge.UnitSellingPrice = line.TLUnitPrice
                    soAdditionalCharge.LineTotalValue = line.TLUnitPrice
                Else
                    soAdditionalCharge.ChargeValue = line.TLUnitPrice
                End If

                'Lookup Nominal Code - assumes cc & dp have been entered as well
                LastErrorPosition2 = "SOAddAdditionalChargeLine Stage 5 nominals " & prefixError
                ' Nominal handling follows the same rules as for free text lines: only when
                ' amending is allowed, and the database key first, then the code with its cost
                ' centre and department.
                If acc.curDB.customer.defaults.SOPAmendNominalCodes <> 0 Then
                    If line.TLNomDbKey <> 0 Then
                        Dim objNomCodeSpec As Accounting.Common.NominalSpecification
                        objNomCodeSpec = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                        soAdditionalCharge.NominalSpecification = objNomCodeSpec
                    Else
                        If line.TLNom <> "" Then
                            Dim objNomCodeSpec As Accounting.Common.NominalSpecification
                            objNomCodeSpec = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)

                            If IsNothing(objNomCodeSpec) Then
                                DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                                Return False
                            Else
                                LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                                soAdditionalCharge.NominalSpecification = objNomCodeSpec
                            End If
                        End If
                    End If
                Else
                    'do nothing as user cannot change nominal code
                End If

                LastErrorPosition2 = "SOAddAdditionalChargeLine Stage 6 " & prefixError
                soAdditionalCharge.ItemDescription = line.TLDesc
                ' A zero multiple is taken as not supplied, so the line keeps its default stock
                ' unit multiple.
                If line.TLQtyMul <> 0 Then
                    soAdditionalCharge.StockUnitMultiple = line.TLQtyMul
                End If

                'Only set dates if they are not just zero
                If line.TLReqDelDate <> DateSerial(1900, 1, 1) Then
                    soAdditionalCharge.RequestedDeliveryDate = line.TLReqDelDate
                End If
                If line.TLPromDelDate <> DateSerial(1900, 1, 1) Then
                    soAdditionalCharge.PromisedDeliveryDate = line.TLPromDelDate
                End If

                'The additional charge nominal must be a sales nominal
                LastErrorPosition2 = "SOAddAdditionalChargeLine Stage 7 " & prefixError
                ' Job costing applies only when a project is named; its outcome does not stop the
                ' line.
                If line.TLProject <> "" Then
                    AddJobCostingSales(prefixError, line, DataErrorText, soAdditionalCharge)
                End If

                ' Spare slots follow the same copy-when-present rules as the free text line.
                With soAdditionalCharge
                    'spare fields
                    LastErrorPosition2 = "SOAddAdditionalChargeLine sage 91"
                    If Not IsNothing(line.TLSpareBit(1)) Then
                        .SpareBit1 = line.TLSpareBit(1)
                    End If
                    If Not IsNothing(line.TLSpareBit(2)) Then
                        .SpareBit2 = line.TLSpareBit(2)
                    End If
                    If Not IsNothing(line.TLSpareBit(3)) Then
                        .SpareBit3 = line.TLSpareBit(3)
                    End If

                    LastErrorPosition2 = "SOAddAdditionalChargeLine sage 92"
                    If Not IsNothing(line.TLSpareDate(1)) Then
                        .SpareDate1 = line.TLSpareDate(1)
                    End If
                    If Not IsNothing(line.TLSpareDate(2)) Then
                        .SpareDate2 = line.TLSpareDate(2)
                    End If
                    If Not IsNothing(line.TLSpareDate(3)) Then
                        .SpareDate3 = line.TLSpareDate(3)
                    End If

                    LastErrorPosition2 = "SOAddAdditionalChargeLine sage 93"
                    If Not IsNothing(line.TLSpareNumber(1)) Then
                        .SpareNumber1 = line.TLSpareNumber(1)
                    End If
                    If Not IsNothing(line.TLSpareNumber(2)) Then
                        .SpareNumber2 = line.TLSpareNumber(2)
                    End If
                    If Not IsNothing(line.TLSpareNumber(3)) Then
                        .SpareNumber3 = line.TLSpareNumber(3)
                    End If

                    LastErrorPosition2 = "SOAddAdditionalChargeLine sage 94"
                    If line.TLSpareText(1) <> "" Then
                        .SpareText1 = line.TLSpareText(1)
                    End If
                    If line.TLSpareText(2) <> "" Then
                        .SpareText2 = line.TLSpareText(2)
                    End If
                    If line.TLSpareText(3) <> "" Then
                        .SpareText3 = line.TLSpareText(3)
                    End If
                End With

                'User defineables
                LastErrorPosition2 = "SOAddAdditionalChargeLine Stage 8 User Defined " & prefixError
                ' Charge lines take their user-defined fields from band 3, whereas free text lines
                ' use band 2 and comment lines band 4.
                If Not IsNothing(line.TLuserDefinableLinesBand3) Then
                    For Each kvp As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.TLuserDefinableLinesBand3.list
                        Dim ud As zUserDefinables.userdefinedField = kvp.Value
                        LastErrorPosition2 = "SOAddAdditionalChargeLine Setting PostTrans tag '" & kvp.Key & "' which is defined as Sage 200 fieldname '" & ud.SQLName & "' = " & ud.fieldValue
                        soAdditionalCharge.Fields.Item(ud.SQLName).Value = ud.fieldValue
                        ud = Nothing
                    Next
                End If

                LastErrorPosition2 = "SOAddAdditionalChargeLine Stage 9 " & prefixError
                ' Added to the order only once every field is set, then analysis codes are
                ' applied, and then the line is posted.
                sopOrder.Lines.Add(soAdditionalCharge)
                If setAnalysisCodes(soAdditionalCharge, line, DataErrorText) = False Then
                    Return False
                End If

                soAdditionalCharge.Post()

            Else
                ' Reached only when no charge type matched the name given on the input line.
                DataErrorText = prefixError & "Additional Charge Type '" & line.TLAdditionaChargeType & "' is INVALID"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Add a SO comment line
        ''' </summary>
        ''' <param name="DataErrorText"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SOAddCommentLine(ByVal prefixError As String, ByVal line As lineClass, ByRef DataErrorText As String, ByVal sopOrder As Object) As Boolean
            ' A comment line carries only text, dates, display flags and custom fields: there is
            ' no tax code, price, quantity or nominal to validate.
            Dim soCommentLine As New Accounting.SOP.SOPCommentLine
            LastErrorPosition2 = "SOAddCommentLine Stage 1 " & prefixError

            soCommentLine.SOPOrderReturn = sopOrder
            soCommentLine.ItemDescription = line.TLDesc

            LastErrorPosition2 = "SOAddCommentLine Stage 2 " & prefixError
            'Stage 4 decode the SOP line type into value in the enumeration:
            Select Case line.TLSOPLineType
                Case Sage200SopPopType.CommentINV_ORD
                    soCommentLine.ShowOnCustomerDocs = True
                Case Sage200SopPopType.CommentPicking
                    soCommentLine.ShowOnPickingListType = Accounting.SOP.SOPShowOnPickingListEnum.enumShowOnPickingListTypeShowOnPickingListOnly
    
            End Select

            LastErrorPosition2 = "SOAddCommentLine Stage 3 " & prefixError
            'Only set dates if they are not just zero
            If line.TLReqDelDate <> DateSerial(1900, 1, 1) Then
                soCommentLine.RequestedDeliveryDate = line.TLReqDelDate
            End If
            If line.TLPromDelDate <> DateSerial(1900, 1, 1) Then
                soCommentLine.PromisedDeliveryDate = line.TLPromDelDate
            End If

            ' Spare slots follow the same copy-when-present rules as the other two line types.
            With soCommentLine
                LastErrorPosition2 = "SOAddCommentLine sage 91"
                'spare fields
                If Not IsNothing(line.TLSpareBit(1)) Then
                    .SpareBit1 = line.TLSpareBit(1)
                End If
                If Not IsNothing(line.TLSpareBit(2)) Then
                    .SpareBit2 = line.TLSpareBit(2)
                End If
                If Not IsNothing(line.TLSpareBit(3)) Then
                    .SpareBit3 = line.TLSpareBit(3)
                End If

                LastErrorPosition2 = "SOAddCommentLine sage 92"
                If Not IsNothing(line.TLSpareDate(1)) Then
                    .SpareDate1 = line.TLSpareDate(1)
                End If
                If Not IsNothing(line.TLSpareDate(2)) Then
                    .SpareDate2 = line.TLSpareDate(2)
                End If
                If Not IsNothing(line.TLSpareDate(3)) Then
                    .SpareDate3 = line.TLSpareDate(3)
                End If

                LastErrorPosition2 = "SOAddCommentLine sage 93"
                If Not IsNothing(line.TLSpareNumber(1)) Then
                    .SpareNumber1 = line.TLSpareNumber(1)
                End If
                If Not IsNothing(line.TLSpareNumber(2)) Then
                    .SpareNumber2 = line.TLSpareNumber(2)
                End If
                If Not IsNothing(line.TLSpareNumber(3)) Then
                    .SpareNumber3 = line.TLSpareNumber(3)
                End If

                LastErrorPosition2 = "SOAddCommentLine sage 94"
                If line.TLSpareText(1) <> "" Then
                    .SpareText1 = line.TLSpareText(1)
                End If
                If line.TLSpareText(2) <> "" Then
                    .SpareText2 = line.TLSpareText(2)
                End If
                If line.TLSpareText(3) <> "" Then
                    .SpareText3 = line.TLSpareText(3)
                End If
            End With

            'User defineables
            LastErrorPosition2 = "SOAddCommentLine Stage 4 User Defined " & prefixError
            ' Comment lines take their user-defined fields from band 4, and each tag is written to
            ' the Sage field named by its SQLName.
            If Not IsNothing(line.TLuserDefinableLinesBand4) Then
                For Each kvp As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.TLuserDefinableLinesBand4.list
                    Dim ud As zUserDefinables.userdefinedField = kvp.Value
                    LastErrorPosition2 = "SOAddCommentLine Setting PostTrans tag '" & kvp.Key & "' which is defined as Sage 200 fieldname '" & ud.SQLName & "' = " & ud.fieldValue
                    soCommentLine.Fields.Item(ud.SQLName).Value = ud.fieldValue
                    ud = Nothing
                Next
            End If

            'now start processing - Add the comment line
            LastErrorPosition2 = "SOAddCommentLine Stage 5 " & prefixError

            ' Added to the order only after all its fields are set, like the charge line. Analysis
            ' codes must succeed before Post is reached.
            sopOrder.Lines.Add(soCommentLine)

            If setAnalysisCodes(soCommentLine, line, DataErrorText) = False Then
                Return False
            End If

            soCommentLine.Post()

            Return True
        End Function

#End Region

#End Region
    End Class
