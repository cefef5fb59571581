' SQL Server stand-in: the statement handling. A batch is cut into tokens and parsed whole into
' statements (a syntax error runs none of them); they then run in order until one fails.
Imports System.Text.RegularExpressions

Public Class Batch

    Private Shared ReadOnly TokenPattern As New Regex("\s+|--[^\n]*|/\*.*?\*/|(?<t>\[(?:[^\]]|\]\])*\]|N?'(?:[^']|'')*'|""(?:[^""]|"""")*""|\d+(?:\.\d+)?|[@#]*[A-Za-z_][\w@#$]*|.)", RegexOptions.Singleline)

    ''' <summary>The storage size of each type; 0 where the declared size decides it.</summary>
    Private Shared ReadOnly TypeSizes As New Dictionary(Of String, Integer)

    ''' <summary>The object types that CREATE and DROP name.</summary>
    Private Shared ReadOnly Kinds As New Dictionary(Of String, String) From {
        {"TABLE", "U"}, {"PROC", "P"}, {"PROCEDURE", "P"}, {"VIEW", "V"}, {"FUNCTION", "FN IF TF"},
        {"TRIGGER", "TR"}, {"DEFAULT", "D"}, {"RULE", "R"}}

    Private ReadOnly _instance As Instance
    Private ReadOnly _session As Session
    Private ReadOnly _sql As String
    Private ReadOnly _tokens As List(Of Capture)
    Private _pos As Integer

    Shared Sub New()
        ' Types missing from this list, such as datetimeoffset or sql_variant, are refused with
        ' error 2715 although SQL Server has them.
        Dim words As String() = ("bigint 8 int 4 smallint 2 tinyint 1 bit 1 money 8 smallmoney 4 float 8 real 4 datetime 8 " &
            "smalldatetime 4 date 3 time 5 datetime2 8 uniqueidentifier 16 text 16 ntext 16 image 16 xml -1 sysname 256 " &
            "char 0 varchar 0 binary 0 varbinary 0 nchar 0 nvarchar 0 decimal 0 numeric 0").Split(" "c)
        For i As Integer = 0 To words.Length - 1 Step 2
            TypeSizes.Add(words(i), CInt(words(i + 1)))
        Next
    End Sub

    Public Sub New(ByVal instance As Instance, ByVal session As Session, ByVal sql As String)
        _instance = instance
        _session = session
        _sql = sql
        _tokens = (From m In TokenPattern.Matches(sql).Cast(Of Match) Where m.Groups("t").Success Select CType(m, Capture)).ToList()
    End Sub

    Private ReadOnly Property Db As Database
        Get
            Return _session.Database
        End Get
    End Property

    Public Sub Run(ByVal results As List(Of DataTable))
        Dim statements As New List(Of Func(Of DataTable))
        Do While _pos < _tokens.Count
            If Not Accept(";") Then statements.Add(Statement())
        Loop
        For Each parsed In statements
            results.Add(parsed())
        Next
    End Sub

#Region "Tokens"

    Private Function Peek() As String
        Return If(_pos < _tokens.Count, _tokens(_pos).Value, "")
    End Function

    Private Function IsAt(ByVal word As String) As Boolean
        Return String.Equals(Peek(), word, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function Accept(ByVal word As String) As Boolean
        If Not IsAt(word) Then Return False
        _pos += 1
        Return True
    End Function

    Private Sub Expect(ByVal word As String)
        If Not Accept(word) Then Throw SyntaxError()
    End Sub

    Private Function SyntaxError() As SqlError
        Dim near As String = If(_pos < _tokens.Count, Peek(), If(_tokens.Count > 0, _tokens.Last.Value, ""))
        Return New SqlError(102, String.Format("Incorrect syntax near '{0}'.", near), 15)
    End Function

    Private Function NextToken() As String
        If _pos >= _tokens.Count Then Throw SyntaxError()
        _pos += 1
        Return _tokens(_pos - 1).Value
    End Function

    Private Function ReadIdent() As String
        If Not Regex.IsMatch(Peek(), "^[\[""@#A-Za-z_]") Then Throw SyntaxError()
        Return Unquote(NextToken())
    End Function

    ''' <summary>A name of one or more parts; the last part names the object.</summary>
    Private Function ReadName() As String
        ' Server, database and schema parts are dropped, so every name resolves in the session's
        ' current database, where SQL Server honours them.
        Dim name As String = ReadIdent()
        Do While Accept(".")
            name = ReadIdent()
        Loop
        Return name
    End Function

    Private Function ReadNumber() As Integer
        Dim negative As Boolean = Accept("-")
        Dim value As Integer
        If Not Integer.TryParse(Peek(), value) Then Throw SyntaxError()
        _pos += 1
        Return If(negative, -value, value)
    End Function

    ''' <summary>Reads a bracketed group and returns its text, brackets included.</summary>
    Private Function ReadGroup() As String
        Dim start As Integer = _pos
        Expect("(")
        Dim depth As Integer = 1
        Do While depth > 0
            Select Case NextToken()
                Case "(" : depth += 1
                Case ")" : depth -= 1
            End Select
        Loop
        Return TextFrom(start)
    End Function

    ''' <summary>A default's expression: a bracketed group, or a value or call such as getdate().</summary>
    Private Function ReadExpression() As String
        Dim start As Integer = _pos
        If Peek() <> "(" Then
            Accept("-")
            NextToken()
        End If
        If Peek() = "(" Then ReadGroup()
        Return TextFrom(start)
    End Function

    Private Function TextFrom(ByVal start As Integer) As String
        Return _sql.Substring(_tokens(start).Index, _tokens(_pos - 1).Index + _tokens(_pos - 1).Length - _tokens(start).Index)
    End Function

    Private Shared Function Unquote(ByVal token As String) As String
        If token.StartsWith("[") Then Return token.Substring(1, token.Length - 2).Replace("]]", "]")
        If token.StartsWith("""") Then Return token.Substring(1, token.Length - 2).Replace("""""", """")
        If token.StartsWith("N'") Then token = token.Substring(1)
        If token.StartsWith("'") Then Return token.Substring(1, token.Length - 2).Replace("''", "'")
        Return token
    End Function

    ''' <summary>The object that a name such as "[dbo].[a]]b]" or "Order Details" gives.</summary>
    Private Shared Function LastPart(ByVal name As String) As String
        Return Unquote(Regex.Match(If(name, "").Trim, "(\[(?:[^\]]|\]\])*\]|[^.\[]+)$").Value.Trim)
    End Function

#End Region

#Region "Statements"

    Private Function Statement() As Func(Of DataTable)
        Dim first As Integer = _pos
        Select Case NextToken().ToUpper
            Case "SET"
                Do Until Accept("ON") OrElse Accept("OFF")
                    NextToken()
                Loop
                ' Every SET option is read and then ignored, where SQL Server applies it to the
                ' session.
                Return Function() Nothing
            Case "USE"
                Dim name As String = ReadName()
                Return Function()
                           _session.Database = _instance.Open(name)
                           Return Nothing
                       End Function
            Case "IF"
                ' Only the test that CompareDatabases writes: IF EXISTS (... object_id(N'name') ...)
                Expect("EXISTS")
                Dim start As Integer = _pos
                ReadGroup()
                Dim at As Integer = Enumerable.Range(start, Math.Max(0, _pos - start - 3)).FirstOrDefault(
                    Function(i) String.Equals(_tokens(i).Value, "object_id", StringComparison.OrdinalIgnoreCase) AndAlso _tokens(i + 1).Value = "(")
                If at = 0 Then
                    _pos = start
                    Throw SyntaxError()
                End If
                Dim name As String = LastPart(Unquote(_tokens(at + 2).Value))
                Dim inner As Func(Of DataTable) = Statement()
                ' The subquery is never run: the test is only whether the object given to
                ' object_id exists, so any further condition in it, such as a type check, changes
                ' nothing, and no ELSE or BEGIN block is read.
                Return Function() If(Db.Find(name) IsNot Nothing, inner(), Nothing)
            Case "CREATE"
                Dim unique As Boolean = Accept("UNIQUE")
                Dim clustered As Boolean = Accept("CLUSTERED")
                If Not clustered Then Accept("NONCLUSTERED")
                If Accept("INDEX") Then Return CreateIndex(unique, clustered)
                If _pos = first + 1 AndAlso Accept("TABLE") Then Return CreateTable()
                If _pos = first + 1 AndAlso Kinds.ContainsKey(Peek().ToUpper) Then Return CreateText(first)
            Case "ALTER"
                Expect("TABLE")
                Return AlterTable()
            Case "DROP"
                Return Drop()
            Case "EXEC", "EXECUTE"
                Return ProcedureCall()
            Case "SELECT"
                Return SelectStatement()
            Case Else
                ' A procedure name without EXEC is taken anywhere in the batch, where SQL Server
                ' allows it only as the first statement.
                If _tokens(first).Value.StartsWith("sp_", StringComparison.OrdinalIgnoreCase) Then
                    _pos = first
                    Return ProcedureCall()
                End If
        End Select
        _pos = first
        Throw SyntaxError()
    End Function

    ''' <summary>CREATE TABLE name (column definitions and primary key constraints) [ON group].</summary>
    Private Function CreateTable() As Func(Of DataTable)
        Dim table As New DbObject With {.Name = ReadName(), .Type = "U"}
        Dim keys As New List(Of IndexDef)
        Expect("(")
        Do
            If Accept("CONSTRAINT") Then
                Dim name As String = ReadIdent()
                Expect("PRIMARY")
                keys.Add(PrimaryKey(name, Nothing))
            ElseIf Accept("PRIMARY") Then
                ' A primary key or default without a name gets PK__table or DF__table__column,
                ' without the generated suffix SQL Server adds.
                keys.Add(PrimaryKey("PK__" & table.Name, Nothing))
            Else
                AddColumn(table, ColumnDefinition(table.Name, keys))
            End If
        Loop While Accept(",")
        Expect(")")
        If Accept("ON") Then ReadName()
        Return Function()
                   Db.CheckName(table.Name)
                   For Each col In table.Columns.Where(Function(c) c.DefaultName IsNot Nothing)
                       Db.CheckName(col.DefaultName)
                   Next
                   For Each key In keys
                       AddIndex(table, key)
                   Next
                   Db.Add(table)
                   Return Nothing
               End Function
    End Function

    ''' <summary>name type [IDENTITY(seed, increment)] [NULL | NOT NULL] [CONSTRAINT name] [DEFAULT expression | PRIMARY KEY]</summary>
    Private Function ColumnDefinition(ByVal table As String, ByVal keys As List(Of IndexDef)) As Column
        Dim col As New Column With {.Name = ReadIdent()}
        ReadType(col)
        Do
            Dim constraint As String = If(Accept("CONSTRAINT"), ReadIdent(), Nothing)
            If Accept("DEFAULT") Then
                col.DefaultName = If(constraint, String.Format("DF__{0}__{1}", table, col.Name))
                col.DefaultText = ReadExpression()
            ElseIf Accept("PRIMARY") Then
                keys.Add(PrimaryKey(If(constraint, "PK__" & table), col.Name))
            ElseIf constraint IsNot Nothing Then
                ' A named CHECK, UNIQUE or FOREIGN KEY constraint fails here, and an unnamed one
                ' ends the column and fails the parse later; SQL Server takes all of them.
                Throw SyntaxError()
            ElseIf Accept("IDENTITY") Then
                col.Identity = True
                col.Seed = 1
                col.Increment = 1
                If Accept("(") Then
                    col.Seed = ReadNumber()
                    Expect(",")
                    col.Increment = ReadNumber()
                    Expect(")")
                End If
            ElseIf Accept("NOT") Then
                Expect("NULL")
                col.Nullable = False
            ElseIf Not Accept("NULL") Then
                Return col
            End If
        Loop
    End Function

    ''' <summary>type [(length | max | precision [, scale])]</summary>
    Private Sub ReadType(ByVal col As Column)
        col.TypeName = ReadName().ToLower
        If Not TypeSizes.ContainsKey(col.TypeName) Then Throw New SqlError(2715, String.Format("Column, parameter, or variable '{0}': Cannot find data type {1}.", col.Name, col.TypeName))
        If Accept("(") Then
            ' No range is checked, so varchar(9000) or decimal(50,2) is taken, where SQL Server
            ' refuses them.
            col.Size = If(Accept("max"), -1, ReadNumber())
            If Accept(",") Then col.Scale = ReadNumber()
            Expect(")")
        End If
    End Sub

    ''' <summary>After PRIMARY: KEY [CLUSTERED | NONCLUSTERED], then the key columns unless one column is given.</summary>
    Private Function PrimaryKey(ByVal name As String, ByVal column As String) As IndexDef
        Expect("KEY")
        Dim key As New IndexDef With {.Name = name, .PrimaryKey = True, .Unique = True, .Clustered = Not Accept("NONCLUSTERED")}
        Accept("CLUSTERED")
        If column Is Nothing Then
            ReadKeys(key)
        Else
            key.Keys.Add(Tuple.Create(column, False))
        End If
        Return key
    End Function

    ''' <summary>(column [ASC | DESC], ...)</summary>
    Private Sub ReadKeys(ByVal index As IndexDef)
        Expect("(")
        Do
            Dim column As String = ReadIdent()
            Dim descending As Boolean = Accept("DESC")
            If Not descending Then Accept("ASC")
            index.Keys.Add(Tuple.Create(column, descending))
        Loop While Accept(",")
        Expect(")")
    End Sub

    ''' <summary>CREATE [UNIQUE] [CLUSTERED | NONCLUSTERED] INDEX name ON table (keys) [ON group]</summary>
    Private Function CreateIndex(ByVal unique As Boolean, ByVal clustered As Boolean) As Func(Of DataTable)
        Dim index As New IndexDef With {.Name = ReadIdent(), .Unique = unique, .Clustered = clustered}
        Expect("ON")
        Dim table As String = ReadName()
        ReadKeys(index)
        If Accept("ON") Then ReadName()
        Return Function()
                   AddIndex(FindTable(table, 1088), index)
                   Return Nothing
               End Function
    End Function

    ''' <summary>CREATE PROCEDURE, VIEW, FUNCTION, TRIGGER, DEFAULT or RULE: the rest of the batch is its text.</summary>
    Private Function CreateText(ByVal first As Integer) As Func(Of DataTable)
        Dim kind As String = NextToken().ToUpper
        Dim obj As New DbObject With {.Name = ReadName(), .Type = Kinds(kind)}
        Dim table As String = Nothing
        If kind = "TRIGGER" Then
            Expect("ON")
            table = ReadName()
        ElseIf kind = "FUNCTION" Then
            Do Until Accept("RETURNS")
                NextToken()
            Loop
            obj.Type = If(Accept("TABLE"), "IF", If(Peek().StartsWith("@"), "TF", "FN"))
        End If
        ' Statements earlier in the batch are allowed, where SQL Server raises error 111 for a
        ' CREATE of this kind that is not first in its batch.
        obj.Text = _sql.Substring(_tokens(first).Index).TrimEnd()
        _pos = _tokens.Count
        Return Function()
                   If table IsNot Nothing Then obj.Parent = FindTable(table, 8197)
                   Db.Add(obj)
                   Return Nothing
               End Function
    End Function

    ''' <summary>
    ''' ALTER TABLE name: ADD columns | ADD CONSTRAINT name DEFAULT expression FOR column |
    ''' ADD CONSTRAINT name PRIMARY KEY ... | ALTER COLUMN name type [NULL | NOT NULL] | DROP CONSTRAINT name
    ''' </summary>
    Private Function AlterTable() As Func(Of DataTable)
        Dim tableName As String = ReadName()
        Dim table As Func(Of DbObject) = Function() FindTable(tableName, 4902)
        If Accept("ALTER") Then
            Expect("COLUMN")
            Dim changed As New Column With {.Name = ReadIdent()}
            ReadType(changed)
            If Accept("NOT") Then
                Expect("NULL")
                changed.Nullable = False
            Else
                Accept("NULL")
            End If
            Return Function()
                       Dim col As Column = table().Columns.FirstOrDefault(Function(c) Database.SameName(c.Name, changed.Name))
                       If col Is Nothing Then Throw New SqlError(4924, String.Format("ALTER TABLE ALTER COLUMN failed because column '{0}' does not exist in table '{1}'.", changed.Name, tableName))
                       col.TypeName = changed.TypeName
                       col.Size = changed.Size
                       col.Scale = changed.Scale
                       col.Nullable = changed.Nullable
                       Return Nothing
                   End Function
        ElseIf Accept("DROP") Then
            Expect("CONSTRAINT")
            Dim name As String = ReadIdent()
            Return Function()
                       Dim t As DbObject = table()
                       Dim key As IndexDef = t.Indexes.FirstOrDefault(Function(i) i.PrimaryKey AndAlso Database.SameName(i.Name, name))
                       Dim col As Column = t.Columns.FirstOrDefault(Function(c) Database.SameName(c.DefaultName, name))
                       If key Is Nothing AndAlso col Is Nothing Then Throw New SqlError(3728, String.Format("'{0}' is not a constraint.", name))
                       t.Indexes.Remove(key)
                       If col IsNot Nothing Then
                           col.DefaultName = Nothing
                           col.DefaultText = Nothing
                       End If
                       Return Nothing
                   End Function
        End If
        Expect("ADD")
        If Accept("CONSTRAINT") Then
            Dim name As String = ReadIdent()
            If Accept("PRIMARY") Then
                Dim key As IndexDef = PrimaryKey(name, Nothing)
                Return Function()
                           AddIndex(table(), key)
                           Return Nothing
                       End Function
            End If
            Expect("DEFAULT")
            Dim text As String = ReadExpression()
            Expect("FOR")
            Dim column As String = ReadIdent()
            Return Function()
                       Dim col As Column = table().Columns.FirstOrDefault(Function(c) Database.SameName(c.Name, column))
                       If col Is Nothing Then Throw New SqlError(1752, String.Format("Column '{0}' in table '{1}' is invalid for creating a default constraint.", column, tableName))
                       If col.DefaultName IsNot Nothing Then Throw New SqlError(1781, "Column already has a DEFAULT bound to it.")
                       Db.CheckName(name)
                       col.DefaultName = name
                       col.DefaultText = text
                       Return Nothing
                   End Function
        End If
        Dim columns As New List(Of Column)
        Dim keys As New List(Of IndexDef)
        Do
            columns.Add(ColumnDefinition(tableName, keys))
        Loop While Accept(",")
        Return Function()
                   Dim t As DbObject = table()
                   For Each col In columns
                       If col.DefaultName IsNot Nothing Then Db.CheckName(col.DefaultName)
                       AddColumn(t, col)
                   Next
                   For Each key In keys
                       AddIndex(t, key)
                   Next
                   Return Nothing
               End Function
    End Function

    ''' <summary>DROP INDEX name ON table | DROP INDEX table.name | DROP kind name</summary>
    Private Function Drop() As Func(Of DataTable)
        If Accept("INDEX") Then
            Dim parts As New List(Of String) From {ReadIdent()}
            Do While Accept(".")
                parts.Add(ReadIdent())
            Loop
            Dim table As String = If(Accept("ON"), ReadName(), parts(Math.Max(0, parts.Count - 2)))
            Dim name As String = parts.Last
            Return Function()
                       Dim missing As New SqlError(3701, String.Format("Cannot drop the index '{0}.{1}', because it does not exist or you do not have permission.", table, name), 11)
                       Dim t As DbObject = Db.Find(table)
                       If t Is Nothing OrElse t.Type <> "U" Then Throw missing
                       Dim index As IndexDef = t.Indexes.FirstOrDefault(Function(i) Database.SameName(i.Name, name))
                       If index Is Nothing Then Throw missing
                       If index.PrimaryKey Then Throw New SqlError(3723, String.Format("An explicit DROP INDEX is not allowed on index '{0}.{1}'. It is being used for PRIMARY KEY constraint enforcement.", table, name))
                       t.Indexes.Remove(index)
                       Return Nothing
                   End Function
        End If
        Dim kind As String = NextToken().ToUpper
        If Not Kinds.ContainsKey(kind) Then
            _pos -= 1
            Throw SyntaxError()
        End If
        Dim objectName As String = ReadName()
        Return Function()
                   Dim obj As DbObject = Db.Find(objectName)
                   If obj Is Nothing OrElse Not Kinds(kind).Split(" "c).Contains(obj.Type) Then
                       Throw New SqlError(3701, String.Format("Cannot drop the {0} '{1}', because it does not exist or you do not have permission.", If(kind = "PROC", "procedure", kind.ToLower), objectName), 11)
                   End If
                   Db.Objects.RemoveAll(Function(o) o Is obj OrElse o.Parent Is obj)
                   Return Nothing
               End Function
    End Function

    Private Function FindTable(ByVal name As String, ByVal number As Integer) As DbObject
        Dim table As DbObject = Db.Find(name)
        If table Is Nothing OrElse table.Type <> "U" Then Throw New SqlError(number, String.Format("Cannot find the object ""{0}"" because it does not exist or you do not have permissions.", name))
        Return table
    End Function

    Private Shared Sub AddColumn(ByVal table As DbObject, ByVal col As Column)
        If table.Columns.Any(Function(c) Database.SameName(c.Name, col.Name)) Then
            Throw New SqlError(2705, String.Format("Column names in each table must be unique. Column name '{0}' in table '{1}' is specified more than once.", col.Name, table.Name))
        End If
        table.Columns.Add(col)
    End Sub

    Private Sub AddIndex(ByVal table As DbObject, ByVal index As IndexDef)
        If table.Indexes.Any(Function(i) Database.SameName(i.Name, index.Name)) Then
            Throw New SqlError(1913, String.Format("The operation failed because an index or statistics with name '{0}' already exists on table '{1}'.", index.Name, table.Name))
        End If
        Dim clustered As IndexDef = table.Indexes.FirstOrDefault(Function(i) i.Clustered)
        If index.Clustered AndAlso clustered IsNot Nothing Then
            Throw New SqlError(1902, String.Format("Cannot create more than one clustered index on table '{0}'. Drop the existing clustered index '{1}' before creating another.", table.Name, clustered.Name))
        End If
        If index.PrimaryKey Then
            If table.Indexes.Any(Function(i) i.PrimaryKey) Then Throw New SqlError(1779, String.Format("Table '{0}' already has a primary key defined on it.", table.Name))
            Db.CheckName(index.Name)
        End If
        For Each key In index.Keys
            If Not table.Columns.Any(Function(c) Database.SameName(c.Name, key.Item1)) Then
                Throw New SqlError(1911, String.Format("Column name '{0}' does not exist in the target table or view.", key.Item1))
            End If
        Next
        table.Indexes.Add(index)
    End Sub

#End Region

#Region "Queries"

    ''' <summary>
    ''' The object list of CompareDatabases (select distinct * from (... from sys.objects ...)), or
    ''' SELECT items FROM a catalog view, each item a column or OBJECT_NAME(column), with AS alias.
    ''' </summary>
    Private Function SelectStatement() As Func(Of DataTable)
        If Accept("DISTINCT") Then
            Dim start As Integer = _pos
            _pos = _tokens.Count
            If Not Regex.IsMatch(TextFrom(start), "^\*\s+from\s+\(.*\bfrom\s+sys\.objects\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline) Then
                _pos = start
                Throw SyntaxError()
            End If
            Return AddressOf ObjectList
        End If
        ' Each item: the column, whether OBJECT_NAME is taken of it, and the result column's name.
        Dim items As New List(Of Tuple(Of String, Boolean, String))
        Do
            Dim column As String = ReadIdent()
            Dim objectName As Boolean = Accept("(")
            If objectName Then
                If Not String.Equals(column, "object_name", StringComparison.OrdinalIgnoreCase) Then Throw SyntaxError()
                column = ReadIdent()
                Expect(")")
            End If
            items.Add(Tuple.Create(column, objectName, If(Accept("AS"), ReadIdent(), If(objectName, "", column))))
        Loop While Accept(",")
        Expect("FROM")
        Dim view As String = ReadIdent()
        If Accept(".") Then view &= "." & ReadIdent()
        ' Nothing may follow the view: a WHERE, JOIN or ORDER BY is parsed as a statement of its
        ' own and fails the parse.
        Return Function()
                   Dim source As DataTable = CatalogView(view)
                   Dim result As New DataTable
                   For Each item In items
                       If Not source.Columns.Contains(item.Item1) Then Throw New SqlError(207, String.Format("Invalid column name '{0}'.", item.Item1))
                       result.Columns.Add(item.Item3, If(item.Item2, GetType(String), source.Columns(item.Item1).DataType))
                   Next
                   For Each row As DataRow In source.Rows
                       result.Rows.Add(items.Select(Function(item) If(item.Item2, ObjectName(row(item.Item1)), row(item.Item1))).ToArray())
                   Next
                   Return result
               End Function
    End Function

    Private Function ObjectName(ByVal id As Object) As Object
        Dim obj As DbObject = Db.Objects.FirstOrDefault(Function(o) o.Id.Equals(id))
        Return If(obj Is Nothing, DBNull.Value, CObj(obj.Name))
    End Function

    Private Function CatalogView(ByVal name As String) As DataTable
        Select Case name.ToLower
            Case "sys.databases"
                ' Only name and database_id are given, where SQL Server's view has many more
                ' columns.
                Dim t As DataTable = NewTable("name:s database_id:i")
                For Each d In _instance.Databases.Values
                    t.Rows.Add(d.Name, d.Id)
                Next
                Return t
            Case "sys.objects"
                ' Only these columns exist, so asking for another column of the view, such as
                ' schema_id, raises error 207, although SQL Server has it.
                Dim t As DataTable = NewTable("object_id:i name:s type:s parent_object_id:i")
                For Each o In Db.Objects
                    t.Rows.Add(o.Id, o.Name, o.Type.PadRight(2), If(o.Parent Is Nothing, 0, o.Parent.Id))
                Next
                Return t
            Case "sys.indexes"
                Dim t As DataTable = NewTable("object_id:i name:s index_id:i type_desc:s is_unique:b is_primary_key:b")
                For Each o In Db.Objects
                    For Each i In o.Indexes
                        ' index_id is the index's position counted from 1, and a table without a
                        ' clustered index has no heap row; in SQL Server a heap has index_id 0 and
                        ' a clustered index always has 1.
                        t.Rows.Add(o.Id, i.Name, o.Indexes.IndexOf(i) + 1, If(i.Clustered, "CLUSTERED", "NONCLUSTERED"), i.Unique, i.PrimaryKey)
                    Next
                Next
                Return t
        End Select
        Throw New SqlError(208, String.Format("Invalid object name '{0}'.", name))
    End Function

    ''' <summary>
    ''' The rows of the object list query, computed as it asks: procedures, functions, triggers,
    ''' tables and views without the names it leaves out, sorted by its sort column, then name.
    ''' </summary>
    Private Function ObjectList() As DataTable
        Dim t As DataTable = NewTable("Name:s obj_owner:s type:s sort:i")
        Dim sorts As String() = {"U", "TR", "FN", "TF", "V", "P"}
        Dim rows = Db.Objects.Where(
            Function(o) {"FN", "P", "IF", "TF", "TR", "U", "V"}.Contains(o.Type) AndAlso
                        Not (o.Name.StartsWith("dt", StringComparison.OrdinalIgnoreCase) AndAlso o.Name.Length > 2) AndAlso
                        Not o.Name.StartsWith("msmerge", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not {"sysconstraints", "syssegments"}.Contains(o.Name.TrimEnd.ToLower)) _
            .Select(Function(o) New With {Key .Name = Left(o.Name, 48), Key .Owner = If(o.Parent Is Nothing, "", o.Parent.Name),
                                          Key .Type = o.Type.PadRight(2), Key .Sort = If(Array.IndexOf(sorts, o.Type) < 0, 6, Array.IndexOf(sorts, o.Type))}) _
            .Distinct()
        For Each r In rows.OrderBy(Function(o) o.Sort).ThenBy(Function(o) o.Name, StringComparer.OrdinalIgnoreCase)
            t.Rows.Add(r.Name, r.Owner, r.Type, r.Sort)
        Next
        Return t
    End Function

    ''' <summary>EXEC name args, or name args: each argument a string or a number.</summary>
    Private Function ProcedureCall() As Func(Of DataTable)
        Dim name As String = ReadName()
        Dim args As New List(Of String)
        ' An unquoted name as argument, which SQL Server takes as a string (sp_helpindex Orders),
        ' is not an argument here and fails the parse as a statement of its own.
        If Regex.IsMatch(Peek(), "^(N?'|\d)") Then
            Do
                args.Add(Unquote(NextToken()))
            Loop While Accept(",")
        End If
        Return Function() CallProcedure(name, args)
    End Function

    ''' <summary>sp_MShelpcolumns, sp_helptext and sp_helpindex, each taking an object name.</summary>
    Public Function CallProcedure(ByVal name As String, ByVal args As IList(Of String)) As DataTable
        Dim target As String = LastPart(If(args.Count > 0, args(0), ""))
        Dim obj As DbObject = Db.Find(target)
        Dim missing As New SqlError(15009, String.Format("The object '{0}' does not exist in database '{1}' or is invalid for this operation.", target, Db.Name))
        Select Case name.ToLower
            Case "sp_mshelpcolumns"
                Dim t As DataTable = NewTable("col_name:s col_id:i col_typename:s col_len:i col_prec:i col_scale:i col_null:b col_identity:b col_seed:i col_increment:i col_dridefname:s text:s")
                If obj Is Nothing OrElse obj.Type <> "U" Then Return t
                For Each c In obj.Columns
                    ' Lengths are in bytes, -1 for max; precision is the declared length or precision.
                    Dim length As Integer = TypeSizes(c.TypeName)
                    Dim precision As Integer = 0
                    Select Case c.TypeName
                        Case "decimal", "numeric"
                            precision = If(c.Size = 0, 18, c.Size)
                            length = If(precision < 10, 5, If(precision < 20, 9, If(precision < 29, 13, 17)))
                        Case "char", "varchar", "binary", "varbinary", "nchar", "nvarchar"
                            precision = If(c.Size = 0, 1, c.Size)
                            length = If(precision = -1, -1, If(c.TypeName.StartsWith("n"), 2 * precision, precision))
                    End Select
                    t.Rows.Add(c.Name, obj.Columns.IndexOf(c) + 1, c.TypeName, length, precision, c.Scale,
                               c.Nullable, c.Identity, c.Seed, c.Increment, c.DefaultName, c.DefaultText)
                Next
                Return t
            Case "sp_helptext"
                If obj Is Nothing Then Throw missing
                If obj.Text Is Nothing Then Throw New SqlError(15197, String.Format("There is no text for object '{0}'.", target))
                Dim t As DataTable = NewTable("Text:s")
                ' Lines are split only at line breaks, however long, where SQL Server's
                ' sp_helptext also breaks lines longer than 255 characters.
                For Each line In Regex.Split(obj.Text, "(?<=\n)").Where(Function(l) l <> "")
                    t.Rows.Add(line)
                Next
                Return t
            Case "sp_helpindex"
                If obj Is Nothing OrElse obj.Type <> "U" Then Throw missing
                Dim t As DataTable = NewTable("index_name:s index_description:s index_keys:s")
                For Each i In obj.Indexes
                    ' PRIMARY is fixed, since an ON filegroup in CREATE TABLE or CREATE INDEX is
                    ' read and dropped; SQL Server reports the index's real filegroup.
                    t.Rows.Add(i.Name, String.Format("{0}{1}{2} located on PRIMARY", If(i.Clustered, "clustered", "nonclustered"), If(i.Unique, ", unique", ""), If(i.PrimaryKey, ", primary key", "")),
                               String.Join(", ", i.Keys.Select(Function(k) k.Item1 & If(k.Item2, "(-)", ""))))
                Next
                Return t
        End Select
        Throw New SqlError(2812, String.Format("Could not find stored procedure '{0}'.", name))
    End Function

    ''' <summary>A result table from "name:type ..." where type is s (string), i (integer) or b (bit).</summary>
    Private Shared Function NewTable(ByVal columns As String) As DataTable
        Dim t As New DataTable
        For Each spec In columns.Split(" "c)
            t.Columns.Add(spec.Split(":"c)(0), If(spec.EndsWith(":i"), GetType(Integer), If(spec.EndsWith(":b"), GetType(Boolean), GetType(String))))
        Next
        Return t
    End Function

#End Region

End Class
