' Imports one spreadsheet row as an order value discount. It reads the discount key (tag 5) and
' the supplier code (tag 10), then loads the discount by key, adds a new one when the key is 0, or
' deletes it with its value breaks when the row is marked for deletion. It then walks each tag
' mapped to a column. Currency (tag 12) and break tags (IDs 1000–1999) get special handling, and
' every other tag is written to the discount field named by its SQLName. The discount is saved and
' a new key is written back to the sheet. Only then is qtyBreaks asked to import the breaks, using
' the values passed to it during the tag walk.
#Region "Imports"
Imports System.Windows.Forms
Imports Sage.Accounting.PriceBook
Imports Sage.Accounting.Sales
Imports Sage.Accounting.Purchase
Imports Sage.ObjectStore
#End Region

#Region "Imports,Order Value Discount ORDVAL Pricing Structure 560"
Public Class ImportSage200OrdVal : Inherits ImportCommon

	''' <summary>
	''' Break helper, created once in the constructor so the same instance lives across every row
	''' this importer handles. It receives break tag values during the tag walk and processes them
	''' after the discount is saved.
	''' </summary>
	Private qtyBreaks As ImportSage200_discQty
	Sub New()
		qtyBreaks = New ImportSage200_discQty()
	End Sub

	''' <summary>
	''' Stores the import type in the inherited field before starting the inherited top-level
	''' import.
	''' </summary>
	Sub Import()
		importType = zSage200importType.Sage200ordVal
		Import_Static_TopLevel()
	End Sub

	''' <summary>
	''' Shows an error and returns False unless Ctrl is held down at the moment of the call. With
	''' Ctrl held, validation is handed to the break helper.
	''' </summary>
	Public Function validateTags() As Boolean
		' does not yet support import as each Discount can only be a range of value but can be across multiples accounts

		If My.Computer.Keyboard.CtrlKeyDown = False Then
			MsgBox("Sorry PostTrans does not allow the import of Order Value records...", MsgBoxStyle.Critical, Globals.ApplicationName)
			Return False
		End If

		Return qtyBreaks.validateTags()
	End Function

	''' <summary>
	''' Returns True after a delete attempt or a completed save, and False when the row is skipped.
	''' Jumping to LineEnd passes strErrorMsg to the LineEnd routine, while LineEndDontImport
	''' returns without calling it.
	''' </summary>
	Public Overrides Function ImportRow() As Boolean
		Dim retBool As Boolean = False
		Dim Count_Active As Long = 0
		Dim strErrorMsg As String = ""
		Dim AddingNewRecord As Boolean = False
		Dim blnCreateNewDiscount As Boolean = False
		Dim strCreateNewDiscountCode As String = ""
		Dim blnCurrencyWarningDone As Boolean = False
		Dim strNewScreenName As String = ""
		Dim ImportingRowNo As Long
		Dim SupplierAccountCode As String
		Dim Discount As Sage.Accounting.PriceBook.OrderValueDiscount

		' The loop normally runs once and leaves by Exit Do after the tag walk. It exists so that
		' reverting the currency can Continue Do and re-read the whole row from the top.
		Do
			'------------------------------------------------------------------------
			'Handle fields that that are not handled in generic code
			'------------------------------------------------------------------------       
			ImportingRowNo = CLng(ConvertStringToDouble(templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(5), True, False)))

			'------------------------------------------------------------------------
			'Set Supplier A/C specifically - no code validation as no need to use Sage code for validation
			'------------------------------------------------------------------------
			Dim SupplierAccountCodeTag As zTag = templateStructure.tagDefinitions.GetTagByID(10)
			' An over-long supplier code skips the row by jumping past LineEnd, so the message set
			' here never reaches LineEnd.
			SupplierAccountCode = templateStructure.TagRowImportGetString(SupplierAccountCodeTag, True, True)
			If Len(SupplierAccountCode) > SupplierAccountCodeTag.TextLength Then
				strErrorMsg = "Supplier code cannot not be longer than " & SupplierAccountCodeTag.TextLength
				retBool = False
				GoTo LineEndDontImport
			End If

			'Supplier A/C must exist so always check
			If Len(SupplierAccountCode) > SupplierAccountCodeTag.TextLength Then
				strErrorMsg = "Supplier code cannot not be longer than " & SupplierAccountCodeTag.TextLength
				If templateStructure.extractStopOnAndReportAnyErrors(strErrorMsg, SupplierAccountCodeTag.TagID) Then GoTo LineEnd
			End If

			'---------------------------------------------
			'Find record
			'---------------------------------------------
			Dim srowNoToSearchFor As String = CStr(ImportingRowNo)
			setLastPos(ProcName & ":Find record " & srowNoToSearchFor, "")
			windowManager.frmStatusUpdate("", "Importing discount record:" & CStr(ImportingRowNo) & " " & SupplierAccountCode)

			'---------------------------------------------
			'load or add discount record
			'---------------------------------------------
			Dim discounts As New Sage.Accounting.PriceBook.OrderValueDiscounts
			' Cleared on every pass of the loop, so a restart after a currency revert looks the
			' discount up again.
			Discount = Nothing
			If ImportingRowNo <> 0 Then
				Discount = discounts.Item(ImportingRowNo)  ' always use the DiscountKey
				If IsNothing(Discount) Then
					strErrorMsg = "Cannot find Discount Order Value record '" & ImportingRowNo & "'"
					templateStructure.extractStopOnAndReportAnyErrors(strErrorMsg, 5)
					GoTo LineEndDontImport
				End If
			End If

			'--------------------------------------------------
			'Delete record
			'--------------------------------------------------
			If templateStructure.RowGetShouldDelete() Then
				setLastPos(ProcName & ":Delete record " & srowNoToSearchFor, "")

				' If the deletion warning returns False, the row is skipped with nothing counted.
				If templateStructure.warnAboutDeletion(0) = False Then GoTo LineEndDontImport

				If IsNothing(Discount) = False Then

					' Each failed delete writes "DELETE_NOTALLOWED:" plus the message into tag 1
					' and adds to Count_Error. A Retry result from the handler repeats the delete.
					' A handled exception returns False; an unhandled one leaves the loop and
					' still returns True.
					Try
						strNewScreenName = " Sage.Accounting.PriceBook.OrderValueDiscount"
						acc.exceptionHandler.AddAllowables(Discount, strNewScreenName)
						Do
							Try
								' Every value break on the discount is deleted before the discount
								' itself.
								For Each VDBreak As Sage.Accounting.PriceBook.ValueDiscountBreak In Discount.ValueDiscountBreaks
									VDBreak.Delete()
								Next
								Discount.Delete()
								Count_Delete += 1
								deleteRow.deletedRow(0, 0)

								Exit Do
							Catch ex As Sage.Accounting.Exceptions.SageAccountingException
								Dim ExceptionHandled As Boolean = False
								If acc.exceptionHandler.HandleException(Discount, strNewScreenName, "Delete Order Value Discount", ex, strErrorMsg, ExceptionHandled, "") = eExceptionHandlerReturn.Retry Then
								ElseIf ExceptionHandled Then
									Count_Error += 1
									templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & strErrorMsg, True)
									retBool = False
									GoTo LineEndDontImport
								Else
									Count_Error += 1
									templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & strErrorMsg, True)
									Exit Do
								End If
							Catch ex As Exception
								templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
								Count_Error += 1
								Exit Do
							End Try
						Loop
					Catch ex As Exception
						Count_Error += 1
						templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
					End Try
				Else
					Count_Error += 1
					templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
				End If
				' The delete path returns True even after a failure and never reaches LineEnd.
				' Failures show only in Count_Error and the tag 1 cell.
				retBool = True
				GoTo LineEndDontImport
			End If

			If IsNothing(Discount) = False Then
				'Do nothing. 
			Else
				AddingNewRecord = True
				' The new discount has no usable key until Update; the key is written back to tag
				' 5 after the save.
				Discount = CType(discounts.AddNew, Sage.Accounting.PriceBook.OrderValueDiscount)
			End If

			'---------------------------------------------
			'Initialisation
			'----------------------------------------------
			setLastPos(ProcName & " : Initialisation Do Tags ", "")
			' Tags with a column that are not read-only are read from the row. Manual tags go
			' through the Select below. Any other tag is checked through accLookup when ConID > 0
			' and is then written by SQLName. Tags without a column only get defaults, and only on
			' new records.
			For Each kvp As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
				Dim tagA As zTag = kvp.Value
				If runningOnDevMachine Then
					If tagA.STOPcode Then Debugger.Break() ' check which tag we are to STOP on
				End If
				If (tagA.ExcelColumnNo > 0) Then
					'------------------------------------------------------------------------
					'Do not do any processing if tag is read only
					'------------------------------------------------------------------------
					If tagA.ReadOnlyValue Then
						Continue For
					End If

					'------------------------------------------------------------------------
					'get tag value
					'------------------------------------------------------------------------
					setLastPos(ProcName & ":Get value record " & srowNoToSearchFor, "")
					If runningOnDevMachine Then
						If tagA.STOPcode Then Debugger.Break()
					End If
					Dim tagValue = templateStructure.TagRowImportGet(kvp.Value, AddingNewRecord, False, True, False, True)
					Dim DoDefaultProcessing As Boolean = False

					'------------------------------------------------------------------------
					'Normal processing
					'------------------------------------------------------------------------
					If tagA.ProcessManuallyImport Then
						'maybe we are on a VARorFUNC field

						setLastPos(ProcName & ":Get value record " & srowNoToSearchFor & " " & tagA.PostransName & " = " & tagA.SQLName, "X")
						If runningOnDevMachine Then
							If tagA.STOPcode Then Debugger.Break()
						End If
						DoDefaultProcessing = False

						'---------------------------------------------------------------------------------------------------------------------------------
						'Check for fields that are read from the SAGE file but are handled manually or by a variable or functions
						'---------------------------------------------------------------------------------------------------------------------------------
						Select Case kvp.Value.TagID
							' On a new record, a valid currency is simply assigned. On an existing
							' record, the code part before any comma is compared with the current
							' code. Example: if the cell reads EUR and the current code is GBP, an
							' assignment is tried. If it throws, the user is asked whether to
							' revert. Yes writes GBP back into the cell and restarts the row once,
							' because blnCurrencyWarningDone survives the restart. No skips the
							' row.
							Case 12
								'---------------------------------------------------------------------------------------------------------------------------------
								'Currency can only be changed while the record is not yet live
								'---------------------------------------------------------------------------------------------------------------------------------
								If AddingNewRecord Then
									If tagValue <> "" Then
										If acc.curDB.currency.validate(tagValue, strErrorMsg) Then
											Discount.Currency = acc.curDB.currency.getObjByISOcode(tagValue)
										End If
									End If
								Else
									If (tagValue <> "") And Not (blnCurrencyWarningDone) Then
										' The current ISO code is found from the discount's
										' currency ID so it can be compared with the cell text.
										Dim strCurrentCode = acc.curDB.currency.GetCodeByID(Discount.Currency.SYSCurrencyID)
										Dim strNewCode As String = tagValue
										Tools.Text.ExtractCodeIfNeedBe(strNewCode, ",")

										If strNewCode <> strCurrentCode Then
											If acc.curDB.currency.validate(tagValue, strErrorMsg) Then
												Try
													Discount.Currency = acc.curDB.currency.getObjByISOcode(tagValue)
												Catch ex As Exception
													windowManager.frmStatusTempHide()
													templateStructure.RowCurrent_MoveToCellbyTagID(12)
													Dim resp As DialogResult = MsgBox("You have nominated to change the currency from " & strCurrentCode & " to " & tagValue & " but this cannot be edited on a LIVE account." & vbCrLf & vbCrLf & "Revert back to " & strCurrentCode & "?", MsgBoxStyle.YesNo, Globals.ApplicationName)
													If resp = DialogResult.Yes Then
														templateStructure.RowCurrent_SetCellValueByTagID(12, strCurrentCode)
														windowManager.frmStatusTempShowAgain()
														blnCurrencyWarningDone = True
														Continue Do
													Else
														GoTo LineEndDontImport
													End If
												End Try
											End If
										End If
									End If
								End If
							' Break tags are passed to qtyBreaks only when RowCRCCheck(2) passes;
							' otherwise they are ignored here. Other manual tags are not written
							' at all.
							Case Else
								'---------------------------------------------------------------------------------------------------------------------------------
								'Value break fields are imported in separate class
								'---------------------------------------------------------------------------------------------------------------------------------
								If tagA.TagID > 999 And tagA.TagID < 2000 Then
									If templateStructure.RowCRCCheck(2) Then
										qtyBreaks.ImportSetFieldValues(kvp.Value, tagValue, strErrorMsg)
										DoDefaultProcessing = False
									End If
								End If
						End Select
					Else
						'------------------------------------------------------------------------
						'Get tag value if CRC check ok
						'------------------------------------------------------------------------
						setAutoImportErrorMessage(kvp.Value)  'to get tag info if read fails

						' use CodeLookup to feed value back direct into Sage
						Select Case kvp.Value.TagID
							Case Else
								' A tag with a ConID must pass the accLookup check, or the whole
								' row is skipped.
								If tagA.ConID > 0 Then
									If Not (accLookup.validate(kvp.Value)) Then GoTo LineEndDontImport
								End If

						End Select
						DoDefaultProcessing = True
					End If

					If DoDefaultProcessing Then
						'------------------------------------------------------------------------
						'now do processing common to up flag and lookup methods
						'------------------------------------------------------------------------
						LastErrorPosition2 = "Setting PostTrans tag '" & tagA.PostransName & "' which is defined as Sage 200 fieldname '" & kvp.Value.SQLName & "' = " & tagValue
						Discount.Fields(tagA.SQLName).Value = tagValue 'Essential
						Count_Active += 1
					End If

					' After each tag, any pending error message is offered to
					' extractStopOnAndReportAnyErrors. A True result ends the row through LineEnd.
					If templateStructure.extractStopOnAndReportAnyErrors(strErrorMsg, tagA.TagID) Then GoTo LineEnd
				Else
					' On an update, tags without a column are left untouched, so existing field
					' values are kept.
					If AddingNewRecord = True Then
						If tagA.DefaultValue <> "" Then
							setLastPos(ProcName & " : Set default value " & srowNoToSearchFor & " " & tagA.PostransName & " = " & tagA.DefaultValue, "X")
							Discount.Fields(tagA.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(kvp.Value)
						End If
					End If
				End If

			Next kvp
			Exit Do
		Loop

		templateStructure.RowImportEndProcess()
		setLastPos(ProcName & " : End of process", "X")
		'----------------------------------------------------------------------
		Dim AuditTitle As Object
		' This audit title is passed to the exception handler if the save fails.
		If AddingNewRecord = True Then
			AuditTitle = "Add Discount Order Value rec " & SupplierAccountCode
		Else
			AuditTitle = "Update Discount Order Value rec " & SupplierAccountCode
		End If

		'write discount information
		strNewScreenName = "Sage.Accounting.PriceBook.OrderValueDiscount"
		' The discount is saved only when RowCRCCheck(1) passes. The loop repeats Update whenever
		' the handler returns Retry.
		acc.exceptionHandler.AddAllowables(Discount, strNewScreenName)
		Do
			Try
				'Updates Discounts if CRC Check OK.
				If templateStructure.RowCRCCheck(1) Then
					Discount.Update()
					If AddingNewRecord Then
						' Writing the generated key into tag 5 means the next import of this sheet
						' finds the discount by key instead of adding another.
						templateStructure.RowCurrent_SetCellValueByTagID(5, CLng(Discount.OrderValueDiscount))
					End If
				End If

				Exit Do
			Catch ex As Sage.Accounting.Exceptions.SageAccountingException
				Dim ExceptionHandled As Boolean = False
				' Retry repeats Update. A handled exception skips the row. An unhandled one goes
				' to LineEnd with retBool False, and the breaks are not processed.
				If acc.exceptionHandler.HandleException(Discount, strNewScreenName, AuditTitle, ex, strErrorMsg, ExceptionHandled, "") = eExceptionHandlerReturn.Retry Then
				ElseIf ExceptionHandled Then
					retBool = False
					GoTo LineEndDontImport
				Else
					retBool = False
					GoTo LineEnd
				End If
			Catch ex As Exception
				' Any non-Sage exception records the message and goes to LineEnd with retBool
				' still False, so no breaks are imported.
				strErrorMsg = "The " & TableName & " could not be written. " & ex.Message
				GoTo LineEnd
			End Try
		Loop

		'---------------------------
		'all lines processing
		'---------------------------
		Dim blnRowAllLinesProcessingError As Boolean = False

		'Only do this for unlocked fields
		If templateStructure.RowCRCCheck(2) Then
			' CStr(ImportingRowNo) is still the key read from the sheet, so it is "0" for a newly
			' added discount. The saved Discount object is passed as well. An error flag from the
			' helper skips the row without calling LineEnd.
			qtyBreaks.OrderValueDiscount_ImportProcess(CStr(ImportingRowNo), SupplierAccountCode, Discount, strErrorMsg, blnRowAllLinesProcessingError)
			If blnRowAllLinesProcessingError Then
				'Stop processing entire record  
				retBool = False
				GoTo LineEndDontImport
			End If
		End If

		' Reached only when the save and the break processing both finished without a skip.
		retBool = True
LineEnd:
		LineEnd(strErrorMsg, AddingNewRecord)
LineEndDontImport:

		Return retBool

	End Function

End Class
#End Region
