' Builds one Sage 200 timesheet line from the public Pt fields and posts it in two stages.
' PostLineStage1 checks the resource, project, item, optional phase and rate types, and fills the
' shared timeRecord. It also writes the rates Sage resolved back into the Set fields.
' PostLineStage2 must run after a successful stage 1: it saves timeRecord and, if a charge or cost
' rate override was given, amends the saved record through TimeRecordCoordinator. Each stage
' returns False with a message in ErrorText when it fails.
Imports System.Text
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Sage.Accounting.People
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.ProjectCosting.Views
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Common.Collections.Generic
Imports Sage.Common.Data
Imports Sage.Common.Faults
Imports Sage.ObjectStore


''' <summary>
''' timeRecord is created together with the instance and carried from stage 1 into stage 2, so the
''' stages share state through these public fields.
''' </summary>
Public Class SageLine200projectTimesheetPostLineOLD

  Public PtWorksNumber As String = ""
  Public PtNarative As String = ""

  ''' <summary>
  ''' PtDate becomes the record's StartDate and defaults to the Sage clock's current date.
  ''' </summary>
  Public PtDate As Date = Sage.Common.Clock.Today
  ''' <summary>
  ''' PtHours sizes the work span and is the divisor for the per-hour rates worked out in stage 1.
  ''' </summary>
  Public PtHours As Decimal = 0
  Public PtDays As Decimal = 0
  Public PtProjectCode As String = ""
  Public PtProjectItem As String = ""
  ''' <summary>
  ''' An empty PtPhaseFilter takes the first activity whose code matches PtProjectItem, whatever its
  ''' phase.
  ''' </summary>
  Public PtPhaseFilter As String = ""

  Public timeRecord As TimeRecord = TimeRecordFactory.Factory.CreateNew()

  ''' <summary>
  ''' With none, stage 1 picks the status from the company timesheet defaults instead.
  ''' </summary>
  Public PtStatus As targetStatusRec = targetStatusRec.none
  Public PtPostToPayroll As Boolean = False
  Public PtChrgRateType As String = ""
  ''' <summary>
  ''' -1 means no override. Any other value, for example 45.5, is sent as ChargeRateValue 45.5 when
  ''' stage 2 amends the record.
  ''' </summary>
  Public PtChrgeRate As Double = -1
  Public PtCostRateType As String = ""
  Public PtCostRate As Double = -1

  ''' <summary>
  ''' Set fields are outputs of stage 1. The rate fields stay at -1 when PtHours is zero or
  ''' negative.
  ''' </summary>
  Public SetChrgRateType As String = ""
  Public SetPtChrgeRate As Double = -1

  Public SetPtCostRateType As String = ""
  Public SetPtCostRate As Double = -1

  ''' <summary>
  ''' Filled from TimeRecordID after stage 2 saves the record, then used to fetch the record again
  ''' for the rate amend.
  ''' </summary>
  Public postedRecordNumber As Long = 0
  ''' <summary>
  ''' PtStatus is passed to SetStatus as its integer value, so these numbers are what Sage receives.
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


  Public Function PostLineStage1(ByRef ErrorText As String) As Boolean
    PostLineStage1 = False
    Try
      ' Fails before any lookup when timesheet entry is switched off in the company defaults.
      If Not acc.curDB.jobCosting.timesheet.defaults.AllowTimeSheetEntry() Then
        ErrorText = "Time sheet entry not enabled in Sage 200."
        Return False
      End If

      ' The resource's PersonID leads to the time and expense profile, and that profile's Person
      ' becomes the record's Resource.
      Dim ThisResource = acc.curDB.jobCosting.resource.getObjByWorksNumber(PtWorksNumber)
      If IsNothing(ThisResource) Then
        ErrorText = "Resource is invalid"
        Return False
      End If
      Dim prsnID As Long = ThisResource.PersonID

      Dim usrProf As TimeAndExpenseUserProfile = TimeAndExpenseUserProfileFactory.Factory.FetchByPersonID(prsnID)
      If usrProf Is Nothing Then
        ErrorText = "Resource is invalid 2"
        Return False
      End If
      timeRecord.Resource = usrProf.Person

      Dim pr = acc.curDB.jobCosting.project.getObjByProjectCode(PtProjectCode)
      If IsNothing(pr) Then
        ErrorText = "Invalid Project code '" & PtProjectCode & "'"
        Return False
      End If

      ' Loads the timesheet activity group for the project's database key, and its children are
      ' the candidate items.
      timeRecord.ActivityGroup = ActivityGroupFactory.Factory.FetchTimesheetProject(pr.PrimaryKey.GetDbKey(), True)

      Dim foundItm As Boolean = False
      For Each ActComp As ActivityComponent In timeRecord.ActivityGroup.Children
        If ActComp.Code = PtProjectItem Then
          'check for phase
          If Not PtPhaseFilter = "" Then
            ' When a phase filter is given, the matching child is treated as an ActivityItem so
            ' its cost item's parent can be read.
            Dim ActItm As ActivityItem = ActComp
            ' if processing phased based item then check phase
            Dim PhaseID As Long = ActItm.PCProjectCostItem.PCProjectItemParentID

            Dim PhaseCol As New PCProjectStatusViews
            PhaseCol.Query.Filters.Add(New Filter("PCProjectItemID", FilterOperator.Equal, New DbKey(PhaseID)))
            PhaseCol.Find()
            Dim PhaseRec As PCProjectStatusView = PhaseCol.First

            ' A found phase whose code differs lets the loop try later children with the same
            ' code. A missing phase record fails at once.
            If Not IsNothing(PhaseRec) Then
              If PhaseRec.Code = PtPhaseFilter Then
                timeRecord.ActivityItem = ActItm
                foundItm = True
                Exit For
              End If
            Else
              ErrorText = "Cannot find Phase '" + PtPhaseFilter + "' and Project Item '" + PtProjectItem + "' combination"
              Return False
            End If
          Else
            timeRecord.ActivityItem = ActComp

            foundItm = True
            Exit For
          End If
        End If

      Next
      ' Nothing matched, so the message includes the phase only when one was asked for.
      If Not foundItm Then
        If Not PtPhaseFilter = "" Then
          ErrorText = "No match for Project '" + PtProjectCode + "' and Project Item'" + PtProjectItem + "' with Phase '" + PtPhaseFilter + "'"
          Return False
        Else
          ErrorText = "No match for Project '" + PtProjectCode + "' and Project Item'" + PtProjectItem + "'"
          Return False
        End If
      End If

      timeRecord.StartDate = PtDate
      ' Only hours go into the work span.
      Dim WrkSp As WorkSpan = WorkSpanFactory.Factory.CreateNew(PtHours) 'Hours, days Mins
      timeRecord.PeriodWorkSpan = WrkSp

      ' Two lookups are made: the rate type by code, then this resource's own charge rate of that
      ' type. A type that exists but has no rate for the resource fails at the second check.
      If Not PtChrgRateType = "" Then
        'check found obj in sage master file
        Dim ChrgRateType As ChargeRateTypes = ChargeRateTypesFactory.Factory.CreateNew()
        ChrgRateType.Query.Filters.Add(New Filter("Code", PtChrgRateType))
        ChrgRateType.Find()
        Dim ChrgRtyp As ChargeRateType = ChrgRateType.First
        If IsNothing(ChrgRtyp) Then
          ErrorText = "Invalid Charge Rate Type '" & PtChrgRateType & "' have rates been set in Sage 200 for resource?"
          Return False
        End If
        Dim ChrgRates As ChargeRates = ThisResource.ChargeRates()
        ChrgRates.Query.Filters.Add(New Filter("RateTypeID", ChrgRtyp.ChargeRateTypeID))
        ChrgRates.Find()
        Dim chRte As ChargeRate = ChrgRates.First
        If IsNothing(chRte) Then
          ErrorText = "Invalid Charge Rate Type for employee '" & PtChrgRateType & "' have rates been set in Sage 200 for resource?"
          Return False
        End If
        timeRecord.ChargeRateID = chRte.ChargeRateID
      End If

      ' Works the same way as the charge rate block, but against the resource's cost rates.
      If Not PtCostRateType = "" Then
        'check found obj in sage master file
        Dim CostRateType As CostRateTypes = CostRateTypesFactory.Factory.CreateNew()
        CostRateType.Query.Filters.Add(New Filter("Code", PtCostRateType))
        CostRateType.Find()
        Dim CostRtyp As CostRateType = CostRateType.First


        If IsNothing(CostRtyp) Then
          ErrorText = "Invalid Cost Rate Type '" & PtCostRateType & "' have rates been set in Sage 200 for resource?"
          Return False
        End If
        Dim CostRates = ThisResource.CostRates

        CostRates.Query.Filters.Add(New Filter("RateTypeID", CostRtyp.CostRateTypeID))

        CostRates.Find()


        Dim CstRte As CostRate = CostRates.First
        If IsNothing(CstRte) Then
          ErrorText = "Invalid Cost Rate Type For employee '" & PtCostRateType & "' have rates been set in Sage 200 for resource?"
          Return False
        End If
        timeRecord.CostRateID = CstRte.CostRateID
      End If

      ' Reads back whatever rate the record resolved, given or default. For example, a TotalCharge
      ' of 300 over 4 hours gives SetPtChrgeRate 75. The PtHours guard avoids dividing by zero.
      SetChrgRateType = timeRecord.ChargeRate.Code & ", " & timeRecord.ChargeRate.Description
      If PtHours > 0 Then SetPtChrgeRate = timeRecord.TotalCharge / PtHours        ' get total charge for timesheet line then get hourly rate from that

      SetPtCostRateType = timeRecord.CostRate.Code & ", " & timeRecord.CostRate.Description
      If PtHours > 0 Then SetPtCostRate = timeRecord.TotalCost / PtHours

      timeRecord.Narrative = PtNarative

      'Set default status
      Dim setstatus As Integer = Sage.Accounting.Contracts.TimesheetsAndExpenses.TimeRecordStatusEnum.Submitted
      If PtStatus = targetStatusRec.none Then ' None specified then set default status
        If Not acc.curDB.jobCosting.timesheet.defaults.RequireTimesheetAuthorisation Then
          setstatus = Sage.Accounting.Contracts.TimesheetsAndExpenses.TimeRecordStatusEnum.Authorised
          If Not acc.curDB.jobCosting.timesheet.defaults.ProjectIntegration_IsIntegrated AndAlso Not acc.curDB.jobCosting.timesheet.defaults.FinancialsIntegration_IsIntegrated Then
            setstatus = Sage.Accounting.Contracts.TimesheetsAndExpenses.TimeRecordStatusEnum.Complete
          End If
        End If
      Else
        ' An explicit PtStatus replaces the default chain entirely.
        setstatus = CInt(PtStatus)
      End If

      'Set userprofile to ensure posted user not the object owner
      Dim usrPrfl As TimeAndExpenseUserProfile = TimeAndExpenseUserProfileFactory.Factory.FetchByUserNumber(Sage.Accounting.Application.ActiveUserNumber)
      If Not usrPrfl Is Nothing Then
        Dim usrpers As Sage.Accounting.People.Person = usrPrfl.Person
        timeRecord.SetStatus(setstatus, usrpers)
      End If


      ' Only ever sets the flag to True. False leaves the record's value untouched.
      If PtPostToPayroll Then timeRecord.PostedToPayroll = True ' defaults to false anyway 

      Return True
    Catch ex As Exception
      ' Any exception becomes ErrorText, and the function returns the False it was given at the
      ' start.
      ErrorText = ex.Message
    End Try

  End Function

  ''' <summary>
  ''' Saves the prepared timeRecord and then applies any rate overrides. An override changes rates
  ''' on the saved record, not on timeRecord itself.
  ''' </summary>
  Public Function PostLineStage2(ByRef ErrorText As String) As Boolean
    PostLineStage2 = False
    Try
      ' Update persists the record, and after it the new TimeRecordID can be read.
      timeRecord.Update()
      postedRecordNumber = timeRecord.TimeRecordID

      ' An amend is needed only when either rate differs from its -1 default.
      Dim RateTochange As Boolean = False
      If Not PtChrgeRate = -1 Then RateTochange = True
      If Not PtCostRate = -1 Then RateTochange = True

      If RateTochange Then
        ' Fetches the saved record again by ID to confirm it exists before the amend.
        Dim trs As TimeRecords = TimeRecordsFactory.Factory.CreateNew()

        trs.Query.Filters.Add(New Filter("TimeRecordID", Me.postedRecordNumber))
        trs.Find()
        Dim POSTtimeRecord As Sage.Accounting.TimesheetAndExpenses.TimeRecord = trs.First
        If POSTtimeRecord Is Nothing Then
          ErrorText = "The TimeRecord does not exist " & postedRecordNumber & " when editing rates"
          Return False
        End If

        Dim tsc As TimeRecordCoordinator
        ' Only TimeRecordId and the given rate values are filled in, and all other properties keep
        ' their defaults.
        Dim timesheetdata As New TimesheetForAmend
        timesheetdata.TimeRecordId = postedRecordNumber
        If Not PtChrgeRate = -1 Then
          timesheetdata.ChargeRateValue = CDec(PtChrgeRate)
        End If

        If Not PtCostRate = -1 Then
          timesheetdata.CostRateValue = CDec(PtCostRate)
        End If

        Try
          ' Amend problems come back either through HasErrors or as an exception, and both return
          ' False.
          tsc = TimeRecordCoordinator.CreateNew(timesheetdata)
          tsc.Amend()

          If tsc.HasErrors Then
            Dim sb As New StringBuilder
            For Each CPerror As ApplicationError In tsc.Errors
              ' Error descriptions are joined with no separator between them.
              sb.Append(CPerror.Description)
            Next
            ErrorText = sb.ToString
            Return False
          End If

        Catch ex As Exception
          Debug.WriteLine(ex.Message)
          ErrorText = ex.Message
          Return False
        End Try

      End If

      Return True
    Catch ex As Exception
      ErrorText = ex.Message
    End Try
  End Function

  ''' <summary>
  ''' Carries amend values to TimeRecordCoordinator. In this file only TimeRecordId,
  ''' ChargeRateValue and CostRateValue are set.
  ''' </summary>
  Friend Class TimesheetForAmend
    Implements ITimesheet

    Public Property ChargeRateId As Long? Implements ITimesheet.ChargeRateId
    Public Property CostRateId As Long? Implements ITimesheet.CostRateId
    Public Property [Date] As Date Implements ITimesheet.Date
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
