<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFindWindow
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
        Me.GroupBox17 = New System.Windows.Forms.GroupBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button19 = New System.Windows.Forms.Button()
        Me.InpRegisterPath = New System.Windows.Forms.TextBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.ListViewBox = New System.Windows.Forms.ListView()
        Me.TDate = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TValue = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TRef = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TPostcode = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TDesc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.GroupBox17.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox17
        '
        Me.GroupBox17.Controls.Add(Me.Button3)
        Me.GroupBox17.Controls.Add(Me.TextBox3)
        Me.GroupBox17.Controls.Add(Me.Label3)
        Me.GroupBox17.Controls.Add(Me.Button2)
        Me.GroupBox17.Controls.Add(Me.TextBox2)
        Me.GroupBox17.Controls.Add(Me.Label2)
        Me.GroupBox17.Controls.Add(Me.Button1)
        Me.GroupBox17.Controls.Add(Me.TextBox1)
        Me.GroupBox17.Controls.Add(Me.Label1)
        Me.GroupBox17.Controls.Add(Me.Button19)
        Me.GroupBox17.Controls.Add(Me.InpRegisterPath)
        Me.GroupBox17.Controls.Add(Me.Label28)
        Me.GroupBox17.Location = New System.Drawing.Point(2, 1)
        Me.GroupBox17.Name = "GroupBox17"
        Me.GroupBox17.Size = New System.Drawing.Size(579, 73)
        Me.GroupBox17.TabIndex = 4
        Me.GroupBox17.TabStop = False
        Me.GroupBox17.Text = "Find"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(503, 41)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(56, 22)
        Me.Button3.TabIndex = 35
        Me.Button3.Text = "Search"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(385, 42)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(112, 20)
        Me.TextBox3.TabIndex = 33
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(286, 45)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(101, 18)
        Me.Label3.TabIndex = 34
        Me.Label3.Text = "Postcode:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(503, 16)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(56, 22)
        Me.Button2.TabIndex = 32
        Me.Button2.Text = "Search"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(385, 17)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(112, 20)
        Me.TextBox2.TabIndex = 30
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(286, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(101, 18)
        Me.Label2.TabIndex = 31
        Me.Label2.Text = "Name:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(221, 42)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(56, 22)
        Me.Button1.TabIndex = 29
        Me.Button1.Text = "Search"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(103, 43)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(112, 20)
        Me.TextBox1.TabIndex = 27
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(101, 18)
        Me.Label1.TabIndex = 28
        Me.Label1.Text = "Ref:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button19
        '
        Me.Button19.Location = New System.Drawing.Point(221, 16)
        Me.Button19.Name = "Button19"
        Me.Button19.Size = New System.Drawing.Size(56, 22)
        Me.Button19.TabIndex = 25
        Me.Button19.Text = "Search"
        Me.Button19.UseVisualStyleBackColor = True
        '
        'InpRegisterPath
        '
        Me.InpRegisterPath.Location = New System.Drawing.Point(103, 17)
        Me.InpRegisterPath.Name = "InpRegisterPath"
        Me.InpRegisterPath.Size = New System.Drawing.Size(112, 20)
        Me.InpRegisterPath.TabIndex = 19
        '
        'Label28
        '
        Me.Label28.Location = New System.Drawing.Point(4, 20)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(101, 18)
        Me.Label28.TabIndex = 20
        Me.Label28.Text = "Account:"
        Me.Label28.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'ListViewBox
        '
        Me.ListViewBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewBox.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.TDate, Me.TType, Me.TValue, Me.TRef, Me.TPostcode, Me.TDesc})
        Me.ListViewBox.FullRowSelect = True
        Me.ListViewBox.HideSelection = False
        Me.ListViewBox.Location = New System.Drawing.Point(2, 80)
        Me.ListViewBox.MultiSelect = False
        Me.ListViewBox.Name = "ListViewBox"
        Me.ListViewBox.Size = New System.Drawing.Size(618, 243)
        Me.ListViewBox.TabIndex = 5
        Me.ListViewBox.UseCompatibleStateImageBehavior = False
        Me.ListViewBox.View = System.Windows.Forms.View.Details
        '
        'TDate
        '
        Me.TDate.Text = "Date"
        Me.TDate.Width = 80
        '
        'TType
        '
        Me.TType.Text = "Type"
        Me.TType.Width = 50
        '
        'TValue
        '
        Me.TValue.Text = "Value"
        Me.TValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.TValue.Width = 70
        '
        'TRef
        '
        Me.TRef.Text = "Ref"
        Me.TRef.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.TRef.Width = 70
        '
        'TPostcode
        '
        Me.TPostcode.Text = "Postcode"
        Me.TPostcode.Width = 80
        '
        'TDesc
        '
        Me.TDesc.Text = "Desc"
        Me.TDesc.Width = 2000
        '
        'Label27
        '
        Me.Label27.Location = New System.Drawing.Point(43, 329)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(498, 13)
        Me.Label27.TabIndex = 27
        Me.Label27.Text = "Double click on line to open"
        Me.Label27.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(495, 324)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(125, 22)
        Me.Button4.TabIndex = 36
        Me.Button4.Text = "Follow Up/Notes"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'frmFindWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(626, 348)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Label27)
        Me.Controls.Add(Me.ListViewBox)
        Me.Controls.Add(Me.GroupBox17)
        Me.MinimizeBox = False
        Me.Name = "frmFindWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Find Quote/Order"
        Me.GroupBox17.ResumeLayout(False)
        Me.GroupBox17.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox17 As System.Windows.Forms.GroupBox
    Friend WithEvents Button19 As System.Windows.Forms.Button
    Friend WithEvents InpRegisterPath As System.Windows.Forms.TextBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ListViewBox As System.Windows.Forms.ListView
    Friend WithEvents TDate As System.Windows.Forms.ColumnHeader
    Friend WithEvents TType As System.Windows.Forms.ColumnHeader
    Friend WithEvents TValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TRef As System.Windows.Forms.ColumnHeader
    Friend WithEvents TPostcode As System.Windows.Forms.ColumnHeader
    Friend WithEvents TDesc As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Button4 As Button
End Class
