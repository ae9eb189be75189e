' Prints or emails a transaction that has just been imported, and builds extra lines and
' additional-charge lines for the rows being imported. The print routine reads licence-gated
' switches, header tag values and sheet settings. It picks a layout by transaction type, fills the
' print object's parameters, then either shows a confirmation dialog or sends straight to email
' and printer. The two extra-line functions read a run of tags counted from a base tag ID on the
' current sheet row. They merge repeated codes into one line already held in transLinesExtraLines
' and add new lines under the key Count + 1.
Imports Sage.Accounting.Common
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.SOP
Imports Sage.ObjectStore
Imports Sage.Common


Partial Public Class Sage200Import_Trans


	''' <summary>
	''' Print the transaction just imported
	''' </summary>
	''' <param name="ty"></param>
	''' <param name="ref"></param>
	''' <param name="windowText"></param>
	''' <param name="NeedToResetConnection"></param>
	''' <param name="UserDecimalClickedToPrint"></param>
	''' <remarks></remarks>
	Public Overloads Sub print(ty As Sage200transPrint.Sage200PrintTransType, ByVal ref As String, windowText As String, ByRef NeedToResetConnection As Boolean, Optional ByRef UserDecimalClickedToPrint As Boolean = False)

		' A new print object is built on each call and released at the end, so parameters never
		' carry over from one transaction to the next.
		Dim printobj As New Sage200transPrint

		' Each stage label is stored in LastErrorPosition2, so it holds the last stage reached
		' before any failure.
		LastErrorPosition2 = "print: Stage 1 : read options"

		'print single transaction
		'will actually print if any of print to printer/email chosen
		'Don't print if just saving to the DB

		Dim SW_PrintShowSelections As Object = a1SheetSettings.GetSettingA1(33, zA1SheetSettings.a1DataTypes.a1boolean, False)
		' Each pro-only switch is cleared when the registration check fails, so the rest of the
		' routine treats it as off.
		If SW_PrintShowSelections Then
			'check that they are licensed for direct print
			If registration.isProVersion("Show print options", True) = False Then SW_PrintShowSelections = False
		End If

		Dim SW_PrintEMAIL_A1 As Object = a1SheetSettings.GetSettingA1(40, zA1SheetSettings.a1DataTypes.a1boolean, False)
		If SW_PrintEMAIL_A1 Then
			'check that they are licensed for direct print
			If registration.isProVersion("When sending email, using THprint* tags, and display address", True) = False Then SW_PrintEMAIL_A1 = False
		End If

		Dim SW_PrintDefAccEmail As Object = a1SheetSettings.GetSettingA1(38, zA1SheetSettings.a1DataTypes.a1boolean, False)
		If SW_PrintDefAccEmail Then
			'check that they are licensed for direct print
			If registration.isProVersion("Offer account emails address as well", True) = False Then SW_PrintDefAccEmail = False
		End If

		' This setting is read as a boolean and is used below as the default-printer switch, both
		' in the early exit and in the direct-print test.
		Dim DefaultPrinterName As Object = a1SheetSettings.GetSettingA1(39, zA1SheetSettings.a1DataTypes.a1boolean, False)
		If SW_PrintDefAccEmail Then
			'check that they are licensed for direct print
			If registration.isProVersion("Offer account emails address as well", True) = False Then SW_PrintDefAccEmail = False
		End If


		LastErrorPosition2 = "print: Stage 2 : read Tags"

		Dim TagDeliveryMethod As String
		TagDeliveryMethod = transHeaderMappings.GetHeaderCellValueByTagID(1028)
		' Values shorter than five characters count as no delivery method, e.g. a four-character
		' value becomes empty.
		If Len(TagDeliveryMethod) < 5 Then TagDeliveryMethod = ""

		' Stops before any tag or setting lookups when nothing could be sent. That case needs no
		' delivery method and the show-selections, default-printer and account-email switches all
		' off; a copies tag alone does not keep the routine going.
		If TagDeliveryMethod = "" And (Not SW_PrintShowSelections) And (Not DefaultPrinterName) And (Not SW_PrintDefAccEmail) Then Exit Sub
		Dim email_to As String = transHeaderMappings.GetHeaderCellValueByTagID(1029)

		Dim print_EmailSubj As String = transHeaderMappings.GetHeaderCellValueByTagID(1030)
		LastErrorPosition2 = "print: Stage 3 : read Tags"
		Dim print_EmailAs As String = transHeaderMappings.GetHeaderCellValueByTagID(1031)
		Dim print_EmailAttachments As String = transHeaderMappings.GetHeaderCellValueByTagID(1032)

		' The copies tag text is converted to decimal and then rounded to a whole number by CLng,
		' e.g. "2.6" gives 3; zero or less leaves the print object's own copy count untouched (see
		' the copies assignment below).
		Dim print_CopiesToPrint As Int64 = CLng(ConvertStringToDecimal(transHeaderMappings.GetHeaderCellValueByTagID(1034)))
		Dim print_FormName As String = ""
		LastErrorPosition2 = "print: Stage 4 : read Tags"
		' The form name is read only when header cell 1033 exists; otherwise it stays empty and
		' the per-type layout decides.
		If transHeaderMappings.headerCells.ContainsKey(1033) Then print_FormName = transHeaderMappings.headerCells(1033).CellValueFromHeader

		LastErrorPosition2 = "print: Stage 5 : read settings"

		' Sheet cells A17 to A20 hold the default email address, subject, body and printer name.
		Dim print_EmailAddr As String = sheetSettings.GetSettingByRangeWithConversion("A17", False)
		Dim print_EmailSubjDef As String = sheetSettings.GetSettingByRangeWithConversion("A18", False)
		Dim print_EmailBodyDef As String = sheetSettings.GetSettingByRangeWithConversion("A19", False)
		Dim print_PrinterNameDef As String = sheetSettings.GetSettingByRangeWithConversion("A20", False)

		LastErrorPosition2 = "print: Stage 6 : read layouts"

		' Non-empty header tag values replace the sheet defaults for subject and body.
		If print_EmailSubj <> "" Then print_EmailSubjDef = print_EmailSubj
		If print_EmailAs <> "" Then print_EmailBodyDef = print_EmailAs

		LastErrorPosition2 = "print: Stage 7 : read layouts"

		Dim AQLayout As String = sheetSettings.GetSettingByRangeWithConversion("A38", False)
		Dim SOLayout As String = sheetSettings.GetSettingByRangeWithConversion("A39", False)
		Dim SILayout As String = sheetSettings.GetSettingByRangeWithConversion("A40", False)
		Dim POLayout As String = sheetSettings.GetSettingByRangeWithConversion("A41", False)
		Dim layoutInUse As String = ""

		LastErrorPosition2 = "print: Stage 8 : Set print type"

		' SQ and SP share the same layout setting; any type not listed keeps an empty layout.
		Select Case ty
			Case Sage200transPrint.Sage200PrintTransType.PO
				If POLayout <> "" Then layoutInUse = POLayout
			Case Sage200transPrint.Sage200PrintTransType.SQ, Sage200transPrint.Sage200PrintTransType.SP
				If AQLayout <> "" Then layoutInUse = AQLayout
			Case Sage200transPrint.Sage200PrintTransType.SO
				If SOLayout <> "" Then layoutInUse = SOLayout
			Case Sage200transPrint.Sage200PrintTransType.SI
				If SILayout <> "" Then layoutInUse = SILayout
		End Select

		' A form name from the header tag wins over the per-type layout.
		If print_FormName <> "" Then layoutInUse = print_FormName

		' The tag address is appended after the default with a comma, e.g. default "a@x" and tag
		' "b@y" give "a@x,b@y"; an empty default gives ",b@y".
		If email_to <> "" Then print_EmailAddr = print_EmailAddr & "," & email_to

		Dim emailOtherAddr As String = ""
		' Contact emails are looked up only when the dialog will be shown and the account-email
		' switch is on; customers use the "Account" role, suppliers "Purchase Manager,Account".
		If SW_PrintShowSelections Or UserDecimalClickedToPrint Then
			If SW_PrintDefAccEmail Then
				If ImportTransHeader.SalePurchTrans.header.IsCustomer Then
					emailOtherAddr = acc.curDB.customer.getEmailForContacts(ImportTransHeader.THAccCode, "Account")
				Else
					emailOtherAddr = acc.curDB.supplier.getEmailForContacts(ImportTransHeader.THAccCode, "Purchase Manager,Account")
				End If

			End If
		End If

		LastErrorPosition2 = "print: Stage 11 : Set Params"

		With printobj.params
			.Destination = Sage200transPrint.transPrintDestination.preview
			' The document number is the numeric value of the digits pulled from ref; when none
			' are found the value is zero and printing stops here.
			.DocNumber = Val(Tools.Text.ExtractNumbers(ref, 0, 0, 0))
			If .docNumber = Nothing Then Exit Sub

			.FormNameOrFilename = "#SOPOrderAcknowledgement"
			' Prefixing a bar guarantees a separator, so the text after the last bar is taken both
			' for "Group|Form" and for a bare "Form"; an empty layout yields an empty name and
			' triggers the fallback below.
			If InStr(layoutInUse, "|", CompareMethod.Text) = 0 Then layoutInUse = "|" & layoutInUse
			.FormNameOrFilename = Tools.Text.ExtractLastWord(layoutInUse, "|", 0)
			.Ref = ref

			' Without a layout, SO, SQ, SI and PO fall back to built-in form names; every other
			' type, including SP, shows a message and stops.
			If .FormNameOrFilename = "" Then
				Select Case ty
					Case Sage200transPrint.Sage200PrintTransType.SO
						.FormNameOrFilename = "#SOPOrderAcknowledgement"
					Case Sage200transPrint.Sage200PrintTransType.SQ
						.FormNameOrFilename = "#SOPQuotation"
					Case Sage200transPrint.Sage200PrintTransType.SI
						.FormNameOrFilename = "#SOPInvoice"
					Case Sage200transPrint.Sage200PrintTransType.PO
						.FormNameOrFilename = "#POPOrder"
					Case Else
						MsgBox("Printing not supported for this type of transaction", vbCritical, ApplicationName)
						Exit Sub
				End Select
			End If

			.Title = windowText
			.PrinterName = print_PrinterNameDef
			' The copy count is set only when positive, so the print object's default applies
			' otherwise.
			If print_CopiesToPrint > 0 Then .NoCopiesToPrint = print_CopiesToPrint
			' EmailTO carries the delivery-method tag value, and the collected addresses go to the
			' CC field; a non-empty EmailTO is what later triggers emailing.
			.EmailTO = TagDeliveryMethod
			.emailToaCC = print_EmailAddr
			.EmailSubject = print_EmailSubjDef
			.EmailBody = print_EmailBodyDef
			.emailAttachments = print_EmailAttachments

			.emailOfferOthers = emailOtherAddr
		End With

		'print

		Dim PrintError As String = ""
		Dim PrintingLine As Long = 0

		' Two paths: with the show-selections switch or a user click, a dialog is shown and its
		' result gates printing; otherwise email and printer are sent directly.
		If SW_PrintShowSelections Or UserDecimalClickedToPrint Then
			windowManager.frmStatusTempHide()

			LastErrorPosition2 = "print: Stage 12 : Show dialog"

			'show form to confirm printing
			If printobj.showDialog(SW_PrintEMAIL_A1, DefaultPrinterName) Then

				'print to email
				If printobj.params.EmailTO <> "" Then
					' These tests run on the parameters as they stand after the dialog returns
					' True, so email and printer can both run, email first.
					printobj.params.Destination = Sage200transPrint.transPrintDestination.email
					' The third argument is False on the dialog path and True on the direct path;
					' failures are reported in a message but do not stop the printer step.
					If Not printobj.PrintTransaction(PrintError, PrintingLine, False, SW_UseSage200InvoiceModule) Then MsgBox("Print error when e-mailing:" & PrintError, MsgBoxStyle.Critical, ApplicationName)
					' PrintingLine is increased after every attempt and passed to the next call,
					' so a second output gets the next number.
					PrintingLine = PrintingLine + 1
				End If

				'print

				If printobj.params.CheckPrintFlg Then
					printobj.params.Destination = Sage200transPrint.transPrintDestination.printer
					If Not printobj.PrintTransaction(PrintError, PrintingLine, False, SW_UseSage200InvoiceModule) Then MsgBox("Print error when printing:" & PrintError, MsgBoxStyle.Critical, ApplicationName)
					PrintingLine = PrintingLine + 1
				End If

			End If
		Else
			' On the direct path, email is sent whenever a delivery method was read from the
			' header.
			If TagDeliveryMethod <> "" Then
				printobj.params.Destination = Sage200transPrint.transPrintDestination.email
				If Not printobj.PrintTransaction(PrintError, PrintingLine, True, SW_UseSage200InvoiceModule) Then MsgBox("Print error when e-mailing:" & PrintError, MsgBoxStyle.Critical, ApplicationName)
				PrintingLine = PrintingLine + 1
			End If

			' Printing goes ahead when the default-printer switch is on or a positive copy count
			' was given.
			If DefaultPrinterName Or (print_CopiesToPrint > 0) Then
				printobj.params.Destination = Sage200transPrint.transPrintDestination.printer
				If Not printobj.PrintTransaction(PrintError, PrintingLine, True, SW_UseSage200InvoiceModule) Then MsgBox("Print error when printing:" & PrintError, MsgBoxStyle.Critical, ApplicationName)
				PrintingLine = PrintingLine + 1
			End If
		End If

		printobj = Nothing

	End Sub
	'END print single transaction



	''' <summary>
	''' return a string with any tag columns and the extra values used
	''' </summary>
	''' <param name="BaseID"></param>
	''' <param name="currentLine"></param>
	''' <param name="THExLineProduct"></param>
	''' <param name="extraLineNo"></param>
	''' <param name="TaxCodeHasBeenSetOnLine"></param>
	''' <param name="TransactionStaus"></param>
	''' <returns>true means the extra line has been added, false if it has been ignored
	''' use in the future to log results</returns>
	''' <remarks></remarks>
	Function TransAddExtraLine(ByVal BaseID As Long, ByRef currentLine As transLinesObj, ByVal THExLineProduct As String, ByVal extraLineNo As Long, ByVal TaxCodeHasBeenSetOnLine As Boolean,
							   ByVal TransactionStaus As zSage200TransactionStatus) As Boolean
		' The function returns True only on reaching the end; every early exit returns False and
		' adds no line.
		Dim result As Boolean = False

		Dim lineToUse As transLinesObj
		' The code comes from tag BaseID+1 on the current row, with THExLineProduct as fallback;
		' with neither, no extra line is made.
		Dim extraLineStockItemstr As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(BaseID + 1), True, False)  'set stock code - but don't change it if blank
		If extraLineStockItemstr = "" Then extraLineStockItemstr = THExLineProduct
		If extraLineStockItemstr = "" Then Exit Function ' first row is product code

		Dim extraLineDescriptionstr As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(BaseID + 2), True, False)
		Dim extraLineQtydec As Decimal = templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 3), 0, False)
		Dim AddQtySet As Boolean = True
		Dim FindMatchingStockItem As Boolean = False
		' A blank or zero quantity becomes 1 for a new line, but AddQtySet is cleared so merging
		' adds nothing, e.g. an existing quantity of 2 stays 2, while a quantity of 3 would make
		' it 5.
		If extraLineQtydec = Nothing Then
			extraLineQtydec = 1
			AddQtySet = False
		End If
		Dim extraLineActualPricedec As Decimal = templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 4), 0, False)


		Dim extraLineNominalCodestr As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(BaseID + 5), True, False)	 'optional whether user is setting or not

		' The tax code is read as a decimal from tag BaseID+7 and converted to a whole number; a
		' zero column for that tag means the sheet has no tax column.
		Dim extraLineTaxRay As Long = Convert.ToInt64(templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 7), 0, True))		   'tax code rate tags are optional
		Dim extraLineTaxCol As Long = templateStructure.tagDefinitions.GetTagColumnByID(BaseID + 7)

		Dim extraLineAmount As Decimal = templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 8), 0, False) 'THExLineAmount  'total amount

		'set desc and quantities based on the actual stock item
		Dim ExtraLineActualStockPriced As Decimal = templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 9), 0, False) 'please note this field is not in Pegasus or Sage 50
		Dim ActualStockQty As Decimal
		Dim tempCalcTaxValue As Decimal
		Dim NewNetAmount As Decimal
		Dim LineValue As Decimal
		Dim errorStr As String = ""

		Dim SW_UpdateQtyDependingOnStatus As Boolean = False
		If extraLineStockItemstr <> "" Then
			' An invalid stock code ends the function with False before any line is looked up or
			' created.
			If Not acc.curDB.stock.validate(extraLineStockItemstr, errorStr) Then
				errorStr = errorStr & " in cell '" & templateStructure.tagDefinitions.GetTagColumnLetterByID(BaseID + 1) & templateStructure.RowCurrent & "' is invalid"
				Exit Function
			End If

		End If

		' The first existing extra line whose stock code matches, ignoring case, is reused, so
		' repeated rows for one code build up a single line.
		For Each trl In transLinesExtraLines
			If UCase(trl.Value.TLStock) = UCase(extraLineStockItemstr) Then
				FindMatchingStockItem = True
				lineToUse = trl.Value
				Exit For
			End If
		Next
		If Not FindMatchingStockItem Then lineToUse = New transLinesObj

		lineToUse.RowNumber = templateStructure.RowCurrent

		' With no tax column the account's default tax code is used; a sheet tax code must pass
		' validation or the function returns False.
		If extraLineTaxCol = 0 Then
			extraLineTaxRay = ImportTransHeader.AccDefaultTaxCode
		Else
			If Not acc.curDB.vat.validate(extraLineTaxRay, errorStr) Then
				templateStructure.RowCurrent_MoveToCellbyTagID(BaseID + 7)
				errorStr = "VAT code in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(BaseID + 7) & currentLine.RowNumber & " is Invalid."
				Exit Function
			End If

		End If
		lineToUse.TLTaxCode = extraLineTaxRay
		lineToUse.TaxRateForLine = acc.curDB.vat.GetVATRate(CStr(extraLineTaxRay), False)

		'set warehouse before the stockcode
		lineToUse.TLWarehouse = currentLine.TLWarehouse
		lineToUse.TLStock = extraLineStockItemstr
		' A merged line accumulates quantity and unit price, while a new line takes them directly;
		' a zero price leaves the unit price as it was.
		If FindMatchingStockItem Then
			If AddQtySet Then lineToUse.TLQty += extraLineQtydec
			If extraLineActualPricedec <> Nothing Then lineToUse.TLUnitPrice += extraLineActualPricedec 'account for reading lines
		Else
			lineToUse.TLQty = extraLineQtydec
			If extraLineActualPricedec <> Nothing Then lineToUse.TLUnitPrice = extraLineActualPricedec 'account for reading lines
		End If
		' Stock defaults are applied after code and quantity are set, and the sheet description is
		' applied afterwards so those defaults cannot replace it.
		Import_LineSetStockDefaults(lineToUse, SW_ReadStockDescriptionFromSheet, ActualStockQty, TransactionStaus)
		If extraLineDescriptionstr <> "" Then lineToUse.TLDesc = extraLineDescriptionstr

		' A sheet nominal code must validate as a profit-and-loss code; if it fails, the error is
		' recorded but the line is still added. Without a sheet code, the stock item's revenue
		' nominal (sales side) or stock nominal (purchase side) is used, taking the text before
		' any comma.
		If extraLineNominalCodestr <> "" Then
			If Not acc.curDB.gl.validate(extraLineNominalCodestr, "", "", errorStr, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True, "") Then
				errorStr = errorStr & " in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(BaseID + 5) & templateStructure.RowCurrent
			Else
				Dim nominalcode As Sage.Accounting.NominalLedger.NominalCode
				nominalcode = acc.curDB.gl.getNominalCodeObj(extraLineNominalCodestr, "", "")
				lineToUse.TLNomCodeDbKey = nominalcode.NLNominalAccount
				lineToUse.TLNomCode = acc.curDB.gl.GetCodeAndNameByID(lineToUse.TLNomCodeDbKey)
			End If
		Else
			If acc.curDB.stock.StockItemGetNoms() Then
				'if not set by user then copy from stock item

				If ImportTransHeader.isSalesSide Then
					lineToUse.TLNomCode = Tools.Text.ExtractCode(acc.curDB.stock.LastStockRec.NomRevenue, False, ",")
				Else
					lineToUse.TLNomCode = Tools.Text.ExtractCode(acc.curDB.stock.LastStockRec.NomStock, False, ",")
				End If
			End If
		End If


		' When an inclusive total is given, the tax part is split out of it and both parts are
		' added to the line. For example, if the tax part of 120 comes back as 20, then 100 is
		' added to net, and with quantity 4 the unit price becomes 25.
		If ExtraLineActualStockPriced <> Nothing Then
			lineToUse.TLTotIncluOfTax = ExtraLineActualStockPriced
			tempCalcTaxValue = CDec(acc.curDB.vat.calculateInclusiveVAT(lineToUse.TLTotIncluOfTax, lineToUse.TaxRateForLine))
			NewNetAmount = ExtraLineActualStockPriced - tempCalcTaxValue
			lineToUse.TLCalcTaxAmount += tempCalcTaxValue
			lineToUse.TLTotNet += NewNetAmount
			If lineToUse.TLQty > 0 Then lineToUse.TLUnitPrice = lineToUse.TLTotNet / lineToUse.TLQty
		Else

			LineValue = lineToUse.TLUnitPrice * lineToUse.TLQty
			' Without an inclusive total, tax is this row's price times rate / 100, e.g. 50 at 20
			' gives 10; a zero rate sets the line's tax to 0, clearing any amount built up by
			' earlier rows.
			If lineToUse.TaxRateForLine = Nothing Then
				lineToUse.TLCalcTaxAmount = 0
			Else
				lineToUse.TLCalcTaxAmount += extraLineActualPricedec * (lineToUse.TaxRateForLine / 100)
			End If

		End If
		' Errors are attached to the main row passed in, not to the extra line.
		If errorStr <> "" Then AddErrorToRow(currentLine, errorStr)

		' Only new lines are added, under the key Count + 1, so keys run 1, 2, 3 in insertion
		' order while nothing is removed.
		If Not FindMatchingStockItem Then transLinesExtraLines.Add(transLinesExtraLines.Count + 1, lineToUse)
		result = True
		Return result
	End Function

	''' <summary>
	''' Builds or merges an additional-charge line from the same tag layout, taking description, tax
	''' code and nominal from the charge type defined in the ledger.
	''' </summary>
	Function TransAddExtraLineAdditionalCharge(ByVal BaseID As Long, ByRef currentLine As transLinesObj, ByVal extraLineNo As Long, ByVal TaxCodeHasBeenSetOnLine As Boolean, _
												   ByVal THExAddChrCode As String) As Boolean

		Dim result As Boolean = False

		Dim lineToUse As transLinesObj
		Dim extraLineTotalAmount As Decimal = templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 9), 0, False)
		Dim extraLineActualPricedec As Decimal = templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 4), 0, False)
		' A row with neither a total (BaseID+9) nor a price (BaseID+4) adds nothing and returns
		' False.
		If extraLineTotalAmount = 0 And extraLineActualPricedec = 0 Then
			Exit Function
		End If


		Dim extraLineStockItemstr As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(BaseID + 1), True, False)  'additional charge code  - mandatory - but SetValue takes it from sheet setting
		If extraLineStockItemstr = "" Then extraLineStockItemstr = THExAddChrCode

		If extraLineStockItemstr = "" Then Exit Function		'need an additional charge code - use the legacy sheeting settings which will have been copied by a preprocessor

		Dim extraLineDescriptionstr As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(BaseID + 2), True, False)
		Dim extraLineQtydec As Decimal = templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 3), 0, False)
		Dim AddQtySet As Boolean = True

		Dim FindMatchingStockItem As Boolean = False
		If extraLineQtydec = Nothing Then
			extraLineQtydec = 1
			AddQtySet = False
		End If

		Dim extraLineNominalCodestr As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(BaseID + 5), True, False)	 'optional whether user is setting or not

		Dim extraLineTaxRay As Long = Convert.ToInt64(templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 7), 0, True))		   'tax code rate tags are optional
		Dim extraLineTaxCol As Long = templateStructure.tagDefinitions.GetTagColumnByID(BaseID + 7)

		Dim extraLineAmount As Decimal = templateStructure.TagRowImportGetDecimal(templateStructure.tagDefinitions.GetTagByID(BaseID + 8), 0, False) 'THExLineAmount (not set)


		Dim ExtraLineActualStockPriced As Decimal
		Dim errorStr As String = ""
		Dim SW_UpdateQtyDependingOnStatus As Boolean = False


		Dim NomTaxCode As Long = 0
		Dim NomNominalCode As Long = 0
		' Customers look up the charge type among sales charges and suppliers among purchase
		' charges; an unknown name returns False. A found type supplies a default description, its
		' tax code and its nominal key.
		If ImportTransHeader.SalePurchTrans.header.IsCustomer Then
			Dim SOPaddCharge = acc.curDB.stock.lookup.SOPaddCharge.getObjByName(extraLineStockItemstr)
			If IsNothing(SOPaddCharge) Then
				errorStr = "Additional Charge type in cell '" & templateStructure.tagDefinitions.GetTagColumnLetterByID(BaseID + 1) & templateStructure.RowCurrent & "' is invalid"
				Exit Function
			End If
			If extraLineDescriptionstr = "" Then extraLineDescriptionstr = SOPaddCharge.Name ' set desc to name
			NomTaxCode = SOPaddCharge.TaxCode.Code
			NomNominalCode = SOPaddCharge.NominalCodeDbKey ' nominal code

		Else
			Dim POPaddCharge = acc.curDB.stock.lookup.POPaddCharge.getObjByName(extraLineStockItemstr)
			If IsNothing(POPaddCharge) Then
				errorStr = "Additional Charge type in cell '" & templateStructure.tagDefinitions.GetTagColumnLetterByID(BaseID + 1) & templateStructure.RowCurrent & "' is invalid"
				Exit Function
			End If
			If extraLineDescriptionstr = "" Then extraLineDescriptionstr = POPaddCharge.Name ' set desc to name
			NomTaxCode = POPaddCharge.TaxCode.Code
			NomNominalCode = POPaddCharge.NominalCodeDbKey ' nominal code
		End If
		' Shouldn't need to do this as I am reusing stock item code for both stockcode and additional charge
		'#############################################################################start
		For Each trl In transLinesExtraLines
			' Lines are matched on charge type, ignoring case, so repeated rows for one charge
			' build up a single line.
			If UCase(trl.Value.TLAdditionaChargeType) = UCase(extraLineStockItemstr) Then
				FindMatchingStockItem = True
				lineToUse = trl.Value
				Exit For
			End If
		Next
		If Not FindMatchingStockItem Then lineToUse = New transLinesObj
		'#############################################################################end
		lineToUse.RowNumber = templateStructure.RowCurrent
		lineToUse.TLAdditionaChargeType = extraLineStockItemstr ' must set this here as used in validation later on

		' Tax code order of precedence: a validated sheet column comes first. Next, when the main
		' line already has a tax code, the charge's own code is used if that main code's rate is
		' non-zero, and the main line's code if its rate is zero. Last comes the account default
		' when enabled, otherwise the charge's code.
		If extraLineTaxCol <> 0 Then ' Sheet Column used
			If Not acc.curDB.vat.validate(extraLineTaxRay, errorStr) Then
				templateStructure.RowCurrent_MoveToCellbyTagID(BaseID + 7)
				errorStr = "VAT code in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(BaseID + 7) & currentLine.RowNumber & " is Invalid."
				Exit Function
			End If
			lineToUse.TLTaxCode = extraLineTaxRay

		Else
			If TaxCodeHasBeenSetOnLine Then
				Dim extraLineTaxRate As Double = acc.curDB.vat.GetVATRate(currentLine.TLTaxCode, False)
				If Not extraLineTaxRate = Nothing Then
					lineToUse.TLTaxCode = NomTaxCode
				Else
					lineToUse.TLTaxCode = currentLine.TLTaxCode
				End If
			Else
				If ImportTransHeader.AccUse_DefaultTaxCode Then
					lineToUse.TLTaxCode = ImportTransHeader.AccDefaultTaxCode
				Else
					lineToUse.TLTaxCode = NomTaxCode
				End If
			End If

		End If
		lineToUse.TaxRateForLine = acc.curDB.vat.GetVATRate(lineToUse.TLTaxCode, False)


		With lineToUse

			.TLAdditionaChargeType = extraLineStockItemstr
			' The description is replaced on every row, so for merged lines the last row's
			' description remains.
			.TLDesc = extraLineDescriptionstr

			' Quantity is only increased when merging with an explicit quantity; a new line keeps
			' the quantity it was created with.
			If FindMatchingStockItem Then
				If AddQtySet Then .TLQty += extraLineQtydec
			Else ' stock item has been used as an additional charge
			End If

			' The nominal always comes from the charge type, replacing any earlier value.
			.TLNomCode = acc.curDB.gl.GetCodeAndNameByID(NomNominalCode)
			' The row's price is added to both the unit price and the net total.
			.TLUnitPrice += extraLineActualPricedec
			.TLTotNet += extraLineActualPricedec ' assume tax inclusive is null

			' With a total given, it is added to the inclusive amount, and its tax part is split
			' out and accumulated. The remainder is added to net on top of the price, and the unit
			' price is recalculated as net over quantity, where a quantity of 0 counts as 1, e.g.
			' net 50 with quantity 0 gives a unit price of 50.
			If extraLineTotalAmount <> 0 Then 'Extra Line Amount is entered
				Dim extraLineTempCalcTaxValue As Decimal
				Dim extraLineNewNetAmount As Decimal
				.TLTotIncluOfTax += extraLineTotalAmount
				extraLineTempCalcTaxValue = CDec(acc.curDB.vat.calculateInclusiveVAT(extraLineTotalAmount, lineToUse.TaxRateForLine))
				extraLineNewNetAmount = extraLineTotalAmount - extraLineTempCalcTaxValue
				lineToUse.TLCalcTaxAmount += extraLineTempCalcTaxValue
				lineToUse.TLTotNet += extraLineNewNetAmount
				Dim qty As Double = lineToUse.TLQty
				If qty = 0 Then qty = 1
				lineToUse.TLUnitPrice = lineToUse.TLTotNet / qty
			Else
				Dim extraLineLineValue As Decimal
				extraLineLineValue = .TLUnitPrice * .TLQty ' used later on to calculate the tax amount
				If lineToUse.TaxRateForLine = Nothing Then
					.TLCalcTaxAmount = 0
				Else
					' Without a total, tax is the row's price times rate / 100; a zero rate sets
					' the line's tax to 0.
					.TLCalcTaxAmount += extraLineActualPricedec * (lineToUse.TaxRateForLine / 100)
				End If
			End If
		End With

		If errorStr <> "" Then AddErrorToRow(currentLine, errorStr)

		' As in the stock version, only new charge lines are added, under the key Count + 1.
		If Not FindMatchingStockItem Then transLinesExtraLines.Add(transLinesExtraLines.Count + 1, lineToUse)
		result = True
		Return result
	End Function


End Class
