Imports Sage.Accounting.Common
Public Class SageLine200Transaction

    Public Sub New()

    End Sub

    Sub ResetAllCache()
        On Error Resume Next

    End Sub
    Sub ResetCacheSoft()

    End Sub

    ''' <summary>
    ''' The filter uses the formatted number, so "123" matches document "0000000123". Only the first
    ''' match is returned.
    ''' </summary>
    Public Function GetPOtransaction(DocNo As String) As Sage.Accounting.POP.POPOrder

        DocNo = formatDocNo(DocNo)
        Dim Filter As Sage.ObjectStore.Filter

        Dim orders As New Sage.Accounting.POP.POPOrders
        Filter = New Sage.ObjectStore.Filter()
        Filter.Name = "DocumentNo"
        Filter.FilterOperator = Sage.Common.Data.FilterOperator.EqualTo
        Filter.Value = DocNo

        orders.Query.Filters.Add(Filter)


        Return orders.First

    End Function

    ''' <summary>
    ''' The same lookup as GetPOtransaction, run on sales orders.
    ''' </summary>
    Public Function GetSOtransaction(DocNo As String) As Sage.Accounting.SOP.SOPOrder

        DocNo = formatDocNo(DocNo)
        Dim Filter As Sage.ObjectStore.Filter

        Dim orders As New Sage.Accounting.SOP.SOPOrders
        Filter = New Sage.ObjectStore.Filter()
        Filter.Name = "DocumentNo"
        Filter.FilterOperator = Sage.Common.Data.FilterOperator.EqualTo
        Filter.Value = DocNo

        orders.Query.Filters.Add(Filter)

        Return orders.First

    End Function

    ''' <summary>
    ''' Example: "123" or "0012" becomes "0000000123" or "0000000012". Text of exactly 10 characters
    ''' is returned unchanged even if it is not numeric. Numbers longer than 10 digits keep their
    ''' length. DocNo itself is not changed.
    ''' </summary>
    Function formatDocNo(ByRef DocNo As String) As String
        'Because DocNo is not a key field in Sage 200 it does not support ordinary text fields lookups. It support how ever BETWEEN and LESS THAN filters
        'To turn it to key look up (or equals  to),  need to convert it to a number and change the format to " 0000000000"
        'Check that it is not already in the the right format by checking it have 10 digits. 
        If Len(DocNo) <> 10 Then
            'Test is valid number (Convertable to a Long value)
            If Tools.Text.isANumber(DocNo) Then
                ' This is an implicit String to Long conversion that relies on isANumber having
                ' accepted the text.
                Dim docNumber As Long = DocNo
                'Convert back to string in the format Sage 200 uses
                formatDocNo = Format(docNumber, "0000000000")
            Else
                formatDocNo = DocNo
            End If
        Else
            formatDocNo = DocNo
        End If
    End Function


End Class
