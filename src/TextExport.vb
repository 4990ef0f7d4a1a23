' Exports the records of a SAF object to a delimited text file for a plug-in host; the import side
' of the interface returns nothing. ExportData builds a dialog recordset and row objects, then
' shows the wizard form repeatedly until the user cancels or the chosen columns yield a working
' SQL query. It then writes each result row to the output file, with CheckValues turning each
' value into text. The query comes from a ",,"-joined field list, optionally wrapped in
' Filter(...), sent to the row object's ParseFields command. The returned expressions are aliased
' F0..Fn and ordered by column position. Instance fields such as Separator, QMarks, intFileNum and
' the object references are set during one export and released at its end.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.ServFunctions

Public Class TextExport : Implements ISAFImportExportNET

    ''' <summary>
    ''' Parameter set returned through the Properties interface member; New fills it with FileMask,
    ''' Mode and ErrResponse defaults, and SetOptions and ExportData read or overwrite entries in
    ''' it.
    ''' </summary>
    Private me_Properties As ISAFParams
    ''' <summary>
    ''' Column-list control of the wizard form; its rows hold the exported columns, with index 0 the
    ''' caption, 1 the field expression and 2 an optional format.
    ''' </summary>
    Private uc As ctlExcel

    ''' <summary>
    ''' File number from FreeFile, used by FileOpen, PrintLine and FileClose for the output file.
    ''' </summary>
    Private intFileNum As Integer
    Private TempFile As String
    Const TEMPFILECONST As String = "SAFTextTemp"

Const efpLinkMask As ctlExcel.enuFPickerFlags = &H7000

Dim mFlags As ctlExcel.enuFPickerFlags

Dim TickCount As Integer
''' <summary>
''' Field delimiter placed between values and header captions; ExportData resets it to ";" and the
''' wizard may replace it.
''' </summary>
Dim Separator As String
''' <summary>
''' Quote string that CheckValues wraps around string values; it changes only when the wizard
''' supplies a non-empty value.
''' </summary>
Dim QMarks As String

Public me_SAFObject As ISAFObject
Public RowObject As ISAFObject
Public RObject As ISAFObject

