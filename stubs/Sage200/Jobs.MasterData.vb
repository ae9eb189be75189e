' Stand-in for the Sage 200 SDK: master-data records (nominal accounts, …) found and kept unique by their full key.
Option Strict Off

Namespace Sage.Accounting.NominalLedger
    Partial Public Class NominalCodeFactory
        ''' <summary>A nominal specification: the account with that reference, cost centre and department.</summary>
        Public Overrides Function Fetch(ParamArray args() As Object) As NominalCode
            If args IsNot Nothing AndAlso args.Length = 1 AndAlso TypeOf args(0) Is Sage.Accounting.Common.NominalSpecification Then
                Dim s = CType(args(0), Sage.Accounting.Common.NominalSpecification)
                Return Sage.ObjectStore.Store.Current.Rows(GetType(NominalCode)).Cast(Of NominalCode)().FirstOrDefault(Function(n) SameAccount(n, s.Reference, s.CostCentre, s.Department))
            End If
            Return MyBase.Fetch(args)
        End Function

        Friend Shared Function SameAccount(n As NominalCode, reference As Object, costCentre As Object, department As Object) As Boolean
            Return String.Equals(n.Reference, Sage.ObjectStore.Posting.CodeText(reference), StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(Sage.ObjectStore.Posting.CodeText(n.CostCentre), Sage.ObjectStore.Posting.CodeText(costCentre), StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(Sage.ObjectStore.Posting.CodeText(n.Department), Sage.ObjectStore.Posting.CodeText(department), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Partial Public Class NominalCode
        Private costCentreText As String = "", departmentText As String = ""
        ''' <summary>The cost centre column holds its code (as the seed and the extract read it); a cost centre given is kept as its code.</summary>
        Public Property CostCentre As Object
            Get
                Return costCentreText
            End Get
            Set(v As Object)
                costCentreText = Sage.ObjectStore.Posting.CodeText(v)
            End Set
        End Property
        ''' <summary>The department column holds its code; a department given is kept as its code.</summary>
        Public Property Department As Object
            Get
                Return departmentText
            End Get
            Set(v As Object)
                departmentText = Sage.ObjectStore.Posting.CodeText(v)
            End Set
        End Property
        Public ReadOnly Property CostCentreCode As String
            Get
                Return costCentreText
            End Get
        End Property
        Public ReadOnly Property DepartmentCode As String
            Get
                Return departmentText
            End Get
        End Property

        ''' <summary>An account is unique by reference, cost centre and department together.</summary>
        Public Overrides Sub Validate()
            If Reference.Trim() = "" Then Throw New Sage.Accounting.Exceptions.SageAccountingException("NominalCode: Reference is required.")
            For Each o As NominalCode In Sage.ObjectStore.Store.Current.Table(GetType(NominalCode))
                If o IsNot Me AndAlso o.Id <> Id AndAlso NominalCodeFactory.SameAccount(o, Reference, CostCentre, Department) Then
                    Throw New Sage.Accounting.Exceptions.SageAccountingException("NominalCode: Reference '" & Reference & "' already exists.")
                End If
            Next
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.SOP
    Partial Public Class SOPLedger
        ''' <summary>The ledger's settings are the company's SOP settings record.</summary>
        Public Sub New()
            Setting = If(Sage.ObjectStore.Store.Current.Rows(GetType(SOPSetting)).FirstOrDefault(), New SOPSetting)
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.SystemManager
    Partial Public Class CostCentre
        ''' <summary>The code column as FetchWithCostCentreCode names it.</summary>
        Public ReadOnly Property CostCentreCode As String
            Get
                Return Code
            End Get
        End Property
    End Class
    Partial Public Class Department
        ''' <summary>The code column as FetchWithDepartmentCode names it.</summary>
        Public ReadOnly Property DepartmentCode As String
            Get
                Return Code
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.NominalLedger
    Partial Public Class NominalCategory
        ''' <summary>The code column as FetchWithNominalCategoryCode names it.</summary>
        Public ReadOnly Property NominalCategoryCode As String
            Get
                Return Code
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.SalesLedger
    Partial Public Class Customer
        ''' <summary>A customer keeps the layouts of its documents.</summary>
        Public Sub New()
            DocumentTypes = New Sage.Accounting.TradeLedger.TraderDocumentTypes
            Contacts = New Sage.ObjectStore.OwnedRecords(Of CustomerContact)(Me, "SLCustomerAccountDbKey")
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.TradeLedger
    Partial Public Class Trader
        ''' <summary>A supplier keeps the layouts of its documents.</summary>
        Public Sub New()
            DocumentTypes = New TraderDocumentTypes
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.PriceBook
    Partial Public Class PriceBand
        ''' <summary>A band is a standard one (1) unless made a promotion (PriceBandTypeEnum.Promotion, 0).</summary>
        Public Sub New()
            PriceBandType = 1
        End Sub
    End Class
End Namespace
