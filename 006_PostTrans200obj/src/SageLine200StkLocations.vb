' Imports per-location stock settings and bin records for a stock item from a spreadsheet template
' into Sage accounting warehouse and bin records, and reads them back out as tag values. Each tag
' ID encodes a location slot, a bin number and a field code. readAndSetLocationsColumns resolves
' each slot's warehouse from row 3 of the sheet, then ImportSetFieldValues collects cell values
' into newLocs. ImportProcess loads the item's existing warehouse records into currentLocs (cached
' per stock code), matches database keys, then adds or updates warehouse items and their bins
' through UpdateBins. Slots must be resolved before importing or writing headings, because
' LocationsID and LocationsCode are indexed by slot.
Imports Sage.Accounting

Public Class SageLine200StkLocations

	''' <summary>
	''' Slots run 1 to 10. The arrays below are declared with upper bound 10, so index 0 is never
	''' used.
	''' </summary>
	Private Const MaxLocations As Integer = 10
	''' <summary>
	''' Next free slot in LocationsID and LocationsCode. It advances only when a warehouse name
	''' resolves to an ID above zero.
	''' </summary>
	Private NextIndex As Long = 1
	''' <summary>
	''' Set by ImportSetFieldValues. ImportProcess does nothing until it is True, and no code here
	''' sets it back to False.
	''' </summary>
	Private haveAReasonToProcess As Boolean = False

	''' <summary>
	''' Counted by validateTags: one per mapped StLocXXMin column and one per mapped bin-name
	''' column.
	''' </summary>
	Private NumberOfBinTagColumnsMapped As Long = 0
	Private LocationsID(MaxLocations) As Long	   'load on column mapping
	Private LocationsCode(MaxLocations) As String  'load on column mapping

	''' <summary>
	''' Existing warehouse data for LastStkCode, keyed by slot number and loaded from the database.
	''' </summary>
	Public currentLocs As New Dictionary(Of Long, SageLine200Locations)
	''' <summary>
	''' Values read from the sheet, keyed by slot number. Only ResetAllCache clears it.
	''' </summary>
	Public newLocs As New Dictionary(Of Long, SageLine200Locations)
	''' <summary>
	''' Cache key for currentLocs. An empty value forces the next LoadRelatedItems call to reload.
	''' </summary>
	Private LastStkCode As String = ""

	''' <summary>
	''' Clears both caches and the slot pointer so slots can be resolved afresh. LocationsID and
	''' LocationsCode keep their old entries until SetColumnLocation overwrites them, and
	''' haveAReasonToProcess is left as it is.
	''' </summary>
	Public Sub ResetAllCache()
		currentLocs.Clear()
		newLocs.Clear()
		NextIndex = 1 'And reset the pointer
		LastStkCode = "" 'clear last loaded stock code
	End Sub

	''' <summary>
	''' Assigns the next slot to a warehouse by name. Calls beyond 10 slots are ignored. A name
	''' whose ID lookup gives 0 or less leaves the slot free, so the following call reuses it.
	''' </summary>
	Public Sub SetColumnLocation(ByVal WhareHouseName As String)
		If NextIndex <= MaxLocations Then
			LocationsID(NextIndex) = acc.curDB.stock.lookup.location.GetIDByName(WhareHouseName)
			If LocationsID(NextIndex) > 0 Then
				LocationsCode(NextIndex) = WhareHouseName
				NextIndex += 1
			End If
		End If
	End Sub

	''' <summary>
	''' Resolves location slots 1 to 10 in order from the template blocks 110000 to 200000. It stops
	''' at the first block with no mapped column or with an invalid location, so resolved slots stay
	''' contiguous. StopImport tells the caller whether the stop was an error.
	''' </summary>
	Public Sub readAndSetLocationsColumns(ByRef StopImport As Boolean)
		Dim ImportFilename As String = ""
		If Not readAndSetLocationsColumns_GetByID(110000, StopImport) Then Exit Sub
		If Not readAndSetLocationsColumns_GetByID(120000, StopImport) Then Exit Sub
		If Not readAndSetLocationsColumns_GetByID(130000, StopImport) Then Exit Sub
		If Not readAndSetLocationsColumns_GetByID(140000, StopImport) Then Exit Sub
		If Not readAndSetLocationsColumns_GetByID(150000, StopImport) Then Exit Sub
		If Not readAndSetLocationsColumns_GetByID(160000, StopImport) Then Exit Sub
		If Not readAndSetLocationsColumns_GetByID(170000, StopImport) Then Exit Sub
		If Not readAndSetLocationsColumns_GetByID(180000, StopImport) Then Exit Sub
		If Not readAndSetLocationsColumns_GetByID(190000, StopImport) Then Exit Sub
		If Not readAndSetLocationsColumns_GetByID(200000, StopImport) Then Exit Sub
	End Sub

	''' <summary>
	''' Finds a mapped column for this location block by trying Min (+20), BinID (+95), Max (+40),
	''' Reorder (+60) and stock quantity (+80) in that order, and returns False when none is mapped.
	''' A valid warehouse name fills the next slot and returns True. An invalid one shows a message,
	''' sets StopImport and returns False.
	''' </summary>
	Private Function readAndSetLocationsColumns_GetByID(ByVal TagID As Long, ByRef StopImport As Boolean) As Boolean
		Dim tmpLetter As Long = 0
		' Reset on each call. Only the invalid-location branch sets it, and the caller exits
		' straight after that branch.
		StopImport = False

		tmpLetter = templateStructure.tagDefinitions.GetTagColumnByID(TagID + 20)
		If tmpLetter > 0 Then
		Else
			tmpLetter = templateStructure.tagDefinitions.GetTagColumnByID(TagID + 95)
			If tmpLetter > 0 Then
			Else
				tmpLetter = templateStructure.tagDefinitions.GetTagColumnByID(TagID + 40)
				If tmpLetter > 0 Then
				Else
					tmpLetter = templateStructure.tagDefinitions.GetTagColumnByID(TagID + 60)
					If tmpLetter > 0 Then
					Else
						tmpLetter = templateStructure.tagDefinitions.GetTagColumnByID(TagID + 80)
						If tmpLetter > 0 Then
						Else
							Return False
						End If
					End If
				End If
			End If
		End If

		' Row 3 of the template holds the warehouse name for every column of this location block.
		Dim tmpName As String = excelHelper.ActiveSheetGetCellTextByRef(3, tmpLetter)
		Dim tmpErrorMsg As String = ""

		If acc.curDB.stock.lookup.location.validate(tmpName, tmpErrorMsg, False) Then
			SetColumnLocation(tmpName)
			Return True
		Else
			MsgBox("Location in " & excelHelper.FuncGetColumnLetterFromNumber(tmpLetter) & "3 is invalild.  This cell designates the location for data listed below." & vbCrLf & vbCrLf & "To set these values press [Extract] and set them under the locations tab.", MsgBoxStyle.Information, Globals.ApplicationName)
			StopImport = True
		End If
	End Function

	''' <summary>
	''' Writes each slot's warehouse name into the PostTrans_TagExtra row above every mapped
	''' location tag column (IDs above 100000). For example, tag 120040 in column 5 decodes to slot
	''' 2, so LocationsCode(2) goes into column 5 of that row.
	''' </summary>
	Public Sub writeLocColumnHeadings()
		For Each ValuePair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
			Dim tmpTag As zTag = ValuePair.Value
			If tmpTag.TagID > 100000 Then
				If tmpTag.ExcelColumnNo > 0 Then
					Dim locNo As Long = 0
					Dim binNo As Long = 0
					Dim remainder As Long = 0
					CalcTagNumberFromTagID(tmpTag.TagID, locNo, binNo, remainder)
					excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagExtra, tmpTag.ExcelColumnNo, LocationsCode(locNo))
				End If
			End If
			tmpTag = Nothing
		Next
	End Sub

	''' <summary>
	''' Stores one cell's value into newLocs under the slot, bin and field decoded from the tag.
	''' Location fields are 20 minimum (also kept as text), 40 maximum, 60 reorder level and 95 the
	''' comma-separated bin IDs. Bin fields are 0 name and 10 priority. Other codes, such as 80
	''' stock quantity and bin field 20 stock level, are ignored on import. Empty cells leave the
	''' Set_ flags False, so existing values are not overwritten. Always returns False.
	''' </summary>
	Public Function ImportSetFieldValues(ByVal Tag As zTag, ByVal stkGroup As Stock.StockItem, ByVal CellValue As Object, ByRef DataErrorText As String) As Boolean
		haveAReasonToProcess = True  ' When called, it does mean there are attributes to process
		Dim recoveryFlg As Boolean = False
		Dim locationNumber As Long = 0
		Dim BinNumber As Long = 0
		Dim remainder As Long = 0
		CalcTagNumberFromTagID(Tag.TagID, locationNumber, BinNumber, remainder)
		' The slot entry is created on first use, so the check that follows always succeeds.
		If Not newLocs.ContainsKey(locationNumber) Then newLocs.Add(locationNumber, New SageLine200Locations)
		If newLocs.ContainsKey(locationNumber) Then
			Dim ThisLocRec As SageLine200Locations = newLocs.Item(locationNumber)
			If BinNumber = 0 Then
				Select Case remainder
					Case 20
						If CStr(CellValue) <> "" Then
							ThisLocRec.MinimumLevel = Globals.ConvertStringToDouble(CStr(CellValue))
							ThisLocRec.MinimumLevelStr = CStr(CellValue)
							ThisLocRec.Set_MinimumLevel = True
						End If
					Case 40
						If CStr(CellValue) <> "" Then
							ThisLocRec.MaximumLevel = CDbl(CellValue)
							ThisLocRec.Set_MaximumLevel = True
						End If
					Case 60
						If CStr(CellValue) <> "" Then
							ThisLocRec.Set_ReorderLevel = True
							ThisLocRec.ReorderLevel = CDbl(CellValue)
						End If
					Case 95
						' Kept even when blank. CompareAndMatchDbKey splits it to attach existing
						' bin keys to bins 1, 2 and onward.
						ThisLocRec.StLoc1BinID = CStr(CellValue)
					Case Else
				End Select
			Else
				' A bin entry is created for any bin tag, but only a non-empty name or priority
				' sets _containsValue, which UpdateBins requires before saving.
				If Not ThisLocRec.bins.ContainsKey(BinNumber) Then
					Dim tmpBins As New SageLine200LocationsBins
					ThisLocRec.bins.Add(BinNumber, tmpBins)
				End If
				Select Case remainder
					Case 10
						If CellValue <> "" Then
							ThisLocRec.bins(BinNumber).Priority = CellValue
							ThisLocRec.bins(BinNumber)._containsValue = True
							ThisLocRec.bins(BinNumber).Set_Priority = True
						End If
					Case 0
						If CellValue <> "" Then
							ThisLocRec.bins(BinNumber).Name = CellValue
							ThisLocRec.bins(BinNumber)._containsValue = True
							ThisLocRec.bins(BinNumber).Set_Name = True
						End If
					Case Else
				End Select
			End If
			ThisLocRec = Nothing
		End If
		Return recoveryFlg
	End Function

	''' <summary>
	''' Checks the tag mapping before import. In each block from 110000 to 200000, a StLocXXMin tag
	''' (+20) may be mapped only if the previous slot's is. lastTagNo starts at 100020, so mapping
	''' slot 2 (120020) without slot 1 gives a gap of 20000 and fails. Bin-name tags (+100 to +1000)
	''' must likewise run from bin 1 without gaps, and bin 1 needs the block's BinID tag (+95).
	''' Returns False after showing the first problem.
	''' </summary>
	Public Function validateTags() As Boolean
		NumberOfBinTagColumnsMapped = 0
		Dim lastTagNo As Long = 100020
		Dim LocationNumberChecker As Long = 110000
		Do Until LocationNumberChecker > 200000
			Dim tmpLoc As Long = LocationNumberChecker + 20
			Dim lastBinTagNo As Long
			If templateStructure.tagDefinitions.GetTagColumnByID(tmpLoc) > 0 Then
				If (tmpLoc - lastTagNo) > 10000 Then
					MsgBox("You have specified tags for StLocXXMin.  These must be consistantly specified.  You can not specify 1,2 and 4 and miss out 3.", MsgBoxStyle.Critical, ApplicationName)
					Return False
				Else
					lastTagNo = tmpLoc
					NumberOfBinTagColumnsMapped += 1
				End If
			End If

			' The bin check restarts for each block. Bin 1 of block 110000 is 110100, a gap of
			' exactly 100, which passes.
			lastBinTagNo = LocationNumberChecker
			Dim BinNumberChecker As Long = 100
			Do Until BinNumberChecker > 1000
				tmpLoc = LocationNumberChecker + BinNumberChecker
				If templateStructure.tagDefinitions.GetTagColumnByID(tmpLoc) > 0 Then
					If (tmpLoc - lastBinTagNo) > 100 Then
						' (LocationNumberChecker - 100000) / 10000 gives the slot number shown to
						' the user, e.g. 130000 gives 3.
						MsgBox("You have specified tags for StLoc" & CInt((LocationNumberChecker - 100000) / 10000) & "Bin1-10.  These must be consistantly specified.  You can not specify 1,2 and 4 and miss out 3.", MsgBoxStyle.Critical, ApplicationName)
						Return False
					Else
						lastBinTagNo = tmpLoc
						NumberOfBinTagColumnsMapped += 1
						If BinNumberChecker = 100 Then
							'IF bin 1 specified, then bin id required
							Dim tmpBinID As Long = templateStructure.tagDefinitions.GetTagColumnByID(tmpLoc - 5)
							If tmpBinID = 0 Then
								MsgBox("You have specified tag for StLoc" & CInt((LocationNumberChecker - 100000) / 10000) & "Bin1, but have not added tag StLoc" & CInt((LocationNumberChecker - 100000) / 10000) & "BinID tag.  Please add as this is need to store Bin record ID's, used as part of the update process.", MsgBoxStyle.Critical, ApplicationName)
								Return False
							End If
						End If
					End If
				End If
				BinNumberChecker += 100
			Loop
			LocationNumberChecker += 10000
		Loop
		Return True
	End Function

	''' <summary>
	''' Prepares newLocs for saving. A slot is marked for processing only when at least one of its
	''' bins has a name. A marked slot takes the warehouse item key from currentLocs for the same
	''' slot, so a key of 0 later means the warehouse item must be added. The BinID text is split on
	''' commas and the n-th key is given to bin n: "501,502" gives bin 1 key 501 and bin 2 key 502.
	''' </summary>
	Public Sub CompareAndMatchDbKey()
		Dim currentBin As String = ""
		For Each locPos As KeyValuePair(Of Long, SageLine200Locations) In newLocs
			For Each binNamePair As KeyValuePair(Of Long, SageLine200LocationsBins) In locPos.Value.bins
				If binNamePair.Value.Name <> "" Then
					locPos.Value._containsValue = True
					Exit For
				End If
			Next
			If locPos.Value._containsValue Then
				If currentLocs.ContainsKey(locPos.Key) Then
					locPos.Value.WarehouseItemDbKey = currentLocs(locPos.Key).WarehouseItemDbKey
				End If
				currentBin = locPos.Value.StLoc1BinID
				Dim BinsToProcess() As String = currentBin.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
				Dim BinCounter As Long = 1
				For Each BinId As String In BinsToProcess
					If locPos.Value.bins.ContainsKey(BinCounter) Then
						With locPos.Value.bins(BinCounter)
							.BinItemDbKey = Globals.ConvertStringToDouble(BinId)
						End With
					End If
					BinCounter += 1
				Next
			End If
		Next
	End Sub

	''' <summary>
	''' Adds or updates the bins recorded in newLocs for one slot against the given warehouse item.
	''' Bins without a key are added, with a priority only when one was given, and their new key is
	''' stored. Bins with a key are fetched by key, and only fields whose Set_ flags are True are
	''' changed. Any exception other than an accounting one records DataErrorText and returns at
	''' once.
	''' </summary>
	Public Sub UpdateBins(ByVal locIndex As Long, ByVal locationRec As Stock.WarehouseItem, ByVal StkCode As String, ByVal StockItem As Stock.StockItem, ByRef DataErrorText As String, ByVal StopAllFlg As Boolean)
		Dim NewBinAddedFlg As Boolean = False
		If newLocs.ContainsKey(locIndex) Then
			Dim ThisLocRec As SageLine200Locations = newLocs.Item(locIndex)
			' Only bins marked by ImportSetFieldValues are touched. Bins in the database that are
			' not on the sheet are left alone.
			For Each ValuePair As KeyValuePair(Of Long, SageLine200LocationsBins) In newLocs.Item(locIndex).bins
				Dim bin As SageLine200LocationsBins = ValuePair.Value
				If bin._containsValue Then
					If bin.BinItemDbKey = 0 Then
						'add bin
						Dim intBin As New Stock.BinItem
						Dim capFunctionName As String = "Add BIN " & StkCode & " " & LocationsCode(locIndex) & " Bin:" & bin.Name
						Dim DBCollectionName As String = "Sage.Accounting.Stock.BinItems"
						acc.exceptionHandler.AddAllowables(intBin, DBCollectionName)
						' Loops until the save succeeds or the shared handler returns anything
						' other than a retry action.
						Do
							Try
								If bin.Priority = "" Then
									intBin = locationRec.AddBin(bin.Name)
								Else
									intBin = locationRec.AddBin(bin.Name, bin.Priority)
								End If
								intBin.Update()
								bin.BinItemDbKey = intBin.BinItem
								NewBinAddedFlg = True
								Exit Do
							Catch acEx As Exceptions.SageAccountingException
								Select Case acc.exceptionHandler.HandleException(intBin, DBCollectionName, capFunctionName, acEx, DataErrorText, StopAllFlg, "")
									Case ExceptionsHandler.retryAction.RETRY_IMMEDIATELY : 'try again
									Case ExceptionsHandler.retryAction.RETRY_AFTER_USER_CORRECTS : 'try again
									Case Else : Exit Do
								End Select
							Catch ex As Exception
								DataErrorText = "Add BIN " & StkCode & " " & LocationsCode(locIndex) & " Bin:" & bin.Name & "'- " & ex.Message
								Exit Sub
							End Try
						Loop
					Else
						'Update bin
						Dim BinSearch As New Stock.BinItems
						BinSearch.Query.Filters.Add(New Sage.ObjectStore.Filter("BinItem", ValuePair.Value.BinItemDbKey))
						Dim intBin As Stock.BinItem = BinSearch.First
						' A key that no longer matches a bin is skipped without setting an error.
						If Not IsNothing(intBin) Then
							Dim capFunctionName As String = "Update BIN " & StkCode & " " & LocationsCode(locIndex) & " Bin:" & bin.Name
							Dim DBCollectionName As String = "Sage.Accounting.Stock.BinItems"
							acc.exceptionHandler.AddAllowables(intBin, DBCollectionName)
							Do
								Try
									If bin.Set_Priority Then intBin.AllocationPriorityText = bin.Priority
									If bin.Set_Name Then intBin.BinName = bin.Name
									intBin.Update()
									Exit Do
								Catch acEx As Exceptions.SageAccountingException
									Select Case acc.exceptionHandler.HandleException(intBin, DBCollectionName, capFunctionName, acEx, DataErrorText, StopAllFlg, "")
										Case ExceptionsHandler.retryAction.RETRY_IMMEDIATELY : 'try again
										Case ExceptionsHandler.retryAction.RETRY_AFTER_USER_CORRECTS : 'try again
										Case Else : Exit Do
									End Select
								Catch ex As Exception
									DataErrorText = "Update BIN " & StkCode & " " & LocationsCode(locIndex) & " Bin:" & bin.Name & "'- " & ex.Message
									Exit Sub
								End Try
							Loop
						End If
					End If
				End If
				bin = Nothing
			Next
			ThisLocRec = Nothing
		End If

		' After an add, all known bin keys for the slot are written back, comma-separated without
		' a leading comma, to the BinID column of the current row. The next import then updates
		' these bins instead of adding them again. For example, slot 2 uses tag 100000 + 2*10000 +
		' 95 = 120095.
		If NewBinAddedFlg Then
			Dim BinsString As String = ""
			For Each ValuePair As KeyValuePair(Of Long, SageLine200LocationsBins) In newLocs.Item(locIndex).bins
				If ValuePair.Value.BinItemDbKey > 0 Then
					If BinsString = "" Then
						BinsString = ValuePair.Value.BinItemDbKey
					Else
						BinsString = BinsString & "," & ValuePair.Value.BinItemDbKey
					End If
				End If
			Next
			'ok save to current record
			Dim tmpLetterLoc As Long = 100000 + (locIndex * 10000) + 95
			Dim tmpLocLetter As Long = templateStructure.tagDefinitions.GetTagColumnByID(tmpLetterLoc)
			If tmpLocLetter > 0 Then
				excelHelper.ActiveSheetSetCellTextRef(templateStructure.RowCurrent, tmpLocLetter, BinsString)
			End If
		End If
	End Sub

	''' <summary>
	''' Saves the collected newLocs for one stock item. It returns at once unless
	''' ImportSetFieldValues has run, then loads the item's current warehouse data and matches keys.
	''' Each marked slot either gets a new warehouse item with all three levels (unset levels go in
	''' as 0), or, when the item exists, is updated only if a flagged level differs from the stored
	''' one. Bins are processed in either case. Returns False on every path.
	''' </summary>
	Public Function ImportProcess(ByVal StkCode As String, ByVal StockItem As Stock.StockItem, ByRef DataErrorText As String, ByVal StopAllFlg As Boolean, ByVal AddingNewRecord As Boolean) As Boolean
		Dim recoveryFlg As Boolean = False

		'Doing the loading here provides some form of a cache to minimise going backinto the database every time.
		If haveAReasonToProcess = False Then Exit Function
		LoadRelatedItems(StkCode, StockItem, StopAllFlg)
		CompareAndMatchDbKey()

		For Each LocationValuePair As KeyValuePair(Of Long, SageLine200Locations) In newLocs
			With LocationValuePair
				Dim locationRec As Stock.WarehouseItem
				Dim LocationData As SageLine200Locations = .Value
				Dim locationIndex As Long = .Key
				If LocationData._containsValue Then
					If LocationData.WarehouseItemDbKey = 0 Then
						' NEW Record to be added
						locationRec = StockItem.Warehouses.AddNew
						Dim capFunctionName As String = "Add Warehouse " & StkCode & " " & LocationsCode(locationIndex)
						Dim DBCollectionName As String = "Sage.Accounting.Stock.WarehouseItems"
						acc.exceptionHandler.AddAllowables(locationRec, DBCollectionName)
						Do
							Try
								With locationRec
									.Item = StockItem
									' The warehouse is found by the slot's name, not by the ID
									' held in LocationsID.
									.Warehouse = acc.curDB.stock.lookup.location.getObjByCode(LocationsCode(locationIndex))
									.MaximumLevel = CDec(LocationData.MaximumLevel)
									.MinimumLevel = CDec(LocationData.MinimumLevel)
									.ReorderLevel = CDec(LocationData.ReorderLevel)
								End With
								locationRec.Update()
								' Bins are saved only after the warehouse item itself has been
								' saved.
								UpdateBins(locationIndex, locationRec, StkCode, StockItem, DataErrorText, StopAllFlg)

								Exit Do
							Catch acEx As Exceptions.SageAccountingException
								Select Case acc.exceptionHandler.HandleException(locationRec, DBCollectionName, capFunctionName, acEx, DataErrorText, StopAllFlg, "")
									Case ExceptionsHandler.retryAction.RETRY_IMMEDIATELY : 'try again
									Case ExceptionsHandler.retryAction.RETRY_AFTER_USER_CORRECTS : 'try again
									Case Else : Exit Do
								End Select
							Catch ex As Exception
								DataErrorText = "Delete  Alternative Stock item '" & StkCode & " " & LocationsCode(locationIndex) & "'- " & ex.Message
								Return recoveryFlg
							End Try
						Loop
					Else
						'Check if it actually needs updating
						Dim currentData As SageLine200Locations = currentLocs.Item(locationIndex)
						Dim NeedsUpdating As Boolean = False
						If IsNothing(currentData) Then
							NeedsUpdating = True
						Else
							If LocationData.Set_MinimumLevel Then
								If LocationData.MinimumLevel <> currentData.MinimumLevel Then
									NeedsUpdating = True
								End If
							End If
							If LocationData.Set_MaximumLevel Then
								If LocationData.MaximumLevel <> currentData.MaximumLevel Then
									NeedsUpdating = True
								End If
							End If
							If LocationData.Set_ReorderLevel Then
								If LocationData.ReorderLevel <> currentData.ReorderLevel Then
									NeedsUpdating = True
								End If
							End If
						End If
						If NeedsUpdating Then
							' Fetched by warehouse ID and stock item key, not by the stored
							' warehouse item key.
							Dim existingLocationRec As Stock.WarehouseItem = getLocationObjByDbKey(LocationsID(locationIndex), StockItem.Item)
							'existing record
							If Not IsNothing(existingLocationRec) Then
								Dim capFunctionName As String = "Add Update " & StkCode & " " & LocationsCode(locationIndex)
								Dim DBCollectionName As String = "Sage.Accounting.Stock.WarehouseItems"
								acc.exceptionHandler.AddAllowables(existingLocationRec, DBCollectionName)
								Do
									Try
										With existingLocationRec
											If LocationData.Set_MaximumLevel Then .MaximumLevel = CDec(LocationData.MaximumLevel)
											If LocationData.Set_MinimumLevel Then .MinimumLevel = CDec(LocationData.MinimumLevel)
											If LocationData.Set_ReorderLevel Then .ReorderLevel = CDec(LocationData.ReorderLevel)
										End With
										existingLocationRec.Update()
										UpdateBins(locationIndex, existingLocationRec, StkCode, StockItem, DataErrorText, StopAllFlg)
										Exit Do
									Catch acEx As Exceptions.SageAccountingException
										Select Case acc.exceptionHandler.HandleException(existingLocationRec, DBCollectionName, capFunctionName, acEx, DataErrorText, StopAllFlg, "")
											Case ExceptionsHandler.retryAction.RETRY_IMMEDIATELY : 'try again
											Case ExceptionsHandler.retryAction.RETRY_AFTER_USER_CORRECTS : 'try again
											Case Else : Exit Do
										End Select
									Catch ex As Exception
										DataErrorText = "Delete  Alternative Stock item '" & StkCode & " " & LocationsCode(locationIndex) & "'- " & ex.Message
										Return recoveryFlg
									End Try
								Loop
							Else
								DataErrorText = "Could not find location record to update. Location Tag " & locationIndex & " ID"
							End If
						Else
							' The levels are unchanged, but the warehouse item is still fetched so
							' its bins can be added or updated.
							Dim locationRec2 As Stock.WarehouseItem = getLocationObjByDbKey(LocationsID(locationIndex), StockItem.Item)
							If Not IsNothing(locationRec2) Then
								UpdateBins(locationIndex, locationRec2, StkCode, StockItem, DataErrorText, StopAllFlg)
							Else
								DataErrorText = "Could not find location record to update. Location Tag " & locationIndex & " ID"
							End If
						End If

					End If
				End If
				LocationData = Nothing
			End With
		Next
		'If adding new record  set the default warehouse for the BOM - if required
		If AddingNewRecord Then
			If StockItem.BOMItemType <> Sage.Accounting.Stock.BOMItemTypeEnum.None Then
				If LocationsID(1) > 0 Then
					acc.curDB.manufacturing.bom.warehouse.setDefaulManufacturingWarehouse(StockItem, LocationsID(1))
				End If
			End If
		End If
		Return recoveryFlg
	End Function

	''' <summary>
	''' Finds the warehouse item that links a warehouse to a stock item. Callers treat Nothing as
	''' not found.
	''' </summary>
	Private Function getLocationObjByDbKey(ByVal WharehouseDbKey As Long, ByVal StockItemDbKey As Long) As Stock.WarehouseItem
		Dim locSearch As New Stock.WarehouseItems
		locSearch.Query.Filters.Add(New Sage.ObjectStore.Filter("WarehouseDbKey", WharehouseDbKey))
		locSearch.Query.Filters.Add(New Sage.ObjectStore.Filter("ItemDbKey", StockItemDbKey))
		Return locSearch.First()
	End Function

	''' <summary>
	''' Returns False only when some bin of the slot in currentLocs has _containsValue set and stock
	''' above 0. The slot must already be in currentLocs, because the dictionary indexer raises an
	''' exception for a missing key.
	''' </summary>
	Public Function doesLocationHaveNoBinStock(ByVal locationNo As Long) As Boolean
		Dim RetObject As Boolean = True
		For Each BinPair As KeyValuePair(Of Long, SageLine200LocationsBins) In currentLocs(locationNo).bins
			If BinPair.Value._containsValue Then
				If BinPair.Value.InStkLevel > 0 Then
					RetObject = False
					Exit For
				End If
			End If
		Next

		Return RetObject
	End Function

	''' <summary>
	''' Reloads currentLocs only when the stock code differs from the last one loaded, so repeated
	''' calls for the same item reuse the cache.
	''' </summary>
	Public Function LoadRelatedItems(ByVal StkCode As String, ByVal StkRec As Stock.StockItem, ByVal StopAllFlg As Boolean) As Boolean
		Dim retFlg As Boolean = False
		If LastStkCode <> StkCode Then
			LastStkCode = StkCode
			currentLocs.Clear()
			retFlg = LoadStkLocDetails(StkRec)
		Else
			retFlg = True
		End If
		Return retFlg
	End Function


	''' <summary>
	''' Builds currentLocs from the item's warehouse records. Each record is matched to the slot
	''' with the same warehouse ID, and records for warehouses without a slot are ignored. The stock
	''' quantity is confirmed plus unconfirmed. Bins are numbered from 1 in the order the collection
	''' returns them, and the BinID list follows the same order. Always returns True.
	''' </summary>
	Private Function LoadStkLocDetails(ByVal StkRec As Stock.StockItem) As Boolean
		Dim RetFLg As Boolean = False

		For Each WarehouseRec As Stock.WarehouseItem In StkRec.Warehouses
			Dim LocationDBKey As Long = WarehouseRec.WarehouseDbKey
			For LocationIndex As Integer = 1 To MaxLocations
				If LocationDBKey = LocationsID(LocationIndex) Then
					Dim tmpLocWriteH As New SageLine200Locations
					Dim csvBinsS As String = ""
					'ADD Warehouse level values
					With tmpLocWriteH
						.WarehouseItemDbKey = WarehouseRec.WarehouseItem
						.ConfirmedQtyInStock = Convert.ToDouble(WarehouseRec.ConfirmedQtyInStock + WarehouseRec.UnconfirmedQtyInStock)
						.MaximumLevel = Convert.ToDouble(WarehouseRec.MaximumLevel)
						.MinimumLevel = Convert.ToDouble(WarehouseRec.MinimumLevel)
						.ReorderLevel = Convert.ToDouble(WarehouseRec.ReorderLevel)
						Dim BinIndex As Long = 1
						For Each Bin As Stock.BinItem In WarehouseRec.Bins
							Dim tmpBin As New SageLine200LocationsBins
							With tmpBin
								.Name = Bin.BinName

								.InStkLevel = acc.curDB.stock.lookup.location.bins.CalcInStock(Bin)
								.Priority = CStr(Bin.AllocationPriority)

								.BinItemDbKey = Bin.BinItem
								If csvBinsS <> "" Then
									csvBinsS = csvBinsS & "," & Bin.BinItem
								Else
									' The first key gets a leading comma, so keys 501 and 502 give
									' ",501,502". Splitting with RemoveEmptyEntries later drops
									' the empty first part.
									csvBinsS = "," & Bin.BinItem
								End If
							End With
							tmpLocWriteH.bins.Add(BinIndex, tmpBin)
							BinIndex += 1
						Next
					End With
					currentLocs.Add(LocationIndex, tmpLocWriteH)
					currentLocs(LocationIndex).StLoc1BinID = csvBinsS
					Exit For
				End If
			Next
		Next

		RetFLg = True
		Return RetFLg
	End Function


	''' <summary>
	''' Decodes a six-digit tag ID. The 2nd digit is the slot (0 means slot 10), digits 3 and 4 are
	''' the bin number (0 for location fields), and the last two digits are the field code. For
	''' example, 130210 gives slot 3, bin 2, field 10, and 200020 gives slot 10, bin 0, field 20.
	''' </summary>
	Private Sub CalcTagNumberFromTagID(ByVal TagID As Long, ByRef locationNumber As Long, ByRef BinNumber As Long, ByRef remainder As Long)
		Const Char1Pos As Integer = 2
		Const Char1ToStrip As Integer = 1
		Const Char2ToStrip As Integer = 2
		Const Char2StartsAt As Integer = 3
		locationNumber = CLng(Mid(CStr(TagID), Char1Pos, Char1ToStrip))
		If locationNumber = 0 Then locationNumber = 10
		BinNumber = CLng(Mid(CStr(TagID), Char2StartsAt, Char2ToStrip))
		remainder = Globals.ConvertStringToDouble(Right(CStr(TagID), 2))
	End Sub

	''' <summary>
	''' Returns the stored value for a tag, first loading the item's warehouse data if the stock
	''' code has changed.
	''' </summary>
	Public Function GetTagValue(ByVal StkCode As String, ByVal StkRec As Stock.StockItem, ByVal TagID As Long, ByRef StopFlg As Boolean) As String
		If LoadRelatedItems(StkCode, StkRec, StopFlg) Then
			Dim locationNumber As Long = 0
			Dim BinNumber As Long = 0
			Dim remainder As Long = 0
			CalcTagNumberFromTagID(TagID, locationNumber, BinNumber, remainder)
			Return GetTagValue(locationNumber, BinNumber, remainder, TagID)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Maps a decoded tag to a field of currentLocs. Location fields are 20 min, 40 max, 60
	''' reorder, 80 stock quantity and 95 the bin ID list. Bin fields are 0 name, 10 priority and 20
	''' stock level. Reading the minimum level or a bin name marks the slot with _containsValue.
	''' Unknown slots, bins or codes give an empty string.
	''' </summary>
	Private Function GetTagValue(ByVal locationNumber As Long, ByVal BinNumber As Long, ByVal remainder As Long, ByVal TagID As Long) As String
		Dim outValue As Object = Nothing
		If currentLocs.ContainsKey(locationNumber) Then
			Dim ThisLocRec As SageLine200Locations = currentLocs.Item(locationNumber)
			If BinNumber = 0 Then
				Select Case remainder
					Case 20
						outValue = ThisLocRec.MinimumLevel
						ThisLocRec._containsValue = True
					Case 40
						outValue = ThisLocRec.MaximumLevel
					Case 60
						outValue = ThisLocRec.ReorderLevel
					Case 80
						outValue = ThisLocRec.ConfirmedQtyInStock
					Case 95
						outValue = ThisLocRec.StLoc1BinID
					Case Else
				End Select
			Else
				If ThisLocRec.bins.ContainsKey(BinNumber) Then
					Select Case remainder
						Case 0
							outValue = ThisLocRec.bins(BinNumber).Name
							ThisLocRec._containsValue = True
						Case 10
							outValue = ThisLocRec.bins(BinNumber).Priority
						Case 20
							outValue = ThisLocRec.bins(BinNumber).InStkLevel
						Case Else
					End Select
				End If
			End If
			ThisLocRec = Nothing
		End If

		If IsNothing(outValue) Then Return ""
		Return CStr(outValue)
	End Function

	''' <summary>
	''' Location-level values for one slot, used both for sheet input (newLocs) and for database
	''' state (currentLocs). The Set_ flags record which levels came from non-empty cells. A
	''' WarehouseItemDbKey of 0 means no warehouse item exists yet.
	''' </summary>
	Public Class SageLine200Locations
		Public WarehouseItemDbKey As Long = 0
		Public MinimumLevel As Double = 0
		Public MinimumLevelStr As String = ""
		Public MaximumLevel As Double = 0
		Public ConfirmedQtyInStock As Double = 0
		Public ReorderLevel As Double = 0
		Public Set_MinimumLevel As Boolean = False
		Public Set_MaximumLevel As Boolean = False
		Public Set_ReorderLevel As Boolean = False
		Public StLoc1BinID As String = ""
		''' <summary>
		''' Bins keyed by bin number, starting at 1.
		''' </summary>
		Public bins As New Dictionary(Of Long, SageLine200LocationsBins)
		Public _containsValue As Boolean = False
		Public Sub New()
		End Sub
	End Class

	''' <summary>
	''' One bin's values. A BinItemDbKey of 0 means the bin has not been saved yet, and
	''' _containsValue marks the bins UpdateBins should save.
	''' </summary>
	Public Class SageLine200LocationsBins
		Public Name As String = ""
		Public Priority As String = ""
		Public InStkLevel As Double = 0
		Public BinItemDbKey As Long = 0
		Public Set_Name As Boolean = False
		Public Set_Priority As Boolean = False
		Public _containsValue As Boolean = False
		Public Sub New()
		End Sub
	End Class

End Class
