''' <summary>
''' Collects keyed totals or rows from an imported source file and writes them as HTML tables
''' through an HTMLSummary object. Each class keeps a dictionary keyed by a caller string. Its
''' AddItem calls either create a record the first time a key is seen or update the existing one. A
''' later GetSummaryTxt call sets the table layout, writes a header and then one row per dictionary
''' entry. The summing classes add repeated keys together, while the mapping class keeps only the
''' first record for each field.
''' </summary>
Public Class ImportTransSummarySingle

    ' Basic HTML report, for Debug and reporting on imported ssource file
    ' Heading & Single Values

    Private Title As String = ""
    Private QtyMask As String = ""
    ''' <summary>
    ''' PriceMask is the VB Format pattern applied to every value in this table; with "#,##0.00", a
    ''' total of 1234.5 prints as "1,234.50".
    ''' </summary>
    Private PriceMask As String = ""

    ''' <summary>
    ''' A class rather than a structure, so summaryList(Key).valDbl += updates the stored record in
    ''' place without reassigning it.
    ''' </summary>
    Public Class recordSingle
        Public valDbl As Double = 0
    End Class

    ''' <summary>
    ''' Uses the default string comparer, which is ordinal and case-sensitive, so "Sales" and
    ''' "sales" become two separate rows.
    ''' </summary>
    Dim summaryList As New Dictionary(Of String, recordSingle)

    ' *****************************************************************************************************************
    ' Initial routine
    ' *****************************************************************************************************************

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub


    ''' <summary>
    ''' Running sum per key: AddItem("A", 10) followed by AddItem("A", -2.5) leaves A at 7.5.
    ''' </summary>
    Public Sub AddItem(ByVal Key As String, ByVal ValueToAdd As Double)

        If summaryList.ContainsKey(Key) Then
            summaryList(Key).valDbl += ValueToAdd
        Else
            Dim newAdd As recordSingle

            newAdd = New recordSingle
            newAdd.valDbl = ValueToAdd

            summaryList.Add(Key, newAdd)
        End If

    End Sub

    ''' <summary>
    ''' The Title parameter shadows the field inside this method, so the heading comes from the
    ''' argument and not from the constructor value.
    ''' </summary>
    Public Sub GetSummaryTxt(ByVal html As HTMLSummary, ByVal Title As String)

        html.TableWidth = 80
        html.TableBorder = 0

        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        ' Column 1 is switched back to left alignment after the all-right call, so labels sit left
        ' while numbers align right.
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.colWidthsPercent(1) = 70

        html.TableStart()
        html.TableHeader(Title, "Value")

        For Each line As KeyValuePair(Of String, recordSingle) In summaryList
            ' The key is indented with four non-breaking spaces so the rows sit visually under the
            ' heading.
            html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & line.Key, Format(line.Value.valDbl, PriceMask))
        Next

        html.TableEnd()
    End Sub

End Class

Public Class ImportTransSummaryProjAdj

    ' Basic HTML report, for Debug and reporting on imported ssource file
    ' Heading & crdb

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""
    Private TLTaxCode As String = ""

    ''' <summary>
    ''' Unlike the other records, this one carries a tax code string that is stored alongside the
    ''' summed amounts.
    ''' </summary>
    Public Class recordCrDb
        Public Cr As Double = 0
        Public Db As Double = 0
        Public Qty As Double = 0
        Public TLTaxCode As String = ""
    End Class

    Dim summaryList As New Dictionary(Of String, recordCrDb)

    ' *****************************************************************************************************************
    ' Initial routine
    ' *****************************************************************************************************************

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub


    ''' <summary>
    ''' The argument order is Db then Cr. Amounts and quantity are summed for a repeated key, but
    ''' the tax code is taken only from the first call, so later tax codes for the same key are
    ''' ignored.
    ''' </summary>
    Public Sub AddItem(ByVal Key As String, ByVal Db As Double, ByVal Cr As Double, ByVal Qty As Double, ByVal TLTaxCode As String)

        If summaryList.ContainsKey(Key) Then
            summaryList(Key).Cr += Cr
            summaryList(Key).Db += Db
            summaryList(Key).Qty += Qty
        Else
            Dim newAdd As recordCrDb

            newAdd = New recordCrDb
            newAdd.Cr = Cr
            newAdd.Db = Db
            newAdd.Qty = Qty
            newAdd.TLTaxCode = TLTaxCode

            summaryList.Add(Key, newAdd)
        End If

    End Sub

    ''' <summary>
    ''' Writes five columns. Debit and credit are formatted with PriceMask, quantity with QtyMask,
    ''' and the tax code is written as stored.
    ''' </summary>
    Public Sub GetSummaryTxt(ByVal html As HTMLSummary, ByVal Title As String, Optional Debit As String = "Debit", Optional Credit As String = "Credit", Optional Qty As String = "Qty", Optional TaxCode As String = "TaxCode")

        html.TableWidth = 80
        html.TableBorder = 0

        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.colWidthsPercent(1) = 70

        html.TableStart()
        html.TableHeader(Title, Debit, Credit, Qty, TaxCode)

        For Each line As KeyValuePair(Of String, recordCrDb) In summaryList
            html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & line.Key, Format(line.Value.Db, PriceMask), Format(line.Value.Cr, PriceMask), Format(line.Value.Qty, QtyMask), line.Value.TLTaxCode)
        Next

        html.TableEnd()
    End Sub

