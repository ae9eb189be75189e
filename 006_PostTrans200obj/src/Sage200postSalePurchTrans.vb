' Builds a sales or purchase transaction from a header and an ordered set of lines, then posts it
' into Sage 200. It picks one of several posting routines from the header's transaction type, and
' can add stock adjustment lines before posting and post a follow-up adjustment after it. Callers
' must call init before addLine or PostTransaction, because init creates the header those methods
' read and clears the line store and its counter. ConvertSOToInvoice posts an existing sales order
' through Sage's invoice coordinator while holding a record lock. SOSelectCustomerAndDoHeader
' copies header fields onto a sales order. Both methods write a stage label to LastErrorPosition2
' as they go, recording the last step reached.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports GenericParsing
Imports Sage.Common.Syndication
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing
Imports Sage.ObjectStore
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Threading
Imports Sage.Accounting.Common
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.SOP


Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon



    ''' <summary>
    ''' Cleared by init and handed to the adjustment poster once the main posting succeeds.
    ''' </summary>
    Public PostedRef As String = ""
    Public PostedNo As Object = ""
    ''' <summary>
    ''' Kept by init; when it is True, init also switches the shared exception handler to silent
    ''' mode.
    ''' </summary>
    Public silent As Boolean = False

    ''' <summary>
    ''' Replaced with a fresh instance by init; addLine and PostTransaction dereference it, so init
    ''' has to run first.
    ''' </summary>
    Public header As headerClass

    ''' <summary>
    ''' Called by PostTransaction only when header.andAdjust is True and the main posting succeeded,
    ''' so it must refer to an object in that case.
    ''' </summary>
    Public PIA_SIA_PostAdjustmentObj As Sage200ImportTransPIA_SIA_PostAdjustment

    Public settings As New settingsClass
#Region "constructors"


    ''' <summary>
    ''' Resets the object for a new transaction: a new header, no lines, and LineCount back to 0 so
    ''' line keys restart at "0". Passing False does not call anything to leave silent mode if an
    ''' earlier call entered it.
    ''' </summary>
    Public Sub init(Optional silent_ As Boolean = False)

        PostedRef = ""
        PostedNo = ""
        header = Nothing
        header = New headerClass
        LineCount = 0
        Me.lines.Clear()
        Me.silent = silent_
        If silent_ Then acc.exceptionHandler.setSilent()

    End Sub
