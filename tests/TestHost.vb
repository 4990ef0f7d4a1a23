Imports System.IO
Imports System.Windows.Forms
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFExcelNET
Imports SAFHost

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host's answers: message boxes from a queue (OK where it is empty), the input box from Edit;
''' the progress stops the export after 10000 notices, so a run that never ends fails instead.
''' </summary>
Public Class TestCallback
    Implements ISAFCallback

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Queue(Of Integer)
    Public Edit As Action(Of ISAFParams)
    Private mNotices As Integer

    Public Function MsgBox(ByVal Level As Integer, ByVal Prompt As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(Prompt)
        Return CType(If(Answers.Count > 0, Answers.Dequeue(), 1), SAFMsgBoxResult)
    End Function

    Public Function Notify(ByVal Level As Integer, ByVal Kind As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean Implements ISAFCallback.Notify
        mNotices += 1
        Return mNotices < 10000
    End Function

    Public Function InputBox(ByVal Level As Integer, ByVal Params As ISAFParams, ByVal Style As SAFMsgBoxStyle, ByVal Title As String) As Boolean Implements ISAFCallback.InputBox
        If Edit Is Nothing Then Return False
        Edit(Params)
        Return True
    End Function
End Class

''' <summary>
''' Joins the plug-in as the host does, over a fresh copy of stubs/demo.sql, and plays the user: each
''' step runs when a form of its name is the newest open form.
''' </summary>
Public Class TestHost
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "safexcel-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As SQLiteServer
    Public ReadOnly Callback As New TestCallback
    Public ReadOnly Proxy As New SAFSBEproxy
    Private ReadOnly mSteps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim db As String = Path.Combine(Folder, "demo.db")
        SQLiteServer.CreateDatabase(db, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo.sql"))
        Server = New SQLiteServer(db, "tester", 1)
    End Sub

    Public Function FilePath(ByVal Name As String) As String
        Return Path.Combine(Folder, Name)
    End Function

    Public Sub OnForm(ByVal FormName As String, ByVal Steps As Action(Of Form))
        mSteps.Enqueue(New KeyValuePair(Of String, Action(Of Form))(FormName, Steps))
    End Sub

    Public Function CreateExporter(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.safEnglishLang) As ISAFImportExportNET
        Dim plugin As ISAFPluginNET = New DefaultPlugin()
        Dim exporter As ISAFImportExportNET = plugin.CreatePlugin(Name, Language)
        exporter.Callback = Callback
        SAFServFunctions.ParamsValue(exporter.Properties, "SBEProxy") = Proxy
        Return exporter
    End Function

    ''' <summary>SetOptions and ExportData on the records of SAFType, with the queued steps as the user.</summary>
    Public Sub Export(ByVal Exporter As String, ByVal SAFType As String, ByVal FileName As String,
                      Optional ByVal Selection As Object = Nothing, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.safEnglishLang,
                      Optional ByVal Order As String = "")
        Dim ex As ISAFImportExportNET = CreateExporter(Exporter, Language)
        Dim ob As ISAFObject = Server.InitObject(SAFType, Order, "", "", SAFRecordSetType.ssnNone)
        ex.SetOptions(ob, Selection)
        Run(Sub() ex.ExportData(ob, Selection, FileName))
    End Sub

    ''' <summary>Runs Action while a timer plays the queued steps; a form left open with no step is closed.</summary>
    Public Sub Run(ByVal Action As Action)
        Dim idle As Integer
        Using timer As New Timer() With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    Dim forms As List(Of Form) = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
                    If forms.Count = 0 Then Exit Sub
                    Dim top As Form = forms.Last()
                    If mSteps.Count > 0 AndAlso mSteps.Peek().Key = top.Name Then
                        Dim stepAction As Action(Of Form) = mSteps.Dequeue().Value
                        idle = 0
                        top.BeginInvoke(Sub() stepAction(top))
                    Else
                        idle += 1
                        If idle > 100 Then top.Close()
                    End If
                End Sub
            timer.Start()
            Action()
        End Using
        Assert.True(mSteps.Count = 0, "Steps left; messages: " & String.Join("|", Callback.Messages))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>Finds the wizard's and dialogs' controls by name, as a user finds them on screen.</summary>
Public Module Ui
    Public Function Find(Of T As Control)(ByVal Form As Control, ByVal Name As String) As T
        Return CType(Form.Controls.Find(Name, True)(0), T)
    End Function

    Public Sub Click(ByVal Form As Control, ByVal Name As String)
        Find(Of Button)(Form, Name).PerformClick()
    End Sub

    Public Function Tree(ByVal Form As Control) As TreeView
        Return Find(Of TreeView)(Form, "treeStruc")
    End Function

    ''' <summary>Unticks "Show Excel table" (or "Open text file") and presses Export.</summary>
    Public Sub ExportNow(ByVal Form As Control)
        Find(Of CheckBox)(Form, "chkOpenFile").Checked = False
        Click(Form, "cmdExport")
    End Sub

    ''' <summary>Selects the tree node of a field path and presses Add.</summary>
    Public Sub AddField(ByVal Form As Control, ByVal FieldPath As String)
        Dim t As TreeView = Tree(Form)
        t.SelectedNode = t.Nodes.Find(FieldPath, True)(0)
        Click(Form, "cmdLisa")
    End Sub

    ''' <summary>Raises a control's event as the user's key or mouse would, e.g. "OnKeyDown".</summary>
    Public Sub Raise(ByVal Target As Control, ByVal Method As String, ByVal Args As EventArgs)
        Target.GetType().GetMethod(Method, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Target, {Args})
    End Sub

    Public Function ListNames(ByVal Form As Control) As String()
        Return Find(Of ListView)(Form, "lvwList").Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
    End Function

    Public Function ListTags(ByVal Form As Control) As String()
        Return Find(Of ListView)(Form, "lvwList").Items.Cast(Of ListViewItem)().Select(Function(i) CStr(i.Tag)).ToArray()
    End Function
End Module
