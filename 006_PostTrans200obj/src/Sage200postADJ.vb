' Posts one Sage 200 stock adjustment line at a time, using a header shared by every line (type,
' account code, references, date) and a per-line record. init must run first, because header and
' line are Nothing until then; ResetLine replaces only the line, so several lines can be posted
' under one header. PostTransaction picks the route by type: a bin-to-bin transfer in
' postMovementLine when AI, AO, II or IO has a contra location, postLine for single in or out
' movements, and postLineProjectIssue for project issues. The posting routines retry after
' registering Sage warning exceptions as allowable on the movement object, and they report failure
' through the ByRef DataErrorText, which PostTransaction turns into its Boolean.
Option Strict Off
Option Explicit On

Imports Sage.Accounting
Imports Sage.Accounting.DataValidation
Imports Sage.Accounting.DocumentManagement
Imports Sage.ObjectStore
Imports Sage.Accounting.PersistentObjects
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.ProjectCosting.Views
Imports Sage.Accounting.Stock
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.Integration
Imports Sage.Accounting.UICustomerQuotationsOrders
Imports Sage.Accounting.Utils
Imports Sage.Accounting.Contracts

Partial Public Class Sage200postADJ
    Inherits Sage200postCommon


    'We use these variable passed as output for multiline adjustment

    Public PostedRef As String = ""
    ''' <summary>
    ''' Cleared together with PostedRef by both init and ResetLine.
    ''' </summary>
    Public PostedNo As Long = 0

    ''' <summary>
    ''' Read only by postLineProjectIssue: when True, a stock-below-zero exception is registered as
    ''' allowable and the issue is retried; when False, the line fails. postMovementLine allows this
    ''' warning whatever the flag says.
    ''' </summary>
    Public ignoreStockLevelBelowZeroException As Boolean = True
    ''' <summary>
    ''' Read only by postLineProjectIssue. When False, an insufficient free stock exception fails
    ''' the line with the same Stock Level Below Zero text as the flag above.
    ''' </summary>
    Public ignoreInsufficientFreeStockException As Boolean = True

    ''' <summary>
    ''' These are the values SetADJTypeName stores from two-letter codes. A new headerClass starts
    ''' at none, which matches no case in PostTransaction, so a header whose type was never set
    ''' posts nothing and reports success.
    ''' </summary>
    Public Enum Sage200ADJType As Integer
        none = 0    'Invalid

        adjIN = 1
        adjOUT = 2
        adjIntIN = 3
        adjIntOUT = 4
        adjFOCOUT = 5

        adjProjIssueOUT = 7

        adjRetGoodsOUT = 6

        ''' <summary>
        ''' SetADJTypeName accepts the code ST for this value, but PostTransaction always rejects it
        ''' and GetADJTypeName returns INVALID for it.
        ''' </summary>
        adjStkAdj = 11
        adjWO = 10
    End Enum

    ''' <summary>
    ''' Holds the values shared by all lines of one adjustment: the type, the customer code for FO
    ''' or supplier code for GR, two references and the date.
    ''' </summary>
    Public Class headerClass
        Public Function GetListOfTypes() As String
            ' Comma-separated pairs of code and description, appended to the invalid-type error
            ' messages.
            Return "AI,Adjustment In ,AO,Adjustment Out,II,Internal IN,IO,Internal OUT,FO,FOC OUT,PI,Project Issue,GR,Goods Return OUT,WO,Write Off"
        End Function

        ''' <summary>
        ''' With Option Strict Off the Object is converted to the enum at run time and no range
        ''' check is made, so a number outside the enum is stored unchecked. Always returns True.
        ''' </summary>
        Public Function SetType(OptionNunmber As Object) As Boolean
            THAdjType = OptionNunmber
            Return True
        End Function
        Public Function GetADJTypeName() As String
            ' Any value without a case here, including none and adjStkAdj, gives INVALID.
            Select Case THAdjType
                Case Sage200ADJType.adjFOCOUT
                    Return "FO - Free of charge OUT"
                Case Sage200ADJType.adjIN
                    Return "AI - Adjustment IN"
                Case Sage200ADJType.adjIntIN
                    Return "II - Internal Adjustment IN"
                Case Sage200ADJType.adjIntOUT
                    Return "IO - Internal Adjustment OUT"
                Case Sage200ADJType.adjOUT
                    Return "AO - Adjustment OUT"
                Case Sage200ADJType.adjProjIssueOUT
                    Return "PI - Project Issue OUT"
                Case Sage200ADJType.adjRetGoodsOUT
                    Return "GR - Goods Return OUT"
                Case Sage200ADJType.adjWO
                    Return "WO - Write Off"
                Case Else

                    Return "INVALID"
            End Select
        End Function


        Public Function IsContraColumnInUse() As Boolean
            Select Case THAdjType
                ' These types post without a contra location. PostTransaction reads TLContraLoc
                ' only for AI, AO, II and IO, so those types, and also none, answer True.
                Case Sage200ADJType.adjFOCOUT, Sage200ADJType.adjRetGoodsOUT, Sage200ADJType.adjProjIssueOUT, Sage200ADJType.adjWO, Sage200ADJType.adjStkAdj
                    Return False
            End Select
            Return True

        End Function
        ''' <summary>
        ''' True for the six outgoing types; AI, II, none and adjStkAdj give False.
        ''' </summary>
        Public Function IsOutMovement() As Boolean
            Select Case THAdjType
                Case Sage200ADJType.adjFOCOUT
                    Return True
                Case Sage200ADJType.adjIntOUT
                    Return True
                Case Sage200ADJType.adjOUT
                    Return True
                Case Sage200ADJType.adjProjIssueOUT
                    Return True
                Case Sage200ADJType.adjRetGoodsOUT
                    Return True
                Case Sage200ADJType.adjWO

                    Return True
            End Select
            Return False

        End Function
        ''' <summary>
        ''' Only the first two characters are matched, so a full description such as WO - Write Off
        ''' selects adjWO. On failure THAdjType keeps its previous value, and DataErrorText gets the
        ''' message with the type list.
        ''' </summary>
        Public Function SetADJTypeName(t As String, ByRef DataErrorText As String) As Boolean
            SetADJTypeName = True
            Select Case Left(t, 2)
                Case "AI" : THAdjType = Sage200ADJType.adjIN
                Case "AO" : THAdjType = Sage200ADJType.adjOUT
                Case "II" : THAdjType = Sage200ADJType.adjIntIN
                Case "IO" : THAdjType = Sage200ADJType.adjIntOUT
                Case "FO" : THAdjType = Sage200ADJType.adjFOCOUT
                Case "PI" : THAdjType = Sage200ADJType.adjProjIssueOUT
                Case "GR" : THAdjType = Sage200ADJType.adjRetGoodsOUT
                Case "WO" : THAdjType = Sage200ADJType.adjWO
                Case "ST" : THAdjType = Sage200ADJType.adjStkAdj
                Case Else
                    DataErrorText = "Invalid Stock Adjustment Type:" & Me.GetListOfTypes
                    Return False
            End Select
        End Function
        Public THAdjType As Sage200ADJType
        Public THaccCode As String = ""
        Public THTranRef As String = ""
        Public THTranRef2 As String = ""
        ''' <summary>
        ''' 1 January 1900 means no date was given: postMovementLine then uses Now, and
        ''' postLineProjectIssue uses the Sage clock's date.
        ''' </summary>
        Public THTransDate As Date = DateSerial(1900, 1, 1)

        Public _DataErrorText As Object = ""

    End Class
    ''' <summary>
    ''' Created by init and kept through ResetLine, so every line of a multiline adjustment shares
    ''' it.
    ''' </summary>
    Public header As headerClass


    ''' <summary>
    ''' Per-line data. ResetLine replaces it with a fresh instance, so no value carries over into
    ''' the next line.
    ''' </summary>
    Public Class lineClass
        Public TLStock As String = "" 'To get Costcode using TLstock in addrows_from_Products
        Public TLQty As Double = 0
        Public TLDetails As String = ""
        Public TLLoc As String = ""
        Public TLBin As String = ""
        Public TLBinSetAllocP As Long = 0
        Public TLBinSetPrim As Boolean = False
        ''' <summary>
        ''' A non-empty TLContraLoc turns AI, AO, II and IO into a bin-to-bin transfer between this
        ''' location and TLLoc/TLBin.
        ''' </summary>
        Public TLContraLoc As String = ""
        Public TLContraBin As String = ""
        Public TLCostPrice As Decimal = 0
        Public RowNumber As Long = 0
        Public TLProject As String = ""

        ''' <summary>
        ''' Code of the project cost item a project issue is booked to; several matches are narrowed
        ''' by TLPhaseFilter.
        ''' </summary>
        Public TLCostCode As String = ""
        ''' <summary>
        ''' When set, this is a cost group code, and only a cost item whose parent ID equals that
        ''' group's ID is accepted.
        ''' </summary>
        Public TLPhaseFilter As String = ""
        ''' <summary>
        ''' The posting routines call this only when the stock item is batch or serial traceable.
        ''' </summary>
        Public SerBat As New Sage200PostSerialBatch 'Serial /Batch items
        ''' <summary>
        ''' For WO lines this must pass the write-off category lookup's validation, or nothing is
        ''' posted.
        ''' </summary>
        Public TLWOCategory As String = ""
        ''' <summary>
        ''' Upper bound 20 gives 21 entries; postMovementLine maps entries 1 to 20 onto analysis
        ''' codes 1 to 20 and never reads entry 0. Unset entries are Nothing, which VB compares
        ''' equal to an empty string, so they are skipped.
        ''' </summary>
        Public TLAnal(20) As String

    End Class
    Public line As lineClass

    ''' <summary>
    ''' Discards any previous header as well as the line, so call it once per adjustment, before
    ''' filling the header.
    ''' </summary>
    Sub init()
        header = Nothing
        header = New headerClass
        line = Nothing
        line = New lineClass
        PostedRef = ""
        PostedNo = 0


    End Sub
    ''' <summary>
    ''' Keeps header, so the next line of the same adjustment can be filled and posted.
    ''' </summary>
    Sub ResetLine()
        line = Nothing
        line = New lineClass
        PostedRef = ""
        PostedNo = 0

    End Sub

    ''' <summary>
    ''' Returns True exactly when DataErrorText is still empty at the end, because the Boolean
    ''' results of the posting routines are not read. The FO and GR account checks return False
    ''' directly and skip the debug log; a type with no case here posts nothing and returns True.
    ''' </summary>
    Public Function PostTransaction(ByRef DataErrorText As String) As Boolean
        DataErrorText = ""
        Select Case Me.header.THAdjType
            Case Sage200ADJType.adjIN
                Dim ai As StockDiscoveryGoodsInMovementActivity
                With line
                    ' The contra bin is the source and TLLoc/TLBin the destination, since TLLoc
                    ' goes in as the incoming side. Example: TLLoc MAIN with TLContraLoc QC moves
                    ' the quantity from QC into MAIN.
                    If (.TLContraLoc <> "") Then
                        postMovementLine(.TLQty, .TLLoc, .TLBin, .TLContraLoc, .TLContraBin, DataErrorText)
                    Else
                        ai = New StockDiscoveryGoodsInMovementActivity
                        ' True marks the incoming direction, matching IsOutMovement being False
                        ' for AI; Nothing is passed because AI has no customer, supplier or
                        ' category.
                        postLine(True, ai, .TLQty, .TLLoc, .TLBin, DataErrorText, "AI", Nothing)
                    End If
                End With
                ' AI , done

            Case Sage200ADJType.adjOUT

                Dim a As StockGoodsOutMovementActivity
                With line
                    ' The sides are the reverse of AI: TLLoc is the outgoing side, so TLLoc MAIN
                    ' with TLContraLoc QC moves the quantity from MAIN into QC.
                    If (line.TLContraLoc <> "") Then
                        postMovementLine(.TLQty, .TLContraLoc, .TLContraBin, .TLLoc, .TLBin, DataErrorText)
                    Else
                        a = New StockGoodsOutMovementActivity
                        postLine(False, a, .TLQty, .TLLoc, .TLBin, DataErrorText, "AO", Nothing)

                    End If
                End With

            Case Sage200ADJType.adjIntIN
                Dim s As StockInternalReturnGoodsInMovementActivity
                With line
                    ' Same routing as AI: the contra bin is the source.
                    If (.TLContraLoc <> "") Then
                        postMovementLine(.TLQty, .TLLoc, .TLBin, .TLContraLoc, .TLContraBin, DataErrorText)
                    Else
                        s = New StockInternalReturnGoodsInMovementActivity
                        postLine(True, s, .TLQty, .TLLoc, .TLBin, DataErrorText, "II", Nothing)

                    End If
                End With


            Case Sage200ADJType.adjIntOUT

                Dim i1 As StockInternalGoodsOutMovementActivity
                With line
                    ' Same routing as AO: TLLoc is the source.
                    If (line.TLContraLoc <> "") Then
                        postMovementLine(.TLQty, .TLContraLoc, .TLContraBin, .TLLoc, .TLBin, DataErrorText)
                    Else
                        i1 = New StockInternalGoodsOutMovementActivity
                        postLine(False, i1, .TLQty, .TLLoc, .TLBin, DataErrorText, "IO", Nothing)

                    End If
                End With

            Case Sage200ADJType.adjFOCOUT
                With line


                    Dim focAct As New StockFOCGoodsOutMovementActivity
                    ' FO needs a customer. THaccCode must match one, and that customer object is
                    ' passed to postLine in place of Nothing.
                    Dim acc As Sage.Accounting.SalesLedger.Customer = Globals.acc.curDB.customer.getObjByCode(header.THaccCode)
                    If IsNothing(acc) Then
                        DataErrorText = "Invalid Customer Code " & header.THaccCode
                        Return False
                    Else
                        postLine(False, focAct, .TLQty, .TLLoc, .TLBin, DataErrorText, "FO", acc)
                    End If

                End With


            Case Sage200ADJType.adjProjIssueOUT
                With line
                    'This is absolutely equivalent to a proj adj
                    Dim act As New StockRecipientGoodsOutMovementActivity
                    ' Project issues ignore TLContraLoc; postLineProjectIssue reads the project,
                    ' cost code and phase filter from line itself.
                    postLineProjectIssue(.TLQty, .TLLoc, .TLBin, DataErrorText, "PI")

                End With
            Case Sage200ADJType.adjRetGoodsOUT

                With line


                    Dim goodsRetAct As New StockReturnGoodsOutMovement
                    ' GR needs a supplier: THaccCode must match one, or the method returns False
                    ' at once.
                    Dim suppr As Sage.Accounting.PurchaseLedger.Supplier = Globals.acc.curDB.supplier.getObjByCode(header.THaccCode)
                    If IsNothing(suppr) Then
                        DataErrorText = "Invalid Supplier Code " & header.THaccCode

                        Return False
                    Else
                        postLine(False, goodsRetAct, .TLQty, .TLLoc, .TLBin, DataErrorText, "GR", suppr)
                    End If


                End With
            Case Sage200ADJType.adjWO
                With line
                    Dim wrOffAct As New StockWriteOffMovementActivity
                    ' validate receives DataErrorText, so a rejected category leaves its message
                    ' there and nothing is posted. The category object looked up by name is what
                    ' postLine receives.
                    If Globals.acc.curDB.stock.lookup.adjWOcategories.validate(line.TLWOCategory, DataErrorText) Then
                        Dim wrOffCat As WriteOffCategory = Globals.acc.curDB.stock.lookup.adjWOcategories.getObjByName(line.TLWOCategory)

                        postLine(False, wrOffAct, .TLQty, .TLLoc, .TLBin, DataErrorText, "WO", wrOffCat)
                    End If

                End With
            Case Sage200ADJType.adjStkAdj
                ' ST passes SetADJTypeName but is rejected on every call here, with the list of
                ' valid codes.
                DataErrorText = "Invalid Stock Adjustment Type:" & header.GetListOfTypes
        End Select
        If DataErrorText = "" Then
            Return True
        Else
            If DebugProblem_Flg Then logDebugProblem_Flg(" ADJ PostTransaction(  DataErrorText = " & DataErrorText)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Posts one LocationMovementTransfer of line.TLStock from the OUT bin into the IN bin, using
    ''' the header's references and date. A failed lookup returns False. Once the retry loop is
    ''' entered the method returns True even if a catch stored a Sage error, so callers must check
    ''' DataErrorText.
    ''' </summary>
    Function postMovementLine(ByVal TLQty As Double, ByVal TLLocIN As String, ByVal TLBinIN As String, ByVal TLLocOUT As String, ByVal TLBinOUT As String, ByRef DataErrorText As String) As Boolean

        If DebugProblem_Flg Then logDebugProblem_Flg(" postMovementLine")

        Try
            Dim mvTransfer As New Sage.Accounting.Stock.LocationMovementTransfer
            With mvTransfer

                If DebugProblem_Flg Then logDebugProblem_Flg(" row:" & line.RowNumber & " line.TLStock = " & line.TLStock)
                ' The item code is read from line rather than taken as a parameter, so line must
                ' be filled before the call.
                Dim stockItem As StockItem = Globals.acc.curDB.stock.getObjByCode(line.TLStock, False)
                If IsNothing(stockItem) Then
                    DataErrorText = "Invalid Stock item"

                    Return False
                End If

                Dim CostPrice As Decimal = 0
                If Not IsNothing(stockItem.PreferredSupplier) Then CostPrice = stockItem.PreferredSupplier.CataloguePrice

                If DebugProblem_Flg Then logDebugProblem_Flg(" CostPrice = stockItem.PreferredSupplier.CataloguePrice " & CostPrice)

                Dim bLocQty As Double = 0
                Dim bLocAllocatedQty As Double = 0
                Dim bCostPrice As Decimal = 0
                Dim BinIN As Sage.Accounting.Stock.BinItem
                ' Both bins are resolved for the same stock item's database key. If either lookup
                ' returns Nothing, the line stops with an error before any transfer is set up.
                BinIN = Globals.acc.curDB.stock.lookup.location.bins.getObjByCode(stockItem.PrimaryKey.GetDbKey(), TLLocIN, TLBinIN, bLocQty, bLocAllocatedQty, bCostPrice)
                If IsNothing(BinIN) Then
                    'order line
                    DataErrorText = "Invalid Wharehouse/Bin item " & TLLocIN & " - " & TLBinIN

                    Return False
                End If
                Dim BinOUT As Sage.Accounting.Stock.BinItem
                BinOUT = Globals.acc.curDB.stock.lookup.location.bins.getObjByCode(stockItem.PrimaryKey.GetDbKey(), TLLocOUT, TLBinOUT, bLocQty, bLocAllocatedQty, bCostPrice)
                If IsNothing(BinOUT) Then
                    'order line
                    DataErrorText = "Invalid Contra Wharehouse/Bin item " & TLLocOUT & " - " & TLBinOUT
                    Return False
                End If

                Dim retry As Boolean
                ' Each pass sets every property, serial/batch allocation and analysis code on the
                ' same mvTransfer again and then posts it. Warnings registered on mvTransfer in
                ' earlier passes stay allowed, so each retry gets past the warnings allowed so
                ' far.
                Do
                    Try
                        .StockItem = stockItem
                        .LocationTo = BinIN
                        .LocationFrom = BinOUT

                        .TransferQuantity = TLQty


                        ' Now includes the time of day, unlike the date-only value used for
                        ' project issues.
                        If header.THTransDate = DateSerial(1900, 1, 1) Then
                            .TransferDate = Now
                        Else
                            .TransferDate = header.THTransDate

                        End If

                        ' Left cuts references to 20 characters and leaves shorter ones unchanged;
                        ' a 25-character reference keeps its first 20.
                        .Reference = Left(header.THTranRef, 20)
                        .SecondReference = Left(header.THTranRef2, 20)
                        ' Runs before Post on every pass. Batch items are allocated and serial
                        ' items deducted against the transfer quantity; other items skip this.
                        Select Case stockItem.TraceableType
                            Case TraceableTypeEnum.TraceableTypeBatch
                                line.SerBat.ADJ_doBatchItemsADJMovement(line.TLStock, mvTransfer, .TransferQuantity, DataErrorText, False)
                            Case TraceableTypeEnum.TraceableTypeSerial
                                line.SerBat.ADJ_DeductSerialItemsADJMovement(mvTransfer, .TransferQuantity, DataErrorText)
                        End Select

                        ' Only non-empty entries are assigned, so blank ones leave the transfer's
                        ' analysis codes untouched.
                        If line.TLAnal(1) <> "" Then
                            .AnalysisCode1 = line.TLAnal(1)
                        End If
                        If line.TLAnal(2) <> "" Then
                            .AnalysisCode2 = line.TLAnal(2)
                        End If

                        If line.TLAnal(3) <> "" Then
                            .AnalysisCode3 = line.TLAnal(3)
                        End If
                        If line.TLAnal(4) <> "" Then
                            .AnalysisCode4 = line.TLAnal(4)
                        End If

                        If line.TLAnal(5) <> "" Then
                            .AnalysisCode5 = line.TLAnal(5)
                        End If

                        If line.TLAnal(6) <> "" Then
                            .AnalysisCode6 = line.TLAnal(6)
                        End If

                        If line.TLAnal(7) <> "" Then
                            .AnalysisCode7 = line.TLAnal(7)
                        End If

                        If line.TLAnal(8) <> "" Then
                            .AnalysisCode8 = line.TLAnal(8)
                        End If

                        If line.TLAnal(9) <> "" Then
                            .AnalysisCode9 = line.TLAnal(9)
                        End If

                        If line.TLAnal(10) <> "" Then
                            .AnalysisCode10 = line.TLAnal(10)
                        End If
                        If line.TLAnal(11) <> "" Then
                            .AnalysisCode11 = line.TLAnal(11)
                        End If
                        If line.TLAnal(12) <> "" Then
                            .AnalysisCode12 = line.TLAnal(12)
                        End If
                        If line.TLAnal(13) <> "" Then
                            .AnalysisCode13 = line.TLAnal(13)
                        End If

                        If line.TLAnal(14) <> "" Then
                            .AnalysisCode14 = line.TLAnal(14)
                        End If
                        If line.TLAnal(15) <> "" Then
                            .AnalysisCode15 = line.TLAnal(15)
                        End If
                        If line.TLAnal(16) <> "" Then
                            .AnalysisCode16 = line.TLAnal(16)
                        End If
                        If line.TLAnal(17) <> "" Then
                            .AnalysisCode17 = line.TLAnal(17)
                        End If
                        If line.TLAnal(18) <> "" Then
                            .AnalysisCode18 = line.TLAnal(18)
                        End If
                        If line.TLAnal(19) <> "" Then
                            .AnalysisCode19 = line.TLAnal(19)
                        End If
                        If line.TLAnal(20) <> "" Then
                            .AnalysisCode20 = line.TLAnal(20)
                        End If
                        ' Post raises the Sage warning exceptions handled below; a clean post sets
                        ' retry False and ends the loop.
                        mvTransfer.Post()

                        retry = False

                    Catch ex As Sage.Accounting.Exceptions.StockLevelBelowZeroException
                        ' Below-zero stock is registered along with the milder stock warnings the
                        ' next Post could raise, so one retry covers them all. This happens
                        ' whatever ignoreStockLevelBelowZeroException says.
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.StockLevelBelowZeroException))
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.InsufficientFreeStockException))
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException))
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException))
                        retry = True
                    Catch ex As Sage.Accounting.Exceptions.InsufficientFreeStockException
                        ' Same pattern one level down: free stock plus the minimum and reorder
                        ' level warnings.
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.InsufficientFreeStockException))
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException))
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException))
                        retry = True
                    Catch ex As Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException
                        ' The minimum level is allowed together with the reorder level, which a
                        ' retry would otherwise raise next.
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException))
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException))
                        retry = True
                    Catch ex As Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException))
                        retry = True
                    Catch ex As Sage.Accounting.Exceptions.StockItemHoldingExceedsMaximumException
                        ' A holding above the maximum is allowed and retried.
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.StockItemHoldingExceedsMaximumException))
                        retry = True
                    Catch ex As Sage.Accounting.Exceptions.StockItemHoldingInsufficientDUPEException
                        ' Errors, as opposed to warnings, end the loop with the message stored in
                        ' DataErrorText under a Sage200: prefix.
                        DataErrorText = "Sage200:" & ex.Message
                        retry = False
                    Catch ex As Sage.Accounting.Exceptions.InsufficientFreeStockDUPEException
                        'The system is trying to deduce Free Stock by the total transfer quantity but only has ... in stock
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.InsufficientFreeStockDUPEException))
                        retry = True
                    Catch ex As Sage.Accounting.Exceptions.Ex20591Exception
                        'This OrderQty would result in Free Stocks below zero
                        Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.Ex20591Exception))
                        retry = True
                    Catch ex As Sage.Accounting.Exceptions.IdenticalCreditDebitCodesException
                        ' Raised again once allowed, e.g. for a bin moved into itself, it is an error.
                        If Sage.Accounting.Application.AllowableWarnings.IsAllowed(mvTransfer, GetType(Sage.Accounting.Exceptions.IdenticalCreditDebitCodesException)) Then
                            DataErrorText = "Sage200:" & ex.Message
                            retry = False
                        Else
                            Sage.Accounting.Application.AllowableWarnings.Add(mvTransfer, GetType(Sage.Accounting.Exceptions.IdenticalCreditDebitCodesException))
                            retry = True
                        End If
                    Catch ex As Sage.Accounting.Exceptions.NoItemsReturnedForRepairException
                        ' Ends the loop with the message, like the other errors.
                        DataErrorText = "Sage200:" & ex.Message
                        retry = False
                    Catch ex As Sage.Accounting.Exceptions.Ex20258Exception
                        DataErrorText = "Sage200:" & ex.Message
                        retry = False
                    Catch ex As Sage.Accounting.Exceptions.Ex20257Exception
                        DataErrorText = "Sage200:" & ex.Message
                        retry = False
                    Catch ex As Exception
                        If DebugProblem_Flg Then logDebugProblem_Flg(" EXCEPTION  Mess:" & ex.Message)
                        ' Any other exception ends the loop the same way; its message also goes to
                        ' the debug log when enabled.
                        DataErrorText = "Sage200:" & ex.Message
                        retry = False
                    End Try
                Loop While retry
            End With
            ' Reached after the loop both on success and on caught errors; only DataErrorText
            ' tells them apart.
            Return True
        Catch ex As Exception
            ' Exceptions outside the retry loop, such as a failing lookup, are returned without
            ' the Sage200: prefix.
            DataErrorText = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Late bound through Object. On Error Resume Next turns any failure, such as an object without
    ''' a CostPrice property, into a silent no-op.
    ''' </summary>
    Sub setCostPrice(ByVal moveMentObj As Object, ByVal TLCostPrice As Decimal)
        On Error Resume Next
        moveMentObj.CostPrice = TLCostPrice
    End Sub
    ''' <summary>
    ''' Issues line.TLStock from a warehouse bin to a project cost item through a
    ''' ProjectIssueCoordinator and commits the update in one transaction. Validation failures
    ''' return at once with a message. Allowed warnings re-run the whole body, and every path ends
    ''' in False, so PostTransaction relies on DataErrorText alone.
    ''' </summary>
    Function postLineProjectIssue(ByVal TLQty As Double, ByVal TLLoc As String, ByVal TLBin As String, ByRef DataErrorText As String, ByVal PreFix As String) As Boolean
        Dim RePeat As Boolean = False
        'Create new recipient Goods Out movement activity
        Dim recipientMoveAct As New Sage.Accounting.Stock.StockRecipientGoodsOutMovementActivity
        ' Each pass fetches the stock item, bin, project and cost item again and builds a new
        ' coordinator, but reuses recipientMoveAct, which is created once above the loop, so
        ' warnings allowed on it persist across passes.
        Do
            Try

                'Set the activity date
                If header.THTransDate = DateSerial(1900, 1, 1) Then
                    ' Uses the Sage clock's date when no date was given.
                    recipientMoveAct.ActivityDate = Sage.Common.Clock.Today
                Else
                    recipientMoveAct.ActivityDate = header.THTransDate
                End If

                'Set reference
                recipientMoveAct.Reference = Left(header.THTranRef, 20)
                recipientMoveAct.SecondReference = Left(header.THTranRef2, 20)
                '###Stock item###
                Dim stockItems As New Sage.Accounting.Stock.StockItems()
                Dim stockItem As Sage.Accounting.Stock.StockItem = Globals.acc.curDB.stock.getObjByCode(line.TLStock, False)

                If Not (IsNothing(stockItem)) Then
                    recipientMoveAct.StockItem = stockItem


                Else
                    DataErrorText = "Invalid Stock item " & line.TLStock
                    Return False
                End If

                '###Activity Warehouse/Location###
                Dim binItemFilteredViews As New Sage.Accounting.Stock.Views.BinItemWarehouseViews
                ' Filters by item and warehouse name. The bin name is added only when TLBin is
                ' given, so an empty TLBin takes the first bin the query returns for that
                ' warehouse.
                binItemFilteredViews.Query.Filters.Add(New Filter("ItemDbKey", stockItem))
                binItemFilteredViews.Query.Filters.Add(New Filter("Name", TLLoc))
                If TLBin <> "" Then
                    binItemFilteredViews.Query.Filters.Add(New Filter("BinName", TLBin))
                End If
                binItemFilteredViews.Find()
                ' First gives Nothing when no bin matches, handled by the Else that closes this
                ' block.
                Dim binView As Sage.Accounting.Stock.Views.BinItemWarehouseView = binItemFilteredViews.First

                If Not (IsNothing(binView)) Then
                    recipientMoveAct.WarehouseItem = binView.BinItem.WarehouseItem
                    recipientMoveAct.Location = binView.BinItem

                    '###Serial / Batch###
                    Dim is_a_lineADJ As Boolean = False 'here is a simple ADJ
                    ' With is_a_lineADJ set to False the second branch runs: batch items use
                    ' ADJ_doBatchItemsADJMovement with False and serial items are deducted, as in
                    ' postMovementLine.
                    If is_a_lineADJ Then


                        Select Case stockItem.TraceableType
                            Case TraceableTypeEnum.TraceableTypeBatch
                                line.SerBat.ADJ_doBatchItemsADJMovement(line.TLStock, recipientMoveAct, TLQty, DataErrorText, True)
                            Case TraceableTypeEnum.TraceableTypeSerial
                                line.SerBat.ADJ_AddSerialItems(line.TLStock, recipientMoveAct, DataErrorText)
                        End Select
                    Else

                        Select Case stockItem.TraceableType
                            Case TraceableTypeEnum.TraceableTypeBatch
                                line.SerBat.ADJ_doBatchItemsADJMovement(line.TLStock, recipientMoveAct, TLQty, DataErrorText, False)
                            Case TraceableTypeEnum.TraceableTypeSerial
                                line.SerBat.ADJ_DeductSerialItemsADJMovement(recipientMoveAct, TLQty, DataErrorText)
                        End Select
                    End If
                    ' Setting the quantity has its own handler. Minimum and reorder warnings here
                    ' are ignored, and other failures go to debug output and are passed on to the
                    ' handlers below.
                    Try
                        'Set the Quantity
                        recipientMoveAct.Quantity = TLQty


                    Catch objEx1 As Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException
                    Catch objEx3 As Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException
                    Catch objEx2 As Exception
                        System.Diagnostics.Debug.WriteLine(objEx2.Message)
                        Throw
                    End Try
                    '###Project Cost Item###
                    Dim acc As Sage.Accounting.ProjectCosting.PCProject
                    ' The project is found by TLProject alone; THaccCode appears only in the error
                    ' text.
                    acc = Globals.acc.curDB.jobCosting.project.getObjByProjectCode(line.TLProject)

                    If IsNothing(acc) Then
                        DataErrorText = "Invalid Project code '" & line.TLProject & " for customer " & header.THaccCode
                        Return False
                    End If


                    ' Candidate cost items of this project with code TLCostCode; the loop below
                    ' picks one of them.
                    Dim PC_CostItemsFiltered As New PCProjectCostItemViews(acc, CType(0, Sage.Accounting.ProjectCosting.CostRevenueTypeEnum))
                    PC_CostItemsFiltered.Query.Filters.Add(New Filter("Code", line.TLCostCode))
                    PC_CostItemsFiltered.Find()
                    Dim PC_CostItem As PCProjectCostItem = Nothing


                    Dim PC_CostItemsPhaseGroup As Long = 0 'phase parent
                    ' An unknown phase code fails the line. An empty one leaves the group ID at 0,
                    ' and the loop then ignores it.
                    If line.TLPhaseFilter <> "" Then
                        Dim cgroup As PCCostGroup = Globals.acc.curDB.jobCosting.projectGroup.getObjByCode(line.TLPhaseFilter)
                        If Not (IsNothing(cgroup)) Then
                            PC_CostItemsPhaseGroup = cgroup.PCCostGroupID
                        Else
                            DataErrorText = "Invalid Project Phase Filter code '" & line.TLPhaseFilter & " in row " & line.RowNumber
                            Return False

                        End If

                    End If
                    ' Keeps the first match whose parent ID equals the phase group ID, or simply
                    ' the first match when there is no filter. Example: two items coded LAB under
                    ' groups 5 and 9, filter resolving to 9: the first is fetched and reset to
                    ' Nothing, and the second is kept. With no match PC_CostItem stays Nothing and
                    ' the line fails.
                    For Each costItemView As PCProjectCostItemView In PC_CostItemsFiltered
                        PC_CostItem = PCProjectCostItemFactory.Factory.Fetch(costItemView.PrimaryKey.GetDbKey())
                        If line.TLPhaseFilter <> "" Then
                            If PC_CostItem.PCProjectItemParentID = PC_CostItemsPhaseGroup Then
                                Exit For
                            End If
                            PC_CostItem = Nothing
                        Else
                            Exit For

                        End If
                    Next

                    If Not (IsNothing(PC_CostItem)) Then
                        ' The coordinator ties together the cost item, the stock activity and a
                        ' project stock movement created from the same cost item, which becomes
                        ' the activity's recipient.
                        Dim jobIssueCoord As Sage.Accounting.ProjectCosting.Integration.ProjectIssueCoordinator = Sage.Accounting.ProjectCosting.Integration.ProjectIssueCoordinatorFactory.Factory.CreateNew()
                        jobIssueCoord.CostItem = PC_CostItem


                        '###StockActivity for Recipient###
                        jobIssueCoord.StockActivity = recipientMoveAct

                        '###ProjectStockMovement###
                        Dim JobMovement As Sage.Accounting.ProjectCosting.PCProjectStockMovement = Sage.Accounting.ProjectCosting.PCProjectStockMovementFactory.Factory.CreateNew(jobIssueCoord.CostItem)

                        ' Both nominal codes come from the stock item's own nominal code list,
                        ' indexed by usage type; the narrative keeps only the first 10 characters
                        ' of TLDetails.
                        With recipientMoveAct
                            '###Recipient view###
                            .Recipient = JobMovement
                            '###StockNominalCode###
                            .StockNominalCode = stockItem.NominalCodes(CType(0, Sage.Accounting.Stock.NominalUsageTypeEnum)).NominalCode
                            '###JobNominalCode###
                            .PLNominalCode = stockItem.NominalCodes(CType(3, Sage.Accounting.Stock.NominalUsageTypeEnum)).NominalCode
                            '###Narrative###
                            .DefaultNarrative = Left(line.TLDetails, 10)

                        End With
                        ' The coordinator update and its commit run in one transaction. Stock
                        ' below zero and free stock warnings go to the handlers below; any other
                        ' failure is returned as the exception message.
                        Using trans As New Sage.ObjectStore.PersistentObjectTransaction
                            Try
                                '###Update activity###
                                jobIssueCoord.Update()
                                trans.Commit()
                            Catch ex As Sage.Accounting.Exceptions.StockLevelBelowZeroException
                                ' The rethrow leaves the transaction uncommitted; the outer
                                ' handler decides from the ignore flags whether to retry.
                                Throw
                            Catch ex As Sage.Accounting.Exceptions.InsufficientFreeStockException
                                Throw
                            Catch ex As Exception
                                ' Other failures in the update or commit return at once, without
                                ' the Sage200: prefix.
                                DataErrorText = ex.Message

                                Return False
                            Finally
                                trans.Dispose()
                            End Try
                        End Using

                        ' Disposed only after a successful commit; the early returns skip these
                        ' calls.
                        PC_CostItem.Dispose()
                        jobIssueCoord.Dispose()
                        JobMovement.Dispose()

                    Else
                        DataErrorText = "Invalid Project item " & line.TLProject
                        Return False
                    End If
                    acc.Dispose()
                    PC_CostItemsFiltered.Dispose()

                Else
                    DataErrorText = "Invalid Wharehouse/BIN item " & TLLoc
                    Return False
                End If
                binView.Dispose()
                stockItem.Dispose()

                recipientMoveAct.Dispose()
                stockItems.Dispose()
                ' Reached only on success; the loop ends, and the method still returns False.
                RePeat = False

            Catch e1 As Sage.Accounting.Exceptions.StockLevelBelowZeroException
                ' With the flag False the line fails instead of being retried.
                If ignoreStockLevelBelowZeroException Then
                    Sage.Accounting.Application.AllowableWarnings.Add(recipientMoveAct, GetType(Sage.Accounting.Exceptions.StockLevelBelowZeroException))
                Else
                    DataErrorText = "Stock Level Below Zero " & line.TLStock
                    Return False
                End If
                RePeat = True
            Catch objEx2 As Sage.Accounting.Exceptions.InsufficientFreeStockException
                ' With the flag False the line fails under the same Stock Level Below Zero text as
                ' the case above.
                If ignoreInsufficientFreeStockException Then
                    Sage.Accounting.Application.AllowableWarnings.Add(recipientMoveAct, GetType(Sage.Accounting.Exceptions.InsufficientFreeStockException))
                Else
                    DataErrorText = "Stock Level Below Zero " & line.TLStock
                    Return False
                End If
                RePeat = True
            Catch objEx3 As Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException
                ' The minimum level is registered together with the reorder level, as in
                ' postMovementLine.
                Sage.Accounting.Application.AllowableWarnings.Add(recipientMoveAct, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException))
                Sage.Accounting.Application.AllowableWarnings.Add(recipientMoveAct, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException))
                RePeat = True
            Catch objEx4 As Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException
                Sage.Accounting.Application.AllowableWarnings.Add(recipientMoveAct, GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException))
                RePeat = True
            Catch objEx5 As Sage.Accounting.Exceptions.StockItemHoldingExceedsMaximumException
                Sage.Accounting.Application.AllowableWarnings.Add(recipientMoveAct, GetType(Sage.Accounting.Exceptions.StockItemHoldingExceedsMaximumException))
                RePeat = True
            Catch objEx6 As Sage.Accounting.Exceptions.StockItemHoldingInsufficientDUPEException
                ' Errors set RePeat False, so the loop ends and the message stays in DataErrorText
                ' for PostTransaction.
                DataErrorText = "Sage200:" & objEx6.Message
                RePeat = False

            Catch objEx7 As Sage.Accounting.Exceptions.InsufficientFreeStockDUPEException
                'The system is trying to deduce Free Stock by the total transfer quantity but only has ... in stock
                Sage.Accounting.Application.AllowableWarnings.Add(recipientMoveAct, GetType(Sage.Accounting.Exceptions.InsufficientFreeStockDUPEException))
                RePeat = True
            Catch objEx8 As Sage.Accounting.Exceptions.Ex20591Exception
                'This OrderQty would result in Free Stocks below zero
                Sage.Accounting.Application.AllowableWarnings.Add(recipientMoveAct, GetType(Sage.Accounting.Exceptions.Ex20591Exception))
                RePeat = True
            Catch objEx9 As Sage.Accounting.Exceptions.IdenticalCreditDebitCodesException
                ' Here this exception is always allowed and retried; in postMovementLine a second
                ' occurrence is treated as an error.
                Sage.Accounting.Application.AllowableWarnings.Add(recipientMoveAct, GetType(Sage.Accounting.Exceptions.IdenticalCreditDebitCodesException))
                RePeat = True

            Catch objEx10 As Sage.Accounting.Exceptions.NoItemsReturnedForRepairException
                DataErrorText = "Sage200:" & objEx10.Message
                RePeat = False
            Catch objEx11 As Sage.Accounting.Exceptions.Ex20258Exception
                DataErrorText = "Sage200:" & objEx11.Message
                RePeat = False
            Catch objEx14 As Sage.Accounting.Exceptions.Ex20257Exception
                DataErrorText = "Sage200:" & objEx14.Message
                RePeat = False

            Catch ex As Exception
                DataErrorText = "Sage200:" & ex.Message
                RePeat = False
            End Try
        Loop While RePeat

        ' Returned on every path, success included; the outcome is carried only by DataErrorText.
        Return False
    End Function

End Class
