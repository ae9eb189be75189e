''' <summary>
''' Keeps running totals of values grouped by a key plus tax code, then writes them out as an HTML
''' summary table. AddItem is called once per posted value, building up the shared summaryList.
''' GetSummaryTxt is then called to render each accumulated entry as one table row.
''' </summary>
Public Class ImportTransSummaryCashbook

    Private Title As String = ""
    Private QtyMask As String = ""
    Private PriceMask As String = ""

    Public Class recordSingle

        Public valDbl As Double = 0
        Public VATrate As String = ""
       
        Public code As String = ""
        Public TaxCode As String = ""

    End Class
    ''' <summary>
    ''' The dictionary key is the Key argument joined directly to the TaxCode argument. For example,
    ''' Key "4000" with TaxCode "T1" is stored under "4000T1", so the same code under two tax codes
    ''' makes two rows.
    ''' </summary>
    Private summaryList As New Dictionary(Of String, recordSingle)
    'as we go through PostTrans record we add each value to the list, if the code and tax code have already been added we just add that to the running total so it allows for line splitting  

    Public Sub New(ByVal _Title As String, ByVal _QtyMask As String, ByVal _PriceMask As String)
        Title = _Title
        QtyMask = _QtyMask
        PriceMask = _PriceMask
    End Sub
    Public Sub AddItem(ByVal Key As String, ByVal code As String, ByVal ValueToAdd As Double, ByVal TaxCode As String, ByVal VATrate As String)

        ' On a repeat key only the value is added to the total; the code and VATrate from the
        ' first call for that key are kept.
        If summaryList.ContainsKey(Key & TaxCode) Then
            summaryList(Key & TaxCode).valDbl += ValueToAdd
        Else
            Dim newItem As New recordSingle
            newItem.valDbl = ValueToAdd
            newItem.VATrate = VATrate
            newItem.code = code
            newItem.TaxCode = TaxCode
            summaryList.Add(Key & TaxCode, newItem)
        End If
    End Sub

    ''' <summary>
    ''' The Title parameter shadows the class field of the same name, so the heading comes from the
    ''' caller. Column 1 is left aligned at 70% width and every other column is right aligned.
    ''' </summary>
    Public Sub GetSummaryTxt(ByVal html As HTMLSummary, ByVal Title As String, ByVal showWithTax As Boolean)

        html.TableWidth = 80
        html.TableBorder = 0
        html.SetAllHeadingsBOLD()
        html.SetAllColsRIGHT()
        html.colAlignmentHeading(1) = "L"
        html.colAlignmentRow(1) = "L"
        html.colWidthsPercent(1) = 70
        html.TableStart()

        ' Both layouts pass ten column cells and pad the unused ones with empty strings; the tax
        ' layout adds the tax code and VAT rate as text.
        If showWithTax Then
            html.TableHeader(Title, "Value", "Tax", "%", "", "", "", "", "", "")
            For Each por As KeyValuePair(Of String, recordSingle) In summaryList
                html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & por.Value.code, Format(por.Value.valDbl, PriceMask), por.Value.TaxCode, por.Value.VATrate, "", "", "", "", "", "", False)
            Next

        Else
            html.TableHeader(Title, "Value", "", "", "", "", "", "", "", "")
            For Each por As KeyValuePair(Of String, recordSingle) In summaryList
                html.TableRow(" &nbsp;&nbsp;&nbsp;&nbsp; " & por.Value.code, Format(por.Value.valDbl, PriceMask), "", "", "", "", "", "", "", "", False)
            Next
        End If


        html.TableEnd()



    End Sub


End Class
