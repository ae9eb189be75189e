''' <summary>
''' Runs pick-list lookups for worksheet cells. DoLookupOnTags resolves a tag name to its definition
''' and, for lookup or string-pair conversions, shows a list through DisplayList. The chosen value
''' is queued for writing through updateCellsAfterLookup. DoLookupOnHeader maps header-cell
''' addresses held in sheet settings to fixed tag names and delegates to DoLookupOnTags. Lookup
''' lists are built-in sample data chosen by field name, used only when the accounts app ID override
''' is "DB". Both methods end by parsing a pipe-separated row|col|value string into queued writes or
''' a focus request.
''' </summary>
Public Class zLookup
    Inherits zLookupCommonCode

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' The result becomes True only in the final block, when TextToDisplay is non-empty; values
    ''' picked through DisplayList are queued directly and do not change the returned value.
    ''' </summary>
    Public Function DoLookupOnTags(row As Long, col As Long, TagCellTxt As String) As Boolean
        ' called from zSheetsAndCols.checkCellforLookup
        ' returns True if there is a lookup

        Dim lookupTitle As String
        Dim tblName As String
        Dim retValue As Boolean
        Dim TextToDisplay As String
        Dim CellTxt As String
        Dim CompID As Object
        Dim zTag As zTag
        Dim lookupList As String
        Dim found As Boolean

        retValue = False
        TextToDisplay = ""

        ' Marker characters are stripped before the name lookup, so "^THAccountCode!" becomes
        ' "THAccountCode"; if no tag has that name, nothing happens and False is returned.
        lookupTitle = TagCellTxt.Replace("^", "")
        lookupTitle = lookupTitle.Replace("!", "")
        zTag = templateStructure.tagDefinitions.GetTagByName(lookupTitle, False)
        If Not IsNothing(zTag) Then
            lookupList = zTag.ConversionList


            CellTxt = excelHelper.ActiveSheetGetCellTextByRef(row, col)
            CellTxt = Trim(CellTxt)
            ' A formula cell is never offered a lookup, so a picked value cannot overwrite the
            ' formula.
            If Left(CellTxt, 1) = "=" Then
                'cell holds a formula, skip
                Exit Function
            End If
            If Not lookupList = "" Then
                ' The added comma terminates the last field for ExtractCode; for the Lookup type
                ' the list starts with a tag code and then a field name.
                lookupList = lookupList + ","
                ' Only the "DB" override performs any lookup; "50" and every other ID leave the
                ' cell alone and return False.
                CompID = settings.overideAccountsAppID()
                Select Case CompID
                    Case "DB" 'test VBA version
                        Select Case zTag.ConID
                            Case zTag.conversionType.Lookup
                                Dim tagCode As String
                                Dim conFieldName As String
                                Dim LookupText As String

                                ' ExtractCode with True consumes each field it returns, e.g.
                                ' "X,Account," yields "X", then "Account", and leaves the list
                                ' empty.
                                tagCode = Tools.Text.ExtractCode(lookupList, True, ",")
                                conFieldName = Tools.Text.ExtractCode(lookupList, True, ",")
                                LookupText = ""
                                Select Case conFieldName
                                    Case "Account"
                                        ' Each sample list begins with a title entry followed by
                                        ' code, description pairs; a field name with no case
                                        ' leaves LookupText empty and no list is shown.
                                        LookupText = ("Account Title,ABAP01,A B Applications,BLIT01,Blit test,EXAM01,Example1,BRIT01,British cable co")
                                    Case "Stock"
                                        LookupText = "Window Title,SOCK1,Sockes,SOCBLK,Black Sock,Screw,Screws,BOM,BOM Item"
                                    Case "Department"
                                        LookupText = "Window Title,AAA,Main,ADM,Admin,MAN,Maint"
                                    Case "VATCode"
                                        LookupText = "Window Title,T1,Notmal,T2,Exempt"
                                    Case "Job"
                                        LookupText = "Window Title,Exp1,Example Job1,Exp2,Example Job2,Exp3,Example Job3,Exp4,Example Job4,Exp5,Example Job5"
                                    Case "GLBank"
                                        LookupText = "Window Title,2010,Current Account,2020,Cash,2030,Reserve Account,2040,PayPal,2050,SagePay"
                                    Case "GLSales"
                                        LookupText = "Window Title,5010,Sales Main,5020,Sales lamps,5030,Sales jobs"
                                    Case "Company"
                                        LookupText = "Window Title,COMP1,My test company,COMP2,Demo Company"
                                    Case "Location"
                                        LookupText = "Window Title,AAA,Main Wahrehouse,RET,Returns,VAN,VAN"
                                    Case Else
                                End Select
                                If Not LookupText = "" Then
                                    Dim LookupResult As String
                                    ' The trimmed cell text is passed as the current value; an
                                    ' empty result means nothing was chosen and the cell is left
                                    ' as it is.
                                    LookupResult = DisplayList(LookupText + ", ", CellTxt, True, False)
                                    If Not LookupResult = "" Then
                                        ' Writes are queued on updateCellsAfterLookup rather than
                                        ' applied to the sheet here.
                                        updateCellsAfterLookup.AddCellToWriteTo(row, col, LookupResult)
                                    End If
                                End If


                                ' TextToDisplay is expected as "row|col|value", where the value
                                ' may be "code, description"; "5|3|SOCK1, Sockes" gives row 5,
                                ' column 3 and value "SOCK1".
                                If Not TextToDisplay = "" Then
                                    Dim Splitvalue As String
                                    Dim zBankRecRow As Long
                                    Dim zBankRecCol As Long
                                    Dim zBankRecValue As String

                                    ' The trailing "|" terminates the last field so the third
                                    ' ExtractCode call returns it.
                                    Splitvalue = TextToDisplay + "|"
                                    zBankRecRow = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
                                    zBankRecCol = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
                                    zBankRecValue = Tools.Text.ExtractCode(Splitvalue, True, "|")
                                    ' ExtractCode with False takes the first comma field without
                                    ' consuming it, so only the code is kept and trimmed.
                                    zBankRecValue = Trim(Tools.Text.ExtractCode(zBankRecValue, False, ","))
                                    Select Case conFieldName
                                        Case "Account"
                                            'Set lookup line for company and phone number 
                                            Dim CompLine As String
                                            Dim PhoneLine As String
                                            Dim PhoneBookLine As Double

                                            CompLine = "Company " & Format(Now, "HH.mm")
                                            PhoneLine = "Phone " & Format(Now, "HH.mm")
                                            PhoneBookLine = 35 * ConvertStringToDouble(Format(Now, "ss"))
                                            Dim BOMReturn As String
                                            BOMReturn = ""
                                            If Not BOMReturn = "" Then
                                                TextToDisplay = zBankRecRow & "|" & zBankRecCol & "|" & zBankRecValue & BOMReturn
                                            End If
                                        Case "Stock"
                                            ' The string is rebuilt as a single triple holding
                                            ' just the code, dropping any description.
                                            TextToDisplay = zBankRecRow & "|" & zBankRecCol & "|" & zBankRecValue
                                            Dim StockLine As String
                                            Dim DescLine As String
                                            Dim StockTime As Double
                                            Dim StockTimeTop As Double
                                            Dim StockTimeBottom As Double

                                            StockLine = zBankRecValue
                                            DescLine = "Description " & StockLine
                                            StockTime = CDbl(Format(Now, "HH.mm"))
                                            StockTimeTop = CDbl(Format(Now, "ss"))
                                            StockTimeBottom = StockTimeTop - 1
                                            StockTimeTop = CDbl(Format(Now, "ss"))
                                            StockTimeTop = StockTimeTop + 3
                                            ' For a "BOM" code, and when setting A71 is on, rows
                                            ' are inserted below the cell and one triple per new
                                            ' row is appended.
                                            If StockLine = "BOM" Then
                                                If sheetSettings.GetSettingByRangeNoConversion("A71") Then
                                                    Dim rowCount As Integer
                                                    Dim FirstNewRow As Long

                                                    rowCount = 3
                                                    FirstNewRow = row + 1
                                                    ' With row 10 the range is "11:14", four rows,
                                                    ' matching the loop's four passes from 11 to 14.
                                                    excelHelper.ActiveSheetInsertRangeRowOrColumn(FirstNewRow & ":" & FirstNewRow + (rowCount), "Row")
                                                    Dim HideComp As String
                                                    HideComp = ""
                                                    If sheetSettings.GetSettingByRangeNoConversion("A95") Then HideComp = "  "
                                                    Dim i As Long
                                                    For i = FirstNewRow To FirstNewRow + rowCount
                                                        ' Subtraction binds tighter than &, so row - i is
                                                        ' computed first; for row 10 and i 11 the value is
                                                        ' "BOM BOM-1".
                                                        TextToDisplay = TextToDisplay & "|" & i & "|" & zBankRecCol & "|" & zBankRecValue & " BOM" & row - i
                                                    Next i
                                                    ' After the loop i is one past the last new row (15
                                                    ' in the example), so A72 adds one further row after
                                                    ' the block.
                                                    If sheetSettings.GetSettingByRangeNoConversion("A72") Then excelHelper.ActiveSheetInsertRangeRowOrColumn(i & ":" & i, "Row")

                                                End If
                                            End If
                                        Case Else
                                    End Select
                                End If

                            ' The tag's own conversion list, already comma-terminated above, is
                            ' shown as the pick list.
                            Case zTag.conversionType.StringPairList
                                Dim PairResult As String
                                PairResult = DisplayList(lookupList + ", ", CellTxt, True, False)
                                If Not PairResult = "" Then
                                    updateCellsAfterLookup.AddCellToWriteTo(row, col, PairResult)
                                End If
                            Case Else
                        End Select
                    Case "50"
                    Case Else
                End Select

            End If


        End If

        ' Triples are consumed until an empty value; any triple with a row or column of zero or
        ' less is skipped, and "SETFOCUS" requests focus on that cell instead of writing, e.g.
        ' "5|3|SOCK1|6|3|SETFOCUS" writes SOCK1 to (5,3) and focuses (6,3).
        If Not TextToDisplay = "" Then
            Dim Splitvalue As String
            Dim zBankRecValue As String

            retValue = True
            Splitvalue = TextToDisplay
            ' row and col are ByVal parameters reused for parsing, so the caller's values are not
            ' changed.
            row = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
            col = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
            zBankRecValue = Tools.Text.ExtractCode(Splitvalue, True, "|")
            Do Until zBankRecValue = ""
                If row > 0 And col > 0 Then
                    If zBankRecValue = "SETFOCUS" Then
                        updateCellsAfterLookup.SetFocusAfterUpdate(row, col)
                    Else
                        updateCellsAfterLookup.AddCellToWriteTo(row, col, zBankRecValue)

                    End If
                End If
                row = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
                col = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
                zBankRecValue = Tools.Text.ExtractCode(Splitvalue, True, "|")
            Loop
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Matches the cell's A1 address against header addresses stored in settings A7, A8 and A11,
    ''' and runs the lookup for the tag bound to that setting; A24 is checked but triggers nothing.
    ''' </summary>
    Public Function DoLookupOnHeader(row As Long, col As Long, TagCellTxt As String) As Boolean
        ' check the lookup and conversion and create the list of included characters
        ' called from zSheetsAndCols.checkCellforLookup
        ' returns True if there is a lookup

        Dim lookupTitle As String 'what is the lookup list
        Dim lookupList As String 'what is in the lookup List
        Dim tblName As String 'what is the zLookupTbl
        Dim retValue As Boolean
        Dim Splitvalue As String
        Dim TextToDisplay As String
        Dim CellAddress As String

        retValue = False
        TextToDisplay = ""

        ' The column number becomes a letter, so column 2, row 5 gives "B5" for comparison with
        ' the stored addresses.
        CellAddress = excelHelper.FuncGetColumnLetterFromNumber(col) & row
        ' Each endpoint is tested for existence before its value is read, so absent settings are
        ' skipped rather than compared.
        If sheetSettings.GetSettingDoesEndpointExistByRange("A7") Then
            If CellAddress = sheetSettings.GetSettingByRangeNoConversion("A7") Then retValue = DoLookupOnTags(row, col, "THTransactionType")
        End If
        If sheetSettings.GetSettingDoesEndpointExistByRange("A8") Then
            If CellAddress = sheetSettings.GetSettingByRangeNoConversion("A8") Then
                ' If several settings name the same cell, the last matching check wins, since each
                ' one assigns retValue.
                retValue = DoLookupOnTags(row, col, "THAccountCode")
            End If
        End If
        If sheetSettings.GetSettingDoesEndpointExistByRange("A11") Then
            If CellAddress = sheetSettings.GetSettingByRangeNoConversion("A11") Then
                retValue = DoLookupOnTags(row, col, "TLJobCode")
            End If
        End If
        ' A match on A24 takes no action and leaves the result as it was.
        If sheetSettings.GetSettingDoesEndpointExistByRange("A24") Then
            If CellAddress = sheetSettings.GetSettingByRangeNoConversion("A24") Then
            End If
        End If


        ' Uses the same row|col|value parsing as the end of DoLookupOnTags, and runs only when
        ' TextToDisplay is non-empty.
        If Not TextToDisplay = "" Then
            retValue = True
            Splitvalue = TextToDisplay
            row = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
            col = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
            TextToDisplay = Tools.Text.ExtractCode(Splitvalue, True, "|")
            Do Until TextToDisplay = ""
                If row > 0 And col > 0 Then
                    If TextToDisplay = "SETFOCUS" Then
                        updateCellsAfterLookup.SetFocusAfterUpdate(row, col)
                    Else
                        updateCellsAfterLookup.AddCellToWriteTo(row, col, TextToDisplay)

                    End If
                End If
                row = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
                col = ConvertStringToDouble(Tools.Text.ExtractCode(Splitvalue, True, "|"))
                TextToDisplay = Tools.Text.ExtractCode(Splitvalue, True, "|")
            Loop
        End If

        Return retValue
    End Function

End Class
