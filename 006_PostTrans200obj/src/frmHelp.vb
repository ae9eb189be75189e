''' <summary>
''' A help window that fills two list boxes from XML files in the local tags directory. ListBox2
''' gets help topics from AHelp.xml, followed by related blog entries from a file named after the
''' template type. ListBox1 gets examples from AExamples.xml, optionally filtered by search text.
''' Each item line carries an ID or value after a "|" placed behind a run of spaces. Selecting a
''' line re-reads the XML and stores the matching URL, or the example file and sheet, in the form
''' fields with a validity flag. Double-clicking acts on those stored values and hides the form.
''' </summary>
Public Class frmHelp

    ''' <summary>
    ''' Example workbook and sheet picked in ListBox1, set by its selection handler and read by its
    ''' double-click handler.
    ''' </summary>
    Dim LastSelectedFilename As String = ""
    ''' <summary>
    ''' URL that OpenHelp opens. It is preset by populateWithData and replaced whenever a ListBox2
    ''' line is selected.
    ''' </summary>
    Dim LastSelectedURL As String = ""
    Dim LastSelectedsheetname As String = ""
    ''' <summary>
    ''' These flags gate the double-click handlers, so a line that resolved to nothing does nothing
    ''' when double-clicked.
    ''' </summary>
    Dim ValidHelpSelected As Boolean = False
    Dim ValidExampleSelected As Boolean = False

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ' Hiding rather than closing keeps the instance and its filled lists for the next time it
        ' is shown.
        Me.Hide()


    End Sub
    Public Sub populateWithData()
        ' Errors such as a missing AHelp.xml or a row lacking an expected child element do not
        ' stop the method; execution carries on with the next statement.
        On Error Resume Next
        ListBox2.Items.Clear()

        Dim defaultURL As String
        ' This is the help page for the current sheet. It is compared with each listed URL, and if
        ' none matches it gets its own entry below.
        defaultURL = templateStructControl.scanForHelpWebPage(False)


        Dim beenFoundOnList As Boolean = False
        ' The template type is matched against each row's TYPEId and also names the file read by
        ' populateHelpFromTags.
        Dim DataTypes As String = a1SheetSettings.GetTemplateTypeInCellA1()


        Dim XMLtagsFilename As String = settings.LocalTagsDirectory & "\AHelp.xml"
        Dim XMLtagName As String = "zzzExportHelp"
        Dim XMLnodeCount As Long = 0

        Dim xmlDoc As System.Xml.XmlDocument
        xmlDoc = New System.Xml.XmlDocument()
        xmlDoc.Load(XMLtagsFilename)

        Dim xmlnode As System.Xml.XmlNodeList
        xmlnode = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & XMLtagName)
        Dim filenames As String = ""
        Dim TITLES As String = ""
        Dim eachTitle As String = ""

        For Each XmlNod As Xml.XmlNode In xmlnode
            Dim TYPEID As String = XmlNod.SelectSingleNode("TYPEId").InnerText
            Dim displayOrder As Long = Val(XmlNod.SelectSingleNode("DisplayOrder").InnerText)
            Dim ValidToDisplay As Boolean = False

            If templateStructControl.IsTransactionTemplate Then
                ' And binds tighter than Or, so an exact type match is shown whatever its
                ' DisplayOrder. An ALLTRANS row needs DisplayOrder 0 or more, e.g. ALLTRANS with
                ' -1 is hidden.
                If TYPEID = DataTypes Or TYPEID = "ALLTRANS" And displayOrder > -1 Then
                    ValidToDisplay = True
                End If
            Else
                ' Same precedence as the transaction branch, using ALLSTATIC for non-transaction
                ' templates.
                If TYPEID = DataTypes Or TYPEID = "ALLSTATIC" And displayOrder > -1 Then
                    ValidToDisplay = True
                End If
            End If

            If ValidToDisplay Then

                Dim IsGroupHeading As Long = Val(XmlNod.SelectSingleNode("GroupHeading").InnerText)
                Dim ID As Long = Val(XmlNod.SelectSingleNode("ID").InnerText)
                Dim msURL As String = XmlNod.SelectSingleNode("URL").InnerText
                Dim Title As String = XmlNod.SelectSingleNode("Title").InnerText


                Dim eachlineTitle As String = ""

                ' Group headings are added flush left with no "|" suffix.
                If IsGroupHeading <> 0 Then
                    eachlineTitle = Title
                Else
                    If msURL <> "" Then
                        If UCase(msURL) = defaultURL Then
                            beenFoundOnList = True
                        End If

                        ' The spaces push the "|ID" suffix far to the right of the title. The line
                        ' text, ID included, is what ListBox2_SelectedIndexChanged later works
                        ' from.
                        eachlineTitle = "    " & Title & "                                                                                                                                           " & "|" & ID

                        ' XMLnodeCount counts every added line, headings included. A default URL
                        ' is therefore preset only when the first displayed row is a non-heading
                        ' row with a URL.
                        If XMLnodeCount = 0 Then
                            LastSelectedURL = msURL
                            ValidHelpSelected = True
                        End If


                    End If
                End If

                ListBox2.Items.Add(eachlineTitle)

                XMLnodeCount = XMLnodeCount + 1

            End If

        Next


        If beenFoundOnList = False Then

            ' The current page is added only when it is absent from the topics and its URL
            ' contains "/b/". It goes at the top with ID -1, which the selection handler maps back
            ' to scanForHelpWebPage.
            If InStr(defaultURL, "/b/") > 0 Then

                ListBox2.Items.Insert(0, "    Explanation of this specific sheet                                                                                 " & "|" & -1)
                LastSelectedURL = defaultURL
                ValidHelpSelected = True

            End If

        End If


        ' The related blogs are appended after the topics in the same list, which is not cleared
        ' again.
        populateHelpFromTags(DataTypes)


        ' No filter is passed, so ListBox1 is reset to the full example list.
        populateExamples()


    End Sub

    ''' <summary>
    ''' Appends to ListBox2 without clearing it. There is no error handler here, so a failed load
    ''' surfaces in the caller.
    ''' </summary>
    Public Sub populateHelpFromTags(CellA1 As String)

        Dim XMLtagsFilename As String = settings.LocalTagsDirectory & "\" & CellA1 & ".xml"
        Dim XMLtagName As String = "zzzExportTags"
        Dim XMLnodeCount As Long = 0
        Dim mcellCommentWebsite As String = ""

        Dim xmlDoc As System.Xml.XmlDocument
        xmlDoc = New System.Xml.XmlDocument()
        xmlDoc.Load(XMLtagsFilename)

        ' set the xml node object with selected nodes in xml document based on the path provided (/tagName)
        Dim xmlnode As System.Xml.XmlNodeList
        xmlnode = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & XMLtagName)
        Dim filenames As String = ""
        Dim TITLES As String = ""
        Dim eachTitle As String = ""
        Dim eachlineTitle As String = ""

        For Each XmlNod As Xml.XmlNode In xmlnode

            ' The "Related blogs" heading is added only if the file has at least one row.
            If XMLnodeCount = 0 Then
                ListBox2.Items.Add("Related blogs for " & CellA1)
            End If


            mcellCommentWebsite = XmlNod.SelectSingleNode("CellCommentWebSite").InnerText


            ' The code extracted from the cell comment site is the key used for both
            ' de-duplication and display.
            Dim justCode As String = Trim(Tools.Text.ExtractCode(mcellCommentWebsite, True, "|"))

            ' The seen list is a comma-joined string searched case-insensitively by substring. A
            ' code found anywhere inside it, even within a longer earlier code, counts as already
            ' seen.
            If InStr(filenames, justCode, CompareMethod.Text) = 0 Then

                ' Codes of 10 characters or fewer are recorded as seen but never shown.
                If Len(justCode) > 10 Then
                    ' The line begins with the code and ends with the full original value. If the
                    ' line contains "/", ListBox2_SelectedIndexChanged takes its link branch for
                    ' it.
                    mcellCommentWebsite = "    " & justCode & "                                                                                 " & "|" & mcellCommentWebsite
                    ListBox2.Items.Add(mcellCommentWebsite)
                End If

                filenames = filenames & "," & justCode

            End If

            XMLnodeCount = XMLnodeCount + 1
        Next


    End Sub

    ''' <summary>
    ''' Called on every search key release. It rebuilds ListBox1 from scratch each time.
    ''' </summary>
    Public Sub populateExamples(Optional TextFilter As String = "")

        ListBox1.Items.Clear()
        TextFilter = UCase(TextFilter)

        Dim XMLtagsFilename As String = settings.LocalTagsDirectory & "\AExamples.xml"
        Dim XMLtagName As String = "zzzExportExamples"
        Dim XMLnodeCount As Long = 0

        Dim xmlDoc As System.Xml.XmlDocument
        xmlDoc = New System.Xml.XmlDocument()
        xmlDoc.Load(XMLtagsFilename)

        Dim xmlnode As System.Xml.XmlNodeList
        xmlnode = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & XMLtagName)

        Dim filenames As String = ""
        Dim TITLES As String = ""
        Dim eachTitle As String = ""

        For Each XmlNod As Xml.XmlNode In xmlnode


            Dim DisplayOrder As Long = Val(XmlNod.SelectSingleNode("DisplayOrder").InnerText)
            ' Rows with DisplayOrder 0 or less are always skipped. This is stricter than the help
            ' list's greater-than -1 test.
            If DisplayOrder > 0 Then

                Dim IsGroupHeading As Long = Val(XmlNod.SelectSingleNode("GroupHeading").InnerText)
                Dim ID As Long = Val(XmlNod.SelectSingleNode("ID").InnerText)
                Dim Title As String = XmlNod.SelectSingleNode("Title").InnerText


                Dim eachlineTitle As String = ""

                If TextFilter = "" Then

                    If IsGroupHeading <> 0 Then
                        eachlineTitle = Title
                    Else

                        eachlineTitle = "    " & Title & "                                                                                 " & "|" & ID
                    End If

                    ListBox1.Items.Add(eachlineTitle)

                Else
                    ' While filtering, headings are dropped and only items matching the title or
                    ' searchWord remain. For example, filter "sum" becomes "SUM" and matches the
                    ' title "Summary report".
                    If IsGroupHeading = 0 Then
                        ' searchWord is read only when a filter is active, so rows need that
                        ' element only in that case.
                        Dim searchWord As String = UCase(XmlNod.SelectSingleNode("searchWord").InnerText)


                        If InStr(UCase(Title), TextFilter, CompareMethod.Text) > 0 Or InStr(searchWord, TextFilter, CompareMethod.Text) > 0 Then

                            eachlineTitle = "    " & Title & "                                                                                 " & "|" & ID

                            ListBox1.Items.Add(eachlineTitle)
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    Private Sub ListBox1_DoubleClick(sender As Object, e As EventArgs) Handles ListBox1.DoubleClick

        If ValidExampleSelected = True Then
            windowManager.OpenExample(LastSelectedFilename, LastSelectedsheetname)
            Me.Hide()
        End If

    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged
        Dim temp As String = ListBox1.Text

        Dim lastword As String = ""

        Dim selectedExample As Long = 0

        ' lastword is computed, but the lookup below converts the whole line text.
        lastword = Tools.Text.ExtractCode(temp, True, "|")

        selectedExample = ConvertStringToDouble(temp)

        ValidExampleSelected = False

        txtLine2.Text = ""

        Dim XMLtagsFilename As String = settings.LocalTagsDirectory & "\AExamples.xml"
        Dim XMLtagName As String = "zzzExportExamples"
        Dim XMLnodeCount As Long = 0

        Dim xmlDoc As System.Xml.XmlDocument
        xmlDoc = New System.Xml.XmlDocument()
        xmlDoc.Load(XMLtagsFilename)

        Dim xmlnode As System.Xml.XmlNodeList
        xmlnode = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & XMLtagName)

        Dim filenames As String = ""
        Dim TITLES As String = ""
        Dim eachTitle As String = ""

        For Each XmlNod As Xml.XmlNode In xmlnode


            Dim ID As Long = Val(XmlNod.SelectSingleNode("ID").InnerText)
            ' There is no Exit For, so if several rows share the ID the last one's values win.
            If ID = selectedExample Then
                LastSelectedFilename = ""
                LastSelectedsheetname = ""
                Dim notes As String = XmlNod.SelectSingleNode("Notes").InnerText
                Dim filename As String = XmlNod.SelectSingleNode("Filename").InnerText
                Dim sheetname As String = XmlNod.SelectSingleNode("Sheet").InnerText
                ' An empty Notes value leaves txtLine2 cleared. Empty filename or sheet values
                ' keep the blanks set just above.
                If notes <> "" Then
                    txtLine2.Text = notes
                End If
                If filename <> "" Then
                    LastSelectedFilename = filename
                End If
                If sheetname <> "" Then
                    LastSelectedsheetname = sheetname
                End If

            End If


        Next


        ' Only the filename decides validity; the sheet may stay empty.
        If LastSelectedFilename <> "" Then
            ValidExampleSelected = True
        Else
            ValidExampleSelected = False
        End If
    End Sub

    Private Sub ListBox2_DoubleClick(sender As Object, e As EventArgs) Handles ListBox2.DoubleClick
        If ValidHelpSelected = True Then

            OpenHelp()
            Me.Hide()

        End If

    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles inpSearch.TextChanged
    End Sub

    Private Sub ListBox2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox2.SelectedIndexChanged

        Dim temp As String = ListBox2.Text

        Dim lastword As String = ""

        Dim selectedHelp As Long = 0

        lastword = Tools.Text.ExtractCode(temp, True, "|")

        ' Three paths follow. A line longer than 10 characters containing "/" is treated as a path
        ' under the site base URL. ID -1 means the scanned sheet page. Any other ID is looked up
        ' in AHelp.xml.
        If Len(temp) > 10 And InStr(temp, "/", CompareMethod.Text) > 0 Then
            LastSelectedURL = settings.webSiteBaseURL & temp
        Else

            selectedHelp = ConvertStringToDouble(temp)

            ' This returns before the final validity check, so ValidHelpSelected is set here
            ' from the scanned page.
            If selectedHelp = -1 Then
                LastSelectedURL = templateStructControl.scanForHelpWebPage(False)
                ValidHelpSelected = (LastSelectedURL <> "")
                Exit Sub
            End If


            ' Clearing first means an ID with no row, or a matching row with an empty URL, ends
            ' with ValidHelpSelected False.
            ValidHelpSelected = False
            LastSelectedURL = ""

            Dim XMLtagsFilename As String = settings.LocalTagsDirectory & "\AHelp.xml"
            Dim XMLtagName As String = "zzzExportHelp"
            Dim XMLnodeCount As Long = 0

            Dim xmlDoc As System.Xml.XmlDocument
            xmlDoc = New System.Xml.XmlDocument()
            xmlDoc.Load(XMLtagsFilename)

            Dim xmlnode As System.Xml.XmlNodeList
            xmlnode = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & XMLtagName)
            Dim filenames As String = ""
            Dim TITLES As String = ""
            Dim eachTitle As String = ""

            For Each XmlNod As Xml.XmlNode In xmlnode
                Dim ID As Long = Val(XmlNod.SelectSingleNode("ID").InnerText)
                If ID = selectedHelp Then

                    Dim URL As String = XmlNod.SelectSingleNode("URL").InnerText
                    LastSelectedURL = ""
                    If URL <> "" Then
                        LastSelectedURL = URL
                        ' A URL starting with "#" loses its first and last characters, e.g.
                        ' "#abc#" becomes "abc".
                        If Strings.Left(LastSelectedURL, 1) = "#" Then
                            LastSelectedURL = Strings.Left(LastSelectedURL, Len(LastSelectedURL) - 1)
                            LastSelectedURL = Strings.Right(LastSelectedURL, Len(LastSelectedURL) - 1)
                        End If
                        ' The search stops only at a matching row that has a URL. A matching row
                        ' with an empty URL lets the search continue.
                        Exit For
                    End If

                End If

            Next

        End If

        If LastSelectedURL <> "" Then
            ValidHelpSelected = True
        Else
            ValidHelpSelected = False
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabling itself makes the tick one-shot, so focus moves to the search box only once.
        Timer1.Enabled = False
        inpSearch.Focus()
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        On Error Resume Next
        ' Clearing the box does not raise KeyUp, so the full list is reloaded explicitly.
        inpSearch.Clear()
        populateExamples(inpSearch.Text)
    End Sub

    Private Sub frmHelp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The window title shows the application version after passing it through RemoveLastWord
        ' with "." as the separator.
        Me.Text = "Help - V" & Tools.Text.RemoveLastWord(My.Application.Info.Version.ToString(), ".")
    End Sub

    Public Sub OpenHelp()

        ' Any failure to open the browser is swallowed. ListBox2_DoubleClick still hides the form
        ' afterwards.
        Try
            Tools.Internet.OpenURLInBrowser(LastSelectedURL)

        Catch ex As Exception

        End Try


    End Sub

    Private Sub TextBox1_KeyUp(sender As Object, e As KeyEventArgs) Handles inpSearch.KeyUp
        ' If AExamples.xml cannot be loaded, the error is ignored and ListBox1 stays cleared.
        On Error Resume Next

        populateExamples(inpSearch.Text)


    End Sub
End Class
