''' <summary>
''' Looks up manufacturing drawing records by reference and caches the last one fetched in the
''' public drawing field, which validate and GetName fill through GetRecord. SearchForTyedSoFar
''' turns partly typed text into a sorted pick list. It returns a lone match directly or the row the
''' user picks in a two-column dialog, optionally followed by a comma and the description.
''' ResetCacheSoft drops the cached record so the next lookup fetches it again.
''' </summary>
Public Class SageLine200drawings
    Public drawing As Sage.Manufacturing.BusinessObjects.Drawings.DrawingRecord

    Public Sub New()
    End Sub

    Public Sub ResetCacheSoft()
        drawing = Nothing
    End Sub
    Public Sub ResetAllCache()
    End Sub

    ''' <summary>
    ''' Returns True without a database call when the cached drawing already has this reference,
    ''' unless forceReRead is set, so two GetName calls for the same reference fetch only once.
    ''' </summary>
    Private Function GetRecord(ByVal ref As String, Optional forceReRead As Boolean = False) As Boolean
        If Not forceReRead Then
            If Not IsNothing(drawing) Then
                If ref = drawing.Reference.ToString Then
                    Return True
                End If
            End If
        End If
        ' Any exception from the fetch is swallowed and reported as False, so callers see a failed
        ' fetch the same way as an unknown reference.
        Try
            drawing = Sage.Manufacturing.BusinessObjects.Drawings.Factories.DrawingRecordFactory.Factory.Fetch(ref)
            If Not IsNothing(drawing) Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Function validate(ByVal ref As String, ByRef DataErrorText As String) As Boolean
        validate = False
        If GetRecord(ref) Then
            validate = True
        Else
            DataErrorText = "Invalid stock BOM code '" & ref & "'"
        End If
    End Function

    Public Function GetName(ByVal ref As String) As String
        GetName = "#INVALID"
        ' An empty reference gives #INVALID without any lookup, as does a reference that cannot be
        ' fetched.
        If ref = "" Then

        ElseIf GetRecord(ref) Then
            GetName = drawing.Description
        End If
    End Function

    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        SearchForTyedSoFar = ""
        Dim FullNameSearch As Boolean = False
        Dim SearchInDescs As Boolean = False
        settings.ShouldDoAFullNameSearch(TyedSoFar, FullNameSearch, SearchInDescs)
        ' With nothing typed and no full-name search there is nothing to filter on, so the empty
        ' string is returned before any form is created.
        If TyedSoFar = "" And FullNameSearch = False Then Exit Function
        Dim frmL2 As New frmDisplayList2Col
        Dim lItem As ListViewItem
        'clear the list
        frmL2.ListViewBox.Items.Clear()
        'work out if we should do a like lookup or a wildcard lookup
        Dim strQuote As String = ""
        Dim wildFilter As String = ""
        Dim noRecords As Long = 0
        Dim firstOne As String = ""

        Dim lenOfTextBoxTyedSoFar As Integer
        Dim UCaseStr As String
        lenOfTextBoxTyedSoFar = Len(TyedSoFar)
        UCaseStr = UCase(TyedSoFar)
        Const refRowNo As Integer = 0, descRowNo As Integer = 1
        Dim hostCollection As Sage.Manufacturing.BusinessObjects.Operations.OperationCollection
        hostCollection = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationCollectionFactory.Factory.CreateNew()
        ' A full-name search adds no filter, so every record in the collection is listed.
        ' Otherwise a description search matches the text anywhere (typed AB gives %AB%), and a
        ' reference search matches it as a prefix (AB%).
        If FullNameSearch Then
        Else
            If SearchInDescs Then
                'more likely to quickly return useful results
                Dim filter As New Sage.ObjectStore.Filter
                filter.Name = "Description"
                filter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                filter.Value = "%" & TyedSoFar & "%"
                hostCollection.Query.Filters.Add(filter)
            Else
                Dim filter As New Sage.ObjectStore.Filter
                filter.Name = "Reference"
                filter.FilterOperator = Sage.Common.Data.FilterOperator.Like
                filter.Value = TyedSoFar & "%"
                hostCollection.Query.Filters.Add(filter)
            End If
        End If
        hostCollection.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))
        hostCollection.Find()
        For Each obj As Sage.Manufacturing.BusinessObjects.Operations.Operation In hostCollection
            If noRecords = 0 Then firstOne = obj.Reference
            lItem = New ListViewItem()
            lItem.Text = obj.Reference
            lItem.SubItems.Add(obj.Description)
            If noRecords = 0 Then lItem.Selected = True
            frmL2.ListViewBox.Items.Add(lItem)
            noRecords = noRecords + 1

        Next

        ' One match is returned without showing the dialog and zero matches return the empty
        ' string. With two or more, the list is shown with the first row preselected, and the
        ' chosen code comes back only if the form reports retOk.
        If noRecords = 1 Then
            'has to be firstone!
            If andReturnCommaName Then
                SearchForTyedSoFar = firstOne & ", " & GetName(firstOne)
            Else
                SearchForTyedSoFar = firstOne
            End If
        ElseIf noRecords > 0 Then
            frmL2.Text = WindowTitle
            frmL2.SetColWidth(refRowNo, "Code", 150)
            frmL2.SetColWidth(descRowNo, "Description", -1)
            Dim boxRetun As DialogResult
            boxRetun = frmL2.ShowDialog
            If frmL2.retOk = True Then
                SearchForTyedSoFar = frmL2.ret_Code
                If andReturnCommaName Then SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
            End If
        End If
        ' The form is disposed whether or not it was shown.
        frmL2.Dispose()
        frmL2 = Nothing
        Exit Function
    End Function
End Class
