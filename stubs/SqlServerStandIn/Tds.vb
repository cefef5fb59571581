' SQL Server stand-in: the network side. A TDS 7.4 server as far as System.Data.SqlClient needs it
' (pre-login without encryption, login, SQL batches and RPC calls), and the SQL Server Browser's
' answer (SSRP) on UDP, both on loopback only.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TdsConnection

    Private ReadOnly _instance As Instance
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _session As New Session
    Private _reply As New MemoryStream
    Private _w As New BinaryWriter(_reply, Encoding.Unicode)

    Public Sub New(ByVal instance As Instance, ByVal client As TcpClient)
        _instance = instance
        _client = client
        _stream = client.GetStream()
    End Sub

    ''' <summary>Starts listening for clients on TCP and for browser requests on UDP.</summary>
    Public Shared Sub Listen(ByVal instance As Instance, ByVal port As Integer, ByVal browserPort As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        ' Only one browser reply is ever built. It names localhost and a default instance on this
        ' TCP port, whatever instance was asked about. The SQL Server Browser lists each installed
        ' instance.
        Dim browser As New UdpClient(New IPEndPoint(IPAddress.Loopback, browserPort))
        Background(Sub()
                       Do
                           Dim connection As New TdsConnection(instance, listener.AcceptTcpClient())
                           Background(AddressOf connection.Run)
                       Loop
                   End Sub)
        Background(Sub() Browse(browser, port))
    End Sub

    Private Shared Sub Background(ByVal work As ThreadStart)
        Dim thread As New Thread(work) With {.IsBackground = True}
        thread.Start()
    End Sub

    ''' <summary>
    ''' Answers CLNT_BCAST_EX (2) and CLNT_UCAST_EX (3) with SVR_RESP: 5, a two-byte length and the
    ''' default instance's "key;value;" list. The name given is localhost, where the server listens.
    ''' </summary>
    Private Shared Sub Browse(ByVal udp As UdpClient, ByVal port As Integer)
        Do
            Dim from As IPEndPoint = Nothing
            Dim request As Byte() = udp.Receive(from)
            ' Requests of type 4, which a client sends to ask for one named instance, get no reply
            ' here, while the SQL Server Browser answers them.
            If request.Length > 0 AndAlso (request(0) = 2 OrElse request(0) = 3) Then
                Dim text As Byte() = Encoding.ASCII.GetBytes(String.Format("ServerName;localhost;InstanceName;MSSQLSERVER;IsClustered;No;Version;11.0.0.0;tcp;{0};;", port))
                Dim answer As Byte() = New Byte() {5, CByte(text.Length And &HFF), CByte(text.Length >> 8)}.Concat(text).ToArray()
                udp.Send(answer, answer.Length, from)
            End If
        Loop
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10
                        If Not Login(message) Then
                            Send()
                            Exit Do
                        End If
                    Case 1 : Execute(Sub(results) _instance.Execute(_session, Encoding.Unicode.GetString(message, HeadersLength(message), message.Length - HeadersLength(message)), results))
                    Case 3 : Execute(Sub(results) Rpc(message, results))
                    Case 6 : Done(&H20, 0)
                    ' Transaction manager requests, which SqlClient sends for BeginTransaction,
                    ' Commit and Rollback, and bulk load requests get error 40000 here. SQL Server
                    ' carries them out.
                    Case Else
                        ErrorToken(New SqlError(40000, "This request is not supported."))
                        Done(2, 0)
                End Select
                Send()
            Loop
        Catch ex As IOException
        Finally
            _client.Close()
        End Try
    End Sub

    ''' <summary>A whole message: the payloads of its packets up to the one marked last.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            type = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadExactly(ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        Do While done < buffer.Length
            Dim count As Integer = _stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        Loop
        Return True
    End Function

    ''' <summary>Sends the tokens gathered so far as packets of the tabular result type (4).</summary>
    Private Sub Send()
        Dim data As Byte() = _reply.ToArray()
        Dim offset As Integer = 0
        Dim number As Byte = 1
        Do
            ' Packets always carry at most 4088 bytes after the 8-byte header, whatever packet
            ' size the client asked for in LOGIN7. SQL Server tells the client the size it grants.
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet As Byte() = New Byte() {4, If(last, CByte(1), CByte(0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, number, 0}
            _stream.Write(packet, 0, 8)
            _stream.Write(data, offset, size)
            offset += size
            number = CByte((number + 1) Mod 256)
        Loop Until offset = data.Length
        _reply = New MemoryStream
        _w = New BinaryWriter(_reply, Encoding.Unicode)
    End Sub

    ''' <summary>VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID and MARS.</summary>
    Private Sub PreLogin()
        Dim values As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim offset As Integer = values.Length * 5 + 1
        For i As Integer = 0 To values.Length - 1
            _w.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(values(i).Length)})
            offset += values(i).Length
        Next
        _w.Write(CByte(&HFF))
        For Each value In values
            _w.Write(value)
        Next
    End Sub

    ''' <summary>LOGIN7: the user name, password and database, each found by its offset and length.</summary>
    Private Function Login(ByVal message As Byte()) As Boolean
        Dim field As Func(Of Integer, Byte()) = Function(at) message.Skip(BitConverter.ToUInt16(message, at)).Take(BitConverter.ToUInt16(message, at + 2) * 2).ToArray()
        Dim user As String = Encoding.Unicode.GetString(field(40))
        ' The password's bytes are sent with their halves swapped and XORed with A5.
        Dim password As String = Encoding.Unicode.GetString(field(44).Select(Function(b) CByte((((b Xor &HA5) << 4) Or ((b Xor &HA5) >> 4)) And &HFF)).ToArray())
        Dim database As String = Encoding.Unicode.GetString(field(68))
        If user <> _instance.Login OrElse password <> _instance.Password Then
            ErrorToken(New SqlError(18456, String.Format("Login failed for user '{0}'.", user), 14))
            Done(2, 0)
            Return False
        End If
        If database = "" Then database = "master"
        If Not _instance.Databases.ContainsKey(database) Then
            ErrorToken(New SqlError(4060, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", database), 11))
            Done(2, 0)
            Return False
        End If
        _session.Database = _instance.Databases(database)
        DatabaseChange("master")
        ' ENVCHANGE 7: the default collation, Latin1 General case-insensitive (code page 1252).
        _w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        ' LOGINACK: SQL interface, TDS 7.4, the program's name and version.
        Dim name As String = "SQL Server stand-in"
        _w.Write(CByte(&HAD))
        _w.Write(CShort(10 + name.Length * 2))
        _w.Write(New Byte() {1, &H74, 0, 0, 4})
        BVarChar(name)
        _w.Write(New Byte() {11, 0, 0, 0})
        Done(0, 0)
        Return True
    End Function

    ''' <summary>RPC: the procedure's name, then its nvarchar parameters' values.</summary>
    Private Sub Rpc(ByVal message As Byte(), ByVal results As List(Of DataTable))
        Dim at As Integer = HeadersLength(message)
        Dim length As Integer = BitConverter.ToUInt16(message, at)
        ' SqlClient names sp_executesql by its number when it sends a command with parameters. SQL
        ' Server accepts that, but here such a call fails.
        If length = &HFFFF Then Throw New SqlError(40000, "Procedures called by number are not supported.")
        Dim name As String = Encoding.Unicode.GetString(message, at + 2, length * 2)
        at += 2 + length * 2 + 2
        Dim args As New List(Of String)
        Do While at < message.Length
            at += 1 + message(at) * 2 + 1
            ' Any parameter other than a non-max nvarchar fails here, where SQL Server takes every
            ' parameter type.
            If message(at) <> &HE7 OrElse BitConverter.ToUInt16(message, at + 1) = &HFFFF Then Throw New SqlError(40000, "Only nvarchar parameters are supported.")
            length = BitConverter.ToUInt16(message, at + 8)
            at += 10
            args.Add(If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(message, at, length)))
            If length <> &HFFFF Then at += length
        Loop
        results.Add(_instance.CallProcedure(_session, name, args))
    End Sub

    ''' <summary>The length of ALL_HEADERS, which leads a batch or RPC request.</summary>
    Private Shared Function HeadersLength(ByVal message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    ''' <summary>Runs a request and writes its result sets, then the error that stopped it, if any.</summary>
    Private Sub Execute(ByVal request As Action(Of List(Of DataTable)))
        Dim results As New List(Of DataTable)
        Dim before As Database = _session.Database
        Dim failure As SqlError = Nothing
        Try
            request(results)
        Catch ex As SqlError
            failure = ex
        End Try
        For Each result In results
            If result Is Nothing Then
                Done(1, 0)
            Else
                WriteResult(result)
            End If
        Next
        If _session.Database IsNot before Then DatabaseChange(before.Name)
        If failure IsNot Nothing Then ErrorToken(failure)
        Done(If(failure Is Nothing, 0, 2), 0)
    End Sub

    ''' <summary>COLMETADATA, a ROW for each row, DONE with the count. Columns are nvarchar, int or bit.</summary>
    Private Sub WriteResult(ByVal result As DataTable)
        _w.Write(CByte(&H81))
        _w.Write(CShort(result.Columns.Count))
        For Each column As DataColumn In result.Columns
            _w.Write(0)
            ' Every column is reported as nullable, and every text column with one length and
            ' collation, where SQL Server reports each column's own.
            _w.Write(CShort(1))
            If column.DataType Is GetType(Integer) Then
                _w.Write(New Byte() {&H26, 4})
            ElseIf column.DataType Is GetType(Boolean) Then
                _w.Write(New Byte() {&H68, 1})
            Else
                _w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            BVarChar(column.ColumnName)
        Next
        For Each row As DataRow In result.Rows
            _w.Write(CByte(&HD1))
            For Each column As DataColumn In result.Columns
                Dim value As Object = row(column)
                If column.DataType Is GetType(String) Then
                    _w.Write(If(IsDBNull(value), CUShort(&HFFFF), CUShort(value.ToString.Length * 2)))
                    If Not IsDBNull(value) Then _w.Write(value.ToString.ToCharArray())
                ElseIf IsDBNull(value) Then
                    _w.Write(CByte(0))
                ElseIf column.DataType Is GetType(Integer) Then
                    _w.Write(CByte(4))
                    _w.Write(CInt(value))
                Else
                    _w.Write(CByte(1))
                    _w.Write(CBool(value))
                End If
            Next
        Next
        Done(&H11, result.Rows.Count)
    End Sub

    Private Sub DatabaseChange(ByVal old As String)
        Dim name As String = _session.Database.Name
        _w.Write(CByte(&HE3))
        _w.Write(CShort(3 + (name.Length + old.Length) * 2))
        _w.Write(CByte(1))
        BVarChar(name)
        BVarChar(old)
    End Sub

    Private Sub ErrorToken(ByVal e As SqlError)
        Dim server As String = "localhost"
        _w.Write(CByte(&HAA))
        _w.Write(CShort(4 + 1 + 1 + 2 + e.Message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        _w.Write(e.Number)
        _w.Write(New Byte() {1, e.Severity})
        _w.Write(CShort(e.Message.Length))
        _w.Write(e.Message.ToCharArray())
        BVarChar(server)
        BVarChar("")
        _w.Write(1)
    End Sub

    ''' <summary>DONE: status (1 more, 2 error, 16 count valid, 32 attention), command, row count.</summary>
    Private Sub Done(ByVal status As Integer, ByVal count As Long)
        _w.Write(CByte(&HFD))
        _w.Write(CShort(status))
        _w.Write(CShort(0))
        _w.Write(count)
    End Sub

    Private Sub BVarChar(ByVal text As String)
        _w.Write(CByte(text.Length))
        _w.Write(text.ToCharArray())
    End Sub

End Class
