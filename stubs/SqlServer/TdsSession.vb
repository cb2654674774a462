' Part of the SQL Server stand-in (see Program.vb): one client connection. A reader thread cuts the
' client's packets into messages; this class answers them one by one on a PostgreSQL connection.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Threading
Imports Npgsql

Public Class TdsSession
    Private Const PACKET_SIZE As Integer = 4096
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly COLLATION As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Const MSG_SQLBATCH As Byte = 1
    Private Const MSG_RPC As Byte = 3
    Private Const MSG_ATTENTION As Byte = 6
    Private Const MSG_TRANSACTION As Byte = 14
    Private Const MSG_LOGIN7 As Byte = 16
    Private Const MSG_PRELOGIN As Byte = 18

    Private Const DONE_MORE As Integer = &H1
    Private Const DONE_ERROR As Integer = &H2
    Private Const DONE_COUNT As Integer = &H10
    Private Const DONE_ATTN As Integer = &H20

    Private Const TYPE_INTN As Byte = &H26
    Private Const TYPE_BITN As Byte = &H68
    Private Const TYPE_DECIMALN As Byte = &H6A
    Private Const TYPE_FLTN As Byte = &H6D
    Private Const TYPE_NVARCHAR As Byte = &HE7

    Private ReadOnly _Client As TcpClient
    Private ReadOnly _Stream As NetworkStream
    Private ReadOnly _PgHost As String
    Private ReadOnly _PgPort As Integer
    Private ReadOnly _Messages As New BlockingCollection(Of Message)
    Private _Connection As NpgsqlConnection
    Private _CurrentCommand As NpgsqlCommand
    Private _TransactionId As Long = 0
    Private _InTransaction As Boolean = False

    Private Class Message
        Public Type As Byte
        Public Status As Byte
        Public Data As Byte()
    End Class

    Public Sub New(Client As TcpClient, PgHost As String, PgPort As Integer)
        _Client = Client
        _Stream = Client.GetStream()
        _PgHost = PgHost
        _PgPort = PgPort
    End Sub