#Region "Interface implementation"

    Private WriteOnly Property ISAFImportExportNET_Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private Property ISAFImportExportNET_Properties As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Return me_Properties
        End Get
        Set(value As ISAFParams)
            me_Properties = value
        End Set
    End Property

    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Dim ExportText As String
        Dim PrintCount As Integer

        Dim s As String = ""
        Dim t As String = ""
        Dim v As String = ""
        Dim azsort As String
        Dim lSortOrd As Dictionary(Of String, Integer) = Nothing

        Dim mSQL As String = ""
        Dim RowOrder As String
        Dim ROrder As String = ""
        Dim RRowOrder As String = ""

        Dim FieldMax As Integer
        Dim RowCn As Integer
        Dim isRowSum As Boolean
        Dim isRObjectField As Boolean
        Dim isBQLISTROW As Boolean
        Dim DialogRecordSet As Boolean
        Dim SLoadDefault As Boolean

        Dim HasArgument As Boolean
        Dim HasCondition As Boolean
        Dim HasField As Boolean

        Dim CreateHeaderLine As Boolean
        Dim CreateHeaderLineV As Boolean
        Dim OverFlow As Boolean
        Dim FilterFailed As Boolean
        Dim FileBusy As Boolean

        Dim RowValue As Object
        Dim sSourceValue As String

        Dim wFrm As frmWizard = Nothing
        Dim i1 As Integer

        Dim TempRowObject As ISAFObject = Nothing

        Dim a() As String
        Dim a1() As String
        Dim ColumnText As String
        Dim sText As String
        Dim ExportLine As String
        Dim RowLine As String
        Dim sTableName As String
        Dim groupby As String
        Dim ke As String
        Dim minKey As Integer
        Dim msgResult As SAFMsgBoxResult
        Dim oSAFParams As ISAFParams
        Dim oServer As ISAFServer
        Dim SearchStr As String
        Dim sOldFilter As String
        Dim SBEproxy As SAFSBEproxy
        Dim oDataObject As ISAFObject
        Dim eRecordSet As ISAFObject

        Dim sortField As String
        Dim percperrec As Double
        Dim percnumber As Integer
        Dim ErrNumber As Integer

        ISAFImportExportNET_ExportData = Nothing
        mRObjectType = ""
        mRowObjectType = ""
        tmpFilter = ""
        mDefaultTemplate = ""

        On Error GoTo Err_handler
        eExportType = ExportType.eText

        ' Statement types are flagged here; SAFType comparisons ignore case because of Option
        ' Compare Text.
        If SAFObject.SAFType = "BPSTATEMENT" Or SAFObject.SAFType = "WPSTATEMENT" Then
            isBPSTATEMENT = True
        End If

        SBEproxy = SAFServFunctions.ParamsValue(me_Properties, "SBEProxy")

        me_Selection = Selection

        me_FileName = FileName

        oServer = SAFObject.SAFConnect.Parent
        intFileNum = FreeFile()
        me_SAFObject = SAFObject

        Settings.User = SAFObject.SAFConnect.SAFUser.Name
        Separator = ";"
        ' SetFilter runs on the caller's object, and the object is then rebuilt as a dialog
        ' recordset of the same type and order, using the tmpFilter it produced.
        SetFilter(me_SAFObject)
        me_SAFObject = Nothing
        me_SAFObject = oServer.InitObject(SAFObject.SAFType, SAFObject.Order, tmpFilter, "", SAFRecordSetType.SAFDialogRecordset)

        InitTempFile()
        ' A fixed temporary name is cleared before the export starts and deleted again in the
        ' Exit_Now cleanup.
        TempFile = TempPath & TEMPFILECONST & ".txt"
        If IO.File.Exists(TempFile) Then
            IO.File.Delete(TempFile)
        End If

        On Error GoTo Err_handler
        SetFileName()

        InitRowObject(me_SAFObject, RowObject, RObject)

        ' Order lookups below may fail on missing fields or proxy objects; Resume Next leaves the
        ' affected order string empty, so that level adds no sort keys.
        On Error Resume Next

        RowOrder = SAFObject.Order
        ' When rows come from a different object type, the parent's order does not apply. The row
        ' order is then taken from the proxy's data object if one exists, otherwise from the
        ' parent's sub-object field.
        If SAFObject.SAFType <> RowObject.SAFType Then
            RowOrder = ""
            If SBEproxy.DataObject(mRowObjectType) Is Nothing Then
                ROrder = CType(SAFObject.Field(mRowObjectType), ISAFObject).Order
            Else
                oDataObject = SBEproxy.DataObject(mRowObjectType)
                ROrder = oDataObject.Order
            End If
        End If

        ' The report-object order is resolved the same way, but one level deeper when row and
        ' parent types differ. It is read through the row sub-object's field.
        If Not RObject Is Nothing Then
            If SAFObject.SAFType <> RowObject.SAFType Then
                If SBEproxy.DataObject(mRObjectType) Is Nothing Then
                    RRowOrder = CType(CType(SAFObject.Field(mRowObjectType), ISAFObject).Field(mRObjectType), ISAFObject).Order
                Else
                    oDataObject = SBEproxy.DataObject(mRObjectType)
                    RRowOrder = oDataObject.Order
                End If
            Else
                If SBEproxy.DataObject(mRObjectType) Is Nothing Then
                    RRowOrder = CType(SAFObject.Field(mRObjectType), ISAFObject).Order
                Else
                    oDataObject = SBEproxy.DataObject(mRObjectType)
                    RRowOrder = oDataObject.Order
                End If
            End If
        End If

        On Error GoTo Err_handler

        ' Create wizard form
        wFrm = New frmWizard

        ' Set the reference to the export control
        uc = wFrm.ctlExcel1
        wFrm.IsReport = SAFServFunctions.isReport(oServer.SAFConnect, me_SAFObject, "")
        wFrm.chkHeaderRows.Visible = False
        wFrm.chkCreateHeaderLine.Visible = True
        wFrm.chkCreateHeaderLineV.Visible = True
        wFrm.EnableFilter()

        ' Initialize the export control
        uc.Initialize()

        If Not RObject Is Nothing Then
            uc.RObject = RObject
            If mRObjectType = "DPAMovementAmount" Then
                isDPAMOVEMENT = True
            End If
        End If

        uc.SAFLang = SAFServFunctions.SAFLang
        uc.DataOB = RowObject
        uc.Create()

        wFrm.Canceled = True
        wFrm.Text = UIStrings.SStr(UIStrings.safStrings.str_TextCaption) & " - " & uc.Translate(me_SAFObject.SAFType, SAFLanguageEnum.SAFLanguage, SAFServFunctions.SAFLang, 0)
        ' Errors while asking about overwriting are ignored. Answering No ends the export before
        ' the wizard is shown.
        On Error Resume Next
        If IO.File.Exists(me_FileName) Then
            msgResult = mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile), SAFMsgBoxStyle.vbYesNo + SAFMsgBoxStyle.vbQuestion, "", "", 0)
            If msgResult = SAFMsgBoxResult.vbNo Then
                GoTo Exit_Now
            End If
        End If

        wFrm.OB = RowObject
        wFrm.ExpType = "txt"
        Dim LoadDefault As Boolean 'Laaditav vaikimisi šabloon
        LoadDefault = True
        With RowObject
            ' The user's default template for text export of this type is stored as a user option;
            ' an empty value means none is saved.
            mDefaultTemplate = .SAFConnect.GetUserOption(.SAFConnect.UserID, "ExpTmpl.txt", .SAFType, "", False)

            ' The host can veto the export at the begin notification, in which case cleanup runs
            ' without showing the wizard.
            If Not mCallback.Notify(0, enuSAFNotifies.ntfBegin, UIStrings.SStr(UIStrings.safStrings.msg_Dict), Nothing) Then
                GoTo Exit_Now
            End If

            On Error GoTo Err_handler

            ' Without a saved template, the column list starts empty and unfiltered, and
            ' DialogRecordSet triggers preloading of grouping fields below; with a template, the
            ' wizard loads it instead.
            If mDefaultTemplate = "" Then
                'Ei ole defineeritud default setting
                SLoadDefault = LoadDefault
                uc.ClearList()
                wFrm.chkFilter.Checked = False
                wFrm.Filter = ""
                DialogRecordSet = True
            Else
                'Laadida setting
                SLoadDefault = False
                LoadDefault = False
                PrintCount = 1
                wFrm.LoadTemplate(mDefaultTemplate)
            End If
        End With

        If DialogRecordSet Then
            If SAFObject.SAFType = "BPBooking" Then
                ' For these four types the grouping fields of the report definition are read by
                ' id. Other types leave mSQL empty and nothing is preloaded.
                mSQL = "select field from bqlistview where idbqlist=" & CStr(SAFObject.Field("idbqlist")) & " and isgrouping<>0"
            ElseIf SAFObject.SAFType = "WQReport" Then
                mSQL = "select field from wqlistview where idwqlist=" & CStr(SAFObject.Field("idwqlist")) & " and isgrouping<>0"
            ElseIf SAFObject.SAFType = "BPDayBook" Then
                mSQL = "select field from bpdaybookview where idbpdaybook=" & CStr(SAFObject.Field("id")) & " and isgrouping<>0"
            ElseIf SAFObject.SAFType = "bpgledger" Then
                mSQL = "select field from bpgledgerview where idbpgledger=" & CStr(SAFObject.Field("id")) & " and isgrouping<>0"
            End If

            If mSQL <> "" Then
                eRecordSet = oServer.InitObject(mSQL, "", "", "", SAFRecordSetType.SAFListRecordset)
                ' The base amount column is listed before the grouping fields. General ledger gets
                ' separate debit and credit base columns; the other types get a single AmountBase.
                If SAFObject.SAFType = "bpgledger" Then
                    uc.AddToList("DebitFlowBase", "", "", "")
                    uc.AddToList("CreditFlowBase", "", "", "")
                Else
                    uc.AddToList("AmountBase", "", "", "")
                End If
                While Not eRecordSet.EOF
                    uc.AddToList(eRecordSet.Field("Field"), "", "", "")
                    eRecordSet.NextRec()
                End While
            End If
            eRecordSet = Nothing
        End If

        'bOpenFile is declared in mdlGlobal
        bOpenFile = me_SAFObject.SAFConnect.GetUserOption(me_SAFObject.SAFConnect.UserID, "TextExport", "ShowFile", True, False)
        ' The saved ShowFile option decides whether the open-file box starts checked; it is saved
        ' back after a successful export.
        If bOpenFile Then
            wFrm.chkOpenFile.Checked = True
        Else
            wFrm.chkOpenFile.Checked = False
        End If

        ' The wizard is shown repeatedly until the query succeeds (Exit While) or the user cancels
        ' (Exit_Now). A failed query reports the SQL, logs it and reopens the dialog with the same
        ' choices.
        While True
            wFrm.ShowDialog()
            isRowSum = False
            isRObjectField = False

            If Not wFrm.Canceled Then

                ' The wizard filter is applied only when its box is checked. A failing filter is
                ' handled by the restore logic below, and export then continues with the old
                ' filter.
                If wFrm.Filter <> "" AndAlso wFrm.chkFilter.Checked Then
                    sOldFilter = RowObject.Filter
                    On Error Resume Next
                    ' A filter that raises an error is undone, the previous filter is restored,
                    ' FilterFailed is set and the user is told.
                    RowObject.Filter = wFrm.Filter
                    If Err.Number <> 0 Then
                        FilterFailed = True
                        RowObject.Filter = sOldFilter
                        mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_InvalidFilter), SAFMsgBoxStyle.vbExclamation, "", "", 0)
                    End If
                    On Error GoTo Err_handler
                End If
                If wFrm.Separator <> "" Then
                    Separator = wFrm.Separator
                End If
                If wFrm.QMarks <> "" Then
                    QMarks = wFrm.QMarks
                End If
                CreateHeaderLine = wFrm.chkCreateHeaderLine.Checked
                CreateHeaderLineV = wFrm.chkCreateHeaderLineV.Checked

                'Percent bar
                If RowObject.Count <> 0 Then
                    ' Progress step per record uses Count+1 so the bar never reaches 100 during
                    ' the loop; it is recomputed from the final recordset later.
                    percperrec = 100 / (RowObject.Count + 1)
                    percnumber = 2
                End If

                'Open the file for export
                On Error Resume Next
                ' Errors opening the output file are ignored here; a failure surfaces when
                ' PrintLine writes to the unopened file number.
                FileOpen(intFileNum, me_FileName, OpenMode.Output)
                On Error GoTo Err_handler

                'Mitu rida eksportida (arv v1xxtatud read)
                PrintCount = 1
                'Vaatab kas reportobjekti sfield sisaldub exportis'
                For i1 = 0 To uc.Count - 1
                    ' A single pass over the columns detects whether any references the report
                    ' object type and whether any uses sum(; each flag stops checking once set.
                    If Not isRObjectField And Not RObject Is Nothing Then
                        If InStr(uc.ListItem(i1, 1), mRObjectType) > 0 Then
                            isRObjectField = True
                        End If
                    End If
                    If Not isRowSum Then
                        If InStr(1, uc.ListItem(i1, 1), "sum(") > 0 Then
                            isRowSum = True
                        End If
                    End If
                Next

                ' Report-object sort keys are only useful when a report-object column is exported.
                ' Aggregated rows drop every order level, so only ID remains as a sort key.
                If Not isRObjectField Then
                    RRowOrder = ""
                End If

                If isRowSum Then
                    RowOrder = ""
                    ROrder = ""
                    RRowOrder = ""
                End If

                ' Resume Next makes a duplicate sort key skip its Add rather than fail, so a field
                ' named in two order levels keeps its first direction.
                On Error Resume Next
                If lSortOrd Is Nothing Then
                    lSortOrd = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                Else
                    lSortOrd.Clear()
                End If

                a = Nothing
                ' Each comma-separated order item becomes a key with 1 for descending and 0
                ' otherwise. For example "Name desc, Code" gives Name=1 and Code=0 after trimming.
                a = Split(RowOrder, ",", , CompareMethod.Text)
                For PrintCount = 0 To UBound(a)
                    If Len(a(PrintCount)) > 0 Then
                        If Right(a(PrintCount), 5) = " desc" Then
                            azsort = Trim(Replace(a(PrintCount), " desc", "", 1, -1, CompareMethod.Text))
                            lSortOrd.Add(azsort, 1)
                        Else
                            azsort = Trim(Replace(a(PrintCount), " asc", "", 1, -1, CompareMethod.Text))
                            lSortOrd.Add(azsort, 0)
                        End If
                    End If
                Next
                a = Split(ROrder, ",", , CompareMethod.Text)
                For PrintCount = 0 To UBound(a)
                    If Len(a(PrintCount)) > 0 Then
                        If Right(a(PrintCount), 5) = " desc" Then
                            azsort = Trim(Replace(a(PrintCount), " desc", "", 1, -1, CompareMethod.Text))
                            lSortOrd.Add(azsort, 1)
                        Else
                            azsort = Trim(Replace(a(PrintCount), " asc", "", 1, -1, CompareMethod.Text))
                            lSortOrd.Add(azsort, 0)
                        End If
                    End If
                Next

                ' ID is always a sort key, placed after the row-level orders so records of one row
                ' stay together.
                lSortOrd.Add("ID", 0)
                a = Split(RRowOrder, ",", , CompareMethod.Text)
                For PrintCount = 0 To UBound(a)
                    If Len(a(PrintCount)) > 0 Then
                        If Right(a(PrintCount), 5) = " desc" Then
                            azsort = Trim(Replace(a(PrintCount), " desc", "", 1, -1, CompareMethod.Text))
                            ' Report-object order fields are qualified with the type name, e.g.
                            ' Date becomes BQListRow.Date, so ParseFields resolves them on the
                            ' report object.
                            azsort = mRObjectType & "." & azsort
                            lSortOrd.Add(azsort, 1)
                        Else
                            azsort = Trim(Replace(a(PrintCount), " asc", "", 1, -1, CompareMethod.Text))
                            azsort = mRObjectType & "." & azsort
                            lSortOrd.Add(azsort, 0)
                        End If
                    End If
                Next

                On Error GoTo Err_handler
                ' List-row report objects need a blank booking or document row for QueryIDToCode
                ' to turn stored argument ids into codes during output.
                If Not RObject Is Nothing And isRObjectField Then
                    If mRObjectType = "BQListRow" Then
                        isBQLISTROW = True
                        TempRowObject = Nothing
                        TempRowObject = oServer.NewObject("BBookingRow")
                    ElseIf mRObjectType = "WQListRow" Or mRObjectType = "WQListRow2" Then
                        isBQLISTROW = True
                        TempRowObject = Nothing
                        TempRowObject = oServer.NewObject("WDocumentRow")
                    End If
                End If

                PrintCount = 1

                sText = ""
                ExportLine = ""
                RowLine = ""

                HasArgument = False
                HasCondition = False
                HasField = False

                ' aFormats is indexed by column position, and columns without a format keep an
                ' empty entry.
                ReDim aFormats(uc.Count)
                For i1 = 0 To uc.Count - 1
                    sText = uc.ListItem(i1, 1)

                    If Len(uc.ListItem(i1, 2)) > 0 Then
                        aFormats(i1) = uc.ListItem(i1, 2)
                    End If

                    ' The header uses field expressions when the V option is checked, otherwise
                    ' captions; the V option wins if both are checked.
                    If CreateHeaderLineV Then
                        RowLine &= sText & Separator
                    ElseIf CreateHeaderLine Then
                        RowLine &= uc.ListItem(i1, 0) & Separator
                    End If

                    ' For list rows the code records whether Argument, Condition and Field columns
                    ' are already exported, since converting an argument needs the other two
                    ' values.
                    If isBQLISTROW Then
                        If Not HasArgument Then
                            If InStr(sText, mRObjectType & ".Argument", CompareMethod.Text) > 0 Then
                                HasArgument = True
                            End If
                        End If

                        If Not HasCondition Then
                            If InStr(sText, mRObjectType & ".Condition", CompareMethod.Text) > 0 Then
                                HasCondition = True
                            End If
                        End If

                        If Not HasField Then
                            If InStr(sText, mRObjectType & ".Field", CompareMethod.Text) > 0 Then
                                HasField = True
                            End If
                        End If

                    End If
                    ' Field expressions are joined with ",," because ParseFields splits its input
                    ' and output on that pair.
                    ExportLine &= If(ExportLine = "", sText, ",," & sText)
                    PrintCount = PrintCount + 1

                Next

                If Right(RowLine, 1) = Separator Then
                    RowLine = Left(RowLine, Len(RowLine) - 1)
                End If

                FieldMax = uc.Count

                ' When Argument is exported without Condition or Field, the missing ones are
                ' appended as hidden columns. FieldMax grows so they still get F aliases.
                If isBQLISTROW Then
                    If HasArgument Then
                        If Not HasCondition Then
                            ExportLine &= ",," & mRObjectType & ".Condition"
                            FieldMax += 1
                        End If
                        If Not HasField Then
                            ExportLine &= ",," & mRObjectType & ".Field"
                            FieldMax += 1
                        End If
                    End If
                End If
                ' Sort keys follow the exported columns so the ORDER BY can refer to them by
                ' position.
                For Each ke In lSortOrd.Keys
                    ExportLine &= ",," & ke
                Next

                ' ID goes first and becomes alias F0, so exported column i1 is read as F(i1+1).
                ExportLine = "ID,," & ExportLine

                ' ORDER BY uses 1-based column positions. Position 1 is ID and positions
                ' 2..FieldMax+1 are the columns, so the first sort key is at FieldMax+2. With 3
                ' columns, sort keys start at position 5.
                minKey = FieldMax + 2

                'FILTREERIMINE
                'Report filter add to BQL
                If RowObject.Filter <> "" And tmpFilter <> "" And RowObject.Filter <> tmpFilter Then
                    ' When both the report filter and the row filter are set and differ, they are
                    ' combined as (tmpFilter) AND (RowObject.Filter) inside the Filter(...;...)
                    ' wrapper. Otherwise whichever one is set is used alone.
                    ExportLine = "Filter(" & ExportLine & ";(" & tmpFilter & ") AND (" & RowObject.Filter & "))"
                ElseIf RowObject.Filter <> "" Then
                    ExportLine = "Filter(" & ExportLine & ";" & RowObject.Filter & ")"
                ElseIf tmpFilter <> "" Then
                    ExportLine = "Filter(" & ExportLine & ";" & tmpFilter & ")"
                End If

                RowCn = 2

                'Request missing fields from row object
                oSAFParams = oServer.newISAFParams()
                ' ParseFields receives the whole field list with left joins allowed. It returns
                ' the SQL expressions as a ",," list and puts the WHERE and FROM parts back into
                ' the same parameter set.
                SAFServFunctions.ParamsValue(oSAFParams, "SelectQuery") = ExportLine
                SAFServFunctions.ParamsValue(oSAFParams, "LeftJoin") = True

                sSourceValue = RowObject.Execute("ParseFields", oSAFParams, 0)
                If sSourceValue <> "" Then
                    a1 = Nothing
                    a1 = Split(sSourceValue, ",,", , CompareMethod.Text)
                    groupby = ""

                    ' Only ID and the exported columns (indices 0..FieldMax) get F aliases. The
                    ' aliases of the Argument, Condition and Field columns are kept in s, t and v.
                    ' Non-sum expressions are collected for GROUP BY, and any sum( sets isRowSum
                    ' again.
                    For i1 = 0 To FieldMax
                        If InStr(a1(i1), ".Argument", CompareMethod.Text) > 0 Then
                            s = "F" & i1
                        End If

                        If InStr(a1(i1), ".Condition", CompareMethod.Text) > 0 Then
                            t = "F" & i1
                        End If

                        If InStr(a1(i1), ".Field", CompareMethod.Text) > 0 Then
                            v = "F" & i1
                        End If
                        If InStr(1, a1(i1), "sum(") > 0 Then
                            isRowSum = True
                        Else
                            groupby = groupby & If(groupby <> "", ",", "") & "(" & a1(i1) & ")"
                        End If
                        a1(i1) = "(" & a1(i1) & ")" & " as [F" & i1 & "]"
                    Next

                    sSourceValue = Join(a1, ",")

                    SearchStr = Trim(SAFServFunctions.ParamsValue(oSAFParams, "Where"))
                    sTableName = SAFServFunctions.ParamsValue(oSAFParams, "From")
                    groupby = " group by " & groupby
                Else
                    mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_SQLError), SAFMsgBoxStyle.vbExclamation, "", "", 0)
                    GoTo Exit_Now
                End If

                mSQL = "select " + sSourceValue + " from " + sTableName

                If SearchStr <> "" Then
                    ' ParseFields may return the condition with a leading AND. For example "AND
                    ' a=1" becomes " a=1", so it can follow WHERE directly.
                    If Left(SearchStr, 3) = "AND" Then
                        SearchStr = " " & Mid(SearchStr, 4)
                    End If
                    mSQL = mSQL & " where " & SearchStr
                End If

                ' GROUP BY is added only for aggregated exports, listing every non-sum expression
                ' so each distinct combination yields one row.
                If isRowSum Then
                    mSQL = mSQL + groupby
                End If

                If lSortOrd.Count > 0 Then
                    Dim sortStr As String
                    sortStr = ""
                    PrintCount = 0
                    For Each sortField In lSortOrd.Keys
                        ' Keys are emitted in dictionary insertion order as consecutive positions
                        ' from minKey. With minKey 5 and keys Name(desc), ID this gives "order by
                        ' 5 desc,6".
                        sortStr = sortStr + "," & minKey + PrintCount
                        If lSortOrd(sortField) = 1 Then
                            sortStr = sortStr + " desc"
                        End If
                        PrintCount = PrintCount + 1
                    Next

                    sortStr = Mid(sortStr, 2)
                    sortStr = " order by " & sortStr
                    mSQL = mSQL & sortStr
                End If

                eRecordSet = oServer.InitObject(mSQL, "", "", "", SAFRecordSetType.SAFListRecordset)

                ' A Nothing recordset means the SQL failed. The user sees the statement, it is
                ' logged, and the loop shows the wizard again.
                If eRecordSet Is Nothing Then
                    mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_SQLError) & ":" & vbCrLf & mSQL, SAFMsgBoxStyle.vbExclamation, "", "", 0)
                    WriteLog(mSQL)
                Else
                    Exit While
                End If
            Else
                GoTo Exit_Now
            End If
        End While

        PrintCount = 1
        RowCn = 2

        With eRecordSet
            .FirstRec()

            ' The host receives the total step count, Count+1 or 1 when empty, and may cancel
            ' before any row is written.
            If Not mCallback.Notify(1, enuSAFNotifies.ntfInfo, "", If(.EOF, 1, .Count + 1)) Then
                GoTo Exit_Now
            End If

            If .Count > 0 Then
                ' Progress uses percperrec*(percnumber-2), with percnumber starting at 2. For 4
                ' rows each step is 20, so the message reads 20% after the first row and 80% after
                ' the last.
                percperrec = 100 / (.Count + 1)
                percnumber = 2
            End If

            OverFlow = False
            ' The header line is written once before the data rows, with the trailing separator
            ' already trimmed.
            If CreateHeaderLine Or CreateHeaderLineV Then
                PrintLine(intFileNum, RowLine)
            End If

            Dim LastID As Integer
            Dim NextID As Integer

            While Not .EOF
                ExportText = ""
                PrintCount = 1
                ' Values are fetched by alias F(i1+1). For list-row exports, the Argument column
                ' is converted by QueryIDToCode using the Field and Condition values of the same
                ' row. The first six characters of the type name, e.g. BQList from BQListRow, are
                ' passed as its last argument.
                For i1 = 0 To uc.Count - 1
                    ColumnText = uc(i1)
                    sText = "F" & i1 + 1

                    ' Report-object columns are always filled. Other columns are left empty while
                    ' OverFlow is set, and OverFlow clears when the next record has a different ID
                    ' in F0.
                    If InStr(ColumnText, mRObjectType + ".", CompareMethod.Text) > 0 Then
                        If isBQLISTROW Then
                            If sText = s Then
                                RowValue = SAFServFunctions.QueryIDToCode(.Field(v), .Field(t), .Field(s), TempRowObject, Left(mRObjectType, 6))
                            Else
                                RowValue = .Field(sText)
                            End If
                        Else
                            RowValue = .Field(sText)
                        End If
                        ' A column format from the list is applied before CheckValues, so
                        ' formatted numbers arrive as strings and are quoted like text.
                        If Len(aFormats(i1)) > 0 Then
                            RowValue = VB6Helper.VB6Helper.Vb6Format(RowValue, aFormats(i1))
                        End If
                        ExportText = ExportText + CheckValues(RowValue) + Separator
                    Else
                        If Not OverFlow Then
                            If isBQLISTROW Then
                                If sText = s Then
                                    RowValue = SAFServFunctions.QueryIDToCode(.Field(v), .Field(t), .Field(s), TempRowObject, Left(mRObjectType, 6))
                                Else
                                    RowValue = .Field(sText)
                                End If
                            Else
                                RowValue = .Field(sText)
                            End If
                            If Len(aFormats(i1)) > 0 Then
                                RowValue = VB6Helper.VB6Helper.Vb6Format(RowValue, aFormats(i1))
                            End If
                            ExportText = ExportText + CheckValues(RowValue) + Separator
                        Else
                            ExportText = ExportText + Separator
                        End If
                    End If
                    PrintCount = PrintCount + 1
                Next

                RowCn = RowCn + 1
                percnumber = percnumber + 1

                ' Returning False from the progress notification cancels the export; rows written
                ' so far stay in the file, which is closed in cleanup.
                If Not mCallback.Notify(1, enuSAFNotifies.ntfUpdateData, UIStrings.SStr(UIStrings.safStrings.msg_Export) & VB6Helper.VB6Helper.Vb6Format(percperrec * (percnumber - 2), "###") & " %", Nothing) Then
                    GoTo Exit_Now
                End If
                LastID = .Field("F0")
                .NextRec()

                NextID = .Field("F0")
                If LastID <> NextID Then
                    OverFlow = False
                End If
                ' The separator added after the last value is removed so each line has one fewer
                ' delimiter than columns.
                If Right(ExportText, 1) = Separator Then
                    ExportText = Left(ExportText, Len(ExportText) - 1)
                End If

                PrintLine(intFileNum, ExportText)
            End While

        End With

