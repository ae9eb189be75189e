Imports System.Math
''' <summary>
''' The SageLine200Lookup object holds methods for obtaining the lookups for the
''' AccountsPostObject
''' Each method returns a boolean whether the value has been looked up correctly
''' </summary>
Partial Public Class SageLine200Lookup
    Inherits zLookupCommonCode

    ''' <summary>
    ''' Exact match on the tag name; any name not listed returns False, so the row-3 lookup is
    ''' skipped.
    ''' </summary>
    Public Function relatedLookupIsValidTagRow3(ByVal TagCellTxt As String) As Boolean
        ''' <summary>
        ''' relatedLookupIsValid. Takes tag text (or tag Name text), 
        ''' extracts tag name, checks if there is a related lookup or not
        ''' and returns false if there is not a related lookup
        ''' </summary>
        ''' <param name="TagCellTxt"></param>
        Select Case TagCellTxt

            Case "StSellPrice1", _
                    "StSellPrice2", _
                    "StSellPrice3", _
                    "StSellPrice4", _
                    "StSellPrice5", _
                    "StSellPrice6", _
                    "StSellPrice7", _
                    "StSellPrice8", _
                      "StSellPrice9", _
                    "StStdSellPrice", _
                    "StSellPrice10"
                Return True

            Case "StSellPrice11", _
                    "StSellPrice12", _
                    "StSellPrice13", _
                    "StSellPrice14", _
                    "StSellPrice15", _
                  "StSellPrice16", _
                  "StSellPrice17", _
                  "StSellPrice18", _
                  "StSellPrice19", _
                  "StSellPrice20"
                Return True


            Case Else
                Return False

        End Select

    End Function

    ''' <summary>
    ''' Returns True only when a value was queued for writing to the cell at row and col.
    ''' </summary>
    Public Function relatedLookupDoLookupOnTagRow3(ByVal row As Long, ByVal col As Long, ByVal TagNameCellTxt As String, Optional ByVal ReturnComma As Boolean = False, Optional ByVal doingHeadering As Boolean = False) As Boolean
        '''**********
        '''This function does not return the lookup value but inserts it in the spreadsheet and then
        ''' returns TRUE if it has made the insertion, FALSE if it has not made the insertion.
        '''**********
        Dim lookUpVal As String = ""
        Dim e As Boolean = False    'lookup expects a boolean for partial search option; coded=false
        Dim MultiCompanyCode As String = Globals.templateStructControl.GetMultiCompanyCode(row)
        Dim TagName As String
        Globals.LastErrorPosition2 = "relatedLookupDoLookupOnTagRow3 stage 1"
        ' Set to False first, so leaving through Exit Function or finding no match reports nothing
        ' written.
        relatedLookupDoLookupOnTagRow3 = False
        Dim temptagNameOption As zTagNameOption = New zTagNameOption()
        TagName = temptagNameOption.getTagName(TagNameCellTxt, 0)
        Dim CurTag As zTag = Globals.templateStructure.tagDefinitions.GetTagByName(TagName, False)
        Dim relatedLookupHint As String = CurTag.relatedLookup

        Globals.LastErrorPosition2 = "relatedLookupDoLookupOnTagRow3 stage 10"
        Dim CellTxt As String = Globals.excelHelper.ActiveSheetGetCellTextByRef(row, col)
        ' Cell text shows a formula's result, so the formula is read separately to skip computed
        ' cells.
        Dim CellFormula As String = Globals.excelHelper.ActiveSheetGetCellFormulaByRef(row, col)
        ''' if the cell holds a formula or is empty ignore
        If Left(CellFormula, 1) = "=" Or CellTxt = "" Then
        ElseIf relatedLookupHint <> "" Then
            'TagName required to determine what piece of code to run
            relatedLookupHint = relatedLookupHint & ","
            Dim nominalValuePrefix As String
            'What type of item are we looking up e.g. NOMINAL from a SAGELINE50 control
            nominalValuePrefix = Globals.Tools.Text.ExtractCode(relatedLookupHint, True, ",")
            'name of control type e.g. SAGELINE50
            Dim valueAs As String = UCase(Globals.Tools.Text.ExtractCode(relatedLookupHint, True, ","))
            ' The type was upper-cased above, so the match ignores case. Any type other than
            ' PRICEBANDS leaves lookUpVal empty and returns False.
            Select Case valueAs
                Case "PRICEBANDS"
                    ' Opens the company for this row's code; if that fails, the method returns
                    ' False without searching.
                    If Globals.templateStructControl.openCompanyAndReg(MultiCompanyCode) Then
                        lookUpVal = Globals.acc.curDB.priceBook.lookup.priceBands.SearchForTyedSoFar(e, CellTxt, "Select " & nominalValuePrefix)
                    Else
                        Exit Function
                    End If
            End Select
            ' An empty result means no match, and the cell is left as typed.
            If lookUpVal <> "" Then
                Globals.updateCellsAfterLookup.AddCellToWriteTo(row, col, lookUpVal)
                relatedLookupDoLookupOnTagRow3 = True
            End If
        End If
    End Function
End Class
