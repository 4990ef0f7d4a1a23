<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWizard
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
	Public WithEvents ctlExcel1 As ctlExcel
	Public WithEvents chkHeaderRows As System.Windows.Forms.CheckBox
	Public WithEvents cmdTemplate As Mellaria.SAF.SAFCompNET.SAFIButton
	Public WithEvents cmdFilter As Mellaria.SAF.SAFCompNET.SAFIButton
	Public WithEvents chkFilter As System.Windows.Forms.CheckBox
	Public WithEvents chkOpenFile As System.Windows.Forms.CheckBox
	Public WithEvents cmdCancel As Mellaria.SAF.SAFCompNET.SAFIButton
	Public WithEvents cmdExport As Mellaria.SAF.SAFCompNET.SAFIButton
	Public WithEvents chkCreateHeaderLine As System.Windows.Forms.CheckBox
	Public WithEvents chkCreateHeaderLineV As System.Windows.Forms.CheckBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.chkHeaderRows = New System.Windows.Forms.CheckBox
		Me.cmdTemplate = New Mellaria.SAF.SAFCompNET.SAFIButton
		Me.cmdFilter = New Mellaria.SAF.SAFCompNET.SAFIButton
		Me.chkFilter = New System.Windows.Forms.CheckBox
		Me.chkOpenFile = New System.Windows.Forms.CheckBox
		Me.cmdCancel = New Mellaria.SAF.SAFCompNET.SAFIButton
		Me.cmdExport = New Mellaria.SAF.SAFCompNET.SAFIButton
		Me.chkCreateHeaderLine = New System.Windows.Forms.CheckBox
		Me.chkCreateHeaderLineV = New System.Windows.Forms.CheckBox
		Me.ctlExcel1 = New ctlExcel
		Me.SuspendLayout()
		Me.chkHeaderRows.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.chkHeaderRows.Location = New System.Drawing.Point(16, 432)
		Me.chkHeaderRows.Margin = New System.Windows.Forms.Padding(2)
		Me.chkHeaderRows.Name = "chkHeaderRows"
		Me.chkHeaderRows.Size = New System.Drawing.Size(262, 19)
		Me.chkHeaderRows.TabIndex = 4
		Me.chkHeaderRows.Text = "chkHeaderRows"
		Me.cmdTemplate.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		Me.cmdTemplate.BackColor = System.Drawing.SystemColors.Control
		Me.cmdTemplate.Location = New System.Drawing.Point(373, 427)
		Me.cmdTemplate.Margin = New System.Windows.Forms.Padding(2)
		Me.cmdTemplate.Name = "cmdTemplate"
		Me.cmdTemplate.Size = New System.Drawing.Size(75, 24)
		Me.cmdTemplate.TabIndex = 6
		Me.cmdTemplate.Text = "cmdTemplate"
		Me.cmdTemplate.UseVisualStyleBackColor = True
		Me.cmdFilter.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.cmdFilter.BackColor = System.Drawing.SystemColors.Control
		Me.cmdFilter.Location = New System.Drawing.Point(282, 427)
		Me.cmdFilter.Margin = New System.Windows.Forms.Padding(2)
		Me.cmdFilter.Name = "cmdFilter"
		Me.cmdFilter.Size = New System.Drawing.Size(75, 24)
		Me.cmdFilter.TabIndex = 5
		Me.cmdFilter.Text = "Filter..."
		Me.cmdFilter.UseVisualStyleBackColor = True
		Me.chkFilter.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.chkFilter.Location = New System.Drawing.Point(150, 409)
		Me.chkFilter.Margin = New System.Windows.Forms.Padding(2)
		Me.chkFilter.Name = "chkFilter"
		Me.chkFilter.Size = New System.Drawing.Size(100, 19)
		Me.chkFilter.TabIndex = 3
		Me.chkFilter.Text = "chkFilter"
		Me.chkOpenFile.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.chkOpenFile.Location = New System.Drawing.Point(16, 409)
		Me.chkOpenFile.Margin = New System.Windows.Forms.Padding(2)
		Me.chkOpenFile.Name = "chkOpenFile"
		Me.chkOpenFile.Size = New System.Drawing.Size(106, 19)
		Me.chkOpenFile.TabIndex = 2
		Me.chkOpenFile.Text = "chkOpenFile"
		Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Location = New System.Drawing.Point(531, 427)
		Me.cmdCancel.Margin = New System.Windows.Forms.Padding(2)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(75, 24)
		Me.cmdCancel.TabIndex = 1
		Me.cmdCancel.Text = "cmdCancel"
		Me.cmdCancel.UseVisualStyleBackColor = True
		Me.cmdExport.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		Me.cmdExport.BackColor = System.Drawing.SystemColors.Control
		Me.cmdExport.Location = New System.Drawing.Point(452, 427)
		Me.cmdExport.Margin = New System.Windows.Forms.Padding(2)
		Me.cmdExport.Name = "cmdExport"
		Me.cmdExport.Size = New System.Drawing.Size(75, 24)
		Me.cmdExport.TabIndex = 0
		Me.cmdExport.Text = "cmdExport"
		Me.cmdExport.UseVisualStyleBackColor = True
		Me.chkCreateHeaderLine.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.chkCreateHeaderLine.Location = New System.Drawing.Point(316, 393)
		Me.chkCreateHeaderLine.Margin = New System.Windows.Forms.Padding(2)
		Me.chkCreateHeaderLine.Name = "chkCreateHeaderLine"
		Me.chkCreateHeaderLine.Size = New System.Drawing.Size(128, 19)
		Me.chkCreateHeaderLine.TabIndex = 8
		Me.chkCreateHeaderLine.Text = "chkCreateHeaderLine"
		Me.chkCreateHeaderLineV.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.chkCreateHeaderLineV.Location = New System.Drawing.Point(150, 432)
		Me.chkCreateHeaderLineV.Margin = New System.Windows.Forms.Padding(2)
		Me.chkCreateHeaderLineV.Name = "chkCreateHeaderLineV"
		Me.chkCreateHeaderLineV.Size = New System.Drawing.Size(128, 19)
		Me.chkCreateHeaderLineV.TabIndex = 9
		Me.chkCreateHeaderLineV.Text = "chkCreateHeaderLineV"
		Me.ctlExcel1.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
		Me.ctlExcel1.EmptyText = Nothing
		Me.ctlExcel1.Filter = Nothing
		Me.ctlExcel1.Flags = ctlExcel.enuFPickerFlags.efpNone
		Me.ctlExcel1.IsReport = False
		Me.ctlExcel1.Levels = 0
		Me.ctlExcel1.Location = New System.Drawing.Point(16, 20)
		Me.ctlExcel1.Margin = New System.Windows.Forms.Padding(2)
		Me.ctlExcel1.Name = "ctlExcel1"
		Me.ctlExcel1.selectFolders = False
		Me.ctlExcel1.Size = New System.Drawing.Size(590, 375)
		Me.ctlExcel1.TabIndex = 7
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(622, 462)
		Me.Controls.Add(Me.ctlExcel1)
		Me.Controls.Add(Me.chkHeaderRows)
		Me.Controls.Add(Me.cmdTemplate)
		Me.Controls.Add(Me.cmdFilter)
		Me.Controls.Add(Me.chkFilter)
		Me.Controls.Add(Me.chkOpenFile)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdExport)
		Me.Controls.Add(Me.chkCreateHeaderLine)
		Me.Controls.Add(Me.chkCreateHeaderLineV)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Location = New System.Drawing.Point(5, 29)
		Me.Margin = New System.Windows.Forms.Padding(2)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmWizard"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = " Excel Export"
		Me.ResumeLayout(False)
	End Sub
#End Region
End Class
