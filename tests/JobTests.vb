Imports System.IO
Imports System.Windows.Forms
Imports OfficeOpenXml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFExcelNET

''' <summary>One short test a job of ../shared/JOBS.md, through the plug-in as the host joins it.</summary>
Public Class JobTests

    <Fact>
    Public Sub Job1_Registration()
        Dim plugin As ISAFPluginNET = New DefaultPlugin()
        Dim types As List(Of IPluginTypeInfoNET) = plugin.PluginTypes().ToList()
        Assert.Equal({"SAFExcelNET.ExcelExport", "SAFExcelNET.TextExport"}, types.Select(Function(t) t.ClassName))
        Assert.Equal(types(0).SupportedSAFTypes, types(1).SupportedSAFTypes)
        Assert.Contains("GRCompany", types(0).SupportedSAFTypes)
        Assert.Equal("SAF andmete eksport (TXT,CSV)", types(1).Description(SAFLanguageEnum.safEstonianLang))
        Assert.Equal(3, types(0).Description.Count)
        Assert.IsType(GetType(ExcelExport), plugin.CreatePlugin("excelEXPORT", SAFLanguageEnum.safEstonianLang))
        Assert.Equal(SAFLanguageEnum.safEstonianLang, SAFServFunctions.SAFLang)
        Assert.IsType(GetType(TextExport), plugin.CreatePlugin("TextExport"))
        Assert.Null(plugin.CreatePlugin("PdfExport"))
    End Sub

    <Fact>
    Public Sub Job2_ExcelExportToNewWorkbook()
        Using host As New TestHost()
            Dim file As String = host.FilePath("companies.xlsx")
            host.OnForm("frmWizard", Sub(w)
                                         AddField(w, "Code")
                                         AddField(w, "CreditLimit")
                                         AddField(w, "Created")
                                         Find(Of CheckBox)(w, "chkOpenFile").Checked = False
                                         Click(w, "cmdExport")
                                     End Sub)
            host.Export("ExcelExport", "GRCompany", file, New Integer() {1, 3})
            Using p As New ExcelPackage(New FileInfo(file))
                Dim ws As ExcelWorksheet = p.Workbook.Worksheets("Sheet1")
                Assert.Equal("Code", ws.Cells(1, 1).Text)
                Assert.Equal("TABLE=GRCompany" & vbLf & "Code" & vbLf & "Format=", ws.Cells(1, 1).Comment.Text.Replace(vbCr, ""))
                Assert.True(ws.Cells(1, 2).Style.Font.Bold)
                Assert.Equal("NORD", ws.Cells(3, 1).GetValue(Of String)())
                Assert.Equal(0.125D, ws.Cells(3, 2).GetValue(Of Decimal)())
                Assert.Equal("#,##0.00###", ws.Cells(3, 2).Style.Numberformat.Format)
                Assert.Equal(#6/30/2019#, ws.Cells(3, 3).GetValue(Of Date)())
                Assert.Null(ws.Cells(4, 1).Value)
            End Using
            Assert.Equal("False", host.Server.SAFConnect.GetUserOption(1, "ExcelExport", "ShowTable", Nothing, False))
        End Using
    End Sub
End Class
