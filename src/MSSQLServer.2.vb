' Wraps SQL Server access around one stored connection string and a default command timeout. The
' constructors store these, then open and close a test connection and record the outcome in
' DBInitialized, so construction succeeds even when the server is unreachable. Queries come in
' three families: data table, non-query and scalar. In each family, convenience overloads open a
' connection from the stored or a given string and pass it to a WithConnectionObject method. That
' method picks a transaction through MaybeGetTransaction, runs the command and commits through
' MaybeCommitTransaction. Shared helpers encrypt or decrypt only the password part of a connection
' string, and passwords are masked before connection strings are logged.
Imports SelviRex.Modules.Logging
Imports SelviRex.Modules.Encryption
Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class MSSQLServer
    Implements IDatabase
    ''' <summary>
    ''' Decides who owns the transaction. NoTransaction runs the command without one.
    ''' ExternalTransaction uses the caller's transaction, which is never committed here.
    ''' WithTransaction begins a new transaction on the connection, commits it after success and
    ''' disposes it after failure.
    ''' </summary>
    Public Enum TransactionMode
        <Description("Use no transaction, neither internal nor external")> NoTransaction
        <Description("Use the transaction supplied in the Transaction Parameter")> ExternalTransaction
        <Description("Create an internal transaction on the fly")> WithTransaction
    End Enum
    ''' <summary>
    ''' Within this class, only the constructors assign this flag. It is False when the connection
    ''' test fails or throws.
    ''' </summary>
    Public DBInitialized As Boolean = False
    ''' <summary>
    ''' Used by every overload that takes neither a connection string nor a connection object,
    ''' through GetSQLConnection.
    ''' </summary>
    Public CurrentSQLConnectionString As String = ""
    Public Const TIMEOUT_DEFAULT As Integer = Constants.DEFAULT_TIMEOUT
    ''' <summary>
    ''' Every DataTable built by GetDatatableWithConnectionObject gets this name, including empty
    ''' results.
    ''' </summary>
    Public Const TABLE_DEFAULT As String = "DDRESULT"
    ''' <summary>
    ''' Command timeout in seconds, as SqlCommand.CommandTimeout expects. Only the overloads without
    ''' any Timeout parameter use it; overloads with an Optional Timeout fall back to
    ''' TIMEOUT_DEFAULT instead.
    ''' </summary>
    Private ReadOnly _Timeout As Integer
    Private ReadOnly _Logger As Logger

    ''' <summary>
    ''' Initialisiert die MSSQLClasse und testet die DB-Verbindung
    ''' </summary>
    ''' <param name="LogConfig">LOG-Config</param>
    ''' <param name="ConnectionString">SQL-ConnectionString</param>
    Public Sub New(ByVal LogConfig As LogConfig, ByVal ConnectionString As String, Optional Timeout As Integer = TIMEOUT_DEFAULT)
        ' The logger must exist before the connection test, because the test logs. The string must
        ' be stored before the test because the parameterless TestCanConnect reads the field.
        _Logger = LogConfig.GetLogger()
        _Timeout = Timeout
        CurrentSQLConnectionString = ConnectionString
        ' TestCanConnect already catches its own errors and returns False; this Catch is a second
        ' guard so that construction never throws over the database.
        Try
            DBInitialized = TestCanConnect()
        Catch ex As Exception
            DBInitialized = False
            _Logger.Error(ex)
        End Try
    End Sub

    Public Sub New(ByVal LogConfig As LogConfig, ByVal Server As String, ByVal Database As String, ByVal UserId As String, ByVal Password As String, Optional Timeout As Integer = TIMEOUT_DEFAULT)
        _Logger = LogConfig.GetLogger()
        _Timeout = Timeout
        ' SqlConnectionStringBuilder quotes values that contain separators. For example, server
        ' "db1", database "X", user "u" and password "p" give "Data Source=db1;Initial
        ' Catalog=X;User ID=u;Password=p".
        CurrentSQLConnectionString = GetConnectionString(Server, Database, UserId, Password)
        Try
            DBInitialized = TestCanConnect()
        Catch ex As Exception
            DBInitialized = False
            _Logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the string, replaces only the Password value with its encrypted form and serializes
    ''' it again. The builder may rename keys, for example "Server" becomes "Data Source". A
    ''' malformed string throws, because there is no Catch here.
    ''' </summary>
    Public Shared Function EncryptConnectionString(ByVal ConnectionString As String) As String
        Dim Cryptor As EncryptionLegacy = New EncryptionLegacy
        Dim ConnectionStrBuilder As New SqlConnectionStringBuilder
        ConnectionStrBuilder.ConnectionString = ConnectionString
        ConnectionStrBuilder.Password = Cryptor.EncryptData(ConnectionStrBuilder.Password)
        Return ConnectionStrBuilder.ToString()
    End Function
    ''' <summary>
    ''' Inverse of EncryptConnectionString. It expects a Password value that EncryptData produced,
    ''' and every other key passes through the builder unchanged apart from key naming.
    ''' </summary>
    Public Shared Function DecryptConnectionString(ByVal ConnectionString As String) As String
        Dim Cryptor As EncryptionLegacy = New EncryptionLegacy
        Dim ConnectionStrBuilder As New SqlConnectionStringBuilder
        ConnectionStrBuilder.ConnectionString = ConnectionString
        ConnectionStrBuilder.Password = Cryptor.DecryptData(ConnectionStrBuilder.Password)
        Return ConnectionStrBuilder.ToString()
    End Function

    ''' <summary>
    ''' Builds a string with SQL Server authentication only. It reads and changes no instance state,
    ''' although it is an instance method.
    ''' </summary>
    Public Function GetConnectionString(ByVal Server As String, ByVal Database As String, ByVal UserId As String, ByVal Password As String) As String
        Dim ConStrBuilder As New SqlConnectionStringBuilder
        ConStrBuilder.DataSource = Server
        ConStrBuilder.InitialCatalog = Database
        ConStrBuilder.UserID = UserId
        ConStrBuilder.Password = Password
        Return ConStrBuilder.ToString
    End Function
    ''' <summary>
    ''' Returns a connection that is already open, or Nothing when opening failed. The caller owns
    ''' it and must dispose it.
    ''' </summary>
    Public Function GetConnection() As SqlConnection
        Try
            Return GetSQLConnection()
        Catch ex As Exception
            _Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The null check matters because the convenience overloads pass on whatever GetSQLConnection
    ''' returned. A failed open therefore surfaces as this ArgumentNullException. In
    ''' ExternalTransaction mode the given transaction is returned even when it is Nothing, so the
    ''' command then runs without a transaction. WithTransaction requires an open connection.
    ''' </summary>
    Private Function MaybeGetTransaction(ByVal Connection As SqlConnection, Mode As TransactionMode, Transaction As SqlTransaction) As SqlTransaction
        If Connection Is Nothing Then Throw New ArgumentNullException("Connection")
        If Mode = TransactionMode.NoTransaction Then
            Return Nothing '   Caller does not wish to use any Transaction
        ElseIf Mode = TransactionMode.ExternalTransaction Then
            Return Transaction
        Else
            Return Connection.BeginTransaction()
        End If
    End Function
    ''' <summary>
    ''' Only WithTransaction commits. External transactions are left to their owner, so the caller
    ''' must commit or roll them back. A failed commit is logged and reported as False.
    ''' </summary>
    Private Function MaybeCommitTransaction(ByVal Transaction As SqlTransaction, TransactionMode As TransactionMode) As Boolean
        Select Case TransactionMode
            Case TransactionMode.NoTransaction
                Return True
            Case TransactionMode.ExternalTransaction
                Return True
            Case TransactionMode.WithTransaction
                Try
                    Transaction.Commit()
                    Return True
                Catch ex As Exception
                    _Logger.Error(ex)
                    Return False
                End Try
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' Declared without As, so it returns Object, which holds a String. The result is an empty
    ''' string when the ID does not match exactly one row, when the provider is unsupported, or when
    ''' any error occurs. The lookup runs through GetDatatable on the current connection.
    ''' </summary>
    Public Function Get_ConnectionStringforID(ByVal pConnectionId As Integer)
        Dim pConnectionString As String = ""
        Try
            ' The ID is an Integer, so it is formatted into the SQL text as plain digits.
            Dim ConnectionTable As DataTable = GetDatatable(String.Format("SELECT * FROM TBDD_CONNECTION WHERE GUID = {0}", pConnectionId))
            If ConnectionTable.Rows.Count = 1 Then
                Dim ConRow As DataRow = ConnectionTable.Rows(0)
                Dim pProvider As String = ConRow("SQL_PROVIDER").ToString.ToUpper
                Dim pServer = ConRow("SERVER")
                Dim pDatabase = ConRow("DATENBANK")
                Dim pUser = ConRow("USERNAME")
                Dim pPassword = ConRow("PASSWORD")

                Select Case pProvider
                    Case Constants.PROVIDER_MSSQL
                        ' A user of "WINAUTH" switches to integrated Windows authentication, and
                        ' the stored password is ignored.
                        If pUser = "WINAUTH" Then
                            pConnectionString = String.Format("Server={0};Database={1};Trusted_Connection=True;", pServer, pDatabase)
                        Else
                            pConnectionString = String.Format("Server={0};Database={1};User Id={2};Password={3};", pServer, pDatabase, pUser, pPassword)
                        End If
                    Case Constants.PROVIDER_ORACLE
                        ' A remark containing "without tnsnames" builds a full descriptor: SERVER
                        ' becomes the host, DATENBANK becomes the service name, and the port is
                        ' fixed at 1521. Otherwise SERVER is used as a TNS alias and DATENBANK is
                        ' not used.
                        If ConRow("BEMERKUNG").ToString.Contains("without tnsnames") Then
                            pConnectionString = String.Format("Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST={0})(PORT=1521)))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME={1})));User Id={2};Password={3};", pServer, pDatabase, pUser, pPassword)
                        Else
                            pConnectionString = String.Format("Data Source={0};Persist Security Info=True;User Id={1};Password={2};Unicode=True", pServer, pUser, pPassword)
                        End If
                    Case Else
                        ' An unknown provider is only logged as a warning, so the caller receives
                        ' the empty string.
                        _Logger.Warn("Provider {0} nicht unterstützt!", pProvider)
                End Select
            Else
                _Logger.Info("No entry for Connection-ID: " + pConnectionId.ToString)
            End If
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Info("Error in bei Get_ConnectionStringforID")
        End Try
        Return pConnectionString
    End Function

    Private Function TestCanConnect() As Boolean
        Return TestCanConnect(CurrentSQLConnectionString)
    End Function
    ''' <summary>
    ''' Legacy SQL - TestDBConnection
    ''' </summary>
    Private Function TestCanConnect(ByVal ConnectionString As String) As Boolean
        Try
            _Logger.Debug("Testing connection to [{0}]", MaskConnectionString(ConnectionString))
            Dim sqlConn As New SqlConnection(ConnectionString)
            OpenSQLConnection(sqlConn)
            sqlConn.Close()
            Return True
        Catch ex As Exception
            _Logger.Error(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Closes the connection after the test even if it was already open before the call.
    ''' </summary>
    Private Function TestCanConnect(ByVal Connection As SqlConnection) As Boolean
        Try
            If Connection Is Nothing Then
                _Logger.Warn("TestCanConnect: Connection is nothing!")
                Return False
            End If
            _Logger.Debug("Testing connection to [{0}]", MaskConnectionString(Connection.ConnectionString))
            OpenSQLConnection(Connection)
            Connection.Close()
            Return True
        Catch ex As Exception
            _Logger.Error(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens only from the Closed state; any other state is returned untouched. It returns the same
    ''' object, so calls can be chained.
    ''' </summary>
    Private Function OpenSQLConnection(ByVal Connection As SqlConnection) As SqlConnection
        If Connection.State = ConnectionState.Closed Then
            Connection.Open()
        End If
        Return Connection
    End Function

    Private Function GetSQLConnection() As SqlConnection
        Return GetConnection(CurrentSQLConnectionString)
    End Function

    ''' <summary>
    ''' Returns a MS-SQL Connection Object
    ''' </summary>
    Private Function GetConnection(ByVal ConnectionString As String) As SqlConnection
        Try
            Dim Connection As New SqlConnection(ConnectionString)
            Connection = OpenSQLConnection(Connection)
            _Logger.Debug("The Following Connection is open: {0}", MaskConnectionString(ConnectionString))
            Return Connection
        Catch ex As Exception
            _Logger.Error(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Mask the ConnectionString PW
    ''' </summary>
    Private Function MaskConnectionString(ByVal ConnectionString As String) As String
        Try
            If ConnectionString Is Nothing OrElse ConnectionString.Length = 0 Then Throw New ArgumentNullException("ConnectionString")
            Dim Con As New SqlConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Return If(Con.Password = "", ConnectionString, ConnectionString.Replace(Con.Password, "XXXXX"))
        Catch ex As Exception
            _Logger.Error(ex)
            Return "Invalid ConnectionString"
        End Try
    End Function
    ''' <summary>
    ''' Legacy SQL - GetAuswertungData
    ''' </summary>
    Public Function GetDatatable(ByVal SqlCommand As String) As DataTable
        Return GetDatatable(SqlCommand, _Timeout)
    End Function

    ''' <summary>
    ''' Each call opens its own connection, runs inside an internal transaction and disposes the
    ''' connection at End Using.
    ''' </summary>
    Public Function GetDatatable(ByVal SqlCommand As String, Timeout As Integer) As DataTable
        Using OpenConnection As SqlConnection = GetSQLConnection()
            Return GetDatatableWithConnectionObject(SqlCommand, OpenConnection, MSSQLServer.TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function
    ''' <summary>
    ''' Uses the transaction's connection when it has one. Otherwise it uses the newly opened
    ''' connection with no transaction, because ExternalTransaction passes a Nothing transaction
    ''' through.
    ''' </summary>
    Public Function GetDatatable(ByVal SqlCommand As String, Transaction As SqlTransaction, Optional Timeout As Integer = TIMEOUT_DEFAULT) As DataTable
        Using OpenConnection As SqlConnection = GetSQLConnection()
            Return GetDatatableWithConnectionObject(SqlCommand, If(Transaction IsNot Nothing AndAlso Transaction.Connection IsNot Nothing, Transaction.Connection, OpenConnection), MSSQLServer.TransactionMode.ExternalTransaction, Transaction, Timeout)
        End Using
    End Function
    ''' <summary>
    ''' Runs the synchronous overload on the thread pool. Its exceptions surface when the task is
    ''' awaited.
    ''' </summary>
    Public Async Function GetDatatableAsync(ByVal SqlCommand As String, Optional Timeout As Integer = TIMEOUT_DEFAULT) As Task(Of DataTable)
        Return Await Task.Run(Function() GetDatatable(SqlCommand, Timeout))
    End Function

    ''' <summary>
    ''' Same as GetDatatable, but it connects with the given string instead of
    ''' CurrentSQLConnectionString.
    ''' </summary>
    Public Function GetDatatableWithConnection(ByVal SqlCommand As String, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = TIMEOUT_DEFAULT) As DataTable
        Using OpenConnection As SqlConnection = GetConnection(ConnectionString)
            Return GetDatatableWithConnectionObject(SqlCommand, OpenConnection, MSSQLServer.TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' The caller owns the connection, and it must be open when WithTransaction is used. Unlike the
    ''' non-query and scalar variants, errors are logged and then rethrown, so callers see the
    ''' exception rather than an empty table.
    ''' </summary>
    Public Function GetDatatableWithConnectionObject(ByVal SqlCommand As String, ByVal SqlConnection As SqlConnection,
                                       Optional ByVal TransactionMode As TransactionMode = MSSQLServer.TransactionMode.WithTransaction, Optional Transaction As SqlTransaction = Nothing, Optional ByVal Timeout As Integer = TIMEOUT_DEFAULT) As DataTable
        Dim TxnToUse As SqlTransaction = MaybeGetTransaction(SqlConnection, TransactionMode, Transaction)
        Dim Result As DataTable = New DataTable With {.TableName = TABLE_DEFAULT}
        Try
            ' Because the connection is already open, Fill uses it as it is and leaves it open.
            Dim Adapter As SqlDataAdapter = New SqlDataAdapter(New SqlCommand With {.CommandText = SqlCommand,
                                                            .Connection = SqlConnection,
                                                            .Transaction = TxnToUse,
                                                            .CommandTimeout = Timeout})
            _Logger.Debug("GetDatatableWithConnectionObject: Running Query [{0}]", SqlCommand)
            Adapter.Fill(Result)
            ' A failed commit is only logged, because the Boolean result is discarded.
            MaybeCommitTransaction(TxnToUse, TransactionMode)
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn("GetDatatableWithConnectionObject: Error in GetDatatableWithConnection while executing command: [{0}]", SqlCommand)
            ' Disposing rolls an internal transaction back instead of committing it.
            If TransactionMode = MSSQLServer.TransactionMode.WithTransaction Then TxnToUse.Dispose()
            Throw ex
        End Try
        Return Result
    End Function

    'SQL Action
    Public Function ExecuteNonQuery(ByVal SQLCommand As String) As Boolean
        ' Returns False on any command or commit error. A connection that failed to open still
        ' throws, because MaybeGetTransaction runs before the Try block.
        Using OpenConnection As SqlConnection = GetSQLConnection()
            Return ExecuteNonQueryWithConnectionObject(SQLCommand, OpenConnection, MSSQLServer.TransactionMode.WithTransaction, Nothing, _Timeout)
        End Using
    End Function
    Public Function ExecuteNonQuery(ByVal SQLCommand As String, Timeout As Integer) As Boolean
        Using OpenConnection As SqlConnection = GetSQLConnection()
            Return ExecuteNonQueryWithConnectionObject(SQLCommand, OpenConnection, MSSQLServer.TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Runs on Transaction.Connection, so Transaction must not be Nothing.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal SQLCommand As String, Transaction As SqlTransaction, Optional Timeout As Integer = TIMEOUT_DEFAULT) As Boolean
        Using OpenConnection As SqlConnection = GetSQLConnection()
            Return ExecuteNonQueryWithConnectionObject(SQLCommand, Transaction.Connection, MSSQLServer.TransactionMode.ExternalTransaction, Transaction, Timeout)
        End Using
    End Function
    ''' <summary>
    ''' Runs the synchronous overload on the thread pool, so the awaited result is the same True or
    ''' False.
    ''' </summary>
    Public Async Function ExecuteNonQueryAsync(ByVal SQLCommand As String, Optional Timeout As Integer = TIMEOUT_DEFAULT) As Task(Of Boolean)
        Return Await Task.Run(Function() ExecuteNonQuery(SQLCommand, Timeout))
    End Function
    ''' <summary>
    ''' Same as ExecuteNonQuery, but it connects with the given string.
    ''' </summary>
    Public Function ExecuteNonQueryWithConnection(ByVal pSQLCommand As String, ByVal ConnString As String, Optional ByVal Timeout As Integer = TIMEOUT_DEFAULT) As Boolean
        Using OpenConnection As SqlConnection = GetConnection(ConnString)
            Return ExecuteNonQueryWithConnectionObject(pSQLCommand, OpenConnection, MSSQLServer.TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Returns True only when the command ran and, for an internal transaction, the commit
    ''' succeeded. The number of affected rows is discarded, so a statement that touches no rows
    ''' still gives True.
    ''' </summary>
    Public Function ExecuteNonQueryWithConnectionObject(ByVal SqlCommand As String, ByVal SqlConnection As SqlConnection,
                                                        Optional ByVal TransactionMode As TransactionMode = MSSQLServer.TransactionMode.WithTransaction,
                                                        Optional ByVal Transaction As SqlTransaction = Nothing,
                                                        Optional ByVal Timeout As Integer = TIMEOUT_DEFAULT) As Boolean
        Dim TxnToUse As SqlTransaction = MaybeGetTransaction(SqlConnection, TransactionMode, Transaction)
        Try
            Using cmd As SqlCommand = SqlConnection.CreateCommand()
                cmd.CommandText = SqlCommand
                cmd.CommandTimeout = Timeout
                cmd.Transaction = TxnToUse
                cmd.ExecuteNonQuery()
            End Using
            ' A failed commit gives False.
            Return MaybeCommitTransaction(TxnToUse, TransactionMode)
        Catch ex As Exception
            _Logger.Error(ex)
            ' The connection string is masked so the password does not reach the log.
            _Logger.Warn("ExecuteNonQueryWithConnectionObject: Error in ExecuteNonQueryWithConnectionObject while executing command: [{0}]-[{1}]", SqlCommand, MaskConnectionString(SqlConnection.ConnectionString))
            ' Disposing rolls an internal transaction back, so a failed batch keeps none of its
            ' changes.
            If TransactionMode = MSSQLServer.TransactionMode.WithTransaction Then TxnToUse.Dispose()
            Return False
        End Try
    End Function

    'SQL Scalar
    Public Function GetScalarValue(ByVal SQLQuery As String) As Object
        ' A failed query gives Nothing, the same as a query that returns no row.
        Using OpenConnection As SqlConnection = GetSQLConnection()
            ' This overload uses the timeout given to the constructor.
            Return GetScalarValueWithConnectionObject(SQLQuery, OpenConnection, MSSQLServer.TransactionMode.WithTransaction, Nothing, _Timeout)
        End Using
    End Function
    Public Function GetScalarValue(ByVal SQLCommand As String, Timeout As Integer) As Object
        Using OpenConnection As SqlConnection = GetSQLConnection()
            Return GetScalarValueWithConnectionObject(SQLCommand, OpenConnection, MSSQLServer.TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function

    Public Function GetScalarValue(ByVal SQLCommand As String, Transaction As SqlTransaction, Optional Timeout As Integer = TIMEOUT_DEFAULT) As Object
        Using OpenConnection As SqlConnection = GetSQLConnection()
            Return GetScalarValueWithConnectionObject(SQLCommand, If(Transaction IsNot Nothing AndAlso Transaction.Connection IsNot Nothing, Transaction.Connection, OpenConnection), MSSQLServer.TransactionMode.ExternalTransaction, Transaction, Timeout)
        End Using
    End Function
    ''' <summary>
    ''' Runs the synchronous overload on the thread pool.
    ''' </summary>
    Public Async Function GetScalarValueAsync(ByVal SQLQuery As String, Optional Timeout As Integer = TIMEOUT_DEFAULT) As Task(Of Object)
        Return Await Task.Run(Function() GetScalarValue(SQLQuery, Timeout))
    End Function

    ''' <summary>
    ''' Same as GetScalarValue, but it connects with the given string.
    ''' </summary>
    Public Function GetScalarValueWithConnection(ByVal SQLCommand As String, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = TIMEOUT_DEFAULT) As Object
        Using OpenConnection As SqlConnection = GetConnection(ConnectionString)
            Return GetScalarValueWithConnectionObject(SQLCommand, OpenConnection, MSSQLServer.TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row. It returns Nothing when there is no row or when
    ''' an error occurs, because errors are logged and not rethrown, and DBNull.Value for a NULL
    ''' value. A failed commit is only logged.
    ''' </summary>
    Public Function GetScalarValueWithConnectionObject(ByVal SqlCommand As String, ByVal SqlConnection As SqlConnection,
                                                       Optional ByVal TransactionMode As TransactionMode = MSSQLServer.TransactionMode.WithTransaction,
                                                       Optional ByVal Transaction As SqlTransaction = Nothing, Optional ByVal Timeout As Integer = TIMEOUT_DEFAULT) As Object

        Dim TxnToUse As SqlTransaction = MaybeGetTransaction(SqlConnection, TransactionMode, Transaction)
        Dim Result As Object = Nothing
        Try
            Using Cmd As SqlCommand = SqlConnection.CreateCommand()
                Cmd.CommandText = SqlCommand
                Cmd.CommandTimeout = Timeout
                Cmd.Transaction = TxnToUse
                Result = Cmd.ExecuteScalar()
            End Using
            MaybeCommitTransaction(TxnToUse, TransactionMode)
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn("GetDatatableWithConnectionObject: Error in GetDatatableWithConnection while executing command: [{0}]", SqlCommand)
            ' Disposing rolls an internal transaction back instead of committing it.
            If TransactionMode = MSSQLServer.TransactionMode.WithTransaction Then TxnToUse.Dispose()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Changes the caller's command: its CommandType, Connection, CommandTimeout and the direction
    ''' of the output parameter. It runs with no transaction, after a separate open-and-close
    ''' connection test.
    ''' </summary>
    Public Function GetScalarValue(ByVal SQLCommand As SqlClient.SqlCommand, ByVal OutputParameter As String, ByVal Timeout As Integer) As Object
        Try
            If Not TestCanConnect() Then Return Nothing
            _Logger.Debug("GetScalarValue: Running Query [{0}]", SQLCommand.CommandText)
            ' A space marks ad-hoc SQL. For example, "SELECT @x = 1" runs as Text and
            ' "dbo.GetNext" runs as a stored procedure.
            If SQLCommand.CommandText.Contains(" ") Then
                SQLCommand.CommandType = CommandType.Text
            Else
                SQLCommand.CommandType = CommandType.StoredProcedure
            End If
            Using conn As SqlConnection = GetSQLConnection()
                SQLCommand.Connection = conn
                ' The named parameter must already be in the collection; otherwise the indexer
                ' throws, and the method returns Nothing.
                SQLCommand.Parameters(OutputParameter).Direction = ParameterDirection.Output
                SQLCommand.CommandTimeout = Timeout
                SQLCommand.ExecuteNonQuery()
                conn.Close()
                ' Output parameter values are filled in by ExecuteNonQuery, so they can be read
                ' after the connection is closed.
                Return SQLCommand.Parameters(OutputParameter).Value
            End Using
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn(String.Format("GetScalarValue failed SQLCommand [{0}]", SQLCommand.CommandText))
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the timeout given to the constructor.
    ''' </summary>
    Public Function GetScalarValue(ByVal SQLCommand As SqlClient.SqlCommand, ByVal OutputParameter As String) As Object
        Return GetScalarValue(SQLCommand, OutputParameter, _Timeout)
    End Function

    ''' <summary>
    ''' Important: The new Thread runs without a SQL-Transaction.
    ''' If you need rollback security, please use ExecuteNonQuery with Transaction.
    ''' </summary>
    Public Sub NewExecuteNonQueryAsync(SqlCommand As String, Optional commandtimeout As Integer = TIMEOUT_DEFAULT)
        ' Returns as soon as the command has started. Only errors raised while starting it are
        ' caught here; errors from the command itself are seen only in the callback.
        _Logger.Debug("NewExecuteNonQueryAsync: Running Query [{0}]", SqlCommand)
        Try
            Dim callback As New AsyncCallback(AddressOf NewExecuteNonQueryAsync_Callback)
            ' The connection and the command stay open while the command runs; the callback
            ' disposes them.
            Dim conn As SqlConnection = GetSQLConnection()
            Dim cmd As SqlCommand = conn.CreateCommand()
            cmd.CommandText = SqlCommand
            cmd.CommandTimeout = commandtimeout
            ' The command is passed as the state object, so the callback can end it and reach its
            ' connection.
            cmd.BeginExecuteNonQuery(callback, cmd)
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn(String.Format("NewExecuteNonQueryAsync failed SQLCommand [{0}]", SqlCommand))
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread after the command completes. The Finally block disposes the
    ''' connection and then the command, whether the command succeeded or failed.
    ''' </summary>
    Private Sub NewExecuteNonQueryAsync_Callback(result As IAsyncResult)
        Dim Cmd = DirectCast(result.AsyncState, SqlCommand)
        ' Call EndExecuteNonQuery to conclude the asynchronous operation. An error of the command
        ' is raised there and logged.
        Try
            Cmd.EndExecuteNonQuery(result)
            _Logger.Info("Finished executing Async database operation: {0}", Cmd.CommandText)
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn(String.Format("NewExecuteNonQueryAsync failed SQLCommand [{0}]", Cmd.CommandText))
        Finally
            Cmd.Connection.Dispose()
            Cmd.Dispose()
        End Try
    End Sub
End Class
