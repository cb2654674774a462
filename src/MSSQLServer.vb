Imports System.ComponentModel
Imports SelviRex.Modules.Encryption
Imports System.Data.SqlClient
Imports SelviRex.Modules.Logging

#Region " FNo_DBCONNECTION "

''' <summary>
''' Datenbank-Verbindungsklasse nach vorgabe des FNo_DBCONNECTION.dll
''' </summary>
''' <remarks>
''' Es sind nun Transaktionen implementiert. Der Einfache Modus über das vorgegene FNO dbconnection object sollte auch
''' weiterhin funktionieren Das Transaktionssystem ist nur zur verfügungstellung der funktionen, verwwendet wird es nicht.
''' Solange kein Transaktion verwendet wird Verhält es sich wie immer
''' </remarks>
Public Class MSSQLServer
    Implements IDatabase
#Region "Declarations"

    ''' <summary>
    ''' Only WithTransaction makes this class begin and commit a transaction itself.
    ''' </summary>
    Public Enum TransactionMode
        <Description("Use no transaction, neither internal nor external")>
        NoTransaction
        <Description("Use the transaction supplied in the Transaction Parameter")>
        ExternalTransaction
        <Description("Create an internal transaction on the fly")>
        WithTransaction
    End Enum

    ''' <summary>
    ''' This is set only by the constructors, so it reflects the state at construction time.
    ''' </summary>
    Public DBInitialized As Boolean = False

    ''' <summary>
    ''' Every call opens a new connection from this field, so changing it redirects all later
    ''' calls.
    ''' </summary>
    Public CurrentSQLConnectionString As String = ""

    ''' <summary>
    ''' This is in seconds. It is the default of the optional Timeout parameters regardless of
    ''' the timeout passed to the constructor.
    ''' </summary>
    Public Const TIMEOUT_DEFAULT As Integer = Constants.DEFAULT_TIMEOUT

    ''' <summary>
    ''' Every DataTable from GetDatatableWithConnectionObject carries this table name.
    ''' </summary>
    Public Const TABLE_DEFAULT As String = "DDRESULT"

    ''' <summary>
    ''' This is in seconds and is used by the overloads that take no timeout.
    ''' </summary>
    Private ReadOnly _Timeout As Integer

    Private ReadOnly _Logger As Logger

#End Region

#Region "Constructor"

    Public Sub New(LogConfig As LogConfig, ConnectionString As String, Optional Timeout As Integer = TIMEOUT_DEFAULT)
        _Logger = LogConfig.GetLogger()

        _Timeout = Timeout

        CurrentSQLConnectionString = ConnectionString

        Try
            ' A failed connection test is logged and only leaves DBInitialized False. The
            ' object is still created.
            DBInitialized = TestCanConnect()
        Catch ex As Exception
            DBInitialized = False
            _Logger.Error(ex)
        End Try
    End Sub

    Public Sub New(LogConfig As LogConfig, Server As String, Database As String, UserId As String, Password As String, Optional Timeout As Integer = TIMEOUT_DEFAULT)
        _Logger = LogConfig.GetLogger()

        _Timeout = Timeout

        ' The parts are combined by GetConnectionString. Every connection then runs the Password
        ' through DecryptConnectionString before opening.
        CurrentSQLConnectionString = GetConnectionString(Server, Database, UserId, Password)

        Try
            DBInitialized = TestCanConnect()
        Catch ex As Exception
            DBInitialized = False
            _Logger.Error(ex)
        End Try
    End Sub

#End Region

#Region "Properties"

    <DebuggerStepThrough()>
    Public Shared Function EncryptConnectionString(ConnectionString As String) As String
        Dim sqlEncryption = New EncryptionLegacy()

        ' Only the Password key is changed. ToString returns the builder's normalized form, so
        ' keywords such as "Server" come back as "Data Source".
        Dim builder As New SqlConnectionStringBuilder With {.ConnectionString = ConnectionString}

        builder.Password = sqlEncryption.EncryptData(builder.Password)

        Return builder.ToString
    End Function

    <DebuggerStepThrough()>
    Public Shared Function DecryptConnectionString(ConnectionString As String) As String
        Dim sqlEncryption = New EncryptionLegacy()

        Dim builder As New SqlConnectionStringBuilder With {.ConnectionString = ConnectionString}

        builder.Password = sqlEncryption.DecryptData(builder.Password)

        Return builder.ToString
    End Function

    <DebuggerStepThrough()>
    Public Function GetConnectionString(Server As String, Database As String, UserId As String, Password As String) As String
        ' The builder quotes values that contain ';', '=' or quotes, so each part stays one
        ' key.
        Dim builder As New SqlConnectionStringBuilder With {.DataSource = Server, .InitialCatalog = Database, .UserID = UserId, .Password = Password}

        Return builder.ToString
    End Function

