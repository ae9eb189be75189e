Imports Xunit
Imports PostTrans200obj

''' <summary>Accounts imported with their default contact, extracted back, and read by the header jobs.</summary>
Public Class AccountContactTests
    Private Shared Function ContactNames(ByVal prefix As String, ByVal code As String) As String()
        Dim account As Object = If(prefix = "Cu", CObj((New Sage.Accounting.SalesLedger.Customers)(code)), (New Sage.Accounting.PurchaseLedger.Suppliers)(code))
        Return CType(account.Contacts, IEnumerable).Cast(Of Object)().Select(Function(c) CStr(c.FirstName & " " & c.LastName)).ToArray()
    End Function

    ''' <summary>
    ''' Customer and supplier import with contact columns and no salutation column: the new account's default
    ''' contact takes the row's contact (no salutation question, address line 2 kept), a changed row updates
    ''' that contact, and the extract gives the contact columns back.
    ''' </summary>
    <Theory>
    <InlineData("SAGE200CUST", "Cu")>
    <InlineData("SAGE200SUPP", "Su")>
    Public Sub AccountImportFillsTheDefaultContactThatTheExtractGivesBack(ByVal typeCode As String, ByVal p As String)
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet(typeCode, String.Join(",", {"Posted", "CRC", "Code", "Name", "Add1", "Add2", "FirstName", "LastName", "Phone1", "Email1"}.Select(Function(t) p & t)))
        Dim code = "QUA" & p.ToUpper()
        MasterDataTests.SetRow(ws, 5, 3, code, "Quay Traders", "2 Wharf Road", "Quay", "Ida", "Moss", "01482 000111", "ida@quay.example")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes", "Proceed")
        Assert.DoesNotContain(seen, Function(s) s.Contains("Salucation"))
        Assert.Equal({"POSTED", "Quay"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 5, 6)})
        Assert.Equal({"Ida Moss"}, ContactNames(p, code))

        MasterDataTests.SetRow(ws, 5, 7, "Ivy")
        MasterDataTests.ImportSheet("OK", "Yes", "Proceed")
        Assert.Equal({"UPDATED", "Quay"}, {MasterDataTests.Cell(ws, 5, 1), MasterDataTests.Cell(ws, 5, 6)})
        Assert.Equal({"Ivy Moss"}, ContactNames(p, code))

        CType(ws.Range("A5:J8"), Excel.Range).ClearContents()
        MasterDataTests.Extract("Extract", "OK")
        Dim row = Enumerable.Range(5, 20).First(Function(r) MasterDataTests.Cell(ws, r, 3) = code)
        Assert.Equal("2 Wharf Road|Quay|Ivy|Moss|01482 000111|ida@quay.example", String.Join("|", Enumerable.Range(5, 6).Select(Function(k) MasterDataTests.Cell(ws, row, k))))
    End Sub

    ''' <summary>Customer and supplier import: a row whose only change is address line 3 writes that line to the account.</summary>
    <Theory>
    <InlineData("SAGE200CUST", "Cu")>
    <InlineData("SAGE200SUPP", "Su")>
    Public Sub AccountImportWritesAChangedAddressLine3(ByVal typeCode As String, ByVal p As String)
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet(typeCode, String.Join(",", {"Posted", "CRC", "Code", "Name", "Add1", "Add3"}.Select(Function(t) p & t)))
        Dim code = "LNE" & p.ToUpper()
        MasterDataTests.SetRow(ws, 5, 3, code, "Lane Traders", "3 Mill Lane", "Old Town")
        MasterDataTests.ImportSheet("OK", "Yes", "Proceed")
        MasterDataTests.SetRow(ws, 5, 6, "New Town")
        MasterDataTests.ImportSheet("OK", "Yes", "Proceed")
        Dim account As Object = If(p = "Cu", CObj((New Sage.Accounting.SalesLedger.Customers)(code)), (New Sage.Accounting.PurchaseLedger.Suppliers)(code))
        Assert.Equal("New Town", CStr(account.MainAddress.AddressLine3))
    End Sub

    ''' <summary>
    ''' The delivery-address pick on a customer the test imports with its contact and two named delivery addresses: a double-click on a
    ''' delivery cell stops at the look-up's licence check; behind it the account step finds the customer with
    ''' the company's country, and the delivery pick (as the header fill after the account look-up runs it, A1
    ''' settings 20 and 21) lists the invoice address and both delivery addresses and writes the chosen one into
    ''' the Del* cells and its name in THPostalName (tag 229, where this fill writes the address's PostalName), with the default contact's name and telephone in the account cells.
    ''' </summary>
    <Fact>
    Public Sub ChosenDeliveryAddressOfAnImportedCustomerIsWrittenToTheHeader()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200CUST", "CuPosted,CuCRC,CuCode,CuName,CuFirstName,CuLastName,CuPhone1")
        MasterDataTests.SetRow(ws, 5, 3, "DOC001", "Dockside Ltd", "Ola", "Reed", "01482 222333")
        MasterDataTests.ImportSheet("OK", "Yes", "Proceed")
        ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200CUSTDEL", "CdPosted,CdCRC,CdAccount,CdName,CdAdd1,CuDelPostcode")
        MasterDataTests.SetRow(ws, 5, 3, "DOC001", "Yard", "7 Dock Lane", "HU7 7DL")
        MasterDataTests.SetRow(ws, 6, 3, "DOC001", "Shop", "9 Basin Row", "HU9 9BR")
        MasterDataTests.ImportSheet("OK", "Yes")
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=SO", "THAccCode=DOC001", "THAccContact=", "THAccPhone=", "THPostalName=", "THDelAdd1=", "THDelPostcode=", "|TLStock^"))
        Try
            Using d As New DialogAnswers("OK"), p As New PickRow()
                EngineHost.App.DoubleClickCell("C7")
                EventJobsTests.Pump(20)
                Assert.Contains(d.Seen, Function(s) s.StartsWith("Failed to talk to Registration Server"))
            End Using
            Dim header As New Sage200ImportTransHeader
            Assert.False(header.GetAccountAndTransTypeIfNeedBe(False, Globals.transHeaderMappings.LastCellRef, "", 7, False, "", True, False))
            Assert.Equal("GB", header.AccCountryCode)

            Dim basin = New Sage.Accounting.SOP.CustDeliveryAddresses().Cast(Of Sage.Accounting.SOP.CustDeliveryAddress)().Single(Function(a) a.AddressLine1 = "9 Basin Row")
            Globals.a1SheetSettings.SetSettingA1(20, True, zA1SheetSettings.a1DataTypes.a1boolean)
            Globals.a1SheetSettings.SetSettingA1(21, True, zA1SheetSettings.a1DataTypes.a1boolean)
            Using p As New PickRow(CStr(CLng(basin.CustDeliveryAddress))), d As New DialogAnswers("OK")
                Globals.message.sendCommand2("AndFillInOtherHeaderValues", "CUST", "DOC001, Dockside Ltd")
                EventJobsTests.Pump(30)
                Assert.Equal(3, p.Rows.Count)
            End Using
            Dim sheet = wb.ActiveSheet
            Assert.Equal({"Ola Reed", "01482 222333", "Shop", "9 Basin Row", "HU9 9BR"}, {sheet.Range("C5").Text, Trim(sheet.Range("C6").Text), sheet.Range("C7").Text, sheet.Range("C8").Text, sheet.Range("C9").Text})
        Finally
            wb.Close(False)
        End Try
    End Sub
End Class
