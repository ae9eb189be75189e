<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmShowLedger
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Button1 = New System.Windows.Forms.Button()
        Me.txtSummary = New System.Windows.Forms.Label()
        Me.CheckOS = New System.Windows.Forms.CheckBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.splitsListView = New System.Windows.Forms.ListView()
        Me.splitNumberColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.splitColumnHeaderType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.splitColumnHeaderDate = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.splitColumnHeaderRef = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.splitsLabel = New System.Windows.Forms.Label()
        Me.headersListView = New System.Windows.Forms.ListView()
        Me.headerTransactionNumberColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.headerTypeColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.headerTransactionDateColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.headerReferenceColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.HeaderAmountColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.headerOutstandingColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.headerDue = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.URN = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.headersLabel = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.SoLines = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader13 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SOheadersListView = New System.Windows.Forms.ListView()
        Me.ColumnHeader9 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader10 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader11 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader12 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader14 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader15 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader16 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 200
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Location = New System.Drawing.Point(726, 508)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(38, 33)
        Me.Button1.TabIndex = 9
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'txtSummary
        '
        Me.txtSummary.Location = New System.Drawing.Point(1, 467)
        Me.txtSummary.Name = "txtSummary"
        Me.txtSummary.Size = New System.Drawing.Size(674, 24)
        Me.txtSummary.TabIndex = 10
        Me.txtSummary.Text = "5 User Pro" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "V6.7.0 working with Sage Line 50 V21" & Global.Microsoft.VisualBasic.ChrW( _
    13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.txtSummary.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'CheckOS
        '
        Me.CheckOS.AutoSize = True
        Me.CheckOS.Checked = True
        Me.CheckOS.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckOS.Location = New System.Drawing.Point(571, 6)
        Me.CheckOS.Name = "CheckOS"
        Me.CheckOS.Size = New System.Drawing.Size(76, 17)
        Me.CheckOS.TabIndex = 11
        Me.CheckOS.Text = "Show O/S"
        Me.CheckOS.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Location = New System.Drawing.Point(0, 3)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(720, 461)
        Me.TabControl1.TabIndex = 12
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.splitsListView)
        Me.TabPage1.Controls.Add(Me.splitsLabel)
        Me.TabPage1.Controls.Add(Me.headersListView)
        Me.TabPage1.Controls.Add(Me.CheckOS)
        Me.TabPage1.Controls.Add(Me.headersLabel)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(712, 435)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Transaction"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'splitsListView
        '
        Me.splitsListView.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.splitsListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.splitNumberColumnHeader, Me.splitColumnHeaderType, Me.splitColumnHeaderDate, Me.splitColumnHeaderRef})
        Me.splitsListView.FullRowSelect = True
        Me.splitsListView.Location = New System.Drawing.Point(8, 226)
        Me.splitsListView.MultiSelect = False
        Me.splitsListView.Name = "splitsListView"
        Me.splitsListView.Size = New System.Drawing.Size(698, 183)
        Me.splitsListView.TabIndex = 10
        Me.splitsListView.UseCompatibleStateImageBehavior = False
        Me.splitsListView.View = System.Windows.Forms.View.Details
        '
        'splitNumberColumnHeader
        '
        Me.splitNumberColumnHeader.Text = "Nominal Code"
        Me.splitNumberColumnHeader.Width = 100
        '
        'splitColumnHeaderType
        '
        Me.splitColumnHeaderType.Text = "Value"
        Me.splitColumnHeaderType.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.splitColumnHeaderType.Width = 75
        '
        'splitColumnHeaderDate
        '
        Me.splitColumnHeaderDate.Text = "Nominal"
        Me.splitColumnHeaderDate.Width = 150
        '
        'splitColumnHeaderRef
        '
        Me.splitColumnHeaderRef.Text = "Details"
        Me.splitColumnHeaderRef.Width = 300
        '
        'splitsLabel
        '
        Me.splitsLabel.AutoSize = True
        Me.splitsLabel.Location = New System.Drawing.Point(8, 210)
        Me.splitsLabel.Name = "splitsLabel"
        Me.splitsLabel.Size = New System.Drawing.Size(32, 13)
        Me.splitsLabel.TabIndex = 9
        Me.splitsLabel.Text = "Lines"
        '
        'headersListView
        '
        Me.headersListView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.headersListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.headerTransactionNumberColumnHeader, Me.headerTypeColumnHeader, Me.headerTransactionDateColumnHeader, Me.headerReferenceColumnHeader, Me.HeaderAmountColumnHeader, Me.ColumnHeader8, Me.headerOutstandingColumnHeader, Me.headerDue, Me.URN})
        Me.headersListView.FullRowSelect = True
        Me.headersListView.HideSelection = False
        Me.headersListView.Location = New System.Drawing.Point(8, 29)
        Me.headersListView.MultiSelect = False
        Me.headersListView.Name = "headersListView"
        Me.headersListView.Size = New System.Drawing.Size(698, 178)
        Me.headersListView.TabIndex = 6
        Me.headersListView.UseCompatibleStateImageBehavior = False
        Me.headersListView.View = System.Windows.Forms.View.Details
        '
        'headerTransactionNumberColumnHeader
        '
        Me.headerTransactionNumberColumnHeader.Text = "Referance"
        Me.headerTransactionNumberColumnHeader.Width = 85
        '
        'headerTypeColumnHeader
        '
        Me.headerTypeColumnHeader.Text = "Type"
        Me.headerTypeColumnHeader.Width = 55
        '
        'headerTransactionDateColumnHeader
        '
        Me.headerTransactionDateColumnHeader.Text = "Date"
        Me.headerTransactionDateColumnHeader.Width = 78
        '
        'headerReferenceColumnHeader
        '
        Me.headerReferenceColumnHeader.Text = "Second Ref"
        Me.headerReferenceColumnHeader.Width = 100
        '
        'HeaderAmountColumnHeader
        '
        Me.HeaderAmountColumnHeader.Text = "Amount"
        Me.HeaderAmountColumnHeader.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.HeaderAmountColumnHeader.Width = 75
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "Status"
        Me.ColumnHeader8.Width = 55
        '
        'headerOutstandingColumnHeader
        '
        Me.headerOutstandingColumnHeader.Text = "Outstanding"
        Me.headerOutstandingColumnHeader.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.headerOutstandingColumnHeader.Width = 75
        '
        'headerDue
        '
        Me.headerDue.Text = "Due Date - Days Outstanding"
        Me.headerDue.Width = 110
        '
        'headersLabel
        '
        Me.headersLabel.AutoSize = True
        Me.headersLabel.Location = New System.Drawing.Point(-333, 64)
        Me.headersLabel.Name = "headersLabel"
        Me.headersLabel.Size = New System.Drawing.Size(47, 13)
        Me.headersLabel.TabIndex = 7
        Me.headersLabel.Text = "Headers"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.SoLines)
        Me.TabPage2.Controls.Add(Me.Label1)
        Me.TabPage2.Controls.Add(Me.SOheadersListView)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(712, 435)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Orders"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'SoLines
        '
        Me.SoLines.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.SoLines.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6, Me.ColumnHeader7, Me.ColumnHeader13})
        Me.SoLines.FullRowSelect = True
        Me.SoLines.Location = New System.Drawing.Point(6, 216)
        Me.SoLines.MultiSelect = False
        Me.SoLines.Name = "SoLines"
        Me.SoLines.Size = New System.Drawing.Size(699, 213)
        Me.SoLines.TabIndex = 13
        Me.SoLines.UseCompatibleStateImageBehavior = False
        Me.SoLines.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Type"
        Me.ColumnHeader1.Width = 50
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Stock"
        Me.ColumnHeader2.Width = 120
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Desc"
        Me.ColumnHeader3.Width = 250
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Qty"
        Me.ColumnHeader4.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader4.Width = 40
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.DisplayIndex = 5
        Me.ColumnHeader5.Text = "Price"
        Me.ColumnHeader5.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.DisplayIndex = 6
        Me.ColumnHeader6.Text = "Tax"
        Me.ColumnHeader6.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.DisplayIndex = 7
        Me.ColumnHeader7.Text = "Net"
        Me.ColumnHeader7.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ColumnHeader13
        '
        Me.ColumnHeader13.DisplayIndex = 4
        Me.ColumnHeader13.Text = "Alloc"
        Me.ColumnHeader13.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader13.Width = 40
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 200)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Lines"
        '
        'SOheadersListView
        '
        Me.SOheadersListView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SOheadersListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader9, Me.ColumnHeader10, Me.ColumnHeader11, Me.ColumnHeader12, Me.ColumnHeader14, Me.ColumnHeader15, Me.ColumnHeader16})
        Me.SOheadersListView.FullRowSelect = True
        Me.SOheadersListView.HideSelection = False
        Me.SOheadersListView.Location = New System.Drawing.Point(7, 19)
        Me.SOheadersListView.MultiSelect = False
        Me.SOheadersListView.Name = "SOheadersListView"
        Me.SOheadersListView.Size = New System.Drawing.Size(698, 178)
        Me.SOheadersListView.TabIndex = 11
        Me.SOheadersListView.UseCompatibleStateImageBehavior = False
        Me.SOheadersListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Text = "No."
        Me.ColumnHeader9.Width = 70
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Text = "Type"
        Me.ColumnHeader10.Width = 40
        '
        'ColumnHeader11
        '
        Me.ColumnHeader11.Text = "Date"
        Me.ColumnHeader11.Width = 78
        '
        'ColumnHeader12
        '
        Me.ColumnHeader12.Text = "Ref."
        Me.ColumnHeader12.Width = 120
        '
        'ColumnHeader14
        '
        Me.ColumnHeader14.Text = "Amount"
        Me.ColumnHeader14.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader14.Width = 75
        '
        'ColumnHeader15
        '
        Me.ColumnHeader15.Text = "Status"
        Me.ColumnHeader15.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader15.Width = 75
        '
        'ColumnHeader16
        '
        Me.ColumnHeader16.Text = "Days"
        Me.ColumnHeader16.Width = 110
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.WebBrowser1)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(712, 435)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Details"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WebBrowser1.Location = New System.Drawing.Point(8, 6)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(698, 423)
        Me.WebBrowser1.TabIndex = 17
        '
        'frmShowLedger
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button1
        Me.ClientSize = New System.Drawing.Size(732, 496)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.txtSummary)
        Me.Controls.Add(Me.Button1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmShowLedger"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "NavigateTransactionsForm"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents txtSummary As System.Windows.Forms.Label
    Friend WithEvents CheckOS As System.Windows.Forms.CheckBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents splitsListView As System.Windows.Forms.ListView
    Friend WithEvents splitNumberColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents splitColumnHeaderType As System.Windows.Forms.ColumnHeader
    Friend WithEvents splitColumnHeaderDate As System.Windows.Forms.ColumnHeader
    Friend WithEvents splitColumnHeaderRef As System.Windows.Forms.ColumnHeader
    Friend WithEvents splitsLabel As System.Windows.Forms.Label
    Friend WithEvents headersListView As System.Windows.Forms.ListView
    Friend WithEvents headerTransactionNumberColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents headerTypeColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents headerTransactionDateColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents headerReferenceColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents HeaderAmountColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents headerOutstandingColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents headerDue As System.Windows.Forms.ColumnHeader
    Friend WithEvents headersLabel As System.Windows.Forms.Label
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents SoLines As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SOheadersListView As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader11 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader12 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader14 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader15 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader16 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents URN As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader13 As System.Windows.Forms.ColumnHeader
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
End Class
