<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDisplayList3Col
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
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.ListViewBox = New System.Windows.Forms.ListView()
        Me.Code = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Desc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Address = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Button3 = New System.Windows.Forms.Button()
        Me.LabelLeftHelp = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(319, 285)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(78, 24)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(212, 285)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(78, 24)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "Cancel"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'ListViewBox
        '
        Me.ListViewBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewBox.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Code, Me.Desc, Me.Address})
        Me.ListViewBox.FullRowSelect = True
        Me.ListViewBox.HideSelection = False
        Me.ListViewBox.Location = New System.Drawing.Point(5, 6)
        Me.ListViewBox.MultiSelect = False
        Me.ListViewBox.Name = "ListViewBox"
        Me.ListViewBox.Size = New System.Drawing.Size(591, 271)
        Me.ListViewBox.TabIndex = 0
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
        Me.Desc.Text = "Name"
        Me.Desc.Width = 151
        '
        'Address
        '
        Me.Address.Text = "Address"
        Me.Address.Width = 500
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'Button3
        '
        Me.Button3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.Location = New System.Drawing.Point(539, 285)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(57, 24)
        Me.Button3.TabIndex = 7
        Me.Button3.Text = "Refresh"
        Me.Button3.UseVisualStyleBackColor = True
        Me.Button3.Visible = False
        '
        'LabelLeftHelp
        '
        Me.LabelLeftHelp.AutoSize = True
        Me.LabelLeftHelp.Location = New System.Drawing.Point(14, 287)
        Me.LabelLeftHelp.Name = "LabelLeftHelp"
        Me.LabelLeftHelp.Size = New System.Drawing.Size(98, 13)
        Me.LabelLeftHelp.TabIndex = 8
        Me.LabelLeftHelp.Text = "* = Default Address"
        Me.LabelLeftHelp.Visible = False
        '
        'frmDisplayList3Col
        '
        Me.AcceptButton = Me.Button1
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button2
        Me.ClientSize = New System.Drawing.Size(603, 319)
        Me.Controls.Add(Me.LabelLeftHelp)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.ListViewBox)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDisplayList3Col"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " "
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents ListViewBox As System.Windows.Forms.ListView
    Friend WithEvents Code As System.Windows.Forms.ColumnHeader
    Friend WithEvents Desc As System.Windows.Forms.ColumnHeader
    Friend WithEvents Address As System.Windows.Forms.ColumnHeader
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents LabelLeftHelp As System.Windows.Forms.Label
End Class
