' Fills worksheet rows with data read from Sage 200 for a single code that the user has typed or
' looked up. The direct lookup path only forwards the code, row and tag ID as an "EXTRACTLINE"
' message. The timer path, processLookUpWholeLineViaTimer, then does the extraction. Each branch
' of its Select Case builds a fresh Sages200Extract (or Sages200ExtractManBOMitem) and gives it an
' import type and the key and description field names. It then fetches the matching Sage records
' and hands each one to ExtractLine, processStrockItem or the project tree extractor. Rows and
' cells are tracked through the shared templateStructure, and a "PASTE" message can follow once
' the Select ends.
Imports Sage.ObjectStore
Imports Sage.Common.Data
Imports Sage.Accounting.StockAdjustments
Imports Sage.Accounting.TradeLedger

Public Class SageLine200extractLine

    ''' <summary>
    ''' Only used by lookup class
    ''' </summary>
    ''' <param name="Command"></param>
    ''' <param name="cellValue"></param>
    ''' <param name="row"></param>
    ''' <param name="col"></param>
    ''' <remarks></remarks>
    Public Sub processLookUpWholeLine(ByVal Command As String, ByVal cellValue As String, ByVal row As Long, ByVal col As Long, ByVal tag As zTag)

        ' The code is trimmed against a comma separator before it is sent, so the message carries
        ' the value in the form the receiving side expects. The col argument is not part of the
        ' message.
        Call Tools.Text.ExtractCodeIfNeedBe(cellValue, ",")
        ' The row and the tag ID go out as strings, and the receiver later calls
        ' processLookUpWholeLineViaTimer with them. Command picks the branch of that method's
        ' Select Case, for example "Sage200cust" or "Sage200manBOMItem".
        Call message.sendCommand2("EXTRACTLINE", Command, cellValue, CStr(row), CStr(tag.TagID))

    End Sub

    ''' <summary>
    ''' Used for some autopopulate
    ''' </summary>
    ''' <param name="Command"></param>
    ''' <param name="codeToProcess"></param>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Public Sub processLookUpWholeLineViaTimer(ByVal Command As String, ByVal codeToProcess As String, ByVal row As Long, ByVal tagID As Long)


        ' These two settings go on the shared template state before any extraction. RowCurrent is
        ' the row that the Sage200manBOMItem branch reselects at the end, so it must hold the
        ' starting row and not a row reached during extraction.
        templateStructure.donMoveToFirstCell = True
        templateStructure.RowCurrent = row

        Dim a As String

        ' STARTROW keeps the row as it was on entry. The BOM branches compare row with it to see
        ' whether anything moved the row on.
        Dim STARTROW As Long
        Dim AttemptRowInc As Boolean
        ' AttemptRowInc decides whether "PASTE" is sent after the Select. It starts False, and the
        ' only calls it is handed to are the writeAssociatedColumn calls in the BOM branches.
        AttemptRowInc = False

        STARTROW = row

        a = Command

        Select Case a

            '*****************************************
            '********  Project Tree Full Extract  ****
            '*****************************************
            Case "Sage200proj"

                '1st param is import type
                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200proj
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Name"
                    ' ExtractStart is called before any record is extracted. The True argument is
                    ' passed the same way in every branch that calls it.
                    .ExtractStart(True)
                End With

                'setup list of what to EXCLUDE from extracting
                Dim extractFilter As New SageLine200ProjectExtractFilter()

                ' The filter is handed to the tree extractor on the next line. Its boldGroups
                ' value is passed on again to each extractProjectTree call.
                extractFilter.PjProjItemNOTmapped = True

                Dim Sage200ProjectTreeExtract As New SageLine200ProjectTreeExtract(oSage200extract, extractFilter)
                Dim capsOn As Boolean = False
                Dim oProj As Sage.Accounting.ProjectCosting.PCProject
                Dim nCol As Long
                If acc.curDB.jobCosting.defaults.AutoGenerateProjCodes = True Then
                    If Tools.Text.isANumber(codeToProcess) = True Then
                        capsOn = True
                    End If
                Else
                    If My.Computer.Keyboard.CapsLock = True Then
                        capsOn = True
                    End If
                End If

                If capsOn = True Then

                    oProj = acc.curDB.jobCosting.project.getObjByProjectCode(codeToProcess)
                    If IsNothing(oProj) = True Then
                        ' An unknown project is reported in the column mapped to tag 1 on the
                        ' requested row. The jump then skips the extraction and goes straight to
                        ' the shared cleanup at Extractkip.
                        nCol = templateStructure.tagDefinitions.GetTagColumnByID(1)
                        excelHelper.ActiveSheetSetCellTextRef(row, nCol, "Cannot find Project [CAPS LOCK] ON=Jobs")
                        GoTo Extractkip
                    End If

                    ' The whole tree is extracted from the project found, starting at level 1. The
                    ' empty string takes the place of the template code passed in the template
                    ' branch.
                    Call Sage200ProjectTreeExtract.extractProjectTree(1, oProj, False, "", extractFilter.boldGroups, True, False)

                Else
                    Dim oTemp As Sage.Accounting.ProjectCosting.PCProjectTemplate
                    oTemp = acc.curDB.jobCosting.projectTemplate.getObjByCode(codeToProcess)
                    If IsNothing(oTemp) = False Then
                        ' For a template, the typed code is passed along as well, in the same
                        ' position that holds "" in the project call.
                        Call Sage200ProjectTreeExtract.extractProjectTree(1, oTemp, False, codeToProcess, extractFilter.boldGroups, True, False)

                    Else
                        ' A missing template is reported in the tag 1 column in the same way as a
                        ' missing project, and nothing is extracted.
                        nCol = templateStructure.tagDefinitions.GetTagColumnByID(1)
                        excelHelper.ActiveSheetSetCellTextRef(row, nCol, "Cannot find Template [CAPS LOCK] OFF=Template")
                    End If

                End If

' Both the error jump and the normal paths meet at this label, so the references are released on
' every way out of the project branch.
Extractkip:     extractFilter = Nothing
                oSage200extract = Nothing

                '*****************************************
                '********  Delivery Address  *************
                '*****************************************
            Case "Sage200custDel"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200custDel
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Name"
                    .ExtractStart(True)
                End With

                ' The customer collection is indexed directly by the code. The delivery address,
                ' customer and customer contact branches are the same apart from importType. When
                ' no customer matches, nothing is written.
                Dim customers As Sage.Accounting.SalesLedger.Customers = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew()
                Dim oCustomers As Sage.Accounting.SalesLedger.Customer = customers(codeToProcess)
                If IsNothing(oCustomers) = False Then

                    oSage200extract.ExtractLine(oCustomers, True)

                End If
                oSage200extract = Nothing

                '*****************************************
                '********  Customer   ********************
                '*****************************************
            Case "Sage200cust"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200cust
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Name"
                    .ExtractStart(True)
                End With

                Dim customers As Sage.Accounting.SalesLedger.Customers = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew()
                Dim oCustomers As Sage.Accounting.SalesLedger.Customer = customers(codeToProcess)
                If IsNothing(oCustomers) = False Then

                    oSage200extract.ExtractLine(oCustomers, True)

                End If
                oSage200extract = Nothing

                '*****************************************
                '********  Contact of Customer
                '*****************************************
            Case "Sage200custCont"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200custCont
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Name"
                    .ExtractStart(True)
                End With

                Dim customers As Sage.Accounting.SalesLedger.Customers = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew()
                Dim oCustomers As Sage.Accounting.SalesLedger.Customer = customers(codeToProcess)
                If IsNothing(oCustomers) = False Then

                    oSage200extract.ExtractLine(oCustomers, True)

                End If
                oSage200extract = Nothing

                '*****************************************
                '********  Supplier Extract **************
                '*****************************************
            Case "Sage200supp"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200supp
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Name"
                    .ExtractStart(True)
                End With

                ' Suppliers are looked up by code in the same way as customers. An unknown
                ' supplier leaves the sheet untouched.
                Dim suppliers As Sage.Accounting.PurchaseLedger.Suppliers = Sage.Accounting.PurchaseLedger.SuppliersFactory.Factory.CreateNew()
                Dim oSupplier As Sage.Accounting.PurchaseLedger.Supplier = suppliers(codeToProcess)
                If IsNothing(oSupplier) = False Then

                    oSage200extract.ExtractLine(oSupplier, True)

                End If
                oSage200extract = Nothing

                '*****************************************
                '********  supplier Contact  *************
                '*****************************************
            Case "Sage200suppCont"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200suppCont
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Name"
                    .ExtractStart(True)
                End With

                Dim suppliers As Sage.Accounting.PurchaseLedger.Suppliers = Sage.Accounting.PurchaseLedger.SuppliersFactory.Factory.CreateNew()
                Dim oSupplier As Sage.Accounting.PurchaseLedger.Supplier = suppliers(codeToProcess)
                If IsNothing(oSupplier) = False Then

                    oSage200extract.ExtractLine(oSupplier, True)

                End If
                oSage200extract = Nothing

                '*****************************************
                '********  Product Extract  **************
                '*****************************************
            Case "Sage200stk"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200stk
                    .Field_PrimaryKey = "Code"
                    .Field_Desc = "Name"
                    .ExtractStart(True)
                End With

                ' The product is looked up by its stock code, and the extract uses "Code" as its
                ' key field and not "Reference". If no product matches, nothing is extracted.
                Dim oProd As Sage.Accounting.Stock.StockItem = acc.curDB.stock.getObjByCode(codeToProcess, False)
                If IsNothing(oProd) = False Then

                    oSage200extract.ExtractLine(oProd, True)

                End If
                oSage200extract = Nothing

                '*****************************************
                '********  Stock Quanities in Single Line
                '*****************************************

            Case "Sage200stkBin"


                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200stkBin
                    .Field_PrimaryKey = "Code"
                    .Field_Desc = "Name"
                    .ExtractStart(True)
                End With

                Dim oProd As Sage.Accounting.Stock.StockItem = acc.curDB.stock.getObjByCode(codeToProcess, False)
                ' Cost centre output is turned on only when tag 39 is mapped to a sheet column,
                ' that is, when its column number is above 0.
                Dim bCostCenter As Boolean = templateStructure.tagDefinitions.GetTagByID(39).ExcelColumnNo > 0

                If IsNothing(oProd) = False Then

                    ' The bin quantities are written as a single line through a separate extractor
                    ' method, not through ExtractLine.
                    oSage200extract.Sage200stkBinExtractSingleLine(oProd, True, bCostCenter)

                End If
                oSage200extract = Nothing

                '*****************************************
                '********  Stock Discounts 
                '*****************************************

            Case "Sage200discStk"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200discStk
                    .Field_PrimaryKey = "Name"
                    .Field_Desc = "Name"
                    .ExtractStart(True)
                End With

                ' The stock code is turned into its ID so the discounts can be filtered on the
                ' StockItem link. The results are sorted by Name to give a stable line order.
                Dim stockID As Long = acc.curDB.stock.getIDByCode(codeToProcess)
                Dim oStockDisc As New Sage.Accounting.PriceBook.StockItemDiscounts
                oStockDisc.Query.Sorts.Add(New Sort("Name", True))
                oStockDisc.Query.Filters.Add(New Filter("StockItem", stockID))

                Dim oStockDiscount As Sage.Accounting.PriceBook.StockItemDiscount

                ' Every discount for the item is written in name order. The loop stops early as
                ' soon as ExtractLine returns False. If the item has no discounts, the loop does
                ' not run and no message is shown.
                For Each oStockDiscount In oStockDisc
                    If IsNothing(oStockDiscount) = True Then
                        MsgBox("Cannot find Stock Discount '" & codeToProcess & "'", MsgBoxStyle.Critical, ApplicationName)
                    Else

                        If oSage200extract.ExtractLine(oStockDiscount, True) = False Then
                            Exit For
                        End If
                    End If

                Next

                oSage200extract = Nothing

                '*****************************************
                '********  Group stock Discounts 
                '*****************************************

            Case "Sage200discGrp"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200discGrp
                    .Field_PrimaryKey = "Name"
                    .Field_Desc = "Name"
                    .ExtractStart(True)
                End With

                ' Product groups are resolved by name, not by code, and the group ID then filters
                ' the group discounts, sorted by Name.
                Dim groupID As Long = acc.curDB.stock.lookup.stockGroup.GetIDByName(codeToProcess)
                Dim oProdDisc As New Sage.Accounting.PriceBook.ProductGroupDiscounts
                oProdDisc.Query.Sorts.Add(New Sort("Name", True))
                oProdDisc.Query.Filters.Add(New Filter("ProductGroupDbKey", groupID))

                Dim oProductGroup As Sage.Accounting.PriceBook.ProductGroupDiscount

                For Each oProductGroup In oProdDisc
                    If IsNothing(oProductGroup) = True Then
                        MsgBox("Cannot find Group Discount '" & codeToProcess & "'", MsgBoxStyle.Critical, ApplicationName)
                    Else

                        ' Writing stops at the first discount line that ExtractLine rejects, as in
                        ' the stock discount branch.
                        If oSage200extract.ExtractLine(oProductGroup, True) = False Then
                            Exit For
                        End If
                    End If

                Next

                oSage200extract = Nothing
            '*****************************************
            '********  BOM Manufacturing Extract  ****
            '*****************************************
            Case "Sage200manBOM"

                '1st param is import type
                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    ' This branch sets only the import type and the field names on the extractor.
                    ' processStrockItem then does the work, given the row and the tag 1 column.
                    .importType = zSage200importType.Sage200manBOM
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Description"

                End With
                'read in the sub components of the BOM
                Dim oSubComponents As New zsubComponentList

                Dim oExtractBOMcriteria As New extractStockBOMExtraCriteria
                ' Only the latest BOM version of each item is read.
                oExtractBOMcriteria.InpLatestOnly = True

                ' The False argument is the same flag that the Sage200manBOMItem branch sets from
                ' Caps Lock. Here the code is always treated the same way, whatever Caps Lock is
                ' doing.
                Call oSage200extract.processStrockItem(codeToProcess, oExtractBOMcriteria, row, templateStructure.tagDefinitions.GetTagColumnByID(1), False, oSubComponents)
                oExtractBOMcriteria = Nothing

                'we have the physical row used for this transaction = rowInc
                'was it filled with things?

                oSubComponents = oSubComponents



                ' When row still equals STARTROW, no BOM lines were added. The product name is
                ' then written next to the code instead, through writeAssociatedColumn with 12 and
                ' the name. Nothing is written when GetName returns "#INVALID" for a code it does
                ' not know.
                If row = STARTROW Then
                    'nothing was added so we add a custom reference
                    'we have nothing
                    Dim productName As String = acc.curDB.stock.GetName(codeToProcess)
                    If productName <> "#INVALID" Then
                        Call Lookup.writeAssociatedColumn(AttemptRowInc, row, 12, productName)

                    End If

                End If

                oSage200extract = Nothing


                '*****************************************
                '********  Master Operation Registry  - 1 line in file
                '*****************************************
            Case "Sage200opReg"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200manOpReg
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Description"
                End With

                ' The filter name comes from Field_PrimaryKey, so the collection is queried on
                ' "Reference" equal to the typed code.
                Dim opColl As Sage.Manufacturing.BusinessObjects.Operations.OperationCollection = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationCollectionFactory.Factory.CreateNew()
                ' Only the first operation matching the Reference is used. It shares its import
                ' type with Sage200manOpReg, which also filters on Reference.
                Dim Fil As New Filter
                With Fil
                    .Name = oSage200extract.Field_PrimaryKey
                    .FilterOperator = FilterOperator.Equal
                    .Value = codeToProcess
                End With

                opColl.Query.Filters.Add(Fil)

                ' Only the first matching operation is extracted. If none matches, First gives
                ' Nothing and the sheet is left as it is.
                Dim op As Sage.Manufacturing.BusinessObjects.Operations.Operation = opColl.First
                If IsNothing(op) = False Then

                    oSage200extract.ExtractLine(op, True)


                End If
                oSage200extract = Nothing

                '*****************************************
                '********  labour registry  
                '*****************************************
            Case "Sage200manLab"

                Dim oSage200extract As New Sages200Extract

                With oSage200extract
                    .importType = zSage200importType.Sage200manLabour
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Description"
                End With
                'get a labour code group

                If acc.curDB.manufacturing.labourGroup.GetRecord(codeToProcess) = True Then

                    Dim LabCollection As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceCollection
                    LabCollection = Sage.Manufacturing.BusinessObjects.Labour.Factories.LabourResourceCollectionFactory.Factory.FetchByLabourResourceGroup(acc.curDB.manufacturing.labourGroup.rec.LabLabourResourceGroupID)


                    ' The resources are sorted by the extractor's key field, "Reference", so lines
                    ' come out in reference order.
                    LabCollection.Query.Sorts.Add(New Sort(oSage200extract.Field_PrimaryKey, True))

                    Dim lab As Sage.Manufacturing.BusinessObjects.Labour.LabourResource
                    For Each lab In LabCollection
                        ' Resources with an empty reference are skipped and not written as blank
                        ' lines. Writing ends at the first line ExtractLine rejects.
                        If lab.Reference = "" Then Continue For

                        If oSage200extract.ExtractLine(lab, True) = False Then Exit For
                    Next
                    ' row is passed ByVal, so this step moves only the local copy. It runs after
                    ' the loop, whatever number of resources were written.
                    row = row + 1
                End If
                oSage200extract = Nothing


                '*****************************************
                '********  labour registry  
                '*****************************************
            Case "Sage200manLabGrp"

                Dim oSage200extract As New Sages200Extract

                With oSage200extract
                    .importType = zSage200importType.Sage200manLabourGrp
                    .Field_PrimaryKey = "GroupReference"
                    .Field_Desc = "Description"
                End With
                'get a labour code group

                If acc.curDB.manufacturing.labourGroup.GetRecord(codeToProcess) = True Then


                    ' The group record already loaded by GetRecord is extracted as one line, keyed
                    ' on "GroupReference".
                    oSage200extract.ExtractLine(acc.curDB.manufacturing.labourGroup.rec, True)

                End If
                ' The group cache is reset softly after every call, whether or not the group was
                ' found.
                acc.curDB.manufacturing.labourGroup.ResetCacheSoft()
                oSage200extract = Nothing



                '*****************************************
                '********  Machine Registry  - 1 line in file
                '*****************************************
            Case "Sage200manMac"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200manMachine
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Description"
                End With
                'get a machine code group
                If acc.curDB.manufacturing.machinesGroup.GetRecord(codeToProcess) = True Then

                    Dim MacCollection As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceCollection
                    ' Machines follow the labour pattern. The machine group is loaded by code, its
                    ' resource group ID fetches the machines, and these are sorted by Reference.
                    MacCollection = Sage.Manufacturing.BusinessObjects.Machines.Factories.MachineResourceCollectionFactory.Factory.FetchByMachineResourceGroup(acc.curDB.manufacturing.machinesGroup.rec.MachMachineResourceGroupID)


                    MacCollection.Query.Sorts.Add(New Sort(oSage200extract.Field_PrimaryKey, True))

                    Dim Mac As Sage.Manufacturing.BusinessObjects.Machines.MachineResource
                    For Each Mac In MacCollection
                        ' Machines with a blank reference are skipped, and the loop ends early
                        ' when ExtractLine returns False.
                        If Mac.Reference = "" Then Continue For
                        If oSage200extract.ExtractLine(Mac, True) = False Then Exit For
                    Next
                    row = row + 1
                End If
                oSage200extract = Nothing

                '*****************************************
                '********  Machine Group  - 1 line in file
                '*****************************************
            Case "Sage200manMacGrp"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200manMachineGrp
                    .Field_PrimaryKey = "GroupReference"
                    .Field_Desc = "Description"
                End With
                'get a machine code group
                If acc.curDB.manufacturing.machinesGroup.GetRecord(codeToProcess) = True Then
                    ' The loaded machine group record is written as one line, and its cache is
                    ' then reset softly in every case.
                    oSage200extract.ExtractLine(acc.curDB.manufacturing.machinesGroup.rec, True)
                End If
                acc.curDB.manufacturing.machinesGroup.ResetCacheSoft()
                oSage200extract = Nothing

                '*****************************************
                '********  Tool Registry  - 1 line in file
                '*****************************************
            Case "Sage200manTool"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200manTool
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Description"
                End With
                'get a tool code group
                If acc.curDB.manufacturing.toolsGroup.GetRecord(codeToProcess) = True Then

                    Dim ToolCollection As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceCollection
                    ' Tools are fetched through the tool group's resource group ID, in the same
                    ' way as labour and machines.
                    ToolCollection = Sage.Manufacturing.BusinessObjects.Tools.Factories.ToolResourceCollectionFactory.Factory.FetchByToolResourceGroup(acc.curDB.manufacturing.toolsGroup.rec.ToolToolingResourceGroupID)

                    ToolCollection.Query.Sorts.Add(New Sort(oSage200extract.Field_PrimaryKey, True))

                    Dim Tool As Sage.Manufacturing.BusinessObjects.Tools.ToolResource
                    For Each Tool In ToolCollection
                        ' Tools with a blank reference are skipped, and a False from ExtractLine
                        ' stops the loop.
                        If Tool.Reference = "" Then Continue For
                        If oSage200extract.ExtractLine(Tool, True) = False Then Exit For
                    Next
                    row = row + 1
                End If
                ' The tool group cache is reset softly even when GetRecord found nothing.
                acc.curDB.manufacturing.toolsGroup.ResetCacheSoft()
                oSage200extract = Nothing


                '*****************************************
                '********  Tools/Devices Group 
                '*****************************************
            Case "Sage200manToolGrp"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200manToolGrp
                    .Field_PrimaryKey = "GroupReference"
                    .Field_Desc = "Description"
                End With
                'get a Tool code group
                If acc.curDB.manufacturing.toolsGroup.GetRecord(codeToProcess) = True Then


                    ' The tool group record loaded by GetRecord is extracted as a single line.
                    oSage200extract.ExtractLine(acc.curDB.manufacturing.toolsGroup.rec, True)

                End If
                acc.curDB.manufacturing.toolsGroup.ResetCacheSoft()
                oSage200extract = Nothing


                '*****************************************
                '********  Master Operation Registry - many lines 
                '*****************************************
            Case "Sage200manOpRegRes"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200manOpRegRes
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Description"
                End With

                Dim opColl As Sage.Manufacturing.BusinessObjects.Operations.OperationCollection = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationCollectionFactory.Factory.CreateNew()

                Dim Fil As New Filter
                With Fil
                    .Name = oSage200extract.Field_PrimaryKey
                    .FilterOperator = FilterOperator.Equal
                    .Value = codeToProcess
                End With

                opColl.Query.Filters.Add(Fil)

                Dim op As Sage.Manufacturing.BusinessObjects.Operations.Operation
                op = opColl.First

                Dim task As Sage.Manufacturing.BusinessObjects.Operations.OperationResource

                If IsNothing(op) = False Then
                    ' One line is written for each resource of the first matching operation. The
                    ' second argument is False here, and a label is passed, built as reference and
                    ' description; an operation "OP10" described as "Cutting" gives "OP10,
                    ' Cutting". Writing stops when ExtractLine returns False.
                    For Each task In op.OperationResources
                        Dim OPresult As String = op.Reference & ", " & op.Description
                        If oSage200extract.ExtractLine(task, False, OPresult) = False Then
                            Exit For
                        End If
                    Next
                End If
                ' This step runs even when no operation matched, and like the others it changes
                ' only the local row.
                row = row + 1

                oSage200extract = Nothing


                '*****************************************
                '********  Master Operation Registry  - 1 line in file
                '*****************************************
            Case "Sage200manOpReg"

                Dim oSage200extract As New Sages200Extract
                With oSage200extract
                    .importType = zSage200importType.Sage200manOpReg
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Description"
                End With

                Dim opColl As Sage.Manufacturing.BusinessObjects.Operations.OperationCollection = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationCollectionFactory.Factory.CreateNew()

                Dim Fil As New Filter
                With Fil
                    .Name = oSage200extract.Field_PrimaryKey
                    .FilterOperator = FilterOperator.Equal
                    .Value = codeToProcess
                End With

                opColl.Query.Filters.Add(Fil)

                Dim op As Sage.Manufacturing.BusinessObjects.Operations.Operation

                ' Unlike Sage200opReg, every operation whose Reference matches is extracted. The
                ' result of ExtractLine is ignored, so a rejected line does not stop the loop.
                For Each op In opColl

                    oSage200extract.ExtractLine(op, True)

                Next

                oSage200extract = Nothing

            Case "Sage200manBOMItem"

                ' BOM item lines use their own extractor class. The With block covers the whole
                ' branch, so the leading-dot calls below go to this object.
                Dim oSage200extract As New Sages200ExtractManBOMitem
                With oSage200extract
                    .importType = zSage200importType.Sage200manBOMitem
                    .Field_PrimaryKey = "Reference"
                    .Field_Desc = "Description"

                    '*****************************************
                    '********   BOM recursive function  ****
                    '*****************************************
                    Dim tagCol As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)


                    'Read in the sub components of the BOM
                    Dim oSubComponents As New zsubComponentList

                    Dim oExtractBOMcriteria As New extractStockBOMExtraCriteria
                    oExtractBOMcriteria.InpLatestOnly = True

                    Dim requestedCode As String = codeToProcess
                    Dim bNameReference As Boolean = False
                    ' With Caps Lock on, bNameReference is passed as True to processStrockItem.
                    ' This changes how the item code is treated for the first item and for every
                    ' sub-component.
                    If My.Computer.Keyboard.CapsLock = True Then
                        bNameReference = True
                    End If

                    ' The first pass handles the requested item. The same sub-component list,
                    ' criteria and tag column are then reused for every later item, so items
                    ' queued during any pass are worked through in one run.
                    Call .processStrockItem(codeToProcess, oExtractBOMcriteria, row, tagCol, bNameReference, oSubComponents, True)


                    'stopped first pass
                    If oSubComponents.weHaveStuffToDo = True Then

                        ' The loop takes codes from the sub-component list until
                        ' GetNextItemToProcess returns an empty string. It also stops at once if
                        ' processStrockItem returns False for an item.
                        Do

                            'any more to extract
                            codeToProcess = oSubComponents.GetNextItemToProcess

                            If codeToProcess = "" Then
                                'exhausted then exit new code
                                Exit Do
                            Else
                                'we have another BOM item to process
                                If .processStrockItem(codeToProcess, oExtractBOMcriteria, row, tagCol, bNameReference, oSubComponents, True) = False Then
                                    Exit Do
                                End If
                            End If
                        Loop

                        '*****************************************
                        '********   end bom recursive function  ****
                        '*****************************************

                    End If


                    oExtractBOMcriteria = Nothing
                    ' The status window is closed only after the whole BOM walk has finished.
                    windowManager.frmStatusClose()

                    'we have the physical row used for this transaction = rowInc
                    'was it filled with things?

                    If row = STARTROW Then
                        ' requestedCode is used here because codeToProcess has been overwritten by
                        ' the sub-component loop. The fallback name must be the one for the item
                        ' the user asked for.
                        Dim productName As String = acc.curDB.stock.GetName(requestedCode)
                        If productName <> "#INVALID" Then
                            Call Lookup.writeAssociatedColumn(AttemptRowInc, row, 12, productName)

                        End If

                    End If

                End With
                ' After the With block, the cell is reselected at templateStructure.RowCurrent, in
                ' the column of the tag that started the lookup, not at any row reached during
                ' extraction.
                oSage200extract = Nothing

                'Select the first cell
                excelHelper.ActiveSheetSelectCellRef(templateStructure.RowCurrent, templateStructure.tagDefinitions.GetTagColumnByID(tagID))

        End Select

        ' "PASTE" is sent only when AttemptRowInc ends up True. No branch of the Select sets it
        ' directly.
        If AttemptRowInc = True Then
            Call message.sendCommand("PASTE")
        End If

    End Sub


End Class
