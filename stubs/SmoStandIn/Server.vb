' SMO stand-in: Microsoft.SqlServer.Management.Smo.Server, Database, Table, Index, the objects
' scripted from their text, and their collections, each read from the server's catalog as it is
' when first asked for.
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Sdk.Sfc

Namespace Microsoft.SqlServer.Management.Smo

    Public Enum SqlServerVersion
        Version90
    End Enum

    Public Enum SqlDataType
        None
    End Enum

    Public Class Server

        Public ReadOnly ConnectionContext As ServerConnection
        Public ReadOnly Databases As SmoCollection(Of Database)

        Public Sub New(ByVal connection As ServerConnection)
            ConnectionContext = connection
            Databases = New SmoCollection(Of Database)(Function() From row In connection.Query("master", "select name from sys.databases").Rows.Cast(Of DataRow)
                                                                   Select New Database(Me, row("name").ToString))
        End Sub

    End Class

    ''' <summary>
    ''' Named objects, read when first used; indexed by name (ignoring case), Nothing for a name
    ''' that is not there.
    ''' </summary>
    Public Class SmoCollection(Of T As SmoObject)
        Implements IEnumerable(Of T)

        Private ReadOnly _load As Func(Of IEnumerable(Of T))
        Private _items As List(Of T)

        Friend Sub New(ByVal load As Func(Of IEnumerable(Of T)))
            _load = load
        End Sub

        Private ReadOnly Property Items As List(Of T)
            Get
                ' Loaded once and never reloaded; there is no Refresh here as SMO collections
                ' have.
                If _items Is Nothing Then _items = _load().ToList()
                Return _items
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As T
            Get
                Return Items.FirstOrDefault(Function(o) String.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    Public MustInherit Class SmoObject

        Public ReadOnly Name As String
        Friend ReadOnly Kind As String
        Friend Database As Database

        Friend Sub New(ByVal kind As String, ByVal name As String)
            Me.Kind = kind
            Me.Name = name
        End Sub

        Public ReadOnly Property Urn As Urn
            Get
                Return New Urn(Me)
            End Get
        End Property

        ''' <summary>The batches that create the object, one string a batch.</summary>
        Friend MustOverride Function Script(ByVal options As ScriptingOptions) As List(Of String)

    End Class

    Public Class Database
        Inherits SmoObject

        Public ReadOnly Parent As Server
        Public ReadOnly Tables As SmoCollection(Of Table)
        Public ReadOnly StoredProcedures, Views, UserDefinedFunctions, Defaults, Rules As SmoCollection(Of TextObject)
        Private _objects As DataTable

        Friend Sub New(ByVal server As Server, ByVal name As String)
            MyBase.New("Database", name)
            Parent = server
            Database = Me
            Tables = New SmoCollection(Of Table)(Function() From n In Named("", "U") Select New Table(Me, n))
            StoredProcedures = Texts("StoredProcedure", "", "P")
            Views = Texts("View", "", "V")
            UserDefinedFunctions = Texts("UserDefinedFunction", "", "FN", "IF", "TF")
            Defaults = Texts("Default", "", "D")
            Rules = Texts("Rule", "", "R")
        End Sub

        Public ReadOnly Property IsSystemObject As Boolean
            Get
                Return {"master", "model", "msdb", "tempdb"}.Contains(Name.ToLower)
            End Get
        End Property

        Friend Function Query(ByVal sql As String, Optional ByVal parameter As String = Nothing, Optional ByVal value As String = Nothing) As DataTable
            Return Parent.ConnectionContext.Query(Name, sql, parameter, value)
        End Function

        ''' <summary>The names of the objects of those types whose parent is parentName.</summary>
        Friend Function Named(ByVal parentName As String, ParamArray types() As String) As IEnumerable(Of String)
            If _objects Is Nothing Then _objects = Query("select name, type, object_name(parent_object_id) as parent from sys.objects")
            Return From row In _objects.Rows.Cast(Of DataRow)
                   Where types.Contains(row("type").ToString.Trim) AndAlso String.Equals(row("parent").ToString, parentName, StringComparison.OrdinalIgnoreCase)
                   Select CStr(row("name"))
        End Function

        Friend Function Texts(ByVal kind As String, ByVal parentName As String, ParamArray types() As String) As SmoCollection(Of TextObject)
            Return New SmoCollection(Of TextObject)(Function() From n In Named(parentName, types) Select New TextObject(Me, kind, n))
        End Function

        Friend Overrides Function Script(ByVal options As ScriptingOptions) As List(Of String)
            ' Only the CREATE DATABASE line, with every option ignored, where SMO's scripter also
            ' writes the database's files and options.
            Return New List(Of String) From {String.Format("CREATE DATABASE [{0}]", Name)}
        End Function

    End Class

    ''' <summary>A procedure, view, function, trigger, default or rule: scripted as its stored text.</summary>
    Public Class TextObject
        Inherits SmoObject

        Friend Sub New(ByVal db As Database, ByVal kind As String, ByVal name As String)
            MyBase.New(kind, name)
            Database = db
        End Sub

        Friend Overrides Function Script(ByVal options As ScriptingOptions) As List(Of String)
            Dim text = String.Concat(From row In Database.Query("sp_helptext", "@objname", Name).Rows.Cast(Of DataRow) Select CStr(row(0)))
            ' One batch of the stored text, with the options ignored, where SMO's scripter puts
            ' SET ANSI_NULLS and SET QUOTED_IDENTIFIER batches ahead of a procedure, view,
            ' function or trigger.
            Return New List(Of String) From {text.Trim}
        End Function

    End Class

    Public Class Table
        Inherits SmoObject

        Public ReadOnly Triggers As SmoCollection(Of TextObject)
        Public ReadOnly Indexes As SmoCollection(Of Index)

        Friend Sub New(ByVal db As Database, ByVal name As String)
            MyBase.New("Table", name)
            Database = db
            Triggers = db.Texts("Trigger", name, "TR")
            Indexes = New SmoCollection(Of Index)(Function() From row In db.Query("sp_helpindex", "@objname", name).Rows.Cast(Of DataRow)
                                                               Select New Index(Me, row))
        End Sub

        Friend ReadOnly Property QuotedName As String
            Get
                ' Always [dbo], whatever schema the table is in, where SMO's scripter writes the
                ' table's own schema.
                Return "[dbo].[" & Name.Replace("]", "]]") & "]"
            End Get
        End Property

        ''' <summary>
        ''' CREATE TABLE with the columns, their defaults and the primary key, then the other indexes
        ''' and the triggers where the options ask for them.
        ''' </summary>
        Friend Overrides Function Script(ByVal options As ScriptingOptions) As List(Of String)
            Dim lines As New List(Of String)
            For Each col As DataRow In Database.Query("sp_MShelpcolumns", "@tablename", Name).Rows
                Dim line As String = String.Format("{0}[{1}] {2}", vbTab, col("col_name").ToString.Replace("]", "]]"), ColumnType(col))
                If col("col_identity") Then line &= String.Format(" IDENTITY({0},{1})", col("col_seed"), col("col_increment"))
                line &= If(col("col_null"), " NULL", " NOT NULL")
                If col("col_dridefname").ToString <> "" Then line &= String.Format(" CONSTRAINT [{0}] DEFAULT {1}", col("col_dridefname").ToString.Replace("]", "]]"), col("text"))
                lines.Add(line)
            Next
            ' The primary key goes in whatever the options say; DriPrimaryKey and DriAll, which
            ' decide it in SMO, are never read here.
            For Each key In Indexes.Where(Function(i) i.IsPrimaryKey)
                lines.Add(String.Format("{0}CONSTRAINT {1}", vbTab, key.Definition))
            Next
            ' No ON filegroup and no SET ANSI_NULLS or SET QUOTED_IDENTIFIER batches are written,
            ' which SMO's table script has.
            Dim batches As New List(Of String) From {String.Format("CREATE TABLE {0}({1}{2}{1})", QuotedName, vbCrLf, String.Join("," & vbCrLf, lines))}
            If options.Indexes Then batches.AddRange(From i In Indexes Where Not i.IsPrimaryKey Select i.Script(options)(0))
            If options.Triggers Then batches.AddRange(Triggers.Select(Function(t) t.Script(options)(0)))
            Return batches
        End Function

        ''' <summary>The type with its length (sp_MShelpcolumns gives bytes, -1 for max), or precision and scale.</summary>
        Private Shared Function ColumnType(ByVal col As DataRow) As String
            Dim typename As String = col("col_typename").ToString.ToLower
            Select Case typename
                Case "char", "varchar", "binary", "varbinary", "nchar", "nvarchar"
                    Dim len As Integer = col("col_len")
                    Return String.Format("[{0}]({1})", typename, If(len = -1, "max", If(typename.StartsWith("n"), len \ 2, len).ToString))
                Case "decimal", "numeric"
                    Return String.Format("[{0}]({1},{2})", typename, col("col_prec"), col("col_scale"))
            End Select
            Return "[" & typename & "]"
        End Function

    End Class

    ''' <summary>An index or primary key, read from a row of sp_helpindex.</summary>
    Public Class Index
        Inherits SmoObject

        Private ReadOnly _table As Table
        Private ReadOnly _description As String
        Private ReadOnly _keys As String

        Friend Sub New(ByVal table As Table, ByVal row As DataRow)
            MyBase.New("Index", row("index_name").ToString)
            _table = table
            Database = table.Database
            _description = row("index_description").ToString.ToLower
            _keys = row("index_keys").ToString
        End Sub

        Friend ReadOnly Property IsPrimaryKey As Boolean
            Get
                Return _description.Contains("primary key")
            End Get
        End Property

        ''' <summary>"[name] PRIMARY KEY CLUSTERED (...)", as a constraint of the table.</summary>
        Friend ReadOnly Property Definition As String
            Get
                Return String.Format("[{0}] PRIMARY KEY {1}{2}{3}", Name.Replace("]", "]]"), Clustering, vbCrLf, KeyList)
            End Get
        End Property

        Private ReadOnly Property Clustering As String
            Get
                Return If(_description.StartsWith("clustered"), "CLUSTERED", "NONCLUSTERED")
            End Get
        End Property

        ''' <summary>The key columns with ASC or DESC; sp_helpindex marks a descending one "(-)".</summary>
        Private ReadOnly Property KeyList As String
            Get
                Dim columns = From k In _keys.Split(","c) Let key = k.Trim
                              Select String.Format("{0}[{1}] {2}", vbTab, key.Replace("(-)", "").Replace("]", "]]"), If(key.EndsWith("(-)"), "DESC", "ASC"))
                Return String.Format("({0}{1}{0})", vbCrLf, String.Join("," & vbCrLf, columns))
            End Get
        End Property

        Friend Overrides Function Script(ByVal options As ScriptingOptions) As List(Of String)
            If IsPrimaryKey Then Return New List(Of String) From {String.Format("ALTER TABLE {0} ADD CONSTRAINT {1}", _table.QuotedName, Definition)}
            ' No WITH options and no ON filegroup are written, where SMO's index script carries
            ' both.
            Return New List(Of String) From {String.Format("CREATE {0}{1} INDEX [{2}] ON {3}{4}{5}", If(_description.Contains("unique"), "UNIQUE ", ""), Clustering, Name.Replace("]", "]]"), _table.QuotedName, vbCrLf, KeyList)}
        End Function

    End Class

End Namespace
