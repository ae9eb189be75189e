' Stand-in for the Sage 200 Manufacturing SDK: BOM versions (fetch by reference and version, the version coordinator's workflow).
Option Strict Off

Namespace Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories
    Partial Public Class BomRecordFactory
        ''' <summary>A reference (and version): that version of the bill; without a version its active one, else its most recent; else as the base.</summary>
        Public Overrides Function Fetch(ParamArray args() As Object) As BomRecord
            If args Is Nothing OrElse args.Length = 0 OrElse Not TypeOf args(0) Is String Then Return MyBase.Fetch(args)
            Dim boms = BomVersionCoordinator.Versions(args(0))
            If args.Length > 1 AndAlso CStr(If(args(1), "")) <> "" Then Return boms.FirstOrDefault(Function(b) Sage.ObjectStore.Store.Compare(b.BomVersion, Sage.Common.Data.FilterOperator.Equal, args(1)))
            Return If(boms.FirstOrDefault(Function(b) Equals(b.BomVersionStatus, BomVersionStatus.Active)), boms.LastOrDefault())
        End Function

        ''' <summary>A new bill of a reference: the version after its most recent, status None (not yet active).</summary>
        Public Overrides Function CreateNew(ParamArray args() As Object) As BomRecord
            Dim bom = MyBase.CreateNew(args)
            bom.BomVersionStatus = BomVersionStatus.None
            If args IsNot Nothing AndAlso args.Length > 0 AndAlso TypeOf args(0) Is String Then
                bom.Reference = args(0)
                Dim stored = BomVersionCoordinator.Versions(args(0))
                bom.BomVersion = If(stored.Count = 0, "1", CStr(stored.Max(Function(b) CInt(Val(CStr(If(b.BomVersion, "0"))))) + 1))
            End If
            Return bom
        End Function
    End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.BillOfMaterials
    ''' <summary>The versions of one bill (records sharing its reference): numbering, new versions, activation, retirement.</summary>
    Public Class BomVersionCoordinator
        Private ReadOnly bom As BomRecord
        Public Property MakeActiveBomsObsoleteOnActivate As Boolean
        Public Sub New(ByVal bom As BomRecord)
            Me.bom = bom
        End Sub

        ''' <summary>The stored bills of a reference, lowest version first.</summary>
        Public Shared Function Versions(ByVal reference As Object) As List(Of BomRecord)
            Return Sage.ObjectStore.Store.Current.Rows(GetType(BomRecord)).Cast(Of BomRecord)().Where(Function(b) String.Equals(CStr(If(b.Reference, "")), CStr(If(reference, "")), StringComparison.OrdinalIgnoreCase)).OrderBy(Function(b) Val(CStr(If(b.BomVersion, "0")))).ToList()
        End Function

        Public ReadOnly Property MostRecentBomVersionNumber As Integer
            Get
                Dim stored = Versions(bom.Reference).Where(Function(b) b IsNot bom).Select(Function(b) CInt(Val(CStr(If(b.BomVersion, "0"))))).ToList()
                Return If(stored.Count = 0, CInt(Val(CStr(If(bom.BomVersion, "0")))), stored.Max())
            End Get
        End Property

        ''' <summary>A new empty version after the most recent one, stored.</summary>
        Public Function CreateNewVersion() As BomRecord
            Dim v = Factories.BomRecordFactory.Factory.CreateNew(CStr(bom.Reference))
            v.Description = bom.Description
            v.Update()
            Return v
        End Function

        Public Sub Activate()
            If MakeActiveBomsObsoleteOnActivate Then
                For Each other In Versions(bom.Reference).Where(Function(b) b IsNot bom AndAlso Equals(b.BomVersionStatus, BomVersionStatus.Active))
                    other.VersionCoordinator.MakeObsolete()
                Next
            End If
            SetStatus(BomVersionStatus.Active)
        End Sub

        Public Sub Retire()
            SetStatus(BomVersionStatus.Retired)
        End Sub

        Public Sub MakeObsolete()
            SetStatus(BomVersionStatus.Obsolete)
        End Sub

        Public Sub CheckIn()
            bom.IsCheckedOut = False
        End Sub

        Private Sub SetStatus(ByVal status As BomVersionStatus)
            bom.BomVersionStatus = status
            If Not bom.IsNew Then bom.Update()
        End Sub
    End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.BillOfMaterials
    Partial Public Class BomRecord
        ''' <summary>The component and operation lines of the bill's default build package.</summary>
        Friend ReadOnly Property Lines As List(Of Sage.ObjectStore.PersistentObject)
            Get
                Dim pkg = BuildPackageSelector.DefaultBuildPackage
                Return CType(pkg.BomComponentLineCollection, IEnumerable).Cast(Of Sage.ObjectStore.PersistentObject)().Concat(CType(pkg.BomOperationLineCollection, IEnumerable).Cast(Of Sage.ObjectStore.PersistentObject)()).ToList()
            End Get
        End Property

        ''' <summary>The stored bill that holds a line.</summary>
        Friend Shared Function Holding(ByVal line As Sage.ObjectStore.PersistentObject) As BomRecord
            Return Sage.ObjectStore.Store.Current.Rows(GetType(BomRecord)).Cast(Of BomRecord)().FirstOrDefault(Function(b) b.Lines.Contains(line))
        End Function

        ''' <summary>Saving a bill saves its lines: a new line gets its line ID.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            For Each l In Lines
                Sage.ObjectStore.Store.Current.GiveKey(l)
            Next
            MyBase.Update(args)
        End Sub
    End Class

    ''' <summary>A component or operation line of a bill: saved and deleted through the bill that holds it.</summary>
    Public MustInherit Class BomLine
        Inherits Sage.ObjectStore.PersistentObject
        Public Overrides Sub Update(ParamArray args() As Object)
            Dim bom = BomRecord.Holding(Me)
            If bom Is Nothing Then MyBase.Update(args) Else bom.Update()
        End Sub
        Public Overrides Sub Delete(ParamArray args() As Object)
            Dim bom = BomRecord.Holding(Me)
            Dim component = TypeOf Me Is BomComponentLine
            If bom Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("The BOM " & If(component, "component", "operation") & " line is not on a bill.")
            Dim pkg = bom.BuildPackageSelector.DefaultBuildPackage
            If component Then pkg.BomComponentLineCollection.Remove(Me) Else pkg.BomOperationLineCollection.Remove(Me)
            bom.Update()
        End Sub
    End Class

    ''' <summary>A bill's copy of an operation of the register (its values can differ per bill).</summary>
    Partial Public Class BomOperation
        Public Function PopulateFromOperationsRegister(ByVal operation As Object) As Object
            For Each p In GetType(Sage.Manufacturing.BusinessObjects.Operations.Operation).GetProperties()
                If Not p.CanWrite OrElse p.GetIndexParameters().Length > 0 Then Continue For
                Dim v = p.GetValue(operation, Nothing)
                If Not TypeOf v Is Sage.ObjectStore.PersistentObject AndAlso Not TypeOf v Is Sage.ObjectStore.DetailObject Then p.SetValue(Me, v, Nothing)
            Next
            Return Me
        End Function
    End Class
