' Import summaries used by the transaction, adjustment, expense, timesheet, stock bin and project
' imports. Same pattern as objImportSummary.vb: AddItem collects, GetSummaryTxt writes an HTML table.

Public Class ImportTransSummary

    ''' <summary>
    ''' Title heads the first column. QtyMask and PriceMask are Format patterns for quantity and
    ''' money cells.
    ''' </summary>
    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    ''' <summary>
    ''' One accumulated row: its totals start at zero, and each AddItem with the same key and
    ''' project adds to them.
    ''' </summary>
    Public Class recordLine
        Public Qty As Double = 0
        Public Net As Double = 0
        Public Tax As Double = 0
        Public Cost As Double = 0
        Public Project As String = ""
    End Class

    ''' <summary>
    ''' Keyed by item key, a tab, then project, so the same code under two projects gives two rows.
    ''' </summary>
    Dim summaryList As New Dictionary(Of String, recordLine)

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub

    ''' <summary>
    ''' Lines with the same key and project add into one row.
    ''' </summary>
    Public Sub AddItem(ByVal Key As String, ByVal Qty As Double, ByVal Net As Double, ByVal Tax As Double, ByVal Cost As Double, ByVal Project As String)
        ' Example: AddItem("A1",2,10,2,0,"P1") then AddItem("A1",3,15,3,0,"P1") give one row A1
        ' with qty 5, net 25 and tax 5. The same calls with project P2 would add a second row.
        Dim lKey As String = Key & vbTab & Project
        If Not summaryList.ContainsKey(lKey) Then
            summaryList.Add(lKey, New recordLine With {.Project = Project})
        End If
        With summaryList(lKey)
            .Qty += Qty
            .Net += Net
            .Tax += Tax
            .Cost += Cost
        End With
    End Sub

    ''' <summary>
    ''' Code, qty and (when ShowPrices) net and tax; the project column when HasJobEntries.
    ''' </summary>
    Public Sub GetSummaryTxt(ByVal html As HTMLSummary, ByVal HasJobEntries As Boolean, ByVal ShowPrices As Boolean, ByVal iWidth As Integer)
        html.TableWidth = iWidth
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        ' Column 1 holds the indented code and is left-aligned; every other column is
        ' right-aligned.
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.TableStart()
        ' When their flag is off, the Net, Tax and Project headings and cells are passed as empty
        ' strings. The table therefore keeps the same five positional columns either way.
        html.TableHeader(Title, "Qty", If(ShowPrices, "Net", ""), If(ShowPrices, "Tax", ""), If(HasJobEntries, "Project", ""))
        For Each line As KeyValuePair(Of String, recordLine) In summaryList
            With line.Value
                ' Only the text before the tab is shown, because the project has its own column.
                ' The non-breaking spaces indent the code under the title.
                html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & Split(line.Key, vbTab)(0), Format(.Qty, QtyMask), If(ShowPrices, Format(.Net, PriceMask), ""), If(ShowPrices, Format(.Tax, PriceMask), ""), If(HasJobEntries, .Project, ""))
            End With
        Next
        html.TableEnd()
    End Sub

    Public Sub GetSummaryTxtNoQtyCost(ByVal html As HTMLSummary, ByVal HasJobEntries As Boolean, ByVal iWidth As Integer)
        html.TableWidth = iWidth
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.TableStart()
        ' Qty is left out here, and net and tax are always shown, with no ShowPrices switch.
        html.TableHeader(Title, "Net", "Tax", If(HasJobEntries, "Project", ""))
        For Each line As KeyValuePair(Of String, recordLine) In summaryList
            With line.Value
                html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & Split(line.Key, vbTab)(0), Format(.Net, PriceMask), Format(.Tax, PriceMask), If(HasJobEntries, .Project, ""))
            End With
        Next
        html.TableEnd()
    End Sub

End Class

''' <summary>
''' Unlike ImportTransSummary, lines are never merged. A List of pairs keeps every adjustment line,
''' repeats of the same key included, in the order added.
''' </summary>
Public Class ImportTransSummaryADJ

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    Public Class recordLine
        Public Qty As Double = 0
        Public LineText As String = ""
        Public CostPrice As Double = 0
        Public StdPrice As Double = 0
        Public Project As String = ""
        Public CostCode As String = ""
        Public GoesBelowZero As Boolean = False
    End Class

    Dim summaryList As New List(Of KeyValuePair(Of String, recordLine))

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub

    ''' <summary>
    ''' One row per adjustment line; GoesBelowZero shows the row in red.
    ''' </summary>
    Public Sub AddItem(ByVal Key As String, ByVal Qty As Double, ByVal LineText As String, ByVal CostPrice As Double, ByVal StdPrice As Double, ByVal Project As String, ByVal CostCode As String, ByVal GoesBelowZero As Boolean)
        summaryList.Add(New KeyValuePair(Of String, recordLine)(Key, New recordLine With {.Qty = Qty, .LineText = LineText, .CostPrice = CostPrice, .StdPrice = StdPrice, .Project = Project, .CostCode = CostCode, .GoesBelowZero = GoesBelowZero}))
    End Sub

    ''' <summary>
    ''' Builds the first cell: the indented key, then LineText on a small second line when it is not
    ''' empty. The whole cell is wrapped in a red font when the line takes stock below zero.
    ''' </summary>
    Private Function KeyText(line As KeyValuePair(Of String, recordLine)) As String
        Dim t As String = " &nbsp;&nbsp;&nbsp;&nbsp; " & line.Key
        If line.Value.LineText <> "" Then t &= "<br>&nbsp;&nbsp;&nbsp;&nbsp;<small>" & line.Value.LineText & "</small>"
        If line.Value.GoesBelowZero Then t = "<font color=""red"">" & t & "</font>"
        Return t
    End Function

    Public Sub GetSummaryTxtWithJobs(ByVal html As HTMLSummary)
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.TableStart()
        html.TableHeader(Title, "Qty", "Cost", "Std Price", "Project", "Cost Code")
        For Each line As KeyValuePair(Of String, recordLine) In summaryList
            With line.Value
                ' GoesBelowZero is passed again as TableRow's last argument after four empty
                ' cells. This is in addition to the red font from KeyText.
                html.TableRow(KeyText(line), Format(.Qty, QtyMask), Format(.CostPrice, PriceMask), Format(.StdPrice, PriceMask), .Project, .CostCode, "", "", "", "", .GoesBelowZero)
            End With
        Next
        html.TableEnd()
    End Sub

    Public Sub GetSummaryTxtNoJobs(ByVal html As HTMLSummary)
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.TableStart()
        ' Only four headings here; the project and cost code cells in each row are empty.
        html.TableHeader(Title, "Qty", "Cost", "Std Price")
        For Each line As KeyValuePair(Of String, recordLine) In summaryList
            With line.Value
                html.TableRow(KeyText(line), Format(.Qty, QtyMask), Format(.CostPrice, PriceMask), Format(.StdPrice, PriceMask), "", "", "", "", "", "", .GoesBelowZero)
            End With
        Next
        html.TableEnd()
    End Sub

