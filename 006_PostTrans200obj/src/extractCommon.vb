Public Class ExtractCommon
    ''' <summary>
    ''' When True, ExtractEnd resizes every extracted column after the run. GetNormalCrtieria sets
    ''' it True for templates flagged TemplateType_NoFilter, and otherwise hands it to
    ''' ExtractAskAddData together with the question about adding data.
    ''' </summary>
    Public CheckResizeCols As Boolean
    ''' <summary>
    ''' True makes the extract append. ExtractStart then moves RowCurrent to the last row of the EOF
    ''' column instead of clearing rows, and GetNormalCrtieria keeps the primary-key filter list.
    ''' The #ADD answer sets it, and choosing list mode sets it back to False.
    ''' </summary>
    Public addToExistingData As Boolean
    'When called from GetFilteredRows, this sill stop the filter elimination code
    Public AndFilterUsingRelatedCodes As Boolean

    ''' <summary>
    ''' GetCodeList sets this True on every call, before it writes the filter line and before either
    ''' mode is chosen.
    ''' </summary>
    Public DontFilterExisting As Boolean
    '*************************
    Public importType As zSage200importType
    ''' <summary>
    ''' Taken from the template type name in ExtractStart. It is used in the status text and, unless
    ''' the template offers previous codes, ExtractEnd saves it as LastExtractTable.
    ''' </summary>
    Public TableName As String
    ''' <summary>
    ''' Names of the record fields read at the top of ExtractLine for the primary key and the
    ''' description. Both must be set before the first ExtractLine call. The key's value is also
    ''' checked there for leading or trailing spaces, and the message names this field.
    ''' </summary>
    Public Field_PrimaryKey As String
    Public Field_Desc As String
    ''' <summary>
    ''' Counts the records ExtractLine kept and finished with ExtractEndRow; filtered records and
    ''' records that left early are not counted. ExtractEnd reports it as the number read, and the
    ''' status text shows it. Nothing in this class resets it, so it keeps counting across calls on
    ''' one instance.
    ''' </summary>
    Public c As Long = 0
    ''' <summary>
    ''' Incremented once per call of ExtractLine (before filtering), ExtractLineADJ and
    ''' ExtractLineStkBin, and by ExtractLineTrans only for the records it writes. ExtractEnd
    ''' reports it as the number written.
    ''' </summary>
    Public WrittenCount As Long = 0
    ''' <summary>
    ''' Throttles the status window. A line method shows its Reading text when this is 0. At the end
    ''' of the call it checks for Stop and resets to 0 when the count equals frmStatusUpdateEvery,
    ''' and otherwise adds 1. With frmStatusUpdateEvery at 50, the text appears at count 0 and the
    ''' stop check runs at count 50, so each happens once every 51 calls.
    ''' </summary>
    Public frmStatusCount As Long = 0
    ''' <summary>
    ''' Prefix for the setLastPos breadcrumbs written while extracting. ExtractStart builds it from
    ''' "Extract:" and the current cell reference.
    ''' </summary>
    Public ProcName As String = ""

    ''' <summary>
    ''' List mode: records come from codes typed down the tag 6 column rather than from range
    ''' criteria. GetNormalCrtieria sets it when the user agrees, and ExtractStart then clears rows
    ''' using that column. GetCodeList takes a parameter with the same name, which hides this field
    ''' inside it.
    ''' </summary>
    Public GetDataFromListFlg As Boolean = False
    ''' <summary>
    ''' Per-type helpers. ExtractStart creates only the ones its importType needs and leaves the
    ''' rest as Nothing. ExtractLine's branches for that type call them directly, so ExtractStart
    ''' must already have run with the same importType.
    ''' </summary>
    Dim contact As SageLine200CustSuppContact = Nothing

    Dim custDel As SageLineLine200CustDel = Nothing
    Dim address As SageLine200custSuppAddress = Nothing
    Dim StockNominalSpec As SageLine200StkNominalSpec = Nothing
    Dim StockUnits As SageLine200StkUnits = Nothing
    Dim StkLocations As SageLine200StkLocations = Nothing
    Dim StkAlternatives As SageLine200StkAlternatives = Nothing
    Dim StkSuppliers As SageLine200StkSuppliers = Nothing
    Dim StkSellingPrice As SageLine200StkSellingPrice = Nothing
    Dim DiscountBreaks As ImportSage200_discQty = Nothing
    Dim StkBomRec As ImportSage200manBOMstock = Nothing

    ''' <summary>
    ''' Stock options. ExtractStart uses them for the location, supplier and alternative columns,
    ''' and ExtractLineTrans and EndTransactionExtractProcess use them for category grouping.
    ''' ExtractLineStkBin receives its own criteria parameter with this name, which hides this field
    ''' there.
    ''' </summary>
    Public stockCriteria As New extractStockCriteria
    Public jobCriteria As New SageLine200ProjectExtractFilter
    ''' <summary>
    ''' Maps a product group DbKey value to its header record. ExtractLineTrans fills it as stock
    ''' lines arrive, and EndTransactionExtractProcess turns it into header rows. It is emptied
    ''' there and again at the start of each ExtractStart.
    ''' </summary>
    Private categoryList As New Dictionary(Of Long, categoryListRec)
    Public custSuppCriteria As New extractcustSuppCriteria

    ''' <summary>
    ''' One category header. Desc is the text written to the tag 6 column of the header row. Order
    ''' is the category's position in the user's list, formatted as a three-digit sort prefix.
    ''' ContainsStock marks a listed category that received a stock line, because with filtering
    ''' only those categories get a header row.
    ''' </summary>
    Class categoryListRec
        Public Desc As String = ""
        Public Order As Long = 0
        Public ContainsStock As Boolean = False
    End Class

    ''' <summary>
    ''' Returns True with result filled when there is something to extract by code. In list mode it
    ''' reads the tag 6 column from RowCurrent downward to the first empty cell; otherwise a
    ''' non-empty GetSingleItem becomes a one-element array. With neither, it returns False and
    ''' leaves result untouched. For example, cells "ST01" and "ST02" followed by a blank cell give
    ''' {"ST01","ST02"}, after each value passes through ExtractCodeIfNeedBe.
    ''' </summary>
    Function GetCodeList(GetDataFromListFlg As Boolean, ByRef result() As String, Optional GetSingleItem As String = "", Optional TestToSeeIfWeHaveAList As Boolean = False) As Boolean
        'Get start code list, or single code 
        GetCodeList = False
        ' Column of tag 6, which holds the listed codes; it is 0 when that tag is not placed on
        ' the sheet.
        Dim TagCol As Long = Globals.templateStructure.tagDefinitions.GetTagColumnByID(6)
        ' Start row for the list. Only this local copy moves down, so RowCurrent itself is
        ' unchanged.
        Dim row As Long = Globals.templateStructure.RowCurrent

        ' With TestToSeeIfWeHaveAList, a non-empty tag 6 cell on the current row switches to list
        ' mode, but only when no single item was given.
        If TestToSeeIfWeHaveAList = True Then
            If TagCol > 0 And GetSingleItem = "" Then
                Dim val As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, TagCol)
                ' This sets the parameter, not the field with the same name, so the switch lasts
                ' only for this call.
                If val <> "" Then GetDataFromListFlg = True
            End If
        End If

        ' Runs before either mode is chosen, so the filter line is written even when the call
        ' returns False.
        DontFilterExisting = True
        Globals.templateStructure.filterDefinitions.WriteFilterLine(False, True)

        If GetDataFromListFlg Then
            'Get data is filtered to records with a code that matches a list of codes in a 200 column

            If TagCol = 0 Then Exit Function
            ' Reached only when the tag 6 column exists; without it the function has already
            ' returned False with result unchanged.
            Dim tempVal As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, TagCol)
            Globals.Tools.Text.ExtractCodeIfNeedBe(tempVal, ",")
            Dim tempList As New List(Of String)
            ' Stops at the first cell that is empty after ExtractCodeIfNeedBe. If the first cell
            ' is already empty, result becomes an empty array and the function still returns True.
            Do Until tempVal = ""
                tempList.Add(tempVal)
                row += 1
                tempVal = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, TagCol)
                Globals.Tools.Text.ExtractCodeIfNeedBe(tempVal, ",")
            Loop

            result = tempList.ToArray
            GetCodeList = True
        Else
            'Get data is filtered to get records with codes starting at
            If GetSingleItem <> "" Then
                ' Single-code mode: result holds only this code.
                Dim temp As New List(Of String)
                temp.Add(GetSingleItem)
                result = temp.ToArray
                GetCodeList = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Decides how an extract is driven and collects the user's choices; it returns False only when
    ''' the user answers the add-data question with cancel. It offers list mode when the first data
    ''' row of the tag 6 column has a value. Otherwise it asks whether to add to existing data,
    ''' clears the primary-key filter list for a fresh extract and writes the filter line. In list
    ''' mode none of that runs and it returns True.
    ''' </summary>
    Function GetNormalCrtieria() As Boolean
        GetNormalCrtieria = False
        Dim TagCol As Long = Globals.templateStructure.tagDefinitions.GetTagColumnByID(6)
        If TagCol > 0 Then
            ' Only the first data row is checked. A blank there means the list prompt is not
            ' offered, even if codes sit further down.
            Dim val As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(Globals.templateStructure.PostTrans_DataStartRow, TagCol)
            If val <> "" Then

                Dim msg As String = "Get records according to the codes listed in column " & Globals.excelHelper.FuncGetColumnLetterFromNumber(TagCol) & "?" & vbCrLf & vbCrLf & "This allows you to list the codes and have PostTrans fill in associated data in other columns..."
                ' Yes selects list mode and forces a fresh extract. No leaves GetDataFromListFlg
                ' as it was, so a value from an earlier call still applies.
                If MsgBox(msg, vbQuestion + MsgBoxStyle.YesNo, Globals.ApplicationName) = MsgBoxResult.Yes Then
                    GetDataFromListFlg = True
                    addToExistingData = False
                End If
            End If
        End If
        '***************************************************************

        If GetDataFromListFlg = False Then
            ' Templates flagged TemplateType_NoFilter skip the add-data question and always get
            ' their columns resized at the end.
            If Not Globals.templateStructure.TemplateType_NoFilter Then
                Dim codeLast As String = Globals.templateStructure.RowGetEOFText

                ' The returned text is a command word. Only #ADD and #CANCEL are acted on; any
                ' other answer carries on with addToExistingData unchanged.
                Dim userCriteria As String = Globals.windowManager.ExtractAskAddData(CheckResizeCols)

                If userCriteria = "#ADD" Then
                    addToExistingData = True
                End If

                If userCriteria = "#CANCEL" Then
                    'FS0302 changed from cancel.  Need to protect user from unintentionally filtering extract by going to the last used row of data!
                    Exit Function
                End If
            Else
                CheckResizeCols = True
            End If

            ' Stage text kept in LastErrorPosition2 from this point on.
            LastErrorPosition2 = "ButtonExtract stage 3"
            ' A fresh extract starts with an empty primary-key list. Appending, or filtering by
            ' related codes, keeps the list.
            If addToExistingData = False And AndFilterUsingRelatedCodes = False Then
                'Clear lists for PostTranse filtering
                Globals.templateStructure.filterDefinitions.PrimaryKeyListClear()
            End If

            Globals.templateStructure.filterDefinitions.WriteFilterLine(False, False)
        End If
        ' Reached in list mode and for every answer except #CANCEL.
        GetNormalCrtieria = True
    End Function


    ''' <summary>
    ''' Prepares an extract. It returns False if any helper's tag validation fails, which happens
    ''' before the status window opens or the timer starts. It sets TableName and ProcName and
    ''' creates and checks the helpers for importType. Unless calledWhileLookingupLine is True, it
    ''' then shows the status window, clears or positions the rows and starts row processing. With
    ''' calledWhileLookingupLine True, RowCurrent and the sheet rows are left as they are, and the
    ''' stock branch reads location columns from the sheet instead of writing headings.
    ''' </summary>
    Function ExtractStart(Optional calledWhileLookingupLine As Boolean = False) As Boolean
        ExtractStart = False
        TableName = Globals.templateStructure.TemplateType_TypeName

        ProcName = "Extract:" & Globals.templateStructControl.GetCurrentAlCell
        If calledWhileLookingupLine = False Then
            setLastPos(ProcName & " : Initialisation 1 ", "X")
            ' A full extract always starts writing at the first data row; when appending, it is
            ' moved again further down.
            Globals.templateStructure.RowCurrent = Globals.templateStructure.PostTrans_DataStartRow
        End If

        Dim sqlconObj As New zmsSQLconnectClass
        ' Its result is not checked, so the extract carries on after the warning.
        sqlconObj.warnIfNo_SQLconnection(importType)

        ' Empties the category map left by any earlier stock transaction extract, before
        ' ExtractLineTrans refills it.
        categoryList.Clear()
        ' Passed to RowClearAllBeforeExtract; it is False for the three transaction types and True
        ' for every other type.
        Dim opentransactionTable As Boolean = True

        Select Case importType
            Case zSage200importType.Sage20trans_adj, zSage200importType.Sage200Trans, zSage200importType.Sage200TransAdj
                opentransactionTable = False

            Case zSage200importType.Sage200ordVal, zSage200importType.Sage200discStk, zSage200importType.Sage200discGrp
                DiscountBreaks = New ImportSage200_discQty
                ' Only these three types validate the discount-break tags. The two link types
                ' create the helper without validating.
                If DiscountBreaks.validateTags() = False Then Exit Function

            Case zSage200importType.Sage200discLink_stk, zSage200importType.Sage200discLink_grp
                DiscountBreaks = New ImportSage200_discQty

            Case zSage200importType.Sage200custDel
                custDel = New SageLineLine200CustDel

            Case zSage200importType.Sage200cust, zSage200importType.Sage200custCont
                contact = New SageLine200CustSuppContact
                ' Role columns are loaded and their headings written before validation, for both
                ' customers and customer contacts.
                contact.Role_LoadRolesForColumns(SageLine200CustSuppContact.Sage200custSuppContType.Customer)
                contact.Role_WriteRoleColumnHeadings()

                ' Customer templates and customer-contact templates validate different tag sets,
                ' and either failing ends the start with False.
                If importType = zSage200importType.Sage200cust Then
                    If contact.validateTagsCustomer() = False Then Exit Function
                Else
                    If contact.validateTagsCustomerContact() = False Then Exit Function
                End If

                address = New SageLine200custSuppAddress
                ' Address tags are validated for both customer types, after the contact checks.
                If address.validateTags = False Then Exit Function

                ' Analysis-code column headings are written only after every validation above has
                ' passed.
                acc.curDB.analysisCode.writeColumnHeadings(SageLine200analysisCode.classAreas.anCustomer)

            Case zSage200importType.Sage200supp, zSage200importType.Sage200suppCont
                contact = New SageLine200CustSuppContact
                contact.Role_LoadRolesForColumns(SageLine200CustSuppContact.Sage200custSuppContType.Supplier)
                contact.Role_WriteRoleColumnHeadings()

                If importType = zSage200importType.Sage200supp Then
                    If contact.validateTagsSupplier() = False Then Exit Function
                Else
                    If contact.validateTagsSupplierContact() = False Then Exit Function
                End If

                address = New SageLine200custSuppAddress
                If address.validateTags = False Then Exit Function

                acc.curDB.analysisCode.writeColumnHeadings(SageLine200analysisCode.classAreas.anSupplier)

            Case zSage200importType.Sage200stkPrdGrp
                StockUnits = New SageLine200StkUnits
                If StockUnits.validateTags = False Then Exit Function
                ' Created without validation. ExtractLine uses it for the stock, revenue, accrued
                ' receipts and issues nominal tags.
                StockNominalSpec = New SageLine200StkNominalSpec

            Case zSage200importType.Sage200stk
                StockNominalSpec = New SageLine200StkNominalSpec
                StkLocations = New SageLine200StkLocations()
                ' Location tags are validated and given headings only when multiple locations are
                ' in use. Otherwise StkLocations is created but left unconfigured, and ExtractLine
                ' does not call it because it checks the same condition.
                If acc.curDB.stock.defaults.UseMultipleLocations Then
                    If StkLocations.validateTags = False Then Exit Function
                    If calledWhileLookingupLine = False Then
                        With Me.stockCriteria
                            ' Up to ten location criteria, taken in order 1 to 10. Each non-empty
                            ' one becomes a location column before the headings are written.
                            For L As Long = 1 To 10
                                If .StLocMin(L) <> "" Then StkLocations.SetColumnLocation(.StLocMin(L))
                            Next
                            StkLocations.writeLocColumnHeadings()
                        End With
                    End If
                End If

                StkSuppliers = New SageLine200StkSuppliers
                If StkSuppliers.validateTags = False Then Exit Function
                ' The supplier and alternative helpers take their first column from the criteria
                ' once their tags pass validation.
                StkSuppliers.SetFirstColumn(stockCriteria.InpSupplier)
                StkAlternatives = New SageLine200StkAlternatives
                If StkAlternatives.validateTags = False Then Exit Function
                StkAlternatives.SetFirstColumn(stockCriteria.InpAltStock)

                StkSellingPrice = New SageLine200StkSellingPrice
                StkBomRec = New ImportSage200manBOMstock
                ' Price-band headings are read here. A failure ends the start with False after the
                ' BOM helper has already been created.
                If StkSellingPrice.getPriceBandColumnHeadings = False Then Exit Function

                ' When looking up a line, location columns are read from the headings already on
                ' the sheet instead of being set from the criteria.
                If calledWhileLookingupLine = True Then
                    If acc.curDB.stock.defaults.UseMultipleLocations Then StkLocations.readAndSetLocationsColumns(False)
                End If

            Case zSage200importType.Sage200manBOM
        End Select


        ' The sheet rows and the status window are touched only in a full extract.
        If calledWhileLookingupLine = False Then
            windowManager.frmStatusShow("Extract Data " & Globals.templateStructure.TemplateType_TypeName)
            windowManager.frmStatusUpdate("Opening Data Connection" & TableName, "")

            If addToExistingData = False Then
                ' List mode passes False and the tag 6 column, where the listed codes are. A range
                ' extract passes opentransactionTable and -1.
                If GetDataFromListFlg = True Then
                    Globals.templateStructure.RowClearAllBeforeExtract(False, Globals.templateStructure.tagDefinitions.GetTagColumnByID(6))
                Else
                    Globals.templateStructure.RowClearAllBeforeExtract(opentransactionTable, -1)
                End If
            Else
                ' Appending moves RowCurrent to the last row in the EOF column, so new rows follow
                ' the existing data.
                Globals.templateStructure.SetCurrentToLastRowInEOFColumn()
            End If

            Globals.templateStructure.RowExtractStartProcess()
            windowManager.frmStatusUpdate("Reading Data " & TableName, "")
        End If

        ExtractStart = True
        ' Timer read by ExtractEnd for the elapsed time shown on development machines.
        Globals.Tools.timer.start()
    End Function


    ''' <summary>
    ''' Finishes an extract. It removes the row left by a final filtered record, closes the status
    ''' window, resizes columns when asked, ends row processing and records the table name. It then
    ''' reports c and WrittenCount in a message box.
    ''' </summary>
    Sub ExtractEnd()
        ' A filtered record skips ExtractEndRow, so RowCurrent still points at its partly written
        ' row. If the last record was filtered, that row is deleted here.
        If Globals.templateStructure.filterDefinitions.LastExtractRowWasFiltered Then
            'Delete row was just populated, as it fell out of filter.
            excelHelper.ActiveSheetRowDelete(Globals.templateStructure.RowCurrent, 0)
        End If

        setLastPos(ProcName & " : Done", "X")

        windowManager.frmStatusClose()
        If CheckResizeCols = True Then
            Globals.templateStructure.tagDefinitions.ResizeAllExtractedColumns()
        End If
        Globals.templateStructure.RowExtractEndProcess()
        ' Templates that offer previous codes do not overwrite LastExtractTable.
        If Globals.templateStructure.TemplateType_ExtractOfferPrevCodes = False Then
            Globals.templateStructure.LastExtractTable = TableName
        End If

        Dim TimeMsg As String = ""
        'Run time
        If runningOnDevMachine Then
            TimeMsg = " Read Tags in: " & Globals.Tools.timer.getTimeElapsed() & " secs"
        End If

        ' For example, 120 records with 20 of them filtered out give "Read 100, written 120
        ' records.", because c leaves out filtered records and WrittenCount does not.
        MsgBox("Read " & c & ", written " & WrittenCount & " records.  " & TimeMsg)
    End Sub


    ''' <summary>
    ''' Closes one output row. It clears tag 1, writes either the row warnings or a CRC, runs
    ''' end-of-row processing and moves to the next row. Each line method calls it once for every
    ''' row it keeps; skipping it leaves RowCurrent on the same row.
    ''' </summary>
    Sub ExtractEndRow()
        'ROW BREAKS

        setLastPos(ProcName & " : Reading set CRC and stuff" & TableName, "X")
        Globals.templateStructure.RowExtractTagSet(1, "", True)

        LastErrorPosition2 = "Write warnings or CRC"

        ' Warnings and the CRC exclude each other: a row with warnings gets no CRC.
        If Globals.templateStructure.RowWarningsExist Then
            Globals.templateStructure.RowExtractWriteWarning("")
        Else
            Globals.templateStructure.RowExtractCRCWrite(0)
        End If

        Globals.templateStructure.RowExtractEndRowProcess()
        ' Advances the sheet position for the next record.
        Globals.templateStructure.RowExtractNext()
    End Sub


    ''' <summary>
    ''' Writes one record's mapped tags into the current row and returns whether the caller should
    ''' go on. For each tag placed on the sheet, a tag flagged for manual extraction gets its value
    ''' from the branch for importType and TagID, and any other tag reads the record field named by
    ''' SQLName. Each written value is checked against that tag's filter unless NoFilter is True.
    ''' The first failure stops the tag loop and marks the row as filtered. Returns False on a
    ''' status-window stop, on some helper results, and when a stock category filters the record
    ''' out.
    ''' </summary>
    Function ExtractLine(rec As Object, NoFilter As Boolean, Optional parentRef As String = "") As Boolean

        ExtractLine = True
        Dim SLreference As String = ""
        Dim SLName As String = ""
        Dim filteredOutRec As Boolean
        Dim ReadWBthisField As Boolean


        'START READING DATA

        With rec
            ' rec is late-bound, so these field names are resolved at run time. A wrong Field_Desc
            ' or Field_PrimaryKey shows up here, before any cell is written.
            SLName = .Fields(Field_Desc).Value()
            SLreference = .Fields(Field_PrimaryKey).Value()
            ' Breadcrumb naming the record, so a later failure can be tied to this key.
            setLastPos(ProcName & " : read " & SLreference, "X")
        End With

        ' The status text shows only when the throttle counter is 0; see frmStatusCount.
        If frmStatusCount = 0 Then windowManager.frmStatusUpdate("", "Reading:" & c & " " & SLreference & ", " & SLName)
        ' Starts the row before any tag is set. The filtered flag is cleared here, so ExtractEnd
        ' sees only the result of the last record.
        Globals.templateStructure.RowExtractStartRowProcess()
        filteredOutRec = False
        Globals.templateStructure.filterDefinitions.LastExtractRowWasFiltered = False
        ' Counted before filtering, so filtered records are included in WrittenCount.
        WrittenCount += 1

        ' Tags are visited in the Dictionary's enumeration order. A tag with column 0 or less is
        ' not on the sheet and is skipped.
        For Each kvp As KeyValuePair(Of Long, zTag) In Globals.templateStructure.tagDefinitions.tagList
            Dim importTag As zTag = kvp.Value

            If importTag.ExcelColumnNo > 0 Then

                Dim val As String = ""

                ' WriteTag set to False marks tags already written by WriteNominalCCDep, or filled
                ' by another tag's call. These tags bypass both the filter and RowExtractTagSet.
                Dim WriteTag As Boolean = True

                'Manual Processing----------------------------
                If importTag.ProcessManuallyExtract = True Then
                    ' The breadcrumb names the tag, so a failure in its branch can be traced to
                    ' it. On development machines, a tag with STOPcode set breaks into the
                    ' debugger.
                    setLastPos(ProcName & " : Reading Manual " & TableName & " " & importTag.PostransName & " " & importTag.SQLName, "X")
                    If runningOnDevMachine Then
                        If importTag.STOPcode Then
                            Stop
                        End If
                    End If


                    ' Import types with an empty Case fill no manual tags here, so their manual
                    ' tags are written as an empty value. The same happens to any manual tag whose
                    ' TagID has no Case in its type's branch.
                    Select Case importType
                        Case zSage200importType.Sage200nom
                            Select Case importTag.TagID

                                ' Account types 0, 1 and 2 become "P,Posting", "G,Group" and
                                ' "M,Memo"; any other number gives "na".
                                Case 19
                                    'SageLine50AccountTypes
                                    Select Case rec.NominalAccountType
                                        Case 0
                                            val = "P,Posting"
                                        Case 1
                                            val = "G,Group"
                                        Case 2
                                            val = "M,Memo"
                                        Case Else
                                            val = "na"
                                    End Select
                                Case 20

                                Case 21
                                    val = rec.BatchTotalsOnly
                                Case 22

                                Case 23
                                    'Category ID - must be a posting account
                                    If rec.NominalAccountType = 0 Then
                                        ' Only posting accounts (type 0) look up a report
                                        ' category. Other types leave the tag blank, and so does a
                                        ' lookup that returns #INVALID.
                                        val = acc.curDB.gl.lookup.nominalCategory.GetNameAndDescByID(rec.NLAccountReportCategoryID)
                                        If val = "#INVALID" Then val = ""
                                    End If
                                Case 24

                            End Select

                        Case zSage200importType.Sage20trans_adj

                        Case zSage200importType.Sage200Trans

                        Case zSage200importType.Sage200TransAdj

                        Case zSage200importType.Sage200TransNom

                        Case zSage200importType.Sage200TransCash

                        Case zSage200importType.Sage200CostCentre

                        Case zSage200importType.Sage200Depart

                        Case zSage200importType.Sage200priceBand
                            Select Case importTag.TagID
                                'Source_ID
                                Case 10
                                    val = rec.currency.currencyisocode.code
                            End Select

                        Case zSage200importType.Sage200nomRepCat
                            Select Case importTag.TagID
                                Case 8
                                    val = rec.Fields(importTag.SQLName).Value()
                            End Select

                        Case zSage200importType.Sage200stkLoc
                            Select Case importTag.TagID

                                Case 27
                                    val = acc.curDB.lookup.countryCode.GetCodeAndNameByID(rec.CountryCodeDbKey, False)
                                    If val = "#INVALID" Then val = ""

                                Case 41
                                    ' Warehouse types 0 to 3 are shifted to 1 to 4 before the
                                    ' code-description step, so type 2 is written from the value
                                    ' 3; any other type gives "na".
                                    Select Case rec.WarehouseType
                                        Case 0
                                            val = 1
                                        Case 1
                                            val = 2
                                        Case 2
                                            val = 3
                                        Case 3
                                            val = 4
                                        Case Else
                                            val = "na"
                                    End Select
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)
                            End Select

                            'CUSTOMER MANUAL
                        Case zSage200importType.Sage200cust
                            ' rec is cast to the customer type so the typed properties below can
                            ' be read; a few fields are still read through the untyped rec.
                            Dim cust As Sage.Accounting.SalesLedger.Customer = rec
                            Select Case importTag.TagID
                                Case 11
                                    val = acc.curDB.currency.GetCodeByID(CLng(rec.syscurrencyid))

                                    'CREDIT LIMIT
                                Case 12
                                    val = cust.TradingAccount.CreditLimit

                                ' The on-hold flag is written as the text of a Boolean.
                                Case 14 'ONHOLD
                                    val = cust.OnHold
                                Case 97 'DefaultTaxCode
                                    ' The value is the tax code number, then ", " and the name
                                    ' looked up for that number.
                                    Dim code As Long = rec.DefaultTaxCode.code
                                    val = code & ", " & acc.curDB.vat.GetName(code)

                                Case 103
                                    ' The nominal, cost centre and department are joined with
                                    ' slashes and handed to WriteNominalCCDep, which writes tags
                                    ' 103, 104 and 105 itself. For example "4000" with an empty
                                    ' cost centre and department becomes "4000//".
                                    WriteNominalCCDep(rec.DefaultNominalAccountNumber & "/" & rec.DefaultNominalCostCentre & "/" & rec.DefaultNominalDepartment, kvp.Value, 104, 105)
                                    WriteTag = False
                                Case 104, 105

                                    WriteTag = False

                                    'ENUM
                                Case 128
                                    'TtransactionAccountType
                                    val = cust.TradingAccount.TradingAccountType
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 132
                                    'PaymentTermsBasisType
                                    val = cust.PaymentTermsBasis
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)
                                    ' Within the customer branch, only the payment-terms basis
                                    ' blanks an #INVALID result after the code-description step.
                                    If val = "#INVALID" Then val = ""


                                    'CREDIT
                                Case 141 'Credit bureau
                                    val = acc.curDB.custsuppLookup.bureau.GetNameByID(cust.CustomerCreditInfo.SYSCreditBureauDbKey)
                                Case 142
                                    val = acc.curDB.custsuppLookup.creditPositions.GetNameByID(cust.CustomerCreditInfo.SYSCreditPositionDbKey)
                                Case 143
                                    val = acc.curDB.custsuppLookup.financeCharges.GetNameByID(cust.FinanceCharge.SLFinanceCharge)
                                Case 146
                                    If Not IsNothing(cust.CustomerCreditInfo.TraderCreditMemoNote) Then
                                        val = cust.CustomerCreditInfo.TraderCreditMemoNote.Note
                                    End If
                                Case 148 'statement
                                    val = acc.curDB.lookup.docLayout.getCustomerLayoutDoc(cust, Sage200lookup.SageLine200DocumentLayout.SageLine200docType.statement)

                                Case 149 'sales inv
                                    val = acc.curDB.lookup.docLayout.getCustomerLayoutDoc(cust, Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SIN)


                                Case 150 'credmemo
                                    val = acc.curDB.lookup.docLayout.getCustomerLayoutDoc(cust, Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SLCredit)

                                Case 156
                                    'PriceBand
                                    val = acc.curDB.priceBook.lookup.priceBands.GetNameByID(cust.CustomerAccount.PriceBandID)

                                Case 157
                                    val = acc.curDB.priceBook.lookup.groupDiscount.GetNameByID(cust.CustomerAccount.CustomerDiscountGroupDbKey)

                                Case 158
                                    'ordVal
                                    val = acc.curDB.priceBook.lookup.orderValueDiscounts.GetNameByID(cust.CustomerAccount.OrderValueDiscountDbKey)

                                    'Other address stuff
                                Case 160
                                    'DU offce type
                                    val = cust.OfficeType
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 161
                                    'BranchLink
                                    val = acc.curDB.customer.GetCodeAndNameByID(cust.AssociatedHeadOfficeAccount)

                                Case 164
                                    val = cust.SourceAreaType
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 178
                                    val = acc.curDB.lookup.countryCode.GetCodeAndNameByID(rec.SYSCountryCodeDbKey, False)

                                Case 179
                                    ' True when the trading account status is Hold, written as
                                    ' "True" or "False".
                                    val = cust.TradingAccount.AccountStatus = Sage.Accounting.EnumAccountStatus.AccountStatusHold

                                Case 200
                                    val = cust.SLCustomerAccount

                                Case 310
                                    val = cust.MainTelephoneCountryCode
                                Case 320
                                    val = cust.MainTelephoneAreaCode
                                Case 330
                                    val = cust.MainTelephoneSubscriberNumber
                                Case 340
                                    val = cust.MainFaxCountryCode
                                Case 350
                                    val = cust.MainFaxAreaCode
                                Case 360
                                    val = cust.MainFaxSubscriberNumber
                                Case 370
                                    val = cust.MainWebSite

                                Case Else
                                    ' Remaining tags are handled by range: 16 to 23 come from the
                                    ' address helper and 25 to 94 from the contact helper. Tag 24,
                                    ' and any other unlisted tag, stays empty.
                                    If importTag.TagID > 15 And importTag.TagID < 24 Then
                                        val = address.GetTagValueCust(cust, cust.SLCustomerAccount, importTag.TagID)
                                    End If
                                    If importTag.TagID > 24 And importTag.TagID < 95 Then
                                        val = contact.GetTagValue(SageLine200CustSuppContact.Sage200custSuppContType.Customer, cust.SLCustomerAccount, importTag.TagID)
                                    End If

                            End Select

                            'SUPPLIER MANUAL
                        Case zSage200importType.Sage200supp
                            Dim supp As Sage.Accounting.PurchaseLedger.Supplier = rec
                            Select Case importTag.TagID
                                Case 11
                                    val = acc.curDB.currency.GetCodeByID(CLng(rec.syscurrencyid))

                                    'CREDIT LIMIT
                                Case 12
                                    val = supp.TradingAccount.CreditLimit

                                Case 97 'DefaultTaxCode
                                    Dim code As Long = rec.DefaultTaxCode.code
                                    val = code & ", " & acc.curDB.vat.GetName(code)

                                Case 103
                                    WriteNominalCCDep(rec.DefaultNominalAccountNumber & "/" & rec.DefaultNominalCostCentre & "/" & rec.DefaultNominalDepartment, kvp.Value, 104, 105)
                                    WriteTag = False
                                Case 104, 105

                                    WriteTag = False

                                    'ENUM
                                Case 128
                                    'TtransactionAccountType
                                    val = supp.TradingAccount.TradingAccountType
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 132
                                    'PaymentTermsBasisType
                                    val = supp.PaymentTermsBasis
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 133
                                    ' The payment group is looked up by code rather than by ID,
                                    ' and an #INVALID result is blanked.
                                    val = acc.curDB.custsuppLookup.payGroup.GetCodeAndNameByCode(supp.SupplierPaymentGroup.PaymentGroup.Code)
                                    If val = "#INVALID" Then val = ""

                                Case 135
                                    val = acc.curDB.custsuppLookup.factorHouse.GetNameByID(supp.FactorHouse.PLFactorHouse)

                                    'CREDIT
                                Case 144 'Credit bureau
                                    val = acc.curDB.custsuppLookup.bureau.GetNameByID(supp.SupplierCreditInfo.SYSCreditBureauDbKey)
                                Case 145
                                    val = acc.curDB.custsuppLookup.creditPositions.GetNameByID(supp.SupplierCreditInfo.SYSCreditPositionDbKey)
                                Case 147
                                    If Not IsNothing(supp.SupplierCreditInfo.TraderCreditMemoNote) Then
                                        val = supp.SupplierCreditInfo.TraderCreditMemoNote.Note
                                    End If

                                    'BANK
                                Case 149
                                    ' Tags 149 to 159, except 153, copy the supplier's primary
                                    ' bank details unchanged.
                                    val = supp.PrimaryBank.BankSortCode
                                Case 150
                                    val = supp.PrimaryBank.BankAccountReference
                                Case 151
                                    val = supp.PrimaryBank.BankAccountName
                                Case 152
                                    val = supp.PrimaryBank.PaymentReference
                                Case 154
                                    val = supp.PrimaryBank.IBANNumber
                                Case 155
                                    val = supp.PrimaryBank.BICNumber
                                Case 156
                                    val = supp.PrimaryBank.RollNumber
                                Case 157
                                    val = supp.PrimaryBank.BACSReference
                                Case 158
                                    val = supp.PrimaryBank.AdditionalReference
                                Case 159
                                    val = supp.PrimaryBank.NonUKSortCode

                                Case 178
                                    val = acc.curDB.lookup.countryCode.GetCodeAndNameByID(rec.SYSCountryCodeDbKey, False)
                                    ' Any result that contains #INVALID, in any letter case, is
                                    ' blanked.
                                    If InStr(val, "#INVALID", CompareMethod.Text) > 0 Then val = ""

                                Case 179
                                    val = supp.TradingAccount.AccountStatus = Sage.Accounting.EnumAccountStatus.AccountStatusHold

                                Case 200
                                    val = supp.PLSupplierAccount

                                Case 310
                                    val = supp.MainTelephoneCountryCode
                                Case 320
                                    val = supp.MainTelephoneAreaCode
                                Case 330
                                    val = supp.MainTelephoneSubscriberNumber
                                Case 340
                                    val = supp.MainFaxCountryCode
                                Case 350
                                    val = supp.MainFaxAreaCode
                                Case 360
                                    val = supp.MainFaxSubscriberNumber
                                Case 370
                                    val = supp.MainWebSite

                                Case Else
                                    ' Same ranges as for customers: 16 to 23 come from the address
                                    ' helper and 25 to 94 from the contact helper, keyed by the
                                    ' supplier account.
                                    If importTag.TagID > 15 And importTag.TagID < 24 Then
                                        val = address.GetTagValueSupp(supp, supp.PLSupplierAccount, importTag.TagID)
                                    End If
                                    If importTag.TagID > 24 And importTag.TagID < 95 Then
                                        val = contact.GetTagValue(SageLine200CustSuppContact.Sage200custSuppContType.Supplier, supp.PLSupplierAccount, importTag.TagID)
                                    End If

                            End Select

                            'ASSETS
                        Case zSage200importType.Sage200asset
                            Select Case importTag.TagID
                                Case 12, 13
                                    val = rec.Fields(importTag.SQLName).Value()
                                    ' When the field's text is exactly "00:00:00", the cell is
                                    ' left blank.
                                    If val = "00:00:00" Then val = ""
                                Case 14
                                    ' For an Integer-based enum, GetHashCode gives its underlying
                                    ' number, which then goes through the code-description step.
                                    val = rec.DepreciationType.GetHashCode
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)
                                Case 15

                                Case 16
                                    ' Two nominal codes, each with its own cost centre and
                                    ' department tags: tag 16 writes tags 17 and 18, and tag 19
                                    ' writes tags 20 and 21.
                                    WriteNominalCCDep(rec.BSFormattedDepreciationNominalCode, kvp.Value, 17, 18)
                                    WriteTag = False
                                Case 17, 18
                                    WriteTag = False
                                Case 19
                                    WriteNominalCCDep(rec.PLFormattedDepreciationNominalCode, kvp.Value, 20, 21)
                                    WriteTag = False
                                Case 20, 21
                                    WriteTag = False
                            End Select

                            'CUSTOMER CONTACT
                        Case zSage200importType.Sage200custCont
                            Dim cust As Sage.Accounting.SalesLedger.Customer = rec
                            Select Case importTag.TagID
                                Case 16
                                    ' The contact helper writes this customer's contact lines
                                    ' itself. Exit For ends the tag loop, and the row is then
                                    ' finished by ExtractEndRow as usual.
                                    contact.ExtractLines(cust.Reference & ", " & cust.Name, SageLine200CustSuppContact.Sage200custSuppContType.Customer, cust.SLCustomerAccount, importTag.TagID)
                                    Exit For
                            End Select

                        Case zSage200importType.Sage200custDel
                            Dim cust As Sage.Accounting.SalesLedger.Customer = rec
                            Select Case importTag.TagID
                                Case 8
                                    ' The helper writes the delivery-address lines. Marking the
                                    ' record as filtered skips ExtractEndRow and the count in c,
                                    ' but LastExtractRowWasFiltered stays False, so ExtractEnd
                                    ' deletes nothing.
                                    custDel.ExtractLines(cust.Reference & ", " & cust.Name, cust, importTag.TagID)
                                    filteredOutRec = True
                                    Exit For
                            End Select

                        Case zSage200importType.Sage200suppCont
                            Dim supp As Sage.Accounting.PurchaseLedger.Supplier = rec
                            Select Case importTag.TagID
                                Case 16
                                    contact.ExtractLines(supp.Reference & ", " & supp.Name, SageLine200CustSuppContact.Sage200custSuppContType.Supplier, supp.PLSupplierAccount, importTag.TagID)
                                    Exit For
                            End Select

                            'STOCK ITEM
                        Case zSage200importType.Sage200stkPrdGrp
                            ' Reset for each tag. The unit helper can set it for tags 42, 43 and
                            ' 1000 to 9999.
                            ReadWBthisField = False
                            Select Case importTag.TagID
                                Case 23
                                    ' Each of the four nominal types writes its own cost centre
                                    ' and department pair: 23 uses 28 and 33, 24 uses 29 and 34,
                                    ' 25 uses 30 and 35, and 26 uses 31 and 36.
                                    WriteNominalCCDep(Me.StockNominalSpec.GetNominalSpecForStockGroup(SLreference, rec.NominalCodes, SageLine200StkNominalSpec.NominalSpecType.Stock), kvp.Value, 28, 33)
                                    WriteTag = False
                                Case 24
                                    WriteNominalCCDep(Me.StockNominalSpec.GetNominalSpecForStockGroup(SLreference, rec.NominalCodes, SageLine200StkNominalSpec.NominalSpecType.Revenue), kvp.Value, 29, 34)
                                    WriteTag = False
                                Case 25
                                    WriteNominalCCDep(Me.StockNominalSpec.GetNominalSpecForStockGroup(SLreference, rec.NominalCodes, SageLine200StkNominalSpec.NominalSpecType.AccruedReceipts), kvp.Value, 30, 35)
                                    WriteTag = False
                                Case 26
                                    WriteNominalCCDep(Me.StockNominalSpec.GetNominalSpecForStockGroup(SLreference, rec.NominalCodes, SageLine200StkNominalSpec.NominalSpecType.Issues), kvp.Value, 31, 36)
                                    WriteTag = False
                                Case 28, 33
                                    WriteTag = False
                                Case 29, 34
                                    WriteTag = False
                                Case 30, 35
                                    WriteTag = False
                                Case 31, 36
                                    WriteTag = False
                                Case 42, 43
                                    val = Me.StockUnits.ExtractStkGroupTagGetValue(SLreference, rec, importTag.TagID, ReadWBthisField)

                                Case Else
                                    If importTag.TagID > 999 And importTag.TagID < 10000 Then
                                        val = Me.StockUnits.ExtractStkGroupTagGetValue(SLreference, rec, importTag.TagID, ReadWBthisField)
                                    End If

                            End Select

                            ' Returns False before ExtractEndRow, so the row is not finished, c is
                            ' not counted and the status counter does not move.
                            If ReadWBthisField = True Then
                                ExtractLine = False
                                Exit Function
                            End If


                        Case zSage200importType.Sage200stk
                            Dim stk As Sage.Accounting.Stock.StockItem = rec

                            Select Case importTag.TagID

                                Case 11
                                    'stockgroup
                                    val = acc.curDB.stock.lookup.stockGroup.GetCodeAndNameByID(stk.ProductGroupDbKey, False)
                                Case 12
                                    ' ConvertStringToDouble turns the enum into a number before
                                    ' the code-description step; tags 23, 27 and 83 follow the
                                    ' same pattern.
                                    val = ConvertStringToDouble(stk.ItemType)
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 14
                                    ' A status DbKey of 0 writes a blank, and any other key writes
                                    ' "True".
                                    If stk.StockItemStatusDbKey = 0 Then
                                        val = ""
                                    Else
                                        val = True
                                    End If

                                Case 15
                                    ' 1 January 1900 stands for no inactive date and is written as
                                    ' a blank.
                                    If stk.InactiveDate = DateSerial(1900, 1, 1) Then
                                        val = ""
                                    Else
                                        val = stk.InactiveDate
                                    End If

                                Case 17
                                    val = stk.StockUnitName

                                Case 18
                                    'tax code
                                    val = acc.curDB.vat.GetCodeAndNameByID(CLng(stk.TaxCodeDbKey))

                                Case 23
                                    'LabelPrintingOptionType
                                    val = ConvertStringToDouble(stk.LabelPrintingOptionType)
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 27
                                    val = ConvertStringToDouble(stk.CostingMethod)
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 34
                                    val = stk.BOMItemType
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 47
                                    WriteNominalCCDep(StockNominalSpec.GetNominalSpecForStockItem(SLreference, stk.NominalCodes, SageLine200StkNominalSpec.NominalSpecType.Stock), kvp.Value, 52, 57)
                                    WriteTag = False
                                Case 48
                                    WriteNominalCCDep(StockNominalSpec.GetNominalSpecForStockItem(SLreference, stk.NominalCodes, SageLine200StkNominalSpec.NominalSpecType.Revenue), kvp.Value, 53, 58)
                                    WriteTag = False
                                Case 49
                                    WriteNominalCCDep(StockNominalSpec.GetNominalSpecForStockItem(SLreference, stk.NominalCodes, SageLine200StkNominalSpec.NominalSpecType.AccruedReceipts), kvp.Value, 54, 59)
                                    WriteTag = False
                                Case 50
                                    WriteNominalCCDep(StockNominalSpec.GetNominalSpecForStockItem(SLreference, stk.NominalCodes, SageLine200StkNominalSpec.NominalSpecType.Issues), kvp.Value, 55, 60)
                                    WriteTag = False
                                Case 52, 57
                                    WriteTag = False
                                Case 53, 58
                                    WriteTag = False
                                Case 54, 59
                                    WriteTag = False
                                Case 55, 60
                                    WriteTag = False

                                ' Combines TraceableType with AllowDuplicateNumbers into one code:
                                ' 0 none, 1 serial, 2 serial allowing duplicates, 3 batch, 4 batch
                                ' allowing duplicates. For example, type 2 with duplicates allowed
                                ' gives "4,Batch Allow Dups". Any other type leaves val empty.
                                Case 74
                                    Select Case stk.TraceableType
                                        Case 0
                                            val = "0,None"
                                        Case 1
                                            If stk.AllowDuplicateNumbers Then
                                                val = "2,Serial Allow Dups"
                                            Else
                                                val = "1,Serial"
                                            End If
                                        Case 2
                                            If stk.AllowDuplicateNumbers Then
                                                val = "4,Batch Allow Dups"
                                            Else
                                                val = "3,Batch"
                                            End If
                                    End Select

                                Case 83
                                    val = ConvertStringToDouble(stk.ShelfLifeType)
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                                Case 99
                                    ' The lookup is called with True here. A result that starts
                                    ' with a comma has an empty code part and is blanked.
                                    val = acc.curDB.lookup.countryCode.GetCodeAndNameByID(stk.CountryOfOriginDbKey, True)
                                    If val <> "" Then
                                        If Left(val, 1) = "," Then val = ""
                                    End If

                                Case 107
                                    'product
                                    val = stk.Item

                                Case 115
                                    ' Items with a BOMItemType of 0 get no default manufacturing
                                    ' warehouse.
                                    If stk.BOMItemType <> 0 Then
                                        val = acc.curDB.manufacturing.bom.warehouse.getDefaultManufacturingWarehouse(stk.Code)
                                    Else
                                        val = ""
                                    End If

                                Case 116
                                    ' The built-type text is looked up only for bought components;
                                    ' other items get a blank.
                                    If stk.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.BoughtComponent Then
                                        val = acc.curDB.manufacturing.bom.getBoughtBuiltType(stk.Code)
                                    Else
                                        val = ""
                                    End If
                                Case Else
                                    ' Tags outside the named Cases go to a helper by range: 1001
                                    ' to 1499 BOM, 301 to 399 alternatives, 2001 to 6199
                                    ' suppliers, 6211 to 6999 selling prices, 8001 to 29999
                                    ' categories, and above 100000 locations. The ranges do not
                                    ' overlap, so at most one helper sets val.
                                    If importTag.TagID > 1000 And importTag.TagID < 1500 Then
                                        val = StkBomRec.ExtractGetTagValue(SLreference, importTag.TagID)
                                    End If

                                    If importTag.TagID > 6210 And importTag.TagID < 7000 Then
                                        val = StkSellingPrice.GetTagValue(SLreference, rec, importTag.TagID)
                                    End If

                                    If importTag.TagID > 300 And importTag.TagID < 400 Then
                                        Dim Error1 As Boolean = False, Error2 As Boolean = False
                                        val = StkAlternatives.GetTagValue(SLreference, rec, importTag.TagID, Error1, Error2, True)
                                        ' Error1 returns False. Error2 (no records found) returns
                                        ' True but still leaves at once, so the row is not
                                        ' finished, c is not counted and later tags are not
                                        ' written.
                                        If Error1 = True Then
                                            ExtractLine = False
                                            Exit Function
                                        End If
                                        If Error2 = True Then
                                            'No Records found
                                            ExtractLine = True
                                            Exit Function
                                        End If
                                    End If


                                    If importTag.TagID > 2000 And importTag.TagID < 6200 Then
                                        Dim Error1 As Boolean = False, Error2 As Boolean = False
                                        val = StkSuppliers.GetTagValue(SLreference, rec, kvp.Value, accLookup, Error1, Error2, True)
                                        If Error1 = True Then
                                            ExtractLine = False
                                            Exit Function
                                        End If
                                        If Error2 = True Then
                                            'No Records found
                                            ExtractLine = True
                                            Exit Function
                                        End If
                                    End If

                                    'Category tags
                                    If importTag.TagID > 8000 And importTag.TagID < 30000 Then
                                        Dim filteredOut As Boolean = False
                                        ' When a category filter rejects the item, the function
                                        ' returns False straight away and the row is left
                                        ' unfinished.
                                        val = acc.curDB.stock.lookup.searchCategory.GetTagValue(SLreference, rec, importTag.TagID, filteredOut)
                                        If filteredOut Then
                                            ExtractLine = False
                                            Exit Function
                                        End If
                                    End If

                                    ' Location tags are read only when multiple locations are in
                                    ' use, the same condition under which ExtractStart set up
                                    ' StkLocations.
                                    If acc.curDB.stock.defaults.UseMultipleLocations Then
                                        If importTag.TagID > 100000 Then
                                            Dim Error1 As Boolean = False
                                            val = StkLocations.GetTagValue(SLreference, rec, importTag.TagID, Error1)
                                            If Error1 = True Then
                                                ExtractLine = False
                                                Exit Function
                                            End If
                                        End If
                                    End If
                            End Select
                        Case zSage200importType.Sage200stkBin
                            'this is done by hand

                        Case zSage200importType.Sage200stkBinTake

                        Case zSage200importType.Sage200ordVal
                            Dim discRec As Sage.Accounting.PriceBook.OrderValueDiscount = rec
                            Select Case importTag.TagID
                                Case 5
                                    val = discRec.OrderValueDiscount
                                    ' Reading the key tag resets the discount helper's cache
                                    ' before this record's break tags are read.
                                    DiscountBreaks.ResetAllCache()
                                Case 12
                                    val = acc.curDB.currency.GetCodeByID(CLng(discRec.CurrencyDbKey))
                                Case Else
                                    If importTag.TagID > 980 And importTag.TagID < 3000 Then
                                        val = DiscountBreaks.OrderValueDiscount_GetTagValue(discRec, importTag.TagID)
                                    End If
                            End Select

                            'DISCOUNTS
                        Case zSage200importType.Sage200disc
                            Dim discRec As Sage.Accounting.PriceBook.CustomerDiscountGroup = rec
                            Select Case importTag.TagID
                                Case 5
                                    val = discRec.CustomerDiscountGroup
                            End Select

                        Case zSage200importType.Sage200discStk
                            Dim discRec As Sage.Accounting.PriceBook.StockItemDiscount = rec
                            Select Case importTag.TagID
                                Case 5
                                    val = discRec.StockItemDiscount
                                    DiscountBreaks.ResetAllCache()
                                    ' A colon is appended so the name always contains one. The
                                    ' part ExtractCode returns becomes the description, and t,
                                    ' after that call, has its colons removed to give the appended
                                    ' text.
                                    Dim t As String = discRec.Name & ":"
                                    DiscountBreaks.Extract_DsName = Globals.Tools.Text.ExtractCode(t, True, ":")
                                    DiscountBreaks.Extract_DsNameAppend = t.Replace(":", "")

                                Case 10
                                    val = DiscountBreaks.Extract_DsName
                                Case 21
                                    val = DiscountBreaks.Extract_DsNameAppend
                                Case 11
                                    val = discRec.DiscountType
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)
                                Case 12
                                    val = acc.curDB.currency.GetCodeByID(discRec.CurrencyDbKey)

                                Case 13
                                    val = acc.curDB.stock.GetCodeAndNameByID(discRec.StockItemDbKey)

                                Case 14
                                    val = acc.curDB.stock.lookup.UOM.GetNameByID(discRec.StockItemUnit.UnitDbKey)

                                Case 20
                                    'GROUP
                                    '***************************************************************************
                                    Dim groupCount As Long = 0
                                    ' Counting stops at two. One linked group writes that group's
                                    ' name, none writes a blank, and two or more write "#>1
                                    ' GROUP". For example, three linked groups end the loop at the
                                    ' second and give "#>1 GROUP".
                                    Dim lastDgkey As Long = 0

                                    'TO display the memo , we need to know if they are all the smae
                                    For Each disc As Sage.Accounting.PriceBook.CustStockItemDiscount In discRec.CustomerDiscountGroups
                                        lastDgkey = disc.CustomerDiscountGroupDbKey
                                        groupCount += 1
                                        If groupCount > 1 Then
                                            Exit For
                                        End If
                                    Next

                                    If groupCount = 1 Then
                                        val = acc.curDB.priceBook.lookup.groupDiscount.GetNameByID(lastDgkey)
                                    Else
                                        If groupCount = 0 Then
                                            val = ""
                                        Else
                                            val = "#>1 GROUP"
                                        End If
                                    End If
                                    '***************************************************************************

                                Case Else
                                    ' Tags 981 to 2999 are discount-break columns, read through
                                    ' the helper.
                                    If importTag.TagID > 980 And importTag.TagID < 3000 Then
                                        val = DiscountBreaks.StockItemDiscount_GetTagValue(rec, importTag.TagID)
                                    End If
                            End Select

                        Case zSage200importType.Sage200discGrp
                            Dim discRec As Sage.Accounting.PriceBook.ProductGroupDiscount = rec
                            Select Case importTag.TagID
                                Case 5
                                    val = discRec.ProductGroupDiscount
                                    DiscountBreaks.ResetAllCache()
                                    Dim t As String = discRec.Name & ":"
                                    DiscountBreaks.Extract_DsName = Globals.Tools.Text.ExtractCode(t, True, ":")
                                    DiscountBreaks.Extract_DsNameAppend = t.Replace(":", "")

                                Case 10 'DiscountDescription
                                    val = DiscountBreaks.Extract_DsName
                                Case 21
                                    val = DiscountBreaks.Extract_DsNameAppend
                                Case 13
                                    val = acc.curDB.stock.lookup.stockGroup.GetCodeAndNameByID(discRec.ProductGroupDbKey, False)

                                Case 20
                                    '***************************************************************************
                                    Dim groupCount As Long = 0
                                    ' Same single-group rule as for stock item discounts: one
                                    ' linked group gives its name, none gives a blank, more than
                                    ' one gives "#>1 GROUP".
                                    Dim lastDgkey As Long = 0

                                    'TO display the memo , we need to know if they are all the smae
                                    For Each disc As Sage.Accounting.PriceBook.CustProdGroupDiscount In discRec.CustomerDiscountGroups
                                        lastDgkey = disc.CustomerDiscountGroupDbKey
                                        groupCount += 1
                                        If groupCount > 1 Then
                                            Exit For
                                        End If
                                    Next

                                    If groupCount = 1 Then
                                        val = acc.curDB.priceBook.lookup.groupDiscount.GetNameByID(lastDgkey)
                                    Else
                                        If groupCount = 0 Then
                                            val = ""
                                        Else
                                            val = "#>1 GROUP"
                                        End If
                                    End If
                                    '***************************************************************************

                                Case Else
                                    If importTag.TagID > 980 And importTag.TagID < 3000 Then
                                        val = DiscountBreaks.ProductGroupDiscounts_getTagValue(discRec, importTag.TagID)
                                    End If

                            End Select


                        Case zSage200importType.Sage200discLink_stk
                            Dim discRec As Sage.Accounting.PriceBook.CustStockItemDiscount = rec
                            Select Case importTag.TagID
                                'This is not a DbKey. It is a running number, the only way to test uniquenss of CustStockItemDiscount
                                Case 5
                                    val = discRec.CustStockItemDiscount
                                Case 10
                                    val = acc.curDB.priceBook.lookup.groupDiscount.GetNameByID(discRec.CustomerDiscountGroupDbKey)
                                Case 11
                                    val = acc.curDB.priceBook.lookup.discStk.GetDiscountName(discRec.StockItemDiscountDbKey)
                                Case 14
                                    val = acc.curDB.priceBook.lookup.discStk.GetSummary(discRec.Discount.StockItemDiscount)
                            End Select


                        Case zSage200importType.Sage200discLink_grp
                            Dim discRec As Sage.Accounting.PriceBook.CustProdGroupDiscount = rec
                            Select Case importTag.TagID
                                Case 5
                                    val = discRec.CustProdGroupDiscount

                                Case 10
                                    val = acc.curDB.priceBook.lookup.groupDiscount.GetNameByID(discRec.CustomerDiscountGroupDbKey)
                                Case 12
                                    val = acc.curDB.priceBook.lookup.discGrp.GetDiscountName(discRec.Discount.ProductGroupDiscount)
                                Case 14
                                    val = acc.curDB.priceBook.lookup.discGrp.GetSummary(discRec.Discount.ProductGroupDiscount)
                            End Select


                        Case zSage200importType.Sage200manBOM
                            Dim bomRec As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord = rec
                            Select Case importTag.TagID
                                Case 11
                                    ' Stock code text built from the BOM reference and its
                                    ' version.
                                    val = acc.curDB.manufacturing.bom.bomCodeVersion.createTxtStkCode(bomRec.Reference, bomRec.BomVersion)
                                Case 24
                                    val = acc.curDB.manufacturing.bom.bomCodeVersion.getBOMversionString(bomRec)
                                Case 26
                                    If IsNothing(bomRec.BomReasonForHoldObject) Then
                                        val = ""
                                    Else
                                        ' A hold reason with no object, or with an empty code, is
                                        ' blank; otherwise it is written as "code, description".
                                        If bomRec.BomReasonForHoldObject.Code = "" Then
                                            val = ""
                                        Else
                                            val = bomRec.BomReasonForHoldObject.Code & ", " & bomRec.BomReasonForHoldObject.Description
                                        End If
                                    End If
                                Case 27
                                    ' The status is written as a letter and a word, and any other
                                    ' status gives "na".
                                    Select Case bomRec.BomVersionStatus
                                        Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.[New]
                                            val = "N,New"
                                        Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.Active
                                            val = "A,Active"
                                        Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.Obsolete
                                            val = "O,Obsolete"
                                        Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.Retired
                                            val = "R,Retired"
                                        Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.Hidden
                                            val = "H,Hidden"
                                        Case Else
                                            val = "na"
                                    End Select

                                Case 33
                                    ' Dates on or before 1 January 1901 are treated as unset and
                                    ' written as a blank.
                                    If bomRec.EffectiveFromDate > DateSerial(1901, 1, 1) Then
                                        val = bomRec.EffectiveFromDate
                                    Else
                                        val = ""
                                    End If

                                Case 34
                                    If bomRec.EffectiveToDate > DateSerial(1901, 1, 1) Then
                                        val = bomRec.EffectiveToDate
                                    Else
                                        val = ""
                                    End If

                            End Select

                        Case zSage200importType.Sage200manBOMitem

                        Case zSage200importType.Sage200manLabour
                            Dim cust As Sage.Manufacturing.BusinessObjects.Labour.LabourResource = rec

                            Select Case importTag.TagID
                                Case 11
                                    val = cust.LabourResourceGroup.GroupReference

                                Case 22
                                    val = cust.CostHeading.Name

                                Case 13
                                    ' Labour, machine and tool resources and their groups share
                                    ' one layout: tag 13 writes the nominal with tags 16 and 19,
                                    ' and tag 14 writes the overhead nominal with tags 17 and 20.
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.NominalAccount.NLNominalAccount), kvp.Value, 16, 19)
                                    WriteTag = False
                                Case 14
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.OverheadNominalAccount.NLNominalAccount), kvp.Value, 17, 20)
                                    WriteTag = False
                            End Select

                        Case zSage200importType.Sage200manMachine
                            Dim cust As Sage.Manufacturing.BusinessObjects.Machines.MachineResource = rec
                            Select Case importTag.TagID
                                Case 11
                                    val = cust.MachineResourceGroup.GroupReference

                                Case 22
                                    val = cust.CostHeading.Name

                                Case 13
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.NominalAccount.NLNominalAccount), kvp.Value, 16, 19)
                                    WriteTag = False
                                Case 14
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.OverheadNominalAccount.NLNominalAccount), kvp.Value, 17, 20)
                                    WriteTag = False

                                Case 36
                                    val = cust.ServiceIntervalFrequency
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)
                                Case 38
                                    val = cust.CalibrationIntervalFrequency
                                    accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)

                            End Select

                        Case zSage200importType.Sage200manTool
                            Dim cust As Sage.Manufacturing.BusinessObjects.Tools.ToolResource = rec
                            Select Case importTag.TagID
                                Case 11
                                    val = cust.ToolResourceGroup.GroupReference

                                Case 22
                                    val = cust.CostHeading.Name

                                Case 13
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.NominalAccount.NLNominalAccount), kvp.Value, 16, 19)
                                    WriteTag = False
                                Case 14
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.OverheadNominalAccount.NLNominalAccount), kvp.Value, 17, 20)
                                    WriteTag = False
                            End Select

                        Case zSage200importType.Sage200manOpReg

                        Case zSage200importType.Sage200manOpRegRes
                            Dim cust As Sage.Manufacturing.BusinessObjects.Operations.OperationResource = rec

                            Select Case importTag.TagID

                                Case 8
                                    val = cust.OperationResourceID

                                Case 9
                                    ' Comes from the caller's parentRef argument, and is empty
                                    ' when none is passed.
                                    val = parentRef
                                Case 10
                                    'HeaderValues
                                Case 11
                                    ' Phases and resource types are written as "number,word"
                                    ' pairs, with "na" for any other value.
                                    Select Case cust.OperationPhase
                                        Case Sage.Manufacturing.BusinessObjects.OperationPhase.Setup
                                            val = "0,Setup"
                                        Case Sage.Manufacturing.BusinessObjects.OperationPhase.Runtime
                                            val = "1,Runtime"
                                        Case Sage.Manufacturing.BusinessObjects.OperationPhase.Teardown
                                            val = "2,Teardown"
                                        Case Else
                                            val = "na"
                                    End Select
                                Case 12
                                    Select Case cust.ResourceType
                                        Case Sage.Manufacturing.BusinessObjects.OperationResourceType.Labour
                                            val = "0,Labour"
                                        Case Sage.Manufacturing.BusinessObjects.OperationResourceType.LabourGroup
                                            val = "1,Labour Group"
                                        Case Sage.Manufacturing.BusinessObjects.OperationResourceType.Machine
                                            val = "2,Machine"
                                        Case Sage.Manufacturing.BusinessObjects.OperationResourceType.MachineGroup
                                            val = "3,Machine Group"
                                        Case Sage.Manufacturing.BusinessObjects.OperationResourceType.Tool
                                            val = "4,Tool"
                                        Case Sage.Manufacturing.BusinessObjects.OperationResourceType.ToolGroup
                                            val = "5,Tool Group"
                                        Case Else
                                            val = "na"
                                    End Select
                            End Select

                        Case zSage200importType.Sage200TransReceipt

                        Case zSage200importType.Sage200manLabourGrp
                            Dim cust As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroup = rec

                            Select Case importTag.TagID

                                Case 13
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.NominalAccount.NLNominalAccount), kvp.Value, 16, 19)
                                    WriteTag = False
                                Case 14
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.OverheadNominalAccount.NLNominalAccount), kvp.Value, 17, 20)
                                    WriteTag = False
                                Case 22
                                    val = cust.CostHeading.Name
                            End Select

                        Case zSage200importType.Sage200manMachineGrp
                            Dim cust As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroup = rec
                            Select Case importTag.TagID
                                Case 13
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.NominalAccount.NLNominalAccount), kvp.Value, 16, 19)
                                    WriteTag = False
                                Case 14
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.OverheadNominalAccount.NLNominalAccount), kvp.Value, 17, 20)
                                    WriteTag = False
                                Case 22
                                    val = cust.CostHeading.Name
                            End Select

                        Case zSage200importType.Sage200manToolGrp
                            Dim cust As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroup = rec
                            Select Case importTag.TagID

                                Case 13
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.NominalAccount.NLNominalAccount), kvp.Value, 16, 19)
                                    WriteTag = False
                                Case 14
                                    WriteNominalCCDep(acc.curDB.gl.GetCodeByID(cust.OverheadNominalAccount.NLNominalAccount), kvp.Value, 17, 20)
                                    WriteTag = False
                                Case 22
                                    val = cust.CostHeading.Name
                            End Select

                        Case zSage200importType.Sage200proj
                        Case zSage200importType.Sage200projGroup
                            Dim pg = CType(rec, Sage.Accounting.ProjectCosting.PCCostGroup)
                            Select Case importTag.TagID
                                Case 11
                                    val = acc.curDB.jobCosting.projectGroupLevel.GetNameByID(pg.PCGroupingLevelID)
                                Case 23
                                    ' Tag 23 writes the code with a leading dot, and tag 24 writes
                                    ' the bare code.
                                    val = "." & pg.Code
                                Case 24
                                    val = pg.Code

                            End Select


                        Case zSage200importType.Sage200projItem
                            Dim pg = CType(rec, Sage.Accounting.ProjectCosting.PCCostItem)
                            Select Case importTag.TagID
                                Case 12
                                    val = acc.curDB.jobCosting.costItemType.GetNameByID(pg.PCCostItemTypeID)
                                    'CostPCUnitOfMeasureID
                                Case 28
                                    val = acc.curDB.jobCosting.projectUOM.GetNameByID(pg.CostPCUnitOfMeasureID)

                                    'TimesheetPricingRuleID
                                Case 31
                                    val = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetNameByID(pg.TimesheetPricingRuleID)

                                    'StockIssuesPricingRuleID
                                Case 32
                                    val = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetNameByID(pg.StockIssuesPricingRuleID)

                                    'OtherCostsPricingRuleID
                                Case 33
                                    val = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetNameByID(pg.OtherCostsPricingRuleID)

                                Case 40

                                    ' Project cost item nominals: tag 40 with tags 44 and 48, tag
                                    ' 41 with 45 and 49, and tag 42 with 46 and 50.
                                    WriteNominalCCDep(pg.DefaultExpenseNominalCode.ToString, kvp.Value, 44, 48)
                                    WriteTag = False
                                Case 41

                                    WriteNominalCCDep(pg.DefaultRevenueNominalCode.ToString, kvp.Value, 45, 49)
                                    WriteTag = False

                                Case 42

                                    WriteNominalCCDep(pg.DefaultWIPNominalCode.ToString, kvp.Value, 46, 50)
                                    WriteTag = False
                            End Select

                        Case zSage200importType.Sage200projRes

                        Case zSage200importType.Sage200projTime

                        Case zSage200importType.Sage200projExp

                        Case zSage200importType.Sage200projExpItem
                            Dim expItem As Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem = rec
                            Select Case importTag.TagID

                                '2. Category
                                Case 9
                                    val = acc.curDB.jobCosting.expense.expenseCat.GetCodeByID(expItem.ParentCategoryID)

                                Case 12

                                    ' The expense item's nominal is written with tags 15 and 16 as
                                    ' its cost centre and department.
                                    WriteNominalCCDep(expItem.NominalAccountNumber.ToString, kvp.Value, 15, 16)
                                    WriteTag = False


                                Case 13
                                    val = expItem.TaxCode.Code & ", " & expItem.TaxCode.Name
                                Case 14
                                    val = expItem.IsUnitBased

                            End Select

                    End Select
                Else
                    ' The breadcrumb carries a ready-made message naming the tag. It is set before
                    ' the field is read, so if the read fails, the last position holds this text.
                    setLastPos(vbCrLf & "Tag '" & importTag.PostransName & "' has an invalid Sage 200 object name (Set to '" & importTag.SQLName & "')" & vbCrLf & vbCrLf & "Please remove tag '" & importTag.PostransName & "' from template", "")
                    val = rec.Fields(importTag.SQLName).Value()

                    If runningOnDevMachine Then
                        If importTag.STOPcode Then Stop
                    End If

                    If importTag.TagContainsArrowInSheet Then
                        'Inner join
                        If importTag.ConID > 0 Then
                            ' For tags linked to a lookup, integer fields are first converted to a
                            ' number and then passed to the code-description step. Other data
                            ' types go to that step as they were read.
                            If importTag.DataTypeID = dataType.tInteger Then
                                Dim fieldsval As String = rec.Fields(importTag.SQLName).Value()
                                val = ConvertStringToDouble(fieldsval)
                            End If
                            accLookup.GetCodeDescriptionIfNeedBe(val, kvp.Value)
                        End If
                    End If


                End If


                ' The filter check comes before writing, so a rejected value is never written.
                If WriteTag Then
                    If NoFilter = False Then
                        If Globals.templateStructure.filterDefinitions.filterList.ContainsKey(importTag.TagID) Then
                            ' The first rejecting filter ends the tag loop. Tags after it stay
                            ' unwritten, the row is marked as filtered, and ExtractEndRow is
                            ' skipped below.
                            If Globals.templateStructure.filterDefinitions.filterList(importTag.TagID).ApplyFilterToField(val) = False Then
                                filteredOutRec = True
                                Globals.templateStructure.filterDefinitions.LastExtractRowWasFiltered = True
                                Exit For
                            End If
                        End If
                    End If

                    Globals.templateStructure.RowExtractTagSet(kvp.Value, val, True, 0)
                End If
            End If
        Next

        ' Checked on the raw key after all tags are done. A key such as " AB1" raises the message
        ' once for each such record, but the record is not skipped because of it.
        If Left(SLreference, 1) = " " Or Right(SLreference, 1) = " " Then
            Dim errTxt As String = "ERROR: Primary key " & Field_PrimaryKey & " has a value of '" & SLreference & "' with a leading/trailing SPACE in it." & vbCrLf & vbCrLf & "PostTrans removes these spaces on import. If you edit the record you will get an error, or a duplicate record of '" & Trim(SLreference) & "'.   Best to delete row from spreadsheet before importing, or correct " & Field_PrimaryKey & "."
            'removed trim, because we still need to know we have a space

            MsgBox(errTxt, vbInformation, ApplicationName)
        End If


        ' Only kept records finish the row and are counted in c.
        If filteredOutRec = False Then
            ExtractEndRow()
            c = c + 1
        End If

        'screen update
        If frmStatusCount = windowManager.frmStatusUpdateEvery Then
            ' Stop is checked only when the counter reaches frmStatusUpdateEvery, and the function
            ' then returns False.
            If windowManager.frmStatusIsStop Then ExtractLine = False
            frmStatusCount = 0
        Else
            frmStatusCount += 1
        End If
    End Function

    ''' <summary>
    ''' Writes a combined nominal string to its tag. When both the cost-centre and department tags
    ''' are on the sheet, it splits the string into three parts for the three tags. Slashes are
    ''' normalised first, so "4000/100/200" and "4000 / 100 / 200" both become "4000 / 100 / 200 / "
    ''' before splitting. Without both columns, the whole string goes to the nominal tag with any
    ''' "//" removed.
    ''' </summary>
    Sub WriteNominalCCDep(Nominal As String, NominalTag As zTag, CCTagID As Long, DepTagID As Long)
        Dim Ref1, CostCentre, Department, spare As String
        Ref1 = ""
        CostCentre = ""
        Department = ""
        spare = ""

        Dim CCtag As zTag = templateStructure.tagDefinitions.GetTagByID(CCTagID)
        Dim DepTag As zTag = templateStructure.tagDefinitions.GetTagByID(DepTagID)

        ' Splitting happens only when both extra tags have a column; one of them alone is not
        ' enough.
        If CCtag.ExcelColumnNo > 0 And DepTag.ExcelColumnNo > 0 Then
            ' The first Replace collapses spaced separators and the second spaces every separator
            ' again, so mixed input ends up uniform. The trailing " / " gives the last part a
            ' separator too.
            Ref1 = Nominal.Replace(" / ", "/").Replace("/", " / ") & " / "
            ' Note how the names map to tags: CostCentre is written to the nominal tag, Department
            ' to the cost-centre tag, and spare to the department tag.
            CostCentre = Globals.Tools.Text.ExtractCode(Ref1, True, " / ")
            Department = Globals.Tools.Text.ExtractCode(Ref1, True, " / ")
            spare = Globals.Tools.Text.ExtractCode(Ref1, True, " / ")

            ' With no cost centre or department, the name is looked up for the bare code;
            ' otherwise it is looked up for the whole original string. For example, "4000" looks
            ' up "4000", while "4000/100/200" looks up "4000/100/200".
            If Department = "" And spare = "" Then
                CostCentre = CostCentre & ", " & acc.curDB.gl.GetName(CostCentre, "", "")
            Else
                CostCentre = CostCentre & ", " & acc.curDB.gl.GetName(Nominal, "", "")
            End If

            ' The nominal tag gets "code, name". The other two parts go through the
            ' code-description step for their own tags before they are written.
            templateStructure.RowExtractTagSet(NominalTag, CostCentre, True, 0)
            accLookup.GetCodeDescriptionIfNeedBe(Department, CCtag)
            templateStructure.RowExtractTagSet(CCtag, Department, True, 0)
            accLookup.GetCodeDescriptionIfNeedBe(spare, DepTag)
            templateStructure.RowExtractTagSet(DepTag, spare, True, 0)
        Else
            ' Without the split, empty trailing parts vanish: "4000//" becomes "4000", while
            ' "4000/100/200" is left as it is.
            Ref1 = Nominal.Replace("//", "")
            accLookup.GetCodeDescriptionIfNeedBe(Ref1, NominalTag)
            templateStructure.RowExtractTagSet(NominalTag, Ref1, True, 0)
        End If
    End Sub

    ''' <summary>
    ''' Writes one stock line of a transaction extract, and returns False only when the user stops
    ''' from the status window. With InpGroupByCategory it also puts a sort key in tag 1 and tracks
    ''' categories in categoryList for EndTransactionExtractProcess. With category filtering, items
    ''' outside the listed categories are not written, but the function still returns True. Written
    ''' lines are filled by updateSalesLine, and RowCurrent is then moved on directly rather than
    ''' through ExtractEndRow.
    ''' </summary>
    Function ExtractLineTrans(StkRec As Sage.Accounting.Stock.StockItem, ImportTransHeader As Sage200ImportTransHeader, Lookupclass As SageLine200Lookup, SW_dontUpdateTLUnitPrice As Boolean) As Boolean

        If frmStatusCount = 0 Then windowManager.frmStatusUpdate("", "Reading:   " & c & " " & StkRec.Code & ", " & StkRec.Name)
        ExtractLineTrans = False

        Dim WriteRecord As Boolean = False

        'Category list filters
        If stockCriteria.InpGroupByCategory Then
            ' The category map key is the item's product group DbKey value.
            Dim StockCategoryListKey As Long = StkRec.ProductGroupDbKey
            If stockCriteria.doFilterSortCategory Then
                'Filtering ON for category

                'Load category list on first stock line
                If categoryList.Count = 0 Then
                    ' The list is built on the first stock line, while categoryList is still
                    ' empty. If none of the listed codes is found, the map stays empty and the
                    ' build is repeated for every line.
                    Dim sepat() As String = {","}
                    ' Codes are split on commas and empty entries are dropped; for example "A, B,,
                    ' A, Z" gives "A", " B", " A" and " Z", which are trimmed before the lookup.
                    Dim CategoryListArray() As String = stockCriteria.InpCategories.Split(sepat, StringSplitOptions.RemoveEmptyEntries)

                    Dim order As Long = 0
                    For Each line As String In CategoryListArray
                        ' A code that is not found returns Nothing and is skipped without taking
                        ' an order number. So with "A, B, A, Z" where Z is unknown, A gets order 0
                        ' and B gets order 1.
                        Dim SC As Sage.Accounting.Stock.ProductGroup = acc.curDB.stock.lookup.stockGroup.getObjByCode((Trim(line)))
                        If Not IsNothing(SC) AndAlso Not categoryList.ContainsKey(SC.ProductGroup) Then
                            Dim newRec As New categoryListRec
                            If stockCriteria.InpCatIncludeCode Then
                                newRec.Desc = SC.Code & ", " & SC.Description
                            Else
                                newRec.Desc = SC.Code
                            End If
                            newRec.Order = order
                            ' A code listed twice is skipped above, as its ProductGroup key is
                            ' already in the Dictionary.
                            categoryList.Add(SC.ProductGroup, newRec)
                            order += 1
                        End If
                    Next
                End If

                ' Items whose group is not listed are not written, and they leave ContainsStock
                ' untouched.
                If categoryList.ContainsKey(StockCategoryListKey) Then
                    Dim sortOrder As Long = 0

                    'We wish to keep this category, add to collection
                    With categoryList(StockCategoryListKey)
                        sortOrder = .Order
                        .ContainsStock = True
                    End With

                    ' Sort key: the three-digit order, then the item code padded by padstringL to
                    ' 30, then "B", which sets item rows apart from the category's own header row
                    ' keyed with "A". For example, order 2 gives a key starting "002".
                    Dim header As String = Format(sortOrder, "000") & Globals.Tools.Text.padstringL(StkRec.Code, 30, " ")
                    templateStructure.RowExtractTagSet(1, header & "B", True)
                    WriteRecord = True
                Else
                    WriteRecord = False
                End If

            Else
                'Filtering OFF, add everything
                If categoryList.ContainsKey(StockCategoryListKey) = False Then
                    ' Unfiltered mode: each new group is added when first seen, with its "code,
                    ' name" text. Every item gets the code part plus "B" as its key, so all items
                    ' of a group share the same key.
                    Dim catString As String = acc.curDB.stock.lookup.stockGroup.GetCodeAndNameByID(StockCategoryListKey, False)
                    Dim newRec As New categoryListRec
                    newRec.Desc = catString
                    categoryList.Add(StockCategoryListKey, newRec)

                    'Write code bit
                    Dim code As String = Globals.Tools.Text.ExtractCode(catString, False, ",") & "B"

                    templateStructure.RowExtractTagSet(1, code, True)
                Else
                    ' Later items of a known group reuse the stored text instead of looking it up
                    ' again.
                    Dim var As String = Globals.Tools.Text.ExtractCode(categoryList(StockCategoryListKey).Desc, False, ",") & "B"
                    templateStructure.RowExtractTagSet(1, var, True)
                End If

                WriteRecord = True
            End If
        Else
            ' Without grouping, every item is written and tag 1 gets no key.
            WriteRecord = True
        End If

        If WriteRecord Then
            WrittenCount += 1

            ' Stores StkRec as the current stock record before updateSalesLine runs.
            acc.curDB.stock.rec = StkRec

            ' The second argument is the inverse of InpTLUnitPrice.
            Lookupclass.updateSalesLine(ImportTransHeader, Not stockCriteria.InpTLUnitPrice, "")

            ' ROW BREAKS
            Globals.templateStructure.RowExtractTagSet(2, "", True)

            ' The item code is written to tag 6 after the line has been filled.
            Globals.templateStructure.RowExtractTagSet(6, StkRec.Code, True)
            'Need to set row cur, as other import methods set the current insert as needed.
            Globals.excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, 1)
            ' The row is advanced directly, because this path does not call ExtractEndRow.
            Globals.templateStructure.RowCurrent = Globals.templateStructure.RowCurrent + 1
            If frmStatusCount = windowManager.frmStatusUpdateEvery Then
                If windowManager.frmStatusIsStop Then Return False
                frmStatusCount = 0
            Else
                frmStatusCount += 1
            End If
        End If

        ' Also returns True for items that were skipped, so the caller moves on to the next item.
        Return True
    End Function

    ''' <summary>
    ''' After a grouped stock transaction extract, adds one header row per category below the
    ''' written lines and sorts the data block on the column 1 keys. It then bolds the first row of
    ''' each block, optionally groups the rest of each block, clears the key column and collapses
    ''' the groups. When grouping is off, it only empties categoryList.
    ''' </summary>
    Sub EndTransactionExtractProcess()
        If stockCriteria.InpGroupByCategory Then

            ' Column 1 holds the sort keys written through tag 1.
            Dim MnuCategoryKeyColumn As Long = 1
            'WRITE STOCK CATEGORY IF FILTER == false , then get category of stock code, and add to previous category. else, do nothing
            If stockCriteria.doFilterSortCategory Then
                'remove all unused

                For Each kvp As KeyValuePair(Of Long, categoryListRec) In categoryList

                    Dim x As categoryListRec = kvp.Value
                    ' With filtering, only categories that received stock get a header row.
                    If x.ContainsStock Then
                        Dim Desc As String = x.Desc
                        Dim catCode As String = Globals.Tools.Text.ExtractCode(Desc, False, ",")

                        Dim sortOrder As Long = x.Order

                        Globals.excelHelper.ActiveSheetRowClearContents(Globals.templateStructure.RowCurrent, 0, True)
                        ' The header key uses the category code, with "A" where the items have
                        ' "B".
                        Dim header As String = Format(sortOrder, "000") & Globals.Tools.Text.padstringL(catCode, 30, " ")
                        Globals.templateStructure.RowExtractTagSet(1, header & "A", True)
                        Globals.templateStructure.RowExtractTagSet(6, Desc, True)

                        Globals.templateStructure.RowCurrent = Globals.templateStructure.RowCurrent + 1
                    End If
                Next
            Else
                'Add all the tags to the start

                For Each kvp As KeyValuePair(Of Long, categoryListRec) In categoryList

                    Dim x As categoryListRec = kvp.Value
                    Dim Desc As String = x.Desc
                    ' Unfiltered keys are just the code plus a suffix, for example "CAT1A" for the
                    ' header and "CAT1B" for its items, so ascending order puts the header first.
                    Dim catCode As String = Globals.Tools.Text.ExtractCode(Desc, False, ",") & "A"

                    Globals.excelHelper.ActiveSheetRowClearContents(Globals.templateStructure.RowCurrent, 0, True)
                    Globals.templateStructure.RowExtractTagSet(1, catCode, True)
                    Globals.templateStructure.RowExtractTagSet(6, Desc, True)

                    Globals.templateStructure.RowCurrent = Globals.templateStructure.RowCurrent + 1
                Next
            End If


            ' The sort runs from the first data row to RowCurrent across every tag column, in
            ' ascending order on column 1.
            Globals.excelHelper.ActiveSheetSortRange("A" & Globals.templateStructure.PostTrans_DataStartRow & ":" & Globals.excelHelper.FuncGetColumnLetterFromNumber(Globals.templateStructure.LastTagColum) & Globals.templateStructure.RowCurrent, Globals.excelHelper.FuncGetColumnLetterFromNumber(MnuCategoryKeyColumn) & Globals.templateStructure.PostTrans_DataStartRow, zExcel.xlSortOrder.xlAscending, "", zExcel.xlSortOrder.xlAscending, "", zExcel.xlSortOrder.xlAscending)

            ' Bold is cleared over the whole block before the loop below sets it again on the
            ' first row of each block.
            Globals.excelHelper.ActiveSheetRowBold(Globals.templateStructure.PostTrans_DataStartRow, False, Globals.templateStructure.RowCurrent)

            'Do the grouping
            Dim lastCat As String = ""
            ' lastrow is the first row of the block being read, and lastCat is that block's key.
            Dim lastrow As Long = 0
            Dim rowcur As Long
            For rowcur = Globals.templateStructure.PostTrans_DataStartRow To Globals.templateStructure.RowCurrent
                ' Rows are compared on the first seven characters of the key in column 1, or,
                ' without category filtering, on the key less its A/B suffix. A change ends the
                ' current block, whose first row is made bold.
                Dim key As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(rowcur, MnuCategoryKeyColumn)
                Dim cat As String = Left(key, 7)
                ' Unfiltered keys drop their final character, the A or B, so "CAT1A" and "CAT1B"
                ' both give "CAT1".
                If Not stockCriteria.doFilterSortCategory And key <> "" Then cat = Left(key, Len(key) - 1)

                ' The first row read opens the first block.
                If lastCat = "" Then
                    lastrow = rowcur
                    lastCat = cat
                End If

                ' A change of key closes the block above it. Its first row is bolded and, with
                ' InpRollUp, rows lastrow+1 to rowcur-1 are grouped. For example, when a block
                ' starts at row 10 and the key changes at row 14, row 10 is bolded and rows 11 to
                ' 13 are grouped. The loop runs one row past the last written row, where an empty
                ' key closes the final block.
                If lastCat <> cat Then
                    Globals.excelHelper.ActiveSheetRowBold(lastrow, True, 0)

                    If stockCriteria.InpRollUp Then
                        'If more than one record, set previous as bold, and group.
                        Globals.excelHelper.ActiveSheetRowGroup(lastrow + 1, rowcur - 1, True)
                    End If
                    lastrow = rowcur
                    lastCat = cat
                End If

            Next

            If lastrow <> lastrow Then
                Globals.excelHelper.ActiveSheetRowBold(lastrow, True, 0)

                If stockCriteria.InpRollUp Then
                    'If more than one record, set previous as bold, and group.
                    Globals.excelHelper.ActiveSheetRowGroup(lastrow + 1, rowcur - 1, True)
                End If
            End If


            'Finishing off
            Globals.excelHelper.ActiveSheetClearCellsContentsRef(Globals.templateStructure.PostTrans_DataStartRow, MnuCategoryKeyColumn, Globals.templateStructure.RowCurrent, MnuCategoryKeyColumn, True)

            ' Column 1 was cleared just above, because its keys only served for sorting and
            ' grouping; all groups are then collapsed.
            Globals.excelHelper.ActiveSheetRowGroupRollUpAll()
        End If

        ' Emptied even when grouping is off, so the next extract starts with an empty map.
        categoryList.Clear()
    End Sub


    ''' <summary>
    ''' Writes one row for each bin of the stock item in the warehouse whose key is WarehouseKey.
    ''' Each row gets the warehouse, bin, free and in-stock quantities, unit and last cost, then the
    ''' item's code and name after the row-break tag. Returns False only on a status-window stop.
    ''' </summary>
    Function ExtractLineADJ(StkRec As Sage.Accounting.Stock.StockItem, Lookupclass As SageLine200Lookup, warehouse As String, warehouseName As String, WarehouseKey As Long, THAdjType As String) As Boolean
        'AndFilter bin counts
        Dim stkCode As String = StkRec.Code
        If frmStatusCount = 0 Then windowManager.frmStatusUpdate("", "Reading:" & c & " " & stkCode & ", " & StkRec.Name)

        Dim UnitName As String = StkRec.StockUnitName
        WrittenCount += 1

        acc.curDB.stock.rec = StkRec

        ' One helper object is reused for every bin, and its fields are overwritten each time.
        Dim helperClass As New SageLine200stockLocBins.SageLine200wareBins
        For Each wli As Sage.Accounting.Stock.WarehouseItem In acc.curDB.stock.rec.Warehouses
            ' The warehouse key is compared as a DbKey. Only the first matching warehouse is read,
            ' because the loop ends after it.
            If CType(WarehouseKey, Sage.Common.Data.DbKey) = wli.WarehouseDbKey Then
                For Each bi As Sage.Accounting.Stock.BinItem In wli.Bins
                    Dim filteredOutLocWHbin As Boolean = False

                    ' Tag 30 first gets the upper-cased warehouse name and later, after the row
                    ' break, the warehouse argument. Tag 31 likewise gets the bin name twice.
                    helperClass.WhareHouse = UCase(warehouseName)

                    helperClass.Bin = bi.BinName
                    helperClass.InStock = acc.curDB.stock.lookup.location.bins.CalcInStock(bi)
                    helperClass.free = acc.curDB.stock.lookup.location.bins.CalcFree(bi)
                    helperClass.LastCost = bi.LastCostPrice
                    templateStructure.RowExtractTagSet(30, helperClass.WhareHouse, False)
                    templateStructure.RowExtractTagSet(31, helperClass.Bin, False)
                    templateStructure.RowExtractTagSet(17, helperClass.free, False)
                    templateStructure.RowExtractTagSet(18, helperClass.InStock, False)

                    ' For adjustment types starting with "ST", tag 10 also gets the in-stock
                    ' quantity.
                    If Left(THAdjType, 2) = "ST" Then
                        templateStructure.RowExtractTagSet(10, helperClass.InStock, False)
                    End If


                    templateStructure.RowExtractTagSet(63, UnitName, False)
                    templateStructure.RowExtractTagSet(65, helperClass.InStock, False)
                    templateStructure.RowExtractTagSet(11, helperClass.LastCost, False)
                    ' Tag 26 is always written as 0.
                    templateStructure.RowExtractTagSet(26, 0, False)
                    'ROW BREAKS
                    templateStructure.RowExtractTagSet(2, "", True)


                    templateStructure.RowExtractTagSet(30, warehouse, True)
                    templateStructure.RowExtractTagSet(31, helperClass.Bin, True)

                    templateStructure.RowExtractTagSet(6, stkCode, True)
                    templateStructure.RowExtractTagSet(7, StkRec.Name, True)

                    'Need to set row cur, as other import methods set the current insert as needed.
                    Globals.excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, 1)
                    ' Rows are advanced directly, as in ExtractLineTrans.
                    templateStructure.RowCurrent = templateStructure.RowCurrent + 1

                    'screen update

                    If frmStatusCount = windowManager.frmStatusUpdateEvery Then
                        ' Stop check for each bin. With three bins the counter moves four times in
                        ' one call: once per bin and once after the loop.
                        If windowManager.frmStatusIsStop Then Return False
                        frmStatusCount = 0
                    Else
                        frmStatusCount += 1
                    End If

                Next

                Exit For
            End If
        Next

        'screen update
        If frmStatusCount = windowManager.frmStatusUpdateEvery Then
            If windowManager.frmStatusIsStop Then Return False
            frmStatusCount = 0
        Else
            frmStatusCount += 1
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fills bin rows for one stock item using a fresh bin criteria object rather than
    ''' stockCriteria, then selects the tag 6 cell on RowCurrent. Nothing is written if the criteria
    ''' call returns False, and the result of ExtractLineStkBin is not used.
    ''' </summary>
    Sub Sage200stkBinExtractSingleLine(StkRec As Sage.Accounting.Stock.StockItem, NoFilter As Boolean, SW_BatchTagInSheet As Boolean)
        Dim Lookupclass As New SageLine200Lookup

        Dim CriteriaExtractStockCrit As New extractStockCriteria

        ' Its result decides whether any bin rows are written.
        Dim ret As Boolean = CriteriaExtractStockCrit.GetStockCrtieria_4StkBimLineExtract

        If ret Then
            ExtractLineStkBin(StkRec, Lookupclass, CriteriaExtractStockCrit, SW_BatchTagInSheet)
            Globals.excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, templateStructure.tagDefinitions.GetTagByID(6).ExcelColumnNo)
        End If
        Lookupclass = Nothing
    End Sub

    ''' <summary>
    ''' Writes one row for each matching bin of a stock item, plus blank warehouse rows when asked.
    ''' Serial and batch items are listed per traceable item and bin, and only when
    ''' SW_BatchTagInSheet is True. Other items are listed per bin of each warehouse in
    ''' locationIDlist. Each row is closed by ExtractEndRow, and the optional min, max, reorder,
    ''' allocation and cost columns are written only when their tags are on the sheet.
    ''' </summary>
    Function ExtractLineStkBin(StockItem As Sage.Accounting.Stock.StockItem, Lookupclass As SageLine200Lookup, stockCriteria As extractStockCriteria, SW_BatchTagInSheet As Boolean) As Boolean

        Dim SybBinIDClass As New SageLine200stkBinSundry

        Dim StkCode As String = StockItem.Code
        ' Fixed at True here, so traceable items and bins are written only when their free stock
        ' is above zero.
        Dim SW_onlyStocked As Boolean = True

        If frmStatusCount = 0 Then windowManager.frmStatusUpdate("", "Reading:" & c & " " & StkCode & ", " & StockItem.Name)
        Dim UnitName As String = StockItem.StockUnitName


        Dim BLANKlist As New List(Of String)

        WrittenCount += 1

        Dim listOfWarehouses() As String
        ' The candidates for blank rows start as every warehouse ID in locationIDlist.
        If stockCriteria.InpBinsWriteBLANK Or stockCriteria.InpBinsWriteBLANKall Then
            listOfWarehouses = stockCriteria.locationIDlist.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            BLANKlist.Clear()
            BLANKlist.AddRange(listOfWarehouses)
        End If

        ' Counts the rows written for this item; the first row is bold and later ones are not.
        Dim isfirstLine As Long = 0

        'We know it's a serial of batch item
        Select Case StockItem.TraceableType

            Case Sage.Accounting.Stock.TraceableTypeEnum.Serial, Sage.Accounting.Stock.TraceableTypeEnum.Batch
                Dim TraceableExtract As String = ""

                Dim manMinCust As Boolean = False
                Dim manMaxCust As Boolean = False
                Dim manReorCust As Boolean = False
                Dim manAllocCust As Boolean = False
                Dim manCostCust As Boolean = False

                ' In the traceable layout, allocation text uses tag 24 and cost uses tag 32. The
                ' other branch checks tag 34 for allocation instead.
                If templateStructure.tagDefinitions.GetTagByID(19).ExcelColumnNo > 0 Then
                    manMinCust = True
                End If
                If templateStructure.tagDefinitions.GetTagByID(20).ExcelColumnNo > 0 Then
                    manMaxCust = True
                End If
                If templateStructure.tagDefinitions.GetTagByID(21).ExcelColumnNo > 0 Then
                    manReorCust = True
                End If
                If templateStructure.tagDefinitions.GetTagByID(24).ExcelColumnNo > 0 Then
                    manAllocCust = True
                End If
                If templateStructure.tagDefinitions.GetTagByID(32).ExcelColumnNo > 0 Then
                    manCostCust = True
                End If

                ' Without the batch tag in the sheet, serial and batch items get no bin rows at
                ' all, only blank warehouse rows if those are requested.
                If SW_BatchTagInSheet = True Then
                    For Each Item As Sage.Accounting.Stock.TraceableItem In StockItem.TraceableItems
                        Dim doitem As Boolean = False
                        If SW_onlyStocked Then
                            If Item.FreeStockAvailable > 0 Then
                                doitem = True
                            End If
                        Else
                            doitem = True
                        End If


                        If doitem Then
                            For Each Bin As Sage.Accounting.Stock.TraceableBinItem In Item.TraceableBinItems
                                Dim WarehouseName As String = Bin.WarehouseName
                                Dim WBthisBin As Boolean = False
                                Dim DoBin As Boolean = False

                                If SW_onlyStocked Then
                                    If Bin.FreeStockAvailable > 0 Then
                                        DoBin = True
                                    End If
                                Else
                                    DoBin = True
                                End If

                                If DoBin Then
                                    ' The warehouse name plus a comma is searched for in
                                    ' locationList ignoring case, and free stock must be above
                                    ' zero.
                                    If InStr(stockCriteria.locationList, WarehouseName & ",", CompareMethod.Text) > 0 And Bin.FreeStockAvailable > 0 Then
                                        WBthisBin = True
                                    End If
                                End If


                                If WBthisBin Then
                                    ' Bin identity string made from the item, warehouse, warehouse
                                    ' item and bin keys plus the free quantity, written to tag 8.
                                    Dim bT As String = SybBinIDClass.SbIDcreateString(StockItem.Item, Bin.BinItem.WarehouseItem.WarehouseDbKey, Bin.BinItem.WarehouseItem.PrimaryKey.GetDbKey, Bin.BinItem.ItemDbKey, Bin.FreeStockAvailable)
                                    templateStructure.RowExtractTagSet(8, bT, False)
                                    templateStructure.RowExtractTagSet(16, StkCode & ", " & StockItem.Name, True)
                                    templateStructure.RowExtractTagSet(18, Bin.WarehouseName, False)

                                    If manMinCust Then
                                        templateStructure.RowExtractTagSet(19, Bin.BinItem.WarehouseItem.MinimumLevel, False)
                                    End If

                                    If manMaxCust Then
                                        templateStructure.RowExtractTagSet(20, Bin.BinItem.WarehouseItem.MaximumLevel, False)
                                    End If

                                    If manReorCust Then
                                        templateStructure.RowExtractTagSet(21, Bin.BinItem.WarehouseItem.ReorderLevel, False)
                                    End If

                                    templateStructure.RowExtractTagSet(23, Bin.BinName, False)

                                    If manAllocCust Then
                                        templateStructure.RowExtractTagSet(24, Bin.BinItem.AllocationPriorityText, False)
                                    End If

                                    templateStructure.RowExtractTagSet(26, Bin.FreeStockAvailable, False)
                                    templateStructure.RowExtractTagSet(28, Bin.FreeStockAvailable, False)
                                    templateStructure.RowExtractTagSet(30, UnitName, False)
                                    templateStructure.RowExtractTagSet(31, Bin.FreeStockAvailable, False)

                                    If manCostCust Then
                                        templateStructure.RowExtractTagSet(32, Bin.BinItem.LastCostPrice, False)
                                    End If

                                    templateStructure.RowExtractTagSet(34, Bin.AllocatedQuantity, False)
                                    templateStructure.RowExtractTagSet(39, Item.IdentificationNo, False)

                                    ' A year above 10 skips unset dates such as DateTime.MinValue,
                                    ' whose year is 1.
                                    If Year(Item.SellByDate) > 10 Then
                                        templateStructure.RowExtractTagSet(40, Item.SellByDate, False)
                                    End If

                                    If Year(Item.UseByDate) > 10 Then
                                        templateStructure.RowExtractTagSet(41, Item.UseByDate, False)
                                    End If

                                    If Item.SupplierRef <> "" Then
                                        templateStructure.RowExtractTagSet(42, Item.SupplierRef & ", " & Item.SupplierName, False)
                                    End If

                                    ' Tag 33 gets "Bat" for batch items or "Ser" for serial items.
                                    Select Case StockItem.TraceableType
                                        Case Sage.Accounting.Stock.TraceableTypeEnum.Batch
                                            templateStructure.RowExtractTagSet(33, "Bat", False)
                                        Case Sage.Accounting.Stock.TraceableTypeEnum.Serial
                                            templateStructure.RowExtractTagSet(33, "Ser", False)

                                    End Select

                                    ExtractEndRow() 'THE CRC will catch that it is the same stock line
                                End If
                            Next
                        End If

                    Next
                End If

            ' Other items: every bin of every selected warehouse is written, whatever its
            ' quantity. The quantities come from CalcInStock, CalcFree and CalcAloc.
            Case Else
                Dim manMinCust As Boolean = False
                Dim manMaxCust As Boolean = False
                Dim manReorCust As Boolean = False
                Dim manAllocCust As Boolean = False

                If templateStructure.tagDefinitions.GetTagByID(19).ExcelColumnNo > 0 Then
                    manMinCust = True
                End If
                If templateStructure.tagDefinitions.GetTagByID(20).ExcelColumnNo > 0 Then
                    manMaxCust = True
                End If
                If templateStructure.tagDefinitions.GetTagByID(21).ExcelColumnNo > 0 Then
                    manReorCust = True
                End If

                ' Here allocation uses tag 34 with CalcAloc, while tag 24 always gets the
                ' allocation priority text.
                If templateStructure.tagDefinitions.GetTagByID(34).ExcelColumnNo > 0 Then
                    manAllocCust = True
                End If


                For Each WarehouseItem As Sage.Accounting.Stock.WarehouseItem In StockItem.Warehouses
                    ' The DbKey is turned into its number text for the search in
                    ' locationIDlist, which must end each ID with a comma. For example, key 12
                    ' is searched as ",12," in the list with a comma put before it.
                    Dim warehouseKeyInt As String = CLng(WarehouseItem.WarehouseDbKey)
                    Dim w As Boolean = False
                    If InStr("," & stockCriteria.locationIDlist, "," & warehouseKeyInt & ",", CompareMethod.Text) > 0 Then w = True
                    If w Then
                        Dim whName As String = WarehouseItem.Warehouse.Name
                        For Each BinItem As Sage.Accounting.Stock.BinItem In WarehouseItem.Bins

                            Dim filterout As Boolean = False


                            ' The in-stock quantity is computed once and used for the identity
                            ' string and for tags 26 and 28.
                            Dim InStockQty As Double = acc.curDB.stock.lookup.location.bins.CalcInStock(BinItem)

                            Dim bT As String = SybBinIDClass.SbIDcreateString(StockItem.Item, WarehouseItem.WarehouseDbKey, WarehouseItem.WarehouseItem, BinItem.BinItem, InStockQty)
                            templateStructure.RowExtractTagSet(8, bT, False)

                            templateStructure.RowExtractTagSet(16, StkCode & ", " & StockItem.Name, True)
                            templateStructure.RowExtractTagSet(18, whName, False)

                            If manMinCust Then
                                templateStructure.RowExtractTagSet(19, WarehouseItem.MinimumLevel, False)
                            End If

                            If manMaxCust Then
                                templateStructure.RowExtractTagSet(20, WarehouseItem.MaximumLevel, False)
                            End If

                            If manReorCust Then
                                templateStructure.RowExtractTagSet(21, WarehouseItem.ReorderLevel, False)
                            End If


                            templateStructure.RowExtractTagSet(23, BinItem.BinName, False)
                            templateStructure.RowExtractTagSet(24, BinItem.AllocationPriorityText, False)
                            templateStructure.RowExtractTagSet(26, InStockQty, False)
                            templateStructure.RowExtractTagSet(28, InStockQty, False)

                            templateStructure.RowExtractTagSet(30, UnitName, False)
                            templateStructure.RowExtractTagSet(31, acc.curDB.stock.lookup.location.bins.CalcFree(BinItem), False)
                            templateStructure.RowExtractTagSet(32, BinItem.LastCostPrice, False)

                            If manAllocCust Then
                                templateStructure.RowExtractTagSet(34, acc.curDB.stock.lookup.location.bins.CalcAloc(BinItem), False)
                            End If

                            ' Tags 39 and 33, which traceable items fill, are written empty for
                            ' these items.
                            templateStructure.RowExtractTagSet(39, "", False)
                            templateStructure.RowExtractTagSet(33, "", False)

                            ' Only the item's first row is bold, whether it is a bin row or a
                            ' blank warehouse row.
                            If isfirstLine = 0 Then
                                'First line, it's bold!
                                Globals.excelHelper.ActiveSheetRowBold(templateStructure.RowCurrent, True, 0)
                            Else
                                Globals.excelHelper.ActiveSheetRowBold(templateStructure.RowCurrent, False, 0)
                            End If

                            ExtractEndRow()
                            isfirstLine += 1

                            ' With InpBinsWriteBLANK alone, a warehouse that has bins is taken off
                            ' BLANKlist, so it gets no blank row. With InpBinsWriteBLANKall, every
                            ' listed warehouse keeps its blank row.
                            If stockCriteria.InpBinsWriteBLANK And Not stockCriteria.InpBinsWriteBLANKall Then
                                'remove warehouse from list
                                BLANKlist.Remove(CLng(WarehouseItem.WarehouseDbKey))
                            End If

                        Next
                    End If
                Next

        End Select


        If stockCriteria.InpBinsWriteBLANK Or stockCriteria.InpBinsWriteBLANKall Then
            'Warehouses with no bins - but no calculations done here.
            'Only single warehouse selected in warehouse lookup, so writing just 1 warehouse anyway
            For Each item As String In BLANKlist
                ' One row for each warehouse still on BLANKlist, carrying only the item and the
                ' warehouse name. The name is looked up from the ID text through CLng, so the IDs
                ' must be numeric.
                templateStructure.RowExtractTagSet(16, StkCode & ", " & StockItem.Name, True)

                If isfirstLine = 0 Then
                    'First line, it's bold!
                    Globals.excelHelper.ActiveSheetRowBold(templateStructure.RowCurrent, True, 0)
                Else
                    Globals.excelHelper.ActiveSheetRowBold(templateStructure.RowCurrent, False, 0)
                End If
                isfirstLine += 1

                templateStructure.RowExtractTagSet(18, acc.curDB.stock.lookup.location.GetNameByID(CLng(item)), False)
                ExtractEndRow()

            Next
        End If

        'screen update

        If frmStatusCount = windowManager.frmStatusUpdateEvery Then
            ' A single stop check for the whole item after all its rows, following the
            ' frmStatusCount rule.
            If windowManager.frmStatusIsStop Then Return False
            frmStatusCount = 0
        Else
            frmStatusCount += 1
        End If


        SybBinIDClass = Nothing

        Return True
    End Function


End Class
