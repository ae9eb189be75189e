' Buffers one sales or purchase document at a time from spreadsheet rows, as a header object plus
' a dictionary of lines, then writes it to Sage 200 and records status text back on the sheet.
' ImportHeader and ImportLine both go through ImportRow, which commits the buffered document via
' SaveTransaction whenever the document number changes. New lines are keyed by rising negative
' numbers from -10000 and existing Sage lines by their line ID. That lets AddAnyLines and
' AddAnyLinesPO post only new lines, while doLineCommand runs delete and cancel commands over
' every line. startByGettingsSettings should run before any save, and StartTransaction resets
' state between documents.
Imports Sage.Accounting.SOP
Imports Sage.Accounting.POP

Partial Public Class Sage200Import_EditTrans
   Inherits editTransStructures
   ''class variables.
   Dim transFunctions As New zTransactionFunctions       'These are validation functions.
   Private importType As zSage200importType
   ''' <summary>
   ''' Counts each line built by Import_Line. StartTransaction does not reset it, so it totals lines
   ''' across all documents read by this instance.
   ''' </summary>
   Private transLineCount As Long = 0          'is the count of trans schedule being processed.
   ''' <summary>
   ''' Next dictionary key for a line that has no Sage line ID. Keys start at -10000 and rise by one
   ''' per new line (-10000, -9999, -9998, ...), so they stay below zero. AddAnyLines and
   ''' AddAnyLinesPO tell new lines from existing Sage IDs by the sign alone. That holds while one
   ''' document adds fewer than 10,000 lines, because the 10,001st key would be 0. StartTransaction
   ''' puts it back to -10000.
   ''' </summary>
   Private AddLineID As Long = -10000             'when we AddLines, we increment by 1 this number.

   ''' <summary>
   ''' Loaded from setting 14 by startByGettingsSettings; it stays False until that call runs.
   ''' </summary>
   Private SW_displaySummary As Boolean = False            'setting. to display Stock description. or the description you are typing
   ''' <summary>
   ''' Loaded from setting 4 by startByGettingsSettings. It is handed to the standard-line and
   ''' additional-charge import helpers in AddAnyLines and AddAnyLinesPO, but not to the free-text
   ''' or comment helpers.
   ''' </summary>
   Private SW_ReadStockDescriptionFromSheet As Boolean = False
   ''' <summary>
   ''' Sheet column of tag 237, found by startByGettingsSettings. SaveTransaction writes each newly
   ''' posted line's Sage ID into this column, so the settings call has to come before any save.
   ''' Until then it is 0.
   ''' </summary>
   Dim TLEdLineIDCol As Long = 0           'Used to write the line ID back to the spreadsheet
   Public PostingTypeToUsage As String = ""
   ''' <summary>
   ''' Document number of the document now being buffered. ImportRow compares each row's number
   ''' against it. SaveTransaction derives the document type and ID from it, so it must still hold
   ''' the old number while the old document is being saved.
   ''' </summary>
   Public LastDocNo As String = ""

   ''' <summary>
   ''' Sheet row of the line most recently handled by doLineCommand. The delete and cancel helpers
   ''' write their DELETED, Cancel or error status into this row. SaveTransaction writes its error
   ''' text there and selects that row's column A cell.
   ''' </summary>
   Dim lastRowProcessed As Long = 0

   ''' <summary>
   ''' Builds an empty header and line dictionary so the object is usable before StartTransaction is
   ''' first called; settings are not loaded here and need startByGettingsSettings.
   ''' </summary>
   Sub New(ByVal _importType As zSage200importType)
      importType = _importType
      transHeader = New Sage200ImportTransHeaderEdit
      transLines = New Dictionary(Of Long, transLinesObjEdit)
   End Sub

   ''' <summary>
   ''' Discards the buffered document and prepares for the next one. Both branches end with a
   ''' brand-new header object, so nothing from the previous document survives on it.
   ''' ReadTransHeaderValues runs only after that new header exists. The lines are then cleared and
   ''' the new-line key counter is reset, so the next added line gets key -10000 again.
   ''' </summary>
   Public Sub StartTransaction()
      If IsNothing(transHeader) Then
         transHeader = New Sage200ImportTransHeaderEdit
      Else
         transHeader = Nothing
         transHeader = New Sage200ImportTransHeaderEdit
      End If
      templateStructControl.ReadTransHeaderValues()
      transLines.Clear()
      AddLineID = -10000
   End Sub

   ''' <summary>
   ''' Call once before importing. It loads the two display switches and locates the line ID column
   ''' that SaveTransaction needs for writing new Sage line IDs back to the sheet.
   ''' </summary>
   Public Sub startByGettingsSettings()
      SW_displaySummary = a1SheetSettings.GetSettingA1(14, zA1SheetSettings.a1DataTypes.a1boolean, False)          'display stock summary
      SW_ReadStockDescriptionFromSheet = a1SheetSettings.GetSettingA1(4, zA1SheetSettings.a1DataTypes.a1boolean, False)       'read stock description from sheet
      TLEdLineIDCol = templateStructure.tagDefinitions.GetTagByID(237).ExcelColumnNo       'TLEdLineID
   End Sub

   ''' <summary>
   ''' Imports Header Data into the structures (Sage200ImportTransHeaderEdit). Puts Customer / Supplier into Object.
   ''' Doesn't Update Sage as this doesn't occur until start of Overall Import.
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Function ImportHeaderValues(ByVal TransactionStaus As zSage200TransactionStatus) As Boolean
      Dim DataErrorText As String = ""
      Dim TestString As String
      Dim TestBool As Boolean
      Dim CellValue As Object

      ' LastErrorPosition2 is overwritten before each stage with text naming that stage, so after
      ' a failure it holds the last stage that was reached.
      LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 1"
      Dim SignErrorOld As Boolean = False        'used to hold old sing error valued, to see if it has changed when we try to forceError
      Dim SignErrorCell As String = ""
      With transHeader
         LastErrorPosition2 = "ValidateHeaderValues reading Transaction Type, and account"

         Dim InvalidTrans As Boolean = False
         Dim InvalidAccount As Boolean = False
         Dim InvalidAccountText As String = ""
         Dim AccErrorExists As Boolean = False
         ' The account and transaction type are resolved first, because the customer or supplier
         ' on the header, and the checks that follow, depend on them. The call returns the account
         ' flag and fills InvalidTrans and InvalidAccountText by reference. A bad type is reported
         ' before a bad account, and each aborts the header read with a message box.
         InvalidAccount = .GetAccountAndTransTypeIfNeedBe(InvalidTrans, transHeaderMappings.LastCellRef, InvalidAccountText, templateStructure.PostTrans_DataStartRow, False, "", False, AccErrorExists)

         If InvalidTrans = True Then
            ' Selects the cell reported in LastCellRef before showing the modal message, so the
            ' offending cell is already highlighted when the user reads it.
            excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
            MsgBox("Transaction Type is invalid... in cell " & transHeaderMappings.LastCellRef, MsgBoxStyle.Critical, ApplicationName)
            Return False
         End If
         If InvalidAccount = True Then
            ' InvalidAccountText holds the cell reference of the bad account; it is used both to
            ' select the cell and in the message text.
            excelHelper.ActiveSheetSelectCellRange(InvalidAccountText)
            MsgBox("Transaction Customer Account Code is invalid... in cell " & InvalidAccountText, MsgBoxStyle.Critical, ApplicationName)
            Return False
         End If

         LastErrorPosition2 = "ValidateHeaderValues reading THTransDate"
         ' The transaction date defaults to today. A mapped tag 79 cell later than 1 Jan 1900 that
         ' passes ValidateDate replaces it. An empty cell or one on or before that date leaves
         ' today in place, and a date that fails ValidateDate aborts the whole header read.
         .THTransDate = Today
         If transHeaderMappings.IsHeaderTagIDMapped(79) Then
            CellValue = transHeaderMappings.GetHeaderCellValueByTagID(79)
            If CellValue > DateSerial(1900, 1, 1) Then
               If transFunctions.ValidateDate("Transaction Date", CDate(CellValue)) = False Then
                  excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                  'error Message sent from ValidateDate()
                  Return False
               Else
                  .THTransDate = CDate(CellValue)
               End If
            End If
         End If

         LastErrorPosition2 = "ValidateHeaderValues reading THDueDate"
         Dim HasDueDate As Boolean = False
         ' Due date, tag 13, follows the same rule as the transaction date but has no default. An
         ' unmapped tag, or a cell on or before 1 Jan 1900, leaves THDueDelDate untouched.
         If transHeaderMappings.IsHeaderTagIDMapped(13) Then
            CellValue = transHeaderMappings.GetHeaderCellValueByTagID(13)
            If CellValue > DateSerial(1900, 1, 1) Then
               If transFunctions.ValidateDate("Transaction Date", CDate(CellValue)) = False Then
                  excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                  'error Message sent from ValidateDate()
                  Return False
               Else
                  .THDueDelDate = CDate(CellValue)
                  HasDueDate = True
               End If
            End If
         End If

         LastErrorPosition2 = "ValidateHeaderValues reading THPromDelDate"
         HasDueDate = False
         ' Promised delivery date, tag 114, uses the same rule again: it is read only when mapped,
         ' and only a date after 1 Jan 1900 that passes ValidateDate is stored.
         If transHeaderMappings.IsHeaderTagIDMapped(114) Then
            CellValue = transHeaderMappings.GetHeaderCellValueByTagID(114)
            If CellValue > DateSerial(1900, 1, 1) Then
               If transFunctions.ValidateDate("Transaction Date", CDate(CellValue)) = False Then
                  excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
                  'error Message sent from ValidateDate()
                  Return False
               Else
                  .THPromDelDate = CDate(CellValue)
                  HasDueDate = True
               End If
            End If
         End If


         LastErrorPosition2 = "ValidateHeaderValues reading THLoc"
         ' The warehouse is only checked when the header already carries one. The location lookup
         ' fills DataErrorText with the reason, which is shown in the message box before False is
         ' returned.
         If .THWarehouse <> "" Then
            If Not acc.curDB.stock.lookup.location.validate(.THWarehouse, DataErrorText, False) Then
               Dim cellref As String = transHeaderMappings.GetHeaderCellValueByTagID(116)
               excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)
               MsgBox(DataErrorText, MsgBoxStyle.Critical, ApplicationName)
               Return False
            End If
         End If

         LastErrorPosition2 = "ValidateHeaderValues reading THManDocRef"

         LastErrorPosition2 = "ValidateHeaderValues reading THCustRef"
         ' The text fields from here on are copied straight from their cells with no validation.
         ' GetHeaderCellValueByTagID is called for them without first checking
         ' IsHeaderTagIDMapped, unlike the dates, exchange rate and priority.
         .THCustRef = transHeaderMappings.GetHeaderCellValueByTagID(14)

         LastErrorPosition2 = "ValidateHeaderValues reading THCustRef2"
         .THCustRef2 = transHeaderMappings.GetHeaderCellValueByTagID(113)

         LastErrorPosition2 = "ValidateHeaderValues reading THCurExch"
         If transHeaderMappings.IsHeaderTagIDMapped(103) Then
            ' The exchange rate is only written when tag 103 is mapped, so a template without that
            ' column keeps whatever rate the header already had.
            .THExchangeRate = transHeaderMappings.GetHeaderCellValueByTagID(103)
         End If

         LastErrorPosition2 = "ValidateHeaderValues reading THDelName"
         ' Delivery name, address and contact values are stored exactly as the cell read returns
         ' them, blank cells included.
         .THDelName = transHeaderMappings.GetHeaderCellValueByTagID(119)

         LastErrorPosition2 = "ValidateHeaderValues reading THPostalName"
         .THPostalName = transHeaderMappings.GetHeaderCellValueByTagID(229)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelAdd1"
         .THDelAdd1 = transHeaderMappings.GetHeaderCellValueByTagID(58)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelAdd2"
         .THDelAdd2 = transHeaderMappings.GetHeaderCellValueByTagID(59)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelAdd3"
         .THDelAdd3 = transHeaderMappings.GetHeaderCellValueByTagID(66)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelAdd4"
         .THDelAdd4 = transHeaderMappings.GetHeaderCellValueByTagID(67)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelCity"
         .THDelCity = transHeaderMappings.GetHeaderCellValueByTagID(60)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelCounty"
         .THDelCounty = transHeaderMappings.GetHeaderCellValueByTagID(61)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelPostcode"
         .THDelPostcode = transHeaderMappings.GetHeaderCellValueByTagID(62)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelCountry"
         ' The delivery country cell goes through getNameByCodeOrName before it is stored, unlike
         ' the other delivery fields, which are copied as read.
         .THDelCountry = acc.curDB.lookup.countryCode.getNameByCodeOrName(transHeaderMappings.GetHeaderCellValueByTagID(118))

         LastErrorPosition2 = "ValidateHeaderValues reading THDelContact"
         .THDelContact = transHeaderMappings.GetHeaderCellValueByTagID(57)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelEmailAddress"
         .THDelEmail = transHeaderMappings.GetHeaderCellValueByTagID(1035)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelFaxNo"
         .THDelFaxNo = transHeaderMappings.GetHeaderCellValueByTagID(120)

         LastErrorPosition2 = "ValidateHeaderValues reading THDelTelephoneNo"
         .THDelTelNo = transHeaderMappings.GetHeaderCellValueByTagID(121)

         LastErrorPosition2 = "ValidateHeaderValues reading THInvName"
         .THInvName = transHeaderMappings.GetHeaderCellValueByTagID(122)

         LastErrorPosition2 = "ValidateHeaderValues reading THInvAdd1"
         .THInvAdd1 = transHeaderMappings.GetHeaderCellValueByTagID(50)

         LastErrorPosition2 = "ValidateHeaderValues reading THInvAdd2"
         .THInvAdd2 = transHeaderMappings.GetHeaderCellValueByTagID(51)

         LastErrorPosition2 = "ValidateHeaderValues reading THInvAdd3"
         .THInvAdd3 = transHeaderMappings.GetHeaderCellValueByTagID(68)

         LastErrorPosition2 = "ValidateHeaderValues reading THInvAdd4"
         .THInvAdd4 = transHeaderMappings.GetHeaderCellValueByTagID(69)

         LastErrorPosition2 = "ValidateHeaderValues reading THINVCity"
         .THInvCity = transHeaderMappings.GetHeaderCellValueByTagID(52)

         LastErrorPosition2 = "ValidateHeaderValues reading THINVCounty"
         .THInvCounty = transHeaderMappings.GetHeaderCellValueByTagID(53)

         LastErrorPosition2 = "ValidateHeaderValues reading THINVPostcode"
         .THInvPostcode = transHeaderMappings.GetHeaderCellValueByTagID(54)

         LastErrorPosition2 = "ValidateHeaderValues reading THINVCountry"
         ' The invoice country is converted through getNameByCodeOrName in the same way as the
         ' delivery country.
         .THInvCountry = acc.curDB.lookup.countryCode.getNameByCodeOrName(transHeaderMappings.GetHeaderCellValueByTagID(123))

         LastErrorPosition2 = "ValidateHeaderValues reading THSetDays"


         LastErrorPosition2 = "ValidateHeaderValues reading THOrderPriority"
         ' Order priority is read only when tag 117 is mapped and is forced to a string, so a
         ' numeric priority cell such as 3 is stored as "3".
         If transHeaderMappings.IsHeaderTagIDMapped(117) Then
            .THOrderPriority = CStr(transHeaderMappings.GetHeaderCellValueByTagID(117))
         End If

         ' Each spare group uses three consecutive tag IDs, stored at 1-based indexes: tags
         ' 144-146 fill THSpareText(1)..(3), 147-149 THSpareBit, 150-152 THSpareNumber and 153-155
         ' THSpareDate. For example, SpareIndex 2 reads tag 146 into THSpareText(3) and tag 155
         ' into THSpareDate(3).
         For SpareIndex As Integer = 0 To 2
            LastErrorPosition2 = "ValidateHeaderValues reading THSpareText" & SpareIndex + 1
            .THSpareText(SpareIndex + 1) = transHeaderMappings.GetHeaderCellValueByTagID(144 + SpareIndex)
         Next

         For SpareIndex As Integer = 0 To 2
            LastErrorPosition2 = "ValidateHeaderValues reading THSpareBit" & SpareIndex + 1
            .THSpareBit(SpareIndex + 1) = transHeaderMappings.GetHeaderCellValueByTagID(147 + SpareIndex)
         Next

         For SpareIndex As Integer = 0 To 2
            LastErrorPosition2 = "ValidateHeaderValues reading THSpareNumber" & SpareIndex + 1
            .THSpareNumber(SpareIndex + 1) = transHeaderMappings.GetHeaderCellValueByTagID(150 + SpareIndex)
         Next

         For SpareIndex As Integer = 0 To 2
            LastErrorPosition2 = "ValidateHeaderValues reading THSpareDate" & SpareIndex + 1
            .THSpareDate(SpareIndex + 1) = transHeaderMappings.GetHeaderCellValueByTagID(153 + SpareIndex)
         Next

         LastErrorPosition2 = "ValidateHeaderValues Done"
      End With    'this is endof transHeader With

      ' True means the type, account, dates and warehouse all passed; every field read above is
      ' now on transHeader for the later save.
      Return True
   End Function


   ''' <summary>
   ''' Copies the current row's value of every header-override tag into that tag's HeaderValue, as a
   ''' string. Tags without a mapped column keep whatever HeaderValue they had before. The result is
   ''' set to True at the start and never changed, so this function always reports success.
   ''' </summary>
   Function ImportOverideHeaderonLines() As Boolean
      ImportOverideHeaderonLines = True
      For Each tagOver As KeyValuePair(Of Long, zTagOverideHeader) In templateStructure.PointerToTagsOverideHeader
         Dim TagID As Long = tagOver.Key
         Dim TagObject As zTag = templateStructure.tagDefinitions.GetTagByID(TagID)       'This object is used extensivley in This Function, Do not Modify it.
         If TagObject.ExcelColumnNo > 0 Then
            Dim CellValueString As String
            ' The value lands directly on the zTagOverideHeader object held in
            ' PointerToTagsOverideHeader, so other code reading that collection sees it at once.
            CellValueString = templateStructure.TagRowImportGet(TagID, False)      'gets row value
            tagOver.Value.HeaderValue = CellValueString
         End If
         TagObject = Nothing
      Next
   End Function

   ''' <summary>
   ''' Create Header from ReadRow/Line
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks>Convenience call to more funtional sub</remarks>
   Function ImportHeader(ByRef TransactionStaus As zSage200TransactionStatus, ByRef DocNo As String, ByRef DataErrorText As String) As Boolean
      ' The document number is checked by ImportRow before the header is read, so a row carrying a
      ' new number first commits the previous document.
      Return ImportRow(True, TransactionStaus, DocNo, DataErrorText)
   End Function

   ''' <summary>
   ''' Create new Line, from ReadRow/Line. 
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks>Convenience call to more funtional sub</remarks>
   Function ImportLine(ByRef TransactionStaus As zSage200TransactionStatus, ByRef DocNo As String, ByRef DataErrorText As String) As Boolean
      ' Uses the same document-change check as ImportHeader; the row then becomes one line in
      ' transLines, keyed by AddLineID or by its Sage line ID.
      Return ImportRow(False, TransactionStaus, DocNo, DataErrorText)
   End Function

   '' -------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Create new Line or Header, from ReadRow/Line. 
   ''' Importns lines until DocNo is different to previous DocNo, in which case CreateTransaction and save.
   ''' This makes it so repeating headers in the spreadsheet, do not cuase problems.
   ''' </summary>
   ''' <param name="isHeader"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function ImportRow(ByVal isHeader As Boolean, ByRef TransactionStaus As zSage200TransactionStatus, ByRef thisDocNo As String, ByRef DataErrorText As String) As Boolean
      ' An empty document number skips the change check entirely, so the row joins whatever
      ' document is already buffered. Example: rows with SO100, SO100, SO101. The first sets
      ' LastDocNo to SO100, the second matches it, and the third triggers SaveTransaction for
      ' SO100 before the third row itself is read.
      If thisDocNo <> "" Then
         If LastDocNo <> "" Then
            If LastDocNo <> thisDocNo Then      ' this doc No different, even when cleaned to last record so return import header..
               ' SaveTransaction reads LastDocNo to get the type and ID, so LastDocNo may only
               ' change after the save. If the save fails, LastDocNo keeps the old number and the
               ' new row is not imported at all.
               If Not SaveTransaction(TransactionStaus, DataErrorText) Then          'Commit to Sage
                  Return False
               Else
                  LastDocNo = thisDocNo
               End If
            End If
         Else
            LastDocNo = thisDocNo
         End If
      End If

      If isHeader Then
         Return Import_HeaderFromLine(TransactionStaus, DataErrorText)
      Else
         ' The class field AddLineID is passed ByRef, so when Import_Line hands out a new-line key
         ' the increment advances this field for the next row.
         Return Import_Line(AddLineID, TransactionStaus, DataErrorText)
      End If
   End Function

   'When File is compeleted, saves last transaction.  IF already saved. no transheaderData. so no header errors.... also need to save file settings still
   ''' <summary>
   ''' Very similar to Saves Postrans488 (excel 2003 versioin) but tweaks it with newer code more simular to File 2010. etc, saves the trasaction to Sage 200
   ''' </summary>
   ''' <param name="TransactionStaus"></param>
   ''' <param name="DataErrorText"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function SaveTransactionAtEnd(ByRef TransactionStaus As zSage200TransactionStatus, ByRef DataErrorText As String) As Boolean
      ' Commits only when the header changed or at least one line is buffered, and in both
      ' branches StartTransaction then discards the buffer, even after a failed save. The result
      ' is False both for a failed save and when nothing was pending, so False alone does not show
      ' that a save was attempted.
      If transHeader.HeaderHasChanged Or transLines.Count > 0 Then
         SaveTransactionAtEnd = SaveTransaction(TransactionStaus, DataErrorText)
         StartTransaction()
      Else
         StartTransaction()
         SaveTransactionAtEnd = False
      End If
   End Function


   ''' <summary>
   ''' Imports Line Details, which creates the Header. 
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Function Import_HeaderFromLine(ByRef TransactionStaus As zSage200TransactionStatus, ByRef DataErrorText As String) As Boolean
      ' Fills transHeader from the current row, taking only tags that have a column, are writable
      ' and belong to the header tab. Line-tab tags are left for Import_Line. A bad date or
      ' analysis code stops the whole row: the cell is selected, DataErrorText names the column,
      ' and False is returned without a message box.
      LastErrorPosition2 = "Import_HeaderFromLine Stage 1"
      Import_HeaderFromLine = False                           'is used to determin if Success

      ' RowNumber lets SaveTransaction write "POSTED Header" back to this row when the header has
      ' changed.
      transHeader.RowNumber = templateStructure.RowCurrent
      ' 1 Jan 1900 is the "no date" marker used throughout this class, and getInvoiceDate returns
      ' it for an unknown terms basis. The block after the loop only fills the due and promised
      ' dates when THTransDate is later than it.
      Dim THTransDate As Date = DateSerial(1900, 1, 1)
      Dim TLDueDate As Date = DateSerial(1900, 1, 1)
      Dim TLPromDate As Date = DateSerial(1900, 1, 1)
      Dim CellRange As String

      'This imports all relevant vars to Object. USes TagID's 
      Dim LineTagID As Long = 0
      ' Walks every tag definition and filters inside the loop, so the order of tagList decides
      ' the order in which fields, and therefore errors, are met.
      For Each tag As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
         Dim Validated As Boolean = False
         Dim TagObject As zTag = tag.Value       'This object is used extensivley in This Function, Do not Modify it.
         LastErrorPosition2 = "Import_Line Reading " & TagObject.PostransName
         Dim CellValue As Object = Nothing        'Has to generic object as it will equal CellValue()
         Dim CellValueIsValid As Boolean = True
         ' On a development machine, a tag flagged STOPcode breaks into the debugger just before
         ' that tag's value is read, which lets a single column be traced.
         If runningOnDevMachine = True Then
            If TagObject.STOPcode = True Then System.Diagnostics.Debugger.Break()        'puts break point here
         End If
         If TagObject.ExcelColumnNo > 0 And TagObject.ReadOnlyValue = False And TagObject.HeaderTab = True Then
            If TagObject.TagID = 7 Then
               CellValue = templateStructure.TagRowImportGet(tag.Value, False, False, True, True, True)       'gets row value
            Else
               CellValue = templateStructure.TagRowImportGet(tag.Value, False, False, True, False, True)                 'gets row value             
            End If
            Select Case TagObject.TagID
               ' Each header date uses the same rule. A value after 1 Jan 1900 must pass
               ' ValidateDate or the row fails. Anything else is ignored, and the header keeps the
               ' date it had from an earlier row or ImportHeaderValues.
               Case 79  'THTransDate  This date is needed to calculated due Date
                  If CellValue > DateSerial(1900, 1, 1) Then
                     If transFunctions.ValidateDate("THTransDate Date", CDate(CellValue)) Then
                        transHeader.THTransDate = CDate(CellValue)
                     Else
                        excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                        DataErrorText = "Date INVALID in column " & TagObject.ExcelColumnLetter
                        Return False
                     End If
                  End If
               Case 13  'THDueDelDate  Due Date of Sales Order
                  If CellValue > DateSerial(1900, 1, 1) Then  'If we actually have a date (no error) then overide
                     If transFunctions.ValidateDate("THDueDelDate Date", CDate(CellValue)) Then
                        transHeader.THDueDelDate = CDate(CellValue)
                     Else
                        excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                        DataErrorText = "Date INVALID in column " & TagObject.ExcelColumnLetter
                        Return False
                     End If
                  End If
               Case 114  'THPromDelDate  Promised Delivery Date (in Delivery Tab)
                  If CellValue > DateSerial(1900, 1, 1) Then  'If we actually have a date (no error) then overide
                     If transFunctions.ValidateDate("THPromDelDate Date", CDate(CellValue)) Then
                        transHeader.THPromDelDate = CDate(CellValue)
                     Else
                        excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                        DataErrorText = "Date INVALID in column " & TagObject.ExcelColumnLetter
                        Return False
                     End If
                  End If
               ' Text fields go through ShouldUseValue, so an empty or Nothing cell leaves the
               ' value from an earlier row in place. A repeated header row with blank cells
               ' therefore does not wipe fields that were already filled.
               Case 14  'THCustRef  Customer reference (identifies the customer)
                  If ShouldUseValue(CellValue) Then
                     ' CType to String turns a numeric cell into its text, so a numeric reference
                     ' such as 12345 is stored as "12345".
                     transHeader.THCustRef = CType(CellValue, String)
                  End If
               Case 113   'THCustRef2  Customer reference 2 (identifies the customer)
                  If ShouldUseValue(CellValue) Then
                     transHeader.THCustRef2 = CType(CellValue, String)
                  End If

               Case 117  'THOrderPriority
                  If ShouldUseValue(CellValue) Then
                     transHeader.THOrderPriority = CType(CellValue, String)
                  End If

               Case 229  'THPostalName  Delivery Postal Name
                  If ShouldUseValue(CellValue) Then
                     transHeader.THPostalName = CType(CellValue, String)
                  End If

               Case 122   'THInvName  Invoice name
                  If ShouldUseValue(CellValue) Then
                     transHeader.THInvName = CType(CellValue, String)
                  End If

               Case 50   'THInvAdd1  Invoice address 1
                  If ShouldUseValue(CellValue) Then
                     transHeader.THInvAdd1 = CType(CellValue, String)
                  End If

               Case 51   'THInvAdd2  Invoice address 2
                  If ShouldUseValue(CellValue) Then
                     transHeader.THInvAdd2 = CType(CellValue, String)
                  End If

               Case 68  'THInvAdd3  Invoice address 3
                  If ShouldUseValue(CellValue) Then
                     transHeader.THInvAdd3 = CType(CellValue, String)
                  End If

               Case 69  'THInvAdd4  Invoice address 4
                  If ShouldUseValue(CellValue) Then
                     transHeader.THInvAdd4 = CType(CellValue, String)
                  End If

               Case 54   'THInvPostcode  Invoice Postcode
                  If ShouldUseValue(CellValue) Then
                     transHeader.THInvPostcode = CType(CellValue, String)
                  End If

               Case 52  'THInvCity  Invoice City
                  If ShouldUseValue(CellValue) Then
                     transHeader.THInvCity = CType(CellValue, String)
                  End If

               Case 53  'THInvCounty  Invoice County
                  If ShouldUseValue(CellValue) Then
                     transHeader.THInvCounty = CType(CellValue, String)
                  End If

               ' The invoice country is stored exactly as read here, whereas ImportHeaderValues
               ' first passes it through getNameByCodeOrName.
               Case 123  'THInvCountry  Invoice Country Code
                  If ShouldUseValue(CellValue) Then
                     transHeader.THInvCountry = CType(CellValue, String)
                  End If

               ' The exchange rate skips ShouldUseValue, so every row with this column overwrites
               ' it, and a Nothing cell converts to 0.
               Case 103   'THCurExch  Exchange Rate
                  transHeader.THCurExch = CType(CellValue, Double)

               Case 57   'THDelContact  Delivery contact name
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelContact = CType(CellValue, String)
                  End If

               Case 119   'THDelName  Delivery name
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelName = CType(CellValue, String)
                  End If

               Case 58   'THDelAdd1  Delivery address 1
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelAdd1 = CType(CellValue, String)
                  End If

               Case 59   'THDelAdd2  Delivery address 2
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelAdd2 = CType(CellValue, String)
                  End If

               Case 66  'THDelAdd3  Delivery address 3
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelAdd3 = CType(CellValue, String)
                  End If

               Case 67  'THDelAdd4  Delivery address 4
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelAdd4 = CType(CellValue, String)
                  End If

               Case 62  'THDelPostcode  Delivery Postcode
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelPostcode = CType(CellValue, String)
                  End If

               Case 1035   'THDelEmail
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelEmail = CType(CellValue, String)
                  End If

               Case 121   'THDelTelNo  Delivery Telephone number
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelTelNo = CType(CellValue, String)
                  End If

               Case 120   'THDelFaxNo  Delivery Fax no
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelFaxNo = CType(CellValue, String)
                  End If


               Case 60 'THDelCity  Delivery city
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelCity = CType(CellValue, String)
                  End If

               Case 61   'THDelCounty  Delivery County
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelCounty = CType(CellValue, String)
                  End If

               Case 118   'THDelCountry  Delivery country
                  If ShouldUseValue(CellValue) Then
                     transHeader.THDelCountry = CType(CellValue, String)
                  End If

               ' Analysis codes 1 to 20 sit on tags 124 to 143, and the slot number is the second
               ' argument to validate. They are only checked when the document belongs to the
               ' order and invoice module; otherwise the value is dropped without an error. An
               ' invalid code fails the whole row here, whereas Import_Line only logs it on the
               ' line.
               Case 124    'THAnal1  Analysis Code 1
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     ' This call may first resolve the account and transaction type, if the header
                     ' does not have them yet, before reporting the module.
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        ' IsCustomer decides the list the code must belong to: the SOP and invoice
                        ' area for customers, the POP document area for suppliers.
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 1, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal1 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal1 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           'Suppliers
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 1, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal1 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal1 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If
               Case 125     'THAnal2  Analysis Code 2
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 2, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal2 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal2 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 2, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal2 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal2 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 126  	'THAnal3  Analysis Code 3
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 3, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal3 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal3 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 3, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal3 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal3 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 127   'THAnal4  Analysis Code 4
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 4, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal4 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal4 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 4, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal4 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal4 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 128   'THAnal5  Analysis Code 5
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 5, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal5 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal5 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 5, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal5 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal5 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 129   'THAnal6  Analysis Code 6
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 6, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal6 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal6 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 6, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal6 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal6 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 130   'THAnal7  Analysis Code 7
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 7, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal7 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal7 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 7, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal7 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal7 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 131   'THAnal8  Analysis Code 8
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 8, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal8 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal8 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 8, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal8 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal8 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 132    'THAnal9  Analysis Code 9
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 9, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal9 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal9 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 9, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal9 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal9 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 133    'THAnal10  Analysis Code 10
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 10, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal10 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal10 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 10, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal10 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal10 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 134    'THAnal11  Analysis Code 11
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 11, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal11 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal11 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 11, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal11 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal11 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 135    'THAnal12  Analysis Code 12
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 12, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal12 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal12 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 12, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal12 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal12 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 136    'THAnal13  Analysis Code 13
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 13, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal13 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal13 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 13, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal13 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal13 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 137    'THAnal14  Analysis Code 14
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 14, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal14 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal14 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 14, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal14 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal14 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 138    'THAnal15  Analysis Code 15
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 15, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal15 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal15 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 15, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal15 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal15 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 139    'THAnal16  Analysis Code 16
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 16, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal16 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal16 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 16, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal16 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal16 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 140    'THAnal17  Analysis Code 17
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 17, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal17 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal17 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 17, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal17 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal17 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 141    'THAnal18  Analysis Code 18
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 18, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal18 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal18 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 18, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal18 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal18 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 142    'THAnal19  Analysis Code 19
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 19, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal19 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal19 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 19, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal19 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal19 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               Case 143    'THAnal20  Analysis Code 20
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 20, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal20 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal20 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If

                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 20, CType(CellValue, String)) Then      'Use same names as Sage
                              transHeader.THAnal20 = CType(CellValue, String)
                           Else
                              excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                              DataErrorText = "Invalid THAnal20 in column " & TagObject.ExcelColumnLetter
                              Return False
                           End If
                        End If
                     End If
                  End If

               ' Spare text and spare flag fields keep the ShouldUseValue rule, so a blank cell
               ' leaves the earlier value in place.
               Case 144  'THSpareTxt1
                  If ShouldUseValue(CellValue) Then
                     transHeader.THSpareTxt1 = CType(CellValue, String)
                  End If
               Case 145      'THSpareTxt2
                  If ShouldUseValue(CellValue) Then
                     transHeader.THSpareTxt2 = CType(CellValue, String)
                  End If
               Case 146     'THSpareTxt3
                  If ShouldUseValue(CellValue) Then
                     transHeader.THSpareTxt3 = CType(CellValue, String)
                  End If
               Case 147      'THSpareBit1
                  If ShouldUseValue(CellValue) Then
                     ' CType to Boolean accepts a Boolean, a number, or text such as "True",
                     ' "False" or "1". Any other text throws InvalidCastException, which leaves
                     ' this function without a result.
                     transHeader.THSpareBit1 = CType(CellValue, Boolean)
                  End If
               Case 148       'THSpareBit2
                  If ShouldUseValue(CellValue) Then
                     transHeader.THSpareBit2 = CType(CellValue, Boolean)
                  End If
               Case 149       'THSpareBit3
                  If ShouldUseValue(CellValue) Then
                     transHeader.THSpareBit3 = CType(CellValue, Boolean)
                  End If
               Case 150       'THSpareNumber1
                  ' Spare numbers skip ShouldUseValue: a Nothing cell becomes 0, and a fractional
                  ' value is rounded to the nearest even Long, so 2.5 gives 2 and 3.5 gives 4.
                  transHeader.THSpareNo1 = CType(CellValue, Long)
               Case 151       'THSpareNumber2
                  transHeader.THSpareNo2 = CType(CellValue, Long)
               Case 152       'THSpareNumber3
                  transHeader.THSpareNo3 = CType(CellValue, Long)
               ' Spare dates are gated by ShouldUseValue rather than the 1900 marker, so any
               ' non-empty value, even a very early date, has to pass ValidateDate or the row
               ' fails.
               Case 153        'THSpareDate1
                  If ShouldUseValue(CellValue) Then
                     If transFunctions.ValidateDate("THSpareDate1 Date", CDate(CellValue)) Then
                        transHeader.THSpareDate1 = CDate(CellValue)
                     Else
                        excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                        DataErrorText = "Date INVALID in column " & TagObject.ExcelColumnLetter
                        Return False
                     End If
                  End If
               Case 154        'THSpareDate2
                  If ShouldUseValue(CellValue) Then
                     If transFunctions.ValidateDate("THSpareDate2 Date", CDate(CellValue)) Then
                        transHeader.THSpareDate2 = CDate(CellValue)
                     Else
                        excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                        DataErrorText = "Date INVALID in column " & TagObject.ExcelColumnLetter
                        Return False
                     End If
                  End If
               Case 155        'THSpareDate3
                  If ShouldUseValue(CellValue) Then
                     If transFunctions.ValidateDate("THSpareDate3 Date", CDate(CellValue)) Then
                        transHeader.THSpareDate3 = CDate(CellValue)
                     Else
                        excelHelper.ActiveSheetSelectCellRange(TagObject.ExcelColumnLetter & templateStructure.RowCurrent)
                        DataErrorText = "Date INVALID in column " & TagObject.ExcelColumnLetter
                        Return False
                     End If
                  End If

            End Select  'end of tagIDs.

            ' CellValueIsValid starts True for every tag. If it is False after the Select, the
            ' message box shows DataErrorText with the cell reference, the cell is selected, and
            ' Exit Function returns the False set at the top.
            If Not CellValueIsValid Then  ' is not valid
               Dim cellRef As String = excelHelper.FuncGetColumnLetterFromNumber(TagObject.ExcelColumnNo) & templateStructure.RowCurrent
               MsgBox(DataErrorText & " in cell " & cellRef, MsgBoxStyle.Critical, ApplicationName)
               excelHelper.ActiveSheetSelectCellRange(cellRef)
               Exit Function
            End If
            LineTagID = LineTagID + 1       'add counter
         End If
         TagObject = Nothing
      Next

      ' With a transaction date later than 1 Jan 1900, the due date falls back to getInvoiceDate
      ' when the account calculates due dates, else to the transaction date. The promised date
      ' then falls back to the due date. Example: transaction date 15 Jan, no due date, and terms
      ' DaysAfterEndOfMonth with 10 days give both dates as 10 Feb.
      If THTransDate > DateSerial(1900, 1, 1) Then       'we have a transHeader Date.. 
         transHeader.THTransDate = THTransDate        'made to front sooner as used to calculate others.
         If TLDueDate = DateSerial(1900, 1, 1) Then
            'we have no DueDate. .. so lets see if we can calculate it
            If transHeader.SalePurchTrans.header.isDueDateCalculate Then
               ' getInvoiceDate reads transHeader.THTransDate, which is why the transaction date
               ' is copied onto the header just above, before this call.
               transHeader.THDueDelDate = Me.getInvoiceDate()
            Else
               transHeader.THDueDelDate = transHeader.THTransDate       'if not than set to transaction date as Header requires a Due Date
            End If
         Else
            transHeader.THDueDelDate = TLDueDate
         End If
         If TLPromDate = DateSerial(1900, 1, 1) Then
            'we have no PromDate. .. so use the due date
            transHeader.THPromDelDate = transHeader.THDueDelDate
         Else
            transHeader.THPromDelDate = TLPromDate
         End If
      End If

      LastErrorPosition2 = "Import_HeaderFromLine Done"
      Return True
   End Function


   ''' <summary>
   ''' Imports Line Details, into Object . Doesn't put into Sage.
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Function Import_Line(ByRef AddLineID As Long, ByRef TransactionStaus As zSage200TransactionStatus, ByRef DataErrorText As String) As Boolean
      ' Builds one transLinesObjEdit from the current row, using only mapped, writable, non-header
      ' tags. Unlike the header reader, bad values do not stop the row. AddErrorToRow records them
      ' on the line and raises the header error count, and the line is still added to transLines.
      Dim DoneDebug As Boolean = False

      LastErrorPosition2 = "Import_Line Stage 1"
      Import_Line = False                           'is used to determin if Success

      Dim LocTransLine As New transLinesObjEdit

      ' RowNumber is how SaveTransaction and the delete helpers find the sheet row for the status
      ' text and the CRC write-back.
      LocTransLine.RowNumber = templateStructure.RowCurrent
      Dim RowHasError As Boolean = False        'used like setSigError.. for a row

      'This imports all relevant vars to Object. USes TagID's 
      Dim LineTagID As Long = 0
      ' Walks all tag definitions; the three-part condition below keeps only columns on the line
      ' side, the exact complement of the header reader's HeaderTab filter.
      For Each tag As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
         Dim Validated As Boolean = False
         Dim TagObject As zTag = tag.Value       'This object is used extensivley in This Function, Do not Modify it.
         LastErrorPosition2 = "Import_Line Reading " & TagObject.PostransName
         Dim CellValue As Object = Nothing        'Has to generic object as it will equal CellValue()
         Dim CellValueIsValid As Boolean = True
         If runningOnDevMachine = True Then
            If TagObject.STOPcode = True Then System.Diagnostics.Debugger.Break()        'puts break point here
         End If
         If TagObject.ExcelColumnNo > 0 And TagObject.ReadOnlyValue = False And TagObject.HeaderTab = False Then
            If TagObject.TagID = tagIDs.TLDesc Then
               CellValue = templateStructure.TagRowImportGet(tag.Value, False, False, True, True, True)       'gets row value
            Else
               CellValue = templateStructure.TagRowImportGet(tag.Value, False, False, True, False, True)                 'gets row value             
            End If
            Select Case TagObject.TagID
               Case tagIDs.TLEdLineID
                  ' A non-zero line ID marks an existing Sage line and later becomes its
                  ' dictionary key; 0 means the row is a new line.
                  LocTransLine.TLEdLineID = (CellValue)

               Case tagIDs.TLEdCommand
                  If ShouldUseValue(CellValue) Then
                     ' Upper-cased so that lowercase commands such as "x" still match the cases in
                     ' doLineCommand. HasALineToDoCommand records on the header that at least one
                     ' line carries a command.
                     LocTransLine.TLEdCommand = UCase(CType(CellValue, String))
                     transHeader.HasALineToDoCommand = True
                  End If

               Case tagIDs.TLStock
                  LastErrorPosition2 = "Import_Line - TLStock Transaction"
                  ' A valid stock code also records the Sage stock item ID, flags the header as
                  ' holding stock, and notes batch or serial tracking. An invalid code leaves
                  ' TLStock blank, so AddAnyLines will not infer type "S" from it. The line is
                  ' kept, with validate's error text logged against it.
                  If ShouldUseValue(CellValue) Then
                     If acc.curDB.stock.validate(CType(CellValue, String), DataErrorText) Then
                        LocTransLine.TLStock = CType(CellValue, String)
                        LocTransLine.TLStockID = acc.curDB.stock.rec.Item
                        transHeader.TransactionHasStock = True
                        ' Only the batch and serial types set a flag; any other traceable type
                        ' leaves both flags False.
                        Select Case acc.curDB.stock.rec.TraceableType
                           Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeBatch
                              LocTransLine.TLStock_IsBatch = True
                           Case Sage.Accounting.Stock.TraceableTypeEnum.TraceableTypeSerial
                              LocTransLine.TLStock_IsSerial = True
                        End Select
                     Else   'if not validated
                        ' DataErrorText here is the caller's ByRef variable, so validate's message
                        ' both becomes the row error and is left visible to the caller.
                        Me.AddErrorToRow(LocTransLine, DataErrorText)
                     End If
                  End If
               Case tagIDs.TLDesc
                  LastErrorPosition2 = "Import_Line - TLDesc Transaction"
                  If ShouldUseValue(CellValue) Then
                     ' The description is only replaced when the cell is non-empty; a blank
                     ' description cell keeps the line's default.
                     LocTransLine.TLDesc = CType(CellValue, String)
                  End If

               Case tagIDs.TLQty
                  LastErrorPosition2 = "Import_Line - TLQty Transaction"
                  ' Numeric fields skip ShouldUseValue, so a Nothing cell becomes 0. Text that
                  ' cannot be read as a number throws InvalidCastException.
                  LocTransLine.TLQty = CType(CellValue, Double)

               Case tagIDs.TLQtyAlloc
                  LastErrorPosition2 = "Import_Line - TLQtyAlloc Transaction"
                  LocTransLine.TLQtyAlloc = CType(CellValue, String)

               Case tagIDs.TLUnitPrice
                  LastErrorPosition2 = "Import_Line - TLUnitPrice Transaction"
                  ' A non-zero unit price is what turns a line with no type, no stock and no
                  ' charge type into Free Text in AddAnyLines.
                  LocTransLine.TLUnitPrice = CType(CellValue, Double)

               Case tagIDs.TLDiscPerc  'Line Value Discount Percent
                  LastErrorPosition2 = "Import_Line - TLDiscPerc Transaction"
                  LocTransLine.TLDiscPerc = CType(CellValue, Double)

               Case tagIDs.TLLoc
                  LastErrorPosition2 = "Import_Line - TLLoc Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLLoc = CType(CellValue, String)
                  End If

               Case tagIDs.TLReqDelDate
                  LastErrorPosition2 = "Import_Line - TLReqDelDate Transaction"
                  ' CDate("1/1/1900") reads the same in day-first and month-first cultures, so the
                  ' threshold does not depend on locale. A later date that fails ValidateDate logs
                  ' "Date INVALID" on the line instead of stopping the row.
                  If CellValue > CDate("1/1/1900") Then  'If we actually have a date (no error) then overide
                     If transFunctions.ValidateDate("TLReqDelDate Date", CDate(CellValue)) Then
                        LocTransLine.TLReqDelDate = CDate(CellValue)
                     Else
                        Me.AddErrorToRow(LocTransLine, "Date INVALID in " & TagObject.ExcelColumnLetter)
                     End If
                  End If

               Case tagIDs.TLPromDate
                  LastErrorPosition2 = "Import_Line - TLPromDate Transaction"
                  If CellValue > CDate("1/1/1900") Then  'If we actually have a date (no error) then overide
                     If transFunctions.ValidateDate("TLPromDate Date", CDate(CellValue)) Then
                        LocTransLine.TLPromDate = CDate(CellValue)
                     Else
                        Me.AddErrorToRow(LocTransLine, "Date INVALID in " & TagObject.ExcelColumnLetter)
                     End If
                  End If


               Case tagIDs.TLNomCode
                  LastErrorPosition2 = "Import_Line - TLNomCode Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLNomCode = CType(CellValue, String)
                  End If

               Case tagIDs.TLCC
                  LastErrorPosition2 = "Import_Line - TLCC Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLCC = CType(CellValue, String)
                  End If

               Case tagIDs.TLDep
                  LastErrorPosition2 = "Import_Line - TLDep Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLDep = CType(CellValue, String)
                  End If

               Case tagIDs.TLCostPrice
                  LastErrorPosition2 = "Import_Line - TLCostPrice Transaction"
                  LocTransLine.TLCostPrice = CType(CellValue, Double)

               Case tagIDs.TLAddChType  'Additional Charge Code
                  LastErrorPosition2 = "Import_Line - TLAddChType Transaction"
                  If ShouldUseValue(CellValue) Then
                     ' A non-empty charge type makes a stockless line with no explicit type an
                     ' Additional Charge in AddAnyLines.
                     LocTransLine.TLAddChType = CType(CellValue, String)
                  End If

               Case tagIDs.TLLineType
                  LastErrorPosition2 = "Import_Line - TLLineType Transaction"
                  If ShouldUseValue(CellValue) Then
                     ' An explicit line type takes precedence over the inference in AddAnyLines
                     ' and AddAnyLinesPO, where only its first character is used.
                     LocTransLine.TLLineType = CType(CellValue, String)
                  End If

               Case tagIDs.TLPickListComment
                  LastErrorPosition2 = "Import_Line - TLPickListComment Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLPickListComment = CType(CellValue, String)
                  End If

               Case tagIDs.TLDispatchListComment
                  LastErrorPosition2 = "Import_Line - TLDispatchListComment Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLDispatchListComment = CType(CellValue, String)
                  End If

               Case tagIDs.TLTaxCode
                  LastErrorPosition2 = "Import_Line - TLTaxCode Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLTaxCode = CType(CellValue, String)
                  End If

               Case tagIDs.TLTaxAmount
                  LastErrorPosition2 = "Import_Line - TLTaxAmount Transaction"
                  LocTransLine.TLTaxAmount = CType(CellValue, Double)


               ' Line analysis codes follow the same module and customer or supplier rules as the
               ' header, but an invalid value is only logged on the row, with a hint for the user,
               ' and the import continues.
               Case tagIDs.TLAnal1
                  LastErrorPosition2 = "Import_Line - TLAnal1 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 1, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal1 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal1 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 1, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal1 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal1 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal2
                  LastErrorPosition2 = "Import_Line - TLAnal2 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 2, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal2 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal2 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 2, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal2 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal2 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal3
                  LastErrorPosition2 = "Import_Line - TLAnal3 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 3, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal3 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal3 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 3, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal3 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal3 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal4
                  LastErrorPosition2 = "Import_Line - TLAnal4 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 4, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal4 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal4 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 4, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal4 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal4 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal5
                  LastErrorPosition2 = "Import_Line - TLAnal5 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 5, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal5 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal5 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 5, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal5 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal5 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal6
                  LastErrorPosition2 = "Import_Line - TLAnal6 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 6, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal6 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal6 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 6, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal6 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal6 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal7
                  LastErrorPosition2 = "Import_Line - TLAnal7 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 7, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal7 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal7 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 7, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal7 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal7 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal8
                  LastErrorPosition2 = "Import_Line - TLAnal8 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 8, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal8 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal8 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 8, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal8 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal8 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal9
                  LastErrorPosition2 = "Import_Line - TLAnal9 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 9, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal9 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal9 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 9, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal9 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal9 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal10
                  LastErrorPosition2 = "Import_Line - TLAnal10 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 10, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal10 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal10 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 10, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal10 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal10 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal11
                  LastErrorPosition2 = "Import_Line - TLAnal11 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 11, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal11 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal11 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 11, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal11 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal11 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal12
                  LastErrorPosition2 = "Import_Line - TLAnal12 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 12, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal12 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal12 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 12, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal12 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal12 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal13    'Analysis Code 13
                  LastErrorPosition2 = "Import_Line - TLAnal13 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 13, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal13 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal13 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 13, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal13 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal13 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal14    'Analysis Code 14
                  LastErrorPosition2 = "Import_Line - TLAnal14 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 14, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal14 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal14 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 14, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal14 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal14 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal15    'Analysis Code 15
                  LastErrorPosition2 = "Import_Line - TLAnal15 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 15, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal15 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal15 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 15, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal15 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal15 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal16    'Analysis Code 16
                  LastErrorPosition2 = "Import_Line - TLAnal16 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 16, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal16 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal16 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 16, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal16 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal16 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal17    'Analysis Code 17
                  LastErrorPosition2 = "Import_Line - TLAnal17 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 17, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal17 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal17 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 17, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal17 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal17 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal18    'Analysis Code 18
                  LastErrorPosition2 = "Import_Line - TLAnal18 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 18, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal18 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal18 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 18, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal18 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal18 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal19    'Analysis Code 19
                  LastErrorPosition2 = "Import_Line - TLAnal19 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 19, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal19 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal19 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 19, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal19 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal19 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLAnal20    'Analysis Code 20
                  LastErrorPosition2 = "Import_Line - TLAnal20 Transaction"
                  If ShouldUseValue(CellValue) Then
                     Dim errText As String = ""
                     If GetTransatypeIfNeedbe_IsOrderInvoiceModule() Then       'Should return true.. unless its Credit note or Return note...
                        If transHeader.SalePurchTrans.header.IsCustomer = True Then
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anSOPandInvModule, 20, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal20 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal20 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        Else
                           If acc.curDB.analysisCode.validate(SageLine200analysisCode.classAreas.anPOPDocument, 20, CType(CellValue, String)) Then      'Use same names as Sage
                              LocTransLine.TLAnal20 = CType(CellValue, String)
                           Else
                              Me.AddErrorToRow(LocTransLine, "Invalid TLAnal20 in Column " & TagObject.ExcelColumnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values")
                           End If
                        End If
                     End If
                  End If

               Case tagIDs.TLSpareTxt1
                  LastErrorPosition2 = "Import_Line - TLSpareTxt1 Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLSpareTxt1 = CType(CellValue, String)
                  End If
               Case tagIDs.TLSpareTxt2
                  LastErrorPosition2 = "Import_Line - TLSpareTxt2 Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLSpareTxt2 = CType(CellValue, String)
                  End If
               Case tagIDs.TLSpareTxt3
                  LastErrorPosition2 = "Import_Line - TLSpareTxt3 Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLSpareTxt3 = CType(CellValue, String)
                  End If
               Case tagIDs.TLSpareBit1
                  LastErrorPosition2 = "Import_Line - TLSpareBit1 Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLSpareBit1 = CType(CellValue, Boolean)
                  End If
               Case tagIDs.TLSpareBit2
                  LastErrorPosition2 = "Import_Line - TLSpareBit2 Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLSpareBit2 = CType(CellValue, Boolean)
                  End If
               Case tagIDs.TLSpareBit3
                  LastErrorPosition2 = "Import_Line - TLSpareBit3 Transaction"
                  If ShouldUseValue(CellValue) Then
                     LocTransLine.TLSpareBit3 = CType(CellValue, Boolean)
                  End If
               Case tagIDs.TLSpareNumber1
                  LastErrorPosition2 = "Import_Line - TLSpareNumber1 Transaction"
                  LocTransLine.TLSpareNo1 = CType(CellValue, Long)
               Case tagIDs.TLSpareNumber2
                  LastErrorPosition2 = "Import_Line - TLSpareNumber2 Transaction"
                  LocTransLine.TLSpareNo2 = CType(CellValue, Long)
               Case tagIDs.TLSpareNumber3
                  LastErrorPosition2 = "Import_Line - TLSpareNumber3 Transaction"
                  LocTransLine.TLSpareNo3 = CType(CellValue, Long)
               ' Any non-empty spare date must pass ValidateDate; a failure is logged on the row
               ' rather than stopping it.
               Case tagIDs.TLSpareDate1
                  LastErrorPosition2 = "Import_Line - TLSpareDate1 Transaction"
                  If ShouldUseValue(CellValue) Then
                     If transFunctions.ValidateDate("TLSpareDate1 Date", CDate(CellValue)) Then
                        LocTransLine.TLSpareDate1 = CDate(CellValue)
                     Else
                        Me.AddErrorToRow(LocTransLine, "Date INVALID in " & TagObject.ExcelColumnLetter)
                     End If
                  End If
               Case tagIDs.TLSpareDate2
                  LastErrorPosition2 = "Import_Line - TLSpareDate2 Transaction"
                  If ShouldUseValue(CellValue) Then
                     If transFunctions.ValidateDate("TLSpareDate2 Date", CDate(CellValue)) Then
                        LocTransLine.TLSpareDate2 = CDate(CellValue)
                     Else
                        Me.AddErrorToRow(LocTransLine, "Date INVALID in " & TagObject.ExcelColumnLetter)
                     End If
                  End If
               Case tagIDs.TLSpareDate3
                  LastErrorPosition2 = "Import_Line - TLSpareDate3 Transaction"
                  If ShouldUseValue(CellValue) Then
                     If transFunctions.ValidateDate("TLSpareDate3 Date", CDate(CellValue)) Then
                        LocTransLine.TLSpareDate3 = CDate(CellValue)
                     Else
                        Me.AddErrorToRow(LocTransLine, "Date INVALID in " & TagObject.ExcelColumnLetter)
                     End If
                  End If

               Case tagIDs.TLDiscValue
                  LastErrorPosition2 = "Import_Line - TLDiscValue Transaction"
                  ' The discount value skips ShouldUseValue like the other numeric fields, so a
                  ' Nothing cell gives 0.
                  LocTransLine.TLDiscValue = CType(CellValue, Double)

            End Select  'end of tagIDs.

            ' This is the same exit as in the header reader, except that an empty DataErrorText is
            ' first replaced with a generic message so the box is never blank.
            If Not CellValueIsValid Then  ' is not valid
               Dim cellRef As String = excelHelper.FuncGetColumnLetterFromNumber(TagObject.ExcelColumnNo) & templateStructure.RowCurrent
               If DataErrorText = "" Then DataErrorText = "Invalid Cell Value"
               MsgBox(DataErrorText & " in cell " & cellRef, MsgBoxStyle.Critical, ApplicationName)
               excelHelper.ActiveSheetSelectCellRange(cellRef)
               Exit Function
            End If
            LineTagID = LineTagID + 1       'add counter
         End If
         TagObject = Nothing
      Next

      transLineCount += 1

      ' New lines take the next negative key, so three new rows get -10000, -9999 and -9998.
      ' Existing lines use their Sage ID, so they can be looked up directly. A line ID repeated
      ' within one document makes Dictionary.Add throw ArgumentException.
      If LocTransLine.TLEdLineID = 0 Then  'if we created this then act as Add..
         transLines.Add(AddLineID, LocTransLine)     ' Adds the line to array
         ' Incrementing this ByRef parameter advances the class field that ImportRow passed in, so
         ' keys stay unique across rows of one document.
         AddLineID = AddLineID + 1                 'increment AddLineID which is also used as key to transLines so always different
      Else
         transLines.Add(LocTransLine.TLEdLineID, LocTransLine)      'When it Reads Line, the key is the line ID, so we can get back quickly
      End If
      LastErrorPosition2 = "Import_Line Done"

      Import_Line = True
   End Function


   ''' <summary>
   ''' Determines if we should use the value. Will be empty string) if row not changed.
   ''' </summary>
   ''' <param name="CellValue"></param>
   ''' <returns>True if it is not "" and its not Nothing</returns>
   ''' <remarks></remarks>
   Function ShouldUseValue(ByVal CellValue As Object) As Boolean
      If IsNothing(CellValue) Then Return False
      If CellValue = "" Then Return False
      Return True
   End Function


   ''' <summary>
   ''' Sets Errors as Bool, Text and increments HeaderErrors count
   ''' </summary>
   ''' <param name="line"></param>
   ''' <param name="ErrText"></param>
   Public Sub AddErrorToRow(ByVal line As transLinesObjEdit, ByVal ErrText As String)
      ' RowHasError decides the separator: the first error is appended as it is, later ones after
      ' ", ". For example, "Bad code" followed by "Date INVALID in F" gives "Bad code, Date
      ' INVALID in F". The header's ErrorCount rises once per error, not once per row, so two
      ' errors on one line add 2.
      With line
         If .RowHasError Then
            .RowErrorText = .RowErrorText & ", " & ErrText
         Else
            .RowErrorText = .RowErrorText & ErrText
            .RowHasError = True
         End If
      End With
      transHeader.ErrorCount += 1
   End Sub


   ''' <summary>
   ''' Works out a due date from transHeader.THTransDate, using the account's terms basis and day
   ''' count. An unknown basis returns 1 Jan 1900, the same "no date" marker used elsewhere in this
   ''' class.
   ''' </summary>
   Function getInvoiceDate() As Date
      Dim THTransDate As Date = transHeader.THTransDate
      Select Case transHeader.AccPaymentTermsBasis
         Case 0   'NextMonth -> Add the month (only) to Transaction Date 
            ' The day count plays no part here. DateAdd by month keeps the day and clamps at month
            ' end: 15 Jan gives 15 Feb, and 31 Jan gives the last day of February.
            Return DateAdd(DateInterval.Month, 1, THTransDate)
         Case 1   'DayInFollowingMonth -> First Day of Month Plus the days to add (if 1 or more then -1 as it goes to day 2...)
            Dim FirstOfThisMonth As Date
            FirstOfThisMonth = DateSerial(Year(THTransDate), Month(THTransDate), 1)
            Dim DaysToAdd As Long = 0
            ' Day N of the month is the first plus N-1 days, and 0 also means the first. With N =
            ' 7 and 15 Jan, the result is 7 Jan, which is not after the transaction date, so a
            ' month is added to give 7 Feb. N = 20 gives 20 Jan unchanged. A transaction on 7 Jan
            ' with N = 7 also moves to 7 Feb, because the test is <=.
            If transHeader.AccPaymentDaysAdd >= 1 Then
               DaysToAdd = transHeader.AccPaymentDaysAdd - 1
            Else
               DaysToAdd = transHeader.AccPaymentDaysAdd
            End If
            Dim DaysInTrans As Date = DateAdd(DateInterval.Day, DaysToAdd, FirstOfThisMonth)

            'Now need to determine if needs adding to existin Month..
            If DaysInTrans <= THTransDate Then
               'need to add a month. as the day in the transaction month is before the trans day. (eg transaction date 15 Jan, we have 7 so this is Jan 07, need this to be Feb 07)
               DaysInTrans = DateAdd(DateInterval.Month, 1, DaysInTrans)
            Else
               'as is (transaction date 15 Jan, we have 20 so this is Jan 20, need this to be Jan 20)
            End If
            Return DaysInTrans
         Case 2   'DaysAfterEndOfMonth -> First Day of Following Month Plus the days to add
            Dim FirstOfNextMonth As Date
            ' Counts from the first of the following month. For 15 Jan, 10 days gives 1 Feb plus
            ' 9, which is 10 Feb; 0 or 1 day gives 1 Feb.
            FirstOfNextMonth = DateAdd(DateInterval.Month, 1, DateSerial(Year(THTransDate), Month(THTransDate), 1))
            If transHeader.AccPaymentDaysAdd >= 1 Then
               Return DateAdd(DateInterval.Day, transHeader.AccPaymentDaysAdd - 1, FirstOfNextMonth)
            Else
               Return DateAdd(DateInterval.Day, transHeader.AccPaymentDaysAdd, FirstOfNextMonth)
            End If

         Case 3  'NoTerms
            ' A plain day offset from the transaction date: 15 Jan plus 30 days is 14 Feb, and 0
            ' days leaves the transaction date itself.
            Return DateAdd(DateInterval.Day, transHeader.AccPaymentDaysAdd, THTransDate)
         Case Else  'error...
            Return DateSerial(1900, 1, 1)
      End Select
   End Function


   ''' <summary>
   ''' Used to pull the Transaction sub Type into the structure transHeader.SalePurchTrans.header.Project_TransactionTypeID
   ''' </summary>
   ''' <remarks></remarks>
   Public Function GetTransatypeIfNeedbe_IsOrderInvoiceModule() As Boolean
      ' The account and transaction type are resolved lazily, the first time SalePurchTrans.header
      ' is found missing; after that the stored header answers directly. Unlike
      ' ImportHeaderValues, this path shows no message for an invalid type or account. The
      ' analysis-code checks in both readers call this before each validation.
      If IsNothing(transHeader.SalePurchTrans.header) Then
         With transHeader
            LastErrorPosition2 = "ValidateHeaderValues reading Transaction Type, and account"

            Dim InvalidTrans As Boolean = False
            Dim InvalidAccount As Boolean = False
            Dim InvalidAccountText As String = ""
            Dim AccErrorExists As Boolean = False
            InvalidAccount = .GetAccountAndTransTypeIfNeedBe(InvalidTrans, transHeaderMappings.LastCellRef, InvalidAccountText, templateStructure.PostTrans_DataStartRow, False, "", False, AccErrorExists)

         End With
      End If
      Return transHeader.SalePurchTrans.header.IsOrderInvoiceModule
   End Function

   ''' <summary>
   ''' Determines the Transaction type and creates the Transaction, adds the lines and commits transaction to sage 200
   ''' </summary>
   ''' <param name="TransactionStaus"></param>
   ''' <param name="DataErrorText"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Function SaveTransaction(ByRef TransactionStaus As zSage200TransactionStatus, ByRef DataErrorText As String) As Boolean
      ' Stores a note in LastErrorPosition about the document number mapping, because everything
      ' below is derived from LastDocNo.
      LastErrorPosition = "is THEdDocNo mapped in template.  It is needed!!!!!"
      ' The first two characters select the document type and the rest is the ID, so "SO1234"
      ' gives "SO" and "1234". LastDocNo needs at least two characters, because Right with a
      ' negative length throws ArgumentException.
      Dim tType As String = Left(LastDocNo, 2)      'document type prefix from the spreadsheet
      Dim TransId As String = Right(LastDocNo, Len(LastDocNo) - 2)      'ID from spreadsheet used the write back information
      ' Orders, pro formas and quotes share one updater, invoices and credits a second, and
      ' purchase orders a third. A prefix outside these six matches no case, so no update call is
      ' made.
      Select Case tType
         Case "SO"  'sales order
            updateTransactionFromMemorySales(tType, TransId, TransactionStaus, transTypeEnum.SalesOrder, DataErrorText)
         Case "SP"  'sales pro forma
            updateTransactionFromMemorySales(tType, TransId, TransactionStaus, transTypeEnum.ProForma, DataErrorText)
         Case "SQ"  'sales quote
            updateTransactionFromMemorySales(tType, TransId, TransactionStaus, transTypeEnum.Quote, DataErrorText)

         Case "SI"  'sales invoice
            updateTransactionFromMemorySalesSI(tType, TransId, TransactionStaus, transTypeEnum.Invoice, DataErrorText)
         Case "SC"  'sales credit
            updateTransactionFromMemorySalesSI(tType, TransId, TransactionStaus, transTypeEnum.Credit, DataErrorText)
         Case "PO"  'purchase order
            updateTransactionFromMemoryPurchase(tType, TransId, TransactionStaus, transTypeEnum.PurchaseOrder, DataErrorText)
      End Select
      ' Errors from the updater come back only through DataErrorText. Any text counts one error
      ' and is written into the status column of lastRowProcessed, and that row's column A cell is
      ' selected. No line statuses are written on this path.
      If DataErrorText <> "" Then
         TransactionStaus.Count_Error += 1       'incremented by 1
         excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "ERROR:" & DataErrorText)

         excelHelper.ActiveSheetSelectCellRange("A" & CStr(lastRowProcessed))
         Return False
      End If

      'Doesn't reach this point if error
      For Each thisTransLineObj As KeyValuePair(Of Long, transLinesObjEdit) In transLines
         ' New lines, those with line ID 0 on the sheet, get "POSTED" and the Sage line ID saved
         ' by AddAnyLines or AddAnyLinesPO written into TLEdLineIDCol. That makes a later run
         ' treat them as existing lines.
         If thisTransLineObj.Value.TLEdLineID = 0 Then     ' Was added
            excelHelper.ActiveSheetSetCellTextRef(thisTransLineObj.Value.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED")
            excelHelper.ActiveSheetSetCellTextRef(thisTransLineObj.Value.RowNumber, TLEdLineIDCol, thisTransLineObj.Value.SOPOrderReturnLineIDToWriteBack)
         Else                                     'Other options, (blank, Import, Cancel etc are Setup when Trans Saved
            ' Existing lines not marked ignoreThisLine get "UPDATED" and count as updates. Deleted
            ' or cancelled lines keep the status their helper already wrote.
            If thisTransLineObj.Value.ignoreThisLine = False Then     ' Was not deleted or cancelled
               excelHelper.ActiveSheetSetCellTextRef(thisTransLineObj.Value.RowNumber, templateStructure.MainColumnPOSTEDNo, "UPDATED")
               TransactionStaus.Count_Update += 1
            End If
         End If
         ' Runs for every buffered line, including those whose delete or cancel helper already
         ' wrote the CRC.
         templateStructure.RowExtractCRCWrite(thisTransLineObj.Value.RowNumber)      ' maybe done already but need this to write back house keeping information
      Next

      ' The header row is only marked when header fields changed; an unchanged header leaves its
      ' row as it was.
      If transHeader.HeaderHasChanged Then
         excelHelper.ActiveSheetSetCellTextRef(transHeader.RowNumber, templateStructure.MainColumnPOSTEDNo, "POSTED Header")
      End If
      Return True
   End Function

   ''' <summary>
   ''' Posts every buffered new line, meaning each negative key, to the given sales document, one
   ''' Sage line object per line. Existing lines are skipped; their commands go through
   ''' doLineCommand. Each kind follows the same steps: create the line, attach it to sopOrder, let
   ''' the import helper fill it, then Post it, count the add and keep the new line ID for
   ''' SaveTransaction to write back.
   ''' </summary>
   Public Function AddAnyLines(ByVal import As importEditHelper, ByVal sopOrder As SOPOrderReturn, ByVal lastCode As String, ByVal prefix As String, ByVal DocNo As String, ByVal TransactionStaus As zSage200TransactionStatus, ByVal transType As editTransStructures.transTypeEnum,
                               ByRef DataErrorText As String, ByRef weHaveErrors As Boolean, ByRef somethingWasAdded As Boolean)
      'Add Lines
      'first work out if the line is S,F,C,A
      For Each dicLine As KeyValuePair(Of Long, transLinesObjEdit) In transLines
         If dicLine.Key < 0 Then      ' all AddLines are -10000 or more, will be -9877 etc
            Dim thisLine As transLinesObjEdit = dicLine.Value
            ' A blank line type is inferred in this order: a stock code means Standard, else a
            ' charge type means Additional Charge, else a non-zero unit price means Free Text,
            ' else Comment. Example: no stock, no charge type and a price of 12.50 gives "F"; a
            ' row holding only a description gives "C". The inferred type is kept on the line.
            If thisLine.TLLineType = "" Then
               If thisLine.TLStock <> "" Then
                  thisLine.TLLineType = "S"
               ElseIf thisLine.TLAddChType <> "" Then
                  thisLine.TLLineType = "A"
               ElseIf thisLine.TLUnitPrice <> 0 Then
                  thisLine.TLLineType = "F"
               Else
                  thisLine.TLLineType = "C"
               End If
            End If
            ' Only the first character counts, so "Standard" acts as "S". A type starting with any
            ' other letter matches no case and that line is not posted.
            Select Case Left(thisLine.TLLineType, 1)
               Case "S" 'Standard Item
                  Dim newLineSop As New Sage.Accounting.SOP.SOPStandardItemLine
                  newLineSop.SOPOrderReturn = sopOrder
                  LastErrorPosition2 = "updateTransactionFromMemorySO sage  7 " & lastCode & " Standard"
                  ' When the helper returns False the line is not posted and the counters and
                  ' somethingWasAdded stay unchanged. DataErrorText is passed by reference so the
                  ' helper can report the reason.
                  If Not import.importStandardLine(newLineSop, dicLine.Value, prefix, transType, transHeader, DataErrorText, SW_ReadStockDescriptionFromSheet) Then
                  Else
                     'Post the line
                     newLineSop.Post()
                     TransactionStaus.Count_Add += 1
                     ' This ID is what SaveTransaction writes into the TLEdLineID column for the
                     ' row, once the whole document has saved.
                     dicLine.Value.SOPOrderReturnLineIDToWriteBack = newLineSop.SOPOrderReturnLine
                     somethingWasAdded = True
                  End If

               Case "F" 'Free Text
                  Dim newLineFreeText As New Sage.Accounting.SOP.SOPFreeTextLine
                  newLineFreeText.SOPOrderReturn = sopOrder
                  LastErrorPosition2 = "updateTransactionFromMemorySO sage  7 " & lastCode & " FreeText"
                  If Not import.importFreeTextLine(newLineFreeText, dicLine.Value, prefix, transType, transHeader, DataErrorText) Then
                  Else
                     'Post the line
                     newLineFreeText.Post()
                     TransactionStaus.Count_Add += 1
                     dicLine.Value.SOPOrderReturnLineIDToWriteBack = newLineFreeText.SOPOrderReturnLine
                     somethingWasAdded = True
                  End If

               Case "C" 'Comment
                  Dim newLineComment As New Sage.Accounting.SOP.SOPCommentLine
                  newLineComment.SOPOrderReturn = sopOrder
                  LastErrorPosition2 = "updateTransactionFromMemorySO sage  7 " & lastCode & " Comment"
                  If Not import.importCommentLine(newLineComment, dicLine.Value, prefix, transType, transHeader, DataErrorText) Then
                  Else
                     'Post the line
                     newLineComment.Post()
                     TransactionStaus.Count_Add += 1
                     dicLine.Value.SOPOrderReturnLineIDToWriteBack = newLineComment.SOPOrderReturnLine
                     somethingWasAdded = True
                  End If

               Case "A" 'Additional Charge
                  Dim newLineAdditionalCharge As New Sage.Accounting.SOP.SOPAdditionalChargeLine
                  newLineAdditionalCharge.SOPOrderReturn = sopOrder
                  LastErrorPosition2 = "updateTransactionFromMemorySO sage  8 " & lastCode & " Additional Charge"
                  ' Only the standard-line and additional-charge helpers receive
                  ' SW_ReadStockDescriptionFromSheet.
                  If Not import.importAdditionalChargeLine(newLineAdditionalCharge, dicLine.Value, prefix, transType, transHeader, DataErrorText, SW_ReadStockDescriptionFromSheet) Then
                  Else
                     'Post the line
                     newLineAdditionalCharge.Post()
                     TransactionStaus.Count_Add += 1
                     dicLine.Value.SOPOrderReturnLineIDToWriteBack = newLineAdditionalCharge.SOPOrderReturnLine
                     somethingWasAdded = True
                  End If
            End Select
         End If
      Next
   End Function


   ''' <summary>
   ''' AddLines.
   ''' </summary>
   ''' <param name="import"></param>
   ''' <param name="sopOrder"></param>
   ''' <param name="lastCode"></param>
   ''' <param name="prefix"></param>
   ''' <param name="DocNo"></param>
   ''' <param name="TransactionStaus"></param>
   ''' <param name="transType"></param>
   ''' <param name="DataErrorText"></param>
   ''' <param name="weHaveErrors"></param>
   ''' <param name="somethingWasAdded"></param>
   Public Function AddAnyLinesPO(ByVal import As importEditHelper, ByVal sopOrder As POPOrderReturn, ByVal lastCode As String, ByVal prefix As String, ByVal DocNo As String, ByVal TransactionStaus As zSage200TransactionStatus, ByVal transType As editTransStructures.transTypeEnum,
                            ByRef DataErrorText As String, ByRef weHaveErrors As Boolean, ByRef somethingWasAdded As Boolean)
      'Add Lines
      'first work out if the line is S,F,C,A
      For Each dicLine As KeyValuePair(Of Long, transLinesObjEdit) In transLines
         ' Uses the same negative-key selection and type inference as AddAnyLines, but builds
         ' purchase line objects attached to a POPOrderReturn and calls the PO variants of the
         ' import helpers.
         If dicLine.Key < 0 Then      ' all AddLines are -10000 or more, will be -9877 etc
            Dim thisLine As transLinesObjEdit = dicLine.Value
            If thisLine.TLLineType = "" Then
               If thisLine.TLStock <> "" Then
                  thisLine.TLLineType = "S"
               ElseIf thisLine.TLAddChType <> "" Then
                  thisLine.TLLineType = "A"
               ElseIf thisLine.TLUnitPrice <> 0 Then
                  thisLine.TLLineType = "F"
               Else
                  thisLine.TLLineType = "C"
               End If
            End If
            Select Case Left(thisLine.TLLineType, 1)
               Case "S" 'Standard Item
                  Dim newLineSop As New Sage.Accounting.POP.POPStandardItemLine
                  newLineSop.POPOrderReturn = sopOrder
                  LastErrorPosition2 = "updateTransactionFromMemorySO sage  7 " & lastCode & " Standard"
                  If Not import.importStandardLinePO(newLineSop, dicLine.Value, prefix, transType, transHeader, DataErrorText, SW_ReadStockDescriptionFromSheet) Then
                  Else
                     'Post the line
                     newLineSop.Post()
                     TransactionStaus.Count_Add += 1
                     ' The purchase line ID is stored in the same write-back field the sales
                     ' version uses, so SaveTransaction handles sales and purchase lines alike.
                     dicLine.Value.SOPOrderReturnLineIDToWriteBack = newLineSop.POPOrderReturnLine
                     somethingWasAdded = True
                  End If

               Case "F" 'Free Text
                  Dim newLineFreeText As New Sage.Accounting.POP.POPFreeTextLine
                  newLineFreeText.POPOrderReturn = sopOrder
                  LastErrorPosition2 = "updateTransactionFromMemorySO sage  7 " & lastCode & " FreeText"
                  If Not import.importFreeTextLinePO(newLineFreeText, dicLine.Value, prefix, transType, transHeader, DataErrorText) Then
                  Else
                     'Post the line
                     newLineFreeText.Post()
                     TransactionStaus.Count_Add += 1
                     dicLine.Value.SOPOrderReturnLineIDToWriteBack = newLineFreeText.POPOrderReturnLine
                     somethingWasAdded = True
                  End If

               Case "C" 'Comment
                  Dim newLineComment As New Sage.Accounting.POP.POPCommentLine
                  newLineComment.POPOrderReturn = sopOrder
                  LastErrorPosition2 = "updateTransactionFromMemorySO sage  7 " & lastCode & " Comment"
                  If Not import.importCommentLinePO(newLineComment, dicLine.Value, prefix, transType, transHeader, DataErrorText) Then
                  Else
                     'Post the line
                     newLineComment.Post()
                     TransactionStaus.Count_Add += 1
                     dicLine.Value.SOPOrderReturnLineIDToWriteBack = newLineComment.POPOrderReturnLine
                     somethingWasAdded = True
                  End If

               Case "A" 'Additional Charge
                  Dim newLineAdditionalCharge As New Sage.Accounting.POP.POPAdditionalChargeLine
                  newLineAdditionalCharge.POPOrderReturn = sopOrder
                  LastErrorPosition2 = "updateTransactionFromMemorySO sage  8 " & lastCode & " Additional Charge"
                  If Not import.importAdditionalChargeLinePO(newLineAdditionalCharge, dicLine.Value, prefix, transType, transHeader, DataErrorText, SW_ReadStockDescriptionFromSheet) Then
                  Else
                     'Post the line
                     newLineAdditionalCharge.Post()
                     TransactionStaus.Count_Add += 1
                     dicLine.Value.SOPOrderReturnLineIDToWriteBack = newLineAdditionalCharge.POPOrderReturnLine
                     somethingWasAdded = True
                  End If
            End Select
         End If
      Next
   End Function


   ''' <summary>
   ''' If line(s) marked as needing to be DeletedCancelledCopied, then do those here.
   ''' </summary>
   ''' <param name="lastCode"></param>
   ''' <param name="prefix"></param>
   ''' <param name="DocNo"></param>
   ''' <param name="transType"></param>
   ''' <param name="DataErrorText"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function doLineCommand(ByVal lastCode As String, ByVal prefix As String, ByVal DocNo As String, ByVal TransactionStaus As zSage200TransactionStatus, ByVal transType As editTransStructures.transTypeEnum,
                            ByRef DataErrorText As String, ByRef somthingLeftToProcess As Boolean)
      'first work out if the line is ["X", "DELETE"], ["C", "CANCEL"], 
      For Each dicLine As KeyValuePair(Of Long, transLinesObjEdit) In transLines
         'Don't use If dicLine.Key < 0 Then   - these can be a editCommand
         Dim thisLine As transLinesObjEdit = dicLine.Value
         ' Every line is examined, not only negative-keyed ones, because commands can sit on
         ' existing Sage lines. lastRowProcessed is set before dispatch because the helpers write
         ' their DELETED, Cancel or error status into that row.
         If thisLine.LineHasChanged = True Then     'Only do if it has an edit command
            lastRowProcessed = thisLine.RowNumber
            ' Routing: "X" deletes through the purchase, invoice and credit, or order helper,
            ' depending on document type. "C" cancels purchase and order lines but does nothing
            ' for invoices and credits. "L", "B" and "R" act only on purchase orders, and any
            ' other command does nothing. Errors travel back only through DataErrorText.
            Select Case thisLine.TLEdCommand
               Case "X" 'delete Item
                  Select Case transType
                     Case editTransStructures.transTypeEnum.PurchaseOrder
                        Me.DeleteLinePurchase(thisLine.TLEdCommand, dicLine.Value, lastCode, prefix, DocNo, TransactionStaus, transType, DataErrorText)
                     Case editTransStructures.transTypeEnum.Credit, editTransStructures.transTypeEnum.Invoice
                        Me.DeleteLineSI(thisLine.TLEdCommand, dicLine.Value, lastCode, prefix, DocNo, TransactionStaus, transType, DataErrorText)
                     Case Else
                        Me.DeleteLine(thisLine.TLEdCommand, dicLine.Value, lastCode, prefix, DocNo, TransactionStaus, transType, DataErrorText)
                  End Select

               Case "C" 'CANCEL Item
                  Select Case transType
                     Case editTransStructures.transTypeEnum.PurchaseOrder
                        Me.DeleteLinePurchase(thisLine.TLEdCommand, dicLine.Value, lastCode, prefix, DocNo, TransactionStaus, transType, DataErrorText)
                     Case editTransStructures.transTypeEnum.Credit, editTransStructures.transTypeEnum.Invoice        'does not cancel the line.
                     Case Else
                        Me.DeleteLine(thisLine.TLEdCommand, dicLine.Value, lastCode, prefix, DocNo, TransactionStaus, transType, DataErrorText)
                  End Select

               Case "L", "B", "R" 'Cancel and copy Line / Item
                  If transType = editTransStructures.transTypeEnum.PurchaseOrder Then
                     Me.DeleteLinePurchase(thisLine.TLEdCommand, dicLine.Value, lastCode, prefix, DocNo, TransactionStaus, transType, DataErrorText)
                  Else

                  End If
               Case Else

            End Select
         End If
      Next
      ' somthingLeftToProcess becomes True as soon as any line, new or existing, is not marked
      ' ignoreThisLine. A line whose delete failed is therefore still counted. The function itself
      ' returns True in every case.
      somthingLeftToProcess = False
      For Each dicLine As KeyValuePair(Of Long, transLinesObjEdit) In transLines
         If dicLine.Value.ignoreThisLine = False Then
            somthingLeftToProcess = True
            Exit For
         End If
      Next
      Return True
   End Function

   Public Function DeleteLineSI(ByVal TLEdCommand As String, ByVal transLine As transLinesObjEdit, ByVal lastCode As String, ByVal prefix As String, ByVal DocNo As String, ByVal TransactionStaus As zSage200TransactionStatus, ByVal transType As editTransStructures.transTypeEnum,
                                ByRef DataErrorText As String)
      ' Finds an invoice or credit line by its Sage ID and deletes it. Only the "X" command acts;
      ' any other command returns True and changes nothing.
      Dim DeleteThisLine As New Sage.Accounting.SOP.SOPInvoiceCredits()
      ' Filters the SOPInvoiceCreditLine field on the sheet's line ID; Find runs the query before
      ' First is read.
      DeleteThisLine.Query.Filters.Add(New Sage.ObjectStore.Filter("SOPInvoiceCreditLine", transLine.TLEdLineID))
      DeleteThisLine.Find()
      LastErrorPosition2 = "DeleteLineSI sage  2 '" & DocNo & "' ID:" & transLine.TLEdLineID
      Dim DeleteLine200 As Sage.Accounting.SOP.SOPInvoiceCredit
      ' A lookup that throws and one that returns Nothing both produce the same "Cannot find"
      ' message and return False.
      Try
         DeleteLine200 = DeleteThisLine.First

      Catch ex As Exception
         DataErrorText = "Cannot find Transaction '" & DocNo & "' ID:" & transLine.TLEdLineID
         Return False
      End Try
      LastErrorPosition2 = "DeleteLineSI sage  3 '" & DocNo & "' ID:" & transLine.TLEdLineID
      If IsNothing(DeleteLine200) Then
         DataErrorText = "Cannot find Transaction '" & DocNo & "' ID:" & transLine.TLEdLineID
         Return False
      Else
         Try
            LastErrorPosition2 = "DeleteLineSI sage  5 '" & DocNo & "' ID:" & transLine.TLEdLineID
            Select Case TLEdCommand
               Case "X" 'delete Item
                  ' Unlike DeleteLine, there is no IsLineDeletable check first. A refusal by Sage
                  ' surfaces as an exception and is reported through DataErrorText.
                  DeleteLine200.Delete()
                  TransactionStaus.Count_Delete += 1
                  LastErrorPosition2 = "DeleteLineSI sage  6 '" & DocNo & "' ID:" & transLine.TLEdLineID
                  ' The status goes to lastRowProcessed, which doLineCommand set to this line's
                  ' row just before the call.
                  excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "DELETED")
                  templateStructure.RowExtractCRCWrite(transLine.RowNumber)         'used for overall CRC so user cannot edit document
                  ' Marking the line ignored stops SaveTransaction from writing "UPDATED" over
                  ' "DELETED" and leaves the line out of somthingLeftToProcess.
                  transLine.ignoreThisLine = True      'line is done, nothing left to process for it
            End Select

         Catch ex As Exception
            Dim SetSigError As Boolean = False
            ' Sage's own message is passed on after the prefix; nothing is written to the sheet on
            ' this path, and the line stays unmarked.
            DataErrorText = prefix & "Sage 200 Validation: " & ex.Message
            Return False
         End Try

         Return True
      End If
   End Function



   ''' <summary>
   ''' Deletes a SOP Line. Returns Error - Not whole Transaction
   ''' </summary>
   ''' <param name="transLine"></param>
   ''' <returns></returns>
   ''' <remarks>Also inclused "CANCEL " Line Option (Case "C").</remarks>
   Public Function DeleteLine(ByVal TLEdCommand As String, ByVal transLine As transLinesObjEdit, ByVal lastCode As String, ByVal prefix As String, ByVal DocNo As String, ByVal TransactionStaus As zSage200TransactionStatus, ByVal transType As editTransStructures.transTypeEnum,
                                ByRef DataErrorText As String)

      ' Looks up a sales order or return line by its Sage ID, with the same not-found handling as
      ' DeleteLineSI.
      Dim DeleteThisLine As New Sage.Accounting.SOP.SOPOrderReturnLines()
      DeleteThisLine.Query.Filters.Add(New Sage.ObjectStore.Filter("SOPOrderReturnLine", transLine.TLEdLineID))
      DeleteThisLine.Find()
      LastErrorPosition2 = "DeleteLine sage  2 '" & DocNo & "' ID:" & transLine.TLEdLineID
      Dim DeleteLine200 As Sage.Accounting.SOP.SOPOrderReturnLine
      Try
         DeleteLine200 = DeleteThisLine.First

      Catch ex As Exception
         DataErrorText = "Cannot find Transaction '" & DocNo & "' ID:" & transLine.TLEdLineID
         Return False
      End Try
      LastErrorPosition2 = "DeleteLine sage  3 '" & DocNo & "' ID:" & transLine.TLEdLineID
      If IsNothing(DeleteLine200) Then
         DataErrorText = "Cannot find Transaction '" & DocNo & "' ID:" & transLine.TLEdLineID
         Return False
      Else
         Try
            LastErrorPosition2 = "DeleteLine sage  5 '" & DocNo & "' ID:" & transLine.TLEdLineID
            Select Case TLEdCommand
               Case "X" 'delete Item
                  ' Deletes only when Sage reports the line deletable. Otherwise it writes an
                  ' error status to the row, counts an error and returns False without marking the
                  ' line ignored, so doLineCommand still counts it as left to process.
                  If DeleteLine200.IsLineDeletable = True Then
                     DeleteLine200.Delete()
                     TransactionStaus.Count_Delete += 1
                     LastErrorPosition2 = "DeleteLine sage  6 '" & DocNo & "' ID:" & transLine.TLEdLineID
                     excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "DELETED")
                     templateStructure.RowExtractCRCWrite(transLine.RowNumber)         'used for overall CRC so user cannot edit document
                  Else
                     excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "ERROR:Cannot delete line")
                     TransactionStaus.Count_Error += 1
                     Return False
                  End If
                  transLine.ignoreThisLine = True      'line is done, nothing left to process for it
               ' Any command other than "X" cancels the line; doLineCommand only sends "X" or "C"
               ' here. A cancel counts as an update and marks the row "Cancel".
               Case Else ' "C" 'cancel line...
                  LastErrorPosition2 = "DeleteLine sage CANCEL 7 '" & DocNo & "' ID:" & transLine.TLEdLineID
                  DeleteLine200.CancelLine()
                  TransactionStaus.Count_Update += 1
                  excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "Cancel")
                  templateStructure.RowExtractCRCWrite(transLine.RowNumber)         'used for overall CRC so user cannot edit document
                  transLine.ignoreThisLine = True      'line is done, nothing left to process for it
            End Select

         Catch ex As Exception
            Dim SetSigError As Boolean = False
            DataErrorText = prefix & "Sage 200 Validation: " & ex.Message
            Return False
         End Try

         Return True
      End If
   End Function

   Public Function DeleteLinePurchase(ByVal TLEdCommand As String, ByVal transLine As transLinesObjEdit, ByVal lastCode As String, ByVal prefix As String, ByVal DocNo As String, ByVal TransactionStaus As zSage200TransactionStatus, ByVal transType As editTransStructures.transTypeEnum,
                                ByRef DataErrorText As String)

      ' Uses the same lookup and not-found handling for purchase order lines, but acts on five
      ' commands instead of one or two.
      Dim DeleteThisLine As New Sage.Accounting.POP.POPOrderReturnLines()
      DeleteThisLine.Query.Filters.Add(New Sage.ObjectStore.Filter("POPOrderReturnLine", transLine.TLEdLineID))
      DeleteThisLine.Find()
      LastErrorPosition2 = "DeleteLinePurchase sage  2 '" & DocNo & "' ID:" & transLine.TLEdLineID
      Dim DeleteLine200 As Sage.Accounting.POP.POPOrderReturnLine
      Try
         DeleteLine200 = DeleteThisLine.First

      Catch ex As Exception
         DataErrorText = "Cannot find Transaction '" & DocNo & "' ID:" & transLine.TLEdLineID
         Return False
      End Try
      LastErrorPosition2 = "DeleteLinePurchase sage  3 '" & DocNo & "' ID:" & transLine.TLEdLineID
      If IsNothing(DeleteLine200) Then
         DataErrorText = "Cannot find Transaction '" & DocNo & "' ID:" & transLine.TLEdLineID
         Return False
      Else
         Try
            LastErrorPosition2 = "DeleteLinePurchase sage  5 '" & DocNo & "' ID:" & transLine.TLEdLineID
            Select Case TLEdCommand
               Case "X" 'delete Item
                  ' Delete is called with no deletable check first; any exception from Sage is
                  ' turned into DataErrorText by the Catch below.
                  DeleteLine200.Delete()
                  TransactionStaus.Count_Delete += 1
                  LastErrorPosition2 = "DeleteLinePurchase sage  6 '" & DocNo & "' ID:" & transLine.TLEdLineID
                  excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "DELETED")
                  templateStructure.RowExtractCRCWrite(transLine.RowNumber)         'used for overall CRC so user cannot edit document
                  transLine.ignoreThisLine = True      'line is done, nothing left to process for it
               Case "C" 'cancel line...
                  LastErrorPosition2 = "DeleteLinePurchase sage CANCEL 7 '" & DocNo & "' ID:" & transLine.TLEdLineID
                  ' "C", "L", "R" and "B" all cancel, with different flag pairs: "C" passes
                  ' (False, False), "L" (True, False), and "R" and "B" both (False, True). Each
                  ' counts as an update, writes "Cancel" and marks the line ignored.
                  DeleteLine200.CancelLine(False, False)
                  TransactionStaus.Count_Update += 1
                  excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "Cancel")
                  templateStructure.RowExtractCRCWrite(transLine.RowNumber)         'used for overall CRC so user cannot edit document
                  transLine.ignoreThisLine = True      'line is done, nothing left to process for it
               Case "L" 'Cancel CopyLine...
                  LastErrorPosition2 = "DeleteLinePurchase sage CANCEL 7 '" & DocNo & "' ID:" & transLine.TLEdLineID
                  DeleteLine200.CancelLine(True, False)
                  TransactionStaus.Count_Update += 1
                  excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "Cancel")
                  templateStructure.RowExtractCRCWrite(transLine.RowNumber)         'used for overall CRC so user cannot edit document
                  transLine.ignoreThisLine = True      'line is done, nothing left to process for it
               Case "R" 'Cancel Copy the Item...
                  LastErrorPosition2 = "DeleteLinePurchase sage CANCEL 7 '" & DocNo & "' ID:" & transLine.TLEdLineID
                  DeleteLine200.CancelLine(False, True)
                  TransactionStaus.Count_Update += 1
                  excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "Cancel")
                  templateStructure.RowExtractCRCWrite(transLine.RowNumber)         'used for overall CRC so user cannot edit document
                  transLine.ignoreThisLine = True      'line is done, nothing left to process for it
               Case "B" 'Cancel Copy the Item...
                  LastErrorPosition2 = "DeleteLinePurchase sage CANCEL 7 '" & DocNo & "' ID:" & transLine.TLEdLineID
                  ' "B" makes exactly the same call as "R".
                  DeleteLine200.CancelLine(False, True)
                  TransactionStaus.Count_Update += 1
                  excelHelper.ActiveSheetSetCellTextRef(lastRowProcessed, templateStructure.MainColumnPOSTEDNo, "Cancel")
                  templateStructure.RowExtractCRCWrite(transLine.RowNumber)         'used for overall CRC so user cannot edit document
                  transLine.ignoreThisLine = True      'line is done, nothing left to process for it
            End Select

         Catch ex As Exception
            Dim SetSigError As Boolean = False
            DataErrorText = prefix & "Sage 200 Validation: " & ex.Message
            Return False
         End Try

         Return True
      End If
   End Function

End Class
