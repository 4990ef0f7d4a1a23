' Stand-in for the SAF host's data server (ISAFServer, ISAFConnect, ISAFObject) over a SQLite
' database: a type is a table, its fields are the table's columns, and the data dictionary table
' SAFDICT(SAFTYPE, FIELD, LINKATTR) gives the link fields, each named after the type it reaches.
Imports System.Text
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace SAFHost

    Public Class SQLiteServer
        Implements ISAFServer

        Private ReadOnly mDb As SqliteConnection
        Private ReadOnly mConnect As SQLiteConnect

        Public Sub New(ByVal DatabaseFile As String, ByVal UserName As String, ByVal UserID As Integer)
            mDb = New SqliteConnection("Data Source=" & DatabaseFile)
            mDb.Open()
            mConnect = New SQLiteConnect(Me, UserName, UserID)
        End Sub

        ''' <summary>Makes DatabaseFile from the SQL script where it does not exist yet.</summary>
        Public Shared Sub CreateDatabase(ByVal DatabaseFile As String, ByVal ScriptFile As String)
            If IO.File.Exists(DatabaseFile) Then Exit Sub
            Using db As New SqliteConnection("Data Source=" & DatabaseFile)
                db.Open()
                Using cmd As SqliteCommand = db.CreateCommand()
                    cmd.CommandText = IO.File.ReadAllText(ScriptFile)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFServer.SAFConnect
            Get
                Return mConnect
            End Get
        End Property

        ''' <summary>Records of a type, or the result of an SQL text; Nothing where the SQL fails.</summary>
        Public Function InitObject(ByVal Source As String, ByVal Order As String, ByVal Filter As String, ByVal Fields As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFServer.InitObject
            If Source.TrimStart().StartsWith("select ", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Return New SQLiteObject(Me, Source)
                Catch ex As SqliteException
                    Return Nothing
                End Try
            End If
            Return New SQLiteObject(Me, Source, Order, Filter, Nothing)
        End Function

        Public Function NewObject(ByVal SAFType As String) As ISAFObject Implements ISAFServer.NewObject
            Return New SQLiteObject(Me, SAFType, "", "1=0", Nothing)
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams()
        End Function

        ''' <summary>A name from SAFNAMES in ToLang; "" where there is none.</summary>
        Public Function Translate(ByVal Text As String, ByVal FromLang As SAFLanguageEnum, ByVal ToLang As SAFLanguageEnum) As String Implements ISAFServer.Translate
            Dim rows As List(Of Dictionary(Of String, Object)) = Query("select TEXT from SAFNAMES where NAME = @p0 collate nocase and LANGUAGE = @p1", Nothing, Text, CInt(ToLang))
            If rows.Count = 0 Then Return ""
            Return CStr(rows(0)("TEXT"))
        End Function

        ''' <summary>Runs SQL with @p0, @p1... as values; answers the rows, typed as the host gives them.</summary>
        Friend Function Query(ByVal Sql As String, ByVal Columns As List(Of String), ParamArray Values() As Object) As List(Of Dictionary(Of String, Object))
            Dim rows As New List(Of Dictionary(Of String, Object))
            Using cmd As SqliteCommand = Command(Sql, Values), reader As SqliteDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    If Columns IsNot Nothing Then Columns.Add(reader.GetName(i))
                Next
                Do While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = Typed(reader.GetValue(i))
                    Next
                    rows.Add(row)
                Loop
            End Using
            Return rows
        End Function

        Friend Function Execute(ByVal Sql As String, ParamArray Values() As Object) As Integer
            Using cmd As SqliteCommand = Command(Sql, Values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Function Command(ByVal Sql As String, ByVal Values() As Object) As SqliteCommand
            Dim cmd As SqliteCommand = mDb.CreateCommand()
            cmd.CommandText = Sql
            For i As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>Whole numbers as Integer, money (and any other fraction) as Decimal, NULL as Nothing.</summary>
        Private Shared Function Typed(ByVal Value As Object) As Object
            If IsDBNull(Value) Then Return Nothing
            If TypeOf Value Is Long AndAlso CLng(Value) >= Integer.MinValue AndAlso CLng(Value) <= Integer.MaxValue Then Return CInt(Value)
            If TypeOf Value Is Double OrElse TypeOf Value Is Single Then Return Convert.ToDecimal(Value)
            Return Value
        End Function

        ''' <summary>The columns of a type's table, in their order.</summary>
        Friend Function Columns(ByVal SAFType As String) As List(Of String)
            Return Query("select name from pragma_table_info(@p0)", Nothing, SAFType).Select(Function(r) CStr(r("name"))).ToList()
        End Function

        ''' <summary>The type's link fields from the data dictionary, with their LinkAttributes.</summary>
        Friend Function Links(ByVal SAFType As String) As Dictionary(Of String, LinkAttributeEnum)
            Dim result As New Dictionary(Of String, LinkAttributeEnum)(StringComparer.OrdinalIgnoreCase)
            For Each r As Dictionary(Of String, Object) In Query("select FIELD, LINKATTR from SAFDICT where SAFTYPE = @p0 collate nocase", Nothing, SAFType)
                result(CStr(r("FIELD"))) = CType(r("LINKATTR"), LinkAttributeEnum)
            Next
            Return result
        End Function
    End Class

    Public Class SQLiteConnect
        Implements ISAFConnect

        Private ReadOnly mServer As SQLiteServer
        Private ReadOnly mUser As SAFUser
        Private ReadOnly mUserID As Integer

        Public Sub New(ByVal Server As SQLiteServer, ByVal UserName As String, ByVal UserID As Integer)
            mServer = Server
            mUser = New SAFUser(UserName)
            mUserID = UserID
        End Sub

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property SAFUser As SAFUser Implements ISAFConnect.SAFUser
            Get
                Return mUser
            End Get
        End Property

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        ''' <summary>The user's option from SAFUSEROPTION, as text; DefaultValue where it has none.</summary>
        Public Function GetUserOption(ByVal UserID As Integer, ByVal Category As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal AllUsers As Boolean) As Object Implements ISAFConnect.GetUserOption
            Dim rows As List(Of Dictionary(Of String, Object)) = mServer.Query("select VALUE from SAFUSEROPTION where USERID = @p0 and CATEGORY = @p1 and NAME = @p2", Nothing, UserID, Category, Name)
            If rows.Count = 0 Then Return DefaultValue
            Return rows(0)("VALUE")
        End Function

        Public Sub SetUserOption(ByVal UserID As Integer, ByVal Category As String, ByVal Name As String, ByVal Value As Object, ByVal AllUsers As Boolean) Implements ISAFConnect.SetUserOption
            mServer.Execute("delete from SAFUSEROPTION where USERID = @p0 and CATEGORY = @p1 and NAME = @p2", UserID, Category, Name)
            mServer.Execute("insert into SAFUSEROPTION (USERID, CATEGORY, NAME, VALUE) values (@p0, @p1, @p2, @p3)", UserID, Category, Name, CStr(Value))
        End Sub
    End Class

    ''' <summary>The records of a type (filtered and ordered), or the rows of an SQL text.</summary>
    Public Class SQLiteObject
        Implements ISAFObject

        Private ReadOnly mServer As SQLiteServer
        Private ReadOnly mType As String
        Private ReadOnly mSql As String
        Private ReadOnly mOrder As String
        Private mFilter As String
        Private ReadOnly mLinkProperty As ISAFField
        Private ReadOnly mFields As SQLiteFields
        Private mRows As List(Of Dictionary(Of String, Object))
        Private mPos As Integer
        Private mNew As Dictionary(Of String, Object)
        Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)

        ''' <summary>The rows of an SQL text; raises SqliteException where the database refuses it.</summary>
        Public Sub New(ByVal Server As SQLiteServer, ByVal Sql As String)
            mServer = Server
            mType = ""
            mSql = Sql
            mOrder = ""
            mFilter = ""
            Dim columns As New List(Of String)
            mRows = mServer.Query(Sql, columns)
            mFields = New SQLiteFields(columns.Select(Function(c) New SQLiteField(c, 0, False)))
        End Sub

        ''' <summary>The records of SAFType; LinkField is the field of the rows that links them to their record.</summary>
        Public Sub New(ByVal Server As SQLiteServer, ByVal SAFType As String, ByVal Order As String, ByVal Filter As String, ByVal LinkField As String)
            mServer = Server
            mType = SAFType
            mOrder = If(Order, "")
            mFilter = If(Filter, "")
            Dim links As Dictionary(Of String, LinkAttributeEnum) = Server.Links(SAFType)
            Dim fields As New List(Of SQLiteField)
            For Each c As String In Server.Columns(SAFType)
                fields.Add(If(links.ContainsKey(c), New SQLiteField(c, links(c), False), New SQLiteField(c, 0, Not c.Equals("ID", StringComparison.OrdinalIgnoreCase))))
            Next
            For Each l As KeyValuePair(Of String, LinkAttributeEnum) In links
                If Not fields.Exists(Function(f) f.Name.Equals(l.Key, StringComparison.OrdinalIgnoreCase)) Then fields.Add(New SQLiteField(l.Key, l.Value, False))
            Next
            mFields = New SQLiteFields(fields)
            If LinkField IsNot Nothing Then mLinkProperty = mFields(LinkField)
            mRows = Load(mFilter)
        End Sub

        ''' <summary>The type's records under a filter, whose names are resolved as ParseFields does.</summary>
        Private Function Load(ByVal Filter As String) As List(Of Dictionary(Of String, Object))
            Dim sql As New SqlBuilder(mServer, mType)
            Dim where As String = sql.Resolve(Filter)
            Dim order As String = sql.Resolve(mOrder)
            Return mServer.Query("select T0.* from " & sql.From & If(where <> "", " where " & where, "") & If(order <> "", " order by " & order, ""), Nothing)
        End Function

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return mType
            End Get
        End Property

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mServer.SAFConnect
            End Get
        End Property

        Public ReadOnly Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
        End Property

        ''' <summary>A filter that the database refuses raises its error and leaves the old one.</summary>
        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(ByVal value As String)
                mRows = Load(value)
                mFilter = value
                mPos = 0
            End Set
        End Property

        Private ReadOnly Property Current As Dictionary(Of String, Object)
            Get
                If mNew IsNot Nothing Then Return mNew
                If mPos < mRows.Count Then Return mRows(mPos)
                Return Nothing
            End Get
        End Property

        Public Property Field(ByVal Name As String) As Object Implements ISAFObject.Field
            Get
                Dim f As ISAFField = mFields(Name)
                Dim row As Dictionary(Of String, Object) = Current
                Select Case f.LinkAttributes
                    Case LinkAttributeEnum.LinkN1
                        Dim id As Object = If(row Is Nothing, Nothing, row(f.Name))
                        Return New SQLiteObject(mServer, f.Name, "", If(id Is Nothing, "1=0", "ID=" & CInt(id)), Nothing)
                    Case LinkAttributeEnum.DocumentRows, LinkAttributeEnum.ReportRows
                        Return New SQLiteObject(mServer, f.Name, "", mType & "=" & If(row Is Nothing, 0, CInt(row("ID"))), mType)
                End Select
                If row Is Nothing Then Return Nothing
                Return row(f.Name)
            End Get
            Set(ByVal value As Object)
                Current(mFields(Name).Name) = value
            End Set
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        ''' <summary>The host's report and source filters; "" where it gives none.</summary>
        Public Property Attributes(ByVal Attribute As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Return If(mAttributes.ContainsKey(Attribute), mAttributes(Attribute), "")
            End Get
            Set(ByVal value As Object)
                mAttributes(Attribute) = value
            End Set
        End Property

        Public ReadOnly Property LinkProperty As ISAFField Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPos >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            mPos = 0
        End Sub

        Public Sub NextRec() Implements ISAFObject.NextRec
            If mPos < mRows.Count Then mPos += 1
        End Sub

        ''' <summary>
        ''' "ParseFields": the param SelectQuery holds field paths joined by ",,", optionally wrapped as
        ''' Filter(list;condition). Answers their SQL expressions in the same order, joined by ",,",
        ''' and sets the params From (with LEFT JOINs for dotted paths) and Where.
        ''' </summary>
        Public Function Execute(ByVal Command As String, ByVal Params As ISAFParams, ByVal Flags As Integer) As String Implements ISAFObject.Execute
            If Command <> "ParseFields" Then Return ""
            Dim list As String = CStr(Params.Value("SelectQuery"))
            Dim condition As String = ""
            If list.StartsWith("Filter(", StringComparison.OrdinalIgnoreCase) AndAlso list.EndsWith(")") Then
                list = list.Substring(7, list.Length - 8)
                Dim semi As Integer = list.IndexOf(";"c)
                condition = list.Substring(semi + 1)
                list = list.Substring(0, semi)
            End If
            Dim sql As New SqlBuilder(mServer, mType)
            Dim parsed As String = String.Join(",,", list.Split({",,"}, StringSplitOptions.None).Select(Function(e) sql.Resolve(e)))
            Params.Value("Where") = sql.Resolve(condition)
            Params.Value("From") = sql.From
            Return parsed
        End Function

        ''' <summary>Goes to the first record that meets Criteria; False where none does.</summary>
        Public Function Find(ByVal Criteria As String, ByVal Direction As SAFFindDirectionEnum) As Boolean Implements ISAFObject.Find
            Dim ids As New HashSet(Of Integer)(Load(Criteria).Select(Function(r) CInt(r("ID"))))
            For i As Integer = 0 To mRows.Count - 1
                If ids.Contains(CInt(mRows(i)("ID"))) Then
                    mPos = i
                    Return True
                End If
            Next
            Return False
        End Function

        Public Sub AddNew() Implements ISAFObject.AddNew
            mNew = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each f As ISAFField In mFields
                If f.LinkAttributes = 0 OrElse f.LinkAttributes = LinkAttributeEnum.LinkN1 Then mNew(f.Name) = Nothing
            Next
        End Sub

        ''' <summary>Writes the new or current record's columns to the table.</summary>
        Public Sub Update() Implements ISAFObject.Update
            Dim row As Dictionary(Of String, Object) = Current
            Dim cols As List(Of String) = row.Keys.Where(Function(k) Not k.Equals("ID", StringComparison.OrdinalIgnoreCase)).ToList()
            Dim values As Object() = cols.Select(Function(c) row(c)).ToArray()
            If mNew IsNot Nothing Then
                mServer.Execute("insert into [" & mType & "] (" & String.Join(",", cols.Select(Function(c) "[" & c & "]")) & ") values (" &
                                String.Join(",", cols.Select(Function(c, i) "@p" & i)) & ")", values)
                mNew = Nothing
                Dim id As Integer = CInt(mServer.Query("select last_insert_rowid() as ID", Nothing)(0)("ID"))
                Requery(False, False, False)
                Find("ID=" & id, SAFFindDirectionEnum.SAFFindForward)
            Else
                mServer.Execute("update [" & mType & "] set " & String.Join(",", cols.Select(Function(c, i) "[" & c & "] = @p" & i)) &
                                " where ID = @p" & cols.Count, values.Concat({row("ID")}).ToArray())
            End If
        End Sub

        Public Sub Delete() Implements ISAFObject.Delete
            mServer.Execute("delete from [" & mType & "] where ID = @p0", Current("ID"))
            mRows.RemoveAt(mPos)
        End Sub

        Public Sub Requery(ByVal KeepPosition As Boolean, ByVal Async As Boolean, ByVal Reload As Boolean) Implements ISAFObject.Requery
            mRows = If(mSql Is Nothing, Load(mFilter), mServer.Query(mSql, Nothing))
            mPos = 0
        End Sub
    End Class

    ''' <summary>
    ''' Resolves field paths into SQL over a type's table as T0: a plain name is a column of T0,
    ''' a dotted path follows its links by LEFT JOINs (an N:1 link joins the record its column holds,
    ''' a document's or report's rows join the rows whose column named after the type holds its ID).
    ''' </summary>
    Friend Class SqlBuilder
        Private ReadOnly mServer As SQLiteServer
        Private ReadOnly mAliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mFrom As StringBuilder

        Public Sub New(ByVal Server As SQLiteServer, ByVal SAFType As String)
            mServer = Server
            mAliases("") = "T0"
            mTypes("") = SAFType
            mFrom = New StringBuilder("[" & SAFType & "] T0")
        End Sub

        Public ReadOnly Property From As String
            Get
                Return mFrom.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Qualifies the names in an expression; quoted text, numbers and functions stay, and ODBC
        ''' escapes such as {d '2020-01-01'} and {fn UCASE(Name)} lose their braces.
        ''' </summary>
        Public Function Resolve(ByVal Expression As String) As String
            Expression = RegularExpressions.Regex.Replace(Expression, "\{(?:fn|ts|d|t)\s+([^{}]*)\}", "$1", RegularExpressions.RegexOptions.IgnoreCase)
            Dim result As New StringBuilder()
            Dim i As Integer = 0
            Do While i < Expression.Length
                Dim c As Char = Expression(i)
                Dim j As Integer = i + 1
                If c = "'"c OrElse c = "["c OrElse c = """"c Then
                    Dim close As Char = If(c = "["c, "]"c, c)
                    Do While j < Expression.Length AndAlso Expression(j) <> close
                        j += 1
                    Loop
                    j = Math.Min(j + 1, Expression.Length)
                    result.Append(Expression, i, j - i)
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Do While j < Expression.Length AndAlso (Char.IsLetterOrDigit(Expression(j)) OrElse Expression(j) = "_"c OrElse Expression(j) = "."c)
                        j += 1
                    Loop
                    Dim name As String = Expression.Substring(i, j - i)
                    If Expression.Substring(j).TrimStart().StartsWith("(") Then
                        result.Append(name)
                    Else
                        result.Append(If(Column(name), name))
                    End If
                ElseIf Char.IsDigit(c) Then
                    Do While j < Expression.Length AndAlso (Char.IsLetterOrDigit(Expression(j)) OrElse Expression(j) = "."c)
                        j += 1
                    Loop
                    result.Append(Expression, i, j - i)
                Else
                    result.Append(c)
                End If
                i = j
            Loop
            Return result.ToString()
        End Function

        ''' <summary>"Tn.column" for a path that ends in a column; Nothing for any other name.</summary>
        Private Function Column(ByVal Path As String) As String
            Dim parts() As String = Path.Split("."c)
            Dim prefix As String = ""
            For k As Integer = 0 To parts.Length - 2
                Dim links As Dictionary(Of String, LinkAttributeEnum) = mServer.Links(mTypes(prefix))
                If Not links.ContainsKey(parts(k)) Then Return Nothing
                Dim target As String = If(prefix = "", "", prefix & ".") & parts(k)
                If Not mAliases.ContainsKey(target) Then
                    Dim a As String = "T" & mAliases.Count
                    Dim condition As String = If(links(parts(k)) = LinkAttributeEnum.LinkN1,
                        a & ".ID = " & mAliases(prefix) & ".[" & parts(k) & "]",
                        a & ".[" & mTypes(prefix) & "] = " & mAliases(prefix) & ".ID")
                    mFrom.Append(" LEFT JOIN [" & parts(k) & "] " & a & " ON " & condition)
                    mAliases(target) = a
                    mTypes(target) = parts(k)
                End If
                prefix = target
            Next
            Dim last As String = parts(parts.Length - 1)
            If Not mServer.Columns(mTypes(prefix)).Exists(Function(c) c.Equals(last, StringComparison.OrdinalIgnoreCase)) Then Return Nothing
            Return mAliases(prefix) & "." & last
        End Function
    End Class

    Public Class SQLiteFields
        Implements ISAFFields

        Private ReadOnly mFields As List(Of ISAFField)

        Public Sub New(ByVal Fields As IEnumerable(Of ISAFField))
            mFields = Fields.ToList()
        End Sub

        Default Public ReadOnly Property Item(ByVal Name As String) As ISAFField Implements ISAFFields.Item
            Get
                Dim f As ISAFField = mFields.Find(Function(x) x.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
                If f Is Nothing Then Throw New ArgumentException("Unknown field: " & Name)
                Return f
            End Get
        End Property

        Public Function Exists(ByVal Name As String) As Boolean Implements ISAFFields.Exists
            Return mFields.Exists(Function(x) x.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ISAFField) Implements IEnumerable(Of ISAFField).GetEnumerator
            Return mFields.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mFields.GetEnumerator()
        End Function
    End Class

    ''' <summary>A column (ftype 0) or a link field (ftMemo); plain columns but ID are addable.</summary>
    Public Class SQLiteField
        Implements ISAFField

        Private ReadOnly mName As String
        Private ReadOnly mLink As LinkAttributeEnum
        Private ReadOnly mAddable As Boolean

        Public Sub New(ByVal Name As String, ByVal Link As LinkAttributeEnum, ByVal Addable As Boolean)
            mName = Name
            mLink = Link
            mAddable = Addable
        End Sub

        Public ReadOnly Property Name As String Implements ISAFField.Name
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property ftype As Integer Implements ISAFField.ftype
            Get
                Return If(mLink = 0, 0, ftMemo)
            End Get
        End Property

        Public ReadOnly Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
            Get
                Return mLink
            End Get
        End Property

        Public ReadOnly Property Attributes(ByVal Attribute As ISAFFieldAttributeEnum) As Object Implements ISAFField.Attributes
            Get
                Return Attribute = ISAFFieldAttributeEnum.faAddable AndAlso mAddable
            End Get
        End Property
    End Class

End Namespace
