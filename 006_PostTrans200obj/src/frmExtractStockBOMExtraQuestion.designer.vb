<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExtractStockBOMExtraQuestion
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExtractStockBOMExtraQuestion))
        Me.Button3 = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.InpLatestOnly = New System.Windows.Forms.CheckBox()
        Me.InpRetired = New System.Windows.Forms.CheckBox()
        Me.InpObsolete = New System.Windows.Forms.CheckBox()
        Me.InpActive = New System.Windows.Forms.CheckBox()
        Me.InpNew2 = New System.Windows.Forms.CheckBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox7.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button3
        '
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.Location = New System.Drawing.Point(155, 152)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(159, 46)
        Me.Button3.TabIndex = 22
        Me.Button3.Text = "&OK"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = CType(resources.GetObject("PictureBox1.InitialImage"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(66, 63)
        Me.PictureBox1.TabIndex = 21
        Me.PictureBox1.TabStop = False
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.Label1)
        Me.GroupBox7.Controls.Add(Me.InpLatestOnly)
        Me.GroupBox7.Controls.Add(Me.InpRetired)
        Me.GroupBox7.Controls.Add(Me.InpObsolete)
        Me.GroupBox7.Controls.Add(Me.InpActive)
        Me.GroupBox7.Controls.Add(Me.InpNew2)
        Me.GroupBox7.Location = New System.Drawing.Point(84, 12)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(374, 114)
        Me.GroupBox7.TabIndex = 116
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Include BOM Versions"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(27, 54)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(23, 13)
        Me.Label1.TabIndex = 126
        Me.Label1.Text = "OR"
        '
        'InpLatestOnly
        '
        Me.InpLatestOnly.AutoSize = True
        Me.InpLatestOnly.Location = New System.Drawing.Point(53, 81)
        Me.InpLatestOnly.Name = "InpLatestOnly"
        Me.InpLatestOnly.Size = New System.Drawing.Size(117, 17)
        Me.InpLatestOnly.TabIndex = 125
        Me.InpLatestOnly.Text = "Highest Version No"
        Me.InpLatestOnly.UseVisualStyleBackColor = True
        '
        'InpRetired
        '
        Me.InpRetired.AutoSize = True
        Me.InpRetired.Location = New System.Drawing.Point(252, 28)
        Me.InpRetired.Name = "InpRetired"
        Me.InpRetired.Size = New System.Drawing.Size(60, 17)
        Me.InpRetired.TabIndex = 124
        Me.InpRetired.Text = "Retired"
        Me.InpRetired.UseVisualStyleBackColor = True
        '
        'InpObsolete
        '
        Me.InpObsolete.AutoSize = True
        Me.InpObsolete.Location = New System.Drawing.Point(178, 28)
        Me.InpObsolete.Name = "InpObsolete"
        Me.InpObsolete.Size = New System.Drawing.Size(68, 17)
        Me.InpObsolete.TabIndex = 122
        Me.InpObsolete.Text = "Obsolete"
        Me.InpObsolete.UseVisualStyleBackColor = True
        '
        'InpActive
        '
        Me.InpActive.AutoSize = True
        Me.InpActive.Location = New System.Drawing.Point(116, 28)
        Me.InpActive.Name = "InpActive"
        Me.InpActive.Size = New System.Drawing.Size(56, 17)
        Me.InpActive.TabIndex = 21
        Me.InpActive.Text = "Active"
        Me.InpActive.UseVisualStyleBackColor = True
        '
        'InpNew2
        '
        Me.InpNew2.AutoSize = True
        Me.InpNew2.Location = New System.Drawing.Point(53, 28)
        Me.InpNew2.Name = "InpNew2"
        Me.InpNew2.Size = New System.Drawing.Size(48, 17)
        Me.InpNew2.TabIndex = 20
        Me.InpNew2.Text = "New"
        Me.InpNew2.UseVisualStyleBackColor = True
        '
        'frmExtractStockBOMExtraQuestion
        '
        Me.AcceptButton = Me.Button3
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(469, 210)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox7)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.PictureBox1)
        Me.Name = "frmExtractStockBOMExtraQuestion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmExtractStockBOMExtraQuestion"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents InpActive As System.Windows.Forms.CheckBox
    Friend WithEvents InpNew2 As System.Windows.Forms.CheckBox
    Friend WithEvents InpObsolete As System.Windows.Forms.CheckBox
    Friend WithEvents InpRetired As System.Windows.Forms.CheckBox
    Friend WithEvents InpLatestOnly As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
