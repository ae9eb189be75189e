' Lets a user pick batch or serial numbers for a stock item from Sage 200 traceable-item records,
' and checks a typed batch code. Both search functions share one pipeline: they turn the typed
' text into a filter on identification number and load that stock item's traceable items sorted by
' it. Each item is then expanded into its warehouse/bin rows, rows failing the availability and
' warehouse/bin filters are dropped, and the rest fill a two-column list form. One matching row is
' returned at once without showing the form, while several open it as a dialog. The chosen
' warehouse and bin go back through ByRef arguments only when the caller gave no filter for them.
Option Strict Off
Option Explicit On


Imports System.Windows.Forms

Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Stock
Imports Sage.ObjectStore

Imports EFdbConstants
Imports EFsysLogPackage.SysLogMod

Public Class SageLine200traceableItems
Inherits SageLine50_CommonSearch1

    ''' <summary>
    ''' Returns the chosen batch number, or an empty string when nothing matched or the dialog was
    ''' not confirmed. selectedLoc and selectedBin are left unchanged in those cases.
    ''' </summary>
    Public Function SearchForTyedSoFar_Batch(ByVal TyedSoFar As String, ByVal WindowTitle As String, ByVal stkCode As String, ByVal filterWharehouseName As String, ByVal filterBinName As String, ByRef selectedLoc As String, ByRef selectedBin As String, ByVal ShowOnlyAvailableStk As Boolean) As String
        SearchForTyedSoFar_Batch = vbNullString


        Dim DoFullNameSearch As Boolean = False
        Dim HasChopChars As Boolean = False

        ' The two flags set here drive the filter choice below: DoFullNameSearch means no text
        ' filter at all, and HasChopChars means a contains match instead of a prefix match.
        Call Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, DoFullNameSearch, HasChopChars)

        ' Empty text with no full-name search returns the empty result before any query or form is
        ' created.
        If TyedSoFar = vbNullString And DoFullNameSearch = False Then
            GoTo exitP
        End If

        Dim f As New frmDisplayList2ColWIde
        Dim l As System.Windows.Forms.ListViewItem

        f.ListViewBox.Items.Clear()

        Dim code As String = vbNullString
        Dim Name As String = vbNullString
        Dim cnt As Long = 0

        Dim ret_Code As String = vbNullString
        Dim ret_Loc As String = vbNullString
        Dim ret_Bin As String = vbNullString


        Dim s As Integer
        Dim l_name As String = vbNullString

        s = Len(TyedSoFar)

        l_name = UCase(TyedSoFar)

        Dim stkID As Long = acc.curDB.stock.getIDByCode(stkCode)


        Dim myTBs As TraceableItems

        myTBs = New TraceableItems

        ' Restricts the query to the one stock item, looked up from its code.
        myTBs.Query.Filters.Add(New Sage.ObjectStore.Filter("StockItemDbKey", stkID))

        ' For typed text "AB1", the prefix filter "AB1%" matches "AB100" but not "XAB1", while the
        ' contains filter "%AB1%" matches both.
        If DoFullNameSearch = True Then
            '...do nothing
        ElseIf HasChopChars = True Then
            Dim fi As Sage.ObjectStore.Filter
            fi = New Sage.ObjectStore.Filter
            fi.Name = "IdentificationNo"
            fi.FilterOperator = Sage.Common.Data.FilterOperator.Like
            fi.Value = "%" & TyedSoFar & "%"
            myTBs.Query.Filters.Add(fi)
        Else
            Dim fi As Sage.ObjectStore.Filter
            fi = New Sage.ObjectStore.Filter
            fi.Name = "IdentificationNo"
            fi.FilterOperator = Sage.Common.Data.FilterOperator.Like
            fi.Value = TyedSoFar & "%"
            myTBs.Query.Filters.Add(fi)
        End If

        ' Rows are added in this sorted order, so the first accepted row is the one preselected
        ' and the one returned on a single match.
        myTBs.Query.Sorts.Add(New Sage.ObjectStore.Sort("IdentificationNo", True))

        ' With ShowOnlyAvailableStk, an item with no free stock is skipped before its bins are
        ' read. Each bin must then also have free stock above zero.
        For Each tb As Sage.Accounting.Stock.TraceableItem In myTBs
            Dim okToUseThisStkRec As Boolean = False
            If ShowOnlyAvailableStk = True Then
                If tb.FreeStockAvailable > 0 Then okToUseThisStkRec = True
            Else
                okToUseThisStkRec = True
            End If
            If okToUseThisStkRec = True Then

                For Each tbin As Sage.Accounting.Stock.TraceableBinItem In tb.TraceableBinItems
                    Dim okToUseThisBin As Boolean = False
                    Dim okToUseBinBasedOnStk As Boolean = False
                    If ShowOnlyAvailableStk = True Then
                        If tbin.FreeStockAvailable > 0 Then okToUseBinBasedOnStk = True
                    Else
                        okToUseBinBasedOnStk = True
                    End If
                    If okToUseBinBasedOnStk = True Then
                        ' An empty filter means any value. With warehouse "Main" and no bin
                        ' filter, every bin in Main is accepted; with both set, both must match
                        ' exactly.
                        If filterWharehouseName <> vbNullString And filterBinName <> vbNullString Then
                            If tbin.WarehouseName = filterWharehouseName And tbin.BinName = filterBinName Then
                                okToUseThisBin = True
                            End If
                        ElseIf filterWharehouseName <> vbNullString Then
                            If tbin.WarehouseName = filterWharehouseName Then
                                okToUseThisBin = True
                            End If
                        ElseIf filterBinName <> vbNullString Then
                            If tbin.BinName = filterBinName Then
                                okToUseThisBin = True
                            End If
                        Else
                            okToUseThisBin = True
                        End If
                    End If

                    If okToUseThisBin = True Then
                        Dim second As String = vbNullString
                        ' The first accepted row is remembered so a single match can be returned
                        ' without the dialog.
                        If cnt = 0 Then
                            ret_Code = tbin.TraceableItem.IdentificationNo
                            ret_Loc = tbin.WarehouseName
                            ret_Bin = tbin.BinName
                        End If
                        l = New System.Windows.Forms.ListViewItem
                        l.Text = tbin.TraceableItem.IdentificationNo
                        ' Warehouse and bin lead this comma-separated text because they are read
                        ' back from the selected row's description after the dialog closes.
                        second = tbin.BinItem.Warehouse.Name & ", " & tbin.BinItem.BinName & ", " & tbin.FreeStockAvailable & ", " & tbin.QuantityReserved
                        ' Dates with a year of 10 or less, such as the .NET minimum date, are left
                        ' out of the description.
                        If Year(tbin.TraceableItem.SellByDate) > 10 Then
                            second = second & " " & "Sell:" & Format(tbin.TraceableItem.SellByDate, acc.curDB.sysSettings.DP_DateShortMask)
                        End If
                        If Year(tbin.TraceableItem.UseByDate) > 10 Then
                            second = second & " " & "Use:" & Format(tbin.TraceableItem.UseByDate, acc.curDB.sysSettings.DP_DateShortMask)
                        End If
                        l.SubItems.Add(second)
                        If cnt = 0 Then l.Selected = True
                        f.ListViewBox.Items.Add(l)
                        cnt = cnt + 1
                    End If
                Next
            End If
        Next

        ' Exactly one row returns its values directly. Zero rows skip both branches and return the
        ' empty string.
        If cnt = 1 Then
            SearchForTyedSoFar_Batch = ret_Code
            If filterWharehouseName = vbNullString Then
                selectedLoc = ret_Loc
            End If
            If filterBinName = vbNullString Then
                selectedBin = ret_Bin
            End If
        ElseIf cnt > 0 Then
            f.Text = WindowTitle
            f.SetColWidth(0, "Batch", 150)
            f.SetColWidth(1, "Warehouse, Bin, Free, Reserved, Sell By, Use By", -1)

            Dim R As DialogResult
            R = f.ShowDialog()

            ' The warehouse and bin are taken from the description's first and second
            ' comma-separated fields, matching how the second column was built.
            If f.retOk = True Then
                SearchForTyedSoFar_Batch = f.ret_Code
                Dim distDesc As String = f.ret_Desc
                ret_Loc = Globals.Tools.Text.ExtractCode(distDesc, True, ",")
                ret_Bin = Globals.Tools.Text.ExtractCode(distDesc, True, ",")

                If filterWharehouseName = vbNullString Then
                    selectedLoc = ret_Loc
                End If
                If filterBinName = vbNullString Then
                    selectedBin = ret_Bin
                End If
            End If
        End If

        ' Reached on every path once the form exists; the early exit jumps past it because no form
        ' was created.
        f.Dispose()
        f = Nothing

