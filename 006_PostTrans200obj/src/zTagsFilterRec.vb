''' <summary>
''' Holds one parsed filter criterion for a tag column, as built by zTagsFilter.AddFilter, and tests
''' a single field value against it. ApplyFilterToField branches first on the column's data type and
''' then on the filter type, comparing against filterMatchValue, filterMatchValue2 or
''' filterMatchDate. Any combination that is not handled returns False, so the value counts as not
''' matching; examples are a heading, a memo field, or a contains filter on a number.
''' </summary>
Public Class zTagsFilterRec

    Public TagID As Long = 0
    Public DataTypeID As dataType
    Public ExcelColumnLetter As String = ""
    Public ExcelColumnNo As Long = 0
    Public SQLName As String = ""

    ''' <summary>
    ''' The trimmed, uppercased text with its operator symbols still in place, e.g. 2000 TO 4000.
    ''' </summary>
    Public OriginalText As String = ""
    Public PostransName As String = ""

    Public filterType As filterTypes = filterTypes.fNone
    ''' <summary>
    ''' Uppercased and stripped of operator symbols; for a range it holds the lower bound.
    ''' </summary>
    Public filterMatchValue As String = ""
    Public filterMatchDate As Date = #12:00:00 AM# 'Nothing
    ''' <summary>
    ''' Upper bound, set only for fBetween.
    ''' </summary>
    Public filterMatchValue2 As String = ""
    'fNone = 0
    'fEquals = 1
    'fbegins = 2
    'fcontains = 3
    'fGreaterThan = 4
    'fLessThan = 5
    'fBetween = 6
    'fLessGreaterThan = 7

    Enum filterTypes
        fNone = 0
        fEquals = 1
        fBegins = 2
        fContains = 3
        fGreaterThan = 4
        fLessThan = 5
        fBetween = 6
        fLessGreaterThan = 7
    End Enum

    ''' <summary>
    ''' Comparisons run late-bound on an Object, so the field's runtime type decides how = and &gt;
    ''' behave. LastErrorPosition2 is set first to describe the values being compared.
    ''' </summary>
    Public Function ApplyFilterToField(valueToFilter As Object) As Boolean
        Dim doesMatch As Boolean = False

        Select Case DataTypeID
            Case dataType.tHeading

            Case dataType.tDate, dataType.tDateBlank
                LastErrorPosition2 = "ApplyFilterToField : Date : " & PostransName & " = " & filterMatchDate & " value to filter = " & valueToFilter
                Select Case filterType
                    Case filterTypes.fEquals : If valueToFilter = filterMatchDate Then doesMatch = True
                    Case filterTypes.fGreaterThan : If valueToFilter > filterMatchDate Then doesMatch = True
                    Case filterTypes.fLessThan : If valueToFilter < filterMatchDate Then doesMatch = True
                    Case filterTypes.fLessGreaterThan
                        If valueToFilter <> filterMatchDate Then doesMatch = True
                End Select
            ' String values are reduced with ExtractCodeIfNeedBe and converted to Double before
            ' comparing, and the match value is converted on each call. Between is inclusive: with
            ' 2000 TO 4000, both 2000 and 4000 match.
            Case dataType.tDouble, dataType.tInteger, dataType.tCurrency
                LastErrorPosition2 = "ApplyFilterToField : Double, Integer or tCurrency : " & filterMatchDate & " = " & valueToFilter & " value to filter = " & valueToFilter
                If TypeOf valueToFilter Is String Then
                    Tools.Text.ExtractCodeIfNeedBe(valueToFilter, ",")
                    valueToFilter = ConvertStringToDouble(valueToFilter)

                End If

                Select Case filterType
                    Case filterTypes.fEquals : If valueToFilter = ConvertStringToDouble(filterMatchValue) Then doesMatch = True
                    Case filterTypes.fGreaterThan : If valueToFilter > ConvertStringToDouble(filterMatchValue) Then doesMatch = True
                    Case filterTypes.fLessThan : If valueToFilter < ConvertStringToDouble(filterMatchValue) Then doesMatch = True
                    Case filterTypes.fBetween : If valueToFilter >= ConvertStringToDouble(filterMatchValue) And valueToFilter <= ConvertStringToDouble(filterMatchValue2) Then doesMatch = True
                    Case filterTypes.fLessGreaterThan : If valueToFilter <> ConvertStringToDouble(filterMatchValue) Then doesMatch = True
                End Select

            ' Only the first letter of the filter counts: Y matches 1, and any other text, such as
            ' NO, matches 0.
            Case dataType.tYesNo10
                LastErrorPosition2 = "ApplyFilterToField : YesNo10 : " & PostransName & " = " & filterMatchDate & " value to filter = " & valueToFilter

                Select Case UCase(Left(filterMatchValue, 1))
                    Case "Y" : If valueToFilter = 1 Then doesMatch = True
                    Case Else : If valueToFilter = 0 Then doesMatch = True
                End Select

            ' As above, except that true is stored as -1.
            Case dataType.tYesNo_10
                LastErrorPosition2 = "ApplyFilterToField : YesNo-10 : " & PostransName & " = " & filterMatchDate & " value to filter = " & valueToFilter

                Select Case UCase(Left(filterMatchValue, 1))
                    Case "Y" : If valueToFilter = -1 Then doesMatch = True
                    Case Else : If valueToFilter = 0 Then doesMatch = True
                End Select

            ' Here T means true, so a filter of Y or YES matches False values.
            Case dataType.tYesNoTF
                LastErrorPosition2 = "ApplyFilterToField : tYesNoTF : " & PostransName & " = " & filterMatchDate & " value to filter = " & valueToFilter

                Select Case UCase(Left(filterMatchValue, 1))
                    Case "T" : If valueToFilter = True Then doesMatch = True
                    Case Else : If valueToFilter = False Then doesMatch = True
                End Select

            Case dataType.tText
                LastErrorPosition2 = "ApplyFilterToField : Text : " & PostransName & " = " & filterMatchDate & " value to filter = " & valueToFilter
                ' DBNull never matches. filterMatchValue is already uppercased, so uppercasing the
                ' field makes =, <, > and <> case-insensitive; contains uses a text comparison for
                ' the same effect.
                If Not IsDBNull(valueToFilter) Then
                    Tools.Text.ExtractCodeIfNeedBe(valueToFilter, ",")
                    Select Case filterType
                        Case filterTypes.fEquals : If UCase(valueToFilter) = filterMatchValue Then doesMatch = True
                        Case filterTypes.fGreaterThan : If UCase(valueToFilter) > filterMatchValue Then doesMatch = True
                        Case filterTypes.fLessThan : If UCase(valueToFilter) < filterMatchValue Then doesMatch = True
                        Case filterTypes.fContains : If InStr(valueToFilter, UCase(filterMatchValue), CompareMethod.Text) > 0 Then doesMatch = True
                        ' Compares only as many leading characters as the filter has; e.g. CROMP
                        ' is checked against the first five.
                        Case filterTypes.fBegins : If UCase(Left(valueToFilter, Len(filterMatchValue))) = filterMatchValue Then doesMatch = True
                        ' Between on text applies only when the field is numeric, and then
                        ' compares as numbers.
                        Case filterTypes.fBetween : If IsNumeric(valueToFilter) AndAlso (valueToFilter >= ConvertStringToDouble(filterMatchValue) And valueToFilter <= ConvertStringToDouble(filterMatchValue2)) Then doesMatch = True
                        Case filterTypes.fLessGreaterThan : If UCase(valueToFilter) <> filterMatchValue Then doesMatch = True
                    End Select
                End If


        End Select

        Return doesMatch
    End Function

End Class
