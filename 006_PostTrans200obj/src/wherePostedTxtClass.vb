''' <summary>
''' The "where to find it in Sage 200" paragraph at the foot of each import's confirmation summary.
''' </summary>
Public Class wherePostedTxtClass

    ''' <summary>
    ''' Writes the title in bold, then each non-empty line as an indented dash item after its own
    ''' &lt;br&gt;, all inside one &lt;small&gt; block. Title and lines are appended as they are, so
    ''' callers can pass HTML such as the &lt;strong&gt; period warnings.
    ''' </summary>
    Private Sub AddHelp(ByVal html As HTMLSummary, ByVal Title As String, ByVal ParamArray lines() As String)
        html.AppendLine("<small><b><strong>" & Title & "</strong></b>")
        For Each l As String In lines
            ' Callers pass "" for a help line that does not apply, and it is dropped here instead
            ' of showing as an empty dash item.
            If l <> "" Then html.AppendLine("<br>&nbsp;&nbsp;- " & l)
        Next
        html.AppendLine("</small>")
    End Sub

    ''' <summary>
    ''' The future check comes first, so isFuture True gives only the future-period warning even
    ''' when isOpen is False. An open, non-future period gives "", which AddHelp then leaves out.
    ''' </summary>
    Private Function PeriodText(ByVal isOpen As Boolean, ByVal isFuture As Boolean) As String
        If isFuture Then Return "<strong>The transaction date falls in a future period.</strong>"
        If Not isOpen Then Return "<strong>The transaction date falls in a period that is not open for posting.</strong>"
        Return ""
    End Function

    ''' <summary>
    ''' The first line depends on IsOrder and the side. For example, IsOrder False with isSalesSide
    ''' True gives "the invoice/credit is in Sales Order Processing and on the Sales Ledger
    ''' account". The stock, serial/batch and project lines appear only when their flags are True.
    ''' </summary>
    Public Sub GetPostingHelp_Trans(ByVal html As HTMLSummary, ByVal IsOrder As Boolean, ByVal HasSerialBatch As Boolean, ByVal HasJobEntries As Boolean, ByVal isSalesSide As Boolean, ByVal HasStock As Boolean)
        Dim ledger As String = If(isSalesSide, "Sales", "Purchase")
        Dim moduleName As String = If(isSalesSide, "Sales Order Processing", "Purchase Order Processing")
        AddHelp(html, "Where this is posted in Sage 200:",
                If(IsOrder, "the order is in " & moduleName & " >> Enquiries >> View " & If(isSalesSide, "Sales", "Purchase") & " Orders", "the invoice/credit is in " & moduleName & " and on the " & ledger & " Ledger account"),
                If(HasStock, "stock movements are in Stock Control >> Stock Enquiries >> View Item Transactions", ""),
                If(HasSerialBatch, "serial/batch numbers are in Stock Control >> Traceability", ""),
                If(HasJobEntries, "project postings are in Project Accounting >> Project Enquiry", ""))
    End Sub

    ''' <summary>
    ''' The stock adjustment line is always shown; the serial/batch line and the period warning are
    ''' added only when they apply.
    ''' </summary>
    Public Sub GetPostingHelp_ADJ(ByVal html As HTMLSummary, ByVal isOpen As Boolean, ByVal isFuture As Boolean, ByVal HasSerialBatch As Boolean)
        AddHelp(html, "Where this is posted in Sage 200:",
                "stock adjustments are in Stock Control >> Stock Enquiries >> View Item Transactions",
                If(HasSerialBatch, "serial/batch numbers are in Stock Control >> Traceability", ""),
                PeriodText(isOpen, isFuture))
    End Sub

    Public Sub GetPostingHelp_Cash(ByVal html As HTMLSummary)
        AddHelp(html, "Where this is posted in Sage 200:",
                "cash book entries are in Cash Book >> Cash Book Enquiries >> View Bank Account Transactions",
                "the nominal postings are in Nominal Ledger >> Nominal Enquiries")
    End Sub

    ''' <summary>
    ''' oneItem False adds "s" to "claim" in the single line.
    ''' </summary>
    Public Sub GetPostingHelp_Expenses(ByVal html As HTMLSummary, ByVal oneItem As Boolean)
        AddHelp(html, "Where this is posted in Sage 200:",
                "the expense claim" & If(oneItem, "", "s") & " are in Project Accounting >> Timesheets and Expenses >> Expense Claims")
    End Sub

    Public Sub GetPostingHelp_Noms(ByVal html As HTMLSummary, ByVal isOpen As Boolean, ByVal isFuture As Boolean)
        AddHelp(html, "Where this is posted in Sage 200:",
                "the journal is in Nominal Ledger >> Nominal Enquiries >> View Nominal Transactions",
                PeriodText(isOpen, isFuture))
    End Sub

    Public Sub GetPostingHelp_Reciept(ByVal html As HTMLSummary)
        AddHelp(html, "Where this is posted in Sage 200:",
                "receipts/payments and their allocations are on the ledger account >> Transactions",
                "the bank entries are in Cash Book >> Cash Book Enquiries")
    End Sub

    Public Sub GetPostingHelp_Timesheet(ByVal html As HTMLSummary)
        AddHelp(html, "Where this is posted in Sage 200:",
                "timesheets are in Project Accounting >> Timesheets and Expenses >> Timesheets")
    End Sub

    ''' <summary>
    ''' The period warning comes from isOpen alone, so unlike the ADJ and Noms summaries no
    ''' future-period text is shown. The nominal line appears when includeNOM or hasNonProjectLines
    ''' is True.
    ''' </summary>
    Public Sub GetPostingHelp_JobADJ(ByVal html As HTMLSummary, ByVal includeNOM As Boolean, ByVal hasNonProjectLines As Boolean, ByVal isOpen As Boolean, ByVal hasData As Boolean)
        AddHelp(html, "Where this is posted in Sage 200:",
                "project adjustments are in Project Accounting >> Project Enquiry >> Transactions",
                If(includeNOM Or hasNonProjectLines, "the nominal side is in Nominal Ledger >> Nominal Enquiries", ""),
                If(isOpen, "", "<strong>The transaction date falls in a period that is not open for posting.</strong>"))
    End Sub

End Class
