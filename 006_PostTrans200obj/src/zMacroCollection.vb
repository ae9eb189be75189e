' Provides lookup helpers and import entry points for manufacturing data in Sage 200. Two lookup
' classes each cache one labour resource or BOM hold reason, validate a code, return its
' description and offer an interactive search picker. The group import classes and the BOM import
' class set an import type, show an HTML summary dialog and, on OK, hand control to the inherited
' Import_Static_TopLevel. ImportSage200manBOM.ImportRow works on the current template row: it
' finds or creates the BOM record, runs any version command, copies tag values into record fields,
' then saves, with an exception handler that can retry. All state is reached through Globals
' (settings, the open company in acc.curDB, and templateStructure for the row being imported).
Imports Sage.Accounting
Imports Sage.Accounting.SystemSetup
Imports Sage.Accounting.Stock
Imports Sage.Accounting.People
Imports Sage.ObjectStore
Imports Sage.Common
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Commercials
Imports Sage.Utils
Imports Sage.ObjectStore.Builder
Imports Sage.Accounting.TimesheetAndExpenses

Imports VB = Microsoft.VisualBasic

''' <summary>
''' Gives one-record cached access to labour resources, keyed on Reference, plus a picker for
''' choosing one from a partial code or description.
''' </summary>
Public Class SageLine200Labour
    ''' <summary>
    ''' Holds the last record found by GetRecord; GetName reads Description from it, and callers may
    ''' read it directly after a successful GetRecord.
    ''' </summary>
    Public rec As Sage.Manufacturing.BusinessObjects.Labour.LabourResource
    ''' <summary>
    ''' ResetCacheSoft and ResetAllCache both just clear rec, so the next GetRecord always queries
    ''' again.
    ''' </summary>
    Public Sub ResetCacheSoft()
        rec = Nothing
    End Sub
    Public Sub ResetAllCache()
        rec = Nothing
    End Sub
    ''' <summary>
    ''' Returns True when a labour resource with exactly this Reference exists, leaving it in rec;
    ''' forceReRead skips the cache and queries even when rec already matches.
    ''' </summary>
    Public Function GetRecord(ByVal ref As String, Optional ByVal forceReRead As Boolean = False) As Boolean
        ' Cache hit: if rec is set and its Reference equals ref, the stored object is reused with
        ' no query.
        If Not forceReRead Then
            If Not IsNothing(rec) Then
                If ref = rec.Reference Then
                    Return True
                End If
            End If
        End If

        ' Builds a fresh collection with a single Equals filter on Reference, so at most the
        ' matching resource is returned.
        Try
            Dim rdgFilter As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceCollection = Sage.Manufacturing.BusinessObjects.Labour.Factories.LabourResourceCollectionFactory.Factory.CreateNew()
            Dim fil1 As New Filter
            fil1.Name = "Reference"
            fil1.FilterOperator = Sage.Common.Data.FilterOperator.Equals
            fil1.Value = ref
            rdgFilter.Query.Filters.Add(fil1)
            rdgFilter.Find()
            ' A query always overwrites rec, so after a miss the earlier cached record is gone.
            rec = rdgFilter.First
            If Not IsNothing(rec) Then
                Return True
            End If
        Catch ex As Exception
        End Try

        ' Any exception raised by the query is caught and discarded, so a failed lookup and a
        ' missing code both end here as False.
        Return False

    End Function
    ''' <summary>
    ''' Returns True for a known code; otherwise puts a message into DataErrorText and leaves it
    ''' unchanged on success, so callers must check the return value and not the text.
    ''' </summary>
    Public Function validate(ByVal ref As String, ByRef DataErrorText As String) As Boolean
        '<finds label and ="## INVALID" if empty or not found
        Dim ret As Boolean = False
        If GetRecord(ref) Then
            ret = True
        Else
            DataErrorText = "Invalid Labour code '" & ref & "'"
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns the resource Description, or "#INVALID" when ref is empty (no query is made) or when
    ''' no record matches.
    ''' </summary>
    Public Function GetName(ByVal ref As String) As String

        GetName = "#INVALID" '<debug constant
        If ref = "" Then
            Exit Function
        End If
        If GetRecord(ref) Then
            GetName = rec.Description
        End If

        Return GetName
    End Function
    ''' <summary>
    ''' Lets the user pick a labour code from what has been typed so far and returns the chosen
    ''' code, or "" when nothing is chosen; with andReturnCommaName the result is "code,
    ''' description". LookupInFilterRow is accepted but not read here.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String

        SearchForTyedSoFar = ""
        Dim doFullNameSearch As Boolean = False
        Dim doMiddleNameSearch As Boolean = False

        ' The settings object sets both flags ByRef from the typed text, and they choose which
        ' filter is built below.
        Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, doFullNameSearch, doMiddleNameSearch)

        ' Empty text without a full-name search returns "" at once, with no query and no window.
        If TyedSoFar = "" And doFullNameSearch = False Then
        Else
            Dim frmDisplayList2Col As frmDisplayList2Col = New frmDisplayList2Col()
            Dim newItem As System.Windows.Forms.ListViewItem
            frmDisplayList2Col.ListViewBox.Items.Clear()

            Dim backA As String = ""
            Dim backAName As String = ""
            Dim itemcount As Int64 = 0
            Dim backRefAndName As String = ""
            Dim TyedSoFar_Len As Integer = Len(TyedSoFar)
            Dim TyedSoFar_LenUcase As String = UCase(TyedSoFar)

            'populate frmDisplayList2Col
            Dim rdgFilter As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceCollection = Sage.Manufacturing.BusinessObjects.Labour.Factories.LabourResourceCollectionFactory.Factory.CreateNew()
            ' A full-name search adds no filter, so every labour resource is listed.
            If doFullNameSearch Then
            Else
                If doMiddleNameSearch Then
                    Dim fil1 As New Filter
                    fil1.Name = "Description"
                    fil1.FilterOperator = Sage.Common.Data.FilterOperator.SimilarTo
                    ' With % as the wildcard at both ends, the description may hold the typed text
                    ' anywhere, e.g. "weld" matches "Spot welder".
                    fil1.Value = "%" & TyedSoFar & "%"
                    rdgFilter.Query.Filters.Add(fil1)

                Else
                    Dim fil1 As New Filter
                    fil1.Name = "Reference"
                    fil1.FilterOperator = Sage.Common.Data.FilterOperator.SimilarTo
                    ' The trailing % gives a prefix match on the code, e.g. "AB" matches AB1 and
                    ' AB20.
                    fil1.Value = TyedSoFar & "%"
                    rdgFilter.Query.Filters.Add(fil1)

                End If

            End If

            ' Sorting ascending by Reference means the first row, which is preselected and
            ' remembered, is the lowest code.
            rdgFilter.Query.Sorts.Add(New Sage.ObjectStore.Sort("Reference", True))


            rdgFilter.Find()

            ' Every match is added as a two-column row (code, description); only the first one's
            ' code is kept in backRefAndName.
            For Each bomrec As Sage.Manufacturing.BusinessObjects.Labour.LabourResource In rdgFilter
                If itemcount = 0 Then
                    backRefAndName = bomrec.Reference
                End If
                newItem = New System.Windows.Forms.ListViewItem
                newItem.Text = bomrec.Reference
                newItem.SubItems.Add(bomrec.Description)

                If itemcount = 0 Then
                    newItem.Selected = True
                End If

                frmDisplayList2Col.ListViewBox.Items.Add(newItem)
                itemcount = itemcount + 1
            Next

            ' Exactly one match is returned straight away without showing the window; e.g. typing
            ' "AB" when only AB1 exists returns "AB1", or "AB1, <its description>" with
            ' andReturnCommaName.
            If itemcount = 1 Then
                If andReturnCommaName Then
                    SearchForTyedSoFar = backRefAndName & ", " & GetName(backRefAndName)
                Else
                    SearchForTyedSoFar = backRefAndName
                End If

            ElseIf itemcount > 0 Then
                ' Two or more matches open the picker; with zero matches neither branch runs and
                ' "" is returned.
                frmDisplayList2Col.Text = WindowTitle
                frmDisplayList2Col.SetColWidth(0, "Code", 150)
                frmDisplayList2Col.SetColWidth(1, "Description", -1)
                ' The result of ShowDialog is not used; the window's retOk and ret_Code decide the
                ' outcome, so a cancelled window leaves "".
                Dim result As DialogResult = frmDisplayList2Col.ShowDialog()
                If frmDisplayList2Col.retOk Then
                    SearchForTyedSoFar = frmDisplayList2Col.ret_Code
                    If andReturnCommaName Then
                        SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
                    End If
                End If
            End If

            ' The form is disposed on every path that created it, whether or not it was shown.
            frmDisplayList2Col.Dispose()
            frmDisplayList2Col = Nothing
        End If

        Return SearchForTyedSoFar
    End Function

