' Converts the project-costing analysis fields of a project item between the accounting library's
' PCAnalysisFieldSelections objects and plain text. getValuesFromLine and testgetAnalysisField
' copy field labels and values into the numbered PjAddL/PjAddV slots of a
' SageLine200ProjectTreeLine. The two setAnalysisField overloads write edited text back, using
' SetFieldValueToText for the per-type conversion and Update to save. The SearchForTyedSoFar
' methods build lookup lists as code,name pairs, using GetFieldValueListToText or an entity
' search. Labels carry markers: "^" for MustSelectFromList and "*" for SelectionMustAlwaysBeMade,
' which cleanFieldName strips again.
Imports Sage.Accounting.ProjectCosting

''' <summary>
''' Holds no state of its own; every method works on the selections and line objects passed in, plus
''' the shared Globals/acc database helpers.
''' </summary>
Public Class SageLine200ProjectTreeAdditionalFields
    '
    ' Format -
    ' FieldName:MustSelectAsDefault:MustSelectFromList:SelectionMustAlwaysBeMade:DefaultSelection:ListOfCodes:ListOfNames,
    '
    Public Function getDefaultValues(ByVal analysisFieldSelections As PCAnalysisFieldSelections) As String
        ' Required fields are gathered in retval and optional ones in valueNotNeeded, then joined
        ' so every required field comes first. For example, a required list field "Region" with
        ' default "North" gives "Region^*:,North,", and an optional free field "Ref" with no
        ' default gives "Ref:,,".
        Dim retval As String = ""
        Dim valueNotNeeded As String = ""
        For Each analysisFieldSelection As PCAnalysisFieldSelection In analysisFieldSelections
            Dim SelectionMustAlwaysBeMade As String = ""
            ' The "^" marker follows MustSelectFromList, not SelectionMustAlwaysBeMade, despite
            ' the variable name; required status is shown separately by "*".
            If analysisFieldSelection.MustSelectFromList = True Then SelectionMustAlwaysBeMade = "^"
            If analysisFieldSelection.SelectionMustAlwaysBeMade Then
                retval = retval & analysisFieldSelection.AnalysisFieldName & SelectionMustAlwaysBeMade & "*:," & analysisFieldSelection.DefaultSelection & ","
            Else
                valueNotNeeded = valueNotNeeded & analysisFieldSelection.AnalysisFieldName & SelectionMustAlwaysBeMade & ":," & analysisFieldSelection.DefaultSelection & ","
            End If
        Next analysisFieldSelection
        ' The output has one name and one default per field, each followed by a comma, so the
        ' result always ends in a comma unless the collection is empty, which gives "".
        retval = retval & valueNotNeeded
        Return retval
    End Function
    ''' <summary>
    ''' Fills the line's PjAddL (label) and PjAddV (value) slots in two passes that share one index:
    ''' required fields first, then optional ones, so slot order matches getDefaultValues. On an
    ''' empty collection no slot is touched.
    ''' </summary>
    Public Function getValuesFromLine(ByVal analysisFieldSelections As PCAnalysisFieldSelections, ByVal line As SageLine200ProjectTreeLine) As String
        If Not analysisFieldSelections.IsEmpty Then
            Dim ix As Int64 = 0
            For Each analysisFieldSelection As PCAnalysisFieldSelection In analysisFieldSelections
                If analysisFieldSelection.SelectionMustAlwaysBeMade Then
                    Dim SelectionMustAlwaysBeMade As String = ""
                    If analysisFieldSelection.MustSelectFromList = True Then SelectionMustAlwaysBeMade = "^"
                    ' A required field labelled this way reads, for example, "Region^*:" where "^"
                    ' means the value must come from the list.
                    line.PjAddL(ix) = analysisFieldSelection.AnalysisFieldName & SelectionMustAlwaysBeMade & "*:"
                    line.PjAddV(ix) = GetFieldValueToText(analysisFieldSelection)
                    ix += 1
                End If
                ' After slot 30 is written ix becomes 31, so this pass fills at most slots 0 to
                ' 30.
                If ix > 30 Then Exit For
            Next
            '-----------------
            For Each analysisFieldSelection As PCAnalysisFieldSelection In analysisFieldSelections
                If Not analysisFieldSelection.SelectionMustAlwaysBeMade Then
                    Dim SelectionMustAlwaysBeMade As String = ""
                    If analysisFieldSelection.MustSelectFromList = True Then SelectionMustAlwaysBeMade = "^"
                    line.PjAddL(ix) = analysisFieldSelection.AnalysisFieldName & SelectionMustAlwaysBeMade & ":"
                    line.PjAddV(ix) = GetFieldValueToText(analysisFieldSelection)
                    ix += 1
                End If
                If ix > 30 Then Exit For
            Next
            '-----------------
        End If
    End Function

    Public Function setAnalysisField(ByVal analysisFieldSelections As PCAnalysisFieldSelections, ByVal FieldName As String, ByVal valueTxt As String, ByRef DataErrorText As String, ByVal addingNewLine As Boolean) As Boolean
        ' FieldName may arrive as a display label; it goes through ExtractCodeIfNeedBe with ":"
        ' and then loses any "^" list marker before the case-insensitive compare below.
        Globals.Tools.Text.ExtractCodeIfNeedBe(FieldName, ":") ' in case ""Job Type, Job Type"
        FieldName = FieldName.Replace("^", "")
        Dim FieldUpdated = False
        If Not analysisFieldSelections.IsEmpty Then
            Dim ix As Int64 = 0
            For Each analysisFieldSelection As PCAnalysisFieldSelection In analysisFieldSelections
                ' Only the first selection whose name matches, ignoring case, is set; the loop
                ' then exits. If nothing matches, the result is False and DataErrorText is left as
                ' it was.
                If UCase(analysisFieldSelection.AnalysisFieldName) = UCase(FieldName) Then
                    SetFieldValueToText(FieldName, analysisFieldSelection, valueTxt, DataErrorText)
                    ' When addingNewLine is True the value is set only on the in-memory selection
                    ' and Update is not called here.
                    If Not addingNewLine Then
                        analysisFieldSelection.Update()
                    End If
                    FieldUpdated = True
                    Exit For
                End If
                ix += 1
            Next
        End If
        Return FieldUpdated
    End Function
    ''' <summary>
    ''' Applies the whole line back to the selections. For each selection it finds a matching slot
    ''' in PjAddL, or falls back to the field's default on a new line, and it appends the name of
    ''' any required field still empty to DataErrorText. Returns True if at least one field was set.
    ''' </summary>
    Public Function setAnalysisField(ByVal analysisFieldSelections As PCAnalysisFieldSelections, ByVal line As SageLine200ProjectTreeLine, ByRef DataErrorText As String, ByVal addingNewLine As Boolean) As Boolean
        '
        ' MUCH MORE COMLICATED  BECAUSE OF ^ DEFAULT DATA MUST EXISTS AFTER 2009
        '
        Dim FieldUpdated = False
        If Not analysisFieldSelections.IsEmpty Then
            Dim ix As Int64 = 0
            For Each analysisFieldSelection As PCAnalysisFieldSelection In analysisFieldSelections
                Dim FieldName As String = UCase(analysisFieldSelection.AnalysisFieldName)
                Dim AddLineMatch = False
                ' Scans slots 0 to 30 and stops at the first empty label, so labels after a gap
                ' are never read.
                For lx As Int32 = 0 To 30
                    Dim AddLineFieldName = line.PjAddL(lx)
                    If AddLineFieldName = "" Then
                        Exit For
                    End If
                    ' The slot label is compared as stored, without case folding or marker
                    ' stripping, against the upper-cased field name. A label only matches if it
                    ' already holds the plain upper-case name, e.g. "REGION".
                    If UCase(FieldName) = AddLineFieldName Then
                        SetFieldValueToText(FieldName, analysisFieldSelection, line.PjAddV(lx), DataErrorText)
                        If Not addingNewLine Then
                            analysisFieldSelection.Update()
                        End If
                        AddLineMatch = True
                        FieldUpdated = True
                        Exit For
                    End If
                Next
                ' With no matching slot, a new line takes the field's DefaultSelection when one
                ' exists. Existing lines keep their stored value.
                If Not AddLineMatch Then
                    If addingNewLine Then
                        If Not analysisFieldSelection.DefaultSelection = "" Then
                            SetFieldValueToText(FieldName, analysisFieldSelection, analysisFieldSelection.DefaultSelection, DataErrorText)
                            AddLineMatch = True
                            FieldUpdated = True
                        End If
                    End If
                    If Not AddLineMatch Then
                        If analysisFieldSelection.SelectionMustAlwaysBeMade Then
                            ' The required check reads AnalysisFieldValue.TextValue whatever the
                            ' field type. The error is built up as a list, e.g. "Must set value
                            ' 'REGION', 'AREA'".
                            If analysisFieldSelection.AnalysisFieldValue.TextValue = "" Then
                                If DataErrorText = "" Then
                                    DataErrorText = "Must set value '" & FieldName & "'"
                                Else
                                    DataErrorText = DataErrorText & ", '" & FieldName & "'"
                                End If
                            End If
                        End If
                    End If
                End If
                ix += 1
            Next
        End If
        Return FieldUpdated
    End Function

    ''' <summary>
    ''' Returns the lookup text for one named field. For customer, supplier, resource and product
    ''' fields with DisplayAllSelectionsForLookup set, it hands off to that entity's own search.
    ''' Otherwise it builds a list of the field's allowed values and passes it to
    ''' SageLine200Lookup.DisplayList with the typed text.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal AnalysisFieldSelections As PCAnalysisFieldSelections, ByVal FieldName As String, ByVal TypedSoFar As String) As String

        Dim AnalysisFieldSelection As PCAnalysisFieldSelection
        ' note: If no entries, leave all blank.  if no List, leave value blank.
        Dim i As Long = 0
        Dim ValueList As String = ""
        Dim RetListPlusWhatIsTyped As String
        Dim FieldNameWithColons = ""

        ' Stays False and is passed to each entity search.
        Dim MustSelectFromList As Boolean = False
        Dim RetStrFromQuery As String = ""

        For Each AnalysisFieldSelection In AnalysisFieldSelections
            If UCase(AnalysisFieldSelection.AnalysisFieldName) = UCase(FieldName) Then

                Select Case AnalysisFieldSelection.AnalysisFieldType
                    Case PCAnalysisFieldTypeEnum.pcaftCustomer
                        FieldNameWithColons = FieldName & ":Select Customer"
                        If AnalysisFieldSelection.AnalysisField.DisplayAllSelectionsForLookup Then
                            RetStrFromQuery = Globals.acc.curDB.customer.SearchForTyedSoFar(MustSelectFromList, TypedSoFar, FieldNameWithColons, True, SageLine200Customer.custFilters.none)
                        Else
                            ValueList = GetFieldValueListToText(AnalysisFieldSelection)
                        End If
                    Case PCAnalysisFieldTypeEnum.pcaftSupplier
                        FieldNameWithColons = FieldName & ":Select Supplier"
                        If AnalysisFieldSelection.AnalysisField.DisplayAllSelectionsForLookup Then
                            RetStrFromQuery = Globals.acc.curDB.supplier.SearchForTyedSoFar(MustSelectFromList, TypedSoFar, FieldNameWithColons, True, False, False)
                        Else
                            ValueList = GetFieldValueListToText(AnalysisFieldSelection)
                        End If
                    Case PCAnalysisFieldTypeEnum.pcaftResource
                        FieldNameWithColons = FieldName & ":Select Resource"
                        If AnalysisFieldSelection.AnalysisField.DisplayAllSelectionsForLookup Then
                            RetStrFromQuery = Globals.acc.curDB.jobCosting.resource.SearchForTyedSoFarBySurnameForename(MustSelectFromList, TypedSoFar, FieldNameWithColons)
                        Else
                            ValueList = GetFieldValueListToText(AnalysisFieldSelection)
                        End If
                    Case PCAnalysisFieldTypeEnum.pcaftProduct
                        FieldNameWithColons = FieldName & ":Select Stock"
                        If AnalysisFieldSelection.AnalysisField.DisplayAllSelectionsForLookup Then
                            RetStrFromQuery = Globals.acc.curDB.stock.SearchForTyedSoFar(MustSelectFromList, TypedSoFar, FieldNameWithColons, True, False, False, False, AnalysisFieldSelection.AnalysisField.ProductGroupID)
                        Else
                            ValueList = GetFieldValueListToText(AnalysisFieldSelection)
                        End If

                    Case Else
                        ValueList = GetFieldValueListToText(AnalysisFieldSelection)
                        ' Other field types get a "!" prefix on their list header, unlike the
                        ' "FieldName:Select ..." headers above.
                        FieldNameWithColons = "!" & FieldName & ":"
                End Select

                ' An empty ValueList means either the entity search ran or the field has no
                ' active, listable values; in the second case RetStrFromQuery is still "" and so
                ' is the result.
                If ValueList = "" Then
                    RetListPlusWhatIsTyped = RetStrFromQuery
                Else
                    Dim stjl As New SageLine200Lookup
                    RetListPlusWhatIsTyped = Trim(stjl.DisplayList(FieldNameWithColons & "," & ValueList & "," _
                     , TypedSoFar, True, True))
                    ' Removes the trailing comma that DisplayList's result may end with, so the
                    ' caller gets a clean comma-separated list.
                    If Right(RetListPlusWhatIsTyped, 1) = "," Then _
                         RetListPlusWhatIsTyped = Left(RetListPlusWhatIsTyped, Len(RetListPlusWhatIsTyped) - 1)
                End If

                Exit For
            End If
            i = i + 1
        Next

        ' If no selection name matches FieldName, RetListPlusWhatIsTyped is never assigned and the
        ' String default, Nothing, is returned.
        Return RetListPlusWhatIsTyped
    End Function

    '        
    Public Function SearchForTyedSoFarPCProjectItem(ByVal PCProjectItemID As Long, ByVal FieldName As String, ByVal TypedSoFar As String) As String
        ' note: If no entries, leave all blank.  if no List, leave value blank.
        Dim RetListPlusWhatIsTyped As String
        ' Loads the project item by ID, normalises the field label and passes the item's
        ' selections to SearchForTyedSoFar. A missing item or an empty collection leaves the
        ' result as Nothing.
        Dim PCProjectItem As PCProjectItem = Sage.Accounting.ProjectCosting.PCProjectItemFactory.Factory.Fetch(PCProjectItemID)
        cleanFieldName(FieldName)
        If Not IsNothing(PCProjectItem) Then
            If Not PCProjectItem.AnalysisFieldSelections.IsEmpty Then
                RetListPlusWhatIsTyped = Me.SearchForTyedSoFar(PCProjectItem.AnalysisFieldSelections, FieldName, TypedSoFar)
            End If
        End If
        Return RetListPlusWhatIsTyped
    End Function
    ''' <summary>
    ''' Turns a displayed label back into a bare upper-case name through the ByRef argument:
    ''' "Region^*:" becomes "REGION". Only one trailing colon is removed, and "^" and "*" are
    ''' removed anywhere in the name.
    ''' </summary>
    Public Function cleanFieldName(ByRef FieldName As String)
        If Right(FieldName, 1) = ":" Then FieldName = Left(FieldName, Len(FieldName) - 1)
        FieldName = FieldName.Replace("^", "")
        FieldName = UCase(FieldName.Replace("*", ""))

    End Function
    Public Function GetFieldValueListToText(ByVal pcAnalysisFieldSelection As PCAnalysisFieldSelection) As String
        ' Fetches all values defined for this selection's analysis field by its database key. The
        ' two filters then restrict iteration to values that are both shown in lists and active.
        Dim AnalysisFieldValues As PCAnalysisFieldValues = PCAnalysisFieldValuesFactory.Factory.FetchWithAnalysisFieldID(pcAnalysisFieldSelection.AnalysisField.PrimaryKey.GetDbKey())
        Dim Retval As String = ""
        AnalysisFieldValues.Query.Filters.Add(New Sage.ObjectStore.Filter("ShowValueInList", True))
        AnalysisFieldValues.Query.Filters.Add(New Sage.ObjectStore.Filter("Active", True))

        For Each AnalysisFieldValue As PCAnalysisFieldValue In AnalysisFieldValues
            Dim ValTxt As String = AnalysisFieldValue.ValueAsText
            ' Pairs are separated by commas, so the result is a flat list of alternating code and
            ' name, e.g. "C1,Name1,C2,Name2".
            If Retval <> "" Then Retval &= ","
            Select Case pcAnalysisFieldSelection.AnalysisFieldType
                Case PCAnalysisFieldTypeEnum.pcaftCustomer
                    Retval &= ValTxt & "," & acc.curDB.customer.GetName(ValTxt)
                Case PCAnalysisFieldTypeEnum.pcaftSupplier
                    Retval &= ValTxt & "," & acc.curDB.supplier.GetName(ValTxt)
                Case PCAnalysisFieldTypeEnum.pcaftResource
                    ' Resource and other types have no name lookup; each value still gets an empty
                    ' name slot so the pairing holds, e.g. text values "A","B" give "A,,B,".
                    Retval &= ValTxt & ","
                Case PCAnalysisFieldTypeEnum.pcaftProduct
                    Retval &= ValTxt & "," & acc.curDB.stock.GetName(ValTxt)
                Case Else
                    Retval &= ValTxt & ","
            End Select
        Next
        Return Retval

    End Function
    ''' <summary>
    ''' Diagnostic form of getValuesFromLine. It writes every field in collection order without
    ''' separating required from optional, and can append type and attribute tags to each label. A
    ''' required list text field with default "X" would read "Region^: Text REQ =X LIST MUST".
    ''' </summary>
    Public Sub testgetAnalysisField(ByVal analysisFieldSelections As PCAnalysisFieldSelections, ByVal line As SageLine200ProjectTreeLine _
                                    , Optional ByVal showAttributes As Boolean = False)
        If Not analysisFieldSelections.IsEmpty Then
            Dim ix As Int64 = 0
            For Each analysisFieldSelection As PCAnalysisFieldSelection In analysisFieldSelections

                Dim xtraTxt = ""
                If showAttributes Then
                    xtraTxt = " " & GetFieldValueFieldType(analysisFieldSelection)
                    If analysisFieldSelection.SelectionMustAlwaysBeMade Then _
                        xtraTxt &= " REQ"
                    If Not analysisFieldSelection.DefaultSelection = "" Then xtraTxt &= " =" & analysisFieldSelection.DefaultSelection
                    If analysisFieldSelection.IgnoreAnalysisFieldValidation Then _
                        xtraTxt &= " IGN"
                    If analysisFieldSelection.MustSelectFromList Then _
                        xtraTxt &= " LIST"
                    If analysisFieldSelection.SelectionMustAlwaysBeMade Then _
                        xtraTxt &= " MUST"
                End If
                Dim SelectionMustAlwaysBeMade As String = ""
                If analysisFieldSelection.MustSelectFromList = True Then SelectionMustAlwaysBeMade = "^"
                line.PjAddL(ix) = analysisFieldSelection.AnalysisFieldName & SelectionMustAlwaysBeMade & ":" & xtraTxt
                line.PjAddV(ix) = GetFieldValueToText(analysisFieldSelection)
                ix += 1
                ' Stops once slots 0 to 30 are filled, the same limit as getValuesFromLine.
                If ix > 30 Then Exit For
            Next
        End If
    End Sub
    ''' <summary>
    ''' Short type tags used only by testgetAnalysisField's attribute text.
    ''' </summary>
    Public Function GetFieldValueFieldType(ByVal pcAnalysisFieldSelection As PCAnalysisFieldSelection) As String
        Select Case pcAnalysisFieldSelection.AnalysisFieldType
            Case PCAnalysisFieldTypeEnum.pcaftCustomer
                Return "Cust"
            Case PCAnalysisFieldTypeEnum.pcaftSupplier
                Return "Supp"
            Case PCAnalysisFieldTypeEnum.pcaftResource
                Return "Reso"
            Case PCAnalysisFieldTypeEnum.pcaftBoolean
                Return "YesNo"
            Case PCAnalysisFieldTypeEnum.pcaftDate
                Return "Date"
            Case PCAnalysisFieldTypeEnum.pcaftTime
                Return "Time"
            Case PCAnalysisFieldTypeEnum.pcaftText
                Return "Text"
            Case PCAnalysisFieldTypeEnum.pcaftProduct
                Return "Stk"
            Case PCAnalysisFieldTypeEnum.pcaftNumeric
                Return "Numeric"
            Case Else
                Return "Unknown"
        End Select
    End Function
    ''' <summary>
    ''' Produces the display text for a selection's current value. Account-style fields become
    ''' "code, name", and a blank value in any type comes back as "" rather than a separator or zero
    ''' time.
    ''' </summary>
    Public Function GetFieldValueToText(ByVal pcAnalysisFieldSelection As PCAnalysisFieldSelection) As String
        Select Case pcAnalysisFieldSelection.AnalysisFieldType
            Case PCAnalysisFieldTypeEnum.pcaftCustomer
                GetFieldValueToText = pcAnalysisFieldSelection.AnalysisFieldValue.SLCustomerAccountCode & ", " & pcAnalysisFieldSelection.AnalysisFieldValue.SLCustomerAccountName
                ' With no account set, code and name are both empty and the join gives just ", ",
                ' which is turned back into "".
                If GetFieldValueToText = ", " Then GetFieldValueToText = ""
            Case PCAnalysisFieldTypeEnum.pcaftSupplier
                GetFieldValueToText = pcAnalysisFieldSelection.AnalysisFieldValue.PLSupplierAccountCode & ", " & pcAnalysisFieldSelection.AnalysisFieldValue.PLSupplierAccountName
                If GetFieldValueToText = ", " Then GetFieldValueToText = ""
            Case PCAnalysisFieldTypeEnum.pcaftResource
                GetFieldValueToText = pcAnalysisFieldSelection.AnalysisFieldValue.TSHumanResourceWorksNumber & ", " & pcAnalysisFieldSelection.AnalysisFieldValue.TSHumanResourceName
                If GetFieldValueToText = ", " Then GetFieldValueToText = ""
            Case PCAnalysisFieldTypeEnum.pcaftBoolean
                ' A Yes/No field shows "YES" or blank, never "NO". SetFieldValueToText reads any
                ' text starting with "Y" back as True.
                If pcAnalysisFieldSelection.AnalysisFieldValue.YesNoValue Then
                    GetFieldValueToText = "YES"
                Else
                    GetFieldValueToText = ""
                End If
            Case PCAnalysisFieldTypeEnum.pcaftDate
                GetFieldValueToText = pcAnalysisFieldSelection.AnalysisFieldValue.DateValue
                ' Date and time values that read "00:00:00" as text are treated as unset and shown
                ' blank.
                If GetFieldValueToText = "00:00:00" Then GetFieldValueToText = ""
            Case PCAnalysisFieldTypeEnum.pcaftTime
                GetFieldValueToText = pcAnalysisFieldSelection.AnalysisFieldValue.TimeValueToDisplay
                If GetFieldValueToText = "00:00:00" Then GetFieldValueToText = ""
            Case PCAnalysisFieldTypeEnum.pcaftText
                GetFieldValueToText = pcAnalysisFieldSelection.AnalysisFieldValue.TextValue
            Case PCAnalysisFieldTypeEnum.pcaftProduct
                GetFieldValueToText = acc.curDB.stock.GetCodeAndNameByID(pcAnalysisFieldSelection.AnalysisFieldValue.StockItemID)
            Case PCAnalysisFieldTypeEnum.pcaftNumeric
                ' Numeric fields are always shown, so zero appears as "0" and not blank.
                GetFieldValueToText = CStr(pcAnalysisFieldSelection.AnalysisFieldValue.NumericValue)
            Case Else
                GetFieldValueToText = "Unknown Type"
        End Select

    End Function

    ''' <summary>
    ''' Writes text into a selection's value according to its field type. Lookup types are first
    ''' checked with the matching entity's validate call, which may write its own message to
    ''' DataErrorText. Any exception during conversion replaces DataErrorText with "Failed to
    ''' convert:" and the TypeTxt built for that case.
    ''' </summary>
    Public Function SetFieldValueToText(ByVal FieldName As String, ByVal pcAnalysisFieldSelection As PCAnalysisFieldSelection, ByVal valueToSet As String _
                                        , ByRef DataErrorText As String) As String
        Dim TypeTxt = ""
        Try
            Select Case pcAnalysisFieldSelection.AnalysisFieldType
                Case PCAnalysisFieldTypeEnum.pcaftCustomer
                    ' TypeTxt is built before any conversion so the catch block can name the
                    ' field, the raw value and the expected type.
                    TypeTxt = FieldName & " = '" & valueToSet & "' (DataType:CustomerList)"
                    ' The code is pulled from the value before the empty test, so the test and
                    ' validation both apply to the extracted text. An empty result leaves the
                    ' stored account unchanged.
                    Globals.Tools.Text.ExtractCodeIfNeedBe(valueToSet, ",")
                    If Not valueToSet = "" Then
                        If acc.curDB.customer.validate(valueToSet, _
                                DataErrorText, SageLine200Customer.custFilters.none) Then
                            pcAnalysisFieldSelection.AnalysisFieldValue.SLCustomerAccount = acc.curDB.customer.getObjByCode(valueToSet)
                        End If
                    End If
                Case PCAnalysisFieldTypeEnum.pcaftSupplier
                    TypeTxt = FieldName & " = '" & valueToSet & "' (DataType:SupplierList)"
                    Globals.Tools.Text.ExtractCodeIfNeedBe(valueToSet, ",")
                    If Not valueToSet = "" Then
                        If acc.curDB.supplier.validate(valueToSet, DataErrorText) Then
                            pcAnalysisFieldSelection.AnalysisFieldValue.PLSupplierAccount = acc.curDB.supplier.getObjByCode(valueToSet)
                        End If
                    End If
                Case PCAnalysisFieldTypeEnum.pcaftResource
                    TypeTxt = FieldName & " = '" & valueToSet & "' (DataType:ResourceList)"
                    Globals.Tools.Text.ExtractCodeIfNeedBe(valueToSet, ",")
                    If Not valueToSet = "" Then
                        If acc.curDB.jobCosting.resource.validateBySurnameForename(valueToSet, DataErrorText) Then
                            DataErrorText = "cannot set Resource, not implemented"
                        End If
                    End If
                Case PCAnalysisFieldTypeEnum.pcaftBoolean
                    TypeTxt = FieldName & " = '" & valueToSet & "' (DataType:YesNo)"
                    ' Only the first character is checked, ignoring case: "Yes", "y" or "Y1" set
                    ' True, and anything else, including "", sets False.
                    If UCase(Left(valueToSet, 1)) = "Y" Then
                        pcAnalysisFieldSelection.AnalysisFieldValue.YesNoValue = True
                    Else
                        pcAnalysisFieldSelection.AnalysisFieldValue.YesNoValue = False
                    End If
                Case PCAnalysisFieldTypeEnum.pcaftDate
                    TypeTxt = FieldName & " = '" & valueToSet & "' (DataType:Date)"
                    If Not valueToSet = "" Then
                        pcAnalysisFieldSelection.AnalysisFieldValue.DateValue = Globals.excelHelper.FuncConvertStringToDate(valueToSet)
                    End If
                Case PCAnalysisFieldTypeEnum.pcaftTime
                    TypeTxt = FieldName & " = '" & valueToSet & "' (DataType:Time)"
                    If Not valueToSet = "" Then
                        ' Val reads the leading number and ignores the rest, so "90 min" stores 90
                        ' and non-numeric text stores 0.
                        pcAnalysisFieldSelection.AnalysisFieldValue.TimeValue = CLng(Val(valueToSet))
                    End If
                Case PCAnalysisFieldTypeEnum.pcaftText
                    TypeTxt = FieldName & " = '" & valueToSet & "' (DataType:Text)"
                    ' Text is stored as given, so an empty value clears the field.
                    pcAnalysisFieldSelection.AnalysisFieldValue.TextValue = valueToSet
                Case PCAnalysisFieldTypeEnum.pcaftProduct
                    TypeTxt = FieldName & " = '" & valueToSet & "' (DataType:ProductList)"
                    Globals.Tools.Text.ExtractCodeIfNeedBe(valueToSet, ",")
                    If Not valueToSet = "" Then
                        If acc.curDB.stock.validate(valueToSet, DataErrorText) Then
                            pcAnalysisFieldSelection.AnalysisFieldValue.StockItem = acc.curDB.stock.getObjByCode(valueToSet, False)
                        End If
                    End If
                Case PCAnalysisFieldTypeEnum.pcaftNumeric
                    TypeTxt = FieldName & " = '" & valueToSet & "' (DataType:Numeric)"
                    ' An empty or non-numeric value converts to 0 through Val, e.g. "12.5kg"
                    ' stores 12.5 and "" stores 0.
                    pcAnalysisFieldSelection.AnalysisFieldValue.NumericValue = CDec(Val(valueToSet))
            End Select
        Catch ex As Exception
            ' This overwrites any earlier message in DataErrorText instead of appending to it.
            DataErrorText = "Failed to convert:" & TypeTxt
        End Try

    End Function
End Class
