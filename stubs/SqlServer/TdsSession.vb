' Stand-in for SQL Server: one client connection, speaking the part of TDS 7.4 that SqlClient uses
' (prelogin without encryption, login, SQL batches, sp_executesql calls, rows, counts and errors).
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Friend Class TdsSession

    Private Const PacketSize = 4096
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _out As New MemoryStream()
    Private ReadOnly _writer As New BinaryWriter(_out, Encoding.Unicode)
    Private _db As SqliteConnection

    Public Sub New(client As TcpClient)
        _client = client
        _stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(message)
                    Case &H1 : Batch(message)
                    Case &H3 : Rpc(message)
                    ' An attention gets only a bare acknowledgement. Each request here runs to the
                    ' end before the next message is read, so nothing is cancelled, unlike SQL
                    ' Server, which stops the running request.
                    Case &H6 : Done(&HFD, &H20, 0)
                End Select
                Send()
            Loop
        Catch ex As IOException
        Finally
            If _db IsNot Nothing Then _db.Close()
            _client.Close()
        End Try
    End Sub

    ''' <summary>One whole message, read packet by packet up to the end-of-message flag.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header = ReadBytes(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            message.Write(ReadBytes(header(2) * 256 + header(3) - 8), 0, header(2) * 256 + header(3) - 8)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadBytes(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read = 0
        While read < count
            Dim n = _stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends what was written as a tabular result, in packets.</summary>
    Private Sub Send()
        Dim data = _out.ToArray()
        _out.SetLength(0)
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + size = data.Length
            Dim header As Byte() = {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, packetId, 0}
            _stream.Write(header, 0, 8)
            _stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Sub Prelogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then the option data.
        Dim options As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                 13, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        _writer.Write(options)
    End Sub

    ''' <summary>
    ''' The user name and password are never read, so every login succeeds, and an empty database
    ''' name means master. SQL Server checks the credentials, uses the login's default database and
    ''' refuses a database that does not exist. OpenCatalog creates such a database here instead.
    ''' </summary>
    Private Sub Login(message As Byte())
        Dim catalog = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), 2 * BitConverter.ToUInt16(message, 70))
        If catalog = "" Then catalog = "master"
        _db = OpenCatalog(catalog)

        EnvChange(1, BVarChar(catalog), BVarChar("master"))
        EnvChange(7, {5, 9, 4, &HD0, 0, &H34}, {0})
        Dim ack As New MemoryStream()
        Using w As New BinaryWriter(ack, Encoding.Unicode)
            w.Write({1, &H74, 0, 0, 4})
            w.Write(BVarChar("Microsoft SQL Server"))
            w.Write({13, 0, 7, &HD0})
        End Using
        Token(&HAD, ack.ToArray())
        Done(&HFD, 0, 0)
    End Sub

    Private Sub Batch(message As Byte())
        Dim headers = BitConverter.ToInt32(message, 0)
        Execute(Encoding.Unicode.GetString(message, headers, message.Length - headers), New List(Of SqliteParameter), False)
    End Sub

    ''' <summary>sp_executesql: the statement, the declaration of its parameters, then their values.</summary>
    Private Sub Rpc(message As Byte())
        Dim reader As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        reader.BaseStream.Position = BitConverter.ToInt32(message, 0)
        Dim nameLength = reader.ReadUInt16()
        Dim procedure = If(nameLength = &HFFFF, CStr(reader.ReadUInt16()), Encoding.Unicode.GetString(reader.ReadBytes(2 * nameLength)))
        reader.ReadUInt16()
        Dim values As New List(Of SqliteParameter)
        While reader.BaseStream.Position < message.Length
            Dim name = Encoding.Unicode.GetString(reader.ReadBytes(2 * reader.ReadByte()))
            reader.ReadByte()
            values.Add(New SqliteParameter(name, ReadValue(reader)))
        End While
        ' Only sp_executesql runs here, called by name or by its procedure ID 10. SQL Server would
        ' also run any stored procedure the database defines.
        If procedure <> "10" AndAlso procedure.ToLower() <> "sp_executesql" Then
            SendError(2812, $"Could not find stored procedure '{procedure}'.", True)
            Return
        End If
        Execute(CStr(values(0).Value), values.Skip(2).ToList(), True)
    End Sub

    ''' <summary>A parameter's value after its TYPE_INFO, as SqlClient sends the types it maps to.</summary>
    Private Function ReadValue(reader As BinaryReader) As Object
        Dim type = reader.ReadByte()
        Select Case type
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                Dim maxLength = reader.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then reader.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(reader)
                Else
                    Dim length = reader.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, reader.ReadBytes(length))
                End If
                If data Is Nothing Then Return DBNull.Value
                If type = &HA5 OrElse type = &HAD Then Return data
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.Default.GetString(data))
            Case &H6A, &H6C
                reader.ReadBytes(2)
                Dim scale = reader.ReadByte()
                Dim length = reader.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive = reader.ReadByte() = 1
                Dim magnitude = reader.ReadBytes(length - 1).Concat(New Byte(11) {}).ToArray()
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale)
            Case &H28, &H2A
                Dim scale = If(type = &H2A, reader.ReadByte(), 0)
                Dim length = reader.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim bytes = reader.ReadBytes(length)
                Dim time = bytes.Take(length - 3).Concat(New Byte(7) {}).ToArray()
                Dim days = bytes(length - 3) + bytes(length - 2) * 256 + bytes(length - 1) * 65536
                Return New DateTime(1, 1, 1).AddDays(days).AddTicks(CLng(BitConverter.ToInt64(time, 0) * 10 ^ (7 - scale)))
            Case Else
                reader.ReadByte()
                Dim length = reader.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim bytes = reader.ReadBytes(length)
                Select Case type
                    Case &H68 : Return bytes(0) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(bytes, 0)), BitConverter.ToDouble(bytes, 0))
                    Case &H6F : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(BitConverter.ToUInt32(bytes, 4) * 10 / 3)
                    Case &H24 : Return New Guid(bytes).ToString()
                    Case Else : Return BitConverter.ToInt64(bytes.Concat(New Byte(7) {}).ToArray(), 0) - If(length < 8 AndAlso bytes(length - 1) >= 128, 1L << (8 * length), 0L)
                End Select
        End Select
    End Function

    Private Shared Function ReadPlp(reader As BinaryReader) As Byte()
        If reader.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk = reader.ReadUInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(reader.ReadBytes(CInt(chunk)), 0, CInt(chunk))
        Loop
    End Function

    ''' <summary>Runs each statement of the batch; the first error ends it.</summary>
    Private Sub Execute(sql As String, parameters As List(Of SqliteParameter), inProc As Boolean)
        Try
            For Each statement In Statements(sql)
                Using cmd As New SqliteCommand(Translate(statement), _db)
                    For Each p In parameters
                        cmd.Parameters.Add(New SqliteParameter(p.ParameterName, If(TypeOf p.Value Is DateTime, CDate(p.Value).ToString("yyyy-MM-dd HH:mm:ss.fff"), p.Value)))
                    Next
                    Using reader = cmd.ExecuteReader()
                        Dim count = If(reader.FieldCount > 0, SendRows(reader), reader.RecordsAffected)
                        Done(If(inProc, &HFF, &HFD), &H11, count)
                    End Using
                End Using
            Next
        Catch ex As SqliteException
            ' The error text is SQLite's own. Only missing tables (208) and existing objects
            ' (2714) get SQL Server's numbers, and every other failure gets 50000.
            SendError(If(ex.Message.Contains("no such table"), 208, If(ex.Message.Contains("already exists"), 2714, 50000)), ex.Message, inProc)
            Return
        End Try
        If inProc Then
            Token(&H79, BitConverter.GetBytes(0), False)
            Done(&HFE, 0, 0)
        Else
            Done(&HFD, 0, 0)
        End If
    End Sub

    Private Sub SendError(number As Integer, text As String, inProc As Boolean)
        Dim body As New MemoryStream()
        Using w As New BinaryWriter(body, Encoding.Unicode)
            w.Write(number)
            w.Write({1, 16})
            w.Write(CUShort(text.Length))
            w.Write(Encoding.Unicode.GetBytes(text))
            w.Write(BVarChar("MPSQL"))
            w.Write(BVarChar(""))
            w.Write(1)
        End Using
        Token(&HAA, body.ToArray())
        Done(If(inProc, &HFE, &HFD), 2, 0)
    End Sub

    ''' <summary>Column metadata and rows, each column typed from its values.</summary>
    Private Function SendRows(reader As SqliteDataReader) As Integer
        ' All rows are read before any is written, whereas SQL Server streams them, so a large
        ' result is held in memory whole.
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While

        ' Column types come from the values, not from the declared columns as in SQL Server. The
        ' first non-null value picks the type, and strings that all look like dates go out as
        ' datetime. Whole numbers go out as int when all of them fit, and as bigint otherwise.
        ' Other text, and any column with no non-null values, goes out as nvarchar(max).
        Dim types(reader.FieldCount - 1) As Byte
        _writer.Write(CByte(&H81))
        _writer.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            Dim values = rows.Select(Function(r) r(i)).Where(Function(v) Not IsDBNull(v) AndAlso v IsNot Nothing).ToList()
            Dim first = values.FirstOrDefault()
            If TypeOf first Is String AndAlso values.All(Function(v) Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d[ T]\d\d:\d\d(:\d\d(\.\d+)?)?$")) Then
                types(i) = &H6F
            ElseIf TypeOf first Is Long AndAlso values.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue) OrElse TypeOf first Is Integer OrElse TypeOf first Is Short OrElse TypeOf first Is Byte Then
                types(i) = 4
            ElseIf TypeOf first Is Long Then
                types(i) = 8
            Else
                types(i) = If(TypeOf first Is Boolean, &H68, If(TypeOf first Is Double OrElse TypeOf first Is Single OrElse TypeOf first Is Decimal, &H6D, If(TypeOf first Is DateTime, &H6F, If(TypeOf first Is Byte(), &HA5, &HE7))))
            End If
            _writer.Write(0)
            _writer.Write(CUShort(1))
            Select Case types(i)
                Case 4, 8 : _writer.Write({&H26, types(i)})
                Case &H68 : _writer.Write({&H68, 1})
                Case &H6D, &H6F : _writer.Write({types(i), 8})
                Case &HA5 : _writer.Write({&HA5, &HFF, &HFF})
                Case Else : _writer.Write({&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End Select
            _writer.Write(BVarChar(reader.GetName(i)))
        Next

        For Each row In rows
            _writer.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                Dim value = row(i)
                Dim isNull = IsDBNull(value) OrElse value Is Nothing
                Select Case types(i)
                    Case 4, 8, &H68, &H6D, &H6F
                        If isNull Then
                            _writer.Write(CByte(0))
                        ElseIf types(i) = 4 Then
                            _writer.Write({4}) : _writer.Write(CInt(value))
                        ElseIf types(i) = 8 Then
                            _writer.Write({8}) : _writer.Write(CLng(value))
                        ElseIf types(i) = &H68 Then
                            _writer.Write({1, If(CBool(value), 1, 0)})
                        ElseIf types(i) = &H6D Then
                            _writer.Write({8}) : _writer.Write(CDbl(value))
                        Else
                            Dim time = If(TypeOf value Is DateTime, CDate(value), DateTime.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture))
                            _writer.Write({8})
                            _writer.Write(CInt((time.Date - New DateTime(1900, 1, 1)).TotalDays))
                            _writer.Write(CUInt(Math.Round(time.TimeOfDay.TotalMilliseconds * 3 / 10)))
                        End If
                    Case Else
                        If isNull Then
                            _writer.Write(&HFFFFFFFFFFFFFFFFUL)
                        Else
                            Dim data = If(types(i) = &HA5, CType(value, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
                            _writer.Write(CULng(data.Length))
                            If data.Length > 0 Then
                                _writer.Write(data.Length)
                                _writer.Write(data)
                            End If
                            _writer.Write(0)
                        End If
                End Select
            Next
        Next
        Return rows.Count
    End Function

    Private Sub Done(token As Byte, status As UShort, count As Long)
        _writer.Write(token)
        _writer.Write(status)
        _writer.Write(CUShort(0))
        _writer.Write(count)
    End Sub

    Private Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Token(&HE3, {type}.Concat(newValue).Concat(oldValue).ToArray())
    End Sub

    Private Sub Token(token As Byte, body As Byte(), Optional withLength As Boolean = True)
        _writer.Write(token)
        If withLength Then _writer.Write(CUShort(body.Length))
        _writer.Write(body)
    End Sub

    Private Shared Function BVarChar(text As String) As Byte()
        Return {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

End Class
