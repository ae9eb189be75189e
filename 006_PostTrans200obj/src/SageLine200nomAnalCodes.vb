''' <summary>
''' Keeps an in-memory list of nominal transaction analysis codes, loaded once from the Sage
''' accounting API, and uses it to check codes and to pick them. Loading is lazy: validate and
''' SearchForTyedSoFar each call LoadRecsIfNeedBe first, and ResetAllCache empties the dictionary so
''' the next call reloads it. The search matches typed text against the codes, returns a single
''' match at once, and otherwise shows a two-column picker whose refresh button clears the cache and
''' runs the search again.
''' </summary>
Public Class SageLine200nomAnalCodes

    ''' <summary>
    ''' Maps each analysis code to its description; an empty dictionary means the codes are not
    ''' loaded yet.
    ''' </summary>
    Public recList As New System.Collections.Generic.Dictionary(Of String, String)


    Public Sub ResetAllCache()
        Me.recList.Clear()
    End Sub

    ''' <summary>
    ''' Returns False for any code not in the loaded list, including a blank one, and puts the code
    ''' into the error text.
    ''' </summary>
    Public Function validate(ByVal analCode As String, ByRef DataErrorText As String) As Boolean
        LoadRecsIfNeedBe()
        validate = recList.ContainsKey(analCode)
        If Not validate Then
            DataErrorText = "Analysis Code '" & analCode & "' is invalid. "
        End If
        Exit Function
    End Function

    Private Sub LoadRecsIfNeedBe()
        LastErrorPosition2 = "SageLine200nomAnalCodes.LoadRecsIfNeedBe step 1"
        ' A non-empty list counts as loaded, so if Sage returns no codes the query runs again on
        ' every call.
        If recList.Count > 0 Then Exit Sub ' already got them

        If DebugTimings = True Then
            LogStart()
        End If

        Dim res As Long = 0
        Dim c As Sage.Accounting.NominalLedger.NominalTransactionAnalysisCodes
        Dim cm As Sage.Accounting.NominalLedger.NominalTransactionAnalysisCode
        Dim ce As Object
        Dim it As System.Collections.IEnumerator

        c = Sage.Accounting.NominalLedger.NominalTransactionAnalysisCodesFactory.Factory.CreateNew()
        it = c.GetEnumerator
        ' This first pass only writes each code and description to debug output; nothing is cached
        ' here.
        While it.MoveNext = True
            cm = it.Current
            ' do not trap codes with details.
            System.Diagnostics.Debug.Print(cm.Code & " " & cm.Description)

        End While
        If TypeOf it Is IDisposable Then TryCast(it, IDisposable).Dispose()

        ' For the rest of this Sub, a failing statement clears the partly loaded cache and
        ' passes the error on to the caller.
        On Error GoTo LoadFailed
        ' A fresh enumerator is taken because the first one has been run to the end and disposed.
        it = c.GetEnumerator
        While it.MoveNext = True
            cm = it.Current
            Dim as1 As String = ""
            Dim as2 As String = ""
            Dim as2b As String = ""
            Dim as2c As String = ""
            Dim as3 As Long = 0
            Dim as4 As Integer = 0
            Dim as5 As String = ""
            Dim as6 As Long = 0

            as1 = cm.Code
            as2 = cm.Description

            ' If a code repeats, the first description is kept, while res still counts every row
            ' read.
            If recList.ContainsKey(as1) Then
                'already got it
            Else
                recList.Add(as1, as2)
            End If
            res = res + 1
        End While
        If TypeOf it Is IDisposable Then TryCast(it, IDisposable).Dispose()

        If Globals.DebugTimings Then
            Globals.LogEnd("Nom Analysis Codes:" & res, False)
        End If
        Exit Sub

' Clearing the list matters because a partly filled list would pass the Count > 0 check and never
' be reloaded.
LoadFailed:
        recList.Clear()
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String) As String
        ' When ret accts has dropped down an account, this routine is called on keypess to find the matching accounts set (used to work by first few chars) but now match name

        Dim ret As String = ""

        Dim forceDisplay As Boolean = False
        Dim forceComplete As Boolean = False
        ' Allow search on  * to show all including inactive records
        Call settings.ShouldDoAFullNameSearch(TyedSoFar, forceDisplay, forceComplete)
        ' Blank text with no full-search request returns an empty string without loading or
        ' showing anything.
        If TyedSoFar = "" And forceDisplay = False Then
            'don't bother searching as a blank name will probably match too many records
            Return ret
        End If

        Do While True

            LoadRecsIfNeedBe()

            Dim DataFormModule As New frmDisplayList2Col
            DataFormModule.ListViewBox.Items.Clear()
            Dim lvi As System.Windows.Forms.ListViewItem

            Dim sb As String = ""
            Dim strOutput As String = ""
            Dim NumFound As Long = 0
            Dim firstValueCode As String = ""

            Dim filtLen = Len(TyedSoFar)
            Dim Tt As String = UCase(TyedSoFar)


            For Each kvp As KeyValuePair(Of String, String) In recList
                Dim as1 As String = ""
                sb = kvp.Value
                Dim Display As Boolean = False
                If forceDisplay Then
                    Display = True
                Else
                    as1 = kvp.Key
                    ' Only the code is matched, not the description, and case is ignored. The
                    ' InStr test also covers prefixes: typed "ab" matches both "AB10" and "XAB1".
                    If (UCase(Left(as1, filtLen)) = Tt) Or (InStr(UCase(as1), Tt, CompareMethod.Text) > 0) Then
                        Display = True
                    End If
                End If
                If Display Then
                    If NumFound = 0 Then
                        firstValueCode = kvp.Key
                    End If

                    lvi = New System.Windows.Forms.ListViewItem
                    lvi.Text = kvp.Key
                    lvi.SubItems.Add(sb)
                    If NumFound = 0 Then
                        lvi.Selected = True
                    End If
                    DataFormModule.ListViewBox.Items.Add(lvi)
                    NumFound = NumFound + 1
                End If
            Next

            Dim res As System.Windows.Forms.DialogResult
            ' One match is returned straight away with no dialog; no matches leaves ret empty.
            If NumFound = 1 Then
                ' return the matching name
                ret = firstValueCode
            ElseIf NumFound > 0 Then
                DataFormModule.Text = WindowTitle
                ' implement refresh on data forms
                DataFormModule.enableRefresh()
                res = DataFormModule.ShowDialog()
                ' On refresh the cache is cleared and control jumps to the label at the end of the
                ' loop, skipping Exit Do, so the next pass reloads the codes and rebuilds the
                ' list.
                If DataFormModule.retRefresh Then
                    ResetAllCache()
                    DataFormModule.Dispose()
                    GoTo again
                End If
                ' Closing the dialog without OK leaves ret as an empty string.
                If DataFormModule.retOk Then
                    ' return the selected key
                    ret = DataFormModule.ret_Code
                End If
            End If
            DataFormModule.Dispose()
            DataFormModule = Nothing
            Exit Do
again:
        Loop
        Return ret
    End Function

End Class
