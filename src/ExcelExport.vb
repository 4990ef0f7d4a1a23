Option Compare Text

Imports OfficeOpenXml
Imports OfficeOpenXml.Drawing.Chart
Imports OfficeOpenXml.Style
Imports OfficeOpenXml.FormulaParsing

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.ScriptProxy

''' <summary>
''' Exports the records of a host data object to an .xlsx workbook through the ISAFImportExportNET
''' plug-in interface, using the package, workbook and sheet fields below. ExportData runs the whole
''' export: it reads an existing file's header to rebuild the column list, shows the wizard, builds
''' and runs the SQL, writes the rows and saves. TerminateExcel releases those fields between the
''' phases.
''' </summary>
Public Class ExcelExport
    Implements ISAFImportExportNET

    ''' <summary>
    ''' The host sets this before calling ExportData, which reports every message, progress step and
    ''' abort through mCallback.
    ''' </summary>
    Private WriteOnly Property Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    ''' <summary>
    ''' Created with defaults in New; SetOptions writes the file mask into it, and ExportData reads
    ''' the SBE proxy from it.
    ''' </summary>
    Private me_Properties As ISAFParams

    Private Property ISAFImportExportNET_Properties As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Return me_Properties
        End Get
        Set(ByVal value As ISAFParams)
            me_Properties = value
        End Set
    End Property

    ''' <summary>
    ''' The package, workbook and sheet stay open across the read-header, build and write phases of
    ''' ExportData, and TerminateExcel disposes them. Several branches test them for Nothing to
    ''' decide whether to reopen the package.
    ''' </summary>
    Private xlApp As ExcelPackage
    Private xlBook As ExcelWorkbook
    Private xlSheet As ExcelWorksheet
    ''' <summary>
    ''' The field-list control of the wizard. For each row, ListItem(i, 0) is the header caption,
    ''' (i, 1) is the field expression and (i, 2) is an optional format.
    ''' </summary>
    Private uc As ctlExcel
    ''' <summary>
    ''' Built from TempPath and TEMPFILECONST. It is deleted before the export and again at exit,
    ''' once the target file exists.
    ''' </summary>
    Private TempFile As String
    Private Const TEMPFILECONST As String = "SAFExcelTemp"
    Private Const efpLinkMask As ctlExcel.enuFPickerFlags = &H7000
    Private mFlags As ctlExcel.enuFPickerFlags
    Private TickCount As Integer

    ''' <summary>
    ''' InitRowObject fills RowObject, the object whose rows are exported, and RObject, an optional
    ''' related row object whose type is held in mRObjectType.
    ''' </summary>
    Public RowObject As ISAFObject
    Public RObject As ISAFObject
    Public me_SAFObject As ISAFObject
    Private Visible As Boolean

    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData

        Dim ExcelSheet As Boolean
        Dim i As Integer
        Dim j As Boolean
        Dim r As Integer, s As Integer
        Dim tmpFields As String, tmpGroup As String, sFilter As String = ""
        Dim saFields() As String
        Dim sTemp As String
        Dim F0 As String, F1 As String = "", F2 As String = "", F3 As String = "", F5 As String
        Dim ErrNo As Integer, ErrLine As Integer
        Dim dblStep As Double, iStep As Integer
        Dim bSum As Boolean, bFirstTime As Boolean
        Dim oDict As Dictionary(Of String, Integer) = Nothing
        Dim sSort As String, sTableName As String
        Dim hasRArg As Boolean, hasRCond As Boolean, hasRField As Boolean
        Dim bIDToCode As Boolean
        Dim fFilter As frmWizard
        Dim FilterOB As ISAFObject
        Dim isRowObject As Boolean
        Dim Sheets As List(Of String)
        Dim NewSheetName As String
        Dim HasTableComment As Boolean
        Dim LastLine As Integer, NextLine As Integer, HeaderRows As Integer, nFields As Integer
        Dim objParams As ISAFParams
        Dim oDataObj As ISAFObject
        Dim SBEproxy As SAFSBEproxy
        Dim bFilter As Boolean, FilterCanceled As Boolean, bAccessDenied As Boolean
        Dim RowFieldExist As Boolean
        Dim obj As ISAFObject
        Dim t As ISAFServer
        Dim sReturn() As String
        Dim OrderSplit() As String
        Dim sortField As String
        Dim RootOrder As String = "", ROrder As String = "", RObjectOrder As String = ""
        Dim sFormat As String = ""
        Dim bvalue = Nothing
        Dim ob As ISAFObject = Nothing
        Dim sCondition As String
        Dim xSort As String
        Dim Worksheet As Integer
        Dim RowCounter As Boolean

        ' These module-level values carry over between calls, so they are cleared before each
        ' export.
        ISAFImportExportNET_ExportData = Nothing
        mRObjectType = ""
        mRowObjectType = ""
        tmpFilter = ""
        mDefaultTemplate = ""
        ' Errors go to the Error_ handler at the end, which may retry, skip, save what has been
        ' written or abort, depending on the error.
        On Error GoTo Error_
        eExportType = ExportType.eExcel
        SBEproxy = ParamsValue(me_Properties, "SBEProxy")
        If SAFObject.SAFType = "BPSTATEMENT" OrElse SAFObject.SAFType = "WPSTATEMENT" Then isBPSTATEMENT = True
        me_Selection = Selection
        me_FileName = FileName

        t = SAFObject.SAFConnect.Parent
        me_SAFObject = SAFObject
        Settings.User = SAFObject.SAFConnect.SAFUser.Name
        ' SetFilter fills tmpFilter from the passed object. A new record set of the same type and
        ' order is then opened with that filter, and the export reads that record set instead of
        ' the caller's object.
        SetFilter(me_SAFObject)

        me_SAFObject = Nothing
        me_SAFObject = t.InitObject(SAFObject.SAFType, SAFObject.Order, tmpFilter, "", SAFRecordSetType.ssnNone)
        InitTempFile()


        ' Option Compare Text makes this test case-insensitive, so ".XLSX" also passes. Any other
        ' extension stops the export with a message.
        If Right(me_FileName, 5) = ".xlsx" Then
            TempFile = TempPath & TEMPFILECONST & ".xlsx"
        Else
            mCallback.MsgBox(1, SStr(safStrings.msg_XLSNotSupported), SAFMsgBoxStyle.msMsgCritical, "", "", 0)
            GoTo Exit_
        End If

        If File.Exists(TempFile) Then File.Delete(TempFile)
        SetFileName()

        ' Opening the package on the target path loads the existing workbook when the file is
        ' already there, and starts an empty package otherwise.
        xlApp = New ExcelPackage(New FileInfo(me_FileName))
        If xlApp Is Nothing Then
            mCallback.MsgBox(1, SStr(safStrings.msg_Excel), SAFMsgBoxStyle.msMsgCritical, "", "", 0)
            GoTo Exit_
        End If
        InitRowObject(me_SAFObject, RowObject, RObject)
        ' The order lookups are best-effort: a failing field access leaves the order string empty.
        ' The export object's own order is kept only when it is also the row object. Otherwise the
        ' row object's order comes from the SBE proxy data object, or else from the matching field
        ' of the export object.
        On Error Resume Next
        RootOrder = SAFObject.Order
        If SAFObject.SAFType <> RowObject.SAFType Then
            RootOrder = ""
            If SBEproxy.DataObject(mRowObjectType) Is Nothing Then
                ROrder = DirectCast(SAFObject.Field(mRowObjectType), ISAFObject).Order
            Else
                oDataObj = SBEproxy.DataObject(mRowObjectType)
                ROrder = oDataObj.Order
            End If

        End If


        ' The related object's order is found the same way. When the export object is not the row
        ' object, the path goes through the row object's field first.
        If Not RObject Is Nothing Then
            If SAFObject.SAFType <> RowObject.SAFType Then
                If SBEproxy.DataObject(mRObjectType) Is Nothing Then
                    RObjectOrder = CType(CType(SAFObject.Field(mRowObjectType), ISAFObject).Field(mRObjectType), ISAFObject).Order
                Else
                    oDataObj = SBEproxy.DataObject(mRObjectType)
                    RObjectOrder = oDataObj.Order
                End If
            Else
                If SBEproxy.DataObject(mRObjectType) Is Nothing Then
                    RObjectOrder = DirectCast(SAFObject.Field(mRObjectType), ISAFObject).Order
                Else
                    oDataObj = SBEproxy.DataObject(mRObjectType)
                    RObjectOrder = oDataObj.Order
                End If
            End If

        End If

        On Error GoTo Error_
        fFilter = New frmWizard()
        uc = fFilter.ctlExcel1
        fFilter.IsReport = isReport(t.SAFConnect, me_SAFObject, "")
        fFilter.chkHeaderRows.Visible = True
        fFilter.chkCreateHeaderLine.Visible = False
        fFilter.EnableFilter()

        uc.Initialize()
        If Not RObject Is Nothing Then
            uc.RObject = RObject
            If mRObjectType = "DPAMovementAmount" Then
                isDPAMOVEMENT = True
            End If
        End If
        uc.SAFLang = SAFLang
        uc.DataOB = RowObject
        uc.Create()
        ' Canceled is preset to True before the dialog opens, and the dialog loop below treats the
        ' wizard as canceled until the wizard clears it.
        fFilter.Canceled = True
        fFilter.Text = SStr(safStrings.str_Caption) & " - " & uc.Translate(me_SAFObject.SAFType, SAFLanguageEnum.slngSingular, SAFLang, 0)
        ' True when the target file does not exist yet. In that case no header can be read back,
        ' and the wizard starts from the default template or an empty list.
        ExcelSheet = Not File.Exists(me_FileName)

        j = True
        fFilter.OB = RowObject
        obj = RowObject
        ' The default template is stored per user and per row-object type.
        mDefaultTemplate = obj.SAFConnect.GetUserOption(obj.SAFConnect.UserID, "ExpTmpl.xls", obj.SAFType, "", False)
        ' A False return from Notify means the user aborted, and every such check leaves through
        ' Exit_.
        If Not mCallback.Notify(0, enuSAFNotifies.msMessage, SStr(safStrings.msg_Dict), Nothing) Then GoTo Exit_
        On Error GoTo Error_
        ' This loop runs at most twice. If the existing file's header cannot be used, Exit_Loop
        ' switches to the new-sheet setup and repeats the loop. Otherwise the Exit Do at its end
        ' ends it.
        Do
            If ExcelSheet Then
                ' j is True on the first pass, so a new file gets a new package with Sheet1 later
                ' on. After a fallback from an unusable header, j is False, so the export adds a
                ' fresh sheet to the existing file instead.
                RowFieldExist = j
                If mDefaultTemplate = "" Then
                    uc.ClearList()
                    fFilter.chkFilter.Checked = False
                    fFilter.Filter = ""
                    bFilter = True
                Else
                    fFilter.LoadTemplate(mDefaultTemplate)
                End If

            Else
                RowFieldExist = False
                j = False
                r = 1
                If xlApp Is Nothing Then
                    xlApp = New ExcelPackage(New FileInfo(me_FileName))
                End If
                If xlApp Is Nothing Then
                    mCallback.MsgBox(1, SStr(safStrings.msg_Excel), SAFMsgBoxStyle.msMsgCritical, "", "", 0)
                    GoTo Exit_
                End If
                xlBook = xlApp.Workbook
                ' The sheet read back is the selected tab. If no tab is selected, the code uses
                ' Worksheets(Count), and if the workbook has no sheets it adds Sheet1.
                For Each wsItem As ExcelWorksheet In xlBook.Worksheets
                    If wsItem.View.TabSelected Then
                        xlSheet = wsItem
                        Exit For
                    End If
                Next


                If xlSheet Is Nothing Then
                    If xlBook.Worksheets.Count > 0 Then
                        xlSheet = xlBook.Worksheets(xlBook.Worksheets.Count)
                    Else
                        xlSheet = xlBook.Worksheets.Add("Sheet1")
                    End If
                End If

                ' Counts the filled header cells in row 1. r stops at the first empty column and
                ' is passed to Notify as the progress total.
                Do While xlSheet.Cells(1, r).Text <> ""
                    r = r + 1
                Loop

                If Not mCallback.Notify(0, enuSAFNotifies.msExist, SStr(safStrings.msg_exist), r) Then
                    TerminateExcel(True)
                    GoTo Exit_
                End If

                If Not mCallback.Notify(1, enuSAFNotifies.msValue, "", 0) Then
                    TerminateExcel(True)
                    GoTo Exit_
                End If

                r = 1
                On Error Resume Next
                'Se exite ReportTemplate
                If Left(GetExcelComment(1, 1), 6) = "TABLE=" Then
                    If Err.Number = 0 Then
                        HasTableComment = True
                        sReturn = Split(GetExcelComment(1, 1), vbLf)
                        If Mid(sReturn(0), 7) <> mRowObjectType Then
                            HasTableComment = False
                            GoTo Exit_Loop
                        End If
                    End If
                End If
                ' Nextr, next_line and read_filter form a loop over the header columns. next_line
                ' sends each non-empty column r to Nextr. The first empty column falls through to
                ' read_filter, which reads the filter comment stored after the last field.
                GoTo next_line
