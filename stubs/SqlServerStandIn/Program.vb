' SQL Server stand-in, not SQL Server: SynchroServer's start script and tests use it because no SQL
' Server can be had on these machines. It listens on 127.0.0.1 and speaks the part of TDS 7.4 that
' Mono's System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches and RPC
' sp_executesql), and hands every statement to PostgreSQL through Npgsql after rewriting the T-SQL
' forms that the program's own SQL uses (see TSql).
'
' Arguments: --port 1433 --user sa --password secret --pg "Host=127.0.0.1;Port=55432;Username=postgres"
' The database named in the login is the PostgreSQL database that the session uses.
Option Strict On

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Data
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

Module Program

    Friend LoginUser As String = "sa"
    Friend LoginPassword As String = String.Empty
    Friend PgConnection As String = "Host=127.0.0.1;Username=postgres"

    Sub Main(args As String())
        Dim port As Integer = 1433
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--user" : LoginUser = args(i + 1)
                Case "--password" : LoginPassword = args(i + 1)
                Case "--pg" : PgConnection = args(i + 1)
            End Select
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim session As New Session(listener.AcceptTcpClient())
            Dim worker As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

End Module

''' <summary>One client connection: reads TDS messages and answers each.</summary>
Friend Class Session

    Private Const DONE_MORE As Integer = &H1
    Private Const DONE_ERROR As Integer = &H2
    Private Const DONE_COUNT As Integer = &H10
    Private Const TOKEN_DONE As Byte = &HFD
    Private Const TOKEN_DONEPROC As Byte = &HFE
    Private Const TOKEN_DONEINPROC As Byte = &HFF

    ' PRELOGIN answer: VERSION 13.0.2000, ENCRYPTION 2 (not supported), INSTOPT 0, MARS 0.
    Private Shared ReadOnly PreloginAnswer As Byte() = {
        0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
        13, 0, 7, 208, 0, 0, 2, 0, 0}

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private pg As NpgsqlConnection
    Private pgTransaction As NpgsqlTransaction
    Private packetId As Byte

    Public Sub New(client As TcpClient)
        Me.client = client
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreloginAnswer)
                    Case &H10 : If Not Login(message) Then Exit Do
                    Case &H1 : Batch(message)
                    Case &H3 : Rpc(message)
                    Case &HE : Transaction(message)
                    Case &H6
                        Dim t As New TokenWriter()
                        t.Done(TOKEN_DONE, &H20, 0)
                        Send(t.ToArray())
                    Case Else : Exit Do
                End Select
            Loop
        Catch ex As IOException
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            payload.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return payload.ToArray()
        Loop
    End Function

    Private Function ReadExactly(buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim count As Integer = stream.Read(buffer, offset, buffer.Length - offset)
            If count = 0 Then Return False
            offset += count
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as tabular-result packets of at most 4096 bytes.</summary>
    Private Sub Send(tokens As Byte())
        Dim offset As Integer = 0
        Dim last As Boolean
        Do
            ' The packet size is fixed at 4096 here and no packet-size ENVCHANGE is sent, whereas
            ' SQL Server uses the size that the client asks for in LOGIN7.
            Dim count As Integer = Math.Min(4096 - 8, tokens.Length - offset)
            last = offset + count >= tokens.Length
            Dim packet(count + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((count + 8) >> 8)
            packet(3) = CByte((count + 8) And &HFF)
            packetId = CByte((packetId + 1) And &HFF)
            packet(6) = packetId
            Array.Copy(tokens, offset, packet, 8, count)
            stream.Write(packet, 0, packet.Length)
            offset += count
        Loop Until last
    End Sub

    Private Function Login(message As Byte()) As Boolean
        Dim user As String = LoginField(message, 40, False)
        Dim password As String = LoginField(message, 44, True)
        Dim database As String = LoginField(message, 68, False)
        Dim t As New TokenWriter()
        If user <> LoginUser OrElse password <> LoginPassword Then
            t.ErrorToken(18456, 14, "Login failed for user '" & user & "'.")
            t.Done(TOKEN_DONE, DONE_ERROR, 0)
            Send(t.ToArray())
            Return False
        End If
        Try
            pg = New NpgsqlConnection(PgConnection & ";Database=" & database)
            pg.Open()
        Catch ex As Exception
            t.ErrorToken(4060, 11, "Cannot open database """ & database & """ requested by the login. The login failed. " & ex.Message)
            t.Done(TOKEN_DONE, DONE_ERROR, 0)
            Send(t.ToArray())
            Return False
        End Try
        ' Only the database and collation changes are sent, whereas SQL Server also reports
        ' language and packet size and sends INFO messages at login.
        t.EnvChange(1, database)
        t.Collation()
        t.LoginAck()
        t.Done(TOKEN_DONE, 0, 0)
        Send(t.ToArray())
        Return True
    End Function

    ''' <summary>
    ''' A LOGIN7 text field from its offset and length (in characters). The password's bytes had
    ''' their nibbles swapped and were XORed with 0xA5, as TDS sends it.
    ''' </summary>
    Private Shared Function LoginField(message As Byte(), at As Integer, isPassword As Boolean) As String
        Dim offset As Integer = BitConverter.ToUInt16(message, at)
        Dim bytes(BitConverter.ToUInt16(message, at + 2) * 2 - 1) As Byte
        Array.Copy(message, offset, bytes, 0, bytes.Length)
        If isPassword Then
            For i As Integer = 0 To bytes.Length - 1
                Dim b As Integer = bytes(i) Xor &HA5
                bytes(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function

    ''' <summary>A SQL batch: ALL_HEADERS, then the text.</summary>
    Private Sub Batch(message As Byte())
        Dim start As Integer = BitConverter.ToInt32(message, 0)
        Execute(Encoding.Unicode.GetString(message, start, message.Length - start), New List(Of NpgsqlParameter), False)
    End Sub

    ''' <summary>An RPC call of sp_executesql: statement, parameter list, then the values.</summary>
    Private Sub Rpc(message As Byte())
        Dim r As New PacketReader(message, BitConverter.ToInt32(message, 0))
        Dim nameLength As Integer = r.U16()
        Dim proc As String = If(nameLength = &HFFFF, "#" & r.U16(), r.Chars(nameLength))
        r.U16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        Try
            While r.Position < message.Length
                Dim name As String = r.Chars(r.U8())
                r.U8()
                values.Add(New KeyValuePair(Of String, Object)(name, r.Value()))
            End While
            ' Here any procedure but sp_executesql, by name or by ID 10, gets error 2812, whereas
            ' SQL Server runs any stored procedure that exists.
            If proc <> "#10" AndAlso Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Could not find stored procedure '" & proc & "'.")
            End If
        Catch ex As Exception
            Dim t As New TokenWriter()
            t.ErrorToken(2812, 16, ex.Message)
            t.Done(TOKEN_DONEPROC, DONE_ERROR, 0)
            Send(t.ToArray())
            Return
        End Try
        Dim parameters As New List(Of NpgsqlParameter)
        ' The first value is the statement and the second is the parameter declaration, which is
        ' skipped; SQL Server types each parameter by that declaration, while PostgreSQL infers
        ' the type here.
        For Each value As KeyValuePair(Of String, Object) In values.Skip(2)
            parameters.Add(New NpgsqlParameter(value.Key, NpgsqlDbType.Unknown) With {.Value = value.Value})
        Next
        Execute(CStr(values(0).Value), parameters, True)
    End Sub

    ''' <summary>
    ''' A transaction manager request: begin (5) with SqlClient's isolation level, commit (7) or
    ''' roll back (8); the answer names the transaction by an 8-byte descriptor.
    ''' </summary>
    Private Sub Transaction(message As Byte())
        Dim r As New PacketReader(message, BitConverter.ToInt32(message, 0))
        Dim request As Integer = r.U16()
        ' Every transaction gets descriptor 1 and a session holds only one, whereas SQL Server
        ' hands out a distinct descriptor for each transaction.
        Dim descriptor As Byte() = BitConverter.GetBytes(1L)
        Dim t As New TokenWriter()
        Try
            Select Case request
                Case 5
                    ' Level 0, which in TDS means no change, begins ReadCommitted here, whereas
                    ' SQL Server keeps the session's current level.
                    Dim levels As IsolationLevel() = {IsolationLevel.ReadCommitted, IsolationLevel.ReadUncommitted, IsolationLevel.ReadCommitted,
                        IsolationLevel.RepeatableRead, IsolationLevel.Serializable, IsolationLevel.Snapshot}
                    pgTransaction = pg.BeginTransaction(levels(r.U8()))
                    t.TransactionChange(8, descriptor, {})
                Case 7, 8
                    If request = 7 Then pgTransaction.Commit() Else pgTransaction.Rollback()
                    pgTransaction = Nothing
                    t.TransactionChange(CByte(request + 2), {}, descriptor)
                Case Else
                    ' Save points (9) and promotion (6) end here with error 50000, though SQL
                    ' Server takes them.
                    Throw New NotSupportedException("The stand-in takes no transaction request " & request & ".")
            End Select
            t.Done(TOKEN_DONE, 0, 0)
        Catch ex As Exception
            t = New TokenWriter()
            t.ErrorToken(50000, 16, ex.Message)
            t.Done(TOKEN_DONE, DONE_ERROR, 0)
        End Try
        Send(t.ToArray())
    End Sub

    ''' <summary>
    ''' Runs the statements on PostgreSQL and answers with their result sets and row counts, or with
    ''' an error token for a statement that fails.
    ''' </summary>
    Private Sub Execute(sql As String, parameters As List(Of NpgsqlParameter), isRpc As Boolean)
        Dim done As Byte = If(isRpc, TOKEN_DONEINPROC, TOKEN_DONE)
        Dim more As Integer = If(isRpc, DONE_MORE, 0)
        Dim t As New TokenWriter()
        Try
            Using command As New NpgsqlCommand(TSql.Rewrite(sql), pg)
                command.Parameters.AddRange(parameters.ToArray())
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            Dim kinds As Byte() = t.ColumnMetadata(reader)
                            Dim rows As Long = 0
                            While reader.Read()
                                t.Row(reader, kinds)
                                rows += 1
                            End While
                            t.Done(done, DONE_MORE Or DONE_COUNT, rows)
                        End If
                    Loop While reader.NextResult()
                    Dim affected As Integer = reader.RecordsAffected
                    ' Npgsql's RecordsAffected totals all the statements, so one final DONE
                    ' carries the sum, whereas SQL Server sends a DONE with its own count after
                    ' each statement.
                    t.Done(done, more Or If(affected >= 0, DONE_COUNT, 0), Math.Max(affected, 0))
                End Using
            End Using
        Catch ex As Exception
            t = New TokenWriter()
            Dim postgres As PostgresException = TryCast(ex, PostgresException)
            ' Every failure becomes error 50000 at severity 16 with PostgreSQL's text, not SQL
            ' Server's own numbers, such as 2627 for a duplicate key.
            t.ErrorToken(50000, 16, If(postgres Is Nothing, ex.Message, postgres.MessageText))
            t.Done(done, more Or DONE_ERROR, 0)
        End Try
        If isRpc Then
            t.ReturnStatus()
            t.Done(TOKEN_DONEPROC, 0, 0)
        End If
        Send(t.ToArray())
    End Sub

End Class

''' <summary>Reads the parts of a client message in TDS's little-endian order.</summary>
Friend Class PacketReader

    Private ReadOnly data As Byte()
    Public Position As Integer

    Public Sub New(data As Byte(), position As Integer)
        Me.data = data
        Me.Position = position
    End Sub

    Public Function Bytes(count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    Public Function U8() As Integer
        Position += 1
        Return data(Position - 1)
    End Function

    Public Function U16() As Integer
        Return BitConverter.ToUInt16(Bytes(2), 0)
    End Function

    Public Function I32() As Integer
        Return BitConverter.ToInt32(Bytes(4), 0)
    End Function

    Public Function Chars(count As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(count * 2))
    End Function

    ''' <summary>
    ''' A parameter's TYPE_INFO and value, as text that PostgreSQL casts by context: the types
    ''' that SqlClient sends for strings, numbers, bits and dates.
    ''' </summary>
    Public Function Value() As Object
        Dim type As Integer = U8()
        Select Case type
            Case &HE7, &HEF
                Dim maximum As Integer = U16()
                Bytes(5)
                If maximum = &HFFFF Then Return Plp()
                Dim length As Integer = U16()
                If length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(Bytes(length))
            Case &H63
                I32()
                Bytes(5)
                Dim length As Integer = I32()
                If length < 0 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(Bytes(length))
            Case &H26, &H68, &H6D, &H6F
                U8()
                Dim length As Integer = U8()
                If length = 0 Then Return DBNull.Value
                Dim b As Byte() = Bytes(length)
                Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                Select Case type
                    Case &H26
                        Select Case length
                            Case 1 : Return b(0).ToString(culture)
                            Case 2 : Return BitConverter.ToInt16(b, 0).ToString(culture)
                            Case 4 : Return BitConverter.ToInt32(b, 0).ToString(culture)
                            Case Else : Return BitConverter.ToInt64(b, 0).ToString(culture)
                        End Select
                    Case &H68 : Return If(b(0) = 0, "0", "1")
                    Case &H6D : Return If(length = 4, BitConverter.ToSingle(b, 0), BitConverter.ToDouble(b, 0)).ToString("R", culture)
                    Case Else
                        Dim moment As Date = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) * 10.0 / 3.0)
                        Return moment.ToString("yyyy-MM-dd HH:mm:ss.fff", culture)
                End Select
            Case Else
                ' Other types, such as binary, decimal or uniqueidentifier, make the call fail
                ' with error 2812 here, while SQL Server accepts them.
                Throw New NotSupportedException("The stand-in takes no parameter of TDS type 0x" & type.ToString("X2") & ".")
        End Select
    End Function

    ''' <summary>A partially length-prefixed value: total length, then chunks up to a zero one.</summary>
    Private Function Plp() As Object
        Dim total As Long = BitConverter.ToInt64(Bytes(8), 0)
        If total = -1 Then Return DBNull.Value
        Dim text As New MemoryStream()
        Do
            Dim chunk As Integer = I32()
            If chunk = 0 Then Exit Do
            text.Write(Bytes(chunk), 0, chunk)
        Loop
        Return Encoding.Unicode.GetString(text.ToArray())
    End Function

End Class

''' <summary>Writes the tokens of a reply in TDS's little-endian order.</summary>
Friend Class TokenWriter

    Private Const TYPE_INT As Byte = &H26
    Private Const TYPE_BIT As Byte = &H68
    Private Const TYPE_FLOAT As Byte = &H6D
    Private Const TYPE_DATETIME As Byte = &H6F
    Private Const TYPE_NVARCHAR As Byte = &HE7
    ' Latin1_General_CI_AS; values travel as UCS-2, so the code page is never used.
    Private Shared ReadOnly CollationBytes As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly buffer As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(buffer)

    Public Function ToArray() As Byte()
        w.Flush()
        Return buffer.ToArray()
    End Function

    Private Shared Function Text(value As String, wide As Boolean) As Byte()
        Dim chars As Byte() = Encoding.Unicode.GetBytes(value)
        Dim length As Byte() = If(wide, BitConverter.GetBytes(CUShort(value.Length)), New Byte() {CByte(value.Length)})
        Return length.Concat(chars).ToArray()
    End Function

    Private Sub Token(type As Byte, ParamArray parts As Byte()())
        Dim body As Byte() = parts.SelectMany(Function(p) p).ToArray()
        w.Write(type)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Public Sub Done(type As Byte, status As Integer, count As Long)
        w.Write(type)
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Public Sub ErrorToken(number As Integer, severity As Byte, message As String)
        Token(&HAA, BitConverter.GetBytes(number), {1, severity}, Text(message, True), Text("", False), Text("", False), BitConverter.GetBytes(1))
    End Sub

    Public Sub EnvChange(type As Byte, value As String)
        Token(&HE3, {type}, Text(value, False), Text("", False))
    End Sub

    ''' <summary>Begin (8), commit (9) or rollback (10) of a transaction, with its descriptor.</summary>
    Public Sub TransactionChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Token(&HE3, {type, CByte(newValue.Length)}, newValue, {CByte(oldValue.Length)}, oldValue)
    End Sub

    Public Sub Collation()
        Token(&HE3, {7, 5}, CollationBytes, {0})
    End Sub

    ''' <summary>TDS 7.4, as the server version 13.0.2000 that PRELOGIN named.</summary>
    Public Sub LoginAck()
        Token(&HAD, {1, &H74, 0, 0, 4}, Text("Microsoft SQL Server", False), {13, 0, 7, 208})
    End Sub

    Public Sub ReturnStatus()
        w.Write(CByte(&H79))
        w.Write(0)
    End Sub

    ''' <summary>Describes the columns; returns the TDS type that each one's values are sent as.</summary>
    Public Function ColumnMetadata(reader As NpgsqlDataReader) As Byte()
        Dim kinds(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            w.Write(0)
            w.Write(CUShort(1))
            Dim type As Type = reader.GetFieldType(i)
            ' Here a Decimal goes out as an 8-byte float, a date as datetime and any other type as
            ' nvarchar(max) text, and every column is marked nullable, whereas SQL Server sends
            ' decimal, date and each column's own type and nullability.
            If type Is GetType(Short) OrElse type Is GetType(Integer) OrElse type Is GetType(Long) Then
                kinds(i) = TYPE_INT
                w.Write(TYPE_INT)
                w.Write(CByte(Runtime.InteropServices.Marshal.SizeOf(type)))
            ElseIf type Is GetType(Boolean) Then
                kinds(i) = TYPE_BIT
                w.Write({TYPE_BIT, CByte(1)})
            ElseIf type Is GetType(Single) OrElse type Is GetType(Double) OrElse type Is GetType(Decimal) Then
                kinds(i) = TYPE_FLOAT
                w.Write({TYPE_FLOAT, CByte(8)})
            ElseIf type Is GetType(Date) OrElse type Is GetType(DateOnly) Then
                kinds(i) = TYPE_DATETIME
                w.Write({TYPE_DATETIME, CByte(8)})
            Else
                kinds(i) = TYPE_NVARCHAR
                w.Write(TYPE_NVARCHAR)
                w.Write(CUShort(&HFFFF))
                w.Write(CollationBytes)
            End If
            w.Write(Text(reader.GetName(i), False))
        Next
        Return kinds
    End Function

    Public Sub Row(reader As NpgsqlDataReader, kinds As Byte())
        w.Write(CByte(&HD1))
        For i As Integer = 0 To kinds.Length - 1
            Dim value As Object = reader.GetValue(i)
            If kinds(i) = TYPE_NVARCHAR Then
                If value Is DBNull.Value Then
                    w.Write(-1L)
                    Continue For
                End If
                Dim chars As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                w.Write(CLng(chars.Length))
                If chars.Length > 0 Then
                    w.Write(chars.Length)
                    w.Write(chars)
                End If
                w.Write(0)
            ElseIf value Is DBNull.Value Then
                w.Write(CByte(0))
            Else
                Select Case kinds(i)
                    Case TYPE_INT
                        Dim size As Integer = Runtime.InteropServices.Marshal.SizeOf(value.GetType())
                        w.Write(CByte(size))
                        w.Write(BitConverter.GetBytes(Convert.ToInt64(value)), 0, size)
                    Case TYPE_BIT
                        w.Write({CByte(1), If(CBool(value), CByte(1), CByte(0))})
                    Case TYPE_FLOAT
                        w.Write(CByte(8))
                        w.Write(Convert.ToDouble(value))
                    Case Else
                        Dim moment As Date = If(TypeOf value Is DateOnly, CType(value, DateOnly).ToDateTime(TimeOnly.MinValue), CDate(value))
                        w.Write(CByte(8))
                        w.Write((moment.Date - New Date(1900, 1, 1)).Days)
                        w.Write(CUInt(Math.Min(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3), 25919999)))
                End Select
            End If
        Next
    End Sub

End Class
