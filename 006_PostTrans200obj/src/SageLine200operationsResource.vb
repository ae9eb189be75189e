' Looks up manufacturing operation resources and caches the last one fetched in the public
' opRecRes field. Two GetRecord overloads fill that field, one taking a code and one a numeric ID,
' and validate and GetName use the code overload. getOpResTypeText maps a numeric phase to Setup,
' Runtime or Teardown. SearchForTyedSoFar filters the resource collection by the typed text and
' returns a lone match or the user's pick from a two-column dialog, optionally with the
' description appended. Both reset methods clear the cached record.
Imports Sage.Manufacturing.BusinessObjects.Operations

Public Class SageLine200operationsResource
    Public opRecRes As Sage.Manufacturing.BusinessObjects.Operations.OperationResource
    Public Sub ResetCacheSoft()
        opRecRes = Nothing
    End Sub
    Public Sub ResetAllCache()
        opRecRes = Nothing
    End Sub
    ''' <summary>
    ''' Values 0, 1 and 2 give Setup, Runtime and Teardown; any other value, including negatives,
    ''' gives N/A.
    ''' </summary>
    Public Function getOpResTypeText(ByVal ID As Int64) As String
        Select Case ID
            Case 0
                getOpResTypeText = "Setup"
            Case 1
                getOpResTypeText = "Runtime"
            Case 2
                getOpResTypeText = "Teardown"
            Case Else
                getOpResTypeText = "N/A"
        End Select
    End Function
    ''' <summary>
    ''' Code overload: a cache hit compares against Reference, but a miss converts the code to a
    ''' DbKey and fetches by that key. A code that cannot be converted raises inside the Try and
    ''' gives False.
    ''' </summary>
    Public Function GetRecord(ByVal Code As String, Optional ByVal forceReRead As Boolean = False) As Boolean
        If forceReRead = False Then
            If Not IsNothing(opRecRes) Then
                If Code = opRecRes.Reference.ToString Then
                    Return True
                End If
            End If
        End If
        Try
            'sets opRecRes as it is public
            opRecRes = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationResourceFactory.Factory.Fetch(CType(Code, Sage.Common.Data.DbKey))
            If Not IsNothing(opRecRes) Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function


    ''' <summary>
    ''' ID overload: a cache hit compares against OperationResourceID, then the fetch uses the ID
    ''' converted to a DbKey. Both overloads share opRecRes, so a call to one can replace the record
    ''' the other cached.
    ''' </summary>
    Public Function GetRecord(ByVal ID As Long, Optional ByVal forceReRead As Boolean = False) As Boolean
        If forceReRead = False Then
            If Not IsNothing(opRecRes) Then
                If ID = opRecRes.OperationResourceID Then
                    Return True
                End If
            End If
        End If
        Try
            'sets opRecRes as it is public

            opRecRes = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationResourceFactory.Factory.Fetch(CType(ID, Sage.Common.Data.DbKey))
            If Not IsNothing(opRecRes) Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' DataErrorText is set only when the lookup fails and is otherwise left as the caller passed
    ''' it.
    ''' </summary>
    Public Function validate(ByVal Code As String, ByRef DataErrorText As String) As Boolean
        validate = False
        If GetRecord(Code) Then
            validate = True
        Else
            DataErrorText = "Invalid operation recsource code '" & Code & "'"
        End If
    End Function

    ''' <summary>
    ''' Empty codes skip the lookup and give #INVALID, as do codes GetRecord cannot load.
    ''' </summary>
    Public Function GetName(ByVal Code As String) As String
        GetName = "#INVALID"
        If Code = "" Then

        ElseIf GetRecord(Code) Then

            GetName = opRecRes.Description

        End If
    End Function


    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String
        SearchForTyedSoFar = ""
        Dim FullNameSearch As Boolean = False
        Dim SearchInDescs As Boolean = False
        settings.ShouldDoAFullNameSearch(TyedSoFar, FullNameSearch, SearchInDescs)
        ' Empty typed text without a full-name search returns the empty string before any form or
        ' query is built.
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
        Dim hostCollection As Sage.Manufacturing.BusinessObjects.Operations.OperationResourceCollection
        hostCollection = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationResourceCollectionFactory.Factory.CreateNew()
        ' No filter is added for a full-name search, so all resources are listed. A description
        ' search matches the text anywhere (%AB%), and a reference search matches it as a prefix
        ' (AB%).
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
        ' firstOne holds the lowest reference because the ascending sort is added before Find
        ' runs.
        For Each oprec As Sage.Manufacturing.BusinessObjects.Operations.OperationResource In hostCollection
            If noRecords = 0 Then firstOne = oprec.Reference
            lItem = New ListViewItem()
            lItem.Text = oprec.Reference
            lItem.SubItems.Add(oprec.Description)
            If noRecords = 0 Then lItem.Selected = True
            frmL2.ListViewBox.Items.Add(lItem)
            noRecords = noRecords + 1
        Next

        ' A single row is returned without a dialog, no rows give the empty string, and two or
        ' more rows open the list with the first row preselected.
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
                ' The result is whatever the form holds in ret_Code once retOk is True. Appending
                ' the name then loads that resource through the code overload of GetRecord.
                SearchForTyedSoFar = frmL2.ret_Code
                If andReturnCommaName Then SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
            End If
        End If
        ' Disposal runs on every path after the form is created.
        frmL2.Dispose()
        frmL2 = Nothing
        Exit Function
    End Function
End Class
