Imports FirebirdSql.Data.FirebirdClient

''' <summary>
''' A fresh database with table ITEMS on the Firebird 3 server that run-tests.sh starts on loopback.
''' </summary>
Public Class FirebirdDatabaseFixture
    Public Const DataSource As String = "127.0.0.1"
    ''' <summary>
    ''' The fixed path is reused on every run; CreateDatabase below overwrites any file already
    ''' there, so each run of the test class starts from an empty ITEMS table.
    ''' </summary>
    Public Const DatabasePath As String = "/tmp/selvirex-firebird/ITEMS.FDB"
    ''' <summary>
    ''' Both credentials come from the environment and are passed unchanged to the fixture's
    ''' connection and to every Firebird instance the tests build.
    ''' </summary>
    Public Shared ReadOnly User As String = Environment.GetEnvironmentVariable("ISC_USER")
    Public Shared ReadOnly Password As String = Environment.GetEnvironmentVariable("ISC_PASSWORD")

    Public Sub New()
        Dim Builder As New FbConnectionStringBuilder With {.DataSource = DataSource, .Database = DatabasePath, .UserID = User, .Password = Password, .Charset = "UTF8"}
        FbConnection.CreateDatabase(Builder.ToString(), overwrite:=True)
        Using Connection As New FbConnection(Builder.ToString())
            Connection.Open()
            ' The table is created once per test class and shared by all its tests, which run in
            ' no fixed order; this is why each test inserts and counts only rows with a name of
            ' its own.
            Call New FbCommand("CREATE TABLE ITEMS (ID INTEGER, NAME VARCHAR(50))", Connection).ExecuteNonQuery()
        End Using
    End Sub
End Class

''' <summary>
''' Firebird's calls on a real Firebird 3 server. Each test works on rows of its own names.
''' </summary>
Public Class FirebirdTests
    Implements IClassFixture(Of FirebirdDatabaseFixture)

    Private ReadOnly Database As Firebird

    ''' <summary>
    ''' xUnit builds the fixture once per class but a new test-class instance per test, so each test
    ''' gets a fresh Firebird object over the same database.
    ''' </summary>
    Public Sub New(Fixture As FirebirdDatabaseFixture)
        Database = New Firebird(New LogConfig(), FirebirdDatabaseFixture.DataSource, FirebirdDatabaseFixture.DatabasePath, FirebirdDatabaseFixture.User, FirebirdDatabaseFixture.Password)
    End Sub

    Private Function CountOf(Name As String) As Integer
        ' The name is pasted into the SQL, so it only suits the fixed names used here. COUNT(*)
        ' comes back as a Long (see the 3L assertions) and is narrowed to Integer on return.
        Return Database.GetScalarValue($"SELECT COUNT(*) FROM ITEMS WHERE NAME = '{Name}'")
    End Function

    ''' <summary>
    ''' The attachments to the server once the idle pooled connections are gone.
    ''' </summary>
    Private Function OpenAttachments() As Long
        ' Clearing the pools closes idle pooled connections, so the count covers only connections
        ' still held open, plus the one that runs this query.
        FbConnection.ClearAllPools()
        Return Database.GetScalarValue("SELECT COUNT(*) FROM MON$ATTACHMENTS")
    End Function

    <Fact>
    Public Sub ConstructorConnectsWithTheRightPasswordOnlyAndARefusedOneGivesNoResults()
        Assert.True(Database._DBInitialized)
        Dim Builder As New FbConnectionStringBuilder(Database.ConnectionString)
        Assert.Equal(FirebirdDatabaseFixture.DatabasePath, Builder.Database)
        Assert.Equal(FirebirdDatabaseFixture.DataSource, Builder.DataSource)
        Assert.Equal(FirebirdDatabaseFixture.User, Builder.UserID)
        Assert.Equal("ITEMS.FDB", Database.DatabaseName)

        ' The database is given here with a host prefix, yet DatabaseName is still expected to be
        ' ITEMS.FDB. After a refused login, queries are expected to return Nothing instead of
        ' throwing.
        Dim Refused As New Firebird(New LogConfig(), FirebirdDatabaseFixture.DataSource, "127.0.0.1:" & FirebirdDatabaseFixture.DatabasePath, FirebirdDatabaseFixture.User, "wrong")
        Assert.False(Refused._DBInitialized)
        Assert.Equal("ITEMS.FDB", Refused.DatabaseName)
        Assert.Null(Refused.GetScalarValue("SELECT 1 FROM RDB$DATABASE"))
        Assert.Null(Refused.GetDatatable("SELECT 1 FROM RDB$DATABASE"))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryStoresTheRowAndRethrowsAnError()
        Assert.True(Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (1, 'pear')"))
        Assert.Equal(1, CountOf("pear"))
        Assert.ThrowsAny(Of FbException)(Function() Database.ExecuteNonQuery("INSERT INTO NO_SUCH_TABLE VALUES (1)"))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryAndGetDatatableJoinTheCallersTransaction()
        Using Connection = Database.GetConnection()
            Dim Transaction = Connection.BeginTransaction()
            Assert.True(Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (2, 'kiwi')", Transaction))
            Assert.Equal(1, Database.GetDatatable("SELECT * FROM ITEMS WHERE NAME = 'kiwi'", Firebird.TransactionMode.ExternalTransaction, Transaction).Rows.Count)
            ' The row was visible inside the transaction; after the rollback, CountOf on its own
            ' connection must see 0. The committed insert below then makes the count 1, not 2.
            Transaction.Rollback()
            Assert.Equal(0, CountOf("kiwi"))

            Transaction = Connection.BeginTransaction()
            Assert.True(Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (3, 'kiwi')", Transaction))
            Transaction.Commit()
            Assert.Equal(1, CountOf("kiwi"))
        End Using
    End Sub

    <Fact>
    Public Sub GetScalarValueGivesTheValueAndRethrowsAnErrorAfterClosing()
        Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (7, 'plum')")
        ' Equal(Of Object) compares boxed values, so this passes only if the INTEGER column comes
        ' back as an Int32 7.
        Assert.Equal(Of Object)(7, Database.GetScalarValue("SELECT ID FROM ITEMS WHERE NAME = 'plum'"))
        Dim Attachments = OpenAttachments()
        Assert.ThrowsAny(Of FbException)(Function() Database.GetScalarValue("SELECT * FROM NO_SUCH_TABLE"))
        ' An equal attachment count shows that the failing call closed its connection before
        ' rethrowing.
        Assert.Equal(Attachments, OpenAttachments())
    End Sub

    <Fact>
    Public Sub GetDatatableGivesTheRowsAndRethrowsAnErrorAfterClosing()
        Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (4, 'lime')")
        Dim Table = Database.GetDatatable("SELECT ID, NAME FROM ITEMS WHERE NAME = 'lime'")
        Assert.Equal("DDRESULT", Table.TableName)
        ' Single throws unless exactly one 'lime' row exists.
        Assert.Equal(Of Object)(4, Table.Rows.Cast(Of DataRow).Single()("ID"))
        Dim Attachments = OpenAttachments()
        Assert.ThrowsAny(Of FbException)(Function() Database.GetDatatable("SELECT * FROM NO_SUCH_TABLE"))
        Assert.Equal(Attachments, OpenAttachments())
    End Sub

    <Fact>
    Public Sub WithConnectionMethodsFollowTheTransactionMode()
        Using Connection = Database.GetConnection()
            Assert.True(Database.ExecuteNonQueryWithConnection("INSERT INTO ITEMS VALUES (5, 'fig')", Connection))
            Assert.True(Database.ExecuteNonQueryWithConnection("INSERT INTO ITEMS VALUES (6, 'fig')", Connection, Firebird.TransactionMode.NoTransaction))
            ' A count of 2 seen from another connection shows that both the default mode and
            ' NoTransaction leave their rows committed.
            Assert.Equal(2, CountOf("fig"))

            Dim Transaction = Connection.BeginTransaction()
            Assert.True(Database.ExecuteNonQueryWithConnection("INSERT INTO ITEMS VALUES (8, 'fig')", Connection, Firebird.TransactionMode.ExternalTransaction, Transaction))
            ' Inside the external transaction, the uncommitted id 8 row raises the count to 3;
            ' after the rollback below it is back to 2.
            Assert.Equal(Of Object)(3L, Database.GetScalarValueWithConnection("SELECT COUNT(*) FROM ITEMS WHERE NAME = 'fig'", Connection, Firebird.TransactionMode.ExternalTransaction, Transaction))
            Assert.Equal(3, Database.GetDatatableWithConnection("SELECT * FROM ITEMS WHERE NAME = 'fig'", Connection, Firebird.TransactionMode.ExternalTransaction, Transaction).Rows.Count)
            Transaction.Rollback()
            Assert.Equal(Of Object)(2L, Database.GetScalarValueWithConnection("SELECT COUNT(*) FROM ITEMS WHERE NAME = 'fig'", Connection))
            Assert.Equal(2, Database.GetDatatableWithConnection("SELECT * FROM ITEMS WHERE NAME = 'fig'", Connection, Firebird.TransactionMode.WithTransaction).Rows.Count)
        End Using
        ' A Nothing connection is expected to give False or Nothing rather than an exception.
        Assert.False(Database.ExecuteNonQueryWithConnection("INSERT INTO ITEMS VALUES (9, 'fig')", Nothing))
        Assert.Null(Database.GetScalarValueWithConnection("SELECT 1 FROM RDB$DATABASE", Nothing))
        Assert.Null(Database.GetDatatableWithConnection("SELECT 1 FROM RDB$DATABASE", Nothing))
    End Sub
End Class
