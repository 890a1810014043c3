''' <summary>
''' Starts the SQL Server stand-in of stubs/SqlServer on a free port of 127.0.0.1 with a fresh
''' database (schema and the test rows of TestData.sql), once for the whole run, and hands its
''' connection string to the tests.
''' </summary>
Public Class SqlStandIn
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly ConnectionString As String
    Private ReadOnly Server As Process

    Public Sub New()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim exe As String = Path.Combine(Root, "stubs", "SqlServer", "bin", "Debug", "net48", "SqlServer.exe")
        Dim args As String = String.Format("""{0}"" {1} ""{2}"" ""{3}"" ""{4}""", exe, port,
            Path.Combine(Path.GetTempPath(), "KommAuspraegung_tests_" & port & ".db"),
            Path.Combine(Root, "src", "db", "Schema.sql"),
            Path.Combine(Root, "tests", "KommAuspraegung.Tests", "TestData.sql"))
        ' Runs the net48 executable through mono, with stdout redirected so readiness can be
        ' detected.
        Dim info As New ProcessStartInfo("mono", args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Server = Process.Start(info)
        ' Blocks until a line starting with "listening" appears; end of output before that yields
        ' Nothing and aborts construction.
        Dim line As String = Server.StandardOutput.ReadLine()
        Do While line IsNot Nothing AndAlso Not line.StartsWith("listening")
            line = Server.StandardOutput.ReadLine()
        Loop
        If line Is Nothing Then Throw New InvalidOperationException("SQL Server stand-in did not start")
        ' SQL Server connection strings separate host and port with a comma.
        ConnectionString = "data source=127.0.0.1," & port & ";initial catalog=ThemenManagement;user id=sa;password=test"
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries until a directory containing src/db/Schema.sql is found.
        Do Until File.Exists(Path.Combine(dir, "src", "db", "Schema.sql"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Skips Kill when the process is already gone, since Kill throws on an exited process.
        If Not Server.HasExited Then Server.Kill()
    End Sub
End Class

''' <summary>
''' Test classes in collection "db" share one SqlStandIn instance for the run.
''' </summary>
<CollectionDefinition("db")>
Public Class DbCollection
    Implements ICollectionFixture(Of SqlStandIn)
End Class
