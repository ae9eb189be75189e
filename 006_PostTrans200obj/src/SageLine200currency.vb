Imports Sage.Accounting.SystemManager
''' <summary>
''' Caches every Sage currency by ISO code on first use and answers validation, rate and id lookups
''' from that cache. Call ResetAllCache to pick up changes made in Sage.
''' </summary>
Public Class SageLine200currency
    ' Separated the Currency File so I could get at ids
    ' v7.0 For Sage Edition we need to get this from the Sage Edition

    'Dictionary is <description, SageLine50curRec>
    Public list As New System.Collections.Generic.Dictionary(Of String, SageLine50curRec)
    ''' <summary>
    ''' LoadRecsIfNeedBe fills this with SYSCurrencyID as the key and the ISO code as the value, so
    ''' id lookups go through here and then into list.
    ''' </summary>
    Private idIndex As New storeLongIndex ' key is ID, value is the nom code sortstring
    Private BaseCurrency As String = "" ' we store the base currencies here - later we use it to save lookups.
    Private EuroCurrency As String = ""

    'defaults record
    Public defaults As New SageLine50curDef

    ''' <summary>
    ''' Both caches must be cleared together. The next lookup finds list empty and reloads from
    ''' Sage.
    ''' </summary>
    Public Sub ResetAllCache()
        list.Clear()
        idIndex.ResetAllCache()
    End Sub

    ''' <summary>
    ''' Keys use the dictionary's default case-sensitive comparer, so the code must match exactly.
    ''' On failure the message lists every cached code in load order, e.g. codes A and B give
    ''' "...Valid codes are:A, B".
    ''' </summary>
    Public Function validate(ByVal CellValue As String, ByRef DataErrorText As String) As Boolean
        LoadRecsIfNeedBe()
        validate = list.ContainsKey(CellValue)
        If Not validate Then
            DataErrorText = "Currency Code is invalid.  Valid codes are:"
            Dim keyCount As Long = 0
            For Each kvp As KeyValuePair(Of String, SageLine50curRec) In list
                If keyCount > 0 Then
                    DataErrorText = DataErrorText & ", " & kvp.Key
                Else
                    DataErrorText = DataErrorText & kvp.Key
                End If
                keyCount = keyCount + 1
            Next
        End If
    End Function

    ''' <summary>
    ''' Multiplies by the rate of ToCurrencyCode, and first divides by the rate of FromCurrencyCode when
    ''' that differs from BaseCurrency. With a To rate of 1.25, 100 becomes 125; with a From rate of
    ''' 2 as well, 100 becomes 62.5. An unknown code yields a rate of -1, which flips the sign of the
    ''' result.
    ''' </summary>
    Public Function convert(ByVal valToConvert As Double, ByVal ToCurrencyCode As String, Optional ByVal FromCurrencyCode As String = "") As Double
        LoadRecsIfNeedBe()
        convert = valToConvert
        'If currency code is blank, this is assumed to be the base, so it's value is 1, so no need to convert
        If FromCurrencyCode = "" Then FromCurrencyCode = BaseCurrency
        ' Equal codes return the amount untouched, before any rate lookup.
        If FromCurrencyCode = ToCurrencyCode Then
            convert = valToConvert
        Else
            If FromCurrencyCode <> BaseCurrency Then
                convert = convert / GetOneUnitBaseEquals(FromCurrencyCode)
            End If
            convert = convert * GetOneUnitBaseEquals(ToCurrencyCode)
        End If
    End Function

    ''' <summary>
    ''' This Function accepts an ISOcode and returns a recordset for cross currency invoice
    ''' </summary>
    ''' <param name="code"></param>
    ''' <returns></returns>
    Public Function getObjByISOcode(ByVal code As String) As Sage.Accounting.SystemManager.FinancialCurrency
        Dim tmpID As Long

        LoadRecsIfNeedBe()
        ' First get the currency ID from our index
        tmpID = idIndex.GetIDbyCode(code)
        getObjByISOcode = Nothing
        ' Only ids above zero are queried, otherwise the result stays Nothing. The currency object
        ' is read live from Sage, not from the cache.
        If tmpID > 0 Then
            Dim c As Sage.Accounting.SystemManager.FinancialCurrencies = Sage.Accounting.SystemManager.FinancialCurrenciesFactory.Factory.CreateNew()
            c.Query.Filters.Add(New Sage.ObjectStore.Filter("SYSCurrencyID", tmpID))
            getObjByISOcode = c.First
        End If
    End Function

    Private Sub LoadRecsIfNeedBe()
        ' The cache counts as loaded once it holds any record. With no currencies in Sage, every
        ' call queries again.
        If list.Count > 0 Then Exit Sub ' already got it
        If DebugTimings Then LogStart()
        Dim res As Long = 0
        Dim c As Sage.Accounting.SystemManager.FinancialCurrencies
        Dim cm As Sage.Accounting.SystemManager.FinancialCurrency
        Dim it As System.Collections.IEnumerator = Nothing
        c = FinancialCurrenciesFactory.Factory.CreateNew()
        Try
            it = c.GetEnumerator
            While it.MoveNext = True
                cm = it.Current
                'currency
                Dim r As New SageLine50curRec
                With r
                    .Code = cm.CurrencyISOCode.Code  'ISOCurrencyCode.Code
                    .Name = cm.Name
                    .symbol = cm.Symbol
                    .SYSCurrencyID = cm.SYSCurrencyID
                    ' An ExchangeRateType of zero takes the rates held on the currency record. Any
                    ' other value marks the currency period-based and stores the latest rate as of
                    ' load time. GetOneUnitBaseEquals and GetOneEuroEquals read period rates again
                    ' from Sage, but GetRate, getCurrencyDetailsByID and the purchase filter in
                    ' SearchForTyedSoFar use this snapshot.
                    If cm.ExchangeRateType = 0 Then
                        .OneUnitBaseEquals = cm.CoreCurrencyRate
                        .OneEuroEquals = cm.EuroCurrencyRate
                    Else
                        .isPeriodBased = True
                        .OneUnitBaseEquals = cm.GetLatestCurrencyRate(Sage.Accounting.EnumExchangeCurrencyType.CoreCurrency, Now, cm.ExchangeRateType).CurrencyRate
                        .OneEuroEquals = cm.GetLatestCurrencyRate(Sage.Accounting.EnumExchangeCurrencyType.EuroCurrency, Now, cm.ExchangeRateType).CurrencyRate

                    End If
                End With
                ' With duplicate ISO codes only the first record is kept.
                If Not list.ContainsKey(r.Code) Then list.Add(r.Code, r)
                idIndex.add(cm.SYSCurrencyID, r.Code)   'WARNING - This can overwrite
                res = res + 1
            End While
        Finally
            ' The enumerator is disposed even if reading a currency throws. Records added before
            ' the failure stay in list, so later calls treat the cache as loaded until
            ' ResetAllCache.
            If TypeOf it Is IDisposable Then TryCast(it, IDisposable).Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 for a blank code or one not in the cache, and 0 when a period-based currency is
    ''' no longer found in Sage; otherwise it returns a rate. A non-period currency always gets the
    ''' cached rate, whatever TransactionDate is.
    ''' </summary>
    Public Function GetOneUnitBaseEquals(ByVal Code As String, Optional ByVal TransactionDate As Date = #12/30/1899#) As Double
        Dim s As String = ""
        GetOneUnitBaseEquals = -1
        'If the code is specified as blank, don't do any conversion and assume a value of one
        If Code = "" Then Exit Function
        LoadRecsIfNeedBe()
        Dim r As SageLine50curRec
        If list.ContainsKey(Code) Then
            r = list.Item(Code)
            If Not IsNothing(r) Then
                If Not r.isPeriodBased Then
                    GetOneUnitBaseEquals = r.OneUnitBaseEquals
                Else
                    Dim CurrencyDetails As Sage.Accounting.SystemManager.FinancialCurrencies
                    CurrencyDetails = Sage.Accounting.SystemManager.FinancialCurrenciesFactory.Factory.CreateNew()
                    Dim Filter As Sage.ObjectStore.Filter = New Sage.ObjectStore.Filter
                    Filter.Name = "SYSCurrencyID"
                    Filter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
                    Filter.Value = r.SYSCurrencyID
                    CurrencyDetails.Query.Filters.Add(Filter)
                    Dim SelectedCurrency As Sage.Accounting.SystemManager.FinancialCurrency = CurrencyDetails.First
                    If Not IsNothing(SelectedCurrency) Then
                        ' #12/30/1899# is the optional parameter's default, so a caller passing no
                        ' date gets the latest rate as of now.
                        If TransactionDate = #12/30/1899# Then
                            TransactionDate = Now()
                        End If
                        GetOneUnitBaseEquals = SelectedCurrency.GetLatestCurrencyRate(Sage.Accounting.EnumExchangeCurrencyType.CoreCurrency, TransactionDate, SelectedCurrency.ExchangeRateType).CurrencyRate
                    Else
                        GetOneUnitBaseEquals = 0
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same return values as GetOneUnitBaseEquals. A non-period currency returns its cached
    ''' OneUnitBaseEquals; only period-based currencies are read with the euro rate type.
    ''' </summary>
    Public Function GetOneEuroEquals(ByVal Code As String, Optional ByVal TransactionDate As Date = #12/30/1899#) As Double
        ' v6.0 use the system cache table
        ' now revert to old code - for us to get euro amount we can use core exchange rate against euro
        ' Version 2015.R2 introduced euro currencies that did not work with old code so need to work out euro value another way

        Dim s As String = ""
        GetOneEuroEquals = -1
        'If the code is specified as blank, don't do any conversion and assume a value of one
        If Code = "" Then Exit Function
        LoadRecsIfNeedBe()
        Dim r As SageLine50curRec
        If list.ContainsKey(Code) Then
            r = list.Item(Code)
            If Not IsNothing(r) Then
                If Not r.isPeriodBased Then
                    GetOneEuroEquals = r.OneUnitBaseEquals
                Else
                    Dim CurrencyDetails As Sage.Accounting.SystemManager.FinancialCurrencies
                    CurrencyDetails = Sage.Accounting.SystemManager.FinancialCurrenciesFactory.Factory.CreateNew()
                    Dim Filter As Sage.ObjectStore.Filter = New Sage.ObjectStore.Filter
                    Filter.Name = "SYSCurrencyID"
                    Filter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
                    Filter.Value = r.SYSCurrencyID
                    CurrencyDetails.Query.Filters.Add(Filter)
                    Dim SelectedCurrency As Sage.Accounting.SystemManager.FinancialCurrency = CurrencyDetails.First
                    If Not IsNothing(SelectedCurrency) Then
                        If TransactionDate = #12/30/1899# Then
                            TransactionDate = Now()
                        End If
                        GetOneEuroEquals = SelectedCurrency.GetLatestCurrencyRate(Sage.Accounting.EnumExchangeCurrencyType.EuroCurrency, TransactionDate, SelectedCurrency.ExchangeRateType).CurrencyRate
                    Else
                        GetOneEuroEquals = 0
                    End If
                End If
            End If
        End If

    End Function

    Public Function GetName(ByVal Code As String) As String
        GetName = "#INVALID"
        If Code = "" Then Exit Function
        LoadRecsIfNeedBe()
        Dim r As SageLine50curRec
        If list.ContainsKey(Code) Then
            r = list.Item(Code)
            If Not IsNothing(r) Then
                GetName = r.Name
            End If
        End If
    End Function

    ''' <summary>
    ''' The Double rate is returned as text. "#INVALID" means a blank or unknown code.
    ''' </summary>
    Public Function GetRate(ByVal Code As String) As String
        GetRate = "#INVALID"
        If Code = "" Then Exit Function
        LoadRecsIfNeedBe()
        Dim r As SageLine50curRec
        If list.ContainsKey(Code) Then
            r = list.Item(Code)
            If Not IsNothing(r) Then
                GetRate = r.OneUnitBaseEquals
            End If
        End If
    End Function

    ''' <summary>
    ''' idIndex was filled with ISO codes, so the argument is matched against those codes.
    ''' </summary>
    Public Overridable Function GetIDByName(ByVal Name As String) As Long
        ' v7.0 For Sage Edition this value needs to be loaded from Sage otherwise queries fail
        LoadRecsIfNeedBe()
        GetIDByName = 0
        GetIDByName = idIndex.GetIDbyCode(Name)
    End Function

    Public Function GetNameByID(ByVal ID) As String
        ' v7.0 For Sage Edition this value needs to be loaded from Sage otherwise queries fail
        Dim code As String
        LoadRecsIfNeedBe()
        GetNameByID = "#INVALID"
        ' GetCode gives "#INVALID" for an unknown id. The code is then checked against list as
        ' well.
        code = idIndex.GetCode(ID)
        If code <> "#INVALID" Then
            If list.ContainsKey(code) Then
                GetNameByID = list.Item(code).Name
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True and fills the ByRef arguments only for a known id; otherwise they keep the
    ''' caller's values. ExchangeRate is the rate cached at load time, not a dated rate.
    ''' </summary>
    Public Function getCurrencyDetailsByID(ByVal ID As Long, ByRef ExchangeRate As Double, ByRef Symbol As String, ByRef CurCode As String, ByRef Name As String) As Boolean
        ' return true if found valid currency ID
        ' v7.0 For Sage Edition this value needs to be loaded from Sage otherwise queries fail
        Dim code As String
        LoadRecsIfNeedBe()
        getCurrencyDetailsByID = False
        code = idIndex.GetCode(ID)
        If code <> "#INVALID" Then
            If list.ContainsKey(code) Then
                ' got it
                getCurrencyDetailsByID = True
                With list.Item(code)
                    Symbol = .symbol
                    CurCode = code
                    ExchangeRate = .OneUnitBaseEquals
                    Name = .Name
                End With
            End If
        End If
    End Function
    Public Function GetCodeAndNameByID(ByVal ID) As String
        ' v7.0 For Sage Edition this value needs to be loaded from Sage otherwise queries fail
        Dim code As String
        LoadRecsIfNeedBe()
        GetCodeAndNameByID = "#INVALID"
        code = idIndex.GetCode(ID)
        If code <> "#INVALID" Then
            If list.ContainsKey(code) Then
                GetCodeAndNameByID = code & ", " & list.Item(code).Name
            End If
        End If
    End Function

    Public Function GetSymbolByID(ByVal ID) As String
        Dim code As String
        LoadRecsIfNeedBe()
        GetSymbolByID = "#INVALID"
        code = idIndex.GetCode(ID)
        If code <> "#INVALID" Then
            If list.ContainsKey(code) Then
                GetSymbolByID = list.Item(code).symbol
            End If
        End If
    End Function

    Public Function GetCodeByID(ByVal ID) As String
        Dim code As String
        LoadRecsIfNeedBe()
        GetCodeByID = "#INVALID"
        code = idIndex.GetCode(ID)
        If code <> "#INVALID" Then
            If list.ContainsKey(code) Then
                GetCodeByID = code
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns "" when nothing is typed, nothing matches or the list is cancelled. A single match
    ''' is returned without showing the list. With andReturnCommaName the result is "code, name".
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal filterECVAT As Boolean = False, Optional ByVal returnForPurchase As Boolean = False) As String
        ' for Gold need to return both name and code for currency code if AMLs active also check for the ECVAT Module being active if necessary
        ' NC2 For purchase returning it, we filter out stuff with a value, for sales we filter out for symbol
        Dim ret As String = ""
        Dim forceDisplay As Boolean = False
        Dim forceComplete As Boolean = False
        ' Allow search on  * to show all including inactive records
        Call settings.ShouldDoAFullNameSearch(TyedSoFar, forceDisplay, forceComplete)
        If TyedSoFar = "" And forceDisplay = False Then
            'don't bother searching as a blank name will probably match too many records
            Return ret
        End If
        ' The loop body runs once. Refresh clears the cache and jumps to the label at the loop
        ' end, which reloads the currencies and rebuilds the list.
        Do While True
            LoadRecsIfNeedBe()
            Dim DataFormModule As New frmDisplayList2Col
            DataFormModule.ListViewBox.Items.Clear()
            Dim lvi As System.Windows.Forms.ListViewItem
            Dim sb As String = ""
            Dim strOutput As String = ""
            Dim NumFound As Long = 0
            Dim firstValueCode As String = ""

            Dim filtLen = Len(TyedSoFar)
            Dim Tt As String = UCase(TyedSoFar)

            For Each kvp As KeyValuePair(Of String, SageLine50curRec) In list
                Dim as1 As String = ""
                sb = kvp.Value.Name
                Dim Display As Boolean = False
                Dim okToDisplay As Boolean = False
                If forceDisplay Then
                    Display = True
                Else
                    as1 = kvp.Key
                    ' A match is a key starting with the upper-cased text, a key equal to "T" plus
                    ' that text, or a name containing it in any case. The key itself is not
                    ' upper-cased, so only upper-case key prefixes match: typing "eu" makes Tt
                    ' "EU", which matches a key beginning EU.
                    If (Left(as1, filtLen) = Tt) Or (as1 = "T" & Tt) Or (InStr(UCase(sb), Tt, CompareMethod.Text) > 0) Then
                        Display = True
                    End If
                End If
                ' With filterECVAT, purchase lists keep only currencies whose cached rate is
                ' non-zero. Sales lists keep only currencies with a non-empty symbol.
                If filterECVAT Then
                    If Display Then
                        If returnForPurchase Then
                            okToDisplay = (kvp.Value.OneUnitBaseEquals <> 0)
                        Else
                            okToDisplay = (kvp.Value.symbol <> "")
                        End If
                    End If
                Else
                    okToDisplay = True
                End If
                If Display And okToDisplay Then
                    If NumFound = 0 Then firstValueCode = kvp.Key
                    lvi = New System.Windows.Forms.ListViewItem
                    lvi.Text = kvp.Key
                    lvi.SubItems.Add(sb)
                    If NumFound = 0 Then lvi.Selected = True
                    DataFormModule.ListViewBox.Items.Add(lvi)
                    NumFound = NumFound + 1
                End If
            Next
            Dim res As System.Windows.Forms.DialogResult
            If NumFound = 1 Then
                ' return the matching name
                If andReturnCommaName Then
                    ret = firstValueCode & ", " & GetName(firstValueCode)
                Else
                    ret = firstValueCode
                End If
            ElseIf NumFound > 0 Then
                DataFormModule.Text = WindowTitle
                DataFormModule.enableRefresh()
                res = DataFormModule.ShowDialog()
                ' Refresh is checked before retOk, so a refresh request never returns a code.
                If DataFormModule.retRefresh Then
                    DataFormModule.Dispose()
                    ResetAllCache()
                    GoTo again
                End If
                If DataFormModule.retOk Then
                    ' return the selected key
                    If andReturnCommaName Then
                        ret = DataFormModule.ret_Code & ", " & GetName(DataFormModule.ret_Code)
                    Else
                        ret = DataFormModule.ret_Code
                    End If
                End If
            End If
            DataFormModule.Dispose()
            DataFormModule = Nothing
            Exit Do
