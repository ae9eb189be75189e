''' <summary>
''' Applies customisation lines from a settings file in the network directory to the in-memory tag
''' definitions for one type code, and logs each step. processServerSettings stores new settings
''' text in that file. processUserDefineFields later reads it and passes the customTags section to
''' ApplyNewChanges, which sends each EDIT or COPY line to processEDIT or processCOPY. Those methods
''' change or clone zTag entries in templateStructure.tagDefinitions and record results through
''' LogAdd or LogAddError. The log text and error flag are instance fields that build up across
''' calls on the same instance. The log is written to the local working directory and can be opened
''' with LogShow.
''' </summary>
Public Class zServerSettings
    Private LogTxt As String = ""
    ''' <summary>
    ''' Set only by LogAddError, and nothing in this class clears it. Once set, later calls on the
    ''' same instance still take the error path.
    ''' </summary>
    Private HasError As Boolean = False

    Private Const settingsFilename As String = "\ServerSettings.txt"
    Private Const settingsCustomError As String = "\Definitions_CustomErrors.txt"

    Public Function processServerSettings(ByVal NewData As String) As Boolean
        ' Clearing the stored type code lets the error message appear again after new settings are
        ' saved. The sheet design is then flagged as changed.
        Tools.file.WriteTextToFile(settings.NetWorkDirectory & settingsFilename, NewData, -1, -1)
        zServer_SettingsErrorShownForTypeCode = ""
        templateStructControl.ChgSheetDesignContentsHasChanged()
        installation.setCommonNetworkPath(NewData)
    End Function


    ''' <summary>
    ''' Does nothing when the settings file is absent. The type code test is a case-insensitive
    ''' substring search over the whole file, so it only decides whether parsing runs; each line is
    ''' matched exactly later. The log is written whether or not any change was applied.
    ''' </summary>
    Public Function processUserDefineFields(ByVal TypeCode As String)
        If My.Computer.FileSystem.FileExists(settings.NetWorkDirectory & settingsFilename) = True Then
            Dim data As String = ""
            Tools.file.ReadFileToText(settings.NetWorkDirectory & settingsFilename, data)
            LogAdd("============== Settings on Server ================ ")
            LogAdd(data)
            LogAdd(" ============== Applying customised settings " & Now & " ================")
            If InStr(data, UCase(TypeCode), CompareMethod.Text) > 0 Then
                ApplyNewChanges(data, TypeCode)
            End If
            LogWrite()
            If HasError = True Then
                ' The message and log are shown only once in a row for the same type code. They
                ' can show again after a different type code errors or after processServerSettings
                ' runs.
                If zServer_SettingsErrorShownForTypeCode <> UCase(TypeCode) Then
                    zServer_SettingsErrorShownForTypeCode = UCase(TypeCode)
                    If MsgBox("An Error has occurred When setting customised fields." & vbNewLine & vbNewLine & "A log of errors will be shown, And the web page which explains this setup." & vbNewLine & vbNewLine & "PostTrans will work fine, but any customised fields specified may Not function properly until setting issues are resolved.", MsgBoxStyle.Critical, ApplicationName) <> 0 Then
                        LogShow(True)
                    End If
                End If

            End If
        End If

    End Function

    Private Sub ApplyNewChanges(ByVal NewData As String, ByVal TypeCode As String)
        ' Only the customTags section is read. It is split on carriage returns, blank pieces are
        ' dropped, and each piece goes through Tools.Text.StripHidden before the length test.
        Dim sectionData As String = Tools.Tags.HTMLGetSectionFromTag("customTags", NewData, "", 0)
        For Each line As String In sectionData.Split(New String() {Chr(13)}, StringSplitOptions.RemoveEmptyEntries)
            line = Tools.Text.StripHidden(line, 0)
            ' Lines of four characters or fewer are skipped. Appending five pipes makes sure
            ' fields 1 to 5 exist even on short lines: "COPY|" becomes "COPY||||||" and splits
            ' into seven fields, all but the first empty.
            If Len(line) > 4 Then
                line = line & "|||||"

                Dim FieldsToProces() As String = line.Split(New String() {"|"}, StringSplitOptions.None)
                LogAdd("")
                ' Field 1 limits a line to one company. It matches when it equals
                ' acc.CurrentOLECode after upper-casing, is blank, or is ALL.
                If UCase(FieldsToProces(1)) = acc.CurrentOLECode Or FieldsToProces(1) = "" Or UCase(FieldsToProces(1)) = "ALL" Then
                    Select Case UCase(FieldsToProces(0))
                        Case "EDIT"
                            processEDIT(FieldsToProces, line, TypeCode)
                        Case "COPY"
                            processCOPY(FieldsToProces, line, TypeCode)
                        Case Else
                            ' Unknown commands starting with REM are treated as remarks and
                            ' produce no error.
                            If Left(UCase(FieldsToProces(0)), 3) <> "REM" Then
                                LogAddError("ERROR: Line command not recognised '" & FieldsToProces(0) & "'")
                            End If
                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Field 2 is the type code. Fields 3 to 11 give the field name, data type, length, SQL field
    ''' name, short name, description, options, lookup ID and lookup list. The type code is compared
    ''' before the field count, so a short line for another type code only logs "Not:".
    ''' </summary>
    Private Function processEDIT(ByVal FieldsToProces As String(), ByVal line As String, ByVal TypeCode As String)
        setLastPos("", "processEDIT line '" & line & "'")

        Dim XTypeCode As String = Trim(FieldsToProces(2))
        LogAdd("   Line:" & line)
        If UCase(TypeCode) = UCase(XTypeCode) Then
            ' With the five padding pipes, UBound reaches 11 once the original line has six pipes.
            ' For example, "EDIT|ALL|SOP|Field|Text|30|Col" passes, with fields 7 to 11 empty.
            If UBound(FieldsToProces) < 11 Then
                LogAddError("ERROR: EDIT line has too few fields")
                Return Nothing
            End If
            Dim FieldName As String = Trim(FieldsToProces(3))
            Dim dataTypeText As String = Trim(FieldsToProces(4))
            ' Val reads only a leading number, so a size with no leading digits gives 0.
            Dim length As Long = Val(Trim(FieldsToProces(5)))
            Dim Sage200FieldName As String = Trim(FieldsToProces(6))
            Dim [short] As String = Trim(FieldsToProces(7))
            Dim lookupDescription As String = Trim(FieldsToProces(8))
            Dim options As String = Trim(FieldsToProces(9))
            Dim lookupID As String = Trim(FieldsToProces(10))
            Dim lookupList As String = Trim(FieldsToProces(11))

            Dim dataTypeID As Long
            Dim conversionID As Long
            dataTypeID = 0
            ' conversionID is not changed anywhere below, so every EDIT sets ConID to 0.
            conversionID = 0

            Dim targetTag As zTag = templateStructure.tagDefinitions.GetTagByName(FieldName, True)
            If Not IsNothing(targetTag) Then
                ' and the type

                Select Case Left(UCase(dataTypeText), 2)
                    ' Only the first two letters count, so "Date" and "DAT" both give tDate and
                    ' "DO" gives tDouble.
                    Case "DA"
                        dataTypeID = dataType.tDate
                    Case "DO"
                        dataTypeID = dataType.tDouble
                    Case "IN"
                        dataTypeID = dataType.tInteger
                    Case "TE"
                        dataTypeID = dataType.tText
                    Case "YE"
                        dataTypeID = dataType.tYesNo10
                    Case "ME"
                        dataTypeID = dataType.tMemo
                    ' An unrecognised type is logged, but the tag is still updated below with
                    ' DataTypeID 0.
                    Case Else
                        LogAddError("ERROR: DataType not recognised " & dataTypeText)
                End Select

                With targetTag
                    .TextLength = length
                    .ConID = conversionID
                    .DataTypeID = dataTypeID
                    .Description = lookupDescription
                    .SQLName = Sage200FieldName
                    .ShortName = [short]
                    .ConversionList = lookupList
                End With
            Else
                LogAddError("ERROR: Failed to find type '" & FieldName & "'")
                Return Nothing
            End If
            LogAdd("      DataType:" & dataTypeText)
            LogAdd("      Size:" & length)
            LogAdd("      Sage200FieldName:" & Sage200FieldName)
            LogAdd("      ShortName:" & [short])
            LogAdd("      Description:" & lookupDescription)
            ' Options and LookupID go only into the log; no tag property is set from them.
            LogAdd("      Options:" & options)
            LogAdd("      LookupID:" & lookupID)
            LogAdd("      LookupString:" & lookupList)
        Else
            LogAdd("      Not:" & TypeCode)
        End If
    End Function
    ''' <summary>
    ''' Field 3 is the existing field and field 4 the new name. The USER check is a case-insensitive
    ''' match anywhere in the name, and it runs before the type code check. A non-user field
    ''' therefore logs an error even on a line for another type code.
    ''' </summary>
    Private Function processCOPY(ByVal FieldsToProces As String(), ByVal line As String, ByVal TypeCode As String)
        setLastPos("", "processCOPY line '" & line & "'")
        Dim XTypeCode As String = Trim(FieldsToProces(2))
        Dim FieldName As String = Trim(FieldsToProces(3))
        Dim newName As String = Trim(FieldsToProces(4))

        If InStr(FieldName, "USER", CompareMethod.Text) = 0 Then
            LogAddError("ERROR: You can only copy xxUserX fields")
            Return Nothing
        Else
            If UCase(TypeCode) = UCase(XTypeCode) Then
                Dim newTypeName As String = ""


                Dim targetTag As zTag = templateStructure.tagDefinitions.GetTagByName(FieldName, True)
                LogAdd("   Line:" & line)
                If Not IsNothing(targetTag) Then

                    Dim newTagID As Long = 0
                    Dim targetFieldID As Long = 0

                    ' copy the existing field
                    Dim newTag As zTag = targetTag.clone
                    ' get an ID for the new field.
                    newTagID = templateStructure.tagDefinitions.GetNextTagIDinRun(newTag.TagID)
                    With newTag
                        .PostransName = newName
                        .TagID = newTagID
                    End With

                    templateStructure.tagDefinitions.tagList.Add(newTagID, newTag)

                    LogAdd("COPY " & XTypeCode & ":" & FieldName & "->" & newName)
                Else
                    LogAddError("ERROR: Failed to find type '" & FieldName & "' to copy")
                End If
            Else
                LogAdd("      Not:" & TypeCode)
            End If
        End If
    End Function
    ''' <summary>
    ''' Each entry ends with a newline. LogAddError also sets HasError, which triggers the message
    ''' in processUserDefineFields.
    ''' </summary>
    Private Sub LogAdd(ByVal t As String)
        LogTxt = LogTxt & t & vbNewLine
    End Sub
    Private Sub LogAddError(ByVal t As String)
        LogTxt = LogTxt & t & vbNewLine
        HasError = True
    End Sub
    Private Sub LogWrite()
        Tools.file.WriteTextToFile(settings.LocalWokingDirectory & settingsCustomError, LogTxt, -1, -1)
    End Sub
    ''' <summary>
    ''' On Error Resume Next means a failure to open the help page or the log file is ignored.
    ''' Process.Start opens the log with the program the system associates with its file type.
    ''' </summary>
    Public Sub LogShow(showWebPage As Boolean)
        On Error Resume Next
        If showWebPage = True Then
            Tools.Internet.OpenURLInBrowser("http://www.product-help.example/b/id/49/Define-Sage-200-ObjectStore-Builder-customisations")
        End If
        If My.Computer.FileSystem.FileExists(settings.LocalWokingDirectory & settingsCustomError) = True Then
            Process.Start(settings.LocalWokingDirectory & settingsCustomError)
        End If
    End Sub
End Class
