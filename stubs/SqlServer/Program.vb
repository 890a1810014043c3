' Part of the SQL Server stand-in for the project's tests and example (not a real SQL Server).
' mono SqlServer.exe <port> <database file> <sql file> [<sql file> ...]
' Takes the port, creates the SQLite database file afresh, runs the SQL files in order (the
' schema first, then data), prints "listening on 127.0.0.1:<port>" and serves TDS clients (one
' thread each) until it is killed.

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: mono SqlServer.exe <port> <database file> <sql file> [<sql file> ...]")
            Return 2
        End If
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim port As Integer = Integer.Parse(args(0))

        ' The port first: a second instance on a busy port must not delete the first one's database.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()

        Dim engine As New SqlEngine(args(1))
        Try
            For i As Integer = 2 To args.Length - 1
                engine.LoadFile(args(i))
            Next
        Catch ex As SqlFailure
            Console.Error.WriteLine("loading failed: " & ex.Message)
            Return 1
        End Try

        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim session As New TdsSession(client, engine)
            Dim thread As New Thread(AddressOf session.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Function
End Module