End Class

Public Class ImportTransSummaryExpense

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    Public Class recordLine
        Public Name As String = ""
        Public Qty As Double = 0
        Public Value As Double = 0
        Public Tax As Double = 0
        Public Project As String = ""
        Public ProjectItem As String = ""
        Public TaxRate As String = ""
        Public ExtraText As String = ""
    End Class

    Dim summaryList As New Dictionary(Of String, recordLine)

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub

    ''' <summary>
    ''' Lines with the same key add their qty, value and tax into one row.
    ''' </summary>
    Public Sub AddItem(ByVal Key As String, ByVal Name As String, ByVal Qty As Double, ByVal Value As Double, ByVal Tax As Double, ByVal Project As String, ByVal ProjectItem As String, ByVal TaxRate As String, ByVal ExtraText As String)
        If Not summaryList.ContainsKey(Key) Then
            ' Name, project, project item, tax rate and extra text come from the first line with
            ' this key. Later lines add only qty, value and tax, so a different name or project on
            ' them is not shown.
            summaryList.Add(Key, New recordLine With {.Name = Name, .Project = Project, .ProjectItem = ProjectItem, .TaxRate = TaxRate, .ExtraText = ExtraText})
        End If
        With summaryList(Key)
            .Qty += Qty
            .Value += Value
            .Tax += Tax
        End With
    End Sub

    ''' <summary>
    ''' With the tax override the value is net and a tax column follows; else the value is gross.
    ''' </summary>
    Public Sub GetSummaryTxt(ByVal html As HTMLSummary, ByVal taxOverideIsON As Boolean)
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.TableStart()
        ' Without the override, the value column is labelled Gross and the tax cell stays empty,
        ' although Tax is still summed.
        If taxOverideIsON Then
            html.TableHeader(Title, "Qty", "Net", "Tax", "Tax %", "Project", "Project Item")
        Else
            html.TableHeader(Title, "Qty", "Gross", "", "Tax %", "Project", "Project Item")
        End If
        For Each line As KeyValuePair(Of String, recordLine) In summaryList
            With line.Value
                ' When ExtraText is present, it goes under the name on a small second line.
                html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & .Name & If(.ExtraText <> "", "<br><small>" & .ExtraText & "</small>", ""), Format(.Qty, QtyMask), Format(.Value, PriceMask), If(taxOverideIsON, Format(.Tax, PriceMask), ""), .TaxRate, .Project, .ProjectItem)
            End With
        Next
        html.TableEnd()
    End Sub

