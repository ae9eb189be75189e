' Caches Sage 200 reference lists (SOP payment methods, country codes, document layouts and users)
' so that entered text can be validated, turned into names and mapped from database IDs.
' Sage200lookup holds one lookup object per list, and ResetAllCache forwards to all four so each
' reloads on its next use. The user, payment method and country lookups inherit search behaviour
' from shared base classes and fill recList and idIndex in LoadRecsIfNeedBe. The document layout
' lookup keeps its own dictionary keyed by type and database key. Each loader is guarded by
' listRead or a non-empty list, so callers can use lookups freely and Sage is read only on first
' use or after a reset.
Imports System.Windows.Forms
Imports objTypes
Imports Sage.Accounting.SalesLedger
Imports Sage.MMS.SAA
Imports Sage.MMS.SAA.Client

''' <summary>
''' Container that exposes one lookup object per Sage reference list; all four are created with the
''' container and live as long as it does.
''' </summary>
Public Class Sage200lookup
    Public SopPaymentMethod As New SageLine200paymentMethod
    Public countryCode As New SageLine200CountryCodeClass
    Public docLayout As New SageLine200DocumentLayout
    Public users As New SageLine200users
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Clears every cached list so the next lookup reads Sage again; for the document layout this
    ''' empties its dictionary, and its loader treats an empty dictionary as not yet loaded.
    ''' </summary>
    Public Sub ResetAllCache()
        countryCode.ResetAllCache()
        docLayout.ResetAllCache()
        SopPaymentMethod.ResetAllCache()
        users.ResetAllCache()
    End Sub

    ''' <summary>
    ''' User lookup keyed by logon name, with idIndex mapping each Sage user number back to that
    ''' name.
    ''' </summary>
    Public Class SageLine200users
        Inherits SageLine50_CommonSearch1
        Public Sub New()
        End Sub

        Public Overrides Sub LoadRecsIfNeedBe()
            ' listRead is only set at the end of a complete pass, so if the loop throws part way,
            ' the next call runs the load again; the ContainsKey test keeps repeated names from
            ' failing the Add.
            If listRead Then Exit Sub


            CodeName = "User List"
            If Globals.DebugTimings Then Globals.LogStart()
            Dim RecsRead As Long = 0
            Dim recs As List(Of Sage.MMS.SAA.Client.User)
            recs = SAAClientAPI.GetUsers
            For Each rec As Sage.MMS.SAA.Client.User In recs
                Dim userName As String
                userName = rec.LogonName

                ' Users with a blank logon name are left out of both indexes but are still counted
                ' in RecsRead.
                If userName <> "" Then
                    ' When two users share a logon name, recList keeps one entry, while idIndex
                    ' still maps each user number to that shared name.
                    If Not recList.ContainsKey(userName) Then
                        recList.Add(userName, userName)
                    End If
                    idIndex.add(rec.UserNumber, userName)
                End If
                RecsRead += 1
            Next
            If Globals.DebugTimings Then Globals.LogEnd("Role:" & RecsRead, False)
            listRead = True
        End Sub
    End Class

    ''' <summary>
    ''' Payment method lookup keyed by method name, with idIndex mapping the Sage payment method ID
    ''' to the name.
    ''' </summary>
    Public Class SageLine200paymentMethod
        Inherits SageLine50_CommonSearch1
        Public Sub New()
        End Sub
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub
            If Globals.DebugTimings Then Globals.LogStart()
            Dim RecsRead As Long = 0
            Dim recs As New Sage.Accounting.SOP.SOPPaymentMethods(True)
            For Each rec As Sage.Accounting.SOP.SOPPaymentMethod In recs
                Dim recName As String = rec.Name
                If recName <> "" Then
                    If Not recList.ContainsKey(recName) Then
                        recList.Add(recName, recName)
                    End If
                    ' Maps the numeric payment method ID to its name, so an ID read from a Sage
                    ' record can be turned back into the name shown to the user.
                    idIndex.add(rec.SOPPaymentMethod, recName)
                End If
                RecsRead += 1
            Next
            If Globals.DebugTimings Then Globals.LogEnd("Role:" & RecsRead, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' Queries Sage directly rather than the cache, filtering on the exact Name, and returns
        ''' the first method the query yields.
        ''' </summary>
        Public Function getObjByCode(Name As String) As Sage.Accounting.SOP.SOPPaymentMethod
            Dim pms As New Sage.Accounting.SOP.SOPPaymentMethods(True)
            pms.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", Name))
            Return pms.First
        End Function
        ''' <summary>
        ''' Resolves a payment method name to the nominal of its bank account by fetching the
        ''' method, then passing its PaymentBankAccountDbKey to the bank account lookup; returns ""
        ''' when no method is found.
        ''' </summary>
        Public Function getBankNominal(Name As String) As String
            Dim recBank As String = ""
            Dim pm As Sage.Accounting.SOP.SOPPaymentMethod
            Dim pms As New Sage.Accounting.SOP.SOPPaymentMethods(True)
            pms.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", Name))
            pm = pms.First
            If Not IsNothing(pm) Then
                recBank = acc.curDB.gl.lookup.bankAccount.getBankNominal(pm.PaymentBankAccountDbKey)
            End If
            Return recBank
        End Function
    End Class

    ''' <summary>
    ''' Lookup of Sage document layout versions, grouped by document type, used to read and set the
    ''' layouts a customer or supplier prints with.
    ''' </summary>
    Public Class SageLine200DocumentLayout
        ''' <summary>
        ''' validateByName and the search compare these values directly with the SYSDocumentTypeID
        ''' stored from Sage, so each number must equal the Sage type ID it stands for; none (-1) is
        ''' the search default.
        ''' </summary>
        Public Enum SageLine200docType
            none = -1
            SOR = 0
            SIN = 1
            POR = 2
            PIN = 3
            SLCredit = 5
            statement = 4
        End Enum
        Public Class SageLine200docRec
            Public Name As String = ""
            Public docType As SageLine200docType = SageLine200docType.SOR
            Public dbKey As Long = 0
        End Class
        ''' <summary>
        ''' Keyed by "type_dbKey" (see LoadRecsIfNeedBe), so two layout versions with the same name
        ''' both get entries.
        ''' </summary>
        Public list As New Dictionary(Of String, SageLine200docRec)
        Public idIndex As New storeLongIndex
        ''' <summary>
        ''' Set by validateByName on each successful match and read by setCustomerLayoutDoc; a
        ''' failed validation leaves the previous value in place.
        ''' </summary>
        Dim lastDbKeyValidated As Long = 0
        ''' <summary>
        ''' idIndex holds codes of the form "type_dbKey", so the argument must be such a code rather
        ''' than a layout's display name.
        ''' </summary>
        Public Function GetIDbyName(Name As String) As Object
            Return idIndex.GetIDbyCode(Name)
        End Function
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Applies the named layouts to a trader's document types: for each type with a non-empty
        ''' name, the name is validated against that document type, and the layout is written only
        ''' when it differs from the current one. Returns True on every path; a rejected name is
        ''' reported only through DataErrorText, which validateByName fills.
        ''' </summary>
        Public Function setCustomerLayoutDoc(docs As Sage.Accounting.TradeLedger.TraderDocumentTypes, SLCredit As String, SIN As String, SOR As String, PIN As String, POR As String, statement As String, ByRef DataErrorText As String) As Object
            Dim ret As Object = True
            For Each doc As Sage.Accounting.TradeLedger.TraderDocumentType In docs

                Dim recDbKey As Long = doc.SYSDocumentLayoutVersionID
                Select Case doc.DocumentType
                    Case Sage.Accounting.DocumentTypeEnum.CustomerStatement
                        Select Case statement
                            ' An empty name leaves that document type's current layout unchanged.
                            Case ""
                            Case Else
                                If acc.curDB.lookup.docLayout.validateByName(statement, DataErrorText, SageLine200DocumentLayout.SageLine200docType.statement) Then
                                    ' Compares the validated layout's database key with the
                                    ' current one, so docs.Update runs only when something
                                    ' actually changes.
                                    If lastDbKeyValidated <> doc.SYSDocumentLayoutVersionID Then
                                        ' Records what was being set just before the write, so a
                                        ' failure in the Sage update can be reported with this
                                        ' context.
                                        LastErrorPosition2 = "Setting document type CustomerStatement = " & statement
                                        doc.SYSDocumentLayoutVersionID = lastDbKeyValidated
                                        ' Saves the collection right after each change, so every
                                        ' changed document type is written in a separate update.
                                        docs.Update()
                                    End If
                                End If
                        End Select
                    Case Sage.Accounting.DocumentTypeEnum.CustomerCreditNote
                        Select Case SLCredit
                            Case ""
                            Case Else
                                If acc.curDB.lookup.docLayout.validateByName(SLCredit, DataErrorText, SageLine200DocumentLayout.SageLine200docType.SLCredit) Then
                                    If lastDbKeyValidated <> doc.SYSDocumentLayoutVersionID Then
                                        LastErrorPosition2 = "Setting document type SalesCreditNotes = " & SLCredit
                                        doc.SYSDocumentLayoutVersionID = lastDbKeyValidated
                                        docs.Update()
                                    End If
                                End If
                        End Select
                    Case Sage.Accounting.DocumentTypeEnum.CustomerInvoice
                        Select Case SIN
                            Case ""
                            Case Else
                                If acc.curDB.lookup.docLayout.validateByName(SIN, DataErrorText, SageLine200DocumentLayout.SageLine200docType.SIN) Then
                                    If lastDbKeyValidated <> doc.SYSDocumentLayoutVersionID Then
                                        LastErrorPosition2 = "Setting document type SalesInvoice = " & SIN
                                        doc.SYSDocumentLayoutVersionID = lastDbKeyValidated
                                        docs.Update()
                                    End If
                                End If
                        End Select
                    Case Sage.Accounting.DocumentTypeEnum.CustomerOrder
                        Select Case SOR
                            Case ""
                            Case Else
                                If acc.curDB.lookup.docLayout.validateByName(SOR, DataErrorText, SageLine200DocumentLayout.SageLine200docType.SOR) Then
                                    If lastDbKeyValidated <> doc.SYSDocumentLayoutVersionID Then
                                        LastErrorPosition2 = "Setting document type SalesOrder = " & SOR
                                        doc.SYSDocumentLayoutVersionID = lastDbKeyValidated
                                        docs.Update()
                                    End If
                                End If
                        End Select
                    Case Sage.Accounting.DocumentTypeEnum.SupplierOrder
                        Select Case POR
                            Case ""
                            Case Else
                                If acc.curDB.lookup.docLayout.validateByName(POR, DataErrorText, SageLine200DocumentLayout.SageLine200docType.POR) Then
                                    If lastDbKeyValidated <> doc.SYSDocumentLayoutVersionID Then
                                        doc.SYSDocumentLayoutVersionID = lastDbKeyValidated
                                        docs.Update()
                                    End If
                                End If
                        End Select
                    Case Sage.Accounting.DocumentTypeEnum.SupplierInvoice
                        Select Case PIN
                            Case ""
                            Case Else
                                If acc.curDB.lookup.docLayout.validateByName(PIN, DataErrorText, SageLine200DocumentLayout.SageLine200docType.PIN) Then
                                    If lastDbKeyValidated <> doc.SYSDocumentLayoutVersionID Then
                                        LastErrorPosition2 = "Setting document type PurchaseInvoice = " & PIN
                                        doc.SYSDocumentLayoutVersionID = lastDbKeyValidated
                                        docs.Update()
                                    End If
                                End If
                        End Select
                End Select
            Next
            ' Always True here; callers must check DataErrorText to learn whether any name was
            ' rejected.
            Return ret
        End Function


        ''' <summary>
        ''' Returns the layout name set on a customer for credit notes, invoices or statements. The
        ''' three layout IDs are held in Static variables keyed only by the customer reference, so
        ''' repeated calls for the same customer reuse the IDs read on the first call.
        ''' </summary>
        Public Function getCustomerLayoutDoc(customer As Sage.Accounting.SalesLedger.Customer, docType As SageLine200docType) As String
            Dim ret As String = ""
            Static custCode As String = ""
            Static docStatement As Long = 0
            Static docSIN As Long = 0
            Static docSLCredit As Long = 0
            ' The cache refreshes only when the reference differs from the previous call, so a
            ' layout changed in Sage between two calls for the same customer is not seen until
            ' another customer is asked for.
            If customer.Reference <> custCode Then
                custCode = customer.Reference
                '===================
                Dim docs As Sage.Accounting.TradeLedger.TraderDocumentTypes
                docs = customer.GetDocumentTypes
                For Each doc As Sage.Accounting.TradeLedger.TraderDocumentType In docs
                    Select Case doc.DocumentType
                        Case Sage.Accounting.DocumentTypeEnum.CustomerCreditNote
                            docSLCredit = doc.SYSDocumentLayoutVersionID
                        Case Sage.Accounting.DocumentTypeEnum.CustomerInvoice
                            docSIN = doc.SYSDocumentLayoutVersionID
                        Case Sage.Accounting.DocumentTypeEnum.CustomerStatement
                            docStatement = doc.SYSDocumentLayoutVersionID
                    End Select
                Next
                '==============================
            End If
            ' Only SLCredit, SIN and statement are handled; any other docType returns "".
            Select Case docType
                Case SageLine200docType.SLCredit
                    ' Passing True makes an unknown or missing layout ID come back as "" rather
                    ' than "#INVALID".
                    ret = GetNameByID(docSLCredit, True)
                Case SageLine200docType.SIN
                    ret = GetNameByID(docSIN, True)
                Case SageLine200docType.statement
                    ret = GetNameByID(docStatement, True)
            End Select
            Return ret
        End Function

        ''' <summary>
        ''' Returns the enum member name, e.g. SIN gives "SIN" and SLCredit gives "SLCredit".
        ''' </summary>
        Public Function GetTypeName(docType As SageLine200docType) As String
            Return docType.ToString
        End Function

        ''' <summary>
        ''' Emptying list forces LoadRecsIfNeedBe to read the layouts again, because it tests only
        ''' list.Count.
        ''' </summary>
        Public Sub ResetAllCache()
            list.Clear()
        End Sub
        Public Function validateByName(CellValue As String, ByRef DataErrorText As String, docType As SageLine200docType) As Boolean
            Dim ret As Boolean = False
            LoadRecsIfNeedBe()
            Dim compValue As String = UCase(CellValue)
            ' Names are compared without regard to case. The first entry in list order with a
            ' matching name and the requested type wins.
            For Each rec In list
                If compValue = UCase(rec.Value.Name) And rec.Value.docType = docType Then
                    ret = True
                    ' Stores the matching layout's database key for setCustomerLayoutDoc to write.
                    lastDbKeyValidated = rec.Value.dbKey
                    Exit For
                End If
            Next
            ' The error text lists the name of every loaded layout of every document type, not
            ' only those of the requested type, e.g. "Document is invalid.  Valid codes are:A, B".
            If Not ret Then
                DataErrorText = "Document is invalid.  Valid codes are:"
                Dim ii As Long = 0
                For Each rec In list
                    If ii > 0 Then
                        DataErrorText &= ", " & rec.Value.Name
                    Else
                        DataErrorText &= rec.Value.Name
                    End If
                    ii += 1
                Next

            End If
            Return ret
        End Function
        ''' <summary>
        ''' Loads all layout versions once; if Sage returns no layouts that qualify, list stays
        ''' empty and each later call reads Sage again.
        ''' </summary>
        Public Sub LoadRecsIfNeedBe()
            If list.Count > 0 Then Exit Sub
            If Globals.DebugTimings Then Globals.LogStart()
            Dim RecsRead As Long = 0
            Dim tdts As Sage.Accounting.SystemManager.SYSDocumentLayoutVersions
            ' The factory's new collection enumerates every document layout version in the company
            ' database.
            tdts = Sage.Accounting.SystemManager.SYSDocumentLayoutVersionsFactory.Factory.CreateNew
            For Each tdt As Sage.Accounting.SystemManager.SYSDocumentLayoutVersion In tdts
                Dim recName As String
                recName = tdt.Name
                Dim recDocType As Long
                recDocType = tdt.SYSDocumentTypeID
                If recName <> "" And recDocType < 10 Then 'Exclude documents that aren't known as types in T/S
                    ' The database key comes from the record's primary key through the
                    ' PersistableBusinessObject base type; it identifies the layout version that
                    ' SYSDocumentLayoutVersionID refers to.
                    Dim recDbKey As Long = CType(tdt, Sage.Common.DataAccess.PersistableBusinessObject).PrimaryKey.GetDbKey
                    If Not list.ContainsKey(RecsRead) Then
                        Dim newRec As New SageLine200docRec
                        With newRec
                            .Name = recName
                            .dbKey = recDbKey
                            .docType = recDocType
                        End With
                        ' Example: a layout with type ID 1 and database key 42 gets the code
                        ' "1_42"; only the first record with a given code is kept.
                        Dim newCode As String = recDocType & "_" & recDbKey
                        If Not list.ContainsKey(newCode) Then
                            list.Add(newCode, newRec)
                        End If
                        ' Maps the database key back to the code, so GetNameByID can turn a stored
                        ' layout ID into its name.
                        idIndex.add(recDbKey, newCode)
                    End If
                End If
                ' Counts every row read, including ones skipped by the name and type test, for the
                ' timing log.
                RecsRead += 1
            Next
            If Globals.DebugTimings Then Globals.LogEnd("DocumentLayout:" & RecsRead, False)
        End Sub

        ''' <summary>
        ''' Finds layouts matching the typed text and the given type. One match returns its name
        ''' directly, several matches open a pick list, and no match returns "".
        ''' </summary>
        Public Function SearchForTyedSoFar(LookupInFilterRow As Boolean, TyedSoFar As String, WindowTitle As String, Optional docType As SageLine200docType = SageLine200docType.none) As String
            Dim ret As String = ""
            Dim fullSearch As Boolean = False
            Dim firstTime As Boolean = False
            ' Fills fullSearch from the settings; a full search lists every layout of the type
            ' whatever was typed.
            settings.ShouldDoAFullNameSearch(TyedSoFar, fullSearch, firstTime)

            ' With nothing typed and no full search there is nothing to match, so "" is returned
            ' without loading.
            If TyedSoFar = "" And Not fullSearch Then
                Return ret
            End If
' Target of the refresh button: the cache is cleared and the list is rebuilt from Sage.
getAgain:
            LoadRecsIfNeedBe()
            Dim items As New frmDisplayList2Col
            items.ListViewBox.Items.Clear()
            Dim defItemlvItem As System.Windows.Forms.ListViewItem
            Dim defItemsCode As String = ""
            Dim defItemName As String = ""
            Dim defItemDbKey As Long = 0
            Dim defRet As String = ""
            Dim tylen As Integer = Len(TyedSoFar)
            Dim compValue As String = UCase(TyedSoFar)
            For Each rec In list
                Dim recKey As String = ""
                Dim matchesLookup As Boolean = False 'Sql match
                Dim matchesFullSearch As Boolean = False
                defItemName = rec.Value.Name
                '======== Filter Type
                If fullSearch Then
                    matchesLookup = True
                Else
                    '========= Code search
                    recKey = rec.Key
                    ' A record matches when its code starts with the typed text, equals "T" plus
                    ' the typed text, or its name contains the typed text in any case. Example:
                    ' "1_4" matches code "1_42", and "inv" matches a layout named "Invoice".
                    If UCase(Left(recKey, tylen)) = compValue Or recKey = "T" & compValue Or InStr(UCase(defItemName), compValue, vbTextCompare) > 0 Then
                        matchesLookup = True
                    End If
                End If
                If matchesLookup Then
                    ' Type filter: with the default none, a record passes only if its stored type
                    ' is -1.
                    If docType <> rec.Value.docType Then matchesLookup = False
                End If
                If matchesLookup Then
                    ' defItemDbKey counts matches; the first match is kept as the default result
                    ' and preselected in the list.
                    If defItemDbKey = 0 Then defRet = rec.Key
                    defItemlvItem = New ListViewItem
                    defItemlvItem.Text = rec.Key
                    defItemlvItem.SubItems.Add(defItemName)
                    If defItemDbKey = 0 Then defItemlvItem.Selected = True
                    items.ListViewBox.Items.Add(defItemlvItem)
                    defItemDbKey += 1
                Else
                End If
            Next
            ' Exactly one match skips the dialog and returns that layout's name.
            If defItemDbKey = 1 Then
                ret = GetName(defRet)
            ElseIf defItemDbKey > 0 Then
                items.SetColWidth(0, "", 0)
                items.Text = WindowTitle
                items.enableRefresh()

                Dim r As DialogResult = items.ShowDialog()
                ' Refresh disposes the dialog, empties the cache and jumps back to reload, so the
                ' list reflects layouts added in Sage meanwhile.
                If items.retRefresh Then
                    items.Dispose()
                    ResetAllCache()
                    GoTo getAgain
                End If
                If items.retOk Then
                    ' The dialog returns the selected code, which is converted to the layout name
                    ' before returning.
                    ret = items.ret_Code
                    ret = GetName(ret)
                End If
            End If
            items.Dispose()
            items = Nothing
            Return ret
        End Function

        ''' <summary>
        ''' Returns the layout name for a "type_dbKey" code, or "#INVALID" when the code is empty or
        ''' not loaded.
        ''' </summary>
        Public Function GetName(Code As String) As String
            Dim ret As String = "#INVALID"
            If Code = "" Then
                Return ret
            End If
            LoadRecsIfNeedBe()
            If list.ContainsKey(Code) Then
                ret = list(Code).Name
            End If
            Return ret
        End Function
        ''' <summary>
        ''' Returns the layout name for a database key; an unknown ID gives "" or "#INVALID"
        ''' according to InvalidasBlank.
        ''' </summary>
        Public Overridable Function GetNameByID(ID As Int64, Optional InvalidasBlank As Boolean = True) As String
            LoadRecsIfNeedBe()
            Dim ret As String
            If InvalidasBlank Then ret = "" Else ret = "#INVALID"
            Dim Code As String = idIndex.GetCode(ID)
            ' idIndex.GetCode can yield "#INVALID" or "", and both are treated as not found.
            If Code <> "#INVALID" And Code <> "" Then
                If list.ContainsKey(Code) Then
                    ret = list(Code).Name
                End If
            End If
            Return ret
        End Function
    End Class

    ''' <summary>
    ''' Country lookup keyed by country code, with the country name as value and idIndex mapping the
    ''' Sage country ID to the code.
    ''' </summary>
    Public Class SageLine200CountryCodeClass
        Inherits SageLine50_CommonSearch2


        Public Sub New()
        End Sub
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead Then Exit Sub


            ' CodeName appears at the start of the validation error text.
            CodeName = "Country Code"
            If Globals.DebugTimings Then Globals.LogStart()
            Dim RecsRead As Long = 0
            Dim recs As Sage.Accounting.SystemManager.CountryCodes
            recs = Sage.Accounting.SystemManager.CountryCodesFactory.Factory.CreateNew
            For Each rec As Sage.Accounting.SystemManager.CountryCode In recs
                Dim recCountry As String = rec.Code
                Dim recName As String = rec.Name
                ' When a code repeats, the first name is kept in recList, while idIndex still maps
                ' each row's ID to that code.
                If Not recList.ContainsKey(recCountry) Then recList.Add(recCountry, recName)
                idIndex.add(rec.SYSCountryCode, recCountry)
                RecsRead += 1
            Next
            If Globals.DebugTimings Then Globals.LogEnd("Role:" & RecsRead, False)
            listRead = True
        End Sub
        ''' <summary>
        ''' Fetches the country record from Sage by code on each call, without using the cache.
        ''' </summary>
        Public Function getObjByCode(CountryCode As String) As Sage.Accounting.SystemManager.CountryCode
            Return Sage.Accounting.SystemManager.CountryCodeFactory.Factory.Fetch(CountryCode)
        End Function

        ''' <summary>
        ''' Returns the country name for a code or name, or "#INVALID". It validates through the
        ''' shared lookup on acc.curDB rather than this instance, so that instance's cache is the
        ''' one loaded.
        ''' </summary>
        Public Function getNameByCodeOrName(CellValue As String) As Object
            Tools.Text.ExtractCodeIfNeedBe(CellValue, ",")
            Dim codeOut As String = ""
            Dim errorText As String = ""
            Dim countryName As String = ""
            If acc.curDB.lookup.countryCode.validateByIdOrName(CellValue, errorText, codeOut, countryName) Then
                Return countryName
            End If
            Return "#INVALID"
        End Function
        ''' <summary>
        ''' Resolves text to a country in three stages: an exact code, then the longest whole
        ''' country name found inside the text, then a unique match on the first four letters.
        ''' CountryCode and CountryName are set only on success.
        ''' </summary>
        Public Function validateByIdOrName(CellValue As String, ByRef DataErrorText As String, ByRef CountryCode As String, ByRef CountryName As String) As Boolean
            LoadRecsIfNeedBe()
            Dim ret As Boolean = False

            '====================
            CellValue = UCase(CellValue)
            ' Exact code match after upper-casing the input, so "gb" finds an entry keyed "GB".
            If recList.ContainsKey(CellValue) Then
                ret = True
                CountryCode = CellValue
                CountryName = recList(CellValue)
            Else
                '==========================================
                '         Now try to compare by country name
                '=========================================
                Dim bestLen As Integer = 0
                For Each ent In recList
                    ' This tests whether the typed text contains a whole country name, not the
                    ' reverse. A longer entry that includes a full name therefore matches, and the
                    ' longest country name that fits wins.
                    If Len(ent.Value) > bestLen AndAlso InStr(CellValue, UCase(ent.Value), vbTextCompare) > 0 Then
                        ret = True
                        CountryCode = ent.Key
                        CountryName = ent.Value
                        ' Later entries must have strictly longer names to replace the current
                        ' match, so of two equally long names the first in list order is kept.
                        bestLen = Len(ent.Value)
                    End If

                Next
                If Not ret Then

                    '=========================================
                    '    The full country name was't found so 
                    '    try to get a match on country start
                    '=========================================

                    Dim matching As Long = 0
                    Dim matchedCode As String = ""
                    Dim matchedName As String = ""
                    For Each ent In recList
                        ' Compares the first four letters of the input and the name. Example:
                        ' "FRANCIA" gives "FRAN", which matches "France"; input shorter than four
                        ' letters must equal the whole four-letter start of the name.
                        If Left(CellValue, 4) = UCase(Left(ent.Value, 4)) Then
                            matchedCode = ent.Key
                            matchedName = ent.Value
                            matching += 1
                        End If
                    Next
                    ' Only an unambiguous prefix is accepted: if two countries start with the same
                    ' four letters, matching is 2 and the text is rejected.
                    If matching = 1 Then
                        ret = True
                        CountryName = matchedName
                        CountryCode = matchedCode
                    End If
                End If
            End If
            '=============================
            If Not ret Then
                ' The error text lists every code followed by its name, e.g. "Country Code is
                ' invalid.  Valid codes are:GB, United Kingdom, FR, France".
                DataErrorText = CodeName & " is invalid.  Valid codes are:"
                Dim ii As Long = 0
                For Each rec In recList
                    If ii > 0 Then
                        DataErrorText &= ", " & rec.Key & ", " & rec.Value
                    Else
                        DataErrorText &= rec.Key & ", " & rec.Value
                    End If
                    ii += 1
                Next
            End If
            Return ret
        End Function
    End Class
End Class
