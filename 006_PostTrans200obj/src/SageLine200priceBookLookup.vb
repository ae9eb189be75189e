''' <summary>
''' Gathers the Sage 200 price book lookups behind one object: price bands, customer discount
''' groups, order value discounts, and stock-item and product-group discounts. The price band, group
''' discount and order value lookups fill name-keyed caches from Sage's object store on first use,
''' and ResetAllCache empties them so the next call reloads. The two discount lookup classes keep no
''' cache and query the store on every call. They map names to database keys and back, find
''' customer-group links and build one-line text summaries of quantity breaks. Each
''' SearchForTyedSoFar turns partly typed text into one name, returning it directly when exactly one
''' record matches and otherwise showing a frmDisplayList2Col picker.
''' </summary>
Public Class SageLine200priceBookLookup
    ''' <summary>
    ''' Price bands, cached by name with a key-to-name index; cleared by ResetAllCache below.
    ''' </summary>
    Public priceBands As New SageLine200PriceBands
    ''' <summary>
    ''' Customer discount groups; the cache and its loading flag come from SageLine50_CommonSearch2.
    ''' </summary>
    Public groupDiscount As New SageLine200GroupDiscount
    Public orderValueDiscounts As New SageLine200OrderValueDiscounts
    ''' <summary>
    ''' Stock-item discount lookups; every call goes to the object store, so there is nothing here
    ''' to reset.
    ''' </summary>
    Public discStk As New SageLine200discLookupStk
    ''' <summary>
    ''' Product-group discount lookups; like discStk, these hold no state between calls.
    ''' </summary>
    Public discGrp As New SageLine200discLookupGrp

    ''' <summary>
    ''' Clears only the three cached lookups; each refills on its next load call because its cache
    ''' is then empty or its loaded flag is cleared.
    ''' </summary>
    Public Sub ResetAllCache()
        priceBands.ResetAllCache()
        groupDiscount.ResetAllCache()
        orderValueDiscounts.ResetAllCache()
    End Sub

    Public Class SageLine200discLookupGrp
        ''' <summary>
        ''' Finds the record that links one customer discount group to one product group discount;
        ''' both filters must match, and 0 means no link exists.
        ''' </summary>
        Public Function getCustDiscountLinkID(ByVal CUSTOMERDISCOUNTGROUPDBKEY As Long, ByVal PRODUCTGROUPDISCOUNTDBKEY As Long) As Long
            Dim mySearch As New Sage.Accounting.PriceBook.CustProdGroupDiscounts
            Dim myObj As New Sage.Accounting.PriceBook.CustProdGroupDiscount

            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("ProductGroupDiscountDbKey", PRODUCTGROUPDISCOUNTDBKEY))
            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("CustomerDiscountGroupDbKey", CUSTOMERDISCOUNTGROUPDBKEY))

            ' First() yields Nothing when no record matches, which is what the check below relies
            ' on.
            myObj = mySearch.First()
            If Not IsNothing(myObj) Then
                Return myObj.CustProdGroupDiscount
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Returns the name for a product group discount key, or "" when no record matches the
        ''' filter.
        ''' </summary>
        Public Function GetDiscountName(ProductGroupDiscountDbKey As Long) As String

            Dim mySearch As New Sage.Accounting.PriceBook.ProductGroupDiscounts

            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("ProductGroupDiscountID", ProductGroupDiscountDbKey))

            Dim myItem As Sage.Accounting.PriceBook.ProductGroupDiscount
            myItem = mySearch.First()
            If Not (IsNothing(myItem)) Then
                Return myItem.Name
            End If
            Return ""

        End Function

        ''' <summary>
        ''' Exact match on Name; returns the matching discount's key, or 0 when none has that name.
        ''' </summary>
        Public Function GGetDiscountIDbyName(Name As String) As Long

            Dim mySearch As New Sage.Accounting.PriceBook.ProductGroupDiscounts

            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", Name))

            Dim myItem As Sage.Accounting.PriceBook.ProductGroupDiscount
            myItem = mySearch.First()
            If Not (IsNothing(myItem)) Then
                Return myItem.ProductGroupDiscount
            End If
            Return 0

        End Function

        ''' <summary>
        ''' Builds a text summary of one product group discount's quantity breaks, or "" when the
        ''' key matches no record.
        ''' </summary>
        Public Function GetSummary(id As Long) As String
            Dim ret As String = ""
            Dim mySearch As New Sage.Accounting.PriceBook.ProductGroupDiscounts

            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("ProductGroupDiscount", id))

            Dim myItem As Sage.Accounting.PriceBook.ProductGroupDiscount
            myItem = mySearch.First()
            If Not IsNothing(myItem) Then
                Dim usingPercent As Boolean = False
                ' Percentage discounts read DiscountPercentValue and get a "%" suffix; every other
                ' type reads DiscountValue with no suffix.
                If myItem.DiscountType = Sage.Accounting.PriceBook.DiscountTypeEnum.Percentage Then
                    usingPercent = True
                End If
                Dim usingFlat As Boolean = myItem.FlatRateUsed
                For Each bd As Sage.Accounting.PriceBook.ProductGroupQtyDiscBreak In myItem.QuantityBreaks

                    ' A flat rate overwrites ret on each break, so the last break in
                    ' QuantityBreaks decides the text; e.g. percent breaks of 5 then 8 give
                    ' "Flat:8%".
                    If (usingFlat) Then
                        If (usingPercent) Then
                            ret = "Flat:" & bd.DiscountPercentValue & "%"
                        Else
                            ret = "Flat:" & bd.DiscountValue
                        End If
                    Else
                        ' Tiered breaks are joined as quantity=value, with ", " only once ret
                        ' already holds text.
                        If ret = "" Then
                            If (usingPercent) Then
                                ' A break whose quantity and value are both 0 adds nothing. With
                                ' percent breaks (0,0), (10,5) and (50,10) the result is "10=5%,
                                ' 50=10%": the first is skipped, the second starts the text and
                                ' the third is appended after ", ".
                                If bd.QuantityMoreThan = 0 And bd.DiscountPercentValue = 0 Then
                                Else
                                    ret = ret & bd.QuantityMoreThan & "=" & bd.DiscountPercentValue & "%"
                                End If
                            Else
                                If bd.QuantityMoreThan = 0 And bd.DiscountValue = 0 Then
                                Else
                                    ret = ret & bd.QuantityMoreThan & "=" & bd.DiscountValue
                                End If
                            End If

                        Else
                            If (usingPercent) Then
                                If bd.QuantityMoreThan = 0 And bd.DiscountPercentValue = 0 Then
                                Else
                                    ret = ret & ", " & bd.QuantityMoreThan & "=" & bd.DiscountPercentValue & "%"
                                End If
                            Else
                                If bd.QuantityMoreThan = 0 And bd.DiscountValue = 0 Then
                                Else
                                    ret = ret & ", " & bd.QuantityMoreThan & "=" & bd.DiscountValue
                                End If
                            End If

                        End If
                    End If

                Next
            End If
            ' An item with no breaks, or only zero breaks, yields "".
            Return ret
        End Function

        ''' <summary>
        ''' Resolves typed text to one product group discount name; returns "" when nothing matches
        ''' or the picker is cancelled.
        ''' </summary>
        Public Function SearchForTyedSoFar(LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal filterECVAT As Boolean = False, Optional ByVal returnForPurchase As Boolean = False) As String
            Dim ret As String = ""

            'Check For OnFocus Full Search Trigger Char

            Dim returnAll = False
            Dim fullNameSearch = False
            'We will look to see if the first char is a defined symbol and then strip it and set the indicator"
            Call settings.ShouldDoAFullNameSearch(TyedSoFar, returnAll, fullNameSearch)
            ' With nothing typed and no request to list all, returns "" before creating the form
            ' or querying the store.
            If TyedSoFar = "" And returnAll = False Then Return ret

            Dim myList As New frmDisplayList2Col
            myList.ListViewBox.Items.Clear()

            Dim Ident As String = ""
            Dim Name As String = ""
            Dim num As Long = 0
            Dim Fullname As String = ""

            Dim iLen As Integer = 0
            Dim UTyedSoFar As String

            iLen = Len(TyedSoFar)
            UTyedSoFar = UCase(TyedSoFar)

            Dim mySearchPBK As New Sage.Accounting.PriceBook.ProductGroupDiscounts
            ' returnAll adds no filter, so every product group discount is listed.
            If (returnAll) Then
            ElseIf fullNameSearch Then
                Dim by As New Sage.ObjectStore.Filter
                by.Name = "Name"
                by.FilterOperator = Sage.Common.Data.FilterOperator.[Like]
                ' Full-name mode wraps the text in % so the name may contain it anywhere; e.g.
                ' "bulk" becomes "%bulk%".
                by.Value = "%" & TyedSoFar & "%"
                mySearchPBK.Query.Filters.Add(by)
            Else
                Dim cr As New Sage.ObjectStore.Filter
                cr.Name = "Name"
                cr.FilterOperator = Sage.Common.Data.FilterOperator.[Like]
                ' Default mode is a starts-with match; e.g. "TR" becomes "TR%".
                cr.Value = TyedSoFar & "%"
                mySearchPBK.Query.Filters.Add(cr)
            End If

            ' Results are sorted on Name, so the first row, which is preselected and remembered as
            ' Fullname, is the first name in that order.
            mySearchPBK.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))
            mySearchPBK.Find()
            ' Both columns get the name; column 1 is hidden below with width 0.
            For Each myObj As Sage.Accounting.PriceBook.ProductGroupDiscount In mySearchPBK
                If num = 0 Then
                    Fullname = myObj.Name
                End If
                Dim itmz As New ListViewItem
                itmz.Text = myObj.Name
                itmz.SubItems.Add(myObj.Name)
                If num = 0 Then itmz.Selected = True
                myList.ListViewBox.Items.Add(itmz)
                num = num + 1
            Next

            ' A single match is returned directly without showing the dialog; no match leaves ret
            ' as "".
            If num = 1 Then
                ret = Fullname
            ElseIf num > 0 Then

                myList.Text = WindowTitle
                myList.SetColWidth(0, "Code", 300)
                myList.SetColWidth(1, "Description", 0)
                Dim x = myList.ShowDialog()
                ' A cancelled dialog leaves ret as "".
                If Not myList.retOk Then
                Else
                    ret = myList.ret_Code 'Returning the TWO TOP Columsn ID and Code
                    If andReturnCommaName Then
                        ret = ret
                    End If
                End If
            End If
            ' The form is disposed on every path that reaches here, including when no dialog was
            ' shown.
            myList.Dispose()
            myList = Nothing
            Return ret
        End Function
    End Class

    Public Class SageLine200discLookupStk
        ''' <summary>
        ''' Same as the product-group version but for stock item discounts: returns the linking
        ''' record's key for the customer group and stock item discount, or 0 when there is none.
        ''' </summary>
        Public Function getCustDiscountLinkID(ByVal CUSTOMERDISCOUNTGROUPDBKEY As Long, ByVal STOCKITEMDISCOUNTDBKEY As Long) As Long
            Dim mySearch As New Sage.Accounting.PriceBook.CustStockItemDiscounts
            Dim myObj As New Sage.Accounting.PriceBook.CustStockItemDiscount

            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("StockItemDiscountDbKey", STOCKITEMDISCOUNTDBKEY))
            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("CustomerDiscountGroupDbKey", CUSTOMERDISCOUNTGROUPDBKEY))

            myObj = mySearch.First()
            If Not IsNothing(myObj) Then
                Return myObj.CustStockItemDiscount
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Works like the product-group SearchForTyedSoFar but searches StockItemDiscounts; the
        ''' same three match modes, single-match shortcut and picker apply.
        ''' </summary>
        Public Function SearchForTyedSoFar(LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal filterECVAT As Boolean = False, Optional ByVal returnForPurchase As Boolean = False) As String
            Dim ret As String = ""

            'Check For OnFocus Full Search Trigger Char

            Dim returnAll = False
            Dim fullNameSearch = False
            'We will look to see if the first char is a defined symbol and then strip it and set the indicator"
            Call settings.ShouldDoAFullNameSearch(TyedSoFar, returnAll, fullNameSearch)
            ' Returns "" without querying when nothing is typed and returnAll is not set.
            If TyedSoFar = "" And returnAll = False Then Return ret

            Dim myList As New frmDisplayList2Col
            myList.ListViewBox.Items.Clear()

            Dim Ident As String = ""
            Dim Name As String = ""
            Dim num As Long = 0
            Dim Fullname As String = ""

            Dim iLen As Integer = 0
            Dim UTyedSoFar As String

            iLen = Len(TyedSoFar)
            UTyedSoFar = UCase(TyedSoFar)

            ' The filter choice below mirrors the product-group search: no filter, "%text%" or
            ' "text%".
            Dim mySearchPBK As New Sage.Accounting.PriceBook.StockItemDiscounts
            If (returnAll) Then
            ElseIf fullNameSearch Then
                Dim by As New Sage.ObjectStore.Filter
                by.Name = "Name"
                by.FilterOperator = Sage.Common.Data.FilterOperator.[Like]
                by.Value = "%" & TyedSoFar & "%"
                mySearchPBK.Query.Filters.Add(by)
            Else
                Dim cr As New Sage.ObjectStore.Filter
                cr.Name = "Name"
                cr.FilterOperator = Sage.Common.Data.FilterOperator.[Like]
                cr.Value = TyedSoFar & "%"
                mySearchPBK.Query.Filters.Add(cr)
            End If

            mySearchPBK.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))
            mySearchPBK.Find()
            For Each myObj As Sage.Accounting.PriceBook.StockItemDiscount In mySearchPBK
                If num = 0 Then
                    Fullname = myObj.Name
                End If
                Dim itmz As New ListViewItem
                itmz.Text = myObj.Name
                itmz.SubItems.Add(myObj.Name)
                If num = 0 Then itmz.Selected = True
                myList.ListViewBox.Items.Add(itmz)
                num = num + 1
            Next

            ' One match returns its name directly; several open the picker sorted on Name.
            If num = 1 Then
                ret = Fullname
            ElseIf num > 0 Then

                myList.Text = WindowTitle
                myList.SetColWidth(0, "Code", 300)
                myList.SetColWidth(1, "Description", 0)
                Dim x = myList.ShowDialog()
                If Not myList.retOk Then
                Else
                    ret = myList.ret_Code 'Returning the TWO TOP Columsn ID and Code
                    If andReturnCommaName Then
                        ret = ret
                    End If
                End If
            End If
            myList.Dispose()
            myList = Nothing
            Return ret
        End Function


        ''' <summary>
        ''' Fetches by key through Item rather than a Name filter; returns "" when Item gives
        ''' Nothing.
        ''' </summary>
        Public Function GetDiscountName(StockItemDiscountDbKey As Long) As String
            Dim mySearch As New Sage.Accounting.PriceBook.StockItemDiscounts
            Dim myItem As Sage.Accounting.PriceBook.StockItemDiscount
            myItem = mySearch.Item(StockItemDiscountDbKey)
            If Not IsNothing(myItem) Then
                Return myItem.Name
            End If
            Return ""
        End Function


        ''' <summary>
        ''' Exact Name filter; returns the stock item discount key of the first match or 0.
        ''' </summary>
        Public Function GetDiscountIDbyName(Name As String) As Long
            Dim mySearch As New Sage.Accounting.PriceBook.StockItemDiscounts
            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", Name))
            Dim myItem As Sage.Accounting.PriceBook.StockItemDiscount
            myItem = mySearch.First()
            If Not IsNothing(myItem) Then
                Return myItem.StockItemDiscount
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Same summary rules as the product-group GetSummary: flat rate keeps only the last break,
        ''' tiered breaks join as quantity=value, and all-zero breaks are skipped.
        ''' </summary>
        Public Function GetSummary(id As Long) As String
            Dim ret As String = ""
            Dim mySearch As New Sage.Accounting.PriceBook.StockItemDiscounts
            Dim myItem As Sage.Accounting.PriceBook.StockItemDiscount
            ' The record is fetched by key; an unknown key leaves ret as "".
            myItem = mySearch.Item(id)
            If Not IsNothing(myItem) Then
                Dim usingPercent As Boolean = False
                If myItem.DiscountType = Sage.Accounting.PriceBook.DiscountTypeEnum.Percentage Then
                    usingPercent = True
                End If
                Dim usingFlat As Boolean = myItem.FlatRateUsed
                For Each bd As Sage.Accounting.PriceBook.StockItemQtyDiscBreak In myItem.QuantityBreaks

                    If (usingFlat) Then
                        If (usingPercent) Then
                            ret = "Flat:" & bd.DiscountPercentValue & "%"
                        Else
                            ' The flat amount text reads DiscountAmountValue, while the tiered
                            ' amount text below reads DiscountValue.
                            ret = "Flat:" & bd.DiscountAmountValue
                        End If
                    Else
                        ' An empty ret marks the first break that produces text, so no leading ",
                        ' " is written.
                        If ret = "" Then
                            If (usingPercent) Then
                                If bd.QuantityMoreThan = 0 And bd.DiscountPercentValue = 0 Then
                                Else
                                    ret = ret & bd.QuantityMoreThan & "=" & bd.DiscountPercentValue & "%"
                                End If
                            Else
                                If bd.QuantityMoreThan = 0 And bd.DiscountValue = 0 Then
                                Else
                                    ret = ret & bd.QuantityMoreThan & "=" & bd.DiscountValue
                                End If
                            End If

                        Else
                            If (usingPercent) Then
                                If bd.QuantityMoreThan = 0 And bd.DiscountPercentValue = 0 Then
                                Else
                                    ret = ret & ", " & bd.QuantityMoreThan & "=" & bd.DiscountPercentValue & "%"
                                End If
                            Else
                                If bd.QuantityMoreThan = 0 And bd.DiscountValue = 0 Then
                                Else
                                    ret = ret & ", " & bd.QuantityMoreThan & "=" & bd.DiscountValue
                                End If
                            End If

                        End If
                    End If

                Next
            End If

            Return ret
        End Function

    End Class

    Public Class SageLine200OrderValueDiscounts
        Inherits SageLine50_CommonSearch2
        ''' <summary>
        ''' Loads all order value discounts once, until listRead is cleared.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead = True Then Exit Sub
            CodeName = "Order Value Discount"
            If DebugTimings Then LogStart()
            Dim cnt As Long = 1
            Dim mySearch As New Sage.Accounting.PriceBook.OrderValueDiscounts
            mySearch.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))
            ' The search is enumerated directly with a Name sort, so records arrive in name order.
            For Each mypb As Sage.Accounting.PriceBook.OrderValueDiscount In mySearch
                Dim Name As String = mypb.Name
                If Name <> "" Then
                    ' recList keeps the description of the first record for each name; a later
                    ' record with the same name does not replace it.
                    If Not recList.ContainsKey(Name) Then
                        recList.Add(Name, mypb.Description)

                    End If
                    ' Every record with a name is indexed by key, even one whose name already
                    ' existed, so two keys can map to the same name.
                    idIndex.add(mypb.OrderValueDiscount, Name)
                End If
                ' cnt starts at 1, so the logged count is one more than the records read; e.g. 3
                ' records log "credit Positions:4".
                cnt = cnt + 1
            Next
            If DebugTimings Then LogEnd("credit Positions:" & cnt, False)
            ' Set only after the loop completes, so the load runs again on the next call if the
            ' loop never finishes.
            listRead = True
        End Sub
    End Class

    Public Class SageLine200GroupDiscount
        Inherits SageLine50_CommonSearch2
        ''' <summary>
        ''' Its getNameByID returns "" for every ID.
        ''' </summary>
        Public StockItemDiscount As New SageLine200StockItemDiscount

        ''' <summary>
        ''' Loads customer discount groups into recList (name to description) and idIndex (key to
        ''' name) once, following the same rules as the order value load.
        ''' </summary>
        Public Overrides Sub LoadRecsIfNeedBe()
            If listRead = True Then Exit Sub
            CodeName = "Group Discount"
            If DebugTimings Then LogStart()
            Dim cnt As Long = 1
            Dim mySearch As New Sage.Accounting.PriceBook.CustomerDiscountGroups
            mySearch.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))
            For Each mypb As Sage.Accounting.PriceBook.CustomerDiscountGroup In mySearch
                Dim Name As String = mypb.Name
                If Name <> "" Then
                    If Not recList.ContainsKey(Name) Then
                        recList.Add(Name, mypb.Description)

                    End If
                    ' Indexed outside the ContainsKey check, so duplicate names still get their
                    ' keys recorded.
                    idIndex.add(mypb.CustomerDiscountGroup, Name)
                End If
                cnt = cnt + 1
            Next
            If DebugTimings Then LogEnd("credit Positions:" & cnt, False)
            listRead = True
        End Sub

        ''' <summary>
        ''' Queries the store directly with an exact Name match, bypassing the cache; returns
        ''' Nothing when no group has that name.
        ''' </summary>
        Public Function getObjByName(ByVal Name As String) As Sage.Accounting.PriceBook.CustomerDiscountGroup
            Dim mySearch As New Sage.Accounting.PriceBook.CustomerDiscountGroups

            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", Name))
            Return mySearch.First()
        End Function

    End Class

    Public Class SageLine200StockItemDiscount


        ''' <summary>
        ''' Returns "" for every ID.
        ''' </summary>
        Public Function getNameByID(ByVal ID As Long) As String

            Return ""
        End Function

    End Class

    Public Class SageLine200PriceBands
        ''' <summary>
        ''' One cached price band: name, display description, database key and currency code
        ''' resolved at load time.
        ''' </summary>
        Public Class SageLine50priceBand
            Public Name As String = ""
            Public Description As String = ""
            Public ID As Long
            Public currencyCode As String = ""

        End Class
        ''' <summary>
        ''' Keyed by band name; an empty dictionary also signals that the load has not run.
        ''' </summary>
        Public recList As New Dictionary(Of String, SageLine50priceBand)
        ''' <summary>
        ''' Maps a band's database key to its name, for lookups by ID.
        ''' </summary>
        Private idIndex As New storeLongIndex
        ''' <summary>
        ''' Key of the band flagged as standard; it stays 0 until a load finds such a band.
        ''' </summary>
        Private StandardPriceDbKey As Long = 0

        ''' <summary>
        ''' After this, recList is empty, so the next call to any lookup method reloads from the
        ''' store.
        ''' </summary>
        Public Sub ResetAllCache()
            idIndex.ResetAllCache()
            recList.Clear()
        End Sub
        ''' <summary>
        ''' Despite the parameter name, this matches on Name; it queries the store directly and
        ''' returns Nothing when there is no match.
        ''' </summary>
        Public Function getObjByName(ByVal ID As String) As Sage.Accounting.PriceBook.PriceBand
            Dim mySearch As New Sage.Accounting.PriceBook.PriceBands

            mySearch.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", ID))
            Return mySearch.First()

        End Function


        ''' <summary>
        ''' Loads first, so the standard band's key is set before it is read.
        ''' </summary>
        Public Function GetStandardPriceDbKey() As Long
            LoadRecsIfNeedBe()
            Return StandardPriceDbKey
        End Function

        ''' <summary>
        ''' The guard is recList.Count, so a store with no named bands is queried again on every
        ''' call.
        ''' </summary>
        Public Sub LoadRecsIfNeedBe()
            If recList.Count > 0 Then Exit Sub
            If DebugTimings Then LogStart()
            Dim cnt As Long = 1
            Dim mySearch As New Sage.Accounting.PriceBook.PriceBands
            mySearch.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))
            For Each mypb As Sage.Accounting.PriceBook.PriceBand In mySearch
                Dim Name As String = mypb.Name
                If Name <> "" Then
                    ' Only the first band with a given name is kept; a later duplicate is neither
                    ' indexed by key nor checked for the standard flag.
                    If Not recList.ContainsKey(mypb.Name) Then
                        Dim pr As New SageLine50priceBand
                        With pr
                            ' Promotion bands have their active period appended to the description
                            ' as yyyy-MM-dd from and to dates, so the picker shows when each
                            ' applies.
                            If mypb.PriceBandType = Sage.Accounting.PriceBook.PriceBandTypeEnum.Promotion Then

                                .Description = (mypb.Description) & " " & mypb.ActiveDateTimeFrom.ToString("yyyy-MM-dd") & " to " & mypb.ActiveDateTimeTo.ToString("yyyy-MM-dd")
                            Else
                                .Description = mypb.Description
                            End If

                            .Name = mypb.Name
                            .ID = mypb.PriceBand
                            ' The currency code is cached as text, so later calls need no currency
                            ' lookup.
                            .currencyCode = acc.curDB.currency.GetCodeByID(mypb.CurrencyDbKey)
                        End With
                        recList.Add(mypb.Name, pr)
                        idIndex.add(mypb.PriceBand, mypb.Name)
                        ' If several bands carry the flag, the last one loaded in name order wins.
                        If mypb.ThisIsTheStandardBand = True Then StandardPriceDbKey = mypb.PriceBand
                    End If
                End If
                cnt = cnt + 1
            Next
            If DebugTimings Then LogEnd("credit Positions:" & cnt, False)

        End Sub
        ''' <summary>
        ''' Checks a grid cell against cached band names; the Dictionary's default comparer makes
        ''' this an exact, case-sensitive match.
        ''' </summary>
        Public Function validate(CellValue As String, ByRef DataErrorText As String) As Boolean

            LoadRecsIfNeedBe()
            Dim myret As Boolean = (recList.ContainsKey(CellValue))
            If Not myret Then
                ' With bands "Retail" and "Trade", an unknown value gives "Price Band Name is
                ' invalid.  Valid Name are:Retail, Trade"; DataErrorText is left untouched when
                ' the value is valid.
                DataErrorText = "Price Band Name is invalid.  Valid Name are:"
                Dim cnt As Long = 0
                ' The names are listed in recList's enumeration order, with ", " before every name
                ' after the first.
                For Each avalidRecord In recList
                    If cnt > 0 Then
                        DataErrorText = DataErrorText & ", " & avalidRecord.Key
                    Else
                        DataErrorText = DataErrorText & avalidRecord.Key
                    End If
                    cnt = cnt + 1
                Next

            End If
            Return myret

        End Function


        ''' <summary>
        ''' Returns the cached description, not the name, for a band name.
        ''' </summary>
        Public Function GetName(Name As String) As String
            'Given a Name returns the Description of the price band
            Dim ret As String = "#INVALID"

            ' An empty name returns "#INVALID" without loading the cache.
            If Name = "" Then Return ret

            LoadRecsIfNeedBe()

            If recList.ContainsKey(Name) Then
                Dim aCode = recList.Item(Name)
                If Not IsNothing(aCode) Then
                    Return aCode.Description
                End If
            End If
            Return ret

        End Function

        ''' <summary>
        ''' Resolves key to name through idIndex, then name to the cached currency code; "#INVALID"
        ''' covers a zero ID and any name not in recList.
        ''' </summary>
        Public Function GetCurrencyCodeByID(ID As String) As String
            Dim ret As String = "#INVALID"
            If ID = 0 Then
                Return ret
            End If
            LoadRecsIfNeedBe()

            Dim Name As String
            ' What GetCode returns for an unknown key depends on storeLongIndex; the ContainsKey
            ' check below decides the result.
            Name = idIndex.GetCode(ID)

            If recList.ContainsKey(Name) Then
                Dim aCode = recList.Item(Name)
                If Not IsNothing(aCode) Then
                    Return aCode.currencyCode
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Scans the cached bands in order and returns the key of the first whose Name equals the
        ''' argument; ret defaults to 0, which is returned when nothing matches.
        ''' </summary>
        Public Function GetIDByPriceBandName(Name As String) As Long
            Dim ret As Long

            LoadRecsIfNeedBe()

            Dim val As Long = -1

            For Each avalidRecord In recList
                Dim av = avalidRecord.Value
                If Name = av.Name Then
                    ret = av.ID
                    Exit For
                End If
            Next

            Return ret
        End Function


        ''' <summary>
        ''' ID 0 returns "" without loading; any other ID is answered by idIndex after a load.
        ''' </summary>
        Public Function GetNameByID(ID As Long) As String
            Dim ret As String = "#INVALID"

            If ID = 0 Then
                ret = ""
                Return ret
            End If

            LoadRecsIfNeedBe()

            Return idIndex.GetCode(ID)


        End Function
        ''' <summary>
        ''' Picker for price bands that matches against the in-memory cache rather than a store
        ''' query, and can reload the cache from within the dialog.
        ''' </summary>
        Friend Function SearchForTyedSoFar(LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String) As String
            Dim ret As String = ""
            Dim andReturnCommaName = False
            'Check For OnFocus Full Search Trigger Char

            Dim returnAll = False
            Dim fullNameSearch = False
            'We will look to see if the first char is a defined symbol and then strip it and set the indicator"
            Call settings.ShouldDoAFullNameSearch(TyedSoFar, returnAll, fullNameSearch)
            ' Returns "" before loading anything when no text is typed and returnAll is not set.
            If TyedSoFar = "" And returnAll = False Then Return ret

            ' The loop runs again only when the user asks for a refresh; every other path leaves
            ' through Exit Do.
            Do
                LoadRecsIfNeedBe()

                Dim myList As New frmDisplayList2Col
                myList.ListViewBox.Items.Clear()

                Dim Ident As String = ""
                Dim Name As String = ""
                Dim num As Long = 0
                Dim Fullname As String = ""

                Dim iLen As Integer = 0
                Dim UTyedSoFar As String
                Dim myNameUc As String

                iLen = Len(TyedSoFar)
                UTyedSoFar = UCase(TyedSoFar)

                ' recList holds one entry per band name, so each name is tested once.
                For Each avalidRecord In recList
                    Dim av = avalidRecord
                    Dim addText As String = ""
                    myNameUc = av.Value.Description
                    Dim addIt As Boolean = False

                    If returnAll = True Then
                        addIt = True

                    ElseIf fullNameSearch Then
                        ' Full-name mode accepts a name prefix or the text anywhere in the
                        ' description, both compared upper-cased; e.g. "sale" matches the
                        ' description "Summer Sale".
                        If UCase(Left(av.Key, iLen)) = UTyedSoFar Or InStr(UCase(myNameUc), UTyedSoFar, CompareMethod.Text) > 0 Then
                            addIt = True
                        End If
                    Else
                        ' Default mode is a case-insensitive prefix test; e.g. "ST" matches
                        ' "Standard" because Left("Standard", 2) upper-cases to "ST".
                        If UCase(Left(av.Key, iLen)) = UTyedSoFar Then
                            addIt = True
                        End If
                    End If

                    ' The first match becomes Fullname and the preselected row; column 1 shows the
                    ' description.
                    If addIt Then

                        If num = 0 Then
                            Fullname = av.Key
                        End If

                        Dim itmz As New ListViewItem
                        itmz.Text = av.Key
                        If num = 0 Then itmz.Selected = True
                        itmz.SubItems.Add(myNameUc)
                        myList.ListViewBox.Items.Add(itmz)
                        num = num + 1
                    Else
                        ' Outside full-name search, the scan stops at the first record that fails
                        ' once at least one has matched, since prefix matches form one unbroken
                        ' run in recList's name order.
                        If num > 0 And Not fullNameSearch Then
                            Exit For
                        End If
                    End If
                Next

                ' Exactly one match returns its name with no dialog; both branches give the same
                ' result.
                If num = 1 Then

                    If andReturnCommaName Then
                        ret = Fullname

                    Else
                        ret = Fullname
                    End If

                ElseIf num > 0 Then

                    myList.Text = WindowTitle
                    ' Lets the dialog offer a refresh, which is checked below through retRefresh.
                    myList.enableRefresh()
                    ' Only column 0 is configured here; its heading is blank and its width is 150.
                    myList.SetColWidth(0, "", 150)

                    Dim x = myList.ShowDialog()

                    ' On refresh, the band cache is cleared and the form is disposed, so the next
                    ' pass reloads from the store and rebuilds the list with the same typed text.
                    If myList.retRefresh Then
                        ResetAllCache()
                        myList.Dispose()
                        Continue Do
                    End If

                    ' A cancelled dialog leaves ret as "".
                    If Not myList.retOk Then
                    Else
                        ret = myList.ret_Code 'Returning the TWO TOP Columsn ID and Code
                        If andReturnCommaName Then
                            ret = ret
                        End If
                    End If
                End If
                ' Reached on every path except a refresh, which disposes its form before looping.
                myList.Dispose()
                myList = Nothing
                Exit Do
            Loop

            Return ret
        End Function

    End Class


End Class
