' Runs SQL through an ODBC data source named by a DSN. The WithConnection methods work on an open
' connection the caller supplies, while the short forms open one through GetConnection and close
' it. The constructor only tries one connection and logs any failure, and unlike the Firebird
' class it keeps no flag of the result. No transactions are used, and command errors are logged
' and rethrown.
Imports System.Data.Odbc
Imports SelviRex.Modules.Logging

Public Class ODBC
    Private _Logger As Logger
    Private _LogConfig As LogConfig

    Private _connectionDatasource As String
    Private _connectionUsername As String
    Private _connectionPassword As String
    Private _connectionString As String
    Public Sub New(ByVal LogConfig As LogConfig, ByVal Datasource As String, ByVal User As String, ByVal Password As String)
        Try
            _LogConfig = LogConfig
            _Logger = _LogConfig.GetLogger()
            _connectionDatasource = Datasource
            _connectionPassword = Password
            _connectionUsername = User
            _connectionString = GetConnectionString(Datasource, User, Password)

            _Logger.Debug("Connecting to database..")
            Dim Conn = GetConnection()
            If Conn Is Nothing Then
                Throw New Exceptions.DatabaseException
            End If
            Conn.Close()
            _Logger.Debug("Connection sucessfully established!")

        Catch ex As Exception
            _Logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an opened connection the caller must close, or Nothing after logging any failure.
    ''' </summary>
    Public Function GetConnection() As OdbcConnection
        Try
            Dim myConnection As New OdbcConnection(_connectionString)
            myConnection.Open()
            Return myConnection
        Catch ex As Exception
            _Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Places the values verbatim into the DSN, UID and PWD keys; for example 'Sales', 'u', 'p'
    ''' gives 'DSN=Sales;UID=u;PWD=p'.
    ''' </summary>
    Public Function GetConnectionString(Datasource As String, User As String, Password As String)
        Return String.Format("DSN={0};UID={1};PWD={2}", Datasource, User, Password)
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns an Object: the affected row count from
    ''' ExecuteNonQuery, or Nothing when no connection was given.
    ''' </summary>
    Public Function ExecuteNonQueryWithConnection(ByVal SqlQuery As String, ByVal Connection As OdbcConnection)
        _Logger.Debug("Fetching Non-Query: {0}", SqlQuery)
        If Connection Is Nothing Then
            _Logger.Warn("Connection is nothing!")
            Return Nothing
        End If

        Dim retval As Integer
        Try
            Dim MyCommand As New OdbcCommand(SqlQuery, Connection)
            retval = MyCommand.ExecuteNonQuery()
        Catch ex As Exception
            _Logger.Error(ex, $"Error in ExecuteNonQueryWithConnection while executing command: '{SqlQuery}'")
            Throw ex
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' The Object result is converted to Boolean on return. Nothing and a count of 0 give False and
    ''' any other count gives True, so an update that matches no rows also reports False.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal SqlCommand As String) As Boolean
        ' The Using block also closes the connection when the command throws.
        Using Conn = GetConnection()
            Dim retval = ExecuteNonQueryWithConnection(SqlCommand, Conn)
            If Conn IsNot Nothing Then Conn.Close()
            Return retval
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing both when no connection was given and
    ''' when the query yields no row.
    ''' </summary>
    Public Function GetScalarValueWithConnection(ByVal SqlQuery As String, ByVal Connection As OdbcConnection)
        _Logger.Debug("Fetching Datatable: {0}", SqlQuery)
        If Connection Is Nothing Then
            _Logger.Warn("Connection is nothing!")
            Return Nothing
        End If

        Dim MyScalar
        Try
            Dim MyCommand As New OdbcCommand(SqlQuery, Connection)
            MyScalar = MyCommand.ExecuteScalar()
        Catch ex As Exception
            _Logger.Error(ex, $"Error in GetDatatableWithConnection while executing command: '{SqlQuery}'")
            Throw ex
        End Try
        Return MyScalar
    End Function

    Public Function GetScalarValue(ByVal SqlQuery As String)
        Using Conn = GetConnection()
            Dim MyScalar = GetScalarValueWithConnection(SqlQuery, Conn)
            If Conn IsNot Nothing Then Conn.Close()
            Return MyScalar
        End Using
    End Function

    ''' <summary>
    ''' The table is named DDRESULT, as in the Firebird class. Nothing comes back only for a missing
    ''' connection, never for an empty result.
    ''' </summary>
    Public Function GetDatatableWithConnection(ByVal SqlQuery As String, Connection As OdbcConnection) As DataTable
        _Logger.Debug("Fetching Datatable: {0}", SqlQuery)
        Dim myDataTable As New DataTable
        myDataTable.TableName = "DDRESULT"

        If Connection Is Nothing Then
            _Logger.Warn("Connection is nothing!")
            Return Nothing
        End If

        Try
            Dim myDataAdapter As New OdbcDataAdapter(SqlQuery, Connection)
            myDataAdapter.Fill(myDataTable)
        Catch ex As Exception
            _Logger.Error(ex, $"Error in GetDatatableWithConnection while executing command: '{SqlQuery}'")
            Throw ex
        End Try
        Return myDataTable
    End Function

    ''' <summary>
    ''' A failed GetConnection passes Nothing down, so this returns Nothing rather than throwing.
    ''' </summary>
    Public Function GetDatatable(ByVal SqlQuery As String) As DataTable
        Using Conn = GetConnection()
            Dim MyDataTable = GetDatatableWithConnection(SqlQuery, Conn)
            If Conn IsNot Nothing Then Conn.Close()
            Return MyDataTable
        End Using
    End Function
End Class
