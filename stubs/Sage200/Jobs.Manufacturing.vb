' Stand-in for the Sage 200 Manufacturing SDK: members the manufacturing templates call (BOM look-ups by reference).
Option Strict Off

Namespace Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories
    Partial Public Class BomRecordCollectionFactory
        ''' <summary>A reference: the BOM records (all versions) of that stock code; else as the base.</summary>
        Public Overrides Function Fetch(ParamArray args() As Object) As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecordCollection
            If args Is Nothing OrElse args.Length = 0 OrElse Not TypeOf args(0) Is String Then Return MyBase.Fetch(args)
            Dim boms As New Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecordCollection
            boms.Query.Filters.Add(New Sage.ObjectStore.Filter("Reference", args(0)))
            boms.Find()
            Return boms
        End Function
    End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Operations.Factories
    Partial Public Class OperationFactory
        ''' <summary>A text: the operation of the register with that reference; else as the base.</summary>
        Public Overrides Function Fetch(ParamArray args() As Object) As Sage.Manufacturing.BusinessObjects.Operations.Operation
            If args Is Nothing OrElse args.Length = 0 OrElse Not TypeOf args(0) Is String Then Return MyBase.Fetch(args)
            Return FetchWhere("Reference", args(0))
        End Function
    End Class
End Namespace