' Normal completion and the row-limit error both arrive here, so the file is closed and success is
' reported in either case.
Exit_here:
        If Not mCallback.Notify(1, enuSAFNotifies.ntfUpdateData, UIStrings.SStr(UIStrings.safStrings.msg_sav), Nothing) Then
            GoTo Exit_Now
        End If

        On Error GoTo Err_handler

        FileClose(intFileNum)

        mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), SAFMsgBoxStyle.vbInformation, "", "", 0)

        ' The open-file choice is saved for next time, and the file opens only when the box is
        ' checked and the wizard was not cancelled.
        If wFrm.chkOpenFile.Checked AndAlso Not wFrm.Canceled Then

            me_SAFObject.SAFConnect.SetUserOption(me_SAFObject.SAFConnect.UserID, "TextExport", "ShowFile", True, False)
            If Not ShellExecute(me_FileName) Then
                GoTo Exit_Now
            End If
        Else
            me_SAFObject.SAFConnect.SetUserOption(me_SAFObject.SAFConnect.UserID, "TextExport", "ShowFile", False, False)
        End If

Exit_Now:

        ' Cleanup runs on every exit path, so errors are ignored. Closing an already closed file,
        ' deleting the temporary file and disposing the form must not raise again.
        On Error Resume Next
        FileClose(intFileNum)
        If IO.File.Exists(TempFile) Then
            IO.File.Delete(TempFile)
        End If

        me_SAFObject = Nothing
        RowObject = Nothing
        RObject = Nothing
        uc = Nothing
        TempRowObject = Nothing

        wFrm.Dispose()

        Exit Function

