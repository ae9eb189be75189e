' Copies the details of a chosen customer or supplier account from the accounting database into
' the mapped header cells of the transaction sheet. One method reads six boolean sheet settings,
' looks the account up and may clear the sheet first. It warns about unagreed terms and may offer
' a delivery address dialog or an account notes window. It then writes dozens of values through
' WriteBackToHeaderTagData, most of them guarded by IsHeaderTagIDMapped so unmapped tags are
' skipped. It depends on shared state in Globals: the record loaded by GetRecord, the header
' mappings, the registration checks, and LastErrorPosition, which is overwritten at each numbered
' step.
Imports System.Windows.Forms
Imports Sage.Accounting
Imports Sage.Accounting.Common
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.ProjectCosting

Partial Public Class SageLine200Lookup
    Inherits zLookupCommonCode


    ''' <summary>
    ''' Fills header tags for one account. DoLookupOnHeader is the lookup text the account reference
    ''' is taken from; it is passed ByRef but never assigned in this method. TypeOfFillIn picks the
    ''' branch: "CUST" reads the customer record, "SUPP" reads the supplier record, and any other
    ''' value writes no tags at all. If GetRecord returns False for the extracted reference, that
    ''' branch is skipped silently, with no message and no tags written, and the method still ends
    ''' at step DONE.
    ''' </summary>
    Public Sub AndFillInOtherHeaderValues(ByRef DoLookupOnHeader As String, ByVal TypeOfFillIn As String)

        ' Scratch text reused in turn for the delivery postal name, then the default contact's
        ' full name, then each formatted phone number. Each reuse overwrites the earlier value, so
        ' the delivery name must reach tag 229 at step 60 before step 80 reassigns it.
        Dim RecordDescription As String
        Dim AddressLine1 As String, AddressLine2 As String, AddressLine3 As String, AddressLine4 As String, AddressCity As String, AddressCountry As String
        Dim accountNotes As String
        Dim CreditLimit As Double, CurrentBalance As Double
        ' Out values filled by getCurrencyDetailsByID; each branch resets them just before that
        ' call.
        Dim symbolString As String, isoNameString As String, FullCurrencyName As String, tmpCustomerLVCurrency As Double
        ' Holds the address returned by the delivery address dialog, or Nothing when none is
        ' returned; it is released as soon as its fields are copied into the locals above.
        Dim ContactDeliveryAddress As Sage.Accounting.SOP.CustDeliveryAddress

        Dim DeliveryPostCodeUpCase As String, DeliveryContactNameUpCase As String
        Dim DeliveryEmailAddress As String, DeliveryFaxNum As String, DeliveryTelephoneNum As String

        Dim IsDeliveryAddressDifferent As Boolean
        Dim tmpAccount As String

        ' Each numbered step overwrites LastErrorPosition with the step, the fill type and the
        ' lookup text, so after a failure it shows the last step reached. For example, a failure
        ' while writing customer currency tags would leave "step 80 CUST" followed by the lookup
        ' text.
        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 10 " & TypeOfFillIn & " " & DoLookupOnHeader

        ' The account reference is extracted from the lookup text with a comma as separator and
        ' then trimmed. This reference is the key passed to GetRecord in both branches and is also
        ' the argument sent with the CUSTLIST command.
        tmpAccount = Trim(Globals.Tools.Text.ExtractCode(DoLookupOnHeader, False, ","))

        ' Sheet settings are read as booleans with False as the default. Judged by how they are
        ' used below: 24 gates the account notes window, 20 the delivery address dialog, 21 the
        ' writing of delivery tags, 23 both skipping the clear and sending CUSTLIST, and 25
        ' clearing the sheet first.
        Dim doLine200AltNamePart5 As Boolean = CBool(Globals.a1SheetSettings.GetSettingA1(24, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Dim doLine200AltNamePart1 As Boolean = CBool(Globals.a1SheetSettings.GetSettingA1(20, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Dim doLine200AltNamePart1Delivery As Boolean = CBool(Globals.a1SheetSettings.GetSettingA1(21, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Dim doLine200AltNamePart2 As Boolean = CBool(Globals.a1SheetSettings.GetSettingA1(22, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Dim doLine200AltNamePart4 As Boolean = CBool(Globals.a1SheetSettings.GetSettingA1(23, zA1SheetSettings.a1DataTypes.a1boolean, False))
        ' The price-list option stays on only when the registration check for that feature passes.
        ' Turning it off here has two effects further down: the clear-before-fill step becomes
        ' possible again and the CUSTLIST command is not sent.
        If doLine200AltNamePart4 Then

            If (Not Globals.registration.isProVersion("Populate with price list after account selection", True)) Then
                doLine200AltNamePart4 = False
            End If
        End If

        ' The account-notes option is switched off the same way unless its registration check
        ' passes; the same check is made again just before the notes window is shown.
        If doLine200AltNamePart5 Then
            If (Not Globals.registration.isProVersion("Show account notes after account selection", True)) Then
                doLine200AltNamePart5 = False
            End If
        End If

        ' When True and the price-list option is off, each branch calls ClearData with the All
        ' option before any tag is written. Both branches use this same setting.
        Dim EmptySupplierTemplate As Boolean = CBool(Globals.a1SheetSettings.GetSettingA1(25, zA1SheetSettings.a1DataTypes.a1boolean, False))

        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 20 " & TypeOfFillIn & " " & DoLookupOnHeader

        Select Case TypeOfFillIn
            Case "CUST"
                ' Once GetRecord succeeds, customer.rec is treated as the current customer for the
                ' rest of the branch; the With block evaluates it once and every dotted member
                ' below reads from it.
                If Globals.acc.curDB.customer.GetRecord(tmpAccount) Then
                    Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 25 " & TypeOfFillIn & " " & DoLookupOnHeader
                    With Globals.acc.curDB.customer.rec
                        ' The clear runs first so the writes that follow go onto an emptied sheet.
                        ' It is skipped whenever the price-list option is still on, even if
                        ' setting 25 is True.
                        If EmptySupplierTemplate And Not doLine200AltNamePart4 Then
                            Dim clearData As New zClearData
                            clearData.ClearData(False, zClearData.clearDataOtion.All, 0, False, -1)
                            clearData = Nothing
                        End If

                        ' TermsAgreed is read once. If tag 2055 has a header cell, YES or NO is
                        ' written there. Mapped or not, an account without agreed terms raises a
                        ' modal critical message naming the account, and the fill waits until it
                        ' is dismissed and then carries on.
                        Dim TermsAgreed As Boolean = .CustomerCreditInfo.TermsAgreed
                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 27 " & TypeOfFillIn & " " & DoLookupOnHeader
                        ' A non-empty cell reference serves as the mapping test here, rather than
                        ' IsHeaderTagIDMapped as used for most other tags.
                        Dim LocalTransHeaderCellReference As String = Globals.transHeaderMappings.GetHeaderCellRefByTagID(2055)
                        If LocalTransHeaderCellReference <> "" Then
                            If TermsAgreed Then
                                WriteBackToHeaderTagData(2055, "YES")
                            Else
                                WriteBackToHeaderTagData(2055, "NO")
                                MsgBox("Terms not Agreed..." & vbCrLf & vbCrLf & Globals.acc.curDB.customer.rec.Name, MsgBoxStyle.Critical, Globals.ApplicationName)
                            End If
                        Else
                            If Not TermsAgreed Then
                                MsgBox("Terms not Agreed..." & vbCrLf & vbCrLf & Globals.acc.curDB.customer.rec.Name, MsgBoxStyle.Critical, Globals.ApplicationName)
                            End If
                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 30 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Every delivery value starts empty. If the dialog is disabled, fails its
                        ' registration check or returns Nothing, the delivery tags written at step
                        ' 60 get empty strings rather than Nothing.
                        IsDeliveryAddressDifferent = False
                        AddressLine1 = ""
                        AddressLine2 = ""
                        AddressLine3 = ""
                        AddressLine4 = ""
                        DeliveryPostCodeUpCase = ""
                        AddressCity = ""
                        AddressCountry = ""
                        DeliveryEmailAddress = ""
                        DeliveryFaxNum = ""
                        DeliveryTelephoneNum = ""
                        DeliveryContactNameUpCase = ""
                        RecordDescription = ""

                        ' Showing the dialog and writing its result are separate settings. With
                        ' setting 21 on but setting 20 off, the delivery tags are still written,
                        ' all as empty strings. With setting 20 on but 21 off, the dialog is shown
                        ' but nothing from it is written.
                        If doLine200AltNamePart1 Then
                            If Globals.registration.isProVersion("Show Delivery Adderess after account selection", True) Then
                                'Show the delivery address form
                                ContactDeliveryAddress = Globals.acc.curDB.customer.DisplayDeliveryAddresses()

                                ' A Nothing result is treated as no address chosen. Otherwise
                                ' every delivery field, including the postal name and the contact,
                                ' is copied into locals. Contact is converted with ToString, so a
                                ' returned address must carry a Contact.
                                If Not IsNothing(ContactDeliveryAddress) Then
                                    IsDeliveryAddressDifferent = True

                                    RecordDescription = ContactDeliveryAddress.PostalName
                                    AddressLine1 = ContactDeliveryAddress.AddressLine1
                                    AddressLine2 = ContactDeliveryAddress.AddressLine2
                                    AddressLine3 = ContactDeliveryAddress.AddressLine3
                                    AddressLine4 = ContactDeliveryAddress.AddressLine4
                                    AddressCity = ContactDeliveryAddress.City
                                    AddressCountry = ContactDeliveryAddress.Country
                                    DeliveryPostCodeUpCase = ContactDeliveryAddress.PostCode
                                    DeliveryEmailAddress = ContactDeliveryAddress.EmailAddress
                                    DeliveryFaxNum = ContactDeliveryAddress.FaxNo
                                    DeliveryTelephoneNum = ContactDeliveryAddress.TelephoneNo
                                    DeliveryContactNameUpCase = ContactDeliveryAddress.Contact.ToString

                                Else
                                    ' Puts the values back to the empty state they already had
                                    ' before the dialog.
                                    RecordDescription = ""
                                    AddressLine1 = ""
                                    AddressLine2 = ""
                                    AddressLine3 = ""
                                    AddressLine4 = ""
                                    AddressCity = ""
                                    AddressCountry = ""
                                    DeliveryPostCodeUpCase = ""
                                    DeliveryEmailAddress = ""
                                    DeliveryFaxNum = ""
                                    DeliveryTelephoneNum = ""
                                    DeliveryContactNameUpCase = ""
                                End If
                                ' Released once its fields are copied; only the locals are read
                                ' from here on.
                                ContactDeliveryAddress = Nothing
                            End If
                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 40 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' The header structure is re-read after the clear and any dialog and
                        ' before the bulk of the tag writes. The 2055 write above happens before
                        ' this call.
                        Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()

                        ' Notes come from the credit info memo, and an empty memo shows nothing.
                        ' The text is wrapped in an Arial font tag and shown in the summary
                        ' window, titled with the account reference and name.
                        If doLine200AltNamePart5 Then
                            accountNotes = .CustomerCreditInfo.TraderCreditMemoNote.ToString()

                            If accountNotes <> "" Then
                                If Globals.registration.isProVersion("Show account notes after account selection", True) Then
                                    Dim summaryOptions As New zWindowManager.SummaryDisplayOptionsClass
                                    Call Globals.windowManager.frmSummaryDisplay("", True, "Notes for " & .Reference & " " & .Name, "<font face='Arial'>" & accountNotes & "</font>", summaryOptions)
                                End If
                            End If
                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 50 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' The account name goes to tag 2002 without a mapping check, unlike most
                        ' tags in this method.
                        WriteBackToHeaderTagData(2002, .Name)

                        ' Delivery tags are written only when setting 21 is on, and each only if
                        ' it is mapped. Their values come from the locals set by the dialog step,
                        ' so this block must stay after that step and before RecordDescription is
                        ' reused at step 80.
                        If doLine200AltNamePart1Delivery Then
                            Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 60 " & TypeOfFillIn & " " & DoLookupOnHeader
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(57) Then WriteBackToHeaderTagData(57, DeliveryContactNameUpCase)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(229) Then WriteBackToHeaderTagData(229, RecordDescription)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(58) Then WriteBackToHeaderTagData(58, AddressLine1)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(59) Then WriteBackToHeaderTagData(59, AddressLine2)

                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(66) Then WriteBackToHeaderTagData(66, AddressLine3)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(67) Then WriteBackToHeaderTagData(67, AddressLine4)

                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(60) Then WriteBackToHeaderTagData(60, AddressCity)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(61) Then WriteBackToHeaderTagData(61, AddressCountry)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(62) Then WriteBackToHeaderTagData(62, DeliveryPostCodeUpCase)

                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(1035) Then WriteBackToHeaderTagData(1035, DeliveryEmailAddress)

                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(120) Then WriteBackToHeaderTagData(120, DeliveryFaxNum)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(121) Then WriteBackToHeaderTagData(121, DeliveryTelephoneNum)

                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 70 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Remaining credit is the limit minus the balance. For example, a limit of
                        ' 5000 and a balance of 1200 write 1200 to 2003, 3800 to 2126 and 5000 to
                        ' 2041. A balance above the limit gives a negative remaining credit.
                        CreditLimit = CDbl(.CustomerAccount.CreditLimit)
                        CurrentBalance = CDbl(.AccountBalance)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2003) Then WriteBackToHeaderTagData(2003, CurrentBalance)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2126) Then WriteBackToHeaderTagData(2126, CreditLimit - CurrentBalance)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2041) Then WriteBackToHeaderTagData(2041, CreditLimit)

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2011) Then WriteBackToHeaderTagData(2011, .TaxRegistrationCode)

                        ' The default tax code is written as its code and name, separated by a
                        ' comma.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2036) Then WriteBackToHeaderTagData(2036, .DefaultTaxCode.Code & ", " & .DefaultTaxCode.Name)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2044) Then WriteBackToHeaderTagData(2044, .PaymentTermsDays)

                        ' The aged balance lookup runs only if either tag is mapped, but then both
                        ' 2127 and 2128 are written. MonthBal(1) is labelled Current and 2 to 4
                        ' are the older buckets. With 100, 50, 20 and 10, tag 2127 gets 80 and tag
                        ' 2128 gets "Current:100 >1:50 >2:20 >3:10".
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2127) Or Globals.transHeaderMappings.IsHeaderTagIDMapped(2128) Then
                            Dim customerBalance As SageLine200Customer.SageLine200CustomerCreditRec = Globals.acc.curDB.customer.credit.GetCustomerBalance(Globals.acc.curDB.customer.rec)
                            Dim tmpLocalReference As String = "Current:" & customerBalance.MonthBal(1) & " >1:" & customerBalance.MonthBal(2) & " >2:" & customerBalance.MonthBal(3) & " >3:" & customerBalance.MonthBal(4)
                            WriteBackToHeaderTagData(2127, customerBalance.MonthBal(2) + customerBalance.MonthBal(3) + customerBalance.MonthBal(4))
                            WriteBackToHeaderTagData(2128, tmpLocalReference)
                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 80 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' The out values are reset before the lookup. When getCurrencyDetailsByID
                        ' returns False, none of tags 103, 104, 105 or 225 is written and they are
                        ' left as they were.
                        tmpCustomerLVCurrency = 0.0#
                        symbolString = ""
                        isoNameString = ""
                        FullCurrencyName = ""

                        If Globals.acc.curDB.currency.getCurrencyDetailsByID(.SYSCurrencyID, tmpCustomerLVCurrency, symbolString, isoNameString, FullCurrencyName) Then
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(103) Then WriteBackToHeaderTagData(103, tmpCustomerLVCurrency)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(104) Then WriteBackToHeaderTagData(104, symbolString)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(105) Then WriteBackToHeaderTagData(105, isoNameString)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(225) Then WriteBackToHeaderTagData(225, isoNameString & ", " & FullCurrencyName)

                        End If

                        ' The three name parts are joined with single spaces, and a single Replace
                        ' pass collapses double spaces. A missing middle name turns "Ann  Lee"
                        ' into "Ann Lee". With first and middle names both empty, "  Lee" becomes
                        ' " Lee", which the Trim below reduces to "Lee"; all three empty ends as
                        ' an empty string.
                        RecordDescription = .DefaultContact.FirstName & " " & .DefaultContact.MiddleName & " " & .DefaultContact.LastName
                        RecordDescription = RecordDescription.Replace("  ", " ")

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2013) Then WriteBackToHeaderTagData(2013, Trim(RecordDescription))

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 90 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Each phone number is the country code, area code and subscriber number
                        ' joined with spaces and written untrimmed. For example, parts 44, 20 and
                        ' 1234 give "44 20 1234", while an empty area code leaves two spaces in
                        ' the middle.
                        RecordDescription = .DefaultContact.DefaultTelephone.ValueCountryCode & " " & .DefaultContact.DefaultTelephone.ValueAreaCode & " " & .DefaultContact.DefaultTelephone.ValueSubscriberNumber
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2015) Then WriteBackToHeaderTagData(2015, RecordDescription)
                        RecordDescription = .DefaultContact.DefaultFax.ValueCountryCode & " " & .DefaultContact.DefaultFax.ValueAreaCode & " " & .DefaultContact.DefaultFax.ValueSubscriberNumber
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2017) Then WriteBackToHeaderTagData(2017, RecordDescription)
                        RecordDescription = .DefaultContact.DefaultMobile.ValueCountryCode & " " & .DefaultContact.DefaultMobile.ValueAreaCode & " " & .DefaultContact.DefaultMobile.ValueSubscriberNumber
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2016) Then WriteBackToHeaderTagData(2016, RecordDescription)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 100 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' The website comes from the default contact. Tags 2005 to 2008 and the
                        ' city, county and post code below come from the main address instead.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2018) Then WriteBackToHeaderTagData(2018, .DefaultContact.DefaultWebsite.Value)

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2005) Then WriteBackToHeaderTagData(2005, .MainAddress.AddressLine1)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2006) Then WriteBackToHeaderTagData(2006, .MainAddress.AddressLine2)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2007) Then WriteBackToHeaderTagData(2007, .MainAddress.AddressLine3)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2008) Then WriteBackToHeaderTagData(2008, .MainAddress.AddressLine4)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 110 " & TypeOfFillIn & " " & DoLookupOnHeader

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(70) Then WriteBackToHeaderTagData(70, .MainAddress.City)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(71) Then WriteBackToHeaderTagData(71, .MainAddress.County)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2009) Then WriteBackToHeaderTagData(2009, .MainAddress.PostCode)

                        ' Tag 98 holds the main-address country, prefixed by its code when
                        ' validateByIdOrName recognises it by ID or by name. A recognised country
                        ' gives a value such as "GB, United Kingdom", and an unrecognised one is
                        ' written exactly as stored.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(98) Then

                            Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 120 " & TypeOfFillIn & " " & DoLookupOnHeader

                            Dim CountryCodeForVb As String = ""
                            Dim CountryNameForVb As String = ""
                            Dim CountryTotalForVb As String = ""
                            Dim CountryKeyForVb As String = ""
                            If Globals.acc.curDB.lookup.countryCode.validateByIdOrName(.MainAddress.Country, CountryNameForVb, CountryCodeForVb, CountryKeyForVb) Then
                                CountryTotalForVb = CountryCodeForVb & ", " & .MainAddress.Country
                            Else
                                CountryTotalForVb = .MainAddress.Country
                            End If

                            WriteBackToHeaderTagData(98, CountryTotalForVb)
                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 130 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Tags 2098 to 2102, 95, 96 and 97 take the default contact's address,
                        ' which can differ from the main address written above.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2098) Then WriteBackToHeaderTagData(2098, .DefaultContact.ContactAddress.AddressLine1)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2099) Then WriteBackToHeaderTagData(2099, .DefaultContact.ContactAddress.AddressLine2)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(95) Then WriteBackToHeaderTagData(95, .DefaultContact.ContactAddress.AddressLine3)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(96) Then WriteBackToHeaderTagData(96, .DefaultContact.ContactAddress.AddressLine4)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 140 " & TypeOfFillIn & " " & DoLookupOnHeader

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2100) Then WriteBackToHeaderTagData(2100, .DefaultContact.ContactAddress.City)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2101) Then WriteBackToHeaderTagData(2101, .DefaultContact.ContactAddress.Country)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2102) Then WriteBackToHeaderTagData(2102, .DefaultContact.ContactAddress.PostCode)

                        ' Tag 97 gets the same contact-address country already written to 2101.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(97) Then WriteBackToHeaderTagData(97, .DefaultContact.ContactAddress.Country)
                        ' Credit position, discount group, price band and order-value discount are
                        ' held on the record as keys. Each is turned into a display name through
                        ' its lookup table before it is written.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2031) Then WriteBackToHeaderTagData(2031, Globals.acc.curDB.custsuppLookup.creditPositions.GetNameByID(.CustomerCreditInfo.SYSCreditPositionDbKey))

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2030) Then WriteBackToHeaderTagData(2030, Globals.acc.curDB.priceBook.lookup.groupDiscount.GetNameByID(.CustomerAccount.CustomerDiscountGroupDbKey))
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2032) Then WriteBackToHeaderTagData(2032, Globals.acc.curDB.priceBook.lookup.priceBands.GetNameByID(.CustomerAccount.PriceBandID))

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 150 " & TypeOfFillIn & " " & DoLookupOnHeader

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2092) Then WriteBackToHeaderTagData(2092, Globals.acc.curDB.priceBook.lookup.orderValueDiscounts.GetNameByID(.CustomerAccount.OrderValueDiscountDbKey))
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2052) Then WriteBackToHeaderTagData(2052, .InvoiceDiscountPercent)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2054) Then WriteBackToHeaderTagData(2054, .LineDiscountPercent)

                        ' Tag 2010 combines the record's country code with the name looked up for
                        ' that code, separated by a comma.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2010) Then WriteBackToHeaderTagData(2010, .CountryCode.ToString() & ", " & Globals.acc.curDB.lookup.countryCode.GetName(.CountryCode.ToString(), False))

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 160 " & TypeOfFillIn & " " & DoLookupOnHeader

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2042) Then WriteBackToHeaderTagData(2042, .EarlySettlementDiscountDays)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2043) Then WriteBackToHeaderTagData(2043, .EarlySettlementDiscountPercent)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2045) Then WriteBackToHeaderTagData(2045, .CustomerCreditInfo.AverageTimeToPay)


                        ' OnHold is written as its raw value. In this branch it raises no message,
                        ' unlike the supplier branch.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2057) Then WriteBackToHeaderTagData(2057, .OnHold)

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2046) Then WriteBackToHeaderTagData(2046, .PaymentTermsBasisText)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 170 " & TypeOfFillIn & " " & DoLookupOnHeader

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2048) Then WriteBackToHeaderTagData(2048, Globals.acc.curDB.custsuppLookup.bureau.GetNameByID(.CustomerCreditInfo.SYSCreditBureauDbKey))
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2047) Then WriteBackToHeaderTagData(2047, .CustomerCreditInfo.CreditReference)


                        ' The credit dates are passed on as they are; no formatting is applied
                        ' here.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2049) Then WriteBackToHeaderTagData(2049, .CustomerCreditInfo.AccountOpened)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2050) Then WriteBackToHeaderTagData(2050, .CustomerCreditInfo.ApplicationDate)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2037) Then WriteBackToHeaderTagData(2037, .CustomerCreditInfo.NextCreditReview)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2035) Then WriteBackToHeaderTagData(2035, .CustomerCreditInfo.LastCreditReview)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2028) Then WriteBackToHeaderTagData(2028, .CustomerCreditInfo.DateReceived)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 180 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' The twenty analysis codes map one to one onto tags 2201 to 2220.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2201) Then WriteBackToHeaderTagData(2201, .AnalysisCode1)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2202) Then WriteBackToHeaderTagData(2202, .AnalysisCode2)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2203) Then WriteBackToHeaderTagData(2203, .AnalysisCode3)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2204) Then WriteBackToHeaderTagData(2204, .AnalysisCode4)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2205) Then WriteBackToHeaderTagData(2205, .AnalysisCode5)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2206) Then WriteBackToHeaderTagData(2206, .AnalysisCode6)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2207) Then WriteBackToHeaderTagData(2207, .AnalysisCode7)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2208) Then WriteBackToHeaderTagData(2208, .AnalysisCode8)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2209) Then WriteBackToHeaderTagData(2209, .AnalysisCode9)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2210) Then WriteBackToHeaderTagData(2210, .AnalysisCode10)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2211) Then WriteBackToHeaderTagData(2211, .AnalysisCode11)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2212) Then WriteBackToHeaderTagData(2212, .AnalysisCode12)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2213) Then WriteBackToHeaderTagData(2213, .AnalysisCode13)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2214) Then WriteBackToHeaderTagData(2214, .AnalysisCode14)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2215) Then WriteBackToHeaderTagData(2215, .AnalysisCode15)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2216) Then WriteBackToHeaderTagData(2216, .AnalysisCode16)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2217) Then WriteBackToHeaderTagData(2217, .AnalysisCode17)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2218) Then WriteBackToHeaderTagData(2218, .AnalysisCode18)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2219) Then WriteBackToHeaderTagData(2219, .AnalysisCode19)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2220) Then WriteBackToHeaderTagData(2220, .AnalysisCode20)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 200 " & TypeOfFillIn & " " & DoLookupOnHeader

                    End With
                    ' After the With block, CUSTLIST is sent with the account reference only when
                    ' the price-list option passed its registration check. That is also exactly
                    ' the case in which the sheet was not cleared above.
                    If doLine200AltNamePart4 Then
                        Call Globals.message.sendCommand("CUSTLIST", tmpAccount, "", "", "")
                    End If
                End If
            ' Mirrors the customer branch with these differences: an on-hold warning, a balance
            ' fixed at zero, no aged balances, no discount or price-band tags, delivery tags taken
            ' from the default contact, and no CUSTLIST command.
            Case "SUPP"
                If Globals.acc.curDB.supplier.GetRecord(tmpAccount) Then
                    Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 400 " & TypeOfFillIn & " " & DoLookupOnHeader
                    With Globals.acc.curDB.supplier.rec

                        ' Same clear-first rule as the customer branch, under the same two
                        ' settings.
                        If EmptySupplierTemplate And Not doLine200AltNamePart4 Then
                            Dim clearData As New zClearData
                            clearData.ClearData(False, zClearData.clearDataOtion.All, 0, False, -1)
                            clearData = Nothing
                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 410 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Same terms check as for customers: YES or NO goes to 2055 when it has a
                        ' cell, and a modal warning appears whenever terms are not agreed.
                        Dim TermsAgreed As Boolean = .SupplierCreditInfo.TermsAgreed
                        Dim LocalTransHeaderCellReference As String = Globals.transHeaderMappings.GetHeaderCellRefByTagID(2055)
                        If LocalTransHeaderCellReference <> "" Then
                            If TermsAgreed Then
                                WriteBackToHeaderTagData(2055, "YES")
                            Else
                                WriteBackToHeaderTagData(2055, "NO")
                                MsgBox("Terms not Agreed..." & vbCrLf & vbCrLf & .Name, MsgBoxStyle.Critical, Globals.ApplicationName)
                            End If
                        Else
                            If Not TermsAgreed Then
                                MsgBox("Terms not Agreed..." & vbCrLf & vbCrLf & .Name, MsgBoxStyle.Critical, Globals.ApplicationName)
                            End If
                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 420 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' An on-hold supplier raises a modal critical warning, but the fill
                        ' continues, and the flag is still written to 2057 later.
                        If .OnHold Then
                            MsgBox("This account is on hold..." & vbCrLf & vbCrLf & .Name, MsgBoxStyle.Critical, Globals.ApplicationName)

                        End If

                        If doLine200AltNamePart1 Then
                            If Globals.registration.isProVersion("Show Delivery Adderess after account selection", True) Then

                            End If
                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 430 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Re-read after the clear and the warnings and before the bulk of the tag
                        ' writes, as in the customer branch.
                        Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()

                        ' Same notes window as for customers, using the supplier credit memo; an
                        ' empty memo shows nothing.
                        If doLine200AltNamePart5 Then
                            accountNotes = .SupplierCreditInfo.TraderCreditMemoNote.ToString()
                            If accountNotes <> "" Then
                                If Globals.registration.isProVersion("Show account notes after account selection", True) Then
                                    Dim summaryOptions As New zWindowManager.SummaryDisplayOptionsClass
                                    Call Globals.windowManager.frmSummaryDisplay("", True, "Notes for " & .Reference & " " & .Name, "<font face='Arial'>" & accountNotes & "</font>", summaryOptions)
                                End If

                            End If
                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 440 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' The name goes to 2002 with no mapping check, as for customers.
                        WriteBackToHeaderTagData(2002, .Name)

                        ' The balance is fixed at 0 here, so 2003 receives 0 and 2126 equals the
                        ' credit limit. For example, a limit of 2000 writes 2000 to both 2126 and
                        ' 2041.
                        CreditLimit = CDbl(.SupplierAccount.CreditLimit)
                        CurrentBalance = 0
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2003) Then WriteBackToHeaderTagData(2003, CurrentBalance)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2126) Then WriteBackToHeaderTagData(2126, CreditLimit - CurrentBalance)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2041) Then WriteBackToHeaderTagData(2041, CreditLimit)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2011) Then WriteBackToHeaderTagData(2011, .TaxRegistrationCode)

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2036) Then WriteBackToHeaderTagData(2036, .DefaultTaxCode.Code & ", " & .DefaultTaxCode.Name)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2044) Then WriteBackToHeaderTagData(2044, .PaymentTermsDays)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 450 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Tag 2127 is written as an empty string without a mapping check. Tag 2128
                        ' is not touched in this branch.
                        WriteBackToHeaderTagData(2127, "")

                        tmpCustomerLVCurrency = 0.0#
                        symbolString = ""
                        isoNameString = ""
                        FullCurrencyName = ""

                        ' Same currency lookup as for customers; nothing is written when it
                        ' returns False.
                        If Globals.acc.curDB.currency.getCurrencyDetailsByID(.SYSCurrencyID, tmpCustomerLVCurrency, symbolString, isoNameString, FullCurrencyName) Then
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(103) Then WriteBackToHeaderTagData(103, tmpCustomerLVCurrency)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(104) Then WriteBackToHeaderTagData(104, symbolString)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(105) Then WriteBackToHeaderTagData(105, isoNameString)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(225) Then WriteBackToHeaderTagData(225, isoNameString & ", " & FullCurrencyName)

                        End If

                        ' Same name joining as for customers: one pass collapses double spaces and
                        ' Trim removes the rest at the ends.
                        RecordDescription = .DefaultContact.FirstName & " " & .DefaultContact.MiddleName & " " & .DefaultContact.LastName
                        RecordDescription = RecordDescription.Replace("  ", " ")

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2013) Then WriteBackToHeaderTagData(2013, Trim(RecordDescription))

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 460 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Same three-part spaced phone format as for customers, written untrimmed.
                        RecordDescription = .DefaultContact.DefaultTelephone.ValueCountryCode & " " & .DefaultContact.DefaultTelephone.ValueAreaCode & " " & .DefaultContact.DefaultTelephone.ValueSubscriberNumber
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2015) Then WriteBackToHeaderTagData(2015, RecordDescription)
                        RecordDescription = .DefaultContact.DefaultFax.ValueCountryCode & " " & .DefaultContact.DefaultFax.ValueAreaCode & " " & .DefaultContact.DefaultFax.ValueSubscriberNumber
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2017) Then WriteBackToHeaderTagData(2017, RecordDescription)
                        RecordDescription = .DefaultContact.DefaultMobile.ValueCountryCode & " " & .DefaultContact.DefaultMobile.ValueAreaCode & " " & .DefaultContact.DefaultMobile.ValueSubscriberNumber
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2016) Then WriteBackToHeaderTagData(2016, RecordDescription)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 470 " & TypeOfFillIn & " " & DoLookupOnHeader

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2018) Then WriteBackToHeaderTagData(2018, .DefaultContact.DefaultWebsite.Value)

                        ' The main address lines, post code, city and county follow the same tags
                        ' as in the customer branch; only their order differs.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2005) Then WriteBackToHeaderTagData(2005, .MainAddress.AddressLine1)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2006) Then WriteBackToHeaderTagData(2006, .MainAddress.AddressLine2)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2007) Then WriteBackToHeaderTagData(2007, .MainAddress.AddressLine3)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2008) Then WriteBackToHeaderTagData(2008, .MainAddress.AddressLine4)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2009) Then WriteBackToHeaderTagData(2009, .MainAddress.PostCode)

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(70) Then WriteBackToHeaderTagData(70, .MainAddress.City)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(71) Then WriteBackToHeaderTagData(71, .MainAddress.County)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 480 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Same code-prefixed country format for tag 98 as in the customer branch.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(98) Then

                            Dim CountryCodeForVb As String = ""
                            Dim CountryNameForVb As String = ""
                            Dim CountryTotalForVb As String = ""
                            Dim CountryKeyForVb As String = ""
                            If Globals.acc.curDB.lookup.countryCode.validateByIdOrName(.MainAddress.Country, CountryNameForVb, CountryCodeForVb, CountryKeyForVb) Then
                                CountryTotalForVb = CountryCodeForVb & ", " & .MainAddress.Country
                            Else
                                CountryTotalForVb = .MainAddress.Country
                            End If
                            WriteBackToHeaderTagData(98, CountryTotalForVb)

                        End If

                        ' With setting 21 on, supplier delivery tags are filled from the default
                        ' contact's address, email, fax and telephone. Tag 229 is not written in
                        ' this branch.
                        If doLine200AltNamePart1Delivery Then
                            Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 490 " & TypeOfFillIn & " " & DoLookupOnHeader
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(57) Then WriteBackToHeaderTagData(57, .DefaultContact.ContactAddress.ContactName)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(58) Then WriteBackToHeaderTagData(58, .DefaultContact.ContactAddress.AddressLine1)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(59) Then WriteBackToHeaderTagData(59, .DefaultContact.ContactAddress.AddressLine2)

                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(66) Then WriteBackToHeaderTagData(66, .DefaultContact.ContactAddress.AddressLine3)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(67) Then WriteBackToHeaderTagData(67, .DefaultContact.ContactAddress.AddressLine4)

                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(60) Then WriteBackToHeaderTagData(60, .DefaultContact.ContactAddress.City)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(61) Then WriteBackToHeaderTagData(61, .DefaultContact.ContactAddress.County)

                            ' Tag 123 gets the contact-address country in the same code-prefixed
                            ' form as tag 98; an unrecognised country is written as stored.
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(123) Then

                                Dim CountryCodeForContact As String = ""
                                Dim CountryNameForContact As String = ""
                                Dim CountryTotalForContact As String = ""
                                Dim CountryKeyForContact As String = ""
                                If Globals.acc.curDB.lookup.countryCode.validateByIdOrName(.DefaultContact.ContactAddress.Country, CountryNameForContact, CountryCodeForContact, CountryKeyForContact) Then
                                    CountryTotalForContact = CountryCodeForContact & ", " & .DefaultContact.ContactAddress.Country
                                Else
                                    CountryTotalForContact = .DefaultContact.ContactAddress.Country
                                End If
                                WriteBackToHeaderTagData(123, CountryTotalForContact)

                            End If

                            Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 495 " & TypeOfFillIn & " " & DoLookupOnHeader

                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(62) Then WriteBackToHeaderTagData(62, .DefaultContact.ContactAddress.PostCode)

                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(1035) Then WriteBackToHeaderTagData(1035, .DefaultContact.DefaultEmail.Value)

                            ' Fax and telephone use the same three-part spaced format as tags 2017
                            ' and 2015.
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(120) Then WriteBackToHeaderTagData(120, .DefaultContact.DefaultFax.ValueCountryCode & " " & .DefaultContact.DefaultFax.ValueAreaCode & " " & .DefaultContact.DefaultFax.ValueSubscriberNumber)
                            If Globals.transHeaderMappings.IsHeaderTagIDMapped(121) Then WriteBackToHeaderTagData(121, .DefaultContact.DefaultTelephone.ValueCountryCode & " " & .DefaultContact.DefaultTelephone.ValueAreaCode & " " & .DefaultContact.DefaultTelephone.ValueSubscriberNumber)


                        End If

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 500 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' These contact-address tags are written whatever setting 21 is, so with
                        ' it on they repeat values already written to the delivery tags.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2098) Then WriteBackToHeaderTagData(2098, .DefaultContact.ContactAddress.AddressLine1)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2099) Then WriteBackToHeaderTagData(2099, .DefaultContact.ContactAddress.AddressLine2)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(95) Then WriteBackToHeaderTagData(95, .DefaultContact.ContactAddress.AddressLine3)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(96) Then WriteBackToHeaderTagData(96, .DefaultContact.ContactAddress.AddressLine4)

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2100) Then WriteBackToHeaderTagData(2100, .DefaultContact.ContactAddress.City)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2101) Then WriteBackToHeaderTagData(2101, .DefaultContact.ContactAddress.Country)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2102) Then WriteBackToHeaderTagData(2102, .DefaultContact.ContactAddress.PostCode)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 510 " & TypeOfFillIn & " " & DoLookupOnHeader

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(97) Then WriteBackToHeaderTagData(97, .DefaultContact.ContactAddress.Country)
                        ' The credit position name is found through its lookup. This branch writes
                        ' no discount group, price band or order-value discount tags.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2031) Then WriteBackToHeaderTagData(2031, Globals.acc.curDB.custsuppLookup.creditPositions.GetNameByID(.SupplierCreditInfo.SYSCreditPositionDbKey))

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2010) Then WriteBackToHeaderTagData(2010, .CountryCode.ToString() & ", " & Globals.acc.curDB.lookup.countryCode.GetName(.CountryCode.ToString(), False))

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 520 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' Settlement days, settlement percent and average time to pay are written
                        ' as read from the record.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2042) Then WriteBackToHeaderTagData(2042, .EarlySettlementDiscountDays)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2043) Then WriteBackToHeaderTagData(2043, .EarlySettlementDiscountPercent)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2045) Then WriteBackToHeaderTagData(2045, .SupplierCreditInfo.AverageTimeToPay)

                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2057) Then WriteBackToHeaderTagData(2057, .OnHold)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2046) Then WriteBackToHeaderTagData(2046, .PaymentTermsBasisText)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2048) Then WriteBackToHeaderTagData(2048, Globals.acc.curDB.custsuppLookup.bureau.GetNameByID(.SupplierCreditInfo.SYSCreditBureauDbKey))
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2047) Then WriteBackToHeaderTagData(2047, .SupplierCreditInfo.CreditReference)

                        ' The supplier credit dates are passed on unformatted, as in the customer
                        ' branch.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2049) Then WriteBackToHeaderTagData(2049, .SupplierCreditInfo.AccountOpened)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2050) Then WriteBackToHeaderTagData(2050, .SupplierCreditInfo.ApplicationDate)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2037) Then WriteBackToHeaderTagData(2037, .SupplierCreditInfo.NextCreditReview)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2035) Then WriteBackToHeaderTagData(2035, .SupplierCreditInfo.LastCreditReview)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2028) Then WriteBackToHeaderTagData(2028, .SupplierCreditInfo.DateReceived)

                        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step 530 " & TypeOfFillIn & " " & DoLookupOnHeader

                        ' The twenty analysis codes map one to one onto tags 2201 to 2220, as for
                        ' customers.
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2201) Then WriteBackToHeaderTagData(2201, .AnalysisCode1)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2202) Then WriteBackToHeaderTagData(2202, .AnalysisCode2)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2203) Then WriteBackToHeaderTagData(2203, .AnalysisCode3)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2204) Then WriteBackToHeaderTagData(2204, .AnalysisCode4)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2205) Then WriteBackToHeaderTagData(2205, .AnalysisCode5)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2206) Then WriteBackToHeaderTagData(2206, .AnalysisCode6)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2207) Then WriteBackToHeaderTagData(2207, .AnalysisCode7)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2208) Then WriteBackToHeaderTagData(2208, .AnalysisCode8)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2209) Then WriteBackToHeaderTagData(2209, .AnalysisCode9)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2210) Then WriteBackToHeaderTagData(2210, .AnalysisCode10)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2211) Then WriteBackToHeaderTagData(2211, .AnalysisCode11)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2212) Then WriteBackToHeaderTagData(2212, .AnalysisCode12)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2213) Then WriteBackToHeaderTagData(2213, .AnalysisCode13)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2214) Then WriteBackToHeaderTagData(2214, .AnalysisCode14)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2215) Then WriteBackToHeaderTagData(2215, .AnalysisCode15)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2216) Then WriteBackToHeaderTagData(2216, .AnalysisCode16)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2217) Then WriteBackToHeaderTagData(2217, .AnalysisCode17)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2218) Then WriteBackToHeaderTagData(2218, .AnalysisCode18)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2219) Then WriteBackToHeaderTagData(2219, .AnalysisCode19)
                        If Globals.transHeaderMappings.IsHeaderTagIDMapped(2220) Then WriteBackToHeaderTagData(2220, .AnalysisCode20)

                    End With
                End If
        End Select

        ' Reached on every path, including an unknown fill type or an account that was not found,
        ' so DONE alone does not show that any tags were written.
        Globals.LastErrorPosition = "SageLine200Lookup:AndFillInOtherHeaderValues step DONE " & TypeOfFillIn & " " & DoLookupOnHeader

    End Sub


End Class
