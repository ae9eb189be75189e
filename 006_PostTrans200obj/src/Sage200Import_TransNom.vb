' Imports a spreadsheet of nominal journal rows into Sage 200 as either a manual journal or a
' pending nominal batch. StartTransaction resets the header and lines. ImportHeaderValues reads
' the header cells into transHeader. Import_Line is called once per sheet row and appends a
' validated transLinesObj to transLines. validateAndConfirm then adds VAT lines (CalculateTax),
' adds a contra line (addContraLine), checks the balance, optionally shows a summary window, and
' posts. Posting is by PostTransaction_NormalJournal, or by PostTransaction_PendingBatch, which
' first adds dated copies of the lines for reversing and recurring journals. Every stage records
' its position in LastErrorPosition2, so an error can be traced to the step that was running.
Imports System.Math
Imports System.Windows.Forms
Imports Sage.Accounting
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.VAT
Imports Sage.Common.DataAccess
Imports Sage.ObjectStore
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.SQL
Imports Sage.Accounting.Common
Imports Sage.Accounting.Utilities
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Commercials.Enums
Imports Sage.Accounting.Purchases
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.Stock
Imports Sage.Accounting.TimesheetAndExpenses.Contracts
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Common
Imports Sage.Common.Security
Imports Sage.Accounting.Sage200.Linq
Imports Sage.MMS