Nextr:
                If Not mCallback.Notify(1, enuSAFNotifies.msValue, "", Nothing) Then
                    TerminateExcel(True)
                    GoTo Exit_
                End If
                On Error Resume Next
                ' A comment without "Filter=" describes a field column. An error while reading it
                ' skips the block and falls through to Exit_Loop.
                If InStr(1, GetExcelComment(1, r), "Filter=", vbTextCompare) = 0 Then
                    If Err.Number = 0 Then
                        ' In a header written by this export, the Table and Filter lines are
                        ' skipped, and a Format= line gives the column format. Any other line is
                        ' taken as the field expression; if there are several, the last one wins.
                        If HasTableComment Then
                            j = True
                            sReturn = Split(GetExcelComment(1, r), vbLf)
                            For i = 0 To UBound(sReturn)
                                If InStr(sReturn(i), "Filter=", vbTextCompare) > 0 Then

                                ElseIf InStr(sReturn(i), "Table=", vbTextCompare) > 0 Then

                                ElseIf InStr(sReturn(i), "Format=", vbTextCompare) > 0 Then
                                    sFormat = Trim(Replace(sReturn(i), "Format=", "", 1, -1, vbTextCompare))
                                Else
                                    bvalue = sReturn(i)
                                End If
                            Next
                            uc.AddToList(CType(bvalue, String), CType(xlSheet.Cells(1, r).Value, String), "", sFormat)
                            sFormat = ""
                        Else
                            ' Without a TABLE comment, the whole comment counts as a field
                            ' expression, but only if RowObject knows that field.
                            If FieldExist(GetExcelComment(1, r), RowObject) Then
                                uc.AddToList(GetExcelComment(1, r), CType(xlSheet.Cells(1, r).Value, String), "", "")
                                j = True
                            End If
                        End If
                        ' j marks whether column r was accepted. The first column that is rejected
                        ' abandons reading the header.
                        If Not j Then
                            GoTo Exit_Loop
                        Else
                            r = r + 1
                            j = False
                            GoTo next_line
                        End If
                    End If
                Else
                    GoTo read_filter
                End If
