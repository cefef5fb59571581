' SMO stand-in: Microsoft.SqlServer.Management.Common.ServerConnection, the connection that the
' other stand-in classes read the server's catalog through (System.Data.SqlClient over TCP).
Imports System.Data.SqlClient

Namespace Microsoft.SqlServer.Management.Common

    Public Class ServerConnection

        Private _connection As SqlConnection

        Public Property ServerInstance As String = ""
        Public Property LoginSecure As Boolean = True
        Public Property Login As String = ""
        Public Property Password As String = ""

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _connection IsNot Nothing
            End Get
        End Property

        Public Sub Disconnect()
            If _connection IsNot Nothing Then _connection.Dispose()
            _connection = Nothing
        End Sub

        ''' <summary>
        ''' Runs sql in the database; with a parameter, sql names a stored procedure that takes it.
        ''' The connection stays open until Disconnect, or until another database is asked for.
        ''' </summary>
        Friend Function Query(ByVal database As String, ByVal sql As String, Optional ByVal parameter As String = Nothing, Optional ByVal value As String = Nothing) As DataTable
            If _connection IsNot Nothing AndAlso _connection.Database <> database Then Disconnect()
            If _connection Is Nothing Then
                Dim builder As New SqlConnectionStringBuilder With {.DataSource = "tcp:" & ServerInstance, .InitialCatalog = database,
                    .IntegratedSecurity = LoginSecure, .UserID = Login, .Password = Password}
                Dim connection As New SqlConnection(builder.ConnectionString)
                connection.Open()
                _connection = connection
            End If
            Using command As New SqlCommand(sql, _connection)
                If parameter IsNot Nothing Then
                    command.CommandType = CommandType.StoredProcedure
                    command.Parameters.AddWithValue(parameter, value)
                End If
                Dim table As New DataTable
                Using adapter As New SqlDataAdapter(command)
                    adapter.Fill(table)
                End Using
                Return table
            End Using
        End Function

    End Class

End Namespace
