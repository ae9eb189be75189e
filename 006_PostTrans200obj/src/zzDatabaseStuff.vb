Imports System.Data.SqlClient

''' <summary>
''' Builds SQL statements as text and runs them on a fresh connection for each call. The provider is
''' chosen by Server_type: SQL Server through SqlClient, or anything else through OLE DB.
''' ConnectionString must be assigned before any execute or lookup method runs, because every call
''' opens its own connection from it and closes it before returning.
''' </summary>
Public Class zzDatabaseStuff
    ''' <summary>
    ''' Read on every execute and lookup call. The asynchronous SQL Server path appends
    ''' ";Asynchronous Processing=true" to it, so it must not already end with a stray separator
    ''' that would break that suffix.
    ''' </summary>
    Public ConnectionString As String
    ''' <summary>
    ''' Only the value MSSQL is tested. Every other value falls through to the OLE DB branches of
    ''' ExecuteSQL, LookupFieldValueBySQLdo and LookupFieldValueByID.
    ''' </summary>
    Public Server_type As zzzzServerType

    ''' <summary>
    ''' Leaves ConnectionString as Nothing, so the caller has to assign it before the first query.
    ''' </summary>
    Sub New(Optional ByVal _Server_type As zzzzServerType = zzzzServerType.MSSQL)
        Server_type = _Server_type
    End Sub
    Sub New(ByVal _ConnectionString As String, Optional ByVal _Server_type As zzzzServerType = zzzzServerType.MSSQL)
        Server_type = _Server_type
        ConnectionString = _ConnectionString
    End Sub
    ''' <summary>
    ''' Only MSSQL is compared against anywhere in the class, so OLEDB works as the "everything
    ''' else" case.
    ''' </summary>
    Public Enum zzzzServerType
        OLEDB = 0
        MSSQL = 1
    End Enum

