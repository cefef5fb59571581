' SMO stand-in: Microsoft.SqlServer.Management.Smo.SmoApplication. EnumAvailableSqlServers asks the
' SQL Server Browser (SSRP, UDP) of the host that the SQL_BROWSER environment variable names,
' "host" or "host:port" (default localhost:1434), and lists each instance that answers.
Imports System.Net
Imports System.Net.Sockets

Namespace Microsoft.SqlServer.Management.Smo

    Public Class SmoApplication

        ''' <summary>
        ''' One row a server instance; Name is what a client connects with: the server, then
        ''' "\instance" for a named instance and ",port" for a port other than 1433.
        ''' </summary>
        Public Shared Function EnumAvailableSqlServers() As DataTable
            Dim servers As New DataTable
            servers.Columns.Add("Name")
            Dim setting As String() = If(Environment.GetEnvironmentVariable("SQL_BROWSER"), "localhost:1434").Split(":"c)
            Using udp As New UdpClient()
                udp.Client.ReceiveTimeout = 1000
                Try
                    ' CLNT_UCAST_EX: one byte, asking for every instance on the host.
                    udp.Send(New Byte() {3}, 1, setting(0), If(setting.Length > 1, CInt(setting(1)), 1434))
                    Dim from As IPEndPoint = Nothing
                    Dim answer As Byte() = udp.Receive(from)
                    ' SVR_RESP: 5, a two-byte length, then "key;value;" pairs, each instance ending ";;".
                    For Each instance In Text.Encoding.ASCII.GetString(answer, 3, answer.Length - 3).Split(New String() {";;"}, StringSplitOptions.RemoveEmptyEntries)
                        Dim fields As String() = instance.Split(";"c)
                        Dim value = Function(key As String) fields(Array.IndexOf(fields, key) + 1)
                        servers.Rows.Add(value("ServerName") & If(value("InstanceName") = "MSSQLSERVER", "", "\" & value("InstanceName")) & If(value("tcp") = "1433", "", "," & value("tcp")))
                    Next
                Catch ex As SocketException
                    ' No answer within the timeout: no server is listed.
                End Try
            End Using
            Return servers
        End Function

    End Class

End Namespace
