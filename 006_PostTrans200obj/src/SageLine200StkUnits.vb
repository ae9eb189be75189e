' Carries the units of measure of a Sage 200 product group between spreadsheet tags and the
' database. On export, LoadRelatedItems caches the group's base unit, its stock unit and its other
' units, and GetTagValue reads tag values out of that cache. On import, ImportSetFieldValues fills
' the new base and stock unit names and a five-slot new list from each tag cell. ImportProcess
' then reloads the cache and reconciles it: units named in the slots are added or updated, cached
' units not named are deleted, and finally the base and stock units are repointed. ResetAllCache
' clears this shared state between records.
Imports Sage.Accounting.Stock

Public Class SageLine200StkUnits
    ''' <summary>
    ''' Highest unit slot that import accepts, matching the five slots AddToNewList creates and the
    ''' 1000 to 5000 tags that validateTags walks.
    ''' </summary>
    Const MaxUnits As Integer = 5
    ''' <summary>
    ''' Number of unit-name columns mapped. validateTags sets it and LoadRelatedItems uses it as its
    ''' export limit; 0 means no limit.
    ''' </summary>
    Dim NumberOfTagColumnsMapped As Long = 0

    ''' <summary>
    ''' Set by any imported tag; ImportProcess does nothing while it is False.
    ''' </summary>
    Dim haveAReasonToProcess As Boolean = False
    ''' <summary>
    ''' Units as loaded from the database, keyed from 1 in load order, excluding the base and stock
    ''' units.
    ''' </summary>
    Private currentlist As New Dictionary(Of Long, SageLine200StkUnits.Sage200Unit)
    ''' <summary>
    ''' Import slots 1 to 5 filled by AddToNewList; empty until the first unit tag arrives.
    ''' </summary>
    Dim newList As New Dictionary(Of Long, SageLine200StkUnits.Sage200Unit)

    ''' <summary>
    ''' Key and code-and-name text of the group's base and stock units as loaded. The New_ names
    ''' hold imported values, where blank means leave unchanged.
    ''' </summary>
    Dim SgBaseUnit_UnitDbKey As Long = 0
    Dim SgBaseUnit_Name As String = ""
    Dim New_SgBaseUnit_Name As String = ""
    Dim SgStockUnit_UnitDbKey As Long = 0
    Dim SgStockUnit_Name As String = ""
    Dim New_SgStockUnit_Name As String = ""

    ''' <summary>
    ''' Must run between records. It is the only place newList, the import flag and the new base and
    ''' stock names are cleared, and clearing ba forces the next load to reread the group.
    ''' </summary>
    Public Sub ResetAllCache()
        currentlist.Clear()
        newList.Clear()
        haveAReasonToProcess = False

        SgBaseUnit_UnitDbKey = 0
        SgBaseUnit_Name = ""
        New_SgBaseUnit_Name = ""
        SgStockUnit_UnitDbKey = 0
        SgStockUnit_Name = ""
        New_SgStockUnit_Name = ""
        ba = Nothing
    End Sub

