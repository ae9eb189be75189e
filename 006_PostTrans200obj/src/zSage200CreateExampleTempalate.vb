''' <summary>
''' Builds a new example Excel template sheet for a given tag code. It resolves the template type
''' and records the tag in the A1 settings, then reads that tag's XML list and inserts the
''' recommended, non-hidden tags. Next it lays out either a transaction sheet (header fields, tips
''' and row groups chosen by tag code) or a static sheet. Finally it reloads the structure, applies
''' column widths, selects a starting cell and shows a tips dialog. createAfield writes one
''' label/value pair and advances a ByRef row counter, so consecutive calls stack fields down a
''' column.
''' </summary>
Public Class zSage200CreateExampleTempalate
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Used by createAfield to pick a number format: tNone, tCurrency/tDouble, tInteger and tDate
    ''' have their own formats, and every other member is formatted as text ("@").
    ''' </summary>
    Enum dataType
        tNone
        tHeading
        tDate
        tDouble
        tYesNo10
        tInteger
        tText
        tCurrency
        tMemo
        tYesNoTF
        tDateBlank
    End Enum
    Public Sub MakeNewSheet(ByVal ALCellTag As String)

        ' Stays 1 unless the template is a transactional one; it later picks the layout (greater
        ' than 5 means transaction) and the training video (less than 20 means static).
        Dim TagRow As Long = 1
        ' Starts at 1 and gains one per inserted tag, so it marks the last column to autofit; for
        ' example, three qualifying tags give 4.
        Dim CountOfTagsInRow As Long = 1

        Dim cellSelect As String = ""
        Dim strCodeString As String = ""


        templateStructControl.testForSettingsSheetAndLoadifNeedBe()
        ' Only when the template type is found are the row numbers set and the tag written to A1
        ' and the saved settings.
        If templateStructure.GetTypeOfTemplateAndLoadTagsFromDB(ALCellTag) Then
            If templateStructControl.IsTransactionTemplate Then
                templateStructure.SetPostTransRowNumbers(True)
                TagRow = templateStructure.PostTrans_TagRow
            Else
                templateStructure.SetPostTransRowNumbers(False)
            End If
            a1SheetSettings.SetA1Tag(ALCellTag)
            a1SheetSettings.Save("", "")
            ' A1 holds the tag only until it is cleared just before the tags are inserted further
            ' down.
            excelHelper.ActiveSheetSetCellTextRef(1, 1, ALCellTag)
        End If
        Try

            ' Any failure from here to the end of the Try, such as a missing file or a missing
            ' child node, is absorbed by the empty Catch; the rest of this block is skipped and
            ' the sheet layout still continues.
            Dim fileName As String = settings.LocalTagsDirectory & "\" & ALCellTag & ".xml"

            Dim nodeGroup As String = "zzzExportTags"

            Dim Value As Long = 0
            Dim Text As String = ""

            Dim xmlDoc As New Xml.XmlDocument
            ' With no resolver, external resources referenced by the file are not fetched while
            ' loading.
            xmlDoc.XmlResolver = Nothing
            'read the document
            xmlDoc.Load(fileName)
            ' Match elements for the MatchingElement node.
            Dim MatchingElements As Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & nodeGroup)
            Dim listAMTagString As String = ""
            Dim listAsimpleNumbers As String = ""
            Dim txtOut As String = ""
            For Each Element As Xml.XmlNode In MatchingElements

                ' Val turns non-numeric text into 0, so a blank Recommended excludes the tag and a
                ' blank Hide counts as not hidden.
                Dim AMtag As Long = Val(Element.SelectSingleNode("TagID").InnerText)
                Dim Hide As Long = Val(Element.SelectSingleNode("Hide").InnerText)
                Dim Recommended As Long = Val(Element.SelectSingleNode("Recommended").InnerText)


                ' Builds a comma-terminated ID list, the same form createAfield passes; for
                ' example, tags 12 and 45 give "12,45,".
                If Recommended <> 0 And Hide = 0 Then
                    CountOfTagsInRow += 1
                    strCodeString = strCodeString & AMtag & ","
                End If
            Next


            excelHelper.ActiveSheetSelectCellRef(templateStructure.PostTrans_DataStartRow, 1)

            templateStructControl.ChgSheetDesignContentsHasChanged()
            templateStructControl.LoadStructure(zStructureControl.loadTypes.loadStructureIfNeeedBe)
            ' Event inhibition is set again after each structure call and after the tag insertion,
            ' before more cells are written.
            SetInhibitEvent(True)

            excelHelper.ActiveSheetSetCellTextRef(1, 1, "")

            templateStructure.tagDefinitions.DesignWindowInsertTagsSelected("Create new sheet", strCodeString, False, False)
            SetInhibitEvent(True)
            ' A static sheet's first tag lands in A1 with its own comment: A1's comment holds the template type and settings again.
            a1SheetSettings.Save("", "")
            excelHelper.ActiveSheetColsAutoFit(1, CountOfTagsInRow)
            excelHelper.ActiveSheetColsAutoFit(1, CountOfTagsInRow)
            excelHelper.ActiveSheetSelectCellRef(1, CountOfTagsInRow)
        Catch ex As Exception

        End Try
        SetInhibitEvent(True)


        Dim showWidths As String = ""
        ' The tag row is the only test for the layout; a static template keeps TagRow at 1 and
        ' goes to the Else branch.
        If TagRow > 5 Then
            'transaction sheet 

            Dim exeCmd As String = ""
            excelHelper.ActiveSheetRowsMakeColour(1, templateStructure.PostTrans_TagRow)
            ' UCase makes the tag code match regardless of case.
            Select Case UCase(ALCellTag)
                Case "SAGE200TRANSADJ" 'Adjustments Type 
                    Dim dataRow As Integer = 3
                    Dim c1Letter As String = "B"
                    Dim c2Letter As String = "C"

                    ' Each createAfield call uses the current dataRow and then increments it, so
                    ' these two fields land in rows 3 and 4 of columns B and C.
                    createAfield("Adjustment Type:", c1Letter, c2Letter, dataRow, 25, "Tip:Press SPACE and TAB to search for code")
                    createAfield("Ref:", c1Letter, c2Letter, dataRow, 14, "")
                    excelHelper.ActiveSheetSetCellTextRef(34, 2, "Tip:Enter start of code and TAB to search for Product code, or SPACE + Words to search for any word in product description")

                    cellSelect = "C3"
                    ' Pairs of column letter and width, in the order letter, width, which are
                    ' applied after the structure reload.
                    showWidths = "B,15,C,30"
                    exeCmd = "Adjustment"

                Case "SAGE200TRANSNOM" 'Nominal  Type
                    Dim dataRow As Integer = 3
                    Dim c1Letter As String = "B"
                    Dim c2Letter As String = "C"

                    ' Type and Date fill B3:C4; the counter is then reset so that Credit and Debit
                    ' fill D3:E4. They sum columns D and E from the data start row down to row
                    ' 1500.
                    createAfield("Type:", c1Letter, c2Letter, dataRow, 17, "NOM,Nominal Journal")
                    createAfield("Date:", c1Letter, c2Letter, dataRow, 16, "=today()", , , , dataType.tDate)
                    dataRow = 3
                    c1Letter = "D"
                    c2Letter = "E"
                    createAfield("Credit:", c1Letter, c2Letter, dataRow, 0, "=Sum(D" & templateStructure.PostTrans_DataStartRow & ":D1500)", zExcel.justificationType.xlRight, , 40)
                    createAfield("Debit:", c1Letter, c2Letter, dataRow, 0, "=Sum(E" & templateStructure.PostTrans_DataStartRow & ":E1500)", zExcel.justificationType.xlRight, , 40)

                    excelHelper.ActiveSheetSetCellTextRef(34, 2, "Tip:Enter start of code and TAB to search for nominal code, or SPACE + Words to search for any word in nominal description")

                    cellSelect = "B4"
                    showWidths = "B,20,C,40,D,10,E,10"
                    exeCmd = "Journal"


                Case "SAGE200TRANS"  'Transaction Import template  
                    ' The counter resets for each column pair: the B/C fields occupy rows 2–6 and
                    ' the E/F delivery fields rows 2–7.
                    Dim dataRow As Integer = 2
                    Dim c1Letter As String = "B"
                    Dim c2Letter As String = "C"
                    createAfield("Trans. Type:", c1Letter, c2Letter, dataRow, 3, "Tip:Press SPACE and TAB to search for code", zExcel.justificationType.xlLeft, True)

                    createAfield("Date:", c1Letter, c2Letter, dataRow, 79, "=today()", , , , dataType.tDate)

                    createAfield("Account:", c1Letter, c2Letter, dataRow, 4, "Tip:Start of code and TAB to search for code", zExcel.justificationType.xlLeft, True)
                    createAfield("Cust Ref:", c1Letter, c2Letter, dataRow, 14)

                    createAfield("Location:", c1Letter, c2Letter, dataRow, 116)


                    dataRow = 2
                    c1Letter = "e"
                    c2Letter = "f"
                    createAfield("Contact:", c1Letter, c2Letter, dataRow, 57)
                    createAfield("Del Add1:", c1Letter, c2Letter, dataRow, 58)
                    createAfield("Del Add2:", c1Letter, c2Letter, dataRow, 59)
                    createAfield("Del City:", c1Letter, c2Letter, dataRow, 60)
                    createAfield("Del County:", c1Letter, c2Letter, dataRow, 61)
                    createAfield("Del PostCode:", c1Letter, c2Letter, dataRow, 62)

                    dataRow = 2
                    c1Letter = "H"
                    c2Letter = "I"
                    ' The H/I fields fill rows 2–5, leaving dataRow at 6; the increment below
                    ' moves it to 7. That puts Total Sale in I7 and Total VAT in I8, so Gross in
                    ' I9 can reference them as =I7+I8.
                    createAfield("Bal:", c1Letter, c2Letter, dataRow, 2003, "", zExcel.justificationType.xlRight, , 19)
                    createAfield(">30 days", c1Letter, c2Letter, dataRow, 2127, "", zExcel.justificationType.xlRight, True, 19)
                    createAfield("Credit:", c1Letter, c2Letter, dataRow, 2041, "", zExcel.justificationType.xlRight, , 19)
                    createAfield("Avalable:", c1Letter, c2Letter, dataRow, 2126, "", zExcel.justificationType.xlRight, , 19)
                    dataRow += 1
                    createAfield("Total Sale:", c1Letter, c2Letter, dataRow, 0, "=Sum(G" & templateStructure.PostTrans_DataStartRow & ":G1500)", zExcel.justificationType.xlRight, , 40)
                    createAfield("Total VAT:", c1Letter, c2Letter, dataRow, 0, "=Sum(j" & templateStructure.PostTrans_DataStartRow & ":j1500)", zExcel.justificationType.xlRight, , 40)
                    createAfield("Gross:", c1Letter, c2Letter, dataRow, 0, "=I7+I8", zExcel.justificationType.xlRight, True, 40)


                    dataRow = 7
                    c1Letter = "j"
                    c2Letter = "k"
                    ' Total Cost goes in K7 and Profit in K8. After Profit the counter is 9, so
                    ' the number format applies to K9, where Margin% is written next.
                    createAfield("Total Cost:", c1Letter, c2Letter, dataRow, 0, "=Sum(h" & templateStructure.PostTrans_DataStartRow & ":h1500)", zExcel.justificationType.xlRight, , 40)
                    createAfield("Profit:", c1Letter, c2Letter, dataRow, 0, "=i7-k7", zExcel.justificationType.xlRight, , 40)
                    excelHelper.ActiveSheetSetCellNumberFormat(dataRow, excelHelper.FuncGetColNoFromLetter(c2Letter), "#,##0.00")
                    ' Margin is guarded against zero or negative sales; for example, I7 = 200 and
                    ' K7 = 150 give 25, and I7 = 0 gives 0.
                    createAfield("Margin%:", c1Letter, c2Letter, dataRow, 0, "=if(i7>0,((i7-k7)/i7)*100,0)", zExcel.justificationType.xlRight, , 40)

                    excelHelper.ActiveSheetSetCellTextRef(34, 2, "Tip:Enter start of code and TAB to search for Product code, or SPACE + Words to search for any word in product description")

                    cellSelect = "C2"

                    showWidths = "C,30"

                    exeCmd = "Header"


                Case Else

                    ' An unrecognised tag gets no header fields, no column widths and no cell
                    ' selection, but it still receives the common tips and grouping below.
                    exeCmd = "xxx"

            End Select
            excelHelper.ActiveSheetRowBackgroundColour(templateStructure.PostTrans_TagRow, 40)
            excelHelper.ActiveSheetSetCellTextRef(15, 2, "Tip:This area is for the Transaction header values.  These are accessed from the under the 'Header' Tab on the Tags Pane --->")
            excelHelper.ActiveSheetSetCellTextRef(16, 3, "Tip:You should watch the training video, also available using the [Help] button, which explains all...")
            excelHelper.ActiveSheetSetCellTextRef(17, 2, "The data below can be imported from file [setup] >> File Import tab.  ")
            excelHelper.ActiveSheetSetCellTextRef(18, 2, "Tip:The cursor can be made to follow a path by going into [setup], 'Lookup' tab and recording the cell movement.")

            excelHelper.ActiveSheetSetCellTextRef(20, 2, "Tip:Tags beginning with 'TH' can put in this header section, for single transactions.  ")
            excelHelper.ActiveSheetSetCellTextRef(21, 3, "Or placed in row 28 to specify in data rows.")


            excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagRow + 2, 2, "Transaction Line data will go here")
            ' These positions are relative to the tag row. For example, with a tag row of 28 the
            ' tips sit in rows 24–25, the "X" row is 26, and line data starts at row 30.
            excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagRow - 4, 2, "Tip:Unwanted rows can be hiddden, or grouped, use help to find the topic on this")

            excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagRow - 3, 2, "So grouping can hide the Tags in row " & templateStructure.PostTrans_TagRow & ".  Putting and 'X' in row " & templateStructure.PostTrans_TagRow - 2 & " will cause the column to be cleared when [Clear] button is pressed.  Any other value is copied down the sheet, including formula.")
            ' For the same tag row of 28, the first group covers rows 10–25 and the second covers
            ' rows 27–28.
            excelHelper.ActiveSheetRowGroup(10, templateStructure.PostTrans_TagRow - 3, True)  '10 hides the tags on row tagRow are not wanted
            excelHelper.ActiveSheetRowGroup(templateStructure.PostTrans_TagRow - 1, templateStructure.PostTrans_TagRow, True)
            excelHelper.ActiveSheetSetRowBorderForHeadings(templateStructure.PostTrans_TagRow + 1, False)
        Else
            'static sheet
            excelHelper.ActiveSheetRowBackgroundColour(1, 40)
            excelHelper.ActiveSheetRowBackgroundColour(2, 40)

            templateStructure.filterDefinitions.WriteFilterLine(False, False)

            excelHelper.ActiveSheetRowGroup(1, 2, True)
            excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_DataStartRow, 2, "Your data starts from this row...")
            excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_DataStartRow + 1, 3, "Tip:Add additional data using the [Tag] button,  Then select tag to the right -->")
            Dim sortTip As String = "Double click on this line to sort Column"


        End If

        ' The tags windows are shown only when no more than one is loaded.
        If Not settings.moreThanOneLoaded Then
            windowManager.showTagsWindows(False)
        End If

        ' The structure is reloaded after all layout changes, and only then are events re-enabled.
        templateStructControl.LoadStructure(zStructureControl.loadTypes.loadAfterCreatingNewTemplateAutomatically)
        windowManager.SetIsPOSTTRANSsheet()
        SetInhibitEvent(False)

        If showWidths <> "" Then
            Dim strWidths As String = ""
            Dim strLetter As String = ""
            Dim strCode As String = ""


            ' A trailing comma is added so the last width is also terminated. Each ExtractCode
            ' call is relied on to take the next item off strCode, so "B,20,C,40," yields B/20 and
            ' then C/40; the loop ends when no letter is left.
            strCode = showWidths & ","

            strLetter = Tools.Text.ExtractCode(strCode, True, ",")

            strWidths = Tools.Text.ExtractCode(strCode, True, ",")
            Do While strLetter <> ""

                excelHelper.ActiveSheetColSetWidth(strLetter, ConvertStringToDouble(strWidths))
                strLetter = Tools.Text.ExtractCode(strCode, True, ",")
                strWidths = Tools.Text.ExtractCode(strCode, True, ",")
            Loop
        End If


        SetInhibitEvent(False)

        ' Only the three recognised transaction kinds set a starting cell.
        If cellSelect <> "" Then

            excelHelper.ActiveSheetSelectCellRange(cellSelect)
        End If

        Dim f As New frmNoTagsInCellA1end()
        With f
            .Label1.Text = "Tip 1 : Use the [Tags] button, on the toolbar, to add tags in row " & TagRow & " to allocate the " & settings.AccountsAppName & " data to excel column."
            .Label2.Text = "Tip 2 : Use the help button, on the toolbar, which will list various web pages giving help, including training videos, relating to the type of data you have selected."
            .Text = "Tips and Training"
            ' The same threshold of 20 separates static from transactional sheets for the training
            ' link.
            If TagRow < 20 Then
                .Button1.Text = "Show training video on importing static data"
                .HelpTag = "TrainingVideo:Static"
            Else
                .Button1.Text = "Show training video on importing transactional data"
                .HelpTag = "TrainingVideo:Trans"
            End If

            .ShowDialog()

        End With
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        f.Dispose()
        f = Nothing

    End Sub
    ''' <summary>
    ''' Writes a bold, right-aligned label in LabelCol, styles the DataCol cell on the same row and
    ''' inserts the given tag ID. A formula and number format are applied only when Formula is
    ''' non-empty. Because row is ByRef, the caller's counter advances by one per field.
    ''' </summary>
    Private Sub createAfield(ByVal Title As String, ByVal LabelCol As String, ByVal DataCol As String, ByRef row As Long, ByVal TagID As Long, Optional ByVal Formula As String = "", Optional ByVal Justify As zExcel.justificationType = zExcel.justificationType.xlLeft, Optional ByVal setToBold As Boolean = False, Optional ByVal OverideColour As Long = 0, Optional ByVal FormatAsType As dataType = dataType.tNone)

        excelHelper.ActiveSheetSetCellTextRange(LabelCol & row, Title)
        excelHelper.ActiveSheetSetCellJustification(LabelCol & row, zExcel.justificationType.xlRight, zExcel.justificationType.xlBottom)
        excelHelper.ActiveSheetCellBold(LabelCol & row, True)
        excelHelper.ActiveSheetCellWhite(DataCol & row, setToBold, OverideColour)
        templateStructure.tagDefinitions.DesignWindowInsertTagsSelected("Create new sheet", TagID & ",", False, False)
        excelHelper.ActiveSheetSetCellJustification(DataCol & row, Justify, zExcel.justificationType.xlBottom)

        If Formula <> "" Then

            SetInhibitEvent(True)
            ' The number format is applied before the formula is written; tNone leaves the cell's
            ' format unchanged.
            Select Case FormatAsType
                Case dataType.tNone
                Case dataType.tCurrency, dataType.tDouble
                    excelHelper.ActiveSheetCellFormatNumber(DataCol & row, "#,##0.00")
                Case dataType.tInteger
                    excelHelper.ActiveSheetCellFormatNumber(DataCol & row, "#,##0")
                Case dataType.tDate
                    excelHelper.ActiveSheetCellFormatNumber(DataCol & row, "dd MMM yyyy")
                Case Else
                    excelHelper.ActiveSheetCellFormatNumber(DataCol & row, "@")
            End Select

            excelHelper.ActiveSheetSetCellTFormulaRange(DataCol & row, Formula)
        End If

        row += 1

    End Sub

End Class
