' Connects with MSSQLServer, creates a table, inserts two rows, reads them back and prints them.
' The connection string is the first argument; by default the SQL Server stand-in on 127.0.0.1,14330.
Imports SelviRex.Modules.Database
Imports SelviRex.Modules.Logging

Module Program
    Sub Main(Args As String())
        Dim ConnectionString = If(Args.Length > 0, Args(0), "Server=127.0.0.1,14330;Database=selvirex;User Id=selvirex;Password=selvirex")
        Dim Database As New MSSQLServer(New LogConfig(), ConnectionString)
        If Not Database.DBInitialized Then
            Console.WriteLine("Could not connect.")
            Environment.Exit(1)
        End If

        Database.ExecuteNonQuery("DROP TABLE IF EXISTS FRUITS")
        Database.ExecuteNonQuery("CREATE TABLE FRUITS (ID INTEGER, NAME VARCHAR(50))")
        Database.ExecuteNonQuery("INSERT INTO FRUITS VALUES (1, 'apple')")
        Database.ExecuteNonQuery("INSERT INTO FRUITS VALUES (2, 'pear')")

        For Each Row As DataRow In Database.GetDatatable("SELECT ID, NAME FROM FRUITS ORDER BY ID").Rows
            Console.WriteLine($"{Row("ID")}: {Row("NAME")}")
        Next
    End Sub
End Module
