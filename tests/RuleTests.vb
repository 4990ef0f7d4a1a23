Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports OfficeOpenXml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFExcelNET
Imports SAFHost

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Private instance binding flags, used below to reach TextExport's hidden QMarks field and the
    ''' CheckValues and SetFileName methods through reflection.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    <Fact>
    Public Sub SetFilter_SelectionsAndTheObjectsFilters()
        Using host As New TestHost()
            Dim seen As New List(Of String)
            ' The object carries its own filter "ID<3". A selection placed in me_Selection wins
            ' over it, as the first three expected values show.
            Dim ob As ISAFObject = host.Server.InitObject("GRCompany", "", "ID<3", "", SAFRecordSetType.ssnNone)
            ' An integer array becomes an IN list, a single integer becomes "ID=", and a string
            ' passes through unchanged. Nothing falls back to the object's filter, and it also
            ' leaves me_Selection empty for the steps that follow.
            For Each selection As Object In {New Integer() {3, 7}, 5, "Code='X'", Nothing}
                me_Selection = selection
                SetFilter(ob)
                seen.Add(tmpFilter)
            Next
            ' With no selection set, the report filter is joined to the object filter with "And",
            ' which gives "ID<3 And Code<>'X'".
            CType(ob, SQLiteObject).Attributes(ISAFObjectAttributeEnum.SAFObjAttribute_ReportFilter) = "Code<>'X'"
            SetFilter(ob)
            seen.Add(tmpFilter)
            ' The expected values show date filters resolved to the matching IDs. The earlier date
            ' matches IDs 1 and 2. The later date matches none and gives "1=0", a filter that
            ' selects nothing rather than no filter at all.
            For Each filter As String In {"Created > {d '2020-01-01'}", "Created > {d '2030-01-01'}"}
                ob.Filter = filter
                SetFilter(ob)
                seen.Add(tmpFilter)
            Next
            Dim rows As ISAFObject = host.Server.InitObject("WDocumentRow", "", "", "", SAFRecordSetType.ssnNone)
            ' One selected row is combined with a source filter. A condition that names the
            ' WDOCUMENT table is appended with "and", while the bare DOCNAME condition is dropped,
            ' leaving "ID=2".
            me_Selection = 2
            For Each source As String In {"WDOCUMENT.DOCNAME='PAYROLL'", "DOCNAME='PAYROLL'"}
                CType(rows, SQLiteObject).Attributes(ISAFObjectAttributeEnum.SAFObjAttribute_SourceFilter) = source
                SetFilter(rows)
                seen.Add(tmpFilter)
            Next
            ' The selection is cleared so MakeFilter is checked on its argument alone; it yields
            ' the same IN list that SetFilter gives for an array selection.
            me_Selection = Nothing
            seen.Add(MakeFilter(New Integer() {3, 7}))
            ' The expected values follow the order of the appends: four selections, report filter,
            ' two dates, two source filters, then MakeFilter.
            Assert.Equal({"ID IN (3,7)", "ID=5", "Code='X'", "ID<3", "ID<3 And Code<>'X'", "ID IN (1,2)", "1=0",
                          "ID=2 and WDOCUMENT.DOCNAME='PAYROLL'", "ID=2", "ID IN (3,7)"}, seen)
        End Using
    End Sub

    <Fact>
    Public Sub InitRowObject_CataloguesDocumentsAndReports()
        Using host As New TestHost()
            Dim seen As New List(Of String)
            For Each type As String In {"GRCompany", "GRCompanyCat", "SDINVOICE", "BPBooking"}
                Dim rowObject As ISAFObject = Nothing, rObject As ISAFObject = Nothing
                ' Reset on every pass, because InitRowObject may rewrite tmpFilter, as the last
                ' case shows.
                tmpFilter = "ID=1"
                InitRowObject(host.Server.InitObject(type, "", "", "", SAFRecordSetType.ssnNone), rowObject, rObject)
                seen.Add(rowObject.SAFType & "/" & If(rObject Is Nothing, "", rObject.SAFType) & "/" & tmpFilter)
            Next
            ' A plain type gets no second object and keeps its filter. For BPBooking, the row
            ' object replaces the document type, and the ID condition becomes a condition on the
            ' BPBooking column.
            Assert.Equal({"GRCompany//ID=1", "GRCompanyCat/GRCompanyCatRel/ID=1", "SDINVOICE/SDINVOICEROW/ID=1", "BBookingRow/BQListRow/BPBooking=1"}, seen)
        End Using
    End Sub

    <Fact>
    Public Sub Excel_SortsByTheOrdersAndDuplicatesHeaderFields()
        Using host As New TestHost()
            ' The proxy supplies the row object sorted by Amount descending, so rows inside one
            ' invoice follow this order while invoices follow the export's Order.
            host.Proxy.DataObject("SDINVOICEROW") = host.Server.InitObject("SDINVOICEROW", "Amount desc", "", "", SAFRecordSetType.ssnNone)
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "DocNo")
                                         ' The row node must be expanded before its field nodes
                                         ' can be found by AddField.
                                         Tree(w).Nodes.Find("SDINVOICEROW", False)(0).Expand()
                                         AddField(w, "SDINVOICEROW.Amount")
                                         ' Header rows repeat the document field on every row
                                         ' line, which is why "INV-1" appears three times below.
                                         Find(Of CheckBox)(w, "chkHeaderRows").Checked = True
                                         ExportNow(w)
                                     End Sub)
            host.Export("ExcelExport", "SDINVOICE", host.FilePath("o.xlsx"), Order:="DocNo desc")
            Using p As New ExcelPackage(New FileInfo(host.FilePath("o.xlsx")))
                Dim ws As ExcelWorksheet = p.Workbook.Worksheets(1)
                ' These are rows 2 to 5 under the header line. Invoices run DocNo descending, and
                ' INV-1's amounts run 50.5, 30.25, 25.5 from the proxy's sort.
                Assert.Equal({"INV-2 90.75", "INV-1 50.5", "INV-1 30.25", "INV-1 25.5"},
                             Enumerable.Range(2, 4).Select(Function(r) ws.Cells(r, 1).Text & " " & ws.Cells(r, 2).GetValue(Of String)()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Text_SortsWritesFieldPathsAndGroupsSums()
        Using host As New TestHost()
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         ' Writes the field names as the first line, here "Code".
                                         Find(Of CheckBox)(w, "chkCreateHeaderLineV").Checked = True
                                         ExportNow(w)
                                     End Sub)
            host.Export("TextExport", "GRCompany", host.FilePath("o.txt"), Order:="Code desc")
            ' Text values are wrapped in QMarks and sorted by the Order "Code desc".
            Assert.Equal({"Code", """NORD""", """BALT""", """ACME"""}, File.ReadAllLines(host.FilePath("o.txt")))
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "DocNo")
                                         Tree(w).Nodes.Find("SDINVOICEROW", False)(0).Expand()
                                         AddField(w, "SDINVOICEROW.Amount")
                                         ' Answers the input box that cmdEdit opens by replacing
                                         ' the field's value with a sum expression.
                                         host.Callback.Edit = Sub(p) p.Value("Value") = "sum(SDINVOICEROW.Amount)"
                                         ' Item 1 is the Amount field, the second one added.
                                         Find(Of ListView)(w, "lvwList").Items(1).Selected = True
                                         Click(w, "cmdEdit")
                                         Click(w, "cmdExport")
                                     End Sub)
            host.Export("TextExport", "SDINVOICE", host.FilePath("s.txt"))
            ' The sum groups rows per invoice, so INV-1 gives 50.5 + 30.25 + 25.5 = 106.25.
            ' Numbers are unquoted and separated by ";".
            Assert.Equal({"""INV-1"";106.25", """INV-2"";90.75"}, File.ReadAllLines(host.FilePath("s.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Excel_OtherTablesWorkbookStartsEmptyAndRefusedFilterIsNotUsed()
        Using host As New TestHost()
            Dim file As String = host.FilePath("w.xlsx")
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         Find(Of CheckBox)(w, "chkFilter").Checked = True
                                         ' "Code ===" is refused with "Invalid filter.", and the
                                         ' export still runs unfiltered: all three companies reach
                                         ' Sheet1.
                                         CType(w, frmWizard).Filter = "Code ==="
                                         ExportNow(w)
                                     End Sub)
            host.Export("ExcelExport", "GRCompany", file)
            Assert.Contains("Invalid filter.", host.Callback.Messages)
            Dim count As Integer = -1
            host.OnForm("frmWizard", Sub(w)
                                         ' Read as soon as the wizard opens. It is expected to be
                                         ' 0 even though the file already holds the first export's
                                         ' sheet.
                                         count = CType(w, frmWizard).ctlExcel1.Count
                                         AddField(w, "DocNo")
                                         Click(w, "cmdExport")
                                     End Sub)
            host.Export("ExcelExport", "SDINVOICE", file)
            Assert.Equal(0, count)
            Using p As New ExcelPackage(New FileInfo(file))
                Dim ws As ExcelWorksheet = p.Workbook.Worksheets("Sheet1")
                Assert.Equal({"ACME", "BALT", "NORD"}, {ws.Cells(2, 1).Text, ws.Cells(3, 1).Text, ws.Cells(4, 1).Text})
                ' No cell comment is written on the header row here.
                Assert.Null(ws.Cells(1, 2).Comment)
                ' The second export lands on a new sheet in the same file, leaving Sheet1 as it
                ' was.
                Assert.Equal("INV-2", p.Workbook.Worksheets("Sheet2").Cells(3, 1).Text)
            End Using
            host.Export("ExcelExport", "GRCompany", host.FilePath("old.xls"))
            Assert.Equal("XLS format not supported. Please save this file in XLSX format (Excel 2007 or newer).", host.Callback.Messages.Last())
            ' An .xls target is refused with a message, and no file is created.
            Assert.False(IO.File.Exists(host.FilePath("old.xls")))
        End Using
    End Sub

    <Fact>
    Public Sub Templates_IniExportAndImport()
        Using host As New TestHost()
            Dim ini As String = host.FilePath("list.ini"), other As String = host.FilePath("other.ini")
            ' This template declares Table=SDINVOICE, so importing it into a GRCompany export must
            ' be refused.
            File.WriteAllText(other, "[Fields]" & vbCrLf & "Count=1" & vbCrLf & "F1=DocNo" & vbCrLf & "[General]" & vbCrLf & "Table=SDINVOICE" & vbCrLf)
            Dim items As String = Nothing
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         Click(w, "cmdTemplate")
                                         Click(w, "cmdCancel")
                                     End Sub)
            host.OnForm("frmTemplate", Sub(f)
                                           ' Index 1 is "SAF Company list", the second entry, as
                                           ' the items check shows.
                                           Find(Of ComboBox)(f, "cmbTemplate").SelectedIndex = 1
                                           Click(f, "cmdExport")
                                           Click(f, "cmdExport")
                                           ' Gives the name asked for on import.
                                           host.Callback.Edit = Sub(p) p.Value("Name") = "Imported"
                                           Click(f, "cmdImport")
                                           Click(f, "cmdImport")
                                           ' Only "Imported" is added, because the second import
                                           ' is refused.
                                           items = String.Join(",", Find(Of ComboBox)(f, "cmbTemplate").Items.Cast(Of Object)())
                                           Click(f, "cmdCancel")
                                       End Sub)
            ' The file dialogs are answered in queue order: export into a missing folder (no
            ' message follows), export to list.ini, import list.ini, import other.ini.
            host.OnForm("", Sub(d) ChooseFile(d, host.FilePath("missing/list.ini")))
            host.OnForm("", Sub(d) ChooseFile(d, ini))
            host.OnForm("", Sub(d) ChooseFile(d, ini))
            host.OnForm("", Sub(d) ChooseFile(d, other))
            host.Export("ExcelExport", "GRCompany", host.FilePath("t.xlsx"))
            ' Line endings are stripped before comparing. The exported template counts two fields.
            Assert.StartsWith("[Fields]" & vbLf & "Count=2", File.ReadAllText(ini).Replace(vbCr, ""))
            Assert.Equal("Empty template,SAF Company list,Imported", items)
            ' Exactly two messages: the failed export into the missing folder reports nothing.
            Assert.Equal({"Template exported", "Cannot import template - invalid datatype (Sales invoice)."}, host.Callback.Messages)
        End Using
    End Sub

    ''' <summary>Types the full path into the file dialog and presses its Save or Open button.</summary>
    Private Shared Sub ChooseFile(ByVal Dialog As Form, ByVal FileName As String)
        ' Only editable combo boxes are kept; the last of them is taken as the file name box.
        Dim boxes As List(Of ComboBox) = Dialog.Controls.OfType(Of ComboBox)().Where(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).ToList()
        boxes.Last().Text = FileName
        ' The first button titled Save or Open confirms the dialog.
        Dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
    End Sub

    <Fact>
    Public Sub SStr_PlaceholdersLanguagesAndBounds()
        UIStrings.LoadSAFStrings()
        Try
            SAFServFunctions.SAFLang = SAFLanguageEnum.safEstonianLang
            ' The argument fills the message's placeholder.
            Assert.Equal("Viga maketi impordil - vale andmetüüp (X).", SStr(safStrings.msg_WrongTable, "X"))
            ' Arguments beyond what the text uses are ignored.
            Assert.Equal("Teksti fail (*.txt;*.csv)|*.txt;*.csv", SStr(safStrings.strTextFileMask, "", ""))
            SAFServFunctions.SAFLang = SAFLanguageEnum.Auto
            ' Under Auto the English text is used, and the argument directly follows it.
            Assert.Equal("Invalid filter.X", SStr(safStrings.msg_InvalidFilter, "X"))
            ' The range bounds give an empty string.
            Assert.Equal("", SStr(safStrings.str_First))
            Assert.Equal("", SStr(safStrings.str_Last))
        Finally
            ' SAFLang is shared state, so it is restored even when an assertion fails, before
            ' other tests run.
            SAFServFunctions.SAFLang = SAFLanguageEnum.safEnglishLang
        End Try
    End Sub

    <Fact>
    Public Sub CheckValuesAndSetFileName()
        Dim text As New TextExport()
        ' QMarks must be set, or strings would not be wrapped.
        GetType(TextExport).GetField("QMarks", Hidden).SetValue(text, """")
        Dim check As Func(Of Object, String) = Function(v) CStr(GetType(TextExport).GetMethod("CheckValues", Hidden).Invoke(text, {v}))
        ' Inner quotes are doubled, and booleans become TRUE and FALSE. Double 3.1 gives "3.10",
        ' Decimal 2.123456 rounds to "2.12346", and Decimal 0.5 pads to "0.50".
        Assert.Equal({"""a""""b""", "TRUE", "FALSE", "3.10", "2.12346", "7", "0.50"},
                     {check("a""b"), check(True), check(False), check(3.1), check(2.123456D), check(7), check(0.5D)})
        Dim seen As New List(Of String)
        For Each exporter As Object In {text, New ExcelExport()}
            For Each name As String In {"C:\out\list", "C:\out\list.csv", "list"}
                me_FileName = name
                exporter.GetType().GetMethod("SetFileName", Hidden).Invoke(exporter, Nothing)
                seen.Add(me_FileName)
            Next
        Next
        ' The text exporter adds ".txt" only to a path with no extension. The Excel exporter adds
        ' ".xlsx" even after ".csv". A bare name without a folder stays unchanged in both.
        Assert.Equal({"C:\out\list.txt", "C:\out\list.csv", "list", "C:\out\list.xlsx", "C:\out\list.csv.xlsx", "list"}, seen)
    End Sub
End Class
