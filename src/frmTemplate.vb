' Manages named export templates for the current object's type, each stored as a SAFMOPTION record
' whose Category is "ExpTmpl." plus the type name, with the template text kept in OptValue. Load
' opens the filtered record set tOB and fills the combo. Save, delete, import and export each find
' a record by Name through tOB and then call RefreshCombo, which requeries, rebuilds the list and
' re-runs EnableCommands. The caller sets Items and Counter before showing the form and reads
' Canceled and Items afterwards. A leading "*" in the combo marks the default template, and every
' handler strips it before use; Option Compare Text makes the string comparisons here ignore case.
Option Compare Text
Imports VB = Microsoft.VisualBasic
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Friend Class frmTemplate
	Inherits SAFIForm
	''' <summary>
	''' Read by the caller once the form closes: Cancel sets it True and OK sets it False.
	''' </summary>
	Public Canceled As Boolean
    ''' <summary>
    ''' Target language for translating the foreign table name in the import wrong-table message.
    ''' </summary>
    Public SAFLang As SAFLanguageEnum
    Private SAFObject As ISAFObject
    Public Property OB() As ISAFObject
        Get
            OB = SAFObject
        End Get
        Set(ByVal value As ISAFObject)
            SAFObject = value
        End Set
    End Property
	
	Private mServer As ISAFServer
	Private mTable As String
	
	''' <summary>
	''' Field layout owned by the caller: Save serializes it, and OK clears it or rebuilds it from
	''' the chosen template.
	''' </summary>
	Private mItems As DVItems
	
	Private mItem As DVItem
	
    ''' <summary>
    ''' Record set of this type's template rows, opened in Load; every handler moves its shared
    ''' cursor with Find, FirstRec or NextRec.
    ''' </summary>
    Private tOB As ISAFObject
    ''' <summary>
    ''' EnableCommands only allows Save while this is positive.
    ''' </summary>
    Private mCount As Integer
    Public Property Items() As DVItems
        Get
            Items = mItems
        End Get
        Set(ByVal value As DVItems)
            mItems = value
        End Set
    End Property
    Public Property Counter() As Integer
        Get
            Counter = mCount
        End Get
        Set(ByVal value As Integer)
            mCount = value
        End Set
    End Property
    ''' <summary>
    ''' Reacting to typed text as well as selection changes lets a brand-new name enable Save.
    ''' </summary>
    Private Sub cmbTemplate_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmbTemplate.TextChanged
        EnableCommands()
    End Sub
    Private Sub cmbTemplate_SelectedIndexChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmbTemplate.SelectedIndexChanged
        EnableCommands()
    End Sub
	
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Canceled = True
		Me.Close()
	End Sub
	
	Private Sub cmdDelete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDelete.Click
		
		Dim mbResult As SAFMsgBoxResult
		
		Dim mVal As String
		
		
		mVal = cmbTemplate.Text
		
		' Removes the default marker, so "*Monthly" becomes "Monthly".
		If VB.Left(mVal, 1) = "*" Then mVal = VB.Right(mVal, Len(mVal) - 1)
		
		
		' The built-in empty template has no record, so there is nothing to delete.
		If mVal = SStr(safStrings.str_EmptyTemplate) Then GoTo aSafExit
		
		On Error Resume Next
		
		' Single quotes are doubled for the filter literal, so Bob's becomes 'Bob''s'.
		If tOB.Find("Name='" & Replace(mVal, "'", "''") & "'", SAFFindDirectionEnum.SAFFindForward) Then
			' Records whose SAFINDEX starts with "SAF" are protected and are only reported, never
			' deleted.
			If VB.Left(tOB.Field("SAFINDEX"), 3) = "SAF" Then
				
				mCallback.MsgBox(1, SStr(safStrings.msg_SAFTmplDelete), SAFMsgBoxStyle.vbExclamation, "", "", 0)
				
			Else
				
				mbResult = mCallback.MsgBox(1, SStr(safStrings.msg_DeleteQuestion), SAFMsgBoxStyle.vbYesNo + SAFMsgBoxStyle.vbQuestion, "", "", 0)
				' A No leaves the record untouched; the list is still refreshed at aSafExit.
				If mbResult = SAFMsgBoxResult.vbNo Then GoTo aSafExit
				tOB.Delete()
				
			End If
		Else
			mCallback.MsgBox(1, SStr(safStrings.msg_DoesntExist), SAFMsgBoxStyle.vbExclamation, "", "", 0)
		End If