End Class

''' <summary>
''' Entries are kept in a List, never merged, and GetSummaryTxt follows them with a total row.
''' </summary>
Public Class ImportTransSummaryTime

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    Public Class recordLine
        Public WorksNumber As String = ""
        Public WorkDate As Date
        Public Hours As Double = 0
        Public Cost As Double = 0
        Public Charge As Double = 0
        Public Project As String = ""
        Public ProjectItem As String = ""
        Public ExtraText As String = ""
        Public StrongFlg As Boolean = False
    End Class

    Dim summaryList As New List(Of recordLine)

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub

    ''' <summary>
    ''' One row per timesheet entry, in the order posted.
    ''' </summary>
    Public Sub AddItem(ByVal WorksNumber As String, ByVal WorkDate As Date, ByVal Hours As Double, ByVal Cost As Double, ByVal Charge As Double, ByVal Project As String, ByVal ProjectItem As String, ByVal ExtraText As String, ByVal StrongFlg As Boolean)
        summaryList.Add(New recordLine With {.WorksNumber = WorksNumber, .WorkDate = WorkDate, .Hours = Hours, .Cost = Cost, .Charge = Charge, .Project = Project, .ProjectItem = ProjectItem, .ExtraText = ExtraText, .StrongFlg = StrongFlg})
    End Sub

    Public Sub GetSummaryTxt(ByVal html As HTMLSummary)
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.TableStart()
        html.TableHeader(Title, "Date", "Hours", "Cost", "Charge", "Project", "Project Item", "")
        Dim totHours As Double = 0, totCost As Double = 0, totCharge As Double = 0
        For Each l As recordLine In summaryList
            ' StrongFlg is passed as TableRow's last argument, after the empty padding cells.
            html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & l.WorksNumber, Format(l.WorkDate, "ddd dd/MM/yyyy"), Format(l.Hours, QtyMask), Format(l.Cost, PriceMask), Format(l.Charge, PriceMask), l.Project, l.ProjectItem, l.ExtraText, "", "", l.StrongFlg)
            totHours += l.Hours
            totCost += l.Cost
            totCharge += l.Charge
        Next
        ' The totals are summed in the same loop. The total row passes True where the entries pass
        ' StrongFlg.
        html.TableRow("<b>Total</b>", "", Format(totHours, QtyMask), Format(totCost, PriceMask), Format(totCharge, PriceMask), "", "", "", "", "", True)
        html.TableEnd()
    End Sub

End Class

