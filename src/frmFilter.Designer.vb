<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFilter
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
	Public WithEvents txtFilter As System.Windows.Forms.TextBox
	Public WithEvents cmdOK As Mellaria.SAF.SAFCompNET.SAFIButton
	Public WithEvents cmdCancel As Mellaria.SAF.SAFCompNET.SAFIButton
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.txtFilter = New System.Windows.Forms.TextBox
		Me.cmdOK = New Mellaria.SAF.SAFCompNET.SAFIButton
		Me.cmdCancel = New Mellaria.SAF.SAFCompNET.SAFIButton
		Me.SuspendLayout()
		Me.txtFilter.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
		Me.txtFilter.Location = New System.Drawing.Point(8, 8)
		Me.txtFilter.Multiline = True
		Me.txtFilter.Name = "txtFilter"
		Me.txtFilter.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.txtFilter.Size = New System.Drawing.Size(376, 120)
		Me.txtFilter.TabIndex = 0
		Me.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		Me.cmdOK.Location = New System.Drawing.Point(228, 136)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.Size = New System.Drawing.Size(75, 24)
		Me.cmdOK.TabIndex = 1
		Me.cmdOK.Text = "cmdOK"
		Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		Me.cmdCancel.Location = New System.Drawing.Point(309, 136)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(75, 24)
		Me.cmdCancel.TabIndex = 2
		Me.cmdCancel.Text = "cmdCancel"
		Me.AcceptButton = Me.cmdOK
		Me.CancelButton = Me.cmdCancel
		Me.ClientSize = New System.Drawing.Size(392, 168)
		Me.Controls.Add(Me.txtFilter)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.cmdCancel)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmFilter"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region
End Class