#Region "SQL to manage Tables"

    ''' <summary>
    ''' Returns a parenthesised, single-quoted literal such as ('05 Mar 2024'): the day padded to
    ''' two digits, the abbreviated month name and the four-digit year. The month name comes from
    ''' Format "MMM", so it follows the current culture. DateControl must convert with CDate, or the
    ''' call throws.
    ''' </summary>
    Public Function QueryDate(ByVal DateControl As Object, Optional ByVal IncludeTime As Integer = 0) As String
        Dim Sql As String
        ' IncludeTime is an Integer used as a flag. Any non-zero value appends " HH:mm:ss" with
        ' zero-padded parts taken from Hour, Minute and Second, so the hour is on a 0-23 clock,
        ' e.g. "14:05:09".
        If IncludeTime Then
            Sql = "('" & Microsoft.VisualBasic.Format(Microsoft.VisualBasic.DateAndTime.Day(CDate(DateControl)), "00") & " " & Microsoft.VisualBasic.Format(DateControl, "MMM") & " " & Microsoft.VisualBasic.DateAndTime.Year(CDate(DateControl)) & " " & Microsoft.VisualBasic.Format(Microsoft.VisualBasic.DateAndTime.Hour(CDate(DateControl)), "00") & ":" & Format(Microsoft.VisualBasic.DateAndTime.Minute(CDate(DateControl)), "00") & ":" & Format(Microsoft.VisualBasic.DateAndTime.Second(CDate(DateControl)), "00") & "')"
        Else
            Sql = "('" & Microsoft.VisualBasic.Format(Microsoft.VisualBasic.DateAndTime.Day(CDate(DateControl)), "00") & " " & Microsoft.VisualBasic.Format(DateControl, "MMM") & " " & Microsoft.VisualBasic.DateAndTime.Year(CDate(DateControl)) & "')"
        End If
        Return Sql
    End Function
    ''' <summary>
    ''' Turns text into a SQL string literal, or into the bare keyword NULL when the text is empty.
    ''' VB's = "" comparison also treats Nothing as empty, so Nothing gives NULL too. Other text has
    ''' each single quote swapped for a backtick, is trimmed, is cut to Length characters and is
    ''' wrapped in quotes. For example, " it's " becomes 'it`s'.
    ''' </summary>
    Public Function CleanTextForSQL(ByVal TEXT As String, Optional ByVal Length As Integer = 999, Optional ByVal CleanWarningWords As Integer = 0) As String
        Dim CL As String = TEXT
        If CL = "" Then
            CL = "NULL"
        Else
            ' The quote swap runs before trimming and truncation, so no lone quote can survive to
            ' close the literal early.
            CL = TEXT.Replace("'", "`")
            If CleanWarningWords Then CL = " " & CL & " "
            CL = CL.Trim
            ' Length counts characters inside the quotes. Left returns the whole string when it is
            ' shorter than Length, so the default of 999 only cuts very long text.
            CL = "'" & Microsoft.VisualBasic.Left(CL, Length) & "'"
        End If

        Return CL
    End Function
    ''' <summary>
    ''' Produces one "name=value" item of a SET list, or an empty string when VF_Name is empty, so
    ''' unused slots vanish from the statement. Non-string values are pasted in unchanged. The
    ''' caller must therefore pass text that is already a valid SQL literal, e.g. "12.5" or "NULL".
    ''' </summary>
    Private Function buildUPDATEpart(ByVal VF_Name As String, ByVal VF As String, ByVal VF1_IsString As Boolean, ByVal prefix As String) As String
        Dim output As String = ""
        If VF_Name <> "" Then
            If VF1_IsString Then
                ' Empty string values become name=NULL through CleanTextForSQL, not name=''.
                output = prefix & VF_Name & "=" & CleanTextForSQL(VF) & ""
            Else
                output = prefix & VF_Name & "=" & VF
            End If
        End If
        Return output
    End Function
    ''' <summary>
    ''' Produces one ", value as exprN" item of the INSERT's SELECT list. It always starts with a
    ''' comma because the key columns come first. ParmCount is ByRef and goes up only when a field
    ''' is included. For example, starting at 3 with only VF1 and VF3 named gives expr3 and then
    ''' expr4, with no gap.
    ''' </summary>
    Private Function buildINSERTpart(ByVal VF_Name As String, ByVal VF As String, ByVal VF1_IsString As Boolean, ByRef ParmCount As Long) As String
        Dim output As String = ""
        If VF_Name <> "" Then
            If VF1_IsString Then
                output = output & ", " & CleanTextForSQL(VF) & " as expr" & ParmCount
            Else
                output = output & "," & VF & " as expr" & ParmCount
            End If
            ParmCount += 1

        End If
        Return output
    End Function

    ''' <summary>
    ''' Updates only, on a single key. It passes an empty second key name so no AND clause is built,
    ''' and False as the last argument so no INSERT follows. Returns the row count of the UPDATE,
    ''' which is 0 on error, with ErrorDesc set.
    ''' </summary>
    Public Function UpdateTable(ByVal TableName As String, ByRef ErrorDesc As String, _
                                ByVal ID As String, ByVal ID_Name As String, ByVal ID_IsString As Boolean, _
                                ByVal VF1 As String, ByVal VF1_Name As String, ByVal VF1_IsString As Boolean, _
   Optional ByVal VF2 As String = "", Optional ByVal VF2_Name As String = "", Optional ByVal VF2_IsString As Boolean = False, _
   Optional ByVal VF3 As String = "", Optional ByVal VF3_Name As String = "", Optional ByVal VF3_IsString As Boolean = False, _
   Optional ByVal VF4 As String = "", Optional ByVal VF4_Name As String = "", Optional ByVal VF4_IsString As Boolean = False, _
   Optional ByVal VF5 As String = "", Optional ByVal VF5_Name As String = "", Optional ByVal VF5_IsString As Boolean = False, _
   Optional ByVal VF6 As String = "", Optional ByVal VF6_Name As String = "", Optional ByVal VF6_IsString As Boolean = False, _
   Optional ByVal VF7 As String = "", Optional ByVal VF7_Name As String = "", Optional ByVal VF7_IsString As Boolean = False, _
   Optional ByVal VF8 As String = "", Optional ByVal VF8_Name As String = "", Optional ByVal VF8_IsString As Boolean = False, _
   Optional ByVal VF9 As String = "", Optional ByVal VF9_Name As String = "", Optional ByVal VF9_IsString As Boolean = False, _
   Optional ByVal VF10 As String = "", Optional ByVal VF10_Name As String = "", Optional ByVal VF10_IsString As Boolean = False) As Long
        Return AddOrUpdateTableWith2IDs(TableName, ErrorDesc, _
                                        ID, ID_Name, ID_IsString, _
                                        "", "", False, _
                                        VF1, VF1_Name, VF1_IsString, _
                                        VF2, VF2_Name, VF2_IsString, _
                                        VF3, VF3_Name, VF3_IsString, _
                                        VF4, VF4_Name, VF4_IsString, _
                                        VF5, VF5_Name, VF5_IsString, _
                                        VF6, VF6_Name, VF6_IsString, _
                                        VF7, VF7_Name, VF7_IsString, _
                                        VF8, VF8_Name, VF8_IsString, _
                                        VF9, VF9_Name, VF9_IsString, _
                                        VF10, VF10_Name, VF10_IsString, _
                                        False)
    End Function
    ''' <summary>
    ''' Update-only form of the two-key variant: the WHERE clause matches both keys.
    ''' </summary>
    Public Function UpdateTableWith2IDs(ByVal TableName As String, ByRef ErrorDesc As String, _
                                        ByVal ID As String, ByVal ID_Name As String, ByVal ID_IsString As Boolean, _
                                        ByVal ID2 As String, ByVal ID2_Name As String, ByVal ID2_IsString As Boolean, _
                                        ByVal VF1 As String, ByVal VF1_Name As String, ByVal VF1_IsString As Boolean, _
    Optional ByVal VF2 As String = "", Optional ByVal VF2_Name As String = "", Optional ByVal VF2_IsString As Boolean = False, _
    Optional ByVal VF3 As String = "", Optional ByVal VF3_Name As String = "", Optional ByVal VF3_IsString As Boolean = False, _
    Optional ByVal VF4 As String = "", Optional ByVal VF4_Name As String = "", Optional ByVal VF4_IsString As Boolean = False, _
    Optional ByVal VF5 As String = "", Optional ByVal VF5_Name As String = "", Optional ByVal VF5_IsString As Boolean = False, _
    Optional ByVal VF6 As String = "", Optional ByVal VF6_Name As String = "", Optional ByVal VF6_IsString As Boolean = False, _
    Optional ByVal VF7 As String = "", Optional ByVal VF7_Name As String = "", Optional ByVal VF7_IsString As Boolean = False, _
    Optional ByVal VF8 As String = "", Optional ByVal VF8_Name As String = "", Optional ByVal VF8_IsString As Boolean = False, _
    Optional ByVal VF9 As String = "", Optional ByVal VF9_Name As String = "", Optional ByVal VF9_IsString As Boolean = False, _
    Optional ByVal VF10 As String = "", Optional ByVal VF10_Name As String = "", Optional ByVal VF10_IsString As Boolean = False) As Long
        Return AddOrUpdateTableWith2IDs(TableName, ErrorDesc, _
                                        ID, ID_Name, ID_IsString, _
                                        ID2, ID2_Name, ID2_IsString, _
                                        VF1, VF1_Name, VF1_IsString, _
                                        VF2, VF2_Name, VF2_IsString, _
                                        VF3, VF3_Name, VF3_IsString, _
                                        VF4, VF4_Name, VF4_IsString, _
                                        VF5, VF5_Name, VF5_IsString, _
                                        VF6, VF6_Name, VF6_IsString, _
                                        VF7, VF7_Name, VF7_IsString, _
                                        VF8, VF8_Name, VF8_IsString, _
                                        VF9, VF9_Name, VF9_IsString, _
                                        VF10, VF10_Name, VF10_IsString, _
                                        False)
    End Function

    ''' <summary>
    ''' Single-key upsert. It passes True as the last argument, so a zero-row UPDATE is followed by
    ''' an INSERT.
    ''' </summary>
    Public Function AddOrUpdateTable(ByVal TableName As String, ByRef ErrorDesc As String, _
                                     ByVal ID As String, ByVal ID_Name As String, ByVal ID_IsString As Boolean, _
                                     ByVal VF1 As String, ByVal VF1_Name As String, ByVal VF1_IsString As Boolean, _
    Optional ByVal VF2 As String = "", Optional ByVal VF2_Name As String = "", Optional ByVal VF2_IsString As Boolean = False, _
    Optional ByVal VF3 As String = "", Optional ByVal VF3_Name As String = "", Optional ByVal VF3_IsString As Boolean = False, _
    Optional ByVal VF4 As String = "", Optional ByVal VF4_Name As String = "", Optional ByVal VF4_IsString As Boolean = False, _
    Optional ByVal VF5 As String = "", Optional ByVal VF5_Name As String = "", Optional ByVal VF5_IsString As Boolean = False, _
    Optional ByVal VF6 As String = "", Optional ByVal VF6_Name As String = "", Optional ByVal VF6_IsString As Boolean = False, _
    Optional ByVal VF7 As String = "", Optional ByVal VF7_Name As String = "", Optional ByVal VF7_IsString As Boolean = False, _
    Optional ByVal VF8 As String = "", Optional ByVal VF8_Name As String = "", Optional ByVal VF8_IsString As Boolean = False, _
    Optional ByVal VF9 As String = "", Optional ByVal VF9_Name As String = "", Optional ByVal VF9_IsString As Boolean = False, _
    Optional ByVal VF10 As String = "", Optional ByVal VF10_Name As String = "", Optional ByVal VF10_IsString As Boolean = False) As Long
        Return AddOrUpdateTableWith2IDs(TableName, ErrorDesc, _
                                        ID, ID_Name, ID_IsString, _
                                        "", "", False, _
                                        VF1, VF1_Name, VF1_IsString, _
                                        VF2, VF2_Name, VF2_IsString, _
                                        VF3, VF3_Name, VF3_IsString, _
                                        VF4, VF4_Name, VF4_IsString, _
                                        VF5, VF5_Name, VF5_IsString, _
                                        VF6, VF6_Name, VF6_IsString, _
                                        VF7, VF7_Name, VF7_IsString, _
                                        VF8, VF8_Name, VF8_IsString, _
                                        VF9, VF9_Name, VF9_IsString, _
                                        VF10, VF10_Name, VF10_IsString, _
                                        True)
    End Function
    ''' <summary>
    ''' Core of the four wrappers above. It first runs UPDATE ... SET on the named fields, keyed on
    ''' ID and optionally ID2. When that reports zero rows without an error and DoUpdateAsWell is
    ''' True, it runs INSERT ... SELECT with the key values and the same fields. Returns the row
    ''' count of the last statement run. Slots with an empty name are skipped in both statements.
    ''' </summary>
    Public Function AddOrUpdateTableWith2IDs(ByVal TableName As String, ByRef ErrorDesc As String, _
                                         ByVal ID As String, ByVal ID_Name As String, ByVal ID_IsString As Boolean, _
                                         ByVal ID2 As String, ByVal ID2_Name As String, ByVal ID2_IsString As Boolean, _
                                         ByVal VF1 As String, ByVal VF1_Name As String, ByVal VF1_IsString As Boolean, _
    Optional ByVal VF2 As String = "", Optional ByVal VF2_Name As String = "", Optional ByVal VF2_IsString As Boolean = False, _
    Optional ByVal VF3 As String = "", Optional ByVal VF3_Name As String = "", Optional ByVal VF3_IsString As Boolean = False, _
    Optional ByVal VF4 As String = "", Optional ByVal VF4_Name As String = "", Optional ByVal VF4_IsString As Boolean = False, _
    Optional ByVal VF5 As String = "", Optional ByVal VF5_Name As String = "", Optional ByVal VF5_IsString As Boolean = False, _
    Optional ByVal VF6 As String = "", Optional ByVal VF6_Name As String = "", Optional ByVal VF6_IsString As Boolean = False, _
    Optional ByVal VF7 As String = "", Optional ByVal VF7_Name As String = "", Optional ByVal VF7_IsString As Boolean = False, _
    Optional ByVal VF8 As String = "", Optional ByVal VF8_Name As String = "", Optional ByVal VF8_IsString As Boolean = False, _
    Optional ByVal VF9 As String = "", Optional ByVal VF9_Name As String = "", Optional ByVal VF9_IsString As Boolean = False, _
    Optional ByVal VF10 As String = "", Optional ByVal VF10_Name As String = "", Optional ByVal VF10_IsString As Boolean = False, _
    Optional ByVal DoUpdateAsWell As Boolean = True) As Long
        Dim result As Long = 0
        Dim Sql As String
        ' Only the table name is bracketed. Column names are used as given, so a column containing
        ' spaces must be passed already bracketed.
        Sql = "UPDATE [" & TableName & "] SET "

        Sql = Sql & buildUPDATEpart(VF1_Name, VF1, VF1_IsString, "")
        Sql = Sql & buildUPDATEpart(VF2_Name, VF2, VF2_IsString, ", ")
        Sql = Sql & buildUPDATEpart(VF3_Name, VF3, VF3_IsString, ", ")
        Sql = Sql & buildUPDATEpart(VF4_Name, VF4, VF4_IsString, ", ")
        Sql = Sql & buildUPDATEpart(VF5_Name, VF5, VF5_IsString, ", ")
        Sql = Sql & buildUPDATEpart(VF6_Name, VF6, VF6_IsString, ", ")
        Sql = Sql & buildUPDATEpart(VF7_Name, VF7, VF7_IsString, ", ")
        Sql = Sql & buildUPDATEpart(VF8_Name, VF8, VF8_IsString, ", ")
        Sql = Sql & buildUPDATEpart(VF9_Name, VF9, VF9_IsString, ", ")
        Sql = Sql & buildUPDATEpart(VF10_Name, VF10, VF10_IsString, ", ")

        ' The first key is always written, so ID_Name must not be empty even for a plain update.
        If ID_IsString Then
            Sql = Sql & " WHERE  " & ID_Name & " = " & CleanTextForSQL(ID)
        Else
            Sql = Sql & " WHERE  " & ID_Name & " = " & ID
        End If
        ' An empty ID2_Name is the signal for "single key". ID2 and ID2_IsString are then ignored
        ' in both statements.
        If ID2_Name <> "" Then
            If ID2_IsString Then 'part2
                Sql = Sql & " AND " & ID2_Name & " = " & CleanTextForSQL(ID2)
            Else
                Sql = Sql & " AND " & ID2_Name & " = " & ID2
            End If
        End If

        Sql = Sql & ";"
        ' A separate variable holds the UPDATE error so the insert decision tests only this
        ' statement. ErrorDesc is overwritten only when there is an error, so on success it keeps
        ' whatever the caller passed in.
        Dim UpdateErr As String = ""
        result = ExecuteSQL(Sql, UpdateErr)
        If UpdateErr <> "" Then ErrorDesc = UpdateErr
        ' Update-only callers stop here, so a missing row is reported as 0, not created.
        If Not DoUpdateAsWell Then Return result
        ' An UPDATE that failed also returns 0, and the error check keeps that case from falling
        ' through to an INSERT.
        If result = 0 AndAlso UpdateErr = "" Then
            ' Column order is ID, ID2, then the named fields in slot order. The SELECT list below
            ' is built in the same order, so the two lists line up position by position.
            Sql = "INSERT INTO [" & TableName & "] ( " & ID_Name
            If ID2_Name <> "" Then
                Sql = Sql & ", " & ID2_Name
            End If

            If VF1_Name <> "" Then Sql = Sql & "," & VF1_Name
            If VF2_Name <> "" Then Sql = Sql & "," & VF2_Name
            If VF3_Name <> "" Then Sql = Sql & "," & VF3_Name
            If VF4_Name <> "" Then Sql = Sql & "," & VF4_Name
            If VF5_Name <> "" Then Sql = Sql & "," & VF5_Name
            If VF6_Name <> "" Then Sql = Sql & "," & VF6_Name
            If VF7_Name <> "" Then Sql = Sql & "," & VF7_Name
            If VF8_Name <> "" Then Sql = Sql & "," & VF8_Name
            If VF9_Name <> "" Then Sql = Sql & "," & VF9_Name
            If VF10_Name <> "" Then Sql = Sql & "," & VF10_Name

            Sql = Sql & " )"

            ' Values are supplied as a SELECT of literals, not a VALUES clause. The aliases are
            ' only labels and do not need to match column names.
            If ID_IsString Then
                Sql = Sql & " SELECT " & CleanTextForSQL(ID) & " AS Expr1"
            Else
                Sql = Sql & " SELECT " & ID & " AS Expr1"
            End If
            If ID2_Name <> "" Then
                If ID2_IsString Then
                    Sql = Sql & ", " & CleanTextForSQL(ID2) & " AS Expr2"
                Else
                    Sql = Sql & ", " & ID2 & " AS Expr2"
                End If
            End If

            ' Numbering starts at 3 because Expr1 and Expr2 are taken by the keys. Without a
            ' second key, the aliases run Expr1, expr3 and so on, which is harmless since they
            ' only need to be distinct.
            Dim ParmCount As Long = 3
            Sql = Sql & buildINSERTpart(VF1_Name, VF1, VF1_IsString, ParmCount)
            Sql = Sql & buildINSERTpart(VF2_Name, VF2, VF2_IsString, ParmCount)
            Sql = Sql & buildINSERTpart(VF3_Name, VF3, VF3_IsString, ParmCount)
            Sql = Sql & buildINSERTpart(VF4_Name, VF4, VF4_IsString, ParmCount)
            Sql = Sql & buildINSERTpart(VF5_Name, VF5, VF5_IsString, ParmCount)
            Sql = Sql & buildINSERTpart(VF6_Name, VF6, VF6_IsString, ParmCount)
            Sql = Sql & buildINSERTpart(VF7_Name, VF7, VF7_IsString, ParmCount)
            Sql = Sql & buildINSERTpart(VF8_Name, VF8, VF8_IsString, ParmCount)
            Sql = Sql & buildINSERTpart(VF9_Name, VF9, VF9_IsString, ParmCount)
            Sql = Sql & buildINSERTpart(VF10_Name, VF10, VF10_IsString, ParmCount)

            Sql = Sql & ";"

            ' Here the INSERT error goes straight into ErrorDesc. On success the result is the
            ' INSERT's row count.
            result = ExecuteSQL(Sql, ErrorDesc)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Runs DELETE table FROM table, optionally adding the caller's raw WHERE text. Returns True
    ''' when ErrorDesc is empty afterwards. Because a successful execute leaves ErrorDesc untouched,
    ''' the caller must pass an empty string, or a clean delete still returns False. The table name
    ''' here is not bracketed.
    ''' </summary>
    Public Function DeleteAllFromTable(ByVal TableName As String, ByRef ErrorDesc As String, Optional ByVal Where As String = "") As Boolean
        Dim sql As String
        DeleteAllFromTable = False
        sql = "DELETE " & TableName & " FROM " & TableName
        If Where <> "" Then sql = sql & " WHERE " & Where
        sql = sql & " ;"
        ExecuteSQL(sql, ErrorDesc)
        If ErrorDesc = "" Then DeleteAllFromTable = True
    End Function
    ''' <summary>
    ''' Dispatches on Server_type and returns the rows affected reported by ExecuteNonQuery. On a
    ''' caught error it returns 0 and fills ErrorDesc. AsyncFlg only reaches the SQL Server path;
    ''' the OLE DB path ignores it.
    ''' </summary>
    Public Function ExecuteSQL(ByVal SQL As String, ByRef ErrorDesc As String, Optional ByVal AsyncFlg As Integer = 0) As Long
        If Server_type = zzzzServerType.MSSQL Then
            Return ExecuteSQL_ForMSSQL(SQL, ErrorDesc, AsyncFlg)
        Else
            Return ExecuteSQL_ForOLEDB(SQL, ErrorDesc)
        End If

    End Function
    ''' <summary>
    ''' Opens a new connection per call. Open sits outside the Try, so a connection failure reaches
    ''' the caller as an exception, not through ErrorDesc. When AsyncFlg is zero, the statement runs
    ''' inside a transaction that is committed at once. Otherwise it runs without a transaction
    ''' through the Begin/End asynchronous pair.
    ''' </summary>
    Private Function ExecuteSQL_ForMSSQL(ByVal SQL As String, ByRef ErrorDesc As String, ByVal AsyncFlg As Integer) As Long
        Dim Count As Long = 0
        Dim SqlConnection As SqlConnection
        If AsyncFlg Then
            SqlConnection = New SqlConnection(ConnectionString & ";Asynchronous Processing=true")
        Else
            SqlConnection = New SqlConnection(ConnectionString)
        End If
        SqlConnection.Open()
        Dim YourSQlCommand As SqlCommand = New SqlCommand(SQL, SqlConnection)
        ' No isolation level is given, as we dont want to lock AO part table and other tables when posting transactions

        Dim SqlTransaction As SqlTransaction = Nothing
        Dim YourNewSQlCommand As SqlCommand

        Try
            ' Default isolation level, with one statement per transaction. The commit happens only
            ' after ExecuteNonQuery returns, so a failing statement leaves nothing applied.
            If Not AsyncFlg Then
                SqlTransaction = SqlConnection.BeginTransaction
                YourNewSQlCommand = SqlConnection.CreateCommand()
                YourNewSQlCommand.CommandText = SQL
                YourNewSQlCommand.Transaction = SqlTransaction
                Count = YourNewSQlCommand.ExecuteNonQuery()
                SqlTransaction.Commit()
            Else
                ' EndExecuteNonQuery is called straight after BeginExecuteNonQuery and blocks
                ' until the statement completes. The caller still waits; only the transaction is
                ' left out.
                YourNewSQlCommand = SqlConnection.CreateCommand()
                YourNewSQlCommand.CommandText = SQL
                Count = YourNewSQlCommand.EndExecuteNonQuery(YourNewSQlCommand.BeginExecuteNonQuery())
            End If

        Catch ex As SqlException
            ' Collects the Message and Source of every error in the exception's collection, one
            ' after another, then appends " = " and the SQL text. The logged statement shows
            ' exactly what was sent.
            Dim x As Integer
            Dim sErr As String = ""
            For x = 0 To ex.Errors.Count - 1
                With ex.Errors(x)
                    sErr = sErr & "Message = " & .Message & vbNewLine
                    sErr = sErr & "Source = " & .Source & vbNewLine
                End With
            Next
            ErrorDesc = "Error SQL :" & sErr & " = " & SQL
            ' Only the synchronous path opened a transaction, so only that path rolls back.
            If Not AsyncFlg Then
                SqlTransaction.Rollback()
            End If
        Catch ex As Exception
            ' Errors that are not SqlException get just their message plus the SQL text.
            ErrorDesc = "Error SQL :" & ex.Message & " = " & SQL
            SqlTransaction.Rollback()
        Finally
            SqlConnection.Close()
        End Try
        SqlTransaction = Nothing
        YourNewSQlCommand = Nothing
        YourSQlCommand = Nothing
        SqlConnection.Close()
        ' Count keeps its initial 0 when execution failed before ExecuteNonQuery returned, which
        ' is the zero that AddOrUpdateTableWith2IDs and UpdateDailyTotals test.
        Return Count
    End Function
    ''' <summary>
    ''' OLE DB counterpart of ExecuteSQL_ForMSSQL, always inside a transaction that is committed
    ''' after the one statement. Open and BeginTransaction run before the Try, so failures there
    ''' surface as exceptions to the caller.
    ''' </summary>
    Private Function ExecuteSQL_ForOLEDB(ByVal SQL As String, ByRef ErrorDesc As String) As Long
        Dim Count As Long = 0
        Dim OleConnection As OleDb.OleDbConnection
        OleConnection = New OleDb.OleDbConnection(ConnectionString)
        OleConnection.Open()
        Dim YourSQlCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(SQL, OleConnection)

        Dim SqlTransaction As OleDb.OleDbTransaction = OleConnection.BeginTransaction()
        Dim YourNewSQlCommand As OleDb.OleDbCommand

        Try

            YourNewSQlCommand = OleConnection.CreateCommand()
            YourNewSQlCommand.CommandText = SQL
            YourNewSQlCommand.Transaction = SqlTransaction
            Count = YourNewSQlCommand.ExecuteNonQuery()
            SqlTransaction.Commit()
        Catch ex As SqlException
            Dim x As Integer
            Dim sErr As String = ""
            For x = 0 To ex.Errors.Count - 1
                With ex.Errors(x)
                    sErr = "Message = " & .Message & vbNewLine
                    sErr = sErr & "Source = " & .Source & vbNewLine
                End With
            Next
            SqlTransaction.Rollback()
        Catch ex As Exception
            ErrorDesc = "Error SQL :" & ex.Message & " = " & SQL
            SqlTransaction.Rollback()
        Finally
            OleConnection.Close()
        End Try
        SqlTransaction = Nothing
        YourNewSQlCommand = Nothing
        YourSQlCommand = Nothing
        OleConnection.Close()
        ' Returns the rows affected, or 0 when execution failed.
        ExecuteSQL_ForOLEDB = Count
    End Function
#End Region

#Region "Record all activity per day - Daily Totals table"

    'create the Daily Total for the day if it does not exists and add the Value to the correct Variable number specified in argument
    Private LastDateDailyTotalUpdated As String
    ''' <summary>
    ''' Comma-wrapped list of AdditionalID values already written under the current time stamp, e.g.
    ''' ",12,40,". It is cleared whenever LastDateDailyTotalUpdated changes.
    ''' </summary>
    Private DomainIDUpdated As String

    ''' <summary>
    ''' Adds Value to, or with a non-zero SetValueFlg sets, column DTNumberNN of the [Daily Totals]
    ''' row for today and AdditionalID. NN is VariableNumber padded to two digits, so 7 gives
    ''' DTNumber07. The first call for an AdditionalID under a time stamp may insert the row; later
    ''' calls only update. The function always returns True.
    ''' </summary>
    Public Function UpdateDailyTotals(ByVal Server As Object, ByVal AdditionalID As Long, ByVal VariableNumber As Long, Optional ByVal Value As Double = 1, Optional ByVal SetValueFlg As Integer = False)
        Dim SqlDailyTotal As String = ""
        Dim ErrDes As String = ""
        ' The value is written with a point as the decimal separator, whatever the machine's culture.
        Dim ValueText As String = Value.ToString(System.Globalization.CultureInfo.InvariantCulture)

        UpdateDailyTotals = True

        ' The stamp has one-second resolution. Calls in the same second share it; the first call
        ' in a new second resets the list, so every AdditionalID goes through the insert-capable
        ' branch again.
        If LastDateDailyTotalUpdated <> Microsoft.VisualBasic.Format(Now(), "yyyyMMddHHmmss") Then
            DomainIDUpdated = ","
            LastDateDailyTotalUpdated = Microsoft.VisualBasic.Format(Now(), "yyyyMMddHHmmss")
        End If

        ' Both commas are part of the search, so ID 1 is not found inside ",12,": InStr(",12,",
        ' ",1,") returns 0.
        If InStr(DomainIDUpdated, "," & AdditionalID & ",") = 0 Then
            If Not SetValueFlg Then
                ' Adding form, e.g. DTNumber07 = [DTNumber07]+2.5. ValueText is culture-invariant,
                ' so the SQL never contains a comma decimal.
                SqlDailyTotal = "UPDATE [Daily Totals] SET [Daily Totals].DTNumber" & Format(VariableNumber, "00") & " = [DTNumber" & Format(VariableNumber, "00") & "]+" & ValueText
                ' QueryDate is called without time, so the WHERE clause compares DTDate to a
                ' date-only literal for today.
                SqlDailyTotal = SqlDailyTotal & " WHERE ((([Daily Totals].DTDate)=" & QueryDate(Now()) & ") and (([Daily Totals].DTDomainID)=" & AdditionalID & "));"

                ' A zero row count, whether from no matching row or from a failed UPDATE, leads to
                ' an INSERT that sets only DTDate, this one counter column and DTDomainID.
                If ExecuteSQL(SqlDailyTotal, ErrDes) = 0 Then
                    SqlDailyTotal = "INSERT INTO [Daily Totals] ( DTDate, DTNumber" & Format(VariableNumber, "00") & ",DTDomainID )"
                    ' A new row starts at Value itself, which is the correct result for both
                    ' adding and setting.
                    SqlDailyTotal = SqlDailyTotal & " SELECT " & QueryDate(Now()) & " AS Expr1, " & ValueText & " AS Expr2, " & AdditionalID & " as expr3;"
                    ExecuteSQL(SqlDailyTotal, ErrDes)
                End If
            Else
                SqlDailyTotal = "UPDATE [Daily Totals] SET [Daily Totals].DTNumber" & Format(VariableNumber, "00") & " = " & ValueText
                SqlDailyTotal = SqlDailyTotal & " WHERE ((([Daily Totals].DTDate)=" & QueryDate(Now()) & ") and (([Daily Totals].DTDomainID)=" & AdditionalID & "));"

                If ExecuteSQL(SqlDailyTotal, ErrDes) = 0 Then
                    SqlDailyTotal = "INSERT INTO [Daily Totals] ( DTDate, DTNumber" & Format(VariableNumber, "00") & ",DTDomainID )"
                    SqlDailyTotal = SqlDailyTotal & " SELECT " & QueryDate(Now()) & " AS Expr1, " & ValueText & " AS Expr2, " & AdditionalID & " as expr3;"
                    ExecuteSQL(SqlDailyTotal, ErrDes)
                End If
            End If


            ' Recorded after the statements run, so later calls in the same second skip the insert
            ' path for this ID.
            DomainIDUpdated = DomainIDUpdated & AdditionalID & ","
        Else
            ' Within the same second the row is taken to exist, so only an UPDATE runs. True
            ' passed as AsyncFlg converts to a non-zero Integer, so these go through the
            ' untransacted asynchronous path.
            If Not SetValueFlg Then
                SqlDailyTotal = "UPDATE [Daily Totals] SET [Daily Totals].DTNumber" & Format(VariableNumber, "00") & " = [DTNumber" & Format(VariableNumber, "00") & "]+" & ValueText
                SqlDailyTotal = SqlDailyTotal & " WHERE ((([Daily Totals].DTDate)=" & QueryDate(Now()) & ") and (([Daily Totals].DTDomainID)=" & AdditionalID & "));"

                ExecuteSQL(SqlDailyTotal, ErrDes, True)
            Else
                SqlDailyTotal = "UPDATE [Daily Totals] SET [Daily Totals].DTNumber" & Format(VariableNumber, "00") & " = " & ValueText
                SqlDailyTotal = SqlDailyTotal & " WHERE ((([Daily Totals].DTDate)=" & QueryDate(Now()) & ") and (([Daily Totals].DTDomainID)=" & AdditionalID & "));"

                ExecuteSQL(SqlDailyTotal, ErrDes, True)
            End If

        End If

    End Function

#End Region

#Region "Look-Up Values from SQL"
    ''' <summary>
    ''' Each overload lets the caller receive 1 to 8 columns from the first row of a query. Unwanted
    ''' slots are filled with throwaway locals. The SQL must alias its columns VALUE1, VALUE2 and so
    ''' on.
    ''' </summary>
    Public Function LookupFieldValueBySQL(ByVal SQL As String, ByRef VALUE1 As String) As Boolean
        Dim VALUE2 As String = "", VALUE3 As String = ""
        Dim VALUE4 As String = "", VALUE5 As String = ""
        Dim VALUE6 As String = "", VALUE7 As String = ""
        Dim VALUE8 As String = ""
        Return LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, _
                                       VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    Public Function LookupFieldValueBySQL(ByVal SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String) As Boolean
        Dim VALUE3 As String = ""
        Dim VALUE4 As String = "", VALUE5 As String = ""
        Dim VALUE6 As String = "", VALUE7 As String = ""
        Dim VALUE8 As String = ""
        Return LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, _
                                       VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    Public Function LookupFieldValueBySQL(ByVal SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String) As Boolean
        Dim VALUE4 As String = "", VALUE5 As String = ""
        Dim VALUE6 As String = "", VALUE7 As String = ""
        Dim VALUE8 As String = ""
        Return LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, _
                                       VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    Public Function LookupFieldValueBySQL(ByVal SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String) As Boolean
        Dim VALUE5 As String = ""
        Dim VALUE6 As String = "", VALUE7 As String = ""
        Dim VALUE8 As String = ""
        Return LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, _
                                       VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    Public Function LookupFieldValueBySQL(ByVal SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String) As Boolean
        Dim VALUE6 As String = "", VALUE7 As String = ""
        Dim VALUE8 As String = ""
        Return LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, _
                                       VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    Public Function LookupFieldValueBySQL(ByVal SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String, ByRef VALUE6 As String) As Boolean
        Dim VALUE7 As String = ""
        Dim VALUE8 As String = ""
        Return LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, _
                                       VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    Public Function LookupFieldValueBySQL(ByVal SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String, ByRef VALUE6 As String, ByRef VALUE7 As String) As Boolean
        Dim VALUE8 As String = ""
        Return LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, _
                                       VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    Public Function LookupFieldValueBySQL(ByVal SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String, ByRef VALUE6 As String, ByRef VALUE7 As String, ByRef VALUE8 As String) As Boolean
        Return LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    ''' <summary>
    ''' Reads only the first row. VALUE1 is always read, so the result must contain a column named
    ''' VALUE1, or the reader indexer throws. VALUE2 to VALUE8 are read only when that text appears
    ''' somewhere in the SQL. A NULL column leaves the caller's variable unchanged, so callers
    ''' should preset defaults. Returns True when a row was read.
    ''' </summary>
    Private Function LookupFieldValueBySQLdo(ByVal SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String, ByRef VALUE6 As String, ByRef VALUE7 As String, ByRef VALUE8 As String) As Boolean
        Dim FoundRecord As Boolean = False
        If Server_type = zzzzServerType.MSSQL Then
            Dim SqlConnection As SqlConnection
            SqlConnection = New SqlConnection(ConnectionString)
            ' The connection is opened before the Try. The Finally then closes it whether reading
            ' succeeds or throws.
            SqlConnection.Open()
            Try
            Dim YourSqlCommand As SqlCommand
            YourSqlCommand = New SqlCommand(SQL, SqlConnection)
            Dim CashReader As SqlDataReader = YourSqlCommand.ExecuteReader()
            If CashReader.Read Then
                If Not IsDBNull(CashReader("VALUE1")) Then VALUE1 = CashReader("VALUE1")
                ' Each value is converted implicitly to String on assignment. For example, SELECT
                ' Qty AS VALUE2 with Qty 5 yields "5".
                If InStr(SQL, "VALUE2") > 0 Then If Not IsDBNull(CashReader("VALUE2")) Then VALUE2 = CashReader("VALUE2")
                If InStr(SQL, "VALUE3") > 0 Then If Not IsDBNull(CashReader("VALUE3")) Then VALUE3 = CashReader("VALUE3")
                If InStr(SQL, "VALUE4") > 0 Then If Not IsDBNull(CashReader("VALUE4")) Then VALUE4 = CashReader("VALUE4")
                If InStr(SQL, "VALUE5") > 0 Then If Not IsDBNull(CashReader("VALUE5")) Then VALUE5 = CashReader("VALUE5")
                If InStr(SQL, "VALUE6") > 0 Then If Not IsDBNull(CashReader("VALUE6")) Then VALUE6 = CashReader("VALUE6")
                If InStr(SQL, "VALUE7") > 0 Then If Not IsDBNull(CashReader("VALUE7")) Then VALUE7 = CashReader("VALUE7")
                If InStr(SQL, "VALUE8") > 0 Then If Not IsDBNull(CashReader("VALUE8")) Then VALUE8 = CashReader("VALUE8")
                FoundRecord = True
            End If
            CashReader.Close()
            Finally
            SqlConnection.Close()
            End Try
        Else
            ' OLE DB branch, identical in behaviour to the SQL Server one above.
            Dim SqlConnection As OleDb.OleDbConnection
            SqlConnection = New OleDb.OleDbConnection(ConnectionString)
            SqlConnection.Open()
            Try
            Dim YourSqlCommand As OleDb.OleDbCommand
            YourSqlCommand = New OleDb.OleDbCommand(SQL, SqlConnection)
            Dim CashReader As OleDb.OleDbDataReader = YourSqlCommand.ExecuteReader()
            If CashReader.Read Then
                If Not IsDBNull(CashReader("VALUE1")) Then VALUE1 = CashReader("VALUE1")
                If InStr(SQL, "VALUE2") > 0 Then If Not IsDBNull(CashReader("VALUE2")) Then VALUE2 = CashReader("VALUE2")
                If InStr(SQL, "VALUE3") > 0 Then If Not IsDBNull(CashReader("VALUE3")) Then VALUE3 = CashReader("VALUE3")
                If InStr(SQL, "VALUE4") > 0 Then If Not IsDBNull(CashReader("VALUE4")) Then VALUE4 = CashReader("VALUE4")
                If InStr(SQL, "VALUE5") > 0 Then If Not IsDBNull(CashReader("VALUE5")) Then VALUE5 = CashReader("VALUE5")
                If InStr(SQL, "VALUE6") > 0 Then If Not IsDBNull(CashReader("VALUE6")) Then VALUE6 = CashReader("VALUE6")
                If InStr(SQL, "VALUE7") > 0 Then If Not IsDBNull(CashReader("VALUE7")) Then VALUE7 = CashReader("VALUE7")
                If InStr(SQL, "VALUE8") > 0 Then If Not IsDBNull(CashReader("VALUE8")) Then VALUE8 = CashReader("VALUE8")
                FoundRecord = True
            End If
            CashReader.Close()
            Finally
            SqlConnection.Close()
            End Try
        End If
        Return FoundRecord
    End Function
    ''' <summary>
    ''' Selects every column of Table where IDFieldName matches, then returns
    ''' FieldNameToGetValueFrom from the first row as an Object. A non-empty IDString switches to a
    ''' quoted comparison, with single quotes doubled, e.g. a'b becomes 'a''b'. Otherwise the
    ''' numeric ID is used and IDString is ignored.
    ''' </summary>
    Public Function LookupFieldValueByID(ByVal Table As String, ByVal FieldNameToGetValueFrom As String, ByVal IDFieldName As String, ByVal ID As Long, Optional ByVal IDString As String = "")
        Dim SQL As String
        If IDString = "" Then
            SQL = "SELECT [" & Table & "].* FROM [" & Table & "] " & " WHERE ([" & Table & "]." & IDFieldName & "=" & ID & ");"
        Else
            SQL = "SELECT [" & Table & "].* FROM [" & Table & "] " & " WHERE ([" & Table & "]." & IDFieldName & "='" & IDString.Replace("'", "''") & "');"
        End If
        If Server_type = zzzzServerType.MSSQL Then
            Dim SqlConnection As SqlConnection
            SqlConnection = New SqlConnection(ConnectionString)
            SqlConnection.Open()
            Try
            Dim YourSqlCommand As SqlCommand
            YourSqlCommand = New SqlCommand(SQL, SqlConnection)
            Dim CashReader As SqlDataReader = YourSqlCommand.ExecuteReader()
            ' Set to Nothing before reading, so both "no row found" and a DBNull field give
            ' Nothing to the caller.
            LookupFieldValueByID = Nothing
            If CashReader.Read Then
                If Not IsDBNull(CashReader(FieldNameToGetValueFrom)) Then LookupFieldValueByID = CashReader(FieldNameToGetValueFrom)
            End If
            CashReader.Close()
            Finally
            SqlConnection.Close()
            End Try
        Else
            Dim SqlConnection As OleDb.OleDbConnection
            SqlConnection = New OleDb.OleDbConnection(ConnectionString)
            SqlConnection.Open()
            Try
            Dim YourSqlCommand As OleDb.OleDbCommand
            YourSqlCommand = New OleDb.OleDbCommand(SQL, SqlConnection)
            Dim CashReader As OleDb.OleDbDataReader = YourSqlCommand.ExecuteReader()
            ' Same rule for the OLE DB branch: no row or DBNull returns Nothing.
            LookupFieldValueByID = Nothing
            If CashReader.Read Then
                If Not IsDBNull(CashReader(FieldNameToGetValueFrom)) Then LookupFieldValueByID = CashReader(FieldNameToGetValueFrom)
            End If
            CashReader.Close()
            Finally
            SqlConnection.Close()
            End Try
        End If
    End Function
#End Region


End Class
