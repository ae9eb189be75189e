' Collects stock extraction criteria from a question dialog and from tag cells in the active
' worksheet, checks them, and keeps them in public fields that applyFilter later turns into
' filters, joins and a sort on a StockItems query. GetStockCrtieria may first offer to take codes
' from a sheet column instead of showing the dialog. Otherwise it prefills the location and price
' band boxes with GetCriterToField, shows the form, and checks each box through Set_StLocMin and
' Set_StSellPrice. Those calls share dataEnteredIsValid and the duplicate trackers, so they must
' run in order from 1 to 10. GetStockCrtieria_4StkBimLineExtract is a reduced variant that only
' gathers the bin location settings.
Imports System.Windows.Forms
Imports PostTrans200obj.frmExtractStockQuestion
Imports Sage.Accounting.Stock
Imports PostTrans200obj.SDF

''' <summary>
''' The public Inp* fields hold the criteria accepted from the last dialog, and they are the values
''' applyFilter reads.
''' </summary>
Public Class extractStockCriteria

    ''' <summary>
    ''' Declared with an upper bound of 10, so each array has 11 slots; the Set_ methods fill slots
    ''' 1 to 10 and nothing here writes slot 0.
    ''' </summary>
    Public StSellPrice(10) As String
    Public StLocMin(10) As String
    Public InpStockGroup As String = ""
    Public InpSupplier As String = ""
    ''' <summary>
    ''' Resolved from the processed InpSupplier text after the dialog closes; applyFilter filters on
    ''' this key, not on the supplier code text.
    ''' </summary>
    Public InpSupplierDbKey As Long = 0
    Public InpAltStock As String = ""
    Public InpLocation As String = ""
    Public InpInactive As Boolean
    Public InpActive As Boolean
    Public InpTLUnitPrice As Boolean
    Public InpGroupByCategory As Boolean
    Public InpRollUp As Boolean
    Public InpCatIncludeCode As Boolean
    Public InpCategories As String = ""
    ''' <summary>
    ''' Set True only when the trimmed category text is non-empty.
    ''' </summary>
    Public doFilterSortCategory As Boolean = False
    ''' <summary>
    ''' Copied from the form's retOK after any close other than cancel.
    ''' </summary>
    Public retOK As String = ""

    ''' <summary>
    ''' Set True just before the Set_ calls; any of them can clear it, which sends GetStockCrtieria
    ''' back to the dialog.
    ''' </summary>
    Private dataEnteredIsValid As Boolean
    ''' <summary>
    ''' Pipe-delimited codes accepted so far in the current pass, e.g. "|WH1||WH2|"; cleared when
    ''' Set_StLocMin is called with ArrayNo 1.
    ''' </summary>
    Private stLocFoundIn As String = ""
    ''' <summary>
    ''' Same tracker for price band names, cleared when Set_StSellPrice is called with ArrayNo 1.
    ''' </summary>
    Private stSellPriceFoundIn As String = ""
    Public InpBOMsubAssChk As Boolean
    Public InpBomIncBuiltChk As Boolean
    Public InpBomIncPahntomChk As Boolean
    Public InpBomIncBoughtChk As Boolean
    Public InpBomCode As String = ""

    Public InpBomStkBuilt As Boolean
    Public InpBomStkPhantom As Boolean
    Public InpBomStkBought As Boolean
    Public InpBOMStkComponent As Boolean
#Region "Bins pool "
    ''' <summary>
    ''' Filled only when the dialog runs for the bins criteria type, or through the bin line
    ''' extract.
    ''' </summary>
    Public InpBinsWriteBLANK As Boolean = False
    Public locationIDlist As String = ""
    Public locationList As String = ""
    Public InpBinsWriteBLANKall As Boolean = False

#End Region

    ''' <summary>
    ''' Decides which group boxes are shown and which tab pages are removed before the dialog is
    ''' displayed.
    ''' </summary>
    Enum StockCriteriaTypeRec
        none
        stock
        transaction
        bom
        bins
    End Enum

    ''' <summary>
    ''' Each non-empty criterion adds a filter to recs.Query; supplier, location and alternative
    ''' item also add inner joins, so items with no matching row in the joined table drop out.
    ''' </summary>
    Public Sub applyFilter(ByVal recs As StockItems)
        If InpStockGroup <> "" Then
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("ProductGroupDbKey", _
                                                               acc.curDB.stock.lookup.stockGroup.GetIDByName(InpStockGroup)))
        End If
        If InpSupplier <> "" Then
            ' Relies on InpSupplierDbKey having been resolved by GetStockCrtieria, because the
            ' filter uses the key and not InpSupplier.
            Dim j3 As New Sage.ObjectStore.Join("StockItem", "StockItemSupplier", "ItemID", "ItemID")
            j3.Type = Sage.Common.Data.JoinType.Inner
            recs.Joins.Add(j3)
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("SupplierID", _
                                                               InpSupplierDbKey))
        End If

        If InpLocation <> "" Then
            Dim j3 As New Sage.ObjectStore.Join("StockItem", "WarehouseItem", "ItemID", "ItemID")
            j3.Type = Sage.Common.Data.JoinType.Inner
            recs.Joins.Add(j3)
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("WarehouseID", acc.curDB.stock.lookup.location.GetIDByName(InpLocation)))
        End If
        If InpAltStock <> "" Then
            Dim j3 As New Sage.ObjectStore.Join("StockItem", "AlternativeItem", "ItemID", "ItemID")
            j3.Type = Sage.Common.Data.JoinType.Inner
            recs.Joins.Add(j3)
            recs.Query.Filters.Add(New Sage.ObjectStore.Filter("ItemAlternativeID", acc.curDB.stock.getIDByCode(InpAltStock)))
        End If
        ' If both boxes are ticked, or neither is, no status filter is added; with only Inactive
        ' ticked, just the Inactive filter is added.
        If InpInactive And InpActive Then
        Else
            If InpInactive Then
                recs.Query.Filters.Add(New Sage.ObjectStore.Filter("StockItemStatus", Sage.Accounting.Stock.StockItemStatus.Inactive))
            End If
            If InpActive Then
                recs.Query.Filters.Add(New Sage.ObjectStore.Filter("StockItemStatus", Sage.Accounting.Stock.StockItemStatus.Active))
            End If
        End If

        recs.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True)) 'new 168.011 - 20/02/2012

        ' Category filtering is left to searchCategory, the same object the dialog receives as
        ' StkAnalysis.
        acc.curDB.stock.lookup.searchCategory.ApplFilter(recs)

    End Sub



    ''' <summary>
    ''' Returns False only on cancel, because the jump skips the final assignment. It returns True
    ''' after the dialog, and also when list mode or a NoFilter template skips the dialog. The three
    ''' ByRef flags report the user's choices back to the caller.
    ''' </summary>
    Public Function GetStockCrtieria(ByVal StockCriteriaType As StockCriteriaTypeRec, _
                                    ByRef GetDataFromListFlg As Boolean, _
                                    ByRef addToExistingData As Boolean, _
                                    ByRef CheckResizeCols As Boolean, _
                                    Optional ByVal CriteriaOnTransaction As Boolean = False, _
                                    Optional ByVal DoNotOfferStockListOptions As Boolean = False, _
                                    Optional ByVal supplierAccountToExtract As String = "") As Boolean

        Dim c As Long, cellData1 As String

        ' Preset False so that the cancel jump past the end leaves the result False.
        GetStockCrtieria = False
        ' Uses the column of tag ID 6; the offer only appears when that column exists and its
        ' first data row has text.
        c = templateStructure.tagDefinitions.GetTagColumnByID(6)
        If c > 0 Then
            If Not DoNotOfferStockListOptions Then
                cellData1 = excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_DataStartRow, c)

                If cellData1 <> "" Then


                    ' Both branches set the same flags and differ only in the prompt wording.
                    If CriteriaOnTransaction Then
                        If MsgBox("Get Stock records according to the Stock codes listed in column " + excelHelper.FuncGetColumnLetterFromNumber(c) + "?" + Chr(13) + Chr(10) + Chr(13) + Chr(10) + _
                                    "This allows you to list the codes and have PostTrans fill in associated data in other columns...", MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then
                            GetDataFromListFlg = True
                            addToExistingData = False
                        End If

                    Else
                        If MsgBox("Get records according to the codes listed in column " + excelHelper.FuncGetColumnLetterFromNumber(c) + "?" + Chr(13) + Chr(10) + Chr(13) + Chr(10) + _
                                    "This allows you to list the codes and have PostTrans fill in associated data in other columns...", MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then

                            GetDataFromListFlg = True
                            addToExistingData = False
                        End If
                    End If
                End If
            End If
        End If


        ' Choosing the listed codes skips both the dialog and the filter line writing, and the
        ' function still returns True.
        If Not GetDataFromListFlg Then

            ' NoFilter templates show no dialog; they only force CheckResizeCols to True.
            If Not templateStructure.TemplateType_NoFilter Then

                Dim EOFtext As String = templateStructure.RowGetEOFText()
#Region "Layout and show dialog"

#Region "Layout"
                'Display the question form to obtain the required data
                Dim MyForm As New frmExtractStockQuestion
                With MyForm

                    ' The BOM group appears only for the bom type; for stock, the stock BOM group
                    ' is moved onto the BOM group's position, and it is hidden for every other
                    ' type.
                    If StockCriteriaType = StockCriteriaTypeRec.bom Then
                        MyForm.GroupBOM.Visible = True
                    End If
                    If StockCriteriaType = StockCriteriaTypeRec.stock Then
                        MyForm.GroupStkBOM.Left = MyForm.GroupBOM.Left
                        MyForm.GroupStkBOM.Top = MyForm.GroupBOM.Top
                    Else
                        MyForm.GroupStkBOM.Visible = False
                    End If

                    .StkAnalysis = acc.curDB.stock.lookup.searchCategory ' new 173 

                    ' These tag IDs match the ones given to Set_StLocMin below, so each box reads
                    ' and later rewrites the same tag-extra cell; a missing tag column leaves its
                    ' box disabled.
                    GetCriterToField(110020, .StLoc1Min1, False)
                    GetCriterToField(120020, .StLoc1Min2, False)
                    GetCriterToField(130020, .StLoc1Min3, False)
                    GetCriterToField(140020, .StLoc1Min4, False)
                    GetCriterToField(150020, .StLoc1Min5, False)
                    GetCriterToField(160020, .StLoc1Min6, False)
                    GetCriterToField(170020, .StLoc1Min7, False)
                    GetCriterToField(180020, .StLoc1Min8, False)
                    GetCriterToField(190020, .StLoc1Min9, False)
                    GetCriterToField(200020, .StLoc1Min10, False)

                    ' Same prefill for the ten price band boxes, paired with the Set_StSellPrice
                    ' calls below.
                    GetCriterToField(6230, .StSellPrice1, True)
                    GetCriterToField(6240, .StSellPrice2, True)
                    GetCriterToField(6250, .StSellPrice3, True)
                    GetCriterToField(6260, .StSellPrice4, True)
                    GetCriterToField(6270, .StSellPrice5, True)
                    GetCriterToField(6280, .StSellPrice6, True)
                    GetCriterToField(6290, .StSellPrice7, True)
                    GetCriterToField(6400, .StSellPrice8, True)
                    GetCriterToField(6410, .StSellPrice9, True)
                    GetCriterToField(6420, .StSellPrice10, True)


                    .supplierAccountToExtract = supplierAccountToExtract
                    ' A supplier account passed in by the caller is preset in the supplier box.
                    If supplierAccountToExtract <> "" Then
                        .InpSupplier.Text = supplierAccountToExtract
                    End If

                    .Label1.Text = templateStructure.filterDefinitions.GetWhereText()

                    '171 - 2012/09/20
                    .Text = "Extract Stock - " + acc.curDB.getFormCaption()

                    MyForm.Button2.Enabled = True


                    ' Transaction keeps pages 1, 2 and 5; bins keeps 1, 2 and 6; bom keeps 1 and
                    ' 2; stock and none fall to Case Else and keep 1 to 4.
                    Select Case StockCriteriaType
                        Case StockCriteriaTypeRec.bom
                            .TabControl1.TabPages.Remove(.TabPage3)
                            .TabControl1.TabPages.Remove(.TabPage4)
                            .TabControl1.TabPages.Remove(.TabPage5)
                            .TabControl1.TabPages.Remove(.TabPage6)
                        Case StockCriteriaTypeRec.transaction
                            .TabControl1.TabPages.Remove(.TabPage3)
                            .TabControl1.TabPages.Remove(.TabPage4)
                            .TabControl1.TabPages.Remove(.TabPage6)
                        Case StockCriteriaTypeRec.bins
                            .TabControl1.TabPages.Remove(.TabPage3)
                            .TabControl1.TabPages.Remove(.TabPage4)
                            .TabControl1.TabPages.Remove(.TabPage5)
                        Case Else
                            .TabControl1.TabPages.Remove(.TabPage5)
                            .TabControl1.TabPages.Remove(.TabPage6)
                    End Select
#End Region
' Re-entry point when validation fails. The same undisposed form is shown again, so the user's
' entries are still in its controls.
AlterMenu:

                    .ShowDialog()
#Region "process overriden values"
                    CheckResizeCols = .CheckResizeCols.Checked

                    ' "#ADD" makes addToExistingData True, which later stops the primary key list
                    ' from being cleared.
                    If .retOK = "#ADD" Then addToExistingData = True
#Region "Get Bin stuff"
                    Select Case StockCriteriaType
                        Case StockCriteriaTypeRec.bins
                            locationIDlist = .locationListGet()
                            locationList = .locationListNameGet()
                            InpBinsWriteBLANK = .InpBinsWriteBLANK.Checked
                            InpBinsWriteBLANKall = .InpBinsWriteBLANKall.Checked
                        Case Else
                    End Select
#End Region
#End Region
#End Region

                    dataEnteredIsValid = True

                    ' These run before retOK is examined, in order from 1 to 10, because ArrayNo 1
                    ' resets each duplicate tracker; valid boxes are written back to the sheet at
                    ' this point.
                    Set_StLocMin(1, 110020, .StLoc1Min1)
                    Set_StLocMin(2, 120020, .StLoc1Min2)
                    Set_StLocMin(3, 130020, .StLoc1Min3)
                    Set_StLocMin(4, 140020, .StLoc1Min4)
                    Set_StLocMin(5, 150020, .StLoc1Min5)
                    Set_StLocMin(6, 160020, .StLoc1Min6)
                    Set_StLocMin(7, 170020, .StLoc1Min7)
                    Set_StLocMin(8, 180020, .StLoc1Min8)
                    Set_StLocMin(9, 190020, .StLoc1Min9)
                    Set_StLocMin(10, 200020, .StLoc1Min10)

                    Set_StSellPrice(1, 6230, .StSellPrice1)
                    Set_StSellPrice(2, 6240, .StSellPrice2)
                    Set_StSellPrice(3, 6250, .StSellPrice3)
                    Set_StSellPrice(4, 6260, .StSellPrice4)
                    Set_StSellPrice(5, 6270, .StSellPrice5)
                    Set_StSellPrice(6, 6280, .StSellPrice6)
                    Set_StSellPrice(7, 6290, .StSellPrice7)
                    Set_StSellPrice(8, 6400, .StSellPrice8)
                    Set_StSellPrice(9, 6410, .StSellPrice9)
                    Set_StSellPrice(10, 6420, .StSellPrice10)

                    ' Cancel disposes the form and jumps to the end, leaving the result False.
                    Select Case .retOK
                        Case "#CANCEL"
                            .Dispose()
                            GoTo ExtractFinishRoutine
                        Case Else
                            ' After invalid input the fields below are not copied and the dialog
                            ' is shown again.
                            If dataEnteredIsValid = False Then GoTo AlterMenu
                            InpStockGroup = .InpStockGroup.Text
                            InpSupplier = .InpSupplier.Text
                            InpAltStock = .InpAltStock.Text
                            InpLocation = .InpLocation.Text
                            InpCategories = Trim(.InpCategories.Text)
                            InpBOMsubAssChk = .InpBOMsubAssChk.Checked
                            InpBomIncBuiltChk = .InpBomIncBuiltChk.Checked
                            InpBomIncPahntomChk = .InpBomIncPahntomChk.Checked
                            InpBomIncBoughtChk = .InpBomIncBoughtChk.Checked
                            InpBomCode = .InpBomCode.Text

                            'new 166 Aug 2011
                            InpBomStkBuilt = .InpBomStkBuilt.Checked
                            InpBomStkPhantom = .InpBomStkPhantom.Checked
                            InpBomStkBought = .InpBomStkBought.Checked
                            InpBOMStkComponent = .InpBOMStkComponent.Checked

                            If InpCategories <> "" Then
                                doFilterSortCategory = True

                            End If

                            InpCatIncludeCode = .InpCatIncludeCode.Checked
                            InpTLUnitPrice = .InpTLUnitPrice.Checked

                            InpGroupByCategory = .InpGroupByCategory.Checked
                            InpRollUp = .InpRollUp.Checked

                            '171 - 2012 - Sept
                            retOK = .retOK

                            ' Each text is reduced by ExtractCodeIfNeedBe with a comma separator
                            ' before any lookup, so the supplier key below is resolved from the
                            ' processed value.
                            Tools.Text.ExtractCodeIfNeedBe(InpBomCode, ",")
                            Tools.Text.ExtractCodeIfNeedBe(InpStockGroup, ",")
                            Tools.Text.ExtractCodeIfNeedBe(InpSupplier, ",")
                            Tools.Text.ExtractCodeIfNeedBe(InpAltStock, ",")
                            Tools.Text.ExtractCodeIfNeedBe(InpLocation, ",")

                            InpSupplierDbKey = acc.curDB.supplier.getIDByCode(InpSupplier)

                            InpInactive = .InpInactive.Checked
                            InpActive = .InpActive.Checked
                    End Select

                End With
                MyForm.Dispose()
                MyForm = Nothing

            Else 'If Not TemplateType_NoFilter Then

                CheckResizeCols = True

            End If

            ' The filter line is written only for stock-level criteria; the primary key list is
            ' cleared first unless the user chose to add to the existing data.
            If Not CriteriaOnTransaction Then
                LastErrorPosition2 = "ButtonExtract stage 3"


                If Not addToExistingData Then
                    templateStructure.filterDefinitions.PrimaryKeyListClear()
                End If

                templateStructure.filterDefinitions.WriteFilterLine(False, False)

            End If
        End If

        ' Reached after a confirmed dialog, after list mode, and for NoFilter templates.
        GetStockCrtieria = True
ExtractFinishRoutine:

    End Function

    ''' <summary>
    ''' Loads the stored form text. If a location ID list was saved, it converts it to codes and
    ''' jumps straight to reading the bin settings. Otherwise it shows a message and a dialog
    ''' holding only the remaining bins tab. It returns False on cancel.
    ''' </summary>
    Public Function GetStockCrtieria_4StkBimLineExtract() As Boolean
        GetStockCrtieria_4StkBimLineExtract = False

        Dim StockCriteriaType As StockCriteriaTypeRec = StockCriteriaTypeRec.bins

        'Display the question form to obtain the required data
        Dim MyForm As New frmExtractStockQuestion
        With MyForm
            .LoadOrSaveFormText(0)
            locationIDlist = .locationIDlistStore.Text
            If locationIDlist = "" Then
                MsgBox("In order to extract bin for stock items you must first set the location, normally done when pressing [Extract] button." + Chr(13) + Chr(10) + Chr(13) + Chr(10) + "Please select these in the following window.", MsgBoxStyle.Information, ApplicationName)
                'thus we force [extract] fr the current code id stored.
            Else
                ' Empty entries are dropped, e.g. "3,7," gives "3" and "7", and the code of each
                ' is appended to locationList followed by a comma.
                Dim locs() As String = locationIDlist.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                For Each locId As String In locs
                    locationList += acc.curDB.stock.lookup.location.GetCodeByID(locId) + ","
                Next
                GoTo AlterMenu
            End If


            .Label1.Text = templateStructure.filterDefinitions.GetWhereText()

            '171 - 2012/09/20
            .Text = "Extract Stock - " + acc.curDB.getFormCaption()

            MyForm.Button2.Enabled = True

            ' Only TabPage6 is left, and the buttons and resize option are hidden so just the bin
            ' choices can be made.
            .TabControl1.TabPages.Remove(.TabPage1)
            .TabControl1.TabPages.Remove(.TabPage2)
            .TabControl1.TabPages.Remove(.TabPage3)
            .TabControl1.TabPages.Remove(.TabPage4)
            .TabControl1.TabPages.Remove(.TabPage5)
            .Button2.Visible = False
            .Button4.Visible = False
            .CheckResizeCols.Visible = False

            .ShowDialog()
            If .retOK = "#CANCEL" Then
                .Dispose()
                GoTo stkBimLineExtractStockFinishRoutine
            End If

' Reached after the dialog, or directly when a stored list exists; either way the values come from
' the form controls.
AlterMenu:
            Select Case StockCriteriaType
                Case StockCriteriaTypeRec.bins
                    locationIDlist = .locationListGet()
                    InpBinsWriteBLANK = .InpBinsWriteBLANK.Checked
                    InpBinsWriteBLANKall = .InpBinsWriteBLANKall.Checked
                Case Else
            End Select
        End With

        MyForm.Dispose()
        MyForm = Nothing

        GetStockCrtieria_4StkBimLineExtract = True
stkBimLineExtractStockFinishRoutine:


    End Function

    ''' <summary>
    ''' Checks one location box. An invalid or repeated code clears dataEnteredIsValid, shows a
    ''' message and returns before storing or writing anything. An empty box skips the checks and is
    ''' stored and written as empty.
    ''' </summary>
    Public Sub Set_StLocMin(ByVal ArrayNo As Long, ByVal TagID As Long, ByVal field As System.Windows.Forms.TextBox)
        If ArrayNo = 1 Then stLocFoundIn = ""
        Dim Locid As String = "", foundIn As String = stLocFoundIn
        Dim locCode As String = field.Text

        If locCode <> "" Then

            If Not acc.curDB.stock.lookup.location.validate(locCode, Locid, False) Then
                dataEnteredIsValid = False

                MsgBox("Location code '" + locCode + "' is invalid in StLocMin" & CStr(ArrayNo), MsgBoxStyle.Critical, ApplicationName)
                Exit Sub
            Else
                ' Pipes stop "WH1" from matching inside "WH10", and CompareMethod.Text makes "WH1"
                ' and "wh1" count as duplicates.
                If InStr(foundIn, "|" + locCode + "|", CompareMethod.Text) > 0 Then
                    MsgBox("Location code '" + locCode + "' has been entered more than once, in StLocMin" & CStr(ArrayNo), MsgBoxStyle.Critical, ApplicationName)
                    dataEnteredIsValid = False
                    Return
                End If
                foundIn = foundIn + "|" + locCode + "|"
                stLocFoundIn = foundIn
            End If
        End If
        ' CInt is needed because the array is indexed by Integer while ArrayNo is Long.
        StLocMin(CInt(ArrayNo)) = locCode

        ' Writing the value into the tag-extra row lets GetCriterToField prefill it the next time
        ' the dialog opens.
        Dim c As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagID)
        If c > 0 Then
            excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagExtra, c, StLocMin(CInt(ArrayNo)))


        End If

    End Sub

    ''' <summary>
    ''' Same pattern as Set_StLocMin, but for price band names. The text is trimmed first. The
    ''' placeholder "Set Band" skips validation and the duplicate check, yet it is still stored and
    ''' written to the sheet.
    ''' </summary>
    Public Sub Set_StSellPrice(ByVal ArrayNo As Long, ByVal TagID As Long, ByVal field As System.Windows.Forms.TextBox)
        If ArrayNo = 1 Then stSellPriceFoundIn = ""
        Dim sbId As String = "", foundIn As String = stSellPriceFoundIn
        Dim bandName As String = Trim(field.Text)

        If bandName <> "" Then
            If bandName <> "Set Band" Then
                If Not acc.curDB.priceBook.lookup.priceBands.validate(bandName, sbId) Then
                    dataEnteredIsValid = False
                    MsgBox("Price band name '" + bandName + "' is invalid in StSellPrice" & CStr(ArrayNo), MsgBoxStyle.Critical, ApplicationName)
                    Exit Sub
                Else
                    If InStr(foundIn, "|" + bandName + "|", CompareMethod.Text) > 0 Then
                        MsgBox("Price band name '" + bandName + "' has been entered more than once, in StSellPrice" & CStr(ArrayNo), MsgBoxStyle.Critical, ApplicationName)
                        dataEnteredIsValid = False
                        Return
                    End If
                    foundIn = foundIn + "|" + bandName + "|"
                    stSellPriceFoundIn = foundIn
                End If
            End If
        End If
        StSellPrice(CInt(ArrayNo)) = bandName

        Dim c As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagID)
        If c > 0 Then
            excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagExtra, c, StSellPrice(CInt(ArrayNo)))

        End If
    End Sub

    ''' <summary>
    ''' Reads the tag-extra cell of the tag's column into the box and enables the box. ", " is
    ''' treated as empty. Without a tag column the box is disabled and its text is left as it was.
    ''' </summary>
    Public Sub GetCriterToField(ByVal TagID As Long, ByVal field As System.Windows.Forms.TextBox, ByVal getSecondPart As Boolean)
        Dim col As Long = templateStructure.tagDefinitions.GetTagColumnByID(TagID)
        If col > 0 Then
            field.Text = excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_TagExtra, col)

            field.Enabled = True
            If field.Text = ", " Then field.Text = ""
        Else
            field.Enabled = False
        End If
    End Sub

End Class
