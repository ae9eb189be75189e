Option Strict Off
Option Explicit On
Imports PostTrans200obj

Namespace Global
    ''' <summary>
    ''' The user definable values of a transaction header or of one band of lines: tags 11xxxxx to 14xxxxx
    ''' hold a Sage 200 field name (SQLName) and the value goes straight into that field when posting.
    ''' Keyed by the PostTrans tag name.
    ''' </summary>
    Public Class zUserDefinables

        Public Class userdefinedField
            Public PostransName As String = ""
            Public SQLName As String = ""
            Public fieldValue As Object
        End Class

        Public list As New Dictionary(Of String, userdefinedField)

        ''' <summary>
        ''' Stores (or replaces) the value of one user definable tag.
        ''' </summary>
        Public Sub AddValue(PostransName As String, SQLName As String, fieldValue As Object)
            Dim f As New userdefinedField
            f.PostransName = PostransName
            f.SQLName = SQLName
            f.fieldValue = fieldValue
            list(PostransName) = f
        End Sub

        ''' <summary>
        ''' Reads the header cells of the tags of a band (1 = 11xxxxx … 4 = 14xxxxx) that the sheet maps.
        ''' </summary>
        Public Sub scanForHeaderValues(band As Integer)
            list.Clear()
            Dim fromID As Long = 1000000 + band * 100000
            For Each sValue As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
                Dim tag As zTag = sValue.Value
                If tag.TagID >= fromID And tag.TagID <= fromID + 99900 Then
                    If transHeaderMappings.IsHeaderTagIDinHeader(tag.TagID) Then
                        AddValue(tag.PostransName, tag.SQLName, transHeaderMappings.readHeaderValue(tag.TagID))
                    End If
                End If
            Next
        End Sub

    End Class
End Namespace