#Region "Converted from Command"

    ''' <summary>
    ''' Returns an Sql Connection by safely opening it from the CurrentSQLConnectionString
    ''' </summary>
    ''' <returns></returns>
    <DebuggerStepThrough()>
    Public Function GetConnection() As SqlConnection
        ' GetSQLConnection already returns Nothing on errors. Callers have to check for
        ' Nothing in either case.
        Try
            Return GetSQLConnection()
        Catch ex As Exception
            _Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''     Establish a Database Transaction based on the specified Transaction mode
    ''' </summary>
    ''' <param name="Connection">The Connection we run the Transaction on</param>
    ''' <param name="Mode">The TransactionMode supplied by an (optional parameter)</param>
    ''' <param name="Transaction">
    '''     The Transaction we intend to re-use in case the Transaction mode is
    '''     'ExternalTransaction'
    ''' </param>
    ''' <returns>A SqlTransaction-Object we intend to use later</returns>
    <DebuggerStepThrough()>
    Private Function MaybeGetTransaction(Connection As SqlConnection, Mode As TransactionMode,
                                         Transaction As SqlTransaction) As SqlTransaction
        ' Nothing is rejected in every mode, including NoTransaction. BeginTransaction below
        ' also needs the connection to be open already.
        If Connection Is Nothing Then Throw New ArgumentNullException(NameOf(Connection))

        ' ExternalTransaction returns the given transaction as it is, which may be Nothing. In
        ' that case the command runs without a transaction.
        Select Case Mode
            Case TransactionMode.NoTransaction
                Return Nothing
            Case TransactionMode.ExternalTransaction
                Return Transaction
            Case Else
                Return Connection.BeginTransaction()
        End Select
    End Function

    ''' <summary>
    '''     Try to Commit the Database Transaction based on the specified Transaction mode, catching Errors, but doing nothing
    '''     else
    ''' </summary>
    ''' <param name="Transaction">The Transaction we intended to commit</param>
    ''' <param name="TransactionMode">The TransactionMode supplied by an (optional parameter)</param>
    ''' <returns>False if commiting the Transaction failed, True otherweise</returns>
    <DebuggerStepThrough()>
    Private Function MaybeCommitTransaction(Transaction As SqlTransaction, TransactionMode As TransactionMode) As Boolean
        ' Only WithTransaction commits here. An external transaction is left for its owner to
        ' commit or roll back. A commit failure is logged and reported as False, never thrown.
        Select Case TransactionMode
            Case TransactionMode.NoTransaction
                Return True
            Case TransactionMode.ExternalTransaction
                Return True
            Case TransactionMode.WithTransaction
                Try
                    Transaction.Commit()
                    Return True
                Catch thisException As Exception
                    _Logger.Error(thisException)
                    Return False
                End Try
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Get the Connection string for a stored Connection Id
    ''' </summary>
    ''' <param name="pConnectionId">ID of the Connection</param>
    ''' <returns>The connection string, or an empty string on Error</returns>
    Public Function Get_ConnectionStringforID(pConnectionId As Integer)
        Dim connstring As String = ""

        Try
            ' pConnectionId is an Integer, so only a number is interpolated into the query.
            Dim connStringTable As DataTable = GetDatatable($"SELECT * FROM TBDD_CONNECTION WHERE GUID = {pConnectionId}")
            ' Zero or several matching rows both give an empty string, with only an Info entry
            ' in the log.
            If connStringTable.Rows.Count = 1 Then
                Dim dr As DataRow = connStringTable.Rows(0)
                ' Upper-casing lets "ms-sql" and "MS-SQL" match the same case. Any provider
                ' not listed leaves the result empty.
                Dim providerName As String = dr.Item("SQL_PROVIDER").ToString().ToUpper()
                Dim sqlserver = dr.Item("SERVER")
                Dim datenbank = dr.Item("DATENBANK")
                Dim benutzername = dr.Item("USERNAME")
                Dim passwort = dr.Item("PASSWORD")
                Select Case providerName
                    Case Constants.PROVIDER_MSSQL
                        ' WINAUTH switches to integrated security, and the stored password is
                        ' then not used.
                        If benutzername = "WINAUTH" Then
                            connstring = $"Server={sqlserver};Database={datenbank};Trusted_Connection=True;"
                        Else
                            connstring = $"Server={sqlserver};Database={datenbank};User Id={benutzername};Password={passwort};"
                        End If
                    Case Constants.PROVIDER_ORACLE
                        ' This builds a full descriptor on port 1521 with the stored database
                        ' as service name. Otherwise SERVER is used as the Data Source name
                        ' directly.
                        If dr.Item("BEMERKUNG").ToString().Contains("without tnsnames") Then
                            connstring = $"Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST={sqlserver})(PORT=1521)))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME={datenbank})));User Id={benutzername};Password={passwort};"
                        Else
                            connstring = $"Data Source={sqlserver};Persist Security Info=True;User Id={benutzername};Password={passwort};Unicode=True"
                        End If
                    Case Else
                        _Logger.Warn("Provider {0} nicht unterstützt!", providerName)
                End Select
            Else
                _Logger.Info("No entry for Connection-ID: " + pConnectionId.ToString())
            End If
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Info("Error in bei Get_ConnectionStringforID")
        End Try

        Return connstring
    End Function

    ''' <summary>
    ''' Test, if we can establish a Connection to the CurrentSQLConnectionString
    ''' </summary>
    ''' <returns>True, if no error occured, False if we could not connect successfully</returns>
    <DebuggerStepThrough()>
    Private Function TestCanConnect() As Boolean
        ' A failure is logged and returned as False, never thrown.
        Return TestCanConnect(CurrentSQLConnectionString)
    End Function

    ''' <summary>
    ''' Test, if we can establish a Connection to a Database given by a Connection String
    ''' </summary>
    ''' <param name="ConnectionString">The Connection String we try to connect to</param>
    ''' <returns>True, if no error occured, False if we could not connect successfully</returns>
    <DebuggerStepThrough()>
    Private Function TestCanConnect(ConnectionString As String) As Boolean
        Try
            _Logger.Debug("Testing connection to [{0}]", MaskConnectionString(ConnectionString))
            ' This decrypts the password before opening. The value kept in
            ' CurrentSQLConnectionString is not changed by this.
            Dim SqlConnectionString As String = DecryptConnectionString(ConnectionString)
            Dim tmpConnection As New SqlConnection(SqlConnectionString)
            OpenSQLConnection(tmpConnection)
            tmpConnection.Close()
            Return True
        Catch ex As Exception
            _Logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Test, if we can establish a Connection to a Database given by a SqlConnection-Object
    ''' </summary>
    ''' <param name="Connection">The Connection-Object we try to connect to</param>
    ''' <returns>True, if no error occured, False if we could not connect successfully</returns>
    <DebuggerStepThrough()>
    Private Function TestCanConnect(Connection As SqlConnection) As Boolean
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
    ''' Opens the given connection safely
    ''' </summary>
    ''' <param name="Connection">The Connection to open</param>
    ''' <returns>A connection </returns>
    <DebuggerStepThrough()>
    Private Function OpenSQLConnection(Connection As SqlConnection) As SqlConnection
        ' Only a Closed connection is opened. An Open or Broken connection is returned
        ' unchanged, and Nothing throws on the State access.
        If Connection.State = ConnectionState.Closed Then Connection.Open()

        Return Connection
    End Function

    ''' <summary>
    ''' Get a Connection to the currently selected Database
    ''' </summary>
    ''' <returns>A opened Connection-Object</returns>
    <DebuggerStepThrough()>
    Private Function GetSQLConnection() As SqlConnection
        Return GetConnection(CurrentSQLConnectionString)
    End Function

    ''' <summary>
    ''' Get a Connection to a Database given by a Connetion String
    ''' </summary>
    ''' <param name="ConnectionString">The Connection String we intend to connect to</param>
    ''' <returns>A opened Connection-Object</returns>
    <DebuggerStepThrough()>
    Private Function GetConnection(ConnectionString As String) As SqlConnection
        Dim tempSqlConnection As SqlConnection

        Try
            ' The returned connection is open and belongs to the caller, who has to dispose
            ' it. On any error this returns Nothing. The *WithConnectionObject methods then
            ' throw ArgumentNullException from MaybeGetTransaction. The password is decrypted
            ' first, as in TestCanConnect.
            tempSqlConnection = New SqlConnection(DecryptConnectionString(ConnectionString))
            tempSqlConnection = OpenSQLConnection(tempSqlConnection)

            _Logger.Debug("The Following Connection is open: {0}", MaskConnectionString(ConnectionString))

            Return tempSqlConnection
        Catch ex As Exception
            _Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the password of a Connection String with a placeholder
    ''' </summary>
    ''' <param name="ConnectionString">The Connection String to mask</param>
    ''' <returns>The masked Connection String</returns>
    <DebuggerStepThrough()>
    Private Function MaskConnectionString(ConnectionString As String) As String
        Try
            ' A ConnectionString read back from an opened SqlConnection normally no longer
            ' holds the password unless Persist Security Info is set, so builder.Password is
            ' then empty and nothing is replaced. Nothing counts as "" here, so both Nothing
            ' and an empty string end in the catch and return "Invalid ConnectionString".
            If ConnectionString = "" Then Throw New ArgumentNullException(NameOf(ConnectionString))

            Dim builder As New SqlConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim connectionStringMasked As String = ConnectionString
            ' Replace masks every occurrence of the password text, not just the Password
            ' value. For example, "User ID=sa;Password=sa" becomes "User
            ' ID=XXXXX;Password=XXXXX".
            If builder.Password <> "" Then connectionStringMasked = ConnectionString.Replace(builder.Password, "XXXXX")

            Return connectionStringMasked
        Catch ex As Exception
            _Logger.Error(ex)
            Return "Invalid ConnectionString"
        End Try
    End Function

    ''' <summary>
    ''' Returns a Datable with the Content of a Query
    ''' </summary>
    ''' <param name="SqlCommand">The Command we run</param>
    ''' <returns>A Datatable with the SqlCommand executed</returns>
    <DebuggerStepThrough()>
    Public Function GetDatatable(SqlCommand As String) As DataTable Implements IDatabase.GetDatatable
        ' This uses the timeout given to the constructor.
        Return GetDatatable(SqlCommand, _Timeout)
    End Function

    ''' <summary>
    ''' Returns a Datable with the Content of a Query
    ''' </summary>
    ''' <param name="SqlCommand">The Command we run</param>
    ''' <param name="Timeout">The Commandtimeout in seconds</param>
    ''' <returns>A Datatable with the SqlCommand executed</returns>
    <DebuggerStepThrough()>
    Public Function GetDatatable(SqlCommand As String, Timeout As Integer) As DataTable Implements IDatabase.GetDatatable
        Using conn = GetSQLConnection()
            ' The DataTable is filled completely before the connection is disposed, so it
            ' stays usable afterwards.
            Return GetDatatableWithConnectionObject(SqlCommand, conn, TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Returns a Datable with the Content of a Query
    ''' </summary>
    ''' <param name="SqlCommand">The Command we run</param>
    ''' <param name="Transaction">The Transaction we are running the Command in</param>
    ''' <param name="Timeout">The Commandtimeout in seconds</param>
    ''' <returns>A Datatable with the SqlCommand executed</returns>
    <DebuggerStepThrough()>
    Public Function GetDatatable(SqlCommand As String, Transaction As SqlTransaction,
                                 Optional Timeout As Integer = TIMEOUT_DEFAULT) As DataTable
        Using conn = GetSQLConnection()
            Return GetDatatableWithConnectionObject(SqlCommand, If(Transaction IsNot Nothing AndAlso Transaction.Connection IsNot Nothing, Transaction.Connection, conn), TransactionMode.ExternalTransaction,
                                                    Transaction, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Returns a Datable with the Content of a Query
    ''' </summary>
    ''' <param name="SqlCommand">The Command we run</param>
    ''' <param name="ConnectionString">The Connectionstring we run our Query against</param>
    ''' <param name="Timeout">The Commandtimeout in seconds</param>
    ''' <returns>A Datatable with the SqlCommand executed</returns>
    <DebuggerStepThrough()>
    Public Function GetDatatableWithConnection(SqlCommand As String, ConnectionString As String,
                                               Optional Timeout As Integer = TIMEOUT_DEFAULT) As DataTable
        Using conn = GetConnection(ConnectionString)
            Return GetDatatableWithConnectionObject(SqlCommand, conn, TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function

    '''attention problem unsolved , if put useing declaration, the conn shell only open and use, but not be closed 
    ''' <summary>
    ''' Returns a Datable with the Content of a Query
    ''' </summary>
    ''' <param name="SqlCommand">The Command we run</param>
    ''' <param name="SqlConnection">The Connectionstring we run our Query against</param>
    ''' <param name="TransactionMode">Selects, if we want to run in a Transaction</param>
    ''' <param name="Transaction">If we run in an ExternalTransaction, the Transaction we are gonna use</param>
    ''' <param name="Timeout">The Commandtimeout in seconds</param>
    ''' <returns>A Datatable with the SqlCommand executed</returns>
    <DebuggerStepThrough()>
    Public Function GetDatatableWithConnectionObject(SqlCommand As String, SqlConnection As SqlConnection,
                                                     Optional TransactionMode As TransactionMode = Database.MSSQLServer.TransactionMode.WithTransaction,
                                                     Optional Transaction As SqlTransaction = Nothing,
                                                     Optional Timeout As Integer = TIMEOUT_DEFAULT) As DataTable

        ' The transaction is obtained before the Try. If BeginTransaction fails, or
        ' SqlConnection is Nothing, the exception reaches the caller without the Warn entry
        ' below.
        Dim SQLTransaction = MaybeGetTransaction(SqlConnection, TransactionMode, Transaction)
        Dim Result As New DataTable With {.TableName = TABLE_DEFAULT}

        Try
            Dim SqlDataAdapter As New SqlDataAdapter(New SqlCommand With {.CommandText = SqlCommand,
                                                         .Connection = SqlConnection,
                                                         .Transaction = SQLTransaction,
                                                         .CommandTimeout = Timeout})

            _Logger.Debug("GetDatatableWithConnectionObject: Running Query [{0}]", SqlCommand)
            SqlDataAdapter.Fill(Result)
            ' A commit error is logged by MaybeCommitTransaction and its Boolean result is not
            ' used here.
            MaybeCommitTransaction(SQLTransaction, TransactionMode)
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn("GetDatatableWithConnectionObject: Error in GetDatatableWithConnection while executing command: [{0}]", SqlCommand)
            ' Disposing rolls an internal transaction back instead of committing it.
            If TransactionMode = TransactionMode.WithTransaction Then SQLTransaction.Dispose()
            ' Unlike the NonQuery and Scalar variants, query errors are passed on to the
            ' caller after logging.
            Throw ex
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Executes a Non-Query CommandString
    ''' </summary>
    ''' <param name="SQLCommand">Command to be executed</param>
    ''' <returns>True, when the Command was run successfully, False in case of an error</returns>
    <DebuggerStepThrough()>
    Public Function ExecuteNonQuery(SQLCommand As String) As Boolean Implements IDatabase.ExecuteNonQuery
        Using conn = GetSQLConnection()
            Return ExecuteNonQueryWithConnectionObject(SQLCommand, conn, TransactionMode.WithTransaction, Nothing, _Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Executes a Non-Query CommandString
    ''' </summary>
    ''' <param name="SQLCommand">Command to be executed</param>
    ''' <param name="Timeout">Timeout in seconds</param>
    ''' <returns>True, when the Command was run successfully, False in case of an error</returns>
    <DebuggerStepThrough()>
    Public Function ExecuteNonQuery(SQLCommand As String, Timeout As Integer) As Boolean Implements IDatabase.ExecuteNonQuery
        Using conn = GetSQLConnection()
            Return ExecuteNonQueryWithConnectionObject(SQLCommand, conn, TransactionMode.WithTransaction,
                                                       Nothing, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Executes a Non-Query CommandString
    ''' </summary>
    ''' <param name="SQLCommand">Command to be executed</param>
    ''' <param name="Transaction">The Transaction we run our Command in</param>
    ''' <param name="Timeout">Timeout in seconds</param>
    ''' <returns>True, when the Command was run successfully, False in case of an error</returns>
    <DebuggerStepThrough()>
    Public Function ExecuteNonQuery(SQLCommand As String, Transaction As SqlTransaction,
                                    Optional Timeout As Integer = TIMEOUT_DEFAULT) As Boolean
        Using GetSQLConnection()
            Return ExecuteNonQueryWithConnectionObject(SQLCommand, Transaction.Connection,
                                                       TransactionMode.ExternalTransaction, Transaction, Timeout)
        End Using
    End Function

    <DebuggerStepThrough()>
    Public Function ExecuteNonQueryWithConnection(pSQLCommand As String, ConnString As String,
                                                  Optional Timeout As Integer = TIMEOUT_DEFAULT) As Boolean
        Using conn = GetConnection(ConnString)
            Return ExecuteNonQueryWithConnectionObject(pSQLCommand, conn, TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Executes a Non-Query CommandString
    ''' </summary>
    ''' <param name="SqlCommand">Command to be executed</param>
    ''' <param name="SqlConnection">The Connection we run our Command against</param>
    ''' <param name="TransactionMode">Selects, if we want to run in a Transaction</param>
    ''' <param name="Transaction">If we run in an ExternalTransaction, the Transaction we are gonna use</param>
    ''' <param name="Timeout">Timeout in seconds</param>
    ''' <returns>True, when the Command was run successfully, False in case of an error</returns>
    <DebuggerStepThrough()>
    Public Function ExecuteNonQueryWithConnectionObject(SqlCommand As String, SqlConnection As SqlConnection,
                                                        Optional TransactionMode As TransactionMode = Database.MSSQLServer.TransactionMode.WithTransaction,
                                                        Optional Transaction As SqlTransaction = Nothing,
                                                        Optional Timeout As Integer = TIMEOUT_DEFAULT) As Boolean
        ' Errors of the command are logged and turned into False, not thrown. The affected row
        ' count is discarded, so True does not mean any row changed.
        Dim SQLTransaction = MaybeGetTransaction(SqlConnection, TransactionMode, Transaction)

        Try
            Using newcmd As SqlCommand = SqlConnection.CreateCommand()
                newcmd.CommandText = SqlCommand
                newcmd.CommandTimeout = Timeout
                newcmd.Transaction = SQLTransaction
                newcmd.ExecuteNonQuery()
            End Using

            ' A failed commit gives False.
            Return MaybeCommitTransaction(SQLTransaction, TransactionMode)
        Catch ex As Exception
            _Logger.Error(ex)
            ' The connection string is masked so the password stays out of the log.
            _Logger.Warn("ExecuteNonQueryWithConnectionObject: Error in ExecuteNonQueryWithConnectionObject while executing command: [{0}]-[{1}]", SqlCommand, MaskConnectionString(SqlConnection.ConnectionString))
            ' Disposing rolls an internal transaction back, so a failed batch keeps none of its
            ' changes.
            If TransactionMode = TransactionMode.WithTransaction Then SQLTransaction.Dispose()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Execute a ScalarValue Query
    ''' </summary>
    ''' <param name="SQLQuery">Command to be executed</param>
    ''' <returns>The Scalarvalue of the query</returns>
    <DebuggerStepThrough()>
    Public Function GetScalarValue(SQLQuery As String) As Object Implements IDatabase.GetScalarValue
        Using conn = GetSQLConnection()
            ' This uses the timeout given to the constructor.
            Return GetScalarValueWithConnectionObject(SQLQuery, conn, TransactionMode.WithTransaction, Nothing, _Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Execute a ScalarValue Query
    ''' </summary>
    ''' <param name="SQLCommand">Command to be executed</param>
    ''' <param name="Timeout">Timeout in seconds</param>
    ''' <returns>The Scalarvalue of the query</returns>
    <DebuggerStepThrough()>
    Public Function GetScalarValue(SQLCommand As String, Timeout As Integer) As Object Implements IDatabase.GetScalarValue
        Using conn = GetSQLConnection()
            Return GetScalarValueWithConnectionObject(SQLCommand, conn, TransactionMode.WithTransaction, Nothing,
                                                      Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Execute a ScalarValue Query
    ''' </summary>
    ''' <param name="SQLCommand">Command to be executed</param>
    ''' <param name="Transaction">The Transaction we execute our Query in</param>
    ''' <param name="Timeout">Timeout in seconds</param>
    ''' <returns>The Scalarvalue of the query</returns>
    <DebuggerStepThrough()>
    Public Function GetScalarValue(SQLCommand As String, Transaction As SqlTransaction,
                                   Optional Timeout As Integer = TIMEOUT_DEFAULT) As Object
        Using conn = GetSQLConnection()
            Return GetScalarValueWithConnectionObject(SQLCommand, If(Transaction IsNot Nothing AndAlso Transaction.Connection IsNot Nothing, Transaction.Connection, conn), TransactionMode.ExternalTransaction,
                                                      Transaction, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Execute a ScalarValue Query
    ''' </summary>
    ''' <param name="SQLCommand">Command to be executed</param>
    ''' <param name="ConnectionString">The Connection we run our Query against</param>
    ''' <param name="Timeout">Timeout in seconds</param>
    ''' <returns>The scalarvalue of the Query</returns>
    <DebuggerStepThrough()>
    Public Function GetScalarValueWithConnection(SQLCommand As String, ConnectionString As String,
                                                 Optional Timeout As Integer = TIMEOUT_DEFAULT) As Object
        Using conn = GetConnection(ConnectionString)
            Return GetScalarValueWithConnectionObject(SQLCommand, conn, TransactionMode.WithTransaction, Nothing, Timeout)
        End Using
    End Function

    ''' <summary>
    ''' Execute a ScalarValue Query
    ''' </summary>
    ''' <param name="SqlCommand">Command to be executed</param>
    ''' <param name="SqlConnection">The Connection we run our Query against</param>
    ''' <param name="TransactionMode">Selects, if we want to run in a Transaction</param>
    ''' <param name="Transaction">If we run in an ExternalTransaction, the Transaction we are gonna use</param>
    ''' <param name="Timeout">The Commandtimeout in seconds</param>
    ''' <returns>The scalarvalue of the Query</returns>
    <DebuggerStepThrough()>
    Public Function GetScalarValueWithConnectionObject(SqlCommand As String, SqlConnection As SqlConnection,
                                                       Optional TransactionMode As TransactionMode = Database.MSSQLServer.TransactionMode.WithTransaction,
                                                       Optional Transaction As SqlTransaction = Nothing,
                                                       Optional Timeout As Integer = TIMEOUT_DEFAULT) As Object
        Dim SQLTransaction = MaybeGetTransaction(SqlConnection, TransactionMode, Transaction)
        Dim Result As Object = Nothing

        Try
            Using newcmd As SqlCommand = SqlConnection.CreateCommand()
                newcmd.CommandText = SqlCommand
                newcmd.CommandTimeout = Timeout
                newcmd.Transaction = SQLTransaction
                ' ExecuteScalar gives Nothing when no row comes back and DBNull.Value when the
                ' first cell is NULL. Errors also leave Result as Nothing, so Nothing alone
                ' does not tell a failure from an empty result.
                Result = newcmd.ExecuteScalar()
            End Using
            MaybeCommitTransaction(SQLTransaction, TransactionMode)
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn("GetDatatableWithConnectionObject: Error in GetDatatableWithConnection while executing command: [{0}]", SqlCommand)
            ' Disposing rolls an internal transaction back instead of committing it.
            If TransactionMode = TransactionMode.WithTransaction Then SQLTransaction.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Original Code which uses the commandObject and an output Parameter
    ''' </summary>
    ''' <param name="SQLCommand">Commandobjekt ,nur die parameters werden übergeben ohne das
    ''' Commandobjekte neu allociert werden</param>
    ''' <param name="OutputParameter">Name des ausgabeparameters</param>
    ''' <param name="Timeout">Timeout in seconds</param>
    ''' <returns>Object with the result</returns>
    <DebuggerStepThrough()>
    Public Function GetScalarValue(SQLCommand As SqlClient.SqlCommand, OutputParameter As String,
                                   Timeout As Integer) As Object
        Try
            ' This opens and closes a separate test connection first. An unreachable server
            ' gives Nothing before the command is touched.
            If TestCanConnect() = False Then Return Nothing

            _Logger.Debug("GetScalarValue: Running Query [{0}]", SQLCommand.CommandText)

            ' This guesses the command type from a single space. "dbo.GetNextId" runs as a
            ' stored procedure, while "SELECT 1" runs as text.
            If SQLCommand.CommandText.Contains(" ") Then
                'space gefunden also wirds wohl ein SQL statement sein da ich so keinen Stored prozedure sinn ergeben würde
                SQLCommand.CommandType = CommandType.Text
            Else
                SQLCommand.CommandType = CommandType.StoredProcedure
            End If

            Using conn As SqlConnection = GetSQLConnection()
                ' This overwrites any connection already set on the caller's command object.
                SQLCommand.Connection = conn
                ' ********* WICHTIG: Default-Direction ist INPUT. Outputparameter müssen explizit deklariert werden
                SQLCommand.Parameters.Item(OutputParameter).Direction = ParameterDirection.Output

                SQLCommand.CommandTimeout = Timeout
                SQLCommand.ExecuteNonQuery()
                conn.Close()

                ' The output value is only filled after execution, so it is read after
                ' ExecuteNonQuery. An unknown OutputParameter name makes Parameters.Item
                ' throw, which ends in the catch and returns Nothing.
                Return SQLCommand.Parameters.Item(OutputParameter).Value
            End Using
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn($"GetScalarValue failed SQLCommand [{SQLCommand.CommandText}]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Original Code which uses the commandObject and an output Parameter
    ''' </summary>
    ''' <param name="SQLCommand">Commandobjekt ,nur die parameters werden übergeben ohne das Commandobjekte neu allociert werden</param>
    ''' <param name="OutputParameter">Name des ausgabeparameters</param>
    ''' <returns>Object with the result</returns>
    <DebuggerStepThrough()>
    Public Function GetScalarValue(SQLCommand As SqlClient.SqlCommand, OutputParameter As String) As Object
        Return GetScalarValue(SQLCommand, OutputParameter, _Timeout)
    End Function

    ''' <summary>
    ''' Execute a NonQuery Asynchronous and forget about it
    ''' </summary>
    ''' <param name="SqlCommand">The Command to Execute</param>
    ''' <param name="commandtimeout">The Commandtimeout in seconds</param>
    <DebuggerStepThrough()>
    Public Sub NewExecuteNonQueryAsync(SqlCommand As String, Optional commandtimeout As Integer = TIMEOUT_DEFAULT)
        _Logger.Debug("NewExecuteNonQueryAsync: Running Query [{0}]", SqlCommand)
        Try
            Dim mycallback As New AsyncCallback(AddressOf NewExecuteNonQueryAsync_Callback)
            ' The connection and the command stay open while the command runs; the callback
            ' disposes them.
            Dim conn = GetSQLConnection()
            Dim newcmd As SqlCommand = conn.CreateCommand()
            newcmd.CommandText = SqlCommand
            newcmd.CommandTimeout = commandtimeout
            newcmd.BeginExecuteNonQuery(mycallback, newcmd)
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn($"NewExecuteNonQueryAsync failed SQLCommand [{SqlCommand}]")
        End Try
    End Sub

    ''' <summary>
    ''' This is called after the Command was finished, but usually this is executed in a different context, so
    ''' we cannot
    ''' assume much about it
    ''' </summary>
    ''' <param name="result">The Result of the Query for us to pick up</param>
    <DebuggerStepThrough()>
    Private Sub NewExecuteNonQueryAsync_Callback(result As IAsyncResult)
        Dim command As SqlCommand = CType(result.AsyncState, SqlCommand)
        ' EndExecuteNonQuery completes the operation started by BeginExecuteNonQuery. Any
        ' error of the command is raised here, on the callback thread, and logged.
        Try
            command.EndExecuteNonQuery(result)

            _Logger.Info("Finished executing Async database operation: {0}", command.CommandText)
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn($"NewExecuteNonQueryAsync failed SQLCommand [{command.CommandText}]")
        Finally
            command.Connection.Dispose()
            command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns a Datable with the Content of a Query.
    ''' Might be doing a runaway thread until completion.
    ''' </summary>
    ''' <param name="SqlCommand">The Command we run</param>
    ''' <param name="Timeout">The Commandtimeout in seconds</param>
    ''' <returns>An (awaitable) Task returning a Datatable with the SqlCommand executed</returns>
    <DebuggerStepThrough()>
    Public Async Function GetDatatableAsync(SqlCommand As String, Optional Timeout As Integer = TIMEOUT_DEFAULT) _
        As Task(Of DataTable)

        ' Task.Run moves the blocking call to the thread pool. There is no cancellation, and
        ' only the command timeout limits the wait.
        Return Await Task.Run(Function() GetDatatable(SqlCommand, Timeout))
    End Function

    ''' <summary>
    ''' Think of a fire-and-forget NonQuery Query. This function executes a NonQuery Query without waiting for
    ''' completion. This
    ''' is NOT done asynchronously. The function waits for completion in its own thread. This method should return
    ''' instantly
    ''' on the caller though.
    ''' </summary>
    ''' <param name="SQLCommand">The Command we run</param>
    ''' <param name="Timeout">The Commandtimeout in seconds</param>
    ''' <returns>
    ''' False in case of File, true in case of Success for the starting of the Query - may not mean, that the query
    ''' was run successfully
    ''' </returns>
    <DebuggerStepThrough()>
    Public Async Function ExecuteNonQueryAsync(SQLCommand As String, Optional Timeout As Integer = TIMEOUT_DEFAULT) _
        As Task(Of Boolean)

        ' ExecuteNonQuery returns only after the command has finished, so the awaited Boolean
        ' is the outcome of the command itself.
        Return Await Task.Run(Function() ExecuteNonQuery(SQLCommand, Timeout))
    End Function

    ''' <summary>
    ''' Execute a ScalarValue Query asynchronously. This won't return until the Task is completed.
    ''' </summary>
    ''' <param name="SQLQuery">The Scalarvalue of the Query</param>
    ''' <param name="Timeout">The Commandtimeout in seconds</param>
    ''' <returns></returns>
    <DebuggerStepThrough()>
    Public Async Function GetScalarValueAsync(SQLQuery As String, Optional Timeout As Integer = TIMEOUT_DEFAULT) _
        As Task(Of Object)

        ' This calls the overload with an explicit timeout, so Timeout is passed through
        ' unchanged.
        Return Await Task.Run(Function() GetScalarValue(SQLQuery, Timeout))
    End Function

#End Region

#End Region

End Class
#End Region
