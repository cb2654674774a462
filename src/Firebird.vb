' Wraps a Firebird database reached through one fixed connection string. The constructor builds
' that string from server, database path and credentials, opens and closes one test connection,
' and records success in _DBInitialized instead of throwing. Each query kind has two forms: a
' WithConnection form that runs on a connection the caller supplies, and a short form that opens
' its own connection through GetConnection and closes it afterwards. MaybeGetTransaction and
' MaybeCommitTransaction bracket every command, so TransactionMode picks one of three cases: no
' transaction, the caller's transaction, or a fresh one committed here. Command errors are logged
' and rethrown, while a failed connect only yields Nothing.
Imports FirebirdSql.Data.FirebirdClient
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.ComponentModel
Imports SelviRex.Modules.Logging

Public Class Firebird
    Private _Logger As Logger
    Private _LogConfig As LogConfig

    Private _connectionServer As String
    Private _connectionDatabase As String
    Private _connectionUsername As String
    Private _connectionPassword As String
    Private _connectionString As String
    ''' <summary>
    ''' Stays False when the test connection in the constructor fails; the constructor logs that
    ''' error rather than throwing, so callers must check this flag.
    ''' </summary>
    Public _DBInitialized As Boolean = False

    Public Sub New(LogConfig As LogConfig, ByVal Datasource As String, ByVal Database As String, ByVal User As String, ByVal Password As String)
        Try
            _LogConfig = LogConfig
            _Logger = _LogConfig.GetLogger()
            Dim ConnString As String = GetConnectionString(Datasource, Database, User, Password)

            _connectionServer = Datasource
            _connectionDatabase = Database
            _connectionUsername = User
            _connectionPassword = Password
            _connectionString = ConnString

            _Logger.Debug("Connecting to database..")

            ' Opens a real connection only to prove the settings work. GetConnection returns
            ' Nothing instead of throwing, so the Nothing check turns a failure into an exception
            ' that the Catch below logs.
            Dim Conn = GetConnection()
            If Conn Is Nothing Then
                Throw New Exceptions.DatabaseException
            End If
            Conn.Close()
            _DBInitialized = True
            _Logger.Debug("Connection sucessfully established!")
        Catch ex As Exception
            _Logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Caps the connection pool for this connection string at this many connections.
    ''' </summary>
    Public Const MAX_POOL_SIZE As Integer = 1000

    ''' <summary>
    ''' Each call opens a new FbConnection that the caller owns and must close or dispose. On any
    ''' failure the error is logged and Nothing is returned, and the WithConnection methods below
    ''' check for that.
    ''' </summary>
    Public Function GetConnection() As FbConnection
        Try
            Dim myConnection As New FbConnection(_connectionString)
            myConnection.Open()
            Return myConnection
        Catch ex As Exception
            _Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The charset is fixed to UTF8 and the pool size to MAX_POOL_SIZE, whatever the caller passes.
    ''' </summary>
    Private Function GetConnectionString(DataSource As String, Database As String, User As String, Password As String) As String
        Dim fbstringbuilder As New FbConnectionStringBuilder
        fbstringbuilder.DataSource = DataSource
        fbstringbuilder.Database = Database
        fbstringbuilder.UserID = User
        fbstringbuilder.Password = Password
        fbstringbuilder.Charset = "UTF8"
        fbstringbuilder.MaxPoolSize = MAX_POOL_SIZE
        Return fbstringbuilder.ToString
    End Function

    Public ReadOnly Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
    End Property

    ''' <summary>
    ''' Strips a leading prefix of four dot-separated groups of one to three digits followed by a
    ''' colon, then returns only the file name of the remaining path. For example, 'data\main.fdb'
    ''' with such a prefix gives 'main.fdb'. Any other kind of host prefix is left in place.
    ''' </summary>
    Public ReadOnly Property DatabaseName() As String
        Get
            Dim PathRegEx As New Regex("^\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}:")
            Dim DatabaseString As String
            DatabaseString = PathRegEx.Replace(_connectionDatabase, "")
            Dim DatabaseFile As New FileInfo(DatabaseString)
            Return DatabaseFile.Name
        End Get
    End Property

    Public Enum TransactionMode
        <Description("Use no transaction, neither internal nor external")>
        NoTransaction = 0
        <Description("Use the transaction supplied in the Transaction Parameter")>
        ExternalTransaction
        <Description("Create an internal transaction on the fly")>
        WithTransaction
    End Enum

    ''' <summary>
    ''' NoTransaction gives Nothing. ExternalTransaction passes the caller's transaction through
    ''' unchanged, which may itself be Nothing. WithTransaction, or any other value, starts a new
    ''' transaction on the given connection.
    ''' </summary>
    Private Function MaybeGetTransaction(Connection As FbConnection, Mode As TransactionMode, Transaction As FbTransaction) As FbTransaction
        Select Case Mode
            Case TransactionMode.NoTransaction
                Return Nothing
            Case TransactionMode.ExternalTransaction
                Return Transaction
            Case Else
                Return Connection.BeginTransaction
        End Select
    End Function

    ''' <summary>
    ''' Only WithTransaction commits; the other modes leave an external transaction for its owner to
    ''' commit. A failed commit is logged and reported as False rather than thrown.
    ''' </summary>
    Private Function MaybeCommitTransaction(Transaction As FbTransaction, TransactionMode As TransactionMode) As Boolean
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

    Public Function ExecuteNonQueryWithConnection(ByVal SqlCommand As String, ByVal Connection As FbConnection, Optional ByVal TransactionMode As TransactionMode = TransactionMode.WithTransaction, Optional ByVal Transaction As FbTransaction = Nothing) As Boolean
        _Logger.Debug("Executing Non-Query: {0}", SqlCommand)
        If Connection Is Nothing Then
            _Logger.Warn("Connection is nothing!")
            Return False
        End If

        ' Obtained before the Try so that myTransaction is in scope for the commit in the Finally
        ' block.
        Dim myTransaction = MaybeGetTransaction(Connection, TransactionMode, Transaction)
        Dim myCommitted As Boolean

        Try
            Dim myCommand As New FbCommand
            myCommand.CommandText = SqlCommand
            myCommand.Connection = Connection
            ' ExternalTransaction mode with no transaction supplied leaves the command without
            ' one.
            If Not IsNothing(myTransaction) Then
                myCommand.Transaction = myTransaction
            End If

            myCommand.ExecuteNonQuery()

            _Logger.Debug("Command executed!")
        Catch ex As Exception
            _Logger.Error(ex, $"Error in ExecuteNonQuery while executing command: [{SqlCommand}]")
            _Logger.Warn($"Unexpected error in ExecuteNonQueryWithConnection: [{SqlCommand}]")
            Throw ex
        Finally
            myCommitted = MaybeCommitTransaction(myTransaction, TransactionMode)
        End Try

        ' Reached only when the command succeeded; failures are rethrown above. A failed commit
        ' gives False.
        Return myCommitted
    End Function

    ''' <summary>
    ''' When no connection can be opened, Using skips disposing Nothing and
    ''' ExecuteNonQueryWithConnection returns False.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal SqlCommand As String) As Boolean
        Using myConnection = GetConnection()
            Return ExecuteNonQueryWithConnection(SqlCommand, myConnection, TransactionMode.WithTransaction, Nothing)
        End Using
    End Function

    ''' <summary>
    ''' Runs on the transaction's own connection in ExternalTransaction mode, so committing stays
    ''' with the caller.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal SqlCommand As String, ByVal Transaction As FbTransaction) As Boolean
        Using myConnection = GetConnection()
            Return ExecuteNonQueryWithConnection(SqlCommand, Transaction.Connection, TransactionMode.ExternalTransaction, Transaction)
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as an Object, or Nothing when no connection was
    ''' given or the query yields no row.
    ''' </summary>
    Public Function GetScalarValueWithConnection(ByVal SqlQuery As String, ByVal Connection As FbConnection, Optional ByVal TransactionMode As TransactionMode = TransactionMode.WithTransaction, Optional ByVal Transaction As FbTransaction = Nothing)
        _Logger.Debug("Fetching Scalar-Value: {0}", SqlQuery)
        If Connection Is Nothing Then
            _Logger.Warn("Connection is nothing!")
            Return Nothing
        End If

        Dim myTransaction = MaybeGetTransaction(Connection, TransactionMode, Transaction)

        Dim MyScalar
        Try
            Dim myCommand As New FbCommand
            myCommand.CommandText = SqlQuery
            myCommand.Connection = Connection
            myCommand.Transaction = myTransaction
            MyScalar = myCommand.ExecuteScalar()
        Catch ex As Exception
            _Logger.Error(ex, $"Error in ReturnScalar while executing command: [{SqlQuery}]")
            Throw ex
        Finally
            MaybeCommitTransaction(myTransaction, TransactionMode)
        End Try
        Return MyScalar
    End Function

    Public Function GetScalarValue(ByVal SqlQuery As String)
        ' The Using block also closes the connection when the query throws.
        Using Conn = GetConnection()
            Dim myScalar = GetScalarValueWithConnection(SqlQuery, Conn, TransactionMode.WithTransaction)
            If Not IsNothing(Conn) Then Conn.Close()
            Return myScalar
        End Using
    End Function


    ''' <summary>
    ''' Defaults to NoTransaction, unlike the other two command kinds. The filled table is always
    ''' named DDRESULT, and an empty result still gives an empty table; Nothing is returned only
    ''' when no connection was given.
    ''' </summary>
    Public Function GetDatatableWithConnection(ByVal SqlQuery As String, ByVal Connection As FbConnection, Optional ByVal TransactionMode As TransactionMode = TransactionMode.NoTransaction, Optional ByVal Transaction As FbTransaction = Nothing) As DataTable
        _Logger.Debug("Fetching Datatable: {0}", SqlQuery)
        If Connection Is Nothing Then
            _Logger.Warn("Connection is nothing!")
            Return Nothing
        End If

        Dim myTransaction = MaybeGetTransaction(Connection, TransactionMode, Transaction)

        Dim myDataTable As New DataTable
        myDataTable.TableName = "DDRESULT"
        Try
            Dim myDataAdapter As New FbDataAdapter(New FbCommand With {
                .CommandText = SqlQuery,
                .Connection = Connection,
                .Transaction = myTransaction
            })
            myDataAdapter.Fill(myDataTable)
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn("Error in GetDatatableWithConnection while executing command: [{0}]", SqlQuery)
            Throw ex
        Finally
            MaybeCommitTransaction(myTransaction, TransactionMode)
        End Try
        Return myDataTable
    End Function

    Public Function GetDatatable(ByVal SqlQuery As String, Optional ByVal TransactionMode As TransactionMode = TransactionMode.NoTransaction, Optional ByVal Transaction As FbTransaction = Nothing) As DataTable
        Try
            Using Conn = GetConnection()
                ' A supplied transaction can only run on its own connection, so that connection is
                ' used when present and the freshly opened Conn is used otherwise.
                Dim myDataTable = GetDatatableWithConnection(SqlQuery, If(Transaction IsNot Nothing AndAlso Transaction.Connection IsNot Nothing, Transaction.Connection, Conn), TransactionMode, Transaction)
                If Not IsNothing(Conn) Then Conn.Close()
                Return myDataTable
            End Using
        Catch ex As Exception
            _Logger.Error(ex)
            _Logger.Warn("Error in GetDatatable while executing command: '{0}'", SqlQuery)
            Throw ex
        End Try
    End Function

End Class
