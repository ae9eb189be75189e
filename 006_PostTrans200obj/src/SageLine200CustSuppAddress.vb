' Holds one customer or supplier main address in two sets of fields: the values read from the
' ledger record and the new values gathered from import tags. During import, ResetAllCache clears
' both sets, ImportSetFieldValues fills the new set tag by tag, and the ImportProcess methods read
' the stored address, compare all eight fields and write the new ones back through Update with a
' retry loop run by the shared exception handler. For export, GetTagValueCust and GetTagValueSupp
' load an account's address once per id and answer tag lookups from that cache. A second class
' writes one extracted template row per delivery address of a customer.
Imports Sage.Manufacturing.Utils
Imports Sage.ObjectStore

Public Class SageLine200custSuppAddress
    ''' <summary>
    ''' AddDbKey is the account id whose address is currently cached; the LoadAddressForAccount
    ''' methods reload only when it changes. haveAReasonToProcess is set by any imported tag and
    ''' cleared by ResetAllCache.
    ''' </summary>
    Private AddDbKey As Long = 0, AccPrefix As String = "", haveAReasonToProcess As Boolean = False

    ''' <summary>
    ''' Values as read from the ledger record; GetTagValue and RecordToText report these.
    ''' </summary>
    Public add1 As String = "", add2 As String = "", add3 As String = "", add4 As String = ""
    Public City As String = "", County As String = "", Postcode As String = "", Country As String = ""
    ''' <summary>
    ''' Values gathered from import tags; they are compared with the read set and written to the
    ''' record.
    ''' </summary>
    Public new_add1 As String = "", new_add2 As String = "", new_add3 As String = "", new_add4 As String = ""
    Public new_City As String = "", new_County As String = "", new_Postcode As String = "", new_Country As String = ""

    Public Enum Sage200custSuppContType
        Customer = 0
        Supplier = 1
    End Enum

    ''' <summary>
    ''' Clears both sets, so a field whose tag is not imported for the next record stays empty and
    ''' is written as blank if any other field differs.
    ''' </summary>
    Public Sub ResetAllCache()
        haveAReasonToProcess = False

        add1 = ""
        add2 = ""
        add3 = ""
        add4 = ""

        City = ""
        County = ""
        Postcode = ""
        Country = ""

        new_add1 = ""
        new_add2 = ""
        new_add3 = ""
        new_add4 = ""

        new_City = ""
        new_County = ""
        new_Postcode = ""
        new_Country = ""

    End Sub

    ''' <summary>
    ''' Accepts every tag set without checking it.
    ''' </summary>
    Public Function validateTags() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Any call marks the object as having work, even for a TagID not listed below, which changes
    ''' no field. rValue is never changed, so the result is False for every tag, and DataErrorText
    ''' is not touched.
    ''' </summary>
    Public Function ImportSetFieldValues(ByVal TagID As Long, ByVal CellValue As Object, ByRef DataErrorText As String) As Boolean
        Dim rValue As Boolean = False
        haveAReasonToProcess = True

        Select Case TagID

            Case zenumIDs.SageLineAddress_AddressLine1
                new_add1 = CellValue
            Case zenumIDs.SageLineAddress_AddressLine2
                new_add2 = CellValue
            Case zenumIDs.SageLineAddress_AddressLine3
                new_add3 = CellValue
            Case zenumIDs.SageLineAddress_AddressLine4
                new_add4 = CellValue

            Case zenumIDs.SageLineAddress_City
                new_City = CellValue
            Case zenumIDs.SageLineAddress_County
                new_County = CellValue
            Case zenumIDs.SageLineAddress_PCode
                new_Postcode = CellValue
            Case zenumIDs.SageLineAddress_Country
                ' Country is stored as the name GetName returns for the imported value, not as the
                ' raw cell.
                new_Country = acc.curDB.lookup.countryCode.GetName(CellValue, False)

        End Select

        Return rValue

    End Function


    Public Function PLImportProcessSupplierMainAddress(ByVal CuRef As String, ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier, ByRef DataErrorText As String, ByVal StopAllFlg As Boolean) As Boolean
        Dim rValue As Boolean = False

        AddDbKey = supplier.PLSupplierAccount
        AccPrefix = "SLCustomer"

        ' Reads the current address into the read set first, so the comparison below sees what the
        ' record holds now.
        PLLoadAddressDetailsSupp(supplier)

        ' Or evaluates every operand; any one of the eight fields differing causes all eight new
        ' values to be written. When nothing differs, no Update is made and True is returned.
        If add1 <> new_add1 Or add2 <> new_add2 Or add3 <> new_add3 Or add4 <> new_add4 Or City <> new_City Or County <> new_County Or Postcode <> new_Postcode Or Country <> new_Country Then

            With supplier.MainAddress

                .AddressLine1 = new_add1
                .AddressLine2 = new_add2
                .AddressLine3 = new_add3
                .AddressLine4 = new_add4

                .City = new_City
                .Country = new_Country
                .County = new_County
                .PostCode = new_Postcode

            End With

            Dim TransCaption As Object
            Dim MethodName As String = "Sage.Accounting.PurchaseLedger.Supplier.MainAddress"

            TransCaption = "Update Address " & CuRef

            ' Registers supplier and MethodName with the shared handler before the first Update
            ' attempt; HandleException below is given the same pair.
            acc.exceptionHandler.AddAllowables(supplier, MethodName)

            ' A successful Update leaves at once; a handler result other than 0 retries Update
            ' with DataErrorText kept; result 0 without abort, or any other exception, leaves
            ' after this pass.
            Do
                Try
                    supplier.Update()
                    Exit Do

                Catch ex As Sage.Accounting.Exceptions.SageAccountingException

                    Dim abortImportFlg As Boolean = False
                    Dim retusr As Integer = acc.exceptionHandler.HandleException(supplier, MethodName, CStr(TransCaption), ex, DataErrorText, abortImportFlg, "")
                    Select Case retusr

                        Case 0
                            ' We can abort and return false all the way back up
                            ' through the call stack
                            If abortImportFlg Then
                                rValue = False
                                ' Exit Function without assigning the function name returns the
                                ' Boolean default, False, which is how the abort reaches the
                                ' caller.
                                Exit Function
                            End If

                        Case Else
                            ' retain DataErrorText and retry
                            Continue Do

                    End Select
                Catch ex As Exception
                    ' Other exceptions are reported only through DataErrorText; the function still
                    ' returns True.
                    DataErrorText = "The Address could not be written. " & ex.Message

                End Try
                Exit Do
            Loop

        End If

        ' True is returned when nothing changed, when the write succeeded and when it failed with
        ' a recorded message; only the abort path returns False.
        Return True

    End Function

    ''' <summary>
    ''' Same read, compare, write and retry steps as the supplier version, applied to a sales ledger
    ''' customer's main address.
    ''' </summary>
    Public Function SLImportProcessCustomerMainAddress(ByVal CuRef As String, ByVal customer As Sage.Accounting.SalesLedger.Customer, ByRef DataErrorText As String, ByVal StopAllFlg As Boolean) As Boolean

        Dim rValue As Boolean = False

        AddDbKey = customer.SLCustomerAccount
        AccPrefix = "SLCustomer"

        SLLoadAddressDetailsCust(customer)

        If add1 <> new_add1 Or add2 <> new_add2 Or add3 <> new_add3 Or add4 <> new_add4 Or City <> new_City Or County <> new_County Or Postcode <> new_Postcode Or Country <> new_Country Then

            With customer.MainAddress

                .AddressLine1 = new_add1
                .AddressLine2 = new_add2
                .AddressLine3 = new_add3
                .AddressLine4 = new_add4

                .City = new_City
                .Country = new_Country
                .County = new_County
                .PostCode = new_Postcode

            End With

            Dim TransCaption As Object
            Dim MethodName As String = "Sage.Accounting.SalesLedger.Customer.MainAddress"

            TransCaption = "Update Address " & CuRef

            acc.exceptionHandler.AddAllowables(customer, MethodName)

            Do
                Try
                    customer.Update()
                    Exit Do

                Catch ex As Sage.Accounting.Exceptions.SageAccountingException

                    Dim abortImportFlg As Boolean = False
                    ' Update is retried for as long as this returns non-zero; a 0 with
                    ' abortImportFlg set ends the function with False.
                    Dim retusr As Integer = acc.exceptionHandler.HandleException(customer, MethodName, CStr(TransCaption), ex, DataErrorText, abortImportFlg, "")
                    Select Case retusr

                        Case 0
                            ' We can abort and return false all the way back up
                            ' through the call stack
                            If abortImportFlg Then
                                rValue = False
                                Exit Function
                            End If

                        Case Else
                            ' retain DataErrorText and retry
                            Continue Do

                    End Select
                Catch ex As Exception
                    DataErrorText = "The Address could not be written. " & ex.Message

                End Try
                Exit Do
            Loop

        End If

        Return True

    End Function


    ''' <summary>
    ''' Copies all eight fields of the supplier's main address, City and County included, into the
    ''' read set; used by the import path.
    ''' </summary>
    Private Function PLLoadAddressDetailsSupp(ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier) As Boolean

        Dim rValue As Boolean = False
        Dim readOK As Boolean = False

        With supplier.MainAddress


            add1 = .AddressLine1
            add2 = .AddressLine2
            add3 = .AddressLine3
            add4 = .AddressLine4

            City = .City
            Country = .Country
            County = .County
            Postcode = .PostCode

        End With
        Return True

    End Function

    ''' <summary>
    ''' Copies all eight fields of the customer's main address into the read set; used by both the
    ''' import and the export path.
    ''' </summary>
    Private Function SLLoadAddressDetailsCust(ByVal customer As Sage.Accounting.SalesLedger.Customer) As Boolean

        Dim rValue As Boolean = False
        Dim readOK As Boolean = False


        With customer.MainAddress

            add1 = .AddressLine1
            add2 = .AddressLine2
            add3 = .AddressLine3
            add4 = .AddressLine4

            City = .City
            Country = .Country
            County = .County
            Postcode = .PostCode

        End With
        Return True
    End Function

    ''' <summary>
    ''' Reloads only when _addID differs from the cached AddDbKey, so two lookups for id 5 read the
    ''' record once. Only the id is compared, so a customer and a supplier with the same id share
    ''' the cached values. A reload also clears the new set through ResetAllCache.
    ''' </summary>
    Public Function LoadAddressForAccountCust(ByVal customer As Sage.Accounting.SalesLedger.Customer, ByVal _addID As Long) As Boolean
        Dim rValue As Boolean = False
        If AddDbKey <> _addID Then
            AccPrefix = "SLCustomer"
            AddDbKey = _addID
            ResetAllCache()
            rValue = SLLoadAddressDetailsCust(customer)

        Else
            rValue = True
        End If
        Return rValue
    End Function

    ''' <summary>
    ''' Supplier counterpart of the customer loader, reading through LoadAddressDetailsSupp.
    ''' </summary>
    Public Function LoadAddressForAccountSupp(ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier, ByVal _addID As Long) As Boolean
        Dim rValue As Boolean = False
        If AddDbKey <> _addID Then
            AccPrefix = "PLSupplier"
            AddDbKey = _addID
            ResetAllCache()
            rValue = LoadAddressDetailsSupp(supplier)

        Else
            rValue = True
        End If
        Return rValue
    End Function

    ''' <summary>
    ''' Unlike PLLoadAddressDetailsSupp, City and County are read only when the system uses
    ''' segmented addresses; otherwise they keep the empty value ResetAllCache gave them.
    ''' </summary>
    Private Function LoadAddressDetailsSupp(ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier) As Boolean

        Dim rValue As Boolean = False
        Dim readOK As Boolean = False

        With supplier.MainAddress


            add1 = .AddressLine1
            add2 = .AddressLine2
            add3 = .AddressLine3
            add4 = .AddressLine4
            If acc.curDB.sysSettings.UseSegmentedAddress() Then
                City = .City
                County = .County
            End If
            Country = .Country
            Postcode = .PostCode

        End With
        Return True

    End Function

    ''' <summary>
    ''' Returns "" only if loading fails; both shown loaders return True, so the cached tag value is
    ''' returned.
    ''' </summary>
    Public Function GetTagValueCust(ByVal customer As Sage.Accounting.SalesLedger.Customer, AccountID As Long, ByVal TagID As Long) As String

        If LoadAddressForAccountCust(customer, AccountID) Then
            Return GetTagValue(TagID)
        End If

        Return ""

    End Function

    Public Function GetTagValueSupp(ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier, AccountID As Long, ByVal TagID As Long) As String

        If LoadAddressForAccountSupp(supplier, AccountID) Then
            Return GetTagValue(TagID)
        End If

        Return ""

    End Function

    ''' <summary>
    ''' A TagID not listed leaves rvalue Nothing, which becomes "" at the end.
    ''' </summary>
    Private Function GetTagValue(ByVal TagID As Long) As String
        Dim rvalue As Object = Nothing
        Select Case TagID

            Case zenumIDs.SageLineAddress_AddressLine1
                rvalue = add1
            Case zenumIDs.SageLineAddress_AddressLine2
                rvalue = add2
            Case zenumIDs.SageLineAddress_AddressLine3
                rvalue = add3
            Case zenumIDs.SageLineAddress_AddressLine4
                rvalue = add4

            Case zenumIDs.SageLineAddress_City
                rvalue = City
            Case zenumIDs.SageLineAddress_County
                rvalue = County
            Case zenumIDs.SageLineAddress_PCode
                rvalue = Postcode
            Case zenumIDs.SageLineAddress_Country

                Dim code As String = ""
                Dim name As String = ""
                Dim id As String = ""

                ' When the stored Country validates by id or name, the result is the returned
                ' code, a comma and space, then the stored Country, e.g. code "XX" with Country
                ' "Spain" gives "XX, Spain"; otherwise Country alone.
                If acc.curDB.lookup.countryCode.validateByIdOrName(Country, name, code, id) Then
                    rvalue = code & ", " & Country
                Else
                    rvalue = Country
                End If

        End Select
        If IsNothing(rvalue) Then rvalue = ""
        Return rvalue
    End Function

    ''' <summary>
    ''' Dumps the read set, not the new values, as indented Label:value lines each ending in CRLF.
    ''' </summary>
    Public Function RecordToText() As String
        Dim rString As String = ""
        rString = rString & "    Add1:" & add1 & vbCrLf
        rString = rString & "    Add2:" & add2 & vbCrLf
        rString = rString & "    Add3:" & add3 & vbCrLf
        rString = rString & "    Add4:" & add4 & vbCrLf
        rString = rString & "    City:" & City & vbCrLf
        rString = rString & "    County:" & County & vbCrLf
        rString = rString & "    Postcode:" & Postcode & vbCrLf
        rString = rString & "    Country:" & Country & vbCrLf
        Return rString
    End Function