' Releases the package and restarts the loop as if the file were new. The sheet for this case is
' added later, from a newly opened package.
Exit_Loop:
                TerminateExcel()
                ExcelSheet = True
                Continue Do
next_line:
                If CType(xlSheet.Cells(1, r).Value, String) <> "" Then GoTo Nextr
read_filter:
                On Error Resume Next
                If Not xlSheet.Cells(1, r).Comment Is Nothing Then
                    F5 = GetExcelComment(1, r)
                    If InStr(1, F5, "Filter=", vbTextCompare) > 0 Then
                        fFilter.chkFilter.Checked = True
                        ' Drops the seven-character "Filter=" prefix, so "Filter=Amount>0" becomes
                        ' "Amount>0".
                        fFilter.Filter = Right(F5, Len(F5) - 7)
                    Else
                        fFilter.chkFilter.Checked = False
                        fFilter.Filter = ""
                    End If

                Else
                    fFilter.chkFilter.Checked = False
                    fFilter.Filter = ""
                End If

                On Error GoTo Error_

                ' The package is closed once the header has been read, and the write phase opens
                ' it again from the file.
                TerminateExcel()
            End If
            Exit Do
        Loop
        obj = Nothing
        ' This runs only for a new sheet with no default template. For four object types, it
        ' prefills the list with the amount column or columns and the grouping fields of the
        ' matching list view, which the built query reads through t.InitObject.
        If bFilter Then
            If SAFObject.SAFType = "BPBooking" Then
                sFilter = "select field from bqlistview where idbqlist=" & SAFObject.Field("idbqlist") & " and isgrouping<>0"
            ElseIf SAFObject.SAFType = "WQReport" Then
                sFilter = "select field from wqlistview where idwqlist=" & SAFObject.Field("idwqlist") & " and isgrouping<>0"
            ElseIf SAFObject.SAFType = "BPDayBook" Then
                sFilter = "select field from bpdaybookview where idbpdaybook=" & SAFObject.Field("id") & " and isgrouping<>0"
            ElseIf SAFObject.SAFType = "bpgledger" Then
                sFilter = "select field from bpgledgerview where idbpgledger=" & SAFObject.Field("id") & " and isgrouping<>0"
            End If

            If sFilter <> "" Then
                If SAFObject.SAFType = "bpgledger" Then
                    uc.AddToList("DebitFlowBase", "", "", "")
                    uc.AddToList("CreditFlowBase", "", "", "")
                Else
                    uc.AddToList("AmountBase", "", "", "")
                End If
                FilterOB = t.InitObject(sFilter, "", "", "", SAFRecordSetType.ssnNone)
                Do While Not FilterOB.EOF
                    uc.AddToList(CType(FilterOB.Field("Field"), String), "", "", "")
                    FilterOB.NextRec()
                Loop
            End If
            FilterOB = Nothing
        End If
        ' The "open after export" checkbox starts from the last choice the user saved. The choice
        ' is stored again after saving.
        bOpenFile = me_SAFObject.SAFConnect.GetUserOption(me_SAFObject.SAFConnect.UserID, "ExcelExport", "ShowTable", True, False)
        If bOpenFile Then
            fFilter.chkOpenFile.Checked = True
        Else
            fFilter.chkOpenFile.Checked = False
        End If
        ' The wizard is shown again whenever the built query cannot be opened. Canceling leaves
        ' through Exit_, and a query that opens leaves through Exit Do.
        Do
            fFilter.ShowDialog()
            bSum = False
            isRowObject = False
            If Not fFilter.Canceled Then
                If Not fFilter.Filter = "" Then
                    If fFilter.chkFilter.Checked Then
                        ' An invalid filter is rolled back to the previous one. FilterCanceled
                        ' then keeps the rejected filter text out of the header comment.
                        sTemp = RowObject.Filter
                        On Error Resume Next
                        RowObject.Filter = fFilter.Filter
                        If Err.Number <> 0 Then
                            FilterCanceled = True
                            RowObject.Filter = sTemp
                            mCallback.MsgBox(1, SStr(safStrings.msg_InvalidFilter), SAFMsgBoxStyle.vbExclamation, "", "", 0)
                        End If
                        On Error GoTo Error_
                    End If
                End If

                ' The count is used as a Boolean, so any nonzero count sets a per-record progress
                ' step. For example, 99 records give dblStep = 100 / 100 = 1.
                If RowObject.Count Then
                    dblStep = 100 / (RowObject.Count + 1)
                    iStep = 2
                End If

                On Error Resume Next
                ' bFirstTime makes sure the target sheet is created only once, even when the
                ' dialog loop repeats.
                If Not bFirstTime Then
                    If RowFieldExist Then
                        If Not mCallback.Notify(1, enuSAFNotifies.msMessage, SStr(safStrings.msg_crnew), Nothing) Then GoTo Exit_
                        ' In the new-file path, the package opened at the start may still be live.
                        ' It is reused, and a new package is created only when none is open.
                        If xlApp Is Nothing Then xlApp = New ExcelPackage()
                        If xlApp Is Nothing Then
                            mCallback.MsgBox(1, SStr(safStrings.msg_Excel), SAFMsgBoxStyle.msMsgCritical, "", "", 0)
                            GoTo Exit_
                        End If
                        xlBook = xlApp.Workbook
                        xlSheet = xlBook.Worksheets.Add("Sheet1")
                    Else
                        If Not mCallback.Notify(1, enuSAFNotifies.msMessage, SStr(safStrings.msg_addex), Nothing) Then GoTo Exit_
                        If xlApp Is Nothing Then
                            xlApp = New ExcelPackage(New FileInfo(me_FileName))
                        End If

                        If xlApp Is Nothing Then
                            mCallback.MsgBox(1, SStr(safStrings.msg_Excel), SAFMsgBoxStyle.msMsgCritical, "", "", 0)
                            GoTo Exit_
                        End If

                        ' Picks the first "SheetN" name that is not taken. With Sheet1 and Sheet2
                        ' present, the new sheet is Sheet3.
                        Worksheet = 1
                        Sheets = New List(Of String)
                        For Each sheet As ExcelWorksheet In xlApp.Workbook.Worksheets
                            Sheets.Add(sheet.Name)
                        Next

                        NewSheetName = "Sheet" & CStr(Worksheet)
                        Do While Sheets.Contains(NewSheetName)
                            Worksheet = Worksheet + 1
                            NewSheetName = "Sheet" & CStr(Worksheet)
                        Loop
                        xlSheet = xlApp.Workbook.Worksheets.Add(NewSheetName)
                    End If

                    bFirstTime = True
                End If

                On Error GoTo Error_
                r = 1
                ' A list of more than 255 fields is refused before any SQL is built.
                If uc.Count > 255 Then
                    mCallback.MsgBox(1, SStr(safStrings.msg_ColOverflow), SAFMsgBoxStyle.msMsgCritical, "", "", 0)
                    GoTo Exit_
                End If
                ' isRowObject is set when any field expression mentions the related object type.
                ' bSum is set when any field expression contains "sum(", which makes the query
                ' grouped.
                For i = 0 To uc.Count - 1
                    If Not isRowObject And Not mRObjectType = "" Then
                        If InStr(uc.ListItem(i, 1), mRObjectType, vbTextCompare) > 0 Then isRowObject = True
                    End If
                    If Not bSum Then
                        If InStr(1, uc.ListItem(i, 1), "sum(", vbTextCompare) > 0 Then
                            bSum = True
                        End If
                    End If
                Next
                ' Order columns are added to the select list after the grouped fields but not to
                ' the group-by list. So when summing, every order is dropped, and the related
                ' object's order is kept only when its fields are selected.
                If Not isRowObject Then RObjectOrder = ""
                If bSum Then
                    RootOrder = ""
                    ROrder = ""
                    RObjectOrder = ""
                End If
                ' With Resume Next in force, adding a duplicate key fails silently, and the first
                ' direction seen is kept. The dictionary is case-insensitive.
                On Error Resume Next
                If oDict Is Nothing Then
                    oDict = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                Else
                    oDict.Clear()
                End If

                OrderSplit = Nothing
                ' Each order part maps to 1 for descending and 0 otherwise, with " asc" or " desc"
                ' removed. For example, "Date desc,Code" gives Date=1 and Code=0.
                OrderSplit = Split(RootOrder, ",")
                For r = 0 To UBound(OrderSplit)
                    If Len(OrderSplit(r)) > 0 Then
                        If Right(OrderSplit(r), 5) = " desc" Then
                            xSort = Trim(Replace(OrderSplit(r), " desc", "", 1, -1, vbTextCompare))
                            oDict.Add(xSort, 1)
                        Else
                            xSort = Trim(Replace(OrderSplit(r), " asc", "", 1, -1, vbTextCompare))
                            oDict.Add(xSort, 0)
                        End If
                    End If
                Next

                OrderSplit = Split(ROrder, ",")
                For r = 0 To UBound(OrderSplit)
                    If Len(OrderSplit(r)) > 0 Then
                        If Right(OrderSplit(r), 5) = " desc" Then
                            xSort = Trim(Replace(OrderSplit(r), " desc", "", 1, -1, vbTextCompare))
                            oDict.Add(xSort, 1)
                        Else
                            xSort = Trim(Replace(OrderSplit(r), " asc", "", 1, -1, vbTextCompare))
                            oDict.Add(xSort, 0)
                        End If
                    End If
                Next

                ' ID is always a sort key, placed after the root and row orders, so rows with
                ' equal keys come out in a fixed order. It is also the ID grouping used by the row
                ' loop.
                If Not oDict.ContainsKey("ID") Then
                    oDict.Add("ID", 0)
                End If

                ' Order keys of the related object are qualified with its type, so they resolve as
                ' related-object fields in ParseFields.
                OrderSplit = Split(RObjectOrder, ",")
                For r = 0 To UBound(OrderSplit)
                    If Len(OrderSplit(r)) > 0 Then
                        If Right(OrderSplit(r), 5) = " desc" Then
                            xSort = Trim(Replace(OrderSplit(r), " desc", "", 1, -1, vbTextCompare))
                            xSort = mRObjectType & "." & xSort
                            oDict.Add(xSort, 1)
                        Else
                            xSort = Trim(Replace(OrderSplit(r), " asc", "", 1, -1, vbTextCompare))
                            xSort = mRObjectType & "." & xSort
                            oDict.Add(xSort, 0)
                        End If
                    End If
                Next

                On Error GoTo Error_
                If Not RObject Is Nothing Then
                    ' For these two list-row types, an Argument column is turned into a code by
                    ' QueryIDToCode, which needs a prototype object of the matching document-row
                    ' type in ob.
                    If isRowObject Then
                        If mRObjectType = "BQListRow" Then
                            bIDToCode = True
                            ob = Nothing
                            ob = t.NewObject("BBookingRow")
                        ElseIf mRObjectType = "WQListRow" Or mRObjectType = "WQListRow2" Then
                            bIDToCode = True
                            ob = Nothing
                            ob = t.NewObject("WDocumentRow")
                        End If
                    End If
                End If

                'Creo Intestazione
                r = 1
                F0 = ""
                tmpFields = ""
                hasRArg = False
                hasRCond = False
                hasRField = False

                ' Each header cell gets the caption as its value, plus a hidden comment holding
                ' the field expression and format. The first cell also gets the TABLE line. The
                ' read-back loop above parses exactly this layout.
                xlSheet.Cells("1:1").Clear()
                ReDim aFormats(uc.Count)
                For i = 0 To uc.Count - 1
                    xlSheet.Cells(1, r).Value = uc.ListItem(i, 0)
                    F0 = uc.ListItem(i, 1)

                    If Len(uc.ListItem(i, 2)) > 0 Then
                        aFormats(i) = uc.ListItem(i, 2)
                    End If

                    If bIDToCode Then
                        If Not hasRArg Then
                            If InStr(F0, mRObjectType & ".Argument", vbTextCompare) > 0 Then hasRArg = True
                        End If

                        If Not hasRCond Then
                            If InStr(F0, mRObjectType & ".Condition", vbTextCompare) > 0 Then hasRCond = True
                        End If

                        If Not hasRField Then
                            If InStr(F0, mRObjectType & ".Field", vbTextCompare) > 0 Then hasRField = True
                        End If
                    End If

                    ' Field expressions are joined with ",," rather than ",", and ParseFields
                    ' output is split on the same separator.
                    tmpFields = tmpFields & If(tmpFields = "", F0, ",," & F0)

                    If r = 1 Then
                        xlSheet.Cells(1, r).AddComment("TABLE=" & mRowObjectType & vbCrLf & uc.ListItem(i, 1) & vbCrLf & "Format=" & aFormats(i), "SAF")
                    Else
                        xlSheet.Cells(1, r).AddComment(uc.ListItem(i, 1) & vbCrLf & "Format=" & aFormats(i), "SAF")
                    End If
                    xlSheet.Cells(1, r).Comment.Visible = False
                    r = r + 1
                Next
                ' The filter goes into a comment on the column after the last field, where
                ' read_filter looks for it.
                If Not FilterCanceled Then
                    If fFilter.Filter <> "" Then
                        If fFilter.chkFilter.Checked Then
                            xlSheet.Cells(1, r).AddComment("Filter=" & fFilter.Filter, "SAF")
                            xlSheet.Cells(1, r).Comment.Visible = False
                        End If
                    End If
                End If
                ' When an Argument column is selected, the Condition and Field columns are added
                ' if missing, because QueryIDToCode needs all three. nFields counts these added
                ' columns, but uc.Count does not.
                nFields = uc.Count
                If bIDToCode Then
                    If hasRArg Then
                        If Not hasRCond Then
                            tmpFields = tmpFields & ",," & mRObjectType & ".Condition"
                            nFields = nFields + 1
                        End If

                        If Not hasRField Then
                            tmpFields = tmpFields & ",," & mRObjectType & ".Field"
                            nFields = nFields + 1
                        End If
                    End If
                End If
                For Each sortField In oDict.Keys
                    tmpFields = tmpFields & ",," & sortField
                Next

                ' Select-list positions are, 1-based: ID first, then the uc fields, then any added
                ' columns, then the sort keys. For example, with 3 fields and no additions,
                ' nFields = 3 and the first sort key is at position 5, which is HeaderRows =
                ' nFields + 2.
                tmpFields = "ID,," & tmpFields
                HeaderRows = nFields + 2
                ' When both filters are set and differ, they are combined with AND. Otherwise
                ' whichever one is set is used, and with neither set, the field list is passed
                ' unwrapped.
                If RowObject.Filter <> "" AndAlso tmpFilter <> "" AndAlso Not RowObject.Filter = tmpFilter Then
                    tmpFields = "Filter(" & tmpFields & ";(" & tmpFilter & ") AND (" & RowObject.Filter & "))"
                ElseIf RowObject.Filter <> "" Then
                    tmpFields = "Filter(" & tmpFields & ";" & RowObject.Filter & ")"
                ElseIf tmpFilter <> "" Then
                    tmpFields = "Filter(" & tmpFields & ";" & tmpFilter & ")"
                End If
                s = 2

                objParams = t.newISAFParams()
                ParamsValue(objParams, "SelectQuery") = tmpFields
                ParamsValue(objParams, "LeftJoin") = True

                ' ParseFields turns the wrapped field list into SQL expressions, returns them
                ' separated by ",,", and fills the Where and From entries of objParams.
                sTemp = RowObject.Execute("ParseFields", objParams, 0)
                If sTemp <> "" Then
                    saFields = Nothing
                    saFields = Split(sTemp, ",,")
                    tmpGroup = ""
                    sSort = ""
                    ' Only positions 0 to nFields get an alias F0, F1 and so on, with F0 being ID.
                    ' F1, F2 and F3 record the aliases of the Field, Argument and Condition
                    ' columns. Every non-summed expression among them joins the group-by list, and
                    ' the sort keys after them keep no alias.
                    For i = 0 To nFields

                        If InStr(saFields(i), ".Argument", vbTextCompare) > 0 Then
                            F2 = "F" & i
                        End If

                        If InStr(saFields(i), ".Condition", vbTextCompare) > 0 Then
                            F3 = "F" & i
                        End If

                        If InStr(saFields(i), ".Field", vbTextCompare) > 0 Then
                            F1 = "F" & i
                        End If

                        If InStr(1, saFields(i), "sum(", vbTextCompare) > 0 Then
                            bSum = True
                        Else
                            tmpGroup = tmpGroup & If(tmpGroup <> "", ",", "") & "(" & saFields(i) & ")"
                        End If

                        saFields(i) = "(" & saFields(i) & ") as [F" & i & "]"
                    Next

                    sCondition = Trim(ParamsValue(objParams, "Where"))
                    sTableName = ParamsValue(objParams, "From")

                    tmpGroup = " group by " & tmpGroup

                    sTemp = Join(saFields, ",")
                Else
                    mCallback.MsgBox(1, SStr(safStrings.str_SQLError), SAFMsgBoxStyle.msMsgCritical, "", "", 0)
                    GoTo Exit_
                End If

                'Seleziono i Dati
                sFilter = "select " & sTemp & " from " & sTableName
                If sCondition <> "" Then
                    ' Removes a leading "AND" that the Where entry may carry. "AND x=1" becomes "
                    ' x=1".
                    If Left(sCondition, 3) = "AND" Then sCondition = " " & Mid(sCondition, 4)
                    sFilter = sFilter & " where " & sCondition
                End If

                If bSum Then
                    sFilter = sFilter & tmpGroup
                End If

                ' Orders by select-list position. With HeaderRows = 5 and the keys Date desc and
                ' ID, this appends " order by 5 desc,6".
                If oDict.Count > 0 Then
                    r = 0
                    For Each sortField In oDict.Keys
                        sSort = sSort & "," & HeaderRows + r
                        If oDict(sortField) = 1 Then
                            sSort = sSort & " desc"
                        End If
                        r = r + 1
                    Next
                    sSort = Mid(sSort, 2)
                    sSort = " order by " & sSort
                    sFilter = sFilter & sSort
                End If
                FilterOB = t.InitObject(sFilter, "", "", "", SAFRecordSetType.ssnNone)
                ' A query that fails to open is shown and logged, and the loop reopens the wizard.
                If FilterOB Is Nothing Then
                    mCallback.MsgBox(1, SStr(safStrings.str_SQLError) & ":" & vbCrLf & sFilter, SAFMsgBoxStyle.msMsgCritical, "", "", 0)
                    WriteLog(sFilter)
                Else
                    Exit Do
                End If
            Else
                GoTo Exit_
            End If
        Loop

        With FilterOB
            .FirstRec()
            If Not mCallback.Notify(1, enuSAFNotifies.msExist, "", If(FilterOB.EOF, 1, FilterOB.Count + 1)) Then GoTo Exit_
            If FilterOB.Count > 0 Then
                dblStep = 100 / (FilterOB.Count + 1)
                iStep = 2
            End If

            ' Data rows start at row 2, since s was set to 2. RowCounter controls whether the
            ' main-row columns are written on the current line.
            RowCounter = False
            Do While Not .EOF
                r = 1
                For i = 0 To uc.Count - 1
                    ' List column i is read from alias F(i + 1), because F0 holds the ID.
                    F5 = uc(i)
                    F0 = "F" & i + 1
                    ' Columns of the related object are written on every line.
                    If InStr(F5, mRObjectType & ".", vbTextCompare) > 0 Then
                        If bIDToCode Then
                            If F0 = F2 Then
                                ' Resolves the Argument value from the Field and Condition values,
                                ' using the prototype object and the first six characters of the
                                ' type name.
                                bvalue = QueryIDToCode(.Field(F1), .Field(F3), .Field(F2), ob, Left(mRObjectType, 6))
                            Else
                                bvalue = .Field(F0)
                            End If

                        Else
                            bvalue = .Field(F0)
                        End If
                        ' An explicit format replaces the value with the result of Vb6Format
                        ' before the type checks below.
                        If Len(aFormats(i)) > 0 Then
                            bvalue = VB6Helper.VB6Helper.Vb6Format(bvalue, aFormats(i))
                        End If
                        ' Strings are stored as text and cut to 32000 characters.
                        If TypeName(bvalue) = "String" Then
                            xlSheet.Cells(s, r).Style.Numberformat.Format = "@"
                            If CType(bvalue, String).Length > 32000 Then
                                bvalue = Left(CType(bvalue, String), 32000)
                            End If
                        End If

                        If TypeName(bvalue) = "Currency" OrElse TypeName(bvalue) = "Decimal" Then
                            xlSheet.Cells(s, r).Style.Numberformat.Format = "#,##0.00###"
                            xlSheet.Cells(s, r).Value = bvalue
                        ElseIf TypeOf bvalue Is DateTime Then
                            ' A date at or before the OLE zero date, with no explicit format, is
                            ' written as an empty cell.
                            If CDate(bvalue).ToOADate <= 0 AndAlso Len(aFormats(i)) = 0 Then
                                xlSheet.Cells(s, r).Value = ""
                            Else
                                xlSheet.Cells(s, r).Value = bvalue
                                If xlSheet.Column(r).Style.Numberformat.Format = "" OrElse xlSheet.Column(r).Style.Numberformat.Format = "General" Then
                                    xlSheet.Column(r).Style.Numberformat.Format = "#"
                                End If

                                ' A midnight time gives a short-date format. A date whose day part
                                ' is 0 gives a time-only format, so an OA value of 0.5 shows as
                                ' 12:00. Anything else gets the date plus the long time.
                                If CDate(bvalue).TimeOfDay.TotalSeconds = 0 Then
                                    If CDate(bvalue).ToOADate <> 0 Then
                                        xlSheet.Cells(s, r).Style.Numberformat.Format = DateTimeFormatInfo.CurrentInfo.ShortDatePattern
                                    End If
                                Else
                                    If Int(CDate(bvalue).ToOADate) = 0 Then
                                        xlSheet.Cells(s, r).Style.Numberformat.Format = DateTimeFormatInfo.CurrentInfo.ShortTimePattern
                                    Else
                                        xlSheet.Cells(s, r).Style.Numberformat.Format = DateTimeFormatInfo.CurrentInfo.ShortDatePattern & " " & DateTimeFormatInfo.CurrentInfo.LongTimePattern
                                    End If
                                End If

                            End If
                        Else
                            xlSheet.Cells(s, r).Value = bvalue
                        End If
                    ElseIf Not RowCounter Then

                        If bIDToCode Then
                            If F0 = F2 Then
                                bvalue = QueryIDToCode(.Field(F1), .Field(F3), .Field(F2), ob, Left(mRObjectType, 6))
                            Else
                                bvalue = .Field(F0)
                            End If

                        Else
                            bvalue = .Field(F0)
                        End If
                        If Len(aFormats(i)) > 0 Then
                            bvalue = VB6Helper.VB6Helper.Vb6Format(bvalue, aFormats(i))
                        End If
                        If TypeName(bvalue) = "String" Then
                            If CType(bvalue, String).Length > 32000 Then
                                bvalue = Left(CType(bvalue, String), 32000)
                            End If
                            xlSheet.Cells(s, r).Style.Numberformat.Format = "@"
                        End If

                        If TypeName(bvalue) = "Currency" OrElse TypeName(bvalue) = "Decimal" Then
                            xlSheet.Cells(s, r).Style.Numberformat.Format = "#,##0.00###"
                            xlSheet.Cells(s, r).Value = bvalue
                        ElseIf TypeOf bvalue Is DateTime Then
                            If CDate(bvalue).ToOADate <= 0 AndAlso Len(aFormats(i)) = 0 Then
                                xlSheet.Cells(s, r).Value = ""
                            Else
                                xlSheet.Cells(s, r).Value = bvalue
                                If xlSheet.Column(r).Style.Numberformat.Format = "" OrElse xlSheet.Column(r).Style.Numberformat.Format = "General" Then
                                    xlSheet.Column(r).Style.Numberformat.Format = "#"
                                End If

                                If CDate(bvalue).TimeOfDay.TotalSeconds = 0 Then
                                    If CDate(bvalue).ToOADate <> 0 Then
                                        xlSheet.Cells(s, r).Style.Numberformat.Format = DateTimeFormatInfo.CurrentInfo.ShortDatePattern
                                    End If
                                Else
                                    If Int(CDate(bvalue).ToOADate) = 0 Then
                                        xlSheet.Cells(s, r).Style.Numberformat.Format = DateTimeFormatInfo.CurrentInfo.ShortTimePattern
                                    Else
                                        xlSheet.Cells(s, r).Style.Numberformat.Format = DateTimeFormatInfo.CurrentInfo.ShortDatePattern & " " & DateTimeFormatInfo.CurrentInfo.LongTimePattern
                                    End If
                                End If

                            End If
                        Else
                            xlSheet.Cells(s, r).Value = bvalue
                        End If
                    End If
                    r = r + 1
                Next

                s = s + 1

                If Not fFilter.chkHeaderRows.Checked Then
                    RowCounter = True
                End If

                iStep = iStep + 1
                ' Progress is dblStep × (records done). With dblStep = 1, the first record reports
                ' "1 %".
                If Not mCallback.Notify(1, enuSAFNotifies.msValue, SStr(safStrings.msg_Export) & VB6Helper.VB6Helper.Vb6Format(dblStep * (iStep - 2), "###") & " %", Nothing) Then
                    TerminateExcel(True)
                    GoTo Exit_
                End If

                ' Compares the ID before and after moving to the next record. A change of ID
                ' re-enables the main-row columns for the next line.
                LastLine = CInt(.Field("F0"))
                .NextRec()
                NextLine = CInt(.Field("F0"))
                If LastLine <> NextLine Then
                    RowCounter = False
                End If

            Loop

        End With
