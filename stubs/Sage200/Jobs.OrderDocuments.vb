' Stand-in for the Sage 200 SDK: what copying, editing and extracting sales and purchase documents and products to a transaction sheet read and write.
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

        ''' <summary>Whether a record matches a query whose filters may name columns of joined tables (Join(table, joinedTable, column, joinedColumn)): some combination of its joined rows must match.</summary>
        Friend Function JoinMatches(o As PersistentObject, q As Query) As Boolean
            If q.Joins.Count = 0 Then Return q.Filters.Matches(o)
            Dim names As New List(Of String)
            FilterNames(q.Filters, names)
            Return JoinMatches(o, q, 0, New List(Of PersistentObject), names)
        End Function

        Private Function JoinMatches(o As PersistentObject, q As Query, k As Integer, joined As List(Of PersistentObject), names As List(Of String)) As Boolean
            If k = q.Joins.Count Then
                Dim v As New PersistentObject With {.Id = o.Id}
                For Each n In names
                    v.Bag(n) = If(o.GetField(n), joined.Select(Function(j) j.GetField(n)).FirstOrDefault(Function(x) x IsNot Nothing))
                Next
                Return q.Filters.Matches(v)
            End If
            Dim a = q.Joins(k).Args
            Dim t = GetType(Posting).Assembly.GetTypes().FirstOrDefault(Function(x) x.Name = CStr(a(1)) AndAlso GetType(PersistentObject).IsAssignableFrom(x))
            If t Is Nothing Then Return JoinMatches(o, q, k + 1, joined, names)
            Dim key = If(o.GetField(CStr(a(2))), o.Id)
            For Each j In Store.Current.Rows(t).Where(Function(r) Store.Compare(r.GetField(CStr(a(3))), Sage.Common.Data.FilterOperator.Equal, key))
                joined.Add(j)
                Dim ok = JoinMatches(o, q, k + 1, joined, names)
                joined.RemoveAt(joined.Count - 1)
                If ok Then Return True
            Next
            Return False
        End Function

        ''' <summary>A line posted on its own joins its document's lines; a stored document is saved with it, so the line gets its key.</summary>
        Friend Sub PostLine(line As PersistentObject, doc As Object)
            Dim d = TryCast(doc, PersistentObject)
            If d Is Nothing Then Return
            Dim lines = Member(d, "Lines")
            If Not CType(lines, IEnumerable).Cast(Of Object).Contains(line) Then lines.Add(line)
            If Not d.IsNew Then Store.Current.Save(d)
        End Sub

        ''' <summary>The lines of the stored documents of a kind.</summary>
        Friend Function DocumentLines(docType As Type) As IEnumerable(Of PersistentObject)
            Return Store.Current.Rows(docType).SelectMany(Function(d) CType(Member(d, "Lines"), IEnumerable).Cast(Of PersistentObject))
        End Function

        ''' <summary>A line deleted on its own leaves its document's lines, and the document is saved without it.</summary>
        Friend Sub DeleteLine(line As PersistentObject, docType As Type)
            For Each d In Store.Current.Rows(docType)
                Dim lines = Member(d, "Lines")
                If CType(lines, IEnumerable).Cast(Of Object).Contains(line) Then
                    lines.Remove(line)
                    Store.Current.Save(d)
                End If
            Next
        End Sub

        ''' <summary>The first of the named criteria a coordinator was given.</summary>
        Friend Function FirstField(coord As PersistentObject, ParamArray names() As String) As Object
            Return names.Select(Function(n) coord.GetField(n)).FirstOrDefault(Function(v) v IsNot Nothing)
        End Function

        Private Sub FilterNames(f As Filter, names As List(Of String))
            If TypeOf f Is Filters Then
                For Each x In CType(f, Filters)
                    FilterNames(x, names)
                Next
            ElseIf f.Name IsNot Nothing Then
                names.Add(f.Name)
            End If
        End Sub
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
        ''' <summary>A line knows its type by its kind (standard, free text, charge, comment); it may be amended until its document is completed.</summary>
        Public Sub New()
            IsLineAmendable = True
            IsLineDeletable = True
            LineType = If(TypeOf Me Is SOPFreeTextLine, OrderProcessing.LineTypeEnum.EnumLineTypeFreeText, If(TypeOf Me Is SOPAdditionalChargeLine, OrderProcessing.LineTypeEnum.EnumLineTypeCharge,
                       If(TypeOf Me Is SOPCommentLine, OrderProcessing.LineTypeEnum.EnumLineTypeComment, OrderProcessing.LineTypeEnum.EnumLineTypeStandard)))
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting
    ''' <summary>A sales or purchase order line: its nominal account, cost centre and department come from its specification (or as set).</summary>
    Public MustInherit Class NominalSpecLine
        Inherits Sage.ObjectStore.PersistentObject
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

Namespace Sage.Accounting.SOP
    ''' <summary>The lines of the stored sales documents that match the query (a document's own list keeps its lines).</summary>
    Partial Public Class SOPOrderReturnLines
        Public Overrides Sub Find(ParamArray args() As Object)
            If IsChildList Then Return
            Items = Posting.DocumentLines(GetType(SOPDocument)).Where(Function(l) Query.Filters.Matches(l)).Cast(Of SOPOrderReturnLine).ToList()
            Loaded = True
        End Sub
    End Class
    Partial Public Class SOPOrderReturnLine
        Public Overrides Sub Delete(ParamArray args() As Object)
            Posting.DeleteLine(Me, GetType(SOPDocument))
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.POP
    ''' <summary>The lines of the stored purchase orders that match the query (an order's own list keeps its lines).</summary>
    Partial Public Class POPOrderReturnLines
        Public Overrides Sub Find(ParamArray args() As Object)
            If IsChildList Then Return
            Items = Posting.DocumentLines(GetType(POPOrderReturn)).Where(Function(l) Query.Filters.Matches(l)).Cast(Of POPOrderReturnLine).ToList()
            Loaded = True
        End Sub
    End Class
    Partial Public Class POPOrderReturnLine
        Public Overrides Sub Delete(ParamArray args() As Object)
            Posting.DeleteLine(Me, GetType(POPOrderReturn))
        End Sub
    End Class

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

Namespace Sage.Accounting.PriceBook
    ''' <summary>The price of the item for the customer: its price in the customer's price band, else in the standard band.</summary>
    Partial Public Class BestPricePicker
        Public Function Evaluate() As PriceProfile
            Dim item = Store.KeyOf(StockItem)
            Dim band = Store.KeyOf(Posting.Member(Customer, "PriceBand"))
            Dim prices = Store.Current.Rows(GetType(StockItemPrice)).Where(Function(p) Store.KeyOf(p.GetField("ItemDbKey")) = item).ToList()
            Dim standard = Store.Current.Rows(GetType(PriceBand)).FirstOrDefault(Function(b) String.Equals(CStr(b.GetField("Name")), "Standard", StringComparison.OrdinalIgnoreCase))
            Dim price = If(prices.FirstOrDefault(Function(p) band <> 0 AndAlso Store.KeyOf(p.GetField("PriceBandDbKey")) = band),
                           prices.FirstOrDefault(Function(p) standard IsNot Nothing AndAlso Store.KeyOf(p.GetField("PriceBandDbKey")) = standard.Id))
            Return New PriceProfile With {.Price = If(price Is Nothing, 0D, Posting.Num(price.GetField("Price")))}
        End Function
    End Class
End Namespace

