''' <summary>
''' Provider names as strings; compare against these, not literal text.
''' </summary>
Public Class Constants
    Public Const PROVIDER_MSSQL As String = "MS-SQL"
    Public Const PROVIDER_ORACLE As String = "ORACLE"
    Public Const PROVIDER_ODBC As String = "ODBC"

    ''' <summary>
    ''' In seconds: the default of the Oracle constructors' optional Timeout and MSSQLServer.TIMEOUT_DEFAULT.
    ''' </summary>
    Public Const DEFAULT_TIMEOUT As Integer = 120
End Class
