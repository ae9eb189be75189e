' Runs lookups and updates against an MSSQL database through a shared zzDatabaseStuff instance
' created in the constructor. The reader methods open their own connection from its
' ConnectionString and close it inside a Using block. The writer methods build SQL text and pass
' it to Database.ExecuteSQL, treating a return of 0 as failure. Currency conversions are cached in
' a class-level array that the first successful read fills and later calls reuse.
Imports System.Data.SqlClient
Imports Cls_AddinExpress_XL_3
Class zzzzDBexamples
    ''' <summary>
    ''' Set once in New; every method here reads its ConnectionString or calls its helpers.
    ''' </summary>
    Private Database As zzDatabaseStuff
    ''' <summary>
    ''' Indexed by CRID, with each slot holding that currency's CRConversion; it starts with slots 0
    ''' and 1 and grows as needed.
    ''' </summary>
    Private Currency(1) As Object
    Sub New()
        Database = New zzDatabaseStuff(zzDatabaseStuff.zzzzServerType.MSSQL)
    End Sub
    ''' <summary>
    ''' Returns the TOID of the first town matching both name and area, or 0 when no row matches; a
    ''' Nothing name is sent as an empty string.
    ''' </summary>
    Public Function LookupTownIDByName(ByVal Name As String, ByVal AreaID As Long) As Long
        Dim strSQL = "SELECT Town.* FROM Town  WHERE (((Town.TOName)=@Name) and ((Town.TOAreaID)=@AreaID));"
        Using Conn As New System.Data.SqlClient.SqlConnection(Database.ConnectionString)
        Conn.Open()
        Dim Sqlcmd As New SqlCommand(strSQL, Conn)
        Sqlcmd.Parameters.AddWithValue("@Name", If(Name, ""))
        Sqlcmd.Parameters.AddWithValue("@AreaID", AreaID)
        Dim myReader As SqlDataReader
        myReader = Sqlcmd.ExecuteReader()
        LookupTownIDByName = 0
        If myReader.Read Then
            LookupTownIDByName = myReader.Item("TOID")
        End If
        myReader.Close()
        Conn.Close()
        End Using
    End Function
    Function ReadInCurrenciesToArray()
        ReadInCurrenciesToArray = False
        ' Currency(1) is Nothing, which compares equal to 0, until the first read, so the query
        ' runs once.
        If Currency(1) = 0 Then
            Dim strSQL = "SELECT Currencies.* FROM Currencies ORDER BY Currencies.CRName;"
            Using Conn As New System.Data.SqlClient.SqlConnection(Database.ConnectionString)
            Conn.Open()
            Dim Sqlcmd As New SqlCommand(strSQL, Conn)
            Dim myReader As SqlDataReader
            myReader = Sqlcmd.ExecuteReader()
            Dim I As Integer
            Do While myReader.Read
                ' Grows the array so CRID fits while keeping earlier values, e.g. CRID 5 with
                ' UBound 1 gives slots 0 to 5, and 2 to 4 stay Nothing unless filled.
                If myReader.Item("CRID") > UBound(Currency) Then ReDim Preserve Currency(myReader.Item("CRID"))
                Currency(myReader.Item("CRID")) = myReader.Item("CRConversion")
                I = I + 1
            Loop
            myReader.Close()
            Conn.Close()
            End Using
        End If
        ' True both after loading and when the cached array is reused.
        ReadInCurrenciesToArray = True
    End Function
    ''' <summary>
    ''' List is late-bound and only needs an Items.Add method; names are appended in SCSource order
    ''' without clearing what it already holds.
    ''' </summary>
    Function FillSourceList(ByVal List) As Object
        Dim strSQL = "SELECT Source.* FROM [Source]  WHERE (((Source.SCDisplayOnCreateNewAccounts)=1))  ORDER BY Source.SCSource;"
        FillSourceList = False
        Using Conn As New System.Data.SqlClient.SqlConnection(Database.ConnectionString)
        Conn.Open()
        Dim Sqlcmd As New SqlCommand(strSQL, Conn)
        Dim myReader As SqlDataReader
        myReader = Sqlcmd.ExecuteReader()
        Dim I As Integer
        Do While myReader.Read
            List.Items.Add(myReader.Item("SCSource"))
            I = I + 1
        Loop
        myReader.Close()
        Conn.Close()
        End Using
    End Function

    Function PostFutureAction(ByVal AccountID As Long, ByVal AdvertID As Long, ByVal HIType As String, ByVal HIValue As Double, ByVal HISubject As String, ByVal HIActionDate As Date, Optional ByVal HIUser As String = "SYSTEM") As Object
        PostFutureAction = False
        Dim strSQL As String = ""
        Dim strError As String = ""
        strSQL = "INSERT INTO Actions ( HIAccountID, HIAdvertID,  HIType, HIValue, HISubject, HIUser,HIActionDate )"
        ' Single quotes in the text values are doubled, and HIValue uses the invariant culture so
        ' a value such as 1234.5 becomes 1234.5 rather than 1234,5 under a comma-decimal locale.
        strSQL = strSQL & " SELECT " & AccountID & " AS Expr1, " & AdvertID & "  AS Expr2,  '" & Replace(HIType, "'", "''") & "' AS Expr4, " & HIValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AS Expr5, '" & Replace(HISubject, "'", "''") & "' AS Expr6, '" & Replace(HIUser, "'", "''") & "' AS Expr7, " & Database.QueryDate(HIActionDate, 0) & " AS Expr8;"
        ' On failure the error text and the full SQL are logged and the function returns False.
        If Database.ExecuteSQL(strSQL, strError, 0) = 0 Then
            Tools.logs.LogErrorMessage("PostFutureAction", "Could not update Actions " & strError & " = " & strSQL)
        Else
            PostFutureAction = True
        End If
    End Function
    ''' <summary>
    ''' Adds Value to column DTNumberNN of today's row, where Format pads the number, e.g. 7 gives
    ''' DTNumber07. If the UPDATE returns 0, a new row for today is inserted instead.
    ''' </summary>
    Function UpdateDailyTotals(ByVal server As Object, ByVal VariableNumber As Long, Optional ByVal Value As Double = 1, Optional ByVal SetValueFlg As Integer = 0) As Object
        UpdateDailyTotals = False
        Dim strSQL As String = ""
        Dim strError As String = ""
        strSQL = "UPDATE [Daily Totals] SET [Daily Totals].DTNumber" & Format(VariableNumber, "00") & " = [DTNumber" & Format(VariableNumber, "00") & "]+" & Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
        strSQL = strSQL & " WHERE ((([Daily Totals].DTDate)=" & Database.QueryDate(Now(), 0) & "));"
        If Database.ExecuteSQL(strSQL, strError, 0) = 0 Then
            strSQL = "INSERT INTO [Daily Totals] ( DTDate, DTNumber" & Format(VariableNumber, "00") & " )"
            strSQL = strSQL & " SELECT " & Database.QueryDate(Now(), 0) & " AS Expr1, " & Value.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AS Expr2;"
            If Database.ExecuteSQL(strSQL, strError, 0) = 0 Then
                ' If the insert also returns 0, the SQL is mailed to support and the function
                ' exits, returning False.
                Call Tools.Mail.Send_e_mail(server, "support@mail.example", "Error SQL:Licence CreateNew", strSQL, "Support", 0, "", "", "", "", "", "", "", "", "", "")
                Exit Function
            End If
        End If
        UpdateDailyTotals = True
    End Function
    Function UpdateFeatureCount()
        Dim strSQL As String = ""
        Dim strError As String = ""
        Dim RtnString As String = ""
        Dim sTable As String = ""
        Dim sExt As String = ""
        ' RtnString receives the count as text and is placed unquoted into the UPDATE below.
        Call Database.LookupFieldValueBySQL("SELECT Count(AdvertFeature.AFFeatureID) AS VALUE1 FROM AdvertFeature;", RtnString, sTable, sExt)

        UpdateFeatureCount = False
        strSQL = "UPDATE [System Numbers] SET [System Numbers].Number = " & RtnString
        ' The row with ID 12 in System Numbers holds the feature count.
        strSQL = strSQL & " WHERE ((([System Numbers].ID)=12));"
        If Database.ExecuteSQL(strSQL, strError, 0) = 0 Then
            Tools.logs.LogErrorMessage("UpdateFeatureCount", "Could not update Feature count")
        Else
            UpdateFeatureCount = True
        End If
    End Function
End Class
