''' <summary>
''' Holds one row of a project costing tree, either read from a Sage project item by
''' setFromProjectLine or built field by field through the Set routines. Each Set routine stores its
''' value and raises a fieldSetFlg slot, so callers can tell which fields were supplied;
''' setFromProjectLine writes fields directly and raises flags only for the billing contract quote
''' fields. The tree position is kept as PjRoot plus PjL levels 1 to 10, with a leading "." marking
''' a job or group level and a bare code marking a project item. getLevelName and GetDepthNo read
''' that position back, and extractTagColumn loads analysis fields once and then serves them by tag
''' number.
''' </summary>
Public Class SageLine200ProjectTreeLine

    ''' <summary>
    ''' The array bound of 200 gives slots 0 to 200: 11 for the root, 12 to 21 for levels 1 to 10,
    ''' 22 for the project item, and 101 to 131 and 151 to 181 for additional labels and values, all
    ''' inside the bound.
    ''' </summary>
    Public fieldSetFlg(200) As Boolean
    ''' <summary>
    ''' The fieldSetFlg index each Set routine raises.
    ''' </summary>
    Public Enum cplVariable
        PjTitle = 24
        PjCostQty = 27
        PjCostVal = 28
        PjCostOvr = 29
        PjRevQty = 31
        PjRevVal = 32
        PjRevOvr = 33
        PjStatus = 35
        PjPercent = 36
        PjUsePeriod = 38
        Owner = 40
        PjUnitCost = 42
        PjUOM = 43
        PjUplift = 44
        PjTimeSheet = 46
        PjStockIssues = 47
        PjOtherCost = 48
        PjExpRef = 50
        PjQQty = 62
        PjQUnit = 63
        PjQUOM = 64
        PjQPrice = 65
        PjQSalesOrdNo = 66
        PjRevRef = 71
        PjNomRef = 74
    End Enum
    Public InpLineTitle As String = ""
    ''' <summary>
    ''' Set to 0 by SetPjRoot, to the level index by SetPjL and getLevelName; setFromProjectLine
    ''' takes its depth as a parameter and leaves this field unchanged.
    ''' </summary>
    Private Dim depthNo As Long = 0
    Public LineNo As Long = 0
    Public ExcelRow As Long = 0
    Public PjRoot As String = ""
    ''' <summary>
    ''' Slots 1 to 10 are used and slot 0 is not touched by this class. Job and group codes are
    ''' stored with a leading "." while project item codes are stored bare, and SetPjL and
    ''' getLevelName both tell the two apart by that prefix.
    ''' </summary>
    Public PjL(10) As String
    ''' <summary>
    ''' Filled from the item code in setFromProjectLine, or from a level value with its leading "."
    ''' removed in SetPjL.
    ''' </summary>
    Public JobOrGroupCode As String = ""
    ''22
    Public PjProjItem As String = ""
    '24
    Public PjTitle As String = ""
    '25
    Public PjDescription As String = ""
    '35
    Public PjStatus As String = ""
    '36
    Public PjPercent As Long = 0
    '29
    Public PjCostOvr As Boolean = False
    '27
    Public PjCostQty As Double = 0
    '28
    Public PjCostVal As Double = 0
    ''' <summary>
    ''' True only when an overridden job or group, or a non-overridden project item, shows cost
    ''' budgets and its own figures were copied into PjCostQty and PjCostVal.
    ''' </summary>
    Public PjCostBudgetSet As Boolean = False
    ''' <summary>
    ''' These totals are declared without a type, so they hold Object and keep whatever type the
    ''' budget property returns when assigned without conversion.
    ''' </summary>
    Public TotalBudgetCostQuantity = 0
    Public TotalBudgetCostValue = 0

    ''' <summary>
    ''' Raised only in the job or group branch, when the item's cost budget goes into the totals
    ''' instead of its own fields.
    ''' </summary>
    Public TotalCostBudgetSet As Boolean = False
    '33
    Public PjRevOvr As Boolean = False
    '31
    Public PjRevQty As Double = 0
    '32
    Public PjRevVal As Double = 0
    ''' <summary>
    ''' Revenue counterpart of PjCostBudgetSet, raised under the same conditions using the revenue
    ''' budget properties.
    ''' </summary>
    Public PjRevBugetSet As Boolean = False
    ''' <summary>
    ''' Typeless like the cost totals; they take the job or group revenue budget when revenue is not
    ''' overridden and are zero otherwise.
    ''' </summary>
    Public TotalBudgetRevQuantity = 0
    Public TotalBudgetRevValue = 0
    ''' <summary>
    ''' Raised only when a job or group's revenue budget is moved into the revenue totals.
    ''' </summary>
    Public TotalRevBudgetSet As Boolean = False
    '101
    Public PjAddL(30) As String 'corresponds to 101
    '151
    Public PjAddV(30) As String 'corresponds to 151
    '38
    Public PjUsePeriod As Boolean = False
    '40
    Public PjOwner As String = ""
    ''' <summary>
    ''' Stays 0 unless the item is a job whose authoriser id is above zero, in which case it takes
    ''' the authoriser's MMSUserNumber.
    ''' </summary>
    Public PjOwnerID As Long = 0
    '42
    Public PjShowCostUnits As Boolean = False
    ''' <summary>
    ''' Together with PjUplift and PjUOM this is only filled for project items that show cost units,
    ''' after PjShowCostUnits is raised.
    ''' </summary>
    Public PjUnitCost As Double = 0
    '43
    Public PjUOM As String = ""
    '44
    Public PjUplift As Double = 0
    '46
    Public PjTimeSheet As String = ""
    '47
    Public PjStockIssues As String = ""
    '48
    Public PjOtherCost As String = ""
    ''' <summary>
    ''' Each nominal code is kept as a reference, cost centre and department triple; expense uses
    ''' flags 50, 59 and 60.
    ''' </summary>
    Public PjExpNom As String = ""
    Public PjExpNomCC As String = ""
    Public PjExpNomDep As String = ""
    ''' <summary>
    ''' Revenue nominal triple, flagged at 71, 72 and 73 by its Set routines.
    ''' </summary>
    Public PjRevNom As String = ""
    Public PjRevNomCC As String = ""
    Public PjRevNomDep As String = ""
    ''' <summary>
    ''' Work in progress nominal triple, flagged at 74, 75 and 76 by its Set routines.
    ''' </summary>
    Public PjWIPNom As String = ""
    Public PjWIPNomCC As String = ""
    Public PjWIPNomDep As String = ""
    Public PjCust As String = ""
    Public PjQQty As Double = 0
    Public PjQUnit As Double = 0
    Public PjQSet As Boolean = False
    Public PjQUOM As String = ""
    Public PjQPrice As Double = 0
    Public PjQSalesOrdNo As String = ""
    Public PjDefTemplate As String = ""
    ''' <summary>
    ''' PjIsCost and PjIsRev are raised when budget figures are copied onto this line, and PjIsPI
    ''' marks a project item rather than a job, group or department.
    ''' </summary>
    Public PjIsCost As Boolean = False
    Public PjIsRev As Boolean = False
    Public PjIsPI As Boolean = False
    Public PjCostTrxType As String = ""
    ''' <summary>
    ''' Guards the one-time load in extractTagColumn; nothing in this class sets it back to False.
    ''' </summary>
    Private additionalFiledsLoaded As Boolean = False

    ''' <summary>
    ''' The first call copies the item's analysis field selections into the label and value arrays.
    ''' Later calls reuse those arrays even if a different projectLine is passed. Valid tags are 101
    ''' to 131 for labels and 151 to 181 for values. A tag from 132 to 150 or below 101 gives an
    ''' index outside 0 to 30, which raises an index-out-of-range error.
    ''' </summary>
    Public Function extractTagColumn(TagID As Long, projectLine As Sage.Accounting.ProjectCosting.PCProjectItemInfoView) As String
        If Not additionalFiledsLoaded Then
            Dim additionalFileds As New SageLine200ProjectTreeAdditionalFields
            ' This line itself is passed in, so the loader can work with it alongside the analysis
            ' field selections; the lookup below then reads PjAddL and PjAddV.
            additionalFileds.getValuesFromLine(projectLine.PCProjectItem.AnalysisFieldSelections, Me)
            additionalFiledsLoaded = True
            additionalFileds = Nothing
        End If
        ' Tags above 150 read the value array at offset 151, and the rest read the label array at
        ' offset 101. For example, tag 152 gives PjAddV(1) and tag 103 gives PjAddL(2).
        If TagID > 150 Then
            Return PjAddV(TagID - 151)
        Else
            Return PjAddL(TagID - 101)
        End If
    End Function

    ''' <summary>
    ''' Works by item type: department, job and group items fill code, status, budgets and a dotted
    ''' tree level, while project items fill their code, budgets, unit costs and nominal codes. Any
    ''' other item type leaves the line unchanged. DataErrorText is only written when a problem is
    ''' found and is never cleared here, so the caller must start it empty and check it afterwards.
    ''' </summary>
    Public Sub setFromProjectLine(projectLine As Sage.Accounting.ProjectCosting.PCProjectItemInfoView,
                                  depth As SageLine200ProjectTreeDepth,
                                  _depthNo As Long,
                                  ByRef DataErrorText As String,
                                  PjProjItemNOTmapped As Boolean)

        Select Case projectLine.PCProjectItem.PCProjectItemTypeID
            Case Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Department,
              Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Job,
              Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.ProjectGroup

                With projectLine.PCProjectItem
                    JobOrGroupCode = .Code
                    PjStatus = projectLine.PCProjectItem.StatusNarrative

                    ' For an overridden item its own budget is kept and the totals are zeroed.
                    ' Otherwise its budget moves into the totals and its own fields are zeroed.
                    ' For example, a group with budget quantity 5 and value 200 that is not
                    ' overridden ends with PjCostQty 0, PjCostVal 0, TotalBudgetCostQuantity 5 and
                    ' TotalBudgetCostValue 200.
                    If depth.getIsCostOveridden(projectLine) Then
                        If .ShowCostBudgets Then
                            PjCostQty = Convert.ToDouble(.BudgetCostQuantity)
                            PjCostBudgetSet = True
                            PjCostVal = Convert.ToDouble(.BudgetCostValue)
                            PjIsCost = True
                        End If
                        TotalBudgetCostQuantity = 0                              'no totals set because going down the tree the lowest level overide should win
                        TotalBudgetCostValue = 0
                        PjCostOvr = True
                    Else
                        PjCostQty = 0 'this will be manually costed
                        PjCostVal = 0
                        TotalBudgetCostQuantity = .BudgetCostQuantity
                        TotalBudgetCostValue = .BudgetCostValue
                        TotalCostBudgetSet = True
                    End If

                    ' Revenue follows the same rule as cost, using the revenue override test and
                    ' the revenue budget properties.
                    If depth.getIsRevOveridden(projectLine) Then
                        If .ShowRevenueBudgets Then
                            PjRevQty = Convert.ToDouble(.BudgetRevenueQuantity)
                            PjRevBugetSet = True
                            PjRevVal = Convert.ToDouble(.BudgetRevenueValue)
                            PjIsRev = True
                        End If
                        TotalBudgetRevQuantity = 0
                        TotalBudgetRevValue = 0
                        PjRevOvr = True
                    Else
                        PjRevQty = 0 'this will be manually costed
                        PjRevVal = 0
                        TotalBudgetRevQuantity = .BudgetRevenueQuantity
                        TotalBudgetRevValue = .BudgetRevenueValue
                        TotalRevBudgetSet = True
                    End If

                    ' Depth 0 makes the code the root. Depths 1 to 10 store it with a leading ".",
                    ' so depth 2 with code G1 gives PjL(2) = ".G1". Any other depth leaves the
                    ' levels alone and reports an error worded with the configured project term.
                    Select Case _depthNo
                        Case 0
                            PjRoot = JobOrGroupCode
                        Case 1
                            PjL(1) = "." & JobOrGroupCode
                        Case 2
                            PjL(2) = "." & JobOrGroupCode
                        Case 3
                            PjL(3) = "." & JobOrGroupCode
                        Case 4
                            PjL(4) = "." & JobOrGroupCode
                        Case 5
                            PjL(5) = "." & JobOrGroupCode
                        Case 6
                            PjL(6) = "." & JobOrGroupCode
                        Case 7
                            PjL(7) = "." & JobOrGroupCode
                        Case 8
                            PjL(8) = "." & JobOrGroupCode
                        Case 9
                            PjL(9) = "." & JobOrGroupCode
                        Case 10
                            PjL(10) = "." & JobOrGroupCode
                        Case Else
                            DataErrorText = "This " & acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " has items deeper than 10 levels"
                    End Select

                    ' Each billing contract overwrites the quote fields through the Set routines,
                    ' so with several contracts the last one enumerated wins. Its error text
                    ' replaces any depth error set just above.
                    If .PCProjectItemTypeID = Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Job Then
                        Dim customerCount As Long = 0
                        For Each billingContract As Sage.Accounting.ProjectCosting.Billing.BillingContract In .BillingContracts
                            SetPjQQty(billingContract.Quantity)
                            SetPjQUnit(billingContract.UnitPrice)
                            SetPjQUOM(billingContract.UnitOfMeasure.Name)
                            SetPjQPrice(billingContract.PriceQuoted)
                            SetPjQSalesOrdNo(billingContract.SalesOrderNumber)
                            customerCount += 1
                        Next
                        If customerCount > 1 Then DataErrorText = acc.curDB.jobCosting.terms.getTermName(SageLine200jobCosting.SageLine200projectTerms.termType.Project) & " has more than one customer.  PostTrans does not support this, it will one set one customer and delete all other records."
                    End If
                End With

                ' Owner is only taken for jobs; the project group case does nothing, and PjOwner
                ' text is not filled here.
                Select Case projectLine.PCProjectItem.PCProjectItemTypeID
                    Case Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.Job
                        With DirectCast(projectLine.PCProjectItem, Sage.Accounting.ProjectCosting.PCProject)
                            If .ProjectAuthoriser.PCProjectAuthoriserId > 0 Then
                                PjOwnerID = .ProjectAuthoriser.MMSUserNumber
                            End If
                        End With
                    Case Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.ProjectGroup

                End Select

            ' A project item gets a tree level only when PjProjItemNOTmapped is true. It is then
            ' stored without the "." prefix, so getLevelName later treats it as an item code
            ' rather than a level name.
            Case Sage.Accounting.ProjectCosting.PCProjectItemTypeEnum.ProjectItem
                With DirectCast(projectLine.PCProjectItem, Sage.Accounting.ProjectCosting.PCProjectCostItem)
                    PjProjItem = .Code
                    PjIsPI = True
                    If PjProjItemNOTmapped Then
                        Select Case _depthNo
                            Case 0
                                PjRoot = PjProjItem
                            Case 1
                                PjL(1) = PjProjItem
                            Case 2
                                PjL(2) = PjProjItem
                            Case 3
                                PjL(3) = PjProjItem
                            Case 4
                                PjL(4) = PjProjItem
                            Case 5
                                PjL(5) = PjProjItem
                            Case 6
                                PjL(6) = PjProjItem
                            Case 7
                                PjL(7) = PjProjItem
                            Case 8
                                PjL(8) = PjProjItem
                            Case 9
                                PjL(9) = PjProjItem
                            Case 10
                                PjL(10) = PjProjItem
                            Case Else
                                DataErrorText = " This project has items deeper than 10 levels"
                        End Select
                    End If

                    ' Here the test is negated compared with the job and group branch: the item's
                    ' own budget is copied when depth reports no cost override. In both cases the
                    ' totals end at zero for project items. For example, an item not overridden
                    ' that shows cost budgets with quantity 3 and value 90 gets PjCostQty 3,
                    ' PjCostVal 90 and PjCostOvr True.
                    If Not depth.getIsCostOveridden(projectLine) Then
                        If .ShowCostBudgets Then
                            PjCostQty = Convert.ToDouble(.BudgetCostQuantity)
                            PjCostBudgetSet = True
                            PjCostVal = Convert.ToDouble(.BudgetCostValue)
                            PjIsCost = True
                        End If
                        TotalBudgetCostQuantity = 0                                  'no totals set because going down the tree the lowest level overide should win
                        TotalBudgetCostValue = 0
                        PjCostOvr = True
                    Else
                        PjCostQty = 0 'this will be manually costed
                        PjCostVal = 0
                        TotalBudgetCostQuantity = 0
                        TotalBudgetCostValue = 0
                    End If


                    ' Revenue uses the same negated test, copying the item's revenue budget only
                    ' when depth reports no revenue override.
                    If Not depth.getIsRevOveridden(projectLine) Then
                        If .ShowRevenueBudgets Then
                            PjRevQty = Convert.ToDouble(.BudgetRevenueQuantity)
                            PjRevBugetSet = True
                            PjRevVal = Convert.ToDouble(.BudgetRevenueValue)
                            PjIsRev = True
                        End If
                        TotalBudgetRevQuantity = 0
                        TotalBudgetRevValue = 0
                        PjRevOvr = True
                    Else
                        PjRevQty = 0 'this will be manually costed
                        PjRevVal = 0
                        TotalBudgetRevQuantity = 0
                        TotalBudgetRevValue = 0
                    End If
                    ' Project items carry no status, so any value left from an earlier fill is
                    ' blanked.
                    PjStatus = ""
                    ' The unit of measure is looked up by id into its name.
                    If .ShowCostUnits Then
                        PjShowCostUnits = True
                        PjUnitCost = Convert.ToDouble(.UnitCost)
                        PjUplift = Convert.ToDouble(.UpliftRatePercentage)
                        PjUOM = acc.curDB.jobCosting.projectUOM.GetNameByID(.CostPCUnitOfMeasureID)
                    End If
                    ' Each default nominal code is copied only when the item shows it; otherwise
                    ' the fields keep their earlier values.
                    If .ShowDefaultCostNominalCode Then
                        PjExpNom = .DefaultExpenseNominalCode.Reference
                        PjExpNomCC = .DefaultExpenseNominalCode.CostCentre
                        PjExpNomDep = .DefaultExpenseNominalCode.Department
                    End If
                    If .ShowDefaultRevenueNominalCode Then
                        PjRevNom = .DefaultRevenueNominalCode.Reference
                        PjRevNomCC = .DefaultRevenueNominalCode.CostCentre
                        PjRevNomDep = .DefaultRevenueNominalCode.Department
                    End If
                    If .ShowDefaultWIPNominalCode Then
                        PjWIPNom = .DefaultWIPNominalCode.Reference
                        PjWIPNomCC = .DefaultWIPNominalCode.CostCentre
                        PjWIPNomDep = .DefaultWIPNominalCode.Department
                    End If
                End With

        End Select

    End Sub
    ''' <summary>
    ''' Moving to the root also resets the depth to 0, so a later SetPjL call sets the depth again.
    ''' </summary>
    Public Sub SetPjRoot(value As String)
        PjRoot = value
        fieldSetFlg(11) = True
        depthNo = 0
    End Sub
    ''' <summary>
    ''' A value starting with "." is a job or group level. For example, SetPjL(3, ".ABC") stores
    ''' ".ABC", raises flag 14, sets JobOrGroupCode to ABC and depth to 3. A bare non-empty value is
    ''' taken as a project item code: PjL is not written, flag 22 is raised instead and the depth
    ''' still becomes the index. An empty value changes nothing.
    ''' </summary>
    Public Sub SetPjL(index As Integer, value As String)
        If Left(value, 1) = "." Then
            PjL(index) = value
            fieldSetFlg(11 + index) = True
            JobOrGroupCode = Right(value, Len(value) - 1)
            depthNo = index
        Else
            If value <> "" Then
                SetPjProjItem(value)
                depthNo = index
            End If
        End If

    End Sub
    Public Sub SetPjProjItem(value As String)
        PjProjItem = value
        fieldSetFlg(22) = True
    End Sub
    Public Sub SetPjTitle(value As String)
        PjTitle = value
        fieldSetFlg(24) = True
    End Sub
    Public Sub SetPjDescription(value As String)
        PjDescription = value
        fieldSetFlg(25) = True
    End Sub
    Public Sub SetPjStatus(value As String)
        PjStatus = value
        fieldSetFlg(35) = True
    End Sub
    ''' <summary>
    ''' The Double is narrowed into the Long field with round-half-to-even, so 12.5 stores 12 and
    ''' 13.5 stores 14.
    ''' </summary>
    Public Sub SetPjPercent(value As Double)
        PjPercent = value
        fieldSetFlg(36) = True
    End Sub
    ''' <summary>
    ''' Any non-empty text counts as an override, so "No" or "0" also gives True. Both overloads
    ''' raise the same flag, 29.
    ''' </summary>
    Public Sub SetPjCostOvr(value As String)
        If value <> "" Then
            PjCostOvr = True
        Else
            PjCostOvr = False
        End If
        fieldSetFlg(29) = True
    End Sub
    Public Sub SetPjCostOvr(value As Boolean)
        PjCostOvr = value
        fieldSetFlg(29) = True
    End Sub
    Public Sub SetPjCostQty(value As Double)
        PjCostQty = value
        fieldSetFlg(27) = True
    End Sub
    ''' <summary>
    ''' A zero quantity is lifted to 1 when a value is set, so quantity must be set first. For
    ''' example, quantity 0 then value 250 leaves quantity 1, but setting quantity 0 after the value
    ''' puts it back to 0.
    ''' </summary>
    Public Sub SetPjCostVal(value As Double)
        PjCostVal = value
        fieldSetFlg(28) = True
        If PjCostQty = 0 Then
            PjCostQty = 1
            fieldSetFlg(27) = True
        End If
    End Sub
    ''' <summary>
    ''' Same rule as the cost override text form: any non-empty string means True, and both
    ''' overloads raise flag 33.
    ''' </summary>
    Public Sub SetPjRevOvr(value As String)
        If value <> "" Then
            PjRevOvr = True
        Else
            PjRevOvr = False
        End If
        fieldSetFlg(33) = True
    End Sub
    Public Sub SetPjRevOvr(value As Boolean)
        PjRevOvr = value
        fieldSetFlg(33) = True
    End Sub
    Public Sub SetPjRevQty(value As Double)
        PjRevQty = value
        fieldSetFlg(31) = True
    End Sub
    ''' <summary>
    ''' Same quantity default as SetPjCostVal: a zero revenue quantity becomes 1 and flag 31 is
    ''' raised.
    ''' </summary>
    Public Sub SetPjRevVal(value As Double)
        PjRevVal = value
        fieldSetFlg(32) = True
        If PjRevQty = 0 Then
            PjRevQty = 1
            fieldSetFlg(31) = True
        End If
    End Sub
    ''' <summary>
    ''' The index is the tag number, from 101 to 131, and slot index minus 101 is written. The value
    ''' goes through cleanFieldName and is then upper-cased. The flag is raised at the tag itself.
    ''' </summary>
    Public Sub SetPjAddL(index As Integer, value As String, additionalFields As SageLine200ProjectTreeAdditionalFields) 'corresponds to 101
        additionalFields.cleanFieldName(value)
        PjAddL(index - 101) = UCase(value)
        fieldSetFlg(index) = True
    End Sub 'corresponds to 101
    ''' <summary>
    ''' Tags 151 to 181 map to slots 0 to 30. Values are stored as given, without the upper-casing
    ''' that labels receive.
    ''' </summary>
    Public Sub SetPjAddV(index As Integer, value As String) 'corresponds to 151
        PjAddV(index - 151) = value
        fieldSetFlg(index) = True
    End Sub 'corresponds to 151
    Public Sub SetPjUsePeriod(value As Boolean)
        PjUsePeriod = value
        fieldSetFlg(38) = True
    End Sub
    Public Sub SetPjOwner(value As String)
        PjOwner = value
        fieldSetFlg(40) = True
    End Sub
    Public Sub SetPjUnitCost(value As Double)
        PjUnitCost = value
        fieldSetFlg(42) = True
    End Sub
    Public Sub SetPjUOM(value As String)
        PjUOM = value
        fieldSetFlg(43) = True
    End Sub
    Public Sub SetPjUplift(value As Double)
        PjUplift = value
        fieldSetFlg(44) = True
    End Sub
    Public Sub SetPjTimeSheet(value As String)
        PjTimeSheet = value
        fieldSetFlg(46) = True
    End Sub
    Public Sub SetPjStockIssues(value As String)
        PjStockIssues = value
        fieldSetFlg(47) = True
    End Sub
    Public Sub SetPjOtherCost(value As String)
        PjOtherCost = value
        fieldSetFlg(48) = True
    End Sub
    ''' <summary>
    ''' Empty text is ignored, keeping the earlier code and flag. The cost centre and department
    ''' setters below store even empty text.
    ''' </summary>
    Public Sub SetPjExpNom(value As String)
        If value <> "" Then
            PjExpNom = value
            fieldSetFlg(50) = True
        End If
    End Sub
    Public Sub SetPjExpNomCC(value As String)
        PjExpNomCC = value
        fieldSetFlg(59) = True
    End Sub
    Public Sub SetPjExpNomDep(value As String)
        PjExpNomDep = value
        fieldSetFlg(60) = True
    End Sub
    ''' <summary>
    ''' Like SetPjExpNom, this skips empty text, so a blank input does not clear a code already
    ''' held.
    ''' </summary>
    Public Sub SetPjRevNom(value As String)
        If value <> "" Then
            PjRevNom = value
            fieldSetFlg(71) = True
        End If
    End Sub
    Public Sub SetPjRevNomCC(value As String)
        PjRevNomCC = value
        fieldSetFlg(72) = True
    End Sub
    Public Sub SetPjRevNomDep(value As String)
        PjRevNomDep = value
        fieldSetFlg(73) = True
    End Sub

    ''' <summary>
    ''' Empty work in progress codes are skipped in the same way as expense and revenue codes.
    ''' </summary>
    Public Sub SetPjWIPNom(value As String)
        If value <> "" Then
            PjWIPNom = value
            fieldSetFlg(74) = True
        End If
    End Sub
    Public Sub SetPjWIPNomCC(value As String)
        PjWIPNomCC = value
        fieldSetFlg(75) = True
    End Sub
    Public Sub SetPjWIPNomDep(value As String)
        PjWIPNomDep = value
        fieldSetFlg(76) = True
    End Sub
    ''' <summary>
    ''' Customer, quote unit of measure, sales order number and template are stored upper-cased,
    ''' unlike the other text fields.
    ''' </summary>
    Public Sub SetPjCust(value As String)
        PjCust = UCase(value)
        fieldSetFlg(61) = True
    End Sub
    Public Sub SetPjQQty(value As Double)
        PjQQty = value
        fieldSetFlg(62) = True
    End Sub
    Public Sub SetPjQUnit(value As Double)
        PjQUnit = value
        fieldSetFlg(63) = True
    End Sub
    Public Sub SetPjQUOM(value As String)
        PjQUOM = UCase(value)
        fieldSetFlg(64) = True
    End Sub
    Public Sub SetPjQPrice(value As Double)
        PjQPrice = value
        fieldSetFlg(65) = True
    End Sub
    Public Sub SetPjQSalesOrdNo(value As String)
        PjQSalesOrdNo = UCase(value)
        fieldSetFlg(66) = True
    End Sub
    Public Sub SetPjDefTemplate(value As String)
        PjDefTemplate = UCase(value)
        fieldSetFlg(67) = True
    End Sub

    ''' <summary>
    ''' Finds the shallowest non-empty level from 1 to 10, not the deepest. A dotted entry returns
    ''' its code without the dot; a bare entry is copied into PjProjItem without raising flag 22,
    ''' and the function returns Nothing. For example, PjL(1) empty and PjL(2) ".G7" returns G7 and
    ''' sets depth 2. If all levels are empty, it returns Nothing and leaves the depth unchanged.
    ''' </summary>
    Public Function getLevelName() As String
        For pjI As Long = 1 To 10
            If PjL(pjI) <> "" Then
                If Left(PjL(pjI), 1) = "." Then
                    getLevelName = Right(PjL(pjI), Len(PjL(pjI)) - 1)
                Else
                    PjProjItem = PjL(pjI)

                End If
                depthNo = pjI
                Exit For
            End If
        Next
    End Function
    Public Function GetDepthNo() As Long
        Return Me.depthNo
    End Function

    ''' <summary>
    ''' Loads a line through the Set routines so the flags are raised as real input would raise
    ''' them. Only levels 1 to 6 can be given. Because each non-empty level resets the depth, the
    ''' depth ends at the deepest level passed. A fresh additional-fields helper is used only for
    ''' label cleaning.
    ''' </summary>
    Public Sub testSet(_LineNo As Long, _ExcelRow As Long, _Root As String, _L1 As String, _L2 As String, _L3 As String, _L4 As String, _L5 As String, _L6 As String, _
                       _ProjectItemCode As String, _Title As String, _Status As String, _Percent As Long, _Bud As String, _CostQty As Double, _CostVal As Double, _
                        ByRef _InpAdd1 As String, ByRef _InpAdd1Test As String _
                       , ByRef _InpAdd2 As String, ByRef _InpAdd2Test As String _
                       , ByRef _InpAdd3 As String, ByRef _InpAdd3Test As String _
                       , ByRef _InpAdd4 As String, ByRef _InpAdd4Test As String, _cust As String)
        Dim tester As New SageLine200ProjectTreeAdditionalFields

        LineNo = _LineNo
        ExcelRow = _ExcelRow
        If _Root <> "" Then SetPjRoot(_Root)
        If _L1 <> "" Then SetPjL(1, _L1)
        If _L2 <> "" Then SetPjL(2, _L2)
        If _L3 <> "" Then SetPjL(3, _L3)
        If _L4 <> "" Then SetPjL(4, _L4)
        If _L5 <> "" Then SetPjL(5, _L5)
        If _L6 <> "" Then SetPjL(6, _L6)
        SetPjTitle(_Title)
        SetPjStatus(_Status)
        SetPjPercent(Val(_Percent))
        SetPjCostOvr(_Bud)
        ' Quantity is set before value so that a zero quantity becomes 1 once a value is applied.
        SetPjCostQty(_CostQty)
        SetPjCostVal(_CostVal)

        ' The four label and value pairs fill slots 0 to 3 through tags 101 to 104 and 151 to 154.
        SetPjAddL(101, _InpAdd1, tester) 'corresponds to 101
        SetPjAddV(151, _InpAdd1Test) 'corresponds to 151
        SetPjAddL(102, _InpAdd2, tester) 'corresponds to 102
        SetPjAddV(152, _InpAdd2Test) 'corresponds to 152
        SetPjAddL(103, _InpAdd3, tester) 'corresponds to 103
        SetPjAddV(153, _InpAdd3Test) 'corresponds to 153
        SetPjAddL(104, _InpAdd4, tester) 'corresponds to 104
        SetPjAddV(154, _InpAdd4Test) 'corresponds to 154
        If _cust <> "" Then SetPjCust(_cust)
        tester = Nothing
    End Sub
    ''' <summary>
    ''' Reads fields back without checking flags. _Bud receives the Boolean override converted to
    ''' the text True or False, not the string that was passed to testSet.
    ''' </summary>
    Public Sub testGet(ByRef _LineNo As Long, ByRef _ExcelRow As Long, ByRef _Root As String, ByRef _L1 As String, ByRef _L2 As String, ByRef _L3 As String, ByRef _L4 As String, ByRef _L5 As String, ByRef _L6 As String,
                       ByRef _ProjectItemCode As String, ByRef _Title As String, ByRef _Status As String, ByRef _Percent As Long, ByRef _Bud As String, ByRef _CostQty As Double, ByRef _CostVal As Double,
                       ByRef _InpAdd1 As String, ByRef _InpAdd1Test As String _
                       , ByRef _InpAdd2 As String, ByRef _InpAdd2Test As String _
                       , ByRef _InpAdd3 As String, ByRef _InpAdd3Test As String _
                       , ByRef _InpAdd4 As String, ByRef _InpAdd4Test As String)

        _LineNo = LineNo
        _ExcelRow = ExcelRow
        _Root = PjRoot
        _L1 = PjL(1)
        _L2 = PjL(2)
        _L3 = PjL(3)
        _L4 = PjL(4)
        _L5 = PjL(5)
        _L6 = PjL(6)
        _ProjectItemCode = PjProjItem
        _Title = PjTitle
        _Status = PjStatus
        _Percent = PjPercent
        _Bud = PjCostOvr
        _CostQty = PjCostQty
        _CostVal = PjCostVal
        _InpAdd1 = PjAddL(0)
        _InpAdd1Test = PjAddV(0)
        _InpAdd2 = PjAddL(1)
        _InpAdd2Test = PjAddV(1)
        _InpAdd3 = PjAddL(2)
        _InpAdd3Test = PjAddV(2)
        _InpAdd4 = PjAddL(3)
        _InpAdd4Test = PjAddV(3)

    End Sub
    ''' <summary>
    ''' Returns the fields used by the string-based testSet overload, with numbers converted to
    ''' their text form.
    ''' </summary>
    Public Sub testGet(ByRef _InpLineTitle As String, ByRef _Title As String, ByRef _Description As String, ByRef _CostQty As String, ByRef _CostVal As String _
                       , ByRef _InpAdd1 As String, ByRef _InpAdd1Test As String _
                       , ByRef _InpAdd2 As String, ByRef _InpAdd2Test As String _
                       , ByRef _InpAdd3 As String, ByRef _InpAdd3Test As String _
                       , ByRef _InpAdd4 As String, ByRef _InpAdd4Test As String, ByRef _Status As String _
                       , ByRef _Percent As String)

        _InpLineTitle = InpLineTitle
        _Title = PjTitle
        _Description = PjDescription
        _CostQty = PjCostQty
        _CostVal = PjCostVal
        _InpAdd1 = PjAddL(0)
        _InpAdd1Test = PjAddV(0)
        _InpAdd2 = PjAddL(1)
        _InpAdd2Test = PjAddV(1)
        _InpAdd3 = PjAddL(2)
        _InpAdd3Test = PjAddV(2)
        _InpAdd4 = PjAddL(3)
        _InpAdd4Test = PjAddV(3)
        _Status = PjStatus
        _Percent = PjPercent
    End Sub

    ''' <summary>
    ''' Takes every value as text. Cost quantity and value are converted to Double when passed to
    ''' their setters, so non-numeric text such as an empty string raises a conversion error.
    ''' </summary>
    Public Sub testSet(ByRef _InpLineTitle As String, ByRef _Title As String,
                       ByRef _Description As String, ByRef _CostQty As String,
                       ByRef _CostVal As String, ByRef _InpAdd1 As String,
                       ByRef _InpAdd1Test As String, ByRef _InpAdd2 As String,
                       ByRef _InpAdd2Test As String, ByRef _InpAdd3 As String,
                       ByRef _InpAdd3Test As String, ByRef _InpAdd4 As String,
                       ByRef _InpAdd4Test As String, ByRef _Status As String,
                       ByRef _Percent As String)
        Dim tester As New SageLine200ProjectTreeAdditionalFields
        InpLineTitle = _InpLineTitle
        SetPjTitle(_Title)
        SetPjStatus(_Status)
        ' Val reads only the leading number, so "45%" gives 45 and "abc" gives 0.
        SetPjPercent(Val(_Percent))
        SetPjCostQty(_CostQty)
        SetPjCostVal(_CostVal)

        SetPjAddL(101, _InpAdd1, tester) 'corresponds to 101
        SetPjAddV(151, _InpAdd1Test) 'corresponds to 151
        SetPjAddL(102, _InpAdd2, tester) 'corresponds to 102
        SetPjAddV(152, _InpAdd2Test) 'corresponds to 152
        SetPjAddL(103, _InpAdd3, tester) 'corresponds to 103
        SetPjAddV(153, _InpAdd3Test) 'corresponds to 153
        SetPjAddL(104, _InpAdd4, tester) 'corresponds to 104
        SetPjAddV(154, _InpAdd4Test) 'corresponds to 154
        SetPjStatus(_Status)
        SetPjPercent(Val(_Percent))
        tester = Nothing
    End Sub

End Class