#End Region


    Public SW_AllowPOoverMaxQtyLevels As Boolean = False
    Public SW_ReadStockDescriptionFromSheet As Boolean = False


    ''' <summary>
    ''' Keyed by the string form of LineCount at insertion, so keys run "0", "1", "2" in the order
    ''' lines were added.
    ''' </summary>
    Public lines As New Dictionary(Of String, lineClass)
    Public LineCount As Long = 0

    ''' <summary>
    ''' A line with a blank warehouse takes the header's warehouse. Because init clears both the
    ''' dictionary and the counter, and each add increments the counter, keys do not repeat and
    ''' Dictionary.Add does not throw. For example, three adds after init give keys "0", "1" and
    ''' "2". The method always returns True and never writes DataErrorText.
    ''' </summary>
    Public Function addLine(ByVal line As lineClass, ByRef DataErrorText As String) As Boolean

        If line.TLWarehouse = "" Then line.TLWarehouse = header.THWarehouse
        lines.Add(LineCount.ToString, line)
        LineCount += 1
        Return True

    End Function



    ''' <summary>
    ''' Alternating code and description pairs in one comma-separated string, for example "ST"
    ''' followed by "Standard"; it holds eight pairs.
    ''' </summary>
    Public Function GetListOfLineTypes() As String

        Return "ST,Standard,FT,FreeText,FG,FreeTextWithGoods,FS,FreeTextService,FN,FreeNone,AC,AdditionalChargeLine,CI,Comment INV/ORD,CO,Comment Picking"

    End Function


    ''' <summary>
    ''' Returns False with a message when no account code is set. Otherwise it routes to a posting
    ''' routine by header.transType. A type with no matching Case leaves the result False. The third
    ''' argument passed to postIt_SI, SI_2017_postIt and postIt_PI is True for SC, SCM, SOC, PC and
    ''' POC. The fourth is True for SOB, SOC, POB and POC.
    ''' </summary>
    Public Function PostTransaction(ByRef DataErrorText As String, SW_UseSage200InvoiceModule As Boolean) As Boolean
        Dim PostTransaction_ As Boolean = False

        If header.THAccCode = "" Then
            DataErrorText = "Please Set account"
            PostTransaction_ = False
        Else
            ' Adjustment lines are added before dispatch so they are posted with the rest of the
            ' lines. If adding them fails, the method returns at once and the cache reset further
            ' down is skipped.
            If header.andAdjust AndAlso Not AddStockAdjustmentLines(DataErrorText) Then Return False

            Select Case header.transType

                Case Is = Sage200SalePurchType.SPOA
                    PostTransaction_ = postIt_SR("SPOA", DataErrorText, True)
                Case Is = Sage200SalePurchType.SR

                    ' A return uses the allocating routine only when the second spare text field
                    ' holds a value.
                    If header.THSpareText(1) <> "" Then
                        PostTransaction_ = postIt_SRAndAllocate("SR", DataErrorText, False)
                    Else
                        PostTransaction_ = postIt_SR("SR", DataErrorText, False)
                    End If

                Case Is = Sage200SalePurchType.SQ
                    PostTransaction_ = postIt_SQ("SQ", DataErrorText, False)
                Case Is = Sage200SalePurchType.SP
                    PostTransaction_ = postIt_SQ("SP", DataErrorText, True)

                Case Is = Sage200SalePurchType.SO, Sage200SalePurchType.SSO
                    PostTransaction_ = postIt_SO("SO", DataErrorText, False)
                Case Is = Sage200SalePurchType.SSI
                    PostTransaction_ = postIt_SO("SO", DataErrorText, True)

                Case Is = Sage200SalePurchType.SIM
                    PostTransaction_ = SI_2017_postIt("SI", DataErrorText, False, False)
                ' SW_UseSage200InvoiceModule only affects SI, SIA and SC; SIM and SCM always go to
                ' SI_2017_postIt.
                Case Is = Sage200SalePurchType.SI, Sage200SalePurchType.SIA
                    If SW_UseSage200InvoiceModule Then
                        PostTransaction_ = SI_2017_postIt("SI", DataErrorText, False, False)
                    Else
                        PostTransaction_ = postIt_SI("SI", DataErrorText, False, False)
                    End If
                Case Is = Sage200SalePurchType.SCM
                    PostTransaction_ = SI_2017_postIt("SC", DataErrorText, True, False)
                Case Is = Sage200SalePurchType.SC
                    If SW_UseSage200InvoiceModule Then
                        PostTransaction_ = SI_2017_postIt("SC", DataErrorText, True, False)
                    Else
                        PostTransaction_ = postIt_SI("SC", DataErrorText, True, False)
                    End If


                Case Is = Sage200SalePurchType.SOB
                    PostTransaction_ = postIt_SI("SOB", DataErrorText, False, True)
                Case Is = Sage200SalePurchType.SOC
                    PostTransaction_ = postIt_SI("SOC", DataErrorText, True, True)

                Case Is = Sage200SalePurchType.PO, Sage200SalePurchType.PSO
                    PostTransaction_ = postIt_PO("PO", DataErrorText)

                Case Is = Sage200SalePurchType.PI, Sage200SalePurchType.PIA
                    PostTransaction_ = postIt_PI("PI", DataErrorText, False, False)
                Case Is = Sage200SalePurchType.PC
                    PostTransaction_ = postIt_PI("PC", DataErrorText, True, False)

                Case Is = Sage200SalePurchType.POB
                    PostTransaction_ = postIt_PI("POB", DataErrorText, False, True)
                Case Is = Sage200SalePurchType.POC
                    PostTransaction_ = postIt_PI("POC", DataErrorText, True, True)

            End Select
            ' The adjustment is posted only after a successful main posting, using the PostedRef
            ' left by it. Its return value is ignored, so the method's result reflects only the
            ' main posting.
            If PostTransaction_ AndAlso header.andAdjust Then PIA_SIA_PostAdjustmentObj.PostTransaction(DataErrorText, PostedRef, header.IsCustomer)
            ' Runs after every attempted posting, whether it succeeded or failed, once an account
            ' code was present.
            acc.curDB.ResetCacheSoft()
        End If
        Return PostTransaction_
    End Function


    ''' <summary>
    ''' Returns True once the posting has run. If the report fails after posting, this still
    ''' returns True.
    ''' </summary>
    Public Function ConvertSOToInvoice(ByVal DocumentNo As Long) As Boolean

        ' Each stage label overwrites the previous one, so after an error LastErrorPosition2 shows
        ' the last stage reached.
        LastErrorPosition2 = "ConvertSOToInvoice Stage 1"
        Dim succeeded As Boolean = False
        Dim postingSucceed = False

        ' ---------------------------------------------------------------------------
        ' Define variables.
        ' ---------------------------------------------------------------------------
        Dim sopOrderUpdateCoordinator As SOPPostInvCredCoordinator = New SOPPostInvCredCoordinator()
        Dim orderLock As ActiveLock = Nothing
        LastErrorPosition2 = "ConvertSOToInvoice Stage 2"
        ' The filter below matches DocumentNo against the number padded to ten digits, so 4521 is
        ' searched as "0000004521".
        Dim sopOrders As New SOPOrders


        ' ---------------------------------------------------------------------------
        ' Find the sales order by its document number
        ' ---------------------------------------------------------------------------
        sopOrders.Query.Filters.Add(New Sage.ObjectStore.Filter("DocumentNo", Format(DocumentNo, "0000000000")))
        Dim sopOrder As SOPOrder = Nothing

        ' ---------------------------------------------------------------------------
        ' Attain the record lock
        ' ---------------------------------------------------------------------------
        LastErrorPosition2 = "ConvertSOToInvoice Stage 3"

        Try
            ' The lock is taken inside the Try, so an error while locking is caught by the
            ' handlers below.
            sopOrder = sopOrders.First
            ' The lock stays held through population, posting and the report, and is released
            ' after the Try block.
            orderLock = Sage.Accounting.Application.Lock(sopOrder)

            ' ---------------------------------------------------------------------------
            ' Populate the selector with the sales orders.
            ' ---------------------------------------------------------------------------
            LastErrorPosition2 = "ConvertSOToInvoice Stage 4"
            ' SingleDocument restricts the coordinator to the one order whose number is set next.
            sopOrderUpdateCoordinator.SelectorType = SOPPostInvCredSelectorTypeEnum.SingleDocument

            ' We just want to select our single invoice or credit note.
            sopOrderUpdateCoordinator.SingleDocumentNo = sopOrder.DocumentNo

            ' ---------------------------------------------------------------------------
            ' Populate the invoice and credit note items.
            ' ---------------------------------------------------------------------------
            LastErrorPosition2 = "ConvertSOToInvoice Stage 5"
            ' Must run before PostInvoiceCredits; the items it builds are also the data source for
            ' the report below.
            sopOrderUpdateCoordinator.PopulateInvoiceCreditItems()

            ' ---------------------------------------------------------------------------
            ' Post invoices and credit notes
            ' ---------------------------------------------------------------------------
            LastErrorPosition2 = "ConvertSOToInvoice Stage 6"
            sopOrderUpdateCoordinator.PostInvoiceCredits()
            ' Any exception before this point leaves postingSucceed False, so the method returns
            ' False.
            postingSucceed = True

            ' ---------------------------------------------------------------------------
            ' Show the batch report.
            ' ---------------------------------------------------------------------------
            LastErrorPosition2 = "ConvertSOToInvoice Stage 7"
            ' The report lists the coordinator's posted items and is shown on screen.
            Dim batchReport As Sage.Accounting.Reporting.Report = Sage.Accounting.Application.ReportingService.CreateReport()

            batchReport.CatalogSourceName = "SOP_POSTINGS_5303"
            batchReport.CatalogDataSource = sopOrderUpdateCoordinator.InvoiceCreditItems

            ' Setup the report that is used.
            LastErrorPosition2 = "ConvertSOToInvoice Stage 8"
            batchReport.FileName = "SOP\\SOP Posted Invoices and Credit Notes Report.report"
            batchReport.OutputMode = Sage.Accounting.Reporting.OutputModeEnum.Screen
            batchReport.Run()
            postingSucceed = True

        Catch ex As Sage.Accounting.Exceptions.Ex20277Exception
            ' Each handler shows the error to the user instead of rethrowing, so callers only see
            ' the Boolean result.
            Sage.MMS.ExceptionMessageBox.Show(ex)

        Catch ex As Sage.Accounting.Exceptions.Ex20278Exception
            Sage.MMS.ExceptionMessageBox.Show(ex)

        Catch ex As Sage.Accounting.Exceptions.Ex20354Exception
            Sage.MMS.ExceptionMessageBox.Show(ex)

        Catch ex As Sage.ObjectStore.ObjectStoreException
            Sage.MMS.ExceptionMessageBox.Show(ex)

        Catch sle As Sage.Accounting.Exceptions.SageLockViolationException
            Sage.MMS.ExceptionMessageBox.Show(sle)

        Catch repex As Sage.Common.Exceptions.ReportingException
            MsgBox(repex.Message, , "Failed to Generate Report")

        Catch ex As Exception
            Sage.Common.Exceptions.ExceptionManager.HandleUnexpectedException(ex)
        Finally
        End Try

        ' Unlock the orders being posted.
        If Not orderLock Is Nothing Then
            ' Disposing the lock releases the order. This runs whether or not posting threw, and
            ' is skipped only if the lock was never obtained.
            orderLock.Dispose() : orderLock = Nothing
        End If

        ' The return value mirrors postingSucceed.
        If (postingSucceed) Then
            ' Work out what we posted.
            Dim postedMsg As String = "Invoices & Credit Notes have been posted successfully."
            If (sopOrderUpdateCoordinator.SelectorType = SOPPostInvCredSelectorTypeEnum.SingleDocument) Then
                postedMsg = "Invoices have been posted successfully."
            ElseIf (sopOrderUpdateCoordinator.SelectorType = SOPPostInvCredSelectorTypeEnum.CreditNotes) Then
                postedMsg = "Credit Notes have been posted successfully."
            End If


            succeeded = True
        End If

        Return succeeded
    End Function

    ''' <summary>
    ''' Fills a sales order header from the header fields before any lines are added. sopOrder is
    ''' declared as Object, so with Option Strict Off its members are resolved at run time. Returns
    ''' False with DataErrorText when the customer code is unknown, when an invoice address is given
    ''' for a customer that is not a cash account, or when the currency code is unknown.
    ''' </summary>
    Private Function SOSelectCustomerAndDoHeader(sopOrder As Object, sopLedger As SOPLedger, ByRef DataErrorText As String) As Boolean

        Dim obj As Customer

        ' Set the customer code ( Also assigns default nominal code for order header level )
        obj = acc.curDB.customer.getObjByCode(header.THAccCode)

        LastErrorPosition2 = "SOSelectCustomer sage 1"

        If IsNothing(obj) Then
            DataErrorText = "Cannot find customer '" & header.THAccCode & "'"
            Return False
        Else

            sopOrder.Customer = obj


            ' When the ledger does not generate numbers, the manual document reference is used;
            ' otherwise a temporary number is assigned.
            If sopLedger.Setting.AutoGenOrderReturnNos = False Then
                sopOrder.DocumentNo = header.THManDocRef

            Else
                sopOrder.DocumentNo = TemporaryDocumentNumberManager.GetNextTemporaryDocumentNumber
            End If

            LastErrorPosition2 = "SOSelectCustomer sage 2"
            ' -999 marks "not supplied". Both the discount percent and the discount days test
            ' THSetDisc, so THSetDays is used only when THSetDisc was supplied; otherwise both
            ' come from the customer.
            If header.THSetDisc <> -999 Then sopOrder.SettlementDiscPercent = header.THSetDisc Else sopOrder.SettlementDiscPercent = obj.EarlySettlementDiscountPercent
            If header.THSetDisc <> -999 Then sopOrder.SettlementDiscountDays = header.THSetDays Else sopOrder.SettlementDiscountDays = obj.EarlySettlementDiscountDays


            LastErrorPosition2 = "SOSelectCustomer sage 3"
            ' A blank priority falls back to the customer's order priority.
            If header.THOrderPriority <> "" Then sopOrder.Priority = header.THOrderPriority Else sopOrder.Priority = obj.OrderPriority

            ' A separate delivery address is used when any of the delivery name, email or first
            ' address line is given.
            If header.THDelName <> "" Or header.THDelEmailAddress <> "" Or header.THDelAdd1 <> "" Then
                LastErrorPosition2 = "SOSelectCustomer sage 4"
                sopOrder.UseInvoiceAddress = False

                With sopOrder.SOPDocDelAddress
                    ' THDelName is used when supplied, otherwise THPostalName.
                    If header.THDelName <> "" Then .PostalName = header.THDelName Else .PostalName = header.THPostalName
                    .AddressLine1 = header.THDelAdd1
                    .AddressLine2 = header.THDelAdd2
                    .AddressLine3 = header.THDelAdd3
                    .AddressLine4 = header.THDelAdd4
                    ' City and County are set only when segmented addresses are in use; otherwise
                    ' the four address lines carry the whole address.
                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                        .City = header.THDelCity
                        .County = header.THDelCounty
                    End If
                    LastErrorPosition2 = "SOSelectCustomer sage 5"
                    .PostCode = header.THDelPostcode
                    .Country = header.THDelCountry
                    .Contact = header.THDelContact
                    .EmailAddress = header.THDelEmailAddress
                    .FaxNo = header.THDelFaxNo
                    .TelephoneNo = header.THDelTelephoneNo
                End With
            End If

            ' Supplying an invoice name or first line turns the order into a cash account order
            ' with its own invoice address. Update is called before the address is filled in.
            If header.THInvName <> "" Or header.THInvAdd1 <> "" Then
                LastErrorPosition2 = "SOSelectCustomer sage 6"
                sopOrder.Update()

                With sopOrder.CashAcctInvoiceAddress

                    Try
                        ' Setting CashAccount throws for a customer that is not a cash account;
                        ' the exception is turned into a data error and the method stops.
                        sopOrder.CustomerType = CustomerAccountTypeEnum.CashAccount
                    Catch ex As Exception
                        DataErrorText = "Customer '" & header.THAccCode & "' is not a CASH account"
                        Return False
                    End Try

                    LastErrorPosition2 = "SOSelectCustomer sage 7 "

                    ' The invoice address always takes THPostalName, unlike the delivery address,
                    ' which prefers THDelName.
                    .PostalName = header.THPostalName
                    .AddressLine1 = header.THInvAdd1
                    .AddressLine2 = header.THInvAdd2
                    .AddressLine3 = header.THInvAdd3
                    .AddressLine4 = header.THInvAdd4
                    If acc.curDB.sysSettings.UseSegmentedAddress Then
                        .City = header.THINVCity
                        .County = header.THINVCounty
                    End If


                    LastErrorPosition2 = "SOSelectCustomer sage 8"
                    .PostCode = header.THINVPostcode
                    .Country = header.THINVCountry
                End With
            End If

            ' A blank currency code leaves sopOrder.Currency as it already stands.
            If header.THCurrencyCode <> "" Then
                LastErrorPosition2 = "SOSelectCustomer sage 9"

                Dim currencyToUse As FinancialCurrency

                currencyToUse = acc.curDB.currency.getObjByISOcode(header.THCurrencyCode)

                If IsNothing(currencyToUse) Then
                    DataErrorText = "Cannot find currency '" & header.THCurrencyCode & "'"
                    Return False
                Else
                    LastErrorPosition2 = "SOSelectCustomer sage 10"
                    sopOrder.Currency = currencyToUse
                End If
            End If
            LastErrorPosition2 = "SOSelectCustomer sage 11"
            ' -999 means no rate was supplied, and the order's existing exchange rate is kept.
            If header.THExchangeRate <> -999 Then sopOrder.ExchangeRate = header.THExchangeRate

            LastErrorPosition2 = "SOSelectCustomer sage 12"
            sopOrder.CustomerDocumentNo = header.THCustRef
            LastErrorPosition2 = "SOSelectCustomer Set THCustRef2 to '" & header.THCustRef2 & "' " & header.THAccCode
            ' The external reference is cut to its first 20 characters, so a 25-character
            ' reference loses its last 5.
            sopOrder.ExternalReference = Left(header.THCustRef2, 20)

            LastErrorPosition2 = "SOSelectCustomer sage 13"
            ' 1 January 1900 marks an unset date; the document date then becomes the current date
            ' and time.
            If header.THTransDate = DateSerial(1900, 1, 1) Then sopOrder.DocumentDate = Now Else sopOrder.DocumentDate = header.THTransDate

            LastErrorPosition2 = "SOSelectCustomer sage 14"
            ' An unset delivery date copies the document date set above.
            If header.THDueDelDate = DateSerial(1900, 1, 1) Then sopOrder.RequestedDeliveryDate = sopOrder.DocumentDate Else sopOrder.RequestedDeliveryDate = header.THDueDelDate

            LastErrorPosition2 = "SOSelectCustomer sage 15"
            ' The promised date falls back to the document date in the same way as the requested
            ' date.
            If header.THPromDelDate = DateSerial(1900, 1, 1) Then sopOrder.PromisedDeliveryDate = sopOrder.DocumentDate Else sopOrder.PromisedDeliveryDate = header.THPromDelDate


            ' Set the default warehouse ( can be overridden at line level ) 
            If header.THWarehouse <> "" Then sopOrder.Warehouse = acc.curDB.stock.lookup.location.getObjByCode(header.THWarehouse)

            Return True
        End If
    End Function


End Class