' The overflow branch of Error_ also resumes here, so the rows written so far are still saved.
Save_:

        If Not mCallback.Notify(1, enuSAFNotifies.msValue, SStr(safStrings.msg_sav), Nothing) Then GoTo Exit_
        ' Bolding the header, freezing row 1, selecting the tab and autofitting are cosmetic, so
        ' their failures are ignored.
        On Error Resume Next

        BoldRow(1)
        xlSheet.View.FreezePanes(2, 1)
        xlSheet.View.TabSelected = True
        xlSheet.Cells(xlSheet.Dimension.Address).AutoFitColumns()

        On Error GoTo Error_
        ' An error 70 from this call sets bAccessDenied, which suppresses the success message.
        xlApp.SaveAs(New FileInfo(me_FileName))
        If Not bAccessDenied Then
            mCallback.MsgBox(1, SStr(safStrings.msg_ExSuccess), SAFMsgBoxStyle.msMsgInformation, "", "", 0)
        End If

        TerminateExcel()
        ' The checkbox choice is saved for the next export, and the file is opened with the shell
        ' when the checkbox is checked.
        If fFilter.chkOpenFile.Checked AndAlso Not fFilter.Canceled Then
            SAFObject.SAFConnect.SetUserOption(me_SAFObject.SAFConnect.UserID, "ExcelExport", "ShowTable", True, False)
            ShellExecute(me_FileName)
            GoTo Exit_
        Else
            SAFObject.SAFConnect.SetUserOption(me_SAFObject.SAFConnect.UserID, "ExcelExport", "ShowTable", False, False)
        End If
