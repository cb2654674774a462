Imports SelviRex.Modules.Logging
Imports FirebirdSql.Data.FirebirdClient
Imports NLog
Imports SelviRex.Modules.Encryption
Imports System.Timers
Imports System.Data
Imports System.Data.OleDb

Public Class TableCache
  Private Items As Dictionary(Of String, System.Data.DataTable)

  Public Sub New()
    Items = New Dictionary(Of String, System.Data.DataTable)
  End Sub

  Public Function [Get](SQLCommand As String)
    Dim Result = Nothing
    Dim SQLCommand2 As String
    ' The key is the upper-cased query text, so queries differing only in letter case, even
    ' inside string literals, share one cached table. A Nothing query throws here.
    SQLCommand2 = (SQLCommand).ToUpper
    If Items.ContainsKey(SQLCommand2) Then
      Result = Items(SQLCommand2)
    Else
    End If
    ' Returns Nothing when no table is cached for the query.
    Return Result
  End Function

  Public Function SaveTable(SQLCommand As String, Table As DataTable)
    Dim Result = Nothing
    Items(SQLCommand.ToUpper) = Table
    Return Result
  End Function

End Class

Public Interface IDatabase
  Function GetDatatable(SqlCommand As String, Timeout As Integer) As DataTable
  Function GetDatatable(SqlCommand As String) As DataTable
  Function ExecuteNonQuery(SQLCommand As String, Timeout As Integer) As Boolean
  Function ExecuteNonQuery(SQLCommand As String) As Boolean
  Function GetScalarValue(SQLQuery As String, Timeout As Integer) As Object
  Function GetScalarValue(SQLQuery As String) As Object
End Interface
