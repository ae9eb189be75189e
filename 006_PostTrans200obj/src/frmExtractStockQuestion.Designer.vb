<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExtractStockQuestion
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExtractStockQuestion))
        Me.Button68 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.txtRegistration = New System.Windows.Forms.Label()
        Me.CheckResizeCols = New System.Windows.Forms.CheckBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.InpBinsWriteBLANKall = New System.Windows.Forms.CheckBox()
        Me.InpBinsWriteBLANK = New System.Windows.Forms.CheckBox()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.locationIDlistStore = New System.Windows.Forms.TextBox()
        Me.InpLocationList = New System.Windows.Forms.CheckedListBox()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.InpTLUnitPrice = New System.Windows.Forms.CheckBox()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.InpCatIncludeCode = New System.Windows.Forms.CheckBox()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.InpCategories = New System.Windows.Forms.TextBox()
        Me.InpRollUp = New System.Windows.Forms.CheckBox()
        Me.InpGroupByCategory = New System.Windows.Forms.CheckBox()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupStkBOM = New System.Windows.Forms.GroupBox()
        Me.InpBOMStkComponent = New System.Windows.Forms.CheckBox()
        Me.InpBomStkBought = New System.Windows.Forms.CheckBox()
        Me.InpBomStkPhantom = New System.Windows.Forms.CheckBox()
        Me.InpBomStkBuilt = New System.Windows.Forms.CheckBox()
        Me.GroupBOM = New System.Windows.Forms.GroupBox()
        Me.InpBomIncBoughtChk = New System.Windows.Forms.CheckBox()
        Me.InpBomIncPahntomChk = New System.Windows.Forms.CheckBox()
        Me.InpBomIncBuiltChk = New System.Windows.Forms.CheckBox()
        Me.InpBOMsubAssChk = New System.Windows.Forms.CheckBox()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.InpBomCode = New System.Windows.Forms.TextBox()
        Me.LabelSearchAnalysis = New System.Windows.Forms.Label()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.InpActive = New System.Windows.Forms.CheckBox()
        Me.InpInactive = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.InpLocation = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.InpSupplier = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.InpAltStock = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.InpStockGroup = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.CheckedListBox1 = New System.Windows.Forms.CheckedListBox()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.StSellPrice10 = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.StSellPrice9 = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.StSellPrice8 = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.StSellPrice7 = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.StSellPrice6 = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.StSellPrice5 = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.StSellPrice4 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.StSellPrice3 = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.StSellPrice2 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.StSellPrice1 = New System.Windows.Forms.TextBox()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.StLoc1Min10 = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.StLoc1Min9 = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.StLoc1Min8 = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.StLoc1Min7 = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.StLoc1Min6 = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.StLoc1Min5 = New System.Windows.Forms.TextBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.StLoc1Min4 = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.StLoc1Min3 = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.StLoc1Min2 = New System.Windows.Forms.TextBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.StLoc1Min1 = New System.Windows.Forms.TextBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupStkBOM.SuspendLayout()
        Me.GroupBOM.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button68
        '
        Me.Button68.Image = CType(resources.GetObject("Button68.Image"), System.Drawing.Image)
        Me.Button68.Location = New System.Drawing.Point(416, 0)
        Me.Button68.Name = "Button68"
        Me.Button68.Size = New System.Drawing.Size(26, 26)
        Me.Button68.TabIndex = 24
        Me.Button68.Text = "..."
        Me.Button68.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(363, 522)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(162, 46)
        Me.Button1.TabIndex = 13
        Me.Button1.Text = "&Overwrite All"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(48, 35)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(388, 50)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Extract data based on filter criteria in row 2"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button3
        '
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.Location = New System.Drawing.Point(189, 522)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(159, 46)
        Me.Button3.TabIndex = 18
        Me.Button3.Text = "&Cancel"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Button68)
        Me.GroupBox1.Controls.Add(Me.Button4)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtRegistration)
        Me.GroupBox1.Location = New System.Drawing.Point(83, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(442, 88)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Extract Data Filter:"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(353, 65)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(89, 23)
        Me.Button4.TabIndex = 22
        Me.Button4.Text = "Clear Critera"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'txtRegistration
        '
        Me.txtRegistration.Location = New System.Drawing.Point(24, 19)
        Me.txtRegistration.Name = "txtRegistration"
        Me.txtRegistration.Size = New System.Drawing.Size(371, 20)
        Me.txtRegistration.TabIndex = 9
        Me.txtRegistration.Text = "Extract data based on filter criteria in row 2"
        '
        'CheckResizeCols
        '
        Me.CheckResizeCols.AutoSize = True
        Me.CheckResizeCols.Location = New System.Drawing.Point(189, 574)
        Me.CheckResizeCols.Name = "CheckResizeCols"
        Me.CheckResizeCols.Size = New System.Drawing.Size(160, 17)
        Me.CheckResizeCols.TabIndex = 19
        Me.CheckResizeCols.Text = "Resize Columns after extract"
        Me.CheckResizeCols.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = CType(resources.GetObject("PictureBox1.InitialImage"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(11, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(66, 63)
        Me.PictureBox1.TabIndex = 15
        Me.PictureBox1.TabStop = False
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(12, 522)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(162, 46)
        Me.Button2.TabIndex = 14
        Me.Button2.Text = "&Add to existing"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Location = New System.Drawing.Point(11, 106)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(514, 382)
        Me.TabControl1.TabIndex = 20
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.GroupBox10)
        Me.TabPage6.Controls.Add(Me.GroupBox9)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Size = New System.Drawing.Size(506, 356)
        Me.TabPage6.TabIndex = 6
        Me.TabPage6.Text = "Bins Locations"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.InpBinsWriteBLANKall)
        Me.GroupBox10.Controls.Add(Me.InpBinsWriteBLANK)
        Me.GroupBox10.Location = New System.Drawing.Point(13, 275)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(478, 68)
        Me.GroupBox10.TabIndex = 114
        Me.GroupBox10.TabStop = False
        Me.GroupBox10.Text = "Other Options:"
        '
        'InpBinsWriteBLANKall
        '
        Me.InpBinsWriteBLANKall.AutoSize = True
        Me.InpBinsWriteBLANKall.Location = New System.Drawing.Point(127, 19)
        Me.InpBinsWriteBLANKall.Name = "InpBinsWriteBLANKall"
        Me.InpBinsWriteBLANKall.Size = New System.Drawing.Size(205, 17)
        Me.InpBinsWriteBLANKall.TabIndex = 115
        Me.InpBinsWriteBLANKall.Text = "Write BLANK lines for All Warehouses"
        Me.InpBinsWriteBLANKall.UseVisualStyleBackColor = True
        '
        'InpBinsWriteBLANK
        '
        Me.InpBinsWriteBLANK.AutoSize = True
        Me.InpBinsWriteBLANK.Location = New System.Drawing.Point(127, 42)
        Me.InpBinsWriteBLANK.Name = "InpBinsWriteBLANK"
        Me.InpBinsWriteBLANK.Size = New System.Drawing.Size(250, 17)
        Me.InpBinsWriteBLANK.TabIndex = 114
        Me.InpBinsWriteBLANK.Text = "Write BLANK lines for Warehouse with NO Bins"
        Me.InpBinsWriteBLANK.UseVisualStyleBackColor = True
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.locationIDlistStore)
        Me.GroupBox9.Controls.Add(Me.InpLocationList)
        Me.GroupBox9.Location = New System.Drawing.Point(13, 13)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(478, 230)
        Me.GroupBox9.TabIndex = 113
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "List the following Locations:"
        '
        'locationIDlistStore
        '
        Me.locationIDlistStore.Location = New System.Drawing.Point(172, -7)
        Me.locationIDlistStore.Name = "locationIDlistStore"
        Me.locationIDlistStore.Size = New System.Drawing.Size(299, 20)
        Me.locationIDlistStore.TabIndex = 115
        Me.locationIDlistStore.Visible = False
        '
        'InpLocationList
        '
        Me.InpLocationList.CheckOnClick = True
        Me.InpLocationList.FormattingEnabled = True
        Me.InpLocationList.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.InpLocationList.Location = New System.Drawing.Point(94, 19)
        Me.InpLocationList.Name = "InpLocationList"
        Me.InpLocationList.ScrollAlwaysVisible = True
        Me.InpLocationList.Size = New System.Drawing.Size(283, 199)
        Me.InpLocationList.TabIndex = 114
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.Button5)
        Me.TabPage5.Controls.Add(Me.GroupBox8)
        Me.TabPage5.Controls.Add(Me.GroupBox7)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(506, 356)
        Me.TabPage5.TabIndex = 5
        Me.TabPage5.Text = "Filter/Order"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(26, 295)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(437, 33)
        Me.Button5.TabIndex = 117
        Me.Button5.Text = "&Update current product list with latest prices and stock levels"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.Label35)
        Me.GroupBox8.Controls.Add(Me.Label34)
        Me.GroupBox8.Controls.Add(Me.Label29)
        Me.GroupBox8.Controls.Add(Me.InpTLUnitPrice)
        Me.GroupBox8.Location = New System.Drawing.Point(26, 186)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(437, 113)
        Me.GroupBox8.TabIndex = 116
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "Line Options"
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(130, 93)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(178, 13)
        Me.Label35.TabIndex = 23
        Me.Label35.Text = "If PO, then will be the ReOrder Price"
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(164, 62)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(134, 13)
        Me.Label34.TabIndex = 22
        Me.Label34.Text = "Else the STANDARD price"
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(67, 49)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(307, 13)
        Me.Label29.TabIndex = 21
        Me.Label29.Text = "This will write the Price List Price for currently selected customer"
        '
        'InpTLUnitPrice
        '
        Me.InpTLUnitPrice.AutoSize = True
        Me.InpTLUnitPrice.Location = New System.Drawing.Point(167, 29)
        Me.InpTLUnitPrice.Name = "InpTLUnitPrice"
        Me.InpTLUnitPrice.Size = New System.Drawing.Size(121, 17)
        Me.InpTLUnitPrice.TabIndex = 20
        Me.InpTLUnitPrice.Text = "Write in TLUnitPrice"
        Me.InpTLUnitPrice.UseVisualStyleBackColor = True
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.Label36)
        Me.GroupBox7.Controls.Add(Me.Button6)
        Me.GroupBox7.Controls.Add(Me.InpCatIncludeCode)
        Me.GroupBox7.Controls.Add(Me.Label33)
        Me.GroupBox7.Controls.Add(Me.Label32)
        Me.GroupBox7.Controls.Add(Me.Label31)
        Me.GroupBox7.Controls.Add(Me.Label30)
        Me.GroupBox7.Controls.Add(Me.InpCategories)
        Me.GroupBox7.Controls.Add(Me.InpRollUp)
        Me.GroupBox7.Controls.Add(Me.InpGroupByCategory)
        Me.GroupBox7.Location = New System.Drawing.Point(26, 6)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(437, 174)
        Me.GroupBox7.TabIndex = 115
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Group Options"
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(76, 60)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(312, 13)
        Me.Label36.TabIndex = 121
        Me.Label36.Text = "Roll up must be used on a blank sheet with no previous grouping"
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(335, 78)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(79, 23)
        Me.Button6.TabIndex = 120
        Me.Button6.Text = "Get List"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'InpCatIncludeCode
        '
        Me.InpCatIncludeCode.AutoSize = True
        Me.InpCatIncludeCode.Location = New System.Drawing.Point(280, 151)
        Me.InpCatIncludeCode.Name = "InpCatIncludeCode"
        Me.InpCatIncludeCode.Size = New System.Drawing.Size(134, 17)
        Me.InpCatIncludeCode.TabIndex = 119
        Me.InpCatIncludeCode.Text = "Include Category Code"
        Me.InpCatIncludeCode.UseVisualStyleBackColor = True
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(164, 149)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(98, 13)
        Me.Label33.TabIndex = 118
        Me.Label33.Text = "Leave Blank for all."
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(76, 135)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(281, 13)
        Me.Label32.TabIndex = 117
        Me.Label32.Text = "e.g. COMPUTER,LAPTOPS,BAGS,LEADS,SOFTWARE. "
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(50, 122)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(324, 13)
        Me.Label31.TabIndex = 116
        Me.Label31.Text = "This allows you to extract specific categories in the order specified. "
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(15, 82)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(88, 13)
        Me.Label30.TabIndex = 115
        Me.Label30.Text = "Write Categories:"
        Me.Label30.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpCategories
        '
        Me.InpCategories.Location = New System.Drawing.Point(18, 99)
        Me.InpCategories.Name = "InpCategories"
        Me.InpCategories.Size = New System.Drawing.Size(396, 20)
        Me.InpCategories.TabIndex = 114
        '
        'InpRollUp
        '
        Me.InpRollUp.AutoSize = True
        Me.InpRollUp.Location = New System.Drawing.Point(194, 40)
        Me.InpRollUp.Name = "InpRollUp"
        Me.InpRollUp.Size = New System.Drawing.Size(77, 17)
        Me.InpRollUp.TabIndex = 21
        Me.InpRollUp.Text = "and Rollup"
        Me.InpRollUp.UseVisualStyleBackColor = True
        '
        'InpGroupByCategory
        '
        Me.InpGroupByCategory.AutoSize = True
        Me.InpGroupByCategory.Location = New System.Drawing.Point(167, 19)
        Me.InpGroupByCategory.Name = "InpGroupByCategory"
        Me.InpGroupByCategory.Size = New System.Drawing.Size(114, 17)
        Me.InpGroupByCategory.TabIndex = 20
        Me.InpGroupByCategory.Text = "Group by Category"
        Me.InpGroupByCategory.UseVisualStyleBackColor = True
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupStkBOM)
        Me.TabPage1.Controls.Add(Me.GroupBOM)
        Me.TabPage1.Controls.Add(Me.LabelSearchAnalysis)
        Me.TabPage1.Controls.Add(Me.GroupBox6)
        Me.TabPage1.Controls.Add(Me.GroupBox3)
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(506, 356)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Criteria : Main"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupStkBOM
        '
        Me.GroupStkBOM.Controls.Add(Me.InpBOMStkComponent)
        Me.GroupStkBOM.Controls.Add(Me.InpBomStkBought)
        Me.GroupStkBOM.Controls.Add(Me.InpBomStkPhantom)
        Me.GroupStkBOM.Controls.Add(Me.InpBomStkBuilt)
        Me.GroupStkBOM.Location = New System.Drawing.Point(119, 216)
        Me.GroupStkBOM.Name = "GroupStkBOM"
        Me.GroupStkBOM.Size = New System.Drawing.Size(437, 96)
        Me.GroupStkBOM.TabIndex = 117
        Me.GroupStkBOM.TabStop = False
        Me.GroupStkBOM.Text = "BOM Only Include Filter:"
        '
        'InpBOMStkComponent
        '
        Me.InpBOMStkComponent.AutoSize = True
        Me.InpBOMStkComponent.Location = New System.Drawing.Point(47, 37)
        Me.InpBOMStkComponent.Name = "InpBOMStkComponent"
        Me.InpBOMStkComponent.Size = New System.Drawing.Size(118, 17)
        Me.InpBOMStkComponent.TabIndex = 118
        Me.InpBOMStkComponent.Text = "Include Component"
        Me.InpBOMStkComponent.UseVisualStyleBackColor = True
        '
        'InpBomStkBought
        '
        Me.InpBomStkBought.AutoSize = True
        Me.InpBomStkBought.Location = New System.Drawing.Point(275, 61)
        Me.InpBomStkBought.Name = "InpBomStkBought"
        Me.InpBomStkBought.Size = New System.Drawing.Size(123, 17)
        Me.InpBomStkBought.TabIndex = 117
        Me.InpBomStkBought.Text = "Include Built/Bought"
        Me.InpBomStkBought.UseVisualStyleBackColor = True
        '
        'InpBomStkPhantom
        '
        Me.InpBomStkPhantom.AutoSize = True
        Me.InpBomStkPhantom.Location = New System.Drawing.Point(275, 38)
        Me.InpBomStkPhantom.Name = "InpBomStkPhantom"
        Me.InpBomStkPhantom.Size = New System.Drawing.Size(106, 17)
        Me.InpBomStkPhantom.TabIndex = 116
        Me.InpBomStkPhantom.Text = "Include Phantom"
        Me.InpBomStkPhantom.UseVisualStyleBackColor = True
        '
        'InpBomStkBuilt
        '
        Me.InpBomStkBuilt.AutoSize = True
        Me.InpBomStkBuilt.Location = New System.Drawing.Point(47, 61)
        Me.InpBomStkBuilt.Name = "InpBomStkBuilt"
        Me.InpBomStkBuilt.Size = New System.Drawing.Size(107, 17)
        Me.InpBomStkBuilt.TabIndex = 115
        Me.InpBomStkBuilt.Text = "Include Built Item"
        Me.InpBomStkBuilt.UseVisualStyleBackColor = True
        '
        'GroupBOM
        '
        Me.GroupBOM.Controls.Add(Me.InpBomIncBoughtChk)
        Me.GroupBOM.Controls.Add(Me.InpBomIncPahntomChk)
        Me.GroupBOM.Controls.Add(Me.InpBomIncBuiltChk)
        Me.GroupBOM.Controls.Add(Me.InpBOMsubAssChk)
        Me.GroupBOM.Controls.Add(Me.Label37)
        Me.GroupBOM.Controls.Add(Me.InpBomCode)
        Me.GroupBOM.Location = New System.Drawing.Point(27, 216)
        Me.GroupBOM.Name = "GroupBOM"
        Me.GroupBOM.Size = New System.Drawing.Size(437, 96)
        Me.GroupBOM.TabIndex = 114
        Me.GroupBOM.TabStop = False
        Me.GroupBOM.Text = "BOM Filter:"
        Me.GroupBOM.Visible = False
        '
        'InpBomIncBoughtChk
        '
        Me.InpBomIncBoughtChk.AutoSize = True
        Me.InpBomIncBoughtChk.Location = New System.Drawing.Point(308, 60)
        Me.InpBomIncBoughtChk.Name = "InpBomIncBoughtChk"
        Me.InpBomIncBoughtChk.Size = New System.Drawing.Size(123, 17)
        Me.InpBomIncBoughtChk.TabIndex = 117
        Me.InpBomIncBoughtChk.Text = "Include Built/Bought"
        Me.InpBomIncBoughtChk.UseVisualStyleBackColor = True
        '
        'InpBomIncPahntomChk
        '
        Me.InpBomIncPahntomChk.AutoSize = True
        Me.InpBomIncPahntomChk.Location = New System.Drawing.Point(194, 60)
        Me.InpBomIncPahntomChk.Name = "InpBomIncPahntomChk"
        Me.InpBomIncPahntomChk.Size = New System.Drawing.Size(106, 17)
        Me.InpBomIncPahntomChk.TabIndex = 116
        Me.InpBomIncPahntomChk.Text = "Include Phantom"
        Me.InpBomIncPahntomChk.UseVisualStyleBackColor = True
        '
        'InpBomIncBuiltChk
        '
        Me.InpBomIncBuiltChk.AutoSize = True
        Me.InpBomIncBuiltChk.Location = New System.Drawing.Point(80, 60)
        Me.InpBomIncBuiltChk.Name = "InpBomIncBuiltChk"
        Me.InpBomIncBuiltChk.Size = New System.Drawing.Size(107, 17)
        Me.InpBomIncBuiltChk.TabIndex = 115
        Me.InpBomIncBuiltChk.Text = "Include Built Item"
        Me.InpBomIncBuiltChk.UseVisualStyleBackColor = True
        '
        'InpBOMsubAssChk
        '
        Me.InpBOMsubAssChk.AutoSize = True
        Me.InpBOMsubAssChk.Location = New System.Drawing.Point(6, 45)
        Me.InpBOMsubAssChk.Name = "InpBOMsubAssChk"
        Me.InpBOMsubAssChk.Size = New System.Drawing.Size(108, 17)
        Me.InpBOMsubAssChk.TabIndex = 114
        Me.InpBOMsubAssChk.Text = "Get Subassembly"
        Me.InpBOMsubAssChk.UseVisualStyleBackColor = True
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(39, 22)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(62, 13)
        Me.Label37.TabIndex = 113
        Me.Label37.Text = "BOM Code:"
        Me.Label37.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpBomCode
        '
        Me.InpBomCode.Location = New System.Drawing.Point(115, 19)
        Me.InpBomCode.Name = "InpBomCode"
        Me.InpBomCode.Size = New System.Drawing.Size(299, 20)
        Me.InpBomCode.TabIndex = 112
        '
        'LabelSearchAnalysis
        '
        Me.LabelSearchAnalysis.Location = New System.Drawing.Point(6, 315)
        Me.LabelSearchAnalysis.Name = "LabelSearchAnalysis"
        Me.LabelSearchAnalysis.Size = New System.Drawing.Size(494, 37)
        Me.LabelSearchAnalysis.TabIndex = 115
        Me.LabelSearchAnalysis.Text = "To search enter <start of code>+[TAB], or [SPACE]<any part>+[TAB] for any contain" & _
    "ing any word. [SPACE]+[TAB] to list all values."
        Me.LabelSearchAnalysis.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.InpActive)
        Me.GroupBox6.Controls.Add(Me.InpInactive)
        Me.GroupBox6.Location = New System.Drawing.Point(27, 172)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(437, 38)
        Me.GroupBox6.TabIndex = 114
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Stock Status"
        '
        'InpActive
        '
        Me.InpActive.AutoSize = True
        Me.InpActive.Location = New System.Drawing.Point(246, 15)
        Me.InpActive.Name = "InpActive"
        Me.InpActive.Size = New System.Drawing.Size(56, 17)
        Me.InpActive.TabIndex = 21
        Me.InpActive.Text = "Active"
        Me.InpActive.UseVisualStyleBackColor = True
        '
        'InpInactive
        '
        Me.InpInactive.AutoSize = True
        Me.InpInactive.Location = New System.Drawing.Point(150, 15)
        Me.InpInactive.Name = "InpInactive"
        Me.InpInactive.Size = New System.Drawing.Size(64, 17)
        Me.InpInactive.TabIndex = 20
        Me.InpInactive.Text = "Inactive"
        Me.InpInactive.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.InpLocation)
        Me.GroupBox3.Controls.Add(Me.Label15)
        Me.GroupBox3.Controls.Add(Me.InpSupplier)
        Me.GroupBox3.Controls.Add(Me.Label13)
        Me.GroupBox3.Controls.Add(Me.InpAltStock)
        Me.GroupBox3.Controls.Add(Me.Label14)
        Me.GroupBox3.Location = New System.Drawing.Point(27, 64)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(437, 102)
        Me.GroupBox3.TabIndex = 113
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Stock Is associated with:"
        '
        'InpLocation
        '
        Me.InpLocation.Location = New System.Drawing.Point(115, 71)
        Me.InpLocation.Name = "InpLocation"
        Me.InpLocation.Size = New System.Drawing.Size(299, 20)
        Me.InpLocation.TabIndex = 114
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(49, 74)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(63, 13)
        Me.Label15.TabIndex = 113
        Me.Label15.Text = "In Location:"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpSupplier
        '
        Me.InpSupplier.Location = New System.Drawing.Point(115, 45)
        Me.InpSupplier.Name = "InpSupplier"
        Me.InpSupplier.Size = New System.Drawing.Size(299, 20)
        Me.InpSupplier.TabIndex = 112
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(61, 48)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(48, 13)
        Me.Label13.TabIndex = 111
        Me.Label13.Text = "Supplier:"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpAltStock
        '
        Me.InpAltStock.Location = New System.Drawing.Point(115, 19)
        Me.InpAltStock.Name = "InpAltStock"
        Me.InpAltStock.Size = New System.Drawing.Size(299, 20)
        Me.InpAltStock.TabIndex = 108
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(18, 22)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(91, 13)
        Me.Label14.TabIndex = 107
        Me.Label14.Text = "Alternative Stock:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.InpStockGroup)
        Me.GroupBox2.Location = New System.Drawing.Point(27, 6)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(437, 52)
        Me.GroupBox2.TabIndex = 112
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Stock Is in:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(39, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 13)
        Me.Label2.TabIndex = 113
        Me.Label2.Text = "Stock Group:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpStockGroup
        '
        Me.InpStockGroup.Location = New System.Drawing.Point(115, 19)
        Me.InpStockGroup.Name = "InpStockGroup"
        Me.InpStockGroup.Size = New System.Drawing.Size(299, 20)
        Me.InpStockGroup.TabIndex = 112
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.CheckedListBox1)
        Me.TabPage2.Controls.Add(Me.ListBox1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(506, 356)
        Me.TabPage2.TabIndex = 4
        Me.TabPage2.Text = "Criteria : Search Analysis"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'CheckedListBox1
        '
        Me.CheckedListBox1.CheckOnClick = True
        Me.CheckedListBox1.FormattingEnabled = True
        Me.CheckedListBox1.Location = New System.Drawing.Point(240, 11)
        Me.CheckedListBox1.Name = "CheckedListBox1"
        Me.CheckedListBox1.Size = New System.Drawing.Size(231, 334)
        Me.CheckedListBox1.TabIndex = 78
        '
        'ListBox1
        '
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Location = New System.Drawing.Point(14, 11)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(211, 329)
        Me.ListBox1.TabIndex = 77
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.GroupBox4)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(506, 356)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Define : Price Bands"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label39)
        Me.GroupBox4.Controls.Add(Me.Label26)
        Me.GroupBox4.Controls.Add(Me.Label12)
        Me.GroupBox4.Controls.Add(Me.StSellPrice10)
        Me.GroupBox4.Controls.Add(Me.Label11)
        Me.GroupBox4.Controls.Add(Me.StSellPrice9)
        Me.GroupBox4.Controls.Add(Me.Label10)
        Me.GroupBox4.Controls.Add(Me.StSellPrice8)
        Me.GroupBox4.Controls.Add(Me.Label9)
        Me.GroupBox4.Controls.Add(Me.StSellPrice7)
        Me.GroupBox4.Controls.Add(Me.Label8)
        Me.GroupBox4.Controls.Add(Me.StSellPrice6)
        Me.GroupBox4.Controls.Add(Me.Label7)
        Me.GroupBox4.Controls.Add(Me.StSellPrice5)
        Me.GroupBox4.Controls.Add(Me.Label6)
        Me.GroupBox4.Controls.Add(Me.StSellPrice4)
        Me.GroupBox4.Controls.Add(Me.Label5)
        Me.GroupBox4.Controls.Add(Me.StSellPrice3)
        Me.GroupBox4.Controls.Add(Me.Label4)
        Me.GroupBox4.Controls.Add(Me.StSellPrice2)
        Me.GroupBox4.Controls.Add(Me.Label3)
        Me.GroupBox4.Controls.Add(Me.StSellPrice1)
        Me.GroupBox4.Location = New System.Drawing.Point(58, 16)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(394, 324)
        Me.GroupBox4.TabIndex = 0
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Allocate Tags StSellPrice1-10"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(80, 304)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(261, 13)
        Me.Label26.TabIndex = 1
        Me.Label26.Text = "Define the Column, defined by Tag in row 1, contents."
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(56, 282)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(73, 13)
        Me.Label12.TabIndex = 133
        Me.Label12.Text = "StSellPrice10:"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice10
        '
        Me.StSellPrice10.Location = New System.Drawing.Point(132, 279)
        Me.StSellPrice10.Name = "StSellPrice10"
        Me.StSellPrice10.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice10.TabIndex = 132
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(56, 256)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(67, 13)
        Me.Label11.TabIndex = 131
        Me.Label11.Text = "StSellPrice9:"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice9
        '
        Me.StSellPrice9.Location = New System.Drawing.Point(132, 253)
        Me.StSellPrice9.Name = "StSellPrice9"
        Me.StSellPrice9.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice9.TabIndex = 130
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(56, 230)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(67, 13)
        Me.Label10.TabIndex = 129
        Me.Label10.Text = "StSellPrice8:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice8
        '
        Me.StSellPrice8.Location = New System.Drawing.Point(132, 227)
        Me.StSellPrice8.Name = "StSellPrice8"
        Me.StSellPrice8.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice8.TabIndex = 128
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(56, 204)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(67, 13)
        Me.Label9.TabIndex = 127
        Me.Label9.Text = "StSellPrice7:"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice7
        '
        Me.StSellPrice7.Location = New System.Drawing.Point(132, 201)
        Me.StSellPrice7.Name = "StSellPrice7"
        Me.StSellPrice7.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice7.TabIndex = 126
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(56, 178)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(67, 13)
        Me.Label8.TabIndex = 125
        Me.Label8.Text = "StSellPrice6:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice6
        '
        Me.StSellPrice6.Location = New System.Drawing.Point(132, 175)
        Me.StSellPrice6.Name = "StSellPrice6"
        Me.StSellPrice6.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice6.TabIndex = 124
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(56, 152)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(67, 13)
        Me.Label7.TabIndex = 123
        Me.Label7.Text = "StSellPrice5:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice5
        '
        Me.StSellPrice5.Location = New System.Drawing.Point(132, 149)
        Me.StSellPrice5.Name = "StSellPrice5"
        Me.StSellPrice5.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice5.TabIndex = 122
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(56, 126)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(67, 13)
        Me.Label6.TabIndex = 121
        Me.Label6.Text = "StSellPrice4:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice4
        '
        Me.StSellPrice4.Location = New System.Drawing.Point(132, 123)
        Me.StSellPrice4.Name = "StSellPrice4"
        Me.StSellPrice4.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice4.TabIndex = 120
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(56, 100)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(67, 13)
        Me.Label5.TabIndex = 119
        Me.Label5.Text = "StSellPrice3:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice3
        '
        Me.StSellPrice3.Location = New System.Drawing.Point(132, 97)
        Me.StSellPrice3.Name = "StSellPrice3"
        Me.StSellPrice3.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice3.TabIndex = 118
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(56, 74)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(67, 13)
        Me.Label4.TabIndex = 117
        Me.Label4.Text = "StSellPrice2:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice2
        '
        Me.StSellPrice2.Location = New System.Drawing.Point(132, 71)
        Me.StSellPrice2.Name = "StSellPrice2"
        Me.StSellPrice2.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice2.TabIndex = 116
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(56, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(67, 13)
        Me.Label3.TabIndex = 115
        Me.Label3.Text = "StSellPrice1:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StSellPrice1
        '
        Me.StSellPrice1.Location = New System.Drawing.Point(132, 45)
        Me.StSellPrice1.Name = "StSellPrice1"
        Me.StSellPrice1.Size = New System.Drawing.Size(184, 20)
        Me.StSellPrice1.TabIndex = 114
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.GroupBox5)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(506, 356)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Define : Locations"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.Label38)
        Me.GroupBox5.Controls.Add(Me.Label27)
        Me.GroupBox5.Controls.Add(Me.Label16)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min10)
        Me.GroupBox5.Controls.Add(Me.Label17)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min9)
        Me.GroupBox5.Controls.Add(Me.Label18)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min8)
        Me.GroupBox5.Controls.Add(Me.Label19)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min7)
        Me.GroupBox5.Controls.Add(Me.Label20)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min6)
        Me.GroupBox5.Controls.Add(Me.Label21)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min5)
        Me.GroupBox5.Controls.Add(Me.Label22)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min4)
        Me.GroupBox5.Controls.Add(Me.Label23)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min3)
        Me.GroupBox5.Controls.Add(Me.Label24)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min2)
        Me.GroupBox5.Controls.Add(Me.Label25)
        Me.GroupBox5.Controls.Add(Me.StLoc1Min1)
        Me.GroupBox5.Location = New System.Drawing.Point(56, 16)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(394, 321)
        Me.GroupBox5.TabIndex = 1
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Allocate Tags StLoc1-10Min"
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Location = New System.Drawing.Point(322, 35)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(65, 13)
        Me.Label38.TabIndex = 135
        Me.Label38.Text = "Default Man"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(80, 297)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(261, 13)
        Me.Label27.TabIndex = 134
        Me.Label27.Text = "Define the Column, defined by Tag in row 1, contents."
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(56, 269)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(67, 13)
        Me.Label16.TabIndex = 133
        Me.Label16.Text = "StLoc10Min:"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min10
        '
        Me.StLoc1Min10.Location = New System.Drawing.Point(132, 266)
        Me.StLoc1Min10.Name = "StLoc1Min10"
        Me.StLoc1Min10.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min10.TabIndex = 132
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(56, 243)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(61, 13)
        Me.Label17.TabIndex = 131
        Me.Label17.Text = "StLoc9Min:"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min9
        '
        Me.StLoc1Min9.Location = New System.Drawing.Point(132, 240)
        Me.StLoc1Min9.Name = "StLoc1Min9"
        Me.StLoc1Min9.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min9.TabIndex = 130
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(56, 217)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(61, 13)
        Me.Label18.TabIndex = 129
        Me.Label18.Text = "StLoc8Min:"
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min8
        '
        Me.StLoc1Min8.Location = New System.Drawing.Point(132, 214)
        Me.StLoc1Min8.Name = "StLoc1Min8"
        Me.StLoc1Min8.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min8.TabIndex = 128
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(56, 191)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(61, 13)
        Me.Label19.TabIndex = 127
        Me.Label19.Text = "StLoc7Min:"
        Me.Label19.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min7
        '
        Me.StLoc1Min7.Location = New System.Drawing.Point(132, 188)
        Me.StLoc1Min7.Name = "StLoc1Min7"
        Me.StLoc1Min7.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min7.TabIndex = 126
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(56, 165)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(61, 13)
        Me.Label20.TabIndex = 125
        Me.Label20.Text = "StLoc6Min:"
        Me.Label20.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min6
        '
        Me.StLoc1Min6.Location = New System.Drawing.Point(132, 162)
        Me.StLoc1Min6.Name = "StLoc1Min6"
        Me.StLoc1Min6.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min6.TabIndex = 124
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(56, 139)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(61, 13)
        Me.Label21.TabIndex = 123
        Me.Label21.Text = "StLoc5Min:"
        Me.Label21.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min5
        '
        Me.StLoc1Min5.Location = New System.Drawing.Point(132, 136)
        Me.StLoc1Min5.Name = "StLoc1Min5"
        Me.StLoc1Min5.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min5.TabIndex = 122
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(56, 113)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(61, 13)
        Me.Label22.TabIndex = 121
        Me.Label22.Text = "StLoc4Min:"
        Me.Label22.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min4
        '
        Me.StLoc1Min4.Location = New System.Drawing.Point(132, 110)
        Me.StLoc1Min4.Name = "StLoc1Min4"
        Me.StLoc1Min4.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min4.TabIndex = 120
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(56, 87)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(61, 13)
        Me.Label23.TabIndex = 119
        Me.Label23.Text = "StLoc3Min:"
        Me.Label23.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min3
        '
        Me.StLoc1Min3.Location = New System.Drawing.Point(132, 84)
        Me.StLoc1Min3.Name = "StLoc1Min3"
        Me.StLoc1Min3.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min3.TabIndex = 118
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(56, 61)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(61, 13)
        Me.Label24.TabIndex = 117
        Me.Label24.Text = "StLoc2Min:"
        Me.Label24.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min2
        '
        Me.StLoc1Min2.Location = New System.Drawing.Point(132, 58)
        Me.StLoc1Min2.Name = "StLoc1Min2"
        Me.StLoc1Min2.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min2.TabIndex = 116
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(56, 35)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(61, 13)
        Me.Label25.TabIndex = 115
        Me.Label25.Text = "StLoc1Min:"
        Me.Label25.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StLoc1Min1
        '
        Me.StLoc1Min1.Location = New System.Drawing.Point(132, 32)
        Me.StLoc1Min1.Name = "StLoc1Min1"
        Me.StLoc1Min1.Size = New System.Drawing.Size(184, 20)
        Me.StLoc1Min1.TabIndex = 114
        '
        'Label28
        '
        Me.Label28.Location = New System.Drawing.Point(12, 491)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(513, 28)
        Me.Label28.TabIndex = 23
        Me.Label28.Text = "To search enter <start of code>+[TAB], or [SPACE]<any part>+[TAB] for any contain" & _
    "ing any word. [SPACE]+[TAB] to list all values."
        Me.Label28.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(80, 23)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(239, 13)
        Me.Label39.TabIndex = 134
        Me.Label39.Text = "Standard price is written to column StStdSellPrice"
        '
        'frmExtractStockQuestion
        '
        Me.AcceptButton = Me.Button1
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button3
        Me.ClientSize = New System.Drawing.Size(543, 597)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CheckResizeCols)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Button2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmExtractStockQuestion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmExtractStockQuestion"
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage6.ResumeLayout(False)
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox10.PerformLayout()
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox9.PerformLayout()
        Me.TabPage5.ResumeLayout(False)
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.GroupStkBOM.ResumeLayout(False)
        Me.GroupStkBOM.PerformLayout()
        Me.GroupBOM.ResumeLayout(False)
        Me.GroupBOM.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button68 As Button
    Friend WithEvents Button1 As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Button3 As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents txtRegistration As Label
    Friend WithEvents CheckResizeCols As CheckBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Button2 As Button
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents TabPage4 As TabPage
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents InpLocation As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents InpSupplier As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents InpAltStock As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label2 As Label
    Friend WithEvents InpStockGroup As TextBox
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents Label12 As Label
    Friend WithEvents StSellPrice10 As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents StSellPrice9 As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents StSellPrice8 As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents StSellPrice7 As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents StSellPrice6 As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents StSellPrice5 As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents StSellPrice4 As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents StSellPrice3 As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents StSellPrice2 As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents StSellPrice1 As TextBox
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents Label16 As Label
    Friend WithEvents StLoc1Min10 As TextBox
    Friend WithEvents Label17 As Label
    Friend WithEvents StLoc1Min9 As TextBox
    Friend WithEvents Label18 As Label
    Friend WithEvents StLoc1Min8 As TextBox
    Friend WithEvents Label19 As Label
    Friend WithEvents StLoc1Min7 As TextBox
    Friend WithEvents Label20 As Label
    Friend WithEvents StLoc1Min6 As TextBox
    Friend WithEvents Label21 As Label
    Friend WithEvents StLoc1Min5 As TextBox
    Friend WithEvents Label22 As Label
    Friend WithEvents StLoc1Min4 As TextBox
    Friend WithEvents Label23 As Label
    Friend WithEvents StLoc1Min3 As TextBox
    Friend WithEvents Label24 As Label
    Friend WithEvents StLoc1Min2 As TextBox
    Friend WithEvents Label25 As Label
    Friend WithEvents StLoc1Min1 As TextBox
    Friend WithEvents Label26 As Label
    Friend WithEvents Label27 As Label
    Friend WithEvents GroupBox6 As GroupBox
    Friend WithEvents InpActive As CheckBox
    Friend WithEvents InpInactive As CheckBox
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents CheckedListBox1 As CheckedListBox
    Friend WithEvents ListBox1 As ListBox
    Friend WithEvents Button4 As Button
    Friend WithEvents Label28 As Label
    Friend WithEvents LabelSearchAnalysis As Label
    Friend WithEvents TabPage5 As TabPage
    Friend WithEvents GroupBox8 As GroupBox
    Friend WithEvents Label29 As Label
    Friend WithEvents InpTLUnitPrice As CheckBox
    Friend WithEvents GroupBox7 As GroupBox
    Friend WithEvents InpRollUp As CheckBox
    Friend WithEvents InpGroupByCategory As CheckBox
    Friend WithEvents Button5 As Button
    Friend WithEvents Label33 As Label
    Friend WithEvents Label32 As Label
    Friend WithEvents Label31 As Label
    Friend WithEvents Label30 As Label
    Friend WithEvents InpCategories As TextBox
    Friend WithEvents InpCatIncludeCode As CheckBox
    Friend WithEvents Button6 As Button
    Friend WithEvents Label34 As Label
    Friend WithEvents Label35 As Label
    Friend WithEvents Label36 As Label
    Friend WithEvents GroupBOM As GroupBox
    Friend WithEvents InpBOMsubAssChk As CheckBox
    Friend WithEvents Label37 As Label
    Friend WithEvents InpBomCode As TextBox
    Friend WithEvents InpBomIncBoughtChk As CheckBox
    Friend WithEvents InpBomIncPahntomChk As CheckBox
    Friend WithEvents InpBomIncBuiltChk As CheckBox
    Friend WithEvents Label38 As Label
    Friend WithEvents InpBomStkBuilt As CheckBox
    Friend WithEvents InpBomStkPhantom As CheckBox
    Friend WithEvents InpBomStkBought As CheckBox
    Friend WithEvents GroupStkBOM As GroupBox
    Friend WithEvents InpBOMStkComponent As CheckBox
    Friend WithEvents TabPage6 As TabPage
    Friend WithEvents GroupBox9 As GroupBox
    Friend WithEvents GroupBox10 As GroupBox
    Friend WithEvents InpLocationList As CheckedListBox
    Friend WithEvents locationIDlistStore As TextBox
    Friend WithEvents InpBinsWriteBLANKall As CheckBox
    Friend WithEvents InpBinsWriteBLANK As CheckBox
    Friend WithEvents Label39 As Label
End Class