End Class
''' <summary>
''' Mirrors SageLine200Labour for BOM hold reasons, keyed on Code instead of Reference.
''' </summary>
Public Class SageLine200reasons
    Public rec As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomReasonForHold
    Public Sub ResetCacheSoft()
        rec = Nothing
    End Sub
    Public Sub ResetAllCache()
        rec = Nothing
    End Sub
    Public Function GetRecord(ByVal ref As String, Optional ByVal forceReRead As Boolean = False) As Boolean
        If Not forceReRead Then
            If Not IsNothing(rec) Then
                If ref = rec.Code Then
                    Return True
                End If
            End If
        End If

        ' Same Equals query as the labour class but on the Code field.
        Try
            Dim rdgFilter As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomReasonForHoldCollection = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomReasonForHoldCollectionFactory.Factory.CreateNew()
            Dim fil1 As New Filter
            fil1.Name = "Code"
            fil1.FilterOperator = Sage.Common.Data.FilterOperator.Equals
            fil1.Value = ref
            rdgFilter.Query.Filters.Add(fil1)
            rdgFilter.Find()
            rec = rdgFilter.First
            If Not IsNothing(rec) Then
                Return True
            End If
        Catch ex As Exception
            ' Unlike the labour class, a query failure is rethrown to the caller instead of being
            ' turned into False.
            Throw
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Returns True for a known reason code; otherwise writes the message shown into DataErrorText.
    ''' </summary>
    Public Function validate(ByVal ref As String, ByRef DataErrorText As String) As Boolean
        '<finds label and ="## INVALID" if empty or not found
        Dim ret As Boolean = False
        If GetRecord(ref) Then
            ret = True
        Else
            DataErrorText = "Invalid Labour code '" & ref & "'"
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns the reason Description, or "#INVALID" for an empty or unknown code.
    ''' </summary>
    Public Function GetName(ByVal ref As String) As String

        GetName = "#INVALID" '<debug constant
        If ref = "" Then
            Exit Function
        End If
        If GetRecord(ref) Then
            GetName = rec.Description
        End If

        Return GetName
    End Function
    ''' <summary>
    ''' Same picker flow as the labour class; the prefix filter, the sort and the first column all
    ''' use Code.
    ''' </summary>
    Public Function SearchForTyedSoFar(ByVal LookupInFilterRow As Boolean, ByVal TyedSoFar As String, ByVal WindowTitle As String, Optional ByVal andReturnCommaName As Boolean = False) As String

        SearchForTyedSoFar = ""
        Dim doFullNameSearch As Boolean = False
        Dim doMiddleNameSearch As Boolean = False

        Globals.settings.ShouldDoAFullNameSearch(TyedSoFar, doFullNameSearch, doMiddleNameSearch)

        If TyedSoFar = "" And doFullNameSearch = False Then
        Else
            Dim frmDisplayList2Col As frmDisplayList2Col = New frmDisplayList2Col()
            Dim newItem As System.Windows.Forms.ListViewItem
            frmDisplayList2Col.ListViewBox.Items.Clear()

            Dim backA As String = ""
            Dim backAName As String = ""
            Dim itemcount As Int64 = 0
            Dim backRefAndName As String = ""
            Dim TyedSoFar_Len As Integer = Len(TyedSoFar)
            Dim TyedSoFar_LenUcase As String = UCase(TyedSoFar)

            'populate frmDisplayList2Col
            Dim rdgFilter As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomReasonForHoldCollection = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomReasonForHoldCollectionFactory.Factory.CreateNew()

            ' No filter for a full-name search, so all hold reasons are listed.
            If doFullNameSearch Then
            Else
                If doMiddleNameSearch Then
                    Dim fil1 As New Filter
                    fil1.Name = "Description"
                    fil1.FilterOperator = Sage.Common.Data.FilterOperator.SimilarTo
                    fil1.Value = "%" & TyedSoFar & "%"
                    rdgFilter.Query.Filters.Add(fil1)

                Else
                    Dim fil1 As New Filter
                    fil1.Name = "Code"
                    fil1.FilterOperator = Sage.Common.Data.FilterOperator.SimilarTo
                    fil1.Value = TyedSoFar & "%"
                    rdgFilter.Query.Filters.Add(fil1)

                End If

            End If

            rdgFilter.Query.Sorts.Add(New Sage.ObjectStore.Sort("Code", True))


            rdgFilter.Find()

            For Each bomrec As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomReasonForHold In rdgFilter
                If itemcount = 0 Then
                    backRefAndName = bomrec.Code
                End If
                newItem = New System.Windows.Forms.ListViewItem
                newItem.Text = bomrec.Code
                newItem.SubItems.Add(bomrec.Description)

                If itemcount = 0 Then
                    newItem.Selected = True
                End If

                frmDisplayList2Col.ListViewBox.Items.Add(newItem)
                itemcount = itemcount + 1
            Next

            If itemcount = 1 Then
                If andReturnCommaName Then
                    SearchForTyedSoFar = backRefAndName & ", " & GetName(backRefAndName)
                Else
                    SearchForTyedSoFar = backRefAndName
                End If

            ElseIf itemcount > 0 Then
                frmDisplayList2Col.Text = WindowTitle
                frmDisplayList2Col.SetColWidth(0, "Code", 150)
                frmDisplayList2Col.SetColWidth(1, "Description", -1)
                Dim result As DialogResult = frmDisplayList2Col.ShowDialog()
                If frmDisplayList2Col.retOk Then
                    SearchForTyedSoFar = frmDisplayList2Col.ret_Code
                    If andReturnCommaName Then
                        SearchForTyedSoFar = SearchForTyedSoFar & ", " & GetName(SearchForTyedSoFar)
                    End If
                End If
            End If

            frmDisplayList2Col.Dispose()
            frmDisplayList2Col = Nothing
        End If

        Return SearchForTyedSoFar
    End Function


End Class

''' <summary>
''' Import entry for tool group register items; only the type and the window title set it apart.
''' </summary>
Public Class ImportSage200manToolGrp
    Inherits ImportCommon

    Public Sub Import()

        ' importType is set before the summary and the hand-off, so the inherited import code sees
        ' which import is running.
        importType = zSage200importType.Sage200manToolGrp
        '< remember to edit settings of import in frmStart( & getImportFileName( if need be

        Dim winTitle As String = "Import Tool Group Register Items"
        Dim SummaryTop As String = ""
        ' Demo-company sessions get an extra line saying the manufacturing module is needed.
        If Globals.registration.IsUseingDemoCompany Then
            SummaryTop = SummaryTop & "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
        End If
        ' Names the company being written to, so the user can confirm the target before pressing
        ' OK.
        SummaryTop = SummaryTop & "Importing into:<b>" & Globals.acc.CurrentOLECode & " " & Globals.acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"

        SummaryTop = SummaryTop & Globals.templateStructure.tagDefinitions.GetDevNotesIfNeedBe()

        SummaryTop = SummaryTop & "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"
        ' Each underscore becomes five non-breaking spaces as indentation, e.g. "__N" shows as ten
        ' spaces then N.
        SummaryTop = SummaryTop.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim soDisplayOops As New zWindowManager.SummaryDisplayOptionsClass
        soDisplayOops.HideCancelALLBut = True
        ' The cancel-all button is hidden; the dialog's answer decides whether the import starts.
        Dim ans As String = Globals.windowManager.frmSummaryDisplay(Of String)(Globals.templateStructControl.GetCurrentAlCell, True, winTitle, SummaryTop, soDisplayOops)
        ' Only the exact answer "OK" starts the import; anything else returns without importing.
        If ans = "OK" Then
            Me.Import_Static_TopLevel()
        End If

    End Sub


