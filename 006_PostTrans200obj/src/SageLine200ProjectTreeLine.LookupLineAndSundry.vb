''' <summary>
''' Fills a spreadsheet row's tagged columns from a project-costing record looked up by code, and
''' resolves typed lookup text for additional analysis fields. A code with a leading "." selects a
''' cost group; any other code selects a cost item. The chosen record's fields go to columns by tag
''' ID through writeAssociatedColumn. Nominal codes are split into nominal, cost centre and
''' department columns by WriteNominalCCDep. Analysis field values are gathered into a
''' SageLine200ProjectTreeLine and then written to tags 101 to 200. A second class builds and parses
''' line identifiers made of a type letter, a parent ID, "_" and a line ID.
''' </summary>
Public Class SageLine200ProjectTreeLookupLine
    Inherits zLookupCommonCode
    ''' <summary>
    ''' SomethingMapped is passed ByRef to every writeAssociatedColumn call, so the caller sees its
    ''' final state after all columns are written. Tag columns for the ItemClass loop are written
    ''' only when a group or item was actually found.
    ''' </summary>
    Public Sub AddLineFromL1_10selection(ByRef dataToDisplay As String, typedSoFar As String, ByRef SomethingMapped As Boolean, row As Long, thisTag As zTag)

        Dim isGroupCode As Boolean = False
        Dim MappingSuccess As Boolean = False
        Dim ptLine As New SageLine200ProjectTreeLine
        Dim ptLineAddFields As New SageLine200ProjectTreeAdditionalFields
        Dim ptLineFilters As New SageLine200ProjectExtractFilter
        ' The row is unbolded first, so a row that showed a group and now shows an item does not
        ' stay bold; it is bolded again only when a group is found.
        If ptLineFilters.boldGroups Then
            Globals.excelHelper.ActiveSheetRowBold(row, False, 0)
        End If

        ' A leading dot marks a cost group, so ".LAB" is looked up as group code "LAB".
        If Left(dataToDisplay, 1) = "." Then
            Dim groupCode As String = Right(dataToDisplay, Len(dataToDisplay) - 1)
            Dim PJGroup As Sage.Accounting.ProjectCosting.PCCostGroup = Globals.acc.curDB.jobCosting.projectGroup.getObjByCode(groupCode)

            If Not IsNothing(PJGroup) Then
                With PJGroup
                    writeAssociatedColumn(SomethingMapped, row, 24, .Title, False)
                    writeAssociatedColumn(SomethingMapped, row, 25, .Description, False)
                    ' When the group hides cost or revenue budgets, those columns are not written
                    ' at all, so any earlier values in them remain.
                    If .ShowCostBudgets Then
                        writeAssociatedColumn(SomethingMapped, row, 27, .BudgetCostQuantity, False)
                        writeAssociatedColumn(SomethingMapped, row, 28, .BudgetCostValue, False)
                    End If

                    If .ShowRevenueBudgets Then
                        writeAssociatedColumn(SomethingMapped, row, 31, .BudgetRevenueQuantity, False)
                        writeAssociatedColumn(SomethingMapped, row, 32, .BudgetRevenueValue, False)
                    End If

                    If ptLineFilters.boldGroups Then
                        Globals.excelHelper.ActiveSheetRowBold(row, True, 0)
                    End If

                    ' Columns 68 and 69 hold "YES" or an empty string for the two budget flags.
                    ' Column 70 is empty for a group and "YES" for an item, which tells the two
                    ' row kinds apart.
                    If .ShowCostBudgets = True Then
                        writeAssociatedColumn(SomethingMapped, row, 68, "YES", False)
                    Else
                        writeAssociatedColumn(SomethingMapped, row, 68, "", False)
                    End If
                    If .ShowRevenueBudgets = True Then
                        writeAssociatedColumn(SomethingMapped, row, 69, "YES", False)
                    Else
                        writeAssociatedColumn(SomethingMapped, row, 69, "", False)
                    End If

                    writeAssociatedColumn(SomethingMapped, row, 70, "", False)

                    ' Fills ptLine with the group's analysis field names and values; these are
                    ' read back by index in the ItemClass loop below.
                    ptLineAddFields.getValuesFromLine(.AnalysisFieldSelections, ptLine)
                    MappingSuccess = True
                End With
            End If
            PJGroup = Nothing
        Else
            isGroupCode = True


            ' Any text without a leading dot is treated as a cost item code.
            Dim addFromTypedSoFar As String = dataToDisplay
            Dim pjCostItem As Sage.Accounting.ProjectCosting.PCCostItem = Globals.acc.curDB.jobCosting.costItem.getObjByCode(addFromTypedSoFar)
            If Not IsNothing(pjCostItem) Then
                With pjCostItem
                    writeAssociatedColumn(SomethingMapped, row, 24, .Title, False)
                    writeAssociatedColumn(SomethingMapped, row, 25, .Description, False)
                    writeAssociatedColumn(SomethingMapped, row, 27, .BudgetCostQuantity, False)
                    writeAssociatedColumn(SomethingMapped, row, 28, .BudgetCostValue, False)
                    writeAssociatedColumn(SomethingMapped, row, 31, .BudgetRevenueQuantity, False)
                    writeAssociatedColumn(SomethingMapped, row, 32, .BudgetRevenueValue, False)

                    ' Each pricing rule ID is turned into its name through GetNameByID, so tags 46
                    ' to 48 show names rather than IDs.
                    writeAssociatedColumn(SomethingMapped, row, 46, Globals.acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetNameByID(.TimesheetPricingRuleID), False)
                    writeAssociatedColumn(SomethingMapped, row, 47, Globals.acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetNameByID(.StockIssuesPricingRuleID), False)
                    writeAssociatedColumn(SomethingMapped, row, 48, Globals.acc.curDB.jobCosting.projectTimeAndMaterialsPricingRule.GetNameByID(.OtherCostsPricingRuleID), False)

                    writeAssociatedColumn(SomethingMapped, row, 32, .BudgetRevenueValue, False)

                    If .ShowCostBudgets = True Then
                        writeAssociatedColumn(SomethingMapped, row, 68, "YES", False)
                    Else
                        writeAssociatedColumn(SomethingMapped, row, 68, "", False)
                    End If
                    If .ShowRevenueBudgets = True Then
                        writeAssociatedColumn(SomethingMapped, row, 69, "YES", False)
                    Else
                        writeAssociatedColumn(SomethingMapped, row, 69, "", False)
                    End If
                    writeAssociatedColumn(SomethingMapped, row, 70, "YES", False)

                    ' Unit cost, unit-of-measure name and uplift percentage are written only when
                    ' the item shows cost units.
                    If .ShowCostUnits Then
                        writeAssociatedColumn(SomethingMapped, row, 42, .UnitCost, False)
                        writeAssociatedColumn(SomethingMapped, row, 43, .CostPCUnitOfMeasureBO.Name, False)
                        writeAssociatedColumn(SomethingMapped, row, 44, .UpliftRatePercentage, False)
                    End If

                    ' Each default nominal code fills three tags: nominal, cost centre and
                    ' department. These are 50/59/60 for expense, 71/72/73 for revenue and
                    ' 74/75/76 for WIP.
                    If .ShowDefaultCostNominalCode Then
                        WriteNominalCCDep(.DefaultExpenseNominalCode.FormatString, 50, 59, 60, row)
                    End If
                    If .ShowDefaultRevenueNominalCode Then
                        WriteNominalCCDep(.DefaultRevenueNominalCode.FormatString, 71, 72, 73, row)
                    End If
                    If .ShowDefaultWIPNominalCode Then
                        WriteNominalCCDep(.DefaultWIPNominalCode.FormatString, 74, 75, 76, row)
                    End If
                    ptLineAddFields.getValuesFromLine(.AnalysisFieldSelections, ptLine)
                    MappingSuccess = True
                End With
            End If
            pjCostItem = Nothing

        End If

        ' ItemClass
        If MappingSuccess Then
            Dim lineItemClass As String = ""
            For Each kvp As KeyValuePair(Of Long, zTag) In Globals.templateStructure.tagDefinitions.tagList
                Dim t As Long = kvp.Value.TagID
                Select Case t
                    Case 101 To 150
                        lineItemClass = ptLine.PjAddL(t - 101)
                        If lineItemClass = "" Then
                            'Finished list of itemclass
                            Exit For
                        End If
                        writeAssociatedColumn(SomethingMapped, row, t, lineItemClass, False)
                    Case 151 To 200
                        lineItemClass = ptLine.PjAddV(t - 151)
                        writeAssociatedColumn(SomethingMapped, row, t, lineItemClass, False)
                End Select
            Next
        End If
        ptLineFilters = Nothing
        ptLine = Nothing
    End Sub


    ''' <summary>
    ''' Splits the nominal into separate columns only when both the cost centre and the department
    ''' tags are placed on the sheet (ExcelColumnNo &gt; 0). Otherwise the whole string goes to the
    ''' nominal tag alone.
    ''' </summary>
    Public Sub WriteNominalCCDep(Nominal As String, NomTagID As Long, CCTagID As Long, DepTagID As Long, row As Long)
        Dim DeptCCNom As String = ""
        Dim NomCode As String = ""
        Dim CCcode As String = ""
        Dim DEPcode As String = ""
        Dim colMapped As Boolean


        Dim tagCC As zTag = Globals.templateStructure.tagDefinitions.GetTagByID(CCTagID)
        Dim tagDep As zTag = Globals.templateStructure.tagDefinitions.GetTagByID(DepTagID)
        Dim tagNom As zTag = Globals.templateStructure.tagDefinitions.GetTagByID(NomTagID)
        If tagCC.ExcelColumnNo > 0 And tagDep.ExcelColumnNo > 0 Then
            ' A trailing "/" is added before the same string goes to ExtractCode three times. The
            ' calls take the nominal, cost centre and department in that order.
            DeptCCNom = Nominal + "/"
            NomCode = Globals.Tools.Text.ExtractCode(DeptCCNom, True, "/")
            CCcode = Globals.Tools.Text.ExtractCode(DeptCCNom, True, "/")
            DEPcode = Globals.Tools.Text.ExtractCode(DeptCCNom, True, "/")
            ' With no cost centre or department, the account name is looked up from the bare
            ' nominal code. Otherwise it is looked up from the full formatted string. Either way
            ' the nominal column receives "code, name".
            If CCcode = "" And DEPcode = "" Then
                NomCode = NomCode + ", " + Globals.acc.curDB.gl.GetName(NomCode, "", "")
            Else
                NomCode = NomCode + ", " + Globals.acc.curDB.gl.GetName(Nominal, "", "")
            End If

            writeAssociatedColumn(colMapped, row, NomTagID, NomCode, False)

            writeAssociatedColumn(colMapped, row, CCTagID, CCcode, False)
            writeAssociatedColumn(colMapped, row, DepTagID, DEPcode, False)
        Else
            ' Empty segments appear as "//" in the formatted string and are removed, so a nominal
            ' with no cost centre or department is written without trailing separators.
            DeptCCNom = Nominal.Replace("//", "")
            writeAssociatedColumn(colMapped, row, NomTagID, DeptCCNom, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns the result of the additional-field search for the record that owns the row. If no
    ''' record is found, or the field is not an additional field, the VB default return value
    ''' (Nothing) is returned.
    ''' </summary>
    Public Function SearchForTyedSoFar(lookup As SageLine200Lookup, LookupInFilterRow As Boolean, TypedSoFar As String, tag As zTag, row As Long, col As Long) As String
        ' The line code is the first non-empty value among tags 11 to 20. The tag 11 value is also
        ' kept separately in orgLineNC, because a project or template code can only come from tag
        ' 11.
        Dim lineNC As String = lookup.GetValueStrFromOtherCol(row, 11, False)
        Dim orgLineNC As String = ""
        If lineNC <> "" Then orgLineNC = lineNC
        If lineNC = "" Then lineNC = lookup.GetValueStrFromOtherCol(row, 12, False)
        If lineNC = "" Then lineNC = lookup.GetValueStrFromOtherCol(row, 13, False)
        If lineNC = "" Then lineNC = lookup.GetValueStrFromOtherCol(row, 14, False)
        If lineNC = "" Then lineNC = lookup.GetValueStrFromOtherCol(row, 15, False)
        If lineNC = "" Then lineNC = lookup.GetValueStrFromOtherCol(row, 16, False)
        If lineNC = "" Then lineNC = lookup.GetValueStrFromOtherCol(row, 17, False)
        If lineNC = "" Then lineNC = lookup.GetValueStrFromOtherCol(row, 18, False)
        If lineNC = "" Then lineNC = lookup.GetValueStrFromOtherCol(row, 19, False)
        If lineNC = "" Then lineNC = lookup.GetValueStrFromOtherCol(row, 20, False)

        If lineNC <> "" Then
            Dim isGroupCode As Boolean = False
            Dim MappingSuccess As Boolean = False
            Dim pLine As New SageLine200ProjectTreeLine
            Dim pLineAdd As New SageLine200ProjectTreeAdditionalFields
            ' Reads the tag 50 positions to the left. For tag 151 this reads tag 101, which holds
            ' the field name belonging to that value column.
            Dim fieldValue As String = lookup.GetValueStrFromOtherCol(row, tag.TagID - 50, False)
            ' A "^" in the field name marks an additional analysis field; any other field gets no
            ' search.
            If InStr(fieldValue, "^") > 0 Then
                'additional fields
                pLineAdd.cleanFieldName(fieldValue)


                ' StartsWith is case-sensitive, so only an upper-case "NEW_" prefix selects a
                ' template, while "x" and "X" both select the parent-line path.
                If orgLineNC.StartsWith("NEW_") Or UCase(orgLineNC) = "X" Then
                    'for NEW_ projects get the details from tthe master project on Tag 8
                    If UCase(orgLineNC) = "X" Then
                        ' For "X" rows the analysis fields come from the project named on the
                        ' parent line in tag 8. The second number decoded from that identifier is
                        ' used as the project ID.
                        Dim ParentLineValue As String = lookup.GetValueStrFromOtherCol(row, 8, False)
                        Dim ProjectLineType As String = ""
                        Dim ProjectID As Long = 0, LinePjID2 As Long = 0
                        Dim tmp As New SageLine200ProjectTree

                        tmp.sundryFuncs.getProjectIDfromString(ParentLineValue, ProjectLineType, ProjectID, LinePjID2)
                        tmp = Nothing
                        Dim pj As Sage.Accounting.ProjectCosting.PCProject = Globals.acc.curDB.jobCosting.project.getObjByProjectID(LinePjID2)
                        If Not IsNothing(pj) Then
                            With pj
                                SearchForTyedSoFar = pLineAdd.SearchForTyedSoFar(pj.AnalysisFieldSelections, fieldValue, TypedSoFar)
                            End With
                        End If
                        pj = Nothing

                    Else
                        ' Drops the four-character "NEW_" prefix, so "NEW_STD" looks up template
                        ' "STD".
                        Dim templateCode As String = Right(orgLineNC, Len(orgLineNC) - 4)
                        Dim pjTemplate As Sage.Accounting.ProjectCosting.PCProjectTemplate = Globals.acc.curDB.jobCosting.projectTemplate.getObjByCode(templateCode)
                        If Not IsNothing(pjTemplate) Then
                            With pjTemplate
                                SearchForTyedSoFar = pLineAdd.SearchForTyedSoFar(pjTemplate.AnalysisFieldSelections, fieldValue, TypedSoFar)
                            End With
                        End If
                        pjTemplate = Nothing
                    End If
                Else
                    ' A dotted code is first tried as a group; if no group matches, the same code
                    ' without the dot is tried as a project code.
                    If Left(lineNC, 1) = "." Then
                        lineNC = Right(lineNC, Len(lineNC) - 1)
                        Dim PJGroup As Sage.Accounting.ProjectCosting.PCCostGroup = Globals.acc.curDB.jobCosting.projectGroup.getObjByCode(lineNC)
                        If Not IsNothing(PJGroup) Then
                            With PJGroup
                                SearchForTyedSoFar = pLineAdd.SearchForTyedSoFar(PJGroup.AnalysisFieldSelections, fieldValue, TypedSoFar)
                            End With
                        Else
                            Dim Project As Sage.Accounting.ProjectCosting.PCProject = Globals.acc.curDB.jobCosting.project.getObjByProjectCode(lineNC)
                            If Not IsNothing(Project) Then
                                With Project
                                    SearchForTyedSoFar = pLineAdd.SearchForTyedSoFar(Project.AnalysisFieldSelections, fieldValue, TypedSoFar)
                                End With
                            End If

                        End If
                        PJGroup = Nothing
                    Else
                        ' A non-dotted value in tag 11 is always treated as a project code, never
                        ' as a cost item.
                        If orgLineNC <> "" Then
                            Dim Project As Sage.Accounting.ProjectCosting.PCProject = Globals.acc.curDB.jobCosting.project.getObjByProjectCode(orgLineNC)
                            If Not IsNothing(Project) Then
                                With Project
                                    SearchForTyedSoFar = pLineAdd.SearchForTyedSoFar(Project.AnalysisFieldSelections, fieldValue, TypedSoFar)
                                End With
                            End If
                            Project = Nothing
                        Else
                            'maps an item code
                            isGroupCode = True
                            Dim addFromTypedSoFar As String = lineNC
                            Dim pjCostItem As Sage.Accounting.ProjectCosting.PCCostItem = Globals.acc.curDB.jobCosting.costItem.getObjByCode(addFromTypedSoFar)
                            If Not IsNothing(pjCostItem) Then
                                With pjCostItem
                                    SearchForTyedSoFar = pLineAdd.SearchForTyedSoFar(pjCostItem.AnalysisFieldSelections, fieldValue, TypedSoFar)
                                End With
                            End If
                            pjCostItem = Nothing
                        End If
                    End If
                End If
            End If


            pLine = Nothing

        End If

    End Function

