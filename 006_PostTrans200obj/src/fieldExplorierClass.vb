' Builds a tab-separated text dump of an object by reflection and from its Sage ObjectStore field
' metadata. GetDetails clears the shared recList, fills it from the object's readable-and-writable
' properties, merges in the Fields metadata under the same names, prints the table, then appends
' the raw public field values. recList is a SortedList keyed by name, so each name appears once
' and rows come out in name order. Because recList is instance state that GetDetails resets, calls
' on one instance should not overlap.
Imports Sage.ObjectStore
Imports System.Reflection

Public Class fieldExplorierClass

    ''' <summary>
    ''' One output row. Columns never set keep their empty-string or zero defaults, so a property
    ''' with no matching ObjectStore field prints blank type and size columns.
    ''' </summary>
    Public Class RecordContents
        Public Code As String = ""
        Public filedValue As String = ""
        Public FriendlyName As String = ""
        Public dataType As String = ""
        Public size As Long = 0
        Public relatedObj As String = ""
        Public ActualColumnName As String = ""
        ''' <summary>
        ''' The columns come out in the same order as RecordToTextGetHeader, so the two must change
        ''' together.
        ''' </summary>
        Public Function RecordToText() As String
            Dim s As String = ""
            s = Code & vbTab &
                filedValue & vbTab &
                dataType & vbTab &
                size & vbTab &
                FriendlyName & vbTab &
                relatedObj & vbTab &
                ActualColumnName & vbNewLine
            Return s
        End Function
        Public Function RecordToTextGetHeader() As String
            Dim s As String = ""
            s = "Property Name" & vbTab &
                "Value" & vbTab &
                "Data Type" & vbTab &
                "Size" & vbTab &
                "Friendly Name" & vbTab &
                "related Obj" & vbTab &
                "ActualColumnName" & vbNewLine
            Return s
        End Function
    End Class
    Public recList As New SortedList(Of String, RecordContents)
    Public Function GetDetails(name As String, rec As Object) As String
        Dim res As String = vbNewLine & vbNewLine &
                            "========================================= " & name & " =======================================" &
                            "======" & vbNewLine
        ' When rec is Nothing, only the banner is returned.
        If IsNothing(rec) Then


        Else
            recList.Clear()
            ' Properties are added first so that the Fields pass enriches those rows rather than
            ' adding second rows with the same name.
            Me.getObjectRelatedProperties(rec)
            Me.getObjectFields(rec)
            res = res & GetRecordsToText()
            res = res & "====================== Fields values ========================="
            res = res & Me.getObjectValues(rec)
        End If


        Return res
    End Function

    Public Function GetRecordsToText() As String
        GetRecordsToText = ""
        Dim rc As KeyValuePair(Of String, RecordContents)
        Dim i As Long = 0

        For Each rc In recList
            ' The header is written only before the first row, so an empty recList gives an empty
            ' string with no header.
            If i = 0 Then
                GetRecordsToText = GetRecordsToText & rc.Value.RecordToTextGetHeader
            End If
            GetRecordsToText = GetRecordsToText & rc.Value.RecordToText
            i = i + 1
        Next

    End Function
    Public Function getObjectRelatedProperties(rec As Object) As String
        getObjectRelatedProperties = ""

        ' A property whose getter throws is skipped silently. po is reset beforehand, so a failed
        ' GetValue leaves an empty value instead of the previous property's value.
        On Error Resume Next
        Dim po As Object
        Dim t As Type = rec.GetType()

        Dim props As PropertyInfo() = t.GetProperties
        For Each prop As PropertyInfo In props
            Dim fieldName As String = ""
            Dim fieldValue As String = ""
            Dim metaData As String = ""
            Dim relatedObj As String = ""
            Dim state As String = ""
            Dim size As Long = 0
            Dim FriendlyName As String = ""
            fieldName = prop.Name
            FriendlyName = prop.PropertyType.FullName
            ' Read-only properties still get a row, but their value is left empty.
            If prop.CanRead AndAlso prop.CanWrite Then
                po = Nothing
                po = prop.GetValue(rec, Nothing)
                If IsNothing(po) Then
                Else
                    fieldValue = po.ToString
                    'either specify actual record or skip it. 
                    'Easiest to have same pattern as existing records unless user configure the search by DBkey by selecting particular ID 
                End If
            End If
            ' relatedObj receives the property's type full name, not a value.
            Dim recList1 As New RecordContents
            With recList1
                .Code = fieldName
                .filedValue = fieldValue
                .relatedObj = FriendlyName
            End With
            ' If a name repeats, the first row added is kept.
            If Not recList.ContainsKey(fieldName) Then
                recList.Add(fieldName, recList1)
            Else

            End If

        Next
        Return getObjectRelatedProperties
    End Function

    Public Function getObjectValues(rec As Object) As String
        getObjectValues = ""

        Dim oValue As Object
        Dim t As Type = rec.GetType()
        Dim fields As FieldInfo() = t.GetFields()


        For Each field As FieldInfo In fields
            oValue = field.GetValue(rec)
            Dim oValue1 As String = ""
            If Not IsNothing(oValue) Then
                oValue1 = oValue.ToString
            End If
            getObjectValues = getObjectValues & field.Name & vbTab & oValue1 & vbNewLine

        Next


    End Function

    Public Function getObjectFields(rec As Object) As String
        getObjectFields = ""

        ' rec is late-bound here and must expose a Fields collection with Count and an indexer.
        ' There is no error trap, so anything else throws to the caller.
        For x As Integer = 0 To rec.Fields.Count - 1
            Dim fieldName As String = ""
            Dim FriendlyName As String = ""
            Dim ActualColumnName As String = ""
            Dim fieldValue As String = ""
            Dim metaData As String = ""
            Dim relatedObj As String = ""
            Dim size As Long = 0
            Dim type As String

            Dim ff As Sage.ObjectStore.Field = rec.Fields(x)
            Dim mbfield As String = ""
            type = ff.Type.FullName
            If ff.Type.FullName = "System.Object" Then
                If Not IsNothing(ff.FieldMemberInfo) Then
                    mbfield = ff.FieldMemberInfo.Name
                End If
            End If
            fieldName = ff.Name
            FriendlyName = ff.FriendlyName
            ActualColumnName = ff.ActualColumnName
            fieldValue = type
            ' Size comes from Precision only for string fields; every other type reports 0.
            If type = "System.String" Then
                size = ff.Precision
            Else

            End If

            ' A row created from a property keeps its Code, value and relatedObj and only gains
            ' metadata. A field with no matching property gets a new row with an empty value.
            If recList.ContainsKey(fieldName) Then
                Dim rec1 As fieldExplorierClass.RecordContents = recList.Item(fieldName)
                With rec1

                    .FriendlyName = FriendlyName
                    .ActualColumnName = ActualColumnName

                    .dataType = type
                    .size = size
                End With
            Else


                Dim rec1 As New RecordContents
                With rec1
                    .Code = fieldName
                    .FriendlyName = FriendlyName
                    .ActualColumnName = ActualColumnName
                    .dataType = type
                    .size = size
                End With
                recList.Add(fieldName, rec1)

            End If
        Next
    End Function

End Class