' Every path reaches this label, so the list is rebuilt even after a refusal.
aSafExit: 
		
		RefreshCombo()
	End Sub
	
	''' <summary>
	''' Writes the selected template's OptValue text to a user-chosen .ini file and remembers that
	''' folder for the next export.
	''' </summary>
	Private Sub cmdExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExport.Click
		
		Dim mFD As New clsFileDialog
		
		Dim mFile As String
		
		Dim mbResult As SAFMsgBoxResult
		
		Dim mTmpl As String
		
		Dim mOut As System.IO.StreamWriter = Nothing
		
		On Error GoTo aSafExit
		
		mTmpl = cmbTemplate.Text
		If VB.Left(mTmpl, 1) = "*" Then mTmpl = VB.Right(mTmpl, Len(mTmpl) - 1)
		
		mFD.Filter = "(*.ini)|*.ini"
		mFD.FileName = mTmpl & ".ini"
		mFD.InitDir = Settings.SettingsValue("ExpTmplInitDir", Nothing)
		
		mFD.ShowSave(Me)
		If mFD.DialogCanceled Then GoTo aSafExit
		
		mFile = mFD.FileName
        ' The last four characters of Filter are ".ini", so a name without that suffix gets it
        ' appended, e.g. "Sales" becomes "Sales.ini".
        If VB.Right(mFile, 4) = VB.Right(mFD.Filter, 4) Then
        Else
            mFile = mFile & VB.Right(mFD.Filter, 4)
        End If

        On Error Resume Next
        If System.IO.File.Exists(mFile) Then

            mbResult = mCallback.MsgBox(1, SStr(safStrings.msg_OverwriteFile), SAFMsgBoxStyle.vbYesNo + SAFMsgBoxStyle.vbQuestion, "", "", 0)
            If mbResult = SAFMsgBoxResult.vbNo Then GoTo aSafExit

        End If

        ' False opens the file for overwriting rather than appending.
        mOut = New System.IO.StreamWriter(mFile, False)
        If mOut Is Nothing Then GoTo aSafExit

        If tOB.Find("NAME='" & Replace(mTmpl, "'", "''") & "'", SAFFindDirectionEnum.SAFFindForward) Then

            'SAVE
            mOut.Write(tOB.Field("OPTVALUE"))
            mOut.Close()

            ' Keeps the text before the last backslash, so "C:\Exp\Sales.ini" stores "C:\Exp".
            Settings.SettingsValue("ExpTmplInitDir", Nothing) = VB.Left(mFD.FileName, InStrRev(mFD.FileName, "\", , CompareMethod.Text) - 1)
            mCallback.MsgBox(1, SStr(safStrings.msg_SAFTmplExported), SAFMsgBoxStyle.vbInformation, "", "", 0)

        End If

' Cleanup runs on every path; Resume Next absorbs a second Close or a Nothing writer.
aSafExit:

        On Error Resume Next

        mOut.Close()

        mOut = Nothing

    End Sub
	
	''' <summary>
	''' Reads a .ini template, checks it belongs to this table, asks for a name and saves it as a
	''' new or overwritten record.
	''' </summary>
	Private Sub cmdImport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdImport.Click
		
		Dim mFD As New clsFileDialog
		
		Dim mFile As String
		
		Dim mbResult As SAFMsgBoxResult
		
		Dim mTmpl As String
		
		Dim mParams As ISAFParams
		
		Dim mDVItem As DVItem
		
		Dim mDVItems As DVItems
		
        Dim mIn As System.IO.StreamReader = Nothing
        On Error GoTo aSafExit

        mFD.InitDir = Settings.SettingsValue("ImpTmplInitDir", Nothing)
        mFD.Filter = "(*.ini)|*.ini"

        mFD.ShowOpen(Me)
        If mFD.DialogCanceled Then GoTo aSafExit

        mFile = mFD.FileName
        ' Drops everything through the last backslash, then the ".ini" suffix: "C:\T\Sales.ini"
        ' gives "Sales".
        mTmpl = VB.Right(mFile, Len(mFile) - Len(VB.Left(mFile, InStrRev(mFile, "\", , CompareMethod.Text))))
        If VB.Right(mTmpl, 4) = ".ini" Then mTmpl = VB.Left(mTmpl, Len(mTmpl) - 4)

        On Error Resume Next

        If Not System.IO.File.Exists(mFile) Then GoTo aSafExit

        mIn = New System.IO.StreamReader(mFile)
        If mIn Is Nothing Then GoTo aSafExit

        mDVItems = New DVItems
        mDVItems.Clear()
        ' Parses the file into a DVItems tree, which must have a "Fields" section with a positive
        ' Count and a "General" section whose Table equals mTable.
        mDVItems.Create(mIn.ReadToEnd, False)

        mDVItem = Nothing
        mDVItem = mDVItems.Item("Fields")

        If mDVItem Is Nothing Then
            mCallback.MsgBox(1, SStr(safStrings.msg_InvalidTemplate), SAFMsgBoxStyle.vbExclamation, "", "", 0)
            GoTo aSafExit
        End If

        ' A missing Count makes ?. yield Nothing, and CInt of that is 0, so the file is treated as
        ' invalid.
        If CInt(mDVItem.SubItems.Item("Count")?.Value) > 0 Then

            mDVItem = Nothing
            mDVItem = mDVItems.Item("General")

            If mDVItem Is Nothing Then
                mCallback.MsgBox(1, SStr(safStrings.msg_InvalidTemplate), SAFMsgBoxStyle.vbExclamation, "", "", 0)
                GoTo aSafExit
            End If
            ' A template exported from another table is rejected, naming that table translated
            ' into SAFLang.
            If CStr(mDVItem.SubItems.Item("Table")?.Value) = mTable Then

                ' The name prompt is prefilled with the file name; cancelling it leaves without
                ' saving.
                mParams = mServer.newISAFParams()
                SAFServFunctions.ParamsValue(mParams, "Name") = mTmpl
                SAFServFunctions.ParamsValue(mParams, "Name", "MustExist") = True

                If mCallback.InputBox(1, mParams, 1, "") Then

                    ' Uses the same protection and overwrite-confirmation rules as Save.
                    If tOB.Find("Name='" & Replace(CStr(SAFServFunctions.ParamsValue(mParams, "Name")), "'", "''") & "'", SAFFindDirectionEnum.SAFFindForward) Then
                        If VB.Left(tOB.Field("SAFINDEX"), 3) = "SAF" Then

                            mCallback.MsgBox(1, SStr(safStrings.msg_SAFTmplOverwrite), SAFMsgBoxStyle.vbExclamation, "", "", 0)
                            GoTo aSafExit

                        Else

                            mbResult = mCallback.MsgBox(1, SStr(safStrings.msg_OverwriteTemplate), SAFMsgBoxStyle.vbYesNo + SAFMsgBoxStyle.vbQuestion, "", "", 0)
                            If mbResult = SAFMsgBoxResult.vbNo Then GoTo aSafExit

                            'SAVE
                            tOB.Field("Category") = "ExpTmpl." & mTable
                            tOB.Field("Name") = SAFServFunctions.ParamsValue(mParams, "Name")
                            ' Stores the re-serialized tree rather than the raw file text.
                            tOB.Field("OptValue") = mDVItems.ToString
                            tOB.Update()

                        End If

                    Else

                        tOB.AddNew()
                        'SAVE
                        tOB.Field("Category") = "ExpTmpl." & mTable
                        tOB.Field("Name") = SAFServFunctions.ParamsValue(mParams, "Name")
                        tOB.Field("OptValue") = mDVItems.ToString
                        tOB.Update()

                    End If

                    Settings.SettingsValue("ImpTmplInitDir", Nothing) = VB.Left(mFD.FileName, InStrRev(mFD.FileName, "\", , CompareMethod.Text) - 1)
                    RefreshCombo()

                Else

                    GoTo aSafExit

                End If

            Else

                mCallback.MsgBox(1, SStr(safStrings.msg_WrongTable, mServer.Translate(mDVItem.SubItems.Item("Table").Value, SAFLanguageEnum.SAFENU, SAFLang)), SAFMsgBoxStyle.vbExclamation, "", "", 0)
                GoTo aSafExit

            End If

        Else

            mCallback.MsgBox(1, SStr(safStrings.msg_InvalidTemplate), SAFMsgBoxStyle.vbExclamation, "", "", 0)
            GoTo aSafExit

        End If

aSafExit:

        ' Clears any error recorded before the jump so it does not remain in Err after cleanup.
        Err.Clear()

        On Error Resume Next

        mIn.Close()
        mDVItem = Nothing
        mDVItems = Nothing
        mIn = Nothing
        mParams = Nothing
        Exit Sub

    End Sub
	
	''' <summary>
	''' Rebuilds Items from the chosen template's OptValue, or empties it for the empty template,
	''' then closes with Canceled False.
	''' </summary>
	Private Sub CmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		
		On Error Resume Next
		Dim mVal As String
		
		mVal = cmbTemplate.Text
		If VB.Left(mVal, 1) = "*" Then mVal = VB.Right(mVal, Len(mVal) - 1)
		
		If mVal = SStr(safStrings.str_EmptyTemplate) Then
			
			Items.Clear()
			
		Else
			
			If tOB.Find("NAME='" & Replace(mVal, "'", "''") & "'", SAFFindDirectionEnum.SAFFindForward) Then
				
				Items.Clear()
				Items.Create(tOB.Field("Optvalue"), False)
				
			Else
				
				mCallback.MsgBox(1, SStr(safStrings.msg_DoesntExist), SAFMsgBoxStyle.vbExclamation, "", "", 0)
				' Leaving before Close keeps the form open so another name can be chosen.
				Exit Sub
				
			End If
			
		End If
		
aSafExit: 
		
		Canceled = False
		Me.Close()
		
	End Sub
	
	''' <summary>
	''' Saves Items under the typed name, creating a record for a new name and asking before
	''' overwriting an unprotected one.
	''' </summary>
	Private Sub cmdSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSave.Click
		
        On Error GoTo aSafExit
		Dim mbResult As SAFMsgBoxResult

		Dim mVal As String
		
		mVal = cmbTemplate.Text
		If VB.Left(mVal, 1) = "*" Then mVal = VB.Right(mVal, Len(mVal) - 1)
		
		If mVal = SStr(safStrings.str_EmptyTemplate) Then GoTo aSafExit
		
		If tOB.Find("Name='" & Replace(mVal, "'", "''") & "'", SAFFindDirectionEnum.SAFFindForward) Then
			If VB.Left(tOB.Field("SAFINDEX"), 3) = "SAF" Then
				
				mCallback.MsgBox(1, SStr(safStrings.msg_SAFTmplOverwrite), SAFMsgBoxStyle.vbExclamation, "", "", 0)
				GoTo aSafExit
				
			Else
				
				mbResult = mCallback.MsgBox(1, SStr(safStrings.msg_OverwriteTemplate), SAFMsgBoxStyle.vbYesNo + SAFMsgBoxStyle.vbQuestion, "", "", 0)
				If mbResult = SAFMsgBoxResult.vbNo Then GoTo aSafExit
				
			End If
			' The update path also rewrites Name, storing the marker-free value.
			tOB.Field("Category") = "ExpTmpl." & mTable
			tOB.Field("Name") = mVal
			tOB.Field("OptValue") = Items.ToString
			tOB.Update()
		Else
			tOB.AddNew()
			tOB.Field("Category") = "ExpTmpl." & mTable
			tOB.Field("Name") = mVal
			tOB.Field("OptValue") = Items.ToString
			tOB.Update()
		End If
		
		mCallback.MsgBox(1, SStr(safStrings.msg_SAFTmplSaved), SAFMsgBoxStyle.vbInformation, "", "", 0)
aSafExit: 
		
		RefreshCombo()
		
	End Sub
	
	
	Private Sub cmdSetDeafault_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetDeafault.Click
		Dim mVal As String
		mVal = cmbTemplate.Text
		If VB.Left(mVal, 1) = "*" Then mVal = VB.Right(mVal, Len(mVal) - 1)
		' The per-user default is keyed by table under a category chosen by export type (xls or
		' txt); mdlGlobal is updated too, so the refresh stars it at once.
		SAFObject.SAFConnect.SetUserOption(SAFObject.SAFConnect.UserID, "ExpTmpl." & If(mdlGlobal.eExportType = ExportType.eExcel, "xls", "txt"), mTable, mVal, True)
		mdlGlobal.mDefaultTemplate = mVal
		RefreshCombo()
	End Sub
	
    Private Sub frmTemplate_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        mServer = SAFObject.SAFConnect.Parent
        mTable = SAFObject.SAFType
        ' Loads only rows whose Category matches what Save and Import write, "ExpTmpl." plus the
        ' type.
        tOB = mServer.InitObject("SAFMOPTION", "", "Category='ExpTmpl." & mTable & "'", "", SAFRecordSetType.SAFRSTDefault)
        RefreshCombo()

    End Sub

	Private Sub frmTemplate_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		
		
	End Sub
	
	''' <summary>
	''' Rebuilds the combo from tOB, puts the empty template first and stars at most one default
	''' entry.
	''' </summary>
	Private Sub RefreshCombo()
		
		Dim mPrevIndex As Integer
		
		Dim mDefFound As Boolean
		
		On Error Resume Next
		' Requerying picks up records added, changed or deleted by the other handlers.
		tOB.Requery(True, False, False)
		
		' The old index is reused after rebuilding, or the last index if the list shrank: with
		' index 3 selected and three entries left, index 2 is selected.
		mPrevIndex = cmbTemplate.SelectedIndex
		cmbTemplate.Items.Clear()
		
		If mdlGlobal.mDefaultTemplate = SStr(safStrings.str_EmptyTemplate) Then
			cmbTemplate.Items.Add("*" & SStr(safStrings.str_EmptyTemplate))
			mDefFound = True
		Else
			cmbTemplate.Items.Add(SStr(safStrings.str_EmptyTemplate))
		End If
		
		tOB.FirstRec()
		
		' With no stored templates the selection is not restored, so only the empty entry is
		' listed and nothing is selected.
		If tOB.EOF Then
			GoTo aSafExit
		End If
		
		Do While Not tOB.EOF
			If CStr(tOB.Field("Name")) = mdlGlobal.mDefaultTemplate AndAlso Not mDefFound Then
				cmbTemplate.Items.Add("*" & CStr(tOB.Field("Name")))
				mDefFound = True
			Else
				cmbTemplate.Items.Add(tOB.Field("Name"))
			End If
			tOB.NextRec()
		Loop 
		If mPrevIndex < cmbTemplate.Items.Count Then
			cmbTemplate.SelectedIndex = mPrevIndex
		Else
			cmbTemplate.SelectedIndex = cmbTemplate.Items.Count - 1
		End If
aSafExit: 
		
		EnableCommands()
		cmbTemplate.Focus()
		
	End Sub
	
	''' <summary>
	''' Sets each button from the combo text, whether it matches a list entry, and Counter.
	''' </summary>
	Private Sub EnableCommands()
		On Error Resume Next
		
		Dim mVal As String
		
		mVal = cmbTemplate.Text
		If VB.Left(mVal, 1) = "*" Then mVal = VB.Right(mVal, Len(mVal) - 1)
		
		' An index of -1 means the text matches no entry, so only Save can be turned on, and only
		' for non-empty text with a positive Counter.
		If cmbTemplate.SelectedIndex = -1 Then
			
			cmdSetDeafault.Enabled = False
			cmdDelete.Enabled = False
			cmdExport.Enabled = False
			cmdOK.Enabled = False
			
			If mVal = "" Then
				cmdSave.Enabled = False
			Else
				If Counter > 0 Then
					cmdSave.Enabled = True
				End If
			End If
			
			
		Else
			
			' The empty template can be chosen or made default, but it cannot be saved, deleted or
			' exported.
			If mVal = SStr(safStrings.str_EmptyTemplate) Then
				cmdSave.Enabled = False
				cmdDelete.Enabled = False
				cmdExport.Enabled = False
				cmdSetDeafault.Enabled = True
				cmdOK.Enabled = True
				Exit Sub
			End If
			
			' A zero Counter means there are no fields to save.
			If Counter = 0 Then
				cmdSave.Enabled = False
			Else
				cmdSave.Enabled = True
			End If
			
			cmdSetDeafault.Enabled = True
			cmdDelete.Enabled = True
			cmdExport.Enabled = True
			cmdOK.Enabled = True
			
		End If
		
	End Sub
End Class
