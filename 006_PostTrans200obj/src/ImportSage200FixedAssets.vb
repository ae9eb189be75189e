' Imports spreadsheet rows as fixed asset and nominal code records through the Sage accounting
' object model, and also starts department and cost centre imports. Each class derives from
' ImportCommon and sets importType in Import. The asset and nominal imports first show a summary
' dialog, then hand control to Import_Static_TopLevel, and their ImportRow overrides handle one
' row at a time. A row is processed in a fixed order: read the key tags, fetch or create the
' record, handle a deletion request, copy each mapped tag onto the record, validate, then call
' Update inside a retry loop driven by the shared exception handler. Error text is gathered in one
' string per row and passed to LineEnd.
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.Text.RegularExpressions


Imports Sage.Accounting
Imports Sage.Accounting.FixedAssets
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.NominalLedger
Imports Sage.ObjectStore




''' <summary>
''' Imports fixed assets keyed by the asset number in tag 8, creating the asset when none matches.
''' The balance sheet and profit and loss depreciation accounts are built from tags 16 to 21 and
''' validated before the asset is saved.
''' </summary>
Public Class ImportSage200asset
    Inherits ImportCommon

    Private Property PriCode As Boolean

    Sub New()

    End Sub

    ''' <summary>
    ''' Sets importType, then shows the target company and the required columns. The import runs
    ''' only when the summary dialog returns "OK".
    ''' </summary>
    Public Sub Import()
        importType = zSage200importType.Sage200asset
        Dim Title As String = "Asset Import"
        Dim message As String = ""
        message &= "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        message &= "Unless specified, created records will have the following defaults:</br>"
        message &= "_<b>No defaults set.</b></br></br>"
        message &= "_<b>You need to specify:</b></br>"
        message &= "__Assetno</br>"
        message &= "__Description</br>"
        message &= "__Initial Value</br>"
        message &= "__Depreciation Type</br>"
        message &= "__Depreciation Percent</br>"
        message &= "__Asset Life Span (if Annual Straight Line or Annual Straight Line)</br>"
        message &= "__Bal Nominal</br>"
        message &= "__P&L Nominal</br>"

        message &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe()
        message &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"

        ' Each underscore becomes five non-breaking spaces, so a leading "__" indents an entry by
        ' ten spaces and "_" by five. Any underscore elsewhere in the message, including the dev
        ' notes, is replaced too.
        message = message.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        Dim sO As New zWindowManager.SummaryDisplayOptionsClass
        sO.HideCancelALLBut = True
        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell(), True, Title, message, sO) = "OK" Then
            Import_Static_TopLevel()
        End If

    End Sub

    ''' <summary>
    ''' Returns True for handled deletion rows and for rows that reached the Update step. Returns
    ''' False when validation jumps to LineEnd before the flag is set, when the deletion warning is
    ''' declined, when an accLookup validation fails, or when the exception handler asks for an
    ''' immediate return after a failed auto save.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean
        Dim returnBoolean As Boolean
        Dim sagePosted As Long = 0
        Dim FAerr As String = ""
        returnBoolean = False

        'Grab the Ref
        Dim Ref As zTag, animDate As Date, fetchedValue As Object
        Dim belongToCTA As Boolean = False
        Dim SeenCtrAcco As Boolean = False
        Dim strSQLName As String = ""
        ' Tag 8 holds the asset number, which is both the lookup key and the AssetNumber given to
        ' a new asset.
        Ref = templateStructure.tagDefinitions.GetTagByID(8) 'Asset number
        Dim lookupValue As String
        lookupValue = templateStructure.TagRowImportGetString(Ref, True, False)

        ' With a TextLength of 10, an 11-character asset number records the error. The row
        ' continues only if extractStopOnAndReportAnyErrors returns False.
        If Len(lookupValue) > Ref.TextLength Then
            FAerr = "Asset number cannot not be longer than " & CStr(Ref.TextLength)
            If templateStructure.extractStopOnAndReportAnyErrors(FAerr, Ref.TagID) Then GoTo LineEnd
        End If

        Dim recKey As String = lookupValue
        setLastPos(ProcName & ":Find record " & recKey, "")


        windowManager.frmStatusUpdate("", "Importing Asset:" & lookupValue)

        Dim SageRec As Sage.Accounting.FixedAssets.FixedAssetItems

        ' A filtered collection is used because the asset is found by AssetNumber. When First
        ' gives Nothing, the asset is treated as new further down.
        SageRec = FixedAssetItemsFactory.Factory.CreateNew()
        SageRec.Query.Filters.Add(New Filter("AssetNumber", lookupValue))
        Dim FixedAsset As Sage.Accounting.FixedAssets.FixedAssetItem = SageRec.First
        'Deletion?:
        If templateStructure.RowGetShouldDelete() Then
            setLastPos(ProcName & ":Delete record " & recKey, "")
            ' Declining the deletion warning exits with the default False and skips LineEnd.
            If Not templateStructure.warnAboutDeletion(0) Then Exit Function
            If Not IsNothing(FixedAsset) Then
                Try
                    ' The outcome goes into result tag 1: DELETED, DELETE_NOTALLOWED with the
                    ' reason, or DELETE_CANNOT_FIND when no asset matched. An exception from
                    ' Delete_Record is only written to debug output and is counted in neither
                    ' total.
                    If Delete_Record(FixedAsset, FAerr) Then
                        Count_Delete += 1
                        templateStructure.RowExtractTagSet(1, "DELETED", True)
                    Else
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & FAerr, True)
                    End If
                Catch ex As Exception
                    Debug.WriteLine(ex.Message)
                End Try
            Else
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If
            ' Deletion rows return True whatever the outcome and skip LineEnd, because their
            ' result is already in tag 1.
            returnBoolean = True
            GoTo EndOfProc
        End If

        ' True when no existing asset was found. It decides how TagRowImportGet reads values,
        ' whether template defaults are applied, and whether the audit text says Add or Update.
        Dim newLineOnPreExistingSLine As Boolean = False
        Dim autoSaveFailedEncountered As Boolean = False
        Dim FAerr2 As String = ""

        ' An existing asset is updated in place. Otherwise a new asset is created and given the
        ' asset number from tag 8.
        If Not IsNothing(FixedAsset) Then
        Else
            newLineOnPreExistingSLine = True
            FixedAsset = FixedAssetItemFactory.Factory.CreateNew()
            FixedAsset.AssetNumber = lookupValue
        End If

        ' Tags 16 to 21 fill these strings during the tag loop. They are combined after the loop,
        ' because validation and the account details need the code, cost centre and department
        ' together. Parts left blank stay as empty strings.
        Dim strSageBSNominalAccount As String = ""
        Dim strSageBSNominalAccountDep As String = ""
        Dim strSageBSNominalAccountJob As String = ""
        Dim strSagePLNominalAccount As String = ""
        Dim strSagePLNominalAccountDep As String = ""
        Dim strSagePLNominalAccountJob As String = ""

        setLastPos(ProcName & " : Initialisation Do Tags ", "")
        ' Walks every defined tag. A tag mapped to a column is read and stored. An unmapped tag
        ' only contributes its default value, and only to a new asset.
        For Each keyValue As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim aTag As zTag = keyValue.Value
            If runningOnDevMachine Then If aTag.STOPcode Then Stop


            If aTag.ExcelColumnNo > 0 Then
                If Not aTag.ReadOnlyValue Then
                    setLastPos(ProcName & ":Get value record " & recKey, "")
                    If runningOnDevMachine Then If aTag.STOPcode Then Stop

                    ' The value is fetched once before branching, so the manual cases and the
                    ' field-name write both use the same converted value.
                    fetchedValue = templateStructure.TagRowImportGet(keyValue.Value, newLineOnPreExistingSLine, False, True, False, True)

                    Dim setPostransTagToValueInsteadOfSQLName As Boolean = False

                    ' Manually processed tags are put into typed properties or held in local
                    ' strings. Every listed case leaves setPostransTagToValueInsteadOfSQLName
                    ' False, so the generic field write is skipped. A manual tag whose ID is not
                    ' listed is read but stored nowhere.
                    If aTag.ProcessManuallyImport Then

                        setLastPos(ProcName & ":Get value record " & recKey & " " & aTag.PostransName & " = " & aTag.SQLName, "X")
                        If runningOnDevMachine Then If aTag.STOPcode Then Stop
                        'NOTE!!:  When adding a case, remember to switch off "setPostransTagToValueInsteadOfSQLName" either in the case below or after strSQLName has been set to e.g. ""

                        Dim cse As Long = keyValue.Value.TagID
                        Select Case cse
                            Case Is = 10 'Initial value
                                ' Zero counts as not supplied. The message stays in FAerr and is
                                ' raised by the error check at the end of this iteration.
                                If fetchedValue = 0 Then
                                    FAerr = "Initial Value must be set"
                                Else
                                    FixedAsset.InitialValue = fetchedValue
                                End If
                                setPostransTagToValueInsteadOfSQLName = False
                            Case Is = 11 'Acquired date
                                ' Accepted dates run from 100 years before today up to today,
                                ' inclusive. A date 101 years back, or tomorrow, sets an error and
                                ' leaves AcquiredDate unchanged.
                                If fetchedValue < Today.AddYears(-100) Then
                                    FAerr = "Acquired Date must be set to within last 100 years"
                                Else
                                    If fetchedValue > Today Then
                                        FAerr = "Acquired Date cannot be set in future"
                                    Else
                                        FixedAsset.AcquiredDate = fetchedValue
                                    End If
                                End If
                                setPostransTagToValueInsteadOfSQLName = False
                            Case Is = 14 'Depreciation type
                                ' The number is stored as given. Final validation treats 0 as
                                ' missing, and treats 1 and 2 as types that need ExpectedLife.
                                FixedAsset.DepreciationType = CInt(fetchedValue)
                                setPostransTagToValueInsteadOfSQLName = False

                            Case 16 'Balance sheet nominal code
                                strSageBSNominalAccount = CStr(fetchedValue)
                                setPostransTagToValueInsteadOfSQLName = False
                            Case 17 'Balance sheet cost centre
                                strSageBSNominalAccountDep = CStr(fetchedValue)
                                setPostransTagToValueInsteadOfSQLName = False
                            Case 18 'Balance sheet department
                                strSageBSNominalAccountJob = CStr(fetchedValue)
                                setPostransTagToValueInsteadOfSQLName = False


                            Case 19 'Profit and loss nominal code
                                strSagePLNominalAccount = CStr(fetchedValue)
                                setPostransTagToValueInsteadOfSQLName = False
                            Case 20 'Profit and loss cost centre
                                strSagePLNominalAccountDep = CStr(fetchedValue)
                                setPostransTagToValueInsteadOfSQLName = False
                            Case 21 'Profit and loss department
                                strSagePLNominalAccountJob = CStr(fetchedValue)
                                setPostransTagToValueInsteadOfSQLName = False

                        End Select
                    Else
                        ' Non-manual tags are written straight to the record field named by
                        ' SQLName. When ConID is positive, the value is checked with accLookup
                        ' first. A failed check exits at once with False and skips LineEnd.
                        setAutoImportErrorMessage(keyValue.Value)

                        Select Case keyValue.Value.TagID
                            Case Else
                                If keyValue.Value.ConID > 0 Then
                                    If Not accLookup.validate(keyValue.Value) Then Exit Function
                                End If

                        End Select
                        setPostransTagToValueInsteadOfSQLName = True

                    End If


                    If setPostransTagToValueInsteadOfSQLName Then
                        LastErrorPosition2 = "Setting PostTrans tag '" & aTag.PostransName & "' which is defined as Sage 200 fieldname '" & aTag.SQLName & "' = " & fetchedValue
                        ' The field is addressed by the tag's SQLName, so the template's field
                        ' name must exist on the asset record.
                        FixedAsset.Fields(aTag.SQLName).Value = fetchedValue


                        sagePosted += 1
                    End If

                    ' FAerr is checked after every tag, so an error from any case ends the row
                    ' here once extractStopOnAndReportAnyErrors returns True.
                    If templateStructure.extractStopOnAndReportAnyErrors(FAerr, aTag.TagID) Then GoTo LineEnd
                End If
            Else  'If DefaultValue
                ' Defaults are applied only to new assets, so an update never overwrites stored
                ' values with template defaults.
                If newLineOnPreExistingSLine Then
                    If aTag.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & recKey & " " & aTag.PostransName & " = " & aTag.DefaultValue, "X")
                        FixedAsset.Fields(aTag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(keyValue.Value)
                    End If
                End If
            End If


            'Nec
            aTag = Nothing
        Next



        ' Both accounts must pass before any details are assigned. The balance sheet account is
        ' checked against the Bal major type and the profit and loss account against PL. A failure
        ' is reported against its nominal code tag, 16 or 19, and ends the row.
        setLastPos(ProcName & " : Set GL", "X")
        Dim nomCode As Long = 0
        'Get Nominal
        If Not acc.curDB.gl.validateWithCcDep(strSageBSNominalAccount, strSageBSNominalAccountDep, strSageBSNominalAccountJob, nomCode, FAerr, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.Bal, True, "") Then
            templateStructure.extractStopOnAndReportAnyErrors(FAerr & "  In default AsBalNominal", 16)
            GoTo LineEnd
        End If

        Dim nomCode2 As Long = 0
        'Get Nominal
        If Not acc.curDB.gl.validateWithCcDep(strSagePLNominalAccount, strSagePLNominalAccountDep, strSagePLNominalAccountJob, nomCode2, FAerr, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True, "") Then
            templateStructure.extractStopOnAndReportAnyErrors(FAerr & "  In default AsPLNominal", 19)
            GoTo LineEnd
        End If
        ' The details come from the same three strings that passed validation, so the assigned
        ' accounts match what was checked.
        FixedAsset.BSDepreciationAccountDetails = acc.curDB.gl.getObjNominalSpec(strSageBSNominalAccount, strSageBSNominalAccountDep, strSageBSNominalAccountJob)
        FixedAsset.PLDepreciationAccountDetails = acc.curDB.gl.getObjNominalSpec(strSagePLNominalAccount, strSagePLNominalAccountDep, strSagePLNominalAccountJob)


        ' These checks come after the tag loop, because DepreciationType and ExpectedLife may be
        ' set by a manual case or by a generic field write.
        setLastPos(ProcName & " : Final Validation", "X")
        ' These checks set FAerr and jump to LineEnd, which reports it. Update below does not run.
        If (FixedAsset.DepreciationType = 0) Then
            FAerr = "No Depreciation Type"
            GoTo LineEnd
        End If

        ' Types 1 and 2 need a non-zero ExpectedLife. Any other non-zero type passes without one.
        Select Case FixedAsset.DepreciationType
            Case Is = 1
                If FixedAsset.ExpectedLife = 0 Then
                    FAerr = "Asset life span should be specified"
                    GoTo LineEnd
                End If
            Case Is = 2

                If FixedAsset.ExpectedLife = 0 Then
                    FAerr = "Asset life span should be specified"
                    GoTo LineEnd
                End If

        End Select

        templateStructure.RowImportEndProcess() 'Do postactions after Tag import


        setLastPos(ProcName & " : End of process", "X")
        Dim strAuditMessage As Object

        ' The audit text passed to the exception handler depends on whether the asset is new: for
        ' asset A100 it is "Add Asset A100" or "Update Asset A100".
        If newLineOnPreExistingSLine Then
            strAuditMessage = "Add Asset " & lookupValue
        Else
            strAuditMessage = "Update Asset " & lookupValue
        End If

        Dim sObjectName As String = "Sage.Accounting.FixedAssets.FixedAssetItems"
        Dim returnViewSpec As String = ""
        ' The same object name is passed to HandleException below, so both calls refer to the
        ' asset collection type.
        acc.exceptionHandler.AddAllowables(FixedAsset, sObjectName)

' Retry point. Any handler response other than pleaseReturnImmediately loops back here and calls
' Update again.
TryAndUpdateFA:


        Try
            FixedAsset.Update()

        Catch ex As SageAccountingException
            autoSaveFailedEncountered = False
            ' With pleaseReturnImmediately, a failed auto save returns False at once. Otherwise
            ' control falls through, and the row returns True with whatever text the handler left
            ' in FAerr.
            Select Case acc.exceptionHandler.HandleException(FixedAsset, sObjectName, strAuditMessage, ex, FAerr, autoSaveFailedEncountered, returnViewSpec)
                Case exceptionHandlerResponseActionEnum.pleaseReturnImmediately
                    If autoSaveFailedEncountered Then
                        returnBoolean = False
                        Exit Function
                    End If
                Case Else
                    GoTo TryAndUpdateFA
            End Select

        Catch ex As Exception
            ' Other exceptions are only recorded in FAerr. The method still reaches the True
            ' assignment, and LineEnd receives the message.
            FAerr = "The " & TableName & " could not be written. " & ex.Message
        End Try

        returnBoolean = True

LineEnd:
        ' Every path that does not exit early meets here, so LineEnd sees the final error text and
        ' whether the record was new.
        LineEnd(FAerr, newLineOnPreExistingSLine)
EndOfProc:


        'Keep track:
        ImportRow = returnBoolean
    End Function
End Class

''' <summary>
''' Department import has no dialog and no ImportRow override here. It sets its import type and
''' starts the import.
''' </summary>
Public Class ImportSage200Depart
    Inherits ImportCommon

    Sub New()

    End Sub

    Public Sub Import()
        importType = zSage200importType.Sage200Depart
        Import_Static_TopLevel()


    End Sub

End Class
''' <summary>
''' Matches the department import in every way except the import type.
''' </summary>
Public Class ImportSage200CostCentre
    Inherits ImportCommon

    Sub New()

    End Sub

    Public Sub Import()
        importType = zSage200importType.Sage200CostCentre
        Import_Static_TopLevel()


    End Sub

End Class

''' <summary>
''' Imports nominal codes identified by the combination of code (tag 8), cost centre (tag 10) and
''' department (tag 17).
''' </summary>
Public Class ImportSage200nom
    Inherits ImportCommon

    Sub New()

    End Sub

    ''' <summary>
    ''' Uses the same confirmation flow as the asset import. The message lists the nominal defaults
    ''' and warns that the account type cannot be changed after import.
    ''' </summary>
    Public Sub Import()
        importType = zSage200importType.Sage200nom
        Dim Title As String = "Import Nominal Records"
        Dim message As String = ""
        message &= "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        message &= "Unless specified, created records will have the following defaults:</br>"
        message &= "__Journals Allowed:<b>True</b></br>"
        message &= "__Nominal Type:<b>P,Posting</b></br></br>"
        message &= "<b>Warning:</b></b>Nominal Types, under tag NmType (Group/Posting/Memo), cannot be changed once imported</br>"
        message &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe()
        message &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"

        message = message.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        Dim sO As New zWindowManager.SummaryDisplayOptionsClass
        sO.HideCancelALLBut = True
        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell(), True, Title, message, sO) = "OK" Then
            Import_Static_TopLevel()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the asset import, the result becomes True only after a successful Update or a handled
    ''' deletion row. Validation failures and general save exceptions leave it False.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean
        Dim returnBoolean As Boolean
        Dim sagePosted As Long = 0
        Dim Ncerr As String = ""
        returnBoolean = False

        Dim belongToCTA As Boolean = False
        Dim SeenCtrAcco As Boolean = False
        Dim strSQLName As String = ""

        'Grab the Ref
        Dim myTme As zTag
        myTme = templateStructure.tagDefinitions.GetTagByID(8) 'Nominal code
        Dim itemNumber As String
        itemNumber = templateStructure.TagRowImportGetString(myTme, True, False)

        If Len(itemNumber) > myTme.TextLength Then
            Ncerr = "Nominal code cannot not be longer than " & CStr(myTme.TextLength)
            If templateStructure.extractStopOnAndReportAnyErrors(Ncerr, myTme.TagID) Then GoTo LineEnd
        End If

        Dim deptCode As String

        'Get Cc
        myTme = templateStructure.tagDefinitions.GetTagByID(10)
        ' The cost centre and department are length-checked the same way as the code, each against
        ' its own tag's TextLength.
        Dim CCCode As String = templateStructure.TagRowImportGetString(myTme, True, True)
        If Len(CCCode) > myTme.TextLength Then
            Ncerr = "Cost Centre code cannot not be longer than " & CStr(myTme.TextLength)
            If templateStructure.extractStopOnAndReportAnyErrors(Ncerr, myTme.TagID) Then GoTo LineEnd
        End If

        'Get Dep
        myTme = templateStructure.tagDefinitions.GetTagByID(17)
        deptCode = templateStructure.TagRowImportGetString(myTme, True, True)
        If Len(deptCode) > myTme.TextLength Then
            Ncerr = "Department code cannot not be longer than " & CStr(myTme.TextLength)
            If templateStructure.extractStopOnAndReportAnyErrors(Ncerr, myTme.TagID) Then GoTo LineEnd
        End If

        ' All three parts form the key, so code 4000 with cost centre A1 and department D2 gives
        ' 4000/A1/D2.
        Dim recKey As String = itemNumber & "/" & CCCode & "/" & deptCode
        setLastPos(ProcName & ":Find record " & recKey, "")

        windowManager.frmStatusUpdate("", "Importing nominal:" & itemNumber & "/" & CCCode & "/" & deptCode)

        Dim SageRec As Sage.Accounting.NominalLedger.NominalCode
        Dim nSpec As NominalSpecification
        ' The record is fetched by its full specification. Nothing means this code, cost centre
        ' and department combination does not exist yet.
        nSpec = NominalSpecificationFactory.Factory.CreateNew(itemNumber, CCCode, deptCode)
        SageRec = NominalCodeFactory.Factory.Fetch(nSpec)

        'Deletion?:
        If templateStructure.RowGetShouldDelete() Then
            setLastPos(ProcName & ":Delete record " & recKey, "")
            If Not templateStructure.warnAboutDeletion(0) Then Exit Function
            If Not IsNothing(SageRec) Then
                Try
                    If Delete_Record(SageRec, Ncerr) Then
                        ' A successful deletion calls deleteRow.deletedRow here rather than
                        ' writing DELETED into tag 1 as the asset import does.
                        deleteRow.deletedRow(0, 0)
                        Count_Delete += 1
                    Else
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & Ncerr, True)
                    End If
                Catch ex As Exception
                    Debug.WriteLine(ex.Message)
                End Try
            Else
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If
            returnBoolean = True
            GoTo EndOfProc
        End If

        Dim newLineOnPreExistingSLine As Boolean = False
        Dim autoSaveFailedEncountered As Boolean

        If Not IsNothing(SageRec) Then
        Else
            newLineOnPreExistingSLine = True
            ' A new code gets its reference and its cost centre and department objects before any
            ' tags are applied, so later tags act on a fully keyed record.
            SageRec = NominalCodeFactory.Factory.CreateNew()
            SageRec.Reference = itemNumber
            SageRec.CostCentre = acc.curDB.gl.lookup.costCentre.getObjByID(CCCode)
            SageRec.Department = acc.curDB.gl.lookup.department.getObjByID(deptCode)
        End If

        setLastPos(ProcName & " : Initialisation Do Tags ", "")
        For Each keyValue As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim aTag As zTag = keyValue.Value
            If runningOnDevMachine Then If aTag.STOPcode Then Stop


            If aTag.ExcelColumnNo > 0 Then
                If Not aTag.ReadOnlyValue Then
                    setLastPos(ProcName & ":Get value record " & recKey, "")
                    If runningOnDevMachine Then If aTag.STOPcode Then Stop

                    Dim fetchedValue As Object
                    fetchedValue = templateStructure.TagRowImportGet(keyValue.Value, newLineOnPreExistingSLine, False, True, False, True)

                    Dim setPostransTagToValueInsteadOfSQLName As Boolean = False
                    If aTag.ProcessManuallyImport Then

                        setLastPos(ProcName & ":Get value record " & recKey & " " & aTag.PostransName & " = " & aTag.SQLName, "X")
                        If runningOnDevMachine Then If aTag.STOPcode Then Stop
                        Dim tmptag As zTagObjNominal
                        'NOTE!!:  When adding a case, remember to switch off "setPostransTagToValueInsteadOfSQLName" either in the case below or after strSQLName has been set to e.g. ""


                        Dim cse As Long = keyValue.Value.TagID
                        ' None of these cases sets setPostransTagToValueInsteadOfSQLName, so
                        ' manual tags never reach the generic field write.
                        Select Case cse
                            Case Is = 19 'Nominal account type
                                ' Only the first letter counts, in any case: "group" gives 1,
                                ' "Memo" gives 2 and "Posting" gives 0. Anything else stores 0 and
                                ' sets Invalid Account Type, which is reported after this tag.
                                Select Case UCase(Left(fetchedValue, 1))
                                    Case Is = "P"
                                        SageRec.NominalAccountType = 0 'Posting
                                    Case Is = "G"
                                        SageRec.NominalAccountType = 1 'Group
                                    Case Is = "M"
                                        SageRec.NominalAccountType = 2 'Memo
                                    Case Else
                                        SageRec.NominalAccountType = 0 'Posting
                                        Ncerr = "Invalid Account Type"
                                End Select
                            Case Is = 21 'Batch totals only
                                SageRec.BatchTotalsOnly = CBool(fetchedValue)
                            Case Is = 23 'Nominal category
                                ' Group accounts (type 1) get no category. The type tested is
                                ' whatever the record holds at this point, so it reflects this
                                ' row's tag 19 only if that tag was processed earlier in the loop.
                                If SageRec.NominalAccountType <> 1 Then
                                    ' A category that fails validation is not assigned, so the
                                    ' record keeps its current category.
                                    If acc.curDB.gl.lookup.nominalCategory.validate(CStr(fetchedValue), Ncerr) Then
                                        SageRec.NominalCategory = acc.curDB.gl.lookup.nominalCategory.getObjByCode(CStr(fetchedValue))
                                    End If
                                End If
                        End Select
                    Else
                        setAutoImportErrorMessage(keyValue.Value)

                        Select Case keyValue.Value.TagID
                            Case Else
                                If keyValue.Value.ConID > 0 Then
                                    If Not accLookup.validate(keyValue.Value) Then Exit Function
                                End If

                        End Select
                        setPostransTagToValueInsteadOfSQLName = True
                    End If


                    If setPostransTagToValueInsteadOfSQLName Then
                        LastErrorPosition2 = "Setting PostTrans tag '" & aTag.PostransName & "' which is defined as Sage 200 fieldname '" & aTag.SQLName & "' = " & fetchedValue
                        SageRec.Fields(aTag.SQLName).Value = fetchedValue


                        sagePosted += 1
                    End If

                    If templateStructure.extractStopOnAndReportAnyErrors(Ncerr, aTag.TagID) Then GoTo LineEnd
                End If
            Else  'If DefaultValue
                ' As with assets, defaults go only onto newly created codes.
                If newLineOnPreExistingSLine Then
                    If aTag.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & recKey & " " & aTag.PostransName & " = " & aTag.DefaultValue, "X")
                        SageRec.Fields(aTag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(keyValue.Value)
                    End If
                End If
            End If


            'Nec
            aTag = Nothing
        Next


        templateStructure.RowImportEndProcess() 'Do postactions after Tag import

        setLastPos(ProcName & " : End of process", "X")
        Dim strAuditMessage As Object

        If newLineOnPreExistingSLine Then
            strAuditMessage = "Add Nominal Account " & recKey
        Else
            strAuditMessage = "Update Nominal Account " & recKey
        End If

        Dim sObjectName As String = "Sage.Accounting.NominalLedger.NominalCodes"
        Dim returnViewSpec As String = ""


        acc.exceptionHandler.AddAllowables(SageRec, sObjectName)

' Retry point for Update. Any handler response other than pleaseReturnImmediately comes back here.
TryAndUpdateSNO:

        Try
            SageRec.Update()

            ' Set only when Update completes without an exception.
            returnBoolean = True
        Catch ex As SageAccountingException
            autoSaveFailedEncountered = False
            Select Case acc.exceptionHandler.HandleException(SageRec, sObjectName, strAuditMessage, ex, Ncerr, autoSaveFailedEncountered, returnViewSpec)
                Case exceptionHandlerResponseActionEnum.pleaseReturnImmediately
                    If autoSaveFailedEncountered Then
                        returnBoolean = False
                        Exit Function
                    End If
                Case Else
                    GoTo TryAndUpdateSNO
            End Select

        Catch ex As Exception
            ' A general exception leaves the result False and passes the message on to LineEnd.
            Ncerr = "The " & TableName & " could not be written. " & ex.Message
        End Try


LineEnd:
        ' LineEnd receives the error text and the new-record flag for every row that did not exit
        ' early or take the deletion path.
        LineEnd(Ncerr, newLineOnPreExistingSLine)


EndOfProc:


        'Keep track:
        ImportRow = returnBoolean
    End Function

End Class
