' Stand-in for SQL Server, which can't be had here. It listens on 127.0.0.1, speaks the part of TDS
' that System.Data.SqlClient uses for this library's calls, and hands every login and statement to a
' PostgreSQL server through Npgsql. PostgreSQL does the work; the stand-in only translates.
'
' Settings (argument first, then environment variable, then default):
'   listening port      argument 1, SQLSTANDIN_PORT    default 14330
'   PostgreSQL host     argument 2, SQLSTANDIN_PGHOST  default 127.0.0.1
'   PostgreSQL port     argument 3, SQLSTANDIN_PGPORT  default 5432
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Setting(Args As String(), Index As Integer, Name As String, DefaultValue As String) As String
        If Args.Length > Index Then Return Args(Index)
        Return If(Environment.GetEnvironmentVariable(Name), DefaultValue)
    End Function

    Sub Main(Args As String())
        Dim Port = Integer.Parse(Setting(Args, 0, "SQLSTANDIN_PORT", "14330"))
        Dim PgHost = Setting(Args, 1, "SQLSTANDIN_PGHOST", "127.0.0.1")
        Dim PgPort = Integer.Parse(Setting(Args, 2, "SQLSTANDIN_PGPORT", "5432"))

        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{Port}, PostgreSQL at {PgHost}:{PgPort}")
        Do
            Dim Client = Listener.AcceptTcpClient()
            Dim Session As New TdsSession(Client, PgHost, PgPort)
            Dim Worker As New Thread(AddressOf Session.Run) With {.IsBackground = True}
            Worker.Start()
        Loop
    End Sub
End Module
