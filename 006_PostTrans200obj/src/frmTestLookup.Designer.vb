<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTestLookup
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
        Me.txtTrans2 = New System.Windows.Forms.Label()
        Me.txtSOP2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'txtTrans2
        '
        Me.txtTrans2.AutoSize = True
        Me.txtTrans2.Location = New System.Drawing.Point(129, 62)
        Me.txtTrans2.Name = "txtTrans2"
        Me.txtTrans2.Size = New System.Drawing.Size(39, 13)
        Me.txtTrans2.TabIndex = 0
        Me.txtTrans2.Text = "Label1"
        '
        'txtSOP2
        '
        Me.txtSOP2.AutoSize = True
        Me.txtSOP2.Location = New System.Drawing.Point(129, 96)
        Me.txtSOP2.Name = "txtSOP2"
        Me.txtSOP2.Size = New System.Drawing.Size(39, 13)
        Me.txtSOP2.TabIndex = 1
        Me.txtSOP2.Text = "Label1"
        '
        'frmTestLookup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(408, 285)
        Me.Controls.Add(Me.txtSOP2)
        Me.Controls.Add(Me.txtTrans2)
        Me.Name = "frmTestLookup"
        Me.Text = "frmTestLookup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtTrans2 As System.Windows.Forms.Label
    Friend WithEvents txtSOP2 As System.Windows.Forms.Label
End Class