exitP:
    End Function


    ''' <summary>
    ''' Works like the batch search, but can return several serial numbers joined by commas when
    ''' QtyToSelect is above 1. The warehouse and bin come from the first selected row.
    ''' </summary>
    Public Function SearchForTyedSoFar_Serial(ByVal TyedSoFar As String, ByVal WindowTitle As String, ByVal stkCode As String, ByVal filterWharehouseName As String, ByVal filterBinName As String, ByRef selectedLoc As String, ByRef selectedBin As String, ByVal ShowOnlyAvailableStk As Boolean, ByVal QtyToSelect As Double) As String
        SearchForTyedSoFar_Serial = vbNullString

        Dim DoFullNameSearch As Boolean = False
        Dim HasChopChars As Boolean = False

        Call Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, DoFullNameSearch, HasChopChars)

        If TyedSoFar = vbNullString And DoFullNameSearch = False Then
            GoTo exitP
        End If

        Dim f As New frmDisplayList2ColWIde
        Dim l As System.Windows.Forms.ListViewItem

        f.ListViewBox.Items.Clear()
        ' Multi-select and its hint label are only turned on when more than one serial is wanted.
        If QtyToSelect > 1 Then
            f.ListViewBox.MultiSelect = True
            f.LabelMultiSelectTxt.Visible = True
        End If

        Dim code As String = vbNullString
        Dim Name As String = vbNullString
        Dim cnt As Long = 0

        Dim ret_Code As String = vbNullString
        Dim ret_Loc As String = vbNullString
        Dim ret_Bin As String = vbNullString

        Dim s As Integer
        Dim l_name As String = vbNullString

        s = Len(TyedSoFar)

        l_name = UCase(TyedSoFar)

        Dim stkID As Long = acc.curDB.stock.getIDByCode(stkCode)

        Dim myTBs As TraceableItems

        myTBs = New TraceableItems

        myTBs.Query.Filters.Add(New Sage.ObjectStore.Filter("StockItemDbKey", stkID))

        If DoFullNameSearch = True Then
            '...do nothing
        ElseIf HasChopChars = True Then
            Dim fi As Sage.ObjectStore.Filter
            fi = New Sage.ObjectStore.Filter
            fi.Name = "IdentificationNo"
            fi.FilterOperator = Sage.Common.Data.FilterOperator.Like
            fi.Value = "%" & TyedSoFar & "%"
            myTBs.Query.Filters.Add(fi)
        Else
            Dim fi As Sage.ObjectStore.Filter
            fi = New Sage.ObjectStore.Filter
            fi.Name = "IdentificationNo"
            fi.FilterOperator = Sage.Common.Data.FilterOperator.Like
            fi.Value = TyedSoFar & "%"
            myTBs.Query.Filters.Add(fi)
        End If

        myTBs.Query.Sorts.Add(New Sage.ObjectStore.Sort("IdentificationNo", True))

        For Each tb As Sage.Accounting.Stock.TraceableItem In myTBs
            Dim okToUseThisStkRec As Boolean = False
            If ShowOnlyAvailableStk = True Then
                If tb.FreeStockAvailable > 0 Then okToUseThisStkRec = True
            Else
                okToUseThisStkRec = True
            End If
            If okToUseThisStkRec = True Then
                For Each tbin As Sage.Accounting.Stock.TraceableBinItem In tb.TraceableBinItems
                    Dim okToUseThisBin As Boolean = False
                    Dim okToUseBinBasedOnStk As Boolean = False
                    If ShowOnlyAvailableStk = True Then
                        If tbin.FreeStockAvailable > 0 Then okToUseBinBasedOnStk = True
                    Else
                        okToUseBinBasedOnStk = True
                    End If
                    If okToUseBinBasedOnStk = True Then
                        If filterWharehouseName <> vbNullString And filterBinName <> vbNullString Then
                            If tbin.WarehouseName = filterWharehouseName And tbin.BinName = filterBinName Then
                                okToUseThisBin = True
                            End If
                        ElseIf filterWharehouseName <> vbNullString Then
                            If tbin.WarehouseName = filterWharehouseName Then
                                okToUseThisBin = True
                            End If
                        ElseIf filterBinName <> vbNullString Then
                            If tbin.BinName = filterBinName Then
                                okToUseThisBin = True
                            End If
                        Else
                            okToUseThisBin = True
                        End If
                    End If

                    If okToUseThisBin = True Then
                        Dim second As String = vbNullString
                        If cnt = 0 Then
                            ret_Code = tb.IdentificationNo
                            ret_Loc = tbin.WarehouseName
                            ret_Bin = tbin.BinName
                        End If
                        l = New System.Windows.Forms.ListViewItem
                        l.Text = tb.IdentificationNo
                        ' Unlike the batch list, no free or reserved quantities are shown. The
                        ' text still starts with warehouse and bin so they can be read back after
                        ' selection.
                        second = tbin.WarehouseName & ", " & tbin.BinName & ", "
                        If Year(tb.SellByDate) > 10 Then
                            second = second & " " & "Sell:" & Format(tb.SellByDate, acc.curDB.sysSettings.DP_DateShortMask)
                        End If
                        If Year(tb.UseByDate) > 10 Then
                            second = second & " " & "Use:" & Format(tb.UseByDate, acc.curDB.sysSettings.DP_DateShortMask)
                        End If
                        l.SubItems.Add(second)
                        If cnt = 0 Then l.Selected = True
                        f.ListViewBox.Items.Add(l)
                        cnt = cnt + 1
                    End If
                Next
            End If
        Next

        ' A single match is returned directly, even when QtyToSelect asks for more than one.
        If cnt = 1 Then
            SearchForTyedSoFar_Serial = ret_Code
            If filterWharehouseName = vbNullString Then
                selectedLoc = ret_Loc
            End If
            If filterBinName = vbNullString Then
                selectedBin = ret_Bin
            End If
        ElseIf cnt > 0 Then
            If QtyToSelect > 1 Then
                f.Text = WindowTitle & " (Please select " & QtyToSelect & " items)"
            Else
                f.Text = WindowTitle
            End If
            f.SetColWidth(0, "Serial No", 150)
            f.SetColWidth(1, "Warehouse, Bin,  Sell By, Use By", -1)
