' Stand-in for the SAF host's shared settings (Mellaria.SAF.SAFShared): a user's settings, kept in
' a file of the user's so that they last between runs.
Namespace Mellaria.SAF.SAFShared

    Public Class SAFSettings
        Public Property User As String = ""

        Private ReadOnly Property FilePath As String
            Get
                Dim folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SAF")
                IO.Directory.CreateDirectory(folder)
                Return IO.Path.Combine(folder, "settings-" & User & ".ini")
            End Get
        End Property

        ''' <summary>A setting's value as text, or DefaultValue where it has none.</summary>
        Public Property SettingsValue(ByVal Key As String, Optional ByVal DefaultValue As Object = Nothing) As Object
            Get
                Dim values As Dictionary(Of String, String) = Load()
                If values.ContainsKey(Key) Then Return values(Key)
                Return DefaultValue
            End Get
            Set(ByVal value As Object)
                Dim values As Dictionary(Of String, String) = Load()
                values(Key) = CStr(value)
                IO.File.WriteAllLines(FilePath, values.Select(Function(kv) kv.Key & "=" & kv.Value))
            End Set
        End Property

        Private Function Load() As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If IO.File.Exists(FilePath) Then
                For Each line As String In IO.File.ReadAllLines(FilePath)
                    Dim eq As Integer = line.IndexOf("="c)
                    If eq > 0 Then values(line.Substring(0, eq)) = line.Substring(eq + 1)
                Next
            End If
            Return values
        End Function
    End Class

End Namespace