End Class
''' <summary>
''' Import entry for machine group register items, built the same way as the tool group import.
''' </summary>
Public Class ImportSage200manMachineGrp
    Inherits ImportCommon

    Public Sub Import()
        importType = zSage200importType.Sage200manMachineGrp
        '< remember to edit settings of import in frmStart( & getImportFileName( if need be
        Dim winTitle As String = "Import Machine Group Register Items"
        Dim SummaryTop As String = ""
        If Globals.registration.IsUseingDemoCompany Then
            SummaryTop = SummaryTop & "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
        End If
        SummaryTop = SummaryTop & "Importing into:<b>" & Globals.acc.CurrentOLECode & " " & Globals.acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"

        SummaryTop = SummaryTop & Globals.templateStructure.tagDefinitions.GetDevNotesIfNeedBe()

        SummaryTop = SummaryTop & "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"
        SummaryTop = SummaryTop.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim soDisplayOops As New zWindowManager.SummaryDisplayOptionsClass
        soDisplayOops.HideCancelALLBut = True
        Dim ans As String = Globals.windowManager.frmSummaryDisplay(Of String)(Globals.templateStructControl.GetCurrentAlCell, True, winTitle, SummaryTop, soDisplayOops)
        If ans = "OK" Then
            Me.Import_Static_TopLevel()
        End If


    End Sub

End Class

''' <summary>
''' Import entry for labour group register items.
''' </summary>
Public Class ImportSage200manLabourGrp
    Inherits ImportCommon

    Public Sub Import()

        importType = zSage200importType.Sage200manLabourGrp
        '< remember to edit settings of import in frmStart( & getImportFileName( if need be
        Dim winTitle As String = "Import Labour Group Register Items"
        Dim SummaryTop As String = ""
        If Globals.registration.IsUseingDemoCompany Then
            SummaryTop = SummaryTop & "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
        End If
        ' This summary line shows the company name without bold and adds a line break before the
        ' note.
        SummaryTop = SummaryTop & "Importing into:" & Globals.acc.CurrentOLECode & " " & Globals.acc.curDB.CompanyList_Name & "<br> <small>(Changed in [Setup] window)</small><br>"

        SummaryTop = SummaryTop & Globals.templateStructure.tagDefinitions.GetDevNotesIfNeedBe()

        SummaryTop = SummaryTop & "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"
        SummaryTop = SummaryTop.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim soDisplayOops As New zWindowManager.SummaryDisplayOptionsClass
        soDisplayOops.HideCancelALLBut = True
        Dim ans As String = Globals.windowManager.frmSummaryDisplay(Of String)(Globals.templateStructControl.GetCurrentAlCell, True, winTitle, SummaryTop, soDisplayOops)
        If ans = "OK" Then
            Me.Import_Static_TopLevel()
        End If

    End Sub

