' Stand-in for the Sage 200 SDK: contacts of customers and suppliers (a list per account, with their roles and values, one of them the account's default contact), saved with the account.
Option Strict Off

Namespace Sage.ObjectStore
    ''' <summary>The records of type T pointing at one owner through a key column, read from the company each time; new and changed ones are stored when the owner is saved.</summary>
    Public Class OwnedRecords(Of T As {PersistentObject, New})
        Implements IEnumerable
        Private ReadOnly owner As PersistentObject
        Private ReadOnly keyName As String
        Private ReadOnly typeName As String
        Private ReadOnly typeValue As Object
        Private ReadOnly added As New List(Of T)
        ''' <summary>Not a child list the owner's record holds: the records are stored on their own.</summary>
        Public ReadOnly Property IsChildList As Boolean = False

        ''' <param name="typeName">With typeValue: only the records of that type (a contact's telephones, e-mails, …).</param>
        Public Sub New(owner As PersistentObject, keyName As String, Optional typeName As String = Nothing, Optional typeValue As Object = Nothing)
            Me.owner = owner
            Me.keyName = keyName
            Me.typeName = typeName
            Me.typeValue = typeValue
        End Sub

        ''' <summary>AddNew(owner [, type or role, preferred]): a new record of the owner, stored when the owner is saved.</summary>
        Public Function AddNew(ParamArray args() As Object) As T
            Dim r As New T
            If typeName IsNot Nothing Then r.SetField(typeName, If(args.Length > 1, Store.KeyOf(args(1)), typeValue))
            If TypeOf r Is Sage.Accounting.SalesLedger.CustomerContactRole OrElse TypeOf r Is Sage.Accounting.PurchaseLedger.SupplierContactRole Then
                If args.Length > 1 Then r.SetField("ContactRoleDbKey", Store.KeyOf(args(1)))
                If args.Length > 2 Then r.SetField("IsPreferredContact", CBool(args(2)))
            ElseIf args.Length > 2 AndAlso Store.Prop(GetType(T), "IsPreferredValue") IsNot Nothing Then
                r.SetField("IsPreferredValue", CBool(args(2)))
            End If
            added.Add(r)
            Return r
        End Function

        Public Sub Remove(item As Object)
            Dim r = CType(item, T)
            If added.Remove(r) Then Return
            If Not r.IsNew Then Store.Current.Remove(r)
        End Sub

        Private Function Stored() As List(Of T)
            If owner.IsNew Then Return New List(Of T)
            Return Store.Current.Rows(GetType(T)).Cast(Of T)().Where(Function(r) Store.CompareValues(r.GetField(keyName), owner.Id) = 0 AndAlso
                (typeName Is Nothing OrElse Store.CompareValues(r.GetField(typeName), typeValue) = 0)).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Stored().Count + added.Count
            End Get
        End Property

        ''' <summary>Stores the owner's records: the new ones take the owner's key.</summary>
        Public Sub SaveAll()
            For Each r In Stored().Concat(added.ToList())
                r.SetField(keyName, owner.Id)
                r.Update()
            Next
            added.Clear()
        End Sub

        ''' <summary>The default value set on the owner (DefaultTelephone, DefaultEmail, ...) becomes the list's preferred value.</summary>
        Public Sub TakeDefault(d As Object)
            Dim bag = TryCast(d, DetailObject)?.Bag
            If bag Is Nothing OrElse bag.Count = 0 Then Return
            Dim r = Stored().Concat(added).FirstOrDefault(Function(x) CBool(If(x.GetField("IsPreferredValue"), False)))
            If r Is Nothing Then r = AddNew(owner, typeValue, True)
            For Each kv In bag
                r.SetField(kv.Key, kv.Value)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Stored().Concat(added).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>What customer and supplier contacts share: their roles and values, held and saved the same way.</summary>
    Friend Module ContactParts
        ''' <summary>A contact holds its roles and its telephone, fax, e-mail, website and mobile values (records pointing at it through keyName).</summary>
        Sub Hold(Of TRole As {PersistentObject, New}, TValue As {PersistentObject, New})(contact As Object, keyName As String)
            contact.ContactRoles = New OwnedRecords(Of TRole)(contact, keyName)
            contact.Telephones = New OwnedRecords(Of TValue)(contact, keyName, "SYSContactTypeID", 0L)
            contact.Faxes = New OwnedRecords(Of TValue)(contact, keyName, "SYSContactTypeID", 1L)
            contact.Emails = New OwnedRecords(Of TValue)(contact, keyName, "SYSContactTypeID", 2L)
            contact.Websites = New OwnedRecords(Of TValue)(contact, keyName, "SYSContactTypeID", 3L)
            contact.Mobiles = New OwnedRecords(Of TValue)(contact, keyName, "SYSContactTypeID", 5L)
        End Sub

        ''' <summary>A saved contact's defaults become its preferred values, and its roles and values are stored.</summary>
        Sub Save(contact As Object)
            contact.Telephones.TakeDefault(contact.DefaultTelephone) : contact.Faxes.TakeDefault(contact.DefaultFax) : contact.Emails.TakeDefault(contact.DefaultEmail)
            contact.Websites.TakeDefault(contact.DefaultWebsite) : contact.Mobiles.TakeDefault(contact.DefaultMobile)
            For Each l In {contact.ContactRoles, contact.Telephones, contact.Faxes, contact.Emails, contact.Websites, contact.Mobiles}
                l.SaveAll()
            Next
        End Sub

        ''' <summary>The account's default contact: the one marked so, else a new one preferred for the company's default role, kept with the account's contacts until the account is saved.</summary>
        Function DefaultOf(contacts As Object) As Object
            For Each c As PersistentObject In contacts
                If CBool(If(c.GetField("IsDefaultContact"), False)) Then Return c
            Next
            Dim d = contacts.AddNew()
            d.IsDefaultContact = True
            Dim role = Store.Current.Rows(GetType(Sage.Accounting.SystemManager.SYSTraderContactRole)).FirstOrDefault(Function(r) CBool(If(r.GetField("IsDefaultRole"), False)))
            If role IsNot Nothing Then d.ContactRoles.AddNew(d, role, True)
            Return d
        End Function

        ''' <summary>The company's country, which a new account takes when given none.</summary>
        Function CompanyCountry() As Sage.Accounting.SystemManager.CountryCode
            Return TryCast(Sage.Accounting.SystemManager.CompanyDetailFactory.Factory.Fetch().ContactDetail.CountryCode, Sage.Accounting.SystemManager.CountryCode)
        End Function
    End Module
