<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExtractDiscQuestion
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExtractDiscQuestion))
        Me.Button68 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtRegistration = New System.Windows.Forms.Label()
        Me.CheckResizeCols = New System.Windows.Forms.CheckBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.InpDiscGroup = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.InpStockGroup2 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.InpStockGroup = New System.Windows.Forms.TextBox()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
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
        Me.Button1.Location = New System.Drawing.Point(363, 322)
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
        Me.Button3.Location = New System.Drawing.Point(189, 322)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(159, 46)
        Me.Button3.TabIndex = 18
        Me.Button3.Text = "&Cancel"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Button68)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtRegistration)
        Me.GroupBox1.Location = New System.Drawing.Point(83, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(442, 88)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Extract Data Filter:"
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
        Me.CheckResizeCols.Location = New System.Drawing.Point(189, 374)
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
        Me.Button2.Location = New System.Drawing.Point(12, 322)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(162, 46)
        Me.Button2.TabIndex = 14
        Me.Button2.Text = "&Add to existing"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'InpDiscGroup
        '
        Me.InpDiscGroup.Location = New System.Drawing.Point(115, 120)
        Me.InpDiscGroup.Name = "InpDiscGroup"
        Me.InpDiscGroup.Size = New System.Drawing.Size(299, 20)
        Me.InpDiscGroup.TabIndex = 108
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(18, 123)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(84, 13)
        Me.Label14.TabIndex = 107
        Me.Label14.Text = "Discount Group:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.InpStockGroup2)
        Me.GroupBox2.Controls.Add(Me.InpDiscGroup)
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.InpStockGroup)
        Me.GroupBox2.Location = New System.Drawing.Point(55, 128)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(437, 160)
        Me.GroupBox2.TabIndex = 112
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Filter"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(39, 88)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(70, 13)
        Me.Label4.TabIndex = 116
        Me.Label4.Text = "Stock Group:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpStockGroup2
        '
        Me.InpStockGroup2.Location = New System.Drawing.Point(115, 85)
        Me.InpStockGroup2.Name = "InpStockGroup2"
        Me.InpStockGroup2.Size = New System.Drawing.Size(299, 20)
        Me.InpStockGroup2.TabIndex = 115
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(26, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(388, 15)
        Me.Label3.TabIndex = 114
        Me.Label3.Text = "Extract data based on filter criteria in row 2"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(39, 31)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 13)
        Me.Label2.TabIndex = 113
        Me.Label2.Text = "Stock Group:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpStockGroup
        '
        Me.InpStockGroup.Location = New System.Drawing.Point(115, 28)
        Me.InpStockGroup.Name = "InpStockGroup"
        Me.InpStockGroup.Size = New System.Drawing.Size(299, 20)
        Me.InpStockGroup.TabIndex = 112
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(431, 99)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(94, 23)
        Me.Button4.TabIndex = 22
        Me.Button4.Text = "Clear Critera"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Label28
        '
        Me.Label28.Location = New System.Drawing.Point(12, 291)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(513, 28)
        Me.Label28.TabIndex = 23
        Me.Label28.Text = "To search enter <start of code>+[TAB], or [SPACE]<any part>+[TAB] for any contain" & _
    "ing any word. [SPACE]+[TAB] to list all values."
        Me.Label28.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmExtractDiscQuestion
        '
        Me.AcceptButton = Me.Button1
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button3
        Me.ClientSize = New System.Drawing.Size(537, 397)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CheckResizeCols)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Button2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmExtractDiscQuestion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmExtractStockQuestion"
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button68 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtRegistration As System.Windows.Forms.Label
    Friend WithEvents CheckResizeCols As System.Windows.Forms.CheckBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents InpDiscGroup As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents InpStockGroup As System.Windows.Forms.TextBox
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents InpStockGroup2 As System.Windows.Forms.TextBox
End Class
