''' <summary>
''' Imports Sage 200 project cost items from spreadsheet rows, each row creating, updating or
''' deleting one item keyed by its project item code. Import sets the import type, builds an HTML
''' explanation for the target company and starts the inherited Import_Static_TopLevel only when the
''' summary window returns "OK". ImportRow fetches the item by code and either deletes it or fills a
''' new or existing item from the row's tags. Nominal accounts, unit of measure and pricing rules
''' are then taken from the row where given, or else from the item's cost item type. Finally it
''' saves through a retry loop driven by the shared exception handler, and most failure paths end in
''' the inherited LineEnd.
''' </summary>
Public Class ImportSage200projItem
    Inherits ImportCommon
    Public Sub New()

    End Sub
    Public Sub Import()

        ' The import type is set before anything else so that the tag definitions and dev notes
        ' read below match project items.
        importType = zSage200importType.Sage200projItem


        Dim headerText As String = "Import Project Items"
        Dim explainText As String = ""
        ' The demo company gets an extra line saying the Projects Module is needed; every company
        ' gets the target company line.
        If registration.IsUseingDemoCompany Then explainText &= "This type of import requires the <strong>PostTrans Projects Module</strong></br>"
        explainText &= "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b>  <small>(Changed in [Setup] window)</small><br><br>"

        explainText &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe()

        explainText &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"


        ' Every underscore in the finished text, including any in the company name or dev notes,
        ' becomes five non-breaking spaces, which gives the HTML visible indentation.
        explainText = explainText.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim sumOps As zWindowManager.SummaryDisplayOptionsClass = New zWindowManager.SummaryDisplayOptionsClass
        sumOps.HideCancelALLBut = True
        ' Any result other than "OK" returns without importing anything.
        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, headerText, explainText, sumOps) = "OK" Then
            Import_Static_TopLevel()
        End If

    End Sub
    ''' <summary>
    ''' Returns True when the row was handled: either by a delete attempt or by reaching the end of
    ''' the save loop. It returns False when the deletion warning is declined, when a lookup
    ''' validation fails, when the user acts in the exception handler, or when an error jumps to
    ''' LineEnd before the save.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean

        Dim ImportED As Boolean = False
        Dim Count As Long = 0
        Dim ErrMsg As String = ""

        ImportED = False

        Dim newRecord As Boolean = False
        Dim previouslyDeleted As Boolean = False
        Dim AsASSET As String = ""
        Dim bHadNewTag As Boolean = False


        Dim tt As zTag = templateStructure.tagDefinitions.GetTagByID(tagTYPES.AITEMProjItemCode)


        ' The project item code tag supplies the key used both to find the existing item and as
        ' the code of a new one.
        Dim primaryKey As String = templateStructure.TagRowImportGetString(tt, True, False)

        'TEST LENGTH - can usually do this just from the tagdefinition
        If Len(primaryKey) > tt.TextLength Then
            ' An over-long code is reported. Only when extractStopOnAndReportAnyErrors returns
            ' True does the row stop; otherwise processing continues with that code.
            ErrMsg = "Project Item Code cannot not be longer than " & tt.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(ErrMsg, tt.TagID) Then
                GoTo LineEnd
            End If
        End If
        Dim recordKey As String = primaryKey
        setLastPos(ProcName & ":Find record " & recordKey, "")

        windowManager.frmStatusUpdate("", "Importing Asset:" & primaryKey)


        Dim bo As Sage.Accounting.ProjectCosting.PCCostItem = Nothing

        ' Nothing here means no item has this code. In the add/update path that makes the row a
        ' new record; in the delete path it is counted as an error.
        bo = Sage.Accounting.ProjectCosting.PCCostItemFactory.Factory.FetchWithCode(primaryKey)

        If templateStructure.RowGetShouldDelete Then
            setLastPos(ProcName & ":Delete record " & recordKey, "")
            ' A declined warning leaves the function at once with its default False, skipping the
            ' counters and LineEnd.
            If Not templateStructure.warnAboutDeletion(0) Then Exit Function 'false

            'If we got here then we either have chosen to ignore,  orhave been told we cant or when we try we cant!

            If Not IsNothing(bo) Then

                Try
                    ' A refused delete counts as an error, and Delete_Record's message is appended
                    ' to the row's status text.
                    If Delete_Record(bo, ErrMsg) Then
                        Count_Delete += 1
                        templateStructure.RowExtractTagSet(1, "DELETED", True)
                    Else
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ErrMsg, True)
                    End If
                Catch ex As Exception
                    ' An exception from the delete is only written to debug output: no counter
                    ' changes and no status is set, but the row still returns True.
                    Debug.WriteLine(ex.Message)
                End Try
            Else
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If
            ' Every branch of the delete path returns True here and never reaches LineEnd.
            ImportED = True
            Return ImportED
        End If


        '*************************************************
        '*  ADD/UPDATE 
        '*************************************************
        Dim bHadCOSTITEMCOSTCODE As Boolean = False
        Dim AsCostItemTypeCode As String = ""

        ' An existing item is updated in place; otherwise a new item is created and given the
        ' row's code before any tag values are applied.
        If Not IsNothing(bo) Then
        Else
            newRecord = True
            bo = Sage.Accounting.ProjectCosting.PCCostItemFactory.Factory.CreateNew()
            bo.Code = primaryKey
        End If

        'On insert with DEFAULT
        'for the tags that have a field - if there is no value-source of excel for that tag then we have to see if we can insert the default value in now
        'else this point we donot neccessarily have a value to place
        Dim AsExpNominal As String = ""
        ' The nominal, department and job parts of the three accounts are only collected inside
        ' the tag loop. They are validated and combined after it, because each account needs all
        ' three parts together.
        Dim AsExpDep As String = ""
        Dim AsExpJobCode As String = ""
        Dim AsRevNominal As String = ""
        Dim AsRevDep As String = ""
        Dim AsRevJobCode As String = ""
        Dim AsWipNominal As String = ""
        Dim AsWipDep As String = ""
        Dim AsWipJobCode As String = ""

        Dim costItemCostItemType As String = ""
        Dim bHadUOM As Boolean = False


        setLastPos(ProcName & " : Initialisation Do Tags ", "")




        ' Each tag definition is visited once. Tags mapped to a spreadsheet column are read and
        ' applied; unmapped tags only supply defaults to new records.
        For Each t As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            Dim tt2 As zTag = t.Value
            If runningOnDevMachine Then
                If tt2.STOPcode Then
                    Stop
                End If
            End If


            If tt2.ExcelColumnNo > 0 Then

                If Not tt2.ReadOnlyValue Then
                    setLastPos(ProcName & ":Get value record " & recordKey, "")
                    If runningOnDevMachine Then
                        If tt2.STOPcode Then
                            Stop
                        End If
                    End If
                    ' The value is read for this row, and newRecord is passed so the read can
                    ' differ between inserts and updates.
                    Dim value As Object = templateStructure.TagRowImportGet(t.Value, newRecord, False, True, False, True)
                    'NOW SET THIS VALUE AS INTO OBJ

                    Dim CustomSaveRequired As Boolean = False
                    ' Manually processed tags are never written straight into bo.Fields. Lookups
                    ' are validated and assigned as business objects or IDs, and nominal parts are
                    ' held back for the account step.
                    If tt2.ProcessManuallyImport Then
                        setLastPos(ProcName & ":Get value record " & recordKey & " " & tt2.PostransName & " = " & tt2.SQLName, "X")
                        If runningOnDevMachine Then
                            If tt2.STOPcode Then
                                Stop
                            End If
                        End If
                        Select Case tt2.TagID
                            Case tagTYPES.AITEMCostItemTypeCode
                                ' If validation fails, ErrMsg carries the reason to the check
                                ' after the Select.
                                If acc.curDB.jobCosting.costItemType.validate(value, ErrMsg) Then
                                    bo.PCCostItemTypeBO = acc.curDB.jobCosting.costItemType.getObjByCode(value)
                                End If
                                ' The type code is kept even when it failed validation, because it
                                ' drives the unit of measure and pricing rule defaults later.
                                costItemCostItemType = value

                            Case tagTYPES.AITEMProjItemUnitOfMeasureCode
                                If acc.curDB.jobCosting.projectUOM.validate(value, ErrMsg) Then
                                    bo.CostPCUnitOfMeasureBO = acc.curDB.jobCosting.projectUOM.getObjByCode(value)
                                    bHadUOM = True
                                End If
                            Case tagTYPES.AITEMTnMPricingRuleCode
                                ' All three pricing rule tags are validated and resolved to IDs
                                ' against the same time-and-materials pricing rule list.
                                If acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.validate(value, ErrMsg) Then
                                    bo.TimesheetPricingRuleID = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetIDByName(value)
                                End If
                            Case tagTYPES.AITEMStockPricingRuleCode
                                If acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.validate(value, ErrMsg) Then
                                    bo.StockIssuesPricingRuleID = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetIDByName(value)
                                End If
                            Case tagTYPES.AITEMOtherCostsPricingRuleCode
                                If acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.validate(value, ErrMsg) Then
                                    bo.OtherCostsPricingRuleID = acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetIDByName(value)
                                End If


                            Case tagTYPES.AITEMExpenseNominalCode
                                AsExpNominal = value
                                CustomSaveRequired = False
                            Case tagTYPES.AITEMExpenseDepartCode
                                AsExpDep = value
                                CustomSaveRequired = False
                            Case tagTYPES.AITEMExpenseJobCode
                                AsExpJobCode = value
                                CustomSaveRequired = False

                            Case tagTYPES.AITEMRevenueNominalCode
                                AsRevNominal = value
                                CustomSaveRequired = False
                            Case tagTYPES.AITEMRevenueDepartCode
                                AsRevDep = value
                                CustomSaveRequired = False
                            Case tagTYPES.AITEMRevenueJobCode
                                AsRevJobCode = value
                                CustomSaveRequired = False

                            Case tagTYPES.AITEMWIPNominalCode
                                AsWipNominal = value
                                CustomSaveRequired = False
                            Case tagTYPES.AITEMWIPDepartCode
                                AsWipDep = value
                                CustomSaveRequired = False
                            Case tagTYPES.AITEMWIPJobCode
                                AsWipJobCode = value
                                CustomSaveRequired = False


                        End Select

                    Else
                        ' Auto-imported tags are written directly to the Sage field named by
                        ' SQLName after any lookup check.
                        setAutoImportErrorMessage(t.Value)

                        Select Case t.Value.TagID
                            ' This tag only records that the row had such a column. Its value is
                            ' still written to the field like any other auto tag.
                            Case tagTYPES.AITEMHadCOSTITEMCOSTCODE
                                bHadNewTag = True
                            Case Else
                                If tt2.ConID > 0 Then
                                    ' A failed lookup leaves the function returning False, without
                                    ' LineEnd.
                                    If Not accLookup.validate(t.Value) Then
                                        Exit Function
                                    End If
                                End If
                        End Select
                        CustomSaveRequired = True
                    End If


                    If CustomSaveRequired Then
                        'for the audit trail
                        LastErrorPosition2 = "Setting PostTrans tag '" & tt2.PostransName & "' which is defined as Sage 200 fieldname '" & tt2.SQLName & "' = " & value
                        ' The Sage 200 field is addressed by the tag's SQLName, so a wrong SQLName
                        ' fails here on the business object.
                        bo.Fields(tt2.SQLName).Value = value

                        Count += 1  'only done if we change, or add bits
                    End If

                    ' After every column-mapped tag, any pending ErrMsg is reported; a True result
                    ' abandons the row at LineEnd.
                    If templateStructure.extractStopOnAndReportAnyErrors(ErrMsg, tt2.TagID) Then
                        GoTo LineEnd
                    End If
                End If
            Else
                'dont have a value for the field from the excel - so set the default value if inserting
                If newRecord Then
                    ' Defaults apply only to new records and only for tags with a non-empty
                    ' default; existing items keep their stored values.
                    If tt2.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & recordKey & " " & tt2.PostransName & " = " & tt2.DefaultValue, "X")
                        bo.Fields(tt2.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(t.Value)
                    End If
                End If
            End If


            tt2 = Nothing
        Next

        ' A new item with no column for this tag is made available for selection by default.
        If Not bHadNewTag Then
            If newRecord Then
                bo.AvailableForSelection = True
            End If
        End If

        'this is overide for cost item for the cost item types
        Dim bHadCostExp As Boolean = False
        Dim bHadCostRev As Boolean = False
        Dim bHadCostWip As Boolean = False
        setLastPos(ProcName & " : Set GL", "X")
        ' The row's expense account is used only when the item shows this field and a nominal was
        ' supplied. It is validated together with its department and job, and a failure ends the
        ' row at LineEnd.
        If bo.ShowDefaultCostNominalCode Then
            If AsExpNominal <> "" Then
                Dim EditRef As Long = 0
                If Not acc.curDB.gl.validateWithCcDep(AsExpNominal, AsExpDep, AsExpJobCode, EditRef, ErrMsg,
                                                       SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") Then

                    templateStructure.extractStopOnAndReportAnyErrors(ErrMsg & "  In AsExpNominal", tagTYPES.AITEMExpenseNominalCode)
                    GoTo LineEnd
                End If
                bo.DefaultExpenseNominalCode = acc.curDB.gl.getObjNominalSpec(AsExpNominal, AsExpDep, AsExpJobCode)
                bHadCostExp = True
            End If
        End If

        If bo.ShowDefaultRevenueNominalCode Then
            If AsRevNominal <> "" Then
                Dim EditRef As Long = 0
                ' Revenue follows the same validation as expense, with no nominal type
                ' restriction.
                If Not acc.curDB.gl.validateWithCcDep(AsRevNominal, AsRevDep, AsRevJobCode, EditRef, ErrMsg,
                                                       SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True, "") Then

                    templateStructure.extractStopOnAndReportAnyErrors(ErrMsg & "  In AsRevNominal", tagTYPES.AITEMRevenueNominalCode)
                    GoTo LineEnd
                End If
                bo.DefaultRevenueNominalCode = acc.curDB.gl.getObjNominalSpec(AsRevNominal, AsRevDep, AsRevJobCode)
                bHadCostRev = True

            End If
        End If
        If Not bHadCostExp And (newRecord Or Not bo.ShowDefaultCostNominalCode) Then
            ' A new item gets the cost item type's default expense account when the row gives no
            ' expense nominal. Any item that does not show that field also takes the type's
            ' default; an existing item that shows it keeps its own account.
            bo.DefaultExpenseNominalCode = bo.PCCostItemTypeBO.DefaultExpenseNominalCode
        End If
        If Not bHadCostRev And (newRecord Or Not bo.ShowDefaultRevenueNominalCode) Then
            ' Revenue follows the same rule: the row's account is used only if given and shown,
            ' otherwise the type's default is copied, except for an existing item that shows it.
            bo.DefaultRevenueNominalCode = bo.PCCostItemTypeBO.DefaultRevenueNominalCode
        End If

        If bo.ShowDefaultWIPNominalCode Then
            If AsWipNominal <> "" Then
                Dim EditRef As Long = 0
                ' Unlike expense and revenue, the WIP account is validated with the balance-sheet
                ' major type.
                If Not acc.curDB.gl.validateWithCcDep(AsWipNominal, AsWipDep, AsWipJobCode, EditRef, ErrMsg,
                                                       SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.Bal, True, "") Then

                    templateStructure.extractStopOnAndReportAnyErrors(ErrMsg & "  In WipNominal", tagTYPES.AITEMWIPNominalCode)
                    GoTo LineEnd
                End If
                bo.DefaultWIPNominalCode = acc.curDB.gl.getObjNominalSpec(AsWipNominal, AsWipDep, AsWipJobCode)
                bHadCostWip = True
            End If
        End If
        ' WIP follows the expense and revenue rule: a new item, or one not showing the field,
        ' takes the type's default unless the row supplied an account.
        If Not bHadCostWip And (newRecord Or Not bo.ShowDefaultWIPNominalCode) Then
            bo.DefaultWIPNominalCode = bo.PCCostItemTypeBO.DefaultWIPNominalCode
        End If

        ' With no type code in the row, the title of the item's current cost item type is used for
        ' the default lookups below. For example, an update that leaves the type alone takes its
        ' defaults from the existing type's title.
        If costItemCostItemType = "" Then
            costItemCostItemType = bo.PCCostItemTypeBO.Title
        End If

        ' Only a new item without a valid unit of measure from the row gets the type's default.
        If newRecord And Not bHadUOM Then
            'Need to set before save as save will fail
            bo.CostPCUnitOfMeasureBO = acc.curDB.jobCosting.costItemType.getDefaultUOM(costItemCostItemType)
        End If

        ' A rule ID of 0 counts as unset. Such rules are filled from the cost item type's defaults
        ' on new and existing items alike, while rules the row set are kept.
        If bo.TimesheetPricingRuleID = 0 Then
            bo.TimesheetPricingRuleID = acc.curDB.jobCosting.costItemType.getDefaultTimeAndMaterialsPricingRuleID(costItemCostItemType)
        End If

        If bo.StockIssuesPricingRuleID = 0 Then
            bo.StockIssuesPricingRuleID = acc.curDB.jobCosting.costItemType.getDefaultStockIssuesPricingRuleID(costItemCostItemType)
        End If

        If bo.OtherCostsPricingRuleID = 0 Then
            bo.OtherCostsPricingRuleID = acc.curDB.jobCosting.costItemType.getDefaultOtherCostsPricingRuleID(costItemCostItemType)
        End If

        ' Row processing is closed before the save, so any errors it reports come ahead of the
        ' Sage write.
        templateStructure.RowImportEndProcess()
        setLastPos(ProcName & " : End of process", "X")

        Dim actionDescription As Object

        If newRecord Then
            actionDescription = "Add Project Item " & primaryKey
        Else
            actionDescription = "Update Project Item " & primaryKey
        End If

        Dim _ecol As String = "Sage.Accounting.ProjectCosting.PCCostItem"
        ' The item is registered with the exception handler under this class name, so
        ' HandleException can treat its known warnings as allowable.
        acc.exceptionHandler.AddAllowables(bo, _ecol)
        ' Update is retried each time HandleException returns True. If it returns False with
        ' userAction set, the function returns False. Any other outcome leaves the loop with
        ' ErrMsg as the handler or the generic catch left it.
        Do
            Try
                bo.Update()
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                'allows the warning to be overridden so that the record can still be saved
                Dim userAction As Boolean = False
                If acc.exceptionHandler.HandleException(bo, _ecol, actionDescription, ex, ErrMsg, userAction, "") Then
                    Continue Do
                End If
                If userAction Then
                    ImportED = False
                    Exit Function
                End If
            Catch ex As Exception
                ErrMsg = "The " & TableName & " could not be written. " & ex.Message
            End Try
            Exit Do
        Loop

        ' ImportED becomes True however the loop ended short of a user action, so a failed save is
        ' passed on only through ErrMsg.
        ImportED = True

LineEnd:
        ' LineEnd receives the last error message and whether the item was new. Both the normal
        ' path and every GoTo arrive here.
        Me.LineEnd(ErrMsg, newRecord)
        Return ImportED

    End Function
End Class
