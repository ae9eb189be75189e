' Looks up manufacturing operations by reference and caches the last fetched one in the public
' opRec field, which validate, GetName and GetID fill through GetRecord and then read.
' getOpTypeText maps a numeric operation node type to a label. SearchForTyedSoFar filters the
' operation collection by the typed text. It returns a lone match directly or lets the user pick
' from a two-column dialog, and it can append the description through GetName. Both reset methods
' clear the cached record, so the next lookup fetches again.
Imports Sage.Manufacturing.BusinessObjects.Drawings
Public Class SageLine200operations
    Public opRec As Sage.Manufacturing.BusinessObjects.Operations.Operation
    Public Sub ResetCacheSoft()
        opRec = Nothing
    End Sub
    Public Sub ResetAllCache()
        opRec = Nothing
    End Sub

    Public Function getOpTypeText(ByVal ID As Int64) As String
        'Operation type(OP_Operation_OperationNodeType)	0 = Operation
        '												1 = N/A
        '												2 = Comment
        '												3 = Document
        Select Case ID
            ' Codes 0, 2 and 3 give Operation, Comment and Document, while 1 and any other value,
            ' for example 7, give N/A.
            Case 0
                getOpTypeText = "Operation"
            Case 1
                getOpTypeText = "N/A"
            Case 2
                getOpTypeText = "Comment"
            Case 3
                getOpTypeText = "Document"
            Case Else
                getOpTypeText = "N/A"
        End Select
    End Function
    ''' <summary>
    ''' A cached operation with the same reference is reused unless forceReRead is True. Otherwise
    ''' the fetch replaces opRec, and an exception or a missing record yields False.
    ''' </summary>
    Public Function GetRecord(ByVal Code As String, Optional ByVal forceReRead As Boolean = False) As Boolean
        If forceReRead = False Then
            If Not IsNothing(opRec) Then
                If Code = opRec.Reference.ToString Then
                    Return True
                End If
            End If
        End If
        Try
            'sets opRec as it is public
            opRec = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationFactory.Factory.Fetch(Code)
            If Not IsNothing(opRec) Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' DataErrorText is written only on failure; on success the caller's text is left unchanged.
    ''' </summary>
    Public Function validate(ByVal Code As String, ByRef DataErrorText As String) As Boolean
        validate = False
        If GetRecord(Code) Then
            validate = True
        Else
            DataErrorText = "Invalid operation code '" & Code & "'"
        End If
    End Function

    Public Function GetName(ByVal Code As String) As String
        GetName = "#INVALID"
        If Code = "" Then

        ElseIf GetRecord(Code) Then

            GetName = opRec.Description

        End If
    End Function
    ''' <summary>
    ''' Returns the OpOperationID as a string; an empty or unknown code leaves the initial 0, which
    ''' comes back as "0".
    ''' </summary>
    Public Function GetID(ByVal Code As String) As String
        GetID = 0
        If Code = "" Then

        ElseIf GetRecord(Code) Then

            GetID = opRec.OpOperationID

        End If
    End Function
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        SearchForTyedSoFar = ""
        Dim FullNameSearch As Boolean = False
        Dim SearchInDescs As Boolean = False
        settings.ShouldDoAFullNameSearch(TyedSoFar, FullNameSearch, SearchInDescs)
        ' Nothing typed and no full-name search means no filter can be built, so the empty string
        ' is returned at once.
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
        ' A full-name search leaves the query unfiltered, listing every operation. A description
        ' search wraps the text as %AB% for typed AB, and a reference search uses AB% so only
        ' references starting with it match.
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
        ' Sorting ascending by Reference makes the first row, which is preselected and used for a
        ' lone match, the lowest matching reference.
        hostCollection.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))
        hostCollection.Find()
        For Each oprec As Sage.Manufacturing.BusinessObjects.Operations.Operation In hostCollection
            If noRecords = 0 Then firstOne = oprec.Reference
            lItem = New ListViewItem()
            lItem.Text = oprec.Reference
            lItem.SubItems.Add(oprec.Description)
            If noRecords = 0 Then lItem.Selected = True
            frmL2.ListViewBox.Items.Add(lItem)
            noRecords = noRecords + 1
        Next

        ' Exactly one row skips the dialog, zero rows leave the empty string, and two or more rows
        ' open the pick list.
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
                ' Appending the name calls GetName on the chosen code, which loads that record
                ' into opRec and gives code, comma, space, description.
                If andReturnCommaName Then SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
            End If
        End If
        ' The form is disposed on both the shown and not-shown paths.
        frmL2.Dispose()
        frmL2 = Nothing
        Exit Function
    End Function
End Class
