' Reads spreadsheet rows into project-costing adjustment lines and posts them to Sage 200 Project
' Accounting as a cost adjustment, a revenue adjustment, a revenue opening balance or a cost
' opening balance, optionally followed by a nominal manual journal. The caller first runs
' StartTransaction, which creates a fresh header and empties the line list. ImportHeaderValues
' then fixes the journal type and references, and ImportOverideHeaderonLines and Import_Line run
' for each row, each valid row adding one transLinesObj. validateAndConfirm totals the lines,
' checks balance and errors, shows a summary and sends the lines to the PostTransaction_ method
' for the journal type. The header object and the line dictionary are instance state that every
' step reads and writes, and row errors from import and from item building all add to the same
' header ErrorCount, which blocks posting.
Imports Sage.Accounting
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.Common
Imports Sage.Accounting.TaxModule
Imports Sage.ObjectStore
Imports Sage.Common.Collections.Generic

''' <summary>
''' Each instance holds one transaction at a time, and StartTransaction replaces the header and
''' empties the lines, so one instance can be reused for every transaction in a run.
''' </summary>
Public Class SageLine200jobAdj
    ''' <summary>
    ''' Shared helper used here for date validation and for writing a reference back to the sheet
    ''' once posting succeeds.
    ''' </summary>
    Dim transFunctions As New zTransactionFunctions
    Dim importType As zSage200importType

    ''' <summary>
    ''' Values common to every line of one transaction. A new instance is made per transaction, so
    ''' the flags and ErrorCount start from their defaults each time.
    ''' </summary>
    Public Class transHeaderObj
        ''' <summary>
        ''' Midnight is the default Date value, and validateAndConfirm treats exactly this value as
        ''' "no transaction date given" and refuses to continue.
        ''' </summary>
        Public _POSTED_DATE As Date = #12:00:00 AM#
        Public _INV_REF As String = ""
        Public _INV_REF2 As String = ""
        ''' <summary>
        ''' Journal kind, 0 to 3, set by ImportHeaderValues from the text COS, REV, ROP or COP, and
        ''' used to pick the posting method, the item lookup type and the summary labels.
        ''' </summary>
        Public THJournalType As Long = 0
        Public THUseJrNum As Boolean = False
        ''' <summary>
        ''' True only for journal types 0 and 1, in which case validateAndConfirm demands that the
        ''' rounded sum of all line values is zero. The opening-balance types leave it False.
        ''' </summary>
        Public mustBalnace As Boolean = False
        ''' <summary>
        ''' Set when header tag 27 starts with Y. After a successful project posting it makes
        ''' validateAndConfirm also post a nominal manual journal from the same lines.
        ''' </summary>
        Public updateNominal As Boolean = False
        ''' <summary>
        ''' Counts row errors from AddErrorToRow during import and from the item builders during
        ''' posting. Any non-zero value stops every posting method before it reaches the SDK.
        ''' </summary>
        Public ErrorCount As Long = 0


        ''' <summary>
        ''' Label used in summary titles and messages. PostTransaction_ProjAdj_NormalJournal also
        ''' tests whether it starts with "C", which holds for types 0 ("Cost Adj") and 3 ("Cost
        ''' Opening Balance").
        ''' </summary>
        Public Function GetNOMtype() As String
            Select Case THJournalType
                Case 0
                    Return "Cost Adj"
                Case 1
                    Return "Revenue Adj"
                Case 2
                    Return "Revenue Opening Balance"
                Case 3
                    Return "Cost Opening Balance"
            End Select
            Return "INVALID"
        End Function
        ''' <summary>
        ''' True for the two opening-balance types. The summary then prints an opening-balance note
        ''' instead of the nominal tables. It is separate from the updateNominal field, which comes
        ''' from the sheet.
        ''' </summary>
        Public Function doesUpdateNominal() As Boolean
            doesUpdateNominal = False
            Select Case THJournalType
                Case 2  ' REV Opening balance
                    doesUpdateNominal = True
                Case 3 ' COST Opening balance
                    doesUpdateNominal = True
            End Select
        End Function

    End Class
    ''' <summary>
    ''' one line
    ''' </summary>
    ''' <remarks></remarks>
    Public Class transLinesObj
        ''' <summary>
        ''' Narrative from tag 9. When the summary is shown, a non-project line with an empty
        ''' narrative gets the nominal account name here, and the nominal-only item builders then
        ''' post that text.
        ''' </summary>
        Public SP_DETAILS As String = ""
        ''' <summary>
        ''' When not empty, every item builder uses this text as the narrative in place of
        ''' SP_DETAILS and any prefix.
        ''' </summary>
        Public SP_DETAILSoverwrite As String = "" ' narrative to be used and no prefix.
        ''' <summary>
        ''' Passed ByRef to the project item builders, which write the prefixed narrative into this
        ''' field. The nominal journal then reads it, so it stays empty for nominal-only lines.
        ''' </summary>
        Public nomPostingDescription As String = "" 'to be put in both the Sage Line and THLID
        ''' <summary>
        ''' Nominal, cost centre and department come from tag 6 (split on "/"), from tags 8 and 25,
        ''' or, when no nominal code was given, from the project item found for tag 103.
        ''' </summary>
        Public SP_DEPT_CODE As String = ""
        Public SP_CC_CODE As String = ""
        Public SP_NOMINAL_CODE As String = ""
        Public SP_INTERNAL_REF As String = ""
        ''' <summary>
        ''' An empty project code together with a non-empty nominal code sends the line to the
        ''' nominal-only item builders. Every other line goes to the project item builders.
        ''' </summary>
        Public TLProjectCode As String = ""
        Public TLProjectItem As String = ""
        ''' <summary>
        ''' Phase title taken from "project/phase" in tag 101 or from tag 102. When it is not empty,
        ''' the item lookup adds it as a ParentProjectItemTitle filter.
        ''' </summary>
        Public TLPhaseFilter As String = ""
        Public SP_TaxType As Integer = 0
        ''' <summary>
        ''' Sheet row the line came from. It is used to write "POSTED" or "ERROR:" text back into
        ''' the posted column.
        ''' </summary>
        Public RowNumber As Integer = 0
        ''' <summary>
        ''' The sign decides the side: positive is a debit and zero or negative is a credit, both in
        ''' the summary and in the nominal journal.
        ''' </summary>
        Public valueToPost As Double = 0
        ''' <summary>
        ''' Defaults to 1 and is only replaced when the tag 105 cell is not blank.
        ''' </summary>
        Public TLQty As Double = 1
        Public lineDate As Date = DateSerial(1900, 1, 1)
        Public TLCostRate As Double = 0
        Public TLRevRate As Double = 0
        Public TLTaxAmount As Double = 0
        ''' <summary>
        ''' "0" is the default, and the nominal journal skips tax for that value. The nominal-only
        ''' builders convert this text with CShort, so it must be numeric there.
        ''' </summary>
        Public TLTaxCode As String = "0"
        ''' <summary>
        ''' Error messages for this row joined with ", " by AddErrorToRow, then written to the
        ''' posted column with an "ERROR:" prefix.
        ''' </summary>
        Public RowErrorText As String = ""
        Public RowHasError As Boolean = False

    End Class

    ''' <summary>
    ''' Nothing until StartTransaction runs. Every import and posting method reads or writes it, so
    ''' StartTransaction must come first.
    ''' </summary>
    Dim transHeader As transHeaderObj
    ''' <summary>
    ''' Lines of the current transaction, keyed by the running transLineCount. StartTransaction
    ''' clears the dictionary but leaves the counter alone, so keys keep rising across transactions
    ''' and stay unique.
    ''' </summary>
    Dim transLines As New Dictionary(Of Long, transLinesObj)
    Dim transLinesAdded As New Dictionary(Of Long, transLinesObj)
    ''' <summary>
    ''' Incremented just before each Add, so the first line ever stored gets key 1.
    ''' </summary>
    Dim transLineCount As Long = 0
    Dim transLinesAddedCount As Long = 0

    ''' <summary>
    ''' Whether validateAndConfirm shows the HTML summary dialog. It is read from setting 14 and
    ''' switched off when the user has chosen not to show the dialog again.
    ''' </summary>
    Dim SW_displaySummary As Boolean = False
    Const MaxNumberOfDates As Integer = 200
    ''' <summary>
    ''' Holds the upper-cased journal type text exactly as read from header tag 17.
    ''' </summary>
    Public PostingTypeToUsage As String = ""
    ''' <summary>
    ''' Import_Line checks this flag when the project or project item cell is blank.
    ''' </summary>
    Public SW_NominalColumnIsMapped As Boolean = False ' if TLNominalCode is mapped then do not generate error of missing project.

    ''' <summary>
    ''' Stores the import type passed in. The header and lines are created later, by
    ''' StartTransaction.
    ''' </summary>
    Public Sub New(ByVal _importType As zSage200importType)
        importType = _importType
    End Sub
    ''' <summary>
    ''' Both branches end with a brand-new header, so ErrorCount, the references, the date and the
    ''' flags from the previous transaction are dropped. The lines are then emptied so the new
    ''' transaction starts with no rows.
    ''' </summary>
    Public Sub StartTransaction()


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
    ''' this method is used to set the SW that occur once
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub startByGettingsSettings()
        SW_displaySummary = a1SheetSettings.GetSettingA1(14,
                                                        zA1SheetSettings.a1DataTypes.a1boolean,
                                                       False)


        If registration.isProVersion("Create valid Nom/Cost Centre/Department comb.", False) Then
            Dim SW As Boolean = False
            SW = a1SheetSettings.GetSettingA1(60,
                                                      zA1SheetSettings.a1DataTypes.a1boolean,
                                                      False)
            acc.curDB.gl.SW_autoCreateNomCCdepCombinations = SW

        End If

    End Sub
    ''' <summary>
    ''' validates the Header of a row and saves the common values in transHeader
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ImportHeaderValues(ByVal TransactionStaus As zSage200TransactionStatus) As Boolean
        Dim ErrorText As String = ""
        ImportHeaderValues = True

        LastErrorPosition2 = "ImportHeaderValues THDate"
        ' Header tag 16 is the transaction date. It is only validated when LastCellRef is not
        ' empty, and on failure that cell is selected for the user.
        If transHeaderMappings.IsHeaderTagIDinHeader(16) Then
            transHeader._POSTED_DATE = CDate(transHeaderMappings.GetHeaderCellValueByTagID(16))
            If transHeaderMappings.LastCellRef <> "" And
                    Not IsNothing(transHeader._POSTED_DATE) Then
                If Not transFunctions.ValidateDate("Transaction Date", transHeader._POSTED_DATE) Then ' valid date on first line.
                    ImportHeaderValues = False
                    excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                End If
            End If
        End If

        LastErrorPosition2 = "ImportHeaderValues THJournalType"
        ' The text is upper-cased before matching, so "rop" becomes "ROP", which gives journal
        ' type 2 with mustBalnace left False.
        Dim _transTypeTxt As String = UCase(transHeaderMappings.GetHeaderCellValueByTagID(17))
        PostingTypeToUsage = _transTypeTxt

        ' Cleared first so that only the two adjustment types below turn balancing on; opening
        ' balances are allowed to have a non-zero total.
        transHeader.mustBalnace = False
        Select Case _transTypeTxt
            Case "COS"
                transHeader.THJournalType = 0
                transHeader.mustBalnace = True
            Case "REV"
                transHeader.THJournalType = 1
                transHeader.mustBalnace = True
            Case "ROP"
                transHeader.THJournalType = 2 ' Revenue O/B
            Case "COP"
                transHeader.THJournalType = 3 ' COST O/B
            ' Any other text, including a blank cell, is rejected: the cell is selected, a message
            ' is shown and the function returns False.
            Case Else
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("Invalid Journal Type", MsgBoxStyle.Critical, ApplicationName)
                ImportHeaderValues = False
                Exit Function
        End Select

        LastErrorPosition2 = "ImportHeaderValues THJournalType"
        ' Tag 27 switches on the extra nominal journal when its text starts with Y, so "Y" and
        ' "yes" both count. The nominal journal does not carry tax amounts, so a mapped TLTaxCode
        ' (108) or TLTaxAmount (107) column stops the import.
        If transHeaderMappings.IsHeaderTagIDinHeader(27) Then
            Dim _tst As String = UCase(transHeaderMappings.GetHeaderCellValueByTagID(27))
            If _tst.ToUpper.StartsWith("Y") Then
                transHeader.updateNominal = True
                '  not implemented tax for Nom
                If templateStructure.tagDefinitions.GetTagColumnByID(108) > 0 Then
                    MsgBox("Sorry TAX is not implemented when Update Nominal is on.  Please remove Tag TLTaxCode", MsgBoxStyle.Critical, ApplicationName)
                    ImportHeaderValues = False
                    Exit Function
                End If
                If templateStructure.tagDefinitions.GetTagColumnByID(107) > 0 Then
                    MsgBox("Sorry TAX is not implemented when Update Nominal is on.  Please remove Tag TLTaxAmount", MsgBoxStyle.Critical, ApplicationName)
                    ImportHeaderValues = False
                    Exit Function

                End If

            End If
        End If

        LastErrorPosition2 = "ImportHeaderValues THRef"
        ' Both references fall back to "" when the cell gives Nothing, because later code joins
        ' and compares them as strings.
        transHeader._INV_REF = transHeaderMappings.GetHeaderCellValueByTagID(15)
        If IsNothing(transHeader._INV_REF) Then transHeader._INV_REF = ""
        LastErrorPosition2 = "ImportHeaderValues THRef2"
        transHeader._INV_REF2 = transHeaderMappings.GetHeaderCellValueByTagID(104)
        If IsNothing(transHeader._INV_REF2) Then transHeader._INV_REF2 = ""

        LastErrorPosition2 = "ImportHeaderValues THUseJrNum"
        ' The cell value is converted implicitly to Boolean. When True, the posting methods write
        ' the SDK journal number next to "POSTED".
        transHeader.THUseJrNum = transHeaderMappings.GetHeaderCellValueByTagID(109)


    End Function

    ''' <summary>
    ''' go thourgh the line and all oferride header, 
    ''' Set CompanyCode
    ''' set values of transHeader._POSTED_DATE, transHeader._INV_REF, transHeader._INV_REF2, 
    ''' validate Date
    ''' NOTE: IT Assumes that the other overide header has been processed, (ie from ImportHeaderValues)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ImportOverideHeaderonLines() As Boolean
        ImportOverideHeaderonLines = True
        Dim _multiCompanyCode As String = templateStructControl.GetMultiCompanyCodeFromRow(templateStructure.RowCurrent, True)
        If _multiCompanyCode <> "" Then
            Dim _errtxt As String = ""
            If acc.ChangeCompany(_multiCompanyCode, _errtxt) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                MsgBox("INVALID Company '" & _multiCompanyCode & "'", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If

        End If
        Dim cnt As Long = 0
        For Each pair As KeyValuePair(Of Long, zTagOverideHeader) In templateStructure.PointerToTagsOverideHeader

            Dim TagID As Long = pair.Key
            Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(TagID)
            ' Tags with no mapped column (ExcelColumnNo 0 or less) are skipped, so their stored
            ' HeaderValue keeps its earlier value.
            If tag.ExcelColumnNo > 0 Then
                Dim _headerValue As String = templateStructure.TagRowImportGet(TagID, False)
                pair.Value.HeaderValue = _headerValue

                Select Case tag.PostransName
                    ' Tax is not applied at header level; each line reads its own tax code from
                    ' tag 108.
                    Case "THTaxCode" ' cant handel tex at the header level (handled at the line).

                    Case "THRef"
                        transHeader._INV_REF = _headerValue

                    Case "THRef2"
                        transHeader._INV_REF2 = _headerValue

                    Case "THDate"
                        ' An invalid date selects the row's date cell and sets the result to
                        ' False, but the loop carries on through the remaining tags.
                        transHeader._POSTED_DATE = CDate(templateStructure.TagRowImportGet(TagID, False))
                        If Not transFunctions.ValidateDate("Transaction Date", transHeader._POSTED_DATE) Then ' valid date on first line.
                            excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, tag.ExcelColumnNo)
                            ImportOverideHeaderonLines = False
                        End If

                End Select
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns True when any mapped override-header tag on the current row has a non-empty value
    ''' that differs from the HeaderValue stored by ImportOverideHeaderonLines. Blank cells never
    ''' count as a change. For example, baseline "INV1" with the row holding "INV2" gives True,
    ''' while an empty cell gives False. The loop does not stop at the first difference; the result
    ''' can only move from False to True.
    ''' </summary>
    Public Function Import_ReadOverideHeaderValuesHaveChanged() As Boolean
        LastErrorPosition2 = "Import_ReadOverideHeaderValuesHaveChanged  "

        Import_ReadOverideHeaderValuesHaveChanged = False
        Dim cnt As Long = 0
        For Each pair As KeyValuePair(Of Long, zTagOverideHeader) In templateStructure.PointerToTagsOverideHeader

            Dim TagID As Long = pair.Key
            Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(TagID)
            If tag.ExcelColumnNo > 0 Then
                LastErrorPosition2 = "Import_ReadOverideHeaderValuesHaveChanged  Excel col " & tag.ExcelColumnNo
                Dim _headerValue As String = templateStructure.TagRowImportGet(TagID, False)
                If _headerValue <> "" Then

                    If pair.Value.HeaderValue <> _headerValue Then
                        Import_ReadOverideHeaderValuesHaveChanged = True
                    End If


                End If

            End If
        Next
    End Function
    ''' <summary>
    ''' Validates the Line and reads the values  (Saves it in transLines())
    ''' 
    ''' </summary>
    ''' <param name="TransactionStaus"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Import_Line(ByRef TransactionStaus As zSage200TransactionStatus, ApplEvalToLine As Boolean) As Boolean
        LastErrorPosition2 = "Import_Line stage 10 "
        Dim ErrorText As String = ""
        Import_Line = False
        ' RowNumber is set before the loop so that soft errors and later status text point to this
        ' sheet row.
        Dim _line As New transLinesObj
        _line.RowNumber = templateStructure.RowCurrent
        Dim ColCount As Long = 0
        For Each pair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            With pair.Value
                If .ProcessManuallyImport = False Then
                    If .ExcelColumnNo > 0 Then
                        LastErrorPosition2 = "Import_Line Reading " & .PostransName
                        Dim _readValue As Object = templateStructure.TagRowImportGet(pair.Value, False, False, True, False, True)
                        ErrorText = ""
                        Dim ValueOK As Boolean = True
                        Dim EvalExclude As Boolean = False
                        ' Cases run in tagList order, and some of them read fields set by earlier
                        ' tags: 102 reads the project code from 101, and 103 reads the project
                        ' code and phase and the journal type.
                        Select Case .TagID

                            Case -10

                            ' Tag 6 accepts "nominal/costcentre/department". "//" is appended so
                            ' that all three ExtractCode calls find a separator, and they read the
                            ' parts in turn. For example, "4000/CC1" becomes "4000/CC1//", giving
                            ' nominal 4000, cost centre CC1 and department "". The full original
                            ' text is validated as a whole first, and each part is stored only
                            ' after it passes.
                            Case 6
                                Dim _nomCode As String = ""
                                Dim _ccCode As String = ""
                                Dim _depCode As String = ""
                                Dim _fullCode As String = _readValue
                                If _readValue <> "" Then
                                    If InStr(CStr(_readValue), "/") > 0 Then
                                        _readValue = _readValue & "//"
                                        _nomCode = Tools.Text.ExtractCode(_readValue, True, "/")
                                        _ccCode = Tools.Text.ExtractCode(_readValue, True, "/")
                                        _depCode = Tools.Text.ExtractCode(_readValue, True, "/")
                                        ValueOK = acc.curDB.gl.validate(_fullCode, ErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "")
                                        If ValueOK Then _line.SP_NOMINAL_CODE = _nomCode
                                        If ValueOK AndAlso _ccCode <> "" Then
                                            ValueOK = acc.curDB.gl.lookup.costCentre.validate(_ccCode, ErrorText, False)
                                            If ValueOK Then _line.SP_CC_CODE = _ccCode
                                        End If
                                        If ValueOK AndAlso _depCode <> "" Then
                                            ValueOK = acc.curDB.gl.lookup.department.validate(_depCode, ErrorText, False)
                                            If ValueOK Then _line.SP_DEPT_CODE = _depCode
                                        End If
                                    Else
                                        ' Without a "/" the code is stored as it is. It is checked
                                        ' later by the GetName test after the loop.
                                        _line.SP_NOMINAL_CODE = _readValue
                                    End If
                                End If

                            Case 7
                                _line.SP_INTERNAL_REF = _readValue

                            ' Tag 8 department is validated only when it is not blank. A failure
                            ' is a hard error that abandons the row.
                            Case 8
                                If _readValue <> "" Then
                                    ValueOK = acc.curDB.gl.lookup.department.validate(CStr(_readValue), ErrorText, False)
                                    If ValueOK Then _line.SP_DEPT_CODE = _readValue
                                End If

                            ' Under evaluation the sheet narrative is replaced by fixed text.
                            Case 9
                                If ApplEvalToLine Then
                                    _line.SP_DETAILS = "PostTrans on Evaluation"
                                Else
                                    _line.SP_DETAILS = _readValue
                                End If

                            Case 11
                                _line.TLCostRate = _readValue

                            Case 12
                                _line.TLRevRate = _readValue

                            Case 13
                                _line.valueToPost = _readValue

                            ' Tags 15, 16 and 104 on a line overwrite the shared header, so when
                            ' several rows carry a value, the last row read decides the reference
                            ' or date posted for the whole transaction.
                            Case 15
                                If _readValue <> "" Then transHeader._INV_REF = _readValue

                            Case 16
                                If Not IsNothing(_readValue) Then transHeader._POSTED_DATE = CDate(_readValue)

                            Case 25
                                If _readValue <> "" Then
                                    ValueOK = acc.curDB.gl.lookup.costCentre.validate(CStr(_readValue), ErrorText, False)
                                    If ValueOK Then _line.SP_CC_CODE = _readValue
                                End If

                            ' Tags 26 to 28 are accepted here but nothing is stored for them.
                            Case 26, 27, 28

                            ' Tag 29 gives the value directly. Tag 30 is a credit amount that is
                            ' stored negated, and only when valueToPost is still 0. For example,
                            ' tag 30 = 150 with no earlier value gives -150, but it is ignored
                            ' when tag 29 already set a non-zero value.
                            Case 29
                                _line.valueToPost = _readValue

                            Case 30
                                If _line.valueToPost = 0 Then _line.valueToPost = -CDbl(_readValue)

                            Case 31
                                _line.SP_DETAILSoverwrite = _readValue

                            ' Tag 101 takes "project" or "project/phase". For example, "P100/Phase
                            ' A" gives project P100 and phase "Phase A", and the pair is checked
                            ' by validateProject_Phase. Project and phase failures are soft
                            ' errors, and the codes are stored anyway. A blank cell is a soft
                            ' "missing project" error unless the nominal column is mapped.
                            Case 101
                                If _readValue <> "" Then
                                    Dim _errTxt As String = ""
                                    If InStr(CStr(_readValue), "/", CompareMethod.Text) > 0 Then
                                        Dim _codeAndPhase As String = _readValue
                                        _readValue = Tools.Text.ExtractCode(_codeAndPhase, True, "/")
                                        Dim _phase As String = _codeAndPhase
                                        If acc.curDB.jobCosting.timesheet.ProjectTimesheetItemsAndPhases.validateProject_Phase(CStr(_readValue), _phase, _errTxt) Then
                                            _line.TLPhaseFilter = _phase
                                        Else
                                            AddErrorToRow(_line, _errTxt)
                                            _line.TLPhaseFilter = _phase
                                        End If
                                    End If
                                    ' Only projects in the LiveJobCostOnly group pass validation;
                                    ' any other project adds a row error but stays on the line.
                                    If acc.curDB.jobCosting.project.validate(_readValue, _errTxt, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobCostOnly) Then
                                        _line.TLProjectCode = _readValue
                                    Else
                                        AddErrorToRow(_line, _errTxt)
                                        _line.TLProjectCode = _readValue
                                    End If
                                Else
                                    If Not SW_NominalColumnIsMapped Then AddErrorToRow(_line, "missing project")
                                End If
                                _line.RowNumber = templateStructure.RowCurrent

                            ' The phase is validated against TLProjectCode, which holds a value
                            ' only if tag 101 was handled earlier in this loop; otherwise the
                            ' project code is "".
                            Case 102
                                If _readValue <> "" Then
                                    Dim _errTxt As String = ""
                                    If acc.curDB.jobCosting.timesheet.ProjectTimesheetItemsAndPhases.validateProject_Phase(_line.TLProjectCode, CStr(_readValue), _errTxt) Then
                                        _line.TLPhaseFilter = _readValue
                                    Else
                                        AddErrorToRow(_line, _errTxt)
                                        _line.TLPhaseFilter = _readValue
                                    End If
                                End If

                            ' Tag 103 is looked up as a cost item for journal types 0 and 3 and as
                            ' a revenue item for types 1 and 2, using the project and phase
                            ' already read. On success its nominal, cost centre and department are
                            ' used only when no nominal code came from tag 6, so an explicit
                            ' nominal wins. A blank cell is a soft "missing Project Item" error
                            ' unless the nominal column is mapped.
                            Case 103
                                If _readValue <> "" Then
                                    Dim _errTxt As String = ""
                                    Select Case transHeader.THJournalType
                                        Case 0, 3
                                            Dim _nom As String = ""
                                            Dim _cc As String = ""
                                            Dim _dep As String = ""
                                            If acc.curDB.jobCosting.projectCostItem.validateAndGetNominal(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.cost, _line.TLProjectCode, CStr(_readValue), _errTxt, _nom, _cc, _dep, _line.TLPhaseFilter) Then
                                                If _line.SP_NOMINAL_CODE = "" Then
                                                    _line.SP_NOMINAL_CODE = _nom
                                                    _line.SP_CC_CODE = _cc
                                                    _line.SP_DEPT_CODE = _dep
                                                End If
                                                _line.TLProjectItem = _readValue
                                            Else
                                                AddErrorToRow(_line, _errTxt)
                                                _line.TLProjectItem = _readValue
                                            End If
                                        Case 1, 2
                                            Dim _nom As String = ""
                                            Dim _cc As String = ""
                                            Dim _dep As String = ""
                                            If acc.curDB.jobCosting.projectCostItem.validateAndGetNominal(SageLine200jobCosting.SageLine200ProjectCostItem.costingTypes.revenue, _line.TLProjectCode, CStr(_readValue), _errTxt, _nom, _cc, _dep, _line.TLPhaseFilter) Then
                                                If _line.SP_NOMINAL_CODE = "" Then
                                                    _line.SP_NOMINAL_CODE = _nom
                                                    _line.SP_CC_CODE = _cc
                                                    _line.SP_DEPT_CODE = _dep
                                                End If
                                                _line.TLProjectItem = _readValue
                                            Else
                                                AddErrorToRow(_line, _errTxt)
                                                _line.TLProjectItem = _readValue
                                            End If
                                    End Select
                                Else
                                    If Not SW_NominalColumnIsMapped Then AddErrorToRow(_line, "missing Project Item")
                                End If

                            Case 104
                                If _readValue <> "" Then transHeader._INV_REF2 = _readValue

                            Case 105
                                ' The cell is read again as a string so that a blank quantity
                                ' keeps the default of 1 rather than becoming 0.
                                Dim _revAmount As String = CStr(templateStructure.TagRowImportGetString(105, False, False))
                                If _revAmount <> "" Then
                                    _line.TLQty = CDbl(_readValue)
                                End If

                            Case 107
                                _line.TLTaxAmount = _readValue

                            ' An invalid tax code is a soft error, and TLTaxCode keeps its "0"
                            ' default.
                            Case 108
                                If _readValue <> "" Then
                                    If acc.curDB.vat.validate(CStr(_readValue), ErrorText) = False Then
                                        excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                                        AddErrorToRow(_line, "Invalid Tax Code in TLTaxCode")
                                    Else
                                        _line.TLTaxCode = _readValue
                                    End If


                                End If

                        End Select
                        ' Hard failure: the cell address is built from the column letter and row,
                        ' so column 6 on row 12 gives "F12". The GoTo skips the remaining tags and
                        ' the Add below, so the row is not stored and the function returns False.
                        If ValueOK = False Then
                            Dim _rowloc As String = excelHelper.FuncGetColumnLetterFromNumber(pair.Value.ExcelColumnNo) & CStr(templateStructure.RowCurrent)
                            excelHelper.ActiveSheetSelectCellRange(_rowloc)
                            MsgBox(ErrorText & " in cell " & _rowloc, MsgBoxStyle.Critical, ApplicationName)
                            GoTo _ZERO_LINE
                        End If
                    End If
                    ColCount += 1
                End If
            End With
        Next
        '... must have a nominal code  (from project code or from nominal column)

        If _line.SP_NOMINAL_CODE <> "" Then
            ' do nominal Code validation
            Dim _name As String = acc.curDB.gl.GetName(_line.SP_NOMINAL_CODE, _line.SP_CC_CODE, _line.SP_DEPT_CODE)
            ' GetName returns "#INVALID" when the nominal, cost centre and department combination
            ' does not resolve. That is a hard error on the tag 6 cell, and the message tells the
            ' user how to clear cached data.
            If _name = "#INVALID" Then
                excelHelper.ActiveSheetSelectCellRange(templateStructure.tagDefinitions.GetTagColumnLetterByID(6) & CStr(templateStructure.RowCurrent))
                Import_Line = False
                MsgBox("Invalid Nominal code, or Cost Centre/Depatment combination in row " & CStr(templateStructure.RowCurrent) & " '" & _line.SP_NOMINAL_CODE & "/" & _line.SP_CC_CODE & "/" & _line.SP_DEPT_CODE & "'" & vbCrLf & vbCrLf &
                       "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option", MsgBoxStyle.Critical, ApplicationName)
                GoTo _ZERO_LINE
            End If
        End If

        ' The line is stored only after every hard check has passed; lines with soft errors are
        ' stored too, marked with RowHasError.
        transLineCount += 1
        transLines.Add(transLineCount, _line)

        Import_Line = True

        LastErrorPosition2 = "Import_Line DONE"

