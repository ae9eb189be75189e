' Posts one time record to Sage 200 project costing in two steps. PostLineStage1 checks that
' timesheet entry is enabled, then uses GetTimesheetData to resolve the project, the project item
' and optional phase, the resource by works number, and the charge and cost rates. From these it
' builds a TimesheetForCreate and keeps it in the private timesheet field. PostLineStage2 hands
' that stored record to a TimeRecordCoordinator to create it and records the returned timesheet
' number, so it depends on stage 1 having succeeded first. Failures come back as False with the
' reason in ErrorText, and the Set* fields report the rates and status actually used.
Imports System
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions.TSE

Public Class SageLine200projectTimesheetPostLine
#Region "members"
    Public PtWorksNumber As String = ""
    Public PtNarative As String = ""
    Public PtDate As Date = Sage.Common.Clock.Today
    Public PtHours As Decimal = 0
    Public PtDays As Decimal = 0
    ''' <summary>
    ''' May hold "project/phase"; GetTimesheetData splits it and overwrites this field with the
    ''' project part.
    ''' </summary>
    Public PtProjectCode As String = ""
    Public PtProjectItem As String = ""
    Public PtPhaseFilter As String = ""
    Private timesheet As ITimesheet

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
    ''' With none, GetTimesheetData picks the status from the timesheet defaults; any other value is
    ''' passed on by its number.
    ''' </summary>
    Public PtStatus As targetStatusRec = targetStatusRec.none
    Public PtPostToPayroll As Boolean = False

    Public PtChrgRateType As String = ""
    ''' <summary>
    ''' -1 means no override, so the rate value comes from the employee's charge rate record; any
    ''' other value is written to the record as a decimal. The cost rate below works the same way.
    ''' </summary>
    Public PtChrgeRate As Double = -1
    Public PtCostRateType As String = ""
    Public PtCostRate As Double = -1

    ''' <summary>
    ''' The Set* fields are outputs filled by GetTimesheetData to report which rate types, rate
    ''' values and status were used.
    ''' </summary>
    Public SetChrgRateType As String = ""
    Public SetPtChrgeRate As Double = -1
    Public SetPtCostRateType As String = ""
    Public SetPtCostRate As Double = -1

    Public SetStatusString As String = ""
    ''' <summary>
    ''' Filled by PostLineStage2 with the first timesheet number returned on success; stays 0
    ''' otherwise.
    ''' </summary>
    Public postedRecordNumber As Long = 0

#End Region


    ''' <summary>
    ''' Exit Function paths return the function's own default, False, so each failure returns False
    ''' with ErrorText set.
    ''' </summary>
    Public Function PostLineStage1(ByRef ErrorText As String) As Boolean
        Dim RetVal As Boolean = False



        Try

            If acc.curDB.jobCosting.timesheet.defaults.AllowTimeSheetEntry = False Then
                ErrorText = "Time sheet entry not enabled in Sage 200."
                Exit Function
            End If
            ' Cleared because GetTimesheetData signals failure only by setting ErrorText to
            ' non-empty text, while its result is Nothing.
            ErrorText = ""


            ' The built record is kept for PostLineStage2; on failure it is Nothing.
            timesheet = GetTimesheetData(ErrorText)
            If ErrorText <> "" Then
                PostLineStage1 = False
                Exit Function
            End If

            RetVal = True
        Catch e As Exception
            ErrorText = "SageLine200projectTimesheetPostLine.PostLineStage1 " & e.Message
            Exit Try
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Each lookup that fails sets ErrorText and leaves by Exit Function, which returns Nothing.
    ''' The lookups run in the order project, item or phase, resource, charge rate, cost rate, so
    ''' the first failure is the one reported.
    ''' </summary>
    Private Function GetTimesheetData(ByRef ErrorText As String) As ITimesheet


        '..Work out the project item and optional phase
        If InStr(Me.PtProjectCode, "/", CompareMethod.Text) > 0 Then
            ' Only reached when the code contains "/": the value returned by ExtractCode becomes
            ' the project code, and the copy, as left after that call, becomes the phase filter.
            ' Codes without "/" keep whatever PtPhaseFilter the caller set.
            Dim PtProjectCode1 As String = Me.PtProjectCode
            Me.PtProjectCode = Tools.Text.ExtractCode(PtProjectCode1, True, "/")
            PtPhaseFilter = PtProjectCode1
        End If

        '..find the project
        Dim Project As PCProject
        Project = acc.curDB.jobCosting.project.getObjByProjectCode(PtProjectCode)
        If IsNothing(Project) = True Then
            ErrorText = "Invalid Project code '" & PtProjectCode & "'"
            Exit Function
        End If

        '..Get the activity group we need
        Dim ActivityGroup As ActivityGroup = ActivityGroupFactory.Factory.FetchTimesheetProject(Project.PCProjectItemID, True)

        '..is the user using phases
        Dim pcItem As ActivityItem = Nothing


        '..Find the project item by code
        Dim ExactHit As Boolean = False
        ' The direct children of the project's timesheet activity group are searched for the item
        ' code. Without a phase, the first matching child is taken. With a phase, each matching
        ' child's parent item is looked up and its code compared with the phase, so items sharing
        ' a code under different phases are told apart by their parent.
        For Each item As ActivityComponent In ActivityGroup.Children
            '..we have a project item
            If item.Code = Me.PtProjectItem Then
                '-
                '- is it phased
                If PtPhaseFilter = "" Then
                    pcItem = item
                    '- exact first item
                    ExactHit = True
                    Exit For
                Else
                    Dim items As ActivityItem
                    items = CType(item, ActivityItem)
                    Dim ParentId As Long
                    ParentId = CType(items.PCProjectCostItem, PCProjectItem).PCProjectItemParentID
                    Dim PhaseView = New Sage.Accounting.ProjectCosting.Views.PCProjectStatusViews
                    PhaseView.Query.Filters.Add(New Sage.ObjectStore.Filter("PCProjectItemID", Sage.Common.Data.FilterOperator.Equal, New Sage.Common.Data.DbKey(ParentId)))
                    Dim phase As Sage.Accounting.ProjectCosting.Views.PCProjectStatusView
                    phase = PhaseView.First
                    ' A missing parent view ends the search at once with an error, while a parent
                    ' whose code differs just moves on to the next child.
                    If IsNothing(phase) = False Then
                        If phase.Code = PtPhaseFilter Then
                            pcItem = items
                            ExactHit = True
                            Exit For

                        End If
                    Else
                        ErrorText = "Cannot find Phase '" & PtPhaseFilter & "' and Project Item '" & PtProjectItem & "' combination"
                        Exit Function
                    End If
                End If

            End If
        Next

        '..Not found
        If ExactHit = False Then
            ' Here no child matched the item code, or every match sat under a different phase.
            If PtPhaseFilter <> "" Then
                ErrorText = "No match for Project '" & PtProjectCode & "' and Project Item'" & PtProjectItem & "' with Phase '" & PtPhaseFilter & "'"
            Else
                ErrorText = "No match for Project '" & PtProjectCode & "' and Project Item'" & PtProjectItem & "'"
            End If
            Exit Function

        End If

        '..we have the item so fetch the resource
        Dim HumanResource As Sage.Accounting.People.HumanResource
        HumanResource = acc.curDB.jobCosting.resource.getObjByWorksNumber(PtWorksNumber)
        If IsNothing(HumanResource) = True Then
            ErrorText = "Resource is invalid, works No = '" & PtWorksNumber & "'"
            Exit Function

        End If
        Dim PersonId As Long = CLng(HumanResource.PersonID)

        '..now we have resources lets get the charge rate type
        Dim ChargeRateTyp As Sage.Accounting.People.ChargeRateType
        Dim ChargeRateTyps As Sage.Accounting.People.ChargeRateTypes
        ' The rate type is found by its Code. The resource's own charge rates are then filtered to
        ' that type and the first is used, so the type must both exist and be set up for this
        ' employee.
        ChargeRateTyps = Sage.Accounting.People.ChargeRateTypesFactory.Factory.CreateNew
        ChargeRateTyps.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", Me.PtChrgRateType))
        ChargeRateTyps.Find()
        ChargeRateTyp = ChargeRateTyps.First
        If IsNothing(ChargeRateTyp) = True Then
            ErrorText = "Invalid Charge Rate Type '" & PtChrgRateType & "'"
            Exit Function

        End If
        Dim ePtChrgeRate As Sage.Accounting.People.ChargeRates = HumanResource.ChargeRates
        ePtChrgeRate.Query.Filters.Add(New Sage.ObjectStore.Filter("RateTypeID", ChargeRateTyp.ChargeRateTypeID))
        ePtChrgeRate.Find()
        Dim ChargeRate As Sage.Accounting.People.ChargeRate
        ChargeRate = ePtChrgeRate.First
        If IsNothing(ChargeRate) = True Then
            ErrorText = "Invalid Charge Rate Type for employee '" & PtChrgRateType & "'"
            Exit Function
        End If

        '..now we have resources lets get the Cost rate type
        Dim CostRateTyp As Sage.Accounting.People.CostRateType
        ' Cost rates are resolved in the same two steps as charge rates.
        Dim CostRateTyps As Sage.Accounting.People.CostRateTypes
        CostRateTyps = Sage.Accounting.People.CostRateTypesFactory.Factory.CreateNew
        CostRateTyps.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", Me.PtCostRateType))
        CostRateTyps.Find()
        CostRateTyp = CostRateTyps.First
        If IsNothing(CostRateTyp) = True Then
            ErrorText = "Invalid Cost Rate Type '" & PtCostRateType & "'"
            Exit Function
        End If
        Dim ePtCostRate As Sage.Accounting.People.CostRates = HumanResource.CostRates
        ePtCostRate.Query.Filters.Add(New Sage.ObjectStore.Filter("RateTypeID", CostRateTyp.CostRateTypeID))
        ePtCostRate.Find()
        Dim CostRate As Sage.Accounting.People.CostRate
        CostRate = ePtCostRate.First
        If IsNothing(CostRate) = True Then
            ErrorText = "Invalid Cost Rate Type for employee '" & PtCostRateType & "'"
            Exit Function
        End If

        '..we now have the parent project item or phase
        Dim TimeRec As New TimesheetForCreate


        TimeRec.ChargeRateId = CLng(ChargeRate.ChargeRateID)
        TimeRec.CostRateId = CLng(CostRate.CostRateID)
        TimeRec.Date = Me.PtDate
        TimeRec.Hours = Me.PtHours
        TimeRec.Narrative = Me.PtNarative
        TimeRec.ProjectItemId = pcItem.ID

        '' the below are just to form the return string to
        '   report back on what has happened.
        SetChrgRateType = ChargeRate.Code & ", " & ChargeRate.Description
        SetPtChrgeRate = ChargeRate.RateValue
        SetPtCostRateType = CostRate.Code & ", " & CostRate.Description
        SetPtCostRate = CostRate.RateValue
        


        ' An explicit PtStatus wins. Otherwise the default is Submitted; if the defaults do not
        ' require authorisation it becomes Authorised, and if neither project nor financials
        ' integration is on it becomes Complete. For example, PtStatus none, no authorisation
        ' required and both integrations off gives Complete (5); with authorisation required it
        ' stays Submitted (2).
        Dim RecordStatus As TimeRecordStatusEnum = CType(targetStatusRec.Submitted, TimeRecordStatusEnum)
        If Me.PtStatus = targetStatusRec.none Then
            Dim RequireSage As Boolean = acc.curDB.jobCosting.timesheet.defaults.RequireTimesheetAuthorisation
            If RequireSage = False Then
                RecordStatus = CType(targetStatusRec.Authorised, TimeRecordStatusEnum)


                '..it dont work if you sets that you want approval and just leave it dangling with no driver.



                Dim IsProjectIntegrated As Boolean = acc.curDB.jobCosting.timesheet.defaults.ProjectIntegration_IsIntegrated
                Dim IsPayRollIntegrated As Boolean = acc.curDB.jobCosting.timesheet.defaults.FinancialsIntegration_IsIntegrated
                '..if we are integrated then leave it to other objects to decide completeness
                If IsProjectIntegrated = False AndAlso IsPayRollIntegrated = False Then
                    RecordStatus = CType(targetStatusRec.Complete, TimeRecordStatusEnum)
                End If
            End If
        Else '..it is overridden
            '..I hope the two enumerations match
            RecordStatus = CType(Me.PtStatus, TimeRecordStatusEnum)
        End If
        TimeRec.Status = RecordStatus

        ' Takes the enum member name of the chosen status for the report.
        SetStatusString = TimeRec.Status.ToString
        TimeRec.HumanResourceId = HumanResource.TSHumanResource


        '..Now lets look at the optional stuff.
        If PtChrgeRate <> -1 Then
            ' Example: PtChrgeRate 45.5 sets ChargeRateValue to 45.5 and replaces the reported
            ' rate. Left at -1, ChargeRateValue stays Nothing and SetPtChrgeRate keeps the rate
            ' record's RateValue.
            TimeRec.ChargeRateValue = CDec(PtChrgeRate)
            '' the below are just to form the return string to
            '   report back on what has happened.
            SetPtChrgeRate = PtChrgeRate
        End If

        If Me.PtCostRate <> -1 Then
            TimeRec.CostRateValue = CDec(PtCostRate)
            '' the below are just to form the return string to
            '   report back on what has happened.
            SetPtCostRate = PtCostRate
        End If

        Return TimeRec


    End Function

    ''' <summary>
    ''' Needs the timesheet stored by PostLineStage1. The coordinator's error descriptions are
    ''' joined with no separator into ErrorText, and an exception is also turned into ErrorText;
    ''' both cases return False.
    ''' </summary>
    Public Function PostLineStage2(ByRef ErrorText As String) As Boolean
        Dim RetVal As Boolean = False

        Try
            Dim timeRecordCoOrdinator As TimeRecordCoordinator =
                TimeRecordCoordinator.CreateNew(timesheet)
            timeRecordCoOrdinator.Create()
            If timeRecordCoOrdinator.HasErrors Then
                Dim MyMessage = New Text.StringBuilder
                For Each es As Sage.Common.Faults.ApplicationError In timeRecordCoOrdinator.Errors
                    MyMessage.Append(es.Description)
                Next
                ErrorText = MyMessage.ToString
            Else
                ' Only the first entry of TimesheetNumbers is kept as the posted record number.
                Me.postedRecordNumber = CLng(timeRecordCoOrdinator.TimesheetNumbers(0))
                RetVal = True
                Exit Try
            End If

        Catch e As Exception
            ErrorText = "SageLine200projectTimesheetPostLine.PostLineStage2" & e.Message
            Exit Try

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' A plain property bag implementing ITimesheet. Properties that GetTimesheetData never sets,
    ''' such as PayRateId, OpLock and IsPosted, keep their defaults (Nothing or False) when handed
    ''' to the coordinator.
    ''' </summary>
    Friend Class TimesheetForCreate
        Implements ITimesheet

        Public Property ChargeRateId As Long? Implements ITimesheet.ChargeRateId
        Public Property CostRateId As Long? Implements ITimesheet.CostRateId
        Public Property [Date] As Date Implements ITimesheet.[Date]
        Public Property Hours As Decimal Implements ITimesheet.Hours
        Public Property IsPosted As Boolean Implements ITimesheet.IsPosted
        Public Property Narrative As String Implements ITimesheet.Narrative
        Public Property OpLock As Byte() Implements ITimesheet.OpLock
        Public Property PayRateId As Long? Implements ITimesheet.PayRateId
        Public Property ProjectItemId As Long? Implements ITimesheet.ProjectItemId
        Public Property RejectReason As String Implements ITimesheet.RejectReason
        Public Property ResourceChargeRateId As Long? Implements ITimesheet.ResourceChargeRateId
        Public Property ResourceCostRateId As Long? Implements ITimesheet.ResourceCostRateId
        Public Property ResourcePayRateId As Long? Implements ITimesheet.ResourcePayRateId
        Public Property Status As TimeRecordStatusEnum Implements ITimesheet.Status
        Public Property TimeRecordId As Long? Implements ITimesheet.TimeRecordId
        Public Property NominalAccountReference As String Implements ITimesheet.NominalAccountReference
        Public Property ChargeRateValue As Decimal? Implements ITimesheet.ChargeRateValue
        Public Property CostRateValue As Decimal? Implements ITimesheet.CostRateValue
        Public Property HumanResourceId As Long? Implements ITimesheet.HumanResourceId

    End Class

End Class
