' Holds one lookup cache for each kind of customer and supplier reference data read from Sage 200:
' role categories, salutations, factor houses, payment groups, credit positions, finance charges
' and credit bureaus. It also opens a modal ledger form. Each nested class fills its inherited
' recList in LoadRecsIfNeedBe only while listRead is false, so every lookup calls it first and the
' Sage collection is read once. Most of the classes also map database keys to codes in idIndex.
' The getObjByName functions skip the cache and query Sage live, and ResetAllCache fans out to
' every cache.
Imports System.Data.SqlClient
Imports Sage.Accounting
Imports Sage.Accounting.Common
Imports Sage.Accounting.Projects
Imports Sage.Accounting.Stock
Imports Sage.Accounting.StockAdjustments
Imports Sage.Accounting.BankingManaged
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.SalesLedger
Imports Sage.ObjectStore

Public Class SageLine200custSupp
    ' assign an copy of all objects needed, so they get all there data

    Public bureau As New SageLine200BureausClass
    ''' <summary>
    ''' The caches are created along with this holder and stay empty until their first lookup, so
    ''' building the holder reads nothing from Sage.
    ''' </summary>
    Public financeCharges As New SageLine200FinanceCharges
    Public creditPositions As New SageLine200CreditPositions
    Public factorHouse As New SageLine200factorHouse
    Public payGroup As New SageLine200payGroup
    Public contactSaluatation As New SageLine200contactSaluation
    Public roleCategory As New SageLine200RoleCatClass

    ''' <summary>
    ''' All seven members are reset here. Because roleCategory is typed as the derived class, its
    ''' Shadows ResetAllCache runs, which also clears its name-to-key dictionary.
    ''' </summary>
    Sub ResetAllCache() ' call this to free up memory of all non-soft caches
        bureau.ResetAllCache()
        financeCharges.ResetAllCache()
        creditPositions.ResetAllCache()
        factorHouse.ResetAllCache()
        payGroup.ResetAllCache()
        roleCategory.ResetAllCache()
        contactSaluatation.ResetAllCache()
    End Sub

    Sub ResetCacheSoft() ' call this to free up memory of all soft caches only
        ' no softs in this class
    End Sub

    ''' <summary>
    ''' ShowDialog blocks until the user closes the form. The timer is switched on beforehand so it
    ''' is already running inside the modal loop, and the form is disposed afterwards.
    ''' </summary>
    Sub showLedger(AccCode As String, _IsCustomer As Boolean)
        Dim frm As New frmShowLedger
        With frm
            .AccCode = AccCode
            .IsCustomer = _IsCustomer
            .Timer1.Enabled = True
            .ShowDialog()
        End With
        frm.Dispose()
        frm = Nothing
    End Sub


    ''' <summary>
    ''' Unlike the other caches, recList here is keyed by a running index rather than by the role
    ''' text. idIndex maps each role's database key to that index, and name_ID_list maps the role
    ''' text back to the database key.
    ''' </summary>
    Public Class SageLine200RoleCatClass
        Inherits SageLine50_CommonSearch1
        Public name_ID_list As New Dictionary(Of String, Long)
        Public Overrides Sub LoadRecsIfNeedBe()

            ' Once listRead is set, later calls return at once, so the Sage roles are read only
            ' until the next reset.
            If listRead Then Exit Sub
            Dim ledgerAccount As SYSTraderContactRole

            name_ID_list.Clear()
            CodeName = "Role Category"

            If DebugTimings Then LogStart()
            ' The index advances for every role, blank ones included. With roles "A", "", "B", the
            ' keys used are 0 and 2, and 1 is left unused.
            Dim i As Long = 0

            CodeIsANumber = True
            Dim TempCodeIsANumber As Boolean = False


            Dim ContactRoles As SYSTraderContactRoles = SYSTraderContactRolesFactory.Factory.CreateNew

            For Each ledgerAccount In ContactRoles
                Dim Code As String = ledgerAccount.Role
                Dim Description As String = ""
                If Code <> "" Then
                    If Not recList.ContainsKey(i) Then
                        recList.Add(i, Code)
                        idIndex.add(ledgerAccount.SYSTraderContactRoleDbKey, i)
                        ' Role texts must be unique here, because Dictionary.Add throws when a key
                        ' is already present.
                        name_ID_list.Add(Code, ledgerAccount.SYSTraderContactRoleDbKey)
                    End If
                End If
                i += 1 ' all other data ignored
            Next
            If DebugTimings Then LogEnd("Role:" & i, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' Resolves in two steps. The database key gives the stored index through idIndex, and that
        ''' index gives the role text through recList. For example, key 42 stored at index 2 returns
        ''' "B". The result is "#INVALID" when either step fails.
        ''' </summary>
        Function GetNameByID(ByVal ID) As String
            LoadRecsIfNeedBe()
            Dim RetVal As String = "#INVALID"

            ' now lookup the IFLKeys2 for that code, and return the data if there.
            Dim tempCode As String = idIndex.GetCode(CLng(ID))
            If tempCode <> "#INVALID" Then
                If recList.ContainsKey(tempCode) Then
                    RetVal = recList(tempCode)
                End If
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Returns 0 for an unknown role. Shadows hides the base method, so a caller holding a
        ''' base-typed reference gets the base version instead.
        ''' </summary>
        Shadows Function GetIDByName(code As String) As Long
            LoadRecsIfNeedBe()

            Dim RetVal As Long = 0
            If name_ID_list.ContainsKey(code) Then

                RetVal = name_ID_list.Item(code)

            End If
            Return RetVal
        End Function


        Shadows Sub ResetAllCache() ' call this to free up memory of all non-soft caches
            name_ID_list.Clear()
            MyBase.ResetAllCache()
        End Sub

    End Class
    ''' <summary>
    ''' Stores each salutation code as both key and value of recList, and maps its database key to
    ''' the code in idIndex.
    ''' </summary>
    Class SageLine200contactSaluation
        Inherits SageLine50_CommonSearch1
        Public Overrides Sub LoadRecsIfNeedBe()
            Dim ledgerAccount As Salutation

            If listRead Then Exit Sub

            If DebugTimings Then LogStart()
            Dim i As Long = 0
            Dim accList As Salutations = SalutationsFactory.Factory.CreateNew

            For Each ledgerAccount In accList
                Dim Code As String = ledgerAccount.Code
                If Code <> "" Then
                    If Not recList.ContainsKey(Code) Then recList.Add(Code, Code)
                    ' This runs even when the code is already in recList, so two database keys
                    ' that share a code both resolve to it.
                    idIndex.add(ledgerAccount.SalutationDBKey, Code)
                End If
                i += 1 ' all other data ignored
            Next
            If DebugTimings Then LogEnd("contact Saluation:" & i, False)
            listRead = True
        End Sub
        ''' <summary>
        ''' Looks the title up live in Sage, not in the cache. In silent mode a missing entry is
        ''' created only when autoAddSaluation is set; otherwise Nothing comes back with no error
        ''' text. In interactive mode, answering No sets DataErrorText and StopAllFlg and returns
        ''' Nothing. A created entry uses the title for both code and description and is saved with
        ''' Update, but a cache already loaded does not include it.
        ''' </summary>
        Function getObjByName(title As String, ByRef DataErrorText As String, ByRef StopAllFlg As Boolean, Optional Silent As Boolean = False, Optional autoAddSaluation As Boolean = False) As Salutation

            Dim obj As Salutation = SalutationFactory.Factory.FetchWithSalutationCode(title)
            If IsNothing(obj) Then
                If Silent Then
                    If autoAddSaluation Then
                        obj = SalutationFactory.Factory.CreateNew
                        obj.Code = title
                        obj.Description = title
                        obj.IsDefault = False
                        obj.Update()
                    End If
                Else
                    If MsgBox("Salucation '" & title & "' does not exist.  Create new entry?", MsgBoxStyle.Question Or vbYesNo, ApplicationName) = MsgBoxResult.Yes Then
                        obj = SalutationFactory.Factory.CreateNew
                        obj.Code = title
                        obj.Description = title
                        obj.IsDefault = False
                        obj.Update()
                    Else
                        DataErrorText = "Stopped because invalid Salutation"
                        StopAllFlg = True
                    End If
                End If

            End If

            Return obj
        End Function
        ''' <summary>
        ''' Returns whatever idIndex gives for the key, with no further check against recList.
        ''' </summary>
        Function GetCodeByID(ByVal ID) As String
            LoadRecsIfNeedBe()
            Dim RetVal As String = "#INVALID"
            RetVal = idIndex.GetCode(CLng(ID))
            Return RetVal

        End Function
    End Class

    ''' <summary>
    ''' Caches factor house names as both key and value of recList, and maps each PLFactorHouse key
    ''' to its name.
    ''' </summary>
    Class SageLine200factorHouse
        Inherits SageLine50_CommonSearch1
        Public Overrides Sub LoadRecsIfNeedBe()

            Dim ledgerAccount As FactorHouse

            If listRead Then Exit Sub

            CodeName = "Factor House"

            If DebugTimings Then LogStart()
            ' The counter starts at 1, so the logged count is one above the records read: three
            ' factor houses log 4.
            Dim i As Long = 1

            Dim accList As FactorHouses = FactorHousesFactory.Factory.CreateNew
            CodeIsANumber = True
            For Each ledgerAccount In accList
                Dim Code As String = ledgerAccount.Name
                If Code <> "" Then
                    If Not recList.ContainsKey(Code) Then recList.Add(Code, Code)
                    idIndex.add(ledgerAccount.PLFactorHouse, Code)
                End If
                i += 1 ' all other data ignored
            Next
            If DebugTimings Then LogEnd("factorHouse:" & i, False)
            listRead = True
        End Sub
        ''' <summary>
        ''' Queries Sage directly with a Name filter and returns the first match, so a name missing
        ''' from the cache can still be found.
        ''' </summary>
        Function getObjByName(name As String) As FactorHouse

            Dim obj As FactorHouses = FactorHousesFactory.Factory.CreateNew
            obj.Query.Filters.Add(New Filter("Name", name))
            Return obj.First

        End Function
    End Class

    ''' <summary>
    ''' Built on the second search base. recList is keyed by payment group code, with the
    ''' description as value, and no idIndex entries are made.
    ''' </summary>
    Class SageLine200payGroup
        Inherits SageLine50_CommonSearch2

        Public Overrides Sub LoadRecsIfNeedBe()

            Dim ledgerAccount As PaymentGroup

            If listRead Then Exit Sub

            CodeName = "Pay Group"

            If DebugTimings Then LogStart()
            Dim i As Long = 1

            Dim accList As PaymentGroups = PaymentGroupsFactory.Factory.CreateNew
            CodeIsANumber = True
            For Each ledgerAccount In accList
                Dim Description As String = ledgerAccount.Description
                If Description <> "" Then
                    ' There is no ContainsKey check here, so codes must be unique. Groups with a
                    ' blank description are left out of the cache.
                    recList.Add(ledgerAccount.Code, Description)
                End If
                i += 1 ' all other data ignored
            Next
            If DebugTimings Then LogEnd("payGroup:" & i, False)
            listRead = True
        End Sub
        ''' <summary>
        ''' Filters the live Sage collection on Code rather than reading the cached description.
        ''' </summary>
        Function getObjByName(ByVal Code As String) As PaymentGroup

            Dim obj As PaymentGroups = PaymentGroupsFactory.Factory.CreateNew
            obj.Query.Filters.Add(New Filter("Code", Code))
            Return obj.First

        End Function
    End Class
    Class SageLine200CreditPositions
        Inherits SageLine50_CommonSearch1
        ''' <summary>
        ''' The incoming value is first passed through the inherited GetName. Because recList maps
        ''' each name to itself, a cached name comes back unchanged before the Sage query filters on
        ''' Name.
        ''' </summary>
        Function getObjByName(ByVal Code As String) As SYSCreditPosition
            Dim obj As SYSCreditPositions = SYSCreditPositionsFactory.Factory.CreateNew
            Dim descr As String = GetName(Code)
            obj.Query.Filters.Add(New Filter("Name", descr))

            Return obj.First
        End Function
        ''' <summary>
        ''' Uses the position name as both key and value, and records SYSCreditPositionID against it
        ''' in idIndex.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()

            If listRead Then Exit Sub
            Dim obj As SYSCreditPosition


            CodeName = "Credit Positions"

            If DebugTimings Then LogStart()
            Dim i As Long = 1

            Dim accList As SYSCreditPositions = SYSCreditPositionsFactory.Factory.CreateNew
            CodeIsANumber = True
            For Each obj In accList
                Dim Code As String = obj.Name
                If Code <> "" Then
                    If Not recList.ContainsKey(Code) Then recList.Add(Code, Code)
                    idIndex.add(obj.SYSCreditPositionID, Code)
                End If
                i += 1 ' all other data ignored
            Next
            If DebugTimings Then LogEnd("credit Positions:" & i, False)
            listRead = True
        End Sub
    End Class

    Class SageLine200FinanceCharges
        Inherits SageLine50_CommonSearch1
        ''' <summary>
        ''' Only recList is filled, with each description as both key and value. No database keys
        ''' are recorded, so this cache offers no ID lookup of its own.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()

            Dim ledgerAccount As FinanceCharge

            If listRead Then Exit Sub

            CodeName = "Finance Charges"


            If DebugTimings Then LogStart()
            Dim i As Long = 1

            Dim accList As FinanceCharges = FinanceChargesFactory.Factory.CreateNew
            CodeIsANumber = True
            For Each ledgerAccount In accList
                Dim Code As String = ledgerAccount.Description
                If Code <> "" Then
                    If Not recList.ContainsKey(Code) Then
                        ' no values so need to change
                        recList.Add(Code, Code)
                    End If
                End If
                i += 1 ' all other data ignored
            Next
            If DebugTimings Then LogEnd("Finance Charges:" & i, False)
            listRead = True
        End Sub

    End Class

    Class SageLine200BureausClass
        Inherits SageLine50_CommonSearch1
        ''' <summary>
        ''' Same pattern as the credit positions: the bureau name goes in as key and value, and
        ''' SYSCreditBureauID maps to it in idIndex.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()

            Dim ledgerAccount As SYSCreditBureau

            If listRead Then Exit Sub

            CodeName = "Bureaus"

            If DebugTimings Then LogStart()
            Dim i As Long = 1

            Dim accList As SYSCreditBureaus = SYSCreditBureausFactory.Factory.CreateNew
            CodeIsANumber = True
            For Each ledgerAccount In accList
                Dim Code As String = ledgerAccount.Name
                If Code <> "" Then
                    If Not recList.ContainsKey(Code) Then recList.Add(Code, Code)
                    idIndex.add(ledgerAccount.SYSCreditBureauID, Code)
                End If
                i += 1 ' all other data ignored
            Next
            If DebugTimings Then LogEnd("Bureaus:" & i, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' As with credit positions, the code is turned into a name through the cache, then matched
        ''' against the live bureau list by Name.
        ''' </summary>
        Function getObjByName(ByVal Code As String) As SYSCreditBureau
            Dim obj As SYSCreditBureaus = SYSCreditBureausFactory.Factory.CreateNew
            Dim descr As String = GetName(Code)
            obj.Query.Filters.Add(New Filter("Name", descr))

            Return obj.First
        End Function
    End Class


End Class
