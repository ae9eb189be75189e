Imports Sage.Accounting.ProjectCosting
Imports Sage.Common.Data
Imports Sage.ObjectStore
Imports Sage.Accounting.Financials

Partial Public Class SageLine200ProjectTree
    ''' <summary>
    ''' One confirmation row. A DepthNo of -1 marks a deleted node.
    ''' </summary>
    Public Class summaryLinesObj
        ''' <summary>
        ''' Tree depth of the node, which displayConformation turns into that many "&amp;nbsp; "
        ''' indent steps, with one extra step for cost items; 0 is the top level, where a non-item
        ''' row is the project itself.
        ''' </summary>
        Public DepthNo As Long = 0
        Public Title As String = ""
        ''' <summary>
        ''' When not empty, displayConformation adds this text under the row's title as a small bold
        ''' note, except on DELETE rows, which never show it.
        ''' </summary>
        Public DataErrorText As String = ""
        Public BudgetCostQty As Double = 0
        Public BudgetCostVal As Double = 0
        Public BudgetRevQty As Double = 0
        Public BudgetRevVal As Double = 0
        ''' <summary>
        ''' True renders the row as a cost item, which is labelled by ProjectItemCode rather than by
        ''' Title alone.
        ''' </summary>
        Public ProjectItem As Boolean = False
        Public ProjectItemCode As String = ""

    End Class
    ''' <summary>
    ''' Keyed by node unique identity, so each node has one row.
    ''' </summary>
    Public summaryLines As New Dictionary(Of String, summaryLinesObj)

    ''' <summary>
    ''' Adds or replaces the row for a node, with the latest call overwriting every field. Does
    ''' nothing when confirmation is off.
    ''' </summary>
    Public Sub AddToDisplaySummary(ByVal UniqueIdentity As String,
                                   ByVal ProjectItem As Boolean,
                                   ByVal DepthNo As Long,
                                   ByVal Title As String,
                                   ByVal BudgetCostQty As Double,
                                   ByVal BudgetCostVal As Double,
                                   ByVal BudgetRevQty As Double,
                                   ByVal BudgetRevVal As Double,
                                   ByVal DataErrorText As String,
                                   ByVal ProjectItemCode As String)
        ' With confirmation off, nothing is stored, so displayConformation, which also returns at
        ' once in that case, never reads an empty or stale dictionary.
        If showConformation Then

            Dim w As summaryLinesObj
            ' An existing row object is reused, so a second call for the same node leaves one row
            ' carrying only the values of the latest call.
            If summaryLines.ContainsKey(UniqueIdentity) Then
                w = summaryLines.Item(UniqueIdentity)
            Else
                w = New summaryLinesObj
            End If

            With w

                .BudgetCostQty = BudgetCostQty
                .BudgetCostVal = BudgetCostVal
                .BudgetRevQty = BudgetRevQty
                .BudgetRevVal = BudgetRevVal
                .Title = Title
                .DataErrorText = DataErrorText
                .DepthNo = DepthNo
                .ProjectItem = ProjectItem
                .ProjectItemCode = ProjectItemCode

            End With
            ' The indexer adds the row for a new key and, for an existing key, stores the same
            ' object back, so this single line covers both branches above.
            summaryLines(UniqueIdentity) = w

        End If
    End Sub
    ''' <summary>
    ''' Builds the HTML confirmation from the collected rows, customer changes and line errors, then
    ''' shows it. Returns the window's result, and callers save only on "OK". With confirmation off
    ''' it returns "OK" at once.
    ''' </summary>
    Public Function displayConformation(ByVal NewJob As Boolean) As String

        ' Stays empty unless the summary window runs, because the window's result replaces it
        ' below.
        displayConformation = ""
        If showConformation Then

            Dim projectTerm1 As String
            Dim groupTerm As String
            Dim projectItemTerm As String

            ' The three term names are read from the job costing settings, so the headings and
            ' labels use the company's own words for project, group and item.
            projectTerm1 = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project)
            groupTerm = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Group)
            projectItemTerm = Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem)

            Dim summaryText As String = ""
            Dim errorText As String = ""

            ' The summary table is built with the stock quantity and price masks from system
            ' settings, alongside the project term.
            Dim importSummary As New ImportJobSummary(projectTerm1, Globals.acc.curDB.sysSettings.DP_StockQtyMask, Globals.acc.curDB.sysSettings.DP_PriceMask)
            ' Row number passed to AddItem, counting every row including deletes.
            Dim rowNumber As Long = 0
            ' Each stored row produces exactly one AddItem call, with rowNumber as its position.
            For Each params In summaryLines
                Dim wLines As summaryLinesObj = params.Value

                Dim lineErrorText As String = ""
                ' Deleted nodes get a DELETE prefix with no indent and no line error, whatever
                ' their other fields hold.
                If wLines.DepthNo = -1 Then

                    importSummary.AddItem(rowNumber, "<strong>DELETE:</strong>" & wLines.Title, wLines.BudgetCostQty, wLines.BudgetCostVal, wLines.BudgetRevQty, wLines.BudgetRevVal)

                Else
                    ' The error is built once here and appended after the title in each of the
                    ' non-deleted branches below.
                    If wLines.DataErrorText <> "" Then lineErrorText = "<br><small><strong>" & wLines.DataErrorText & "</strong></small>"

                    Dim title As String = ""
                    ' Cost items are indented one step more than groups at the same depth. At
                    ' depth 2 a group gets two "&nbsp; " and an item three. An item shows "code,
                    ' title" when the two differ, and just the code when they are equal.
                    If wLines.DepthNo = 0 Then
                        ' A cost item at depth 0 gets one indent step, one more than the project
                        ' row beside it.
                        If wLines.ProjectItem Then
                            title = wLines.ProjectItemCode
                            If wLines.ProjectItemCode <> wLines.Title Then title = wLines.ProjectItemCode & ", " & wLines.Title

                            ' For example, code "C1" with title "Labour" gives "&nbsp; <b>C1,
                            ' Labour</b>", and code "C1" with title "C1" gives "&nbsp; <b>C1</b>".
                            importSummary.AddItem(rowNumber, Globals.Tools.Text.RepeatString("&nbsp; ", wLines.DepthNo + 1) & "<b>" & title & "</b>" & lineErrorText, wLines.BudgetCostQty, wLines.BudgetCostVal, wLines.BudgetRevQty, wLines.BudgetRevVal)
                        Else
                            ' Non-item rows at depth 0 are the project root, shown quoted in bold.
                            importSummary.AddItem(rowNumber, Globals.Tools.Text.RepeatString("&nbsp; ", wLines.DepthNo) & "<strong>'" & wLines.Title & "'</strong>" & lineErrorText, wLines.BudgetCostQty, wLines.BudgetCostVal, wLines.BudgetRevQty, wLines.BudgetRevVal)
                        End If
                    Else
                        ' The item rule is the same as at depth 0: the indent is DepthNo + 1
                        ' steps, and the label is the code, plus the title when the two differ.
                        If wLines.ProjectItem Then
                            title = wLines.ProjectItemCode
                            If wLines.ProjectItemCode <> wLines.Title Then title = wLines.ProjectItemCode & ", " & wLines.Title



                            importSummary.AddItem(rowNumber, Globals.Tools.Text.RepeatString("&nbsp; ", wLines.DepthNo + 1) & "<b>" & title & "</b>" & lineErrorText, wLines.BudgetCostQty, wLines.BudgetCostVal, wLines.BudgetRevQty, wLines.BudgetRevVal)
                        Else
                            ' A group at depth 2 titled "Phase A" becomes "&nbsp; &nbsp; Phase A",
                            ' in plain text, unlike the bold root and item rows.
                            importSummary.AddItem(rowNumber, Globals.Tools.Text.RepeatString("&nbsp; ", wLines.DepthNo) & wLines.Title & lineErrorText, wLines.BudgetCostQty, wLines.BudgetCostVal, wLines.BudgetRevQty, wLines.BudgetRevVal)

                        End If
                    End If

                End If
                wLines = Nothing
                ' The counter advances for every row, deleted ones included, so row numbers follow
                ' dictionary order without gaps.
                rowNumber += 1
            Next

            Dim tdisplayConformation As HTMLSummary
            tdisplayConformation = New HTMLSummary
            With tdisplayConformation
                ' Records a stage marker in a shared global before the HTML is built.
                Globals.LastErrorPosition2 = ("SaveTransaction stage 60")
                .StartSummary()

                ' With generated codes, the heading for a new project leaves the code out.
                If Globals.acc.curDB.jobCosting.defaults.AutoGenerateProjCodes = True Then
                    If NewJob Then
                        ' The heading shows no project code here, since no code exists yet for a
                        ' new project when codes are generated.
                        .AppendLine("<strong>New " & projectTerm1 & "</strong>" & " posting into:<b>" & Globals.acc.CurrentOLECode & " - " & Globals.acc.curDB.CompanyList_Name & "</b>")
                    Else
                        ' Edits always show currentProjectCode, so this line and the one in the
                        ' other branch produce the same heading.
                        .AppendLine("<strong>Edit Lines " & projectTerm1 & " '" & currentProjectCode & "'</strong>" & " posting into:<b>" & Globals.acc.CurrentOLECode & " - " & Globals.acc.curDB.CompanyList_Name & "</b>")

                    End If
                Else
                    If NewJob Then
                        ' Without generated codes, the heading shows the code that the new project
                        ' will be created with.
                        .AppendLine("<strong>New " & projectTerm1 & " '" & createNewProjectCode & "'</strong>" & " posting into:<b>" & Globals.acc.CurrentOLECode & " - " & Globals.acc.curDB.CompanyList_Name & "</b>")
                    Else
                        .AppendLine("<strong>Edit Lines " & projectTerm1 & " '" & currentProjectCode & "'</strong>" & " posting into:<b>" & Globals.acc.CurrentOLECode & " - " & Globals.acc.curDB.CompanyList_Name & "</b>")
                    End If
                End If

                ' One block of lines is added for each customer entry in custList; with an empty
                ' list, no customer lines appear at all.
                If updateAndChanges.custList.Count > 0 Then
                    For Each lineDetails In updateAndChanges.custList
                        Dim tCust As SageLine200updateAfterNew.lineCust = lineDetails.Value
                        tdisplayConformation.AppendLineWithTitle("Customer:", tCust.PjCust & ", " & Globals.acc.curDB.customer.GetName(tCust.PjCust))
                        ' The line shows when either the quantity or the unit was set, and the
                        ' total is always multiplied from both fields.
                        If tCust.PjQQtySet Or tCust.PjQUnitSet Then
                            ' Shows the billed total, for example 2 * 150 = 300.
                            tdisplayConformation.AppendLineWithTitle("Qty and Cost:", tCust.PjQQty & " * " & tCust.PjQUnit & " = " & (tCust.PjQQty * tCust.PjQUnit))
                        End If
                        ' Quoted price and sales order each show only when their own Set flag is
                        ' true.
                        If tCust.PjQPriceSet Then tdisplayConformation.AppendLineWithTitle("Quoted Price:", tCust.PjQPrice)
                        If tCust.PjQSalesOrdNoSet Then tdisplayConformation.AppendLineWithTitle("Sales Order:", tCust.PjQSalesOrdNo)

                        ' Here this switch only adds a note to the confirmation.
                        If SW_setRevToCustomerBudget Then
                            tdisplayConformation.AppendLine("<b>Set Revenue " & Globals.acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.ProjectItem) & " to same value</b>" & " <Small>as set in [Setup]</small>")
                        End If
                        tCust = Nothing
                    Next
                End If

                ' Line errors are listed only when at least one line failed while building a new
                ' tree.
                If ErrorCountInTree > 0 Then
                    ' Every entry in changesList is checked, but only entries with error text
                    ' produce a line, and each line is labelled with its excelRow.
                    For Each lineDetails In updateAndChanges.changesList
                        Dim tChan As SageLine200updateAfterNew.lineChanges = lineDetails.Value
                        If tChan.DataErrorText <> "" Then
                            tdisplayConformation.AppendLine("<strong>Error Line " & tChan.excelRow & " " & tChan.DataErrorText & "</strong>")
                        End If
                        tChan = Nothing
                    Next
                End If


                If errorText <> "" Then .AppendLine("<strong>" & errorText & "</strong>")
                .AppendLine("")

                ' Writes the collected rows into the HTML body, using the item term and these four
                ' column headings for the budget figures.
                importSummary.GetSummaryTxt(tdisplayConformation,
                                            projectItemTerm,
                                                                  "Cost Qty",
                                                                  "Cost Value",
                                                                  "Rev Qty",
                                                                  "Rev Value")
                .AppendLine("</br>")
                ' The registration footer text is added only when it is not empty.
                Dim regBottomTerm As String = Globals.registration.profeaturesList.GetBottomRegText()
                If regBottomTerm <> "" Then .AppendLine(regBottomTerm)
                .AppendLine("<small><br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>")
                ' The body is closed here, before GetText reads it for the window below.
                .EndSummary()


            End With

            ' Set after the HTML body is finished, so it reaches the window only through
            ' ErrorText.
            If updateAndChanges.projectHasError Then errorText = "Errors shown in RED"

            ' The options object carries only the error text, which is shown by the window apart
            ' from the HTML body.
            Dim SummaryDisplayOptions1 As zWindowManager.SummaryDisplayOptionsClass
            SummaryDisplayOptions1 = New zWindowManager.SummaryDisplayOptionsClass
            SummaryDisplayOptions1.ErrorText = errorText
            ' The window's result becomes the function's result, so the caller's decision to save
            ' rests on what the user chose here; developer notes are appended to the HTML when
            ' GetDevNotesIfNeedBe returns any.
            displayConformation = Globals.windowManager.frmSummaryDisplay("Proj",
                                                                  False,
                                                                  "Post to " & projectTerm1,
                                                                  tdisplayConformation.GetText & Globals.templateStructure.tagDefinitions.GetDevNotesIfNeedBe(),
                                                                  SummaryDisplayOptions1)

        Else
            ' Lets callers go straight on to save when no confirmation is wanted, since they treat
            ' "OK" as approval.
            Return "OK"
        End If

    End Function

End Class
