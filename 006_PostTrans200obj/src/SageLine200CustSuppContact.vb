Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions


''' <summary>
''' One instance holds the cache for one account or contact at a time, plus the row being imported,
''' so calls for different accounts through the same instance replace each other's state. The
''' role-column table, MainContactRoleID and the mapped-tag counts are kept across accounts because
''' ResetAllCache does not touch them.
''' </summary>
Public Class SageLine200CustSuppContact
    Dim skipTagNoValidation As Boolean = False  'If user holds down CTRL key during customer tag validation, this will be set to TRUE
    ''' <summary>
    ''' Account key of the contacts now held in currentContacts. LoadContactsForAccount reloads only
    ''' when a different key is requested, and ResetAllCache returns this to 0, so the next
    ''' account-mode call with a non-zero key always reloads.
    ''' </summary>
    Dim LastAccountDbKey As Int64 = 0
    ''' <summary>
    ''' Plays the same role as LastAccountDbKey for a single-contact load. Both are zeroed together
    ''' by ResetAllCache, so loading one contact also forgets which account was cached.
    ''' </summary>
    Dim LastContactDbKey As Int64 = 0
    ''' <summary>
    ''' Table-name prefix, "SLCustomer" or "PLSupplier", that the SQL loaders splice in front of
    ''' Contact, ContactValue and ContactRole. LoadContactsForAccount assigns it before calling
    ''' them, so the SQL loaders must not run before the first load call.
    ''' </summary>
    Dim AccPrefix As String = ""

    Dim haveAReasonToProcess As Boolean = False     'Flag which indicates we have got an item of data which requires processing
    Dim haveAReasonToProcessRoles As Boolean = False   'Flag which indicates we have got an item of data which ASSIGNs or CHANGES the role
    ''' <summary>
    ''' Contacts of the cached account, keyed by Sage contact key. The loaders insert with
    ''' Dictionary.Add and so depend on ResetAllCache having emptied it first; the import methods
    ''' test it to decide whether a contact already exists.
    ''' </summary>
    Public currentContacts As New Dictionary(Of Int64, SageLine200contact)
    ''' <summary>
    ''' The contact being assembled from the current sheet row. ImportSetFieldValues and
    ''' setContactID create it on demand and fill it field by field, and the import methods then
    ''' compare it with the loaded copy. ResetAllCache(True) keeps it, while a plain ResetAllCache()
    ''' drops it.
    ''' </summary>
    Public readInContact As SageLine200contact

    ''' <summary>
    ''' One slot per role tag. Tags 75 to 94 are twenty tags, so a role tag's slot, 1 + (TagID -
    ''' 75), never exceeds this value.
    ''' </summary>
    Const MaxRoleColumns = 20

    ''' <summary>
    ''' Highest slot used in each value array, which holds slots 1 to 4. The related-value methods
    ''' start at MaxRelatedPhoneNumbers - 2, which is 2, because slot 1 carries the default value
    ''' that the import writes directly onto the Sage contact.
    ''' </summary>
    Const MaxRelatedPhoneNumbers = 4

    ''' <summary>
    ''' Role columns known to this import or extract. Slots run from 1 to RoleColumnTopIndex, and
    ''' slot 0 is never filled. A contact's RoleColumn(k) string and this table's slot k describe
    ''' the same role, so both must be indexed the same way.
    ''' </summary>
    Public RoleColumn(MaxRoleColumns) As Sage200RoleColumn
    ''' <summary>
    ''' Count of filled RoleColumn slots. A value of 0 means role columns have not been loaded, and
    ''' Role_LoadRolesForColumns uses that as its load-once test.
    ''' </summary>
    Public RoleColumnTopIndex As Int64
    Private MainContactID As Int64 = 0 'Account main contact
    ''' <summary>
    ''' Filled from the IsDefaultRole flag by Role_LoadRolesForColumns. The loaders make a contact
    ''' that is preferred for this role the MainContactID.
    ''' </summary>
    Private MainContactRoleID As Int64 = 0 'Role id of preferred contact - only one allowed

    ''' <summary>
    ''' Number of consecutive phone-number tags mapped, as counted by ValidateTagSet. The loaders
    ''' compare each contact's value count with it and stop the extract when a contact holds more
    ''' values than the sheet can show. A count of 0 turns that check off.
    ''' </summary>
    Public PhoneTopMapCount As Int64 = 0
    Public MobileTopMapCount As Int64 = 0
    Public FaxTopMapCount As Int64 = 0
    Public emailTopMapCount As Int64 = 0
    ''' <summary>
    ''' For phones, faxes and mobiles these counts come from the subscriber-number tags alone; the
    ''' country and area tags are not counted. For e-mail and web they count the value tags
    ''' themselves.
    ''' </summary>
    Public webTopMapCount As Int64 = 0

    ''' <summary>
    ''' Selects Sales Ledger customer tables and objects or Purchase Ledger supplier ones, both in
    ''' the loaders and in the role filter.
    ''' </summary>
    Public Enum Sage200custSuppContType
        Customer
        Supplier
    End Enum

    ''' <summary>
    ''' The values match the SYSContactTypeID codes read by LoadContactDetailsMSQL and the type ids
    ''' passed to AddNew in the related-value methods: 0 phone, 1 fax, 2 e-mail, 3 web, 5 mobile. No
    ''' member uses 4.
    ''' </summary>
    Public Enum Sage20SYSContactTypeID
        phone = 0
        fax = 1
        email = 2
        web = 3
        mobile = 5
    End Enum

    ''' <summary>
    ''' One role column: the Sage role key, its name and the sheet column it sits in. Only
    ''' Role_readRoleColumnHeadings fills columnNo; Role_LoadRolesForColumns leaves it at 0.
    ''' </summary>
    Public Class Sage200RoleColumn
        Public SYSTraderContactRoleDbKey As Int64 = 0
        Public Name As String = ""
        Public columnNo As Int64 = 0
    End Class

    ''' <summary>
    ''' Pending change to one role column of one contact. add alone means the role is new, and
    ''' delete alone means it is dropped. Both set means the value changes between "Y" and "P",
    ''' which the role methods carry out as a delete followed by an add.
    ''' </summary>
    Public Class Sage200RoleColumnEdit
        Public NewValue As String = ""
        Public delete As Boolean = False
        Public add As Boolean = False
        Public RoleColumnIndex As Int64 = 0
        ''' <summary>
        ''' Sheet column of the role. It is passed on so the template can act on that column after a
        ''' role is added.
        ''' </summary>
        Public RoleCoumnNo As Int64 = 0
    End Class

    ''' <summary>
    ''' Reused by the related-value methods as a pending deletion of one contact value. RoleDbKey
    ''' holds the value's Sage key, and name holds text used for messages only.
    ''' </summary>
    Public Class Sage200RoleColumnDelete
        Public name As String = ""
        Public RoleDbKey As Int64 = 0
    End Class


    ''' <summary>
    ''' One contact, either loaded from Sage or read from a sheet row. It is flattened into fixed
    ''' slots so the two versions can be compared slot by slot.
    ''' </summary>
    Public Class SageLine200contact
        Public ContactID As Int64 = 0

        Public AccCode As String = ""
        Public DefaultContact As Boolean = False

        Public Salutation As String = ""
        Public FirstName As String = ""
        Public MiddleName As String = ""
        Public LastName As String = ""

        ''' <summary>
        ''' A bound of 4 gives slots 0 to 4. Slot 0 is unused, slot 1 is the default value, and
        ''' slots 2 to 4 are extra values.
        ''' </summary>
        Public Phone(4) As SageLine200contactPhone
        Public Mobile(4) As SageLine200contactPhone
        Public Fax(4) As SageLine200contactPhone
        Public email(4) As SageLine200contactWebEmail
        Public web(4) As SageLine200contactWebEmail
        ''' <summary>
        ''' Count of slots filled by a loader, used as the upper bound when extracting. The import
        ''' fills slots directly through AddToNewList and leaves these at 0, so on readInContact
        ''' they say nothing about which slots are set.
        ''' </summary>
        Public PhoneTopIndex As Int64 = 0
        Public MobileTopIndex As Int64 = 0
        Public FaxTopIndex As Int64 = 0
        Public emailTopIndex As Int64 = 0
        Public webTopIndex As Int64 = 0

        ''' <summary>
        ''' Holds one entry per role slot: "P" when the contact is preferred for the role, "Y" when
        ''' the role is merely assigned, and otherwise empty or Nothing. Empty and Nothing both
        ''' compare equal to "" in VB.
        ''' </summary>
        Public RoleColumn(MaxRoleColumns) As String


        ''' <summary>
        ''' Builds a readable dump of the contact for inspection: a name line, then each set value
        ''' indented, then each role slot that holds a flag, shown with its slot number.
        ''' </summary>
        Public Function RecordToText() As String
            Dim rtn As String = ""

            rtn = "Name:" & Salutation & " " & FirstName & " " & MiddleName & " " & LastName & vbNewLine

            For xx As Int64 = 1 To PhoneTopIndex
                ' Phone-type values print only when ValueSet is True, which the loaders set. A
                ' record filled by the import prints none of them unless a matching step has
                ' marked the value.
                If Phone(xx).ValueSet Then
                    rtn = rtn + "    Phone:" & Phone(xx).RecordToText & vbNewLine
                End If
            Next

            For xx As Int64 = 1 To MobileTopIndex
                If Mobile(xx).ValueSet Then
                    rtn = rtn + "    Mobile:" & Mobile(xx).RecordToText & vbNewLine
                End If
            Next

            For xx As Int64 = 1 To FaxTopIndex
                If Fax(xx).ValueSet Then
                    rtn = rtn + "    Fax:" & Fax(xx).RecordToText & vbNewLine
                End If
            Next

            For xx As Int64 = 1 To emailTopIndex
                ' E-mail and web values print when their text is non-empty, because the loaders do
                ' not set ValueSet on them.
                If email(xx).txtValue <> "" Then
                    rtn = rtn + "    email:" & email(xx).txtValue & vbNewLine
                End If
            Next

            For xx As Int64 = 1 To webTopIndex
                If web(xx).txtValue <> "" Then
                    rtn = rtn + "    web:" & web(xx).txtValue & vbNewLine
                End If
            Next

            ' Walks every role slot up to the fixed maximum rather than a top index, because role
            ' slots are positional and can be sparse.
            For xx As Int64 = 1 To MaxRoleColumns
                If RoleColumn(xx) <> "" Then
                    rtn = rtn + "         " & xx & ":" & RoleColumn(xx) & vbNewLine
                End If
            Next

            Return rtn
        End Function

    End Class

    ''' <summary>
    ''' Single-text contact value, either an e-mail address or a web address, together with its key.
    ''' </summary>
    Public Class SageLine200contactWebEmail
        Public txtValue As String = ""
        Public dbKey As Int64 = 0
        ''' <summary>
        ''' Only GetWebEmailAlreadyExisting sets this, when a loaded value matches a new one.
        ''' </summary>
        Public ValueSet As Boolean = False
    End Class

    ''' <summary>
    ''' A phone, fax or mobile number split the way Sage stores it: country code, area code and
    ''' subscriber number.
    ''' </summary>
    Public Class SageLine200contactPhone
        Public CountryCode As String = ""
        Public AreaCode As String = ""
        Public Number As String = ""
        ''' <summary>
        ''' True on values loaded from Sage. GetPhoneAlreadyExisting treats only entries with False
        ''' as available and sets True on the one it matches, so one existing value cannot pair with
        ''' two new ones.
        ''' </summary>
        Public ValueSet As Boolean = False
        Public ContactValueID As Int64 = 0
        ''' <summary>
        ''' Key stored by the loader: the contact value row key in the SQL loader, but the contact
        ''' key in the object-store loaders.
        ''' </summary>
        Public dbKey As Int64 = 0

        Public Function RecordToText() As String
            Return CountryCode & " " & AreaCode & " " & Number
        End Function

    End Class


    ''' <summary>
    ''' Drops the cached contacts and cache keys so the next LoadContactsForAccount call reloads.
    ''' Pass True when the sheet row being imported must survive the reload. Role columns,
    ''' MainContactRoleID and the mapped-tag counts are kept.
    ''' </summary>
    Public Sub ResetAllCache(Optional ByVal dontClearNewRec As Boolean = False _
                              )
        currentContacts.Clear()
        If dontClearNewRec = False Then
            readInContact = Nothing
        End If
        ' Cleared so that GetTagValue does not pick a main contact left over from the previous
        ' account when the newly loaded one has none.
        MainContactID = 0  'Account main contact
        LastAccountDbKey = 0
        LastContactDbKey = 0
    End Sub

    ''' <summary>
    ''' Checks that the customer tags of each value type are mapped without gaps, and stores how
    ''' many of each are mapped in the shared map counts. ValidateTagSet returns True for a gap,
    ''' which flips haveIssues to False. This method therefore returns True when every set is
    ''' consistent and False when any set had a gap.
    ''' </summary>
    Public Function validateTagsCustomer() As Boolean
        Dim haveIssues As Boolean = True

        'phone
        If ValidateTagSet(38, 41, PhoneTopMapCount, "CuPhone") Then
            haveIssues = False
        End If

        'Fax
        If ValidateTagSet(50, 53, FaxTopMapCount, "CuFaxNo") Then
            haveIssues = False
        End If

        'Mobile
        If ValidateTagSet(62, 65, MobileTopMapCount, "CuMobNo") Then
            haveIssues = False
        End If

        'e-mail
        If ValidateTagSet(66, 69, emailTopMapCount, "CuEmail") Then
            haveIssues = False
        End If

        'Web
        If ValidateTagSet(70, 73, webTopMapCount, "CuWeb") Then
            haveIssues = False
        End If

        'Roles
        Dim roleTopMapCount As Int64 = 0
        ' Role tags are checked for gaps as well, but their count goes into a local variable and
        ' is then discarded.
        If ValidateTagSet(75, 94, roleTopMapCount, "CuRole") Then
            haveIssues = False
        End If

        ' Holding Ctrl while this runs sets skipTagNoValidation. The loaders then keep going when
        ' a contact has more values than mapped tags, instead of stopping the extract. This class
        ' only ever sets the flag and never clears it.
        If My.Computer.Keyboard.CtrlKeyDown = True Then
            skipTagNoValidation = True
        End If

        Return haveIssues
    End Function


    ''' <summary>
    ''' Runs the same checks as validateTagsCustomer for the Cc-prefixed tag names and writes the
    ''' same shared map counts. It has no Ctrl-key override.
    ''' </summary>
    Public Function validateTagsCustomerContact() As Boolean
        Dim haveIssues As Boolean = True

        'phone
        If ValidateTagSet(38, 41, PhoneTopMapCount, "CcPhone") Then
            haveIssues = False
        End If

        'Fax
        If ValidateTagSet(50, 53, FaxTopMapCount, "CcFaxNo") Then
            haveIssues = False
        End If

        'Mobile
        If ValidateTagSet(62, 65, MobileTopMapCount, "CcMobNo") Then
            haveIssues = False
        End If


        'e-mail
        If ValidateTagSet(66, 69, emailTopMapCount, "CcEmail") Then
            haveIssues = False
        End If

        'Web
        If ValidateTagSet(70, 73, webTopMapCount, "CcWeb") Then
            haveIssues = False
        End If

        'Roles
        Dim roleTopMapCount As Int64 = 0
        If ValidateTagSet(75, 94, roleTopMapCount, "CcRole") Then
            haveIssues = False
        End If

        Return haveIssues
    End Function


    ''' <summary>
    ''' Runs the same checks for the Su-prefixed supplier tag names, with the same inverted result
    ''' and no Ctrl-key override.
    ''' </summary>
    Public Function validateTagsSupplier() As Boolean
        Dim haveIssues As Boolean = True

        'phone
        If ValidateTagSet(38, 41, PhoneTopMapCount, "SuPhone") Then
            haveIssues = False
        End If

        'Fax
        If ValidateTagSet(50, 53, FaxTopMapCount, "SuFaxNo") Then
            haveIssues = False
        End If

        'Mobile
        If ValidateTagSet(62, 65, MobileTopMapCount, "SuMobNo") Then
            haveIssues = False
        End If

        'e-mail
        If ValidateTagSet(66, 69, emailTopMapCount, "SuEmail") Then
            haveIssues = False
        End If

        'Web
        If ValidateTagSet(70, 73, webTopMapCount, "SuWeb") Then
            haveIssues = False
        End If

        'Roles
        Dim roleTopMapCount As Int64 = 0
        If ValidateTagSet(75, 94, roleTopMapCount, "SuRole") Then
            haveIssues = False
        End If

        Return haveIssues
    End Function


    ''' <summary>
    ''' Runs the same checks for the Sc-prefixed supplier-contact tag names, filling the same shared
    ''' map counts.
    ''' </summary>
    Public Function validateTagsSupplierContact() As Boolean
        Dim haveIssues As Boolean = True

        'phone
        If ValidateTagSet(38, 41, PhoneTopMapCount, "ScPhone") Then
            haveIssues = False
        End If

        'Fax
        If ValidateTagSet(50, 53, FaxTopMapCount, "ScFaxNo") Then
            haveIssues = False
        End If

        'Mobile
        If ValidateTagSet(62, 65, MobileTopMapCount, "ScMobNo") Then
            haveIssues = False
        End If

        'e-mail
        If ValidateTagSet(66, 69, emailTopMapCount, "ScEmail") Then
            haveIssues = False
        End If

        'Web
        If ValidateTagSet(70, 73, webTopMapCount, "ScWeb") Then
            haveIssues = False
        End If

        'Roles
        Dim roleTopMapCount As Int64 = 0
        If ValidateTagSet(75, 94, roleTopMapCount, "ScRole") Then
            haveIssues = False
        End If

        Return haveIssues
    End Function


    ''' <summary>
    ''' Scans tag IDs from startTag to endTag and requires the mapped ones (those with a sheet
    ''' column) to form one unbroken run starting at startTag. Count returns how many were mapped
    ''' before any gap. Returns True when a problem was shown to the user.
    ''' </summary>
    Private Function ValidateTagSet(ByVal startTag As Int64, ByVal endTag As Int64, ByRef Count As Int64, ByVal TagName As String) As Boolean
        Dim haveIssues As Boolean = False
        Count = 0
        ' Seeding lastTagNo with startTag lets the gap test also catch a run that starts two or
        ' more places late. For example, with tags 38 to 41 and only 40 mapped, 40 - 38 = 2 is
        ' reported as a gap.
        Dim lastTagNo As Int64 = startTag

        For TagNo As Int64 = startTag To endTag
            If templateStructure.tagDefinitions.GetTagColumnByID(TagNo) > 0 Then
                ' Example with 38, 39 and 41 mapped: 39 - 38 = 1 passes, then 41 - 39 = 2 shows
                ' the message and stops the scan with Count = 2.
                If TagNo - lastTagNo > 1 Then
                    MsgBox("You have specified tags for " & TagName & ".  These must be consistantly specified.  You can not specify 1,2 and 4 and miss out 3.", vbCritical, ApplicationName)
                    haveIssues = True
                    Exit For
                End If
                lastTagNo = TagNo
                Count = Count + 1
            End If
        Next


        If Count > 0 Then
            ' A run that starts one place late, such as only 39 and 40 mapped, passes the loop
            ' because 39 - 38 = 1. The first tag of the set is therefore checked separately here.
            If templateStructure.tagDefinitions.GetTagColumnByID(startTag) = 0 Then
                MsgBox("Missing tag " & TagName & "1.  These tags must run consistantly 1,2,3, etc...." & _
                    "  You can not specify 1,2 and 4 and miss out 3.", vbCritical, ApplicationName)
                haveIssues = True
            End If
        End If

        Return haveIssues

    End Function


    ''' <summary>
    ''' Sets the contact key on the row being imported, first creating the row record if no field
    ''' has been read yet.
    ''' </summary>
    Public Sub setContactID(ByVal ID As Int64)
        If IsNothing(readInContact) Then
            readInContact = New SageLine200contact
        End If
        readInContact.ContactID = ID

    End Sub

    ''' <summary>
    ''' Stores one tagged sheet cell into readInContact and notes whether the row carries ordinary
    ''' data or role data. It always returns True. Bad e-mail or web text is reported through
    ''' DataErrorText and the value is not stored. Tag IDs not listed here store nothing but still
    ''' mark the row as needing processing.
    ''' </summary>
    Public Function ImportSetFieldValues(ByVal TagID As Int64, ByVal CellValue As Object, ByRef DataErrorText As String) As Boolean
        Dim haveAReasonToProcessRole As Boolean = False
        Dim rtn As Boolean = False

        If IsNothing(readInContact) Then
            ' The record is created on demand, so a row's cells can arrive in any order.
            readInContact = New SageLine200contact
        End If

        'Apply data no-matter if its duplicate or new
        With readInContact
            Select Case TagID
                Case 16
                    .AccCode = CellValue
                Case 17
                    ' Val reads a leading number, so an empty cell gives 0, the key that marks a
                    ' contact as new.
                    .ContactID = Val(CellValue)
                Case 24
                    ' "YES" in any case after trimming, and an empty cell, map to True and False;
                    ' these are the forms GetTagValue writes on extract. Any other text goes
                    ' through VB's implicit conversion to Boolean.
                    Select Case UCase(Trim(CStr(CellValue)))
                        Case "YES"
                            .DefaultContact = True
                        Case ""
                            .DefaultContact = False
                        Case Else
                            .DefaultContact = CellValue
                    End Select
                Case 25
                    .Salutation = CellValue
                Case 26
                    .FirstName = CellValue
                Case 27
                    .MiddleName = CellValue
                Case 28
                    .LastName = CellValue
                ' Each group of four tags fills one part of value slots 1 to 4. The first argument
                ' picks the part and the array in AddToNewList, and TagID minus the group's first
                ' tag gives a 0-based slot. For example, tag 40 calls AddToNewList(3, 2), which
                ' sets the subscriber number of Phone(3).
                Case 30, 31, 32, 33
                    AddToNewList(1, TagID - 30, CellValue)
                Case 34, 35, 36, 37
                    AddToNewList(2, TagID - 34, CellValue)
                Case 38, 39, 40, 41
                    AddToNewList(3, TagID - 38, CellValue)
                Case 42, 43, 44, 45
                    AddToNewList(4, TagID - 42, CellValue)
                Case 46, 47, 48, 49
                    AddToNewList(5, TagID - 46, CellValue)
                Case 50, 51, 52, 53
                    AddToNewList(6, TagID - 50, CellValue)
                Case 54, 55, 56, 57
                    AddToNewList(7, TagID - 54, CellValue)
                Case 58, 59, 60, 61
                    AddToNewList(8, TagID - 58, CellValue)
                Case 62, 63, 64, 65
                    AddToNewList(9, TagID - 62, CellValue)
                Case 66, 67, 68, 69
                    ' A value that fails the check is not written, so that slot stays empty in
                    ' readInContact. The row is still accepted.
                    If Tools.Mail.IsValidEmail(CellValue, True) = False Then
                        DataErrorText = "Invalid email address"
                    Else
                        AddToNewList(10, TagID - 66, CellValue)
                    End If
                Case 70, 71, 72, 73
                    If Tools.Internet.IsValidWebAddress(CellValue, True) = False Then
                        DataErrorText = "Invalid web address"
                    Else
                        AddToNewList(11, TagID - 70, CellValue)
                    End If
            End Select

            ' Tags 75 to 94 are the twenty role columns: tag 75 is slot 1 and tag 94 is slot 20.
            ' Only the first letter matters: "Y..." assigns the role and "P..." makes the contact
            ' preferred for it. Anything else leaves the slot as it was, which on a fresh record
            ' is empty.
            If (TagID > 74) And (TagID < 95) Then
                haveAReasonToProcessRole = True
                Dim Index As Int64 = 1 + (TagID - 75)
                If Index <= MaxRoleColumns Then
                    Select Case UCase(Left(CellValue, 1))
                        Case "Y"
                            .RoleColumn(Index) = "Y"
                        Case "P"
                            .RoleColumn(Index) = "P"
                    End Select
                End If
            End If

        End With

        ' Role tags raise the role flag and all other tags raise the general flag. Both are class
        ' fields that are only ever set to True, so once any row has carried data the import
        ' methods also process every later row.
        If haveAReasonToProcessRole = False Then
            haveAReasonToProcess = True
        Else
            haveAReasonToProcessRoles = True
        End If
        Return True

    End Function


    ''' <summary>
    ''' Writes one part of one value into readInContact, creating the slot object on first use.
    ''' fieldNo 1 to 3 are phone country, area and number; 4 to 6 are the same for fax; 7 to 9 for
    ''' mobile; 10 is e-mail and 11 is web. index arrives 0-based from the tag offset and is turned
    ''' into slot 1 to 4.
    ''' </summary>
    Private Sub AddToNewList(ByVal fieldNo As Int64, ByVal index As Int64, ByVal CellValue As Object)
        'Note: passed Index MUST run from 0 and we increment it to run 1...
        index = index + 1

        ' A phone's three parts arrive as separate cells. Whichever part comes first creates the
        ' slot object, and the other parts fill it in later.
        Select Case fieldNo
            Case 1, 2, 3
                If IsNothing(readInContact.Phone(index)) Then
                    readInContact.Phone(index) = New SageLine200contactPhone
                End If
                Select Case fieldNo
                    Case 1
                        readInContact.Phone(index).CountryCode = CellValue
                    Case 2
                        readInContact.Phone(index).AreaCode = CellValue
                    Case 3
                        readInContact.Phone(index).Number = CellValue
                End Select
            Case 4, 5, 6
                If IsNothing(readInContact.Fax(index)) Then
                    readInContact.Fax(index) = New SageLine200contactPhone
                End If
                Select Case fieldNo
                    Case 4
                        readInContact.Fax(index).CountryCode = CellValue
                    Case 5
                        readInContact.Fax(index).AreaCode = CellValue
                    Case 6
                        readInContact.Fax(index).Number = CellValue
                End Select

            Case 7, 8, 9
                If IsNothing(readInContact.Mobile(index)) Then
                    readInContact.Mobile(index) = New SageLine200contactPhone
                End If
                Select Case fieldNo
                    Case 7
                        readInContact.Mobile(index).CountryCode = CellValue
                    Case 8
                        readInContact.Mobile(index).AreaCode = CellValue
                    Case 9
                        readInContact.Mobile(index).Number = CellValue
                End Select
            Case 10
                If IsNothing(readInContact.email(index)) Then
                    readInContact.email(index) = New SageLine200contactWebEmail
                End If
                readInContact.email(index).txtValue = CellValue
            Case 11
                If IsNothing(readInContact.web(index)) Then
                    readInContact.web(index) = New SageLine200contactWebEmail
                End If
                readInContact.web(index).txtValue = CellValue
        End Select
    End Sub


    ''' <summary>
    ''' Applies readInContact to a customer contact. It finds the existing Sage contact by key, or
    ''' adds a new one when the key is not among the loaded contacts. It then copies name,
    ''' salutation and slot 1 of each value type, saves the customer, and reconciles extra values
    ''' and roles through SLupdateRelated. Returns False only after a lookup failure or an
    ''' unexpected exception, with DataErrorText set.
    ''' </summary>
    Public Function SLImportProcessCustomer(ByVal CuRef As String, ByVal ContactDbKey As Int64, ByVal customer As Sage.Accounting.SalesLedger.Customer _
                                      , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean _
                                      , ByVal LastRowEOFChanged As Int64 _
                                      , Optional ByVal Silent As Boolean = False _
                                      , Optional ByVal autoAddSaluation As Boolean = False _
                                       ) As Boolean
        Dim rtn As Boolean = False
        Dim custContact As CustomerContact, isNew As Boolean = False
        Dim currentContact As SageLine200contact

        ' Nothing is touched unless ImportSetFieldValues has recorded at least one field.
        If (haveAReasonToProcess Or haveAReasonToProcessRoles) Then

            'Lets get the contacts held against this account
            LoadContactsForAccount(Sage200custSuppContType.Customer, 0, ContactDbKey)

            ' The load above runs in contact mode with this key, which keeps readInContact. A zero
            ' key, or a key the load did not return, is treated as a new contact and added to the
            ' customer.
            If Not currentContacts.ContainsKey(ContactDbKey) Then
                custContact = customer.Contacts.AddNew(customer)
                isNew = True
            Else
                ' The Sage object is taken from the customer's own Contacts collection, so the
                ' edited object belongs to the customer whose Update saves it below.
                For Each cContact As Sage.Accounting.SalesLedger.CustomerContact In customer.Contacts
                    If cContact.SLCustomerContactDbKey = ContactDbKey Then
                        custContact = cContact
                        Exit For
                    End If
                Next
                ' Exit Function here returns False and leaves the error text for the caller.
                If IsNothing(custContact) Then
                    DataErrorText = "SYSTEM ERROR Could Not find contact " & ContactDbKey
                    Exit Function
                End If
            End If

            'Get current contact if one exists
            If ContactDbKey = 0 Then
                currentContact = New SageLine200contact
            Else
                ' With a zero key there is no earlier state. An empty record therefore serves as
                ' the current contact, and every value in readInContact counts as new in the
                ' reconcile step.
                currentContact = currentContacts(ContactDbKey)   'As COntact already loaded here...
            End If

            Dim targetSalu As Sage.Accounting.Common.Salutation = Nothing
            ' The salutation is looked up by the text read from the sheet, with Silent and
            ' autoAddSaluation passed through to the lookup. When the lookup returns Nothing, the
            ' contact's salutation is left unchanged.
            targetSalu = acc.curDB.custsuppLookup.contactSaluatation.getObjByName(readInContact.Salutation, DataErrorText, StopAllFlg, Silent, autoAddSaluation)
            If Not IsNothing(targetSalu) Then
                custContact.Salutation = targetSalu
            End If


            custContact.FirstName = readInContact.FirstName
            custContact.MiddleName = readInContact.MiddleName
            custContact.LastName = readInContact.LastName

            ' Slot 1 of each value type is written onto the contact's default telephone, fax,
            ' mobile, e-mail and website. A slot the row never filled is skipped, so the
            ' corresponding Sage value stays as it was.
            If Not IsNothing(readInContact.Phone(1)) Then
                custContact.DefaultTelephone.ValueCountryCode = readInContact.Phone(1).CountryCode
                custContact.DefaultTelephone.ValueAreaCode = readInContact.Phone(1).AreaCode
                custContact.DefaultTelephone.ValueSubscriberNumber = readInContact.Phone(1).Number
            End If

            If Not IsNothing(readInContact.Fax(1)) Then
                custContact.DefaultFax.ValueCountryCode = readInContact.Fax(1).CountryCode
                custContact.DefaultFax.ValueAreaCode = readInContact.Fax(1).AreaCode
                custContact.DefaultFax.ValueSubscriberNumber = readInContact.Fax(1).Number
            End If

            If Not IsNothing(readInContact.Mobile(1)) Then
                custContact.DefaultMobile.ValueCountryCode = readInContact.Mobile(1).CountryCode
                custContact.DefaultMobile.ValueAreaCode = readInContact.Mobile(1).AreaCode
                custContact.DefaultMobile.ValueSubscriberNumber = readInContact.Mobile(1).Number
            End If

            If Not IsNothing(readInContact.email(1)) Then
                custContact.DefaultEmail.Value = readInContact.email(1).txtValue
            End If

            If Not IsNothing(readInContact.web(1)) Then
                custContact.DefaultWebsite.Value = readInContact.web(1).txtValue
            End If


            Dim ActionText As String = "Update Contact " & CuRef & " Name:" & readInContact.FirstName & " = " & readInContact.LastName
            Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContact"
            ' Registers the contact and its object path with acc.exceptionHandler before the save
            ' that HandleException may retry.
            acc.exceptionHandler.AddAllowables(custContact, objectPath)

' Retry point. When HandleException returns non-zero after a Sage exception, control jumps back
' here and Update runs again.
updFail:
            Try
                customer.Update()

                If isNew Then
                    ' A new contact receives its key only when the customer is saved. The key is
                    ' therefore written back into the current row's tag 17 cell so the sheet
                    ' records which contact the row created.
                    templateStructure.RowCurrent_SetCellValueByTagID(17, custContact.SLCustomerContactDbKey.ToString)
                End If

                ' Other tagged values get processed here...
                SLupdateRelated(customer, CuRef, custContact, currentContact, readInContact, DataErrorText, StopAllFlg, LastRowEOFChanged)

            Catch ex As SageAccountingException
                ' A zero result means the handler did not ask for a retry. Execution then leaves
                ' the Try block and the method still returns True.
                If acc.exceptionHandler.HandleException(custContact, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                    GoTo updFail
                End If
            Catch ex As Exception
                ' Any other exception ends the method with False and a message naming the account
                ' and contact.
                DataErrorText = "Update Contact:" & CuRef & " Name:" & readInContact.FirstName & "  " & readInContact.LastName & " - " & ex.Message
                Exit Function
            End Try

        End If
        rtn = True

        Return rtn
    End Function

    ''' <summary>
    ''' Supplier counterpart of SLImportProcessCustomer. It follows the same steps using Purchase
    ''' Ledger contact objects, PLSupplierContactDbKey and PLupdateRelated.
    ''' </summary>
    Public Function PLImportProcessSupplier(ByVal CuRef As String, ByVal ContactDbKey As Int64, ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier _
                              , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean _
                              , ByVal LastRowEOFChanged As Int64 _
                               ) As Boolean
        Dim rtn As Boolean = False
        Dim suppContact As SupplierContact, isNew As Boolean = False
        Dim currentContact As SageLine200contact

        If (haveAReasonToProcess Or haveAReasonToProcessRoles) Then

            'Lets get the contacts held against this account
            LoadContactsForAccount(Sage200custSuppContType.Supplier, 0, ContactDbKey)

            If Not currentContacts.ContainsKey(ContactDbKey) Then
                suppContact = supplier.Contacts.AddNew(supplier)
                isNew = True
            Else
                For Each sContact As Sage.Accounting.PurchaseLedger.SupplierContact In supplier.Contacts
                    If sContact.PLSupplierContactDbKey = ContactDbKey Then
                        suppContact = sContact
                        Exit For
                    End If
                Next
                If IsNothing(suppContact) Then
                    DataErrorText = "SYSTEM ERROR Could Not find contact " & ContactDbKey
                    Exit Function
                End If
            End If

            'Get current contact if one exists
            If ContactDbKey = 0 Then
                currentContact = New SageLine200contact
            Else
                currentContact = currentContacts(ContactDbKey)   'As COntact already loaded here...
            End If


            ' Unlike the customer path, the lookup result is assigned directly, with no silent or
            ' auto-add option. A salutation that is not found therefore sets the contact's
            ' salutation to Nothing.
            suppContact.Salutation = acc.curDB.custsuppLookup.contactSaluatation.getObjByName(readInContact.Salutation, DataErrorText, StopAllFlg, False, False)
            suppContact.FirstName = readInContact.FirstName
            suppContact.MiddleName = readInContact.MiddleName
            suppContact.LastName = readInContact.LastName

            If Not IsNothing(readInContact.Phone(1)) Then
                suppContact.DefaultTelephone.ValueCountryCode = readInContact.Phone(1).CountryCode
                suppContact.DefaultTelephone.ValueAreaCode = readInContact.Phone(1).AreaCode
                suppContact.DefaultTelephone.ValueSubscriberNumber = readInContact.Phone(1).Number
            End If

            If Not IsNothing(readInContact.Fax(1)) Then
                suppContact.DefaultFax.ValueCountryCode = readInContact.Fax(1).CountryCode
                suppContact.DefaultFax.ValueAreaCode = readInContact.Fax(1).AreaCode
                suppContact.DefaultFax.ValueSubscriberNumber = readInContact.Fax(1).Number
            End If

            If Not IsNothing(readInContact.Mobile(1)) Then
                suppContact.DefaultMobile.ValueCountryCode = readInContact.Mobile(1).CountryCode
                suppContact.DefaultMobile.ValueAreaCode = readInContact.Mobile(1).AreaCode
                suppContact.DefaultMobile.ValueSubscriberNumber = readInContact.Mobile(1).Number
            End If

            If Not IsNothing(readInContact.email(1)) Then
                suppContact.DefaultEmail.Value = readInContact.email(1).txtValue
            End If

            If Not IsNothing(readInContact.web(1)) Then
                suppContact.DefaultWebsite.Value = readInContact.web(1).txtValue
            End If

            Dim ActionText As String = "Update Contact " & CuRef & " Name:" & readInContact.FirstName & " = " & readInContact.LastName
            Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContact"
            acc.exceptionHandler.AddAllowables(suppContact, objectPath)

updFail:
            Try
                supplier.Update()

                If isNew Then
                    ' As with customers, the new contact's key is written to the row's tag 17 cell
                    ' after the first save.
                    templateStructure.RowCurrent_SetCellValueByTagID(17, suppContact.PLSupplierContactDbKey.ToString)
                End If

                ' Other tagged values get processed here...
                PLupdateRelated(supplier, CuRef, suppContact, currentContact, readInContact, DataErrorText, StopAllFlg, LastRowEOFChanged)

            Catch ex As SageAccountingException
                If acc.exceptionHandler.HandleException(suppContact, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                    GoTo updFail
                End If
            Catch ex As Exception
                DataErrorText = "Update Contact:" & CuRef & " Name:" & readInContact.FirstName & "  " & readInContact.LastName & " - " & ex.Message
                Exit Function
            End Try

        End If

        rtn = True
        Return rtn
    End Function


    ''' <summary>
    ''' Brings a customer contact's roles in line with the sheet row. It compares newContact and
    ''' currentContact slot by slot to build one edit per changed role, keyed by the role's Sage
    ''' key. It then runs all deletions, including the delete half of each change, saving after
    ''' each. Finally it adds every remaining edit as a new contact role, preferred when the new
    ''' value is "P".
    ''' </summary>
    Public Sub Role_SLProcessRelatedRoles(ByVal customer As Sage.Accounting.SalesLedger.Customer, ByVal CuRef As String _
                                      , ByVal customerContact As Sage.Accounting.SalesLedger.CustomerContact _
                                      , ByVal currentContact As SageLine200contact, ByVal newContact As SageLine200contact _
                                      , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean _
                                      , ByVal LastRowEOFChanged As Int64)
        Dim NeedReReadContact As Boolean = False
        Dim HaveChangeEdit As Boolean = False
        Dim Edits As New Dictionary(Of String, Sage200RoleColumnEdit)

        ' Slot 0 is never filled on either record, so it compares equal and produces no edit.
        ' RoleColumnTopIndex bounds the loop so only known role columns are compared.
        For xx As Int64 = 0 To RoleColumnTopIndex
            ' Worked cases: current "" and new "Y" gives an add only; current "Y" and new "" gives
            ' a delete only; current "Y" and new "P" gives both, so the flag change is carried out
            ' by removing and re-adding the role.
            If newContact.RoleColumn(xx) <> currentContact.RoleColumn(xx) Then
                If newContact.RoleColumn(xx) = "" Then
                    'Delete
                    NeedReReadContact = True
                    Dim EditIt As New Sage200RoleColumnEdit
                    With EditIt
                        .delete = True
                        .RoleColumnIndex = xx
                        .RoleCoumnNo = RoleColumn(xx).columnNo
                    End With
                    ' The dictionary has String keys, so the Int64 role key is converted to its
                    ' decimal text here. Later lookups by ContactRoleDbKey go through the same
                    ' conversion.
                    Edits.Add(RoleColumn(xx).SYSTraderContactRoleDbKey, EditIt)
                Else
                    'Add
                    HaveChangeEdit = True
                    Dim EditIt As New Sage200RoleColumnEdit
                    With EditIt
                        .NewValue = newContact.RoleColumn(xx)
                        .RoleColumnIndex = xx
                        .RoleCoumnNo = RoleColumn(xx).columnNo

                        .add = True
                        If currentContact.RoleColumn(xx) = "" Then
                            'Do nothing in addition to .add set True
                        Else
                            'Change
                            .delete = True
                            NeedReReadContact = True
                        End If
                    End With
                    Edits.Add(RoleColumn(xx).SYSTraderContactRoleDbKey, EditIt)
                End If
            End If
        Next

        ' Deletions need the live role objects, so the contact's ContactRoles collection is
        ' scanned for keys that have a pending delete.
        If NeedReReadContact Then