' Jump target for reopening the dialog. The result is cleared first so a fresh selection rebuilds
' it rather than appending to the old one.
eg:
            SearchForTyedSoFar_Serial = vbNullString
            Dim R As DialogResult
            R = f.ShowDialog()

            If f.retOk = True Then

                Dim indx As Long = 0

                ' Items are scanned in list order and the selected ones are joined, for example
                ' "S1,S3". The untyped loop variable relies on Option Strict Off for late-bound
                ' member access.
                For Each ent As Object In f.ListViewBox.Items
                    If ent.selected = True Then
                        If indx > 0 Then
                            SearchForTyedSoFar_Serial = SearchForTyedSoFar_Serial & "," & ent.SubItems(0).Text
                        Else
                            SearchForTyedSoFar_Serial = ent.SubItems(0).Text
                        End If
                        ' The location and bin are read once, from the form's ret_Desc, when the
                        ' first selected row is met.
                        If indx = 0 Then
                            Dim distDesc As String = f.ret_Desc
                            ret_Loc = Globals.Tools.Text.ExtractCode(distDesc, True, ",")
                            ret_Bin = Globals.Tools.Text.ExtractCode(distDesc, True, ",")

                            If filterWharehouseName = vbNullString Then
                                selectedLoc = ret_Loc
                            End If
                            If filterBinName = vbNullString Then
                                selectedBin = ret_Bin
                            End If
                        End If
                        indx += 1
                    End If
                Next

                ' If QtyToSelect is 3 and 2 rows are selected, the user is asked whether to amend.
                ' Yes reopens the same form, whose earlier selections are still in place; No keeps
                ' the two serials as the result.
                If indx <> QtyToSelect Then
                    Dim result As Microsoft.VisualBasic.MsgBoxResult
                    result = MsgBox("You have seelcted " & indx & " of the Qty " & QtyToSelect & " do you want to ammend your selections?", vbQuestion + vbYesNo, ApplicationName)
                    If result = vbYes Then GoTo eg
                End If

            End If
        End If

        f.Dispose()
        f = Nothing

