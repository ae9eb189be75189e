' Imports customer records from a template sheet into the Sage 200 sales ledger, one row at a
' time. Import shows the defaults that new accounts will take from the company settings and starts
' the run only after the user confirms. ImportRow finds or creates the customer by its code, or
' deletes it when the row asks for that. It then maps each tag's value onto the customer and saves
' it. Finally it passes address and contact values to the shared address and contact helpers.
' validateTags checks the template columns through those same two helpers before rows are read.
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions
Public Class ImportSage200cust : Inherits ImportCommon

    ' ************** Flat files *****************************************

    Dim contact As New SageLine200CustSuppContact
    ''' <summary>
    ''' One address helper serves every row. ImportRow gives it address tags and later calls
    ''' SLImportProcessCustomerMainAddress; its cache is cleared at the start of each row pass.
    ''' </summary>
    Dim address As New SageLine200custSuppAddress


    Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Builds an HTML summary of the defaults a created customer will get when a column is left
    ''' out, and shows it in the summary window. The import runs only if that window returns "OK".
    ''' </summary>
    Public Sub Import()
        importType = zSage200importType.Sage200cust
        Dim msg As String
        Dim Titlebar As String = "Import Customer Records"
        Dim required As String = ""
        msg = ""
        ' Every value here is read from the current company's settings and defaults, so the
        ' summary changes with the company picked in Setup.
        msg += "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        msg += "Unless specified, created records will have the following defaults:</br>"

        ' Leading underscores are indentation markers that are turned into non-breaking spaces
        ' before display: one for a heading and two for an item under it.
        msg += "_<b>Company:</b></br>"
        msg += "__Currency:<b>" & acc.curDB.sysSettings.baseCurrencyCode & ", " & acc.curDB.currency.GetName(acc.curDB.sysSettings.baseCurrencyCode) & "</b></br>"

        msg += "_<b>Trading:</b></br>"
        ' A blank default country is shown as a warning, so no name lookup is done with an empty
        ' code.
        If acc.curDB.sysSettings.DefaultCountryCode = "" Then
            msg += "__Country Code:<b>**** NOT SET IN SAGE ****</b></br>"
        Else
            msg += "__Country Code:<b>" & acc.curDB.sysSettings.DefaultCountryCode & ", " & acc.curDB.lookup.countryCode.GetName(acc.curDB.sysSettings.DefaultCountryCode) & "</b></br>"
        End If
        msg += "__VAT Code:<b>" & acc.curDB.customer.defaults.SLDefaultTaxCode & ", " & acc.curDB.vat.GetName(acc.curDB.customer.defaults.SLDefaultTaxCode) & "</b></br>"
        msg += "__Use VAT Code:<b>NO</b></br>"
        msg += "__Keep Transactions for:<b>" & acc.curDB.customer.defaults.SLCalMonthsToKeep & "</b> months</br>"
        ' The sales control account is what the summary shows as the default nominal; a blank
        ' result is flagged as not set.
        required = acc.curDB.gl.lookup.controlCode.GetControlAccount_Sales

        If required = "" Then
            msg += "__Default Nominal:<b>**** NOT SET IN SAGE ****</b></br>"
        Else
            msg += "__Default Nominal:<b>" & required & "</b></br>"
        End If

        msg += "_<b>Payment:</b></br>"
        msg += "__Settlement Discount:<b>" & acc.curDB.customer.defaults.SLEarlySettlementDiscountPercent & "%</b> if paid within:<b>" & acc.curDB.customer.defaults.SLEarlySettlementDiscountDays & "</b> days</br>"
        msg += "__Payment Terms:<b>" & acc.curDB.customer.defaults.SLDefaultPaymentTermsDays & "</b> days from:<b>" & acc.curDB.customer.defaults.SLDefaultPaymentTermsBasiss & "</b></br>"

        msg += "_<b>Credit:</b></br>"
        msg += "__Terms Agreed:<b>" & acc.curDB.customer.defaults.SLDefaultTermsAgreed & "</b></br>"

        msg += "_<b>Documents:</b></br>"
        msg += "__Documents:<b>Default ones</b></br>"
        msg += "__Price Band:<b>Standard</b></br>"
        msg += "__Head Offcie:<b>Independent</b></br>"

        ' The next account number is shown only when Sage generates references. That is also the
        ' only mode in which a row code of X makes ImportRow create a new account.
        If acc.curDB.customer.defaults.SLAutoGenerateAccountReference Then
            msg += "_<b>Other:</b></br>"
            ' The stored number is advanced by one and padded to eight digits. For example, an
            ' SLNextAccountNumber of 41 shows as "00000042".
            msg += "__Next Account Number:<b>" & Format(acc.curDB.customer.defaults.SLNextAccountNumber + 1, "00000000") & "</b></br>"
        End If

        msg += templateStructure.tagDefinitions.GetDevNotesIfNeedBe

        msg += "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"

        ' Each underscore becomes five non-breaking spaces, so "__Currency" is indented by ten.
        ' The replace covers the whole message, including any underscore inside names or codes
        ' read from Sage.
        msg = msg.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim setting As New zWindowManager.SummaryDisplayOptionsClass
        setting.HideCancelALLBut = True


        ' Any answer other than "OK" leaves before any row is read or written.
        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, Titlebar, msg, setting) <> "OK" Then Exit Sub

        Import_Static_TopLevel()
        Exit Sub


    End Sub
    ''' <summary>
    ''' The result starts as True and is cleared by any failing check. The role headings and the
    ''' address columns are only consulted when the customer contact columns pass.
    ''' </summary>
    Public Function validateTags() As Boolean
        validateTags = True
        ' Because the result is True at this point, the comparison is true exactly when
        ' contact.validateTagsCustomer returns False.
        If validateTags <> contact.validateTagsCustomer Then validateTags = False

        If validateTags = True Then

            If contact.Role_readRoleColumnHeadings = False Then validateTags = False
            ' This uses the same pattern as the contact check: a False from the address helper
            ' clears the result.
            If validateTags <> address.validateTags Then validateTags = False

        End If
    End Function


    ''' <summary>
    ''' Processes the current template row and returns True once the customer was saved, or once a
    ''' deletion warning was accepted. The body sits in a Do loop that normally runs once: Continue
    ''' Do reruns the whole row after a currency revert, and every GoTo NextRow path ends at
    ''' LineEnd.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean
        Dim error_count As Long = 0
        Dim msg As String = ""
        ImportRow = False

        ' These flags are declared outside the loop so they survive a rerun. checked_bad_currency
        ' in particular stops the currency comparison from firing again after the cell has been
        ' reverted.
        Dim blNewCustomer As Boolean = False
        Dim blNewContact As Boolean = False
        Dim doneTelCountryCode As String = ""
        Dim checked_bad_currency As Boolean = False

        Do

            ' Clears values left in the shared helpers by the previous row or by the previous pass
            ' of this row.
            contact.ResetAllCache(False)
            address.ResetAllCache()

            Dim tag As zTag
            tag = templateStructure.tagDefinitions.GetTagByID(ID:=eBitwisevatCustomer.CuCode)
            Dim sRowCustomerCode As String = templateStructure.TagRowImportGetString(tag, True)
            ' The code length is checked against the tag's defined text length. For example, with
            ' a length of 8, "CUST00001" (9 characters) produces a message. The row is skipped
            ' only if extractStopOnAndReportAnyErrors returns True; otherwise it continues with
            ' the long code.
            If Len(sRowCustomerCode) > tag.TextLength Then
                msg = "Customer code cannot not be longer than " & tag.TextLength
                If templateStructure.extractStopOnAndReportAnyErrors(msg, tag.TagID) Then GoTo NextRow
            End If
            Dim sCustomerCodeDisp As String = sRowCustomerCode

            setLastPos(ProcName & ":Find record " & sCustomerCodeDisp, "")

            windowManager.frmStatusUpdate("", "Importing customer:" & sRowCustomerCode)

            ' A customers collection is created for this row and indexed by reference to find an
            ' existing account. The code treats Nothing as "not found".
            Dim cust As Customers = CustomersFactory.Factory.CreateNew
            Dim curcust As Customer = Nothing

            Dim bln_RefIsX_Make_One As Boolean = False

            ' With generated references on, a code of X in any case skips the lookup, so curcust
            ' stays Nothing and a new account is made. Its generated reference is written back to
            ' the row after saving. With generated references off, X is looked up like any other
            ' code.
            If acc.curDB.customer.defaults.SLAutoGenerateAccountReference Then
                If UCase(sRowCustomerCode) <> "X" Then
                    curcust = cust(sRowCustomerCode)
                Else
                    bln_RefIsX_Make_One = True
                End If
            Else
                curcust = cust(sRowCustomerCode)
            End If

            ' Deletion rows never reach the field mapping: every branch below ends by jumping to
            ' NextRow.
            If templateStructure.RowGetShouldDelete Then
                setLastPos(ProcName & ":Delete record " & sCustomerCodeDisp, "")
                ' Nothing is deleted or counted unless the user accepts the deletion warning. If
                ' they refuse, ImportRow stays False.
                If templateStructure.warnAboutDeletion() Then
                    If Not IsNothing(curcust) Then
                        Try
                            ' Delete_Record runs only when notImplemented returns True. An
                            ' exception raised inside is written to debug output and is not
                            ' counted as an error.
                            If notImplemented("Customer deletion is not impletmented because it crashes.") Then
                                If Delete_Record(curcust, msg) Then
                                    deleteRow.deletedRow()
                                    Count_Delete += 1
                                Else
                                    Count_Error += 1
                                    ' The reason is written into extract tag 1 of the row,
                                    ' prefixed so the user can tell a refused delete from a
                                    ' missing account.
                                    templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & msg)
                                End If
                            End If
                        Catch ex As Exception
                            Debug.WriteLine(ex.Message)
                        End Try
                    Else
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND")
                    End If
                    ' Set once the warning was accepted, whether the account was deleted, refused
                    ' or not found.
                    ImportRow = True
                End If
                GoTo NextRow
            End If

            blNewCustomer = False


            If IsNothing(curcust) Then
                blNewCustomer = True
                setLastPos(ProcName & " : Create new Customer ", "Try creating a Customer manually with code ZZZZZ01, import then delete it to test you have permission.")
                curcust = CustomerFactory.Factory.CreateNew
                ' The row code becomes the reference only when Sage does not generate references.
                ' Otherwise the generated reference appears after Update.
                If acc.curDB.customer.defaults.SLAutoGenerateAccountReference = False Then
                    curcust.Reference = sRowCustomerCode
                End If

            End If
            Dim sExceptionObj As String = "Sage.Accounting.SalesLedger.Customers"
            ' The same object name is later passed to HandleException when the save raises a Sage
            ' exception.
            acc.exceptionHandler.AddAllowables(curcust, sExceptionObj)

            ' These hold values that cannot be applied during the tag loop. The three nominal
            ' parts are validated together after the loop, and the three account values go to
            ' setCustomerLayoutDoc after the save.
            Dim dataval_customerCodeCountry As String = ""
            Dim dataval_customerCodeVat As String = ""
            Dim dataval_CustomerRegion As String = ""
            Dim dataval_NOMAccountRevenue As String = ""
            Dim dataval_NOMAccountVAT As String = ""
            Dim dataval_NOMPreviousYrAcc As String = ""

            setLastPos(ProcName & " : Initialisation Do Tags ", "")

            ' Every defined tag is visited. A tag mapped to a column and not read-only is read and
            ' applied; a tag with no column only takes a default.
            For Each kvp As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList

                Dim tg As zTag = kvp.Value
                ' On a development machine, a tag flagged with STOPcode breaks into the debugger
                ' so that the tag can be traced.
                If runningOnDevMachine Then
                    If tg.STOPcode Then
                        System.Diagnostics.Debugger.Break()
                    End If
                End If

                If tg.ExcelColumnNo > 0 Then

                    If Not tg.ReadOnlyValue Then

                        setLastPos(ProcName & ":Get value record " & sCustomerCodeDisp, "")

                        ' Each value is read once, with the new-customer flag, before the code
                        ' decides whether the tag is handled by hand or written automatically.
                        Dim dataVal As Object = templateStructure.TagRowImportGet(kvp.Value, blNewCustomer)
                        Dim blLogAsMissing = False

                        If tg.ProcessManuallyImport Then
                            setLastPos(ProcName & ":Get value record " & sCustomerCodeDisp & " " & tg.PostransName & " = " & tg.SQLName, "X")
                            If runningOnDevMachine Then
                                If tg.STOPcode Then
                                    System.Diagnostics.Debugger.Break()
                                End If
                            End If

                            ' Group 1 of the row check gates the customer-level mapping. When it
                            ' fails, a tag that the address or contact ranges below do not claim
                            ' is written through the generic field path instead.
                            If templateStructure.RowCRCCheck(1) Then

                                blLogAsMissing = False
                                Select Case kvp.Value.TagID
                                    Case eBitwisevatCustomer.CuName
                                        ' A new account or a blank stored name takes the row value
                                        ' without asking. Renaming an existing account prompts
                                        ' unless the CuName exception has already been waved
                                        ' through.
                                        If blNewCustomer = True Or curcust.Name = "" Then
                                            'adding or blank
                                            curcust.Name = dataVal
                                        Else
                                            If acc.exceptionHandler.isIgnored("CuName") Then
                                                curcust.Name = dataVal
                                            Else
                                                'editing and has a new value
                                                If Trim(curcust.Name) <> Trim(dataVal) Then
                                                    ' The cursor is moved to the name cell and the
                                                    ' status window is hidden while the prompt is open,
                                                    ' so the user can see which cell is meant.
                                                    templateStructure.RowCurrent_MoveToCellbyTagID(eBitwisevatCustomer.CuName)
                                                    windowManager.frmStatusTempHide()
                                                    Dim ew As zsage200exceptionHandler.exceptionQresponse
                                                    ew = acc.exceptionHandler.AskAboutException("Company Name is being changed for account '" & sRowCustomerCode & "' from '" & curcust.Name & " to '" & dataVal & "'", "If this is a new account, you may be overwriting an existing account." & vbNewLine & "Do you want to continue?", "Account Edit Validation")
                                                    windowManager.frmStatusTempShowAgain()
                                                    ' CancelAll abandons the row. ProceedAlways and
                                                    ' ProceedThisImport register CuName so that
                                                    ' isIgnored skips the prompt later. In every
                                                    ' proceeding case the new name is written.
                                                    Select Case ew
                                                        Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                                            GoTo NextRow
                                                        Case zsage200exceptionHandler.exceptionQresponse.Proceed
                                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                                            acc.exceptionHandler.AddAllImport("CuName")
                                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                                            acc.exceptionHandler.AddThisImport("CuName")
                                                    End Select
                                                    curcust.Name = dataVal
                                                Else
                                                    curcust.Name = dataVal    'no change
                                                End If
                                            End If
                                        End If

                                    Case eBitwisevatCustomer.CuCurrency
                                        ' For a new account the currency is set only when the
                                        ' value is not blank and validates. Otherwise msg carries
                                        ' the reason to the error check after this tag.
                                        If blNewCustomer Then
                                            If dataVal <> "" Then
                                                If acc.curDB.currency.validate(dataVal, msg) Then
                                                    curcust.CustomerAccount.Currency = acc.curDB.currency.getObjByISOcode(dataVal)
                                                End If
                                            End If
                                        Else
                                            ' For an existing account the row value is reduced
                                            ' with ExtractCodeIfNeedBe, using a comma separator.
                                            ' It is then compared with the code found from the
                                            ' account's currency id; the change is tried only when
                                            ' the two differ.
                                            If dataVal <> "" And Not checked_bad_currency Then
                                                Dim checkNow As String = acc.curDB.currency.GetCodeByID(curcust.CustomerAccount.Currency.SYSCurrencyID)
                                                Dim dbVal As String = dataVal
                                                Tools.Text.ExtractCodeIfNeedBe(dbVal, ",")
                                                If dbVal <> checkNow Then
                                                    If acc.curDB.currency.validate(dataVal, msg) Then
                                                        'changing currency - just warn and undo.
                                                        Try
                                                            ' Sage may refuse this assignment, and the handler
                                                            ' below offers to put the old currency back.
                                                            curcust.CustomerAccount.Currency = acc.curDB.currency.getObjByISOcode(dataVal)
                                                        Catch ex As Exception
                                                            windowManager.frmStatusTempHide()
                                                            templateStructure.RowCurrent_MoveToCellbyTagID(eBitwisevatCustomer.CuCurrency)
                                                            Dim answer As MsgBoxResult
                                                            answer = MsgBox("You have nominated to change the currency from " & checkNow & " to " & dataVal & " but this cannot be edited on a LIVE account." & vbNewLine & vbNewLine & "Revert back to " & checkNow & "?", MsgBoxStyle.YesNo, ApplicationName)
                                                            If answer = MsgBoxResult.Yes Then
                                                                ' Yes writes the stored code into the cell, sets the
                                                                ' flag and reruns the whole row, which now reads a
                                                                ' matching currency. No abandons the row.
                                                                templateStructure.RowCurrent_SetCellValueByTagID(eBitwisevatCustomer.CuCurrency, checkNow)
                                                                windowManager.frmStatusTempShowAgain()
                                                                checked_bad_currency = True
                                                                Continue Do
                                                            Else
                                                                GoTo NextRow
                                                            End If
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Case eBitwisevatCustomer.CuCreditLimit
                                        ' dataVal is an Object, so this and the other direct
                                        ' assignments are converted at run time and throw if the
                                        ' value cannot be converted to the property's type.
                                        curcust.TradingAccount.CreditLimit = dataVal
                                    Case eBitwisevatCustomer.CuOnHold
                                        curcust.OnHold = dataVal
                                    Case eBitwisevatCustomer.CuAddressLine1
                                        curcust.MainAddress.AddressLine1 = dataVal
                                    Case eBitwisevatCustomer.CuAddressLine2
                                        curcust.MainAddress.AddressLine2 = dataVal
                                    Case eBitwisevatCustomer.CuAddressLine3
                                        curcust.MainAddress.AddressLine3 = dataVal
                                    Case eBitwisevatCustomer.CuAddressLine4
                                        curcust.MainAddress.AddressLine4 = dataVal
                                    Case eBitwisevatCustomer.CuAddressTown
                                        ' Town and county are written only when the company uses
                                        ' segmented addresses; otherwise these columns change
                                        ' nothing here.
                                        If acc.curDB.sysSettings.UseSegmentedAddress Then
                                            curcust.MainAddress.City = dataVal
                                        End If
                                    Case eBitwisevatCustomer.CuAddressCounty
                                        If acc.curDB.sysSettings.UseSegmentedAddress Then
                                            curcust.MainAddress.County = dataVal
                                        End If
                                    Case eBitwisevatCustomer.CuAddressPOSTCODE
                                        curcust.MainAddress.PostCode = dataVal
                                    Case eBitwisevatCustomer.CuAddressCountry
                                        ' The address country is applied only when the value is
                                        ' not blank, the address is segmented, and
                                        ' validateByIdOrName resolves an id or a name to a country
                                        ' code.
                                        If dataVal <> "" Then
                                            If acc.curDB.sysSettings.UseSegmentedAddress Then
                                                Dim countrycode As String = ""
                                                Dim region As String = ""
                                                If acc.curDB.lookup.countryCode.validateByIdOrName(dataVal, msg, countrycode, region) Then
                                                    curcust.MainAddress.CountryCode = acc.curDB.lookup.countryCode.getObjByCode(countrycode)
                                                End If
                                            End If
                                        End If

                                    ' These tags have no customer-level action. blLogAsMissing has
                                    ' already been cleared, so they are not written generically
                                    ' unless a range below claims them.
                                    Case eBitwisevatCustomer.CuTELADD, eBitwisevatCustomer.CuCONTNAME
                                        'contact stuff
                                    Case eBitwisevatCustomer.CuVATCode
                                        If acc.curDB.vat.validate(dataVal, msg) Then
                                            curcust.DefaultTaxCode = acc.curDB.vat.getObjByCode(dataVal)
                                        End If
                                    Case eBitwisevatCustomer.CuFLAGS
                                        ' A blank value clears the priority. Otherwise the value
                                        ' is uppercased and compared as a string: "b" becomes "B"
                                        ' and is kept, while "1" sorts before "A" and only sets
                                        ' msg.
                                        If dataVal = "" Then
                                            curcust.OrderPriority = dataVal
                                        Else
                                            dataVal = UCase(dataVal)
                                            If dataVal < "A" Or dataVal > "Z" Then
                                                msg = "Order Priority should be A-Z"
                                            Else
                                                curcust.OrderPriority = dataVal
                                            End If
                                        End If
                                    ' The nominal parts are only collected here, because they must
                                    ' be validated as one combination after the loop.
                                    Case eBitwisevatCustomer.CuNOMCode
                                        dataval_customerCodeCountry = dataVal
                                    Case eBitwisevatCustomer.CuCCDeptCode
                                        dataval_customerCodeVat = dataVal
                                    Case eBitwisevatCustomer.CuREG
                                        dataval_CustomerRegion = dataVal
                                    Case eBitwisevatCustomer.CuSageCUSTTYPE
                                        ' Numeric codes go through ConvertStringToDouble and then
                                        ' CInt, which rounds halves to even. For example, "2"
                                        ' gives 2 and "2.5" also gives 2.
                                        curcust.TradingAccount.TradingAccountType = CInt(ConvertStringToDouble(dataVal))
                                    Case eBitwisevatCustomer.CuPaymentDueFrom
                                        curcust.PaymentTermsBasis = CInt(ConvertStringToDouble(dataVal))
                                    Case eBitwisevatCustomer.CuSageCUSTREFSMX
                                        ' The bureau, credit position and finance charge lookups
                                        ' act only on non-blank values that validate by name, so a
                                        ' blank cell leaves the stored value as it is.
                                        If dataVal <> "" Then
                                            If acc.curDB.custsuppLookup.bureau.validate(dataVal, msg) Then
                                                curcust.CustomerCreditInfo.SYSCreditBureau = acc.curDB.custsuppLookup.bureau.getObjByName(dataVal)
                                            End If
                                        End If
                                    Case eBitwisevatCustomer.CuSageCUSTREFSMZ
                                        If dataVal <> "" Then
                                            If acc.curDB.custsuppLookup.creditPositions.validate(dataVal, msg) Then
                                                curcust.CustomerCreditInfo.SYSCreditPosition = acc.curDB.custsuppLookup.creditPositions.getObjByName(dataVal)
                                            End If
                                        End If

                                    Case eBitwisevatCustomer.CuSageCUSTREFSNT
                                        If dataVal <> "" Then
                                            If acc.curDB.custsuppLookup.financeCharges.validate(dataVal, msg) Then
                                                curcust.SLFinanceChargeID = acc.curDB.custsuppLookup.financeCharges.GetIDByName(dataVal)
                                            End If
                                        End If

                                    Case eBitwisevatCustomer.CuSageCUSTREFSNP
                                        ' An existing memo note is rewritten only when the text
                                        ' differs. With no note yet, a blank value creates none.
                                        If Not IsNothing(curcust.CustomerCreditInfo.TraderCreditMemoNote) Then
                                            If curcust.CustomerCreditInfo.TraderCreditMemoNote.Note <> dataVal Then
                                                curcust.CustomerCreditInfo.SetCustomerCreditMemoNote(dataVal, "PostTrans")
                                            End If
                                        Else
                                            If dataVal <> "" Then
                                                curcust.CustomerCreditInfo.SetCustomerCreditMemoNote(dataVal, "PostTrans")
                                            End If
                                        End If
                                    Case eBitwisevatCustomer.CuNOMAccountRevenue
                                        dataval_NOMAccountRevenue = dataVal
                                    Case eBitwisevatCustomer.CuNOMAccountVAT
                                        dataval_NOMAccountVAT = dataVal
                                    Case eBitwisevatCustomer.CuNOMPreviousYrAcc
                                        dataval_NOMPreviousYrAcc = dataVal
                                    Case eBitwisevatCustomer.CuSTDPriceBand
                                        If dataVal = "" Then
                                            ' A blank price band sets the standard band, while a
                                            ' blank discount group or order value discount below
                                            ' sets the key to 0.
                                            curcust.CustomerAccount.PriceBandID = acc.curDB.priceBook.lookup.priceBands.GetStandardPriceDbKey
                                        Else
                                            If acc.curDB.priceBook.lookup.priceBands.validate(dataVal, msg) Then
                                                curcust.CustomerAccount.PriceBandID = acc.curDB.priceBook.lookup.priceBands.GetIDByPriceBandName(dataVal)
                                            End If
                                        End If
                                    Case eBitwisevatCustomer.CuSTDDiscountGroup
                                        If dataVal = "" Then
                                            curcust.CustomerAccount.CustomerDiscountGroupDbKey = 0
                                        Else
                                            If acc.curDB.priceBook.lookup.groupDiscount.validate(dataVal, msg, False) Then
                                                curcust.CustomerAccount.CustomerDiscountGroupDbKey = acc.curDB.priceBook.lookup.groupDiscount.GetIDByName(dataVal)
                                            End If
                                        End If
                                    Case eBitwisevatCustomer.CuSTDOrderValueDiscount
                                        If dataVal = "" Then
                                            curcust.CustomerAccount.OrderValueDiscountDbKey = 0
                                        Else
                                            If acc.curDB.priceBook.lookup.orderValueDiscounts.validate(dataVal, msg, False) Then
                                                curcust.CustomerAccount.OrderValueDiscountDbKey = acc.curDB.priceBook.lookup.orderValueDiscounts.GetIDByName(dataVal)
                                            End If
                                        End If

                                    Case eBitwisevatCustomer.CuHeadOffice
                                        curcust.OfficeType = CInt(ConvertStringToDouble(dataVal))
                                    Case eBitwisevatCustomer.CuMakeHeadOfficeAccount
                                        If dataVal <> "" Then
                                            ' The head office account must validate as an existing
                                            ' customer code, and it is stored by its id.
                                            If acc.curDB.customer.validate(dataVal, msg) Then
                                                curcust.AssociatedHeadOfficeAccount = acc.curDB.customer.getIDByCode(dataVal)
                                            End If
                                        End If

                                    Case eBitwisevatCustomer.CuTELCODE, eBitwisevatCustomer.CuTELNO, eBitwisevatCustomer.CuFAXCODE, eBitwisevatCustomer.CuFAXNO
                                        'tel
                                    Case eBitwisevatCustomer.CuCountryCode
                                        Dim countrycode As String = ""
                                        Dim region As String = ""
                                        ' The account country code, unlike the address country, is
                                        ' not skipped for blank values or unsegmented addresses;
                                        ' it is set only when the lookup validates.
                                        If acc.curDB.lookup.countryCode.validateByIdOrName(dataVal, msg, countrycode, region) Then
                                            curcust.CountryCode = acc.curDB.lookup.countryCode.getObjByCode(countrycode)
                                        End If
                                    Case eBitwisevatCustomer.CuAccountStatus
                                        ' The value is used as a Boolean: true puts the trading
                                        ' account on hold, and false makes it active.
                                        If dataVal Then
                                            curcust.TradingAccount.AccountStatus = Sage.Accounting.EnumAccountStatus.AccountStatusOnHold
                                        Else
                                            curcust.TradingAccount.AccountStatus = Sage.Accounting.EnumAccountStatus.AccountStatusActive
                                        End If

                                    Case eBitwisevatCustomer.CuContMobileCCode
                                        curcust.MainTelephoneCountryCode = dataVal
                                    Case eBitwisevatCustomer.CuContMobileAreaCode
                                        curcust.MainTelephoneAreaCode = dataVal
                                    Case eBitwisevatCustomer.CuContMobileSubsNo
                                        curcust.MainTelephoneSubscriberNumber = dataVal
                                    Case eBitwisevatCustomer.CuContFAXCCode
                                        curcust.MainFaxCountryCode = dataVal
                                    Case eBitwisevatCustomer.CuContFAXAreaCode
                                        curcust.MainFaxAreaCode = dataVal
                                    Case eBitwisevatCustomer.CuContFAXSubsNo
                                        curcust.MainFaxSubscriberNumber = dataVal

                                    Case eBitwisevatCustomer.CuWEBSITE
                                        ' A website that fails the address check prompts the user
                                        ' the same way as a name change, with CuWeb as the key. In
                                        ' every proceeding case the value is still written.
                                        If acc.exceptionHandler.isIgnored("CuWeb") Then
                                            curcust.MainWebSite = dataVal
                                        Else
                                            If Not Tools.Internet.IsValidWebAddress(dataVal, True) Then
                                                templateStructure.RowCurrent_MoveToCellbyTagID(eBitwisevatCustomer.CuWEBSITE)
                                                windowManager.frmStatusTempHide()
                                                Dim ew As zsage200exceptionHandler.exceptionQresponse
                                                ew = acc.exceptionHandler.AskAboutException("Invalid Web Address '" & dataVal & "'" & vbNewLine & "Do you want to continue?", "Account Edit Validation", True, False)
                                                windowManager.frmStatusTempShowAgain()
                                                Select Case ew
                                                    Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                                        GoTo NextRow
                                                    Case zsage200exceptionHandler.exceptionQresponse.Proceed
                                                    Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                                        acc.exceptionHandler.AddAllImport("CuWeb")
                                                    Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                                        acc.exceptionHandler.AddThisImport("CuWeb")
                                                End Select
                                                curcust.MainWebSite = dataVal
                                            Else
                                                curcust.MainWebSite = dataVal
                                            End If
                                        End If

                                End Select
                            Else
                                blLogAsMissing = True
                            End If


                            ' Routing by tag id: ids 16 to 23 go to the address helper when group
                            ' 2 passes, and ids 25 to 94 go to the contact helper when group 3
                            ' passes. The strict bounds leave ids 15 and 24 to the customer
                            ' mapping only.
                            If (kvp.Value.TagID > 15 And kvp.Value.TagID < 24) Then
                                If templateStructure.RowCRCCheck(2) Then
                                    address.ImportSetFieldValues(kvp.Value.TagID, dataVal, msg)
                                    blLogAsMissing = False
                                End If
                            End If

                            If (kvp.Value.TagID > 24 And kvp.Value.TagID < 95) Then
                                If templateStructure.RowCRCCheck(3) Then
                                    contact.ImportSetFieldValues(kvp.Value.TagID, dataVal, msg)
                                    blLogAsMissing = False
                                End If
                            End If
                        Else

                            ' Tags not handled by hand prepare their error message. Those linked
                            ' to a lookup (ConID above 0) must validate or the row is abandoned,
                            ' and then they are written generically.
                            setAutoImportErrorMessage(kvp.Value)
                            Dim tagID_moved_this_to_tagctrlcellvalue As Long = kvp.Value.TagID
                            If tg.ConID > 0 Then
                                If accLookup.validate(kvp.Value) = False Then
                                    GoTo NextRow
                                End If
                            End If

                            blLogAsMissing = True
                        End If


                        ' The generic path writes the value into the customer field named by the
                        ' tag's SQL name and adds one to error_count.
                        If blLogAsMissing Then
                            LastErrorPosition2 = "Setting PostTrans tag '" & tg.PostransName & "' which is defined as Sage 200 fieldname '" & tg.SQLName & "' = " & dataVal
                            curcust.Fields.Item(tg.SQLName).Value = dataVal
                            error_count += 1
                        End If

                        ' msg is filled by the validators above and checked after every tag. A
                        ' True answer abandons the row before anything is saved.
                        If templateStructure.extractStopOnAndReportAnyErrors(msg, tg.TagID) Then GoTo NextRow


                    End If
                Else
                    'no column number - so use default value.
                    If blNewCustomer Then
                        If tg.DefaultValue <> "" Then
                            setLastPos(ProcName & " : Set default value " & sCustomerCodeDisp & " " & tg.PostransName & " = " & tg.DefaultValue, "X")
                            curcust.Fields.Item(tg.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(kvp.Value)
                        End If
                    End If
                    Select Case kvp.Value.TagID
                        ' Terms agreed is forced to True whenever the Sage default is on, for
                        ' existing accounts as well as new ones.
                        Case eBitwisevatCustomer.CuTERMSAGREED
                            If acc.curDB.customer.defaults.SLDefaultTermsAgreed Then
                                curcust.Fields.Item(tg.SQLName).Value = True
                            End If
                    End Select
                End If


                tg = Nothing
            Next

            If templateStructure.RowCRCCheck(1) Then
                setLastPos(ProcName & " : Set GL", "X")
                Dim GL As Long = 0

                ' The nominal is set only when its first part is given. validateWithCcDep checks
                ' all three parts together, and a failure is reported under CuNOMCode and always
                ' abandons the row.
                If dataval_customerCodeCountry <> "" Then
                    If acc.curDB.GL.validateWithCcDep(dataval_customerCodeCountry, dataval_customerCodeVat, dataval_CustomerRegion, GL, msg) = False Then
                        templateStructure.extractStopOnAndReportAnyErrors(msg & "  In tag CuDefaultNominal", eBitwisevatCustomer.CuNOMCode)
                        GoTo NextRow
                    Else
                        curcust.DefaultNominalCode = acc.curDB.GL.getObjNominalSpec(dataval_customerCodeCountry, dataval_customerCodeVat, dataval_CustomerRegion)
                    End If
                End If
            End If

            templateStructure.RowImportEndProcess()

            setLastPos(ProcName & " : End of process", "X")

            ' This text names the action and the account for HandleException to use when a Sage
            ' exception occurs.
            Dim exceptionOnSpecific As Object
            If blNewCustomer Then
                exceptionOnSpecific = "Add Customer " & sCustomerCodeDisp
            Else
                exceptionOnSpecific = "Update Customer " & sCustomerCodeDisp
            End If


            ' A retry loop: Continue Do repeats the save after HandleException deals with an
            ' exception, and Exit Do ends it otherwise.
            Do

                Try

                    ' Update is called only when group 1 of the row changed, but ImportRow still
                    ' becomes True, so changes only to address or contact still go ahead.
                    If templateStructure.RowCRCCheck(1) Then

                        curcust.Update()

                        ' Writes the reference Sage generated back into the code cell of an X row.
                        If bln_RefIsX_Make_One Then
                            templateStructure.RowCurrent_SetCellValueByTagID(eBitwisevatCustomer.CuCode, curcust.Reference)
                        End If


                    End If

                    ImportRow = True

                    If templateStructure.RowCRCCheck(1) Then

                        ' Document layouts are set after Update using the values collected in the
                        ' tag loop. An exception here leaves ImportRow True because it was already
                        ' set.
                        acc.curDB.lookup.docLayout.setCustomerLayoutDoc(curcust.DocumentTypes, dataval_NOMPreviousYrAcc, dataval_NOMAccountVAT, "", "", "", dataval_NOMAccountRevenue, msg)


                    End If

                Catch ex As SageAccountingException
                    Dim blCancelImport As Boolean = False
                    ' A True from HandleException retries the save. A cancel abandons the row. Any
                    ' other result ends the loop, with ImportRow still False if Update was what
                    ' threw.
                    If acc.exceptionHandler.HandleException(curcust, sExceptionObj, exceptionOnSpecific, ex, msg, blCancelImport) Then
                        Continue Do
                    End If
                    If blCancelImport Then
                        ImportRow = False
                        GoTo NextRow
                    End If
                Catch ex As Exception
                    ' A non-Sage exception leaves only this message, which is reported through
                    ' LineEnd.
                    msg = "The " & TableName & " could not be written. " & ex.Message
                End Try
                Exit Do
            Loop

            ' Address and contact are processed only after a successful save; a failed save goes
            ' straight to LineEnd.
            If Not ImportRow Then GoTo NextRow

            Dim blAbortRow As Boolean = False

            ' A new customer always gets its main address processed, and an existing one only when
            ' group 2 changed. A helper that sets blAbortRow fails the row.
            If templateStructure.RowCRCCheck(2) Or blNewCustomer Then
                address.SLImportProcessCustomerMainAddress(sRowCustomerCode, curcust, msg, blAbortRow)
                If blAbortRow Then
                    ImportRow = False
                    GoTo NextRow
                End If
            End If


            If templateStructure.RowCRCCheck(3) Or blNewCustomer Then

                ' The contact helper is given the customer's default contact key, which is read
                ' after the save, and follows the same new-or-changed rule as the address.
                contact.SLImportProcessCustomer(sRowCustomerCode,
                                                 curcust.DefaultContact.SLCustomerContactDbKey,
                                             curcust, msg, blAbortRow,
                                             LastRowEOFChanged,
                                             False, False)

                If blAbortRow Then
                    ImportRow = False
                    GoTo NextRow
                End If
            End If

' Every path through the row ends here, including cancels, skips and deletions.
NextRow:

            ' LineEnd receives whatever message is left and whether the account was new.
            LineEnd(msg, blNewCustomer)

            ' Leaves the single-pass loop. The row body only runs again through a Continue Do from
            ' the currency revert.
            Exit Do
        Loop

    End Function
End Class
