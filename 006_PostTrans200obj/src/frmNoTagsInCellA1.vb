' Lists template types from ATemplateType.xml and examples from AExamples.xml in the local tags
' directory, filtering each list by its own search box. populateWithData rebuilds the type
' ListView and, when its filter is empty, also rebuilds the example list through populateExamples.
' Selecting an example row re-reads AExamples.xml to find that row's filename, sheet and notes,
' and a double-click then hands the filename and sheet to the window manager. Double-clicking a
' type runs Selected, which stores the type code in ret_A1Code and hides the form. The form is
' hidden rather than closed, so its fields keep their values between showings.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System
Imports System.Xml

Public Class frmNoTagsInCellA1
    ''' <summary>
    ''' This flag and the two names below are written by ListBox2_SelectedIndexChanged and read by
    ''' ListBox2_DoubleClick. The flag is True only when a filename was found for the selected row.
    ''' </summary>
    Dim ValidExampleSelected As Boolean = False
    Dim LastSelectedFilename As String = ""
    Dim LastSelectedsheetname As String = ""
    Dim LookupInhibitEvent As Boolean
    ''' <summary>
    ''' Set by Selected() and cleared by populateWithData, so Cancel and opening an example leave it empty.
    ''' </summary>
    Public ret_A1Code As String = ""

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Rows whose DisplayOrder is not positive are skipped. Rows with a non-zero Hide value appear
    ''' only while Ctrl is held. An empty filter lists every remaining row; any other filter keeps
    ''' only rows whose type name or search words contain it.
    ''' </summary>
    Public Sub populateWithData(Optional ByVal TextFilter As String = "")
        Dim SearchForText As String

        Dim ShowTagsMarkedToHide As Boolean = False
        'Test for Ctrl key (return true if ctrl key pressed)
        ListViewBox.Items.Clear()
        ret_A1Code = ""
        SearchForText = UCase(TextFilter)

        ' The key state is read once per call, so holding Ctrl while typing in the search box also
        ' shows the hidden types.
        If My.Computer.Keyboard.CtrlKeyDown Then
            ShowTagsMarkedToHide = True
        End If

        Const strFileName As String = "ATemplateType.xml"
        Dim strNodePath As String
        strNodePath = "zzzExportTemplateType"
        Dim lngCounter As Long = 0

        ' If the file is missing, Load throws; the search handlers run with On Error Resume Next,
        ' which swallows that error and leaves the list empty.
        Dim sFileName As String = Globals.settings.LocalTagsDirectory & "\" & strFileName

        Dim xmlDoc As New XmlDocument()

        Dim nodeList As XmlNodeList
        Dim current As XmlNode
        Dim lngValue As Long

        xmlDoc.Load(sFileName)
        ' The absolute path selects every zzzExportTemplateType element directly under the
        ' dataroot root element.
        nodeList = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & strNodePath)
        Dim CurrentOrder As String = ""
        Dim Displaytext As String = ""
        Dim accessGroupText As String = ""

        For Each current In nodeList
            ' Val reads a leading number: "3" gives 3, while "x" or an empty string gives 0 and
            ' drops the row. A missing DisplayOrder element makes SelectSingleNode return Nothing,
            ' and the InnerText call then fails.
            lngValue = Val(current.SelectSingleNode("DisplayOrder").InnerText)
            If lngValue > 0 Then

                Dim TypeHide As Long = Val(current.SelectSingleNode("Hide").InnerText)
                Dim showTags As Boolean = False
                ' With Ctrl held every row passes; without it only rows with Hide = 0 pass.
                If ShowTagsMarkedToHide Then
                    If ShowTagsMarkedToHide Then
                        showTags = True
                    Else
                        If TypeHide = 0 Then showTags = True
                    End If
                Else
                    If TypeHide = 0 Then showTags = True
                End If

                If showTags Then
                    Dim TypeID As Long = Val(current.SelectSingleNode("TypeID").InnerText)
                    Dim TypeCode As String = current.SelectSingleNode("TypeCode").InnerText
                    Dim TypeName As String = current.SelectSingleNode("TypeName").InnerText
                    Dim SearchWords As String = current.SelectSingleNode("SearchWords").InnerText


                    Dim ItemAdd As String = ""
                    Dim lvItemToAdd As System.Windows.Forms.ListViewItem

                    If SearchForText = "" Then
                        ItemAdd = TypeCode & ", " & TypeName
                        lvItemToAdd = New System.Windows.Forms.ListViewItem
                        lvItemToAdd.Text = TypeCode
                        ' lngCounter counts rows actually added, so the first row shown is
                        ' selected even if earlier nodes were skipped.
                        If lngCounter = 0 Then lvItemToAdd.Selected = True
                        lvItemToAdd.SubItems.Add(TypeName)
                        Me.ListViewBox.Items.Add(lvItemToAdd)
                        lngCounter += 1
                    Else
                        ' CompareMethod.Text makes InStr case-insensitive. For example, the filter
                        ' "box" becomes "BOX" and matches the type name "Lunch Box" at position 7.
                        If InStr(UCase(TypeName), SearchForText, CompareMethod.Text) > 0 Or InStr(SearchWords, SearchForText, CompareMethod.Text) > 0 Then
                            ItemAdd = TypeCode & ", " & TypeName
                            lvItemToAdd = New System.Windows.Forms.ListViewItem
                            lvItemToAdd.Text = TypeCode
                            If lngCounter = 0 Then lvItemToAdd.Selected = True
                            lvItemToAdd.SubItems.Add(TypeName)
                            Me.ListViewBox.Items.Add(lvItemToAdd)
                            lngCounter += 1
                        End If
                    End If

                End If

            End If
        Next

        ' Only an empty type filter refreshes the examples; a typed filter leaves the example list
        ' as it was.
        If SearchForText = "" Then
            populateExamples("")
        End If

    End Sub

    ''' <summary>
    ''' Rows with a non-zero GroupHeading are headings, shown as their bare title. Other rows are
    ''' indented four spaces and followed by padding, a bar and the ID. With a filter, headings are
    ''' dropped and only rows whose title or searchWord matches are kept.
    ''' </summary>
    Public Sub populateExamples(Optional ByVal TextFilter As String = "")
        Dim SearchForText As String

        ListBox2.Items.Clear()
        SearchForText = UCase(TextFilter)

        Const strFileName As String = "AExamples.xml"
        Dim strNodePath As String
        strNodePath = "zzzExportExamples"
        Dim lngCounter As Long = 0
        Dim validText As String = ""

        Dim sFileName As String = Globals.settings.LocalTagsDirectory & "\" & strFileName

        Dim xmlDoc As New XmlDocument()

        Dim nodeList As XmlNodeList
        Dim current As XmlNode
        Dim lngValue As Long

        xmlDoc.Load(sFileName)
        nodeList = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & strNodePath)
        Dim CurrentOrder As String = ""
        Dim Displaytext As String = ""

        For Each current In nodeList
            lngValue = Val(current.SelectSingleNode("DisplayOrder").InnerText)
            If lngValue > 0 Then

                Dim GroupHeading As Long = Val(current.SelectSingleNode("GroupHeading").InnerText)
                Dim ExampleID As Long = Val(current.SelectSingleNode("ID").InnerText)
                Dim ExampleTitle As String = current.SelectSingleNode("Title").InnerText

                If SearchForText = "" Then
                    'show all the exapmles for empty search
                    If GroupHeading <> 0 Then validText = ExampleTitle Else validText = "    " & ExampleTitle & "                                                                                                                                                      |" & ExampleID
                    ListBox2.Items.Add(validText)
                Else
                    'filter list by search text
                    If GroupHeading = 0 Then
                        ' The element here is searchWord, while the types file uses SearchWords.
                        ' XML element names are case-sensitive, so these names must match each
                        ' file exactly.
                        Dim lucaseWords As String = UCase(current.SelectSingleNode("searchWord").InnerText)
                        If InStr(UCase(ExampleTitle), SearchForText, CompareMethod.Text) > 0 Or InStr(lucaseWords, SearchForText, CompareMethod.Text) > 0 Then
                            validText = "    " & ExampleTitle & "                                                                                                                                                                                                                         |" & ExampleID
                            ListBox2.Items.Add(validText)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' '[Button1]  Cancel button

        Me.Hide()

    End Sub

    ''' <summary>
    ''' This acts only if the last selection change found a filename; headings and unmatched rows do
    ''' nothing.
    ''' </summary>
    Private Sub ListBox2_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox2.DoubleClick
        ' '[ListBox2]  User double clicks over example, this then opens that examples template
        ' '[ListBox2]  SelectItem value List box contains ID to template to open (on same line after a vertical bar "|"

        If ValidExampleSelected Then
            Globals.windowManager.OpenExample(LastSelectedFilename, LastSelectedsheetname)
            Me.Hide()
        End If

    End Sub

    ''' <summary>
    ''' The file is re-read on every selection change to match the row's ID to an example record and
    ''' to show its notes in txtLine2.
    ''' </summary>
    Private Sub ListBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox2.SelectedIndexChanged
        ' '[ListBox2] store filename and sheetname for double click over ListBox2

        Dim textToFind As String = ListBox2.Text
        Dim selectTypeItem As String = ""
        Dim LatestExampleID As Long = 0

        selectTypeItem = Globals.Tools.Text.ExtractCode(textToFind, True, "|")
        LatestExampleID = Globals.ConvertStringToDouble(textToFind)
        ' The state is reset before the lookup, so a heading or an ID with no record leaves no
        ' example ready to open.
        ValidExampleSelected = False
        LastSelectedFilename = ""
        LastSelectedsheetname = ""
        txtLine2.Text = ""


        Const strFileName As String = "AExamples.xml"
        Dim strNodePath As String
        strNodePath = "zzzExportExamples"
        Dim lngCounter As Long = 0

        Dim sFileName As String = Globals.settings.LocalTagsDirectory & "\" & strFileName

        Dim xmlDoc As New XmlDocument()

        Dim nodeList As XmlNodeList
        Dim current As XmlNode


        xmlDoc.Load(sFileName)
        nodeList = xmlDoc.DocumentElement.SelectNodes("/dataroot/" & strNodePath)
        Dim CurrentOrder As String = ""
        Dim Displaytext As String = ""

        For Each current In nodeList
            Dim ExampleID As Long = Val(current.SelectSingleNode("ID").InnerText)
            If ExampleID = LatestExampleID Then

                ' The filename is cleared again on each match, so any later row with the same ID
                ' overwrites the earlier values.
                LastSelectedFilename = ""
                Dim ExampleNotes As String = current.SelectSingleNode("Notes").InnerText
                Dim ExampleFilename As String = current.SelectSingleNode("Filename").InnerText
                Dim ExampleSheet As String = current.SelectSingleNode("Sheet").InnerText

                If ExampleNotes <> "" Then txtLine2.Text = ExampleNotes
                If ExampleFilename <> "" Then LastSelectedFilename = ExampleFilename
                ' The sheet name is not cleared on each match the way the filename is, so a later
                ' match with an empty Sheet keeps the earlier sheet.
                If ExampleSheet <> "" Then LastSelectedsheetname = ExampleSheet

            End If
        Next

        ' Readiness depends only on the filename; the sheet name may still be empty when the
        ' example is opened.
        If LastSelectedFilename <> "" Then
            ValidExampleSelected = True
        Else
            ValidExampleSelected = False
        End If

    End Sub

    Private Sub ListViewBox_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewBox.DoubleClick
        ' '[ListViewBox] User double clicks over template type, this then creates template for this type

        Selected()
    End Sub

    Private Sub inpSearch_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub


    ''' <summary>
    ''' The loop keeps the code of the last selected item. With no selection, stext1 stays empty, so
    ''' ret_A1Code is set to an empty string.
    ''' </summary>
    Public Sub Selected()
        Dim widget As ListViewItem
        Dim stext1 As String = ""
        Dim stext2 As String = ""
        Dim DropSheetName As String = ""
        Dim dropFilename As String = ""

        ' The inhibit flag is set before hiding and is not cleared anywhere in this form.
        Globals.SetInhibitEvent(True)

        For Each widget In ListViewBox.SelectedItems
            stext1 = widget.SubItems.Item(0).Text
            stext2 = widget.SubItems.Item(1).Text
        Next

        Me.ret_A1Code = stext1

        Me.Hide()

    End Sub

    Private Sub InpSearch2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InpSearch2.TextChanged
        ' Each change re-reads the whole XML file. On an error, the remaining statements still
        ' run, so the list may be left partly filled.
        On Error Resume Next
        populateWithData(InpSearch2.Text)
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        ' Clearing non-empty text raises TextChanged, which already repopulates the list, so the
        ' explicit call below fills it a second time.
        InpSearch2.Clear()
        On Error Resume Next
        populateWithData(InpSearch2.Text)
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        ' inpSearch refreshes on KeyUp rather than TextChanged, so Clear does not refresh the list
        ' and the explicit call is needed.
        inpSearch.Clear()
        On Error Resume Next
        populateExamples(inpSearch.Text)
    End Sub

    ''' <summary>
    ''' KeyUp fires for every key release, including arrow keys, and each one reloads AExamples.xml.
    ''' </summary>
    Private Sub inpSearch_KeyUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles inpSearch.KeyUp
        On Error Resume Next
        populateExamples(inpSearch.Text)
    End Sub
End Class