End Class
''' <summary>
''' Imports BOM header rows, handling version commands when the company uses BOM versioning.
''' </summary>
Public Class ImportSage200manBOM
    Inherits ImportCommon

    ''' <summary>
    ''' Set only in Import, so ImportRow sees versioning as off unless Import ran first in this
    ''' instance.
    ''' </summary>
    Private useBomVersioning As Boolean = False

    Public Sub Import()

        importType = zSage200importType.Sage200manBOM

        ' Read from the company's BOM defaults; it changes both the summary text and how ImportRow
        ' creates and reports versions.
        If Globals.acc.curDB.manufacturing.bom.defaults.useBomVersioning Then
            useBomVersioning = True
        End If
        Dim winTitle As String = "Import Manufacturing BOM Records"
        Dim SummaryTop As String = ""
        If Globals.registration.IsUseingDemoCompany Then
            SummaryTop = SummaryTop & "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
        End If
        SummaryTop = SummaryTop & "Importing into:<b>" & Globals.acc.CurrentOLECode & " " & Globals.acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"
        SummaryTop = SummaryTop & "<b>Prerequisites:</b></br>"
        SummaryTop = SummaryTop & "BOM reference must have been defined in stock module as type BOM.</br></br>"
        ' The version command help is shown only when versioning is on, since the commands are
        ' used only then.
        If useBomVersioning Then
            SummaryTop = SummaryTop & "<b>Version Control:</b></br>"
            SummaryTop = SummaryTop & "New versions will be automatically given a version number.</br></br>"
            SummaryTop = SummaryTop & "Each BOM version is identified by SbRef (Stock code) and SbVersion (Version number) combination.</br></br>"
            SummaryTop = SummaryTop & "New versions of a BOM are created by issuing commands in the SbCommand column:</br>"
            SummaryTop = SummaryTop & "__N to Create New Empty Version</br>"
            SummaryTop = SummaryTop & "__A to Activate Version</br>"
            SummaryTop = SummaryTop & "__C to Create Empty and Activate Version</br>"
            SummaryTop = SummaryTop & "__R to Retired</br>"
            SummaryTop = SummaryTop & "PostTrans will then update the Column (SbVersion) with the newly created version number and status if need be.</br>"
        End If
        SummaryTop = SummaryTop & "Unless specified, created records will have the following defaults:</br>"
        SummaryTop = SummaryTop & "_Description:<b>if blank use stock record description.</b></br>"
        SummaryTop = SummaryTop & Globals.templateStructure.tagDefinitions.GetDevNotesIfNeedBe()

        SummaryTop = SummaryTop & "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"
        ' The "__N"-style lines above become indented entries here.
        SummaryTop = SummaryTop.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim soDisplayOops As New zWindowManager.SummaryDisplayOptionsClass
        soDisplayOops.HideCancelALLBut = True
        Dim ans As String = Globals.windowManager.frmSummaryDisplay(Of String)(Globals.templateStructControl.GetCurrentAlCell, True, winTitle, SummaryTop, soDisplayOops)
        If ans = "OK" Then
            Me.Import_Static_TopLevel()
        End If

    End Sub
    ''' <summary>
    ''' Processes the current template row. It returns False for a length error, a failed lookup or
    ''' a cancel, and True after a save attempt or a Y/X command; LineEnd runs only on the save path
    ''' and the ErrorExit path.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean


        ' Counts the fields written from tag columns; nothing else here reads it.
        Dim BackALCode As Long = 0
        Dim BackRef As String = ""
        ImportRow = False
        Dim isNewrecord As Boolean = False
        Dim bomVersionIsNew As Boolean = False


        Dim bomVersinoControl As New ImportSage200manBOMversion
        Dim deleteRowLocal As Boolean = False
        Dim TagValueError As String = ""

        Dim reason As String = ""

        ' Tag 11 supplies the BOM code and tag 12 the description.
        Dim StartTagID As Long = 11
        Dim EndTagID As Long = 12

        ' The code is upper-cased before lookup; the stock message below notes that Sage 200 is
        ' case sensitive.
        Dim bomRef As String = UCase(Globals.templateStructure.TagRowImportGetString(Globals.templateStructure.tagDefinitions.GetTagByID(StartTagID), True, True))
        Dim bomVersion As String = Globals.templateStructure.TagRowImportGetString(Globals.templateStructure.tagDefinitions.GetTagByID(24), True, False)
        ' The raw version text (tag 24) is normalised by the BOM helper before it is used as a
        ' lookup key.
        bomVersion = Globals.acc.curDB.manufacturing.bom.bomCodeVersion.getBOMversionFromString(bomVersion)
        Dim t1 As zTag = Globals.templateStructure.tagDefinitions.GetTagByID(StartTagID)

        Dim bomDescription As String = Globals.templateStructure.TagRowImportGetString(Globals.templateStructure.tagDefinitions.GetTagByID(EndTagID), False, False)

        ' Codes longer than the tag's TextLength are reported; the row jumps to ErrorExit only if
        ' extractStopOnAndReportAnyErrors returns True.
        If Len(bomRef) > t1.TextLength Then
            TagValueError = "Code '" & bomRef & "' cannot not be longer than " & t1.TextLength
            If Globals.templateStructure.extractStopOnAndReportAnyErrors(TagValueError, t1.TagID) Then
                GoTo ErrorExit
            End If
        End If

        Globals.setLastPos(ProcName & ":Find record " & bomRef, "")
        Globals.windowManager.frmStatusUpdate("", "Importing record:" & bomRef & " " & bomDescription)


        ' Stays Nothing when the code is empty; the step below then creates a blank record.
        Dim localBom As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord = Nothing
        If bomRef <> "" Then
            ' A miss on code plus version marks the row as a new record.
            If Not Globals.acc.curDB.manufacturing.bom.GetRecord(bomRef, bomVersion, False) Then
                isNewrecord = True
                ' A new BOM needs an existing stock item; if it is missing, the user is told, the
                ' cursor moves to the cell of tag 8, and the row exits without LineEnd.
                If Not Globals.acc.curDB.stock.validate(bomRef, reason) Then
                    MsgBox("Cannot find BOM Code item '" & bomRef & "' (Sage 200 is case sensitive)", MsgBoxStyle.Critical, Globals.ApplicationName)
                    Globals.templateStructure.RowCurrent_MoveToCellbyTagID(8)
                    ImportRow = False
                    GoTo exitRoutine
                End If

                ' The stock record cached by validate is checked; an item built as a component
                ' must first be converted to built, and the row stops if that fails.
                If Globals.acc.curDB.stock.rec.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.BuiltAsAComponent Then
                    'change to built
                    If Not bomVersinoControl.convertToBuilt(bomRef, localBom) Then
                        ImportRow = False
                        GoTo exitRoutine
                    End If
                Else
                End If

                ' The new record is created from the stock code and its Reference is set to the
                ' upper-cased code.
                localBom = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.CreateNew(bomRef, True, True)
                localBom.Reference = bomRef

                ' With versioning, the row is marked in tag 27 and the log, ":NEW" is added to the
                ' posted note, and the command cell (tag 3) is cleared before the command is read
                ' from tag 3 below.
                If useBomVersioning Then
                    Dim newRef As String = localBom.VersionCoordinator.MostRecentBomVersionNumber
                    Globals.templateStructure.RowCurrent_SetCellValueByTagID(27, "N,New")
                    Globals.templateStructure.RowCurrent_SetCellValueByTagID(3, "")
                    Globals.templateStructure.RowExtractTagSet(1, "Created New Version", True)
                    extraOnEndOfPosted = extraOnEndOfPosted & ":NEW"
                    ' A blank version means the saved version number must be written back to the
                    ' row after Update.
                    If bomVersion = "" Then
                        bomVersionIsNew = True
                    End If
                End If
            Else
                ' For an existing BOM the cached record becomes the one edited, and the helper's
                ' cache is cleared so a later lookup queries again.
                localBom = Globals.acc.curDB.manufacturing.bom.rec
                Globals.acc.curDB.manufacturing.bom.ResetCacheSoft()
            End If
        End If


        ' Tag 3 holds the version command (N, A, C, R and others that runCommand handles).
        Dim BOMITEMcommand As String = Globals.templateStructure.TagRowImportGetString(Globals.templateStructure.tagDefinitions.GetTagByID(3), True, True)
        If BOMITEMcommand <> "" Then

            Dim LocalobjItems As New ImportSage200manBOMLines.ImportSage200manBOMitemwriteToAllSameRows
            ' runCommand gets the inherited deleteRow and counters; if it returns False the row
            ' ends at exitRoutine without a save or LineEnd.
            If Not bomVersinoControl.runCommand(LocalobjItems, BOMITEMcommand, deleteRow, localBom, bomRef, bomVersion, useBomVersioning, ProcName, Count_Delete, Count_Error, extraOnEndOfPosted, False) Then
                GoTo exitRoutine

            End If
            LocalobjItems = Nothing
            If BOMITEMcommand = "Y" Or BOMITEMcommand = "X" Then Return True ' the row's bill is deleted (or its failure written): it is not saved again

        End If

        ' Reached when the code was empty: an empty record is created and treated as new.
        If IsNothing(localBom) Then
            isNewrecord = True
            localBom = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.CreateNew()
        Else
        End If


        Globals.setLastPos(ProcName & " : Initialisation Do Tags ", "")

        ' Walks every defined tag once; tags with a spreadsheet column are read from the row, and
        ' the others may supply defaults.
        For Each TagKeyPair As KeyValuePair(Of Long, zTag) In Globals.templateStructure.tagDefinitions.tagList

            Dim t As zTag = TagKeyPair.Value

            ' On a development machine a tag flagged STOPcode halts in the debugger at these
            ' points.
            If runningOnDevMachine Then
                If t.STOPcode Then
                    Stop
                End If
            End If


            ' Only tags mapped to a column and not read-only are imported from the row.
            If t.ExcelColumnNo > 0 Then
                If Not t.ReadOnlyValue Then
                    Globals.setLastPos(ProcName & ":Get value record " & bomRef, "")
                    If runningOnDevMachine Then
                        If t.STOPcode Then
                            Stop
                        End If
                    End If

                    ' isNewrecord is passed in, so the template can treat a new record differently
                    ' from an update when it reads the value.
                    Dim cellValue As Object = Globals.templateStructure.TagRowImportGet(TagKeyPair.Value, isNewrecord, False, True, False, True)
                    Dim doSet As Boolean = False
                    ' Tags flagged for manual import are handled in the Select below and never
                    ' written through Fields by name.
                    If t.ProcessManuallyImport Then
                        Globals.setLastPos(ProcName & ":Get value record " & bomRef & " " & t.PostransName & " = " & t.SQLName, "X")
                        If runningOnDevMachine Then
                            If t.STOPcode Then
                                Stop
                            End If
                        End If
                        doSet = False
                        '< Manual Data Writing - Any bom specific data needs to be written here so it can be edited into the bom record
                        Select Case TagKeyPair.Value.TagID
                            ' The version is assigned only on a new record with a non-blank value;
                            ' an existing record's version is never changed here.
                            Case 24
                                If isNewrecord Then
                                    If cellValue <> "" Then
                                        localBom.BomVersion = CStr(cellValue)
                                    End If
                                End If
                            ' A non-blank reason is looked up and attached, with the helper's
                            ' cache cleared; an unknown code sets TagValueError for the error
                            ' check below.
                            Case 26
                                If cellValue <> "" Then
                                    If Globals.acc.curDB.manufacturing.reasons.GetRecord(CStr(cellValue), False) Then
                                        localBom.BomReasonForHoldObject = Globals.acc.curDB.manufacturing.reasons.rec
                                        Globals.acc.curDB.manufacturing.reasons.ResetCacheSoft()
                                    Else
                                        TagValueError = "Invalid Reason '" & cellValue & "'"
                                    End If
                                Else
                                    ' A blank reason cell removes any hold reason already on the
                                    ' record.
                                    If Not IsNothing(localBom.BomReasonForHoldObject) Then
                                        localBom.BomReasonForHoldObject = Nothing
                                    End If
                                End If
                            Case 27
                                '<used in 6pre 20.
                            Case 1001 To 1020

                        End Select
                    Else
                        ' Automatic tags set their error message first; then, when the tag has a
                        ' ConID, the value is validated and a failure ends the row without a save.
                        setAutoImportErrorMessage(TagKeyPair.Value)
                        Select Case TagKeyPair.Value.TagID
                        End Select
                        If TagKeyPair.Value.ConID > 0 Then
                            If Not Globals.accLookup.validate(TagKeyPair.Value) Then
                                GoTo exitRoutine
                            End If
                        End If
                        doSet = True

                    End If

                    ' The value is written to the record field named by the tag's SQLName;
                    ' LastErrorPosition2 is set first so a failure here can be traced to the tag.
                    If doSet Then
                        Globals.LastErrorPosition2 = "Setting PostTrans tag '" & t.PostransName & "' which is defined as Sage 200 fieldname '" & t.SQLName & "' = " & cellValue

                        localBom.Fields.Item(t.SQLName).Value = cellValue
                        BackALCode += 1

                    End If

                    ' The error check runs after each imported tag, so a stopping error skips the
                    ' remaining tags and the save.
                    If Globals.templateStructure.extractStopOnAndReportAnyErrors(TagValueError, t.TagID) Then
                        GoTo ErrorExit
                    End If
                End If

            Else
                ' Columnless tags set their default only on new records and only when DefaultValue
                ' is not blank.
                If isNewrecord Then
                    If t.DefaultValue <> "" Then
                        Globals.setLastPos(ProcName & " : Set default value " & bomRef & " " & t.PostransName & " = " & t.DefaultValue, "X")
                        localBom.Fields(t.SQLName).Value = Globals.templateStructure.TagRowImportGetDefaultValue(TagKeyPair.Value)
                    End If
                End If
            End If

            t = Nothing
        Next
        Globals.templateStructure.RowImportEndProcess()
        Globals.setLastPos(ProcName & " : End of process", "X")


        Dim msgName
        If isNewrecord Then
            msgName = "Add Labour rec " & bomRef
        Else
            msgName = "Update Labour rec " & bomRef
        End If


        Dim TypeName As String = "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord"
        ' Allowable exceptions are registered for this record before the save, so HandleException
        ' can use them below.
        Globals.acc.exceptionHandler.AddAllowables(localBom, TypeName)

' Retry point: going back here re-runs the description fill, Update and any activation.
TryAgain:
        Try
            ' A blank description is filled from the stock item's name before saving.
            If localBom.Description = "" Then
                localBom.Description = Globals.acc.curDB.stock.GetName(bomRef)
            End If

            localBom.Update()

            If useBomVersioning Then
                ' Command C activates the version only after Update, since the record must be
                ' saved first.
                If BOMITEMcommand = "C" Then
                    Dim LocalobjItems As New ImportSage200manBOMLines.ImportSage200manBOMitemwriteToAllSameRows
                    If Not bomVersinoControl.makeActive(LocalobjItems, localBom, bomRef, bomVersion, useBomVersioning, ProcName, Count_Delete, Count_Error, extraOnEndOfPosted, False) Then
                        GoTo exitRoutine
                    End If
                    LocalobjItems = Nothing

                End If

                ' Writes the generated version string back into the tag 24 cell.
                If bomVersionIsNew Then
                    Globals.templateStructure.RowCurrent_SetCellValueByTagID(24, Globals.acc.curDB.manufacturing.bom.bomCodeVersion.getBOMversionString(localBom))
                End If
            End If


        Catch ae As Sage.Accounting.Exceptions.SageAccountingException

            Dim cancel As Boolean = False
            Dim ans As zsage200exceptionHandler.handleExceptionResponds
            ' The handler decides between retrying and cancelling; if it chooses neither, the row
            ' goes on to LineEnd with TagValueError.
            ans = Globals.acc.exceptionHandler.HandleException(localBom, TypeName, msgName, ae, TagValueError, cancel, "")
            If ans = zsage200exceptionHandler.handleExceptionResponds.TryAgain Then
                GoTo TryAgain
            ElseIf cancel Then
                ' A cancel returns False at once, skipping LineEnd.
                Return False
            End If

        Catch ex As Exception
            ' Other exceptions become TagValueError; a missing stock item gets its own message and
            ' all others include the exception text.
            Select Case ex.Message
                Case "The specified Stock Item could not be found."
                    TagValueError = bomRef & " no corrisponding stock record exists"

                Case Else
                    TagValueError = "The " & Me.TableName & " could Not be written. " & ex.Message

            End Select

        End Try


        ' Reached after a successful save and also after a caught exception that was not
        ' cancelled, so the row returns True and any error goes to LineEnd.
        ImportRow = True


' The length and tag-error jumps land here with ImportRow still False, and LineEnd still records
' the row.
ErrorExit:
        LineEnd(TagValueError, isNewrecord) '< check normal or error exit ononly last line of error
        bomVersinoControl = Nothing
' Used by early exits that must skip LineEnd.
exitRoutine:
    End Function

    ''' <summary>
    ''' Always returns True; no tag checks run.
    ''' </summary>
    Public Function validateTags() As Boolean
        Return True
    End Function
End Class
