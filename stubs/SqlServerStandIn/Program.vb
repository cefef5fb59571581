' SQL Server stand-in: the program. It loads each FILE.sql as a database named after the file and
' serves them on 127.0.0.1 until it is stopped.
Module Program

    ''' <summary>
    ''' Reads option pairs and loads every other argument as a database file, returning 2 without a
    ''' login or 1 on a SqlError, then listens forever.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim settings As New Dictionary(Of String, String) From {{"--port", "1433"}, {"--browser-port", "1434"}, {"--login", ""}, {"--password", ""}}
        Dim files As New List(Of String)
        Dim i As Integer = 0
        Do While i < args.Length
            If settings.ContainsKey(args(i)) AndAlso i + 1 < args.Length Then
                settings(args(i)) = args(i + 1)
                i += 1
            Else
                files.Add(args(i))
            End If
            i += 1
        Loop
        If settings("--login") = "" Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe [--port 1433] [--browser-port 1434] --login NAME --password PWD FILE.sql...")
            Return 2
        End If
        Dim instance As New Instance(settings("--login"), settings("--password"))
        For Each file In files
            Try
                instance.Load(file)
            Catch ex As SqlError
                Console.Error.WriteLine("{0}: error {1}: {2}", file, ex.Number, ex.Message)
                Return 1
            End Try
        Next
        TdsConnection.Listen(instance, CInt(settings("--port")), CInt(settings("--browser-port")))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0} with {1}", settings("--port"), String.Join(", ", instance.Databases.Keys))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

End Module
