' Imports Sage 200 project-costing trees (projects, their groups and project items) from
' spreadsheet rows. It can create new projects, or add, edit and delete lines in existing ones.
' Import shows a prerequisites summary and, on "OK", runs Import_Static_TopLevel, which walks the
' rows until the end-of-data column is blank. A row with a PjRoot value starts a new project
' block, and the previous block's tree is saved first if it has pending changes. Every other row
' is read by readLineFromExcel into a tree line and passed to ImportRow_NewProject or
' ImportRow_ExistingProject, which queue per-row outcomes and errors in
' projectTree.updateAndChanges; after each save WritePostedAndIDtoSheet turns that queue into
' status text, IDs and CRC values on the sheet. The fields FirstRowOfProject, RootPCProjectItemID
' and PostingNewProject, plus the switches loaded by validateTags, carry state from row to row
' within one block.
Imports System.Windows.Forms
Imports Sage.Accounting.ProjectCosting
Imports System.Collections.Generic

Public Class ImportSage200proj
    Inherits ImportCommon
    'Main Project Tree Class
    Dim projectTree As New SageLine200ProjectTree
    ''' <summary>
    ''' True while the current block creates a new project. It selects ImportRow_NewProject and
    ''' createTreeSaveNew over ImportRow_ExistingProject and treeSaveIfNeedBe, and it lets
    ''' new-project rows bypass the CRC check.
    ''' </summary>
    Dim PostingNewProject As Boolean = False
    ''' <summary>
    ''' Sheet row of the current block's PjRoot line. A newly assigned project code is written back
    ''' into this row, and parent searches in GetCurrentLine_ParentPCProjectItemID stop at it.
    ''' </summary>
    Dim FirstRowOfProject As Long = 0
    ''' <summary>
    ''' Item id decoded from the PjID of an existing project's root row. It is returned as the
    ''' parent for lines at depth 1 and is reset to zero when a new project starts.
    ''' </summary>
    Dim RootPCProjectItemID As Long = 0
    ''' <summary>
    ''' Copied into projectTree by validateTags; when set, readLineFromExcel also hands PjQQty and
    ''' PjQUnit values to updateAndChanges.
    ''' </summary>
    Dim SW_setRevToCustomerBudget As Boolean
    ''' <summary>
    ''' When set, the workbook is attached to each successfully saved project through
    ''' attachTemplateIfNeedBe.
    ''' </summary>
    Dim SW_attachSheetAfterImport As Boolean
    ''' <summary>
    ''' Raw PjID text of the row being processed, decoded into type, parent id and item id by
    ''' getProjectIDfromString.
    ''' </summary>
    Dim PjID As String = ""
    ''' <summary>
    ''' Upper-cased when read, so "x" and "new_..." are recognised the same way as "X" and
    ''' "NEW_...".
    ''' </summary>
    Dim PjRoot As String = ""
    ''' <summary>
    ''' Column that the write-back puts line IDs into, taken from tag 8 at the start of each import.
    ''' </summary>
    Dim PjIDColumnNo As Long = 0
    ''' <summary>
    ''' With this on, the unknown-code question is never asked (the code is treated as a new
    ''' project), and the status window is hidden during the saves inside the row loop.
    ''' </summary>
    Dim SW_showConformation As Boolean = False
    ''' <summary>
    ''' Display terms, read from Sage 200 job costing on each Import, so that messages and error
    ''' texts use the names the company has configured.
    ''' </summary>
    Dim ProjectName As String = ""
    Dim GroupName As String = ""
    Dim ProjectItemName As String = ""
    Public Sub New()
    End Sub

    Public Sub Import()
        'This is called when the buttons clicked (normally the import tab)
        Me.importType = PostTrans200obj.zSage200importType.Sage200proj
        ProjectName = acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project)
        GroupName = acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group)
        ProjectItemName = acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem)
        Dim Title As String = "Import Projects Records"
        Dim Message As String = ""
        ' When registration reports the demo company, an extra line names the module this import
        ' requires.
        If registration.IsUseingDemoCompany Then Message &= "This type of import requires the <strong>PostTrans Projects Module</strong></br>"
        Message &= "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        Message &= "<b>Create New " & ProjectName & " Prerequisites:</b></br>"
        If acc.curDB.jobCosting.defaults.AutoGenerateProjCodes Then
            Message &= "1_Enter 'X' in column PjCode to create, or copy to, new " & ProjectName & ".</br> "
        Else
            Message &= "1_Enter " & ProjectName & " code in column PjCode to create new " & ProjectName & ".</br> "
        End If
        Message &= "2_The sheet should be in the order you wish to see structure.</br> "
        Message &= "3_" & GroupName & "s and Sub " & ProjectName & "s should   be in the Level Columns PjL1-PjL10 to represent</br>"
        Message &= "____Structure, all prefixed with '.'</br> "
        Message &= "4_" & ProjectItemName & " should be under the appropriate " & GroupName & ", but indented by one level.</br>"

        Message &= "</br><b>To edit " & ProjectName & " Search by</b></br>"
        Message &= "1_Use [Extract] button to extract " & ProjectName & "s by criteria.</br> "
        If acc.curDB.jobCosting.defaults.AutoGenerateProjCodes Then
            Message &= "2_Search for " & ProjectName & " /Template in column PjList.</br>"
        Else
            Message &= "2_Search for " & ProjectName & " ([CAPS LOCK] Is On) /Template ([CAPS LOCK] Is Off) in column PjList.</br>"
        End If
        Message &= "3_Pasting " & ProjectName & " code list, at top of PjList column, press [Extract] to get multiple " & ProjectName & "s.</br>"

        Message &= "</br> To copy a project, simply changed the Projectcode to 'X', edit and [Import]</br> "

        Message &= "</br><b>Edit " & ProjectName & " Prerequisites</b></br>"
        Message &= "Once committed the structure can NOT be rearranged using PostTrans, that should be done in Sage 200, but you can:</br>"
        Message &= "1_<b>Add</b> a " & ProjectItemName & " under any " & GroupName & ", but indented by one level in Columns PjL1-PjL10.</br>"
        Message &= "2_<b>Add</b> " & GroupName & " can be added if place under appropriate " & GroupName & " Or " & ProjectName & " in</br>"
        Message &= "____Columns PjL1-PjL10 to represent the tree structure.</br>"
        Message &= "3_<b>Edit</b> a Title, Budgets And Addition Information fields in " & ProjectName & "/" & GroupName & "/" & ProjectItemName & ".</br> "
        Message &= "4_<b>ONE Customer</b> can be set at " & ProjectName & " level, in column PjCust, any others assigned will be deleted.</br> "


        Message &= "</br><b>Additional Fields</b></br>"
        Message &= "Are expressed in pairs:</br>"
        Message &= "1_PjAddL1 = Field name: *=Required ^=In-cell Searching for value</br>"
        Message &= "____For CSV import this column only need contain the Fieldname.</br>"
        Message &= "2_PjAddV1 = Field value</br>"
        Message &= "</br>"
        ' Developer notes from the tag definitions are appended when the tag definitions supply
        ' them.
        Message &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe
        Message &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>" &
        "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"

        ' Underscores serve as indent markers in the text above; each becomes five non-breaking
        ' spaces, which also affects any underscore in the term names, company name or notes.
        Message = Message.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        Dim DisplayOptions As New zWindowManager.SummaryDisplayOptionsClass

        DisplayOptions.HideCancelALLBut = True
        ' Any result other than "OK" ends here, with nothing read or written.
        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, Title, Message, DisplayOptions) = "OK" Then
            Import_Static_TopLevel()
        End If

    End Sub


    ''' <summary>
    ''' Loads the import switches from the A1 sheet settings, passing False as the default for each,
    ''' and copies the ones the tree needs into projectTree. Always returns True.
    ''' </summary>
    Public Function validateTags() As Boolean
        '*************** Start With Macro Project Code
        SW_showConformation = CBool(a1SheetSettings.GetSettingA1(14, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_setRevToCustomerBudget = CBool(a1SheetSettings.GetSettingA1(15, zA1SheetSettings.a1DataTypes.a1boolean, False))
        projectTree.SW_setRevToCustomerBudget = SW_setRevToCustomerBudget
        projectTree.SW_useSyetemTileForGroups = CBool(a1SheetSettings.GetSettingA1(16, zA1SheetSettings.a1DataTypes.a1boolean, False))
        projectTree.SW_useSyetemTitleForProjectItems = CBool(a1SheetSettings.GetSettingA1(17, zA1SheetSettings.a1DataTypes.a1boolean, False))
        SW_attachSheetAfterImport = CBool(a1SheetSettings.GetSettingA1(22, zA1SheetSettings.a1DataTypes.a1boolean, False))
        projectTree.SW_fillInZEROunitcosts = CBool(a1SheetSettings.GetSettingA1(18, zA1SheetSettings.a1DataTypes.a1boolean, False))

        Return True
    End Function
    ''' <summary>
    ''' Guards the save of a project block. It tells the user and returns True only when three
    ''' things hold: the revenue-to-customer-budget switch is on, PjQQty or PjQUnit is mapped, and
    ''' more than one revenue item exists. The message explains that several revenue budgets must
    ''' then be broken down per row. Callers abandon the whole import on True. Example: a count of 2
    ''' gives the message and True; a count of 1, or the switch off, gives False and the save goes
    ''' ahead.
    ''' </summary>
    Public Function warnAboutSetRevToCustomerBudget(ByVal revenueProjectItemCount As Long, ByVal PjQQtyandPjQUnitIsMapped As Boolean) As Boolean
        warnAboutSetRevToCustomerBudget = False
        If projectTree.SW_setRevToCustomerBudget Then
            If PjQQtyandPjQUnitIsMapped Then
                If revenueProjectItemCount > 1 Then
                    Dim Question As String = "You have the option 'Set Revenue Budget to customer PjQQty and PjQUnit' switched ON in system settings, which sets the " & ProjectItemName & "s Revenue Budgets to the values specified in the " & ProjectName & " PjQQty and PjQUnit." & vbCrLf & vbCrLf
                    Question &= "But this " & ProjectName & " has more than one Revenue Budget, thus these have to be broken down in the column PjRevQty and PjRevVal, and switch off in [Setup]."
                    MsgBox(Question, MsgBoxStyle.Question, ApplicationName)
                    warnAboutSetRevToCustomerBudget = True
                    Exit Function
                End If
            End If
        End If
        revenueProjectItemCount = 0
    End Function
    ''' <summary>
    ''' Counts the revenue items of a loaded existing project for warnAboutSetRevToCustomerBudget.
    ''' It walks every descendant of the root item and counts those of item type value 2 whose
    ''' PCItem shows revenue budgets. For new projects the count is passed to createTreeAddLine
    ''' instead.
    ''' </summary>
    Public Sub CountRevenueProjectItems(ByRef revenueProjectItemCount As Long)
        revenueProjectItemCount = 0
        Dim AllChildren As List(Of PCProjectItemInfoView) = projectTree.coordinator.PCProjectTree.GetAllChildren(projectTree.coordinator.PCProjectTree.RootProjectItemUniqueIdentity)
        For Each Child As PCProjectItemInfoView In AllChildren
            ' Only items of this type are cast to PCItem, so other node types never reach the
            ' cast.
            If Child.PCProjectItemType = CType(2, PCProjectItemTypeEnum) Then
                If CType(Child.PCProjectItem, PCItem).ShowRevenueBudgets Then
                    revenueProjectItemCount += 1
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Drives the whole import row by row. ImportStart from ImportCommon can refuse to begin, in
    ''' which case nothing else runs. The two labels at the end split the exits: PjPostingFinished
    ''' closes the status window and shows the summary, while PjPostingAbandoned skips the summary.
    ''' Both end with deleted-row cleanup and usage logging.
    ''' </summary>
    Public Sub Import_Static_TopLevel()
        '***** MUST SET FORM AS TRANSACTION 
        If Not ImportStart() Then Exit Sub

        ' The tree uses the same confirmation switch that validateTags read.
        projectTree.showConformation = SW_showConformation

        ' Clears tag values before the first row is read.
        templateStructure.RowImportStartProcess()
        Dim SaveResult As String = ""
        Dim SaveToSage200SaveResult As String = ""
        Dim CurrentLine As Long = 0
        Dim revenueProjectItemCount As Long = 0

        Dim SW_import As Boolean = False
        ' Tags are looked up by fixed id: 11 is the PjRoot column, 8 the PjID column and 52 the
        ' command column read below.
        Dim PjRootTag As zTag = templateStructure.tagDefinitions.GetTagByID(11)
        Dim PjIDTag As zTag = templateStructure.tagDefinitions.GetTagByID(8)
        Dim PjCommTag As zTag = templateStructure.tagDefinitions.GetTagByID(52)
        PjIDColumnNo = PjIDTag.ExcelColumnNo

        Dim PjQQtyandPjQUnitIsMapped As Boolean = False
        ' True when either PjQQty (62) or PjQUnit (63) is mapped, not only when both are.
        If templateStructure.tagDefinitions.GetTagByID(62).ExcelColumnNo > 0 Or templateStructure.tagDefinitions.GetTagByID(63).ExcelColumnNo > 0 Then PjQQtyandPjQUnitIsMapped = True
        Do While EOFColText <> ""
            'This ends when the id is blank - EOFColText is the column which should be the primary key in the spreadsheet, when it is blank we have come to the end of the data
            'EOFColText is used by the RowGetString() Functions, and relates to GetTagColumnNo 

            StartLine() 'new transaction
            ' Reset for each row; it records whether this row is a command row, which is handled
            ' at the bottom of the loop.
            SW_import = False

            ' When this returns True the row is not read at all, and the loop just moves on to the
            ' next row.
            If templateStructure.RowClearPOSTEDifNeedBeAndSelect Then
            Else

                ' A command cell starting with Y, in either case, marks a command row; none of its
                ' data goes into the tree.
                If UCase(Left(templateStructure.TagRowImportGetString(PjCommTag, True, False), 1)) = "Y" Then
                    SW_import = True
                Else

                    PjRoot = UCase(templateStructure.TagRowImportGetString(PjRootTag, True, True))
                    PjID = templateStructure.TagRowImportGetString(PjIDTag, True, False)
                    Dim PjType As String = ""
                    Dim PjParentPCProjectItemID As Long = 0
                    Dim PjPCProjectItemID As Long = 0
                    ' Decodes the PjID cell into line type, parent item id and item id. A zero
                    ' item id later tells ImportRow_ExistingProject that the row is a new line to
                    ' add.
                    projectTree.sundryFuncs.getProjectIDfromString(PjID, PjType, PjParentPCProjectItemID, PjPCProjectItemID)

                    '*************** Start With Macro Project Code
                    If PjRoot <> "" Then
                        'This is a new PjRoot
                        'If there is a previous PjCode to save first do it
                        If projectTree.IsDirty Then

                            ' A PjRoot value means a new block begins, so the previous block is
                            ' saved first if its tree has pending changes. The status window is
                            ' hidden while save dialogs may appear.
                            If SW_showConformation Then windowManager.frmStatusTempHide()


                            ' Holds the revenue-budget warning result; True abandons the import
                            ' without a summary.
                            Dim PjIDAlreadyAvailable As Boolean = warnAboutSetRevToCustomerBudget(revenueProjectItemCount, PjQQtyandPjQUnitIsMapped)
                            If PjIDAlreadyAvailable Then
                                GoTo PjPostingAbandoned
                            End If


                            If PostingNewProject Then
                                '1._Check whether project alread exists and ask what to do 
                                Dim projectcode As String = ""
                                ' createTreeSaveNew returns the code Sage 200 assigned. It is
                                ' written into the block's first PjRoot cell, so an X or NEW_
                                ' placeholder is replaced by the real code.
                                Dim xok As Boolean = projectTree.createTreeSaveNew(SaveResult, SaveToSage200SaveResult, projectcode, False)
                                If xok Then
                                    excelHelper.ActiveSheetSetCellTextRef(FirstRowOfProject, PjRootTag.ExcelColumnNo, projectcode)
                                    If SW_attachSheetAfterImport Then attachTemplateIfNeedBe(projectcode)
                                End If

                                ' Outcomes for every queued change are written back. xok decides
                                ' between POSTED text with ids, or cleared CRCs.
                                WritePostedAndIDtoSheet(FirstRowOfProject, templateStructure.RowCurrent, xok)
                            Else
                                Dim ok As Boolean = False
                                ' Existing projects are saved only if the tree needs it;
                                ' attachTemplateIfNeedBe checks the attach switch itself.
                                ok = projectTree.treeSaveIfNeedBe(SaveResult, SaveToSage200SaveResult, False)
                                If ok Then
                                    attachTemplateIfNeedBe(projectTree.currentProjectCode)
                                End If
                                WritePostedAndIDtoSheet(FirstRowOfProject, templateStructure.RowCurrent, ok)
                            End If


                            ' Clearing here means the rows of the block starting on this row go
                            ' into an empty tree. CurrentLine restarts at 0, so customer and quote
                            ' fields are accepted on this first row.
                            projectTree.Clear()
                            CurrentLine = 0

                            ' A non-empty SaveResult means the save failed. The message is written
                            ' through tag 1 on the current row, which is already the first row of
                            ' the next block.
                            If SaveResult <> "" Then
                                Count_Error += 1
                                templateStructure.RowExtractTagSet(1, "ERROR :  Failed to save " + SaveResult, True)
                            End If

                            If SW_showConformation Then windowManager.frmStatusTempShowAgain()
                        End If

                        'This is the first line of the new project
                        FirstRowOfProject = templateStructure.RowCurrent
                        ' Set when a hand-typed PjRoot is not a live job and the user lets it be
                        ' created.
                        Dim NewProject As Boolean = False

                        If acc.curDB.jobCosting.defaults.AutoGenerateProjCodes = False Then
                            'Not important to autogenerate code so check validity of code
                            Dim msg As String = ""
                            Dim ProjectValid As Boolean = acc.curDB.jobCosting.project.validate(PjRoot, msg, "", SageLine200jobCosting.SageLine200project.JobGroupTypeEnum.LiveJobOnly)
                            If Not ProjectValid Then
                                ' The question is asked once per pass. The loop repeats only when
                                ' the user chooses "always" and then declines the confirmation.
                                ' Every exit other than CancelAll falls through to NewProject =
                                ' True.
                                Do
                                    'Flag for existing project if required 

                                    If SW_showConformation Then Exit Do

                                    ' A choice made earlier in this import, or recorded for all
                                    ' imports, suppresses the question.
                                    If acc.exceptionHandler.isIgnored("PROJnewCreate") Then
                                        Exit Do
                                    End If

                                    ' Selects the PjRoot cell so the user can see which row the
                                    ' question is about.
                                    excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, PjRootTag.ExcelColumnNo)
                                    windowManager.frmStatusTempHide()
                                    Dim ExceptionText As String = ProjectName & " Code '" & PjRoot & "' does not exist!"
                                    Dim response As zsage200exceptionHandler.exceptionQresponse = acc.exceptionHandler.AskAboutException(ExceptionText & vbCrLf & "Create new " & ProjectName & "?", "", "Create new " & ProjectName & "?", True)
                                    windowManager.frmStatusTempShowAgain()
                                    Select Case response
                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedThisImport
                                            ' Recorded for the rest of this import only, whereas
                                            ' AddAllImport below records it for all imports.
                                            acc.exceptionHandler.AddThisImport("PROJnewCreate")
                                            Exit Do
                                        Case zsage200exceptionHandler.exceptionQresponse.ProceedAlways
                                            Select Case MsgBox("Are you sure you want to ignore this for ever?" & vbCrLf & vbCrLf & "This can be reset later in [Setup] >> options menu...", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Always create " & ProjectName & " when not valid")
                                                Case MsgBoxResult.Yes
                                                    acc.exceptionHandler.AddAllImport("PROJnewCreate")
                                                    Exit Do
                                            End Select
                                        Case zsage200exceptionHandler.exceptionQresponse.CancelAll
                                            ' Cancel stores the question text in SaveResult and
                                            ' abandons the import without a summary.
                                            SaveResult = ExceptionText

                                            GoTo PjPostingAbandoned

                                        Case Else
                                            Exit Do
                                    End Select
                                Loop
                                NewProject = True
                            End If
                        End If

                        'Does user want to create new projectcode
                        If UCase(PjRoot) = "X" Or UCase(PjRoot).StartsWith("NEW_") Or NewProject Then
                            ' Three triggers start a new project: X, a NEW_ prefix, or an unknown
                            ' hand-typed code accepted above. The tree, revenue count and root id
                            ' are reset so nothing from the previous block carries over.
                            PostingNewProject = True 'Set this
                            projectTree.Clear()
                            revenueProjectItemCount = 0
                            RootPCProjectItemID = 0
                            If acc.curDB.jobCosting.defaults.AutoGenerateProjCodes = False Then
                                'Sage create autocodes for project 
                                projectTree.createNewProjectCode = PjRoot


                                If UCase(PjRoot) = "X" Or UCase(PjRoot).StartsWith("NEW_") Then
                                    SaveResult = "You have not set " & ProjectName & " code"
                                    Count_Error += 1
                                    templateStructure.RowExtractTagSet(1, "ERROR: Failed to save " & SaveResult, True)
                                    GoTo PjPostingFinished
                                End If
                            End If

                        Else
                            PostingNewProject = False

                            ' For an existing project, the tree is loaded from Sage 200, and this
                            ' row's decoded item id becomes the root that depth-1 lines attach to.
                            If projectTree.treeLoadProject(PjRoot, SaveResult, False) Then
                                RootPCProjectItemID = PjPCProjectItemID
                                'Find the length of the project tree
                                If PjQQtyandPjQUnitIsMapped And projectTree.SW_setRevToCustomerBudget Then
                                    ' Counted only when the revenue warning can apply, that is,
                                    ' with the switch on and quantity or unit mapped.
                                    CountRevenueProjectItems(revenueProjectItemCount)
                                End If
                            Else

                                'Project code not found go to PjPostingFinished and get out
                                'this write back to the userform text pjlist and jump there
                                templateStructure.RowCurrent_MoveToCellbyTagID(PjIDTag.ExcelColumnNo)
                                ' A load failure shows SaveResult and stops the loop. If nothing
                                ' has been counted yet the import is abandoned without a summary;
                                ' otherwise the summary is still shown.
                                MsgBox(SaveResult)
                                'Some rows have been done so even this did not import tag, return Summary text
                                If Count_Add = 0 And Count_Update = 0 And Count_Delete = 0 And Count_Error = 0 Then
                                    'No rows done at all, so return nothing done, 
                                    GoTo PjPostingAbandoned
                                End If
                                GoTo PjPostingFinished

                            End If
                        End If
                    End If

                    'datarow has ID in columnA or B, Command = OK, insert here
                    'Read Excel Line and insert it all to the project tree
                    Dim ok2 As Boolean = PostingNewProject
                    ' Rows of a new project are always read. Rows of an existing project are read
                    ' only when RowCRCCheck returns True, so unchanged rows are skipped on
                    ' re-import.
                    If Not PostingNewProject Then ok2 = templateStructure.RowCRCCheck()
                    If ok2 Then
                        'Process the row data to the sage object
                        templateStructure.RowImportStartProcess() 'Clear tag values

                        'Dont read first Column as it is the RowCommand and should not be imported
                        templateStructure.RowCurrent_MoveToCellbyTagID(2)

                        ' A failed row stops the whole import rather than just skipping that row.
                        Dim Failed As Boolean = False
                        If PostingNewProject Then
                            ' CurrentLine is the row's index within its block, 0 for the PjRoot
                            ' row; readLineFromExcel uses it to take customer and quote fields
                            ' from that row only.
                            Failed = Not ImportRow_NewProject(CurrentLine, revenueProjectItemCount)
                        Else

                            ' The ids decoded from this row's PjID decide between delete, add and
                            ' edit.
                            Failed = Not ImportRow_ExistingProject(PjType, PjParentPCProjectItemID, PjPCProjectItemID, CurrentLine)
                        End If

                        'After each save, where it worked, store the resulting PjID in column A
                        CurrentLine += 1

                        ' On a failed row, the queued outcomes are written with PostedOK False.
                        ' Clean inserts and updates therefore get their CRC cleared and are read
                        ' again next time, and no summary is shown.
                        If Failed Then
                            MsgBox("Failed to add line to " & ProjectName & " tree, please see error in column A", MsgBoxStyle.Critical, ApplicationName)
                            WritePostedAndIDtoSheet(FirstRowOfProject, templateStructure.RowCurrent, False)
                            GoTo PjPostingAbandoned
                        Else
                            'If OK write Project ID back to Sheet
                            templateStructure.RowExtractCRCWrite(0)
                        End If

                    End If

                    'Update status Bar
                    If frmStatusCount = windowManager.frmStatusUpdateEvery Then
                        ' Stop is polled only when frmStatusCount reaches frmStatusUpdateEvery,
                        ' after which the counter restarts. Stopping leaves the loop, but the last
                        ' dirty block is still saved below.
                        If windowManager.frmStatusIsStop() Then Exit Do
                        frmStatusCount = 0
                    Else
                        frmStatusCount += 1
                    End If
                    templateStructure.RowImportEndRowProcess()
                End If 'IF COMM OK
                ' A command row inside a new project has its PjID and tag-2 cells blanked, so it
                ' carries no id into the project being created.
                If SW_import = True And PostingNewProject Then
                    templateStructure.RowCurrent_SetCellValueByTagID(8, "")
                    'Delete command editor - itelleganty detect if command used in special cases - if project closed then posted so all should close
                    templateStructure.RowCurrent_SetCellValueByTagID(2, "")
                End If
            End If

            ' Advances and re-reads the end-of-data text; the loop ends at the first row where it
            ' is blank.
            templateStructure.RowImportNext()
            EOFColText = templateStructure.RowGetEOFText
            PrimaryKeyColText = EOFColText
            count += 1
        Loop

        'SAVE LAST Project
        If projectTree.IsDirty Then
            ' The last block has no following PjRoot row to trigger its save, so it is saved here
            ' the same way as inside the loop.
            windowManager.frmStatusTempHide()

            Dim PjIDAlreadyAvailable As Boolean = warnAboutSetRevToCustomerBudget(revenueProjectItemCount, PjQQtyandPjQUnitIsMapped)
            If PjIDAlreadyAvailable Then
                GoTo PjPostingAbandoned
            End If


            If PostingNewProject Then
                'Check whether project alread exists and ask what to do 
                Dim projectcode As String = ""
                Dim xok As Boolean = projectTree.createTreeSaveNew(SaveResult, SaveToSage200SaveResult, projectcode, False)
                If xok Then
                    excelHelper.ActiveSheetSetCellTextRef(FirstRowOfProject, PjRootTag.ExcelColumnNo, projectcode)
                    If SW_attachSheetAfterImport Then attachTemplateIfNeedBe(projectcode)
                End If

                WritePostedAndIDtoSheet(FirstRowOfProject, templateStructure.RowCurrent, xok)
            Else
                Dim ok As Boolean = False
                ok = projectTree.treeSaveIfNeedBe(SaveResult, SaveToSage200SaveResult, False)
                If ok Then
                    attachTemplateIfNeedBe(projectTree.currentProjectCode)
                End If
                WritePostedAndIDtoSheet(FirstRowOfProject, templateStructure.RowCurrent, ok)

            End If

            If SaveResult <> "" Then

                ' The failed final save counts as one error, on top of any errors written back per
                ' row.
                Count_Error += 1
                'REMOVE the last +1 added in the while loop as we are not on the next line anymore
                templateStructure.RowCurrent -= 1
                templateStructure.RowExtractTagSet(1, "ERROR: Failed to commit project " & SaveResult, True)
                ' The row named is the last data row, because of the decrement above.
                MsgBox("Failed to commit project ending at row " & templateStructure.RowCurrent & "." & vbCrLf & "Due to Sage 200 validation rejecting it because:" & vbCrLf & "'" & SaveResult & "'", MsgBoxStyle.Critical, ApplicationName)

            End If
        End If
PjPostingFinished:
        ' Reached after the loop or by GoTo from inside it. It closes the status window and ends
        ' row processing before the summary is built.
        windowManager.frmStatusClose()
        templateStructure.RowImportEndProcess()

        'WRITE BACK SAVERESULT
        Dim delmessage As String = ""

        ' The deleted count appears in the summary only when it is non-zero.
        If Count_Delete > 0 Then delmessage = ", " & Count_Delete & " deleted, "
        Dim message As String = "Imported " & Count_Add & " new, " & Count_Update & " updated records, with " & delmessage & templateStructure.WarningCount & " warnings, " & Count_Error & " errors."
        ' When all four counters are zero, the summary explains the change-tracking column (tag 2)
        ' and how clearing it forces a re-import.
        If Count_Add = 0 And Count_Update = 0 And Count_Delete = 0 And Count_Error = 0 Then
            message &= vbCrLf & vbCrLf & "Why has nothing has been updated?" & vbCrLf & vbCrLf & "The column " & templateStructure.tagDefinitions.GetTagByID(2).PostransName & " is used to track changes and nothing has changed.  To force an update, you need to delete the numbers out of this column " & templateStructure.tagDefinitions.GetTagByID(2).ExcelColumnLetter & " where appropriate."
            MsgBox(message, MsgBoxStyle.Information, ApplicationName & " : Import " & templateStructure.TemplateType_TypeName)
        Else
            MsgBox(message, MsgBoxStyle.Information, ApplicationName & " : Import " & templateStructure.TemplateType_TypeName)
        End If

PjPostingAbandoned:
        ' Both the finished and the abandoned paths arrive here, so rows marked as deleted are
        ' removed and usage is logged on either path.
        deleteRow.ScanAndDeleteAllDetetedLines()

        'log use of product
        Dim x2 As New zUseStats(settings.NetWorkDirectory, registrationV2.LicenseID)
        ' Sends the add, update and delete counts for this template to the usage log.
        x2.postUseage(UCase(templateStructControl.GetCurrentAlCell), Count_Add, Count_Update, Count_Delete)
        x2 = Nothing

    End Sub
    ''' <summary>
    ''' Adds one row to a new project's tree. The row is read as a new record, and createTreeAddLine
    ''' must return non-empty text for success. A False result makes the caller abandon the import.
    ''' revenueProjectItemCount is passed by reference so createTreeAddLine can update it.
    ''' </summary>
    Public Function ImportRow_NewProject(ByVal lineNo As Long, ByRef revenueProjectItemCount As Long) As Boolean
        Dim UniqueID As Long = 0
        Dim SageAcobj As String = ""

        ImportRow_NewProject = False

        Dim newline As New SageLine200ProjectTreeLine
        readLineFromExcel(newline, True, SageAcobj, lineNo)

        ' When error text comes back, the row is not added, and the text is queued as an insert
        ' keyed by "_" and the row number. Per-tag validation errors are queued inside
        ' readLineFromExcel itself.
        If SageAcobj <> "" Then

            projectTree.updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, 0, 0, "_" & templateStructure.RowCurrent, templateStructure.RowCurrent, SageAcobj, False)

        Else

            'Populate Project Tree Here
            If projectTree.createTreeAddLine(newline, revenueProjectItemCount) <> "" Then
                ImportRow_NewProject = True
            End If


        End If
        newline = Nothing

    End Function
    ''' <summary>
    ''' Applies one row to an existing project. It deletes the line when the row is marked for
    ''' deletion, adds a group or project item when the row has no item id, and otherwise saves
    ''' edits to the line whose id it carries. Errors are queued against the row and counted, and a
    ''' False result makes the caller abandon the import.
    ''' </summary>
    Public Function ImportRow_ExistingProject(ByVal LineType As String, ByVal ParentPCProjectItemID As Long, ByVal PCProjectItemID As Long, ByVal lineNo As Long) As Boolean
        Dim UniqueID As Long = 0
        Dim SageAcobj As String = ""
        ImportRow_ExistingProject = False

        If templateStructure.RowGetShouldDelete Then
            ' Records the position for error reporting.
            setLastPos(ProcName & ":Delete record row:" & templateStructure.RowCurrent, "")
            ' If the deletion warning is declined, the function returns False, which stops the
            ' import.
            If templateStructure.warnAboutDeletion(0) Then
                Dim deleted As Boolean
                'Deleting family
                deleted = projectTree.lineDelete(PCProjectItemID, SageAcobj, templateStructure.RowCurrent)
                ' The deleted row is registered with deleteRow, whose ScanAndDeleteAllDetetedLines
                ' runs at the end of the import.
                If deleted Then
                    Count_Delete += 1
                    deleteRow.deletedRow(0, 0)
                End If
                ' Returns True even when lineDelete reports nothing deleted, so the loop carries
                ' on.
                ImportRow_ExistingProject = True
            End If
        Else

            'Get line type if editing existing project
            Dim newline As New SageLine200ProjectTreeLine
            ' No stored item id means the row is a new line. The same flag tells readLineFromExcel
            ' to read it as a new record.
            Dim ADD As Boolean = PCProjectItemID = 0
            readLineFromExcel(newline, ADD, SageAcobj, lineNo)

            If SageAcobj <> "" Then
                ' When error text comes back, the row is not applied; it is queued as an insert
                ' for new lines or an update for existing ones, so the write-back handles it
                ' accordingly.
                If ADD Then
                    projectTree.updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, 0, 0, "_" & templateStructure.RowCurrent, templateStructure.RowCurrent, SageAcobj, False)
                Else
                    projectTree.updateAndChanges.addChange(SageLine200updateAfterNew.changeType.update, 0, 0, "_" & templateStructure.RowCurrent, templateStructure.RowCurrent, SageAcobj, False)
                End If

            Else

                If ADD Then

                    Dim newProjectCode As String
                    ' A group or job code on the row makes it a group; otherwise it is a project
                    ' item.
                    If newline.JobOrGroupCode <> "" Then
                        'Adding A group 
                        newProjectCode = newline.JobOrGroupCode
                        ' When the validator rejects the code its own message is used, except on
                        ' depth-0 rows, where the message is replaced with an "already exists"
                        ' hint.
                        If acc.curDB.jobCosting.projectGroup.validate(newProjectCode, SageAcobj) = False Then

                            If newline.GetDepthNo = 0 Then
                                SageAcobj = ProjectName & " '" & newline.PjRoot & "' already exists. To update extract, and edit..."
                            End If
                            Count_Error += 1
                            projectTree.updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, 0, PCProjectItemID, "_" & templateStructure.RowCurrent, templateStructure.RowCurrent, SageAcobj, False)

                        Else
                            ' The parent sits one level up. Example: a line of depth 3 searches
                            ' the level-2 column (tag 13) upward for the nearest filled cell, and
                            ' a line of depth 1 gets RootPCProjectItemID from level 0.
                            Dim ParentLevel As Long = newline.GetDepthNo - 1
                            Dim ParentPCProjectItemIDX As Long = GetCurrentLine_ParentPCProjectItemID(templateStructure.RowCurrent, ParentLevel)

                            ' A zero means no parent id was found above in that column. The queued
                            ' error names the level that was searched.
                            If ParentPCProjectItemIDX = 0 Then
                                'Add error to resulting line
                                Count_Error += 1
                                projectTree.updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, 0, PCProjectItemID, "_" & templateStructure.RowCurrent, templateStructure.RowCurrent, acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group) & " in wrong column?   Cannot find a parent above in L" & ParentLevel, False)
                            Else
                                'Adding a group 
                                If projectTree.treeAddProjectGroupLine(ParentPCProjectItemIDX, newline, SageAcobj) Then
                                    ImportRow_ExistingProject = True
                                Else
                                    Count_Error += 1
                                End If
                            End If
                        End If
                    Else
                        ' Adding projectItem * * * * * 


                        Dim PjProjItem As String = newline.PjProjItem
                        If acc.curDB.jobCosting.costItem.validate(PjProjItem, SageAcobj) = False Then

                            If newline.GetDepthNo = 0 Then
                                SageAcobj = ProjectName & " '" & newline.PjRoot & "' already exists. To update extract, and edit..."
                            End If
                            Count_Error += 1
                            projectTree.updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, 0, PCProjectItemID, "_" & templateStructure.RowCurrent, templateStructure.RowCurrent, SageAcobj, False)

                        Else
                            Dim ParentLevel As Long = newline.GetDepthNo - 1
                            Dim ParentPCProjectItemIDX As Long = GetCurrentLine_ParentPCProjectItemID(templateStructure.RowCurrent, ParentLevel)
                            'Get parent PCProjectItemID, if it doesn't exist look to
                            Dim PjProjItemExists As String = ""
                            ' Project items get a second chance: when no parent id is found in the
                            ' sheet, createTreeParentID is asked for a parent at that depth. The
                            ' error is raised only when both lookups come back empty.
                            If ParentPCProjectItemIDX = 0 Then PjProjItemExists = projectTree.createTreeParentID(newline.GetDepthNo - 1)
                            If ParentPCProjectItemIDX = 0 And PjProjItemExists = "" Then
                                'Add error to resulting line
                                Count_Error += 1
                                projectTree.updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, 0, PCProjectItemID, "_" & templateStructure.RowCurrent, templateStructure.RowCurrent, acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem) & " in wrong column?   Cannot find a parent above in L" & ParentLevel, False)
                            Else
                                'Adding a group 
                                If projectTree.treeAddProjectCostItemLine(ParentPCProjectItemIDX, PjProjItemExists, newline, SageAcobj) Then
                                    ImportRow_ExistingProject = True
                                Else
                                    Count_Error += 1
                                End If
                            End If
                        End If
                    End If 'End of ADDING 
                Else  'Editing * * * * * Editing * * * Editing * * * * * * * * * 

                    ' For an edit, the row's values are saved onto the existing line by its item
                    ' id. Any text left in SageAcobj counts as an error and returns False.
                    projectTree.tree_LineSave(PCProjectItemID, templateStructure.RowCurrent, SageAcobj, newline, False)
                    If SageAcobj <> "" Then
                        Count_Error += 1
                    Else
                        ImportRow_ExistingProject = True
                    End If
                    newline = Nothing
                End If
            End If 'Existing

        End If
    End Function
    ''' <summary>
    ''' Finds the parent item id for a line by looking upward in its parent's level column. Level 0
    ''' returns RootPCProjectItemID. Levels 1 to 10 use the column of tag 11 plus the level (PjL1 is
    ''' tag 12), scanning from the row above back to FirstRowOfProject and decoding the item id from
    ''' the PjID of the first row with a filled cell. Any other level, or no filled cell, gives 0.
    ''' Example: RowCurrent 40, level 2 and FirstRowOfProject 35 read tag 13's column at rows 39
    ''' down to 35.
    ''' </summary>
    Public Function GetCurrentLine_ParentPCProjectItemID(ByVal RowCurrent As Long, ByVal lookInLevel As Long) As Long

        GetCurrentLine_ParentPCProjectItemID = 0

        Dim cIDCol As Long = templateStructure.tagDefinitions.GetTagByID(8).ExcelColumnNo

        If lookInLevel = 0 Then
            'Parent is root
            GetCurrentLine_ParentPCProjectItemID = RootPCProjectItemID
        ElseIf lookInLevel > 0 And lookInLevel < 11 Then
            'Looking up PjL? cell in can be up to 10 previous lines
            Dim CellValue As String = ""
            'Search Level 1..10
            Dim ColID As Long = templateStructure.tagDefinitions.GetTagByID(11 + lookInLevel).ExcelColumnNo

            ' Scanning stops at the block's first row, so a parent is never taken from a previous
            ' project.
            For i As Long = RowCurrent - 1 To FirstRowOfProject Step -1
                CellValue = excelHelper.ActiveSheetGetCellTextByRef(i, ColID)
                If CellValue <> "" Then
                    Dim PjID As String = excelHelper.ActiveSheetGetCellTextByRef(i, cIDCol)
                    Dim PjType As String = ""
                    Dim PjParentPCProjectItemID As Long = 0
                    Dim PjPCProjectItemID As Long = 0
                    projectTree.sundryFuncs.getProjectIDfromString(PjID, PjType, PjParentPCProjectItemID, PjPCProjectItemID)

                    ' The first filled cell decides; its row's decoded item id is returned as it
                    ' is, without looking further up.
                    GetCurrentLine_ParentPCProjectItemID = PjPCProjectItemID
                    Exit For
                End If
            Next
        End If


    End Function

    ''' <summary>
    ''' Writes the outcome of every change queued in updateAndChanges back to that change's own
    ''' Excel row and updates the counters; Count_Add and Count_Update rise here, not while rows are
    ''' read. PostedOK says whether the project save succeeded. If it did, clean inserts and updates
    ''' get POSTED or UPDATED, their id and, if flagged, a fresh CRC. If it did not, they only get
    ''' their CRC cleared, so the next import reads them again. Any change carrying error text gets
    ''' "ERROR:" plus the text in the posted column, whatever PostedOK is.
    ''' </summary>
    Public Sub WritePostedAndIDtoSheet(ByVal FirstRowOfProject As Long, ByVal LastRow As Long, ByVal PostedOK As Boolean)
        'store results in array and write back see below
        'WRITEBACK
        'Note only writes back original cell values
        'Then if there have been error at end the cells imported will be wrong.  This needs to swop around by Pjlist where possible
        'AT END OF Complete import for infini lines read to start of first incompleted project write back posted column

        For Each kvp In projectTree.updateAndChanges.changesList
            Dim lineChanges As SageLine200updateAfterNew.lineChanges = kvp.Value
            Select Case lineChanges.changeType
                Case SageLine200updateAfterNew.changeType.delete
                    ' Deletes are written back regardless of PostedOK.
                    If lineChanges.DataErrorText = "" Then
                        'Deleting group is passed then all ok
                        excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, templateStructure.MainColumnPOSTEDNo, "DELETED")
                    Else
                        excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, templateStructure.MainColumnPOSTEDNo, "ERROR:" & lineChanges.DataErrorText)

                        Count_Error += 1
                    End If

                Case SageLine200updateAfterNew.changeType.insert
                    'Find the record based on the unique id message, the resulting error message and write it to the correct excellRow
                    If lineChanges.DataErrorText = "" Then

                        'Adding a project or group is passed then all ok
                        'This add writes back the key and crc to the excel sheet after failure to save
                        If PostedOK Then
                            excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, templateStructure.MainColumnPOSTEDNo, "POSTED")
                            excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, PjIDColumnNo, lineChanges.IDtoWriteBackToSheet)
                            ' The CRC is recomputed only for changes flagged recalcCRC.
                            If lineChanges.recalcCRC Then templateStructure.RowExtractCRCWrite(lineChanges.excelRow)
                            Count_Add += 1
                        Else
                            'Posting Failed so clear CRC
                            excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, templateStructure.MainColumnCRCNo, "")
                        End If
                    Else
                        excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, templateStructure.MainColumnPOSTEDNo, "ERROR:" & lineChanges.DataErrorText)
                        Count_Error += 1
                    End If
                Case SageLine200updateAfterNew.changeType.update
                    If lineChanges.DataErrorText = "" Then
                        If PostedOK Then
                            excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, templateStructure.MainColumnPOSTEDNo, "UPDATED")
                            excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, PjIDColumnNo, lineChanges.IDtoWriteBackToSheet)
                            If lineChanges.recalcCRC Then templateStructure.RowExtractCRCWrite(lineChanges.excelRow)
                            Count_Update += 1
                        Else
                            'Posting Failed so clear CRC
                            excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, templateStructure.MainColumnCRCNo, "")
                        End If
                    Else
                        ' Unlike an insert error, a failed update also clears the CRC, so the row
                        ' is read again next time.
                        excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, templateStructure.MainColumnPOSTEDNo, "ERROR:" & lineChanges.DataErrorText)
                        excelHelper.ActiveSheetSetCellTextRef(lineChanges.excelRow, templateStructure.MainColumnCRCNo, "")
                        Count_Error += 1
                    End If
            End Select
            lineChanges = Nothing
        Next

    End Sub

    ''' <summary>
    ''' Fills a tree line from the current row by walking every tag definition. Tags with a mapped
    ''' column that are not read-only are read with TagRowImportGet and sent by tag id to the
    ''' matching setter. Problems collect in DataErrorText and are queued as insert errors against
    ''' the row after each tag. The caller's DataErrorText is therefore blank on return, and the
    ''' function always returns True.
    ''' </summary>
    Public Function readLineFromExcel(ByVal line As SageLine200ProjectTreeLine, ByVal AddingNewRecord As Boolean, ByRef DataErrorText As String, ByVal LineNo As Long) As Boolean
        ' Row text used only in the position messages.
        Dim PlineNo As String = " in row " & templateStructure.RowCurrent
        ' One additional-fields holder is shared by all the PjAddL tags of this row.
        Dim Apsi As New SageLine200ProjectTreeAdditionalFields


        setLastPos(ProcName & " : Initialisation Do Tags ", "")
        readLineFromExcel = False

        Dim xx As KeyValuePair(Of Long, zTag)
        ' Set when the root or any level column has a value; a row with none gets an error queued
        ' after the loop.
        Dim SW_containsPjRoot As Boolean = False
        line.ExcelRow = templateStructure.RowCurrent
        For Each xx In templateStructure.tagDefinitions.tagList
            Dim tag As zTag = xx.Value


            ' On developer machines, breaks into the debugger for tags flagged STOPcode.
            If runningOnDevMachine Then If tag.STOPcode Then System.Diagnostics.Debugger.Break()

            If tag.ExcelColumnNo > 0 Then
                'if in current record

                If Not tag.ReadOnlyValue Then
                    'columnfound

                    setLastPos(ProcName & ":Get value record " & PlineNo, "")
                    Dim FieldValue = templateStructure.TagRowImportGet(xx.Value, AddingNewRecord, False, True, False, True)
                    setLastPos(ProcName & ":Get value record " & PlineNo & " " & tag.PostransName & " = " & tag.SQLName, "X")

                    If runningOnDevMachine Then If tag.STOPcode Then System.Diagnostics.Debugger.Break()


                    Select Case xx.Value.TagID
                        ' PjID (tag 8) is read but not applied here; the caller decodes it
                        ' separately.
                        Case 8

                        ' Tags 11 to 21 are the root and the level columns PjL1 to PjL10; only
                        ' non-empty values are set.
                        Case 11  'TagisPjRoot
                            If FieldValue <> "" Then
                                line.SetPjRoot(CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 12  'TagisPjL1 
                            If FieldValue <> "" Then
                                line.SetPjL(1, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 13  'TagisPjL2 
                            If FieldValue <> "" Then
                                line.SetPjL(2, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 14  'TagisPjL3 
                            If FieldValue <> "" Then
                                line.SetPjL(3, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 15  'TagisPjL4
                            If FieldValue <> "" Then
                                line.SetPjL(4, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 16  'TagisPjL5 
                            If FieldValue <> "" Then
                                line.SetPjL(5, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 17  'TagisPjL6 
                            If FieldValue <> "" Then
                                line.SetPjL(6, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 18  'TagisPjL7
                            If FieldValue <> "" Then
                                line.SetPjL(7, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 19  'TagisPjL8 
                            If FieldValue <> "" Then
                                line.SetPjL(8, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 20  'TagisPjL9 
                            If FieldValue <> "" Then
                                line.SetPjL(9, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        Case 21  'TagisPjL10 
                            If FieldValue <> "" Then
                                line.SetPjL(10, CType(FieldValue, String))
                                SW_containsPjRoot = True
                            End If
                        ' Passed to the line even when blank. Tags 54, 55, 57 and 58 also set the
                        ' project item, so whichever of these is reached last in tagList decides
                        ' the value.
                        Case 22  'TagisPjProjItem
                            line.SetPjProjItem(CType(FieldValue, String))
                        ' Title is required; a blank title queues an error for this row.
                        Case 24  'TagisPjTitle
                            If FieldValue = "" Then
                                addToError("Title cannot be blank", DataErrorText)
                            Else
                                line.SetPjTitle(CType(FieldValue, String))
                            End If
                        Case 25  'TagisPjDescription  
                            line.SetPjDescription(CType(FieldValue, String))
                        Case 38
                            line.SetPjUsePeriod(CType(FieldValue, Boolean))

                        Case 27  'TagisPjCostQty
                            ' Numeric fields test the raw string first, so a blank cell leaves the
                            ' line's value untouched instead of setting zero.
                            Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                            If testValue <> "" Then
                                line.SetPjCostQty(CType(FieldValue, Double))
                            End If
                        Case 28  'TagisPjCostVal  
                            Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                            If testValue <> "" Then
                                line.SetPjCostVal(CType(FieldValue, Double))
                            End If
                        ' Cost and revenue overrides are passed as read, without conversion.
                        Case 29
                            line.SetPjCostOvr(FieldValue)
                        Case 31  'TagisPjRevQty
                            Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                            If testValue <> "" Then
                                line.SetPjRevQty(CType(FieldValue, Double))
                            End If
                        Case 32  'TagisPjRevVal  
                            Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                            If testValue <> "" Then
                                line.SetPjRevVal(CType(FieldValue, Double))
                            End If
                        Case 33
                            line.SetPjRevOvr(FieldValue)

                            'BLOCK ID's here - these are used only with the PjList command to say the important line from the list of project codes 
                        Case 54  'TagisPjListID 
                            line.SetPjProjItem(CType(FieldValue, String))
                        Case 55  'TagisPjWIPSRJPjtId
                            line.SetPjProjItem(CType(FieldValue, String))
                        Case 57  'TagisPjCostCodeId
                            line.SetPjProjItem(CType(FieldValue, String))
                        Case 58  'TagisPjRevCodeId
                            line.SetPjProjItem(CType(FieldValue, String))


                        ' Lookup fields are validated against Sage 200 before being set. A failure
                        ' adds the field name and the validator's message to the row's errors, and
                        ' blank cells are skipped.
                        Case 35 'TagisPjStatus
                            If FieldValue <> "" Then
                                Dim DataError As String = ""
                                If acc.curDB.jobCosting.projectStatus.validate(CType(FieldValue, String), DataError) Then
                                    line.SetPjStatus(CType(FieldValue, String))
                                Else
                                    addToError("PjStatus:" & DataError, DataErrorText)
                                End If
                            End If
                        Case 36  'TagisPjPercent  
                            Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                            If testValue <> "" Then
                                line.SetPjPercent(CType(FieldValue, Double))
                            End If
                        Case 40  'TagisPjOwner 
                            If FieldValue <> "" Then
                                Dim DataError As String = ""
                                If acc.curDB.lookup.users.validate(CType(FieldValue, String), DataError) Then
                                    line.SetPjOwner(CType(FieldValue, String))
                                Else
                                    addToError("PjOwner:" & DataError, DataErrorText)
                                End If
                            End If
                        Case 42  'TagisPjUnitCost  
                            Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                            If testValue <> "" Then
                                line.SetPjUnitCost(CType(FieldValue, Double))
                            End If
                        Case 43  'TagisPjUOM
                            Dim DataError As String = ""
                            'Databasecode 0 and rev = codeA Code B store codeB
                            If FieldValue <> "" Then
                                ' UOM differs from the other lookups: a blank cell explicitly sets
                                ' an empty UOM.
                                If acc.curDB.jobCosting.projectUOM.validate(CType(FieldValue, String), DataError) Then
                                    line.SetPjUOM(CType(FieldValue, String))
                                Else
                                    addToError("PjUOM:" & DataError, DataErrorText)
                                End If
                            Else
                                line.SetPjUOM("")
                            End If

                        Case 44  'TagisPjUplift  
                            Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                            If testValue <> "" Then
                                line.SetPjUplift(CType(FieldValue, Double))
                            End If
                        Case 46  'TagisPjTimeSheet
                            'Databasecode 0 and rev = codeA Code B store codeB
                            If FieldValue <> "" Then
                                Dim DataError As String = ""
                                ' Time sheet, stock issues and other cost are all validated
                                ' against the time-and-materials pricing rules.
                                If acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.validate(CType(FieldValue, String), DataError) Then
                                    line.SetPjTimeSheet(CType(FieldValue, String))
                                Else
                                    addToError("PjTimeSheet:" & DataError, DataErrorText)
                                End If
                            End If

                        Case 47  'TagisPjStockIssues
                            If FieldValue <> "" Then
                                Dim DataError As String = ""
                                If acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.validate(CType(FieldValue, String), DataError) Then
                                    line.SetPjStockIssues(CType(FieldValue, String))
                                Else
                                    addToError("PjStockIssues:" & DataError, DataErrorText)
                                End If
                            End If

                        Case 48  'TagisPjOtherCost
                            If FieldValue <> "" Then
                                Dim DataError As String = ""
                                If acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.validate(CType(FieldValue, String), DataError) Then
                                    line.SetPjOtherCost(CType(FieldValue, String))
                                Else
                                    addToError("PjOtherCost:" & DataError, DataErrorText)
                                End If
                            End If

                            'NOMINALS
                        Case 50  'TagisExpNom
                            ' Expense, revenue and WIP nominals, with their cost centres and
                            ' departments, are passed on without validation here.
                            line.SetPjExpNom(CType(FieldValue, String))

                        Case 59  'TagisExpNomCC
                            line.SetPjExpNomCC(CType(FieldValue, String))

                        Case 60  'TagisExpNomDep
                            line.SetPjExpNomDep(CType(FieldValue, String))

                        Case 71  'TagisRevNom
                            line.SetPjRevNom(CType(FieldValue, String))

                        Case 72  'TagisRevNomCC
                            line.SetPjRevNomCC(CType(FieldValue, String))

                        Case 73  'TagisRevNomDep
                            line.SetPjRevNomDep(CType(FieldValue, String))

                        Case 74  'TagisWipNom
                            line.SetPjWIPNom(CType(FieldValue, String))

                        Case 75  'TagisWipNomCC
                            line.SetPjWIPNomCC(CType(FieldValue, String))

                        Case 76  'TagisWipNomDep
                            line.SetPjWIPNomDep(CType(FieldValue, String))

                        Case 61  'TagisPjCust
                            ' Customer and quote fields are taken only from the first row of a
                            ' block (LineNo 0); values on group or item rows are ignored.
                            If LineNo = 0 Then
                                If FieldValue <> "" Then
                                    Dim DataError As String = ""
                                    If acc.curDB.customer.validate(CType(FieldValue, String), DataError, SageLine200Customer.custFilters.none) Then
                                        line.SetPjCust(CType(FieldValue, String))
                                    Else
                                        addToError("PjCust:" & DataError, DataErrorText)
                                    End If
                                End If
                            End If

                        Case 62  'TagisPjQQty
                            If LineNo = 0 Then
                                Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                                If testValue <> "" Then
                                    line.SetPjQQty(CType(FieldValue, Double))
                                    ' With the revenue switch on, the quantity also goes to
                                    ' updateAndChanges, which the switch uses to set the items'
                                    ' revenue budgets.
                                    If SW_setRevToCustomerBudget Then projectTree.updateAndChanges.SetPjQQty(CType(FieldValue, Double))
                                End If
                            End If

                        Case 63  'TagisPjQUnit
                            If LineNo = 0 Then
                                Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                                If testValue <> "" Then
                                    line.SetPjQUnit(CType(FieldValue, Double))
                                    If SW_setRevToCustomerBudget Then projectTree.updateAndChanges.SetPjQUnit(CType(FieldValue, Double))
                                End If
                            End If

                        Case 64  'TagisPjQUOM  
                            If LineNo = 0 And FieldValue <> "" Then
                                line.SetPjQUOM(CType(FieldValue, String))
                            End If
                        ' PjQPrice checks for a blank cell before the first-row test, which has
                        ' the same effect as the order used above.
                        Case 65  'TagisPjQPrice  
                            Dim testValue As String = templateStructure.TagRowImportGetString(xx.Value, True, False)
                            If testValue <> "" Then
                                If LineNo = 0 Then
                                    line.SetPjQPrice(CType(FieldValue, Double))
                                End If
                            End If
                        Case 66  'TagisPjQSalesOrdNo
                            If LineNo = 0 Then
                                line.SetPjQSalesOrdNo(CType(FieldValue, String))
                            End If

                        Case 67  'TagisPjDefTemplate
                            If LineNo = 0 Then
                                line.SetPjDefTemplate(CType(FieldValue, String))
                            End If

                        ' Tags 101 to 150 are additional-field labels and 151 to 200 their values,
                        ' matched by tag id inside the line; only the labels receive Apsi.
                        Case 101 To 150  'TagisPjAddL 
                            line.SetPjAddL(xx.Value.TagID, CType(FieldValue, String), Apsi)

                        Case 151 To 200  'TagisPjAddV 
                            line.SetPjAddV(xx.Value.TagID, CType(FieldValue, String))


                        ' Mapped tags not listed here are read but not used.
                        Case Else

                            'Tags not set here..
                    End Select
                End If
            End If

            ' Checked after every tag, so each problem becomes its own queued entry. The key uses
            ' ErrorCountInTree, incremented just before, and the text is cleared so the next tag
            ' starts empty.
            If DataErrorText <> "" Then
                'Error
                projectTree.ErrorCountInTree += 1
                projectTree.updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, 0, 0, "BOLLOCKS" & projectTree.ErrorCountInTree, line.ExcelRow, DataErrorText, True)
                DataErrorText = ""
            End If
            tag = Nothing
        Next

        ' A row with neither PjRoot nor a level value is still returned, but with an error queued
        ' against it.
        If Not SW_containsPjRoot Then
            projectTree.updateAndChanges.addChange(SageLine200updateAfterNew.changeType.insert, 0, 0, "BOLLOCKS" & projectTree.ErrorCountInTree, line.ExcelRow, "PjRoot or PjL1-10 must be set", True)

        End If


        'Check for incomplete Project code 

        DataErrorText = ""


        readLineFromExcel = True
        ' Stores the row's index within the block on the line.
        line.LineNo = LineNo
        Apsi = Nothing

    End Function
    ''' <summary>
    ''' Links the workbook to the saved project as an attachment named "PostTrans Template", but
    ''' only when SW_attachSheetAfterImport is on, so callers may call it without checking.
    ''' Exceptions from reading the path or attaching are turned into a message. Any message, from
    ''' the call or from an exception, is shown in a critical box without stopping the import.
    ''' </summary>
    Public Sub attachTemplateIfNeedBe(ByVal projectCode As String)
        If SW_attachSheetAfterImport Then
            Dim xl As String = ""
            Dim msg As String = ""
            Try
                ' The workbook's full path is what gets attached.
                xl = excelHelper.WorkbookGetFullPath
                acc.curDB.jobCosting.project.attachmentAddToProject(xl, "PostTrans Template", projectCode, msg, True)
            Catch ex As Exception
                msg = "Failed to link PostTrans template to Project: " & ex.Message & vbCrLf & vbCrLf & "Project:" & projectCode & " to '" & xl & "'"
            End Try
            If msg <> "" Then MsgBox(msg, MsgBoxStyle.Critical, ApplicationName)
        End If
    End Sub
End Class
