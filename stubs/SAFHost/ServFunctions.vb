' Stand-in for the SAF host's service functions (Mellaria.SAF.ServFunctions): the language setting,
' parameter access, the report test, ID-to-code lookups and the temp folder.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions

    Public Class SAFServFunctions

        Public Shared Property SAFLang As SAFLanguageEnum = SAFLanguageEnum.safEnglishLang

        ''' <summary>A param's value, or with AttrName one of its attributes; Nothing where not set.</summary>
        Public Shared Property ParamsValue(ByVal Params As ISAFParams, ByVal Name As String, Optional ByVal AttrName As String = "") As Object
            Get
                If AttrName = "" Then Return Params.Value(Name)
                Return Params.Attribute(Name, AttrName)
            End Get
            Set(ByVal value As Object)
                If AttrName = "" Then
                    Params.Value(Name) = value
                Else
                    Params.Attribute(Name, AttrName) = value
                End If
            End Set
        End Property

        ''' <summary>A report is a type whose data dictionary gives it a report's rows (8193).</summary>
        Public Shared Function isReport(ByVal Connect As ISAFConnect, ByVal OB As ISAFObject, ByVal SAFType As String) As Boolean
            For Each f As ISAFField In OB.Fields
                If f.LinkAttributes = LinkAttributeEnum.ReportRows Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Turns a list row's Argument, a comma-separated list of IDs, into the codes of the records
        ''' they name: Field is the field of RowObject whose linked type holds them.
        ''' </summary>
        Public Shared Function QueryIDToCode(ByVal Field As Object, ByVal Condition As Object, ByVal Argument As Object, ByVal RowObject As ISAFObject, ByVal Prefix As String) As Object
            If IsNothing(Argument) OrElse IsNothing(Field) OrElse Not RowObject.Fields.Exists(CStr(Field)) Then Return Argument
            Dim linked As ISAFObject = TryCast(RowObject.Field(CStr(Field)), ISAFObject)
            If linked Is Nothing Then Return Argument
            Dim ids As New List(Of String)
            For Each part As String In CStr(Argument).Split(","c)
                If part.Trim() <> "" Then ids.Add(CInt(part).ToString())
            Next
            If ids.Count = 0 Then Return Argument
            Dim codes As New List(Of String)
            Dim rs As ISAFObject = RowObject.SAFConnect.Parent.InitObject(linked.SAFType, "", "ID IN (" & String.Join(",", ids) & ")", "", SAFRecordSetType.ssnNone)
            For Each id As String In ids
                If rs.Find("ID=" & id, SAFFindDirectionEnum.SAFFindForward) Then codes.Add(CStr(rs.Field("Code")))
            Next
            Return String.Join(",", codes)
        End Function

        ''' <summary>A folder of the user's temp folder, with a trailing separator.</summary>
        Public Shared Function GetSAFTempPath() As String
            Dim p As String = IO.Path.Combine(IO.Path.GetTempPath(), "SAF")
            IO.Directory.CreateDirectory(p)
            Return p & IO.Path.DirectorySeparatorChar
        End Function

    End Class

End Namespace
