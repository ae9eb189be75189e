' Moves supplier records of a Sage 200 stock item between spreadsheet tag columns and the item's
' Suppliers collection, for up to MaxList units per item. On export, GetTagValue loads the item's
' suppliers into currentlist once per stock code, optionally moves one of them to unit 1, and
' returns the field a tag asks for. On import, ImportSetFieldValues is called for each cell to
' fill newList by unit, and ImportProcess then deletes suppliers absent from newList, updates the
' matched ones and adds the rest. validateTags sets the mapped-unit count that LoadRelatedItems
' checks, so it needs to run before any load. ResetAllCache clears the shared lists, the import
' flag and the cached stock code.
Imports Sage
Imports Sage.ObjectStore

Public Class SageLine200StkSuppliers
    ''' <summary>
    ''' Number of supplier units a sheet can carry; AddToNewList creates exactly this many newList
    ''' entries and validateTags checks the code tag of each one.
    ''' </summary>
    Const MaxList As Integer = 5
    ''' <summary>
    ''' One supplier row, used both for what is read from Sage (currentlist) and for what the sheet
    ''' supplies (newList).
    ''' </summary>
    Public Class Sage200StockSuppliers
        Public ItemDbKey As Long = 0  'Itemcode
        Public Preferred As Boolean = False
        Public LeadTimeUnit As Long = 0    'TimeUnit  
        ''' <summary>
        ''' 1 January 1900 is the not-set value for every date field here; ImportProcess writes a
        ''' date to Sage only when it differs from this value.
        ''' </summary>
        Public ListPriceExpiryDate As Date = DateSerial(1900, 1, 1)
        Public ListSourceID As Long = 0   'PricingSource
        Public CountryOfOriginDbKey As Long = 0   'IC_StkCodeSupp.CountryOfOrigin (Default to  IC_STOCK.CountryOfOrigin)
        Public ListPrice As Double = 0
        Public LeadTime As Double = 0
        Public UsualOrderQuantity As Double = 0
        Public MinimumOrderQuantity As Double = 0
        Public ListBasePrice As Double = 0

        Public Catalogueprice As Double = 0
        Public CataloguepriceDate As Date = DateSerial(1900, 1, 1)


        Public Code As String = ""
        Public Name As String = ""
        Public SupplierStockCode As String = ""
        Public CountryOfOrigin As String = ""
        Public LastOrderDate As Date = DateSerial(1900, 1, 1)

        ''' <summary>
        ''' Unit number (1 to MaxList), set only when field 1 fills the unit's code; it appears only
        ''' in import error messages.
        ''' </summary>
        Public _tagIndex As Long = 0
        ''' <summary>
        ''' Set by ImportProcess when this unit matched an existing supplier, so the add loop skips
        ''' it.
        ''' </summary>
        Public _ProcessedFlg As Boolean = False

    End Class

    ''' <summary>
    ''' Count of StSuppCode tags mapped without a gap, set by validateTags; LoadRelatedItems treats
    ''' more suppliers than this as not fitting the sheet. It stays 0 until validateTags runs, so
    ''' until then any supplier exceeds it.
    ''' </summary>
    Private NumberOfTagColumnsMapped As Long = 0
    ''' <summary>
    ''' Set by ImportSetFieldValues; ImportProcess does nothing while it is False.
    ''' </summary>
    Private haveAReasonToPRocess As Boolean = False
    ''' <summary>
    ''' Suppliers read from Sage for lastStockItem, keyed by position from 1 after the reordering in
    ''' LoadRelatedItems.
    ''' </summary>
    Dim currentlist As New Dictionary(Of Long, Sage200StockSuppliers)
    ''' <summary>
    ''' Sheet values keyed by unit number 1 to MaxList.
    ''' </summary>
    Dim newList As New Dictionary(Of Long, Sage200StockSuppliers)
    ''' <summary>
    ''' Supplier code to place as unit 1 on export; when it is empty the preferred supplier goes
    ''' first instead.
    ''' </summary>
    Dim FirstColumnData As String = ""

    Public Sub SetFirstColumn(_FirstColumnData As String)
        FirstColumnData = _FirstColumnData
    End Sub
    ''' <summary>
    ''' Clearing lastStockItem makes the next LoadRelatedItems call read the suppliers from Sage
    ''' again.
    ''' </summary>
    Public Sub ResetAllCache()

        currentlist.Clear()
        newList.Clear()
        haveAReasonToPRocess = False
        lastStockItem = Nothing

    End Sub

    ''' <summary>
    ''' Applies newList to StockItem.Suppliers in two passes: existing suppliers are deleted or
    ''' updated, then unprocessed units that have a code are added. Sage accounting exceptions go to
    ''' the exception handler, whose True answer retries the same step; any other exception writes
    ''' DataErrorText and leaves the function at once, skipping the rest of both passes.
    ''' </summary>
    Public Function ImportProcess(StkCode As String, StockItem As Sage.Accounting.Stock.StockItem, ByRef DataErrorText As String, StopAllFlg As Boolean) As Boolean
        ImportProcess = False
        If haveAReasonToPRocess = False Then Exit Function
        Dim rcdSkipped As Boolean = False
        Dim loadStopped As Boolean = False
        ' offerIgnoreLine is False, so a stock item with more suppliers than mapped columns shows
        ' a message and sets loadStopped instead of asking the user.
        LoadRelatedItems(StkCode, StockItem, loadStopped, rcdSkipped, False)
        If loadStopped Then Exit Function

        ' Done before any write, so at most one unit sent to Sage is marked preferred.
        SetOnlyONEpreferred()

        Dim stkSup As Sage.Accounting.Stock.StockItemSupplier
        Dim value As KeyValuePair(Of Long, Sage200StockSuppliers)


' Target used to restart the enumeration after a delete, because removing a supplier changes the
' collection being walked; suppliers already matched are updated again on the restarted pass.
nextitem:
        'loop through existing list, delete if not in new list, otherwise update
        For Each stkSup In StockItem.Suppliers
            Dim supCode = stkSup.Supplier.Reference
            Dim oldvalue = getOldValueByCode(supCode)
            ' Matching is by supplier reference, ignoring case. Empty units keep Code "" and so
            ' never match a real reference. If two units carry the same code, only the first in
            ' newList is matched and marked processed; the other is left for the add loop.
            Dim Newvalue = getNewValueByCode(supCode)
            If IsNothing(Newvalue) Then
                Dim ErrorLocationText As String = "Delete Stock Supplier " & StkCode & " " & supCode
                Dim objectTypeName As String = "Sage.Accounting.Stock.StockItemSupplier"
                acc.exceptionHandler.AddAllowables(stkSup, objectTypeName)
                ' Retry loop: HandleException returning True repeats the delete, while False gives
                ' up on this supplier and moves on to the next one.
                While True
                    Try
                        stkSup.Delete()
                        ' A successful delete must restart the walk; see the nextitem target.
                        GoTo nextitem
                    Catch excep As Sage.Accounting.Exceptions.SageAccountingException
                        If acc.exceptionHandler.HandleException(stkSup, objectTypeName, ErrorLocationText, excep, DataErrorText, StopAllFlg, "") Then
                            Continue While
                        End If
                        Exit While
                    Catch ex As Exception
                        DataErrorText = "Delete Alternative code " & supCode & " for Stock item '" & StkCode & "'- " & ex.Message
                        Exit Function
                    End Try
                End While
            Else
                Dim ErrorLocationText As String = "Update Stock Supplier " & StkCode & " " & supCode
                Dim objectTypeName As String = "Sage.Accounting.Stock.StockItemSupplier"
                acc.exceptionHandler.AddAllowables(stkSup, objectTypeName)
                While True
                    Try
                        ' If the country code fails validation nothing is written and the unit
                        ' stays unprocessed; the add loop then fails the same check, so the unit
                        ' is skipped altogether.
                        If acc.curDB.lookup.countryCode.validate(Newvalue.CountryOfOrigin, DataErrorText, True) Then
                            With stkSup
                                .Preferred = Newvalue.Preferred
                                .LeadTime = Newvalue.LeadTime
                                ' The sheet numbers are cast straight to the Sage enums, with no
                                ' range check here.
                                .LeadTimeUnit = CType(Newvalue.LeadTimeUnit, Accounting.Stock.TimeUnitEnum)
                                If Newvalue.ListPriceExpiryDate <> DateSerial(1900, 1, 1) Then .ListPriceExpiryDate = Newvalue.ListPriceExpiryDate
                                .PricingSource = CType(Newvalue.ListSourceID, Accounting.Stock.PricingSourceEnum)

                                .ListPrice = Newvalue.ListPrice
                                .UsualOrderQuantity = Newvalue.UsualOrderQuantity
                                .MinimumOrderQuantity = Newvalue.MinimumOrderQuantity
                                .ListBasePrice = Newvalue.ListBasePrice
                                .CataloguePrice = Newvalue.Catalogueprice
                                If Newvalue.CataloguepriceDate <> DateSerial(1900, 1, 1) Then .CataloguePriceDate = Newvalue.CataloguepriceDate
                                .SupplierStockCode = Newvalue.SupplierStockCode

                                ' An empty country leaves the supplier's current country of origin
                                ' in place.
                                If Newvalue.CountryOfOrigin <> "" Then .CountryOfOrigin = acc.curDB.lookup.countryCode.getObjByCode(Newvalue.CountryOfOrigin)

                                'LastOrderDate is read-only and is not updated

                                Newvalue._ProcessedFlg = True
                                ' The processed flag is set before Update, so a unit whose update
                                ' fails is still treated as handled and is not added as a new
                                ' supplier.
                                .Update()
                            End With
                        End If
                        Exit While
                    Catch excep As Sage.Accounting.Exceptions.SageAccountingException
                        If acc.exceptionHandler.HandleException(stkSup, objectTypeName, ErrorLocationText, excep, DataErrorText, StopAllFlg, "") Then
                            Continue While
                        End If
                        Exit While
                    Catch ex As Exception
                        DataErrorText = "Update Alternative Stock item in tag " & Newvalue._tagIndex & " '" & Newvalue.Name & "' - " & ex.Message

                        Exit Function
                    End Try
                End While
            End If
        Next

        ' loop through new list, and add all the new ones
        For Each value In newList
            ' A unit not matched to an existing supplier becomes a new supplier only if it has a
            ' code and both the supplier code and the country pass validation; DataErrorText is
            ' passed to both validators.
            If value.Value._ProcessedFlg = False Then
                If value.Value.Code <> "" Then
                    If acc.curDB.supplier.validate(value.Value.Code, DataErrorText) = True Then
                        If acc.curDB.lookup.countryCode.validate(value.Value.CountryOfOrigin, DataErrorText, True) Then
                            ' The new row is created before the retry loop, so a retry works on
                            ' the same row rather than adding another one.
                            stkSup = StockItem.Suppliers.AddNew()
                            Dim ErrorLocationText As String = "Add Stock Supplier " & StkCode & " " & value.Value.Preferred
                            Dim objectTypeName As String = "Sage.Accounting.Stock.StockItemSupplier"
                            acc.exceptionHandler.AddAllowables(stkSup, objectTypeName)
                            While True
                                Try

                                    With stkSup
                                        .Supplier = acc.curDB.supplier.getObjByCode(value.Value.Code)
                                        .Preferred = value.Value.Preferred
                                        .LeadTime = value.Value.LeadTime
                                        .LeadTimeUnit = CType(value.Value.LeadTimeUnit, Accounting.Stock.TimeUnitEnum)
                                        If value.Value.ListPriceExpiryDate <> DateSerial(1900, 1, 1) Then .ListPriceExpiryDate = value.Value.ListPriceExpiryDate
                                        .PricingSource = CType(value.Value.ListSourceID, Accounting.Stock.PricingSourceEnum)
                                        .ListPrice = value.Value.ListPrice
                                        .UsualOrderQuantity = value.Value.UsualOrderQuantity
                                        .MinimumOrderQuantity = value.Value.MinimumOrderQuantity
                                        .ListBasePrice = value.Value.ListBasePrice
                                        .CataloguePrice = value.Value.Catalogueprice
                                        If value.Value.CataloguepriceDate <> DateSerial(1900, 1, 1) Then .CataloguePriceDate = value.Value.CataloguepriceDate
                                        .SupplierStockCode = value.Value.SupplierStockCode
                                        If value.Value.CountryOfOrigin <> "" Then .CountryOfOrigin = acc.curDB.lookup.countryCode.getObjByCode(value.Value.CountryOfOrigin)
                                        .Update()
                                    End With
                                    Exit While
                                Catch excep As Sage.Accounting.Exceptions.SageAccountingException
                                    If acc.exceptionHandler.HandleException(stkSup, objectTypeName, ErrorLocationText, excep, DataErrorText, StopAllFlg, "") Then
                                        Continue While
                                    End If
                                    Exit While
                                Catch ex As Exception
                                    DataErrorText = "Add Alternative Stock item in tag " & value.Value._tagIndex & " '" & value.Value.Name & "' - " & ex.Message

                                    Exit Function
                                End Try
                            End While
                        End If
                    End If
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Linear, case-insensitive search of currentlist by supplier code; returns Nothing when no
    ''' entry matches.
    ''' </summary>
    Private Function getOldValueByCode(Key As String) As Sage200StockSuppliers
        getOldValueByCode = Nothing
        Dim Value As KeyValuePair(Of Long, Sage200StockSuppliers)
        For Each Value In currentlist
            If UCase(Value.Value.Code) = UCase(Key) Then
                Return Value.Value
            End If
        Next
    End Function

    ''' <summary>
    ''' The same search over newList; the first match in enumeration order wins.
    ''' </summary>
    Private Function getNewValueByCode(Key As String) As Sage200StockSuppliers
        getNewValueByCode = Nothing
        Dim Value As KeyValuePair(Of Long, Sage200StockSuppliers)
        For Each Value In newList
            If UCase(Value.Value.Code) = UCase(Key) Then
                Return Value.Value
            End If
        Next
    End Function
    ''' <summary>
    ''' Runs an ObjectStore query filtered on ItemDbKey equal to DbKey and returns the first
    ''' StockItemSupplier it yields.
    ''' </summary>
    Private Function getSupplierObjByDbKey(DbKey As Long) As Accounting.Stock.StockItemSupplier

        Dim suppbyItemCode As New Accounting.Stock.StockItemSuppliers
        suppbyItemCode.Query.Filters.Add(New Filter("ItemDbKey", DbKey))
        Return suppbyItemCode.First
    End Function

    ''' <summary>
    ''' Only the last preferred unit in key order is kept. If units 2 and 4 are both marked
    ''' preferred, unit 2 is cleared and unit 4 stays. newList is keyed by unit number.
    ''' </summary>
    Private Sub SetOnlyONEpreferred()
        ' Keys start at 1, so 0 means no preferred unit has been seen yet.
        Dim preferredvalue As Long = 0
        Dim Value As KeyValuePair(Of Long, Sage200StockSuppliers)
        For Each Value In newList
            If Value.Value.Preferred Then
                If preferredvalue > 0 Then
                    newList.Item(preferredvalue).Preferred = False
                End If
                preferredvalue = Value.Key
            End If
        Next
    End Sub


    ''' <summary>
    ''' Records one sheet cell into newList for the unit and field encoded in the tag. Worked
    ''' example: TagID 3035 gives tagIndex 2035, unit 2 from the first digit and field 35 from the
    ''' last two digits, so the cell becomes unit 2's list price through AddToNewList(6, 2, value).
    ''' The two-digit field codes are renumbered to the field numbers AddToNewList uses.
    ''' </summary>
    Public Function ImportSetFieldValues(ByVal Tag As zTag, ByVal stkGroup As Sage.Accounting.Stock.StockItem, ByVal CellValue As Object, ByRef DataErrorText As String) As Boolean

        ' Field codes carried in the last two digits of tagIndex; GetTagValue decodes the same
        ' values.
        Const STKSUPPCODEtag As Long = 10
        Const STKSUPPPREFERREDtag As Long = 13
        Const STKSUPPLEADTIMEtag As Long = 15
        Const STKSUPPLEADTIMEUnittag As Long = 20
        Const STKSUPPUSUALORDERQTYUnittag As Long = 25
        Const STKSUPPMINORDERQTYUnittag As Long = 30
        Const STKSUPPLISTPRICEtag As Long = 35
        Const STKSUPPLISTBASEPRICEtag As Long = 40
        ' Code 45 also writes the supplier code, but without setting _tagIndex.
        Const STKSUPPCODEtag2 As Long = 45
        Const STKSUPPLISTPRICEEXPTAGDAteTag As Long = 50
        Const STKSUPPLISTPRICESourcetag As Long = 55
        Const STKSUPPCATALOGUEPRICETag As Long = 60
        Const STKSUPPCATALOGUEPRICEDAteTag As Long = 65
        Const STKSUPPLASTORDerTag As Long = 70
        Const STKSUPPCOUNTRYOFORIGINTag As Long = 75
        Const STKSUPPCUPPLIERSTKCODETag As Long = 80

        ' Any call arms ImportProcess, even one whose field code matches no case below.
        haveAReasonToPRocess = True

        ImportSetFieldValues = False   'return true if ignore all lines with the same alt code
        Dim tagIndex As Long
        Dim unitNumber As Long
        tagIndex = Tag.TagID - 1000
        ' Left and Right work on the number's text, so only its first digit and last two digits
        ' are read; TagIDs 2010 to 6080 give units 1 to 5.
        unitNumber = ConvertStringToDouble(Left(tagIndex, 1))
        Select Case CLng(ConvertStringToDouble(Right(tagIndex, 2)))
            Case STKSUPPCODEtag
                AddToNewList(1, unitNumber, CellValue)

            Case STKSUPPPREFERREDtag
                AddToNewList(16, unitNumber, CellValue)

            Case STKSUPPLEADTIMEtag
                AddToNewList(2, unitNumber, CellValue)
            Case STKSUPPLEADTIMEUnittag
                AddToNewList(3, unitNumber, CellValue)
            Case STKSUPPUSUALORDERQTYUnittag
                AddToNewList(4, unitNumber, CellValue)
            Case STKSUPPMINORDERQTYUnittag
                AddToNewList(5, unitNumber, CellValue)
            Case STKSUPPLISTPRICEtag
                AddToNewList(6, unitNumber, CellValue)
            Case STKSUPPLISTBASEPRICEtag
                AddToNewList(7, unitNumber, CellValue)
            Case STKSUPPCODEtag2
                AddToNewList(8, unitNumber, CellValue)
            Case STKSUPPLISTPRICEEXPTAGDAteTag
                AddToNewList(9, unitNumber, CellValue)
            Case STKSUPPLISTPRICESourcetag
                AddToNewList(10, unitNumber, CellValue)
            Case STKSUPPCATALOGUEPRICETag
                AddToNewList(11, unitNumber, CellValue)
            Case STKSUPPCATALOGUEPRICEDAteTag
                AddToNewList(12, unitNumber, CellValue)
            Case STKSUPPLASTORDerTag
                AddToNewList(13, unitNumber, CellValue)
            Case STKSUPPCOUNTRYOFORIGINTag
                AddToNewList(14, unitNumber, CellValue)
            Case STKSUPPCUPPLIERSTKCODETag
                AddToNewList(15, unitNumber, CellValue)
        End Select

    End Function

    ''' <summary>
    ''' Writes one field of one unit. CellValue is assigned through Visual Basic's late-bound
    ''' conversion, so text that does not convert to the field's type throws here.
    ''' </summary>
    Private Sub AddToNewList(fieldNo As Long, unitNumber As Long, CellValue As Object)
        ' The first call after ResetAllCache creates an empty row for each unit 1 to MaxList, so
        ' later lookups by unit find a row.
        If newList.Count = 0 Then
            For i As Long = 1 To MaxList
                Dim value = New Sage200StockSuppliers
                newList.Add(i, value)
            Next
        End If

        Dim curValue As Sage200StockSuppliers
        ' A unit outside 1 to MaxList is not a key, and Item throws.
        curValue = newList.Item(unitNumber)
        With curValue
            Select Case fieldNo
                Case 1
                    .Code = CellValue
                    ._tagIndex = unitNumber
                Case 2
                    .LeadTime = CellValue
                Case 3
                    .LeadTimeUnit = CellValue
                Case 4
                    .UsualOrderQuantity = CellValue
                Case 5
                    .MinimumOrderQuantity = CellValue
                Case 6
                    .ListPrice = CellValue
                Case 7
                    .ListBasePrice = CellValue
                Case 8
                    .Code = CellValue
                Case 9
                    .ListPriceExpiryDate = CellValue
                Case 10
                    .ListSourceID = CellValue
                Case 11
                    .Catalogueprice = CellValue
                Case 12
                    .CataloguepriceDate = CellValue
                Case 13
                    .LastOrderDate = CellValue
                Case 14
                    .CountryOfOrigin = CellValue
                Case 15
                    .SupplierStockCode = CellValue
                Case 16
                    'the first character will be the bool
                    If UCase(Left(CellValue, 1)) = "Y" Or UCase(Left(CellValue, 1)) = "T" Then
                        ' Yes, y, True and t all count as preferred.
                        .Preferred = True
                    Else
                        ' Blank and any other text clear the flag.
                        .Preferred = False
                    End If
            End Select



        End With

    End Sub

    ''' <summary>
    ''' Checks that the StSuppCode tags are mapped from unit 1 onward without gaps and counts them.
    ''' TagPrevious starts at 1010, one step below the first code tag, and each mapped tag must lie
    ''' no more than 1000 above the last mapped one. Worked example: with 2010 and 4010 mapped, 4010
    ''' minus 2010 is 2000, so it fails; with only 3010 mapped, 3010 minus 1010 also fails, so
    ''' mapping must begin at unit 1.
    ''' </summary>
    Public Function validateTags() As Boolean
        NumberOfTagColumnsMapped = 0
        Dim TagPrevious As Long = 1000 + 010

        ' Visits 2010, 3010, 4010, 5010 and 6010, the code tag of each unit.
        For i As Long = (2000 + 010) To (1000 + 010) + MaxList * 1000 Step 1000
            ' A column number above 0 is treated as a mapped tag.
            If templateStructure.tagDefinitions.GetTagColumnByID(i) > 0 Then
                If i - TagPrevious > 1000 Then
                    MsgBox("You have specified tags for StSuppCode.  These must be consistantly specified.  You can not specify 1,2 and 4 and miss out 3.", MsgBoxStyle.Critical, ApplicationName)
                    Return False
                End If

                TagPrevious = i
                NumberOfTagColumnsMapped += 1
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Stock code whose suppliers currentlist holds. It is set before the suppliers are read, so a
    ''' load that stops part way is not repeated for the same code.
    ''' </summary>
    Dim lastStockItem As String
    ''' <summary>
    ''' Fills currentlist from StkItem.Suppliers only when StkCode differs from lastStockItem, so
    ''' repeated tag reads for one item read Sage once. Suppliers are numbered from 1 in collection
    ''' order, then one may be swapped into position 1. The result is True on every path, so a stop
    ''' is reported only through StopFlg.
    ''' </summary>
    Private Function LoadRelatedItems(StkCode As String, StkItem As Accounting.Stock.StockItem, ByRef StopFlg As Boolean, ByRef ignoreThisLine As Boolean, offerIgnoreLine As Boolean) As Boolean
        LoadRelatedItems = False
        If StkCode <> lastStockItem Then
            lastStockItem = StkCode
            currentlist.Clear()    'We only cache the last one, which shoudl speak 50x
            Dim lLineCnt As Long = 1
            Dim SortFirstThis As Long = 0
            Dim stkSupp As Sage.Accounting.Stock.StockItemSupplier
            For Each stkSupp In StkItem.Suppliers
                ' Each supplier beyond the mapped unit columns triggers the check, because it has
                ' no column on the sheet and a reimport would delete it.
                If lLineCnt > NumberOfTagColumnsMapped Then
                    Dim MoreThanMes As String = "StSuppCode1-5"
                    ' With offerIgnoreLine the user chooses; once StSuppCode1 is recorded as
                    ' ignored, the question is skipped and the line is marked to be ignored.
                    If offerIgnoreLine Then  'reimporting must be like from the start when not offered
                        If Not acc.exceptionHandler.isIgnored("StSuppCode1") Then
                            ' The status window is hidden while the question is shown and restored
                            ' afterwards.
                            windowManager.frmStatusTempHide()
                            ' CancelAll stops the load; each proceed answer marks the line to be
                            ' skipped, and ProceedAlways and ProceedThisImport also store the
                            ' choice under StSuppCode1.
                            Select Case acc.exceptionHandler.AskAboutException("You have mapped " & NumberOfTagColumnsMapped & " of " & MoreThanMes & " tags, but the stock item '" & StkCode & " has more records than this number of columns, thus reimporting will delete some entries, because they will not be listed on the sheet." & vbCrLf & vbCrLf & "Please specify more " & MoreThanMes & " tags, or ignore (Skip this record extraction)", "", "Stock Extraction", True)
                                Case zSage200ExceptionHandler.exceptionQresponse.CancelAll
                                    StopFlg = True
                                    Exit For
                                Case zSage200ExceptionHandler.exceptionQresponse.Proceed
                                    ignoreThisLine = True
                                Case zSage200ExceptionHandler.exceptionQresponse.ProceedAlways
                                    acc.exceptionHandler.AddAllImport("StSuppCode1")
                                    ignoreThisLine = True
                                Case zSage200ExceptionHandler.exceptionQresponse.ProceedThisImport
                                    ignoreThisLine = True
                                    acc.exceptionHandler.AddThisImport("StSuppCode1")
                            End Select
                            windowManager.frmStatusTempShowAgain()
                        Else
                            ignoreThisLine = True
                        End If
                    Else
                        ' Without offerIgnoreLine, as on import, too many suppliers is fatal for
                        ' this item.
                        MsgBox("You have mapped " & NumberOfTagColumnsMapped & " of " & MoreThanMes & " tags, but the stock item '" & StkCode & " has more records than this number of columns, thus reimporting will delete some entries, because they will not be listed on the sheet." & vbCrLf & vbCrLf & "Please specify more " & MoreThanMes & " tags", MsgBoxStyle.Critical, ApplicationName)
                        StopFlg = True
                        Exit For
                    End If
                End If
                ' After a proceed answer the supplier is still added, so currentlist keys can
                ' exceed the mapped count.
                Dim newrep As New Sage200StockSuppliers

                With newrep
                    .ItemDbKey = stkSupp.ItemDbKey
                    .Code = stkSupp.Supplier.Reference
                    .Name = acc.curDB.supplier.GetName(.Code)
                    .SupplierStockCode = stkSupp.SupplierStockCode
                    .ListPrice = stkSupp.ListPrice
                    .LeadTime = stkSupp.LeadTime
                    .LeadTimeUnit = stkSupp.LeadTimeUnit
                    .UsualOrderQuantity = stkSupp.UsualOrderQuantity
                    .MinimumOrderQuantity = stkSupp.MinimumOrderQuantity
                    .ListPrice = stkSupp.ListPrice
                    .ListPriceExpiryDate = stkSupp.ListPriceExpiryDate
                    .ListBasePrice = stkSupp.ListBasePrice
                    .CountryOfOriginDbKey = stkSupp.CountryOfOriginDbKey


                    .Catalogueprice = stkSupp.CataloguePrice
                    .CataloguepriceDate = stkSupp.CataloguePriceDate
                    .LastOrderDate = stkSupp.DateLastOrder

                    ' A key of 0 means no country, which leaves CountryOfOrigin empty.
                    If .CountryOfOriginDbKey > 0 Then
                        .CountryOfOrigin = acc.curDB.lookup.countryCode.GetCodeAndNameByID(.CountryOfOriginDbKey, False)
                    End If

                    .ListSourceID = stkSupp.PricingSource
                    .Preferred = stkSupp.Preferred
                End With

                ' Chooses which supplier becomes unit 1: the one whose code equals FirstColumnData
                ' or, when that is empty, the preferred one. A later match replaces an earlier
                ' one.
                If FirstColumnData <> "" Then
                    If newrep.Code = FirstColumnData Then
                        SortFirstThis = lLineCnt
                    End If
                Else
                    If lLineCnt > 1 Then 'don't swap
                        If stkSupp.Preferred = True Then
                            SortFirstThis = lLineCnt
                        End If
                    End If
                End If
                currentlist.Add(lLineCnt, newrep)

                lLineCnt += 1
            Next

            ' Swaps the chosen entry with entry 1 and leaves the other positions alone. Example:
            ' suppliers A, B and C with C preferred become C, B, A.
            If SortFirstThis > 1 Then 'swap it
                Dim temp As New Sage200StockSuppliers
                Dim temp2 As New Sage200StockSuppliers
                temp2 = currentlist.Item(SortFirstThis)
                temp = currentlist.Item(1)
                currentlist.Item(SortFirstThis) = temp
                currentlist.Item(1) = temp2
            End If

        End If

        LoadRelatedItems = True
    End Function

    ''' <summary>
    ''' Export entry point: makes sure currentlist holds the suppliers of StkCode, then reads the
    ''' tag from it. It returns Nothing only if the load reports False.
    ''' </summary>
    Public Function GetTagValue(StkCode As String, StkItem As Accounting.Stock.StockItem, Tag As zTag, accLookup As SageLine200Lookup, ByRef StopFlg As Boolean, ByRef ignoreThisLine As Boolean, offerIgnoreLine As Boolean) As String
        If LoadRelatedItems(StkCode, StkItem, StopFlg, ignoreThisLine, offerIgnoreLine) Then
            Return GetTagValue(Tag, accLookup)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Reads one field from the currentlist entry of the tag's unit, decoded as in
    ''' ImportSetFieldValues, and returns it as text. A unit with no supplier, or field code 45,
    ''' gives an empty string.
    ''' </summary>
    Private Function GetTagValue(Tag As zTag, accLookup As PostTrans200obj.SageLine200Lookup) As String
        '1000- 999 = Field (1000+)
        ' 9 = Unit (000+)
        Const STKSUPPCODEtag As Long = 10
        Const STKSUPPPREFERREDtag As Long = 13
        Const STKSUPPLEADTIMEtag As Long = 15
        Const STKSUPPLEADTIMEUnittag As Long = 20
        Const STKSUPPUSUALORDERQTYUnittag As Long = 25
        Const STKSUPPMINORDERQTYUnittag As Long = 30
        Const STKSUPPLISTPRICEtag As Long = 35
        Const STKSUPPLISTBASEPRICEtag As Long = 40
        Const STKSUPPCODEtag2 As Long = 45
        Const STKSUPPLISTPRICEEXPTAGDAteTag As Long = 50
        Const STKSUPPLISTPRICESourcetag As Long = 55
        Const STKSUPPCATALOGUEPRICETag As Long = 60
        Const STKSUPPCATALOGUEPRICEDAteTag As Long = 65
        Const STKSUPPLASTORDerTag As Long = 70
        Const STKSUPPCOUNTRYOFORIGINTag As Long = 75
        Const STKSUPPCUPPLIERSTKCODETag As Long = 80

        GetTagValue = Nothing

        Dim tagIndex As Long
        Dim unitNumber As Long
        tagIndex = Tag.TagID - 1000
        unitNumber = ConvertStringToDouble(Left(tagIndex, 1))
        Dim curLine As Sage200StockSuppliers

        If currentlist.ContainsKey(unitNumber) Then
            curLine = currentlist.Item(unitNumber)

            Select Case CLng(ConvertStringToDouble(Right(tagIndex, 2)))
                Case STKSUPPCODEtag
                    ' The code, a comma and a space, then the name taken from the supplier lookup
                    ' when the list was loaded.
                    GetTagValue = curLine.Code + ", " + curLine.Name
                Case STKSUPPPREFERREDtag
                    If curLine.Preferred = True Then
                        ' The Boolean is assigned to the String result, so the text form of the
                        ' value is returned.
                        GetTagValue = True
                    Else
                        GetTagValue = False
                    End If
                Case STKSUPPLEADTIMEtag
                    GetTagValue = curLine.LeadTime
                Case STKSUPPLEADTIMEUnittag
                    ' The enum is turned into a number and passed, with the tag, to
                    ' accLookup.GetCodeDescriptionIfNeedBe.
                    GetTagValue = ConvertStringToDouble(curLine.LeadTimeUnit)
                    accLookup.GetCodeDescriptionIfNeedBe(GetTagValue, Tag)
                Case STKSUPPUSUALORDERQTYUnittag
                    GetTagValue = curLine.UsualOrderQuantity
                Case STKSUPPMINORDERQTYUnittag
                    GetTagValue = curLine.MinimumOrderQuantity
                Case STKSUPPLISTPRICEtag
                    GetTagValue = curLine.ListPrice
                Case STKSUPPLISTBASEPRICEtag
                    GetTagValue = curLine.ListBasePrice
                ' Code 45 sets nothing, so it exports as an empty string.
                Case STKSUPPCODEtag2
                Case STKSUPPLISTPRICEEXPTAGDAteTag
                    ' Date values become text in the current culture's date format.
                    GetTagValue = curLine.ListPriceExpiryDate
                Case STKSUPPLISTPRICESourcetag
                    GetTagValue = ConvertStringToDouble(curLine.ListSourceID)
                    accLookup.GetCodeDescriptionIfNeedBe(GetTagValue, Tag)
                Case STKSUPPCATALOGUEPRICETag
                    GetTagValue = curLine.Catalogueprice
                Case STKSUPPCATALOGUEPRICEDAteTag
                    GetTagValue = curLine.CataloguepriceDate
                Case STKSUPPLASTORDerTag
                    GetTagValue = curLine.LastOrderDate
                Case STKSUPPCOUNTRYOFORIGINTag
                    GetTagValue = curLine.CountryOfOrigin
                Case STKSUPPCUPPLIERSTKCODETag
                    GetTagValue = curLine.SupplierStockCode
            End Select
        End If


        ' Cases that set nothing leave the result Nothing, which is returned as an empty string.
        If IsNothing(GetTagValue) Then
            Return ""
        Else
            Return GetTagValue
        End If

    End Function

End Class
