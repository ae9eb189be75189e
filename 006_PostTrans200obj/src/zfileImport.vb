' Imports delimited or fixed-width text files into the active worksheet, one line per sheet row,
' starting at the template's data start row, using import settings that are read into fields when
' the object is built. ImportFile is the entry point: it runs an optional batch file, then either
' imports every matching file in the import directory, sorted by name or by creation time, or
' imports one file chosen in a dialog. Both paths clear existing lines first and pass each file to
' importActualFile, which advances the caller's row and leaves the last line's column index in
' columnCount. A dialog import stores the chosen path under header tag 1038, which
' anyThingToDoAfterImport later reads to move that file into the move directory.
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms

Public Class zfileImport
    ''' <summary>
    ''' Every setting is read once, when the object is constructed, so a settings change made
    ''' afterwards needs a new instance.
    ''' </summary>
    Dim runBatfile As String = a1SheetSettings.GetSettingA1(41, zA1SheetSettings.a1DataTypes.a1String, False)
    Dim ImportDirectory = a1SheetSettings.GetSettingA1(42, zA1SheetSettings.a1DataTypes.a1String, False)
    Dim ImportExtenstion = a1SheetSettings.GetSettingA1(43, zA1SheetSettings.a1DataTypes.a1String, False)
    Dim moveDirectory = a1SheetSettings.GetSettingA1(44, zA1SheetSettings.a1DataTypes.a1String, False)
    Dim importInToColumn As String = a1SheetSettings.GetSettingA1(45, zA1SheetSettings.a1DataTypes.a1String, False)
    Dim fileDelimitWith As String = a1SheetSettings.GetSettingA1(46, zA1SheetSettings.a1DataTypes.a1String, False)
    Dim fileEndOfLine As String = a1SheetSettings.GetSettingA1(47, zA1SheetSettings.a1DataTypes.a1String, False)
    Dim fileSkipXlines As Boolean = a1SheetSettings.GetSettingA1(48, zA1SheetSettings.a1DataTypes.a1boolean, False)
    Dim fileTextQuailifier As String = a1SheetSettings.GetSettingA1(49, zA1SheetSettings.a1DataTypes.a1String, False)
    Dim fileFixedSpec As String = a1SheetSettings.GetSettingA1(50, zA1SheetSettings.a1DataTypes.a1String, True)
    Dim runBatFirstTimeOnly As Boolean = a1SheetSettings.GetSettingA1(51, zA1SheetSettings.a1DataTypes.a1boolean, False)
    ''' <summary>
    ''' Mode "1" imports a whole directory by name, "2" imports it by creation time, and any other
    ''' value asks for a single file.
    ''' </summary>
    Dim fileImportModeNoStr As String = a1SheetSettings.GetSettingA1(53, zA1SheetSettings.a1DataTypes.a1String, False)
    Public mode As New zfileImportMode
    ''' <summary>
    ''' Holds the index of the last column of the most recently read line, which is the field count
    ''' minus one; ImportBatchOfFiles uses it to place the file name just right of the data.
    ''' </summary>
    Private columnCount As Long = 0

    Sub New()

    End Sub

    Sub anyThingToDoAfterImport()

        ' Batch modes never record a file under tag 1038, so there is nothing to move.
        Select Case fileImportModeNoStr
            Case "1"
                Exit Sub
            Case "2"
                Exit Sub
        End Select

        Dim fileImported As String = transHeaderMappings.GetHeaderCellValueByTagID(1038)
        Dim fileImportedJustFileName = My.Computer.FileSystem.GetName(fileImported)
        Dim moveTo As String = moveDirectory & "\" & fileImportedJustFileName
        If My.Computer.FileSystem.FileExists(fileImported) = True Then
            Try
                ' An existing file of the same name is deleted first because MoveFile without
                ' overwrite fails when the target exists; if the delete fails, the move is still
                ' tried and reports its own error.
                If My.Computer.FileSystem.FileExists(moveTo) Then
                    My.Computer.FileSystem.DeleteFile(moveTo)
                End If
            Catch ex As Exception
                MsgBox("Error trying To delete file:" & moveTo)
            End Try
            Try
                My.Computer.FileSystem.MoveFile(fileImported, moveTo)
            Catch ex As Exception
                MsgBox("Error trying to move file:" & fileImported & " to " & moveTo)
            End Try
        End If

    End Sub

    Sub ImportFile()
        LastErrorPosition2 = "Initialise: stage 1"
        If importInToColumn = "" Then
            MsgBox("Please set the column in which to place data under the 'Import File' tab in system settings.", MsgBoxStyle.Information, ApplicationName)
            Exit Sub
        End If

        ' On the single-file path, row is passed ByRef to importActualFile, so after the import it
        ' points one past the last written line.
        Dim row As Long = templateStructure.PostTrans_DataStartRow
        Dim col As Long = 0 'col used is importInToColumn
        ' Events stay inhibited and screen updating stays off until the Finally block, which
        ' restores both even when an import throws.
        SetInhibitEvent(True)
        Try
        excelHelper.ExcelSpeedScreenUpdating(0)
        excelHelper.ActiveSheetSelectCellRange(importInToColumn & row) : excelHelper.ActiveGetCellAddressRef(row, col)
        LastErrorPosition2 = "Initialise: Run batch files.  Does it Exist? " & runBatfile
        ' In first-time-only mode the flag is set even when no batch file is configured, and it is
        ' not reset here, so later imports in the same session skip the batch file.
        If runBatFirstTimeOnly = True Then
            If importfileBAThasBeenRun = False Then
                If runBatfile <> "" Then Tools.file.startProcess(runBatfile)
                importfileBAThasBeenRun = True
            End If
        Else
            If runBatfile <> "" Then Tools.file.startProcess(runBatfile)
        End If

        LastErrorPosition2 = "Initialise: stage 2"

        ' The fallback overwrites the field, so it also applies to later calls on this instance.
        If ImportDirectory = "" Then ImportDirectory = settings.NetWorkDirectory_Examples
        Select Case fileImportModeNoStr
            Case "1"
                ImportBatchOfFiles(False, row, col)
            Case "2"
                ImportBatchOfFiles(True, row, col)
            Case Else
                Dim openFileDialog1 As New OpenFileDialog()
                openFileDialog1.Title = "Open File Dialog"
                openFileDialog1.InitialDirectory = ImportDirectory
                openFileDialog1.Filter = "Import files|" & ImportExtenstion
                openFileDialog1.RestoreDirectory = True
                If openFileDialog1.ShowDialog() = DialogResult.OK Then
                    ' Existing lines are cleared only after the user confirms a file; cancelling
                    ' the dialog leaves the sheet untouched.
                    Dim Cleard = New zClearData()
                    Cleard.ClearData(True, zClearData.clearDataOtion.LinesOnly, 0, False, -1)
                    ' Paths are recorded only when the import succeeds, so a failed import leaves
                    ' the previous tag 1038 value for anyThingToDoAfterImport.
                    If importActualFile(openFileDialog1.FileName, row, col) Then
                        transHeaderMappings.WriteToCellValueByTagID(1038, openFileDialog1.FileName, False)
                        transHeaderMappings.WriteToCellValueByTagID(1039, My.Computer.FileSystem.GetName(openFileDialog1.FileName), False)
                    End If
                    ' A second clear, starting from the advanced row, runs only when the import
                    ' went past the template's data end row.
                    If row > templateStructure.PostTrans_DataEndRow Then Cleard.ClearData(True, zClearData.clearDataOtion.LinesOnly, row, True, -1)
                    Cleard = Nothing
                End If
        End Select
        Finally
        excelHelper.ExcelSpeedScreenUpdating(-1)
        SetInhibitEvent(False)
        End Try
    End Sub

    Sub ImportBatchOfFiles(sortByDate As Boolean, row As Long, col As Long)
        Dim sl As New SortedList
        Dim i As Long = 0
        ' Answering No returns before anything is cleared.
        If MsgBox("Are you sure you want to clear sheet and import all files from:" & vbCrLf & ImportDirectory & "\" & ImportExtenstion & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ApplicationName) = MsgBoxResult.No Then Exit Sub
        Dim cleard = New zClearData()
        cleard.ClearData(True, zClearData.clearDataOtion.LinesOnly, 0, False, -1)
        Dim di As New IO.DirectoryInfo(ImportDirectory)
        Dim aryFi As IO.FileInfo() = di.GetFiles(ImportExtenstion)
        Dim fi As IO.FileInfo
        For Each fi In aryFi
            If sortByDate = True Then
                ' The counter suffix keeps keys unique when several files share a creation second,
                ' since SortedList.Add throws on a duplicate key; the fixed-width timestamp prefix
                ' still decides the order between different times.
                sl.Add(Format(fi.CreationTime, "yyyyMMddHHmmss") & i, fi)
            Else
                sl.Add(fi.Name, fi)
            End If
            i += 1
        Next
        Dim en = sl.GetEnumerator 'sorted by date
        While en.MoveNext 'get next
            Dim Value = en.Current
            ' tmp keeps the file's first row because importActualFile moves row past its lines.
            ' For example, col 2 with five fields gives columnCount 4, so the name goes to column
            ' 2 + 4 + 1 = 7, right after the data in columns 2 to 6.
            Dim tmp As Long = row
            If importActualFile(ImportDirectory & "\" & Value.Value.name, row, col) Then excelHelper.ActiveSheetSetCellTextRef(tmp, col + columnCount + 1, Value.Value.name)
        End While

        ' row here is this method's own copy, so ImportFile's row is unchanged by a batch import.
        If row > templateStructure.PostTrans_DataEndRow Then cleard.ClearData(True, zClearData.clearDataOtion.LinesOnly, row, True, -1)
        cleard = Nothing
    End Sub

    Function importActualFile(FileName As String, ByRef row As Long, col As Long)
        ' Returns True only when the read loop finishes; a too-long fixed spec or a reader error
        ' returns False, though rows already written stay on the sheet and row stays advanced.
        importActualFile = False
        LastErrorPosition2 = "importActualFile: stage 1 " & FileName

        Dim Parser1 As New GenericParsing.GenericParser()
        With Parser1
            .SetDataSource(FileName)
            .StripControlChars = True
            .TrimResults = True
            ' Only one leading data row can be skipped, because the setting is a yes/no flag.
            If fileSkipXlines = True Then .SkipStartingDataRows = 1

            Dim delimitedOrFixedLength As Boolean = True
            ' Any non-empty fixed specification switches the parser to fixed width; otherwise the
            ' file is treated as delimited.
            If Not IsNothing(fileFixedSpec) Then If fileFixedSpec <> "" Then delimitedOrFixedLength = False

            If delimitedOrFixedLength = True Then
                LastErrorPosition2 = "importActualFile: stage 2 Settings delimited options"
                .TextFieldType = GenericParsing.FieldType.Delimited
                Dim line As String = sheetSettings.GetSettingByRangeWithConversion("A33", False)
                Dim line2 As String = sheetSettings.GetSettingByRangeWithConversion("A35", False)

                ' Unrecognised delimiter names fall back to a comma.
                Select Case fileDelimitWith
                    Case "|"
                        .ColumnDelimiter = "|"c
                    Case "Semicolon"
                        .ColumnDelimiter = ";"c
                    Case "Tab"
                        .ColumnDelimiter = vbTab
                    Case Else
                        .ColumnDelimiter = ","c
                End Select
                Select Case fileTextQuailifier

                    Case """"
                        .TextQualifier = """"c
                    Case "'"
                        .TextQualifier = "'"c
                    Case Else
                        .TextQualifier = ""
                End Select
            Else
                LastErrorPosition2 = "importActualFile: stage 3 Settings Fixed Liength options"
                .TextFieldType = GenericParsing.FieldType.FixedWidth
                ' Only the file's first line is read, to measure the record length that is checked
                ' against the specification.
                Dim reader As System.IO.StreamReader = New System.IO.StreamReader(FileName)
                Dim line As String = ""
                line = reader.ReadLine()
                reader.Close()

                Dim lineLenght As Long = Len(line)
                Dim fixedLength As Long = 0
                Dim CountOfCharacters As Long = Tools.Text.CountCertainLetters(fileFixedSpec, ",")
                ' The array has one slot per comma-separated width, since a VB array bound of n
                ' gives n + 1 elements.
                Dim UpLimits(CountOfCharacters) As Integer
                Dim str As String = "" : Dim source As String = "" : Dim i As Long = 0
                ' A trailing comma lets the last width be extracted like the others, and the loop
                ' stops when extraction returns an empty string. For example, spec 5,10,3 gives
                ' widths 5, 10 and 3, so fixedLength is 18.
                source = fileFixedSpec & ","
                str = Tools.Text.ExtractCode(source, True, ",")
                While str <> ""
                    UpLimits(i) = ConvertStringToDouble(str) : fixedLength += ConvertStringToDouble(str) : i += 1
                    str = Tools.Text.ExtractCode(source, True, ",")
                End While
                ' With that spec, a 25-character line gets a fourth column of width 7 that holds
                ' the remainder.
                If lineLenght > fixedLength Then
                    ReDim Preserve UpLimits(CountOfCharacters + 1) : UpLimits(i) = lineLenght - fixedLength
                End If
                ' A line shorter than the spec skips the parse and returns False.
                If lineLenght < fixedLength Then
                    MsgBox("The fixed length specification in system settings (" & fixedLength & ") is longer than the actual file line length of " & lineLenght, )
                    GoTo nextFile
                End If
                Parser1.ColumnWidths = UpLimits
            End If

            Try
                Do While .Read
                    Try
                        Dim col2 As Long = col 'code tmp
                        ' Set on every line read, so after the loop it reflects the last line's
                        ' field count.
                        columnCount = .ColumnCount - 1
                        For i As Integer = 0 To columnCount
                            Dim ColText As String = Parser1(i)
                            ' Each field has this character swapped for a pound sign before it is
                            ' written.
                            ColText = ColText.Replace("�", "£")
                            excelHelper.ActiveSheetSetCellTextRef(row, col2, ColText) : col2 += 1
                        Next
                        ' If a field write throws, the message shows and row is not advanced, so
                        ' the next line overwrites any partly written row.
                        row = row + 1
                    Catch ex As Exception
                        MsgBox("Line " & ex.Message & " is invalid.  Skipping.  File:" & FileName)
                    End Try
                Loop
                importActualFile = True
            Catch ex As Exception
                MsgBox("Error " & ex.Message & " is invalid format.  File:" & FileName & vbCrLf & vbCrLf &
                       "Check fixed file specification in [Setup] and  against the actual file.")
            End Try

        End With
nextFile:
        ' Reached both after the read loop and from the fixed-length guard, so the parser is
        ' disposed on either path.
        Parser1.Dispose()
    End Function

End Class
