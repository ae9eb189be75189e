' Imports stock item rows from the template sheet into Sage 200. A row can create a missing item,
' update an existing one, or delete it when the row is marked for deletion. Import shows a summary
' of the defaults and, on OK, starts the row import. validateTags loads the default location codes
' that ImportRow relies on. ImportRow, the override that handles one row, walks every tag: simple
' values go straight to the item, while location, nominal, BOM, price, supplier, alternative and
' search-category values are collected. It then saves the item inside a retry loop and hands each
' sub-table to its helper object, whose caches are reset at the start of each row.
Option Explicit On

Imports Sage.Accounting.Stock
Imports Sage.Accounting.Financials
Imports Sage.ObjectStore
Imports AddinExpress.MSO
Imports Sage
Imports Sage.Accounting.SystemManager

''' <summary>
''' Field values reach Sage 200 through the StockItem object model and the lookups on acc.curDB.
''' Rows are handled by ImportRow, which overrides the ImportCommon base.
''' </summary>
Public Class ImportSage200stk
    Inherits PostTrans200obj.ImportCommon

    ''' <summary>
    ''' Helper objects for the item's sub-tables. Each is fed tag values during the tag loop of
    ''' ImportRow and writes its own records in ImportProcess after the stock item has been saved.
    ''' StkLocations, StkAlternatives and StkSuppliers have their caches cleared at the start of
    ''' every row.
    ''' </summary>
    Dim StkLocations As New SageLine200StkLocations
    Dim StkAlternatives As New SageLine200StkAlternatives
    Dim StkSuppliers As New SageLine200StkSuppliers
    Dim StkSellingPrice As New SageLine200StkSellingPrice
    ''' <summary>
    ''' BOM helper. ImportInitialise is called with the stock code for existing BOM items, or when
    ''' tag 34 sets a type above zero. Every manually processed tag with an ID strictly between 1000
    ''' and 1500 is passed to it, and importLine runs after the save.
    ''' </summary>
    Dim StkBomRec As New ImportSage200manBOMstock

    ''' <summary>
    ''' Filled from settings cells A4 and A49 by validateTags, each passed through
    ''' ExtractCodeIfNeedBe with a comma separator. Until validateTags has run they stay empty, and
    ''' Import displays them as they stand.
    ''' </summary>
    Dim DefaultLocation As String = ""
    Dim DefaultManufacturingWarehouse As String = ""
    ''' <summary>
    ''' When True, a new item on a multi-location system gets a warehouse for RecLoc1, or
    ''' DefaultLocation if that is empty. Any tag in the StkLocations range clears it, and nothing
    ''' in this class sets it back, so it stays False for later rows handled by this instance.
    ''' </summary>
    Dim CreateDefaultWarehouse As Boolean = True
    ''' <summary>
    ''' Set once both default locations have passed validation on the first new item. This makes the
    ''' check, its message boxes and the key lookups run at most once per instance.
    ''' </summary>
    Dim defaultStockLocationHasBeenValidated As Boolean = False
    ''' <summary>
    ''' Database key of DefaultLocation, looked up together with the validation. It stays 0 until a
    ''' new item is created on a multi-location system.
    ''' </summary>
    Dim DefaultWarehouseDbKey As Long = 0

    ''' <summary>
    ''' Fallback manufacturing warehouse key for BOM items with no resolved StDefWarehouse value. It
    ''' stays 0 until the first validation sets it.
    ''' </summary>
    Dim DefaultManufacturingWarehouseDbKey As Long = 0

    ''' <summary>
    ''' Builds an HTML summary of the target company and the defaults new records will get, and
    ''' shows it in a summary window with the cancel-all button hidden. Only after the user accepts
    ''' are the price band column headings loaded and the row import started. If the headings cannot
    ''' be read, the import stops before any row is touched.
    ''' </summary>
    Public Sub Import()
        importType = zSage200importType.Sage200stk
        Dim WindowTitleW As String = "Import Stock Records"
        Dim WindowDisp As String = ""
        ' Values come from the current company's system settings and the customer defaults held by
        ' acc.curDB. Each leading underscore becomes an indent further down.
        WindowDisp &= "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        WindowDisp &= "Unless specified, created records will have the following defaults:</br>"
        WindowDisp &= "_<b>Company:</b></br>"
        WindowDisp &= "__Currency:<b>" & acc.curDB.sysSettings.baseCurrencyCode & ", " & acc.curDB.currency.GetName(acc.curDB.sysSettings.baseCurrencyCode) & "</b></br>"
        WindowDisp &= "_<b>Trading:</b></br>"
        WindowDisp &= "__Country Code:<b>" & acc.curDB.sysSettings.DefaultCountryCode & ", " & acc.curDB.lookup.countryCode.GetName(acc.curDB.sysSettings.DefaultCountryCode) & "</b></br>"
        WindowDisp &= "__VAT Code:<b>" & acc.curDB.customer.defaults.SLDefaultTaxCode & ", " & acc.curDB.vat.GetName(acc.curDB.customer.defaults.SLDefaultTaxCode) & "</b></br>"
        WindowDisp &= "__Keep Transactions for:<b>" & acc.curDB.customer.defaults.SLCalMonthsToKeep & "</b> months</br>"
        WindowDisp &= "_<b>Payment:</b></br>"
        WindowDisp &= "__Settlement Discount:<b>" & acc.curDB.customer.defaults.SLEarlySettlementDiscountPercent & "%</b> if paid within:<b>" & acc.curDB.customer.defaults.SLEarlySettlementDiscountDays & "</b> days</br>"
        WindowDisp &= "__Payment Terms:<b>" & acc.curDB.customer.defaults.SLDefaultPaymentTermsDays & "</b> days from:<b>" & acc.curDB.customer.defaults.SLDefaultPaymentTermsBasiss & "</b></br>"
        WindowDisp &= "_<b>Credit:</b></br>"
        WindowDisp &= "__Terms Agreed:<b>" & acc.curDB.customer.defaults.SLDefaultTermsAgreed & "</b></br>"
        WindowDisp &= "_<b>Documents:</b></br>"
        WindowDisp &= "__Documents:<b>Default ones</b></br>"
        WindowDisp &= "__Price Band:<b>Standard</b></br>"
        WindowDisp &= "__Head Offcie:<b>Independent</b></br>"
        ' The next account number line appears only when account references are generated
        ' automatically.
        If acc.curDB.customer.defaults.SLAutoGenerateAccountReference Then
            WindowDisp &= "_<b>Other:</b></br>"
            WindowDisp &= "__Next Account Number:<b>" & acc.curDB.customer.defaults.SLNextAccountNumber & "</b></br>"
        End If

        ' Location and manufacturing defaults are listed only on multi-location systems, the same
        ' condition ImportRow tests before it validates them and adds warehouses.
        If acc.curDB.stock.defaults.UseMultipleLocations Then
            WindowDisp &= "_<b>Associated Data:</b></br>"
            WindowDisp &= "__Create Location:<b>" & DefaultLocation & "</b><br>___<small>Used if location not set in line, overide using Tag StCreateLoc, StCreateLoc2...5 ...</small></br>"
            WindowDisp &= "__Default Manufacturing Warehouse:<b>" & DefaultManufacturingWarehouse & "</b></br>___<small>Use tag StDefWarehouse to overide this if need be.</small>"
            WindowDisp &= "</br>___<small>BOM records will be created where appropriate.</small></br>"

        End If
        ' The version status line appears only when BOM versioning is switched on.
        If acc.curDB.manufacturing.bom.defaults.useBomVersioning Then
            WindowDisp &= "__Version Control:<b>Status = New</b></br>"
        End If
        WindowDisp &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe()
        WindowDisp &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small> "

        ' Underscores act as indent markers: each becomes five non-breaking spaces, so
        ' "__Currency" is indented by ten. Every underscore in the text is replaced, including any
        ' inside company names, codes or location names pulled from the settings.
        WindowDisp = WindowDisp.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        Dim dOpts As New zWindowManager.SummaryDisplayOptionsClass
        dOpts.HideCancelALLBut = True
        ' Only the exact reply "OK" continues; any other reply leaves Import without importing
        ' anything.
        Dim userResp As String = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, WindowTitleW, WindowDisp, dOpts)
        If userResp = "OK" Then
            ' Reading the price band headings must succeed before any row is processed; on failure
            ' the import is abandoned.
            If Not StkSellingPrice.getPriceBandColumnHeadings() Then
                Exit Sub
            End If

            Call Import_Static_TopLevel()
        End If
    End Sub

    ''' <summary>
    ''' Combines the tag checks of the three helpers into one result, then loads the default
    ''' location codes from the settings sheet. The defaults are loaded whatever the checks
    ''' returned, since those assignments run unconditionally at the end.
    ''' </summary>
    Public Function validateTags() As Boolean
        validateTags = True

        If Not StkAlternatives.validateTags Then validateTags = False
        ' Every helper's validateTags is called whatever the earlier results were, so each one
        ' runs its checks. The combined result is False as soon as any of them returns False.
        If validateTags <> StkSuppliers.validateTags() Then validateTags = False
        If validateTags <> StkLocations.validateTags() Then validateTags = False
        Dim readStockLocETC As Boolean = False
        ' readAndSetLocationsColumns reports through the flag it is given; when the flag comes
        ' back True, validation fails.
        StkLocations.readAndSetLocationsColumns(readStockLocETC)
        If readStockLocETC Then
            validateTags = False
        End If
        ' Cell A4 holds the default create location and A49 the default manufacturing warehouse.
        ' The two reads pass different second arguments, True for A4 and False for A49.
        DefaultLocation = sheetSettings.GetSettingByRangeWithConversion("A4", True)
        DefaultManufacturingWarehouse = sheetSettings.GetSettingByRangeWithConversion("A49", False)
        ' A Nothing result becomes an empty string before ExtractCodeIfNeedBe, so later
        ' comparisons and lookups in ImportRow never see Nothing.
        If IsNothing(DefaultLocation) Then DefaultLocation = ""
        Tools.Text.ExtractCodeIfNeedBe(DefaultLocation, ",")
        If IsNothing(DefaultManufacturingWarehouse) Then DefaultManufacturingWarehouse = ""
        Tools.Text.ExtractCodeIfNeedBe(DefaultManufacturingWarehouse, ",")
    End Function

    ''' <summary>
    ''' Imports one sheet row. It finds the stock item by code, then either deletes it or fills a
    ''' new or existing item from every tag, saves it and lets each helper write its sub-table. It
    ''' returns True when the row completes or a delete is attempted. It returns False when the user
    ''' cancels, a lookup validation fails, the default locations are invalid, a helper sets
    ''' carrierFail, or an error jumps to RowEnd.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean
        Dim numberOfImportFields As Long = 0
        Dim SLerror As String = ""
        ImportRow = False
        ' True only when no item with this code exists and a new StockItem is built. It gates
        ' default values, warehouse creation and the forced processing of every sub-table group.
        Dim createOversize As Boolean = False
        Dim CreatedStock As Boolean = False

        ' Code, department and currency parts for four nominal sets: stock (tags 47, 52, 57),
        ' revenue (48, 53, 58), accounts receivable (49, 54, 59) and issues (50, 55, 60). They are
        ' gathered during the tag loop and validated together after it.
        Dim nomCC As String = ""
        Dim nomDep As String = ""
        Dim nomCur As String = ""
        Dim revCC As String = ""
        Dim revDep As String = ""
        Dim revCur As String = ""
        Dim bsCC As String = ""
        Dim bsDep As String = ""
        Dim bsCur As String = ""
        Dim isCC As String = ""
        Dim isDep As String = ""
        Dim isCur As String = ""

        ' Helper caches are cleared per row so values gathered for the previous row are not reused
        ' for this item's sub-records.
        StkSuppliers.ResetAllCache()
        StkAlternatives.ResetAllCache()
        StkLocations.ResetAllCache()
        ' Tag 8 holds the stock code. A code longer than the tag's TextLength, e.g. 31 characters
        ' against a length of 30, is reported. Processing continues only if
        ' extractStopOnAndReportAnyErrors says not to stop.
        Dim stockRef As zTag = templateStructure.tagDefinitions.GetTagByID(8)
        Dim stockGroup As String = templateStructure.TagRowImportGetString(stockRef, True)
        If Len(stockGroup) > stockRef.TextLength Then
            SLerror = "Stock code cannot not be longer than " & CStr(stockRef.TextLength)
            If templateStructure.extractStopOnAndReportAnyErrors(SLerror, stockRef.TagID) Then GoTo RowEnd
        End If

        Dim recLabel As String = stockGroup
        setLastPos(ProcName & ":Find record " & recLabel, "")
        windowManager.frmStatusUpdate("", "Importing Stock Group:" & stockGroup)
        Dim stocks As New StockItems
        Dim stock As StockItem = Nothing

        ' A Nothing result means the code is not yet in Sage 200, and a new StockItem is built
        ' below.
        stock = acc.curDB.stock.getObjByCode(stockGroup, True)

        ' Delete rows never reach the update path. After the deletion warning is accepted, an
        ' existing item is deleted and counted. A refused delete records DELETE_NOTALLOWED with
        ' the reason in extract tag 1, and a missing item records DELETE_CANNOT_FIND. Both
        ' outcomes return True without reaching LineEnd; declining the warning returns False.
        If templateStructure.RowGetShouldDelete() Then
            setLastPos(ProcName & ":Delete record " & recLabel, "")
            If Not templateStructure.warnAboutDeletion(0) Then Exit Function
            If Not IsNothing(stock) Then
                Try
                    If Delete_Record(stock, SLerror) Then
                        deleteRow.deletedRow(0, 0)
                        Count_Delete += 1
                    Else
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & SLerror, True)
                    End If
                Catch ex As Exception
                    Debug.WriteLine(ex.Message)
                End Try
            Else
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If
            ImportRow = True
            Exit Function
        End If

        Dim stockFromVAT As Boolean = False
        Dim stockGroupExclVAT As String = ""

        ' For a new item only the code is set here; other fields come from defaults and tags in
        ' the loop below.
        If IsNothing(stock) Then
            createOversize = True

            stock = New StockItem
            stock.Code = stockGroup

            ' On multi-location systems both default locations must exist before the first new
            ' item is created. A failure shows a message and returns False for this row. Once both
            ' pass, the flag stops this check from running again for this instance.
            If acc.curDB.stock.defaults.UseMultipleLocations Then
                If defaultStockLocationHasBeenValidated = False Then
                    Dim searchDesc As String = ""
                    If Not acc.curDB.stock.lookup.location.validate(DefaultLocation, searchDesc, False) Then
                        MsgBox("When creating new Stock items you should set the default location in system settings, under the 'Stock' tab, this location will be created with new stock items." & vbCrLf & vbCrLf & "Tag StCreateLoc, StCreateLoc2...5 allows this Location to overidden for individual stock items.", MsgBoxStyle.Critical, ApplicationName)
                        ImportRow = False
                        Exit Function
                    End If
                    If Not acc.curDB.stock.lookup.location.validate(DefaultManufacturingWarehouse, searchDesc, False) Then
                        MsgBox("When creating new Stock items you should set the default manufacturing location in system settings, under the 'Stock' tab, this location will be used for new BOM items." & vbCrLf & vbCrLf & "It must be set even if you are not using BOM (Bill of Material) items.", MsgBoxStyle.Critical, ApplicationName)
                        ImportRow = False
                        Exit Function
                    End If
                    defaultStockLocationHasBeenValidated = True
                    ' Both keys are cached. The manufacturing key is the fallback used after the
                    ' save for new BOM items.
                    DefaultWarehouseDbKey = acc.curDB.stock.lookup.location.GetIDByName(DefaultLocation)
                    DefaultManufacturingWarehouseDbKey = acc.curDB.stock.lookup.location.GetIDByName(DefaultManufacturingWarehouse)
                End If
            End If
        Else
            ' An existing item that already has a BOM type initialises the BOM helper here. A new
            ' item can only do so when tag 34 sets a type above zero.
            If stock.BOMItemType > 0 Then
                StkBomRec.ImportInitialise(stockGroup)
            End If
        End If

        ' Values for up to five locations. RecLocN is the warehouse code, RecNLoc the bin name,
        ' then come the minimum, maximum and reorder levels and the default-bin value passed to
        ' AddLocation. They are applied only when a new item is created.
        Dim RecLoc1 As String = ""
        Dim Rec1Loc As String = ""
        Dim Rec1Min As Double = 0
        Dim Rec1Max As Double = 0
        Dim Rec1ReOL As Double = 0
        Dim Rec1DefBin As Long = 0

        ' Comma-separated extra warehouses from tag 325, added only to new items on multi-location
        ' systems.
        Dim CreateLocationList As String = ""

        Dim RecLoc2 As String = ""
        Dim Rec2Loc As String = ""
        Dim Rec2Min As Double = 0
        Dim Rec2Max As Double = 0
        Dim Rec2ReOL As Double = 0
        Dim Rec2DefBin As Long = 0

        Dim RecLoc3 As String = ""
        Dim Rec3Loc As String = ""
        Dim Rec3Min As Double = 0
        Dim Rec3Max As Double = 0
        Dim Rec3ReOL As Double = 0
        Dim Rec3DefBin As Long = 0

        Dim RecLoc4 As String = ""
        Dim Rec4Loc As String = ""
        Dim Rec4Min As Double = 0
        Dim Rec4Max As Double = 0
        Dim Rec4ReOL As Double = 0
        Dim Rec4DefBin As Long = 0

        Dim RecLoc5 As String = ""
        Dim Rec5Loc As String = ""
        Dim Rec5Min As Double = 0
        Dim Rec5Max As Double = 0
        Dim Rec5ReOL As Double = 0
        Dim Rec5DefBin As Long = 0

        ' Manufacturing warehouse from tag 115, held as a key and a name. A key of 0 means no
        ' value was given or the name was not found.
        Dim RecManuWarehouse As Long = 0
        Dim RecManuWarehouseStr As String = ""

        ' Set from tag 116 for items of BOM type 3; drives the setBoughtBuiltType call after the
        ' save.
        Dim IsBoughtNotBuild As Boolean = False
        Dim bulidOrBought As String = ""

        setLastPos(ProcName & " : Initialisation Do Tags ", "")
        '*******************************************************************************************************************************************************************************8
        For Each KeyValuePairloop In templateStructure.tagDefinitions.tagList
            Dim t As zTag = KeyValuePairloop.Value
            ' On the development machine, a tag flagged with STOPcode breaks into the debugger at
            ' each of these checks.
            If runningOnDevMachine Then
                If t.STOPcode Then Stop
            End If
            If t.ExcelColumnNo <= 0 Then
                If createOversize Then
                    If t.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & recLabel & " " & t.PostransName & " = " & t.DefaultValue, "X")
                        stock.Fields(t.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(KeyValuePairloop.Value)
                    End If
                End If
            Else
                If Not t.ReadOnlyValue Then
                    setLastPos(ProcName & ":Get value record " & recLabel, "")
                    If runningOnDevMachine Then
                        If t.STOPcode Then Stop
                    End If

                    ' TagOutput is an Object, so the cases below depend on implicit conversion.
                    ' For example, "If TagOutput" in case 14 treats it as a Boolean, and the
                    ' default-bin cases compare it with numbers.
                    Dim TagOutput As Object = templateStructure.TagRowImportGet(KeyValuePairloop.Value, createOversize, False, True, False, True)
                    Dim doNormal As Boolean = False
                    If t.ProcessManuallyImport Then
                        setLastPos(ProcName & ":Get value record " & recLabel & " " & t.PostransName & " = " & t.SQLName, "X")
                        If runningOnDevMachine Then
                            If t.STOPcode Then Stop
                        End If
                        ' The per-field Select runs only when RowCRCCheck(1) returns True. The
                        ' ID-range dispatch after it runs regardless; each range applies its own
                        ' group check, except the BOM range, which has none.
                        If templateStructure.RowCRCCheck(1) Then
                            doNormal = False
                            Select Case KeyValuePairloop.Value.TagID
                                Case 9
                                    'StName
                                    If createOversize Or stock.Name = "" Then
                                        stock.Name = TagOutput
                                    Else
                                        If acc.exceptionHandler.isIgnored("StName") Then
                                            stock.Name = TagOutput
                                        Else
                                            If stock.Name <> TagOutput Then
                                                templateStructure.RowCurrent_MoveToCellbyTagID(9)
                                                windowManager.frmStatusTempHide()
                                                Dim questionResp = acc.exceptionHandler.AskAboutException("Stock Name is being changed for code '" & stockGroup & "' from '" & stock.Name & " to '" & TagOutput & "'", "If this is a new account, you may be overwriting an existing account." & vbCrLf & "Do you want to continue?", "Account Edit Validation")
                                                windowManager.frmStatusTempShowAgain()
                                                Select Case questionResp
                                                    Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                                        Exit Function

                                                    Case zsage200exceptionHandler.exceptionQresponse.Proceed
                                                    Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                                        acc.exceptionHandler.AddAllImport("StName")
                                                    Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                                        acc.exceptionHandler.AddThisImport("StName")
                                                End Select
                                                stock.Name = TagOutput
                                            End If
                                        End If
                                    End If
                                ' Nominal parts are only collected here. They are validated and
                                ' applied to the item's nominal code entries after the loop, where
                                ' all three parts of a set are used together.
                                Case 47
                                    'StGlCc=1
                                    nomCC = TagOutput
                                Case 52
                                    'StGlDep=1
                                    nomDep = TagOutput
                                    doNormal = False
                                Case 57
                                    nomCur = TagOutput
                                    doNormal = False
                                Case 48
                                    'StRevCc=1
                                    revCC = TagOutput
                                    doNormal = False
                                Case 53
                                    'StRevDep=1
                                    revDep = TagOutput
                                    doNormal = False
                                Case 58
                                    revCur = TagOutput
                                    doNormal = False
                                Case 49
                                    'StAcRecptCc=1
                                    bsCC = TagOutput
                                    doNormal = False
                                Case 54
                                    'StAcRecptDep=1
                                    bsDep = TagOutput
                                    doNormal = False
                                Case 59
                                    bsCur = TagOutput
                                    doNormal = False
                                Case 50
                                    'StIssueCc=1
                                    isCC = TagOutput
                                    doNormal = False
                                Case 55
                                    'StIssueDep=1
                                    isDep = TagOutput
                                    doNormal = False
                                Case 60
                                    isCur = TagOutput
                                    doNormal = False
                                ' The group is assigned only if it validates. Assignment runs in a
                                ' retry loop: a Sage accounting exception goes to the exception
                                ' handler. A return of 0 ends the loop, or ends the row with False
                                ' when the user cancelled, while any other return repeats the
                                ' assignment. Other exceptions record an error and end the loop.
                                Case 11
                                    If acc.curDB.stock.lookup.stockGroup.validate(TagOutput, SLerror, False) Then
                                        Dim groupProcessIdent As String = "Sage.Accounting.Stock.StockItems.ProductGroup"
                                        acc.exceptionHandler.AddAllowables(stock, groupProcessIdent)
                                        Do
                                            Try
                                                stock.ProductGroup = acc.curDB.stock.lookup.stockGroup.getObjByCode(TagOutput)
                                                Exit Do
                                            Catch sex As Sage.Accounting.Exceptions.SageAccountingException
                                                Dim cancelIn As Boolean = False
                                                If acc.exceptionHandler.HandleException(stock, groupProcessIdent, "Set StockItems.ProductGroup", sex, SLerror, cancelIn) = 0 Then
                                                    If cancelIn Then
                                                        ImportRow = False
                                                        Exit Function
                                                    End If
                                                    Exit Do
                                                End If
                                            Catch ex As Exception
                                                SLerror = "The " & TableName & " could Not be written. " & ex.Message()
                                                Exit Do
                                            End Try
                                        Loop
                                    End If
                                    doNormal = False
                                ' Tags 12 and 27 are read but not written to the item.
                                Case 12
                                    doNormal = False
                                Case 27
                                    doNormal = False
                                ' A truthy value makes the item Active; anything else makes it
                                ' Inactive.
                                Case 14
                                    'Active=2
                                    If TagOutput Then
                                        stock.StockItemStatus = StockItemStatusEnum.Active
                                    Else
                                        stock.StockItemStatus = StockItemStatusEnum.Inactive
                                    End If
                                    doNormal = False
                                ' The tax code is replaced only when the VAT code validates. A
                                ' failed validation leaves its message in SLerror for the error
                                ' check at the end of this tag.
                                Case 18
                                    'ICTaxcode=1
                                    If acc.curDB.vat.validate(TagOutput, SLerror) Then stock.TaxCode = acc.curDB.vat.getObjByCode(TagOutput)
                                    doNormal = False
                                ' The label printing option arrives as text and is converted with
                                ' ConvertStringToDouble before assignment.
                                Case 23
                                    'StLabType=1
                                    stock.LabelPrintingOptionType = ConvertStringToDouble(TagOutput)
                                    doNormal = False
                                Case 17
                                    'StUnit=1
                                    stock.StockUnitName = TagOutput
                                    doNormal = False
                                Case 65
                                    'StLandedCst=1
                                    Dim lcType As Double = ConvertStringToDouble(TagOutput)
                                    If lcType = 0 Then
                                        stock.LandedCostsType = LandedCostsTypeEnum.None
                                    ElseIf lcType = 1 Then
                                        stock.LandedCostsType = LandedCostsTypeEnum.Proportional
                                    ElseIf lcType = 2 Then
                                        stock.LandedCostsType = LandedCostsTypeEnum.Fixed
                                    Else
                                        SLerror = "Invalid LandedCostType"
                                    End If
                                    doNormal = False
                                Case 74
                                    'StTraceLvl=1
                                    Dim trType As Double = ConvertStringToDouble(TagOutput)
                                    If trType = 0 Then
                                        stock.TraceableType = TraceableTypeEnum.NonTraceable
                                    ElseIf trType = 1 Then
                                        stock.TraceableType = TraceableTypeEnum.Traceable
                                        If stock.AllowDuplicateNumbers Then stock.AllowDuplicateNumbers = False
                                    ElseIf trType = 2 Then
                                        stock.TraceableType = TraceableTypeEnum.Traceable
                                        If stock.AllowDuplicateNumbers = False Then stock.AllowDuplicateNumbers = True
                                    ElseIf trType = 3 Then
                                        stock.TraceableType = TraceableTypeEnum.Batched
                                        If stock.AllowDuplicateNumbers Then stock.AllowDuplicateNumbers = False
                                    ElseIf trType = 4 Then
                                        stock.TraceableType = TraceableTypeEnum.Batched
                                        If stock.AllowDuplicateNumbers = False Then stock.AllowDuplicateNumbers = True
                                    Else
                                        SLerror = "Invalid TraceableType"
                                    End If
                                    doNormal = False
                                ' Values 0, 1 and 2 select the sales order fulfilment method; any
                                ' other value sets an error and leaves the method unchanged.
                                Case 76
                                    Dim oOrder As Double = ConvertStringToDouble(TagOutput)
                                    If oOrder = 0 Then
                                        stock.SOPOrderFulfilmentMethod = SOPOrderFulfilmentMethodEnum.AllocateNewUseExisting
                                    ElseIf oOrder = 1 Then
                                        stock.SOPOrderFulfilmentMethod = SOPOrderFulfilmentMethodEnum.AttributeToIndividualOrders
                                    ElseIf oOrder = 2 Then
                                        stock.SOPOrderFulfilmentMethod = SOPOrderFulfilmentMethodEnum.SeparateAndLinkToReplen
                                    Else
                                        SLerror = "Invalid OrdFilmMeth"
                                    End If
                                    doNormal = False
                                Case 83
                                    'StShelfLifeType=1
                                    Dim oOrder As Double = ConvertStringToDouble(TagOutput)
                                    If oOrder = 0 Then
                                        stock.ShelfLifeType = TimeUnitEnum.None
                                    ElseIf oOrder = 1 Then
                                        stock.ShelfLifeType = TimeUnitEnum.Days
                                    ElseIf oOrder = 2 Then
                                        stock.ShelfLifeType = TimeUnitEnum.Months
                                    ElseIf oOrder = 3 Then
                                        stock.ShelfLifeType = TimeUnitEnum.Years
                                    Else
                                        SLerror = "Invalid StShelfLifeType"
                                    End If
                                    doNormal = False
                                Case 99
                                    'StCntryOrgin=1
                                    Dim codei As String = ""
                                    Dim namex As String = ""
                                    If acc.curDB.lookup.countryCode.validateByIdOrName(TagOutput, SLerror, codei, namex) Then
                                        stock.CountryOfOrigin = acc.curDB.lookup.countryCode.getObjByCode(codei)
                                    End If
                                    doNormal = False
                                Case 34
                                    'StBomType=1
                                    stock.BOMItemType = ConvertStringToDouble(TagOutput)
                                    If stock.BOMItemType > 0 Then
                                        StkBomRec.ImportInitialise(stockGroup)
                                    End If
                                    doNormal = False

                                Case 109
                                    'StLoc1=1
                                    If acc.curDB.stock.lookup.location.validate(TagOutput, SLerror, True) Then
                                        RecLoc1 = TagOutput
                                    End If
                                Case 110
                                    'StBin1=1
                                    Rec1Loc = TagOutput
                                Case 111
                                    Rec1Min = CDbl(TagOutput)
                                Case 112
                                    Rec1Max = CDbl(TagOutput)
                                Case 113
                                    Rec1ReOL = CDbl(TagOutput)
                                Case 114
                                    'StDefBin1=1
                                    If TagOutput < 1 Then TagOutput = 9
                                    If TagOutput > 9 Then TagOutput = 9
                                    Rec1DefBin = TagOutput
                                Case 115
                                    'StDefWarehouse=1
                                    If stock.BOMItemType <> BOMItemTypeEnum.None Then
                                        If TagOutput <> "" Then
                                            RecManuWarehouseStr = TagOutput
                                            RecManuWarehouse = acc.curDB.stock.lookup.location.GetIDByName(TagOutput)
                                            If RecManuWarehouse = 0 Then
                                                SLerror = "Wharehouse '" & TagOutput & "' does not exist in SbDefWarehouse."
                                            End If
                                        End If
                                    End If
                                Case 116
                                    ' Only items of BOM type 3 take this tag, and only a truthy
                                    ' value is stored.
                                    If stock.BOMItemType = 3 Then
                                        If TagOutput Then
                                            IsBoughtNotBuild = True
                                            bulidOrBought = TagOutput
                                        End If
                                    End If
                                Case 325
                                    CreateLocationList = TagOutput

                                Case 1039
                                    'StLocation2=1
                                    If acc.curDB.stock.lookup.location.validate(TagOutput, SLerror, True) Then
                                        RecLoc2 = TagOutput
                                    End If
                                Case 1040
                                    'StBin2=1
                                    Rec2Loc = TagOutput
                                Case 1041
                                    Rec2Min = CDbl(TagOutput)
                                Case 1042
                                    Rec2Max = CDbl(TagOutput)
                                Case 1043
                                    Rec2ReOL = CDbl(TagOutput)
                                Case 1044
                                    'StDfBin2
                                    If TagOutput < 1 Then TagOutput = 9
                                    If TagOutput > 9 Then TagOutput = 9
                                    Rec2DefBin = TagOutput
                                Case 1046
                                    'StLocation3=1
                                    If acc.curDB.stock.lookup.location.validate(TagOutput, SLerror, True) Then
                                        RecLoc3 = TagOutput
                                    End If
                                Case 1047
                                    'StBin3=1
                                    Rec3Loc = TagOutput
                                Case 1048
                                    Rec3Min = CDbl(TagOutput)
                                Case 1049
                                    Rec3Max = CDbl(TagOutput)
                                Case 1050
                                    Rec3ReOL = CDbl(TagOutput)
                                Case 1051
                                    'StDfBin3=1
                                    If TagOutput < 1 Then TagOutput = 9
                                    If TagOutput > 9 Then TagOutput = 9
                                    Rec3DefBin = TagOutput
                                Case 1053
                                    'StLocation4=1
                                    If acc.curDB.stock.lookup.location.validate(TagOutput, SLerror, True) Then
                                        RecLoc4 = TagOutput
                                    End If
                                Case 1054
                                    'StBin4=1
                                    Rec4Loc = TagOutput
                                Case 1055
                                    Rec4Min = CDbl(TagOutput)
                                Case 1056
                                    Rec4Max = CDbl(TagOutput)
                                Case 1057
                                    Rec4ReOL = CDbl(TagOutput)
                                Case 1058
                                    'StDfBin4=1
                                    If TagOutput < 1 Then TagOutput = 9
                                    If TagOutput > 9 Then TagOutput = 9
                                    Rec4DefBin = TagOutput
                                Case 1060
                                    'StLocation5=1
                                    If acc.curDB.stock.lookup.location.validate(TagOutput, SLerror, True) Then
                                        RecLoc5 = TagOutput
                                    End If
                                Case 1061
                                    'StBin5=1
                                    Rec5Loc = TagOutput
                                Case 1062
                                    Rec5Min = CDbl(TagOutput)
                                Case 1063
                                    Rec5Max = CDbl(TagOutput)
                                Case 1064
                                    Rec5ReOL = CDbl(TagOutput)
                                Case 1065
                                    'StDfBin5=1
                                    If TagOutput < 1 Then TagOutput = 9
                                    If TagOutput > 9 Then TagOutput = 9
                                    Rec5DefBin = TagOutput

                            End Select
                        End If

                        ' Range bounds are strict, so 1000 and 1500 themselves are excluded.
                        ' BOM-range tags are passed on every row without any group check.
                        If t.TagID > 1000 And t.TagID < 1500 Then
                            StkBomRec.ImportSetTagValue(stockGroup, TagOutput, t.TagID, SLerror)
                        End If

                        ' Price tags go to the selling-price helper with the copy flag False. For
                        ' new items they are passed again after the save, the first one with the
                        ' flag True.
                        If t.TagID > 6210 And t.TagID < 7000 Then
                            If templateStructure.RowCRCCheck(7) Or createOversize Then
                                StkSellingPrice.ImportSetFieldValues(stockGroup, KeyValuePairloop.Value, stock, TagOutput, SLerror, False)
                            End If
                        End If

                        ' Tag 325 lies in this range, so the create-location list is passed to
                        ' StkAlternatives as well.
                        If t.TagID > 300 And t.TagID < 400 Then
                            If templateStructure.RowCRCCheck(3) Or createOversize Then
                                StkAlternatives.ImportSetFieldValues(KeyValuePairloop.Value, stock, TagOutput, SLerror)
                                doNormal = False
                            End If
                        End If

                        If t.TagID > 2000 And t.TagID < 6200 Then
                            If templateStructure.RowCRCCheck(2) Or createOversize Then
                                StkSuppliers.ImportSetFieldValues(KeyValuePairloop.Value, stock, TagOutput, SLerror)
                                doNormal = False
                            End If
                        End If
                        ' Search category values go to the shared lookup object on acc.curDB
                        ' rather than to a helper field.
                        If t.TagID > 8000 And t.TagID < 30000 Then
                            If templateStructure.RowCRCCheck(9) Or createOversize Then
                                acc.curDB.stock.lookup.searchCategory.ImportSetFieldValues(KeyValuePairloop.Value, stock, TagOutput, SLerror)
                                doNormal = False
                            End If
                        End If
                        ' Any tag in this range clears CreateDefaultWarehouse, so the
                        ' default-warehouse block in the save loop is skipped for new items.
                        If t.TagID > 100000 And t.TagID < 221020 Then
                            If templateStructure.RowCRCCheck(8) Or createOversize Then
                                StkLocations.ImportSetFieldValues(KeyValuePairloop.Value, stock, TagOutput, SLerror)
                                CreateDefaultWarehouse = False
                            End If
                        End If

                    Else

                        ' Tags not handled manually are written directly, provided their own CRC
                        ' group passes. A tag with a ConID is checked by accLookup.validate first,
                        ' and a failure returns False at once, skipping LineEnd.
                        If templateStructure.RowCRCCheck(t.CRCGroup) Then
                            setAutoImportErrorMessage(KeyValuePairloop.Value)
                            Dim thisTagId As Long = KeyValuePairloop.Value.TagID
                            If t.ConID > 0 Then
                                If Not accLookup.validate(KeyValuePairloop.Value) Then Exit Function
                            End If
                            doNormal = True
                        End If
                    End If
                    ' LastErrorPosition2 is set to the tag and field names before the Fields
                    ' write, so a failure there can be traced to its tag.
                    If doNormal Then
                        LastErrorPosition2 = "Setting PostTrans tag '" & t.PostransName & "' which is defined as Sage 200 fieldname '" & t.SQLName & "' = " & TagOutput
                        stock.Fields(t.SQLName).Value = TagOutput
                        numberOfImportFields = numberOfImportFields + 1
                    End If
                    ' Errors are checked after every tag. When extractStopOnAndReportAnyErrors
                    ' says to stop, the remaining tags and the save are skipped by jumping to
                    ' RowEnd.
                    If templateStructure.extractStopOnAndReportAnyErrors(SLerror, t.TagID) Then GoTo RowEnd
                End If

            End If
            t = Nothing
        Next
        '*******************************************************************************************************************************************************************************8
        If templateStructure.RowCRCCheck(1) Or createOversize Then


            setLastPos(ProcName & " : Set GL", "X")
            Dim nomCCid As Long = 0
            Dim revCCid As Long = 0
            Dim acRecCCid As Long = 0
            Dim isCCid As Long = 0
            Dim GlUpdateReq As Boolean = False

            If nomCC <> "" Then
                GlUpdateReq = True
                If Not acc.curDB.gl.validateWithCcDep(nomCC, nomDep, nomCur, nomCCid, SLerror, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.Bal, True) Then
                    templateStructure.extractStopOnAndReportAnyErrors(SLerror & "  In tag StStock", 47)
                    GoTo RowEnd
                End If
            End If

            If revCC <> "" Then
                GlUpdateReq = True
                If Not acc.curDB.gl.validateWithCcDep(revCC, revDep, revCur, revCCid, SLerror, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True) Then
                    templateStructure.extractStopOnAndReportAnyErrors(SLerror & "  In tag StRev", 48)
                    GoTo RowEnd
                End If
            End If

            If bsCC <> "" Then
                GlUpdateReq = True
                If Not acc.curDB.gl.validateWithCcDep(bsCC, bsDep, bsCur, acRecCCid, SLerror, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.Bal, True) Then
                    templateStructure.extractStopOnAndReportAnyErrors(SLerror & "  In tag StAccRecpt", 49)
                    GoTo RowEnd
                End If
            End If

            If isCC <> "" Then
                GlUpdateReq = True
                If Not acc.curDB.gl.validateWithCcDep(isCC, isDep, isCur, isCCid, SLerror, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True) Then
                    templateStructure.extractStopOnAndReportAnyErrors(SLerror & "  In tag StIssue", 50)
                    GoTo RowEnd
                End If
            End If


            If GlUpdateReq Then

                ' Each nominal code entry is matched by usage type to one set. It is replaced only
                ' when that set was given and its validated key differs from the current one. For
                ' example, if revCC validates to key 57 while the revenue entry holds 42, the
                ' entry is pointed at the new code and updated. If both are 57, nothing is
                ' written.
                For Each strk As StockItemNominalCode In stock.NominalCodes
                    Select Case strk.NominalUsageType
                        Case NominalUsageTypeEnum.AccountsReceivableControl
                            If acRecCCid <> strk.NominalCodeDbKey And bsCC <> "" Then
                                strk.NominalCode = acc.curDB.gl.getNominalCodeObj(bsCC, bsDep, bsCur)
                                strk.Update()
                            End If
                        Case NominalUsageTypeEnum.IssuesExpense
                            If isCCid <> strk.NominalCodeDbKey And isCC <> "" Then
                                strk.NominalCode = acc.curDB.gl.getNominalCodeObj(isCC, isDep, isCur)
                                strk.Update()
                            End If
                        Case NominalUsageTypeEnum.SalesGoodsIncomeRevenue
                            If revCCid <> strk.NominalCodeDbKey And revCC <> "" Then
                                strk.NominalCode = acc.curDB.gl.getNominalCodeObj(revCC, revDep, revCur)
                                strk.Update()
                            End If
                        Case NominalUsageTypeEnum.StockAndWorkInProgress
                            If nomCCid <> strk.NominalCodeDbKey And nomCC <> "" Then

                                strk.NominalCode = acc.curDB.gl.getNominalCodeObj(nomCC, nomDep, nomCur)
                                strk.Update()
                            End If
                    End Select
                Next

            End If
        End If
        setLastPos(ProcName & " : Final Validation", "X")
        ' RowImportEndProcess runs once all tags are applied and before the save.
        templateStructure.RowImportEndProcess()

        setLastPos(ProcName & " : End of process", "X")


        Dim ProcessName As Object
        ' The label describes the save to the exception handler. Existing items are labelled
        ' "Update Price" whatever fields changed.
        If createOversize Then
            ProcessName = "Add Stock " & stockGroup
        Else
            ProcessName = "Update Price " & stockGroup
        End If
        Dim tagProcessIdent As String = "Sage.Accounting.Stock.StockItems"
        ' AddAllowables registers the item with the exception handler under this identifier before
        ' the retry loop starts.
        acc.exceptionHandler.AddAllowables(stock, tagProcessIdent)
        ' The whole save, including warehouse creation and BOM work, is retried while
        ' HandleException returns a non-zero value for a Sage accounting exception. A return of 0
        ' stops retrying and returns False if the user cancelled. Any other exception sets SLerror
        ' and ends the loop, after which the sub-table helpers still run.
        Do
            Dim humid As Boolean = False
            Dim hasDefLoc2 As Boolean = False
            Dim hasDefLoc3 As Boolean = False
            Dim hasDefLoc4 As Boolean = False
            Dim hasDefLoc5 As Boolean = False
            Dim stocklit1 As WarehouseItem = Nothing
            Dim stocklit2 As WarehouseItem = Nothing
            Dim stocklit3 As WarehouseItem = Nothing
            Dim stocklit4 As WarehouseItem = Nothing
            Dim stocklit5 As WarehouseItem = Nothing
            Dim warL1 As Warehouse = Nothing
            Dim warL2 As Warehouse = Nothing
            Dim warL3 As Warehouse = Nothing
            Dim warL4 As Warehouse = Nothing
            Dim warL5 As Warehouse = Nothing

            Try

                If templateStructure.RowCRCCheck(1) Or createOversize Then

                    ' For new items on multi-location systems, each listed warehouse is added
                    ' unless a later block will add it. For example, "WH1, WH2,,WH3" with RecLoc1
                    ' = "WH2" splits into WH1, WH2 and WH3 after trimming and removing empty
                    ' entries, and only WH1 and WH3 are added here. DefaultLocation is excluded
                    ' only while CreateDefaultWarehouse is True. An unknown code sets SLerror and
                    ' jumps to RowEnd before the item is saved.
                    If createOversize And acc.curDB.stock.defaults.UseMultipleLocations Then
                        If CreateLocationList <> "" Then
                            Dim strc() As String = CreateLocationList.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                            For Each II As String In strc
                                Dim I As String = Trim(II)
                                Dim createIt As Boolean = True
                                If CreateDefaultWarehouse Then
                                    If I = DefaultLocation Then
                                        createIt = False
                                    End If
                                End If
                                If I = RecLoc1 Then
                                    createIt = False
                                End If
                                If I = RecLoc2 Then
                                    createIt = False
                                End If
                                If I = RecLoc3 Then
                                    createIt = False
                                End If
                                If I = RecLoc4 Then
                                    createIt = False
                                End If
                                If I = RecLoc5 Then
                                    createIt = False
                                End If
                                If createIt Then
                                    Dim locListAll As New Sage.Accounting.Stock.Warehouses
                                    Dim location As Warehouse = Nothing
                                    Dim swm As WarehouseItem = Nothing
                                    Try
                                        location = locListAll.Item(I)
                                    Catch ex As Exception
                                        SLerror = "Invalid Location in StCreateLis = '" & I & "'"
                                        GoTo RowEnd
                                    End Try
                                    swm = stock.AddWarehouse(location)
                                End If
                            Next
                        End If
                    End If
                    ' Location 1 falls back to DefaultLocation when no valid StLoc1 was given. Its
                    ' warehouse item takes the reorder, minimum and maximum levels. A bin is added
                    ' only for a name other than "Unspecified", and humid then marks this
                    ' warehouse for removal of its unspecified bin after the save.
                    If createOversize And CreateDefaultWarehouse And acc.curDB.stock.defaults.UseMultipleLocations Then

                        Dim locList As New Sage.Accounting.Stock.Warehouses
                        If RecLoc1 = "" Then RecLoc1 = DefaultLocation
                        warL1 = locList.Item(RecLoc1)
                        stocklit1 = stock.AddWarehouse(warL1)
                        stocklit1.ReorderLevel = Rec1ReOL
                        stocklit1.MinimumLevel = Rec1Min
                        stocklit1.MaximumLevel = Rec1Max
                        If Rec1Loc <> "" Then

                            If Rec1Loc = "Unspecified" Or Rec1Loc = "" Then
                            Else
                                stock.AddLocation(Rec1Loc, warL1, Rec1DefBin)
                                humid = True

                            End If

                        End If
                    End If

                    ' Locations 2 to 5 are added only for new items with a non-empty validated
                    ' code, whatever CreateDefaultWarehouse holds. Their flags hasDefLoc2 to
                    ' hasDefLoc5 play the part humid plays for location 1.
                    If createOversize And RecLoc2 <> "" And acc.curDB.stock.defaults.UseMultipleLocations Then
                        Dim locList2 As New Sage.Accounting.Stock.Warehouses
                        warL2 = locList2.Item(RecLoc2)
                        stocklit2 = stock.AddWarehouse(warL2)
                        stocklit2.ReorderLevel = Rec2ReOL
                        stocklit2.MinimumLevel = Rec2Min
                        stocklit2.MaximumLevel = Rec2Max
                        If Rec2Loc <> "" Then
                            If Rec2Loc = "Unspecified" Or Rec2Loc = "" Then
                            Else
                                stock.AddLocation(Rec2Loc, warL2, Rec2DefBin)
                                hasDefLoc2 = True
                            End If

                        End If

                    End If

                    If createOversize And RecLoc3 <> "" And acc.curDB.stock.defaults.UseMultipleLocations Then

                        Dim locList3 As New Sage.Accounting.Stock.Warehouses

                        warL3 = locList3.Item(RecLoc3)

                        stocklit3 = stock.AddWarehouse(warL3)
                        stocklit3.ReorderLevel = Rec3ReOL
                        stocklit3.MinimumLevel = Rec3Min
                        stocklit3.MaximumLevel = Rec3Max

                        If Rec3Loc <> "" Then
                            If Rec3Loc = "Unspecified" Or Rec3Loc = "" Then
                            Else
                                stock.AddLocation(Rec3Loc, warL3, Rec3DefBin)
                                hasDefLoc3 = True
                            End If

                        End If

                    End If
                    If createOversize And RecLoc4 <> "" And acc.curDB.stock.defaults.UseMultipleLocations Then

                        Dim locList4 As New Sage.Accounting.Stock.Warehouses

                        warL4 = locList4.Item(RecLoc4)


                        stocklit4 = stock.AddWarehouse(warL4)
                        stocklit4.ReorderLevel = Rec4ReOL
                        stocklit4.MinimumLevel = Rec4Min
                        stocklit4.MaximumLevel = Rec4Max

                        If Rec4Loc <> "" Then
                            If Rec4Loc = "Unspecified" Or Rec4Loc = "" Then
                            Else
                                stock.AddLocation(Rec4Loc, warL4, Rec4DefBin)
                                hasDefLoc4 = True
                            End If

                        End If

                    End If
                    If createOversize And RecLoc5 <> "" And acc.curDB.stock.defaults.UseMultipleLocations Then

                        Dim locList5 As New Sage.Accounting.Stock.Warehouses

                        warL5 = locList5.Item(RecLoc5)


                        stocklit5 = stock.AddWarehouse(warL5)
                        stocklit5.ReorderLevel = Rec5ReOL
                        stocklit5.MinimumLevel = Rec5Min
                        stocklit5.MaximumLevel = Rec5Max


                        If Rec5Loc <> "" Then
                            If Rec5Loc = "Unspecified" Or Rec5Loc = "" Then
                            Else
                                stock.AddLocation(Rec5Loc, warL5, Rec5DefBin)
                                hasDefLoc5 = True
                            End If

                        End If

                    End If
                    ' An item with no tax code gets the default tax code from the customer
                    ' defaults.
                    If stock.TaxCodeDbKey = 0 Then stock.TaxCodeDbKey = acc.curDB.vat.GetIdByCode(acc.curDB.customer.defaults.SLDefaultTaxCode)

                    ' The unspecified-bin removal and the manufacturing warehouse steps below run
                    ' only after this save.
                    stock.Update(UpdateFlags.[Shared])
                    If acc.curDB.stock.defaults.UseMultipleLocations Then
                        ' Only warehouses that received a named bin have their unspecified bin
                        ' deleted.
                        If humid Then acc.curDB.stock.StockLocBins.deleteUnspecified_Bin(stocklit1)
                        If hasDefLoc2 Then acc.curDB.stock.StockLocBins.deleteUnspecified_Bin(stocklit2)
                        If hasDefLoc3 Then acc.curDB.stock.StockLocBins.deleteUnspecified_Bin(stocklit3)
                        If hasDefLoc4 Then acc.curDB.stock.StockLocBins.deleteUnspecified_Bin(stocklit4)
                        If hasDefLoc5 Then acc.curDB.stock.StockLocBins.deleteUnspecified_Bin(stocklit5)

                        ' BOM items get a default manufacturing warehouse when they are new or
                        ' when tag 115 resolved a key. The tag's key and name win; otherwise the
                        ' cached default key and name are used. If setting it fails, the warehouse
                        ' is added to the item and the setting is tried once more, and a second
                        ' failure sets SLerror.
                        If stock.BOMItemType <> BOMItemTypeEnum.None And (createOversize Or RecManuWarehouse <> 0) Then
                            Dim ManuWarehouse As Long = RecManuWarehouse
                            Dim ManuWarehouseStr As String = RecManuWarehouseStr
                            If ManuWarehouse = 0 Then ManuWarehouse = DefaultManufacturingWarehouseDbKey
                            If ManuWarehouseStr = "" Then ManuWarehouseStr = DefaultManufacturingWarehouse
                            If Not acc.curDB.manufacturing.bom.warehouse.setDefaulManufacturingWarehouse(stock, ManuWarehouse) Then
                                Dim locList5 As New Sage.Accounting.Stock.Warehouses
                                Dim location5 As Warehouse = Nothing
                                location5 = locList5.Item(ManuWarehouseStr)
                                stock.AddWarehouse(location5)
                                If Not acc.curDB.manufacturing.bom.warehouse.setDefaulManufacturingWarehouse(stock, ManuWarehouse) Then
                                    SLerror = "Could not set default manufacturing location to " & DefaultManufacturingWarehouse
                                End If
                                locList5 = Nothing
                                location5 = Nothing
                            End If
                        End If
                    End If

                End If

                ' Runs whenever tag 116 stored a value, outside the group and multi-location
                ' checks. The stored tag value is converted with CBool for the call.
                If IsBoughtNotBuild Then
                    If Not acc.curDB.manufacturing.bom.setBoughtBuiltType(stock.Code, CBool(bulidOrBought)) Then
                        SLerror = "Could not set Bought/Built type on '" & stock.Code & ""
                    End If
                End If


                ' BOM lines are imported for items whose ItemType is non-zero, passing the item
                ' name, and only when group 1 passes or the item is new.
                If stock.ItemType <> 0 Then
                    If templateStructure.RowCRCCheck(1) Or createOversize Then
                        StkBomRec.importLine(SLerror, stock.Name)
                    End If
                End If

                stocklit1 = Nothing       'set obj varible to nothing to garbage colection can tideup
                stocklit2 = Nothing
                stocklit3 = Nothing
                stocklit4 = Nothing
                stocklit5 = Nothing
                Exit Do
            Catch sex As Sage.Accounting.Exceptions.SageAccountingException
                Dim cancelIn As Boolean = False
                If acc.exceptionHandler.HandleException(stock, tagProcessIdent, ProcessName, sex, SLerror, cancelIn) = 0 Then
                    If cancelIn Then
                        ImportRow = False
                        Exit Function
                    End If
                    Exit Do
                End If
            Catch ex As Exception
                SLerror = "The " & TableName & " could not be written. " & ex.Message()
                Exit Do
            End Try
        Loop

        ' Shared failure flag for the helpers: any helper that sets it makes the row return False
        ' at once, skipping the remaining helpers and LineEnd. The helpers run in a fixed order:
        ' alternatives, suppliers, selling prices, locations, then search categories. Each is
        ' gated by its own group check or by the item being new.
        Dim carrierFail As Boolean = False

        ' True only for the first price tag passed in the second pass below, so the copy that flag
        ' requests is asked for once per new item.
        Dim CopyAltCost As Boolean = True

        If templateStructure.RowCRCCheck(3) Or createOversize Then
            StkAlternatives.ImportProcess(stockGroup, stock, SLerror, carrierFail)
            If carrierFail Then
                ImportRow = False
                Exit Function
            End If
        End If


        If templateStructure.RowCRCCheck(2) Or createOversize Then
            StkSuppliers.ImportProcess(stockGroup, stock, SLerror, carrierFail)
            If carrierFail Then
                ImportRow = False
                Exit Function
            End If
        End If

        If templateStructure.RowCRCCheck(7) Or createOversize Then
            ' For new items, the price tags are read from the row again and passed after the save,
            ' in the order the tag list yields them. For example, if 6211, 6212 and 6213 come in
            ' that order, only 6211 is sent with CopyAltCost True.
            If createOversize Then
                For Each KeyValuePairloop In templateStructure.tagDefinitions.tagList
                    Dim t As zTag = KeyValuePairloop.Value
                    If t.ExcelColumnNo > 0 And Not t.ReadOnlyValue Then
                        setLastPos(ProcName & ":Get value record " & recLabel, "")
                        Dim TagOutput As Object = templateStructure.TagRowImportGet(KeyValuePairloop.Value, createOversize, False, True, False, True)
                        If t.ProcessManuallyImport Then
                            If t.TagID > 6210 And t.TagID < 7000 Then
                                StkSellingPrice.ImportSetFieldValues(stockGroup, KeyValuePairloop.Value, stock, TagOutput, SLerror, CopyAltCost)
                                CopyAltCost = False
                            End If
                        End If
                    End If
                    t = Nothing
                Next
            End If
            StkSellingPrice.ImportProcess(stockGroup, stock, SLerror, carrierFail)
            If carrierFail Then
                ImportRow = False
                Exit Function
            End If
        End If

        ' Location records are written only on multi-location systems. createOversize is passed
        ' through so the helper knows whether the item is new.
        If acc.curDB.stock.defaults.UseMultipleLocations Then
            If templateStructure.RowCRCCheck(8) Or createOversize Then
                StkLocations.ImportProcess(stockGroup, stock, SLerror, carrierFail, createOversize)
                If carrierFail Then
                    ImportRow = False
                    Exit Function
                End If
            End If
        End If


        ' Search category records are written last, through the shared lookup object that received
        ' their values during the tag loop.
        If templateStructure.RowCRCCheck(9) Or createOversize Then
            acc.curDB.stock.lookup.searchCategory.ImportProcess(stockGroup, stock, SLerror, carrierFail)
            If carrierFail Then
                ImportRow = False
                Exit Function
            End If
        End If

        '*********************************************************************************************************************************************
        ImportRow = True
' Normal completion sets ImportRow to True just before this label, while every error jump arrives
' with it still False. LineEnd receives the accumulated SLerror and whether the item was new.
RowEnd:
        LineEnd(SLerror, createOversize)


    End Function

End Class
