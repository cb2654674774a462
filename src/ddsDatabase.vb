' Caches DataTables keyed by upper-cased SQL text and declares the query, non-query and scalar
' calls a database wrapper offers, each with or without a timeout.
Imports System.Data

Public Class TableCache
  Private Items As Dictionary(Of String, DataTable)

  Public Sub New()
    Items = New Dictionary(Of String, DataTable)
  End Sub

  Public Function [Get](SQLCommand As String)
    Dim Result = Nothing
    ' Upper-casing makes commands that differ only in letter case share one entry; a miss returns
    ' Nothing.
    Dim CacheKey As String = SQLCommand.ToUpper
    If Items.ContainsKey(CacheKey) Then
      Result = Items(CacheKey)
    End If
    Return Result
  End Function

  Public Sub SaveTable(SQLCommand As String, Table As DataTable)
    ' The indexer overwrites any table already saved under the same upper-cased command.
    Items(SQLCommand.ToUpper) = Table
  End Sub

End Class

Public Interface IDatabase
  Function GetDatatable(SqlCommand As String, Timeout As Integer) As DataTable
  Function GetDatatable(SqlCommand As String) As DataTable
  Function ExecuteNonQuery(SQLCommand As String, Timeout As Integer) As Boolean
  Function ExecuteNonQuery(SQLCommand As String) As Boolean
  Function GetScalarValue(SQLQuery As String, Timeout As Integer) As Object
  Function GetScalarValue(SQLQuery As String) As Object
End Interface
