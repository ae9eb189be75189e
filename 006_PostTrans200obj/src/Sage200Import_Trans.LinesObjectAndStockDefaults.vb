' Fills one imported transaction line with values taken from the stock item currently loaded in
' acc.curDB.stock, so the caller must load that record for the line's stock code before calling.
' transLinesObj carries a row's values through the import. Import_LineSetStockDefaults fills in
' the description, a price-book price, the nominal code, unit of measure multiples, warehouse
' stock figures and cost price, then checks for a zero price. It returns False when the user must
' correct the sheet. Warehouse problems are recorded with AddErrorToRow instead, and the method
' still returns True.
Imports System.Data.SqlClient
Imports System.Reflection.Emit
Imports System.Runtime.Serialization.Formatters.Binary
Imports GenericParsing
Imports Sage.Accounting
Imports Sage.Accounting.Analysis
Imports Sage.Accounting.BankAccount
Imports Sage.Accounting.Common
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Company
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Nominal
Imports Sage.Accounting.Stock
Imports Sage.Common.Data
Imports Sage.Accounting.ContractsAnalysis

Imports Sage.Common.Collections
Imports Sage.IO.Utils

Imports Sage.ObjectStore
Imports Sage.Accounting.PersistentObjects


Imports System.Security.Permissions
Imports Sage.Accounting.Exceptions.Common
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Accounting.CashBook
Imports Sage.Utils

Partial Public Class Sage200Import_Trans


