''' <summary>
''' Reads and writes a stock item's selling prices for spreadsheet columns tagged 6220 upward, where
''' 6220 is the standard price and 6220 plus ten times a slot number is a price band.
''' getPriceBandColumnHeadings must run first: it registers the standard band and maps each column's
''' band name to a slot in the PriceBandID arrays. For each stock item, LoadStkPriceBandDetails
''' fills the prices dictionary, keyed by slot, from the item's existing price records.
''' ImportSetFieldValues then records new cell values in that cache, and ImportProcess adds or
''' updates only the records that changed. GetTagValue serves the cached current values for output.
''' </summary>
Public Class SageLine200StkSellingPrice
    ''' <summary>
    ''' Holds one band's price for the current stock item: the current values come from the database
    ''' and the new ones from the sheet. A StockItemPriceDbKey of 0 means no record exists yet, so
    ''' ImportProcess adds one using NewPriceBandDbKey.
    ''' </summary>
    Public Class SageLine200SellingPrice
        Public StockItemPriceDbKey As Long = 0
        Public currentPrice As Double = 0
        Public currentUseStandard As Boolean = False
        Public NewPrice As Double = 0
        Public newUseStandard As Boolean = False
        Public NewPriceBandDbKey As Long = 0
    End Class
    ''' <summary>
    ''' A cell holding this text, in either case, means the band uses the standard price;
    ''' GetTagValue writes it back for such bands.
    ''' </summary>
    Const STDpriceValue = "X"
    Const MaxSellPrices = 20
    Dim NextIndex As Long = 1
    Dim StandardPriceBandID As Long = 0
    Dim StandardPriceBandName As String = ""
    Dim StandardPriceBandIDlist As String = ""
    ''' <summary>
    ''' Parallel arrays indexed by slot, the band index derived from a column's tag; the same index
    ''' keys the prices dictionary.
    ''' </summary>
    Dim PriceBandID(MaxSellPrices) As Long
    Dim PriceBandName(MaxSellPrices) As String
    Dim PriceBandCurCode(MaxSellPrices) As String
    ''' <summary>
    ''' Set by any imported cell; ImportProcess returns at once until at least one has arrived.
    ''' </summary>
    Dim haveAReasonToProcess As Boolean = False
    ''' <summary>
    ''' StandardPrice and StandardPriceID hold the standard band's existing price and record key.
    ''' New_StandardPrice starts equal to StandardPrice and is replaced by a 6220 cell, so
    ''' ImportProcess writes the standard price only when the two differ.
    ''' </summary>
    Dim StandardPrice As Double = 0
    Dim New_StandardPrice As Double = 0
    Dim StandardPriceID As Long = 0
    Public prices As New Dictionary(Of Long, SageLine200SellingPrice)
    Dim LastStkCode As String = ""
    ''' <summary>
    ''' Clears only the per-item values; the band registrations in the arrays are kept.
    ''' </summary>
    Public Sub ResetAllCache()
        prices.Clear()
        StandardPrice = 0
        New_StandardPrice = 0
        StandardPriceID = 0
    End Sub
    Public Function ImportSetFieldValues(stkCode As String, Tag As zTag, StockItem As Sage.Accounting.Stock.StockItem, CellValue As Object, ByRef DataErrorText As String, Optional resetRetainedStockCode As Boolean = False) As Boolean
        ' Tracked separately from LastStkCode, so the import path and GetTagValue each decide on
        ' their own when to reload the cache.
        Static StkCodeNowBeingProcessed As String
        If resetRetainedStockCode Then StkCodeNowBeingProcessed = ""
        If stkCode <> StkCodeNowBeingProcessed Then
            ' Reloading replaces the prices cache, so cell values recorded for the previous item
            ' are discarded unless ImportProcess has already written them.
            Call LoadStkPriceBandDetails(StockItem)
            StkCodeNowBeingProcessed = stkCode
        End If

        haveAReasonToProcess = True
        Dim FieldSaved As Boolean = False
        Dim wk As Object
        Select Case Tag.TagID
            Case 6220
                ' do nothing until end
                New_StandardPrice = CellValue
            Case Else
                Dim PosnInChain As Long = Tag.TagID - 6220
                ' The division yields a Double that is rounded into the Long; for example, tag
                ' 6240 gives 20 / 10 = slot 2. getPriceBandColumnHeadings and GetTagValue use the
                ' same mapping.
                Dim PriceBandIdx As Long = PosnInChain / 10
                Dim Prc As SageLine200SellingPrice
                ' An existing entry keeps its database key and current values, so ImportProcess
                ' can compare old against new.
                If prices.ContainsKey(PriceBandIdx) Then
                    Prc = prices.Item(PriceBandIdx)
                    wk = UCase(CellValue)
                    If wk = STDpriceValue Then
                        Prc.newUseStandard = True
                        Prc.NewPrice = New_StandardPrice
                    Else
                        Prc.NewPrice = ConvertStringToDouble(CellValue)
                        Prc.newUseStandard = False
                    End If
                Else
                    ' No record yet for this band: a new entry with key 0 makes ImportProcess add
                    ' a price record rather than update one.
                    Prc = New SageLine200SellingPrice
                    wk = UCase(CellValue)
                    If wk = STDpriceValue Then
                        Prc.newUseStandard = True
                        Prc.NewPrice = New_StandardPrice
                    Else
                        Prc.NewPrice = ConvertStringToDouble(CellValue)
                        Prc.currentUseStandard = False
                    End If
                    Prc.StockItemPriceDbKey = 0
                    ' PriceBandIdx is the slot SetPriceBandColumn filled for this tag's column.
                    Prc.NewPriceBandDbKey = PriceBandID(PriceBandIdx)
                    prices.Add(PriceBandIdx, Prc)
                End If
        End Select

        ' The values wait in the prices cache until ImportProcess writes them.
        Return FieldSaved
    End Function

    ''' <summary>
    ''' Registers the standard band by name. LoadStkPriceBandDetails matches this ID to find the
    ''' standard price record, and adding it to StandardPriceBandIDlist makes that list non-empty so
    ''' item prices get loaded.
    ''' </summary>
    Public Sub SetStandardPriceBandColumn(PBName As String)
        Dim PBId As Long = acc.curDB.priceBook.lookup.priceBands.GetIDByPriceBandName(PBName)
        If PBId > 0 Then
            StandardPriceBandID = PBId
            StandardPriceBandName = PBName
            If StandardPriceBandIDlist = "" Then
                StandardPriceBandIDlist = PBId
            Else
                StandardPriceBandIDlist = StandardPriceBandIDlist & "," & PBId
            End If
        Else
            MsgBox("Cannot find price band '" & PBName & ", hence Standard prices will be blank", MsgBoxStyle.Critical, ApplicationName)
        End If
    End Sub
    Public Function ImportProcess(StkCode As String, StockItem As Sage.Accounting.Stock.StockItem, ByRef DataErrorText As String,
                                  ByRef StopAllFlg As Boolean) As Boolean


        Dim ProcessComplete As Boolean = False

        If Not haveAReasonToProcess Then Return ProcessComplete

        ' Only a changed standard price is written, and its use-standard flag is left untouched.
        If StandardPrice = New_StandardPrice Then
        Else
            Call UpdatePrice(StandardPriceID, New_StandardPrice, StkCode & " = Standard",
                             DataErrorText, False, False, StopAllFlg)
        End If

        For Each kvp As KeyValuePair(Of Long, SageLine200SellingPrice) In prices
            Dim r As SageLine200SellingPrice = kvp.Value
            ' For example, a band at 10 imported as 12 is updated. A band already using the
            ' standard and imported as X differs whenever its stored price differs from the new
            ' standard, but UpdatePrice then leaves the price alone because useStandard is True.
            If (r.NewPrice <> r.currentPrice) Or (r.currentUseStandard <> r.newUseStandard) Then
                If r.StockItemPriceDbKey = 0 Then
                    Call AddPrice(r.NewPriceBandDbKey, StkCode, r.NewPrice, StkCode & " = " & PriceBandName(kvp.Key),
                                  DataErrorText, True, r.newUseStandard, StopAllFlg)
                Else
                    Call UpdatePrice(r.StockItemPriceDbKey, r.NewPrice, StkCode & " = " & PriceBandName(kvp.Key),
                                     DataErrorText, True, r.newUseStandard, StopAllFlg)
                End If

            End If

        Next
        ProcessComplete = True    ' no need for 3 step process as prices are written from cache immediately
        Return ProcessComplete
    End Function
    ''' <summary>
    ''' Creates a new price record for the stock item in the given band, setting the UseStandard
    ''' flag only when SetUseStandard is True. ImportProcess calls it without reading the return
    ''' value.
    ''' </summary>
    Private Function AddPrice(NewPriceBandDbKey As Long, StkCode As String, newPrice As Double, errTxt As String,
                              ByRef DataErrorText As String, SetUseStandard As Boolean, useStandard As Boolean,
                              ByRef StopAllFlg As Boolean) As Boolean
        Dim rtn As Boolean = False
        Dim FuncName As String = "Update Price " & errTxt
        Dim clName = "Sage.Accounting.PriceBook.StockItemPrices"
        Dim newPriceRec As New Sage.Accounting.PriceBook.StockItemPrice

        ' Runs once unless the exception handler reports the error as recoverable, in which case
        ' Continue Do repeats AddNew on the same record.
        Do
            Try
                With newPriceRec
                    .ItemDbKey = acc.curDB.stock.getIDByCode(StkCode)
                    .Price = newPrice
                    .PriceBandDbKey = NewPriceBandDbKey
                    If SetUseStandard Then .UseStandard = useStandard
                    .AddNew()
                End With


            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                ' Danger here: for every handled exception,it must set DataErrorText, and return False or True
                ' or set the stop flag to True to stop the entire importing
                Dim stopFlag As Boolean = False
                If acc.exceptionHandler.HandleException(newPriceRec, clName, FuncName, ex, DataErrorText, stopFlag, "") Then Continue Do
                ' A stop request from the handler goes back through StopAllFlg to halt the whole
                ' import.
                If stopFlag Then rtn = False : StopAllFlg = True : Exit Do
            Catch ex As Exception

                ' default error handling action is push error through to user
                DataErrorText = "Update Price " & errTxt & " - " & ex.Message
            End Try
            Exit Do
        Loop
        Return rtn
    End Function
    Private Function UpdatePrice(DbKey As Long, newPrice As Double, errTxt As String,
                                 ByRef DataErrorText As String, SetUseStandard As Boolean, useStandard As Boolean,
                                 ByRef StopAllFlg As Boolean) As Boolean
        Dim rtn As Boolean = False
        Dim StockPrice As Sage.Accounting.PriceBook.StockItemPrice
        Dim StockPrices As Sage.Accounting.PriceBook.StockItemPrices = New Sage.Accounting.PriceBook.StockItemPrices()
        ' Looks up the existing record by its StockItemPrice key; the null check below reports a
        ' key that finds no record.
        StockPrices.Query.Filters.Add(New Sage.ObjectStore.Filter("StockItemPrice", DbKey))
        StockPrice = StockPrices.First
        Dim FuncName As String = "Update Price " & errTxt
        Dim clName = "Sage.Accounting.PriceBook.StockItemPrices"
        acc.exceptionHandler.AddAllowables(StockPrice, clName)

        Do
            Try
                If IsNothing(StockPrice) Then
                    DataErrorText = "Cannot find stock price record for " & errTxt
                    Exit Do
                End If
                With StockPrice
                    Dim ChangedFlag As Boolean = False
                    If SetUseStandard And .UseStandard <> useStandard Then
                        .UseStandard = useStandard
                        ChangedFlag = True
                    End If
                    ' With use-standard on, the stored price is left as it is, so only the flag
                    ' can change.
                    If Not useStandard Then
                        If Convert.ToDouble(.Price) <> newPrice Then
                            .Price = newPrice
                            ChangedFlag = True
                        End If
                    End If
                    ' Writes only when a value actually differs, so an unchanged record costs no
                    ' update.
                    If ChangedFlag Then .Update()
                End With


            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                ' Danger here: for every handled exception,it must set DataErrorText, and return False or True
                ' or set StopAllFlg to True to stop the entire importing
                If acc.exceptionHandler.HandleException(StockPrice, clName, FuncName, ex, DataErrorText, StopAllFlg, "") Then Continue Do
            Catch ex As Exception

                ' default error handling action is push error through to user
                DataErrorText = "Update Price " & errTxt & " - " & ex.Message
                Exit Do
            End Try
            Exit Do
        Loop
        Return rtn
    End Function
    ''' <summary>
    ''' Fills the slot at NextIndex. A name that does not resolve to an ID above zero leaves
    ''' NextIndex where it is, and once NextIndex passes MaxSellPrices further bands are ignored.
    ''' </summary>
    Public Sub SetPriceBandColumn(PBName As String)
        If NextIndex <= MaxSellPrices Then

            PriceBandID(NextIndex) = acc.curDB.priceBook.lookup.priceBands.GetIDByPriceBandName(PBName)
            If PriceBandID(NextIndex) > 0 Then
                PriceBandName(NextIndex) = PBName
                PriceBandCurCode(NextIndex) = acc.curDB.priceBook.lookup.priceBands.GetCurrencyCodeByID(PriceBandID(NextIndex))
                If StandardPriceBandIDlist = "" Then
                    StandardPriceBandIDlist = PriceBandID(NextIndex)
                Else
                    StandardPriceBandIDlist = StandardPriceBandIDlist & "," & PriceBandID(NextIndex)
                End If
                NextIndex += 1
            End If
        End If
    End Sub
    Public Function getPriceBandColumnHeadings() As Boolean
        Dim result As Boolean = True
        ' The standard band is always looked up by the name Standard, and that name is written as
        ' the heading of the 6220 column.
        StandardPriceBandName = "Standard"
        SetStandardPriceBandColumn(StandardPriceBandName)
        For Each kvp As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            With kvp.Value
                ' Only selling-price tags placed in a sheet column are considered.
                If .TagID > 6210 And .TagID < 7000 Then
                    If .ExcelColumnNo > 0 Then
                        Select Case .TagID
                            Case 6220
                                excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagExtra, .ExcelColumnNo, StandardPriceBandName)
                            Case Else

                                Dim PosnInChain As Long = .TagID - 6220
                                Dim PriceBandIdx As Long = PosnInChain / 10
                                If .ExcelColumnNo > 0 Then
                                    ' The band name is read from the PostTrans_TagExtra row of
                                    ' this tag's column.
                                    Dim x As String = excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_TagExtra, .ExcelColumnNo)
                                    Dim errtxt As String = ""
                                    ' A blank cell or the placeholder Set Band leaves this
                                    ' column's slot unregistered.
                                    If x = "" Then
                                    ElseIf x = "Set Band" Then
                                    ElseIf acc.curDB.priceBook.lookup.priceBands.validate(x, errtxt) Then
                                        ' Pointing NextIndex at the column's slot makes
                                        ' SetPriceBandColumn fill the same index that
                                        ' ImportSetFieldValues and GetTagValue later derive from
                                        ' the tag.
                                        NextIndex = PriceBandIdx
                                        Call SetPriceBandColumn(x)
                                    Else
                                        excelHelper.ActiveSheetSelectCellRange(.ExcelColumnLetter & templateStructure.PostTrans_TagExtra)
                                        MsgBox("The price band name in cell " & .ExcelColumnLetter & templateStructure.PostTrans_TagExtra & " is invalid.", MsgBoxStyle.Critical, ApplicationName)
                                        result = False
                                        ' The first invalid name stops the scan, and the whole
                                        ' heading check returns False.
                                        GoTo 3333
                                    End If
                                End If
                        End Select
                    End If

                End If

            End With
        Next
3333:
        Return result
    End Function
    Private Function LoadStkPriceBandDetails(StkRec As Sage.Accounting.Stock.StockItem) As Boolean
        ' With no band registered there is nothing to match, so the cache is left as it was.
        If StandardPriceBandIDlist = "" Then
            Return True
        End If
        prices.Clear()
        For Each PriceRec As Sage.Accounting.PriceBook.StockItemPrice In StkRec.StockItemPrices
            With DirectCast(PriceRec, Sage.Accounting.PersistentStockItemPrice)
                Dim BandID As Long = .PriceBandDbKey

                ' The standard band's record supplies the standard price, and New_StandardPrice
                ' starts equal to it, so a sheet without a 6220 cell leaves the standard
                ' unchanged.
                If BandID = StandardPriceBandID Then
                    StandardPrice = PriceRec.Price
                    New_StandardPrice = PriceRec.Price
                    StandardPriceID = .StockItemPrice
                Else
                    ' Each other record goes into the first slot registered with its band; bands
                    ' not mapped to a column are skipped.
                    For i As Integer = 1 To MaxSellPrices
                        If BandID = PriceBandID(i) Then
                            Dim Prc As New SageLine200SellingPrice
                            With Prc
                                .StockItemPriceDbKey = DirectCast(PriceRec, Sage.Accounting.PersistentStockItemPrice).StockItemPrice
                                .currentPrice = PriceRec.Price
                                .currentUseStandard = PriceRec.UseStandard
                            End With
                            prices.Add(i, Prc)
                            Exit For
                        End If
                    Next
                End If
            End With

        Next
        Return True
    End Function
    Public Function LoadStkPriceBandForStock(StkCode As String, StkRec As Sage.Accounting.Stock.StockItem) As Boolean
        Dim result As Boolean = False
        ' Reloads only when the stock code changes, clearing the whole cache first.
        If LastStkCode = StkCode Then
            result = True
        Else
            LastStkCode = StkCode
            ResetAllCache()
            result = LoadStkPriceBandDetails(StkRec)
        End If
        Return result
    End Function
    Public Function GetTagValue(StkCode As String, StkRec As Sage.Accounting.Stock.StockItem, TagID As Long) As String
        If LoadStkPriceBandForStock(StkCode, StkRec) Then Return GetTagValue(TagID)
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the cached current value for a tag. Tag 6220 gives the standard price; a band slot
    ''' gives X when it uses the standard and its current price otherwise; a band with no record
    ''' gives an empty string. For example, tag 6230 maps to slot 1.
    ''' </summary>
    Private Function GetTagValue(TagID As Long) As String
        Dim rtn As Object = Nothing
        Select Case TagID
            Case 6220
                rtn = StandardPrice
            Case Else
                Dim PosnInChain As Long = TagID - 6220
                Dim PriceBandIdx As Long = PosnInChain / 10
                If prices.ContainsKey(PriceBandIdx) Then
                    With prices(PriceBandIdx)
                        If .currentUseStandard Then
                            rtn = STDpriceValue
                        Else
                            rtn = .currentPrice
                        End If
                    End With
                End If
        End Select
        If IsNothing(rtn) Then Return ""
        ' The Object holding a Double is converted to String on return.
        Return rtn
    End Function

End Class
