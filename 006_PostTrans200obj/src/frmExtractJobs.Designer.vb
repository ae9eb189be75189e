<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExtractJobs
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExtractJobs))
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.InpTemplate = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.InpProject = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.INpProjectsOnlyChk = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.InpStatus = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.InpCustomer = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.InpCreatedSince = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.CheckResizeCols = New System.Windows.Forms.CheckBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.txtRegistration = New System.Windows.Forms.Label()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Button68 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.GroupBox2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label28
        '
        Me.Label28.Location = New System.Drawing.Point(14, 341)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(513, 28)
        Me.Label28.TabIndex = 120
        Me.Label28.Text = "To search enter <start of code>+[TAB], or [SPACE]<any part>+[TAB] for any contain" & _
    "ing any word. [SPACE]+[TAB] to list all values."
        Me.Label28.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(3, 57)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(127, 17)
        Me.Label5.TabIndex = 122
        Me.Label5.Text = "Create from Template:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpTemplate
        '
        Me.InpTemplate.Location = New System.Drawing.Point(136, 54)
        Me.InpTemplate.Name = "InpTemplate"
        Me.InpTemplate.Size = New System.Drawing.Size(299, 20)
        Me.InpTemplate.TabIndex = 121
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(52, 22)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(78, 17)
        Me.Label6.TabIndex = 120
        Me.Label6.Text = "Project:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpProject
        '
        Me.InpProject.Location = New System.Drawing.Point(136, 19)
        Me.InpProject.Name = "InpProject"
        Me.InpProject.Size = New System.Drawing.Size(299, 20)
        Me.InpProject.TabIndex = 119
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(207, 167)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(29, 13)
        Me.Label3.TabIndex = 118
        Me.Label3.Text = "days"
        '
        'INpProjectsOnlyChk
        '
        Me.INpProjectsOnlyChk.AutoSize = True
        Me.INpProjectsOnlyChk.Location = New System.Drawing.Point(273, 167)
        Me.INpProjectsOnlyChk.Name = "INpProjectsOnlyChk"
        Me.INpProjectsOnlyChk.Size = New System.Drawing.Size(124, 17)
        Me.INpProjectsOnlyChk.TabIndex = 117
        Me.INpProjectsOnlyChk.Text = "Extract Projects Only"
        Me.INpProjectsOnlyChk.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(49, 132)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(81, 17)
        Me.Label4.TabIndex = 116
        Me.Label4.Text = "Status:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpStatus
        '
        Me.InpStatus.Location = New System.Drawing.Point(136, 129)
        Me.InpStatus.Name = "InpStatus"
        Me.InpStatus.Size = New System.Drawing.Size(299, 20)
        Me.InpStatus.TabIndex = 115
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(49, 97)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(81, 17)
        Me.Label2.TabIndex = 113
        Me.Label2.Text = "Customer:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpCustomer
        '
        Me.InpCustomer.Location = New System.Drawing.Point(136, 94)
        Me.InpCustomer.Name = "InpCustomer"
        Me.InpCustomer.Size = New System.Drawing.Size(299, 20)
        Me.InpCustomer.TabIndex = 112
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.InpTemplate)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.InpProject)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.INpProjectsOnlyChk)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.InpStatus)
        Me.GroupBox2.Controls.Add(Me.InpCreatedSince)
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.InpCustomer)
        Me.GroupBox2.Location = New System.Drawing.Point(40, 128)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(458, 199)
        Me.GroupBox2.TabIndex = 121
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Filter"
        '
        'InpCreatedSince
        '
        Me.InpCreatedSince.Location = New System.Drawing.Point(136, 164)
        Me.InpCreatedSince.Name = "InpCreatedSince"
        Me.InpCreatedSince.Size = New System.Drawing.Size(65, 20)
        Me.InpCreatedSince.TabIndex = 108
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(21, 168)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(109, 12)
        Me.Label14.TabIndex = 107
        Me.Label14.Text = "Created in Last:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CheckResizeCols
        '
        Me.CheckResizeCols.AutoSize = True
        Me.CheckResizeCols.Location = New System.Drawing.Point(191, 424)
        Me.CheckResizeCols.Name = "CheckResizeCols"
        Me.CheckResizeCols.Size = New System.Drawing.Size(160, 17)
        Me.CheckResizeCols.TabIndex = 118
        Me.CheckResizeCols.Text = "Resize Columns after extract"
        Me.CheckResizeCols.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = CType(resources.GetObject("PictureBox1.InitialImage"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(66, 63)
        Me.PictureBox1.TabIndex = 115
        Me.PictureBox1.TabStop = False
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(14, 372)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(162, 46)
        Me.Button2.TabIndex = 114
        Me.Button2.Text = "&Add to existing"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'txtRegistration
        '
        Me.txtRegistration.Location = New System.Drawing.Point(24, 19)
        Me.txtRegistration.Name = "txtRegistration"
        Me.txtRegistration.Size = New System.Drawing.Size(371, 20)
        Me.txtRegistration.TabIndex = 9
        Me.txtRegistration.Text = "Extract data based on filter criteria in row 2"
        '
        'Button3
        '
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.Location = New System.Drawing.Point(191, 372)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(159, 46)
        Me.Button3.TabIndex = 117
        Me.Button3.Text = "&Cancel"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Button68)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtRegistration)
        Me.GroupBox1.Location = New System.Drawing.Point(84, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(442, 88)
        Me.GroupBox1.TabIndex = 116
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Extract Data Filter:"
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
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(432, 99)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(94, 23)
        Me.Button4.TabIndex = 119
        Me.Button4.Text = "Clear Critera"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(365, 372)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(162, 46)
        Me.Button1.TabIndex = 113
        Me.Button1.Text = "&Overwrite All"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'frmExtractJobs
        '
        Me.AcceptButton = Me.Button1
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button3
        Me.ClientSize = New System.Drawing.Size(538, 452)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.CheckResizeCols)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmExtractJobs"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmExtractJobs"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents InpTemplate As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents InpProject As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents INpProjectsOnlyChk As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents InpStatus As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents InpCustomer As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents InpCreatedSince As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents CheckResizeCols As System.Windows.Forms.CheckBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents txtRegistration As System.Windows.Forms.Label
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Button68 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
