Imports System.Data.SqlClient

''' <summary>
''' Calls that need no server: connection strings, the password cipher, closed ports and the table cache.
''' </summary>
Public Class NoServerTests
    ' Port 1 on loopback is closed, so every connection there is refused at once.
    Private Const ClosedServer As String = "127.0.0.1,1"

    <Fact>
    Public Sub EncryptThenDecryptConnectionStringHidesAndRestoresThePassword()
        Dim Plain = "Server=db1;Database=Sales;User Id=app;Password=secret"
        Dim Encrypted = MSSQLServer.EncryptConnectionString(Plain)
        ' Reading the encrypted string back through SqlConnectionStringBuilder shows that it is
        ' still a valid connection string in which only the Password value changed.
        Dim Builder As New SqlConnectionStringBuilder(Encrypted)
        Assert.NotEqual("secret", Builder.Password)
        Assert.DoesNotContain("secret", Encrypted)
        Assert.Equal("db1", Builder.DataSource)
        Assert.Equal("Sales", Builder.InitialCatalog)
        Assert.Equal("app", Builder.UserID)
        ' Decrypting gives back the original password, so the two calls undo each other.
        Assert.Equal("secret", New SqlConnectionStringBuilder(MSSQLServer.DecryptConnectionString(Encrypted)).Password)
    End Sub

    <Fact>
    Public Sub MSSQLServerFromPartsKeepsAValueWithASemicolonAsOneKey()
        ' The password holds ';' and '=', which would split into extra keys if pasted into the
        ' text as it stands; reading back the whole value shows that the constructor quotes it as
        ' one key.
        Dim Database As New MSSQLServer(New LogConfig(), ClosedServer, "Sales", "app", "pa;ss=word", 1)
        Dim Builder As New SqlConnectionStringBuilder(Database.CurrentSQLConnectionString)
        Assert.Equal("pa;ss=word", Builder.Password)
        Assert.Equal("app", Builder.UserID)
        Assert.Equal("Sales", Builder.InitialCatalog)
        Assert.Equal(ClosedServer, Builder.DataSource)
    End Sub

    <Fact>
    Public Sub MSSQLServerWithNoServerIsBuiltButNotInitialized()
        ' With the port closed and Connect Timeout=2, construction finishes quickly and reports
        ' the failure through DBInitialized instead of throwing.
        Dim Database As New MSSQLServer(New LogConfig(), $"Server={ClosedServer};Database=Sales;User Id=app;Password=pw;Connect Timeout=2")
        Assert.False(Database.DBInitialized)
    End Sub

    <Fact>
    Public Sub OracleConnectionStringHoldsHostServiceUserAndPassword()
        ' GetConnectionString is called on the type itself and takes host, service name, user and
        ' password in that order.
        Dim ConnectionString = Database.Oracle.GetConnectionString("db1", "ORCL", "app", "pw")
        Assert.Contains("(HOST=db1)", ConnectionString)
        Assert.Contains("(SERVICE_NAME=ORCL)", ConnectionString)
        Assert.Contains("User Id=app;", ConnectionString)
        Assert.Contains("Password=pw;", ConnectionString)
    End Sub

    <Fact>
    Public Sub OracleWithNoServerFailsInEachCallsOwnWay()
        ' Port 1 on loopback refuses the connection, and Connection Timeout=3 bounds any wait.
        Dim ConnectionString = "Data Source=(DESCRIPTION=(ADDRESS=(PROTOCOL=TCP)(HOST=127.0.0.1)(PORT=1))(CONNECT_DATA=(SERVICE_NAME=ORCL)));User Id=app;Password=pw;Connection Timeout=3"
        Dim Database As New Database.Oracle(New LogConfig(), ConnectionString)
        Assert.False(Database.DBInitialized)
        ' GetDatatable gives Nothing and NewExecutenonQuery gives False, while NewExecuteScalar
        ' throws.
        Assert.Null(Database.GetDatatable("SELECT 1 FROM DUAL"))
        Assert.False(Database.NewExecutenonQuery("DELETE FROM T"))
        Assert.ThrowsAny(Of Exception)(Function() Database.NewExecuteScalar("SELECT 1 FROM DUAL"))
    End Sub

    <Fact>
    Public Sub TableCacheGivesBackASavedTableWhateverTheLetterCase()
        Dim Cache As New TableCache()
        Dim Table As New DataTable("DDRESULT")
        Cache.SaveTable("SELECT * FROM Customers", Table)
        ' The lookup ignores the letter case of the query text and returns the very DataTable that
        ' was saved, not a copy.
        Assert.Same(Table, Cache.Get("select * from customers"))
        Assert.Null(Cache.Get("SELECT * FROM Orders"))
    End Sub
End Class
