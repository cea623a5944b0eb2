' Stand-in for Microsoft SQL Server, which can't be had here. It speaks the part of SQL Server's
' wire protocol (TDS 7.4) that System.Data.SqlClient uses for this library's calls, turns the
' T-SQL into PostgreSQL (TSql.vb, TSql.sql) and hands the work on to a local PostgreSQL.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports Npgsql

Module Program

    Sub Main()
        Dim port As Integer = CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14333"))
        Dim pgConnString As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PG"), "Host=127.0.0.1;Port=54333;Username=postgres;Database=market")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), pgConnString)
            Dim thread As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

End Module

''' <summary>One client connection: reads TDS messages and answers them from PostgreSQL.</summary>
Class TdsSession

    Private Const TokenDone As Byte = &HFD
    Private Const TokenDoneProc As Byte = &HFE
    Private Const TokenDoneInProc As Byte = &HFF
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _pgConnString As String
    Private _pg As NpgsqlConnection
    Private _transaction As NpgsqlTransaction
    Private _transactionId As Long
    Private _packetSize As Integer = 4096

    Sub New(ByVal client As TcpClient, ByVal pgConnString As String)
        _client = client
        _stream = client.GetStream()
        _pgConnString = pgConnString
    End Sub

    Sub Run()
        Try
            Do
                Dim messageType As Byte
                Dim message As Byte() = ReadMessage(messageType)
                If message Is Nothing Then Exit Do
                Dim reader As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
                Select Case messageType
                    Case 18 : SendPrelogin()
                    Case 16 : Login(reader)
                    Case 1 : SqlBatch(reader)
                    Case 3 : Rpc(reader)
                    Case 14 : TransactionRequest(reader)
                    ' SQL Server cancels the running request on an attention; messages here are
                    ' handled one at a time, so only the acknowledgement (DONE with status 0x20)
                    ' is sent.
                    Case 6 : Send(Done(New TokenWriter, TokenDone, &H20, 0))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("connection closed: " & ex.Message)
        Finally
            If _pg IsNot Nothing Then _pg.Dispose()
            _client.Close()
        End Try
    End Sub

    ' ---- packets ----

    Private Function ReadMessage(ByRef messageType As Byte) As Byte()
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            messageType = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadExactly(ByVal buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim count As Integer = _stream.Read(buffer, offset, buffer.Length - offset)
            If count = 0 Then Return False
            offset += count
        End While
        Return True
    End Function

    Private Sub Send(ByVal tokens As TokenWriter, Optional ByVal messageType As Byte = 4)
        Dim data As Byte() = tokens.ToArray()
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(_packetSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = messageType
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, size)
            _stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    ' ---- login ----

    Private Sub SendPrelogin()
        Dim w As New TokenWriter
        ' Options: VERSION, ENCRYPTION (not supported, so no TLS), INSTOPT, THREADID, MARS (off).
        Dim lengths As Integer() = {6, 1, 1, 4, 1}
        Dim offset As Integer = lengths.Length * 5 + 1
        For i As Integer = 0 To lengths.Length - 1
            w.Write(CByte(i))
            w.WriteBigEndian16(offset)
            w.WriteBigEndian16(lengths(i))
            offset += lengths(i)
        Next
        w.Write(CByte(&HFF))
        w.Write(New Byte() {15, 0, 7, &HD0, 0, 0})
        w.Write(New Byte() {2, 0, 0, 0, 0, 0, 0})
        Send(w)
    End Sub

    Private Sub Login(ByVal reader As BinaryReader)
        Dim message As Byte() = CType(reader.BaseStream, MemoryStream).ToArray()
        Dim requestedSize As Integer = BitConverter.ToInt32(message, 8)
        ' Only the database name is taken from the login record; the user name and password are
        ' never checked, where SQL Server authenticates them, and every login uses the PostgreSQL
        ' credentials from the connection string.
        Dim database As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        Dim w As New TokenWriter
        Try
            Dim builder As New NpgsqlConnectionStringBuilder(_pgConnString)
            If database <> "" Then builder.Database = database
            _pg = New NpgsqlConnection(builder.ConnectionString)
            _pg.Open()
        Catch ex As Exception
            Console.Error.WriteLine("login: " & ex.Message)
            WriteError(w, ex.Message)
            Send(Done(w, TokenDone, &H2, 0))
            Return
        End Try
        If database = "" Then database = _pg.Database
        Dim oldSize As Integer = _packetSize
        If requestedSize >= 512 Then _packetSize = requestedSize
        EnvChange(w, 1, Sub(x) x.WriteBVarChar(database), Sub(x) x.WriteBVarChar("master"))
        EnvChange(w, 7, Sub(x) x.WriteBVarByte(Collation), Sub(x) x.WriteBVarByte(New Byte() {}))
        EnvChange(w, 4, Sub(x) x.WriteBVarChar(_packetSize.ToString()), Sub(x) x.WriteBVarChar(oldSize.ToString()))
        Dim ack As New TokenWriter
        ack.Write(CByte(1))
        ack.Write(New Byte() {&H74, 0, 0, 4})
        ack.WriteBVarChar("Microsoft SQL Server")
        ack.Write(New Byte() {15, 0, 7, &HD0})
        w.Write(CByte(&HAD))
        w.WriteBlock(ack)
        If (message(27) And &H10) <> 0 Then
            ' FEATUREEXTACK that acknowledges none of the requested features.
            w.Write(New Byte() {&HAE, &HFF})
        End If
        Send(Done(w, TokenDone, 0, 0))
    End Sub

    ' ---- requests ----

    Private Shared Sub SkipAllHeaders(ByVal reader As BinaryReader)
        reader.BaseStream.Position = reader.ReadUInt32()
    End Sub

    Private Sub SqlBatch(ByVal reader As BinaryReader)
        SkipAllHeaders(reader)
        Dim text As String = Encoding.Unicode.GetString(reader.ReadBytes(CInt(reader.BaseStream.Length - reader.BaseStream.Position)))
        Send(Execute(text, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False))
    End Sub

    ''' <summary>sp_executesql: the statement, its declarations, then the named values.</summary>
    Private Sub Rpc(ByVal reader As BinaryReader)
        SkipAllHeaders(reader)
        Dim nameLength As Integer = reader.ReadUInt16()
        Dim procName As String
        If nameLength = &HFFFF Then
            procName = If(reader.ReadUInt16() = 10, "sp_executesql", "?")
        Else
            procName = Encoding.Unicode.GetString(reader.ReadBytes(nameLength * 2))
        End If
        reader.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While reader.BaseStream.Position < reader.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
            reader.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(reader)))
        End While
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 2 To values.Count - 1
            parameters(If(values(i).Key.StartsWith("@"), values(i).Key, "@" & values(i).Key)) = values(i).Value
        Next
        If Not procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim w As New TokenWriter
            WriteError(w, "Only sp_executesql is supported, not " & procName)
            Send(Done(w, TokenDoneProc, &H2, 0))
            Return
        End If
        Send(Execute(CStr(values(0).Value), parameters, True))
    End Sub

    ''' <summary>Reads TYPE_INFO and the value of one RPC parameter.</summary>
    Private Shared Function ReadValue(ByVal reader As BinaryReader) As Object
        Dim typeId As Byte = reader.ReadByte()
        Select Case typeId
            Case &H1F ' NULL
                Return Nothing
            Case &H26 ' INTN
                reader.ReadByte()
                Select Case reader.ReadByte()
                    Case 0 : Return Nothing
                    Case 1 : Return reader.ReadByte()
                    Case 2 : Return reader.ReadInt16()
                    Case 4 : Return reader.ReadInt32()
                    Case Else : Return reader.ReadInt64()
                End Select
            Case &HE7, &HEF ' NVARCHAR, NCHAR
                Dim maxLength As Integer = reader.ReadUInt16()
                reader.ReadBytes(5)
                Dim bytes As Byte() = ReadBytesValue(reader, maxLength)
                Return If(bytes Is Nothing, Nothing, Encoding.Unicode.GetString(bytes))
            Case &H63 ' NTEXT
                reader.ReadInt32()
                reader.ReadBytes(5)
                Dim length As Integer = reader.ReadInt32()
                Return If(length = -1, Nothing, Encoding.Unicode.GetString(reader.ReadBytes(length)))
            Case &HA5, &HAD ' BIGVARBINARY, BIGBINARY
                Return ReadBytesValue(reader, reader.ReadUInt16())
            ' Only NULL, integer, Unicode string and binary parameters are read; types SQL Server
            ' accepts, such as bit, float, decimal or date and time values, throw here, and since
            ' Rpc does not catch the throw, the whole connection is closed instead of an error
            ' being returned.
            Case Else
                Throw New NotSupportedException("parameter type 0x" & typeId.ToString("X2"))
        End Select
    End Function

    Private Shared Function ReadBytesValue(ByVal reader As BinaryReader, ByVal maxLength As Integer) As Byte()
        If maxLength <> &HFFFF Then
            Dim length As Integer = reader.ReadUInt16()
            Return If(length = &HFFFF, Nothing, reader.ReadBytes(length))
        End If
        If reader.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk As Integer = CInt(reader.ReadUInt32())
            If chunk = 0 Then Exit Do
            data.Write(reader.ReadBytes(chunk), 0, chunk)
        Loop
        Return data.ToArray()
    End Function

    Private Sub TransactionRequest(ByVal reader As BinaryReader)
        SkipAllHeaders(reader)
        ' The isolation level and name that may follow the request type are ignored, so
        ' PostgreSQL's default level applies where SQL Server would use the requested one; save
        ' points and other requests get an error.
        Dim requestType As Integer = reader.ReadUInt16()
        Dim w As New TokenWriter
        Dim descriptor As Byte() = BitConverter.GetBytes(_transactionId)
        Try
            Select Case requestType
                Case 5 ' begin
                    _transaction = _pg.BeginTransaction()
                    _transactionId += 1
                    descriptor = BitConverter.GetBytes(_transactionId)
                    EnvChange(w, 8, Sub(x) x.WriteBVarByte(descriptor), Sub(x) x.WriteBVarByte(New Byte() {}))
                Case 7, 8 ' commit, rollback
                    If requestType = 7 Then _transaction.Commit() Else _transaction.Rollback()
                    _transaction = Nothing
                    EnvChange(w, CByte(requestType + 2), Sub(x) x.WriteBVarByte(New Byte() {}), Sub(x) x.WriteBVarByte(descriptor))
                Case Else
                    Throw New NotSupportedException("transaction request " & requestType)
            End Select
            Send(Done(w, TokenDone, 0, 0))
        Catch ex As Exception
            Console.Error.WriteLine("transaction: " & ex.Message)
            w = New TokenWriter
            WriteError(w, ex.Message)
            Send(Done(w, TokenDone, &H2, 0))
        End Try
    End Sub

    ' ---- results ----

    Private Function Execute(ByVal text As String, ByVal parameters As Dictionary(Of String, Object), ByVal isRpc As Boolean) As TokenWriter
        Dim w As New TokenWriter
        Dim doneToken As Byte = If(isRpc, TokenDoneInProc, TokenDone)
        Try
            Using command As New NpgsqlCommand(TSql.Translate(text, parameters), _pg, _transaction)
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    Do
                        Dim count As Long = reader.RecordsAffected
                        If reader.FieldCount > 0 Then count = WriteRows(w, reader)
                        Dim more As Boolean = reader.NextResult()
                        Done(w, doneToken, If(more Or isRpc, &H11, &H10), Math.Max(count, 0))
                        If Not more Then Exit Do
                    Loop
                End Using
            End Using
            If isRpc Then
                w.Write(CByte(&H79))
                w.Write(0)
                Done(w, TokenDoneProc, 0, 0)
            End If
        Catch ex As Exception
            Console.Error.WriteLine("failed: " & text & vbLf & "  " & ex.Message)
            w = New TokenWriter
            WriteError(w, ex.Message)
            Done(w, If(isRpc, TokenDoneProc, TokenDone), &H2, 0)
        End Try
        Return w
    End Function

    ''' <summary>COLMETADATA and one ROW per row; the rows are read first to find each decimal column's scale.</summary>
    Private Shared Function WriteRows(ByVal w As TokenWriter, ByVal reader As NpgsqlDataReader) As Long
        Dim columnCount As Integer = reader.FieldCount
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(columnCount - 1) As Object
            For i As Integer = 0 To columnCount - 1
                row(i) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
            Next
            rows.Add(row)
        End While
        Dim types(columnCount - 1) As Type
        Dim scales(columnCount - 1) As Integer
        w.Write(CByte(&H81))
        w.Write(CUShort(columnCount))
        For i As Integer = 0 To columnCount - 1
            types(i) = reader.GetFieldType(i)
            w.Write(0)
            w.Write(CUShort(1))
            Select Case types(i)
                ' smallint values are sent as 4-byte integers and real values as 8-byte floats, so
                ' the client gets Int32 and Double where SQL Server would give Int16 and Single.
                Case GetType(Integer), GetType(Short) : w.Write(New Byte() {&H26, 4})
                Case GetType(Long) : w.Write(New Byte() {&H26, 8})
                Case GetType(Boolean) : w.Write(New Byte() {&H68, 1})
                Case GetType(Double), GetType(Single) : w.Write(New Byte() {&H6D, 8})
                Case GetType(DateTime) : w.Write(New Byte() {&H6F, 8})
                Case GetType(Byte()) : w.Write(New Byte() {&HA5, &HFF, &HFF})
                Case GetType(Decimal)
                    For Each row As Object() In rows
                        If row(i) IsNot Nothing Then scales(i) = Math.Max(scales(i), (Decimal.GetBits(CDec(row(i)))(3) >> 16) And &HFF)
                    Next
                    ' Every decimal column is declared with precision 38 and the largest scale
                    ' among the returned rows (0 when there are none or all are NULL), where SQL
                    ' Server sends the column's declared precision and scale.
                    w.Write(New Byte() {&H6A, 17, 38, CByte(scales(i))})
                Case Else
                    ' Any other field type is declared nvarchar(max) and sent as its
                    ' invariant-culture text, so values SQL Server would send typed, such as
                    ' GUIDs, reach the client as strings.
                    w.Write(New Byte() {&HE7, &HFF, &HFF})
                    w.Write(Collation)
            End Select
            Dim name As String = reader.GetName(i)
            w.WriteBVarChar(If(name = "?column?", "", name))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To columnCount - 1
                WriteValue(w, types(i), scales(i), row(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Shared Sub WriteValue(ByVal w As TokenWriter, ByVal type As Type, ByVal scale As Integer, ByVal value As Object)
        Dim isPlp As Boolean = Not {GetType(Integer), GetType(Short), GetType(Long), GetType(Boolean), GetType(Double), GetType(Single), GetType(DateTime), GetType(Decimal)}.Contains(type)
        If value Is Nothing Then
            If isPlp Then w.Write(&HFFFFFFFFFFFFFFFFUL) Else w.Write(CByte(0))
            Return
        End If
        Select Case type
            Case GetType(Integer), GetType(Short)
                w.Write(CByte(4))
                w.Write(CInt(value))
            Case GetType(Long)
                w.Write(CByte(8))
                w.Write(CLng(value))
            Case GetType(Boolean)
                w.Write(CByte(1))
                w.Write(If(CBool(value), CByte(1), CByte(0)))
            Case GetType(Double), GetType(Single)
                w.Write(CByte(8))
                w.Write(CDbl(value))
            Case GetType(DateTime)
                Dim moment As DateTime = CDate(value)
                w.Write(CByte(8))
                w.Write(CInt((moment.Date - New DateTime(1900, 1, 1)).TotalDays))
                w.Write(CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3)))
            Case GetType(Decimal)
                Dim amount As Decimal = CDec(value)
                Dim magnitude As Byte() = New BigInteger(Math.Abs(amount) * CDec(Math.Pow(10, scale))).ToByteArray()
                Dim digits(15) As Byte
                Array.Copy(magnitude, digits, Math.Min(16, magnitude.Length))
                w.Write(CByte(17))
                w.Write(If(amount < 0, CByte(0), CByte(1)))
                w.Write(digits)
            Case Else
                Dim bytes As Byte() = If(TypeOf value Is Byte(), CType(value, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)))
                w.Write(CULng(bytes.Length))
                If bytes.Length > 0 Then
                    w.Write(bytes.Length)
                    w.Write(bytes)
                End If
                w.Write(0)
        End Select
    End Sub

    ' ---- tokens ----

    Private Shared Function Done(ByVal w As TokenWriter, ByVal token As Byte, ByVal status As Integer, ByVal count As Long) As TokenWriter
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(count)
        Return w
    End Function

    Private Shared Sub WriteError(ByVal w As TokenWriter, ByVal message As String)
        Dim body As New TokenWriter
        ' Every error carries number 50000, state 1 and severity 16, where SQL Server reports each
        ' error's own number, state and severity.
        body.Write(50000)
        body.Write(CByte(1))
        body.Write(CByte(16))
        body.Write(CUShort(message.Length))
        body.Write(Encoding.Unicode.GetBytes(message))
        body.WriteBVarChar("standin")
        body.WriteBVarChar("")
        body.Write(1)
        w.Write(CByte(&HAA))
        w.WriteBlock(body)
    End Sub

    Private Shared Sub EnvChange(ByVal w As TokenWriter, ByVal changeType As Byte, ByVal newValue As Action(Of TokenWriter), ByVal oldValue As Action(Of TokenWriter))
        Dim body As New TokenWriter
        body.Write(changeType)
        newValue(body)
        oldValue(body)
        w.Write(CByte(&HE3))
        w.WriteBlock(body)
    End Sub

End Class

''' <summary>Little-endian token stream with the TDS string and block forms.</summary>
Class TokenWriter
    Inherits BinaryWriter

    Sub New()
        MyBase.New(New MemoryStream, Encoding.Unicode)
    End Sub

    Function ToArray() As Byte()
        Return CType(BaseStream, MemoryStream).ToArray()
    End Function

    Sub WriteBigEndian16(ByVal value As Integer)
        Write(CByte(value >> 8))
        Write(CByte(value And &HFF))
    End Sub

    Sub WriteBVarChar(ByVal text As String)
        Write(CByte(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Sub WriteBVarByte(ByVal bytes As Byte())
        Write(CByte(bytes.Length))
        Write(bytes)
    End Sub

    ''' <summary>A USHORT length, then the body.</summary>
    Sub WriteBlock(ByVal body As TokenWriter)
        Dim bytes As Byte() = body.ToArray()
        Write(CUShort(bytes.Length))
        Write(bytes)
    End Sub

End Class
