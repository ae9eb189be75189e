' Turns a text transaction code into a typed transaction kind and a set of behaviour flags on a
' header, and defines the per-line record used for sales and purchase postings. SetType must run
' first: it stores transType and the flags, and GetTransTypeName and GetTransDueDateName only read
' transType back to produce display text. The flags tell other header code whether the document is
' customer-side, uses the invoice, order-module or service layout, is an order, needs a due date
' calculated, is a simple payment or receipt, or also adjusts stock. lineClass carries one line's
' values, and setLineType fills its line type from a short text prefix.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports Sage.Accounting

Partial Public Class Sage200postSalePurchTrans

    Inherits Sage200postCommon

 
    Partial Public Class headerClass

        ''' <summary>
        ''' Gives a readable label for the current transType, so the result reflects whatever
        ''' SetType last stored. PurchINV and PurchCRN share values with PI and PC, so they return
        ''' the same labels as those.
        ''' </summary>
        Public Function GetTransTypeName() As String
            Select Case transType
                Case Sage200SalePurchType.PC
                    GetTransTypeName = "Purchase Credit"
                Case Sage200SalePurchType.PI
                    GetTransTypeName = "Purchase Invoice"
                Case Sage200SalePurchType.PIA
                    GetTransTypeName = "Purchase Invoice + Adjust Stock"
                Case Sage200SalePurchType.PO
                    GetTransTypeName = "Purchase Order"
                Case Sage200SalePurchType.PSO
                    GetTransTypeName = "Purchase Service Order"
                Case Sage200SalePurchType.SC
                    GetTransTypeName = "Sales Credit"
                Case Sage200SalePurchType.SPOA
                    GetTransTypeName = "Sales Payment On Account"
                Case Sage200SalePurchType.SR
                    GetTransTypeName = "Sales Receipt"
                Case Sage200SalePurchType.SI
                    GetTransTypeName = "Sales Invoice"
                Case Sage200SalePurchType.SIM
                    GetTransTypeName = "Sales Invoice Module"
                Case Sage200SalePurchType.SCM
                    GetTransTypeName = "Sales Credit Module"
                Case Sage200SalePurchType.SIA
                    GetTransTypeName = "Sales Invoice + Adjust Stock"
                Case Sage200SalePurchType.SO
                    GetTransTypeName = "Sales Order"
                Case Sage200SalePurchType.SSO
                    GetTransTypeName = "Sales Service Order"
                Case Sage200SalePurchType.SSI
                    GetTransTypeName = "Sales Service Invoice"
                Case Sage200SalePurchType.SOB
                    GetTransTypeName = "Sales Opening Bal"
                Case Sage200SalePurchType.SOC
                    GetTransTypeName = "Sales Opening Bal Credit"
                Case Sage200SalePurchType.SP
                    GetTransTypeName = "Proforma"
                Case Sage200SalePurchType.SQ
                    GetTransTypeName = "Sales Quote"
                Case Sage200SalePurchType.POB
                    GetTransTypeName = "Purchase Opening Bal"
                Case Sage200SalePurchType.POC
                    GetTransTypeName = "Purchase Opening Bal Credit"
                ' Reached for none, GRN and RRO, which have no label here. It is also reached
                ' before SetType has succeeded, since transType is then none.
                Case Else
                    GetTransTypeName = "#INVALID"
            End Select

        End Function
        ''' <summary>
        ''' Picks the caption for the header's date field. Quotes, proformas, sales and purchase
        ''' orders, service orders and sales service invoices get "Delivery", and every other type
        ''' gets "Due". For example, PI gives "Due" and SSO gives "Delivery".
        ''' </summary>
        Public Function GetTransDueDateName() As String
            Select Case transType
                Case Sage200SalePurchType.SQ, Sage200SalePurchType.SP, Sage200SalePurchType.SO, Sage200SalePurchType.PO, Sage200SalePurchType.SSO, Sage200SalePurchType.PSO, Sage200SalePurchType.SSI
                    GetTransDueDateName = "Delivery"
                Case Else
                    GetTransDueDateName = "Due"
            End Select

        End Function





        ''' <summary>
        ''' Returns True and records the code only for the twenty-one codes listed, and returns
        ''' False for anything else. The text must match a case label exactly, so "SI" is accepted.
        ''' </summary>
        Public Function SetType(ByVal TransTyep As String) As Boolean

            ' Only these six flags are cleared on entry. StockCanBeAllocated, IsServiceLayout,
            ' andAdjust and andAdjustIN are only ever set to True in this method, so they keep
            ' whatever value they held before the call.
            IsCustomer = False
            IsOrderInvoiceModule = False
            IsInvoiceLayout = False
            IsOrder = False
            isDueDateCalculate = False
            SimplePaymnetOrReceipt = False

            Select Case TransTyep
                Case "SOB"
                    transType = Sage200SalePurchType.SOB

                    IsCustomer = True
                    IsInvoiceLayout = True
                    isDueDateCalculate = True

                Case "SOC"
                    transType = Sage200SalePurchType.SOC

                    IsCustomer = True
                    IsInvoiceLayout = True
                    isDueDateCalculate = True


                Case "SQ"
                    transType = Sage200SalePurchType.SQ

                    IsCustomer = True



                Case "SP"
                    transType = Sage200SalePurchType.SP

                    IsCustomer = True

                Case "SO"
                    transType = Sage200SalePurchType.SO

                    IsCustomer = True
                    ' Sales orders are the only case that sets both IsOrder and
                    ' IsOrderInvoiceModule together with StockCanBeAllocated. SSO does the same
                    ' but also selects the service layout.
                    StockCanBeAllocated = True

                    IsOrderInvoiceModule = True
                    IsOrder = True


                Case "SSO"
                    transType = Sage200SalePurchType.SSO

                    IsCustomer = True
                    StockCanBeAllocated = True

                    IsServiceLayout = True
                    IsOrderInvoiceModule = True
                    IsOrder = True


                ' SSI uses the service layout like SSO but sets neither IsOrder nor
                ' IsOrderInvoiceModule.
                Case "SSI"
                    transType = Sage200SalePurchType.SSI

                    IsCustomer = True
                    StockCanBeAllocated = True

                    IsServiceLayout = True

                Case "SI"
                    transType = Sage200SalePurchType.SI

                    IsCustomer = True
                    IsInvoiceLayout = True
                    isDueDateCalculate = True

                Case "SIM"
                    transType = Sage200SalePurchType.SIM

                    IsCustomer = True
                    StockCanBeAllocated = True
                    IsOrderInvoiceModule = True

                    isDueDateCalculate = True

                Case "SCM"
                    transType = Sage200SalePurchType.SCM

                    IsCustomer = True
                    StockCanBeAllocated = True
                    IsOrderInvoiceModule = True
                    isDueDateCalculate = True

                Case "SR"
                    transType = Sage200SalePurchType.SR

                    IsCustomer = True
                    IsInvoiceLayout = True

                    isDueDateCalculate = True

                    ' SR and SPOA are the only types marked as simple payments or receipts. Both
                    ' also use the invoice layout and calculate a due date.
                    SimplePaymnetOrReceipt = True

                Case "SPOA"
                    transType = Sage200SalePurchType.SPOA

                    IsCustomer = True
                    IsInvoiceLayout = True
                    isDueDateCalculate = True

                    SimplePaymnetOrReceipt = True

                Case "SIA"
                    transType = Sage200SalePurchType.SIA

                    IsCustomer = True
                    IsInvoiceLayout = True

                    isDueDateCalculate = True
                    ' SIA differs from SI only by requesting a stock adjustment. PIA below also
                    ' sets andAdjustIN, which no sales code sets.
                    andAdjust = True

                Case "SC"
                    transType = Sage200SalePurchType.SC

                    IsCustomer = True
                    IsInvoiceLayout = True
                    isDueDateCalculate = True

                Case "PO"
                    transType = Sage200SalePurchType.PO

                    ' Purchase orders set only the order-module flag. Unlike sales orders, they do
                    ' not set IsOrder, IsCustomer or StockCanBeAllocated.
                    IsOrderInvoiceModule = True

                Case "PSO"
                    transType = Sage200SalePurchType.PSO

                    IsOrderInvoiceModule = True

                    IsServiceLayout = True

                Case "PI"
                    transType = Sage200SalePurchType.PI

                    IsInvoiceLayout = True
                    isDueDateCalculate = True

                Case "PIA"
                    transType = Sage200SalePurchType.PIA

                    IsInvoiceLayout = True
                    isDueDateCalculate = True

                    andAdjust = True
                    andAdjustIN = True

                Case "PC"
                    transType = Sage200SalePurchType.PC

                    IsInvoiceLayout = True
                    isDueDateCalculate = True

                Case "POB"
                    transType = Sage200SalePurchType.POB

                    IsInvoiceLayout = True
                    isDueDateCalculate = True


                Case "POC"
                    transType = Sage200SalePurchType.POC

                    IsInvoiceLayout = True
                    isDueDateCalculate = True


                ' An unknown code resets transType to none and leaves transTypeTxtCode unchanged.
                ' The flags cleared at the top therefore stay False.
                Case Else

                    transType = Sage200SalePurchType.none
                    SetType = False
                    Exit Function
            End Select

            ' Keeps the caller's original text code, and this runs only after a recognised code
            ' has set transType.
            transTypeTxtCode = TransTyep ' GDPR multicompany 

            SetType = True


        End Function

       
    End Class


    ''' <summary>
    ''' Members without an explicit value each take the previous value plus one. That makes SQ 1, PI
    ''' 12, PC 13 and RRO 23, so inserting a member shifts the numbers of every later member.
    ''' </summary>
    Public Enum Sage200SalePurchType
        none = 0
        SQ
        SP
        SO
        SI
        SIM
        SC
        SCM
        SR
        SOB
        SOC
        PO
        PI
        PC
        POB
        POC
        SSO 'sales service ordre
        PSO 'purchase Service Ordre
        SSI 'sales Service Invoice

        SIA
        PIA 'purchase invoice with Adjust stock
        SPOA 'payment on account
        GRN 'goods received
        RRO 'returns
        ' The purchase names the sales line code tests.
        PurchINV = PI
        PurchCRN = PC
    End Enum


    ''' <summary>
    ''' Holds one transaction line as plain public fields with defaults. Numeric fields default to
    ''' zero, text to empty strings and the line type to Standard, apart from TlQtyAlloc and the two
    ''' date fields.
    ''' </summary>
    Public Class lineClass


        Public TLuserDefinableLinesBand1 As zUserDefinables
        Public TLuserDefinableLinesBand2 As zUserDefinables
        Public TLuserDefinableLinesBand3 As zUserDefinables
        Public TLuserDefinableLinesBand4 As zUserDefinables

        Public TLStock As String = ""
        Public RowNumber As Long = 0
        ''' <summary>
        ''' Declared without a type, so under Option Strict Off it is an Object that starts out
        ''' holding an empty string.
        ''' </summary>
        Public TLPartRef = ""
        Public TLFulfilment As Sage200lineForfillType = Sage200lineForfillType.none
        Public TLQty As Decimal = 0
        Public TLQtyForAdjustment As Decimal = 0
        ''' <summary>
        ''' Starts at -999 rather than 0 like the other quantities, so code reading it can tell an
        ''' untouched value from a real zero.
        ''' </summary>
        Public TlQtyAlloc As Decimal = -999
        Public TLDesc As String = ""
        Public TLTaxCode As String = ""
        Public TLTaxManTotAmount As Decimal = 0
        Public TLTaxIsOveriddenManually As Boolean = False
        Public TaxRate As Double = 0

        Public TLTotIncluOfTax As Decimal = 0
        Public netOnInvoiceLine As Decimal = 0
        Public TLQtyMul As Decimal = 0

        Public TLUnitPrice As Decimal = 0     'what actually is at first

        Public TLUnitPriceForAdjustment As Decimal = 0

        Public TLDiscPerc As Decimal = 0
        Public TLCostPrice As Decimal = 0
        Public TLWarehouse As String = ""
        Public TLBin As String = ""


        Public TLUOM As String = ""

        Public TLNom As String = ""
        Public TLCC As String = ""
        Public TLDep As String = ""
        Public TLNomDbKey As Long = 0
        ''' <summary>
        ''' VB array bounds are upper indices, so this holds 21 entries, indices 0 to 20. Unlike the
        ''' scalar text fields, each entry starts as Nothing rather than an empty string.
        ''' </summary>
        Public TLAnal(20) As String
        Public TLProject As String = ""
        Public TLCostCode As String = ""
        Public TLPhaseFilter As String = ""  'DESC PHASE ['RH3 - INSTALLATION]
        Public TLPickListComment As String = "" 'comments text
        Public TLDispatchListComment As String = "" 'comments text

        Public TLSOPLineType As Sage200SopPopType = Sage200SopPopType.Standard
        Public TLAdditionaChargeType As String = ""
        Public TLReqDelDate As Date = DateSerial(1900, 1, 1)
        Public TLPromDelDate As Date = DateSerial(1900, 1, 1)
        ''' <summary>
        ''' Each spare array has five entries, indices 0 to 4. The bit, number and date slots are
        ''' typed as strings too.
        ''' </summary>
        Public TLSpareText(4) As String
        Public TLSpareBit(4) As String
        Public TLSpareNumber(4) As String
        Public TLSpareDate(4) As String

        ''' <summary>
        ''' Each RoundingError amount pairs by name with a hasRoundingErrors flag below.
        ''' TLTHPayAmt's pair is the only one not tied to a field declared in this class.
        ''' </summary>
        Public TLTaxCalculation_RoundingError As Double = 0
        Public TLUnitPrice_RoundingError As Double = 0
        Public TLTaxManTotAmount_RoundingError As Double = 0
        Public TLTotIncluOfTax_RoundingError As Double = 0
        Public TLTHPayAmt_RoundingError As Double = 0

        Public hasRoundingErrors_TLTaxCalculation As Boolean = False
        Public hasRoundingErrors_TLUnitPrice As Boolean = False
        Public hasRoundingErrors_TLTaxManTotAmount As Boolean = False
        Public hasRoundingErrors_TLTotIncluOfTax As Boolean = False

        Public hasRoundingErrors_TLTHPayAmt As Boolean = False

        Public SerBat As New Sage200PostSerialBatch

        Public TLCalcTaxAmount As Double = 0




        ''' <summary>
        ''' Only the first two characters are examined, after upper-casing, so "st", "ST" and
        ''' "Standard" all give Standard, and "FG-extra" gives FreeTextWithGoods.
        ''' </summary>
        Public Function setLineType(ByVal t As String) As Boolean
            Select Case UCase(Left(t, 2))
                Case "ST"
                    TLSOPLineType = Sage200SopPopType.Standard
                Case "FG"
                    TLSOPLineType = Sage200SopPopType.FreeTextWithGoods
                Case "FS"
                    TLSOPLineType = Sage200SopPopType.FreeTextAsService
                Case "FN"
                    TLSOPLineType = Sage200SopPopType.FreeTextConfirmationNotRequired
                Case "AC"
                    TLSOPLineType = Sage200SopPopType.AdditionalChargeLine
                Case "CI"
                    TLSOPLineType = Sage200SopPopType.CommentINV_ORD
                Case "CO"
                    TLSOPLineType = Sage200SopPopType.CommentPicking
                ' An unrecognised prefix returns False without touching TLSOPLineType, so the line
                ' keeps its earlier type, which is Standard on a new line.
                Case Else
                    Return False
            End Select
            Return True
        End Function


    End Class


    ''' <summary>
    ''' Values are explicit, so they do not shift when members are reordered, and no member uses 1.
    ''' setLineType is the only code shown that assigns these values to a line.
    ''' </summary>
    Public Enum Sage200SopPopType
        Standard = 0  'Stock item or nominal item on an order or invoice. 
        FreeTextWithGoods = 2  'Free text line on an order or invoice and goods are be shipped during the transaction entry process.
        FreeTextAsService = 3  'Free text line on an order or invoice and goods are not shipped during the transaction entry process
        FreeTextConfirmationNotRequired = 4  'Free text line on an order or invoice on a pick list or dispatch list.
        AdditionalChargeLine = 5  'An additional charge line.
        CommentINV_ORD = 6  'Comment
        CommentPicking = 7  'Comment on a pick list or dispatch list.

    End Enum

    ''' <summary>
    ''' Holds how a line is fulfilled, stored in lineClass.TLFulfilment, which starts as none (0)
    ''' until set.
    ''' </summary>
    Public Enum Sage200lineForfillType
        none = 0
        FromStock = 1
        SupplierViaWarehouse = 2
        DiectToCustomer = 3

    End Enum

End Class
