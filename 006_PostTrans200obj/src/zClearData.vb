''' <summary>
''' Clears the data area of the active sheet and refills it from a template row. ClearData picks the
''' end row and passes it to ClearAndCopy, which asks for confirmation unless Silent is set. For
''' transaction templates, ClearAndCopy clears the header mappings and/or rebuilds the line columns
''' from the row that LoadDeleteRow reads into DeleteRowContents and DeleteRowContentsTopCol.
''' LoadDeleteRow must run before the column loop reads those two fields. For other templates,
''' ClearStaticData blanks the tagged columns and the filter line is rewritten.
''' </summary>
Public Class zClearData
    Public Enum clearDataOtion
        All
        HeaderOnly
        LinesOnly

    End Enum

    ''' <summary>
    ''' Formula array of the delete row, indexed (1, column) from 1, so array column numbers match
    ''' sheet column numbers.
    ''' </summary>
    Private DeleteRowContents(,) As Object
    Private DeleteRowContentsTopCol As Long = 0

    Public Sub ClearData(Silent As Boolean, ClearOptions As clearDataOtion, Optional OverideNumberOfRows As Long = 0,
                         Optional copydownFormulaOnly As Boolean = False, Optional SkipColumnNo As Long = -1)

        ' Passing 0 means the end row is read from the sheet. The next line sets a floor, so a
        ' last row of 250 still clears down to row 10000.
        If OverideNumberOfRows = 0 Then OverideNumberOfRows = excelHelper.ActiveSheetGetLastRow()
        If OverideNumberOfRows < 10000 Then OverideNumberOfRows = 10000

        ClearAndCopy(Silent, ClearOptions, templateStructure.PostTrans_DataStartRow, OverideNumberOfRows, copydownFormulaOnly, SkipColumnNo)
    End Sub

    Sub ClearAndCopy(Silent As Boolean, ClearOptions As clearDataOtion, StartRow As Long, EndRow As Long,
    Optional copydownFormulaOnly As Boolean = False, Optional SkipColumnNo As Long = -1)
        If Not Silent Then If MsgBox("Are you sure you want to clear the data in the sheet?", vbYesNo + vbInformation, ApplicationName) = vbNo Then Exit Sub
        ' Makes sure the row numbers are set before PostTrans_DataStartRow is used as the default
        ' start row below.
        If templateStructure.PostTrans_DataStartRow = 0 Then templateStructure.SetPostTransRowNumbers(templateStructControl.IsTransactionTemplate)
        If StartRow = 0 Then StartRow = templateStructure.PostTrans_DataStartRow
        ' A range that would be empty, such as start row 12 with end row 5, does nothing.
        If StartRow > EndRow Then Exit Sub

        If templateStructControl.IsTransactionTemplate Then
            templateStructControl.ReadTransHeaderStructureIncTagLine()
            ' All takes both this branch and the lines branch below. For non-transaction templates
            ' the option is never consulted.
            If ClearOptions = clearDataOtion.All Or ClearOptions = clearDataOtion.HeaderOnly Then
                transHeaderMappings.ClearData()
            End If

            If ClearOptions = clearDataOtion.All Or ClearOptions = clearDataOtion.LinesOnly Then
                'Delete Line Items - copy row 2 (where all the formulae are located)
                Dim copyCol2DelRow As Long = templateStructure.PostTrans_DeleteRow
                LoadDeleteRow(copyCol2DelRow)
                Dim col As Long = 0

                ' Each cell of the delete row decides its column. A formula is copied down from
                ' that row, "X" or "x" clears the column, any other text is written into every
                ' row, and an empty cell leaves the column untouched. With copydownFormulaOnly
                ' set, only formula columns change.
                For col = 1 To DeleteRowContentsTopCol
                    ' The default of -1 matches no column, so no column is skipped.
                    If col <> SkipColumnNo Then
                        Dim entry As String = CStr(DeleteRowContents(1, CInt(col)))
                        Dim LetCol As String = excelHelper.FuncGetColumnLetterFromNumber(col)
                        If entry <> "" Then
                            If Left(entry, 1) = "=" Then
                                'Formulae
                                excelHelper.ActiveSheetCopyFormulaDownColoumn(copyCol2DelRow, col, LetCol, StartRow, EndRow)
                            Else
                                If Not copydownFormulaOnly Then

                                    If UCase(entry) = "X" Then
                                        ' delete cell contents
                                        excelHelper.ActiveSheetClearCellsContentsRef(StartRow, col, EndRow, col)
                                    Else
                                        'copy down
                                        excelHelper.ActiveSheetSetCellTextRange(LetCol & StartRow & ":" & LetCol & EndRow, entry)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Else
            If Not copydownFormulaOnly Then
                ClearStaticData(SkipColumnNo)
                'Restore Row 5 text into row 6 and filter down, if any text exists in 1stcell
                templateStructure.filterDefinitions.WriteFilterLine(False)
            End If

        End If


    End Sub

    Sub LoadDeleteRow(Row As Long)
        'Read the formulas and formats at this row to re-use
        setLastPos("", "LoadDeleteRow : Load contents")
        If excelHelper.ActiveWindow Is Nothing Then Exit Sub
        Dim wks As Excel.Worksheet = (CType(excelHelper.ActiveWindow, Excel.Window).ActiveSheet)
        If wks Is Nothing Then Exit Sub

        'NOTE: DO NOT take the sheetCells as a GLOBAL variable
        Dim sheetCells As Excel.Range = wks.Range("A" & Row & ":" & excelHelper.FuncGetColumnLetterFromNumber(templateStructure.LastTagColum + 26) & Row)
        setLastPos("", "LoadDeleteRow : sheetCells.Value")
        DeleteRowContents = sheetCells.Formula
        Runtime.InteropServices.Marshal.ReleaseComObject(wks)
        DeleteRowContentsTopCol = DeleteRowContents.GetUpperBound(1)
    End Sub

    Sub ClearStaticData(Optional SkipColumnNo As Long = -1)
        'Clear the tagged columns
        Dim lastRow As Long = excelHelper.ActiveSheetGetLastRow()
        ' Nothing is cleared when the sheet ends above the data start row.
        If lastRow < templateStructure.PostTrans_DataStartRow Then Exit Sub

        For Each fldCol As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim fld As zTag = fldCol.Value
            If SkipColumnNo <> fld.ExcelColumnNo Then
                ' Tags with a column number of 0 or less have no sheet column, so they are
                ' skipped.
                If fld.ExcelColumnNo > 0 Then

                    excelHelper.ActiveSheetClearCellsContentsRef(templateStructure.PostTrans_DataStartRow, fld.ExcelColumnNo, lastRow, fld.ExcelColumnNo)
                End If
            End If
            fld = Nothing
        Next

    End Sub
End Class