Err_handler:
        ErrNumber = Err.Number
        ' Errors 53, 70 and 75 resume at the next statement, and 70 and 75 first wait 100 ms; 70
        ' also sets FileBusy.
        If ErrNumber = 53 Then Resume Next
        If ErrNumber = 70 Then
            System.Threading.Thread.Sleep(100)
            FileBusy = True
            Resume Next
        End If
        If ErrNumber = 75 Then
            System.Threading.Thread.Sleep(100)
            Resume Next
        End If
        ' Error 429 shows a message and ends the export through cleanup.
        If ErrNumber = 429 Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_Excel), SAFMsgBoxStyle.vbExclamation, "", "", 0)
            Resume Exit_Now
        End If
        ' Error 1004 past row 65535 is reported and finishes through Exit_here, keeping the rows
        ' already written.
        If ErrNumber = 1004 And RowCn > 65535 Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_Overflow), SAFMsgBoxStyle.vbExclamation, "", "", 0)
            Resume Exit_here
        End If

        ' Any other error lets the user choose. Retry repeats the failing statement, Ignore
        ' continues after it, and Abort goes to cleanup.
        msgResult = mCallback.MsgBox(1, "Viga " & ErrNumber & " ," & Err.Description, SAFMsgBoxStyle.vbAbortRetryIgnore + SAFMsgBoxStyle.vbExclamation, "", "", 0)
        If msgResult = SAFMsgBoxResult.vbRetry Then
            Resume
        ElseIf msgResult = SAFMsgBoxResult.vbIgnore Then
            Resume Next
        End If
        Resume Exit_Now
    End Function

    ''' <summary>
    ''' Publishes the text file mask for any non-null object and returns True. A null object leaves
    ''' the default False and changes nothing.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        Dim sScript As String = ""
        me_SAFObject = SAFObject

        ' Detect the type of the input object
        If me_SAFObject Is Nothing Then
            Exit Function
        End If

        ' The Select has only Case Else, so every object type gets the same mask.
        Select Case me_SAFObject.SAFType
            Case Else
                SAFServFunctions.ParamsValue(me_Properties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.strTextFileMask, sScript, sScript)

        End Select

        ISAFImportExportNET_SetOptions = True
        me_SAFObject = Nothing
    End Function

#End Region

    ''' <summary>
    ''' Sets the defaults the host reads before any export: the text file mask, Normal mode and the
    ''' Ask error response.
    ''' </summary>
    Public Sub New()
        me_Properties = VB6Helper.VB6Helper.CreateParams()
        SAFServFunctions.ParamsValue(me_Properties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.strTextFileMask, "", "")

        SAFServFunctions.ParamsValue(me_Properties, "Mode") = "Normal"
        SAFServFunctions.ParamsValue(me_Properties, "ErrResponse") = "Ask"
    End Sub

    Private Sub Class_Terminate()
        ' Remove reference from options

        me_Properties = Nothing

        uc = Nothing

    End Sub

    ''' <summary>
    ''' Only paths containing a backslash are changed. A name already ending in .txt (any case) or
    ''' .csv is kept; otherwise .txt is appended, so C:\out\data becomes C:\out\data.txt, while a
    ''' bare name without a backslash stays as it is.
    ''' </summary>
    Private Sub SetFileName()

        If Trim(me_FileName) <> "" Then
            If InStr(me_FileName, "\") > 0 Then
                If UCase(Right(me_FileName, 4)) <> ".TXT" Then

                    If Right(me_FileName, 4) <> ".csv" Then me_FileName = me_FileName + ".txt"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns a cell value into export text by its runtime type name. Strings are wrapped in QMarks
    ''' with embedded QMarks doubled, so with a double quote, ab"c becomes "ab""c". Booleans become
    ''' TRUE or FALSE. Double and Decimal get at least two decimals, e.g. 1.5 gives 1.50. Other
    ''' listed types pass through, and any unlisted type such as DBNull returns Nothing, which
    ''' concatenates as an empty field.
    ''' </summary>
    Private Function CheckValues(ByRef Value As Object) As String
        Dim OUTP As Object = Nothing
        On Error Resume Next

        Select Case TypeName(Value)
            Case "String"
                OUTP = QMarks & Replace(Value, QMarks, QMarks & QMarks) & QMarks
            Case "Boolean"
                If Value Then
                    OUTP = "TRUE"
                Else
                    OUTP = "FALSE"
                End If
            Case "Integer"
                OUTP = Value
            Case "Byte"
                OUTP = Value
            Case "Long"
                OUTP = Value
            Case "Double"
                OUTP = VB6Helper.VB6Helper.Vb6Format(Value, "0.00###")
            Case "Single"
                OUTP = Value
            Case "Date"
                OUTP = Value
            Case "Currency"
                OUTP = VB6Helper.VB6Helper.Vb6Format(Value, "Fixed")
            Case "Decimal"
                OUTP = VB6Helper.VB6Helper.Vb6Format(Value, "0.00###")
        End Select

        Return OUTP
    End Function

    ''' <summary>
    ''' Export only: import returns Nothing and the import mask is empty.
    ''' </summary>
    Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property Mode() As String Implements ISAFImportExportNET.Mode

    Public Property IsNETPlugin() As Boolean Implements ISAFImportExportNET.IsNETPlugin

End Class
