' Enriches values read back from the Excel sheet and handles actions on header tag cells, using
' the tag name stored in each cell's comment to decide what to do. GetCodeDescriptionIfNeedBe
' takes a code and its tag, looks the code up in the current accounts database (acc.curDB) or in
' the tag's own pair list, and appends ", " plus the name to the value in place.
' DoDoubleClickOnHeaderTag reads the tag name from the cell comment. For delivery-address tags it
' loads the template structure, opens the first multi-company code, resolves the account and
' transaction type, and for customers can let the user pick a delivery address that is written
' back to the header tags and then pasted. Any other tag is forwarded to the viewer through the
' message channel. DoLookupOnHeader reads the same comment and hands the lookup to DoLookupOnTag.
Imports System.Windows.Forms
Imports DocMain

Partial Public Class SageLine200Lookup
    Inherits zLookupCommonCode


    ''' <summary>
    ''' Changes valueToWriteBack in place (ByRef). The tag's conversion type and conversion list
    ''' choose the lookup, and any name found is appended after a comma. For example, with list
    ''' "NOM", a code of "4000" and a GetName result of "Sales", the value becomes "4000, Sales". If
    ''' no description is produced, the value is left as it is.
    ''' </summary>
    Sub GetCodeDescriptionIfNeedBe(ByRef valueToWriteBack As String, ByVal tag As zTag)
        'called with the text pulled back from Excel...will add Description if necessary.
        'dont use global variables....possible not same I.E. delivery tag in header.
        'add part in brackets as a geenral purpose text symbol




        Dim valueDescription As String = ""
        Dim val As zTag = tag

        Select Case val.ConID

            Case zTag.conversionType.Lookup, zTag.conversionType.LookupBlank


                Dim thisConversionList As String = tag.ConversionList
                Dim lookupName As String = Tools.Text.ExtractCode(thisConversionList, True, ",")


                If IsNothing(valueToWriteBack) Then
                    valueToWriteBack = "" 'need this cos ctype may return nothing and nothing wont match #invalid tag
                End If


                ' The match is made against the whole ConversionList string in upper case, so "cc"
                ' and "CC" pick the same lookup. A list with no matching case falls to Case Else
                ' and leaves the description empty.
                Select Case UCase(thisConversionList)


                    Case "CC"
                        valueDescription = ", " & acc.curDB.gl.lookup.costCentre.GetName(valueToWriteBack, False)
                    Case "DEP"
                        valueDescription = ", " & acc.curDB.gl.lookup.department.GetName(valueToWriteBack, False)
                    ' All five nominal variants share one lookup through gl.GetName. Every case in
                    ' this Select prefixes the name with ", ", so an empty name still produces a
                    ' trailing ", ", which is appended below.
                    Case "NOM", "NOMEXP", "NOMINC", "NOMPL", "NOMBAL"
                        valueDescription = ", " & acc.curDB.gl.GetName(valueToWriteBack, "", "")
                    Case "CUR"
                        valueDescription = ", " & acc.curDB.currency.GetName(valueToWriteBack)
                    Case "TAX"
                        valueDescription = ", " & acc.curDB.vat.GetName(valueToWriteBack)
                    Case "CUST", "CUSTHEAD"
                        valueDescription = ", " & acc.curDB.customer.GetName(valueToWriteBack)
                    Case "SUPP"
                        valueDescription = ", " & acc.curDB.supplier.GetName(valueToWriteBack)
                    Case "STOCK"
                        valueDescription = ", " & acc.curDB.stock.GetName(valueToWriteBack)
                    Case "LOC"
                        valueDescription = ", " & acc.curDB.stock.lookup.location.GetName(valueToWriteBack, False)
                    Case "ROLE"
                        valueDescription = ", " & acc.curDB.custsuppLookup.roleCategory.GetName(valueToWriteBack)
                    Case "COUNTRY"
                        valueDescription = ", " & acc.curDB.lookup.countryCode.GetName(valueToWriteBack, False)
                    Case "BUREAU"
                        valueDescription = ", " & acc.curDB.custsuppLookup.bureau.GetName(valueToWriteBack)
                    Case "FINANCECHARGES"
                        valueDescription = ", " & acc.curDB.custsuppLookup.financeCharges.GetName(valueToWriteBack)
                    Case "CREDITPOSITIONS"
                        valueDescription = ", " & acc.curDB.custsuppLookup.creditPositions.GetName(valueToWriteBack)
                    Case "ORDERVALUEDISCOUNTS"
                        valueDescription = ", " & acc.curDB.priceBook.lookup.orderValueDiscounts.GetName(valueToWriteBack, False)
                    Case "DISCOUNTGROUPS"
                        valueDescription = ", " & acc.curDB.priceBook.lookup.groupDiscount.GetName(valueToWriteBack, False)
                    Case "PRICEBANDS"
                        valueDescription = ", " & acc.curDB.priceBook.lookup.priceBands.GetName(valueToWriteBack)
                    Case "BANKACCOUNT"
                        valueDescription = ", " & acc.curDB.gl.lookup.bankAccount.GetName(valueToWriteBack, False)
                    Case "UOM"
                        valueDescription = ", " & acc.curDB.stock.lookup.UOM.GetName(valueToWriteBack)
                    Case "STOCKGROUP"
                        valueDescription = ", " & acc.curDB.stock.lookup.stockGroup.GetName(valueToWriteBack, False)
                    ' DOCINVOICE, DOCCREDIT and DOCSTATEMENT have empty branches. Their
                    ' description stays "", so the value is written back unchanged.
                    Case "DOCINVOICE" ' dont need sales or purchase...being posted.
                    Case "DOCCREDIT"
                    Case "DOCSTATEMENT"
                    Case "NOMREPORTCAT"
                        ' The code is passed through ConvertStringToDouble and then CStr before
                        ' the category lookup, so a value read back as "5.0" is looked up as "5".
                        valueDescription = ", " & acc.curDB.gl.lookup.nominalCategory.GetName(CStr(ConvertStringToDouble(valueToWriteBack)))

                    Case "CUSTOMERSALUTATION"
                        valueDescription = ", " & acc.curDB.custsuppLookup.contactSaluatation.GetName(valueToWriteBack)
                    Case "PAYGROUP"
                        valueDescription = ", " & acc.curDB.custsuppLookup.payGroup.GetName(valueToWriteBack, False)
                    Case "FACTORHOUSE"
                        valueDescription = ", " & acc.curDB.custsuppLookup.factorHouse.GetName(valueToWriteBack)
                    Case "COMPANYSELECT"
                        valueDescription = ", " & acc.GetName(valueToWriteBack)
                    Case Else
                        'didnt find anything..no need to add text.

                End Select


            ' A plain StringPairList always appends a description, even for an empty value.
            ' Compare the Blank variant below.
            Case zTag.conversionType.StringPairList
                'add description and change all spaces to invalid.

                valueDescription = ", " & Trim(GetDescriptionFromList(valueToWriteBack, tag.ConversionList))


            Case zTag.conversionType.StringPairListBlank
                ' In the Blank variant an empty value adds nothing, so the cell may stay empty
                ' without picking up a ", " suffix.
                If valueToWriteBack = "" Then
                    'wont add blank but will allow,
                Else
                    valueDescription = ", " & Trim(GetDescriptionFromList(valueToWriteBack, tag.ConversionList))
                End If

        End Select



        ' This is where the value and its description are joined. For LookupBlank, a description
        ' of ", #INVALID" (any case) is dropped, so an allowed blank or unknown code is written
        ' back bare. Every other type appends whatever description was built, including an invalid
        ' marker.
        If valueDescription <> "" Then
            If val.ConID = zTag.conversionType.LookupBlank Then
                If UCase(valueDescription) <> ", #INVALID" Then
                    valueToWriteBack = valueToWriteBack & valueDescription
                End If
            Else
                valueToWriteBack = valueToWriteBack & valueDescription
            End If
        End If
        val = Nothing
    End Sub

    ''' <summary>
    ''' Handles a double-click on a header tag cell. cancel is set to True only after a delivery
    ''' address has been pasted; on every other path it is left as the caller passed it.
    ''' Delivery-address tags always exit inside the Select, and every other tag falls through to
    ''' the viewer message at the end.
    ''' </summary>
    Public Sub DoDoubleClickOnHeaderTag(ByVal Row As Long, ByVal Col As Long, ByRef cancel As Boolean)
        'this is standalone...will join with same section if lookup.


        Dim RCRef As String = excelHelper.FuncGetColumnLetterFromNumber(Col) & Row.ToString

        ' The tag name is kept as the cell's comment. A cell with no comment is not a tag cell, so
        ' nothing happens.
        Dim TagCellComment As String = transHeaderMappings.ActiveSheetGetCommentFromCell(Row, Col)

        If TagCellComment = "" Then Exit Sub


        Dim retMess As String = ""



        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        'do header tags
        Select Case TagCellComment

            ' Any of these delivery or postal tags takes the delivery-address path below. It ends
            ' at the Exit Sub further down and never reaches the line-tag handling.
            Case "THDelName", "THPostalName", "THDelAdd1", "THDelAdd2", "THDelAdd3", "THDelAdd4", "THDelCity", "THDelCounty", "THDelPostcode"
                'should only have header tags in Col CE onwards ? but could have custom template- donthave time to address this.
                'map to delivery address.

                If Not templateStructControl.LoadStructure(zStructureControl.loadTypes.loadStructureIfNeeedBe) Then Exit Sub
                ' Only the first multi-company code (index 0) is opened here. If the structure
                ' fails to load or the company fails to open, the method exits with no change.
                Dim coCode As String = templateStructControl.GetMultiCompanyCode(0)
                If Not templateStructControl.openCompanyAndReg(coCode) Then Exit Sub

                Dim isVatReverseCharge As Boolean = False
                Dim vatReverseChargeAccount As String = ""
                ' GetAccountAndTransTypeIfNeedBe does the same work as the account-focus event. It
                ' returns True to mean stop here. Otherwise an account and a transaction type have
                ' been settled, though the account may not be valid.
                Dim trHeader As New Sage200ImportTransHeader
                'DO THE SAME THING AS ACCOUNT FOCUS EVENT, (In case the user goes straight to the delivery address row)
                If trHeader.GetAccountAndTransTypeIfNeedBe(isVatReverseCharge, transHeaderMappings.LastCellRef, vatReverseChargeAccount, Row, False, "", True, False) Then
                    'bail out

                Else
                    'if get here, found account (but not nec valid) and have trans type..either set up or from customer and supplier settings in accounts
                    Dim trHeaderLayer As Boolean = a1SheetSettings.GetSettingA1(20, zA1SheetSettings.a1DataTypes.a1boolean, False)
                    Dim useSingleDelTel As Boolean = a1SheetSettings.GetSettingA1(21, zA1SheetSettings.a1DataTypes.a1boolean, False)
                    ' An address is offered only when the resolved header is a customer, A1 sheet
                    ' setting 20 is on, and the pro-version check passes. Suppliers and the other
                    ' cases do nothing and drop through to Exit Sub.
                    If trHeader.SalePurchTrans.header.IsCustomer = True Then
                        If trHeaderLayer = True Then
                            'remove and just display deliveryaddress when change to Layer.
                            If registration.isProVersion("Show Delivery Adderess after account selection", True) Then
                                Dim foundZero As Boolean = False
                                Dim delAddress1 As String = ""
                                Dim delAddress2 As String = ""
                                Dim delAddress3 As String = ""
                                Dim delAddress4 As String = ""
                                Dim delPostcode As String = ""

                                Dim delEmail As String = ""
                                Dim delFax As String = ""
                                Dim delTelephone As String = ""
                                Dim delContact As String = ""
                                Dim delAddressPostalName As String = ""
                                Dim delCity As String = ""
                                Dim delCounty As String = ""
                                Dim delCountry As String = ""

                                Dim sDelReturn As Sage.Accounting.SOP.CustDeliveryAddress

                                ' DisplayDeliveryAddresses returns the chosen customer delivery
                                ' address, or Nothing when none is returned. Nothing takes the
                                ' Else branch, which clears every field.
                                sDelReturn = acc.curDB.customer.DisplayDeliveryAddresses()

                                If Not IsNothing(sDelReturn) Then
                                    foundZero = True

                                    delAddress1 = sDelReturn.AddressLine1
                                    delAddress2 = sDelReturn.AddressLine2
                                    delAddress3 = sDelReturn.AddressLine3
                                    delAddress4 = sDelReturn.AddressLine4


                                    delAddressPostalName = sDelReturn.PostalName

                                    ' City, county and country are read only when the system uses
                                    ' segmented addresses. The matching tags are written back
                                    ' under the same condition further down.
                                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                                        delCity = sDelReturn.City
                                        delCounty = sDelReturn.County
                                        delCountry = sDelReturn.Country
                                    End If

                                    delPostcode = sDelReturn.PostCode

                                    delEmail = sDelReturn.EmailAddress
                                    delFax = sDelReturn.FaxNo
                                    delTelephone = sDelReturn.TelephoneNo
                                    delContact = sDelReturn.Contact


                                Else
                                    ' Blanking the fields means the write-back below clears any
                                    ' address previously held in these tags, rather than leaving
                                    ' stale values behind.
                                    delAddress1 = ""
                                    delAddress2 = ""
                                    delAddress3 = ""
                                    delAddress4 = ""
                                    delAddressPostalName = ""
                                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                                        delCity = ""
                                        delCounty = ""
                                        delCountry = ""
                                    End If
                                    delPostcode = ""
                                    delEmail = ""
                                    delFax = ""
                                    delTelephone = ""
                                    delContact = ""
                                End If


                                ' Each field is stored against its header tag number. The fields
                                ' only reach the sheet when the PASTE command is sent afterwards,
                                ' so the write-backs must all come first.
                                WriteBackToHeaderTagData(zTag.tagNumber.THDelContact, delContact)
                                WriteBackToHeaderTagData(zTag.tagNumber.THDelName, delAddressPostalName)
                                WriteBackToHeaderTagData(zTag.tagNumber.THDelAdd1, delAddress1)
                                WriteBackToHeaderTagData(zTag.tagNumber.THDelAdd2, delAddress2)


                                WriteBackToHeaderTagData(zTag.tagNumber.THDelAdd3, delAddress3)
                                WriteBackToHeaderTagData(zTag.tagNumber.THDelAdd4, delAddress4)
                                If acc.curDB.sysSettings.UseSegmentedAddress Then
                                    WriteBackToHeaderTagData(zTag.tagNumber.THDelCity, delCity)
                                    WriteBackToHeaderTagData(zTag.tagNumber.THDelCounty, delCounty)
                                    WriteBackToHeaderTagData(zTag.tagNumber.THDelCountry, delCountry)
                                End If

                                WriteBackToHeaderTagData(zTag.tagNumber.THDelPostcode, delPostcode)
                                WriteBackToHeaderTagData(zTag.tagNumber.THDelEmail, delEmail)
                                WriteBackToHeaderTagData(zTag.tagNumber.THDelTelephone, delTelephone)
                                WriteBackToHeaderTagData(zTag.tagNumber.THDelFax, delFax)

                                ' The collected header values are pasted, and setting cancel tells
                                ' the caller that this double-click has been handled.
                                message.sendCommand("PASTE", "", "", "", "")
                                cancel = True
                                sDelReturn = Nothing

                            End If
                        End If
                    End If
                End If
                trHeader = Nothing





                ' Exits whatever the outcome, so delivery tags never send the DOUBLEONHEADERTAG
                ' message.
                Exit Sub


        End Select

        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        'do line tags
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

        Dim TagCellTxt As String = excelHelper.ActiveSheetGetCellTextByRef(Row, Col)   'currentcell row + col
        ' An empty cell sends nothing. Otherwise the viewer gets "row|col|tag|text" with colons in
        ' the text replaced by semicolons. For example, row 5, column 3, tag T and text "A:1"
        ' becomes "5|3|T|A;1".
        If TagCellTxt = "" Then Exit Sub
        'send message to viewer on line.
        message.sendCommand("DOUBLEONHEADERTAG", Row & "|" & Col & "|" & TagCellComment & "|" & TagCellTxt.Replace(":", ";"), "", "", "")

        If retMess <> "" Then
            message.sendCommand("SEND", retMess, "", "", "")
        End If

    End Sub

    ''' <summary>
    ''' Returns False when the clicked cell has no tag comment. Otherwise it returns whatever
    ''' DoLookupOnTag returns for that row, column and tag, called with both flags set to True. The
    ''' cell is not expected to be selected at this point.
    ''' </summary>
    Public Function DoLookupOnHeader(ByVal row As Long, ByVal col As Long, ByVal TagCellTxt As String) As Boolean
        'called from excelevents. click on off range..so dont expect cell to be selected with locator.
        DoLookupOnHeader = False
        Dim TagCellRef As String = excelHelper.FuncGetColumnLetterFromNumber(col) & row.ToString


        Dim TagCellComment As String = transHeaderMappings.ActiveSheetGetCommentFromCell(row, col)

        If TagCellComment = "" Then Exit Function
        DoLookupOnHeader = DoLookupOnTag(row, col, TagCellComment, True, True)

    End Function

End Class ' SageLine200Lookup