End Class

''' <summary>
''' Converts between numeric project item types and IDs and the string identifier used on line rows.
''' </summary>
Public Class SageLine200ProjectTreeSundry
    Public Sub getProjectIDfromString(IDtxt As String, ByRef LineType As String, ByRef ParentPCProjectItemID As Long, ByRef LinePCProjectItemID As Long)
        ' Strings of five characters or fewer give both IDs as 0 and leave LineType unchanged.
        ' Longer strings lose their first character as LineType; the parent ID is taken with
        ' ExtractCode up to "_" and the line ID is read with Val from what then remains of IDtxt.
        If Len(IDtxt) > 5 Then
            LineType = Left(IDtxt, 1)
            IDtxt = Right(IDtxt, Len(IDtxt) - 1)
            ParentPCProjectItemID = CLng(Val(Globals.Tools.Text.ExtractCode(IDtxt, True, "_")))
            LinePCProjectItemID = CLng(Val(IDtxt))
        Else
            IDtxt = ""
            ParentPCProjectItemID = 0
            LinePCProjectItemID = 0
        End If
    End Sub
    Public Function getProjectID(PCProjectItemTypeID As Long, ParentPCProjectItemID As Long, LinePCProjectItemID As Long) As String
        Dim orgLineStr As String = ""
        Select Case PCProjectItemTypeID
            Case 0
                orgLineStr = "P"
            Case 1
                orgLineStr = "G"
            Case 2
                orgLineStr = "I"
            Case Else
                orgLineStr = "X"

        End Select
        getProjectID = orgLineStr + CStr(ParentPCProjectItemID) + "_" + CStr(LinePCProjectItemID)
    End Function
End Class
