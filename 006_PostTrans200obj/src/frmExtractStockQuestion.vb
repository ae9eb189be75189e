''' <summary>
''' Shows a dialog that collects stock extraction options and reports the user's choice to the
''' caller through retOK. On load it restores the control values from a settings file keyed by the
''' network directory, the current cell and the active sheet name. It then fills the analysis
''' category lists from StkAnalysis, so the caller must assign StkAnalysis before showing the form.
''' Each action button sets retOK to a marker string and hides the form rather than closing it, so
''' the caller can still read retOK and the controls afterwards. Leave handlers pass lookup text
''' boxes to acc.curDB.searchFor, and leaving the supplier, alternative stock or location filter
''' non-empty clears the other two.
''' </summary>
Public Class frmExtractStockQuestion
    ''' <summary>
    ''' Stays empty until a button sets it to #OVERITE, #ADD, #CANCEL or #UPDATEEXISTING; the caller
    ''' reads it after the form hides.
    ''' </summary>
    Public retOK As String = ""
    Public StkAnalysis As SageLine200StkAnalysis
    ''' <summary>
    ''' When this is non-empty, InpSupplier is left out of both loading and saving, so the stored
    ''' supplier neither replaces nor is replaced by the box's current value.
    ''' </summary>
    Public supplierAccountToExtract As String = ""

    Private Sub frmExtractQuestion_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any error is skipped, such as a missing settings file or an unset StkAnalysis, so the
        ' form still shows; settings are loaded with flag 0 before the category lists are filled.
        On Error Resume Next
        LoadOrSaveFormText(0)
        LoadAnal()
    End Sub

    ''' <summary>
    ''' Fills ListBox1 with the categories and shows the stored selection summary in the label.
    ''' Selecting index 0 raises SelectedIndexChanged, which fills CheckedListBox1 for the first
    ''' category; on an empty list the assignment fails and Resume Next skips it.
    ''' </summary>
    Public Sub LoadAnal()

        On Error Resume Next
        StkAnalysis.LoadAllCategoryToListBox(ListBox1)
        LabelSearchAnalysis.Text = StkAnalysis.GetPersitantListToText
        ListBox1.SelectedIndex = 0
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        ' CategoryChange is also called before each save and when the first tab is reselected, so
        ' StkAnalysis is handed the current state of both list boxes before SavePersitantList
        ' runs.
        StkAnalysis.CategoryChange(ListBox1, CheckedListBox1)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        On Error Resume Next
        ' Button1 and Button2 differ only in this marker; both pass the list box state to
        ' StkAnalysis, save the form text and save the analysis list before hiding.
        retOK = "#OVERITE"
        StkAnalysis.CategoryChange(ListBox1, CheckedListBox1)
        LoadOrSaveFormText(-1)
        StkAnalysis.SavePersitantList()
        Me.Hide()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        On Error Resume Next
        retOK = "#ADD"
        StkAnalysis.CategoryChange(ListBox1, CheckedListBox1)
        LoadOrSaveFormText(-1)
        StkAnalysis.SavePersitantList()
        Me.Hide()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        On Error Resume Next
        ' Cancel still saves the form text with flag -1 but does not save the analysis list.
        retOK = "#CANCEL"
        LoadOrSaveFormText(-1)
        Me.Hide()
    End Sub

    Private Sub Button68_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button68.Click
        Globals.windowManager.DoHelpInSettings("Sage200:Extract")
    End Sub

    ''' <summary>
    ''' SaveFlg 0 loads and -1 saves. With 0 the location list is filled after loading and the store
    ''' box is not read first; with -1 the store box is filled from the checked locations before
    ''' saving and the list is not refilled. Any other value does both steps.
    ''' </summary>
    Public Sub LoadOrSaveFormText(ByVal SaveFlg As Integer)
        ' The file name joins three values: with a network directory D, cell C and sheet S the
        ' path is D\C_S, so each cell and sheet pair keeps its own settings.
        Dim zp As New zpersistantForm(SaveFlg, Globals.settings.NetWorkDirectory + "\" + Globals.templateStructControl.GetCurrentAlCell + "_" + Globals.excelHelper.ActiveSheetGetName)
        With zp
            .LoadOrSaveFormText_Start()
            .MakeTxtPersistant(CheckResizeCols, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpActive, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpInactive, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpCatIncludeCode, zpersistantForm.fieldType.checkBox, False)
            .MakeTxtPersistant(InpStockGroup, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpAltStock, zpersistantForm.fieldType.textBox, Nothing)
            ' Skipped when the caller has supplied a supplier account, so that value is kept.
            If supplierAccountToExtract = "" Then
                .MakeTxtPersistant(InpSupplier, zpersistantForm.fieldType.textBox, Nothing)
            End If
            .MakeTxtPersistant(InpLocation, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpTLUnitPrice, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpGroupByCategory, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpRollUp, zpersistantForm.fieldType.checkBox, False)
            .MakeTxtPersistant(InpCategories, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpAltStock, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpBomCode, zpersistantForm.fieldType.textBox, Nothing)
            .MakeTxtPersistant(InpBOMsubAssChk, zpersistantForm.fieldType.checkBox, False)
            .MakeTxtPersistant(InpBomIncBuiltChk, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpBomIncPahntomChk, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpBomIncBoughtChk, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpBomStkBuilt, zpersistantForm.fieldType.checkBox, False)
            .MakeTxtPersistant(InpBomStkPhantom, zpersistantForm.fieldType.checkBox, False)
            .MakeTxtPersistant(InpBomStkBought, zpersistantForm.fieldType.checkBox, False)
            .MakeTxtPersistant(InpBOMStkComponent, zpersistantForm.fieldType.checkBox, False)
            .MakeTxtPersistant(InpBinsWriteBLANK, zpersistantForm.fieldType.checkBox, True)
            .MakeTxtPersistant(InpBinsWriteBLANKall, zpersistantForm.fieldType.checkBox, True)
            ' The order matters: the checked locations must be copied into the hidden store box
            ' before it is persisted, and on load the list can only be checked once the store box
            ' holds its loaded text.
            If SaveFlg <> 0 Then locationIDlistStore.Text = locationListGet() 'GET BEFORE SAVE
            .MakeTxtPersistant(locationIDlistStore, zpersistantForm.fieldType.textBox, Nothing)
            If SaveFlg <> -1 Then locationListPopulate() 'POPULATE AFTER LOAD
            .LoadOrSaveFormText_End()
        End With
    End Sub

    Private Sub InpStockGroup_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpStockGroup.Leave
        ' The filter fields pass True as the third argument, while the price band and location
        ' minimum fields below pass False.
        acc.curDB.searchFor("StockGroup", InpStockGroup, True)
    End Sub
    Private Sub InpAltStock_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpAltStock.Leave
        acc.curDB.searchFor("Stock", InpAltStock, True)
        ' Only clears the other two filters when this one has text; leaving it empty changes
        ' nothing else.
        If (InpAltStock.Text <> "") Then
            InpSupplier.Text = ""
            InpLocation.Text = ""
        End If
    End Sub

    Private Sub InpSupplier_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpSupplier.Leave
        acc.curDB.searchFor("Supp", InpSupplier, True)
        If (InpSupplier.Text <> "") Then
            InpAltStock.Text = ""
            InpLocation.Text = ""
        End If
    End Sub

    Private Sub InpLocation_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpLocation.Leave
        acc.curDB.searchFor("Loc", InpLocation, True)
        If (InpLocation.Text <> "") Then
            InpSupplier.Text = ""
            InpAltStock.Text = ""
        End If
    End Sub

    Private Sub StSellPrice1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice1.Leave
        ' The ten price band boxes each look up the PriceBands table with the same call, differing
        ' only in the control passed.
        acc.curDB.searchFor("PriceBands", StSellPrice1, False)
    End Sub
    Private Sub StSellPrice2_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice2.Leave
        acc.curDB.searchFor("PriceBands", StSellPrice2, False)
    End Sub
    Private Sub StSellPrice3_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice3.Leave
        acc.curDB.searchFor("PriceBands", StSellPrice3, False)
    End Sub
    Private Sub StSellPrice4_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice4.Leave
        acc.curDB.searchFor("PriceBands", StSellPrice4, False)
    End Sub
    Private Sub StSellPrice5_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice5.Leave
        acc.curDB.searchFor("PriceBands", StSellPrice5, False)
    End Sub
    Private Sub StSellPrice6_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice6.Leave
        acc.curDB.searchFor("PriceBands", StSellPrice6, False)
    End Sub
    Private Sub StSellPrice7_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice7.Leave
        acc.curDB.searchFor("PriceBands", StSellPrice7, False)
    End Sub
    Private Sub StSellPrice8_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice8.Leave
        acc.curDB.searchFor("PriceBands", StSellPrice8, False)
    End Sub
    Private Sub StSellPrice9_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice9.Leave
        acc.curDB.searchFor("PriceBands", StSellPrice9, False)
    End Sub
    Private Sub StSellPrice10_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StSellPrice10.Leave
        acc.curDB.searchFor("PriceBands", StSellPrice10, False)
    End Sub


    Private Sub StLoc1Min1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min1.Leave
        ' The ten location boxes each look up the Loc table with the same call, differing only in
        ' the control passed.
        acc.curDB.searchFor("Loc", StLoc1Min1, False)
    End Sub
    Private Sub StLoc1Min2_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min2.Leave
        acc.curDB.searchFor("Loc", StLoc1Min2, False)
    End Sub
    Private Sub StLoc1Min3_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min3.Leave
        acc.curDB.searchFor("Loc", StLoc1Min3, False)
    End Sub
    Private Sub StLoc1Min4_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min4.Leave
        acc.curDB.searchFor("Loc", StLoc1Min4, False)
    End Sub
    Private Sub StLoc1Min5_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min5.Leave
        acc.curDB.searchFor("Loc", StLoc1Min5, False)
    End Sub
    Private Sub StLoc1Min6_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min6.Leave
        acc.curDB.searchFor("Loc", StLoc1Min6, False)
    End Sub
    Private Sub StLoc1Min7_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min7.Leave
        acc.curDB.searchFor("Loc", StLoc1Min7, False)
    End Sub
    Private Sub StLoc1Min8_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min8.Leave
        acc.curDB.searchFor("Loc", StLoc1Min8, False)
    End Sub
    Private Sub StLoc1Min9_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min9.Leave
        acc.curDB.searchFor("Loc", StLoc1Min9, False)
    End Sub
    Private Sub StLoc1Min10_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StLoc1Min10.Leave
        acc.curDB.searchFor("Loc", StLoc1Min10, False)
    End Sub

    ''' <summary>
    ''' Sets the filter, status and bill of materials boxes to fixed values; CheckResizeCols, the
    ''' bins boxes and the location list are not touched here.
    ''' </summary>
    Private Sub Button4_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click

        InpBomCode.Text = ""
        InpAltStock.Text = ""
        InpLocation.Text = ""
        InpSupplier.Text = ""
        InpCategories.Text = ""
        InpStockGroup.Text = ""

        InpActive.Checked = True
        InpInactive.Checked = True

        InpCatIncludeCode.Checked = False

        InpTLUnitPrice.Checked = False

        InpGroupByCategory.Checked = False
        InpRollUp.Checked = False

        InpBOMsubAssChk.Checked = False
        InpBomIncBuiltChk.Checked = True
        InpBomIncPahntomChk.Checked = True
        InpBomIncBoughtChk.Checked = True

        InpBomStkBuilt.Checked = False
        InpBomStkPhantom.Checked = False
        InpBomStkBought.Checked = False
        InpBOMStkComponent.Checked = False

        ' The categories are reloaded before the selection is cleared, and the cleared selection
        ' is saved at once so the label shows the empty state.
        LoadAnal()


        StkAnalysis.ClearSelected()
        StkAnalysis.SavePersitantList()
        LabelSearchAnalysis.Text = StkAnalysis.GetPersitantListToText


        LoadAnal()

        StkAnalysis.ClearSelected()
        StkAnalysis.SavePersitantList()
        LabelSearchAnalysis.Text = StkAnalysis.GetPersitantListToText

    End Sub


    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub CheckedListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckedListBox1.SelectedIndexChanged

    End Sub

    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TabControl1.SelectedIndexChanged

    End Sub

    Private Sub TabControl1_Selected(ByVal sender As Object, ByVal e As TabControlEventArgs) Handles TabControl1.Selected
        ' Runs only when the first tab becomes selected; the category state is saved and the
        ' summary label refreshed.
        If TabControl1.SelectedIndex = 0 Then
            StkAnalysis.CategoryChange(ListBox1, CheckedListBox1)
            StkAnalysis.SavePersitantList()
            LabelSearchAnalysis.Text = StkAnalysis.GetPersitantListToText
        End If
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' This choice saves neither the form text nor the analysis list before hiding.
        retOK = "#UPDATEEXISTING"
        Me.Hide()
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        On Error Resume Next

        Dim s As String
        Dim file As String

        ' Writes the stock group list to a text file in the local working directory and opens it;
        ' errors are skipped, so a failed write or open gives no message.
        s = acc.curDB.stock.lookup.stockGroup.GetStockGroupsToString
        file = Globals.settings.LocalWokingDirectory & "\tempOutput.txt"
        Tools.file.WriteTextToFile(file, s, -1, -1)
        Tools.file.OpenDocument(file)
    End Sub

    ''' <summary>
    ''' Despite its name, this handler runs on Leave, like the other lookup fields.
    ''' </summary>
    Private Sub InpBomCode_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InpBomCode.Leave
        On Error Resume Next
        acc.curDB.searchFor("ManBOMCode", InpBomCode, True)
    End Sub

    Private Sub locationListPopulate()
        ' Checks the items in InpLocationList that match the text kept in locationIDlistStore.
        acc.curDB.stock.lookup.location.loadToCheckList(InpLocationList, locationIDlistStore.Text)
    End Sub

    ''' <summary>
    ''' Passes each checked item through Tools.Text.ExtractCode with False and "," and ends each
    ''' result with a comma: results X and Y give "X,Y,". No checked items give "".
    ''' </summary>
    Public Function locationListNameGet() As String
        Dim s As String = ""
        For Each tmp As String In InpLocationList.CheckedItems
            Dim SearchC As String = tmp
            s = s & Tools.Text.ExtractCode(SearchC, False, ",") & ","
        Next
        Return s
    End Function
    ''' <summary>
    ''' Appends each checked item's full text followed by a comma, so items A and B give "A,B,".
    ''' This string is what LoadOrSaveFormText stores in locationIDlistStore.
    ''' </summary>
    Public Function locationListGet() As String
        Dim s As String = ""
        For Each tmp As String In InpLocationList.CheckedItems
            Dim SearchC As String = tmp
            Dim SearchCode As String = Tools.Text.ExtractCode(SearchC, True, "|")
            s = s & SearchC & ","
        Next
        Return s
    End Function
End Class
