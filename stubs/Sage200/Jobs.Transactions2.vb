' Stand-in for the Sage 200 SDK: what the copy/edit of existing sales and purchase documents and the returns read and write.
Option Strict Off
Imports Sage.ObjectStore

Namespace Sage.ObjectStore
    Partial Public Module Posting
        ''' <summary>A part of the line's nominal specification, else the value set under the column's own name.</summary>
        Friend Function SpecPart(line As PersistentObject, part As String, column As String) As Object
            Dim spec = line.GetField("NominalSpecification")
            If spec IsNot Nothing Then Return If(Member(spec, part), "")
            Dim v As Object = Nothing
            Return If(line.Bag.TryGetValue(column, v), v, "")
        End Function
    End Module
End Namespace

Namespace Sage.Accounting.SOP
    ''' <summary>Header values of a sales order, quote or pro forma the edit extract reads.</summary>
    Partial Public Class SOPOrderReturn
        Public Property PaymentValue As Object
        Public Property PaymentReference As String = ""
        Public Property PaymentNominalAccountRef As String = ""
        Public Property ArePricesTaxInclusive As Object = False
        Public Property DocumentDiscountValue As Object
        Public Property DocumentDiscountPercent As Object
    End Class
End Namespace

Namespace Sage.Accounting.SOP
    Partial Public Class SOPOrderReturnLine
        ''' <summary>The nominal account, cost centre and department of the line's specification (or as set).</summary>
        Public Property NominalAccountRef As Object
            Get
                Return Posting.SpecPart(Me, "Reference", "NominalAccountRef")
            End Get
            Set(v As Object)
                Bag("NominalAccountRef") = v
            End Set
        End Property
        Public Property NominalCostCentre As Object
            Get
                Return Posting.SpecPart(Me, "CostCentre", "NominalCostCentre")
            End Get
            Set(v As Object)
                Bag("NominalCostCentre") = v
            End Set
        End Property
        Public Property NominalDepartment As Object
            Get
                Return Posting.SpecPart(Me, "Department", "NominalDepartment")
            End Get
            Set(v As Object)
                Bag("NominalDepartment") = v
            End Set
        End Property

        ''' <summary>A line knows its type by its kind (standard, free text, charge, comment); it may be amended until its document is completed.</summary>
        Public Sub New()
            IsLineAmendable = True
            LineType = If(TypeOf Me Is SOPFreeTextLine, OrderProcessing.LineTypeEnum.EnumLineTypeFreeText, If(TypeOf Me Is SOPAdditionalChargeLine, OrderProcessing.LineTypeEnum.EnumLineTypeCharge,
                       If(TypeOf Me Is SOPCommentLine, OrderProcessing.LineTypeEnum.EnumLineTypeComment, OrderProcessing.LineTypeEnum.EnumLineTypeStandard)))
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting
    Partial Public Class PersistentPOPOrderReturnLine
        ''' <summary>The nominal account, cost centre and department of the line's specification (or as set).</summary>
        Public Property NominalAccountRef As Object
            Get
                Return Posting.SpecPart(Me, "Reference", "NominalAccountRef")
            End Get
            Set(v As Object)
                Bag("NominalAccountRef") = v
            End Set
        End Property
        Public Property NominalCostCentre As Object
            Get
                Return Posting.SpecPart(Me, "CostCentre", "NominalCostCentre")
            End Get
            Set(v As Object)
                Bag("NominalCostCentre") = v
            End Set
        End Property
        Public Property NominalDepartment As Object
            Get
                Return Posting.SpecPart(Me, "Department", "NominalDepartment")
            End Get
            Set(v As Object)
                Bag("NominalDepartment") = v
            End Set
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.POP
    Partial Public Class POPOrderReturnLine
        ''' <summary>A line's type by its kind (standard, free text, charge, comment).</summary>
        Public ReadOnly Property LineType As OrderProcessing.LineTypeEnum
            Get
                Return If(TypeOf Me Is POPFreeTextLine, OrderProcessing.LineTypeEnum.EnumLineTypeFreeText, If(TypeOf Me Is POPAdditionalChargeLine, OrderProcessing.LineTypeEnum.EnumLineTypeCharge,
                       If(TypeOf Me Is POPCommentLine, OrderProcessing.LineTypeEnum.EnumLineTypeComment, OrderProcessing.LineTypeEnum.EnumLineTypeStandard)))
            End Get
        End Property
    End Class
End Namespace

Namespace Sage.Accounting.POP
    ''' <summary>A purchase order as the manage-orders list shows it.</summary>
    Partial Public Class POPOrderItem
        Public Property DocumentType As Object
        Public Property DocumentStatus As Object
        Public Property DocumentNo As Object
        Public Property DocumentDate As Object
        Public Property AccountReference As String = ""
        Public Property AccountName As String = ""
        Public Property TraderRefNo As String = ""
        Public Property DocumentValue As Object
    End Class

    ''' <summary>The purchase orders of the criteria (supplier, dates, numbers) as Items.</summary>
    Partial Public Class POPManageOrdersCoordinator
        Public Sub Populate()
            Items = Posting.Populate(Me, GetType(POPOrder), GetType(POPOrderItem)).Where(Function(i) CBool(If(ShowCompleted, True)) OrElse CInt(If(Posting.Member(i, "DocumentStatus"), 0)) <> 2).ToList()
            For Each i As POPOrderItem In Items
                Dim s = Posting.Member(Store.Current.Rows(GetType(POPOrder)).First(Function(o) o.Id = i.Id), "Supplier")
                i.AccountReference = CStr(Posting.Member(s, "Reference"))
                i.AccountName = CStr(Posting.Member(s, "Name"))
                i.TraderRefNo = CStr(If(Posting.Member(i, "SupplierDocumentNo"), ""))
            Next
        End Sub
    End Class
End Namespace
