' Stand-in for Microsoft SQL Server: a TDS 7.4 listener on loopback that hands each statement to PostgreSQL.
Module Program
    Sub Main()
        Dim listener As New TcpListener(Net.IPAddress.Loopback, CInt(If(Environment.GetEnvironmentVariable("JK_TDS_PORT"), "1433")))
        listener.Start()
        Do
            Dim connection As New TdsConnection(listener.AcceptTcpClient())
            Call New Threading.Thread(AddressOf connection.Run).Start()
        Loop
    End Sub
End Module

Class TdsConnection
    Shared ReadOnly Ucs2 As Text.Encoding = Text.Encoding.Unicode, Collation As Byte() = {9, 4, 208, 0, 52}
    ReadOnly Client As TcpClient, NetStream As NetworkStream, Output As New IO.MemoryStream
    Dim PacketSize As Integer = 4096, ResultStart As Long, Database As String, Postgres As NpgsqlConnection

    Sub New(accepted As TcpClient)
        Client = accepted : Client.NoDelay = True : NetStream = Client.GetStream()
    End Sub

    Sub Run()
        Try
            Dim packetType As Integer, message = ReadMessage(packetType)
            WriteBytes(0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 15, 0, 7, 208, 0, 0, 2) : Send()
            message = ReadMessage(packetType)
            ' Only the packet size and the database name are taken from the login. The user and
            ' password are never checked, unlike SQL Server, which authenticates every login.
            PacketSize = BitConverter.ToInt32(message, 8)
            If PacketSize < 512 Or PacketSize > 32767 Then PacketSize = 4096
            Database = Ucs2.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
            Try
                ' Each database is opened as the PostgreSQL database with the lower-cased name, or
                ' postgres when no name is given.
                Postgres = New NpgsqlConnection(If(Environment.GetEnvironmentVariable("JK_PG"), "Host=localhost;Port=5499;Username=postgres") & ";Database=" & If(Database = "", "postgres", Database.ToLower()))
                Postgres.Open()
            Catch ex As Exception
                WriteError(ex) : Send() : Return
            End Try
            WriteEnvChange(1, Database, "master")
            WriteToken(227, Sub() WriteBytes(7, 5, 9, 4, 208, 0, 52, 0))
            WriteToken(173, Sub()
                                WriteBytes(1, message(7), message(6), message(5), message(4)) : WriteBVarChar("Microsoft SQL Server") : WriteBytes(15, 0, 7, 208)
                            End Sub)
            WriteEnvChange(4, PacketSize.ToString(), "4096")
            WriteDone(0, 0, 0) : Send()
            Do
                message = ReadMessage(packetType) : ResultStart = 0
                Try
                    If packetType = 1 Then
                        Dim headersLength = BitConverter.ToInt32(message, 0)
                        Execute(Ucs2.GetString(message, headersLength, message.Length - headersLength), New List(Of Object()))
                    ElseIf packetType = 3 Then
                        ExecuteRpc(message)
                    Else
                        WriteDone(If(packetType = 6, 32, 0), 0, 0)
                    End If
                Catch ex As Exception
                    ' A failing statement drops only its own partial output and ends the batch.
                    ' Later statements are not run, and earlier ones stay applied.
                    Output.SetLength(ResultStart) : WriteError(ex)
                End Try
                Send()
            Loop
        Catch
        Finally
            Postgres?.Dispose() : Client.Dispose()
        End Try
    End Sub

    Function ReadMessage(ByRef packetType As Integer) As Byte()
        Dim message As New IO.MemoryStream, header(7) As Byte
        Do
            NetStream.ReadExactly(header, 0, 8) : packetType = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            NetStream.ReadExactly(body, 0, body.Length) : message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Sub Send()
        Dim data = Output.ToArray(), position = 0, packetId = 1
        Output.SetLength(0)
        Do
            Dim length = Math.Min(PacketSize - 8, data.Length - position), header As Byte() = {4, If(position + length >= data.Length, 1, 0), (length + 8) >> 8, (length + 8) And 255, 0, 0, packetId And 255, 0}
            NetStream.Write(header, 0, 8) : NetStream.Write(data, position, length) : position += length : packetId += 1
        Loop While position < data.Length
    End Sub

    Sub WriteBytes(ParamArray bytes As Byte())
        Output.Write(bytes, 0, bytes.Length)
    End Sub
    Sub WriteUInt16(value As Integer)
        WriteBytes(value And 255, value >> 8)
    End Sub
    Sub WriteInt32(value As Integer)
        WriteBytes(BitConverter.GetBytes(value))
    End Sub
    Sub WriteUcs2(text As String)
        WriteBytes(Ucs2.GetBytes(text))
    End Sub
    Sub WriteBVarChar(text As String)
        WriteBytes(text.Length) : WriteUcs2(text)
    End Sub
    Sub WriteToken(token As Byte, writeBody As Action)
        WriteBytes(token, 0, 0) : Dim start = Output.Position : writeBody()
        Dim length = Output.Position - start, buffer = Output.GetBuffer()
        buffer(start - 2) = length And 255 : buffer(start - 1) = length >> 8
    End Sub
    Sub WriteEnvChange(changeType As Byte, newValue As String, oldValue As String)
        WriteToken(227, Sub()
                            WriteBytes(changeType) : WriteBVarChar(newValue) : WriteBVarChar(oldValue)
                        End Sub)
    End Sub
    Sub WriteDone(status As Integer, command As Integer, rowCount As Long)
        WriteBytes(253) : WriteUInt16(status) : WriteUInt16(command) : WriteBytes(BitConverter.GetBytes(rowCount))
    End Sub
    Sub WriteError(ex As Exception)
        Dim text = If(TryCast(ex, PostgresException)?.MessageText, ex.Message)
        WriteToken(170, Sub()
                            ' Every error is sent with the same fixed number, state and severity
                            ' and with PostgreSQL's message text, unlike SQL Server, which gives
                            ' each error its own number.
                            WriteInt32(50000) : WriteBytes(1, 16) : WriteUInt16(text.Length) : WriteUcs2(text) : WriteBVarChar("") : WriteBVarChar("") : WriteInt32(1)
                        End Sub)
        WriteDone(2, 0, 0)
    End Sub

    ' RPC: sp_executesql with @stmt, @params and the named parameters.
    Sub ExecuteRpc(message As Byte())
        ' Any RPC is treated as sp_executesql. The procedure name is skipped, the first parameter
        ' runs as the statement and the parameter declarations are dropped, unlike SQL Server,
        ' which runs the named procedure. TDS types not listed below throw.
        Dim pos = BitConverter.ToInt32(message, 0), length As Integer = BitConverter.ToUInt16(message, pos), parameters As New List(Of Object())
        pos += If(length = 65535, 4, 2 + length * 2) + 2
        While pos < message.Length
            Dim name = Ucs2.GetString(message, pos + 1, message(pos) * 2), value As Object = DBNull.Value
            pos += message(pos) * 2 + 2
            Dim tdsType = message(pos) : pos += 1
            Select Case tdsType
                Case &H26, &H68, &H6D, &H6F
                    length = message(pos + 1) : pos += 2
                    If length > 0 Then
                        Select Case tdsType
                            Case &H68 : value = message(pos) <> 0
                            Case &H6D : value = If(length = 4, BitConverter.ToSingle(message, pos), BitConverter.ToDouble(message, pos))
                            Case &H6F : value = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(message, pos)).AddTicks(BitConverter.ToUInt32(message, pos + 4) * 100000L \ 3)
                            Case Else : value = If(length = 8, CObj(BitConverter.ToInt64(message, pos)), If(length = 4, BitConverter.ToInt32(message, pos), CInt(If(length = 2, BitConverter.ToInt16(message, pos), message(pos)))))
                        End Select
                    End If
                    pos += length
                Case &H6A, &H6C
                    Dim scale = message(pos + 2) : length = message(pos + 3) : pos += 4
                    If length > 0 Then
                        Dim magnitude(15) As Byte
                        Array.Copy(message, pos + 1, magnitude, 0, length - 1)
                        value = New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), message(pos) = 0, scale)
                    End If
                    pos += length
                Case &HE7, &HEF, &HA7, &HAF
                    Dim maxLength = BitConverter.ToUInt16(message, pos), chunks As New IO.MemoryStream
                    pos += 7
                    If maxLength = 65535 Then
                        If BitConverter.ToInt64(message, pos) <> -1 Then
                            Do
                                length = BitConverter.ToInt32(message, pos + 8) : chunks.Write(message, pos + 12, length) : pos += length + 4
                            Loop While length > 0
                        End If
                        pos += 8
                        If chunks.Length > 0 Then value = chunks.ToArray()
                    Else
                        length = BitConverter.ToUInt16(message, pos) : pos += 2
                        If length < 65535 Then value = message.Skip(pos).Take(length).ToArray() : pos += length
                    End If
                    If TypeOf value Is Byte() Then value = If(tdsType > 200, Ucs2, Text.Encoding.Latin1).GetString(value)
                Case Else
                    Throw New NotSupportedException("TDS type " & tdsType)
            End Select
            parameters.Add({name, value})
        End While
        Execute(parameters(0)(1), parameters.Skip(2).ToList())
    End Sub

    Sub Execute(sql As String, parameters As List(Of Object()))
        Dim literals As New List(Of String)
        sql = Regex.Replace(sql, "(\bN)?'((?:[^']|'')*)'", Function(literal)
                                                            If literal.Groups(2).Length = 0 Then Return "''"
                                                            literals.Add(literal.Groups(2).Value) : Return "'" & (literals.Count - 1) & "'"
                                                        End Function, RegexOptions.IgnoreCase)
        ' The batch is split at every semicolon outside string literals, and each piece runs as a
        ' separate PostgreSQL command.
        Dim statements = sql.Split(";"c).Where(Function(statement) statement.Trim() <> "").ToList()
        If statements.Count = 0 Then WriteDone(0, 0, 0)
        For i = 0 To statements.Count - 1
            Dim statement = statements(i), moreFlag = If(i < statements.Count - 1, 1, 0)
            ResultStart = Output.Length
            Using command As New NpgsqlCommand(Regex.Replace(Translate(statement), "'(\d+)'", Function(placeholder) "'" & literals(placeholder.Groups(1).Value) & "'"), Postgres)
                For Each parameter In parameters
                    command.Parameters.AddWithValue(parameter(0), parameter(1))
                Next
                Using reader = command.ExecuteReader()
                    Dim fieldCount = reader.FieldCount
                    If fieldCount = 0 Then
                        WriteDone(moreFlag Or If(reader.RecordsAffected < 0, 0, 16), 195, Math.Max(reader.RecordsAffected, 0))
                        Continue For
                    End If
                    Dim rows As New List(Of Object()), kinds(fieldCount - 1) As Char, scales(fieldCount - 1) As Integer
                    While reader.Read()
                        Dim row(fieldCount - 1) As Object
                        reader.GetValues(row) : rows.Add(row)
                    End While
                    WriteBytes(129) : WriteUInt16(fieldCount)
                    For j = 0 To fieldCount - 1
                        Dim match = Regex.Match(reader.GetDataTypeName(j), ",(\d+)\)")
                        If match.Success Then scales(j) = match.Groups(1).Value
                        For Each row In rows
                            If TypeOf row(j) Is Decimal Then scales(j) = Math.Max(scales(j), Decimal.GetBits(row(j))(3) >> 16 And 255)
                        Next
                        WriteInt32(0) : WriteUInt16(1)
                        Dim fieldType = reader.GetFieldType(j)
                        Select Case If(fieldType Is GetType(DateOnly), TypeCode.DateTime, Type.GetTypeCode(fieldType))
                            Case TypeCode.Int16, TypeCode.Int32 : kinds(j) = "i" : WriteBytes(38, 4)
                            Case TypeCode.Int64 : kinds(j) = "l" : WriteBytes(38, 8)
                            ' All decimal columns get the same fixed precision with the largest
                            ' scale seen, and unlisted types are sent as Unicode strings, unlike
                            ' SQL Server, which sends each column's declared type.
                            Case TypeCode.Decimal : kinds(j) = "d" : WriteBytes(106, 17, 38, scales(j))
                            Case TypeCode.DateTime : kinds(j) = "t" : WriteBytes(111, 8)
                            Case TypeCode.Boolean : kinds(j) = "b" : WriteBytes(104, 1)
                            Case TypeCode.Double, TypeCode.Single : kinds(j) = "f" : WriteBytes(109, 8)
                            Case Else : kinds(j) = "s" : WriteBytes(231, 64, 31) : WriteBytes(Collation)
                        End Select
                        Dim name = reader.GetName(j)
                        ' PostgreSQL lowercases unquoted names, so the spelling written in the
                        ' statement is sent back when it is found there. Unnamed expressions get
                        ' an empty name.
                        match = Regex.Match(statement, "(?<!@)\b" & Regex.Escape(name) & "\b", RegexOptions.IgnoreCase)
                        WriteBVarChar(If(name = "?column?", "", If(match.Success, match.Value, name)))
                    Next
                    For Each row In rows
                        WriteBytes(209)
                        For j = 0 To fieldCount - 1
                            Dim value = row(j)
                            If TypeOf value Is DateOnly Then value = value.ToDateTime(TimeOnly.MinValue)
                            If value Is Nothing OrElse IsDBNull(value) Then
                                If kinds(j) = "s" Then WriteUInt16(65535) Else WriteBytes(0)
                                Continue For
                            End If
                            Select Case kinds(j)
                                Case "i" : WriteBytes(4) : WriteInt32(value)
                                Case "l" : WriteBytes(8) : WriteBytes(BitConverter.GetBytes(CLng(value)))
                                Case "b" : WriteBytes(1, If(value, 1, 0))
                                Case "f" : WriteBytes(8) : WriteBytes(BitConverter.GetBytes(CDbl(value)))
                                Case "t"
                                    Dim dateValue As Date = value
                                    WriteBytes(8) : WriteInt32((dateValue.Date - New Date(1900, 1, 1)).Days) : WriteInt32(dateValue.TimeOfDay.Ticks * 3 / 100000)
                                Case "d"
                                    Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(CDec(value)) * CDec(10 ^ scales(j))))
                                    WriteBytes(17, If(value < 0, 0, 1)) : WriteInt32(bits(0)) : WriteInt32(bits(1)) : WriteInt32(bits(2)) : WriteInt32(0)
                                Case Else
                                    Dim bytes = Ucs2.GetBytes(value.ToString())
                                    WriteUInt16(bytes.Length) : WriteBytes(bytes)
                            End Select
                        Next
                    Next
                    WriteDone(moreFlag Or 16, 193, rows.Count)
                End Using
            End Using
        Next
    End Sub

    ' T-SQL -> PostgreSQL, on text whose string literals are masked.
    Function Translate(sql As String) As String
        Dim ignoreCase = RegexOptions.IgnoreCase
        ' Only the constructs rewritten below are translated, and any other T-SQL reaches
        ' PostgreSQL as written. A database prefix is removed only when it matches the login
        ' database.
        sql = Regex.Replace(sql, "\[([^\]]*)\]", "$1")
        If Database <> "" Then sql = Regex.Replace(sql, "\b" & Regex.Escape(Database) & "\.", "", ignoreCase)
        sql = Regex.Replace(sql, "\bn?varchar\s*\(\s*max\s*\)", "text", ignoreCase)
        sql = Regex.Replace(sql, "\bn(var)?(char|text)\b", "$1$2", ignoreCase)
        sql = Regex.Replace(sql, "\bdatetime\b", "timestamp", ignoreCase)
        sql = Regex.Replace(sql, "\bisnull\s*\(", "coalesce(", ignoreCase)
        sql = Regex.Replace(sql, "\bidentity\s*\(\s*\d+\s*,\s*\d+\s*\)", "GENERATED BY DEFAULT AS IDENTITY", ignoreCase)
        sql = Regex.Replace(sql, "\b(decimal|numeric|int|bigint|smallint|integer)\b(\s*\([\d\s,]*\))?([^,'(]*?)\bdefault\s*''", "$1$2$3DEFAULT 0", ignoreCase)
        sql = Regex.Replace(sql, "\balter\s+column\s+(\w+)\s+(?!type\b|set\b|drop\b)(.+?)(\s+(not\s+)?null)?\s*$",
            Function(alter) $"ALTER COLUMN {alter.Groups(1)} TYPE {alter.Groups(2)} USING {alter.Groups(1)}::{alter.Groups(2)}" &
                If(alter.Groups(3).Success, $", ALTER COLUMN {alter.Groups(1)} {If(alter.Groups(4).Success, "SET", "DROP")} NOT NULL", ""), ignoreCase Or RegexOptions.Singleline)
        Do
            Dim top = Regex.Match(sql, "\btop\s*\(?\s*(\d+)\s*\)?", ignoreCase)
            If Not top.Success Then Return sql
            Dim endPos = top.Index + top.Length, depth = 0
            While endPos < sql.Length
                If sql(endPos) = "(" Then depth += 1
                If sql(endPos) = ")" Then depth -= 1
                If depth < 0 Then Exit While
                endPos += 1
            End While
            sql = sql.Substring(0, endPos) & " LIMIT " & top.Groups(1).Value & " " & sql.Substring(endPos)
            sql = sql.Remove(top.Index, top.Length)
        Loop
    End Function
End Class
