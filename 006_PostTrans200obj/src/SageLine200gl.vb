' Caches the nominal ledger codes of a Sage 200 company in memory and answers lookups, validation
' and interactive searches against that cache. LoadRecsIfNeedBe fills recList on first use, keyed
' by the text GetMakeKey builds from code, cost centre and department, while idIndex maps each
' record's database key back to that text key. Most lookups call LoadRecsIfNeedBe first, and
' ResetAllCache empties recList so the next lookup reloads from the ledger. When
' SW_autoCreateNomCCdepCombinations is set, the validation and name lookups that miss a key create
' the missing cost centre/department combination through autoCreateNomCCdepComination, clear the
' cache and try again. Other methods turn slash-separated code text into Sage nominal
' specification, nominal code or manufacturing account objects.
Imports CA = Sage.Accounting.Common
Imports SA = Sage.Accounting
Imports SASM = Sage.Accounting.SystemManager
Imports VB = Microsoft.VisualBasic
Public Class SageLine200gl

    ''' <summary>
    ''' One cached record per nominal code and cost centre/department combination, keyed as
    ''' GetMakeKey builds it, e.g. "4000" or "4000/10/20". An empty dictionary is the signal for
    ''' LoadRecsIfNeedBe to reload.
    ''' </summary>
    Public recList As New Dictionary(Of String, SageLine50glRec)

    ''' <summary>
    ''' Filled during loading with each record's NLNominalAccount value against its recList key, so
    ''' the ID-based lookups can go from database key to code text.
    ''' </summary>
    Public idIndex As New storeLongIndex
    Public lookup As New SageLine200glLookup


    ''' <summary>
    ''' When True, validate, validateWithCcDep, GetName and GetNameForNominal try to create a
    ''' missing code/cost centre/department combination from the plain nominal code and then retry
    ''' against a reloaded cache.
    ''' </summary>
    Public SW_autoCreateNomCCdepCombinations As Boolean = False


    ''' <summary>
    ''' Clears recList and the lookup caches; the next call that needs the records reloads them from
    ''' the ledger.
    ''' </summary>
    Public Sub ResetAllCache()
        recList.Clear()
        lookup.ResetAllCache()
    End Sub

    Public Function FormatNominalSpecToTxt(ByVal NominalCode As Sage.Accounting.NominalLedger.ControlNominalCode) As String
        Return FormatNominalSpecToTxt(NominalCode.NominalSpecification)
    End Function

    ''' <summary>
    ''' Builds "Reference" alone, or "Reference/CostCentre/Department" when either part is set, e.g.
    ''' "4000/10/" for cost centre 10 with no department, matching the key format GetMakeKey uses.
    ''' </summary>
    Public Function FormatNominalSpecToTxt(ByVal NominalCode As Sage.Accounting.Common.NominalSpecification) As String
        FormatNominalSpecToTxt = NominalCode.Reference
        If NominalCode.CostCentre <> "" Or NominalCode.Department <> "" Then
            FormatNominalSpecToTxt = FormatNominalSpecToTxt & "/" & NominalCode.CostCentre & "/" & NominalCode.Department
        End If
    End Function


    ''' <summary>
    ''' Returns Nothing when idIndex has no code for the key ("#INVALID") or the code is not in
    ''' recList.
    ''' </summary>
    Public Function getObjNominalSpec(ByVal NomDbKey As Int64) As Sage.Accounting.Common.NominalSpecification
        LoadRecsIfNeedBe()
        Dim s As String
        s = idIndex.GetCode(NomDbKey)
        If s <> "#INVALID" Then
            If recList.ContainsKey(s) Then
                Dim slr = recList(s)
                ' The key s may be a composite "code/cc/dept" text; passing blank parts lets the
                ' string overload split it back into its three parts.
                Return getObjNominalSpec(s, "", "")
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Accepts either separate parts or a single "code/cc/dept" text in NOMINAL_CODE, in which case
    ''' the passed cost centre and department are replaced by the parsed ones.
    ''' </summary>
    Public Function getObjNominalSpec(ByVal NOMINAL_CODE As String, ByVal CC_CODE As String, ByVal DEPT_CODE As String) As Sage.Accounting.Common.NominalSpecification
        If InStr(NOMINAL_CODE, "/") > 0 Then
            Dim tText As String
            ' The trailing slash gives the last part a closing separator, so the three ExtractCode
            ' calls take the code, cost centre and department in turn, e.g. "4000/10/20" gives
            ' "4000", "10" and "20".
            tText = NOMINAL_CODE & "/"
            NOMINAL_CODE = Tools.Text.ExtractCode(tText, True, "/")
            CC_CODE = Tools.Text.ExtractCode(tText, True, "/")
            DEPT_CODE = Tools.Text.ExtractCode(tText, True, "/")
        End If
        ' Records the combination being loaded so an error report can name it.
        LastErrorPosition2 = "getObjNominalSpec " & "Loading" & " nominal '" & NOMINAL_CODE & "/" & CC_CODE & "/" & DEPT_CODE & "'"
        ' Blank parts are passed as String.Empty to the factory; an empty nominal code with no
        ' cost centre or department yields Nothing rather than a specification.
        If CC_CODE = "" And DEPT_CODE = "" Then
            If NOMINAL_CODE = "" Then
                Return Nothing
            Else
                Return Sage.Accounting.Common.NominalSpecificationFactory.Factory.CreateNew(NOMINAL_CODE, String.Empty, String.Empty)
            End If
        Else
            If DEPT_CODE = "" Then
                Return Sage.Accounting.Common.NominalSpecificationFactory.Factory.CreateNew(NOMINAL_CODE, CC_CODE, String.Empty)
            Else
                If CC_CODE = "" Then
                    Return Sage.Accounting.Common.NominalSpecificationFactory.Factory.CreateNew(NOMINAL_CODE, String.Empty, DEPT_CODE)
                Else
                    Return Sage.Accounting.Common.NominalSpecificationFactory.Factory.CreateNew(NOMINAL_CODE, CC_CODE, DEPT_CODE)
                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' Queries the manufacturing nominal account collection, filtering on account number and on
    ''' cost centre and department only when those are non-blank, and returns the first match.
    ''' </summary>
    Public Function getObjmanNominalAccount(ByVal NOMINAL_CODE As String, ByVal CC_CODE As String, ByVal DEPT_CODE As String) As Sage.Manufacturing.AccountsBusinessObjects.NominalAccount
        Dim theNominalAccount As Sage.Manufacturing.AccountsBusinessObjects.NominalAccount
        theNominalAccount = Nothing
        If InStr(NOMINAL_CODE, "/") > 0 Then
            Dim tText As String
            tText = NOMINAL_CODE & "/"
            NOMINAL_CODE = Tools.Text.ExtractCode(tText, True, "/")
            CC_CODE = Tools.Text.ExtractCode(tText, True, "/")
            DEPT_CODE = Tools.Text.ExtractCode(tText, True, "/")
        End If
        ' Any exception from the query leaves the result as Nothing, so callers must treat Nothing
        ' as both "not found" and "query failed".
        Try
            Dim theNACol As Sage.Manufacturing.AccountsBusinessObjects.NominalAccountCollection
            theNACol = Sage.Manufacturing.AccountsBusinessObjects.Factories.NominalAccountCollectionFactory.Factory.CreateNew
            theNACol.Query.Filters.Add(New Sage.ObjectStore.Filter("AccountNumber", NOMINAL_CODE))
            If CC_CODE <> "" Then
                theNACol.Query.Filters.Add(New Sage.ObjectStore.Filter("AccountCostCentre", CC_CODE))
            End If
            If DEPT_CODE <> "" Then
                theNACol.Query.Filters.Add(New Sage.ObjectStore.Filter("AccountDepartment", DEPT_CODE))
            End If
            theNACol.Find()
            theNominalAccount = theNACol.First
        Catch ex As Exception

        End Try
        Return theNominalAccount
    End Function

    ''' <summary>
    ''' Indexes a fresh NominalCodes collection with the specification built from the given parts,
    ''' so slash-separated text in NOMINAL_CODE is accepted here too.
    ''' </summary>
    Public Function getNominalCodeObj(ByVal NOMINAL_CODE As String, ByVal CC_CODE As String, ByVal DEPT_CODE As String) As SA.NominalLedger.NominalCode
        Dim tNC As SA.NominalLedger.NominalCodes = SA.NominalLedger.NominalCodesFactory.Factory.CreateNew
        Return tNC(getObjNominalSpec(NOMINAL_CODE, CC_CODE, DEPT_CODE))
    End Function

    ''' <summary>
    ''' Returns the cached NominalCodeDbKey for the combination, or 0 when the code is empty or the
    ''' combination is not in the cache.
    ''' </summary>
    Public Function getNominalCodeDbKey(ByVal NominalCode As String, Optional ByVal CostCentre As String = "", Optional ByVal Department As String = "") As Int64
        Dim retNCdbkey As Int64
        retNCdbkey = 0
        If NominalCode = "" Then Return 0
        LoadRecsIfNeedBe()

        Dim Key As String

        Dim retExists As Boolean = False
        Key = GetMakeKey(NominalCode, CostCentre, Department)
        retExists = recList.ContainsKey(Key)
        If retExists = True Then
            Dim odbrec = recList(Key)
            If IsNothing(odbrec) Then Exit Function
            retNCdbkey = odbrec.NominalCodeDbKey
        End If
        Return retNCdbkey
    End Function

    ''' <summary>
    ''' Returns True only when the combination exists and passes every requested filter;
    ''' NominalCodeDbKey is set whenever the key is found, even if a filter then rejects it, and
    ''' DataErrorText is set only on failure.
    ''' </summary>
    Public Function validateWithCcDep(ByVal Code As String, ByVal CostCentre As String, ByVal Department As String, _
                            ByRef NominalCodeDbKey As Int64, _
                            ByRef DataErrorText As String, _
                            Optional ByVal NominalReportingCategoryType As NominalTypeEnum = NominalTypeEnum.none, _
                            Optional ByVal NominalMajType As NominalMajTypeEnum = NominalMajTypeEnum.none, _
                            Optional ByVal postingOnly As Boolean = True, Optional ByVal ReportCategory As String = "") As Boolean
        Dim retExists As Boolean
        ' Each pass looks the key up in a freshly loaded cache; the loop repeats only after a
        ' successful auto-creation and cache reset, and stops on a match, when the switch is off,
        ' or when creation fails.
        While True
            LoadRecsIfNeedBe()
            Dim Key As String

            Key = GetMakeKey(Code, CostCentre, Department)
            retExists = recList.ContainsKey(Key)
            If retExists = True Then
                Dim odbrec = recList(Key)
                ' Each filter is skipped when left at its default (none, empty text); any mismatch
                ' clears retExists.
                If NominalReportingCategoryType <> NominalTypeEnum.none Then
                    If Not odbrec.NominalReportingCategoryType = NominalReportingCategoryType Then retExists = False
                End If
                If ReportCategory <> "" Then
                    If odbrec.ReportCategory <> ReportCategory Then retExists = False
                End If
                If NominalMajType <> NominalMajTypeEnum.none Then
                    If Not odbrec.NominalReportingType = NominalMajType Then retExists = False
                End If
                If postingOnly Then If Not odbrec.AllowJournalsToBePosted Then retExists = False
                NominalCodeDbKey = odbrec.NominalCodeDbKey
                odbrec = Nothing
            End If
            If retExists Then Exit While
            If SW_autoCreateNomCCdepCombinations = False Then Exit While
            If Not autoCreateNomCCdepComination(Code, CostCentre, Department, DataErrorText) Then Exit While
            ResetAllCache()
        End While
        ' With a cost centre or department given, each part is checked on its own so the message
        ' can say which one is unknown on top of the combination error.
        If retExists = False Then
            If CostCentre <> "" Or Department <> "" Then
                Dim tErrorTextCostCentre As String = ""
                Dim tErrorTextDepartment As String = ""
                lookup.costCentre.validateAndAllowBlank(CostCentre, tErrorTextCostCentre)
                lookup.department.validateAndAllowBlank(Department, tErrorTextDepartment)
                DataErrorText = String.Format("'{0}/{1}/{2}' GL Code, Cost Centre or department combination is invalid. ", Code, CostCentre, Department) & tErrorTextCostCentre & tErrorTextDepartment
            Else
                DataErrorText = String.Format("'{0}' GL Code is invalid.  ", Code)
            End If
        End If
        Return retExists
    End Function

    Public Function validate(ByVal NominalCode As String, ByRef DataErrorText As String, _
                            Optional ByVal NominalReportingCategoryType As NominalTypeEnum = NominalTypeEnum.none, _
                            Optional ByVal NominalMajType As NominalMajTypeEnum = NominalMajTypeEnum.none, _
                            Optional ByVal postingOnly As Boolean = True, Optional ByVal ReportCategory As String = "") As Boolean

        ' Validates a plain nominal code by passing blank cost centre and department to the full
        ' overload.
        Return validate(NominalCode, "", "", DataErrorText, NominalReportingCategoryType, NominalMajType, postingOnly, ReportCategory)
    End Function

    ''' <summary>
    ''' Creates a new nominal code that copies the name and settings of the existing code with the
    ''' same reference, attached to the given cost centre and department. Returns True on success;
    ''' on failure returns False with the reason in DataErrorText.
    ''' </summary>
    Public Function autoCreateNomCCdepComination( _
                    ByVal NominalCode As String, _
                    ByVal CostCentre As String, _
                    ByVal Department As String, _
                    ByRef DataErrorText As String) As Boolean

        ' Accepts "code/cc/dept" text in NominalCode, splitting it as getObjNominalSpec does and
        ' replacing the passed cost centre and department.
        If InStr(NominalCode, "/") > 0 Then
            Dim tText As String
            tText = NominalCode & "/"
            NominalCode = Tools.Text.ExtractCode(tText, True, "/")
            CostCentre = Tools.Text.ExtractCode(tText, True, "/")
            Department = Tools.Text.ExtractCode(tText, True, "/")
        End If

        ' The cost centre and department must already exist in system manager; a missing one stops
        ' creation before any nominal code is touched.
        Dim tCCs As SASM.CostCentres = SASM.CostCentresFactory.Factory.CreateNew
        Dim tCC As SASM.CostCentre = tCCs(CostCentre)
        If IsNothing(tCC) Then
            DataErrorText = "Cost Centre '" & CostCentre & "' is invalid"
            Return False
        End If

        Dim tDepts As SASM.Departments = SASM.DepartmentsFactory.Factory.CreateNew
        Dim tDept As SASM.Department = tDepts(Department)
        If IsNothing(tDept) Then
            DataErrorText = "Department '" & Department & "' is invalid"
            Return False
        End If

        Dim tNCs As SA.NominalLedger.NominalCodes = SA.NominalLedger.NominalCodesFactory.Factory.CreateNew
        ' Scans every nominal code for the first whose reference matches; that code supplies the
        ' name, batch, balance display, retention and category settings for the new record.
        For Each tNC As SA.NominalLedger.NominalCode In tNCs
            Dim NC_reference As String = ""
            Dim NC_name As String = ""
            NC_reference = tNC.Reference
            NC_name = tNC.Name
            If NominalCode = NC_reference Then
                Try
                    Dim ncNew As SA.NominalLedger.NominalCode = SA.NominalLedger.NominalCodeFactory.Factory.CreateNew
                    With ncNew
                        .Reference = NominalCode
                        .Name = NC_name
                        .CostCentre = tCC
                        .Department = tDept
                        ' The new code is set to allow journals, so callers that retry after
                        ' creation see it as postable.
                        .NominalAccountType = 0
                        .JournalsAllowed = True
                        .BatchTotalsOnly = tNC.BatchTotalsOnly
                        .ShowNominalCodeBalance = tNC.ShowNominalCodeBalance
                        .PeriodsToKeepTransactions = tNC.NominalLedger.MonthsToKeepTransactions
                        .NominalCategory = tNC.NominalCategory
                        .Update()
                    End With
                Catch ex As Exception
                    DataErrorText = "autoCreateNomCCdepComination " & ex.Message
                    Return False
                End Try
                Return True
            End If
        Next
        ' Reached only when no existing nominal code has the given reference.
        DataErrorText = "Nominal Code '" & NominalCode & "' is invalid"
        Return False
    End Function

    ''' <summary>
    ''' Main validation: checks the combination key, then the optional type, report category, major
    ''' type and posting filters. On failure DataErrorText names the key and the reason from the
    ''' last filter that failed, since each later check overwrites retSting.
    ''' </summary>
    Public Function validate(ByVal NominalCode As String, _
                            ByVal CostCentre As String, _
                            ByVal Department As String, _
                            ByRef DataErrorText As String, _
                            Optional ByVal NominalReportingCategoryType As NominalTypeEnum = NominalTypeEnum.none, _
                            Optional ByVal NominalMajType As NominalMajTypeEnum = NominalMajTypeEnum.none, _
                            Optional ByVal potingOnly As Boolean = True, _
                            Optional ByVal ReportCategory As String = "" _
                                ) As Boolean
        Dim Key As String
        Dim retSting As String
        Dim retExists As Boolean
        ' This loop exists only for auto-creation: with the switch off, or when the key is already
        ' cached, it runs once; otherwise it creates the combination, clears the cache and looks
        ' again, stopping if creation fails.
        While True
            LoadRecsIfNeedBe()

            Key = GetMakeKey(NominalCode, CostCentre, Department)
            retSting = ""
            retExists = recList.ContainsKey(Key)

            If SW_autoCreateNomCCdepCombinations = True And retExists = False Then
                If autoCreateNomCCdepComination(NominalCode, CostCentre, Department, DataErrorText) = False Then Exit While
                ResetAllCache()
            Else
                Exit While
            End If


        End While

        If retExists Then
            If NominalReportingCategoryType <> NominalTypeEnum.none Then
                If Not recList(Key).NominalReportingCategoryType = NominalReportingCategoryType Then
                    retExists = False
                    ' The text forms of the type and category come through acc.curDB.gl rather
                    ' than this instance.
                    retSting = "Nominal is not a " + acc.curDB.gl.NominalTypeToTxt(NominalReportingCategoryType) + " type"
                End If
            End If
            If ReportCategory <> "" Then
                If recList(Key).ReportCategory <> ReportCategory Then
                    retExists = False
                    retSting = "Nominal is not in report category " & acc.curDB.gl.lookup.nominalCategory.GetName(ReportCategory)
                End If
            End If
            If NominalMajType <> NominalMajTypeEnum.none Then
                If Not recList(Key).NominalReportingType = NominalMajType Then
                    retExists = False
                    retSting = "Nominal is not a " & acc.curDB.gl.getNominalMajTypeToTxt(NominalMajType)
                End If
            End If
            If potingOnly Then
                If Not recList(Key).AllowJournalsToBePosted Then
                    retExists = False
                    retSting = "Journals cannot be posted to this Nominal"
                End If
            End If
        End If

        ' Key here is the composite text, e.g. "'4000/10/20' is invalid. Journals cannot be posted
        ' to this Nominal".
        If retExists = False Then DataErrorText = "GL/CC/Dep Code '" & Key & "' is invalid. " & retSting
        Return retExists
    End Function

    ''' <summary>
    ''' Loads every ledger nominal code into recList only when it is empty. Nominal categories are
    ''' loaded first, since GetRecByID turns each code's report category ID into the category code
    ''' and the two type values stored on the record.
    ''' </summary>
    Private Sub LoadRecsIfNeedBe()
        If recList.Count > 0 Then Exit Sub

        LastErrorPosition2 = "SageLine200gl.LoadRecsIfNeedBe step 1"

        If Globals.DebugTimings Then LogStart()
        Dim recCount As Int64 = 0

        Me.lookup.nominalCategory.LoadRecsIfNeedBe()

        Dim tNCs As SA.NominalLedger.NominalCodes = SA.NominalLedger.NominalCodesFactory.Factory.CreateNew

        ' A statement that fails on one nominal code is skipped and loading carries on, so a bad
        ' record can leave fields at their defaults or be missing instead of stopping the load.
        On Error Resume Next
        For Each tNC As SA.NominalLedger.NominalCode In tNCs
            Dim NC_reference As String = ""
            Dim NC_name As String = ""
            Dim NC_CCref As String = ""
            Dim NC_DEPTref As String = ""
            Dim NominalCatID As Int64 = 0
            Dim NominalJournalsAllowedI As Integer = 0
            Dim NominalCatCode As String = ""
            Dim NLNominalAccount As Int64 = 0

            NC_reference = tNC.Reference
            NC_name = tNC.Name
            NC_CCref = tNC.CostCentreCode
            NC_DEPTref = tNC.DepartmentCode
            ' The category ID and account key go through Val so a non-numeric value becomes 0
            ' instead of raising.
            NominalCatID = Val(tNC.NLAccountReportCategoryID.ToString)
            NominalJournalsAllowedI = tNC.JournalsAllowed
            NLNominalAccount = Val(tNC.NLNominalAccount)

            Dim tNominalReportingCategoryType As Int64 = 0
            Dim tNominalReportingType As Int64 = 0

            Me.lookup.nominalCategory.GetRecByID(NominalCatID, NominalCatCode, tNominalReportingCategoryType, tNominalReportingType)
            Dim nl As New SageLine200gl.SageLine50glRec
            With nl
                .Name = NC_name
                .Code = NC_reference
                .ReportCategory = NominalCatCode
                .costCentre = NC_CCref
                .department = NC_DEPTref
                .AllowJournalsToBePosted = NominalJournalsAllowedI
                .NominalReportingCategoryType = tNominalReportingCategoryType
                .NominalReportingType = tNominalReportingType
                .NominalCodeDbKey = tNC.NLNominalAccount
            End With
            Dim tKey = GetMakeKey(NC_reference, NC_CCref, NC_DEPTref)
            ' If two ledger codes produce the same key, the first one loaded is kept.
            If recList.ContainsKey(tKey) = False Then recList.Add(tKey, nl)
            ' Every record's database key is indexed, including one whose recList entry was
            ' skipped as a duplicate.
            idIndex.add(NLNominalAccount, tKey)

            recCount += 1
        Next
        If Globals.DebugTimings Then LogEnd("NL Nominal Codes:" & CStr(recCount), False)
    End Sub

    ''' <summary>
    ''' Builds the cache key: the bare code when both parts are blank, otherwise "code/cc/dept" with
    ''' blanks kept, e.g. ("4000","","20") gives "4000//20".
    ''' </summary>
    Public Function GetMakeKey(ByVal Code As String, ByVal CostCentre As String, ByVal Department As String) As String
        If CostCentre <> "" Or Department <> "" Then
            Return Code + "/" + CostCentre + "/" + Department
        Else
            Return Code
        End If
    End Function

    ''' <summary>
    ''' NomCode must already be a full cache key, e.g. "4000/10/20" for a combination.
    ''' </summary>
    Public Function RecordToText(ByVal NomCode As String) As String
        Dim retText As String = 0
        LoadRecsIfNeedBe()

        If recList.ContainsKey(NomCode) Then
            Dim slr = recList(NomCode)
            If Not IsNothing(slr) Then retText = slr.RecordToText
        End If
        Return retText
    End Function

    ''' <summary>
    ''' Builds the same key as GetMakeKey and returns the cached record, or Nothing when the code is
    ''' empty or not cached.
    ''' </summary>
    Public Function GetRecord(ByVal NominalCode As String, Optional ByVal CostCentre As String = "", Optional ByVal Department As String = "") As SageLine50glRec
        GetRecord = Nothing
        If NominalCode = "" Then Exit Function
        LoadRecsIfNeedBe()

        Dim retExists As Boolean = False
        Dim tKey As String = NominalCode

        If CostCentre = "" And Department = "" Then
            retExists = recList.ContainsKey(NominalCode)
        Else
            tKey = NominalCode & "/" & CostCentre & "/" & Department
            retExists = recList.ContainsKey(tKey)
        End If
        If retExists = True Then
            Dim slr = recList(tKey)
            If IsNothing(slr) Then Exit Function
            GetRecord = slr
        End If
    End Function

    ''' <summary>
    ''' Returns "code, name" for a database key, or "#INVALID" when idIndex or the cache does not
    ''' hold it.
    ''' </summary>
    Public Function GetCodeAndNameByID(ByVal ID As Int64) As String
        LoadRecsIfNeedBe()
        GetCodeAndNameByID = "#INVALID"
        Dim Code As String = idIndex.GetCode(ID)
        If Code <> "#INVALID" Then
            If recList.ContainsKey(Code) Then
                Dim op = recList(Code)
                GetCodeAndNameByID = Code & ", " & op.Name
                op = Nothing
            End If

        End If
    End Function
    ''' <summary>
    ''' Same lookup as GetCodeAndNameByID but returns only the key text, which may be a
    ''' "code/cc/dept" composite.
    ''' </summary>
    Public Function GetCodeByID(ByVal ID As Int64) As String
        LoadRecsIfNeedBe()
        GetCodeByID = "#INVALID"
        Dim Code As String = idIndex.GetCode(ID)
        If Code <> "#INVALID" Then
            If recList.ContainsKey(Code) Then
                Dim op = recList(Code)
                GetCodeByID = Code
                op = Nothing
            End If

        End If
    End Function
    ''' <summary>
    ''' Returns the cached name, or "#INVALID" when the code is empty or the combination is unknown.
    ''' </summary>
    Public Function GetName(ByVal NominalCode As String, Optional ByVal CostCentre As String = "", Optional ByVal Department As String = "") As String
        GetName = "#INVALID"
        If NominalCode = "" Then Exit Function

        While True
            LoadRecsIfNeedBe()
            LastErrorPosition2 = "SageLine200gl.GetName ='" & NominalCode & "' '" & CostCentre & "' '" & Department & "'"

            Dim retExists As Boolean = False
            If CostCentre = "" And Department = "" Then
                retExists = recList.ContainsKey(NominalCode)
                If retExists = True Then
                    Dim slr = recList(NominalCode)
                    If Not IsNothing(slr) Then GetName = slr.Name
                End If
            Else
                retExists = recList.ContainsKey(NominalCode & "/" & CostCentre & "/" & Department)
                If retExists = True Then
                    Dim slr = recList(NominalCode & "/" & CostCentre & "/" & Department)
                    If Not IsNothing(slr) Then GetName = slr.Name
                End If
            End If
            ' The function's own result is passed as the error text, so if creation fails the
            ' caller gets the creation error message instead of "#INVALID". On success the result
            ' is still "#INVALID", and the loop reloads and looks again.
            If SW_autoCreateNomCCdepCombinations = True And GetName = "#INVALID" Then
                If autoCreateNomCCdepComination(NominalCode, CostCentre, Department, GetName) Then
                    ResetAllCache()
                Else
                    Exit While
                End If
            Else
                Exit While
            End If
        End While
    End Function
    ''' <summary>
    ''' Like GetName, but also reports through CanPostNominalFlg whether journals are allowed (a
    ''' nonzero AllowJournalsToBePosted); the flag is left unchanged when the code is not found.
    ''' </summary>
    Public Function GetNameForNominal(ByVal NominalCode As String, ByVal CostCentre As String, ByVal Department As String, ByRef CanPostNominalFlg As Boolean) As String
        GetNameForNominal = "#INVALID"
        If NominalCode = "" Then Exit Function

        While True
            LoadRecsIfNeedBe()
            LastErrorPosition2 = "SageLine200gl.GetName ='" & NominalCode & "' '" & CostCentre & "' '" & Department & "'"

            Dim retExists As Boolean = False
            If CostCentre = "" And Department = "" Then
                retExists = recList.ContainsKey(NominalCode)
                If retExists = True Then
                    Dim slr = recList(NominalCode)
                    If Not IsNothing(slr) Then
                        GetNameForNominal = slr.Name
                        CanPostNominalFlg = (slr.AllowJournalsToBePosted <> 0)
                    End If
                End If
            Else
                retExists = recList.ContainsKey(NominalCode & "/" & CostCentre & "/" & Department)
                If retExists = True Then
                    Dim slr = recList(NominalCode & "/" & CostCentre & "/" & Department)
                    If Not IsNothing(slr) Then
                        GetNameForNominal = slr.Name
                        CanPostNominalFlg = (slr.AllowJournalsToBePosted <> 0)
                    End If
                End If
            End If
            ' After a successful creation the flag is set True to match the new code's
            ' JournalsAllowed setting before the retry reads it again; a failed creation leaves
            ' the error text as the result.
            If SW_autoCreateNomCCdepCombinations = True And GetNameForNominal = "#INVALID" Then
                If autoCreateNomCCdepComination(NominalCode, CostCentre, Department, GetNameForNominal) Then
                    CanPostNominalFlg = True
                    ResetAllCache()
                Else
                    Exit While
                End If
            Else
                Exit While
            End If
        End While
    End Function

    ''' <summary>
    ''' Finds nominal codes matching the typed text and the optional filters. A single match is
    ''' returned at once without a dialog, several are shown in a pick list, and none returns "".
    ''' With andReturnCommaName the result is "code, name".
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, _
                            Optional ByVal NominalReportingCategoryType As NominalTypeEnum = NominalTypeEnum.none, _
                            Optional ByVal NominalMajType As NominalMajTypeEnum = NominalMajTypeEnum.none, _
                            Optional ByVal potingOnly As Boolean = True, Optional ByVal ReportCategory As String = "") As String
        SearchForTyedSoFar = ""
        Dim runFullNameSearch As Boolean = False
        Dim searchInFrontOfText As Boolean = False
        ' The settings decide whether the typed text asks for a full list instead of a text match;
        ' an empty entry without that request returns at once.
        settings.ShouldDoAFullNameSearch(TyedSoFar, runFullNameSearch, searchInFrontOfText)
        If TyedSoFar = "" And Not runFullNameSearch Then Exit Function
        Dim SelfrmDisplayList200 As frmDisplayList2Col
        While True
            LoadRecsIfNeedBe()
            SelfrmDisplayList200 = New frmDisplayList2Col

            SelfrmDisplayList200.ListViewBox.Items.Clear()

            Dim lvi As System.Windows.Forms.ListViewItem
            Dim code As String = ""
            Dim nameText As String = ""

            Dim globReccountSearch As Long = 0
            Dim globCode As String = ""

            Dim tl As Integer = Len(TyedSoFar)
            Dim tUTS As String = UCase$(TyedSoFar)
            ' A record matches text when its key starts with the upper-cased typed text or its
            ' name contains it, e.g. "40" matches key "4000" or a name containing "40".
            For Each pair As KeyValuePair(Of String, SageLine50glRec) In recList
                Dim SearchInField As String = ""
                nameText = pair.Value.Name
                Dim readyToAdd As Boolean = False
                ' When any filter is set, a record is kept if it matches at least one set filter
                ' and the text test. Filters combine as "any", not "all".
                If CInt(NominalReportingCategoryType) > -1 Or ReportCategory <> "" Or NominalMajType <> NominalMajTypeEnum.none Then
                    If NominalReportingCategoryType <> NominalTypeEnum.none Then
                        If NominalReportingCategoryType = pair.Value.NominalReportingCategoryType Then
                            If runFullNameSearch = True Then
                                readyToAdd = True
                            Else
                                If Left$(pair.Key, tl) = tUTS Or (InStr(UCase$(nameText), tUTS, CompareMethod.Text) > 0) Then readyToAdd = True
                            End If
                        End If
                    End If
                    If NominalMajType <> NominalMajTypeEnum.none Then
                        If NominalMajType = pair.Value.NominalReportingType Then
                            If runFullNameSearch = True Then
                                readyToAdd = True
                            Else
                                If Left$(pair.Key, tl) = tUTS Or (InStr(UCase$(nameText), tUTS, CompareMethod.Text) > 0) Then readyToAdd = True
                            End If
                        End If
                    End If


                    If ReportCategory <> "" Then
                        If ReportCategory = pair.Value.ReportCategory Then
                            If runFullNameSearch = True Then
                                readyToAdd = True
                            Else
                                If Left$(pair.Key, tl) = tUTS Or (InStr(UCase$(nameText), tUTS, CompareMethod.Text) > 0) Then readyToAdd = True
                            End If
                        End If
                    End If

                Else
                    If runFullNameSearch = True Then
                        readyToAdd = True
                    Else
                        If Left$(pair.Key, tl) = tUTS Or (InStr(UCase$(nameText), tUTS, CompareMethod.Text) > 0) Then readyToAdd = True
                    End If
                End If

                ' The posting filter is applied last and can remove a record that matched above.
                If potingOnly Then
                    If Not pair.Value.AllowJournalsToBePosted Then
                        readyToAdd = False
                    End If
                End If

                If readyToAdd = True Then
                    ' The first match is remembered and preselected, so a single match can be
                    ' returned without showing the list.
                    If globReccountSearch = 0 Then globCode = pair.Key
                    lvi = New System.Windows.Forms.ListViewItem
                    lvi.Text = pair.Key
                    If globReccountSearch = 0 Then lvi.Selected = True
                    lvi.SubItems.Add(nameText)
                    SelfrmDisplayList200.ListViewBox.Items.Add(lvi)
                    globReccountSearch = globReccountSearch + 1
                End If
            Next
            If globReccountSearch = 1 Then
                If andReturnCommaName Then
                    SearchForTyedSoFar = globCode & ", " & GetName(globCode, "", "")
                Else
                    SearchForTyedSoFar = globCode
                End If
                Exit While
            ElseIf globReccountSearch > 0 Then
                SelfrmDisplayList200.Text = WindowTitle

                SelfrmDisplayList200.SetColWidth(0, "Code", 110)
                SelfrmDisplayList200.SetColWidth(1, "Name", -1)
                SelfrmDisplayList200.enableRefresh()
                Dim s As DialogResult = SelfrmDisplayList200.ShowDialog()
                ' Refresh in the dialog clears the cache and the loop rebuilds the list from
                ' reloaded records; OK returns the chosen code, and cancel returns "".
                If SelfrmDisplayList200.retRefresh Then
                    ResetAllCache()
                Else
                    If SelfrmDisplayList200.retOk = True Then
                        SearchForTyedSoFar = SelfrmDisplayList200.ret_Code
                        If andReturnCommaName Then
                            SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar, "", "")
                        End If
                    End If
                    Exit While
                End If
            Else
                Exit While
            End If
        End While
        SelfrmDisplayList200 = Nothing

    End Function

    ''' <summary>
    ''' none is -1, so the real types start at 0 (Expense) and a value above -1 means a type filter
    ''' is set.
    ''' </summary>
    Enum NominalTypeEnum
        none = -1
        Expense
        Income
        Asset
        Liability
    End Enum

    Enum NominalMajTypeEnum
        none = -1
        PL
        Bal
    End Enum

    ''' <summary>
    ''' Any value without its own case, including none, gives "None".
    ''' </summary>
    Public Function NominalTypeToTxt(ByVal ty As SageLine200gl.NominalTypeEnum) As String
        Select Case ty
            Case Is = NominalTypeEnum.Asset : Return "Asset"
            Case Is = NominalTypeEnum.Expense : Return "Expense"
            Case Is = NominalTypeEnum.Income : Return "Income"
            Case Is = NominalTypeEnum.Liability : Return "Liability"
            Case Else
                Return "None"
        End Select
    End Function

    Public Function getNominalMajTypeToTxt(ByVal ty As SageLine200gl.NominalMajTypeEnum) As String
        Select Case ty
            Case Is = NominalMajTypeEnum.Bal : Return "Balance Sheet"
            Case Is = NominalMajTypeEnum.PL : Return "Profit and Loss"
        End Select
        Return "None"
    End Function

    ''' <summary>
    ''' Holds one cached nominal code combination as loaded by LoadRecsIfNeedBe; the constructor
    ''' sets empty text, zero flags and the none types, so a record whose load steps failed keeps
    ''' these defaults.
    ''' </summary>
    Public Class SageLine50glRec


        Public Code As String
        Public Name As String
        Public costCentre As String
        Public department As String
        Public ReportCategory As String
        ''' <summary>
        ''' Taken from the ledger's JournalsAllowed value; nonzero means journals may be posted.
        ''' </summary>
        Public AllowJournalsToBePosted As Integer
        Public NominalReportingCategoryType As NominalTypeEnum
        Public NominalReportingType As NominalMajTypeEnum
        Public NominalCodeDbKey As Int64

        Public Sub New()
            Code = ""
            Name = ""
            costCentre = ""
            department = ""
            ReportCategory = ""
            AllowJournalsToBePosted = 0
            NominalReportingCategoryType = NominalTypeEnum.none
            NominalReportingType = NominalMajTypeEnum.none
            NominalCodeDbKey = 0

        End Sub
        ''' <summary>
        ''' Returns a multi-line text of the record's fields, one "label:value" line each, for
        ''' display or logging.
        ''' </summary>
        Public Function RecordToText() As String
            RecordToText = "Code:" & Code & ", " & Name & vbCrLf
            RecordToText = RecordToText & "CatCode:" & ReportCategory & vbCrLf
            RecordToText = RecordToText & "Name:" & Name & vbCrLf
            RecordToText = RecordToText & "department:" & department & vbCrLf
            RecordToText = RecordToText & "costCentre:" & costCentre & vbCrLf
            RecordToText = RecordToText & "AllowJournalsToBePosted:" & CStr(AllowJournalsToBePosted) & vbCrLf
            RecordToText = RecordToText & "NominalReportingCategoryType:" & CStr(NominalReportingCategoryType) & vbCrLf
            RecordToText = RecordToText & "NominalReportingType:" & CStr(NominalReportingType) & vbCrLf
        End Function
    End Class


End Class
