' Wraps bill-of-materials, stock-item and cost-heading lookups from the Sage 200 manufacturing
' business objects, caching the last record fetched so repeated calls with the same key skip the
' factory. SageLine200bom holds a current BOM header (rec) plus a current component and operation
' line, and the line lookups first load the header through GetRecord before searching its default
' build package. When BOM versioning is switched on in the BOM settings, a code and version travel
' together as one text code such as "ABC_001.50", built and split by SageLine200bomCodeVersion.
' SageLine200bomDefaults lazily loads and caches those settings. The search methods query a
' collection, return a lone match directly, or show a two-column pick list when several rows
' match.
Imports System.Convert
Imports Sage.Accounting.SystemManager
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials
Imports Sage.Common.Data
Imports Sage.Manufacturing.Stock
Imports Sage.Manufacturing.BusinessObjects.Sage200
Imports Sage.Manufacturing.BusinessObjects.Stock

''' <summary>
''' Holds the current BOM header and line records between calls, so callers use GetRecord,
''' GetComponentRecord or GetOperationRecord first and then read rec, recComponent or recOperation.
''' </summary>
Public Class SageLine200bom
    ''These are the objects that help get at the BOM object
    Public rec As BomRecord
    Public recComponent As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomComponentLine
    Public recOperation As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomOperationLine

    Public defaults As New SageLine200bomDefaults
    Public bomCodeVersion As New SageLine200bomCodeVersion
    Public warehouse As New SageLine200ManuWarehouse

    ''' <summary>
    ''' Clears the settings cache, the versioning flag and the warehouse cache, and drops all three
    ''' cached records, so the next lookup of any kind goes back to the factories.
    ''' </summary>
    Public Sub ResetCacheSoft()
        Call defaults.ResetCacheSoft()
        Call bomCodeVersion.ResetCacheSoft()
        Call warehouse.ResetCacheSoft()

        rec = Nothing
        recOperation = Nothing
        recComponent = Nothing
    End Sub

    ''' <summary>
    ''' Only the header record and the warehouse cache are cleared here; recComponent, recOperation,
    ''' the loaded settings and the cached versioning flag are kept.
    ''' </summary>
    Public Sub ResetAllCache()
        rec = Nothing
        Call warehouse.ResetAllCache()
    End Sub

    ''' <summary>
    ''' Maps a numeric BOM item type to display text; any value outside 0 to 3, including negatives,
    ''' gives "N/A".
    ''' </summary>
    Public Function getBomTypeText(ByVal ID As Long) As String
        Select Case ID
            Case 0
                getBomTypeText = "Component"
            Case 1
                getBomTypeText = "Built Item" '.BoMBIAF_BUILT
            Case 2
                getBomTypeText = "Phantom Item" '.BoMBIAF_PHANTOM
            Case 3
                getBomTypeText = "Built/Bought" '.BoMBIAF_BUILTBOUGHT
            Case Else
                getBomTypeText = "N/A"
        End Select
    End Function

    ''' <summary>
    ''' Maps a numeric component line type to display text; 1 and any value outside 0 to 3 both give
    ''' "N/A".
    ''' </summary>
    Public Function getComponentTypeText(ByVal ID As Long) As String
        Select Case ID
            Case 0
                getComponentTypeText = "Component" ' BoMTCIAF_COMPONENT
            Case 1
                getComponentTypeText = "N/A"
            Case 2
                getComponentTypeText = "Subassembly" ' BoMTCIAF_SUBASSEMBLY
            Case 3
                getComponentTypeText = "Comment" ' BoMTCIAF_COMMENT
            Case Else
                getComponentTypeText = "N/A"
        End Select
    End Function

    ''' <summary>
    ''' Returns True when the stock item's BuiltBoughtDefaultMake flag is False, that is, when
    ''' bought is the default for the item.
    ''' </summary>
    Public Function getBoughtBuiltType(ByVal BOMCode As String) As Boolean
        Dim stockItem As Sage.Manufacturing.BusinessObjects.Sage200.Stock.MseStockItem = Sage.Manufacturing.BusinessObjects.Stock.Factories.MseStockItemFactory.Factory.Fetch(BOMCode)
        getBoughtBuiltType = Not stockItem.BuiltBoughtDefaultMake
        stockItem = Nothing
    End Function
    ''' <summary>
    ''' Stores the inverse of IsBought in BuiltBoughtDefaultMake and persists the stock item at once
    ''' through Update.
    ''' </summary>
    Public Function setBoughtBuiltType(ByVal BOMCode As String, ByVal IsBought As Boolean) As Boolean
        Dim stockItem As Sage.Manufacturing.BusinessObjects.Sage200.Stock.MseStockItem = Sage.Manufacturing.BusinessObjects.Stock.Factories.MseStockItemFactory.Factory.Fetch(BOMCode)
        stockItem.BuiltBoughtDefaultMake = Not IsBought
        CType(stockItem, Sage.Common.DataAccess.PersistentBusinessObject).Update()
        stockItem = Nothing
    End Function

    ''' <summary>
    ''' Finds a component line by its ID within the default build package of the BOM named by
    ''' BOMCode, which may carry a version suffix that GetRecord decodes.
    ''' </summary>
    Public Function GetComponentRecord(ByVal BOMCode As String, ByVal ComponentLineID As Long, Optional ByVal forceReRead As Boolean = False) As Boolean

        Call defaults.read() 'calling this moves the current bom pointer

        If GetRecord(BOMCode, False) Then

            ' A cached component line is reused when its line ID equals the one asked for and
            ' forceReRead is not set.
            If forceReRead = False Then
                If IsNothing(recComponent) = False Then
                    If ComponentLineID = recComponent.BomComponentLineID Then 'and the version is unchanged
                        Return True
                    End If
                End If
            End If

            ' Any exception while walking the build package is swallowed, so a missing build
            ' package or collection ends in a False result rather than an error.
            Try
                Dim lin As BomComponentLineCollection = rec.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection

                Dim Counter As Integer = 0
                ' The first line with a matching ID becomes recComponent; if none matches,
                ' recComponent keeps its earlier value and the function returns False.
                For Each comp As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomComponentLine In lin
                    If ComponentLineID = comp.BomComponentLineID Then
                        recComponent = comp
                        Return True
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same pattern as GetComponentRecord but over the operation lines of the default build
    ''' package, caching the match in recOperation.
    ''' </summary>
    Public Function GetOperationRecord(ByVal BOMCode As String, ByVal OperationLineID As Long, Optional ByVal forceReRead As Boolean = False) As Boolean

        Call defaults.read() 'calling this moves the current bom pointer

        If GetRecord(BOMCode, False) Then

            If forceReRead = False Then
                If IsNothing(recOperation) = False Then
                    If OperationLineID = recOperation.BomOperationLineID Then 'and the version is unchanged
                        Return True
                    End If
                End If
            End If

            ' Exceptions here are swallowed and give False, leaving recOperation as it was.
            Try
                Dim lin As BomOperationLineCollection = rec.BuildPackageSelector.DefaultBuildPackage.BomOperationLineCollection
                For Each comp As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomOperationLine In lin
                    If OperationLineID = comp.BomOperationLineID Then
                        recOperation = comp
                        Return True
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the first BOM version of the code whose status is Active, or Nothing when none is
    ''' active.
    ''' </summary>
    Public Function getActiveVersion(ByVal BOMCode As String) As BomRecord
        Dim Version As String = ""
        ' Strips any "_NNN.NN" suffix from the local copy of BOMCode, so "ABC_001.50" fetches
        ' every version of "ABC"; the decoded version itself is not used.
        bomCodeVersion.getCodeAndVersion(BOMCode, Version)

        Dim boms As BomRecordCollection = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordCollectionFactory.Factory.Fetch(UCase(BOMCode))
        Dim bom As BomRecord

        For Each bom In boms
            If CType(bom.BomVersionStatus, BomVersionStatus) = BomVersionStatus.Active Then
                Return bom
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans every version of the code and keeps the one with the highest BomVersion, e.g. versions
    ''' 1.00, 2.50 and 2.00 give the 2.50 record.
    ''' </summary>
    Public Function getLatestVersion(ByVal BOMCode As String) As BomRecord
        Dim ret As BomRecord = Nothing
        Dim boms As BomRecordCollection = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordCollectionFactory.Factory.Fetch(UCase(BOMCode))
        Dim latestBom As BomRecord = Nothing
        ' Starting at 0 with a strict greater-than means a version of 0 or below is never chosen,
        ' and the function then returns Nothing.
        Dim latestVer As Double = 0.0
        For Each bom As BomRecord In boms
            If IsNothing(bom) Then
            Else
                If bom.BomVersion > latestVer Then
                    latestBom = bom
                    latestVer = bom.BomVersion
                End If
            End If
        Next
        If IsNothing(latestBom) = False Then
            ret = latestBom
        End If
        latestBom = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Loads the BOM header for a text code that may carry an encoded version; returns True when
    ''' rec holds a record afterwards.
    ''' </summary>
    Public Function GetRecord(ByVal StkCode As String, Optional ByVal forceReRead As Boolean = False) As Boolean
        Call defaults.read() 'calling this moves the current bom pointer

        Dim Version As String = ""
        ' StkCode is passed by value into this method, so splitting it here only changes the local
        ' copy: for "ABC_001.50" StkCode becomes "ABC" and Version "1.50", while an unencoded code
        ' leaves Version empty.
        Call acc.curDB.manufacturing.bom.bomCodeVersion.getCodeAndVersion(StkCode, Version)

        If forceReRead = False Then
            If IsNothing(rec) = False Then
                ' The cached record is reused only when both code and version match, unless
                ' forceReRead is set. An empty version is always fetched again.
                If StkCode = rec.Reference.ToString AndAlso Version <> "" AndAlso Version = rec.BomVersion Then 'and the version is unchanged
                    Return True
                End If
            End If
        End If

        ' An empty version asks the factory for the code alone, which leaves the choice of version
        ' to the factory.
        If Version = "" Then
            rec = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.Fetch(StkCode)
        Else
            rec = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.Fetch(StkCode, Version)
        End If
        Return IsNothing(rec) = False

    End Function

    ''' <summary>
    ''' Same as the other GetRecord, but the caller passes the code and version separately, so no
    ''' suffix decoding takes place.
    ''' </summary>
    Public Function GetRecord(ByVal StkCode As String, ByVal Ver As String, Optional ByVal forceReRead As Boolean = False) As Boolean
        Call defaults.read() 'calling this moves the current bom pointer

        If forceReRead = False Then
            If IsNothing(rec) = False Then
                If StkCode = rec.Reference.ToString AndAlso Ver <> "" AndAlso Ver = rec.BomVersion Then 'and the version is unchanged
                    Return True
                End If
            End If
        End If

        If Ver = "" Then
            rec = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.Fetch(StkCode)
        Else
            rec = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.Fetch(StkCode, Ver)
        End If
        Return IsNothing(rec) = False

    End Function

    ''' <summary>
    ''' Sets DataErrorText only on failure; on success it is left as the caller passed it.
    ''' </summary>
    Public Function validate(ByVal TxtStkCode As String, ByRef DataErrorText As String) As Boolean
        Dim tmpRes As Boolean = False
        If GetRecord(TxtStkCode) Then
            tmpRes = True
        Else
            DataErrorText = "Invalid stock BOM code '" & TxtStkCode & "'"
        End If
        Return tmpRes
    End Function

    ''' <summary>
    ''' Returns "#INVALID" for an empty code or an unknown BOM; a successful lookup also leaves rec
    ''' pointing at that BOM.
    ''' </summary>
    Public Function GetName(ByVal TxtStkCode As String) As String
        GetName = "#INVALID"
        If TxtStkCode = "" Then
        Else
            If GetRecord(TxtStkCode) Then
                GetName = rec.Description
            End If
        End If
    End Function

    ''' <summary>
    ''' Searches stock items that are flagged as BOM items and returns a plain stock code without
    ''' any version suffix, or "" when nothing is chosen.
    ''' </summary>
    Public Function SearchForTyedSoFarNoVersion(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        SearchForTyedSoFarNoVersion = ""

        Dim doFullNameSearch As Boolean = False
        Dim doPartNumberSearch As Boolean = False
        ' Fills doFullNameSearch and doPartNumberSearch from the typed text; they select which
        ' filter is added below.
        Call settings.ShouldDoAFullNameSearch(TyedSoFar, doFullNameSearch, doPartNumberSearch)

        ' Empty text with no full-name search returns "" at once, without querying.
        If TyedSoFar = "" And doFullNameSearch = False Then
        Else
            Dim frmTmp As New frmDisplayList2Col

            frmTmp.ListViewBox.Items.Clear()

            Dim ty As String = ""
            Dim tx As String = ""

            Dim itmCount As Long = 0
            Dim SingleCode As String = ""

            Dim TyedLen As Integer = Len(TyedSoFar)
            Dim TyedUC As String = UCase(TyedSoFar)


            Dim itm As New Sage.Accounting.Stock.StockItems
            ' In full-name mode no text filter is added, so every stock item with a non-zero
            ' BOMItemType is listed.
            If doFullNameSearch Then '... cant be done atm
            Else
                ' Part-number mode matches the text anywhere in the item name, e.g. "BOLT" matches
                ' "HEX BOLT M6"; otherwise the code must start with the text.
                If doPartNumberSearch Then
                    Dim f5 As New Sage.ObjectStore.Filter
                    f5.Name = "Name"
                    f5.FilterOperator = FilterOperator.Like
                    f5.Value = "%" & TyedSoFar & "%"
                    itm.Query.Filters.Add(f5)
                Else
                    Dim f5 As New Sage.ObjectStore.Filter
                    f5.Name = "Code"
                    f5.FilterOperator = FilterOperator.Like
                    f5.Value = TyedSoFar & "%"
                    itm.Query.Filters.Add(f5)
                End If
            End If
            Dim f3 As New Sage.ObjectStore.Filter
            f3.Name = "BOMItemType"
            f3.FilterOperator = FilterOperator.NotEqual
            ' Excludes items whose BOM item type is 0, which getBomTypeText labels "Component".
            f3.Value = 0
            itm.Query.Filters.Add(f3)
            itm.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))
            itm.Find()

            ' The first row is remembered and preselected so that a single match can be returned
            ' without showing the list.
            For Each itemDetail As Sage.Accounting.Stock.StockItem In itm
                If itmCount = 0 Then
                    SingleCode = itemDetail.Code
                End If

                Dim li As New ListViewItem
                li.Text = itemDetail.Code
                li.SubItems.Add(itemDetail.Name)

                If itmCount = 0 Then
                    li.Selected = True
                End If
                frmTmp.ListViewBox.Items.Add(li)
                itmCount += 1
            Next
            ' Exactly one match returns it straight away; two or more open the pick list; zero
            ' leaves the result as "".
            If itmCount = 1 Then
                If andReturnCommaName Then
                    ' With andReturnCommaName the result becomes "code, description", e.g. "ABC,
                    ' Widget", where the description comes from the BOM header through GetName, or
                    ' "#INVALID" when no BOM record is found.
                    SearchForTyedSoFarNoVersion = SingleCode & ", " & GetName(SingleCode)
                Else
                    SearchForTyedSoFarNoVersion = SingleCode
                End If
            Else

                If itmCount > 0 Then
                    frmTmp.Text = WindowTitle
                    frmTmp.SetColWidth(0, "Code", 150)
                    frmTmp.SetColWidth(1, "Description", -1)

                    Dim dlgres As System.Windows.Forms.DialogResult = frmTmp.ShowDialog()

                    ' Only a confirmed choice in the dialog sets the result; cancelling leaves "".
                    If frmTmp.retOk Then
                        SearchForTyedSoFarNoVersion = frmTmp.ret_Code

                        If andReturnCommaName Then
                            SearchForTyedSoFarNoVersion = SearchForTyedSoFarNoVersion & ", " & GetName(SearchForTyedSoFarNoVersion)
                        End If
                    End If
                End If
            End If

            frmTmp = Nothing
        End If

    End Function

    ''' <summary>
    ''' Searches BOM headers and returns a code that includes the version suffix when versioning is
    ''' on, so each version of a BOM appears as its own row.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        SearchForTyedSoFar = ""

        Dim doFullNameSearch As Boolean = False
        Dim doPartNumberSearch As Boolean = False
        Call settings.ShouldDoAFullNameSearch(TyedSoFar, doFullNameSearch, doPartNumberSearch)

        If TyedSoFar = "" And doFullNameSearch = False Then
        Else
            Dim frmTmp As New frmDisplayList2ColWIde

            frmTmp.ListViewBox.Items.Clear()

            Dim ty As String = ""
            Dim tx As String = ""

            Dim itmCount As Long = 0
            Dim SingleCode As String = ""

            Dim TyedLen As Integer = Len(TyedSoFar)
            Dim TyedUC As String = UCase(TyedSoFar)


            Dim itm As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecordCollection = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordCollectionFactory.Factory.CreateNew
            If doFullNameSearch Then '... cant be done atm
            Else
                ' Part-number mode matches the text anywhere in the BOM description; otherwise the
                ' BOM reference must start with the text.
                If doPartNumberSearch Then
                    Dim f5 As New Sage.ObjectStore.Filter
                    f5.Name = "Description"
                    f5.FilterOperator = FilterOperator.Like
                    f5.Value = "%" & TyedSoFar & "%"
                    itm.Query.Filters.Add(f5)
                Else
                    Dim f5 As New Sage.ObjectStore.Filter
                    f5.Name = "Reference"
                    f5.FilterOperator = FilterOperator.Like
                    f5.Value = TyedSoFar & "%"
                    itm.Query.Filters.Add(f5)
                End If
            End If
            itm.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))
            itm.Find()

            For Each itemDetail As BomRecord In itm
                If itmCount = 0 Then
                    ' The code is built the same way as the list rows, so a lone match returns,
                    ' for example, "ABC_001.50" rather than "ABC" when versioning is on.
                    SingleCode = acc.curDB.manufacturing.bom.bomCodeVersion.createTxtStkCode(itemDetail.Reference, itemDetail.BomVersion)
                End If

                Dim li As New ListViewItem
                li.Text = acc.curDB.manufacturing.bom.bomCodeVersion.createTxtStkCode(itemDetail.Reference, itemDetail.BomVersion)
                li.SubItems.Add(itemDetail.Description)

                If itmCount = 0 Then
                    li.Selected = True
                End If
                frmTmp.ListViewBox.Items.Add(li)
                itmCount += 1
            Next
            If itmCount = 1 Then
                If andReturnCommaName Then
                    SearchForTyedSoFar = SingleCode & ", " & GetName(SingleCode)
                Else
                    SearchForTyedSoFar = SingleCode
                End If
            Else

                If itmCount > 0 Then
                    frmTmp.Text = WindowTitle
                    ' The code column is wider than in the stock-item search, leaving room for the
                    ' version suffix.
                    frmTmp.SetColWidth(0, "Code", 200)
                    frmTmp.SetColWidth(1, "Description", -1)

                    Dim dlgres As System.Windows.Forms.DialogResult = frmTmp.ShowDialog()

                    If frmTmp.retOk Then
                        SearchForTyedSoFar = frmTmp.ret_Code

                        If andReturnCommaName Then
                            ' GetName goes through GetRecord, which decodes the suffix again, so
                            ' the description belongs to the exact version picked.
                            SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
                        End If
                    End If
                End If
            End If

            frmTmp = Nothing
        End If

    End Function

    ''' <summary>
    ''' Encodes a BOM version into a stock code and decodes it back, but only when versioning is
    ''' enabled; with versioning off, codes pass through unchanged.
    ''' </summary>
    Public Class SageLine200bomCodeVersion
        ''' <summary>
        ''' Cached copy of the version-control setting, loaded on first use and kept until
        ''' ResetCacheSoft.
        ''' </summary>
        Private useBomVersioning As Boolean = False
        Private useBomVersioningHasBeenSet As Boolean = False

        ''' <summary>
        ''' Only marks the flag stale; the setting is read again on the next encode or decode call.
        ''' </summary>
        Public Sub ResetCacheSoft()
            useBomVersioningHasBeenSet = False
        End Sub

        Public Sub setVersioningON()
            ' Reads the setting through acc.curDB.manufacturing.bom.defaults, not through the
            ' defaults field of any particular SageLine200bom instance.
            useBomVersioning = acc.curDB.manufacturing.bom.defaults.useBomVersioning()
            useBomVersioningHasBeenSet = True
        End Sub

        ''' <summary>
        ''' Appends "_" plus the version formatted to three integer digits and two decimals, e.g.
        ''' ("ABC", "1.5") gives "ABC_001.50"; an empty version returns the code alone.
        ''' </summary>
        Public Function createTxtStkCode(ByVal StkCode As String, ByVal Version As String) As String
            If useBomVersioningHasBeenSet = False Then
                Call setVersioningON()
            End If

            If useBomVersioning Then
                If Version = "" Then
                    Return StkCode
                Else
                    ' Val reads the leading number of the text, so a version that does not start
                    ' with digits formats as "_000.00".
                    Dim VersionNum As Double = Val(Version)
                    Dim sVersion As String = "_" & Format(VersionNum, "000.00")
                    Return StkCode & sVersion
                End If
            Else
                Return StkCode
            End If
        End Function

        ''' <summary>
        ''' Checks the fixed suffix layout: in "ABC_001.50" (length 10) the "." sits at position 8
        ''' (length minus 2) and the "_" at position 4 (length minus 6).
        ''' </summary>
        Public Function isVersionEncoded(ByVal TxtStkCode As String) As Boolean
            If useBomVersioningHasBeenSet = False Then
                Call setVersioningON()
            End If

            If useBomVersioning Then
                ' Codes of six characters or fewer are too short to hold the seven-character
                ' suffix and are treated as unversioned.
                If Len(TxtStkCode) > 6 Then
                    If Mid(TxtStkCode, Len(TxtStkCode) - 2, 1) = "." And Mid(TxtStkCode, Len(TxtStkCode) - 6, 1) = "_" Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Splits an encoded code in place: "ABC_001.50" leaves StkCode "ABC" and Version "1.50";
        ''' the last six characters are read as the number, and the seven-character suffix including
        ''' "_" is removed.
        ''' </summary>
        Public Sub getCodeAndVersion(ByRef StkCode As String, ByRef Version As String)
            If useBomVersioningHasBeenSet = False Then
                Call setVersioningON()
            End If

            ' When versioning is on but the code has no suffix, both arguments are left unchanged,
            ' so callers pass an empty Version to get an unversioned lookup.
            If useBomVersioning Then
                If isVersionEncoded(StkCode) Then
                    Dim tmp As String = StkCode
                    Dim sVersion As String = Mid(tmp, Len(tmp) - 5, 6)
                    Version = Format(Val(sVersion), "0.00")
                    StkCode = Left(tmp, Len(tmp) - 7)
                End If
            Else
                Version = ""
            End If
        End Sub

        ''' <summary>
        ''' Drops the first two characters when the text contains "_", undoing the status prefix
        ''' that getBOMversionString adds, e.g. "A_1.50" gives "1.50"; text without "_" is returned
        ''' unchanged.
        ''' </summary>
        Public Function getBOMversionFromString(ByVal FullVersionString As String) As String
            getBOMversionFromString = ""
            If InStr(FullVersionString, "_") > 0 Then
                If (Len(FullVersionString) > 2) Then
                    Return Right(FullVersionString, Len(FullVersionString) - 2)
                Else
                    Return ""
                End If
            Else
                Return FullVersionString
            End If
        End Function


        ''' <summary>
        ''' Prefixes the version with a one-letter status code and "_", e.g. an Active version 1.50
        ''' gives "A_1.50"; an unlisted status gives "?".
        ''' </summary>
        Public Function getBOMversionString(ByVal bomRecord As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord) As String
            getBOMversionString = ""
            Select Case bomRecord.BomVersionStatus
                Case BomVersionStatus.Active
                    getBOMversionString = "A"
                Case BomVersionStatus.Historic
                    getBOMversionString = "H"
                Case BomVersionStatus.None
                    getBOMversionString = "N"
                Case BomVersionStatus.Obsolete
                    getBOMversionString = "O"
                Case BomVersionStatus.Review
                    getBOMversionString = "R"
                Case Else
                    getBOMversionString = "?"
            End Select
            Return getBOMversionString & "_" & bomRecord.BomVersion
        End Function
    End Class

    ''' <summary>
    ''' Caches the Sage BOM settings in private fields; each accessor loads them on first use, and
    ''' ResetCacheSoft makes the next accessor load them again.
    ''' </summary>
    Public Class SageLine200bomDefaults
        ''' <summary>
        ''' Set only by read and cleared by ResetCacheSoft.
        ''' </summary>
        Private hasBeenRead As Boolean = False

        Private _useBomVersioning As Boolean = False

        Private _opSeqByReferance As Boolean = False
        Private _compSeqByStockCode As Boolean = False

        Private _compSeqInterval As Long = 0
        Private _compSeqStart As Long = 0
        Private _opSeqInterval As Long = 0
        Private _opSeqStart As Long = 0
        Private _allowActiveBOMsAmend As Boolean = False
        Private _useSpecificVersionForSubComponents As Boolean = False
        Private _operationSeqStart As Long = 0
        Private _operationSeqInterval As Long = 0

        ''' <summary>
        ''' Unlike the other accessors, this value and operationSeqInterval are not taken from the
        ''' BOM settings; read always sets them to 0 and 4.
        ''' </summary>
        Public Function operationSeqStart() As Long
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _operationSeqStart
        End Function
        Public Function operationSeqInterval() As Long
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _operationSeqInterval
        End Function

        Public Function allowActiveBOMsAmend() As Boolean
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _allowActiveBOMsAmend
        End Function

        Public Function useSpecificVersionForSubComponents() As Boolean
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _useSpecificVersionForSubComponents
        End Function

        Public Function useBomVersioning() As Boolean
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _useBomVersioning
        End Function

        Public Function opSeqByReferance() As Boolean
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _opSeqByReferance
        End Function
        Public Function compSeqByStockCode() As Boolean
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _compSeqByStockCode
        End Function

        Public Function compSeqInterval() As Long
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _compSeqInterval
        End Function
        Public Function compSeqStart() As Long
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _compSeqStart
        End Function
        Public Function opSeqInterval() As Long
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _opSeqInterval
        End Function
        Public Function opSeqStart() As Long
            If hasBeenRead = False Then
                Me.read()
            End If
            Return _opSeqStart
        End Function

        ''' <summary>
        ''' Fetches the settings object and copies each value into its private field every time it
        ''' is called, whether or not they were already loaded; GetRecord and the line lookups call
        ''' it on each use.
        ''' </summary>
        Public Sub read()
            Dim billOfMaterial As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomSetting = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomSettingFactory.Factory.Fetch

            With billOfMaterial
                ' CType to Long and Boolean converts the settings values into the field types used
                ' by the accessors.
                _compSeqInterval = CType(.ComponentSequenceInterval, Long)
                _compSeqStart = CType(.ComponentSequenceStart, Long)
                _opSeqInterval = CType(.OperationSequenceInterval, Long)
                _opSeqStart = CType(.OperationSequenceStart, Long)
                _opSeqByReferance = CType(.OrderSequenceByReference, Boolean)
                _compSeqByStockCode = CType(.OrderSequenceByStockCode, Boolean)
                _useBomVersioning = CType(.UseVersionControl, Boolean)
                _allowActiveBOMsAmend = CType(.AllowEditOfActiveBoms, Boolean)
                _useSpecificVersionForSubComponents = CType(.UseSpecificVersionForSubassemblies, Boolean)
                _operationSeqStart = 0
                _operationSeqInterval = 4

            End With
            hasBeenRead = True

        End Sub

        Public Sub ResetCacheSoft()
            hasBeenRead = False
        End Sub
    End Class

End Class

''It is Important to realise that the Components are not available
' from the sage factory for a BOM. You have to select the BOM Record
' from the sage factory first and then the component records are
' available from the BOM object


Public Class SageLine200costHeading
    ''These are the objects that help get at the CostHeading object
    Public costHeading As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading
    ''CostHeading has no children so
    ''we dont need anything like the components, operations of the BOM object

    Public Sub ResetCacheSoft()
        costHeading = Nothing
    End Sub

    Public Sub ResetAllCache()
        costHeading = Nothing
    End Sub

    ''' <summary>
    ''' Looks up a cost heading by exact name and caches it; a cached heading whose name equals ref
    ''' is returned without a query unless forceReRead is set.
    ''' </summary>
    Public Function GetRecord(ByVal ref As String, Optional ByVal forceReRead As Boolean = False) As Boolean

        If forceReRead = False Then
            If IsNothing(costHeading) = False Then
                If ref = costHeading.Name Then
                    Return True
                End If
            End If
        End If

        ' Any exception during the query is swallowed and the function returns False.
        Try
            Dim ch As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeadingCollection = Sage.Manufacturing.BusinessObjects.SystemManager.Factories.CostHeadingCollectionFactory.Factory.CreateNew
            Dim f1 As New Sage.ObjectStore.Filter
            f1.Name = "Name"
            f1.Value = ref
            f1.FilterOperator = FilterOperator.Equal
            ch.Query.Filters.Add(f1)
            ch.Find()
            ' The first matching heading replaces the cached one, so a lookup that finds nothing
            ' can also clear the cache.
            costHeading = ch.First
            If IsNothing(costHeading) = False Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets DataErrorText only when the name is not found.
    ''' </summary>
    Public Function validate(ByVal ref As String, ByRef DataErrorText As String) As Boolean
        Dim tmpRes As Boolean = False
        If GetRecord(ref) Then
            tmpRes = True
        Else
            DataErrorText = "Invalid Cost Heading code '" & ref & "'"
        End If
        Return tmpRes
    End Function
    ''' <summary>
    ''' Returns "#INVALID" for an empty or unknown name; a found heading returns its own name, so
    ''' the result equals ref.
    ''' </summary>
    Public Function GetName(ByVal ref As String) As String
        GetName = "#INVALID"
        If ref = "" Then
        Else
            If GetRecord(ref) Then
                GetName = costHeading.Name
            End If
        End If
    End Function

    ''' <summary>
    ''' Searches cost headings by name and returns the chosen name, or "" when nothing is chosen.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        SearchForTyedSoFar = ""

        Dim doFullNameSearch As Boolean = False
        Dim doPartNumberSearch As Boolean = False
        Call settings.ShouldDoAFullNameSearch(TyedSoFar, doFullNameSearch, doPartNumberSearch)

        If TyedSoFar = "" And doFullNameSearch = False Then
        Else
            Dim frmTmp As New frmDisplayList2Col

            frmTmp.ListViewBox.Items.Clear()

            Dim ty As String = ""
            Dim tx As String = ""

            Dim itmCount As Long = 0
            Dim SingleCode As String = ""

            Dim TyedLen As Integer = Len(TyedSoFar)
            Dim TyedUC As String = UCase(TyedSoFar)


            Dim itm As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeadingCollection = Sage.Manufacturing.BusinessObjects.SystemManager.Factories.CostHeadingCollectionFactory.Factory.CreateNew
            If doFullNameSearch Then '... cant be done atm
            Else
                ' Both modes filter on Name: part-number mode matches the text anywhere, otherwise
                ' the name must start with it.
                If doPartNumberSearch Then
                    Dim f5 As New Sage.ObjectStore.Filter
                    f5.Name = "Name"
                    f5.FilterOperator = FilterOperator.Like
                    f5.Value = "%" & TyedSoFar & "%"
                    itm.Query.Filters.Add(f5)
                Else
                    Dim f5 As New Sage.ObjectStore.Filter
                    f5.Name = "Name"
                    f5.FilterOperator = FilterOperator.Like
                    f5.Value = TyedSoFar & "%"
                    itm.Query.Filters.Add(f5)
                End If
            End If
            itm.Query.Sorts.Add(New Sage.ObjectStore.Sort("Name", True))
            itm.Find()

            For Each itemDetail As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading In itm
                If itmCount = 0 Then
                    SingleCode = itemDetail.Name
                End If

                Dim li As New ListViewItem
                li.Text = itemDetail.Name
                ' Headings have only a name here, so the same value fills both list columns.
                li.SubItems.Add(itemDetail.Name)

                If itmCount = 0 Then
                    li.Selected = True
                End If
                frmTmp.ListViewBox.Items.Add(li)
                itmCount += 1
            Next
            If itmCount = 1 Then
                If andReturnCommaName Then
                    ' Because GetName returns the name itself, the comma form repeats it, e.g.
                    ' "LABOUR, LABOUR".
                    SearchForTyedSoFar = SingleCode & ", " & GetName(SingleCode)
                Else
                    SearchForTyedSoFar = SingleCode
                End If
            Else

                ' With no matches the dialog is not shown and the result stays "".
                If itmCount > 0 Then
                    frmTmp.Text = WindowTitle
                    frmTmp.SetColWidth(0, "Code", 150)
                    frmTmp.SetColWidth(1, "Description", -1)

                    Dim dlgres As System.Windows.Forms.DialogResult = frmTmp.ShowDialog()

                    If frmTmp.retOk Then
                        SearchForTyedSoFar = frmTmp.ret_Code

                        If andReturnCommaName Then
                            SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
                        End If
                    End If
                End If
            End If

            frmTmp = Nothing
        End If

    End Function

End Class
