' Stand-in for the Sage 200 SDK: what the further transaction jobs (stock transfers, project issues, traceable items) read besides postings.
Option Strict Off
Imports Sage.ObjectStore

Namespace Sage.Accounting.Stock
    Partial Public Class Warehouses
        ''' <summary>A warehouse by its name (the code a user knows it by), or by key or position.</summary>
        Default Public Shadows ReadOnly Property Item(index As Object) As Warehouse
            Get
                If TypeOf index Is String Then Return Me.FirstOrDefault(Function(w) String.Equals(w.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return MyBase.Item(index)
            End Get
        End Property
    End Class
End Namespace