#Region "Connection"

    Public Sub Run()
        Dim Reader As New Thread(AddressOf ReadMessages) With {.IsBackground = True}
        Reader.Start()
        Try
            For Each Request In _Messages.GetConsumingEnumerable()
                If Not Answer(Request) Then Exit For
            Next
        Catch ex As Exception
            Console.WriteLine($"Session ended: {ex.Message}")
        Finally
            _Connection?.Dispose()
            _Client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets until the client goes away. An attention cancels the statement that runs.
    ''' </summary>
    Private Sub ReadMessages()
        Try
            Do
                Dim Request = ReadMessage()
                If Request Is Nothing Then Exit Do
                If Request.Type = MSG_ATTENTION Then _CurrentCommand?.Cancel()
                _Messages.Add(Request)
            Loop
        Catch ex As Exception
        Finally
            _Messages.CompleteAdding()
        End Try
    End Sub

    Private Function ReadMessage() As Message
        Dim Result As New Message
        Dim Data As New MemoryStream()
        Dim Header(7) As Byte
        Do
            If Not ReadExactly(Header) Then Return Nothing
            If Data.Length = 0 Then
                Result.Type = Header(0)
                Result.Status = Header(1)
            End If
            Dim Body(((CInt(Header(2)) << 8) Or Header(3)) - 9) As Byte
            If Not ReadExactly(Body) Then Return Nothing
            Data.Write(Body, 0, Body.Length)
        Loop Until (Header(1) And 1) = 1
        Result.Data = Data.ToArray()
        Return Result
    End Function

    Private Function ReadExactly(Buffer As Byte()) As Boolean
        Dim Offset = 0
        While Offset < Buffer.Length
            Dim Count = _Stream.Read(Buffer, Offset, Buffer.Length - Offset)
            If Count = 0 Then Return False
            Offset += Count
        End While
        Return True
    End Function

    Private Sub Send(Tokens As MemoryStream)
        Dim Data = Tokens.ToArray()
        Dim Offset = 0
        Dim PacketId = 1
        Do
            Dim Count = Math.Min(PACKET_SIZE - 8, Data.Length - Offset)
            Dim Last = Offset + Count >= Data.Length
            Dim Header As Byte() = {4, CByte(If(Last, 1, 0)), CByte((Count + 8) >> 8), CByte((Count + 8) And &HFF), 0, 0, CByte(PacketId And &HFF), 0}
            _Stream.Write(Header, 0, 8)
            _Stream.Write(Data, Offset, Count)
            Offset += Count
            PacketId += 1
        Loop Until Offset >= Data.Length
        _Stream.Flush()
    End Sub

    ''' <summary>
    ''' Answers one message; False ends the session.
    ''' </summary>
    Private Function Answer(Request As Message) As Boolean
        Dim Tokens As New MemoryStream()
        Dim Writer As New BinaryWriter(Tokens, Encoding.Unicode)
        ' A pooled connection that is reused asks for a reset; its open transaction is rolled back.
        If (Request.Status And &H8) <> 0 AndAlso _InTransaction Then
            Execute("ROLLBACK")
            _InTransaction = False
        End If
        Select Case Request.Type
            Case MSG_PRELOGIN
                WritePreLogin(Writer)
            Case MSG_LOGIN7
                If Not Login(Request.Data, Writer) Then
                    Send(Tokens)
                    Return False
                End If
            Case MSG_SQLBATCH
                RunBatch(Encoding.Unicode.GetString(Request.Data, HeadersLength(Request.Data), Request.Data.Length - HeadersLength(Request.Data)), Writer)
            Case MSG_TRANSACTION
                RunTransactionRequest(Request.Data, Writer)
            Case MSG_RPC
                RunProcedure(Request.Data, Writer)
            Case MSG_ATTENTION
                WriteDone(Writer, DONE_ATTN, 0)
            ' Message types that SQL Server accepts beyond these, such as bulk load, are answered
            ' here with error 50000 and not carried out.
            Case Else
                WriteError(Writer, 50000, $"Request type {Request.Type} is not supported by the stand-in.")
                WriteDone(Writer, DONE_ERROR, 0)
        End Select
        Send(Tokens)
        Return True
    End Function

    Private Shared Function HeadersLength(Data As Byte()) As Integer
        Return BitConverter.ToInt32(Data, 0)
    End Function

#End Region

