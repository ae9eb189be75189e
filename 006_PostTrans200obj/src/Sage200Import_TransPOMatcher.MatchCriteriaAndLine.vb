' Holds the matching settings and the in-memory list of outstanding purchase order lines that the
' matcher fills. The two setter functions turn short text codes into the match-by and tolerance
' enums, together with a display label for each. Each order line that is read is stored as an
' outStandingPOTransLine in lineList under a string key.
Imports vb = Microsoft.VisualBasic

Partial Public Class Sage200Import_TransPOMatcher

    Partial Public Class outStandingPOTransClass

        Enum matchByValueEnum
            URN
            ref
            ref2
            userDef
        End Enum
        Enum matchToleranceEnum
            Exact
            ExactAndLess

        End Enum
        ''' <summary>
        ''' The 1900-01-01 default marks a list that has never been loaded; Clear stamps it with the
        ''' current time.
        ''' </summary>
        Public dateLastRead As Date = vb.DateSerial(1900, 1, 1)
        Public matchByValue As matchByValueEnum
        Public matchTolerance As matchToleranceEnum
        Public matchByTHUserDefName As String = ""
        Public matchByValueStr As String = ""
        Public matchByToleranceStr As String = ""
        ''' <summary>
        ''' Zero means no supplier restriction; any other value is added as a Supplier filter on the
        ''' order query.
        ''' </summary>
        Public filterSupplierID As Int64 = 0
        ''' <summary>
        ''' Keyed by document number and print sequence, so iteration runs in string order of those
        ''' keys.
        ''' </summary>
        Public lineList As New SortedList(Of String, outStandingPOTransLine)
        Public Function getCriteriaFromSheet() As Boolean

            Return True

        End Function

        ''' <summary>
        ''' Only "1" and "2" are recognised; any other code returns False and leaves the previous
        ''' tolerance and its label unchanged.
        ''' </summary>
        Function setTolerance(THTolerance As String) As Boolean
            Select Case THTolerance
                Case "1" : matchTolerance = matchToleranceEnum.Exact : matchByToleranceStr = "Exact" : Return True
                Case "2" : matchTolerance = matchToleranceEnum.ExactAndLess : matchByToleranceStr = "Exact And Anything less" : Return True

            End Select
            Return False
        End Function
        ''' <summary>
        ''' Matching is exact and case-sensitive, so "ref" returns False; on failure matchByValue
        ''' and matchByValueStr keep their earlier values.
        ''' </summary>
        Public Function setmatchByValue(t As String) As Boolean

            Select Case t
                Case "MANUAL" : matchByValue = matchByValueEnum.URN : matchByValueStr = "URN (Manual allocation)" : Return True
                Case "REF" : matchByValue = matchByValueEnum.ref : matchByValueStr = "Reference" : Return True
                Case "REF2" : matchByValue = matchByValueEnum.ref2 : matchByValueStr = "Reference2" : Return True
                Case "USER" : matchByValue = matchByValueEnum.userDef : matchByValueStr = "User Defined" : Return True

            End Select
            Return False

        End Function

        ''' <summary>
        ''' One record per purchase order line; header-level fields such as totals and dates are
        ''' repeated on every line of the same order.
        ''' </summary>
        Public Class outStandingPOTransLine

            Public EntryType As String = ""
            Public AcCodeAndName As String = ""

            Public AcCode As String = ""
            Public TotalGrossValue As Double = 0
            Public TotalNetValue As Double = 0
            Public SupplierDocumentNo As String = ""
            Public POPOrderReturnID As Int64 = 0
            Public userDef As String = ""

            Public DocumentDate As Date = vb.DateSerial(1900, 1, 1)
            Public DueDateDate As Date = vb.DateSerial(1900, 1, 1)
            Public CurrencyCode As String = ""
            Public CurrencyID As Int64 = 0
            Public DocumentNo As String = ""

            Public TLPOPOrderReturnLineID As Int64 = 0
            Public TLStkCode As String = ""
            Public TLUOMDesc As String = ""
            Public TLDesc As String = ""
            Public TLUnitPrice As Double = 0.0
            Public TLQtyDel As Double = 0.0
            Public TLQtyOrd As Double = 0.0
            Public TLDeliveryDirectFromSupplier As Boolean = False
            Public TLAuthorised As String = ""
            Public TLLineType As String = ""
        End Class

    End Class

End Class
