''' <summary>
''' Builds and runs SQL text against SQL Server through SqlClient or against OLE DB, picking the
''' provider in the constructor from the connection string and branching on it in each query. The
''' flat helpers turn up to twenty name, value and type slots into one INSERT or UPDATE and pass it
''' to ExecuteSQL. ExecuteSQL returns the affected row count and reports failures through ByRef
''' ErrorDesc, the log and, unless silenced, a message box. The lookup helpers read columns aliased
''' VALUE1, VALUE2 and so on. The nested zTableDef holds one record as typed fields, loads it by key
''' or filter, and saves only the fields marked through valueSet.
''' </summary>
Public Class zDbStuff
    ''' <summary>
    ''' Each query method opens a fresh connection from this string per call and closes it before
    ''' returning. The MSSQL execute path appends an asynchronous setting to it when asked, but it
    ''' never changes the stored value.
    ''' </summary>
    Private ConnectionString As String
    ''' <summary>
    ''' Decides how a value is written as SQL text. ctString passes through the text cleaner with
    ''' cleaning on and ctStringNoClean with it off. The ...Null date kinds are handled only inside
    ''' zTableDef, where dates before 1900-01-01 become null. none is the default for unused slots
    ''' in the flat helpers.
    ''' </summary>
    Public Enum zColumnType
        none
        ctInteger
        ctString
        ctStringNoClean
        ctDate
        ctDateAndTime
        ctDateNull
        ctDateAndTimeNull
        ctMemo
        ctDouble
        ctBoolean
    End Enum
    ''' <summary>
    ''' Decides whether zTableDef writes the key in its WHERE clause as a number (keyInteger) or as
    ''' quoted text (keyString). It also decides which column kind tableDefine gives the key field.
    ''' </summary>
    Public Enum zKeyType
        keyInteger
        keyString
    End Enum
    Public Enum zServerType
        OLEDB
        MSSQL
    End Enum
    ''' <summary>
    ''' Public, so it can be changed after construction. Every method reads it at call time to
    ''' choose SqlClient or OleDb classes, so it has to agree with ConnectionString or the wrong
    ''' provider will try to open the connection.
    ''' </summary>
    Public Server_type As zServerType
    ''' <summary>
    ''' When True, failures are still logged and still returned in ErrorDesc; only the message box
    ''' is suppressed.
    ''' </summary>
    Private silentErrors As Boolean
    ''' <summary>
    ''' Contains is case-sensitive: only the upper-case text OLEDB somewhere in the string selects
    ''' OLE DB, and anything else, including lower-case oledb, selects MSSQL. _silentErrors defaults
    ''' to True, so callers that omit it get silent errors, unless runningOnDevMachine is True,
    ''' which turns message boxes back on.
    ''' </summary>
    Public Sub New(_ConnectionString As String, Optional _silentErrors As Boolean = True)
        silentErrors = False ' reset silent errors to default to show stuff
        If _ConnectionString.Contains("OLEDB") Then
            Server_type = zServerType.OLEDB
        Else
            Server_type = zServerType.MSSQL
        End If
        ConnectionString = _ConnectionString
        silentErrors = _silentErrors
        If runningOnDevMachine Then silentErrors = False ' always show errors if dev machine
    End Sub

    ''' <summary>
    ''' Writes a number as SQL literal text regardless of the machine's culture. Nothing or DBNull
    ''' gives the keyword Null, 3.5 gives "3.5" even where the decimal separator is a comma, 1234567
    ''' gives "1234567" with no grouping, and True converts to "1". Going through Decimal keeps
    ''' large doubles in plain digits instead of exponent form. A value outside the Decimal range,
    ''' or a non-numeric string, throws from Convert.ToDecimal.
    ''' </summary>
    Private Shared Function SqlNumber(value As Object) As String
        If IsNothing(value) OrElse IsDBNull(value) Then Return "Null"
        Return Convert.ToDecimal(value, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The query must alias its columns VALUE1 through VALUEn. With NoColumns = 3, each row becomes
    ''' a three-item list read from VALUE1, VALUE2 and VALUE3 and is appended to multiList, and the
    ''' return value is the number of rows read. Values are written through index RecCount, so
    ''' multiList should be empty on entry: with two entries already present, the first row's values
    ''' would land in the list at index 0.
    ''' </summary>
    Public Function LookupRecordsBySQL(SQL As String, NoColumns As Long, multiList As List(Of List(Of Object))) As Long
        ' Any failing statement is skipped and execution carries on, so a bad connection string, a
        ' failed query or a missing VALUEn column never raises here. The method returns however
        ' many rows were counted, which is 0 when the reader never opened. A missing column skips
        ' only that one Add, leaving that row's list shorter than NoColumns.
        On Error Resume Next

        Dim i As Long = 0
        Dim il As Integer = 0
        Dim RecCount As Long = 0
        LookupRecordsBySQL = 0

        ' The two branches differ only in their provider classes, so a change to the row loop has
        ' to be made in both.
        If (Server_type = zServerType.MSSQL) Then
            Dim objConnection As New Data.SqlClient.SqlConnection(ConnectionString)
            objConnection.Open()
            Dim SqlCommand As New Data.SqlClient.SqlCommand(SQL, objConnection)
            Dim dr As Data.SqlClient.SqlDataReader = SqlCommand.ExecuteReader
            If IsNothing(dr) = False Then   'dr will = nothing when the query fails, if it fails...
                While dr.Read
                    multiList.Add(New List(Of Object))
                    ' il runs from 1 to NoColumns inclusive to match the 1-based VALUE aliases.
                    ' NoColumns = 0 still adds one empty list per row, and the row is still
                    ' counted.
                    For il = 1 To NoColumns
                        multiList(RecCount).Add(dr("VALUE" + CStr(il)))
                    Next il
                    RecCount = RecCount + 1
                End While
                dr.Close()
            End If
            objConnection.Close()
        Else
            Dim objConnection As New Data.OleDb.OleDbConnection(ConnectionString)
            objConnection.Open()
            Dim SqlCommand As New Data.OleDb.OleDbCommand(SQL, objConnection)
            Dim dr As Data.OleDb.OleDbDataReader = SqlCommand.ExecuteReader
            If IsNothing(dr) = False Then   'dr will = nothing when the query fails, if it fails...
                While dr.Read
                    multiList.Add(New List(Of Object))
                    For il = 1 To NoColumns
                        multiList(RecCount).Add(dr("VALUE" + CStr(il)))
                    Next il
                    RecCount = RecCount + 1
                End While
                dr.Close()
            End If
            objConnection.Close()
        End If
        LookupRecordsBySQL = RecCount
    End Function

    ''' <summary>
    ''' Produces one "name = value" assignment for the SET list, or an empty string when the slot
    ''' has no name, so unused slots vanish from the statement. prefix is "" for the first slot and
    ''' ", " for the others, which is why slot 1 must be named or the SET list would start with a
    ''' comma. Only the kinds in the Select produce text; ctDateNull, ctDateAndTimeNull and none
    ''' fall through and also return "".
    ''' </summary>
    Private Function buildUPDATEpart(VF_Name As String, VF As Object, fieldType As zColumnType, prefix As String, StrSize As Long) As String
        buildUPDATEpart = ""
        If VF_Name <> "" Then
            Select Case fieldType
                ' A missing date (Nothing) is written as 1900-01-01 rather than SQL null. The
                ' second argument to QueryDate is True only for ctDateAndTime. DBNull is not
                ' Nothing, so it is handed to QueryDate unchanged.
                Case zColumnType.ctDate, zColumnType.ctDateAndTime
                    If IsNothing(VF) = False Then
                        buildUPDATEpart = prefix + VF_Name & " = " & Tools.SQL.QueryDate(VF, fieldType = zColumnType.ctDateAndTime)
                    Else
                        buildUPDATEpart = prefix + VF_Name & " = " & Tools.SQL.QueryDate(DateSerial(1900, 1, 1))
                    End If
                ' Numbers go through SqlNumber: slot (Qty, 2.75) gives "Qty = 2.75", and (Qty,
                ' Nothing) gives "Qty = Null".
                Case zColumnType.ctInteger, zColumnType.ctDouble
                    buildUPDATEpart = prefix + VF_Name & " = " & SqlNumber(VF)
                ' The cleaning flag is True for ctString and ctMemo and False only for
                ' ctStringNoClean. StrSize is passed along as given, and a missing value becomes
                ' Null.
                Case zColumnType.ctString, zColumnType.ctStringNoClean, zColumnType.ctMemo
                    If IsNothing(VF) = False Then
                        buildUPDATEpart = prefix + VF_Name & " = " & Tools.SQL.CleanTextForSQL(VF, StrSize, fieldType <> zColumnType.ctStringNoClean)
                    Else
                        buildUPDATEpart = prefix + VF_Name & " = Null"
                    End If
                ' MSSQL gets the bit literals 1 and 0, OLE DB gets the keywords True and False,
                ' and a missing value counts as false. VF is converted to Boolean late-bound, so
                ' the string "False" or the number 0 are false, while a string such as "abc"
                ' throws.
                Case zColumnType.ctBoolean
                    If Server_type = zServerType.MSSQL Then
                        If IsNothing(VF) = False Then
                            If VF Then
                                buildUPDATEpart = prefix + VF_Name & " = 1"
                            Else
                                buildUPDATEpart = prefix + VF_Name & " = 0"
                            End If
                        Else
                            buildUPDATEpart = prefix + VF_Name & " = 0"
                        End If
                    Else
                        If IsNothing(VF) = False Then
                            If VF Then
                                buildUPDATEpart = prefix + VF_Name & " = True"
                            Else
                                buildUPDATEpart = prefix + VF_Name & " = False"
                            End If
                        Else
                            buildUPDATEpart = prefix + VF_Name & " = False"
                        End If
                    End If
            End Select
        End If
    End Function
    ''' <summary>
    ''' Value-only counterpart for the SELECT list of the flat INSERT. Each named slot must yield
    ''' exactly one value to match its entry in the column list, which holds for the kinds handled
    ''' here. With ctDateNull, ctDateAndTimeNull or none, the name is listed but no value is
    ''' produced, so those kinds cannot be used in a flat INSERT. ParmCount is ByRef so its count
    ''' carries across the twenty calls.
    ''' </summary>
    Private Function buildINSERTpart(VF_Name As String, VF As Object, fieldType As zColumnType, ByRef ParmCount As Long, prefix As String, StrSize As Long) As String
        buildINSERTpart = ""
        If VF_Name <> "" Then
            Select Case fieldType
                Case zColumnType.ctDate, zColumnType.ctDateAndTime
                    If IsNothing(VF) = False Then
                        buildINSERTpart += prefix + Tools.SQL.QueryDate(VF, fieldType = zColumnType.ctDateAndTime)
                    Else
                        buildINSERTpart += prefix + Tools.SQL.QueryDate(DateSerial(1900, 1, 1))
                    End If
                ' Same literal rules as the UPDATE builder. The difference is that prefix here is
                ' only a separator and no column name is written.
                Case zColumnType.ctInteger, zColumnType.ctDouble
                    buildINSERTpart += prefix & SqlNumber(VF)
                Case zColumnType.ctString, zColumnType.ctStringNoClean, zColumnType.ctMemo
                    If IsNothing(VF) = False Then
                        buildINSERTpart += prefix & Tools.SQL.CleanTextForSQL(VF, StrSize, fieldType <> zColumnType.ctStringNoClean)
                    Else
                        buildINSERTpart += prefix & "Null"
                    End If
                Case zColumnType.ctBoolean
                    If Server_type = zServerType.MSSQL Then
                        If IsNothing(VF) = False Then
                            If VF Then
                                buildINSERTpart += prefix & "1"
                            Else
                                buildINSERTpart += prefix & "0"
                            End If
                        Else
                            buildINSERTpart += prefix & "0"
                        End If
                    Else
                        If IsNothing(VF) = False Then
                            If VF Then
                                buildINSERTpart += prefix & "True"
                            Else
                                buildINSERTpart += prefix & "False"
                            End If
                        Else
                            buildINSERTpart += prefix & "False"
                        End If
                    End If
            End Select
            ParmCount += 1
        End If
    End Function

    ''' <summary>
    ''' Public UPDATE entry point; it forwards every slot with whereSQL unchanged. whereSQL is the
    ''' text after WHERE, for example "ID = 5". If it is empty, the shared builder writes an INSERT
    ''' instead, so an empty filter adds a row rather than updating every row. Returns the affected
    ''' row count, or 0 on failure with the reason in ErrorDesc.
    ''' </summary>
    Public Function UpdateTable(TableName As String, ByRef ErrorDesc As String, whereSQL As String _
                                , VF1 As Object, VF1_Name As String, VF1_IsType As zColumnType, Optional VF1_StrSize As Long = 0 _
                                , Optional VF2 As Object = Nothing, Optional VF2_Name As String = "", Optional VF2_IsType As zColumnType = zColumnType.none, Optional VF2_StrSize As Long = 0 _
                                , Optional VF3 As Object = Nothing, Optional VF3_Name As String = "", Optional VF3_IsType As zColumnType = zColumnType.none, Optional VF3_StrSize As Long = 0 _
                                , Optional VF4 As Object = Nothing, Optional VF4_Name As String = "", Optional VF4_IsType As zColumnType = zColumnType.none, Optional VF4_StrSize As Long = 0 _
                                , Optional VF5 As Object = Nothing, Optional VF5_Name As String = "", Optional VF5_IsType As zColumnType = zColumnType.none, Optional VF5_StrSize As Long = 0 _
                                , Optional VF6 As Object = Nothing, Optional VF6_Name As String = "", Optional VF6_IsType As zColumnType = zColumnType.none, Optional VF6_StrSize As Long = 0 _
                                , Optional VF7 As Object = Nothing, Optional VF7_Name As String = "", Optional VF7_IsType As zColumnType = zColumnType.none, Optional VF7_StrSize As Long = 0 _
                                , Optional VF8 As Object = Nothing, Optional VF8_Name As String = "", Optional VF8_IsType As zColumnType = zColumnType.none, Optional VF8_StrSize As Long = 0 _
                                , Optional VF9 As Object = Nothing, Optional VF9_Name As String = "", Optional VF9_IsType As zColumnType = zColumnType.none, Optional VF9_StrSize As Long = 0 _
                                , Optional VF10 As Object = Nothing, Optional VF10_Name As String = "", Optional VF10_IsType As zColumnType = zColumnType.none, Optional VF10_StrSize As Long = 0 _
                                , Optional VF11 As Object = Nothing, Optional VF11_Name As String = "", Optional VF11_IsType As zColumnType = zColumnType.none, Optional VF11_StrSize As Long = 0 _
                                , Optional VF12 As Object = Nothing, Optional VF12_Name As String = "", Optional VF12_IsType As zColumnType = zColumnType.none, Optional VF12_StrSize As Long = 0 _
                                , Optional VF13 As Object = Nothing, Optional VF13_Name As String = "", Optional VF13_IsType As zColumnType = zColumnType.none, Optional VF13_StrSize As Long = 0 _
                                , Optional VF14 As Object = Nothing, Optional VF14_Name As String = "", Optional VF14_IsType As zColumnType = zColumnType.none, Optional VF14_StrSize As Long = 0 _
                                , Optional VF15 As Object = Nothing, Optional VF15_Name As String = "", Optional VF15_IsType As zColumnType = zColumnType.none, Optional VF15_StrSize As Long = 0 _
                                , Optional VF16 As Object = Nothing, Optional VF16_Name As String = "", Optional VF16_IsType As zColumnType = zColumnType.none, Optional VF16_StrSize As Long = 0 _
                                , Optional VF17 As Object = Nothing, Optional VF17_Name As String = "", Optional VF17_IsType As zColumnType = zColumnType.none, Optional VF17_StrSize As Long = 0 _
                                , Optional VF18 As Object = Nothing, Optional VF18_Name As String = "", Optional VF18_IsType As zColumnType = zColumnType.none, Optional VF18_StrSize As Long = 0 _
                                , Optional VF19 As Object = Nothing, Optional VF19_Name As String = "", Optional VF19_IsType As zColumnType = zColumnType.none, Optional VF19_StrSize As Long = 0 _
                                , Optional VF20 As Object = Nothing, Optional VF20_Name As String = "", Optional VF20_IsType As zColumnType = zColumnType.none, Optional VF20_StrSize As Long = 0 _
                               ) As Long
        UpdateTable = AddOrUpdateTableWith2IDs(TableName, ErrorDesc, whereSQL, VF1, VF1_Name, VF1_IsType, VF1_StrSize _
                , VF2, VF2_Name, VF2_IsType, VF2_StrSize _
                , VF3, VF3_Name, VF3_IsType, VF3_StrSize _
                , VF4, VF4_Name, VF4_IsType, VF4_StrSize _
                , VF5, VF5_Name, VF5_IsType, VF5_StrSize _
                , VF6, VF6_Name, VF6_IsType, VF6_StrSize _
                , VF7, VF7_Name, VF7_IsType, VF7_StrSize _
                , VF8, VF8_Name, VF8_IsType, VF8_StrSize _
                , VF9, VF9_Name, VF9_IsType, VF9_StrSize _
                , VF10, VF10_Name, VF10_IsType, VF10_StrSize _
                , VF11, VF11_Name, VF11_IsType, VF11_StrSize _
                , VF12, VF12_Name, VF12_IsType, VF12_StrSize _
                , VF13, VF13_Name, VF13_IsType, VF13_StrSize _
                , VF14, VF14_Name, VF14_IsType, VF14_StrSize _
                , VF15, VF15_Name, VF15_IsType, VF15_StrSize _
                , VF16, VF16_Name, VF16_IsType, VF16_StrSize _
                , VF17, VF17_Name, VF17_IsType, VF17_StrSize _
                , VF18, VF18_Name, VF18_IsType, VF18_StrSize _
                , VF19, VF19_Name, VF19_IsType, VF19_StrSize _
                , VF20, VF20_Name, VF20_IsType, VF20_StrSize)
    End Function
    ''' <summary>
    ''' Passes "" as the filter so the shared builder always takes the INSERT path. The return value
    ''' is the number of rows inserted, normally 1, or 0 when ExecuteSQL caught an error and put its
    ''' text in ErrorDesc.
    ''' </summary>
    Public Function AddRecordToTable(TableName As String, ByRef ErrorDesc As String _
                                , VF1 As Object, VF1_Name As String, VF1_IsType As zColumnType, Optional VF1_StrSize As Long = 0 _
                                , Optional VF2 As Object = Nothing, Optional VF2_Name As String = "", Optional VF2_IsType As zColumnType = zColumnType.none, Optional VF2_StrSize As Long = 0 _
                                , Optional VF3 As Object = Nothing, Optional VF3_Name As String = "", Optional VF3_IsType As zColumnType = zColumnType.none, Optional VF3_StrSize As Long = 0 _
                                , Optional VF4 As Object = Nothing, Optional VF4_Name As String = "", Optional VF4_IsType As zColumnType = zColumnType.none, Optional VF4_StrSize As Long = 0 _
                                , Optional VF5 As Object = Nothing, Optional VF5_Name As String = "", Optional VF5_IsType As zColumnType = zColumnType.none, Optional VF5_StrSize As Long = 0 _
                                , Optional VF6 As Object = Nothing, Optional VF6_Name As String = "", Optional VF6_IsType As zColumnType = zColumnType.none, Optional VF6_StrSize As Long = 0 _
                                , Optional VF7 As Object = Nothing, Optional VF7_Name As String = "", Optional VF7_IsType As zColumnType = zColumnType.none, Optional VF7_StrSize As Long = 0 _
                                , Optional VF8 As Object = Nothing, Optional VF8_Name As String = "", Optional VF8_IsType As zColumnType = zColumnType.none, Optional VF8_StrSize As Long = 0 _
                                , Optional VF9 As Object = Nothing, Optional VF9_Name As String = "", Optional VF9_IsType As zColumnType = zColumnType.none, Optional VF9_StrSize As Long = 0 _
                                , Optional VF10 As Object = Nothing, Optional VF10_Name As String = "", Optional VF10_IsType As zColumnType = zColumnType.none, Optional VF10_StrSize As Long = 0 _
                                , Optional VF11 As Object = Nothing, Optional VF11_Name As String = "", Optional VF11_IsType As zColumnType = zColumnType.none, Optional VF11_StrSize As Long = 0 _
                                , Optional VF12 As Object = Nothing, Optional VF12_Name As String = "", Optional VF12_IsType As zColumnType = zColumnType.none, Optional VF12_StrSize As Long = 0 _
                                , Optional VF13 As Object = Nothing, Optional VF13_Name As String = "", Optional VF13_IsType As zColumnType = zColumnType.none, Optional VF13_StrSize As Long = 0 _
                                , Optional VF14 As Object = Nothing, Optional VF14_Name As String = "", Optional VF14_IsType As zColumnType = zColumnType.none, Optional VF14_StrSize As Long = 0 _
                                , Optional VF15 As Object = Nothing, Optional VF15_Name As String = "", Optional VF15_IsType As zColumnType = zColumnType.none, Optional VF15_StrSize As Long = 0 _
                                , Optional VF16 As Object = Nothing, Optional VF16_Name As String = "", Optional VF16_IsType As zColumnType = zColumnType.none, Optional VF16_StrSize As Long = 0 _
                                , Optional VF17 As Object = Nothing, Optional VF17_Name As String = "", Optional VF17_IsType As zColumnType = zColumnType.none, Optional VF17_StrSize As Long = 0 _
                                , Optional VF18 As Object = Nothing, Optional VF18_Name As String = "", Optional VF18_IsType As zColumnType = zColumnType.none, Optional VF18_StrSize As Long = 0 _
                                , Optional VF19 As Object = Nothing, Optional VF19_Name As String = "", Optional VF19_IsType As zColumnType = zColumnType.none, Optional VF19_StrSize As Long = 0 _
                                , Optional VF20 As Object = Nothing, Optional VF20_Name As String = "", Optional VF20_IsType As zColumnType = zColumnType.none, Optional VF20_StrSize As Long = 0 _
                               ) As Long
        AddRecordToTable = AddOrUpdateTableWith2IDs(TableName, ErrorDesc, "", VF1, VF1_Name, VF1_IsType, VF1_StrSize _
                , VF2, VF2_Name, VF2_IsType, VF2_StrSize _
                , VF3, VF3_Name, VF3_IsType, VF3_StrSize _
                , VF4, VF4_Name, VF4_IsType, VF4_StrSize _
                , VF5, VF5_Name, VF5_IsType, VF5_StrSize _
                , VF6, VF6_Name, VF6_IsType, VF6_StrSize _
                , VF7, VF7_Name, VF7_IsType, VF7_StrSize _
                , VF8, VF8_Name, VF8_IsType, VF8_StrSize _
                , VF9, VF9_Name, VF9_IsType, VF9_StrSize _
                , VF10, VF10_Name, VF10_IsType, VF10_StrSize _
                , VF11, VF11_Name, VF11_IsType, VF11_StrSize _
                , VF12, VF12_Name, VF12_IsType, VF12_StrSize _
                , VF13, VF13_Name, VF13_IsType, VF13_StrSize _
                , VF14, VF14_Name, VF14_IsType, VF14_StrSize _
                , VF15, VF15_Name, VF15_IsType, VF15_StrSize _
                , VF16, VF16_Name, VF16_IsType, VF16_StrSize _
                , VF17, VF17_Name, VF17_IsType, VF17_StrSize _
                , VF18, VF18_Name, VF18_IsType, VF18_StrSize _
                , VF19, VF19_Name, VF19_IsType, VF19_StrSize _
                , VF20, VF20_Name, VF20_IsType, VF20_StrSize)
    End Function

    ''' <summary>
    ''' Chooses INSERT or UPDATE from whether whereSQL is empty, then runs the result through
    ''' ExecuteSQL. Slots are independent: slots 1, 2 and 5 may be used with 3 and 4 left unnamed.
    ''' Example: slots (Name, "Ann", ctString) and (Qty, 3, ctInteger) with no filter give INSERT
    ''' INTO T ( Name,Qty ) SELECT &lt;cleaned Ann&gt;, 3; and with filter "ID = 7" they give UPDATE
    ''' [T] SET Name = &lt;cleaned Ann&gt;, Qty = 3 WHERE  ID = 7;
    ''' </summary>
    Private Function AddOrUpdateTableWith2IDs(TableName As String, ByRef ErrorDesc As String _
                                , whereSQL As String _
                                , VF1 As Object, VF1_Name As String, VF1_IsType As zColumnType, Optional VF1_StrSize As Long = 0 _
                                , Optional VF2 As Object = Nothing, Optional VF2_Name As String = "", Optional VF2_IsType As zColumnType = zColumnType.none, Optional VF2_StrSize As Long = 0 _
                                , Optional VF3 As Object = Nothing, Optional VF3_Name As String = "", Optional VF3_IsType As zColumnType = zColumnType.none, Optional VF3_StrSize As Long = 0 _
                                , Optional VF4 As Object = Nothing, Optional VF4_Name As String = "", Optional VF4_IsType As zColumnType = zColumnType.none, Optional VF4_StrSize As Long = 0 _
                                , Optional VF5 As Object = Nothing, Optional VF5_Name As String = "", Optional VF5_IsType As zColumnType = zColumnType.none, Optional VF5_StrSize As Long = 0 _
                                , Optional VF6 As Object = Nothing, Optional VF6_Name As String = "", Optional VF6_IsType As zColumnType = zColumnType.none, Optional VF6_StrSize As Long = 0 _
                                , Optional VF7 As Object = Nothing, Optional VF7_Name As String = "", Optional VF7_IsType As zColumnType = zColumnType.none, Optional VF7_StrSize As Long = 0 _
                                , Optional VF8 As Object = Nothing, Optional VF8_Name As String = "", Optional VF8_IsType As zColumnType = zColumnType.none, Optional VF8_StrSize As Long = 0 _
                                , Optional VF9 As Object = Nothing, Optional VF9_Name As String = "", Optional VF9_IsType As zColumnType = zColumnType.none, Optional VF9_StrSize As Long = 0 _
                                , Optional VF10 As Object = Nothing, Optional VF10_Name As String = "", Optional VF10_IsType As zColumnType = zColumnType.none, Optional VF10_StrSize As Long = 0 _
                                , Optional VF11 As Object = Nothing, Optional VF11_Name As String = "", Optional VF11_IsType As zColumnType = zColumnType.none, Optional VF11_StrSize As Long = 0 _
                                , Optional VF12 As Object = Nothing, Optional VF12_Name As String = "", Optional VF12_IsType As zColumnType = zColumnType.none, Optional VF12_StrSize As Long = 0 _
                                , Optional VF13 As Object = Nothing, Optional VF13_Name As String = "", Optional VF13_IsType As zColumnType = zColumnType.none, Optional VF13_StrSize As Long = 0 _
                                , Optional VF14 As Object = Nothing, Optional VF14_Name As String = "", Optional VF14_IsType As zColumnType = zColumnType.none, Optional VF14_StrSize As Long = 0 _
                                , Optional VF15 As Object = Nothing, Optional VF15_Name As String = "", Optional VF15_IsType As zColumnType = zColumnType.none, Optional VF15_StrSize As Long = 0 _
                                , Optional VF16 As Object = Nothing, Optional VF16_Name As String = "", Optional VF16_IsType As zColumnType = zColumnType.none, Optional VF16_StrSize As Long = 0 _
                                , Optional VF17 As Object = Nothing, Optional VF17_Name As String = "", Optional VF17_IsType As zColumnType = zColumnType.none, Optional VF17_StrSize As Long = 0 _
                                , Optional VF18 As Object = Nothing, Optional VF18_Name As String = "", Optional VF18_IsType As zColumnType = zColumnType.none, Optional VF18_StrSize As Long = 0 _
                                , Optional VF19 As Object = Nothing, Optional VF19_Name As String = "", Optional VF19_IsType As zColumnType = zColumnType.none, Optional VF19_StrSize As Long = 0 _
                                , Optional VF20 As Object = Nothing, Optional VF20_Name As String = "", Optional VF20_IsType As zColumnType = zColumnType.none, Optional VF20_StrSize As Long = 0 _
                               ) As Long
        AddOrUpdateTableWith2IDs = 0
        Dim SQL As String
        If whereSQL = "" Then
            ' The INSERT uses TableName exactly as given, while the UPDATE branch wraps it in
            ' brackets. Column names are used as given in both branches.
            SQL = "INSERT INTO " & TableName & " ( "
            ' The first name goes in without a comma and later ones with one. The list therefore
            ' starts cleanly only when VF1_Name is not empty.
            If VF1_Name <> "" Then SQL += VF1_Name
            If VF2_Name <> "" Then SQL += "," & VF2_Name
            If VF3_Name <> "" Then SQL += "," & VF3_Name
            If VF4_Name <> "" Then SQL += "," & VF4_Name
            If VF5_Name <> "" Then SQL += "," & VF5_Name
            If VF6_Name <> "" Then SQL += "," & VF6_Name
            If VF7_Name <> "" Then SQL += "," & VF7_Name
            If VF8_Name <> "" Then SQL += "," & VF8_Name
            If VF9_Name <> "" Then SQL += "," & VF9_Name
            If VF10_Name <> "" Then SQL += "," & VF10_Name
            If VF11_Name <> "" Then SQL += "," & VF11_Name
            If VF12_Name <> "" Then SQL += "," & VF12_Name
            If VF13_Name <> "" Then SQL += "," & VF13_Name
            If VF14_Name <> "" Then SQL += "," & VF14_Name
            If VF15_Name <> "" Then SQL += "," & VF15_Name
            If VF16_Name <> "" Then SQL += "," & VF16_Name
            If VF17_Name <> "" Then SQL += "," & VF17_Name
            If VF18_Name <> "" Then SQL += "," & VF18_Name
            If VF19_Name <> "" Then SQL += "," & VF19_Name
            If VF20_Name <> "" Then SQL += "," & VF20_Name
            SQL += " )"
            ' An INSERT ... SELECT of literal values with no FROM clause inserts exactly one row.
            ' The values below follow the same slot order as the column names above, so the nth
            ' value pairs with the nth named column.
            SQL += " SELECT "
            Dim ParmCount As Long = 1
            SQL += buildINSERTpart(VF1_Name, VF1, VF1_IsType, ParmCount, "", VF1_StrSize)
            SQL += buildINSERTpart(VF2_Name, VF2, VF2_IsType, ParmCount, ", ", VF2_StrSize)
            SQL += buildINSERTpart(VF3_Name, VF3, VF3_IsType, ParmCount, ", ", VF3_StrSize)
            SQL += buildINSERTpart(VF4_Name, VF4, VF4_IsType, ParmCount, ", ", VF4_StrSize)
            SQL += buildINSERTpart(VF5_Name, VF5, VF5_IsType, ParmCount, ", ", VF5_StrSize)
            SQL += buildINSERTpart(VF6_Name, VF6, VF6_IsType, ParmCount, ", ", VF6_StrSize)
            SQL += buildINSERTpart(VF7_Name, VF7, VF7_IsType, ParmCount, ", ", VF7_StrSize)
            SQL += buildINSERTpart(VF8_Name, VF8, VF8_IsType, ParmCount, ", ", VF8_StrSize)
            SQL += buildINSERTpart(VF9_Name, VF9, VF9_IsType, ParmCount, ", ", VF9_StrSize)
            SQL += buildINSERTpart(VF10_Name, VF10, VF10_IsType, ParmCount, ", ", VF10_StrSize)
            SQL += buildINSERTpart(VF11_Name, VF11, VF11_IsType, ParmCount, ", ", VF11_StrSize)
            SQL += buildINSERTpart(VF12_Name, VF12, VF12_IsType, ParmCount, ", ", VF12_StrSize)
            SQL += buildINSERTpart(VF13_Name, VF13, VF13_IsType, ParmCount, ", ", VF13_StrSize)
            SQL += buildINSERTpart(VF14_Name, VF14, VF14_IsType, ParmCount, ", ", VF14_StrSize)
            SQL += buildINSERTpart(VF15_Name, VF15, VF15_IsType, ParmCount, ", ", VF15_StrSize)
            SQL += buildINSERTpart(VF16_Name, VF16, VF16_IsType, ParmCount, ", ", VF16_StrSize)
            SQL += buildINSERTpart(VF17_Name, VF17, VF17_IsType, ParmCount, ", ", VF17_StrSize)
            SQL += buildINSERTpart(VF18_Name, VF18, VF18_IsType, ParmCount, ", ", VF18_StrSize)
            SQL += buildINSERTpart(VF19_Name, VF19, VF19_IsType, ParmCount, ", ", VF19_StrSize)
            SQL += buildINSERTpart(VF20_Name, VF20, VF20_IsType, ParmCount, ", ", VF20_StrSize)
            SQL += ";"
            AddOrUpdateTableWith2IDs = ExecuteSQL(SQL, ErrorDesc)
        Else
            ' UPDATE
            SQL = "UPDATE [" & TableName & "] SET "
            SQL += buildUPDATEpart(VF1_Name, VF1, VF1_IsType, "", VF1_StrSize)
            SQL += buildUPDATEpart(VF2_Name, VF2, VF2_IsType, ", ", VF2_StrSize)
            SQL += buildUPDATEpart(VF3_Name, VF3, VF3_IsType, ", ", VF3_StrSize)
            SQL += buildUPDATEpart(VF4_Name, VF4, VF4_IsType, ", ", VF4_StrSize)
            SQL += buildUPDATEpart(VF5_Name, VF5, VF5_IsType, ", ", VF5_StrSize)
            SQL += buildUPDATEpart(VF6_Name, VF6, VF6_IsType, ", ", VF6_StrSize)
            SQL += buildUPDATEpart(VF7_Name, VF7, VF7_IsType, ", ", VF7_StrSize)
            SQL += buildUPDATEpart(VF8_Name, VF8, VF8_IsType, ", ", VF8_StrSize)
            SQL += buildUPDATEpart(VF9_Name, VF9, VF9_IsType, ", ", VF9_StrSize)
            SQL += buildUPDATEpart(VF10_Name, VF10, VF10_IsType, ", ", VF10_StrSize)
            SQL += buildUPDATEpart(VF11_Name, VF11, VF11_IsType, ", ", VF11_StrSize)
            SQL += buildUPDATEpart(VF12_Name, VF12, VF12_IsType, ", ", VF12_StrSize)
            SQL += buildUPDATEpart(VF13_Name, VF13, VF13_IsType, ", ", VF13_StrSize)
            SQL += buildUPDATEpart(VF14_Name, VF14, VF14_IsType, ", ", VF14_StrSize)
            SQL += buildUPDATEpart(VF15_Name, VF15, VF15_IsType, ", ", VF15_StrSize)
            SQL += buildUPDATEpart(VF16_Name, VF16, VF16_IsType, ", ", VF16_StrSize)
            SQL += buildUPDATEpart(VF17_Name, VF17, VF17_IsType, ", ", VF17_StrSize)
            SQL += buildUPDATEpart(VF18_Name, VF18, VF18_IsType, ", ", VF18_StrSize)
            SQL += buildUPDATEpart(VF19_Name, VF19, VF19_IsType, ", ", VF19_StrSize)
            SQL += buildUPDATEpart(VF20_Name, VF20, VF20_IsType, ", ", VF20_StrSize)

            ' The filter is appended as raw SQL after two spaces. Callers must write it in the
            ' target dialect and quote any values themselves.
            SQL += " WHERE  " + whereSQL
            SQL += ";"

            AddOrUpdateTableWith2IDs = ExecuteSQL(SQL, ErrorDesc)
        End If
    End Function

    ''' <summary>
    ''' Uses the "DELETE T FROM T" form. When Where is omitted or empty, every row is removed;
    ''' otherwise it is appended as raw SQL, so Where "Qty = 0" gives DELETE T FROM T WHERE Qty = 0
    ''' ;. Returns the deleted row count from ExecuteSQL, or 0 on failure.
    ''' </summary>
    Public Function DeleteAllFromTable(TableName As String, ByRef ErrorDesc As String, Optional Where As String = "") As Long
        DeleteAllFromTable = 0
        Dim SQL = "DELETE " + TableName + " FROM " + TableName
        If Where <> "" Then SQL += " WHERE " & Where
        SQL += " ;"
        DeleteAllFromTable = ExecuteSQL(SQL, ErrorDesc)
    End Function
    ''' <summary>
    ''' Single entry point for statements that return no rows. The result is ExecuteNonQuery's
    ''' affected-row count, -1 for statements other than INSERT, UPDATE or DELETE, or 0 when an
    ''' error was caught, in which case ErrorDesc receives the message and the SQL. ErrorDesc is
    ''' left untouched on success, so callers that test it afterwards should clear it first.
    ''' AsyncFlg only reaches the MSSQL path.
    ''' </summary>
    Public Function ExecuteSQL(SQL As String, ByRef ErrorDesc As String, Optional AsyncFlg As Integer = 0) As Long
        If Server_type = zServerType.MSSQL Then
            ExecuteSQL = ExecuteSQL_ForMSSQL(SQL, ErrorDesc, AsyncFlg)
        Else
            ExecuteSQL = ExecuteSQL_ForOLEDB(SQL, ErrorDesc)
        End If
    End Function

    ''' <summary>
    ''' Opens a new connection per call. The transactional branch commits after ExecuteNonQuery and
    ''' rolls back in either Catch, so a failed statement leaves nothing applied. The asynchronous
    ''' branch has no transaction and calls EndExecuteNonQuery directly on BeginExecuteNonQuery's
    ''' result, so it still waits for the statement to finish. Open is outside the Try, so a
    ''' connection failure reaches the caller instead of being logged.
    ''' </summary>
    Private Function ExecuteSQL_ForMSSQL(SQL As String, ByRef ErrorDesc As String, AsyncFlg As Integer) As Long
        ExecuteSQL_ForMSSQL = 0
        Dim objConnection As Data.SqlClient.SqlConnection
        If AsyncFlg Then
            ' Asynchronous Processing=true is the SqlClient connection keyword that allows
            ' BeginExecuteNonQuery on this connection. It is chosen here whenever AsyncFlg is
            ' nonzero.
            objConnection = New Data.SqlClient.SqlConnection(ConnectionString + ";Asynchronous Processing=true")
        Else
            objConnection = New Data.SqlClient.SqlConnection(ConnectionString)
        End If
        objConnection.Open()
        Dim SqlCommand As New Data.SqlClient.SqlCommand(SQL, objConnection)
        Dim tran As Data.SqlClient.SqlTransaction = Nothing
        Dim myCommand As Data.SqlClient.SqlCommand
        Try
            ' Not on an Integer is bitwise. Only AsyncFlg = -1, the integer value of True, makes
            ' this test false and selects the asynchronous branch. AsyncFlg = 1 gives Not 1 = -2,
            ' which is nonzero, so it runs the transactional branch on the asynchronous connection
            ' string.
            If Not (AsyncFlg) Then
                tran = objConnection.BeginTransaction()
                myCommand = objConnection.CreateCommand
                myCommand.CommandText = SQL
                myCommand.Transaction = tran

                ExecuteSQL_ForMSSQL = myCommand.ExecuteNonQuery()
                tran.Commit()
            Else

                myCommand = objConnection.CreateCommand
                myCommand.CommandText = SQL
                ' Begin and End are called back to back, so this line blocks until the statement
                ' completes and returns its affected-row count.
                ExecuteSQL_ForMSSQL = myCommand.EndExecuteNonQuery(myCommand.BeginExecuteNonQuery())
            End If
        Catch myException As Data.SqlClient.SqlException
            ' Handle any errors that may have occurred.
            Dim i As Integer
            ' Each SqlError carried by the exception adds a Message line and a Source line, so a
            ' batch that raised two errors reports both.
            Dim errStr = ""
            For i = 0 To myException.Errors.Count - 1
                Dim myError As Data.SqlClient.SqlError = myException.Errors(i)
                errStr = errStr + "Message = " & myError.Message + vbCrLf
                errStr = errStr + "Source = " & myError.Source + vbCrLf
            Next i
            ' Logged before the message box, so a record exists even when the box is suppressed or
            ' blocks for a while.
            Tools.logs.LogErrorMessage(LastErrorPosition + vbTab + LastErrorPosition2, errStr + vbTab + SQL.ToString)
            ' The empty Then branch means silentErrors only controls the message box; logging and
            ' ErrorDesc happen either way.
            If silentErrors Then
            Else
                MsgBox(LastErrorPosition + vbCrLf + LastErrorPosition2 + vbCrLf + errStr + vbCrLf + SQL.ToString)
            End If
            ' Error text and statement are joined by a tab, the same layout used for the log
            ' entry.
            ErrorDesc = errStr + vbTab + SQL.ToString
            ' tran is still Nothing on the asynchronous branch, so only the transactional branch
            ' rolls back. This runs inside the Catch, before Finally closes the connection.
            If tran IsNot Nothing Then tran.Rollback()
        Catch e As Exception
            Tools.logs.LogErrorMessage(LastErrorPosition + vbTab + LastErrorPosition2, e.Message + vbTab + SQL.ToString)
            If silentErrors Then
            Else
                MsgBox(LastErrorPosition + vbCrLf + LastErrorPosition2 + vbCrLf + e.Message + vbCrLf + SQL.ToString)
            End If
            ErrorDesc = e.Message + vbTab + SQL.ToString
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            ' Closes the connection on success and failure alike. The Close after End Try then
            ' acts on an already closed connection, which SqlConnection allows without error.
            objConnection.Close()
        End Try
        tran = Nothing
        myCommand = Nothing
        SqlCommand = Nothing
        objConnection.Close()
    End Function
    ''' <summary>
    ''' Always transactional: the transaction begins before the Try and commits only after
    ''' ExecuteNonQuery succeeds. OLE DB failures arrive as OleDbException, which is not a
    ''' SqlException, so they are handled by the general Exception catch, which logs, sets ErrorDesc
    ''' and rolls back. Open and BeginTransaction sit outside the Try, so failures there reach the
    ''' caller.
    ''' </summary>
    Private Function ExecuteSQL_ForOLEDB(SQL As String, ByRef ErrorDesc As String) As Long
        ExecuteSQL_ForOLEDB = 0
        Dim objConnection As New Data.OleDb.OleDbConnection(ConnectionString)
        objConnection.Open()
        Dim SqlCommand As New Data.OleDb.OleDbCommand(SQL, objConnection)
        Dim tran As Data.OleDb.OleDbTransaction = Nothing
        tran = objConnection.BeginTransaction()
        Dim myCommand As Data.OleDb.OleDbCommand
        Try
            myCommand = objConnection.CreateCommand
            myCommand.CommandText = SQL
            myCommand.Transaction = tran

            ExecuteSQL_ForOLEDB = myCommand.ExecuteNonQuery()
            tran.Commit()
        Catch myException As Data.SqlClient.SqlException
            ' Handle any errors that may have occurred.
            Dim i As Integer
            Dim errStr = ""
            For i = 0 To myException.Errors.Count - 1
                Dim myError As Data.SqlClient.SqlError = myException.Errors(i)
                errStr = "Message = " & myError.Message + vbCrLf
                errStr = errStr + "Source = " & myError.Source + vbCrLf
            Next i
            Tools.logs.LogErrorMessage(LastErrorPosition + vbTab + LastErrorPosition2, errStr + vbTab + SQL.ToString)
            If silentErrors Then
            Else
                MsgBox(LastErrorPosition + vbCrLf + LastErrorPosition2 + vbCrLf + errStr + vbCrLf + SQL.ToString)
            End If
            tran.Rollback()
        Catch e As Exception
            Tools.logs.LogErrorMessage(LastErrorPosition + vbTab + LastErrorPosition2, e.Message + vbTab + SQL.ToString)
            If silentErrors Then
            Else
                MsgBox(LastErrorPosition + vbCrLf + LastErrorPosition2 + vbCrLf + e.Message + vbCrLf + SQL.ToString)
            End If
            ErrorDesc = e.Message + vbTab + SQL.ToString
            tran.Rollback()
        Finally
            objConnection.Close()
        End Try
        tran = Nothing
        myCommand = Nothing
        SqlCommand = Nothing
        objConnection.Close()
    End Function

    ''' <summary>
    ''' Each overload fills the outputs it does not take with local strings and calls
    ''' LookupFieldValueBySQLdo, so callers pass only as many ByRef strings as their query has
    ''' VALUEn columns. For example, LookupFieldValueBySQL("SELECT Name AS VALUE1, City AS VALUE2
    ''' FROM T WHERE ID = 5", n, c) fills n and c from the first row.
    ''' </summary>
    Public Function LookupFieldValueBySQL(SQL As String, ByRef VALUE1 As String) As Boolean
        Dim VALUE2 As String = ""
        Dim VALUE3 As String = ""
        Dim VALUE4 As String = ""
        Dim VALUE5 As String = ""
        Dim VALUE6 As String = ""
        Dim VALUE7 As String = ""
        Dim VALUE8 As String = ""
        LookupFieldValueBySQL = LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, VALUE6, VALUE7, VALUE8)
    End Function

    Public Function LookupFieldValueBySQL(SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String) As Boolean
        Dim VALUE3 As String = ""
        Dim VALUE4 As String = ""
        Dim VALUE5 As String = ""
        Dim VALUE6 As String = ""
        Dim VALUE7 As String = ""
        Dim VALUE8 As String = ""
        LookupFieldValueBySQL = LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, VALUE6, VALUE7, VALUE8)
    End Function

    Public Function LookupFieldValueBySQL(SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String) As Boolean
        Dim VALUE4 As String = ""
        Dim VALUE5 As String = ""
        Dim VALUE6 As String = ""
        Dim VALUE7 As String = ""
        Dim VALUE8 As String = ""
        LookupFieldValueBySQL = LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    Public Function LookupFieldValueBySQL(SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String) As Boolean
        Dim VALUE5 As String = ""
        Dim VALUE6 As String = ""
        Dim VALUE7 As String = ""
        Dim VALUE8 As String = ""
        LookupFieldValueBySQL = LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, VALUE6, VALUE7, VALUE8)
    End Function

    Public Function LookupFieldValueBySQL(SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String) As Boolean
        Dim VALUE6 As String = ""
        Dim VALUE7 As String = ""
        Dim VALUE8 As String = ""
        LookupFieldValueBySQL = LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, VALUE6, VALUE7, VALUE8)
    End Function

    Public Function LookupFieldValueBySQL(SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String, ByRef VALUE6 As String) As Boolean
        Dim VALUE7 As String = ""
        Dim VALUE8 As String = ""
        LookupFieldValueBySQL = LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, VALUE6, VALUE7, VALUE8)
    End Function

    Public Function LookupFieldValueBySQL(SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String, ByRef VALUE6 As String, ByRef VALUE7 As String) As Boolean
        Dim VALUE8 As String = ""
        LookupFieldValueBySQL = LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    ''' <summary>
    ''' The eight-output form passes straight through; all eight outputs belong to the caller.
    ''' </summary>
    Public Function LookupFieldValueBySQL(SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String, ByRef VALUE6 As String, ByRef VALUE7 As String, ByRef VALUE8 As String) As Boolean
        LookupFieldValueBySQL = LookupFieldValueBySQLdo(SQL, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, VALUE6, VALUE7, VALUE8)
    End Function
    ''' <summary>
    ''' Reads only the first row. VALUE1 is always read; VALUE2 to VALUE8 are read only when that
    ''' text appears in the SQL, so outputs for positions the query does not alias keep whatever
    ''' value the caller passed in. A DBNull column sets its output to Nothing, and other values
    ''' convert to String on assignment, so an integer 42 becomes "42". Returns True once a row was
    ''' read, and False when there was no row or the query could not run.
    ''' </summary>
    Private Function LookupFieldValueBySQLdo(SQL As String, ByRef VALUE1 As String, ByRef VALUE2 As String, ByRef VALUE3 As String, ByRef VALUE4 As String, ByRef VALUE5 As String, ByRef VALUE6 As String, ByRef VALUE7 As String, ByRef VALUE8 As String) As Boolean
        ' A failed read of one column skips just that assignment and the later reads still run, so
        ' True can come back with some outputs unchanged. If ExecuteReader fails, dr stays
        ' Nothing, the reads are skipped, and the reader Close that follows is skipped as an error
        ' too.
        On Error Resume Next
        LookupFieldValueBySQLdo = False
        If (Server_type = zServerType.MSSQL) Then
            Dim objConnection As New Data.SqlClient.SqlConnection(ConnectionString)
            objConnection.Open()
            Dim SqlCommand As New Data.SqlClient.SqlCommand(SQL, objConnection)
            Dim dr As Data.SqlClient.SqlDataReader = SqlCommand.ExecuteReader
            If IsNothing(dr) = False Then   'dr will = nothing when the query fails, if it fails...
                If dr.Read Then
                    If IsDBNull(dr("VALUE1")) = True Then
                        VALUE1 = Nothing
                    Else
                        VALUE1 = dr("VALUE1")
                    End If
                    ' InStr uses binary comparison by default, so an alias written as value2 is
                    ' not picked up. Conversely, VALUE2 appearing anywhere in the SQL text, even
                    ' inside a string literal, triggers the read.
                    If InStr(SQL, "VALUE2") > 0 Then
                        If IsDBNull(dr("VALUE2")) = True Then
                            VALUE2 = Nothing
                        Else
                            VALUE2 = dr("VALUE2")
                        End If
                    End If

                    If InStr(SQL, "VALUE3") > 0 Then

                        If IsDBNull(dr("VALUE3")) = True Then
                            VALUE3 = Nothing
                        Else
                            VALUE3 = dr("VALUE3")
                        End If
                    End If
                    If InStr(SQL, "VALUE4") > 0 Then

                        If IsDBNull(dr("VALUE4")) = True Then
                            VALUE4 = Nothing
                        Else
                            VALUE4 = dr("VALUE4")
                        End If
                    End If
                    If InStr(SQL, "VALUE5") > 0 Then

                        If IsDBNull(dr("VALUE5")) = True Then
                            VALUE5 = Nothing
                        Else
                            VALUE5 = dr("VALUE5")
                        End If
                    End If
                    If InStr(SQL, "VALUE6") > 0 Then
                        If IsDBNull(dr("VALUE6")) = True Then
                            VALUE6 = Nothing
                        Else
                            VALUE6 = dr("VALUE6")
                        End If
                    End If
                    If InStr(SQL, "VALUE7") > 0 Then
                        If IsDBNull(dr("VALUE7")) = True Then
                            VALUE7 = Nothing
                        Else
                            VALUE7 = dr("VALUE7")
                        End If
                    End If
                    If InStr(SQL, "VALUE8") > 0 Then

                        If IsDBNull(dr("VALUE8")) = True Then
                            VALUE8 = Nothing
                        Else
                            VALUE8 = dr("VALUE8")
                        End If
                    End If


                    ' Set once dr.Read has succeeded, after all the column reads, whatever their
                    ' outcome.
                    LookupFieldValueBySQLdo = True

                End If
            End If
            dr.Close()
            objConnection.Close()
        Else
            Dim objConnection As New Data.OleDb.OleDbConnection(ConnectionString)
            objConnection.Open()
            Dim SqlCommand As New Data.OleDb.OleDbCommand(SQL, objConnection)
            Dim dr As Data.OleDb.OleDbDataReader = SqlCommand.ExecuteReader
            If IsNothing(dr) = False Then   'dr will = nothing when the query fails, if it fails...
                If dr.Read Then
                    If IsDBNull(dr("VALUE1")) = True Then
                        VALUE1 = Nothing
                    Else
                        VALUE1 = dr("VALUE1")
                    End If
                    If InStr(SQL, "VALUE2") > 0 Then
                        If IsDBNull(dr("VALUE2")) = True Then
                            VALUE2 = Nothing
                        Else
                            VALUE2 = dr("VALUE2")
                        End If
                    End If

                    If InStr(SQL, "VALUE3") > 0 Then

                        If IsDBNull(dr("VALUE3")) = True Then
                            VALUE3 = Nothing
                        Else
                            VALUE3 = dr("VALUE3")
                        End If
                    End If
                    If InStr(SQL, "VALUE4") > 0 Then

                        If IsDBNull(dr("VALUE4")) = True Then
                            VALUE4 = Nothing
                        Else
                            VALUE4 = dr("VALUE4")
                        End If
                    End If
                    If InStr(SQL, "VALUE5") > 0 Then

                        If IsDBNull(dr("VALUE5")) = True Then
                            VALUE5 = Nothing
                        Else
                            VALUE5 = dr("VALUE5")
                        End If
                    End If
                    If InStr(SQL, "VALUE6") > 0 Then
                        If IsDBNull(dr("VALUE6")) = True Then
                            VALUE6 = Nothing
                        Else
                            VALUE6 = dr("VALUE6")
                        End If
                    End If
                    If InStr(SQL, "VALUE7") > 0 Then
                        If IsDBNull(dr("VALUE7")) = True Then
                            VALUE7 = Nothing
                        Else
                            VALUE7 = dr("VALUE7")
                        End If
                    End If
                    If InStr(SQL, "VALUE8") > 0 Then

                        If IsDBNull(dr("VALUE8")) = True Then
                            VALUE8 = Nothing
                        Else
                            VALUE8 = dr("VALUE8")
                        End If
                    End If


                    LookupFieldValueBySQLdo = True

                End If
            End If
            dr.Close()
            objConnection.Close()
        End If
    End Function

    ''' <summary>
    ''' Fetches one column of the first matching row. When IDString is empty the key is compared as
    ''' a number, so ID 12 gives WHERE ([T].CustID=12); when IDString is given, ID is ignored and
    ''' the text is quoted with apostrophes doubled, so O'Neil becomes 'O''Neil'. An empty text key
    ''' cannot be looked up here, because "" selects the numeric path. Returns Nothing when no row
    ''' matches or the column is DBNull. There is no Resume Next, so bad SQL or a missing column
    ''' throws to the caller.
    ''' </summary>
    Public Function LookupFieldValueByID(Table As String, FieldNameToGetValueFrom As String, IDFieldName As String, ID As Long, Optional IDString As String = "") As Object
        Dim SQL As String
        If IDString = "" Then
            SQL = "SELECT [" & Table & "].* FROM [" & Table & "] " &
                    " WHERE ([" & Table & "]." + IDFieldName + "=" + CStr(ID) + ");"
        Else
            SQL = "SELECT [" & Table & "].* FROM [" & Table & "] " &
                " WHERE ([" & Table & "]." + IDFieldName + "='" + Replace(IDString, "'", "''") + "');"
        End If
        If (Server_type = zServerType.MSSQL) Then
            Dim objConnection As New Data.SqlClient.SqlConnection(ConnectionString)
            objConnection.Open()
            ' Finally closes the connection even when the query or the column read throws, and the
            ' exception then continues to the caller.
            Try
                Dim SqlCommand As New Data.SqlClient.SqlCommand(SQL, objConnection)
                Dim dr As Data.SqlClient.SqlDataReader = SqlCommand.ExecuteReader
                LookupFieldValueByID = Nothing
                If dr.Read Then
                    If IsDBNull(dr(FieldNameToGetValueFrom)) = False Then
                        LookupFieldValueByID = dr(FieldNameToGetValueFrom)
                    End If
                End If
                dr.Close()
            Finally
                objConnection.Close()
            End Try
        Else
            Dim objConnection As New Data.OleDb.OleDbConnection(ConnectionString)
            objConnection.Open()
            Try
                Dim SqlCommand As New Data.OleDb.OleDbCommand(SQL, objConnection)
                Dim dr As Data.OleDb.OleDbDataReader = SqlCommand.ExecuteReader
                LookupFieldValueByID = Nothing
                If dr.Read Then
                    If IsDBNull(dr(FieldNameToGetValueFrom)) = False Then
                        LookupFieldValueByID = dr(FieldNameToGetValueFrom)
                    End If
                End If
                dr.Close()
            Finally
                objConnection.Close()
            End Try
        End If
    End Function
    ''' <summary>
    ''' Holds one record of a single table as a dictionary of typed fields. Order of use:
    ''' tableDefine for the key, tableAddField for each other column, loadByID or loadByWhere to
    ''' fill contents, valueGet and valueSet to read and change them, then save to write back. Only
    ''' fields marked by valueSet are written. It keeps its own connection string, server type and
    ''' silentErrors, chosen the same way as in the outer class.
    ''' </summary>
    Public Class zTableDef
        Private TableName As String = ""
        Private priType As zKeyType
        Private priFieldName As String = ""
        ''' <summary>
        ''' When True, the key field is left out of the INSERT and UPDATE lists even if it was set,
        ''' so the database supplies its value.
        ''' </summary>
        Private KeyIsAutoAssigned As Boolean = False

        ''' <summary>
        ''' One column's definition plus its current value and save state.
        ''' </summary>
        Public Class zDatabaseFields
            Public name As String = ""
            Public contents As Object
            ''' <summary>
            ''' Set to True only by valueSet, and set back to False by clearRecord for fields with
            ''' no default. The save lists include a field only while this is True.
            ''' </summary>
            Public saveThis As Boolean = False
            ''' <summary>
            ''' Passed as the size argument to CleanTextForSQL for ctString and ctStringNoClean
            ''' fields.
            ''' </summary>
            Public length As Long = 0
            Public fieldType As zColumnType
            ''' <summary>
            ''' When not Nothing, clearRecord copies this into contents instead of clearing the
            ''' field.
            ''' </summary>
            Public defaultValue As Object
            Public parmNo As Long = 0
        End Class
        ''' <summary>
        ''' Keyed by column name with the dictionary's default case-sensitive comparison, so
        ''' valueGet("id") does not find a field added as "ID". The column list and value list line
        ''' up because both walk this same dictionary with nothing changing it in between.
        ''' </summary>
        Private fields As New Dictionary(Of String, zDatabaseFields)
        Private silentErrors As Boolean = False
        Private ConnectionString As String
        Private Server_type As zServerType

        ''' <summary>
        ''' Same rules as the outer constructor: upper-case OLEDB anywhere in the connection string
        ''' selects OLE DB, and errors are silent by default unless runningOnDevMachine is True.
        ''' </summary>
        Public Sub New(_ConnectionString As String, Optional _silentErrors As Boolean = True)
            silentErrors = False ' reset silent errors to default to show stuff
            If _ConnectionString.Contains("OLEDB") Then
                Server_type = zServerType.OLEDB
            Else
                Server_type = zServerType.MSSQL
            End If
            ConnectionString = _ConnectionString
            silentErrors = _silentErrors
            If runningOnDevMachine Then silentErrors = False ' always show errors if dev machine
        End Sub

        ''' <summary>
        ''' One entry point for both directions. With setFlag True it stores valueToSet and returns
        ''' whether the field exists. With setFlag False it writes the field's value into valueToSet
        ''' and returns True even for an unknown name, in which case valueToSet becomes Nothing.
        ''' </summary>
        Public Function valueGetSet(FieldName As String, ByRef valueToSet As Object, setFlag As Boolean) As Boolean
            If setFlag = True Then
                valueGetSet = valueSet(FieldName, valueToSet)
            Else
                valueToSet = valueGet(FieldName)
                valueGetSet = True
            End If
            Return valueGetSet
        End Function
        ''' <summary>
        ''' An unknown name returns Nothing, which cannot be told apart from a known field whose
        ''' contents are Nothing.
        ''' </summary>
        Public Function valueGet(FieldName As String) As Object
            valueGet = Nothing
            If fields.ContainsKey(FieldName) Then
                valueGet = fields(FieldName).contents
            End If
        End Function
        ''' <summary>
        ''' Marks the field for saving even when the new value equals the old one, and an unknown
        ''' name returns False and stores nothing. Setting Nothing still marks the field, so it is
        ''' later written as Null, null or 1900-01-01 depending on its kind.
        ''' </summary>
        Public Function valueSet(FieldName As String, valueToSet As Object) As Boolean
            Dim thisField As zDatabaseFields
            valueSet = False
            If fields.ContainsKey(FieldName) Then
                thisField = fields(FieldName)
                thisField.contents = valueToSet
                thisField.saveThis = True
                thisField = Nothing
                valueSet = True
            End If
            Return valueSet
        End Function
        ''' <summary>
        ''' Comma-joined names of the fields marked for saving, in dictionary order and without
        ''' brackets, leaving out an auto-assigned key. An empty result tells save that there is
        ''' nothing to insert.
        ''' </summary>
        Private Function INSERTgetFieldList() As String
            INSERTgetFieldList = False
            Dim s As New Text.StringBuilder
            Dim thisField As zDatabaseFields
            For Each kvp As KeyValuePair(Of String, zDatabaseFields) In fields
                thisField = kvp.Value
                If thisField.saveThis = True Then
                    If KeyIsAutoAssigned And (priFieldName = thisField.name) Then
                        ' skip
                    Else
                        If s.Length > 0 Then
                            s.Append("," & thisField.name)
                        Else
                            s.Append(thisField.name)
                        End If
                        INSERTgetFieldList = True
                    End If
                End If
                thisField = Nothing
            Next

            INSERTgetFieldList = s.ToString
            Return INSERTgetFieldList
        End Function
        Private Function INSERTgetFiledInsertList() As String
            Dim p As Long = 1 ' parm no.
            Dim pn As Long = 1 ' parm no - for notes.
            Dim s As New Text.StringBuilder
            Dim thisField As zDatabaseFields
            For Each kvp As KeyValuePair(Of String, zDatabaseFields) In fields
                thisField = kvp.Value
                If thisField.saveThis = True Then
                    If KeyIsAutoAssigned And (priFieldName = thisField.name) Then
                        ' skip
                    Else
                        If s.Length > 0 Then s.Append(",")
                        ' Each marked field needs one of the kinds below. A field of kind none
                        ' would get its separator but no value, leaving fewer values than columns.
                        Select Case thisField.fieldType
                            Case zColumnType.ctDate, zColumnType.ctDateAndTime
                                If IsNothing(thisField.contents) = False Then
                                    s.Append(Tools.SQL.QueryDate(thisField.contents, thisField.fieldType = zColumnType.ctDateAndTime))
                                Else
                                    s.Append(Tools.SQL.QueryDate(DateSerial(1900, 1, 1))) ' passing in null dates as 1/1/1900
                                End If
                            Case zColumnType.ctDateNull, zColumnType.ctDateAndTimeNull
                                If IsNothing(thisField.contents) = False Then
                                    ' Dates before 1900-01-01 become null, so 31 Dec 1899 or
                                    ' Date.MinValue is stored as null, while 1900-01-01 itself is
                                    ' written as a date. The comparison is late-bound on Object,
                                    ' so contents must be a Date or convertible to one.
                                    If thisField.contents < DateSerial(1900, 1, 1) Then
                                        s.Append("null")
                                    Else
                                        s.Append(Tools.SQL.QueryDate(thisField.contents, thisField.fieldType = zColumnType.ctDateAndTimeNull))
                                    End If
                                Else
                                    s.Append("null")
                                End If
                            Case zColumnType.ctInteger, zColumnType.ctDouble
                                s.Append(SqlNumber(thisField.contents))
                            Case zColumnType.ctString, zColumnType.ctStringNoClean
                                If IsNothing(thisField.contents) = False Then
                                    ' The cleaning flag is True only for ctString; unlike the
                                    ' outer helpers, memo text never reaches the cleaner here.
                                    s.Append(Tools.SQL.CleanTextForSQL(thisField.contents, thisField.length, thisField.fieldType = zColumnType.ctString))
                                Else
                                    s.Append("Null")
                                End If
                            Case zColumnType.ctMemo
                                If IsNothing(thisField.contents) = False Then
                                    ' The placeholder is text in the statement; its value is
                                    ' attached as a parameter by the AddParms helpers, keyed by
                                    ' the number stored in parmNo.
                                    s.Append("@note" & CStr(pn) & "")
                                    thisField.parmNo = pn
                                    pn += 1
                                Else
                                    s.Append("Null")
                                End If
                            Case zColumnType.ctBoolean
                                ' Same literal choice as the outer class: MSSQL uses 1 and 0, OLE
                                ' DB uses True and False, and Nothing is false.
                                If Server_type = zServerType.MSSQL Then
                                    If IsNothing(thisField.contents) = False Then
                                        If thisField.contents Then
                                            s.Append("1")
                                        Else
                                            s.Append("0")
                                        End If
                                    Else
                                        s.Append("0")
                                    End If
                                Else
                                    If IsNothing(thisField.contents) = False Then
                                        If thisField.contents Then
                                            s.Append("True")
                                        Else
                                            s.Append("False")
                                        End If
                                    Else
                                        s.Append("False")
                                    End If
                                End If
                        End Select
                        p += 1
                    End If
                End If
                thisField = Nothing
            Next
            Return s.ToString
        End Function
        ''' <summary>
        ''' Same walk and value rules as INSERTgetFiledInsertList, but each item is "[name] = value"
        ''' with the name in brackets. Memo placeholders are numbered from 1 on every call, so
        ''' parmNo reflects the most recent list built.
        ''' </summary>
        Private Function UPDATEfiledList() As String
            Dim p As Long = 1 ' parm no.
            Dim pn As Long = 1 ' parm no - for notes.
            Dim s As New Text.StringBuilder
            Dim thisField As zDatabaseFields
            For Each kvp As KeyValuePair(Of String, zDatabaseFields) In fields
                thisField = kvp.Value
                If thisField.saveThis = True Then
                    If KeyIsAutoAssigned And (priFieldName = thisField.name) Then
                        ' skip
                    Else
                        If s.Length > 0 Then s.Append(",")
                        Select Case thisField.fieldType
                            Case zColumnType.ctDate, zColumnType.ctDateAndTime
                                If IsNothing(thisField.contents) = False Then
                                    s.Append("[" & thisField.name & "] = " & Tools.SQL.QueryDate(thisField.contents, thisField.fieldType = zColumnType.ctDateAndTime))
                                Else
                                    s.Append("[" & thisField.name & "] = " & Tools.SQL.QueryDate(DateSerial(1900, 1, 1))) ' passing in null dates as 1/1/1900
                                End If
                            Case zColumnType.ctDateNull, zColumnType.ctDateAndTimeNull
                                If IsNothing(thisField.contents) = False Then
                                    If thisField.contents < DateSerial(1900, 1, 1) Then
                                        s.Append("[" & thisField.name & "] = null")
                                    Else
                                        s.Append("[" & thisField.name & "] = " & Tools.SQL.QueryDate(thisField.contents, thisField.fieldType = zColumnType.ctDateAndTimeNull))
                                    End If
                                Else
                                    s.Append("[" & thisField.name & "] = null")
                                End If
                            Case zColumnType.ctInteger, zColumnType.ctDouble
                                s.Append("[" & thisField.name & "] = " & SqlNumber(thisField.contents))
                            Case zColumnType.ctString, zColumnType.ctStringNoClean
                                If IsNothing(thisField.contents) = False Then
                                    s.Append("[" & thisField.name & "] = " & Tools.SQL.CleanTextForSQL(thisField.contents, thisField.length, thisField.fieldType = zColumnType.ctString))
                                Else
                                    s.Append("[" & thisField.name & "] = Null")
                                End If
                            Case zColumnType.ctMemo
                                If IsNothing(thisField.contents) = False Then
                                    s.Append("[" & thisField.name & "] = @note" & CStr(pn) & " ")
                                    thisField.parmNo = pn
                                    pn += 1
                                Else
                                    s.Append("[" & thisField.name & "] = Null")
                                End If
                            Case zColumnType.ctBoolean
                                If Server_type = zServerType.MSSQL Then
                                    If IsNothing(thisField.contents) = False Then
                                        If thisField.contents Then
                                            s.Append("[" & thisField.name & "] = 1")
                                        Else
                                            s.Append("[" & thisField.name & "] = 0")
                                        End If
                                    Else
                                        s.Append("[" & thisField.name & "] = 0")
                                    End If
                                Else
                                    If IsNothing(thisField.contents) = False Then
                                        If thisField.contents Then
                                            s.Append("[" & thisField.name & "] = True")
                                        Else
                                            s.Append("[" & thisField.name & "] = False")
                                        End If
                                    Else
                                        s.Append("[" & thisField.name & "] = False")
                                    End If
                                End If
                        End Select
                        p += 1
                    End If
                End If
                thisField = Nothing
            Next
            Return s.ToString
        End Function
        Private Sub UPATE_INSERT_AddParms_OLEdB(ByRef MyCommand As Data.OleDb.OleDbCommand)
            Dim p As Long = 1 ' parm no.
            Dim pn As Long = 1 ' parm no - for notes.
            Dim thisField As zDatabaseFields
            For Each kvp As KeyValuePair(Of String, zDatabaseFields) In fields
                thisField = kvp.Value
                If thisField.saveThis = True Then
                    If thisField.parmNo > 0 Then
                        MyCommand.Parameters.Add("@note" + CStr(thisField.parmNo), Data.OleDb.OleDbType.VarChar)
                        MyCommand.Parameters("@note" + CStr(thisField.parmNo)).Value = thisField.contents
                    End If
                End If
                thisField = Nothing
            Next
        End Sub
        ''' <summary>
        ''' SqlClient binds these NText parameters by name, so here the order in which they are
        ''' added does not affect the result.
        ''' </summary>
        Private Sub UPATE_INSERT_AddParms_SQLdB(ByRef MyCommand As Data.SqlClient.SqlCommand)
            Dim p As Long = 1 ' parm no.
            Dim pn As Long = 1 ' parm no - for notes.
            Dim thisField As zDatabaseFields
            For Each kvp As KeyValuePair(Of String, zDatabaseFields) In fields
                thisField = kvp.Value
                If thisField.saveThis = True Then
                    If thisField.parmNo > 0 Then
                        MyCommand.Parameters.Add("@note" + CStr(thisField.parmNo), Data.SqlDbType.NText)
                        MyCommand.Parameters("@note" + CStr(thisField.parmNo)).Value = thisField.contents
                    End If
                End If
                thisField = Nothing
            Next
        End Sub
        ''' <summary>
        ''' Sets the table name and key, and registers the key as an ordinary field: keyInteger
        ''' gives a ctInteger field, and keyString a ctString field with the given length. Call it
        ''' once before tableAddField, because adding the same name twice throws ArgumentException
        ''' from Dictionary.Add. The key field can then be read and set like any other field.
        ''' </summary>
        Public Sub tableDefine(_TableName As String, fieldName As String, _priType As zKeyType, Optional _KeyIsAutoAssigned As Boolean = False, Optional _length As Long = 0)
            KeyIsAutoAssigned = _KeyIsAutoAssigned
            TableName = _TableName
            priType = _priType
            priFieldName = fieldName
            If _priType = zKeyType.keyInteger Then
                tableAddField(fieldName, zColumnType.ctInteger, _length)
            Else
                tableAddField(fieldName, zColumnType.ctString, _length)
            End If
        End Sub
        ''' <summary>
        ''' A new field starts with contents Nothing and saveThis False. A duplicate fieldName
        ''' throws ArgumentException from Dictionary.Add; otherwise True is returned.
        ''' </summary>
        Public Function tableAddField(fieldName As String, _fieldType As zColumnType, Optional _length As Long = 0, Optional _defaultValue As Object = Nothing) As Object
            Dim thisField As New zDatabaseFields
            With thisField
                .contents = Nothing
                .length = _length
                .fieldType = _fieldType
                .defaultValue = _defaultValue
                .name = fieldName
            End With
            fields.Add(fieldName, thisField)
            Return True
        End Function

        ''' <summary>
        ''' Clears first, so a miss leaves every field at its default or Nothing. whereSQL is the
        ''' condition without the keyword, so "Status = 'A'" becomes " where Status = 'A'". Returns
        ''' True when a row was found, and with several matches only the first is loaded.
        ''' </summary>
        Public Function loadByWhere(whereSQL As String) As Boolean
            loadByWhere = False
            clearRecord()
            If Server_type = zServerType.OLEDB Then
                loadByWhere = loadBrPrimaryID_OLEdB(" where " & whereSQL)
            Else
                loadByWhere = loadBrPrimaryID_SQLdB(" where " & whereSQL)
            End If

            Return loadByWhere
        End Function
        ''' <summary>
        ''' Clears, then loads the row whose key equals ID, using the WHERE text built from the key
        ''' type.
        ''' </summary>
        Public Function loadByID(ID As Object) As Boolean
            loadByID = False
            clearRecord()
            If Server_type = zServerType.OLEDB Then
                loadByID = loadBrPrimaryID_OLEdB(GetSQLWheretoGetRecord(ID))
            Else
                loadByID = loadBrPrimaryID_SQLdB(GetSQLWheretoGetRecord(ID))
            End If
            Return loadByID
        End Function
        ''' <summary>
        ''' Fields with a defaultValue get it back but keep their saveThis flag, so one marked
        ''' earlier stays marked. Fields without a default are set to Nothing and unmarked.
        ''' </summary>
        Public Sub clearRecord()
            Dim thisField As zDatabaseFields
            For Each kvp As KeyValuePair(Of String, zDatabaseFields) In fields
                thisField = kvp.Value
                If IsNothing(thisField.defaultValue) = False Then
                    thisField.contents = thisField.defaultValue
                Else
                    kvp.Value.contents = Nothing
                    thisField.saveThis = False
                End If
                thisField = Nothing
            Next
        End Sub
        ''' <summary>
        ''' An integer key goes through SqlNumber, so ID 42 gives WHERE [T].[ID] = 42; and a Nothing
        ''' ID gives "= Null;", which matches no row because a comparison with NULL is never true. A
        ''' string key doubles apostrophes, and ID &amp; "" turns Nothing into ''. The trailing
        ''' semicolon ends the statement, so callers append nothing after it.
        ''' </summary>
        Private Function GetSQLWheretoGetRecord(ID As Object) As String
            If priType = zKeyType.keyInteger Then
                GetSQLWheretoGetRecord = "WHERE [" & TableName & "].[" & priFieldName & "] = " & SqlNumber(ID) & ";"
            Else
                GetSQLWheretoGetRecord = "WHERE [" & TableName & "].[" & priFieldName & "] = '" & Replace(ID & "", "'", "''") & "';"
            End If
        End Function
        ''' <summary>
        ''' Runs SELECT T.* with the given where text, with the table name unbracketed, and copies
        ''' only the first row through loadFields. There is no Try, so query errors and missing
        ''' columns throw to the caller.
        ''' </summary>
        Private Function loadBrPrimaryID_OLEdB(whereSQL As String) As Boolean
            loadBrPrimaryID_OLEdB = False
            Dim SQL As String
            SQL = "SELECT " & TableName & ".* "
            SQL += "FROM " & TableName & " " & whereSQL
            Dim objConnection As New Data.OleDb.OleDbConnection(ConnectionString)
            objConnection.Open()
            Dim SqlCommand As New Data.OleDb.OleDbCommand(SQL, objConnection)
            Dim dr As Data.OleDb.OleDbDataReader = SqlCommand.ExecuteReader
            If dr.Read Then
                loadFields(dr)
                loadBrPrimaryID_OLEdB = True
            End If
            dr.Close()
            objConnection.Close()
        End Function
        ''' <summary>
        ''' SqlClient twin of the OLE DB loader, with the same query text and first-row rule.
        ''' </summary>
        Private Function loadBrPrimaryID_SQLdB(whereSQL As String) As Boolean
            loadBrPrimaryID_SQLdB = False
            Dim SQL As String
            SQL = "SELECT " & TableName & ".* "
            SQL += "FROM " & TableName & " " & whereSQL
            Dim objConnection As New Data.SqlClient.SqlConnection(ConnectionString)
            objConnection.Open()
            Dim SqlCommand As New Data.SqlClient.SqlCommand(SQL, objConnection)
            Dim dr As Data.SqlClient.SqlDataReader = SqlCommand.ExecuteReader
            If dr.Read Then
                loadFields(dr)
                loadBrPrimaryID_SQLdB = True
            End If
            dr.Close()
            objConnection.Close()
        End Function
        ''' <summary>Copies the current row of either reader into the fields.</summary>
        Private Sub loadFields(dr As Data.IDataRecord)
            ' Every defined field must exist as a column in the row, or the lookup by name throws.
            ' Loading sets contents but never saveThis, so a freshly loaded record writes nothing
            ' until valueSet is called.
            Dim thisField As zDatabaseFields
            For Each kvp As KeyValuePair(Of String, zDatabaseFields) In fields
                thisField = kvp.Value
                ' ctStringNoClean and none have no case here, so a load leaves their contents as
                ' clearRecord set them.
                Select Case thisField.fieldType
                    Case zColumnType.ctString, zColumnType.ctMemo
                        If IsDBNull(dr(thisField.name)) = False Then
                            thisField.contents = dr(thisField.name)
                        Else
                            ' NULL text is loaded as "" rather than Nothing, so saving it
                            ' unchanged writes cleaned empty text, not Null.
                            thisField.contents = ""
                        End If
                    Case zColumnType.ctBoolean
                        thisField.contents = dr(thisField.name)
                    ' Numbers are copied raw, so a NULL column leaves DBNull.Value in contents,
                    ' which SqlNumber writes back as Null.
                    Case zColumnType.ctInteger, zColumnType.ctDouble
                        thisField.contents = dr(thisField.name)
                    Case zColumnType.ctDateAndTime, zColumnType.ctDateAndTimeNull
                        If IsDBNull(dr(thisField.name)) Then
                            thisField.contents = Nothing
                        Else
                            thisField.contents = dr(thisField.name)
                        End If
                    Case zColumnType.ctDate, zColumnType.ctDateNull
                        ' A NULL date-only column loads as 1900-01-01. For a ctDateNull field that
                        ' is later saved, it is written as that date, since only earlier dates map
                        ' to null.
                        If IsDBNull(dr(thisField.name)) Then
                            thisField.contents = DateSerial(1900, 1, 1)
                        Else
                            thisField.contents = dr(thisField.name)
                        End If
                End Select
                thisField = Nothing
            Next
        End Sub


        ''' <summary>
        ''' Builds "delete T FROM T WHERE [T].[key] = ...;" from the key type and runs it through a
        ''' reader. RecordsAffected is read after Close, when ADO.NET guarantees its final value,
        ''' and the result is True only if at least one row was removed. id is ByRef but never
        ''' changed, and errors throw to the caller.
        ''' </summary>
        Public Function delete(ByRef id As Object) As Boolean
            delete = False
            Dim SQL As String
            SQL = "delete " & TableName & " "
            SQL += "FROM " & TableName & " " & GetSQLWheretoGetRecord(id)

            If Server_type = zServerType.OLEDB Then
                Dim objConnection As New Data.OleDb.OleDbConnection(ConnectionString)
                objConnection.Open()
                Dim SqlCommand As New Data.OleDb.OleDbCommand(SQL, objConnection)
                Dim dr As Data.OleDb.OleDbDataReader = SqlCommand.ExecuteReader
                dr.Close()
                If dr.RecordsAffected > 0 Then
                    delete = True
                End If
                objConnection.Close()
            Else
                Dim objConnection As New Data.SqlClient.SqlConnection(ConnectionString)
                objConnection.Open()
                Dim SqlCommand As New Data.SqlClient.SqlCommand(SQL, objConnection)
                Dim dr As Data.SqlClient.SqlDataReader = SqlCommand.ExecuteReader
                dr.Close()
                If dr.RecordsAffected > 0 Then
                    delete = True
                End If
                objConnection.Close()
            End If

            Return delete
        End Function
        ''' <summary>
        ''' Selects only the key column for id and reports whether any row came back. The loaded
        ''' fields are not touched.
        ''' </summary>
        Public Function doesRecordExist(id As Object) As Boolean
            If Server_type = zServerType.OLEDB Then
                doesRecordExist = doesRecordExist_OLEdB(id)
            Else
                doesRecordExist = doesRecordExist_SQLdB(id)
            End If

            Return doesRecordExist
        End Function
        ''' <summary>
        ''' Returns an Object holding a Boolean, which doesRecordExist converts on assignment.
        ''' </summary>
        Private Function doesRecordExist_OLEdB(id As Object) As Object
            doesRecordExist_OLEdB = False
            Dim SQL As String
            SQL = "SELECT " & TableName & "." & priFieldName & " "
            SQL += "FROM " & TableName & " " & GetSQLWheretoGetRecord(id)
            Dim objConnection As New Data.OleDb.OleDbConnection(ConnectionString)
            objConnection.Open()
            Dim SqlCommand As New Data.OleDb.OleDbCommand(SQL, objConnection)
            Dim dr As Data.OleDb.OleDbDataReader = SqlCommand.ExecuteReader
            If dr.Read Then
                doesRecordExist_OLEdB = True
            End If
            dr.Close()
            objConnection.Close()
        End Function
        Private Function doesRecordExist_SQLdB(id As Object) As Object
            doesRecordExist_SQLdB = False
            Dim SQL As String
            SQL = "SELECT " & TableName & "." & priFieldName & " "
            SQL += "FROM " & TableName & " " & GetSQLWheretoGetRecord(id)
            Dim objConnection As New Data.SqlClient.SqlConnection(ConnectionString)
            objConnection.Open()
            Dim SqlCommand As New Data.SqlClient.SqlCommand(SQL, objConnection)
            Dim dr As Data.SqlClient.SqlDataReader = SqlCommand.ExecuteReader
            If dr.Read Then
                doesRecordExist_SQLdB = True
            End If
            dr.Close()
            objConnection.Close()
        End Function

        Public Function save(ByRef id As Object, insertRecord As Boolean, ByRef ErrorDesc As String) As Boolean
            If Server_type = zServerType.OLEDB Then
                save = saveRecord_OLEDB(id, insertRecord, ErrorDesc)
            Else
                save = saveRecord_SQLDB(id, insertRecord, ErrorDesc)
            End If
            Return save
        End Function
        Private Function saveRecord_OLEDB(ByRef id As Object, insertRecord As Boolean, ByRef ErrorDesc As String) As Boolean
            saveRecord_OLEDB = False
            Dim SQL As New Text.StringBuilder
            Dim objConnection As New Data.OleDb.OleDbConnection(ConnectionString)
            Try
                objConnection.Open()
                If insertRecord = True Then
                    SQL.Append("INSERT INTO [" & TableName & "] (")
                    Dim filedList = INSERTgetFieldList()
                    ' Exit Function inside the Try still runs Finally, so the connection closes
                    ' and False is returned without touching ErrorDesc.
                    If filedList = "" Then Exit Function ' nothing to save.. no fields entered..
                    SQL.Append(filedList)
                    SQL.Append(") VALUES (")
                    SQL.Append(INSERTgetFiledInsertList() & ");")
                Else
                    SQL.Append("UPDATE [" & TableName & "] SET ")
                    Dim filedList = UPDATEfiledList()
                    If filedList = "" Then Exit Function ' nothing to save.. no fields entered..
                    SQL.Append(filedList)
                    SQL.Append(" " & GetSQLWheretoGetRecord(id))
                End If

                Dim SqlCommand As New Data.OleDb.OleDbCommand(SQL.ToString, objConnection)
                ' Runs after the list builders because they are what set parmNo for each memo
                ' field.
                UPATE_INSERT_AddParms_OLEdB(SqlCommand)
                SqlCommand.ExecuteNonQuery()
                ' Read on the same still-open connection as the insert, which ties @@Identity to
                ' it. This happens on every insert, whether or not KeyIsAutoAssigned is set.
                If insertRecord Then ' get the new autoincrement
                    Dim SQL1 As String = "Select @@Identity"
                    SqlCommand.CommandText = SQL1
                    id = SqlCommand.ExecuteScalar
                End If
                saveRecord_OLEDB = True

            Catch myException As Data.SqlClient.SqlException
                ' Handle any errors that may have occurred.
                Dim i As Integer
                Dim errStr = ""
                For i = 0 To myException.Errors.Count - 1
                    Dim myError As Data.SqlClient.SqlError = myException.Errors(i)
                    errStr = "Message = " & myError.Message + vbCrLf
                    errStr = errStr + "Source = " & myError.Source + vbCrLf
                Next i
                Tools.logs.LogErrorMessage(LastErrorPosition + vbTab + LastErrorPosition2, errStr + vbCrLf + SQL.ToString)
                ErrorDesc = errStr + vbCrLf + SQL.ToString
                If silentErrors Then
                Else
                    MsgBox(LastErrorPosition + vbCrLf + LastErrorPosition2 + vbCrLf + errStr + vbCrLf + SQL.ToString)
                End If
            Catch e As Exception
                ' OLE DB failures arrive as OleDbException rather than SqlException, so this catch
                ' handles them: it logs, fills ErrorDesc and leaves the result False.
                Tools.logs.LogErrorMessage(LastErrorPosition + vbTab + LastErrorPosition2, e.Message + vbCrLf + SQL.ToString)
                ErrorDesc = e.Message + vbCrLf + SQL.ToString
                If silentErrors Then
                Else
                    MsgBox(LastErrorPosition + vbCrLf + LastErrorPosition2 + vbCrLf + e.Message + vbCrLf + SQL.ToString)
                End If
            Finally
                objConnection.Close()
            End Try
            Return saveRecord_OLEDB
        End Function
        ''' <summary>
        ''' SqlClient twin of saveRecord_OLEDB, with the same flow; memo parameters are typed NText
        ''' and matched by name.
        ''' </summary>
        Private Function saveRecord_SQLDB(ByRef id As Object, insertRecord As Boolean, ByRef ErrorDesc As String) As Boolean
            saveRecord_SQLDB = False
            Dim SQL As New Text.StringBuilder
            Dim objConnection As New Data.SqlClient.SqlConnection(ConnectionString)
            Try
                objConnection.Open()
                If insertRecord = True Then
                    SQL.Append("INSERT INTO [" & TableName & "] (")
                    Dim filedList = INSERTgetFieldList()
                    If filedList = "" Then Exit Function ' nothing to save.. no fields entered..
                    SQL.Append(filedList)
                    SQL.Append(") VALUES (")
                    SQL.Append(INSERTgetFiledInsertList() & ");")
                Else
                    SQL.Append("UPDATE [" & TableName & "] SET ")
                    Dim filedList = UPDATEfiledList()
                    If filedList = "" Then Exit Function ' nothing to save.. no fields entered..
                    SQL.Append(filedList)
                    SQL.Append(" " & GetSQLWheretoGetRecord(id))
                End If

                ' The command is created only after the full statement is built, and memo
                ' parameters are attached before it runs, since the placeholders already sit in
                ' the SQL text.
                Dim SqlCommand As New Data.SqlClient.SqlCommand(SQL.ToString, objConnection)
                UPATE_INSERT_AddParms_SQLdB(SqlCommand)
                SqlCommand.ExecuteNonQuery()
                If insertRecord Then ' get the new autoincrement
                    Dim SQL1 As String = "Select @@Identity"
                    SqlCommand.CommandText = SQL1
                    ' @@Identity is scoped to this connection's session, so it returns the
                    ' identity created by the insert above rather than one from another
                    ' connection.
                    id = SqlCommand.ExecuteScalar
                End If
                saveRecord_SQLDB = True

            Catch myException As Data.SqlClient.SqlException
                ' Handle any errors that may have occurred.
                Dim i As Integer
                Dim errStr = ""
                For i = 0 To myException.Errors.Count - 1
                    Dim myError As Data.SqlClient.SqlError = myException.Errors(i)
                    errStr = "Message = " & myError.Message + vbCrLf
                    errStr = errStr + "Source = " & myError.Source + vbCrLf
                Next i
                Tools.logs.LogErrorMessage(LastErrorPosition + vbTab + LastErrorPosition2, errStr + vbCrLf + SQL.ToString)
                If silentErrors Then
                Else
                    MsgBox(LastErrorPosition + vbCrLf + LastErrorPosition2 + vbCrLf + errStr + vbCrLf + SQL.ToString)
                End If
                ' Set after the log entry and message box, with the error text and the statement
                ' separated by a line break.
                ErrorDesc = errStr + vbCrLf + SQL.ToString
            Catch e As Exception
                Tools.logs.LogErrorMessage(LastErrorPosition + vbTab + LastErrorPosition2, e.Message + vbCrLf + SQL.ToString)
                ErrorDesc = e.Message + vbCrLf + SQL.ToString
                If silentErrors Then
                Else
                    MsgBox(LastErrorPosition + vbCrLf + LastErrorPosition2 + vbCrLf + e.Message + vbTab + SQL.ToString)
                End If
            Finally
                objConnection.Close()
            End Try
            Return saveRecord_SQLDB
        End Function

    End Class
End Class