End Namespace

Namespace Sage.Accounting.SalesLedger
    Partial Public Class Customer
        Public ReadOnly Property DefaultContact As Object
            Get
                Return Sage.ObjectStore.ContactParts.DefaultOf(Contacts)
            End Get
        End Property
        ''' <summary>A customer is saved with its contacts, its default one among them; a new one takes the company's country when given none.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            If CountryCode Is Nothing Then CountryCode = Sage.ObjectStore.ContactParts.CompanyCountry()
            MyBase.Update(args)
            Dim l = TryCast(Contacts, Sage.ObjectStore.OwnedRecords(Of CustomerContact))
            If l IsNot Nothing Then
                Sage.ObjectStore.ContactParts.DefaultOf(l)
                l.SaveAll()
            End If
        End Sub
    End Class

    Partial Public Class CustomerContact
        ''' <summary>A contact holds its roles and its telephone, fax, e-mail, website and mobile values.</summary>
        Public Sub New()
            Sage.ObjectStore.ContactParts.Hold(Of CustomerContactRole, CustomerContactValue)(Me, "SLCustomerContactDbKey")
        End Sub
        ''' <summary>A contact is saved with its roles and values.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            MyBase.Update(args)
            Sage.ObjectStore.ContactParts.Save(Me)
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.PurchaseLedger
    Partial Public Class Supplier
        ''' <summary>A supplier keeps its contacts.</summary>
        Public Sub New()
            Contacts = New Sage.ObjectStore.OwnedRecords(Of SupplierContact)(Me, "PLSupplierAccountDbKey")
        End Sub
        Public ReadOnly Property DefaultContact As Object
            Get
                Return Sage.ObjectStore.ContactParts.DefaultOf(Contacts)
            End Get
        End Property
        ''' <summary>A supplier is saved with its contacts, its default one among them; a new one takes the company's country when given none.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            If CountryCode Is Nothing Then CountryCode = Sage.ObjectStore.ContactParts.CompanyCountry()
            MyBase.Update(args)
            Dim l = TryCast(Contacts, Sage.ObjectStore.OwnedRecords(Of SupplierContact))
            If l IsNot Nothing Then
                Sage.ObjectStore.ContactParts.DefaultOf(l)
                l.SaveAll()
            End If
        End Sub
    End Class

    Partial Public Class SupplierContact
        ''' <summary>A contact holds its roles and its telephone, fax, e-mail, website and mobile values.</summary>
        Public Sub New()
            Sage.ObjectStore.ContactParts.Hold(Of SupplierContactRole, SupplierContactValue)(Me, "PLSupplierContactDbKey")
        End Sub
        ''' <summary>A contact is saved with its roles and values.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            MyBase.Update(args)
            Sage.ObjectStore.ContactParts.Save(Me)
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.Common
    Partial Public Class Salutation
        ''' <summary>A salutation is looked up by its code under the column name SalutationCode.</summary>
        Public ReadOnly Property SalutationCode As String
            Get
                Return Code
            End Get
        End Property
    End Class
End Namespace