''' <summary>
''' Holds one quantity per key text.
''' </summary>
Public Class ImportTransSummaryStkBin

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    Dim summaryList As New Dictionary(Of String, Double)

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub

    ''' <summary>
    ''' Quantities for the same item/bin text add into one row.
    ''' </summary>
    Public Sub AddItem(ByVal Key As String, ByVal Qty As Double)
        ' Example: AddItem("K", 4) then AddItem("K", -1) leave 3 for K.
        If summaryList.ContainsKey(Key) Then
            summaryList(Key) += Qty
        Else
            summaryList.Add(Key, Qty)
        End If
    End Sub

    ''' <summary>
    ''' The Title parameter hides the field of the same name, so the heading comes from the caller.
    ''' </summary>
    Public Sub GetSummaryTxt(ByVal html As HTMLSummary, ByVal Title As String, ByVal QtyHeading As String)
        ' An empty summary writes nothing, not even the table header.
        If summaryList.Count = 0 Then Exit Sub
        html.TableWidth = 80
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        ' The key column gets 70 percent, leaving the rest for the single quantity column.
        html.colWidthsPercent(1) = 70
        html.TableStart()
        html.TableHeader(Title, QtyHeading)
        For Each line As KeyValuePair(Of String, Double) In summaryList
            html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & line.Key, Format(line.Value, QtyMask))
        Next
        html.TableEnd()
    End Sub

End Class

''' <summary>
''' Keeps in and out quantities apart per key, so a key moved both ways shows both totals rather
''' than a net figure.
''' </summary>
Public Class ImportTransSummaryStkBinInOut

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    Public Class recordInOut
        Public QtyIn As Double = 0
        Public QtyOut As Double = 0
    End Class

    Dim summaryList As New Dictionary(Of String, recordInOut)

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub

    Public Sub AddItem(ByVal Key As String, ByVal QtyIn As Double, ByVal QtyOut As Double)
        ' Example: AddItem("K",5,0) then AddItem("K",0,2) leave In 5 and Out 2 for K.
        If Not summaryList.ContainsKey(Key) Then summaryList.Add(Key, New recordInOut)
        summaryList(Key).QtyIn += QtyIn
        summaryList(Key).QtyOut += QtyOut
    End Sub

    Public Sub GetSummaryTxt(ByVal html As HTMLSummary, ByVal Title As String, ByVal InHeading As String, ByVal OutHeading As String)
        If summaryList.Count = 0 Then Exit Sub
        html.TableWidth = 80
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        ' The key column gets 60 percent here, since two number columns share the rest.
        html.colWidthsPercent(1) = 60
        html.TableStart()
        html.TableHeader(Title, InHeading, OutHeading)
        For Each line As KeyValuePair(Of String, recordInOut) In summaryList
            html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & line.Key, Format(line.Value.QtyIn, QtyMask), Format(line.Value.QtyOut, QtyMask))
        Next
        html.TableEnd()
    End Sub

End Class

Public Class ImportJobSummary

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    Public Class recordJob
        Public Text As String = ""
        Public CostQty As Double = 0
        Public CostVal As Double = 0
        Public RevQty As Double = 0
        Public RevVal As Double = 0
    End Class

    ''' <summary>
    ''' A SortedDictionary keyed by row number, so rows print in ascending RowNo order.
    ''' </summary>
    Dim summaryList As New SortedDictionary(Of Long, recordJob)

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub

    ''' <summary>
    ''' One row per project tree line, in row order; RowNo counts the rows added.
    ''' </summary>
    Public Sub AddItem(ByRef RowNo As Long, ByVal Text As String, ByVal CostQty As Double, ByVal CostVal As Double, ByVal RevQty As Double, ByVal RevVal As Double)
        ' RowNo is ByRef, so the caller's counter advances and its new value becomes the key. If
        ' the counter is reset to a number already used, the call replaces that row instead of
        ' adding one.
        RowNo += 1
        summaryList(RowNo) = New recordJob With {.Text = Text, .CostQty = CostQty, .CostVal = CostVal, .RevQty = RevQty, .RevVal = RevVal}
    End Sub

    Public Sub GetSummaryTxt(ByVal html As HTMLSummary, ByVal Title As String, ByVal CostQtyHeading As String, ByVal CostValHeading As String, ByVal RevQtyHeading As String, ByVal RevValHeading As String)
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.TableStart()
        html.TableHeader(Title, CostQtyHeading, CostValHeading, RevQtyHeading, RevValHeading)
        For Each line As KeyValuePair(Of Long, recordJob) In summaryList
            With line.Value
                ' Text is printed as given, with none of the indent the other summaries add.
                html.TableRow(.Text, Format(.CostQty, QtyMask), Format(.CostVal, PriceMask), Format(.RevQty, QtyMask), Format(.RevVal, PriceMask))
            End With
        Next
        html.TableEnd()
    End Sub

End Class
