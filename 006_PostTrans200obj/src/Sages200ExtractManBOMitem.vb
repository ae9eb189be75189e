' Extracts Sage 200 manufacturing bill-of-materials component and operation lines into template
' rows. Sage200bomItem gathers BOM codes, either from an entered code list or from stock items
' filtered by BOM item type, and hands each code to processStrockItem. processStrockItem chooses
' which BOM versions to take, either the latest or those whose status is ticked, and passes each
' to ExtractBom. ExtractBom walks the default build package and calls ExtractLine once per line,
' and ExtractLine fills the tagged columns, applies filters and writes the row. Subassembly and
' phantom codes found along the way go into a shared zsubComponentList, which is drained after the
' main loop. ExtractStart must succeed first, and ExtractEnd then runs on every path past it.
Imports Sage.Accounting.Stock
Imports Sage.ObjectStore
Imports Sage.Accounting
Imports Sage.Manufacturing
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials
Imports Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories
Imports Sage.Manufacturing.BusinessObjects.Sage200
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Manufacturing
Imports Sage.Manufacturing.BusinessObjects.Operations
Imports Sage.Manufacturing.BusinessObjects.Drawings
Imports Sage.Manufacturing.BusinessObjects.Attachments
Imports Sage.Accounting.Common
Imports Sage.Manufacturing.BusinessObjects.Finance
Public Class Sages200ExtractManBOMitem
  Inherits PostTrans200obj.ExtractCommon
  ''' <summary>
  ''' Counts rows that survived filtering and were committed by ExtractEndRow, and is shown in the
  ''' status text. Sage200bomItem does not reset it, so the count runs on across every BOM of the
  ''' extraction.
  ''' </summary>
  Private rowCount As Long = 0   'lines written (not filtered out)

  ''' <summary>
  ''' FUNCTION: Sage200bomItem
  '''
  ''' Purpose:    This is run to extract BOM items from the system.
  '''
  ''' Parameters: _Addtoexisting will always be false
  '''             only true if no occurances in template
  ''' </summary>
  Public Sub Sage200bomItem(_CheckResizeCols As Boolean, _addToExistingData As Boolean, _AndFilterUsingRelatedCodes As Boolean, Optional ByVal _DontFilterExisting As Boolean = False)
    ' These inherited settings are set before the criteria dialog and ExtractStart run.
    importType = PostTrans200obj.zSage200importType.Sage200manBOMitem

    Field_PrimaryKey = "Code"
    Field_Desc = "Name"
    Dim BomVersionCriteria As New extractStockBOMExtraCriteria

    ' A False result leaves before ExtractStart, so there is nothing for ExtractEnd to close.
    If stockCriteria.GetStockCrtieria(extractStockCriteria.StockCriteriaTypeRec.bom, GetDataFromListFlg, addToExistingData, CheckResizeCols, False, False, "") = False Then
      Exit Sub
    End If

    ' Version criteria are only asked for when versioning is on. Otherwise BomVersionCriteria
    ' keeps its defaults, but processStrockItem still reads InpLatestOnly from it.
    If acc.curDB.manufacturing.bom.defaults.useBomVersioning Then
      BomVersionCriteria.GetBOMExtraCrtieria()
    End If

    AndFilterUsingRelatedCodes = _AndFilterUsingRelatedCodes
    DontFilterExisting = _DontFilterExisting

    ' No need to reorder lists as getting list of to processed BOM's
    templateStructure.SuperFast = True

    ' setup the bjobstructure object using global template.
    If ExtractStart(False) = False Then
      Exit Sub
    End If

    Dim tagCodeID As Long = templateStructure.tagDefinitions.GetTagColumnByID(1)

    ' Passed ByRef as row, so processStrockItem advances it once for each version it extracts in
    ' its status-filter branch.
    Dim StartPos_BOMs As Long = templateStructure.RowCurrent

    ' Shared across every BOM of the run. ExtractBom records each reference here as processed and
    ' queues subassembly and phantom stock codes for the loop after the main pass.
    Dim subComponentList As New zsubComponentList
    Dim GetSubAssembly As Boolean = stockCriteria.InpBOMsubAssChk

    Dim BOMcodes() As String = Nothing
    ' Codes from the list are processed as given, without the BOM item type checks in the Else
    ' branch.
    If GetCodeList(GetDataFromListFlg, BOMcodes, stockCriteria.InpBomCode, False) Then
      For Each bomCode As String In BOMcodes

        ' ExtractLine increments WrittenCount for every line it reads, whether filtered or not. An
        ' unchanged count therefore means the selected versions had no component or operation
        ' lines at all; for example, a count of 40 before and 40 after brings up the message.
        Dim BOMRowCountStart As Long = WrittenCount

        If Me.processStrockItem(bomCode, BomVersionCriteria, StartPos_BOMs, tagCodeID, GetSubAssembly, subComponentList, False) = False Then
          ' A stop request leaves both loops and the subassembly queue, but exitProc still runs
          ' ExtractEnd.
          GoTo exitProc
        End If

        If WrittenCount = BOMRowCountStart Then
          MsgBox("BOM " & bomCode & " has no items.", MsgBoxStyle.Information, ApplicationName)
        End If
      Next
    Else

      ' When there is no code list, every stock item matching the criteria is a candidate.
      Dim st As New Sage.Accounting.Stock.StockItems

      stockCriteria.applyFilter(st)

      'remove non strock items
      Dim ft As New Sage.ObjectStore.Filter
      ' Items whose BOMItemType is 0 are dropped at the query level; the rest are checked against
      ' the three include options below.
      ft.Name = "BOMItemType"
      ft.FilterOperator = Sage.Common.[Data].FilterOperator.NotEqualTo
      ft.Value = 0
      st.Query.Filters.Add(ft)

      For Each s As Sage.Accounting.Stock.StockItem In st

        ' An item is processed if its type matches any ticked option. For example, with only
        ' InpBomIncBuiltChk ticked, a built-in-house item is taken and a purchased item is
        ' skipped.
        Dim process As Boolean = False

        If stockCriteria.InpBomIncBuiltChk Then
          If s.BOMItemType = BOMItemTypeEnum.BuiltInHouse Then
            process = True
          End If
        End If

        If stockCriteria.InpBomIncPahntomChk Then
          If s.BOMItemType = BOMItemTypeEnum.Phantom Then
            process = True
          End If
        End If

        If stockCriteria.InpBomIncBoughtChk Then
          If s.BOMItemType = BOMItemTypeEnum.Purchased Then
            process = True
          End If
        End If

        If process Then
          If Me.processStrockItem(s.Code, BomVersionCriteria, StartPos_BOMs, tagCodeID, GetSubAssembly, subComponentList, False) = False Then
            GoTo exitProc
          End If
        End If
      Next
    End If

    ' Processing a queued code can queue further codes through ExtractBom, so the loop asks
    ' GetNextItemToProcess again after each one and stops when it returns "". A False result ends
    ' the loop, and ExtractEnd still runs.
    If subComponentList.weHaveStuffToDo() Then
      Dim nextItem As String = ""
      nextItem = subComponentList.GetNextItemToProcess
      While nextItem <> ""
        If Me.processStrockItem(nextItem, BomVersionCriteria, StartPos_BOMs, tagCodeID, GetSubAssembly, subComponentList, False) = False Then
          Exit While
        End If
        nextItem = subComponentList.GetNextItemToProcess
      End While
    End If

' Reached both by falling through and by GoTo, so the cleanup and ExtractEnd run on every path
' after a successful ExtractStart.
exitProc:
    subComponentList = Nothing
    ExtractEnd()
    BomVersionCriteria = Nothing

  End Sub '** END of Sage200bomItem ********************************************


  ''' <summary>
  '''  Process a single stock item for bom (all bom versions)
  '''
  ''' DB only stores BOMS for items which are built and phantom items either have bom(s) or dont exist on the bom table
  ''' 
  ''' </summary>
  Public Function processStrockItem(ByVal codeToProcess As String, ByVal bomVersionCriteria As extractStockBOMExtraCriteria,
                                   ByRef row As Long, ByVal POSTEDColumnNo As Long,
                                   getSubItems As Boolean, ByVal subComponentList As zsubComponentList, ByVal NoFilter As Boolean) As Boolean
    ' The code is upper-cased before the fetch, so lower-case entries from the list or queue still
    ' look up the BOM.
    Dim iBomCollection As BomRecordCollection = BomRecordCollectionFactory.Factory.Fetch(UCase(codeToProcess))

    ' Latest-only ignores version status and takes the BOM with the highest numeric BomVersion.
    ' For versions "1", "2.5" and "2", it picks 2.5.
    If bomVersionCriteria.InpLatestOnly Then

      Dim latestBom As BomRecord = Nothing
      ' Starting at 0 means a BOM whose version converts to 0 or less is never chosen, and nothing
      ' is extracted for that code.
      Dim latestVersion As Double = 0.0

      For Each bom As BomRecord In iBomCollection
        If IsNothing(bom) Then
          Continue For
        End If

        ' CDbl needs a numeric version string. The strict comparison keeps the first of two equal
        ' versions.
        If CDbl(bom.BomVersion) > latestVersion Then
          latestBom = bom
          latestVersion = CDbl(bom.BomVersion)
        End If
      Next

      If Not IsNothing(latestBom) Then
        If Not Me.ExtractBom(latestBom, getSubItems, subComponentList, NoFilter) Then
          Return False
        End If
      End If

      latestBom = Nothing

    Else
      For Each versionBom As BomRecord In iBomCollection

        If IsNothing(versionBom) Then
          Continue For
        End If

        Dim bomVersionFilterTest As Boolean = False

        ' Without versioning every non-null BOM passes. With it, the version's status must match a
        ' ticked option, and any status not listed here leaves the test False.
        If acc.curDB.manufacturing.bom.defaults.useBomVersioning Then

          Select Case versionBom.BomVersionStatus

            Case BomVersionStatus.Active
              If bomVersionCriteria.InpActive Then
                bomVersionFilterTest = True
              End If

            Case BomVersionStatus.Obsolete
              If bomVersionCriteria.InpObsolete Then
                bomVersionFilterTest = True
              End If

            Case BomVersionStatus.Retired
              If bomVersionCriteria.InpRetired Then
                bomVersionFilterTest = True
              End If

            Case BomVersionStatus.New
              If bomVersionCriteria.InpNew Then
                bomVersionFilterTest = True
              End If

          End Select
        Else
          bomVersionFilterTest = True
        End If

        If bomVersionFilterTest Then
          If Not Me.ExtractBom(versionBom, getSubItems, subComponentList, NoFilter) Then
            Return False
          End If
          ' Moves the shared row position on by one for each version extracted.
          row += 1
        End If
      Next
    End If
    Return True
  End Function

  ''' <summary>
  ''' Chooses which case block of ExtractLine reads the record and which typed local rec is assigned
  ''' to.
  ''' </summary>
  Public Enum Sages200ExtractBOMType
    Sage200component = 0
    Sage200operation
    Sage200drawing
    Sage200attachment
  End Enum


  Public Function ExtractBom(ByVal bomRecord As BillOfMaterials.BomRecord, ByVal getSubItems As Boolean, ByVal subComponentList As zsubComponentList, ByVal NoFilter As Boolean) As Boolean
    ' Combines reference and description with a comma, for example "ASSY1,Main frame". This is the
    ' value written for tag 8 on every line.
    Dim BomCode As String = bomRecord.Reference & "," & bomRecord.Description
    Dim bversion As String = acc.curDB.manufacturing.bom.bomCodeVersion.getBOMversionString(bomRecord)

    ExtractBom = True

    ' The reference is recorded as processed in the shared list before any of its lines are read.
    subComponentList.addHaveProcessed(bomRecord.Reference)

    'get default build package
    Dim boms As BillOfMaterials.BomComponentLineCollection = bomRecord.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection
    For Each component As BomComponentLine In boms
      If Not ExtractLine(BomCode, component, Sages200ExtractBOMType.Sage200component, "Component", bversion, False) Then
        Return False
      End If

      ' Subassembly and phantom lines are queued only when the sub-assembly option
      ' (InpBOMsubAssChk) was ticked. Other line types are written but never followed.
      If getSubItems Then
        If component.LineType = BomComponentLineType.Subassembly Or component.LineType = BomComponentLineType.Phantom Then
          subComponentList.addToDo(component.StockCode)
        End If
      End If
    Next

    'get default build package
    Dim opLines As BillOfMaterials.BomOperationLineCollection = bomRecord.BuildPackageSelector.DefaultBuildPackage.BomOperationLineCollection
    ' Operation lines are written after all of this BOM's component lines, each through the same
    ' ExtractLine path.
    For Each op As BomOperationLine In opLines

      If Not ExtractLine(BomCode, op, Sages200ExtractBOMType.Sage200operation, "Operation", bversion, False) Then
        Return False
      End If
    Next

  End Function ' extractstockbom***

  ''' <summary>
  '''   ExtractLine
  ''' </summary>
  Public Function ExtractLine(ByVal BOMCode As String, ByVal rec As Object, ByVal recType As Sages200ExtractBOMType,
                              ByVal RecTypeDesc As String, ByVal VersionNo As String, ByVal NoFilter As Boolean) As Boolean

    ' Stays True unless the status window reports a stop, and the callers abort the whole
    ' extraction on False.
    ExtractLine = True

    Dim comp As BomComponentLine = Nothing
    Dim op As BomOperationLine = Nothing
    Dim dr As Drawings.DrawingRecord = Nothing
    Dim bomAttachment As Attachments.BomRecordAttachment = Nothing

    Dim useComment As String = ""

    ' rec is late-bound as Object, so members such as stockcode are resolved at run time. Only the
    ' typed local for the chosen case is set, and the others stay Nothing.
    Select Case recType
      Case Sages200ExtractBOMType.Sage200component
        comp = rec
        useComment = rec.stockcode
      Case Sages200ExtractBOMType.Sage200operation
        op = rec
        useComment = rec.BomOperationObject.Reference

      Case Sages200ExtractBOMType.Sage200drawing
        dr = rec
        useComment = rec.Description

      Case Sages200ExtractBOMType.Sage200attachment
        bomAttachment = rec
        useComment = rec.FriendlyName

    End Select

    setLastPos(ProcName & " : BOM:" & BOMCode & " read " & RecTypeDesc & " " & useComment, "X")
    ' The status text is refreshed only when the counter has cycled back to 0 at the end of this
    ' function, which keeps updates to one per cycle.
    If frmStatusCount = 0 Then
      windowManager.frmStatusUpdate("", "Reading:" & rowCount & " " & BOMCode & " " & useComment)
    End If


    ' A new row is started and the filtered flag is cleared, so the previous line's filter result
    ' does not carry over.
    templateStructure.RowExtractStartRowProcess()
    Dim lastWasFiltered As Boolean = False

    templateStructure.filterDefinitions.LastExtractRowWasFiltered = False

    ' Incremented before filtering, so it counts lines read. rowCount, further down, counts lines
    ' actually written.
    WrittenCount += 1

    For Each kvp As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList

      Dim cT As zTag = kvp.Value
      ' Tags with no sheet column (number 0 or less) are skipped entirely.
      If cT.ExcelColumnNo > 0 Then
        Dim [continue] As Boolean = True

        Dim Value As String = ""

        ' Manual tags are filled by TagID from the typed record below. All other tags are read by
        ' SQLName from rec.Fields.
        If cT.ProcessManuallyExtract Then
          setLastPos(ProcName & " : Reading Manual " & tableName & " " & cT.PostransName & " " & cT.SQLName, "X")
          If Globals.runningOnDevMachine AndAlso kvp.Value.STOPcode Then
            Global.System.Diagnostics.Debugger.Break()
          End If
          Select Case recType
            Case Sages200ExtractBOMType.Sage200component
              Select Case cT.TagID
                ' The TagID layout is shared by all four record types: 8 is the BOM code, 9 the
                ' sequence, 10 a "code,label" type pair and 27 a prefixed line ID. Case lines with
                ' no body leave Value as "".
                Case 8
                  Value = BOMCode
                Case 9
                  Value = comp.SequenceNumber
                Case 10
                  Dim _s As String = ""
                  Select Case comp.LineType
                    Case BomComponentLineType.Component
                      _s = "CO,Component"
                    Case BomComponentLineType.Phantom
                      _s = "PH,Phantom"
                    Case BomComponentLineType.Subassembly
                      _s = "SB,Subassembly"
                    Case BomComponentLineType.Comment
                      If comp.ShowCommentOnReport Then
                        _s = "CS,CompCommentShow"
                      Else
                        _s = "CC,CompComment"
                      End If
                    Case BomComponentLineType.Document
                      _s = "CD,CompDoc"
                    Case Else
                      ' An unmapped line type writes its numeric value followed by its enum name,
                      ' separated by a space.
                      _s = CInt(comp.LineType) & " " & comp.LineType.ToString
                  End Select
                  Value = _s
                Case 11
                  ' Comment and document lines have no stock code, so tag 11 carries the comment
                  ' text or document file instead, and tags 12 and 14 are left blank.
                  Select Case comp.LineType
                    Case BomComponentLineType.Comment
                      Value = comp.CommentText
                    Case BomComponentLineType.Document
                      Value = comp.DocumentFile
                    Case Else
                      Value = comp.StockCode
                  End Select
                Case 12
                  Select Case comp.LineType
                    Case BomComponentLineType.Comment
                      Value = ""
                    Case BomComponentLineType.Document
                      Value = ""
                    Case Else
                      Value = comp.Description
                  End Select

                Case 13
                  Value = comp.UnitOfMeasure
                Case 14
                  Select Case comp.LineType
                    Case BomComponentLineType.Comment
                      Value = ""
                    Case BomComponentLineType.Document
                      Value = ""
                    Case Else
                      Value = comp.Quantity
                  End Select


                Case 15
                Case 16
                Case 17
                Case 18
                Case 19
                Case 20
                Case 21
                Case 22
                  Value = comp.Instructions
                Case 23
                Case 24
                  Value = comp.DocumentFile
                Case 25
                Case 26
                  Value = comp.Notes
                Case 27
                  Value = "C" & comp.BomComponentLineID
                Case 28
                  Value = VersionNo
                Case Else
              End Select
            Case Sages200ExtractBOMType.Sage200operation
              Select Case cT.TagID
                Case 8
                  Value = BOMCode
                Case 9
                  Value = op.SequenceNumber
                Case 10
                  Dim _s As String = ""
                  Select Case op.LineType
                    Case BomOperationLineType.Operation
                      _s = "OP,Operation"
                    Case BomOperationLineType.OpComponent
                      ' OpComponent lines write the same type pair as plain operations.
                      _s = "OP,Operation"
                    Case BomOperationLineType.OpComment
                      If op.ShowCommentOnReport Then
                        _s = "OS,OpCommentShow"
                      Else
                        _s = "OC,OpComment"
                      End If
                    Case BomOperationLineType.OpDocument
                      _s = "OD,OpDoc"
                    Case Else
                      _s = op.LineType.ToString
                  End Select
                  Value = _s
                Case 11

                  Value = useComment

                  Select Case op.LineType
                    Case BomOperationLineType.OpComment
                      Value = op.CommentText

                    Case BomOperationLineType.OpDocument
                      Value = op.DocumentFile
                    Case Else
                      ' DirectCast throws if the line's BomOperationObject is not an Operation,
                      ' and the same cast is repeated for every operation-object tag below.
                      Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).Reference
                  End Select
                Case 12
                  Select Case op.LineType
                    Case BomOperationLineType.OpComment
                      Value = ""
                    Case BomOperationLineType.OpDocument
                      Value = ""
                    Case Else
                      Value = op.Description
                  End Select
                Case 13
                  Value = ""
                Case 14
                  ' Quantity comes from the operation definition's QuantityPerRun, not from the
                  ' BOM line.
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).QuantityPerRun
                Case 15
                Case 16
                Case 17
                Case 18
                Case 19
                Case 20
                Case 21
                Case 22
                Case 23
                Case 24
                  Value = op.DocumentFile
                Case 25
                Case 26
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).Notes
                Case 27
                  Value = "O" & op.BomOperationLineID
                Case 28
                  Value = VersionNo
                Case 29
                  ' Tags 29 to 39 are filled only for operation lines; other record types fall to
                  ' Case Else and stay "".
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).Subcontract
                Case 30

                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).Nonprinting
                Case 31

                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).OverlapQuantity
                Case 32
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).Shrinkage
                Case 33
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).OverlapPercentage
                Case 34
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).DefaultRunTimeHours
                Case 35
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).DefaultRunTimeMinutes
                Case 36
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).DefaultRunTimeSeconds
                Case 37
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).DelayHours
                Case 38
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).DelayMinutes
                Case 39
                  Value = DirectCast(op.BomOperationObject, Sage.Manufacturing.BusinessObjects.Operations.Operation).DelaySeconds
                Case Else
              End Select
            Case Sages200ExtractBOMType.Sage200drawing
              Select Case cT.TagID
                Case 8
                  Value = BOMCode
                Case 9
                Case 10
                  Value = "D,Drawing"
                Case 11
                Case 12
                  Value = dr.Description
                Case 13
                  Value = ""
                Case 14
                  Value = ""
                Case 15
                  ' Both drawing dates are written through the implicit conversion of Value to
                  ' String.
                  Value = dr.EffectiveToDate
                Case 16
                  Value = dr.EffectiveFromDate
                Case 17
                Case 18
                Case 19
                Case 20
                Case 21
                Case 22
                Case 23
                Case 24
                Case 25
                Case 26
                Case 27
                  Value = "D" & dr.DrawingRecordID
                Case 28
                  Value = VersionNo
                Case Else
              End Select
            Case Sages200ExtractBOMType.Sage200attachment
              Select Case cT.TagID
                Case 8
                  Value = BOMCode
                Case 9
                Case 10
                  Value = "A,Attachment"
                Case 11
                Case 12
                  ' The attachment is cast to the common Attachment type to reach Description and
                  ' TargetURI.
                  Value = DirectCast(bomAttachment, Sage.Accounting.Common.Attachment).Description
                Case 13
                  Value = ""
                Case 14
                  Value = ""
                Case 15
                Case 16
                Case 17
                Case 18
                Case 19
                Case 20
                Case 21
                Case 22
                Case 23
                Case 24
                  Value = DirectCast(bomAttachment, Sage.Accounting.Common.Attachment).TargetURI
                Case 25
                Case 26
                Case 27
                Case 28
                  Value = VersionNo
                Case Else
              End Select

          End Select
        Else
          ' The message is set as the last position before the field read, so it is what stands
          ' recorded if the rec.Fields lookup fails.
          setLastPos(vbCrLf & "Tag '" & cT.PostransName & "' has an invalid Sage 200 object name (Set to '" & cT.SQLName & "')" _
                     & vbCrLf & vbCrLf & "Please remove tag '" & cT.PostransName & "' from template", "")
          Value = rec.Fields(cT.SQLName).Value

          If Globals.runningOnDevMachine AndAlso kvp.Value.STOPcode Then
            Global.System.Diagnostics.Debugger.Break()
          End If

          ' For tags with a connection (ConID > 0), integer types are first converted with
          ' ConvertStringToDouble. The lookup may then replace Value with a code description.
          If cT.TagContainsArrowInSheet Then
            If cT.ConID > 0 Then
              If cT.DataTypeID = dataType.tInteger Then
                Value = ConvertStringToDouble(rec.Fields(cT.SQLName).Value)
              End If
              accLookup.GetCodeDescriptionIfNeedBe(Value, kvp.Value)
            End If
          End If
        End If

        If [continue] Then
          If NoFilter = False Then
            ' The first filter a value fails marks the row as filtered and leaves the tag loop.
            ' The remaining tags are not set, and ExtractEndRow is skipped for this line.
            If templateStructure.filterDefinitions.filterList.ContainsKey(cT.TagID) Then
              If Not templateStructure.filterDefinitions.filterList(cT.TagID).ApplyFilterToField(Value) Then
                lastWasFiltered = True
                templateStructure.filterDefinitions.LastExtractRowWasFiltered = True
                Exit For
              End If
            End If
          End If
          ' A tag value is stored only after it has passed its filter.
          templateStructure.RowExtractTagSet(kvp.Value, Value, True, 0)
        End If
      End If
    Next

    ' Only unfiltered lines are committed and counted in rowCount.
    If Not lastWasFiltered Then
      ExtractEndRow()
      rowCount += 1
    End If
    ' The counter cycles from 0 up to frmStatusUpdateEvery. When it reaches that value, a stop
    ' request is checked and the counter resets; with a setting of 50, the check happens every 51
    ' lines.
    If frmStatusCount = windowManager.frmStatusUpdateEvery Then
      If windowManager.frmStatusIsStop() Then
        ExtractLine = False
      End If
      frmStatusCount = 0
    Else
      frmStatusCount += 1
    End If


  End Function ' extractbomLine

End Class
