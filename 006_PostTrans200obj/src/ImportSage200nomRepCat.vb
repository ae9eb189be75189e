''' <summary>
''' Imports spreadsheet rows into Sage 200 nominal reporting categories. Import sets the import type
''' and hands control to the inherited top-level routine. ImportRow handles one row: it reads the
''' category code from tag 8 and fetches any existing category with that code. It then either
''' deletes that category, or creates or updates it from the mapped tag columns and saves it.
''' ErrorMessage is carried through every step and handed to LineEnd with the new-record flag.
''' </summary>
Public Class ImportSage200nomRepCat
    Inherits ImportCommon


    Public Sub Import()
        importType = zSage200importType.Sage200nomRepCat

        Import_Static_TopLevel()
    End Sub


    Public Overrides Function ImportRow() As Boolean

        ' Counts the fields assigned from spreadsheet columns.
        Dim ACRecordSaved As Long = 0
        Dim ErrorMessage As String = ""
        ImportRow = False
        Dim ImportRecord As Boolean = False
        Dim newRecord As Boolean = False
        Dim NominalCodeCategory2 As String = ""

        Dim tag As zTag


        ' Tag 8 holds the category code, used both as the lookup key and as Code for a new
        ' category.
        tag = templateStructure.tagDefinitions.GetTagByID(8)
        Dim checkCode = templateStructure.TagRowImportGetString(tag, True, False)

        ' For example, with TextLength 10 and a 12-character code the message is built, but the
        ' row only stops when extractStopOnAndReportAnyErrors returns True; otherwise the long
        ' code is still used.
        If Len(checkCode) > tag.TextLength Then
            ErrorMessage = "Nominal code cannot not be longer than " & tag.TextLength
            If templateStructure.extractStopOnAndReportAnyErrors(ErrorMessage, tag.TagID) Then
                GoTo WriteLineEnd
            End If
        End If
        Dim lookUP = checkCode

        setLastPos(ProcName & ":Find record " & lookUP, "")

        ' Nothing here means no category has this code, which decides between create and update
        ' below.
        Dim Category As Sage.Accounting.NominalLedger.NominalCategory = Sage.Accounting.NominalLedger.NominalCategoryFactory.Factory.FetchWithNominalCategoryCode(checkCode)


        ' The delete branch never reaches Update or LineEnd. It returns True after handling, or
        ' False if warnAboutDeletion refuses.
        If (templateStructure.RowGetShouldDelete()) Then

            setLastPos(ProcName & ":Delete record " & lookUP, "")

            If Not templateStructure.warnAboutDeletion(0) Then
                Exit Function
            End If

            If Not IsNothing(Category) Then

                Try

                    ' A refused delete writes Delete_Record's message into extract tag 1. An
                    ' exception only goes to debug output and changes no counter.
                    If (Delete_Record(Category, ErrorMessage) = True) Then

                        deleteRow.deletedRow(0, 0)
                        Count_Delete += 1
                    Else
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ErrorMessage, True)
                    End If
                Catch e As Exception
                    Debug.WriteLine(e.Message)
                    'In case they stay on the form and hit error you see the message here.
                End Try

            Else
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
            End If
            Return True
        End If

        ' An existing category keeps its code; only a new one gets Code set from the row.
        If Not IsNothing(Category) Then

        Else
            newRecord = True
            Category = Sage.Accounting.NominalLedger.NominalCategoryFactory.Factory.CreateNew
            Category.Code = checkCode

        End If


        setLastPos(ProcName & " : Initialisation Do Tags ", "")


        ' Tags mapped to a column and not read-only are read and may be written. Unmapped tags
        ' only supply defaults, and only for new records.
        For Each ptag As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            tag = ptag.Value

            If (runningOnDevMachine) Then

                If tag.STOPcode Then
                    System.Diagnostics.Debugger.Break()
                End If

            End If

            If tag.ExcelColumnNo > 0 Then
                If (tag.ReadOnlyValue = False) Then

                    setLastPos(ProcName & ":Get value record " & lookUP, "")

                    If (runningOnDevMachine) Then

                        If tag.STOPcode Then
                            System.Diagnostics.Debugger.Break()
                        End If

                    End If
                    Dim tImpValue = templateStructure.TagRowImportGet(ptag.Value, newRecord, False, True, False, True)


                    Dim CheckString As Boolean = False

                    If tag.ProcessManuallyImport = True Then
                        setLastPos(ProcName & ":Get value record " & lookUP & " " & tag.PostransName & " = " & tag.SQLName, "X")
                        If (runningOnDevMachine) Then

                            If tag.STOPcode Then
                                System.Diagnostics.Debugger.Break()
                            End If

                        End If

                        ' This Select has only Case Else, so manually processed tags are read but
                        ' not written to the category.
                        Select Case (ptag.Value.TagID)


                            Case Else

                        End Select

                    Else
                        setAutoImportErrorMessage(ptag.Value)
                        Dim tagID As Long = ptag.Value.TagID

                        Select Case tag.ConID
                            ' Tags with a ConID above zero must pass accLookup.validate. A failure
                            ' exits with ImportRow False, skipping Update and LineEnd.
                            Case Is > 0

                                If Not (accLookup.validate(ptag.Value)) Then

                                    Exit Function

                                End If

                        End Select

                        CheckString = True

                    End If

                    If CheckString = True Then

                        ' Records which assignment is being made, so a failure on the next line
                        ' can be traced.
                        LastErrorPosition2 = "Setting PostTrans tag '" & tag.PostransName & "' which is defined as Sage 200 fieldname '" & tag.SQLName & "' = " & tImpValue

                        Category.Fields(tag.SQLName).Value = tImpValue
                        ACRecordSaved += 1

                    End If


                    ' Checked after every mapped tag, so a reported error can stop the row before
                    ' saving.
                    If templateStructure.extractStopOnAndReportAnyErrors(ErrorMessage, tag.TagID) Then
                        GoTo WriteLineEnd
                    End If

                End If
            Else

                'set default value


                If newRecord Then

                    If tag.DefaultValue <> "" Then
                        setLastPos(ProcName & " : Set default value " & lookUP & " " & tag.PostransName & " = " & tag.DefaultValue, "X")

                        ' Existing records are left untouched for unmapped tags.
                        Category.Fields(tag.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(ptag.Value)
                    End If

                End If

            End If


            tag = Nothing
        Next

        ' Runs after all tags are applied and before the category is saved.
        templateStructure.RowImportEndProcess()


        setLastPos(ProcName & " : End of process", "X")

        Try

            ' A failed save does not throw out of here. Its message goes to LineEnd, and ImportRow
            ' is still set True.
            Category.Update()

        Catch ex As Exception

            ErrorMessage = "The " & TableName & " could not be written. " & ex.Message

        End Try


        ImportRow = True

WriteLineEnd:
        ' Reached both normally and through the GoTo jumps, so every row that gets past validation
        ' is finished here.
        LineEnd(ErrorMessage, newRecord)


    End Function


End Class