Public Class Sage200Import_TransNom
    ''' <summary>
    ''' Helper for date validation and for writing a reference back to the sheet; shared by every
    ''' transaction this importer handles.
    ''' </summary>
    Dim transFunctions As New zTransactionFunctions
    Dim importType As zSage200importType ' Sales/Purchases/NOMS

    ''' <summary>
    ''' Holds the header-level settings for one journal. StartTransaction replaces it for each new
    ''' transaction, so nothing here carries over between journals.
    ''' </summary>
    Public Class transHeaderObj

        Public _POSTED_DATE As DateTime = Nothing
        Public _INV_REF As String = ""

        ''' <summary>
        ''' Contra nominal, department and cost centre. When THContraNom is non-blank, addContraLine
        ''' posts a balancing line to this account.
        ''' </summary>
        Public THContraNom As String = ""
        Public THContraDept As String = ""
        Public THContraCC As String = ""

        Public THVATNom As String = ""
        ''' <summary>
        ''' Absolute value of the VAT line built by the most recent CalculateTax pass.
        ''' </summary>
        Public VatTotal As Double = 0
        Public THContraDesc As String = ""

        ''' <summary>
        ''' Set by Import_Line when any line's tax code has a non-zero rate. CalculateTax does
        ''' nothing and the summary shows no tax section unless it is True.
        ''' </summary>
        Public HasTaxContent As Boolean = False

        ''' <summary>
        ''' Set from the header text code in ImportHeaderValues: BAT gives 0, REV gives 1, REC gives
        ''' 2, NOM gives 3. validateAndConfirm picks the posting route from this value.
        ''' </summary>
        Public THJournalType As Integer = 0 ' 0-Normal,1-Reversing,2-Recurring,3-Batch
        ''' <summary>
        ''' Default tax code and tax type as typed in the header, with their numeric forms.
        ''' Import_Line copies the numeric forms onto each line as defaults.
        ''' </summary>
        Public THTaxCode As String = ""
        Public THTaxType As String = ""
        Public THTaxCodeNo As Long = 0
        Public THTaxTypeNo As Long = 0
        Public THReversalDate As DateTime = Nothing
        ''' <summary>
        ''' Recurring dates read by ReadTHRecDates. Only entries 0 to THRecDatesIndex - 1 are
        ''' filled, and THRecDatesIndex is the count of stored dates.
        ''' </summary>
        Public THRecDates(12) As DateTime
        Public THRecDatesIndex As Long = 0

        ''' <summary>
        ''' Label used in the summary window heading; any value outside 0 to 3 shows as INVALID.
        ''' </summary>
        Public Function GetNOMtype() As String
            Select Case THJournalType
                Case 0
                    Return "Normal Journal"
                Case 1
                    Return "Reversing Journal"
                Case 2
                    Return "Recurring Journal"
                Case 3
                    Return "Batch Journal"
                Case Else
                    Return "INVALID"
            End Select
        End Function

    End Class

    ''' <summary>
    ''' The current journal header; it is Nothing until StartTransaction first runs.
    ''' </summary>
    Dim transHeader As transHeaderObj

    ''' <summary>
    ''' One journal line. SP_NET_AMOUNT is signed, with a positive value meaning a debit, while cr
    ''' and db hold unsigned magnitudes. For example, a credit of 50 is SP_NET_AMOUNT -50, cr 50 and
    ''' db 0.
    ''' </summary>
    Public Class transLinesObj
        Public SP_DETAILS As String = ""
        Public SP_TAX_CODE As String = ""
        Public SP_NET_AMOUNT As Double = 0
        Public SP_TAX_AMOUNT As Double = 0
        Public SP_DEPT_CODE As String = ""
        Public SP_CC_CODE As String = ""
        Public SP_NOMINAL_CODE As String = ""
        Public SP_INTERNAL_REF As String = ""
        Public SP_TaxType As Integer = 0
        ''' <summary>
        ''' Sheet row the line came from. Generated lines leave it at 0, so the posting routines
        ''' write POSTED back only to real rows.
        ''' </summary>
        Public RowNumber As Integer = 0 ' this is the number held in the lines object
        Public cr As Double = 0
        Public db As Double = 0
        Public VATAmount As Double = 0 ' for normal journals
        Public TaxRate As Double = 0
        Public ContraLineFlg As Boolean = False
        Public isVATline As Boolean = False
        ''' <summary>
        ''' DateSerial(1900, 1, 1) is the marker for no line-specific date. AddLine sets
        ''' InstrumentDate only when lineDate differs from it, which happens only for the copies
        ''' made by CopyLineWithDate.
        ''' </summary>
        Public lineDate As Date = DateSerial(1900, 1, 1)
        Public userDefinableLines As New zUserDefinables
        ''' <summary>
        ''' True for lines imported from rows and for the VAT and contra lines, which keep the
        ''' default. CopyLineWithDate sets it False on its copies so a later call never copies a
        ''' copy.
        ''' </summary>
        Public lineReadFromData As Boolean = True
        Public TransactionAnalysisCode As String = ""
    End Class

    ''' <summary>
    ''' Lines of the current journal, keyed by transLineCount. Rows, VAT lines, contra lines and
    ''' dated copies are all added here, and posting follows the dictionary's enumeration order.
    ''' </summary>
    Dim transLines As New Generic.Dictionary(Of Long, transLinesObj)

    ''' <summary>
    ''' Extra lines that PostTransaction_PendingBatch appends after transLines, with the line
    ''' numbering continuing.
    ''' </summary>
    Dim transLinesAdded As New Generic.Dictionary(Of Long, transLinesObj)

    ''' <summary>
    ''' Header user-defined fields. The posting routines write each one to the Sage object field
    ''' named by its SQLName.
    ''' </summary>
    Dim userDefinableHeader As New zUserDefinables
 
    Sub New(ByVal _importType As zSage200importType)

        importType = _importType
    End Sub

    ''' <summary>
    ''' Begins a new journal: a fresh header object, the header values re-read through
    ''' templateStructControl, and the line list emptied. It must run before ImportHeaderValues and
    ''' Import_Line, which both write into transHeader.
    ''' </summary>
    Sub StartTransaction()
        If IsNothing(transHeader) Then
            transHeader = New transHeaderObj
        Else
            transHeader = Nothing
            transHeader = New transHeaderObj
        End If

        templateStructControl.ReadTransHeaderValues()

        transLines.Clear()
    End Sub

    ''' <summary>
    ''' Only increases and is not reset by StartTransaction. Line keys therefore stay unique even
    ''' when lines are added after import by CalculateTax, addContraLine or CopyLineWithDate.
    ''' </summary>
    Dim transLineCount As Long = 0
    ''' <summary>
    ''' Whether the confirmation summary window is shown before posting. It is read from settings in
    ''' startByGettingsSettings and can be switched off per template by the do-not-show-again check
    ''' in validateAndConfirm.
    ''' </summary>
    Dim SW_displaySummary As Boolean = False

    ''' <summary>
    ''' Loads the per-session switches. The automatic creation of nominal, cost centre and
    ''' department combinations is passed to the ledger helper only when the registration check for
    ''' that feature succeeds; otherwise the helper keeps whatever value it already had.
    ''' </summary>
    Sub startByGettingsSettings()
        SW_displaySummary = a1SheetSettings.GetSettingA1(zA1SheetSettings.SettingAction.DisplayHelpBeforePosting, zA1SheetSettings.a1DataTypes.a1boolean, False)

        If registration.isProVersion("Create valid Nom/Cost Centre/Department comb.", False) Then
            Dim _SW_autoCreateNomCCdepCombinations As Boolean = False
            _SW_autoCreateNomCCdepCombinations = a1SheetSettings.GetSettingA1(zA1SheetSettings.SettingAction.EnableCreateValidNomCostCentreDepartmentCombinations, zA1SheetSettings.a1DataTypes.a1boolean, False)
            acc.curDB.gl.SW_autoCreateNomCCdepCombinations = _SW_autoCreateNomCCdepCombinations
        End If
    End Sub

    ''' <summary>
    ''' Reads and validates the header cells into transHeader. The result starts as True and any
    ''' failure sets it False. Most checks carry on after a failure so that several problems can be
    ''' reported in one pass, but a missing reversal or recurring tag and an unknown journal type
    ''' exit at once.
    ''' </summary>
    Function ImportHeaderValues(ByVal TransactionStaus As zSage200TransactionStatus) As Boolean

        Dim ErrorText As String = ""
        ImportHeaderValues = True

        LastErrorPosition2 = "ImportHeaderValues THDate"
        transHeader._POSTED_DATE = transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THDate)
        ' The date is validated only when a header cell was actually found for THDate, which is
        ' when LastCellRef is non-blank. An unmapped date stays unvalidated here, and
        ' validateAndConfirm rejects it later if it is still Nothing.
        If transHeaderMappings.LastCellRef <> "" And Not IsNothing(transHeader._POSTED_DATE) Then
            If transFunctions.ValidateDate("Transaction Date", transHeader._POSTED_DATE) = False Then
                ImportHeaderValues = False
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
            End If
        End If

        LastErrorPosition2 = "ImportHeaderValues THTaxCode"
        transHeader.THTaxCode = transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THTaxCode)
        If transHeader.THTaxCode <> "" Then
            ' The typed code is converted to a number before the lookup. The numeric form is what
            ' Import_Line copies onto each line as its default tax code.
            transHeader.THTaxCodeNo = CLng(transHeader.THTaxCode)
            If acc.curDB.vat.validate(transHeader.THTaxCodeNo, ErrorText) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                ImportHeaderValues = False
                MsgBox("Invalid Default Tax Code in THTaxCode", MsgBoxStyle.Critical, ApplicationName)
            End If
        End If

        LastErrorPosition2 = "ImportHeaderValues THTaxType"
        transHeader.THTaxType = transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THTaxType)
        If transHeader.THTaxType <> "" Then
            transHeader.THTaxTypeNo = CLng(transHeader.THTaxType)
            ' Tax types run from 0 to 4, matching the five TaxTypeEnum values that AddLine and
            ' PostTransaction_NormalJournal map.
            If transHeader.THTaxTypeNo < 0 Or transHeader.THTaxTypeNo > 4 Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                ImportHeaderValues = False
                MsgBox("Invalid Default Tax Type in THTaxType 1-4", MsgBoxStyle.Critical, ApplicationName)
            End If
        End If

        ' Collects header user-defined values, which are written onto the posted batch or journal.
        userDefinableHeader.scanForHeaderValues(1)

        LastErrorPosition2 = "ImportHeaderValues THJournalType"
        ' The journal type code is upper-cased, so rev, Rev and REV all select the reversing
        ' branch. PostingTypeToUsage keeps the text for use outside this method.
        PostingTypeToUsage = UCase(transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THJournalType))

        Select Case PostingTypeToUsage
            Case "BAT"
                transHeader.THJournalType = 0
            Case "REV"
                LastErrorPosition2 = "ImportHeaderValues THReversalDate"
                ' A reversing journal cannot be built without a reversal date, because
                ' CopyLineWithDate stamps the mirrored lines with it. The import therefore stops
                ' here if the tag is not mapped.
                If transHeaderMappings.IsHeaderTagIDMapped(TagsOverideHeader.THReversalDate) = False Then
                    MsgBox("For a reversing journal you must add a header cell for the reversing date using tag THReversalDate", MsgBoxStyle.Critical, ApplicationName)
                    ImportHeaderValues = False
                    Exit Function
                Else
                    transHeader.THReversalDate = transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THReversalDate)

                    If transFunctions.ValidateDate("Reversal Date", transHeader.THReversalDate) = False Then
                        ImportHeaderValues = False
                        excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                    End If

                    transHeader.THJournalType = 1
                End If

            Case "REC"
                ' The index is reset before the lists are read because all twelve THRecDates tags
                ' add to the same array through ReadTHRecDates. Each tag's list continues after
                ' the previous one, up to MaxNumberOfDates entries in total.
                transHeader.THRecDatesIndex = 0

                If transHeaderMappings.IsHeaderTagIDMapped(TagsOverideHeader.THRecDates1) = False Then ' no header tags define 
                    MsgBox("For a Recurring journal you must add a header cell for the Recurring date list e using tag THRecDates1", MsgBoxStyle.Critical, ApplicationName)
                    ImportHeaderValues = False
                    Exit Function
                Else
                    LastErrorPosition2 = "ImportHeaderValues THRecDates1"
                    ' Each of the twelve tags is read even after an earlier one fails, so every
                    ' error is reported. ReadTHRecDates returns True without reading anything for
                    ' a tag that has no header cell.
                    If ReadTHRecDates(TagsOverideHeader.THRecDates1) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates2"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates2) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates3"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates3) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates4"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates4) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates5"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates5) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates6"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates6) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates7"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates7) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates8"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates8) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates9"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates9) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates10"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates10) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates11"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates11) = False Then
                        ImportHeaderValues = False
                    End If

                    LastErrorPosition2 = "ImportHeaderValues THRecDates12"
                    If ReadTHRecDates(TagsOverideHeader.THRecDates12) = False Then
                        ImportHeaderValues = False
                    End If

                    transHeader.THJournalType = 2
                End If
            Case "NOM"
                transHeader.THJournalType = 3

            ' An unrecognised or blank journal type ends header processing at once, so the contra
            ' fields below are left at their defaults.
            Case Else
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                ImportHeaderValues = False
                MsgBox("Invalid Journal Type", MsgBoxStyle.Critical, ApplicationName)
                Exit Function
        End Select

        LastErrorPosition2 = "ImportHeaderValues THRef"
        transHeader._INV_REF = transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THRef)

        ' The contra settings are read only when THContraNom is mapped. Without it THContraNom
        ' stays blank, and addContraLine then adds no line.
        If transHeaderMappings.IsHeaderTagIDMapped(TagsOverideHeader.THContraNom) = True Then

            LastErrorPosition2 = "ImportHeaderValues THContraNom"
            Dim NOMcode As String = ""
            Dim CCcode As String = ""
            Dim DEPTcode As String = ""
            Dim combinedCode As String = ""

            combinedCode = transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THContraNom)

            ' A value such as 4000/CC1/D1 carries the cost centre and department with the nominal.
            ' Appending // makes sure three separators are present, so the three successive
            ' extractions each get a segment. For example, 4000/CC1 becomes 4000/CC1// and gives
            ' 4000, CC1 and a blank department.
            If InStr(combinedCode, "/") > 0 Then ' with / in the string EXTRACT NOMINAL/CC/DEPT
                combinedCode = combinedCode & "//"
                NOMcode = Tools.Text.ExtractCode(combinedCode, True, "/")
                CCcode = Tools.Text.ExtractCode(combinedCode, True, "/")
                DEPTcode = Tools.Text.ExtractCode(combinedCode, True, "/")
            Else
                NOMcode = combinedCode
            End If

            transHeader.THContraNom = NOMcode

            LastErrorPosition2 = "ImportHeaderValues THContraDept"

            ' A mapped THContraDept cell takes precedence over the department parsed from
            ' THContraNom. A blank cell falls back to the parsed value, which may also be blank.
            If transHeaderMappings.IsHeaderTagIDMapped(TagsOverideHeader.THContraDept) = True Then
                transHeader.THContraDept = transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THContraDept)
                If transHeader.THContraDept = "" Then
                    transHeader.THContraDept = DEPTcode
                End If
            Else
                transHeader.THContraDept = DEPTcode
            End If

            ErrorText = ""
            If transHeader.THContraDept <> "" Then
                If acc.curDB.gl.lookup.department.validate(transHeader.THContraDept, ErrorText, False) = False Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                    ImportHeaderValues = False
                    MsgBox("Invalid Department code in THContraDept", MsgBoxStyle.Critical, ApplicationName)
                End If
            End If

            LastErrorPosition2 = "ImportHeaderValues THContraCC"

            ' Same precedence as the department: a non-blank THContraCC cell wins, otherwise the
            ' cost centre parsed from THContraNom is used.
            If transHeaderMappings.IsHeaderTagIDMapped(TagsOverideHeader.THContraCC) = True Then
                transHeader.THContraCC = transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THContraCC)
                If transHeader.THContraCC = "" Then
                    transHeader.THContraCC = CCcode
                End If
            Else
                transHeader.THContraCC = CCcode
            End If

            ErrorText = ""
            If transHeader.THContraCC <> "" Then
                If acc.curDB.gl.lookup.costCentre.validate(transHeader.THContraCC, ErrorText, False) = False Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                    ImportHeaderValues = False
                    MsgBox("Invalid Cost Centre code in THContraCC", MsgBoxStyle.Critical, ApplicationName)
                End If
            End If

            If IsNothing(transHeader.THContraNom) = False Then
                ' Validates the nominal together with the chosen cost centre and department. This
                ' catches a combination that is not allowed even when each code exists on its own.
                If acc.curDB.gl.validate(transHeader.THContraNom, transHeader.THContraCC, transHeader.THContraDept, ErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") = False Then
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                    ImportHeaderValues = False
                    MsgBox("Invalid Nominal code in THContraNom or Cost Centre Department combination" & vbCrLf & vbCrLf &
                        "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option", MsgBoxStyle.Critical, ApplicationName)
                End If
            End If

            LastErrorPosition2 = "ImportHeaderValues THContraDesc"

            ' An optional narrative for the contra line. addContraLine fills it from the nominal
            ' name when it is left blank.
            transHeader.THContraDesc = transHeaderMappings.GetHeaderCellValueByTagID(TagsOverideHeader.THContraDesc)
        End If

    End Function

    ''' <summary>
    ''' Per-row header overrides. If the row names a company, the session switches to it first and a
    ''' bad company code ends the row with False. Then every override-header tag that has a sheet
    ''' column is read from the current row.
    ''' </summary>
    Function ImportOverideHeaderonLines() As Boolean
        ImportOverideHeaderonLines = True

        Dim CompanyCode As String = templateStructControl.GetMultiCompanyCodeFromRow(templateStructure.RowCurrent, True)
        If CompanyCode <> "" Then
            Dim errorText As String = ""
            If acc.ChangeCompany(CompanyCode, errorText) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("INVALID Company '" & CompanyCode & "'", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If
        End If

        Dim LineCount As Long = 0

        For Each kvp As KeyValuePair(Of Long, zTagOverideHeader) In templateStructure.PointerToTagsOverideHeader
            Dim TagID = kvp.Key

            Dim TagDef As zTag = templateStructure.tagDefinitions.GetTagByID(TagID)
            If TagDef.ExcelColumnNo > 0 Then

                Dim cellVal As String = templateStructure.TagRowImportGet(TagID, False)
                ' The row value is remembered in HeaderValue for every override tag, so
                ' Import_ReadOverideHeaderValuesHaveChanged can later compare the next row with
                ' it.
                kvp.Value.HeaderValue = cellVal

                ' Only the reference and date directly replace header fields. Other override tags
                ' are just recorded.
                Select Case TagDef.PostransName
                    Case "THRef"
                        transHeader._INV_REF = cellVal

                    Case "THDate"

                        transHeader._POSTED_DATE = templateStructure.TagRowImportGet(TagID, False)
                        If transFunctions.ValidateDate("Transaction Date", transHeader._POSTED_DATE) = False Then
                            excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, TagDef.ExcelColumnNo)
                            ImportOverideHeaderonLines = False
                        End If
                End Select
            End If

            TagDef = Nothing
        Next

    End Function

    ''' <summary>
    ''' Reports whether the current row starts a different transaction. It returns True when any
    ''' override column on this row holds a non-blank value that differs from the value stored by
    ''' ImportOverideHeaderonLines. A blank cell counts as unchanged. For example, stored INV1 with
    ''' INV2 on this row gives True, while stored INV1 with a blank cell gives False.
    ''' </summary>
    Function Import_ReadOverideHeaderValuesHaveChanged() As Boolean
        LastErrorPosition2 = "Import_ReadOverideHeaderValuesHaveChanged  "

        Import_ReadOverideHeaderValuesHaveChanged = False

        Dim LineCount As Long = 0

        For Each kvp As KeyValuePair(Of Long, zTagOverideHeader) In templateStructure.PointerToTagsOverideHeader
            Dim TagID = kvp.Key

            Dim TagDef As zTag = templateStructure.tagDefinitions.GetTagByID(TagID)
            If TagDef.ExcelColumnNo > 0 Then
                LastErrorPosition2 = "Import_ReadOverideHeaderValuesHaveChanged  Excel col " & CStr(TagDef.ExcelColumnNo)

                Dim GetvalToCopy As String = templateStructure.TagRowImportGet(TagID, False)

                If GetvalToCopy <> "" Then

                    If kvp.Value.HeaderValue <> GetvalToCopy Then
                        Import_ReadOverideHeaderValuesHaveChanged = True
                    End If
                End If
            End If

            TagDef = Nothing
        Next

    End Function

    ''' <summary>
    ''' Builds one transLinesObj from the current row by going through every mapped tag not marked
    ''' for manual import. It then checks the nominal combination and that the account allows manual
    ''' journals, and adds the line to transLines. It returns False, after selecting the cell and
    ''' showing a message, on the first failure; a line is stored only when it returns True.
    ''' </summary>
    Function Import_Line(ByRef TransactionStaus As zSage200TransactionStatus, ByVal ApplEvalToLine As Boolean) As Boolean
        LastErrorPosition2 = "Import_Line stage 10 "

        Import_Line = False

        Dim ErrorText As String = ""

        Dim transLine As New transLinesObj

        Dim LineCount As Long = 0
        For Each kvp As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            With kvp.Value
                If .ProcessManuallyImport = False Then
                    If .ExcelColumnNo > 0 Then
                        LastErrorPosition2 = "Import_Line Reading " & .PostransName
                        ' The value comes back as Object. Each case below converts it implicitly
                        ' to the string, Double or Long its field needs.
                        Dim ValuetoStore As Object = templateStructure.TagRowImportGet(kvp.Value, False, False, True, False, True)

                        ErrorText = ""

                        Dim validateok As Boolean = True
                        Dim AutoDeptIfNeedBe As Boolean = False

                        Select Case .TagID
                            Case TagsLines.SP_TRANSCODE_BankImport
                                'nothing to do
                            Case TagsLines.SP_NOMINAL_CODE
                                Dim NOMcode As String = ""
                                Dim CCcode As String = ""
                                Dim DEPTcode As String = ""
                                Dim combinedLine As String = ""

                                combinedLine = ValuetoStore

                                If InStr(ValuetoStore, "/") > 0 Then ' with / in the string EXTRACT NOMINAL/CC/DEPT
                                    ValuetoStore = ValuetoStore & "//"
                                    NOMcode = Tools.Text.ExtractCode(ValuetoStore, True, "/")
                                    CCcode = Tools.Text.ExtractCode(ValuetoStore, True, "/")
                                    DEPTcode = Tools.Text.ExtractCode(ValuetoStore, True, "/")

                                    ' The whole nominal/cost centre/department text is validated
                                    ' as one combination. The parts are then checked one by one,
                                    ' and each part is stored only if its own check passes. A
                                    ' failed part leaves validateok False, which ends the row
                                    ' below.
                                    validateok = acc.curDB.gl.validate(combinedLine, ErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "")
                                    If validateok = True Then
                                        transLine.SP_NOMINAL_CODE = NOMcode
                                    End If

                                    If CCcode <> "" Then
                                        validateok = acc.curDB.gl.lookup.costCentre.validate(CCcode, ErrorText, False)
                                        If validateok = True Then
                                            transLine.SP_CC_CODE = CCcode
                                        End If
                                    End If

                                    If DEPTcode <> "" Then
                                        validateok = acc.curDB.gl.lookup.department.validate(DEPTcode, ErrorText, False)
                                        If validateok = True Then
                                            transLine.SP_DEPT_CODE = DEPTcode
                                        End If
                                    End If
                                Else
                                    transLine.SP_NOMINAL_CODE = ValuetoStore
                                End If

                                transLine.RowNumber = templateStructure.RowCurrent
                                ' The nominal column also sets the header's default tax code and
                                ' tax type on the line. A tax code or tax type column read later
                                ' in the tag loop replaces these defaults.
                                transLine.SP_TAX_CODE = transHeader.THTaxCodeNo
                                transLine.SP_TaxType = transHeader.THTaxTypeNo

                            Case TagsLines.SP_INTERNAL_REF
                                transLine.SP_INTERNAL_REF = ValuetoStore

                            Case TagsLines.SP_DEPT_CODE
                                If ValuetoStore <> "" Then
                                    validateok = acc.curDB.gl.lookup.department.validate(ValuetoStore, ErrorText, False)
                                    If validateok = True Then
                                        transLine.SP_DEPT_CODE = ValuetoStore
                                    End If
                                End If

                            Case TagsLines.SP_CC_CODE
                                If ValuetoStore <> "" Then
                                    validateok = acc.curDB.gl.lookup.costCentre.validate(ValuetoStore, ErrorText, False)
                                    If validateok = True Then
                                        transLine.SP_CC_CODE = ValuetoStore
                                    End If
                                End If

                            Case TagsLines.SP_DETAILS
                                ' In evaluation mode the narrative is replaced with fixed text no
                                ' matter what the row contains.
                                If ApplEvalToLine Then
                                    transLine.SP_DETAILS = "PostTrans on Evaluation"
                                Else
                                    transLine.SP_DETAILS = ValuetoStore
                                End If
                            ' Debit column: its value sets both the signed net and the debit
                            ' magnitude.
                            Case TagsLines.SP_NET_AMOUNT_EX
                                transLine.SP_NET_AMOUNT = ValuetoStore
                                transLine.db = ValuetoStore
                            Case TagsLines.SP_NET_AMOUNT_CR
                                ' The credit column applies only while the net is still zero. If a
                                ' non-zero debit on the same row has already been read, the credit
                                ' is ignored. The credit is stored as a negative net, so 75 in
                                ' this column gives SP_NET_AMOUNT -75 and cr 75.
                                If transLine.SP_NET_AMOUNT = 0.0# Then
                                    transLine.SP_NET_AMOUNT = -CDbl(ValuetoStore)
                                    transLine.cr = ValuetoStore
                                End If

                            ' Single signed amount column: positive means debit, and zero or
                            ' negative means credit. For example, -40 gives cr 40, and 0 gives cr
                            ' 0.
                            Case TagsLines.SP_NET_AMOUNT
                                transLine.SP_NET_AMOUNT = ValuetoStore
                                If transLine.SP_NET_AMOUNT > 0.0# Then
                                    transLine.db = System.Math.Abs(CDbl(ValuetoStore))
                                Else
                                    transLine.cr = System.Math.Abs(CDbl(ValuetoStore))
                                End If

                            Case TagsLines.SP_TAX_CODE
                                ' A non-zero tax code must exist. Its percentage is stored as a
                                ' fraction, so a 20 percent code gives a TaxRate of 0.2. Any code
                                ' with a non-zero rate marks the header as having tax content,
                                ' which switches on CalculateTax.
                                If IsNothing(ValuetoStore) = False Then
                                    If ValuetoStore <> 0 Then
                                        If acc.curDB.vat.validate(ValuetoStore, ErrorText) = True Then
                                            transLine.TaxRate = (acc.curDB.vat.GetVATRate(ValuetoStore, False) / 100)
                                            transLine.SP_TAX_CODE = ValuetoStore
                                            AutoDeptIfNeedBe = True
                                            If transLine.TaxRate <> 0 Then
                                                transHeader.HasTaxContent = True
                                            End If
                                        Else
                                            excelHelper.ActiveSheetSelectCellRange(templateStructure.tagDefinitions.GetTagColumnLetterByID(TagsLines.SP_TAX_CODE) & CStr(templateStructure.RowCurrent))

                                            MsgBox("Invalid Tax code", MsgBoxStyle.Critical, ApplicationName)
                                            Return False
                                        End If
                                    End If
                                End If

                                ' A blank or zero tax code, reaching this point only without a
                                ' valid non-zero code, falls back to the company's non-taxable
                                ' code with a zero rate, so CalculateTax skips this line.
                                If AutoDeptIfNeedBe = False Then
                                    transLine.TaxRate = 0
                                    transLine.SP_TAX_CODE = acc.curDB.sysSettings.nonTaxableTaxCode
                                End If

                            Case TagsLines.SP_TaxCode_NoTax
                                ' do nothing self contained ready to store !

                            Case TagsLines.SP_ANAL_CODE_G
                                If IsNothing(ValuetoStore) = False Then
                                    If ValuetoStore <> "" Then
                                        If acc.curDB.glAnal.validate(ValuetoStore, ErrorText) = True Then
                                            transLine.TransactionAnalysisCode = ValuetoStore
                                        Else
                                            excelHelper.ActiveSheetSelectCellRange(templateStructure.tagDefinitions.GetTagColumnLetterByID(TagsLines.SP_ANAL_CODE_G) & CStr(templateStructure.RowCurrent))

                                            MsgBox("Invalid Analysis code", MsgBoxStyle.Critical, ApplicationName)
                                            Return False

                                        End If
                                    End If
                                End If

                            Case TagsLines.SP_TaxType
                                ' The value goes through ExtractCodeIfNeedBe with a comma
                                ' separator before conversion. Once converted it must be within 0
                                ' to 4.
                                Tools.Text.ExtractCodeIfNeedBe(ValuetoStore, ",")
                                transLine.SP_TaxType = ConvertStringToDouble(ValuetoStore)
                                If transLine.SP_TaxType < 0 Or transLine.SP_TaxType > 4 Then
                                    excelHelper.ActiveSheetSelectCellRange(templateStructure.tagDefinitions.GetTagColumnLetterByID(TagsLines.SP_TaxType) & CStr(templateStructure.RowCurrent))
                                    ErrorText = "Invalid Tax type 0,1,2,3,4"
                                    validateok = False
                                End If

                            ' Tag IDs in this range are user-defined line fields. They are stored
                            ' by tag name and SQL field name and written onto the posted item
                            ' later.
                            Case 1100000 To 1199900
                                ' user defined tags
                                transLine.userDefinableLines.AddValue(.PostransName, .SQLName, ValuetoStore)
                        End Select

                        ' One shared error path for the cases that clear validateok. The message
                        ' names the exact cell, built from the tag's column letter and the current
                        ' row.
                        If validateok = False Then
                            Dim PositionExcel As String = excelHelper.FuncGetColumnLetterFromNumber(.ExcelColumnNo) & CStr(templateStructure.RowCurrent)
                            excelHelper.ActiveSheetSelectCellRange(PositionExcel)
                            MsgBox(ErrorText & " in cell " & PositionExcel, MsgBoxStyle.Critical, ApplicationName)
                            Return False
                        End If
                    End If

                    LineCount += 1
                End If
            End With
        Next

        Dim ManualAccountSelected As Boolean = False

        ' Looks up the nominal name for the chosen combination. The lookup returns #INVALID for a
        ' combination that does not exist, and it reports through ManualAccountSelected whether
        ' the account accepts manual journal postings.
        Dim lineDesc As String = acc.curDB.gl.GetNameForNominal(transLine.SP_NOMINAL_CODE, transLine.SP_CC_CODE, transLine.SP_DEPT_CODE, ManualAccountSelected)
        If lineDesc = "#INVALID" Then
            excelHelper.ActiveSheetSelectCellRange(templateStructure.tagDefinitions.GetTagColumnLetterByID(TagsLines.SP_NOMINAL_CODE) & CStr(templateStructure.RowCurrent))

            Import_Line = False
            MsgBox("Invalid Nominal code, or Cost Centre/Depatment combination in row " & templateStructure.RowCurrent & vbCrLf & vbCrLf &
                "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option", MsgBoxStyle.Critical, ApplicationName)
        Else

            ' Narrative fallback order: the row's details, then the header reference, then the
            ' nominal account name.
            If transLine.SP_DETAILS = "" Then
                transLine.SP_DETAILS = transHeader._INV_REF
                If transLine.SP_DETAILS = "" Then
                    transLine.SP_DETAILS = lineDesc
                End If
            End If

            If ManualAccountSelected = False Then
                excelHelper.ActiveSheetSelectCellRange(templateStructure.tagDefinitions.GetTagColumnLetterByID(TagsLines.SP_NOMINAL_CODE) & CStr(templateStructure.RowCurrent))

                Import_Line = False
                MsgBox("Nominal " & transLine.SP_NOMINAL_CODE & "/" & transLine.SP_CC_CODE & "/" & transLine.SP_DEPT_CODE & " does not allow Manual Journals" & vbCrLf & vbCrLf &
                    "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option", MsgBoxStyle.Critical, ApplicationName)
            Else
                ' The line is stored under the next counter value. The dictionary key order is the
                ' order the lines are posted in.
                transLineCount += 1
                transLines.Add(transLineCount, transLine)

                Import_Line = True
                LastErrorPosition2 = "Import_Line DONE"
            End If
        End If

    End Function

    ''' <summary>
    ''' Completes and posts the collected journal. Both tax passes and the contra line are added
    ''' first, then totals are checked, and the summary is optionally shown. Posting happens only
    ''' when ReturnVal ends up as OK. It returns True once posting was attempted, even if the post
    ''' itself failed; that outcome shows in Count_Add or Count_Error instead. It returns False when
    ''' there are no lines, when a check fails or when the user cancels.
    ''' </summary>
    Function validateAndConfirm(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean, ByVal EvaluationMsg As String) As Boolean

        If windowManager.frmSummaryDisplayIsDonShowAgain(templateStructControl.GetCurrentAlCell) = True Then
            SW_displaySummary = False
        End If

        LastErrorPosition2 = "SaveTransaction stage 1"

        Dim ReturnVal As String = ""

        validateAndConfirm = False

        If TransactionStaus.Count_line > 0 Then

            LastErrorPosition2 = "SaveTransaction stage 2"

            ' Output tax (types 3 and 4) is handled first, then input tax (types 1 and 2). Each
            ' pass may add one VAT line. These run before addContraLine so the contra amount
            ' includes any VAT.
            If CalculateTax(False) = False Then
                validateAndConfirm = False
                Exit Function
            End If

            If CalculateTax(True) = False Then
                validateAndConfirm = False
                Exit Function
            End If

            If addContraLine() = False Then
                validateAndConfirm = False
                Exit Function
            End If

            If IsNothing(transHeader._POSTED_DATE) Then
                MsgBox("Transaction Date has Not been specified!", MsgBoxStyle.Critical, ApplicationName)
                validateAndConfirm = False
                Exit Function
            End If

            LastErrorPosition2 = "SaveTransaction stage 10"

            Dim TotalNet As Double = 0.0#
            Dim TotalTax As Double = 0.0#
            ' Starts at 1 because it is only used as a one-based line number in error positions.
            Dim NoOflines As Long = 1
            Dim ImportTransSummaryNoms As New ImportTransSummaryCrDb("Nominal code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim ImportTransSummaryDepts As New ImportTransSummaryCrDb("Department code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim ImportTransSummaryCartage As New ImportTransSummaryCrDb("Cost Centre code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim ImportTransSummaryTax As New ImportTransSummarySingle("Tax code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)

            For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines
                With kvp.Value

                    If SW_displaySummary = True Then
                        LastErrorPosition2 = "SaveTransaction stage 20 line " & NoOflines
                        If .ContraLineFlg = True Then
                            ImportTransSummaryNoms.AddItem("<b>" & .SP_NOMINAL_CODE & "<small>, CONTRA</b>: " & acc.curDB.gl.GetName(.SP_NOMINAL_CODE, .SP_CC_CODE, .SP_DEPT_CODE) & "</small>", .db, .cr)
                        Else
                            ImportTransSummaryNoms.AddItem(.SP_NOMINAL_CODE & "<small>, " & acc.curDB.gl.GetName(.SP_NOMINAL_CODE, .SP_CC_CODE, .SP_DEPT_CODE) & "</small>", .db, .cr)
                        End If

                        LastErrorPosition2 = "SaveTransaction stage 30 line " & NoOflines
                        If .SP_DEPT_CODE = "" Then
                            ImportTransSummaryDepts.AddItem("None", .db, .cr)
                        Else
                            ImportTransSummaryDepts.AddItem(.SP_DEPT_CODE & "<small>, " & acc.curDB.gl.lookup.department.GetName(.SP_DEPT_CODE, False) & "</small>", .db, .cr)
                        End If

                        If .SP_CC_CODE = "" Then
                            ImportTransSummaryCartage.AddItem("None", .db, .cr)
                        Else
                            ImportTransSummaryCartage.AddItem(.SP_CC_CODE & "<small>, " & acc.curDB.gl.lookup.costCentre.GetName(.SP_CC_CODE, False) & "</small>", .db, .cr)
                        End If

                        ' Only lines that are not VAT lines and have a computed tax amount are
                        ' listed in the tax summary, and only when the header has tax content.
                        If transHeader.HasTaxContent Then
                            If .isVATline = False Then
                                If .SP_TAX_AMOUNT <> 0.0# Then
                                    ImportTransSummaryTax.AddItem(.SP_TAX_CODE & "<small>, " & acc.curDB.vat.GetName(.SP_TAX_CODE) & "</small>", .SP_TAX_AMOUNT)
                                End If
                            End If
                        End If
                    End If

                    LastErrorPosition2 = "SaveTransaction stage 40 line " & NoOflines
                    ' calcuate total
                    TotalNet += .SP_NET_AMOUNT
                    TotalTax += System.Math.Abs(.SP_NET_AMOUNT)

                    NoOflines += 1
                End With
            Next

            ' Rounding to two places keeps floating-point residue, such as a tiny non-zero
            ' remainder, from being reported as an imbalance.
            TotalNet = System.Math.Round(TotalNet, 2)

            Dim ErrorText As String = ""

            LastErrorPosition2 = "SaveTransaction stage 50"

            ' dont save emptoy transactions
            If TotalTax = 0 Then
                Exit Function
            Else
                ' An imbalance is not fatal here. It is shown in the summary as an error, or, with
                ' the summary off, it is shown as a message box that stops the posting.
                If TotalNet <> 0.0# Then
                    ErrorText = "Nominal Journal does not balance by " & TotalNet
                End If
            End If

            If SW_displaySummary = True Then

                Dim summaryHTML As New HTMLSummary
                Dim summaryOptions As zWindowManager.SummaryDisplayOptionsClass

                With summaryHTML
                    LastErrorPosition2 = "SaveTransaction stage 60"
                    .StartSummary()
                    .AppendLine("<b>" & transHeader.GetNOMtype & "</b> posting into:<b>" & acc.CurrentOLECode & " - " & acc.curDB.CompanyList_Name & "</b><small>(Changed in [Setup] window)</small>")

                    If ErrorText <> "" Then
                        .AppendLine("<strong>" & ErrorText & "</strong>")
                    End If

                    .AppendLine("")
                    Dim MsgPeriodOpen As Boolean
                    Dim MsgPeriodOpen_SoftClose As Boolean

                    ' Reversing and normal or batch journals show the posting period and flag a
                    ' closed period as an error. Recurring journals list the header date followed
                    ' by every recurring date, with no period check.
                    Select Case transHeader.THJournalType
                        Case 1
                            .AppendLineWithTitle("Date:", Format(transHeader._POSTED_DATE, "dd MMM yyyy"))
                            .AppendLineWithTitle("Reversal Date:", Format(transHeader.THReversalDate, "dd MMM yyyy"))

                            .AppendLineWithTitle("Period:", acc.curDB.periods.getPeriodFromDateTxtDesc(transHeader._POSTED_DATE, SageLine200.sage200CompaniesClass.SYSModuleIDtype.NominalLedger, "dd MMM yyyy", MsgPeriodOpen, MsgPeriodOpen_SoftClose))
                            If MsgPeriodOpen = False Then
                                .AppendLine("<strong>Period is closed</strong>")
                                ErrorText = "Period is closed"
                            End If

                        Case 2
                            Dim AllDates As String = ""
                            ' Builds the date list so the last date is joined with and. For
                            ' example, a posting date P with stored dates A and B gives P, A and
                            ' B, and P with A alone gives P and A.
                            For RecNo As Long = 0 To transHeader.THRecDatesIndex - 1
                                If RecNo = transHeader.THRecDatesIndex - 1 Then
                                    AllDates = AllDates & " and " & Format(transHeader.THRecDates(RecNo), "dd MMM yyyy")
                                Else
                                    AllDates = AllDates & ", " & Format(transHeader.THRecDates(RecNo), "dd MMM yyyy")
                                End If
                            Next

                            .AppendLineWithTitle("Recurring On:", Format(transHeader._POSTED_DATE, "dd MMM yyyy") & AllDates)

                        Case Else
                            .AppendLineWithTitle("Date:", Format(transHeader._POSTED_DATE, "dd MMM yyyy"))

                            .AppendLineWithTitle("Period:", acc.curDB.periods.getPeriodFromDateTxtDesc(transHeader._POSTED_DATE, SageLine200.sage200CompaniesClass.SYSModuleIDtype.NominalLedger, "dd MMM yyyy", MsgPeriodOpen, MsgPeriodOpen_SoftClose))
                            If MsgPeriodOpen = False Then
                                .AppendLine("<strong>Period is closed</strong>")
                                ErrorText = "Period is closed"
                            End If
                    End Select

                    .AppendLine("")

                    ' The evaluation notice appears only when evaluation restrictions apply.
                    If registration.ApplyEvalRestrictions() Then
                        .AppendLine("<strong>" & EvaluationMsg & "</strong>")
                    End If

                    ImportTransSummaryNoms.GetSummaryTxt(summaryHTML, "Nominal", "Debit", "Credit")
                    LastErrorPosition2 = "SaveTransaction stage 70"

                    .AppendLine("")
                    ImportTransSummaryDepts.GetSummaryTxt(summaryHTML, "Department", "Debit", "Credit")
                    LastErrorPosition2 = "SaveTransaction stage 75"

                    .AppendLine("")
                    ImportTransSummaryCartage.GetSummaryTxt(summaryHTML, "Cost Centre", "Debit", "Credit")

                    If transHeader.HasTaxContent = True Then
                        .AppendLine("")
                        ImportTransSummaryTax.GetSummaryTxt(summaryHTML, "Tax")
                    End If

                    Dim WherePostedTxt As New wherePostedTxtClass
                    WherePostedTxt.GetPostingHelp_Noms(summaryHTML, MsgPeriodOpen, MsgPeriodOpen_SoftClose)
                    WherePostedTxt = Nothing

                    Dim BottomTxt As String = registration.profeaturesList.GetBottomRegText

                    If BottomTxt <> "" Then
                        .AppendLine(BottomTxt)
                    End If

                    .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>")

                    .EndSummary()
                End With

                LastErrorPosition2 = "SaveTransaction stage 80"
                ' The first data row is selected and the status window hidden before the summary
                ' opens, and the status window is shown again only if the user does not cancel.
                excelHelper.ActiveSheetSelectCellRef(templateStructure.PostTrans_DataStartRow, 1)
                windowManager.frmStatusTempHide()

                summaryOptions = New zWindowManager.SummaryDisplayOptionsClass

                With summaryOptions
                    .ErrorText = ErrorText
                End With

                ' The summary window decides whether to go on. CANCELALL exits at once, and only
                ' an OK result leads to posting below. Any ErrorText found above is passed in
                ' through summaryOptions.
                ReturnVal = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, False, "Post Nominal Journal Summary", summaryHTML.GetText & templateStructure.tagDefinitions.GetDevNotesIfNeedBe, summaryOptions)

                If ReturnVal = "CANCELALL" Then
                    Exit Function
                End If

                windowManager.frmStatusTempShowAgain()

            Else
                If ErrorText <> "" Then
                    MsgBox(ErrorText, MsgBoxStyle.Critical, "VALIDATION")
                    Exit Function
                End If

                ' ok
                ReturnVal = "OK"
            End If
        End If

        LastErrorPosition2 = "SaveTransaction stage 90"

        Dim EntryHasBeenPosted As Boolean = False
        If ReturnVal = "OK" Then
            validateAndConfirm = True
            ' POST
            Select Case transHeader.THJournalType
                Case 0
                    ' Create a new NormalManualJournal Primary for the current company.
                    EntryHasBeenPosted = PostTransaction_NormalJournal(TransactionStaus, NeedToResetConnection)
                Case 1
                    ' The copies are mirrored (debits become credits) and dated on the reversal
                    ' date, so the batch holds both the original entries and their reversals.
                    CopyLineWithDate(transHeader.THReversalDate, True)
                    EntryHasBeenPosted = PostTransaction_PendingBatch(TransactionStaus, NeedToResetConnection)

                Case 2
                    ' Each recurring date adds an unmirrored copy of every original line. The
                    ' originals keep the batch date. For example, three recurring dates on a
                    ' two-line journal give eight lines.
                    For RecNo As Long = 0 To transHeader.THRecDatesIndex - 1
                        CopyLineWithDate(transHeader.THRecDates(RecNo), False)
                    Next
                    EntryHasBeenPosted = PostTransaction_PendingBatch(TransactionStaus, NeedToResetConnection)

                Case 3
                    EntryHasBeenPosted = PostTransaction_PendingBatch(TransactionStaus, NeedToResetConnection)
            End Select

            LastErrorPosition2 = "SaveTransaction stage 100"

            ' Count_Add counts successful postings and Count_Error failed ones. The posting
            ' routines also raise Count_Update themselves on success.
            If EntryHasBeenPosted = True Then
                Dim cellRefOfBack As String = "POSTED"
                TransactionStaus.Count_Add += 1
                transFunctions.WriteRefToCellIfNeedBe(cellRefOfBack)
            Else
                TransactionStaus.Count_Error += 1
            End If
        End If

        LastErrorPosition2 = "SaveTransaction DONE"

    End Function

    ''' <summary>
    ''' Appends a dated copy of every line with lineReadFromData True to transLines, which includes
    ''' the VAT and contra lines. The originals are gathered into a separate dictionary first
    ''' because transLines is added to inside the copy loop, and a Dictionary cannot be changed
    ''' while it is being enumerated.
    ''' </summary>
    Sub CopyLineWithDate(THReversalDate As DateTime, OpositeSide As Boolean)

        Dim newGrouping As New Generic.Dictionary(Of Long, transLinesObj)

        For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines
            If kvp.Value.lineReadFromData = True Then
                newGrouping.Add(kvp.Key, kvp.Value)
            End If
        Next


        For Each kvp As KeyValuePair(Of Long, transLinesObj) In newGrouping

            With kvp.Value
                LastErrorPosition2 = "CopyAccrualLine stage 10 line " & .RowNumber & " copy Line"

                Dim NewLine As New transLinesObj

                NewLine.lineReadFromData = False
                NewLine.ContraLineFlg = .ContraLineFlg
                NewLine.isVATline = .isVATline
                NewLine.lineDate = THReversalDate
                NewLine.SP_DETAILS = .SP_DETAILS
                NewLine.SP_CC_CODE = .SP_CC_CODE
                NewLine.SP_DEPT_CODE = .SP_DEPT_CODE
                NewLine.SP_NOMINAL_CODE = .SP_NOMINAL_CODE
                NewLine.SP_TAX_CODE = .SP_TAX_CODE
                NewLine.SP_TaxType = .SP_TaxType
                NewLine.TaxRate = .TaxRate
                ' A mirrored copy swaps debit and credit and negates the signed amounts. For
                ' example, an original debit of 100 (net +100, db 100) gives a copy with net -100
                ' and cr 100.
                If OpositeSide Then
                    NewLine.cr = .db
                    NewLine.db = .cr
                    NewLine.SP_NET_AMOUNT = -.SP_NET_AMOUNT
                    NewLine.SP_TAX_AMOUNT = -.SP_TAX_AMOUNT
                    NewLine.VATAmount = -.VATAmount
                Else
                    NewLine.cr = .cr
                    NewLine.db = .db
                    NewLine.SP_NET_AMOUNT = .SP_NET_AMOUNT
                    NewLine.SP_TAX_AMOUNT = .SP_TAX_AMOUNT
                    NewLine.VATAmount = .VATAmount
                End If
                ' Copies leave RowNumber at 0, so POSTED is written back only to the original
                ' rows.
                transLineCount += 1
                transLines.Add(transLineCount, NewLine)

            End With
        Next

    End Sub

    ''' <summary>
    ''' Builds a pending nominal batch from transLines and then transLinesAdded and posts it. Sage
    ''' accounting exceptions that the exception handler can resolve cause the post to be tried
    ''' again. Any other failure shows a message and returns False. A successful post writes POSTED
    ''' with the batch reference to each source row.
    ''' </summary>
    Function PostTransaction_PendingBatch(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean
        LastErrorPosition2 = "PostTransaction_PendingBatch stage 1"

        PostTransaction_PendingBatch = True

        Dim LineCounter As Long = 1

        ' Create a new new Batch entry.
        Dim batchEntry As PendingNominalBatchEntry = PendingNominalBatchEntryFactory.Factory.CreateNew()

        batchEntry.BatchTitle = "PostTrans"
        ' The batch date is the header transaction date. Lines without their own lineDate take no
        ' item date of their own in AddLine.
        batchEntry.BatchDate = transHeader._POSTED_DATE
        batchEntry.JournalType = EnumJournalType.Standard

        For Each kvp As KeyValuePair(Of String, zUserDefinables.userdefinedField) In userDefinableHeader.list
            With kvp.Value
                LastErrorPosition2 = "PostTransaction_PendingBatch Setting PostTrans tag '" & kvp.Key & "' which is defined as Sage 200 fieldname '" & .SQLName & "' = " & .fieldValue
                batchEntry.Fields(.SQLName).Value = .fieldValue
            End With
        Next

        LastErrorPosition2 = "PostTransaction_PendingBatch stage 1b"
        For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines
            AddLine(batchEntry, LineCounter, kvp.Value)
            LineCounter += 1
        Next

        For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLinesAdded
            AddLine(batchEntry, LineCounter, kvp.Value)
            LineCounter += 1
        Next

        ' validate it
        Dim ActionTask As String = "Post Nominal"
        Dim ClassNameText As String = "Sage.Accounting.NominalLedger.PendingNominalBatchEntry"
        ' Registers which exceptions the handler may deal with for this batch object before
        ' posting, so HandleException below can decide whether a retry is possible.
        acc.exceptionHandler.AddAllowables(batchEntry, ClassNameText)

        ' The condition 1 = 0 is never true, so this loop repeats until Exit Do after a successful
        ' post, Continue Do after a handled exception, or a Return on failure.
        Do Until 1 = 0
            Try
                LastErrorPosition2 = "PostTransaction_PendingBatch Sage SDK Validation"

                batchEntry.Post()

                For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines
                    With kvp.Value
                        If .RowNumber > 0 Then
                            excelHelper.ActiveSheetSetCellTextRef(.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED " & batchEntry.BatchReferenceNo)
                        End If
                    End With
                Next


                TransactionStaus.Count_Update += 1

                NeedToResetConnection = True
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException

                Dim errorText As String = ""
                Dim exceptionFlag As Boolean = False
                If acc.exceptionHandler.HandleException(batchEntry, ClassNameText, ActionTask, ex, errorText, exceptionFlag, "") = False Then
                    MsgBox("Pending Batch: Transaction Posting Failed" & vbCrLf & "Sage SDK Error:" & ex.Message, MsgBoxStyle.OkOnly, ApplicationName)
                    Return False
                Else
                    ' The exception was handled, so the post is tried again with the same batch
                    ' object.
                    Continue Do
                End If

            Catch ex2 As Exception
                MsgBox("Pending Batch: Transaction Posting Failed" & vbCrLf & "Sage SDK Error:" & ex2.Message, MsgBoxStyle.OkOnly, ApplicationName)
                Return False
            End Try
            Exit Do

        Loop

    End Function

    ''' <summary>
    ''' Adds one item to the batch for the given line. The nominal combination and narrative are set
    ''' first, then the amount side from the sign of the net, the optional analysis code, the tax
    ''' code and tax type, the line date if one was set, and the line's user-defined fields.
    ''' </summary>
    Sub AddLine(ByVal batchEntry As PendingNominalBatchEntry, ByVal LineCount As Long, ByVal line As transLinesObj)
        Dim transLine As transLinesObj = line

        LastErrorPosition2 = "PostTransaction_PendingBatch stage 10 line " & LineCount

        Dim instrItem As PendingNominalBatchEntryItem = batchEntry.PendingNominalBatchItems.AddNew()

        LastErrorPosition2 = "PostTransaction_PendingBatch stage 10 line " & LineCount & " set gl and Desc"
        instrItem.NominalSpecification = acc.curDB.gl.getObjNominalSpec(transLine.SP_NOMINAL_CODE, transLine.SP_CC_CODE, transLine.SP_DEPT_CODE)
        instrItem.Narrative = transLine.SP_DETAILS
        LastErrorPosition2 = "PostTransaction_PendingBatch stage 20 line " & LineCount & " Cr/Db"

        ' A positive net is posted as a debit, and anything else, zero included, as a credit of
        ' the absolute value. For example, -75 sets CreditAmount 75.
        If transLine.SP_NET_AMOUNT > 0.0# Then
            instrItem.DebitAmount = System.Math.Abs(transLine.SP_NET_AMOUNT)
        Else
            instrItem.CreditAmount = System.Math.Abs(transLine.SP_NET_AMOUNT)
        End If

        If transLine.TransactionAnalysisCode <> "" Then
            instrItem.TransactionAnalysisCode = transLine.TransactionAnalysisCode
        End If

        LastErrorPosition2 = "PostTransaction_PendingBatch stage 30 line " & LineCount & " Set Tax Type"

        'only set vat codes if needed
        If transLine.SP_TaxType > 0 Then
            instrItem.TaxCode = acc.curDB.vat.getObjByCode(transLine.SP_TAX_CODE)
        End If

        Select Case transLine.SP_TaxType
            Case 0
                instrItem.TaxType = TaxTypeEnum.ecStandard_Rate
            Case 1
                instrItem.TaxType = TaxTypeEnum.ecReverse_Charge
            Case 2
                instrItem.TaxType = TaxTypeEnum.ecPostpone_Vat
            Case 3
                instrItem.TaxType = TaxTypeEnum.ecW_O_Tax
            Case 4
                instrItem.TaxType = TaxTypeEnum.ecIVA_Same_Basis
        End Select

        ' Only the dated copies made by CopyLineWithDate differ from the 1900-01-01 marker, so
        ' only they get their own InstrumentDate.
        If transLine.lineDate <> DateSerial(1900, 1, 1) Then
            instrItem.InstrumentDate = transLine.lineDate
        End If

        For Each kvp As KeyValuePair(Of String, zUserDefinables.userdefinedField) In line.userDefinableLines.list
            With kvp.Value

                LastErrorPosition2 = "PostTransaction_PendingBatchLine Setting PostTrans tag '" & kvp.Key & "' which is defined as Sage 200 fieldname '" & .SQLName & "' = " & .fieldValue
                instrItem.Fields(.SQLName).Value = .fieldValue
            End With
        Next

        transLine = Nothing
    End Sub

    ''' <summary>
    ''' Posts transLines as a single manual journal instrument. Each line becomes an item with the
    ''' same mapping of nominal, amount side, analysis code, tax and user fields that AddLine uses.
    ''' After Validate and Update succeed, the posting URN is written to each source row. Any
    ''' exception shows a message and returns False.
    ''' </summary>
    Function PostTransaction_NormalJournal(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean
        LastErrorPosition2 = "PostTransaction_NormalJournal stage 1"

        PostTransaction_NormalJournal = True

        Dim LineCounter As Long = 1

        ' Create a new ManualJournal Primary
        Dim instr As NominalManualJournalInstrument = NominalManualJournalInstrumentFactory.Factory.CreateNew()

        ' The batch reference and item narrative are fixed texts. Each item's own narrative is
        ' still set from its line below.
        instr.BatchReference = "Batch ref2"
        instr.InstrumentItemNarrative = "Batch ref3"
        instr.InstrumentDate = transHeader._POSTED_DATE

        For Each kvp As KeyValuePair(Of String, zUserDefinables.userdefinedField) In userDefinableHeader.list
            With kvp.Value
                LastErrorPosition2 = "PostTransaction_PendingBatch Setting PostTrans tag '" & kvp.Key & "' which is defined as Sage 200 fieldname '" & .SQLName & "' = " & .fieldValue
                instr.Fields(.SQLName).Value = .fieldValue
            End With
        Next

        For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines
            LastErrorPosition2 = "PostTransaction_NormalJournal stage 10 line " & LineCounter
            Dim instrItem As NominalJournalInstrumentItem = instr.CreateNewInstrumentItem()

            With kvp.Value

                LastErrorPosition2 = "PostTransaction_NormalJournal stage 10 line " & LineCounter & " set gl and Desc"
                instrItem.NominalSpecification = acc.curDB.gl.getObjNominalSpec(.SP_NOMINAL_CODE, .SP_CC_CODE, .SP_DEPT_CODE)
                instrItem.Narrative = .SP_DETAILS

                If .TransactionAnalysisCode <> "" Then
                    instrItem.TransactionAnalysisCode = .TransactionAnalysisCode
                End If

                LastErrorPosition2 = "PostTransaction_NormalJournal stage 20 line " & LineCounter & " Cr/Db"
                If .SP_NET_AMOUNT > 0.0# Then
                    instrItem.DebitAmount = System.Math.Abs(.SP_NET_AMOUNT)
                Else
                    instrItem.CreditAmount = System.Math.Abs(.SP_NET_AMOUNT)
                End If

                LastErrorPosition2 = "PostTransaction_NormalJournal stage 30 line " & LineCounter & " Set Tax Type"

                'only set vat codes if needed
                If .SP_TaxType > 0 Then
                    instrItem.TaxCode = acc.curDB.vat.getObjByCode(.SP_TAX_CODE)
                End If

                Select Case .SP_TaxType
                    Case 0
                        instrItem.TaxType = TaxTypeEnum.ecStandard_Rate
                    Case 1
                        instrItem.TaxType = TaxTypeEnum.ecReverse_Charge
                    Case 2
                        instrItem.TaxType = TaxTypeEnum.ecPostpone_Vat
                    Case 3
                        instrItem.TaxType = TaxTypeEnum.ecW_O_Tax
                    Case 4
                        instrItem.TaxType = TaxTypeEnum.ecIVA_Same_Basis
                End Select

                'adding user defined fields
                For Each kvpUserDefinedLine As KeyValuePair(Of String, zUserDefinables.userdefinedField) In kvp.Value.userDefinableLines.list
                    With kvpUserDefinedLine.Value

                        LastErrorPosition2 = "PostTransaction_PendingBatchLine Setting PostTrans tag '" & kvpUserDefinedLine.Key & "' which is defined as Sage 200 fieldname '" & .SQLName & "' = " & .fieldValue
                        instrItem.Fields(.SQLName).Value = .fieldValue
                    End With
                Next

            End With

            LineCounter += 1
        Next

        Try
            LastErrorPosition2 = "PostTransaction_NormalJournal Sage SDK Validation"

            ' Validate runs before Update so that a rule failure raises before anything is saved,
            ' and the same catch handles either failure.
            instr.Validate()
            instr.Update()

            For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines
                With kvp.Value
                    If .RowNumber > 0 Then
                        excelHelper.ActiveSheetSetCellTextRef(.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED " & instr.PostingReference.URN)
                    End If
                End With
            Next

            TransactionStaus.Count_Update += 1
            NeedToResetConnection = True
        Catch ex As Exception
            MsgBox("Manual Journal: Transaction Posting Failed" & vbCrLf & "Sage SDK Error:" & ex.Message, MsgBoxStyle.OkOnly, ApplicationName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' When a contra nominal is set in the header, adds one line that balances everything in
    ''' transLines so far, VAT lines included. It returns False only when lines carry both credits
    ''' and debits, because a single contra line could not offset both sides. With no contra nominal
    ''' it returns True and changes nothing.
    ''' </summary>
    Function addContraLine() As Boolean

        addContraLine = False
        LastErrorPosition2 = "addContraLine stage 1"

        If transHeader.THContraNom <> "" Then
            Dim CreditsTotal As Double = 0.0#
            Dim DebitsTotal As Double = 0.0#
            For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines

                With kvp.Value
                    CreditsTotal += .cr
                    DebitsTotal += .db
                End With
            Next

            LastErrorPosition2 = "addContraLine stage 2"

            Dim newLine As New transLinesObj

            With newLine
                Dim Dept As String = transHeader.THContraDept
                Dim CC As String = transHeader.THContraCC

                ' The contra narrative falls back to the contra nominal's name, looked up with its
                ' cost centre and department when either is set.
                If transHeader.THContraDesc = "" Then
                    If Dept <> "" Or CC <> "" Then
                        transHeader.THContraDesc = acc.curDB.gl.GetName(transHeader.THContraNom, CC, Dept)
                    Else
                        transHeader.THContraDesc = acc.curDB.gl.GetName(transHeader.THContraNom, "", "")
                    End If
                End If

                If CreditsTotal > 0.0# And DebitsTotal > 0.0# Then
                    MsgBox("When using the contra line function in the header, you should specify either Credits OR Debits column on the line of the Nominal, but not both", MsgBoxStyle.Critical, ApplicationName)
                    Exit Function
                End If

                .SP_DEPT_CODE = Dept
                .SP_CC_CODE = CC
                .SP_DETAILS = transHeader.THContraDesc
                ' The contra takes the opposite side of the totals. For example, credits of 100
                ' and 20 (with VAT) give a contra debit of 120 with net +120, while debits
                ' totalling 80 give a contra credit with net -80. If both totals are zero the
                ' contra is a zero credit.
                If CreditsTotal > 0.0# Then
                    .SP_NET_AMOUNT = CreditsTotal
                    .db = CreditsTotal
                Else
                    .SP_NET_AMOUNT = -DebitsTotal
                    .cr = DebitsTotal
                End If

                .ContraLineFlg = True

                .SP_NOMINAL_CODE = transHeader.THContraNom
                .SP_TAX_CODE = CStr(0)
            End With

            transLineCount += 1
            transLines.Add(transLineCount, newLine)

            addContraLine = True
        Else
            addContraLine = True
        End If

        LastErrorPosition2 = "addContraLine stage DONE"
    End Function

    ''' <summary>
    ''' Works out VAT for one group of lines and adds one balancing VAT line to the matching control
    ''' account. With CalcInputTax True, tax types 1 and 2 are used and the line goes to the input
    ''' tax account; with False, types 3 and 4 go to the output tax account. It returns False only
    ''' when the VAT falls on both credit and debit lines.
    ''' </summary>
    Function CalculateTax(ByVal CalcInputTax As Boolean) As Boolean

        CalculateTax = False

        If transHeader.HasTaxContent = True Then

            Dim CreditsVAT As Double = 0.0#
            Dim DebitsVAT As Double = 0.0#

            For Each kvp As KeyValuePair(Of Long, transLinesObj) In transLines

                With kvp.Value

                    Dim DoTax As Boolean = False
                    If CalcInputTax = True Then
                        If .SP_TaxType = 1 Or .SP_TaxType = 2 Then
                            DoTax = True
                        End If
                    Else
                        If .SP_TaxType = 3 Or .SP_TaxType = 4 Then
                            DoTax = True
                        End If
                    End If

                    If DoTax = True Then
                        ' Each line's tax is its signed net times its rate, with credit and debit
                        ' VAT kept apart. For example, a credit line of net -100 at 0.2 gives
                        ' SP_TAX_AMOUNT -20 and adds 20 to CreditsVAT.
                        If .TaxRate <> 0 Then
                            .SP_TAX_AMOUNT = .SP_NET_AMOUNT * .TaxRate
                            CreditsVAT += .cr * .TaxRate
                            DebitsVAT += .db * .TaxRate
                        End If

                    End If
                End With
            Next

            Dim newLine As New transLinesObj

            With newLine

                If CreditsVAT > 0.0# And DebitsVAT > 0.0# Then
                    MsgBox("When using the VAT on a line, you can only specify VAT content either Credits OR Debits column of the Nominal, but not both", MsgBoxStyle.Critical, ApplicationName)
                    Exit Function
                End If

                .SP_DETAILS = "VAT Content"
                ' The VAT line sits on the same side as the taxed lines. Credit VAT of 20 gives a
                ' VAT line with net -20 and cr 20.
                If CreditsVAT > 0.0# Then
                    .SP_NET_AMOUNT = -CreditsVAT
                    .cr = System.Math.Abs(CreditsVAT)
                Else
                    .SP_NET_AMOUNT = +DebitsVAT
                    .db = System.Math.Abs(DebitsVAT)
                End If

                transHeader.VatTotal = System.Math.Abs(.SP_NET_AMOUNT)
                .isVATline = True

                If CalcInputTax Then
                    .SP_NOMINAL_CODE = acc.curDB.gl.lookup.controlCode.GetControlAccount_InputTax()
                Else
                    .SP_NOMINAL_CODE = acc.curDB.gl.lookup.controlCode.GetControlAccount_OutputTax()
                End If
                .SP_TAX_CODE = CStr(0)

                ' A VAT line is added only when some VAT was calculated, so a pass with no
                ' matching lines leaves transLines unchanged.
                If .SP_NET_AMOUNT <> 0.0# Then
                    transLineCount += 1
                    transLines.Add(transLineCount, newLine)
                End If
            End With

            CalculateTax = True
        Else
            CalculateTax = True
        End If

    End Function

    ''' <summary>
    ''' Upper limit on recurring dates across all twelve THRecDates lists combined.
    ''' </summary>
    Const MaxNumberOfDates As Integer = 12

    ''' <summary>
    ''' Upper-case journal type code taken from the header, such as BAT, REV, REC or NOM.
    ''' </summary>
    Public PostingTypeToUsage As String = ""

    ''' <summary>
    ''' Reads one recurring-date list. It starts at the tag's header cell and goes down the column
    ''' until a blank cell or the template's delete row. Each date is appended at the shared
    ''' THRecDatesIndex. It returns False when the shared limit is reached, and True when the tag
    ''' has no header cell.
    ''' </summary>
    Function ReadTHRecDates(ByVal TagID As Long) As Boolean

        ReadTHRecDates = True
        Dim RowNo As Long = 0
        Dim ColNo As Long = 0
        Dim LastRow As Long = templateStructure.PostTrans_DeleteRow

        If transHeaderMappings.GetHeaderCell_RC_ByTagID(TagID, RowNo, ColNo) = True Then
            With transHeader

                ' A blank cell ends the list, so the dates must be in adjacent cells with no gaps.
                For RowMoving As Long = RowNo To LastRow
                    Dim CellText = excelHelper.ActiveSheetGetCellTextByRef(RowMoving, ColNo)
                    If CellText = "" Then
                        Exit For
                    End If
                    ' The cell text is converted implicitly to a DateTime.
                    Dim CellDate As DateTime = excelHelper.ActiveSheetGetCellTextByRef(RowMoving, ColNo)

                    ' THRecDatesIndex is shared by all twelve THRecDates tags, so later lists
                    ' continue after earlier ones. Once it reaches MaxNumberOfDates, no more dates
                    ' are stored and False is returned.
                    If .THRecDatesIndex >= MaxNumberOfDates Then
                        MsgBox("The maximum number of the Recurring dates is " & MaxNumberOfDates, MsgBoxStyle.Critical, ApplicationName)
                        ReadTHRecDates = False
                        Exit For
                    End If

                    .THRecDates(.THRecDatesIndex) = CellDate
                    .THRecDatesIndex += 1
                    If .THRecDatesIndex > MaxNumberOfDates Then
                        MsgBox("The maximum number of the Recurring dates is " & MaxNumberOfDates, MsgBoxStyle.Critical, ApplicationName)
                    End If
                Next
            End With
        End If
    End Function

End Class
