' Stand-in for the SAF host's WinForms components (Mellaria.SAF.SAFCompNET): its form and button
' bases, and a wrapper of the WinForms open and save dialogs.
Imports System.Windows.Forms

Namespace Mellaria.SAF.SAFCompNET

    Public Class SAFIForm
        Inherits Form

        ''' <summary>
        ''' Centers the form during Load, as WinForms on Windows does, so that a position a form sets
        ''' after its base Load stands; Mono would center it again once it is shown.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            If StartPosition = FormStartPosition.CenterScreen Then
                StartPosition = FormStartPosition.Manual
                CenterToScreen()
            End If
            MyBase.OnLoad(e)
        End Sub
    End Class

    Public Class SAFIButton
        Inherits Button
    End Class

    Public Class clsFileDialog
        Public Property Filter As String = ""
        Public Property FileName As String = ""
        Public Property InitDir As String
        Public Property DialogCanceled As Boolean

        Public Sub ShowSave(ByVal Owner As IWin32Window)
            Show(New SaveFileDialog(), Owner)
        End Sub

        Public Sub ShowOpen(ByVal Owner As IWin32Window)
            Show(New OpenFileDialog(), Owner)
        End Sub

        Private Sub Show(ByVal dlg As FileDialog, ByVal Owner As IWin32Window)
            Using dlg
                dlg.Filter = Filter
                dlg.FileName = FileName
                If InitDir <> "" Then dlg.InitialDirectory = InitDir
                DialogCanceled = dlg.ShowDialog(Owner) <> DialogResult.OK
                If Not DialogCanceled Then FileName = dlg.FileName
            End Using
        End Sub
    End Class

End Namespace
