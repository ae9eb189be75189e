Imports Xunit
Imports PostTrans200obj

''' <summary>
''' Jobs the add-in runs on Excel events: cell look-ups, double-click drill-downs, printing posted
''' documents, next sheet. Typed look-ups stop at the licence check here (its server can't be reached), so
''' their tests begin behind it, at the look-up classes the check guards, and hand the chosen code on as the
''' look-up does (queued cell writes and the PASTE / AndFillInOtherHeaderValues / EXTRACTLINE messages).
''' </summary>
Public Class EventJobsTests
    Const Settings As String = ",F,F,F,F,F,F,F,F,F,T,T,F,T,T,T,T,T,T,T,F,T,F,F,F,F,F,F,F,T,F,T,T,T,T,F,T,0,T,F,T,,,*.csv,,,Comma,Lf,T,None,,T,,,T,F,F,F,F,F,F,F,F,,,,,,,,,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,F,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,T,F,"

    ''' <summary>Typing into a look-up cell raises SheetChange; the look-up runs its licence check, which can't reach its server here and says so, and the typed text stays.</summary>
    <Fact>
    Public Sub TypedLookupStopsAtTheLicenceCheckWithItsMessage()
        Dim wb = EngineHost.Open(Book("THTransactionType=SI", "THAccCode=", "|TLStock^"))
        Try
            Using d As New DialogAnswers("OK"), p As New PickRow()
                EngineHost.App.TypeIntoCell("C4", "AB")
                Pump(20)
                Assert.Contains(d.Seen, Function(s) s.StartsWith("Failed to talk to Registration Server"))
            End Using
            Assert.Equal("AB", wb.ActiveSheet.Range("C4").Text)
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>The company look-up has no licence check: typing part of the company code into THCompany runs it whole, and the code is written back.</summary>
    <Fact>
    Public Sub TypedCompanyLookupWritesTheCompanyBack()
        Dim wb = OpenConnected(Book("THCompany=", "THTransactionType=SI", "|TLStock^"))
        Try
            Using d As New DialogAnswers("OK"), p As New PickRow("HARB01")
                EngineHost.App.TypeIntoCell("C3", "HAR")
                Pump(20)
            End Using
            Assert.Equal("HARB01, Harbour Joinery Ltd", wb.ActiveSheet.Range("C3").Text)
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Account look-up in the header: "AB" matches two customers, the pick list shows both, the chosen one goes back into the cell and the account's header values are filled.</summary>
    <Fact>
    Public Sub AccountLookupPicksACustomerAndFillsTheHeader()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=", "THAccName=", "THAccAdd1=", "THAccContact=", "|TLStock^"))
        Try
            AddCustomer("ABD002", "Abbey Doors Ltd")
            Dim picked As String
            Using p As New PickRow("ABD002")
                picked = Globals.acc.curDB.customer.SearchForTyedSoFar(False, "AB", "Search for Customer", True)
                Assert.Equal({"ABC001", "ABD002"}, p.Rows)
            End Using
            Assert.Equal("ABD002, Abbey Doors Ltd", picked)
            Globals.updateCellsAfterLookup.AddCellToWriteTo(4, 3, picked)
            Globals.message.sendCommand("PASTE")
            Globals.message.sendCommand2("AndFillInOtherHeaderValues", "CUST", picked)
            Using d As New DialogAnswers("OK")
                Pump(20)
            End Using
            Dim ws = wb.ActiveSheet
            Assert.Equal("ABD002, Abbey Doors Ltd", ws.Range("C4").Text)
            Assert.Equal("Abbey Doors Ltd", ws.Range("C5").Text)
            Assert.Equal("1 Quay Street", ws.Range("C6").Text)
            Assert.Equal("Ann Abbey", ws.Range("C7").Text)
            ' a supplier code typed in full is its one match: no list, the code comes straight back
            Assert.Equal("SUP001, Parts Direct Ltd", Globals.acc.curDB.supplier.SearchForTyedSoFar(False, "SUP001", "Search for Supplier", True))
            Assert.Equal("", Globals.acc.curDB.customer.SearchForTyedSoFar(False, "ZZ", "Search for Customer", True))
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Nominal look-up on a line: "40" lists both sales accounts, the chosen one is written back into the typed cell; cost centre and department lists come from the company.</summary>
    <Fact>
    Public Sub NominalLookupPicksAnAccountAndWritesItBack()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^|TLNomCode^", "||40"))
        Try
            Dim db = Globals.acc.curDB
            Dim picked As String
            Using p As New PickRow("4010")
                picked = db.gl.SearchForTyedSoFar(False, "40", "Select Nominal", True, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "")
                Assert.Equal({"4000", "4010"}, p.Rows)
            End Using
            Assert.Equal("4010, Sales - Services", picked)
            Paste(30, 3, picked)
            Assert.Equal("4010, Sales - Services", wb.ActiveSheet.Range("C30").Text)
            Using p As New PickRow("WKS")
                Assert.Equal("WKS, Workshop", db.gl.lookup.department.SearchForTyedSoFar(False, " ", "Select Department", True, -1, False))
                Assert.Equal({"", "SAL", "WKS"}, p.Rows)
            End Using
            ' one cost centre starts with "P": no list, it comes straight back
            Assert.Equal("PRD, Production", db.gl.lookup.costCentre.SearchForTyedSoFar(False, "P", "Select Cost Centre", True, -1, False))
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Nominal report category look-up: a typed word lists every category whose name holds it, also those whose codes are apart.</summary>
    <Fact>
    Public Sub NominalCategoryLookupListsEveryNameMatch()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^"))
        Try
            For Each c In {"QA|Quay plant", "QB|Other", "QC|Quay stores"}
                Dim rec As New Sage.Accounting.NominalLedger.NominalCategory With {.Code = c.Split("|"c)(0), .Description = c.Split("|"c)(1)}
                rec.Update()
            Next
            Dim categories = Globals.acc.curDB.gl.lookup.nominalCategory
            categories.ResetAllCache()
            Using p As New PickRow("QC")
                Assert.Equal("QC, Quay stores", categories.SearchForTyedSoFar(False, "quay", "Select Category", True))
                Assert.Equal({"QA", "QC"}, p.Rows)
            End Using
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Stock look-up: the typed part finds the one matching item and it is written back; the warehouse look-up finds the warehouse; an unknown code finds nothing.</summary>
    <Fact>
    Public Sub StockLookupFindsTheItemAndWarehouse()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^|TLLoc^", "|WID|HO"))
        Try
            Dim db = Globals.acc.curDB
            Dim stock = db.stock.SearchForTyedSoFar(False, "WID", "Select Stock", True, False, False, False, 0)
            Assert.Equal("WIDGET01, Widget", stock)
            Paste(30, 2, stock)
            Assert.Equal("WIDGET01, Widget", wb.ActiveSheet.Range("B30").Text)
            Assert.Equal("HOME, Home warehouse", db.stock.lookup.location.SearchForTyedSoFar(False, "HO", "Select Warehouse", True, 150, False))
            Assert.Equal("", db.stock.SearchForTyedSoFar(False, "NOSUCH", "Select Stock", True, False, False, False, 0))
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Tax and currency look-ups: " " (a words search) lists every tax code, a typed word every code whose name holds it, "E" lists the currencies whose code starts so; the chosen ones come back as "code, name".</summary>
    <Fact>
    Public Sub TaxAndCurrencyLookupsListTheCompanyCodes()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^|TLTaxCode^"))
        Try
            Dim db = Globals.acc.curDB
            Using p As New PickRow("1")
                Assert.Equal("1, Standard rate", db.vat.SearchForTyedSoFar(False, " ", "Select Tax", True, False, False, False))
                Assert.Equal({"0", "1", "2", "5"}, p.Rows)
            End Using
            Using p As New PickRow("5")
                Assert.Equal("5, Reduced rate", db.vat.SearchForTyedSoFar(False, "rate", "Select Tax", True, False, False, False))
                Assert.Equal({"0", "1", "5"}, p.Rows)
            End Using
            Using p As New PickRow("EUR")
                Assert.Equal("EUR, Euro", db.currency.SearchForTyedSoFar(False, "E", "Select Currency", True, False, False))
                Assert.Equal("Select Currency", p.Title)
            End Using
            Using p As New PickRow("FR")
                Assert.Equal("FR, France", db.lookup.countryCode.SearchForTyedSoFar(False, " ", "Select Country", True, -1, False))
                Assert.Equal({"GB", "IE", "FR", "DE", "US"}, p.Rows)
            End Using
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Double-click on the account header cell: the ledger window opens on that customer with its posted transactions.</summary>
    <Fact>
    Public Sub DoubleClickOnTheAccountShowsItsLedger()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^"))
        Try
            Dim cust = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew()("ABC001")
            Sage.ObjectStore.Posting.SalesEntry(cust, 8, "INV-7001", "PO-77", Date.Today, Nothing, 100D, 20D, 1D, Sage.ObjectStore.Posting.NextUrn(), Nothing)
            Using w As New WindowReader("frmShowLedger"), d As New DialogAnswers("OK")
                EngineHost.App.DoubleClickCell("C4")
                Pump(40)
                Assert.True(w.Seen, "ledger window shown")
                Assert.Contains(w.Rows, Function(r) r.Contains("PO-77") AndAlso r.Contains("120"))
            End Using
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Double-click on the account header cell, then the ledger window's Orders tab with "Show O/S" ticked as it opens: the customer's live order is listed, its completed one is not.</summary>
    <Fact>
    Public Sub TheLedgerOrdersTabShowsOnlyOutstandingOrders()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^"))
        Try
            Dim nos As New List(Of Long)
            For Each s In {Sage.Accounting.OrderProcessing.DocumentStatusEnum.Live, Sage.Accounting.OrderProcessing.DocumentStatusEnum.Complete}
                Dim order As New Sage.Accounting.SOP.SOPOrder With {.Customer = (New Sage.Accounting.SalesLedger.Customers)("ABC001"), .DocumentStatus = s}
                order.Update()
                nos.Add(CLng(order.DocumentNo))
            Next
            Dim shown As New List(Of Long)
            Using t = SheetJobsTests.WhenShown("frmShowLedger", Sub(f)
                                                                   SheetJobsTests.Ctl(Of TabControl)(f, "TabControl1").SelectedIndex = 1
                                                                   Pump(5)
                                                                   shown.AddRange(SheetJobsTests.Ctl(Of ListView)(f, "SOheadersListView").Items.Cast(Of ListViewItem)().Select(Function(i) CLng(Val(i.Text))))
                                                                   f.Close()
                                                               End Sub), d As New DialogAnswers("OK")
                EngineHost.App.DoubleClickCell("C4")
                Pump(40)
            End Using
            Assert.Contains(nos(0), shown)
            Assert.DoesNotContain(nos(1), shown)
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Double-click on a stock code in a line: the stock level window shows the item's warehouses.</summary>
    <Fact>
    Public Sub DoubleClickOnAStockLineShowsItsLevels()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^", "|WIDGET01"))
        Try
            Using w As New WindowReader("frmShowStockLevel"), d As New DialogAnswers("OK")
                EngineHost.App.DoubleClickCell("B30")
                Pump(40)
                Assert.True(w.Seen, "stock level window shown")
                Assert.Contains(w.Rows, Function(r) r.Contains("HOME"))
            End Using
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Double-click on a posted line's status: the print options window opens (A1 setting 33), "Print to printer" and Print/Send hand the order to the print server through a request file in PrintSemephore.</summary>
    <Fact>
    Public Sub DoubleClickOnAPostedOrderHandsItToThePrintServer()
        Dim wb = OpenConnected(Book("THTransactionType=SO", "THAccCode=ABC001", "|TLStock^", "|WIDGET01"))
        Dim requests As String = IO.Path.Combine(EngineHost.WorkingDirectory, "PrintSemephore")
        Try
            wb.ActiveSheet.Range("A30").Value = "POSTED:SO12_0"
            Using pr As New PrintOptionsAnswer(), d As New DialogAnswers("OK")
                EngineHost.App.DoubleClickCell("A30")
                Pump(40)
                Assert.Equal("Sales Order SO12", pr.Title)
            End Using
            Dim request = IO.Directory.GetFiles(requests, "p*.txt").Single()
            Dim text = IO.File.ReadAllText(request)
            Assert.Contains("<DocNo>12</DocNo>", text)
            Assert.Contains("<Destination>1</Destination>", text)
            Assert.Contains("<Filename>#SOPOrderAcknowledgement</Filename>", text)
        Finally
            wb.Close(False)
            If IO.Directory.Exists(requests) Then IO.Directory.Delete(requests, True)
        End Try
    End Sub

    ''' <summary>After a clean transaction import the header's next-sheet cells are acted on: THPostNextSheet3 switches to the named sheet, THPostNextSheet switches and presses Import there (the plain sheet has no template type, so Import offers a new template).</summary>
    <Fact>
    Public Sub AfterAnImportTheNextSheetIsSwitchedToOrPosted()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "THPostNextSheet3=Second", "|TLStock^", "@Second"))
        Try
            Using d As New DialogAnswers("OK")
                ImportEnd()
                Pump(10)
                Assert.DoesNotContain(d.Seen, Function(m) m.Contains("Selecting Sheet"))
            End Using
            Assert.Equal("Second", wb.ActiveSheet.Name)
        Finally
            wb.Close(False)
        End Try
        wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "THPostNextSheet=Second", "|TLStock^", "@Second"))
        Try
            Using d As New DialogAnswers("OK", "No"), p As New PickRow()
                ImportEnd()
                Pump(30)
                Assert.Equal("Second", wb.ActiveSheet.Name)
                Assert.Contains(d.Seen, Function(s) s.StartsWith("PostTrans for Sage Line 200 - New Template?"))
            End Using
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Delivery address: a double-click on a delivery header cell runs the look-up's licence check, which stops it here with its message; behind it the customer's addresses are listed (invoice address first) and the chosen delivery address comes back.</summary>
    <Fact>
    Public Sub DeliveryAddressListsTheCustomersAddresses()
        Dim wb = OpenConnected(Book("THTransactionType=SI", "THAccCode=ABC001", "THDelAdd1=", "|TLStock^"))
        Try
            Using d As New DialogAnswers("OK"), p As New PickRow()
                EngineHost.App.DoubleClickCell("C5")
                Pump(20)
                Assert.Contains(d.Seen, Function(s) s.StartsWith("Failed to talk to Registration Server"))
            End Using
            Assert.Equal("", wb.ActiveSheet.Range("C5").Text)
            AddCustomer("ABD002", "Abbey Doors Ltd")
            Dim db = Globals.acc.curDB
            Assert.True(db.customer.GetRecord("ABD002"))
            Dim site As New Sage.Accounting.SOP.CustDeliveryAddress With {.Customer = db.customer.rec, .Description = "Site", .PostalName = "Abbey Doors Yard", .AddressLine1 = "9 Dock Road", .PostCode = "HJ9 9ZZ"}
            site.Update()
            Dim chosen As Sage.Accounting.SOP.CustDeliveryAddress
            Using p As New PickRow(CStr(CLng(site.CustDeliveryAddress)))
                chosen = db.customer.DisplayDeliveryAddresses()
                Assert.Equal("Addresses for ABD002 Abbey Doors Ltd", p.Title)
                Assert.Equal(2, p.Rows.Count)
            End Using
            Assert.Equal("9 Dock Road", chosen.AddressLine1)
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Whole-row fill: a stock code chosen on a stock sheet is handed on as EXTRACTLINE and the row is filled from the item in Sage.</summary>
    <Fact>
    Public Sub ChosenStockCodeFillsTheWholeRow()
        Dim wb = EngineHost.Open("Sage200 Stock.xls")
        Try
            Using p As New PickRow(), d As New DialogAnswers("OK")
                Globals.excelHelper.ExcelInitialise200(EngineHost.App.ActiveWindow, EngineHost.App)
                Assert.True(Globals.templateStructControl.LoadStructure(zStructureControl.loadTypes.loadStructureIfNeeedBe))
                Assert.True(Globals.templateStructControl.connectToAccountsIfNeedBe(Globals.templateStructControl.GetMultiCompanyCode(0), False))
                Dim ws = wb.ActiveSheet
                For Each c In {"D5", "E5", "F5", "G5"}
                    ws.Range(c).Value = ""
                Next
                Dim tag = Globals.templateStructure.tagDefinitions.GetTagByName("StCode", False)
                Call New SageLine200extractLine().processLookUpWholeLine("Sage200stk", "WIDGET01, Widget", 5, 3, tag)
                Pump(20)
                Assert.Equal("WIDGET01", ws.Range("C5").Text)
                Assert.Equal("Widget", ws.Range("D5").Text)
            End Using
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Postcode look-up: with a data key set it opens the address search, whose web service can't be reached here; the search shows the code's own (credits/error) message, nothing is chosen and the typed postcode stays.</summary>
    <Fact>
    Public Sub PostcodeLookupReportsTheUnreachableService()
        Dim xml = "<?xml version=""1.0""?><Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""Customers""><Table>" &
                  "<Row ss:Index=""1""><Cell><Data ss:Type=""String"">CuPosted</Data><Comment><ss:Data>SAGE200CUST&#10;Settings:&#10;&lt;settings&gt;" & Settings & "&lt;/settings&gt;</ss:Data></Comment></Cell>" & Cell(2, "CuCode", Nothing) & Cell(3, "CuName", Nothing) & Cell(4, "CuAdd1", Nothing) & Cell(5, "CuAdd2", Nothing) & Cell(6, "CuAdd3", Nothing) & Cell(7, "CuAdd4", Nothing) & Cell(8, "CuMainPostcode^", Nothing) & "</Row>" &
                  "<Row ss:Index=""5"">" & Cell(2, "ABC001", Nothing) & Cell(8, "HJ1 1AA", Nothing) & "</Row></Table></Worksheet>" &
                  "<Worksheet ss:Name=""PostTransSettings""><Table><Row ss:Index=""140""><Cell ss:Index=""3""><Data ss:Type=""String"">end of settings</Data></Cell></Row></Table></Worksheet></Workbook>"
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "j16_" & Guid.NewGuid().ToString("N") & ".xls")
        IO.File.WriteAllText(file, xml)
        Dim wb = OpenConnected(file)
        Dim key As String = Globals.settings.globalSettings.getSimply_DataKey()
        Try
            Globals.settings.globalSettings.setSimply_DataKey("HJ-TEST-KEY")
            Using d As New DialogAnswers("OK", "Cancel")
                Dim ret = Globals.accLookup.SearchForAddress(5, 8, False, "HJ1 1AA", "CuMainPostcode^")
                Pump(10)
                Assert.Equal("HJ1 1AA", ret)
                Assert.Contains(d.Seen, Function(s) s.StartsWith("Simply Postcode Lookup"))
                Assert.Contains(d.Seen, Function(s) s.StartsWith("PostTrans for Sage Line 200:"))
            End Using
            Assert.Equal("HJ1 1AA", wb.ActiveSheet.Range("H5").Text)
        Finally
            Globals.settings.globalSettings.setSimply_DataKey(key)
            wb.Close(False)
        End Try
    End Sub

    ' ---- helpers ----

    ''' <summary>The end of a clean transaction import as the Import button runs it (structure loaded for the import, header read, next-sheet step, job done).</summary>
    Private Shared Sub ImportEnd()
        Globals.templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton)
        Globals.templateStructControl.ReadTransHeaderStructureAboveTagLineWithValues()
        Call New zTransactionFunctions().PostNextSheetIfNeedBe()
        Globals.templateStructControl.doneJob(zStructureControl.doneJobTypes.actionOnImportButton)
    End Sub

    ''' <summary>Hands a chosen code on as the look-up does: queued for the cell, written by the PASTE message.</summary>
    Private Shared Sub Paste(ByVal row As Integer, ByVal col As Integer, ByVal value As String)
        Globals.updateCellsAfterLookup.AddCellToWriteTo(row, col, value)
        Globals.message.sendCommand("PASTE")
        Pump(10)
    End Sub

    Friend Shared Sub Pump(ByVal ticks As Integer)
        For i = 1 To ticks
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Next
        Application.DoEvents()
    End Sub

    ''' <summary>A transaction workbook made for a run: A1 names the type, header cells "tag=value" from row 3 (label in B, value in C with the tag as comment), "|tags" gives the tag row 28 (from column 2), further "|values" the lines from row 30, "@name" one more sheet.</summary>
    Friend Shared Function Book(ByVal ParamArray parts As String()) As String
        Dim sb As New Text.StringBuilder("<?xml version=""1.0""?><Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""Trans""><Table>")
        sb.Append("<Row ss:Index=""1""><Cell><Data ss:Type=""String"">SAGE200TRANS</Data><Comment><ss:Data>SAGE200TRANS&#10;Settings:&#10;&lt;headerpath&gt;&lt;/headerpath&gt;&lt;linepath&gt;&lt;/linepath&gt;&lt;settings&gt;" & Settings & "&lt;/settings&gt;</ss:Data></Comment></Cell></Row>")
        Dim hr As Integer = 3, lr As Integer = 28
        Dim extra As String = ""
        For Each p In parts
            If p.StartsWith("@") Then
                extra &= "<Worksheet ss:Name=""" & p.Substring(1) & """><Table><Row><Cell><Data ss:Type=""String"">" & p.Substring(1) & "</Data></Cell></Row></Table></Worksheet>"
            ElseIf p.StartsWith("|") Then
                sb.Append("<Row ss:Index=""" & lr & """>" & If(lr = 28, Cell(1, "TLPosted", Nothing), ""))
                Dim v = p.Substring(1).Split("|"c)
                For c As Integer = 0 To v.Length - 1
                    If v(c) <> "" Then sb.Append(Cell(c + 2, v(c), Nothing))
                Next
                sb.Append("</Row>")
                lr = If(lr = 28, 30, lr + 1)
            Else
                Dim kv = p.Split("="c)
                sb.Append("<Row ss:Index=""" & hr & """>" & Cell(2, kv(0) & ":", Nothing) & Cell(3, kv(1), kv(0)) & "</Row>")
                hr += 1
            End If
        Next
        sb.Append("</Table></Worksheet>" & extra & "<Worksheet ss:Name=""PostTransSettings""><Table><Row ss:Index=""12""><Cell><Data ss:Type=""Number"">500</Data></Cell><Cell><Data ss:Type=""Number"">2</Data></Cell></Row><Row ss:Index=""26""><Cell><Data ss:Type=""Number"">30</Data></Cell><Cell><Data ss:Type=""Number"">2</Data></Cell></Row><Row ss:Index=""140""><Cell ss:Index=""3""><Data ss:Type=""String"">end of settings</Data></Cell></Row></Table></Worksheet></Workbook>")
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "j16_" & Guid.NewGuid().ToString("N") & ".xls")
        IO.File.WriteAllText(file, sb.ToString())
        Return file
    End Function

    Private Shared Function Cell(ByVal col As Integer, ByVal value As String, ByVal comment As String) As String
        Return "<Cell ss:Index=""" & col & """><Data ss:Type=""String"">" & Security.SecurityElement.Escape(value) & "</Data>" &
               If(comment Is Nothing, "", "<Comment><ss:Data>" & comment & "</ss:Data></Comment>") & "</Cell>"
    End Function

    ''' <summary>Opens a workbook and connects its company as the look-ups do before their searches (the company picker answered).</summary>
    Friend Shared Function OpenConnected(ByVal workbook As String) As Excel.Workbook
        Dim wb = EngineHost.Open(workbook)
        Using d As New PickRow(), a As New DialogAnswers("OK")
            Globals.excelHelper.ExcelInitialise200(EngineHost.App.ActiveWindow, EngineHost.App)
            Assert.True(Globals.templateStructControl.LoadStructure(zStructureControl.loadTypes.loadStructureIfNeeedBe))
            Assert.True(Globals.templateStructControl.connectToAccountsIfNeedBe(Globals.templateStructControl.GetMultiCompanyCode(0), False))
        End Using
        Return wb
    End Function

    ''' <summary>A customer as Sage keeps one: credit terms agreed, a default contact with its address and numbers.</summary>
    Friend Shared Sub AddCustomer(ByVal code As String, ByVal name As String)
        Dim customers = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew()
        If customers(code) IsNot Nothing Then Return
        Dim c = Sage.Accounting.SalesLedger.CustomerFactory.Factory.CreateNew()
        c.Reference = code
        c.Name = name
        c.CustomerCreditInfo.TermsAgreed = True
        c.CustomerCreditInfo.TraderCreditMemoNote = ""
        c.DefaultContact.ContactName = "Ann Abbey"
        c.DefaultContact.FirstName = "Ann"
        c.DefaultContact.LastName = "Abbey"
        For Each part In {"ContactAddress", "DefaultTelephone", "DefaultFax", "DefaultMobile", "DefaultWebsite", "DefaultEmail"}
            Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(c.DefaultContact, Nothing, part, {New Sage.ObjectStore.DetailObject}, Nothing, Nothing)
        Next
        c.DefaultContact.ContactAddress.AddressLine1 = "1 Quay Street"
        c.DefaultContact.ContactAddress.PostCode = "HJ1 1AA"
        c.MainAddress.AddressLine1 = "1 Quay Street"
        c.MainAddress.PostCode = "HJ1 1AA"
        c.Update()
    End Sub
End Class

''' <summary>
''' Answers a look-up's pick list (a modal window with a list view): records its rows, selects the row
''' whose code is given (else the first row when none is selected) and presses OK.
''' </summary>
Public NotInheritable Class PickRow
    Inherits WindowAnswerer
    Private ReadOnly code As String
    Public Rows As New List(Of String)
    Public Title As String = Nothing

    Public Sub New(Optional ByVal code As String = Nothing)
        MyBase.New(150)
        Me.code = code
    End Sub

    Protected Overrides Sub Answer()
        For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            Dim f As Form = Application.OpenForms(i)
            If Not f.Modal OrElse Not f.Visible Then Continue For
            Dim lv As ListView = Find(Of ListView)(f, Nothing)
            Dim ok As Button = Find(Of Button)(f, "OK")
            If lv Is Nothing OrElse ok Is Nothing Then Continue For
            Title = f.Text
            Rows = lv.Items.Cast(Of ListViewItem).Select(Function(x) x.Text).ToList()
            If code IsNot Nothing Then
                For Each it As ListViewItem In lv.Items
                    it.Selected = (it.Text = code)
                Next
            ElseIf lv.SelectedItems.Count = 0 AndAlso lv.Items.Count > 0 Then
                lv.Items(0).Selected = True
            End If
            ok.Enabled = True
            ok.PerformClick()
            Return
        Next
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal c As Control, ByVal text As String) As T
        Return All(c).OfType(Of T)().FirstOrDefault(Function(x) text Is Nothing OrElse x.Text.Replace("&", "") = text)
    End Function
End Class

''' <summary>Reads a window the code shows (by its class name) once it has filled: the rows of its lists and its texts, then closes it.</summary>
Public NotInheritable Class WindowReader
    Inherits WindowAnswerer
    Private ReadOnly typeName As String
    Private ticks As Integer = 0
    Public Rows As New List(Of String)
    Public Seen As Boolean = False

    Public Sub New(ByVal typeName As String)
        MyBase.New(300)
        Me.typeName = typeName
    End Sub

    Protected Overrides Sub Answer()
        For Each f As Form In Application.OpenForms
            If f.GetType().Name <> typeName OrElse Not f.Visible Then Continue For
            ticks += 1
            If ticks < 3 Then Return
            Seen = True
            Collect(f)
            f.Close()
            Return
        Next
    End Sub

    Private Sub Collect(ByVal c As Control)
        For Each child As Control In c.Controls
            If TypeOf child Is ListView Then
                For Each it As ListViewItem In CType(child, ListView).Items
                    Rows.Add(String.Join("|", it.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(x) x.Text)))
                Next
            ElseIf TypeOf child Is ListBox Then
                For Each it In CType(child, ListBox).Items
                    Rows.Add(CStr(it))
                Next
            ElseIf TypeOf child Is TextBox OrElse TypeOf child Is Label Then
                Rows.Add(child.Text)
            End If
            Collect(child)
        Next
    End Sub
End Class

''' <summary>Answers the print options window (frmPrint): ticks "Print to printer" (given an e-mail address: types it and ticks "Email to") and presses Print/Send.</summary>
Public NotInheritable Class PrintOptionsAnswer
    Inherits WindowAnswerer
    Private ReadOnly address As String
    Public Title As String = Nothing

    Public Sub New(Optional ByVal address As String = Nothing)
        MyBase.New(200)
        Me.address = address
    End Sub

    Protected Overrides Sub Answer()
        For Each f As Form In Application.OpenForms
            If f.GetType().Name <> "frmPrint" OrElse Not f.Visible Then Continue For
            Title = f.Text
            Dim controls = All(f).ToList()
            If address IsNot Nothing Then controls.First(Function(c) c.Name = "TextManualEmail").Text = address
            CType(controls.First(Function(c) TypeOf c Is CheckBox AndAlso c.Text = If(address Is Nothing, "Print to printer", "Email to")), CheckBox).Checked = True
            CType(controls.First(Function(c) TypeOf c Is Button AndAlso c.Text = "Print/Send"), Button).PerformClick()
            Return
        Next
    End Sub
End Class
