''' <summary>
''' Handles the Excel add-in's workbook, sheet and selection events and its ribbon buttons, passing
''' the work to shared helpers (excelHelper, templateStructControl, templateStructure,
''' windowManager, a1SheetSettings) and to the accounts back end picked by
''' settings.overideAccountsAppID or settings.AccountsAppID. Workbook open and activate set the
''' caller's IsPOSTTRANSsheet flag from whether the settings sheet exists, and SheetChange reads
''' that flag to decide whether DoLookup runs. The import, file import, extract and clear buttons
''' call SetInhibitEvent(True), run InialiseEverything and LoadStructure, do their job, and then
''' call doneJob and SetInhibitEvent(False) in Finally, so the event handlers ignore the sheet
''' writes they make. SelectionChanged moves the cursor along the header and line cursor paths.
''' DoLookup and DoDoubleClick share LookupLastTimeDone, so an event within 0.1 seconds of the last
''' accepted one is dropped or checked as a drag.
''' </summary>
Public Class PostTrans

    ''' <summary>
    ''' Time of the last change or double-click accepted by DoLookup or DoDoubleClick. It starts at
    ''' DateTime.MinValue, so the first event always passes the 0.1 second test.
    ''' </summary>
    Dim LookupLastTimeDone As DateTime
    ''' <summary>
    ''' Header cell whose column was last sorted ascending by DoDoubleClick. When it is empty, the
    ''' next double-click on any header cell sorts ascending.
    ''' </summary>
    Dim LastDoubleClickRange As String = ""
    ''' <summary>
    ''' Column of the last accepted SheetChange, kept for drag detection in DoLookup. Zero means no
    ''' position is held, so a quick follow-up change is not checked as a drag.
    ''' </summary>
    Dim lastCol As Long = 0
    ''' <summary>
    ''' Row that goes with lastCol. Both are set together and cleared together in DoLookup.
    ''' </summary>
    Dim LastRow As Long = 0


    Public Function getVersion() As String
        Return "V" & My.Application.Info.Version.ToString
    End Function


    ''' <summary>
    ''' Reports through the ByRef arguments whether the setup button should be locked. setSate
    ''' becomes True only when the settings sheet was found; if anything throws, both outputs keep
    ''' the values the caller passed in.
    ''' </summary>
    Public Sub ShowHideSetupButton(ByVal ActiveWindow As Object, ByRef setSate As Boolean, ByRef stateToSet As Boolean)
        Try
            Dim EXxlWorkSheet As Excel._Worksheet
            ' Sheets(name) on a workbook with no sheet of that name raises an error, which the
            ' empty Catch absorbs, so the outputs are left untouched in that case.
            EXxlWorkSheet = CType(ActiveWindow, Excel.Window).Application.Sheets(settings.settingsSheetName)
            If Not EXxlWorkSheet Is Nothing Then
                Dim LockedStatus As String = EXxlWorkSheet.Range(sheetSettings.PostTrans_SetupButtonLockedCell).Text
                ' The state comes from the global lockout setting alone; the locked cell read just
                ' above does not change the result.
                If settings.globalSettings.isLockOutSettingsON Then
                    stateToSet = True
                Else
                    stateToSet = False
                End If
                setSate = True
                ' Releases the worksheet wrapper as soon as it has been used, so Excel is not kept
                ' alive by a stray COM reference.
                Runtime.InteropServices.Marshal.ReleaseComObject(EXxlWorkSheet)
            End If
            ' The window passed in is released here, so the caller should not use that reference
            ' after this call returns.
            Runtime.InteropServices.Marshal.ReleaseComObject(ActiveWindow)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the setup-button lock by writing the text "FALSE" into the lock cell of the settings
    ''' sheet. If the sheet is missing or the write fails, the error is swallowed and nothing
    ''' changes.
    ''' </summary>
    Public Sub ButtonUnlock(ByVal ActiveWindow As Object)
        Try
            Dim EXxlWorkSheet As Excel._Worksheet
            EXxlWorkSheet = CType(ActiveWindow, Excel.Window).Application.Sheets(settings.settingsSheetName)
            If Not EXxlWorkSheet Is Nothing Then
                EXxlWorkSheet.Range(sheetSettings.PostTrans_SetupButtonLockedCell).Value = "FALSE"
                Runtime.InteropServices.Marshal.ReleaseComObject(EXxlWorkSheet)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for Excel's SheetChange event. For template workbooks it turns AutoComplete off
    ''' and runs the lookup; for any other workbook it only turns AutoComplete back on.
    ''' </summary>
    Public Sub adxExcelEvents_SheetChange(
                ByVal Addin As Object,
                ByVal ExcelApp As Excel._Application,
                ByVal IsPOSTTRANSsheet As Boolean,
                ByVal sender As Object,
                ByVal sheet As Object,
                ByVal range As Object)

        If IsPOSTTRANSsheet Then
            ' AutoComplete stays off while a template sheet is being edited, and the else branch
            ' restores it once changes come from other workbooks.
            excelHelper.ExcelEnableAutoComplete(False)
            DoLookup(Addin, ExcelApp, sender, sheet, range)
        Else
            excelHelper.ExcelEnableAutoComplete(True)
        End If

        '>>>>>DO NOT ADD CODE AFTER HERE
        '- it should be done in dolookup.
    End Sub

    ''' <summary>
    ''' Binds excelHelper to the opened workbook's Excel instance, then marks the workbook as a
    ''' template or not, depending on whether its settings sheet exists. The result goes back
    ''' through IsPOSTTRANSsheet, which later events use.
    ''' </summary>
    Public Sub adxExcelEvents_WorkbookOpen(
                ByVal Addin As Object,
                ByVal ExcelApp As Excel._Application,
                ByRef IsPOSTTRANSsheet As Boolean,
                ByVal ShowEvents As Boolean)

        ' Must run before testDoesSettingsSheetExist, because that test works on the workbook
        ' excelHelper is bound to.
        excelHelper.ExcelInitialise200(Addin, ExcelApp)

        ' The same settings-sheet test drives both the change flag passed to templateStructControl
        ' and the caller's IsPOSTTRANSsheet, so the two always agree.
        If Not sheetSettings.testDoesSettingsSheetExist Then
            If ShowEvents Then MsgBox("Workbook open Postrans=NO")
            templateStructControl.ChgWorkbookHasChanged(False)
            IsPOSTTRANSsheet = False
        Else
            If ShowEvents Then MsgBox("Workbook open Postrans=YES")
            templateStructControl.ChgWorkbookHasChanged(True)
            IsPOSTTRANSsheet = True
        End If
        '>>>>>DO NOT ADD CODE AFTER HERE
        '- it should be done in dolookup.
    End Sub

    '- change properties 
    '- close down all windows
    Public Sub adxExcelEvents_WorkbookActivate(
                ByVal Addin As Object,
                ByVal ExcelApp As Excel._Application,
                ByRef IsPOSTTRANSsheet As Boolean,
                ByVal ShowEvents As Boolean)
        Try
            ' Releases what excelHelper holds and binds again, so each activation works against
            ' the workbook that has just become active. Any error is swallowed and
            ' IsPOSTTRANSsheet keeps its previous value.
            excelHelper.ExcelRelease()
            excelHelper.ExcelInitialise200(Addin, ExcelApp)

            If Not sheetSettings.testDoesSettingsSheetExist Then
                If ShowEvents Then MsgBox("WorkbookActivate open Postrans=NO")
                IsPOSTTRANSsheet = False
            Else
                If ShowEvents Then MsgBox("WorkbookActivate open Postrans=YES")
                IsPOSTTRANSsheet = True
                ' Only template workbooks flag a sheet change here. Non-template workbooks leave
                ' the structure flags as they were.
                templateStructControl.ChgSheetHasChanged(True)
            End If
        Catch ex As Exception
        End Try
        '>>>>>DO NOT ADD CODE AFTER HERE
        '- it should be done in dolookup.
    End Sub

    '- change properties 
    '- close down all windows
    Public Sub adxExcelEvents_SheetActivate(
                ByVal ExcelApp As Excel._Application,
                ByRef IsPOSTTRANSsheet As Boolean,
                ByVal ShowEvents As Boolean)

        Try
            ' Tag windows are hidden on every sheet switch, template or not, before the flag is
            ' looked at.
            windowManager.showTagsWindows(False)
            ' Uses the flag set by an earlier workbook open or activate event; the settings sheet
            ' is not tested again here.
            If IsPOSTTRANSsheet Then
                If ShowEvents Then MsgBox("SheetActivate : Sheet has changed")
                templateStructControl.ChgSheetHasChanged(True)
            Else
                templateStructControl.ChgSheetHasChanged(False)
                '>>>>>DO NOT ADD CODE AFTER HERE
                '- it should be done in dolookup.
            End If
        Catch ex As Exception
        End Try


    End Sub

    Public Sub AddinModule_AddinStartupComplete(
                    addInModule As Object,
                    ByRef IsPOSTTRANSsheet As Boolean,
                    ByVal ShowEvents As Boolean,
                    ByRef RegisterPath As String)

        Try
            ' Settings are loaded before the window manager gets the add-in handle. A failure in
            ' either step is swallowed, and IsPOSTTRANSsheet and RegisterPath are not changed.
            settings.initialise()
            windowManager.SetHandleToAddinModule(addInModule)
        Catch ex As Exception
        End Try
        '>>>>>DO NOT ADD CODE AFTER HERE
        '- it should be done in dolookup.

    End Sub

    ''' <summary>
    ''' Returns True only when excelHelper could bind to Excel and Excel is not in cell-edit mode.
    ''' Silent suppresses the beep and prompt; DoLookup uses it so that sheet changes never pop up a
    ''' message.
    ''' </summary>
    Private Function InialiseEverything(ByVal Addin As Object, ByVal ExcelApp As Excel._Application, Optional Silent As Boolean = False) As Boolean

        InialiseEverything = False

        Dim ReturnStatus As Boolean = excelHelper.ExcelInitialise200(Addin, ExcelApp)
        If ReturnStatus Then
            'Excel is ready, check sheet
            If excelHelper.ExcelIsEditing() Then
                If Not Silent Then
                    Media.SystemSounds.Beep.Play()
                    MsgBox("Please finish editing the sheet!" + vbNewLine + vbNewLine + "Move cursor out of current cell and try button again.")
                End If
            Else
                InialiseEverything = True
            End If
        End If

    End Function


    ''' <summary>
    ''' Because this takes a parameter, it is an overload and not the Object.Finalize used by the
    ''' garbage collector; it runs only when called explicitly.
    ''' </summary>
    Public Sub Finalize(ByVal ShowEvents As Boolean)
        If ShowEvents Then MsgBox("Finalize")
        ' Excel references are dropped before the windows are closed.
        excelHelper.ExcelRelease()
        windowManager.ALLClose()
    End Sub

    Public Sub ButtonSupport(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)

        ' Any failure below falls through to the next statement, so the help page still opens with
        ' whatever values were gathered, possibly empty.
        On Error Resume Next

        Dim LastCellCommentRefO As String = ""
        ' Reads the comment on cell A1 and keeps only the code ExtractCode takes from it, using
        ' line breaks as separators. The result is sent as the a1 query value.
        LastCellCommentRefO = excelHelper.ActiveSheetGetCellCommentRef(1, 1)
        If LastCellCommentRefO <> "" Then LastCellCommentRefO = Tools.Text.ExtractCode(LastCellCommentRefO, False, vbNewLine)

        Dim LicenseID As String = ""
        LicenseID = registrationV2.LicenseID

        ' Opens the support page in the default browser with the licence id, the accounts app id
        ' and the version as three zero-padded parts. For example, version 2.5.17 is sent as
        ' 002_005_017.
        Tools.Internet.OpenURLInBrowser("https://www.helpdesk.example/Reg/supportQ2/question.aspx?id=" & LicenseID & "&appID=" & settings.AccountsAppID & "&v=" & Format(My.Application.Info.Version.Major, "000") & "_" & Format(My.Application.Info.Version.Minor, "000") & "_" & Format(My.Application.Info.Version.Build, "000") & "&a1=" & LastCellCommentRefO)

    End Sub
    Public Sub ButtonImport(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)

        ' Cleared at the start of each import, so a posting type from an earlier run does not
        ' carry over.
        PostingTypeToUsage = ""

        ' Unlike ImportFile, which stops when no sheet is open, this creates a new sheet and
        ' carries on.
        If Not excelHelper.WorkbookIsASheetOpen() Then
            excelHelper.WorkbookCreateNewSheet()
        End If

        Dim ErrorMsg As String = ""
        Dim WasSuccessfull As Boolean = False 'True if the complete should be called.

        Tools.timer.start()
        ' From here until the Finally, SelectionChanged and DoLookup return early, so the cells
        ' written by the import do not trigger lookups or cursor moves.
        SetInhibitEvent(True)
        ' The lock state is read once and restored in Finally, so a protected sheet is unprotected
        ' only for the time the import runs.
        Dim IsSheetLocked As Boolean = excelHelper.FuncIsSheetLocked()
        If IsSheetLocked Then
            excelHelper.FuncSheetLocked(False)
        End If
        setLastPos("ButtonImport : Initialisation", "")
        Tools.logs.debugPrintLine("ButtonImport", "=============== Button Pressed ==================", "", "", "", "", "", "", "", "", "", 1024000)

        Try
            ' Windows are hidden during the import and shown again in Finally, whatever the
            ' outcome.
            windowManager.AllHide(True)

            If InialiseEverything(Addin, ExcelApp) Then

                Debug.Print("Read Sheet:" & Tools.timer.getTimeElapsed)
                Tools.timer.start()

                ' Set before LoadStructure runs, so it records that initialisation passed even if
                ' loading the structure fails.
                WasSuccessfull = True 'To prevent doneJobs from being called too soon
                setLastPos("ButtonImport : Load excel structure", "")
                ' Loading the structure for the import action is the gate for every back end
                ' below; if it returns False, the only further step is the cleanup in Finally.
                If templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton) Then

                    Debug.Print("Read Tag done:" & Tools.timer.getTimeElapsed)
                    Tools.timer.start()

                    LastErrorPosition2 = "ButtonImport stage 1"

                    'Make sure any last minute key details are set to default
                    templateStructure.RowCurrentSetDefaultForImport()
                    ' Current-row defaults and the deletion warning are reset before each import,
                    ' so state left by the previous run is not reused.
                    templateStructure.warnAboutDeletionReset()

                    ' Company code 0 is read once and handed to connectToAccountsIfNeedBe, which
                    ' opens the accounts connection only when it is needed.
                    Dim MultiCompCode As String = templateStructControl.GetMultiCompanyCode(0)

                    LastErrorPosition2 = "ButtonImport stage 2"

                    ' "DB" routes the import to the test database object; "200" goes to the
                    ' accounts import. Any other value skips the import, but doneJob still runs.
                    Select Case settings.overideAccountsAppID

                        Case "DB"
                            Dim TestDB As New zTestDatabase
                            TestDB.ImportData()
                            TestDB = Nothing
                        Case "200"

                            LastErrorPosition2 = "ButtonImport stage 3"
                            If templateStructControl.connectToAccountsIfNeedBe(MultiCompCode, False) Then
                                ' Setting 62 is read as a boolean into SW_PostAllSilently before
                                ' the import starts, so the import sees the current sheet value.
                                SW_PostAllSilently = a1SheetSettings.GetSettingA1(62, zA1SheetSettings.a1DataTypes.a1boolean, False)

                                ' The registration check comes after the connection is made, so an
                                ' unregistered user still connects but nothing is imported.
                                If registration.IsRegisteredImportButton() Then
                                    Dim st200 As New Sage200Top
                                    Tools.logs.debugPrintLine("ButtonImport", "InialiseEverything & LoadStructure OK", "", "", "", "", "", "", "", "", "", 1024000)
                                    st200.DoImportData()
                                    st200 = Nothing
                                End If

                            End If


                    End Select

                End If
            End If

        Catch ex As Exception

            ' Errors are reported with Err.Number, and the status window is closed so it is not
            ' left on screen after a failed import.
            templateStructure.displayAndSendError(ex, "IMPORT", Err.Number)
            windowManager.frmStatusClose()

        Finally

            ' Runs on success, failure and early exit alike, so the import action is always marked
            ' finished.
            templateStructControl.doneJob(zStructureControl.doneJobTypes.actionOnImportButton)

            ' The sheet is re-protected only if it was protected at the start.
            If IsSheetLocked Then
                excelHelper.FuncSheetLocked(True)
            End If
            SetInhibitEvent(False)
            windowManager.AllHide(False)

            If WasSuccessfull Then
            End If

        End Try

        '>>>>>DO NOT ADD CODE AFTER HERE
        '- it should be done in actProcessAfterImport
    End Sub


    ''' <summary>
    ''' Imports from a file into the open template sheet, following the same steps as ButtonImport
    ''' up to loading the structure and resetting defaults. It does not unlock the sheet and does
    ''' not call any accounts back end.
    ''' </summary>
    Public Sub ImportFile(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)

        Dim ErrorMsg As String = ""
        Dim WasSuccessfull As Boolean = False 'True if the complete should be called.

        ' With no sheet open this returns before SetInhibitEvent, so there is nothing for a
        ' Finally to undo.
        If Not excelHelper.WorkbookIsASheetOpen() Then Exit Sub

        Tools.timer.start()
        SetInhibitEvent(True)

        setLastPos("ImportFile : Initialisation", "")
        Try

            windowManager.AllHide(True)
            If InialiseEverything(Addin, ExcelApp) Then

                Debug.Print("Read Sheet:" & Tools.timer.getTimeElapsed)
                Tools.timer.start()

                WasSuccessfull = True 'To prevent doneJobs from being called too soon
                setLastPos("ButtonImport : Load excel structure", "")
                If templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnImportButton) Then

                    Debug.Print("Read Tag done:" & Tools.timer.getTimeElapsed)
                    Tools.timer.start()

                    LastErrorPosition2 = "ButtonImport stage 1"

                    'Make sure any last minute key details are set to default
                    templateStructure.RowCurrentSetDefaultForImport()
                    templateStructure.warnAboutDeletionReset()

                    Dim MultiCompCode As String = templateStructControl.GetMultiCompanyCode(0)

                    ' The A1 settings are read again before the file import, so the importer works
                    ' with the sheet's current values.
                    a1SheetSettings.ReRead()
                    Dim zf As New zfileImport
                    zf.ImportFile()
                    zf = Nothing

                End If
            End If

        Catch ex As Exception

            templateStructure.displayAndSendError(ex, "File" & "IMPORT", Err.Number)
            windowManager.frmStatusClose()

        Finally


            ' doneJob uses the import-button job type, so a file import is finished the same way
            ' as the import button.
            templateStructControl.doneJob(zStructureControl.doneJobTypes.actionOnImportButton)

            SetInhibitEvent(False)

            If WasSuccessfull Then
            End If

        End Try

        '>>>>>DO NOT ADD CODE AFTER HERE
        '- it should be done in actProcessAfterImport

    End Sub


    ''' <summary>
    ''' Extracts data from the accounts into the sheet. Static templates call the extract directly;
    ''' dynamic templates branch on the template type held in the AL cell and may first ask whether
    ''' to fill outstanding invoices, show debtors or copy or edit transactions.
    ''' </summary>
    Public Sub ButtonExtract(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)

        If Not excelHelper.WorkbookIsASheetOpen() Then
            excelHelper.WorkbookCreateNewSheet()
        End If

        Dim msg As String = ""

        Tools.timer.start()
        SetInhibitEvent(True)

        ' FuncSettings turns True once initialisation succeeds, and Finally uses it to restore
        ' screen updating only when it may have been changed.
        Dim FuncIsEditing As Boolean = False
        Dim FuncSettings As Boolean = False

        setLastPos("ButtonExtract : Initialisation", "")
        Tools.logs.debugPrintLine("ButtonExtract", "=============== Button Pressed ==================", "", "", "", "", "", "", "", "", "", 1024000)

        Try

            windowManager.AllHide(True)
            If InialiseEverything(Addin, ExcelApp) Then

                FuncSettings = True

                setLastPos("ButtonExtract : Load excel structure", "")

                Debug.Print("Read Sheet:" & Tools.timer.getTimeElapsed)
                Tools.timer.start()

                ' Created before the structure is loaded and set to Nothing at the end of the
                ' successful-initialisation block; both the static path and the product-extract
                ' path use it.
                Dim Sage200 As New Sage200Top
                If templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnExtractButton) Then

                    LastErrorPosition2 = "ButtonExtract stage 1"

                    'Make sure any last minute key details are set to default
                    templateStructure.RowCurrentSetDefaultForImport()

                    Tools.logs.debugPrintLine("ButtonExtract", "InialiseEverything & LoadStructure OK", "", "", "", "", "", "", "", "", "", 1024000)

                    ' Static templates use overideAccountsAppID, which may select the test
                    ' database. The dynamic branch handles only "200".
                    If templateStructControl.IsStaticTemplate() Then

                        LastErrorPosition2 = "ButtonExtract stage 2"

                        LastErrorPosition2 = "ButtonExtract stage 4"

                        Dim MultiCompCode As String = templateStructControl.GetMultiCompanyCode(0)
                        LastErrorPosition2 = "ButtonExtract stage 5 lets go"

                        Select Case settings.overideAccountsAppID

                            Case "DB"
                                Dim TestDB As New zTestDatabase
                                TestDB.ExtractData()
                                TestDB = Nothing
                            Case "200"
                                If templateStructControl.connectToAccountsIfNeedBe(MultiCompCode, False) Then
                                    LastErrorPosition2 = "ButtonExtract stage 5 lets go 2"
                                    Tools.logs.debugPrintLine("ButtonExtract", "DoExtractData Static Data - Sage Open OK", "", "", "", "", "", "", "", "", "", 1024000)
                                    Sage200.DoExtractData()
                                End If
                        End Select


                    Else 'Dynamic so we still need to open a connection

                        LastErrorPosition2 = "ButtonExtract stage 7"

                        Select Case settings.overideAccountsAppID


                            Case "200"


                                Tools.logs.debugPrintLine("ButtonExtract", "DoExtractData Transactional Data - About to open Sage", "", "", "", "", "", "", "", "", "", 1024000)

                                ' The type name is upper-cased before matching, so the AL cell is
                                ' matched without regard to case.
                                Select Case UCase(templateStructControl.GetCurrentAlCell())

                                    Case "SAGE200TRANSRECEIPT"

                                        LastErrorPosition2 = "ImportHeaderValues THMatchBy"
                                        ' Called with True, in the same way as the other
                                        ' pro-version checks in this method.
                                        registration.isProVersion("Module: Extras - Import Sales Recipts", True)
                                        'The match list type determines how we treat the list.

                                        transHeaderMappings.ActiveSheetLoadHeader(True, True, True)
                                        ' The header is loaded before header tag 23 is read; T23
                                        ' decides which of the three prompts the user sees.
                                        Dim T23 As String = transHeaderMappings.GetHeaderCellValueByTagID(23)

                                        ' The comparison is exact, so only the upper-case text
                                        ' "MANUAL" offers to fill the sheet with outstanding
                                        ' invoices; any other value goes to the debtors-only
                                        ' prompt below.
                                        If T23 = "MANUAL" Then
                                            If MsgBox("Populate sheet with outstanding Invoices", CType(vbQuestion + vbYesNo, MsgBoxStyle), ApplicationName) = vbYes Then

                                                Dim MultiCompCode As String = templateStructControl.GetMultiCompanyCode(0)
                                                If templateStructControl.connectToAccountsIfNeedBe(MultiCompCode, False) Then

                                                    LastErrorPosition2 = "ButtonExtract Get bank account number"

                                                    ' The receipts matcher is created on first use and
                                                    ' kept in the shared variable, so later extracts
                                                    ' reuse the same instance.
                                                    If IsNothing(Sage200receiptsMatcher) Then Sage200receiptsMatcher = New Sage200Import_TransReciptsMatcher
                                                    ' Bills are written to the sheet only when fetching
                                                    ' the outstanding bills succeeds.
                                                    If Sage200receiptsMatcher.GetOutStandingBills("") Then
                                                        Dim zExtractBills As New Sage200Import_TransReceipts
                                                        zExtractBills.ExtractDateIntoSheet()
                                                        zExtractBills = Nothing
                                                    End If


                                                End If
                                            Else
                                                ' Answering No to filling the sheet leads to a
                                                ' second offer, which shows the debtors list without
                                                ' writing bills to the sheet.
                                                If MsgBox("Open Debtors list for analysis?", CType(vbQuestion + vbYesNo, MsgBoxStyle), ApplicationName) = vbYes Then
                                                    Dim MultiCompCode As String = templateStructControl.GetMultiCompanyCode(0)
                                                    If templateStructControl.connectToAccountsIfNeedBe(MultiCompCode, False) Then
                                                        If IsNothing(Sage200receiptsMatcher) Then Sage200receiptsMatcher = New Sage200Import_TransReciptsMatcher
                                                        If Sage200receiptsMatcher.GetOutStandingBills("") Then
                                                            Sage200receiptsMatcher.writeAndShowDebtors()
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' Outside MANUAL mode, the only choice offered is the
                                            ' debtors list.
                                            If MsgBox("Extract only works when in MANUAL mode as matching mode is ment for matching of data from external systems.  Open Debtors list for analysis?", CType(vbQuestion + vbYesNo, MsgBoxStyle), ApplicationName) = vbYes Then
                                                Dim MultiCompCode As String = templateStructControl.GetMultiCompanyCode(0)
                                                If templateStructControl.connectToAccountsIfNeedBe(MultiCompCode, False) Then
                                                    If IsNothing(Sage200receiptsMatcher) Then Sage200receiptsMatcher = New Sage200Import_TransReciptsMatcher
                                                    If Sage200receiptsMatcher.GetOutStandingBills("") Then
                                                        Sage200receiptsMatcher.writeAndShowDebtors()
                                                    End If
                                                End If
                                            End If
                                        End If

                                    ' Nominal transactions have no extract, so the user is told
                                    ' and nothing else happens.
                                    Case "SAGE200TRANSNOM"
                                        MsgBox("Extract not possible on this type of transaction...", vbInformation, ApplicationName)

                                    Case Else

                                        'First gather important information before hand..
                                        transHeaderMappings.ActiveSheetLoadHeader(True, True, True)
                                        ' Tag 239 counts as mapped if it appears either in the
                                        ' header mappings or in the tag definitions.
                                        Dim TREditCRC_Mapped As Boolean = transHeaderMappings.IsHeaderTagIDMapped(239)
                                        If Not TREditCRC_Mapped Then
                                            TREditCRC_Mapped = templateStructure.tagDefinitions.IsTagIDMapped(239)
                                        End If
                                        Dim TLEdCRC_Mapped As Boolean = templateStructure.tagDefinitions.IsTagIDMapped(2)
                                        Dim TLEdLineID_Mapped As Boolean = templateStructure.tagDefinitions.IsTagIDMapped(237)

                                        ' Exactly one of tags 2 and 237 being mapped is rejected.
                                        ' Both or neither are allowed.
                                        If (TLEdCRC_Mapped And Not TLEdLineID_Mapped) Or (Not TLEdCRC_Mapped And TLEdLineID_Mapped) Then
                                            MsgBox("If editing Transaction both TLEdCRC and TLEdLineID, must be mapped.", MsgBoxStyle.Critical, ApplicationName)
                                            ' Leaving here still runs the Finally, so doneJob,
                                            ' SetInhibitEvent(False) and the screen-updating
                                            ' restore all happen.
                                            Exit Sub
                                        End If

                                        ' Either the line tag 2 or the header tag 239 sends the
                                        ' extract down the copy or edit path instead of the
                                        ' product extract.
                                        If TLEdCRC_Mapped Or TREditCRC_Mapped Then
                                            LastErrorPosition2 = "ButtonExtract:Edit/Copy"
                                            If registration.isProVersion("Module: Pro - Copy/Edit Trasnactions", True) Then
                                                Dim et As New extractTransaction
                                                et.extract(TLEdCRC_Mapped, TREditCRC_Mapped)

                                            Else
                                                MsgBox("You need the Pro version to Copy Transactions.", MsgBoxStyle.Critical, ApplicationName)
                                                Exit Sub
                                            End If
                                        Else
                                            If registration.isProVersion("Extract Products to sheet", True) Then

                                                Dim EOF As String = (templateStructure.RowGetEOFText)
                                                ' If the setting read into ExcludeZeroQtyLines (A1
                                                ' setting 7) is off, the user is offered to turn it
                                                ' on, and a Yes saves the setting straight away
                                                ' before the extract.
                                                Dim ExcludeZeroQtyLines = a1SheetSettings.GetSettingA1(7, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                                If Not ExcludeZeroQtyLines Then
                                                    If MsgBox("This Option should be used in conjunction with system option  ‘Switches >> Qty : Ignore 0 qty/hours Transactions (PRO)’, you should tick this switch else PostTrans willattempt to import all lines.  Turn this ON?", CType(vbCritical + vbYesNo, MsgBoxStyle), ApplicationName) = vbYes Then
                                                        a1SheetSettings.SetSettingA1(7, True, zA1SheetSettings.a1DataTypes.a1boolean, False)
                                                        a1SheetSettings.Save()

                                                    End If

                                                End If

                                                Dim MultiCompCode As String = templateStructControl.GetMultiCompanyCode(0)
                                                ' The connection is made only after the prompts, so
                                                ' a user who cancels or lacks the pro version never
                                                ' connects.
                                                If templateStructControl.connectToAccountsIfNeedBe(MultiCompCode, False) Then
                                                    LastErrorPosition2 = "ButtonExtract stage 5 lets go 2"
                                                    Sage200.DoExtractData()
                                                End If
                                            Else
                                                MsgBox("You need the PRO version to extract products to sheet.", vbInformation, ApplicationName)

                                            End If
                                        End If
                                End Select

                        End Select


                    End If

                End If
                Sage200 = Nothing
            End If

        Catch ex As Exception


            templateStructure.displayAndSendError(ex, "EXTRACT", Err.Number)
            windowManager.frmStatusClose()


        Finally

            ' Marks the extract job as finished even after an error or an early exit.
            templateStructControl.doneJob(zStructureControl.doneJobTypes.actionOnExtractButton)

            SetInhibitEvent(False)

            windowManager.AllHide(False)
            ' Screen updating is switched back on only if initialisation passed.
            If FuncSettings Then
                excelHelper.ExcelSpeedScreenUpdating(True)
            End If
        End Try


        '>>>>>DO NOT ADD CODE AFTER HERE
        '- it should be done in actProcessAfterImport

    End Sub


    ''' <summary>
    ''' Opens the find window for pro users; anyone else is sent to the pro licence notice instead.
    ''' </summary>
    Public Sub ButtonFind(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)
        If registration.isProVersion("User Find button to access Register!", True) Then
            windowManager.showFindWindow()
        Else
            registration.youNeedProLicense()
        End If
    End Sub


    ''' <summary>
    ''' Clears all data from the open template. For transaction templates it then selects the cell
    ''' taken from HeaderCursorPath, so the next entry starts on the header path.
    ''' </summary>
    Public Sub ButtonClear(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)


        If Not excelHelper.WorkbookIsASheetOpen() Then
            MsgBox("Please open a PostTrans template first...")
            Exit Sub
        End If

        Dim WindowsOpen As String = ""
        Tools.timer.start()
        SetInhibitEvent(True)

        setLastPos("ButtonClear : Initialisation", "")
        Try

            windowManager.AllHide(True)
            If InialiseEverything(Addin, ExcelApp) Then
                setLastPos("ButtonClear : Load excel structure", "")
                If templateStructControl.LoadStructure(zStructureControl.loadTypes.actionOnClearButton) Then
                    Dim clearData As New zClearData
                    ' Asks zClearData for a full clear; the other arguments are passed as they
                    ' stand.
                    clearData.ClearData(False, zClearData.clearDataOtion.All, 0, False, -1)
                    clearData = Nothing
                    ' Only transaction templates move the cursor; static templates are left where
                    ' the clear ended.
                    If templateStructControl.IsTransactionTemplate() Then
                        '- move cursor...

                        a1SheetSettings.ReRead()

                        ' The A1 settings were read again just above, so the cursor cell reflects
                        ' the current path. Nothing is selected if ExtractCode returns an empty
                        ' string.
                        Dim sCell As String = Tools.Text.ExtractCode(a1SheetSettings.HeaderCursorPath, False, ",")
                        If sCell <> "" Then
                            excelHelper.ActiveSheetSelectCellRange(sCell)
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            templateStructure.displayAndSendError(ex, "CLEAR", Err.Number)
        Finally
            ' Unlike the import and extract buttons, this does not call AllHide(False) afterwards.
            templateStructControl.doneJob(zStructureControl.doneJobTypes.actionOnClearButton)
            SetInhibitEvent(False)
        End Try


        '>>>>>DO NOT ADD CODE AFTER HERE
        '- it should be done in actProcessAfterClear

    End Sub

    ''' <summary>
    ''' Shows the setup window for the open template. It creates the settings sheet when needed, and
    ''' the word returned by loadTagsFromDB decides whether the setup window opens in start-new
    ''' mode.
    ''' </summary>
    Public Sub ButtonSetup(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)

        setLastPos("ButtonSetup : Initialisation 1 ", "")

        If Not excelHelper.WorkbookIsASheetOpen() Then
            MsgBox("Please open a PostTrans template first...")
            Exit Sub
        End If

        ' A registration error is reported but does not stop the setup window from opening.
        Try
            registration.IsRegisteredSetupButton(False)
        Catch ex As Exception
            templateStructure.displayAndSendError(ex, "SETUP", Err.Number)
        End Try

        Dim tagstruct As String = ""

        setLastPos("ButtonDesign : Initialisation 2", "")

        Try

            If InialiseEverything(Addin, ExcelApp) Then

                ' The settings sheet is created if it is missing. The result is not acted on, so
                ' setup continues either way.
                If Not sheetSettings.testIfSettingSheetExistsAndCreate(True) Then

                End If

                ' The template type is taken from cell A1 and upper-cased before it is used to
                ' load the tags.
                Dim TemplateType As String = UCase(a1SheetSettings.GetTemplateTypeInCellA1())

                tagstruct = templateStructure.loadTagsFromDB(TemplateType, False)

                LastErrorPosition = "ButtonDesign : Write to Design Window"

                installation.uploadRegfilesIfNeedBe()

                ' "STARTNEW" first shows the form for a cell A1 with no tags, then opens setup in
                ' its new-template mode.
                If tagstruct = "STARTNEW" Then

                    windowManager.showfrmNoTagsInCellA1()

                    windowManager.showSetupWindow(True)
                Else
                    windowManager.showSetupWindow(False)
                End If

            End If


        Catch ex As Exception

            templateStructure.displayAndSendError(ex, "SETUP", Err.Number)
        End Try


    End Sub

    ''' <summary>
    ''' Opens the tags window for the open template, but only when the tags for the type named in
    ''' cell A1 load successfully.
    ''' </summary>
    Public Sub ButtonTags(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)


        setLastPos("ButtonDesign : Get Task window", "")

        If Not excelHelper.WorkbookIsASheetOpen() Then
            MsgBox("Please open a PostTrans template first...")
            Exit Sub
        End If

        Dim tagstruct As Boolean = False

        LastErrorPosition = "ButtonDesign : Initialisation"

        Try

            If InialiseEverything(Addin, ExcelApp) Then

                Dim TemplateType As String = UCase(a1SheetSettings.GetTemplateTypeInCellA1())

                tagstruct = templateStructure.loadTagsFromDB(TemplateType, False)

                ' The window is shown only on a True result; on a False result the button does
                ' nothing visible.
                If tagstruct Then

                    Dim ConnectToSageID As String = settings.AccountsAppID
                    If TemplateType = "PTTAGS" Then ConnectToSageID = "DB"

                    LastErrorPosition = "ButtonDesign : Write to Design Window"

                    windowManager.showTagsWindows(True)

                End If
            End If

        Catch ex As Exception
            templateStructure.displayAndSendError(ex, "TAGS", Err.Number)
            windowManager.frmStatusClose()
        End Try

    End Sub


    ''' <summary>
    ''' Loads the tags for the current template type and shows the help window. If initialisation
    ''' returns False, for example while a cell is being edited, no window is shown.
    ''' </summary>
    Public Sub ButtonHelp(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)


        LastErrorPosition = "ButtonHelp : Get Task window"
        Dim tagstruct As String = ""

        LastErrorPosition = "ButtonHelp : Initialisation"

        Try
            If InialiseEverything(Addin, ExcelApp) Then
                installation.uploadRegfilesIfNeedBe()
                Dim TemplateType As String = UCase(a1SheetSettings.GetTemplateTypeInCellA1())

                tagstruct = templateStructure.loadTagsFromDB(TemplateType, False)

                windowManager.showHelpWindow()
            End If
        Catch ex As Exception
            ' On any exception the help window is still shown, so help stays reachable when
            ' loading fails.
            windowManager.showHelpWindow()
        End Try


    End Sub


    ''' <summary>
    ''' Runs on every selection change. While the setup window is tracking cells it only refreshes
    ''' that window; otherwise it refreshes the windows and, when the move is one step along a
    ''' cursor path, moves the selection to the next cell on that path.
    ''' </summary>
    Public Sub SelectionChanged(ByVal Addin As Object, ByVal ExcelApp As Excel._Application)


        ' While a button job is running, the selection changes its writes cause are ignored.
        If IsInhibitEvent() Then Exit Sub

        Dim LastPositionRange As String = ""
        Dim CurrentRange As String

        Static TagAndLineUnchanged As Boolean = False

        excelHelper.ExcelInitialise200(Addin, ExcelApp)


        ' In tracking mode no cursor steering or structure loading happens, which keeps cell
        ' picking in the setup window from being redirected.
        If frmSetupTrackCellMovement Or frmSetupTrackColumnMovement Then
            Dim eActiveCell As Excel.Range = ExcelApp.Selection()
            windowManager.frmSetupRefreshMeWhenCellChanges(eActiveCell)
            Runtime.InteropServices.Marshal.ReleaseComObject(eActiveCell)
            TagAndLineUnchanged = True
        Else

            Tools.timer.start()
            Dim eActiveCell As Excel.Range = ExcelApp.Selection()
            windowManager.frmSetupRefreshMeWhenCellChanges(eActiveCell)
            If windowManager.frmTagsWindowsIsVisible Then
                windowManager.frmTagsWindowsRefreshMeWhenCellChanges(eActiveCell)
            End If

            ' The address is turned into a plain reference; for example "$C$5" becomes "C5", the
            ' form the cursor paths and message.currentCellPos use.
            CurrentRange = eActiveCell.Address(, , Excel.XlReferenceStyle.xlA1)
            CurrentRange = Replace(CurrentRange, "$", "")

            message.currentCellPos = CurrentRange


            If sheetSettings.CheckIfWorkbookHasChanged() Or TagAndLineUnchanged Then
                TagAndLineUnchanged = False
            End If

            ' loadStructureIfNeeedBe lets the structure be loaded only when needed, and steering
            ' is skipped when it fails.
            If templateStructControl.LoadStructure(zStructureControl.loadTypes.loadStructureIfNeeedBe) Then

                Dim Row As Long
                Dim Col As Long

                ' Row and Col receive the numbers of CurrentRange through ByRef; for "C5" that is
                ' row 5 and column 3.
                Call excelHelper.FuncGetColRowFromRange(CurrentRange, Row, Col)

                ' Rebuilds the previous position as a reference; for example column 4 and row 7
                ' give "D7".
                LastPositionRange = excelHelper.FuncGetColumnLetterFromNumber(LastPositionCol) & LastPositionRow

                ' The differences show how the cursor moved. Moving from C5 to D5 gives RowDiff 0
                ' and ColDiff 1; pressing Enter from C5 to C6 gives RowDiff 1 and ColDiff 0.
                Dim RowDiff As Long = Row - LastPositionRow
                Dim ColDiff As Long = Col - LastPositionCol
                Dim NewRange As String = ""


                ' Rows from the data start row down use the line path, which works on column
                ' letters; rows above it use the header path, which lists whole cell references.
                If Row >= templateStructure.PostTrans_DataStartRow Then

                    ' In the data area a move of one row down or one column right counts, whatever
                    ' the other difference is.
                    If RowDiff = 1 Or ColDiff = 1 Then
                        MovementInTransactionLine(LineCursorPath:="," & a1SheetSettings.LineCursorPath & ",", currentCellPos:=CurrentRange,
                                              LastPositionRange:=LastPositionRange, LastPositionRow:=LastPositionRow, LastPositionCol:=LastPositionCol, NewRange:=NewRange)
                    End If

                Else
                    ' In the header only a single straight step counts, either one right or one
                    ' down.
                    If (RowDiff = 1 And ColDiff = 0) Or (RowDiff = 0 And ColDiff = 1) Then
                        MovementInTransactionHeader(HeaderCursorPath:="," & a1SheetSettings.HeaderCursorPath & ",", currentCellPos:=CurrentRange,
                                                  LastPositionRange:=LastPositionRange, LastPositionRow:=LastPositionRow, LastPositionCol:=LastPositionCol, NewRange:=NewRange)

                    End If
                End If

                ' When a new target was chosen, its row and column replace the current ones before
                ' they are stored, so the next event measures from the cell the code selected.
                If NewRange <> "" Then
                    excelHelper.FuncGetColRowFromRange(NewRange, Row, Col)
                    CurrentRange = NewRange
                    excelHelper.ActiveSheetSelectCellRange(NewRange)
                End If


                'This only updates when the selection chnages
                LastPositionCol = Col
                ' Storing the position even when no move happened makes the next event compare
                ' against the cell actually selected now.
                LastPositionRow = Row


            End If

            ' The selection wrapper is released on every non-tracking path before the method
            ' returns.
            Runtime.InteropServices.Marshal.ReleaseComObject(eActiveCell)


        End If


    End Sub


    ''' <summary>
    ''' Picks the next or previous header cell after a single step. HeaderCursorPath arrives wrapped
    ''' in commas, for example ",B2,C2,D2,". If the last cell is found in it, NewRange becomes the
    ''' neighbour before it when Shift is held, or the one after it otherwise.
    ''' </summary>
    Sub MovementInTransactionHeader(ByVal HeaderCursorPath As String, ByVal currentCellPos As String, ByVal LastPositionRange As String, ByVal LastPositionRow As Long, ByVal LastPositionCol As Long, ByRef NewRange As String)
        '1- Consider As tag and lines have been created - we can assume that we will always be in a tag-line cursion

        'This should be based upon what the LineCursorPath and the CurrentCelPos

        If Len(HeaderCursorPath) < 3 Then Exit Sub
        ' Matching with the commas included stops "C2" from matching inside "C20". With
        ' ",B2,C2,D2," and "C2" the match is at position 4.
        Dim pPos As Long = InStr(HeaderCursorPath, "," & LastPositionRange & ",")

        If pPos > 0 Then

            ' Shift held during the move, as with Shift+Tab, means go back along the path.
            Dim GetShiftAndtabAombination As Boolean = My.Computer.Keyboard.ShiftKeyDown
            If GetShiftAndtabAombination Then
                ' For position 4 this takes ",B2", the text before the match, and ExtractLastWord
                ' picks the previous cell from it.
                Dim pPrevPart As String = Left(HeaderCursorPath, pPos - 1)
                Dim pPrevious As String = Tools.Text.ExtractLastWord(pPrevPart, ",", 0)
                NewRange = pPrevious
                ' When nothing comes before the match, the cell is the first on the path, and
                ' NewRange is taken from the path itself with ExtractCode.
                If NewRange = "" Then
                    NewRange = Tools.Text.ExtractCode(HeaderCursorPath, True, ",")
                    NewRange = Tools.Text.ExtractCode(HeaderCursorPath, False, ",")
                End If

            Else
                ' For position 4 this takes "C2,D2,", which starts at the matched cell, and
                ' ExtractCode picks the next cell from it.
                Dim pNext As String = Mid(HeaderCursorPath, pPos + 1)
                Dim pNextPos As String = Tools.Text.ExtractCode(pNext, True, ",")
                pNextPos = Tools.Text.ExtractCode(pNext, False, ",")
                NewRange = pNextPos
            End If

        End If

        'Didn't find the current field in the LineCursorPath

    End Sub


    ''' <summary>
    ''' Picks the next or previous line cell. LineCursorPath holds column letters wrapped in commas,
    ''' for example ",C,E,F,". The row is kept, and it changes by one only when the path wraps past
    ''' its end or its start.
    ''' </summary>
    Sub MovementInTransactionLine(ByVal LineCursorPath As String, ByVal currentCellPos As String, ByVal LastPositionRange As String, ByVal LastPositionRow As Long, ByVal LastPositionCol As Long, ByRef NewRange As String)
        '1- Consider As tag and lines have been created - we can assume that we will always be in a tag-line cursion

        'This should be based upon what the LineCursorPath and the CurrentCelPos

        If Len(LineCursorPath) < 3 Then Exit Sub
        ' The previous column number becomes a letter for the search; for example column 5 becomes
        ' "E", found in ",C,E,F," at position 3.
        Dim LastPositionColRef As String = excelHelper.FuncGetColumnLetterFromNumber(LastPositionCol)
        Dim pPos As Long = InStr(LineCursorPath, "," & LastPositionColRef & ",")
        Dim rEnterPressed As Boolean = windowManager.IsEnterPressed
        Dim GetShiftAndtabAombination As Boolean = My.Computer.Keyboard.ShiftKeyDown
        Debug.Print(" in list " & LineCursorPath & " found " & LastPositionColRef)

        If pPos > 0 Then

            Dim CurrentPositionColRef As String = Tools.Text.ExtractLetters(currentCellPos, 0, 0, 0)
            ' If the current column is itself on the path and Enter was not pressed, the move
            ' already landed on a path column, so nothing is changed.
            If InStr(LineCursorPath, "," & CurrentPositionColRef & ",") And Not rEnterPressed Then
                'We have not moved.  We are just entering in the data.
                'We don;t wat to move...
                Exit Sub
            End If


            If GetShiftAndtabAombination Then
                ' For position 3 this takes ",C", the part before the match, and the previous
                ' column comes from it.
                Dim pPrevPart As String = Left(LineCursorPath, pPos - 1)
                Dim pPrevious As String = Tools.Text.ExtractLastWord(pPrevPart, ",", 0)

                Debug.Print("PrevCol$ = " & LastPositionColRef & "     PrevColRef = " & pPrevious)


                ' When nothing is before the match, the cursor wraps to the last column of the
                ' path on the row above; for example leaving C7 backwards gives F6.
                If pPrevious = "" Then
                    pPrevious = Tools.Text.ExtractLastWord(Left(LineCursorPath, Len(LineCursorPath) - 1), ",", 0)
                    NewRange = pPrevious & (LastPositionRow - 1)
                    ' Wrapping above the first data row goes to a cell taken from HeaderCursorPath
                    ' instead, so the cursor never lands in the rows between the header and the
                    ' data.
                    If LastPositionRow - 1 < templateStructure.PostTrans_DataStartRow Then
                        'Back up 1 position - whoops somehow the entery must have been removed...
                        Dim RangeForID As String = a1SheetSettings.HeaderCursorPath
                        NewRange = Tools.Text.ExtractLastWord(RangeForID, ",", -1)
                        NewRange = Tools.Text.ExtractLastWord(RangeForID, ",", 0)
                    End If

                Else
                    NewRange = pPrevious & LastPositionRow
                End If

            Else
                ' For position 3 this takes "E,F,", which starts at the matched column, and the
                ' next column is taken from it.
                Dim pNext As String = Mid(LineCursorPath, pPos + 1)
                Dim pNextPos As String = Tools.Text.ExtractCode(pNext, True, ",")
                pNextPos = Tools.Text.ExtractCode(pNext, False, ",")
                Debug.Print("NextCol$ = " & pNext & "     NextColRef = " & pNextPos)
                ' With no next column the cursor wraps to the start of the path on the next row;
                ' for example leaving F6 forwards gives C7.
                If pNextPos = "" Then
                    pNextPos = Tools.Text.ExtractCode(LineCursorPath, True, ",")
                    pNextPos = Tools.Text.ExtractCode(LineCursorPath, True, ",")
                    NewRange = pNextPos & (LastPositionRow + 1)
                Else
                    NewRange = pNextPos & LastPositionRow
                End If
            End If
        End If

        'Didn't find the current field in the LineCursorPath

    End Sub


    ''' <summary>
    ''' Handles a double-click on the active sheet. On the row just above the data, a static
    ''' template is sorted by the clicked column; elsewhere in a transaction template, the header or
    ''' line lookup for the "200" back end runs and may set e.Cancel.
    ''' </summary>
    Public Sub DoDoubleClick(ByVal sender As Object, ByVal e As AddinExpress.MSO.ADXExcelSheetBeforeEventArgs)

        'This will only get invoked if you DoubleClick

        Dim TagRow As Long = templateStructure.GetDefaultRowNumberForTags

        ' With no tag row there is nothing to act on, and Excel's own double-click behaviour
        ' continues.
        If TagRow = 0 Then Exit Sub

        ' This shares the 0.1 second window with DoLookup, so a double-click that follows a sheet
        ' change almost at once is ignored.
        Dim interval As TimeSpan = DateTime.Now.Subtract(LookupLastTimeDone)
        Dim msg As String = ""
        If interval.TotalSeconds < 0.1 Then
            Exit Sub
        Else
            LookupLastTimeDone = DateTime.Now
        End If

        If Not IsInhibitEvent() Then


            Dim AddressCurrentCol As Long
            Dim AddressCurrentRow As Long

            excelHelper.ActiveGetCellAddressRef(AddressCurrentRow, AddressCurrentCol)


            ' Only the row directly above PostTrans_DataStartRow is a sort header. For example,
            ' with data starting at row 5, double-clicking row 4 sorts.
            If AddressCurrentRow = templateStructure.PostTrans_DataStartRow - 1 Then
                'The second row
                If templateStructControl.LoadStructure(zStructureControl.loadTypes.loadStructureIfNeeedBe) Then
                    If templateStructControl.IsStaticTemplate() Then

                        '1- sort into assending order .. 
                        Dim RangeForSorting As String = "A" & templateStructure.PostTrans_DataStartRow & ":" & excelHelper.ActiveSheetGetLastCol(True) & excelHelper.ActiveSheetGetLastRow()
                        ' The sort covers column A from the data start row to the sheet's last
                        ' column and row, keyed on the clicked cell.
                        Dim RangeOfOneCell As String = excelHelper.FuncGetColumnLetterFromNumber(AddressCurrentCol) & AddressCurrentRow

                        ' A second double-click on the same header sorts descending and clears the
                        ' memory, so a third sorts ascending again; a click on a different header
                        ' always starts ascending.
                        If RangeOfOneCell = LastDoubleClickRange Then
                            excelHelper.ActiveSheetSortRange(RangeForSorting, RangeOfOneCell, zExcel.xlSortOrder.xlDescending, "", zExcel.xlSortOrder.xlAscending, "", zExcel.xlSortOrder.xlAscending)
                            LastDoubleClickRange = ""
                        Else
                            excelHelper.ActiveSheetSortRange(RangeForSorting, RangeOfOneCell, zExcel.xlSortOrder.xlAscending, "", zExcel.xlSortOrder.xlAscending, "", zExcel.xlSortOrder.xlAscending)
                            LastDoubleClickRange = RangeOfOneCell

                        End If
                    End If
                End If

            Else
                If templateStructControl.LoadStructure(zStructureControl.loadTypes.loadStructureIfNeeedBe) Then
                    If templateStructControl.IsTransactionTemplate() Then
                        ' Rows above the default data row are handled as header tags, the rest as
                        ' line tags; other back ends do nothing here.
                        If AddressCurrentRow < templateStructure.GetDefaultRowNumberForData Then
                            Select Case settings.overideAccountsAppID
                                Case "200" : accLookup.DoDoubleClickOnHeaderTag(AddressCurrentRow, AddressCurrentCol, e.Cancel)
                            End Select
                        Else
                            ' This is a data area. get the Header/lines thing
                            Select Case settings.overideAccountsAppID
                                Case "200" : accLookup.DoDoubleClickOnLinesTag(AddressCurrentRow, AddressCurrentCol, e.Cancel)
                            End Select
                        End If

                    End If
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends a DRAGTAG command when two sheet changes in quick succession look like a cell dragged
    ''' between the tag row and the rows above it. The parameters shadow the fields of the same
    ''' names, and the payload is the case number followed by the two positions.
    ''' </summary>
    Sub checkForDragDrop(ByVal LastRow As Long, ByVal lastCol As Long, ByVal Row As Long, ByVal Col As Long)


        ' Case 1 covers a drag from the tag row to a row above it. For example, with tag row 4,
        ' moving from row 4 column 3 to row 2 column 3 sends "1|4|3|2|3".
        If LastRow = templateStructure.PostTrans_TagRow And Row < templateStructure.PostTrans_TagRow And LastRow <> Row Then
            'We have draged a cell from the default tag list to a left cell (where we expect a tag

            message.sendCommand("DRAGTAG", "1|" & LastRow & "|" & lastCol & "|" & Row & "|" & Col, "", "", "")

        ElseIf Row = templateStructure.PostTrans_TagRow And (LastRow < templateStructure.PostTrans_TagRow Or LastRow < templateStructure.PostTrans_TagRow + 1) And LastRow <> Row Then
            'We have draged a cell from the default tag list to a left cell (where we expect a tag

            message.sendCommand("DRAGTAG", "2|" & LastRow & "|" & lastCol & "|" & Row & "|" & Col, "", "", "")

        End If
    End Sub

    ''' <summary>
    ''' Reacts to a change on a template sheet. Multi-cell changes update the structure. A
    ''' single-cell change triggers the lookup named by the tag above it when the tag contains "^",
    ''' or a header lookup in the top rows of a transaction template, and a successful lookup sends
    ''' PASTE.
    ''' </summary>
    Sub DoLookup(
            ByVal Addin As Object,
            ByVal ExcelApp As Excel._Application,
            ByVal sender As Object,
            ByVal sheet As Object,
            ByVal range As Object)

        Dim DoStopAferEnd As Boolean = False
        Dim DoSendPASTE As Boolean = False

        Try

            Dim interval As TimeSpan = DateTime.Now.Subtract(LookupLastTimeDone)
            Dim WasSuccessfull As Boolean = False
            ' range is late-bound, so Column and Row are resolved when this runs and not checked
            ' at compile time.
            Dim Col As Long = range.Column
            Dim Row As Long = range.row

            ' A second change within 0.1 seconds is compared with the position saved by the first
            ' to spot a drag, and no lookup runs for it.
            If interval.TotalSeconds < 0.1 Then
                'possibly dragging..
                If lastCol > 0 Then
                    checkForDragDrop(LastRow, lastCol, Row, Col)
                End If

                ' The saved position is cleared, so a third quick change is not paired with the
                ' first one.
                lastCol = 0 : LastRow = 0
                Exit Sub
            Else
                LookupLastTimeDone = DateTime.Now
                ' Only an accepted change updates the time and position, which is why the drag
                ' test always compares with the first change of a burst.
                lastCol = Col : LastRow = Row
            End If


            ' While a button job is running, its own writes reach here and are ignored.
            If Not IsInhibitEvent() Then

                Dim IsTagRow = templateStructure.GetDefaultRowNumberForTags()
                ' Returning before DoSendPASTE is set means Finally does not call doneJob for a
                ' sheet without a tag row.
                If IsTagRow = 0 Then Exit Sub

                ' From here on, Finally calls doneJob even if a step below exits early or throws.
                DoSendPASTE = True

                Tools.timer.start()
                ' Silent initialisation means that a change made while Excel is busy does nothing
                ' and shows no prompt.
                If InialiseEverything(Addin, ExcelApp, True) Then

                    Dim CurrentRange As String = range.address & ","

                    ' An address containing ":" comes from a change to several cells, such as a
                    ' row insert; for example "$A$5:$H$5," is sent to the insert handler for
                    ' transaction templates.
                    If InStr(CurrentRange, ":") > 0 Then
                        'multiple cells selected
                        If templateStructControl.IsTransactionTemplate Then
                            sheetSettings.processAnInsertInTransactionStructure(CurrentRange)
                        End If

                        templateStructControl.ChgSheetDesignContentsHasChanged()
                    Else

                        ' When A1 setting 35 is on, single-cell changes are ignored. The Exit Sub
                        ' still runs the Finally, so doneJob is called.
                        If a1SheetSettings.GetSettingA1(35, zA1SheetSettings.a1DataTypes.a1boolean, False) Then
                            'dont do anything...
                            Exit Sub

                        End If

                        'single cell selected
                        Dim TagText As String = excelHelper.ActiveSheetGetCellTextByRef(IsTagRow, Col)

                        ' When a tag in the tag row is cleared, its cell comment is deleted as
                        ' well, so no stale comment is left behind.
                        If Row = templateStructure.PostTrans_TagRow Then
                            If TagText = "" Then
                                'If the tag is deleted then make sure the COMMENTS are also deleted
                                excelHelper.ActiveSheetClearCellCommentRef(Row, Col)
                            End If
                        End If

                        Debug.Print(Tools.timer.getTimeElapsed)

                        If templateStructControl.LoadStructure(zStructureControl.loadTypes.loadStructureIfNeeedBe) Then

                            If templateStructControl.IsStaticTemplate() Then

                                ' Row 3 of a static template runs the related lookup, and only for
                                ' tags that relatedLookupIsValidTagRow3 accepts.
                                If Row = 3 Then
                                    'relatedLookup can not be inside of a postTrans template - only links apointment with customer where et. This allows the program to carry out 2 linked lookups sequencially

                                    If accLookup.relatedLookupIsValidTagRow3(TagText) Then
                                        WasSuccessfull = accLookup.relatedLookupDoLookupOnTagRow3(Row, Col, TagText, False, False)

                                    End If

                                ElseIf Row >= templateStructure.GetDefaultRowNumberForData Or Row = 2 Then
                                    'Row 2
                                    If TagText <> "" Then

                                        ' Only tags containing "^" trigger a lookup. DoStopAferEnd
                                        ' then turns on error reporting, so errors before this
                                        ' point are swallowed without a message.
                                        If TagText.Contains("^") Then
                                            DoStopAferEnd = True
                                            Select Case settings.overideAccountsAppID
                                                Case "DB" : WasSuccessfull = Lookup.DoLookupOnTags(Row, Col, TagText)
                                                Case "200" : WasSuccessfull = accLookup.DoLookupOnTag(Row, Col, TagText, False, False)
                                            End Select
                                        End If

                                    End If

                                End If

                            Else 'below default row
                                ' Transaction templates choose their back end from AccountsAppID,
                                ' while the static branch above uses overideAccountsAppID.
                                If Row >= templateStructure.GetDefaultRowNumberForData Then


                                    If TagText <> "" Then

                                        If TagText.Contains("^") Then
                                            DoStopAferEnd = True
                                            Select Case settings.AccountsAppID
                                                Case "DB" : WasSuccessfull = Lookup.DoLookupOnTags(Row, Col, TagText)
                                                Case "200" : WasSuccessfull = accLookup.DoLookupOnTag(Row, Col, TagText, False, False)
                                            End Select
                                        End If
                                    End If
                                Else
                                    'row 3 or less
                                    If templateStructControl.IsTransactionTemplate() Then

                                        ' Header lookups run on rows above the default data row
                                        ' whether or not the tag is empty.
                                        DoStopAferEnd = True
                                        Select Case settings.AccountsAppID
                                            Case "DB" : WasSuccessfull = Lookup.DoLookupOnHeader(Row, Col, TagText)
                                            Case "200" : WasSuccessfull = accLookup.DoLookupOnHeader(Row, Col, TagText)
                                        End Select

                                    End If

                                    ' The header is marked as changed after every edit above the
                                    ' data rows, including edits in static templates.
                                    templateStructControl.ChgSheetHeaderContentsHasChanged()
                                End If
                            End If

                        End If
                    End If
                End If
            End If

            ' PASTE is sent only when the chosen lookup reported success; an exception skips it.
            If WasSuccessfull Then
                message.sendCommand("PASTE", "", "", "", "")
            End If

        Catch ex As Exception
            ' Errors are shown only once a lookup has been dispatched; earlier failures are
            ' dropped without a message.
            If DoStopAferEnd Then
                templateStructure.displayAndSendError(ex, "DoLOOKUP", Err.Number)
            End If

        Finally
            If DoSendPASTE Then
                templateStructControl.doneJob(zStructureControl.doneJobTypes.doLookup)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Creates the shared structure, lookup, accounts and settings objects used by every handler in
    ''' this class. Returns True only if all of them were built; on failure the error is reported
    ''' and the user is told the add-in will stay disabled.
    ''' </summary>
    Function InitSageObjectsOnStartUp(ByVal silent As Boolean) As Boolean

        InitSageObjectsOnStartUp = False


        Try
            LogToDocs_AddinExpress("InitSageObjects:Called")

            ' Objects are created in sequence, so an exception leaves any earlier ones in place
            ' and the later ones not created.
            templateStructControl = New zStructureControl
            Lookup = New zLookup

            acc = New SageLine200
            accLookup = New SageLine200Lookup
            a1SheetSettings = New zA1SheetSettings
            updateCellsAfterLookup = New zUpdateCellsAfterLookup


            InitSageObjectsOnStartUp = True

        Catch ex As Exception
            ' Reporting goes through templateStructure, which is not created in this method and is
            ' used here as it already stands.
            templateStructure.displayAndSendError(ex, "Initialise Sage Objects", Err.Number)
            MsgBox("PostTrans will disable its self until error is resolved", vbCritical, ApplicationName)
        End Try

    End Function

End Class