' Target of both hard-failure jumps. The function value is still False there, because True is only
' set after the Add.
_ZERO_LINE:

    End Function

    ''' <summary>
    ''' goes through the lines and shows summary.. 
    ''' sets TransactionStaus.Count_line = number of lines
    ''' Total Amount set 
    ''' </summary>
    ''' <param name="TransactionStatus"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function validateAndConfirm(ByRef TransactionStatus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean, EvaluationMsg As String) As Boolean
        ' Choosing "don't show again" for this template cell turns the summary off for the rest of
        ' this instance's life, or until startByGettingsSettings reads the setting again.
        If windowManager.frmSummaryDisplayIsDonShowAgain(templateStructControl.GetCurrentAlCell) Then
            SW_displaySummary = False
        End If
        LastErrorPosition2 = "SaveTransaction stage 1"
        Dim DiaResponce As String = ""
        Dim PostedOK As Boolean = False
        Dim SW_summaryHasNonProjectLines As Boolean = False
        validateAndConfirm = False
        Dim _erString As String = ""
        ' Count_line is kept by the caller. When it is 0, DiaResponce stays "" and the function
        ' returns False without posting.
        If TransactionStatus.Count_line > 0 Then
            If transHeader._POSTED_DATE = #12:00:00 AM# Then
                MsgBox("Transaction Date has not been specified!", MsgBoxStyle.Critical, ApplicationName)
                validateAndConfirm = False
                Exit Function
            End If

            LastErrorPosition2 = "SaveTransaction stage 10"
            Dim lineBalanceAmt As Double = 0
            Dim lineBalanceAmtAbs As Double = 0
            Dim linecount As Long = 1
            Dim Summary As New ImportTransSummaryProjAdj("Project/Item", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            Dim SummaryNom As New ImportTransSummaryCrDb("Nominal code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)

            Dim SummaryNomNonProj As New ImportTransSummaryCrDb("Nominal code", acc.curDB.sysSettings.DP_StockQtyMask, acc.curDB.sysSettings.DP_PriceMask)
            For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines

                Dim _line As transLinesObj = pair.Value
                ' calculate totals
                If SW_displaySummary Then

                    ' Splits a value into the debit or credit column for the summary. For example,
                    ' 100 gives (100, 0) and -40 gives (0, 40). A zero value goes to the credit
                    ' column as 0.
                    Dim _revA As Double = 0
                    Dim _revAabs As Double = 0

                    If _line.valueToPost > 0 Then
                        _revA = Math.Abs(_line.valueToPost)
                    Else
                        _revAabs = Math.Abs(_line.valueToPost)
                    End If

                    LastErrorPosition2 = "SaveTransaction stage 20 line " & linecount

                    LastErrorPosition2 = "SaveTransaction stage 30 line " & linecount
                    Dim DescNominal As String = acc.curDB.gl.GetName(_line.SP_NOMINAL_CODE, _line.SP_CC_CODE, _line.SP_DEPT_CODE)
                    If _line.TLProjectCode <> "" Then
                        ' Project lines feed both the project table, keyed by project, item and
                        ' tax code, and the nominal-from-project table. Lines with no project feed
                        ' only the non-project nominal table.
                        Summary.AddItem(_line.TLProjectCode & "\" & _line.TLProjectItem & _line.TLTaxCode, _revA, _revAabs, _line.TLQty, _line.TLTaxCode)
                        SummaryNom.AddItem(_line.SP_NOMINAL_CODE & "<small>, " & DescNominal & "</small>", _revA, _revAabs)
                    Else
                        SW_summaryHasNonProjectLines = True
                        ' This changes the narrative that the nominal-only builders post later, so
                        ' it only happens when the summary is shown.
                        If _line.SP_DETAILS = "" Then _line.SP_DETAILS = DescNominal ' if summary is seen with nominal
                        SummaryNomNonProj.AddItem(_line.SP_NOMINAL_CODE & "<small>, " & DescNominal & "</small>", _revA, _revAabs)
                    End If
                End If
                ' Soft errors from import are written to the sheet here, before any posting is
                ' attempted.
                If _line.RowHasError = True Then
                    excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & _line.RowErrorText)
                End If

                LastErrorPosition2 = "SaveTransaction stage 40 line " & linecount
                ' The signed sum is checked for balance, and the absolute sum tells whether there
                ' is anything to post at all.
                lineBalanceAmt += _line.valueToPost
                lineBalanceAmtAbs += Math.Abs(_line.valueToPost)

                linecount += 1
            Next
            ' Rounding to two places absorbs floating-point residue, so lines of 100.10 and
            ' -100.10 that sum to a tiny non-zero value still count as balanced.
            lineBalanceAmt = Math.Round(lineBalanceAmt, 2)  ' To deal with rounding issues

            LastErrorPosition2 = "SaveTransaction stage 50"
            ' If every line is zero, the function returns False with no message and posts nothing.
            If lineBalanceAmtAbs = 0 Then
                Exit Function
            End If


            ' Only the adjustment types must balance. For example, lines of 250 and -200 give
            ' "Nominal Journal does not balance by 50".
            If transHeader.mustBalnace Then
                If lineBalanceAmt <> 0 Then
                    _erString = "Nominal Journal does not balance by " & CStr(lineBalanceAmt)
                End If
            End If

            LastErrorPosition2 = "SaveTransaction stage 10"
            ' A row-error message replaces any balance message, so only one of them reaches the
            ' dialog or the message box.
            If transHeader.ErrorCount > 0 Then
                _erString = "Errors, see PtPosted column for more details..."
            End If
            If SW_displaySummary Then
                Dim HTML As New HTMLSummary
                With HTML

                    LastErrorPosition2 = "SaveTransaction stage 60"
                    .StartSummary()
                    .AppendLine("<b>" & transHeader.GetNOMtype() & "</b> posting into:<b>" & acc.CurrentOLECode & " - " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small>")

                    If _erString <> "" Then
                        .AppendLine("<strong>" & _erString & "</strong>")
                    End If
                    .AppendLine("")
                    .AppendLineWithTitle("Date:", Format(transHeader._POSTED_DATE, "dd MMM yyyy"))

                    Dim PeriodIsOpen As Boolean
                    Dim PeriodHasData As Boolean
                    ' Finds the nominal ledger period for the date and reports whether it is open
                    ' and whether it has data. A closed period sets the error text only on this
                    ' summary path.
                    Dim datestr As String = acc.curDB.periods.getPeriodFromDateTxtDesc(transHeader._POSTED_DATE, SageLine200.sage200CompaniesClass.SYSModuleIDtype.NominalLedger, "dd MMM yyyy", PeriodIsOpen, PeriodHasData)
                    .AppendLineWithTitle("Period:", datestr)
                    If PeriodIsOpen = False Then
                        .AppendLine("<strong>Period is closed</strong>")
                        _erString = "Period is closed"
                    End If
                    If transHeader.updateNominal Then
                        .AppendLine("<strong>And update Nominal Ledger</strong>")
                    End If
                    .AppendLine("")
                    If registration.ApplyEvalRestrictions() Then
                        .AppendLine("<strong>" & EvaluationMsg & "</strong>")
                    End If
                    Summary.GetSummaryTxt(HTML, "Project", "Debit", "Credit", "Qty", "TaxCode")
                    ' Opening-balance types print a note instead of the nominal tables. Otherwise,
                    ' two nominal tables are shown when some lines have no project, and one table
                    ' when all lines have a project.
                    If transHeader.doesUpdateNominal = False Then
                        If SW_summaryHasNonProjectLines Then
                            SummaryNom.GetSummaryTxt(HTML, "Nominal from Project Lines", "Debit", "Credit")
                            SummaryNomNonProj.GetSummaryTxt(HTML, "Nominal from Nominal Lines", "Debit", "Credit")

                        Else
                            SummaryNom.GetSummaryTxt(HTML, "Nominal", "Debit", "Credit")
                        End If
                    Else
                        .AppendLine("")
                        .AppendLine("Opening Balance so does not update Nominal Ledger")
                    End If

                    LastErrorPosition2 = "SaveTransaction stage 70"
                    ' Revenue adjustments (1) and revenue opening balances (2) ask the posting
                    ' help text to include the nominal section.
                    Dim includeNOM As Boolean = False
                    Select Case transHeader.THJournalType
                        Case 1
                            includeNOM = True
                        Case 2
                            includeNOM = True
                    End Select
                    Dim whereinfo As New wherePostedTxtClass
                    whereinfo.GetPostingHelp_JobADJ(HTML, includeNOM, SW_summaryHasNonProjectLines, PeriodIsOpen, PeriodHasData)
                    whereinfo = Nothing
                    Dim _bottmTxt As String = registration.profeaturesList.GetBottomRegText
                    If _bottmTxt <> "" Then
                        .AppendLine(_bottmTxt)
                    End If

                    .AppendLine("<small><b><strong>Regarding VAT Code, from Sage Help:</strong></b> The VAT Code displayed here is for information purposes only and does not affect the VAT Return, as only the Goods value is posted to your projects.   Thus is not important.</small>")
                    .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use." & "<br><br>" &
                                "This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window." & "<br><br>" &
                                "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"
                               )
                    .EndSummary()

                End With
                SummaryNom = Nothing
                SummaryNomNonProj = Nothing
                Summary = Nothing

                LastErrorPosition2 = "SaveTransaction stage 80"
                excelHelper.ActiveSheetSelectCellRef(templateStructure.PostTrans_DataStartRow, 1)
                windowManager.frmStatusTempHide()
                Dim _options As New zWindowManager.SummaryDisplayOptionsClass
                _options.ErrorText = _erString
                ' The error text goes to the dialog options, and the reply string decides what
                ' happens next. Only "OK" leads to posting.
                DiaResponce = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, False, "Post " & transHeader.GetNOMtype() & " Summary", HTML.GetText & templateStructure.tagDefinitions.GetDevNotesIfNeedBe, _options)
                ' "CANCELALL" returns straight away, so the status window hidden above is not
                ' shown again on this path.
                If DiaResponce = "CANCELALL" Then
                    validateAndConfirm = False 'we walk away and see nothing
                    Exit Function
                End If
                windowManager.frmStatusTempShowAgain()
            Else
                ' With the summary switched off, any error text stops the transaction with a
                ' message box instead of a dialog.
                If _erString <> "" Then
                    MsgBox(_erString, MsgBoxStyle.Critical, "VALIDATION")
                    Exit Function
                End If
                DiaResponce = "OK"
            End If


        End If
        LastErrorPosition2 = "SaveTransaction stage 90"
        ' Dispatch follows THJournalType as set by ImportHeaderValues. Each posting method returns
        ' False on row errors, an SDK exception, or (for the adjustment types) a non-zero goods
        ' total.
        If DiaResponce = "OK" Then
            validateAndConfirm = True
            Select Case transHeader.THJournalType
                Case 0 '"COS"
                    PostedOK = PostTransaction_CostAdj(TransactionStatus, NeedToResetConnection)
                Case 1 '"REV"
                    PostedOK = PostTransaction_RevenueAdj(TransactionStatus, NeedToResetConnection)
                Case 2 '"ROP" ' REv O/B
                    PostedOK = PostTransaction_RevO_B_Adj(TransactionStatus, NeedToResetConnection)
                Case 3 '"COP" ' COST O/B
                    PostedOK = PostTransaction_CostO_B_Adj(TransactionStatus, NeedToResetConnection)
            End Select
            If transHeader.updateNominal AndAlso PostedOK Then
                ' The nominal journal runs after the project posting because it reads
                ' nomPostingDescription, which the project item builders fill in during that
                ' posting. It is called only when the project posting succeeded, and its own
                ' return value is kept in PostedOK.
                PostedOK = PostTransaction_ProjAdj_NormalJournal(TransactionStatus, NeedToResetConnection)
            End If


            LastErrorPosition2 = "SaveTransaction stage 100"

            ' On success, the reference may be written back to the sheet, and the helper can
            ' change the "POSTED" text it is given. On failure, the error counter goes up by one
            ' for the whole transaction.
            If PostedOK Then
                Dim postedStr As String = "POSTED"

                transFunctions.WriteRefToCellIfNeedBe(postedStr) ' can change postedStr
            Else
                TransactionStatus.Count_Error += 1
            End If

        End If

        LastErrorPosition2 = "SaveTransaction DONE"
    End Function

    ''' <summary>
    ''' Posts a cost opening balance. Project lines are built into a separate cost adjustment item
    ''' collection by CreateCostOBItem, and nominal-only lines go through
    ''' CreateNominalCostOBAdjustmentItem on the coordinator. If no line has errors, the collection
    ''' is assigned to the coordinator, which is then validated and posted, and every row is marked
    ''' POSTED.
    ''' </summary>
    Public Function PostTransaction_CostO_B_Adj(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean

        LastErrorPosition2 = "PostTransaction_CostO_B_Adj stage 1"

        Dim linecount As Long = 1 ' used for line number in the error report
        Dim ErrorText As String = ""

        PostTransaction_CostO_B_Adj = True
        Dim coordinator As PCProjectCostOpeningBalance = PCProjectCostOpeningBalanceFactory.Factory.CreateNew
        ' The coordinator is cast to the shared adjustment coordinator type to set the date, both
        ' references and the journal-number switch from the header.
        CType(coordinator, PCProjectItemAdjustmentCoordinator).AdjustmentDate = transHeader._POSTED_DATE
        CType(coordinator, PCProjectItemAdjustmentCoordinator).Reference = transHeader._INV_REF
        CType(coordinator, PCProjectItemAdjustmentCoordinator).SecondReference = transHeader._INV_REF2
        CType(coordinator, PCProjectItemAdjustmentCoordinator).UseJournalNumber = transHeader.THUseJrNum

        Dim itemsc As PCProjectCostAdjustmentItems = PCProjectCostAdjustmentItemsFactory.Factory.CreateNew
        For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
            LastErrorPosition2 = "PostTransaction_CostO_B_Adj stage 10 line " & linecount
            Dim _line As transLinesObj = pair.Value
            ErrorText = ""
            ' Lines with no project but with a nominal code become nominal items. Every other
            ' line, including one with neither code, goes to the project item builder, whose
            ' failed item lookup sets ErrorText.
            If _line.TLProjectCode = "" And _line.SP_NOMINAL_CODE <> "" Then
                CreateNominalCostOBAdjustmentItem(coordinator, _line.SP_DETAILS, _line.SP_DETAILSoverwrite, _line.SP_NOMINAL_CODE, _line.SP_CC_CODE,
                                                _line.SP_DEPT_CODE, _line.valueToPost, transHeader._POSTED_DATE, _line.TLTaxCode, ErrorText)
            Else
                CreateCostOBItem(itemsc, _line.TLProjectCode, _line.TLPhaseFilter, _line.TLProjectItem, _line.SP_DETAILS, _line.SP_DETAILSoverwrite, _line.SP_NOMINAL_CODE, _line.SP_CC_CODE,
                                                _line.SP_DEPT_CODE, _line.valueToPost, transHeader._POSTED_DATE, _line.TLQty, _line.TLTaxCode,
                                                _line.TLCostRate, _line.TLRevRate, _line.TLTaxAmount, _line.nomPostingDescription, ErrorText)
            End If
            ' Only the project item builders set ErrorText; the nominal-only builders never do.
            ' Each failing line is marked and adds one to the shared ErrorCount.
            If ErrorText <> "" Then
                _line.RowHasError = True
                _line.RowErrorText = ErrorText
                transHeader.ErrorCount += 1
            End If
            linecount += 1
        Next
        ' ErrorCount also includes soft errors recorded during import, so any row error from
        ' either stage stops the posting here and is written to the posted column.
        If transHeader.ErrorCount > 0 Then
            For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
                Dim _line As transLinesObj = pair.Value
                If _line.RowHasError = True Then
                    excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & _line.RowErrorText)
                End If
            Next
            MsgBox("Failed due to final validation errors.  Check TLPosted Column", , ApplicationName)
            PostTransaction_CostO_B_Adj = False
            Exit Function

        Else
            Try
                LastErrorPosition2 = "PostTransaction_CostAdj Sage SDK Validation"
                CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems = itemsc
                CType(coordinator, PCProjectItemAdjustmentCoordinator).Validate()
                CType(coordinator, PCProjectItemAdjustmentCoordinator).Post()

                ' The update count rises by the number of lines, not by one per journal.
                TransactionStaus.Count_Update += transLines.Count
                For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines

                    Dim _line As transLinesObj = pair.Value
                    If transHeader.THUseJrNum Then
                        ' With THUseJrNum on, each row shows "POSTED" followed by the journal
                        ' number from the coordinator.
                        excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED " & CType(coordinator, PCProjectItemAdjustmentCoordinator).JournalNumber)
                    Else
                        excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED")
                    End If
                Next

                ' Items are cleared after posting, and NeedToResetConnection tells the caller to
                ' reset its connection.
                CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.Clear()
                NeedToResetConnection = True
            Catch ex As Exception

                MsgBox("Cost O/B Journal: Transaction Posting Failed" & vbCrLf & "Sage SDK Error:" & ex.Message, MsgBoxStyle.OkOnly, ApplicationName)
                PostTransaction_CostO_B_Adj = False

            End Try
        End If
    End Function


    ''' <summary>
    ''' Posts a revenue opening balance in the same way as the cost version: project lines go into a
    ''' revenue adjustment item collection through CreateRevenueOBItem, and nominal-only lines go
    ''' through CreateNominalRevtOBAdjustmentItem. It is then validated and posted, and the rows are
    ''' marked.
    ''' </summary>
    Public Function PostTransaction_RevO_B_Adj(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean

        LastErrorPosition2 = "PostTransaction_RevO_B_Adj stage 1"

        Dim linecount As Long = 1 ' used for line number in the error report
        Dim ErrorText As String = ""

        PostTransaction_RevO_B_Adj = True
        Dim coordinator As PCProjectRevenueOpeningBalance = PCProjectRevenueOpeningBalanceFactory.Factory.CreateNew
        CType(coordinator, PCProjectItemAdjustmentCoordinator).AdjustmentDate = transHeader._POSTED_DATE
        CType(coordinator, PCProjectItemAdjustmentCoordinator).Reference = transHeader._INV_REF
        CType(coordinator, PCProjectItemAdjustmentCoordinator).SecondReference = transHeader._INV_REF2
        CType(coordinator, PCProjectItemAdjustmentCoordinator).UseJournalNumber = transHeader.THUseJrNum

        Dim itemsc As PCProjectRevenueAdjustmentItems = PCProjectRevenueAdjustmentItemsFactory.Factory.CreateNew
        For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
            LastErrorPosition2 = "PostTransaction_RevO_B_Adj stage 10 line " & linecount
            Dim _line As transLinesObj = pair.Value
            ErrorText = ""
            If _line.TLProjectCode = "" And _line.SP_NOMINAL_CODE <> "" Then

                CreateNominalRevtOBAdjustmentItem(coordinator, _line.SP_DETAILS, _line.SP_DETAILSoverwrite, _line.SP_NOMINAL_CODE, _line.SP_CC_CODE,
                                                    _line.SP_DEPT_CODE, _line.valueToPost, transHeader._POSTED_DATE, _line.TLTaxCode, ErrorText)
            Else
                CreateRevenueOBItem(itemsc, _line.TLProjectCode, _line.TLPhaseFilter, _line.TLProjectItem, _line.SP_DETAILS, _line.SP_DETAILSoverwrite, _line.SP_NOMINAL_CODE, _line.SP_CC_CODE,
                                               _line.SP_DEPT_CODE, _line.valueToPost, transHeader._POSTED_DATE, _line.TLQty, _line.TLTaxCode,
                                               _line.TLCostRate, _line.TLRevRate, _line.TLTaxAmount, _line.nomPostingDescription, ErrorText)
            End If
            If ErrorText <> "" Then
                _line.RowHasError = True
                _line.RowErrorText = ErrorText
                transHeader.ErrorCount += 1
            End If
            linecount += 1
        Next
        ' Any import or build error recorded on the shared header stops the posting before the SDK
        ' is called.
        If transHeader.ErrorCount > 0 Then
            For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
                Dim _line As transLinesObj = pair.Value
                If _line.RowHasError = True Then
                    excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & _line.RowErrorText)
                End If
            Next
            MsgBox("Failed due to final validation errors.  Check TLPosted Column", , ApplicationName)
            PostTransaction_RevO_B_Adj = False
            Exit Function

        Else
            Try
                LastErrorPosition2 = "PostTransaction_CostAdj Sage SDK Validation"
                CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems = itemsc
                CType(coordinator, PCProjectItemAdjustmentCoordinator).Validate()
                CType(coordinator, PCProjectItemAdjustmentCoordinator).Post()

                ' Counts each line as an update once the coordinator has posted.
                TransactionStaus.Count_Update += transLines.Count
                For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines

                    Dim _line As transLinesObj = pair.Value
                    If transHeader.THUseJrNum Then
                        excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED " & CType(coordinator, PCProjectItemAdjustmentCoordinator).JournalNumber)
                    Else
                        excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED")
                    End If
                Next

                CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.Clear()
                NeedToResetConnection = True
            Catch ex As Exception

                MsgBox("Rev O/B Journal: Transaction Posting Failed" & vbCrLf & "Sage SDK Error:" & ex.Message, MsgBoxStyle.OkOnly, ApplicationName)
                PostTransaction_RevO_B_Adj = False

            End Try
        End If
    End Function

    ''' <summary>
    ''' Posts a revenue adjustment. Both project and nominal-only items are added straight to the
    ''' coordinator's item list through AddNew. The SDK total goods value must then be exactly zero
    ''' before Post is called.
    ''' </summary>
    Public Function PostTransaction_RevenueAdj(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean

        LastErrorPosition2 = "PostTransaction_RevenueAdj stage 1"

        Dim linecount As Long = 1 ' used for line number in the error report
        Dim ErrorText As String = ""

        PostTransaction_RevenueAdj = True
        Dim coordinator As PCProjectRevenueAdjustment = PCProjectRevenueAdjustmentFactory.Factory.CreateNew
        CType(coordinator, PCProjectItemAdjustmentCoordinator).AdjustmentDate = transHeader._POSTED_DATE
        CType(coordinator, PCProjectItemAdjustmentCoordinator).Reference = transHeader._INV_REF
        CType(coordinator, PCProjectItemAdjustmentCoordinator).SecondReference = transHeader._INV_REF2
        CType(coordinator, PCProjectItemAdjustmentCoordinator).UseJournalNumber = transHeader.THUseJrNum

        For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
            LastErrorPosition2 = "PostTransaction_RevenueAdj stage 10 line " & linecount
            Dim _line As transLinesObj = pair.Value
            ErrorText = ""
            ' Routing rule: a line with no project but with a nominal code becomes a nominal item
            ' that offsets the project items.
            If _line.TLProjectCode = "" And _line.SP_NOMINAL_CODE <> "" Then
                CreateNominalRevAdjustmentItem(coordinator, _line.SP_DETAILS, _line.SP_DETAILSoverwrite, _line.SP_NOMINAL_CODE, _line.SP_CC_CODE,
                                                _line.SP_DEPT_CODE, _line.valueToPost, transHeader._POSTED_DATE, _line.TLTaxCode, ErrorText)
            Else
                CreateRevenueAdjustmentItem(coordinator, _line.TLProjectCode, _line.TLPhaseFilter, _line.TLProjectItem, _line.SP_DETAILS, _line.SP_DETAILSoverwrite, _line.SP_NOMINAL_CODE, _line.SP_CC_CODE,
                                                _line.SP_DEPT_CODE, _line.valueToPost, transHeader._POSTED_DATE, _line.TLQty, _line.TLTaxCode,
                                                _line.TLTaxAmount, _line.nomPostingDescription, ErrorText)
            End If
            If ErrorText <> "" Then
                _line.RowHasError = True
                _line.RowErrorText = ErrorText
                transHeader.ErrorCount += 1
            End If
            linecount += 1
        Next
        ' Row errors from import or from the project item lookup stop the posting before the goods
        ' total is checked.
        If transHeader.ErrorCount > 0 Then
            For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
                Dim _line As transLinesObj = pair.Value
                If _line.RowHasError = True Then
                    excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & _line.RowErrorText)
                End If
            Next
            MsgBox("Failed due to final validation errors.  Check TLPosted Column", , ApplicationName)
            PostTransaction_RevenueAdj = False
            Exit Function

        Else
            Try
                LastErrorPosition2 = "PostTransaction_CostAdj Sage SDK Validation"
                ' For example, a project item of 500 and a nominal item of -500 total 0 and are
                ' posted. A single item of 500 is refused, the items are cleared and False is
                ' returned.
                If CDec(CType(coordinator, PCProjectItemAdjustmentCoordinator).TotalGoodsValue) <> 0 Then

                    MsgBox("The adjustment cannot be posted as the total goods values is not zero.", , ApplicationName)
                    PostTransaction_RevenueAdj = False

                    CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.Clear()

                Else
                    CType(coordinator, PCProjectItemAdjustmentCoordinator).Post()

                    TransactionStaus.Count_Update += transLines.Count
                    For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
                        Dim _line As transLinesObj = pair.Value
                        If transHeader.THUseJrNum Then
                            excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED " & CType(coordinator, PCProjectItemAdjustmentCoordinator).JournalNumber)
                        Else
                            excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED")
                        End If
                    Next

                    CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.Clear()
                End If
                ' This is set on both branches inside the Try, including when posting was refused
                ' because of the goods total.
                NeedToResetConnection = True
            Catch ex As Exception

                MsgBox("Revenue Adj Journal: Transaction Posting Failed" & vbCrLf & "Sage SDK Error:" & ex.Message, MsgBoxStyle.OkOnly, ApplicationName)
                PostTransaction_RevenueAdj = False

            End Try
        End If
    End Function

    ''' <summary>
    ''' Posts a cost adjustment in the same pattern as the revenue adjustment. Project items come
    ''' from CreateCostAdjustmentItem and nominal items from CreateNominalCostAdjustmentItem, all
    ''' added through AddNew, and the goods total must be zero before Post.
    ''' </summary>
    Public Function PostTransaction_CostAdj(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean
        ' must balance
        LastErrorPosition2 = "PostTransaction_CostAdj stage 1"

        Dim linecount As Long = 1 ' used for line number in the error report
        Dim ErrorText As String = ""

        PostTransaction_CostAdj = True 'true until false
        Dim coordinator As PCProjectCostAdjustment = PCProjectCostAdjustmentFactory.Factory.CreateNew
        CType(coordinator, PCProjectItemAdjustmentCoordinator).AdjustmentDate = transHeader._POSTED_DATE
        CType(coordinator, PCProjectItemAdjustmentCoordinator).Reference = transHeader._INV_REF
        CType(coordinator, PCProjectItemAdjustmentCoordinator).SecondReference = transHeader._INV_REF2
        CType(coordinator, PCProjectItemAdjustmentCoordinator).UseJournalNumber = transHeader.THUseJrNum
        For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
            LastErrorPosition2 = "PostTransaction_CostAdj stage 10 line " & linecount
            Dim _line As transLinesObj = pair.Value
            ErrorText = ""
            If _line.TLProjectCode = "" And _line.SP_NOMINAL_CODE <> "" Then
                CreateNominalCostAdjustmentItem(coordinator, _line.SP_DETAILS, _line.SP_DETAILSoverwrite, _line.SP_NOMINAL_CODE, _line.SP_CC_CODE,
                                                _line.SP_DEPT_CODE, _line.valueToPost, transHeader._POSTED_DATE, _line.TLTaxCode, ErrorText)
            Else
                CreateCostAdjustmentItem(coordinator, _line.TLProjectCode, _line.TLPhaseFilter, _line.TLProjectItem, _line.SP_DETAILS, _line.SP_DETAILSoverwrite, _line.SP_NOMINAL_CODE, _line.SP_CC_CODE,
                                                _line.SP_DEPT_CODE, _line.valueToPost, transHeader._POSTED_DATE, _line.TLQty, _line.TLTaxCode,
                                                _line.TLTaxAmount, _line.nomPostingDescription, ErrorText)
            End If
            If ErrorText <> "" Then
                _line.RowHasError = True
                _line.RowErrorText = ErrorText
                transHeader.ErrorCount += 1
            End If
            linecount += 1
        Next
        If transHeader.ErrorCount > 0 Then
            For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
                Dim _line As transLinesObj = pair.Value
                If _line.RowHasError = True Then
                    excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "ERROR:" & _line.RowErrorText)
                End If
            Next
            MsgBox("Failed due to final validation errors.  Check TLPosted Column", , ApplicationName)
            PostTransaction_CostAdj = False
            Exit Function

        Else
            Try
                LastErrorPosition2 = "PostTransaction_CostAdj Sage SDK Validation"
                ' A non-zero total goods value refuses the posting and clears the items, so
                ' nothing half-built stays on the coordinator.
                If CDec(CType(coordinator, PCProjectItemAdjustmentCoordinator).TotalGoodsValue) <> 0 Then
                    MsgBox("The adjustment cannot be posted as the total goods values is not zero.", , ApplicationName)
                    PostTransaction_CostAdj = False
                    CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.Clear()
                Else
                    CType(coordinator, PCProjectItemAdjustmentCoordinator).Post()
                    TransactionStaus.Count_Update += transLines.Count

                    For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
                        Dim _line As transLinesObj = pair.Value
                        ' Only rows with a positive row number get status text written to the
                        ' sheet.
                        If _line.RowNumber > 0 Then
                            If transHeader.THUseJrNum Then
                                excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED " & CType(coordinator, PCProjectItemAdjustmentCoordinator).JournalNumber)
                            Else
                                excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED")
                            End If
                        End If
                    Next


                    CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.Clear()
                End If
                NeedToResetConnection = True
            Catch ex As Exception

                MsgBox("Cost Adj Journal: Transaction Posting Failed" & vbCrLf & "Sage SDK Error:" & ex.Message, MsgBoxStyle.OkOnly, ApplicationName)

                PostTransaction_CostAdj = False

            End Try

        End If
    End Function

    ''' <summary>
    ''' The item is created through AddNew before the project item is looked up. The lookup queries
    ''' the cost summary views, grouped by item within project and filtered by project code, by
    ''' phase title when one is given, and by item code; the first match's PCProjectItemID then
    ''' fetches the cost item. On no match, ErrorText is set and False is returned. The caller
    ''' checks only ErrorText.
    ''' </summary>
    Private Function CreateCostAdjustmentItem(coordinator As PCProjectCostAdjustment, projectCode As String,
                                              PhaseFilter As String,
                                              costItem As String, narrative As String, narrativeOverwrite As String, accountReference As String,
                costCentre As String, department As String, goodsValue As Decimal, transactionDate As Date, Qty As Double,
                 TaxCode As String, TaxValue As Double, ByRef nomPostingDescription As String, ByRef ErrorText As String) As Boolean
        Dim item As PCProjectAdjustmentItem = CType(CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.AddNew(), PCProjectAdjustmentItem)
        item.Project = PCProjectFactory.Factory.Fetch(projectCode)

        Dim revenues As PCCostRevenueSummaryViews =
                    PCCostRevenueSummaryViews.CreateNew(
                        CostRevenueAnalysisEnum.Costs,
                        ProjectEnquiryGroupingEnum.ItemWithinProject)

        ' Persistent object collection QueryMembers property gives us access to the QueryMembers object, through
        ' which filters can be applied to the collections Query object.

        revenues.Query.Filters.Add(New Filter("ParentProjectItemCode", projectCode))
        If PhaseFilter <> "" Then
            revenues.Query.Filters.Add(New Filter("ParentProjectItemTitle", PhaseFilter))
        End If
        revenues.Query.Filters.Add(New Filter("ProjectItemCode", costItem))

        revenues.Find()
        Dim pcPcCostRevenueSummaryView As PCCostRevenueSummaryView = revenues.First

        ' Narrative rule: the overwrite text wins; otherwise "PCA / project / item", with " /
        ' narrative" added when a narrative exists. For example, P100, LAB and "March" give "PCA /
        ' P100 / LAB / March". The result is also written back ByRef for the nominal journal.
        If Not IsNothing(pcPcCostRevenueSummaryView) Then
            item.ProjectCostItem = PCProjectCostItemFactory.Factory.Fetch(pcPcCostRevenueSummaryView.PCProjectItemID)

            If narrativeOverwrite <> "" Then
                nomPostingDescription = narrativeOverwrite
            Else
                If narrative = "" Then
                    nomPostingDescription = "PCA / " & projectCode & " / " & costItem
                Else
                    nomPostingDescription = "PCA / " & projectCode & " / " & costItem & " / " & narrative
                End If
            End If
            item.Narrative = nomPostingDescription
            item.TransactionDate = transactionDate
            Dim nominalSpecification As NominalSpecification = nominalSpecificationFactory.Factory.CreateNew(accountReference, costCentre, department)
            item.NominalSpecification = nominalSpecification
            ' CalculateRetainingGoodsValue is called after GoodsValue is set and before quantity
            ' and tax.
            item.GoodsValue = goodsValue
            item.CalculateRetainingGoodsValue()
            item.Quantity = CDec(Qty)
            item.TaxCode = acc.curDB.vat.getObjByCode(TaxCode)
            ' Tax value is set only when non-zero, so a zero amount leaves whatever value the SDK
            ' works out for the tax code.
            If TaxValue <> 0 Then
                item.TaxValue = CDec(TaxValue)
            End If
            Return True
        Else
            ErrorText = "Cannot add line.  ProjectItem must be invalid for Project,Item combination if specified."

            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds an item with no project, carrying only a nominal account, date, tax code and goods
    ''' value. The narrative is the overwrite text or the line detail, with no prefix. ErrorText is
    ''' never set, and the item is returned as the untyped result, which the caller ignores.
    ''' </summary>
    Public Function CreateNominalCostAdjustmentItem(coordinator As PCProjectCostAdjustment, narrative As String, narrativeOverwrite As String, accountReference As String, costCentre As String,
          Department As String, goodsValue As Decimal, transactionDate As Date, TaxCode As String, ByRef ErrorText As String)
        ' add a normal journal to an adjustment coordinator.
        ' to balance the created project cost adjustment items.
        ' used when we need to balance a jobcost adjustment and doesn't have a project reference
        If narrativeOverwrite <> "" Then
            narrative = narrativeOverwrite
        End If


        Dim item As PCProjectAdjustmentItem = CType(CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.AddNew(), PCProjectAdjustmentItem)
        item.Narrative = narrative
        item.TransactionDate = transactionDate

        Dim nominalSpecification As NominalSpecification = nominalSpecificationFactory.Factory.CreateNew(accountReference, costCentre, Department)
        item.NominalSpecification = nominalSpecification

        ' The tax code text is converted with CShort, so the default "0" fetches tax code 0.
        item.TaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(CShort(TaxCode))

        item.GoodsValue = goodsValue

        Return item
    End Function
    ''' <summary>
    ''' Nominal-only item for a cost opening balance, built the same way as the cost adjustment
    ''' version but added to the opening-balance coordinator's list.
    ''' </summary>
    Public Function CreateNominalCostOBAdjustmentItem(coordinator As PCProjectCostOpeningBalance, narrative As String, narrativeOverwrite As String, accountReference As String, costCentre As String,
    Department As String, goodsValue As Decimal, transactionDate As Date, TaxCode As String, ByRef ErrorText As String)
        If narrativeOverwrite <> "" Then
            narrative = narrativeOverwrite
        End If
        Dim item As PCProjectAdjustmentItem = CType(CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.AddNew(), PCProjectAdjustmentItem)
        item.Narrative = narrative
        item.TransactionDate = transactionDate
        Dim nominalSpecification As NominalSpecification = nominalSpecificationFactory.Factory.CreateNew(accountReference, costCentre, Department)
        item.NominalSpecification = nominalSpecification
        item.TaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(CShort(TaxCode))
        item.GoodsValue = goodsValue
        Return item
    End Function
    ''' <summary>
    ''' Nominal-only item for a revenue adjustment. The revenue adjustment poster adds these to
    ''' balance the project revenue items, so the goods total can reach zero.
    ''' </summary>
    Public Function CreateNominalRevAdjustmentItem(coordinator As PCProjectRevenueAdjustment, narrative As String, narrativeOverwrite As String, accountReference As String, costCentre As String,
        Department As String, goodsValue As Decimal, transactionDate As Date, TaxCode As String, ByRef ErrorText As String)
        If narrativeOverwrite <> "" Then
            narrative = narrativeOverwrite
        End If

        Dim item As PCProjectAdjustmentItem = CType(CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.AddNew(), PCProjectAdjustmentItem)
        item.Narrative = narrative
        item.TransactionDate = transactionDate
        Dim nominalSpecification As NominalSpecification = nominalSpecificationFactory.Factory.CreateNew(accountReference, costCentre, Department)
        item.NominalSpecification = nominalSpecification
        item.TaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(CShort(TaxCode))
        item.GoodsValue = goodsValue
        Return item
    End Function
    ''' <summary>
    ''' Nominal-only item for a revenue opening balance, built with the same steps and narrative
    ''' rule as the other nominal-only builders.
    ''' </summary>
    Public Function CreateNominalRevtOBAdjustmentItem(coordinator As PCProjectRevenueOpeningBalance, narrative As String, narrativeOverwrite As String, accountReference As String, costCentre As String,
        Department As String, goodsValue As Decimal, transactionDate As Date, TaxCode As String, ByRef ErrorText As String)
        If narrativeOverwrite <> "" Then
            narrative = narrativeOverwrite
        End If

        Dim item As PCProjectAdjustmentItem = CType(CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.AddNew(), PCProjectAdjustmentItem)
        item.Narrative = narrative
        item.TransactionDate = transactionDate
        Dim nominalSpecification As NominalSpecification = nominalSpecificationFactory.Factory.CreateNew(accountReference, costCentre, Department)
        item.NominalSpecification = nominalSpecification
        item.TaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(CShort(TaxCode))
        item.GoodsValue = goodsValue
        Return item
    End Function
    ''' <summary>
    ''' Same steps as CreateCostAdjustmentItem, but the lookup uses the revenue summary views and
    ''' the narrative prefix is "PRA". There is no CalculateRetainingGoodsValue call. As with the
    ''' cost version, the item is already in the coordinator's list when a failed lookup sets
    ''' ErrorText.
    ''' </summary>
    Private Function CreateRevenueAdjustmentItem(coordinator As PCProjectRevenueAdjustment, projectCode As String,
                                                 PhaseFilter As String,
                                                 costItem As String, narrative As String, narrativeOverwrite As String, accountReference As String,
                                                 costCentre As String, department As String, goodsValue As Decimal, transactionDate As Date, Qty As Double,
                                                 TaxCode As String, TaxValue As Double, ByRef nomPostingDescription As String, ByRef ErrorText As String) As Boolean
        Dim item As PCProjectAdjustmentItem = CType(CType(coordinator, PCProjectItemAdjustmentCoordinator).ProjectAdjustmentItems.AddNew(), PCProjectAdjustmentItem)
        item.Project = PCProjectFactory.Factory.Fetch(projectCode)

        Dim revenues As PCCostRevenueSummaryViews =
                    PCCostRevenueSummaryViews.CreateNew(
                        CostRevenueAnalysisEnum.Revenues,
                        ProjectEnquiryGroupingEnum.ItemWithinProject)

        ' Persistent object collection QueryMembers property gives us access to the QueryMembers object, through
        ' which filters can be applied to the collections Query object.
        revenues.Query.Filters.Add(New Filter("ParentProjectItemCode", projectCode))
        If PhaseFilter <> "" Then
            revenues.Query.Filters.Add(New Filter("ParentProjectItemTitle", PhaseFilter))
        End If
        revenues.Query.Filters.Add(New Filter("ProjectItemCode", costItem))

        revenues.Find()
        Dim pcPcRevenueSummaryView As PCCostRevenueSummaryView = revenues.First
        If Not IsNothing(pcPcRevenueSummaryView) Then
            item.ProjectCostItem = PCProjectCostItemFactory.Factory.Fetch(pcPcRevenueSummaryView.PCProjectItemID)
            ' For example, P100 and item FEES with no narrative give "PRA / P100 / FEES".
            If narrativeOverwrite <> "" Then
                nomPostingDescription = narrativeOverwrite
            Else
                If narrative = "" Then
                    nomPostingDescription = "PRA / " & projectCode & " / " & costItem
                Else
                    nomPostingDescription = "PRA / " & projectCode & " / " & costItem & " / " & narrative
                End If
            End If
            item.Narrative = nomPostingDescription
            item.TransactionDate = transactionDate
            Dim nominalSpecification As NominalSpecification = nominalSpecificationFactory.Factory.CreateNew(accountReference, costCentre, department)
            item.NominalSpecification = nominalSpecification
            item.GoodsValue = goodsValue
            item.Quantity = CDec(Qty)
            item.TaxCode = acc.curDB.vat.getObjByCode(TaxCode)
            If TaxValue <> 0 Then
                item.TaxValue = CDec(TaxValue)
            End If
            Return True

        Else
            ErrorText = "Cannot add line.  ProjectItem must be invalid for Project,Item combination if specified."
            Return False
        End If
    End Function
    ''' <summary>
    ''' Unlike the AddNew builders, this creates a free-standing revenue adjustment item and adds it
    ''' to the supplied collection only after the lookup succeeds, so a failed line leaves the
    ''' collection unchanged. The narrative prefix is "Rev O/B".
    ''' </summary>
    Private Function CreateRevenueOBItem(items As PCProjectRevenueAdjustmentItems, projectCode As String,
                                                 PhaseFilter As String,
                                                 costItem As String, narrative As String, narrativeOverwrite As String, accountReference As String,
                                                 costCentre As String, department As String, goodsValue As Decimal, transactionDate As Date, Qty As Double,
                                                 TaxCode As String, CostRate As Double, RevRate As Double, TaxValue As Double, ByRef nomPostingDescription As String, ByRef ErrorText As String) As Boolean
        Dim item As PCProjectRevenueAdjustmentItem = PCProjectRevenueAdjustmentItemFactory.Factory.CreateNew
        item.Project = PCProjectFactory.Factory.Fetch(projectCode)

        Dim revenues As PCCostRevenueSummaryViews =
                    PCCostRevenueSummaryViews.CreateNew(
                        CostRevenueAnalysisEnum.Revenues,
                        ProjectEnquiryGroupingEnum.ItemWithinProject)

        ' Persistent object collection QueryMembers property gives us access to the QueryMembers object, through
        ' which filters can be applied to the collections Query object.
        revenues.Query.Filters.Add(New Filter("ParentProjectItemCode", projectCode))
        If PhaseFilter <> "" Then
            revenues.Query.Filters.Add(New Filter("ParentProjectItemTitle", PhaseFilter))
        End If
        revenues.Query.Filters.Add(New Filter("ProjectItemCode", costItem))

        revenues.Find()
        Dim pcPcRevenueSummaryView As PCCostRevenueSummaryView = revenues.First
        If Not IsNothing(pcPcRevenueSummaryView) Then
            item.ProjectCostItem = PCProjectCostItemFactory.Factory.Fetch(pcPcRevenueSummaryView.PCProjectItemID)
            If narrativeOverwrite <> "" Then
                nomPostingDescription = narrativeOverwrite
            Else
                If narrative = "" Then
                    nomPostingDescription = "Rev O/B / " & projectCode & " / " & costItem
                Else
                    nomPostingDescription = "Rev O/B / " & projectCode & " / " & costItem & " / " & narrative
                End If
            End If
            item.Narrative = nomPostingDescription
            item.TransactionDate = transactionDate
            Dim nominalSpecification As NominalSpecification = nominalSpecificationFactory.Factory.CreateNew(accountReference, costCentre, department)
            item.NominalSpecification = nominalSpecification
            item.GoodsValue = goodsValue
            item.Quantity = CDec(Qty)
            item.TaxCode = acc.curDB.vat.getObjByCode(TaxCode)
            If TaxValue <> 0 Then
                item.TaxValue = CDec(TaxValue)
            End If
            ' Adding the item last means only fully set-up items reach the collection that
            ' PostTransaction_RevO_B_Adj later assigns to the coordinator.
            items.Add(item)
            Return True

        Else
            ErrorText = "Cannot add line.  ProjectItem must be invalid for Project,Item combination if specified."
            Return False
        End If
    End Function
    ''' <summary>
    ''' Cost opening-balance item. It is built like CreateRevenueOBItem but looked up against cost
    ''' views with the "Cost O/B" prefix, and it also carries the cost and charge rates. It is added
    ''' to the collection only on success.
    ''' </summary>
    Private Function CreateCostOBItem(items As PCProjectCostAdjustmentItems, projectCode As String,
    PhaseFilter As String,
                                               costItem As String, narrative As String, narrativeOverwrite As String, accountReference As String,
                                               costCentre As String, department As String, goodsValue As Decimal, transactionDate As Date, Qty As Double,
                                                TaxCode As String, CostRate As Double, RevRate As Double, TaxValue As Double, ByRef nomPostingDescription As String, ByRef ErrorText As String) As Boolean
        Dim item As PCProjectCostAdjustmentItem = PCProjectCostAdjustmentItemFactory.Factory.CreateNew
        item.Project = PCProjectFactory.Factory.Fetch(projectCode)

        Dim revenues As PCCostRevenueSummaryViews =
                    PCCostRevenueSummaryViews.CreateNew(
                        CostRevenueAnalysisEnum.Costs,
                        ProjectEnquiryGroupingEnum.ItemWithinProject)

        ' Persistent object collection QueryMembers property gives us access to the QueryMembers object, through
        ' which filters can be applied to the collections Query object.
        revenues.Query.Filters.Add(New Filter("ParentProjectItemCode", projectCode))
        If PhaseFilter <> "" Then
            revenues.Query.Filters.Add(New Filter("ParentProjectItemTitle", PhaseFilter))
        End If
        revenues.Query.Filters.Add(New Filter("ProjectItemCode", costItem))

        revenues.Find()
        Dim pcPcRevenueSummaryView As PCCostRevenueSummaryView = revenues.First
        If Not IsNothing(pcPcRevenueSummaryView) Then
            item.ProjectCostItem = PCProjectCostItemFactory.Factory.Fetch(pcPcRevenueSummaryView.PCProjectItemID)
            If narrativeOverwrite <> "" Then
                nomPostingDescription = narrativeOverwrite
            Else
                If narrative = "" Then
                    nomPostingDescription = "Cost O/B / " & projectCode & " / " & costItem
                Else
                    nomPostingDescription = "Cost O/B / " & projectCode & " / " & costItem & " / " & narrative
                End If
            End If
            item.Narrative = nomPostingDescription
            item.TransactionDate = transactionDate
            Dim nominalSpecification As NominalSpecification = nominalSpecificationFactory.Factory.CreateNew(accountReference, costCentre, department)
            item.NominalSpecification = nominalSpecification
            item.GoodsValue = goodsValue
            item.Quantity = CDec(Qty)
            ' Rates are set only when non-zero, so a blank rate leaves the SDK default in place.
            If CostRate <> 0 Then
                item.CostRate = CDec(CostRate)
            End If
            If RevRate <> 0 Then
                item.ChargeRate = CDec(RevRate)
            End If
            item.TaxCode = acc.curDB.vat.getObjByCode(TaxCode)
            If TaxValue <> 0 Then
                item.TaxValue = CDec(TaxValue)
            End If

            ' Overhead uplift is forced to zero so the opening balance posts exactly the goods
            ' value given.
            item.OverheadUpliftRate = 0
            item.OverheadUpliftValue = 0
            items.Add(item)
            Return True

        Else
            ErrorText = "Cannot add line.  ProjectItem must be invalid for Project,Item combination if specified."
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds one nominal manual journal with a single item per line. The batch reference and
    ''' instrument narrative both come from the first reference, and each item narrative comes from
    ''' nomPostingDescription. Validate and then Update post it, and every row is marked with the
    ''' posting URN. validateAndConfirm calls it only after a successful project posting, which this
    ''' method does not undo if it fails.
    ''' </summary>
    Public Function PostTransaction_ProjAdj_NormalJournal(ByRef TransactionStaus As zSage200TransactionStatus, ByRef NeedToResetConnection As Boolean) As Boolean

        ' this is to post on a adjuster only with a NORMAL Journal
        'Do Not update Project costing, but update Nominal.

        LastErrorPosition2 = "PostTransaction_ProjAdj_NormalJournal stage 1"

        Dim linecount As Long = 1 ' used for line number in the error report

        PostTransaction_ProjAdj_NormalJournal = True

        Dim instrument As NominalManualJournalInstrument = NominalManualJournalInstrumentFactory.Factory.CreateNew()
        instrument.BatchReference = transHeader._INV_REF
        instrument.InstrumentItemNarrative = transHeader._INV_REF
        instrument.InstrumentDate = transHeader._POSTED_DATE

        For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
            LastErrorPosition2 = "PostTransaction_ProjAdj_NormalJournal stage 10 line " & linecount

            Dim item As NominalJournalInstrumentItem = instrument.CreateNewInstrumentItem()
            Dim _line As transLinesObj = pair.Value

            LastErrorPosition2 = "PostTransaction_ProjAdj_NormalJournal stage 10 line " & linecount & " set gl and Desc"
            ' The nominal specification is built from the line's nominal, cost centre and
            ' department, which Import_Line has already checked with GetName.
            item.NominalSpecification = acc.curDB.gl.getObjNominalSpec(_line.SP_NOMINAL_CODE, _line.SP_CC_CODE, _line.SP_DEPT_CODE)

            ' Nominal-only lines never have nomPostingDescription filled in, so their journal
            ' items get an empty narrative.
            item.Narrative = _line.nomPostingDescription
            LastErrorPosition2 = "PostTransaction_ProjAdj_NormalJournal stage 20 line " & linecount & " Cr/Db"
            ' Positive values are debits. Zero or negative values are credits of the absolute
            ' value; for example, -75 gives a credit of 75 and 0 gives a credit of 0.
            If _line.valueToPost > 0 Then
                item.DebitAmount = CDec(Math.Abs(_line.valueToPost))
            Else
                item.CreditAmount = CDec(Math.Abs(_line.valueToPost))
            End If
            LastErrorPosition2 = "PostTransaction_ProjAdj_NormalJournal stage 30 line " & linecount & " Set Tax Type"
            ' Tax is added only when the line has a tax code other than "0". The tax type follows
            ' the first letter of GetNOMtype: cost types (0 and 3) use
            ' customerPurchaseOrCreditNote and the others use supplierPurchaseOrCreditNote.
            If _line.TLTaxCode <> "0" Then

                item.TaxCode = acc.curDB.vat.getObjByCode(_line.TLTaxCode)

                If transHeader.GetNOMtype().StartsWith("C") Then ' COS
                    item.TaxType = TaxTypeEnum.customerPurchaseOrCreditNote
                Else
                    item.TaxType = TaxTypeEnum.supplierPurchaseOrCreditNote
                End If

            End If

            linecount += 1
        Next
        Try
            LastErrorPosition2 = "PostTransaction_ProjAdj_NormalJournal Sage SDK Validation"
            instrument.Validate()
            instrument.Update()

            For Each pair As KeyValuePair(Of Long, transLinesObj) In transLines
                Dim _line As transLinesObj = pair.Value
                If _line.RowNumber > 0 Then
                    ' This overwrites the "POSTED" text that the project posting wrote, replacing
                    ' it with the journal URN.
                    excelHelper.ActiveSheetSetCellTextRef(_line.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED " & instrument.PostingReference.URN)
                End If
            Next
            ' The whole journal counts as one update, unlike the project posting methods, which
            ' count each line.
            TransactionStaus.Count_Update += 1

            NeedToResetConnection = True
        Catch ex As Exception

            MsgBox("Manual Journal: Transaction Posting Failed" & vbCrLf & "Sage SDK Error:" & ex.Message, MsgBoxStyle.OkOnly, ApplicationName)
            PostTransaction_ProjAdj_NormalJournal = False

        End Try

    End Function

    ''' <summary>
    ''' Records a soft error on the line and the header. Every call adds one to ErrorCount, so two
    ''' errors on one row count twice. Messages are joined with ", ", so "missing project" followed
    ''' by "Invalid Tax Code in TLTaxCode" becomes "missing project, Invalid Tax Code in TLTaxCode".
    ''' </summary>
    Public Sub AddErrorToRow(line As transLinesObj, ErrText As String)
        ' may need to improeve so we can find whihc ones have the error and report it.
        With line
            ' The first message needs no separator, so the flag both marks the row and decides
            ' whether ", " is added.
            If .RowHasError Then
                .RowErrorText = .RowErrorText & ", " & ErrText
            Else
                .RowErrorText = .RowErrorText & ErrText
                .RowHasError = True
            End If
        End With
        With transHeader
            .ErrorCount += 1
        End With
    End Sub

End Class