Exit_:
        On Error Resume Next
        TerminateExcel()

        ' The temp file is removed only when the target file exists.
        If File.Exists(me_FileName) Then
            If File.Exists(TempFile) Then File.Delete(TempFile)
        End If

        me_SAFObject = Nothing
        RowObject = Nothing
        RObject = Nothing
        uc = Nothing
        ob = Nothing
        fFilter.Dispose()
        Exit Function
Error_:
        ErrLine = Erl()
        ErrNo = Err.Number

        ' Errors 53, 70 and 75 are skipped: 70 and 75 after a 100 ms pause, and 70 also marks
        ' access as denied. Error 429 reports Excel as unavailable. Error 1004 beyond 65535 rows
        ' saves what has been written.
        Select Case ErrNo
            Case 53
                Resume Next
            Case 70
                Thread.Sleep(100)
                bAccessDenied = True
                Resume Next
            Case 75
                Thread.Sleep(100)
                Resume Next
            Case 429
                mCallback.MsgBox(1, SStr(safStrings.msg_Excel), SAFMsgBoxStyle.msMsgCritical, "", "", 0)
                Resume Exit_
            Case 1004
                If s > 65535 Then
                    mCallback.MsgBox(1, SStr(safStrings.msg_Overflow), SAFMsgBoxStyle.msMsgCritical, "", "", 0)
                    Resume Save_
                End If
        End Select

        ' Retry re-executes the failing statement, Ignore continues after it, and any other answer
        ' leaves through Exit_.
        Select Case mCallback.MsgBox(1, "Rida:" & ErrLine & vbCrLf & "Viga " & ErrNo & " ," & Err.Description, SAFMsgBoxStyle.msMsgCritical + SAFMsgBoxStyle.msAbortRetryIgnore, "", "", 0)
            Case SAFMsgBoxResult.msRetry
                Resume
            Case SAFMsgBoxResult.msIgnore
                Resume Next
            Case Else
                Resume Exit_
        End Select

    End Function

    ''' <summary>
    ''' Offers the .xlsx mask and "all files" to the host's file dialog. It returns False, without
    ''' touching the mask, when no object is given.
    ''' </summary>
    Private Function ISafImpExp_SetOptions(ByVal SAFObject As ISAFObject, Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        Dim ObjType As String = ""
        Dim sTitle As String
        sTitle = ""
        me_SAFObject = SAFObject
        If me_SAFObject Is Nothing Then Exit Function
        ObjType = me_SAFObject.SAFType
        ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strNewExcelFileMask, sTitle, sTitle) & "|" & SStr(safStrings.str_AllFiles, sTitle, sTitle)
        ISafImpExp_SetOptions = True
        me_SAFObject = Nothing
    End Function

    ''' <summary>
    ''' Resume Next keeps the constructor from throwing. The defaults set here are what the host
    ''' sees before SetOptions runs.
    ''' </summary>
    Public Sub New()
        On Error Resume Next
        me_Properties = CreateParams()
        ParamsValue(me_Properties, "FileMask") = SStr(safStrings.str_AllFiles, "", "")
        ParamsValue(me_Properties, "Mode") = "Normal"
        ParamsValue(me_Properties, "ErrResponse") = "Ask"
        ParamsValue(me_Properties, "MultiIndex") = True
    End Sub

    Private Sub Class_Terminate()
        me_Properties = Nothing
        uc = Nothing
        TerminateExcel()
    End Sub

    ''' <summary>
    ''' Appends ".xlsx" only to a path that contains a backslash. "C:\out\report" becomes
    ''' "C:\out\report.xlsx", while a bare "report" is left unchanged.
    ''' </summary>
    Private Sub SetFileName()
        If Trim(me_FileName) <> "" Then
            If InStr(me_FileName, "\") > 0 Then
                If UCase(Right(me_FileName, 5)) <> ".XLSX" Then me_FileName = me_FileName & ".xlsx"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disposes the sheet, then the workbook, then the package, and clears each field. Later Is
    ''' Nothing checks then reopen the package from the file.
    ''' </summary>
    Private Sub TerminateExcel(Optional ByVal force As Boolean = False)
        If Not xlSheet Is Nothing Then
            xlSheet.Dispose()
            xlSheet = Nothing
        End If
        If Not xlBook Is Nothing Then
            xlBook.Dispose()
            xlBook = Nothing
        End If
        If Not xlApp Is Nothing Then
            xlApp.Dispose()
            xlApp = Nothing
        End If
    End Sub

    Private Sub BoldRow(ByVal Row As Integer)
        xlSheet.Row(Row).Style.Font.Bold = True
    End Sub

    ''' <summary>
    ''' Returns "" for a cell without a comment. It strips "_x000D_", the XML escape of a carriage
    ''' return, which the vbCrLf separators of written comments can leave behind, so that splitting
    ''' on vbLf gives clean lines.
    ''' </summary>
    Private Function GetExcelComment(ByVal r As Integer, ByVal c As Integer) As String
        Dim mstr As String = ""
        If Not xlSheet.Cells(r, c).Comment Is Nothing Then
            mstr = xlSheet.Cells(r, c).Comment.Text
            mstr = Replace(mstr, "_x000D_", "")
        End If
        GetExcelComment = mstr
    End Function

    Public Function SAFMsgBox(ByRef Prompt As String, _
        Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, _
        Optional ByRef Title As String = "", _
        Optional ByRef Helpfile As String = "", _
        Optional ByVal Context As Integer = 0) As MsgBoxResult

    End Function

    ''' <summary>
    ''' Importing is not offered: ImportData returns Nothing and the import mask is empty.
    ''' </summary>
    Public Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property Mode As String Implements ISAFImportExportNET.Mode
    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin
End Class
