' Wraps Sage sales ledger customers for lookup, validation and pick-list dialogs, and keeps the
' last loaded customer in the public field rec. GetRecord, GetRecordbyFieldName and GetRecordDbKey
' fill rec. validate, GetName, RecordToText and the address dialogs then read from rec, so
' DisplayDeliveryAddresses needs a successful lookup first. SearchForTyedSoFar and
' DisplayDeliveryAddresses query the ledger and show list forms, returning a chosen code or
' delivery address object. The nested SageLine200Def reads sales ledger and SOP settings once and
' caches them, and SageLine200CustomerCredit totals a customer's aged balances into a
' SageLine200CustomerCreditRec.
Option Strict Off
Imports System.Text
Imports Sage.Accounting.Common

Public Class SageLine200Customer
    ''' <summary>
    ''' This text is used both as the label of the invoice address row and as the returned code that
    ''' DisplayDeliveryAddresses recognises when that row is picked.
    ''' </summary>
    Private Const invoiceToAddress As String = "Invoice Address"
    ''' <summary>
    ''' Cache shared by most members: a successful lookup replaces it, GetName and validate call
    ''' GetRecord and so may overwrite it, and the address dialogs read it without loading it
    ''' themselves.
    ''' </summary>
    Public rec As Sage.Accounting.SalesLedger.Customer
    Public credit As New SageLine200CustomerCredit
    Public defaults As New SageLine200Def

    ''' <summary>
    ''' Clears only the cached customer; the settings in defaults stay cached.
    ''' </summary>
    Public Sub ResetAllCache()
        rec = Nothing
    End Sub
    ''' <summary>
    ''' Clears the cached customer and marks the settings as unread, so the next settings getter
    ''' fetches them again from the ledger.
    ''' </summary>
    Public Sub ResetCacheSoft()
        defaults.ResetCacheSoft()
        rec = Nothing
    End Sub

    ''' <summary>
    ''' Builds a new customers collection on each call and looks the code up with Item; the cached
    ''' rec is left unchanged.
    ''' </summary>
    Public Function getObjByCode(ByVal code As String) As Sage.Accounting.SalesLedger.Customer
        Dim cust1 As Sage.Accounting.SalesLedger.Customers
        cust1 = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew()
        getObjByCode = cust1.Item(code)
    End Function

    ''' <summary>
    ''' Returns the customer's SLCustomerAccount key, or 0 when Item finds no customer for the code.
    ''' </summary>
    Public Function getIDByCode(ByVal code As String) As Long
        Dim cust1 As Sage.Accounting.SalesLedger.Customers
        cust1 = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew()
        Dim obj As Sage.Accounting.SalesLedger.Customer = cust1.Item(code)

        If Not IsNothing(obj) Then
            Return obj.SLCustomerAccount
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns True at once, without a query, when rec already holds a customer whose Reference
    ''' equals Code. Otherwise a failed lookup leaves rec as Nothing and returns False.
    ''' </summary>
    Public Function GetRecord(ByVal Code As String) As Boolean
        If Not IsNothing(rec) Then
            If Code = rec.Reference Then Return True
        End If
        Dim CUST As Sage.Accounting.SalesLedger.Customers

        CUST = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew
        GetRecord = False
        Dim cnt As Long = 0
        Try
            ' Any exception clears rec and is passed on to the caller, so it is not reported as
            ' an unknown code.
            rec = CUST.Item(Code)
            If Not IsNothing(rec) Then
                Return True
            End If
        Catch ex As System.Exception
            rec = Nothing
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads the first customer whose named field equals Code into rec. FieldName is passed
    ''' straight to the query filter, so it must be a field name the customer query accepts.
    ''' </summary>
    Public Function GetRecordbyFieldName(ByVal FieldName As String, ByVal Code As String) As Boolean
        ' Records the field and value in LastErrorPosition2 before the query runs, so that text
        ' describes this lookup if the query throws.
        LastErrorPosition2 = "GetRecordbyFieldName where '" & FieldName & "' = '" & Code & "'"
        Dim CUST As Sage.Accounting.SalesLedger.Customers

        CUST = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew
        GetRecordbyFieldName = False
        Dim cnt As Long = 0
        Try
            Dim fil As New Sage.ObjectStore.Filter
            fil.Name = FieldName
            fil.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            fil.Value = Code
            ' Adds an equality filter on the chosen field, then Find runs the query and fills the
            ' collection.
            CUST.Query.Filters.Add(fil)
            CUST.Find()
            ' Only the first match is kept when several customers share the value. On an
            ' exception, rec is cleared and the exception is passed on to the caller.
            If CUST.Count > 0 Then
                rec = CUST(0)
                Return True
            Else
                rec = Nothing
                Return False
            End If
        Catch ex As System.Exception
            rec = Nothing
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fetches by database key. An ID of 0 exits before any fetch and returns Nothing, since the
    ''' function has no declared type. When the fetch finds nothing, it returns False and rec keeps
    ''' its previous value.
    ''' </summary>
    Public Function GetRecordDbKey(ByVal ID As Long)
        If ID = 0 Then Exit Function
        Dim found As Sage.Accounting.SalesLedger.Customer
        found = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch(ID)
        If Not IsNothing(found) Then
            rec = found
            GetRecordDbKey = True
        Else
            GetRecordDbKey = False
        End If
    End Function

    ''' <summary>
    ''' Returns "Reference, Name" for the key, or an empty string for ID 0 or no match.
    ''' </summary>
    Public Function GetCodeAndNameByID(ByVal ID As Long) As String
        GetCodeAndNameByID = ""
        If ID = 0 Then Exit Function
        ' This local rec hides the class field, so this function never changes the cached
        ' customer.
        Dim rec As Sage.Accounting.SalesLedger.Customer
        rec = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch(ID)
        If Not IsNothing(rec) Then
            GetCodeAndNameByID = rec.Reference & ", " & rec.Name
        End If
    End Function


    ''' <summary>
    ''' Optional filter for validate and SearchForTyedSoFar; none applies no extra condition.
    ''' </summary>
    Public Enum custFilters
        none
        headOffice
    End Enum
    ''' <summary>
    ''' Returns True when the code loads into rec. On failure it sets DataErrorText, which is left
    ''' untouched on success. Exceptions from GetRecord pass through to the caller.
    ''' </summary>
    Public Function validate(ByVal Code As String, ByRef DataErrorText As String, Optional ByVal filterRecs As custFilters = custFilters.none) As Boolean
        validate = False
        If GetRecord(Code) = True Then
            validate = True
        Else
            DataErrorText = "Invalid Customer code '" & Code & "'"
        End If

        ' The head office check runs only after a successful load. It accepts both HeadOffice and
        ' EstablishmentUnderHeadOffice accounts, so it is wider than the search filter in
        ' SearchForTyedSoFar.
        If filterRecs = custFilters.headOffice And validate = True Then
            If rec.OfficeType <> Sage.Accounting.EnumHeadOfficeStatus.HeadOffice And rec.OfficeType <> Sage.Accounting.EnumHeadOfficeStatus.EstablishmentUnderHeadOffice Then
                validate = False
                DataErrorText = "Invalid Customer code '" & Code & "' it is not a Head Office account"
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns "#INVALID" for an empty or unknown code. A valid code also leaves that customer in
    ''' rec.
    ''' </summary>
    Public Function GetName(ByVal Code As String) As String
        GetName = "#INVALID"
        If Code = "" Then Exit Function
        If GetRecord(Code) Then
            GetName = rec.Name
        End If
    End Function
    ''' <summary>
    ''' Builds three CRLF-terminated lines: code with name, short name, and the first line of the
    ''' main address. An empty or unknown code gives an empty string.
    ''' </summary>
    Public Function RecordToText(ByVal Code As String) As String
        RecordToText = ""
        If Code = "" Then Exit Function
        If GetRecord(Code) Then
            RecordToText = "Code:" & rec.Reference & ", " & rec.Name & vbCrLf
            RecordToText = RecordToText & "Short Name:" & rec.ShortName & vbCrLf
            RecordToText = RecordToText & "AddressLine1:" & rec.MainAddress.AddressLine1 & vbCrLf
        End If
    End Function

    ''' <summary>
    ''' Turns partial input into a customer code. A single match is returned without any dialog,
    ''' several matches open a list for the user, and no match or a cancelled dialog returns an
    ''' empty string. With andReturnCommaName the result becomes "code, name".
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal filterRecs As custFilters = custFilters.none) As String
        SearchForTyedSoFar = ""
        Dim DoingFullNameSearch As Boolean = False
        Dim DoNameSearch As Boolean = False
        ' After this call, the two flags choose between listing every customer, a name search and
        ' a reference prefix search.
        Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, DoingFullNameSearch, DoNameSearch)

        ' Empty input is searched only when a full listing was asked for; otherwise nothing is
        ' queried.
        If TyedSoFar = "" And DoingFullNameSearch = False Then Exit Function

        Dim LVbox As New frmDisplayList2ColWIde
        Dim lst As System.Windows.Forms.ListViewItem
        LVbox.ListViewBox.Items.Clear()

        Dim s As String = ""
        Dim strOtherValue As String = ""
        Dim first As Long = 0
        Dim firststr As String = ""
        Dim TsoFarLen As Integer = Len(TyedSoFar)
        Dim AllCapsTsoFar As String = UCase(TyedSoFar)

        Dim myCustomers As Sage.Accounting.SalesLedger.Customers = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew()

        ' A full listing has no filter and is only sorted by Reference.
        If DoingFullNameSearch Then
            myCustomers.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))
        Else
            ' A name search matches the typed text anywhere in the name: typing "ell" gives the
            ' pattern "%ell%", which finds any name containing "ell". Results are sorted by name.
            If DoNameSearch Then
                Dim fil As New Sage.ObjectStore.Filter
                fil.Name = "Name"
                fil.FilterOperator = Sage.Common.Data.FilterOperator.Like
                fil.Value = "%" & TyedSoFar & "%"
                myCustomers.Query.Filters.Add(fil)
                myCustomers.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))
            Else
                ' A code search matches codes that begin with the typed text: typing "AB" gives
                ' "AB%". Results are sorted by code.
                Dim fil As New Sage.ObjectStore.Filter
                fil.Name = "Reference"
                fil.FilterOperator = Sage.Common.Data.FilterOperator.Like
                fil.Value = TyedSoFar & "%"
                myCustomers.Query.Filters.Add(fil)
                myCustomers.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))
            End If
        End If
        ' The head office filter here accepts only OfficeType HeadOffice.
        Select Case filterRecs
            Case custFilters.headOffice
                myCustomers.Query.Filters.Add(New Sage.ObjectStore.Filter("OfficeType", Sage.Accounting.EnumHeadOfficeStatus.HeadOffice))
        End Select
        myCustomers.Find()

        ' The loop variable rec hides the class field, so listing matches does not change the
        ' cached customer.
        For Each rec As Sage.Accounting.SalesLedger.Customer In myCustomers
            If first = 0 Then firststr = rec.Reference
            lst = New System.Windows.Forms.ListViewItem
            lst.Text = rec.Reference
            lst.SubItems.Add(rec.Name)
            ' first counts the rows added. The row added while it is still 0 is selected, so the
            ' dialog opens on the first match.
            If first = 0 Then lst.Selected = True
            LVbox.ListViewBox.Items.Add(lst)
            first += 1
        Next

        ' Exactly one match skips the dialog. Adding the name calls GetName, which loads that
        ' customer into rec.
        If first = 1 Then
            If andReturnCommaName Then
                SearchForTyedSoFar = firststr & ", " & GetName(firststr)
            Else
                SearchForTyedSoFar = firststr
            End If
        Else
            ' With two or more matches the user picks from a dialog. When first is 0, nothing is
            ' shown and the result stays empty.
            If first > 0 Then
                LVbox.Text = WindowTitle

                LVbox.SetColWidth(0, "Code", 110)
                LVbox.SetColWidth(1, "Name", -1)
                Dim result0 As DialogResult = LVbox.ShowDialog()

                ' Only an accepted dialog sets a result; the code comes from the form's ret_Code.
                If LVbox.retOk Then
                    SearchForTyedSoFar = LVbox.ret_Code
                    If andReturnCommaName Then SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
                End If
            End If
        End If
        ' The form is disposed whether or not it was shown.
        LVbox.Dispose()
        LVbox = Nothing
    End Function

    ''' <summary>
    ''' Adds the invoice-address row built from rec's default contact and name. Its text and first
    ''' sub-item are both invoiceToAddress, so picking it returns that label rather than a numeric
    ''' key.
    ''' </summary>
    Private Sub DisplayAddInvoiceAddress(ByVal f As frmDisplayList3Col)
        Dim lst As System.Windows.Forms.ListViewItem
        lst = New System.Windows.Forms.ListViewItem
        lst.Text = invoiceToAddress
        Dim st As New System.Text.StringBuilder
        ' Empty parts are skipped, so only the fields that have text appear in the comma list.
        AddFieldIfNeedBe(st, rec.DefaultContact.ContactName)
        AddFieldIfNeedBe(st, rec.Name)
        AddFieldIfNeedBe(st, rec.DefaultContact.ContactAddress.AddressLine1)
        AddFieldIfNeedBe(st, rec.DefaultContact.ContactAddress.AddressLine2)
        AddFieldIfNeedBe(st, rec.DefaultContact.ContactAddress.PostCode)
        lst.SubItems.Add(invoiceToAddress)
        lst.SubItems.Add(st.ToString())
        f.ListViewBox.Items.Add(lst)
    End Sub

    ' this could be made more efficient....
    Public Function DisplayDeliveryAddresses() As Sage.Accounting.SOP.CustDeliveryAddress
        ' Lets the user choose one of rec's delivery addresses and returns it, or Nothing when the
        ' invoice address is picked or the dialog is cancelled. rec must already hold a customer.
        ' The default address comes first with a "* " prefix; when there is no default, the
        ' invoice address row takes that place.
        DisplayDeliveryAddresses = Nothing
        Dim LVbox As New frmDisplayList3Col
        Dim col As Long = 0
        Dim addedOne As Boolean = False
        LVbox.ListViewBox.Items.Clear()
        LVbox.LabelLeftHelp.Visible = True

        Dim lst As System.Windows.Forms.ListViewItem

        Dim myAdd As New Sage.Accounting.SOP.CustDeliveryAddresses
        ' Restricts the query to addresses whose CustomerDbKey equals the cached customer's
        ' account key.
        myAdd.Query.Filters.Add(New Sage.ObjectStore.Filter("CustomerDbKey", rec.SLCustomerAccount))
        myAdd.Find()

        Dim defaultID As Long = 0

        ' Only the first address marked default is added here; Exit For stops the loop after it.
        ' Its key is kept in defaultID so the second loop can skip it.
        For Each rec1 As Sage.Accounting.SOP.CustDeliveryAddress In myAdd
            If rec1.ThisIsDefaultAddress Then
                defaultID = rec1.PrimaryKey.DbValue
                lst = New System.Windows.Forms.ListViewItem
                lst.Text = defaultID
                Dim rec As Sage.Accounting.SOP.CustDeliveryAddress
                rec = rec1
                Dim st As New StringBuilder
                AddFieldIfNeedBe(st, rec.Description)
                AddFieldIfNeedBe(st, rec.PostalName)
                AddFieldIfNeedBe(st, rec.Contact)
                AddFieldIfNeedBe(st, rec.AddressLine1)
                AddFieldIfNeedBe(st, rec.AddressLine2)
                AddFieldIfNeedBe(st, rec.PostCode)
                ' The "* " prefix marks the default address in the Type column.
                lst.SubItems.Add("* " & rec.Description)
                lst.SubItems.Add(st.ToString())
                col += 1
                rec = Nothing
                LVbox.ListViewBox.Items.Add(lst)
                lst = Nothing
                addedOne = True
                Exit For
            End If
        Next
        ' With no default address, defaultID stays 0 and the invoice address row is added in its
        ' place.
        If Not addedOne Then
            DisplayAddInvoiceAddress(LVbox)
            col += 1
        End If
        ' The second pass adds every address whose key differs from defaultID, so the default is
        ' not listed twice. col counts all rows added.
        For Each rec1 As Sage.Accounting.SOP.CustDeliveryAddress In myAdd
            Dim tempID As Long = rec1.PrimaryKey.DbValue
            If Not tempID = defaultID Then
                lst = New System.Windows.Forms.ListViewItem
                lst.Text = tempID
                Dim rec As Sage.Accounting.SOP.CustDeliveryAddress
                rec = rec1
                Dim st As New StringBuilder
                AddFieldIfNeedBe(st, rec.Description)
                AddFieldIfNeedBe(st, rec.PostalName)
                AddFieldIfNeedBe(st, rec.Contact)
                AddFieldIfNeedBe(st, rec.AddressLine1)
                AddFieldIfNeedBe(st, rec.AddressLine2)
                AddFieldIfNeedBe(st, rec.PostCode)
                lst.SubItems.Add(rec.Description)
                lst.SubItems.Add(st.ToString())
                col += 1
                rec = Nothing
                LVbox.ListViewBox.Items.Add(lst)
                lst = Nothing
            End If
        Next

        ' A title and column names are set only when at least one row exists; otherwise no form is
        ' shown and the result stays Nothing.
        If col > 0 Then
            LVbox.Text = "Addresses for " & rec.Reference & " " & rec.Name
            ' Width 0 hides the key column, which still carries the database key returned as
            ' ret_Code.
            LVbox.ListViewBox.Columns(0).Width = 0
            LVbox.ListViewBox.Columns(0).Name = "No"
            LVbox.ListViewBox.Columns(1).Name = "Type"


            ' A single row is taken without a dialog by setting the form's result fields directly.
            ' For example, one default address with key 42 sets ret_Code to 42, and the search
            ' below returns that address.
            If col = 1 Then
                LVbox.retOk = True
                LVbox.ret_Code = defaultID
            Else
                Dim result0 As DialogResult = LVbox.ShowDialog()
            End If

            If LVbox.retOk Then
                col = 0
                ' Picking the invoice address row leaves the result as Nothing.
                If LVbox.ret_Code = invoiceToAddress Then
                Else
                    ' The returned code is turned back into a key with Val; the query is run again
                    ' and scanned for the address with that key.
                    Dim name As Long = Val(LVbox.ret_Code)
                    myAdd.Find()
                    For Each rec1 As Sage.Accounting.SOP.CustDeliveryAddress In myAdd
                        Dim tempID As Long = rec1.PrimaryKey.DbValue
                        If tempID = name Then
                            DisplayDeliveryAddresses = rec1
                            Exit For
                        Else
                            col += 1
                        End If

                    Next
                End If
            End If
        End If
        LVbox.Dispose()
    End Function
    ''' <summary>
    ''' Appends AddStr with a ", " separator and skips empty strings, so "A", "" and "B" give "A,
    ''' B".
    ''' </summary>
    Private Sub AddFieldIfNeedBe(ByRef st As StringBuilder, ByVal AddStr As String)
        If Not AddStr = "" Then
            If st.Length > 0 Then
                st.Append(", " & AddStr)
            Else
                st.Append(AddStr)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a flat comma list of role and email pairs: contacts whose role occurs in RoleName
    ''' come first, then every other contact. For RoleName "Accounts", an Accounts contact with
    ''' email e1 and a Sales contact with e2 give "Accounts,e1,Sales,e2". An unknown account gives
    ''' "".
    ''' </summary>
    Public Function getEmailForContacts(ByVal AccCode As String, ByVal RoleName As String) As String
        ' The customer is fetched by account code here, not through the cached rec.
        Dim cust As Sage.Accounting.SalesLedger.Customer = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch(AccCode)
        If Not IsNothing(cust) Then
            Dim contacts As Sage.Accounting.SalesLedger.CustomerContactViews
            contacts = Sage.Accounting.SalesLedger.CustomerContactViewsFactory.Factory.FetchWithCustomer(cust)
            contacts.Find()
            Dim otherCount As Long = 1
            Dim roleCount As Long = 1
            Dim roleEmails As String = ""
            Dim otherEmails As String = ""
            For Each contact As Sage.Accounting.SalesLedger.CustomerContactView In contacts
                Dim contactRole As String = contact.ContactRoleName
                ' Contacts without a role are labelled "No Role", so that label can be matched
                ' through RoleName.
                If contactRole = "" Then contactRole = "No Role"
                ' Duplicate emails are skipped by a substring test on the text built so far. An
                ' empty email is always contained in a string, so contacts without an email are
                ' never added.
                If Not roleEmails.Contains(contact.DefaultEmail) And Not otherEmails.Contains(contact.DefaultEmail) Then
                    ' RoleName.Contains tests for a substring, so RoleName can hold several role
                    ' names, and a role whose name appears inside another one also matches.
                    If RoleName.Contains(contactRole) Then
                        If roleCount = 1 Then
                            roleEmails = roleEmails & contactRole & "," & contact.DefaultEmail
                        Else
                            roleEmails = roleEmails & "," & contactRole & "," & contact.DefaultEmail
                        End If
                        roleCount += 1
                    Else
                        If otherCount = 1 Then
                            otherEmails = otherEmails & contactRole & "," & contact.DefaultEmail
                        Else
                            otherEmails = otherEmails & "," & contactRole & "," & contact.DefaultEmail
                        End If
                        otherCount += 1
                    End If
                End If
            Next
            ' The two lists are always joined with a comma, so with no role matches the result
            ' starts with "," and with no contacts at all it is just ",".
            Return roleEmails & "," & otherEmails
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Credit figures from GetCustomerBalance. The starting 10000 values apply only until a
    ''' customer's limit is copied in.
    ''' </summary>
    Public Class SageLine200CustomerCreditRec
        Public Balance As Double = 0
        Public CreditLimit As Double = 10000
        Public CreditAvail As Double = 10000
        ''' <summary>
        ''' Both arrays span indexes 0 to 5. GetCustomerBalance fills 1 to 5, and index 5 gathers
        ''' every aged bucket from the fifth onward.
        ''' </summary>
        Public MonthBal(5) As Double
        Public MonthNo(5) As Double
    End Class

    ''' <summary>
    ''' Lazily cached sales ledger and SOP settings: the first getter call runs read once, and
    ''' ResetCacheSoft forces another read on the next call.
    ''' </summary>
    Public Class SageLine200Def
        Private _DefaultPaymentTermsBasiss As String = ""
        Private _DefaultPaymentTermsDays As Long = 0
        Private _SLEarlySettlementDiscountDays As Long = 0
        Private _SLEarlySettlementDiscountPercent As Double = 0
        Private _SLCalMonthsToKeep As Long = 0
        Private _SLAutoGenerateAccountReference As Boolean = False
        Private _SLDefaultTermsAgreed As Boolean = False
        Private _SLNextAccountNumber As Long = 0
        Private _SLDefaultTaxCode As String = ""
        Private _SOPAllocateStkOnOrderEntry As Boolean = False
        Private _SOPAllowCashOrders As Boolean = False
        Private _SOPAllowPaymentWithOrder As Boolean = False
        Private _SOPAutoGenOrderReturnNos As Boolean = False
        Private _SOPAmendAnalysisCodes As Boolean = False
        Private _SOPAmendHeaderAnalysisCodes As Boolean = False
        Private _SOPAmendNominalCodes As Boolean = False
        ''' <summary>
        ''' Set only at the end of read, so a read that throws leaves the flag False and the next
        ''' getter tries again.
        ''' </summary>
        Private hasBeenRead As Boolean = False
        Private _SOP_UseNomFromStockElseAccount As Boolean = False
        Private _SOP_UseAccountCC_DEP As Boolean = False

        Public Function SOP_UseNomFromStockElseAccount() As Boolean
            If Not hasBeenRead Then read()
            Return _SOP_UseNomFromStockElseAccount
        End Function
        Public Function SOP_UseAccountCC_DEP() As Boolean
            If Not hasBeenRead Then read()
            Return _SOP_UseAccountCC_DEP
        End Function
        Public Function SLAutoGenerateAccountReference() As Boolean
            If Not hasBeenRead Then read()
            Return _SLAutoGenerateAccountReference
        End Function
        Public Function SLDefaultTermsAgreed() As Boolean
            If Not hasBeenRead Then read()
            Return _SLDefaultTermsAgreed
        End Function
        Public Function SLCalMonthsToKeep() As Long
            If Not hasBeenRead Then read()
            Return _SLCalMonthsToKeep
        End Function
        Public Function SLEarlySettlementDiscountDays() As Long
            If Not hasBeenRead Then read()
            Return _SLEarlySettlementDiscountDays
        End Function
        Public Function SLEarlySettlementDiscountPercent() As Double
            If Not hasBeenRead Then read()
            Return _SLEarlySettlementDiscountPercent
        End Function
        Public Function SLNextAccountNumber() As Long
            If Not hasBeenRead Then read()
            Return _SLNextAccountNumber
        End Function
        Public Function SLDefaultTaxCode() As String
            If Not hasBeenRead Then read()
            Return _SLDefaultTaxCode
        End Function
        ''' <summary>
        ''' The day count is returned as a string, for example 30 becomes "30".
        ''' </summary>
        Public Function SLDefaultPaymentTermsDays() As String
            If Not hasBeenRead Then read()
            Return CStr(_DefaultPaymentTermsDays)
        End Function
        Public Function SLDefaultPaymentTermsBasiss() As String
            If Not hasBeenRead Then read()
            Return _DefaultPaymentTermsBasiss
        End Function
        Public Function SOPAllocateStkOnOrderEntry() As Boolean
            If Not hasBeenRead Then read()
            Return _SOPAllocateStkOnOrderEntry
        End Function
        Public Function SOPAllowCashOrders() As Boolean
            If Not hasBeenRead Then read()
            Return _SOPAllowCashOrders
        End Function
        Public Function SOPAllowPaymentWithOrder() As Boolean
            If Not hasBeenRead Then read()
            Return _SOPAllowPaymentWithOrder
        End Function
        Public Function SOPAutoGenOrderReturnNos() As Boolean
            If Not hasBeenRead Then read()
            Return _SOPAutoGenOrderReturnNos
        End Function
        ''' <summary>
        ''' These three getters convert the stored Boolean with CLng, so True comes back as -1 and
        ''' False as 0.
        ''' </summary>
        Public Function SOPAmendAnalysisCodes() As Long
            If Not hasBeenRead Then read()
            Return CLng(_SOPAmendAnalysisCodes)
        End Function
        Public Function SOPAmendHeaderAnalysisCodes() As Long
            If Not hasBeenRead Then read()
            Return CLng(_SOPAmendHeaderAnalysisCodes)
        End Function
        Public Function SOPAmendNominalCodes() As Long
            If Not hasBeenRead Then read()
            Return CLng(_SOPAmendNominalCodes)
        End Function

        ''' <summary>
        ''' Copies the settings from a fresh SalesLedger fetch and from the setting object of a new
        ''' SOP ledger into the private fields, then marks the cache as read.
        ''' </summary>
        Private Sub read()
            Dim ledger As Sage.Accounting.SalesLedger.SalesLedger = Sage.Accounting.SalesLedger.SalesLedgerFactory.Factory.Fetch()
            _SLAutoGenerateAccountReference = ledger.GenerateAccountReference
            _SLEarlySettlementDiscountDays = ledger.EarlySettlementDiscountDays
            _SLEarlySettlementDiscountPercent = CDbl(ledger.EarlySettlementDiscountPercent)
            _SLDefaultTermsAgreed = ledger.DefaultTermsAgreed
            _SLCalMonthsToKeep = ledger.CalendarMonthsToKeepTransactions
            _DefaultPaymentTermsDays = ledger.DefaultPaymentTermsDays
            ' Maps the payment-due basis to a display label. A value not listed keeps the label
            ' from any earlier read, or the initial empty string.
            Select Case ledger.DefaultPaymentTermsBasis
                Case Sage.Accounting.TraderPaymentDueFromEnum.PaymentDueFromCalendarMonth
                    _DefaultPaymentTermsBasiss = "Payment Due From Calendar Month"
                Case Sage.Accounting.TraderPaymentDueFromEnum.PaymentDueFromDocumentDate
                    _DefaultPaymentTermsBasiss = "Payment Due From Document Date"
                Case Sage.Accounting.TraderPaymentDueFromEnum.PaymentDueFromEndOfMonth
                    _DefaultPaymentTermsBasiss = "Payment Due From End Of Month"
                Case Sage.Accounting.TraderPaymentDueFromEnum.PaymentDueFromStartOfMonth
                    _DefaultPaymentTermsBasiss = "Payment Due From Start Of Month"
            End Select
            _SLNextAccountNumber = ledger.NextAccountNumber
            _SLDefaultTaxCode = CStr(ledger.OrganisationTaxTerms.Code)
            ' SOP settings are read through the Setting object of a new SOPLedger instance.
            Dim sopLedger As Sage.Accounting.SOP.SOPLedger = Sage.Accounting.SOP.SOPLedger.CreateNew()
            Dim setting As Sage.Accounting.SOP.SOPSetting = sopLedger.Setting
            _SOPAllocateStkOnOrderEntry = setting.AllocateStkOnOrderEntry
            _SOPAllowCashOrders = setting.AllowCashOrders
            _SOPAllowPaymentWithOrder = setting.AllowPaymentWithOrder
            _SOPAutoGenOrderReturnNos = setting.AutoGenOrderReturnNos
            _SOPAmendAnalysisCodes = setting.AmendAnalysisCodes
            _SOPAmendHeaderAnalysisCodes = setting.AmendHeaderAnalysisCodes
            _SOPAmendNominalCodes = setting.AmendNominalCodes
            _SOP_UseNomFromStockElseAccount = setting.RevenueNominalAcctSameAs
            _SOP_UseAccountCC_DEP = setting.UseSameCCDeptAsCustomer
            setting = Nothing
            hasBeenRead = True
        End Sub

        Public Sub ResetCacheSoft()
            hasBeenRead = False
        End Sub
    End Class

    ''' <summary>
    ''' Summarises a customer's aged balances and credit position.
    ''' </summary>
    Public Class SageLine200CustomerCredit
        ''' <summary>
        ''' Sums each aged balance into Balance and into a month bucket. Buckets of 100, 200, 300,
        ''' 400, 500 and 600 give MonthBal(1) to MonthBal(4) of 100 to 400, MonthBal(5) of 1100 and
        ''' Balance of 2100. MonthNo gets the matching AgeInMonths values added the same way.
        ''' </summary>
        Public Function GetCustomerBalance(ByVal customer As Sage.Accounting.SalesLedger.Customer) As SageLine200CustomerCreditRec
            Dim ageBalCo As Sage.Accounting.TradeLedger.TradingAccountAgedBalanceCoordinator
            ageBalCo = customer.TradingAccount.AgedBalances
            Dim rec As New SageLine200CustomerCreditRec
            ' Bucket positions start at 1, so index 0 of both arrays is never filled here.
            Dim MonthNo As Long = 1
            Dim MonthIndex As Long = 0
            Dim balRecord As Sage.Accounting.TradeLedger.TradingAccountAgedBalance
            For Each balRecord In ageBalCo.AgedBalances
                With rec
                    If MonthNo > 5 Then
                        MonthIndex = 5
                    Else
                        MonthIndex = MonthNo
                    End If
                    .Balance += balRecord.Balance
                    .MonthBal(MonthIndex) += balRecord.Balance
                    .MonthNo(MonthIndex) += balRecord.AgeInMonths
                End With

                MonthNo = MonthNo + 1
            Next
            ' The aged balance coordinator is disposed once the totals are built; the customer's
            ' trading account is used again below only for its credit limit.
            ageBalCo.Dispose()
            ageBalCo = Nothing
            ' The customer's own limit replaces the initial 10000. A limit of 10000 and a balance
            ' of 2500 give 7500 available.
            rec.CreditLimit = customer.TradingAccount.CreditLimit
            rec.CreditAvail = rec.CreditLimit - rec.Balance
            Return rec
        End Function
    End Class
End Class
