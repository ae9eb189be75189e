' Builds and saves one expense claim sheet in the accounting library's timesheet and expense
' module from a header and a set of lines that the caller fills in. The caller calls init, sets
' header and settings, adds lines with addLine, then calls PostTransaction. PostTransaction
' resolves the claimant and the currency, and SetPaymentDetails fills in the payment account.
' AddExpenseRecord then resolves each line's project, activity and expense category and adds one
' claim record. Failures come back as False with a message in ErrorText, and success leaves the
' generated claim number in ReturnedClaimNo.
Imports System.Data


Imports System.Windows.Forms


Imports Sage.Accounting
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Commercials
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.ObjectStore
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Common
Imports Sage.Common.DataAccess
Imports Sage.Accounting.Exceptions.Common
Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Utils
Imports Sage.Accounting.Common
Imports Sage.Accounting.ProjectCosting.Views
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.Thirdparty
Imports Sage.Manufacturing.AccountsBusinessObjects
Imports Sage.Accounting.PersistentObjects
Imports Sage.MMS.SAA.Client
Imports Sage.IO
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.People
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.Exceptions.TSE
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses



''' <summary>
''' Instance state carries one claim at a time. init must be called before PostTransaction, because
''' header is only created there and a missing header would fail inside the Try and come back
''' through the generic catch.
''' </summary>
Public Class SageLine200projectExpensePost

    Public header As headerClass
    ''' <summary>
    ''' Keys are LineCount values converted to strings ("0", "1", …). Because LineCount only grows
    ''' between init calls, keys cannot collide.
    ''' </summary>
    Public lines As New Dictionary(Of String, lineClass)
    Public LineCount As Long = 0
    Public silent As Boolean = False
    Public ReturnedClaimNo As String = ""
    Public settings As New settingsClass

    ''' <summary>
    ''' Resets all per-claim state so the object can be reused for another claim. Passing True also
    ''' switches the shared exception handler to silent mode.
    ''' </summary>
    Public Sub init(Optional ByVal silent_ As Boolean = False)

        ReturnedClaimNo = ""
        header = Nothing : header = New headerClass
        LineCount = 0
        lines.Clear()
        silent = silent_
        If silent_ = True Then acc.exceptionHandler.setSilent()

    End Sub

    ''' <summary>
    ''' Stores the line under the next counter value and always reports success. DataErrorText is
    ''' not touched here.
    ''' </summary>
    Public Function addLine(line As lineClass, ByRef DataErrorText As String) As Boolean

        lines.Add(LineCount, line)
        LineCount += 1
        Return True
    End Function

    ''' <summary>
    ''' Runs the whole posting inside one Try, so library exceptions become ErrorText instead of
    ''' propagating. Each early validation failure returns False with its own message before
    ''' anything is saved.
    ''' </summary>
    Public Function PostTransaction(ByRef ErrorText As String) As Boolean

        PostTransaction = False

        ErrorText = ""

        LastErrorPosition2 = "PostTransaction Stage 1 "

        Try


            ' Stops before creating a coordinator when expense sheet entry is switched off in the
            ' company's expense defaults.
            If acc.curDB.jobCosting.expense.defaults.AllowExpenseSheetEntry = False Then

                ErrorText = "Expense entry not enabled in Sage 200."
                Return False

            End If

            Dim expenseSheetCoordinator As ExpenseSheetCoordinator = ExpenseSheetCoordinatorFactory.Factory.CreateNew()
            ' The claimant is found through the header works number. A missing resource ends the
            ' post with a message that quotes that number.
            Dim claimaintHR As People.HumanResource = acc.curDB.jobCosting.resource.getObjByWorksNumber(header.PeHWorksNumber)
            LastErrorPosition2 = "PostTransaction Stage 1 "
            If IsNothing(claimaintHR) Then
                ErrorText = "Resource is invalid, works No = '" & header.PeHWorksNumber & "'"
                Return False
            End If

            Dim id As Int64 = claimaintHR.PersonID

            ' The person is re-fetched by the resource's PersonID so the coordinator gets its own
            ' claimant object. ClaimantHumanResource, read just below, depends on this assignment.
            expenseSheetCoordinator.Claimant = PersonFactory.Factory.Fetch(id)
            LastErrorPosition2 = "PostTransaction Stage 31 "
            Dim expRecord As Sage.Accounting.TimesheetAndExpenses.ExpenseSheet = expenseSheetCoordinator.ExpenseClaimSheet


            expRecord.ClaimDate = header.PeHDate
            expRecord.Reference = header.PeHReferance
            expRecord.ChequeNumber = header.PeHChequeNo
            ' The payment method comes from the claimant's resource record, not from the header.
            ' SetPaymentDetails then branches on it.
            expRecord.PaymentMethod = expenseSheetCoordinator.ClaimantHumanResource.PaymentMethod
            LastErrorPosition2 = "PostTransaction Stage 41 "

            ' SetPaymentDetails may set the sheet currency, but the header currency assigned at
            ' Stage 6 overwrites it, so the header always decides the final currency.
            SetPaymentDetails(expenseSheetCoordinator)

            LastErrorPosition2 = "PostTransaction Stage 5 "
            ' The header currency is an ISO code. An unknown code fails the post before any lines
            ' are added.
            Dim curObj As FinancialCurrency = acc.CurDB.currency.getObjByISOcode(header.PeHCurrency)

            If IsNothing(curObj) Then
                ErrorText = "Invalid Currency Code '" & header.PeHCurrency & "'"
                Return False
            End If

            LastErrorPosition2 = "PostTransaction Stage 6 "

            expRecord.Currency = curObj
            ' The sheet's base-currency rate is taken from the currency object's current core
            ' rate.
            expRecord.ToBaseCurrencyRate = curObj.CoreCurrencyRate


            Dim RowCount As Long = 1

            ' The first line that fails stops the loop and returns False. Lines already added to
            ' the sheet are left unsaved because Save is never reached.
            For Each line In lines

                If AddExpenseRecord(expenseSheetCoordinator, line.Value, RowCount, ErrorText, curObj, header.PeHReferance) = False Then

                    Return False

                End If
            Next

            LastErrorPosition2 = "PostTransaction Stage 7 "

            ' Saving happens only after every line has been added successfully.
            expRecord.Save()
            expRecord.Validate()


            ' The status is set through the coordinator after the save. For example, PeHStatus 2
            ' gives Submitted, while 0 (the default), 1 or any other value gives Saved.
            Select Case header.PeHStatus


                Case 2

                    expenseSheetCoordinator.UpdateExpense(ExpenseSheetStatusEnum.Submitted)


                Case Else
                    'default to saved
                    expenseSheetCoordinator.UpdateExpense(ExpenseSheetStatusEnum.Saved)

            End Select

            LastErrorPosition2 = "PostTransaction Stage DONE "


            ' The claim number is returned exactly as generated, leading zeros and prefix included.
            Me.ReturnedClaimNo = CStr(expRecord.ClaimNumber)

            expRecord = Nothing

        Catch ex70095 As Sage.Accounting.Exceptions.Ex70095Exception

            ' Each catch turns one specific library exception into its own message.
            ' ObjectNotFoundException is instead reported with the message of a freshly built
            ' library exception.
            ErrorText = ex70095.Message

        Catch ex70114 As Sage.Accounting.Exceptions.Ex70114Exception

            ErrorText = ex70114.Message

        Catch ex70096 As Sage.Accounting.Exceptions.Ex70096Exception

            ErrorText = ex70096.Message

        Catch ex70100 As Sage.Accounting.Exceptions.Ex70100Exception

            ErrorText = ex70100.Message

        Catch ex70198 As Sage.Accounting.Exceptions.Ex70198Exception

            ErrorText = ex70198.Message

        Catch ex70102 As Sage.Accounting.Exceptions.Ex70102Exception

            ErrorText = ex70102.Message

        Catch ex70101 As Sage.Accounting.Exceptions.Ex70101Exception

            ErrorText = ex70101.Message

        Catch ex70104 As Sage.Accounting.Exceptions.Ex70104Exception

            ErrorText = ex70104.Message

        Catch ex70203 As Sage.Accounting.Exceptions.Ex70203Exception

            ErrorText = ex70203.Message

        Catch notFound As Sage.ObjectStore.ObjectNotFoundException

            ErrorText = New Sage.Accounting.Exceptions.Ex70186Exception().Message

        Catch expParseError As Exception

            ' Any other exception, including one caused by a missing header or line field, ends up
            ' here with its own message.
            ErrorText = expParseError.Message

        End Try

        ' Success is decided only by ErrorText being empty. The catches above are the only way to
        ' reach here with a non-empty value.
        Return ErrorText = ""


    End Function

    ''' <summary>
    ''' Resolves one line into project, activity item and expense category, then appends a new claim
    ''' record to the coordinator's sheet. The line object is changed in place: its codes may be
    ''' split or upper-cased and PCProjectItemID is filled.
    ''' </summary>
    Public Function AddExpenseRecord(ByVal expenseSheetCoordinator As Sage.Accounting.TimesheetAndExpenses.ExpenseSheetCoordinator, ByVal line As lineClass, ByRef Count As Long, ByRef ErrorText As String, ByVal curObj As Sage.Accounting.SystemManager.FinancialCurrency, ByVal Ref As String) As Boolean

        LastErrorPosition2 = "AddExpenseRecord Stage 1" & line.RowNumber
        Dim elineP As lineClass = line


        'PeProjectCode
        'PeProjectItem
        'PePhaseFilter

        If InStr(elineP.PeProjectCode, "/", CompareMethod.Text) > 0 Then

            ' A project code containing a slash also carries a phase. The value ExtractCode
            ' returns becomes the project code, and whatever phaseCodeX holds afterwards becomes
            ' the phase filter.
            Dim phaseCodeX As String = elineP.PeProjectCode

            elineP.PeProjectCode = Tools.Text.ExtractCode(phaseCodeX, True, "/")
            elineP.PePhaseFilter = phaseCodeX

        End If

        Dim ProjObj As ProjectCosting.PCProject = acc.CurDB.jobCosting.project.getObjByProjectCode(elineP.PeProjectCode)

        If IsNothing(ProjObj) Then
            ErrorText = "Invalid Project code '" & elineP.PeProjectCode & "'"
            Return False
        End If

        'create the values to be passed into the expense record
        LastErrorPosition2 = "AddExpenseRecord Stage 2 " & line.RowNumber
        Dim LineactivityGroup As Sage.Accounting.TimesheetAndExpenses.ActivityGroup

        ' The project's activity group is fetched by its project item ID. Its children are the
        ' candidate activity items matched below.
        LineactivityGroup = ActivityGroupFactory.Factory.FetchTimesheetProject(ProjObj.PCProjectItemID, True)

        'now I have to loop through for the analysis item  & Phase
        Dim lineActivityItemID As Int64 = 0

        'now loop through for the analysis item
        Dim variableActivityItem As TimesheetAndExpenses.ActivityItem = Nothing
        Dim variableActivityItemFound As Boolean = False

        ' The first child whose Code equals PeProjectItem is a candidate. With a phase filter, it
        ' is also checked against the parent project item; without one, it is accepted at once.
        For Each activeCost As TimesheetAndExpenses.ActivityComponent In LineactivityGroup.Children

            If activeCost.Code = elineP.PeProjectItem Then

                If elineP.PePhaseFilter <> "" Then
                    'now loop through for the analysis item AND the phase code

                    LastErrorPosition2 = "AddExpenseRecord Stage 3 " & line.RowNumber
                    Dim activeCost2 As TimesheetAndExpenses.ActivityItem = activeCost
                    ' The item's parent project item is looked up through a status view filtered
                    ' on that parent ID. Its Code is then compared with the phase.
                    Dim varParent As Int64 = activeCost2.PCProjectCostItem.PCProjectItemParentID
                    Dim strSQL As New PCProjectStatusViews
                    strSQL.Query.Filters.Add(New Filter("PCProjectItemID", Sage.Common.Data.FilterOperator.Equal, New Sage.Common.Data.DbKey(varParent)))
                    LastErrorPosition2 = "AddExpenseRecord Stage 4 " & line.RowNumber
                    Dim childrowPROJItem As PCProjectStatusView = strSQL.First
                    ' If the parent row exists but has a different code, the loop moves on to the
                    ' next child. Only a missing parent row aborts straight away.
                    If IsNothing(childrowPROJItem) = False Then

                        If childrowPROJItem.Code = elineP.PePhaseFilter Then

                            ' With a phase, PCProjectItemID is set to the parent (phase) item's
                            ' ID. Without one, it is set to the cost item's own ID.
                            elineP.PCProjectItemID = childrowPROJItem.PCProjectItemID

                            variableActivityItem = activeCost

                            variableActivityItemFound = True
                            Exit For

                        End If

                    Else
                        'error no match for the phase
                        ErrorText = "Cannot find Phase '" & elineP.PePhaseFilter & "' and Project Item '" & elineP.PeProjectItem & "' combination"
                        Return False

                    End If

                Else

                    LastErrorPosition2 = "AddExpenseRecord Stage 5 " & line.RowNumber
                    Dim activeCost2 As TimesheetAndExpenses.ActivityItem = activeCost

                    elineP.PCProjectItemID = activeCost2.PCProjectCostItem.PCProjectItemID
                    variableActivityItem = activeCost
                    variableActivityItemFound = True

                    Exit For

                End If

            End If

        Next

        Dim expenseCatGroup As ExpenseCategoryGroup
        ' An expense group is optional. When one is given, it is only checked for existence here,
        ' and the group actually stored is replaced later by the item's parent category.
        If elineP.PeExpenseGroup <> "" Then

            expenseCatGroup = acc.curDB.jobCosting.expense.expenseCat.getObjByCode(elineP.PeExpenseGroup)

            If IsNothing(expenseCatGroup) Then

                ErrorText = "Invalid Expense Group '" & elineP.PeExpenseGroup & "'"
                Return False
            End If

        End If


        'now I need the expense item group
        LastErrorPosition2 = "AddExpenseRecord Stage 6 " & line.RowNumber

        ' A line whose project item, or project item and phase pair, never matched fails here with
        ' a message that includes the phase when one was given.
        If variableActivityItemFound = False Then
            If elineP.PePhaseFilter <> "" Then
                ErrorText = "No match for Project '" & elineP.PeProjectCode & "' and Project Item'" & elineP.PeProjectItem & "' with Phase '" & elineP.PePhaseFilter & "'"
                Return False
            Else
                ErrorText = "No match for Project '" & elineP.PeProjectCode & "' and Project Item'" & elineP.PeProjectItem & "'"
                Return False
            End If

        End If

        LastErrorPosition2 = "AddExpenseRecord Stage 7 " & line.RowNumber
        Dim expenseCatItemParentID As Int64 = 0


        Dim variabeleExpenseCategItem As ExpenseCategoryItem
        Dim variabeleExpenseCategItemID As Int64 = 0
        ' The codes are upper-cased before the item lookup. The fallback description built later
        ' uses these upper-cased forms.
        elineP.PeExpenseGroup = UCase(elineP.PeExpenseGroup)
        elineP.PeExpenseItem = UCase(elineP.PeExpenseItem)

        LastErrorPosition2 = "AddExpenseRecord Stage 8 " & line.RowNumber

        ' The item is looked up by group and item code together. An empty group yields the shorter
        ' "Invalid Expense Code" message when the lookup fails.
        variabeleExpenseCategItem = acc.curDB.jobCosting.expense.expenseItem.getObjByCode(elineP.PeExpenseGroup, elineP.PeExpenseItem, ErrorText)

        If IsNothing(variabeleExpenseCategItem) Then

            If elineP.PeExpenseGroup <> "" Then

                ErrorText = "Invalid Expense Code '" & elineP.PeExpenseItem & "' and Expense Group combination '" & elineP.PeExpenseGroup & "'"

            Else

                ErrorText = "Invalid Expense Code '" & elineP.PeExpenseItem & "'"

            End If

            Return False

        Else

            ' The stored category group always comes from the found item's ParentCategoryID, so
            ' group and item cannot disagree on the record.
            expenseCatGroup = acc.CurDB.jobCosting.expense.expenseCat.getObjByID(variabeleExpenseCategItem.ParentCategoryID)

        End If

        '' first, we need to create a new record in the transaction
        LastErrorPosition2 = "AddExpenseRecord Stage 92 " & line.RowNumber

        ' AddNew creates the record inside the sheet's ClaimRecords collection, so it is saved
        ' with the sheet in PostTransaction.
        Dim expRecCollect As Sage.Accounting.TimesheetAndExpenses.ExpenseRecord _
            = DirectCast(expenseSheetCoordinator.ExpenseClaimSheet.ClaimRecords.AddNew, Sage.Accounting.TimesheetAndExpenses.ExpenseRecord)

        expRecCollect.DateIncurred = elineP.PeExpDate
        expRecCollect.Date = elineP.PeExpDate

        ' Without narrative, the description is built from the header reference and the codes. For
        ' example, Ref "R1", group "TRAVEL" and item "MILES" give "R1: TRAVEL:MILES".
        If elineP.PeNarative <> "" Then

            expRecCollect.Description = elineP.PeNarative

        Else

            expRecCollect.Description = Ref & ": " & elineP.PeExpenseGroup & ":" & elineP.PeExpenseItem

        End If

        expRecCollect.ClaimActivityGroup = LineactivityGroup
        expRecCollect.ClaimActivityItem = variableActivityItem
        expRecCollect.ClaimCategoryGroup = expenseCatGroup
        expRecCollect.ClaimCategoryItem = variabeleExpenseCategItem

        LastErrorPosition2 = "AddExpenseRecord Stage 10 " & line.RowNumber

        ' Unit-based items take only a quantity from PeQty. The amount fields and tax override are
        ' ignored for them.
        If expRecCollect.ClaimCategoryItem.IsUnitBased Then
            'do qty; and rate ----rate must be held in the mileage rate..

            expRecCollect.Quantity = CDec(elineP.PeQty)

        Else
            ' With the override off, the tax rate comes from the item's tax code and tax is
            ' calculated from PeGross.
            If settings.SW_taxOverideIsON = False Then

                LastErrorPosition2 = "AddExpenseRecord Stage 11 " & line.RowNumber

                Dim txrate As Double = CType(variabeleExpenseCategItem.TaxCode.TaxRate, Double)

                If expRecCollect.ClaimCategoryItem.IsUnitBased Then
                    'GOOD do qty; and rate ----rate must be held in the mileage rate..

                Else

                    Dim calcTAX As Decimal = CDec(acc.CurDB.vat.calculateInclusiveVAT(elineP.PeGross, txrate))

                    ' Tax is written only for a non-zero rate on a base-currency sheet. Otherwise
                    ' only the gross is set.
                    If txrate <> 0 And curObj.ThisIsBaseCurrency = True Then

                        expRecCollect.GrossAmount = CDec(elineP.PeGross)


                        expRecCollect.TaxAmount = calcTAX


                    Else


                        expRecCollect.GrossAmount = CDec(elineP.PeGross)


                    End If

                End If

            Else
                'else Manual override -----
                'we will have to set both

                expRecCollect.GrossAmount = CDec(elineP.PeNet + elineP.PeManTax)
                ' The manual override sets gross as net plus tax and takes the tax from the line.
                ' For example, PeNet 100 and PeManTax 20 give gross 120 and tax 20.
                expRecCollect.TaxAmount = CDec(elineP.PeManTax)

            End If

        End If

        LastErrorPosition2 = "AddExpenseRecord Stage 12 " & line.RowNumber
        ' The line's boolean becomes the library's Yes/No receipt status.
        If elineP.PeReceiptAtt Then
            expRecCollect.ReceiptAttached = Sage.Accounting.Contracts.TimesheetsAndExpenses.ExpenseReceiptAttachedStatusEnum.Yes
        Else
            expRecCollect.ReceiptAttached = Sage.Accounting.Contracts.TimesheetsAndExpenses.ExpenseReceiptAttachedStatusEnum.No
        End If

        elineP = Nothing

        Return True

    End Function


    ''' <summary>
    ''' Fills the sheet's supplier, cash book or nominal account according to the claimant's payment
    ''' method. It clears the account fields the chosen method does not use, and sets a currency
    ''' only while the sheet is still new.
    ''' </summary>
    Public Sub SetPaymentDetails(ByVal expenseSheetCoordinator As Sage.Accounting.TimesheetAndExpenses.ExpenseSheetCoordinator)


        Select expenseSheetCoordinator.ExpenseClaimSheet.PaymentMethod
            ' For a supplier account, the supplier ID is the primary key of the claimant's
            ' supplier detail, and the new sheet takes that supplier's currency.
            Case PaymentMethodEnum.SupplierAccount
                expenseSheetCoordinator.ExpenseClaimSheet.PLSupplierAccountID =
                    Convert.ToInt64(CType(expenseSheetCoordinator.ClaimantSupplierDetail, PersistableBusinessObject).PrimaryKey)
                expenseSheetCoordinator.ExpenseClaimSheet.CBAccountID = Sage.Common.Data.DbKey.Null


                ' IsNew limits the currency defaulting to sheets not yet saved, which is always
                ' the case for a sheet created by PostTransaction.
                If CType(expenseSheetCoordinator.ExpenseClaimSheet, PersistableBusinessObject).IsNew Then
                    Dim objPL As Sage.Accounting.PurchaseLedger.Supplier = SupplierFactory.Factory.Fetch(
                        expenseSheetCoordinator.ExpenseClaimSheet.PLSupplierAccountID)

                    expenseSheetCoordinator.ExpenseClaimSheet.Currency =
                        FinancialCurrencyFactory.Factory.Fetch(CType(objPL, Sage.Accounting.TradeLedger.Trader).SYSCurrencyID)
                End If

            ' For a cash book payment with the cash book enabled, a bank account is chosen. When
            ' the cash book is disabled, the nominal account reference of the default nominal bank
            ' is used instead.
            Case PaymentMethodEnum.Cashbook
                If expenseSheetCoordinator.CashBookEnabled = True Then

                    ' When the coordinator's default bank is a new, unsaved object, the first bank
                    ' with an overseas currency type is used instead.
                    If CType(expenseSheetCoordinator.DefaultBank, PersistableBusinessObject).IsNew Then
                        Dim allOverseasBanks As Sage.Accounting.CashBook.Banks =
                            BanksFactory.Factory.FetchBanksWithCurrencyType(BankAccountCurrencyTypeEnum.OverseasCurrencyType)

                        expenseSheetCoordinator.ExpenseClaimSheet.CBAccountID = allOverseasBanks(0).PrimaryKey.GetDbKey()


                    Else
                        expenseSheetCoordinator.ExpenseClaimSheet.CBAccountID = expenseSheetCoordinator.DefaultBank.PrimaryKey.GetDbKey()

                    End If


                    ' A new sheet takes its chosen bank's currency, or the base currency when no
                    ' bank account object is set.
                    If CType(expenseSheetCoordinator.ExpenseClaimSheet, PersistableBusinessObject).IsNew Then

                        If expenseSheetCoordinator.ExpenseClaimSheet.CBAccount Is Nothing Then
                            expenseSheetCoordinator.ExpenseClaimSheet.Currency = FinancialCurrencyFactory.Factory.GetBaseCurrency()
                        Else
                            Dim objCB As Sage.Accounting.CashBook.Bank = expenseSheetCoordinator.ExpenseClaimSheet.CBAccount
                            expenseSheetCoordinator.ExpenseClaimSheet.Currency = _
                                FinancialCurrencyFactory.Factory.Fetch(objCB.AccountSYSCurrencyID)
                        End If

                    End If
                Else
                    expenseSheetCoordinator.ExpenseClaimSheet.NominalAccountNumber = _
                        expenseSheetCoordinator.DefaultNominalBank.NominalSpecification.Reference
                End If
                ' The supplier is cleared for every cash book case, whether or not the cash book
                ' is enabled.
                expenseSheetCoordinator.ExpenseClaimSheet.PLSupplierAccountID = Sage.Common.Data.DbKey.Null

            ' These methods use neither a supplier nor a bank, so both IDs are cleared and a new
            ' sheet defaults to base currency.
            Case PaymentMethodEnum.None, PaymentMethodEnum.PayRoll, PaymentMethodEnum.BACS

                expenseSheetCoordinator.ExpenseClaimSheet.CBAccountID = Sage.Common.Data.DbKey.Null
                expenseSheetCoordinator.ExpenseClaimSheet.PLSupplierAccountID = Sage.Common.Data.DbKey.Null
                If CType(expenseSheetCoordinator.ExpenseClaimSheet, PersistableBusinessObject).IsNew Then
                    expenseSheetCoordinator.ExpenseClaimSheet.Currency = FinancialCurrencyFactory.Factory.GetBaseCurrency()
                End If

        End Select


    End Sub


    ''' <summary>
    ''' Claim-level input read by PostTransaction.
    ''' </summary>
    Public Class headerClass

        Public PeHWorksNumber As String = ""
        Public PeHDate As Date = Sage.Common.Clock.Today
        Public PeHReferance As String = ""
        ''' <summary>
        ''' Only 2 is treated differently (Submitted). Every other value posts as Saved.
        ''' </summary>
        Public PeHStatus As Int64 = 0
        Public PeHCurrency As String = ""
        Public PeHChequeNo As String = ""

    End Class
    ''' <summary>
    ''' Per-line input. Which amount fields are read depends on the AddExpenseRecord branch: PeQty
    ''' for unit-based items, PeGross when the override is off, and PeNet with PeManTax when it is
    ''' on.
    ''' </summary>
    Public Class lineClass

        Public PeProjectCode As String = ""
        Public PeProjectItem As String = ""
        ''' <summary>
        ''' May be supplied directly or derived from a "project/phase" style PeProjectCode.
        ''' </summary>
        Public PePhaseFilter As String = ""
        Public PeNarative As String = ""
        Public PeExpDate As Date = Sage.Common.Clock.Today
        Public PeExpenseGroup As String = ""
        Public PeExpenseItem As String = ""
        Public PeQty As Double = 1
        Public PeGross As Double = -1
        Public PeNet As Double = -1
        Public PeManTax As Double = -1
        Public PeReceiptAtt As Boolean = True

        ''' <summary>
        ''' Output filled by AddExpenseRecord with the matched project or phase item ID.
        ''' </summary>
        Public PCProjectItemID As Int64 = 0
        ''' <summary>
        ''' Used only to tag the stage markers in AddExpenseRecord.
        ''' </summary>
        Public RowNumber As Long = 0


    End Class

    Public Class settingsClass

        ''' <summary>
        ''' Chooses between calculated tax from the item's tax code and the manual net-plus-tax
        ''' amounts on each line.
        ''' </summary>
        Public SW_taxOverideIsON As Boolean = False

    End Class

    ''' <summary>
    ''' Payment method names mirroring the methods SetPaymentDetails handles, with None meaning no
    ''' value was sent in.
    ''' </summary>
    Enum targetExpPaymentMeth
        None 'nothing sent in
        Cashbook
        BACS
        Payroll
        SupplierAccount

    End Enum
    ''' <summary>
    ''' Claim status codes. Submitted = 2 matches the status value PostTransaction treats as a
    ''' submission.
    ''' </summary>
    Enum targetExpStatusRec
        none = -1 'nothing sent in
        Draft = 0
        Saved = 1
        Submitted = 2
        Rejected = 3 'Failed
        Authorised = 4
        Posted = 5
        Complete = 6
    End Enum


End Class
