' SQL Server stand-in: what the server holds. Each database keeps the structure of its objects
' (tables with columns and indexes, and the objects defined by their text), never rows.
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>A T-SQL error with SQL Server's number, sent to the client as an ERROR token.</summary>
Public Class SqlError
    Inherits Exception

    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Byte

    Public Sub New(ByVal number As Integer, ByVal message As String, Optional ByVal severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub

End Class

Public Class Column
    Public Name, TypeName, DefaultName, DefaultText As String
    ''' <summary>The first number of the type: a length (-1 for max) or a precision; 0 when none was given.</summary>
    Public Size, Scale As Integer
    Public Nullable As Boolean = True
    Public Identity As Boolean
    Public Seed, Increment As Integer
End Class

Public Class IndexDef
    Public Name As String
    Public Clustered, Unique, PrimaryKey As Boolean
    ''' <summary>Each key column, True where it is descending.</summary>
    Public ReadOnly Keys As New List(Of Tuple(Of String, Boolean))
End Class

''' <summary>
''' A table (U), procedure (P), view (V), function (FN, IF, TF), trigger (TR, with its table as
''' Parent), default (D) or rule (R). All but tables keep their definition in Text.
''' </summary>
Public Class DbObject
    Public Id As Integer
    Public Name, Type, Text As String
    Public Parent As DbObject
    Public ReadOnly Columns As New List(Of Column)
    Public ReadOnly Indexes As New List(Of IndexDef)
End Class

Public Class Database

    Public ReadOnly Name As String
    Public ReadOnly Id As Integer
    Public ReadOnly Objects As New List(Of DbObject)
    Private _lastId As Integer

    Public Sub New(ByVal name As String, ByVal id As Integer)
        Me.Name = name
        Me.Id = id
    End Sub

    Public Function Find(ByVal name As String) As DbObject
        Return Objects.FirstOrDefault(Function(o) SameName(o.Name, name))
    End Function

    ''' <summary>Objects and constraints (defaults, primary keys) share one namespace.</summary>
    Public Function NameTaken(ByVal name As String) As Boolean
        Return Objects.Any(Function(o) SameName(o.Name, name) OrElse
                               o.Columns.Any(Function(c) SameName(c.DefaultName, name)) OrElse
                               o.Indexes.Any(Function(i) i.PrimaryKey AndAlso SameName(i.Name, name)))
    End Function

    Public Sub CheckName(ByVal name As String)
        If NameTaken(name) Then Throw New SqlError(2714, String.Format("There is already an object named '{0}' in the database.", name))
    End Sub

    Public Sub Add(ByVal obj As DbObject)
        CheckName(obj.Name)
        _lastId += 1
        obj.Id = _lastId
        Objects.Add(obj)
    End Sub

    Public Shared Function SameName(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

End Class

''' <summary>
''' The server: its databases, the one login it accepts, and the lock that every request takes.
''' </summary>
Public Class Instance

    Public ReadOnly Login, Password As String
    Public ReadOnly Databases As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _lock As New Object

    Public Sub New(ByVal login As String, ByVal password As String)
        Me.Login = login
        Me.Password = password
        Databases.Add("master", New Database("master", 1))
    End Sub

    ''' <summary>Creates the database named after the file and runs the file's batches in it.</summary>
    Public Sub Load(ByVal file As String)
        Dim db As New Database(Path.GetFileNameWithoutExtension(file), Databases.Count + 1)
        Databases.Add(db.Name, db)
        Dim session As New Session With {.Database = db}
        For Each batchText In Regex.Split(IO.File.ReadAllText(file), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Execute(session, batchText, New List(Of DataTable))
        Next
    End Sub

    Public Function Open(ByVal name As String) As Database
        If Not Databases.ContainsKey(name) Then Throw New SqlError(911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", name))
        Return Databases(name)
    End Function

    ''' <summary>Runs a batch, adding each statement's result set (Nothing where it has none).</summary>
    Public Sub Execute(ByVal session As Session, ByVal sql As String, ByVal results As List(Of DataTable))
        SyncLock _lock
            Dim batch As New Batch(Me, session, sql)
            batch.Run(results)
        End SyncLock
    End Sub

    Public Function CallProcedure(ByVal session As Session, ByVal name As String, ByVal args As IList(Of String)) As DataTable
        SyncLock _lock
            Return New Batch(Me, session, "").CallProcedure(name, args)
        End SyncLock
    End Function

End Class

Public Class Session
    Public Database As Database
End Class