#Region "Lines Object"

  ''' <summary>
  ''' One spreadsheet row of a sale or purchase transaction, plus stock figures and error state
  ''' gathered while the row is validated.
  ''' </summary>
  Public Class transLinesObj

    Public TLStock As String = ""
    Public TLPartRef As String = ""
    Public TLStockID As Long = 0
    Public TLStock_IsSerial As Boolean = False
    Public TLStock_IsBatch As Boolean = False
    Public TLDesc As String = ""
    Public TLPickListComment As String = ""
    Public TLDispatchListComment As String = ""
    Public TLQty As Decimal = 0
    ''' <summary>
    ''' Starts at -999 rather than 0, so an explicit zero allocation can be told apart from the
    ''' initial value.
    ''' </summary>
    Public TlQtyAlloc As Decimal = -999
    Public TLFulfilment As Integer = 0
    Public TLUOM As String = ""
    Public TLUOM_DefaultName As String = ""
    Public TLUOM_MultipleOfStockUnit As Decimal = 0
    Public TLUOM_MultipleOfBaseUnit As Decimal = 0
    Public TLQtyMul As Decimal = 0
    Public TLLineType As String = ""
    Public TLAdditionaChargeType As String = ""
    Public TLWarehouse As String = ""
    Public TLBin As String = ""
    Public TLBinSetAllocP As Long = 0
    Public TLBinSetPrim As Boolean = False
    Public NeedToCreateBin As Boolean = False

    Public TLUnitPrice As Decimal = 0
    Public TLUnitPrice_RoundingError As Double = 0

    Public hasRoundingErrors_TLTaxCalculation As Boolean = False

    Public hasRoundingErrors_TLUnitPrice As Boolean = False
    Public hasRoundingErrors_TLTaxManTotAmount As Boolean = False
    Public hasRoundingErrors_TLTotIncluOfTax As Boolean = False
    Public hasRoundingErrors_TLTHPayAmt As Boolean = False
    Public TLUnitPriceSet As Boolean = False
    Public TLTotNet As Decimal = 0
    ''' <summary>
    ''' Date fields start at a fixed early date rather than Nothing, so they always hold a
    ''' comparable value.
    ''' </summary>
    Public TLReqDelDate As Date = DateSerial(1900, 1, 1)
    Public TLPromDelDate As Date = DateSerial(1900, 1, 1)
    Public TLNomCode As String = ""
    Public TLNomCodeDbKey As Long = 0
    Public TLNomCodeStockDefault As Boolean = False
    Public TLDep As String = ""
    Public TLCC As String = ""
    Public TLCostPrice As Decimal = 0
    Public TLSupplyFrom As Long = 0

    Public TLTaxCode As String = ""
    Public TLTaxManTotAmount As Decimal = 0
    Public TLTaxManTotAmount_RoundingError As Double = 0
    Public TLTHPayAmt_RoundingError As Double = 0

    Public TLTHPayAmt As Decimal = 0
    Public TLCalcTaxAmount As Decimal = 0
    Public TLTaxIsOveriddenManually As Boolean = False
    Public TaxRateForLine As Decimal = 0
    Public TLTotIncluOfTax As Decimal = 0

    Public TLTotIncluOfTax_RoundingError As Double = 0
    Public TLTaxCalculation_RoundingError As Double = 0

    Public TLDiscValue As Decimal = 0
    Public TLDiscPerc As Decimal = 0

    Public RowNumber As Integer = 0
    Public RowErrorText As String = ""
    Public RowHasError As Boolean = False

    Public TLProject As String = ""
    Public TLPhaseFilter As String = ""
    Public TLCostCode As String = ""

    ''' <summary>
    ''' VB bounds are inclusive, so TLAnal has 21 slots (0 to 20) and each spare array has 5 (0 to
    ''' 4). Their elements start as Nothing, not "".
    ''' </summary>
    Public TLAnal(20) As String
    Public TLSpareText(4) As String
    Public TLSpareBit(4) As String
    Public TLSpareNumber(4) As String
    Public TLSpareDate(4) As String

    Public TLBatSerial As String = ""
    Public TLSellByDate As Date = DateSerial(1900, 1, 1)
    Public TLUseByDate As Date = DateSerial(1900, 1, 1)
    Public TLBatSerRef As String = ""
    Public TLBatSerialCreateBatchFlg As Boolean = False

    Public StkQtyFree As Decimal = 0
    Public StkQtyINStock As Decimal = 0
    Public StkLastCost As Decimal = 0
    Public StkMin As Decimal = 0
    Public StkMax As Decimal = 0

    Public needToCreateLocation As Boolean = False
    ''' <summary>
    ''' Each band gets its own zUserDefinables instance, so lines never share user-definable values.
    ''' </summary>
    Public userDefinableLinesBand1 As New zUserDefinables
    Public userDefinableLinesBand2 As New zUserDefinables
    Public userDefinableLinesBand3 As New zUserDefinables
    Public userDefinableLinesBand4 As New zUserDefinables

  End Class

#End Region
  ''' <summary>
  ''' TLUnitPrice is ByRef so the caller sees the price-book price. TransactionStaus is ByRef so
  ''' choosing Cancel on the zero-price prompt suppresses that prompt for later rows of the same
  ''' status object.
  ''' </summary>
  Public Function Import_LineSetStockDefaults(ByRef line As transLinesObj, ByVal SW_ReadStockDescriptionFromSheet As Boolean, ByRef TLUnitPrice As Decimal, ByRef TransactionStaus As zSage200TransactionStatus) As Boolean

    Dim Stock As Sage.Accounting.Stock.StockItem
    Stock = acc.curDB.stock.rec

    '-------------------------------------------------------------------------------------------------------------------

    acc.curDB.stock.StockItemGetNoms() '04/11/2015 for W.Locations
   
    ' The debug log records which stock code is being defaulted, which helps trace row failures.
    If DebugProblem_Flg Then logDebugProblem_Flg("Import_LineSetStockDefaults Stk Code= " & acc.curDB.stock.rec.Code)

    ' When the sheet supplies the description, line.TLDesc keeps the sheet value. Otherwise the
    ' stock item name replaces it.
    If SW_ReadStockDescriptionFromSheet Then

      ' Us existing desctiption from sheet - put stock return back into sheet in done in write trans 
       
    Else
      line.TLDesc = acc.curDB.stock.rec.Name

    End If

    If SW_TLUnitPriceIgnoreUserChanges Then

      ' Repricing applies only to customer transactions. Best price depends on account, stock code
      ' and quantity. If the sheet has 10.00 and the price book returns 9.50, both the cell tagged
      ' 11 and the line become 9.50. If the two prices are equal, nothing is written.
      If ImportTransHeader.SalePurchTrans.header.IsCustomer = True Then
        TLUnitPrice = acc.curDB.priceBook.GetBestPrice(ImportTransHeader.THAccCode, line.TLStock, line.TLQty)
        If TLUnitPrice <> line.TLUnitPrice Then
          Call templateStructure.RowCurrent_SetCellValueByTagID(11, TLUnitPrice)
          line.TLUnitPrice = TLUnitPrice
        End If
      End If
    End If

    ' Only lines already flagged to take the stock default are changed. Customers get the revenue
    ' nominal and other accounts get the stock nominal. Both are read from LastStockRec, not from
    ' rec.
    If line.TLNomCodeStockDefault Then

      If ImportTransHeader.SalePurchTrans.header.IsCustomer = True Then
        line.TLNomCode = acc.curDB.stock.LastStockRec.NomRevenue
        line.TLNomCodeStockDefault = True
      Else
        line.TLNomCode = acc.curDB.stock.LastStockRec.NomStock
        line.TLNomCodeStockDefault = True
      End If

    End If

    ' get uom from stock
    If line.TLUOM <> "" Then
      ' The unit name is looked up against the current stock item only. An unknown name moves to
      ' the cell tagged 210, shows a message and returns False whatever button is pressed.
      Dim unit As StockItemUnit = acc.curDB.stock.StockUOM.StockItemGetUOMbyName(line.TLUOM, acc.curDB.stock.rec)

      If IsNothing(unit) Then

        templateStructure.RowCurrent_MoveToCellbyTagID(210)
        MsgBox("Unit of measure '" & line.TLUOM & "' in cell " & templateStructure.TagRowImportGet_LastRef & " is unknown for stock '" & line.TLStock & "'.", MsgBoxStyle.RetryCancel, ApplicationName)
        Return False

      End If
      line.TLUOM_DefaultName = line.TLUOM
      line.TLUOM_MultipleOfStockUnit = unit.MultipleOfStockUnit
      line.TLUOM_MultipleOfBaseUnit = unit.MultipleOfBaseUnit
    Else
      ' With no unit given, the stock unit name is used as the default name. The two multiples
      ' stay 0.
      line.TLUOM = ""
      line.TLUOM_DefaultName = acc.curDB.stock.rec.StockUnitName
    End If
    '--------------------------------------------------------------------------------------------------------
    If line.TLWarehouse = "" Then line.TLWarehouse = Me.ImportTransHeader.THWarehouse

    ' An empty line warehouse has just been replaced by the header warehouse, so this branch fails
    ' only when both are empty. That case becomes a row error, not a False return.
    If line.TLWarehouse <> "" Then

      '20/11/2019 For W.Locations
      Dim wRecord As SageLine200stockLocBins.SageLine200wareBins = Nothing
      wRecord = acc.curDB.stock.StockLocBins.LoadWarehouseForStockItem(line.TLWarehouse, acc.curDB.stock.rec)

      If Not IsNothing(wRecord) Then

        Dim lastCost As Decimal = wRecord.LastCost
        ' Negative or near-zero last costs are clamped, so -0.50 and 0.000001 both become 0.
        If lastCost < 0.00001D Then lastCost = 0
        line.TLCostPrice = lastCost
        line.StkLastCost = lastCost
        line.StkQtyFree = wRecord.free
        line.StkQtyINStock = wRecord.InStock
        line.StkMin = wRecord.Min
        line.StkMax = wRecord.Max

        If DebugProblem_Flg Then
          logDebugProblem_Flg("   LastCostWherehouse = " & lastCost)
        End If

      Else

        ' An unknown location either flags the line and header for creation or records a row
        ' error, depending on the switch.
        If SW_CreateWarehouseRecIfNeedBe Then
          line.needToCreateLocation = True
          Me.ImportTransHeader.needToCreateLocation = True
        Else
          Me.AddErrorToRow(line, "'" & line.TLWarehouse & "' location code is INVALID for stock '" & line.TLStock & "'")
        End If


      End If

      ' Cost price is recomputed below from currency, warehouse, bin and batch/serial reference.
      ' It overwrites the warehouse last cost in TLCostPrice, which survives only in StkLastCost.
      wRecord = Nothing

    Else
      Me.AddErrorToRow(line, "'" & line.TLWarehouse & "' location code is INVALID")
    End If

    line.TLCostPrice = acc.curDB.stock.StockItemCalcCostPrice(Me.ImportTransHeader.AccCurrencyCode, line.TLWarehouse, line.TLBin, line.TLBatSerRef)

    '--------------------------------------------------------------------------------------------------------
    If Not SW_AllowZeroSalesPrices Then
      ' Zero prices are checked only when zero prices are not allowed outright. In warning mode
      ' with prompts not yet suppressed, No returns False, Yes continues and Cancel suppresses
      ' later prompts. Any other case shows a message and returns False.
      If line.TLUnitPrice = 0 Then
        If SW_AllowZeroSalesPrices_WithWarning And (Not TransactionStaus.A31_WarningSupressed) Then
          templateStructure.RowCurrent_MoveToCellbyTagID(11)
          Select Case MsgBox("Sales price in cell " & templateStructure.tagDefinitions.GetTagColumnLetterByID(11) & line.RowNumber & " is zero.  Continue?" & vbCrLf & vbCrLf & "Press [CANCEL] to surpress any other warnings.", MsgBoxStyle.YesNoCancel, ApplicationName)
            Case vbNo
              Return False
            Case vbYes
            Case vbCancel
              TransactionStaus.A31_WarningSupressed = True
          End Select
        Else
          ' The message gives the cell reference when the price tag is mapped to a column.
          ' Otherwise it gives only the row number.
          If templateStructure.tagDefinitions.GetTagColumnByID(11) > 0 Then

            templateStructure.RowCurrent_MoveToCellbyTagID(11)
            MsgBox("Sales price in cell " & templateStructure.TagRowImportGet_LastRef & " is zero.", MsgBoxStyle.RetryCancel, ApplicationName)
          Else

            MsgBox("Sales price for product in row " & line.RowNumber & " is zero.", MsgBoxStyle.RetryCancel, ApplicationName)
          End If
          Return False
        End If

      End If

    End If

    '====================================================================================================
    Stock = Nothing
    ' True means the row may continue, even if AddErrorToRow recorded warehouse errors earlier.
    Return True

    '====================================================================================================

  End Function
End Class
