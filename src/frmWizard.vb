' Runs a dialog that sets up an export of ctlExcel1's field list, with header-line and filter
' options, and remembers its size, position and two column widths in Settings. Templates move as
' DVItems in one shape: a "Fields" item holding Count and F1..Fn, one item per field with Name,
' Value and Format, and a "General" item with the options. CreateTemplate packs that shape, and
' cmdTemplate_Click and LoadTemplate unpack it back into the list and checkboxes. OB must be set
' before either template path runs, since both read SAFObject.
Option Compare Text

Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.VB6Helper

Friend Class frmWizard
	Inherits SAFIForm
	''' <summary>
	''' Set True each time the dialog is shown, by Cancel and by Export when the field list is
	''' empty. Set False only by a successful Export, so the close box cancels too.
	''' </summary>
	Public Canceled As Boolean
	
	Dim fFilter As frmFilter
	Dim mFilter As String
	Dim isRpt As Boolean
	''' <summary>
	''' Backing field for OB; supplies the type name for template categories and the connection used
	''' to load them.
	''' </summary>
	Dim SAFObject As ISAFObject
	
	Dim fTemplate As frmTemplate
	''' <summary>
	''' Shared by CreateTemplate, cmdTemplate_Click and LoadTemplate, so each of them replaces its
	''' contents before use; mItem is reused as a cursor over its entries.
	''' </summary>
	Dim mItems As DVItems
	Dim mItem As DVItem
	Dim mType, mSeparator As String
	Dim mQMarks As String
	Dim bFirstTime As Boolean

	Protected Overrides Sub OnLoad(ByVal e As EventArgs)
		MyBase.OnLoad(e)

		' The designed size becomes the floor, so a smaller saved size restored by Initialize is
		' held at the design size.
		MinimumSize = Size

        Initialize()
	End Sub

	Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
		If Visible Then Canceled = True
		MyBase.OnVisibleChanged(e)
	End Sub

    ''' <summary>
    ''' The two header options exclude each other: ticking either clears the other, and both may be
    ''' left clear.
    ''' </summary>
    Private Sub chkCreateHeaderLine_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkCreateHeaderLine.Click
        If chkCreateHeaderLine.Checked Then
            chkCreateHeaderLineV.Checked = False
        End If
    End Sub

	Private Sub chkCreateHeaderLineV_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkCreateHeaderLineV.Click
		If chkCreateHeaderLineV.Checked Then
			chkCreateHeaderLine.Checked = False
		End If
	End Sub
	
	Private Sub chkFilter_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkFilter.Click
		' The filter can only be edited while the checkbox is ticked. Load sets the button the same
		' way.
		cmdFilter.Enabled = chkFilter.Checked
	End Sub
	
	Private Sub cmdFilter_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFilter.Click
		' A new filter dialog is made each time and seeded with the current filter, which is
		' replaced only when that dialog is not canceled.
		fFilter = New frmFilter
		With fFilter
			.OB = Me.OB
			.cmdCancel.Text = SStr(safStrings.str_cmdCancel)
			.txtFilter.Text = mFilter
			.ShowDialog()
			If Not .Canceled Then
				mFilter = .txtFilter.Text
			End If
			.Dispose()
		End With
		fFilter = Nothing
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		
		Canceled = True
		
		Me.Close()
		
	End Sub
	
	Private Sub cmdExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExport.Click
		
		' With no fields in the list, Export keeps the dialog open instead of closing.
		If ctlExcel1.Count = 0 Then
			Canceled = True
		Else
			Canceled = False
			Me.Close()
		End If
		
	End Sub
	
	Private Sub cmdTemplate_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdTemplate.Click
