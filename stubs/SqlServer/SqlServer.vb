' Stand-in for SQL Server: SQL Server can't be had here. A small server that speaks enough of SQL
' Server's TDS protocol on 127.0.0.1 for Mono's SqlClient and hands each statement on to PostgreSQL
' through Npgsql. Its only translation: parameters are put into the text as quoted literals, and the
' first argument of datediff, datepart and dateadd is quoted. The T-SQL built-ins the program calls
' are in tsql.sql, run at start.
' Usage: mono SqlServer.exe [port] [npgsql-connection-string]
Module SqlServer
    Private PgConnectionString As String = "Host=127.0.0.1;Port=5433;Database=eclipse;Username=eclipse;Password=eclipse"
    ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    ' Quoted text is passed over; a parameter, or a date function's bare first argument, is rewritten.
    Private ReadOnly Rewritable As New Regex("'[^']*'|@\w+|\b(datediff|datepart|dateadd)\s*\(\s*([a-z]+)\s*,", RegexOptions.IgnoreCase)

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 14330)
        If args.Length > 1 Then PgConnectionString = args(1)
        Using pg As New NpgsqlConnection(PgConnectionString)
            pg.Open()
            Using cmd As New NpgsqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tsql.sql")), pg)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim serving As New Thread(Sub() Serve(client))
            serving.IsBackground = True
            serving.Start()
        Loop
    End Sub

    ' One client connection, with its own PostgreSQL connection. A pooled connection's reset
    ' (status bit 8) needs nothing: no state is kept between statements.
    Private Sub Serve(client As TcpClient)
        Dim pg As NpgsqlConnection = Nothing
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Dim answer As New MemoryStream()
                    Dim w As New BinaryWriter(answer)
                    Try
                        Select Case type
                            ' The client's PRELOGIN options are not read, so every client gets the
                            ' same answer, whereas SQL Server answers according to what the client
                            ' asked for.
                            Case &H12 ' PRELOGIN: VERSION 15.0.2000 and ENCRYPTION = NOT_SUP
                                w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                            Case &H10 ' LOGIN7
                                ' SQL Server checks the login's user and password and fails with
                                ' error 18456; here the LOGIN7 body is not read, so every login
                                ' succeeds.
                                pg = New NpgsqlConnection(PgConnectionString)
                                pg.Open()
                                ' After a login, SQL Server also sends database, language and
                                ' packet-size changes; only the collation change is sent here.
                                w.Write(CByte(&HE3)) ' ENVCHANGE: collation
                                w.Write(CUShort(8))
                                w.Write(New Byte() {7, 5})
                                w.Write(Collation)
                                w.Write(CByte(0))
                                Dim name As Byte() = Encoding.Unicode.GetBytes("SqlServer")
                                w.Write(CByte(&HAD)) ' LOGINACK, TDS 7.4
                                w.Write(CUShort(10 + name.Length))
                                w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
                                w.Write(name)
                                w.Write(New Byte() {15, 0, 7, &HD0})
                                Done(w, 0, 0, 0)
                            Case 1 ' SQLBatch
                                Dim headers As Integer = BitConverter.ToInt32(message, 0)
                                Execute(pg, Encoding.Unicode.GetString(message, headers, message.Length - headers), New Dictionary(Of String, Object), w)
                            Case 3 ' RPC
                                Rpc(pg, message, w)
                            Case Else
                                Throw New NotSupportedException("TDS message type " & type)
                        End Select
                    Catch ex As Exception
                        ' Failures caught here and PostgreSQL errors in Execute are all reported
                        ' as error 50000 with state 1 and class 16, whereas SQL Server gives each
                        ' error its own number and severity.
                        ErrorToken(w, 50000, ex.Message)
                    End Try
                    w.Flush()
                    Send(stream, answer.ToArray())
                Loop
            End Using
        Catch ex As IOException
        Finally
            If pg IsNot Nothing Then pg.Dispose()
        End Try
    End Sub

    ' Reads one message, which may span several packets; Nothing when the client has gone.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header As Byte()
        Do
            header = ReadExact(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length As Integer = CInt(header(2)) * 256 + header(3) - 8
            Dim data As Byte() = ReadExact(stream, length)
            If data Is Nothing Then Return Nothing
            body.Write(data, 0, length)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Function ReadExact(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = stream.Read(buffer, got, count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return buffer
    End Function

    ' Sends an answer in tabular result packets of at most 4096 bytes.
    Private Sub Send(stream As Stream, data As Byte())
        Dim pos As Integer = 0
        Dim packet As Integer = 1
        Do
            Dim n As Integer = Math.Min(4088, data.Length - pos)
            Dim last As Boolean = pos + n = data.Length
            ' SQL Server uses the packet size agreed at login and puts the session's SPID in the
            ' header; here packets never exceed 4096 bytes and the SPID is always 0.
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((n + 8) \ 256), CByte((n + 8) Mod 256), 0, 0, CByte(packet Mod 256), 0}, 0, 8)
            stream.Write(data, pos, n)
            pos += n
            packet += 1
        Loop Until pos = data.Length
    End Sub

    ' sp_executesql: @stmt, @params, then the parameters' values.
    Private Sub Rpc(pg As NpgsqlConnection, message As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim procName As Integer = r.ReadUInt16()
        ' The procedure's name or id is skipped, so every RPC runs as sp_executesql, whatever
        ' procedure the client called.
        If procName = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(procName * 2)
        r.ReadUInt16() ' option flags
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim stmt As String = Nothing, declared As String = Nothing, missing As String = Nothing
        While r.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            Dim status As Byte = r.ReadByte()
            Dim value As Object = ReadValue(r)
            If stmt Is Nothing Then
                stmt = CStr(value)
            ElseIf declared Is Nothing Then
                declared = CStr(value)
            Else
                If (status And 2) = 2 AndAlso missing Is Nothing Then missing = name
                values(name) = value
            End If
        End While
        If missing IsNot Nothing Then
            ErrorToken(w, 8178, "The parameterized query '(" & declared & ")" & stmt & "' expects the parameter '" & missing & "', which was not supplied.")
            Return
        End If
        Execute(pg, stmt, values, w)
    End Sub

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim length As Byte = r.ReadByte()
                If length = 0 Then Return Nothing
                If type = &H68 Then Return r.ReadByte() <> 0
                If type = &H6D Then Return If(length = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                If type = &H6F Then
                    Dim days As Integer = r.ReadInt32()
                    Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3.0))
                End If
                Select Case length
                    Case 1 : Return CInt(r.ReadByte())
                    Case 2 : Return CInt(r.ReadInt16())
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &HE7 ' NVARCHAR
                Dim max As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If max <> &HFFFF Then
                    Dim length As Integer = r.ReadUInt16()
                    Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
                End If
                If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
                Dim text As New MemoryStream()
                Dim chunk As Integer = r.ReadInt32()
                While chunk > 0
                    text.Write(r.ReadBytes(chunk), 0, chunk)
                    chunk = r.ReadInt32()
                End While
                Return Encoding.Unicode.GetString(text.ToArray())
            ' Only the five parameter types above are read; any other type raises an error,
            ' whereas SQL Server accepts all of its types.
            Case Else
                Throw New NotSupportedException("TDS parameter type " & type)
        End Select
    End Function

    Private Function Literal(value As Object) As String
        If value Is Nothing Then Return "NULL"
        If TypeOf value Is Date Then Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
        If TypeOf value Is Boolean Then Return If(CBool(value), "'1'", "'0'")
        Return "'" & Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''") & "'"
    End Function

    ' Runs the statement on PostgreSQL and writes its result sets, or its row count, or its error.
    Private Sub Execute(pg As NpgsqlConnection, sql As String, values As Dictionary(Of String, Object), w As BinaryWriter)
        sql = Rewritable.Replace(sql, Function(m As Match) As String
                                          If m.Value.StartsWith("'") Then Return m.Value
                                          If m.Value.StartsWith("@") Then Return If(values.ContainsKey(m.Value), Literal(values(m.Value)), m.Value)
                                          Return m.Groups(1).Value & "('" & m.Groups(2).Value & "',"
                                      End Function)
        Try
            Using cmd As New NpgsqlCommand(sql, pg), reader As NpgsqlDataReader = cmd.ExecuteReader()
                Dim results As Boolean = False, more As Boolean = True
                While more
                    If reader.FieldCount = 0 Then
                        more = reader.NextResult()
                        Continue While
                    End If
                    Dim kinds(reader.FieldCount - 1) As Byte
                    w.Write(CByte(&H81)) ' COLMETADATA
                    w.Write(CUShort(reader.FieldCount))
                    For i As Integer = 0 To reader.FieldCount - 1
                        kinds(i) = Kind(reader.GetFieldType(i))
                        w.Write(0UI)
                        w.Write(CUShort(1)) ' nullable
                        w.Write(kinds(i))
                        Select Case kinds(i)
                            Case &H26 : w.Write(CByte(If(reader.GetFieldType(i) Is GetType(Long), 8, 4)))
                            Case &H68 : w.Write(CByte(1))
                            Case &HE7 : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
                            Case Else : w.Write(CByte(8))
                        End Select
                        w.Write(CByte(reader.GetName(i).Length))
                        w.Write(Encoding.Unicode.GetBytes(reader.GetName(i)))
                    Next
                    Dim rows As Long = 0
                    While reader.Read()
                        w.Write(CByte(&HD1)) ' ROW
                        For i As Integer = 0 To reader.FieldCount - 1
                            WriteValue(w, kinds(i), If(reader.IsDBNull(i), Nothing, reader.GetValue(i)), reader.GetFieldType(i) Is GetType(Long))
                        Next
                        rows += 1
                    End While
                    more = reader.NextResult()
                    Done(w, If(more, &H11, &H10), &HC1, rows)
                    results = True
                End While
                If Not results Then Done(w, If(reader.RecordsAffected >= 0, &H10, 0), 0, Math.Max(reader.RecordsAffected, 0))
            End Using
        Catch ex As PostgresException
            ErrorToken(w, 50000, ex.MessageText)
        End Try
    End Sub

    ' The TDS type a PostgreSQL column is sent as: INTN, BITN, FLTN, DATETIMN or NVARCHAR(max).
    Private Function Kind(type As Type) As Byte
        If type Is GetType(Short) OrElse type Is GetType(Integer) OrElse type Is GetType(Long) Then Return &H26
        If type Is GetType(Boolean) Then Return &H68
        ' SQL Server sends decimal columns as DECIMALN; here Decimal, like Single, goes out as an
        ' eight-byte float.
        If type Is GetType(Single) OrElse type Is GetType(Double) OrElse type Is GetType(Decimal) Then Return &H6D
        If type Is GetType(Date) Then Return &H6F
        Return &HE7
    End Function

    Private Sub WriteValue(w As BinaryWriter, kind As Byte, value As Object, isLong As Boolean)
        If kind = &HE7 Then
            If value Is Nothing Then
                w.Write(ULong.MaxValue)
                Return
            End If
            Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
            w.Write(CULng(text.Length))
            If text.Length > 0 Then
                w.Write(text.Length)
                w.Write(text)
            End If
            w.Write(0)
        ElseIf value Is Nothing Then
            w.Write(CByte(0))
        ElseIf kind = &H26 AndAlso isLong Then
            w.Write(CByte(8)) : w.Write(Convert.ToInt64(value))
        ElseIf kind = &H26 Then
            w.Write(CByte(4)) : w.Write(Convert.ToInt32(value))
        ElseIf kind = &H68 Then
            w.Write(CByte(1)) : w.Write(CByte(If(CBool(value), 1, 0)))
        ElseIf kind = &H6D Then
            w.Write(CByte(8)) : w.Write(Convert.ToDouble(value))
        Else ' DATETIMN: days since 1900 and 1/300 seconds since midnight
            Dim time As Date = CDate(value)
            Dim ticks As Long = CLng(Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3))
            If ticks = 300L * 86400 Then
                time = time.Date.AddDays(1)
                ticks = 0
            End If
            w.Write(CByte(8))
            w.Write(CInt((time.Date - New DateTime(1900, 1, 1)).TotalDays))
            w.Write(CUInt(ticks))
        End If
    End Sub

    Private Sub Done(w As BinaryWriter, status As Integer, command As Integer, rows As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(rows)
    End Sub

    Private Sub ErrorToken(w As BinaryWriter, number As Integer, message As String)
        Console.Error.WriteLine("SqlServer: " & message)
        If message.Length > 2000 Then message = message.Substring(0, 2000) ' a message's length is at most 2047
        Dim text As Byte() = Encoding.Unicode.GetBytes(message)
        Dim server As Byte() = Encoding.Unicode.GetBytes("SqlServer")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4))
        w.Write(number)
        w.Write(CByte(1)) ' state
        w.Write(CByte(16)) ' class
        w.Write(CUShort(message.Length))
        w.Write(text)
        w.Write(CByte(server.Length \ 2))
        w.Write(server)
        w.Write(CByte(0)) ' procedure
        ' SQL Server reports the line of the failing statement; this is always 1.
        w.Write(1) ' line
        Done(w, 2, 0, 0)
    End Sub
End Module
