''' <summary>
''' Routes one worksheet import or extract to a handler for its record type, chosen by the
''' upper-cased tag that templateStructControl.GetCurrentAlCell returns. DoImportData first resets
''' per-run state: the debug flag, the exception handler and the project status cache. It then
''' records the position, sorts the sheet and checks tag restrictions before building one importer
''' for the tag, running it and clearing the lookup caches that importer may have changed, so later
''' imports in the same session read fresh data. Many import cases first call
''' checkDefaultNominalCodes and stop when no suspense control account is set. DoExtractData sends
''' the same tags to methods of Sages200Extract, or Sages200ExtractManBOMitem for BOM items, and
''' passes the three class-level option flags through unchanged. Both methods end with a soft cache
''' reset and a progress marker in LastErrorPosition2, and an early Exit Sub skips both.
''' </summary>
Public Class Sage200Top
    ''' <summary>
    ''' Record type given to the constructors of Sage200Import_Tran_Top and importEditTransaction.
    ''' It is assigned just before each such constructor call and keeps its last value between
    ''' calls, because nothing here resets it.
    ''' </summary>
    Dim importType As zSage200importType

    ''' <summary>
    ''' These three options are passed unchanged as the first three arguments to every extract call
    ''' in DoExtractData. This class only gives them their initial False values and does not read
    ''' them during imports.
    ''' </summary>
    Dim CheckResizeCols As Boolean = False
    Dim addToExistingData As Boolean = False

    Dim AndFilterUsingCodes As Boolean = False

    ''' <summary>
    ''' Runs the import for the current template tag. Shared setup happens first, then exactly one
    ''' Select case, then shared cleanup. Cleanup is only reached when no case leaves early through
    ''' Exit Sub.
    ''' </summary>
    Public Sub DoImportData()
        Dim SageMessage As String = "While on evaluation, " & _
       "you will be restriced to updating " & 5 & " records at a time, " & _
       "in the first 20 rows."
        ' The debug flag is cleared on every run, so logging from an earlier import does not carry
        ' over. It is switched on only while a DebugProblem.flg file exists in the local working
        ' directory.
        DebugProblem_Flg = False
        If My.Computer.FileSystem.FileExists(settings.LocalWokingDirectory & "\DebugProblem.flg") Then
            DebugProblem_Flg = True
            logDebugProblem_Flg("============== DoImportData ===============")
        End If

        ' Import-wide state is reset before any case runs, so exception records and cached project
        ' statuses from the previous import cannot leak into this one.
        acc.exceptionHandler.resetNewImport()
        acc.curDB.jobCosting.projectStatus.ClearCache()
        ' The tag is recorded with an "ImportData:" prefix before any work starts, so a failure
        ' inside an importer can be traced to the tag that was running.
        Call setLastPos("ImportData:" & templateStructControl.GetCurrentAlCell, "X")
        ' The sheet is sorted before the restriction check and before any importer reads rows, so
        ' every importer below sees rows in sorted order.
        templateStructure.sortSheetBeforeImport()
        ' When the restriction check returns True, the import stops here, before any importer is
        ' built. The final cache reset and the DONE marker are skipped too.
        If registration.CheckA1TagRestrictions(templateStructControl.GetCurrentAlCell) Then Exit Sub

        '*** set the below to false when importing
        acc.curDB.gl.SW_autoCreateNomCCdepCombinations = False

        ' UCase makes the tag match case-insensitive: a sheet tagged "sage200nom" becomes
        ' "SAGE200NOM" and takes the nominal case. A tag that matches no case imports nothing but
        ' still reaches the cleanup after End Select.
        Select Case UCase(templateStructControl.GetCurrentAlCell)
            Case Is = "SAGE200NOM"
                Dim newObj As New ImportSage200nom
                Call newObj.Import()
                newObj = Nothing

                '************ In case we have created any missing Nominal codes,
                '************ it is necessary to really clear the Cache, otherwise this data will not be available in 'getValidRecord' if we use it in a trans import...
                acc.curDB.gl.ResetAllCache()
            ' The adjustment, nominal, project-adjustment, cashbook, new-transaction, receipt,
            ' project-time and project-expense cases share one pattern. Each sets importType,
            ' builds Sage200Import_Tran_Top with it, shows the evaluation warning and then calls
            ' Import_Transaction with the evaluation text.
            Case Is = "SAGE200TRANSADJ"
                ' This is called before the nominal-code check, so it runs even when that check
                ' then stops the import.
                windowManager.frmSummaryDisplayRemoveDontShowAgain(templateStructControl.GetCurrentAlCell)
                ' Returning here on a failed check skips the lines after End Select as well. The
                ' auto-create switch is not reset again, ResetCacheSoft is not called and
                ' LastErrorPosition2 is not set to DONE.
                If checkDefaultNominalCodes() = False Then Exit Sub
                importType = zSage200importType.Sage200TransAdj

                ' importType must be assigned before this line, because the constructor receives
                ' it and fixes the transaction kind for the whole Import_Transaction run.
                Dim newObj As New Sage200Import_Tran_Top(importType)
                SageMessage = "While on evaluation 'PostTrans Eval' written" & _
                                    " to description on some lines."
                ' The warning is shown before Import_Transaction starts, so the user sees the
                ' evaluation notice before any lines are posted.
                registration.WarnEvaluationRestrictions(SageMessage)
                newObj.Import_Transaction("Evaluation Mode:'PostTrans Eval' written to description on some lines.")
                newObj = Nothing

            Case Is = "SAGE200TRANSNOM"
                windowManager.frmSummaryDisplayRemoveDontShowAgain(templateStructControl.GetCurrentAlCell)
                If checkDefaultNominalCodes() = False Then Exit Sub
                importType = zSage200importType.Sage200TransNom
                Dim newObj As New Sage200Import_Tran_Top(importType)
                SageMessage = "While on evaluation 'PostTrans Eval' written" & _
                                    " to description on some lines."
                registration.WarnEvaluationRestrictions(SageMessage)
                newObj.Import_Transaction("Evaluation Mode:'PostTrans Eval' written to description on some lines.")
                newObj = Nothing
            Case Is = "SAGE200PROJADJ"
                windowManager.frmSummaryDisplayRemoveDontShowAgain(templateStructControl.GetCurrentAlCell)
                If checkDefaultNominalCodes() = False Then Exit Sub
                importType = zSage200importType.Sage200ProjAdj

                Dim newObj As New Sage200Import_Tran_Top(importType)
                SageMessage = "While on evaluation 'PostTrans Eval' written" & _
                                    " to description on some lines."
                registration.WarnEvaluationRestrictions(SageMessage)
                newObj.Import_Transaction("Evaluation Mode:'PostTrans Eval' written to description on some lines.")
                newObj = Nothing
            Case Is = "SAGE200TRANSCASH"
                ' The cashbook import runs only when the pro licence check returns True. Otherwise
                ' youNeedProLicense is called and nothing is imported.
                If registration.isProVersion("Cashbook Transactions.", True) Then
                    windowManager.frmSummaryDisplayRemoveDontShowAgain(templateStructControl.GetCurrentAlCell)
                    If checkDefaultNominalCodes() = False Then Exit Sub
                    importType = zSage200importType.Sage200TransCash
                    Dim newObj As New Sage200Import_Tran_Top(importType)
                    SageMessage = "While on evaluation 'PostTrans Eval' written" & _
                                        " to description on some lines."
                    registration.WarnEvaluationRestrictions(SageMessage)
                    newObj.Import_Transaction("Evaluation Mode:'PostTrans Eval' written to description on some lines.")
                    newObj = Nothing
                Else
                    registration.youNeedProLicense()
                End If

            Case Is = "SAGE200TRANS"
                windowManager.frmSummaryDisplayRemoveDontShowAgain(templateStructControl.GetCurrentAlCell)
                If checkDefaultNominalCodes() = False Then Exit Sub

                ' Tag IDs 2 and 237 decide between editing existing transactions and posting new
                ' ones. Each Boolean records whether that tag has a mapped column on the sheet.
                Dim tagIDtrans As Boolean = templateStructure.tagDefinitions.IsTagIDMapped(2)
                Dim tagIDEd As Boolean = templateStructure.tagDefinitions.IsTagIDMapped(237)

                ' The import is refused when exactly one of the two tags is mapped. With 2 mapped
                ' and 237 not, the left clause is True and the message is shown. With both or
                ' neither mapped, both clauses are False and the Else branch runs.
                If (tagIDtrans And Not tagIDEd) Or (Not tagIDtrans And tagIDEd) Then
                    MsgBox("If editing Transaction both TLEdCRC and TLEdLineID, must be mapped.", MsgBoxStyle.Critical, ApplicationName)
                Else
                    ' Both tags mapped leads to importEditTransaction, which changes existing
                    ' entries. Neither mapped leads to the new-transaction path below. Both paths
                    ' use the same importType value.
                    If tagIDtrans Then
                        importType = zSage200importType.Sage200Trans
                        Dim newObj As New importEditTransaction(importType)
                        newObj.Import_EditTransaction()
                        newObj = Nothing
                    Else
                        importType = zSage200importType.Sage200Trans
                        Dim newObj As New Sage200Import_Tran_Top(importType)
                        SageMessage = "While on evaluation 'PostTrans Eval' written" & _
                                            " to description on some lines."
                        registration.WarnEvaluationRestrictions(SageMessage)
                        newObj.Import_Transaction("Evaluation Mode:'PostTrans Eval' written to description on some lines.")
                        newObj = Nothing
                    End If
                End If
            ' Cost centre and department imports clear their own lookup cache first and then the
            ' whole gl cache, so new codes are visible to a transaction import run afterwards in
            ' the same session.
            Case Is = "SAGE200COSTCENTRE"
                Dim newObj As New ImportSage200CostCentre
                newObj.Import()
                newObj = Nothing
                acc.curDB.gl.lookup.costCentre.ResetAllCache()
                acc.curDB.gl.ResetAllCache()
            Case Is = "SAGE200DEPART"
                Dim newObj As New ImportSage200Depart
                newObj.Import()
                newObj = Nothing
                acc.curDB.gl.lookup.department.ResetAllCache()
                acc.curDB.gl.ResetAllCache()
            Case Is = "SAGE200NOMREPCAT"
                Dim newObj As New ImportSage200nomRepCat
                newObj.Import()
                newObj = Nothing
                ' Only the nominal category lookup is cleared here. The full gl cache is left as
                ' it is, unlike the cost centre and department cases.
                acc.curDB.gl.lookup.nominalCategory.ResetAllCache()
            Case Is = "SAGE200PRICEBAND"
                If registration.isProVersion("Import Price Band List", True) Then
                    If checkDefaultNominalCodes() = False Then Exit Sub
                    Dim newObj As New ImportSage200PriceBand
                    newObj.Import()
                    newObj = Nothing
                    acc.curDB.priceBook.lookup.priceBands.ResetAllCache()
                Else
                    registration.youNeedProLicense()
                End If
            Case Is = "SAGE200STKLOC"
                If checkDefaultNominalCodes() = False Then Exit Sub
                Dim newObj As New ImportSage200stkLoc
                newObj.Import()
                newObj = Nothing
                acc.curDB.stock.lookup.location.ResetAllCache()
            Case Is = "SAGE200CUST"
                If checkDefaultNominalCodes() = False Then Exit Sub
                Dim newObj As New ImportSage200cust
                ' validateTags must return True before Import runs. When it returns False, nothing
                ' is imported and the customer cache is left untouched.
                If newObj.validateTags Then
                    newObj.Import()
                    newObj = Nothing
                    acc.curDB.customer.ResetAllCache()
                End If
            Case Is = "SAGE200SUPP"
                If checkDefaultNominalCodes() = False Then Exit Sub
                Dim newObj As New ImportSage200supp
                If newObj.validateTags Then
                    newObj.Import()
                    newObj = Nothing
                    acc.curDB.supplier.ResetAllCache()
                End If
            Case Is = "SAGE200ASSET"
                If checkDefaultNominalCodes() = False Then Exit Sub
                Dim newObj As New ImportSage200asset
                newObj.Import()
                newObj = Nothing

            Case Is = "SAGE200CUSTCONT"
                Dim newObj As New ImportSage200custCont
                If newObj.validateTags Then
                    newObj.Import()
                    newObj = Nothing
                End If
            Case Is = "SAGE200CUSTDEL"
                Dim newObj As New ImportSage200custDel
                ' In a single-line If, every colon-separated statement belongs to the Then part,
                ' so Import and the Nothing assignment both run only when validateTags returns
                ' True.
                If newObj.validateTags() Then newObj.Import() : newObj = Nothing
                ' This line sits outside the single-line If, so the customer cache is cleared even
                ' when validateTags fails and nothing was imported.
                acc.curDB.customer.ResetAllCache()
            Case Is = "SAGE200SUPPCONT"
                Dim newObj As New ImportSage200suppCont
                If newObj.validateTags() Then newObj.Import() : newObj = Nothing
            Case Is = "SAGE200STKPRDGRP"
                If checkDefaultNominalCodes() = False Then Exit Sub
                Dim newObj As New ImportSage200stkPrdGrp
                If newObj.validateTags() Then newObj.Import() : newObj = Nothing

            Case Is = "SAGE200STK"
                If checkDefaultNominalCodes() = False Then Exit Sub
                Dim newObj As New ImportSage200stk
                If newObj.validateTags() Then
                    ' The pro-tag check runs only after validateTags passes. When it returns True
                    ' the sub exits, skipping both the import and every reset below.
                    If templateStructure.tagDefinitions.stopAndDisplayIfPROtags(registration.isProVersion("", True)) Then Exit Sub
                    newObj.Import()
                    newObj = Nothing
                    acc.curDB.stock.ResetAllCache()
                End If
            Case Is = "SAGE200STKBIN"
                If checkDefaultNominalCodes() = False Then Exit Sub
                Dim newObj As New ImportSage200stkBin
                If newObj.validateTags() Then newObj.Import() : newObj = Nothing


            Case Is = "SAGE200ORDVAL"
                Dim newObj As New ImportSage200OrdVal
                If newObj.validateTags() Then
                    newObj.Import()
                    newObj = Nothing
                    acc.curDB.priceBook.lookup.orderValueDiscounts.ResetAllCache()
                End If


            Case Is = "SAGE200DISC"
                If registration.isProVersion("Import Discount List", True) Then
                    Dim newObj As New ImportSage200disc
                    If newObj.validateTags() Then
                        newObj.Import()
                        newObj = Nothing
                        acc.curDB.priceBook.lookup.groupDiscount.ResetAllCache()
                    End If
                Else
                    registration.youNeedProLicense()
                End If
            Case Is = "SAGE200DISCSTK"
                If registration.isProVersion("Import Stock Discount Records", True) Then
                    Dim newObj As New ImportSage200discStk
                    If newObj.validateTags() Then newObj.Import() : newObj = Nothing
                Else
                    registration.youNeedProLicense()
                End If
            Case Is = "SAGE200DISCGRP"
                If registration.isProVersion("Import Stock Group Discount Records", True) Then
                    Dim newObj As New ImportSage200discGrp
                    If newObj.validateTags() Then newObj.Import() : newObj = Nothing
                Else
                    registration.youNeedProLicense()
                End If
            Case Is = "SAGE200DISCLINK"
                If registration.isProVersion("Import Stock Discount Link Records", True) Then
                    Dim newObj As New ImportSage200discLink
                    If newObj.validateTags() Then newObj.Import() : newObj = Nothing
                Else
                    registration.youNeedProLicense()
                End If
            Case Is = "SAGE200MANBOM"
                If checkDefaultNominalCodes() = False Then Exit Sub
                ' Each manufacturing case makes its licence call with a module description before
                ' the importer is built. Each then clears only the manufacturing cache for the
                ' kind of record it imported.
                registration.isProVersion("Module:Manufacturing - Import BOM Records", True)
                Dim newObj As New ImportSage200manBOM
                newObj.Import()
                newObj = Nothing
                acc.curDB.manufacturing.bom.ResetAllCache()
            Case Is = "SAGE200MANBOMITEM"
                If checkDefaultNominalCodes() = False Then Exit Sub
                registration.isProVersion("Module:Manufacturing - Import BOM Record Structure", True)
                Dim newObj As New ImportSage200manBOMitem
                newObj.Import()
                newObj = Nothing
                acc.curDB.manufacturing.bom.ResetAllCache()
            Case Is = "SAGE200MANOPREG"
                If checkDefaultNominalCodes() = False Then Exit Sub
                registration.isProVersion("Module:Manufacturing - Import BOM Operation Record", True)
                Dim newObj As New ImportSage200manOpReg
                newObj.Import()
                newObj = Nothing
                acc.curDB.manufacturing.operations.ResetAllCache()
            Case Is = "SAGE200MANOPREGRES"
                If checkDefaultNominalCodes() = False Then Exit Sub
                registration.isProVersion("Module: Manufacturing - Import BOM Operation Record", True)
                Dim newObj As New ImportSage200manOpRegRes
                newObj.Import()
                newObj = Nothing
                acc.curDB.manufacturing.operationsResource.ResetAllCache()
            Case Is = "SAGE200MANLAB"
                If checkDefaultNominalCodes() = False Then Exit Sub
                registration.isProVersion("Module: Manufacturing - Import Manufacturing Labour Record", True)
                Dim newObj As New ImportSage200manLabour
                newObj.Import()
                newObj = Nothing
                acc.curDB.manufacturing.labour.ResetAllCache()
            Case Is = "SAGE200MANMAC"
                If checkDefaultNominalCodes() = False Then Exit Sub
                registration.isProVersion("Module: Manufacturing - Import Manufacturing Machine Record", True)
                Dim newObj As New ImportSage200manMachine
                newObj.Import()
                newObj = Nothing
                acc.curDB.manufacturing.machines.ResetAllCache()
            Case Is = "SAGE200MANTOOL"
                If checkDefaultNominalCodes() = False Then Exit Sub
                registration.isProVersion("Module: Manufacturing - Import Manufacturing Tool Record", True)
                Dim newObj As New ImportSage200manTool
                newObj.Import()
                newObj = Nothing
                acc.curDB.manufacturing.tools.ResetAllCache()
            Case Is = "SAGE200MANTOOLGRP"
                If checkDefaultNominalCodes() = False Then Exit Sub
                registration.isProVersion("Module: Manufacturing - Import Manufacturing Tool Record", True)
                Dim newObj As New ImportSage200manToolGrp
                newObj.Import()
                newObj = Nothing
                acc.curDB.gl.lookup.department.ResetAllCache()
            Case Is = "SAGE200MANMACGRP"
                If checkDefaultNominalCodes() = False Then Exit Sub
                Dim newObj As New ImportSage200manMachineGrp
                registration.isProVersion("Module: Manufacturing - Import Manufacturing Machine Record", True)
                newObj.Import()
                newObj = Nothing
                acc.curDB.gl.lookup.department.ResetAllCache()
            Case Is = "SAGE200MANLABGRP"
                If checkDefaultNominalCodes() = False Then Exit Sub
                Dim newObj As New ImportSage200manLabourGrp
                registration.isProVersion("Module: Manufacturing - Import Manufacturing Labour Record", True)
                newObj.Import()
                newObj = Nothing
                acc.curDB.gl.lookup.department.ResetAllCache()
            Case Is = "SAGE200TRANSRECEIPT"
                If checkDefaultNominalCodes() = False Then Exit Sub
                registration.isProVersion("Module: Extras - Import Sales Recipts", True)
                importType = zSage200importType.Sage200TransReceipt
                Dim newObj As New Sage200Import_Tran_Top(importType)
                SageMessage = "While on evaluation 'PostTrans Eval' written" & _
                                    " to description on some lines."
                registration.WarnEvaluationRestrictions(SageMessage)
                newObj.Import_Transaction("Evaluation Mode:'PostTrans Eval' written to description on some lines.")
                newObj = Nothing

            ' Projects are imported only when validateTags returns True, but newObj is set to
            ' Nothing whichever way the check goes.
            Case Is = "SAGE200PROJ"
                registration.isProVersion("Module:Projects - Import Project Records", True)
                Dim newObj As New ImportSage200proj
                If newObj.validateTags Then
                    newObj.Import()
                End If
                newObj = Nothing
            Case Is = "SAGE200PROJGROUP"
                ' The project group, project resource and project expense item tags only show a
                ' message and import nothing. The cleanup after End Select still runs for them.
                MsgBox("At present this data cannot be imported...", MsgBoxStyle.Critical, ApplicationName)
            Case Is = "SAGE200PROJITEM"
                If registration.isProVersion("Import Project Item Records", True) Then
                    If checkDefaultNominalCodes() = False Then Exit Sub
                    Dim newObj As New ImportSage200projItem
                    newObj.Import()
                    newObj = Nothing
                    acc.curDB.jobCosting.costItem.ResetAllCache()
                    acc.curDB.jobCosting.projectCostItem.ResetAllCache()
                End If
            Case Is = "SAGE200PROJRES"
                MsgBox("At present this data cannot be imported... Future development", MsgBoxStyle.Critical, ApplicationName)

            Case Is = "SAGE200PROJTIME"

                ' Project time and expense imports do not call checkDefaultNominalCodes, unlike
                ' the other cases that use Sage200Import_Tran_Top, so they go ahead without a
                ' suspense account being set.
                registration.isProVersion("Module:Projects - Import Time Records", True)

                windowManager.frmSummaryDisplayRemoveDontShowAgain(templateStructControl.GetCurrentAlCell)
                importType = zSage200importType.Sage200projTime

                Dim newObj As New Sage200Import_Tran_Top(importType)
                SageMessage = "While on evaluation 'PostTrans Eval' written" & _
                                    " to description on some lines."
                registration.WarnEvaluationRestrictions(SageMessage)
                newObj.Import_Transaction("Evaluation Mode:'PostTrans Eval' written to description on some lines.")
                newObj = Nothing

            Case Is = "SAGE200PROJEXP"

                registration.isProVersion("Module:Projects - Import Expense Records", True)

                windowManager.frmSummaryDisplayRemoveDontShowAgain(templateStructControl.GetCurrentAlCell)
                importType = zSage200importType.Sage200projExp

                Dim newObj As New Sage200Import_Tran_Top(importType)
                SageMessage = "While on evaluation 'PostTrans Eval' written" & _
                                    " to description on some lines."
                registration.WarnEvaluationRestrictions(SageMessage)
                newObj.Import_Transaction("Evaluation Mode:'PostTrans Eval' written to description on some lines.")
                newObj = Nothing

            Case Is = "SAGE200PROJEXPITEM"
                MsgBox("At present this data cannot be imported... Future development", MsgBoxStyle.Critical, ApplicationName)
        End Select
        ' The auto-create switch is forced to False again, so whatever an importer left it at does
        ' not last beyond this import.
        acc.curDB.gl.SW_autoCreateNomCCdepCombinations = False
        ' A soft reset of the database cache follows every import that reaches this point, on top
        ' of any targeted cache clearing done in the case itself.
        acc.curDB.ResetCacheSoft()
        ' This marker is only written when the sub runs to the end. If LastErrorPosition2 still
        ' holds an earlier value, the last run stopped early or failed.
        LastErrorPosition2 = "DoImportData DONE"
    End Sub
    ''' <summary>
    ''' Reports whether a default suspense control account is set. It returns False and shows a
    ''' critical message when GetControlAccount_Suspense returns an empty string; any other value
    ''' returns True. Callers exit at once on False.
    ''' </summary>
    Function checkDefaultNominalCodes() As Boolean
        If acc.curDB.gl.lookup.controlCode.GetControlAccount_Suspense = "" Then
            MsgBox("No default suspense acocunt setup in Sage 200.   Please set default Nominal Accounts before proceeding...", MsgBoxStyle.Critical, ApplicationName)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs the extract for the current template tag into the sheet. There is no nominal-code check
    ''' and no licence gate, except for the product group case.
    ''' </summary>
    Public Sub DoExtractData()
        ' The stage marker is set before setLastPos, so it names the tag even when setLastPos
        ' itself fails.
        LastErrorPosition2 = "DoExtractData Stage 1 " & templateStructControl.GetCurrentAlCell
        Call setLastPos("ExtractData:" & templateStructControl.GetCurrentAlCell, "X")

        ' The same upper-casing as in DoImportData applies here. Tags with no case here, such as
        ' the nominal, cashbook, receipt, project-time and project-expense transaction tags,
        ' extract nothing and go straight to the soft reset.
        Select Case UCase(templateStructControl.GetCurrentAlCell)
            Case Is = "SAGE200TRANS"
                Dim newObj As New Sages200Extract
                ' The two transaction extracts receive the upper-cased tag as their fourth
                ' argument. Most other extract calls pass False in that position.
                Call newObj.Sage200trans(CheckResizeCols, addToExistingData, AndFilterUsingCodes, UCase(templateStructControl.GetCurrentAlCell))
                newObj = Nothing
            Case Is = "SAGE200TRANSADJ"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200transADJ(CheckResizeCols, addToExistingData, AndFilterUsingCodes, UCase(templateStructControl.GetCurrentAlCell))
                newObj = Nothing
            Case Is = "SAGE200NOM"
                Dim newObj As New Sages200Extract
                ' The fourth argument is False here and for the other master-data extracts, unlike
                ' the two transaction extracts above it.
                Call newObj.Sage200nom(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200COSTCENTRE"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200CostCentre(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200DEPART"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200Depart(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200PRICEBAND"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200priceBand(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200NOMREPCAT"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200nomRepCat(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200STKLOC"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200stkLoc(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200CUST"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200cust(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200SUPP"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200supp(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200ASSET"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200asset(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200CUSTCONT"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200custCont(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200CUSTDEL"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200custDel(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200SUPPCONT"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200suppCont(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200STKPRDGRP"
                Dim newObj As New Sages200Extract
                ' The pro-tag check runs after the extractor is built but before extraction. When
                ' it returns True the sub exits, and the soft reset and Done marker are skipped.
                If templateStructure.tagDefinitions.stopAndDisplayIfPROtags(registration.isProVersion("", True)) Then Exit Sub
                Call newObj.Sage200stkPrdGrp(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200STK"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200stk(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200STKBIN"
                Dim newObj As New Sages200Extract
                ' The bin extract takes five arguments: the upper-cased tag and also the
                ' Sage200stkBin import type, so the extractor knows which record layout it is
                ' writing.
                Call newObj.Sage200stkBin(CheckResizeCols, addToExistingData, AndFilterUsingCodes, UCase(templateStructControl.GetCurrentAlCell), zSage200importType.Sage200stkBin)
                newObj = Nothing
            Case Is = "SAGE200ORDVAL"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200ordVal(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200DISC"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200disc(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200DISCSTK"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200discStk(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200DISCGRP"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200discGrp(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200DISCLINK"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200discLink(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANBOM"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200manBOM(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANBOMITEM"
                ' BOM items are extracted by Sages200ExtractManBOMitem rather than
                ' Sages200Extract, through its own Sage200bomItem method.
                Dim newObj As New Sages200ExtractManBOMitem
                Call newObj.Sage200bomItem(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANOPREG"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200manOpReg(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANOPREGRES"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200manOpRegRes(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANLAB"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200manLabour(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANMAC"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200manMachine(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANTOOL"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200manTool(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANLABGRP"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200manLabourGrp(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANMACGRP"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200manMachineGrp(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200MANTOOLGRP"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200manToolGrp(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing

            Case Is = "SAGE200PROJ"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200proj(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            ' Project groups, project resources and project expense items can be extracted here,
            ' although DoImportData only shows a message for those tags.
            Case Is = "SAGE200PROJGROUP"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200projGroup(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200PROJITEM"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200projItem(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200PROJRES"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200projRes(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
            Case Is = "SAGE200PROJEXPITEM"
                Dim newObj As New Sages200Extract
                Call newObj.Sage200projExpItem(CheckResizeCols, addToExistingData, AndFilterUsingCodes, False)
                newObj = Nothing
        End Select
        ' The cache gets a soft reset after every extract that reaches this point, as after
        ' imports.
        acc.curDB.ResetCacheSoft()
        LastErrorPosition2 = "DoExtractData Done"
    End Sub

End Class
