Imports System.Data.SqlClient
Imports System.IO

' A test reads the log, which every New LogConfig() in another class would set up afresh.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' MSSQLServer's calls through the SQL Server stand-in (stubs/SqlServer), which run-tests.sh starts on
''' 127.0.0.1,14330 in front of PostgreSQL.
''' </summary>
Public Class MSSQLServerTests
    ''' <summary>
    ''' Host and port in the "host,port" form SqlClient uses; the connection strings below and the
    ''' constructor that takes server, database, user and password separately all build on it.
    ''' </summary>
    Private Const Server As String = "127.0.0.1,14330"
    Private Const ConnectionString As String = "Server=" & Server & ";Database=selvirex;User Id=selvirex;Password=selvirex;Connect Timeout=10"
    ''' <summary>
    ''' The database name is the only difference, so the WithConnection test can show that its table
    ''' cannot be reached through the default connection string.
    ''' </summary>
    Private Const OtherConnectionString As String = "Server=" & Server & ";Database=selvirex_other;User Id=selvirex;Password=selvirex;Connect Timeout=10"

    ''' <summary>
    ''' xUnit makes a new class instance for each Fact, so every test gets a fresh MSSQLServer and
    ''' passes through the constructor below.
    ''' </summary>
    Private ReadOnly Database As MSSQLServer

    Public Sub New()
        Database = New MSSQLServer(New LogConfig(), ConnectionString)
        ' Dropping and recreating ITEMS before every test leaves it empty, so counts such as 1L
        ' come only from that test's own inserts; the Assert also stops the test at once if the
        ' server cannot be reached.
        Assert.True(Database.ExecuteNonQuery("DROP TABLE IF EXISTS ITEMS; CREATE TABLE ITEMS (ID INTEGER, NAME VARCHAR(50), PRICE NUMERIC(14,2))"))
    End Sub

    ''' <summary>
    ''' Counts through the instance's default connection, outside any transaction, so the
    ''' transaction tests use it to see only rows that are committed; Name goes inside single quotes
    ''' in the SQL text.
    ''' </summary>
    Private Function CountOf(Name As String) As Long
        Return Database.GetScalarValue($"SELECT COUNT(*) FROM ITEMS WHERE NAME = '{Name}'")
    End Function

    <Fact>
    Public Sub ConstructorsConnectWithTheRightPasswordOnlyAlsoWhenItIsEncrypted()
        Assert.True(Database.DBInitialized)
        ' The five-argument constructor builds its own connection string from the parts, and
        ' DBInitialized tells whether connecting worked, so a wrong password gives False instead
        ' of an exception.
        Assert.True(New MSSQLServer(New LogConfig(), Server, "selvirex", "selvirex", "selvirex").DBInitialized)
        Assert.False(New MSSQLServer(New LogConfig(), Server, "selvirex", "selvirex", "wrong").DBInitialized)

        ' The constructor must take the encrypted form and still connect, which the insert and
        ' count through this instance then prove.
        Dim Encrypted As New MSSQLServer(New LogConfig(), MSSQLServer.EncryptConnectionString(ConnectionString))
        Assert.True(Encrypted.DBInitialized)
        Assert.True(Encrypted.ExecuteNonQuery("INSERT INTO ITEMS VALUES (1, 'secret', 1)"))
        Assert.Equal(1L, Encrypted.GetScalarValue("SELECT COUNT(*) FROM ITEMS WHERE NAME = 'secret'"))
    End Sub

    <Fact>
    Public Sub GetDatatableGivesTheRowsAndRethrowsABadQuery()
        ' 3000000000.25 is above Int32's range and has a fraction, so reading it back checks that
        ' NUMERIC(14,2) arrives as an exact Decimal; row 2 stores NULLs to check that they arrive
        ' as DBNull.Value.
        Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (1, 'apple', 3000000000.25), (2, NULL, NULL)")
        Dim Table = Database.GetDatatable("SELECT ID, NAME, PRICE FROM ITEMS ORDER BY ID")
        Assert.Equal("DDRESULT", Table.TableName)
        Assert.Equal(2, Table.Rows.Count)
        ' Assert.Equal(Of Object) compares boxed values, so the column type matters too: ID must
        ' come back as the Integer 1, not as a Long or Decimal.
        Assert.Equal(Of Object)(1, Table.Rows(0)("ID"))
        Assert.Equal(Of Object)("apple", Table.Rows(0)("NAME"))
        Assert.Equal(Of Object)(3000000000.25D, Table.Rows(0)("PRICE"))
        Assert.Equal(Of Object)(DBNull.Value, Table.Rows(1)("NAME"))
        ' The overload with an extra Integer argument gives the same two rows.
        Assert.Equal(2, Database.GetDatatable("SELECT * FROM ITEMS", 5).Rows.Count)
        ' GetDatatable lets the SqlException reach the caller, while ExecuteNonQuery and
        ' GetScalarValue report a failure with False or Nothing.
        Assert.ThrowsAny(Of SqlException)(Function() Database.GetDatatable("SELECT * FROM NO_SUCH_TABLE"))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryStoresTheRowOrGivesFalse()
        Assert.True(Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (1, 'pear', 2)"))
        Assert.Equal(1L, CountOf("pear"))
        ' A failing statement gives False rather than an exception, through the overload with the
        ' extra Integer argument as well.
        Assert.False(Database.ExecuteNonQuery("INSERT INTO NO_SUCH_TABLE VALUES (1)", 5))
    End Sub

    <Fact>
    Public Sub GetScalarValueGivesTheValueOrNothing()
        Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (7, 'plum', 3)")
        Assert.Equal(7, Database.GetScalarValue("SELECT ID FROM ITEMS WHERE NAME = 'plum'", 5))
        ' A failing query gives Nothing rather than an exception.
        Assert.Null(Database.GetScalarValue("SELECT ID FROM NO_SUCH_TABLE"))
    End Sub

    <Fact>
    Public Sub WithConnectionMethodsUseTheOtherConnectionString()
        ' The WithConnection variants use the connection string passed with each call instead of
        ' the instance's own, so this schema is created in the other database.
        Assert.True(Database.ExecuteNonQueryWithConnection("DROP TABLE IF EXISTS OTHER_ITEMS; CREATE TABLE OTHER_ITEMS (NAME VARCHAR(50))", OtherConnectionString))
        Assert.True(Database.ExecuteNonQueryWithConnection("INSERT INTO OTHER_ITEMS VALUES ('fig')", OtherConnectionString))
        Assert.Equal(1L, Database.GetScalarValueWithConnection("SELECT COUNT(*) FROM OTHER_ITEMS", OtherConnectionString))
        Assert.Equal(Of Object)("fig", Database.GetDatatableWithConnection("SELECT NAME FROM OTHER_ITEMS", OtherConnectionString).Rows(0)("NAME"))
        ' Through the default connection OTHER_ITEMS does not exist, so the failed query gives
        ' Nothing, which shows that the rows above went only to the other database.
        Assert.Null(Database.GetScalarValue("SELECT COUNT(*) FROM OTHER_ITEMS"))
    End Sub

    <Fact>
    Public Sub WithConnectionObjectMethodsFollowTheTransactionMode()
        ' The caller owns the connection GetConnection returns: the Using block disposes it, and
        ' each call below reuses it instead of opening its own.
        Using Connection = Database.GetConnection()
            Assert.True(Database.ExecuteNonQueryWithConnectionObject("INSERT INTO ITEMS VALUES (1, 'none', 1)", Connection, MSSQLServer.TransactionMode.NoTransaction))
            ' With no mode argument the row can be counted from another connection right after the
            ' call, so it is committed before the call returns.
            Assert.True(Database.ExecuteNonQueryWithConnectionObject("INSERT INTO ITEMS VALUES (2, 'internal', 1)", Connection))
            Assert.Equal(1L, CountOf("none"))
            Assert.Equal(1L, CountOf("internal"))

            ' SqlClient refuses commands on a connection with a pending local transaction unless
            ' the command is enlisted in it, which is why ExternalTransaction mode takes the
            ' transaction as well.
            Dim Transaction = Connection.BeginTransaction()
            Assert.True(Database.ExecuteNonQueryWithConnectionObject("INSERT INTO ITEMS VALUES (3, 'external', 1)", Connection, MSSQLServer.TransactionMode.ExternalTransaction, Transaction))
            Assert.Equal(1L, Database.GetScalarValueWithConnectionObject("SELECT COUNT(*) FROM ITEMS WHERE NAME = 'external'", Connection, MSSQLServer.TransactionMode.ExternalTransaction, Transaction))
            ' Three rows: the two committed above plus the uncommitted 'external' row, which is
            ' visible inside its own transaction.
            Assert.Equal(3, Database.GetDatatableWithConnectionObject("SELECT * FROM ITEMS", Connection, MSSQLServer.TransactionMode.ExternalTransaction, Transaction).Rows.Count)
            ' CountOf works outside this transaction, so the uncommitted row is not counted there.
            Assert.Equal(0L, CountOf("external"))
            Transaction.Rollback()
            ' After Rollback the connection has no pending transaction, so NoTransaction works
            ' again, and the 'external' row is gone.
            Assert.Equal(0L, Database.GetScalarValueWithConnectionObject("SELECT COUNT(*) FROM ITEMS WHERE NAME = 'external'", Connection, MSSQLServer.TransactionMode.NoTransaction))
            Assert.Equal(2, Database.GetDatatableWithConnectionObject("SELECT * FROM ITEMS", Connection).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CallersTransactionSeesItsRowUntilRollback()
        Using Connection = Database.GetConnection()
            Dim Transaction = Connection.BeginTransaction()
            ' The overloads that take a SqlTransaction run inside it, so the next two calls see
            ' the inserted row before any commit.
            Assert.True(Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (1, 'kiwi', 1)", Transaction))
            Assert.Equal(1L, Database.GetScalarValue("SELECT COUNT(*) FROM ITEMS WHERE NAME = 'kiwi'", Transaction))
            Assert.Equal(1, Database.GetDatatable("SELECT * FROM ITEMS WHERE NAME = 'kiwi'", Transaction).Rows.Count)
            Transaction.Rollback()
        End Using
        ' Once rolled back and disposed, the row never reached the table.
        Assert.Equal(0L, CountOf("kiwi"))
    End Sub

    <Fact>
    Public Async Function AsyncMethodsGiveTheirResults() As Task
        Assert.True(Await Database.ExecuteNonQueryAsync("INSERT INTO ITEMS VALUES (4, 'lime', 1)"))
        Assert.Equal(4, Await Database.GetScalarValueAsync("SELECT ID FROM ITEMS WHERE NAME = 'lime'"))
        Assert.Equal(1, (Await Database.GetDatatableAsync("SELECT * FROM ITEMS")).Rows.Count)
    End Function

    <Fact>
    Public Sub NewExecuteNonQueryAsyncRunsTheCommandToItsEnd()
        ' An in-memory NLog target collects every log line, so the test can tell when the
        ' background work has finished.
        Dim Log As New NLog.Targets.MemoryTarget("memory")
        NLog.LogManager.Configuration.AddRuleForAllLevels(Log)
        NLog.LogManager.ReconfigExistingLoggers()
        ' The call is not awaited; the only sign that it has completed is the log line checked
        ' below.
        Database.NewExecuteNonQueryAsync("INSERT INTO ITEMS VALUES (5, 'date', 1)")
        Dim Deadline = DateTime.Now.AddSeconds(10)
        ' Checks every 100 ms for up to 10 seconds; ToArray takes a snapshot, so the log can keep
        ' growing while it is searched.
        While Not Log.Logs.ToArray().Any(Function(Line) Line.Contains("Finished executing Async database operation")) AndAlso DateTime.Now < Deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.Contains(Log.Logs.ToArray(), Function(Line) Line.Contains("Finished executing Async database operation"))
        ' The count is taken only after the finish line is logged, so it sees the completed
        ' insert.
        Assert.Equal(1L, CountOf("date"))
    End Sub

    <Fact>
    Public Sub ConnectionStringForIdFollowsTheProviderRow()
        ' The schema file is read from the test assembly's output directory.
        Dim Schema = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "TBDD_CONNECTION.sql"))
        Assert.True(Database.ExecuteNonQuery("DROP TABLE IF EXISTS TBDD_CONNECTION"))
        Assert.True(Database.ExecuteNonQuery(Schema))
        Assert.True(Database.ExecuteNonQuery("INSERT INTO TBDD_CONNECTION (GUID, SQL_PROVIDER, SERVER, DATENBANK, USERNAME, PASSWORD, BEMERKUNG) VALUES " &
            "(1, 'ms-sql', 'db1', 'Sales', 'app', 'pw', ''), (2, 'MS-SQL', 'db1', 'Sales', 'WINAUTH', 'pw', NULL), " &
            "(3, 'ORACLE', 'ora1', 'ORCL', 'app', 'pw', 'without tnsnames'), (4, 'ORACLE', 'ORA_ALIAS', 'ORCL', 'app', 'pw', ''), " &
            "(5, 'DB2', 'db2', 'Sales', 'app', 'pw', '')"))
        ' The provider is matched regardless of letter case ('ms-sql' and 'MS-SQL'), and the user
        ' WINAUTH gives Trusted_Connection with no user or password.
        Assert.Equal(Of Object)("Server=db1;Database=Sales;User Id=app;Password=pw;", Database.Get_ConnectionStringforID(1))
        Assert.Equal(Of Object)("Server=db1;Database=Sales;Trusted_Connection=True;", Database.Get_ConnectionStringforID(2))
        ' For ORACLE, the BEMERKUNG text 'without tnsnames' gives a full descriptor with SERVER as
        ' host, DATENBANK as service name and port 1521; otherwise SERVER is used as a Data Source
        ' alias, as in row 4.
        Assert.Equal(Of Object)("Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=ora1)(PORT=1521)))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME=ORCL)));User Id=app;Password=pw;", Database.Get_ConnectionStringforID(3))
        Assert.Equal(Of Object)("Data Source=ORA_ALIAS;Persist Security Info=True;User Id=app;Password=pw;Unicode=True", Database.Get_ConnectionStringforID(4))
        ' An unhandled provider (DB2) and a GUID with no row (99) both give the empty string.
        Assert.Equal(Of Object)("", Database.Get_ConnectionStringforID(5))
        Assert.Equal(Of Object)("", Database.Get_ConnectionStringforID(99))
    End Sub

    <Fact>
    Public Sub WorksThroughIDatabase()
        Dim Common As IDatabase = Database
        Assert.True(Common.ExecuteNonQuery("INSERT INTO ITEMS VALUES (6, 'melon', 1)"))
        Assert.Equal(6, Common.GetScalarValue("SELECT ID FROM ITEMS WHERE NAME = 'melon'"))
        Assert.Equal(1, Common.GetDatatable("SELECT * FROM ITEMS").Rows.Count)
    End Sub

    <Fact>
    Public Sub StoredProcedureGivesItsOutputParameter()
        ' dbo.GetNextId returns Seed + 1 through its OUT parameter NextId.
        Assert.True(Database.ExecuteNonQuery("CREATE SCHEMA IF NOT EXISTS dbo; CREATE OR REPLACE FUNCTION dbo.GetNextId(Seed INTEGER, OUT NextId INTEGER) AS 'SELECT Seed + 1' LANGUAGE sql"))
        ' The command is built without a connection; the overload taking a SqlCommand runs it and
        ' returns the named parameter's value, 41 + 1 = 42.
        Dim Command As New SqlCommand("dbo.GetNextId")
        Command.Parameters.AddWithValue("@Seed", 41)
        Command.Parameters.Add("@NextId", SqlDbType.Int)
        Assert.Equal(Of Object)(42, Database.GetScalarValue(Command, "@NextId"))
        ' The same command object runs again with a new value: 9 gives 10.
        Command.Parameters("@Seed").Value = 9
        Assert.Equal(Of Object)(10, Database.GetScalarValue(Command, "@NextId", 5))
        ' A parameter name the command lacks gives Nothing.
        Assert.Null(Database.GetScalarValue(Command, "@NoSuchParameter"))
    End Sub
End Class
