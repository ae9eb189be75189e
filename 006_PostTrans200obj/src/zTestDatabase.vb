' Copies rows between an Excel template sheet and an OLE DB database for two layouts, the
' TransHeader table and the tags table. ExtractData and ImportData pick a routine from the
' uppercased text returned by templateStructControl.GetCurrentAlCell. Extract routines read
' database rows, write each mapped column into the current sheet row through templateStructure,
' then write a status and either warnings or a CRC before stepping to the next row. Import
' routines walk sheet rows until the end-of-file column is empty, pass over rows that RowCRCCheck
' reports as unchanged, and build INSERT or UPDATE statements that run through a zzDatabaseStuff
' object. Both directions share the templateStructure row cursor, the status window's stop flag
' and LastErrorPosition2, which is set before each step that may fail.
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
''' <summary>
''' Declares no fields; every routine works through shared objects such as templateStructure,
''' windowManager and settings, so its result depends on their current template and row state.
''' </summary>
Public Class zTestDatabase

    ''' <summary>
    ''' The cell text is uppercased before matching, so "pttags" and "PTTags" both reach
    ''' Extract_PTTags; POSTRANS and any unlisted value return without doing anything.
    ''' </summary>
    Public Sub ExtractData()

        Select Case UCase(templateStructControl.GetCurrentAlCell)

            Case "PTTAGS"
                Extract_PTTags()
                Exit Sub

            Case "THPOSTED"
                Extract_THPosted()
                Exit Sub

            Case "POSTRANS"
                Exit Sub

        End Select


    End Sub


    ''' <summary>
    ''' Matching is case-insensitive in the same way as ExtractData; POSTTRANSSALES and any unlisted
    ''' value return with no import.
    ''' </summary>
    Public Sub ImportData()

        Select Case UCase(templateStructControl.GetCurrentAlCell)

            Case "PTTAGS"
                Import_PTTAGS()
                Exit Sub

            Case "THPOSTED"
                Import_THPosted()
                Exit Sub

            Case "POSTTRANSSALES"
                Exit Sub

        End Select


    End Sub


    ''' <summary>
    ''' Returns the chosen .mdb path, or an empty string when the dialog is cancelled; the result is
    ''' typed Object, so callers must convert it to use it as a path.
    ''' </summary>
    Function changeDataFile() As Object
        changeDataFile = ""
        Dim OFD As New System.Windows.Forms.OpenFileDialog
        OFD.Title = "Select Data File"
        OFD.InitialDirectory = "C:\"
        OFD.Filter = "MS Access File|*.mdb"
        OFD.FilterIndex = 1
        OFD.RestoreDirectory = True

        If OFD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            changeDataFile = OFD.FileName
        End If

        Return changeDataFile

    End Function

    ''' <summary>
    ''' Imports TransHeader rows, choosing insert or update from the row's previous CRC rather than
    ''' from a database lookup, then shows a summary of adds, updates, warnings and errors.
    ''' </summary>
    Public Sub Import_THPosted()

        'OK to just add a new record
        setLastPos("Import_THPosted Test DB : Initialisation " & templateStructure.TemplateType_TypeName, "x")

        Dim Count_Add As Long = 0
        Dim Count_Update As Long = 0
        Dim Count_Error As Long = 0
        Dim Current_Counter As Long = 0    'Used for the status update only
        windowManager.frmStatusShow("Import Data " & templateStructure.TemplateType_TypeName)
        windowManager.frmStatusUpdate("Opening Data Connection", "")
        ' The object is constructed for MSSQL but switched to OLEDB before any statement runs, and
        ' it uses the same definitions connection string as the direct OleDb queries in this
        ' class.
        Dim db As New zzDatabaseStuff(zzDatabaseStuff.zzzzServerType.MSSQL)
        db.ConnectionString = settings.DefinitionsConnectionStr
        db.Server_type = zzDatabaseStuff.zzzzServerType.OLEDB


        Dim TableName As String = "TransHeader"
        Dim loopTagEOF As Long = templateStructure.tagDefinitions.EOFTagNumberID
        Dim R As Long = 0
        LastErrorPosition2 = "RowGetEOFText "
        ' An empty end-of-file column text marks the end of the data; if the first row is already
        ' blank the loop never runs and the summary reports zeros.
        Dim EOFColText As String = templateStructure.RowGetEOFText()
        templateStructure.RowImportStartProcess()

        Do While EOFColText <> ""
            ' The status text refreshes only when the counter reaches frmStatusUpdateEvery; with a
            ' value of 50 the counter runs 0 to 50, so the window updates on every 51st row.
            If Current_Counter = windowManager.frmStatusUpdateEvery Then
                windowManager.frmStatusUpdate("Reading:" & CStr(R) & " " & EOFColText, "Add:" & CStr(Count_Add) & " , Update:" & CStr(Count_Update) & ", Warnings:" & CStr(templateStructure.WarningCount) & " Errors:" & CStr(Count_Error))
            End If
            'load ACTIVE workbook, worksheet to start reading from
            templateStructure.RowClearPOSTEDifNeedBeAndSelect()

            ' A False result means the row is unchanged since its last post, so it is neither
            ' inserted nor updated, yet it still advances the cursor and the counter below.
            If templateStructure.RowCRCCheck() Then
                templateStructure.RowImportStartProcess()

                ' A blank previous CRC (a row never posted) sends the row to the insert path, and any
                ' other changed row goes to the update path. Both paths read every mapped column of
                ' the current row.
                If templateStructure.CRClastCRCwasBlank() Then
                    Import_THPosted_Add(db, TableName, EOFColText, Count_Add, Count_Update, Count_Error)
                Else
                    Import_THPosted_Update(db, TableName, EOFColText, Count_Add, Count_Update, Count_Error)
                End If

            Else
                'This row has not changed since last post - i.e. no need to import.
            End If

            ' The stop flag is read only on the same rows that refresh the status, so with
            ' frmStatusUpdateEvery at 50 up to 50 more rows can be processed after the user asks
            ' to stop.
            If Current_Counter = windowManager.frmStatusUpdateEvery Then
                If windowManager.frmStatusIsStop = True Then
                    Exit Do
                End If
                Current_Counter = 0
            Else
                Current_Counter = Current_Counter + 1
            End If

            ' End-row processing and RowImportNext run for every row, imported or passed over;
            ' RowGetEOFText then reads the new current row, and a blank result ends the loop.
            templateStructure.RowImportEndRowProcess()
            templateStructure.RowImportNext()
            EOFColText = templateStructure.RowGetEOFText()
            R = R + 1
        Loop

        windowManager.frmStatusClose()
        ' WarningCount in the summary is the running total kept by templateStructure across all
        ' rows of this import.
        templateStructure.RowImportEndProcess()

        Dim sMsg As String = "Imported " & Count_Add & " new, " & Count_Update & " updated records, with " & templateStructure.WarningCount & " warnings, " & Count_Error & " errors."
        MsgBox(sMsg, MsgBoxStyle.Information, ApplicationName & " : Import " & templateStructure.TemplateType_TypeName)
        db = Nothing

    End Sub

    ''' <summary>
    ''' Inserts the current sheet row into TableName and, on success, writes the CRC and a POSTED or
    ''' WARNING_POSTED status back to the row; the ByRef counters are shared with the calling loop.
    ''' </summary>
    Public Sub Import_THPosted_Add(ByVal db As zzDatabaseStuff, ByVal TableName As String, ByVal EOFColText As String, ByRef Count_Add As Long, ByRef Count_Update As Long, ByRef Count_Error As Long)


        Dim sTypeCode As String = ""
        Dim sPostransName As String = ""

        Dim sundry As New zTestDatabaseSundryItems()

        Dim sql As New StringBuilder("INSERT INTO [" & TableName & "] ( ")

        Dim sqlS As New StringBuilder("")

        Dim loop1 As Long = 0


        ' Only tags not handled manually and mapped to a sheet column (ExcelColumnNo above zero)
        ' contribute a column to the insert.
        For Each pair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            With pair.Value
                If .ProcessManuallyImport = False Then

                    If .ExcelColumnNo > 0 Then

                        LastErrorPosition2 = "Reading " & .SQLName

                        Dim strField As Object = templateStructure.TagRowImportGet(pair.Value, False, False, True, False, True)

                        ' The first column gets no leading comma, so columns A and B give INSERT
                        ' INTO [T] ( A,B ) SELECT followed by the AddSQLfield text for index 0
                        ' aliased expr0 and the text for index 1 aliased expr1.
                        If loop1 > 0 Then
                            sql.Append("," & .SQLName)
                        Else
                            sql.Append(.SQLName)
                        End If
                        sqlS.Append(sundry.AddSQLfield(strField, pair.Value, loop1) & " as expr" & CStr(loop1))
                        loop1 = loop1 + 1

                        ' For the tags table only, the values of tags 5 and 11 are kept so the new
                        ' record can be found by TypeCode and PostransName after the insert.
                        If TableName = "tags" Then
                            If .TagID = 5 Then sTypeCode = CStr(strField)
                            If .TagID = 11 Then sPostransName = CStr(strField)
                        End If

                    End If

                End If
            End With
        Next
        sql.Append(") SELECT ")
        sql.Append(sqlS)
        LastErrorPosition2 = "Execute SQL " & sql.ToString

        Dim sMsg2 As String = ""
        ' A non-empty sMsg2 is the only failure signal checked here; RC is not examined.
        Dim RC As Long = db.ExecuteSQL(sql.ToString, sMsg2, 0)
        LastErrorPosition2 = "Now process those manually " & sql.ToString

        ' On failure the row is counted as an error, the message goes to the row's warning area,
        ' tag 1 gets an ERROR: status, and no CRC is written.
        If sMsg2 <> "" Then
            Count_Error = Count_Error + 1
            templateStructure.RowExtractWriteWarning(sMsg2)
            templateStructure.RowExtractTagSet(1, "ERROR:" & sMsg2, True)
        Else
            Count_Add = Count_Add + 1
            If TableName = "tags" Then
                'get brand new ID and write it to the excel sheet
                Dim newID As Long = getNewID(db, sTypeCode, sPostransName)
                templateStructure.RowExtractTagSet(3, newID, True)
            End If

            'Write the CRC to the EXCEL sheet - check that we actually need to
            templateStructure.RowExtractCRCWrite(0)

            ' Tag 1 receives the row's final status, with any warnings gathered while reading the
            ' row appended after WARNING_POSTED:.
            If templateStructure.RowCurrentHasWarnings = True Then
                templateStructure.RowExtractTagSet(1, "WARNING_POSTED:" & templateStructure.RowWarning.ToString, True)
            Else
                templateStructure.RowExtractTagSet(1, "POSTED", True)
            End If

        End If

        sundry = Nothing

    End Sub

    ''' <summary>
    ''' Looks up the ID of the first tags record matching both values on its own OleDb connection,
    ''' not through db; returns 0 when nothing matches.
    ''' </summary>
    Public Function getNewID(ByVal db As zzDatabaseStuff, ByVal TypeCode As String, ByVal PostransName As String) As Long
        getNewID = 0
        Dim SQL As String = ""

        SQL = "select [tags].ID from [tags] WHERE [TypeCode]=? and  [PostransName]=?"

        Dim connection As OleDbConnection = New OleDbConnection(settings.DefinitionsConnectionStr)
        connection.Open()

        'Setup command object
        Dim command As OleDbCommand = New OleDbCommand(SQL, connection)
        ' OLE DB parameters bind by position to the ? markers, so the order of these calls must
        ' match the order of the markers; a Nothing value is sent as an empty string.
        command.Parameters.AddWithValue("@TypeCode", If(TypeCode, ""))
        command.Parameters.AddWithValue("@PostransName", If(PostransName, ""))
        Dim reader As OleDbDataReader = command.ExecuteReader()

        ' Read the data
        If reader.Read() Then
            getNewID = CLng(reader("ID"))
        End If

        ' Close the Access connection
        reader.Close()
        connection.Close()
    End Function

    ''' <summary>
    ''' Reports whether a record with the current row's primary key value already exists in
    ''' TableName, reading the key through the tag named by PrimaryKeyID.
    ''' </summary>
    Public Function Import_THPosted_DoesPrimaryKeyExist(ByVal db As zzDatabaseStuff, ByVal TableName As String, ByVal EOFColText As String) As Boolean
        Import_THPosted_DoesPrimaryKeyExist = False
        Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(templateStructure.tagDefinitions.PrimaryKeyID)
        Dim strPrimary As Object = templateStructure.TagRowImportGet(tag, False, False, True, False, True)
        ' A blank key returns False without querying, so rows with an empty key always take the
        ' insert path in Import_PTTAGS.
        If CStr(strPrimary) = "" Then Exit Function

        Dim SQL As String = ""
        If tag.DataTypeID = dataType.tText Then
            SQL = "select [" & TableName & "].* from [" & TableName & "] WHERE [" & templateStructure.tagDefinitions.PrimaryKeyName & "]=?"
        Else
            SQL = "select [" & TableName & "].* from [" & TableName & "] WHERE [" & templateStructure.tagDefinitions.PrimaryKeyName & "]=?"
        End If

        Dim connection As OleDbConnection = New OleDbConnection(settings.DefinitionsConnectionStr)
        connection.Open()

        'Setup command object
        Dim command As OleDbCommand = New OleDbCommand(SQL, connection)
        ' Text keys are sent as strings; other types pass the value returned by TagRowImportGet
        ' unchanged.
        If tag.DataTypeID = dataType.tText Then
            command.Parameters.AddWithValue("@PrimaryKey", CStr(strPrimary))
        Else
            command.Parameters.AddWithValue("@PrimaryKey", strPrimary)
        End If
        Dim reader As OleDbDataReader = command.ExecuteReader()

        ' Read the data
        If reader.Read() Then
            Import_THPosted_DoesPrimaryKeyExist = True
        End If

        ' Close the Access connection
        reader.Close()
        connection.Close()
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets every mapped, non-manual column except the primary key, then
    ''' limits it to the current row's key; on success it writes the CRC and an UPDATED or
    ''' WARNING_UPDATED status.
    ''' </summary>
    Public Sub Import_THPosted_Update(ByVal db As zzDatabaseStuff, ByVal TableName As String, ByVal EOFColText As String, ByRef Count_Add As Long, ByRef Count_Update As Long, ByRef Count_Error As Long)

        Dim sql As New StringBuilder("UPDATE [" & TableName & "] SET ")

        Dim sundry As New zTestDatabaseSundryItems()


        Dim loop1 As Long = 0

        For Each pair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            With pair.Value
                If .ProcessManuallyImport = False Then

                    If .ExcelColumnNo > 0 Then

                        LastErrorPosition2 = "Reading " & .SQLName

                        If runningOnDevMachine = True And .STOPcode = True Then Stop

                        Dim strField As Object = templateStructure.TagRowImportGet(pair.Value, False, False, True, False, True)

                        ' The key column is left out of SET, but loop1 still counts it, so the
                        ' index passed to UpdateSQLfield counts every mapped column including the
                        ' key.
                        If .SQLPrimaryKey = False Then
                            sql.Append(sundry.UpdateSQLfield(.SQLName, strField, pair.Value, "", loop1))
                        End If


                        loop1 = loop1 + 1
                    End If
                End If
            End With
        Next
        LastErrorPosition2 = "Creating Where clause " & sql.ToString

        Dim sPrimary As String = templateStructure.RowGetPrimaryKeyText


        ' The choice between a quoted and a numeric key follows EOFTagNumberDataType, while the
        ' column compared is PrimaryKeyName.
        If templateStructure.tagDefinitions.EOFTagNumberDataType = "Text" Then
            sql.Append(" WHERE  " & templateStructure.tagDefinitions.PrimaryKeyName & " = " & Tools.SQL.CleanTextForSQL(sPrimary, 0, True) & ";")
        Else
            Dim primaryValue As Decimal
            ' Float style with the invariant culture accepts signs, a decimal point and exponents
            ' but no thousands separator: "12.50" becomes 12.5 and is written as 12.5, "1E3"
            ' becomes 1000, while "1,234" fails and the row is marked as an error without any SQL
            ' being run.
            If Not Decimal.TryParse(sPrimary, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, primaryValue) Then
                Dim sKeyMsg As String = "Primary key is not a number: " & sPrimary
                Count_Error = Count_Error + 1
                templateStructure.RowExtractWriteWarning(sKeyMsg)
                templateStructure.RowExtractTagSet(1, "ERROR:" & sKeyMsg, True)
                sundry = Nothing
                Exit Sub
            End If
            sql.Append(" WHERE  " & templateStructure.tagDefinitions.PrimaryKeyName & " = " & primaryValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & ";")
        End If

        LastErrorPosition2 = "Execute SQL " & sql.ToString

        Dim sMsg2 As String = ""
        ' As with the insert, only a non-empty sMsg2 counts as failure; the update is counted once
        ' the statement reports no message.
        Dim RC As Long = db.ExecuteSQL(sql.ToString, sMsg2, 0)
        LastErrorPosition2 = "Now process those manually " & sql.ToString

        If sMsg2 <> "" Then
            Count_Error = Count_Error + 1
            templateStructure.RowExtractWriteWarning(sMsg2)
            templateStructure.RowExtractTagSet(1, "ERROR:" & sMsg2, True)
        Else
            'ok do the rest and do the process manual next
            Count_Update = Count_Update + 1

            'Write the CRC to the EXCEL sheet - check that we actually need to
            templateStructure.RowExtractCRCWrite(0)

            If templateStructure.RowCurrentHasWarnings = True Then
                templateStructure.RowExtractTagSet(1, "WARNING_UPDATED:" & templateStructure.RowWarning.ToString, True)
            Else
                templateStructure.RowExtractTagSet(1, "UPDATED", True)
            End If

        End If

        sundry = Nothing

    End Sub

    ''' <summary>
    ''' Reads TransHeader records into the sheet one row per record, writing each mapped column and
    ''' then either the row's warnings or its CRC, and reports how many rows were written.
    ''' </summary>
    Public Sub Extract_THPosted()

        templateStructure.SuperFast = True

        setLastPos("ExtractData : Initialisation 1 ", "")

        Dim loopCount As Long = 0
        windowManager.frmStatusShow("Extract Data " & templateStructure.TemplateType_TypeName)
        windowManager.frmStatusUpdate("Opening Data Connection", "")

        templateStructure.RowClearAllBeforeExtract(True, -1)

        setLastPos("ExtractData Test DB : Initialisation " & templateStructure.TemplateType_TypeName, "x")


        ' At most 2000 records are read, and with no ORDER BY the database decides which ones and
        ' in what order.
        Dim data_SQL As String = "SELECT top 2000 TransHeader.* FROM TransHeader;"
        Dim loop_p As Long = 0

        Dim connection As OleDbConnection = New OleDbConnection(settings.DefinitionsConnectionStr)
        connection.Open()

        'Setup command object
        Dim command As OleDbCommand = New OleDbCommand(data_SQL, connection)
        Dim reader As OleDbDataReader = command.ExecuteReader()


        templateStructure.RowExtractStartProcess()
        windowManager.frmStatusUpdate("Reading Data", "")

        ' Read the data
        Do While reader.Read()
            ' The status text reads the THFolio column, so the query result must include it.
            If loopCount = windowManager.frmStatusUpdateEvery Then windowManager.frmStatusUpdate("", "Reading:" & CStr(loop_p) & " " & reader("THFolio"))

            templateStructure.RowExtractStartRowProcess()

            For Each pair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
                With pair.Value
                    If .ProcessManuallyImport = False Then
                        If .ExcelColumnNo > 0 Then
                            LastErrorPosition2 = "Reading " & .PostransName & " " & .SQLName

                            Dim fieldValue As String = ""
                            ' DBNull becomes an empty string; any other value is converted to
                            ' String by assignment before it is written.
                            If Information.IsDBNull(reader(.SQLName)) = False Then fieldValue = reader(.SQLName)

                            If .TagContainsArrowInSheet Then
                                ' Code-to-description lookup applies only to tags whose sheet
                                ' column is flagged with an arrow and which have a ConID above
                                ' zero.
                                If .ConID > 0 Then
                                    Lookup.GetCodeDescriptionIfNeedBe(fieldValue, pair.Value)
                                End If
                            End If

                            templateStructure.RowExtractTagSet(pair.Value, fieldValue, True, 0)

                        End If
                    End If
                End With
            Next

            LastErrorPosition2 = "Reading Manual stuff"

            ' Tag 1 is cleared for each extracted row, so no status from an earlier post remains
            ' in it.
            templateStructure.RowExtractTagSet(1, "", True)

            LastErrorPosition2 = "Write warnings or CRC"

            'Write the warning to the EXCEL sheet
            If templateStructure.RowWarningsExist Then
                templateStructure.RowExtractWriteWarning("")
            Else
                'Write the CRC to the EXCEL sheet - check that we actually need to
                templateStructure.RowExtractCRCWrite(0)
            End If

            templateStructure.RowExtractEndRowProcess()
            templateStructure.RowExtractNext()
            loop_p = loop_p + 1

            If loopCount = windowManager.frmStatusUpdateEvery Then
                If windowManager.frmStatusIsStop = True Then
                    Exit Do
                End If
                loopCount = 0
            Else
                loopCount = loopCount + 1
            End If
        Loop

        windowManager.frmStatusClose()
        templateStructure.RowExtractEndProcess()

        Dim timerFinalString As String = ""
        If runningOnDevMachine = True Then timerFinalString = " Read Tag done: " & Tools.timer.getTimeElapsed()
        ' loop_p counts the rows written to the sheet; the reader and connection stay open until
        ' after this message is closed.
        MsgBox("Read " & loop_p & " records " & timerFinalString)

        ' Close the Access connection
        reader.Close()
        connection.Close()

    End Sub


    ''' <summary>
    ''' Reads every tags record in PKID, TypeCode and Tagid order, keeps only records that pass all
    ''' sheet filters, writes them to the sheet, bolds heading rows and resizes the columns at the
    ''' end.
    ''' </summary>
    Public Sub Extract_PTTags()
        templateStructure.SuperFast = True

        setLastPos("Extract_PTTags : Initialisation 1 ", "X")

        Dim loopCount As Long = 0
        windowManager.frmStatusShow("Extract Data " & templateStructure.TemplateType_TypeName)
        windowManager.frmStatusUpdate("Opening Data Connection", "")

        ' The filter line is written before the sheet is cleared and before any record is read.
        templateStructure.filterDefinitions.WriteFilterLine(False, False)


        templateStructure.RowClearAllBeforeExtract(True, -1)

        setLastPos("ExtractData Test DB : Initialisation " & templateStructure.TemplateType_TypeName, "x")


        Dim data_SQL As String = "SELECT tags.* FROM tags order by PKID, TypeCode,Tagid;"
        Dim loop_p As Long = 0

        Dim connection As OleDbConnection = New OleDbConnection(settings.DefinitionsConnectionStr)
        connection.Open()

        'Setup command object
        Dim command As OleDbCommand = New OleDbCommand(data_SQL, connection)
        Dim reader As OleDbDataReader = command.ExecuteReader()


        templateStructure.RowExtractStartProcess()
        windowManager.frmStatusUpdate("Reading Data", "")

        ' Read the data
        Do While reader.Read()
            If loopCount = windowManager.frmStatusUpdateEvery Then windowManager.frmStatusUpdate("", "Reading:" & CStr(loop_p))

            templateStructure.RowExtractStartRowProcess()

            Dim dataOK As Boolean = True
            ' A record is kept only if every filter returns True for its column; one False
            ' excludes it.
            For Each pair As KeyValuePair(Of Long, zTagsFilterRec) In templateStructure.filterDefinitions.filterList
                If pair.Value.ApplyFilterToField(reader(pair.Value.SQLName)) = False Then dataOK = False
            Next


            ' Excluded records write nothing and do not advance the sheet row, loop_p or the
            ' status counter.
            If dataOK = True Then
                For Each pair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
                    With pair.Value
                        If .ProcessManuallyExtract = False Then
                            If .ExcelColumnNo > 0 Then
                                LastErrorPosition2 = "Reading " & .PostransName & " " & .SQLName

                                Dim fieldValue As String = ""
                                If Information.IsDBNull(reader(.SQLName)) = False Then fieldValue = reader(.SQLName)

                                If .TagContainsArrowInSheet Then
                                    If .ConID > 0 Then
                                        Lookup.GetCodeDescriptionIfNeedBe(fieldValue, pair.Value)
                                    End If
                                End If

                                templateStructure.RowExtractTagSet(pair.Value, fieldValue, True, 0)

                                ' Tag 8 sets the row's bold state either way, so a row holding
                                ' exactly "1, Heading" is bolded and any other value turns bold
                                ' off.
                                If .TagID = 8 Then
                                    'Header
                                    If fieldValue = "1, Heading" Then
                                        excelHelper.ActiveSheetRowBold(templateStructure.RowCurrent, True, 0)
                                    Else
                                        excelHelper.ActiveSheetRowBold(templateStructure.RowCurrent, False, 0)
                                    End If

                                End If

                            End If
                        End If
                    End With
                Next

                LastErrorPosition2 = "Reading Manual stuff"

                templateStructure.RowExtractTagSet(1, "", True)

                LastErrorPosition2 = "Write warnings or CRC"

                'Write the warning to the EXCEL sheet
                If templateStructure.RowWarningsExist Then
                    templateStructure.RowExtractWriteWarning("")
                Else
                    'Write the CRC to the EXCEL sheet - check that we actually need to
                    templateStructure.RowExtractCRCWrite(0)
                End If

                templateStructure.RowExtractEndRowProcess()
                templateStructure.RowExtractNext()
                loop_p = loop_p + 1

                If loopCount = windowManager.frmStatusUpdateEvery Then
                    If windowManager.frmStatusIsStop = True Then
                        Exit Do
                    End If
                    loopCount = 0
                Else
                    loopCount = loopCount + 1
                End If
            End If
        Loop

        windowManager.frmStatusClose()
        ' Columns are resized once, after all rows are written and before the extract is ended.
        templateStructure.tagDefinitions.ResizeAllExtractedColumns()
        templateStructure.RowExtractEndProcess()

        Dim timerFinalString As String = ""
        If runningOnDevMachine = True Then timerFinalString = " Read Tag done: " & Tools.timer.getTimeElapsed()
        MsgBox("Read " & loop_p & " records " & timerFinalString)

        ' Close the Access connection
        reader.Close()
        connection.Close()

    End Sub

    ''' <summary>
    ''' Imports tags rows, choosing update or insert by checking whether the primary key already
    ''' exists in the database, then shows a summary and a reminder to re-extract when inserts ran.
    ''' </summary>
    Public Sub Import_PTTAGS()


        'OK to just add a new record
        setLastPos("Import_THPosted Test DB : Initialisation " & templateStructure.TemplateType_TypeName, "x")

        Dim Count_Add As Long = 0
        Dim Count_Update As Long = 0
        Dim Count_Error As Long = 0
        Dim Current_Counter As Long = 0    'Used for the status update only

        ' Answering No leaves before the status window opens or any row is read.
        If MsgBox("All new data needs a iD=''.  Continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ApplicationName) = MsgBoxResult.No Then
            Exit Sub
        End If

        windowManager.frmStatusShow("Import Data " & templateStructure.TemplateType_TypeName)
        windowManager.frmStatusUpdate("Opening Data Connection", "")
        Dim db As New zzDatabaseStuff(zzDatabaseStuff.zzzzServerType.MSSQL)
        db.ConnectionString = settings.DefinitionsConnectionStr
        db.Server_type = zzDatabaseStuff.zzzzServerType.OLEDB


        Dim TableName As String = "tags"
        Dim loopTagEOF As Long = templateStructure.tagDefinitions.EOFTagNumberID
        Dim R As Long = 0
        LastErrorPosition2 = "RowGetEOFText "
        Dim EOFColText As String = templateStructure.RowGetEOFText()
        templateStructure.RowImportStartProcess()

        Dim firstTime As Boolean = False

        Do While EOFColText <> ""
            If Current_Counter = windowManager.frmStatusUpdateEvery Then
                windowManager.frmStatusUpdate("Reading:" & CStr(R) & " " & EOFColText, "Add:" & CStr(Count_Add) & " , Update:" & CStr(Count_Update) & ", Warnings:" & CStr(templateStructure.WarningCount) & " Errors:" & CStr(Count_Error))
            End If
            'load ACTIVE workbook, worksheet to start reading from
            templateStructure.RowClearPOSTEDifNeedBeAndSelect()

            If templateStructure.RowCRCCheck() Then
                templateStructure.RowImportStartProcess()

                ' Unlike Import_THPosted, the insert or update choice comes from a database lookup
                ' on the key, so a blank key always leads to an insert.
                If Import_THPosted_DoesPrimaryKeyExist(db, TableName, EOFColText) Then
                    Import_THPosted_Update(db, TableName, EOFColText, Count_Add, Count_Update, Count_Error)
                Else
                    Import_THPosted_Add(db, TableName, EOFColText, Count_Add, Count_Update, Count_Error)
                    ' Set whenever the insert path runs, whether or not the insert succeeded, so
                    ' the re-extract reminder can appear after failed inserts too.
                    firstTime = True
                End If

            Else
                'This row has not changed since last post - i.e. no need to import.
            End If

            If Current_Counter = windowManager.frmStatusUpdateEvery Then
                If windowManager.frmStatusIsStop = True Then
                    Exit Do
                End If
                Current_Counter = 0
            Else
                Current_Counter = Current_Counter + 1
            End If

            templateStructure.RowImportEndRowProcess()
            templateStructure.RowImportNext()
            EOFColText = templateStructure.RowGetEOFText()
            R = R + 1
        Loop

        windowManager.frmStatusClose()
        templateStructure.RowImportEndProcess()

        Dim sMsg As String = "Imported " & Count_Add & " new, " & Count_Update & " updated records, with " & templateStructure.WarningCount & " warnings, " & Count_Error & " errors."
        MsgBox(sMsg, MsgBoxStyle.Information, ApplicationName & " : Import " & templateStructure.TemplateType_TypeName)
        ' New IDs are written to the sheet only through getNewID, so this reminder asks for a
        ' fresh extract to reload the IDs.
        If firstTime Then MsgBox("Please extract data to reread ID", MsgBoxStyle.Information, ApplicationName)
        db = Nothing


    End Sub


End Class
