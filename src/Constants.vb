''' <summary>
''' Provider names as strings; compare against these, not literal text.
''' </summary>
Public Class Constants
    Public Const PROVIDER_MSSQL As String = "MS-SQL"
    Public Const PROVIDER_ORACLE As String = "ORACLE"
    Public Const PROVIDER_ODBC As String = "ODBC"

    ''' <summary>
    ''' Same value as the Oracle constructors' optional Timeout default.
    ''' </summary>
    Public Const DEFAULT_TIMEOUT As Integer = 120
End Class
