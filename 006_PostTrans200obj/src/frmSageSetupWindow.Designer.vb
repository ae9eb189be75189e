<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSageSetupWindow
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSageSetupWindow))
        Me.txtSmallHelp2 = New System.Windows.Forms.Label()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.ComboPrinters = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtA39 = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.txtA40 = New System.Windows.Forms.TextBox()
        Me.Button11 = New System.Windows.Forms.Button()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.txtA38 = New System.Windows.Forms.TextBox()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.txtA41 = New System.Windows.Forms.TextBox()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.TabImport = New System.Windows.Forms.TabPage()
        Me.GroupBox13 = New System.Windows.Forms.GroupBox()
        Me.txtA34 = New System.Windows.Forms.CheckBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.txtA36 = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtA35 = New System.Windows.Forms.ComboBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtA33 = New System.Windows.Forms.ComboBox()
        Me.txtA32 = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.txtA37 = New System.Windows.Forms.CheckBox()
        Me.Button14 = New System.Windows.Forms.Button()
        Me.txtA27 = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.txtModeNoCombo = New System.Windows.Forms.ComboBox()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Button13 = New System.Windows.Forms.Button()
        Me.txtA30 = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Button12 = New System.Windows.Forms.Button()
        Me.txtA28 = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtA29 = New System.Windows.Forms.TextBox()
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.Button17 = New System.Windows.Forms.Button()
        Me.Button15 = New System.Windows.Forms.Button()
        Me.txtA31 = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.CheckedPrintingOptions = New System.Windows.Forms.CheckedListBox()
        Me.Button76 = New System.Windows.Forms.Button()
        Me.Button88 = New System.Windows.Forms.Button()
        Me.Label75 = New System.Windows.Forms.Label()
        Me.Button63 = New System.Windows.Forms.Button()
        Me.Label76 = New System.Windows.Forms.Label()
        Me.txtA19 = New System.Windows.Forms.TextBox()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.txtA18 = New System.Windows.Forms.TextBox()
        Me.CheckedPostcodeOptions = New System.Windows.Forms.CheckedListBox()
        Me.Label42 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.txtA17 = New System.Windows.Forms.TextBox()
        Me.Button16 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button141 = New System.Windows.Forms.Button()
        Me.TabMisc = New System.Windows.Forms.TabPage()
        Me.Button29 = New System.Windows.Forms.Button()
        Me.Button28 = New System.Windows.Forms.Button()
        Me.Button22 = New System.Windows.Forms.Button()
        Me.Button21 = New System.Windows.Forms.Button()
        Me.Button20 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.GroupBox27 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtA12 = New System.Windows.Forms.TextBox()
        Me.Label77 = New System.Windows.Forms.Label()
        Me.txtA26 = New System.Windows.Forms.TextBox()
        Me.Button64 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.txtSmallHelp = New System.Windows.Forms.Label()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.GroupBox14 = New System.Windows.Forms.GroupBox()
        Me.TabJournal = New System.Windows.Forms.TabPage()
        Me.GroupBox31 = New System.Windows.Forms.GroupBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.CheckedListJournal = New System.Windows.Forms.CheckedListBox()
        Me.Button94 = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.txtA14 = New System.Windows.Forms.Label()
        Me.Button68 = New System.Windows.Forms.Button()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.CheckedListBoxConformation = New System.Windows.Forms.CheckedListBox()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.CheckedListBoxLineOptions = New System.Windows.Forms.CheckedListBox()
        Me.TabAdj = New System.Windows.Forms.TabPage()
        Me.GroupBox33 = New System.Windows.Forms.GroupBox()
        Me.CheckedListADJ = New System.Windows.Forms.CheckedListBox()
        Me.Button95 = New System.Windows.Forms.Button()
        Me.TabSwitches = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.Button71 = New System.Windows.Forms.Button()
        Me.CheckedListBoxHeaderOptions = New System.Windows.Forms.CheckedListBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtA1 = New System.Windows.Forms.Label()
        Me.GroupBox29 = New System.Windows.Forms.GroupBox()
        Me.Button85 = New System.Windows.Forms.Button()
        Me.TabGeneral = New System.Windows.Forms.TabPage()
        Me.GroupBox34 = New System.Windows.Forms.GroupBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Button90 = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Button25 = New System.Windows.Forms.Button()
        Me.Button70 = New System.Windows.Forms.Button()
        Me.txtRegistration = New System.Windows.Forms.Label()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtA6 = New System.Windows.Forms.TextBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.txtA13 = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPro = New System.Windows.Forms.TabPage()
        Me.GroupBox23 = New System.Windows.Forms.GroupBox()
        Me.Button24 = New System.Windows.Forms.Button()
        Me.Button18 = New System.Windows.Forms.Button()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.InpProFeat = New System.Windows.Forms.TextBox()
        Me.TabProject = New System.Windows.Forms.TabPage()
        Me.GroupBox28 = New System.Windows.Forms.GroupBox()
        Me.Button26 = New System.Windows.Forms.Button()
        Me.CheckedListBoxProjects = New System.Windows.Forms.CheckedListBox()
        Me.TabDisc = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox15 = New System.Windows.Forms.GroupBox()
        Me.A42 = New System.Windows.Forms.CheckBox()
        Me.A37 = New System.Windows.Forms.TextBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.A35 = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.A36 = New System.Windows.Forms.CheckBox()
        Me.A34 = New System.Windows.Forms.CheckBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.GroupBox16 = New System.Windows.Forms.GroupBox()
        Me.A33 = New System.Windows.Forms.CheckBox()
        Me.A32 = New System.Windows.Forms.CheckBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.TabStock = New System.Windows.Forms.TabPage()
        Me.GroupBox18 = New System.Windows.Forms.GroupBox()
        Me.Label48 = New System.Windows.Forms.Label()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.A49 = New System.Windows.Forms.TextBox()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.Button23 = New System.Windows.Forms.Button()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.InpStockLocation = New System.Windows.Forms.TextBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.TabBins = New System.Windows.Forms.TabPage()
        Me.GroupBox32 = New System.Windows.Forms.GroupBox()
        Me.CheckedListBoxBins = New System.Windows.Forms.CheckedListBox()
        Me.GroupBox30 = New System.Windows.Forms.GroupBox()
        Me.Button27 = New System.Windows.Forms.Button()
        Me.Label52 = New System.Windows.Forms.Label()
        Me.InpWOcategory = New System.Windows.Forms.TextBox()
        Me.Label53 = New System.Windows.Forms.Label()
        Me.TabBOM = New System.Windows.Forms.TabPage()
        Me.GroupBox24 = New System.Windows.Forms.GroupBox()
        Me.A53 = New System.Windows.Forms.TextBox()
        Me.labelA53 = New System.Windows.Forms.Label()
        Me.A52 = New System.Windows.Forms.TextBox()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.A51 = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.A48 = New System.Windows.Forms.CheckBox()
        Me.A47 = New System.Windows.Forms.TextBox()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.A44 = New System.Windows.Forms.CheckBox()
        Me.A45 = New System.Windows.Forms.TextBox()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.A43 = New System.Windows.Forms.TextBox()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.A46 = New System.Windows.Forms.TextBox()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.TabStaticSwitches = New System.Windows.Forms.TabPage()
        Me.GroupBox25 = New System.Windows.Forms.GroupBox()
        Me.CheckedListStaticOptions = New System.Windows.Forms.CheckedListBox()
        Me.TabOrder = New System.Windows.Forms.TabPage()
        Me.GroupBox20 = New System.Windows.Forms.GroupBox()
        Me.Button62 = New System.Windows.Forms.Button()
        Me.Label55 = New System.Windows.Forms.Label()
        Me.Label57 = New System.Windows.Forms.Label()
        Me.txtA67 = New System.Windows.Forms.TextBox()
        Me.GroupBox19 = New System.Windows.Forms.GroupBox()
        Me.Button83 = New System.Windows.Forms.Button()
        Me.Label56 = New System.Windows.Forms.Label()
        Me.Button39 = New System.Windows.Forms.Button()
        Me.Label61 = New System.Windows.Forms.Label()
        Me.txtA66 = New System.Windows.Forms.TextBox()
        Me.TabLookup = New System.Windows.Forms.TabPage()
        Me.TabControl2 = New System.Windows.Forms.TabControl()
        Me.TabLSwitches = New System.Windows.Forms.TabPage()
        Me.GroupBox22 = New System.Windows.Forms.GroupBox()
        Me.CheckedListBoxStockLookup = New System.Windows.Forms.CheckedListBox()
        Me.GroupBox21 = New System.Windows.Forms.GroupBox()
        Me.Button84 = New System.Windows.Forms.Button()
        Me.CheckedListBoxAccountLookup = New System.Windows.Forms.CheckedListBox()
        Me.TabLAccount = New System.Windows.Forms.TabPage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtA16 = New System.Windows.Forms.TextBox()
        Me.Label115 = New System.Windows.Forms.Label()
        Me.Button86 = New System.Windows.Forms.Button()
        Me.TabLStock = New System.Windows.Forms.TabPage()
        Me.Button87 = New System.Windows.Forms.Button()
        Me.Label74 = New System.Windows.Forms.Label()
        Me.TabLAddressLookup = New System.Windows.Forms.TabPage()
        Me.GroupBox26 = New System.Windows.Forms.GroupBox()
        Me.txtA11 = New System.Windows.Forms.TextBox()
        Me.TabPrinting = New System.Windows.Forms.TabPage()
        Me.TabControl3 = New System.Windows.Forms.TabControl()
        Me.TabRegister = New System.Windows.Forms.TabPage()
        Me.GroupBox17 = New System.Windows.Forms.GroupBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Button19 = New System.Windows.Forms.Button()
        Me.InpRegisterPath = New System.Windows.Forms.TextBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExceptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ServerSettingsLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AnalysisCodesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LockDesignToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ResetTipsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SuppressTipsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearCachedDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ResetLicenseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TagsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListTagsUsedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateAllTagCommentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateAllTagCommentsInWorkbookToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateAllTagsInExamplesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PushUpgradeToOtherUsersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CheckForUpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupBox9.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.TabImport.SuspendLayout()
        Me.GroupBox13.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox12.SuspendLayout()
        Me.GroupBox11.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.TabMisc.SuspendLayout()
        Me.GroupBox27.SuspendLayout()
        Me.GroupBox14.SuspendLayout()
        Me.TabJournal.SuspendLayout()
        Me.GroupBox31.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.TabAdj.SuspendLayout()
        Me.GroupBox33.SuspendLayout()
        Me.TabSwitches.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox29.SuspendLayout()
        Me.TabGeneral.SuspendLayout()
        Me.GroupBox34.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPro.SuspendLayout()
        Me.GroupBox23.SuspendLayout()
        Me.TabProject.SuspendLayout()
        Me.GroupBox28.SuspendLayout()
        Me.TabDisc.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox15.SuspendLayout()
        Me.GroupBox16.SuspendLayout()
        Me.TabStock.SuspendLayout()
        Me.GroupBox18.SuspendLayout()
        Me.TabBins.SuspendLayout()
        Me.GroupBox32.SuspendLayout()
        Me.GroupBox30.SuspendLayout()
        Me.TabBOM.SuspendLayout()
        Me.GroupBox24.SuspendLayout()
        Me.TabStaticSwitches.SuspendLayout()
        Me.GroupBox25.SuspendLayout()
        Me.TabOrder.SuspendLayout()
        Me.GroupBox20.SuspendLayout()
        Me.GroupBox19.SuspendLayout()
        Me.TabLookup.SuspendLayout()
        Me.TabControl2.SuspendLayout()
        Me.TabLSwitches.SuspendLayout()
        Me.GroupBox22.SuspendLayout()
        Me.GroupBox21.SuspendLayout()
        Me.TabLAccount.SuspendLayout()
        Me.TabLStock.SuspendLayout()
        Me.TabLAddressLookup.SuspendLayout()
        Me.GroupBox26.SuspendLayout()
        Me.TabPrinting.SuspendLayout()
        Me.TabControl3.SuspendLayout()
        Me.TabRegister.SuspendLayout()
        Me.GroupBox17.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtSmallHelp2
        '
        Me.txtSmallHelp2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSmallHelp2.Location = New System.Drawing.Point(26, 582)
        Me.txtSmallHelp2.Name = "txtSmallHelp2"
        Me.txtSmallHelp2.Size = New System.Drawing.Size(403, 14)
        Me.txtSmallHelp2.TabIndex = 14
        Me.txtSmallHelp2.Text = "XXXX"
        Me.txtSmallHelp2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.ComboPrinters)
        Me.GroupBox9.Controls.Add(Me.Label4)
        Me.GroupBox9.Location = New System.Drawing.Point(7, 163)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(394, 104)
        Me.GroupBox9.TabIndex = 33
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "Printing"
        Me.GroupBox9.Visible = False
        '
        'ComboPrinters
        '
        Me.ComboPrinters.FormattingEnabled = True
        Me.ComboPrinters.Location = New System.Drawing.Point(86, 29)
        Me.ComboPrinters.Name = "ComboPrinters"
        Me.ComboPrinters.Size = New System.Drawing.Size(265, 21)
        Me.ComboPrinters.TabIndex = 33
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(0, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(83, 18)
        Me.Label4.TabIndex = 32
        Me.Label4.Text = "Default Printer:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA39
        '
        Me.txtA39.Location = New System.Drawing.Point(87, 45)
        Me.txtA39.Name = "txtA39"
        Me.txtA39.Size = New System.Drawing.Size(265, 20)
        Me.txtA39.TabIndex = 21
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.GroupBox10)
        Me.TabPage2.Controls.Add(Me.GroupBox9)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(407, 387)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "More"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.txtA39)
        Me.GroupBox10.Controls.Add(Me.Label37)
        Me.GroupBox10.Controls.Add(Me.txtA40)
        Me.GroupBox10.Controls.Add(Me.Button11)
        Me.GroupBox10.Controls.Add(Me.Label36)
        Me.GroupBox10.Controls.Add(Me.Button10)
        Me.GroupBox10.Controls.Add(Me.Label35)
        Me.GroupBox10.Controls.Add(Me.Button9)
        Me.GroupBox10.Controls.Add(Me.txtA38)
        Me.GroupBox10.Controls.Add(Me.Button8)
        Me.GroupBox10.Controls.Add(Me.txtA41)
        Me.GroupBox10.Controls.Add(Me.Label33)
        Me.GroupBox10.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(395, 151)
        Me.GroupBox10.TabIndex = 34
        Me.GroupBox10.TabStop = False
        Me.GroupBox10.Text = "Default Layouts"
        '
        'Label37
        '
        Me.Label37.Location = New System.Drawing.Point(14, 21)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(70, 18)
        Me.Label37.TabIndex = 25
        Me.Label37.Text = "Sales Quote:"
        Me.Label37.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA40
        '
        Me.txtA40.Location = New System.Drawing.Point(87, 70)
        Me.txtA40.Name = "txtA40"
        Me.txtA40.Size = New System.Drawing.Size(265, 20)
        Me.txtA40.TabIndex = 22
        '
        'Button11
        '
        Me.Button11.Location = New System.Drawing.Point(355, 96)
        Me.Button11.Name = "Button11"
        Me.Button11.Size = New System.Drawing.Size(29, 21)
        Me.Button11.TabIndex = 31
        Me.Button11.Text = "..."
        Me.Button11.UseVisualStyleBackColor = True
        Me.Button11.Visible = False
        '
        'Label36
        '
        Me.Label36.Location = New System.Drawing.Point(14, 48)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(70, 18)
        Me.Label36.TabIndex = 23
        Me.Label36.Text = "Sales Order:"
        Me.Label36.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button10
        '
        Me.Button10.Location = New System.Drawing.Point(355, 70)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(29, 21)
        Me.Button10.TabIndex = 30
        Me.Button10.Text = "..."
        Me.Button10.UseVisualStyleBackColor = True
        Me.Button10.Visible = False
        '
        'Label35
        '
        Me.Label35.Location = New System.Drawing.Point(3, 73)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(81, 18)
        Me.Label35.TabIndex = 24
        Me.Label35.Text = "Sales Invoice:"
        Me.Label35.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button9
        '
        Me.Button9.Location = New System.Drawing.Point(355, 45)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(29, 21)
        Me.Button9.TabIndex = 29
        Me.Button9.Text = "..."
        Me.Button9.UseVisualStyleBackColor = True
        Me.Button9.Visible = False
        '
        'txtA38
        '
        Me.txtA38.Location = New System.Drawing.Point(87, 18)
        Me.txtA38.Name = "txtA38"
        Me.txtA38.Size = New System.Drawing.Size(265, 20)
        Me.txtA38.TabIndex = 20
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(355, 17)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(29, 21)
        Me.Button8.TabIndex = 28
        Me.Button8.Text = "..."
        Me.Button8.UseVisualStyleBackColor = True
        Me.Button8.Visible = False
        '
        'txtA41
        '
        Me.txtA41.Location = New System.Drawing.Point(87, 96)
        Me.txtA41.Name = "txtA41"
        Me.txtA41.Size = New System.Drawing.Size(265, 20)
        Me.txtA41.TabIndex = 26
        '
        'Label33
        '
        Me.Label33.Location = New System.Drawing.Point(-7, 99)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(91, 18)
        Me.Label33.TabIndex = 27
        Me.Label33.Text = "Purchase Order:"
        Me.Label33.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TabImport
        '
        Me.TabImport.Controls.Add(Me.GroupBox13)
        Me.TabImport.Controls.Add(Me.GroupBox8)
        Me.TabImport.Controls.Add(Me.GroupBox12)
        Me.TabImport.Controls.Add(Me.GroupBox11)
        Me.TabImport.Location = New System.Drawing.Point(4, 22)
        Me.TabImport.Name = "TabImport"
        Me.TabImport.Size = New System.Drawing.Size(435, 451)
        Me.TabImport.TabIndex = 11
        Me.TabImport.Text = "Import File"
        Me.TabImport.UseVisualStyleBackColor = True
        '
        'GroupBox13
        '
        Me.GroupBox13.Controls.Add(Me.txtA34)
        Me.GroupBox13.Controls.Add(Me.Label18)
        Me.GroupBox13.Controls.Add(Me.txtA36)
        Me.GroupBox13.Controls.Add(Me.Label16)
        Me.GroupBox13.Controls.Add(Me.txtA35)
        Me.GroupBox13.Controls.Add(Me.Label15)
        Me.GroupBox13.Controls.Add(Me.txtA33)
        Me.GroupBox13.Controls.Add(Me.txtA32)
        Me.GroupBox13.Controls.Add(Me.Label14)
        Me.GroupBox13.Controls.Add(Me.Label13)
        Me.GroupBox13.Location = New System.Drawing.Point(6, 306)
        Me.GroupBox13.Name = "GroupBox13"
        Me.GroupBox13.Size = New System.Drawing.Size(421, 140)
        Me.GroupBox13.TabIndex = 33
        Me.GroupBox13.TabStop = False
        Me.GroupBox13.Text = "File specification"
        '
        'txtA34
        '
        Me.txtA34.AutoSize = True
        Me.txtA34.Location = New System.Drawing.Point(181, 19)
        Me.txtA34.Name = "txtA34"
        Me.txtA34.Size = New System.Drawing.Size(85, 17)
        Me.txtA34.TabIndex = 34
        Me.txtA34.Text = "Skip first line"
        Me.txtA34.UseVisualStyleBackColor = True
        '
        'Label18
        '
        Me.Label18.Location = New System.Drawing.Point(25, 75)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(377, 29)
        Me.Label18.TabIndex = 31
        Me.Label18.Text = "If value entered below, then PostTrans will treat as fixed length text file impor" &
    "t.  Enter the length of each field.   Eg. 16,40,10,10 etc."
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtA36
        '
        Me.txtA36.Location = New System.Drawing.Point(127, 110)
        Me.txtA36.Name = "txtA36"
        Me.txtA36.Size = New System.Drawing.Size(263, 20)
        Me.txtA36.TabIndex = 39
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(5, 112)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(122, 18)
        Me.Label16.TabIndex = 38
        Me.Label16.Text = "Fixed Length Spec:"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA35
        '
        Me.txtA35.FormattingEnabled = True
        Me.txtA35.Items.AddRange(New Object() {"""", "'", "None"})
        Me.txtA35.Location = New System.Drawing.Point(280, 47)
        Me.txtA35.Name = "txtA35"
        Me.txtA35.Size = New System.Drawing.Size(71, 21)
        Me.txtA35.TabIndex = 37
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(203, 50)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(77, 18)
        Me.Label15.TabIndex = 36
        Me.Label15.Text = "text quailifier:"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA33
        '
        Me.txtA33.FormattingEnabled = True
        Me.txtA33.Items.AddRange(New Object() {"Cr", "Lf"})
        Me.txtA33.Location = New System.Drawing.Point(357, 83)
        Me.txtA33.Name = "txtA33"
        Me.txtA33.Size = New System.Drawing.Size(55, 21)
        Me.txtA33.TabIndex = 35
        Me.txtA33.Visible = False
        '
        'txtA32
        '
        Me.txtA32.FormattingEnabled = True
        Me.txtA32.Items.AddRange(New Object() {"Comma", "Semicolon", "|", "Tab"})
        Me.txtA32.Location = New System.Drawing.Point(127, 47)
        Me.txtA32.Name = "txtA32"
        Me.txtA32.Size = New System.Drawing.Size(71, 21)
        Me.txtA32.TabIndex = 34
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(277, 86)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(78, 18)
        Me.Label14.TabIndex = 33
        Me.Label14.Text = "end of line:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.Label14.Visible = False
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(30, 50)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(97, 18)
        Me.Label13.TabIndex = 31
        Me.Label13.Text = "file delimited with:"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.txtA37)
        Me.GroupBox8.Controls.Add(Me.Button14)
        Me.GroupBox8.Controls.Add(Me.txtA27)
        Me.GroupBox8.Controls.Add(Me.Label12)
        Me.GroupBox8.Location = New System.Drawing.Point(6, 59)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(421, 69)
        Me.GroupBox8.TabIndex = 10
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "Run before"
        '
        'txtA37
        '
        Me.txtA37.AutoSize = True
        Me.txtA37.Location = New System.Drawing.Point(180, 45)
        Me.txtA37.Name = "txtA37"
        Me.txtA37.Size = New System.Drawing.Size(109, 17)
        Me.txtA37.TabIndex = 33
        Me.txtA37.Text = "Run first time only"
        Me.txtA37.UseVisualStyleBackColor = True
        '
        'Button14
        '
        Me.Button14.Location = New System.Drawing.Point(366, 18)
        Me.Button14.Name = "Button14"
        Me.Button14.Size = New System.Drawing.Size(46, 22)
        Me.Button14.TabIndex = 32
        Me.Button14.Text = "Set"
        Me.Button14.UseVisualStyleBackColor = True
        '
        'txtA27
        '
        Me.txtA27.Location = New System.Drawing.Point(103, 19)
        Me.txtA27.Name = "txtA27"
        Me.txtA27.Size = New System.Drawing.Size(263, 20)
        Me.txtA27.TabIndex = 30
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(-3, 22)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(108, 18)
        Me.Label12.TabIndex = 31
        Me.Label12.Text = "Run .BAT file:"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GroupBox12
        '
        Me.GroupBox12.Controls.Add(Me.txtModeNoCombo)
        Me.GroupBox12.Controls.Add(Me.Label49)
        Me.GroupBox12.Controls.Add(Me.Label31)
        Me.GroupBox12.Controls.Add(Me.Button13)
        Me.GroupBox12.Controls.Add(Me.txtA30)
        Me.GroupBox12.Controls.Add(Me.Label9)
        Me.GroupBox12.Controls.Add(Me.Label11)
        Me.GroupBox12.Controls.Add(Me.Button12)
        Me.GroupBox12.Controls.Add(Me.txtA28)
        Me.GroupBox12.Controls.Add(Me.Label7)
        Me.GroupBox12.Controls.Add(Me.Label8)
        Me.GroupBox12.Controls.Add(Me.txtA29)
        Me.GroupBox12.Location = New System.Drawing.Point(6, 132)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(421, 168)
        Me.GroupBox12.TabIndex = 1
        Me.GroupBox12.TabStop = False
        Me.GroupBox12.Text = "Filename"
        '
        'txtModeNoCombo
        '
        Me.txtModeNoCombo.FormattingEnabled = True
        Me.txtModeNoCombo.Location = New System.Drawing.Point(103, 19)
        Me.txtModeNoCombo.Name = "txtModeNoCombo"
        Me.txtModeNoCombo.Size = New System.Drawing.Size(309, 21)
        Me.txtModeNoCombo.TabIndex = 32
        '
        'Label49
        '
        Me.Label49.Location = New System.Drawing.Point(2, 23)
        Me.Label49.Name = "Label49"
        Me.Label49.Size = New System.Drawing.Size(101, 18)
        Me.Label49.TabIndex = 31
        Me.Label49.Text = "Mode:"
        Me.Label49.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label31
        '
        Me.Label31.Location = New System.Drawing.Point(294, 74)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(118, 18)
        Me.Label31.TabIndex = 30
        Me.Label31.Text = "'*.csv' or 'BEGIN*.csv'"
        Me.Label31.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Button13
        '
        Me.Button13.Location = New System.Drawing.Point(366, 128)
        Me.Button13.Name = "Button13"
        Me.Button13.Size = New System.Drawing.Size(46, 22)
        Me.Button13.TabIndex = 29
        Me.Button13.Text = "Set"
        Me.Button13.UseVisualStyleBackColor = True
        '
        'txtA30
        '
        Me.txtA30.Location = New System.Drawing.Point(103, 129)
        Me.txtA30.Name = "txtA30"
        Me.txtA30.Size = New System.Drawing.Size(263, 20)
        Me.txtA30.TabIndex = 27
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(-3, 132)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(108, 18)
        Me.Label9.TabIndex = 28
        Me.Label9.Text = "Move to directory:"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(0, 97)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(421, 35)
        Me.Label11.TabIndex = 26
        Me.Label11.Text = "If the Tag THImportFullName is in the header of template, then PostTrans will mov" &
    "e this file to the following directory on successful import."
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button12
        '
        Me.Button12.Location = New System.Drawing.Point(366, 47)
        Me.Button12.Name = "Button12"
        Me.Button12.Size = New System.Drawing.Size(46, 22)
        Me.Button12.TabIndex = 25
        Me.Button12.Text = "Set"
        Me.Button12.UseVisualStyleBackColor = True
        '
        'txtA28
        '
        Me.txtA28.Location = New System.Drawing.Point(103, 48)
        Me.txtA28.Name = "txtA28"
        Me.txtA28.Size = New System.Drawing.Size(263, 20)
        Me.txtA28.TabIndex = 19
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(4, 51)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(101, 18)
        Me.Label7.TabIndex = 20
        Me.Label7.Text = "From directory:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(10, 77)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(93, 18)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "with extension:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA29
        '
        Me.txtA29.Location = New System.Drawing.Point(103, 74)
        Me.txtA29.Name = "txtA29"
        Me.txtA29.Size = New System.Drawing.Size(193, 20)
        Me.txtA29.TabIndex = 21
        '
        'GroupBox11
        '
        Me.GroupBox11.Controls.Add(Me.Button17)
        Me.GroupBox11.Controls.Add(Me.Button15)
        Me.GroupBox11.Controls.Add(Me.txtA31)
        Me.GroupBox11.Controls.Add(Me.Label6)
        Me.GroupBox11.Location = New System.Drawing.Point(6, 3)
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.Size = New System.Drawing.Size(421, 53)
        Me.GroupBox11.TabIndex = 0
        Me.GroupBox11.TabStop = False
        Me.GroupBox11.Text = "Import File into template"
        '
        'Button17
        '
        Me.Button17.Image = CType(resources.GetObject("Button17.Image"), System.Drawing.Image)
        Me.Button17.Location = New System.Drawing.Point(395, 3)
        Me.Button17.Name = "Button17"
        Me.Button17.Size = New System.Drawing.Size(26, 26)
        Me.Button17.TabIndex = 34
        Me.Button17.Text = "..."
        Me.Button17.UseVisualStyleBackColor = True
        '
        'Button15
        '
        Me.Button15.Location = New System.Drawing.Point(180, 19)
        Me.Button15.Name = "Button15"
        Me.Button15.Size = New System.Drawing.Size(30, 21)
        Me.Button15.TabIndex = 30
        Me.Button15.Text = "..."
        Me.Button15.UseVisualStyleBackColor = True
        '
        'txtA31
        '
        Me.txtA31.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtA31.Location = New System.Drawing.Point(153, 20)
        Me.txtA31.Name = "txtA31"
        Me.txtA31.Size = New System.Drawing.Size(28, 20)
        Me.txtA31.TabIndex = 18
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(23, 23)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(124, 18)
        Me.Label6.TabIndex = 17
        Me.Label6.Text = "Import file into column:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CheckedPrintingOptions
        '
        Me.CheckedPrintingOptions.CheckOnClick = True
        Me.CheckedPrintingOptions.FormattingEnabled = True
        Me.CheckedPrintingOptions.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.CheckedPrintingOptions.Location = New System.Drawing.Point(56, 24)
        Me.CheckedPrintingOptions.Name = "CheckedPrintingOptions"
        Me.CheckedPrintingOptions.ScrollAlwaysVisible = True
        Me.CheckedPrintingOptions.Size = New System.Drawing.Size(299, 94)
        Me.CheckedPrintingOptions.TabIndex = 1
        '
        'Button76
        '
        Me.Button76.Image = CType(resources.GetObject("Button76.Image"), System.Drawing.Image)
        Me.Button76.Location = New System.Drawing.Point(367, 0)
        Me.Button76.Name = "Button76"
        Me.Button76.Size = New System.Drawing.Size(26, 26)
        Me.Button76.TabIndex = 30
        Me.Button76.Text = "..."
        Me.Button76.UseVisualStyleBackColor = True
        '
        'Button88
        '
        Me.Button88.Image = CType(resources.GetObject("Button88.Image"), System.Drawing.Image)
        Me.Button88.Location = New System.Drawing.Point(382, 0)
        Me.Button88.Name = "Button88"
        Me.Button88.Size = New System.Drawing.Size(26, 26)
        Me.Button88.TabIndex = 35
        Me.Button88.Text = "..."
        Me.Button88.UseVisualStyleBackColor = True
        '
        'Label75
        '
        Me.Label75.Location = New System.Drawing.Point(15, 17)
        Me.Label75.Name = "Label75"
        Me.Label75.Size = New System.Drawing.Size(351, 49)
        Me.Label75.TabIndex = 23
        Me.Label75.Text = "Simply open an account with SimplyPostcode.com. They will give you a key to pop i" &
    "n this ‘Data Key’ box, which will enable postcode address lookup."
        Me.Label75.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button63
        '
        Me.Button63.Location = New System.Drawing.Point(310, 69)
        Me.Button63.Name = "Button63"
        Me.Button63.Size = New System.Drawing.Size(92, 21)
        Me.Button63.TabIndex = 22
        Me.Button63.Text = "Open Account"
        Me.Button63.UseVisualStyleBackColor = True
        '
        'Label76
        '
        Me.Label76.Location = New System.Drawing.Point(6, 72)
        Me.Label76.Name = "Label76"
        Me.Label76.Size = New System.Drawing.Size(61, 18)
        Me.Label76.TabIndex = 11
        Me.Label76.Text = "Data key:"
        Me.Label76.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA19
        '
        Me.txtA19.Location = New System.Drawing.Point(93, 71)
        Me.txtA19.Multiline = True
        Me.txtA19.Name = "txtA19"
        Me.txtA19.Size = New System.Drawing.Size(287, 157)
        Me.txtA19.TabIndex = 14
        '
        'Label41
        '
        Me.Label41.Location = New System.Drawing.Point(15, 48)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(80, 18)
        Me.Label41.TabIndex = 13
        Me.Label41.Text = "Subject:"
        Me.Label41.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA18
        '
        Me.txtA18.Location = New System.Drawing.Point(93, 45)
        Me.txtA18.Name = "txtA18"
        Me.txtA18.Size = New System.Drawing.Size(287, 20)
        Me.txtA18.TabIndex = 12
        '
        'CheckedPostcodeOptions
        '
        Me.CheckedPostcodeOptions.CheckOnClick = True
        Me.CheckedPostcodeOptions.FormattingEnabled = True
        Me.CheckedPostcodeOptions.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.CheckedPostcodeOptions.Location = New System.Drawing.Point(54, 109)
        Me.CheckedPostcodeOptions.Name = "CheckedPostcodeOptions"
        Me.CheckedPostcodeOptions.ScrollAlwaysVisible = True
        Me.CheckedPostcodeOptions.Size = New System.Drawing.Size(312, 124)
        Me.CheckedPostcodeOptions.TabIndex = 36
        '
        'Label42
        '
        Me.Label42.Location = New System.Drawing.Point(-6, 22)
        Me.Label42.Name = "Label42"
        Me.Label42.Size = New System.Drawing.Size(101, 18)
        Me.Label42.TabIndex = 11
        Me.Label42.Text = "Always CC to:"
        Me.Label42.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Button76)
        Me.GroupBox4.Controls.Add(Me.CheckedPrintingOptions)
        Me.GroupBox4.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(393, 135)
        Me.GroupBox4.TabIndex = 10
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Print Options"
        '
        'Label19
        '
        Me.Label19.Location = New System.Drawing.Point(33, 286)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(351, 43)
        Me.Label19.TabIndex = 38
        Me.Label19.Text = "Simply Postcode also provide a desktop app which provides address searching within" &
    " Sage Line 50/200.  Simply click on quote me button at top right of web site for" &
    " prices."
        Me.Label19.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtA17
        '
        Me.txtA17.Location = New System.Drawing.Point(93, 19)
        Me.txtA17.Name = "txtA17"
        Me.txtA17.Size = New System.Drawing.Size(287, 20)
        Me.txtA17.TabIndex = 10
        '
        'Button16
        '
        Me.Button16.Location = New System.Drawing.Point(87, 249)
        Me.Button16.Name = "Button16"
        Me.Button16.Size = New System.Drawing.Size(241, 21)
        Me.Button16.TabIndex = 37
        Me.Button16.Text = "More information about Simply Postcode"
        Me.Button16.UseVisualStyleBackColor = True
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(141, 280)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(157, 27)
        Me.Button7.TabIndex = 46
        Me.Button7.Text = "Change Accounts Package"
        Me.Button7.UseVisualStyleBackColor = True
        Me.Button7.Visible = False
        '
        'Button141
        '
        Me.Button141.Location = New System.Drawing.Point(141, 247)
        Me.Button141.Name = "Button141"
        Me.Button141.Size = New System.Drawing.Size(157, 27)
        Me.Button141.TabIndex = 44
        Me.Button141.Text = "Show data Exploerer"
        Me.Button141.UseVisualStyleBackColor = True
        Me.Button141.Visible = False
        '
        'TabMisc
        '
        Me.TabMisc.Controls.Add(Me.Button29)
        Me.TabMisc.Controls.Add(Me.Button28)
        Me.TabMisc.Controls.Add(Me.Button22)
        Me.TabMisc.Controls.Add(Me.Button21)
        Me.TabMisc.Controls.Add(Me.Button20)
        Me.TabMisc.Controls.Add(Me.Button5)
        Me.TabMisc.Controls.Add(Me.Button7)
        Me.TabMisc.Controls.Add(Me.Button141)
        Me.TabMisc.Controls.Add(Me.GroupBox27)
        Me.TabMisc.Controls.Add(Me.Button64)
        Me.TabMisc.Location = New System.Drawing.Point(4, 22)
        Me.TabMisc.Name = "TabMisc"
        Me.TabMisc.Size = New System.Drawing.Size(435, 451)
        Me.TabMisc.TabIndex = 7
        Me.TabMisc.Text = "Misc"
        Me.TabMisc.UseVisualStyleBackColor = True
        '
        'Button29
        '
        Me.Button29.Location = New System.Drawing.Point(141, 181)
        Me.Button29.Name = "Button29"
        Me.Button29.Size = New System.Drawing.Size(157, 27)
        Me.Button29.TabIndex = 52
        Me.Button29.Text = "Show Folders"
        Me.Button29.UseVisualStyleBackColor = True
        '
        'Button28
        '
        Me.Button28.Location = New System.Drawing.Point(141, 150)
        Me.Button28.Name = "Button28"
        Me.Button28.Size = New System.Drawing.Size(157, 27)
        Me.Button28.TabIndex = 51
        Me.Button28.Text = "Delete License"
        Me.Button28.UseVisualStyleBackColor = True
        '
        'Button22
        '
        Me.Button22.Location = New System.Drawing.Point(265, 378)
        Me.Button22.Name = "Button22"
        Me.Button22.Size = New System.Drawing.Size(81, 27)
        Me.Button22.TabIndex = 50
        Me.Button22.Text = "View Log"
        Me.Button22.UseVisualStyleBackColor = True
        '
        'Button21
        '
        Me.Button21.Location = New System.Drawing.Point(176, 378)
        Me.Button21.Name = "Button21"
        Me.Button21.Size = New System.Drawing.Size(81, 27)
        Me.Button21.TabIndex = 49
        Me.Button21.Text = "Logging OFF"
        Me.Button21.UseVisualStyleBackColor = True
        '
        'Button20
        '
        Me.Button20.Location = New System.Drawing.Point(85, 378)
        Me.Button20.Name = "Button20"
        Me.Button20.Size = New System.Drawing.Size(81, 27)
        Me.Button20.TabIndex = 48
        Me.Button20.Text = "Logging ON"
        Me.Button20.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(141, 329)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(157, 27)
        Me.Button5.TabIndex = 47
        Me.Button5.Text = "Exception Log"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'GroupBox27
        '
        Me.GroupBox27.Controls.Add(Me.Label5)
        Me.GroupBox27.Controls.Add(Me.txtA12)
        Me.GroupBox27.Controls.Add(Me.Label77)
        Me.GroupBox27.Controls.Add(Me.txtA26)
        Me.GroupBox27.Location = New System.Drawing.Point(98, 49)
        Me.GroupBox27.Name = "GroupBox27"
        Me.GroupBox27.Size = New System.Drawing.Size(249, 83)
        Me.GroupBox27.TabIndex = 41
        Me.GroupBox27.TabStop = False
        Me.GroupBox27.Text = "Transaction Row defaults"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(30, 47)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(115, 18)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "Max number of rows:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA12
        '
        Me.txtA12.Location = New System.Drawing.Point(151, 44)
        Me.txtA12.Name = "txtA12"
        Me.txtA12.Size = New System.Drawing.Size(67, 20)
        Me.txtA12.TabIndex = 16
        '
        'Label77
        '
        Me.Label77.Location = New System.Drawing.Point(30, 21)
        Me.Label77.Name = "Label77"
        Me.Label77.Size = New System.Drawing.Size(115, 18)
        Me.Label77.TabIndex = 15
        Me.Label77.Text = "Data Starts at:"
        Me.Label77.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA26
        '
        Me.txtA26.Location = New System.Drawing.Point(151, 18)
        Me.txtA26.Name = "txtA26"
        Me.txtA26.Size = New System.Drawing.Size(67, 20)
        Me.txtA26.TabIndex = 14
        '
        'Button64
        '
        Me.Button64.Location = New System.Drawing.Point(141, 214)
        Me.Button64.Name = "Button64"
        Me.Button64.Size = New System.Drawing.Size(157, 27)
        Me.Button64.TabIndex = 0
        Me.Button64.Text = "Show Settings Sheet"
        Me.Button64.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(93, 509)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(118, 26)
        Me.Button2.TabIndex = 12
        Me.Button2.Text = "Cancel"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'txtSmallHelp
        '
        Me.txtSmallHelp.Location = New System.Drawing.Point(6, 538)
        Me.txtSmallHelp.Name = "txtSmallHelp"
        Me.txtSmallHelp.Size = New System.Drawing.Size(443, 110)
        Me.txtSmallHelp.TabIndex = 13
        Me.txtSmallHelp.Text = "5 User Pro" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "V6.7.0 working with Sage Li" &
    "ne 50 V21" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.txtSmallHelp.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label40
        '
        Me.Label40.Location = New System.Drawing.Point(15, 74)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(80, 18)
        Me.Label40.TabIndex = 15
        Me.Label40.Text = "Body:"
        Me.Label40.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GroupBox14
        '
        Me.GroupBox14.Controls.Add(Me.Label40)
        Me.GroupBox14.Controls.Add(Me.txtA19)
        Me.GroupBox14.Controls.Add(Me.Label41)
        Me.GroupBox14.Controls.Add(Me.txtA18)
        Me.GroupBox14.Controls.Add(Me.Label42)
        Me.GroupBox14.Controls.Add(Me.txtA17)
        Me.GroupBox14.Location = New System.Drawing.Point(6, 146)
        Me.GroupBox14.Name = "GroupBox14"
        Me.GroupBox14.Size = New System.Drawing.Size(393, 235)
        Me.GroupBox14.TabIndex = 1
        Me.GroupBox14.TabStop = False
        Me.GroupBox14.Text = "Send Mail"
        '
        'TabJournal
        '
        Me.TabJournal.Controls.Add(Me.GroupBox31)
        Me.TabJournal.Location = New System.Drawing.Point(4, 22)
        Me.TabJournal.Name = "TabJournal"
        Me.TabJournal.Size = New System.Drawing.Size(435, 451)
        Me.TabJournal.TabIndex = 8
        Me.TabJournal.Text = "Journal"
        Me.TabJournal.UseVisualStyleBackColor = True
        '
        'GroupBox31
        '
        Me.GroupBox31.Controls.Add(Me.Label20)
        Me.GroupBox31.Controls.Add(Me.CheckedListJournal)
        Me.GroupBox31.Controls.Add(Me.Button94)
        Me.GroupBox31.Location = New System.Drawing.Point(6, 3)
        Me.GroupBox31.Name = "GroupBox31"
        Me.GroupBox31.Size = New System.Drawing.Size(421, 238)
        Me.GroupBox31.TabIndex = 1
        Me.GroupBox31.TabStop = False
        Me.GroupBox31.Text = "Options"
        '
        'Label20
        '
        Me.Label20.Location = New System.Drawing.Point(10, 197)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(397, 16)
        Me.Label20.TabIndex = 43
        Me.Label20.Text = "Lines with zero value are ignored"
        Me.Label20.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'CheckedListJournal
        '
        Me.CheckedListJournal.CheckOnClick = True
        Me.CheckedListJournal.FormattingEnabled = True
        Me.CheckedListJournal.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.CheckedListJournal.Location = New System.Drawing.Point(63, 55)
        Me.CheckedListJournal.Name = "CheckedListJournal"
        Me.CheckedListJournal.ScrollAlwaysVisible = True
        Me.CheckedListJournal.Size = New System.Drawing.Size(312, 139)
        Me.CheckedListJournal.TabIndex = 42
        '
        'Button94
        '
        Me.Button94.Image = CType(resources.GetObject("Button94.Image"), System.Drawing.Image)
        Me.Button94.Location = New System.Drawing.Point(396, 0)
        Me.Button94.Name = "Button94"
        Me.Button94.Size = New System.Drawing.Size(26, 26)
        Me.Button94.TabIndex = 30
        Me.Button94.Text = "..."
        Me.Button94.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(10, 61)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(397, 16)
        Me.Label3.TabIndex = 23
        Me.Label3.Text = "The connection is closed after 15 mins of inactivity"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox14)
        Me.TabPage1.Controls.Add(Me.GroupBox4)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(407, 387)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Options and Defaults"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'txtA14
        '
        Me.txtA14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtA14.Location = New System.Drawing.Point(7, 20)
        Me.txtA14.Name = "txtA14"
        Me.txtA14.Size = New System.Drawing.Size(57, 19)
        Me.txtA14.TabIndex = 12
        Me.txtA14.Text = "Sample Company Ltd"
        '
        'Button68
        '
        Me.Button68.Image = CType(resources.GetObject("Button68.Image"), System.Drawing.Image)
        Me.Button68.Location = New System.Drawing.Point(397, 0)
        Me.Button68.Name = "Button68"
        Me.Button68.Size = New System.Drawing.Size(26, 26)
        Me.Button68.TabIndex = 22
        Me.Button68.Text = "..."
        Me.Button68.UseVisualStyleBackColor = True
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.CheckedListBoxConformation)
        Me.GroupBox7.Location = New System.Drawing.Point(3, 315)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(405, 110)
        Me.GroupBox7.TabIndex = 11
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Summary"
        '
        'CheckedListBoxConformation
        '
        Me.CheckedListBoxConformation.CheckOnClick = True
        Me.CheckedListBoxConformation.FormattingEnabled = True
        Me.CheckedListBoxConformation.Location = New System.Drawing.Point(50, 20)
        Me.CheckedListBoxConformation.Name = "CheckedListBoxConformation"
        Me.CheckedListBoxConformation.Size = New System.Drawing.Size(312, 79)
        Me.CheckedListBoxConformation.TabIndex = 0
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.CheckedListBoxLineOptions)
        Me.GroupBox6.Location = New System.Drawing.Point(3, 143)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(405, 170)
        Me.GroupBox6.TabIndex = 11
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Line Options"
        '
        'CheckedListBoxLineOptions
        '
        Me.CheckedListBoxLineOptions.CheckOnClick = True
        Me.CheckedListBoxLineOptions.FormattingEnabled = True
        Me.CheckedListBoxLineOptions.Items.AddRange(New Object() {"Description : Read Stock description from spreadsheet", "Qty : Ignore 0 qty/hours Transactions and Zero value on NOMs", "Qty : Do NOT allow negative stock", "Allow zero sales price", "   with warning", "Allow zero cost price", "   with warning", "Discount as %", "Job Costing : Don't enforce Job codes in Job Code Cells"})
        Me.CheckedListBoxLineOptions.Location = New System.Drawing.Point(50, 20)
        Me.CheckedListBoxLineOptions.Name = "CheckedListBoxLineOptions"
        Me.CheckedListBoxLineOptions.Size = New System.Drawing.Size(312, 139)
        Me.CheckedListBoxLineOptions.TabIndex = 0
        '
        'TabAdj
        '
        Me.TabAdj.Controls.Add(Me.GroupBox33)
        Me.TabAdj.Location = New System.Drawing.Point(4, 22)
        Me.TabAdj.Name = "TabAdj"
        Me.TabAdj.Size = New System.Drawing.Size(435, 451)
        Me.TabAdj.TabIndex = 9
        Me.TabAdj.Text = "Adjustment"
        Me.TabAdj.UseVisualStyleBackColor = True
        '
        'GroupBox33
        '
        Me.GroupBox33.Controls.Add(Me.CheckedListADJ)
        Me.GroupBox33.Controls.Add(Me.Button95)
        Me.GroupBox33.Location = New System.Drawing.Point(8, 23)
        Me.GroupBox33.Name = "GroupBox33"
        Me.GroupBox33.Size = New System.Drawing.Size(421, 248)
        Me.GroupBox33.TabIndex = 2
        Me.GroupBox33.TabStop = False
        Me.GroupBox33.Text = "Options"
        '
        'CheckedListADJ
        '
        Me.CheckedListADJ.CheckOnClick = True
        Me.CheckedListADJ.FormattingEnabled = True
        Me.CheckedListADJ.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.CheckedListADJ.Location = New System.Drawing.Point(62, 40)
        Me.CheckedListADJ.Name = "CheckedListADJ"
        Me.CheckedListADJ.ScrollAlwaysVisible = True
        Me.CheckedListADJ.Size = New System.Drawing.Size(312, 124)
        Me.CheckedListADJ.TabIndex = 43
        '
        'Button95
        '
        Me.Button95.Image = CType(resources.GetObject("Button95.Image"), System.Drawing.Image)
        Me.Button95.Location = New System.Drawing.Point(395, -1)
        Me.Button95.Name = "Button95"
        Me.Button95.Size = New System.Drawing.Size(26, 26)
        Me.Button95.TabIndex = 30
        Me.Button95.Text = "..."
        Me.Button95.UseVisualStyleBackColor = True
        '
        'TabSwitches
        '
        Me.TabSwitches.Controls.Add(Me.GroupBox7)
        Me.TabSwitches.Controls.Add(Me.GroupBox6)
        Me.TabSwitches.Controls.Add(Me.GroupBox5)
        Me.TabSwitches.Location = New System.Drawing.Point(4, 22)
        Me.TabSwitches.Name = "TabSwitches"
        Me.TabSwitches.Padding = New System.Windows.Forms.Padding(3)
        Me.TabSwitches.Size = New System.Drawing.Size(435, 451)
        Me.TabSwitches.TabIndex = 1
        Me.TabSwitches.Text = "Switches"
        Me.TabSwitches.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.Button71)
        Me.GroupBox5.Controls.Add(Me.CheckedListBoxHeaderOptions)
        Me.GroupBox5.Location = New System.Drawing.Point(3, 6)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(405, 131)
        Me.GroupBox5.TabIndex = 10
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Header Options"
        '
        'Button71
        '
        Me.Button71.Image = CType(resources.GetObject("Button71.Image"), System.Drawing.Image)
        Me.Button71.Location = New System.Drawing.Point(379, 0)
        Me.Button71.Name = "Button71"
        Me.Button71.Size = New System.Drawing.Size(26, 26)
        Me.Button71.TabIndex = 26
        Me.Button71.Text = "..."
        Me.Button71.UseVisualStyleBackColor = True
        '
        'CheckedListBoxHeaderOptions
        '
        Me.CheckedListBoxHeaderOptions.CheckOnClick = True
        Me.CheckedListBoxHeaderOptions.FormattingEnabled = True
        Me.CheckedListBoxHeaderOptions.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.CheckedListBoxHeaderOptions.Location = New System.Drawing.Point(50, 21)
        Me.CheckedListBoxHeaderOptions.Name = "CheckedListBoxHeaderOptions"
        Me.CheckedListBoxHeaderOptions.ScrollAlwaysVisible = True
        Me.CheckedListBoxHeaderOptions.Size = New System.Drawing.Size(312, 94)
        Me.CheckedListBoxHeaderOptions.TabIndex = 0
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(16, 48)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(397, 16)
        Me.Label17.TabIndex = 24
        Me.Label17.Text = "Check our server for an update and apply to all users"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtA1
        '
        Me.txtA1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtA1.Location = New System.Drawing.Point(74, 20)
        Me.txtA1.Name = "txtA1"
        Me.txtA1.Size = New System.Drawing.Size(321, 19)
        Me.txtA1.TabIndex = 5
        Me.txtA1.Text = "Sample Company Ltd"
        '
        'GroupBox29
        '
        Me.GroupBox29.Controls.Add(Me.Label17)
        Me.GroupBox29.Controls.Add(Me.Button85)
        Me.GroupBox29.Location = New System.Drawing.Point(6, 96)
        Me.GroupBox29.Name = "GroupBox29"
        Me.GroupBox29.Size = New System.Drawing.Size(423, 73)
        Me.GroupBox29.TabIndex = 10
        Me.GroupBox29.TabStop = False
        Me.GroupBox29.Text = "Update Software"
        '
        'Button85
        '
        Me.Button85.Location = New System.Drawing.Point(146, 15)
        Me.Button85.Name = "Button85"
        Me.Button85.Size = New System.Drawing.Size(137, 28)
        Me.Button85.TabIndex = 9
        Me.Button85.Text = "Check for Updates"
        Me.Button85.UseVisualStyleBackColor = True
        '
        'TabGeneral
        '
        Me.TabGeneral.Controls.Add(Me.GroupBox34)
        Me.TabGeneral.Controls.Add(Me.GroupBox29)
        Me.TabGeneral.Controls.Add(Me.GroupBox3)
        Me.TabGeneral.Controls.Add(Me.GroupBox1)
        Me.TabGeneral.Location = New System.Drawing.Point(4, 22)
        Me.TabGeneral.Name = "TabGeneral"
        Me.TabGeneral.Padding = New System.Windows.Forms.Padding(3)
        Me.TabGeneral.Size = New System.Drawing.Size(435, 451)
        Me.TabGeneral.TabIndex = 0
        Me.TabGeneral.Text = "General"
        Me.TabGeneral.UseVisualStyleBackColor = True
        '
        'GroupBox34
        '
        Me.GroupBox34.Controls.Add(Me.Label21)
        Me.GroupBox34.Controls.Add(Me.Button90)
        Me.GroupBox34.Location = New System.Drawing.Point(6, 175)
        Me.GroupBox34.Name = "GroupBox34"
        Me.GroupBox34.Size = New System.Drawing.Size(426, 42)
        Me.GroupBox34.TabIndex = 11
        Me.GroupBox34.TabStop = False
        Me.GroupBox34.Text = "MS SQL for Contact And Contact Roles"
        '
        'Label21
        '
        Me.Label21.Location = New System.Drawing.Point(23, 21)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(209, 18)
        Me.Label21.TabIndex = 26
        Me.Label21.Text = "The connection is closed after 15 mins of inactivity"
        Me.Label21.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Button90
        '
        Me.Button90.Location = New System.Drawing.Point(238, 16)
        Me.Button90.Name = "Button90"
        Me.Button90.Size = New System.Drawing.Size(165, 24)
        Me.Button90.TabIndex = 25
        Me.Button90.Text = "Connect to MS SQL DB"
        Me.Button90.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Button25)
        Me.GroupBox3.Controls.Add(Me.Button70)
        Me.GroupBox3.Controls.Add(Me.txtRegistration)
        Me.GroupBox3.Controls.Add(Me.Button4)
        Me.GroupBox3.Location = New System.Drawing.Point(6, 223)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(423, 222)
        Me.GroupBox3.TabIndex = 8
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Registration and Software Information"
        '
        'Button25
        '
        Me.Button25.Location = New System.Drawing.Point(214, 188)
        Me.Button25.Name = "Button25"
        Me.Button25.Size = New System.Drawing.Size(181, 28)
        Me.Button25.TabIndex = 26
        Me.Button25.Text = "View Your Account and Billing"
        Me.Button25.UseVisualStyleBackColor = True
        '
        'Button70
        '
        Me.Button70.Image = CType(resources.GetObject("Button70.Image"), System.Drawing.Image)
        Me.Button70.Location = New System.Drawing.Point(397, 0)
        Me.Button70.Name = "Button70"
        Me.Button70.Size = New System.Drawing.Size(26, 26)
        Me.Button70.TabIndex = 25
        Me.Button70.Text = "..."
        Me.Button70.UseVisualStyleBackColor = True
        '
        'txtRegistration
        '
        Me.txtRegistration.Location = New System.Drawing.Point(7, 16)
        Me.txtRegistration.Name = "txtRegistration"
        Me.txtRegistration.Size = New System.Drawing.Size(416, 169)
        Me.txtRegistration.TabIndex = 7
        Me.txtRegistration.Text = "5 User Pro" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "V6.7.0 working with Sage Li" &
    "ne 50 V21" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.txtRegistration.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(14, 188)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(181, 28)
        Me.Button4.TabIndex = 8
        Me.Button4.Text = "Refresh Registration"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtA14)
        Me.GroupBox1.Controls.Add(Me.Button68)
        Me.GroupBox1.Controls.Add(Me.txtA6)
        Me.GroupBox1.Controls.Add(Me.Button3)
        Me.GroupBox1.Controls.Add(Me.txtA1)
        Me.GroupBox1.Controls.Add(Me.txtA13)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(423, 84)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Sage 200 Company"
        '
        'txtA6
        '
        Me.txtA6.Location = New System.Drawing.Point(328, 6)
        Me.txtA6.Name = "txtA6"
        Me.txtA6.Size = New System.Drawing.Size(31, 20)
        Me.txtA6.TabIndex = 18
        Me.txtA6.Visible = False
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(364, 31)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(53, 24)
        Me.Button3.TabIndex = 7
        Me.Button3.Text = "Change"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'txtA13
        '
        Me.txtA13.Location = New System.Drawing.Point(31, 40)
        Me.txtA13.Name = "txtA13"
        Me.txtA13.Size = New System.Drawing.Size(328, 21)
        Me.txtA13.TabIndex = 11
        Me.txtA13.Text = "Sample Company Ltd"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabGeneral)
        Me.TabControl1.Controls.Add(Me.TabPro)
        Me.TabControl1.Controls.Add(Me.TabProject)
        Me.TabControl1.Controls.Add(Me.TabDisc)
        Me.TabControl1.Controls.Add(Me.TabStock)
        Me.TabControl1.Controls.Add(Me.TabBins)
        Me.TabControl1.Controls.Add(Me.TabBOM)
        Me.TabControl1.Controls.Add(Me.TabJournal)
        Me.TabControl1.Controls.Add(Me.TabAdj)
        Me.TabControl1.Controls.Add(Me.TabSwitches)
        Me.TabControl1.Controls.Add(Me.TabStaticSwitches)
        Me.TabControl1.Controls.Add(Me.TabOrder)
        Me.TabControl1.Controls.Add(Me.TabLookup)
        Me.TabControl1.Controls.Add(Me.TabPrinting)
        Me.TabControl1.Controls.Add(Me.TabImport)
        Me.TabControl1.Controls.Add(Me.TabMisc)
        Me.TabControl1.Controls.Add(Me.TabRegister)
        Me.TabControl1.Location = New System.Drawing.Point(6, 26)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(443, 477)
        Me.TabControl1.TabIndex = 11
        '
        'TabPro
        '
        Me.TabPro.Controls.Add(Me.GroupBox23)
        Me.TabPro.Location = New System.Drawing.Point(4, 22)
        Me.TabPro.Name = "TabPro"
        Me.TabPro.Size = New System.Drawing.Size(435, 451)
        Me.TabPro.TabIndex = 15
        Me.TabPro.Text = "Pro"
        Me.TabPro.UseVisualStyleBackColor = True
        '
        'GroupBox23
        '
        Me.GroupBox23.Controls.Add(Me.Button24)
        Me.GroupBox23.Controls.Add(Me.Button18)
        Me.GroupBox23.Controls.Add(Me.Label30)
        Me.GroupBox23.Controls.Add(Me.InpProFeat)
        Me.GroupBox23.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox23.Name = "GroupBox23"
        Me.GroupBox23.Size = New System.Drawing.Size(428, 419)
        Me.GroupBox23.TabIndex = 3
        Me.GroupBox23.TabStop = False
        Me.GroupBox23.Text = "Pro Version:"
        '
        'Button24
        '
        Me.Button24.Image = CType(resources.GetObject("Button24.Image"), System.Drawing.Image)
        Me.Button24.Location = New System.Drawing.Point(389, 16)
        Me.Button24.Name = "Button24"
        Me.Button24.Size = New System.Drawing.Size(26, 26)
        Me.Button24.TabIndex = 26
        Me.Button24.Text = "..."
        Me.Button24.UseVisualStyleBackColor = True
        '
        'Button18
        '
        Me.Button18.Location = New System.Drawing.Point(330, 16)
        Me.Button18.Name = "Button18"
        Me.Button18.Size = New System.Drawing.Size(53, 26)
        Me.Button18.TabIndex = 25
        Me.Button18.Text = "Reset"
        Me.Button18.UseVisualStyleBackColor = True
        '
        'Label30
        '
        Me.Label30.Location = New System.Drawing.Point(13, 26)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(333, 16)
        Me.Label30.TabIndex = 24
        Me.Label30.Text = "Pro features used since PostTrans was started or last reset:"
        '
        'InpProFeat
        '
        Me.InpProFeat.Location = New System.Drawing.Point(15, 43)
        Me.InpProFeat.Multiline = True
        Me.InpProFeat.Name = "InpProFeat"
        Me.InpProFeat.ReadOnly = True
        Me.InpProFeat.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.InpProFeat.Size = New System.Drawing.Size(400, 370)
        Me.InpProFeat.TabIndex = 14
        '
        'TabProject
        '
        Me.TabProject.Controls.Add(Me.GroupBox28)
        Me.TabProject.Location = New System.Drawing.Point(4, 22)
        Me.TabProject.Name = "TabProject"
        Me.TabProject.Size = New System.Drawing.Size(435, 451)
        Me.TabProject.TabIndex = 17
        Me.TabProject.Text = "Project"
        Me.TabProject.UseVisualStyleBackColor = True
        '
        'GroupBox28
        '
        Me.GroupBox28.Controls.Add(Me.Button26)
        Me.GroupBox28.Controls.Add(Me.CheckedListBoxProjects)
        Me.GroupBox28.Location = New System.Drawing.Point(14, 12)
        Me.GroupBox28.Name = "GroupBox28"
        Me.GroupBox28.Size = New System.Drawing.Size(405, 150)
        Me.GroupBox28.TabIndex = 15
        Me.GroupBox28.TabStop = False
        Me.GroupBox28.Text = "Job Costing Switches"
        '
        'Button26
        '
        Me.Button26.Image = CType(resources.GetObject("Button26.Image"), System.Drawing.Image)
        Me.Button26.Location = New System.Drawing.Point(379, 0)
        Me.Button26.Name = "Button26"
        Me.Button26.Size = New System.Drawing.Size(26, 26)
        Me.Button26.TabIndex = 33
        Me.Button26.Text = "..."
        Me.Button26.UseVisualStyleBackColor = True
        '
        'CheckedListBoxProjects
        '
        Me.CheckedListBoxProjects.CheckOnClick = True
        Me.CheckedListBoxProjects.FormattingEnabled = True
        Me.CheckedListBoxProjects.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.CheckedListBoxProjects.Location = New System.Drawing.Point(50, 21)
        Me.CheckedListBoxProjects.Name = "CheckedListBoxProjects"
        Me.CheckedListBoxProjects.ScrollAlwaysVisible = True
        Me.CheckedListBoxProjects.Size = New System.Drawing.Size(312, 124)
        Me.CheckedListBoxProjects.TabIndex = 0
        '
        'TabDisc
        '
        Me.TabDisc.Controls.Add(Me.GroupBox2)
        Me.TabDisc.Location = New System.Drawing.Point(4, 22)
        Me.TabDisc.Name = "TabDisc"
        Me.TabDisc.Size = New System.Drawing.Size(435, 451)
        Me.TabDisc.TabIndex = 12
        Me.TabDisc.Text = "Price/Discount"
        Me.TabDisc.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.GroupBox15)
        Me.GroupBox2.Controls.Add(Me.GroupBox16)
        Me.GroupBox2.Controls.Add(Me.Label22)
        Me.GroupBox2.Controls.Add(Me.Button6)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 3)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(421, 269)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Stock/Group Discount Options"
        '
        'GroupBox15
        '
        Me.GroupBox15.Controls.Add(Me.A42)
        Me.GroupBox15.Controls.Add(Me.A37)
        Me.GroupBox15.Controls.Add(Me.Label25)
        Me.GroupBox15.Controls.Add(Me.A35)
        Me.GroupBox15.Controls.Add(Me.Label24)
        Me.GroupBox15.Controls.Add(Me.A36)
        Me.GroupBox15.Controls.Add(Me.A34)
        Me.GroupBox15.Controls.Add(Me.Label23)
        Me.GroupBox15.Location = New System.Drawing.Point(97, 101)
        Me.GroupBox15.Name = "GroupBox15"
        Me.GroupBox15.Size = New System.Drawing.Size(260, 148)
        Me.GroupBox15.TabIndex = 46
        Me.GroupBox15.TabStop = False
        Me.GroupBox15.Text = "Auto Create Name"
        '
        'A42
        '
        Me.A42.AutoSize = True
        Me.A42.Location = New System.Drawing.Point(62, 116)
        Me.A42.Name = "A42"
        Me.A42.Size = New System.Drawing.Size(152, 17)
        Me.A42.TabIndex = 50
        Me.A42.Text = "Include Discount Summary"
        Me.A42.UseVisualStyleBackColor = True
        '
        'A37
        '
        Me.A37.Location = New System.Drawing.Point(132, 90)
        Me.A37.Name = "A37"
        Me.A37.Size = New System.Drawing.Size(73, 20)
        Me.A37.TabIndex = 48
        '
        'Label25
        '
        Me.Label25.Location = New System.Drawing.Point(26, 93)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(108, 18)
        Me.Label25.TabIndex = 49
        Me.Label25.Text = "Ignore:"
        Me.Label25.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'A35
        '
        Me.A35.Location = New System.Drawing.Point(132, 42)
        Me.A35.Name = "A35"
        Me.A35.Size = New System.Drawing.Size(73, 20)
        Me.A35.TabIndex = 46
        '
        'Label24
        '
        Me.Label24.Location = New System.Drawing.Point(26, 45)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(108, 18)
        Me.Label24.TabIndex = 47
        Me.Label24.Text = "Ignore:"
        Me.Label24.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'A36
        '
        Me.A36.AutoSize = True
        Me.A36.Location = New System.Drawing.Point(62, 67)
        Me.A36.Name = "A36"
        Me.A36.Size = New System.Drawing.Size(89, 17)
        Me.A36.TabIndex = 45
        Me.A36.Text = "Include UOM"
        Me.A36.UseVisualStyleBackColor = True
        '
        'A34
        '
        Me.A34.AutoSize = True
        Me.A34.Location = New System.Drawing.Point(62, 19)
        Me.A34.Name = "A34"
        Me.A34.Size = New System.Drawing.Size(134, 17)
        Me.A34.TabIndex = 44
        Me.A34.Text = "Include Currency Code"
        Me.A34.UseVisualStyleBackColor = True
        '
        'Label23
        '
        Me.Label23.Location = New System.Drawing.Point(10, 197)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(397, 16)
        Me.Label23.TabIndex = 43
        Me.Label23.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'GroupBox16
        '
        Me.GroupBox16.Controls.Add(Me.A33)
        Me.GroupBox16.Controls.Add(Me.A32)
        Me.GroupBox16.Location = New System.Drawing.Point(97, 19)
        Me.GroupBox16.Name = "GroupBox16"
        Me.GroupBox16.Size = New System.Drawing.Size(260, 76)
        Me.GroupBox16.TabIndex = 46
        Me.GroupBox16.TabStop = False
        Me.GroupBox16.Text = "Auto Create Name"
        '
        'A33
        '
        Me.A33.AutoSize = True
        Me.A33.Location = New System.Drawing.Point(35, 47)
        Me.A33.Name = "A33"
        Me.A33.Size = New System.Drawing.Size(191, 17)
        Me.A33.TabIndex = 45
        Me.A33.Text = "Update Name on Discount change"
        Me.A33.UseVisualStyleBackColor = True
        '
        'A32
        '
        Me.A32.AutoSize = True
        Me.A32.Location = New System.Drawing.Point(35, 24)
        Me.A32.Name = "A32"
        Me.A32.Size = New System.Drawing.Size(158, 17)
        Me.A32.TabIndex = 44
        Me.A32.Text = "Auto Create Discount Name"
        Me.A32.UseVisualStyleBackColor = True
        '
        'Label22
        '
        Me.Label22.Location = New System.Drawing.Point(10, 197)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(397, 16)
        Me.Label22.TabIndex = 43
        Me.Label22.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button6
        '
        Me.Button6.Image = CType(resources.GetObject("Button6.Image"), System.Drawing.Image)
        Me.Button6.Location = New System.Drawing.Point(393, 8)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(26, 26)
        Me.Button6.TabIndex = 30
        Me.Button6.Text = "..."
        Me.Button6.UseVisualStyleBackColor = True
        '
        'TabStock
        '
        Me.TabStock.Controls.Add(Me.GroupBox18)
        Me.TabStock.Location = New System.Drawing.Point(4, 22)
        Me.TabStock.Name = "TabStock"
        Me.TabStock.Size = New System.Drawing.Size(435, 451)
        Me.TabStock.TabIndex = 14
        Me.TabStock.Text = "Stock"
        Me.TabStock.UseVisualStyleBackColor = True
        '
        'GroupBox18
        '
        Me.GroupBox18.Controls.Add(Me.Label48)
        Me.GroupBox18.Controls.Add(Me.Label46)
        Me.GroupBox18.Controls.Add(Me.A49)
        Me.GroupBox18.Controls.Add(Me.Label47)
        Me.GroupBox18.Controls.Add(Me.Button23)
        Me.GroupBox18.Controls.Add(Me.Label26)
        Me.GroupBox18.Controls.Add(Me.InpStockLocation)
        Me.GroupBox18.Controls.Add(Me.Label29)
        Me.GroupBox18.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox18.Name = "GroupBox18"
        Me.GroupBox18.Size = New System.Drawing.Size(421, 265)
        Me.GroupBox18.TabIndex = 3
        Me.GroupBox18.TabStop = False
        Me.GroupBox18.Text = "When creating Stock:"
        '
        'Label48
        '
        Me.Label48.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label48.Location = New System.Drawing.Point(23, 197)
        Me.Label48.Name = "Label48"
        Me.Label48.Size = New System.Drawing.Size(378, 25)
        Me.Label48.TabIndex = 35
        Me.Label48.Text = "Both of these defaults MUST be valid before importing"
        Me.Label48.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label46
        '
        Me.Label46.Location = New System.Drawing.Point(23, 143)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(378, 54)
        Me.Label46.TabIndex = 34
        Me.Label46.Text = "Any BOMs created will have this location as the default manufacturing location.  " &
    "If location not already created, as part of the imported line, then will be crea" &
    "ted automatically."
        Me.Label46.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'A49
        '
        Me.A49.Location = New System.Drawing.Point(122, 110)
        Me.A49.Name = "A49"
        Me.A49.Size = New System.Drawing.Size(248, 20)
        Me.A49.TabIndex = 32
        '
        'Label47
        '
        Me.Label47.Location = New System.Drawing.Point(-1, 113)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(125, 18)
        Me.Label47.TabIndex = 33
        Me.Label47.Text = "Manufacture Location:"
        Me.Label47.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button23
        '
        Me.Button23.Image = CType(resources.GetObject("Button23.Image"), System.Drawing.Image)
        Me.Button23.Location = New System.Drawing.Point(392, 8)
        Me.Button23.Name = "Button23"
        Me.Button23.Size = New System.Drawing.Size(26, 26)
        Me.Button23.TabIndex = 31
        Me.Button23.Text = "..."
        Me.Button23.UseVisualStyleBackColor = True
        Me.Button23.Visible = False
        '
        'Label26
        '
        Me.Label26.Location = New System.Drawing.Point(23, 53)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(378, 54)
        Me.Label26.TabIndex = 26
        Me.Label26.Text = resources.GetString("Label26.Text")
        Me.Label26.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'InpStockLocation
        '
        Me.InpStockLocation.Location = New System.Drawing.Point(122, 20)
        Me.InpStockLocation.Name = "InpStockLocation"
        Me.InpStockLocation.Size = New System.Drawing.Size(248, 20)
        Me.InpStockLocation.TabIndex = 19
        '
        'Label29
        '
        Me.Label29.Location = New System.Drawing.Point(23, 23)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(101, 18)
        Me.Label29.TabIndex = 20
        Me.Label29.Text = "Default Location:"
        Me.Label29.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TabBins
        '
        Me.TabBins.Controls.Add(Me.GroupBox32)
        Me.TabBins.Controls.Add(Me.GroupBox30)
        Me.TabBins.Location = New System.Drawing.Point(4, 22)
        Me.TabBins.Name = "TabBins"
        Me.TabBins.Padding = New System.Windows.Forms.Padding(3)
        Me.TabBins.Size = New System.Drawing.Size(435, 451)
        Me.TabBins.TabIndex = 19
        Me.TabBins.Text = "Bins"
        Me.TabBins.UseVisualStyleBackColor = True
        '
        'GroupBox32
        '
        Me.GroupBox32.Controls.Add(Me.CheckedListBoxBins)
        Me.GroupBox32.Location = New System.Drawing.Point(6, 116)
        Me.GroupBox32.Name = "GroupBox32"
        Me.GroupBox32.Size = New System.Drawing.Size(421, 158)
        Me.GroupBox32.TabIndex = 16
        Me.GroupBox32.TabStop = False
        Me.GroupBox32.Text = "Bin Switches"
        '
        'CheckedListBoxBins
        '
        Me.CheckedListBoxBins.CheckOnClick = True
        Me.CheckedListBoxBins.FormattingEnabled = True
        Me.CheckedListBoxBins.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.CheckedListBoxBins.Location = New System.Drawing.Point(58, 19)
        Me.CheckedListBoxBins.Name = "CheckedListBoxBins"
        Me.CheckedListBoxBins.ScrollAlwaysVisible = True
        Me.CheckedListBoxBins.Size = New System.Drawing.Size(312, 124)
        Me.CheckedListBoxBins.TabIndex = 0
        '
        'GroupBox30
        '
        Me.GroupBox30.Controls.Add(Me.Button27)
        Me.GroupBox30.Controls.Add(Me.Label52)
        Me.GroupBox30.Controls.Add(Me.InpWOcategory)
        Me.GroupBox30.Controls.Add(Me.Label53)
        Me.GroupBox30.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox30.Name = "GroupBox30"
        Me.GroupBox30.Size = New System.Drawing.Size(421, 104)
        Me.GroupBox30.TabIndex = 4
        Me.GroupBox30.TabStop = False
        Me.GroupBox30.Text = "Stock Defaults:"
        '
        'Button27
        '
        Me.Button27.Image = CType(resources.GetObject("Button27.Image"), System.Drawing.Image)
        Me.Button27.Location = New System.Drawing.Point(392, 8)
        Me.Button27.Name = "Button27"
        Me.Button27.Size = New System.Drawing.Size(26, 26)
        Me.Button27.TabIndex = 31
        Me.Button27.Text = "..."
        Me.Button27.UseVisualStyleBackColor = True
        Me.Button27.Visible = False
        '
        'Label52
        '
        Me.Label52.Location = New System.Drawing.Point(23, 53)
        Me.Label52.Name = "Label52"
        Me.Label52.Size = New System.Drawing.Size(378, 54)
        Me.Label52.TabIndex = 26
        Me.Label52.Text = "This is used when Stock is moved out.  I.e. lost"
        Me.Label52.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'InpWOcategory
        '
        Me.InpWOcategory.Location = New System.Drawing.Point(122, 20)
        Me.InpWOcategory.Name = "InpWOcategory"
        Me.InpWOcategory.Size = New System.Drawing.Size(248, 20)
        Me.InpWOcategory.TabIndex = 19
        '
        'Label53
        '
        Me.Label53.Location = New System.Drawing.Point(23, 23)
        Me.Label53.Name = "Label53"
        Me.Label53.Size = New System.Drawing.Size(101, 18)
        Me.Label53.TabIndex = 20
        Me.Label53.Text = "Write off category:"
        Me.Label53.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TabBOM
        '
        Me.TabBOM.Controls.Add(Me.GroupBox24)
        Me.TabBOM.Location = New System.Drawing.Point(4, 22)
        Me.TabBOM.Name = "TabBOM"
        Me.TabBOM.Size = New System.Drawing.Size(435, 451)
        Me.TabBOM.TabIndex = 16
        Me.TabBOM.Text = "BOM"
        Me.TabBOM.UseVisualStyleBackColor = True
        '
        'GroupBox24
        '
        Me.GroupBox24.Controls.Add(Me.A53)
        Me.GroupBox24.Controls.Add(Me.labelA53)
        Me.GroupBox24.Controls.Add(Me.A52)
        Me.GroupBox24.Controls.Add(Me.Label45)
        Me.GroupBox24.Controls.Add(Me.A51)
        Me.GroupBox24.Controls.Add(Me.Label10)
        Me.GroupBox24.Controls.Add(Me.A48)
        Me.GroupBox24.Controls.Add(Me.A47)
        Me.GroupBox24.Controls.Add(Me.Label44)
        Me.GroupBox24.Controls.Add(Me.Label43)
        Me.GroupBox24.Controls.Add(Me.A44)
        Me.GroupBox24.Controls.Add(Me.A45)
        Me.GroupBox24.Controls.Add(Me.Label32)
        Me.GroupBox24.Controls.Add(Me.Label39)
        Me.GroupBox24.Controls.Add(Me.A43)
        Me.GroupBox24.Controls.Add(Me.Label34)
        Me.GroupBox24.Controls.Add(Me.A46)
        Me.GroupBox24.Controls.Add(Me.Label38)
        Me.GroupBox24.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox24.Name = "GroupBox24"
        Me.GroupBox24.Size = New System.Drawing.Size(421, 387)
        Me.GroupBox24.TabIndex = 3
        Me.GroupBox24.TabStop = False
        Me.GroupBox24.Text = "BOM Component Options"
        '
        'A53
        '
        Me.A53.Location = New System.Drawing.Point(163, 251)
        Me.A53.Name = "A53"
        Me.A53.Size = New System.Drawing.Size(172, 20)
        Me.A53.TabIndex = 58
        '
        'labelA53
        '
        Me.labelA53.Location = New System.Drawing.Point(16, 253)
        Me.labelA53.Name = "labelA53"
        Me.labelA53.Size = New System.Drawing.Size(149, 18)
        Me.labelA53.TabIndex = 59
        Me.labelA53.Text = "HASH:"
        Me.labelA53.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'A52
        '
        Me.A52.Location = New System.Drawing.Point(163, 225)
        Me.A52.Name = "A52"
        Me.A52.Size = New System.Drawing.Size(172, 20)
        Me.A52.TabIndex = 56
        '
        'Label45
        '
        Me.Label45.Location = New System.Drawing.Point(16, 227)
        Me.Label45.Name = "Label45"
        Me.Label45.Size = New System.Drawing.Size(149, 18)
        Me.Label45.TabIndex = 57
        Me.Label45.Text = "]:"
        Me.Label45.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'A51
        '
        Me.A51.Location = New System.Drawing.Point(163, 199)
        Me.A51.Name = "A51"
        Me.A51.Size = New System.Drawing.Size(172, 20)
        Me.A51.TabIndex = 54
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(-7, 202)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(169, 18)
        Me.Label10.TabIndex = 55
        Me.Label10.Text = "SEMICOLON:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'A48
        '
        Me.A48.AutoSize = True
        Me.A48.Location = New System.Drawing.Point(80, 354)
        Me.A48.Name = "A48"
        Me.A48.Size = New System.Drawing.Size(250, 17)
        Me.A48.TabIndex = 53
        Me.A48.Text = "Use Sheet Component/Operations Descriptions"
        Me.A48.UseVisualStyleBackColor = True
        '
        'A47
        '
        Me.A47.Location = New System.Drawing.Point(163, 173)
        Me.A47.Name = "A47"
        Me.A47.Size = New System.Drawing.Size(172, 20)
        Me.A47.TabIndex = 51
        '
        'Label44
        '
        Me.Label44.Location = New System.Drawing.Point(16, 175)
        Me.Label44.Name = "Label44"
        Me.Label44.Size = New System.Drawing.Size(149, 18)
        Me.Label44.TabIndex = 52
        Me.Label44.Text = "[:"
        Me.Label44.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label43
        '
        Me.Label43.Location = New System.Drawing.Point(6, 95)
        Me.Label43.Name = "Label43"
        Me.Label43.Size = New System.Drawing.Size(378, 23)
        Me.Label43.TabIndex = 50
        Me.Label43.Text = "When searching for a code, prefix with, default type:"
        Me.Label43.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'A44
        '
        Me.A44.AutoSize = True
        Me.A44.Location = New System.Drawing.Point(80, 331)
        Me.A44.Name = "A44"
        Me.A44.Size = New System.Drawing.Size(236, 17)
        Me.A44.TabIndex = 45
        Me.A44.Text = "Update Comp/Op details on change of code"
        Me.A44.UseVisualStyleBackColor = True
        '
        'A45
        '
        Me.A45.Location = New System.Drawing.Point(163, 147)
        Me.A45.Name = "A45"
        Me.A45.Size = New System.Drawing.Size(172, 20)
        Me.A45.TabIndex = 48
        '
        'Label32
        '
        Me.Label32.Location = New System.Drawing.Point(28, 52)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(378, 23)
        Me.Label32.TabIndex = 26
        Me.Label32.Text = "This is the default BOM component type when entering a new line     "
        Me.Label32.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label39
        '
        Me.Label39.Location = New System.Drawing.Point(0, 149)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(165, 18)
        Me.Label39.TabIndex = 49
        Me.Label39.Text = "FULL STOP:"
        Me.Label39.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'A43
        '
        Me.A43.Location = New System.Drawing.Point(163, 29)
        Me.A43.Name = "A43"
        Me.A43.Size = New System.Drawing.Size(172, 20)
        Me.A43.TabIndex = 19
        '
        'Label34
        '
        Me.Label34.Location = New System.Drawing.Point(16, 31)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(149, 18)
        Me.Label34.TabIndex = 20
        Me.Label34.Text = "Default Component Type:"
        Me.Label34.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'A46
        '
        Me.A46.Location = New System.Drawing.Point(163, 121)
        Me.A46.Name = "A46"
        Me.A46.Size = New System.Drawing.Size(172, 20)
        Me.A46.TabIndex = 46
        '
        'Label38
        '
        Me.Label38.Location = New System.Drawing.Point(16, 123)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(149, 18)
        Me.Label38.TabIndex = 47
        Me.Label38.Text = "COMMA:"
        Me.Label38.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TabStaticSwitches
        '
        Me.TabStaticSwitches.Controls.Add(Me.GroupBox25)
        Me.TabStaticSwitches.Location = New System.Drawing.Point(4, 22)
        Me.TabStaticSwitches.Name = "TabStaticSwitches"
        Me.TabStaticSwitches.Size = New System.Drawing.Size(435, 451)
        Me.TabStaticSwitches.TabIndex = 18
        Me.TabStaticSwitches.Text = "Switches"
        Me.TabStaticSwitches.UseVisualStyleBackColor = True
        '
        'GroupBox25
        '
        Me.GroupBox25.Controls.Add(Me.CheckedListStaticOptions)
        Me.GroupBox25.Location = New System.Drawing.Point(14, 12)
        Me.GroupBox25.Name = "GroupBox25"
        Me.GroupBox25.Size = New System.Drawing.Size(405, 170)
        Me.GroupBox25.TabIndex = 12
        Me.GroupBox25.TabStop = False
        Me.GroupBox25.Text = "Options"
        '
        'CheckedListStaticOptions
        '
        Me.CheckedListStaticOptions.CheckOnClick = True
        Me.CheckedListStaticOptions.FormattingEnabled = True
        Me.CheckedListStaticOptions.Items.AddRange(New Object() {"Description : Read Stock description from spreadsheet", "Qty : Ignore 0 qty/hours Transactions and Zero value on NOMs", "Qty : Do NOT allow negative stock", "Allow zero sales price", "   with warning", "Allow zero cost price", "   with warning", "Discount as %", "Job Costing : Don't enforce Job codes in Job Code Cells"})
        Me.CheckedListStaticOptions.Location = New System.Drawing.Point(50, 20)
        Me.CheckedListStaticOptions.Name = "CheckedListStaticOptions"
        Me.CheckedListStaticOptions.Size = New System.Drawing.Size(312, 139)
        Me.CheckedListStaticOptions.TabIndex = 0
        '
        'TabOrder
        '
        Me.TabOrder.Controls.Add(Me.GroupBox20)
        Me.TabOrder.Controls.Add(Me.GroupBox19)
        Me.TabOrder.Location = New System.Drawing.Point(4, 22)
        Me.TabOrder.Name = "TabOrder"
        Me.TabOrder.Size = New System.Drawing.Size(435, 451)
        Me.TabOrder.TabIndex = 10
        Me.TabOrder.Text = "Cursor Path"
        Me.TabOrder.UseVisualStyleBackColor = True
        '
        'GroupBox20
        '
        Me.GroupBox20.Controls.Add(Me.Button62)
        Me.GroupBox20.Controls.Add(Me.Label55)
        Me.GroupBox20.Controls.Add(Me.Label57)
        Me.GroupBox20.Controls.Add(Me.txtA67)
        Me.GroupBox20.Location = New System.Drawing.Point(13, 186)
        Me.GroupBox20.Name = "GroupBox20"
        Me.GroupBox20.Size = New System.Drawing.Size(408, 202)
        Me.GroupBox20.TabIndex = 4
        Me.GroupBox20.TabStop = False
        Me.GroupBox20.Text = "Line Tab Order"
        '
        'Button62
        '
        Me.Button62.Location = New System.Drawing.Point(346, 75)
        Me.Button62.Name = "Button62"
        Me.Button62.Size = New System.Drawing.Size(56, 21)
        Me.Button62.TabIndex = 24
        Me.Button62.Text = "Record"
        Me.Button62.UseVisualStyleBackColor = True
        '
        'Label55
        '
        Me.Label55.Location = New System.Drawing.Point(6, 16)
        Me.Label55.Name = "Label55"
        Me.Label55.Size = New System.Drawing.Size(397, 50)
        Me.Label55.TabIndex = 23
        Me.Label55.Text = resources.GetString("Label55.Text")
        Me.Label55.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label57
        '
        Me.Label57.Location = New System.Drawing.Point(-4, 78)
        Me.Label57.Name = "Label57"
        Me.Label57.Size = New System.Drawing.Size(71, 18)
        Me.Label57.TabIndex = 11
        Me.Label57.Text = "Columns:"
        Me.Label57.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA67
        '
        Me.txtA67.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtA67.Location = New System.Drawing.Point(73, 75)
        Me.txtA67.Name = "txtA67"
        Me.txtA67.Size = New System.Drawing.Size(267, 20)
        Me.txtA67.TabIndex = 10
        '
        'GroupBox19
        '
        Me.GroupBox19.Controls.Add(Me.Button83)
        Me.GroupBox19.Controls.Add(Me.Label56)
        Me.GroupBox19.Controls.Add(Me.Button39)
        Me.GroupBox19.Controls.Add(Me.Label61)
        Me.GroupBox19.Controls.Add(Me.txtA66)
        Me.GroupBox19.Location = New System.Drawing.Point(13, 15)
        Me.GroupBox19.Name = "GroupBox19"
        Me.GroupBox19.Size = New System.Drawing.Size(408, 155)
        Me.GroupBox19.TabIndex = 3
        Me.GroupBox19.TabStop = False
        Me.GroupBox19.Text = "Header Tab Order"
        '
        'Button83
        '
        Me.Button83.Image = CType(resources.GetObject("Button83.Image"), System.Drawing.Image)
        Me.Button83.Location = New System.Drawing.Point(382, 0)
        Me.Button83.Name = "Button83"
        Me.Button83.Size = New System.Drawing.Size(26, 26)
        Me.Button83.TabIndex = 32
        Me.Button83.Text = "..."
        Me.Button83.UseVisualStyleBackColor = True
        '
        'Label56
        '
        Me.Label56.Location = New System.Drawing.Point(5, 16)
        Me.Label56.Name = "Label56"
        Me.Label56.Size = New System.Drawing.Size(371, 29)
        Me.Label56.TabIndex = 23
        Me.Label56.Text = "This is a list of cells refs, comma delimited, which the cursor will follow in the" &
    " header of the transaction.  Press [Record] and move cursor to set."
        Me.Label56.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button39
        '
        Me.Button39.Location = New System.Drawing.Point(346, 49)
        Me.Button39.Name = "Button39"
        Me.Button39.Size = New System.Drawing.Size(56, 21)
        Me.Button39.TabIndex = 22
        Me.Button39.Text = "Record"
        Me.Button39.UseVisualStyleBackColor = True
        '
        'Label61
        '
        Me.Label61.Location = New System.Drawing.Point(6, 52)
        Me.Label61.Name = "Label61"
        Me.Label61.Size = New System.Drawing.Size(61, 18)
        Me.Label61.TabIndex = 11
        Me.Label61.Text = "Cells:"
        Me.Label61.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA66
        '
        Me.txtA66.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtA66.Location = New System.Drawing.Point(73, 49)
        Me.txtA66.Name = "txtA66"
        Me.txtA66.Size = New System.Drawing.Size(267, 20)
        Me.txtA66.TabIndex = 10
        '
        'TabLookup
        '
        Me.TabLookup.Controls.Add(Me.TabControl2)
        Me.TabLookup.Location = New System.Drawing.Point(4, 22)
        Me.TabLookup.Name = "TabLookup"
        Me.TabLookup.Size = New System.Drawing.Size(435, 451)
        Me.TabLookup.TabIndex = 5
        Me.TabLookup.Text = "In Cell Searching"
        Me.TabLookup.UseVisualStyleBackColor = True
        '
        'TabControl2
        '
        Me.TabControl2.Controls.Add(Me.TabLSwitches)
        Me.TabControl2.Controls.Add(Me.TabLAccount)
        Me.TabControl2.Controls.Add(Me.TabLStock)
        Me.TabControl2.Controls.Add(Me.TabLAddressLookup)
        Me.TabControl2.Location = New System.Drawing.Point(3, 3)
        Me.TabControl2.Name = "TabControl2"
        Me.TabControl2.SelectedIndex = 0
        Me.TabControl2.Size = New System.Drawing.Size(429, 422)
        Me.TabControl2.TabIndex = 13
        '
        'TabLSwitches
        '
        Me.TabLSwitches.Controls.Add(Me.GroupBox22)
        Me.TabLSwitches.Controls.Add(Me.GroupBox21)
        Me.TabLSwitches.Location = New System.Drawing.Point(4, 22)
        Me.TabLSwitches.Name = "TabLSwitches"
        Me.TabLSwitches.Size = New System.Drawing.Size(421, 396)
        Me.TabLSwitches.TabIndex = 3
        Me.TabLSwitches.Text = "Switches"
        Me.TabLSwitches.UseVisualStyleBackColor = True
        '
        'GroupBox22
        '
        Me.GroupBox22.Controls.Add(Me.CheckedListBoxStockLookup)
        Me.GroupBox22.Location = New System.Drawing.Point(3, 159)
        Me.GroupBox22.Name = "GroupBox22"
        Me.GroupBox22.Size = New System.Drawing.Size(405, 211)
        Me.GroupBox22.TabIndex = 15
        Me.GroupBox22.TabStop = False
        Me.GroupBox22.Text = "After Selecting an Stock"
        '
        'CheckedListBoxStockLookup
        '
        Me.CheckedListBoxStockLookup.CheckOnClick = True
        Me.CheckedListBoxStockLookup.FormattingEnabled = True
        Me.CheckedListBoxStockLookup.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.CheckedListBoxStockLookup.Location = New System.Drawing.Point(50, 21)
        Me.CheckedListBoxStockLookup.Name = "CheckedListBoxStockLookup"
        Me.CheckedListBoxStockLookup.ScrollAlwaysVisible = True
        Me.CheckedListBoxStockLookup.Size = New System.Drawing.Size(312, 184)
        Me.CheckedListBoxStockLookup.TabIndex = 0
        '
        'GroupBox21
        '
        Me.GroupBox21.Controls.Add(Me.Button84)
        Me.GroupBox21.Controls.Add(Me.CheckedListBoxAccountLookup)
        Me.GroupBox21.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox21.Name = "GroupBox21"
        Me.GroupBox21.Size = New System.Drawing.Size(405, 150)
        Me.GroupBox21.TabIndex = 14
        Me.GroupBox21.TabStop = False
        Me.GroupBox21.Text = "After Selecting an Account"
        '
        'Button84
        '
        Me.Button84.Image = CType(resources.GetObject("Button84.Image"), System.Drawing.Image)
        Me.Button84.Location = New System.Drawing.Point(379, 0)
        Me.Button84.Name = "Button84"
        Me.Button84.Size = New System.Drawing.Size(26, 26)
        Me.Button84.TabIndex = 33
        Me.Button84.Text = "..."
        Me.Button84.UseVisualStyleBackColor = True
        '
        'CheckedListBoxAccountLookup
        '
        Me.CheckedListBoxAccountLookup.CheckOnClick = True
        Me.CheckedListBoxAccountLookup.FormattingEnabled = True
        Me.CheckedListBoxAccountLookup.Items.AddRange(New Object() {"Apply Credit Check", "Do NOT allow negative stock"})
        Me.CheckedListBoxAccountLookup.Location = New System.Drawing.Point(50, 21)
        Me.CheckedListBoxAccountLookup.Name = "CheckedListBoxAccountLookup"
        Me.CheckedListBoxAccountLookup.ScrollAlwaysVisible = True
        Me.CheckedListBoxAccountLookup.Size = New System.Drawing.Size(312, 124)
        Me.CheckedListBoxAccountLookup.TabIndex = 0
        '
        'TabLAccount
        '
        Me.TabLAccount.Controls.Add(Me.Label2)
        Me.TabLAccount.Controls.Add(Me.Label1)
        Me.TabLAccount.Controls.Add(Me.txtA16)
        Me.TabLAccount.Controls.Add(Me.Label115)
        Me.TabLAccount.Controls.Add(Me.Button86)
        Me.TabLAccount.Location = New System.Drawing.Point(4, 22)
        Me.TabLAccount.Name = "TabLAccount"
        Me.TabLAccount.Padding = New System.Windows.Forms.Padding(3)
        Me.TabLAccount.Size = New System.Drawing.Size(421, 396)
        Me.TabLAccount.TabIndex = 1
        Me.TabLAccount.Text = "Account Lookup"
        Me.TabLAccount.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(237, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 18)
        Me.Label2.TabIndex = 39
        Me.Label2.Text = "days"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(48, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(132, 18)
        Me.Label1.TabIndex = 38
        Me.Label1.Text = "Tag CuOutOvrXDays:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtA16
        '
        Me.txtA16.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtA16.Location = New System.Drawing.Point(186, 49)
        Me.txtA16.Name = "txtA16"
        Me.txtA16.Size = New System.Drawing.Size(45, 20)
        Me.txtA16.TabIndex = 37
        '
        'Label115
        '
        Me.Label115.Location = New System.Drawing.Point(11, 364)
        Me.Label115.Name = "Label115"
        Me.Label115.Size = New System.Drawing.Size(397, 30)
        Me.Label115.TabIndex = 36
        Me.Label115.Text = "These are cells are filled in with account information when the users selects an " &
    "account in the header of the transaction."
        Me.Label115.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button86
        '
        Me.Button86.Image = CType(resources.GetObject("Button86.Image"), System.Drawing.Image)
        Me.Button86.Location = New System.Drawing.Point(389, 6)
        Me.Button86.Name = "Button86"
        Me.Button86.Size = New System.Drawing.Size(26, 26)
        Me.Button86.TabIndex = 33
        Me.Button86.Text = "..."
        Me.Button86.UseVisualStyleBackColor = True
        '
        'TabLStock
        '
        Me.TabLStock.Controls.Add(Me.Button87)
        Me.TabLStock.Controls.Add(Me.Label74)
        Me.TabLStock.Location = New System.Drawing.Point(4, 22)
        Me.TabLStock.Name = "TabLStock"
        Me.TabLStock.Size = New System.Drawing.Size(421, 396)
        Me.TabLStock.TabIndex = 2
        Me.TabLStock.Text = "Stock Lookup"
        Me.TabLStock.UseVisualStyleBackColor = True
        '
        'Button87
        '
        Me.Button87.Image = CType(resources.GetObject("Button87.Image"), System.Drawing.Image)
        Me.Button87.Location = New System.Drawing.Point(382, 12)
        Me.Button87.Name = "Button87"
        Me.Button87.Size = New System.Drawing.Size(26, 26)
        Me.Button87.TabIndex = 34
        Me.Button87.Text = "..."
        Me.Button87.UseVisualStyleBackColor = True
        '
        'Label74
        '
        Me.Label74.Location = New System.Drawing.Point(7, 365)
        Me.Label74.Name = "Label74"
        Me.Label74.Size = New System.Drawing.Size(397, 30)
        Me.Label74.TabIndex = 9
        Me.Label74.Text = "These are COLUMN letters.  When a stock item is selected on a line, the adjacent " &
    "cells will be be updated with stock information."
        Me.Label74.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'TabLAddressLookup
        '
        Me.TabLAddressLookup.Controls.Add(Me.GroupBox26)
        Me.TabLAddressLookup.Location = New System.Drawing.Point(4, 22)
        Me.TabLAddressLookup.Name = "TabLAddressLookup"
        Me.TabLAddressLookup.Size = New System.Drawing.Size(421, 396)
        Me.TabLAddressLookup.TabIndex = 4
        Me.TabLAddressLookup.Text = "Address Lookup"
        Me.TabLAddressLookup.UseVisualStyleBackColor = True
        '
        'GroupBox26
        '
        Me.GroupBox26.Controls.Add(Me.Label19)
        Me.GroupBox26.Controls.Add(Me.Button16)
        Me.GroupBox26.Controls.Add(Me.CheckedPostcodeOptions)
        Me.GroupBox26.Controls.Add(Me.Button88)
        Me.GroupBox26.Controls.Add(Me.Label75)
        Me.GroupBox26.Controls.Add(Me.Button63)
        Me.GroupBox26.Controls.Add(Me.Label76)
        Me.GroupBox26.Controls.Add(Me.txtA11)
        Me.GroupBox26.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox26.Name = "GroupBox26"
        Me.GroupBox26.Size = New System.Drawing.Size(408, 353)
        Me.GroupBox26.TabIndex = 4
        Me.GroupBox26.TabStop = False
        Me.GroupBox26.Text = "Postcode Address Searching"
        '
        'txtA11
        '
        Me.txtA11.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtA11.Location = New System.Drawing.Point(73, 69)
        Me.txtA11.Name = "txtA11"
        Me.txtA11.Size = New System.Drawing.Size(231, 20)
        Me.txtA11.TabIndex = 10
        '
        'TabPrinting
        '
        Me.TabPrinting.Controls.Add(Me.TabControl3)
        Me.TabPrinting.Location = New System.Drawing.Point(4, 22)
        Me.TabPrinting.Name = "TabPrinting"
        Me.TabPrinting.Size = New System.Drawing.Size(435, 451)
        Me.TabPrinting.TabIndex = 6
        Me.TabPrinting.Text = "Printing"
        Me.TabPrinting.UseVisualStyleBackColor = True
        '
        'TabControl3
        '
        Me.TabControl3.Controls.Add(Me.TabPage1)
        Me.TabControl3.Controls.Add(Me.TabPage2)
        Me.TabControl3.Location = New System.Drawing.Point(8, 5)
        Me.TabControl3.Name = "TabControl3"
        Me.TabControl3.SelectedIndex = 0
        Me.TabControl3.Size = New System.Drawing.Size(415, 413)
        Me.TabControl3.TabIndex = 11
        '
        'TabRegister
        '
        Me.TabRegister.Controls.Add(Me.GroupBox17)
        Me.TabRegister.Location = New System.Drawing.Point(4, 22)
        Me.TabRegister.Name = "TabRegister"
        Me.TabRegister.Size = New System.Drawing.Size(435, 451)
        Me.TabRegister.TabIndex = 13
        Me.TabRegister.Text = "Register"
        Me.TabRegister.UseVisualStyleBackColor = True
        '
        'GroupBox17
        '
        Me.GroupBox17.Controls.Add(Me.Label27)
        Me.GroupBox17.Controls.Add(Me.Button19)
        Me.GroupBox17.Controls.Add(Me.InpRegisterPath)
        Me.GroupBox17.Controls.Add(Me.Label28)
        Me.GroupBox17.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox17.Name = "GroupBox17"
        Me.GroupBox17.Size = New System.Drawing.Size(421, 134)
        Me.GroupBox17.TabIndex = 2
        Me.GroupBox17.TabStop = False
        Me.GroupBox17.Text = "Location"
        '
        'Label27
        '
        Me.Label27.Location = New System.Drawing.Point(24, 69)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(378, 35)
        Me.Label27.TabIndex = 26
        Me.Label27.Text = "Setting the PATH will store PostTrans Templates where THRegStore=YES, and enable " &
    "the [Find] button"
        Me.Label27.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button19
        '
        Me.Button19.Location = New System.Drawing.Point(366, 19)
        Me.Button19.Name = "Button19"
        Me.Button19.Size = New System.Drawing.Size(46, 22)
        Me.Button19.TabIndex = 25
        Me.Button19.Text = "Set"
        Me.Button19.UseVisualStyleBackColor = True
        '
        'InpRegisterPath
        '
        Me.InpRegisterPath.Location = New System.Drawing.Point(103, 20)
        Me.InpRegisterPath.Name = "InpRegisterPath"
        Me.InpRegisterPath.Size = New System.Drawing.Size(263, 20)
        Me.InpRegisterPath.TabIndex = 19
        '
        'Label28
        '
        Me.Label28.Location = New System.Drawing.Point(4, 23)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(101, 18)
        Me.Label28.TabIndex = 20
        Me.Label28.Text = "Directory:"
        Me.Label28.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(230, 509)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(118, 26)
        Me.Button1.TabIndex = 10
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ViewToolStripMenuItem, Me.OptionsToolStripMenuItem, Me.TagsToolStripMenuItem, Me.PushUpgradeToOtherUsersToolStripMenuItem, Me.CheckForUpdatesToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(454, 24)
        Me.MenuStrip1.TabIndex = 15
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExceptionsToolStripMenuItem, Me.ServerSettingsLogToolStripMenuItem, Me.AnalysisCodesToolStripMenuItem})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.ViewToolStripMenuItem.Text = "&View"
        '
        'ExceptionsToolStripMenuItem
        '
        Me.ExceptionsToolStripMenuItem.Name = "ExceptionsToolStripMenuItem"
        Me.ExceptionsToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.ExceptionsToolStripMenuItem.Text = "&Exceptions"
        '
        'ServerSettingsLogToolStripMenuItem
        '
        Me.ServerSettingsLogToolStripMenuItem.Name = "ServerSettingsLogToolStripMenuItem"
        Me.ServerSettingsLogToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.ServerSettingsLogToolStripMenuItem.Text = "serverSettings Log"
        '
        'AnalysisCodesToolStripMenuItem
        '
        Me.AnalysisCodesToolStripMenuItem.Name = "AnalysisCodesToolStripMenuItem"
        Me.AnalysisCodesToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.AnalysisCodesToolStripMenuItem.Text = "Analysis Codes"
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LockDesignToolStripMenuItem, Me.ToolStripSeparator1, Me.ResetTipsToolStripMenuItem, Me.SuppressTipsToolStripMenuItem, Me.ClearCachedDataToolStripMenuItem, Me.ToolStripSeparator2, Me.ResetLicenseToolStripMenuItem})
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.OptionsToolStripMenuItem.Text = "&Options"
        '
        'LockDesignToolStripMenuItem
        '
        Me.LockDesignToolStripMenuItem.Name = "LockDesignToolStripMenuItem"
        Me.LockDesignToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.LockDesignToolStripMenuItem.Text = "&Lock Design"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(168, 6)
        '
        'ResetTipsToolStripMenuItem
        '
        Me.ResetTipsToolStripMenuItem.Name = "ResetTipsToolStripMenuItem"
        Me.ResetTipsToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.ResetTipsToolStripMenuItem.Text = "Tips - Show All"
        '
        'SuppressTipsToolStripMenuItem
        '
        Me.SuppressTipsToolStripMenuItem.Name = "SuppressTipsToolStripMenuItem"
        Me.SuppressTipsToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.SuppressTipsToolStripMenuItem.Text = "Tips - Hide All"
        '
        'ClearCachedDataToolStripMenuItem
        '
        Me.ClearCachedDataToolStripMenuItem.Name = "ClearCachedDataToolStripMenuItem"
        Me.ClearCachedDataToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.ClearCachedDataToolStripMenuItem.Text = "Clear Cached Data"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(168, 6)
        '
        'ResetLicenseToolStripMenuItem
        '
        Me.ResetLicenseToolStripMenuItem.Name = "ResetLicenseToolStripMenuItem"
        Me.ResetLicenseToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.ResetLicenseToolStripMenuItem.Text = "Reset License"
        '
        'TagsToolStripMenuItem
        '
        Me.TagsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ListTagsUsedToolStripMenuItem, Me.UpdateAllTagCommentsToolStripMenuItem, Me.UpdateAllTagCommentsInWorkbookToolStripMenuItem, Me.UpdateAllTagsInExamplesToolStripMenuItem})
        Me.TagsToolStripMenuItem.Name = "TagsToolStripMenuItem"
        Me.TagsToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.TagsToolStripMenuItem.Text = "Tags"
        '
        'ListTagsUsedToolStripMenuItem
        '
        Me.ListTagsUsedToolStripMenuItem.Name = "ListTagsUsedToolStripMenuItem"
        Me.ListTagsUsedToolStripMenuItem.Size = New System.Drawing.Size(283, 22)
        Me.ListTagsUsedToolStripMenuItem.Text = "List Tags Used"
        '
        'UpdateAllTagCommentsToolStripMenuItem
        '
        Me.UpdateAllTagCommentsToolStripMenuItem.Name = "UpdateAllTagCommentsToolStripMenuItem"
        Me.UpdateAllTagCommentsToolStripMenuItem.Size = New System.Drawing.Size(283, 22)
        Me.UpdateAllTagCommentsToolStripMenuItem.Text = "Update All Tag Comments in sheet"
        '
        'UpdateAllTagCommentsInWorkbookToolStripMenuItem
        '
        Me.UpdateAllTagCommentsInWorkbookToolStripMenuItem.Name = "UpdateAllTagCommentsInWorkbookToolStripMenuItem"
        Me.UpdateAllTagCommentsInWorkbookToolStripMenuItem.Size = New System.Drawing.Size(283, 22)
        Me.UpdateAllTagCommentsInWorkbookToolStripMenuItem.Text = "Update All Tag Comments in workbook"
        '
        'UpdateAllTagsInExamplesToolStripMenuItem
        '
        Me.UpdateAllTagsInExamplesToolStripMenuItem.Name = "UpdateAllTagsInExamplesToolStripMenuItem"
        Me.UpdateAllTagsInExamplesToolStripMenuItem.Size = New System.Drawing.Size(283, 22)
        Me.UpdateAllTagsInExamplesToolStripMenuItem.Text = "Update All Tags In Examples"
        '
        'PushUpgradeToOtherUsersToolStripMenuItem
        '
        Me.PushUpgradeToOtherUsersToolStripMenuItem.Name = "PushUpgradeToOtherUsersToolStripMenuItem"
        Me.PushUpgradeToOtherUsersToolStripMenuItem.Size = New System.Drawing.Size(170, 20)
        Me.PushUpgradeToOtherUsersToolStripMenuItem.Text = "Push upgrade to Other Users"
        '
        'CheckForUpdatesToolStripMenuItem
        '
        Me.CheckForUpdatesToolStripMenuItem.Name = "CheckForUpdatesToolStripMenuItem"
        Me.CheckForUpdatesToolStripMenuItem.Size = New System.Drawing.Size(116, 20)
        Me.CheckForUpdatesToolStripMenuItem.Text = "Check for Updates"
        '
        'frmSageSetupWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button2
        Me.ClientSize = New System.Drawing.Size(454, 605)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtSmallHelp2)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.txtSmallHelp)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmSageSetupWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "System Setup"
        Me.TopMost = True
        Me.GroupBox9.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox10.PerformLayout()
        Me.TabImport.ResumeLayout(False)
        Me.GroupBox13.ResumeLayout(False)
        Me.GroupBox13.PerformLayout()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.GroupBox12.ResumeLayout(False)
        Me.GroupBox12.PerformLayout()
        Me.GroupBox11.ResumeLayout(False)
        Me.GroupBox11.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.TabMisc.ResumeLayout(False)
        Me.GroupBox27.ResumeLayout(False)
        Me.GroupBox27.PerformLayout()
        Me.GroupBox14.ResumeLayout(False)
        Me.GroupBox14.PerformLayout()
        Me.TabJournal.ResumeLayout(False)
        Me.GroupBox31.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox6.ResumeLayout(False)
        Me.TabAdj.ResumeLayout(False)
        Me.GroupBox33.ResumeLayout(False)
        Me.TabSwitches.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox29.ResumeLayout(False)
        Me.TabGeneral.ResumeLayout(False)
        Me.GroupBox34.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPro.ResumeLayout(False)
        Me.GroupBox23.ResumeLayout(False)
        Me.GroupBox23.PerformLayout()
        Me.TabProject.ResumeLayout(False)
        Me.GroupBox28.ResumeLayout(False)
        Me.TabDisc.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox15.ResumeLayout(False)
        Me.GroupBox15.PerformLayout()
        Me.GroupBox16.ResumeLayout(False)
        Me.GroupBox16.PerformLayout()
        Me.TabStock.ResumeLayout(False)
        Me.GroupBox18.ResumeLayout(False)
        Me.GroupBox18.PerformLayout()
        Me.TabBins.ResumeLayout(False)
        Me.GroupBox32.ResumeLayout(False)
        Me.GroupBox30.ResumeLayout(False)
        Me.GroupBox30.PerformLayout()
        Me.TabBOM.ResumeLayout(False)
        Me.GroupBox24.ResumeLayout(False)
        Me.GroupBox24.PerformLayout()
        Me.TabStaticSwitches.ResumeLayout(False)
        Me.GroupBox25.ResumeLayout(False)
        Me.TabOrder.ResumeLayout(False)
        Me.GroupBox20.ResumeLayout(False)
        Me.GroupBox20.PerformLayout()
        Me.GroupBox19.ResumeLayout(False)
        Me.GroupBox19.PerformLayout()
        Me.TabLookup.ResumeLayout(False)
        Me.TabControl2.ResumeLayout(False)
        Me.TabLSwitches.ResumeLayout(False)
        Me.GroupBox22.ResumeLayout(False)
        Me.GroupBox21.ResumeLayout(False)
        Me.TabLAccount.ResumeLayout(False)
        Me.TabLAccount.PerformLayout()
        Me.TabLStock.ResumeLayout(False)
        Me.TabLAddressLookup.ResumeLayout(False)
        Me.GroupBox26.ResumeLayout(False)
        Me.GroupBox26.PerformLayout()
        Me.TabPrinting.ResumeLayout(False)
        Me.TabControl3.ResumeLayout(False)
        Me.TabRegister.ResumeLayout(False)
        Me.GroupBox17.ResumeLayout(False)
        Me.GroupBox17.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
