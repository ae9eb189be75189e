''' <summary>
''' Shows one-time help tips about template tags in a frmShowTip window, with each tip's on/off
''' state kept per user in the registry. The state lives under the Settings\tip key, in a value
''' named by the tip's number. showTip reads that value and skips the tip when it is "N". Otherwise
''' it builds HTML text for the tip, then passes the tip number and link to the form. The form's
''' don't-show-again button writes "N" for that number. ClearAllTips and SuppressAllTips reset or
''' set every value from 0 to MaxTips at once.
''' </summary>
Public Class Ztips

    ''' <summary>
    ''' Highest tip number touched by ClearAllTips and SuppressAllTips; their loops run 0 to 5
    ''' inclusive, matching the six TipType values.
    ''' </summary>
    Private Const MaxTips As Integer = 5

    ''' <summary>
    ''' The numeric values double as registry value names, so renumbering a member would orphan any
    ''' stored suppression flag for it.
    ''' </summary>
    Public Enum TipType As Integer

        Tags_FirstShownTransaction = 0
        Tags_FirstShownStatic = 1
        Tags_Sage200TransactionIO = 2
        Tags_firstTransHeaderTagAdded = 3
        Tags_firstTransLineTagAdded = 4
        Tags_firstStaticLineTagAdded = 5

    End Enum
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Builds the tip's HTML and shows it without blocking, unless the user has already suppressed
    ''' this tip number.
    ''' </summary>
    Public Sub showTip(ByVal Tip As TipType)

        Dim WikiMain As String = "http://www.tutorials.example/Sage-Line-50/Training"
        Dim TipText As String = ""
        Dim Title As String = ""
        Dim LinkText As String = ""
        Dim LineURL As String = ""
        ' Stays False in this method, so the form always keeps ButtonOK and ButtonDontShowAgain
        ' and hides Button1.
        Dim Acknowledge As Boolean = False


        Dim RegResults As String
        ' Reads the flag for this tip number, which frmShowTip or SuppressAllTips may have set to
        ' "N".
        RegResults = GLOBALS.Tools.Registry.getLocalUser("Software\" & GLOBALS.settingsRegNameOnServer & "\Settings\tip", Tip, "")

        ' Only an exact "N" suppresses; an empty or cleared value lets the tip show.
        If RegResults = "N" Then Exit Sub

        ' Tags_firstTransLineTagAdded and Tags_firstStaticLineTagAdded reach Case Else, so TipText
        ' stays empty and nothing is shown for them.
        Select Case Tip

            Case TipType.Tags_FirstShownStatic

                Title = "Tip:How to use Tags list for Static Data"
                TipText = "<font face='Arial'>"
                TipText += "<b>Define Data in columns:</b> For Static Data (Customer, Supplier, Stock etc.) the tags are placed in row 1.  These then define the Sage data in the column below.  <br><br>  "
                TipText += "<b>In Cell Searching:</b> Tags ending with ^, have in cell searching to help with code entry.  To disable searching withing cell simply remove the ^ manually.<br><br>"
                TipText += "<b>Required Tags:</b> Some Tags are required, and must be added to the template.<br><br>"

                LinkText = "Click here online template design training"
                LineURL = WikiMain
                TipText += "</font>"

            ' Both transaction tips share this text; the I/O variant swaps the required-tags
            ' paragraph for the suffix legend.
            Case TipType.Tags_FirstShownTransaction, TipType.Tags_Sage200TransactionIO

                Title = "Tip:How to use Tags list for Transactions"
                TipText = "<font face='Arial'>"
                TipText += "<b>Transaction Tips:</b> Tags are added to the spreadsheet to define the mapping between Sage accounting fields and Excel cells. <br><br>"
                TipText += "<b>Transaction Header:</b> In the case of Transaction Header fields (prefixed with TH) these can be placed any where in header portion of the template, above row 28, and hidden if need be.<br><br>"
                TipText += "<b>Transaction lines:</b> The Transaction lines (below row 30) are defined by placing Tags in row 28, to define the data in the columns below.<br><br>"
                TipText += "<b>Header in lines:</b> Certain Transaction Header fields (prefixed with TH) can be placed in row 28 to define the column as Transaction Header data.<br><br>"
                TipText += "<b>In Cell Searching:</b> Tags ending with ^, have in cell searching to help with code entry.  To disable searching withing cell simply remove the ^ manually.<br><br>"
                If Tip = TipType.Tags_Sage200TransactionIO Then
                    TipText += "<b>Tip:</b> Sage 200 Transaction Tags cover both Invoice and Quotes/Performa and Orders.  So tags are only applicable to a certain type of transaction. <br><br>"
                    TipText += "These are denoted by:<br>"
                    TipText += "_I = Invoice Only<br>"
                    TipText += "_O = Order Only (Purchase and Sales)<br>"
                    TipText += "_S = Sales Order Only<br>"
                    TipText += "_IO = Invoice / Order<br><br>"
                Else
                    TipText += "<b>Required Tags:</b> Some Tags are required, and must be added to the template.<br><br>"
                End If


                LinkText = "Click here online template design training"
                LineURL = WikiMain
                TipText += "</font>"


            Case TipType.Tags_firstTransHeaderTagAdded

                Title = "Tip:Header Tag"
                TipText = "<font face='Arial'>"
                TipText += "<b>Important Tip:</b> PostTrans uses the cell comment text to define the mapping.<br><br>"
                TipText += "The first line of the comment contains the Tag text.  Editing this first line may prevent PostTrans reading the cell as a PostTrans mapping.<br><br>  "
                TipText += "<b>In Cell Searching:</b> Tags ending with ^, have 'In Cell Searching' to help with code entry.  To disable searching withing cell simply remove the ^ manually.<br><br>"
                TipText += "<b>Disable PostTrans Tag:</b> Deleting the cell comment for the cell will disable the PostTrans mapping.<br><br>  "

                LinkText = "Click here online template design training"
                LineURL = WikiMain
                TipText += "</font>"

            Case Else

        End Select

        ' Stops here for tip types with no text, before any form is created.
        If TipText = "" Then Exit Sub

        Windows.Forms.Application.DoEvents()

        ' Every underscore becomes five non-breaking spaces, so the legend line "_IO = Invoice /
        ' Order" renders indented as "IO = Invoice / Order".
        TipText = TipText.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        ' Opened with Show rather than a modal call, so showTip returns at once and never reads
        ' the form's RetOK.
        With New frmShowTip

            .Text = Title
            .WebBrowser1.DocumentText = TipText
            ' The link label is only visible when a link text was set for the tip.
            If LinkText <> "" Then
                .Label3.Visible = True
                .Label3.Text = LinkText
            Else
                .Label3.Visible = False
            End If
            If Acknowledge Then
                .ButtonOK.Visible = False
                .ButtonDontShowAgain.Visible = False
            Else
                .Button1.Visible = False
            End If
            ' tipno lets the form save the "N" flag under this tip's number, and LineURL is what
            ' the link label opens.
            .tipno = Tip
            .LineURL = LineURL
            .Show()

        End With


    End Sub

    ''' <summary>
    ''' Sets values 0 to 5 to empty, so every tip shows again the next time it is requested.
    ''' </summary>
    Public Sub ClearAllTips()

        Dim x As Integer
        For x = 0 To MaxTips
            GLOBALS.Tools.Registry.SaveLocalUser("Software\" & GLOBALS.settingsRegNameOnServer & "\Settings\tip", x, "")
        Next
    End Sub

    ''' <summary>
    ''' Writes "N" to each value 0 to 5, which makes showTip exit early for every tip type.
    ''' </summary>
    Public Sub SuppressAllTips()

        Dim x As Integer
        For x = 0 To MaxTips
            GLOBALS.Tools.Registry.SaveLocalUser("Software\" & GLOBALS.settingsRegNameOnServer & "\Settings\tip", x, "N")
        Next
    End Sub
End Class
