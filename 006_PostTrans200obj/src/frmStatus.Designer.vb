<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStatus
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
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStatus))
Me.PictureBox1 = New System.Windows.Forms.PictureBox()
Me.Button1 = New System.Windows.Forms.Button()
Me.txtLable2 = New System.Windows.Forms.Label()
Me.txtLable1 = New System.Windows.Forms.Label()
CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
Me.SuspendLayout()
'
'PictureBox1
'
Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
Me.PictureBox1.InitialImage = CType(resources.GetObject("PictureBox1.InitialImage"), System.Drawing.Image)
Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
Me.PictureBox1.Name = "PictureBox1"
Me.PictureBox1.Size = New System.Drawing.Size(66, 63)
Me.PictureBox1.TabIndex = 7
Me.PictureBox1.TabStop = False
'
'Button1
'
Me.Button1.Location = New System.Drawing.Point(193, 82)
Me.Button1.Name = "Button1"
Me.Button1.Size = New System.Drawing.Size(87, 25)
Me.Button1.TabIndex = 6
Me.Button1.Text = "Stop"
Me.Button1.UseVisualStyleBackColor = True
'
'txtLable2
'
Me.txtLable2.Location = New System.Drawing.Point(84, 43)
Me.txtLable2.Name = "txtLable2"
Me.txtLable2.Size = New System.Drawing.Size(365, 35)
Me.txtLable2.TabIndex = 5
Me.txtLable2.Text = "Label2"
'
'txtLable1
'
Me.txtLable1.Location = New System.Drawing.Point(84, 12)
Me.txtLable1.Name = "txtLable1"
Me.txtLable1.Size = New System.Drawing.Size(365, 30)
Me.txtLable1.TabIndex = 4
Me.txtLable1.Text = "Label1"
'
'frmStatus
'
Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.ClientSize = New System.Drawing.Size(472, 116)
Me.ControlBox = False
Me.Controls.Add(Me.PictureBox1)
Me.Controls.Add(Me.Button1)
Me.Controls.Add(Me.txtLable2)
Me.Controls.Add(Me.txtLable1)
Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
Me.MaximizeBox = False
Me.MinimizeBox = False
Me.Name = "frmStatus"
Me.ShowInTaskbar = False
Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
Me.Text = "frmStatus"
Me.TopMost = True
CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
Me.ResumeLayout(False)

End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents txtLable2 As System.Windows.Forms.Label
    Friend WithEvents txtLable1 As System.Windows.Forms.Label
End Class
