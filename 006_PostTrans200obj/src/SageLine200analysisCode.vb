' Caches Sage 200 analysis-code definitions: each code's name, area, default value, overtype
' permission and allowed values. It uses them to label, validate, default and look up
' analysis-code cells. Each public lookup first calls LoadRecsIfNeedBe, which fills the shared
' recList dictionary from Sage only while that dictionary is empty, so ResetAllCache is how a
' reload is forced. Records are keyed by the area number followed by the two-digit code number.
' getKey builds this key for lookups and the loader builds the same string itself.
' SearchForTyedSoFar filters one code's values against typed text and shows a pick list, clearing
' the cache and searching again when the user asks for a refresh.
Option Explicit On
Public Class SageLine200analysisCode

    ''' <summary>
    ''' A lookup only finds a record when the value passed here equals the number
    ''' GetFriendlyClassNameToEnume gave that area at load time, because both halves of the cache
    ''' key are built from these numbers.
    ''' </summary>
    Public Enum classAreas 'these are the same as in Sage200 UI
        anCustomer = 0
        anSupplier = 1
        anSOPandInvModule = 3
        anPOPDocument = 4
        anStock = 5
        anStockBOM = 6
        anNominal = 7
        anStockTran = 56
    End Enum

    ''' <summary>
    ''' One analysis code as loaded from Sage; its recList holds the allowed values as keys, kept
    ''' sorted, so value lists and pick lists come out in key order.
    ''' </summary>
    Public Class SageLine200analCodeRec
        Public AnalysisCode_Number As Object = 0
        Public AreaNo As Object = 0
        Public Name As String = ""
        Public Area As String = ""
        Public defaultValue As String = ""
        Public AllowOvertype As Boolean = False
        Public recList As New SortedList(Of String, String) 'ValueOfAnalCode, Description

        ''' <summary>
        ''' Writes a header such as "Code:Customer:AnalysisCode3", then one indented line per entry
        ''' showing the entry's stored value rather than its key.
        ''' </summary>
        Public Function RecordToText() As String
            Dim str As String = "Code:" & Me.Area & ":AnalysisCode" & Me.AnalysisCode_Number & vbNewLine
            For Each zLine As KeyValuePair(Of String, String) In recList
                str = str & "   " & zLine.Value & vbNewLine
            Next
            Return str
        End Function

        ''' <summary>
        ''' Prefix, "Anal" and the unpadded number, e.g. customer code 3 gives "CuAnal3"; when
        ''' GetTagPrefix returns Nothing the result starts with "Anal".
        ''' </summary>
        Public Function GetTagName() As String
            Return GetTagPrefix() & "Anal" & AnalysisCode_Number
        End Function
        ''' <summary>
        ''' Wording used in the printed definitions. GetPickListOptions words the same rules for the
        ''' pick-list title.
        ''' </summary>
        Public Function GetOptions() As String
            Dim str As String
            If AllowOvertype = True Then
                str = "(Any value)"
            Else
                str = "(Value from list)"
            End If
            If defaultValue <> "" Then
                str = str & "  Default value:'" & defaultValue & "'"
            End If
            Return str
        End Function
        Public Function GetPickListOptions() As String
            Dim str As String
            If AllowOvertype = True Then
                str = "(Any value or from list)"
            Else
                str = "(Must be value from below)"
            End If
            If defaultValue <> "" Then
                str = str & "  Default value:'" & defaultValue & "'"
            End If
            Return str
        End Function

        ''' <summary>
        ''' vl starts as Nothing, which VB treats as equal to "", so the first key gets no leading
        ''' comma, and a code with no values returns Nothing.
        ''' </summary>
        Public Function GetValueList() As String
            Dim vl As String
            For Each zLine As KeyValuePair(Of String, String) In recList
                If vl = "" Then vl = vl & zLine.Key Else vl = vl & "," & zLine.Key
            Next
            Return vl
        End Function


        ''' <summary>
        ''' SOP/Invoice, POP document and stock transaction codes share the "TL" prefix, so their
        ''' tag names differ only by number; any other area gets Nothing.
        ''' </summary>
        Public Function GetTagPrefix() As String
            Select Case AreaNo
                Case Sage.Accounting.Common.AnalysisCodeArea.Customer
                    Return "Cu"
                Case Sage.Accounting.Common.AnalysisCodeArea.Supplier
                    Return "Su"
                Case Sage.Accounting.Common.AnalysisCodeArea.SOPandINV
                    Return "TL"
                Case Sage.Accounting.Common.AnalysisCodeArea.POPDocument
                    Return "TL"
                Case Sage.Accounting.Common.AnalysisCodeArea.StockItem
                    Return "St"
                Case Sage.Accounting.Common.AnalysisCodeArea.BillOfMaterials
                    Return "Sb"
                Case Sage.Accounting.Common.AnalysisCodeArea.Nominal
                    Return "Nm"
                Case Sage.Accounting.Common.AnalysisCodeArea.StockTransaction
                    Return "TL"
                Case Else
                    Return Nothing
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Shared cache of every loaded analysis code, keyed by the strings getKey builds; an empty
    ''' dictionary means nothing is loaded yet.
    ''' </summary>
    Public recList As New Dictionary(Of String, SageLine200analCodeRec)

    ''' <summary>
    ''' Friendly class names must match these strings exactly; any other name stays NotSet.
    ''' </summary>
    Function GetFriendlyClassNameToEnume(ByVal t As String) As Int64
        Dim areaNo As Int64 = Sage.Accounting.Common.AnalysisCodeArea.NotSet
        Select Case t
            Case "Customer"
                areaNo = Sage.Accounting.Common.AnalysisCodeArea.Customer
            Case "Supplier"
                areaNo = Sage.Accounting.Common.AnalysisCodeArea.Supplier
            Case "SOP Document"
                areaNo = Sage.Accounting.Common.AnalysisCodeArea.SOPandINV
            Case "POP Document"
                areaNo = Sage.Accounting.Common.AnalysisCodeArea.POPDocument
            Case "Stock Item"
                areaNo = Sage.Accounting.Common.AnalysisCodeArea.StockItem
            Case "Bill of Material"
                areaNo = Sage.Accounting.Common.AnalysisCodeArea.BillOfMaterials
            Case "Nominal Account"
                areaNo = Sage.Accounting.Common.AnalysisCodeArea.Nominal
            Case "Stock Tran"
                areaNo = Sage.Accounting.Common.AnalysisCodeArea.StockTransaction
        End Select
        Return areaNo
    End Function

    ''' <summary>
    ''' Writes analysis-code names into the PostTrans_TagExtra row for tags that have an Excel
    ''' column; only customer and supplier areas are handled, and other areas write nothing.
    ''' </summary>
    Sub writeColumnHeadings(area As classAreas)
        For Each col As KeyValuePair(Of Int64, zTag) In templateStructure.tagDefinitions.tagList
            With col.Value
                If .ExcelColumnNo > 0 Then
                    Select Case area
                        Case classAreas.anCustomer, classAreas.anSupplier
                            ' Tag IDs 107 to 126 give code numbers 1 to 20 by subtracting 106,
                            ' e.g. TagID 110 gives code 4; a code with no record shows "N/A"
                            ' instead of GetName's "#INVALID".
                            If .TagID > 106 And .TagID < 127 Then
                                Dim AnalNo As Int64 = .TagID - 106
                                Dim str As String = GetName(area, AnalNo)
                                If str = "#INVALID" Then str = "N/A"
                                excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_TagExtra, .ExcelColumnNo, str)
                            End If

                    End Select

                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Emptying the dictionary makes the next LoadRecsIfNeedBe call reload every definition from
    ''' Sage.
    ''' </summary>
    Public Sub ResetAllCache()
        recList.Clear()
    End Sub

    ''' <summary>
    ''' An empty cell is always valid, and a code with no loaded record is invalid. An overtype code
    ''' accepts any text; otherwise the text must be one of the record's listed values, e.g. "X"
    ''' against a list-only code with values A and B gives False.
    ''' </summary>
    Public Function validate(ByVal area As classAreas, ByVal AnalysisCodeNo As Int64, ByVal CellValue As String) As Boolean
        LoadRecsIfNeedBe()
        Dim local_Valid As Boolean = False
        If CellValue = "" Then
            local_Valid = True
        Else
            Dim kee As String = getKey(area, AnalysisCodeNo)
            If recList.ContainsKey(kee) Then
                With recList.Item(kee)
                    If Not IsNothing(recList.Item(kee)) Then
                        If .AllowOvertype = True Then
                            local_Valid = True
                        Else
                            local_Valid = .recList.ContainsKey(CellValue)
                        End If
                    End If
                End With
            Else

            End If
        End If

        Return local_Valid

    End Function

    ''' <summary>
    ''' Same rules as validate, but a failure also fills dataErrorText with the tag (Prefix, "Anal",
    ''' number) and the column letter; on success dataErrorText keeps whatever the caller passed in.
    ''' </summary>
    Function validateForAuto(ByVal area As classAreas, ByVal AnalysisCodeNo As Int64, ByVal CellValue As String, ByRef dataErrorText As String, ByVal Prefix As String, ByVal columnLetter As String) As Boolean
        LoadRecsIfNeedBe()
        Dim local_Valid As Boolean = False
        If CellValue = "" Then
            local_Valid = True
        Else
            Dim kee As String = getKey(area, AnalysisCodeNo)
            If recList.ContainsKey(kee) Then
                With recList.Item(kee)
                    If Not IsNothing(recList.Item(kee)) Then
                        If .AllowOvertype = True Then
                            local_Valid = True
                            Return local_Valid
                        Else
                            local_Valid = .recList.ContainsKey(CellValue)
                        End If
                    End If
                End With
            Else

            End If
        End If
        If Not local_Valid Then
            dataErrorText = "Invalid " & Prefix & "Anal" & AnalysisCodeNo & " in Column " & columnLetter & ". Use in cell searching to correct or [Setup] View >> Analaysis code menu option to view values"
        End If
        Return local_Valid

    End Function

    ''' <summary>
    ''' Returns the code's default value, or "" when the code has no record or no value was flagged
    ''' default.
    ''' </summary>
    Function getDefault(ByVal area As classAreas, ByVal AnalysisCodeNo As Int64, ByVal CellValue As String, ByRef DataErrorText As String) As String
        LoadRecsIfNeedBe()
        Dim local_defaultV As String = ""
        Dim kee As String = getKey(area, AnalysisCodeNo)
        If recList.ContainsKey(kee) Then
            With recList.Item(kee)
                local_defaultV = .defaultValue
            End With
        Else

        End If
        Return local_defaultV

    End Function

    ''' <summary>
    ''' Area number followed by the code number padded to two digits, e.g. area 3 code 5 gives "305"
    ''' and area 56 code 1 gives "5601"; the loader builds the same string, so the two must change
    ''' together.
    ''' </summary>
    Private Function getKey(ByVal area As classAreas, ByVal AnalysisCodeNo As Int64) As String
        Return area & Format(AnalysisCodeNo, "00")
    End Function

    ''' <summary>
    ''' Returns "#INVALID" when no record exists for this area and number.
    ''' </summary>
    Public Function GetName(ByVal area As classAreas, ByVal AnalysisCodeNo As Int64) As String
        Dim local_Name As String = "#INVALID"
        LoadRecsIfNeedBe()
        Dim kee As String = getKey(area, AnalysisCodeNo)
        If recList.ContainsKey(kee) Then
            With recList.Item(kee)
                If Not IsNothing(recList.Item(kee)) Then
                    local_Name = .Name
                End If
            End With
        Else

        End If
        Return local_Name

    End Function

    ''' <summary>
    ''' Areas are appended in this fixed order whatever order the dictionary holds them in; the
    ''' function returns True in every case.
    ''' </summary>
    Public Function GetDefinitions(ByRef result As Text.StringBuilder) As Boolean
        LoadRecsIfNeedBe()
        GetDefinitionsForArea(result, classAreas.anCustomer)
        GetDefinitionsForArea(result, classAreas.anSupplier)
        GetDefinitionsForArea(result, classAreas.anStock)
        GetDefinitionsForArea(result, classAreas.anNominal)
        GetDefinitionsForArea(result, classAreas.anStockBOM)
        GetDefinitionsForArea(result, classAreas.anSOPandInvModule)
        GetDefinitionsForArea(result, classAreas.anPOPDocument)
        GetDefinitionsForArea(result, classAreas.anStockTran)
        Return True

    End Function

    ''' <summary>
    ''' Scans the whole cache once per area. When the area name changes it writes a blank line and
    ''' the name, then each code's tag, name, rule wording and values, e.g. "  CuAnal1 = 'Region'
    ''' (Value from list)".
    ''' </summary>
    Private Function GetDefinitionsForArea(ByRef result As Text.StringBuilder, ByVal area As classAreas) As Boolean
        Dim l As String = ""
        For Each col As KeyValuePair(Of String, SageLine200analCodeRec) In recList
            With col.Value
                If .AreaNo = area Then
                    If l <> .Area Then
                        result.AppendLine("")
                        result.AppendLine(.Area)
                        l = .Area
                    End If
                    result.AppendLine("  " & .GetTagName & " = '" & .Name & "'  " & .GetOptions)
                    result.AppendLine("     Values:" & .GetValueList())
                End If
            End With
        Next
        Return True

    End Function

    ''' <summary>
    ''' Finds the values of one analysis code that match typed text. A single match is returned
    ''' without any dialog, no match returns "", and several matches open a two-column list whose
    ''' confirmed choice is returned.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal area As classAreas, ByVal AnalysisCodeNo As Int64, ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String) As String
        Dim local_Code As String = ""

        Dim lastSQL As String = ""

        Dim ShowEveryThing As Boolean = False
        Dim ShowReallyEverything As Boolean = False
        settings.ShouldDoAFullNameSearch(TyedSoFar, ShowEveryThing, ShowReallyEverything)

        ' Nothing typed returns "" at once, unless ShowEveryThing is left True after
        ' settings.ShouldDoAFullNameSearch, in which case every value is listed.
        If TyedSoFar = "" And ShowEveryThing = False Then Return local_Code

        Dim refreshing As Boolean
        ' The body repeats only when the dialog reports a refresh; the cache is then cleared, so
        ' the next pass reloads from Sage and rebuilds the list for the same typed text.
        Do
            refreshing = False

            LoadRecsIfNeedBe()
            Dim frmC As New frmDisplayList2Col

            frmC.ListViewBox.Items.Clear()
            Dim newItem As System.Windows.Forms.ListViewItem

            Dim searchFor As String = ""
            Dim searchAgainst As String = ""

            Dim FoundCount As Int64 = 0
            Dim FoundSingleValue As String = ""

            Dim TyedLen As Integer = Len(TyedSoFar)
            Dim TyedSoFar2 As String = UCase(TyedSoFar)

            Dim kee As String = getKey(area, AnalysisCodeNo)
            If recList.ContainsKey(kee) Then
                With recList.Item(kee)
                    If Not IsNothing(recList.Item(kee)) Then

                        ' Dialog title is the code name plus its pick-list wording, e.g. "Select
                        ' 'Region' (Must be value from below)".
                        lastSQL = "Select '" & .Name & "' " & .GetPickListOptions()

                        For Each col As KeyValuePair(Of String, String) In .recList

                            searchFor = ""
                            searchAgainst = col.Key

                            Dim foundRowOK_BySearch As Boolean = False

                            If ShowEveryThing Then
                                foundRowOK_BySearch = True
                            Else
                                ' Matches a key that starts with the upper-cased text or contains
                                ' it ignoring case, e.g. typed "no" finds both "North" and "SNOW";
                                ' the first match is pre-selected and kept as the single-value
                                ' answer.
                                If Left(col.Key, TyedLen) = TyedSoFar2 Or InStr(UCase(searchAgainst), TyedSoFar2, CompareMethod.Text) > 0 Then
                                    foundRowOK_BySearch = True
                                End If
                            End If

                            If foundRowOK_BySearch Then
                                If FoundCount = 0 Then
                                    FoundSingleValue = col.Key
                                End If
                                newItem = New System.Windows.Forms.ListViewItem
                                newItem.Text = col.Key

                                If FoundCount = 0 Then newItem.Selected = True
                                ' The second column repeats the value key.
                                newItem.SubItems.Add(searchAgainst)
                                frmC.ListViewBox.Items.Add(newItem)
                                FoundCount = FoundCount + 1
                            End If

                        Next
                    End If
                End With
            Else

            End If

            If FoundCount = 1 Then
                local_Code = FoundSingleValue
            ElseIf FoundCount > 0 Then

                frmC.Text = lastSQL
                frmC.SetColWidth(0, "Code", 1110)
                frmC.enableRefresh()
                Dim result As System.Windows.Forms.DialogResult
                result = frmC.ShowDialog()
                If frmC.retRefresh = True Then
                    refreshing = True
                    ResetAllCache()
                Else
                    If frmC.retOk Then local_Code = frmC.ret_Code
                End If
            Else

            End If
            ' A form is created on every pass and disposed here whether or not it was shown.
            frmC.Dispose()
            frmC = Nothing
        Loop While refreshing = True

        Return local_Code

    End Function

    ''' <summary>
    ''' Reloads only when the cache is empty, so if Sage returns no mappings every later lookup
    ''' queries Sage again.
    ''' </summary>
    Private Sub LoadRecsIfNeedBe()


        If recList.Count > 0 Then Exit Sub
        If DebugTimings Then LogStart()
        Dim CountLoaded As Int64 = 0

        Dim anv As New Sage.Accounting.Common.AnalysisCodeMappingViews
        For Each an As Sage.Accounting.Common.AnalysisCodeMappingView In anv
            Dim areaName As String = ""
            Dim name As String = ""
            Dim anNumber As Int64 = 0
            Dim EditMode As Boolean = False

            areaName = an.FriendlyClassName
            name = an.Name
            ' The code number comes from the mapping's property name, extracted by
            ' Tools.Text.ExtractNumbers.
            anNumber = Tools.Text.ExtractNumbers(an.PropertyName, 0, 0, 0)
            EditMode = an.TransactionMode <> Sage.ObjectStore.TransactionMode.None

            Dim areaId As Int64 = GetFriendlyClassNameToEnume(areaName)

            Dim SageLine200analCodeRec As New SageLine200analCodeRec
            With SageLine200analCodeRec
                .Name = name
                .AnalysisCode_Number = anNumber
                .Area = areaName
                .AllowOvertype = an.AllowOvertype
                .AreaNo = GetFriendlyClassNameToEnume(areaName)
                Debug.Print(areaName & " " & anNumber & " " & name)
                For Each am As Sage.Accounting.Common.AnalysisCodeValue In an.AnalysisCodeObject.Values
                    ' If several values are flagged default, the last one read wins; a repeated
                    ' value is stored once, with 1 as its description.
                    If am.IsDefault Then .defaultValue = am.Value
                    If Not .recList.ContainsKey(am.Value) Then .recList.Add(am.Value, 1)
                Next
            End With
            ' Built the same way as getKey; when two mappings give the same key the first is kept,
            ' though CountLoaded counts both.
            Dim kee As String = areaId & (Format(anNumber, "00"))
            If Not recList.ContainsKey(kee) Then recList.Add(kee, SageLine200analCodeRec)
            CountLoaded = CountLoaded + 1
        Next
        If DebugTimings Then LogEnd("Analysis Codes:" & CountLoaded, False)
    End Sub

End Class
