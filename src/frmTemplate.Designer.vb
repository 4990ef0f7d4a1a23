<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTemplate
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents cmdImport As System.Windows.Forms.Button
	Public WithEvents cmdExport As System.Windows.Forms.Button
	Public WithEvents cmdDelete As System.Windows.Forms.Button
	Public WithEvents cmdSave As System.Windows.Forms.Button
	Public WithEvents cmdSetDeafault As System.Windows.Forms.Button
	Public WithEvents cmbTemplate As System.Windows.Forms.ComboBox
	Public WithEvents lblDefault As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdImport = New System.Windows.Forms.Button()
        Me.cmdExport = New System.Windows.Forms.Button()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.cmdSetDeafault = New System.Windows.Forms.Button()
        Me.cmbTemplate = New System.Windows.Forms.ComboBox()
        Me.lblDefault = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(216, 223)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 24)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "cmdCancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(137, 223)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 24)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "cmdOK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdImport
        '
        Me.cmdImport.Location = New System.Drawing.Point(216, 110)
        Me.cmdImport.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(75, 24)
        Me.cmdImport.TabIndex = 4
        Me.cmdImport.Text = "cmdImport"
        Me.cmdImport.UseVisualStyleBackColor = True
        '
        'cmdExport
        '
        Me.cmdExport.Location = New System.Drawing.Point(216, 80)
        Me.cmdExport.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdExport.Name = "cmdExport"
        Me.cmdExport.Size = New System.Drawing.Size(75, 24)
        Me.cmdExport.TabIndex = 3
        Me.cmdExport.Text = "cmdExport"
        Me.cmdExport.UseVisualStyleBackColor = True
        '
        'cmdDelete
        '
        Me.cmdDelete.Location = New System.Drawing.Point(216, 40)
        Me.cmdDelete.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(75, 24)
        Me.cmdDelete.TabIndex = 2
        Me.cmdDelete.Text = "cmdDelete"
        Me.cmdDelete.UseVisualStyleBackColor = True
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(216, 10)
        Me.cmdSave.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(75, 24)
        Me.cmdSave.TabIndex = 1
        Me.cmdSave.Text = "cmdSave"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'cmdSetDeafault
        '
        Me.cmdSetDeafault.Location = New System.Drawing.Point(8, 223)
        Me.cmdSetDeafault.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdSetDeafault.Name = "cmdSetDeafault"
        Me.cmdSetDeafault.Size = New System.Drawing.Size(75, 24)
        Me.cmdSetDeafault.TabIndex = 5
        Me.cmdSetDeafault.Text = "cmdSetDefault"
        Me.cmdSetDeafault.UseVisualStyleBackColor = True
        '
        'cmbTemplate
        '
        Me.cmbTemplate.BackColor = System.Drawing.SystemColors.Window
        Me.cmbTemplate.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbTemplate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.Simple
        Me.cmbTemplate.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbTemplate.Location = New System.Drawing.Point(8, 10)
        Me.cmbTemplate.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmbTemplate.Name = "cmbTemplate"
        Me.cmbTemplate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbTemplate.Size = New System.Drawing.Size(196, 184)
        Me.cmbTemplate.TabIndex = 0
        '
        'lblDefault
        '
        Me.lblDefault.BackColor = System.Drawing.Color.Transparent
        Me.lblDefault.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDefault.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDefault.Location = New System.Drawing.Point(15, 193)
        Me.lblDefault.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDefault.Name = "lblDefault"
        Me.lblDefault.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDefault.Size = New System.Drawing.Size(234, 20)
        Me.lblDefault.TabIndex = 8
        Me.lblDefault.Text = "lblDefault"
        '
        'frmTemplate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(301, 259)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdImport)
        Me.Controls.Add(Me.cmdExport)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.cmdSetDeafault)
        Me.Controls.Add(Me.cmbTemplate)
        Me.Controls.Add(Me.lblDefault)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(4, 28)
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTemplate"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