exitP:

    End Function
    ''' <summary>
    ''' Returns True when a traceable item of the stock item has this code, ignoring case. When
    ''' TestOnlyAvailableStk is set, its free stock must also be at least QtyToUse. On failure
    ''' DataErrorText explains why.
    ''' </summary>
    Public Function validateBatch(ByVal StkCode As String, ByVal BatchCode As String, ByRef DataErrorText As String, ByVal QtyToUse As Double, ByVal TestOnlyAvailableStk As Boolean) As Boolean
        validateBatch = False

        Dim stkID As Long = acc.curDB.stock.getIDByCode(StkCode)

        Dim myTBs As TraceableItems

        myTBs = New TraceableItems

        myTBs.Query.Filters.Add(New Sage.ObjectStore.Filter("StockItemDbKey", stkID))
        myTBs.Query.Sorts.Add(New Sage.ObjectStore.Sort("IdentificationNo", True))

        ' Loads every traceable item of the stock item and compares codes in memory, stopping at
        ' the first match.
        For Each tb As Sage.Accounting.Stock.TraceableItem In myTBs
            If UCase(tb.IdentificationNo) = UCase(BatchCode) Then
                If TestOnlyAvailableStk = True Then
                    ' With free stock 5 and QtyToUse 8 this fails with a message showing the free
                    ' quantity. With free stock 8 and QtyToUse 8 it passes.
                    If Convert.ToDouble(tb.FreeStockAvailable) < QtyToUse Then
                        DataErrorText = "Batch '" & BatchCode & "' not enough free stock Free:" & CStr(tb.FreeStockAvailable)
                        validateBatch = False
                        Exit Function
                    Else
                        validateBatch = True
                        Exit Function
                    End If
                Else
                    validateBatch = True
                    Exit Function
                End If
            End If
        Next

        ' Reached only when no item matched the code, and the function returns False.
        DataErrorText = "INVALID Batch Code '" & BatchCode & "'"

    End Function

End Class