apiForeignLowel:
            For Each contactRole As CustomerContactRole In customerContact.ContactRoles
                If Edits.ContainsKey(contactRole.ContactRoleDbKey) Then
                    If Edits(contactRole.ContactRoleDbKey).delete Then
                        ' Each deletion is validated, removed from the collection and then saved
                        ' through the parent customer, which is marked dirty before Update.
                        contactRole.ValidateDelete()
                        customerContact.ContactRoles.Remove(contactRole)
                        Dim ActionText As String = "Delete Contact Role " & CuRef & " " & RoleColumn(Edits(contactRole.ContactRoleDbKey).RoleColumnIndex).Name
                        Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContactRole"
                        acc.exceptionHandler.AddAllowables(customer, objectPath)
delFail:
                        Try
                            customer.IsDirty = True
                            customer.Update()
                            ' A change keeps its edit with delete cleared, so the add phase
                            ' re-creates the role. A pure deletion is removed from the dictionary.
                            If Edits(contactRole.ContactRoleDbKey).add Then
                                Edits(contactRole.ContactRoleDbKey).delete = False
                            Else
                                Edits.Remove(contactRole.ContactRoleDbKey)
                            End If
                            ' The collection changed while it was being enumerated, so the scan
                            ' restarts from the top. It ends after a full pass that finds no
                            ' pending delete.
                            GoTo apiForeignLowel

                        Catch ex As SageAccountingException
                            If acc.exceptionHandler.HandleException(customer, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                GoTo delFail
                            End If
                        Catch ex As Exception
                            DataErrorText = "Contact Role " & CuRef & " " & RoleColumn(Edits(contactRole.ContactRoleDbKey).RoleColumnIndex).Name
                            Exit Sub
                        End Try
                    End If
                End If
            Next
        End If

        ' The add phase runs for every edit still in the dictionary. Role_getRoleObj fetches the
        ' role definition by key, and the edit is skipped when that returns Nothing.
        If HaveChangeEdit Then
            For Each KeyValue As KeyValuePair(Of String, Sage200RoleColumnEdit) In Edits
                Dim targetRole As SYSTraderContactRole = Role_getRoleObj(KeyValue.Key)
                If Not IsNothing(targetRole) Then
                    Dim AddPref As Boolean = False
                    Dim PrefText As String = "YES"
                    ' The sheet flag "P" adds a preferred contact role, labelled PREF in messages.
                    ' Any other value adds an ordinary role, labelled YES.
                    If KeyValue.Value.NewValue = "P" Then
                        AddPref = True
                        PrefText = "PREF"
                    End If
                    Dim ActionText As String = "Add Contact Role " & CuRef & " " & RoleColumn(KeyValue.Value.RoleColumnIndex).Name & " " & PrefText
                    Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContactRole"
                    acc.exceptionHandler.AddAllowables(customer, objectPath)
cRoleFail:
                    Try
                        ' The new role is created on the contact and saved through the parent
                        ' customer; newRecord is not used afterwards.
                        Dim newRecord As Sage.Accounting.SalesLedger.CustomerContactRole = customerContact.ContactRoles.AddNew(customerContact, targetRole, AddPref)
                        customer.IsDirty = True
                        customer.Update()

                        ' After the save, the template's RowCurrent_RemoveOtherValuesInColumn is
                        ' called for this role's sheet column with "P" and "YES". RoleCoumnNo is 0
                        ' when the role columns came from Role_LoadRolesForColumns rather than
                        ' from sheet headings.
                        templateStructure.RowCurrent_RemoveOtherValuesInColumn(templateStructure.tagDefinitions.EOFTagNumberID _
                                                                                                , KeyValue.Value.RoleCoumnNo, "P", "YES", LastRowEOFChanged)


                    Catch ex As SageAccountingException
                        If acc.exceptionHandler.HandleException(customer, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                            GoTo cRoleFail
                        End If
                    Catch ex As Exception
                        DataErrorText = "Add Role " & CuRef & " " & RoleColumn(KeyValue.Value.RoleColumnIndex).Name & " " & PrefText
                        Exit Sub
                    End Try
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Supplier counterpart of Role_SLProcessRelatedRoles. It uses the same edit building, delete
    ''' pass and add pass, working on SupplierContactRole objects and saving through the supplier.
    ''' </summary>
    Public Sub Role_PLProcessRelatedRoles(ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier, ByVal CuRef As String _
                                          , ByVal supplierContact As Sage.Accounting.PurchaseLedger.SupplierContact _
                                          , ByVal currentContact As SageLine200contact, ByVal newContact As SageLine200contact _
                                          , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean _
                                          , ByVal LastRowEOFChanged As Int64)
        Dim NeedReReadContact As Boolean = False
        Dim HaveChangeEdit As Boolean = False
        Dim Edits As New Dictionary(Of String, Sage200RoleColumnEdit)

        For xx As Int64 = 0 To RoleColumnTopIndex
            If newContact.RoleColumn(xx) <> currentContact.RoleColumn(xx) Then
                If newContact.RoleColumn(xx) = "" Then
                    'Delete
                    NeedReReadContact = True
                    Dim EditIt As New Sage200RoleColumnEdit
                    With EditIt
                        .delete = True
                        .RoleColumnIndex = xx
                        .RoleCoumnNo = RoleColumn(xx).columnNo
                    End With
                    Edits.Add(RoleColumn(xx).SYSTraderContactRoleDbKey, EditIt)
                Else
                    'Add
                    HaveChangeEdit = True
                    Dim EditIt As New Sage200RoleColumnEdit
                    With EditIt
                        .NewValue = newContact.RoleColumn(xx)
                        .RoleColumnIndex = xx
                        .RoleCoumnNo = RoleColumn(xx).columnNo

                        .add = True
                        If currentContact.RoleColumn(xx) = "" Then
                            'Do nothing in addition to .add set True
                        Else
                            'Change
                            .delete = True
                            NeedReReadContact = True
                        End If
                    End With
                    Edits.Add(RoleColumn(xx).SYSTraderContactRoleDbKey, EditIt)
                End If
            End If
        Next


        If NeedReReadContact Then
apiForeignLowel:
            For Each contactRole As Sage.Accounting.PurchaseLedger.SupplierContactRole In supplierContact.ContactRoles
                If Edits.ContainsKey(contactRole.ContactRoleDbKey) Then
                    If Edits(contactRole.ContactRoleDbKey).delete Then
                        contactRole.ValidateDelete()
                        supplierContact.ContactRoles.Remove(contactRole)
                        Dim ActionText As String = "Delete Contact Role " & CuRef & " " & RoleColumn(Edits(contactRole.ContactRoleDbKey).RoleColumnIndex).Name
                        Dim objectPath As String = "Sage.Accounting.PurchaseLedger.SupplierContactRole"
                        acc.exceptionHandler.AddAllowables(supplier, objectPath)
delFail:
                        Try
                            supplier.IsDirty = True
                            supplier.Update()
                            If Edits(contactRole.ContactRoleDbKey).add Then
                                Edits(contactRole.ContactRoleDbKey).delete = False
                            Else
                                Edits.Remove(contactRole.ContactRoleDbKey)
                            End If
                            GoTo apiForeignLowel

                        Catch ex As SageAccountingException
                            If acc.exceptionHandler.HandleException(supplier, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                GoTo delFail
                            End If
                        Catch ex As Exception
                            DataErrorText = "Contact Role " & CuRef & " " & RoleColumn(Edits(contactRole.ContactRoleDbKey).RoleColumnIndex).Name
                            Exit Sub
                        End Try
                    End If
                End If
            Next
        End If

        If HaveChangeEdit Then
            For Each KeyValue As KeyValuePair(Of String, Sage200RoleColumnEdit) In Edits
                Dim targetRole As SYSTraderContactRole = Role_getRoleObj(KeyValue.Key)
                If Not IsNothing(targetRole) Then
                    Dim AddPref As Boolean = False
                    Dim PrefText As String = "YES"
                    If KeyValue.Value.NewValue = "P" Then
                        AddPref = True
                        PrefText = "PREF"
                    End If
                    Dim ActionText As String = "Add Contact Role " & CuRef & " " & RoleColumn(KeyValue.Value.RoleColumnIndex).Name & " " & PrefText
                    Dim objectPath As String = "Sage.Accounting.PurchaseLedger.SupplierContactRole"
                    acc.exceptionHandler.AddAllowables(supplier, objectPath)
cRoleFail:
                    Try
                        Dim newRecord As Sage.Accounting.PurchaseLedger.SupplierContactRole = supplierContact.ContactRoles.AddNew(supplierContact, targetRole, AddPref)
                        supplier.IsDirty = True
                        supplier.Update()

                        templateStructure.RowCurrent_RemoveOtherValuesInColumn(templateStructure.tagDefinitions.EOFTagNumberID _
                                                                                               , KeyValue.Value.RoleCoumnNo, "P", "YES", LastRowEOFChanged)


                    Catch ex As SageAccountingException
                        If acc.exceptionHandler.HandleException(supplier, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                            GoTo cRoleFail
                        End If
                    Catch ex As Exception
                        DataErrorText = "Add Role " & CuRef & " " & RoleColumn(KeyValue.Value.RoleColumnIndex).Name & " " & PrefText
                        Exit Sub
                    End Try
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Fetches one trader contact role definition by key through an object-store query, and First
    ''' yields the match. Callers pass the edit dictionary's String key, which VB converts to Int64
    ''' for this parameter.
    ''' </summary>
    Private Function Role_getRoleObj(ByVal SYSTRADERCONTACTROLEDBKEY As Int64) As SYSTraderContactRole
        Dim objSourceC As SYSTraderContactRoles = SYSTraderContactRolesFactory.Factory.CreateNew()
        objSourceC.Query.Filters.Add(New Sage.ObjectStore.Filter("SYSTraderContactRoleDbKey", SYSTRADERCONTACTROLEDBKEY))
        objSourceC.Find()
        Return objSourceC.First
    End Function

    ''' <summary>
    ''' Reconciles the supplier contact's phones, mobiles and faxes, then its e-mails and websites,
    ''' comparing the loaded contact's slots with the row's each time. Roles are processed last,
    ''' when any row has carried a role tag. Errors go into DataErrorText, and each later step still
    ''' runs after an earlier one fails.
    ''' </summary>
    Public Sub PLupdateRelated(ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier, ByVal CuRef As String _
                             , ByVal supplierContact As Sage.Accounting.PurchaseLedger.SupplierContact _
                             , ByVal currentContact As SageLine200contact, ByVal newContact As SageLine200contact _
                             , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean _
                             , ByVal LastRowEOFChanged As Int64)

        PLupdateRelatedPhone(supplier, Sage20SYSContactTypeID.phone, CuRef, supplierContact, currentContact.Phone, newContact.Phone, DataErrorText, StopAllFlg)
        PLupdateRelatedPhone(supplier, Sage20SYSContactTypeID.mobile, CuRef, supplierContact, currentContact.Mobile, newContact.Mobile, DataErrorText, StopAllFlg)
        PLupdateRelatedPhone(supplier, Sage20SYSContactTypeID.fax, CuRef, supplierContact, currentContact.Fax, newContact.Fax, DataErrorText, StopAllFlg)

        PLupdateRelatedWebEmail(supplier, Sage20SYSContactTypeID.email, CuRef, supplierContact, currentContact.email, newContact.email, DataErrorText, StopAllFlg)
        PLupdateRelatedWebEmail(supplier, Sage20SYSContactTypeID.web, CuRef, supplierContact, currentContact.web, newContact.web, DataErrorText, StopAllFlg)

        If haveAReasonToProcessRoles Then
            'Process relations (roles) here...
            Role_PLProcessRelatedRoles(supplier, CuRef, supplierContact, currentContact, newContact, DataErrorText, StopAllFlg, LastRowEOFChanged)
        End If
    End Sub


    ''' <summary>
    ''' Customer counterpart of PLupdateRelated, called after the contact itself has been saved.
    ''' </summary>
    Public Sub SLupdateRelated(ByVal customer As Sage.Accounting.SalesLedger.Customer, ByVal CuRef As String _
                               , ByVal customerContact As Sage.Accounting.SalesLedger.CustomerContact _
                               , ByVal currentContact As SageLine200contact, ByVal newContact As SageLine200contact _
                               , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean _
                               , ByVal LastRowEOFChanged As Int64)

        SLupdateRelatedPhone(customer, Sage20SYSContactTypeID.phone, CuRef, customerContact, currentContact.Phone, newContact.Phone, DataErrorText, StopAllFlg)
        SLupdateRelatedPhone(customer, Sage20SYSContactTypeID.mobile, CuRef, customerContact, currentContact.Mobile, newContact.Mobile, DataErrorText, StopAllFlg)
        SLupdateRelatedPhone(customer, Sage20SYSContactTypeID.fax, CuRef, customerContact, currentContact.Fax, newContact.Fax, DataErrorText, StopAllFlg)

        SLupdateRelatedWebEmail(customer, Sage20SYSContactTypeID.email, CuRef, customerContact, currentContact.email, newContact.email, DataErrorText, StopAllFlg)
        SLupdateRelatedWebEmail(customer, Sage20SYSContactTypeID.web, CuRef, customerContact, currentContact.web, newContact.web, DataErrorText, StopAllFlg)

        If haveAReasonToProcessRoles Then
            'Process relations (roles) here...
            Role_SLProcessRelatedRoles(customer, CuRef, customerContact, currentContact, newContact, DataErrorText, StopAllFlg, LastRowEOFChanged)
        End If
    End Sub


    ''' <summary>
    ''' Reconciles the extra values of one phone-like type for a customer contact against slots 2 to
    ''' 4 of the row. It first checks whether any new value is not among the loaded ones. Only then
    ''' does it overwrite existing non-preferred Sage values in turn, delete those left without a
    ''' partner, and add any new values still unused. Slot 1 and preferred Sage values are not
    ''' touched here.
    ''' </summary>
    Public Sub SLupdateRelatedPhone(ByVal customer As Sage.Accounting.SalesLedger.Customer, ByVal recType As Sage20SYSContactTypeID _
                                       , ByVal CuRef As String, ByVal customerContact As Sage.Accounting.SalesLedger.CustomerContact _
                                       , ByVal contactPhone() As SageLine200contactPhone, ByVal newContactPhone() As SageLine200contactPhone _
                                       , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean)
        Dim NeedReReadContact As Boolean = False
        Dim getCur As Int64

        'Firstly we work out which new values were present before against different rows.  As the row are not important,
        'we should minimise the update impact.
        For xx As Int64 = MaxRelatedPhoneNumbers - 2 To MaxRelatedPhoneNumbers
            ' Empty slots (Nothing) are skipped, so a row with no extra values never triggers the
            ' rewrite. GetPhoneAlreadyExisting marks the loaded value it matches, so one existing
            ' value cannot pair with two identical new ones.
            If Not IsNothing(newContactPhone(xx)) Then
                Dim ExistingAtIndex As Int64 = GetPhoneAlreadyExisting(contactPhone, newContactPhone(xx))
                If ExistingAtIndex = -1 Then
                    NeedReReadContact = True
                Else
                    newContactPhone(xx).ValueSet = True
                End If
            End If
        Next

        ' getCur is the next new slot to hand out, and GetNextPhoneRec advances it. The overwrite,
        ' delete and add phases share it, so each new slot is used at most once across them.
        getCur = MaxRelatedPhoneNumbers - 2
        ' Everything below runs only when at least one filled new slot found no match. Otherwise
        ' the method returns without touching Sage.
        If NeedReReadContact Then
            'We now take care for all Sage records which are not present in the new contact record and delete them
            Dim deleteIt As New Dictionary(Of String, Sage200RoleColumnDelete)

            'REMOVE phone numbers not required any more
            Dim telephones As CustomerContactValues
            ' The Sage collection is chosen by type, and any type other than phone or mobile is
            ' treated as fax.
            Select Case recType
                Case Sage20SYSContactTypeID.phone
                    telephones = customerContact.Telephones
                Case Sage20SYSContactTypeID.mobile
                    telephones = customerContact.Mobiles
                Case Else
                    telephones = customerContact.Faxes
            End Select

            For Each customerPhone As CustomerContactValue In telephones
                ' Preferred values correspond to slot 1 and the contact's default fields, so they
                ' are left out of the pairing.
                If customerPhone.IsPreferredValue = False Then
                    ' Example: Sage holds non-preferred values X, Y and Z, and the row has slots 2
                    ' and 3 set to A and B. X takes A, Y takes B, and Z gets Nothing from
                    ' GetNextPhoneRec and is queued for deletion.
                    Dim phone200 As SageLine200contactPhone = GetNextPhoneRec(getCur, newContactPhone)
                    Dim bolBlank As Boolean = False
                    If IsNothing(phone200) Then
                        bolBlank = True
                    Else
                        ' A slot whose three parts are all empty counts as no value, so a cleared
                        ' row entry deletes the Sage value it pairs with.
                        If phone200.AreaCode = "" And phone200.CountryCode = "" And phone200.Number = "" Then
                            bolBlank = True
                        End If
                    End If
                    If bolBlank = True Then
                        'We have ran out of new numbers and there is something currently in this row
                        Dim AddNew As New Sage200RoleColumnDelete
                        With AddNew
                            If Not IsNothing(phone200) Then
                                .name = phone200.CountryCode & " " & phone200.AreaCode & " " & phone200.Number
                            End If
                            .RoleDbKey = customerPhone.SLCustomerContactValueDbKey.ToString
                        End With
                        ' Keyed by the value's Sage key as text, the same form the delete loop
                        ' uses to find it again.
                        deleteIt.Add(customerPhone.SLCustomerContactValueDbKey.ToString, AddNew)
                    Else
                        'Not here yet, so need to change this value to new sage data item
                        customerPhone.ValueAreaCode = phone200.AreaCode
                        customerPhone.ValueCountryCode = phone200.CountryCode
                        customerPhone.ValueSubscriberNumber = phone200.Number

                        Dim ActionText As String = "Update Contact Phone/Mob/FAX value " & CuRef & " Cat:" & phone200.Number
                        Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContactValue"
                        ' Existing values are changed in place and saved one at a time, with the
                        ' same handler-driven retry as the contact save.
                        acc.exceptionHandler.AddAllowables(customerPhone, objectPath)
cmupChangeFail:
                        Try
                            customerPhone.Update()
                        Catch ex As SageAccountingException
                            If acc.exceptionHandler.HandleException(customerPhone, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                GoTo cmupChangeFail
                            End If
                        Catch ex As Exception
                            DataErrorText = "Update Contact Phone/Mob/FAX value " & CuRef & " Cat:" & phone200.Number & "' - " & ex.Message
                            Exit Sub
                        End Try
                    End If
                End If
            Next
            'Remove extra phone numbers
cmupDeletePhone:
            ' Each deletion changes the collection being enumerated, so after one removal control
            ' jumps back here and the scan restarts. Exit While ends the loop after a pass that
            ' removed nothing, which includes the case where the queued keys are no longer found.
            While deleteIt.Count > 0
                For Each customerPhone As CustomerContactValue In telephones
                    If customerPhone.IsPreferredValue = False Then
                        If deleteIt.ContainsKey(customerPhone.SLCustomerContactValueDbKey.ToString) Then
                            Dim ActionText As String = "Delete Contact Phone/Mob/FAX value " & CuRef
                            Dim objectPath As String = "Sage.Accounting.SalesLedger.customer"
                            acc.exceptionHandler.AddAllowables(customer, objectPath)
cmupDeletePhoneFail:
                            Try
                                ' The value is validated for deletion, removed from the collection
                                ' for its type, and saved through the parent customer.
                                customerPhone.ValidateDelete()
                                Select Case recType
                                    Case Sage20SYSContactTypeID.phone
                                        customerContact.Telephones.Remove(customerPhone)
                                    Case Sage20SYSContactTypeID.mobile
                                        customerContact.Mobiles.Remove(customerPhone)
                                    Case Else
                                        customerContact.Faxes.Remove(customerPhone)
                                End Select
                                customer.IsDirty = True
                                customer.Update()
                                deleteIt.Remove(customerPhone.SLCustomerContactValueDbKey.ToString)
                                ' GoTo leaves both the For Each and the Try, so enumeration
                                ' restarts on the changed collection.
                                GoTo cmupDeletePhone
                            Catch ex As SageAccountingException
                                If acc.exceptionHandler.HandleException(customer, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                    GoTo cmupDeletePhoneFail
                                End If
                            Catch ex As Exception
                                DataErrorText = "Delete Contact Phone/Mob/FAX value " & CuRef & "' - " & ex.Message
                                Exit Sub
                            End Try
                        End If
                    End If
                Next
                Exit While
            End While
            'At this point all old numbers should have been updated or deleted, we now just add new ones
            Dim phone As SageLine200contactPhone = GetNextPhoneRec(getCur, newContactPhone)


            ' iCC is the Sage contact type id for values added below: 0 for phone, 5 for mobile,
            ' otherwise 1 for fax, matching Sage20SYSContactTypeID.
            Dim iCC As Int64 = 0

            Select Case recType
                Case Sage20SYSContactTypeID.phone
                    iCC = 0
                Case Sage20SYSContactTypeID.mobile
                    iCC = 5
                Case Else
                    iCC = 1
            End Select

            ' New slots that the overwrite phase did not consume are added as new values, and
            ' blank slots are skipped. For example, with one non-preferred Sage value and row
            ' slots 2 to 4 filled, slot 2 overwrites that value and slots 3 and 4 are added here.
            While IsNothing(phone) = False
                If phone.AreaCode = "" And phone.CountryCode = "" And phone.Number = "" Then
                    phone = GetNextPhoneRec(getCur, newContactPhone)
                    Continue While
                End If
                ' New values are created through the contact's Telephones collection, with iCC
                ' passed as the type and the preferred flag set to False.
                Dim NewMob As CustomerContactValue = customerContact.Telephones.AddNew(customerContact, iCC, False)
                NewMob.ValueAreaCode = phone.AreaCode
                NewMob.ValueCountryCode = phone.CountryCode
                NewMob.ValueSubscriberNumber = phone.Number

                Dim ActionText As String = "Add Contact Phone/Mob/FAX value " & CuRef & " Cat:" & phone.Number
                Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContactValue"
                acc.exceptionHandler.AddAllowables(NewMob, objectPath)
apiMupRelatedFail:
                Try
                    NewMob.Update()
                Catch ex As SageAccountingException
                    If acc.exceptionHandler.HandleException(NewMob, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                        GoTo apiMupRelatedFail
                    End If
                Catch ex As Exception
                    DataErrorText = "Add Contact Phone/Mob/FAX value " & CuRef & " Cat:" & phone.Number & "' - " & ex.Message
                    Exit Sub
                End Try
                phone = GetNextPhoneRec(getCur, newContactPhone)
            End While
        End If
    End Sub


    ''' <summary>
    ''' Supplier counterpart of SLupdateRelatedPhone. It runs the same phases over the supplier
    ''' contact's Telephones, Mobiles or Faxes, keyed by PLSupplierContactValueDbKey.
    ''' </summary>
    Public Sub PLupdateRelatedPhone(ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier, ByVal recType As Sage20SYSContactTypeID _
                                       , ByVal CuRef As String, ByVal supplierContact As Sage.Accounting.PurchaseLedger.SupplierContact _
                                       , ByVal contactPhone() As SageLine200contactPhone, ByVal newContactPhone() As SageLine200contactPhone _
                                       , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean)

        Dim NeedReReadContact As Boolean = False
        Dim getCur As Int64

        'Firstly we work out which new values were present before against different rows.  As the row are not important,
        'we should minimise the update impact.
        For xx As Int64 = MaxRelatedPhoneNumbers - 2 To MaxRelatedPhoneNumbers
            If Not IsNothing(newContactPhone(xx)) Then
                Dim ExistingAtIndex As Int64 = GetPhoneAlreadyExisting(contactPhone, newContactPhone(xx))
                If ExistingAtIndex = -1 Then
                    NeedReReadContact = True
                Else
                    newContactPhone(xx).ValueSet = True
                End If
            End If
        Next

        getCur = MaxRelatedPhoneNumbers - 2
        If NeedReReadContact Then
            'We now take care for all Sage records which are not present in the new contact record and delete them
            Dim deleteIt As New Dictionary(Of String, Sage200RoleColumnDelete)

            'REMOVE phone numbers not required any more
            Dim telephones As SupplierContactValues
            Select Case recType
                Case Sage20SYSContactTypeID.phone
                    telephones = supplierContact.Telephones
                Case Sage20SYSContactTypeID.mobile
                    telephones = supplierContact.Mobiles
                Case Else
                    telephones = supplierContact.Faxes
            End Select

            For Each supplierPhone As SupplierContactValue In telephones
                If supplierPhone.IsPreferredValue = False Then
                    Dim phone200 As SageLine200contactPhone = GetNextPhoneRec(getCur, newContactPhone)
                    Dim bolBlank As Boolean = False
                    If IsNothing(phone200) Then
                        bolBlank = True
                    Else
                        If phone200.AreaCode = "" And phone200.CountryCode = "" And phone200.Number = "" Then
                            bolBlank = True
                        End If
                    End If
                    If bolBlank = True Then
                        'We have ran out of new numbers and there is something currently in this row
                        Dim AddNew As New Sage200RoleColumnDelete
                        With AddNew
                            If Not IsNothing(phone200) Then
                                .name = phone200.CountryCode & " " & phone200.AreaCode & " " & phone200.Number
                            End If
                            .RoleDbKey = supplierPhone.PLSupplierContactValueDbKey.ToString
                        End With
                        deleteIt.Add(supplierPhone.PLSupplierContactValueDbKey.ToString, AddNew)
                    Else
                        'Not here yet, so need to change this value to new sage data item
                        supplierPhone.ValueAreaCode = phone200.AreaCode
                        supplierPhone.ValueCountryCode = phone200.CountryCode
                        supplierPhone.ValueSubscriberNumber = phone200.Number

                        Dim ActionText As String = "Update Contact Phone/Mob/FAX value " & CuRef & " Cat:" & phone200.Number
                        Dim objectPath As String = "Sage.Accounting.PurchaseLedger.SupplierContactValue"
                        acc.exceptionHandler.AddAllowables(supplierPhone, objectPath)
cmupChangeFail:
                        Try
                            supplierPhone.Update()
                        Catch ex As SageAccountingException
                            If acc.exceptionHandler.HandleException(supplierPhone, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                GoTo cmupChangeFail
                            End If
                        Catch ex As Exception
                            DataErrorText = "Update Contact Phone/Mob/FAX value " & CuRef & " Cat:" & phone200.Number & "' - " & ex.Message
                            Exit Sub
                        End Try
                    End If
                End If
            Next
            'Remove extra phone numbers
cmupDeletePhone:
            While deleteIt.Count > 0
                For Each supplierPhone As SupplierContactValue In telephones
                    If supplierPhone.IsPreferredValue = False Then
                        If deleteIt.ContainsKey(supplierPhone.PLSupplierContactValueDbKey.ToString) Then
                            Dim ActionText As String = "Delete Contact Phone/Mob/FAX value " & CuRef
                            Dim objectPath As String = "Sage.Accounting.PurchaseLedger.Supplier"
                            acc.exceptionHandler.AddAllowables(supplier, objectPath)
cmupDeletePhoneFail:
                            Try
                                supplierPhone.ValidateDelete()
                                Select Case recType
                                    Case Sage20SYSContactTypeID.phone
                                        supplierContact.Telephones.Remove(supplierPhone)
                                    Case Sage20SYSContactTypeID.mobile
                                        supplierContact.Mobiles.Remove(supplierPhone)
                                    Case Else
                                        supplierContact.Faxes.Remove(supplierPhone)
                                End Select
                                supplier.IsDirty = True
                                supplier.Update()
                                deleteIt.Remove(supplierPhone.PLSupplierContactValueDbKey.ToString)
                                GoTo cmupDeletePhone
                            Catch ex As SageAccountingException
                                If acc.exceptionHandler.HandleException(supplier, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                    GoTo cmupDeletePhoneFail
                                End If
                            Catch ex As Exception
                                DataErrorText = "Delete Contact Phone/Mob/FAX value " & CuRef & "' - " & ex.Message
                                Exit Sub
                            End Try
                        End If
                    End If
                Next
                Exit While
            End While
            'At this point all old numbers should have been updated or deleted, we now just add new ones
            Dim phone As SageLine200contactPhone = GetNextPhoneRec(getCur, newContactPhone)

            Dim iCC As Int64 = 0

            Select Case recType
                Case Sage20SYSContactTypeID.phone
                    iCC = 0
                Case Sage20SYSContactTypeID.mobile
                    iCC = 5
                Case Else
                    iCC = 1
            End Select

            While IsNothing(phone) = False
                If phone.AreaCode = "" And phone.CountryCode = "" And phone.Number = "" Then
                    phone = GetNextPhoneRec(getCur, newContactPhone)
                    Continue While
                End If
                Dim NewMob As SupplierContactValue = supplierContact.Telephones.AddNew(supplierContact, iCC, False)
                NewMob.ValueAreaCode = phone.AreaCode
                NewMob.ValueCountryCode = phone.CountryCode
                NewMob.ValueSubscriberNumber = phone.Number

                Dim ActionText As String = "Add Contact Phone/Mob/FAX value " & CuRef & " Cat:" & phone.Number
                Dim objectPath As String = "Sage.Accounting.PurchaseLedger.SupplierContactValue"
                acc.exceptionHandler.AddAllowables(NewMob, objectPath)
apiMupRelatedFail:
                Try
                    NewMob.Update()
                Catch ex As SageAccountingException
                    If acc.exceptionHandler.HandleException(NewMob, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                        GoTo apiMupRelatedFail
                    End If
                Catch ex As Exception
                    DataErrorText = "Add Contact Phone/Mob/FAX value " & CuRef & " Cat:" & phone.Number & "' - " & ex.Message
                    Exit Sub
                End Try
                phone = GetNextPhoneRec(getCur, newContactPhone)
            End While
        End If

    End Sub

    ''' <summary>
    ''' Reconciles a customer contact's extra e-mail or web values the way SLupdateRelatedPhone does
    ''' for numbers, but compares a single text value instead of three parts. recType web selects
    ''' Websites, and any other type selects Emails.
    ''' </summary>
    Public Sub SLupdateRelatedWebEmail(ByVal customer As Sage.Accounting.SalesLedger.Customer, ByVal recType As Sage20SYSContactTypeID, ByVal CuRef As String _
                                  , ByVal customerContact As Sage.Accounting.SalesLedger.CustomerContact _
                                  , ByVal contactWebEmail() As SageLine200contactWebEmail, ByVal newContactWebEmail() As SageLine200contactWebEmail _
                                  , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean)
        Dim NeedReReadContact As Boolean = False
        Dim getCur As Int64

        'Firstly we work out which new values were present before against different rows.  As the row are not important,
        'we should minimise the update impact.
        For xx As Int64 = MaxRelatedPhoneNumbers - 2 To MaxRelatedPhoneNumbers
            If Not IsNothing(newContactWebEmail(xx)) Then
                ' GetWebEmailAlreadyExisting matches on text alone. A new value with no match in
                ' slots 2 to 4 of the loaded record triggers the rewrite.
                Dim ExistingAtIndex As Int64 = GetWebEmailAlreadyExisting(contactWebEmail, newContactWebEmail(xx))
                If ExistingAtIndex = -1 Then
                    NeedReReadContact = True
                Else
                    newContactWebEmail(xx).ValueSet = True
                End If
            End If
        Next

        getCur = MaxRelatedPhoneNumbers - 2
        If NeedReReadContact Then
            'We now take care for all Sage records which are not present in the new contact record and delete them
            Dim deleteIt As New Dictionary(Of String, Sage200RoleColumnDelete)

            'REMOVE values not required any more
            Dim telephones As CustomerContactValues
            Select Case recType
                Case Sage20SYSContactTypeID.web
                    telephones = customerContact.Websites
                Case Else
                    telephones = customerContact.Emails
            End Select

            For Each customerPhone As CustomerContactValue In telephones
                If customerPhone.IsPreferredValue = False Then
                    Dim telContact200 As SageLine200contactWebEmail = GetNextWebEmailRec(getCur, newContactWebEmail)
                    Dim bolBlank As Boolean = False
                    If IsNothing(telContact200) Then
                        bolBlank = True
                    Else
                        ' Empty text counts as no value, so the Sage value paired with it is
                        ' queued for deletion.
                        If telContact200.txtValue = "" Then
                            bolBlank = True
                        End If
                    End If
                    If bolBlank = True Then
                        'We have ran out of new values and there is something currently in this row
                        Dim AddNew As New Sage200RoleColumnDelete
                        With AddNew
                            If Not IsNothing(telContact200) Then
                                .name = telContact200.txtValue
                            End If
                            .RoleDbKey = customerPhone.SLCustomerContactValueDbKey.ToString
                        End With
                        deleteIt.Add(customerPhone.SLCustomerContactValueDbKey.ToString, AddNew)
                    Else
                        'Not here yet, so need to change this value to new sage data item
                        customerPhone.Value = telContact200.txtValue

                        Dim ActionText As String = "Update Contact Web/e-mail value " & CuRef & " Val:" & telContact200.txtValue
                        Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContactValue"
                        acc.exceptionHandler.AddAllowables(customerPhone, objectPath)
cmupChangeFail:
                        Try
                            customerPhone.Update()
                        Catch ex As SageAccountingException
                            If acc.exceptionHandler.HandleException(customerPhone, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                GoTo cmupChangeFail
                            End If
                        Catch ex As Exception
                            DataErrorText = "Update Contact Web/e-mail value " & CuRef & " Val:" & telContact200.txtValue & "' - " & ex.Message
                            Exit Sub
                        End Try
                    End If
                End If
            Next

            'Remove extra values
mupDeleteWebEmail:
            ' Uses the same restart-after-each-removal loop as the phone version. Here the
            ' exception handler is given the value object rather than the customer.
            While deleteIt.Count > 0
                For Each customerPhone As CustomerContactValue In telephones
                    If customerPhone.IsPreferredValue = False Then
                        If deleteIt.ContainsKey(customerPhone.SLCustomerContactValueDbKey.ToString) Then
                            Dim ActionText As String = "Delete Contact Web/e-mail value " & CuRef & " Val:" & deleteIt(customerPhone.SLCustomerContactValueDbKey.ToString).name
                            Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContactValue"
                            acc.exceptionHandler.AddAllowables(customerPhone, objectPath)
cmupDeletePhoneFail:
                            Try
                                customerPhone.ValidateDelete()
                                Select Case recType
                                    Case Sage20SYSContactTypeID.web
                                        customerContact.Websites.Remove(customerPhone)
                                    Case Else
                                        customerContact.Emails.Remove(customerPhone)
                                End Select
                                customer.IsDirty = True
                                customer.Update()
                                deleteIt.Remove(customerPhone.SLCustomerContactValueDbKey.ToString)
                                GoTo mupDeleteWebEmail
                            Catch ex As SageAccountingException
                                If acc.exceptionHandler.HandleException(customerPhone, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                    GoTo cmupDeletePhoneFail
                                End If
                            Catch ex As Exception
                                DataErrorText = "Delete Contact Web/e-mail value " & CuRef & " Val:" & deleteIt(customerPhone.SLCustomerContactValueDbKey.ToString).name & "' - " & ex.Message
                                Exit Sub
                            End Try
                        End If
                    End If
                Next
                Exit While
            End While
            'At this point all old values should have been updated or deleted, we now just add new ones
            Dim phone As SageLine200contactWebEmail = GetNextWebEmailRec(getCur, newContactWebEmail)
            Dim iCC As Int64 = 0

            ' Type id for added values: 3 for web, otherwise 2 for e-mail.
            Select Case recType
                Case Sage20SYSContactTypeID.web
                    iCC = 3
                Case Else
                    iCC = 2
            End Select


            While IsNothing(phone) = False
                If phone.txtValue = "" Then
                    phone = GetNextWebEmailRec(getCur, newContactWebEmail)
                    Continue While
                End If
                ' Added through the contact's Telephones collection, with the e-mail or web type
                ' id in iCC and the preferred flag set to False.
                Dim NewMob As CustomerContactValue = customerContact.Telephones.AddNew(customerContact, iCC, False)
                NewMob.Value = phone.txtValue

                Dim ActionText As String = "Add Contact Web/e-mail value " & CuRef & " Val:" & phone.txtValue
                Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContactValue"
                acc.exceptionHandler.AddAllowables(NewMob, objectPath)
apiMupRelatedFail:
                Try
                    NewMob.Update()
                Catch ex As SageAccountingException
                    If acc.exceptionHandler.HandleException(NewMob, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                        GoTo apiMupRelatedFail
                    End If
                Catch ex As Exception
                    DataErrorText = "Add Contact Web/e-mail value " & CuRef & " Val:" & phone.txtValue & "' - " & ex.Message
                    Exit Sub
                End Try
                phone = GetNextWebEmailRec(getCur, newContactWebEmail)
            End While
        End If
    End Sub


    ''' <summary>
    ''' Supplier counterpart of SLupdateRelatedWebEmail, working over the supplier contact's
    ''' Websites or Emails.
    ''' </summary>
    Public Sub PLupdateRelatedWebEmail(ByVal supplier As Sage.Accounting.PurchaseLedger.Supplier, ByVal recType As Sage20SYSContactTypeID, ByVal CuRef As String _
                                  , ByVal supplierContact As Sage.Accounting.PurchaseLedger.SupplierContact _
                                  , ByVal contactWebEmail() As SageLine200contactWebEmail, ByVal newContactWebEmail() As SageLine200contactWebEmail _
                                  , ByRef DataErrorText As String, ByVal StopAllFlg As Boolean)
        Dim NeedReReadContact As Boolean = False
        Dim getCur As Int64

        'Firstly we work out which new values were present before against different rows.  As the row are not important,
        'we should minimise the update impact.
        For xx As Int64 = MaxRelatedPhoneNumbers - 2 To MaxRelatedPhoneNumbers
            If Not IsNothing(newContactWebEmail(xx)) Then
                Dim ExistingAtIndex As Int64 = GetWebEmailAlreadyExisting(contactWebEmail, newContactWebEmail(xx))
                If ExistingAtIndex = -1 Then
                    NeedReReadContact = True
                Else
                    newContactWebEmail(xx).ValueSet = True
                End If
            End If
        Next

        getCur = MaxRelatedPhoneNumbers - 2
        If NeedReReadContact Then
            'We now take care for all Sage records which are not present in the new contact record and delete them
            Dim deleteIt As New Dictionary(Of String, Sage200RoleColumnDelete)

            'REMOVE values not required any more
            Dim telephones As SupplierContactValues
            Select Case recType
                Case Sage20SYSContactTypeID.web
                    telephones = supplierContact.Websites
                Case Else
                    telephones = supplierContact.Emails
            End Select

            For Each supplierPhone As SupplierContactValue In telephones
                If supplierPhone.IsPreferredValue = False Then
                    Dim telContact200 As SageLine200contactWebEmail = GetNextWebEmailRec(getCur, newContactWebEmail)
                    Dim bolBlank As Boolean = False
                    If IsNothing(telContact200) Then
                        bolBlank = True
                    Else
                        If telContact200.txtValue = "" Then
                            bolBlank = True
                        End If
                    End If
                    If bolBlank = True Then
                        'We have ran out of new values and there is something currently in this row
                        Dim AddNew As New Sage200RoleColumnDelete
                        With AddNew
                            If Not IsNothing(telContact200) Then
                                .name = telContact200.txtValue
                            End If
                            .RoleDbKey = supplierPhone.PLSupplierContactValueDbKey.ToString
                        End With
                        deleteIt.Add(supplierPhone.PLSupplierContactValueDbKey.ToString, AddNew)
                    Else
                        'Not here yet, so need to change this value to new sage data item
                        supplierPhone.Value = telContact200.txtValue

                        Dim ActionText As String = "Update Contact Web/e-mail value " & CuRef & " Val:" & telContact200.txtValue
                        Dim objectPath As String = "Sage.Accounting.PurchaseLedger.SupplierContactValue"
                        acc.exceptionHandler.AddAllowables(supplierPhone, objectPath)
cmupChangeFail:
                        Try
                            supplierPhone.Update()
                        Catch ex As SageAccountingException
                            If acc.exceptionHandler.HandleException(supplierPhone, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                GoTo cmupChangeFail
                            End If
                        Catch ex As Exception
                            DataErrorText = "Update Contact Web/e-mail value " & CuRef & " Val:" & telContact200.txtValue & "' - " & ex.Message
                            Exit Sub
                        End Try
                    End If
                End If
            Next

            'Remove extra values
mupDeleteWebEmail:
            While deleteIt.Count > 0
                For Each supplierPhone As SupplierContactValue In telephones
                    If supplierPhone.IsPreferredValue = False Then
                        If deleteIt.ContainsKey(supplierPhone.PLSupplierContactValueDbKey.ToString) Then
                            Dim ActionText As String = "Delete Contact Web/e-mail value " & CuRef & " Val:" & deleteIt(supplierPhone.PLSupplierContactValueDbKey.ToString).name
                            Dim objectPath As String = "Sage.Accounting.SalesLedger.CustomerContactValue"
                            acc.exceptionHandler.AddAllowables(supplierPhone, objectPath)
cmupDeletePhoneFail:
                            Try
                                supplierPhone.ValidateDelete()
                                Select Case recType
                                    Case Sage20SYSContactTypeID.web
                                        supplierContact.Websites.Remove(supplierPhone)
                                    Case Else
                                        supplierContact.Emails.Remove(supplierPhone)
                                End Select
                                supplier.IsDirty = True
                                supplier.Update()
                                deleteIt.Remove(supplierPhone.PLSupplierContactValueDbKey.ToString)
                                GoTo mupDeleteWebEmail
                            Catch ex As SageAccountingException
                                If acc.exceptionHandler.HandleException(supplierPhone, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                                    GoTo cmupDeletePhoneFail
                                End If
                            Catch ex As Exception
                                DataErrorText = "Delete Contact Web/e-mail value " & CuRef & " Val:" & deleteIt(supplierPhone.PLSupplierContactValueDbKey.ToString).name & "' - " & ex.Message
                                Exit Sub
                            End Try
                        End If
                    End If
                Next
                Exit While
            End While
            'At this point all old values should have been updated or deleted, we now just add new ones
            Dim phone As SageLine200contactWebEmail = GetNextWebEmailRec(getCur, newContactWebEmail)
            Dim iCC As Int64 = 0

            Select Case recType
                Case Sage20SYSContactTypeID.web
                    iCC = 3
                Case Else
                    iCC = 2
            End Select


            While IsNothing(phone) = False
                If phone.txtValue = "" Then
                    phone = GetNextWebEmailRec(getCur, newContactWebEmail)
                    Continue While
                End If
                Dim NewMob As SupplierContactValue = supplierContact.Telephones.AddNew(supplierContact, iCC, False)
                NewMob.Value = phone.txtValue

                Dim ActionText As String = "Add Contact Web/e-mail value " & CuRef & " Val:" & phone.txtValue
                Dim objectPath As String = "Sage.Accounting.PurchaseLedger.SupplierContactValue"
                acc.exceptionHandler.AddAllowables(NewMob, objectPath)
apiMupRelatedFail:
                Try
                    NewMob.Update()
                Catch ex As SageAccountingException
                    If acc.exceptionHandler.HandleException(NewMob, objectPath, ActionText, ex, DataErrorText, StopAllFlg) <> 0 Then
                        GoTo apiMupRelatedFail
                    End If
                Catch ex As Exception
                    DataErrorText = "Add Contact Web/e-mail value " & CuRef & " Val:" & phone.txtValue & "' - " & ex.Message
                    Exit Sub
                End Try
                phone = GetNextWebEmailRec(getCur, newContactWebEmail)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Returns the first filled slot of the array at or after Index and moves Index past it, so
    ''' repeated calls walk the slots in order. Example: Index 2, with slot 2 empty and slot 3
    ''' filled, returns slot 3 and leaves Index at 4. When nothing is left it returns Nothing and
    ''' leaves Index unchanged.
    ''' </summary>
    Public Function GetNextPhoneRec(ByRef Index As Int64, ByVal newContactPhone() As SageLine200contactPhone) As SageLine200contactPhone
        Dim rtn As SageLine200contactPhone = Nothing

        For xx As Int64 = Index To MaxRelatedPhoneNumbers
            If Not IsNothing(newContactPhone(xx)) Then
                rtn = newContactPhone(xx)
                Index = xx + 1
                Exit For
            End If
        Next

        Return rtn
    End Function


    ''' <summary>
    ''' Looks for a loaded value in slots 2 to 4 that equals the new one in all three parts, and
    ''' returns its slot or -1.
    ''' </summary>
    Private Function GetPhoneAlreadyExisting(ByVal existingContactPhone() As SageLine200contactPhone, ByVal newContactPhone As SageLine200contactPhone) As Int64
        'Return - indx of existing record or -1 for "not in the array of values"

        Dim rtn As Int64 = -1

        For xx As Int64 = MaxRelatedPhoneNumbers - 2 To MaxRelatedPhoneNumbers
            If Not IsNothing(existingContactPhone(xx)) Then
                ' Only entries with ValueSet False are candidates, and a match sets ValueSet to
                ' True, so each loaded value pairs with at most one new value. Entries filled by
                ' the loaders already carry ValueSet True.
                If (existingContactPhone(xx).ValueSet = False) And (existingContactPhone(xx).AreaCode = newContactPhone.AreaCode) _
                    And (existingContactPhone(xx).CountryCode = newContactPhone.CountryCode) And (existingContactPhone(xx).Number = newContactPhone.Number) Then

                    existingContactPhone(xx).ValueSet = True
                    rtn = xx
                    Exit For
                End If
            End If
        Next


        Return rtn
    End Function

    ''' <summary>
    ''' Web and e-mail twin of GetNextPhoneRec, with the same slot walk and Index handling.
    ''' </summary>
    Public Function GetNextWebEmailRec(ByRef Index As Int64, ByVal newContactWebEmail() As SageLine200contactWebEmail) As SageLine200contactWebEmail
        Dim rtn As SageLine200contactWebEmail = Nothing

        For xx As Int64 = Index To MaxRelatedPhoneNumbers
            If Not IsNothing(newContactWebEmail(xx)) Then
                rtn = newContactWebEmail(xx)
                Index = xx + 1
                Exit For
            End If
        Next

        Return rtn
    End Function

    ''' <summary>
    ''' Compares text only and ignores ValueSet. Because it keeps scanning after a hit, it returns
    ''' the last matching slot in 2 to 4 and marks every matching entry.
    ''' </summary>
    Private Function GetWebEmailAlreadyExisting(ByVal existingContactWebEmail() As SageLine200contactWebEmail, ByVal newContactWebEmail As SageLine200contactWebEmail) As Int64
        'Return - indx of existing record or -1 for "not in the array of values"

        Dim rtn As Int64 = -1

        For xx As Int64 = MaxRelatedPhoneNumbers - 2 To MaxRelatedPhoneNumbers
            If Not IsNothing(existingContactWebEmail(xx)) Then
                If existingContactWebEmail(xx).txtValue = newContactWebEmail.txtValue Then
                    existingContactWebEmail(xx).ValueSet = True
                    rtn = xx
                End If
            End If
        Next

        Return rtn
    End Function

    ''' <summary>
    ''' Writes each role column's name into the tag-extra row of the sheet, above every mapped role
    ''' tag. The slot comes from Tools.Text.ExtractNumbers applied to the tag's PostransName, and
    ''' slots beyond RoleColumnTopIndex are not written.
    ''' </summary>
    Public Sub Role_WriteRoleColumnHeadings()
        For Each tagRecord As KeyValuePair(Of Int64, zTag) In templateStructure.tagDefinitions.tagList
            With tagRecord.Value
                If (.TagID > 74) And (.TagID < 95) Then
                    If .ExcelColumnNo > 0 Then
                        Dim index As Int64 = Tools.Text.ExtractNumbers(.PostransName, 0, 0, 0)
                        If index < RoleColumnTopIndex + 1 Then
                            excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagExtra, .ExcelColumnNo, RoleColumn(index).Name)
                        Else
                        End If
                    End If
                End If
            End With
        Next
    End Sub


    ''' <summary>
    ''' Reads role names from the tag-extra row above each mapped role tag and appends them to
    ''' RoleColumn in tagList order, recording each role's key and sheet column. Empty headings are
    ''' skipped. An unknown name selects its cell, shows a message and returns False.
    ''' RoleColumnTopIndex is not reset, so new slots follow any already filled.
    ''' </summary>
    Public Function Role_readRoleColumnHeadings() As Boolean
        Dim rtn As Boolean = True

        For Each tagRecord As KeyValuePair(Of Int64, zTag) In templateStructure.tagDefinitions.tagList
            With tagRecord.Value
                If (.TagID > 74) And (.TagID < 95) Then
                    If .ExcelColumnNo > 0 Then
                        Dim RoleName As String = excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_TagExtra, .ExcelColumnNo)
                        If RoleName <> "" Then
                            ' A result of 0 means the lookup found no role with that name.
                            Dim contRoleID As Int64 = acc.curDB.custsuppLookup.roleCategory.GetIDByName(RoleName)

                            If contRoleID = 0 Then
                                ' The heading cell is selected so the user can see which one was
                                ' rejected.
                                excelHelper.ActiveSheetSelectCellRef(templateStructure.PostTrans_TagExtra, .ExcelColumnNo)
                                MsgBox("Invalid Role Name '" & RoleName & "'", vbCritical, ApplicationName)
                                rtn = False
                                Exit For
                            Else
                                ' Slot numbers follow the order in which headings are accepted, so
                                ' slot k is the k-th non-empty heading found in tagList.
                                RoleColumnTopIndex += 1
                                RoleColumn(RoleColumnTopIndex) = New Sage200RoleColumn
                                RoleColumn(RoleColumnTopIndex).Name = RoleName
                                RoleColumn(RoleColumnTopIndex).SYSTraderContactRoleDbKey = contRoleID
                                RoleColumn(RoleColumnTopIndex).columnNo = .ExcelColumnNo

                                If RoleColumnTopIndex > MaxRoleColumns Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Next

        Return rtn
    End Function

    ''' <summary>
    ''' Fills RoleColumn with every trader contact role enabled for customer or supplier accounts,
    ''' in the order the source returns them, and records the default role in MainContactRoleID.
    ''' Does nothing when role columns are already loaded, and always returns True.
    ''' </summary>
    Public Function Role_LoadRolesForColumns(ByVal ContType As Sage200custSuppContType) As Boolean
        Dim rtn As Boolean = True

        If acc.useMSSQL Then
            ' SQL path: reads the whole SYSTraderContactRole table and filters on
            ' UseForCustomerAccounts or UseForSupplierAccounts in code.
            If RoleColumnTopIndex = 0 Then

                Dim SQL As String = "SELECT * "
                SQL = SQL & "  FROM SYSTraderContactRole"

                Dim cRoleCount As Int64 = 0

                Dim objConnection As New SqlClient.SqlConnection(acc.DBSQLConnection)
                Try
                    objConnection.Open()
                    Dim cmd As New SqlClient.SqlCommand(SQL, objConnection)
                    Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim cRole As String = ""
                        Dim UseRole As Boolean = False

                        Debug.WriteLine(reader("Role") & " " & reader("UseForCustomerAccounts") & " " & reader("UseForSupplierAccounts") & " " & reader("IsDefaultRole"))

                        If ContType = Sage200custSuppContType.Customer Then
                            If CBool(reader("UseForCustomerAccounts")) Then
                                UseRole = True
                            End If
                        Else
                            If CBool(reader("UseForSupplierAccounts")) Then
                                UseRole = True
                            End If
                        End If

                        If UseRole Then
                            If IsDBNull(reader("Role")) = False Then
                                cRole = CStr(reader("Role"))
                            End If

                            ' Roles with an empty name are skipped, and no slots are added past
                            ' MaxRoleColumns even while the loop continues.
                            If cRole <> "" And RoleColumnTopIndex < MaxRoleColumns Then
                                RoleColumnTopIndex += 1
                                RoleColumn(RoleColumnTopIndex) = New Sage200RoleColumn()
                                With RoleColumn(RoleColumnTopIndex)
                                    .SYSTraderContactRoleDbKey = reader("SYSTraderContactRoleID")
                                    .Name = cRole
                                End With
                                ' The default role decides which preferred contact becomes the
                                ' account's main contact when contacts are loaded.
                                If CBool(reader("IsDefaultRole")) Then
                                    MainContactRoleID = reader("SYSTraderContactRoleID")
                                End If
                            End If

                            ' cRoleCount also counts usable roles that have an empty name. Once it
                            ' passes twenty, the user is told and reading stops.
                            cRoleCount += 1
                            If cRoleCount > MaxRoleColumns Then
                                MsgBox("You system has more than " & MaxRoleColumns & " roles defined,  PostTrans is desgined to handle only this number of Roles", vbCritical, ApplicationName)
                                Exit While
                            End If
                        End If
                    End While

                    reader.Close()

                Finally
                    objConnection.Close()
                End Try

            End If

        Else
            ' Object-store path: applies the same filtering over SYSTraderContactRoles, with an
            ' early return as the load-once test and without the over-limit message.
            If RoleColumnTopIndex > 0 Then Return rtn
            Dim objSourceC As SYSTraderContactRoles = SYSTraderContactRolesFactory.Factory.CreateNew
            For Each ContactType As SYSTraderContactRole In objSourceC
                Dim cRole As String = ""
                Dim UseRole As Boolean = False

                Debug.WriteLine(ContactType.Role & " " & ContactType.UseForCustomerAccounts & " " & ContactType.UseForSupplierAccounts & " " & ContactType.IsDefaultRole)

                If ContType = Sage200custSuppContType.Customer Then
                    If ContactType.UseForCustomerAccounts Then
                        UseRole = True
                    End If
                Else
                    If ContactType.UseForSupplierAccounts Then
                        UseRole = True
                    End If
                End If

                If UseRole Then
                    cRole = ContactType.Role
                    If cRole <> "" And RoleColumnTopIndex < MaxRoleColumns Then
                        RoleColumnTopIndex += 1
                        RoleColumn(RoleColumnTopIndex) = New Sage200RoleColumn()
                        With RoleColumn(RoleColumnTopIndex)
                            .SYSTraderContactRoleDbKey = ContactType.SYSTraderContactRoleDbKey
                            .Name = cRole
                        End With
                        If ContactType.IsDefaultRole Then
                            MainContactRoleID = ContactType.SYSTraderContactRoleDbKey
                        End If
                    End If
                End If
            Next
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Fills currentContacts either for an account (ContactDbKey 0) or for one contact, unless the
    ''' same account or contact is already cached. SQL mode sets AccPrefix and calls
    ''' LoadContactDetailsMSQL; object-store mode calls the customer or supplier loader. Returns the
    ''' loader's result, or True on a cache hit.
    ''' </summary>
    Public Function LoadContactsForAccount(ByVal recType As Sage200custSuppContType _
                                       , ByVal AccountDbKey As Int64 _
                                       , Optional ByVal ContactDbKey As Int64 = 0 _
                                       ) As Boolean

        Dim rtn As Boolean = False

        If acc.useMSSQL Then
            If ContactDbKey = 0 Then
                If LastAccountDbKey <> AccountDbKey Then
                    If recType = Sage200custSuppContType.Customer Then
                        AccPrefix = "SLCustomer"
                    Else
                        AccPrefix = "PLSupplier"
                    End If
                    ' Account mode resets with ResetAllCache(), which also drops readInContact and
                    ' zeroes LastContactDbKey before the new account key is stored.
                    ResetAllCache()
                    LastAccountDbKey = AccountDbKey

                    'Lets load in all the contacts and roles for this account
                    rtn = LoadContactDetailsMSQL(0)
                Else
                    rtn = True
                End If

            Else
                'Specific contact in question (it maybe that this code is never called in this mode)
                If LastContactDbKey <> ContactDbKey Then
                    If recType = Sage200custSuppContType.Customer Then
                        AccPrefix = "SLCustomer"
                    Else
                        AccPrefix = "PLSupplier"
                    End If
                    ' Contact mode passes True so the row being imported survives while its stored
                    ' version is loaded for comparison. Example: importing rows for contacts 7, 7
                    ' and 9 loads contact 7 once and contact 9 once.
                    ResetAllCache(True)
                    LastContactDbKey = ContactDbKey

                    'Lets load in this contact and its roles
                    rtn = LoadContactDetailsMSQL(ContactDbKey)

                Else
                    rtn = True
                End If
            End If


        Else    'Not using SQL
            ' The object-store branches follow the same caching rules as the SQL ones.
            If ContactDbKey = 0 Then
                If LastAccountDbKey <> AccountDbKey Then
                    ResetAllCache()
                    LastAccountDbKey = AccountDbKey

                    'Lets load in all the contacts and roles for this account
                    If recType = Sage200custSuppContType.Customer Then
                        rtn = LoadContactDetailsCust(0)
                    Else
                        rtn = LoadContactDetailsSupp(0)
                    End If
                Else
                    rtn = True
                End If
            Else
                'Specific contact in question (it maybe that this code is never called in this mode)
                If LastContactDbKey <> ContactDbKey Then
                    ResetAllCache(True)
                    LastContactDbKey = ContactDbKey

                    'Lets load in this contact and its roles
                    If recType = Sage200custSuppContType.Customer Then
                        rtn = LoadContactDetailsCust(ContactDbKey)
                    Else
                        rtn = LoadContactDetailsSupp(ContactDbKey)
                        AccPrefix = "PLSupplier"
                    End If

                Else
                    rtn = True
                End If
            End If
        End If


        Return rtn
    End Function


    ''' <summary>
    ''' Object-store loader for supplier contacts. It queries one contact by key, or all contacts of
    ''' LastAccountDbKey in ascending key order. Each contact becomes a SageLine200contact with
    ''' roles, faxes, phones, mobiles, e-mails and websites, and is then added to currentContacts.
    ''' </summary>
    Private Function LoadContactDetailsSupp(ByVal SpecificContactID As Int64) As Boolean
        Dim rtn As Boolean = False

        Dim objSourceC As SupplierContacts = SupplierContactsFactory.Factory.CreateNew
        If SpecificContactID <> 0 Then
            objSourceC.Query.Filters.Add(New Sage.ObjectStore.Filter("PLSupplierContactDbKey", SpecificContactID))
        Else
            objSourceC.Query.Filters.Add(New Sage.ObjectStore.Filter("PLSupplierAccountDbKey", LastAccountDbKey))
            objSourceC.Query.Sorts.Add(New Sage.ObjectStore.Sort("PLSupplierContactDbKey", True))
        End If

        Dim currentContact As SageLine200contact = Nothing, RelateByValue As String = ""
        For Each contactRec As SupplierContact In objSourceC
            Dim Salutation As String = ""
            Dim AccCode As String = ""
            Dim LocalConID As Int64 = contactRec.PLSupplierContactDbKey

            currentContact = New SageLine200contact
            With currentContact
                .ContactID = contactRec.PrimaryKey.DbValue
                ' The salutation is stored as its code, looked up from the contact's salutation
                ' key.
                .Salutation = acc.curDB.custsuppLookup.contactSaluatation.GetCodeByID(contactRec.SalutationDbKey)
                .FirstName = contactRec.FirstName
                .MiddleName = contactRec.MiddleName
                .LastName = contactRec.LastName


                'Now we load in role data...  
                Dim roleCont As SupplierContactRole
                Dim cVal As SupplierContactValue
                ' Each Sage role of the contact is matched against the role columns, and a role
                ' with no column is ignored.
                For Each roleCont In contactRec.ContactRoles
                    For xx As Int64 = 1 To RoleColumnTopIndex
                        If RoleColumn(xx).SYSTraderContactRoleDbKey = roleCont.ContactRoleDbKey Then
                            'This one is of interest...
                            If roleCont.IsPreferredContact Then
                                ' A preferred role shows as "P". When the preferred role is the
                                ' default role, this contact becomes the account's main contact,
                                ' which the public GetTagValue reads.
                                .RoleColumn(xx) = "P"
                                If MainContactRoleID = roleCont.ContactRoleDbKey Then
                                    MainContactID = currentContact.ContactID
                                    .DefaultContact = True
                                End If
                            Else
                                .RoleColumn(xx) = "Y"
                            End If
                            Exit For
                        End If
                    Next
                Next

                'Now we load in the phone rcd data
                For Each cVal In contactRec.Faxes
                    ' Only the first four values of each type are stored, and later ones are
                    ' skipped.
                    If .FaxTopIndex < MaxRelatedPhoneNumbers Then
                        .FaxTopIndex += 1

                        .Fax(currentContact.FaxTopIndex) = New SageLine200contactPhone
                        .Fax(currentContact.FaxTopIndex).CountryCode = cVal.ValueCountryCode
                        .Fax(currentContact.FaxTopIndex).AreaCode = cVal.ValueAreaCode
                        .Fax(currentContact.FaxTopIndex).Number = cVal.ValueSubscriberNumber
                        .Fax(currentContact.FaxTopIndex).ValueSet = True
                        .Fax(currentContact.FaxTopIndex).dbKey = currentContact.ContactID
                    End If
                    ' When the sheet maps fewer tags than this contact has values, the message
                    ' explains that the extra values would be lost on import. The load then stops,
                    ' returning False and leaving this contact out of the cache, unless Ctrl was
                    ' held during tag validation. Example: two fax tags mapped and a third fax
                    ' read gives FaxTopIndex 3 > 2.
                    If FaxTopMapCount > 0 Then
                        If .FaxTopIndex > FaxTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.FaxTopIndex & " Fax numbers, but you have mapped " & FaxTopMapCount & " CuFaxNo tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If

                Next

                ' Telephones, mobiles, e-mails and websites follow the same pattern, each with its
                ' own top index and map count. E-mail and web entries do not set ValueSet.
                For Each cVal In contactRec.Telephones
                    If .PhoneTopIndex < MaxRelatedPhoneNumbers Then
                        .PhoneTopIndex += 1

                        .Phone(currentContact.PhoneTopIndex) = New SageLine200contactPhone
                        .Phone(currentContact.PhoneTopIndex).CountryCode = cVal.ValueCountryCode
                        .Phone(currentContact.PhoneTopIndex).AreaCode = cVal.ValueAreaCode
                        .Phone(currentContact.PhoneTopIndex).Number = cVal.ValueSubscriberNumber
                        .Phone(currentContact.PhoneTopIndex).ValueSet = True
                        .Phone(currentContact.PhoneTopIndex).dbKey = currentContact.ContactID
                    End If
                    If PhoneTopMapCount > 0 Then
                        If .PhoneTopIndex > PhoneTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.PhoneTopIndex & " Phone numbers, but you have mapped " & PhoneTopMapCount & " CuPhone tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If
                Next

                For Each cVal In contactRec.Mobiles
                    If .MobileTopIndex < MaxRelatedPhoneNumbers Then
                        .MobileTopIndex += 1

                        .Mobile(currentContact.MobileTopIndex) = New SageLine200contactPhone
                        .Mobile(currentContact.MobileTopIndex).CountryCode = cVal.ValueCountryCode
                        .Mobile(currentContact.MobileTopIndex).AreaCode = cVal.ValueAreaCode
                        .Mobile(currentContact.MobileTopIndex).Number = cVal.ValueSubscriberNumber
                        .Mobile(currentContact.MobileTopIndex).ValueSet = True
                        .Mobile(currentContact.MobileTopIndex).dbKey = currentContact.ContactID
                    End If
                    If MobileTopMapCount > 0 Then
                        If .MobileTopIndex > MobileTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.MobileTopIndex & " Mobile numbers, but you have mapped " & MobileTopMapCount & " CuMobNo tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If
                Next

                For Each cVal In contactRec.Emails
                    If .emailTopIndex < MaxRelatedPhoneNumbers Then
                        .emailTopIndex += 1
                        .email(currentContact.emailTopIndex) = New SageLine200contactWebEmail
                        .email(currentContact.emailTopIndex).txtValue = cVal.Value
                        .email(currentContact.emailTopIndex).dbKey = currentContact.ContactID
                    End If
                    If emailTopMapCount > 0 Then
                        If .emailTopIndex > emailTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.emailTopIndex & " e-mails, but you have mapped " & emailTopMapCount & " CuEmail tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If
                Next

                For Each cVal In contactRec.Websites
                    If .webTopIndex < MaxRelatedPhoneNumbers Then
                        .webTopIndex += 1
                        .web(currentContact.webTopIndex) = New SageLine200contactWebEmail
                        .web(currentContact.webTopIndex).txtValue = cVal.Value
                        .web(currentContact.webTopIndex).dbKey = currentContact.ContactID
                    End If
                    If webTopMapCount > 0 Then
                        If .webTopIndex > webTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.webTopIndex & " web addresses, but you have mapped " & webTopMapCount & " CuWeb1 tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If
                Next

                ' The contact is added only after all its values are read, so a stopped load
                ' leaves it out.
                currentContacts.Add(currentContact.ContactID, currentContact)
            End With
        Next

        Return rtn
    End Function


    ''' <summary>
    ''' Customer twin of LoadContactDetailsSupp. It works over CustomerContacts and SL keys, with
    ''' the same role mapping, four-value cap and mapped-tag checks.
    ''' </summary>
    Private Function LoadContactDetailsCust(ByVal SpecificContactID As Int64) As Boolean
        Dim rtn As Boolean = False

        Dim objSourceC As CustomerContacts = CustomerContactsFactory.Factory.CreateNew
        If SpecificContactID <> 0 Then
            objSourceC.Query.Filters.Add(New Sage.ObjectStore.Filter("SLCustomerContactDbKey", SpecificContactID))
        Else
            objSourceC.Query.Filters.Add(New Sage.ObjectStore.Filter("SLCustomerAccountDbKey", LastAccountDbKey))
            objSourceC.Query.Sorts.Add(New Sage.ObjectStore.Sort("SLCustomerContactDbKey", True))
        End If

        Dim currentContact As SageLine200contact = Nothing, RelateByValue As String = ""
        For Each contactRec As CustomerContact In objSourceC
            Dim Salutation As String = ""
            Dim AccCode As String = ""
            Dim LocalConID As Int64 = contactRec.SLCustomerContactDbKey

            currentContact = New SageLine200contact
            With currentContact
                .ContactID = contactRec.PrimaryKey.DbValue
                .Salutation = acc.curDB.custsuppLookup.contactSaluatation.GetCodeByID(contactRec.SalutationDbKey)
                .FirstName = contactRec.FirstName
                .MiddleName = contactRec.MiddleName
                .LastName = contactRec.LastName


                'Now we load in role data...  
                Dim roleCont As CustomerContactRole
                Dim cVal As CustomerContactValue
                For Each roleCont In contactRec.ContactRoles
                    For xx As Int64 = 1 To RoleColumnTopIndex
                        If RoleColumn(xx).SYSTraderContactRoleDbKey = roleCont.ContactRoleDbKey Then
                            'This one is of interest...
                            If roleCont.IsPreferredContact Then
                                .RoleColumn(xx) = "P"
                                If MainContactRoleID = roleCont.ContactRoleDbKey Then
                                    MainContactID = currentContact.ContactID
                                    .DefaultContact = True
                                End If
                            Else
                                .RoleColumn(xx) = "Y"
                            End If
                            Exit For
                        End If
                    Next
                Next

                'Now we load in the phone rcd data
                For Each cVal In contactRec.Faxes
                    If .FaxTopIndex < MaxRelatedPhoneNumbers Then
                        .FaxTopIndex += 1

                        .Fax(currentContact.FaxTopIndex) = New SageLine200contactPhone
                        .Fax(currentContact.FaxTopIndex).CountryCode = cVal.ValueCountryCode
                        .Fax(currentContact.FaxTopIndex).AreaCode = cVal.ValueAreaCode
                        .Fax(currentContact.FaxTopIndex).Number = cVal.ValueSubscriberNumber
                        .Fax(currentContact.FaxTopIndex).ValueSet = True
                        .Fax(currentContact.FaxTopIndex).dbKey = currentContact.ContactID
                    End If
                    If FaxTopMapCount > 0 Then
                        If .FaxTopIndex > FaxTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.FaxTopIndex & " Fax numbers, but you have mapped " & FaxTopMapCount & " CuFaxNo tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If
                Next

                For Each cVal In contactRec.Telephones
                    If .PhoneTopIndex < MaxRelatedPhoneNumbers Then
                        .PhoneTopIndex += 1

                        .Phone(currentContact.PhoneTopIndex) = New SageLine200contactPhone
                        .Phone(currentContact.PhoneTopIndex).CountryCode = cVal.ValueCountryCode
                        .Phone(currentContact.PhoneTopIndex).AreaCode = cVal.ValueAreaCode
                        .Phone(currentContact.PhoneTopIndex).Number = cVal.ValueSubscriberNumber
                        .Phone(currentContact.PhoneTopIndex).ValueSet = True
                        .Phone(currentContact.PhoneTopIndex).dbKey = currentContact.ContactID
                    End If
                    If PhoneTopMapCount > 0 Then
                        If .PhoneTopIndex > PhoneTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.PhoneTopIndex & " Phone numbers, but you have mapped " & PhoneTopMapCount & " CuPhone tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If
                Next

                For Each cVal In contactRec.Mobiles
                    If .MobileTopIndex < MaxRelatedPhoneNumbers Then
                        .MobileTopIndex += 1

                        .Mobile(currentContact.MobileTopIndex) = New SageLine200contactPhone
                        .Mobile(currentContact.MobileTopIndex).CountryCode = cVal.ValueCountryCode
                        .Mobile(currentContact.MobileTopIndex).AreaCode = cVal.ValueAreaCode
                        .Mobile(currentContact.MobileTopIndex).Number = cVal.ValueSubscriberNumber
                        .Mobile(currentContact.MobileTopIndex).ValueSet = True
                        .Mobile(currentContact.MobileTopIndex).dbKey = currentContact.ContactID
                    End If
                    If MobileTopMapCount > 0 Then
                        If .MobileTopIndex > MobileTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.MobileTopIndex & " Mobile numbers, but you have mapped " & MobileTopMapCount & " CuMobNo tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If
                Next

                For Each cVal In contactRec.Emails
                    If .emailTopIndex < MaxRelatedPhoneNumbers Then
                        .emailTopIndex += 1
                        .email(currentContact.emailTopIndex) = New SageLine200contactWebEmail
                        .email(currentContact.emailTopIndex).txtValue = cVal.Value
                        .email(currentContact.emailTopIndex).dbKey = currentContact.ContactID
                    End If
                    If emailTopMapCount > 0 Then
                        If .emailTopIndex > emailTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.emailTopIndex & " e-mails, but you have mapped " & emailTopMapCount & " CuEmail tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If
                Next

                For Each cVal In contactRec.Websites
                    If .webTopIndex < MaxRelatedPhoneNumbers Then
                        .webTopIndex += 1
                        .web(currentContact.webTopIndex) = New SageLine200contactWebEmail
                        .web(currentContact.webTopIndex).txtValue = cVal.Value
                        .web(currentContact.webTopIndex).dbKey = currentContact.ContactID
                    End If
                    If webTopMapCount > 0 Then
                        If .webTopIndex > webTopMapCount Then
                            If skipTagNoValidation = False Then
                                MsgBox("Your data contains a contact with " & currentContact.webTopIndex & " web addresses, but you have mapped " & webTopMapCount & " CuWeb1 tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                Exit Function
                            End If
                        End If
                    End If
                Next


                currentContacts.Add(currentContact.ContactID, currentContact)
            End With
        Next

        Return rtn
    End Function


    ''' <summary>
    ''' Reads the contact-role rows for a comma-separated list of contact keys and sets each cached
    ''' contact's role slots and default flag. It works the same way as Role_LoadRolesMSSQL, which
    ''' is the version LoadContactDetailsMSQL calls.
    ''' </summary>
    Private Function Role_LoadRoles(ByVal ContactIDlist As String) As Boolean
        Dim rtn As Boolean = False

        If ContactIDlist <> "" Then
            Dim contactIDs() As String = Split(ContactIDlist, ",")
            Dim idParams As String = ""
            ' One parameter name per key keeps the values out of the SQL text; for example, "5,9"
            ' becomes "@ContactID0,@ContactID1".
            For idx As Integer = 0 To UBound(contactIDs)
                If idParams <> "" Then
                    idParams = idParams & ","
                End If
                idParams = idParams & "@ContactID" & idx
            Next

            Dim SQL As String = "SELECT " & AccPrefix & "ContactID, SYSTraderContactRoleID, IsPreferredContactForRole "
            SQL = SQL & "  FROM " & AccPrefix & "ContactRole "
            SQL = SQL & "  WHERE        (" & AccPrefix & "ContactID IN (" & idParams & "))"
            SQL = SQL & "  ORDER BY " & AccPrefix & "ContactID "

            Dim lastCont As Int64 = 0
            Dim objConnection As New SqlClient.SqlConnection(acc.DBSQLConnection)
            Try
                objConnection.Open()
                Dim cmd As New SqlClient.SqlCommand(SQL, objConnection)
                For idx As Integer = 0 To UBound(contactIDs)
                    ' CLng turns each key from the list text back into a number for the parameter
                    ' value.
                    cmd.Parameters.AddWithValue("@ContactID" & idx, CLng(contactIDs(idx)))
                Next
                Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader()

                Dim ContactX As SageLine200contact = Nothing
                While reader.Read()
                    Dim ContactID As Int64 = 0, ContactRoleID As Int64 = 0
                    ContactID = reader(AccPrefix & "ContactID")
                    ContactRoleID = reader("SYSTraderContactRoleID")

                    ' Rows arrive ordered by contact key, so the cached contact is looked up only
                    ' when the key changes.
                    If lastCont <> ContactID Then
                        ContactX = currentContacts(ContactID)
                        If IsNothing(ContactX) Then
                            MsgBox("LoadRoles : Cannot find contact ID!", vbCritical, ApplicationName)
                            Exit Function
                        End If
                        lastCont = ContactID
                    End If

                    For xx2 As Int64 = 1 To RoleColumnTopIndex
                        If RoleColumn(xx2).SYSTraderContactRoleDbKey = ContactRoleID Then
                            If CBool(reader("IsPreferredContactForRole")) Then
                                ContactX.RoleColumn(xx2) = "P"
                            Else
                                ContactX.RoleColumn(xx2) = "Y"  '(This case could not happen as a contact can not have two matching roles in Sage Line 50)
                            End If
                            Exit For
                        End If
                    Next

                    ' Being preferred for the default role makes this contact the account's main
                    ' contact.
                    If MainContactRoleID = ContactRoleID Then
                        If CBool(reader("IsPreferredContactForRole")) Then
                            MainContactID = ContactID
                            ContactX.DefaultContact = True
                        End If
                    End If

                End While

                rtn = True

                reader.Close()

            Finally
                objConnection.Close()
            End Try

        Else
            rtn = True
        End If

        Return rtn
    End Function
    ''' <summary>
    ''' SQL loader for SLCustomer or PLSupplier contacts, chosen by AccPrefix. One joined query
    ''' returns a row per contact value. A new SageLine200contact starts whenever the contact key
    ''' changes, and each row's value goes into the slot array for its type. Afterwards the roles
    ''' for all collected keys are read. Returns True when every row was read, and False when a
    ''' mapped-tag check stopped it.
    ''' </summary>
    Private Function LoadContactDetailsMSQL(ByVal SpecificContactID As Int64) As Boolean
        Dim rtn As Boolean = False
        Dim ContactIDlist As String = ""

        ' Table and column names come from AccPrefix, so the prefix must be set before this runs;
        ' only the key is passed as a parameter.
        Dim SQL As String = "SELECT " & AccPrefix & "Contact." & AccPrefix & "ContactID, " & AccPrefix & "ContactValue.SYSContactTypeID, " & AccPrefix & "ContactValue.IsPreferredValue, " & AccPrefix & "Contact.FirstName, "
        SQL = SQL & "  " & AccPrefix & "Contact.MiddleName, " & AccPrefix & "Contact.LastName, " & AccPrefix & "Contact.SalutationID, " & AccPrefix & "ContactValue.ContactValueSubscriberNumber,"
        SQL = SQL & "  " & AccPrefix & "ContactValue.ContactValueAreaCode, " & AccPrefix & "ContactValue.ContactValueCountryCode, " & AccPrefix & "Contact." & AccPrefix & "AccountID,"
        SQL = SQL & "  " & AccPrefix & "ContactValue.ContactValue, " & AccPrefix & "Contact.ContactNamePreMigratedData, " & AccPrefix & "ContactValue." & AccPrefix & "ContactValueID"
        ' Because this is a LEFT OUTER JOIN, a contact with no value rows is still returned, with
        ' NULL value columns.
        SQL = SQL & "  FROM " & AccPrefix & "Contact LEFT OUTER JOIN"
        SQL = SQL & "   " & AccPrefix & "ContactValue ON " & AccPrefix & "Contact." & AccPrefix & "ContactID = " & AccPrefix & "ContactValue." & AccPrefix & "ContactID"
        If SpecificContactID <> 0 Then
            SQL = SQL & "   WHERE (" & AccPrefix & "Contact." & AccPrefix & "ContactID = @KeyID)"
        Else
            SQL = SQL & "   WHERE (" & AccPrefix & "Contact." & AccPrefix & "AccountID = @KeyID)"
        End If

        ' Ordering by contact, then type, then IsPreferredValue descending puts each type's
        ' preferred value in slot 1, where the import writes the default value, and the others in
        ' slots 2 to 4.
        SQL = SQL & "  ORDER BY " & AccPrefix & "Contact." & AccPrefix & "ContactID, " & AccPrefix & "ContactValue.SYSContactTypeID, " & AccPrefix & "ContactValue.IsPreferredValue DESC "

        Dim currentContact As SageLine200contact = Nothing
        Dim objConnection As New SqlClient.SqlConnection(acc.DBSQLConnection)
        Try
            objConnection.Open()
            Dim cmd As New SqlClient.SqlCommand(SQL, objConnection)
            ' @KeyID is the contact key in contact mode and LastAccountDbKey in account mode,
            ' matching the WHERE clause chosen above.
            cmd.Parameters.AddWithValue("@KeyID", If(SpecificContactID <> 0, SpecificContactID, LastAccountDbKey))
            Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader()

            Dim lastCont As Int64 = 0
            While reader.Read()
                Dim Salutation As String = ""
                Dim AccCode As String = ""

                ' Example: rows for contacts 5, 5 and 9 build ContactIDlist "5,9" and two records,
                ' each added to currentContacts on its first row.
                If lastCont <> reader(AccPrefix & "ContactID") Then
                    lastCont = reader(AccPrefix & "ContactID")
                    If ContactIDlist <> "" Then
                        ContactIDlist = ContactIDlist & "," & lastCont
                    Else
                        ContactIDlist = lastCont
                    End If

                    'New Contact so let do some work...
                    currentContact = New SageLine200contact
                    With currentContact
                        .ContactID = lastCont
                        .Salutation = acc.curDB.custsuppLookup.contactSaluatation.GetCodeByID(reader("SalutationID"))
                        .FirstName = reader("FirstName")
                        .MiddleName = reader("MiddleName")
                        .LastName = reader("LastName")
                    End With

                    currentContacts.Add(lastCont, currentContact)
                End If
                ' Rows from the outer join that carry no type add nothing after the contact record
                ' exists, so they are skipped.
                If IsDBNull(reader("SYSContactTypeID")) Then Continue While
                Dim ThisValue As String = reader("ContactValueCountryCode")
                Dim ThisAreaCode As String = reader("ContactValueAreaCode")
                Dim ThisSubs As String = reader("ContactValueSubscriberNumber")

                'Lets put the data in the correct bit of the object dependant on the type
                Select Case reader("SYSContactTypeID")
                    ' Type codes match Sage20SYSContactTypeID: 0 phone, 1 fax, 5 mobile, 2 e-mail,
                    ' 3 web. A phone-like row is kept when any of its three parts is non-empty.
                    Case 0
                        ' Phone, fax and mobile rows are kept when any part is non-empty.
                        If ThisValue <> "" Or ThisAreaCode <> "" Or ThisSubs <> "" Then
                            With currentContact
                                ' Up to four rows per type are kept and later ones are skipped.
                                ' Here dbKey stores the value row's own key.
                                If .PhoneTopIndex < MaxRelatedPhoneNumbers Then
                                    .PhoneTopIndex += 1

                                    .Phone(currentContact.PhoneTopIndex) = New SageLine200contactPhone
                                    .Phone(currentContact.PhoneTopIndex).CountryCode = ThisValue
                                    .Phone(currentContact.PhoneTopIndex).AreaCode = ThisAreaCode
                                    .Phone(currentContact.PhoneTopIndex).Number = ThisSubs
                                    .Phone(currentContact.PhoneTopIndex).ValueSet = True
                                    .Phone(currentContact.PhoneTopIndex).dbKey = reader(AccPrefix & "ContactValueID")
                                End If
                                ' Same overflow check as the object-store loaders. Exit Function
                                ' inside the Try still runs Finally, so the connection closes, but
                                ' roles are not read for this call.
                                If PhoneTopMapCount > 0 Then
                                    If .PhoneTopIndex > PhoneTopMapCount Then
                                        If skipTagNoValidation = False Then
                                            MsgBox("Your data contains a contact with " & currentContact.PhoneTopIndex & " Phone numbers, but you have mapped " & PhoneTopMapCount & " CuPhone tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                            Exit Function
                                        End If
                                    End If
                                End If
                            End With
                        End If

                    Case 1
                        If ThisValue <> "" Or ThisAreaCode <> "" Or ThisSubs <> "" Then
                            With currentContact
                                If .FaxTopIndex < MaxRelatedPhoneNumbers Then
                                    .FaxTopIndex += 1

                                    .Fax(currentContact.FaxTopIndex) = New SageLine200contactPhone
                                    .Fax(currentContact.FaxTopIndex).CountryCode = ThisValue
                                    .Fax(currentContact.FaxTopIndex).AreaCode = ThisAreaCode
                                    .Fax(currentContact.FaxTopIndex).Number = ThisSubs
                                    .Fax(currentContact.FaxTopIndex).ValueSet = True
                                    .Fax(currentContact.FaxTopIndex).dbKey = reader(AccPrefix & "ContactValueID")
                                End If
                                If FaxTopMapCount > 0 Then
                                    If .FaxTopIndex > FaxTopMapCount Then
                                        If skipTagNoValidation = False Then
                                            MsgBox("Your data contains a contact with " & currentContact.FaxTopIndex & " Fax numbers, but you have mapped " & FaxTopMapCount & " CuFaxNo tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                            Exit Function
                                        End If
                                    End If
                                End If
                            End With
                        End If

                    Case 5
                        If ThisValue <> "" Or ThisAreaCode <> "" Or ThisSubs <> "" Then
                            With currentContact
                                If .MobileTopIndex < MaxRelatedPhoneNumbers Then
                                    .MobileTopIndex += 1

                                    .Mobile(currentContact.MobileTopIndex) = New SageLine200contactPhone
                                    .Mobile(currentContact.MobileTopIndex).CountryCode = ThisValue
                                    .Mobile(currentContact.MobileTopIndex).AreaCode = ThisAreaCode
                                    .Mobile(currentContact.MobileTopIndex).Number = ThisSubs
                                    .Mobile(currentContact.MobileTopIndex).ValueSet = True
                                    .Mobile(currentContact.MobileTopIndex).dbKey = reader(AccPrefix & "ContactValueID")
                                End If
                                If MobileTopMapCount > 0 Then
                                    If .MobileTopIndex > MobileTopMapCount Then
                                        If skipTagNoValidation = False Then
                                            MsgBox("Your data contains a contact with " & currentContact.MobileTopIndex & " Mobile numbers, but you have mapped " & MobileTopMapCount & " CuMobNo tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                            Exit Function
                                        End If
                                    End If
                                End If
                            End With
                        End If

                    Case 2
                        ' E-mail and web rows use the single ContactValue column and are kept only
                        ' when it is non-empty.
                        Dim ThisVal As String = reader("ContactValue")
                        If ThisVal <> "" Then
                            With currentContact
                                If .emailTopIndex < MaxRelatedPhoneNumbers Then
                                    .emailTopIndex += 1

                                    .email(currentContact.emailTopIndex) = New SageLine200contactWebEmail
                                    .email(currentContact.emailTopIndex).txtValue = ThisVal
                                    .email(currentContact.emailTopIndex).dbKey = reader(AccPrefix & "ContactValueID")
                                End If
                                If emailTopMapCount > 0 Then
                                    If .emailTopIndex > emailTopMapCount Then
                                        If skipTagNoValidation = False Then
                                            MsgBox("Your data contains a contact with " & currentContact.emailTopIndex & " e-mails, but you have mapped " & emailTopMapCount & " CuEmail tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                            Exit Function
                                        End If
                                    End If
                                End If
                            End With
                        End If

                    Case 3
                        Dim ThisVal As String = reader("ContactValue")
                        If ThisVal <> "" Then
                            With currentContact
                                If .webTopIndex < MaxRelatedPhoneNumbers Then
                                    .webTopIndex += 1

                                    .web(currentContact.webTopIndex) = New SageLine200contactWebEmail
                                    .web(currentContact.webTopIndex).txtValue = ThisVal
                                    .web(currentContact.webTopIndex).dbKey = reader(AccPrefix & "ContactValueID")
                                End If
                                If webTopMapCount > 0 Then
                                    If .webTopIndex > webTopMapCount Then
                                        If skipTagNoValidation = False Then
                                            MsgBox("Your data contains a contact with " & currentContact.webTopIndex & " web addresses, but you have mapped " & webTopMapCount & " CuWeb1 tags." & vbNewLine & vbNewLine & "Please map more, else this data will be deleted on import because it will not be specified in the sheet." & vbNewLine & vbNewLine & "Extract aborted.", vbCritical, ApplicationName)
                                            Exit Function
                                        End If
                                    End If
                                End If
                            End With
                        End If
                End Select
            End While
            rtn = True

            reader.Close()

        Finally
            objConnection.Close()
        End Try

        ' Roles are read in a second query only once every contact exists in currentContacts,
        ' because Role_LoadRolesMSSQL looks each contact up there.
        Role_LoadRolesMSSQL(ContactIDlist)
        Return rtn
    End Function


    ''' <summary>
    ''' Reads the role rows for all loaded contacts in one parameterised query and fills the
    ''' matching role slots: "P" when IsPreferredContactForRole is set, otherwise "Y". A role with
    ''' no column in RoleColumn changes no slot, but can still set the main contact when it is the
    ''' default role.
    ''' </summary>
    Private Function Role_LoadRolesMSSQL(ByVal ContactIDlist As String) As Boolean
        Dim rtn As Boolean = False

        If ContactIDlist <> "" Then
            Dim contactIDs() As String = Split(ContactIDlist, ",")
            Dim idParams As String = ""
            For idx As Integer = 0 To UBound(contactIDs)
                If idParams <> "" Then
                    idParams = idParams & ","
                End If
                idParams = idParams & "@ContactID" & idx
            Next

            Dim SQL As String = "SELECT " & AccPrefix & "ContactID, SYSTraderContactRoleID, IsPreferredContactForRole "
            SQL = SQL & "  FROM " & AccPrefix & "ContactRole "
            SQL = SQL & "  WHERE        (" & AccPrefix & "ContactID IN (" & idParams & "))"
            SQL = SQL & "  ORDER BY " & AccPrefix & "ContactID "

            Dim lastCont As Int64 = 0
            Dim objConnection As New SqlClient.SqlConnection(acc.DBSQLConnection)
            Try
                objConnection.Open()
                Dim cmd As New SqlClient.SqlCommand(SQL, objConnection)
                For idx As Integer = 0 To UBound(contactIDs)
                    cmd.Parameters.AddWithValue("@ContactID" & idx, CLng(contactIDs(idx)))
                Next
                Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader()

                Dim ContactX As SageLine200contact = Nothing
                While reader.Read()
                    Dim ContactID As Int64 = 0, ContactRoleID As Int64 = 0
                    ContactID = reader(AccPrefix & "ContactID")
                    ContactRoleID = reader("SYSTraderContactRoleID")

                    ' The cached record is fetched once per contact, relying on the ORDER BY
                    ' clause.
                    If lastCont <> ContactID Then
                        ContactX = currentContacts(ContactID)
                        If IsNothing(ContactX) Then
                            MsgBox("LoadRoles : Cannot find contact ID!", vbCritical, ApplicationName)
                            Exit Function
                        End If
                        lastCont = ContactID
                    End If

                    For xx2 As Int64 = 1 To RoleColumnTopIndex
                        If RoleColumn(xx2).SYSTraderContactRoleDbKey = ContactRoleID Then
                            If CBool(reader("IsPreferredContactForRole")) Then
                                ContactX.RoleColumn(xx2) = "P"
                            Else
                                ContactX.RoleColumn(xx2) = "Y"  '(This case could not happen as a contact can not have two matching roles in Sage Line 50)
                            End If
                            Exit For
                        End If
                    Next

                    If MainContactRoleID = ContactRoleID Then
                        If CBool(reader("IsPreferredContactForRole")) Then
                            MainContactID = ContactID
                            ContactX.DefaultContact = True
                        End If
                    End If

                End While

                rtn = True

                reader.Close()

            Finally
                objConnection.Close()
            End Try

        Else
            rtn = True
        End If

        Return rtn
    End Function


    ''' <summary>
    ''' Debug dump of every cached contact, followed by the list of role columns with their slot
    ''' numbers.
    ''' </summary>
    Public Function RecordToText() As String
        Dim rtn As String = ""
        For Each contRec As KeyValuePair(Of Int64, SageLine200contact) In currentContacts
            rtn = rtn + contRec.Value.RecordToText
        Next

        rtn = rtn + vbNewLine & vbNewLine
        For xx As Int64 = 1 To RoleColumnTopIndex
            rtn = rtn + "         " & xx & ":" & RoleColumn(xx).Name & vbNewLine
        Next

        Return rtn
    End Function

    ''' <summary>
    ''' Returns one tag's value for the account's main contact, the contact preferred for the
    ''' default role, loading the account's contacts first if they are not cached. Returns "" when
    ''' the account has no main contact. Tag 24 comes back as "True" or "False" because booleans are
    ''' not turned into YES here.
    ''' </summary>
    Public Function GetTagValue(ByVal recType As Sage200custSuppContType, ByVal AccountID As Int64, ByVal TagID As Int64) As String

        LoadContactsForAccount(recType, AccountID, 0)

        If MainContactID > 0 Then
            Return GetTagValue(TagID, currentContacts(MainContactID))
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Writes one extract row per cached contact of the account. Tag 16 gets the account code, tag
    ''' 17 the contact key, and every other mapped tag comes from GetTagValue with booleans as "YES"
    ''' or "". Each row gets a CRC. Every row but the last is then closed and the template moved on,
    ''' so the caller finishes the final row.
    ''' </summary>
    Public Sub ExtractLines(ByVal Account As String, ByVal recType As Sage200custSuppContType _
                            , ByVal AccountID As Int64, ByVal TagID As Int64)

        LoadContactsForAccount(recType, AccountID, 0)

        Dim cur As Int64 = 1
        ' max is the number of contacts. Example: with three contacts, the template is closed and
        ' advanced after rows 1 and 2 only.
        Dim max As Int64 = currentContacts.Count
        For Each contRec As KeyValuePair(Of Int64, SageLine200contact) In currentContacts

            templateStructure.RowExtractStartRowProcess()
            For Each ItemTag As KeyValuePair(Of Int64, zTag) In templateStructure.tagDefinitions.tagList
                With ItemTag.Value
                    Select Case .TagID
                        Case 16
                            templateStructure.RowExtractTagSet(.TagID, Account, True)
                        Case 17
                            templateStructure.RowExtractTagSet(.TagID, contRec.Value.ContactID, True)
                        Case Else
                            ' Booleans are requested as text so the default flag is written in the
                            ' form ImportSetFieldValues reads back.
                            templateStructure.RowExtractTagSet(.TagID, GetTagValue(.TagID, contRec.Value, True), True)
                    End Select
                End With
            Next
            templateStructure.RowExtractCRCWrite(0)
            If cur < max Then
                templateStructure.RowExtractEndRowProcess()
                templateStructure.RowExtractNext()
            End If

            cur += 1
        Next
    End Sub

    ''' <summary>
    ''' Reads one tag from a loaded contact, reversing the mapping in ImportSetFieldValues. Each
    ''' group of four tags gives slot 1 + (TagID - first tag) of a value array, and a slot beyond
    ''' that type's top index yields "". Example: tag 44 reads Fax(3).CountryCode when the contact
    ''' has at least three faxes.
    ''' </summary>
    Private Function GetTagValue(ByVal TagID As Int64, ByVal contactRec As SageLine200contact _
                                 , Optional ByVal ReturnBooleanAsText As Boolean = False) As String
        Dim rtnVal As Object = Nothing
        Select Case TagID
            Case 24
                ' As text, the default flag becomes "YES" or "", the two forms
                ' ImportSetFieldValues turns back into True and False.
                If ReturnBooleanAsText Then
                    If contactRec.DefaultContact = True Then
                        rtnVal = "YES"
                    Else
                        rtnVal = ""
                    End If
                Else
                    If contactRec.DefaultContact = True Then
                        rtnVal = True
                    Else
                        rtnVal = False
                    End If
                End If

            Case 25
                rtnVal = contactRec.Salutation
            Case 26
                rtnVal = contactRec.FirstName
            Case 27
                rtnVal = contactRec.MiddleName
            Case 28
                rtnVal = contactRec.LastName

            Case 30, 31, 32, 33
                Dim Index As Int64 = 1 + (TagID - 30)
                If Index <= contactRec.PhoneTopIndex Then
                    rtnVal = contactRec.Phone(Index).CountryCode
                End If
            Case 34, 35, 36, 37
                Dim Index As Int64 = 1 + (TagID - 34)
                If Index <= contactRec.PhoneTopIndex Then
                    rtnVal = contactRec.Phone(Index).AreaCode
                End If
            Case 38, 39, 40, 41
                Dim Index As Int64 = 1 + (TagID - 38)
                If Index <= contactRec.PhoneTopIndex Then
                    rtnVal = contactRec.Phone(Index).Number
                End If

            Case 42, 43, 44, 45
                Dim Index As Int64 = 1 + (TagID - 42)
                If Index <= contactRec.FaxTopIndex Then
                    rtnVal = contactRec.Fax(Index).CountryCode
                End If
            Case 46, 47, 48, 49
                Dim Index As Int64 = 1 + (TagID - 46)
                If Index <= contactRec.FaxTopIndex Then
                    rtnVal = contactRec.Fax(Index).AreaCode
                End If
            Case 50, 51, 52, 53
                Dim Index As Int64 = 1 + (TagID - 50)
                If Index <= contactRec.FaxTopIndex Then
                    rtnVal = contactRec.Fax(Index).Number
                End If

            Case 54, 55, 56, 57
                Dim Index As Int64 = 1 + (TagID - 54)
                If Index <= contactRec.MobileTopIndex Then
                    rtnVal = contactRec.Mobile(Index).CountryCode
                End If
            Case 58, 59, 60, 61
                Dim Index As Int64 = 1 + (TagID - 58)
                If Index <= contactRec.MobileTopIndex Then
                    rtnVal = contactRec.Mobile(Index).AreaCode
                End If
            Case 62, 63, 64, 65
                Dim Index As Int64 = 1 + (TagID - 62)
                If Index <= contactRec.MobileTopIndex Then
                    rtnVal = contactRec.Mobile(Index).Number
                End If

            Case 66, 67, 68, 69
                Dim Index As Int64 = 1 + (TagID - 66)
                If Index <= contactRec.emailTopIndex Then
                    rtnVal = contactRec.email(Index).txtValue
                End If
            Case 70, 71, 72, 73
                Dim Index As Int64 = 1 + (TagID - 70)
                If Index <= contactRec.webTopIndex Then
                    rtnVal = contactRec.web(Index).txtValue
                End If
        End Select

        ' Role tags map to slot 1 + (TagID - 75), giving "YES" for "Y", "PREF" for "P" and ""
        ' otherwise.
        If TagID > 74 And TagID < 95 Then
            Dim Index As Int64 = 1 + (TagID - 75)
            If Index <= MaxRoleColumns Then
                Select Case contactRec.RoleColumn(Index)
                    Case "Y" : rtnVal = "YES"
                    Case "P" : rtnVal = "PREF"
                End Select
            Else
                rtnVal = ""
            End If
        End If


        ' Nothing here covers tag IDs that no case handles, slots beyond the top index and unset
        ' role slots.
        If IsNothing(rtnVal) Then
            Return ""
        End If

        Return CStr(rtnVal)

    End Function

End Class
