' Runs SQL against an Oracle database through the managed client, opening a fresh connection for
' every call from CurrentOracleConnectionString. Either constructor stores the timeout and
' connection string, then sets DBInitialized from a test open that never throws. Each command gets
' _Timeout as its command timeout in seconds. Each method handles failure its own way:
' GetDatatable returns Nothing, NewExecutenonQuery returns False and NewExecuteScalar logs and
' rethrows.
Imports Oracle.ManagedDataAccess.Client
Imports SelviRex.Modules.Logging

Public Class Oracle
    Public DBInitialized As Boolean = False

    ''' <summary>
    ''' Public and read on every call, so changing it redirects later queries, while DBInitialized
    ''' keeps the result of the constructor's test.
    ''' </summary>
    Public CurrentOracleConnectionString As String = ""
    Private _Timeout As Integer
    Private _Logger As Logger

    Public Sub New(ByVal LogConfig As LogConfig, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = Constants.DEFAULT_TIMEOUT)
        _Timeout = Timeout
        _Logger = LogConfig.GetLogger()
        CurrentOracleConnectionString = ConnectionString
        DBInitialized = TestCanConnect(CurrentOracleConnectionString)
    End Sub

    Public Sub New(ByVal LogConfig As LogConfig, ByVal Server As String, ByVal Database As String, ByVal UserId As String, ByVal Password As String, Optional ByVal Timeout As Integer = Constants.DEFAULT_TIMEOUT)
        _Timeout = Timeout
        _Logger = LogConfig.GetLogger()
        CurrentOracleConnectionString = GetConnectionString(Server, Database, UserId, Password)
        DBInitialized = TestCanConnect(CurrentOracleConnectionString)
    End Sub

    ''' <summary>
    ''' Any failure to open is logged and turned into False, so an unreachable server never makes
    ''' the constructor's connection test throw.
    ''' </summary>
    Private Function TestCanConnect(ByVal ConnectionString As String) As Boolean
        Try
            Dim TestConnection As New OracleConnection
            TestConnection.ConnectionString = ConnectionString
            TestConnection.Open()
            TestConnection.Close()
            Return True
        Catch ex As Exception
            _Logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shared, so a string can be built without an instance. The host goes into a TCP address on
    ''' fixed port 1521, and Database is used as the SERVICE_NAME.
    ''' </summary>
    Public Shared Function GetConnectionString(ByVal Server As String, ByVal Database As String, ByVal UserId As String, ByVal Password As String) As String
        Return String.Format("Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST={0})(PORT=1521)))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME={1})));User Id={2};Password={3};", Server, Database, UserId, Password)
    End Function

    ''' <summary>
    ''' Returns the filled table, or Nothing after logging the error and the SQL at debug level;
    ''' callers must check for Nothing.
    ''' </summary>
    Public Function GetDatatable(ByVal sqlcommand As String) As DataTable
        Try
            ' The Using block also closes the connection when the query fails.
            Using myOracleConnection As New OracleConnection
                myOracleConnection.ConnectionString = CurrentOracleConnectionString
                myOracleConnection.Open()
                Dim myOracleCommand As OracleCommand = myOracleConnection.CreateCommand()
                myOracleCommand.CommandText = sqlcommand
                myOracleCommand.CommandTimeout = _Timeout
                Dim myadapter As New OracleDataAdapter(myOracleCommand)
                Dim mydatatable As New DataTable
                myadapter.Fill(mydatatable)
                myOracleConnection.Close()
                Return mydatatable
            End Using
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Debug("sqlcommand: " + sqlcommand)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' True only when the statement ran without error. The row count is discarded, so a statement
    ''' affecting zero rows still gives True.
    ''' </summary>
    Public Function NewExecutenonQuery(ByVal executeStatement As String) As Boolean
        Try
            Using myOracleConnection As New OracleConnection
                myOracleConnection.ConnectionString = CurrentOracleConnectionString
                myOracleConnection.Open()
                Dim executecommand As OracleCommand = myOracleConnection.CreateCommand()

                executecommand.CommandText = executeStatement
                executecommand.CommandTimeout = _Timeout

                executecommand.ExecuteNonQuery()

                executecommand.Dispose()
                myOracleConnection.Close()
                Return True
            End Using
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Debug("executeStatement: " + executeStatement)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other two methods, this one rethrows after logging. It returns the first column
    ''' of the first row as an Object.
    ''' </summary>
    Public Function NewExecuteScalar(ByVal executeStatement As String)
        Try
            Dim returnScalar As Object
            Using myOracleConnection As New OracleConnection
                myOracleConnection.ConnectionString = CurrentOracleConnectionString
                myOracleConnection.Open()
                Dim executecommand As OracleCommand = myOracleConnection.CreateCommand()

                executecommand.CommandText = executeStatement
                executecommand.CommandTimeout = _Timeout

                returnScalar = executecommand.ExecuteScalar()

                executecommand.Dispose()
                myOracleConnection.Close()
                Return returnScalar
            End Using
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Debug("executeStatement: " + executeStatement)
            Throw ex
        End Try
    End Function


End Class