again:
        Loop
        Return ret
    End Function

    ''' <summary>
    ''' Returns "" for a blank code; otherwise four lines holding code and name, symbol and both
    ''' cached rates.
    ''' </summary>
    Public Function RecordToText(ByVal Code As String) As String
        RecordToText = ""
        If Code = "" Then Exit Function
        LoadRecsIfNeedBe()
        Dim r As SageLine50curRec
        If list.ContainsKey(Code) Then r = list.Item(Code)
        If Not IsNothing(r) Then
            RecordToText = "Code:" & r.Code & ", " & r.Name & vbCrLf
            RecordToText = RecordToText & "symbol:" & r.symbol & vbCrLf
            RecordToText = RecordToText & "OneUnitBaseEquals:" & r.OneUnitBaseEquals & vbCrLf
            RecordToText = RecordToText & "OneEuroEquals:" & r.OneEuroEquals & vbCrLf
        End If
    End Function

    'defaults class
    Public Class SageLine50curDef
        'The value in the main record are used for default values

        Private Sub read()

        End Sub

    End Class

    ''' <summary>
    ''' One cached currency, with rates as read at load time. isPeriodBased tells lookups to ask
    ''' Sage for a dated rate instead.
    ''' </summary>
    Public Class SageLine50curRec
        Public Code As String = ""
        Public Name As String = ""
        Public symbol As String = ""
        Public OneUnitBaseEquals As Double = 0.0
        Public OneEuroEquals As Double = 0.0
        Public SYSCurrencyID As Long
        Public isPeriodBased As Boolean = False
        Public Sub New()

        End Sub
    End Class

End Class