End Class

Public Class SageLineLine200CustDel

    ''' <summary>
    ''' Writes one template row per delivery address of the customer, filling every defined template
    ''' tag for that row.
    ''' </summary>
    Public Sub ExtractLines(ByVal Account As String, ByVal customer As Sage.Accounting.SalesLedger.Customer, ByVal TagID As Long)

        Dim MyCustomerDelivAdd As New Sage.Accounting.SOP.CustDeliveryAddresses
        ' Delivery addresses are filtered by the customer's SLCustomerAccount key; Find must run
        ' before the loop enumerates the results.
        MyCustomerDelivAdd.Query.Filters.Add(New Sage.ObjectStore.Filter("CustomerDbKey", customer.SLCustomerAccount))

        Dim i As Long = 0
        MyCustomerDelivAdd.Find()
        For Each MyCustomerDelivAddress As Sage.Accounting.SOP.CustDeliveryAddress In MyCustomerDelivAdd

            Dim x As Long = MyCustomerDelivAdd.Count

            ' Each row is framed by RowExtractStartRowProcess here and by RowExtractCRCWrite,
            ' RowExtractEndRowProcess and RowExtractNext after the tag loop, in that order.
            templateStructure.RowExtractStartRowProcess()

            ' Every tag definition is visited for each address; tags not matched by a case below
            ' fall to the generic field read.
            For Each kvp As System.Collections.Generic.KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList

                With kvp.Value

                    Select Case .TagID

                        Case zenumIDs.SageLineCrDBR_ref
                            templateStructure.RowExtractTagSet(.TagID, Account, True)

                        Case zenumIDs.SageLineCrDBAddress_Postcode
                            templateStructure.RowExtractTagSet(.TagID, MyCustomerDelivAddress.PostCode, True)
                        Case zenumIDs.SageLineCrDBAddress_Country

                            Dim cod As String = acc.curDB.lookup.countryCode.GetCodeAndNameByID(MyCustomerDelivAddress.CountryCodeDbKey, False)

                            ' A lookup result containing #INVALID, in any letter case, is written
                            ' as blank.
                            If InStr(cod, "#INVALID", CompareMethod.Text) > 0 Then cod = ""
                            templateStructure.RowExtractTagSet(.TagID, cod, True)

                        Case zenumIDs.SageLineCrDBAddress_TaxCode

                            Dim delVatCodeName As String
                            Dim delVatCode As Long

                            delVatCode = MyCustomerDelivAddress.TaxCode.Code
                            ' Written as the numeric code, a comma and space, then the VAT name
                            ' for that code.
                            delVatCodeName = delVatCode & ", " & acc.curDB.vat.GetName(delVatCode)

                            templateStructure.RowExtractTagSet(.TagID, delVatCodeName, True)

                        Case zenumIDs.SageLineCrDBLineDefault

                            Dim st As String = ""
                            ' The default delivery address shows YES; every other address shows
                            ' blank.
                            If MyCustomerDelivAddress.ThisIsDefaultAddress Then st = "YES"

                            templateStructure.RowExtractTagSet(.TagID, st, True)

                        Case zenumIDs.SageLineCrDBLineADBkey


                            templateStructure.RowExtractTagSet(.TagID, CLng(MyCustomerDelivAddress.CustDeliveryAddress), True)


                        Case Else
                            ' Remaining tags are read straight from the record field named by
                            ' SQLName; a tag marked for manual extraction or with no SQL name gets
                            ' no value set here.
                            If Not .ProcessManuallyExtract And .SQLName <> "" Then
                                templateStructure.RowExtractTagSet(.TagID, MyCustomerDelivAddress.Fields(.SQLName).Value, True)
                            End If

                    End Select

                End With
            Next

            templateStructure.RowExtractCRCWrite(0)
            templateStructure.RowExtractEndRowProcess()
            templateStructure.RowExtractNext()

            i = i + 1
        Next

    End Sub


End Class
