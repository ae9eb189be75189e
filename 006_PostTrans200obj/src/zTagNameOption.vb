' Parses marker characters in a template tag name into option fields on this instance and returns
' the name with the markers removed.
Option Explicit On
Public Class zTagNameOption
    Public EdDontExtractTo As Boolean = False
    Public InCellSearchingEnabled As Boolean = False
    Public headerCellDontClearEnabled As Boolean = False
    Public hasFormulaAtEnd As Boolean = False
    Public doNotTrim As Boolean = False

    Public sortByCol1 As Long = 0
    Public sortByCol2 As Long = 0
    Public sortByCol3 As Long = 0
    Public formulaAfterTag As String = ""

    ''' <summary>
    ''' # sets EdDontExtractTo, ^ enables in-cell search, ! stops the header cell being cleared, '
    ''' disables trimming, and ~1 to ~3 store ColumnNoForSort in the matching sort column.
    ''' EdDontExtractTo and the sort columns are not reset here, so they keep values from earlier
    ''' calls. Example: "Qty^~2" with column 5 sets InCellSearchingEnabled and sortByCol2 = 5 and
    ''' returns "Qty".
    ''' </summary>
    Public Function getTagName(tagName As String, Optional ColumnNoForSort As Long = 0) As String
        InCellSearchingEnabled = False

        headerCellDontClearEnabled = False
        hasFormulaAtEnd = False
        formulaAfterTag = ""
        doNotTrim = False

        If tagName.Contains("#") Then
            EdDontExtractTo = True
        End If
        If tagName.Contains("^") Then
            InCellSearchingEnabled = True
        End If
        If tagName.Contains("!") Then
            headerCellDontClearEnabled = True
        End If

        ' With =, formulaAfterTag keeps the whole original name, and the later checks run on the
        ' part that ExtractCode returns.
        If tagName.Contains("=") Then
            hasFormulaAtEnd = True
            formulaAfterTag = tagName
            tagName = Tools.Text.ExtractCode(formulaAfterTag, True, "=")

        End If

        If tagName.Contains("'") Then
            doNotTrim = True
        End If
        If tagName.Contains("~") Then
            If tagName.Contains("~1") Then
                sortByCol1 = ColumnNoForSort
            End If
            If tagName.Contains("~2") Then
                sortByCol2 = ColumnNoForSort
            End If
            If tagName.Contains("~3") Then
                sortByCol3 = ColumnNoForSort
            End If
        End If

        Dim plainTagName As String = tagName.Replace("^", "")
        plainTagName = plainTagName.Replace("!", "")
        plainTagName = plainTagName.Replace("'", "")
        plainTagName = plainTagName.Replace("~1", "")
        plainTagName = plainTagName.Replace("~2", "")
        plainTagName = plainTagName.Replace("~3", "")
        plainTagName = plainTagName.Replace("#", "")

        Return plainTagName
    End Function

End Class
