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

Namespace Sage.ObjectStore
    Partial Public Module Posting
        ''' <summary>Units of the document's currency that one unit of base currency buys: its currency coordinator's defined rate, 1 when none is set.</summary>
        Public Function DocumentRate(instr As Object) As Decimal
            Dim r = Num(Member(Member(instr, "CurrencyCoordinator"), "DefinedCurrencyFromRate"))
            Return If(r <= 0, 1D, r)
        End Function

        ''' <summary>Journal lines (spec, value, narrative) turned from the document's currency into base currency.</summary>
        Public Function ToBase(lines As List(Of Object()), rate As Decimal) As List(Of Object())
            For Each l In lines
                l(1) = Math.Round(CDec(l(1)) / rate, 2)
            Next
            Return lines
        End Function
    End Module
End Namespace
