' Loads tag definitions for one type code from an XML file and answers questions about them while
' a template worksheet is designed or filled. ReadAllTagsFromDB must run first: it rebuilds
' tagList, keyed by TagID, and PointerToTagsByName, and records summary values such as the EOF
' tag, the primary key tag, the sort-column tags and the user-defined ID bands. The lookup methods
' then find tags by ID, by name or by their ExcelColumnNo. A tag counts as mapped only while
' ExcelColumnNo is above zero, and ResetTagColumns sets it back to zero for every tag. The
' design-window methods fill list boxes from tagList, show details for the selected item, and
' write chosen tags into the active sheet.
Imports System.Windows.Forms

Public Class zTags
    ''' <summary>
    ''' Holds the TagID of the tag whose EOF element is nonzero, with that tag's SQLName and numeric
    ''' DataTypeID (stored as text) in the two fields below it. If several tags carry the flag, the
    ''' last one read wins after a warning.
    ''' </summary>
    Public EOFTagNumberID As Long
    Public EOFTagNumberDataType As String
    Public EOFSQLName As String = ""
    ''' <summary>
    ''' Set like the EOF fields: holds the TagID and SQLName of the last tag read whose
    ''' SQLPrimaryKey element is nonzero.
    ''' </summary>
    Public PrimaryKeyID As Long
    Public PrimaryKeyName As String = ""

    ''' <summary>
    ''' These six fields hold TagIDs, not sheet column numbers, and 0 means no sort key.
    ''' ReadAllTagsFromDB sets them from each tag's ColumnsSOrt code.
    ''' </summary>
    Public sortColumnBeforeImport1 As Long = 0
    Public sortColumnBeforeImport2 As Long = 0
    Public sortColumnBeforeImport3 As Long = 0
    Public sortColumnAfterExtract1 As Long = 0
    Public sortColumnAfterExtract2 As Long = 0
    Public sortColumnAfterExtract3 As Long = 0
    ''' <summary>
    ''' Sort order 1 is the default and a negative ColumnsSOrt code sets it to 2. ReadAllTagsFromDB
    ''' puts all three back to 1 before reading.
    ''' </summary>
    Public sortColumn1SortOrder As Long = 1
    Public sortColumn2SortOrder As Long = 1
    Public sortColumn3SortOrder As Long = 1

    ''' <summary>
    ''' Highest TagID seen among tags that passed the version check. ReadAllTagsFromDB raises it but
    ''' never lowers or resets it, so it keeps the maximum across reloads.
    ''' </summary>
    Public tagListTop As Long = 0
    ''' <summary>
    ''' Keyed by TagID. When an ID appears twice in the file, the first tag read keeps the slot.
    ''' </summary>
    Public tagList As New Dictionary(Of Long, zTag)


    ''' <summary>
    ''' Declared with upper bound 5, so indexes 0 to 5 exist. Only 1 to 5 are used. Band n covers
    ''' the 1000 IDs that start at 1,000,000 + (n - 1) * 100,000.
    ''' </summary>
    Public userDefineTagBandStart(5) As Long
    Public userDefineTagBandEnd(5) As Long

    ''' <summary>
    ''' Maps PostransName to TagID using the dictionary's default, case-sensitive comparison. It
    ''' only holds names of tags that were actually added to tagList.
    ''' </summary>
    Public PointerToTagsByName As New Dictionary(Of String, Long)
    '-------------------------------------------------------------------------------
    Public Sub ReadAllTagsFromDB(ByVal TypeCode As String)

        ' With Resume Next, any statement that fails is skipped and reading goes on. For example,
        ' if a child element is missing, SelectSingleNode returns Nothing and the .InnerText
        ' access fails, so that property keeps its default.
        On Error Resume Next


        ' LastErrorPosition2 is overwritten as reading progresses so an error report can show the
        ' stage and tag reached. The Catch block in DesignWindowInsertTagsSelected includes it in
        ' its message.
        LastErrorPosition2 = "init 1"


        ' Both dictionaries are emptied first, so each call fully replaces the previous load
        ' rather than merging with it.
        tagList.Clear()
        PointerToTagsByName.Clear()

        ' These flags only exist to warn when a flag meant for a single tag appears on a second
        ' tag in the same file.
        Dim foundEOF As Boolean = False
        Dim foundPrimaryKey As Boolean = False
        Dim foundDelete As Boolean = False
        Dim DeleteTagNumberID As Long = 0

        Me.sortColumnAfterExtract1 = 0
        Me.sortColumnAfterExtract2 = 0
        Me.sortColumnAfterExtract3 = 0
        sortColumn1SortOrder = 1
        sortColumn2SortOrder = 1
        sortColumn3SortOrder = 1
        Me.sortColumnBeforeImport1 = 0
        Me.sortColumnBeforeImport2 = 0
        Me.sortColumnBeforeImport3 = 0

        ' All five bands are zeroed here before the file is read.
        Me.userDefineTagBandStart(1) = 0
        Me.userDefineTagBandStart(2) = 0
        Me.userDefineTagBandStart(3) = 0
        Me.userDefineTagBandStart(4) = 0
        Me.userDefineTagBandStart(5) = 0
        Me.userDefineTagBandEnd(1) = 0
        Me.userDefineTagBandEnd(2) = 0
        Me.userDefineTagBandEnd(3) = 0
        Me.userDefineTagBandEnd(4) = 0
        Me.userDefineTagBandEnd(5) = 0

        ' PrimaryKeyID, PrimaryKeyName, EOFTagNumberID, EOFSQLName and EOFTagNumberDataType are
        ' reset here. A file without those flags leaves them empty.
        Me.PrimaryKeyID = 0
        Me.PrimaryKeyName = ""
        Me.EOFTagNumberID = 0
        Me.EOFSQLName = ""
        Me.EOFTagNumberDataType = ""
        ' The Ctrl state is read once for the whole load. While Ctrl is held, the Hide element of
        ' non-heading tags is ignored, so those tags stay visible. Heading tags still read Hide.
        Dim modifierIsDown As Boolean = My.Computer.Keyboard.CtrlKeyDown


        '----
        LastErrorPosition2 = "ReadAllTagsFromDB Stage 1 " & TypeCode & " no file"

        ' For example, a TypeCode of ABC gives LocalTagsDirectory followed by \ABC.xml.
        Dim filePath1 As String = Globals.settings.LocalTagsDirectory & "\" & TypeCode & ".xml"
        Dim xmlNameSpace As String = "zzzExportTags"

        'load User Defined Tags
        Dim rowCount As Long = 0
        Dim xmlline As String = ""
        Dim xmlDocs As New Xml.XmlDocument
        xmlDocs.Load(filePath1)
        Dim nodes As Xml.XmlNodeList
        ' Each element of this name directly under the dataroot root element describes one tag.
        nodes = xmlDocs.DocumentElement.SelectNodes("/dataroot/" & xmlNameSpace)

        '---READ ALL USER DEFINED FIELDS--

        Dim xmlline1 As String = ""
        Dim xmlline2 As String = ""
        Dim xmlline3 As String = ""

        Dim isS200 As Boolean = False
        ' UCase makes the type-code test case-insensitive. The flag only switches the CRC
        ' inclusion rule further down.
        If UCase(TypeCode) = "SAGE200TRANS" Then isS200 = True


        LastErrorPosition2 = "ReadAllTagsFromDB Stage 2 " & TypeCode & " no file"


        For Each nodeElement As Xml.XmlNode In nodes

            ' Tags whose Version is above settings.AccountsAppVersion are skipped entirely: they
            ' are not added, do not raise tagListTop and set no flags. For example, Version 5 is
            ' skipped when AccountsAppVersion is 4.
            Dim lineVersion As Long = Val(nodeElement.SelectSingleNode("Version").InnerText)  'get the version number of this tag
            If lineVersion <= settings.AccountsAppVersion Then
                'Start with Tag ID
                Dim lineTagNo As Long = Val(nodeElement.SelectSingleNode("TagID").InnerText)
                Dim lineTagName As String = ""

                Dim lineTag As New zTag
                With lineTag
                    .TagID = lineTagNo

                    ' tagListTop is raised before the duplicate-ID check, so a duplicate ID still
                    ' counts here.
                    If lineTagNo > tagListTop Then
                        tagListTop = lineTagNo
                    End If


                    'Sorting code has to be before DOCTEXT processing of tags due to Cell comments for the tags including the Sort Column numbers!!

                    LastErrorPosition2 = "Adding PostTrans Tag;" + lineTagName + " processing DisplayOrder"

                    ' CLng fails on non-numeric text. Under Resume Next the assignment is skipped
                    ' and DisplayOrder keeps its default.
                    .DisplayOrder = CLng(nodeElement.SelectSingleNode("DisplayOrder").InnerText)

                    LastErrorPosition2 = "ReadAllTagsFromDB Stage 1 " & TypeCode & " TAGID:" & lineTagNo

                    ' DataTypeID decides which branch follows: heading tags read only a handful of
                    ' flags, and all other tags read the full element set.
                    .DataTypeID = CInt(nodeElement.SelectSingleNode("DataTypeID").InnerText)
                    lineTagName = nodeElement.SelectSingleNode("PostransName").InnerText
                    .PostransName = lineTagName

                    LastErrorPosition2 = "Adding PostTrans Tag;" + lineTagName + " processing"

                    If (.DataTypeID <> dataType.tHeading) Then

                        .TextLength = Val(nodeElement.SelectSingleNode("TextLength").InnerText)
                        ' Memo tags always get length 999999, whatever the file says.
                        If .DataTypeID = dataType.tMemo Then .TextLength = 999999

                        If Not Val(nodeElement.SelectSingleNode("ReadOnlyValue").InnerText) = 0 Then .ReadOnlyValue = True

                        ' Starts false for each tag. Only the rule below can switch it on.
                        .includeCRCcalc = False


                        '----when processing 200 templates do not calcualte CRC on SQLName being blank.
                        '       flags will need to be received from MS200
                        .SQLName = nodeElement.SelectSingleNode("SQLName").InnerText
                        .ModuleCode = nodeElement.SelectSingleNode("Module").InnerText
                        ' CRC inclusion rule. For the type code marked by isS200, a tag is
                        ' included when ModuleCode contains U and the tag is not read-only. For
                        ' other codes, it needs a non-blank SQLName from the file and no read-only
                        ' flag. Example: ModuleCode RU with ReadOnlyValue 0 is included under the
                        ' first rule.
                        If isS200 Then

                            If .ModuleCode.Contains("U") Then
                                If Not .ReadOnlyValue Then
                                    .includeCRCcalc = True
                                End If
                            End If

                        Else
                            If .SQLName <> "" Then
                                If Not .ReadOnlyValue Then
                                    .includeCRCcalc = True
                                End If
                            End If
                        End If



                        ' The default SQLName is applied after the CRC decision, so a tag that
                        ' only gets its SQLName here does not qualify for CRC under the non-isS200
                        ' rule. IDs of 1,000,000 and above keep a blank SQLName, and that also
                        ' keeps them out of the band tracking below.
                        If .SQLName = "" And lineTagNo < 1000000 Then .SQLName = lineTagName

                        .CellComment = nodeElement.SelectSingleNode("CellComment").InnerText
                        .CellCommentWebSite = nodeElement.SelectSingleNode("CellCommentWebSite").InnerText
                        .Description = nodeElement.SelectSingleNode("Description").InnerText
                        .ShortName = nodeElement.SelectSingleNode("ShortName").InnerText
                        .ConversionList = nodeElement.SelectSingleNode("ConversionList").InnerText

                        .ConID = CInt(nodeElement.SelectSingleNode("ConID").InnerText)

                        .SearchWords = nodeElement.SelectSingleNode("SearchWords").InnerText

                        ' Yes/No data types override ConID and ConversionList from the file. For
                        ' example, ShortName Paid gives the list Paid,YES,NO.
                        If .DataTypeID = dataType.tYesNo10 Or .DataTypeID = dataType.tYesNoTF Or .DataTypeID = dataType.tYesNo_10 Then
                            .ConID = zTag.conversionType.SimpleListBLANKboolean
                            .ConversionList = .ShortName & ",YES,NO"
                        End If

                        Dim tmpP As String = nodeElement.SelectSingleNode("ExtraOptions").InnerText
                        ' Options are matched as comma-bracketed tokens, so the value needs commas
                        ' on both sides. For example, ,SHRINK,RJ, sets both flags, while SHRINK
                        ' alone sets neither.
                        If Len(tmpP) > 2 Then
                            If InStr(tmpP, ",SHRINK,") > 0 Then .whenInsertShrinkToFit = True
                            If InStr(tmpP, ",RJ,") > 0 Then .whenInsertRightJustify = True

                        End If


                        If Not Val(nodeElement.SelectSingleNode("Required").InnerText) = 0 Then .Required = True

                        ' A second EOF tag raises a message but still overwrites the stored ID,
                        ' SQLName and type, so the last EOF tag in the file wins.
                        If Not Val(nodeElement.SelectSingleNode("EOF").InnerText) = 0 Then
                            .EOF = True

                            If foundEOF Then
                                MsgBox("Two EOF flags set! first " + CStr(EOFTagNumberID) + " and then " + CStr(lineTagNo))
                            End If

                            EOFTagNumberID = lineTagNo
                            EOFSQLName = .SQLName
                            EOFTagNumberDataType = CStr(.DataTypeID)

                            foundEOF = True
                        End If

                        ' This runs after the Yes/No override, so the ConID tested here is the
                        ' final one for that tag.
                        If .ConID > 0 Then
                            .RemoveCodeAtStart = True
                        End If

                        ' Follows the same pattern as EOF: a second primary-key tag raises a
                        ' message, the last one read is kept in PrimaryKeyID and PrimaryKeyName,
                        ' and each flagged tag keeps SQLPrimaryKey = True.
                        If Not Val(nodeElement.SelectSingleNode("SQLPrimaryKey").InnerText) = 0 Then

                            If foundPrimaryKey Then
                                MsgBox("Two Primary flags set! first " + CStr(PrimaryKeyID) + " and then " + CStr(lineTagNo))
                            End If

                            .SQLPrimaryKey = True
                            PrimaryKeyID = lineTagNo
                            PrimaryKeyName = .SQLName

                            foundPrimaryKey = True
                        End If


                        If Not Val(nodeElement.SelectSingleNode("DontClear").InnerText) = 0 Then .DontClear = True

                        If Not Val(nodeElement.SelectSingleNode("SQLWhere").InnerText) = 0 Then .SQLWhere = True


                        If Not Val(nodeElement.SelectSingleNode("HeaderTab").InnerText) = 0 Then
                            .HeaderTab = True
                        End If
                        If Not Val(nodeElement.SelectSingleNode("HeaderOnly").InnerText) = 0 Then
                            .HeaderOnly = True
                        End If

                        ' Text-type tags are always formatted as text, even when the FormatAsText
                        ' element is 0.
                        If Not Val(nodeElement.SelectSingleNode("FormatAsText").InnerText) = 0 Or .DataTypeID = dataType.tText Then
                            .FormatAsText = True
                        End If

                        If Not Val(nodeElement.SelectSingleNode("Tab3").InnerText) = 0 Then .Tab3 = True


                        If Not Val(nodeElement.SelectSingleNode("Tab4").InnerText) = 0 Then
                            .Tab4 = True
                        End If

                        If Not Val(nodeElement.SelectSingleNode("ProVersion").InnerText) = 0 Then .ProVersion = True

                        If Not Val(nodeElement.SelectSingleNode("ProcessManuallyImport").InnerText) = 0 Then .ProcessManuallyImport = True

                        If Not Val(nodeElement.SelectSingleNode("ProcessManuallyExtract").InnerText) = 0 Then .ProcessManuallyExtract = True


                        If Not Val(nodeElement.SelectSingleNode("DetectCellChange").InnerText) = 0 Then .DetectCellChange = True

                        If Not Val(nodeElement.SelectSingleNode("Eval").InnerText) = 0 Then .Eval = True


                        ' Hide is only taken from the file when Ctrl was up at the start of the
                        ' load.
                        If modifierIsDown = False Then
                            If Not Val(nodeElement.SelectSingleNode("Hide").InnerText) = 0 Then .Hide = True
                        End If


                        If Not Val(nodeElement.SelectSingleNode("IsARelated").InnerText) = 0 Then .IsARelated = True

                        If Not Val(nodeElement.SelectSingleNode("NoWordWrapCell").InnerText) = 0 Then .NoWordWrapCell = True

                        .DefaultValue = nodeElement.SelectSingleNode("DefaultValue").InnerText

                        .OP = nodeElement.SelectSingleNode("OP").InnerText

                        If Not Val(nodeElement.SelectSingleNode("DontAutoSize").InnerText) = 0 Then .DontAutoSize = True

                        ' DeleteTagNumberID is local and is only used in the duplicate warning.
                        ' Every flagged tag keeps DeleteFlg = True.
                        If Not Val(nodeElement.SelectSingleNode("DeleteFlg").InnerText) = 0 Then

                            If foundDelete Then
                                MsgBox("Two Delete flags set! first " + CStr(DeleteTagNumberID) + " and then " + CStr(lineTagNo))
                            End If

                            DeleteTagNumberID = lineTagNo
                            .DeleteFlg = True

                            foundDelete = True
                        End If

                        ' DesignWindowInsertTagsSelected reads this value: the tag is not inserted
                        ' if this TagID appeared earlier in the same insertion list.
                        .DonInsertIfTagID = CLng(nodeElement.SelectSingleNode("DonInsertIfTagID").InnerText)

                        .LookupAssociated = nodeElement.SelectSingleNode("LookupAssociated").InnerText
                        .CRCGroup = CLng(nodeElement.SelectSingleNode("CRCGroup").InnerText)


                        ' These two elements are optional. The IsNothing check leaves the
                        ' properties at their defaults when the element is absent, without relying
                        ' on Resume Next.
                        Dim tmpNode As Object = nodeElement.SelectSingleNode("relatedLookup")
                        If Not IsNothing(tmpNode) Then .relatedLookup = tmpNode.InnerText

                        tmpNode = nodeElement.SelectSingleNode("relatedLookupComment")
                        If Not IsNothing(tmpNode) Then .relatedLookupComment = tmpNode.InnerText


                        ' The STOP element is read only on a machine where runningOnDevMachine is
                        ' true.
                        If runningOnDevMachine Then
                            If Not Val(nodeElement.SelectSingleNode("STOP").InnerText) = 0 Then .STOPcode = True
                        End If

                        ' ColumnsSOrt codes 1 to 3 set the after-extract sort keys and 11 to 13
                        ' set the before-import keys. Codes -1 to -3 set the after-extract key
                        ' with sort order 2. For example, -2 gives sortColumnAfterExtract2 = this
                        ' TagID and sortColumn2SortOrder = 2. Any other value is ignored, and a
                        ' later tag with the same code overwrites an earlier one. A tag without
                        ' ColumnsSOrt has code 0, not the code of the tag read before it.
                        Dim lineCellSort As Long = 0
                        lineCellSort = Val(nodeElement.SelectSingleNode("ColumnsSOrt").InnerText)
                        If lineCellSort <> 0 Then
                            If lineCellSort = 1 Then sortColumnAfterExtract1 = lineTagNo
                            If lineCellSort = 2 Then sortColumnAfterExtract2 = lineTagNo
                            If lineCellSort = 3 Then sortColumnAfterExtract3 = lineTagNo
                            If lineCellSort = 11 Then sortColumnBeforeImport1 = lineTagNo
                            If lineCellSort = 12 Then sortColumnBeforeImport2 = lineTagNo
                            If lineCellSort = 13 Then sortColumnBeforeImport3 = lineTagNo
                            If lineCellSort = -1 Then
                                sortColumnAfterExtract1 = lineTagNo
                                sortColumn1SortOrder = 2
                            End If
                            If lineCellSort = -2 Then
                                sortColumnAfterExtract2 = lineTagNo
                                sortColumn2SortOrder = 2
                            End If
                            If lineCellSort = -3 Then
                                sortColumnAfterExtract3 = lineTagNo
                                sortColumn3SortOrder = 2
                            End If

                        End If


                        ' Band tracking for user-defined IDs that have a SQLName. Each of the five
                        ' bands records its base ID as Start and its highest ID seen as End. For
                        ' example, IDs 1100003 and 1100010 give Start(2) = 1100000 and End(2) =
                        ' 1100010. IDs such as 1,050,000, which lie between bands, update nothing.
                        Dim bottomID As Long = 1000000
                        If lineTagNo >= bottomID Then
                            If .SQLName <> "" Then
                                If lineTagNo >= bottomID And lineTagNo < bottomID + 1000 Then
                                    If userDefineTagBandStart(1) = 0 Then
                                        userDefineTagBandStart(1) = bottomID
                                    End If
                                    If lineTagNo > userDefineTagBandEnd(1) Then
                                        userDefineTagBandEnd(1) = lineTagNo
                                    End If
                                End If

                                bottomID = 1100000
                                If lineTagNo >= bottomID And lineTagNo < bottomID + 1000 Then
                                    If userDefineTagBandStart(2) = 0 Then
                                        userDefineTagBandStart(2) = bottomID
                                    End If
                                    If lineTagNo > userDefineTagBandEnd(2) Then
                                        userDefineTagBandEnd(2) = lineTagNo
                                    End If
                                End If
                                bottomID = 1200000
                                If lineTagNo >= bottomID And lineTagNo < bottomID + 1000 Then
                                    If userDefineTagBandStart(3) = 0 Then
                                        userDefineTagBandStart(3) = bottomID
                                    End If
                                    If lineTagNo > userDefineTagBandEnd(3) Then
                                        userDefineTagBandEnd(3) = lineTagNo
                                    End If
                                End If
                                bottomID = 1300000
                                If lineTagNo >= bottomID And lineTagNo < bottomID + 1000 Then
                                    If userDefineTagBandStart(4) = 0 Then
                                        userDefineTagBandStart(4) = bottomID
                                    End If
                                    If lineTagNo > userDefineTagBandEnd(4) Then
                                        userDefineTagBandEnd(4) = lineTagNo
                                    End If
                                End If
                                bottomID = 1400000
                                If lineTagNo >= bottomID And lineTagNo < bottomID + 1000 Then
                                    If userDefineTagBandStart(5) = 0 Then
                                        userDefineTagBandStart(5) = bottomID
                                    End If
                                    If lineTagNo > userDefineTagBandEnd(5) Then
                                        userDefineTagBandEnd(5) = lineTagNo
                                    End If
                                End If
                            End If
                        End If


                    Else

                        ' Heading tags are always marked for manual import. They read only the
                        ' tab, related and hide flags, and Hide is read here even when Ctrl is
                        ' held.
                        .ProcessManuallyImport = True
                        If Not Val(nodeElement.SelectSingleNode("Tab3").InnerText) = 0 Then .Tab3 = True
                        If Not Val(nodeElement.SelectSingleNode("Tab4").InnerText) = 0 Then .Tab4 = True

                        If Not Val(nodeElement.SelectSingleNode("HeaderTab").InnerText) = 0 Then .HeaderTab = True

                        If Not Val(nodeElement.SelectSingleNode("IsARelated").InnerText) = 0 Then .IsARelated = True

                        If Not Val(nodeElement.SelectSingleNode("Hide").InnerText) = 0 Then .Hide = True

                    End If

                    ' Read for headings and other tags alike. GetDevNotesIfNeedBe lists it.
                    .DevNote = nodeElement.SelectSingleNode("DevNote").InnerText


                End With
                LastErrorPosition2 = "Adding PostTrans Tag;" + lineTagName + " cannot have duplicates"

                ' A tag with a duplicate ID is dropped with a message and its name is not
                ' registered. The EOF, primary key, sort and band values it set above have already
                ' taken effect.
                If tagList.ContainsKey(lineTagNo) Then
                    MsgBox("Tag " & lineTag.PostransName & " ID " & lineTagNo & " already exists, this will be ignored. (Duplicate ID error)", MsgBoxStyle.Critical, ApplicationName)
                Else
                    tagList.Add(lineTagNo, lineTag)

                    ' When the name is a duplicate, the tag stays in tagList under its own ID, but
                    ' exact name lookups keep returning the first tag with that name.
                    If PointerToTagsByName.ContainsKey(lineTagName) Then
                        MsgBox("Tag name '" & lineTag.PostransName & "' already exists, this will be ignored. (Duplicate PostransName error)", MsgBoxStyle.Critical, ApplicationName)
                    Else
                        PointerToTagsByName.Add(lineTagName, lineTagNo)
                    End If
                End If
            End If
        Next

        ' This call runs once, after every node has been read, and receives the same TypeCode.
        Dim SS As New zServerSettings
        SS.processUserDefineFields(TypeCode)
        SS = Nothing


        ' Runs last, so its TextLength values replace whatever the file set.
        If settings.AccountsAppID = "50" Then ReadAllTagsFromDB_Sage50_AfterUpgrade(TypeCode)

    End Sub
    ''' <summary>
    ''' Sets fixed TextLength values on specific TagIDs according to the type code passed in,
    ''' compared case-insensitively. ReadAllTagsFromDB passes its own TypeCode. The code assumes tag
    ''' 7, or tags 6 and 21, are loaded for the matching codes, because GetTagByID returns Nothing
    ''' for an unknown ID.
    ''' </summary>
    Public Sub ReadAllTagsFromDB_Sage50_AfterUpgrade(ByVal LastA1CellValue As String)
        'unfortunately some changes have to be overidden after upgrade due to previous
        'corrections in the DB.   This will be used for changes between SAGE50 upgrade
        'correct at Build close Sept 2021...

        Select Case UCase(LastA1CellValue)
            Case "SAGE50TRANSADJ", "SAGE50TRANS"

                GetTagByID(7).TextLength = 120

            Case "SAGE50PROD"

                GetTagByID(6).TextLength = 120
                GetTagByID(21).TextLength = 60

        End Select

    End Sub

    ''' <summary>
    ''' Auto-fits the sheet column of every mapped tag unless the tag has DontAutoSize. It walks
    ''' templateStructure.tagDefinitions.tagList rather than this instance's own list.
    ''' </summary>
    Public Sub ResizeAllExtractedColumns()

        For Each tagKVP As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            With tagKVP.Value
                If .ExcelColumnNo > 0 And .DontAutoSize = False Then
                    excelHelper.ActiveSheetColAutoFit(.ExcelColumnLetter)
                End If

            End With

        Next

    End Sub
    ''' <summary>
    ''' Returns template with _x_ replaced by the column letter of the first mapped tag whose
    ''' PostransName equals name, compared case-sensitively. For example, a tag in column D gives "
    ''' (column D)". An unknown or unmapped name returns templateIfNotFound.
    ''' </summary>
    Public Function getTagExcelColumnTextByPostTransName(name As String, Optional template As String = " (column _x_)", Optional templateIfNotFound As String = " (not in any columns)") As String
        For Each kvpTag As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
            With kvpTag.Value
                If .ExcelColumnNo > 0 And name = kvpTag.Value.PostransName Then Return template.Replace("_x_", kvpTag.Value.ExcelColumnLetter)
            End With
        Next
        Return templateIfNotFound
    End Function
    ''' <summary>
    ''' Returns True, after showing a summary window that lists every mapped tag flagged ProVersion,
    ''' when isProVersion is False and the demo company is not in use. In every other case,
    ''' including when no PRO tag is mapped, it returns False and shows nothing. Callers use True as
    ''' the signal to stop.
    ''' </summary>
    Public Function stopAndDisplayIfPROtags(ByVal isProVersion As Boolean) As Boolean
        ' Displayed a graceful message stope rest of activity of another window...


        stopAndDisplayIfPROtags = False

        If Not isProVersion And Not registration.IsUseingDemoCompany Then

            Dim ProListOfTagsMapped As String = ""
            For Each kvpTag As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
                With kvpTag.Value

                    If .ExcelColumnNo > 0 Then
                        ' Each entry is an HTML line, for example "TagName in column F<br>".
                        If .ProVersion Then ProListOfTagsMapped = ProListOfTagsMapped & .PostransName & " in column " & .ExcelColumnLetter & "<br>"
                    End If

                End With

            Next

            'Check is any rules are attempting to setup Excel sheet in invalid way...
            If ProListOfTagsMapped <> "" Then

                Dim ProListOfTagsMappedTxt As String = "PRO Tags being used"
                Dim msg = ""
                msg &= "<b>Your template contains the following PRO tags but you do not have the PRO License.</b><br>"
                msg &= "Either:<br>"

                msg &= "_Delete these tags.<br>"
                msg &= "_Simply open [Setup] window, press [Manage online account] and upgrade license.<br><br>"
                ' Each underscore becomes five non-breaking spaces to indent the two option lines.
                ' The tag list is appended after this replace, so underscores in tag names stay as
                ' they are.
                msg = msg.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                msg &= ProListOfTagsMapped

                ' The window is set up with the cancel controls hidden, a blank proceed caption
                ' and no "don't show again" option.
                Dim settingsSDO As New zWindowManager.SummaryDisplayOptionsClass
                settingsSDO.HideCancelALLBut = True
                settingsSDO.hideCancelAndAgainTick = True
                settingsSDO.ProceedButtonText = ""
                settingsSDO.InpDontShowAgain = False

                windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, ProListOfTagsMappedTxt, msg, settingsSDO)


                stopAndDisplayIfPROtags = True
            Else

            End If
        Else

        End If

    End Function
    ''' <summary>
    ''' Finds the highest TagID strictly above CurrentTagID and below CurrentTagID + 1000, and
    ''' returns it plus one. If there is none, it returns CurrentTagID + 1. For example, 1100000
    ''' with tags 1100003 and 1100010 present gives 1100011. Gaps below the highest ID are not
    ''' reused.
    ''' </summary>
    Public Function GetNextTagIDinRun(ByVal CurrentTagID As Long) As Long
        Dim tmp As Long = CurrentTagID

        For Each T In Me.tagList
            If T.Value.TagID > CurrentTagID And T.Value.TagID < CurrentTagID + 1000 Then
                If T.Value.TagID > tmp Then tmp = T.Value.TagID
            End If

        Next

        tmp += 1

        GetNextTagIDinRun = tmp

    End Function
    ''' <summary>
    ''' Tries the exact name first through PointerToTagsByName. Only if that misses and
    ''' caseInsentitive is True does it scan tagList, comparing upper-cased names, and return the
    ''' first match in dictionary order. It returns Nothing when no tag is found.
    ''' </summary>
    Public Function GetTagByName(ByVal Name As String, Optional ByVal caseInsentitive As Boolean = False) As zTag


        Dim tagID As Long = 0
        GetTagByName = Nothing

        If PointerToTagsByName.ContainsKey(Name) Then

            tagID = PointerToTagsByName(Name)
            GetTagByName = tagList(tagID)
        Else

            If caseInsentitive Then
                For Each tagKVP As KeyValuePair(Of Long, zTag) In tagList
                    With tagKVP.Value
                        If UCase(.PostransName) = UCase(Name) Then
                            Return tagKVP.Value
                        End If
                    End With

                Next
            End If
        End If

    End Function
    ''' <summary>
    ''' Returns Nothing for an ID that is not loaded, so callers that use the result straight away
    ''' need the ID to exist.
    ''' </summary>
    Public Function GetTagByID(ByVal ID As Long) As zTag

        If tagList.ContainsKey(ID) Then
            Return tagList.Item(ID)
        End If
        GetTagByID = Nothing

    End Function
    ''' <summary>
    ''' True only when the tag exists and ExcelColumnNo is above 0. An unknown ID gives False.
    ''' </summary>
    Public Function IsTagIDMapped(ByVal TagID As Long) As Boolean

        Dim tmp As Boolean = False
        If tagList.ContainsKey(TagID) Then
            tmp = tagList(TagID).ExcelColumnNo > 0
        Else

        End If

        IsTagIDMapped = tmp

    End Function
    ''' <summary>
    ''' Returns 0 both for an unknown TagID and for a tag not placed in any column.
    ''' </summary>
    Public Function GetTagColumnByID(ByVal TagID As Long) As Long

        Dim tmp As Long = 0
        If tagList.ContainsKey(TagID) Then
            tmp = tagList(TagID).ExcelColumnNo
        End If

        GetTagColumnByID = tmp

    End Function
    ''' <summary>
    ''' Returns an empty string for an unknown TagID or a blank letter.
    ''' </summary>
    Public Function GetTagColumnLetterByID(ByVal TagID As Long) As String

        Dim tmp As String = ""
        If tagList.ContainsKey(TagID) Then
            If tagList(TagID).ExcelColumnLetter <> "" Then tmp = tagList(TagID).ExcelColumnLetter
        End If

        GetTagColumnLetterByID = tmp

    End Function
    ''' <summary>
    ''' Returns the first tag, in tagList order, whose ExcelColumnNo equals ColNo, or Nothing.
    ''' Unmapped tags hold 0, so a ColNo of 0 returns the first unmapped tag.
    ''' </summary>
    Public Function GetTagByColumnNumber(ByVal ColNo As Long) As zTag

        Dim tmp As zTag = Nothing

        For Each tagKVP As KeyValuePair(Of Long, zTag) In tagList

            With tagKVP.Value
                If .ExcelColumnNo = ColNo Then
                    Return tagKVP.Value
                End If
            End With
        Next

        GetTagByColumnNumber = tmp
    End Function
    ''' <summary>
    ''' Returns 0 when no tag sits in that column.
    ''' </summary>
    Public Function GetTagNoByColumnNumber(ByVal ColNo As Long) As Long

        Dim tmpTagNo As Long = 0
        Dim tmpTag As zTag = GetTagByColumnNumber(ColNo)
        If Not IsNothing(tmpTag) Then tmpTagNo = tmpTag.TagID

        GetTagNoByColumnNumber = tmpTagNo
    End Function
    ''' <summary>
    ''' Only while Ctrl is held at call time, it returns an HTML fragment that lists each tag's
    ''' DevNote as "Name - note&lt;BR&gt;". The heading is included even when no tag has a note.
    ''' Otherwise it returns an empty string.
    ''' </summary>
    Public Function GetDevNotesIfNeedBe() As String

        Dim tmp As String = ""

        If My.Computer.Keyboard.CtrlKeyDown Then
            Dim devNotes As New Text.StringBuilder


            For Each tagKVP As KeyValuePair(Of Long, zTag) In tagList

                Dim line As String = ""
                With tagKVP.Value

                    If .DevNote <> "" Then devNotes.AppendLine(.PostransName & " - " & .DevNote & "<BR>")


                End With

            Next

            tmp = "<br><br><b>Dev Notes: </b><br>" & devNotes.ToString
        Else

        End If
        GetDevNotesIfNeedBe = tmp


    End Function
    ''' <summary>
    ''' Fills the design lists from tagList in two modes. With no filter, all three lists are
    ''' cleared and every non-hidden tag goes to list3 when Tab3 or IsARelated is set, to list2 when
    ''' HeaderTab is set, and to list1 otherwise. With a filter, only list1 is rebuilt, holding
    ''' non-heading tags that match. Note the parameter order: list1, list3, list2. Each item ends
    ''' with padding, a | and the TagID, which DesignWindowLookupComment reads back. Always returns
    ''' True.
    ''' </summary>
    Public Function DesignWindowPopulateList(ByVal ctrlIsDown As Boolean, ByVal list1 As ListBox, ByVal list3 As ListBox, ByVal list2 As ListBox, Optional ByVal TextFilter As String = "") As Boolean

        DesignWindowPopulateList = False


        list1.Items.Clear()

        If TextFilter = "" Then
            list3.Items.Clear()
            list2.Items.Clear()
        End If
        TextFilter = UCase(TextFilter)


        For Each tagKVP As KeyValuePair(Of Long, zTag) In tagList

            Dim line As String = ""
            Dim lineDis As String = ""
            With tagKVP.Value

                If TextFilter = "" Then


                    ' Heading names are shown without indent. Other tags are indented three
                    ' spaces, with ^ marking a lookup (ConID above 0) and ! marking DontClear. For
                    ' example, a required tag with ModuleCode U gets the detail text (Req U).
                    If .DataTypeID = dataType.tHeading Then
                        If .Hide = False Then line = .PostransName

                    Else
                        If .ConID > 0 Then
                            line = "   " & .PostransName & "^"
                        Else
                            line = "   " & .PostransName
                        End If
                        If .DontClear Then line = line & "!"

                        If .Required Then lineDis = "Req"
                        If .ModuleCode <> "" Then lineDis = Tools.Text.AddPrefixIfNotBlank(lineDis, " ") & .ModuleCode
                        If .Hide Then lineDis = Tools.Text.AddPrefixIfNotBlank(lineDis, " ") & "HIDDEN"

                    End If

                    ' With Ctrl held, the detail text is replaced by the TagID, for example (123).
                    If ctrlIsDown Then
                        lineDis = "(" & .TagID & ")"
                    Else
                        If lineDis <> "" Then lineDis = "(" & lineDis & ")"
                    End If


                    If .Tab3 Or .IsARelated Then
                        If .Hide = False Then list3.Items.Add(line & " " & lineDis & "                                               |" & .TagID)
                    Else
                        If .HeaderTab Then
                            If .Hide = False Then list2.Items.Add(line & " " & lineDis & "                                               |" & .TagID)
                        Else
                            If .Hide = False Then list1.Items.Add(line & " " & lineDis & "                                               |" & .TagID)
                        End If
                    End If

                Else


                    If Not .DataTypeID = dataType.tHeading Then
                        ' The filter is upper-cased once above and each field is upper-cased here,
                        ' so matching is a case-insensitive substring test on name, search words,
                        ' cell comment or description.
                        If InStr(UCase(.PostransName), TextFilter, CompareMethod.Text) > 0 Or
                           InStr(UCase(.SearchWords), TextFilter, CompareMethod.Text) > 0 Or
                           InStr(UCase(.CellComment), TextFilter, CompareMethod.Text) > 0 Or
                           InStr(UCase(.Description), TextFilter, CompareMethod.Text) > 0 Then

                            If .ConID > 0 Then
                                line = "   " & .PostransName & "^"
                            Else
                                line = "   " & .PostransName
                            End If
                            If .DontClear Then line = line & "!"

                            If .Required Then lineDis = "Req"
                            If .ModuleCode <> "" Then lineDis = Tools.Text.AddPrefixIfNotBlank(lineDis, " ") & .ModuleCode
                            If .Hide Then lineDis = Tools.Text.AddPrefixIfNotBlank(lineDis, " ") & "HIDDEN"
                            If .Hide = False Then list1.Items.Add(line & " " & lineDis & "                                               |" & .TagID)

                        End If
                    End If

                End If


            End With

        Next

        DesignWindowPopulateList = True


    End Function
    ''' <summary>
    ''' Shows the type, options, description and web link for the list's selected item. An item must
    ''' be selected, because SelectedItem.ToString is called at once. The link URL is handed back
    ''' through the ByRef txtLinkUrl, and the link label is hidden when there is none.
    ''' </summary>
    Public Sub DesignWindowLookupComment(ByVal ctrlIsDown As Boolean, ByVal list As ListBox,
                                         ByVal txtLine1 As System.Windows.Forms.Label, ByVal txtLine2 As System.Windows.Forms.Label,
                                         ByVal txtLink As System.Windows.Forms.Label, ByRef txtLinkUrl As String)

        Dim lineItem As String = list.SelectedItem.ToString
        Dim lineTagSQLnameDis As String = ""
        Dim lineTagNum As Long = 0
        lineTagSQLnameDis = Tools.Text.ExtractCode(lineItem, True, "|")

        ' The TagID is taken from the item text, which DesignWindowPopulateList ends with | and
        ' the TagID.
        lineTagNum = ConvertStringToDouble(lineItem)

        Dim tag As zTag = GetTagByID(lineTagNum)

        Dim txt1 As String = ""
        Dim txt2 As String = ""
        ' A heading has no type or link, only fixed help text. With Ctrl held, its ID and
        ' DisplayOrder are put in front.
        If tag.DataTypeID = dataType.tHeading Then
            txt1 = ""
            txtLink.Visible = False
            txtLinkUrl = ""

            txt2 = "This Is a heading to break up the list of tags into sensible sections"
            If ctrlIsDown Then txt2 = "ID:" & lineTagNum & " Sort:" & tag.DisplayOrder & vbCrLf & txt2
        Else

            txt1 = tag.GetDataTypeNameExtendedTxt(False)
            ' The length is appended only when the type text is exactly Text and the length is not
            ' 999. For example, length 60 gives "Text 60".
            If txt1 = "Text" Then
                If tag.TextLength <> 999 Then txt1 = txt1 & " " & tag.TextLength

            End If
            Dim txtO As String = ""
            txtO = tag.GetOptionsTxt(ctrlIsDown, False)
            Dim txtL As String = ""
            Dim txtU As String = ""
            ' txtL and txtU are passed in empty. The link label is only shown when txtL comes back
            ' non-empty.
            tag.GetWebSiteCommentTxt(txtL, txtU)
            If txtL <> "" Then
                txtLink.Text = txtL
                txtLink.Visible = True
                txtLinkUrl = txtU
            Else
                txtLink.Visible = False
                txtLinkUrl = ""
            End If

            If txtO <> "" Then
                txt1 = txt1 & " (" & txtO & ")"
            End If

            txt2 = tag.Description

            If tag.ConID > 0 Then
                txt2 = txt2 & vbLf & "With Lookup."

            End If


            If ctrlIsDown Then txt2 = "ID:" & lineTagNum & " Sort:" & tag.DisplayOrder & vbCrLf & txt2
        End If

        txtLine1.Text = txt1
        txtLine2.Text = txt2


    End Sub
    ''' <summary>
    ''' Writes each tag named in the comma-separated listOfTagIDs into the active sheet and returns
    ''' True if at least one was placed. Two placements exist. A column placement writes the tag
    ''' name in the default tag row at the current column and moves right. A header placement, used
    ''' on transaction templates above the tag row, only sets a comment on the active cell and moves
    ''' down. Existing placements of the same tag can be cleared after the user confirms.
    ''' </summary>
    Public Function DesignWindowInsertTagsSelected(ByVal TypeName As String, ByVal listOfTagIDs As String, ByVal CheckForDups As Boolean, ByVal ManualInsertion As Boolean) As Boolean
        'added and returned if any tags were actually added...
        DesignWindowInsertTagsSelected = False

        ' Starting with a comma keeps every ID wrapped in commas. For example, after tags 12 and
        ' 40 the text is ,12,40, so a search for ,4, does not match 40.
        Dim tagsAlreadyAdded As String = ","

        '---- ACTUAL INSERTION OF SELECTED TAGS -----------

        setLastPos("DesignWindowInseetTagsSelected : Initialisation 1 ", "")

        ' Sheet events are held off while cells are written, and turned back on before the
        ' function returns.
        SetInhibitEvent(True)

        Try
            Dim insertRowNo As Long = 0
            Dim insertColumnNo As Long = 0
            ' The active cell's row and column numbers become the insertion point.
            excelHelper.ActiveGetCellAddressRef(insertRowNo, insertColumnNo)

            Dim tmpRow As Long
            Dim tmpCol As Long
            Dim tmpTagID As Long
            Dim tmpLine As String


            If ManualInsertion Then

                ' Column A is reserved for the tags that identify the template. A manual insertion
                ' there always stops at out, and the message only appears when the tag-row cell in
                ' column A has content.
                If insertColumnNo = 1 Then
                    Dim cellContents As String = excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_TagRow, insertColumnNo)
                    If cellContents <> "" Then MsgBox("PostTrans requires certain tags in cell A" & templateStructure.PostTrans_TagRow & " to idenify the pupose of the tempalte, thus you cannot insert tags column A", MsgBoxStyle.Information, ApplicationName)
                    GoTo out
                End If

            End If


            ' All column mappings are cleared, and the tag row is re-read only when CheckForDups
            ' is set. Without CheckForDups every tag looks unmapped, so the "already used in tag
            ' row" prompt below never appears.
            templateStructure.ActiveSheetContentsLoad(0)
            templateStructure.tagDefinitions.ResetTagColumns()

            If CheckForDups Then templateStructure.ReadTagLineFromRow(False, False, False)


            ' Column placements always go in the default row for the template's type name,
            ' whatever the active row is.
            tmpRow = templateStructure.GetDefaultRowNumberForTypeName
            tmpCol = 0
            tmpLine = ""

            tmpLine = Tools.Text.ExtractCode(listOfTagIDs, True, ",")

            Do While tmpLine <> ""
                ' An entry that converts to 0 is skipped. The loop ends when ExtractCode returns
                ' an empty string.
                tmpTagID = ConvertStringToDouble(tmpLine)

                If Not tmpTagID = 0 Then
                    Dim tmpTagName As String
                    Dim tmpTag As zTag
                    ' The ID is expected to be a loaded tag, because GetTagByID returns Nothing
                    ' otherwise and the next line reads its name.
                    tmpTag = GetTagByID(tmpTagID)
                    tmpTagName = tmpTag.PostransName

                    ' Tags with a DataTypeID below 2 are never inserted.
                    If Not tmpTag.DataTypeID < 2 Then

                        Dim insertOK As Boolean = True
                        Dim actualInput As Boolean = False
                        ' On a transaction template, a cursor above the tag row means a header
                        ' placement, so actualInput stays False. A cursor at or below the tag row
                        ' means a column placement, which HeaderOnly tags refuse. Other templates
                        ' always use a column placement.
                        If templateStructControl.IsTransactionTemplate Then
                            If insertRowNo < templateStructure.PostTrans_TagRow Then
                                ' Tag names starting with TL describe data columns and are refused
                                ' in header cells.
                                If Left(tmpTagName, 2) = "TL" Then
                                    MsgBox("Tag '" & tmpTagName & "' can only be used in row " & templateStructure.PostTrans_TagRow & " to define the data in columns in rows " & templateStructure.PostTrans_DataStartRow & " onwards." & vbCrLf & vbCrLf & "This tag will not be added...", MsgBoxStyle.Information, ApplicationName)
                                    insertOK = False
                                End If
                                'header/detail line
                                templateStructControl.ReadTransHeaderStructureIncTagLine()

                                Dim OtherLocationA1 As String = transHeaderMappings.GetHeaderCellRefByTagID(tmpTagID)
                                If OtherLocationA1 <> "" Then
                                    If Len(listOfTagIDs) < 3 Then
                                        excelHelper.ActiveSheetSelectCellRange(OtherLocationA1)
                                    End If
                                    If MsgBox("Tag '" & tmpTagName & "' already used header cell " & OtherLocationA1 & "." & vbCrLf & vbCrLf & "Move to this current cell...?" _
                                                , MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = vbYes Then


                                        Dim R1 As Long = 0
                                        Dim C1 As Long = 0
                                        ' Moving a header tag clears its old cell, the label cell
                                        ' to its left when there is one, and the old cell's
                                        ' comment.
                                        transHeaderMappings.GetHeaderCell_RC_ByTagID(tmpTagID, R1, C1)
                                        excelHelper.ActiveSheetSetCellTextRef(R1, C1, "")
                                        If C1 > 1 Then excelHelper.ActiveSheetSetCellTextRef(R1, C1 - 1, "")
                                        excelHelper.ActiveSheetClearCellCommentRef(R1, C1)
                                    Else
                                        insertOK = False
                                        ' When listOfTagIDs is shorter than 3 characters at this
                                        ' point, declining ends the whole insertion rather than
                                        ' skipping to the next tag.
                                        If Len(listOfTagIDs) < 3 Then GoTo out
                                    End If
                                End If


                            Else
                                If tmpTag.HeaderOnly Then
                                    MsgBox("Tag '" & tmpTagName & "' can only be used in header of a Transaction in rows above " & templateStructure.PostTrans_DeleteRow & ".", MsgBoxStyle.Information, ApplicationName)

                                    insertOK = False
                                End If
                                actualInput = True

                            End If
                        Else
                            actualInput = True

                        End If

                        If insertOK Then
                            ' Moving a column tag clears its old tag cell, the cell below it and
                            ' the old cell's comment. The old position comes from the tag-row read
                            ' done when CheckForDups is set.
                            If tmpTag.ExcelColumnNo > 0 Then
                                If MsgBox("Tag '" & tmpTagName & "' already used in tag row, column " & tmpTag.ExcelColumnLetter & "." & vbCrLf & vbCrLf & "Move to this coloum...?" _
                                                , MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = vbYes Then
                                    Call excelHelper.ActiveSheetSetCellTextRef(tmpRow, tmpTag.ExcelColumnNo, "")
                                    Call excelHelper.ActiveSheetSetCellTextRef(tmpRow + 1, tmpTag.ExcelColumnNo, "")
                                    excelHelper.ActiveSheetClearCellCommentRef(tmpRow, tmpTag.ExcelColumnNo)
                                Else
                                    insertOK = False
                                End If
                            End If

                            ' On transaction templates a tag may stay in both a header cell and a
                            ' column, with column data taking precedence. Declining here keeps
                            ' both.
                            If templateStructControl.IsTransactionTemplate Then

                                '(note not checking on ProcessManuallyImport as it can be one line in the header rows and one cell above in the data columns!)

                                Dim OtherLocationA1 As String = transHeaderMappings.GetHeaderCellRefByTagID(tmpTagID)
                                If OtherLocationA1 <> "" Then

                                    If MsgBox("Tag '" & tmpTagName & "' already used header cell " & OtherLocationA1 & ".   It can stay in the header section and will be overidden by data in this column." & vbCrLf & vbCrLf & "Remove current from header?" _
                                                , MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName) = vbYes Then

                                        Dim R1 As Long = 0
                                        Dim C1 As Long = 0
                                        transHeaderMappings.GetHeaderCell_RC_ByTagID(tmpTagID, R1, C1)
                                        excelHelper.ActiveSheetSetCellTextRef(R1, C1, "")
                                        If C1 > 1 Then excelHelper.ActiveSheetSetCellTextRef(R1, C1 - 1, "")
                                        excelHelper.ActiveSheetClearCellCommentRef(R1, C1)
                                    End If
                                End If

                            End If

                            ' The ID is added to tagsAlreadyAdded whenever this block runs, even
                            ' if insertOK has just been cleared. A later tag that depends on it is
                            ' therefore refused too.
                            If tmpTag.DonInsertIfTagID > 0 Then
                                If InStr(tagsAlreadyAdded, "," & tmpTag.DonInsertIfTagID & ",") > 0 Then insertOK = False

                            End If
                            tagsAlreadyAdded = tagsAlreadyAdded & tmpTag.TagID & ","

                        End If

                        If insertOK Then


                            If actualInput Then

                                DesignWindowInsertTagsSelected = True
                                LastErrorPosition = "Cell ref row, c " & tmpRow & " " & insertColumnNo


                                Dim cellContents As String = excelHelper.ActiveSheetGetCellTextByRef(tmpRow, insertColumnNo)
                                ' If the target tag-row cell is occupied, a whole column is
                                ' inserted at insertColumnNo so the existing contents shift right.
                                If cellContents <> "" Then Call excelHelper.ActiveSheetInsertRangeRowOrColumn(excelHelper.FuncGetColumnLetterFromNumber(insertColumnNo) & ":" & excelHelper.FuncGetColumnLetterFromNumber(insertColumnNo), "Column")

                                Dim tagTXT As String = ""
                                ' A lookup tag is written with a trailing ^, as in the design
                                ' list.
                                If tmpTag.ConID > 0 Then
                                    tagTXT = tmpTag.PostransName & "^"
                                Else
                                    tagTXT = tmpTag.PostransName
                                End If

                                Call excelHelper.ActiveSheetSetCellTextRef(tmpRow, insertColumnNo, tagTXT)

                                Dim tmpHDR As String = ""
                                Select Case tmpTag.DataTypeID
                                    Case dataType.tYesNo10, dataType.tYesNoTF, dataType.tYesNo_10
                                        tmpHDR = " Y/N"
                                    Case Else

                                End Select

                                ' The label goes in the row above the first data row: ShortName,
                                ' plus " Y/N" for the three Yes/No types. For example, Paid
                                ' becomes "Paid Y/N".
                                If tmpTag.ShortName <> "" Then Call excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_DataStartRow - 1, insertColumnNo, tmpTag.ShortName & tmpHDR)

                                Dim txt = tmpTag.GetTagCellComment

                                ' The first comma-separated part of relatedLookupComment becomes
                                ' the text of row 3 in this column, and txtFull goes into that
                                ' cell's comment.
                                If tmpTag.relatedLookupComment <> "" Then
                                    Dim txtFull As String = tmpTag.relatedLookupComment & ","

                                    Dim newVal As String = Tools.Text.ExtractCode(txtFull, True, ",")
                                    excelHelper.ActiveSheetSetCellTextRef(3, insertColumnNo, newVal)
                                    excelHelper.ActiveSheetSetCellCommentRef(3, insertColumnNo, txtFull, False)
                                    excelHelper.ActiveSheetCellWhite(excelHelper.FuncGetColumnLetterFromNumber(insertColumnNo) & "3", True, 6)

                                End If

                                Call excelHelper.ActiveSheetSetCellCommentRef(tmpRow, insertColumnNo, txt, False)

                                If Not tmpTag.DontAutoSize Then Call excelHelper.ActiveSheetColAutoFit(excelHelper.FuncGetColumnLetterFromNumber(insertColumnNo))


                                ' Column format and delete-row marker by type. Text-formatted
                                ' columns get @ and X. Integers get #,##0 and 0. Doubles and
                                ' currency get #,##0.00 and 0, except TLUnitPrice, which gets X.
                                ' Dates get dd MMM yyyy and X. All other types get General and X.
                                ' The marker is written only when PostTrans_DeleteRow is above 0.
                                If tmpTag.FormatAsText Then

                                    Call excelHelper.ActiveSheetColsFormatNumber(insertColumnNo, "@")

                                    If templateStructure.PostTrans_DeleteRow > 0 Then excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_DeleteRow, insertColumnNo, "X")

                                Else

                                    'HANDLE THE DELETE ROW FOR COLUMNS...
                                    Select Case tmpTag.DataTypeID

                                        Case dataType.tInteger

                                            Call excelHelper.ActiveSheetColsFormatNumber(insertColumnNo, "#,##0")
                                            If templateStructure.PostTrans_DeleteRow > 0 And actualInput Then excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_DeleteRow, insertColumnNo, 0)

                                        Case dataType.tDouble, dataType.tCurrency

                                            Call excelHelper.ActiveSheetColsFormatNumber(insertColumnNo, "#,##0.00")


                                            If templateStructure.PostTrans_DeleteRow > 0 And actualInput Then
                                                If tmpTag.PostransName = "TLUnitPrice" Then
                                                    excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_DeleteRow, insertColumnNo, "X")
                                                Else
                                                    Call excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_DeleteRow, insertColumnNo, 0)
                                                End If
                                            End If
                                        Case dataType.tDate, dataType.tDateBlank
                                            Call excelHelper.ActiveSheetColsFormatNumber(insertColumnNo, "dd MMM yyyy")

                                            If templateStructure.PostTrans_DeleteRow > 0 And actualInput Then excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_DeleteRow, insertColumnNo, "X")

                                        Case Else
                                            Call excelHelper.ActiveSheetColsFormatNumber(insertColumnNo, "General")
                                            If templateStructure.PostTrans_DeleteRow > 0 And actualInput Then excelHelper.ActiveSheetSetCellTextRef(templateStructure.PostTrans_DeleteRow, insertColumnNo, "X")

                                    End Select


                                End If

                                ' Shrink-to-fit also forces the text format again, replacing any
                                ' format set above.
                                If tmpTag.whenInsertShrinkToFit Then
                                    excelHelper.ActiveSheetColsFormatNumber(insertColumnNo, "@")
                                    Call excelHelper.ActiveSheetColsFormatShrinkToFit(insertColumnNo)
                                End If

                                If tmpTag.whenInsertRightJustify Then Call excelHelper.ActiveSheetColsRightJustify(insertColumnNo)

                                ' Selecting and advancing one column places the next tag in the
                                ' list to the right of this one.
                                Call excelHelper.ActiveSheetSelectCellRef(tmpRow, insertColumnNo + 1)
                                insertColumnNo = insertColumnNo + 1
                            Else 'actualinput not OK!

                                ' A header placement writes no cell text, only the tag comment,
                                ' shading and left-bottom alignment on the active cell. It still
                                ' counts as an insertion for the return value.
                                Dim txt = tmpTag.GetTagCellComment()
                                DesignWindowInsertTagsSelected = True

                                Dim columnLetter As String = excelHelper.FuncGetColumnLetterFromNumber(insertColumnNo)

                                Call excelHelper.ActiveSheetSetCellCommentRef(insertRowNo, insertColumnNo, txt, False)
                                excelHelper.ActiveSheetCellWhite(columnLetter & insertRowNo, True, 0)
                                excelHelper.ActiveSheetSetCellJustification(columnLetter & insertRowNo, zExcel.justificationType.xlLeft, zExcel.justificationType.xlBottom)
                                With tmpTag
                                    If .FormatAsText Then Call excelHelper.ActiveSheetCellFormatNumber(columnLetter & insertRowNo, "@")

                                    If .NoWordWrapCell Then Call excelHelper.ActiveSheetSetCellCommentRef(insertRowNo, insertColumnNo, txt, False)

                                    'this piece of code left shifts a Tag Title when place in a cell next to a cell the contents is blank

                                    'If the tag cell is relating to a cell on the right hand and the left hand cell is blank..
                                    'and the cell on the left is not yet defined...
                                    If insertColumnNo > 1 Then
                                        Dim cellContents As String = excelHelper.ActiveSheetGetCellTextByRef(insertRowNo, insertColumnNo - 1)
                                        Dim cellComment As String = excelHelper.ActiveSheetGetCellCommentRef(insertRowNo, insertColumnNo - 1)

                                        ' A label is only added when the left-hand cell has
                                        ' neither text nor a comment. For example, ShortName Date
                                        ' gives a bold, right-aligned "Date:" beside the tag cell.
                                        If cellContents = "" And cellComment = "" Then
                                            Dim leftCellRef As String = excelHelper.FuncGetColumnLetterFromNumber(insertColumnNo - 1)
                                            excelHelper.ActiveSheetSetCellTextRange(leftCellRef & insertRowNo, .ShortName & ":")
                                            excelHelper.ActiveSheetSetCellJustification(leftCellRef & insertRowNo, zExcel.justificationType.xlRight, zExcel.justificationType.xlBottom)
                                            excelHelper.ActiveSheetCellBold(leftCellRef & insertRowNo, True)
                                        End If
                                    End If


                                    ' Each following header tag goes one row further down in the
                                    ' same column.
                                    Call excelHelper.ActiveSheetSelectCellRef(insertRowNo + 1, insertColumnNo)
                                    insertRowNo = insertRowNo + 1
                                End With
                            End If

                        End If
                    End If
                End If

                ' Fetches the next entry. The loop depends on each call returning the next
                ' comma-separated ID and an empty string once none remain.
                tmpLine = Tools.Text.ExtractCode(listOfTagIDs, True, ",")

            Loop

        Catch ex As Exception
            ' The report joins Err.Description with both position markers, so LastErrorPosition2
            ' from the last tag-file read also appears here.
            Dim msg As String = "ErrorMessage: " & Err.Description & vbCrLf & vbCrLf & "At Position:" & LastErrorPosition & ":" & LastErrorPosition2
            MsgBox(msg, vbCritical, ApplicationName)
            Tools.logs.LogErrorMessage("ErrorMessage: " & Err.Description & " At Position:" & LastErrorPosition & ":" & LastErrorPosition2)
            Tools.logs.LogErrorMessage(ex.Message)
            Tools.logs.LogErrorMessage(ex.Source)
            Tools.logs.LogErrorMessage(ex.StackTrace)

        End Try

' Reached at the normal end, from both early exits and after the Catch block, so sheet events are
' switched back on in every path that reaches it.
out:
        SetInhibitEvent(False)

    End Function
    ''' <summary>
    ''' Clears the column letter, column number and arrow flag of every tag in this instance. Until
    ''' the tag row is read again, every column lookup reports the tags as unmapped.
    ''' </summary>
    Public Sub ResetTagColumns()
        'resets the column position of all Tags
        For Each tagKVP As KeyValuePair(Of Long, zTag) In tagList

            Dim line As String = ""
            With tagKVP.Value
                .ExcelColumnLetter = ""
                .ExcelColumnNo = 0
                .TagContainsArrowInSheet = False

            End With
        Next


    End Sub
End Class
