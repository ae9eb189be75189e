' Checks one imported spreadsheet cell against the rules of its template tag and tells the user
' about any failure. validate reads the cell text for the current template row and trims it to its
' leading code. It then picks a check from the tag's conversion type: either a lookup against the
' current company's ledger tables in acc.curDB, or a match against the tag's own comma-separated
' list. When a check fails, the cell is selected and a critical message names its column and row.
' GetCodeDescriptionFromTag links a tag ID to the description lookup inherited from
' zLookupCommonCode.
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Exceptions.Common
Imports Sage.Accounting.Financials
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Accounting.Exceptions.Financials


Partial Public Class SageLine200Lookup
    Inherits zLookupCommonCode


    ''' <summary>
    ''' Returns True when the current row's value for tag is acceptable. On False the user has
    ''' already been shown a message, so callers do not need to report it again.
    ''' </summary>
    Public Function validate(tag As zTag) As Boolean 'refers to sage only
        Dim s As String = templateStructure.TagRowImportGetString(tag, False, False)
        Dim err As String = ""
        Dim retVal As Boolean = False
        ' A comma is appended so the text always contains the "," separator given to ExtractCode,
        ' even when the cell holds a single code with no comma.
        s = Tools.Text.ExtractCode(s & ",", False, ",")
        Dim clist As String = tag.ConversionList
        ' The first code of the conversion list is used as the column heading in the
        ' StringPairList error message.
        Dim ExcelHeading As String = Tools.Text.ExtractCode(clist)
        Select Case tag.ConID
            Case zTag.conversionType.Lookup, zTag.conversionType.LookupBlank
                ' For LookupBlank, an empty or all-space cell passes at once, with no lookup and
                ' no message. A LookupBlank cell with content goes through the same lookup as
                ' Lookup.
                If tag.ConID = zTag.conversionType.LookupBlank Then
                    If Trim(s) = "" Then
                        If tag.DefaultValue <> "" Then
                            s = tag.DefaultValue
                        End If
                        retVal = True
                        Return retVal
                    End If
                End If
                ' The list is upper-cased before matching, so "nom", "Nom" and "NOM" all reach the
                ' NOM case.
                clist = UCase(clist)
                Select Case clist
                    Case "CC"
                        ' Each lookup passes err in so the validator can supply its own message;
                        ' if err is still empty afterwards, a generic one is built at the end.
                        retVal = acc.curDB.gl.lookup.costCentre.validate(s, err, False)
                    Case "DEP"
                        retVal = acc.curDB.gl.lookup.department.validate(s, err, False)


                    Case "NOM"
                        ' NOM passes none for both the account type and the major type filters;
                        ' each NOM variant below narrows by one filter while the other stays none.
                        retVal = acc.curDB.gl.validate(s, err, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.none, True)
                    Case "NOMexp"
                        retVal = acc.curDB.gl.validate(s, err, SageLine200gl.NominalTypeEnum.Expense, SageLine200gl.NominalMajTypeEnum.none, True)
                    Case "NOMinc"
                        retVal = acc.curDB.gl.validate(s, err, SageLine200gl.NominalTypeEnum.Income, SageLine200gl.NominalMajTypeEnum.none, True)

                    Case "NOMpl"
                        retVal = acc.curDB.gl.validate(s, err, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.PL, True)
                    Case "NOMbal"
                        retVal = acc.curDB.gl.validate(s, err, SageLine200gl.NominalTypeEnum.none, SageLine200gl.NominalMajTypeEnum.Bal, True)

                    Case "Cur"
                        retVal = acc.curDB.currency.validate(s, err)
                    Case "Tax"
                        retVal = acc.curDB.vat.validate(s, err)

                    Case "Cust"
                        retVal = acc.curDB.customer.validate(s, err)
                        'compnay or HO
                    Case "CustHead"
                        retVal = acc.curDB.customer.validate(s, err, SageLine200Customer.custFilters.headOffice)
                    Case "Supp"
                        retVal = acc.curDB.supplier.validate(s, err)
                    Case "Stock"
                        retVal = acc.curDB.stock.validate(s, err)
                    Case "Loc"
                        retVal = acc.curDB.stock.lookup.location.validate(s, err, False)
                    Case "Role"
                        retVal = acc.curDB.custsuppLookup.roleCategory.validate(s, err)
                    Case "Country"
                        retVal = acc.curDB.lookup.countryCode.validate(s, err, False)
                    Case "Bureau"
                        retVal = acc.curDB.custsuppLookup.bureau.validate(s, err)
                    Case "FinanceCharges"
                        retVal = acc.curDB.custsuppLookup.financeCharges.validate(s, err)
                    Case "CreditPositions"
                        retVal = acc.curDB.custsuppLookup.creditPositions.validate(s, err)
                    Case "OrderValueDiscounts"
                        retVal = acc.curDB.priceBook.lookup.orderValueDiscounts.validate(s, err, False)
                    Case "DiscountGroups"
                        retVal = acc.curDB.priceBook.lookup.groupDiscount.validate(s, err, False)
                    Case "PriceBands"
                        retVal = acc.curDB.priceBook.lookup.priceBands.validate(s, err)
                    Case "BankAccount"
                        retVal = acc.curDB.gl.lookup.bankAccount.validate(s, err, False)
                    Case "UOM"
                        retVal = acc.curDB.stock.lookup.UOM.validate(s, err)
                    Case "StockGroup"
                        retVal = acc.curDB.stock.lookup.stockGroup.validate(s, err, False)
                    Case "DocInvoice"
                        ' The document layout cases differ only in the SageLine200docType given to
                        ' validateByName.
                        Dim docName As Sage200lookup.SageLine200DocumentLayout.SageLine200docType = Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SIN
                        retVal = acc.curDB.lookup.docLayout.validateByName(s, err, docName)
                    Case "DocCredit"
                        Dim docName As Sage200lookup.SageLine200DocumentLayout.SageLine200docType = Sage200lookup.SageLine200DocumentLayout.SageLine200docType.SLCredit
                        retVal = acc.curDB.lookup.docLayout.validateByName(s, err, docName)
                    Case "DocStatement"
                        Dim docName As Sage200lookup.SageLine200DocumentLayout.SageLine200docType = Sage200lookup.SageLine200DocumentLayout.SageLine200docType.statement
                        retVal = acc.curDB.lookup.docLayout.validateByName(s, err, docName)
                    Case "NomReportCat"
                    Case "CustomerSaluation"
                        retVal = acc.curDB.custsuppLookup.contactSaluatation.validate(s, err)
                    Case "PayGroup"
                        retVal = acc.curDB.custsuppLookup.payGroup.validate(s, err, False)
                    Case "FactorHouse"
                        retVal = acc.curDB.custsuppLookup.factorHouse.validate(s, err)
                    Case "WOCategory"
                        retVal = acc.curDB.stock.lookup.adjWOcategories.validate(s, err)
                    Case "PaymentMethod"
                        retVal = acc.curDB.lookup.SopPaymentMethod.validate(s, err)
                    Case "SOPAddCharge"
                        retVal = acc.curDB.stock.lookup.SOPaddCharge.validate(s, err, False)
                    Case "MANBOMCODE"
                        retVal = acc.curDB.manufacturing.bom.validate(s, err)
                    Case Else
                        ' Analysis-code names are eight characters of area followed by a two-digit
                        ' number, e.g. "ANALCUST03" gives cat "ANALCUST" and num 3. The nominal
                        ' area keeps its trailing space, so "ANALNOM 05" gives "ANALNOM " and 5.
                        Dim cat As String = Left(clist, 8)
                        Dim num As Long = ConvertStringToDouble(Right(clist, 2))
                        Select Case cat
                            Case "ANALCUST"
                                ' Every area passes its class area, the number, a two-letter tag
                                ' and the cell's column letter to validateForAuto; only the class
                                ' area and the two letters differ between branches.
                                retVal = acc.curDB.analysisCode.validateForAuto(SageLine200analysisCode.classAreas.anCustomer, num, s, err, "Cu", tag.ExcelColumnLetter)
                            Case "ANALSUPP"
                                retVal = acc.curDB.analysisCode.validateForAuto(SageLine200analysisCode.classAreas.anSupplier, num, s, err, "Su", tag.ExcelColumnLetter)
                            Case "ANALBOMS"
                                retVal = acc.curDB.analysisCode.validateForAuto(SageLine200analysisCode.classAreas.anStockBOM, num, s, err, "Sb", tag.ExcelColumnLetter)
                            Case "ANALNOM "
                                retVal = acc.curDB.analysisCode.validateForAuto(SageLine200analysisCode.classAreas.anNominal, num, s, err, "Nm", tag.ExcelColumnLetter)
                            Case "ANALSTOK"
                                retVal = acc.curDB.analysisCode.validateForAuto(SageLine200analysisCode.classAreas.anStock, num, s, err, "St", tag.ExcelColumnLetter)
                            Case Else
                                ' Names that match neither a lookup nor an analysis area are
                                ' accepted without any check.
                                retVal = True
                        End Select
                End Select
            Case zTag.conversionType.StringPairList
                ' A blank cell takes the tag's default value, when one is set, before the list
                ' test.
                If Trim(s) = "" Then
                    If tag.DefaultValue <> "" Then
                        s = tag.DefaultValue
                    End If
                End If
                ' The list is tried first with ", " separators and then with ",", both ignoring
                ' case, so "Y, N" and "Y,N" both accept "n". Wrapping both list and value in
                ' separators stops partial matches, e.g. "A" inside "AB".
                If InStr(", " & tag.ConversionList & ", ", ", " & s & ", ", CompareMethod.Text) > 0 Then
                    retVal = True
                Else
                    If InStr("," & tag.ConversionList & ",", "," & s & ",", CompareMethod.Text) > 0 Then
                        retVal = True
                    Else
                        ' The message offers the whole conversion list as the valid codes.
                        err = ExcelHeading & " Code Is invalid.  Valid codes are "
                        Dim cl As String = tag.ConversionList

                        Dim valueCheck As String = Tools.Text.ExtractCode(cl)
                        err = err & cl
                    End If
                End If
            Case zTag.conversionType.StringPairListBlank
                If Trim(s) = "" Then
                    If tag.DefaultValue <> "" Then
                        s = tag.DefaultValue
                    End If
                End If
                ' Unlike StringPairList, this test uses only ", " separators and the file's
                ' default comparison instead of Text. A value that is still empty after the
                ' default step passes.
                If InStr(", " & tag.ConversionList & ", ", ", " & s & ", ") > 0 Then
                    retVal = True
                Else
                    If s = "" Then
                        retVal = True
                    End If
                End If
            Case zTag.conversionType.SimpleListBLANK
                If Trim(s) = "" Then
                    If tag.DefaultValue <> "" Then
                        s = tag.DefaultValue
                    End If
                End If
                ' Only "," separators are used, so list "A,B" accepts "B" but list "A, B" does
                ' not, because its entry there is " B". An empty value passes.
                If InStr("," & tag.ConversionList & ",", "," & s & ",") > 0 Then
                    retVal = True
                Else
                    If s = "" Then
                        retVal = True
                    End If
                End If
            Case zTag.conversionType.SimpleListBLANKboolean
                If Trim(s) = "" Then
                    If tag.DefaultValue <> "" Then
                        s = tag.DefaultValue
                    End If
                End If
                ' Y, N and 0 are added to the list and case is ignored, so with list "1" the
                ' values "1", "y", "N" and "0" all pass.
                If InStr("," & tag.ConversionList & ",Y,N,0,", "," & s & ",", CompareMethod.Text) > 0 Then
                    retVal = True
                Else
                    If s = "" Then
                        retVal = True
                    End If
                End If
            Case zTag.conversionType.Calc
            Case zTag.conversionType.CharMap
        End Select

        If retVal = False Then
            ' The generic message, naming the PosTrans field, the value and the tag description,
            ' is used only when no validator set one.
            If err = "" Then err = "Invalid Code in " & tag.PostransName & " = '" & s & "'" & vbCrLf & vbCrLf & "Desc:" & tag.Description
            ' The status window is hidden and the failing cell selected before the modal box
            ' appears, so that cell is the selection while the message is up. The title repeats
            ' the reference, e.g. "C12" for column C on row 12.
            windowManager.frmStatusTempHide()
            excelHelper.ActiveSheetSelectCellRange(tag.ExcelColumnLetter & templateStructure.RowCurrent)
            MsgBox(err, MsgBoxStyle.Critical, "Validation in cell:" & tag.ExcelColumnLetter & templateStructure.RowCurrent)
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Returns v after passing it, with the tag found by TagID, to GetCodeDescriptionIfNeedBe; the
    ''' result is whatever that call leaves in v.
    ''' </summary>
    Public Function GetCodeDescriptionFromTag(TagID As Long, v As String) As String
        GetCodeDescriptionIfNeedBe(v, templateStructure.tagDefinitions.GetTagByID(TagID))
        Return v
    End Function

End Class
