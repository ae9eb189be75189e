' Adds, updates or deletes Sage 200 stock warehouses (locations), one per template row, keyed on
' the location code in tag 8. Import sets the import type and hands over to the shared top-level
' routine in ImportCommon. ImportRow, which overrides the ImportCommon member, looks up the
' warehouse by name. For a delete row it hands the warehouse to Delete_Location. Otherwise it
' fills a new or existing record from each tag, checking some values by hand, and writes it
' through Update inside a retry loop run by the shared exception handler. Delete_Location refuses
' when any of the warehouse's items still holds stock.
Imports Sage.Accounting
Imports Sage.Accounting.Stock
Imports Sage.ObjectStore
Imports Sage.Common.Data
Imports Sage.Accounting.SqlGeneral

Public Class ImportSage200stkLoc
    Inherits ImportCommon

    Public Sub New()

    End Sub

    Private Property PriCode As Boolean

    Public Sub Import()
        importType = zSage200importType.Sage200stkLoc
        Import_Static_TopLevel()
    End Sub

    Overrides Function ImportRow() As Boolean
        Dim RowCount As Long = 0
        Dim DataErrorText As String = ""
        Dim done As Boolean = False

        Dim addNew As Boolean = False

        Dim foundExisting As Boolean = False
        Dim autonextnumberField As String = ""

        ' Tag 8 holds the location code, which is used as the warehouse Name both for the lookup
        ' and for a new record. If an overlong code does not stop the row, the error text stays in
        ' DataErrorText, and that still blocks record.Update further down.
        Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(8)
        Dim DetailCode As String = templateStructure.TagRowImportGetString(tag, True, False)
        If Len(DetailCode) > tag.TextLength Then
            DataErrorText = "Location code cannot not be longer than " & tag.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(DataErrorText, tag.TagID) Then
                GoTo RowEnd
            End If
        End If

        Dim FindRecord As String = DetailCode
        setLastPos(ProcName & ":Find record " & FindRecord, "")
        windowManager.frmStatusUpdate("", "Importing Location:" & DetailCode)

        Dim records As New Warehouses
        records.Query.Filters.Add(New Filter("Name", DetailCode))
        ' A Nothing result is treated as no match and leads to a new warehouse being created
        ' below.
        Dim record As Warehouse = records.First

        ' This branch returns True once deletion has been allowed, whether it succeeds or fails.
        ' Failures add to Count_Error and write a DELETE_ reason into extract tag 1. It returns
        ' False when warnAboutDeletion declines.
        If templateStructure.RowGetShouldDelete() Then
            setLastPos(ProcName & ":Delete record " & FindRecord, "")
            If templateStructure.warnAboutDeletion(0) Then
                If Not IsNothing(record) Then
                    Try
                        If Delete_Location(record, DataErrorText) Then
                            deleteRow.deletedRow(0, 0)
                            Count_Delete += 1
                        Else
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & DataErrorText, True)
                        End If
                    Catch ex As Exception
                        Debug.WriteLine(ex.Message)
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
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
        ' An existing warehouse is updated in place. A missing one is created here with only its
        ' Name set, and addNew also lets default values apply later in the loop.
        If Not IsNothing(record) Then
        Else
            addNew = True
            record = WarehouseFactory.Factory.CreateNew()
            record.Name = DetailCode
        End If

        setLastPos(ProcName + " : Initialisation Do Tags ", "")
        ' Tags mapped to a spreadsheet column are read from the row. Unmapped tags only contribute
        ' their default value, and only when the warehouse is new.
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
                ' Tags processed by hand are handled by TagID and leave WriteValue False, so they
                ' never reach the generic Fields write. Any validation failure is left in
                ' DataErrorText.
                If tagItem.ProcessManuallyImport Then
                    setLastPos(ProcName + ":Get value record " & FindRecord & " " & tagItem.PostransName & " = " & tagItem.SQLName, "X")
                    If runningOnDevMachine Then If tagItem.STOPcode Then Stop
                    Select Case ta.Value.TagID

                        Case 19
                            record.County = importvalue
                        Case 25
                            ' An invalid email leaves the record's field unchanged and only
                            ' records the error, which is checked after this tag.
                            If Not Tools.Mail.IsValidEmail(importvalue, True) Then
                                DataErrorText = "Invalid email address"
                            Else
                                record.EmailAddress = importvalue
                            End If
                            Exit Select
                        Case 26
                            If Not Tools.Internet.IsValidWebAddress(importvalue, True) Then
                                DataErrorText = "Invalid web address"
                            Else
                                record.WebAddress = importvalue
                            End If
                            Exit Select
                        Case 27
                            ' An empty country falls back to the system default.
                            ' validateByIdOrName accepts either a code or a name and returns the
                            ' resolved code used for the object lookup.
                            If importvalue = "" Then
                                importvalue = acc.curDB.sysSettings.DefaultCountryCode
                            End If
                            Dim code As String = ""
                            Dim name As String = ""
                            If acc.curDB.lookup.countryCode.validateByIdOrName(importvalue, DataErrorText, code, name) Then
                                record.CountryCode = acc.curDB.lookup.countryCode.getObjByCode(code)
                            End If
                            WriteValue = False
                        Case 41
                            ' The value is converted to a number before matching, so an input of
                            ' "3" gives 3 and selects Returns. Any number other than 1 to 4
                            ' records the error and leaves WarehouseType unchanged.
                            Select Case ConvertStringToDouble(importvalue)
                                Case 1 : record.WarehouseType = WarehouseTypeEnum.Normal
                                Case 2 : record.WarehouseType = WarehouseTypeEnum.Home
                                Case 3 : record.WarehouseType = WarehouseTypeEnum.Returns
                                Case 4 : record.WarehouseType = WarehouseTypeEnum.DirectDeliver
                                Case Else
                                    DataErrorText = "Invalid Location type.  1,Normal,2,Home,3,Returns,4,Direct Delivery"
                            End Select
                    End Select
                Else
                    ' On the generic path, a tag with a ConID is checked against the lookup first,
                    ' and a failure ends the row at once with False, skipping LineEnd. Otherwise
                    ' the value is written under the tag's SQL field name.
                    setAutoImportErrorMessage(ta.Value)
                    Select Case ta.Value.TagID
                    End Select
                    If tagItem.ConID > 0 Then If Not accLookup.validate(ta.Value) Then Return False
                    WriteValue = True
                End If
                If WriteValue Then
                    LastErrorPosition2 = "Setting PostTrans tag '" & tagItem.PostransName & "' which is defined as Sage 200 fieldname '" & tagItem.SQLName & "' = " & importvalue
                    record.Fields(tagItem.SQLName).Value = importvalue
                    RowCount += 1
                End If
                ' This runs after every tag, so an error can stop the row before later tags are
                ' applied. DataErrorText is never cleared, so an earlier error is seen again at
                ' each later check.
                If templateStructure.extractStopOnAndReportAnyErrors(DataErrorText, tagItem.TagID) Then GoTo RowEnd
            Else
                If addNew Then
                    If tagItem.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & FindRecord & " " & tagItem.PostransName & " = " & tagItem.DefaultValue, "X")
                        record.Fields(tagItem.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(ta.Value)
                    End If
                End If
            End If
            tagItem = Nothing
        Next

        templateStructure.RowImportEndProcess()
        setLastPos(ProcName + " : End of process", "X")

        Dim ErrorMessage As Object
        If addNew Then
            ErrorMessage = "Add Location " & DetailCode
        Else
            ErrorMessage = "Update Location " & DetailCode
        End If

        ' The record is registered with the exception handler under this collection name before
        ' the write, and the same name is passed to HandleException.
        Dim CollectionName As String = "Sage.Accounting.Stock.Warehouses"
        acc.exceptionHandler.AddAllowables(record, CollectionName)
        ' When HandleException returns a nonzero result, the loop repeats the Update. A result of
        ' 0 with Stop_processing set ends the row with False. Otherwise the loop exits. Update is
        ' skipped entirely while DataErrorText holds an error.
        Do
            Try
                If DataErrorText = "" Then
                    record.Update()
                End If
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
        ImportRow = True
' The row can reach this label by GoTo, in which case ImportRow keeps its default value of False.
' LineEnd receives the final error text and whether the record was new.
RowEnd:
        LineEnd(DataErrorText, addNew)
    End Function
    ''' <summary>
    ''' Gathers every item stocked in the warehouse. Only if all of them have zero quantity does it
    ''' delete those items and then the warehouse. The result is True only when DataErrorText is
    ''' empty afterwards, so any text already present on entry also counts as failure.
    ''' </summary>
    Function Delete_Location(warehouse As Warehouse, ByRef DataErrorText As String) As Boolean
        Delete_Location = False
        Dim warehouseItems As New WarehouseItems
        warehouseItems.Query.Filters.Add(New Filter("Warehouse", warehouse))
        warehouseItems.Find()
        If Not warehouseItems Is Nothing Then
            Dim Deletions As New ArrayList
            Dim DataErrorDetails As New List(Of String)
            For Each WarehouseItemItem As WarehouseItem In warehouseItems
                If WarehouseItemItem.Holding.QuantityInStock = 0 Then
                    Deletions.Add(WarehouseItemItem)
                Else
                    DataErrorDetails.Add(WarehouseItemItem.Item.Code & "=" & WarehouseItemItem.Holding.QuantityInStock)
                End If
            Next
            If DataErrorDetails.Count = 0 Then
                ' Items are deleted before the warehouse. An exception from an item Delete is not
                ' caught here and reaches the caller's Try, while a failure of the warehouse
                ' delete is returned as text.
                For WhichItem As Integer = 0 To Deletions.Count - 1
                    CType(Deletions(WhichItem), WarehouseItem).Delete()
                Next
                Try
                    warehouse.Delete()
                Catch ex As Exception
                    DataErrorText = ex.Message
                End Try
            Else
                ' Entries are appended before Count is checked, so with 25 stocked items the
                ' message lists 21 "code=quantity" pairs and then ", and more ...".
                Dim Count As Long = 0
                DataErrorText = "Has stock "
                For WhichItem As Integer = 0 To DataErrorDetails.Count - 1
                    If WhichItem = 0 Then
                        DataErrorText = DataErrorText & DataErrorDetails.Item(WhichItem).ToString
                    Else
                        DataErrorText = DataErrorText & "," & DataErrorDetails.Item(WhichItem).ToString
                    End If
                    Count += 1
                    If Count > 20 Then
                        DataErrorText = DataErrorText & ", and more ..."
                        Exit For
                    End If
                Next
            End If
            warehouseItems.Dispose()
            DataErrorDetails = Nothing
            Deletions = Nothing
        End If
        If DataErrorText = "" Then Delete_Location = True
    End Function
End Class
