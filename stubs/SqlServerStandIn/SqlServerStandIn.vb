' Stand-in for Microsoft SQL Server, which cannot be had here (a small working replacement, not
' the product). It listens on 127.0.0.1, port 1433 unless a fourth argument names another, speaks
' as much of TDS 7.4 as Mono's System.Data.SqlClient needs (PRELOGIN without encryption, LOGIN7
' checked against the user and password it was started with, SQL batches, and RPC calls of
' sp_executesql with NVARCHAR parameters), and runs each query on a SQLite database file through
' Mono.Data.Sqlite after translating the few T-SQL forms that routines 4 and 11 use.
' Every column is answered as NVARCHAR text, NULL as NULL.
' Usage: mono SqlServerStandIn.exe DATABASE.sqlite USER PASSWORD [PORT]
Module SqlServerStandIn
    Private DbFile, User, Password As String
    ' Latin1_General_CI_AS: the collation sent at login and with every text column.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args() As String)
        DbFile = args(0) : User = args(1) : Password = args(2)
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 3, CInt(args(3)), 1433))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim s = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim msg = ReadMessage(s, type)
                    If msg Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 : Send(s, PreloginReply())
                        Case &H10 : Send(s, Login(msg))
                        Case &H1 : Send(s, Batch(msg))
                        Case &H3 : Send(s, Rpc(msg))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>One client message: the payloads of its packets up to the one marked end of message.</summary>
    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Do
            Dim head = ReadExactly(s, 8)
            If head Is Nothing Then Return Nothing
            type = head(0)
            Dim payload = ReadExactly(s, head(2) * 256 + head(3) - 8)
            If payload Is Nothing Then Return Nothing
            body.Write(payload, 0, payload.Length)
            If (head(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExactly(s As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = s.Read(buffer, got, count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends a reply as tabular-result packets of at most 4096 bytes.</summary>
    Private Sub Send(s As Stream, data As Byte())
        Dim at = 0, packet As Byte = 1
        Do
            Dim size = Math.Min(4088, data.Length - at)
            Dim last = at + size = data.Length
            Dim head As Byte() = {&H4, If(last, CByte(1), CByte(0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packet, 0}
            s.Write(head, 0, 8)
            s.Write(data, at, size)
            at += size : packet = CByte((packet + 1) And &HFF)
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    Private Function PreloginReply() As Byte()
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS, their data after the 21-byte table.
        Return {&H0, 0, 21, 0, 6, &H1, 0, 27, 0, 1, &H2, 0, 28, 0, 1, &H4, 0, 29, 0, 1, &HFF,
                11, 0, 0, 0, 0, 0, &H2, 0, 0}
    End Function

    ''' <summary>A LOGIN7 field: its offset and length in characters stand at the given place.</summary>
    Private Function LoginField(msg As Byte(), at As Integer) As Byte()
        Dim field(BitConverter.ToUInt16(msg, at + 2) * 2 - 1) As Byte
        Array.Copy(msg, BitConverter.ToUInt16(msg, at), field, 0, field.Length)
        Return field
    End Function

    Private Function Login(msg As Byte()) As Byte()
        Dim secret = LoginField(msg, 44)
        For i = 0 To secret.Length - 1
            ' The client scrambles each password byte: nibbles swapped, then XOR A5.
            Dim b = secret(i) Xor &HA5
            secret(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim o As New MemoryStream()
        Dim userName = Encoding.Unicode.GetString(LoginField(msg, 40))
        If userName <> User Or Encoding.Unicode.GetString(secret) <> Password Then
            ErrorToken(o, 18456, 14, "Login failed for user '" & userName & "'.")
            Done(o, &HFD, 2, 0)
            Return o.ToArray()
        End If
        Dim ack As New MemoryStream()
        ack.Write({1, &H74, 0, 0, 4}, 0, 5)
        BVarChar(ack, "SQL Server stand-in")
        ack.Write({11, 0, 0, 0}, 0, 4)
        o.WriteByte(&HAD) : W16(o, ack.Length) : ack.WriteTo(o)
        Dim database As New MemoryStream()
        database.WriteByte(1) : BVarChar(database, Encoding.Unicode.GetString(LoginField(msg, 68))) : database.WriteByte(0)
        o.WriteByte(&HE3) : W16(o, database.Length) : database.WriteTo(o)
        o.WriteByte(&HE3) : W16(o, 8) : o.WriteByte(7) : o.WriteByte(5) : o.Write(Collation, 0, 5) : o.WriteByte(0)
        Done(o, &HFD, 0, 0)
        Return o.ToArray()
    End Function

    Private Function Batch(msg As Byte()) As Byte()
        Dim headers = BitConverter.ToInt32(msg, 0)
        Return Run(Encoding.Unicode.GetString(msg, headers, msg.Length - headers), New List(Of KeyValuePair(Of String, String)), False)
    End Function

    ''' <summary>sp_executesql: the statement, the parameter list, then the parameters' values.</summary>
    Private Function Rpc(msg As Byte()) As Byte()
        Dim at = BitConverter.ToInt32(msg, 0)
        Dim nameLength = BitConverter.ToUInt16(msg, at)
        at += If(nameLength = &HFFFF, 4, 2 + nameLength * 2) + 2
        Dim values As New List(Of KeyValuePair(Of String, String))
        While at < msg.Length
            Dim name = Encoding.Unicode.GetString(msg, at + 1, msg(at) * 2)
            at += 1 + msg(at) * 2 + 2
            Dim maxLength = BitConverter.ToUInt16(msg, at)
            at += 2 + 5
            Dim value As New MemoryStream()
            If maxLength = &HFFFF Then
                at += 8
                Do
                    Dim chunk = BitConverter.ToInt32(msg, at)
                    at += 4
                    If chunk = 0 Then Exit Do
                    value.Write(msg, at, chunk) : at += chunk
                Loop
            Else
                Dim length = BitConverter.ToUInt16(msg, at)
                at += 2
                If length <> &HFFFF Then value.Write(msg, at, length) : at += length
            End If
            values.Add(New KeyValuePair(Of String, String)(name, Encoding.Unicode.GetString(value.ToArray())))
        End While
        Return Run(values(0).Value, values.GetRange(2, values.Count - 2), True)
    End Function

    ''' <summary>The T-SQL forms of routines 4 and 11 in SQLite's words.</summary>
    Public Function Translate(sql As String) As String
        sql = Regex.Replace(sql, "(\[[^\]]+\]\.)?\[dbo\]\.", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "datediff\(\s*ss\s*,\s*([^,()]+?)\s*,\s*([^,()]+?)\s*\)", "(strftime('%s',$2)-strftime('%s',$1))", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "dateadd\(\s*hh\s*,\s*([-+0-9.]+)\s*,\s*([^,()]+?)\s*\)", "datetime($2,'$1 hours')", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "right\(\s*([^,()]+?)\s*,\s*(\d+)\s*\)", "substr($1,-$2)", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>Runs the query and answers with its columns, rows and count, or an error.</summary>
    Private Function Run(sql As String, values As List(Of KeyValuePair(Of String, String)), inProc As Boolean) As Byte()
        Dim o As New MemoryStream()
        Dim doneToken As Byte = If(inProc, CByte(&HFF), CByte(&HFD))
        Try
            Using cn As New SqliteConnection("Data Source=" & DbFile), cmd = cn.CreateCommand()
                cn.Open()
                cmd.CommandText = Translate(sql)
                For Each v In values
                    cmd.Parameters.AddWithValue(v.Key, v.Value)
                Next
                Using r = cmd.ExecuteReader()
                    o.WriteByte(&H81) : W16(o, r.FieldCount)
                    For i = 0 To r.FieldCount - 1
                        W16(o, 0) : W16(o, 0) : W16(o, 1) : o.WriteByte(&HE7) : W16(o, 8000) : o.Write(Collation, 0, 5)
                        BVarChar(o, r.GetName(i))
                    Next
                    Dim rows = 0
                    While r.Read()
                        o.WriteByte(&HD1)
                        For i = 0 To r.FieldCount - 1
                            If r.IsDBNull(i) Then
                                W16(o, &HFFFF)
                            Else
                                Dim v = r.GetValue(i)
                                Dim text = If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                                Dim b = Encoding.Unicode.GetBytes(text)
                                W16(o, b.Length) : o.Write(b, 0, b.Length)
                            End If
                        Next
                        rows += 1
                    End While
                    Done(o, doneToken, &H10, rows)
                End Using
            End Using
        Catch ex As Exception
            o.SetLength(0)
            ErrorToken(o, 50000, 16, ex.Message)
            Done(o, doneToken, 2, 0)
        End Try
        If inProc Then
            o.WriteByte(&H79) : W16(o, 0) : W16(o, 0)
            Done(o, &HFE, 0, 0)
        End If
        Return o.ToArray()
    End Function

    Private Sub ErrorToken(o As Stream, number As Integer, severity As Byte, message As String)
        Dim body As New MemoryStream()
        body.Write(BitConverter.GetBytes(number), 0, 4) : body.WriteByte(1) : body.WriteByte(severity)
        Dim text = Encoding.Unicode.GetBytes(message)
        W16(body, message.Length) : body.Write(text, 0, text.Length)
        BVarChar(body, "stand-in") : BVarChar(body, "") : body.Write(BitConverter.GetBytes(1), 0, 4)
        o.WriteByte(&HAA) : W16(o, body.Length) : body.WriteTo(o)
    End Sub

    Private Sub Done(o As Stream, token As Byte, status As Integer, rows As Long)
        o.WriteByte(token) : W16(o, status) : W16(o, &HC1) : o.Write(BitConverter.GetBytes(rows), 0, 8)
    End Sub

    Private Sub W16(o As Stream, value As Integer)
        o.WriteByte(CByte(value And &HFF)) : o.WriteByte(CByte((value >> 8) And &HFF))
    End Sub

    Private Sub BVarChar(o As Stream, text As String)
        o.WriteByte(CByte(text.Length))
        Dim b = Encoding.Unicode.GetBytes(text)
        o.Write(b, 0, b.Length)
    End Sub
End Module
