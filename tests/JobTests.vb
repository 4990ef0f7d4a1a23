Imports System.IO
Imports System.Windows.Forms
Imports OfficeOpenXml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFExcelNET

''' <summary>One short test a job of ../shared/JOBS.md, through the plug-in as the host joins it.</summary>
Public Class JobTests

    ''' <summary>
    ''' Checks registration as the host sees it: two exporters over one set of types, looked up by
    ''' class name.
    ''' </summary>
    <Fact>
    Public Sub Job1_Registration()
        Dim plugin As ISAFPluginNET = New DefaultPlugin()
        Dim types As List(Of IPluginTypeInfoNET) = plugin.PluginTypes().ToList()
        ' Order matters: types(0) is the Excel exporter and types(1) the text one in the asserts
        ' below.
        Assert.Equal({"SAFExcelNET.ExcelExport", "SAFExcelNET.TextExport"}, types.Select(Function(t) t.ClassName))
        Assert.Equal(types(0).SupportedSAFTypes, types(1).SupportedSAFTypes)
        Assert.Contains("GRCompany", types(0).SupportedSAFTypes)
        Assert.Equal("SAF andmete eksport (TXT,CSV)", types(1).Description(SAFLanguageEnum.safEstonianLang))
        ' Description is indexed by language, and the Excel exporter carries three entries.
        Assert.Equal(3, types(0).Description.Count)
        ' The lookup ignores case ("excelEXPORT" finds ExcelExport), and passing a language to
        ' CreatePlugin also sets the shared SAFLang, as the next line checks.
        Assert.IsType(GetType(ExcelExport), plugin.CreatePlugin("excelEXPORT", SAFLanguageEnum.safEstonianLang))
        Assert.Equal(SAFLanguageEnum.safEstonianLang, SAFServFunctions.SAFLang)
        Assert.IsType(GetType(TextExport), plugin.CreatePlugin("TextExport"))
        ' A name that neither exporter has gives Nothing rather than an error.
        Assert.Null(plugin.CreatePlugin("PdfExport"))
    End Sub

    ''' <summary>
    ''' Excel export to a new file: values keep their types and formats, each header cell records
    ''' its field, and a save into a folder that does not exist ends in an "Error saving file"
    ''' message.
    ''' </summary>
    <Fact>
    Public Sub Job2_ExcelExportToNewWorkbook()
        Using host As New TestHost()
            Dim file As String = host.FilePath("companies.xlsx")
            ' The handler runs when the plug-in shows frmWizard during the Export call below.
            ' Fields are added in the order they become columns A, B and C.
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         AddField(w, "CreditLimit")
                                         AddField(w, "Created")
                                         ExportNow(w)
                                     End Sub)
            ' IDs 1 and 3 give two data rows under the header, rows 2 and 3, so row 4 stays empty.
            ' Sheet row 3 holds the second record, NORD.
            host.Export("ExcelExport", "GRCompany", file, New Integer() {1, 3})
            Using p As New ExcelPackage(New FileInfo(file))
                Dim ws As ExcelWorksheet = p.Workbook.Worksheets("Sheet1")
                Assert.Equal("Code", ws.Cells(1, 1).Text)
                ' The header comment holds the table, the field and an empty Format line. Carriage
                ' returns are removed so the check passes whether the comment uses CRLF or LF.
                Assert.Equal("TABLE=GRCompany" & vbLf & "Code" & vbLf & "Format=", ws.Cells(1, 1).Comment.Text.Replace(vbCr, ""))
                Assert.True(ws.Cells(1, 2).Style.Font.Bold)
                Assert.Equal("NORD", ws.Cells(3, 1).GetValue(Of String)())
                ' CreditLimit stays a number, and its format allows two to five decimals, so 0.125
                ' shows in full rather than as 0.13.
                Assert.Equal(0.125D, ws.Cells(3, 2).GetValue(Of Decimal)())
                Assert.Equal("#,##0.00###", ws.Cells(3, 2).Style.Numberformat.Format)
                ' Created is written as a date value, not as text.
                Assert.Equal(#6/30/2019#, ws.Cells(3, 3).GetValue(Of Date)())
                Assert.Null(ws.Cells(4, 1).Value)
            End Using
            ' The export saved the ShowTable option for user 1 under ExcelExport; it reads back as
            ' the text False.
            Assert.Equal("False", host.Server.SAFConnect.GetUserOption(1, "ExcelExport", "ShowTable", Nothing, False))
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         ExportNow(w)
                                     End Sub)
            ' The second wizard handler serves this export. The target folder does not exist, so
            ' saving fails and the host's last message reports it.
            host.Export("ExcelExport", "GRCompany", host.FilePath("missing/companies.xlsx"))
            Assert.Contains("Error saving file", host.Callback.Messages.Last())
        End Using
    End Sub

    ''' <summary>
    ''' Exports a second time into an existing workbook: the wizard comes back with the first run's
    ''' fields, captions and filter, and the new data goes on another sheet.
    ''' </summary>
    <Fact>
    Public Sub Job3_ExcelExportIntoExistingWorkbook()
        Using host As New TestHost()
            Dim file As String = host.FilePath("companies.xlsx")
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         ' Puts Created in the list with the caption Since and the
                                         ' format yyyy: the caption heads the column and the
                                         ' format applies to each value.
                                         CType(w, frmWizard).ctlExcel1.AddToList("Created", "Since", "", "yyyy")
                                         Find(Of CheckBox)(w, "chkFilter").Checked = True
                                         ' ID<3 keeps records 1 and 2, so only sheet rows 2 and 3
                                         ' hold data and row 4 is empty.
                                         CType(w, frmWizard).Filter = "ID<3"
                                         ExportNow(w)
                                     End Sub)
            host.Export("ExcelExport", "GRCompany", file)
            Using p As New ExcelPackage(New FileInfo(file))
                ' Sheet1 is changed and saved outside the plug-in before the second export opens
                ' the same file.
                p.Workbook.Worksheets("Sheet1").Cells(1, 3).Value = "Note"
                p.Save()
            End Using
            Dim names As String() = Nothing, tags As String() = Nothing, filter As String = Nothing
            ' This handler only reads the restored state and clicks Export, so every value
            ' asserted below comes from the first run's settings.
            host.OnForm("frmWizard", Sub(w)
                                         names = ListNames(w)
                                         tags = ListTags(w)
                                         filter = CType(w, frmWizard).Filter
                                         Click(w, "cmdExport")
                                     End Sub)
            host.Export("ExcelExport", "GRCompany", file)
            Assert.Equal({"Code", "Since"}, names)
            Assert.Equal({"Code", "Created"}, tags)
            Assert.Equal("ID<3", filter)
            Using p As New ExcelPackage(New FileInfo(file))
                ' The second export's data is on Sheet2, beside the existing Sheet1.
                Dim ws As ExcelWorksheet = p.Workbook.Worksheets("Sheet2")
                Assert.Equal("Since", ws.Cells(1, 2).Text)
                ' The yyyy format reduces the second record's Created date to its year.
                Assert.Equal("2021", ws.Cells(3, 2).Text)
                ' The filter is noted on the header cell just right of the last field: column 3
                ' when there are two fields.
                Assert.Equal("Filter=ID<3", ws.Cells(1, 3).Comment.Text)
                Assert.Equal("", ws.Cells(4, 1).Text)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Text export uses semicolons between fields, double quotes around strings with inner quotes
    ''' doubled, and numbers with a point and two decimals. A header line of field names is written
    ''' when chkCreateHeaderLine is set.
    ''' </summary>
    <Fact>
    Public Sub Job4_TextExport()
        Using host As New TestHost()
            Dim file As String = host.FilePath("companies.txt")
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         AddField(w, "Name")
                                         AddField(w, "CreditLimit")
                                         Find(Of CheckBox)(w, "chkCreateHeaderLine").Checked = True
                                         ExportNow(w)
                                     End Sub)
            host.Export("TextExport", "GRCompany", file, New Integer() {1, 2})
            ' Example: the name Acme "Tools" Ltd is written as "Acme ""Tools"" Ltd", and 15000.5
            ' is written as 15000.50.
            Assert.Equal({"Code;Name;CreditLimit", """ACME"";""Acme """"Tools"""" Ltd"";15000.50", """BALT"";""Baltic Trade"";2500.00"}, IO.File.ReadAllLines(file))
            ' 7 is MsgBoxResult.No. Refusing the overwrite question leaves the file's three lines
            ' as they were.
            host.Callback.Answers.Enqueue(7)
            host.Export("TextExport", "GRCompany", file)
            Assert.Equal(3, IO.File.ReadAllLines(file).Length)
            Assert.Equal("File already exists. Overwrite?", host.Callback.Messages.Last())
        End Using
    End Sub

    ''' <summary>
    ''' Field picker: link folders open on demand; fields are added by AddField, double-click or
    ''' Enter; they are moved with Ctrl+Up or XPUp and removed with Delete or cmdKustuta; an export
    ''' with an empty list is refused.
    ''' </summary>
    <Fact>
    Public Sub Job5_FieldPicker()
        Using host As New TestHost()
            Dim seen As New List(Of String)
            host.OnForm("frmWizard", Sub(w)
                                         Dim t As TreeView = Tree(w)
                                         Dim folder As TreeNode = t.Nodes.Find("GRCompany", False)(0)
                                         ' Both link folders, GRCompany and SDINVOICEROW, carry
                                         ' the tag FolderNotExp before they are opened.
                                         seen.Add(CStr(folder.Tag) & ":" & CStr(t.Nodes.Find("SDINVOICEROW", False)(0).Tag))
                                         folder.Expand()
                                         ' After Expand, the folder lists the linked type's fields
                                         ' in this order, each named with the folder as its
                                         ' prefix.
                                         seen.Add(String.Join(",", folder.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Name)))
                                         AddField(w, "DocNo")
                                         t.SelectedNode = t.Nodes.Find("GRCompany.Name", True)(0)
                                         ' Double-click adds the selected tree field, and Enter
                                         ' does the same below, so the list becomes DocNo,
                                         ' GRCompany.Name, DocDate.
                                         Raise(t, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
                                         t.SelectedNode = t.Nodes.Find("DocDate", True)(0)
                                         Raise(t, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                                         Dim list As ListView = Find(Of ListView)(w, "lvwList")
                                         ' DocDate, the third item, moves up once with Ctrl+Up and
                                         ' again with XPUp, ending first:
                                         ' DocDate,DocNo,GRCompany.Name.
                                         list.Items(2).Selected = True
                                         Raise(list, "OnKeyDown", New KeyEventArgs(Keys.Up Or Keys.Control))
                                         Click(w, "XPUp")
                                         seen.Add(String.Join(",", ListTags(w)))
                                         ' Delete removes DocDate, which is still selected,
                                         ' leaving DocNo and GRCompany.Name.
                                         Raise(list, "OnKeyDown", New KeyEventArgs(Keys.Delete))
                                         ' The host callback answers the edit request from cmdEdit
                                         ' by setting the item's Value to an expression.
                                         host.Callback.Edit = Sub(p) p.Value("Value") = "upper(GRCompany.Name)"
                                         list.Items(0).Selected = False
                                         list.Items(1).Selected = True
                                         Click(w, "cmdEdit")
                                         ' Editing keeps the tag GRCompany.Name, and the
                                         ' expression appears in the second column.
                                         seen.Add(String.Join(",", ListTags(w)) & "|" & list.Items(1).SubItems(1).Text)
                                         list.Items(1).Selected = True
                                         Click(w, "cmdKustuta")
                                         list.Items(0).Selected = True
                                         Click(w, "cmdKustuta")
                                         ' Both items are gone by now, so Export leaves the wizard
                                         ' open (Visible is True) and no file is written.
                                         Click(w, "cmdExport")
                                         seen.Add(w.Visible.ToString())
                                         Click(w, "cmdCancel")
                                     End Sub)
            host.Export("ExcelExport", "SDINVOICE", host.FilePath("x.xlsx"))
            Assert.Equal({"FolderNotExp:FolderNotExp", "GRCompany.Code,GRCompany.Created,GRCompany.CreditLimit,GRCompany.Name,GRCompany.GRCompanyCat", "DocDate,DocNo,GRCompany.Name", "DocNo,GRCompany.Name|upper(GRCompany.Name)", "True"}, seen)
            Assert.False(IO.File.Exists(host.FilePath("x.xlsx")))
            ' The two wizard handlers are used in turn during the one export at the end. After the
            ' export attempt with the unknown function nosuch, the wizard is shown again, and
            ' closing it there writes no file.
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "DocNo")
                                         host.Callback.Edit = Sub(p) p.Value("Value") = "nosuch(DocNo)"
                                         Find(Of ListView)(w, "lvwList").Items(0).Selected = True
                                         Click(w, "cmdEdit")
                                         ExportNow(w)
                                     End Sub)
            host.OnForm("frmWizard", Sub(w)
                                         host.Callback.Edit = Sub(p) p.Value("Value") = "DocNo"
                                         Find(Of ListView)(w, "lvwList").Items(0).Selected = True
                                         Click(w, "cmdEdit")
                                         w.Close()
                                     End Sub)
            host.Export("ExcelExport", "SDINVOICE", host.FilePath("x.xlsx"))
            Assert.False(IO.File.Exists(host.FilePath("x.xlsx")))
        End Using
    End Sub

    ''' <summary>
    ''' Without an aggregate, each invoice row gets its own sheet row and the head fields are blank
    ''' after the first. With sum(), each invoice is a single row holding the total.
    ''' </summary>
    <Fact>
    Public Sub Job6_DetailRowsAndSums()
        Using host As New TestHost()
            For Each sum As Boolean In {False, True}
                Dim withSum As Boolean = sum
                host.OnForm("frmWizard", Sub(w)
                                             AddField(w, "DocNo")
                                             ' The SDINVOICEROW folder is opened first so that its
                                             ' Amount field can be picked.
                                             Tree(w).Nodes.Find("SDINVOICEROW", False)(0).Expand()
                                             AddField(w, "SDINVOICEROW.Amount")
                                             If withSum Then
                                                 host.Callback.Edit = Sub(p) p.Value("Value") = "sum(SDINVOICEROW.Amount)"
                                                 Find(Of ListView)(w, "lvwList").Items(1).Selected = True
                                                 Click(w, "cmdEdit")
                                             End If
                                             ExportNow(w)
                                         End Sub)
                ' sum & ".xlsx" turns the Boolean into its text, giving False.xlsx and True.xlsx.
                host.Export("ExcelExport", "SDINVOICE", host.FilePath(sum & ".xlsx"))
            Next
            Using rows As New ExcelPackage(New FileInfo(host.FilePath("False.xlsx"))), sums As New ExcelPackage(New FileInfo(host.FilePath("True.xlsx")))
                Dim ws As ExcelWorksheet = rows.Workbook.Worksheets(1)
                ' INV-1 spans rows 2 to 4, three rows with DocNo only on the first, and INV-2
                ' starts at row 5.
                Assert.Equal({"INV-1", "", "", "INV-2"}, {ws.Cells(2, 1).Text, ws.Cells(3, 1).Text, ws.Cells(4, 1).Text, ws.Cells(5, 1).Text})
                Assert.Equal(50.5D, ws.Cells(4, 2).GetValue(Of Decimal)())
                ws = sums.Workbook.Worksheets(1)
                Assert.Equal({"INV-1", "INV-2", ""}, {ws.Cells(2, 1).Text, ws.Cells(3, 1).Text, ws.Cells(4, 1).Text})
                ' With sum, INV-1's three amounts, 50.5 among them, add up to 106.25 on one row.
                Assert.Equal(106.25D, ws.Cells(2, 2).GetValue(Of Decimal)())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Custom filter: invalid text keeps frmFilter open with a message, and a valid filter limits
    ''' the rows and is noted in the header. A filter set directly on the wizard combines with the
    ''' ID list.
    ''' </summary>
    <Fact>
    Public Sub Job7_CustomFilter()
        Using host As New TestHost()
            Dim stillOpen As Boolean
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         Raise(Find(Of CheckBox)(w, "chkFilter"), "OnClick", EventArgs.Empty)
                                         Click(w, "cmdFilter")
                                         ExportNow(w)
                                     End Sub)
            host.OnForm("frmFilter", Sub(f)
                                         Find(Of TextBox)(f, "txtFilter").Text = "Code ==="
                                         ' cmdOK with "Code ===" is refused: the form stays
                                         ' visible and the host receives "Invalid filter."
                                         Click(f, "cmdOK")
                                         stillOpen = f.Visible
                                         Find(Of TextBox)(f, "txtFilter").Text = "Code LIKE 'N%'"
                                         Click(f, "cmdOK")
                                     End Sub)
            host.Export("ExcelExport", "GRCompany", host.FilePath("f.xlsx"))
            Assert.True(stillOpen)
            Assert.Contains("Invalid filter.", host.Callback.Messages)
            Using p As New ExcelPackage(New FileInfo(host.FilePath("f.xlsx")))
                Dim ws As ExcelWorksheet = p.Workbook.Worksheets(1)
                ' Only NORD matches Code LIKE 'N%', so row 3 is empty.
                Assert.Equal({"NORD", ""}, {ws.Cells(2, 1).Text, ws.Cells(3, 1).Text})
                Assert.Equal("Filter=Code LIKE 'N%'", ws.Cells(1, 2).Comment.Text)
            End Using
            host.Callback.Messages.Clear()
            Dim either As String = "Code='ACME' OR Code='NORD'"
            ' Each entry is exporter, filter and file name. IDs 1 and 2 are ACME and BALT, and the
            ' filter allows ACME or NORD, so only ACME remains in both outputs. The last entry's
            ' invalid filter is not applied: both IDs come out, with a message.
            For Each export As String() In {({"ExcelExport", either, "o.xlsx"}), ({"TextExport", either, "o.txt"}), ({"TextExport", "Code ===", "r.txt"})}
                Dim filter As String = export(1)
                host.OnForm("frmWizard", Sub(w)
                                             AddField(w, "Code")
                                             Find(Of CheckBox)(w, "chkFilter").Checked = True
                                             CType(w, frmWizard).Filter = filter
                                             ExportNow(w)
                                         End Sub)
                host.Export(export(0), "GRCompany", host.FilePath(export(2)), New Integer() {1, 2})
            Next
            Using p As New ExcelPackage(New FileInfo(host.FilePath("o.xlsx")))
                Assert.Equal({"ACME", ""}, {p.Workbook.Worksheets(1).Cells(2, 1).Text, p.Workbook.Worksheets(1).Cells(3, 1).Text})
            End Using
            ' The text files here have no header line; each line is one quoted code.
            Assert.Equal({"""ACME"""}, IO.File.ReadAllLines(host.FilePath("o.txt")))
            Assert.Equal({"""ACME""", """BALT"""}, IO.File.ReadAllLines(host.FilePath("r.txt")))
            Assert.Contains("Invalid filter.", host.Callback.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' Templates: saving, marking a default, refusing to overwrite or delete built-in ones,
    ''' loading, and deleting after confirmation.
    ''' </summary>
    <Fact>
    Public Sub Job8_Templates()
        Using host As New TestHost()
            Dim seen As New List(Of String)
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         AddField(w, "Name")
                                         Click(w, "cmdTemplate")
                                         seen.Add(String.Join(",", ListTags(w)))
                                         Click(w, "cmdTemplate")
                                         seen.Add(String.Join(",", ListTags(w)))
                                         Click(w, "cmdCancel")
                                     End Sub)
            ' The two frmTemplate handlers serve the two cmdTemplate clicks above, in order.
            host.OnForm("frmTemplate", Sub(f)
                                           Dim combo As ComboBox = Find(Of ComboBox)(f, "cmbTemplate")
                                           combo.Text = "Mine"
                                           ' Saving under a new name adds Mine as the third entry
                                           ' and reports "Template saved".
                                           Click(f, "cmdSave")
                                           combo.SelectedIndex = 2
                                           ' Marks Mine as the default, after which it is listed
                                           ' as *Mine.
                                           Click(f, "cmdSetDeafault")
                                           combo.SelectedIndex = 1
                                           ' SAF Company list is built in, so both saving over it
                                           ' and deleting it are refused with a message.
                                           Click(f, "cmdSave")
                                           Click(f, "cmdDelete")
                                           seen.Add(String.Join(",", combo.Items.Cast(Of Object)()))
                                           combo.SelectedIndex = 0
                                           ' Loading Empty template clears the list, which gives
                                           ' the empty second entry in seen.
                                           Click(f, "cmdOK")
                                       End Sub)
            host.OnForm("frmTemplate", Sub(f)
                                           Find(Of ComboBox)(f, "cmbTemplate").SelectedIndex = 2
                                           ' Loading Mine brings back Code and Name.
                                           Click(f, "cmdOK")
                                       End Sub)
            host.Export("ExcelExport", "GRCompany", host.FilePath("t.xlsx"))
            host.OnForm("frmWizard", Sub(w)
                                         ' On the next export the wizard opens with the default
                                         ' template, Mine, already loaded.
                                         seen.Add(String.Join(",", ListTags(w)))
                                         Click(w, "cmdTemplate")
                                         Click(w, "cmdCancel")
                                     End Sub)
            host.OnForm("frmTemplate", Sub(f)
                                           Dim combo As ComboBox = Find(Of ComboBox)(f, "cmbTemplate")
                                           combo.SelectedIndex = 2
                                           ' 6 is MsgBoxResult.Yes, which confirms "Delete
                                           ' template?" so that Mine leaves the list.
                                           host.Callback.Answers.Enqueue(6)
                                           Click(f, "cmdDelete")
                                           seen.Add(String.Join(",", combo.Items.Cast(Of Object)()))
                                           Click(f, "cmdCancel")
                                       End Sub)
            host.Export("ExcelExport", "GRCompany", host.FilePath("t.xlsx"))
            Assert.Equal({"Empty template,SAF Company list,*Mine", "", "Code,Name", "Code,Name", "Empty template,SAF Company list"}, seen)
            ' Only these four messages appear; loading, setting the default and cancelling add
            ' none.
            Assert.Equal({"Template saved", "This template cannot be overwritten.", "This template cannot be deleted.", "Delete template?"}, host.Callback.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' Report export: for BPBooking, a report type, the wizard starts with preset fields, and the
    ''' list rows' Argument, a list of IDs, is written as the codes of the records it names.
    ''' </summary>
    <Fact>
    Public Sub Job9_ReportExportWritesArgumentCodes()
        Using host As New TestHost()
            Dim start As String = Nothing
            For Each exporter As String In {"ExcelExport", "TextExport"}
                host.OnForm("frmWizard", Sub(w)
                                             ' start is set in both runs, so the asserted value
                                             ' comes from the second, TextExport run.
                                             start = String.Join(",", ListTags(w))
                                             Tree(w).Nodes.Find("BQListRow", False)(0).Expand()
                                             AddField(w, "BQListRow.Argument")
                                             ExportNow(w)
                                         End Sub)
                host.Export(exporter, "BPBooking", host.FilePath(If(exporter = "TextExport", "r.txt", "r.xlsx")))
            Next
            Assert.Equal("AmountBase,BRAccount.Code", start)
            Using p As New ExcelPackage(New FileInfo(host.FilePath("r.xlsx")))
                Dim ws As ExcelWorksheet = p.Workbook.Worksheets(1)
                ' Column A holds the number 1200.5, its stored value without a trailing zero. The
                ' Argument cell keeps its comma-separated form, with codes in place of IDs.
                Assert.Equal({"1200.5", "1000", "1000,2000"}, {ws.Cells(2, 1).GetValue(Of String)(), ws.Cells(2, 2).Text, ws.Cells(2, 3).Text})
                ' Codes follow the ID order given in the Argument, here 3000 before 1000, not
                ' sorted.
                Assert.Equal("3000,1000", ws.Cells(4, 3).Text)
            End Using
            ' The text file has three bookings and no header. Amounts take two decimals, and codes
            ' are quoted as strings.
            Assert.Equal({"1200.50;""1000"";""1000,2000""", "300.25;""2000"";""2000""", "99.99;""3000"";""3000,1000"""}, IO.File.ReadAllLines(host.FilePath("r.txt")))
        End Using
    End Sub

    ''' <summary>
    ''' The wizard's position, size and first column width are saved on Cancel and reused by the
    ''' other exporter's wizard.
    ''' </summary>
    <Fact>
    Public Sub Job10_WizardPlacementIsRemembered()
        Using host As New TestHost()
            Dim seen As String = Nothing
            host.OnForm("frmWizard", Sub(w)
                                         ' SetBounds takes left, top, width and height: 40, 30,
                                         ' 808 and 587, the first four values expected below.
                                         w.SetBounds(40, 30, 808, 587)
                                         Find(Of ListView)(w, "lvwList").Columns(0).Width = 150
                                         Click(w, "cmdCancel")
                                     End Sub)
            host.Export("ExcelExport", "GRCompany", host.FilePath("p.xlsx"))
            host.OnForm("frmWizard", Sub(w)
                                         ' The last item checks the text layout:
                                         ' chkCreateHeaderLine is placed below ctlExcel1.
                                         seen = String.Join(",", w.Left, w.Top, w.Width, w.Height, Find(Of ListView)(w, "lvwList").Columns(0).Width,
                                                            Find(Of CheckBox)(w, "chkCreateHeaderLine").Top >= Find(Of Control)(w, "ctlExcel1").Bottom)
                                         Click(w, "cmdCancel")
                                     End Sub)
            ' TextExport reads what ExcelExport saved, so the placement is shared between the two
            ' exporters.
            host.Export("TextExport", "GRCompany", host.FilePath("p.txt"))
            Assert.Equal("40,30,808,587,150,True", seen)
        End Using
    End Sub

    ''' <summary>
    ''' Language: Estonian gives Estonian captions on both forms and an Estonian success message;
    ''' with Russian the wizard keeps the English captions.
    ''' </summary>
    <Fact>
    Public Sub Job11_Language()
        Using host As New TestHost()
            Dim seen As New List(Of String)
            host.OnForm("frmWizard", Sub(w)
                                         seen.Add(Find(Of Button)(w, "cmdExport").Text & "|" & Find(Of CheckBox)(w, "chkFilter").Text)
                                         AddField(w, "Code")
                                         Click(w, "cmdTemplate")
                                         ExportNow(w)
                                     End Sub)
            host.OnForm("frmTemplate", Sub(f)
                                           seen.Add(Find(Of Button)(f, "cmdSave").Text & "|" & f.Text)
                                           Click(f, "cmdCancel")
                                       End Sub)
            ' In the Estonian run the export succeeds, and its completion message is the only one
            ' the host receives.
            host.Export("ExcelExport", "GRCompany", host.FilePath("l.xlsx"), Language:=SAFLanguageEnum.safEstonianLang)
            host.OnForm("frmWizard", Sub(w)
                                         seen.Add(Find(Of Button)(w, "cmdExport").Text)
                                         Click(w, "cmdCancel")
                                     End Sub)
            ' With Russian, the Export button shows the English &Export.
            host.Export("ExcelExport", "GRCompany", host.FilePath("m.xlsx"), Language:=SAFLanguageEnum.safRussianLang)
            Assert.Equal({"&Eksport|Kasuta filtrit", "&Salvesta|Maketid", "&Export"}, seen)
            ' Single holds because the Russian run is cancelled and adds no message.
            Assert.Equal("Andmete eksport lõppes edukalt", host.Callback.Messages.Single())
        End Using
    End Sub
End Class
