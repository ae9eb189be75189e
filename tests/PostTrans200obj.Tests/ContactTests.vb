Imports Xunit
Imports PostTrans200obj

''' <summary>Customer and supplier contact templates, imported behind the Import button's licence check.</summary>
Public Class ContactTests
    ''' <summary>Customer contact import: a new contact of its customer with its e-mail, the next import skipping the row through its checksum.</summary>
    <Fact>
    Public Sub CustomerContactImportAddsAContactAndSkipsTheUnchangedRow()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200CUSTCONT", "CcPosted,CcCRC,CcAccount,CcSalutation,CcFirstName,CcLastName,CcEmail1")
        MasterDataTests.SetRow(ws, 5, 3, "ABC001", "Ms", "Ann", "Walker", "ann@abc.example")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("UPDATED", MasterDataTests.Cell(ws, 5, 1)) ' the row updates an existing account
        Dim contact = New Sage.Accounting.SalesLedger.CustomerContacts().Cast(Of Sage.Accounting.SalesLedger.CustomerContact)().Last()
        Assert.Equal("Ann|Walker", contact.FirstName & "|" & contact.LastName)
        Assert.Contains("ann@abc.example", CType(contact.Emails, IEnumerable).Cast(Of Sage.Accounting.SalesLedger.CustomerContactValue)().Select(Function(v) CStr(v.Value)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("nothing has changed"))
    End Sub

    ''' <summary>Supplier contact import: a new contact of its supplier with its telephone, the next import skipping the row through its checksum.</summary>
    <Fact>
    Public Sub SupplierContactImportAddsAContactAndSkipsTheUnchangedRow()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200SUPPCONT", "ScPosted,ScCRC,ScAccount,ScSalutation,ScFirstName,ScLastName,ScPhone1")
        MasterDataTests.SetRow(ws, 5, 3, "SUP001", "Mr", "Bob", "Parts", "01234 567890")
        Dim seen = MasterDataTests.ImportSheet("OK", "Yes")
        Assert.Equal("UPDATED", MasterDataTests.Cell(ws, 5, 1)) ' the row updates an existing account
        Dim contact = New Sage.Accounting.PurchaseLedger.SupplierContacts().Cast(Of Sage.Accounting.PurchaseLedger.SupplierContact)().Last()
        Assert.Equal("Bob|Parts", contact.FirstName & "|" & contact.LastName)
        Assert.Contains("01234 567890", CType(contact.Telephones, IEnumerable).Cast(Of Sage.Accounting.PurchaseLedger.SupplierContactValue)().Select(Function(v) CStr(v.ValueSubscriberNumber)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("nothing has changed"))
    End Sub

    ''' <summary>Customer contact import with the default-contact column holding YES, as the extract writes it: the row's contact is added.</summary>
    <Fact>
    Public Sub CustomerContactImportTakesTheDefaultContactColumnAsExtracted()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200CUSTCONT", "CcPosted,CcCRC,CcAccount,CcDefaultContact,CcSalutation,CcFirstName,CcLastName")
        MasterDataTests.SetRow(ws, 5, 3, "ABC001", "YES", "Ms", "Eve", "Dale")
        MasterDataTests.ImportSheet("OK", "Yes")
        Dim contact = New Sage.Accounting.SalesLedger.CustomerContacts().Cast(Of Sage.Accounting.SalesLedger.CustomerContact)().Last()
        Assert.Equal("Eve|Dale", contact.FirstName & "|" & contact.LastName)
    End Sub

    ''' <summary>Customer contact extract (Extract button, customer criteria answered Extract): the contacts written with their salutations and checksums, so importing the unchanged sheet changes nothing.</summary>
    <Fact>
    Public Sub CustomerContactExtractWritesTheContactsWithChecksumsThatReimportUnchanged()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200CUSTCONT", "CcPosted,CcCRC,CcAccount,CcSalutation,CcFirstName,CcLastName,CcEmail1")
        MasterDataTests.SetRow(ws, 5, 3, "ABC001", "Ms", "Cara", "Hill", "cara@abc.example")
        MasterDataTests.ImportSheet("OK", "Yes")
        CType(ws.Range("A5:H8"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("Extract", "OK")
        Dim rows = Enumerable.Range(5, 20).Where(Function(r) MasterDataTests.Cell(ws, r, 3) <> "").ToList()
        Assert.Contains("Ms|Cara|Hill|cara@abc.example", rows.Select(Function(r) String.Join("|", Enumerable.Range(4, 4).Select(Function(k) MasterDataTests.Cell(ws, r, k)))))
        Assert.All(rows, Sub(r) Assert.StartsWith("_01", MasterDataTests.Cell(ws, r, 2)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub

    ''' <summary>Supplier contact extract (Extract button, supplier criteria answered Extract): the contacts written with their salutations and checksums, so importing the unchanged sheet changes nothing.</summary>
    <Fact>
    Public Sub SupplierContactExtractWritesTheContactsWithChecksumsThatReimportUnchanged()
        Dim ws = StockAndDeliveryAddressTests.TemplateSheet("SAGE200SUPPCONT", "ScPosted,ScCRC,ScAccount,ScSalutation,ScFirstName,ScLastName,ScPhone1")
        MasterDataTests.SetRow(ws, 5, 3, "SUP001", "Mr", "Dan", "Stone", "0113 000111")
        MasterDataTests.ImportSheet("OK", "Yes")
        CType(ws.Range("A5:H8"), Excel.Range).ClearContents()
        Dim seen = MasterDataTests.Extract("Extract", "OK")
        Dim rows = Enumerable.Range(5, 20).Where(Function(r) MasterDataTests.Cell(ws, r, 3) <> "").ToList()
        Assert.Contains("Mr|Dan|Stone|0113 000111", rows.Select(Function(r) String.Join("|", Enumerable.Range(4, 4).Select(Function(k) MasterDataTests.Cell(ws, r, k)))))
        Assert.All(rows, Sub(r) Assert.StartsWith("_01", MasterDataTests.Cell(ws, r, 2)))

        seen = MasterDataTests.ImportSheet("OK", "No")
        Assert.Contains(seen, Function(s) s.Contains("Imported 0 new, 0 updated records") AndAlso s.Contains("nothing has changed"))
    End Sub
End Class
