' Wraps SQL Server access for one configured server, login and database: callers set Server, uid,
' pwd and database through the write-only properties, then run SQL through ExecuteQuery or
' ExecuteScalar, or ask a Script method for an object's creation script. The SQL path builds an
' ADO.NET connection string from those fields and opens a new connection on each call. The script
' path opens an SMO ServerConnection with SQL Server authentication and lets a Scripter emit
' T-SQL. SQL and scripting failures are caught and their message is stored in the shared _error
' field, so callers read Error right after a call.
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.SqlServer
Imports Microsoft.SqlServer.Management
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common


Public Class DataBaseOperations

#Region "Private Declarations"
    ''' <summary>
    ''' Chooses which SMO collection GenerateScript looks the object up in and which extra Scripter
    ''' options it switches on.
    ''' </summary>
    Private Enum DBObjectTypes
        SQLDefaults
        SQLStoreProcedures
        SQLTables
        SQLTriggers
        SQLUserDefinedFunctions
        SQLViews
        SQLRules
        SQLIndexes
    End Enum

    ''' <summary>
    ''' Holds the message of the last failure; every SQL or script call resets it to an empty string
    ''' first, so a stale message never outlives a later call.
    ''' </summary>
    Private _error As String = ""
    Private _server As String = ""
    Private _uid As String = ""
    Private _pwd As String = ""
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until the database property is set.
    ''' </summary>
    Private _db As String

#End Region

#Region "Public Functions"

    Public ReadOnly Property [Error]() As String
        Get
            Return _error
        End Get
    End Property

#Region "Main functions"

    ''' <summary>
    ''' Reads the four fields at call time, so a property change takes effect on the next call.
    ''' </summary>
    Private Function GetSelectConnectionString() As String
        ' The tcp: prefix on the server forces TCP/IP. Connect Timeout is in seconds.
        Dim conString As String = "Server=tcp:{0};database={1};User ID={2};Password={3};Connect Timeout=60;"
        Return String.Format(conString, _server, _db, _uid, _pwd)
    End Function


    ''' <summary>
    ''' Overload for objects named by one identifier; the empty objadd is read only by the trigger
    ''' and index cases.
    ''' </summary>
    Private Function GenerateScript(ByVal objname As String, ByVal objtype As DBObjectTypes) As String
        Return GenerateScript(objname, objtype, "")
    End Function

    ''' <summary>
    ''' Scripts one object of _db and returns its T-SQL with a GO line after each batch; on failure
    ''' the message goes to _error and the caller gets the text built so far, which is empty when
    ''' scripting itself failed.
    ''' </summary>
    Private Function GenerateScript(ByVal objname As String, ByVal objtype As DBObjectTypes, ByVal objadd As String) As String
        Dim builder As New StringBuilder()
        Dim srvr As [Server] = Nothing
        Dim conct As Microsoft.SqlServer.Management.Common.ServerConnection = Nothing
        _error = ""
        conct = New Microsoft.SqlServer.Management.Common.ServerConnection()
        conct.ServerInstance = _server
        ' False selects SQL Server authentication with the stored uid and pwd instead of Windows
        ' credentials.
        conct.LoginSecure = False
        conct.Login = _uid
        conct.Password = _pwd
        Try
            'connect to  the local, default instance of SQL Server.  
            srvr = New [Server](conct)
            ' Script takes an array of URNs; one slot is enough because each call scripts a single
            ' object.
            Dim urns(0) As Urn
            Dim scrptr As New [Scripter](srvr)
            ' These options apply to every object type; the Select below adds type-specific ones,
            ' and all must be set before Script runs.
            scrptr.Options.DriAll = True
            scrptr.Options.DriIncludeSystemNames = True
            ' Makes the Scripter add a USE statement, which the loop below strips again.
            scrptr.Options.IncludeDatabaseContext = True
            scrptr.Options.PrimaryObject = True
            scrptr.Options.Default = True
            scrptr.Options.IncludeHeaders = True
            scrptr.Options.SchemaQualify = True
            ' Version90 makes the Scripter emit SQL Server 2005-compatible syntax.
            scrptr.Options.TargetServerVersion = SqlServerVersion.Version90
            scrptr.Options.NoCommandTerminator = False
            'reference the database.  
            Dim db As Smo.Database = srvr.Databases(_db)

            Select Case objtype
                Case DBObjectTypes.SQLDefaults
                    urns(0) = db.Defaults(objname).Urn
                Case DBObjectTypes.SQLRules
                    urns(0) = db.Rules(objname).Urn
                Case DBObjectTypes.SQLStoreProcedures
                    urns(0) = db.StoredProcedures(objname).Urn
                Case DBObjectTypes.SQLTables
                    ' A table is scripted together with its indexes, clustered index and triggers;
                    ' NoCollation leaves out column COLLATE clauses.
                    scrptr.Options.Indexes = True
                    scrptr.Options.ClusteredIndexes = True
                    scrptr.Options.NoCollation = True
                    scrptr.Options.Triggers = True
                    urns(0) = db.Tables(objname).Urn
                Case DBObjectTypes.SQLTriggers
                    scrptr.Options.Triggers = True
                    ' Triggers are found under their owning table: objname is the table and objadd
                    ' the trigger name.
                    urns(0) = db.Tables(objname).Triggers(objadd).Urn
                Case DBObjectTypes.SQLUserDefinedFunctions
                    urns(0) = db.UserDefinedFunctions(objname).Urn
                Case DBObjectTypes.SQLViews
                    urns(0) = db.Views(objname).Urn
                Case DBObjectTypes.SQLIndexes
                    scrptr.Options.DriIndexes = True
                    scrptr.Options.DriClustered = True
                    scrptr.Options.DriPrimaryKey = True
                    scrptr.Options.Indexes = True
                    scrptr.Options.ClusteredIndexes = True
                    scrptr.Options.NoCollation = True

                    ' Same lookup shape as triggers: objname is the table, objadd the index name.
                    urns(0) = db.Tables(objname).Indexes(objadd).Urn
            End Select

            Dim stringColl As Specialized.StringCollection = scrptr.Script(urns)
            ' The connection is released once the script text is in hand; the catch repeats the
            ' check so a failure also disconnects.
            If conct.IsOpen Then
                conct.Disconnect()
            End If
            Dim str As String
            For Each str In stringColl
                ' Drops USE lines whatever their case, so the script runs in whichever database
                ' the caller is connected to; for example three strings whose first is "USE
                ' [Sales]" yield the other two, each followed by its own GO line.
                If str.ToUpper.StartsWith("USE ") = False Then
                    builder.AppendLine(str)
                    builder.AppendLine("GO")
                End If
            Next
        Catch ex As Exception
            _error = ex.Message
            If conct.IsOpen Then
                conct.Disconnect()
            End If
        End Try
        Return builder.ToString
    End Function


    ''' <summary>
    ''' Returns the first column of the first row of the first result set as text, or an empty
    ''' string when the query failed or returned no rows.
    ''' </summary>
    Private Function ReturnValueNoTran(ByVal sak As String, ByVal conString As String, ByVal sql As String) As String
        Dim ds As DataSet
        Dim rtrnval As String = ""
        _error = ""
        ds = ExecuteSQLDS(conString, sql)
        If Not ds Is Nothing Then
            If ds.Tables(0).Rows.Count > 0 Then
                rtrnval = ds.Tables(0).Rows(0)(0).ToString
            End If
        End If
        Return rtrnval
    End Function


    ''' <summary>
    ''' Fill opens and closes the connection itself, so it is never opened here; each result set
    ''' becomes one table in the DataSet. Blank text is refused before any connection is made, and a
    ''' SqlException yields Nothing with the message in _error.
    ''' </summary>
    Private Function ExecuteSQLDS(ByVal conString As String, ByVal sql As String) As DataSet
        _error = ""

        If sql.Trim.Length = 0 Then
            _error = "No SQL statement was provided"
            Return Nothing
        End If

        Dim ds As DataSet = New DataSet
        Dim myConnection As New SqlConnection(conString)
        Dim cmd As New SqlCommand(sql, myConnection)
        ' Ten minutes per command, separate from the 60-second connect timeout in the connection
        ' string.
        cmd.CommandTimeout = 600
        Dim da As New SqlDataAdapter(cmd)
        Try
            da.Fill(ds)
        Catch ex As SqlException
            _error = ex.Message
            ds = Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Runs the batch in one transaction, committing only after it succeeds and rolling back
    ''' otherwise, so the statements of a failing batch are undone together; returns True on commit
    ''' and False with _error set.
    ''' </summary>
    Private Function ExecuteSQLCommandInTran(ByVal conString As String, ByVal sql As String) As Boolean
        _error = ""

        If sql.Trim.Length = 0 Then
            _error = "No SQL statement was provided"
            Return False
        End If

        Dim myConnection As New SqlConnection(conString)
        Dim cmd As SqlCommand
        Try
            myConnection.Open()
        Catch e As SqlException
            _error = e.Message
            Return False
        End Try
        cmd = New SqlCommand(sql, myConnection)
        Dim sqltran As SqlTransaction
        ' BeginTransaction needs an open connection, which is why Open comes first; the command
        ' must be bound to the transaction or ADO.NET refuses to run it.
        sqltran = myConnection.BeginTransaction()
        cmd.CommandTimeout = 600
        cmd.Transaction = sqltran
        Try
            ' Used only to run the batch; the scalar result is discarded.
            cmd.ExecuteScalar()
            sqltran.Commit()
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If
            Return True
        Catch ex As SqlException
            _error = ex.Message
            Try
                ' Rollback errors are swallowed so the original execution message stays in _error.
                sqltran.Rollback()
            Catch rex As SqlException
            End Try
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as ExecuteSQLCommandInTran without a transaction: each statement commits as it
    ''' runs, so a failure partway keeps the earlier changes.
    ''' </summary>
    Private Function ExecuteSQLCommandNoTran(ByVal conString As String, ByVal sql As String) As Boolean
        _error = ""

        If sql.Trim.Length = 0 Then
            _error = "No SQL statement was provided"
            Return False
        End If

        Dim myConnection As New SqlConnection(conString)
        Dim cmd As SqlCommand
        Try
            myConnection.Open()
        Catch e As SqlException
            _error = e.Message
            Return False
        End Try
        cmd = New SqlCommand(sql, myConnection)
        cmd.CommandTimeout = 600
        Try
            cmd.ExecuteScalar()
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If
            Return True
        Catch ex As SqlException
            _error = ex.Message
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the result sets, or Nothing when the text is blank or a SqlException occurred; Error
    ''' tells which.
    ''' </summary>
    Public Function ExecuteQuery(ByVal sql As String) As DataSet
        Dim constr As String = Me.GetSelectConnectionString
        If constr Is Nothing = False Then
            Return ExecuteSQLDS(constr, sql)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns no query value: True means the batch ran without a SqlException, in autocommit mode.
    ''' </summary>
    Public Function ExecuteScalar(ByVal sql As String) As Boolean
        Dim constr As String = Me.GetSelectConnectionString
        If constr Is Nothing = False Then
            Return ExecuteSQLCommandNoTran(constr, sql)
        End If
        Return False
    End Function


    ''' <summary>
    ''' Feeds both the tcp: connection string and the SMO ServerInstance.
    ''' </summary>
    Public WriteOnly Property Server() As String
        Set(ByVal Value As String)
            _server = Value
        End Set
    End Property
    Public WriteOnly Property uid() As String
        Set(ByVal Value As String)
            _uid = Value
        End Set
    End Property
    Public WriteOnly Property pwd() As String
        Set(ByVal Value As String)
            _pwd = Value
        End Set
    End Property
    Public WriteOnly Property database() As String
        Set(ByVal Value As String)
            _db = Value
        End Set
    End Property

    ''' <summary>
    ''' Each Script method returns the object's T-SQL, or an empty string on failure with Error
    ''' holding the message.
    ''' </summary>
    Public Function ScriptDefault(ByVal objname As String) As String
        Return GenerateScript(objname, DBObjectTypes.SQLDefaults)
    End Function


    Public Function ScriptRule(ByVal objname As String) As String
        Return GenerateScript(objname, DBObjectTypes.SQLRules)
    End Function

    Public Function ScriptStoredProcedure(ByVal objname As String) As String
        Return GenerateScript(objname, DBObjectTypes.SQLStoreProcedures)
    End Function

    Public Function ScriptTable(ByVal objname As String) As String
        Return GenerateScript(objname, DBObjectTypes.SQLTables)
    End Function

    ''' <summary>
    ''' objname is the table that owns the trigger, objtrigger the trigger name.
    ''' </summary>
    Public Function ScriptTrigger(ByVal objname As String, ByVal objtrigger As String) As String
        Return GenerateScript(objname, DBObjectTypes.SQLTriggers, objtrigger)
    End Function

    Public Function ScriptUDF(ByVal objname As String) As String
        Return GenerateScript(objname, DBObjectTypes.SQLUserDefinedFunctions)
    End Function


    Public Function ScriptView(ByVal objname As String) As String
        Return GenerateScript(objname, DBObjectTypes.SQLViews)
    End Function

    ''' <summary>
    ''' objname is the table that owns the index, objidx the index name.
    ''' </summary>
    Public Function ScriptIndexes(ByVal objname As String, ByVal objidx As String) As String
        Return GenerateScript(objname, DBObjectTypes.SQLIndexes, objidx)
    End Function

#End Region

    Private Structure preparedStatementParm
        Public value As Object
        Public dataType As Microsoft.SqlServer.Management.Smo.SqlDataType
    End Structure

    ''' <summary>
    ''' Does no setup; all state comes from the properties set before the first call.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
