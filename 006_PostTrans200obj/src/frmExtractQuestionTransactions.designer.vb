<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExtractQuestionTransactions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExtractQuestionTransactions))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ListViewBox = New System.Windows.Forms.ListView()
        Me.Code = New System.Windows.Forms.ColumnHeader()
        Me.Desc = New System.Windows.Forms.ColumnHeader()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.CheckWritePriceListPrice = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.CheckCategoryIncludeNos = New System.Windows.Forms.CheckBox()
        Me.CheckRollUp = New System.Windows.Forms.CheckBox()
        Me.CheckGoupByCategory = New System.Windows.Forms.CheckBox()
        Me.TextCategory = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.CheckNonStock = New System.Windows.Forms.CheckBox()
        Me.CheckService = New System.Windows.Forms.CheckBox()
        Me.CheckStock = New System.Windows.Forms.CheckBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button68 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(14, 28)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(470, 352)
        Me.TabControl1.TabIndex = 26
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Button2)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(462, 326)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Stock List"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(67, 281)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(344, 29)
        Me.Button2.TabIndex = 18
        Me.Button2.Text = "&Update current product list with latest prices and stock levels"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ListViewBox)
        Me.GroupBox1.Location = New System.Drawing.Point(13, 30)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(449, 245)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Extract Product Codes by Price List:"
        '
        'ListViewBox
        '
        Me.ListViewBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewBox.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Code, Me.Desc})
        Me.ListViewBox.FullRowSelect = True
        Me.ListViewBox.HideSelection = False
        Me.ListViewBox.Location = New System.Drawing.Point(13, 42)
        Me.ListViewBox.MultiSelect = False
        Me.ListViewBox.Name = "ListViewBox"
        Me.ListViewBox.Size = New System.Drawing.Size(437, 213)
        Me.ListViewBox.TabIndex = 4
        Me.ListViewBox.UseCompatibleStateImageBehavior = False
        Me.ListViewBox.View = System.Windows.Forms.View.Details
        '
        'Code
        '
        Me.Code.Text = "Code"
        Me.Code.Width = 66
        '
        'Desc
        '
        Me.Desc.Text = "Description"
        Me.Desc.Width = 361
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.GroupBox2)
        Me.TabPage2.Controls.Add(Me.GroupBox4)
        Me.TabPage2.Controls.Add(Me.GroupBox3)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(462, 326)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Filter/Order"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.CheckWritePriceListPrice)
        Me.GroupBox2.Location = New System.Drawing.Point(20, 222)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(435, 75)
        Me.GroupBox2.TabIndex = 10
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Line Options"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(167, 62)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(160, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "This will write the Price List Price"
        '
        'CheckWritePriceListPrice
        '
        Me.CheckWritePriceListPrice.AutoSize = True
        Me.CheckWritePriceListPrice.Location = New System.Drawing.Point(149, 42)
        Me.CheckWritePriceListPrice.Name = "CheckWritePriceListPrice"
        Me.CheckWritePriceListPrice.Size = New System.Drawing.Size(121, 17)
        Me.CheckWritePriceListPrice.TabIndex = 7
        Me.CheckWritePriceListPrice.Text = "Write in TLUnitPrice"
        Me.CheckWritePriceListPrice.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.CheckCategoryIncludeNos)
        Me.GroupBox4.Controls.Add(Me.CheckRollUp)
        Me.GroupBox4.Controls.Add(Me.CheckGoupByCategory)
        Me.GroupBox4.Controls.Add(Me.TextCategory)
        Me.GroupBox4.Controls.Add(Me.Label2)
        Me.GroupBox4.Controls.Add(Me.Label1)
        Me.GroupBox4.Location = New System.Drawing.Point(18, 31)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(437, 130)
        Me.GroupBox4.TabIndex = 7
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Group Options:"
        '
        'CheckCategoryIncludeNos
        '
        Me.CheckCategoryIncludeNos.AutoSize = True
        Me.CheckCategoryIncludeNos.Location = New System.Drawing.Point(238, 103)
        Me.CheckCategoryIncludeNos.Name = "CheckCategoryIncludeNos"
        Me.CheckCategoryIncludeNos.Size = New System.Drawing.Size(151, 17)
        Me.CheckCategoryIncludeNos.TabIndex = 6
        Me.CheckCategoryIncludeNos.Text = "Include Category Numbers"
        Me.CheckCategoryIncludeNos.UseVisualStyleBackColor = True
        '
        'CheckRollUp
        '
        Me.CheckRollUp.AutoSize = True
        Me.CheckRollUp.Location = New System.Drawing.Point(135, 120)
        Me.CheckRollUp.Name = "CheckRollUp"
        Me.CheckRollUp.Size = New System.Drawing.Size(77, 17)
        Me.CheckRollUp.TabIndex = 5
        Me.CheckRollUp.Text = "and Rollup"
        Me.CheckRollUp.UseVisualStyleBackColor = True
        '
        'CheckGoupByCategory
        '
        Me.CheckGoupByCategory.AutoSize = True
        Me.CheckGoupByCategory.Location = New System.Drawing.Point(100, 103)
        Me.CheckGoupByCategory.Name = "CheckGoupByCategory"
        Me.CheckGoupByCategory.Size = New System.Drawing.Size(112, 17)
        Me.CheckGoupByCategory.TabIndex = 4
        Me.CheckGoupByCategory.Text = "Goup By Category"
        Me.CheckGoupByCategory.UseVisualStyleBackColor = True
        '
        'TextCategory
        '
        Me.TextCategory.Location = New System.Drawing.Point(32, 56)
        Me.TextCategory.Name = "TextCategory"
        Me.TextCategory.Size = New System.Drawing.Size(391, 20)
        Me.TextCategory.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(41, 78)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(228, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Leave blank for all.  Else enter a list  eg 3,1,7,5"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(29, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Write Categories"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.CheckNonStock)
        Me.GroupBox3.Controls.Add(Me.CheckService)
        Me.GroupBox3.Controls.Add(Me.CheckStock)
        Me.GroupBox3.Location = New System.Drawing.Point(20, 167)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(435, 45)
        Me.GroupBox3.TabIndex = 6
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Include:"
        '
        'CheckNonStock
        '
        Me.CheckNonStock.AutoSize = True
        Me.CheckNonStock.Location = New System.Drawing.Point(149, 40)
        Me.CheckNonStock.Name = "CheckNonStock"
        Me.CheckNonStock.Size = New System.Drawing.Size(105, 17)
        Me.CheckNonStock.TabIndex = 4
        Me.CheckNonStock.Text = "Non Stock Items"
        Me.CheckNonStock.UseVisualStyleBackColor = True
        '
        'CheckService
        '
        Me.CheckService.AutoSize = True
        Me.CheckService.Location = New System.Drawing.Point(260, 40)
        Me.CheckService.Name = "CheckService"
        Me.CheckService.Size = New System.Drawing.Size(90, 17)
        Me.CheckService.TabIndex = 5
        Me.CheckService.Text = "Service Items"
        Me.CheckService.UseVisualStyleBackColor = True
        '
        'CheckStock
        '
        Me.CheckStock.AutoSize = True
        Me.CheckStock.Location = New System.Drawing.Point(61, 40)
        Me.CheckStock.Name = "CheckStock"
        Me.CheckStock.Size = New System.Drawing.Size(82, 17)
        Me.CheckStock.TabIndex = 3
        Me.CheckStock.Text = "Stock Items"
        Me.CheckStock.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.Location = New System.Drawing.Point(74, 386)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(162, 31)
        Me.Button3.TabIndex = 25
        Me.Button3.Text = "&Cancel"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button68
        '
        Me.Button68.Image = CType(resources.GetObject("Button68.Image"), System.Drawing.Image)
        Me.Button68.Location = New System.Drawing.Point(458, 7)
        Me.Button68.Name = "Button68"
        Me.Button68.Size = New System.Drawing.Size(26, 26)
        Me.Button68.TabIndex = 27
        Me.Button68.Text = "..."
        Me.Button68.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(256, 387)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(162, 29)
        Me.Button1.TabIndex = 24
        Me.Button1.Text = "&OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'frmExtractQuestionTransactions
        '
        Me.AcceptButton = Me.Button1
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(499, 428)
        Me.ControlBox = False
        Me.Controls.Add(Me.Button68)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmExtractQuestionTransactions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmExtractQuestionTransactions"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ListViewBox As System.Windows.Forms.ListView
    Friend WithEvents Code As System.Windows.Forms.ColumnHeader
    Friend WithEvents Desc As System.Windows.Forms.ColumnHeader
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CheckWritePriceListPrice As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckCategoryIncludeNos As System.Windows.Forms.CheckBox
    Friend WithEvents CheckRollUp As System.Windows.Forms.CheckBox
    Friend WithEvents CheckGoupByCategory As System.Windows.Forms.CheckBox
    Friend WithEvents TextCategory As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckNonStock As System.Windows.Forms.CheckBox
    Friend WithEvents CheckService As System.Windows.Forms.CheckBox
    Friend WithEvents CheckStock As System.Windows.Forms.CheckBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button68 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
