' The example host: a stand-in for the SAF program. It opens the stand-in database, finds the
' ISAFPluginNET in the plug-in's assembly, creates the exporter the user names, hands it a callback
' and its properties, and calls SetOptions and ExportData.
' Usage: ExampleHost.exe database.db ExcelExport|TextExport type file [id,id,...] [English|Estonian]
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.ServFunctions
Imports SAFHost

Module ExampleHost

    <STAThread>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Usage: ExampleHost.exe database.db ExcelExport|TextExport type file [id,id,...] [English|Estonian]")
            Return 2
        End If
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim language As SAFLanguageEnum = If(args.Length > 5 AndAlso args(5).Equals("Estonian", StringComparison.OrdinalIgnoreCase), SAFLanguageEnum.safEstonianLang, SAFLanguageEnum.safEnglishLang)
        Dim selection As Object = Nothing
        If args.Length > 4 AndAlso args(4) <> "" Then selection = args(4).Split(","c).Select(Function(id) CInt(id)).ToArray()

        SQLiteServer.CreateDatabase(args(0), Path.Combine(folder, "demo.sql"))
        Dim server As New SQLiteServer(args(0), Environment.UserName, 1)

        Dim assembly As Assembly = Assembly.LoadFrom(Path.Combine(folder, "MellariaSAFSAFExcelNET.dll"))
        Dim pluginClass As Type = assembly.GetTypes().First(Function(t) t.IsClass AndAlso GetType(ISAFPluginNET).IsAssignableFrom(t))
        Dim plugin As ISAFPluginNET = CType(Activator.CreateInstance(pluginClass), ISAFPluginNET)
        For Each info As IPluginTypeInfoNET In plugin.PluginTypes()
            Console.WriteLine(info.ClassName & ": " & info.Description(language))
        Next

        Dim exporter As ISAFImportExportNET = plugin.CreatePlugin(args(1), language)
        If exporter Is Nothing Then
            Console.WriteLine("The plug-in has no exporter " & args(1))
            Return 1
        End If
        Application.EnableVisualStyles()
        exporter.Callback = New HostCallback()
        SAFServFunctions.ParamsValue(exporter.Properties, "SBEProxy") = New SAFSBEproxy()

        Dim ob As ISAFObject = server.InitObject(args(2), "", "", "", SAFRecordSetType.ssnNone)
        Dim fileName As String = Path.GetFullPath(args(3))
        exporter.SetOptions(ob, selection)
        Console.WriteLine("File mask: " & CStr(SAFServFunctions.ParamsValue(exporter.Properties, "FileMask")))
        exporter.ExportData(ob, selection, fileName)
        Console.WriteLine(If(File.Exists(fileName), "Written: " & fileName, "No file was written."))
        Return 0
    End Function

    ''' <summary>The host's side of the dialog: message boxes, progress and the input box.</summary>
    Private Class HostCallback
        Implements ISAFCallback

        Public Function MsgBox(ByVal Level As Integer, ByVal Prompt As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Dim icon As MessageBoxIcon = CType(Style And &H70, MessageBoxIcon)
            ' Style And 7 keeps only the button set and Style And &H70 only the icon, relying on
            ' VB's MsgBox numbers matching MessageBoxButtons, MessageBoxIcon and DialogResult.
            ' VB's default-button bits (256, 512), help-button bit (16384) and modal bits are
            ' dropped, and HelpFile, Context and Level go unused, unlike VB's MsgBox, which
            ' honours them.
            Return CType(MessageBox.Show(Prompt, If(Title = "", "SAF", Title), CType(Style And 7, MessageBoxButtons), icon), SAFMsgBoxResult)
        End Function

        Public Function Notify(ByVal Level As Integer, ByVal Kind As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean Implements ISAFCallback.Notify
            If Text <> "" Then Console.WriteLine(Text)
            Return True
        End Function

        ''' <summary>One box a param, ReadOnly ones locked; True on OK, with the edited values.</summary>
        Public Function InputBox(ByVal Level As Integer, ByVal Params As ISAFParams, ByVal Style As SAFMsgBoxStyle, ByVal Title As String) As Boolean Implements ISAFCallback.InputBox
            Using form As New Form(), table As New TableLayoutPanel()
                form.Text = If(Title = "", "SAF", Title)
                form.StartPosition = FormStartPosition.CenterScreen
                form.AutoSize = True
                form.AutoSizeMode = AutoSizeMode.GrowAndShrink
                table.AutoSize = True
                table.ColumnCount = 2
                Dim boxes As New Dictionary(Of String, TextBox)
                For Each name As String In Params.Names
                    Dim box As New TextBox() With {.Text = CStr(Params.Value(name)), .Width = 300, .Name = name,
                                                   .ReadOnly = CBool(If(Params.Attribute(name, "ReadOnly"), False))}
                    table.Controls.Add(New Label() With {.Text = name, .AutoSize = True})
                    table.Controls.Add(box)
                    boxes(name) = box
                Next
                Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK}
                Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
                table.Controls.Add(ok)
                table.Controls.Add(cancel)
                form.Controls.Add(table)
                form.AcceptButton = ok
                form.CancelButton = cancel
                If form.ShowDialog() <> DialogResult.OK Then Return False
                For Each name As String In boxes.Keys
                    If Not boxes(name).ReadOnly Then Params.Value(name) = boxes(name).Text
                Next
                Return True
            End Using
        End Function
    End Class

End Module
