' Stands in for SQL Server, the system's database server (the childcare-management system's
' CorporateV10 database). A TDS listener on 127.0.0.1 that answers what Mono's
' System.Data.SqlClient sends and does the work in PostgreSQL (see README.md and sql/00_core.sql).
' Usage: dotnet SqlServerStandIn.dll [port] [database]
'   port      TCP port on 127.0.0.1 (default 14330)
'   database  PostgreSQL database to use (default: the login's Initial Catalog, lower-cased)
' The PostgreSQL server and role come from STANDIN_PG (an Npgsql connection string without Database),
' default "Host=127.0.0.1;Port=5432;Username=standin;Password=standin".
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Public PgBase As String
    Public PgDatabase As String

    Private ReadOnly LogLock As New Object()

    Function Main(args As String()) As Integer
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 14330)
        PgDatabase = If(args.Length > 1 AndAlso args(1) <> "", args(1), Nothing)
        PgBase = Environment.GetEnvironmentVariable("STANDIN_PG")
        If String.IsNullOrEmpty(PgBase) Then PgBase = "Host=127.0.0.1;Port=5432;Username=standin;Password=standin"
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Log($"listening on 127.0.0.1:{port}, database {If(PgDatabase, "(login catalog)")}")
        Dim nextSpid As Integer = 50
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim spid As Integer = Interlocked.Increment(nextSpid)
            Dim t As New Thread(Sub()
                                    Dim session As New TdsSession(client, spid)
                                    session.Run()
                                End Sub)
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    Sub Log(msg As String)
        SyncLock LogLock
            Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {msg}")
        End SyncLock
    End Sub
End Module