#Region "Import"
    Public Function ImportSetFieldValues( _
   ByVal Tag As zTag, _
   ByVal stkGroup As ProductGroup, _
   ByVal CellValue As Object, _
   ByRef DataErrorText As String) As Boolean

        ' Set for any tag, even one ignored below, so ImportProcess will run for this record.
        haveAReasonToProcess = True

        Dim Result As Boolean = False

        ' Tags 42 and 43 name the base and stock units; tags from 1000 up address unit slots.
        Select Case Tag.TagID
            Case 42  ' base unit
                New_SgBaseUnit_Name = CellValue
            Case 43 ' stock unit
                New_SgStockUnit_Name = CellValue
            Case Else
                'oups does this mean we accidently choose a SgUnitx tag for something else!
                If Tag.TagID > 999 Then
                    ' Unit tags encode slot*1000 + field. For 2030, 2030/1000 = 2.03 rounds to
                    ' slot 2, and 2030 - 2000 leaves field 30, use-own-price.
                    Dim SgUnitID As Long = CLng(Tag.TagID / 1000)
                    Dim SgUnitField As Long = Tag.TagID - (SgUnitID * 1000)

                    ' Slots above MaxUnits are ignored, as are unrecognised field offsets, so such
                    ' cells change nothing.
                    If SgUnitID <= MaxUnits Then
                        Select Case SgUnitField
                            Case 0 ' d.Name
                                AddToNewList(1, SgUnitID, CellValue)
                            Case 10 ' d.SgUnitDP
                                ' The sheet holds a count of decimal places, stored here as a
                                ' precision step: 3 becomes 0.001. CellValue is converted to Long
                                ' on this call, so a non-numeric cell raises a conversion error.
                                AddToNewList(2, SgUnitID, ConvertNumberToPrecision(CellValue))
                            Case 20 ' d.SgUnitConversion
                                AddToNewList(3, SgUnitID, CellValue)
                            Case 30 ' d.SgUseOwn
                                AddToNewList(4, SgUnitID, CellValue)
                            Case Else
                        End Select
                    End If
                End If
        End Select
    End Function

    ''' <summary>
    ''' Checks that the unit-name tags 1000 to 5000 are mapped without gaps, starting at 1000, and
    ''' counts them. Only the name tag of each slot is examined. Example: 1000, 2000 and 4000 pass
    ''' at 2000 but fail at 4000, since 4000 - 2000 exceeds the 1000 step. A lone 2000 also fails,
    ''' because the last ID starts at 0.
    ''' </summary>
    Public Function validateTags() As Boolean
        NumberOfTagColumnsMapped = 0
        Dim consistencyLastTagID As Long = 0
        Dim consistencyWalkingID As Long = 1000
        Do
            ' A result above 0 is taken to mean the template has a column for this tag.
            If templateStructure.tagDefinitions.GetTagColumnByID(consistencyWalkingID) > 0 Then
                If consistencyWalkingID - consistencyLastTagID > 1000 Then
                    MsgBox("You have specified tags for SgUnits.  These must be consistantly specified.  You can not specify 1,2 and 4 and miss out 3.", MsgBoxStyle.Critical, Globals.ApplicationName)
                    Return False
                End If
                consistencyLastTagID = consistencyWalkingID
                NumberOfTagColumnsMapped += 1
            End If
            consistencyWalkingID += 1000
        Loop While consistencyWalkingID <= 5000

        Return True
    End Function

    ''' <summary>
    ''' Stores one field of one import slot. All five slots are created together on first use, so
    ''' slots 1 to 5 exist once any field is set. Slots never given a name stay blank and
    ''' ImportProcess skips them.
    ''' </summary>
    Public Sub AddToNewList(ByVal fieldNo As Long, ByVal unitNumber As Long, ByVal CellValue As Object)

        If newList.Count = 0 Then
            For nn As Long = 1 To 5
                Dim newUnit As New Sage200Unit
                newList.Add(nn, newUnit)
            Next
        End If

        Dim newSageUnit As Sage200Unit = newList.Item(unitNumber)
        With newSageUnit
            Select Case fieldNo
                Case 1
                    .Name = CellValue
                    ' The slot number is kept only for error messages, and is set only when the
                    ' name field is imported.
                    ._tagIndex = unitNumber
                Case 2
                    .SgUnitDP = CellValue
                Case 3
                    .SgUnitConversion = CellValue
                Case 4
                    ' Only the first character counts, ignoring case: Y or T gives True, and
                    ' anything else, including blank, gives False. This accepts the True/False
                    ' text that GetTagValue exports.
                    If UCase(Microsoft.VisualBasic.Left(CellValue, 1)) = "Y" Or UCase(Microsoft.VisualBasic.Left(CellValue, 1)) = "T" Then
                        .SgUseOwn = True
                    Else
                        .SgUseOwn = False
                    End If
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Finds a cached database unit by name, ignoring case, and returns the first match or Nothing.
    ''' </summary>
    Private Function getOldValueByName(ByVal Key As String) As SageLine200StkUnits.Sage200Unit
        For Each gpItem As KeyValuePair(Of Long, SageLine200StkUnits.Sage200Unit) In currentlist
            If UCase(gpItem.Value.Name) = UCase(Key) Then Return gpItem.Value
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Applies the slots to the group in a fixed order: add or update named units, delete unmatched
    ''' ones, then change the base and stock units. Each write retries while the exception handler
    ''' asks. Any other exception sets DataErrorText and leaves at once, skipping the later steps.
    ''' The return value is False on every path, so success is judged from DataErrorText.
    ''' </summary>
    Public Function ImportProcess(ByVal StkCode As String, ByVal ProductGroup As ProductGroup, ByRef DataErrorText As String, ByVal StopAllFlg As Boolean) As Boolean
        ' Add, delete, update..
        Dim Result As Boolean = False 'assume there have been no errors with this record
        ' Nothing was imported for this record, so the group is left untouched.
        If haveAReasonToProcess = False Then Exit Function

        ' The cache is reloaded only when StkCode differs from the last one loaded; otherwise the
        ' units read earlier, with their delete flags, are reused.
        LoadRelatedItems(StkCode, ProductGroup, StopAllFlg)

        'at this point I have a dictionary of sage200 db things, and a second one of what we want to do.
        '  Delete, add and update.
        For Each gpItem As KeyValuePair(Of Long, SageLine200StkUnits.Sage200Unit) In newList
            Dim checkUOM As Sage200Unit = gpItem.Value
            Dim UOMname As String = checkUOM.Name
            ' Blank slots, including those never named, are not compared with the database.
            If UOMname = "" Then Continue For

            Dim oldUOM = getOldValueByName(UOMname)

            ' A name not found in the group is added only if the unit lookup accepts it. validate
            ' receives DataErrorText by reference, and any text left there also blocks the delete
            ' step below.
            If IsNothing(oldUOM) Then
                'then this UOM is not in the list, so add it...  best check that it is real..
                If Not (acc.curDB.stock.lookup.UOM.validate(gpItem.Value.Name, DataErrorText)) Then Continue For

                Dim newExtraSageProductGroupUnit = ProductGroup.Units.AddNew
                Dim Description As String = "Add Stock Group UOM " & StkCode & " " & checkUOM.Name
                Dim PersistentSageClass As String = "Sage.Accounting.Stock.ProductGroupUnit"

                acc.exceptionHandler.AddAllowables(newExtraSageProductGroupUnit, PersistentSageClass)

                ' Retries the write while HandleException returns True for a Sage accounting
                ' exception. When it returns False the unit is left unwritten and the next slot is
                ' processed.
                Do
                    Try
                        With newExtraSageProductGroupUnit

                            .Unit = acc.curDB.stock.lookup.UOM.getObjByName(gpItem.Value.Name)
                            .UnitPrecision = gpItem.Value.SgUnitDP
                            .MultipleOfBaseUnit = gpItem.Value.SgUnitConversion
                            .UseOwnPrice = gpItem.Value.SgUseOwn

                            .Update()
                        End With

                        Exit Do
                    Catch e As Sage.Accounting.Exceptions.SageAccountingException
                        If acc.exceptionHandler.HandleException(newExtraSageProductGroupUnit, PersistentSageClass, Description, e, DataErrorText, StopAllFlg, "") Then
                            Continue Do
                        End If
                        Exit Do
                    Catch ex As Exception
                        ' Any other exception ends processing of this record, so later slots,
                        ' deletions and main-unit changes are not applied.
                        DataErrorText = "Add unit in tag " & checkUOM._tagIndex & " '" & checkUOM.Name & "' - " & ex.Message
                        Exit Function
                    End Try
                Loop


            Else
                'then this UOM is already in the database
                'check to see if anything important has changed
                oldUOM._deleteMeFlg = False
                ' The matched unit's delete flag has been cleared, so it survives the delete pass.
                ' It is written only when conversion, precision or use-own-price differ. Both
                ' precisions are step values such as 0.001, so they compare directly.
                If oldUOM.SgUnitConversion <> checkUOM.SgUnitConversion Or oldUOM.SgUnitDP <> checkUOM.SgUnitDP Or oldUOM.SgUseOwn <> checkUOM.SgUseOwn Then
                    ' Found by database key among this group's own units; only its settings
                    ' change, not the unit it points to.
                    Dim UOMToModify As ProductGroupUnit = getUOMobjByDbKey(ProductGroup, oldUOM.UnitDbKey)
                    Dim Description As String = "Update Stock Group UOM " & StkCode & " " & checkUOM.Name
                    Dim PersistentSageClass As String = "Sage.Accounting.Stock.ProductGroupUnit"

                    acc.exceptionHandler.AddAllowables(UOMToModify, PersistentSageClass)

                    Do
                        Try
                            With UOMToModify
                                .UnitPrecision = gpItem.Value.SgUnitDP
                                .MultipleOfBaseUnit = gpItem.Value.SgUnitConversion
                                .UseOwnPrice = gpItem.Value.SgUseOwn
                                .Update()
                            End With

                            Exit Do
                        Catch e As Sage.Accounting.Exceptions.SageAccountingException
                            If acc.exceptionHandler.HandleException(UOMToModify, PersistentSageClass, Description, e, DataErrorText, StopAllFlg, "") Then
                                Continue Do
                            End If
                            Exit Do
                        Catch ex As Exception
                            DataErrorText = "Update unit in tag " & checkUOM._tagIndex & " '" & checkUOM.Name & "' - " & ex.Message
                            Exit Function
                        End Try
                    Loop
                End If
            End If

        Next

        ' Deletion runs only when no error text was recorded, so a failed or rejected slot never
        ' causes units to be removed. Every cached unit still flagged, meaning no slot named it,
        ' is deleted. This is why LoadRelatedItems stops an export whose group has more units than
        ' mapped columns.
        If DataErrorText = "" Then
            'delete any remaining UOM's

            For Each gpItemToDelete As KeyValuePair(Of Long, Sage200Unit) In currentlist
                If gpItemToDelete.Value._deleteMeFlg Then
                    Dim UOMToDelete As ProductGroupUnit = getUOMobjByDbKey(ProductGroup, gpItemToDelete.Value.UnitDbKey)
                    Dim Description As String = "Delete Stock Group UOM " & StkCode & " " & gpItemToDelete.Value.Name
                    Dim PersistentSageClass As String = "Sage.Accounting.Stock.ProductGroupUnit"

                    acc.exceptionHandler.AddAllowables(UOMToDelete, PersistentSageClass)

                    Do
                        Try
                            UOMToDelete.Delete()


                            Exit Do


                        Catch e As Sage.Accounting.Exceptions.SageAccountingException
                            ' Same retry rule as for adds: a False from HandleException moves on
                            ' to the next unit.
                            If acc.exceptionHandler.HandleException(UOMToDelete, PersistentSageClass, Description, e, DataErrorText, StopAllFlg, "") Then
                                Continue Do
                            End If
                            Exit Do

                        Catch ex As Exception
                            DataErrorText = "Delete UOM '" & gpItemToDelete.Value.Name & "'- " & ex.Message
                            Exit Function
                        End Try
                    Loop
                End If

            Next
        End If

        'now set the two main-UOM's...

        If New_SgBaseUnit_Name <> "" AndAlso SgBaseUnit_Name <> New_SgBaseUnit_Name Then
            ' The base unit changes only when a non-blank imported name differs from the cached
            ' one. A name the lookup rejects is skipped here, and the stock unit is still
            ' processed.
            If acc.curDB.stock.lookup.UOM.validate(New_SgBaseUnit_Name, DataErrorText) Then

                ' The existing base unit row, found by the key cached in LoadRelatedItems, is
                ' repointed to the new unit rather than replaced.
                Dim BaseUOM As ProductGroupUnit = getUOMobjByDbKey(ProductGroup, SgBaseUnit_UnitDbKey)

                Dim Description As String = "Update Base - Stock Group UOM " & StkCode & " " & New_SgBaseUnit_Name
                Dim PersistentSageClass As String = "Sage.Accounting.Stock.ProductGroupUnit"

                acc.exceptionHandler.AddAllowables(BaseUOM, PersistentSageClass)

                Do
                    With BaseUOM
                        Try
                            .Unit = acc.curDB.stock.lookup.UOM.getObjByName(New_SgBaseUnit_Name)
                            .Update()
                            Exit Do
                        Catch e As Sage.Accounting.Exceptions.SageAccountingException
                            If acc.exceptionHandler.HandleException(BaseUOM, PersistentSageClass, Description, e, DataErrorText, StopAllFlg, "") Then
                                Continue Do
                            End If
                            Exit Do
                        Catch ex As Exception
                            DataErrorText = "Set Base unit- " & ex.Message
                            Exit Function
                        End Try
                    End With
                Loop
            End If
        End If

        If New_SgStockUnit_Name <> "" AndAlso SgStockUnit_Name <> New_SgStockUnit_Name Then
            ' Unlike the base unit, a rejected stock unit name ends the function.
            If Not (acc.curDB.stock.lookup.UOM.validate(New_SgStockUnit_Name, DataErrorText)) Then Exit Function

            Dim StockUOM As ProductGroupUnit = getUOMobjByDbKey(ProductGroup, SgStockUnit_UnitDbKey)
            Dim Description As String = "Update Stock Unit - Stock Group UOM " & StkCode & " " & New_SgStockUnit_Name
            Dim PersistentSageClass As String = "Sage.Accounting.Stock.ProductGroupUnit"

            acc.exceptionHandler.AddAllowables(StockUOM, PersistentSageClass)

            Do
                With StockUOM
                    Try
                        .Unit = acc.curDB.stock.lookup.UOM.getObjByName(New_SgStockUnit_Name)
                        .Update()
                        Exit Do
                    Catch e As Sage.Accounting.Exceptions.SageAccountingException
                        If acc.exceptionHandler.HandleException(StockUOM, PersistentSageClass, Description, e, DataErrorText, StopAllFlg, "") Then
                            Continue Do
                        End If
                        Exit Do
                    Catch ex As Exception
                        DataErrorText = "Set Stock unit- " & ex.Message
                        Exit Function
                    End Try
                End With
            Loop
        End If

    End Function

    ''' <summary>
    ''' Returns the first unit with the key, or Nothing when none of the group's units has it.
    ''' </summary>
    Private Function getUOMobjByDbKey(ByVal stkGroup As ProductGroup, ByVal DbKey As Long) As ProductGroupUnit
        ' The unit key is shared by the groups that use the unit, so the match is made among
        ' this group's own units.
        For Each x As ProductGroupUnit In stkGroup.Units
            If x.UnitDbKey = DbKey Then Return x
        Next
        Return Nothing
    End Function


#End Region

#Region "Export Stock Group"
    ''' <summary>
    ''' Stock code of the group held in the cache. It is Nothing after ResetAllCache, which forces
    ''' the next load.
    ''' </summary>
    Private ba As String
    ''' <summary>
    ''' Reads the group's units into the cache once per stock code. Base and stock units go to their
    ''' own fields. Every other unit gets the next key from 1 in currentlist, in the group's order,
    ''' and that key is the slot number GetTagValue serves. Returns True unless the group has more
    ''' extra units than mapped name columns; then StopFlg is set and False is returned.
    ''' </summary>
    Private Function LoadRelatedItems(ByVal StkCode As String, ByVal ProductGroup As ProductGroup, ByRef StopFlg As Boolean) As Boolean
        'load the units of the stock group into the cache
        Dim Result As Boolean = False
        If StkCode <> ba Then
            ba = StkCode
            currentlist.Clear()

            Dim currentUnitIndex As Long = 1
            For Each x As ProductGroupUnit In ProductGroup.Units

                Select Case x.UnitOfMeasureType
                    Case UnitTypeEnum.BaseUnit
                        SgBaseUnit_UnitDbKey = x.UnitDbKey
                        SgBaseUnit_Name = acc.curDB.stock.lookup.UOM.GetCodeAndNameByID(x.UnitDbKey, False)

                    Case UnitTypeEnum.StockUnit
                        SgStockUnit_UnitDbKey = x.UnitDbKey
                        SgStockUnit_Name = acc.curDB.stock.lookup.UOM.GetCodeAndNameByID(x.UnitDbKey, False)

                    Case Else
                        ' With 0 mapped columns no limit applies. Example: with 2 name columns
                        ' mapped, the third extra unit gives index 3 > 2 and stops the export,
                        ' since a reimport would delete the unit the sheet could not show.
                        If currentUnitIndex > NumberOfTagColumnsMapped And NumberOfTagColumnsMapped > 0 Then
                            Dim tagValue As String = "SgUnit1-5"
                            MsgBox("You have mapped " & NumberOfTagColumnsMapped & " of " & tagValue & " tags, but the stock group '" & StkCode & " has more records than this number of columns, thus reimporting will delete some entries, because they will not be listed on the sheet." & vbCrLf & vbCrLf & "Please specify more " & tagValue & " tags.  Extract will STOP!", MsgBoxStyle.Critical, Globals.ApplicationName)
                            StopFlg = True
                            Exit Function
                        End If

                        Dim newsageUnit As Sage200Unit = New Sage200Unit

                        With newsageUnit
                            .Name = acc.curDB.stock.lookup.UOM.GetCodeAndNameByID(x.UnitDbKey, False)
                            .UnitDbKey = x.UnitDbKey
                            .SgUnitDP = x.UnitPrecision
                            .SgUnitConversion = x.MultipleOfBaseUnit
                            .SgUseOwn = x.UseOwnPrice
                        End With

                        currentlist.Add(currentUnitIndex, newsageUnit)

                        currentUnitIndex += 1

                End Select
            Next
        End If
        Result = True
        Return Result
    End Function

    ''' <summary>
    ''' Export entry point: makes sure the cache holds this group, then reads one tag. Returns
    ''' Nothing if loading was stopped.
    ''' </summary>
    Public Function ExtractStkGroupTagGetValue(ByVal StkCode As String, ByVal ProductGroup As ProductGroup, ByVal TagID As Long, ByRef StopFlg As Boolean) As String
        'used for export.
        If LoadRelatedItems(StkCode, ProductGroup, StopFlg) Then
            Return GetTagValue(TagID)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetTagValue(ByVal TagID As Long) As String
        'used for export to extract tag values by TagID.
        '   If the tagID is not matched then a blank is returned.
        Dim Result As Object = Nothing

        Select Case TagID
            Case 42 ' base unit
                Result = SgBaseUnit_Name
            Case 43 ' stock unit
                Result = SgStockUnit_Name
            Case Else
                If TagID > 999 Then
                    Dim SgUnitID As Long = CLng(TagID / 1000)
                    Dim SgUnitField As Long = TagID - (SgUnitID * 1000)

                    ' Slots beyond the cached extra units give a blank; for example 4030 when the
                    ' group has three extra units.
                    If SgUnitID <= currentlist.Count Then
                        Dim foundSageUnit As SageLine200StkUnits.Sage200Unit = currentlist(SgUnitID)

                        Select Case SgUnitField
                            Case 0 ' d.Name
                                Result = foundSageUnit.Name ' matchname
                            Case 10 ' d.SgUnitDP
                                ' Exported as a count of decimal places, the form that
                                ' ImportSetFieldValues converts back.
                                Result = ConvertPrecisionToNumber(foundSageUnit.SgUnitDP)
                            Case 20 ' d.SgUnitConversion
                                Result = foundSageUnit.SgUnitConversion
                            Case 30 ' d.SgUseOwn
                                ' CStr below turns this into True or False, which AddToNewList
                                ' reads back by its first letter.
                                Result = foundSageUnit.SgUseOwn
                            Case Else
                                ' An unknown field offset halts at a Stop statement rather than
                                ' returning a blank.
                                Stop
                        End Select
                    End If
                End If
        End Select

        If IsNothing(Result) Then Return ""
        Return CStr(Result)
    End Function

    ''' <summary>
    ''' Reads digit positions of the value formatted to five places. Later checks override earlier
    ''' ones, so the rightmost 1 decides. Example: 0.001 formats as 0.00100, whose fifth character
    ''' is 1, giving 3; 1 formats as 1.00000, giving 0. A value with no 1 in these positions, such
    ''' as 0.005, falls back to 5.
    ''' </summary>
    Private Function ConvertPrecisionToNumber(ByVal dp As Double) As Long
        'converting for example 0.0010 to 3
        Dim dpN As String = Format(dp, "0.00000")
        Dim Result As Long = -1
        If Mid(dpN, 1, 1) = "1" Then Result = 0 ' units
        If Mid(dpN, 3, 1) = "1" Then Result = 1 ' Tenths
        If Mid(dpN, 4, 1) = "1" Then Result = 2 ' hundredths
        If Mid(dpN, 5, 1) = "1" Then Result = 3 ' thousandths
        If Mid(dpN, 6, 1) = "1" Then Result = 4 ' ten thousanths
        If Mid(dpN, 7, 1) = "1" Then Result = 5 '

        If Result = -1 Then Result = 5

        Return Result
    End Function

    ''' <summary>
    ''' Inverse of ConvertPrecisionToNumber for 0 to 4. Any other count, including negatives, gives
    ''' 0.00001, matching the fallback of 5 there.
    ''' </summary>
    Private Function ConvertNumberToPrecision(ByVal DpNo As Long) As Double
        'converting for example from 3 to 0.0010
        Select Case DpNo
            Case 0
                Return 1
            Case 1
                Return 0.1
            Case 2
                Return 0.01
            Case 3
                Return 0.001
            Case 4
                Return 0.0001
            Case Else
                Return 0.00001
        End Select
    End Function

    ''' <summary>
    ''' One unit row, either read from the database into currentlist or built from import slots in
    ''' newList. UnitDbKey is only filled for database rows.
    ''' </summary>
    Public Class Sage200Unit
        Public UnitDbKey As Long = 0
        Public Name As String = ""
        Public SgUnitDP As Double = 0
        Public SgUnitConversion As Double = 0
        Public SgUseOwn As Boolean = False
        Public _tagIndex As Long = 0
        ''' <summary>
        ''' Starts True so every loaded unit is deleted on import unless a slot with its name clears
        ''' the flag.
        ''' </summary>
        Public _deleteMeFlg As Boolean = True

    End Class


#End Region


End Class
