Imports System.IO
Imports System.Text 'Import for StringBuilder
Imports Sage.Accounting
Imports Sage.Common.Storage
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Purchase
Imports Sage.Accounting.Gl
Imports Sage.Accounting.Stock
Imports Sage.Accounting.Nominal
Imports Sage.Accounting.SOP
Imports Sage.Accounting.PurchaseOrdering
Imports Sage.Accounting.Manufacturing
Imports Sage.Accounting.CRM
Imports Sage.Accounting.Common
Imports Sage.Accounting.Project
Imports Sage.Accounting.TimeSheetAndExpenses
Imports Sage.ObjectStore


Partial Public Class SageLine200Lookup
    Inherits zLookupCommonCode


    ''' <summary>
    ''' Fills the related columns of one sheet row after a lookup cell changes.
    ''' tag.LookupAssociated picks the case. Every write goes through writeAssociatedColumn,
    ''' which gets SomethingMapped ByRef. Most cases do nothing unless the user typed something
    ''' (typedSoFar) or the lookup returned a value (dataToDisplay), so an Escape or an empty
    ''' pick leaves the row as it was.
    ''' </summary>
    Public Sub LookUpAssociatedValues(ByVal CompanyCode As String, ByVal tag As zTag, ByVal row As Long, ByVal col As Long, ByRef dataToDisplay As String, ByRef SomethingMapped As Boolean, ByVal typedSoFar As String, ByVal specialisedDataToPassToAssociatedLookup As String)
        'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '')
        If tag.LookupAssociated = "" Then
            ' Marks completion for error tracking. The other early exits below leave the
            ' earlier stage marker in place.
            Globals.LastErrorPosition2 = "LookUpAssociatedValues DONE"
            Exit Sub
        End If

        Globals.LastErrorPosition2 = "LookUpAssociatedValues Stage 1"

        'when doing lookups from the Excel sheet do NOT fill in the lookup as the header values are yet to be filled in the Excel sheet (they are filled in after processing the TagLine Lookups)

        '**************************************************
        'If the row is above the data rows then dont run any associated lookups as there is 100% chance that there are no header values filled in yet
        If (row < Globals.templateStructure.GetDefaultRowNumberForData) Then
            ' Rows above the first data row are header rows, and their header values are not
            ' filled yet.
            Exit Sub
        End If

        'need to open company and registra for this run ONLY it seems
        If Not Globals.templateStructControl.openCompanyAndReg(CompanyCode) Then
            ' If the company or registry cannot be opened, the routine returns without writing
            ' anything.
            Exit Sub
        End If

        '
        'kept this code as it is very efficient in extracting data if there is a template structure change inot Sage200.... thus if OUR DEVELOPERS add/alter mapped objects in the class file for the mapper program, they have the ability to SET the template field heading (as per SetObjectValueInStructure in TEMPLATESTRUCTURE.VB] [or just edit the heading in the Excel file]
        '      and this code will autopopulate maps when the user maps to the SOURCE for run
        '
        '   keeping this concept has a code-tidy quality, perhaps as it evolves, once codes are worked
        '   out, those codes should be written into FIELD SOURCE instead of SETing objects this way
        '
        If Left(tag.LookupAssociated, 7) = "Sage200" Then
            'e.g. "TableName/FieldName"
            Dim extractLineLookup As New SageLine200extractLine
            ' Every associated lookup starting with "Sage200" is handled wholly here, so the
            ' Select Case below never sees these names.
            extractLineLookup.processLookUpWholeLine(tag.LookupAssociated, dataToDisplay, row, col, tag)

            extractLineLookup = Nothing
            Exit Sub
        End If


        ' The marker includes the lookup name so that an error log shows which case failed.
        Globals.LastErrorPosition2 = "LookUpAssociatedValues Stage 10 " & tag.LookupAssociated

        'PLEASE KEEP IN ALPHABETIC ORDER TO ASSIST IN FINDING THE REQUIRED CASE SECTION

        Select Case tag.LookupAssociated
            Case "TransNomTLNomCode"
                'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                If dataToDisplay <> "" Then
                    Dim delimComma As String = ","

                    'extract associated data from the coded dataToDisplay (from the subroutine call) and fill in associated cols according to the calling tagID
                    'dont use spaces asd delimiters as descriptions may contain spaces
                    Dim nomCode As String = Globals.Tools.Text.ExtractCode(dataToDisplay, False, delimComma)
                    ' An empty description means the nominal account was not found. In that
                    ' case nothing on the row is written.
                    Dim description As String = acc.curDB.gl.GetName(nomCode, "", "")

                    'IMPORTANT TO ERROR CHECK ACCOUNT EXISTS
                    If description <> "" Then
                        'nominal description
                        '  no complications on Nominal (gl tag) accounts - no need to check if in Header

                        'Write STANDARD associate columns if there in none to be written
                        If (Globals.templateStructure.tagDefinitions.GetTagColumnByID(8) = 0) Then
                            writeAssociatedColumn(SomethingMapped, row, 9, description, True)
                        Else
                            '#################################################################################
                            'only link to folder if user has mapped folder [8], otherwise extracting the next code in the string [6] Cost Centre... produces an error
                            'nominal code
                            'get rid of comma as delimiter  BUT add on a redundant delim to retrieve the LAST value
                            nomCode &= "/"

                            ' The "/" added to nomCode lets three calls to ExtractCode each
                            ' take the next slash-separated segment, with the last segment
                            ' ending on that extra slash. For "4000/PRJ1/CC2/" the results are
                            ' TAXrate "4000", jobOrDept "PRJ1" and folder "CC2". Keep the
                            ' three calls in this order, because each one takes the leading
                            ' segment.
                            Dim TAXrate As String = Globals.Tools.Text.ExtractCode(nomCode, True, "/")
                            Dim jobOrDept As String = Globals.Tools.Text.ExtractCode(nomCode, True, "/") 'the project is the second portion
                            Dim folder As String = Globals.Tools.Text.ExtractCode(nomCode, True, "/") 'project costcentre would be 3rd. section/ last section

                            writeAssociatedColumn(SomethingMapped, row, 9, description, True)
                            writeAssociatedColumn(SomethingMapped, row, 8, folder, True)
                            writeAssociatedColumn(SomethingMapped, row, 25, jobOrDept, True)
                            writeAssociatedColumn(SomethingMapped, row, 6, TAXrate, False)
                            '#################################################################################
                        End If

                        '----------------------------------------------------------------------------------
                        'write line type in every line to show what/where the user derived the default lineANDheadertype

                        Dim transheadAcLyCode As String

                        '----------------------------------------------------------------------------------
                        'code read from transheader in REAL time to verify it has not changed in Excel since loaded

                        Globals.transHeaderMappings.ActiveSheetLoadHeader(False, True, True)

                        'LOAD DETAIL LINE TAX
                        '-----------------------------------------
                        transheadAcLyCode = Globals.transHeaderMappings.GetHeaderCellValueStringDirectByTagID(35, False)
                        ' An empty header tax value is written as "0, N / A" so the cell keeps
                        ' the "code, name" form the other columns use.
                        If transheadAcLyCode <> "" Then
                            writeAssociatedColumn(SomethingMapped, row, 27, transheadAcLyCode, True)
                        Else
                            writeAssociatedColumn(SomethingMapped, row, 27, "0, N / A", True)
                        End If

                        'LOAD DETAIL LINE DEPT
                        '-----------------------------------------
                        transheadAcLyCode = Globals.transHeaderMappings.GetHeaderCellValueStringDirectByTagID(34, False) 'MAJOR PROJECT
                        ' The header value (tag 34) is re-read live rather than cached, so a
                        ' header edit made after loading still reaches new lines.
                        If transheadAcLyCode <> "" Then
                            writeAssociatedColumn(SomethingMapped, row, 22, transheadAcLyCode, True)
                        Else
                            writeAssociatedColumn(SomethingMapped, row, 22, "0, " & acc.curDB.vat.GetName(0), True) 'default ot major project
                        End If

                        'LOAD DETAIL QTY
                        '-----------------------------------------
                        writeAssociatedColumn(SomethingMapped, row, 18, 0, False)
                    End If
                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If

            ' The tax code is read from tag 22 of this row, not from the cell that triggered
            ' the lookup.
            Case "TransNomTLVAT"
                'extract the value selected from the assocaiated lookup and write to the current cell (associated data being in an assocaited column)
                Dim WHTax As Double = 0
                Dim vatCode = GetValueStrFromOtherCol(row, 22, False)

                Globals.Tools.Text.ExtractCodeIfNeedBe(vatCode, ",")

                If vatCode <> "" Then
                    ' GetVATRate returns a percentage, so dividing by 100 turns 20 into 0.20.
                    Dim tax As Double = acc.curDB.vat.GetVATRate(ConvertStringToDouble(vatCode), False) / 100

                    'now calc WHtax, is it by net or gross input in line, prefer gross, then net

                    Dim G1G2SplitScreen As Long = Globals.templateStructure.tagDefinitions.GetTagByID(13).ExcelColumnNo 'G1 G2 version

                    ' A mapped tag 13 column means the gross figure is entered directly. Gross
                    ' 120 at a rate of 20 gives 120 × 0.20 = 24.
                    If G1G2SplitScreen > 0 Then
                        'selld user is using G1 calculator and mapped a gross input field
                        Dim gross As Double = GetValueDblFromOtherCol(row, 13)
                        WHTax = (gross * tax)
                    Else
                        'sell user is using normal line
                        Dim qty As Double = GetValueDblFromOtherCol(row, 11)
                        Dim unit As Double = GetValueDblFromOtherCol(row, 12)

                        If qty <> 0 Then
                            WHTax = (qty * tax)
                        Else
                            WHTax = (unit * tax)
                        End If
                    End If
                Else

                End If

                ' The value is rounded to 2 places and always written. With no tax code it is
                ' 0, which replaces any earlier value.
                writeAssociatedColumn(SomethingMapped, row, 18, acc.curDB.functions.roundDp(WHTax, 2), False)

            Case "TransAdjTLProduct"
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                    Dim delimComma As String = ","
                    'extract associated data from the coded dataToDisplay (from the subroutine call) and fill in associated cols according to the calling tagID
                    'dont use spaces asd delimiters as descriptions may contain spaces
                    Dim StockCode As String = dataToDisplay
                    ' The description after the comma is removed, leaving the stock code
                    ' alone.
                    Globals.Tools.Text.ExtractCodeIfNeedBe(StockCode, delimComma)
                    'we can look at the sageline200transheadermappings to determine what is defaulted in the transheader levels, locations, in the hedaer sheet, warehouse, binname etc. user will have selected these to sho in the header sheet

                    If acc.curDB.stock.GetRecord(StockCode, False) Then
                        Dim stkRec As Sage.Accounting.Stock.StockItem
                        stkRec = acc.curDB.stock.rec

                        Dim HCTHlevel1 As String = "" : Dim HCTHlevel2 As String = ""
                        'being an adj, user HAS to see header sheet (so do NOT need this section as we can read real time
                        Globals.templateStructControl.ReadTransHeaderStructureAboveTagLine()
                        ' Header tags 61 and 62 hold the default warehouses for the source and
                        ' contra sides of the adjustment. They are read here so a blank row
                        ' location can fall back to them.
                        HCTHlevel1 = Globals.transHeaderMappings.readHeaderValue(61, 0, False)
                        HCTHlevel2 = Globals.transHeaderMappings.readHeaderValue(62, 0, False)

                        writeAssociatedColumn(SomethingMapped, row, 7, stkRec.Name, False)


                        '###################################################
                        'level1 and level2 the quantity users BuyPrice becomes the TOTVAL// //
                        Dim level1 As String = GetValueStrFromOtherCol(row, 30, False)
                        Dim level2 As String = GetValueStrFromOtherCol(row, 31, False)

                        Dim level1AndLevel2rec As SageLine200stockLocBins.SageLine200wareBins
                        level1AndLevel2rec = Nothing

                        'If default HC warehosue is NULL then use the level1 (warehouse record)
                        '#####################################################################
                        'OVERRIDE

                        If level1 = "" Then
                            'use warehouse from header level: for user SELLING
                            level1 = HCTHlevel1
                        End If
                        ' The row's own location (tags 30/31) wins. The header warehouse is
                        ' used only when the row's warehouse is blank. The bin is never
                        ' defaulted.
                        level1AndLevel2rec = acc.curDB.stock.StockLocBins.LoadLocAndBinRecord(level1, level2)

                        ' This is the first pass, for the source location, using a quantity of
                        ' 1 because only the product has been chosen. The second pass below
                        ' repeats it for the contra location (tags 39/40) with the header's
                        ' second warehouse as the default.
                        updateADJLine(row, SomethingMapped, level1AndLevel2rec, 1, StockCode, False, True)

                        level1 = GetValueStrFromOtherCol(row, 39, False)
                        level2 = GetValueStrFromOtherCol(row, 40, False)

                        level1AndLevel2rec = Nothing
                        If level1 = "" Then
                            'use warehouse from header level: for user SELLING
                            level1 = HCTHlevel2
                        End If
                        level1AndLevel2rec = acc.curDB.stock.StockLocBins.LoadLocAndBinRecord(level1, level2)

                        updateADJLine(row, SomethingMapped, level1AndLevel2rec, 1, StockCode, True, True)

                        stkRec = Nothing
                    End If
                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If


            ' These tags match a case so that nothing is written for them.
            Case "TransAdjTLLoc"
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                End If

            Case "TransAdjTLLocBin"
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                End If


            Case "TransAdjTLContraLoc"
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                End If


            Case "TransAdjTLContraLocBin"
                '#################################################
                'catered for by unload to excel line object calc based on the paired location in data (caching) - which requires the BinAssociated cache holder

            Case "TransAdjTLQty"
                ' The typed quantity is used for both locations. Unlike the product case,
                ' blank locations are not defaulted from the header.
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                    Dim realNumberEntered As Double = ConvertStringToDouble(typedSoFar)
                    ' The stock code comes from the product column (tag 6) of the same row, so
                    ' the product must be entered before the quantity.
                    Dim StockCode As String = GetValueStrFromOtherCol(row, 6, True)

                    If acc.curDB.stock.GetRecord(StockCode, False) Then
                        Dim stkRec As Sage.Accounting.Stock.StockItem
                        stkRec = acc.curDB.stock.rec

                        '###################################################
                        'level1 and level2 the quantity users BuyPrice becomes the TOTVAL// //
                        Dim level1 As String = GetValueStrFromOtherCol(row, 30, False)
                        Dim level2 As String = GetValueStrFromOtherCol(row, 31, False)

                        Dim level1AndLevel2rec As SageLine200stockLocBins.SageLine200wareBins
                        level1AndLevel2rec = Nothing

                        level1AndLevel2rec = acc.curDB.stock.StockLocBins.LoadLocAndBinRecord(level1, level2)

                        updateADJLine(row, SomethingMapped, level1AndLevel2rec, realNumberEntered, StockCode, False, False)

                        level1 = GetValueStrFromOtherCol(row, 39, False)
                        level2 = GetValueStrFromOtherCol(row, 40, False)

                        level1AndLevel2rec = Nothing
                        level1AndLevel2rec = acc.curDB.stock.StockLocBins.LoadLocAndBinRecord(level1, level2)

                        updateADJLine(row, SomethingMapped, level1AndLevel2rec, realNumberEntered, StockCode, True, False)

                        stkRec = Nothing
                    End If
                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If

            ' The product code is taken from the lookup result and the description after the
            ' comma is dropped.
            Case "TransTLProduct"
                'mainly if sell line is a memo type line then recall the sell line rec, by nominal change and assoicated data change as well as override latest revision setting if there is a product in the line... the memo line is this line - NO money value impact at this stage?
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                    Dim delimComma As String = ","
                    'dont use spaces asd delimiters as descriptions may contain spaces

                    Dim StockCode As String = dataToDisplay
                    Globals.Tools.Text.ExtractCodeIfNeedBe(StockCode, delimComma)

                    'write sell unit price based upon resulting value in unit price data field
                    Dim ImportTransheader As New Sage200ImportTransHeader
                    Dim generateNewTrans = False
                    Dim locAccCode = "" : Dim TypeOfLocAccCode = ""
                    ' This fills ImportTransheader with the header account details that later
                    ' steps read, such as THWarehouse and the default tax code.
                    Dim LoadedOK = ImportTransheader.GetAccountAndTransTypeIfNeedBe(generateNewTrans, TypeOfLocAccCode, locAccCode, row, False, "", True, False)

                    'write the cached line content based upon a change in this software account/product
                    If acc.curDB.stock.GetRecord(StockCode, False) Then
                        ' updateSalesLine takes no row argument, so the target row is passed
                        ' through RowCurrent, which must be set first.
                        Globals.templateStructure.RowCurrent = row

                        ' update stock line depends upon the option user has opted for regarding stock price being based upon the revision data (if any)
                        updateSalesLine(ImportTransheader, Globals.a1SheetSettings.GetSettingA1(55, zA1SheetSettings.a1DataTypes.a1boolean, False), ImportTransheader.THWarehouse)

                        If acc.curDB.stock.rec.IsInUseByBOM Then
                        End If

                    End If

                    ImportTransheader = Nothing

                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If

            Case "TransTLLoc"
                'mainly if sell line is a memo type line then recall the sell line rec, by nominal change and assoicated data change as well as override latest revision setting if there is a product in the line... the memo line is this line - NO money value impact at this stage?
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                    Dim delimComma As String = ","
                    'dont use spaces asd delimiters as descriptions may contain spaces

                    Dim StockCode As String = GetValueStrFromOtherCol(row, 6, False) ' use product as next col is loc
                    ' The stock code comes from the product column (tag 6), because this cell
                    ' holds the warehouse.
                    Dim warehouse As String = dataToDisplay
                    'IF stock validates then update levels
                    Globals.Tools.Text.ExtractCodeIfNeedBe(warehouse, delimComma)
                    Globals.Tools.Text.ExtractCodeIfNeedBe(StockCode, delimComma)

                    'write sell unit price based upon resulting value in unit price data field
                    Dim ImportTransheader As New Sage200ImportTransHeader
                    Dim generateNewTrans = False
                    Dim locAccCode = "" : Dim TypeOfLocAccCode = ""
                    Dim LoadedOK = ImportTransheader.GetAccountAndTransTypeIfNeedBe(generateNewTrans, TypeOfLocAccCode, locAccCode, row, False, "", True, False)

                    'write the cached line content based upon a change in this software account/product
                    If acc.curDB.stock.GetRecord(StockCode, False) Then
                        Globals.templateStructure.RowCurrent = row

                        ' update stock line depends upon the option user has opted for regarding stock price being based upon the revision data (if any)
                        updateSalesLine(ImportTransheader, Globals.a1SheetSettings.GetSettingA1(55, zA1SheetSettings.a1DataTypes.a1boolean, False), "")
                    End If

                    ImportTransheader = Nothing

                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If

            Case "TransTLQty"
                'mainly if sell line is a memo type line then recall the sell line rec, by nominal change and assoicated data change as well as override latest revision setting if there is a product in the line... the memo line is this line - NO money value impact at this stage?
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN
                    Dim qty As Double = ConvertStringToDouble(typedSoFar)

                    Dim StockCode As String = GetValueStrFromOtherCol(row, 6, False)
                    Globals.Tools.Text.ExtractCodeIfNeedBe(StockCode, ",")

                    'write sell unit price based upon resulting value in unit price data field
                    Dim ImportTransheader As New Sage200ImportTransHeader
                    Dim generateNewTrans = False
                    Dim locAccCode = "" : Dim TypeOfLocAccCode = ""
                    Dim LoadedOK = ImportTransheader.GetAccountAndTransTypeIfNeedBe(generateNewTrans, TypeOfLocAccCode, locAccCode, row, False, "", True, False)

                    ' A row with no stock code is treated as a nominal line. The price comes
                    ' straight from the sheet and no stock levels are written.
                    If StockCode = "" Then
                        'CALC Line Unit price
                        '-------------------------
                        'update PRICE data field with latest values
                        Dim priceStr = GetValueStrFromOtherCol(row, 11, False)
                        Dim price As Double = ConvertStringToDouble(priceStr)
                        Dim discountPercent As Double = GetValueDblFromOtherCol(row, 40)

                        'get Tax and add to total value
                        'If there is no STOCK then For nominals lookup does the user have a default override for VAT code in this field and write to the tranline?... thats why this is in a line lookup as oppsed to a headerLookup
                        Dim TAXcode As String = GetValueStrFromOtherCol(row, 36, False)
                        Globals.Tools.Text.ExtractCodeIfNeedBe(TAXcode, ",")
                        ' A blank line tax code falls back to the account default. It is
                        ' written back in "code, name" form so that later reads of tag 36
                        ' extract the same code.
                        If TAXcode = "" Then
                            TAXcode = ImportTransheader.AccDefaultTaxCode
                            writeAssociatedColumn(SomethingMapped, row, 36, TAXcode & ", " & acc.curDB.vat.GetName(TAXcode), False)
                        End If

                        'else use what USER wants at the LINE, and ignore what is on the default on the header
                        Dim VATRate As Double = 0
                        VATRate = acc.curDB.vat.GetVATRate(TAXcode, False)
                        writeAssociatedColumn(SomethingMapped, row, 220, VATRate, False)


                        If discountPercent <> 0 Then
                            price = price - (price * (discountPercent / 100))
                        End If

                        ' Worked example: price 10 with 10% discount gives 9. Quantity 5 gives
                        ' 45, written to tag 12. At a VAT rate of 20 the tax is 45 × 0.20 =
                        ' 9.00, written to tag 37. The "gross" total here is after discount
                        ' but before tax.
                        Dim GrossTotal As Double = price * qty

                        '   based upon chosen options in the transheader, decide if the totals are to be displayed using thr setting in the transheader grid
                        writeAssociatedColumn(SomethingMapped, row, 12, GrossTotal, False)

                        'update tax value at just after QTY is entered, a worlk around for getting the diamond LINETAX value when we havent been thro the G1G2 code inside MEL.
                        Dim taxonGross = GrossTotal * (VATRate / 100)
                        writeAssociatedColumn(SomethingMapped, row, 37, acc.curDB.functions.roundDp(taxonGross, 2), False)

                    Else

                        'write the cached line content based upon a change in this software account/product
                        If acc.curDB.stock.GetRecord(StockCode, False) Then
                            'CALC Line Unit price
                            '-------------------------
                            'update PRICE data field with latest values
                            Dim priceStr = GetValueStrFromOtherCol(row, 11, False)
                            Dim discountPercent As Double = GetValueDblFromOtherCol(row, 40)

                            'get Tax and add to total value
                            Dim TAXcode As String = GetValueStrFromOtherCol(row, 36, False)
                            Globals.Tools.Text.ExtractCodeIfNeedBe(TAXcode, ",")
                            If TAXcode = "" Then
                                TAXcode = ImportTransheader.AccDefaultTaxCode
                                writeAssociatedColumn(SomethingMapped, row, 36, TAXcode & ", " & acc.curDB.vat.GetName(TAXcode), False)
                            End If

                            'else use what USER wants at the LINE, and ignore what is on the default on the header
                            Dim VATRate As Double = 0
                            VATRate = acc.curDB.vat.GetVATRate(TAXcode, False)
                            writeAssociatedColumn(SomethingMapped, row, 220, VATRate, False)

                            'NOT APPROPRIATE for a nominal LINE CODES, nothing to do with stock price lookups - THIS IS ABOUT pricebooks and other information lookup
                            Dim DoBestPriceLookup As Boolean = False
                            Dim DobestPricelookupForAllChecks As Boolean = Globals.a1SheetSettings.GetSettingA1(5, zA1SheetSettings.a1DataTypes.a1boolean, False)
                            Dim DoCustAndStockDefaultAlways As Boolean = Globals.a1SheetSettings.GetSettingA1(6, zA1SheetSettings.a1DataTypes.a1boolean, False)
                            Dim MapUnitPriceCalc As Boolean = Globals.a1SheetSettings.GetSettingA1(9, zA1SheetSettings.a1DataTypes.a1boolean, False)

                            Dim VATCodeCurrentPrice As Double = 0

                            ' The price already on the sheet is kept only when setting 5 is on
                            ' or the account is not a customer, and only if the price cell is
                            ' not blank. Otherwise a best-price lookup is requested.
                            If (DobestPricelookupForAllChecks = True) Or (ImportTransheader.SalePurchTrans.header.IsCustomer = False) Then
                                If priceStr <> "" Then
                                    '   Assumes that the price already has discount centered INTO the unit price
                                    VATCodeCurrentPrice = ConvertStringToDouble(priceStr)
                                Else
                                    'STOCK HAS NO PRICE
                                    DoBestPriceLookup = True
                                End If
                            Else
                                'price lookup only done if the price has NOT been user created in the line... for current tran price must always being  recalced for each line (no line overrides)
                                DoBestPriceLookup = True
                            End If

                            ' Setting 6 forces the best-price lookup even when a price is
                            ' already on the sheet.
                            If DoCustAndStockDefaultAlways = True Then
                                DoBestPriceLookup = True
                            End If


                            Dim custName As String = ""
                            If DoBestPriceLookup = True Then

                                ' When setting 58 is on, the pricebook lookup is skipped. In
                                ' that case VATCodeCurrentPrice stays 0 unless it was read
                                ' from the sheet above, so the line total and tax written
                                ' below are 0.
                                Dim getValidCustFromPO As Boolean = Globals.a1SheetSettings.GetSettingA1(58, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                If getValidCustFromPO = False Then
                                    If ImportTransheader.SalePurchTrans.header.IsCustomer Then
                                        'IF A CUSTOMER IS NOT PRESENT THEN WE DO NOT ATTEMPT TO LOOK FOR THE BEST PRICE (locked customer must be present)
                                        If acc.curDB.customer.validate(ImportTransheader.THAccCode, custName, SageLine200Customer.custFilters.none) Then
                                            ' The best price depends on account, stock code and
                                            ' the quantity just typed, so changing the quantity
                                            ' can change the unit price. The result is written
                                            ' to the unit price column (tag 11) before any
                                            ' discount is taken off.
                                            VATCodeCurrentPrice = acc.curDB.priceBook.GetBestPrice(ImportTransheader.THAccCode, StockCode, qty)

                                            writeAssociatedColumn(SomethingMapped, row, 11, VATCodeCurrentPrice, False)
                                        End If
                                    Else
                                        'do nothing on purch equivalent customer lookup as purch prices are fixed.
                                    End If
                                End If

                            End If

                            'DRAW AND DISCOUNT HAS NOT BEEN ALLOWED FOR AT THIS STAGE - IN THE GROSS TOTAL
                            If discountPercent <> 0 Then
                                'unlike abpve, the mapped unit price always includes discount 
                                VATCodeCurrentPrice = VATCodeCurrentPrice - (VATCodeCurrentPrice * (discountPercent / 100))
                            End If

                            '    'END OF STEP -UPDATE PRICE

                            Dim GrossTotal As Double = VATCodeCurrentPrice * qty

                            '   based upon chosen options in the transheader, decide if the totals are to be displayed using thr setting in the transheader grid
                            writeAssociatedColumn(SomethingMapped, row, 12, GrossTotal, False)

                            'update tax value at just after QTY is entered, a worlk around for getting the diamond LINETAX value when we havent been thro the G1G2 code inside MEL.
                            Dim taxonGross = GrossTotal * (VATRate / 100)
                            writeAssociatedColumn(SomethingMapped, row, 37, acc.curDB.functions.roundDp(taxonGross, 2), False)

                            'If we have a product with a product number then we take this location to hold the warehouse ONLY
                            Dim WHloc = GetValueStrFromOtherCol(Globals.templateStructure.RowCurrent, 5, False)
                            ' A blank warehouse is filled from the header warehouse and
                            ' written into tag 5, so later reads of the row see it.
                            If WHloc = "" Then
                                WHloc = ImportTransheader.THWarehouse
                                Globals.templateStructure.RowExtractTagSet(5, WHloc, False)
                            End If

                            If WHloc <> "" Then
                                Dim locRec As SageLine200stockLocBins.SageLine200wareBins
                                locRec = Nothing

                                ' This loads this stock item's holding at the warehouse.
                                ' Nothing means the item is not held there.
                                locRec = acc.curDB.stock.StockLocBins.LoadWarehouseForStockItem(WHloc, acc.curDB.stock.rec)
                                If IsNothing(locRec) = False Then

                                    writeAssociatedColumn(SomethingMapped, row, 17, locRec.free, False)

                                    writeAssociatedColumn(SomethingMapped, row, 18, locRec.InStock, False)

                                    ' Allocated equals in stock minus free. For example, in
                                    ' stock 50 and free 42 gives 8.
                                    writeAssociatedColumn(SomethingMapped, row, 19, locRec.InStock - locRec.free, False)

                                    writeAssociatedColumn(SomethingMapped, row, 218, locRec.Max, False)
                                    writeAssociatedColumn(SomethingMapped, row, 219, locRec.Min, False)

                                Else
                                    ' With no holding at the warehouse, all five level columns
                                    ' are set to 0 so that values from an earlier item are not
                                    ' left behind.
                                    writeAssociatedColumn(SomethingMapped, row, 17, 0, False)

                                    writeAssociatedColumn(SomethingMapped, row, 18, 0, False)

                                    writeAssociatedColumn(SomethingMapped, row, 19, 0, False)

                                    writeAssociatedColumn(SomethingMapped, row, 218, 0, False)
                                    writeAssociatedColumn(SomethingMapped, row, 219, 0, False)

                                    'no stock record for this warehosue
                                End If
                                locRec = Nothing

                                'location data writing
                            End If
                        End If

                    End If

                    ImportTransheader = Nothing

                End If

            Case "TransTLUnitPrice"
                'just use whats currently available based upon changes to the other price options in the transheader
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                    Dim sage200FileCig As New Sage200ImportTransHeader
                    Dim genTran As Boolean = False
                    Dim accCig As String = "" : Dim typeTran As String = ""
                    Dim myBool = sage200FileCig.GetAccountAndTransTypeIfNeedBe(genTran, typeTran, accCig, row, False, "", True, False)

                    'extract the value selected from the assocaiated lookup and write to the current cell (associated data being in an assocaited column)
                    Dim unitSalePriceEnterd As Double = ConvertStringToDouble(typedSoFar)

                    'no special item broken out for InvoiceLayout
                    Dim qty As Double = GetValueDblFromOtherCol(row, 10)
                    ' Invoice and service layouts have no quantity, so the line counts as one
                    ' unit. Either flag forces qty to 1.
                    If sage200FileCig.SalePurchTrans.header.IsInvoiceLayout Then
                        qty = 1
                    End If
                    If sage200FileCig.SalePurchTrans.header.IsServiceLayout Then
                        qty = 1
                    End If

                    Dim basePriceDiscount As Double = GetValueDblFromOtherCol(row, 40)
                    Dim TotalDiscount = GetValueDblFromOtherCol(row, 39)

                    'If there is no STOCK then For nominals lookup does the user have a default override for VAT code in this field and write to the tranline?... thats why this is in a line lookup as oppsed to a headerLookup
                    Dim TAXcode As String = GetValueStrFromOtherCol(row, 36, False)
                    Globals.Tools.Text.ExtractCodeIfNeedBe(TAXcode, ",")
                    If TAXcode = "" Then
                        TAXcode = sage200FileCig.AccDefaultTaxCode
                        writeAssociatedColumn(SomethingMapped, row, 36, TAXcode & ", " & acc.curDB.vat.GetName(TAXcode), False)
                    End If

                    Dim VATRate As Double = 0
                    VATRate = acc.curDB.vat.GetVATRate(TAXcode, False)
                    writeAssociatedColumn(SomethingMapped, row, 220, VATRate, False)

                    If basePriceDiscount <> 0 Then 'AND want to incl as unit proce
                        unitSalePriceEnterd = unitSalePriceEnterd - (unitSalePriceEnterd * (basePriceDiscount / 100))
                    End If


                    ' Worked example: entered price 100 with 5% discount gives 95. Quantity 3
                    ' gives 285 in tag 12, and at 20% the tax is 57.00 in tag 37.
                    Dim GrossTotal As Double = unitSalePriceEnterd * qty

                    '   based upon chosen options in the transheader, decide if the totals are to be displayed using thr setting in the transheader grid
                    writeAssociatedColumn(SomethingMapped, row, 12, GrossTotal, False)

                    'update tax value at just after QTY is entered, a worlk around for getting the diamond LINETAX value when we havent been thro the G1G2 code inside MEL.
                    Dim taxonGross = GrossTotal * (VATRate / 100)
                    writeAssociatedColumn(SomethingMapped, row, 37, acc.curDB.functions.roundDp(taxonGross, 2), False)

                    sage200FileCig = Nothing
                End If

            Case "TransTLTaxCode"
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                    Dim sage200FileCig As New Sage200ImportTransHeader
                    Dim genTran As Boolean = False
                    Dim accCig As String = "" : Dim typeTran As String = ""
                    Dim myBool = sage200FileCig.GetAccountAndTransTypeIfNeedBe(genTran, typeTran, accCig, row, False, "", True, False)

                    'line unit price
                    Dim total As Double = GetValueDblFromOtherCol(row, 11)

                    Dim qty As Double = GetValueDblFromOtherCol(row, 10)
                    If sage200FileCig.SalePurchTrans.header.IsInvoiceLayout Then
                        qty = 1
                    End If
                    If sage200FileCig.SalePurchTrans.header.IsServiceLayout Then
                        qty = 1
                    End If


                    Dim basePriceDiscount As Double = GetValueDblFromOtherCol(row, 40)
                    Dim TotalDiscount = GetValueDblFromOtherCol(row, 39)

                    Dim TAXcode As String = typedSoFar
                    Globals.Tools.Text.ExtractCodeIfNeedBe(TAXcode, ",")

                    'PRGRAMMER TRICK TO STORE AN EMPTY STRING uaing validate
                    Dim vatName = ""
                    ' An unknown tax code writes nothing, so the row keeps its previous rate,
                    ' total and tax.
                    If acc.curDB.vat.validate(TAXcode, vatName) Then

                        Dim VATRate As Double = 0
                        VATRate = acc.curDB.vat.GetVATRate(TAXcode, False)
                        writeAssociatedColumn(SomethingMapped, row, 220, VATRate, False)

                        'DRAW AND DISCOUNT TO BE TAKEN OFF THE LINE ITEM BEFORE CALCULATIN THE TOTAL TAX
                        If basePriceDiscount <> 0 Then 'AND want to incl as unit proce
                            total = total - (total * (basePriceDiscount / 100))
                        End If

                        'calc new total after discount
                        Dim grossTotal As Double = total * qty
                        writeAssociatedColumn(SomethingMapped, row, 12, grossTotal, False)

                        Dim totalTaxValue As Double = grossTotal * (VATRate / 100)
                        writeAssociatedColumn(SomethingMapped, row, 37, acc.curDB.functions.roundDp(totalTaxValue, 2), False)

                        sage200FileCig = Nothing
                        'END OF VALIDATE procedure
                    End If
                End If


            Case "TransTLDiscPerc"
                If typedSoFar <> "" Then
                    'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                    Dim sage200FileCig As New Sage200ImportTransHeader
                    Dim genTran As Boolean = False
                    Dim accCig As String = "" : Dim typeTran As String = ""
                    Dim myBool = sage200FileCig.GetAccountAndTransTypeIfNeedBe(genTran, typeTran, accCig, row, False, "", True, False)

                    ' The typed discount is used in place of the tag 40 value for this
                    ' calculation. Unlike the cases above, a defaulted tax code is not written
                    ' back to tag 36.
                    Dim DiscPercOverride As Double = ConvertStringToDouble(typedSoFar)

                    Dim qty As Double = GetValueDblFromOtherCol(row, 10)
                    If sage200FileCig.SalePurchTrans.header.IsInvoiceLayout Then
                        qty = 1
                    End If
                    If sage200FileCig.SalePurchTrans.header.IsServiceLayout Then
                        qty = 1
                    End If

                    Dim unitvalue As Double = GetValueDblFromOtherCol(row, 11)
                    Dim currentlineTotalDiscount = GetValueDblFromOtherCol(row, 39)

                    Dim TAXcode As String = GetValueStrFromOtherCol(row, 36, False)
                    Globals.Tools.Text.ExtractCodeIfNeedBe(TAXcode, ",")
                    If TAXcode = "" Then
                        TAXcode = sage200FileCig.AccDefaultTaxCode
                    End If
                    Dim VATRate As Double = 0
                    VATRate = acc.curDB.vat.GetVATRate(TAXcode, False)

                    'apply the entered discount to the unit price before calculating the line total
                    If DiscPercOverride <> 0 Then
                        unitvalue = unitvalue - (unitvalue * (DiscPercOverride / 100))
                    End If

                    ' Worked example: unit value 80 with 25% discount gives 60. Quantity 2
                    ' gives 120, and at 20% the tax is 24.00.
                    Dim grossTotal As Double = unitvalue * qty
                    writeAssociatedColumn(SomethingMapped, row, 12, grossTotal, False)

                    Dim totalTaxValue As Double = grossTotal * (VATRate / 100)
                    writeAssociatedColumn(SomethingMapped, row, 37, acc.curDB.functions.roundDp(totalTaxValue, 2), False)


                    sage200FileCig = Nothing
                End If

            Case "TransTLNomCode"
                Dim delimComma As String = ","
                'ONLY RUN THIS if the associated lookup is specified (i.e. not a null string '') AND ONLY IF USER hS TYPED SOMETHING IN - EXIT if nothing has been typed even when SELECTED from the dropdown list
                If dataToDisplay <> "" Then

                    'dont use spaces as delimiters as descriptions may contain spaces
                    Dim nomCode As String = Globals.Tools.Text.ExtractCode(dataToDisplay, True, delimComma)
                    Dim description As String = acc.curDB.gl.GetName(dataToDisplay, "", "")

                    'IMPORTANT TO ERROR CHECK ACCOUNT EXISTS
                    If description <> "" Then

                        'Write STANDARD associate columns if there in none to be written
                        If (Globals.templateStructure.tagDefinitions.GetTagColumnByID(25) = 0) Then
                        Else
                            '#################################################################################
                            'nominal code
                            'get rid of comma as delimiter  BUT add on a redundant delim to retrieve the LAST value
                            nomCode &= "/"

                            Dim TAXrate As String = Globals.Tools.Text.ExtractCode(nomCode, True, "/")
                            Dim jobOrDept As String = Globals.Tools.Text.ExtractCode(nomCode, True, "/") 'the project is the second portion
                            Dim folder As String = Globals.Tools.Text.ExtractCode(nomCode, True, "/") 'project costcentre would be 3rd. section/ last section

                            writeAssociatedColumn(SomethingMapped, row, 25, folder, True)
                            writeAssociatedColumn(SomethingMapped, row, 112, jobOrDept, True)
                            writeAssociatedColumn(SomethingMapped, row, 24, TAXrate, False)
                            '#################################################################################
                        End If

                    End If
                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If


            Case "ManOpRegRes_Ref"
                'HAVE TO DO THE LOOP INTO HEADER FILL CODE as the REf tag exists JUST above the REGRES SEG tags... therefore HAVE TO TREAT IT AS USER HAS EXTRACTED VIA THE LOOP UP fro this fucniton to hold true
                'extract associated data from the coded dataToDisplay (from the subroutine call) and fill in associated cols according to the calling tagID
                If dataToDisplay <> "" Then
                    Dim sled As String = excelHelper.ActiveSheetGetCellTextByRef(row, Globals.templateStructure.tagDefinitions.GetTagColumnByID(12))
                    Dim description As String = ""
                    Dim sledNoType As String = Left(sled, 1)

                    ' The first character of the type column (tag 12) picks which resource
                    ' table is searched. Any other value leaves description empty, and that
                    ' empty value is still written to tag 14.
                    Select Case sledNoType
                        Case "0"
                            description = acc.curDB.manufacturing.labour.GetName(dataToDisplay)
                        Case "1"
                            description = acc.curDB.manufacturing.labourGroup.GetName(dataToDisplay)
                        Case "2"
                            description = acc.curDB.manufacturing.machines.GetName(dataToDisplay)
                        Case "3"
                            description = acc.curDB.manufacturing.machinesGroup.GetName(dataToDisplay)
                        Case "4"
                            description = acc.curDB.manufacturing.tools.GetName(dataToDisplay)
                        Case "5"
                            description = acc.curDB.manufacturing.toolsGroup.GetName(dataToDisplay)
                    End Select

                    writeAssociatedColumn(SomethingMapped, row, 14, description, False)

                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If

            Case "ManOpRegRes_Seq", "ManOpRegRes_Phase", "ManOpRegRes_Type"
                If typedSoFar <> "" Then
                    ' fill in associated cols according to the calling tagID
                    'HAVE TO DO THE LOOP INTO HEADER FILL CODE as the REf tag exists JUST above the REGRES SEG tags... therefore HAVE TO TREAT IT AS USER HAS EXTRACTED VIA THE LOOP UP fro this fucniton to hold true
                    ManOpRegResfillInParent(dataToDisplay, typedSoFar, SomethingMapped, row, tag.LookupAssociated, specialisedDataToPassToAssociatedLookup)
                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If


            Case "ManBOMSicode"
                'in TRUE MANUAL it only makes sence to use the BOM production SI tgs for adjustments using stock contra accounts and locations (otherwise we would use tranlines).
                If dataToDisplay <> "" Then
                    Dim sled As String = excelHelper.ActiveSheetGetCellTextByRef(row, Globals.templateStructure.tagDefinitions.GetTagColumnByID(10))
                    Dim description As String = ""
                    ' The type is the first two characters of the tag 10 cell, in upper case.
                    ' The single-letter cases "A" and "D" match only when that cell holds
                    ' exactly one character.
                    Dim sledNoType As String = UCase(Left(sled, 2))

                    Select Case sledNoType
                        Case "CO"
                            description = acc.curDB.stock.GetName(dataToDisplay)
                            ' For components and phantoms, the unit of measure is written only
                            ' when one is found.
                            Dim uom As String = acc.curDB.stock.StockUOM.StockItemGetUOMname(dataToDisplay)
                            If uom <> "" Then
                                writeAssociatedColumn(SomethingMapped, row, 13, uom, False)
                            End If

                        Case "PH"
                            description = acc.curDB.manufacturing.bom.GetName(dataToDisplay)
                            Dim uom As String = acc.curDB.stock.StockUOM.StockItemGetUOMname(dataToDisplay)
                            If uom <> "" Then
                                writeAssociatedColumn(SomethingMapped, row, 13, uom, False)
                            End If

                        Case "CC"
                            'no name... user just enters a code

                        Case "CS"

                        Case "CD"
                            description = acc.curDB.functions.SearchForFile(dataToDisplay)

                        Case "OP"
                            description = acc.curDB.manufacturing.operations.GetName(dataToDisplay)

                        Case "OC"

                        Case "OS"

                        Case "OD"
                            description = acc.curDB.functions.SearchForFile(dataToDisplay)

                        Case "A"
                            description = acc.curDB.functions.SearchForFile(dataToDisplay)

                        Case "D"

                    End Select

                    ' The description is written only when one was found, so types with no
                    ' name keep whatever is already in tag 12.
                    If description <> "" Then
                        writeAssociatedColumn(SomethingMapped, row, 12, description, False)
                    End If
                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If

            Case "ManBOMSiParent", "ManBOMSiSeq", "ManBOMSiCode", "ManBOMSiVersion", "ManBOMSiDesc", "ManBOMSiQty"
                If typedSoFar <> "" Then
                    ManBOMfillInParent(dataToDisplay, typedSoFar, SomethingMapped, row, tag.LookupAssociated, specialisedDataToPassToAssociatedLookup, "")
                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If

            Case "ManBOMSiType"
                If typedSoFar <> "" Then
                    ' This type passes the chosen value as the extra argument, unlike the
                    ' other BOM tags.
                    ManBOMfillInParent(dataToDisplay, typedSoFar, SomethingMapped, row, tag.LookupAssociated, specialisedDataToPassToAssociatedLookup, dataToDisplay)
                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If


            Case "ProjectL1_10"
                'extract associated data from the coded dataToDisplay (from the subroutine call) and fill in associated cols according to the calling tagID
                'for single data lookups we actually do NOT have to do a lookup here...  we can take the code and place in the column, when user drills up thru the data the user can see the further up description along the line...
                If typedSoFar <> "" Then
                    'REMEMBER THE TAG can be anywhere in the line - costcentre for example

                    Dim projectTreeLookupLine As New SageLine200ProjectTreeLookupLine
                    ' The tag can sit anywhere in the line, so the tag itself is passed on to
                    ' place the values.
                    projectTreeLookupLine.AddLineFromL1_10selection(dataToDisplay, typedSoFar, SomethingMapped, row, tag)
                    projectTreeLookupLine = Nothing


                Else
                    'nothing extracted from lookup - user pressed ESC or somehow a ",," is present in the grid
                    Exit Sub
                End If


            ' A blank SL code is copied from the row above and written into this row. At the
            ' first data row, row - 1 is the row just above the data, not a data row.
            Case "SbLoc"
                Dim SLTagCol As Long = templateStructure.tagDefinitions.GetTagByID(16).ExcelColumnNo
                Dim SLCode As String = excelHelper.ActiveSheetGetCellTextByRef(row, SLTagCol)
                'if empty take the value from the row above
                If SLCode = "" AndAlso row > Globals.templateStructure.GetDefaultRowNumberForData Then
                    SLCode = excelHelper.ActiveSheetGetCellTextByRef(row - 1, SLTagCol)
                    writeAssociatedColumn(SomethingMapped, row, 16, SLCode, False)

                End If

        End Select

        Globals.LastErrorPosition2 = "LookUpAssociatedValues DONE"
    End Sub

End Class
