<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlExcel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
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
    Friend WithEvents lvwList As System.Windows.Forms.ListView
    Friend WithEvents cmdLisa As SAFCompNET.SAFIButton
    Friend WithEvents cmdKustuta As SAFCompNET.SAFIButton
    Friend WithEvents treeStruc As System.Windows.Forms.TreeView
    Friend WithEvents XPUp As SAFCompNET.SAFIButton
    Friend WithEvents cmdEdit As SAFCompNET.SAFIButton
    Friend WithEvents ImgList As System.Windows.Forms.ImageList
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlExcel))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lvwList = New System.Windows.Forms.ListView()
        Me.cmdLisa = New SAFCompNET.SAFIButton()
        Me.cmdKustuta = New SAFCompNET.SAFIButton()
        Me.treeStruc = New System.Windows.Forms.TreeView()
        Me.ImgList = New System.Windows.Forms.ImageList(Me.components)
        Me.XPUp = New SAFCompNET.SAFIButton()
        Me.cmdEdit = New SAFCompNET.SAFIButton()
        Me.XPDown = New SAFCompNET.SAFIButton()
        Me.SuspendLayout()
        '
        'lvwList
        '
        Me.lvwList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwList.Location = New System.Drawing.Point(352, 0)
        Me.lvwList.Margin = New System.Windows.Forms.Padding(2)
        Me.lvwList.Name = "lvwList"
        Me.lvwList.Size = New System.Drawing.Size(250, 310)
        Me.lvwList.TabIndex = 8
        Me.lvwList.UseCompatibleStateImageBehavior = False
        '
        'cmdLisa
        '
        Me.cmdLisa.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdLisa.BackColor = System.Drawing.SystemColors.Control
        Me.cmdLisa.Location = New System.Drawing.Point(262, 252)
        Me.cmdLisa.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdLisa.Name = "cmdLisa"
        Me.cmdLisa.Size = New System.Drawing.Size(80, 24)
        Me.cmdLisa.TabIndex = 2
        Me.cmdLisa.Text = "cmdLisa"
        Me.cmdLisa.UseVisualStyleBackColor = True
        '
        'cmdKustuta
        '
        Me.cmdKustuta.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdKustuta.BackColor = System.Drawing.SystemColors.Control
        Me.cmdKustuta.Location = New System.Drawing.Point(262, 280)
        Me.cmdKustuta.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdKustuta.Name = "cmdKustuta"
        Me.cmdKustuta.Size = New System.Drawing.Size(80, 24)
        Me.cmdKustuta.TabIndex = 3
        Me.cmdKustuta.Text = "cmdKustuta"
        Me.cmdKustuta.UseVisualStyleBackColor = True
        '
        'treeStruc
        '
        Me.treeStruc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.treeStruc.ImageIndex = 0
        Me.treeStruc.ImageList = Me.ImgList
        Me.treeStruc.Location = New System.Drawing.Point(0, 0)
        Me.treeStruc.Margin = New System.Windows.Forms.Padding(2)
        Me.treeStruc.Name = "treeStruc"
        Me.treeStruc.SelectedImageIndex = 0
        Me.treeStruc.Size = New System.Drawing.Size(250, 310)
        Me.treeStruc.TabIndex = 0
        '
        'ImgList
        '
        Me.ImgList.ImageStream = CType(resources.GetObject("ImgList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgList.TransparentColor = System.Drawing.Color.Magenta
        Me.ImgList.Images.SetKeyName(0, "cf")
        Me.ImgList.Images.SetKeyName(1, "cfs")
        Me.ImgList.Images.SetKeyName(2, "of")
        Me.ImgList.Images.SetKeyName(3, "ofs")
        Me.ImgList.Images.SetKeyName(4, "item")
        Me.ImgList.Images.SetKeyName(5, "cmdDown")
        Me.ImgList.Images.SetKeyName(6, "cmdUp")
        '
        'XPUp
        '
        Me.XPUp.AutoSize = True
        Me.XPUp.BackColor = System.Drawing.SystemColors.Control
        Me.XPUp.ImageIndex = 6
        Me.XPUp.ImageList = Me.ImgList
        Me.XPUp.Location = New System.Drawing.Point(315, 0)
        Me.XPUp.Margin = New System.Windows.Forms.Padding(2)
        Me.XPUp.Name = "XPUp"
        Me.XPUp.Size = New System.Drawing.Size(24, 24)
        Me.XPUp.TabIndex = 7
        Me.XPUp.UseVisualStyleBackColor = True
        '
        'cmdEdit
        '
        Me.cmdEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdEdit.BackColor = System.Drawing.SystemColors.Control
        Me.cmdEdit.Location = New System.Drawing.Point(262, 224)
        Me.cmdEdit.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(80, 24)
        Me.cmdEdit.TabIndex = 1
        Me.cmdEdit.Text = "cmdEdit"
        Me.cmdEdit.UseVisualStyleBackColor = True
        '
        'XPDown
        '
        Me.XPDown.AutoSize = True
        Me.XPDown.BackColor = System.Drawing.SystemColors.Control
        Me.XPDown.ImageIndex = 5
        Me.XPDown.ImageList = Me.ImgList
        Me.XPDown.Location = New System.Drawing.Point(315, 30)
        Me.XPDown.Margin = New System.Windows.Forms.Padding(2)
        Me.XPDown.Name = "XPDown"
        Me.XPDown.Size = New System.Drawing.Size(24, 24)
        Me.XPDown.TabIndex = 4
        Me.XPDown.UseVisualStyleBackColor = True
        '
        'ctlExcel
        '
        Me.Controls.Add(Me.lvwList)
        Me.Controls.Add(Me.XPDown)
        Me.Controls.Add(Me.cmdLisa)
        Me.Controls.Add(Me.cmdKustuta)
        Me.Controls.Add(Me.treeStruc)
        Me.Controls.Add(Me.XPUp)
        Me.Controls.Add(Me.cmdEdit)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "ctlExcel"
        Me.Size = New System.Drawing.Size(602, 310)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents XPDown As SAFCompNET.SAFIButton
End Class
