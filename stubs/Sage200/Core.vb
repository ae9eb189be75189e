' Stand-in for the Sage 200 SDK object store: keys, field bags, queries, collections, factories and the company data file.
Option Strict Off
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml

Namespace Sage.Common.Data

    Public Enum FilterOperator
        Equal = 0
        EqualTo = 0
        [Equals] = 0
        NotEqual = 1
        NotEqualTo = 1
        [Like] = 2
        SimilarTo = 3
        GreaterThan = 4
        GreaterThanOrEqual = 5
        GreaterThanOrEqualTo = 5
        GreaterOrEqual = 5
        LessThan = 6
        LessThanOrEqualTo = 7
        LessThanOrEqual = 7
    End Enum

    Public Enum LogicalOperator
        [And] = 0
        [Or] = 1
        logical_Or = 1
    End Enum

    Public Enum JoinType
        Inner = 0
        join_Innner = 0
        Left = 1
    End Enum

    ''' <summary>A record key; converts to and from Long like the SDK's.</summary>
    Public Class DbKey
        Implements IConvertible, IComparable
        Public ReadOnly Value As Long
        Public Shared ReadOnly Null As New DbKey(0)
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(k As DbKey) As Long
            If k Is Nothing Then Return 0
            Return k.Value
        End Operator
        Public Shared Widening Operator CType(v As Long) As DbKey
            Return New DbKey(v)
        End Operator
        Public Shared Operator &(a As String, b As DbKey) As String
            Return a & CStr(CLng(b))
        End Operator
        Public Shared Operator &(a As DbKey, b As String) As String
            Return CStr(CLng(a)) & b
        End Operator
        Public Shared Operator =(a As DbKey, b As DbKey) As Boolean
            Return CLng(a) = CLng(b)
        End Operator
        Public Shared Operator <>(a As DbKey, b As DbKey) As Boolean
            Return CLng(a) <> CLng(b)
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return obj IsNot Nothing AndAlso Sage.ObjectStore.Store.KeyOf(obj) = Value
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Value.GetHashCode()
        End Function
        Public Overrides Function ToString() As String
            Return Value.ToString(CultureInfo.InvariantCulture)
        End Function
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Return Value.CompareTo(Sage.ObjectStore.Store.KeyOf(obj))
        End Function
        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return TypeCode.Int64
        End Function
        Public Function ToBoolean(p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return Value <> 0
        End Function
        Public Function ToChar(p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Convert.ToChar(Value)
        End Function
        Public Function ToSByte(p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return CSByte(Value)
        End Function
        Public Function ToByte(p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return CByte(Value)
        End Function
        Public Function ToInt16(p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return CShort(Value)
        End Function
        Public Function ToUInt16(p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return CUShort(Value)
        End Function
        Public Function ToInt32(p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return CInt(Value)
        End Function
        Public Function ToUInt32(p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return CUInt(Value)
        End Function
        Public Function ToInt64(p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Value
        End Function
        Public Function ToUInt64(p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return CULng(Value)
        End Function
        Public Function ToSingle(p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Value
        End Function
        Public Function ToDouble(p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Value
        End Function
        Public Function ToDecimal(p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Value
        End Function
        Public Function ToDateTime(p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Throw New InvalidCastException()
        End Function
        Public Function ToString1(p As IFormatProvider) As String Implements IConvertible.ToString
            Return ToString()
        End Function
        Public Function ToType(t As Type, p As IFormatProvider) As Object Implements IConvertible.ToType
            If t Is GetType(DbKey) OrElse t Is GetType(Object) Then Return Me
            Return Convert.ChangeType(Value, t, p)
        End Function
    End Class

End Namespace

Namespace Sage.Common.DataAccess
    Public Interface PersistentBusinessObject
        Sub Update()
        Sub Delete()
    End Interface
    Public Interface PersistableBusinessObject
        ReadOnly Property Fields As Sage.ObjectStore.Fields
        ReadOnly Property IsNew As Boolean
        ReadOnly Property PrimaryKey As Sage.ObjectStore.PrimaryKey
    End Interface
End Namespace

Namespace Sage.ObjectStore.Builder
    ''' <summary>A field as the object builder hands it out; its text is its value.</summary>
    Public Class Field
        Inherits Sage.ObjectStore.Field
        Public Sub New(owner As Sage.ObjectStore.PersistentObject, name As String)
            MyBase.New(owner, name)
        End Sub
        Public Overrides Function ToString() As String
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

