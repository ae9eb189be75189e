' Two near-identical classes cache code-to-name pairs in recList and ID-to-code pairs in an
' idIndex. They use these to validate typed codes, to translate between IDs, codes and names, and
' to resolve partial input through a two-column pick list. Most lookups first call the overridable
' LoadRecsIfNeedBe, whose base body is empty, so the records come from an override or from code
' that fills recList and idIndex directly. ResetAllCache empties both stores and clears listRead,
' so the next lookup loads again. storeLongIndex maps Long IDs to codes and can search back from a
' code, and storeStringIndex holds the same kind of map keyed by strings.
Option Explicit On
Option Strict On

Public Class SageLine50_CommonSearch1

    ''' <summary>
    ''' When True, typed text whose first character is above ASCII 58 switches the search into name
    ''' mode, so a letter typed against numeric codes still finds records.
    ''' </summary>
    Public CodeIsANumber As Boolean = False
    Public AlwaysDoNameSearch As Boolean = False

    Public CodeName As String = "Payment Code"

   
    ''' <summary>
    ''' Keyed by code with the name as value; lookups and the pick list both enumerate this
    ''' dictionary.
    ''' </summary>
    Public recList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Only cleared here, by ResetAllCache; it is left for the loading hook to set.
    ''' </summary>
    Friend listRead As Boolean = False
    ''' <summary>
    ''' Maps record IDs to codes so that callers can go between IDs and codes.
    ''' </summary>
    Public idIndex As New storeLongIndex

    ''' <summary>
    ''' Returns True when the exact cell text is a code in recList. Otherwise it writes a message
    ''' naming every cached code, separated by commas, into DataErrorText, which is left untouched
    ''' when the code is valid.
    ''' </summary>
    Public Overridable Function validate(ByVal CellValue As String, ByRef DataErrorText As String) As Boolean
        LoadRecsIfNeedBe()
        validate = recList.ContainsKey(CellValue)
        If Not validate Then
            Dim LongLoop As Long
            DataErrorText = CodeName & " is invalid.  Valid codes are:"
            LongLoop = 0
            For Each recListKV In recList
                ' The counter only decides whether a separator goes in front, so the list has no
                ' leading comma.
                If LongLoop > 0 Then
                    DataErrorText = DataErrorText & ", " & recListKV.Key
                Else
                    DataErrorText = DataErrorText & recListKV.Key
                End If
                LongLoop = LongLoop + 1
            Next recListKV
        End If
    End Function

    ''' <summary>
    ''' Searches idIndex for the first ID whose code equals Name and returns 0 when none matches.
    ''' </summary>
    Public Overridable Function GetIDByName(ByVal Name As String) As Long
        LoadRecsIfNeedBe()
        GetIDByName = idIndex.GetIDbyCode(Name)
    End Function

    ''' <summary>
    ''' The result is the code string idIndex holds for the ID, or an empty string when the ID is
    ''' not indexed.
    ''' </summary>
    Public Overridable Function GetNameByID(ByVal ID As Long) As String
        LoadRecsIfNeedBe()
        GetNameByID = ""
        GetNameByID = idIndex.GetCode(ID)
    End Function


    ''' <summary>
    ''' Clears both caches together so that recList and idIndex cannot disagree after a reload.
    ''' </summary>
    Public Overridable Sub ResetAllCache()
        recList.Clear()
        idIndex.ResetAllCache()
        listRead = False
    End Sub

    ''' <summary>
    ''' The base version does nothing; the lookups rely on it being the single place where records
    ''' get loaded.
    ''' </summary>
    Public Overridable Sub LoadRecsIfNeedBe()


    End Sub

    ''' <summary>
    ''' Gives the cached name for an exact code, or "#INVALID" when the code is absent or its stored
    ''' name is Nothing.
    ''' </summary>
    Public Overridable Function GetName(ByVal Code As String) As String
        GetName = "#INVALID"
        LoadRecsIfNeedBe()
        If recList.ContainsKey(Code) Then
            Dim RetStr As String
            RetStr = recList.Item(Code)
            If Not IsNothing(RetStr) Then
                GetName = RetStr
            End If
        End If
    End Function

    ''' <summary>
    ''' Resolves partially typed text to one code. A single match returns at once with no dialog,
    ''' several matches open a pick list, and no matches return an empty string. LookupInFilterRow
    ''' is not read.
    ''' </summary>
    Friend Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String) As String
        Dim retStr As String
        ' Always False in this class, so a result is the bare code without its name appended.
        Dim andReturnCommaName As Boolean = False
        Dim SearchAllCols As Boolean = False
        Dim DoNameSearch As Boolean = False

        SearchForTyedSoFar = ""
        retStr = ""
        DoNameSearch = False
        settings.ShouldDoAFullNameSearch(TyedSoFar, SearchAllCols, DoNameSearch)
        ' Empty text with no all-columns request returns an empty string without showing anything.
        If TyedSoFar = "" And Not SearchAllCols Then


        Else
            Dim objListView As frmDisplayList2Col

            ' The loop only repeats when the user asks the dialog to refresh. The caches are then
            ' cleared and the records reloaded before the list is rebuilt.
            While True

                LoadRecsIfNeedBe()


                Dim ListViewItem2 As System.Windows.Forms.ListViewItem
                Dim Col1 As String
                Dim col2 As String
                Dim numMatched As Long

                objListView = New frmDisplayList2Col
                objListView.ListViewBox.Items.Clear()
                If TyedSoFar <> "" Then
                    Dim FirstChar As String
                    FirstChar = Left(TyedSoFar, 1)
                    ' Digits are ASCII 48 to 57, so a first character such as "A" (65) turns on
                    ' name search, while "7" (55) and ":" (58) leave prefix matching in place.
                    ' Once turned on, it stays on across refresh passes.
                    If Asc(FirstChar) > 58 And CodeIsANumber Then
                        DoNameSearch = True
                    End If
                End If
                If AlwaysDoNameSearch Then DoNameSearch = True
                Col1 = ""
                col2 = ""
                numMatched = 0
                Dim firstCol1 As String = ""
                Dim TyedSoFarlen As Integer = Len(TyedSoFar)
                Dim TyedSoFarUCase As String = UCase(TyedSoFar)

                For Each recListKV In recList

                    Dim td As String = ""

                    col2 = recListKV.Value
                    Dim DoAdd As Boolean = False
                    ' The all-columns flag lists every record without looking at the typed text.
                    If SearchAllCols Then DoAdd = True
                    If Not DoAdd Then
                        If DoNameSearch Then
                            ' A name search here matches anywhere in the code (the key) or in the
                            ' name, case-insensitively.
                            If InStr(UCase(recListKV.Key), TyedSoFarUCase, CompareMethod.Text) > 0 Or InStr(UCase(col2), TyedSoFarUCase, CompareMethod.Text) > 0 Then
                                DoAdd = True
                            End If
                        Else
                            ' Prefix match on the code: typing "ab" against code "AB12" compares
                            ' "AB" with "AB" and adds it.
                            If UCase(Left(recListKV.Key, TyedSoFarlen)) = TyedSoFarUCase Then
                                DoAdd = True
                            End If
                        End If
                    End If
                    If DoAdd Then
                        ' The first match is kept so a lone match can be returned without opening
                        ' the dialog, and its row is preselected for the pick list.
                        If numMatched = 0 Then firstCol1 = recListKV.Key
                        ListViewItem2 = New System.Windows.Forms.ListViewItem
                        ListViewItem2.Text = recListKV.Key
                        If numMatched = 0 Then
                            ListViewItem2.Selected = True
                        End If
                        ListViewItem2.SubItems.Add(col2)
                        objListView.ListViewBox.Items.Add(ListViewItem2)
                        numMatched = numMatched + 1
                    End If
                Next recListKV
                ' Exactly one match is taken as the answer, with no dialog.
                If numMatched = 1 Then
                    If andReturnCommaName Then
                        retStr = firstCol1 & ", " & GetName(firstCol1)
                    Else
                        retStr = firstCol1
                    End If
                    Exit While
                ElseIf numMatched > 0 Then
                    objListView.Text = WindowTitle
                    objListView.enableRefresh()
                    ' Column 0 is given width 0 here, which hides the code column in this dialog.
                    objListView.SetColWidth(0, "", 0)
                    Dim DR As System.Windows.Forms.DialogResult
                    DR = objListView.ShowDialog()
                    ' A refresh request skips the result and falls through to the cache reset, so
                    ' the next pass reloads. A cancel leaves retStr empty.
                    If Not objListView.retRefresh Then
                        If objListView.retOk Then
                            retStr = objListView.ret_Code
                            If andReturnCommaName Then
                                retStr = retStr & ", " & GetName(retStr)
                            End If
                        End If
                        Exit While
                    End If
                    ResetAllCache()
                    ' The form of this pass is disposed before the loop builds a fresh one.
                    objListView.Dispose()

                Else
                    Exit While
                End If


            End While

            ' Disposes the form from the final pass, whether the loop ended on a match, a choice
            ' or no matches.
            If objListView IsNot Nothing Then objListView.Dispose()
            objListView = Nothing

        End If
        SearchForTyedSoFar = retStr
    End Function
