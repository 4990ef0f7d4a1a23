' Stand-in for the SAF host's script proxy (Mellaria.SAF.ScriptProxy): the data objects the host
' has open, and DVItems, named items with values and sub-items that read and write .ini text.
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ScriptProxy

    Public Class SAFSBEproxy
        Private ReadOnly mObjects As New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The host's open object of a type; Nothing where it has none.</summary>
        Public Property DataObject(ByVal SAFType As String) As ISAFObject
            Get
                Dim ob As ISAFObject = Nothing
                mObjects.TryGetValue(SAFType, ob)
                Return ob
            End Get
            Set(ByVal value As ISAFObject)
                mObjects(SAFType) = value
            End Set
        End Property
    End Class

    Public Class DVItem
        Public Sub New(ByVal Name As String, ByVal Value As Object)
            Me.Name = Name
            Me.Value = Value
        End Sub
        Public ReadOnly Property Name As String
        Public Property Value As Object
        Public ReadOnly Property SubItems As New DVItems
    End Class

    Public Class DVItems
        Private ReadOnly mItems As New List(Of DVItem)

        Public Function Add(ByVal Name As String, Optional ByVal Value As Object = Nothing) As DVItem
            Dim it As New DVItem(Name, Value)
            mItems.Add(it)
            Return it
        End Function

        ''' <summary>The item of that name, whatever its case; Nothing where there is none.</summary>
        Public Function Item(ByVal Name As String) As DVItem
            Return mItems.Find(Function(it) String.Equals(it.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub Clear()
            mItems.Clear()
        End Sub

        ''' <summary>Reads .ini text: a [section] an item, a Key=Value line a sub-item.</summary>
        Public Sub Create(ByVal Text As String, Optional ByVal Append As Boolean = False)
            If Not Append Then Clear()
            Dim section As DVItem = Nothing
            For Each raw As String In Text.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim line As String = raw.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = Add(line.Substring(1, line.Length - 2))
                ElseIf section IsNot Nothing AndAlso line.Contains("=") Then
                    Dim eq As Integer = line.IndexOf("="c)
                    section.SubItems.Add(line.Substring(0, eq), line.Substring(eq + 1))
                End If
            Next
        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New Text.StringBuilder()
            For Each it As DVItem In mItems
                sb.Append("[" & it.Name & "]" & vbCrLf)
                For Each s As DVItem In it.SubItems.mItems
                    sb.Append(s.Name & "=" & CStr(s.Value) & vbCrLf)
                Next
            Next
            Return sb.ToString()
        End Function
    End Class

End Namespace
