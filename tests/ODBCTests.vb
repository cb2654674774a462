Imports System.Data.Odbc
Imports System.IO

''' <summary>
''' Writes DSN SelviRexTest, on a SQLite database file of its own, into the odbc.ini that
''' run-tests.sh points unixODBC at (ODBCINI), with table ITEMS in it.
''' </summary>
Public Class OdbcDataSourceFixture
    Public Const Dsn As String = "SelviRexTest"

    Public Sub New()
        ' ODBCINI must name the odbc.ini file, and the database file is placed in the same
        ' directory.
        Dim IniFile = Environment.GetEnvironmentVariable("ODBCINI")
        Dim DatabaseFile = Path.Combine(Path.GetDirectoryName(IniFile), "items.db")
        ' Deleting the old file first gives an empty ITEMS table on each run; File.Delete does
        ' nothing when the file is absent.
        File.Delete(DatabaseFile)
        ' The ini is overwritten with this one DSN section, which names the SQLite3 driver and the
        ' file.
        File.WriteAllText(IniFile, $"[{Dsn}]{vbLf}Driver = SQLite3{vbLf}Database = {DatabaseFile}{vbLf}")
        Using Connection As New OdbcConnection($"DSN={Dsn}")
            Connection.Open()
            ' Creating the table through the DSN also shows that the DSN resolves before any test
            ' runs.
            Call New OdbcCommand("CREATE TABLE ITEMS (ID INTEGER, NAME VARCHAR(50))", Connection).ExecuteNonQuery()
        End Using
    End Sub
End Class

''' <summary>
''' ODBC's calls through unixODBC and the SQLite3 driver. Each test works on rows of its own names.
''' </summary>
Public Class ODBCTests
    Implements IClassFixture(Of OdbcDataSourceFixture)

    ''' <summary>
    ''' xUnit builds the fixture once for the class but a new ODBCTests for each test, so rows
    ''' persist from test to test, and each test therefore uses names of its own.
    ''' </summary>
    Private ReadOnly Database As ODBC

    Public Sub New(Fixture As OdbcDataSourceFixture)
        ' Asking for the fixture makes xUnit create the DSN before any ODBC instance connects to
        ' it.
        Database = New ODBC(New LogConfig(), OdbcDataSourceFixture.Dsn, "app", "pw")
    End Sub

    <Fact>
    Public Sub ConstructorConnectsToTheDsnAndIsBuiltForAnUnknownOneThatGivesNoResults()
        Assert.NotNull(Database.GetConnection())
        ' GetConnectionString joins DSN, UID and PWD with semicolons and no trailing one.
        Assert.Equal(Of Object)("DSN=Sales;UID=app;PWD=pw", Database.GetConnectionString("Sales", "app", "pw"))
        ' An unknown DSN still yields an object, and each call on it reports failure with Nothing
        ' or False rather than an exception.
        Dim Unknown As New ODBC(New LogConfig(), "NoSuchDsn", "app", "pw")
        Assert.Null(Unknown.GetConnection())
        Assert.False(Unknown.ExecuteNonQuery("DELETE FROM ITEMS"))
        Assert.Null(Unknown.GetScalarValue("SELECT 1"))
        Assert.Null(Unknown.GetDatatable("SELECT 1"))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryTellsWhetherRowsChanged()
        Assert.True(Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (1, 'pear')"))
        ' The result tells whether rows changed, not whether the statement ran: an UPDATE that
        ' matches no row gives False.
        Assert.False(Database.ExecuteNonQuery("UPDATE ITEMS SET ID = 2 WHERE NAME = 'no such name'"))
    End Sub

    <Fact>
    Public Sub GetScalarValueGivesTheValue()
        Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (7, 'plum')")
        Assert.Equal(Of Object)(7, Database.GetScalarValue("SELECT ID FROM ITEMS WHERE NAME = 'plum'"))
    End Sub

    <Fact>
    Public Sub GetDatatableGivesTheRowsAndRethrowsABadQuery()
        Database.ExecuteNonQuery("INSERT INTO ITEMS VALUES (4, 'lime')")
        Dim Table = Database.GetDatatable("SELECT ID, NAME FROM ITEMS WHERE NAME = 'lime'")
        Assert.Equal("DDRESULT", Table.TableName)
        Assert.Equal(Of Object)(4, Table.Rows.Cast(Of DataRow).Single()("ID"))
        ' GetDatatable lets the OdbcException reach the caller.
        Assert.ThrowsAny(Of OdbcException)(Function() Database.GetDatatable("SELECT * FROM NO_SUCH_TABLE"))
    End Sub

    <Fact>
    Public Sub WithConnectionMethodsUseTheCallersConnection()
        Using Connection = Database.GetConnection()
            ' The WithConnection variants return Object, here the number of affected rows, 1,
            ' rather than a Boolean.
            Assert.Equal(Of Object)(1, Database.ExecuteNonQueryWithConnection("INSERT INTO ITEMS VALUES (5, 'fig')", Connection))
            Assert.Equal(Of Object)(5, Database.GetScalarValueWithConnection("SELECT ID FROM ITEMS WHERE NAME = 'fig'", Connection))
            Assert.Equal(1, Database.GetDatatableWithConnection("SELECT * FROM ITEMS WHERE NAME = 'fig'", Connection).Rows.Count)
        End Using
        ' With Nothing as the connection, each variant gives Nothing.
        Assert.Null(Database.ExecuteNonQueryWithConnection("INSERT INTO ITEMS VALUES (6, 'fig')", Nothing))
        Assert.Null(Database.GetScalarValueWithConnection("SELECT 1", Nothing))
        Assert.Null(Database.GetDatatableWithConnection("SELECT 1", Nothing))
    End Sub
End Class
