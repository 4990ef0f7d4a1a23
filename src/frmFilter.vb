Option Compare Text

Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' Custom filter dialog. OK keeps the text only when OB accepts it as its filter; OB's own filter is
''' put back either way. Canceled stays True unless OK closes the dialog.
''' </summary>
Friend Class frmFilter
	Inherits SAFIForm
	Public Canceled As Boolean = True
	Public OB As ISAFObject

	Private Sub frmFilter_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Me.Text = SStr(safStrings.str_chkUseFilter)
		cmdOK.Text = SStr(safStrings.str_cmdOK)
		cmdCancel.Text = SStr(safStrings.str_cmdCancel)
	End Sub

	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		Dim sOldFilter As String
		Dim bValid As Boolean

		sOldFilter = OB.Filter
		On Error Resume Next
		OB.Filter = txtFilter.Text
		bValid = (Err.Number = 0)
		OB.Filter = sOldFilter
		On Error GoTo 0

		If Not bValid Then
			mCallback.MsgBox(1, SStr(safStrings.msg_InvalidFilter), SAFMsgBoxStyle.vbExclamation, "", "", 0)
			Exit Sub
		End If
		Canceled = False
		Me.Close()
	End Sub

	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Canceled = True
		Me.Close()
	End Sub
End Class