Namespace Sage.ObjectStore

    Public Enum UpdateFlags
        None = 0
        [Shared] = 1
    End Enum

    Public Enum TransactionMode
        None = 0
    End Enum

    ''' <summary>One named value of a business object (a declared property or an extra column of its field bag).</summary>
    Public Class Field
        Private ReadOnly owner As PersistentObject
        Public ReadOnly Property Name As String
        Public Sub New(owner As PersistentObject, name As String)
            Me.owner = owner
            Me.Name = name
        End Sub
        Public Property Value As Object
            Get
                Return owner.GetField(Name)
            End Get
            Set(v As Object)
                owner.SetField(Name, v)
            End Set
        End Property
        Public ReadOnly Property FriendlyName As String
            Get
                Return Name
            End Get
        End Property
        Public ReadOnly Property ActualColumnName As String
            Get
                Return Name
            End Get
        End Property
        Public ReadOnly Property Precision As Integer
            Get
                Return If(TypeOf Value Is Decimal, 2, 0)
            End Get
        End Property
        Public ReadOnly Property FieldMemberInfo As MemberInfo
            Get
                Return owner.GetType().GetProperty(Name)
            End Get
        End Property
        Public ReadOnly Property Type As Type
            Get
                Dim p = owner.GetType().GetProperty(Name)
                If p IsNot Nothing Then Return p.PropertyType
                Dim v = Value
                Return If(v Is Nothing, GetType(Object), v.GetType())
            End Get
        End Property
    End Class

    ''' <summary>The fields of one business object, by SQL column name.</summary>
    Public Class Fields
        Implements IEnumerable
        Private ReadOnly owner As PersistentObject
        Public Sub New(owner As PersistentObject)
            Me.owner = owner
        End Sub
        Default Public ReadOnly Property Item(name As Object) As Field
            Get
                If TypeOf name Is Integer OrElse TypeOf name Is Long OrElse TypeOf name Is Short Then Return All()(CInt(name))
                Return New Sage.ObjectStore.Builder.Field(owner, CStr(name))
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property
        Private Function All() As List(Of Field)
            Dim l As New List(Of Field)
            For Each n In owner.FieldNames()
                l.Add(New Sage.ObjectStore.Builder.Field(owner, n))
            Next
            Return l
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    Public Class PrimaryKey
        Private ReadOnly owner As PersistentObject
        Public Sub New(owner As PersistentObject)
            Me.owner = owner
        End Sub
        Public Function GetDbKey() As Sage.Common.Data.DbKey
            Return New Sage.Common.Data.DbKey(owner.Id)
        End Function
        Public ReadOnly Property DbValue As Object
            Get
                Return owner.Id
            End Get
        End Property
    End Class

    Public Class MetaDataObject
        Implements IDisposable
        Public Overridable ReadOnly Property Fields As Fields
            Get
                Return Nothing
            End Get
        End Property
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Base of every business object: declared properties plus a bag of further columns, stored in the company data file.</summary>
    Public Class PersistentObject
        Inherits MetaDataObject
        Implements Sage.Common.DataAccess.PersistentBusinessObject, Sage.Common.DataAccess.PersistableBusinessObject

        Friend Id As Long
        Friend ReadOnly Bag As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Overrides ReadOnly Property Fields As Fields Implements Sage.Common.DataAccess.PersistableBusinessObject.Fields
            Get
                Return New Fields(Me)
            End Get
        End Property
        Public ReadOnly Property PrimaryKey As PrimaryKey Implements Sage.Common.DataAccess.PersistableBusinessObject.PrimaryKey
            Get
                Return New PrimaryKey(Me)
            End Get
        End Property
        Public ReadOnly Property IsNew As Boolean Implements Sage.Common.DataAccess.PersistableBusinessObject.IsNew
            Get
                Return Id = 0
            End Get
        End Property

        ''' <summary>Saves the object (and what it holds) into the open company.</summary>
        Public Overridable Sub Update(ParamArray args() As Object)
            Validate()
            Store.Current.Save(Me)
        End Sub
        Public Overridable Sub Delete(ParamArray args() As Object)
            Store.Current.Remove(Me)
        End Sub
        Private Sub UpdateObject() Implements Sage.Common.DataAccess.PersistentBusinessObject.Update
            Update()
        End Sub
        Private Sub DeleteObject() Implements Sage.Common.DataAccess.PersistentBusinessObject.Delete
            Delete()
        End Sub
        ''' <summary>Checks the object's key column: it must be filled and unique within its kind.</summary>
        Public Overridable Sub Validate()
            Dim keyName = Store.CodeFieldOf(Me.GetType())
            If keyName Is Nothing Then Return
            Dim code = CStr(If(GetField(keyName), ""))
            If code.Trim() = "" Then
                If Store.AutoNumbered(keyName) Then Return
                Throw New Sage.Accounting.Exceptions.SageAccountingException(Me.GetType().Name & ": " & keyName & " is required.")
            End If
            For Each o In Store.Current.Table(Me.GetType())
                If o IsNot Me AndAlso o.Id <> Id AndAlso String.Equals(CStr(If(o.GetField(keyName), "")), code, StringComparison.OrdinalIgnoreCase) Then
                    Throw New Sage.Accounting.Exceptions.SageAccountingException(Me.GetType().Name & ": " & keyName & " '" & code & "' already exists.")
                End If
            Next
        End Sub
        Public Overridable Sub ValidateDelete()
        End Sub
        ''' <summary>Posting: stores the object so that later reads find it.</summary>
        Public Overridable Sub Post(ParamArray args() As Object)
            Update()
        End Sub
        Public Overridable Sub UpdateWithCascade()
            Update()
        End Sub
        Public Overridable Sub Save()
            Update()
        End Sub
        Public Overridable Sub Read()
        End Sub

        ''' <summary>A key column's value: the one set, else the key of the object held under its stem (Warehouse for WarehouseDbKey).</summary>
        Protected Function KeyOr(stored As Object, stem As String) As Object
            If stored IsNot Nothing Then Return stored
            Dim p = Store.Prop(Me.GetType(), stem)
            Dim held = If(p Is Nothing, Nothing, p.GetValue(Me, Nothing))
            If TypeOf held Is PersistentObject AndAlso Not CType(held, PersistentObject).IsNew Then Return New Sage.Common.Data.DbKey(CType(held, PersistentObject).Id)
            Return Nothing
        End Function

        ''' <summary>Value of a column: declared property, extra bag value, or a key derived from a held object.</summary>
        Public Function GetField(name As String) As Object
            Dim n = If(name, "")
            If n.Contains(".") Then n = n.Substring(n.LastIndexOf("."c) + 1)
            Dim p = Store.Prop(Me.GetType(), n)
            Dim v As Object = Nothing
            If p IsNot Nothing AndAlso p.GetIndexParameters().Length = 0 Then
                v = p.GetValue(Me, Nothing)
                If v IsNot Nothing Then Return v
            End If
            If Bag.TryGetValue(n, v) Then Return v
            For Each suffix In {"DbKey", "ID", "Key"}
                If n.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) AndAlso n.Length > suffix.Length Then
                    Dim stem = n.Substring(0, n.Length - suffix.Length)
                    Dim sp = Store.Prop(Me.GetType(), stem)
                    If sp IsNot Nothing AndAlso sp.GetIndexParameters().Length = 0 Then
                        Dim held = sp.GetValue(Me, Nothing)
                        If TypeOf held Is PersistentObject Then Return CType(held, PersistentObject).Id
                        If held IsNot Nothing Then Return held
                    End If
                    If Store.IsOwnKey(Me.GetType(), stem) Then Return Id
                End If
            Next
            If Store.IsOwnKey(Me.GetType(), n) Then Return Id
            Return Nothing
        End Function

        Public Sub SetField(name As String, value As Object)
            Dim p = Store.Prop(Me.GetType(), name)
            Dim v As Object = Nothing
            If p IsNot Nothing AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then v = Store.ConvertTo(value, p.PropertyType)
            If p IsNot Nothing AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso (v Is Nothing OrElse p.PropertyType.IsInstanceOfType(v)) Then
                p.SetValue(Me, v, Nothing)
            Else
                Bag(name) = value
            End If
        End Sub

        Friend Function FieldNames() As List(Of String)
            Dim l As New List(Of String)
            For Each p In Store.Props(Me.GetType())
                l.Add(p.Name)
            Next
            l.AddRange(Bag.Keys)
            Return l
        End Function
    End Class

    ''' <summary>A business object with no fixed members (address, contact detail, setting blocks): any member name reads and writes its bag.</summary>
    Public Class DetailObject
        Inherits System.Dynamic.DynamicObject
        Friend ReadOnly Bag As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Items As New List(Of Object)
        Public Overrides Function TryGetMember(binder As System.Dynamic.GetMemberBinder, ByRef result As Object) As Boolean
            If String.Equals(binder.Name, "Count", StringComparison.OrdinalIgnoreCase) AndAlso Not Bag.ContainsKey("Count") Then
                result = Items.Count
            ElseIf Not Bag.TryGetValue(binder.Name, result) Then
                result = Nothing
            End If
            Return True
        End Function
        Public Overrides Function TrySetMember(binder As System.Dynamic.SetMemberBinder, value As Object) As Boolean
            Bag(binder.Name) = value
            Return True
        End Function
        Public Overrides Function TryInvokeMember(binder As System.Dynamic.InvokeMemberBinder, args() As Object, ByRef result As Object) As Boolean
            Select Case binder.Name.ToLowerInvariant()
                Case "addnew"
                    Dim d As New DetailObject
                    Items.Add(d)
                    result = d
                Case "add"
                    If args.Length = 1 Then Items.Add(args(0)) Else Items.Add(args)
                    result = If(args.Length > 0, args(0), Nothing)
                Case "remove"
                    If args.Length > 0 Then Items.Remove(args(0))
                    result = Nothing
                Case "clear"
                    Items.Clear()
                    result = Nothing
                Case "copy"
                    ' Copy(source) takes over the source's values (a nominal specification, a rate set).
                    If args.Length > 0 AndAlso TypeOf args(0) Is PersistentObject Then
                        Dim src = CType(args(0), PersistentObject)
                        For Each n In src.FieldNames()
                            Dim v = src.GetField(n)
                            If v IsNot Nothing AndAlso Not TypeOf v Is DetailObject Then Bag(n) = v
                        Next
                    ElseIf args.Length > 0 AndAlso TypeOf args(0) Is DetailObject Then
                        For Each kv In CType(args(0), DetailObject).Bag
                            Bag(kv.Key) = kv.Value
                        Next
                    End If
                    result = Nothing
                Case Else
                    Dim v As Object = Nothing
                    If args.Length = 0 AndAlso Bag.TryGetValue(binder.Name, v) Then
                        result = v
                    Else
                        ' Set<Name>(value) style calls keep the value under <Name>.
                        If binder.Name.StartsWith("Set", StringComparison.OrdinalIgnoreCase) AndAlso args.Length > 0 Then Bag(binder.Name.Substring(3)) = args(args.Length - 1)
                        result = Nothing
                    End If
            End Select
            Return True
        End Function
        Public Overrides Function TryGetIndex(binder As System.Dynamic.GetIndexBinder, indexes() As Object, ByRef result As Object) As Boolean
            If indexes.Length = 1 AndAlso TypeOf indexes(0) Is String Then
                If Not Bag.TryGetValue(CStr(indexes(0)), result) Then result = Nothing
            Else
                result = Items(CInt(indexes(0)))
            End If
            Return True
        End Function
        Public Overrides Function TryConvert(binder As System.Dynamic.ConvertBinder, ByRef result As Object) As Boolean
            If binder.Type Is GetType(IEnumerable) Then
                result = Items
                Return True
            End If
            Return MyBase.TryConvert(binder, result)
        End Function
        Public Function GetEnumerator() As IEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class Filter
        Public Property Name As String
        Public Property Value As Object
        Public Property FilterOperator As Sage.Common.Data.FilterOperator = Sage.Common.Data.FilterOperator.Equal
        Public Sub New()
        End Sub
        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
        Public Sub New(name As String, op As Sage.Common.Data.FilterOperator, value As Object)
            Me.Name = name
            Me.FilterOperator = op
            Me.Value = value
        End Sub
        Friend Overridable Function Matches(o As PersistentObject) As Boolean
            Return Store.Compare(o.GetField(Name), FilterOperator, Value)
        End Function
    End Class

    ''' <summary>A filter matching any of a list of values.</summary>
    Public Class InFilter
        Inherits Filter
        Public Property Values As New List(Of Object)
        Public Shared Function CreateNew(name As String, ParamArray values() As Object) As InFilter
            Dim f As New InFilter With {.Name = name}
            For Each v In values
                If TypeOf v Is Sage.Common.Expressions.InOperator Then Continue For
                If TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                    For Each x In CType(v, IEnumerable)
                        f.Values.Add(x)
                    Next
                Else
                    f.Values.Add(v)
                End If
            Next
            Return f
        End Function
        Friend Overrides Function Matches(o As PersistentObject) As Boolean
            Dim v = o.GetField(Name)
            Return Values.Any(Function(x) Store.Compare(v, Sage.Common.Data.FilterOperator.Equal, x))
        End Function
    End Class

    ''' <summary>A group of filters joined by And/Or; a group can sit inside another.</summary>
    Public Class Filters
        Inherits Filter
        Implements IEnumerable(Of Filter)
        Private ReadOnly items As New List(Of Filter)
        Public Property LogicalOperator As Sage.Common.Data.LogicalOperator = Sage.Common.Data.LogicalOperator.And
        Public Sub Add(f As Filter)
            items.Add(f)
        End Sub
        Public Sub Remove(f As Filter)
            items.Remove(f)
        End Sub
        Public Sub Clear()
            items.Clear()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(i As Integer) As Filter
            Get
                Return items(i)
            End Get
        End Property
        Friend Overrides Function Matches(o As PersistentObject) As Boolean
            If items.Count = 0 Then Return True
            If LogicalOperator = Sage.Common.Data.LogicalOperator.Or Then Return items.Any(Function(f) f.Matches(o))
            Return items.All(Function(f) f.Matches(o))
        End Function
        Public Function GetEnumerator() As IEnumerator(Of Filter) Implements IEnumerable(Of Filter).GetEnumerator
            Return items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class Sort
        Public Property Name As String
        Public Property Ascending As Boolean = True
        Public Sub New()
        End Sub
        Public Sub New(name As String, ascending As Boolean)
            Me.Name = name
            Me.Ascending = ascending
        End Sub
    End Class

    Public Class Join
        Public Property Type As Sage.Common.Data.JoinType
        Public Property Filters As New Filters
        Public Property Args As Object()
        Public Sub New(ParamArray args() As Object)
            Me.Args = args
        End Sub
    End Class

    Public Class Query
        Public Property Filters As New Filters
        Public Property Sorts As New List(Of Sort)
        Public Property Joins As New List(Of Join)
    End Class

    ''' <summary>Scope of several updates; each update is already stored when made.</summary>
    Public Class PersistentObjectTransaction
        Implements IDisposable
        Public Sub Commit()
            Store.Current.Flush()
        End Sub
        ''' <summary>
        ''' Rollback here restores nothing, since each Update has already been written to the data
        ''' file by Store.Save; the SDK's transaction undoes the changes made within it.
        ''' </summary>
        Public Sub Rollback()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ActiveLock
        Implements IDisposable
        Public Sub UnlockChildren()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum ExceptionHandlerResponse
        ReturnError = 0
        [Continue] = 1
    End Enum

    ''' <summary>A list of business objects: a query over the open company, or (held by another object) its child list.</summary>
    Public Class PersistentObjectCollection(Of T)
        Inherits MetaDataObject
        Implements IEnumerable(Of T)

        Friend Items As New List(Of T)
        Friend Loaded As Boolean
        ''' <summary>True when the list belongs to a parent object and is not read from the company.</summary>
        Public Property IsChildList As Boolean

        Public Property Query As New Query
        Public ReadOnly Property Joins As List(Of Join)
            Get
                Return Query.Joins
            End Get
        End Property

        Public Sub New()
        End Sub
        Protected Sub New(args() As Object)
            ' A view built for one object keeps the rows that point at it.
            If args IsNot Nothing AndAlso args.Length > 0 AndAlso TypeOf args(0) Is PersistentObject Then
                Dim owner = CType(args(0), PersistentObject)
                Query.Filters.Add(New OwnerFilter(owner))
            End If
        End Sub

        Public Overridable Sub Find(ParamArray args() As Object)
            If args IsNot Nothing AndAlso args.Length > 0 AndAlso TypeOf args(0) Is Query Then Query = CType(args(0), Query)
            If IsChildList Then Return
            Items = New List(Of T)
            For Each o In Store.Current.Rows(GetType(T))
                If Posting.JoinMatches(o, Query) Then Items.Add(CType(CObj(o), T))
            Next
            For i = Query.Sorts.Count - 1 To 0 Step -1
                Dim s = Query.Sorts(i)
                Dim keyed = Items.Select(Function(x) New KeyValuePair(Of Object, T)(CType(CObj(x), PersistentObject).GetField(s.Name), x))
                Dim ordered = If(s.Ascending, keyed.OrderBy(Function(kv) kv.Key, Store.ValueComparer), keyed.OrderByDescending(Function(kv) kv.Key, Store.ValueComparer))
                Items = ordered.Select(Function(kv) kv.Value).ToList()
            Next
            Loaded = True
        End Sub
        Public Sub Populate()
            Find()
        End Sub
        Private Sub EnsureLoaded()
            If Not Loaded AndAlso Not IsChildList Then Find()
        End Sub

        Public ReadOnly Property First As T
            Get
                EnsureLoaded()
                Return If(Items.Count > 0, Items(0), Nothing)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                EnsureLoaded()
                Return Items.Count
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Count = 0
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Object) As T
            Get
                EnsureLoaded()
                If TypeOf index Is String Then
                    Dim code = CStr(index)
                    Return Items.FirstOrDefault(Function(x) String.Equals(CStr(If(CType(CObj(x), PersistentObject).GetField(If(Store.CodeFieldOf(GetType(T)), "Code")), "")), code, StringComparison.OrdinalIgnoreCase))
                End If
                If TypeOf index Is Sage.Common.Data.DbKey Then
                    Dim k = CLng(CType(index, Sage.Common.Data.DbKey))
                    Return Items.FirstOrDefault(Function(x) CType(CObj(x), PersistentObject).Id = k)
                End If
                Return Items(CInt(index))
            End Get
        End Property
        Public Function AddNew() As T
            Dim o = Activator.CreateInstance(Of T)()
            Items.Add(o)
            Return o
        End Function
        Public Sub Add(item As T)
            Items.Add(item)
        End Sub
        Public Sub Remove(item As T)
            Items.Remove(item)
        End Sub
        Public Sub Clear()
            Items.Clear()
        End Sub
        ''' <summary>Stores every item of the list.</summary>
        Public Sub Update()
            For Each o In Items.ToList()
                CType(CObj(o), PersistentObject).Update()
            Next
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            EnsureLoaded()
            Return Items.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Matches rows that point at one object (a view built for it).</summary>
    Friend Class OwnerFilter
        Inherits Filter
        Private ReadOnly owner As PersistentObject
        Public Sub New(owner As PersistentObject)
            Me.owner = owner
        End Sub
        Friend Overrides Function Matches(o As PersistentObject) As Boolean
            For Each p In Store.Props(o.GetType())
                If p.PropertyType.IsAssignableFrom(owner.GetType()) AndAlso p.PropertyType IsNot GetType(Object) Then
                    Dim v = TryCast(p.GetValue(o, Nothing), PersistentObject)
                    If v IsNot Nothing AndAlso v.Id = owner.Id Then Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>Base of every factory: one shared instance, CreateNew and Fetch over the open company.</summary>
    Public Class FactoryBase(Of TF As New, T)
        Private Shared instance As TF
        Public Shared ReadOnly Property Factory As TF
            Get
                If instance Is Nothing Then instance = New TF()
                Return instance
            End Get
        End Property
        Public Overridable Function CreateNew(ParamArray args() As Object) As T
            Dim o = Activator.CreateInstance(Of T)()
            Dim po = TryCast(o, PersistentObject)
            If po IsNot Nothing AndAlso args IsNot Nothing AndAlso args.Length > 0 Then po.Bag("Owner") = args(0)
            Return o
        End Function
        ''' <summary>No argument: the single settings record (created once). A key: the record with that key. A text: the record with that code.</summary>
        Public Overridable Function Fetch(ParamArray args() As Object) As T
            If args Is Nothing OrElse args.Length = 0 Then
                Dim t = Store.Current.Rows(GetType(T))
                If t.Count > 0 Then Return CType(CObj(t(0)), T)
                Dim o = Activator.CreateInstance(Of T)()
                If TypeOf o Is PersistentObject Then Store.Current.Save(CType(CObj(o), PersistentObject))
                Return o
            End If
            Dim key = args(0)
            If TypeOf key Is String Then Return FetchWhere(If(Store.CodeFieldOf(GetType(T)), "Code"), key)
            If TypeOf key Is PersistentObject Then key = CType(key, PersistentObject).Id
            Dim id = Store.KeyOf(key)
            Return CType(CObj(Store.Current.Rows(GetType(T)).FirstOrDefault(Function(x) x.Id = id)), T)
        End Function
        ''' <summary>The first record whose column has the value.</summary>
        Public Function FetchWhere(column As String, value As Object) As T
            If Not GetType(PersistentObject).IsAssignableFrom(GetType(T)) AndAlso GetType(T).GetProperty("Query") IsNot Nothing Then ' a collection: its records with that value
                Dim c As Object = Activator.CreateInstance(Of T)()
                c.Query.Filters.Add(New Filter(column, Sage.Common.Data.FilterOperator.Equal, value))
                Return CType(c, T)
            End If
            Return CType(CObj(Store.Current.Rows(GetType(T)).FirstOrDefault(Function(x) Store.Compare(x.GetField(column), Sage.Common.Data.FilterOperator.Equal, value))), T)
        End Function
    End Class

    ''' <summary>The records of the open company, kept in memory and saved to its data file.</summary>
    Public Class Store
        Public Shared Current As New Store(Nothing)

        Public ReadOnly File As String
        ''' <summary>The company's name as its data file gives it.</summary>
        Public Property CompanyName As String = ""
        Private ReadOnly tables As New Dictionary(Of String, List(Of PersistentObject))
        Private nextId As Long = 1
        Private loadedStamp As Date
        Friend Counters As New Dictionary(Of String, Long)

        Public Sub New(file As String)
            Me.File = file
            If file IsNot Nothing AndAlso System.IO.File.Exists(file) Then Load()
        End Sub

        ''' <summary>Views computed from stored records (kind → rows), instead of stored themselves.</summary>
        Public Shared ReadOnly Derived As New Dictionary(Of Type, Func(Of List(Of PersistentObject)))

        ''' <summary>Records of a kind and of the kinds derived from it.</summary>
        Public Function Rows(t As Type) As List(Of PersistentObject)
            Dim derive As Func(Of List(Of PersistentObject)) = Nothing
            If Derived.Count = 0 Then Posting.RegisterViews()
            If Derived.TryGetValue(t, derive) Then Return derive()
            Refresh()
            Dim l As New List(Of PersistentObject)
            For Each kv In tables
                If kv.Value.Count > 0 AndAlso t.IsInstanceOfType(kv.Value(0)) Then l.AddRange(kv.Value)
            Next
            Return l
        End Function

        Public Function Table(t As Type) As List(Of PersistentObject)
            Refresh()
            Dim key = TableName(t)
            Dim l As List(Of PersistentObject) = Nothing
            If Not tables.TryGetValue(key, l) Then
                l = New List(Of PersistentObject)
                tables(key) = l
            End If
            Return l
        End Function

        ''' <summary>Records of one kind are kept under the name of the kind (a Persistent* base shares its kind's table).</summary>
        Friend Shared Function TableName(t As Type) As String
            Return t.Name
        End Function

        ''' <summary>
        ''' Each save rewrites the whole company data file through Flush, whereas the SDK writes the
        ''' one record to the company database.
        ''' </summary>
        Public Sub Save(o As PersistentObject)
            Dim l = Table(o.GetType())
            If o.Id = 0 Then
                o.Id = nextId
                nextId += 1
            End If
            If Not l.Contains(o) Then
                l.RemoveAll(Function(x) x.Id = o.Id)
                l.Add(o)
            End If
            Dim numField = CodeFieldOf(o.GetType())
            If numField IsNot Nothing AndAlso AutoNumbered(numField) AndAlso CStr(If(o.GetField(numField), "")).Trim() = "" Then
                o.SetField(numField, NextNumber(o.GetType().Name))
            End If
            ' Objects held by this one that were never stored get keys too, so lines and details survive a reload.
            For Each p In Props(o.GetType())
                Dim v = p.GetValue(o, Nothing)
                If TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                    For Each c In CType(v, IEnumerable)
                        If TypeOf c Is PersistentObject AndAlso CType(c, PersistentObject).Id = 0 Then
                            CType(c, PersistentObject).Id = nextId
                            nextId += 1
                        End If
                    Next
                End If
            Next
            Flush()
        End Sub

        Public Function NextNumber(kind As String) As String
            Dim n As Long = 0
            Counters.TryGetValue(kind, n)
            n += 1
            Counters(kind) = n
            Return n.ToString("0000000000")
        End Function

        Public Sub Remove(o As PersistentObject)
            Table(o.GetType()).Remove(o)
            Flush()
        End Sub

        ' ---- data file ----
        Private Sub Refresh()
            If File Is Nothing OrElse Not System.IO.File.Exists(File) Then Return
            If System.IO.File.GetLastWriteTimeUtc(File) > loadedStamp Then Load()
        End Sub

        Public Sub Flush()
            If File Is Nothing Then Return
            Dim doc As New XmlDocument
            Dim root = doc.CreateElement("Company")
            doc.AppendChild(root)
            root.SetAttribute("name", CompanyName)
            root.SetAttribute("nextId", nextId.ToString(CultureInfo.InvariantCulture))
            For Each c In Counters
                Dim e = doc.CreateElement("Counter")
                e.SetAttribute("kind", c.Key)
                e.SetAttribute("value", c.Value.ToString(CultureInfo.InvariantCulture))
                root.AppendChild(e)
            Next
            For Each t In tables.Values
                For Each o In t
                    root.AppendChild(WriteObject(doc, o, True))
                Next
            Next
            Directory.CreateDirectory(Path.GetDirectoryName(File))
            doc.Save(File)
            loadedStamp = System.IO.File.GetLastWriteTimeUtc(File)
        End Sub

        Private Function WriteObject(doc As XmlDocument, o As Object, top As Boolean) As XmlElement
            Dim e = doc.CreateElement("R")
            e.SetAttribute("t", o.GetType().FullName)
            Dim po = TryCast(o, PersistentObject)
            If po IsNot Nothing Then
                e.SetAttribute("id", po.Id.ToString(CultureInfo.InvariantCulture))
                For Each p In Props(o.GetType())
                    If Not p.CanWrite AndAlso Not IsListType(p.PropertyType) Then Continue For
                    AppendValue(doc, e, p.Name, p.GetValue(o, Nothing), top)
                Next
                For Each kv In po.Bag
                    AppendValue(doc, e, kv.Key, kv.Value, top)
                Next
            ElseIf TypeOf o Is DetailObject Then
                Dim d = CType(o, DetailObject)
                For Each kv In d.Bag
                    AppendValue(doc, e, kv.Key, kv.Value, top)
                Next
                For Each i In d.Items
                    AppendValue(doc, e, "", i, top)
                Next
            End If
            Return e
        End Function

        Private Sub AppendValue(doc As XmlDocument, parent As XmlElement, name As String, v As Object, top As Boolean)
            If v Is Nothing Then Return
            Dim f = doc.CreateElement("F")
            f.SetAttribute("n", name)
            If TypeOf v Is PersistentObject Then
                Dim po = CType(v, PersistentObject)
                If po.Id <> 0 AndAlso Table(po.GetType()).Contains(po) Then
                    f.SetAttribute("k", "ref")
                    f.SetAttribute("t", po.GetType().FullName)
                    f.SetAttribute("id", po.Id.ToString(CultureInfo.InvariantCulture))
                ElseIf top OrElse TypeOf po Is Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomOperation Then ' a BOM line's operation is held by value
                    f.SetAttribute("k", "obj")
                    f.AppendChild(WriteObject(doc, po, False))
                Else
                    Return
                End If
            ElseIf TypeOf v Is DetailObject Then
                If CType(v, DetailObject).Bag.Count = 0 AndAlso CType(v, DetailObject).Items.Count = 0 Then Return
                f.SetAttribute("k", "obj")
                f.AppendChild(WriteObject(doc, v, top))
            ElseIf TypeOf v Is Sage.Common.Data.DbKey Then
                f.SetAttribute("k", "key")
                f.InnerText = v.ToString()
            ElseIf TypeOf v Is [Enum] Then
                f.SetAttribute("k", "enum")
                f.SetAttribute("t", v.GetType().AssemblyQualifiedName)
                f.InnerText = Convert.ToInt64(v).ToString(CultureInfo.InvariantCulture)
            ElseIf TypeOf v Is String OrElse v.GetType().IsPrimitive OrElse TypeOf v Is Decimal OrElse TypeOf v Is Date Then
                f.SetAttribute("k", Type.GetTypeCode(v.GetType()).ToString())
                f.InnerText = If(TypeOf v Is Date, CDate(v).ToString("o", CultureInfo.InvariantCulture), Convert.ToString(v, CultureInfo.InvariantCulture))
            ElseIf TypeOf v Is IEnumerable AndAlso top Then
                ' a list read from the company (not held by the record) is not part of it
                Dim childFlag = v.GetType().GetProperty("IsChildList")
                If childFlag IsNot Nothing AndAlso Not CBool(childFlag.GetValue(v, Nothing)) Then Return
                f.SetAttribute("k", "list")
                For Each c In CType(v, IEnumerable)
                    If TypeOf c Is PersistentObject OrElse TypeOf c Is DetailObject Then f.AppendChild(WriteObject(doc, c, False))
                Next
                If Not f.HasChildNodes Then Return
            Else
                Return
            End If
            parent.AppendChild(f)
        End Sub

        Private Sub Load()
            Dim doc As New XmlDocument
            Try
                doc.Load(File)
            Catch ex As IOException
                Return
            End Try
            loadedStamp = System.IO.File.GetLastWriteTimeUtc(File)
            tables.Clear()
            Counters.Clear()
            Dim root = doc.DocumentElement
            CompanyName = root.GetAttribute("name")
            nextId = CLng(If(root.GetAttribute("nextId"), "1").PadLeft(1, "1"c))
            Dim byKey As New Dictionary(Of String, PersistentObject)
            Dim pending As New List(Of KeyValuePair(Of Object, XmlElement))
            For Each e As XmlElement In root.SelectNodes("Counter")
                Counters(e.GetAttribute("kind")) = CLng(e.GetAttribute("value"))
            Next
            For Each e As XmlElement In root.SelectNodes("R")
                Dim o = TryCast(MakeObject(e), PersistentObject)
                If o Is Nothing Then Continue For
                If o.Id = 0 Then
                    o.Id = nextId
                    nextId += 1
                End If
                If o.Id >= nextId Then nextId = o.Id + 1
                Dim l As List(Of PersistentObject) = Nothing
                If Not tables.TryGetValue(TableName(o.GetType()), l) Then
                    l = New List(Of PersistentObject)
                    tables(TableName(o.GetType())) = l
                End If
                l.Add(o)
                byKey(o.GetType().FullName & "#" & o.Id) = o
                pending.Add(New KeyValuePair(Of Object, XmlElement)(o, e))
            Next
            For Each kv In pending
                FillObject(kv.Key, kv.Value, byKey)
            Next
        End Sub

        Private Shared Function MakeObject(e As XmlElement) As Object
            Dim t = GetType(Store).Assembly.GetType(e.GetAttribute("t"))
            If t Is Nothing Then Return Nothing
            Dim o = Activator.CreateInstance(t)
            If TypeOf o Is PersistentObject AndAlso e.HasAttribute("id") Then CType(o, PersistentObject).Id = CLng(e.GetAttribute("id"))
            Return o
        End Function

        Private Sub FillObject(o As Object, e As XmlElement, byKey As Dictionary(Of String, PersistentObject))
            For Each f As XmlElement In e.SelectNodes("F")
                Dim v As Object = ReadValue(f, byKey)
                Dim n = f.GetAttribute("n")
                If TypeOf o Is PersistentObject Then
                    Dim p = Prop(o.GetType(), n)
                    If p IsNot Nothing AndAlso IsListType(p.PropertyType) AndAlso TypeOf v Is List(Of Object) AndAlso p.GetValue(o, Nothing) IsNot Nothing AndAlso p.GetValue(o, Nothing).GetType().GetMethod("Add") IsNot Nothing Then
                        Dim target = p.GetValue(o, Nothing)
                        For Each c In CType(v, IEnumerable)
                            target.GetType().GetMethod("Add").Invoke(target, {c})
                        Next
                    ElseIf p IsNot Nothing AndAlso TypeOf v Is DetailObject AndAlso TypeOf p.GetValue(o, Nothing) Is DetailObject Then ' details the object made itself: the read ones go into them
                        For Each kv In CType(v, DetailObject).Bag
                            MergeDetail(CType(p.GetValue(o, Nothing), DetailObject), kv.Key, kv.Value)
                        Next
                    Else
                        CType(o, PersistentObject).SetField(n, v)
                    End If
                ElseIf TypeOf o Is DetailObject Then
                    If n = "" Then CType(o, DetailObject).Items.Add(v) Else CType(o, DetailObject).Bag(n) = v
                End If
            Next
        End Sub

        Private Shared Sub MergeDetail(d As DetailObject, n As String, v As Object)
            Dim held As Object = Nothing
            d.Bag.TryGetValue(n, held)
            If TypeOf held Is DetailObject AndAlso TypeOf v Is DetailObject Then
                For Each kv In CType(v, DetailObject).Bag
                    MergeDetail(CType(held, DetailObject), kv.Key, kv.Value)
                Next
            ElseIf TypeOf v Is List(Of Object) AndAlso held IsNot Nothing AndAlso held.GetType().GetMethod("Add") IsNot Nothing Then
                For Each c In CType(v, IEnumerable)
                    held.GetType().GetMethod("Add").Invoke(held, {c})
                Next
            Else
                d.Bag(n) = v
            End If
        End Sub

        Private Function ReadValue(f As XmlElement, byKey As Dictionary(Of String, PersistentObject)) As Object
            Select Case f.GetAttribute("k")
                Case "ref"
                    Dim r As PersistentObject = Nothing
                    byKey.TryGetValue(f.GetAttribute("t") & "#" & f.GetAttribute("id"), r)
                    Return r
                Case "obj"
                    Dim c = CType(f.SelectSingleNode("R"), XmlElement)
                    Dim o = MakeObject(c)
                    If o IsNot Nothing Then FillObject(o, c, byKey)
                    Return o
                Case "list"
                    Dim l As New List(Of Object)
                    For Each c As XmlElement In f.SelectNodes("R")
                        Dim o = MakeObject(c)
                        If o Is Nothing Then Continue For
                        FillObject(o, c, byKey)
                        l.Add(o)
                    Next
                    Return l
                Case "key"
                    Return New Sage.Common.Data.DbKey(CLng(f.InnerText))
                Case "enum"
                    Dim t = Type.GetType(f.GetAttribute("t"))
                    If t Is Nothing Then Return CLng(f.InnerText)
                    Return [Enum].ToObject(t, CLng(f.InnerText))
                Case "DateTime"
                    Return Date.Parse(f.InnerText, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
                Case Else
                    Dim tc As TypeCode
                    If [Enum].TryParse(f.GetAttribute("k"), tc) Then Return Convert.ChangeType(f.InnerText, tc, CultureInfo.InvariantCulture)
                    Return f.InnerText
            End Select
        End Function

        ' ---- reflection helpers ----
        Private Shared ReadOnly propCache As New Dictionary(Of Type, List(Of PropertyInfo))
        Private Shared ReadOnly baseNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"Fields", "PrimaryKey", "IsNew", "Query", "Joins", "First", "Count", "IsEmpty", "IsChildList"}

        ''' <summary>The declared value properties of a kind (what the data file holds).</summary>
        Public Shared Function Props(t As Type) As List(Of PropertyInfo)
            SyncLock propCache
                Dim l As List(Of PropertyInfo) = Nothing
                If propCache.TryGetValue(t, l) Then Return l
                l = t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.GetIndexParameters().Length = 0 AndAlso Not baseNames.Contains(p.Name) AndAlso p.CanRead).ToList()
                propCache(t) = l
                Return l
            End SyncLock
        End Function

        Public Shared Function Prop(t As Type, name As String) As PropertyInfo
            Return Props(t).FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Shared Function IsListType(t As Type) As Boolean
            Return GetType(IEnumerable).IsAssignableFrom(t) AndAlso t IsNot GetType(String)
        End Function

        ''' <summary>Name of the column that identifies a record to a user (its code/reference/number), if the kind has one.</summary>
        Public Shared Function CodeFieldOf(t As Type) As String
            For Each n In {"Reference", "Code", "DocumentNo", "AccountNumber", "AssetNumber", "BatchReferenceNo", "ClaimNumber", "URN"}
                Dim p = Prop(t, n)
                If p IsNot Nothing AndAlso (p.PropertyType Is GetType(String)) Then Return n
            Next
            Return Nothing
        End Function

        ''' <summary>Document and batch numbers are given by the company when left empty.</summary>
        Public Shared Function AutoNumbered(field As String) As Boolean
            Return field = "DocumentNo" OrElse field = "BatchReferenceNo" OrElse field = "ClaimNumber" OrElse field = "URN"
        End Function

        ''' <summary>True when a column stem names the record's own key (PCProjectItem for PCProjectItemID, SLCustomerAccount on Customer).</summary>
        Public Shared Function IsOwnKey(t As Type, stem As String) As Boolean
            Dim n = t.Name
            If String.Equals(stem, n, StringComparison.OrdinalIgnoreCase) Then Return True
            If stem.Length >= 4 AndAlso n.EndsWith(stem, StringComparison.OrdinalIgnoreCase) AndAlso Prop(t, stem) Is Nothing Then Return True
            Dim own = OwnKeyName(t)
            Return own IsNot Nothing AndAlso String.Equals(own, stem, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared OwnKeys As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Customer", "SLCustomerAccount"}, {"Supplier", "PLSupplierAccount"}, {"StockItem", "Item"}, {"NominalCode", "NLNominalAccount"},
            {"Bank", "CBAccount"}, {"PersistentBank", "CBAccount"}, {"TaxCode", "SYSTaxRate"}, {"Warehouse", "Warehouse"}, {"CustomerContact", "SLCustomerContact"},
            {"SupplierContact", "PLSupplierContact"}, {"Operation", "OpOperation"}, {"LabourResourceGroup", "LabLabourResourceGroup"},
            {"MachineResourceGroup", "MachMachineResourceGroup"}, {"ToolResourceGroup", "ToolToolingResourceGroup"}, {"FinancialCurrency", "SYSCurrency"},
            {"SOPOrder", "SOPOrderReturn"}, {"SOPInvoiceCredit", "SOPInvoiceCredit"}, {"POPOrder", "POPOrderReturn"}}

        Friend Shared Function OwnKeyName(t As Type) As String
            Dim s As String = Nothing
            While t IsNot Nothing
                If OwnKeys.TryGetValue(t.Name, s) Then Return s
                t = t.BaseType
            End While
            Return Nothing
        End Function

        ''' <summary>Long value of a key given as DbKey, number, text or object.</summary>
        Public Shared Function KeyOf(v As Object) As Long
            If v Is Nothing Then Return 0
            If TypeOf v Is Sage.Common.Data.DbKey Then Return CType(v, Sage.Common.Data.DbKey).Value
            If TypeOf v Is PersistentObject Then Return CType(v, PersistentObject).Id
            Dim l As Long
            If Long.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), l) Then Return l
            Return 0
        End Function

        Public Shared Function ConvertTo(v As Object, t As Type) As Object
            If t Is GetType(Object) OrElse v Is Nothing Then
                If v Is Nothing AndAlso t.IsValueType Then Return Activator.CreateInstance(t)
                Return v
            End If
            If t.IsInstanceOfType(v) Then Return v
            If t Is GetType(Sage.Common.Data.DbKey) Then Return New Sage.Common.Data.DbKey(KeyOf(v))
            If t.IsEnum Then Return [Enum].ToObject(t, Convert.ToInt64(v))
            If t Is GetType(String) Then Return CStr(v)
            If t Is GetType(Decimal) Then Return CDec(v)
            If t Is GetType(Date) Then Return CDate(v)
            If t Is GetType(Boolean) Then Return CBool(v)
            If TypeOf v Is IConvertible AndAlso GetType(IConvertible).IsAssignableFrom(t) Then Return Convert.ChangeType(v, t, CultureInfo.InvariantCulture)
            Return v
        End Function

        Friend Shared ReadOnly ValueComparer As IComparer(Of Object) = Comparer(Of Object).Create(Function(a, b) CompareValues(a, b))

        Friend Shared Function CompareValues(a As Object, b As Object) As Integer
            If TypeOf a Is PersistentObject OrElse TypeOf a Is Sage.Common.Data.DbKey Then a = KeyOf(a)
            If TypeOf b Is PersistentObject OrElse TypeOf b Is Sage.Common.Data.DbKey Then b = KeyOf(b)
            If TypeOf a Is [Enum] Then a = Convert.ToInt64(a)
            If TypeOf b Is [Enum] Then b = Convert.ToInt64(b)
            If a Is Nothing AndAlso b Is Nothing Then Return 0
            If a Is Nothing Then a = If(TypeOf b Is String, "", CObj(0))
            If b Is Nothing Then b = If(TypeOf a Is String, "", CObj(0))
            If IsNumber(a) AndAlso IsNumber(b) Then Return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b))
            If TypeOf a Is Date AndAlso TypeOf b Is Date Then Return CDate(a).CompareTo(CDate(b))
            If TypeOf a Is Boolean OrElse TypeOf b Is Boolean Then
                Try
                    Return CBool(a).CompareTo(CBool(b))
                Catch ex As InvalidCastException
                End Try
            End If
            If TypeOf a Is Date OrElse TypeOf b Is Date Then
                Dim da, db As Date
                If Date.TryParse(CStr(a), da) AndAlso Date.TryParse(CStr(b), db) Then Return da.CompareTo(db)
            End If
            Return String.Compare(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function IsNumber(v As Object) As Boolean
            If v Is Nothing OrElse TypeOf v Is Boolean OrElse TypeOf v Is Date Then Return False
            If v.GetType().IsPrimitive OrElse TypeOf v Is Decimal Then Return True
            Dim d As Decimal
            Return TypeOf v Is String AndAlso Decimal.TryParse(CStr(v), NumberStyles.Any, CultureInfo.InvariantCulture, d) AndAlso CStr(v).Trim() <> ""
        End Function

        ''' <summary>Evaluates one filter condition; Like/SimilarTo take SQL wildcards (% _) or VB ones (* ?).</summary>
        Public Shared Function Compare(a As Object, op As Sage.Common.Data.FilterOperator, b As Object) As Boolean
            Select Case op
                Case Sage.Common.Data.FilterOperator.Like, Sage.Common.Data.FilterOperator.SimilarTo
                    Dim pattern = CStr(If(b, "")).Replace("[", "[[]").Replace("%", "*").Replace("_", "?")
                    If op = Sage.Common.Data.FilterOperator.SimilarTo AndAlso Not pattern.Contains("*") Then pattern = "*" & pattern & "*"
                    Return Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(CStr(If(a, "")).ToUpperInvariant(), pattern.ToUpperInvariant(), CompareMethod.Text)
                Case Sage.Common.Data.FilterOperator.NotEqual
                    Return CompareValues(a, b) <> 0
                Case Sage.Common.Data.FilterOperator.GreaterThan
                    Return CompareValues(a, b) > 0
                Case Sage.Common.Data.FilterOperator.GreaterThanOrEqual
                    Return CompareValues(a, b) >= 0
                Case Sage.Common.Data.FilterOperator.LessThan
                    Return CompareValues(a, b) < 0
                Case Sage.Common.Data.FilterOperator.LessThanOrEqualTo
                    Return CompareValues(a, b) <= 0
                Case Else
                    Return CompareValues(a, b) = 0
            End Select
        End Function
    End Class

End Namespace
