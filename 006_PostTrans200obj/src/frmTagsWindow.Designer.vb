<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTagsWindow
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTagsWindow))
        Me.ListBox3 = New System.Windows.Forms.ListBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button86 = New System.Windows.Forms.Button()
        Me.ListBox2 = New System.Windows.Forms.ListBox()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.txtLine1 = New System.Windows.Forms.Label()
        Me.txtExtraInfo = New System.Windows.Forms.Label()
        Me.txtLine2e = New System.Windows.Forms.Label()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.inpSearch = New System.Windows.Forms.TextBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer4 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer5 = New System.Windows.Forms.Timer(Me.components)
        Me.TabControl2 = New System.Windows.Forms.TabControl()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.ButtonSetValue = New System.Windows.Forms.Button()
        Me.TextBoxSetValue = New System.Windows.Forms.TextBox()
        Me.ButtonDeleteTag = New System.Windows.Forms.Button()
        Me.ButtonCopyFormula = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.CheckSetFormula = New System.Windows.Forms.CheckBox()
        Me.CheckSetValue = New System.Windows.Forms.CheckBox()
        Me.CheckBlank = New System.Windows.Forms.CheckBox()
        Me.CheckBoxInCell = New System.Windows.Forms.CheckBox()
        Me.CheckBoxDontTrim = New System.Windows.Forms.CheckBox()
        Me.LabelOnClearTitle = New System.Windows.Forms.Label()
        Me.LabelSearchTitle = New System.Windows.Forms.Label()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.CheckNoExtract = New System.Windows.Forms.CheckBox()
        Me.Panel2.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabControl2.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListBox3
        '
        Me.ListBox3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ListBox3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ListBox3.FormattingEnabled = True
        Me.ListBox3.ItemHeight = 15
        Me.ListBox3.Location = New System.Drawing.Point(0, 0)
        Me.ListBox3.Name = "ListBox3"
        Me.ListBox3.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBox3.Size = New System.Drawing.Size(164, 364)
        Me.ListBox3.TabIndex = 2
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Location = New System.Drawing.Point(17, 120)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(70, 25)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Hide"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button86
        '
        Me.Button86.Image = CType(resources.GetObject("Button86.Image"), System.Drawing.Image)
        Me.Button86.Location = New System.Drawing.Point(147, 0)
        Me.Button86.Name = "Button86"
        Me.Button86.Size = New System.Drawing.Size(26, 26)
        Me.Button86.TabIndex = 34
        Me.Button86.Text = "..."
        Me.Button86.UseVisualStyleBackColor = True
        '
        'ListBox2
        '
        Me.ListBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ListBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ListBox2.FormattingEnabled = True
        Me.ListBox2.ItemHeight = 15
        Me.ListBox2.Location = New System.Drawing.Point(0, 0)
        Me.ListBox2.Name = "ListBox2"
        Me.ListBox2.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBox2.Size = New System.Drawing.Size(164, 364)
        Me.ListBox2.TabIndex = 2
        '
        'Timer2
        '
        Me.Timer2.Enabled = True
        Me.Timer2.Interval = 60000
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Panel2.Controls.Add(Me.Button3)
        Me.Panel2.Controls.Add(Me.Button1)
        Me.Panel2.Controls.Add(Me.txtLine1)
        Me.Panel2.Controls.Add(Me.txtExtraInfo)
        Me.Panel2.Controls.Add(Me.txtLine2e)
        Me.Panel2.Location = New System.Drawing.Point(3, 415)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(179, 173)
        Me.Panel2.TabIndex = 42
        '
        'Button3
        '
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.Location = New System.Drawing.Point(91, 120)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(70, 25)
        Me.Button3.TabIndex = 9
        Me.Button3.Text = "Insert Tags"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'txtLine1
        '
        Me.txtLine1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLine1.Location = New System.Drawing.Point(0, 9)
        Me.txtLine1.Name = "txtLine1"
        Me.txtLine1.Size = New System.Drawing.Size(171, 14)
        Me.txtLine1.TabIndex = 7
        Me.txtLine1.Text = "txtLine1"
        '
        'txtExtraInfo
        '
        Me.txtExtraInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtExtraInfo.ForeColor = System.Drawing.Color.Blue
        Me.txtExtraInfo.Location = New System.Drawing.Point(4, 148)
        Me.txtExtraInfo.Name = "txtExtraInfo"
        Me.txtExtraInfo.Size = New System.Drawing.Size(171, 24)
        Me.txtExtraInfo.TabIndex = 36
        Me.txtExtraInfo.Text = "more info"
        Me.txtExtraInfo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.txtExtraInfo.Visible = False
        '
        'txtLine2e
        '
        Me.txtLine2e.Location = New System.Drawing.Point(3, 23)
        Me.txtLine2e.Name = "txtLine2e"
        Me.txtLine2e.Size = New System.Drawing.Size(173, 103)
        Me.txtLine2e.TabIndex = 8
        Me.txtLine2e.Text = "txtLine1"
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.ListBox1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(168, 364)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Main"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'ListBox1
        '
        Me.ListBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ListBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.ItemHeight = 15
        Me.ListBox1.Location = New System.Drawing.Point(3, 0)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBox1.Size = New System.Drawing.Size(163, 364)
        Me.ListBox1.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.inpSearch)
        Me.Panel1.Controls.Add(Me.Button86)
        Me.Panel1.Controls.Add(Me.TabControl1)
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(179, 418)
        Me.Panel1.TabIndex = 41
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(118, 6)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(14, 14)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 46
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(29, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 13)
        Me.Label1.TabIndex = 35
        Me.Label1.Text = "Search:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'inpSearch
        '
        Me.inpSearch.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.inpSearch.Location = New System.Drawing.Point(76, 3)
        Me.inpSearch.Name = "inpSearch"
        Me.inpSearch.Size = New System.Drawing.Size(58, 20)
        Me.inpSearch.TabIndex = 0
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Location = New System.Drawing.Point(3, 25)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(176, 390)
        Me.TabControl1.TabIndex = 12
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.ListBox2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(168, 364)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Header"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.ListBox3)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(168, 364)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Budget"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        '
        'Timer3
        '
        '
        'Timer4
        '
        '
        'Timer5
        '
        '
        'TabControl2
        '
        Me.TabControl2.Controls.Add(Me.TabPage4)
        Me.TabControl2.Controls.Add(Me.TabPage5)
        Me.TabControl2.Location = New System.Drawing.Point(1, 4)
        Me.TabControl2.Name = "TabControl2"
        Me.TabControl2.SelectedIndex = 0
        Me.TabControl2.Size = New System.Drawing.Size(190, 617)
        Me.TabControl2.TabIndex = 43
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.Panel1)
        Me.TabPage4.Controls.Add(Me.Panel2)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(182, 591)
        Me.TabPage4.TabIndex = 0
        Me.TabPage4.Text = "Insert Tags"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.CheckNoExtract)
        Me.TabPage5.Controls.Add(Me.ButtonSetValue)
        Me.TabPage5.Controls.Add(Me.TextBoxSetValue)
        Me.TabPage5.Controls.Add(Me.ButtonDeleteTag)
        Me.TabPage5.Controls.Add(Me.ButtonCopyFormula)
        Me.TabPage5.Controls.Add(Me.Button2)
        Me.TabPage5.Controls.Add(Me.CheckSetFormula)
        Me.TabPage5.Controls.Add(Me.CheckSetValue)
        Me.TabPage5.Controls.Add(Me.CheckBlank)
        Me.TabPage5.Controls.Add(Me.CheckBoxInCell)
        Me.TabPage5.Controls.Add(Me.CheckBoxDontTrim)
        Me.TabPage5.Controls.Add(Me.LabelOnClearTitle)
        Me.TabPage5.Controls.Add(Me.LabelSearchTitle)
        Me.TabPage5.Controls.Add(Me.WebBrowser1)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(182, 591)
        Me.TabPage5.TabIndex = 1
        Me.TabPage5.Text = "Current Tag Perperties"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'ButtonSetValue
        '
        Me.ButtonSetValue.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonSetValue.Location = New System.Drawing.Point(136, 502)
        Me.ButtonSetValue.Name = "ButtonSetValue"
        Me.ButtonSetValue.Size = New System.Drawing.Size(40, 21)
        Me.ButtonSetValue.TabIndex = 53
        Me.ButtonSetValue.Text = "Set"
        Me.ButtonSetValue.UseVisualStyleBackColor = True
        '
        'TextBoxSetValue
        '
        Me.TextBoxSetValue.Location = New System.Drawing.Point(45, 502)
        Me.TextBoxSetValue.Name = "TextBoxSetValue"
        Me.TextBoxSetValue.Size = New System.Drawing.Size(93, 20)
        Me.TextBoxSetValue.TabIndex = 56
        '
        'ButtonDeleteTag
        '
        Me.ButtonDeleteTag.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonDeleteTag.Location = New System.Drawing.Point(6, 566)
        Me.ButtonDeleteTag.Name = "ButtonDeleteTag"
        Me.ButtonDeleteTag.Size = New System.Drawing.Size(170, 21)
        Me.ButtonDeleteTag.TabIndex = 55
        Me.ButtonDeleteTag.Text = "Delete Current Tag"
        Me.ButtonDeleteTag.UseVisualStyleBackColor = True
        '
        'ButtonCopyFormula
        '
        Me.ButtonCopyFormula.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCopyFormula.Location = New System.Drawing.Point(45, 541)
        Me.ButtonCopyFormula.Name = "ButtonCopyFormula"
        Me.ButtonCopyFormula.Size = New System.Drawing.Size(131, 21)
        Me.ButtonCopyFormula.TabIndex = 54
        Me.ButtonCopyFormula.Text = "Store Current Formula"
        Me.ButtonCopyFormula.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Image = CType(resources.GetObject("Button2.Image"), System.Drawing.Image)
        Me.Button2.Location = New System.Drawing.Point(150, 392)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(26, 26)
        Me.Button2.TabIndex = 52
        Me.Button2.Text = "..."
        Me.Button2.UseVisualStyleBackColor = True
        '
        'CheckSetFormula
        '
        Me.CheckSetFormula.AutoSize = True
        Me.CheckSetFormula.Location = New System.Drawing.Point(21, 525)
        Me.CheckSetFormula.Name = "CheckSetFormula"
        Me.CheckSetFormula.Size = New System.Drawing.Size(94, 17)
        Me.CheckSetFormula.TabIndex = 51
        Me.CheckSetFormula.Text = "Set to Formula"
        Me.CheckSetFormula.UseVisualStyleBackColor = True
        '
        'CheckSetValue
        '
        Me.CheckSetValue.AutoSize = True
        Me.CheckSetValue.Location = New System.Drawing.Point(21, 484)
        Me.CheckSetValue.Name = "CheckSetValue"
        Me.CheckSetValue.Size = New System.Drawing.Size(87, 17)
        Me.CheckSetValue.TabIndex = 50
        Me.CheckSetValue.Text = "Set to Value:"
        Me.CheckSetValue.UseVisualStyleBackColor = True
        '
        'CheckBlank
        '
        Me.CheckBlank.AutoSize = True
        Me.CheckBlank.Location = New System.Drawing.Point(21, 465)
        Me.CheckBlank.Name = "CheckBlank"
        Me.CheckBlank.Size = New System.Drawing.Size(53, 17)
        Me.CheckBlank.TabIndex = 49
        Me.CheckBlank.Text = "Blank"
        Me.CheckBlank.UseVisualStyleBackColor = True
        '
        'CheckBoxInCell
        '
        Me.CheckBoxInCell.AutoSize = True
        Me.CheckBoxInCell.Location = New System.Drawing.Point(21, 430)
        Me.CheckBoxInCell.Name = "CheckBoxInCell"
        Me.CheckBoxInCell.Size = New System.Drawing.Size(134, 17)
        Me.CheckBoxInCell.TabIndex = 48
        Me.CheckBoxInCell.Text = "Allow In-Cell Searching"
        Me.CheckBoxInCell.UseVisualStyleBackColor = True
        '
        'CheckBoxDontTrim
        '
        Me.CheckBoxDontTrim.AutoSize = True
        Me.CheckBoxDontTrim.Location = New System.Drawing.Point(21, 410)
        Me.CheckBoxDontTrim.Name = "CheckBoxDontTrim"
        Me.CheckBoxDontTrim.Size = New System.Drawing.Size(74, 17)
        Me.CheckBoxDontTrim.TabIndex = 47
        Me.CheckBoxDontTrim.Text = "Don't Trim"
        Me.CheckBoxDontTrim.UseVisualStyleBackColor = True
        '
        'LabelOnClearTitle
        '
        Me.LabelOnClearTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelOnClearTitle.Location = New System.Drawing.Point(6, 448)
        Me.LabelOnClearTitle.Name = "LabelOnClearTitle"
        Me.LabelOnClearTitle.Size = New System.Drawing.Size(156, 14)
        Me.LabelOnClearTitle.TabIndex = 46
        Me.LabelOnClearTitle.Text = "On [Clear] button"
        '
        'LabelSearchTitle
        '
        Me.LabelSearchTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSearchTitle.Location = New System.Drawing.Point(3, 392)
        Me.LabelSearchTitle.Name = "LabelSearchTitle"
        Me.LabelSearchTitle.Size = New System.Drawing.Size(156, 14)
        Me.LabelSearchTitle.TabIndex = 45
        Me.LabelSearchTitle.Text = "Options:"
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser1.Margin = New System.Windows.Forms.Padding(0)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(179, 389)
        Me.WebBrowser1.TabIndex = 44
        '
        'CheckNoExtract
        '
        Me.CheckNoExtract.AutoSize = True
        Me.CheckNoExtract.Location = New System.Drawing.Point(102, 465)
        Me.CheckNoExtract.Name = "CheckNoExtract"
        Me.CheckNoExtract.Size = New System.Drawing.Size(76, 17)
        Me.CheckNoExtract.TabIndex = 57
        Me.CheckNoExtract.Text = "No Extract"
        Me.CheckNoExtract.UseVisualStyleBackColor = True
        '
        'frmTagsWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button1
        Me.ClientSize = New System.Drawing.Size(246, 856)
        Me.Controls.Add(Me.TabControl2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTagsWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "PostTrans Tags"
        Me.TopMost = True
        Me.Panel2.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabControl2.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListBox3 As System.Windows.Forms.ListBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button86 As System.Windows.Forms.Button
    Friend WithEvents ListBox2 As System.Windows.Forms.ListBox
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents txtLine1 As System.Windows.Forms.Label
    Friend WithEvents txtExtraInfo As System.Windows.Forms.Label
    Friend WithEvents txtLine2e As System.Windows.Forms.Label
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents Timer4 As System.Windows.Forms.Timer
    Friend WithEvents Timer5 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents inpSearch As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents TabControl2 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents CheckSetFormula As System.Windows.Forms.CheckBox
    Friend WithEvents CheckSetValue As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBlank As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxInCell As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDontTrim As System.Windows.Forms.CheckBox
    Friend WithEvents LabelOnClearTitle As System.Windows.Forms.Label
    Friend WithEvents LabelSearchTitle As System.Windows.Forms.Label
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents TextBoxSetValue As System.Windows.Forms.TextBox
    Friend WithEvents ButtonDeleteTag As System.Windows.Forms.Button
    Friend WithEvents ButtonCopyFormula As System.Windows.Forms.Button
    Friend WithEvents ButtonSetValue As System.Windows.Forms.Button
    Friend WithEvents CheckNoExtract As System.Windows.Forms.CheckBox
End Class
