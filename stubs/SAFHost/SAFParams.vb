' Stand-in for the SAF host's parameter lists (Mellaria.SAF.SAFParamsTypeLib): named values, each
' with named attributes (ReadOnly, MustExist), names compared without regard to case.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        ''' <summary>The names in the order they were first set.</summary>
        ReadOnly Property Names As List(Of String)
        Property Value(ByVal Name As String) As Object
        Property Attribute(ByVal Name As String, ByVal AttrName As String) As Object
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mAttributes As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Names As New List(Of String) Implements ISAFParams.Names

        Public Property Value(ByVal Name As String) As Object Implements ISAFParams.Value
            Get
                Dim v As Object = Nothing
                mValues.TryGetValue(Name, v)
                Return v
            End Get
            Set(ByVal v As Object)
                If Not mValues.ContainsKey(Name) Then Names.Add(Name)
                mValues(Name) = v
            End Set
        End Property

        Public Property Attribute(ByVal Name As String, ByVal AttrName As String) As Object Implements ISAFParams.Attribute
            Get
                Dim v As Object = Nothing
                mAttributes.TryGetValue(Name & "|" & AttrName, v)
                Return v
            End Get
            Set(ByVal v As Object)
                mAttributes(Name & "|" & AttrName) = v
            End Set
        End Property
    End Class

End Namespace