#Region "Login"

    Private Sub WritePreLogin(Writer As BinaryWriter)
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then their data.
        Dim Options As Byte()() = {
            New Byte() {15, 0, 7, &HD0, 0, 0},
            New Byte() {2},
            New Byte() {0},
            New Byte() {},
            New Byte() {0}}
        Dim Offset = Options.Length * 5 + 1
        For Index = 0 To Options.Length - 1
            Writer.Write(CByte(Index))
            Writer.Write(CByte(Offset >> 8)) : Writer.Write(CByte(Offset And &HFF))
            Writer.Write(CByte(0)) : Writer.Write(CByte(Options(Index).Length))
            Offset += Options(Index).Length
        Next
        Writer.Write(CByte(&HFF))
        For Each Value In Options
            Writer.Write(Value)
        Next
    End Sub

    Private Shared Function LoginText(Data As Byte(), Position As Integer) As String
        Return Encoding.Unicode.GetString(Data, BitConverter.ToUInt16(Data, Position), BitConverter.ToUInt16(Data, Position + 2) * 2)
    End Function

    Private Function Login(Data As Byte(), Writer As BinaryWriter) As Boolean
        Dim User = LoginText(Data, 40)
        Dim Database = LoginText(Data, 68)
        ' The password is scrambled: every byte has its nibbles swapped, then is XORed with A5.
        Dim Scrambled = New ArraySegment(Of Byte)(Data, BitConverter.ToUInt16(Data, 44), BitConverter.ToUInt16(Data, 46) * 2).ToArray()
        For Index = 0 To Scrambled.Length - 1
            Dim Value = Scrambled(Index) Xor &HA5
            Scrambled(Index) = CByte(((Value << 4) And &HF0) Or (Value >> 4))
        Next
        Dim Builder As New NpgsqlConnectionStringBuilder With {
            .Host = _PgHost, .Port = _PgPort, .Username = User, .Password = Encoding.Unicode.GetString(Scrambled), .Pooling = False}
        If Database <> "" Then Builder.Database = Database
        Try
            _Connection = New NpgsqlConnection(Builder.ConnectionString)
            _Connection.Open()
        Catch ex As Exception
            WriteError(Writer, 18456, $"Login failed for user '{User}'. {ex.Message}", 14)
            WriteDone(Writer, DONE_ERROR, 0)
            Return False
        End Try

        Dim ProgramName = "SQL Server stand-in"
        Writer.Write(CByte(&HAD))
        Writer.Write(CUShort(1 + 4 + 1 + ProgramName.Length * 2 + 4))
        Writer.Write(CByte(1))
        Writer.Write(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(Writer, ProgramName)
        Writer.Write(New Byte() {15, 0, 7, &HD0})
        WriteEnvChange(Writer, 1, _Connection.Database, "master")
        WriteEnvChange(Writer, 4, PACKET_SIZE.ToString(), PACKET_SIZE.ToString())
        Writer.Write(CByte(&HE3))
        Writer.Write(CUShort(1 + 1 + COLLATION.Length + 1))
        Writer.Write(CByte(7))
        Writer.Write(CByte(COLLATION.Length)) : Writer.Write(COLLATION)
        Writer.Write(CByte(0))
        WriteDone(Writer, 0, 0)
        Return True
    End Function

#End Region

#Region "Batches and transactions"

    Private Function NewCommand(Text As String) As NpgsqlCommand
        Dim Command As New NpgsqlCommand(Text, _Connection)
        Command.CommandTimeout = 0
        _CurrentCommand = Command
        Return Command
    End Function

    Private Sub Execute(Text As String)
        Try
            Using Command = NewCommand(Text)
                Command.ExecuteNonQuery()
            End Using
        Finally
            _CurrentCommand = Nothing
        End Try
    End Sub

    Private Sub RunBatch(Text As String, Writer As BinaryWriter)
        Try
            Using Command = NewCommand(Text)
                Using Reader = Command.ExecuteReader()
                    Do
                        If Reader.FieldCount > 0 Then WriteResultSet(Reader, Writer)
                    Loop While Reader.NextResult()
                    WriteDone(Writer, If(Reader.RecordsAffected >= 0, DONE_COUNT, 0), Math.Max(Reader.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            ' Every statement error gets number 50000 and PostgreSQL's message text, where SQL
            ' Server would give its own error number, state and line.
            WriteError(Writer, 50000, If(TryCast(ex, Npgsql.PostgresException)?.MessageText, ex.Message))
            WriteDone(Writer, DONE_ERROR, 0)
        Finally
            _CurrentCommand = Nothing
        End Try
    End Sub

    Private Sub RunTransactionRequest(Data As Byte(), Writer As BinaryWriter)
        ' Only begin, commit and rollback are handled. The isolation level and transaction name in
        ' the request are ignored, and other requests, such as save points, fail, whereas SQL
        ' Server honours them.
        Dim RequestType = BitConverter.ToUInt16(Data, HeadersLength(Data))
        Try
            Select Case RequestType
                Case 5
                    Execute("BEGIN")
                    _InTransaction = True
                    _TransactionId += 1
                    WriteTransactionChange(Writer, 8, _TransactionId, 0)
                Case 7
                    Execute("COMMIT")
                    _InTransaction = False
                    WriteTransactionChange(Writer, 9, 0, _TransactionId)
                Case 8
                    Execute("ROLLBACK")
                    _InTransaction = False
                    WriteTransactionChange(Writer, 10, 0, _TransactionId)
                Case Else
                    Throw New NotSupportedException($"Transaction request {RequestType} is not supported by the stand-in.")
            End Select
            WriteDone(Writer, 0, 0)
        Catch ex As Exception
            WriteError(Writer, 50000, ex.Message)
            WriteDone(Writer, DONE_ERROR, 0)
        End Try
    End Sub

#End Region

#Region "Stored procedures"

    Private Class Parameter
        Public Name As String
        Public IsOutput As Boolean
        Public Size As Byte
        Public Value As Object
    End Class

    ''' <summary>
    ''' Calls the PostgreSQL function of the procedure's name with the input parameters, and fills
    ''' the output parameters from the returned row's columns of the same name.
    ''' </summary>
    Private Sub RunProcedure(Data As Byte(), Writer As BinaryWriter)
        Dim Position = HeadersLength(Data)
        Try
            Dim NameLength = BitConverter.ToUInt16(Data, Position)
            ' Unlike SQL Server, procedures can only be called by name, and every parameter must
            ' be an integer (INTN) type. The function's own rows are not passed back as result
            ' sets.
            If NameLength = &HFFFF Then Throw New NotSupportedException("Procedures by id are not supported by the stand-in.")
            Dim ProcedureName = Encoding.Unicode.GetString(Data, Position + 2, NameLength * 2)
            Position += 2 + NameLength * 2 + 2
            Dim Parameters As New List(Of Parameter)
            While Position < Data.Length
                Dim Item As New Parameter
                Item.Name = Encoding.Unicode.GetString(Data, Position + 1, Data(Position) * 2)
                Position += 1 + Data(Position) * 2
                Item.IsOutput = (Data(Position) And 1) = 1
                If Data(Position + 1) <> TYPE_INTN Then Throw New NotSupportedException($"Parameter type {Data(Position + 1)} is not supported by the stand-in.")
                Item.Size = Data(Position + 2)
                Dim Length = Data(Position + 3)
                Item.Value = If(Length = 0, DBNull.Value, ReadInteger(Data, Position + 4, Length))
                Position += 4 + Length
                Parameters.Add(Item)
            End While

            Dim Inputs = Parameters.Where(Function(Item) Not Item.IsOutput).ToList()
            Dim Arguments = String.Join(", ", Inputs.Select(Function(Item, Index) $"{Item.Name.TrimStart("@"c)} => @p{Index}"))
            Dim Row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Using Command = NewCommand($"SELECT * FROM {ProcedureName}({Arguments})")
                For Index = 0 To Inputs.Count - 1
                    Command.Parameters.AddWithValue($"p{Index}", Inputs(Index).Value)
                Next
                Using Reader = Command.ExecuteReader()
                    If Reader.Read() Then
                        For Column = 0 To Reader.FieldCount - 1
                            Row(Reader.GetName(Column)) = Reader.GetValue(Column)
                        Next
                    End If
                End Using
            End Using

            For Ordinal = 0 To Parameters.Count - 1
                Dim Item = Parameters(Ordinal)
                If Not Item.IsOutput Then Continue For
                Dim Value As Object = Nothing
                Row.TryGetValue(Item.Name.TrimStart("@"c), Value)
                Writer.Write(CByte(&HAC))
                Writer.Write(CUShort(Ordinal))
                WriteBVarChar(Writer, Item.Name)
                Writer.Write(CByte(1))
                Writer.Write(0) : Writer.Write(CUShort(1))
                Writer.Write(TYPE_INTN) : Writer.Write(Item.Size)
                WriteInteger(Writer, Item.Size, Value)
            Next
            Writer.Write(CByte(&H79)) : Writer.Write(0)
            WriteDone(Writer, 0, 0, &HFE)
        Catch ex As Exception
            WriteError(Writer, 50000, If(TryCast(ex, Npgsql.PostgresException)?.MessageText, ex.Message))
            WriteDone(Writer, DONE_ERROR, 0, &HFE)
        Finally
            _CurrentCommand = Nothing
        End Try
    End Sub

    Private Shared Function ReadInteger(Data As Byte(), Position As Integer, Length As Integer) As Object
        Select Case Length
            Case 1 : Return CShort(Data(Position))
            Case 2 : Return BitConverter.ToInt16(Data, Position)
            Case 4 : Return BitConverter.ToInt32(Data, Position)
            Case Else : Return BitConverter.ToInt64(Data, Position)
        End Select
    End Function

#End Region

#Region "Result sets"

    Private Enum ColumnKind
        [Integer]
        Float
        [Decimal]
        Bit
        Text
    End Enum

    Private Sub WriteResultSet(Reader As NpgsqlDataReader, Writer As BinaryWriter)
        Dim Count = Reader.FieldCount
        Dim Kinds(Count - 1) As ColumnKind
        Dim Sizes(Count - 1) As Byte
        Dim Scales(Count - 1) As Byte
        For Column = 0 To Count - 1
            ' Only integer, floating, decimal and boolean columns keep a numeric type. Every other
            ' column, dates and binary included, is sent as nvarchar(max) text in its invariant
            ' string form, where SQL Server would send the column's own type.
            Select Case Type.GetTypeCode(Reader.GetFieldType(Column))
                Case TypeCode.Int16 : Kinds(Column) = ColumnKind.Integer : Sizes(Column) = 2
                Case TypeCode.Int32 : Kinds(Column) = ColumnKind.Integer : Sizes(Column) = 4
                Case TypeCode.Int64 : Kinds(Column) = ColumnKind.Integer : Sizes(Column) = 8
                Case TypeCode.Single : Kinds(Column) = ColumnKind.Float : Sizes(Column) = 4
                Case TypeCode.Double : Kinds(Column) = ColumnKind.Float : Sizes(Column) = 8
                Case TypeCode.Decimal : Kinds(Column) = ColumnKind.Decimal : Sizes(Column) = 17
                Case TypeCode.Boolean : Kinds(Column) = ColumnKind.Bit : Sizes(Column) = 1
                Case Else : Kinds(Column) = ColumnKind.Text
            End Select
        Next

        ' The rows are read first: a decimal column's scale is the largest among its values.
        Dim Rows As New List(Of Object())
        While Reader.Read()
            Dim Values(Count - 1) As Object
            For Column = 0 To Count - 1
                Values(Column) = If(Reader.IsDBNull(Column), Nothing, Reader.GetValue(Column))
                If Kinds(Column) = ColumnKind.Decimal AndAlso Values(Column) IsNot Nothing Then
                    Scales(Column) = Math.Max(Scales(Column), CDec(Values(Column)).Scale)
                End If
            Next
            Rows.Add(Values)
        End While

        Writer.Write(CByte(&H81))
        Writer.Write(CUShort(Count))
        For Column = 0 To Count - 1
            Writer.Write(0) : Writer.Write(CUShort(1))
            Select Case Kinds(Column)
                Case ColumnKind.Integer : Writer.Write(TYPE_INTN) : Writer.Write(Sizes(Column))
                Case ColumnKind.Float : Writer.Write(TYPE_FLTN) : Writer.Write(Sizes(Column))
                Case ColumnKind.Bit : Writer.Write(TYPE_BITN) : Writer.Write(Sizes(Column))
                ' Decimal columns always claim precision 38 and the largest scale found among the
                ' returned values, not the declared precision and scale that SQL Server would
                ' report.
                Case ColumnKind.Decimal : Writer.Write(TYPE_DECIMALN) : Writer.Write(Sizes(Column)) : Writer.Write(CByte(38)) : Writer.Write(Scales(Column))
                Case ColumnKind.Text : Writer.Write(TYPE_NVARCHAR) : Writer.Write(CUShort(&HFFFF)) : Writer.Write(COLLATION)
            End Select
            WriteBVarChar(Writer, Reader.GetName(Column))
        Next

        For Each Values In Rows
            Writer.Write(CByte(&HD1))
            For Column = 0 To Count - 1
                Dim Value = Values(Column)
                Select Case Kinds(Column)
                    Case ColumnKind.Integer
                        WriteInteger(Writer, Sizes(Column), Value)
                    Case ColumnKind.Float
                        If Value Is Nothing Then
                            Writer.Write(CByte(0))
                        ElseIf Sizes(Column) = 4 Then
                            Writer.Write(CByte(4)) : Writer.Write(CSng(Value))
                        Else
                            Writer.Write(CByte(8)) : Writer.Write(CDbl(Value))
                        End If
                    Case ColumnKind.Bit
                        If Value Is Nothing Then Writer.Write(CByte(0)) Else Writer.Write(CByte(1)) : Writer.Write(CByte(If(CBool(Value), 1, 0)))
                    Case ColumnKind.Decimal
                        WriteDecimal(Writer, Value, Scales(Column))
                    Case ColumnKind.Text
                        If Value Is Nothing Then
                            Writer.Write(ULong.MaxValue)
                        Else
                            Dim Bytes = Encoding.Unicode.GetBytes(Convert.ToString(Value, CultureInfo.InvariantCulture))
                            Writer.Write(CULng(Bytes.Length))
                            If Bytes.Length > 0 Then Writer.Write(Bytes.Length) : Writer.Write(Bytes)
                            Writer.Write(0)
                        End If
                End Select
            Next
        Next
        WriteDone(Writer, DONE_MORE Or DONE_COUNT, Rows.Count)
    End Sub

    Private Shared Sub WriteInteger(Writer As BinaryWriter, Size As Byte, Value As Object)
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Writer.Write(CByte(0))
            Return
        End If
        Writer.Write(Size)
        Select Case Size
            Case 1 : Writer.Write(CByte(Value))
            Case 2 : Writer.Write(CShort(Value))
            Case 4 : Writer.Write(CInt(Value))
            Case Else : Writer.Write(CLng(Value))
        End Select
    End Sub

    Private Shared Sub WriteDecimal(Writer As BinaryWriter, Value As Object, Scale As Byte)
        If Value Is Nothing Then
            Writer.Write(CByte(0))
            Return
        End If
        Dim Number = CDec(Value)
        Dim Bits = Decimal.GetBits(Number)
        Dim Mantissa = (New BigInteger(Bits(2) And &HFFFFFFFFL) << 64) Or (New BigInteger(Bits(1) And &HFFFFFFFFL) << 32) Or New BigInteger(Bits(0) And &HFFFFFFFFL)
        Dim Digits = Mantissa * BigInteger.Pow(10, Scale - Number.Scale)
        Dim Bytes(15) As Byte
        Digits.ToByteArray(isUnsigned:=True).CopyTo(Bytes, 0)
        Writer.Write(CByte(17))
        Writer.Write(CByte(If(Number < 0, 0, 1)))
        Writer.Write(Bytes)
    End Sub

#End Region

#Region "Tokens"

    Private Shared Sub WriteBVarChar(Writer As BinaryWriter, Text As String)
        Writer.Write(CByte(Text.Length))
        Writer.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    Private Shared Sub WriteEnvChange(Writer As BinaryWriter, Type As Byte, NewValue As String, OldValue As String)
        Writer.Write(CByte(&HE3))
        Writer.Write(CUShort(3 + (NewValue.Length + OldValue.Length) * 2))
        Writer.Write(Type)
        WriteBVarChar(Writer, NewValue)
        WriteBVarChar(Writer, OldValue)
    End Sub

    ''' <summary>
    ''' Begin (8), commit (9) or rollback (10) with the 8-byte transaction descriptor; 0 is left out.
    ''' </summary>
    Private Shared Sub WriteTransactionChange(Writer As BinaryWriter, Type As Byte, NewValue As Long, OldValue As Long)
        Writer.Write(CByte(&HE3))
        Writer.Write(CUShort(3 + If(NewValue = 0, 0, 8) + If(OldValue = 0, 0, 8)))
        Writer.Write(Type)
        For Each Value In {NewValue, OldValue}
            If Value = 0 Then
                Writer.Write(CByte(0))
            Else
                Writer.Write(CByte(8)) : Writer.Write(Value)
            End If
        Next
    End Sub

    Private Shared Sub WriteError(Writer As BinaryWriter, Number As Integer, Text As String, Optional Severity As Byte = 16)
        Writer.Write(CByte(&HAA))
        Writer.Write(CUShort(4 + 1 + 1 + 2 + Text.Length * 2 + 1 + 1 + 4))
        Writer.Write(Number)
        Writer.Write(CByte(1))
        Writer.Write(Severity)
        Writer.Write(CUShort(Text.Length))
        Writer.Write(Encoding.Unicode.GetBytes(Text))
        Writer.Write(CByte(0))
        Writer.Write(CByte(0))
        Writer.Write(1)
    End Sub

    Private Shared Sub WriteDone(Writer As BinaryWriter, Status As Integer, RowCount As Long, Optional Token As Byte = &HFD)
        Writer.Write(Token)
        Writer.Write(CUShort(Status))
        Writer.Write(CUShort(0))
        Writer.Write(RowCount)
    End Sub

#End Region

End Class