' Any failed lookup below, such as a missing key in the returned items, is skipped and the
' remaining steps still run, so a partial template is applied as far as it goes.
On Error Resume Next

		Dim iCount As Integer
        Dim i As Integer
		Dim mItem1 As DVItem
		
        fTemplate = New frmTemplate
		With fTemplate
			.OB = SAFObject
			.Counter = ctlExcel1.Count
			.SAFLang = ctlExcel1.SAFLang
			.cmdCancel.Text = SStr(safStrings.str_cmdCancel)
			.cmdDelete.Text = SStr(safStrings.str_cmdDelete)
			.cmdExport.Text = SStr(safStrings.str_cmdExport)
			.cmdImport.Text = SStr(safStrings.str_cmdImport)
			.lblDefault.Text = SStr(safStrings.str_DefaultTemplate)
			.cmdOK.Text = SStr(safStrings.str_cmdOK)
			.cmdSave.Text = SStr(safStrings.str_cmdSave)
			.cmdSetDeafault.Text = SStr(safStrings.str_cmdSetDefault)
			.Text = SStr(safStrings.str_Templates)
			
			' Loads the current list and options into the template dialog first, so it has
			' something to save.
			CreateTemplate()
			
			.ShowDialog()
			
			If Not .Canceled Then
				
				ctlExcel1.ClearList()
				
				mItems = fTemplate.Items
				mItem = mItems.Item("Fields")
				
				' Example: Count 3 with no "F2" item adds the second row with only the field from
				' Fields.F2 and blank Name, Value and Format.
				iCount = mItem.SubItems.Item("Count").Value
				For i = 1 To iCount
					mItem1 = mItems.Item("F" & i)
					If mItem1 Is Nothing Then
						ctlExcel1.AddToList(mItem.SubItems.Item("F" & i).Value, "", "", "")
					Else
						ctlExcel1.AddToList(mItem.SubItems.Item("F" & i).Value, mItem1.SubItems.Item("Name").Value, mItem1.SubItems.Item("Value").Value, mItem1.SubItems.Item("Format").Value)
					End If
				Next i
				
				mItem = mItems.Item("General")
				Me.Separator = mItem.SubItems.Item("Separator").Value
				Me.QMarks = mItem.SubItems.Item("Qmarks").Value
                chkHeaderRows.Checked = mItem.SubItems.Item("HeaderRows").Value
                chkCreateHeaderLine.Checked = mItem.SubItems.Item("CreateHeaderLine").Value
                chkCreateHeaderLineV.Checked = mItem.SubItems.Item("CreateHeaderLineV").Value
                ' Cleared first so that, if the Filter lookup fails under Resume Next, the old
                ' filter does not carry over.
                Filter = ""
                Filter = mItem.SubItems.Item("Filter").Value
                If Filter = "" Then
                    chkFilter.Checked = False
                Else
                    chkFilter.Checked = True
                End If
                ' Setting Checked in code does not raise Click, so the handler is called directly
                ' to bring cmdFilter.Enabled in line with the new state.
                chkFilter_Click(chkFilter, New System.EventArgs())
            End If
        End With
        fTemplate.Close()
        fTemplate = Nothing


    End Sub
	
	Private Sub frmWizard_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
		
		If bFirstTime Then
			cmdExport.Focus()
			bFirstTime = False
		End If
		
	End Sub

	Private Sub frmWizard_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
        With Me
            .chkFilter.Text = SStr(safStrings.str_chkUseFilter)
            .cmdCancel.Text = SStr(safStrings.str_cmdCancel)
            .cmdExport.Text = SStr(safStrings.str_cmdExport)
            .chkCreateHeaderLine.Text = SStr(safStrings.str_chkCreateHeaderLine)
			.chkCreateHeaderLineV.Text = SStr(safStrings.str_chkCreateHeaderLineContents)
			' eExportType picks the wording of the open-file checkbox: an Excel table or a text
			' export.
			If eExportType = ExportType.eExcel Then
				.chkOpenFile.Text = SStr(safStrings.str_ShowExcelTable)
			Else
				.chkOpenFile.Text = SStr(safStrings.str_TextExport)
			End If
			.cmdTemplate.Text = SStr(safStrings.str_cmdTemplates)
			.chkHeaderRows.Text = SStr(safStrings.str_chkHeaderRows)
			.cmdFilter.Enabled = .chkFilter.Checked
		End With
		
		' A double quote is the default quote mark unless QMarks was set before the form loaded.
		If mQMarks = "" Then mQMarks = """"
		
	End Sub
	
	Public Sub Initialize()
On Error Resume Next
		
		' Both header checkboxes are moved onto the row of chkHeaderRows: the first to its exact
		' spot, the second to chkFilter's column.
		chkCreateHeaderLine.Location = New System.Drawing.Point(chkHeaderRows.Left, chkHeaderRows.Top)
		chkCreateHeaderLineV.Location = New System.Drawing.Point(chkFilter.Left, chkHeaderRows.Top)
		
		' Settings hold twips. Each default is the current value converted to twips, so a missing
		' key leaves the form where the designer put it after the round trip back to pixels.
		Me.Left = VB6Helper.VB6Helper.VB6TwipsToPixelsX(CInt(Settings.SettingsValue("ExcelExpLeft", CStr(VB6Helper.VB6Helper.VB6PixelsToTwipsX(Me.Left)))))
		Me.Top = VB6Helper.VB6Helper.VB6TwipsToPixelsY(CInt(Settings.SettingsValue("ExcelExpTop", CStr(VB6Helper.VB6Helper.VB6PixelsToTwipsY(Me.Top)))))
		Me.Height = VB6Helper.VB6Helper.VB6TwipsToPixelsY(CInt(Settings.SettingsValue("ExcelExpHeight", CStr(VB6Helper.VB6Helper.VB6PixelsToTwipsY(Me.Height)))))
		Me.Width = VB6Helper.VB6Helper.VB6TwipsToPixelsX(CInt(Settings.SettingsValue("ExcelExpWidth", CStr(VB6Helper.VB6Helper.VB6PixelsToTwipsX(Me.Width)))))
		
		' Zero, which is also the default for a missing key, means no width was saved and the
		' column keeps its designed size.
		If CInt(Settings.SettingsValue("ExcelExpCol1Width", 0)) <> 0 Then
			ctlExcel1.SetListColumnSize(1, CInt(Settings.SettingsValue("ExcelExpCol1Width")))
		End If
		
		If CInt(Settings.SettingsValue("ExcelExpCol2Width", 0)) <> 0 Then
			ctlExcel1.SetListColumnSize(2, CInt(Settings.SettingsValue("ExcelExpCol2Width")))
		End If
		
	End Sub

    Private Sub frmWizard_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
On Error Resume Next
		
		' Stored in twips to match what Initialize reads back.
		Settings.SettingsValue("ExcelExpLeft") = CStr(VB6Helper.VB6Helper.VB6PixelsToTwipsX(Me.Left))
		Settings.SettingsValue("ExcelExpTop") = CStr(VB6Helper.VB6Helper.VB6PixelsToTwipsY(Me.Top))
		Settings.SettingsValue("ExcelExpHeight") = CStr(VB6Helper.VB6Helper.VB6PixelsToTwipsY(Me.Height))
		Settings.SettingsValue("ExcelExpWidth") = CStr(VB6Helper.VB6Helper.VB6PixelsToTwipsX(Me.Width))
		
		Settings.SettingsValue("ExcelExpCol1Width") = CStr(ctlExcel1.GetListColumnsSize(1))
		Settings.SettingsValue("ExcelExpCol2Width") = CStr(ctlExcel1.GetListColumnsSize(2))
		
		If Me.Visible Then
			cmdExport.Focus()
			bFirstTime = False
		End If
		
	End Sub
	
	Public Property Filter() As String
		Get
			Filter = mFilter
		End Get
		Set(ByVal Value As String)
			mFilter = Value
		End Set
	End Property
	
	Public Property IsReport() As Boolean
		Get
			IsReport = isRpt
		End Get
		Set(ByVal Value As Boolean)
			isRpt = Value
		End Set
	End Property
	
	Public Property OB() As ISAFObject
		Get
			OB = SAFObject
		End Get
		Set(ByVal Value As ISAFObject)
			SAFObject = Value
		End Set
	End Property
	
	Public Property ExpType() As String
		Get
			ExpType = mType
		End Get
		Set(ByVal Value As String)
			mType = Value
		End Set
	End Property
	
	Public Property Separator() As String
		Get
			Separator = mSeparator
		End Get
		Set(ByVal Value As String)
			mSeparator = Value
		End Set
	End Property
	
	Public Property QMarks() As String
		Get
			QMarks = mQMarks
		End Get
		Set(ByVal Value As String)
			mQMarks = Value
		End Set
	End Property
	
	''' <summary>
	''' Shows the filter controls; nothing else in this form makes them visible.
	''' </summary>
	Public Sub EnableFilter()
		chkFilter.Visible = True
		cmdFilter.Visible = True
	End Sub
	
	Private Sub CreateTemplate()
On Error Resume Next
		
		Dim mIt As DVItem
		Dim iCount As Integer
		
		fTemplate.Counter = ctlExcel1.Count
		mItems = New DVItems
		
		' With an empty list, the template dialog gets an empty item set with neither "Fields" nor
		' "General".
		If ctlExcel1.Count = 0 Then
			GoTo nxt
		End If
		
		mItem = mItems.Add("Fields")
		mItem.SubItems.Add("Count", ctlExcel1.Count)
		For iCount = 1 To ctlExcel1.Count
			' Keys count from 1 while the list counts from 0, so F1 holds row 0.
			mItem.SubItems.Add("F" & iCount, ctlExcel1(iCount - 1))
			mIt = mItems.Add("F" & iCount)
			mIt.SubItems.Add("Name", ctlExcel1.ListItem(iCount - 1, 0))
			mIt.SubItems.Add("Value", ctlExcel1.ListItem(iCount - 1, 1))
			mIt.SubItems.Add("Format", ctlExcel1.ListItem(iCount - 1, 2))
		Next iCount
		
		mItem = mItems.Add("General")
		' Table records the object's type, the same value LoadTemplate uses to build the category.
		mItem.SubItems.Add("Table", SAFObject.SAFType)
		mItem.SubItems.Add("Filter", mFilter)
		' The template always stores a semicolon and a double quote here, not the current
		' Separator and QMarks values.
		mItem.SubItems.Add("Separator", ";")
		mItem.SubItems.Add("QMarks", """")
		' Checkbox states are stored as "1" or "0".
		mItem.SubItems.Add("HeaderRows", CStr(If(chkHeaderRows.Checked, 1, 0)))
		mItem.SubItems.Add("CreateHeaderLine", CStr(If(chkCreateHeaderLine.Checked, 1, 0)))
		mItem.SubItems.Add("CreateHeaderLineV", CStr(If(chkCreateHeaderLineV.Checked, 1, 0)))
		
