' Pulls transactions the user selects into the template's rows. extract connects to the company,
' shows frmEditTransGet so the user can choose transactions, and clears the rows. It then runs
' ExtractTransactions between ExtractStart and ExtractEnd. ExtractTransactions loads each selected
' reference through getTransFromListToStructure, writes the header-area cells once through
' ExtractTransHeader, and emits one row per transaction line through extractTransLine, which picks
' each tag's value from the line or the header and writes it through templateStructure. The DocNo
' field carries the current document number to both writers, and a False return from
' extractTransLine, caused by the user's stop request, ends both loops.
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.Financials

''' <summary>
''' Members such as templateStructure, transHeaderMappings, frmStatusCount, c and acc are used
''' without being declared here, so they must be reachable through ExtractCommon or project-level
''' modules.
''' </summary>
Public Class extractTransaction
    Inherits ExtractCommon

    ''' <summary>
    ''' Copied from extract's first argument. When True, header tag 240 is not used to pick the
    ''' company, and the flag is passed on to the picker form.
    ''' </summary>
    Private isEditingTransactions As Boolean = False
    ''' <summary>
    ''' Set by ExtractTransactions for each reference and read by ExtractTransHeader and
    ''' extractTransLine for tag 239, so it always holds the value built from the most recently
    ''' split reference.
    ''' </summary>
    Dim DocNo As String = ""

    ''' <summary>
    ''' The order is: choose the company, connect, let the user pick in the form, clear rows, start,
    ''' extract, end, then reconnect to the company saved in doFullCodeDesc. The reconnect at the
    ''' end runs whether or not the user cancelled or the connection failed.
    ''' </summary>
    Public Sub extract(isEditingTransactions_ As Boolean, isEditingCopyingTransactions As Boolean)
        isEditingTransactions = isEditingTransactions_
        ' True when tag 239 is mapped anywhere in the template. Its negation is what setTransType
        ' receives.
        Dim IsNotNmodule As Boolean = templateStructure.tagDefinitions.IsTagIDMapped(239) ' has trans # mapped
        If templateStructure.tagDefinitions.IsTagIDMapped(2) Then
            ' When tag 2 has no mapping, the key column number falls back to 0 in the Else branch.
            templateStructure.MainColumnCRCNo = templateStructure.tagDefinitions.GetTagNoByColumnNumber(2) ' used as key field for auto inc tags
        Else
            templateStructure.MainColumnCRCNo = 0
        End If

        'open acc
        Dim MultiCoCode As String = templateStructControl.GetMultiCompanyCode(0)

        ' Holds the company to reconnect to once the extraction finishes. It starts as the A14
        ' sheet setting and is replaced by the multi-company code when that code is not empty.
        Dim doFullCodeDesc As String = sheetSettings.GetSettingByRangeNoConversion("A14")

        If MultiCoCode <> "" Then
            doFullCodeDesc = MultiCoCode
        End If

        If transHeaderMappings.IsHeaderTagIDMapped(240) And Not isEditingTransactions Then 'account transaction is for.
            MultiCoCode = transHeaderMappings.GetHeaderCellValueByTagID(240)
        End If

        ' If the connection cannot be made, the form is never shown and no rows are cleared or
        ' written.
        If templateStructControl.connectToAccountsIfNeedBe(MultiCoCode, False) Then

            Dim f2 As New frmEditTransGet

            Dim transtype As String = ""

            ' With tag 241 absent from the header, an empty transaction type goes to the form.
            If transHeaderMappings.IsHeaderTagIDMapped(241) Then
                transtype = transHeaderMappings.GetHeaderCellValueByTagID(241)
            End If

            ' The last argument is the current company's OLE code and name joined by a comma,
            ' passed to the form as a single string.
            f2.setTransType(transtype, Not IsNotNmodule, isEditingTransactions, (acc.curDB.CompanyList_OLEcode & "," & acc.curDB.CompanyList_Name))

            ' Shown modally, so the extraction waits until the user closes the form. selectedList
            ' is read from it afterwards.
            f2.ShowDialog()

            ' The form signals cancel by setting retOK to the literal "#CANCEL". Any other value
            ' proceeds.
            If f2.retOK <> "#CANCEL" Then

                ' Both row clears run before ExtractStart, once with each flag value and with -1,
                ' so no earlier rows survive into the new extraction.
                templateStructure.SuperFast = True
                templateStructure.RowClearAllBeforeExtract(True, -1)
                templateStructure.RowClearAllBeforeExtract(False, -1)

                ' ExtractEnd is only reached when ExtractStart succeeds. A failed start skips both
                ' the extraction and the end step.
                If ExtractStart(False) Then

                    ' The result is not checked. ExtractTransactions returns True on every path.
                    ExtractTransactions(f2.selectedList, f2)
                    ExtractEnd()

                End If

            End If

        End If

        ' Runs after every branch above, including cancel and a failed connection, so the earlier
        ' company connection is restored.
        templateStructControl.connectToAccountsIfNeedBe(doFullCodeDesc, False)

    End Sub

    ' ----------------------------------------------------------------------------------------------------------
    Public Function ExtractTransactions(selectedList As List(Of String), f As frmEditTransGet) As Boolean

        ' A single loader is reused for all references. After each processItem call, its
        ' transHeader and transLines describe only that reference.
        Dim r As New getTransFromListToStructure

        LogStart()

        Dim fileRef As String = ""
        Dim fileLineNo As Int64 = 0
        ' Starts at 1 so the status shows progress including the item being read. For example, the
        ' first of 4 references shows 1/4*100 = 25%. An empty list never enters the loop, so the
        ' division by a zero totCount never happens.
        Dim count As Long = 1
        Dim totCount As Long = selectedList.Count
        ' Makes sure header cells are written once, from the first reference that loads, even when
        ' several are selected.
        Dim headerDone As Boolean = False
        ' Set when extractTransLine reports the user's stop. It is needed to leave the outer loop
        ' as well, because Exit For only leaves the inner one.
        Dim stopRequested As Boolean = False

        ' Any exception ends the whole loop. References after the failing one are not read.
        Try

            For Each fileRef In selectedList

                ' Updated before any work on the reference, so the error message in the Catch
                ' names the reference being processed.
                LastErrorPosition2 = "process sage 1 '" & fileRef & "'"

                windowManager.frmStatusUpdate("Reading Transaction " & fileRef & " " & Format((count / totCount) * 100, "#0") & "%", "Please wait... ")

                Dim errMsg As String = ""

                ' Reset for each reference, so line numbers in status and error text restart at 1
                ' for every transaction.
                Dim LineNo As Int64 = 0
                Dim Ref As String
                ' For example, "SOP_123_X" splits into {"SOP","123","X"} and DocNo becomes
                ' "SOP123". A reference with no underscore makes s2(1) throw, which the Catch
                ' below reports.
                Dim s2() As String = fileRef.Split({"_"}, StringSplitOptions.None)
                DocNo = s2(0) & s2(1)

                ' On failure, errMsg holds the reason. The item is skipped with a message box and
                ' the loop moves on to the next reference.
                If r.processItem(s2, errMsg, f) Then

                    ' Ref is used only in status and last-position text for the rows of this
                    ' reference.
                    Ref = r.transHeader.THEdDocNo

                    ' Only the first item that passes processItem writes the header.
                    If Not headerDone Then ' do the top bits (extract once only)
                        ' DocNo at this point comes from the first successful reference, so that
                        ' is the value header tag 239 receives.
                        ExtractTransHeader(r.transHeader)
                        headerDone = True
                    End If

                    ' Counts from 1 within each reference, like LineNo. extractTransLine uses it
                    ' to write header-tab tags on the first line only.
                    Dim c2 As Int64 = 0

                    ' Lines are taken from the collection's values in its enumeration order, and
                    ' each line becomes one sheet row.
                    For Each l In r.transLines
                        LineNo = LineNo + 1
                        c2 = c2 + 1
                        ' extractTransLine has no declared return type, so its Boolean comes back
                        ' as Object and is converted here. False means the user pressed stop.
                        If Not CBool(extractTransLine(r.transHeader, l.Value, Ref, LineNo, c2)) Then
                            stopRequested = True
                            Exit For
                        End If
                    Next

                    fileLineNo = fileLineNo + 1

                    If stopRequested Then Exit For

                Else

                    ' Modal, so the loop pauses until the user dismisses it. A failing reference
                    ' does not stop the rest.
                    MsgBox("Error:" & errMsg)

                End If

                ' Incremented for failed references too, so the percentage still reaches 100 at
                ' the last item.
                count = count + 1

            Next


        Catch ex As Exception

            ' Includes LastErrorPosition2, which holds the last reference or line reached through
            ' the loop and setLastPos.
            Dim msg As String = "Error Reading Sage Transactions: " & ex.Message & vbCrLf & vbCrLf &
                                "Last error possition:" & LastErrorPosition2

            ' The busy cursor is cleared before the modal error box so the user can respond to it.
            Tools.Visual.HourGlass(False)
            MsgBox(msg, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, ApplicationName)

        End Try

        ' Reached after both a normal finish and a caught exception, so the status window always
        ' closes.
        windowManager.frmStatusClose()

        ' The caller cannot tell from this result whether items failed or the user stopped.
        Return True

    End Function

    ' ----------------------------------------------------------------------------------------------------------

    Public Function ExtractTransHeader(transHeader As editTransStructures.Sage200ImportTransHeaderEdit)

        ' Declared without As, so the result is an Object. It is set False first and True at the
        ' end, with no early return, so a caller sees True unless an exception escapes.
        ExtractTransHeader = False

        ' ---------------------------------------------------------------- DO HEADER BITS
        If transHeaderMappings.IsHeaderTagIDinHeader(239) Then
            ' Each header write is guarded by IsHeaderTagIDinHeader, so tags not placed in the
            ' header area are skipped silently. Tag 239 takes DocNo rather than a field of
            ' transHeader.
            transHeaderMappings.WriteToCellValueByTagID(239, DocNo, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(238) Then
            transHeaderMappings.WriteToCellValueByTagID(238, transHeader.THEdStatus, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(3) Then
            transHeaderMappings.WriteToCellValueByTagID(3, transHeader.THTransactionType, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(4) Then
            transHeaderMappings.WriteToCellValueByTagID(4, transHeader.THAccCode, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(14) Then
            transHeaderMappings.WriteToCellValueByTagID(14, transHeader.THCustRef, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(113) Then
            transHeaderMappings.WriteToCellValueByTagID(113, transHeader.THCustRef2, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(79) Then
            transHeaderMappings.WriteToCellValueByTagID(79, transHeader.THTransDate, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(13) Then
            transHeaderMappings.WriteToCellValueByTagID(13, transHeader.THDueDelDate, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(114) Then
            transHeaderMappings.WriteToCellValueByTagID(114, transHeader.THPromDelDate, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(116) Then
            transHeaderMappings.WriteToCellValueByTagID(116, transHeader.THWarehouse, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(103) Then
            transHeaderMappings.WriteToCellValueByTagID(103, transHeader.THExchangeRate, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(105) Then
            transHeaderMappings.WriteToCellValueByTagID(105, transHeader.THCurCode, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(76) Then
            transHeaderMappings.WriteToCellValueByTagID(76, transHeader.THPayMethod, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(73) Then
            transHeaderMappings.WriteToCellValueByTagID(73, transHeader.THPayAmt, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(74) Then
            transHeaderMappings.WriteToCellValueByTagID(74, transHeader.THPayRef, True)
        End If

        ' Tag 119 is checked again further down with THDelContact as the source, so the cell ends
        ' up holding whichever of the two writes runs last.
        If transHeaderMappings.IsHeaderTagIDinHeader(119) Then
            transHeaderMappings.WriteToCellValueByTagID(119, transHeader.THDelName, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(229) Then
            transHeaderMappings.WriteToCellValueByTagID(229, transHeader.THPostalName, True)
        End If

        If transHeaderMappings.IsHeaderTagIDinHeader(58) Then
            transHeaderMappings.WriteToCellValueByTagID(58, transHeader.THDelAdd1, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(59) Then
            transHeaderMappings.WriteToCellValueByTagID(59, transHeader.THDelAdd2, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(66) Then
            transHeaderMappings.WriteToCellValueByTagID(66, transHeader.THDelAdd3, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(67) Then
            transHeaderMappings.WriteToCellValueByTagID(67, transHeader.THDelAdd4, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(60) Then
            transHeaderMappings.WriteToCellValueByTagID(60, transHeader.THDelCity, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(61) Then
            transHeaderMappings.WriteToCellValueByTagID(61, transHeader.THDelCounty, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(62) Then
            transHeaderMappings.WriteToCellValueByTagID(62, transHeader.THDelPostcode, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(118) Then
            transHeaderMappings.WriteToCellValueByTagID(118, transHeader.THDelCountry, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(119) Then
            transHeaderMappings.WriteToCellValueByTagID(119, transHeader.THDelContact, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(1035) Then
            transHeaderMappings.WriteToCellValueByTagID(1035, transHeader.THDelEmail, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(120) Then
            transHeaderMappings.WriteToCellValueByTagID(120, transHeader.THDelFaxNo, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(121) Then
            transHeaderMappings.WriteToCellValueByTagID(121, transHeader.THDelTelNo, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(117) Then
            transHeaderMappings.WriteToCellValueByTagID(117, transHeader.THOrderPriority, True)
        End If

        ' i = 1 gives tags 144, 147, 150 and 153. i = 3 gives 146, 149, 152 and 155. Each spare
        ' array is read at index 1 to 3.
        For i As Int32 = 1 To 3
            ' For i = 2 the four tags are 145, 148, 151 and 154, so the loop covers 144 to 155
            ' with no gaps.
            If transHeaderMappings.IsHeaderTagIDinHeader(143 + i) Then
                transHeaderMappings.WriteToCellValueByTagID(143 + i, transHeader.THSpareText(i), True)
            End If
            If transHeaderMappings.IsHeaderTagIDinHeader(146 + i) Then
                transHeaderMappings.WriteToCellValueByTagID(146 + i, transHeader.THSpareBit(i), True)
            End If
            If transHeaderMappings.IsHeaderTagIDinHeader(149 + i) Then
                transHeaderMappings.WriteToCellValueByTagID(149 + i, transHeader.THSpareNumber(i), True)
            End If
            If transHeaderMappings.IsHeaderTagIDinHeader(152 + i) Then
                transHeaderMappings.WriteToCellValueByTagID(152 + i, transHeader.THSpareDate(i), True)
            End If
        Next

        ' From here the values come from the account (credit limit, balance, available credit)
        ' rather than the transaction itself, as carried on transHeader.
        If transHeaderMappings.IsHeaderTagIDinHeader(1025) Then
            transHeaderMappings.WriteToCellValueByTagID(1025, transHeader.THNetDiscount, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(1026) Then
            transHeaderMappings.WriteToCellValueByTagID(1026, transHeader.THNetDiscDesc, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(2010) Then
            transHeaderMappings.WriteToCellValueByTagID(2010, transHeader.AccCountryCode, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(2041) Then
            transHeaderMappings.WriteToCellValueByTagID(2041, transHeader.AccCreditLimit, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(2003) Then
            transHeaderMappings.WriteToCellValueByTagID(2003, transHeader.AccBalance, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(2126) Then
            transHeaderMappings.WriteToCellValueByTagID(2126, transHeader.AccAccountAvCredit, True)
        End If
        ' Tag 57 takes the same THDelContact field as the second tag 119 write.
        If transHeaderMappings.IsHeaderTagIDinHeader(57) Then
            transHeaderMappings.WriteToCellValueByTagID(57, transHeader.THDelContact, True)
        End If
        ' Tags 118, 1035, 120 and 121 are written a second time here from the same fields as
        ' earlier. If one of these writes is changed, the later one is what remains in the cell.
        If transHeaderMappings.IsHeaderTagIDinHeader(118) Then
            transHeaderMappings.WriteToCellValueByTagID(118, transHeader.THDelCountry, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(1035) Then
            transHeaderMappings.WriteToCellValueByTagID(1035, transHeader.THDelEmail, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(120) Then
            transHeaderMappings.WriteToCellValueByTagID(120, transHeader.THDelFaxNo, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(121) Then
            transHeaderMappings.WriteToCellValueByTagID(121, transHeader.THDelTelNo, True)
        End If
        ' Invoice name and address tags, written in the same guarded pattern as the delivery
        ' block.
        If transHeaderMappings.IsHeaderTagIDinHeader(122) Then
            transHeaderMappings.WriteToCellValueByTagID(122, transHeader.THInvName, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(50) Then
            transHeaderMappings.WriteToCellValueByTagID(50, transHeader.THInvAdd1, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(51) Then
            transHeaderMappings.WriteToCellValueByTagID(51, transHeader.THInvAdd2, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(68) Then
            transHeaderMappings.WriteToCellValueByTagID(68, transHeader.THInvAdd3, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(69) Then
            transHeaderMappings.WriteToCellValueByTagID(69, transHeader.THInvAdd4, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(52) Then
            transHeaderMappings.WriteToCellValueByTagID(52, transHeader.THInvCity, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(53) Then
            transHeaderMappings.WriteToCellValueByTagID(53, transHeader.THInvCounty, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(54) Then
            transHeaderMappings.WriteToCellValueByTagID(54, transHeader.THInvPostcode, True)
        End If
        If transHeaderMappings.IsHeaderTagIDinHeader(123) Then
            transHeaderMappings.WriteToCellValueByTagID(123, transHeader.THInvCountry, True)
        End If

        ' ExtractTransactions ignores this result.
        Return True

    End Function

    '' line no = designed for trans array
    Public Function extractTransLine(transHeader As editTransStructures.Sage200ImportTransHeaderEdit, line As editTransStructures.transLinesObjEdit, Ref As String,
                                        LineNo As Int64, TransactionLineNo As Int64)

        ' Returns an Object holding a Boolean. True means keep going, and False means the user
        ' asked to stop at the last status check.
        extractTransLine = False

        ' Records the position for error messages. Ref and LineNo only make the text readable.
        setLastPos("extractLine : Trans:" & Ref & " line " & LineNo, "X")

        ' The status text is refreshed only when the counter has just been reset to 0, once per
        ' status cycle rather than on every row. c is the running row count that is incremented at
        ' the end of this method.
        If frmStatusCount = 0 Then windowManager.frmStatusUpdate("", "Reading:" & c & " " & Ref & " " & LineNo)

        ' Opens a row that ExtractEndRow closes at the end. Every tag write below belongs to this
        ' row.
        templateStructure.RowExtractStartRowProcess()

        ' Nothing in this method sets skipRow, so ExtractEndRow runs for every line.
        Dim skipRow As Boolean = False

        ' Cleared for each row so that a filter result from the previous row does not carry over.
        templateStructure.filterDefinitions.LastExtractRowWasFiltered = False
        WrittenCount += 1
        ' Goes through every defined tag. Only tags with an Excel column number above 0 get a
        ' value written.
        For Each vp As KeyValuePair(Of Int64, zTag) In templateStructure.tagDefinitions.tagList

            Dim ISFORMULA As Boolean = False
            Dim zt As zTag = vp.Value

            If zt.ExcelColumnNo > 0 Then

                Dim valueTowrite As String = ""

                ' On a development machine, a tag flagged with STOPcode breaks into the debugger
                ' when this row reaches it.
                If runningOnDevMachine Then
                    If zt.STOPcode Then Stop ' For debugging
                End If

                ' Header-tab tags are skipped entirely on the second and later lines of a
                ' transaction, so they are written once per transaction, on its first row.
                If TransactionLineNo > 1 AndAlso zt.HeaderTab Then
                    ' header values are written on the first line only
                Else

                    ' get data value from transaction

                    If zt.HeaderTab = False Then

                        ' Picks the line-level value by tag ID. An unmatched ID leaves
                        ' valueTowrite empty, and that empty string is still written to the tag's
                        ' column.
                        Select Case zt.TagID

                            Case 237
                                valueTowrite = line.TLEdLineID
                            Case 238
                                valueTowrite = line.TLEdStatus
                            Case 36
                                valueTowrite = line.TLTaxCode
                                ISFORMULA = True
                            Case 5
                                valueTowrite = line.TLWarehouse
                                ISFORMULA = True
                            Case 7
                                valueTowrite = line.TLDesc
                            Case 10
                                valueTowrite = line.TLQty
                            Case 108
                                valueTowrite = line.TLQtyAlloc ' Removed across
                            Case 11
                                valueTowrite = line.TLUnitPrice
                            Case 40
                                valueTowrite = line.TLDiscPerc
                            Case 27
                                valueTowrite = line.TLReqDelDate
                            Case 191
                                valueTowrite = line.TLPromDate
                            Case 24
                                ' With nominal "4000", cost centre "" and department "D1", the
                                ' value becomes "4000//D1, " followed by the name from GetName.
                                ' With both cost centre and department empty it becomes "4000, "
                                ' followed by the name. An empty nominal code leaves the value
                                ' empty.
                                If line.TLNomCode <> "" Then
                                    If line.TLCC <> "" Or line.TLDep <> "" Then
                                        valueTowrite = line.TLNomCode & "/" & line.TLCC & "/" & line.TLDep & ", " & acc.curDB.gl.GetName(line.TLNomCode, line.TLCC, line.TLDep)
                                    Else
                                        valueTowrite = line.TLNomCode & ", " & acc.curDB.gl.GetName(line.TLNomCode, line.TLCC, line.TLDep)
                                    End If
                                End If

                                ' ISFORMULA here, as for tags 36, 5 and 3, stops the
                                ' code-description lookup below from rewriting the value.
                                ISFORMULA = True
                            Case 211
                                valueTowrite = line.TLQtyMul
                            Case 196
                                valueTowrite = line.TLCostPrice
                            Case 195
                                valueTowrite = line.TLAddChType
                            Case 33
                                valueTowrite = line.TLLineType
                            Case 32
                                valueTowrite = line.TLPickListComment
                            Case 46
                                valueTowrite = line.TLDispatchListComment
                            Case 37
                                valueTowrite = line.TLTaxAmount

                            Case 158
                                valueTowrite = line.TLAnal1
                            Case 159
                                valueTowrite = line.TLAnal2
                            Case 160
                                valueTowrite = line.TLAnal3
                            Case 161
                                valueTowrite = line.TLAnal4
                            Case 162
                                valueTowrite = line.TLAnal5
                            Case 163
                                valueTowrite = line.TLAnal6
                            Case 164
                                valueTowrite = line.TLAnal7
                            Case 165
                                valueTowrite = line.TLAnal8
                            Case 166
                                valueTowrite = line.TLAnal9
                            Case 167
                                valueTowrite = line.TLAnal10
                            Case 168
                                valueTowrite = line.TLAnal11
                            Case 169
                                valueTowrite = line.TLAnal12
                            Case 170
                                valueTowrite = line.TLAnal13
                            Case 171
                                valueTowrite = line.TLAnal14
                            Case 172
                                valueTowrite = line.TLAnal15
                            Case 173
                                valueTowrite = line.TLAnal16
                            Case 174
                                valueTowrite = line.TLAnal17
                            Case 175
                                valueTowrite = line.TLAnal18
                            Case 176
                                valueTowrite = line.TLAnal19
                            Case 177
                                valueTowrite = line.TLAnal20

                            Case 179
                                valueTowrite = line.TLSpareTxt1
                            Case 180
                                valueTowrite = line.TLSpareTxt2
                            Case 181
                                valueTowrite = line.TLSpareTxt3

                            Case 182
                                valueTowrite = line.TLSpareBit1
                            Case 183
                                valueTowrite = line.TLSpareBit2
                            Case 184
                                valueTowrite = line.TLSpareBit3

                            Case 185
                                valueTowrite = line.TLSpareNo1
                            Case 186
                                valueTowrite = line.TLSpareNo2
                            Case 187
                                valueTowrite = line.TLSpareNo3

                            Case 188
                                valueTowrite = line.TLSpareDate1
                            Case 189
                                valueTowrite = line.TLSpareDate2
                            Case 190
                                valueTowrite = line.TLSpareDate3

                            Case 39 ' discount
                                valueTowrite = line.TLDiscValue

                            Case 6
                                valueTowrite = line.TLStock

                            Case 12 ' Net

                                valueTowrite = line.TLTotNet

                            ' Tags 13 and 14 placed outside the header tab still take their values
                            ' from the transaction header, so they repeat on every line.
                            Case 13
                                valueTowrite = transHeader.THDueDelDate

                            Case 14
                                valueTowrite = transHeader.THCustRef

                            Case 25 ' dep
                                valueTowrite = line.TLDep

                            Case 112 ' cc
                                valueTowrite = line.TLCC

                            Case Else

                                ' do nothing

                        End Select


                    Else

                        ' Picks the header-tab value. There is no Case Else, so unmatched IDs
                        ' leave valueTowrite empty.
                        Select Case zt.TagID

                            Case 3
                                valueTowrite = transHeader.THTransactionType
                                ' Marked as a formula so the lookup below leaves the transaction
                                ' type unchanged.
                                ISFORMULA = True
                            Case 4
                                valueTowrite = transHeader.THAccCode
                            Case 57
                                valueTowrite = transHeader.THDelContact
                            Case 122
                                valueTowrite = transHeader.THInvName
                            Case 50
                                valueTowrite = transHeader.THInvAdd1
                            Case 52
                                valueTowrite = transHeader.THInvCity
                            Case 68
                                valueTowrite = transHeader.THInvAdd3
                            Case 69
                                valueTowrite = transHeader.THInvAdd4
                            Case 53
                                valueTowrite = transHeader.THInvCounty
                            Case 54
                                valueTowrite = transHeader.THInvPostcode
                            Case 123
                                valueTowrite = transHeader.THInvCountry
                            Case 58
                                valueTowrite = transHeader.THDelAdd1
                            Case 59
                                valueTowrite = transHeader.THDelAdd2
                            Case 66
                                valueTowrite = transHeader.THDelAdd3
                            Case 67
                                valueTowrite = transHeader.THDelAdd4
                            Case 60
                                valueTowrite = transHeader.THDelCity
                            Case 61
                                valueTowrite = transHeader.THDelCounty
                            Case 62
                                valueTowrite = transHeader.THDelPostcode
                            Case 73
                                valueTowrite = transHeader.THPayAmt
                            Case 74
                                valueTowrite = transHeader.THPayRef
                            Case 76
                                valueTowrite = transHeader.THPayMethod
                            Case 79
                                valueTowrite = transHeader.THTransDate
                            Case 103
                                valueTowrite = transHeader.THExchangeRate
                            Case 105
                                valueTowrite = transHeader.THCurCode
                            Case 118
                                valueTowrite = transHeader.THDelCountry
                            Case 119
                                valueTowrite = transHeader.THDelContact
                            Case 120
                                valueTowrite = transHeader.THDelFaxNo
                            Case 121
                                valueTowrite = transHeader.THDelTelNo
                            Case 117
                                valueTowrite = transHeader.THOrderPriority
                            Case 13
                                valueTowrite = transHeader.THDueDelDate
                            Case 114
                                valueTowrite = transHeader.THPromDelDate
                            Case 14
                                valueTowrite = transHeader.THCustRef
                            Case 113
                                valueTowrite = transHeader.THCustRef2
                            Case 229
                                valueTowrite = transHeader.THPostalName
                            Case 51
                                valueTowrite = transHeader.THInvAdd2
                            Case 1035
                                valueTowrite = transHeader.THDelEmail

                            Case 124
                                valueTowrite = transHeader.THAnal1
                            Case 125
                                valueTowrite = transHeader.THAnal2
                            Case 126
                                valueTowrite = transHeader.THAnal3
                            Case 127
                                valueTowrite = transHeader.THAnal4
                            Case 128
                                valueTowrite = transHeader.THAnal5
                            Case 129
                                valueTowrite = transHeader.THAnal6
                            Case 130
                                valueTowrite = transHeader.THAnal7
                            Case 131
                                valueTowrite = transHeader.THAnal8
                            Case 132
                                valueTowrite = transHeader.THAnal9
                            Case 133
                                valueTowrite = transHeader.THAnal10
                            Case 134
                                valueTowrite = transHeader.THAnal11
                            Case 135
                                valueTowrite = transHeader.THAnal12
                            Case 136
                                valueTowrite = transHeader.THAnal13
                            Case 137
                                valueTowrite = transHeader.THAnal14
                            Case 138
                                valueTowrite = transHeader.THAnal15
                            Case 139
                                valueTowrite = transHeader.THAnal16
                            Case 140
                                valueTowrite = transHeader.THAnal17
                            Case 141
                                valueTowrite = transHeader.THAnal18
                            Case 142
                                valueTowrite = transHeader.THAnal19
                            Case 143
                                valueTowrite = transHeader.THAnal20

                            Case 144
                                valueTowrite = transHeader.THSpareTxt1
                            Case 145
                                valueTowrite = transHeader.THSpareTxt2
                            Case 146
                                valueTowrite = transHeader.THSpareTxt3
                            Case 147
                                valueTowrite = transHeader.THSpareBit1
                            Case 148
                                valueTowrite = transHeader.THSpareBit2
                            Case 149
                                valueTowrite = transHeader.THSpareBit3
                            Case 150
                                valueTowrite = transHeader.THSpareNo1
                            Case 151
                                valueTowrite = transHeader.THSpareNo2
                            Case 152
                                valueTowrite = transHeader.THSpareNo3
                            Case 153
                                valueTowrite = transHeader.THSpareDate1
                            Case 154
                                valueTowrite = transHeader.THSpareDate2
                            Case 155
                                valueTowrite = transHeader.THSpareDate3
                            Case 238 ' status
                                valueTowrite = transHeader.THEdStatus
                            Case 239 ' trans NO
                                ' The same DocNo that ExtractTransactions built from the
                                ' reference, the one ExtractTransHeader uses for tag 239.
                                valueTowrite = DocNo
                        End Select


                    End If

                    ' lookup oth values not contained in the data return but indirectly addressed.

                    If zt.TagContainsArrowInSheet Then
                        ' The lookup needs three things: an arrow on the tag in the sheet, a value
                        ' not marked as a formula, and a positive ConID.
                        If Not ISFORMULA Then
                            If CInt(zt.ConID) > 0 Then

                                ' numeric ?

                                If zt.DataTypeID = dataType.tInteger Then
                                    ' For integer tags, the text goes through
                                    ' ConvertStringToDouble before the lookup, so the value is
                                    ' handed over in numeric form rather than as raw text.
                                    valueTowrite = ConvertStringToDouble(valueTowrite)
                                End If

                                ' Receives the tag itself as well as the value, so the tag's own
                                ' settings can steer how the description is produced.
                                accLookup.GetCodeDescriptionIfNeedBe(valueTowrite, vp.Value)
                            End If
                        End If
                    End If
                    ' ---------------------------------------------------------------------------------------

                    If zt.EdDontExtractTo Then
                        ' Tags flagged EdDontExtractTo are written 26 columns to the right of
                        ' their own column. A tag in column 3 goes to column 29, leaving its own
                        ' column untouched.
                        templateStructure.RowExtractTagSet(vp.Value, valueTowrite, True, zt.ExcelColumnNo + 26)
                    Else
                        ' A 0 offset writes the value into the tag's own column.
                        templateStructure.RowExtractTagSet(vp.Value, valueTowrite, True, 0)
                    End If

                End If
            End If

            zt = Nothing

        Next

        ' On a single-line If, both statements after Then are conditional, so c only counts rows
        ' that were actually ended.
        If Not skipRow Then ExtractEndRow() : c = c + 1

        ' The stop check runs when the counter reaches frmStatusUpdateEvery, then resets to 0.
        ' With a setting of 10, the counter goes 0 to 10, so the check happens once every 11 rows.
        If frmStatusCount = windowManager.frmStatusUpdateEvery Then
            If windowManager.frmStatusIsStop() Then
                frmStatusCount = 0
                ' The counter is reset before returning so the next extraction starts a fresh
                ' cycle. The caller treats False as a request to stop.
                Return False
            End If
            frmStatusCount = 0
        Else
            frmStatusCount += 1
        End If

        ' Reached for every row that was not stopped, including rows where no tag had a column.
        Return True

    End Function

End Class
