' Gathers the data for one timesheet posting: a header with works number, narrative and date, plus
' any number of lineClass entries held in a dictionary keyed by a running counter. init must run
' first. It creates the header, which is Nothing until then, clears the lines and the counter, and
' can switch the shared exception handler to silent mode. addLine then appends lines in the order
' it is called.
Imports System
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions.TSE
Public Class SageLine200projectTimesheetPost

    Public header As headerClass

    ''' <summary>
    ''' none (-1) sits outside the 0 to 5 range of the real statuses and is the default of PtStatus,
    ''' meaning that no status was requested.
    ''' </summary>
    Public Enum targetStatusRec
        none = -1
        Draft = 0
        Saved = 1
        Submitted = 2
        Authorised = 3
        Rejected = 4
        Complete = 5
    End Enum

    ''' <summary>
    ''' Keys are the decimal text of LineCount at the moment of adding, so the first line is stored
    ''' under "0", the second under "1", and so on.
    ''' </summary>
    Public lines As New Dictionary(Of String, lineClass)
    Public LineCount As Long = 0
    Public silent As Boolean = False
    Public PeClaimNo As String = ""

    Class lineClass

        Public PtHours As Decimal = 0
        Public PtDays As Decimal = 0
        Public PtProjectCode As String = ""
        Public PtProjectItem As String = ""
        Public PtPhaseFilter As String = ""
        Private timesheet As ITimesheet

        Public PtStatus As targetStatusRec = targetStatusRec.none
        Public PtPostToPayroll As Boolean = False

        Public PtChrgRateType As String = ""
        ''' <summary>
        ''' -1 is the default for each rate here, marking that no explicit value was given.
        ''' </summary>
        Public PtChrgeRate As Double = -1
        Public PtCostRateType As String = ""
        Public PtCostRate As Double = -1

        Public SetChrgRateType As String = ""
        Public SetPtChrgeRate As Double = -1
        Public SetPtCostRateType As String = ""
        Public SetPtCostRate As Double = -1


        Public SetStatusString As String = ""

    End Class

    Class headerClass


        Public PtWorksNumber As String = ""
        Public PtNarative As String = ""
        Public PtDate As Date = Sage.Common.Clock.Today


    End Class

    Public settings As New settingsClass
    Class settingsClass
    End Class

    Public Sub init(Optional ByVal silent_ As Boolean = False)

        PeClaimNo = ""

        header = Nothing
        header = New headerClass()

        LineCount = 0
        lines.Clear()

        silent = silent_
        If silent_ Then acc.exceptionHandler.setSilent()

    End Sub

    Public Function addLine(ByVal line As lineClass, ByRef DataErrorText As String) As Boolean

        lines.Add(CStr(LineCount), line)
        LineCount += 1

        Return True

    End Function

    Public Function PostTransaction(ByRef ErrorText As String) As Boolean
        Dim RetVal As Boolean = False
        ErrorText = ""


        Return RetVal

    End Function

    Public Function PostLineStage1(ByRef ErrorText As String) As Boolean
        Return False
    End Function
    Private Function GetTimesheetData(ByRef ErrorText As String) As ITimesheet
        Return Nothing
    End Function
    Public Function PostLineStage2(ByRef ErrorText As String) As Boolean
        Return False
    End Function
End Class