nxt: 
		fTemplate.Items = mItems
		
	End Sub
	
	''' <summary>
	''' Returns False when templates exist for this type but none has this Name, or when they
	''' cannot be read. It returns True, with nothing changed, when the category has no rows.
	''' </summary>
	Public Function LoadTemplate(ByRef Name As String) As Boolean
On Error Resume Next
		
        Dim objConnect As ISAFServer
		Dim rs As ISAFObject
		Dim iCount As Integer
        Dim i As Integer
		Dim mItem1 As DVItem
		
		' The server is reached through the parent of the object's connection.
		objConnect = SAFObject.SAFConnect.Parent
		
		' Reads the option rows whose CATEGORY is "ExpTmpl." followed by the object's type; for a
		' type named X the category is 'ExpTmpl.X'.
		rs = objConnect.InitObject("SAFMOPTION", "", "CATEGORY='ExpTmpl." & SAFObject.SAFType & "'", "", SAFRecordSetType.SAFCliRecordSet)
		' Under Resume Next a failed InitObject leaves rs as Nothing, which is reported as False.
		If rs Is Nothing Then GoTo nxt
		
		If Not rs.EOF Then
			
			' Searches downward for the row whose Name matches. Its OPTVALUE holds the template
			' text that mItems.Create parses into the same shape CreateTemplate builds.
			If rs.Find("Name='" & Name & "'", SAFFindDirectionEnum.Safdown) Then
				
				If mItems Is Nothing Then
					mItems = New DVItems
				End If
				mItems.Clear()
				mItems.Create(rs.Field("OPTVALUE"))
				
				mItem = mItems.Item("Fields")
				
				iCount = mItem.SubItems.Item("Count").Value
				' The list is cleared only once a matching row exists, so a missing template
				' leaves the current fields in place.
				ctlExcel1.ClearList()
				For i = 1 To iCount
					mItem1 = mItems.Item("F" & i)
					If mItem1 Is Nothing Then
						ctlExcel1.AddToList(mItem.SubItems.Item("F" & i).Value, "", "", "")
					Else
						ctlExcel1.AddToList(mItem.SubItems.Item("F" & i).Value, mItem1.SubItems.Item("Name").Value, mItem1.SubItems.Item("Value").Value, mItem1.SubItems.Item("Format").Value)
					End If
				Next i
				
				mItem = mItems.Item("General")
				Me.Separator = mItem.SubItems.Item("Separator").Value
				Me.QMarks = mItem.SubItems.Item("Qmarks").Value
				chkHeaderRows.Checked = mItem.SubItems.Item("HeaderRows").Value
				chkCreateHeaderLine.Checked = mItem.SubItems.Item("CreateHeaderLine").Value
				chkCreateHeaderLineV.Checked = mItem.SubItems.Item("CreateHeaderLineV").Value
				' Cleared first so a missing Filter entry leaves no filter rather than the
				' previous one.
				Filter = ""
				Filter = mItem.SubItems.Item("Filter").Value
				If Filter = "" Then
					chkFilter.Checked = False
				Else
					chkFilter.Checked = True
				End If
				' Called directly because setting Checked in code does not raise Click, so
				' cmdFilter.Enabled follows the loaded filter.
				chkFilter_Click(chkFilter, New System.EventArgs())
				
			Else
                GoTo nxt
			End If
			
		End If
		
		' Also reached when the category has no rows, with nothing changed.
		LoadTemplate = True
		Exit Function
nxt: 
		LoadTemplate = False
		
	End Function
	
End Class
