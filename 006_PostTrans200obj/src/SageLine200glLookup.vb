' Provides cached code-to-name lookups for a Sage 200 nominal ledger: banks, cost centres,
' departments and nominal report categories, plus direct reads of control nominal codes and bank
' currencies. Each lookup class fills its in-memory list from the Sage object store on its first
' use and then answers from memory until its cache is reset. The outer class holds one instance of
' each lookup and clears them together. Nominal categories keep two sorted lists, one keyed by
' text code and one by numeric ID, so either form can be resolved. The category type can also show
' a pick-list dialog that filters records by what the user has typed.
Imports System.Windows.Forms
Imports Sage.Accounting.SystemManager
Imports Sage.ObjectStore
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.CashBook


''' <summary>
''' Groups one instance of each ledger lookup so callers share a single set of caches through one
''' object.
''' </summary>
Public Class SageLine200glLookup


    Public controlCode As New ControlCodesClass
    Public department As New SageLine200department
    Public costCentre As New SageLine200costCentre
    Public nominalCategory As New SageLine200NominalCategoryies
    Public bankAccount As New SageLine200bankAccount

    ''' <summary>
    ''' Clears every cached lookup so the next query reloads from the database. The control-code
    ''' helper is not included because it keeps no cache.
    ''' </summary>
    Public Sub ResetAllCache()
        department.ResetAllCache()
        costCentre.ResetAllCache()
        nominalCategory.ResetAllCache()
        bankAccount.ResetAllCache()
    End Sub

    ''' <summary>
    ''' Bank account lookup. Besides the inherited code-to-name list, it keeps an index from the
    ''' numeric cash-book account ID to the bank code.
    ''' </summary>
    Public Class SageLine200bankAccount
        Inherits SageLine50_CommonSearch2

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads every bank once per cache lifetime. Later calls return at once while listRead is
        ''' set.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Return

            CodeName = "Bank Account"
            If DebugTimings Then LogStart()
            Dim numRecords As Long = 0
            Dim records As New Sage.Accounting.PersistentBanks
            CodeIsANumber = True
            For Each acc As Sage.Accounting.PersistentBank In records
                Dim code As String = acc.AccountCode
                Dim desc As String = acc.AccountDescription
                ' A bank with a blank description is stored as "No Name", so every bank is indexed
                ' rather than skipped.
                If desc = "" Then desc = "No Name"
                If desc <> "" Then
                    ' Every bank is added to the ID index before the duplicate-code check. If two
                    ' banks share a code, both IDs map to it, but only the first description is
                    ' kept.
                    idIndex.add(acc.CBAccount, code)
                    If Not recList.ContainsKey(code) Then
                        recList.Add(code, desc)
                    End If
                End If
                ' Counts every bank read, including those with a repeated code, for the timing
                ' log.
                numRecords += 1
            Next
            If DebugTimings Then LogEnd("Bank Account:" & numRecords, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' Returns the bank's nominal spec as text. The bank name is turned into its ID through the
        ''' inherited lookup, and the bank is then fetched by that ID. Cost centre and department
        ''' are appended only when either is present. For example, nominal 1200 with department 01
        ''' and no cost centre gives "1200//01", while nominal 1200 alone gives "1200". The result
        ''' is "" when no bank has that ID.
        ''' </summary>
        Function getBankNominal(Name As String) As String
            LoadRecsIfNeedBe()

            Dim ID As Long = GetIDByName(Name)

            Dim banks As New Sage.Accounting.PersistentBanks
            Dim bank As New Sage.Accounting.PersistentBank

            bank = banks.Item(CInt(ID))
            If Not (IsNothing(bank)) Then
                If bank.BankAccountNominalCostCentre <> "" Or
                        bank.BankAccountNominalDepartment <> "" Then
                    Return bank.BankAccountNominalNumber &
                    "/" & bank.BankAccountNominalCostCentre &
                    "/" & bank.BankAccountNominalDepartment
                Else
                    Return bank.BankAccountNominalNumber
                End If
            End If
            Return ""

        End Function
        ''' <summary>
        ''' Remembers the last ID and currency code it resolved. A repeat call for the same bank
        ''' skips the database. These static locals live per instance of the enclosing object.
        ''' </summary>
        Function getBankCurrencyCodebyID(BankID As Long) As String
            Static LastBankID As Long = -1
            Static LastResult As String = ""
            Dim result As String
            If BankID = LastBankID Then
                Return LastResult
            End If

            Dim banks As New Sage.Accounting.PersistentBanks
            Dim bank As New Sage.Accounting.PersistentBank
            bank = banks(CInt(BankID))
            result = ""
            ' Only a found bank updates the remembered pair. A missing bank returns "" and leaves
            ' the previous cache entry intact.
            If Not IsNothing(bank) Then
                result = acc.curDB.currency.GetCodeByID(bank.AccountSYSCurrencyDbKey)
                LastBankID = BankID
                LastResult = result
            End If

            Return result
        End Function

        ''' <summary>
        ''' Despite the parameter name, this matches banks on their account code. It returns the ISO
        ''' code of the bank's currency, or "#INVALID" when no bank has that code.
        ''' </summary>
        Function getBankCurrencyCodeByBankID(BankID As String) As String

            'SYSCurrencyISOCode - object DB = Code
            Dim banks As New Sage.Accounting.PersistentBanks
            Dim bank As New Sage.Accounting.PersistentBank

            Dim bankFilter As New Sage.ObjectStore.Filter
            bankFilter.Name = "AccountCode"
            bankFilter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            bankFilter.Value = BankID
            banks.Query.Filters.Add(bankFilter)
            banks.Find()
            ' Takes the first bank that passes the equality filter. Any further matches are
            ' ignored.
            bank = banks.First
            Dim result As String = "#INVALID"
            If Not IsNothing(bank) Then
                result = bank.AccountSYSCurrency.SYSCurrencyISOCode.Code

            End If
            Return result

        End Function

        ''' <summary>
        ''' Matches a bank by account code and returns its currency database key, or -1 when no bank
        ''' matches.
        ''' </summary>
        Function getBankCurrencyCodebSYSCurrencyDbKey(AccountCode As String) As Long
            Dim banks As New Sage.Accounting.PersistentBanks
            Dim bank As New Sage.Accounting.PersistentBank

            Dim bankFilter As New Sage.ObjectStore.Filter
            bankFilter.Name = "AccountCode"
            bankFilter.FilterOperator = Sage.Common.Data.FilterOperator.Equal
            bankFilter.Value = AccountCode
            banks.Query.Filters.Add(bankFilter)
            banks.Find()
            bank = banks.First
            Dim result As Long = -1
            If Not IsNothing(bank) Then
                result = bank.AccountSYSCurrencyDbKey
            End If
            Return result

        End Function

        Public Function GetBankRecord() As Sage.Accounting.PersistentBanks
            Dim Records As Sage.Accounting.PersistentBanks
            Return Records
        End Function

        ''' <summary>
        ''' Fetches a full Bank object by its reference through the cash-book factory, bypassing the
        ''' cached list.
        ''' </summary>
        Public Function GetObjByCode(code As String) As Bank
            Return Sage.Accounting.CashBook.BankFactory.Factory.FetchBankWithReference(code)
        End Function

    End Class

    ''' <summary>
    ''' Cost centre lookup that maps codes to names using the inherited list and load flag.
    ''' </summary>
    Public Class SageLine200costCentre
        Inherits SageLine50_CommonSearch2

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads cost centres once. Entries with a blank name are left out, and on a repeated code
        ''' the first name wins.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Return

            CodeName = "Cost Centre"
            If DebugTimings Then LogStart()
            Dim NumRecords As Long = 0
            Dim records As CostCentres = CostCentresFactory.Factory.CreateNew()
            For Each acc As CostCentre In records
                Dim code As String = acc.Code
                Dim desc As String = acc.Name
                If desc <> "" Then
                    If Not recList.ContainsKey(code) Then
                        recList.Add(code, desc)
                    End If
                End If
                NumRecords += 1
            Next
            If DebugTimings Then LogEnd("NLCostCentre:" & NumRecords, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' Fetches the live cost centre object from a fresh collection instead of the cache.
        ''' </summary>
        Function getObjByID(ID As String) As CostCentre
            Dim Records As Sage.Accounting.SystemManager.CostCentres
            Records = CostCentresFactory.Factory.CreateNew()

            Return Records.Item(ID)

        End Function


        ''' <summary>
        ''' Treats a blank code as valid without loading anything. Otherwise the code must be in the
        ''' cached list, so a cost centre whose name was blank fails, because it was never cached.
        ''' On failure the message is written to DataErrorText and the result is False.
        ''' </summary>
        Function validateAndAllowBlank(code As String, ByRef DataErrorText As String) As Boolean
            If code = "" Then
                Return True
            End If
            LoadRecsIfNeedBe()
            validateAndAllowBlank = (recList.ContainsKey(code))
            If Not validateAndAllowBlank Then
                DataErrorText = "Cost Centre Code is invalid. "
            End If
        End Function

    End Class


    ''' <summary>
    ''' Department lookup, built the same way as the cost centre lookup.
    ''' </summary>
    Public Class SageLine200department
        Inherits SageLine50_CommonSearch2

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads departments once, skipping blank names and keeping the first name for a repeated
        ''' code.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Return

            CodeName = "Department"
            If DebugTimings Then LogStart()
            Dim NumRecords As Long = 0
            Dim records As Departments = DepartmentsFactory.Factory.CreateNew()
            For Each acc As Department In records
                Dim code As String = acc.Code
                Dim desc As String = acc.Name
                If desc <> "" Then
                    If Not recList.ContainsKey(code) Then
                        recList.Add(code, desc)
                    End If
                End If
                NumRecords += 1
            Next
            If DebugTimings Then LogEnd("NLDepartment:" & NumRecords, False)
            listRead = True
        End Sub

        Function getObjByID(ID As String) As Department
            Dim Records As Departments
            Records = DepartmentsFactory.Factory.CreateNew()

            Return Records.Item(ID)

        End Function
        ''' <summary>
        ''' A blank department code passes. Any other code must be in the cached list, otherwise the
        ''' error text is set and False is returned.
        ''' </summary>
        Function validateAndAllowBlank(code As String, ByRef DataErrorText As String) As Boolean
            If code = "" Then
                Return True
            End If
            LoadRecsIfNeedBe()
            validateAndAllowBlank = (recList.ContainsKey(code))
            If Not validateAndAllowBlank Then
                DataErrorText = "Department Code is invalid. "
            End If
        End Function

    End Class

    ''' <summary>
    ''' Reads the ledger's configured control nominal codes. Each call queries afresh and nothing is
    ''' cached.
    ''' </summary>
    Public Class ControlCodesClass

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Each getter builds a new control-code collection and picks one entry by its type enum.
        ''' The entry is then formatted as nominal text through the current database's ledger
        ''' helper.
        ''' </summary>
        Function GetControlAccount_Suspense() As String
            Dim Records As Sage.Accounting.NominalLedger.ControlNominalCodes = Sage.Accounting.NominalLedger.ControlNominalCodesFactory.Factory.CreateNew()
            Dim ControlCode As ControlNominalCode = Records.Item(Sage.Accounting.ControlNominalCodeTypeEnum.ControlAccountSuspense)
            Return acc.curDB.gl.FormatNominalSpecToTxt(ControlCode)
        End Function
        Function GetControlAccount_Sales() As String
            Dim Records As Sage.Accounting.NominalLedger.ControlNominalCodes = Sage.Accounting.NominalLedger.ControlNominalCodesFactory.Factory.CreateNew()
            Dim ControlCode As ControlNominalCode = Records.Item(Sage.Accounting.ControlNominalCodeTypeEnum.SalesNominalCode)
            Return acc.curDB.gl.FormatNominalSpecToTxt(ControlCode)
        End Function
        Function GetControlAccount_CostOfSales() As String
            Dim Records As Sage.Accounting.NominalLedger.ControlNominalCodes = Sage.Accounting.NominalLedger.ControlNominalCodesFactory.Factory.CreateNew()
            Dim ControlCode As ControlNominalCode = Records.Item(Sage.Accounting.ControlNominalCodeTypeEnum.SalesPurchasesCostOfSalesNominalCode)
            Return acc.curDB.gl.FormatNominalSpecToTxt(ControlCode)
        End Function
        Function GetControlAccount_InputTax() As String
            Dim Records As Sage.Accounting.NominalLedger.ControlNominalCodes = Sage.Accounting.NominalLedger.ControlNominalCodesFactory.Factory.CreateNew()
            Dim ControlCode As ControlNominalCode = Records.Item(Sage.Accounting.ControlNominalCodeTypeEnum.InputTaxAccount)
            Return acc.curDB.gl.FormatNominalSpecToTxt(ControlCode)
        End Function
        Function GetControlAccount_OutputTax() As String
            Dim Records As Sage.Accounting.NominalLedger.ControlNominalCodes = Sage.Accounting.NominalLedger.ControlNominalCodesFactory.Factory.CreateNew()
            Dim ControlCode As ControlNominalCode = Records.Item(Sage.Accounting.ControlNominalCodeTypeEnum.OutputTaxAccount)
            Return acc.curDB.gl.FormatNominalSpecToTxt(ControlCode)
        End Function

    End Class



End Class

''' <summary>
''' Report category lookup with two indexes: recList maps a text code to its full record, and
''' recListID maps the numeric category ID back to the code.
''' </summary>
Public Class SageLine200NominalCategoryies

    '   There are a large number of "Categories" and we will need to find the right one

    Public recList As New SortedList(Of String, SageLine200NominalCategoriesRec) '  use to look up by text code.
    Public recListID As New SortedList(Of Long, String) ' Use to look up by Numeric ID


    ''' <summary>
    ''' Empties both indexes. Because LoadRecsIfNeedBe treats an empty recList as not loaded, the
    ''' next query reloads.
    ''' </summary>
    Sub ResetAllCache()
        recList.Clear()
        recListID.Clear()
    End Sub

    ''' <summary>
    ''' Returns the description for a code, or "#INVALID" when the code is not cached.
    ''' </summary>
    Function GetName(CatCode As String) As String
        GetName = "#INVALID"
        LoadRecsIfNeedBe()
        If recList.ContainsKey(CatCode) Then
            Dim RECOBJ As SageLine200NominalCategoriesRec = recList(CatCode)
            If Not IsNothing(RECOBJ) Then
                GetName = RECOBJ.Description
            End If
        End If

    End Function

    ''' <summary>
    ''' Succeeds only for a cached code. Otherwise it sets DataErrorText and returns False.
    ''' </summary>
    Function validate(CatCode As String, ByRef DataErrorText As String) As Boolean

        validate = False
        LoadRecsIfNeedBe()
        If recList.ContainsKey(CatCode) Then
            validate = True
        Else
            DataErrorText = "Report category is invalid"
        End If

    End Function
    ''' <summary>
    ''' Returns the numeric category ID for a code, or 0 when the code is unknown.
    ''' </summary>
    Function GetIDbyCode(CatCode As String) As Long
        GetIDbyCode = 0
        LoadRecsIfNeedBe()
        If recList.ContainsKey(CatCode) Then
            Dim RECOBJ As SageLine200NominalCategoriesRec = recList(CatCode)
            If Not IsNothing(RECOBJ) Then
                GetIDbyCode = RECOBJ.NLAccountReportCategory
            End If
        End If
    End Function
    ''' <summary>
    ''' Resolves an ID to its code, then to text such as "10, Sales". An unknown ID gives
    ''' "#INVALID".
    ''' </summary>
    Function GetNameAndDescByID(ID As Long) As String
        GetNameAndDescByID = "#INVALID"
        LoadRecsIfNeedBe()
        If recListID.ContainsKey(ID) Then
            Dim Code As String = recListID(ID)
            GetNameAndDescByID = Code & ", " & GetName(Code)
        End If
    End Function


    ''' <summary>
    ''' Queries the database for the category with this code and returns the first match, without
    ''' using the cache.
    ''' </summary>
    Function getObjByCode(ID As String) As NominalCategory

        Dim records As NominalCategories

        records = NominalCategoriesFactory.Factory.CreateNew()

        records.Query.Filters.Add(New Filter("Code", ID))

        records.Find()
        Return records.First

    End Function
    ''' <summary>
    ''' Turns the ID into a code, then delegates to GetRec. For an unknown ID the ByRef outputs are
    ''' left as the caller passed them.
    ''' </summary>
    Function GetRecByID(ID As Long,
                             ByRef ReportCatCode As String,
                             ByRef NominalReportingCategoryType As Long,
                             ByRef NominalReportingType As Long) As String

        GetRecByID = "#INVALID"
        LoadRecsIfNeedBe()

        If recListID.ContainsKey(ID) Then
            Dim Code As String = recListID(ID)
            GetRecByID = GetRec(Code, ReportCatCode, NominalReportingCategoryType, NominalReportingType)
        End If

    End Function
    ''' <summary>
    ''' Returns the description and fills the three ByRef outputs from the cached record. An unknown
    ''' code returns "#INVALID" and changes none of the outputs.
    ''' </summary>
    Function GetRec(CatCode As String,
                             ByRef ReportCatCode As String,
                             ByRef NominalReportingCategoryType As Long,
                             ByRef NominalReportingType As Long) As String
        GetRec = "#INVALID"
        LoadRecsIfNeedBe()
        If recList.ContainsKey(CatCode) Then
            Dim RECOBJ As SageLine200NominalCategoriesRec = recList(CatCode)
            If Not IsNothing(RECOBJ) Then
                GetRec = RECOBJ.Description
                NominalReportingCategoryType = RECOBJ.NominalReportingCategoryType
                NominalReportingType = RECOBJ.NominalReportingType
                ReportCatCode = CatCode
            End If
        End If

    End Function


    ''' <summary>
    ''' One cached category. Its fields are copied from the Sage category during loading.
    ''' </summary>
    Public Class SageLine200NominalCategoriesRec
        Public Code As String = ""
        Public Description As String = ""     ' Category Description
        Public NominalReportingCategoryType As Long = 0 '  TINYINT NominalReportingCategoryType
        Public NominalReportingType As Long = 0 ' Account Type
        Public NLAccountReportCategory As Long = 0 ' Category ID Number

        ''' <summary>
        ''' Builds a three-line text dump of code, description and both type values. The category ID
        ''' is not included.
        ''' </summary>
        Function RecordToText() As String
            RecordToText = "Code:" & Code & ", " & Description & vbCrLf
            RecordToText &= "NominalReportingCategoryType:" & NominalReportingCategoryType & vbCrLf
            RecordToText &= "NominalReportingType:" & NominalReportingType & vbCrLf
        End Function

    End Class

    ''' <summary>
    ''' Returns early for a blank code, before any load takes place.
    ''' </summary>
    Function RecordToText(CatCode As String) As String

        RecordToText = 0
        If CatCode = "" Then Return RecordToText

        LoadRecsIfNeedBe()
        If recList.ContainsKey(CatCode) Then
            Dim RECOBJ As SageLine200NominalCategoriesRec = recList(CatCode)
            If Not IsNothing(RECOBJ) Then
                RecordToText = RECOBJ.RecordToText
            End If
        End If

    End Function
    ''' <summary>
    ''' The list counts as loaded once it holds any record. If no category has a description, the
    ''' list stays empty and every call queries the database again.
    ''' </summary>
    Sub LoadRecsIfNeedBe()

        If recList.Count > 0 Then Return

        If DebugTimings Then LogStart()

        Dim numRecords As Long = 0

        Dim Records As NominalCategories
        Records = NominalCategoriesFactory.Factory.CreateNew()
        For Each AcctObj As NominalCategory In Records
            ' Categories without a description go into neither index.
            If AcctObj.Description <> "" Then
                Dim AR As New SageLine200NominalCategoriesRec ' Make a new object
                Dim Code As String = AcctObj.Code
                With AR
                    .Description = AcctObj.Description
                    .Code = Code
                    .NominalReportingCategoryType = AcctObj.NominalReportingCategoryType
                    .NominalReportingType = AcctObj.NominalReportingType
                    .NLAccountReportCategory = AcctObj.NLAccountReportCategory
                End With
                If Not recList.ContainsKey(Code) Then
                    recList.Add(Code, AR)
                End If
                ' Assumes each category ID is unique: SortedList.Add throws on a repeated key,
                ' whereas codes are checked before adding.
                recListID.Add(AcctObj.NLAccountReportCategory, Code)
            End If
            numRecords += 1
        Next
        If DebugTimings Then LogEnd("NL GL Report Category:" & numRecords, False)

    End Sub
    ''' <summary>
    ''' Pads single-character results to two digits. For example, 7 gives "07" and 12 stays "12". A
    ''' negative value such as -3 is already two characters long, so it stays "-3".
    ''' </summary>
    Public Function FormatCode(Code As Long) As String
        ' formats nominal code to 2 digits, eg 1 becomes 01

        FormatCode = Val(Code)

        ' Val returns a number, which is stored here as text, so the length checked is that of the
        ' number's digits.
        If Len(FormatCode) = 1 Then
            FormatCode = CLng(Val(Code)).ToString("D2")
        End If

    End Function


    ''' <summary>
    ''' <para>Searches the list for all values that start with TyepdSoFar and pupulates a list view with them
    ''' and shows a list form. We let the user to pick the right value.</para>
    ''' </summary>
    ''' <param name="TyedSoFar">String to look for</param>
    ''' <param name="WindowTitle">Browse window title for User</param>
    ''' <returns>"" for no match selected, Code of selected record.</returns>
    Public Function SearchForTyedSoFar(LookupInFilterRow As Boolean, TyedSoFar As String,
                                       WindowTitle As String,
                                       Optional ByVal andReturnCommaName As Boolean = False) As String

        ' The empty string is the "nothing selected" result. It is returned for empty input, when
        ' nothing matches, or when the dialog is cancelled.
        SearchForTyedSoFar = ""
        Dim SearchByName As Boolean = False
        Dim FullNameSearch As Boolean = False
        ' The settings helper decides from the typed text whether every record should be listed
        ' instead of filtering by prefix and substring.
        settings.ShouldDoAFullNameSearch(TyedSoFar, SearchByName, FullNameSearch) ' Set Flag if we should search name/txt

        ' With nothing typed and no name search requested, no list is shown.
        If TyedSoFar = "" And Not SearchByName Then
            Return SearchForTyedSoFar
        End If

        LoadRecsIfNeedBe()

        Using DisplayList2Col As New frmDisplayList2Col ' Display the list

        With DisplayList2Col
            .ListViewBox.Items.Clear()
            Dim Code As String = ""
            Dim Name As String = ""
            Dim itemsAdded As Long = 0
            Dim firstAddedCode As String = ""
            Dim LenSoFar As Integer = Len(TyedSoFar)
            Dim UCaseT As String = UCase(TyedSoFar)

            ' Walks the categories in sorted code order, so the dialog lists codes in that order
            ' and the first match is the lowest code.
            For Each KeyVal As KeyValuePair(Of String, SageLine200NominalCategoryies.SageLine200NominalCategoriesRec) In recList
                Name = KeyVal.Value.Description
                Dim MatchOnName As Boolean = False
                If SearchByName Then
                    MatchOnName = True
                Else
                    ' A record matches, ignoring case, when its code starts with the typed text or
                    ' its description contains it. For example, typing "sa" matches code "SA01" by
                    ' prefix and a category described as "Sales" by substring.
                    If (Left(UCase(KeyVal.Key), LenSoFar) = UCaseT) Or
                        (InStr(UCase(Name), UCaseT, CompareMethod.Text) > 0) Then
                        MatchOnName = True
                    End If
                End If
                If MatchOnName Then
                    ' Records the first match so it can be returned directly when it turns out to
                    ' be the only one.
                    If itemsAdded = 0 Then
                        firstAddedCode = KeyVal.Key
                    End If
                    Dim NewLI As New ListViewItem
                    NewLI.Text = KeyVal.Key
                    ' Preselects the first row so pressing OK in the dialog picks it without a
                    ' click.
                    If itemsAdded = 0 Then
                        NewLI.Selected = True
                    End If
                    NewLI.SubItems.Add(Name)
                    .ListViewBox.Items.Add(NewLI)
                    itemsAdded += 1
                End If
            Next
            ' See if only one match, if so, select it.
            If itemsAdded = 1 Then
                ' A single match is returned without showing the dialog. With andReturnCommaName
                ' set, the description is appended, as in "SA01, Sales".
                If andReturnCommaName Then
                    Return firstAddedCode & ", " & GetName(firstAddedCode)
                Else
                    Return firstAddedCode
                End If
            End If

            ' With several matches, the dialog is shown modally. The code comes back only if the
            ' user confirmed, as reported by retOk.
            If itemsAdded > 0 Then
                Dim DialogResult As DialogResult
                .Text = WindowTitle
                DialogResult = .ShowDialog
                If .retOk Then
                    SearchForTyedSoFar = .ret_Code
                    If andReturnCommaName Then
                        ' Appends the chosen category's description when the caller asked for the
                        ' "code, name" form.
                        Return SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
                    End If
                End If
            End If
        End With
        End Using
    End Function

End Class
