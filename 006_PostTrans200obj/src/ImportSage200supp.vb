''' <summary>
''' Imports supplier (purchase ledger) records from the template's rows into the current Sage 200
''' company. Import shows a summary of the defaults that new records will receive and starts
''' Import_Static_TopLevel only after the user confirms. ImportRow finds or creates one supplier by
''' its code, or handles a deletion row. It then walks every tag definition, copying cell values or
''' defaults onto the supplier, and sets the default nominal from three collected parts. After
''' saving, it passes address and contact data to the contact and address helper fields, which are
''' shared by all rows and reset at the start of each row.
''' </summary>
Public Class ImportSage200supp
    Inherits ImportCommon
    ''' <summary>
    ''' Contact helper reused for every row. ImportRow clears its cache first, feeds it tags 25 to
    ''' 94, and after the supplier is saved calls it with the supplier's default contact key.
    ''' </summary>
    Private contact As New SageLine200CustSuppContact
    ''' <summary>
    ''' Address helper reused for every row. It receives tags 16 to 23 during the tag loop and
    ''' writes the main address once the supplier has been saved.
    ''' </summary>
    Private address As New SageLine200custSuppAddress


    Private Property PriCode As Boolean


    ''' <summary>
    ''' Builds an HTML summary of the company being imported into and of the supplier defaults that
    ''' new records inherit. It runs the import only when the summary form returns "OK".
    ''' </summary>
    Public Sub Import()
        importType = zSage200importType.Sage200cust
        Dim Title As String = "Import Supplier Records"
        Dim Msg As String = ""
        Dim curCode As String = ""

        Msg = Msg & "Importing into:<b>" & Globals.acc.CurrentOLECode & " " & Globals.acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        Msg &= "Unless specified, created records will have the following defaults:</br>"
        Msg &= "_<b>Company:</b></br>"
        Msg &= "__Currency:<b>" & Globals.acc.curDB.sysSettings.baseCurrencyCode & ", " & Globals.acc.curDB.currency.GetName(Globals.acc.curDB.sysSettings.baseCurrencyCode) & "</b></br>"

        Msg &= "_<b>Trading:</b></br>"
        ' An empty default country code is shown as a warning, because looking up its name would
        ' have nothing to resolve.
        If Globals.acc.curDB.sysSettings.DefaultCountryCode = "" Then
            Msg &= "__Country Code:<b>NOT SET IN SAGE</b></br>"
        Else
            Msg &= "__Country Code:<b>" & Globals.acc.curDB.sysSettings.DefaultCountryCode & ", " & Globals.acc.curDB.lookup.countryCode.GetName(Globals.acc.curDB.sysSettings.DefaultCountryCode, False) & "</b></br>"
        End If

        Msg &= "__VAT Code:<b>" & acc.curDB.supplier.defaults.PLDefaultTaxCode & ", " & acc.curDB.vat.GetName(acc.curDB.supplier.defaults.PLDefaultTaxCode) & "</b></br>"
        Msg &= "__Keep Transactions for:<b>" & acc.curDB.supplier.defaults.PLCalMonthsToKeep & "</b> months</br>"

        ' The cost-of-sales control account is read into curCode first so that an empty result can
        ' be flagged as not set.
        curCode = Globals.acc.curDB.gl.lookup.controlCode.GetControlAccount_CostOfSales()
        If curCode = "" Then
            Msg &= "__Default Nominal:<b>**** NOT SET IN SAGE ****</b></br>"
        Else
            Msg &= "__Default Nominal:<b>" & curCode & "</b></br>"
        End If
        Msg &= "__Default Nominal:<b>" & acc.curDB.gl.lookup.controlCode.GetControlAccount_CostOfSales & "</b></br>"

        Msg &= "_<b>Payment:</b></br>"
        Msg &= "__Settlement Discount:<b>" & acc.curDB.supplier.defaults.PLEarlySettlementDiscountPercent & "%</b> if paid within:<b>" & acc.curDB.supplier.defaults.PLEarlySettlementDiscountDays & "</b> days</br>"
        Msg &= "__Payment Terms:<b>" & acc.curDB.supplier.defaults.PLEarlySettlementDiscountDays & "</b> days from:<b>" & acc.curDB.supplier.defaults.PLDefaultPaymentTermsBasiss & "</b></br>"
        Msg &= "_<b>Credit:</b></br>"
        Msg &= "__Terms Agreed:<b>" & acc.curDB.supplier.defaults.PLDefaultTermsAgreed & "</b></br>"

        If acc.curDB.supplier.defaults.PLAutoGenerateAccountReference Then
            Msg &= "_<b>Other:</b></br>"
            Msg &= "__Next Account Number:<b>" & Format(acc.curDB.supplier.defaults.PLNextAccountNumber + 1, "00000000") & "</b></br>"
        End If
        Msg &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe()
        Msg &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"

        ' Underscores act as indent markers, and each one becomes five non-breaking spaces, so
        ' "__" indents by ten. Any underscore inside the inserted values is replaced in the same
        ' way.
        Msg = Msg.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        Dim SDisp As New zWindowManager.SummaryDisplayOptionsClass
        SDisp.HideCancelALLBut = True

        ' Only an "OK" result starts the import, so closing or cancelling the summary imports
        ' nothing.
        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, Title, Msg, SDisp) = "OK" Then
            Import_Static_TopLevel()
        End If

    End Sub
    ''' <summary>
    ''' Returns False if any helper rejects the template. The contact's role headings and the
    ''' address tags are checked only after the contact tag check passes. Both of those later checks
    ''' run even when the first of them fails.
    ''' </summary>
    Public Function validateTags() As Boolean
        validateTags = True
        If contact.validateTagsCustomer <> True Then
            validateTags = False
        End If

        If validateTags Then
            If contact.Role_readRoleColumnHeadings() <> True Then
                validateTags = False
            End If
            If address.validateTags <> True Then
                validateTags = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Imports one template row. It returns True once the supplier has been saved, or once a
    ''' deletion has been handled after the warning was accepted. Early exits on cancellation,
    ''' failed lookup validation, ignored save errors or helper errors leave the result False. Error
    ''' jumps to LineEnd still report through LineEnd.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean
        Dim nl2 As Long = 0
        Dim NewAccount As Boolean
        Dim Msg As String = ""

        ImportRow = False
        NewAccount = False
        Dim AutoGenerate As Boolean = False
        Dim RowAcNo As String = ""
        ' Set after a rejected currency change has been reverted, so that the retried row skips
        ' the currency comparison instead of failing and asking again in a loop.
        Dim dimensionFailed_RetryHasChangedCurrency As Boolean = False
' Retry restarts the whole row: the helper caches are cleared, and the supplier is looked up
' again, so no field set before the currency failure survives.
Retry:
        contact.ResetAllCache(False)
        address.ResetAllCache()

        ' Tag 8 holds the supplier code. A code longer than the tag's TextLength is reported, and
        ' the row is abandoned only when extractStopOnAndReportAnyErrors returns True. Otherwise
        ' processing continues with the long code.
        Dim t As zTag = templateStructure.tagDefinitions.GetTagByID(8)
        RowAcNo = templateStructure.TagRowImportGetString(t, True, False)
        If Len(RowAcNo) > t.TextLength Then
            Msg = "Supplier code cannot not be longer than " & t.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(Msg, t.TagID) Then
                GoTo LineEnd
            End If
        End If

        Dim RowCompany As String = RowAcNo
        setLastPos(ProcName & ":Find record " & RowCompany, "")


        windowManager.frmStatusUpdate("", "Importing supplier:" & RowAcNo)
        ' A fresh Suppliers collection is indexed by reference. The code treats a Nothing result
        ' as "not found" and creates a new supplier further down.
        Dim CustObj As Sage.Accounting.PurchaseLedger.Suppliers = Sage.Accounting.PurchaseLedger.SuppliersFactory.Factory.CreateNew
        Dim cust As Sage.Accounting.PurchaseLedger.Supplier = Nothing

        Dim deleteAutoGeneratedAccount As Boolean = False
        If acc.curDB.supplier.defaults.PLAutoGenerateAccountReference Then
            If UCase(RowAcNo) <> "X" Then
                cust = CustObj(RowAcNo)
            Else
                deleteAutoGeneratedAccount = True
            End If
        Else
            cust = CustObj(RowAcNo)
        End If

        ' Deletion rows never reach the update path, because the function always exits here.
        ' ImportRow becomes True only when warnAboutDeletion accepts. A missing supplier counts as
        ' an error and writes DELETE_CANNOT_FIND to extract tag 1.
        If templateStructure.RowGetShouldDelete Then
            setLastPos(ProcName & ":Delete record " & RowCompany, "")
            If templateStructure.warnAboutDeletion(0) Then
                If Not IsNothing(cust) Then
                    ' Exceptions raised during deletion are only written to debug output, and the
                    ' row is still treated as handled.
                    Try
                        If notImplemented("Supplier deletion is not impletmented because it crashes.") Then
                            If Delete_Record(cust, Msg) Then
                                deleteRow.deletedRow(0, 0)
                                Count_Delete += 1
                            Else
                                Count_Error += 1
                                templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & Msg, True)
                            End If
                        End If
                    Catch ex As Exception
                        Debug.WriteLine(ex.Message)
                    End Try
                Else
                    Count_Error += 1
                    templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
                End If
                ImportRow = True
            End If
            Exit Function
        End If
        ' An existing supplier is updated in place. Otherwise a new one is created and NewAccount
        ' switches the loop into default-filling mode.
        If Not IsNothing(cust) Then
        Else
            setLastPos(ProcName & " : Create new Supplier ", "Try creating a Supplier manually with code ZZZZZ01, import then delete it,OR reboot Excel.   All very ODD!")
            NewAccount = True
            ' IBAN values longer than 34 characters are rejected.
            cust = Sage.Accounting.PurchaseLedger.SupplierFactory.Factory.CreateNew()
            If Not acc.curDB.supplier.defaults.PLAutoGenerateAccountReference Then
                cust.Reference = RowAcNo
            End If
        End If
        Dim exHandlerRef As String = "Sage.Accounting.PurchaseLedger.Supplier"
        Dim bnYearPeriod As String = ""
        Dim NominalCode As String = ""
        Dim NminalDeptCode As String = ""
        Dim NominalProjectCode As String = ""
        Dim row_dueBalance As String = ""
        Dim row_overDueBalance As String = ""

        ' Registers the supplier under exHandlerRef, the same key that HandleException receives
        ' when the save fails.
        acc.exceptionHandler.AddAllowables(cust, exHandlerRef)
        'Basic Supplier Details

        setLastPos(ProcName & " : Initialisation Do Tags ", "")
        ' Tags mapped to a column (ExcelColumnNo greater than 0) are read from the row. Unmapped
        ' tags only supply defaults, and only for new accounts.
        For Each tagKVP As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim t1 As zTag = tagKVP.Value

            If runningOnDevMachine Then
                If t1.STOPcode Then
                    Stop
                End If
            End If
            Dim val1 As Object = Nothing


            If tagKVP.Value.ExcelColumnNo > 0 Then
                ' Read-only tags are never written back, so they jump straight to NextTag.
                If t1.ReadOnlyValue Then
                    GoTo NextTag
                End If

                setLastPos(ProcName & ":Get value record " & RowCompany, "")
                val1 = templateStructure.TagRowImportGet(tagKVP.Value, NewAccount, False, True, False, True)
                Dim lProcessManually As Boolean = False
                ' Manually processed tags are routed by TagID. Other tags are written directly to
                ' the Sage field named by SQLName after an optional lookup validation.
                If t1.ProcessManuallyImport Then
                    setLastPos(ProcName & ":Get value record " & RowCompany & " " & t1.PostransName & " = " & t1.SQLName, "X")
                    If runningOnDevMachine Then
                        If t1.STOPcode Then
                            Stop
                        End If
                    End If

                    ' RowCRCCheck(1) gates the supplier's own fields, (2) the address tags and (3)
                    ' the contact tags. The same checks later decide whether the supplier is saved
                    ' and whether the address and contact helpers run.
                    If templateStructure.RowCRCCheck(1) Then
                        lProcessManually = False
                        Select Case tagKVP.Value.TagID
                            Case 9
                                ' The name is written silently for new accounts, for blank names,
                                ' or when name changes are already ignored. Otherwise a change in
                                ' the trimmed name asks the user first. Every proceed answer falls
                                ' through to the assignment, and CancelAll exits with False.
                                If NewAccount Or cust.Name = "" Then
                                    cust.Name = val1
                                Else
                                    If acc.exceptionHandler.isIgnored("SuName") Then
                                        cust.Name = val1
                                    Else
                                        If Trim(cust.Name) <> Trim(val1) Then
                                            templateStructure.RowCurrent_MoveToCellbyTagID(9)
                                            windowManager.frmStatusTempHide()
                                            ' The status window is hidden while the question is
                                            ' shown and restored afterwards, so the dialog is not
                                            ' obscured.
                                            Dim Response As zsage200exceptionHandler.exceptionQresponse = acc.exceptionHandler.AskAboutException("Company Name is being changed for account '" & RowAcNo & "' from '" & cust.Name & " to '" & val1 & "'", "If this is a new account, you may be existing an existing account." & vbCrLf & "Do you want to continue?",
                                                                            "Account Edit Validation", True)
                                            windowManager.frmStatusTempShowAgain()

                                            Select Case Response
                                                Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                                    Exit Function
                                                Case zsage200exceptionHandler.exceptionQresponse.Proceed

                                                ' ProceedAlways and ProceedThisImport register
                                                ' "SuName" as ignored, so later rows take the silent
                                                ' branch above.
                                                Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                                    acc.exceptionHandler.AddAllImport("SuName")
                                                Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                                    acc.exceptionHandler.AddThisImport("SuName")
                                            End Select
                                        End If
                                        cust.Name = val1
                                    End If
                                End If
                            Case 11
                                'NOTE currency is set once per account based on it's default currency 
                                If NewAccount Then
                                    If val1 <> "" Then
                                        If acc.curDB.currency.validate(val1, Msg) Then
                                            cust.SupplierAccount.Currency = acc.curDB.currency.getObjByISOcode(val1)
                                        End If
                                    End If
                                Else
                                    ' For an existing account, val1 is passed through
                                    ' ExtractCodeIfNeedBe with a comma before it is compared with
                                    ' the current currency code, and the currency is changed only
                                    ' when the two differ.
                                    If val1 <> "" And Not dimensionFailed_RetryHasChangedCurrency Then
                                        Dim curCode As String = acc.curDB.currency.GetCodeByID(cust.SupplierAccount.Currency.SYSCurrencyID)
                                        Dim newCurCode As String = val1
                                        Globals.Tools.Text.ExtractCodeIfNeedBe(newCurCode, ",")
                                        If newCurCode <> curCode Then
                                            If acc.curDB.currency.validate(val1, Msg) Then
                                                ' Sage can refuse a currency change on a live
                                                ' account. If the user agrees to revert, the cell is
                                                ' rewritten to the old code, the guard flag is set
                                                ' and the row restarts at Retry. Answering No exits
                                                ' with False.
                                                Try
                                                    cust.SupplierAccount.Currency = acc.curDB.currency.getObjByISOcode(val1)
                                                Catch ex As Exception
                                                    windowManager.frmStatusTempHide()
                                                    templateStructure.RowCurrent_MoveToCellbyTagID(11)
                                                    Dim rep As MsgBoxResult = MsgBox("You have nominated to change the currency from " & curCode & " to " & val1 & " but this cannot be edited on a LIVE account." & vbNewLine & vbNewLine & "Revert back to " & curCode & "?", MsgBoxStyle.YesNo, ApplicationName)
                                                    If rep <> MsgBoxResult.Yes Then
                                                        Exit Function
                                                    End If
                                                    templateStructure.RowCurrent_SetCellValueByTagID(11, curCode)
                                                    windowManager.frmStatusTempShowAgain()
                                                    dimensionFailed_RetryHasChangedCurrency = True
                                                    GoTo Retry
                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                            Case 12
                                ' These fields are assigned directly from val1 and rely on Visual
                                ' Basic's implicit conversion to the property type.
                                cust.TradingAccount.CreditLimit = val1
                            Case 16
                                cust.MainAddress.AddressLine1 = val1
                            Case 17
                                cust.MainAddress.AddressLine2 = val1
                            Case 18
                                cust.MainAddress.AddressLine3 = val1
                            Case 19
                                cust.MainAddress.AddressLine4 = val1
                            Case 20
                                ' City and County are ignored when the company does not use
                                ' segmented addresses. No message is raised for this.
                                If acc.curDB.sysSettings.UseSegmentedAddress Then
                                    cust.MainAddress.City = val1
                                End If
                            Case 21
                                If acc.curDB.sysSettings.UseSegmentedAddress Then
                                    cust.MainAddress.County = val1
                                End If
                            Case 22
                                cust.MainAddress.PostCode = val1
                            Case 23
                                If val1 <> "" Then
                                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                                        Dim countryCodeInput As String = ""
                                        Dim rowCountryCode As String = ""
                                        ' The country can be given as an ID or a name.
                                        ' countryCodeInput receives the resolved code that is used
                                        ' for the object lookup.
                                        If acc.curDB.lookup.countryCode.validateByIdOrName(val1, Msg, countryCodeInput, rowCountryCode) Then
                                            cust.MainAddress.CountryCode = acc.curDB.lookup.countryCode.getObjByCode(countryCodeInput)
                                        End If
                                    End If
                                End If
                            Case 97
                                If acc.curDB.vat.validate(val1, Msg) Then
                                    cust.DefaultTaxCode = acc.curDB.vat.getObjByCode(val1)
                                End If
                            Case 101
                                ' An empty value clears the priority. Otherwise the value is
                                ' uppercased and compared as a string, so "b" is stored as "B"
                                ' while "1" sorts before "A" and produces a message.
                                If val1 = "" Then
                                    cust.OrderPriority = val1
                                Else
                                    val1 = UCase(val1)
                                    If val1 < "A" Or val1 > "Z" Then
                                        Msg = "Order Priority should be A-Z"
                                    Else
                                        cust.OrderPriority = val1
                                    End If
                                End If
                            ' The nominal code, department and project are only collected here.
                            ' They are validated together after the loop because all three are
                            ' needed.
                            Case 103
                                NominalCode = val1
                            Case 104
                                NminalDeptCode = val1
                            Case 105
                                NominalProjectCode = val1
                            Case 128
                                ' The text is converted to a number and assigned to the
                                ' enumeration property by implicit conversion.
                                cust.TradingAccount.TradingAccountType = ConvertStringToDouble(val1)
                            Case 132
                                cust.PaymentTermsBasis = ConvertStringToDouble(val1)
                            Case 133
                                'NOTE:Supplier Payment group
                                If val1 <> "" Then
                                    If acc.curDB.custsuppLookup.payGroup.validate(val1, Msg, False) Then
                                        cust.SupplierPaymentGroup.PaymentGroup = acc.curDB.custsuppLookup.payGroup.getObjByName(val1)
                                    End If
                                End If

                            Case 135
                                If val1 <> "" Then
                                    ' The factor house link is saved by its own Update call,
                                    ' immediately and separately from the supplier's later Update.
                                    If acc.curDB.custsuppLookup.factorHouse.validate(val1, Msg) Then
                                        cust.SupplierFactorHouse.FactorHouse = acc.curDB.custsuppLookup.factorHouse.getObjByName(val1)
                                        cust.SupplierFactorHouse.PLSupplierAccountDbKey = cust.PLSupplierAccount
                                        cust.SupplierFactorHouse.Update()
                                    End If
                                End If
                            Case 144
                                If val1 <> "" Then
                                    If acc.curDB.custsuppLookup.bureau.validate(val1, Msg) Then
                                        ' Credit bureau and credit position are stored as database
                                        ' keys resolved from the names entered.
                                        cust.SupplierCreditInfo.SYSCreditBureauDbKey = acc.curDB.custsuppLookup.bureau.GetIDByName(val1)
                                    End If
                                End If
                            Case 145
                                If val1 <> "" Then
                                    If acc.curDB.custsuppLookup.creditPositions.validate(val1, Msg) Then
                                        cust.SupplierCreditInfo.SYSCreditPositionDbKey = acc.curDB.custsuppLookup.creditPositions.GetIDByName(val1)
                                    End If
                                End If
                            Case 147
                                'NOTE Credit memo note
                                If Not IsNothing(cust.SupplierCreditInfo.TraderCreditMemoNote) Then
                                    Dim st As String = cust.SupplierCreditInfo.TraderCreditMemoNote.Note
                                    If st <> val1 Then
                                        cust.SupplierCreditInfo.SetSupplierCreditMemoNote(val1, "PostTrans")
                                    End If
                                Else
                                    If val1 <> "" Then
                                        cust.SupplierCreditInfo.SetSupplierCreditMemoNote(val1, "PostTrans")
                                    End If
                                End If
                            Case 149
                                If val1 <> "" Then
                                    ' The sort code must be numeric and exactly six characters
                                    ' long. For example "123456" is stored, while "12345" sets the
                                    ' length message, which is reported after the select.
                                    If Globals.Tools.Text.isANumber(val1) Then
                                        If Len(val1) <> 6 Then
                                            Msg = "Account Sort code must 6 number long"
                                        Else
                                            cust.PrimaryBank.BankSortCode = val1
                                        End If
                                    Else
                                        Msg = "Account Sort code must be a number"
                                    End If
                                End If
                            Case 150
                                If val1 <> "" Then
                                    If Globals.Tools.Text.isANumber(val1) Then
                                        ' The account number follows the same rule with eight
                                        ' characters, so "1234567" is rejected and "12345678" is
                                        ' stored.
                                        If Len(val1) <> 8 Then
                                            Msg = "Account code must 8 number long"
                                        Else
                                            cust.PrimaryBank.BankAccountReference = val1
                                        End If
                                    Else
                                        Msg = "Account code must be a number"
                                    End If
                                End If
                            Case 151
                                cust.PrimaryBank.BankAccountName = val1
                            Case 152
                                cust.PrimaryBank.PaymentReference = val1
                            Case 154
                                If val1 <> "" Then
                                    If Len(val1) > 34 Then
                                        Msg = "IBAN Number cannot be longer than 34 chars"
                                    Else
                                        cust.PrimaryBank.IBANNumber = CStr(val1)

                                    End If
                                End If
                            Case 155
                                cust.PrimaryBank.BICNumber = val1
                            Case 156
                                cust.PrimaryBank.RollNumber = val1
                            Case 157
                                cust.PrimaryBank.BACSReference = val1
                            Case 158
                                cust.PrimaryBank.AdditionalReference = val1
                            Case 159
                                cust.PrimaryBank.NonUKSortCode = val1
                            Case 178
                                Dim CountryCodeInput As String = ""
                                Dim Xcountrycode As String = ""
                                If acc.curDB.lookup.countryCode.validateByIdOrName(val1, Msg, CountryCodeInput, Xcountrycode) Then
                                    cust.CountryCode = acc.curDB.lookup.countryCode.getObjByCode(CountryCodeInput)
                                End If
                            Case 179
                                ' val1 is used as a Boolean: a true value puts the account on
                                ' hold, and anything false makes it active.
                                If val1 Then
                                    cust.TradingAccount.AccountStatus = Sage.Accounting.EnumAccountStatus.AccountStatusHold
                                Else
                                    cust.TradingAccount.AccountStatus = Sage.Accounting.EnumAccountStatus.AccountStatusActive
                                End If
                            Case 310
                                cust.MainTelephoneCountryCode = val1
                            Case 320
                                cust.MainTelephoneAreaCode = val1
                            Case 330
                                cust.MainTelephoneSubscriberNumber = val1
                            Case 340
                                cust.MainFaxCountryCode = val1
                            Case 350
                                cust.MainFaxAreaCode = val1
                            Case 360
                                cust.MainFaxSubscriberNumber = val1
                            Case 370
                                If Not Globals.Tools.Internet.IsValidWebAddress(val1, True) Then
                                    Msg = "Invalid web address"
                                Else
                                    cust.MainWebSite = val1
                                End If
                        End Select
                    End If
                    ' Tags 16 to 23 are also handed to the address helper when the address section
                    ' check passes, in addition to any main-address field set above.
                    If t1.TagID > 15 And t1.TagID < 24 Then
                        If templateStructure.RowCRCCheck(2) Then
                            address.ImportSetFieldValues(tagKVP.Value.TagID, val1, Msg)
                            lProcessManually = False
                        End If
                    End If
                    ' Tags 25 to 94 belong to the contact and are collected by the contact helper
                    ' for processing after the save.
                    If t1.TagID > 24 And t1.TagID < 95 Then
                        If templateStructure.RowCRCCheck(3) Then
                            contact.ImportSetFieldValues(tagKVP.Value.TagID, val1, Msg)
                            lProcessManually = False
                        End If
                    End If
                Else
                    ' Tags with a lookup (ConID greater than 0) must pass accLookup validation. A
                    ' failure abandons the row with False, and no message is reported here.
                    setAutoImportErrorMessage(tagKVP.Value)
                    Dim lTagID As Long = tagKVP.Value.TagID
                    If t1.ConID > 0 Then
                        If Not accLookup.validate(tagKVP.Value) Then
                            Exit Function
                        End If
                    End If
                    lProcessManually = True
                End If
                ' Writes the value straight to the Sage field named by SQLName. LastErrorPosition2
                ' records which tag was being set in case the assignment throws. nl2 counts these
                ' writes.
                If lProcessManually Then
                    LastErrorPosition2 = "Setting PostTrans tag '" & t1.PostransName & "' which is defined as Sage 200 fieldname '" & t1.SQLName & "' = " & val1
                    cust.Fields(t1.SQLName).Value = val1
                    nl2 += 1
                End If

                ' Any message set while handling this tag is reported against it, and the row is
                ' abandoned only if reporting asks to stop.
                If templateStructure.extractStopOnAndReportAnyErrors(Msg, t1.TagID) Then
                    GoTo LineEnd
                End If
            Else
                ' New accounts take each unmapped tag's default value. Tag 146 is also forced to
                ' True when the purchase ledger defaults say terms are agreed.
                If NewAccount Then
                    If t1.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & RowCompany & " " & t1.PostransName & " = " & t1.DefaultValue, "X")
                        cust.Fields(t1.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(tagKVP.Value)
                    End If
                    Select Case tagKVP.Value.TagID
                        Case 146
                            If acc.curDB.supplier.defaults.PLDefaultTermsAgreed Then
                                cust.Fields(t1.SQLName).Value = True
                            End If
                    End Select
                End If
            End If
NextTag:
        Next
        ' The nominal is validated as a purchase ledger account together with its department and
        ' project. A failure is reported against tag 103 and always skips the save.
        If templateStructure.RowCRCCheck(1) Then
            setLastPos(ProcName & " : Set GL", "X")

            Dim Nominal As Long = 0
            If NominalCode <> "" Then
                If acc.curDB.gl.validateWithCcDep(NominalCode, NminalDeptCode, NominalProjectCode, Nominal, Msg, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True, "") Then
                    cust.DefaultNominalCode = acc.curDB.gl.getObjNominalSpec(NominalCode, NminalDeptCode, NominalProjectCode)
                Else
                    templateStructure.extractStopOnAndReportAnyErrors(Msg & "  In tag SuDefaultNominal", 103)
                    GoTo LineEnd
                End If
            End If
        End If

        ' RowImportEndProcess runs before the save, so it sees the completed row whether or not
        ' the save later succeeds.
        templateStructure.RowImportEndProcess()
        setLastPos(ProcName & " : End of process", "X")
        Dim errorWhere As Object
        If NewAccount Then
            errorWhere = "Add Customer " & RowCompany
        Else
            errorWhere = "Update Customer " & RowCompany
        End If

' When HandleException returns non-zero, the save is retried from RetryUpdate. When it sets
' IgnoreError, the row ends with False. Any other exception only sets Msg, and the address and
' contact steps still run.
RetryUpdate:
        Try
            If templateStructure.RowCRCCheck(1) Then
                cust.Update()
                ' Writing the generated reference into the tag 8 cell means a later import of the
                ' same row finds this supplier instead of creating another.
                If deleteAutoGeneratedAccount Then
                    templateStructure.RowCurrent_SetCellValueByTagID(8, cust.Reference)
                End If
            End If
            ImportRow = True
            If templateStructure.RowCRCCheck(1) Then
                ' The document layout is set from the saved supplier's DocumentTypes. The balances
                ' and period passed are the empty strings declared earlier in this method.
                acc.curDB.lookup.docLayout.setCustomerLayoutDoc(cust.DocumentTypes, row_overDueBalance, row_dueBalance, "", "", "", bnYearPeriod, Msg)
            End If
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim IgnoreError As Boolean = False
            If CInt(acc.exceptionHandler.HandleException(cust, exHandlerRef, errorWhere, ex, Msg, IgnoreError, "")) <> 0 Then
                GoTo RetryUpdate
            End If
            If IgnoreError Then
                ImportRow = False
                Exit Function
            End If
        Catch ex As Exception
            Msg = "The " & TableName & " could not be written. " & ex.Message
        End Try

        Dim lineeeeHasErrors As Boolean = False
        ' The address helper runs after the save because it needs the stored supplier. It also
        ' runs for every new account, even when the address section check fails.
        If templateStructure.RowCRCCheck(2) Or NewAccount Then
            address.PLImportProcessSupplierMainAddress(RowAcNo, cust, Msg, lineeeeHasErrors)
            If lineeeeHasErrors Then
                ImportRow = False
                Exit Function
            End If
        End If
        If templateStructure.RowCRCCheck(3) Or NewAccount Then
            ' The contact helper uses the default contact key of the saved supplier, which is why
            ' it must run after Update.
            contact.PLImportProcessSupplier(RowAcNo, cust.DefaultContact.PLSupplierContactDbKey, cust, Msg, lineeeeHasErrors, LastRowEOFChanged)
            If lineeeeHasErrors Then
                ImportRow = False
                Exit Function
            End If
        End If
' LineEnd is reached both after a normal save and from error jumps, and it reports Msg together
' with whether the account was new.
LineEnd:
        LineEnd(Msg, NewAccount)
    End Function

End Class
