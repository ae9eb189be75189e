Imports Xunit
Imports PostTrans200obj

''' <summary>
''' More jobs the add-in runs on Excel events: look-ups as you type for price books, analysis codes,
''' projects, manufacturing, bins and batches (their licence check stops them here, so they begin at the look-up
''' classes it guards), the bin and batch double-clicks, the chosen delivery address written back, and posted
''' documents printed to a file or e-mailed.
''' </summary>
Public Class LookupAndEmailTests

    ''' <summary>Price bands, customer discount groups and product group discounts: " " lists the company's records, the chosen one comes back; a typed start with one match comes straight back.</summary>
    <Fact>
    Public Sub PriceBookLookupsListBandsAndDiscountGroups()
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^"))
        Try
            Add(New Sage.Accounting.PriceBook.PriceBand, "Name", "TRADE", "Description", "Trade prices")
            Add(New Sage.Accounting.PriceBook.CustomerDiscountGroup, "Name", "GOLD", "Description", "Gold customers")
            Add(New Sage.Accounting.PriceBook.CustomerDiscountGroup, "Name", "SILVER", "Description", "Silver customers")
            Add(New Sage.Accounting.PriceBook.ProductGroupDiscount, "Name", "Timber 5%")
            Dim lookup = Globals.acc.curDB.priceBook.lookup
            lookup.ResetAllCache()
            Using p As New PickRow("TRADE")
                Assert.Equal("TRADE", lookup.priceBands.SearchForTyedSoFar(False, " ", "Select Price Band"))
                Assert.Equal({"Standard", "TRADE"}, p.Rows)
            End Using
            Using p As New PickRow("SILVER")
                Assert.Equal("SILVER", lookup.groupDiscount.SearchForTyedSoFar(False, " ", "Select Discount Group", False, 150, False))
                Assert.Equal({"GOLD", "SILVER"}, p.Rows)
            End Using
            Assert.Equal("Timber 5%", lookup.discGrp.SearchForTyedSoFar(False, "Tim", "Select Group Discount", True))
            Assert.Equal("", lookup.discGrp.SearchForTyedSoFar(False, "Zz", "Select Group Discount", True))
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Analysis codes: the customer's code 1 lists its values, a typed part finds its one value.</summary>
    <Fact>
    Public Sub AnalysisCodeLookupListsTheCodesValues()
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^"))
        Try
            Dim code As New Sage.Accounting.Common.AnalysisCodeMappingView With {.FriendlyClassName = "Customer", .Name = "Region", .PropertyName = "AnalysisCode1", .AllowOvertype = False}
            Dim values = From v In {"North", "South", "West"} Select New Sage.Accounting.Common.AnalysisCodeValue With {.Value = v, .IsDefault = (v = "North")}
            Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(code.AnalysisCodeObject, Nothing, "Values", {values.ToList()}, Nothing, Nothing)
            code.Update()
            Dim analysis = Globals.acc.curDB.analysisCode
            analysis.ResetAllCache()
            Using p As New PickRow("South")
                Assert.Equal("South", analysis.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anCustomer, 1, False, " "))
                Assert.Equal({"North", "South", "West"}, p.Rows)
                Assert.StartsWith("Select 'Region'", p.Title)
            End Using
            Assert.Equal("West", analysis.SearchForTyedSoFar(SageLine200analysisCode.classAreas.anCustomer, 1, False, "we"))
            Assert.Equal("North", analysis.getDefault(SageLine200analysisCode.classAreas.anCustomer, 1, "", ""))
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Projects: the live projects whose code starts with the typed text are listed, the chosen code comes back with its title; a project whose status takes no costs is left out of the cost look-up.</summary>
    <Fact>
    Public Sub ProjectLookupListsTheLiveProjects()
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=PI", "THAccCode=SUP001", "|TLStock^"))
        Try
            Dim closed As New Sage.Accounting.ProjectCosting.PCProjectStatus With {.Description = "Closed", .AllowCosts = False, .AllowRevenue = False}
            closed.Update()
            Add(New Sage.Accounting.ProjectCosting.PCProject, "Code", "J16-A", "Title", "Harbour wall")
            Add(New Sage.Accounting.ProjectCosting.PCProject, "Code", "J16-B", "Title", "Boat shed")
            Add(New Sage.Accounting.ProjectCosting.PCProject, "Code", "J16-C", "Title", "Old pier", "PCProjectStatusID", closed.PCProjectStatusID)
            Dim project = Globals.acc.curDB.jobCosting.project
            Using p As New PickRow("J16-B")
                Assert.Equal("J16-B, Boat shed", project.SearchForTyedSoFar(False, "J16", "Select Project", True, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.Job))
                Assert.Equal({"J16-A", "J16-B", "J16-C"}, p.Rows)
            End Using
            Using p As New PickRow("J16-A")
                Assert.Equal("J16-A", project.SearchForTyedSoFar(False, "J16", "Select Project", False, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly))
                Assert.Equal({"J16-A", "J16-B"}, p.Rows)
            End Using
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Manufacturing look-ups: each register lists the records whose code starts with the typed text and the chosen one comes back as "code, description".</summary>
    <Theory>
    <InlineData("LabourResource", "Reference")>
    <InlineData("LabourResourceGroup", "GroupReference")>
    <InlineData("MachineResource", "Reference")>
    <InlineData("ToolResource", "Reference")>
    <InlineData("Operation", "Reference")>
    <InlineData("StockItem", "Code")>
    Public Sub ManufacturingLookupsListTheRegister(ByVal kind As String, ByVal codeField As String)
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^"))
        Try
            ' a bill of materials is looked up by its stock item (a built item)
            Dim t As Type = GetType(Sage.ObjectStore.PersistentObject).Assembly.GetTypes().Single(Function(x) x.Name = kind AndAlso (x.Namespace.StartsWith("Sage.Manufacturing") OrElse x.Namespace = "Sage.Accounting.Stock"))
            Dim prefix = "Q" & kind.Substring(0, 3).ToUpper()
            For Each c In {"1", "2"}
                Dim r = CType(Activator.CreateInstance(t), Sage.ObjectStore.PersistentObject)
                If Not ManufacturingTests.Records(t, codeField, prefix & c).Any() Then Add(r, codeField, prefix & c, "Description", kind & " " & c, If(kind = "StockItem", "BOMItemType", "Name"), If(kind = "StockItem", CObj(1), kind & " " & c))
            Next
            Dim man = Globals.acc.curDB.manufacturing
            Dim search As Func(Of String, String) =
                Function(typed)
                    Select Case kind
                        Case "LabourResource" : Return man.labour.SearchForTyedSoFar(False, typed, "Select", True)
                        Case "LabourResourceGroup" : Return man.labourGroup.SearchForTyedSoFar(False, typed, "Select", True)
                        Case "MachineResource" : Return man.machines.SearchForTyedSoFar(False, typed, "Select", True)
                        Case "ToolResource" : Return man.tools.SearchForTyedSoFar(False, typed, "Select", True)
                        Case "Operation" : Return man.operations.SearchForTyedSoFar(False, typed, "Select", True)
                        Case Else : Return man.bom.SearchForTyedSoFarNoVersion(False, typed, "Select", False)
                    End Select
                End Function
            Using p As New PickRow(prefix & "2")
                Assert.Equal(prefix & "2" & If(kind = "StockItem", "", ", " & kind & " 2"), search(prefix))
                Assert.Equal({prefix & "1", prefix & "2"}, p.Rows)
            End Using
            Assert.Equal("", search("ZZ"))
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Bins and batches as typed on a line: the item's bins in the warehouse are listed and the chosen one comes back; the item's batches are listed with their warehouse and bin, and the chosen batch brings its warehouse and bin back.</summary>
    <Fact>
    Public Sub BinAndBatchLookupsListTheItemsStock()
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=SI", "THAccCode=ABC001", "|TLStock^"))
        Try
            AddBinAndBatches()
            Dim stock = Globals.acc.curDB.stock
            Assert.True(stock.GetRecord("WIDGET01", True))
            Dim chosen As SageLine200stockLocBins.SageLine200wareBins
            Using p As New PickRow("3")
                chosen = stock.StockLocBins.SearchForTyedSoFar(False, " ", "Bins", True, "HOME")
                Assert.Equal(2, p.Rows.Count)
            End Using
            Assert.Equal("J16-B1", chosen.Bin)
            Assert.Equal("HOME", chosen.WhareHouse)
            Dim wh As String = "", binName As String = ""
            Using p As New PickRow("LOT-B")
                Assert.Equal("LOT-B", stock.TraceableItems.SearchForTyedSoFar_Batch("LOT", "Select Batch", "WIDGET01", "", "", wh, binName, True))
                Assert.Equal({"LOT-A", "LOT-B"}, p.Rows)
            End Using
            Assert.Equal({"HOME", "J16-B1"}, {wh.Trim(), binName.Trim()})
            ' a batch with nothing free is left out when only available stock is shown
            Assert.Null(stock.TraceableItems.SearchForTyedSoFar_Batch("LOT-C", "Select Batch", "WIDGET01", "", "", wh, binName, True))
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Double-click on a line's bin or batch cell: the item's bins in the line's warehouse, or its batches, are shown.</summary>
    <Theory>
    <InlineData("D30", "Bins - WIDGET01 HOME", "2,3")>
    <InlineData("E30", "Batches - WIDGET01", "LOT-A,LOT-B")>
    Public Sub DoubleClickOnABinOrBatchShowsThem(ByVal cell As String, ByVal title As String, ByVal rows As String)
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=SI", "THAccCode=ABC001", "|TLLoc|TLStock^|TLBin|TLBatSerial", "|HOME|WIDGET01|J16-B1|LOT-A"))
        Try
            AddBinAndBatches()
            Using p As New PickRow()
                EngineHost.App.DoubleClickCell(cell)
                EventJobsTests.Pump(40)
                Assert.Equal(title, p.Title)
                Assert.Equal(rows, String.Join(",", p.Rows))
            End Using
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>Delivery address written back: with "show delivery addresses after account selection" (A1 settings 20, 21) the account's header fill lists the customer's delivery addresses and writes the chosen one into the delivery header cells.</summary>
    <Fact>
    Public Sub ChosenDeliveryAddressIsWrittenToTheHeader()
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=SO", "THAccCode=QUA001", "THPostalName=", "THDelAdd1=", "THDelPostcode=", "THDelTelNo=", "|TLStock^"))
        Try
            EventJobsTests.AddCustomer("QUA001", "Quayside Ltd")
            Dim db = Globals.acc.curDB
            Assert.True(db.customer.GetRecord("QUA001"))
            Dim site = New Sage.Accounting.SOP.CustDeliveryAddresses().Cast(Of Sage.Accounting.SOP.CustDeliveryAddress)().FirstOrDefault(Function(a) a.PostalName = "Quay Yard")
            If site Is Nothing Then
                site = New Sage.Accounting.SOP.CustDeliveryAddress With {.Customer = db.customer.rec, .Description = "Yard", .PostalName = "Quay Yard", .AddressLine1 = "4 Slipway", .PostCode = "HJ4 4QY", .TelephoneNo = "01234 567890"}
                site.Update()
            End If
            Globals.a1SheetSettings.SetSettingA1(20, True, zA1SheetSettings.a1DataTypes.a1boolean)
            Globals.a1SheetSettings.SetSettingA1(21, True, zA1SheetSettings.a1DataTypes.a1boolean)
            Using p As New PickRow(CStr(CLng(site.CustDeliveryAddress))), d As New DialogAnswers("OK")
                Globals.message.sendCommand2("AndFillInOtherHeaderValues", "CUST", "QUA001, Quayside Ltd")
                EventJobsTests.Pump(30)
                Assert.Equal("Addresses for QUA001 Quayside Ltd", p.Title)
            End Using
            Dim ws = wb.ActiveSheet
            Assert.Equal({"Quay Yard", "4 Slipway", "HJ4 4QY", "01234 567890"}, {ws.Range("C5").Text, ws.Range("C6").Text, ws.Range("C7").Text, ws.Range("C8").Text})
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>
    ''' Double-click on the header's posted reference (THAftWriteRef): the print options window offers the
    ''' order; an address typed there and Print/Send hand it to the print server as an e-mail request, and the
    ''' print server's Sage200transPrint writes the document file and tries to mail it, which fails offline
    ''' (no mail program), so no "e-mail sent" follows and the file stays.
    ''' </summary>
    <Fact>
    Public Sub DoubleClickOnAPostedReferenceEmailsTheDocument()
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=SO", "THAccCode=ABC001", "THAftWriteRef=", "|TLStock^"))
        Dim requests As String = IO.Path.Combine(EngineHost.WorkingDirectory, "PrintSemephore")
        Try
            Dim order As New Sage.Accounting.SOP.SOPOrder With {.Customer = (New Sage.Accounting.SalesLedger.Customers)("ABC001")}
            order.Update()
            Dim docNo As Long = CLng(order.DocumentNo)
            wb.ActiveSheet.Range("C5").Value = "SO" & docNo
            Using pr As New PrintOptionsAnswer("ann@abbey.example"), d As New DialogAnswers("OK")
                EngineHost.App.DoubleClickCell("C5")
                EventJobsTests.Pump(40)
                Assert.Equal("Sales Order " & docNo, pr.Title)
            End Using
            Dim request = IO.File.ReadAllText(IO.Directory.GetFiles(requests, "p*.txt").Single())
            Assert.Contains("<Destination>2</Destination>", request)
            Assert.Contains("<EmailTO>ann@abbey.example</EmailTO>", request)
            Assert.Contains("<Ref>SO" & docNo & "</Ref>", request)

            ' the print server's part: the request read as it reads it, printed with Sage200transPrint itself
            Dim ptr As New Sage200transPrint With {.UseRemoteServer = False}
            For Each tag In {"Destination", "DocNo", "Title", "Ref", "Filename", "EmailTO"}
                Dim v = Globals.Tools.Tags.HTMLGetSectionFromTag(tag, request, "", 0)
                Select Case tag
                    Case "Destination" : ptr.params.Destination = CType(Val(v), Sage200transPrint.transPrintDestination)
                    Case "DocNo" : ptr.params.DocNumber = CLng(Val(v))
                    Case "Title" : ptr.params.Title = v
                    Case "Ref" : ptr.params.Ref = v
                    Case "Filename" : ptr.params.formNameOrFilename = v
                    Case "EmailTO" : ptr.params.EmailTO = v
                End Select
            Next
            Dim file As String = IO.Path.Combine(EngineHost.WorkingDirectory, "SalesOrder_" & Format(docNo, "0000000000") & ".pdf")
            Using d As New DialogAnswers("OK")
                Assert.True(ptr.PrintTransaction("", 1, False, True))
                EventJobsTests.Pump(5)
                Assert.DoesNotContain(d.Seen, Function(s) s.Contains("e-mail sent"))
            End Using
            Dim printed = IO.File.ReadAllText(file)
            Assert.Contains("Output: OutputFile", printed)
            Assert.Contains("DocumentNo = " & Format(docNo, "0000000000"), printed)
        Finally
            wb.Close(False)
            If IO.Directory.Exists(requests) Then IO.Directory.Delete(requests, True)
        End Try
    End Sub

    ''' <summary>Posted references that are not printed from a double-click: a sales invoice line while A1 setting 59 is off shows nothing, nor does a note in a line column without a tag; a header reference of a type the print does not know says so.</summary>
    <Theory>
    <InlineData("A30", "POSTED:SI5_0", "")>
    <InlineData("C30", "note", "")>
    <InlineData("C5", "XX5", "Transaction type not supported 'XX'")>
    Public Sub DoubleClickOnAReferenceThatIsNotPrinted(ByVal cell As String, ByVal value As String, ByVal message As String)
        Dim wb = EventJobsTests.OpenConnected(EventJobsTests.Book("THTransactionType=SO", "THAccCode=ABC001", "THAftWriteRef=", "|TLStock^", "|WIDGET01"))
        Try
            wb.ActiveSheet.Range(cell).Value = value
            Using pr As New PrintOptionsAnswer("ann@abbey.example"), d As New DialogAnswers("OK")
                EngineHost.App.DoubleClickCell(cell)
                EventJobsTests.Pump(30)
                Assert.Null(pr.Title)
                Assert.Equal(message, String.Join("|", d.Seen.Select(Function(s) s.Substring(s.IndexOf(": ") + 2).Trim())))
            End Using
        Finally
            wb.Close(False)
        End Try
    End Sub

    ' ---- helpers ----

    ''' <summary>WIDGET01 gets a second bin in HOME, J16-B1, holding two batches with stock free and one without.</summary>
    Private Shared Sub AddBinAndBatches()
        Dim item = (New Sage.Accounting.Stock.StockItems)("WIDGET01")
        Dim bin = item.Warehouses.First().AddBin("J16-B1")
        If ManufacturingTests.Records(GetType(Sage.Accounting.Stock.TraceableItem), "IdentificationNo", "LOT-A").Any() Then Return
        For Each lot In {"LOT-A", "LOT-B", "LOT-C"}
            Dim free As Decimal = If(lot = "LOT-C", 0D, 5D)
            Dim batch As New Sage.Accounting.Stock.TraceableItem With {.IdentificationNo = lot, .FreeStockAvailable = free}
            batch.SetField("StockItemDbKey", item.PrimaryKey.DbValue)
            batch.TraceableBinItems = New List(Of Sage.Accounting.Stock.TraceableBinItem) From {
                New Sage.Accounting.Stock.TraceableBinItem With {.TraceableItem = batch, .BinItem = bin, .WarehouseName = "HOME", .BinName = "J16-B1", .FreeStockAvailable = free, .QuantityReserved = 0D}}
            batch.Update()
        Next
    End Sub


    ''' <summary>Stores a new record with the given field values (name, value pairs).</summary>
    Private Shared Sub Add(ByVal rec As Sage.ObjectStore.PersistentObject, ByVal ParamArray fields As Object())
        For i = 0 To fields.Length - 1 Step 2
            rec.SetField(CStr(fields(i)), fields(i + 1))
        Next
        rec.Update()
    End Sub
End Class
