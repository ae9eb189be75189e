' Fills in the dependent columns of a spreadsheet row after a lookup value is chosen, for
' manufacturing operation rows and bill-of-materials rows. Each routine reads neighbouring cells
' through excelHelper, finds column positions by tag ID through templateStructure, and writes
' results back with writeAssociatedColumn. SomethingMapped is passed by reference into every
' write. Missing operation codes are copied from rows just above. Missing sequence numbers
' continue from the highest earlier value, or start from the company's manufacturing defaults in
' acc.curDB. BOM rows also pull type, unit of measure, description and operation timings from
' stock and operation records.
Partial Public Class SageLine200Lookup
    Inherits zLookupCommonCode


    ''' <summary>
    ''' Fills the operation code (tag 9) and sequence number (tag 10) of an operation row, but only
    ''' when those cells are empty.
    ''' </summary>
    Sub ManOpRegResfillInParent(ByVal dataToDisplay As String, ByVal typedSoFar As String, ByRef SomethingMapped As Boolean, ByVal row As Long, ByVal LookupAssociated As String, ByVal specialisedDataToPassToAssociatedLookup As String)

        Dim tagnoOPCode As Long
        Dim ThisOPCode As String

        tagnoOPCode = templateStructure.tagDefinitions.GetTagByID(9).ExcelColumnNo
        ThisOPCode = excelHelper.ActiveSheetGetCellTextByRef(row, tagnoOPCode)
        ' An empty code is copied from the row above, or from two rows above if that is also
        ' empty. The code found here also scopes the sequence search below.
        If ThisOPCode = "" Then
            ThisOPCode = excelHelper.ActiveSheetGetCellTextByRef(row - 1, tagnoOPCode)
            If ThisOPCode = "" Then
                ThisOPCode = excelHelper.ActiveSheetGetCellTextByRef(row - 2, tagnoOPCode)
                writeAssociatedColumn(SomethingMapped, row, 9, ThisOPCode, False)
            Else
                writeAssociatedColumn(SomethingMapped, row, 9, ThisOPCode, False)
            End If
        Else
            'don't overwrite if it's there, 
        End If

        Dim tagnoSequence As Long
        Dim ThisSequence As String

        tagnoSequence = templateStructure.tagDefinitions.GetTagByID(10).ExcelColumnNo
        ThisSequence = excelHelper.ActiveSheetGetCellTextByRef(row, tagnoSequence)
        ' The sequence number is the highest earlier sequence for this operation code plus
        ' operationSeqInterval. For example, a highest value of 20 with an interval of 10 gives
        ' 30. When the search returns 0, operationSeqStart is used instead.
        If ThisSequence = "" Then
            Dim newSeqNo As Long = 0
            'search backwards for highest value
            newSeqNo = getLastHighestOperationSequenceNo(True, row, ThisOPCode, tagnoOPCode, tagnoSequence)
            If newSeqNo = 0 Then
                newSeqNo = acc.curDB.manufacturing.bom.defaults.operationSeqStart
            Else
                newSeqNo = newSeqNo + acc.curDB.manufacturing.bom.defaults.operationSeqInterval
            End If
            writeAssociatedColumn(SomethingMapped, row, 10, newSeqNo, False)
        Else
            'don't overwrite if it's there, 
        End If

    End Sub


    ''' <summary>
    ''' Fills the associated columns of a BOM row. The item type decides how the sequence is
    ''' numbered and which stock or operation data is copied.
    ''' </summary>
    Sub ManBOMfillInParent(ByVal dataToDisplay As String, ByVal typedSoFar As String, ByRef SomethingMapped As Boolean, ByVal row As Long, ByVal LookupAssociated As String, ByVal specialisedDataToPassToAssociatedLookup As String, Optional ByVal OverideType As String = "")
        'this is called when adding parent material to a BOM
        Dim tagIstype As String
        tagIstype = GetValueStrFromOtherCol(row, 10, False)

        Dim defaultMaterialType As String = CStr(sheetSettings.GetSettingByRangeWithConversion("A43", False))
        Dim ManBOMsiTypeForceNonstock As Boolean = CBool(sheetSettings.GetSettingByRangeWithConversion("A44", False))
        ' Type precedence, lowest to highest: the existing tag 10 cell, then the A43 sheet
        ' default, then OverideType, then text passed in for this cell.
        If tagIstype = "" Then
            tagIstype = defaultMaterialType
        End If
        If OverideType <> "" Then
            tagIstype = OverideType
        End If
        'if typed in for this cell... then over-ride with it
        If specialisedDataToPassToAssociatedLookup <> "" Then
            tagIstype = specialisedDataToPassToAssociatedLookup
        End If

        ' Fills the operation code (tag 8) the same way as operation rows do, using up to two rows
        ' above.
        Select Case LookupAssociated
            Case "ManBOMSiCode", "ManBOMSiType", "ManBOMSiSeq", "ManBOMSiVersion", "ManBOMSiDesc", "ManBOMSiQty"
                Dim tagnoOPCode As Long
                Dim thisOPCode As String

                tagnoOPCode = templateStructure.tagDefinitions.GetTagByID(8).ExcelColumnNo
                thisOPCode = excelHelper.ActiveSheetGetCellTextByRef(row, tagnoOPCode)
                If thisOPCode = "" Then
                    thisOPCode = excelHelper.ActiveSheetGetCellTextByRef(row - 1, tagnoOPCode)
                    If thisOPCode = "" Then
                        thisOPCode = excelHelper.ActiveSheetGetCellTextByRef(row - 2, tagnoOPCode)
                        writeAssociatedColumn(SomethingMapped, row, 8, thisOPCode, False)
                    Else
                        writeAssociatedColumn(SomethingMapped, row, 8, thisOPCode, False)
                    End If
                Else
                    'don't overwrite if it's there, 
                End If

                Dim tagnoSequence As Long
                Dim ThisSequence As String

                tagnoSequence = templateStructure.tagDefinitions.GetTagByID(9).ExcelColumnNo
                ThisSequence = excelHelper.ActiveSheetGetCellTextByRef(row, tagnoSequence)
                ' The first letter of the type picks the numbering scheme. C, S and P take
                ' component sequences from compSeqStart and compSeqInterval. O takes operation
                ' sequences from opSeqStart and opSeqInterval. For any other letter newSeqNo stays
                ' 0, and 0 is written.
                If ThisSequence = "" Then
                    Dim copLetter As String

                    Dim newSeqNo As Long = 0
                    Dim turnNegative As Long = 0
                    'search backwards for highest value
                    copLetter = UCase(Left(tagIstype, 1))
                    Select Case copLetter
                        Case "C", "S", "P"
                            newSeqNo = getLastHighestBOMSequenceNo(True, row, thisOPCode, tagnoOPCode, tagnoSequence, turnNegative)
                            ' The start value is used only when the search returns 0 and also
                            ' leaves turnNegative at 0. Otherwise the interval is added to the
                            ' returned value.
                            If newSeqNo = 0 And turnNegative = 0 Then
                                newSeqNo = acc.curDB.manufacturing.bom.defaults.compSeqStart
                            Else
                                newSeqNo = newSeqNo + acc.curDB.manufacturing.bom.defaults.compSeqInterval
                            End If
                        Case "O"
                            newSeqNo = getLastHighestBOMSequenceNo(False, row, thisOPCode, tagnoOPCode, tagnoSequence, turnNegative)
                            If newSeqNo = 0 And turnNegative = 0 Then
                                newSeqNo = acc.curDB.manufacturing.bom.defaults.opSeqStart
                            Else
                                newSeqNo = newSeqNo + acc.curDB.manufacturing.bom.defaults.opSeqInterval
                            End If
                    End Select

                    writeAssociatedColumn(SomethingMapped, row, 9, newSeqNo, False)
                Else
                    'don't overwrite if it's there, 
                End If

        End Select

        Select Case LookupAssociated
            Case "ManBOMSiCode", "ManBOMSiType", "ManBOMSiSeq", "ManBOMSiVersion", "ManBOMSiDesc", "ManBOMSiQty"

                ' Writes the type column (tag 10). Passed-in text takes priority over the sheet
                ' default, and nothing is written when both are empty.
                If specialisedDataToPassToAssociatedLookup <> "" Then
                    writeAssociatedColumn(SomethingMapped, row, 10, specialisedDataToPassToAssociatedLookup, False)
                Else
                    If defaultMaterialType <> "" Then
                        writeAssociatedColumn(SomethingMapped, row, 10, defaultMaterialType, True)
                    End If
                End If
        End Select
        ' The remaining steps run only when the code column itself was looked up.
        Select Case LookupAssociated
            Case "ManBOMSiCode"

                Select Case Left(tagIstype, 2)
                    Case "CO", "SB", "PH"
                        ' Component, subassembly and phantom items get 1 in tag 14.
                        writeAssociatedColumn(SomethingMapped, row, 14, 1, True)
                End Select

                Select Case Left(tagIstype, 2)
                    Case "CO", "SB", "PH"

                        Dim theUOMtext As String
                        theUOMtext = ""


                        Dim specificErrorMessage As String = ""
                        ' Stock data is read only when the code validates. Otherwise the UOM and
                        ' the type correction are skipped.
                        If acc.curDB.stock.validate(dataToDisplay, specificErrorMessage) = True Then

                            ' The stock unit of measure goes to tag 13. The last write argument is
                            ' the inverse of the A44 setting.
                            theUOMtext = acc.curDB.stock.StockUOM.StockItemGetUOMname(dataToDisplay)

                            'SET THE UOM

                            writeAssociatedColumn(SomethingMapped, row, 13, theUOMtext, (Not ManBOMsiTypeForceNonstock))

                            ' BOMItemType is read from stock.rec after validation. Any nonzero
                            ' value first writes the subassembly type. The Select below then sets
                            ' the type cell through RowCurrent_SetCellValueByTagID whenever the
                            ' type resolved at the top has a different two-letter prefix. For
                            ' example, tagIstype "CO..." for a phantom item becomes "PH,Phantom".
                            If acc.curDB.stock.rec.BOMItemType <> 0 Then
                                'predefault the sub-type thing...
                                writeAssociatedColumn(SomethingMapped, row, 10, "SB, Subassembly", True)
                            End If

                            Select Case acc.curDB.stock.rec.BOMItemType
                                Case Sage.Accounting.Stock.BOMItemTypeEnum.biComponent
                                    If Left(tagIstype, 2) <> "CO" Then
                                        templateStructure.RowCurrent_SetCellValueByTagID(10, "CO,Component")
                                    End If
                                Case Sage.Accounting.Stock.BOMItemTypeEnum.biSubassembly
                                    If Left(tagIstype, 2) <> "SB" Then
                                        templateStructure.RowCurrent_SetCellValueByTagID(10, "SB,Subassembly")
                                    End If
                                Case Sage.Accounting.Stock.BOMItemTypeEnum.biPhantom
                                    If Left(tagIstype, 2) <> "PH" Then
                                        templateStructure.RowCurrent_SetCellValueByTagID(10, "PH,Phantom")
                                    End If
                            End Select
                        End If
                End Select
        End Select

        ' Fills the description (tag 12) only when it is empty. When the A44 setting is true it is
        ' treated as empty, so it is always refilled.
        Select Case LookupAssociated
            Case "ManBOMSiCode"
                Dim tagIsQty As String
                tagIsQty = GetValueStrFromOtherCol(row, 12, False)
                If ManBOMsiTypeForceNonstock Then
                    tagIsQty = ""
                End If
                If tagIsQty = "" Then
                    Select Case Left(tagIstype, 2)
                        Case "CO", "SB", "PH"
                            ' dataToDisplay is passed through ExtractCodeIfNeedBe with a comma
                            ' separator before the stock name lookup.
                            Tools.Text.ExtractCodeIfNeedBe(dataToDisplay, ",")
                            Dim stockName As String = acc.curDB.stock.GetName(dataToDisplay)
                            writeAssociatedColumn(SomethingMapped, row, 12, stockName, False)
                        Case "OP"
                            Tools.Text.ExtractCodeIfNeedBe(dataToDisplay, ",")
                            ' For operations, the description comes from the operations lookup,
                            ' and "#INVALID" marks a failed lookup. Only a successful lookup
                            ' copies the opRec fields.
                            Dim thedesc As String = acc.curDB.manufacturing.operations.GetName(dataToDisplay)
                            writeAssociatedColumn(SomethingMapped, row, 12, thedesc, False)
                            If thedesc <> "#INVALID" Then
                                With acc.curDB.manufacturing.operations.opRec
                                    ' Quantity per run goes to tag 14. Subcontract and nonprinting
                                    ' write "YES" to tags 29 and 30 only when true, so otherwise
                                    ' those cells are left as they were. Overlap, shrinkage, run
                                    ' time and delay go to tags 31 to 39.
                                    writeAssociatedColumn(SomethingMapped, row, 14, .QuantityPerRun, False)
                                    If .Subcontract Then
                                        writeAssociatedColumn(SomethingMapped, row, 29, "YES", False)
                                    End If
                                    If .Nonprinting Then
                                        writeAssociatedColumn(SomethingMapped, row, 30, "YES", False)
                                    End If
                                    writeAssociatedColumn(SomethingMapped, row, 31, .OverlapQuantity, False)
                                    writeAssociatedColumn(SomethingMapped, row, 32, .Shrinkage, False)
                                    writeAssociatedColumn(SomethingMapped, row, 33, .OverlapPercentage, False)
                                    writeAssociatedColumn(SomethingMapped, row, 34, .DefaultRunTimeHours, False)
                                    writeAssociatedColumn(SomethingMapped, row, 35, .DefaultRunTimeMinutes, False)
                                    writeAssociatedColumn(SomethingMapped, row, 36, .DefaultRunTimeSeconds, False)
                                    writeAssociatedColumn(SomethingMapped, row, 37, .DelayHours, False)
                                    writeAssociatedColumn(SomethingMapped, row, 38, .DelayMinutes, False)
                                    writeAssociatedColumn(SomethingMapped, row, 39, .DelaySeconds, False)
                                End With
                            End If
                        Case Else

                    End Select
                End If

            Case Else

        End Select


    End Sub

End Class
