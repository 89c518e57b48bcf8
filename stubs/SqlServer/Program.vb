' Stand-in for Microsoft SQL Server: a TDS 7.4 listener on loopback that hands each statement to PostgreSQL.
Module Program
    Sub Main()
        Dim l As New TcpListener(Net.IPAddress.Loopback, CInt(If(Environment.GetEnvironmentVariable("JK_TDS_PORT"), "1433")))
        l.Start()
        Do
            Dim k As New Conn(l.AcceptTcpClient())
            Call New Threading.Thread(AddressOf k.Run).Start()
        Loop
    End Sub
End Module

Class Conn
    Shared ReadOnly U As Text.Encoding = Text.Encoding.Unicode, Coll As Byte() = {9, 4, 208, 0, 52}
    ReadOnly c As TcpClient, s As NetworkStream, o As New IO.MemoryStream
    Dim ps As Integer = 4096, mk As Long, db As String, pg As NpgsqlConnection

    Sub New(t As TcpClient)
        c = t : c.NoDelay = True : s = c.GetStream()
    End Sub

    Sub Run()
        Try
            Dim ty As Integer, m = Rd(ty)
            B(0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 15, 0, 7, 208, 0, 0, 2) : Send()
            m = Rd(ty)
            ps = BitConverter.ToInt32(m, 8)
            If ps < 512 Or ps > 32767 Then ps = 4096
            db = U.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
            Try
                pg = New NpgsqlConnection(If(Environment.GetEnvironmentVariable("JK_PG"), "Host=localhost;Port=5499;Username=postgres") & ";Database=" & If(db = "", "postgres", db.ToLower()))
                pg.Open()
            Catch ex As Exception
                Er(ex) : Send() : Return
            End Try
            Env(1, db, "master")
            Tok(227, Sub() B(7, 5, 9, 4, 208, 0, 52, 0))
            Tok(173, Sub()
                         B(1, m(7), m(6), m(5), m(4)) : BV("Microsoft SQL Server") : B(15, 0, 7, 208)
                     End Sub)
            Env(4, ps.ToString(), "4096")
            Done(0, 0, 0) : Send()
            Do
                m = Rd(ty) : mk = 0
                Try
                    If ty = 1 Then
                        Dim h = BitConverter.ToInt32(m, 0)
                        Exec(U.GetString(m, h, m.Length - h), New List(Of Object()))
                    ElseIf ty = 3 Then
                        Rpc(m)
                    Else
                        Done(If(ty = 6, 32, 0), 0, 0)
                    End If
                Catch ex As Exception
                    o.SetLength(mk) : Er(ex)
                End Try
                Send()
            Loop
        Catch
        Finally
            pg?.Dispose() : c.Dispose()
        End Try
    End Sub

    Function Rd(ByRef ty As Integer) As Byte()
        Dim m As New IO.MemoryStream, h(7) As Byte
        Do
            s.ReadExactly(h, 0, 8) : ty = h(0)
            Dim b(h(2) * 256 + h(3) - 9) As Byte
            s.ReadExactly(b, 0, b.Length) : m.Write(b, 0, b.Length)
            If (h(1) And 1) = 1 Then Return m.ToArray()
        Loop
    End Function

    Sub Send()
        Dim a = o.ToArray(), p = 0, id = 1
        o.SetLength(0)
        Do
            Dim n = Math.Min(ps - 8, a.Length - p), h As Byte() = {4, If(p + n >= a.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}
            s.Write(h, 0, 8) : s.Write(a, p, n) : p += n : id += 1
        Loop While p < a.Length
    End Sub

    Sub B(ParamArray v As Byte())
        o.Write(v, 0, v.Length)
    End Sub
    Sub U16(v As Integer)
        B(v And 255, v >> 8)
    End Sub
    Sub I32(v As Integer)
        B(BitConverter.GetBytes(v))
    End Sub
    Sub Str(t As String)
        B(U.GetBytes(t))
    End Sub
    Sub BV(t As String)
        B(t.Length) : Str(t)
    End Sub
    Sub Tok(t As Byte, a As Action)
        B(t, 0, 0) : Dim p = o.Position : a()
        Dim n = o.Position - p, g = o.GetBuffer()
        g(p - 2) = n And 255 : g(p - 1) = n >> 8
    End Sub
    Sub Env(t As Byte, n As String, v As String)
        Tok(227, Sub()
                     B(t) : BV(n) : BV(v)
                 End Sub)
    End Sub
    Sub Done(st As Integer, cmd As Integer, n As Long)
        B(253) : U16(st) : U16(cmd) : B(BitConverter.GetBytes(n))
    End Sub
    Sub Er(ex As Exception)
        Dim t = If(TryCast(ex, PostgresException)?.MessageText, ex.Message)
        Tok(170, Sub()
                     I32(50000) : B(1, 16) : U16(t.Length) : Str(t) : BV("") : BV("") : I32(1)
                 End Sub)
        Done(2, 0, 0)
    End Sub

    ' RPC: sp_executesql with @stmt, @params and the named parameters.
    Sub Rpc(m As Byte())
        Dim p = BitConverter.ToInt32(m, 0), n As Integer = BitConverter.ToUInt16(m, p), L As New List(Of Object())
        p += If(n = 65535, 4, 2 + n * 2) + 2
        While p < m.Length
            Dim nm = U.GetString(m, p + 1, m(p) * 2), v As Object = DBNull.Value
            p += m(p) * 2 + 2
            Dim t = m(p) : p += 1
            Select Case t
                Case &H26, &H68, &H6D, &H6F
                    n = m(p + 1) : p += 2
                    If n > 0 Then
                        Select Case t
                            Case &H68 : v = m(p) <> 0
                            Case &H6D : v = If(n = 4, BitConverter.ToSingle(m, p), BitConverter.ToDouble(m, p))
                            Case &H6F : v = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, p)).AddTicks(BitConverter.ToUInt32(m, p + 4) * 100000L \ 3)
                            Case Else : v = If(n = 8, CObj(BitConverter.ToInt64(m, p)), If(n = 4, BitConverter.ToInt32(m, p), CInt(If(n = 2, BitConverter.ToInt16(m, p), m(p)))))
                        End Select
                    End If
                    p += n
                Case &H6A, &H6C
                    Dim sc = m(p + 2) : n = m(p + 3) : p += 4
                    If n > 0 Then
                        Dim g(15) As Byte
                        Array.Copy(m, p + 1, g, 0, n - 1)
                        v = New Decimal(BitConverter.ToInt32(g, 0), BitConverter.ToInt32(g, 4), BitConverter.ToInt32(g, 8), m(p) = 0, sc)
                    End If
                    p += n
                Case &HE7, &HEF, &HA7, &HAF
                    Dim ml = BitConverter.ToUInt16(m, p), w As New IO.MemoryStream
                    p += 7
                    If ml = 65535 Then
                        If BitConverter.ToInt64(m, p) <> -1 Then
                            Do
                                n = BitConverter.ToInt32(m, p + 8) : w.Write(m, p + 12, n) : p += n + 4
                            Loop While n > 0
                        End If
                        p += 8
                        If w.Length > 0 Then v = w.ToArray()
                    Else
                        n = BitConverter.ToUInt16(m, p) : p += 2
                        If n < 65535 Then v = m.Skip(p).Take(n).ToArray() : p += n
                    End If
                    If TypeOf v Is Byte() Then v = If(t > 200, U, Text.Encoding.Latin1).GetString(v)
                Case Else
                    Throw New NotSupportedException("TDS type " & t)
            End Select
            L.Add({nm, v})
        End While
        Exec(L(0)(1), L.Skip(2).ToList())
    End Sub

    Sub Exec(q As String, pa As List(Of Object()))
        Dim lit As New List(Of String)
        q = Regex.Replace(q, "(\bN)?'((?:[^']|'')*)'", Function(x)
                                                        If x.Groups(2).Length = 0 Then Return "''"
                                                        lit.Add(x.Groups(2).Value) : Return "'" & (lit.Count - 1) & "'"
                                                    End Function, RegexOptions.IgnoreCase)
        Dim sts = q.Split(";"c).Where(Function(x) x.Trim() <> "").ToList()
        If sts.Count = 0 Then Done(0, 0, 0)
        For i = 0 To sts.Count - 1
            Dim st = sts(i), more = If(i < sts.Count - 1, 1, 0)
            mk = o.Length
            Using cm As New NpgsqlCommand(Regex.Replace(Tr(st), "'(\d+)'", Function(x) "'" & lit(x.Groups(1).Value) & "'"), pg)
                For Each a In pa
                    cm.Parameters.AddWithValue(a(0), a(1))
                Next
                Using r = cm.ExecuteReader()
                    Dim f = r.FieldCount
                    If f = 0 Then
                        Done(more Or If(r.RecordsAffected < 0, 0, 16), 195, Math.Max(r.RecordsAffected, 0))
                        Continue For
                    End If
                    Dim rows As New List(Of Object()), k(f - 1) As Char, sc(f - 1) As Integer
                    While r.Read()
                        Dim a(f - 1) As Object
                        r.GetValues(a) : rows.Add(a)
                    End While
                    B(129) : U16(f)
                    For j = 0 To f - 1
                        Dim mt = Regex.Match(r.GetDataTypeName(j), ",(\d+)\)")
                        If mt.Success Then sc(j) = mt.Groups(1).Value
                        For Each a In rows
                            If TypeOf a(j) Is Decimal Then sc(j) = Math.Max(sc(j), Decimal.GetBits(a(j))(3) >> 16 And 255)
                        Next
                        I32(0) : U16(1)
                        Dim ft = r.GetFieldType(j)
                        Select Case If(ft Is GetType(DateOnly), TypeCode.DateTime, Type.GetTypeCode(ft))
                            Case TypeCode.Int16, TypeCode.Int32 : k(j) = "i" : B(38, 4)
                            Case TypeCode.Int64 : k(j) = "l" : B(38, 8)
                            Case TypeCode.Decimal : k(j) = "d" : B(106, 17, 38, sc(j))
                            Case TypeCode.DateTime : k(j) = "t" : B(111, 8)
                            Case TypeCode.Boolean : k(j) = "b" : B(104, 1)
                            Case TypeCode.Double, TypeCode.Single : k(j) = "f" : B(109, 8)
                            Case Else : k(j) = "s" : B(231, 64, 31) : B(Coll)
                        End Select
                        Dim nm = r.GetName(j)
                        mt = Regex.Match(st, "(?<!@)\b" & Regex.Escape(nm) & "\b", RegexOptions.IgnoreCase)
                        BV(If(nm = "?column?", "", If(mt.Success, mt.Value, nm)))
                    Next
                    For Each a In rows
                        B(209)
                        For j = 0 To f - 1
                            Dim v = a(j)
                            If TypeOf v Is DateOnly Then v = v.ToDateTime(TimeOnly.MinValue)
                            If v Is Nothing OrElse IsDBNull(v) Then
                                If k(j) = "s" Then U16(65535) Else B(0)
                                Continue For
                            End If
                            Select Case k(j)
                                Case "i" : B(4) : I32(v)
                                Case "l" : B(8) : B(BitConverter.GetBytes(CLng(v)))
                                Case "b" : B(1, If(v, 1, 0))
                                Case "f" : B(8) : B(BitConverter.GetBytes(CDbl(v)))
                                Case "t"
                                    Dim d As Date = v
                                    B(8) : I32((d.Date - New Date(1900, 1, 1)).Days) : I32(d.TimeOfDay.Ticks * 3 / 100000)
                                Case "d"
                                    Dim g = Decimal.GetBits(Decimal.Truncate(Math.Abs(CDec(v)) * CDec(10 ^ sc(j))))
                                    B(17, If(v < 0, 0, 1)) : I32(g(0)) : I32(g(1)) : I32(g(2)) : I32(0)
                                Case Else
                                    Dim x = U.GetBytes(v.ToString())
                                    U16(x.Length) : B(x)
                            End Select
                        Next
                    Next
                    Done(more Or 16, 193, rows.Count)
                End Using
            End Using
        Next
    End Sub

    ' T-SQL -> PostgreSQL, on text whose string literals are masked.
    Function Tr(q As String) As String
        Dim io = RegexOptions.IgnoreCase
        q = Regex.Replace(q, "\[([^\]]*)\]", "$1")
        If db <> "" Then q = Regex.Replace(q, "\b" & Regex.Escape(db) & "\.", "", io)
        q = Regex.Replace(q, "\bn?varchar\s*\(\s*max\s*\)", "text", io)
        q = Regex.Replace(q, "\bn(var)?(char|text)\b", "$1$2", io)
        q = Regex.Replace(q, "\bdatetime\b", "timestamp", io)
        q = Regex.Replace(q, "\bisnull\s*\(", "coalesce(", io)
        q = Regex.Replace(q, "\bidentity\s*\(\s*\d+\s*,\s*\d+\s*\)", "GENERATED BY DEFAULT AS IDENTITY", io)
        q = Regex.Replace(q, "\b(decimal|numeric|int|bigint|smallint|integer)\b(\s*\([\d\s,]*\))?([^,'(]*?)\bdefault\s*''", "$1$2$3DEFAULT 0", io)
        q = Regex.Replace(q, "\balter\s+column\s+(\w+)\s+(?!type\b|set\b|drop\b)(.+?)(\s+(not\s+)?null)?\s*$",
            Function(x) $"ALTER COLUMN {x.Groups(1)} TYPE {x.Groups(2)} USING {x.Groups(1)}::{x.Groups(2)}" &
                If(x.Groups(3).Success, $", ALTER COLUMN {x.Groups(1)} {If(x.Groups(4).Success, "SET", "DROP")} NOT NULL", ""), io Or RegexOptions.Singleline)
        Do
            Dim m = Regex.Match(q, "\btop\s*\(?\s*(\d+)\s*\)?", io)
            If Not m.Success Then Return q
            Dim e = m.Index + m.Length, d = 0
            While e < q.Length
                If q(e) = "(" Then d += 1
                If q(e) = ")" Then d -= 1
                If d < 0 Then Exit While
                e += 1
            End While
            q = q.Substring(0, e) & " LIMIT " & m.Groups(1).Value & " " & q.Substring(e)
            q = q.Remove(m.Index, m.Length)
        Loop
    End Function
End Class
