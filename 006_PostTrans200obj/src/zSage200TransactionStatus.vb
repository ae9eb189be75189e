''' <summary>
''' Holds running counters and warning flags for transaction posting. resetNewProcess clears the
''' three warning flags and the last allocation status. resetCauseNewTransaction zeroes only the
''' line counter.
''' </summary>
Public Class zSage200TransactionStatus
    ''' <summary>
    ''' Neither reset method zeroes the add, update, error, delete or status counters, so they keep
    ''' their totals across transactions and processes.
    ''' </summary>
    Public Count_Add As Long = 0
    Public Count_Update As Long = 0
    Public Count_Error As Long = 0
    Public frmStatusCount As Long = 0
    Public Count_line As Long = 0
    Public Count_Delete As Long = 0

    Public LastSOPAllocationSataus As String = ""
    Public A31_WarningSupressed As Boolean = False 'just need say once
    Public A33_WarningSupressed As Boolean = False 'just need say once
    Public A15_WarningSupressed As Boolean = False 'just need say once

    Public Sub resetNewProcess()
        A31_WarningSupressed = False
        A33_WarningSupressed = False
        A15_WarningSupressed = False
        LastSOPAllocationSataus = ""

    End Sub
    Public Sub resetCauseNewTransaction()
        Count_line = 0
    End Sub

End Class