End Namespace

Namespace Sage.ObjectStore
    Partial Public Class Store
        ''' <summary>Gives a record held inside another (a bill's line) its own key.</summary>
        Friend Sub GiveKey(ByVal o As PersistentObject)
            If o.Id = 0 Then
                o.Id = nextId
                nextId += 1
            End If
        End Sub
    End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Operations
    Partial Public Class Operation
        ''' <summary>An operation lists its resources (the stored resources of this operation).</summary>
        Public Sub New()
            OperationResources = New OperationResourceCollection(Me)
        End Sub
    End Class

    Partial Public Class OperationResourceCollection
        Public Sub New()
        End Sub
        ''' <summary>The resources of one operation.</summary>
        Public Sub New(ByVal operation As Operation)
            MyBase.New({operation})
        End Sub
    End Class

    Partial Public Class OperationResource
        ''' <summary>Saving or deleting a resource renews its operation's list of resources.</summary>
        Public Overrides Sub Update(ParamArray args() As Object)
            MyBase.Update(args)
            If Operation IsNot Nothing Then Operation.OperationResources = New OperationResourceCollection(Operation)
        End Sub
        Public Overrides Sub Delete(ParamArray args() As Object)
            MyBase.Delete(args)
            If Operation IsNot Nothing Then Operation.OperationResources = New OperationResourceCollection(Operation)
        End Sub
    End Class
End Namespace