End Class

''' <summary>
''' Differs from the first class chiefly through optional parameters, blank handling, ID-to-code
''' lookups that check recList, and name search that keeps the code as a prefix match.
''' </summary>
Public Class SageLine50_CommonSearch2

    Public CodeIsANumber As Boolean = False
    Public AlwaysDoNameSearch As Boolean = False
    Public recList As New Dictionary(Of String, String)
    Friend listRead As Boolean = False
    Public idIndex As New storeLongIndex
    Public CodeName As String = "Code"

    ''' <summary>
    ''' With IgnnoreBlank set, an empty cell is valid without loading records.
    ''' </summary>
    Public Function validate(ByVal CellValue As String, ByRef DataErrorText As String, Optional ByVal IgnnoreBlank As Boolean = False) As Boolean

        If IgnnoreBlank And CellValue = "" Then
            validate = True
        Else
            LoadRecsIfNeedBe()
            validate = recList.ContainsKey(CellValue)
            If Not validate Then
                Dim LongLoop As Long
                DataErrorText = CodeName & " is invalid (Records must have a CODE+NAME).  Valid codes are:"
                LongLoop = 0
                For Each recListKV In recList
                    If LongLoop > 0 Then
                        DataErrorText = DataErrorText & ", " & recListKV.Key
                    Else
                        DataErrorText = DataErrorText & recListKV.Key
                    End If
                    LongLoop = LongLoop + 1
                    ' The counter is already incremented, so the loop stops after the 21st code
                    ' and the message lists at most 21 codes.
                    If LongLoop > 20 Then
                        Exit For
                    End If
                Next recListKV
            End If
        End If
    End Function

    ''' <summary>
    ''' An empty name returns 0 without loading or scanning.
    ''' </summary>
    Public Function GetIDByName(ByVal Name As String) As Long
        If Name = "" Then
            GetIDByName = 0
        Else
            LoadRecsIfNeedBe()
            GetIDByName = idIndex.GetIDbyCode(Name)
        End If
    End Function


    Public Overridable Sub ResetAllCache()
        recList.Clear()
        idIndex.ResetAllCache()
        listRead = False
    End Sub

    ''' <summary>
    ''' Returns the code for an ID only when idIndex knows the ID and recList still holds that code.
    ''' Otherwise it returns "#INVALID", or an empty string when InvalidasBlank is set.
    ''' </summary>
    Public Overridable Function GetCodeByID(ByVal ID As Long, Optional ByVal InvalidasBlank As Boolean = False) As String


        LoadRecsIfNeedBe()
        If InvalidasBlank Then
            GetCodeByID = ""
        Else
            GetCodeByID = "#INVALID"
        End If

        Dim retCode As String
        retCode = idIndex.GetCode(ID)
        ' An unknown ID gives an empty code from idIndex. The ContainsKey check then decides, so
        ' the default remains unless recList has that key.
        If retCode <> "#INVALID" Then
            If recList.ContainsKey(retCode) Then
                GetCodeByID = retCode
            End If
        End If

    End Function
    ''' <summary>
    ''' Same checks as GetCodeByID, but a found code is returned as "code, name", for example "AB12,
    ''' Widgets".
    ''' </summary>
    Public Overridable Function GetCodeAndNameByID(ByVal ID As Long, Optional ByVal InvalidasBlank As Boolean = False) As String

        LoadRecsIfNeedBe()
        If InvalidasBlank Then
            GetCodeAndNameByID = ""
        Else
            GetCodeAndNameByID = "#INVALID"
        End If
        Dim retCode As String
        retCode = idIndex.GetCode(ID)
        If retCode <> "#INVALID" Then
            If recList.ContainsKey(retCode) Then
                GetCodeAndNameByID = retCode & ", " & recList.Item(retCode)
            End If
        End If

    End Function

    ''' <summary>
    ''' Yields the code from idIndex, or an empty string for an unknown ID; the "#INVALID" default
    ''' is always overwritten.
    ''' </summary>
    Public Function GetNameByID(ByVal ID As Long) As String

        LoadRecsIfNeedBe()
        GetNameByID = "#INVALID"
        GetNameByID = idIndex.GetCode(ID)


    End Function

    ''' <summary>
    ''' Formats an exact code as "code, name", or returns "#INVALID" when the code is not cached.
    ''' </summary>
    Public Function GetCodeAndNameByCode(ByVal code As String) As String

        LoadRecsIfNeedBe()
        GetCodeAndNameByCode = "#INVALID"
        If code <> "#INVALID" Then
            If recList.ContainsKey(code) Then
                GetCodeAndNameByCode = code & ", " & recList.Item(code)
            End If
        End If

    End Function


    Public Overridable Sub LoadRecsIfNeedBe()
    End Sub

    ''' <summary>
    ''' ReturnINVALIDasNone changes the miss result from "#INVALID" to "None"; a code with a stored
    ''' Nothing value also gets that result.
    ''' </summary>
    Public Function GetName(ByVal Code As String, Optional ByVal ReturnINVALIDasNone As Boolean = False) As String
        GetName = "#INVALID"
        If ReturnINVALIDasNone Then
            GetName = "None"
        End If
        LoadRecsIfNeedBe()
        If recList.ContainsKey(Code) Then
            Dim RetStr As String
            RetStr = recList.Item(Code)
            If Not IsNothing(RetStr) Then
                GetName = RetStr
            End If
        End If
    End Function

    ''' <summary>
    ''' Callers can ask for "code, name" results, a width for the code column, and name search up
    ''' front. DoNameSearch is ByVal, so setting it here does not reach the caller.
    ''' </summary>
    Friend Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False, Optional ByVal col1width As Long = -1, Optional ByVal DoNameSearch As Boolean = False) As String
        Dim retStr As String
        Dim SearchAllCols As Boolean = False
        SearchForTyedSoFar = ""
        retStr = ""
        settings.ShouldDoAFullNameSearch(TyedSoFar, SearchAllCols, DoNameSearch)
        If TyedSoFar = "" And Not SearchAllCols Then

        Else
            Dim objListView As frmDisplayList2Col

            While True


                LoadRecsIfNeedBe()
                Dim ListViewItem2 As System.Windows.Forms.ListViewItem
                Dim Col1 As String
                Dim col2 As String
                Dim numMatched As Long

                objListView = New frmDisplayList2Col
                objListView.ListViewBox.Items.Clear()
                If TyedSoFar <> "" Then
                    Dim FirstChar As String
                    FirstChar = Left(TyedSoFar, 1)
                    ' Same threshold as the first class: a first character above ASCII 58 turns on
                    ' name search when codes are numeric.
                    If Asc(FirstChar) > 58 And CodeIsANumber Then
                        DoNameSearch = True
                    End If
                End If
                If AlwaysDoNameSearch Then DoNameSearch = True
                Col1 = ""
                col2 = ""
                numMatched = 0
                Dim firstCol1 As String = ""
                Dim TyedSoFarlen As Integer = Len(TyedSoFar)
                Dim TyedSoFarUCase As String = UCase(TyedSoFar)

                For Each recListKV In recList
                    Dim td As String = ""

                    col2 = recListKV.Value
                    Dim DoAdd As Boolean = False
                    If SearchAllCols Then DoAdd = True
                    If Not DoAdd Then

                        If DoNameSearch Then
                            ' Name mode here still needs the code to start with the typed text,
                            ' but it matches the name anywhere. "wid" finds a record named "Blue
                            ' Widget" even when its code starts differently.
                            If Left(UCase(recListKV.Key), TyedSoFarlen) = TyedSoFarUCase Or InStr(UCase(col2), TyedSoFarUCase, CompareMethod.Text) > 0 Then
                                DoAdd = True
                            End If
                        Else
                            If Left(UCase(recListKV.Key), TyedSoFarlen) = TyedSoFarUCase Then
                                DoAdd = True
                            End If
                        End If
                    End If
                    If DoAdd Then
                        If numMatched = 0 Then firstCol1 = recListKV.Key
                        ListViewItem2 = New System.Windows.Forms.ListViewItem
                        ListViewItem2.Text = recListKV.Key
                        If numMatched = 0 Then
                            ListViewItem2.Selected = True
                        End If
                        ListViewItem2.SubItems.Add(col2)
                        objListView.ListViewBox.Items.Add(ListViewItem2)
                        numMatched = numMatched + 1
                    End If
                Next recListKV
                If numMatched = 1 Then
                    If andReturnCommaName Then
                        retStr = firstCol1 & ", " & GetName(firstCol1)
                    Else
                        retStr = firstCol1
                    End If
                    Exit While
                ElseIf numMatched > 0 Then
                    objListView.Text = WindowTitle
                    ' The default of -1 keeps the width the dialog already has; any value from 0
                    ' upward sets the code column.
                    If col1width > -1 Then
                        objListView.SetColWidth(0, "", col1width)
                    End If
                    objListView.enableRefresh()

                    Dim DR As System.Windows.Forms.DialogResult
                    DR = objListView.ShowDialog()
                    ' A refresh request reloads and rebuilds the list. Otherwise OK returns the
                    ' chosen code, optionally with its name, and cancel returns an empty string.
                    If Not objListView.retRefresh Then
                        If (objListView.retOk) Then
                            retStr = objListView.ret_Code
                            If andReturnCommaName Then
                                retStr = retStr & ", " & GetName(retStr)
                            End If
                        End If
                        Exit While
                    End If
                    ResetAllCache()
                    objListView.Dispose()

                Else
                    Exit While
                End If


            End While

            If objListView IsNot Nothing Then objListView.Dispose()
            objListView = Nothing

        End If
        SearchForTyedSoFar = retStr
    End Function
End Class

''' <summary>
''' Holds one code per ID; several IDs may share the same code.
''' </summary>
Public Class storeLongIndex
    Public recList As New Dictionary(Of Long, String)

    Public Sub ResetAllCache()
        recList.Clear()
    End Sub
    ''' <summary>
    ''' Keeps the first code added for an ID and returns False for a repeated ID instead of
    ''' replacing it.
    ''' </summary>
    Public Function add(ByVal ID As Long, ByVal Code As String) As Boolean
        add = False
        If Not recList.ContainsKey(ID) Then
            recList.Add(ID, Code)
            add = True
        End If

    End Function
    ''' <summary>
    ''' An unknown ID gives an empty string rather than "#INVALID".
    ''' </summary>
    Public Function GetCode(ByVal ID As Long) As String
        GetCode = ""
        If recList.ContainsKey(ID) Then
            GetCode = recList.Item(ID)
        End If
    End Function
    ''' <summary>
    ''' Scans every entry for the code and returns the first matching ID. An empty or unfound code
    ''' gives 0, so callers cannot tell "not found" apart from an ID of 0.
    ''' </summary>
    Public Function GetIDbyCode(ByVal Code As String) As Long
        If Code = "" Then
            GetIDbyCode = 0
        Else
            GetIDbyCode = 0

            For Each recListKV In recList
                If recListKV.Value = Code Then
                    GetIDbyCode = recListKV.Key
                    Exit For
                End If
            Next recListKV
        End If

    End Function
End Class

''' <summary>
''' Same store as storeLongIndex but with string IDs and no search from code back to ID.
''' </summary>
Public Class storeStringIndex
    Public recList As New Dictionary(Of String, String)

    Public Sub ResetAllCache()
        recList.Clear()
    End Sub
    Public Function add(ByVal ID As String, ByVal Code As String) As Boolean
        add = False
        If Not recList.ContainsKey(ID) Then
            recList.Add(ID, Code)
            add = True
        End If
    End Function
    ''' <summary>
    ''' An unknown ID gives "#INVALID" here, unlike the empty string from storeLongIndex.GetCode.
    ''' </summary>
    Public Function GetCode(ByVal ID As String) As String
        GetCode = "#INVALID"
        If recList.ContainsKey(ID) Then
            GetCode = recList.Item(ID)
        End If
    End Function
End Class