End Class

Public Class ImportTransSummaryCrDb

    ' Basic HTML report, for Debug and reporting on imported ssource file
    ' Heading & crdb

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    Public Class recordCrDb
        Public Cr As Double = 0
        Public Db As Double = 0
        ''' <summary>
        ''' Marks a key whose allocation did not cover the outstanding amount when first recorded.
        ''' It is cleared once the credits add up to the debit.
        ''' </summary>
        Public PartialAlloc As Boolean = False
    End Class

    Dim summaryList As New Dictionary(Of String, recordCrDb)

    ' *****************************************************************************************************************
    ' Initial routine
    ' *****************************************************************************************************************

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub


    Public Sub AddItem(ByVal Key As String, ByVal Db As Double, ByVal Cr As Double)

        If summaryList.ContainsKey(Key) Then
            summaryList(Key).Cr += Cr
            summaryList(Key).Db += Db
        Else
            Dim newAdd As recordCrDb

            newAdd = New recordCrDb
            newAdd.Cr = Cr
            newAdd.Db = Db

            summaryList.Add(Key, newAdd)
        End If

    End Sub

    ''' <summary>
    ''' Tracks receipt allocations per key. The first call stores the outstanding amount as Db and
    ''' the allocation as Cr. Later calls add only to Cr, leaving Db fixed. Example: outstanding 100
    ''' with 60 allocated and partial True, then 40 more gives Cr 100 equal to Db, which clears the
    ''' flag. A further 10 gives 110 over 100 and sets the error text.
    ''' </summary>
    Public Sub AddItemForRecipts(ByVal Key As String, ByVal OutStandingAmountInCurrency As Double, ByVal allocateAmount As Double, ByVal PartialAlloc As Boolean, ByRef allocationErrorText As String)

        If summaryList.ContainsKey(Key) Then
            With summaryList(Key)
                .Cr += allocateAmount

                ' allocationErrorText is ByRef and is only written here. When there is no
                ' over-allocation, the caller's value is left unchanged. This check runs only for
                ' a key that is already present.
                If .Cr > .Db Then allocationErrorText = "ERROR: Trying to over allocate with two or more transactions.  Match by '" & Key & "' allocation total:" & .Cr & " Outstanding:" & .Db

                ' This is an exact Double comparison, so the partial flag clears only when the
                ' accumulated credit matches the outstanding amount exactly.
                If .Cr = .Db Then .PartialAlloc = False
            End With
        Else
            Dim newAdd As recordCrDb

            newAdd = New recordCrDb
            newAdd.Cr = allocateAmount
            newAdd.Db = OutStandingAmountInCurrency
            newAdd.PartialAlloc = PartialAlloc

            summaryList.Add(Key, newAdd)
        End If
    End Sub


    ''' <summary>
    ''' Receipt variant of the table: keys are shown bold, and partially allocated keys get a
    ''' "Partial" marker after the key.
    ''' </summary>
    Public Sub GetSummaryTxtForRecipts(ByVal html As HTMLSummary, ByVal Title As String, Optional Debit As String = "Debit", Optional Credit As String = "Credit")

        html.TableWidth = 80
        html.TableBorder = 0

        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.colWidthsPercent(1) = 70

        html.TableStart()
        html.TableHeader(Title, Debit, Credit)

        For Each line As KeyValuePair(Of String, recordCrDb) In summaryList
            With line.Value
                If .PartialAlloc Then
                    html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; <b>" & line.Key & "</b> <strong>Partial</strong>", Format(line.Value.Db, PriceMask), Format(line.Value.Cr, PriceMask))
                Else
                    html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; <b>" & line.Key & "</b>", Format(line.Value.Db, PriceMask), Format(line.Value.Cr, PriceMask))
                End If
            End With
        Next

        html.TableEnd()
    End Sub


    ''' <summary>
    ''' Plain debit/credit table that ignores PartialAlloc and does not bold the key.
    ''' </summary>
    Public Sub GetSummaryTxt(ByVal html As HTMLSummary, ByVal Title As String, Optional Debit As String = "Debit", Optional Credit As String = "Credit")

        html.TableWidth = 80
        html.TableBorder = 0

        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.colWidthsPercent(1) = 70

        html.TableStart()
        html.TableHeader(Title, Debit, Credit)

        For Each line As KeyValuePair(Of String, recordCrDb) In summaryList
            html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & line.Key, Format(line.Value.Db, PriceMask), Format(line.Value.Cr, PriceMask))
        Next

        html.TableEnd()
    End Sub

End Class

Public Class ImportTransSummaryMapping

    ' Basic HTML report, for Debug and reporting on imported ssource file
    ' with mapping rows

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    Public Class recordMapping
        Public Field As String = ""
        Public VALUE As String = ""
        Public Description As String = ""
        Public Ref As String = ""
    End Class

    ''' <summary>
    ''' Keyed by field name, so each field appears at most once in the table.
    ''' </summary>
    Dim summaryList As New Dictionary(Of String, recordMapping)


    ' *****************************************************************************************************************
    ' Initial routine
    ' *****************************************************************************************************************

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub


    ''' <summary>
    ''' The first call for a field wins. Later calls with the same field are dropped rather than
    ''' merged, so the stored value, description and ref stay as first given.
    ''' </summary>
    Public Sub AddItem(ByVal _Field As String, ByVal _Description As String, ByVal _Ref As String, ByVal _VALUE As String)

        Dim lKey = _Field

        If Not summaryList.ContainsKey(lKey) Then
            Dim record As New recordMapping
            With record
                .Field = _Field
                .VALUE = _VALUE
                .Description = _Description
                .Ref = _Ref
            End With
            summaryList.Add(lKey, record)
        End If

    End Sub

    ''' <summary>
    ''' Unlike the other tables, no width, border or column width is set here, so whatever the html
    ''' object already holds applies. The heading uses the Title passed to the constructor.
    ''' </summary>
    Public Sub GetSummaryTxt(ByVal html As HTMLSummary)

        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"

        html.TableStart()
        html.TableHeader(Title, "Ref", "Value")

        Dim TotalCr As Double = 0
        Dim TotalDb As Double = 0

        For Each line As KeyValuePair(Of String, recordMapping) In summaryList
            With line.Value
                ' Puts the field in bold with its description in small text on the next line, all
                ' in the first cell, followed by the ref and value columns.
                html.TableRow("<b>" & .Field & "</b><br><small>" & .Description & "</small>", .Ref, .VALUE)
            End With
        Next

        html.TableEnd()

    End Sub
End Class
