' Holds the state for one Sage 200 transaction import: a fresh header object, two dictionaries of
' transaction lines keyed by Long, and a set of boolean switches that steer how lines are posted.
' StartTransaction discards the previous header and lines so each transaction starts empty.
' startByGettingsSettings fills the switches from the A1 settings sheet, with some gated behind
' registration.isProVersion, and notes whether the unit price tag is mapped. It can also stop the
' import by returning False when the user declines the print/e-mail warning.
Imports Microsoft.Office.Core
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Word = Microsoft.Office.Interop.Word
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports Sage.Accounting.Common
Imports Sage.Accounting.Sales
Imports Sage.Accounting.ProjectCosting
Imports Sage.Common
Imports Sage.Accounting.Financials
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.People
Imports Sage.Accounting.Commercials
Imports GenericParsing
Imports AddinExpress.XL
Imports Sage.Accounting.Banking
Imports Sage.ObjectStore
Imports Sage.Accounting.Purchasing
Imports Sage.Manufacturing.BusinessObjects.Sage200
Imports Sage.Manufacturing.AccountsBusinessObjects
Imports Sage.Manufacturing.JobCosting
Imports Sage.Manufacturing
Imports Sage.Accounting.Nominal
Partial Public Class Sage200Import_Trans

    Dim transFunctions As New zTransactionFunctions
    Public ImportTransHeader As Sage200ImportTransHeader
    Dim userDefinableHeader As New zUserDefinables

    ''' <summary>
    ''' Main lines of the current transaction, keyed by Long and emptied by StartTransaction
    ''' together with transLinesExtraLines.
    ''' </summary>
    Dim transLines As New Dictionary(Of Long, transLinesObj)
    Dim transLinesExtraLines As New Dictionary(Of Long, transLinesObj)
    Dim transLineCount As Long = 0
    ''' <summary>
    ''' Every SW_ switch starts False and in this class is assigned only in startByGettingsSettings,
    ''' so all are False until that method runs.
    ''' </summary>
    Dim SW_displaySummary As Boolean = False
    Dim SW_enforceJobCostingEntry As Boolean = False
    Dim SW_enforceJobCostingEntry_WithWarning As Boolean = False
    Dim SW_ReadStockDescriptionFromSheet As Boolean = False
    Dim SW_TLUnitPriceIgnoreUserChanges As Boolean = False
    Dim SW_AllowPOoverMaxQtyLevels As Boolean = False
    Dim SW_AllowZeroSalesPrices As Boolean = False
    Dim SW_AllowZeroSalesPrices_WithWarning As Boolean = False
    Dim SW_AllowZeroCostPrices As Boolean = False
    Dim SW_AllowZeroCostPrices_WithWarning As Boolean = False
    Dim SW_DontPostIfOverCredLimit As Boolean = False
    Dim SW_AllocateStock As Boolean = False
    Dim SW_UseSystemExhangeRate As Boolean = False
    Dim SW_IgnoreZeroQty As Boolean = False
    Dim SW_UseSage200InvoiceModule As Boolean = False
    Dim SW_TLUnitPriceIsMapped As Boolean = False
    Dim SW_CreateWarehouseRecIfNeedBe As Boolean = False
    Dim SW_createBinsIfNeedBe As Boolean = False
    Dim SW_createBatchesIfNeedBe As Boolean = False
    ''' <summary>
    ''' Lets only the first StartTransaction call on this instance blank the cell for tag 1005;
    ''' later transactions leave it as it is.
    ''' </summary>
    Dim FirstHeaderInitialisation As Boolean = True
    Public PostingTypeToUsage As String = ""

    Sub New()
        'default constructor
    End Sub

    Sub StartTransaction()
        'sets up a new transaction and clears down any existing data
        Globals.LastErrorPosition2 = "StartTransaction sage 1"
        ' Both branches end with a new header, so no values from an earlier transaction survive;
        ' the Else branch only drops the old reference first.
        If IsNothing(ImportTransHeader) Then
            ImportTransHeader = New Sage200ImportTransHeader
        Else
            ImportTransHeader = Nothing
            ImportTransHeader = New Sage200ImportTransHeader
        End If

        If FirstHeaderInitialisation Then
            transHeaderMappings.WriteToCellValueByTagID(1005, "", False)
            FirstHeaderInitialisation = False
        End If

        ' A new header always starts as tax-exclusive; anything that needs inclusive tax has to
        ' set this after StartTransaction.
        ImportTransHeader.UsesInclusiveTax = False

        ' Clearing both dictionaries stops lines from the previous transaction being posted again
        ' with the new header.
        transLines.Clear()
        transLinesExtraLines.Clear()

    End Sub


    ''' <summary>
    ''' Returns False only when the user does not press OK on the print/e-mail warning; in every
    ''' other case it returns True after loading the switches.
    ''' </summary>
    Function startByGettingsSettings() As Boolean

        Globals.LastErrorPosition2 = "startByGettingsSettings sage 1"
        ' Each setting is read by its index on the A1 settings sheet with a default of False, and
        ' CBool turns the result into the switch value.
        SW_displaySummary = CBool(a1SheetSettings.GetSettingA1(14, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_enforceJobCostingEntry = CBool(a1SheetSettings.GetSettingA1(12, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_AllowPOoverMaxQtyLevels = CBool(a1SheetSettings.GetSettingA1(9, zA1SheetSettings.a1DataTypes.a1boolean, False))
        ' If the product is not the Pro version, job code enforcement is turned off even when the
        ' sheet setting asks for it.
        If SW_enforceJobCostingEntry Then
            If Not registration.isProVersion("Project Costing : Enforce Job codes in Cells", True) Then SW_enforceJobCostingEntry = False
        End If
        SW_enforceJobCostingEntry_WithWarning = CBool(a1SheetSettings.GetSettingA1(13, zA1SheetSettings.a1DataTypes.a1boolean, False))
        Globals.LastErrorPosition2 = "startByGettingsSettings sage 2"
        SW_AllowZeroSalesPrices = CBool(a1SheetSettings.GetSettingA1(10, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_AllowZeroSalesPrices_WithWarning = CBool(a1SheetSettings.GetSettingA1(11, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_AllowZeroCostPrices = CBool(a1SheetSettings.GetSettingA1(12, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_AllowZeroCostPrices_WithWarning = CBool(a1SheetSettings.GetSettingA1(13, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_DontPostIfOverCredLimit = CBool(a1SheetSettings.GetSettingA1(1, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_UseSage200InvoiceModule = CBool(a1SheetSettings.GetSettingA1(59, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_ReadStockDescriptionFromSheet = CBool(a1SheetSettings.GetSettingA1(4, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_TLUnitPriceIgnoreUserChanges = CBool(a1SheetSettings.GetSettingA1(6, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_AllocateStock = CBool(a1SheetSettings.GetSettingA1(8, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_UseSystemExhangeRate = CBool(a1SheetSettings.GetSettingA1(36, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_IgnoreZeroQty = CBool(a1SheetSettings.GetSettingA1(7, zA1SheetSettings.a1DataTypes.a1boolean, False))
        ' Setting 60 reaches the shared gl object only in the Pro version; otherwise the gl flag
        ' keeps whatever value it already had.
        If registration.isProVersion("Create valid Nom/Cost Centre/Department comb.", False) Then
            Dim AllowNominalCCDepCombsToExist_changedSW As Boolean = False
            AllowNominalCCDepCombsToExist_changedSW = CBool(a1SheetSettings.GetSettingA1(60, zA1SheetSettings.a1DataTypes.a1boolean, False))
            acc.curDB.gl.SW_autoCreateNomCCdepCombinations = AllowNominalCCDepCombsToExist_changedSW
        End If
        ' Without Pro these three switches are not assigned here, so they keep their earlier
        ' value, which is False on a new instance.
        If registration.isProVersion("Create Warehouse rec for stock if need be.", False) Then SW_CreateWarehouseRecIfNeedBe = CBool(a1SheetSettings.GetSettingA1(71, zA1SheetSettings.a1DataTypes.a1boolean, False))
        If registration.isProVersion("Create Bins if need be", False) Then SW_createBinsIfNeedBe = CBool(a1SheetSettings.GetSettingA1(61, zA1SheetSettings.a1DataTypes.a1boolean, False))
        If registration.isProVersion("Create Batches if need be", False) Then SW_createBatchesIfNeedBe = CBool(a1SheetSettings.GetSettingA1(73, zA1SheetSettings.a1DataTypes.a1boolean, False))

        'check if template has TLunit sell price mapped
        SW_TLUnitPriceIsMapped = False
        ' The unit price counts as mapped when tag 11 has a column letter in the template; an
        ' empty letter means it is not mapped.
        If templateStructure.tagDefinitions.GetTagColumnLetterByID(11) <> "" Then SW_TLUnitPriceIsMapped = True

        ' Tags 1028 and 1034 make the template print or e-mail documents after import, so the user
        ' is warned before anything is posted.
        If templateStructure.tagDefinitions.GetTagColumnByID(1028) Or templateStructure.tagDefinitions.GetTagColumnByID(1034) Then
            'cell address refers to e-mail or print tags
            'so show user a just in case they dont realise that the template will initiate these actions
            If Not shownMessageAboutPrintTags Then
                windowManager.frmStatusTempHide()
                Dim title_ As String = "Print/e-mail direct"
                Dim message_ As String = ""
                message_ += "This template contains Tags <b>'THPrintEmail'</b> and/or <b>'THPrintNoCopies'</b> <br><br>"
                message_ += "<b>After an import:</b></br>"
                message_ += "_email in THPrintEmail column will result in document being e-mailed via Outlook</br>"
                message_ += "__Tip: Outlook >> Trust Centre >> Program Access - Set 'Never warn me about...'<br>" & "___to stop outlook asking for access to send e-mails</br></br>"
                message_ += "_1 in THPrintNoCopies column will print document to default printer</br></br>"
                message_ += "<b>Continue?</b>"
                ' Each underscore becomes five non-breaking spaces to indent the HTML text, so
                ' "__Tip" begins with ten spaces.
                message_ = message_.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                Dim summaryDisplayOpsClass As New zWindowManager.SummaryDisplayOptionsClass
                summaryDisplayOpsClass.HideCancelALLBut = True
                summaryDisplayOpsClass.InpDontShowAgain = False
                summaryDisplayOpsClass.ProceedButtonText = "Continue"
                Dim back = windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell(), False, title_, message_, summaryDisplayOpsClass)
                ' A reply other than "OK" returns False before the status window is shown again
                ' and before the flag is set, so the warning appears again on the next run.
                If back <> "OK" Then Return False
                windowManager.frmStatusTempShowAgain()
                shownMessageAboutPrintTags = True
            End If
        End If

        ' Reached when there are no print/e-mail tags, when the warning was already shown, or when
        ' the user chose Continue.
        Return True

    End Function

End Class
