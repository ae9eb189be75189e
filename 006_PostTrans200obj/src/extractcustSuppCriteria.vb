' Collects customer or supplier extract criteria and turns them into filters on Sage ledger
' queries. GetCrtieria runs first: it may switch to list mode by checking the sheet's code column;
' otherwise it shows the dialog, copies its controls into the public fields, resolves the entered
' codes to database keys and writes the filter line. applyFilterCustomers and applyFilterSuppliers
' then read those same fields, so they must be called on the same instance after GetCrtieria has
' filled it. A date condition of "None" and an empty text field both mean no filter.
Imports Sage.ObjectStore

'#############################
'Class to get Customer and Supplier criteria
'#############################

Public Class extractcustSuppCriteria
    ''' <summary>
    ''' Only indexes 1 to 20 are written and read, one per analysis code.
    ''' </summary>
    Public AnalValues(20) As String
    Public InpPriceBand As String = ""
    Public InpOrdVal As String = ""
    Public InpDiscGrp As String = ""
    Public InpHeadOffice As String = ""
    Public InpCurrency As String = ""
    ''' <summary>
    ''' Each DbKey holds the ID resolved in GetCrtieria from the text field of the same name; the
    ''' apply methods test the text but filter on the key.
    ''' </summary>
    Public InpPriceBandDbKey As Long = 0
    Public InpOrdValDbKey As Long = 0
    Public InpDiscGrpDbKey As Long = 0
    Public InpHeadOfficeDbKey As Long = 0
    Public InpCurrencyDbKey As Long = 0
    ''' <summary>
    ''' Each condition holds the operator text from the form and pairs with the InpDatPicker of the
    ''' same number; "None" skips that date filter.
    ''' </summary>
    Public InpDateCond1 As String = ""
    Public InpDateCond2 As String = ""
    Public InpDateCond3 As String = ""
    Public InpDateCond4 As String = ""
    Public InpDateCond5 As String = ""
    Public InpDatPicker1 As Date
    Public InpDatPicker2 As Date
    Public InpDatPicker3 As Date
    Public InpDatPicker4 As Date
    Public InpDatPicker5 As Date
    Public InpTermsNotAgreed As Boolean
    Public InpTermsAgreed As Boolean

    ''' <summary>
    ''' Set True after each dialog pass; if it is False at the check, the dialog is shown again.
    ''' </summary>
    Private dataEnteredIsValid As Boolean

    ''' <summary>
    ''' Maps operator text to a FilterOperator by numeric value: "&lt;" gives 2, "&gt;" gives 4, and
    ''' "=" or any other text gives 0.
    ''' </summary>
    Public Function getOperator(ByVal t As String) As Sage.Common.Data.FilterOperator
        Select Case t
            Case "<"
                Return CType(2, Sage.Common.Data.FilterOperator)
            Case ">"
                Return CType(4, Sage.Common.Data.FilterOperator)
            Case "="
                Return CType(0, Sage.Common.Data.FilterOperator)
            Case Else
                Return CType(0, Sage.Common.Data.FilterOperator)
        End Select
    End Function
    ''' <summary>
    ''' Appends one filter to recs.Query for each active criterion; filters already on the query are
    ''' kept.
    ''' </summary>
    Public Sub applyFilterCustomers(ByVal recs As Sage.Accounting.SalesLedger.Customers)
        ' An empty condition is not "None", so it still adds a filter, using operator 0 from
        ' getOperator.
        If Me.InpDateCond1 <> "None" Then
            recs.Query.Filters.Add(New Filter("AccountOpened", getOperator(Me.InpDateCond1), Me.InpDatPicker1))
        End If
        If Me.InpDateCond2 <> "None" Then
            recs.Query.Filters.Add(New Filter("LastCreditReview", getOperator(Me.InpDateCond2), Me.InpDatPicker2))
        End If
        If Me.InpDateCond3 <> "None" Then
            recs.Query.Filters.Add(New Filter("NextCreditReview", getOperator(Me.InpDateCond3), Me.InpDatPicker3))
        End If
        If Me.InpDateCond4 <> "None" Then
            recs.Query.Filters.Add(New Filter("ApplicationDate", getOperator(Me.InpDateCond4), Me.InpDatPicker4))
        End If
        If Me.InpDateCond5 <> "None" Then
            recs.Query.Filters.Add(New Filter("DateReceived", getOperator(Me.InpDateCond5), Me.InpDatPicker5))
        End If

        ' The filter uses whatever ID the lookup in GetCrtieria returned for this text, even if
        ' the code did not resolve.
        If Me.InpCurrency <> "" Then
            recs.Query.Filters.Add(New Filter("SYSCurrencyID", Me.InpCurrencyDbKey))
        End If
        If Me.InpPriceBand <> "" Then
            recs.Query.Filters.Add(New Filter("PriceBandID", Me.InpPriceBandDbKey))
        End If
        If Me.InpOrdVal <> "" Then
            recs.Query.Filters.Add(New Filter("OrderValueDiscountID", Me.InpOrdValDbKey))
        End If
        If Me.InpDiscGrp <> "" Then
            recs.Query.Filters.Add(New Filter("CustomerDiscountGroupID", Me.InpDiscGrpDbKey))
        End If
        If Me.InpHeadOffice <> "" Then
            recs.Query.Filters.Add(New Filter("AssociatedHeadOfficeAccountID", Me.InpHeadOfficeDbKey))
        End If
        ' When both boxes are ticked, either value matches, so no TermsAgreed filter is added.
        ' When neither is ticked, none is added either.
        If Me.InpTermsAgreed And Me.InpTermsNotAgreed Then
            'No action
        Else
            If Me.InpTermsAgreed Then
                recs.Query.Filters.Add(New Filter("TermsAgreed", 1))
            End If
            If Me.InpTermsNotAgreed Then
                recs.Query.Filters.Add(New Filter("TermsAgreed", 0))
            End If
        End If


        ' Builds the field name from the index, so i = 3 gives "AnalysisCode3". Blank entries and
        ' unset entries (Trim of Nothing is "") are skipped. Non-blank values are passed
        ' untrimmed.
        For i As Long = 1 To 20
            If Trim(Me.AnalValues(CInt(i))) <> "" Then
                recs.Query.Filters.Add(New Filter("AnalysisCode" & i, Me.AnalValues(CInt(i))))
            End If
        Next

    End Sub
    ''' <summary>
    ''' Same steps as applyFilterCustomers, but without price band, order value discount, discount
    ''' group and head office, which the supplier dialog hides.
    ''' </summary>
    Public Sub applyFilterSuppliers(ByVal recs As Sage.Accounting.PurchaseLedger.Suppliers)
        If Me.InpDateCond1 <> "None" Then
            recs.Query.Filters.Add(New Filter("AccountOpened", getOperator(Me.InpDateCond1), Me.InpDatPicker1))
        End If
        If Me.InpDateCond2 <> "None" Then
            recs.Query.Filters.Add(New Filter("LastCreditReview", getOperator(Me.InpDateCond2), Me.InpDatPicker2))
        End If
        If Me.InpDateCond3 <> "None" Then
            recs.Query.Filters.Add(New Filter("NextCreditReview", getOperator(Me.InpDateCond3), Me.InpDatPicker3))
        End If
        If Me.InpDateCond4 <> "None" Then
            recs.Query.Filters.Add(New Filter("ApplicationDate", getOperator(Me.InpDateCond4), Me.InpDatPicker4))
        End If
        If Me.InpDateCond5 <> "None" Then
            recs.Query.Filters.Add(New Filter("DateReceived", getOperator(Me.InpDateCond5), Me.InpDatPicker5))
        End If

        If Me.InpCurrency <> "" Then
            recs.Query.Filters.Add(New Filter("SYSCurrencyID", Me.InpCurrencyDbKey))
        End If
        If Me.InpTermsAgreed And Me.InpTermsNotAgreed Then
            'No action
        Else
            If Me.InpTermsAgreed Then
                recs.Query.Filters.Add(New Filter("TermsAgreed", 1))
            End If
            If Me.InpTermsNotAgreed Then
                recs.Query.Filters.Add(New Filter("TermsAgreed", 0))
            End If
        End If

        For i As Long = 1 To 20
            If Trim(Me.AnalValues(CInt(i))) <> "" Then
                recs.Query.Filters.Add(New Filter("AnalysisCode" & i, Me.AnalValues(CInt(i))))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns False only when the user cancels the dialog. List mode and no-filter templates both
    ''' return True. The ByRef flags pass the list-mode, add-to-existing and resize choices back to
    ''' the caller.
    ''' </summary>
    Public Function GetCrtieria(ByVal GetCustomer As Boolean, ByRef GetDataFromListFlg As Boolean, ByRef addToExistingData As Boolean, ByRef CheckResizeCols As Boolean) As Boolean
        Dim ret As Boolean = False

        'Ask if get all records or from list?
        Dim ColIndexTag As Long = templateStructure.tagDefinitions.GetTagColumnByID(6) 'tag 0006 - Code
        If ColIndexTag > 0 Then
            ' Only the first data row is checked. If it is blank, the question is skipped even
            ' when later rows hold codes.
            Dim tmpString As String = excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_DataStartRow, ColIndexTag)
            If tmpString <> "" Then
                If MsgBox("Get records according to the codes listed in column " & excelHelper.FuncGetColumnLetterFromNumber(ColIndexTag) & "?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, ApplicationName) = MsgBoxResult.Yes Then
                    ' Yes forces a fresh list-based extract and skips the dialog and the filter
                    ' line below.
                    GetDataFromListFlg = True
                    addToExistingData = False
                End If
            End If
        End If

        If GetDataFromListFlg = False Then
            If templateStructure.TemplateType_NoFilter = False Then
                Dim EOFText As String = templateStructure.RowGetEOFText
                Dim frm As New frmExtractCustSuppQuestion
                With frm
                    ' Shows the template's current filter text above the criteria.
                    .Label1.Text = templateStructure.filterDefinitions.GetWhereText
                    Dim i As Long
                    Dim tmpName As String
                    If GetCustomer = True Then
                        .Text = "Extract Customers - " & acc.curDB.getFormCaption
                        .CS = "C" 'Customer
                        .CSanal = "CustAnal"
                        ' Loads the 20 customer analysis captions into the form with empty values.
                        For i = 1 To 20
                            tmpName = acc.curDB.analysisCode.GetName(SageLine200analysisCode.classAreas.anCustomer, i)
                            .getSetAnal(i, "", False, tmpName)
                        Next
                    Else
                        'Supplier
                        .Text = "Extract Supplier - " & acc.curDB.getFormCaption
                        .CS = "S"
                        .CSanal = "SuppAnal"
                        ' Hides the customer-only criteria. Their fields are still read back
                        ' afterwards, but applyFilterSuppliers ignores them.
                        .Label14.Visible = False
                        .InpPriceBand.Visible = False
                        .Label13.Visible = False
                        .InpDiscGrp.Visible = False
                        .Label15.Visible = False
                        .InpOrdVal.Visible = False
                        .Label30.Visible = False
                        .InpHeadOffice.Visible = False
                        For i = 1 To 20
                            tmpName = acc.curDB.analysisCode.GetName(SageLine200analysisCode.classAreas.anSupplier, i)
                            .getSetAnal(i, "", False, tmpName)
                        Next
                    End If
                    ' Enabled on every call before the dialog is shown.
                    frm.Button2.Enabled = True 'allow get 'All Records'

Ask:
                    .ShowDialog()
                    CheckResizeCols = .CheckResizeCols.Checked
                    ' "#ADD" keeps the rows already extracted. "#CANCEL" returns False before any
                    ' criteria field is overwritten, so the previous criteria stay intact.
                    If .retOK = "#ADD" Then
                        addToExistingData = True
                    End If
                    If .retOK = "#CANCEL" Then Return ret
                    dataEnteredIsValid = True
                    ' Copies the 20 analysis entries from the form into AnalValues(1..20), which
                    ' the apply methods filter on.
                    For i = 1 To 20
                        Dim v As String = ""
                        .getSetAnal(i, v, False, "")
                        Me.AnalValues(CInt(i)) = v
                    Next
                    Me.InpDateCond1 = .InpDateCond1.Text
                    Me.InpDateCond2 = .InpDateCond2.Text
                    Me.InpDateCond3 = .InpDateCond3.Text
                    Me.InpDateCond4 = .InpDateCond4.Text
                    Me.InpDateCond5 = .InpDateCond5.Text
                    Me.InpDatPicker1 = .DateTimePicker1.Value
                    Me.InpDatPicker2 = .DateTimePicker2.Value
                    Me.InpDatPicker3 = .DateTimePicker3.Value
                    Me.InpDatPicker4 = .DateTimePicker4.Value
                    Me.InpDatPicker5 = .DateTimePicker5.Value

                    If dataEnteredIsValid = False Then
                        GoTo Ask
                    End If

                    ' Trimming turns a blank entry into "", which the apply methods treat as no
                    ' filter.
                    Me.InpPriceBand = Trim(.InpPriceBand.Text)
                    Me.InpOrdVal = Trim(.InpOrdVal.Text)
                    Me.InpDiscGrp = Trim(.InpDiscGrp.Text)
                    Me.InpHeadOffice = Trim(.InpHeadOffice.Text)
                    Me.InpCurrency = Trim(.InpCurrency.Text)

                    ' Runs before the ID lookups, so each lookup receives the value as adjusted by
                    ' ExtractCodeIfNeedBe with a comma separator.
                    Tools.Text.ExtractCodeIfNeedBe(Me.InpCurrency, ",")
                    Tools.Text.ExtractCodeIfNeedBe(Me.InpPriceBand, ",")
                    Tools.Text.ExtractCodeIfNeedBe(Me.InpOrdVal, ",")
                    Tools.Text.ExtractCodeIfNeedBe(Me.InpDiscGrp, ",")
                    Tools.Text.ExtractCodeIfNeedBe(Me.InpHeadOffice, ",")

                    ' Lookups run even for empty entries; those keys are never read because the
                    ' apply methods skip empty text.
                    Me.InpCurrencyDbKey = acc.curDB.currency.GetIDByName(Me.InpCurrency)
                    Me.InpPriceBandDbKey = acc.curDB.priceBook.lookup.priceBands.GetIDByPriceBandName(Me.InpPriceBand)
                    Me.InpOrdValDbKey = acc.curDB.priceBook.lookup.orderValueDiscounts.GetIDByName(Me.InpOrdVal)
                    Me.InpDiscGrpDbKey = acc.curDB.priceBook.lookup.groupDiscount.GetIDByName(Me.InpDiscGrp)
                    ' For suppliers the head office key keeps its previous value;
                    ' applyFilterSuppliers never reads it.
                    If GetCustomer = True Then
                        Me.InpHeadOfficeDbKey = acc.curDB.customer.getIDByCode(Me.InpHeadOffice)
                    End If

                    Me.InpTermsAgreed = .InpTermsAgreed.Checked
                    Me.InpTermsNotAgreed = .InpTermsNotAgreed.Checked

                End With
                frm = Nothing

            Else
                ' Templates without filters skip the dialog, so the criteria fields keep their
                ' previous values and column resizing is always requested.
                CheckResizeCols = True
            End If

            LastErrorPosition2 = "ButtonExtract stage 3"
            ' A fresh extract clears the stored primary key list; adding to existing data keeps it
            ' so earlier rows stay matched.
            If addToExistingData = False Then
                templateStructure.filterDefinitions.PrimaryKeyListClear()
            End If
            ' Runs after both the dialog path and the no-filter path, but not in list mode.
            templateStructure.filterDefinitions.WriteFilterLine(False, False)
        End If
        ret = True

        Return ret
    End Function

End Class
