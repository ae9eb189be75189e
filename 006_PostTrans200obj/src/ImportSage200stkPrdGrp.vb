' Adds, updates or deletes Sage 200 stock (product) groups, one per template row, keyed on the
' group code in tag 8. ImportRow, which overrides the ImportCommon member, fills a new or existing
' ProductGroup from the tags. It gathers nominal account codes and their two sub-codes into local
' variables during the tag loop, then validates them and repoints the group's existing nominal
' code entries. Unit-of-measure tags are passed to the StockUnits helper, whose cache is reset at
' the start of each row. The helper's ImportProcess runs only after the group has been saved.
' RowCRCCheck gates each stage: group 1 for hand-processed tags and the save, group 2 for units,
' and each generic tag's own CRCGroup.
Imports Sage.Accounting
Imports Sage.Accounting.Stock
Imports Sage.Accounting.SqlGeneral
Imports Sage.ObjectStore
Imports VB = Microsoft.VisualBasic
Imports System.Linq

Public Class ImportSage200stkPrdGrp
    Inherits ImportCommon

    ''' <summary>
    ''' Shared by every row this instance imports. validateTags simply passes through to it, and
    ''' ImportRow resets its cache before reading any tag.
    ''' </summary>
    Dim StockUnits As New SageLine200StkUnits

    Public Sub New()

    End Sub

    Public Sub Import()
        importType = zSage200importType.Sage200stkPrdGrp
        Import_Static_TopLevel()
    End Sub

    Public Function validateTags() As Boolean
        Return StockUnits.validateTags
    End Function

    Overrides Function ImportRow() As Boolean
        Dim RowCount As Long = 0
        Dim DataErrorText As String = ""
        Dim done As Boolean = False

        Dim addNew As Boolean = False

        Dim foundExisting As Boolean = False
        Dim autonextnumberField As String = ""

        StockUnits.ResetAllCache()
        Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(8)
        ' An overlong code that does not stop the row only leaves text in DataErrorText. Unlike
        ' the location import, the save further down does not check that text.
        Dim DetailCode As String = templateStructure.TagRowImportGetString(tag, True, False)
        If Len(DetailCode) > tag.TextLength Then
            DataErrorText = "Stock Group code cannot not be longer than " & tag.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(DataErrorText, tag.TagID) Then
                GoTo RowEnd
            End If
        End If

        Dim FindRecord As String = DetailCode
        setLastPos(ProcName & ":Find record " & FindRecord, "")
        windowManager.frmStatusUpdate("", "Importing Stock Group:" & DetailCode)

        Dim records As New ProductGroups
        records.Query.Filters.Add(New Filter("Code", DetailCode))
        ' A Nothing result means no group has this code, and a new one is created below.
        Dim record As ProductGroup = records.First

        ' An exception thrown by Delete_Record is only written to debug output. It is neither
        ' counted as an error nor written to the extract, yet the branch still returns True.
        If templateStructure.RowGetShouldDelete() Then
            setLastPos(ProcName & ":Delete record " & FindRecord, "")
            If templateStructure.warnAboutDeletion(0) Then
                If Not IsNothing(record) Then
                    Try
                        If Delete_Record(record, DataErrorText) Then
                            deleteRow.deletedRow(0, 0)
                            Count_Delete += 1
                        Else
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & DataErrorText, True)
                        End If
                    Catch ex As Exception
                        Debug.WriteLine(ex.Message)
                    End Try
                Else
                    Count_Error += 1
                    templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
                End If
                Return True
            End If
            Return False
        End If

        Dim AddTagUsed As Boolean = False

        Dim uniqueID As String = ""
        ' A new group starts with only its Code set. addNew makes unmapped tags apply their
        ' default values.
        If Not IsNothing(record) Then
        Else
            addNew = True
            record = New ProductGroup
            record.Code = DetailCode
        End If
        ' These twelve strings hold four nominal accounts, each as a main code plus two sub-codes.
        ' They are filled by hand-processed tags and validated after the loop, so the parts of one
        ' account can come from tags in any order.
        Dim GL_BS_StockCode As String = ""
        Dim GL_BS_SubCode1 As String = ""
        Dim GL_BS_SubCode2 As String = ""
        Dim GL_PL_StockCode As String = ""
        Dim GL_PL_SubCode1 As String = ""
        Dim GL_PL_SubCode2 As String = ""
        Dim GL_BS_StockRec As String = ""
        Dim GL_BS_SubStockRec1 As String = ""
        Dim GL_BS_SubStockRec2 As String = ""
        Dim GL_PL_StockISS As String = ""
        Dim GL_PL_SubStockISS1 As String = ""
        Dim GL_PL_SubStockISS2 As String = ""

        setLastPos(ProcName + " : Initialisation Do Tags ", "")
        For Each ta As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim tagItem As zTag = ta.Value
            If runningOnDevMachine Then If tagItem.STOPcode Then Stop
            Dim WriteValue As Boolean
            If tagItem.ExcelColumnNo > 0 Then
                If tagItem.ReadOnlyValue Then Continue For
                setLastPos(ProcName + ":Get value record " & FindRecord, "")
                If runningOnDevMachine Then If tagItem.STOPcode Then Stop
                Dim importvalue As Object = templateStructure.TagRowImportGet(ta.Value, addNew, False, True, False, True)
                WriteValue = False
                If tagItem.ProcessManuallyImport Then
                    setLastPos(ProcName + ":Get value record " & FindRecord & " " & tagItem.PostransName & " = " & tagItem.SQLName, "X")
                    If runningOnDevMachine Then If tagItem.STOPcode Then Stop
                    ' Hand-processed tags are applied only when RowCRCCheck(1) passes. Tags 11 and
                    ' 12 ignore the imported value and always force Stocked and Averaged.
                    If templateStructure.RowCRCCheck(1) Then
                        Select Case ta.Value.TagID
                            Case 11
                                record.StockItemType = StockItemTypeEnum.Stocked
                                WriteValue = False
                            Case 12
                                record.CostingMethod = CostingMethodTypeEnum.Averaged
                                WriteValue = False
                            ' Tags 23 to 26 carry the main codes, 28 to 31 the first sub-codes and
                            ' 33 to 36 the second sub-codes, in the same account order.
                            Case 23
                                GL_BS_StockCode = importvalue
                                WriteValue = False
                            Case 24
                                GL_PL_StockCode = importvalue
                                WriteValue = False
                            Case 25
                                GL_BS_StockRec = importvalue
                                WriteValue = False
                            Case 26
                                GL_PL_StockISS = importvalue
                                WriteValue = False
                            Case 28
                                GL_BS_SubCode1 = importvalue
                                WriteValue = False
                            Case 29
                                GL_PL_SubCode1 = importvalue
                                WriteValue = False
                            Case 30
                                GL_BS_SubStockRec1 = importvalue
                                WriteValue = False
                            Case 31
                                GL_PL_SubStockISS1 = importvalue
                                WriteValue = False
                            Case 33
                                GL_BS_SubCode2 = importvalue
                                WriteValue = False
                            Case 34
                                GL_PL_SubCode2 = importvalue
                                WriteValue = False
                            Case 35
                                GL_BS_SubStockRec2 = importvalue
                                WriteValue = False
                            Case 36
                                GL_PL_SubStockISS2 = importvalue
                                WriteValue = False
                            ' Tags 42 and 43 are passed to StockUnits together with the group
                            ' record, and errors come back through DataErrorText.
                            Case 42
                                StockUnits.ImportSetFieldValues(ta.Value, record, importvalue, DataErrorText)
                                WriteValue = False
                            Case 43
                                StockUnits.ImportSetFieldValues(ta.Value, record, importvalue, DataErrorText)
                                WriteValue = False
                        End Select
                        ' Any TagID from 1000 to 9999 is also treated as a unit tag, but only when
                        ' RowCRCCheck(2) passes as well. For example, tag 1500 is routed to
                        ' StockUnits, while tag 10000 is not.
                        If ta.Value.TagID > 999 And ta.Value.TagID < 10000 Then
                            If templateStructure.RowCRCCheck(2) Then
                                StockUnits.ImportSetFieldValues(ta.Value, record, importvalue, DataErrorText)
                                WriteValue = False
                            End If
                        End If
                    End If
                Else
                    ' Generic tags are gated by their own CRC group rather than group 1. A failed
                    ' lookup validation ends the row with False without calling LineEnd.
                    If templateStructure.RowCRCCheck(tagItem.CRCGroup) Then
                        setAutoImportErrorMessage(ta.Value)
                        Select Case ta.Value.TagID
                        End Select
                        If tagItem.ConID > 0 Then If Not accLookup.validate(ta.Value) Then Return False
                        WriteValue = True
                    End If
                End If
                If WriteValue Then
                    LastErrorPosition2 = "Setting PostTrans tag '" & tagItem.PostransName & "' which is defined as Sage 200 fieldname '" & tagItem.SQLName & "' = " & importvalue
                    record.Fields(tagItem.SQLName).Value = importvalue
                    RowCount += 1
                End If
                ' DataErrorText is never reset inside the loop, so an error from one tag is
                ' reported again at each later check.
                If templateStructure.extractStopOnAndReportAnyErrors(DataErrorText, tagItem.TagID) Then GoTo RowEnd
            Else
                ' Unmapped tags only supply defaults for a new group, and an existing group keeps
                ' its current values.
                If addNew Then
                    If tagItem.DefaultValue <> "" Then
                        LastErrorPosition2 = ProcName & " : Set default value " & FindRecord & " " & tagItem.PostransName & " = " & tagItem.DefaultValue
                        record.Fields(tagItem.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(ta.Value)
                    End If
                End If
            End If
            tagItem = Nothing
        Next
        setLastPos(ProcName + " : Set GL", "X")
        Dim GL_BS_Stock As Long = 0
        Dim GL_PL_Sales As Long = 0
        Dim GL_BS_Rec As Long = 0
        Dim GL_PL_Pur As Long = 0

        Dim glRefreshNeeded As Boolean = False
        ' Each account is validated only when its main code was imported, with balance-sheet
        ' accounts checked as Bal and revenue and issue accounts as PL. The Long argument is the
        ' value later compared with each entry's NominalCodeDbKey. A failure is reported against
        ' tag 28, 29, 30 or 31 and skips the save.
        If GL_BS_StockCode <> "" Then
            glRefreshNeeded = True
            If Not acc.curDB.gl.validateWithCcDep(GL_BS_StockCode, GL_BS_SubCode1, GL_BS_SubCode2, GL_BS_Stock,
                                                        DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.Bal, True, "") Then
                templateStructure.extractStopOnAndReportAnyErrors(DataErrorText & "  In tag SgStock", 28)
                GoTo RowEnd
            End If
        End If
        If GL_PL_StockCode <> "" Then
            glRefreshNeeded = True
            If Not acc.curDB.gl.validateWithCcDep(GL_PL_StockCode, GL_PL_SubCode1, GL_PL_SubCode2, GL_PL_Sales,
                                                        DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True, "") Then
                templateStructure.extractStopOnAndReportAnyErrors(DataErrorText & "  In tag StRev", 29)
                GoTo RowEnd
            End If
        End If
        If GL_BS_StockRec <> "" Then
            glRefreshNeeded = True
            If Not acc.curDB.gl.validateWithCcDep(GL_BS_StockRec, GL_BS_SubStockRec1, GL_BS_SubStockRec2, GL_BS_Rec,
                                                        DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.Bal, True, "") Then
                templateStructure.extractStopOnAndReportAnyErrors(DataErrorText & "  In tag StAccRecpt", 30)
                GoTo RowEnd
            End If
        End If
        If GL_PL_StockISS <> "" Then
            glRefreshNeeded = True
            If Not acc.curDB.gl.validateWithCcDep(GL_PL_StockISS, GL_PL_SubStockISS1, GL_PL_SubStockISS2, GL_PL_Pur,
                                                    DataErrorText, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True, "") Then
                templateStructure.extractStopOnAndReportAnyErrors(DataErrorText & "  In tag StIssue", 31)
                GoTo RowEnd
            End If
        End If
        ' Only entries already present on the group are changed. StockReceived, StockIssue,
        ' SalesRevenue and StockAdjustment take the received, issue, sales and stock accounts. An
        ' entry is rewritten and saved at once, before the group itself, only when its key differs
        ' from the validated one and that account was imported.
        If glRefreshNeeded Then
            For Each nomcode As ProductGroupNominalCode In record.NominalCodes
                Select Case nomcode.NominalUsage
                    Case NominalUsageTypeEnum.StockReceived
                        If GL_BS_Rec <> nomcode.NominalCodeDbKey And GL_BS_StockRec <> "" Then
                            nomcode.NominalCode = acc.curDB.gl.getNominalCodeObj(GL_BS_StockRec, GL_BS_SubStockRec1, GL_BS_SubStockRec2)
                            nomcode.Update()
                        End If
                    Case NominalUsageTypeEnum.StockIssue
                        If GL_PL_Pur <> nomcode.NominalCodeDbKey And GL_PL_StockISS <> "" Then
                            nomcode.NominalCode = acc.curDB.gl.getNominalCodeObj(GL_PL_StockISS, GL_PL_SubStockISS1, GL_PL_SubStockISS2)
                            nomcode.Update()
                        End If
                    Case NominalUsageTypeEnum.SalesRevenue
                        If GL_PL_Sales <> nomcode.NominalCodeDbKey And GL_PL_StockCode <> "" Then
                            nomcode.NominalCode = acc.curDB.gl.getNominalCodeObj(GL_PL_StockCode, GL_PL_SubCode1, GL_PL_SubCode2)
                            nomcode.Update()
                        End If
                    Case NominalUsageTypeEnum.StockAdjustment
                        If GL_BS_Stock <> nomcode.NominalCodeDbKey And GL_BS_StockCode <> "" Then
                            nomcode.NominalCode = acc.curDB.gl.getNominalCodeObj(GL_BS_StockCode, GL_BS_SubCode1, GL_BS_SubCode2)
                            nomcode.Update()
                        End If
                End Select
            Next
        End If

        setLastPos(ProcName + " : Final Validation", "X")

        templateStructure.RowImportEndProcess()
        setLastPos(ProcName + " : End of process", "X")

        Dim ErrorMessage As Object
        If addNew Then
            ErrorMessage = "Add Stock Group " & DetailCode
        Else
            ErrorMessage = "Update Stock Group " & DetailCode
        End If

        Dim CollectionName As String = "Sage.Accounting.Stock.ProductGroups"
        acc.exceptionHandler.AddAllowables(record, CollectionName)
        ' Update runs only when RowCRCCheck(1) passes, whatever DataErrorText holds. A nonzero
        ' HandleException result retries the Update, while 0 with Stop_processing ends the row
        ' with False.
        Do
            Try
                If templateStructure.RowCRCCheck(1) Then record.Update(CType(4, UpdateFlags))
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim Stop_processing As Boolean = False
                Select Case acc.exceptionHandler.HandleException(record, CollectionName, ErrorMessage, ex, DataErrorText, Stop_processing, "")
                    Case 0
                        If Stop_processing Then
                            Return False
                        End If
                    Case Else
                        Continue Do
                End Select

            Catch ex As Exception
                DataErrorText = "The " & TableName & " could not be written. " & ex.Message
            End Try
            Exit Do
        Loop
        Dim HasUnitsOfMeasurement As Boolean = False
        ' Units are processed after the group is saved, so they can refer to a group that already
        ' exists. If HasUnitsOfMeasurement comes back True, the row returns False at once and
        ' LineEnd is not called.
        If templateStructure.RowCRCCheck(2) Then
            StockUnits.ImportProcess(DetailCode, record, DataErrorText, HasUnitsOfMeasurement)
            If HasUnitsOfMeasurement Then
                Return False
            End If
        End If
        ImportRow = True
' Both the normal path and every GoTo arrive here. On a GoTo, ImportRow keeps its default of
' False, and LineEnd records the error text and whether the group was new.
RowEnd:
        LineEnd(DataErrorText, addNew)
    End Function
End Class
