''' <summary>
''' Keeps Sage 200 tax codes in an in-memory dictionary keyed by code, and answers validation, rate,
''' name, id and lookup queries from it. Each query first calls LoadRecsIfNeedBe, which reads every
''' tax code from the Sage factory only while the dictionary is empty and also records each code
''' against its SYSTaxRate id in idIndex. ResetAllCache clears both stores so the next query reloads
''' them. SearchForTyedSoFar filters codes by typed text and either returns a single match directly
''' or shows a two-column pick list, reloading and repeating when the user asks for a refresh.
''' calculateInclusiveVAT and getObjByCode do not touch the cache.
''' </summary>
Public Class SageLine200vat
    Public defaults As New SageLine200Def
    Public Class SageLine200Def
    End Class

    Public Class SageLine50vatRec
        Public Code As String = ""
        Public Name As String = ""
        Public InputNominalAccount As String = ""
        Public OutputNominalAccount As String = ""
        Public taxRate As Double = 0.0
        Public ECTerms As String = ""
    End Class
    ''' <summary>
    ''' Keyed by the code text with the default case-sensitive comparer; when codes repeat, the
    ''' first record read is the one kept.
    ''' </summary>
    Public list As New Dictionary(Of String, SageLine50vatRec)
    ''' <summary>
    ''' Filled alongside list with each code's SYSTaxRate, and read by GetIdByCode and
    ''' GetCodeAndNameByID.
    ''' </summary>
    Private idIndex As New storeLongIndex
    Public Sub ResetAllCache()
        ' An empty list is what tells LoadRecsIfNeedBe to reload, so clearing it forces a fresh
        ' read on the next query.
        list.Clear()
        idIndex.ResetAllCache()
    End Sub

    ''' <summary>
    ''' On a miss, DataErrorText is overwritten with a message listing every cached code in
    ''' dictionary order, e.g. "...Valid codes are:T0, T1".
    ''' </summary>
    Public Function validate(ByVal CellValue As String, ByRef DataErrorText As String) As Boolean
        Dim ret As Boolean
        LoadRecsIfNeedBe()
        ret = list.ContainsKey(CellValue)
        If Not ret Then
            DataErrorText = "TAX Code is invalid.  Valid codes are:"
            Dim lp As Long = 0
            For Each item As KeyValuePair(Of String, SageLine50vatRec) In list
                If lp > 0 Then
                    DataErrorText &= ", " & item.Key
                Else
                    DataErrorText &= item.Key
                End If
                lp += 1
            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The net amount is rounded to pennies first and the tax is the rounded remainder: 120 at 20
    ''' gives 120 / 1.2 = 100.00, so the result is 20.00. A zero rate returns 0.
    ''' </summary>
    Public Function calculateInclusiveVAT(ByVal TotalInclusiveValue As Double, ByVal TaxRatePercent As Double) As Double
        If TaxRatePercent <> 0 Then
            calculateInclusiveVAT = Math.Round(TotalInclusiveValue - Math.Round((TotalInclusiveValue / (1 + (TaxRatePercent / 100))), 2), 2)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Queries Sage directly with a Code filter instead of using the cache, and returns the first
    ''' result.
    ''' </summary>
    Public Function getObjByCode(ByVal code As String) As Sage.Accounting.TaxModule.TaxCode
        Dim objs = Sage.Accounting.TaxModule.TaxCodesFactory.Factory.CreateNew()
        objs.Query.Filters.Add(New Sage.ObjectStore.Filter("Code", code))
        Return objs.First
    End Function

    Private Sub LoadRecsIfNeedBe()
        ' If Sage returns no tax codes, the list stays empty and every later query reads Sage
        ' again.
        If list.Count > 0 Then Exit Sub
        If Globals.DebugTimings Then Globals.LogStart()
        Dim lp As Long = 0
        Dim objs = Sage.Accounting.TaxModule.TaxCodesFactory.Factory.CreateNew()
        For Each path As Sage.Accounting.TaxModule.TaxCode In objs
            Dim r1 As New SageLine50vatRec
            With r1
                .Code = CStr(path.Code)
                .Name = path.Name
                .InputNominalAccount = path.InputNominalCode.Reference
                .OutputNominalAccount = path.OutputNominalCode.Reference
                .taxRate = Convert.ToDouble(path.TaxRate)
                .ECTerms = CStr(path.ECTerms)
            End With
            If Not list.ContainsKey(CStr(path.Code)) Then
                list.Add(CStr(path.Code), r1)
            End If
            ' idIndex receives every record, including codes already in list.
            idIndex.add(path.SYSTaxRate, CStr(path.Code))
            lp += 1
        Next
        If Globals.DebugTimings Then Globals.LogEnd("VAT codes:" & lp, False)
    End Sub

    ''' <summary>
    ''' Returns -1 for an empty or unknown code so callers can tell it apart from a real zero rate;
    ''' with devideBy100 a stored 20 comes back as 0.2.
    ''' </summary>
    Public Function GetVATRate(ByVal Code As String, Optional ByVal devideBy100 As Boolean = False) As Double
        Dim ret As Double = -1
        If Code = "" Then
            Return ret
        End If
        LoadRecsIfNeedBe()
        If list.ContainsKey(Code) Then
            Dim Rec As SageLine50vatRec = list(Code)
            If Not IsNothing(Rec) Then
                ret = Rec.taxRate
                If ret <> 0 And devideBy100 Then
                    ret = ret / 100
                End If
            End If
        End If
        GetVATRate = ret
    End Function
    ''' <summary>
    ''' Returns 0 for an empty or unknown code, because Exit Function leaves the Long result at its
    ''' default.
    ''' </summary>
    Public Function GetIdByCode(ByVal Code As String) As Long
        Dim ret As Long = 0
        If Code = "" Then
            Exit Function
        End If
        LoadRecsIfNeedBe()
        If list.ContainsKey(Code) Then
            Dim Rec As SageLine50vatRec = list(Code)
            If Not IsNothing(Rec) Then
                ret = idIndex.GetIDbyCode(Code)
            End If
        End If
        GetIdByCode = ret
    End Function

    ''' <summary>
    ''' Returns "#INVALID" for an empty or unknown code.
    ''' </summary>
    Public Function GetName(ByVal Code As String) As String
        Dim ret As String = "#INVALID"
        If Code = "" Then
            Return ret
        End If
        LoadRecsIfNeedBe()
        If list.ContainsKey(Code) Then
            Dim Rec As SageLine50vatRec = list(Code)
            If Not IsNothing(Rec) Then
                ret = Rec.Name
            End If
        End If
        GetName = ret
    End Function

    ''' <summary>
    ''' Returns "Code,Name" with no space after the comma, or "#INVALID" when idIndex has no code
    ''' for the id or the code is no longer in list.
    ''' </summary>
    Public Function GetCodeAndNameByID(ID) As String

        LoadRecsIfNeedBe()

        Dim ret As String = "#INVALID"
        Dim Code As String
        Code = idIndex.GetCode(ID)
        If Code <> "#INVALID" Then
            If list.ContainsKey(Code) Then
                ret = Code & "," & list(Code).Name
            End If
        End If
        GetCodeAndNameByID = ret
    End Function

    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal filterECVAT As Boolean = False, Optional returnForPurchase As Boolean = False, Optional ByVal addNoneOption As Boolean = False) As String
        Dim ret As String = ""
        Dim noTaxContent As String = "No Tax Content"
        Dim FiletrOnNameText As Boolean = False
        Dim ReverseSearch As Boolean = False
        ' ShouldDoAFullNameSearch may change FiletrOnNameText by reference; when it is set, every
        ' code counts as a match whatever was typed.
        Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, FiletrOnNameText, ReverseSearch)
        ' Empty text without a name search returns "" and shows nothing.
        If TyedSoFar = "" And Not FiletrOnNameText Then Return ret
        ' The loop runs again only after the dialog's refresh, which clears the cache.
        Do
            LoadRecsIfNeedBe()
            Using frmDisplayList As New frmDisplayList2Col
            With frmDisplayList
                .ListViewBox.Items.Clear()
                Dim lvi As System.Windows.Forms.ListViewItem
                'Marshal this into the listview
                Dim key1 As String = ""
                Dim Name1 As String = ""
                Dim FoundLp As Long = 0
                Dim firstItem As String = ""
                Dim Code As String
                Dim Name As String
                Dim isAMatch As Boolean
                Dim FilterOK As Boolean
                Dim tsLen As Integer = Len(TyedSoFar)
                Dim tsUCase As String = UCase(TyedSoFar)
                If addNoneOption Then
                    firstItem = "None"
                    lvi = New System.Windows.Forms.ListViewItem
                    lvi.Text = "None"
                    lvi.SubItems.Add(noTaxContent)
                    If FoundLp < 1 Then
                        lvi.Selected = True
                    End If
                    .ListViewBox.Items.Add(lvi)
                    ' "None" counts as a match only when the text starts with N. Otherwise the
                    ' first real match replaces firstItem, so a single real match is returned
                    ' directly even though "None" is listed.
                    If UCase(TyedSoFar).StartsWith("N") Then FoundLp = 1
                End If
                For Each itm As KeyValuePair(Of String, SageLine50vatRec) In list
                    Code = ""
                    isAMatch = False
                    FilterOK = False
                    Name = itm.Value.Name
                    If FiletrOnNameText Then
                        isAMatch = True
                    Else
                        Code = itm.Key
                        ' A code matches when it starts with the upper-cased typed text, equals
                        ' "T" plus that text, or its name contains the text in any case; typing
                        ' "1" matches "1A" and "T1".
                        If Left(Code, tsLen) = tsUCase Or Code = "T" & tsUCase Or InStr(UCase(Name), tsUCase, CompareMethod.Text) > 0 Then
                            isAMatch = True
                        End If
                    End If
                    If filterECVAT Then
                        If isAMatch Then
                            If returnForPurchase Then
                                ' With the EC filter, purchases need an output nominal account and
                                ' sales need an input one.
                                FilterOK = (itm.Value.OutputNominalAccount <> "")
                            Else
                                FilterOK = (itm.Value.InputNominalAccount <> "")
                            End If
                        End If
                    Else
                        FilterOK = True
                    End If
                    If isAMatch And FilterOK Then
                        If FoundLp < 1 Then
                            firstItem = itm.Key
                        End If
                        lvi = New System.Windows.Forms.ListViewItem
                        lvi.Text = itm.Key
                        lvi.SubItems.Add(Name)
                        If FoundLp < 1 Then
                            lvi.Selected = True
                        End If
                        .ListViewBox.Items.Add(lvi)
                        FoundLp += 1
                    End If
                Next
                ' With exactly one match no dialog is shown; andReturnCommaName gives "Code, Name"
                ' with a space.
                If FoundLp = 1 Then
                    'We have a unique match
                    If andReturnCommaName Then
                        If addNoneOption And firstItem = "None" Then
                            ret = firstItem & ", " & noTaxContent
                        Else
                            ret = firstItem & ", " & GetName(firstItem)
                        End If
                    Else
                        ret = firstItem
                    End If
                    Exit Do
                ElseIf FoundLp > 0 Then
                    .Text = WindowTitle
                    .enableRefresh()
                    Dim DRet As System.Windows.Forms.DialogResult
                    DRet = .ShowDialog()
                    ' Without a refresh, OK returns the chosen code and cancel leaves ret as "";
                    ' with a refresh the loop rebuilds the list from reloaded records.
                    If Not .retRefresh Then
                        If .retOk Then
                            ret = .ret_Code
                            If addNoneOption And ret = "None" Then
                                ret = ret & ", " & noTaxContent
                            Else
                                If andReturnCommaName Then
                                    ret = ret & ", " & GetName(ret)
                                End If
                            End If
                        End If
                        Exit Do
                    End If
                    ResetAllCache()
                Else
                    'We have No match
                    Exit Do
                End If
            End With
            End Using
        Loop
        SearchForTyedSoFar = ret
    End Function

    Public Function RecordToText(ByVal Code As String) As String
        Dim ret As String = ""
        If Code = "" Then
            Return ret
        End If
        LoadRecsIfNeedBe()
        ' The dictionary is indexed directly, so an unknown code raises KeyNotFoundException
        ' instead of returning empty text.
        Dim Rec As SageLine50vatRec = list(Code)
        If Not IsNothing(Rec) Then
            ret = "Code:" & Rec.Code & ", " & Rec.Name & vbCrLf
            ret &= "InputNominalAccount:" & Rec.InputNominalAccount & vbCrLf
            ret &= "OutputNominalAccount:" & Rec.OutputNominalAccount & vbCrLf
            ret &= "taxRate:" & Rec.taxRate & vbCrLf
            ret &= "ECTerms:" & Rec.ECTerms & vbCrLf
        End If
        RecordToText = ret
    End Function
End Class
