' Decides when the active worksheet's template structure must be reread, drives that reload, and
' connects to an accounts company database. The change notifiers only set flags. LoadStructure
' consumes those flags, reloading tags, sheet contents, settings and the tag line through
' templateStructure, sheetSettings and transHeaderMappings, then clears them. An import, extract
' or clear run starts with LoadStructure for that stage, which sets ProcessingATransaction, and
' ends with doneJob, which clears it. Header reads are cached by LevelRead only inside such a run.
' connectToAccountsIfNeedBe opens or switches the company using settings cells A1, A13 and A14,
' and oneMinTick closes it on the 16th tick after the last connect or oneMinTock.
Option Explicit On
Imports System.Runtime.InteropServices.Marshal
Imports Sage.Accounting.Common


Public Class zStructureControl
    ''' <summary>
    ''' Stages passed to LoadStructure: the three button stages force a full reread and settings
    ''' reload, loadAfterCreatingNewTemplateAutomatically forces only a reread, and
    ''' loadStructureIfNeeedBe rereads only when a change flag or sheet switch calls for it.
    ''' </summary>
    Public Enum loadTypes
        actionOnImportButton
        actionOnExtractButton
        actionOnClearButton
        loadStructureIfNeeedBe
        loadAfterCreatingNewTemplateAutomatically
    End Enum

    ''' <summary>
    ''' Stages passed to doneJob; the three button stages end transaction processing, while doLookup
    ''' leaves ProcessingATransaction as it was.
    ''' </summary>
    Public Enum doneJobTypes
        actionOnImportButton
        actionOnExtractButton
        actionOnClearButton
        doLookup
    End Enum

    ''' <summary>
    ''' True from a button stage of LoadStructure until doneJob for a button stage; while False,
    ''' every header Read method resets LevelRead first, so header reads are not cached.
    ''' </summary>
    Private ProcessingATransaction As Boolean = False
    ''' <summary>
    ''' Set by ChgTagHaveBeenInsertOrMoved, it forces a reread in loadStructureIfNeeedBe and is
    ''' cleared after a successful tag-line read or at the end of LoadStructure.
    ''' </summary>
    Private NeedToReRead As Boolean = False

    ''' <summary>
    ''' Chooses the path LoadStructure takes: True loads contents below the tag row and then header
    ''' mappings, False loads contents from row 5; set through SetIsTransaction.
    ''' </summary>
    Private IsTransactionData As Boolean = False 'false= contains one row
    Private sheetHeaderContentsHasChanged As Boolean = False
    ''' <summary>
    ''' The header flag gates the two structure-only header reads and the main flag forces a reread
    ''' in loadStructureIfNeeedBe; each is cleared by the code that consumes it.
    ''' </summary>
    Private sheetDesignHasChanged_LoadHeaderFlg As Boolean = False
    Private sheetDesignHasChanged_LoadMainFlg As Boolean = False

    ''' <summary>
    ''' Makes testForSettingsSheetAndLoadifNeedBe reload the settings cache once; it is cleared
    ''' there after the reload.
    ''' </summary>
    Private systemSettingsHasChanged As Boolean = False

    Public stopOnFieldErrors As Boolean = True

    ''' <summary>
    ''' Last_A1CellValue is set only through SetCellA1 and cleared when a tag load fails;
    ''' LoadStructure reloads tags from the database when it differs from the freshly read
    ''' Current_A1CellValue or that value is empty.
    ''' </summary>
    Private Last_A1CellValue As String = ""
    ''' <summary>
    ''' Sheet name seen on the last loadStructureIfNeeedBe call, compared with the active sheet to
    ''' spot a sheet switch.
    ''' </summary>
    Private Last_SheetName As String = ""
    Private Current_A1CellValue As String = ""

    Private dataRow As Long = 0
    ''' <summary>
    ''' Returns the A1 template type read during the latest reread, not Last_A1CellValue.
    ''' </summary>
    Public Function getLastA1CellRef() As String
        getLastA1CellRef = Current_A1CellValue
    End Function
    Private WorkbookHasChanged As Boolean = False
    Private WorkbookSheetHasChanged As Boolean = False

    ''' <summary>
    ''' The argument is not used; the flag makes the next loadStructureIfNeeedBe reread and reload
    ''' settings.
    ''' </summary>
    Public Sub ChgWorkbookHasChanged(IsPOSTTRANSsheet As Boolean)
        WorkbookHasChanged = True
    End Sub
    ''' <summary>
    ''' Besides flagging the sheet change, for the tool's own sheets it drops both settings caches
    ''' so later reads come from the sheet, shows the file import button only when A1 setting 45
    ''' holds a path, and stores the active cell in LastPositionRow and LastPositionCol.
    ''' </summary>
    Public Sub ChgSheetHasChanged(IsPOSTTRANSsheet As Boolean)
        WorkbookSheetHasChanged = True
        If IsPOSTTRANSsheet = True Then
            sheetSettings.ClearCache()
            a1SheetSettings.ClearCache()

            Dim ImportFilePath As String = a1SheetSettings.GetSettingA1(45, zA1SheetSettings.a1DataTypes.a1String, False)

            If ImportFilePath <> "" Then
                message.sendCommand("ShowFileImportButton", "", "", "", "")
            Else
                message.sendCommand("HideFileImportButton", "", "", "", "")
            End If

            'use last settings 
            Dim activeRow As Long = 0
            Dim activeCol As Long = 0
            excelHelper.ActiveGetCellAddressRef(activeRow, activeCol)
            LastPositionCol = activeCol
            LastPositionRow = activeRow

        End If
    End Sub
    Public Sub ChgTagHaveBeenInsertOrMoved()
        NeedToReRead = True
    End Sub
    Public Sub ChgSheetHeaderContentsHasChanged()
        sheetDesignHasChanged_LoadHeaderFlg = True
    End Sub
    ''' <summary>
    ''' A design change invalidates both the header and the main structure, so header mappings are
    ''' reset and the five column EOF numbers on templateStructure are zeroed before the next load.
    ''' </summary>
    Public Sub ChgSheetDesignContentsHasChanged()
        sheetDesignHasChanged_LoadHeaderFlg = True
        sheetDesignHasChanged_LoadMainFlg = True

        transHeaderMappings.reset()
        templateStructure.MainColumnEOFNo = 0
        templateStructure.SecondaryColumnEOFNo = 0
        templateStructure.ThirdColumnEOFNo = 0
        templateStructure.ForthColumnEOFNo = 0
        templateStructure.FithColumnEOFNo = 0
    End Sub


    Public Function IsTransactionTemplate() As Boolean
        Return IsTransactionData
    End Function
    Public Function IsStaticTemplate() As Boolean
        Return Not IsTransactionData
    End Function
    Public Function GetCurrentAlCell() As String
        GetCurrentAlCell = UCase(Current_A1CellValue)
    End Function

    ''' <summary>
    ''' The state chosen here decides which content-loading path LoadStructure takes on its next
    ''' reread.
    ''' </summary>
    Public Sub SetIsTransaction(state As Boolean, _DataRow As Long)
        IsTransactionData = state
        dataRow = _DataRow
    End Sub
    Public Sub SetCellA1(A1CellValue As String)
        Last_A1CellValue = A1CellValue
    End Sub
    Public Sub SetSettingsHasChanged()
        systemSettingsHasChanged = True
    End Sub

    '############ Read Settings ################

    Public Sub ReadTransHeaderValuesReset()
        LevelRead = 0
    End Sub
    ''' <summary>
    ''' Highest header read done in the current transaction: 1 is structure above the tag line, 2 is
    ''' structure including it, 5 is values above it and 9 is all values. A read runs only while
    ''' LevelRead is below its own level, so after ReadTransHeaderValues sets 9 the others are
    ''' skipped until a reset.
    ''' </summary>
    Private LevelRead As Long = 0
    ''' <summary>
    ''' Outside a transaction LevelRead is reset to 0 first, so the value load runs on every call;
    ''' inside one it runs once.
    ''' </summary>
    Public Sub ReadTransHeaderValues()

        If ProcessingATransaction = False Then
            LevelRead = 0
        End If

        If LevelRead < 9 Then
            transHeaderMappings.ActiveSheetLoadHeader(True, True, False)

            LevelRead = 9
        End If
    End Sub

    ''' <summary>
    ''' Same pattern at level 5, with the third argument set for the above-tag-line read; it is
    ''' skipped once values have been read at level 9.
    ''' </summary>
    Public Sub ReadTransHeaderStructureAboveTagLineWithValues()

        If ProcessingATransaction = False Then
            LevelRead = 0
        End If

        If LevelRead < 5 Then
            transHeaderMappings.ActiveSheetLoadHeader(True, True, True) 'AboveTagLine
            LevelRead = 5
        End If
    End Sub
    ''' <summary>
    ''' Level 2 structure read; it runs only while sheetDesignHasChanged_LoadHeaderFlg is set, and
    ''' when the flag is clear LevelRead is left unchanged.
    ''' </summary>
    Public Sub ReadTransHeaderStructureIncTagLine()

        If ProcessingATransaction = False Then
            LevelRead = 0
        End If

        If LevelRead < 2 Then

            If sheetDesignHasChanged_LoadHeaderFlg = True Then
                transHeaderMappings.ActiveSheetLoadHeader(False, True, False)

                sheetDesignHasChanged_LoadHeaderFlg = False
                LevelRead = 2
            End If
        End If

    End Sub

    ''' <summary>
    ''' Level 1 counterpart shares the header flag with ReadTransHeaderStructureIncTagLine, so
    ''' whichever runs first consumes the flag and the other then does nothing until the design
    ''' changes again.
    ''' </summary>
    Public Sub ReadTransHeaderStructureAboveTagLine()


        If ProcessingATransaction = False Then
            LevelRead = 0
        End If

        If LevelRead < 1 Then

            If sheetDesignHasChanged_LoadHeaderFlg = True Then
                transHeaderMappings.ActiveSheetLoadHeader(False, True, True) 'AboveTagLine
                sheetDesignHasChanged_LoadHeaderFlg = False
                LevelRead = 1
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns True when no reread is needed or the reread succeeded. A reread reads the template
    ''' type from A1, reloads tags only when that type changed, and loads sheet contents. It then
    ''' checks the settings sheet and cache and reads the tag line, and transaction templates also
    ''' reload their header mappings.
    ''' </summary>
    Public Function LoadStructure(stage As loadTypes) As Boolean
        Dim Success As Boolean = False
        Dim justReloadCache As Boolean = False
        Dim JustExtracting As Boolean = False
        Dim mustReadTx As Boolean = False

        LastErrorPosition2 = "StructureControl.LoadStructure stage 1"

        Select Case stage
            ' The three button stages set the same flags: always reread, reload cached tags,
            ' reload settings, and mark a transaction as running until doneJob.
            Case loadTypes.actionOnImportButton
                JustExtracting = True
                mustReadTx = True
                justReloadCache = True
                systemSettingsHasChanged = True
                ProcessingATransaction = True
            Case loadTypes.actionOnExtractButton
                JustExtracting = True
                mustReadTx = True
                justReloadCache = True
                systemSettingsHasChanged = True
                ProcessingATransaction = True
            Case loadTypes.actionOnClearButton
                JustExtracting = True
                mustReadTx = True
                justReloadCache = True
                systemSettingsHasChanged = True
                ProcessingATransaction = True
            Case loadTypes.loadAfterCreatingNewTemplateAutomatically
                mustReadTx = True
            ' Rereads only on a sheet switch, a workbook or sheet change notice, moved tags or a
            ' design change; workbook or sheet changes also force the settings reload.
            Case loadTypes.loadStructureIfNeeedBe
                Dim ThisSheetName As String = excelHelper.ActiveSheetGetName()
                If Last_SheetName <> ThisSheetName Then
                    WorkbookSheetHasChanged = True
                    Last_SheetName = ThisSheetName
                End If

                If WorkbookHasChanged = True Or WorkbookSheetHasChanged = True Then
                    mustReadTx = True
                    systemSettingsHasChanged = True
                End If

                If NeedToReRead = True Or sheetDesignHasChanged_LoadMainFlg = True Then
                    mustReadTx = True
                End If


                If mustReadTx = False Then
                    ' As a last check, a tag with ID 1 whose column is 0 means no structure is
                    ' loaded for this sheet, so it is reread.
                    Dim RowTag0 As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)
                    If RowTag0 = 0 Then
                        mustReadTx = True  'then we must have change to a new sheet while the route correct were all U and nothing to read
                    End If
                End If

        End Select

        If mustReadTx = True Then
            LastErrorPosition2 = "StructureControl.LoadStructure stage 2"

            Current_A1CellValue = a1SheetSettings.GetTemplateTypeInCellA1()

            Debug.Print("CrashProb: sheet has changed " + Current_A1CellValue)
            Debug.Print("StructureControl:SheetHasChanged " + Current_A1CellValue + " " + Now)
            LastErrorPosition2 = "StructureControl.LoadStructure stage 3"


            Dim IsDone As Boolean = False

            ' With an unchanged, non-empty template type the tags already loaded are reused and
            ' the database is not read.
            If Last_A1CellValue <> Current_A1CellValue Or Current_A1CellValue = "" Then
                If templateStructure.loadTagsFromDB(Current_A1CellValue, justReloadCache) = True Then
                    IsDone = True
                End If
            Else
                IsDone = True
            End If

            If IsDone = True Then
                ' Import loads contents from row 0 and jumps past the transaction and static
                ' branch straight to the settings check; extract and clear fall through to that
                ' branch.
                Select Case stage
                    Case loadTypes.actionOnImportButton
                        templateStructure.ActiveSheetContentsLoad(0)
                        GoTo mustReadTxExit
                    Case loadTypes.actionOnExtractButton
                    Case loadTypes.actionOnClearButton
                End Select

                Dim resetFound0 As Boolean = False

                If IsTransactionData = True Then
                    LastErrorPosition2 = "StructureControl.LoadStructure stage 4"



                    IsTransactionData = True
                    ' Transaction data starts below the tag row, so a tag row of 7 loads from row
                    ' 8; the A1 sheet settings are reread afterwards.
                    templateStructure.ActiveSheetContentsLoad(templateStructure.PostTrans_TagRow + 1)
                    a1SheetSettings.ReRead()

                    Debug.Print("StructureControl:Loaded to row " & (templateStructure.PostTrans_TagRow + 1) & " " & Now)
                Else
                    LastErrorPosition2 = "StructureControl.LoadStructure stage 5"
                    IsTransactionData = False
                    ' Static templates always load from row 5.
                    templateStructure.ActiveSheetContentsLoad(5)
                    Debug.Print("StructureControl:Loaded to row " & 5 & " " & Now)
                    resetFound0 = True
                    'logic has it both times use actual contents
                End If
                mustReadTx = True


mustReadTxExit:

                LastErrorPosition2 = "StructureControl.LoadStructure stage 6"

                ' When the settings-sheet test fails, the jump to mustLoadExit skips the flag
                ' clearing at the end, so the same change flags trigger a reread on the next call,
                ' and False is returned.
                If testForSettingsSheetAndLoadifNeedBe() = True Then

                    Dim useSheetContents As Boolean = False
                    ' Sheet contents are used for import and extract only; clear and the other
                    ' stages pass False.
                    Select Case stage
                        Case loadTypes.actionOnImportButton
                            useSheetContents = True
                        Case loadTypes.actionOnExtractButton
                            useSheetContents = True

                    End Select

                    LastErrorPosition2 = "StructureControl.LoadStructure stage 7"

                    If templateStructure.ReadTagLineFromRow(IsStaticTemplate(), useSheetContents, JustExtracting) = True Then
                        Success = True

                        NeedToReRead = False
                        sheetDesignHasChanged_LoadMainFlg = False
                        Debug.Print("StructureControl:Read Tag line " & templateStructure.GetDefaultRowNumberForTypeName() & " " & Now)
                    End If
                Else
                    GoTo mustLoadExit
                End If
            Else
                ' A failed tag load clears Last_A1CellValue so the next reread goes back to the
                ' database whatever A1 holds.
                Last_A1CellValue = ""
            End If

            LastErrorPosition2 = "StructureControl.LoadStructure stage 8"


            ' Prints the time since the last restart, then restarts the timer for the next
            ' measurement.
            Debug.Print("StructureControl:DONE:" + Tools.timer.getTimeElapsed())
            Tools.timer.start()
            If Success = True Then

                If IsTransactionData = True Then

                    LastErrorPosition2 = "StructureControl.LoadStructure stage 9"
                    ' Header mappings are loaded only after a successful read of a transaction
                    ' template, with the same arguments as ReadTransHeaderStructureIncTagLine.
                    transHeaderMappings.ActiveSheetLoadHeader(False, True, False)
                End If
            End If
        Else
            Success = True
        End If

        ' Reached on every path except the settings-sheet failure, including a failed tag load, so
        ' each change notice is consumed by one call.
        WorkbookHasChanged = False
        WorkbookSheetHasChanged = False
        NeedToReRead = False
        sheetDesignHasChanged_LoadMainFlg = False
mustLoadExit:

        Return Success
    End Function
    ''' <summary>
    ''' Returns False only when the settings-sheet test, called with False, reports location 2;
    ''' otherwise it reloads the settings cache once per systemSettingsHasChanged and returns True.
    ''' </summary>
    Public Function testForSettingsSheetAndLoadifNeedBe() As Boolean
        Dim Success As Boolean = False

        Dim IsSettingSheet_SheetLocation As Long = sheetSettings.testIfSettingSheetExistsAndCreate(False)

        If IsSettingSheet_SheetLocation = 2 Then
            Return False
        Else


            If systemSettingsHasChanged = True Then
                sheetSettings.CacheLoad()
                systemSettingsHasChanged = False
                Debug.Print("StructureControl:Loaded settings " + Now)
            End If

            Success = True
        End If

        Return Success
    End Function
    ''' <summary>
    ''' Releases the loaded sheet contents and resets LevelRead for every stage; the button stages
    ''' also end the transaction, while doLookup keeps it. Always returns True.
    ''' </summary>
    Public Function doneJob(stage As doneJobTypes) As Boolean
        Dim Success As Boolean = False

        templateStructure.ActiveSheetContentsRelease()


        Success = True

        ReadTransHeaderValuesReset()
        Select Case stage
            Case doneJobTypes.actionOnImportButton
                ProcessingATransaction = False
            Case doneJobTypes.actionOnExtractButton
                ProcessingATransaction = False

            Case doneJobTypes.actionOnClearButton
                ProcessingATransaction = False
        End Select
        Return Success
    End Function

    Private oneMinuteCloseCounter As Long = 0
    ''' <summary>
    ''' True only when the company connection succeeds and the registration lookup passes;
    ''' LastErrorPosition records SUCESS or FAILED together with the code.
    ''' </summary>
    Public Function openCompanyAndReg(CompanyCode) As Boolean
        Dim success As Boolean = False

        If templateStructControl.connectToAccountsIfNeedBe(CompanyCode, False) = True Then
            If registration.IsRegisteredLookup() = True Then
                LastErrorPosition = "SageLine200Lookup:openCompanyAndReg SUCESS " & CompanyCode

                success = True
                Return success
            End If
        End If
        LastErrorPosition = "SageLine200Lookup:openCompanyAndReg FAILED " & CompanyCode

        Return success
    End Function
    ''' <summary>
    ''' Returns True when the company is opened or switched. With a company name already set, the
    ''' loop exits at once and stage two switches company. Otherwise it opens the database, asking
    ''' the user to pick a company when A14 is empty or the open reports #INVALID, and saves the
    ''' name, code and path to A1, A13 and A14.
    ''' </summary>
    Public Function connectToAccountsIfNeedBe(OverideCompanyCode As String, Optional SaveNewCompanySettings As Boolean = False) As Boolean
        Dim IsEmpty As Boolean = False
        Dim success As Boolean = False

        ' Connecting restarts the tick count that oneMinTick uses to close the database.
        oneMinuteCloseCounter = 0
        '#MAIN is used on other sheets 

        Tools.logs.debugPrintLine("connectToAccountsIfNeedBe", "Sage Version:" & settings.overideAccountsAppID(), "", "", "", "", "", "", "", "", "", 1024000)
        'stage 1 

        Do
            ' An open company skips opening; a failed open below clears CompanyName so this test
            ' does not end the loop.
            If acc.sysSettings.CompanyName <> "" Then

                'if it's open store the the company name. 
                'then must just change the company i.e. system inits.allocatoins. settup on form.show for all the stub code that would usually do this.

                Exit Do
            End If
            'variable locals
            Dim CompCode As String = ""
            Dim CompanyPaths As String = ""

            Tools.logs.debugPrintLine("connectToAccountsIfNeedBe", "connectToAccountsIfNeedBe Stage 1:" & OverideCompanyCode, "", "", "", "", "", "", "", "", "", 1024000)

            If OverideCompanyCode <> "" Then 'arguable white space and tabs should be removed
                ' #MAIN means the company stored in settings cells A13 (code) and A14 (path); any
                ' other override is used as both code and path.
                If OverideCompanyCode = "#MAIN" Then
                    CompCode = sheetSettings.GetSettingByRangeNoConversion("A13")
                    CompanyPaths = sheetSettings.GetSettingByRangeNoConversion("A14")
                Else
                    CompCode = OverideCompanyCode
                    CompanyPaths = OverideCompanyCode
                End If
            Else

                CompCode = sheetSettings.GetSettingByRangeNoConversion("A13")

                CompanyPaths = sheetSettings.GetSettingByRangeNoConversion("A14")

                ' With no saved path the user picks a company and the choice is saved;
                ' SaveNewCompanySettings then makes a successful "200" open store the database's
                ' own name and path.
                If CompanyPaths = "" Then
                    Dim CompanyName As String = ""

                    acc.ShowCompanySelection(CompanyName, CompanyPaths, CompCode, IsEmpty)
                    SaveNewCompanySettings = True

                    sheetSettings.SettingSaveToSheet("A1", CompanyName)
                    sheetSettings.SettingSaveToSheet("A13", CompCode)
                    sheetSettings.SettingSaveToSheet("A14", CompanyPaths)

                End If
            End If
            Dim invalidPath As String = ""
            Dim CompanyPathsNew As String = ""
            Dim CompanyNameNew As String = ""

            Do

                Tools.logs.debugPrintLine("connectToAccountsIfNeedBe", "connectToAccountsIfNeedBe Stage 2:" & CompCode, "", "", "", "", "", "", "", "", "", 1024000)

                Dim IsReadOnly As Boolean = False
                LastErrorPosition2 = "connectToAccountsIfNeedBe:" & CompCode

                ' App ID "50" opens by code and "200" opens by path.
                Select Case settings.overideAccountsAppID()
                    Case "50"
                        success = acc.OpenDatabase(CompCode, invalidPath, IsReadOnly) 'allowbale to use call as I will not be pulling data from WH account

                    Case "200"
                        success = acc.OpenDatabase(CompanyPaths, invalidPath, IsReadOnly) 'allowbale to use call as I will not be pulling data from WH account
                        If SaveNewCompanySettings = True Then
                            If success = True Then
                                sheetSettings.SettingSaveToSheet("A1", acc.curDB.CompanyList_Name)
                                sheetSettings.SettingSaveToSheet("A13", acc.curDB.CompanyList_Path)
                                sheetSettings.SettingSaveToSheet("A14", CompanyPaths)
                            End If
                        End If
                End Select

                ' Exit Function returns the function's default False, ending without a retry on
                ' the 64-bit condition or on a read-only open.
                If settings.couldNotOpenToolkitbeacuseOf64Bits = True Then
                    success = False
                    Exit Function
                End If

                If IsReadOnly = True Then
                    success = False
                    Exit Function
                End If
                If success = False Then
                    acc.sysSettings.CompanyName = ""
                End If
                ' An #INVALID path prompts for a new company and saves the choice. A chosen name
                ' leaves the inner loop so the outer loop retries with the new path, and an empty
                ' company list ends with a message and False. Any other outcome retries the open
                ' with the updated code, and without #INVALID the open result is returned
                ' directly.
                If InStr(invalidPath, "#INVALID") > 0 Then
                    CompanyPathsNew = ""
                    CompanyNameNew = ""


                    acc.ShowCompanySelection(CompanyNameNew, CompanyPathsNew, CompCode, IsEmpty)
                    sheetSettings.SettingSaveToSheet("A1", CompanyNameNew)
                    sheetSettings.SettingSaveToSheet("A13", CompCode)
                    sheetSettings.SettingSaveToSheet("A14", CompanyPathsNew)

                    If CompanyNameNew <> "" Then
                        Exit Do
                    End If
                    If IsEmpty = True Then
                        MsgBox("You need to enable some Sage 200 companies.", vbOKOnly Or vbCritical, ApplicationName)
                        success = False
                        Exit Function
                    End If

                Else
                    Return success
                End If
            Loop

            ' The new path becomes the override, so the next pass uses it as both code and path.
            OverideCompanyCode = CompanyPathsNew
        Loop

        'stage two try and re-activate the company as sage does not like being left with a closed company open.
        Dim accountsError As String = ""
        ' Stage two is reached only through the already-open exit; it switches to the override, or
        ' to the A14 path for #MAIN.
        If OverideCompanyCode <> "" Then 'arguable white space and tabs should be removed
            If OverideCompanyCode = "#MAIN" Then
                Dim CompanyPaths As String = sheetSettings.GetSettingByRangeNoConversion("A14")
                LastErrorPosition2 = "connectToAccountsIfNeedBe:" & CompanyPaths
                Select Case settings.overideAccountsAppID()
                    Case "50"
                        success = acc.ChangeCompany(CompanyPaths, accountsError) 'allowbale to use call as I will not be pulling data from WH account

                    Case "200"
                        success = acc.ChangeCompany(CompanyPaths, accountsError) 'allowbale to use call as I will not be pulling data from WH account
                End Select
            Else
                LastErrorPosition2 = "connectToAccountsIfNeedBe:" & OverideCompanyCode
                Select Case settings.overideAccountsAppID()
                    Case "50"
                        success = acc.ChangeCompany(OverideCompanyCode, accountsError) 'allowbale to use call as I will not be pulling data from WH account

                    Case "200"
                        success = acc.ChangeCompany(OverideCompanyCode, accountsError) 'allowbale to use call as I will not be pulling data from WH account
                End Select
            End If
        Else
            ' With no override, A14 is compared with the open company's code and ChangeCompany is
            ' called only when they differ.
            Dim CompCode As String = sheetSettings.GetSettingByRangeNoConversion("A14")

            If CompCode <> acc.sysSettings.CompCode Then
                success = acc.ChangeCompany(CompCode, accountsError) 'allowbale to use call as I will not be pulling data from WH account
            Else
                success = True
            End If
        End If

        Return success
    End Function

    ''' <summary>
    ''' A row above 0 first takes the code from that row's tag -10 column. Failing that, a
    ''' transaction template reads the tag -10 header cell, loading the header structure when no
    ''' header cells exist, and returns "#MAIN" when that cell gives nothing. A static template with
    ''' no row code returns "".
    ''' </summary>
    Public Function GetMultiCompanyCode(Optional currectRow As Long = 0) As String
        LastErrorPosition2 = "GetMultiCompanyCode stage 1"
        Dim companyCode As String = ""
        'is there a current active cell
        If currectRow > 0 Then
            Dim CompCode As String = ""
            CompCode = GetMultiCompanyCodeFromRow(currectRow, False)
            If CompCode <> "" Then
                companyCode = CompCode
                Return companyCode
            End If
        End If

        If templateStructControl.IsTransactionTemplate = True Then
            If transHeaderMappings.headerCells.Count = 0 Then
                templateStructControl.ReadTransHeaderStructureIncTagLine()
            End If
            Const tag0 = -10
            Dim tagCellRef As String = transHeaderMappings.GetHeaderCellRefByTagID(tag0)
            If tagCellRef <> "" Then
                ' Codes from the header cell are upper-cased; codes from rows are returned as
                ' read.
                companyCode = UCase(excelHelper.ActiveSheetGetCellTextByRange(tagCellRef))
                'test for hashtag and remove
                Tools.Text.ExtractCodeIfNeedBe(companyCode, ",")

                If companyCode = "" Then
                    companyCode = "#MAIN"
                End If

            End If
        End If

        Return companyCode
    End Function

    ''' <summary>
    ''' Reads the row's tag -10 column. A blank cell takes the nearest non-blank value above,
    ''' searching no higher than PostTrans_DataStartRow, unless the call is for an override header,
    ''' which gets "" instead. Returns "" when the tag is missing or has no column.
    ''' </summary>
    Public Function GetMultiCompanyCodeFromRow(currectRow As Long, Optional calledFromOverideHeader As Boolean = False) As String
        Dim companyCode As String = ""
        Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(-10)
        If Not IsNothing(tag) Then
            If tag.ExcelColumnNo > 0 Then
                Dim tagCellVal As String = excelHelper.ActiveSheetGetCellTextByRef(currectRow, tag.ExcelColumnNo)
                If tagCellVal <> "" Then 'if it's blank this is not a link item 
                    'test for hashtag and remove

                    Tools.Text.ExtractCodeIfNeedBe(tagCellVal, ",")  'removes special characters

                    If calledFromOverideHeader = True Then
                        ' Records the source cell; column C on row 12 gives "C12".
                        transHeaderMappings.LastCellRef = tag.ExcelColumnLetter + CStr(currectRow)


                    End If

                    companyCode = tagCellVal
                Else 'get the last tagvalue that was not blank
                    If calledFromOverideHeader = True Then
                        companyCode = "" ' we do not allow to overide based up multiple headers
                    Else
                        Dim FoundTagRow As Long = 0
                        excelHelper.ActiveSheetGetValueFromColumnAndLookAboveAndReturnRow(tag.ExcelColumnNo, tagCellVal, currectRow, templateStructure.PostTrans_DataStartRow, FoundTagRow, True)


                        'test for hashtag and remove

                        Tools.Text.ExtractCodeIfNeedBe(tagCellVal, ",")

                        If calledFromOverideHeader = True Then
                            transHeaderMappings.LastCellRef = tag.ExcelColumnLetter + CStr(FoundTagRow)


                        End If

                        companyCode = tagCellVal

                    End If
                End If

            End If
        End If

        Return companyCode
    End Function


    ''' <summary>
    ''' Counts ticks since the last connect or oneMinTock. The database is closed only when the
    ''' count equals 16, so later ticks do not close it again until the counter is reset and reaches
    ''' 16 once more.
    ''' </summary>
    Public Sub oneMinTick()
        'can always add thinks like a 1 min timer ie. while in a record it's necessary to hit right page. 
        oneMinuteCloseCounter += 1
        If oneMinuteCloseCounter = 16 Then
            'close the static object
            Select Case settings.overideAccountsAppID()
                Case "50"
                    acc.CloseDatabase()
                Case "200"
                    acc.CloseDatabaseALL()
            End Select
        End If


    End Sub
    ''' <summary>
    ''' Resetting the counter keeps the database open for another 16 ticks.
    ''' </summary>
    Public Sub oneMinTock()
        oneMinuteCloseCounter = 0
    End Sub

    ''' <summary>
    ''' Returns the address of the last hyperlink in A1:Z down to the tag row, so a tag row of 7
    ''' scans A1:Z7; it returns "" when there is no tag row or no link. When calledFromOpen is True
    ''' and a link exists, the user is asked, and Yes opens it in the browser. Errors are skipped by
    ''' On Error Resume Next.
    ''' </summary>
    Public Function scanForHelpWebPage(calledFromOpen As Boolean) As String

        On Error Resume Next

        scanForHelpWebPage = ""
        If templateStructure.PostTrans_TagRow = 0 Then
            Exit Function
        End If

        Dim helpURL As String = ""

        LastErrorPosition2 = "DoesCellHaveComment "
        Dim app As Object = excelHelper.Excel
        Dim wks As Excel._Worksheet = CType(excelHelper.ActiveWindow.ActiveSheet, Excel._Worksheet)
        Dim cellRange As String = "A1:Z" & CStr(templateStructure.PostTrans_TagRow)

        Dim myRange As Excel.Range = wks.Range(cellRange, Globals.ExcelMissingInterop)

        Dim myLink As Excel.Hyperlink = Nothing
        Dim Col As Long = 0
        Dim Row As Long = 0

        For Each myLink In myRange.Hyperlinks
            helpURL = myLink.Address

        Next myLink

        ' The range, the last link and the worksheet COM objects are released so no Excel
        ' references are held.
        ReleaseComObject(myRange)

        If Not IsNothing(myLink) Then
            ReleaseComObject(myLink)
        End If
        app = Nothing
        ReleaseComObject(wks)

        If calledFromOpen = True Then
            If helpURL <> "" Then
                Dim MsgTxt As String = "Would you like to see the on-line help/blog page, many include demo videos, for this example?" + vbCrLf + vbCrLf

                If calledFromOpen = True Then
                    MsgTxt &= "If not you can access it at any time by pressing [Help] button on the PostTrans toolbar."
                Else
                    MsgTxt &= "Press [NO] to view associated help topics and other PostTrans examples."
                End If
                If vbYes = MsgBox(MsgTxt, vbQuestion + vbYesNo, "PostTrans Help") Then
                    Tools.Internet.OpenURLInBrowser(helpURL)
                End If

            End If

        End If
        scanForHelpWebPage = helpURL

    End Function
End Class
