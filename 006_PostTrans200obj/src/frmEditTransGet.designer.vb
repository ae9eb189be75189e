<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditTransGet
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEditTransGet))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.InpTranType = New System.Windows.Forms.ListBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.GroupBoxDate = New System.Windows.Forms.GroupBox()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.InpLimit = New System.Windows.Forms.TextBox()
        Me.InpLimitChk = New System.Windows.Forms.CheckBox()
        Me.InpArchivedChk = New System.Windows.Forms.CheckBox()
        Me.InpAndChk = New System.Windows.Forms.CheckBox()
        Me.Button68 = New System.Windows.Forms.Button()
        Me.InpCompletedChk = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.InpTo = New System.Windows.Forms.DateTimePicker()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.inpFrom = New System.Windows.Forms.DateTimePicker()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.InpCustomer = New System.Windows.Forms.TextBox()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.InpCustRef = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.InpRef = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.InpStock = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.transList = New System.Windows.Forms.ListView()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBoxDate.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.InpTranType)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 7)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(200, 100)
        Me.GroupBox1.TabIndex = 147
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Transaction Type:"
        '
        'InpTranType
        '
        Me.InpTranType.FormattingEnabled = True
        Me.InpTranType.Items.AddRange(New Object() {"Quote", "Pro Forma", "Invoice", "Sales Order", "Purchase Order"})
        Me.InpTranType.Location = New System.Drawing.Point(7, 19)
        Me.InpTranType.Name = "InpTranType"
        Me.InpTranType.Size = New System.Drawing.Size(155, 69)
        Me.InpTranType.TabIndex = 139
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(673, 623)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(149, 24)
        Me.Label6.TabIndex = 146
        Me.Label6.Text = "Exceeds Limit"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(692, 606)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(131, 17)
        Me.Label4.TabIndex = 145
        Me.Label4.Text = "C:\debugText.txt"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(738, 573)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(86, 26)
        Me.Button6.TabIndex = 144
        Me.Button6.Text = "Clear Critera"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(424, 605)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(162, 39)
        Me.Button2.TabIndex = 141
        Me.Button2.Text = "&Extract"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.Location = New System.Drawing.Point(250, 605)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(159, 39)
        Me.Button3.TabIndex = 143
        Me.Button3.Text = "&Cancel"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button5.Location = New System.Drawing.Point(12, 608)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(131, 25)
        Me.Button5.TabIndex = 142
        Me.Button5.Text = "Extract for &Edit"
        Me.Button5.UseVisualStyleBackColor = True
        Me.Button5.Visible = False
        '
        'GroupBoxDate
        '
        Me.GroupBoxDate.Controls.Add(Me.Button4)
        Me.GroupBoxDate.Controls.Add(Me.InpLimit)
        Me.GroupBoxDate.Controls.Add(Me.InpLimitChk)
        Me.GroupBoxDate.Controls.Add(Me.InpArchivedChk)
        Me.GroupBoxDate.Controls.Add(Me.InpAndChk)
        Me.GroupBoxDate.Controls.Add(Me.Button68)
        Me.GroupBoxDate.Controls.Add(Me.InpCompletedChk)
        Me.GroupBoxDate.Controls.Add(Me.Label5)
        Me.GroupBoxDate.Controls.Add(Me.Label3)
        Me.GroupBoxDate.Controls.Add(Me.InpTo)
        Me.GroupBoxDate.Controls.Add(Me.Button1)
        Me.GroupBoxDate.Controls.Add(Me.inpFrom)
        Me.GroupBoxDate.Location = New System.Drawing.Point(365, 7)
        Me.GroupBoxDate.Name = "GroupBoxDate"
        Me.GroupBoxDate.Size = New System.Drawing.Size(461, 230)
        Me.GroupBoxDate.TabIndex = 140
        Me.GroupBoxDate.TabStop = False
        Me.GroupBoxDate.Text = "Other Criteria:"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(339, 0)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(86, 26)
        Me.Button4.TabIndex = 125
        Me.Button4.Text = "Clear Critera"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'InpLimit
        '
        Me.InpLimit.Location = New System.Drawing.Point(87, 25)
        Me.InpLimit.Name = "InpLimit"
        Me.InpLimit.Size = New System.Drawing.Size(78, 20)
        Me.InpLimit.TabIndex = 126
        '
        'InpLimitChk
        '
        Me.InpLimitChk.AutoSize = True
        Me.InpLimitChk.Location = New System.Drawing.Point(13, 28)
        Me.InpLimitChk.Name = "InpLimitChk"
        Me.InpLimitChk.Size = New System.Drawing.Size(59, 17)
        Me.InpLimitChk.TabIndex = 122
        Me.InpLimitChk.Text = "Limit to"
        Me.InpLimitChk.UseVisualStyleBackColor = True
        '
        'InpArchivedChk
        '
        Me.InpArchivedChk.AutoSize = True
        Me.InpArchivedChk.Location = New System.Drawing.Point(13, 114)
        Me.InpArchivedChk.Name = "InpArchivedChk"
        Me.InpArchivedChk.Size = New System.Drawing.Size(105, 17)
        Me.InpArchivedChk.TabIndex = 133
        Me.InpArchivedChk.Text = "Search Archived"
        Me.InpArchivedChk.UseVisualStyleBackColor = True
        '
        'InpAndChk
        '
        Me.InpAndChk.AutoSize = True
        Me.InpAndChk.Location = New System.Drawing.Point(13, 57)
        Me.InpAndChk.Name = "InpAndChk"
        Me.InpAndChk.Size = New System.Drawing.Size(68, 17)
        Me.InpAndChk.TabIndex = 122
        Me.InpAndChk.Text = "Between"
        Me.InpAndChk.UseVisualStyleBackColor = True
        '
        'Button68
        '
        Me.Button68.Image = CType(resources.GetObject("Button68.Image"), System.Drawing.Image)
        Me.Button68.Location = New System.Drawing.Point(429, 0)
        Me.Button68.Name = "Button68"
        Me.Button68.Size = New System.Drawing.Size(28, 26)
        Me.Button68.TabIndex = 130
        Me.Button68.Text = "..."
        Me.Button68.UseVisualStyleBackColor = True
        '
        'InpCompletedChk
        '
        Me.InpCompletedChk.AutoSize = True
        Me.InpCompletedChk.Location = New System.Drawing.Point(13, 85)
        Me.InpCompletedChk.Name = "InpCompletedChk"
        Me.InpCompletedChk.Size = New System.Drawing.Size(114, 17)
        Me.InpCompletedChk.TabIndex = 132
        Me.InpCompletedChk.Text = "Include Completed"
        Me.InpCompletedChk.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(171, 27)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(42, 13)
        Me.Label5.TabIndex = 123
        Me.Label5.Text = "records"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(248, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(16, 13)
        Me.Label3.TabIndex = 123
        Me.Label3.Text = "to"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpTo
        '
        Me.InpTo.Location = New System.Drawing.Point(268, 54)
        Me.InpTo.Name = "InpTo"
        Me.InpTo.Size = New System.Drawing.Size(157, 20)
        Me.InpTo.TabIndex = 122
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(237, 194)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(224, 34)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Get"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'inpFrom
        '
        Me.inpFrom.Location = New System.Drawing.Point(87, 54)
        Me.inpFrom.Name = "inpFrom"
        Me.inpFrom.Size = New System.Drawing.Size(157, 20)
        Me.inpFrom.TabIndex = 122
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.InpCustomer)
        Me.GroupBox3.Controls.Add(Me.Label32)
        Me.GroupBox3.Controls.Add(Me.InpCustRef)
        Me.GroupBox3.Controls.Add(Me.Label15)
        Me.GroupBox3.Controls.Add(Me.InpRef)
        Me.GroupBox3.Controls.Add(Me.Label13)
        Me.GroupBox3.Controls.Add(Me.InpStock)
        Me.GroupBox3.Controls.Add(Me.Label14)
        Me.GroupBox3.Location = New System.Drawing.Point(7, 109)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(352, 128)
        Me.GroupBox3.TabIndex = 138
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Filter by one of:"
        '
        'InpCustomer
        '
        Me.InpCustomer.Location = New System.Drawing.Point(84, 75)
        Me.InpCustomer.Name = "InpCustomer"
        Me.InpCustomer.Size = New System.Drawing.Size(249, 20)
        Me.InpCustomer.TabIndex = 118
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(23, 78)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(54, 13)
        Me.Label32.TabIndex = 117
        Me.Label32.Text = "Customer:"
        Me.Label32.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpCustRef
        '
        Me.InpCustRef.Location = New System.Drawing.Point(84, 48)
        Me.InpCustRef.Name = "InpCustRef"
        Me.InpCustRef.Size = New System.Drawing.Size(249, 20)
        Me.InpCustRef.TabIndex = 114
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(29, 51)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(48, 13)
        Me.Label15.TabIndex = 113
        Me.Label15.Text = "CustRef:"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpRef
        '
        Me.InpRef.Location = New System.Drawing.Point(84, 22)
        Me.InpRef.Name = "InpRef"
        Me.InpRef.Size = New System.Drawing.Size(249, 20)
        Me.InpRef.TabIndex = 112
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(29, 25)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(44, 13)
        Me.Label13.TabIndex = 111
        Me.Label13.Text = "DocNo:"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'InpStock
        '
        Me.InpStock.Location = New System.Drawing.Point(84, 100)
        Me.InpStock.Name = "InpStock"
        Me.InpStock.Size = New System.Drawing.Size(249, 20)
        Me.InpStock.TabIndex = 108
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(16, 103)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(61, 13)
        Me.Label14.TabIndex = 107
        Me.Label14.Text = "Stock Item:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'transList
        '
        Me.transList.HideSelection = False
        Me.transList.Location = New System.Drawing.Point(5, 243)
        Me.transList.Name = "transList"
        Me.transList.OwnerDraw = True
        Me.transList.Size = New System.Drawing.Size(819, 356)
        Me.transList.TabIndex = 137
        Me.transList.UseCompatibleStateImageBehavior = False
        '
        'frmEditTransGet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(836, 649)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.GroupBoxDate)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.transList)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEditTransGet"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmEditTransGet"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBoxDate.ResumeLayout(False)
        Me.GroupBoxDate.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents GroupBoxDate As System.Windows.Forms.GroupBox
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents InpLimit As System.Windows.Forms.TextBox
    Friend WithEvents InpLimitChk As System.Windows.Forms.CheckBox
    Friend WithEvents InpArchivedChk As System.Windows.Forms.CheckBox
    Friend WithEvents InpAndChk As System.Windows.Forms.CheckBox
    Friend WithEvents Button68 As System.Windows.Forms.Button
    Friend WithEvents InpCompletedChk As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents InpTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents inpFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents InpTranType As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents InpCustomer As System.Windows.Forms.TextBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents InpCustRef As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents InpRef As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents InpStock As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents transList As System.Windows.Forms.ListView
End Class
