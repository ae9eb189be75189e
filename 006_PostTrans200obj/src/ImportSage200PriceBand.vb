' Imports one spreadsheet row as a price band, keyed by the band name in tag 8. The band is looked
' up by name. A row marked for deletion deletes it through Delete_Record. If no band is found, the
' user is asked whether to create one, and optionally whether to copy prices from another band
' named in tag 11. Mapped tags are written to the band's fields by SQLName, and the currency (tag
' 10) must be valid or the row fails. After the tag walk, the copy source is resolved and the band
' is saved, and only then are stock item prices created and set.
#Region "Imports,Price Band PRICEBAND Pricing Structure"

Imports Sage.Accounting.PriceBook
Imports Sage.Accounting.Sales
Imports Sage.Accounting.Purchase
Imports Sage.ObjectStore

#End Region

Public Class ImportSage200PriceBand : Inherits ImportCommon

	''' <summary>
	''' Stores the import type in the inherited field before starting the inherited top-level
	''' import.
	''' </summary>
	Sub Import()
		importType = zSage200importType.Sage200priceBand
		Import_Static_TopLevel()
	End Sub

	''' <summary>
	''' Returns True after a delete attempt or a save attempt. It returns the doFatalImportError
	''' result on an invalid currency or copy source, and False on Cancel or a failed lookup.
	''' </summary>
	Public Overrides Function ImportRow() As Boolean
		Dim retBool As Boolean = False
		Dim Count_Active As Long = 0
		Dim strErrorMsg As String = ""
		Dim AddingNewRecord As Boolean = False
		Dim blnCreateNewDiscount As Boolean = False
		Dim strCreateNewDiscountCode As String = ""

		'------------------------------------------------------------------------
		'Set Price Band code specifically - no code validation as no need to use Sage code for validation
		'------------------------------------------------------------------------
		Dim AccountCodeTag As zTag = templateStructure.tagDefinitions.GetTagByID(8)
		' An over-long name is reported, and processing goes on unless
		' extractStopOnAndReportAnyErrors says to stop.
		Dim AccountCodeValue As String = templateStructure.TagRowImportGetString(AccountCodeTag, True, False)
		If Len(AccountCodeValue) > AccountCodeTag.TextLength Then
			strErrorMsg = "Price Band code cannot not be longer than " & AccountCodeTag.TextLength
			If templateStructure.extractStopOnAndReportAnyErrors(strErrorMsg, AccountCodeTag.TagID) Then GoTo LineEnd
		End If

		'---------------------------------------------
		'Find record
		'---------------------------------------------
		Dim srowNoToSearchFor As String = AccountCodeValue
		setLastPos(ProcName & ":Find record " & srowNoToSearchFor, "")
		windowManager.frmStatusUpdate("", "Importing price band:" & AccountCodeValue)

		'---------------------------------------------
		'load or add price band record
		'---------------------------------------------
		Dim PriceBands As New Sage.Accounting.PriceBook.PriceBands

		' The query filters on Name equal to the row's code. A Nothing result from First is
		' treated below as no existing band.
		PriceBands.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", AccountCodeValue))
		Dim PriceBand As Sage.Accounting.PriceBook.PriceBand = PriceBands.First

		'--------------------------------------------------
		'Delete record
		'--------------------------------------------------
		If templateStructure.RowGetShouldDelete() Then
			setLastPos(ProcName & ":Delete record " & srowNoToSearchFor, "")

			If templateStructure.warnAboutDeletion(0) = False Then GoTo LineEndDontImport

			If IsNothing(PriceBand) = False Then
				'if system needs to check if we can allow deletion then add the code here to set strErrorMsg to the error message - otherwise it will be {}
				Try
					' Delete_Record reports refusal through its return value and strErrorMsg.
					' Exceptions are only written to debug output, and the row still returns True.
					If Delete_Record(PriceBand, strErrorMsg) Then
						deleteRow.deletedRow(0, 0)
						Count_Delete += 1
					Else
						Count_Error += 1
						templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & strErrorMsg, True)
					End If
				Catch ex As Exception
					Debug.WriteLine(ex.Message)
				End Try
			Else
				Count_Error += 1
				templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
			End If
			retBool = True
			GoTo LineEndDontImport
		End If

		Dim blnCreatePriceBook As Boolean = False
		Dim strPriceBookFrom As String = ""

		If IsNothing(PriceBand) = False Then
			'Choose to Over write
		Else
			AddingNewRecord = True

			' Tag 11 holds the name of the band whose prices are to be copied.
			strPriceBookFrom = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(11), True, True)
			If strPriceBookFrom <> "" Then
				' Yes sets blnCreatePriceBook, No creates the band without prices, and Cancel
				' skips the row.
				Select Case MsgBox("Create new Price Band '" & AccountCodeValue & "' create prices from price band '" & strPriceBookFrom & "'", MsgBoxStyle.YesNoCancel, Globals.ApplicationName)
					Case MsgBoxResult.Cancel
						GoTo LineEndDontImport
					Case MsgBoxResult.No
					Case MsgBoxResult.Yes
						blnCreatePriceBook = True
				End Select
			Else
				Select Case MsgBox("Create new Price Band '" & AccountCodeValue & "' create with empty prices?" &
				   vbCrLf & vbCrLf & "To copy prices from another band specify band to copy in column PbCopy.", MsgBoxStyle.YesNoCancel, Globals.ApplicationName)
					Case MsgBoxResult.Cancel
						GoTo LineEndDontImport
					Case MsgBoxResult.No
					Case MsgBoxResult.Yes
						blnCreatePriceBook = True
				End Select
			End If

			' The new band exists only in memory until Update further down.
			PriceBand = New Sage.Accounting.PriceBook.PriceBand
			PriceBand.Name = AccountCodeValue
		End If

		'---------------------------------------------
		'Initialisation
		'----------------------------------------------
		setLastPos(ProcName & " : Initialisation Do Tags ", "")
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

					'---------------------------------------------------------------------------------------------------------------------------------
					'Check for fields that are read from the SAGE file but are handled manually or by a variable or functions
					'---------------------------------------------------------------------------------------------------------------------------------
					Select Case kvp.Value.TagID
						' Currency is checked on updates as well as new bands. An invalid code
						' makes the row fatal and skips it.
						Case 10
							If Not (acc.curDB.currency.validate(tagValue, strErrorMsg)) Then
								retBool = doFatalImportError(10, "Invalid currency")
								GoTo LineEndDontImport
							End If

							PriceBand.Currency = acc.curDB.currency.getObjByISOcode(tagValue)
						Case Else
					End Select
				Else
					'------------------------------------------------------------------------
					'Get tag value if CRC check ok
					'------------------------------------------------------------------------
					setAutoImportErrorMessage(kvp.Value)  'to get tag info if read fails
					'' use CodeLookup to feed value back direct into Sage
					Select Case kvp.Value.TagID
						Case Else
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
					PriceBand.Fields(tagA.SQLName).Value = tagValue 'Essential
					Count_Active += 1
				End If

				If templateStructure.extractStopOnAndReportAnyErrors(strErrorMsg, tagA.TagID) Then GoTo LineEnd

			Else
				' Defaults fill only new bands, so existing field values survive an update.
				If AddingNewRecord = True Then
					If tagA.DefaultValue <> "" Then
						setLastPos(ProcName & " : Set default value " & srowNoToSearchFor & " " & tagA.PostransName & " = " & tagA.DefaultValue, "X")
						PriceBand.Fields(tagA.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(kvp.Value)
					End If
				End If
			End If

		Next kvp
		templateStructure.RowImportEndProcess()
		setLastPos(ProcName & " : End of process", "X")
		'----------------------------------------------------------------------

		Dim PriceBandFromPriceBand As Sage.Accounting.PriceBook.PriceBand = Nothing

		' The copy source is resolved before Update, so an invalid source name stops the row
		' before the new band is saved.
		If blnCreatePriceBook And strPriceBookFrom <> "" Then
			PriceBandFromPriceBand = acc.curDB.priceBook.lookup.priceBands.getObjByName(strPriceBookFrom)
			If IsNothing(PriceBandFromPriceBand) Then
				retBool = doFatalImportError(11, "Price Band 'to copy from' is invalid")
				GoTo LineEndDontImport
			End If
		End If

		Try
			' The band is saved first, and prices are created for it afterwards. SetPrices copies
			' from the source band only when one was named. Any exception only stores its message,
			' so the row still returns True and LineEnd receives the message.
			PriceBand.Update()
			If blnCreatePriceBook Then
				windowManager.frmStatusUpdate("", "Creating price for price band:" & AccountCodeValue & ", please wait...")
				PriceBand.CreateStockItemPrices()
				If strPriceBookFrom <> "" Then
					PriceBand.SetPrices(Sage.Accounting.PriceBook.NewSellingPriceTerms.BasedOnOtherPriceBand, PriceBandFromPriceBand)
				End If
			End If

		Catch ex As Exception
			strErrorMsg = "The " & TableName & " could not be written. " & ex.Message
		End Try

		retBool = True 'found
LineEnd:
		LineEnd(strErrorMsg, AddingNewRecord)
LineEndDontImport:

		Return retBool

	End Function

End Class
