''' <summary>
''' Loads the open sales-ledger transactions from Sage 200 into a sorted in-memory list, and finds
''' the one an incoming receipt should be allocated against. GetOutStandingBills first has the
''' nested outStandingTransClass read its matching criteria from the transaction sheet header. It
''' then empties the list and refills it from the transaction enquiry view, skipping customers whose
''' currency ID is not in the filter built from that header. findTrans walks the list in key order
''' and returns the first line that fits the chosen match field and tolerance. GetAllDataToString
''' renders the list as CSV, which writeAndShowDebtors saves and asks to open as a sheet.
''' </summary>
Public Class Sage200Import_TransReciptsMatcher



    ''' <summary>
    ''' Holds the matching criteria together with the list of outstanding lines. The criteria must
    ''' be set before findTrans runs, through getCriteriaFromSheet or through setTolerance and
    ''' setmatchByValue. Unset enum fields are 0, which means URN matching with Exact tolerance.
    ''' </summary>
    Public Class outStandingTransClass

        ''' <summary>
        ''' In findTrans, the members ending in Acc also require the line's AcCode to equal the
        ''' AcCode argument. OldestValueOnAccount compares only the account code and the amount.
        ''' </summary>
        Public Enum matchByValueEnum
            URN
            ref
            ref2
            userDef
            OldestValueOnAccount
            refAcc
            ref2Acc
            userDefAcc
        End Enum
        ''' <summary>
        ''' With Exact, the line's outstanding amount must equal the value being allocated. With
        ''' ExactAndLess, any line whose outstanding amount is at least that value is accepted, so a
        ''' smaller receipt can still match.
        ''' </summary>
        Public Enum matchToleranceEnum
            Exact
            ExactAndLess
        End Enum

        ''' <summary>
        ''' Starts at 1900-01-01 and is set to Now each time Clear empties the list.
        ''' </summary>
        Public dateLastRead As Date = DateSerial(1900, 1, 1)
        Public matchByValue As matchByValueEnum

        ''' <summary>
        ''' The name of a user field on the posted customer transaction. It is filled only in the
        ''' USER and USERACC modes, and when it is non-empty GetOutStandingBills reads that field
        ''' into each line's userDef.
        ''' </summary>
        Public matchByTHUserDefName As String = ""
        ''' <summary>
        ''' Readable label of the chosen match mode, set together with matchByValue.
        ''' </summary>
        Public matchByValueStr As String = ""
        Public matchTolerance As matchToleranceEnum
        Public matchByToleranceStr As String = ""
        ''' <summary>
        ''' Comma-separated list read from header tag 20. Its entries alternate: a currency code,
        ''' then a bank account that must use that currency.
        ''' </summary>
        Public bankAccountCode_List As String = ""
        ''' <summary>
        ''' Read from header tag 37 and used in place of the bank list when the cash book module is
        ''' not enabled. Its entries alternate between a currency code and a nominal code.
        ''' </summary>
        Public NomainlCodeIfNoCashBook_List As String = ""
        ''' <summary>
        ''' Grows by one "id," entry for each currency code validated in getCriteriaFromSheet.
        ''' GetOutStandingBills searches this text for each customer's currency ID.
        ''' </summary>
        Public CurrencyIDFilter_List As String = ""

        ''' <summary>
        ''' One outstanding sales-ledger transaction, copied from a TransactionEnquiryView row by
        ''' GetOutStandingBills.
        ''' </summary>
        Public Class outStandingTransLine
            Public EntryType As String = ""
            Public AcCodeAndNAme As String = ""
            Public AcCode As String = ""
            ''' <summary>
            ''' Compared directly with the value to allocate in findTrans. Lines where this rounds
            ''' to 0.00 or below are never matched.
            ''' </summary>
            Public OutStandingAmountInCurrency As Double = 0
            Public DocumentToBaseCurrencyRate As Double = 0


            Public DocumentGrossValue As Double = 0

            Public ref As String = ""
            Public ref2 As String = ""
            Public URN As String = ""
            Public userDef As String = ""


            Public TransDate As Date = DateSerial(1900, 1, 1)
            Public DueDateDate As Date = DateSerial(1900, 1, 1)

            Public CurrencyCode As String = ""
            Public CurrencyID As Long = 0
            Public SLPostedCustomerTranID As Long = 0

        End Class
        ''' <summary>
        ''' The key is the first six characters of "code, name", then the due date as yyyyMMdd, then
        ''' a running counter. Because SortedList keeps its keys ordered, iteration runs by account
        ''' prefix and then by earliest due date. That order decides which line findTrans picks
        ''' first. For a two-character code "A1", the prefix is "A1, Na", so it includes part of the
        ''' name.
        ''' </summary>
        Public lineList As New SortedList(Of String, outStandingTransLine)

        ''' <summary>
        ''' Reads the currency/bank (or nominal) list, the tolerance and the match mode from the
        ''' sheet header, and validates each one. On the first invalid value it shows a message and
        ''' returns False. It returns True when tag 20 is unmapped, leaving the criteria as they
        ''' were.
        ''' </summary>
        Public Function getCriteriaFromSheet() As Boolean
            ' A sales receipt on a transaction sheet (SR) has no receipts header: its caller sets the criteria.
            If Not transHeaderMappings.IsHeaderTagIDMapped(20) Then Return True

            ' LastErrorPosition2 records the current step, so a later error report can say where
            ' it happened.
            LastErrorPosition2 = "ImportHeaderValues THBankAccList"
            bankAccountCode_List = transHeaderMappings.GetHeaderCellValueByTagID(20)
            Dim msg As String = ""
            Dim currencyCheck As Boolean = True
            Dim curenyOfFirstItem As String = ""
            ' Whether the cash book is enabled decides which header list is used: the bank
            ' accounts from tag 20, or the nominal codes from tag 37.
            If Sage.Accounting.CashBook.CashBookModuleFactory.Factory.Fetch().Enabled Then


                ' Example: "GBP,BANK1,EUR,BANK2" splits into four entries. GBP and EUR are checked
                ' as currencies, and BANK1 and BANK2 as bank accounts. Empty entries from doubled
                ' commas are dropped, so they do not shift the alternation.
                Dim bankAccountList() As String = bankAccountCode_List.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                For Each bankAcCode As String In bankAccountList
                    If currencyCheck Then
                        ' Even positions hold currency codes. Each valid one adds its ID to the
                        ' filter and becomes the currency that the next bank account must use.
                        If acc.curDB.currency.validate(bankAcCode, msg) Then
                            Dim currencyIDStr As String = acc.curDB.currency.GetIDByName(bankAcCode)
                            Me.CurrencyIDFilter_List &= currencyIDStr & ","
                            curenyOfFirstItem = bankAcCode
                        Else
                            MsgBox("Invalid Currency code in Bank Account List '" & bankAcCode & "' in '" & bankAccountCode_List & "'", MsgBoxStyle.Critical, ApplicationName)
                            Return False
                        End If
                    Else
                        If acc.curDB.gl.lookup.bankAccount.validate(bankAcCode, msg, False) Then
                            ' A bank account is rejected when its currency code differs from the
                            ' currency entry just before it in the list.
                            If curenyOfFirstItem <> acc.curDB.gl.lookup.bankAccount.getBankCurrencyCodeByBankID(bankAcCode) Then
                                MsgBox("Invalid Currency assigned to Bank Account code in Bank Account List '" & bankAcCode & "' and '" & curenyOfFirstItem & "' in '" & bankAccountCode_List & "'", MsgBoxStyle.Critical, Globals.ApplicationName)
                                Return False
                            End If

                        Else
                            MsgBox("Invalid Bank Account code in Bank Account List '" & bankAcCode & "' in '" & bankAccountCode_List & "'", MsgBoxStyle.Critical, ApplicationName)
                            Return False
                        End If
                    End If

                    ' Flipping the flag after each entry is what makes the entries alternate
                    ' between the currency check and the account check.
                    currencyCheck = Not currencyCheck
                Next
            Else
                'no cash book
                LastErrorPosition2 = "ImportHeaderValues THNomList"
                NomainlCodeIfNoCashBook_List = transHeaderMappings.GetHeaderCellValueByTagID(37)

                Dim NomList() As String = Me.NomainlCodeIfNoCashBook_List.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                currencyCheck = True
                curenyOfFirstItem = ""
                For Each bankAcCode As String In NomList
                    If currencyCheck Then
                        If acc.curDB.currency.validate(bankAcCode, msg) Then
                            Dim currencyIDStr As String = acc.curDB.currency.GetIDByName(bankAcCode)

                            Me.CurrencyIDFilter_List &= currencyIDStr & ","
                            curenyOfFirstItem = bankAcCode
                        Else
                            MsgBox("Invalid Currency code in Nominal List '" & bankAcCode & "' in '" & Me.NomainlCodeIfNoCashBook_List & "'", MsgBoxStyle.Critical, ApplicationName)
                            Return False
                        End If
                    Else
                        ' Nominal codes are only validated, with no type restriction. Unlike bank
                        ' accounts, they are not compared against the preceding currency.
                        If acc.curDB.gl.validate(bankAcCode, msg, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") Then
                        Else
                            MsgBox("Invalid Nominal code in Nominal List '" & bankAcCode & "' in '" & Me.NomainlCodeIfNoCashBook_List & "'", MsgBoxStyle.Critical, ApplicationName)
                            Return False
                        End If
                    End If

                    currencyCheck = Not currencyCheck


                Next

            End If
            Dim SetMatchBy As String = ""
            Dim THTolerance As String = ""

            LastErrorPosition2 = "ImportHeaderValues THTolerance"
            THTolerance = transHeaderMappings.GetHeaderCellValueByTagID(25)
            ' Tolerance comes from tag 25 and must be "1" or "2". On failure the offending header
            ' cell is selected so the user can see it.
            If setTolerance(THTolerance) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                MsgBox("Invalid match by type in THTolerance", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If

            LastErrorPosition2 = "ImportHeaderValues THMatchBy"
            SetMatchBy = transHeaderMappings.GetHeaderCellValueByTagID(23)
            ' The match mode comes from tag 23. The same text is tested below to decide whether a
            ' user field name is also needed.
            If setmatchByValue(SetMatchBy) = False Then
                excelHelper.ActiveSheetSelectCellRange(transHeaderMappings.LastCellRef)

                MsgBox("Invalid match by type in THMatchBy", MsgBoxStyle.Critical, ApplicationName)
                Return False
            End If

            ' In USER and USERACC modes the user field name is read from header tag 11.
            If Left(SetMatchBy, 4) = "USER" Then
                matchByTHUserDefName = transHeaderMappings.GetHeaderCellValueByTagID(11)
            End If
            Return True

        End Function

        ''' <summary>
        ''' Maps "1" to Exact and "2" to ExactAndLess and sets the label. Any other text, including
        ''' "", returns False and leaves the current tolerance unchanged.
        ''' </summary>
        Public Function setTolerance(ByVal THTolerance As String) As Boolean
            Select Case THTolerance
                Case "1"
                    matchTolerance = matchToleranceEnum.Exact
                    matchByToleranceStr = "Exact"
                    Return True
                Case "2"
                    matchTolerance = matchToleranceEnum.ExactAndLess
                    matchByToleranceStr = "Exact And Anything less"
                    Return True

                Case Else

            End Select
            Return False
        End Function


        ''' <summary>
        ''' Maps the sheet keywords to match modes, with "MANUAL" meaning URN. The keywords are
        ''' compared as written. An unknown keyword returns False and leaves matchByValue and its
        ''' label unchanged.
        ''' </summary>
        Public Function setmatchByValue(ByVal t As String) As Boolean
            Select Case t
                Case "MANUAL"
                    matchByValue = matchByValueEnum.URN
                    matchByValueStr = "URN (Manual allocation)"
                    Return True
                Case "VALUE"
                    Me.matchByValue = matchByValueEnum.OldestValueOnAccount
                    matchByValueStr = "Account Oldest Matching Value"
                    Return True
                Case "REF"
                    matchByValue = matchByValueEnum.ref
                    matchByValueStr = "Reference"
                    Return True
                Case "REF2"
                    matchByValue = matchByValueEnum.ref2
                    matchByValueStr = "Reference2"
                    Return True
                Case "USER"
                    matchByValue = matchByValueEnum.userDef
                    matchByValueStr = "User Defined"
                    Return True
                Case "REFACC"
                    matchByValue = matchByValueEnum.refAcc
                    matchByValueStr = "Reference and Account Code"
                    Return True
                Case "REF2ACC"
                    matchByValue = matchByValueEnum.ref2Acc
                    matchByValueStr = "Reference2 and Account Code"
                    Return True
                Case "USERACC"
                    matchByValue = matchByValueEnum.userDefAcc
                    matchByValueStr = "User Defined and Account Code"
                    Return True

                Case Else

            End Select
            Return False
        End Function
        ''' <summary>
        ''' Scans lineList in key order and returns the first line with a positive outstanding
        ''' amount that meets the match mode and the tolerance. It returns Nothing if no line
        ''' qualifies. The returned line stays in the list.
        ''' </summary>
        Public Function findTrans(ByVal MatchValue As String, ByVal AcCode As String, ByVal ValueToAllocateInBase As Double) As outStandingTransLine
            Dim rec As outStandingTransLine = Nothing
            ' An empty match value returns Nothing straight away, whatever the mode. This includes
            ' OldestValueOnAccount, even when AcCode is given.
            If MatchValue = "" Then
                'trans line has nothing to match so no point is searching
                Return Nothing
            End If

            ' The reference-based modes accept either the raw match value or this formatDocNo form
            ' of it. URN and account matching use only the raw value.
            Dim matchvalueCheckAgainst As String = acc.curDB.transaction.formatDocNo(MatchValue)
            For Each item As KeyValuePair(Of String, outStandingTransLine) In lineList
                Dim x As outStandingTransLine = item.Value
                ' Rounding to two places means a residue such as 0.004 counts as settled. Credit
                ' balances (negative amounts) are skipped as well.
                If Math.Round(x.OutStandingAmountInCurrency, 2) > 0 Then
                    Select Case matchByValue
                        Case matchByValueEnum.URN
                            Select Case matchTolerance
                                Case matchToleranceEnum.Exact
                                    ' Example: with Exact, a line with 100.00 outstanding matches
                                    ' only a value of 100.00. With ExactAndLess, it also matches
                                    ' 60.00.
                                    If x.URN = MatchValue And x.OutStandingAmountInCurrency = ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                                Case matchToleranceEnum.ExactAndLess
                                    If x.URN = MatchValue And x.OutStandingAmountInCurrency >= ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                            End Select
                        Case matchByValueEnum.OldestValueOnAccount

                            Select Case matchTolerance
                                Case matchToleranceEnum.Exact
                                    ' When no account code is supplied, the match value itself is
                                    ' used as the account code. Since keys sort by due date within
                                    ' an account prefix, the earliest-due line of that amount
                                    ' wins.
                                    If AcCode <> "" Then
                                        If x.AcCode = AcCode And x.OutStandingAmountInCurrency = ValueToAllocateInBase Then
                                            rec = item.Value
                                            Exit For
                                        End If
                                    Else
                                        If x.AcCode = MatchValue And x.OutStandingAmountInCurrency = ValueToAllocateInBase Then
                                            rec = item.Value
                                            Exit For
                                        End If
                                    End If
                                Case matchToleranceEnum.ExactAndLess
                                    If AcCode <> "" Then
                                        If x.AcCode = AcCode And x.OutStandingAmountInCurrency >= ValueToAllocateInBase Then
                                            rec = item.Value
                                            Exit For
                                        End If
                                    Else
                                        If x.AcCode = MatchValue And x.OutStandingAmountInCurrency >= ValueToAllocateInBase Then
                                            rec = item.Value
                                            Exit For
                                        End If
                                    End If

                            End Select
                        Case matchByValueEnum.ref
                            Select Case matchTolerance
                                Case matchToleranceEnum.Exact
                                    ' In ref mode only the reference and the amount are compared,
                                    ' so the first line by key order across all accounts is taken.
                                    If (x.ref = MatchValue Or x.ref = matchvalueCheckAgainst) And x.OutStandingAmountInCurrency = ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                                Case matchToleranceEnum.ExactAndLess
                                    If (x.ref = MatchValue Or x.ref = matchvalueCheckAgainst) And x.OutStandingAmountInCurrency >= ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                            End Select
                        Case matchByValueEnum.ref2
                            Select Case matchTolerance
                                Case matchToleranceEnum.Exact
                                    If (x.ref2 = MatchValue Or x.ref2 = matchvalueCheckAgainst) And x.OutStandingAmountInCurrency = ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                                Case matchToleranceEnum.ExactAndLess
                                    If (x.ref2 = MatchValue Or x.ref2 = matchvalueCheckAgainst) And x.OutStandingAmountInCurrency >= ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                            End Select
                        Case matchByValueEnum.userDef
                            Select Case matchTolerance
                                Case matchToleranceEnum.Exact
                                    If (x.userDef = MatchValue Or x.userDef = matchvalueCheckAgainst) And x.OutStandingAmountInCurrency = ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                                Case matchToleranceEnum.ExactAndLess
                                    ' Same test as the Exact branch, but the amount condition is
                                    ' split into a nested If and uses at least instead of equal.
                                    If (x.userDef = MatchValue Or x.userDef = matchvalueCheckAgainst) Then
                                        If x.OutStandingAmountInCurrency >= ValueToAllocateInBase Then
                                            rec = item.Value
                                            Exit For
                                        End If
                                    End If
                            End Select
                        Case matchByValueEnum.refAcc
                            Select Case matchTolerance
                                Case matchToleranceEnum.Exact
                                    ' The Acc variants add an exact account-code comparison. An
                                    ' empty AcCode argument can therefore only match lines whose
                                    ' AcCode is also empty.
                                    If (x.ref = MatchValue Or x.ref = matchvalueCheckAgainst) And x.AcCode = AcCode And x.OutStandingAmountInCurrency = ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                                Case matchToleranceEnum.ExactAndLess
                                    If (x.ref = MatchValue Or x.ref = matchvalueCheckAgainst) And x.AcCode = AcCode And x.OutStandingAmountInCurrency >= ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                            End Select
                        Case matchByValueEnum.ref2Acc
                            Select Case matchTolerance
                                Case matchToleranceEnum.Exact
                                    If (x.ref2 = MatchValue Or x.ref2 = matchvalueCheckAgainst) And x.AcCode = AcCode And x.OutStandingAmountInCurrency = ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                                Case matchToleranceEnum.ExactAndLess
                                    If (x.ref2 = MatchValue Or x.ref2 = matchvalueCheckAgainst) And x.AcCode = AcCode And x.OutStandingAmountInCurrency >= ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                            End Select
                        Case matchByValueEnum.userDefAcc
                            Select Case matchTolerance
                                Case matchToleranceEnum.Exact
                                    If (x.userDef = MatchValue Or x.userDef = matchvalueCheckAgainst) And x.AcCode = AcCode And x.OutStandingAmountInCurrency = ValueToAllocateInBase Then
                                        rec = item.Value
                                        Exit For
                                    End If
                                Case matchToleranceEnum.ExactAndLess
                                    If (x.userDef = MatchValue Or x.userDef = matchvalueCheckAgainst) Then
                                        If x.OutStandingAmountInCurrency >= ValueToAllocateInBase And x.AcCode = AcCode Then
                                            rec = item.Value
                                            Exit For
                                        End If
                                    End If
                            End Select


                    End Select
                End If
            Next

            ' rec remains Nothing unless a branch above assigned it before leaving the loop.
            Return rec

        End Function


        Public Function formatNoWithLeadingZero()

        End Function
        ''' <summary>
        ''' Builds a CSV text with one header row and one row per line, in key order. Every value is
        ''' wrapped in double quotes. The "AcCode" column carries the combined code-and-name text.
        ''' </summary>
        Public Function GetAllDataToString() As String

            Dim sb As New System.Text.StringBuilder

            sb.AppendLine("""EntryType"",""SLPostedCustomerTranID"",""URN"",""AcCode"",""Out"",""Date"",""Due Date"",""Ref"",""Ref2"",""userDef"",""CurrencyCode"",""DocumentToBaseCurrencyRate""")
            For Each item As KeyValuePair(Of String, outStandingTransLine) In lineList
                Dim li As outStandingTransLine = item.Value
                sb.AppendLine("""" & li.EntryType & """,""" & li.SLPostedCustomerTranID & """,""" & li.URN & """,""" & li.AcCodeAndNAme & """,""" & li.OutStandingAmountInCurrency & """,""" & li.TransDate & """,""" & li.DueDateDate & """,""" & li.ref & """,""" & li.ref2 & """,""" & li.userDef & """,""" & li.CurrencyCode & """,""" & li.DocumentToBaseCurrencyRate & """")
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' SortedList.Add throws if the key is already present. Callers must supply unique keys;
        ''' GetOutStandingBills ensures this with its running counter.
        ''' </summary>
        Public Sub addItem(ByVal key As String, ByVal rec As outStandingTransLine)
            lineList.Add(key, rec)

        End Sub
        ''' <summary>
        ''' Empties the list and stamps dateLastRead. The criteria fields and CurrencyIDFilter_List
        ''' are not touched here.
        ''' </summary>
        Public Sub Clear()
            dateLastRead = Now
            lineList.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' The single criteria-and-lines holder that this instance fills and searches.
    ''' </summary>
    Public outStandingTrans As New outStandingTransClass
    ''' <summary>
    ''' Refreshes outStandingTrans from the sales ledger, optionally for one customer reference. It
    ''' returns False only when reading the criteria fails. A stop requested by the user still
    ''' returns True with the lines loaded so far.
    ''' </summary>
    Public Function GetOutStandingBills(Optional AccountCode As String = "") As Boolean
        Dim result As Boolean = False

        ' Criteria are read before the list is cleared, so a failed header check returns False and
        ' leaves the previous list in place.
        If outStandingTrans.getCriteriaFromSheet() = False Then
            Exit Function
        End If


        outStandingTrans.Clear()


        ' Copied once, so that every row reads the same user field name.
        Dim userDef As String = outStandingTrans.matchByTHUserDefName
        Dim Ec As Long = 0
        Dim AcRef As String = ""
        Dim AcCode As String = ""
        Dim currencyCode As String = ""
        Dim lastCustomerID As Long = 0
        Dim currencyID As Long = 0
        Dim mTranID As Long = 0

        Dim count As Long = 0

        Dim loaded As Boolean = False
        Dim docGrossValue As Double = 0

        Dim view As New Sage.Accounting.SalesLedger.Views.TransactionEnquiryViews

        ' Filtering on FullSettlementDate equal to Nothing restricts the view to transactions that
        ' have not been fully settled.
        Dim fil As New Sage.ObjectStore.Filter
        fil.Name = "FullSettlementDate"
        fil.FilterOperator = Sage.Common.Data.FilterOperator.Equal
        fil.Value = Nothing
        view.Query.Filters.Add(fil)

        ' With an account code, the view is further limited to the customer whose Reference equals
        ' it.
        If AccountCode <> "" Then

            Dim filtAc As New Sage.ObjectStore.Filter
            filtAc.Name = "Reference"
            filtAc.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            filtAc.Value = AccountCode
            view.Query.Filters.Add(filtAc)
        End If

        For Each x As Sage.Accounting.SalesLedger.Views.TransactionEnquiryView In view


            ' Rows with nothing outstanding, or with an entry type of 3 or below, are ignored.
            ' They are also not counted toward the progress interval.
            If x.DocumentOutstandingValue <> 0 And x.EntryType > 3 Then

                ' Customer details are looked up only when the customer ID changes from the
                ' previous row. Consecutive rows for one customer reuse the cached reference, name
                ' and currency.
                If CType(lastCustomerID, Sage.Common.Data.DbKey) <> x.CustomerID Then
                    If acc.curDB.customer.GetRecordDbKey(CLng(x.CustomerID)) Then
                        With acc.curDB.customer.rec
                            AcRef = .Reference & ", " & .Name
                            AcCode = .Reference
                            currencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID)
                            currencyID = .SYSCurrencyID

                            loaded = False
                            ' loaded = True here means "skip". A customer whose currency ID does
                            ' not occur in the filter text has none of its rows added, until a row
                            ' for a different customer is reached.
                            If InStr(outStandingTrans.CurrencyIDFilter_List, CStr(currencyID), CompareMethod.Text) = 0 Then
                                loaded = True


                            End If

                        End With
                    End If
                    lastCustomerID = CLng(x.CustomerID)
                End If
                docGrossValue = x.DocumentGrossValue
                If loaded = False Then
                    Dim out As New outStandingTransClass.outStandingTransLine
                    ' The counter at the end keeps keys unique when two transactions share an
                    ' account prefix and due date. Because the counter is appended as plain text,
                    ' it sorts as text within that pair.
                    Dim key As String = Left(AcRef, 6) & Format(x.DueDate, "yyyyMMdd") & mTranID

                    out.AcCodeAndNAme = AcRef
                    out.AcCode = AcCode
                    out.DocumentGrossValue = docGrossValue
                    out.CurrencyCode = currencyCode
                    out.CurrencyID = currencyID

                    out.DocumentToBaseCurrencyRate = x.DocumentToBaseCurrencyRate
                    out.DueDateDate = x.DueDate
                    out.OutStandingAmountInCurrency = x.DocumentOutstandingValue
                    out.ref = x.InstrumentNo
                    out.ref2 = x.SecondReferenceNo
                    out.TransDate = x.InstrumentDate
                    out.URN = x.URN
                    out.SLPostedCustomerTranID = CLng(x.SLPostedCustomerTranDbKey)
                    If userDef <> "" Then
                        LastErrorPosition2 = "Reading user field '" & userDef & "' in table SLPostedCustomerTran"

                        ' Reads the named user field from the view row. A field name that is not
                        ' on the row fails here, and LastErrorPosition2 names the field involved.
                        out.userDef = CStr(x.Fields(userDef).Value)
                    End If

                    Dim EC2 As String

                    ' Turns the ledger entry type into the text shown in the EntryType column.
                    ' Types not listed become "N/A".
                    Select Case x.EntryType

                        Case Sage.Accounting.TradingAccountEntryTypeEnum.TradingAccountEntryTypeDeleted
                            EC2 = "Deleted"
                        Case Sage.Accounting.TradingAccountEntryTypeEnum.TradingAccountEntryTypeReceipt
                            EC2 = "Reciept"
                        Case Sage.Accounting.TradingAccountEntryTypeEnum.TradingAccountEntryTypePayment
                            EC2 = "Payment"
                        Case Sage.Accounting.TradingAccountEntryTypeEnum.TradingAccountEntryTypeTransfer
                            EC2 = "Not Used"
                        Case Sage.Accounting.TradingAccountEntryTypeEnum.TradingAccountEntryTypeInvoice
                            EC2 = "Invoice"
                        Case Sage.Accounting.TradingAccountEntryTypeEnum.TradingAccountEntryTypeCreditNote
                            EC2 = "Credit Note"
                        Case Sage.Accounting.TradingAccountEntryTypeEnum.TradingAccountEntryTypeOpeningBalanceInvoice
                            EC2 = "O/B Invoice"
                        Case Sage.Accounting.TradingAccountEntryTypeEnum.TradingAccountEntryTypeOpeningBalanceCreditNote
                            EC2 = "O/B Credit Note"
                        Case Else
                            EC2 = "N/A"
                    End Select

                    out.EntryType = EC2
                    If userDef <> "" Then
                        LastErrorPosition2 = "Trying to read user defines '" & userDef & "' in table SLPostedCustomerTran"

                        ' The field's ToString result assigned here is the userDef that the line
                        ' keeps when added.
                        out.userDef = x.Fields(userDef).ToString()
                    End If
                    outStandingTrans.addItem(key, out)
                    ' Advanced only when a line is actually added, so it also counts the lines
                    ' shown in the progress message.
                    mTranID += 1
                End If
                Ec += 1

                ' Every 50 counted rows, the status window is updated and checked for a stop
                ' request. Stopping leaves the loop with a partly filled list.
                If Ec = 50 Then
                    Ec = 0
                    windowManager.frmStatusUpdate("Outstanding Transactions " & mTranID, "")
                    If windowManager.frmStatusIsStop() = True Then
                        Exit For

                    End If
                End If

            End If

        Next
        ' On a development machine, the loaded list is also dumped as CSV for inspection.
        If runningOnDevMachine Then
            Tools.file.WriteTextToFile("C: \out.txt", outStandingTrans.GetAllDataToString, -1, -1)
        End If


        result = True

        Return result

    End Function
    ''' <summary>
    ''' Writes the current list to DebtorsList.csv in the local working directory, then sends an
    ''' OpenSheet command for that file. It reads the list from the Sage200receiptsMatcher instance
    ''' rather than from Me.
    ''' </summary>
    Public Sub writeAndShowDebtors()
        Dim file As String = settings.LocalWokingDirectory & "\DebtorsList.csv"

        Tools.file.WriteTextToFile(file, Sage200receiptsMatcher.outStandingTrans.GetAllDataToString, -1, -1)
        message.sendCommand("OpenSheet", file, "", "", "")

    End Sub
End Class
