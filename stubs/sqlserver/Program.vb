' Stand-in for SQL Server: the server program. Listens on 127.0.0.1 and serves each TDS client on its own thread.
' Start: SqlServerStandIn.exe [--port 14330] [--database EMPRESA] [--user erp] [--password Demo2026] [--data file] [--fresh]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(ByVal args As String())
        ' The default port is 14330, unlike SQL Server's usual 1433.
        Dim opts As New Dictionary(Of String, String) From {
            {"--port", "14330"}, {"--database", "EMPRESA"}, {"--user", "erp"}, {"--password", "Demo2026"},
            {"--data", Path.Combine(Path.GetTempPath(), "stubs-sqlserver.db")}}
        Dim bFresh As Boolean = False
        Dim i As Integer = 0
        While i < args.Length
            If args(i) = "--fresh" Then
                bFresh = True
            ElseIf opts.ContainsKey(args(i)) AndAlso i + 1 < args.Length Then
                opts(args(i)) = args(i + 1) : i += 1
            Else
                Console.Error.WriteLine("Unknown argument: " & args(i)) : Environment.Exit(2)
            End If
            i += 1
        End While
        TdsServer.User = opts("--user") : TdsServer.Password = opts("--password")
        TdsServer.Database = opts("--database") : TdsServer.DataFile = Path.GetFullPath(opts("--data"))
        If bFresh AndAlso File.Exists(TdsServer.DataFile) Then File.Delete(TdsServer.DataFile)
        SqlSession.CreateDatabase(TdsServer.DataFile)
        Dim oListener As New TcpListener(IPAddress.Loopback, CInt(opts("--port")))
        oListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & opts("--port") & " (database " & TdsServer.Database & ", data " & TdsServer.DataFile & ")")
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim t As New Thread(AddressOf New TdsServer(oClient).Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module
