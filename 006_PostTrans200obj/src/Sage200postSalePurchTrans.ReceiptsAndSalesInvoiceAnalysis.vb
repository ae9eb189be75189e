' Posts customer receipts to the Sage 200 sales ledger and fills in the analysis on sales invoice
' and credit note objects. postIt_SRAndAllocate finds one outstanding customer transaction that
' matches the header and allocates the receipt to it. postIt_SR posts through PostIt_SIReceipt
' without naming a target transaction. Both take the account, bank, references, date and amount
' from the shared header and build a Sage200postSalePayment that does the posting. The other
' routines fill a document being built: its nominal analysis lines, up to twenty analysis codes
' and one project revenue analysis item per project record.
Imports System.Math
Imports System.Collections.Generic
Imports Microsoft.VisualBasic

Imports System.Data.SqlClient
Imports Sage.Accounting.Common
Imports Sage.Accounting.Financials
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.ProjectCosting.Integration
Imports System.Text.RegularExpressions
Imports PostTrans200obj.Sage200Import_TransReceipts
Imports Sage.Accounting.TaxModule
Imports zUserDefinables
Imports Sage.Accounting.Accounts
Imports Sage.Accounting.BatchReports


Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon


    ''' <summary>
    ''' Returns False when the account or bank code is missing, when no outstanding item matches, or
    ''' when posting fails, with the reason in DataErrorText. It returns True when the receipt posts
    ''' and is allocated, and also when THPayValue is zero, in which case nothing is posted.
    ''' </summary>
    Public Function postIt_SRAndAllocate(ByVal PreFix As String, ByRef DataErrorText As String, ByVal Post_PaymentOnAccount As Boolean) As Boolean

        '-----------------------------------------------------------
        ' Posts SRin, as an invoice and allocates it correctly
        '-----------------------------------------------------------
        postIt_SRAndAllocate = False

        ' Set before any work so an error raised further on is reported against this posting and
        ' prefix.
        Globals.LastErrorPosition = "postIt_SR : Posting " & PreFix


        ' A zero payment value skips all matching and posting and falls through to return True.
        If header.THPayValue <> 0 Then
            'we have the payment value and we now need to mark it as allocated to the SI

            'Specify A/c code for the ledger:
            If (header.THAccCode = "") Then
                ' Both code checks run before the matcher or any transaction object is created, so
                ' an early return leaves nothing open.
                DataErrorText = "No account code to match to"
                postIt_SRAndAllocate = False
                Exit Function
            End If

            If (header.THBankAcc = "") Then
                DataErrorText = "No THBankAcc code to define bank account"
                postIt_SRAndAllocate = False
                Exit Function
            End If

            Dim matcher As New Sage200Import_TransReciptsMatcher
            ' The tolerance and match field are set here as defaults; the match field can be
            ' switched below from the header's first spare text.
            matcher.outStandingTrans.matchTolerance = Sage200Import_TransReciptsMatcher.outStandingTransClass.matchToleranceEnum.ExactAndLess
            matcher.outStandingTrans.matchByValue = Sage200Import_TransReciptsMatcher.outStandingTransClass.matchByValueEnum.ref

            'only get outstanding invoices ...
            matcher.outStandingTrans.CurrencyIDFilter_List = acc.curDB.customer.getObjByCode(header.THAccCode).SYSCurrencyID & ","
            ' Loads the account's outstanding items after the tolerance, match field and currency
            ' filter have been set on the matcher.
            matcher.GetOutStandingBills(Me.header.THAccCode)

            Dim transReceiptsClass As New Sage200Import_TransReceipts

            ' The transaction is started before the receipt line is built and before the match is
            ' attempted.
            transReceiptsClass.StartTransaction()
            Dim tranlinex As New transLinesObj

            Dim ref As String = ""
            With tranlinex
                ' The first spare text field carries both the match selector and the reference
                ' passed to findTrans.
                ref = header.THSpareText(1)
                ' The code that ExtractCode returns, using "=" as separator, is upper-cased, so
                ' "ref2" and "REF2" both pick ref2. Any other value keeps the ref default.
                Select Case UCase(Globals.Tools.Text.ExtractCode(ref, True, "="))
                    Case "REF"
                        matcher.outStandingTrans.matchByValue = Sage200Import_TransReciptsMatcher.outStandingTransClass.matchByValueEnum.ref
                    Case "REF2"
                        matcher.outStandingTrans.matchByValue = Sage200Import_TransReciptsMatcher.outStandingTransClass.matchByValueEnum.ref2
                End Select
                .TLAcCode = header.THAccCode
                .TLPaymentDate = header.THTransDate
                .TLPayment = header.THPayValue
                .TLRef = header.THPayRef
                .SP_INTERNAL_REF = header.THCustRef2
                .SP_DETAILS = "Sales Recipt"
                ' The allocation amount is the whole payment value, so the full receipt goes to
                ' the matched item.
                .allocateAmount = header.THPayValue
            End With
            ' Only this one line is ever added, under key 1, so the allocation lists built below
            ' hold one entry each.
            transReceiptsClass.transLines.Add(1, tranlinex)

            Dim outstandingItem As Sage200Import_TransReciptsMatcher.outStandingTransClass.outStandingTransLine = Nothing
            ' The lookup uses the reference, the account and the payment amount. With the
            ' ExactAndLess tolerance that amount is the bound on the match.
            outstandingItem = matcher.outStandingTrans.findTrans(ref, tranlinex.TLAcCode, tranlinex.TLPayment)

            If IsNothing(outstandingItem) Then
                'don't post it.
                DataErrorText = "Cannot match '" & header.THPayValue & "' is it outstanding?"
                ' No payment is posted when nothing matches.
                Return False
            Else

                'found matching transaction
                'set some fields needed to allocate the payment
                With tranlinex
                    ' Currency and posted transaction ID come from the matched item, not from the
                    ' header, and the allocation lists below depend on them.
                    .TLCurrencyCode = outstandingItem.CurrencyCode
                    .SLPostedCustomerTranID = outstandingItem.SLPostedCustomerTranID
                    .CurrencyID = outstandingItem.CurrencyID
                End With

                'setup a payment object
                Dim payment As New Sage200postSalePayment

                'with the payment ALLOCATE to the SINV
                Dim allocateTo_SLPostedCustomerTranID_List As String = ""
                ' The two lists are comma-terminated and run in parallel. One line with
                ' transaction ID 5012 and value 250 gives "5012," and "250,".
                Dim amountToAllocate_List As String = ""


                'we only have one line in this case...
                For Each trans As KeyValuePair(Of Long, transLinesObj) In transReceiptsClass.transLines
                    allocateTo_SLPostedCustomerTranID_List &= trans.Value.SLPostedCustomerTranID & ","
                    amountToAllocate_List &= trans.Value.allocateAmount & ","
                Next
                With payment
                    .allocateTo_SLPostedCustomerTranID_List = allocateTo_SLPostedCustomerTranID_List
                    .amountToAllocate_List = amountToAllocate_List
                    .forceNominalPosting = False
                    ' This list holds two comma-separated entries: the matched item's currency
                    ' code, then the header's bank account.
                    .bankAccountCode_List = outstandingItem.CurrencyCode & "," & Me.header.THBankAcc
                    .custAccountCode = header.THAccCode
                    .Ref = Me.header.THPayRef
                    .Ref2 = Me.header.THCustRef2
                    .recieptDate = Me.header.THTransDate
                    Dim new_SORNum As Double = 0.0
                    Dim r As String = ""
                    ' The second argument is False here, while PostIt_SIReceipt passes its own
                    ' Post_PaymentOnAccount. On failure the payment's ErrorTxt becomes
                    ' DataErrorText.
                    If Not .PostPaymentransaction(new_SORNum, False) Then
                        r = .ErrorTxt
                        DataErrorText = r
                        Return False
                    Else
                        r = "RcURN:" & .Receipt_URN & " = " & new_SORNum

                        ' The posted reference is "SR" plus the receipt URN, so URN 784 gives
                        ' "SR784".
                        Me.PostedRef = "SR" & .Receipt_URN

                    End If


                End With
            End If


        End If
        ' Reached after a successful post or when the payment value was zero.
        postIt_SRAndAllocate = True

    End Function

    ''' <summary>
    ''' Posts the header payment as a receipt with allocation key 0, so no particular invoice is
    ''' targeted. A zero payment value posts nothing and returns True.
    ''' </summary>
    Public Function postIt_SR(ByVal PreFix As String, ByRef DataErrorText As String, ByVal Post_PaymentOnAccount As Boolean) As Boolean

        '-----------------------------------------------------------
        ' Posts SRin, as a generic receipt, does not allocate - invoice should be allocated
        '-----------------------------------------------------------
        postIt_SR = False

        Globals.LastErrorPosition = "postIt_SR : Posting " & PreFix


        If header.THPayValue <> 0 Then
            Dim tmpErrorTxt As String = ""
            ' On success the ByRef text holds the receipt reference; on failure it holds the error
            ' message.
            If Not Me.PostIt_SIReceipt(0, tmpErrorTxt, Post_PaymentOnAccount) Then
                DataErrorText = tmpErrorTxt
                Return False
            Else
                ' Both PostedRef and PostedNo receive the same "RC:" reference returned by
                ' PostIt_SIReceipt.
                PostedRef = tmpErrorTxt
                PostedNo = tmpErrorTxt
            End If
        End If
        postIt_SR = True


    End Function
    ''' <summary>
    ''' Returns False only when PostPaymentransaction fails. TransactionRef serves as both outputs:
    ''' the payment's error text on failure, or "RC:" plus the receipt URN on success.
    ''' </summary>
    Public Function PostIt_SIReceipt(ByVal SLPostedCustomerTranDbKey As Long, ByRef TransactionRef As String, ByVal Post_PaymentOnAccount As Boolean) As Boolean
        ' ===============================================================================================
        '  Procedure:   PostIt_SIReceipt
        ' ===============================================================================================

        Globals.LastErrorPosition2 = "PostIt_SIReceipt stage 10"

        ' The result starts as True and is cleared only in the failure branch below.
        PostIt_SIReceipt = True
        Dim newTran As New Sage200postSalePayment

        With newTran

            ' Single-entry, comma-terminated lists, the same format postIt_SRAndAllocate builds. A
            ' key of 0 gives "0,".
            .allocateTo_SLPostedCustomerTranID_List = SLPostedCustomerTranDbKey & ","
            .amountToAllocate_List = header.THPayValue & ","
            .forceNominalPosting = False

            ' The bank list and the single bank code are both passed; the payment object decides
            ' which account to use.
            .bankAccountCode_List = Me.header.THBankAccList
            .bankAccountCodeOveride = Me.header.THBankAcc   'to find an account based on other code
            ' An empty nominal list is passed to the payment object.
            .NomainlCodeIfNoCashBook_List = ""                  'payment posts to a nominal account if no cash book ....

            .custAccountCode = header.THAccCode

            ' The payment reference wins over the customer reference. Either is cut to its first
            ' 20 characters, and shorter values pass through unchanged.
            If Me.header.THPayRef <> "" Then
                .Ref = Left(Me.header.THPayRef, 20)
            Else
                .Ref = Left(Me.header.THCustRef, 20)
            End If

            ' The second reference is truncated to 20 characters in the same way.
            .Ref2 = Left(Me.header.THCustRef2, 20)
            ' 1 Jan 1900 is treated as "no date", and the receipt is then dated with the current
            ' date and time.
            If Me.header.THTransDate = DateSerial(1900, 1, 1) Then
                'no date on the SRIN
                .recieptDate = Now
            Else
                .recieptDate = Me.header.THTransDate
            End If

            Dim new_SORNum As Double = 0.0
            ' Post_PaymentOnAccount is passed straight through to the payment posting.
            If Not .PostPaymentransaction(new_SORNum, Post_PaymentOnAccount) Then
                TransactionRef = .ErrorTxt
                PostIt_SIReceipt = False
            Else
                ' A receipt URN of 784 gives "RC:784".
                TransactionRef = "RC:" & .Receipt_URN
            End If

        End With
        ' The payment object's reference is released after its result has been read.
        newTran = Nothing

        Globals.LastErrorPosition2 = "PostIt_SIReceipt DONE"

    End Function
    ''' <summary>
    ''' Copies TLAnal(1) to TLAnal(20) onto AnalysisCode1 to AnalysisCode20 of a late-bound line
    ''' object. Empty entries are skipped, which leaves the object's existing value in place.
    ''' </summary>
    Public Function setAnalysisCodes(ByRef LineLitem As Object, ByVal line As lineClass, ByRef DataErrorText As String) As Boolean
        ' Holds the index being processed, so the catch block can name the slot that failed.
        Dim TLAnal_Pos As Long = 0

        Try
            ' The position is updated before each read, so a failure on slot 7 is reported as "...
            ' in TLAnal7".
            TLAnal_Pos = 1
            If line.TLAnal(TLAnal_Pos) <> "" Then
                ' LineLitem is declared as Object, so the property is resolved at run time. A
                ' missing property throws, and the catch below handles it.
                LineLitem.AnalysisCode1 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 2
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode2 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 3
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode3 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 4
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode4 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 5
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode5 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 6
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode6 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 7
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode7 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 8
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode8 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 9
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode9 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 10
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode10 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 11
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode11 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 12
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode12 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 13
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode13 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 14
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode14 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 15
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode15 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 16
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode16 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 17
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode17 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 18
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode18 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 19
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode19 = line.TLAnal(TLAnal_Pos)
            End If

            TLAnal_Pos = 20
            If line.TLAnal(TLAnal_Pos) <> "" Then
                LineLitem.AnalysisCode20 = line.TLAnal(TLAnal_Pos)
            End If

            ' True only when all twenty slots were handled without an exception.
            Return True
        Catch ex As Exception
            ' The exception message and the failing slot go to DataErrorText, and the function
            ' returns False.
            DataErrorText = ex.Message & " in TLAnal" & TLAnal_Pos
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Attaches a project sales invoice analysis coordinator to the invoice object and adds one
    ''' revenue analysis item per project record, then validates each item. An empty project list
    ''' leaves the invoice untouched.
    ''' </summary>
    Private Sub SISet_Project_Analysis_Values(ByVal objSI As Object, ByVal ProjectList As Dictionary(Of String, projRec), ByVal DataErrorText As String, ByVal setAnaysisValues As Dictionary(Of String, Decimal))

        ' ===================================================================================================================
        ' applies common analysis to these lines
        ' ===================================================================================================================

        If ProjectList.Count > 0 Then
            Globals.LastErrorPosition2 = "SISet_Project_Analysis_ValuesCREDIT Stage 1 "

            'the analysis is shared between a project SI and SC line analysis created from, so attach to the SI/SC line analysis

            Globals.LastErrorPosition2 = "SISet_Project_Analysis_ValuesCREDIT Stage 2 "

            ' The coordinator is built from the invoice object itself, so its items belong to that
            ' invoice.
            Dim sl As PCProjectSalesInvoiceAnalysisCoordinator = PCProjectSalesInvoiceAnalysisCoordinatorFactory.Factory.CreateNew(objSI)

            sl.UseDetails = True

            ' The analysis heading is the invoice's instrument number.
            sl.TransactionAnalysisHeading = objSI.InstrumentNo

            For Each project As KeyValuePair(Of String, projRec) In ProjectList
                Dim projitem As PCProjectRevenueAnalysisItem = sl.ProjectAnalysisItems.AddNew


                Globals.LastErrorPosition2 = "SISet_Project_Analysis_ValuesCREDIT Stage 3 " & project.Value.THProject
                Dim pfProject As PCProjectItem = PCProjectFactory.Factory.Fetch(project.Value.THProject)
                ' The cost item is looked up by project and cost code, and its default expense
                ' nominal is the fallback used below.
                Dim pcostItem As PCProjectCostItem = Globals.acc.curDB.jobCosting.projectCostItem.getObj(project.Value.THProject, project.Value.THCostCode, "")
                projitem.Project = pfProject
                projitem.ProjectCostItem = pcostItem

                Globals.LastErrorPosition2 = "SISet_Project_Analysis_ValuesCREDIT Stage 4 " & project.Value.THProject
                ' Nominal choice: an empty TLNom uses the cost item's default. Otherwise a
                ' positive TLNomDbKey looks the nominal up by key, and failing that by nominal,
                ' cost centre and department.
                If project.Value.TLNom = "" Then
                    projitem.NominalSpecification = pcostItem.DefaultExpenseNominalCode
                Else
                    If project.Value.TLNomDbKey > 0 Then
                        Dim NomSpec As NominalSpecification
                        NomSpec = Globals.acc.curDB.gl.getObjNominalSpec(project.Value.TLNomDbKey)
                        projitem.NominalSpecification = NomSpec
                    Else
                        Dim NomSpec As NominalSpecification
                        NomSpec = Globals.acc.curDB.gl.getObjNominalSpec(project.Value.TLNom, project.Value.TLCC, project.Value.TLDep)
                        projitem.NominalSpecification = NomSpec
                    End If
                End If

                projitem.TaxCode = TaxCodeFactory.Factory.FetchExemptTaxCode

                ' Customer ABC01, project P100, cost code LAB and description "Install" give "SI /
                ' ABC01 / P100 / LAB / Install"; without a description the last part is left off.
                Dim transactionAnalysisText As String = String.Format("SI / {0} / {1} / {2}", objSI.customer.reference, pfProject.Code, project.Value.THCostCode)
                If project.Value.TLDesc <> "" Then
                    transactionAnalysisText &= " / " & project.Value.TLDesc
                End If

                projitem.Narrative = transactionAnalysisText

                projitem.Quantity = 1
                ' Each record posts as one unit whose goods value is the record's v.
                projitem.GoodsValue = project.Value.v

                ' The tax code looked up from TLTaxCode replaces the exempt code assigned a few
                ' lines earlier. The tax amount is taken from the record, not calculated.
                projitem.TaxCode = Globals.acc.curDB.vat.getObjByCode(project.Value.TLTaxCode)
                projitem.TaxAmount = project.Value.TLTaxAmount

                ' Each item is validated right after it is filled, before the next record is
                ' added.
                projitem.Validate()

            Next

        End If

    End Sub

    ''' <summary>
    ''' Same steps as the invoice version above, but it builds a sales credit note analysis
    ''' coordinator on the given object. Narratives still begin "SI /".
    ''' </summary>
    Private Sub SISet_Project_Analysis_ValuesCREDIT(ByVal objSI As Object, ByVal ProjectList As Dictionary(Of String, projRec), ByVal DataErrorText As String, ByVal setAnaysisValues As Dictionary(Of String, Decimal))

        ' ===================================================================================================================
        ' applies common analysis to these lines
        ' ===================================================================================================================

        If ProjectList.Count > 0 Then
            Globals.LastErrorPosition2 = "SISet_Project_Analysis_ValuesCREDIT Stage 1 "

            'the analysis is shared between a project SI and SC line analysis created from, so attach to the SI/SC line analysis

            Dim sl As PCProjectSalesCreditNoteAnalysisCoordinator = PCProjectSalesCreditNoteAnalysisCoordinatorFactory.Factory.CreateNew(objSI)

            Globals.LastErrorPosition2 = "SISet_Project_Analysis_ValuesCREDIT Stage 2 "

            sl.UseDetails = True

            sl.TransactionAnalysisHeading = objSI.InstrumentNo

            For Each project As KeyValuePair(Of String, projRec) In ProjectList
                Dim projitem As PCProjectRevenueAnalysisItem = sl.ProjectAnalysisItems.AddNew


                Globals.LastErrorPosition2 = "SISet_Project_Analysis_ValuesCREDIT Stage 3 " & project.Value.THProject
                Dim pfProject As PCProjectItem = PCProjectFactory.Factory.Fetch(project.Value.THProject)
                Dim pcostItem As PCProjectCostItem = Globals.acc.curDB.jobCosting.projectCostItem.getObj(project.Value.THProject, project.Value.THCostCode, "")
                projitem.Project = pfProject
                projitem.ProjectCostItem = pcostItem

                Globals.LastErrorPosition2 = "SISet_Project_Analysis_ValuesCREDIT Stage 4 " & project.Value.THProject
                ' The same three-way nominal choice as in the invoice version: cost item default,
                ' lookup by key, or lookup by nominal, cost centre and department.
                If project.Value.TLNom = "" Then
                    projitem.NominalSpecification = pcostItem.DefaultExpenseNominalCode
                Else
                    If project.Value.TLNomDbKey > 0 Then
                        Dim NomSpec As NominalSpecification
                        NomSpec = Globals.acc.curDB.gl.getObjNominalSpec(project.Value.TLNomDbKey)
                        projitem.NominalSpecification = NomSpec
                    Else
                        Dim NomSpec As NominalSpecification
                        NomSpec = Globals.acc.curDB.gl.getObjNominalSpec(project.Value.TLNom, project.Value.TLCC, project.Value.TLDep)
                        projitem.NominalSpecification = NomSpec
                    End If
                End If

                projitem.TaxCode = TaxCodeFactory.Factory.FetchExemptTaxCode

                ' The narrative is formatted in the same way as for invoices, for example "SI /
                ' ABC01 / P100 / LAB".
                Dim transactionAnalysisText As String = String.Format("SI / {0} / {1} / {2}", objSI.customer.reference, pfProject.Code, project.Value.THCostCode)
                If project.Value.TLDesc <> "" Then
                    transactionAnalysisText &= " / " & project.Value.TLDesc
                End If

                projitem.Narrative = transactionAnalysisText

                projitem.Quantity = 1
                projitem.GoodsValue = project.Value.v

                ' As in the invoice version, the looked-up tax code overrides the exempt code, and
                ' the record supplies the tax amount.
                projitem.TaxCode = Globals.acc.curDB.vat.getObjByCode(project.Value.TLTaxCode)
                projitem.TaxAmount = project.Value.TLTaxAmount

                projitem.Validate()

            Next

        End If

    End Sub

    ''' <summary>
    ''' Writes one source line onto the invoice's nominal analysis, adds the line's amount to
    ''' TotalNetValue, and copies the line's user-defined fields. It returns False with a message
    ''' when the nominal code cannot be resolved.
    ''' </summary>
    Private Function SIAddLines(ByVal prefixLine As String, _
                                ByVal objSI As Object, _
                                ByVal line As lineClass, _
                                ByVal LineCount As Long, _
                                ByRef DataErrorText As String, _
                                ByRef TotalNetValue As Decimal, _
           ByVal isBeingBookedToJobCosting As Boolean, ByVal setAnaysisValues As Dictionary(Of String, Decimal)) As Boolean


        Dim NomItmObj As Sage.Accounting.TradeLedger.NominalAnalysisItem

        Globals.LastErrorPosition2 = "SIAddLines Stage 1 " & prefixLine

        ' The net is unit price times quantity, so 2.5 × 4 gives 10.00. It is stored back on the
        ' line whether or not it is posted.
        Dim net As Decimal = line.TLUnitPrice * line.TLQty
        line.netOnInvoiceLine = net

        ' === The 1st NAI line will be created automatically by SIN. ===
        ' The 2nd onwards, we need to do an add new.

        If LineCount = 1 Then
            Globals.LastErrorPosition2 = "SIAddLines Stage 2 " & prefixLine
            ' The first call reuses the analysis item the invoice already holds at index 0; every
            ' later call appends a new one. Calls must therefore start with LineCount 1.
            NomItmObj = objSI.NominalAnalysisItems(0)
        Else
            Globals.LastErrorPosition2 = "SIAddLines Stage 10 " & prefixLine
            NomItmObj = objSI.NominalAnalysisItems.AddNew
        End If
        Dim NomSpec As NominalSpecification
        NomSpec = Globals.acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
        ' A nominal, cost centre and department combination that does not resolve stops the line
        ' with an error naming all three codes.
        If IsNothing(NomSpec) Then
            DataErrorText = prefixLine & "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
            Return False
        End If
        NomItmObj.NominalSpecification = NomSpec


        Globals.LastErrorPosition2 = "SIAddLines Stage 11 " & prefixLine

        'found it
        NomItmObj.Narrative = line.TLDesc

        ' Lines booked to job costing get a zero amount here, so they add nothing to TotalNetValue
        ' and their value is carried by the project analysis instead.
        If isBeingBookedToJobCosting Then
            NomItmObj.Amount = 0    'maybe force it to zero?
        Else
            NomItmObj.Amount = net
        End If
        ' TotalNetValue is ByRef and accumulates across calls. Two lines of 10.00 and 5.00 give
        ' 15.00, or 0 when both are booked to job costing.
        TotalNetValue += NomItmObj.Amount

        Globals.LastErrorPosition2 = "SIAddLines Stage 12 User Defined " & prefixLine

        'If we have  a list of extra fields setvalues
        If Not IsNothing(line.TLuserDefinableLinesBand1) Then
            ' Each user-defined entry writes its value into the analysis item field named by its
            ' SQLName.
            For Each item As KeyValuePair(Of String, userdefinedField) In line.TLuserDefinableLinesBand1.list
                Dim item_value As userdefinedField = item.Value
                Globals.LastErrorPosition2 = "SIAddLines Setting PostTrans tag '" & item.Key & "' which is defined as Sage 200 fieldname '" & item_value.SQLName & "' = " & item_value.fieldValue
                NomItmObj.Fields.Item(item_value.SQLName).Value = item_value.fieldValue
                item_value = Nothing
            Next
        End If

        Return True
    End Function
End Class
